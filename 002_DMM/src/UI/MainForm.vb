' Main dialog with a clickable header image and two buttons. One button starts the tool executable
' and the other starts Setup.exe, both from the program's folder. The shared constructor loads the
' header bitmap once per process. The instance constructor lays out the controls top to bottom
' using Helper's scaled paddings and the captions from App.L, then sizes the form. Each button
' closes the dialog afterwards, which ends the ShowDialog call in Main and with it the program.
Imports System
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Namespace UI
    <System.Runtime.InteropServices.ComVisible(False)> Partial Friend NotInheritable Class MainForm
        Inherits Form

        ''' <summary>
        ''' Loaded once and shared by every MainForm instance.
        ''' </summary>
        Private Shared ReadOnly Header As Bitmap

        Shared Sub New()
            Using Stream As IO.Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DMM.Header.png")
                Using Bitmap As New Drawing.Bitmap(Stream)
                    ' The copy stays usable after the resource stream and the temporary bitmap are
                    ' disposed.
                    Header = New Bitmap(Bitmap)
                End Using
            End Using
            If Header Is Nothing Then
                Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
            End If
        End Sub

        Friend Sub New()
            Me.Font = UI.DefaultFont
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
            Me.Icon = UI.DefaultIcon
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.StartPosition = Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = App.Name

            pbHeader.Bounds = New Rectangle(0, 0, Header.Width, Header.Height)
            pbHeader.Image = Header
            pbHeader.SizeMode = PictureBoxSizeMode.CenterImage
            pbHeader.Cursor = Cursors.Hand
            pbHeader.BorderStyle = BorderStyle.None

            ' The localized caption is a format string in which {0} is replaced by the program
            ' name.
            btnLaunch.Text = String.Format(App.L.Item("MainForm.LaunchText"), App.Name)
            btnLaunch.UseVisualStyleBackColor = True

            btnSetup.Text = String.Format(App.L.Item("MainForm.SetupText"), App.Name)
            btnSetup.UseVisualStyleBackColor = True

            ' The header is added first so it sits at index 0, the position SetFormSize treats
            ' specially.
            Me.Controls.AddRange(New Control() {pbHeader, btnLaunch, btnSetup})
            ' The buttons span the header width minus the outer padding on both sides. Their
            ' height is 30 scaled, e.g. 37.5 at 1.25, which rounds to 38.
            btnLaunch.Bounds = New Rectangle(UI.OPadX, pbHeader.Bottom + UI.OPadY, Header.Width - 2 * UI.OPadX, 30 * UI.MulY)
            btnSetup.Bounds = New Rectangle(UI.OPadX, btnLaunch.Bottom + UI.IPadY, btnLaunch.Width, btnLaunch.Height)
            ' Must come after all bounds are set, since it measures the controls' current edges.
            UI.SetFormSize(Me)
        End Sub

        Private Sub pbHeader_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbHeader.Click
            ' Opens the localized homepage entry with the shell's default handler.
            Process.Start(L.Item("Links.Homepage"))
        End Sub

        Private Sub btnLaunch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLaunch.Click
            ' Tries "DMM Tool.exe" first and then "DMM_Tool.exe" in the executable's folder. A
            ' start failure is shown, but the dialog closes either way.
            Dim FileName As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DMM Tool.exe")
            If Not File.Exists(FileName) Then
                FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DMM_Tool.exe")
            End If
            Try
                Process.Start(FileName)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, App.Name)
            End Try
            Me.Close()
        End Sub

        Private Sub btnSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSetup.Click
            Try
                ' Setup.exe is resolved against the executable's folder, not the working directory
                ' used for Autorun.loc.
                Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setup.exe"))
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, App.Name)
            End Try
            Me.Close()
        End Sub
    End Class
End Namespace
