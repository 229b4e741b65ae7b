Imports Microsoft.Win32

''' <summary>
''' Both tests build an installed program on disk and in the uninstall registry root, run one of the
''' removal dialogs, and then check what was taken away. Finally deletes the parent of the install
''' folder, so a failed assertion still leaves nothing behind.
''' </summary>
Public Class AbortUninstallTests
    Inherits SetupTestBase

    ''' <summary>An installed program as the Progress and Finished steps leave it.</summary>
    Private Shared Function Install() As String
        ' The install folder sits one level below a fresh temp folder, so the parent can still be
        ' deleted after the dialog has removed the install folder itself.
        Dim Location As String = Path.Combine(TempFolder(), "DMM Tool")
        Directory.CreateDirectory(Path.Combine(Location, "Driver"))
        File.WriteAllText(Path.Combine(Location, "DMM Tool.exe"), "exe")
        ' CreateSubKey opens the entry if it already exists, so an entry left over from an earlier
        ' run is reused instead of causing a failure.
        Using Entry As RegistryKey = OpenUninstallRoot().CreateSubKey(EntryName)
            Entry.SetValue("InstallLocation", Location)
        End Using
        For Each Link As String In {StartMenuLink, DesktopLink}
            ' GetFullPath resolves a relative link path against the current folder, so the link's
            ' folder exists before the marker text is written.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(Link)))
            File.WriteAllText(Link, "lnk")
        Next
        Return Location
    End Function

    Private Shared Sub AssertRemoved(Location As String)
        ' Nothing from OpenSubKey means the entry key is gone. Each caller checks the install
        ' folder separately, if it checks it at all.
        Assert.Null(Registry.LocalMachine.OpenSubKey(UninstallRoot & "\" & EntryName))
        Assert.False(File.Exists(StartMenuLink))
        Assert.False(File.Exists(DesktopLink))
    End Sub

    <Fact>
    Public Sub AbortRemovesWhatWasInstalled()
        Dim Location As String = Install()
        Try
            Using Dialog As New AbortInstallDialog
                Dialog.InstallLocation = Location
                ' The Finish click runs inside ShowDialog. An OK result shows that the page
                ' completed instead of being cancelled.
                Assert.Equal(DialogResult.OK, ShowDialog(Dialog, Sub() FindButton(Dialog, "Finish").PerformClick()))
            End Using
            AssertRemoved(Location)
            Assert.False(Directory.Exists(Location))
        Finally
            Directory.Delete(Path.GetDirectoryName(Location), True)
        End Try
    End Sub

    <Fact>
    Public Sub UninstallClearsSettingsEntryAndShortcutsAndWritesTheCleanup()
        Dim Location As String = Install()
        Dim Id As Guid = Guid.NewGuid
        ' These values are written before the dialog runs, so the test can tell what uninstall
        ' does: the three strings must come back empty, while InstallGUID must keep the new value.
        Settings.InstallGUID = Id
        Settings.LastUser = "Tester"
        Settings.LastMail = "tester@localhost"
        Settings.DefaultDevice = "Meter"
        Dim Batch As String = Path.Combine(Path.GetTempPath, "TelviZaUninstall.bat")
        ' An earlier batch file is deleted first, so the later ReadAllLines proves that this run
        ' wrote the file.
        File.Delete(Batch)
        Try
            Using Dialog As New UninstallDialog
                ShowDialog(Dialog, Sub()
                                       Try
                                           ' If starting the batch fails with Win32Exception, the
                                           ' dialog is closed as cancelled. The result of
                                           ' ShowDialog is ignored either way, so the assertions
                                           ' below decide the test.
                                           FindButton(Dialog, "Yes").PerformClick()
                                       Catch ex As ComponentModel.Win32Exception
                                           ' Mono cannot start a Windows batch file (followed through the code);
                                           ' the dialog is closed by hand then.
                                           Dialog.DialogResult = DialogResult.Cancel
                                           Dialog.Close()
                                       End Try
                                   End Sub)
            End Using
            Assert.Equal("", Settings.LastUser)
            Assert.Equal("", Settings.LastMail)
            Assert.Equal("", Settings.DefaultDevice)
            Assert.Equal(Id, Settings.InstallGUID)
            AssertRemoved(Location)

            Dim Lines As String() = File.ReadAllLines(Batch)
            Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
            ' The program folder is the test host's base folder. The batch must delete its files
            ' and then remove the folder itself.
            Assert.Contains("DEL /F /S /Q """ & Folder & """ > nul", Lines)
            Assert.Contains("RD /S /Q """ & Folder & """ > nul", Lines)
            ' The batch deletes itself as its last line, after everything else has been removed.
            Assert.Equal("DEL /F """ & Batch & """ > nul", Lines.Last)
        Finally
            File.Delete(Batch)
            Directory.Delete(Path.GetDirectoryName(Location), True)
        End Try
    End Sub
End Class
