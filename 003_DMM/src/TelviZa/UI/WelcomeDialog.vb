' Shows the first wizard page, which lists the available UI languages and switches the program
' language as soon as an entry is chosen. Choosing an entry sets App.L.Language and calls SetText,
' which reloads every caption in the new language and repositions the labels.
Namespace TelviZa.UI
	Friend Class WelcomeDialog
		Inherits DialogBase

		Private lblLanguageHead As New Label
		Private lblLanguage As New Label
		Private WithEvents cboLanguage As New ComboBox

		Friend Sub New()
			Image = Helper.GetImage("Setup.png")

			Text = String.Format(App.L("Welcome.Title"), "TelviZa DMM Tool")
			Help = App.L("Welcome.Message")

			CancelEnabled = False

			Controls.AddRange({lblLanguageHead, lblLanguage, cboLanguage})
			lblLanguageHead.AutoSize = True
			lblLanguageHead.Location = New Point(Helper.OPadX, Helper.OPadY)
			lblLanguage.AutoSize = True
			lblLanguage.Location = New Point(Helper.OPadX, lblLanguageHead.Bottom + Helper.IPadY)
			cboLanguage.Location = New Point(110 * Helper.MulX, lblLanguage.Top)
			cboLanguage.Width = 210 * Helper.MulX
			cboLanguage.DropDownStyle = ComboBoxStyle.DropDownList
			For Each Language As String In App.L.Languages
				' An empty language entry is shown and matched as "en"; each item reads like "de
				' (German)", using the culture's display name.
				If Language = "" Then Language = "en"
				Dim ItemText As String = Language & " (" & Globalization.CultureInfo.GetCultureInfo(Language).DisplayName & ")"
				cboLanguage.Items.Add(ItemText)
				' Setting SelectedIndex already raises SelectedIndexChanged, because WithEvents
				' wires the handler, so the matching language is applied during construction; if
				' nothing matches, the first entry is chosen below.
				If App.L.Language = Language Then cboLanguage.SelectedIndex = cboLanguage.Items.Count - 1
			Next
			If cboLanguage.SelectedIndex = -1 Then cboLanguage.SelectedIndex = 0

			SetText()
		End Sub
		Private Sub SetText()
			Text = String.Format(App.L("Welcome.Title"), "TelviZa DMM Tool")
			Help = String.Format(App.L("Welcome.Message"), "TelviZa DMM Tool")

			CancelText = App.L("Generic.Back")
			OkText = App.L("Generic.Next")

			lblLanguageHead.Text = App.L("Welcome.LanguageHead")
			lblLanguage.Text = App.L("Welcome.Language")

			' The labels are relocated after their text changes because AutoSize can change their
			' heights.
			lblLanguageHead.Location = New Point(Helper.OPadX, Helper.OPadY)
			lblLanguage.Location = New Point(Helper.OPadX, lblLanguageHead.Bottom + Helper.OPadY)
			cboLanguage.Location = New Point(110 * Helper.MulX, lblLanguage.Top)
			ApplyLayout()
		End Sub

		Private Sub cboLanguage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboLanguage.SelectedIndexChanged
			' The language code is taken as the first two characters of the item text, so "en
			' (English)" gives "en".
			Dim Language As String = DirectCast(cboLanguage.SelectedItem, String).Substring(0, 2)
			App.L.Language = Language
			SetText()
		End Sub
	End Class
End Namespace
