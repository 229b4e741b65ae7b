' Confirmation page for removing the program. Only when the user confirms with OK does closing
' remove the registry uninstall entry, delete both shortcuts, and start a batch file that deletes
' the program folder once this process has had time to exit. The shared RemoveUninstallData and
' ExecuteUninstallCleanup use the same key name and shortcut file names that the install pages
' write.
Namespace DMM.UI
Friend Class UninstallDialog

    Friend Sub New()

        lblInfo = New Label

        ' Initialisiere Eigenschaften
        Image = Helper.GetImage("Setup.png")
        Text = App.L("Uninstall.Title")
        Help = App.L("Uninstall.Message")

        Controls.AddRange(New Control() {lblInfo})

        ' AutoSize lets the label grow to fit whatever localized text SetText assigns.
        lblInfo.Location = New Point(Helper.OPadX, Helper.OPadY)
        lblInfo.AutoSize = True

        ' Erstelle Text
        SetText()

    End Sub

    Private Sub SetText()

        ' The localized title is a format string whose placeholder receives the product name.
        Me.Text = String.Format(App.L("Uninstall.Title"), "TelviZa DMM Tool")
        Me.Help = App.L("Uninstall.Message")
        Me.CancelText = App.L("Generic.No")
        Me.OkText = App.L("Generic.Yes")
        Me.lblInfo.Text = String.Format(App.L("Uninstall.Info"), "TelviZa DMM Tool")

        ApplyLayout()

    End Sub

    Private Sub UninstallDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Any result other than OK, such as choosing No, closes the page without touching
        ' anything.
        If DialogResult <> Windows.Forms.DialogResult.OK Then Exit Sub

        Try
            ' Registry errors, such as a missing key or no write access, are swallowed; the
            ' shortcut deletes below have no Catch, so an error there leaves FormClosing.
            RemoveUninstallData()
        Catch

        End Try

        Dim FileToDelete As String

        FileToDelete = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), "DMM Tool.lnk")
        If IO.File.Exists(FileToDelete) Then IO.File.Delete(FileToDelete)

        FileToDelete = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "DMM Tool.lnk")
        If IO.File.Exists(FileToDelete) Then IO.File.Delete(FileToDelete)

        ExecuteUninstallCleanup()

    End Sub

    Friend Shared Sub RemoveUninstallData()

        Using UninstallRoot = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall", True)
            ' DeleteSubKeyTree throws when the key does not exist, so a second uninstall ends up
            ' in the caller's empty Catch.
            UninstallRoot.DeleteSubKeyTree("{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}")
        End Using

    End Sub

    ''' <summary>
    ''' Writes a batch file to the temp folder and starts it hidden, without waiting for it. The
    ''' PING of the loopback address is a delay, giving the running setup time to exit before its
    ''' own base directory is deleted, and the last line of the batch deletes the batch file itself.
    ''' </summary>
    Friend Shared Sub ExecuteUninstallCleanup()

        Dim DelPath = IO.Path.Combine(IO.Path.GetTempPath, "DMMUninstall.bat")
        Dim DelBat As New System.Text.StringBuilder

        ' NT4 und niedriger: DELTREE, älter nicht zu berücksichtigen
        ' Win2k und neuer: RMDIR /S /Q
        If Environment.OSVersion.Version < New Version(5, 0, 0, 0) Then
            DelBat.AppendLine("@Echo Off")
            DelBat.AppendLine("PING 127.0.0.1 > nul")
            DelBat.AppendLine("DELTREE /Y """ & AppDomain.CurrentDomain.BaseDirectory & """ > nul")
            DelBat.AppendLine("RD """ & AppDomain.CurrentDomain.BaseDirectory & """ > nul")
            DelBat.AppendLine("DEL /F """ & DelPath & """ > nul")
        Else
            DelBat.AppendLine("@Echo Off")
            DelBat.AppendLine("PING 127.0.0.1 > nul")
            DelBat.AppendLine("DEL /F /S /Q """ & AppDomain.CurrentDomain.BaseDirectory & """ > nul")
            DelBat.AppendLine("RD /S /Q """ & AppDomain.CurrentDomain.BaseDirectory & """ > nul")
            DelBat.AppendLine("DEL /F """ & DelPath & """ > nul")
        End If

        IO.File.WriteAllText(DelPath, DelBat.ToString)

        Dim DelInfo As New ProcessStartInfo
        DelInfo.CreateNoWindow = True
        DelInfo.FileName = DelPath
        DelInfo.WindowStyle = ProcessWindowStyle.Hidden
        Process.Start(DelInfo)

    End Sub

End Class
End Namespace
