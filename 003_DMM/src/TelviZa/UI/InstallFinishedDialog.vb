' Final page of the installer, which creates program shortcuts when the dialog closes. Both
' checkboxes start checked. The FormClosing handler creates a .lnk in the start menu and/or on the
' desktop, each pointing at the executable inside the install location. CreateShortcut builds each
' link through the shell link COM object and saves it via IPersistFile. Errors while creating a
' shortcut are swallowed, so closing never fails. The caller must set InstallLocation before the
' dialog closes.
Imports System.IO
Imports TelviZa.Core.NativeTypes

Namespace TelviZa.UI

    Friend Class InstallFinishedDialog

        Private _InstallLocation As String
        Private _SelectedItems As String()

#Region "Constructors"

        Friend Sub New()
            MyBase.New()

            ' Initialisiert das Layout
            Image = Helper.GetImage("Setup.png")

            ' Steuerelemente zum Formular hinzufügen
            MyBase.Text = App.L("InstallFinished.Title")
            Help = String.Format(App.L("InstallFinished.Message"), "DMM Tool")
            CancelEnabled = False

            ' Voreinstellung
            chkStartmenu.Checked = True
            chkDesktop.Checked = True

            Controls.AddRange(New System.Windows.Forms.Control() {lblInfo, chkStartmenu, chkDesktop})

            ' The checkboxes are stacked below the label with the inner padding, and each takes
            ' the label's width.
            lblInfo.Bounds = New Drawing.Rectangle(Helper.OPadX, Helper.OPadY, CInt(320 * Helper.MulX), CInt(21 * Helper.MulY))
            chkStartmenu.Bounds = New Drawing.Rectangle(Helper.OPadX, lblInfo.Bottom + Helper.IPadY, lblInfo.Width, CInt(21 * Helper.MulY))
            chkDesktop.Bounds = New Drawing.Rectangle(Helper.OPadX, chkStartmenu.Bottom + Helper.IPadY, chkStartmenu.Width, CInt(21 * Helper.MulY))

            SetText()
        End Sub

#End Region

#Region "Events"

        Private Sub SetText()
            MyBase.Text = App.L("InstallFinished.Title")
            Help = String.Format(App.L("InstallFinished.Message"), "DMM Tool")

            CancelText = App.L("Generic.Back")
            OkText = App.L("Generic.Finish")

            lblInfo.Text = App.L("InstallFinished.Info")
            chkStartmenu.Text = App.L("InstallFinished.Startmenu")
            chkDesktop.Text = App.L("InstallFinished.Desktop")

            ApplyLayout()
        End Sub


#End Region

#Region "Private Methods"

        ''' <summary>
        ''' The handler does not inspect DialogResult, so shortcuts are created for every close
        ''' reason as long as the boxes are checked.
        ''' </summary>
        Private Sub InstallFinishedDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
            If chkStartmenu.Checked Then
                Try
                    ' The link file name matches the one AbortInstallDialog deletes. If
                    ' InstallLocation was never set, Path.Combine throws on Nothing and the empty
                    ' Catch skips this shortcut.
                    CreateShortcut(System.IO.Path.Combine(_InstallLocation, "DMM Tool.exe"), _
                                   "TelviZa DMM Tool", System.IO.Path.Combine( _
                                   Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu), _
                                   "DMM Tool.lnk"))
                Catch
                End Try
            End If

            If chkDesktop.Checked Then
                Try
                    CreateShortcut(System.IO.Path.Combine(_InstallLocation, "DMM Tool.exe"), _
                                   "TelviZa DMM Tool", System.IO.Path.Combine( _
                                   Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), _
                                   "DMM Tool.lnk"))
                Catch
                End Try
            End If
        End Sub

        Private Shared Sub CreateShortcut(Executable As String, Description As String, Target As String)
            Dim link As IShellLink
            Dim PersistFile As IPersistFile

            '
            ' Shell-Link-Objekt über die CLSID erzeugen
            '
            Dim ShellLinkClsid As New System.Guid("00021401-0000-0000-C000-000000000046")
            Dim ShellLinkType As Type = System.Type.GetTypeFromCLSID(ShellLinkClsid)
            link = CType(System.Activator.CreateInstance(ShellLinkType), IShellLink)
            '
            link.SetDescription("TelviZa DMM Tool")
            ' Icon index 0 uses the first icon embedded in the executable.
            link.SetIconLocation(Executable, 0)
            link.SetPath(Executable)
            ' The working directory is the executable's own folder, so the program starts relative
            ' to its install directory.
            link.SetWorkingDirectory(Path.GetDirectoryName(Executable))
            '
            PersistFile = CType(link, IPersistFile)
            '
            PersistFile.Save(Target, True)
        End Sub

#End Region

#Region "Properties"

        Friend WriteOnly Property SelectedItems() As String()
            Set(value As String())
                _SelectedItems = value
            End Set
        End Property

        Friend WriteOnly Property InstallLocation() As String
            Set(ByVal value As String)
                _InstallLocation = value
            End Set
        End Property

#End Region

    End Class
End Namespace
