''' <summary>
''' The Finished page writes its shortcuts through the shell's ShellLink class when it closes; here
''' the stand-in in stubs/win32 writes each as text. The desktop folder is the one XDG_DESKTOP_DIR
''' names (Mono reads it at each call); the Start menu folder is empty under Mono, so that link lands
''' in the current folder.
''' </summary>
Public Class FinishedTests
    Inherits SetupTestBase

    Private Shared Sub Finish(Location As String, StartMenu As Boolean, Desktop As Boolean)
        Using Dialog As New InstallFinishedDialog
            Dialog.InstallLocation = Location
            Assert.Equal(DialogResult.OK, ShowDialog(Dialog, Sub()
                                                                 Dim Boxes As List(Of CheckBox) = Find(Of CheckBox)(Dialog)
                                                                 Boxes(0).Checked = StartMenu
                                                                 Boxes(1).Checked = Desktop
                                                                 FindButton(Dialog, "Finish").PerformClick()
                                                             End Sub))
        End Using
    End Sub

    <Fact>
    Public Sub FinishWritesAShortcutForEachBoxChecked()
        Dim Location As String = TempFolder(), Desktop As String = TempFolder()
        Dim OnDesktop As String = Path.Combine(Desktop, "DMM Tool.lnk")
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Desktop)
        Try
            Finish(Location, True, False)
            Assert.True(File.Exists(StartMenuLink))
            Assert.False(File.Exists(OnDesktop))
            File.Delete(StartMenuLink)

            Finish(Location, True, True)
            Dim Exe As String = Path.Combine(Location, "DMM Tool.exe")
            For Each Link As String In {StartMenuLink, OnDesktop}
                Assert.Equal({"Path=" & Exe, "Arguments=", "WorkingDirectory=" & Location, "Description=TelviZa DMM Tool", "IconLocation=" & Exe & ",0"}, File.ReadAllLines(Link))
            Next
        Finally
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Nothing)
            File.Delete(StartMenuLink)
            Directory.Delete(Location, True)
            Directory.Delete(Desktop, True)
        End Try
    End Sub

    ''' <summary>A link whose folder does not exist is skipped; the other is written and the page closes.</summary>
    <Fact>
    Public Sub AShortcutThatCannotBeWrittenIsSkipped()
        Dim Location As String = TempFolder()
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.Combine(Location, "missing"))
        Try
            Finish(Location, True, True)
            Assert.True(File.Exists(StartMenuLink))
        Finally
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Nothing)
            File.Delete(StartMenuLink)
            Directory.Delete(Location, True)
        End Try
    End Sub
End Class
