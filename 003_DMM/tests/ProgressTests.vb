Imports Microsoft.Win32

Public Class ProgressTests
    Inherits SetupTestBase

    ''' <summary>
    ''' Passing Nothing as the actions lets the page run by itself, and the result it closes with is
    ''' returned.
    ''' </summary>
    Private Shared Function RunProgress(Location As String, Items As String()) As DialogResult
        Using Dialog As New InstallProgressDialog
            Dialog.SelectedItems = Items
            Dialog.InstallLocation = Location
            Return ShowDialog(Dialog, Nothing)
        End Using
    End Function

    <Fact>
    Public Sub CopiesTheFilesAndWritesTheUninstallEntry()
        ' Each source file gets its own name as its content, so every copy below can be traced
        ' back to its source.
        Dim Sources As String() = {Path.Combine(SetupDir, "DMM_Tool.exe"), Path.Combine(SetupDir, "Setup.exe"), Path.Combine(SetupDir, "Driver", "Meter", "meter.inf")}
        Directory.CreateDirectory(Path.Combine(SetupDir, "Driver", "Meter"))
        For Each F As String In Sources
            File.WriteAllText(F, Path.GetFileName(F))
        Next
        Dim Location As String = Path.Combine(TempFolder(), "DMM Tool")
        OpenUninstallRoot().Close()
        Try
            ' "Software" selects the program files and "Driver\Meter" selects the driver folder,
            ' both relative to SetupDir.
            Assert.Equal(DialogResult.OK, RunProgress(Location, {"Software", "Driver\Meter"}))

            ' DMM_Tool.exe must be renamed to "DMM Tool.exe" when copied, while Setup.exe keeps
            ' its name because the uninstall string runs it with /U.
            Assert.Equal("DMM_Tool.exe", File.ReadAllText(Path.Combine(Location, "DMM Tool.exe")))
            Assert.Equal("Setup.exe", File.ReadAllText(Path.Combine(Location, "Setup.exe")))
            Assert.Equal("meter.inf", File.ReadAllText(Path.Combine(Location, "Driver", "Meter", "meter.inf")))
            ' "Software" names a selection only, so no folder of that name may appear in the
            ' target.
            Assert.False(Directory.Exists(Path.Combine(Location, "Software")))

            Using Entry As RegistryKey = Registry.LocalMachine.OpenSubKey(UninstallRoot & "\" & EntryName)
                Assert.Equal("TelviZa DMM Tool", Entry.GetValue("DisplayName"))
                Assert.Equal(Location, Entry.GetValue("InstallLocation"))
                Assert.Equal(Path.Combine(Location, "Setup.exe") & " /U", Entry.GetValue("UninstallString"))
                ' DisplayVersion must equal the ProductVersion of the running test host.
                Assert.Equal(Application.ProductVersion, Entry.GetValue("DisplayVersion"))
            End Using
        Finally
            ' DeleteSubKeyTree with False does not throw when the entry is missing, so cleanup
            ' works even if the page never wrote it.
            Registry.LocalMachine.DeleteSubKeyTree(UninstallRoot & "\" & EntryName, False)
            For Each F As String In Sources
                File.Delete(F)
            Next
            Directory.Delete(Path.Combine(SetupDir, "Driver"), True)
            Directory.Delete(Path.GetDirectoryName(Location), True)
        End Try
    End Sub

    <Fact>
    Public Sub TheDmmPageRefusesACloseWhileCopying()
        Dim Location As String = Path.Combine(TempFolder(), "DMM Tool")
        Try
            ' Here the page from the DMM.UI namespace is used directly. A close request during
            ' copying must be refused, so the dialog still ends with OK.
            Using Dialog As New DMM.UI.InstallProgressDialog
                Dialog.SelectedItems = {"Software"}
                Dialog.InstallLocation = Location
                ' Close is called as soon as the form appears, which is while the copy is still
                ' under way.
                AddHandler Dialog.Shown, Sub() Dialog.Close()
                Assert.Equal(DialogResult.OK, ShowDialog(Dialog, Nothing))
            End Using
        Finally
            ' The page writes the uninstall entry in this test as well, so it is removed here.
            Registry.LocalMachine.DeleteSubKeyTree(UninstallRoot & "\" & EntryName, False)
            Directory.Delete(Path.GetDirectoryName(Location), True)
        End Try
    End Sub

    <Fact>
    Public Sub AMissingItemEndsInAbort()
        Dim Location As String = Path.Combine(TempFolder(), "DMM Tool")
        Try
            ' A selected manual that does not exist beside the setup must end the whole run with
            ' Abort instead of OK.
            Assert.Equal(DialogResult.Abort, RunProgress(Location, {"Software", "Manual\Missing.pdf"}))
        Finally
            Directory.Delete(Path.GetDirectoryName(Location), True)
        End Try
    End Sub
End Class
