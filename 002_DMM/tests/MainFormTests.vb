Imports DMM.UI

Public Class MainFormTests
    ''' <summary>
    ''' Runs once, before the first test in this class creates a MainForm. The resource stream is
    ''' disposed as soon as Load returns, so Load has to read all it needs during the call.
    ''' </summary>
    Shared Sub New()
        Using Stream As Stream = GetType(MainForm).Assembly.GetManifestResourceStream("DMM.Autorun.loc")
            App.L.Load(Stream)
        End Using
    End Sub

    ''' <summary>
    ''' Searches only the form's direct children, in the order of the Controls collection. Nested
    ''' controls are not found, and the button indexes used below depend on that order.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(Form As Form) As List(Of T)
        Return Form.Controls.OfType(Of T).ToList
    End Function

    <Fact>
    Public Sub ShowsHeaderAndButtonTexts()
        Using Form As New MainForm
            Dim Header As PictureBox = Find(Of PictureBox)(Form).Single
            Dim Buttons As List(Of Button) = Find(Of Button)(Form)
            Assert.NotNull(Header.Image)
            ' The header image must be exactly as wide as the client area, which means it is shown
            ' unscaled across the full width.
            Assert.Equal(Header.Image.Width, Form.ClientSize.Width)
            Assert.Equal({"Start TelviZa DMM Tool", "Install TelviZa DMM Tool"}, Buttons.Select(Function(B) B.Text).ToArray)
            Assert.Equal("TelviZa DMM Tool", Form.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Writes a shell script under FileName beside the test assembly, clicks the chosen button, and
    ''' waits for the script to create a marker file. Because it relies on sh and chmod, it runs
    ''' only on Unix-like systems.
    ''' </summary>
    Private Shared Sub ClickStarts(ButtonIndex As Integer, FileName As String)
        Dim Target As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName)
        Dim Marker As String = Path.Combine(Path.GetTempPath, "autorun-test-" & Guid.NewGuid.ToString("N"))
        ' The script uses LF line endings and a shebang line, so the system shell runs it even
        ' though the file ends in .exe.
        File.WriteAllText(Target, "#!/bin/sh" & vbLf & "touch '" & Marker & "'" & vbLf)
        Try
            Process.Start("chmod", "+x """ & Target & """").WaitForExit()
            Using Form As New MainForm
                Form.Show()
                Find(Of Button)(Form)(ButtonIndex).PerformClick()
                ' Clicking the button must hide the form, whichever button it is.
                Assert.False(Form.Visible)
            End Using
            ' The started process runs on its own, so the marker is polled every 100 ms for up to
            ' 10 seconds before the test fails.
            Dim Until As Date = Date.Now.AddSeconds(10)
            Do Until File.Exists(Marker) OrElse Date.Now > Until
                Threading.Thread.Sleep(100)
            Loop
            Assert.True(File.Exists(Marker), FileName & " was not started")
        Finally
            ' File.Delete does not throw when the file is missing, so cleanup also works when the
            ' script never ran.
            File.Delete(Target)
            File.Delete(Marker)
        End Try
    End Sub

    <Fact>
    Public Sub LaunchStartsTheToolBesideIt()
        ClickStarts(0, "DMM Tool.exe")
    End Sub

    <Fact>
    Public Sub LaunchFallsBackToUnderscoreName()
        ClickStarts(0, "DMM_Tool.exe")
    End Sub

    <Fact>
    Public Sub SetupStartsTheInstaller()
        ClickStarts(1, "Setup.exe")
    End Sub
End Class
