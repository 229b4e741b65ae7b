' Wizard page that runs the installation on a BackgroundWorker as soon as it is shown, and then
' closes itself with OK or Abort. The worker creates the install folders, copies the program files
' from the setup's own folder, and copies each selected driver or manual item. It then registers
' an uninstall entry in HKLM and precompiles both executables with ngen. Progress reaches the UI
' only through ReportProgress, where a percentage of -1 switches the bar to marquee. IsBusy is set
' in Shown and cleared in RunWorkerCompleted, and blocks closing in between.
Imports Microsoft.Win32

Namespace DMM.UI
Friend Class InstallProgressDialog

    ''' <summary>
    ''' Folder of the running setup executable; every source file is looked up relative to it.
    ''' </summary>
    Private ReadOnly Root As String = IO.Path.GetDirectoryName(Application.ExecutablePath)

    Private _SelectedItems() As String
    Private _InstallLocation As String
    ''' <summary>
    ''' True while the worker runs; FormClosing reads it to refuse any close during that time.
    ''' </summary>
    Private IsBusy As Boolean

    Friend Sub New()

        lblInfo = New Label
        pbProgress = New ProgressBarEx
        Worker = New System.ComponentModel.BackgroundWorker

        ' Initialisiere Eigenschaften
        Image = Helper.GetImage("Setup.png")
        Text = App.L("InstallChoose.Title")
        Help = App.L("InstallChoose.Message")
        CancelEnabled = False
        OkEnabled = False

        Controls.AddRange(New Control() {lblInfo, pbProgress})

        lblInfo.Bounds = New Rectangle(Helper.OPadX, Helper.OPadY, 320 * Helper.MulX, 40 * Helper.MulY)
        lblInfo.TextAlign = ContentAlignment.BottomCenter
        pbProgress.Bounds = New Rectangle(Helper.OPadX, lblInfo.Bottom + Helper.IPadY, lblInfo.Width, 21 * Helper.MulY)
        pbProgress.BackColor = SystemColors.Control

        ' Erstelle Text
        SetText()

    End Sub

    Private Sub SetText()

        Me.Text = App.L("InstallProgress.Title")
        Me.Help = App.L("InstallProgress.Message")
        Me.CancelText = App.L("Generic.Back")
        Me.OkText = App.L("Generic.Next")
        Me.lblInfo.Text = App.L("InstallProgress.Preparing")

        ApplyLayout()

    End Sub

    Private Sub InstallProgressDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        e.Cancel = IsBusy

    End Sub

    Private Sub InstallProgressDialog_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown

        ' WorkerReportsProgress must be enabled before RunWorkerAsync, because ReportProgress
        ' throws while it is False.
        pbProgress.Minimum = 0
        pbProgress.Maximum = 100
        Worker.WorkerReportsProgress = True
        IsBusy = True
        Worker.RunWorkerAsync()

    End Sub

    Private Sub Worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork

        Try

            ' Vorbereitungen treffen
            Dim Driver As String = IO.Path.Combine(_InstallLocation, "Driver")
            Dim Manual As String = IO.Path.Combine(_InstallLocation, "Manual")
            Dim bDriver, bManual As Boolean

            ' Only keys that start with Driver\ or Manual\ cause those parent folders to be
            ' created; for example, {"Software", "Driver\USB"} creates Driver but not Manual.
            For Each Item In _SelectedItems
                If Item.StartsWith("Driver\") Then bDriver = True
                If Item.StartsWith("Manual\") Then bManual = True
            Next

            Worker.ReportProgress(0, App.L("InstallProgress.DoCreateDirectories"))

            ' Verzeichnisse erstellen (inkl. Eltern)
            If Not IO.Directory.Exists(_InstallLocation) Then IO.Directory.CreateDirectory(_InstallLocation)
            If bDriver AndAlso Not IO.Directory.Exists(Driver) Then IO.Directory.CreateDirectory(Driver)
            If bManual AndAlso Not IO.Directory.Exists(Manual) Then IO.Directory.CreateDirectory(Manual)

            ' DMM Tool kopieren
            Worker.ReportProgress(10, App.L("InstallProgress.DoCopyDmmTool"))
            ' TryCopy skips missing source files silently, so a setup folder without the .pdb
            ' files still installs.
            TryCopy(IO.Path.Combine(Root, "DMM Tool.exe"), IO.Path.Combine(_InstallLocation, "DMM Tool.exe"))
            TryCopy(IO.Path.Combine(Root, "DMM Tool.pdb"), IO.Path.Combine(_InstallLocation, "DMM Tool.pdb"))
            TryCopy(IO.Path.Combine(Root, "Setup.exe"), IO.Path.Combine(_InstallLocation, "Setup.exe"))
            TryCopy(IO.Path.Combine(Root, "Setup.pdb"), IO.Path.Combine(_InstallLocation, "Setup.pdb"))

            ' Treiber / Handbücher kopieren
            For Each ItemKey In _SelectedItems

                ' "Software" (the chooser's program node) stands for the program itself, which was
                ' already copied above.
                If ItemKey = "Software" Then Continue For

                ' The value steps by 5 per position in _SelectedItems, starting at 20: index 3
                ' reports 35, and from index 16 on the clamp holds it at 100. IndexOf returns the
                ' first match, so a duplicate key repeats the earlier value.
                Dim Progress = 20 + (Array.IndexOf(_SelectedItems, ItemKey) * 5)
                Progress = Math.Max(0, Math.Min(100, Progress))

                Worker.ReportProgress(Progress, String.Format(App.L("InstallProgress.DoCopyDriverManual"), ItemKey))

                ' Keys are relative paths with backslashes and map to the same relative path under
                ' Root and under _InstallLocation; for example, Driver\USB is read from
                ' Root\Driver\USB.
                Dim Source As String = IO.Path.Combine(Root, ItemKey.Replace("\"c, IO.Path.DirectorySeparatorChar))
                Dim Target As String = IO.Path.Combine(_InstallLocation, ItemKey.Replace("\"c, IO.Path.DirectorySeparatorChar))

                ' A key that names a folder is copied recursively; anything else is treated as a
                ' file. A missing file throws here, which ends the whole run through the outer
                ' Catch.
                If IO.Directory.Exists(Source) Then
                    CopyDirectory(Source, Target)
                Else
                    IO.File.Copy(Source, Target, True)
                End If

            Next

            ' Registryschlüssel erstellen
            Worker.ReportProgress(90, App.L("InstallProgress.DoRegisterUninstall"))

            ' A failure here, such as having no write access to HKLM, is ignored, so the
            ' installation still ends with OK.
            Try
                WriteUninstallInfo()
            Catch

            End Try

            ' NGen-Image erstellen
            Worker.ReportProgress(-1, App.L("InstallProgress.DoImprovePerformance"))

            ' ngen errors are ignored as well; each call can hold the worker for up to 30 seconds.
            Try
                NGen(IO.Path.Combine(_InstallLocation, "DMM Tool.exe"), True)
                NGen(IO.Path.Combine(_InstallLocation, "Setup.exe"), True)
            Catch

            End Try

        Catch ex As Exception

            ' The exception is handed over as the result instead of being rethrown;
            ' RunWorkerCompleted reads it on the UI thread and reports it.
            e.Result = ex

        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so it may update controls; UserState carries the localized status
    ''' text.
    ''' </summary>
    Private Sub Worker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles Worker.ProgressChanged

        lblInfo.Text = DirectCast(e.UserState, String)
        If e.ProgressPercentage = -1 Then
            pbProgress.State = ProgressBarEx.vState.Marquee
        Else
            pbProgress.State = ProgressBarEx.vState.Normal
            pbProgress.Value = e.ProgressPercentage
        End If

    End Sub

    Private Sub Worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted

        ' IsBusy is cleared before Close, so FormClosing no longer cancels this close.
        IsBusy = False

        If Not e.Result Is Nothing Then

            Dim ex = CType(e.Result, Exception)
            MsgBox(ex.Message & vbNewLine & vbNewLine & "Technical details:" & vbNewLine & ex.ToString, MsgBoxStyle.Critical)
            DialogResult = Windows.Forms.DialogResult.Abort

        Else
            DialogResult = Windows.Forms.DialogResult.OK
        End If

        Me.Close()

    End Sub

    Friend WriteOnly Property SelectedItems() As String()
        Set(ByVal value As String())
            _SelectedItems = value
        End Set
    End Property

    Friend WriteOnly Property InstallLocation() As String
        Set(ByVal value As String)
            _InstallLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Recurses into the subfolders first and then copies the files, overwriting existing ones. A
    ''' target folder is created only when a file lands in it, so a folder tree with no files is not
    ''' recreated. The separators appended in the check keep C:\AB from counting as inside C:\A.
    ''' </summary>
    Private Shared Sub CopyDirectory(ByVal Source As String, ByVal Target As String)

        ' Refuses any target inside the source folder, so the copy never recurses into its own
        ' output.
        If (Target & IO.Path.DirectorySeparatorChar).StartsWith(Source & IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then Throw New Exception("Cannot perform CopyDirectory: Ancestry conflict detected")

        For Each Directory In IO.Directory.GetDirectories(Source)
            CopyDirectory(Directory, IO.Path.Combine(Target, IO.Path.GetFileName(Directory)))
        Next

        For Each File In IO.Directory.GetFiles(Source)
            If Not IO.Directory.Exists(Target) Then IO.Directory.CreateDirectory(Target)
            IO.File.Copy(IO.Path.Combine(Source, IO.Path.GetFileName(File)), IO.Path.Combine(Target, IO.Path.GetFileName(File)), True)
        Next

    End Sub

    ''' <summary>
    ''' OpenSubKey returns Nothing when the key cannot be opened, and the next line then throws; the
    ''' caller catches that. The values go under the fixed key name that RemoveUninstallData
    ''' deletes, and UninstallString runs the installed Setup.exe with /U.
    ''' </summary>
    Private Sub WriteUninstallInfo()

        Dim UninstallRoot = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall", True)
        Dim UninstallKey = UninstallRoot.CreateSubKey("{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}")

        UninstallKey.SetValue("DisplayName", "TelviZa DMM Tool")
        UninstallKey.SetValue("DisplayIcon", IO.Path.Combine(_InstallLocation, "DMM Tool.exe"))
        UninstallKey.SetValue("InstallLocation", _InstallLocation)
        UninstallKey.SetValue("UninstallString", IO.Path.Combine(_InstallLocation, "Setup.exe") & " /U")
        UninstallKey.SetValue("DisplayVersion", Application.ProductVersion)
        UninstallKey.SetValue("Publisher", "TelviZa Prüf- und Messtechnik GmbH")
        UninstallKey.SetValue("URLInfoAbout", "http://telviza.de")

        UninstallKey.Close()
        UninstallRoot.Close()

    End Sub

    ''' <summary>
    ''' The ngen path is built from the parent of the system directory; for example,
    ''' C:\Windows\System32 leads to C:\Windows\Microsoft.NET\Framework\...\ngen.exe.
    ''' </summary>
    Private Shared Sub NGen(ByVal File As String, ByVal Install As Boolean)

        Dim NGenPath As String = IO.Directory.GetParent(Environment.SystemDirectory).FullName
        NGenPath = IO.Path.Combine(NGenPath, "Microsoft.NET")
        NGenPath = IO.Path.Combine(NGenPath, "Framework")
        NGenPath = IO.Path.Combine(NGenPath, "v2.0.50727")
        NGenPath = IO.Path.Combine(NGenPath, "ngen.exe")

        ' NGen ermöglicht bei der Installation eine optimierte Ausführung
        Using NGenProcess As New Process
            NGenProcess.StartInfo.FileName = NGenPath
            NGenProcess.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden

            If Install Then
                ' The file path is quoted, so a path with spaces stays a single argument.
                NGenProcess.StartInfo.Arguments = "install """ & File & """ /nologo /verbose"
            Else
                NGenProcess.StartInfo.Arguments = "uninstall """ & File & """ /nologo /verbose"
            End If

            NGenProcess.Start()
            ' Waits at most 30000 ms; if ngen takes longer it keeps running, because disposing the
            ' Process object at End Using does not end the process.
            NGenProcess.WaitForExit(30000)
        End Using

    End Sub

    ''' <summary>
    ''' Falls back to the same path with every space replaced by an underscore, so DMM Tool.exe is
    ''' looked for as DMM_Tool.exe. If neither file exists, nothing is copied and no error is
    ''' raised, but an error while copying an existing file still propagates.
    ''' </summary>
    Private Sub TryCopy(ByVal Source As String, ByVal Target As String)

        If IO.File.Exists(Source) Then
            IO.File.Copy(Source, Target, True)
        ElseIf IO.File.Exists(Source.Replace(" "c, "_"c)) Then
            IO.File.Copy(Source.Replace(" "c, "_"c), Target, True)
        Else
            ' Ignorieren
        End If

    End Sub

End Class
End Namespace
