' Asks the user to confirm the uninstall and, on acceptance, removes the per-user settings values,
' the machine-wide uninstall entry and the Start menu and desktop shortcuts. It then launches a
' temporary batch file that deletes the program folder. All cleanup runs in FormClosing and only
' when DialogResult is OK. The batch file is started last because it removes the folder the
' running program lives in.
Imports Microsoft.Win32.Registry

Namespace TelviZa.UI
	Friend Class UninstallDialog
		Inherits DialogBase

		Private lblInfo As New Label

		Friend Sub New()
			Image = Helper.GetImage("Setup.png")

			Text = App.L("Uninstall.Title")
			Help = App.L("Uninstall.Message")

			Controls.AddRange({lblInfo})
			lblInfo.Location = New Point(Helper.OPadX, Helper.OPadY)
			lblInfo.AutoSize = True
			SetText()
		End Sub
		Private Sub SetText()
			Text = String.Format(App.L("Uninstall.Title"), "TelviZa DMM Tool")
			Help = App.L("Uninstall.Message")

			CancelText = App.L("Generic.No")
			OkText = App.L("Generic.Yes")

			lblInfo.Text = String.Format(App.L("Uninstall.Info"), "TelviZa DMM Tool")
			ApplyLayout()
		End Sub

		Private Sub UninstallDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
			' Any other result, such as No or closing the window, leaves everything in place.
			If DialogResult <> Windows.Forms.DialogResult.OK Then Exit Sub

			' The first failure skips the remaining values in this block but not the steps after
			' it.
			Try
				RemoveRegistryEntry("DefaultDevice")
				RemoveRegistryEntry("LastMail")
				RemoveRegistryEntry("LastUpdateCheck")
				RemoveRegistryEntry("LastUser")
				RemoveRegistryEntry("LatestVersion")
			Catch
				'Will be cleaned up by uninstall cmd
			End Try

			Try
				RemoveUninstallData()
			Catch
				'Will be cleaned up by uninstall cmd
			End Try

			Dim LinkPath As String
			LinkPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), "DMM Tool.lnk")
			If IO.File.Exists(LinkPath) Then IO.File.Delete(LinkPath)
			LinkPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "DMM Tool.lnk")
			If IO.File.Exists(LinkPath) Then IO.File.Delete(LinkPath)

			ExecuteUninstallCleanup()
		End Sub

		''' <summary>
		''' Deletes one value under the program's key in HKCU\Software. It returns quietly when
		''' either key is missing, and a value that is already absent is ignored.
		''' </summary>
		Friend Shared Sub RemoveRegistryEntry(Prop As String)
			Dim SoftwareKey As Microsoft.Win32.RegistryKey = CurrentUser.OpenSubKey("Software", True)
			If SoftwareKey Is Nothing Then Exit Sub
			Dim SettingsKey As Microsoft.Win32.RegistryKey = SoftwareKey.OpenSubKey("DMM Tool", True)
			If SettingsKey Is Nothing Then SoftwareKey.Close() : Exit Sub

			Try
				SettingsKey.DeleteValue(Prop)
			Catch
				'Already gone
			End Try

			SettingsKey.Close()
			SoftwareKey.Close()
		End Sub
		Friend Shared Sub RemoveUninstallData()
			' OpenSubKey returns Nothing when the key is missing, and DeleteSubKeyTree throws when
			' the subkey is absent; both cases surface to the caller's catch.
			Using UninstallRoot As Microsoft.Win32.RegistryKey = LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall", True)
				UninstallRoot.DeleteSubKeyTree("{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}")
			End Using
		End Sub
		Friend Shared Sub ExecuteUninstallCleanup()
			Dim BatchFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "TelviZaUninstall.bat")
			Dim Sb As New Text.StringBuilder()
			' Versions below 5.0 get DELTREE syntax, while newer ones use DEL /S and RD /S, with
			' /Q suppressing prompts.
			If Environment.OSVersion.Version < New Version(5, 0, 0, 0) Then
				Sb.AppendLine("@Echo Off")
				' Pinging the loopback address, four echoes by default, delays the script for a
				' few seconds so this process can exit and release its files before deletion.
				Sb.AppendLine("PING 127.0.0.1 > nul")
				Sb.AppendLine("DELTREE /Y """ & AppDomain.CurrentDomain.BaseDirectory & """ > nul")
				Sb.AppendLine("RD """ & AppDomain.CurrentDomain.BaseDirectory & """ > nul")
				' Each script variant deletes its own batch file as its last command.
				Sb.AppendLine("DEL /F """ & BatchFile & """ > nul")
			Else
				Sb.AppendLine("@Echo Off")
				Sb.AppendLine("PING 127.0.0.1 > nul")
				Sb.AppendLine("DEL /F /S /Q """ & AppDomain.CurrentDomain.BaseDirectory & """ > nul")
				Sb.AppendLine("RD /S /Q """ & AppDomain.CurrentDomain.BaseDirectory & """ > nul")
				Sb.AppendLine("DEL /F """ & BatchFile & """ > nul")
			End If

			IO.File.WriteAllText(BatchFile, Sb.ToString())
			Dim PsInfo As New ProcessStartInfo()
			PsInfo.CreateNoWindow = True
			PsInfo.FileName = BatchFile
			PsInfo.WindowStyle = ProcessWindowStyle.Hidden
			Process.Start(PsInfo)
		End Sub
	End Class
End Namespace
