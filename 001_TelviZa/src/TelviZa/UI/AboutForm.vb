' Builds a fixed-size about dialog. The shared constructor loads the embedded header image once
' for all instances. Each instance then fills its labels from the executable's file version info
' and stacks them under that image. Clicking the image opens the homepage link taken from the
' translation strings.
Imports System.IO

Namespace TelviZa.UI
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend NotInheritable Class AboutForm
    Inherits Form

    Private Shared ReadOnly Header As Bitmap

    Shared Sub New()
        Using strHead As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DMM.Header.png")
            Using bm As New Bitmap(strHead)
                ' Copying the bitmap detaches it from the resource stream, which the Using blocks
                ' dispose; a Bitmap made directly from a stream needs that stream to stay open.
                Header = New Bitmap(bm)
            End Using
        End Using

        If Header Is Nothing Then
            Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
        End If
    End Sub

    Friend Sub New()
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location)
        Dim vers As New Version(fvi.FileVersion)
        ' The build date is packed into the version: Build holds the year, and Revision holds
        ' month times 100 plus day. For example, a Revision of 1105 gives month 1105 \ 100 = 11
        ' and day 1105 Mod 100 = 5.
        Dim builddate As New Date(vers.Build, vers.Revision \ 100, vers.Revision Mod 100)

        Font = Helper.DefaultFont
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Icon = Helper.DefaultIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Text = String.Format(App.ICul, App.L("AboutDialog.Title"), "TelviZa DMM Tool")

        pbHeader.Bounds = New Rectangle(0, 0, Header.Width, Header.Height)
        pbHeader.Image = Header
        pbHeader.SizeMode = PictureBoxSizeMode.CenterImage
        pbHeader.Cursor = Cursors.Hand

        lblHeader.AutoSize = True
        lblHeader.Text = "TelviZa DMM Tool"
        lblHeader.Font = Helper.BoldFont

        lblVersion.AutoSize = True
        lblVersion.Text = String.Format(App.SCul, App.L("AboutDialog.Version"), vers.Major, vers.Minor, builddate)

        lblCopyright.AutoSize = True
        lblCopyright.Text = fvi.LegalCopyright

        lblMadeIn.AutoSize = True
        lblMadeIn.Text = "Software: Made in Germany"

        Controls.AddRange(New Control() {pbHeader, lblHeader, lblVersion, lblCopyright, lblMadeIn})

        ' Each label's top is taken from the Bottom of the control above it, so these assignments
        ' must stay in this order.
        lblHeader.Location = New Point(Helper.OPadX, pbHeader.Bottom + Helper.OPadY)
        lblVersion.Location = New Point(Helper.OPadX, lblHeader.Bottom + Helper.IPadY)
        lblCopyright.Location = New Point(Helper.OPadY, lblVersion.Bottom + Helper.OPadY + Helper.IPadY)
        lblMadeIn.Location = New Point(Helper.OPadY, lblCopyright.Bottom + Helper.IPadY + Helper.IPadY)

        Helper.SetFormSize(Me)
    End Sub

    Private Sub pbHeader_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pbHeader.Click
        ' The target comes from the translation file, and Process.Start hands it to the shell.
        Process.Start(App.L("Links.Homepage"))
    End Sub

End Class
End Namespace
