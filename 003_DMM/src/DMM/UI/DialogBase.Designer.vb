Namespace DMM.UI
	Partial Class DialogBase
		Inherits Form

		Private pbImage As New PictureBox
		Private lblHeader As New Label
		Private lblHelp As New Label
		Private pnlContent As New Panel
		Private WithEvents btnOk As New Button
		Private btnCancel As New Button
	End Class
End Namespace
