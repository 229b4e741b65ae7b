Namespace TelviZa.UI
Partial Class AboutForm

    Private WithEvents pbHeader As New PictureBox
    Private lblHeader As New Label
    Private lblVersion As New Label
    Private lblCopyright As New Label
    Private lblMadeIn As New Label

End Class
End Namespace
