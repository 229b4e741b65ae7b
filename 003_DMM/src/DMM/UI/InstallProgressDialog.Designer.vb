Namespace DMM.UI
Partial Friend Class InstallProgressDialog
    Inherits DialogBase

    Private lblInfo As Label
    Private pbProgress As ProgressBarEx
    Private WithEvents Worker As System.ComponentModel.BackgroundWorker

End Class
End Namespace
