Imports System.Text.RegularExpressions

Imports TelviZa.UI
Imports TelviZa.Core


Namespace TelviZa
  Friend Module App

#Region "Constants"
    Friend Const LocFile As String = "DMMTool.loc"
#End Region

#Region "Servers"
    ''' <summary>
    ''' Fields rather than constants, so that tests and trial runs can point them at this machine.
    ''' </summary>
    Friend FeedbackUrl As String = "https://soft.example/mailer/feedback.php"
    Friend UpdateUrl As String = "https://updates.example/DMMTool.php"
#End Region

#Region "Variables"
    Friend ReadOnly CrLf As String = ControlChars.CrLf
    Friend ReadOnly ICul As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Friend ReadOnly SCul As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
    Friend ReadOnly L As New LocalizationFile
    Friend ReadOnly NS As String = GetType(App).Namespace

    ''' <summary>
    ''' Dotted IPv4 address, e.g. 127.0.0.1.
    ''' </summary>
    Friend ReadOnly IpTest As New Regex("^(25[0-5]|2[0-4][0-9]|1[0-9][0-9]|[1-9]?[0-9])(\.(25[0-5]|2[0-4][0-9]|1[0-9][0-9]|[1-9]?[0-9])){3}$")
    ''' <summary>
    ''' MAC address, e.g. 00:1a:2b:3c:4d:5e, or as the TelviZa 4075 gives it, 00.1A.2B.3C.4D.5E.
    ''' </summary>
    Friend ReadOnly MacTest As New Regex("^[0-9A-Fa-f]{2}([:.][0-9A-Fa-f]{2}){5}$")

    ''' <summary>
    ''' The chosen model. Its PreProcessData cuts the incoming bytes into packets.
    ''' </summary>
    Friend Device As Devices.Device
    ''' <summary>
    ''' The last frame received, logged or not. Nothing after File > New.
    ''' </summary>
    Friend LastFrame As Devices.Device
    Friend LastUnit As String
    Friend Data As Core.DataStore
    ''' <summary>
    ''' Nothing while not connected.
    ''' </summary>
    Friend Connection As TelviZa.Connection.Connection
    ''' <summary>
    ''' Nothing while no server runs.
    ''' </summary>
    Friend Server As Network.Server
#End Region

#Region "Startup"
    <STAThread()> _
    Friend Sub Main()
      System.Windows.Forms.Application.SetUnhandledExceptionMode(System.Windows.Forms.UnhandledExceptionMode.CatchException)
      AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyMissing

      AttachErrHandler()

      If IO.File.Exists(Environment.CurrentDirectory & "\" & LocFile) Then
        Using I As IO.FileStream = IO.File.OpenRead(Environment.CurrentDirectory & "\" & LocFile)

          L.Load(I)

        End Using
      Else
        Using I As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & "." & LocFile)
          If I Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq? Can't find my own content! Check file properties if it's embedded as resource.")

          L.Load(I)
        End Using
      End If
      L.Language = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName

      Try
        System.Windows.Forms.Application.EnableVisualStyles()
      Catch
      End Try

      Try
        System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)
      Catch
      End Try

      ' MainForm and the DeviceDialog read the model before the command line picks one.
      Data = New Core.DataStore
      Device = New Devices.TelviZa_2025(New Byte() {})

      System.Windows.Forms.Application.Run(New UI.MainForm)
    End Sub

    Friend Sub AttachErrHandler()
      AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException
      AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
    End Sub

    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
      App_UnhandledException(e.Exception)
    End Sub

    Private Sub AppDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
      App_UnhandledException(DirectCast(e.ExceptionObject, Exception))
    End Sub

    Private Sub App_UnhandledException(ByVal ex As Exception)
      Using Dlg As New ErrorDialog(ex)
        Dlg.ShowDialog()
      End Using
      Environment.Exit(System.Runtime.InteropServices.Marshal.GetHRForException(ex))
    End Sub

    Private Function AssemblyMissing(ByVal sender As Object, ByVal args As ResolveEventArgs) As Reflection.Assembly
      If args.Name.ToUpper.StartsWith("LZMA") Then
        Dim MS As New IO.MemoryStream(32768)
        Using FS As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & ".LZMAdec.dll.df")
          If FS Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
          Using GS As New IO.Compression.DeflateStream(FS, IO.Compression.CompressionMode.Decompress)
            Dim Buffer(32767) As Byte
            Do
              Dim Count As Integer = GS.Read(Buffer, 0, Buffer.Length)
              If Count <= 0 Then Exit Do
              MS.Write(Buffer, 0, Count)
            Loop
          End Using
        End Using
        Return Reflection.Assembly.Load(MS.ToArray)
      End If
      ' The HID layer travels embedded too; it is loaded once and handed out again after that.
      If args.Name.ToUpper.StartsWith("HIDSHARP,") Then
        For Each Loaded As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies
          If Loaded.FullName = args.Name Then Return Loaded
        Next
        Using FS As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & ".HidSharp.dll")
          If FS Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
          Dim Buffer(CInt(FS.Length) - 1) As Byte
          FS.Read(Buffer, 0, Buffer.Length)
          Return Reflection.Assembly.Load(Buffer)
        End Using
      End If
      Return Nothing
    End Function
#End Region

#Region "Helpers"
    ''' <summary>
    ''' False for NaN and both infinities.
    ''' </summary>
    Friend Function IsNumeric(ByVal Value As Double) As Boolean
      Return Not Double.IsNaN(Value) AndAlso Not Double.IsInfinity(Value)
    End Function

    ''' <summary>
    ''' Hex dump, 16 bytes a line: "0A 1B 2C …". Each dump ends with a "--" line, which callers
    ''' that collect several dumps cut off (4 characters).
    ''' </summary>
    Friend Function HexView(ByVal Data() As Byte) As String
      Dim Result As New System.Text.StringBuilder(Data.Length * 3 + 8)
      For I As Integer = 0 To Data.Length - 1
        Result.Append(Data(I).ToString("X2", ICul))
        If I Mod 16 = 15 OrElse I = Data.Length - 1 Then
          Result.Append(CrLf)
        Else
          Result.Append(" "c)
        End If
      Next
      Result.Append("--").Append(CrLf)
      Return Result.ToString
    End Function
#End Region


    <Serializable()> _
    Friend Class DeveloperOutOfCoffeeException
      Inherits Exception

      Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
      End Sub

      Friend Sub New(ByVal Message As String)
        MyBase.New(Message)
      End Sub

    End Class
  End Module
End Namespace
