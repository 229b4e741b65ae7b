Imports DMM.Core
Imports DMM.UI
Imports System
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Text

Friend Module App
    ''' <summary>
    ''' Exit code returned after the form closes. The hash-mismatch path throws rather than
    ''' returning a code.
    ''' </summary>
    Private Const err_OK As Integer = 0

    Friend Const ApplicationGUID As String = "{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}"
    Friend Const Name As String = "TelviZa DMM Tool"
    Private Const Developer As String = "Developer: Jane Doe - devstudio.example"
    Private Const TamperMessage As String = ""
    Private Const CopyrightHash As String = "0XHuSF42pkwL+4VXqpCQRg"

    Friend ReadOnly ICul As CultureInfo = CultureInfo.InvariantCulture
    Friend ReadOnly SCul As CultureInfo = CultureInfo.InstalledUICulture
    ''' <summary>
    ''' Shared table that Main fills and that the forms read through App.L.
    ''' </summary>
    Friend ReadOnly L As New LocalizationFile

    <STAThread()> Friend Function Main(ByVal Args() As String) As Integer
        ' Version resource of the running executable; only its LegalCopyright field is used below.
        Dim Config As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

        Dim md5 As New MD5CryptoServiceProvider
        Dim StringBytes = System.Text.Encoding.UTF8.GetBytes(Config.LegalCopyright)
        Dim MD5Bytes As Byte() = md5.ComputeHash(StringBytes)
        Dim MD5String As String = System.Convert.ToBase64String(MD5Bytes)

        Dim R As New Random(Environment.TickCount)
        ' On a mismatch, waits a random 1000 to 2999 ms, shows the decoded message and aborts
        ' start-up with an exception.
        If Not MD5String = "0XHuSF42pkwL+4VXqpCQRg==" Then
            System.Threading.Thread.Sleep(R.Next(1000, 3000))

            MsgBox(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(TamperMessage)), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Name)
            Throw New InvalidProgramException()
        End If

        ' A loose Autorun.loc in the current working directory, which is not necessarily the
        ' executable's folder, takes precedence over the embedded copy.
        If File.Exists(Environment.CurrentDirectory & "\Autorun.loc") Then
            Using Stream As FileStream = File.OpenRead(Environment.CurrentDirectory & "\Autorun.loc")
                L.Load(Stream)
            End Using
        Else
            Using Stream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DMM.Autorun.loc")
                L.Load(Stream)
            End Using
        End If
        ' Only the two-letter code is kept, e.g. "de" for de-AT, so lookups try "de.<name>" before
        ' the default ".<name>" entry.
        L.Language = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName

        Try
            Application.EnableVisualStyles()
        Catch
            ' Ignore failures
        End Try
        Try
            Application.SetCompatibleTextRenderingDefault(False)
        Catch
            ' Ignore failures
        End Try

        ' ShowDialog runs its own message loop, so Main continues only after the form closes.
        Using MainForm As New MainForm
            MainForm.ShowDialog()
        End Using

        Return err_OK
    End Function
End Module
