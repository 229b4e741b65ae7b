' Undoes a partial installation as soon as the dialog appears: it removes the program's uninstall
' entry from the registry, deletes the start-menu and desktop shortcuts, and then deletes the
' install directory with all its contents. The caller must set InstallLocation before showing the
' dialog, because the Shown handler reads it. If it is never set, Directory.Exists receives
' Nothing, returns False, and the directory stays. Only a finish button is offered, since the
' cleanup has already run by the time the user reads the text.
Imports System.IO
Imports Microsoft.Win32

Namespace TelviZa.UI
    ''' <summary>
    ''' Formular »Installation abbrechen«
    ''' </summary>
    Friend Class AbortInstallDialog

        Private _InstallLocation As String

        ''' <summary>
        ''' Dialog-Instanz erzeugen
        ''' </summary>
        Friend Sub New()
            MyBase.New()

            ' Initialisiert das Layout
            Image = Helper.GetImage("Setup.png")

            ' Steuerelemente zum Formular hinzufügen
            MyBase.Text = App.L("AbortInstall.Title")
            Help = App.L("AbortInstall.Message")
            Controls.AddRange(New Windows.Forms.Control() {lblInfo})

            lblInfo.Location = New Drawing.Point(Helper.OPadX, Helper.OPadY)
            lblInfo.AutoSize = True

            ' SetText overwrites the unformatted title set above with a formatted one, and also
            ' sets the button captions and the info label.
            SetText()
        End Sub

        ''' <summary>
        ''' Text entsprechend der Spracheinstellungen setzen
        ''' </summary>
        Private Sub SetText()
            MyBase.Text = String.Format(App.L("AbortInstall.Title"), "TelviZa DMM Tool")
            Help = App.L("AbortInstall.Message")

            CancelText = App.L("Generic.No")
            OkText = App.L("Generic.Finish")

            lblInfo.Text = String.Format(App.L("AbortInstall.Info"), "TelviZa DMM Tool")

            CancelEnabled = False
            ApplyLayout()
        End Sub


        ''' <summary>
        ''' Wird nach Anzeigen des Formulars ausgeführt und räumt auf
        ''' </summary>
        Private Sub AbortInstallDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
            ' Uninstall-Informationen aus der Registrierung löschen
            Try
                ' OpenSubKey returns Nothing when the Uninstall key is missing, and opening HKLM
                ' for writing can fail without administrator rights. The empty Catch absorbs both
                ' cases, so the shortcut and directory cleanup below still runs.
                RemoveUninstallData()
            Catch
            End Try

            ' Verknüpfungen löschen
            Dim LinkPath As String
            LinkPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), "DMM Tool.lnk")
            If File.Exists(LinkPath) Then File.Delete(LinkPath)
            LinkPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "DMM Tool.lnk")
            If File.Exists(LinkPath) Then File.Delete(LinkPath)

            ' Programmverzeichnis löschen
            If Directory.Exists(_InstallLocation) Then
                ' The recursive flag lets the directory be removed even when it still holds files
                ' or subfolders.
                Directory.Delete(_InstallLocation, True)
            End If
        End Sub

        ''' <summary>
        ''' Deinstallationsinformationen aus der Registrierung entfernen
        ''' </summary>
        Private Shared Sub RemoveUninstallData()
            Using k As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall", True)
                k.DeleteSubKeyTree("{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}")
            End Using
        End Sub

        ''' <summary>
        ''' Ort der Installation
        ''' </summary>
        Friend WriteOnly Property InstallLocation() As String
            Set(ByVal value As String)
                _InstallLocation = value
            End Set
        End Property

    End Class
End Namespace
