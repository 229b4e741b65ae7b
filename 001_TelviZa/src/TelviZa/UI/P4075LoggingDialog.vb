' Dialog that configures and controls data logging on a TelviZa_4075 held in App.Device. A storage
' combo picks the target and sets the allowed range. Each count, samples and interval, is edited
' through a trackbar mirrored by a numeric box. Every change recomputes the total logging time
' shown in the result label. Apply sends a LogInfo built from the current values, while Start and
' Stop pass only whether the first storage entry is selected.
Imports System.Drawing

Namespace TelviZa.UI
	<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class P4075LoggingDialog
	Inherits DialogBase

	Private lblStorage As New Label
	Private WithEvents cboStorage As New ComboBox

	Private lblSamples As New Label
	Private WithEvents tbSamples As New TrackBar,
		nudSamples As New NumericUpDown
	Private lblInterval As New Label
	Private WithEvents tbInterval As New TrackBar,
		nudInterval As New NumericUpDown
	Private lblResult As New Label

	Private WithEvents btnApply As New Button,
		btnStart As New Button,
		btnStop As New Button

	Friend Sub New()
		Me.Image = Helper.GetImage("Logger_128.png")
		Me.Text = L("Devices.TelviZa4075.Logging.Title")
		Me.Help = L("Devices.TelviZa4075.Logging.Message")

		Dim ButtonWidth As Int32
		Me.Controls.AddRange(New Control() {lblStorage, cboStorage, lblSamples, tbSamples, nudSamples, lblInterval, tbInterval, nudInterval, lblResult, btnApply, btnStart, btnStop})

		lblStorage.AutoSize = True
		lblStorage.Text = L("Devices.TelviZa4075.Logging.Storage")
		lblStorage.Location = New Point(Helper.OPadX, Helper.OPadY + 2)

		cboStorage.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
		cboStorage.DropDownStyle = ComboBoxStyle.DropDownList
		' Storage names come from one localized string, one name per line. RemoveEmptyEntries
		' stops CR/LF pairs from producing blank items.
		cboStorage.Items.AddRange(L("Devices.TelviZa4075.Logging.Storages").Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
		cboStorage.SelectedIndex = 0

		lblSamples.AutoSize = True
		lblSamples.Text = L("Devices.TelviZa4075.Logging.Samples")
		lblSamples.Location = New Point(lblStorage.Left, cboStorage.Bottom + Helper.IPadY)

		' The trackbar starts 8·MulX left of the combo and is 16·MulX wider than the combo minus
		' the numeric box. The numeric box begins 8·MulX before the trackbar's right edge, so the
		' two overlap.
		tbSamples.Bounds = New Rectangle(cboStorage.Left - CInt(8 * Helper.MulX), lblSamples.Top, cboStorage.Width - CInt(60 * Helper.MulX) + CInt(16 * Helper.MulX), cboStorage.Height)
		nudSamples.Bounds = New Rectangle(tbSamples.Right - CInt(8 * Helper.MulX) + Helper.IPadX, lblSamples.Top, CInt(60 * Helper.MulX) - Helper.IPadX, cboStorage.Height)
		nudSamples.TextAlign = HorizontalAlignment.Right
		tbSamples.Minimum = 1
		tbSamples.Maximum = 31424
		tbSamples.TickStyle = TickStyle.None
		nudSamples.Minimum = 1
		nudSamples.Maximum = 31424

		lblInterval.AutoSize = True
		lblInterval.Text = L("Devices.TelviZa4075.Logging.Interval")
		lblInterval.Location = New Point(lblStorage.Left, nudSamples.Bottom + Helper.IPadY)

		tbInterval.Bounds = New Rectangle(tbSamples.Left, lblInterval.Top, tbSamples.Width, cboStorage.Height)
		nudInterval.Bounds = New Rectangle(nudSamples.Left, lblInterval.Top, nudSamples.Width, cboStorage.Height)
		nudInterval.TextAlign = HorizontalAlignment.Right
		tbInterval.Minimum = 1
		tbInterval.Maximum = 31424
		tbInterval.TickStyle = TickStyle.None
		nudInterval.Minimum = 1
		nudInterval.Maximum = 31424

		lblResult.AutoSize = True
		' The placeholders are hours, minutes and seconds. 0, 0, 1 matches the starting product of
		' the minimum values, 1 sample × 1 s.
		lblResult.Text = String.Format(ICul, L("Devices.TelviZa4075.Logging.Result"), 0, 0, 1)
		lblResult.Location = New Point(lblStorage.Left, nudInterval.Bottom + Helper.IPadY)

		' The overlapping controls are raised in this order so that the result label and both
		' numeric boxes are drawn over the trackbar ends.
		tbInterval.BringToFront()
		lblResult.BringToFront()

		nudInterval.BringToFront()
		nudSamples.BringToFront()

		' Integer division splits the combo's span into three equal widths. The IPadX gaps are
		' added on top, so the button row ends about 2·IPadX past the combo.
		ButtonWidth = (cboStorage.Right - lblStorage.Left) \ 3
		btnApply.Bounds = New Rectangle(lblStorage.Left, lblResult.Bottom + Helper.IPadY, ButtonWidth, btnApply.Height)
		btnApply.Text = L("Devices.TelviZa4075.Logging.Apply")
		btnApply.BackColor = SystemColors.Control
		btnApply.UseVisualStyleBackColor = True

		btnStart.Bounds = New Rectangle(btnApply.Right + Helper.IPadX, lblResult.Bottom + Helper.IPadY, ButtonWidth, btnApply.Height)
		btnStart.Text = L("Devices.TelviZa4075.Logging.Start")
		btnStart.BackColor = SystemColors.Control
		btnStart.UseVisualStyleBackColor = True

		btnStop.Bounds = New Rectangle(btnStart.Right + Helper.IPadX, lblResult.Bottom + Helper.IPadY, ButtonWidth, btnApply.Height)
		btnStop.Text = L("Devices.TelviZa4075.Logging.Stop")
		btnStop.BackColor = SystemColors.Control
		btnStop.UseVisualStyleBackColor = True

		Me.OkOnly = True
		ApplyLayout()
	End Sub

	''' <summary>
	''' The first storage entry allows up to 31424. The others allow 65535, the largest value
	''' Convert.ToUInt16 accepts in btnApply_Click. When the limit is lowered, the controls clamp
	''' any larger current value.
	''' </summary>
	Private Sub cboStorage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboStorage.SelectedIndexChanged
		If cboStorage.SelectedIndex = 0 Then
			tbSamples.Maximum = 31424
			nudSamples.Maximum = 31424
			tbInterval.Maximum = 31424
			nudInterval.Maximum = 31424
		Else
			tbSamples.Maximum = 65535
			nudSamples.Maximum = 65535
			tbInterval.Maximum = 65535
			nudInterval.Maximum = 65535
		End If
	End Sub

	''' <summary>
	''' The trackbar and the numeric box feed each other. The echo stops because setting a control
	''' to its current value raises no further ValueChanged, so UpdateInfo can run twice for one
	''' edit.
	''' </summary>
	Private Sub tbSamples_ValueChanged_Scroll(sender As Object, e As EventArgs) Handles tbSamples.Scroll, tbSamples.ValueChanged
		nudSamples.Value = tbSamples.Value
		UpdateInfo()
	End Sub

	Private Sub nudSamples_ValueChanged(sender As Object, e As EventArgs) Handles nudSamples.ValueChanged
		tbSamples.Value = Convert.ToInt32(nudSamples.Value)
		UpdateInfo()
	End Sub

	Private Sub tbInterval_ValueChanged_Scroll(sender As Object, e As EventArgs) Handles tbInterval.Scroll, tbInterval.ValueChanged
		nudInterval.Value = tbInterval.Value
		UpdateInfo()
	End Sub

	Private Sub nudInterval_ValueChanged(sender As Object, e As EventArgs) Handles nudInterval.ValueChanged
		tbInterval.Value = Convert.ToInt32(nudInterval.Value)
		UpdateInfo()
	End Sub

	Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
		' If the cast or the device call throws, the success message is skipped and the exception
		' is rethrown to the caller.
		Try
			' App.Device must be a TelviZa_4075, or the cast throws before anything is sent.
			With DirectCast(App.Device, Devices.TelviZa_4075)
				Dim li As New Devices.TelviZa_4075.LogInfo
				' Indices 0–2 map in combo order to internal, SD and USB targets.
				Select Case cboStorage.SelectedIndex
					Case 0 : li.Target = Devices.TelviZa_4075.LoggingTarget.Internal
					Case 1 : li.Target = Devices.TelviZa_4075.LoggingTarget.ExternalSD
					Case 2 : li.Target = Devices.TelviZa_4075.LoggingTarget.ExternalUSB
				End Select
				' Both values stay within the UInt16 range because the control maxima never exceed
				' 65535.
				li.Interval = Convert.ToUInt16(nudInterval.Value)
				li.Samples = Convert.ToUInt16(nudSamples.Value)
				.LoggingConfig = li
			End With
			MsgBox(L("Devices.TelviZa4075.Logging.ApplyOk"), MsgBoxStyle.Information)
		Catch
			Throw
		End Try
	End Sub

	Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
		Try
			With DirectCast(App.Device, Devices.TelviZa_4075)
				' True only for the first storage entry, the same entry that Apply maps to the
				' internal target.
				.StartLog(cboStorage.SelectedIndex = 0)
			End With
			MsgBox(L("Devices.TelviZa4075.Logging.StartOk"), MsgBoxStyle.Information)
		Catch
			Throw
		End Try
	End Sub

	Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
		Try
			With DirectCast(App.Device, Devices.TelviZa_4075)
				' Uses the same Boolean as StartLog, so the storage currently selected decides
				' which log is stopped.
				.StopLog(cboStorage.SelectedIndex = 0)
			End With
			MsgBox(L("Devices.TelviZa4075.Logging.StopOk"), MsgBoxStyle.Information)
		Catch
			Throw
		End Try
	End Sub

	Private Sub UpdateInfo()
		' Total time is samples × interval seconds. Hours come from TotalHours, so they keep
		' counting past a day. For example, 31424 × 31424 = 987,467,776 s shows as 274296 h 36 min
		' 16 s.
		Dim ts As TimeSpan = TimeSpan.FromSeconds(nudSamples.Value * nudInterval.Value)
		lblResult.Text = String.Format(ICul, L("Devices.TelviZa4075.Logging.Result"), Math.Floor(ts.TotalHours), ts.Minutes, ts.Seconds)
	End Sub
End Class
End Namespace
