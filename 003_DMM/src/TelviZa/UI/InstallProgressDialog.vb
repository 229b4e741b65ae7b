' Copies the chosen components from the folder of the running executable into an install folder on
' a background worker, then registers an uninstall entry and precompiles the copied executables.
' The caller sets SelectedItems and InstallLocation before showing the dialog. The Shown handler
' starts the worker, and DoWork reads both values. ProgressChanged updates the label and bar on
' the UI thread, and RunWorkerCompleted turns any captured exception into the dialog result.
' IsBusy is set before the worker starts and cleared on completion, so the form cannot close while
' files are being copied.
Namespace TelviZa.UI
	Friend Class InstallProgressDialog
		Inherits DialogBase

		''' <summary>
		''' Source folder for every copy in DoWork; _InstallLocation is the matching destination.
		''' </summary>
		Private ReadOnly Root As String = IO.Path.GetDirectoryName(Application.ExecutablePath)

		Private lblInfo As New Label
		Private pbProgress As New ProgressBarEx
		Private WithEvents Worker As New ComponentModel.BackgroundWorker()
		Private _SelectedItems() As String
		Private _InstallLocation As String
		''' <summary>
		''' True from the moment the worker starts until RunWorkerCompleted runs; FormClosing
		''' cancels every close request while it is set.
		''' </summary>
		Private IsBusy As Boolean

		Friend Sub New()
			Image = Helper.GetImage("Setup.png")

			Text = App.L("InstallChoose.Title")
			Help = App.L("InstallChoose.Message")

			' Both buttons stay disabled because the dialog closes itself from RunWorkerCompleted.
			CancelEnabled = False
			OkEnabled = False

			Controls.AddRange({lblInfo, pbProgress})

			lblInfo.Bounds = New Rectangle(Helper.OPadX, Helper.OPadY, 320 * Helper.MulX, 40 * Helper.MulY)
			lblInfo.TextAlign = ContentAlignment.BottomCenter
			pbProgress.Bounds = New Rectangle(Helper.OPadX, lblInfo.Bottom + Helper.IPadY, lblInfo.Width, 21 * Helper.MulY)
			pbProgress.BackColor = SystemColors.Control
			SetText()
		End Sub
		Private Sub SetText()
			Text = String.Format(App.L("InstallProgress.Title"), "DMM Tool")
			Help = String.Format(App.L("InstallProgress.Message"), "DMM Tool")

			CancelText = App.L("Generic.Back")
			OkText = App.L("Generic.Next")

			lblInfo.Text = App.L("InstallProgress.Preparing")
			ApplyLayout()
		End Sub

		Private Sub InstallProgressDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
			e.Cancel = IsBusy
		End Sub

		''' <summary>
		''' Must run only after SelectedItems and InstallLocation are set, since DoWork uses both
		''' without checking them; an exception there is caught and ends as Abort.
		''' </summary>
		Private Sub InstallProgressDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
			pbProgress.Minimum = 0
			pbProgress.Maximum = 100
			' ReportProgress throws unless this is True, and DoWork calls it at every stage.
			Worker.WorkerReportsProgress = True
			IsBusy = True
			Worker.RunWorkerAsync()
		End Sub
		Private Sub Worker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
			Try
				Dim DriverPath As String = IO.Path.Combine(_InstallLocation, "Driver")
				Dim ManualPath As String = IO.Path.Combine(_InstallLocation, "Manual")

				Dim CopyDriver, CopyManual As Boolean
				' Items carry backslash prefixes such as "Driver\..."; the flags only decide which
				' parent folders to create below, because File.Copy does not create missing
				' directories.
				For Each Item As String In _SelectedItems
					If Item.StartsWith("Driver\") Then CopyDriver = True
					If Item.StartsWith("Manual\") Then CopyManual = True
				Next

				Worker.ReportProgress(0, App.L("InstallProgress.DoCreateDirectories"))
				If Not IO.Directory.Exists(_InstallLocation) Then IO.Directory.CreateDirectory(_InstallLocation)
				If CopyDriver AndAlso Not IO.Directory.Exists(DriverPath) Then IO.Directory.CreateDirectory(DriverPath)
				If CopyManual AndAlso Not IO.Directory.Exists(ManualPath) Then IO.Directory.CreateDirectory(ManualPath)

				' These four files are copied whatever was selected, and TryCopy silently skips
				' any it cannot find under either name.
				Worker.ReportProgress(10, String.Format(App.L("InstallProgress.DoCopyApplication"), "DMM Tool"))
				TryCopy(IO.Path.Combine(Root, "DMM Tool.exe"), IO.Path.Combine(_InstallLocation, "DMM Tool.exe"))
				TryCopy(IO.Path.Combine(Root, "DMM Tool.exe.config"), IO.Path.Combine(_InstallLocation, "DMM Tool.exe.config"))
				TryCopy(IO.Path.Combine(Root, "Setup.exe"), IO.Path.Combine(_InstallLocation, "Setup.exe"))
				TryCopy(IO.Path.Combine(Root, "Setup.exe.config"), IO.Path.Combine(_InstallLocation, "Setup.exe.config"))

				For Each Item As String In _SelectedItems
					If Item = "Software" Then Continue For

					' The position grows by 5 per index in _SelectedItems: index 3 gives 35, and
					' index 17 would give 105, which is clamped to 100. Array.IndexOf returns the
					' first match, so a duplicate item reports the same position as its first
					' occurrence.
					Dim Pos As Integer = 20 + Array.IndexOf(_SelectedItems, Item) * 5
					Pos = Math.Max(0, Math.Min(100, Pos))
					Worker.ReportProgress(Pos, String.Format(App.L("InstallProgress.DoCopyDriverManual"), Item))

					Dim DirectorySeparator As Char = IO.Path.DirectorySeparatorChar
					' Backslashes become the platform separator so the same item names its place
					' under both Root and the install folder. A folder is copied recursively;
					' anything else is copied as a single file with overwrite, and a missing
					' source throws and aborts the install.
					Dim Src As String = IO.Path.Combine(Root, Item.Replace("\"c, DirectorySeparator))
					Dim Trg As String = IO.Path.Combine(_InstallLocation, Item.Replace("\"c, DirectorySeparator))

					If IO.Directory.Exists(Src) Then
						CopyDirectory(Src, Trg)
					Else
						IO.File.Copy(Src, Trg, True)
					End If
				Next

				' The registry step and the precompile step each have their own Try, so their
				' failures never reach the outer catch and never turn the result into Abort.
				Worker.ReportProgress(90, App.L("InstallProgress.DoRegisterUninstall"))
				Try
					WriteUninstallInfo()
				Catch
					'Error? Who cares!?
				End Try

				' -1 is not a percentage; ProgressChanged maps it to the marquee state because the
				' precompile step has no measurable progress.
				Worker.ReportProgress(-1, String.Format(App.L("InstallProgress.DoImprovePerformance"), "DMM Tool"))
				Try
					' Only top-level .exe files of the install folder are processed, and each one
					' may take up to 30 seconds.
					For Each F As String In IO.Directory.GetFiles(_InstallLocation, "*.exe")
						NGen(F, True)
					Next
				Catch
					'Error? Who cares!?
				End Try
			Catch Ex As Exception
				'Proceed after error; will be handled in WorkerCompleted
				e.Result = Ex
			End Try
		End Sub
		''' <summary>
		''' Runs on the UI thread; UserState carries the localized status text passed with each
		''' ReportProgress call.
		''' </summary>
		Private Sub Worker_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles Worker.ProgressChanged
			lblInfo.Text = CStr(e.UserState)
			Try
				If e.ProgressPercentage = -1 Then
					pbProgress.State = ProgressBarEx.vState.Marquee
				Else
					pbProgress.State = ProgressBarEx.vState.Normal
					pbProgress.Value = e.ProgressPercentage
				End If
			Catch ex As ObjectDisposedException
				'may happen due to Marquee state
			End Try
		End Sub
		Private Sub Worker_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
			' An exception caught in DoWork leads to the abort step, which removes what was copied.
			IsBusy = False
			' e.Result is set only by the outer catch in DoWork, so any non-null value means
			' failure and gives Abort; otherwise the result is OK.
			DialogResult = If(e.Result IsNot Nothing, Windows.Forms.DialogResult.Abort, Windows.Forms.DialogResult.OK)
			Close()
		End Sub

		''' <summary>
		''' Entries are paths relative to the executable's folder; the entry "Software" is skipped
		''' by the copy loop because the fixed files cover it.
		''' </summary>
		Friend WriteOnly Property SelectedItems As String()
			Set(value As String())
				_SelectedItems = value
			End Set
		End Property
		Friend WriteOnly Property InstallLocation() As String
			Set(value As String)
				_InstallLocation = value
			End Set
		End Property

#Region "Helper"
		Private Shared Sub CopyDirectory(Source As String, Target As String)
			' Appending the separator to both paths makes "C:\Data2" fail to match "C:\Data" while
			' "C:\Data\Sub" and "C:\Data" itself match, so the recursion can never copy into its
			' own source.
			If (Target & IO.Path.DirectorySeparatorChar).StartsWith(Source & IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then Throw New App.DeveloperOutOfCoffeeException("Cannot perform CopyDirectory: Ancestry conflict detected")

			' Subfolders are handled first, each by recursion into the same-named folder under
			' Target.
			For Each SubDir As String In IO.Directory.GetDirectories(Source)
				CopyDirectory(SubDir, IO.Path.Combine(Target, IO.Path.GetFileName(SubDir)))
			Next

			For Each SourceFile As String In IO.Directory.GetFiles(Source)
				' Target is created only when a file is about to be copied, so a folder with no
				' files anywhere beneath it produces no target folder.
				If IO.Directory.Exists(Target) = False Then IO.Directory.CreateDirectory(Target)
				IO.File.Copy(IO.Path.Combine(Source, IO.Path.GetFileName(SourceFile)), IO.Path.Combine(Target, IO.Path.GetFileName(SourceFile)), True)
			Next
		End Sub
		''' <summary>
		''' Writes the entry under HKLM; UninstallString runs the copied Setup.exe with /U.
		''' OpenSubKey returns Nothing when the key cannot be opened, and any resulting exception is
		''' absorbed by the inner Try in DoWork.
		''' </summary>
		Private Sub WriteUninstallInfo()
			Dim UninstallRoot As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall", True)
			Dim UninstallKey As Microsoft.Win32.RegistryKey = UninstallRoot.CreateSubKey("{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}")
			UninstallKey.SetValue("DisplayName", "TelviZa DMM Tool")
			UninstallKey.SetValue("DisplayIcon", IO.Path.Combine(_InstallLocation, "DMM Tool.exe"))
			UninstallKey.SetValue("InstallLocation", _InstallLocation)
			UninstallKey.SetValue("UninstallString", IO.Path.Combine(_InstallLocation, "Setup.exe") & " /U")
			UninstallKey.SetValue("DisplayVersion", Application.ProductVersion)
			UninstallKey.SetValue("Publisher", "TelviZa")
			UninstallKey.SetValue("URLInfoAbout", "http://telviza.example")
			UninstallKey.Close()
			UninstallRoot.Close()
		End Sub
		Private Shared Sub NGen(File As String, Install As Boolean)
			' Builds the path from the parent of the system directory, preferring Framework64 over
			' Framework, then the first of two runtime folders; the second is used without
			' checking that it exists.
			Dim NgenLocation As String = IO.Directory.GetParent(Environment.SystemDirectory).FullName
			NgenLocation = IO.Path.Combine(NgenLocation, "Microsoft.NET")
			If IO.Directory.Exists(IO.Path.Combine(NgenLocation, "Framework64")) Then
				NgenLocation = IO.Path.Combine(NgenLocation, "Framework64")
			Else
				NgenLocation = IO.Path.Combine(NgenLocation, "Framework")
			End If

			If IO.Directory.Exists(IO.Path.Combine(NgenLocation, "v4.0.30319")) Then
				NgenLocation = IO.Path.Combine(NgenLocation, "v4.0.30319")
			Else
				NgenLocation = IO.Path.Combine(NgenLocation, "v2.0.50727")
			End If
			NgenLocation = IO.Path.Combine(NgenLocation, "ngen.exe")

			Try
				Using P As New Process()
					P.StartInfo.FileName = NgenLocation
					P.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
					' Install selects the "install" verb and False selects "uninstall"; the file
					' path is quoted so spaces survive.
					If Install Then
						P.StartInfo.Arguments = "install """ & File & """ /nologo /verbose"
					Else
						P.StartInfo.Arguments = "uninstall """ & File & """ /nologo /verbose"
					End If
					P.Start()
					' Waits at most 30000 ms; disposing the Process only releases the handle and
					' does not stop a process still running.
					P.WaitForExit(30000)
				End Using
			Catch
				'Who cares?
			End Try
		End Sub
		''' <summary>
		''' Falls back to the same path with every space replaced by an underscore, so "My App.exe"
		''' would become "My_App.exe"; if neither file exists, nothing is copied and no error is
		''' raised.
		''' </summary>
		Private Sub TryCopy(Source As String, Target As String)
			If IO.File.Exists(Source) Then
				IO.File.Copy(Source, Target, True)
			ElseIf IO.File.Exists(Source.Replace(" "c, "_"c)) Then
				IO.File.Copy(Source.Replace(" "c, "_"c), Target, True)
			End If
		End Sub
#End Region
	End Class
End Namespace
