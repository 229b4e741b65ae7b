Namespace TelviZa.UI
    ''' <summary>
    ''' Sends a message with the user's name and e-mail address to the feedback form, as the
    ''' ErrorDialog sends its report.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class FeedbackDialog : Inherits DialogBase
        Private lblPrivateDataHeader As New Label
        Private lblUser As New Label, txtUser As New TextBox
        Private lblEmail As New Label, txtEmail As New TextBox
        Private lblFeedback As New Label
        Private WithEvents txtFeedback As New TextBox

        Friend Sub New()
            Text = App.L.Item("FeedbackDialog.Title")
            Help = App.L.Item("FeedbackDialog.Message")
            OkText = App.L.Item("FeedbackDialog.Send")
            ' The link covers the whole label and carries no LinkData, so LinkClicked is
            ' overridden below.
            CustomLabel.Text = App.L.Item("PrivacyForm.Label")
            CustomLabel.Links.Add(0, CustomLabel.Text.Length)
            Controls.AddRange(New Control() {lblFeedback, txtFeedback, lblPrivateDataHeader, lblUser, txtUser, lblEmail, txtEmail})

            With lblFeedback
                .AutoSize = True
                .Text = App.L.Item("FeedbackDialog.Feedback")
                .Location = New Point(Helper.OPadX, Helper.OPadY)
            End With
            txtFeedback.Bounds = New Rectangle(Helper.OPadX, lblFeedback.Bottom + Helper.IPadY, CInt(350 * Helper.MulX) - Helper.IPadX, CInt(150 * Helper.MulY))
            txtFeedback.Multiline = True
            txtFeedback.AcceptsReturn = True
            txtFeedback.ScrollBars = ScrollBars.Vertical

            With lblPrivateDataHeader
                .AutoSize = True
                .Text = App.L.Item("ErrorDialog.PrivateDataHeader")
                .Location = New Point(Helper.OPadX, txtFeedback.Bottom + Helper.IPadY)
            End With

            With lblUser
                .AutoSize = True
                .Text = App.L.Item("ErrorDialog.YourName")
                .Location = New Point(Helper.OPadX, lblPrivateDataHeader.Bottom + Helper.IPadY + 2)
            End With
            txtUser.Bounds = New Rectangle(CInt(140 * Helper.MulX), lblPrivateDataHeader.Bottom + Helper.IPadY, CInt(210 * Helper.MulX) - Helper.IPadX, CInt(21 * Helper.MulY))

            With lblEmail
                .AutoSize = True
                .Text = App.L.Item("ErrorDialog.YourEmail")
                .Location = New Point(Helper.OPadX, txtUser.Bottom + Helper.IPadY + 2)
            End With
            txtEmail.Bounds = New Rectangle(txtUser.Left, txtUser.Bottom + Helper.IPadY, txtUser.Width, txtUser.Height)

            txtUser.Text = Settings.LastUser
            txtEmail.Text = Settings.LastMail
            ' Nothing to send yet.
            OkEnabled = False

            ApplyLayout()
        End Sub

        Private Sub FeedbackDialog_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
            txtFeedback.Focus()
        End Sub

        ''' <summary>
        ''' An empty message (or only blanks) cannot be sent.
        ''' </summary>
        Private Sub txtFeedback_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtFeedback.TextChanged
            OkEnabled = txtFeedback.Text.Trim.Length > 0
        End Sub

        ''' <summary>
        ''' Sends the form and returns the server's reply. Name and e-mail are remembered even if
        ''' sending fails.
        ''' </summary>
        Friend Function Send() As String
            Dim info As Dictionary(Of String, String) = Online.GetSystemInfoCollection()
            ' Padded to a fixed width, as in the ErrorDialog's report.
            info.Add("Name      ", txtUser.Text.Trim())
            info.Add("EMail     ", txtEmail.Text.Trim())
            info.Add("Feedback  ", txtFeedback.Text.Trim())

            Settings.LastUser = txtUser.Text
            Settings.LastMail = txtEmail.Text

            Return Online.SendForm(info, New Uri(App.FeedbackUrl))
        End Function

        ''' <summary>
        ''' Sending is the validation: the dialog stays open when it fails.
        ''' </summary>
        Protected Overrides Function OnValidate() As Boolean
            Try
                Dim Response As String = Send()
                ' Any reply not starting with "200 OK" is a failure.
                If Not Response.StartsWith("200 OK", StringComparison.OrdinalIgnoreCase) Then Throw New Exception(Response)
                MsgBox(App.L.Item("FeedbackDialog.Success"), MsgBoxStyle.Information)
                Return True
            Catch ex As Exception
                MsgBox(String.Format(App.L.Item("FeedbackDialog.Failure"), ex.Message), MsgBoxStyle.Critical)
                Return False
            End Try
        End Function

        Protected Overrides Sub LinkClicked(ByVal e As LinkLabelLinkClickedEventArgs)
            Using f As New PrivacyForm()
                f.ShowDialog()
            End Using
        End Sub
    End Class
End Namespace
