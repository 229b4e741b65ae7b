Imports System.Reflection

Public Class ErrorDialogTests
    Inherits SetupTestBase

    ''' <summary>Starts the HTTP stand-in (stubs/http) on a free port of this machine.</summary>
    Private Shared Function StartServer(Log As String, ByRef Server As Process) As Uri
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up one folder at a time from the test output folder. TrimEnd drops a trailing
        ' separator so that GetDirectoryName returns the parent instead of the same folder.
        Do Until File.Exists(Path.Combine(Root, "stubs", "http", "server.py"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim Script As String = Path.Combine(Root, "stubs", "http", "server.py")
        ' The script and log paths are quoted so they survive spaces. Standard output is
        ' redirected because the server's first line is read as its base address.
        Dim Info As New ProcessStartInfo("python3", """" & Script & """ --log """ & Log & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Server = Process.Start(Info)
        ' Combining the base URI with the relative "mailer/bug.php" gives the path the log must
        ' later show as /mailer/bug.php.
        Return New Uri(New Uri(Server.StandardOutput.ReadLine()), "mailer/bug.php")
    End Function

    Private Shared Function Report(Url As Uri, Feedback As String, ByRef StillOpen As Boolean) As DialogResult
        ' ReportUrl is Shared, so setting it here redirects every later ErrorDialog in this
        ' process as well.
        ErrorDialog.ReportUrl = Url
        Dim Open As Boolean
        ' The inner IOException gives the report two chained exceptions, and
        ' SendsTheReportThroughOnline looks for both.
        Using Dialog As New ErrorDialog(New InvalidOperationException("Test failure", New IOException("inner cause")))
            Dim Result As DialogResult = ShowDialog(Dialog, Sub()
                                                               ' The indexes follow the order in which ErrorDialog
                                                               ' adds its text boxes: details, name, e-mail,
                                                               ' feedback.
                                                               Dim Boxes As List(Of TextBox) = Find(Of TextBox)(Dialog)
                                                               Boxes(1).Text = "Tester"
                                                               Boxes(2).Text = "tester@localhost"
                                                               Boxes(3).Text = Feedback
                                                               FindButton(Dialog, "Send").PerformClick()
                                                               ' OnValidate sends the report during the click. If
                                                               ' the dialog is still visible, OnValidate returned
                                                               ' False, and the dialog is then cancelled by hand so
                                                               ' that ShowDialog can return.
                                                               Open = Dialog.Visible
                                                               If Open Then Dialog.DialogResult = DialogResult.Cancel
                                                           End Sub)
            StillOpen = Open
            Return Result
        End Using
    End Function

    <Fact>
    Public Sub SendsTheReportThroughOnline()
        Dim Log As String = Path.GetTempFileName
        Dim Server As Process = Nothing
        Try
            Dim Url As Uri = StartServer(Log, Server)
            Dim StillOpen As Boolean
            Assert.Equal(DialogResult.OK, Report(Url, "clicked Connect", StillOpen))
            Assert.False(StillOpen)

            Dim Sent As String = File.ReadAllText(Log)
            ' Each assertion looks for part of the request in the server's log file: the path,
            ' form fields, both exception lines, and the presence of an InstallID field.
            Assert.Contains("""path"": ""/mailer/bug.php""", Sent)
            Assert.Contains("""Name"": ""Tester""", Sent)
            Assert.Contains("""Feedback"": ""clicked Connect""", Sent)
            Assert.Contains("System.InvalidOperationException - Test failure", Sent)
            Assert.Contains("System.IO.IOException - inner cause", Sent)
            Assert.Contains("""InstallID"": ", Sent)
            ' OnValidate saves the name and e-mail before sending, so they are stored whatever the
            ' outcome.
            Assert.Equal("Tester", Settings.LastUser)
            Assert.Equal("tester@localhost", Settings.LastMail)
        Finally
            ' Kill ends the server even after a failed assertion, and the log file is removed
            ' either way.
            If Server IsNot Nothing Then Server.Kill()
            File.Delete(Log)
        End Try
    End Sub

    <Fact>
    Public Sub AFailedSendKeepsTheDialogOpen()
        ' Nothing listens on port 9 (discard) of this machine.
        Dim StillOpen As Boolean
        ' The dialog result is ignored; only whether the failed send left the dialog open matters.
        Report(New Uri("http://127.0.0.1:9/mailer/bug.php"), "", StillOpen)
        Assert.True(StillOpen)
    End Sub

    <Theory>
    <InlineData("", "<h1>Privacy</h1>")>
    <InlineData("de", "<h1>Datenschutz</h1>")>
    Public Sub PrivacyFormDecodesThePageOfTheLanguage(Language As String, Heading As String)
        ' An empty language falls to PrivacyForm's Case Else, so it must decode the English page;
        ' "de" decodes the German page.
        TelviZa.App.L.Language = Language
        Try
            Using Form As New PrivacyForm
                ' TempFile is private, so it is read through reflection. The page is already on
                ' disk when the constructor returns.
                Dim TempFile As String = CStr(GetType(PrivacyForm).GetField("TempFile", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form))
                Dim Page As String = File.ReadAllText(TempFile)
                File.Delete(TempFile)
                ' The same path minus its four-character ".mht" ending is deleted too. File.Delete
                ' does not throw when that file is absent.
                File.Delete(TempFile.Substring(0, TempFile.Length - 4))
                ' A decoded MHTML archive begins with its MIME header, so this shows the LZMA data
                ' was unpacked and not copied as it is.
                Assert.StartsWith("MIME-Version: 1.0", Page)
                Assert.Contains(Heading, Page)
            End Using
        Finally
            ' The language is reset in Finally, so a failed assertion does not leave German set
            ' for later tests.
            TelviZa.App.L.Language = ""
        End Try
        ' Decoding must not leave LZMAdec.dll in the output folder.
        Assert.False(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LZMAdec.dll")))
    End Sub
End Class
