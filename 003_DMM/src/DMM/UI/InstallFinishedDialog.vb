' Final wizard page: it shows two check boxes, both ticked by default, and when the form closes it
' creates a Windows shortcut to the installed program for each box that is still ticked.
' InstallLocation must be set before the form closes, because each shortcut target is built from
' it. The shared CreateShortcut does the COM work of building and saving one .lnk file.
Imports DMM.Core

Namespace DMM.UI
Friend Class InstallFinishedDialog

    Private _SelectedItems() As String
    Private _InstallLocation As String

    Friend Sub New()

        ' The controls are created before anything else, because the property setup, AddRange and
        ' layout below all refer to them.
        lblInfo = New Label
        chkStartmenu = New CheckBox
        chkDesktop = New CheckBox

        ' Initialisiere Eigenschaften
        Image = Helper.GetImage("Setup.png")
        Text = App.L("InstallFinished.Title")
        Help = App.L("InstallFinished.Message")
        CancelEnabled = False
        chkStartmenu.Checked = True
        chkDesktop.Checked = True

        Controls.AddRange(New Control() {lblInfo, chkStartmenu, chkDesktop})

        ' Each row sits IPadY below the Bottom of the row above it, and sizes scale by MulX and
        ' MulY; for example, with MulX 1.5 the label is 480 wide and both check boxes copy that
        ' width.
        lblInfo.Bounds = New Rectangle(Helper.OPadX, Helper.OPadY, 320 * Helper.MulX, 21 * Helper.MulY)
        chkStartmenu.Bounds = New Rectangle(Helper.OPadX, lblInfo.Bottom + Helper.IPadY, lblInfo.Width, 21 * Helper.MulY)
        chkDesktop.Bounds = New Rectangle(Helper.OPadX, chkStartmenu.Bottom + Helper.IPadY, chkStartmenu.Width, 21 * Helper.MulY)

        ' Erstelle Text
        SetText()

    End Sub

    ''' <summary>
    ''' Reloads every visible string from App.L and then calls ApplyLayout, so the layout follows
    ''' the new text lengths.
    ''' </summary>
    Private Sub SetText()

        Me.Text = App.L("InstallFinished.Title")
        Me.Help = App.L("InstallFinished.Message")
        Me.CancelText = App.L("Generic.Back")
        Me.OkText = App.L("Generic.Finish")
        Me.lblInfo.Text = App.L("InstallFinished.Info")
        Me.chkStartmenu.Text = App.L("InstallFinished.Startmenu")
        Me.chkDesktop.Text = App.L("InstallFinished.Desktop")

        ApplyLayout()

    End Sub

    ''' <summary>
    ''' Runs on every close, whatever the DialogResult. Each shortcut attempt has an empty Catch, so
    ''' no failure keeps the dialog from closing; a Nothing InstallLocation, which makes
    ''' Path.Combine throw, is ignored the same way.
    ''' </summary>
    Private Sub InstallFinishedDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If chkStartmenu.Checked Then
            Try
                ' The link goes in the root of the user's Start Menu folder, under the same file
                ' name that UninstallDialog deletes.
                CreateShortcut(IO.Path.Combine(_InstallLocation, "DMM Tool.exe"), "TelviZa DMM Tool",
                    IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), "DMM Tool.lnk"))
            Catch

            End Try
        End If

        If chkDesktop.Checked Then
            Try
                CreateShortcut(IO.Path.Combine(_InstallLocation, "DMM Tool.exe"), "TelviZa DMM Tool",
                    IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "DMM Tool.lnk"))
            Catch

            End Try
        End If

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
    ''' Creates the COM object registered under LinkID and uses it as an IShellLink to set the
    ''' description, the icon (index 0 of the executable), the target and the working directory (the
    ''' executable's folder). It then saves the link through the same object's IPersistFile
    ''' interface.
    ''' </summary>
    Friend Shared Sub CreateShortcut(ByVal Executable As String, ByVal Description As String, ByVal Target As String)

        Dim Link As NativeTypes.IPersistFile, Shortcut As NativeTypes.IShellLink
        Dim LinkID As New Guid("00021401-0000-0000-C000-000000000046")
        Dim t As Type = Type.GetTypeFromCLSID(LinkID)

        Shortcut = CType(Activator.CreateInstance(t), NativeTypes.IShellLink)
        Shortcut.SetDescription(Description)
        Shortcut.SetIconLocation(Executable, 0)
        Shortcut.SetPath(Executable)
        Shortcut.SetWorkingDirectory(IO.Path.GetDirectoryName(Executable))

        Link = CType(Shortcut, NativeTypes.IPersistFile)
        ' Target must be a full .lnk path; True makes the saved file the object's current file.
        Link.Save(Target, True)

    End Sub

End Class
End Namespace
