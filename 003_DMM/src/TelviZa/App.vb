' Starts the installer. Main first checks that three text values still hash to stored MD5 digests.
' MainInternal then hooks assembly resolution and the global error handlers, loads the
' localization table and warns on unsupported operating systems. It then uses the command line to
' pick the install wizard or the uninstall dialog. The wizard is a small state machine over four
' dialogs that carries the chosen items and target folder forward. A missing LZMA assembly is
' supplied on demand from an embedded compressed resource, and an unhandled exception ends the
' process after an error dialog.
Imports SevenZip.Compression.LZMA

Imports TelviZa.UI
Imports TelviZa.Core


Namespace TelviZa
  Friend Module App
    Private ReadOnly Dummy As String = "Initial Developer: Alex Sample - alnoVel.Net!"

#Region "Constants"
    Friend Const Company As String = "TelviZa"
    ''' <summary>
    ''' Base64 of the MD5 digest of Company without its two trailing padding characters. A 16-byte
    ''' digest always encodes to 24 characters ending in "==", so Main appends "==" before
    ''' comparing.
    ''' </summary>
    Friend Const CompanyHash As String = "iefIggbDwPTdhcxX/nIlrw"
    Friend Const ApplicationGUID As String = "{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}"
    Friend Const Header As String = "TelviZa DMM Tool"
    ''' <summary>
    ''' Expected padding-less digest of Header, checked the same way as CompanyHash.
    ''' </summary>
    Private Const HeaderHash As String = "53Hge36g/piFyiraHCEa6g"
    Friend Const ExeName As [String] = "DMM Tool"
    Private Const ExeNameHash As String = "Zxw2LZVv/aEE+kfZSh0GoQ"
    Friend Const LocFile As String = "Setup.loc"
    Private Const InitialDeveloper As String = "Initial Developer: Alex Sample - alnoVel.Net"

    Friend Const FeedbackUrl As String = "https://soft.example/mailer/feedback.php"
    Friend Const BugReportUrl As String = "https://soft.example/mailer/bug.php"
    Friend Const UpdateUrl As String = "https://soft.example/DMMTool.php"

    Private Const cm As String = "mNV1xBd//ufUwj9BOA7A+g"
    Private Const ch As String = "mNV1xBd//ufUwj9BOA7A+g", hm As String = "Zxw2LZVv/aEE+kfZSh0GoQ"
    ''' <summary>
    ''' Base64-encoded message shown when the Company check fails.
    ''' </summary>
    Private Const pm As String = "iefIggbDwPTdhcxX/nIlrw"

#End Region

#Region "Variables"
    Friend ReadOnly CrLf As String = ControlChars.CrLf
    ''' <summary>
    ''' Parsed from the running assembly's file version string; New Version throws if that string is
    ''' not in dotted numeric form.
    ''' </summary>
    Friend ReadOnly Version As New Version(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion)
    Friend ReadOnly ICul As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Friend ReadOnly SCul As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
    ''' <summary>
    ''' Shared localization table, filled by MainInternal before the first dialog is shown.
    ''' </summary>
    Friend ReadOnly L As New LocalizationFile
    ''' <summary>
    ''' Root namespace used to build embedded resource names such as NS &amp; ".Setup.loc".
    ''' </summary>
    Friend ReadOnly NS As String = GetType(App).Namespace
    Friend ReadOnly CpuCount As Integer = Environment.ProcessorCount
#End Region

#Region "Startup"
    ''' <summary>
    ''' Windows Forms dialogs need a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()> _
    Friend Sub Main()
      ' Sends UI-thread exceptions to Application.ThreadException, which AttachErrHandler later
      ' hooks.
      System.Windows.Forms.Application.SetUnhandledExceptionMode(System.Windows.Forms.UnhandledExceptionMode.CatchException)

      ' This local hm hides the module constant of the same name for the whole method.
      Dim md5 As New Security.Cryptography.MD5CryptoServiceProvider, hm As String
      Dim FileVer As FileVersionInfo = _
        FileVersionInfo.GetVersionInfo( _
        System.Reflection.Assembly.GetExecutingAssembly().Location)

      hm = Convert.ToBase64String(md5.ComputeHash( _
      System.Text.Encoding.UTF8.GetBytes(FileVer.LegalCopyright)))
      Dim r As New Random(Environment.TickCount)

      ' Each failed check waits a random 1 to 3 seconds, shows its message and throws. This
      ' happens before AttachErrHandler runs, so the exception never reaches ErrorDialog.
      If hm <> ch & "==" Then
        Threading.Thread.Sleep(r.Next(1000, 3000))
        MsgBox(System.Text.Encoding.UTF8.GetString( _
        Convert.FromBase64String(App.cm)), MsgBoxStyle.Critical, Header)

        Throw New InvalidProgramException()
      End If

      hm = Convert.ToBase64String(md5.ComputeHash( _
      System.Text.Encoding.UTF8.GetBytes(Header)))

      If hm <> HeaderHash & "==" Then
        Threading.Thread.Sleep(r.Next(1000, 3000))
        MsgBox(System.Text.Encoding.UTF8.GetString( _
        Convert.FromBase64String(App.hm)), MsgBoxStyle.Critical, Header)

        Throw New InvalidProgramException()
      End If

      hm = Convert.ToBase64String(md5.ComputeHash( _
      System.Text.Encoding.UTF8.GetBytes(Company)))

      If hm <> CompanyHash & "==" Then
        Threading.Thread.Sleep(r.Next(1000, 3000))
        MsgBox(System.Text.Encoding.UTF8.GetString( _
        Convert.FromBase64String(App.pm)), MsgBoxStyle.Critical, Header)

        Throw New InvalidProgramException()
      End If

      MainInternal()
    End Sub

    Private Sub MainInternal()
      ' GetCallingAssembly reports the immediate caller's assembly, so a call from any other
      ' assembly is rejected.
      If Reflection.Assembly.GetCallingAssembly IsNot Reflection.Assembly.GetExecutingAssembly Then Throw New InvalidProgramException
      ' The resolver must be in place before PreLoadAssemblies touches LZMA types on the pool
      ' thread.
      AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyMissing
      ' Creating the LZMA settings type on a thread-pool thread loads that assembly in the
      ' background, through AssemblyMissing when it is not found on disk.
      Threading.ThreadPool.QueueUserWorkItem( _
      AddressOf PreLoadAssemblies)


      AttachErrHandler()

      ' A Setup.loc in the current directory, which may differ from the executable's folder, takes
      ' precedence over the embedded copy.
      If IO.File.Exists(Environment.CurrentDirectory & "\" & LocFile) Then
        Using I As IO.FileStream = IO.File.OpenRead(Environment.CurrentDirectory & "\" & LocFile)

          L.Load(I)

        End Using
      Else
        Using I As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & ".Setup.loc")
          If I Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq? Can't find my own content! Check file properties if it's embedded as resource.")

          L.Load(I)
        End Using
      End If
      ' The language is chosen after loading, from the two-letter code of the user's culture, e.g.
      ' "de".
      L.Language = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName

      ' A failure to enable visual styles is ignored, and start-up goes on with the default look.
      Try
        System.Windows.Forms.Application.EnableVisualStyles()
      Catch
      End Try

      Try
        System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)
      Catch
      End Try

      ' Comparing a Guid to Nothing tests for Guid.Empty, so a new identifier is created only when
      ' none is stored.
      If Core.Settings.InstallGUID = Nothing Then
        Core.Settings.InstallGUID = Guid.NewGuid
      End If
      ' These systems only get a warning; start-up continues.
      Select Case OS.OperatingSystem
        Case OS.OperatingSystems.Android, OS.OperatingSystems.MacOS, _
             OS.OperatingSystems.Linux, OS.OperatingSystems.ReactOS, _
             OS.OperatingSystems.Unknown
          Helper.ShowExclaimation("Plaese note:" & CrLf & _
            "As it seems you try to use this program on an operating system which is not officially supported yet." & CrLf & _
            "Use it at your own risk.")
        Case OS.OperatingSystems.Windows
          ' Versions below 5.0 come before Windows 2000.
          If OS.OperatingSystemVersion.Version < New Version(5, 0, 0, 0) Then
            Helper.ShowExclaimation("Plaese note:" & CrLf & _
              "As it seems you try to use this program on an outdated operating system which may cause some graphical glitches or flickers." & CrLf & _
              "For best performance use at least Windows 2000 or newer.")
          End If
      End Select

      ' Element 0 is the program path, so a length of 1 means no arguments. A single "/u" in any
      ' case uninstalls, and anything else only shows a message.
      Dim Args() As String = Environment.GetCommandLineArgs
      If Args.Length = 1 Then
        Install()
      ElseIf Args.Length = 2 AndAlso Args(1).ToUpperInvariant = "/U" Then
        Uninstall()
      Else
        MsgBox("Unknown command line arguments!")
      End If
    End Sub

    ''' <summary>
    ''' Calling this twice registers each handler twice; one DetachErrHandler call removes only one
    ''' pair.
    ''' </summary>
    Friend Sub AttachErrHandler()
      AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException
      AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
    End Sub

    Friend Sub DetachErrHandler()
      RemoveHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException
      RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
      System.Windows.Forms.Application.SetUnhandledExceptionMode(System.Windows.Forms.UnhandledExceptionMode.CatchException)
    End Sub

    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
      App_UnhandledException(e.Exception)
    End Sub

    Private Sub AppDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
      App_UnhandledException(DirectCast(e.ExceptionObject, Exception))
    End Sub

    ''' <summary>
    ''' After the dialog closes, the process exits with the exception's HRESULT as its exit code.
    ''' </summary>
    Private Sub App_UnhandledException(ByVal ex As Exception)
      Using Dlg As New ErrorDialog(ex)
        Dlg.ShowDialog()
      End Using
      Environment.Exit(System.Runtime.InteropServices.Marshal.GetHRForException(ex))
    End Sub

    Private Function AssemblyMissing(ByVal sender As Object, ByVal args As ResolveEventArgs) As Reflection.Assembly
      ' Case-insensitive prefix match: every requested assembly whose name starts with LZMA gets
      ' this same image. Returning Nothing for others lets the load fail as usual.
      If args.Name.ToUpper.StartsWith("LZMA") Then
        Dim MS As New IO.MemoryStream(32768)
        ' The resource is raw deflate data, read here through DeflateStream.
        Using FS As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & ".LZMAdec.dll.df")
          If FS Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
          Using GS As New IO.Compression.DeflateStream(FS, IO.Compression.CompressionMode.Decompress)
            Dim Buffer(32767) As Byte
            Do
              ' Reads until Read returns 0, copying only the bytes actually read each pass.
              Dim Count As Integer = GS.Read(Buffer, 0, Buffer.Length)
              If Count <= 0 Then Exit Do
              MS.Write(Buffer, 0, Count)
            Loop
          End Using
        End Using
        Return Reflection.Assembly.Load(MS.ToArray)
      End If
      Return Nothing
    End Function

    Private Sub PreLoadAssemblies()
      ' Only touches the LZMA settings type so its assembly gets loaded.
      Dim MySettings As New LzmaAlone.Properties.Settings
      MySettings.Reload()
    End Sub
#End Region

#Region "Install"
    Private Sub Install()
      If Reflection.Assembly.GetCallingAssembly IsNot Reflection.Assembly.GetExecutingAssembly Then Throw New InvalidProgramException

      ' Wizard steps: 0 welcome, 1 choose items and folder, 2 progress, 3 finished. Selected and
      ' InstallLocation persist when the user steps back.
      Dim MyStep As Integer = 0
      Dim Selected As String() = Nothing
      Dim InstallLocation As String = Nothing
      Do While MyStep <= 3
        Select Case MyStep
          Case 0 : Using Dlg As New WelcomeDialog
              ' A result not listed leaves MyStep unchanged, so the same dialog is shown again.
              Select Case Dlg.ShowDialog
                Case DialogResult.OK : MyStep += 1
                Case DialogResult.Cancel : Return
                Case DialogResult.Abort : Return
              End Select
            End Using
          Case 1 : Using Dlg As New InstallChooseDialog
              Select Case Dlg.ShowDialog
                Case DialogResult.OK : Selected = Dlg.SelectedItems
                  InstallLocation = Dlg.InstallLocation
                  MyStep += 1
                ' Cancel on the choose step goes back to the welcome dialog instead of ending.
                Case DialogResult.Cancel : MyStep -= 1
                Case DialogResult.Abort : Return
              End Select
            End Using
          Case 2 : Using Dlg As New InstallProgressDialog
              Dlg.SelectedItems = Selected
              Dlg.InstallLocation = InstallLocation

              ' Any result other than OK shows AbortInstallDialog with the target folder and ends
              ' the wizard.
              If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                MyStep += 1
              Else
                Using ABD As New AbortInstallDialog
                  ABD.InstallLocation = InstallLocation
                  ABD.ShowDialog()
                  Exit Sub
                End Using
              End If
            End Using
          Case 3 : Using Dlg As New InstallFinishedDialog
              Dlg.SelectedItems = Selected
              Dlg.InstallLocation = InstallLocation
              Dlg.ShowDialog()
            End Using
            ' Leaves the loop after the finished dialog; MyStep never passes 3 otherwise.
            Exit Do
        End Select
      Loop
    End Sub

    Private Sub Uninstall()
      If Reflection.Assembly.GetCallingAssembly IsNot Reflection.Assembly.GetExecutingAssembly Then Throw New InvalidProgramException

      Using Dlg As New UninstallDialog
        Dlg.ShowDialog()
      End Using

    End Sub
#End Region


    <Serializable()> _
    Friend Class DeveloperOutOfCoffeeException
      Inherits Exception

      ''' <summary>
      ''' Deserialization constructor required for a serializable exception type.
      ''' </summary>
      Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
      End Sub

      Friend Sub New(ByVal Message As String)
        MyBase.New(Message)
      End Sub

    End Class
  End Module
End Namespace
