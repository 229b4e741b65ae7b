Namespace TelviZa.UI
Partial Class TimeRegionDialog

    Private lblStartTime As New Label
    Private WithEvents dtpStartTime As New DateTimePicker
    Private lblEndTime As New Label
    Private WithEvents dtpEndTime As New DateTimePicker

End Class
End Namespace
