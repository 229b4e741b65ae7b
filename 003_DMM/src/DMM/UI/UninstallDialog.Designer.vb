Namespace DMM.UI
Partial Class UninstallDialog
    Inherits DialogBase

    Private lblInfo As Label

End Class
End Namespace
