Namespace TelviZa.UI
Partial Class TriggerDialog

    Private lblValue As New Label
    Private nudValue As New NumericUpDown
    Private lblCurrentText As New Label
    Private lblCurrent As New Label
    Private WithEvents cbType As New ComboBox

End Class
End Namespace
