Namespace TelviZa.UI
Partial Class UnknownDataDialog

    Private lblDetails As New Label
    Private txtDetails As New TextBox

End Class
End Namespace
