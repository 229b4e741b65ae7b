Imports TelviZa.Core

Namespace TelviZa.UI
Partial Friend NotInheritable Class MainForm
  Inherits System.Windows.Forms.Form

#Region "Controls"
  Private MainMenu As New MainMenu
  Private WithEvents MenuFile As New MenuItem
  Private WithEvents MenuFileNew As New MenuItem
  Private WithEvents MenuFileOpen As New MenuItem
  Private WithEvents MenuFileSave As New MenuItem
  Private WithEvents MenuFileCopy As New MenuItem
  Private WithEvents MenuFileCopyWithHeader As New MenuItem
  Private WithEvents MenuFileCopyAll As New MenuItem
  Private WithEvents MenuFileCopySelection As New MenuItem
  Private WithEvents MenuFileDisableStandby As New MenuItem
  Private WithEvents MenuFileAutoSave As New MenuItem
  Private MenuSeperator1 As New MenuItem
  Private WithEvents MenuFileLanguage As New MenuItem
  Private WithEvents MenuFileSettings As New MenuItem
  Private MenuSeperator2 As New MenuItem
  Private WithEvents MenuFileExit As New MenuItem
  Private WithEvents MenuConnection As New MenuItem
  Private WithEvents MenuConnectionDevice As New MenuItem
  Private WithEvents MenuConnectionDisConnect As New MenuItem
  Private MenuSeperator3 As New MenuItem
  Private WithEvents MenuConnectionConnectServer As New MenuItem
  Private WithEvents MenuConnectionStartStopServer As New MenuItem
  Private MenuSeperator4 As New MenuItem
  Private WithEvents MenuConnectionCreateShortcut As New MenuItem
  Private WithEvents MenuAdvanced As New MenuItem
  Private WithEvents MenuAdvancedAlert As New MenuItem
  Private WithEvents MenuAdvancedManual As New MenuItem
  Private WithEvents MenuAdvancedTrigger As New MenuItem
  Private WithEvents MenuAdvancedMinMax As New MenuItem
  Private WithEvents MenuAdvancedInterval As New MenuItem
  Private WithEvents MenuAdvancedTimeRegion As New MenuItem
  Private MenuRemoteControl As New MenuItem() With {.Visible = False}
  Private WithEvents MenuPause As New MenuItem
  Private MenuHelp As New MenuItem
  Private WithEvents MenuHelpHelp As New MenuItem
  Private WithEvents MenuHelpFeedback As New MenuItem
  Private WithEvents MenuHelpPrivacy As New MenuItem
  Private WithEvents MenuHelpAbout As New MenuItem
  Private WithEvents MenuUpdate As New MenuItem
  Private WithEvents AutoSaveTimer As Timer
  Private Lcd As TelviZa.UI.LCD.LcdBase = New TelviZa.UI.LCD.Dummy
  Private lblActualText As New Label
  Private lblActual As New Label
  Private lblMinText As New Label
  Private lblMin As New Label
  Private lblMaxText As New Label
  Private lblMax As New Label
  Private lblAvgText As New Label
  Private lblAvg As New Label
  Private lblAvg1minText As New Label
  Private lblAvg1min As New Label
  Private Logo As New Logo
  Private WithEvents btnTrigger As New Button
  Private lblWarning1 As New Label
  Private lblWarning2 As New Label
  Private scLogContainer As New SplitContainer
  Private WithEvents lvLog As New BufferedListView
  Private chDummy As New ColumnHeader
  Private chIndex As New ColumnHeader
  Private chTime As New ColumnHeader
  Private chValue As ColumnHeader = New ColumnHeader
  Private chUnit As New ColumnHeader
  Private chSecValue As New ColumnHeader
  Private chSecUnit As New ColumnHeader
  Private WithEvents Chart As New ChartControl
  Private ToolTip As New ToolTip
  Private Wait As New WaitControl
  Private WithEvents LogContext As New ContextMenu
  Private WithEvents LogContextAutoScroll As New MenuItem
  Private WithEvents LogContextClearSelection As New MenuItem
  Private WithEvents LogContextSaveSelection As New MenuItem
  Private WithEvents LogContextCopyAll As New MenuItem
  Private WithEvents LogContextCopySelection As New MenuItem
#End Region

End Class
End Namespace
