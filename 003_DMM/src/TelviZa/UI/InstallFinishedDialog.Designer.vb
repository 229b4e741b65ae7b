Namespace TelviZa.UI

    Partial Friend Class InstallFinishedDialog
        Inherits DialogBase

        Private lblInfo As New System.Windows.Forms.Label
        Private chkStartmenu As New System.Windows.Forms.CheckBox
        Private chkDesktop As New System.Windows.Forms.CheckBox

    End Class
End Namespace
