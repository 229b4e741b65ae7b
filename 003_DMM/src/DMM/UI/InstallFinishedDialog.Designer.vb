Namespace DMM.UI
Partial Friend Class InstallFinishedDialog
    Inherits DialogBase

    Private lblInfo As Label
    Private chkStartmenu As CheckBox
    Private chkDesktop As CheckBox

End Class
End Namespace
