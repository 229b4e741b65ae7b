Namespace TelviZa.UI
    Partial Friend Class AbortInstallDialog
        Inherits DialogBase

        Private lblInfo As New System.Windows.Forms.Label

    End Class
End Namespace
