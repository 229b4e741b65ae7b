Namespace UI
    Partial Class MainForm
        Private WithEvents pbHeader As New PictureBox
        Private WithEvents btnLaunch As New Button
        Private WithEvents btnSetup As New Button
    End Class
End Namespace
