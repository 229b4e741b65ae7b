' Lets the user set up data logging on a TelviZa_4075 device by choosing a storage, a sample count
' and a sampling interval, and shows the total logging time this gives. Each count is edited
' through a TrackBar and a NumericUpDown that copy each other's value, and each change
' recalculates the time label through UpdateInfo. The storage choice sets the upper bound of both
' pairs. Apply packs the values into a LogInfo for the device's LoggingConfig, while Start and
' Stop call the device directly; each button casts App.Device to TelviZa_4075 when clicked.
Imports DMM.DataFrames

Namespace DMM.UI

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class P4075LoggingDialog : Inherits DialogBase
        Private lblStorage As New Label
        Private WithEvents cboStorage As New ComboBox
        Private lblSamples As New Label
        ''' <summary>
        ''' Samples and interval each use a TrackBar plus NumericUpDown pair; both members of a pair
        ''' are always given the same Minimum and Maximum, so copying one's value into the other
        ''' stays in range.
        ''' </summary>
        Private WithEvents tbSamples As New TrackBar
        Private WithEvents nudSamples As New NumericUpDown
        Private lblInterval As New Label
        Private WithEvents tbInterval As New TrackBar
        Private WithEvents nudInterval As New NumericUpDown
        Private lblResult As New Label
        Private WithEvents btnApply As New Button
        Private WithEvents btnStart As New Button
        Private WithEvents btnStop As New Button

        Friend Sub New()
            Image = Helper.GetImage("Logger_128.png")
            Text = App.L.Item("Devices.TelviZa4075.Logging.Title")
            Help = App.L.Item("Devices.TelviZa4075.Logging.Message")
            Controls.AddRange(New Control() {lblStorage, cboStorage, lblSamples, tbSamples, nudSamples,
                                             lblInterval, tbInterval, nudInterval, lblResult, btnApply,
                                             btnStart, btnStop})

            With lblStorage
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Logging.Storage")
                .Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            End With

            cboStorage.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY,
                                              CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
            cboStorage.DropDownStyle = ComboBoxStyle.DropDownList
            ' The localized entry holds one storage name per line; splitting on both CR and LF
            ' with RemoveEmptyEntries keeps the empty piece between them out of the list. Item
            ' order matters, because btnApply_Click maps indices 0, 1 and 2 to the three
            ' LoggingTarget values.
            cboStorage.Items.AddRange(App.L.Item("Devices.TelviZa4075.Logging.Storages").Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
            ' Needs at least one entry in the resource, or this assignment throws; it also raises
            ' SelectedIndexChanged, which applies the 31424 limits.
            cboStorage.SelectedIndex = 0

            With lblSamples
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Logging.Samples")
                .Location = New Point(lblStorage.Left, cboStorage.Bottom + Helper.IPadY)
            End With

            ' Both rows end flush with the combo box's right edge: the numeric box fills the last
            ' 60 scaled pixels after an IPadX gap, while the trackbar sticks out 8 scaled pixels
            ' past each side of the remaining space, so it reaches under the numeric box.
            tbSamples.Bounds = New Rectangle(cboStorage.Left - CInt(8 * Helper.MulX), lblSamples.Top,
                                             cboStorage.Width - CInt(60 * Helper.MulX) + CInt(16 * Helper.MulX), cboStorage.Height)
            nudSamples.Bounds = New Rectangle(tbSamples.Right - CInt(8 * Helper.MulX) + Helper.IPadX, lblSamples.Top,
                                              CInt(60 * Helper.MulX) - Helper.IPadX, cboStorage.Height)
            nudSamples.TextAlign = HorizontalAlignment.Right
            tbSamples.Minimum = 1
            tbSamples.Maximum = 31424
            tbSamples.TickStyle = TickStyle.None
            nudSamples.Minimum = Decimal.One
            nudSamples.Maximum = 31424

            With lblInterval
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Logging.Interval")
                .Location = New Point(lblStorage.Left, nudSamples.Bottom + Helper.IPadY)
            End With

            tbInterval.Bounds = New Rectangle(tbSamples.Left, lblInterval.Top,
                                             tbSamples.Width, cboStorage.Height)
            nudInterval.Bounds = New Rectangle(nudSamples.Left, lblInterval.Top,
                                              nudSamples.Width, cboStorage.Height)
            nudInterval.TextAlign = HorizontalAlignment.Right
            tbInterval.Minimum = 1
            tbInterval.Maximum = 31424
            tbInterval.TickStyle = TickStyle.None
            nudInterval.Minimum = Decimal.One
            nudInterval.Maximum = 31424

            lblResult.AutoSize = True
            ' Shows 0 h, 0 min, 1 s, which is the time for the minimum of one sample at a
            ' one-second interval, until UpdateInfo first rewrites it.
            lblResult.Text = String.Format(App.ICul, App.L.Item("Devices.TelviZa4075.Logging.Result"), 0, 0, 1)
            lblResult.Location = New Point(lblStorage.Left, nudInterval.Bottom + Helper.IPadY)

            ' Controls brought to front later draw above earlier ones, so where the widened
            ' trackbars overlap their neighbours, the result label and both numeric boxes stay
            ' visible.
            tbInterval.BringToFront()
            lblResult.BringToFront()
            nudInterval.BringToFront()
            nudSamples.BringToFront()

            ' Splits the span from the storage label's left edge to the combo box's right edge
            ' into three equal button widths. For example, a span of 331 gives 110 each, and the
            ' row is then 330 plus two IPadX gaps wide.
            Dim OneThird As Integer = (cboStorage.Right - lblStorage.Left) \ 3
            btnApply.Bounds = New Rectangle(lblStorage.Left, lblResult.Bottom + Helper.IPadY,
                                            OneThird, btnApply.Height)
            btnApply.Text = App.L.Item("Devices.TelviZa4075.Logging.Apply")
            btnApply.BackColor = SystemColors.Control
            btnApply.UseVisualStyleBackColor = True
            btnStart.Bounds = New Rectangle(btnApply.Right + Helper.IPadX, lblResult.Bottom + Helper.IPadY,
                                            OneThird, btnApply.Height)
            btnStart.Text = App.L.Item("Devices.TelviZa4075.Logging.Start")
            btnStart.BackColor = SystemColors.Control
            btnStart.UseVisualStyleBackColor = True
            btnStop.Bounds = New Rectangle(btnStart.Right + Helper.IPadX, lblResult.Bottom + Helper.IPadY,
                                           OneThird, btnApply.Height)
            btnStop.Text = App.L.Item("Devices.TelviZa4075.Logging.Stop")
            btnStop.BackColor = SystemColors.Control
            btnStop.UseVisualStyleBackColor = True

            OkOnly = True
            ApplyLayout()
        End Sub

        ''' <summary>
        ''' The first storage entry allows at most 31424 for samples and interval, and every other
        ''' entry allows 65535.
        ''' </summary>
        Private Sub cboStorage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboStorage.SelectedIndexChanged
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
        ''' This assignment raises nudSamples_ValueChanged, which writes the same number back to the
        ''' trackbar; because that value is unchanged, no further event follows and the
        ''' back-and-forth stops.
        ''' </summary>
        Private Sub tbSamples_ValueChanged_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbSamples.ValueChanged, tbSamples.Scroll
            nudSamples.Value = tbSamples.Value
            UpdateInfo()

        End Sub

        Private Sub nudSamples_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudSamples.ValueChanged
            tbSamples.Value = CType(nudSamples.Value, Integer)
            UpdateInfo()
        End Sub

        Private Sub tbInterval_ValueChanged_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbInterval.ValueChanged, tbInterval.Scroll
            nudInterval.Value = tbInterval.Value
            UpdateInfo()
        End Sub

        Private Sub nudInterval_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudInterval.ValueChanged
            tbInterval.Value = CType(nudInterval.Value, Integer)
            UpdateInfo()
        End Sub

        Private Sub btnApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApply.Click
            Try
                ' Assumes the current device is a TelviZa_4075; any other device type fails the
                ' cast and the exception is rethrown.
                Dim d As DataFrames.TelviZa_4075 = CType(App.Device, DataFrames.TelviZa_4075)
                Dim l As TelviZa_4075.LogInfo = Nothing
                ' Indices follow the order of the localized storage list; any other index leaves
                ' Target unassigned.
                Select Case cboStorage.SelectedIndex
                    Case 0
                        l.Target = TelviZa_4075.LoggingTarget.Internal
                    Case 1
                        l.Target = TelviZa_4075.LoggingTarget.ExternalSD
                    Case 2
                        l.Target = TelviZa_4075.LoggingTarget.ExternalUSB
                End Select
                ' Both numeric boxes stay between 1 and 65535, the UInt16 maximum, so these
                ' conversions cannot overflow.
                l.Interval = CType(nudInterval.Value, System.UInt16)
                l.Samples = CType(nudSamples.Value, System.UInt16)
                ' Only Apply writes LoggingConfig; Start and Stop pass just the storage flag, so
                ' edited counts reach the device object only through this button.
                d.LoggingConfig = l
                MsgBox(App.L.Item("Devices.TelviZa4075.Logging.ApplyOk"), MsgBoxStyle.Information)
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub btnStart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStart.Click
            Try
                Dim d As DataFrames.TelviZa_4075 = CType(App.Device, DataFrames.TelviZa_4075)
                ' Passes True only for the first storage entry; the second and third entries both
                ' pass False.
                d.StartLog(cboStorage.SelectedIndex = 0)
                MsgBox(App.L.Item("Devices.TelviZa4075.Logging.StartOk"), MsgBoxStyle.Information)
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub btnStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStop.Click
            Try
                Dim d As DataFrames.TelviZa_4075 = CType(App.Device, DataFrames.TelviZa_4075)
                d.StopLog(cboStorage.SelectedIndex = 0)
                MsgBox(App.L.Item("Devices.TelviZa4075.Logging.StopOk"), MsgBoxStyle.Information)
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Private Sub UpdateInfo()
            ' The total time is samples × interval in seconds. Hours come from Math.Floor of
            ' TotalHours, so they keep counting past 24, while minutes and seconds are the parts
            ' within the hour. For example, 100 samples at 1000 s give 100000 s, shown as 27, 46
            ' and 40.
            Dim t As TimeSpan = TimeSpan.FromSeconds(nudSamples.Value * nudInterval.Value)
            lblResult.Text = String.Format(App.ICul, App.L.Item("Devices.TelviZa4075.Logging.Result"),
                                           Math.Floor(t.TotalHours), t.Minutes, t.Seconds)
        End Sub
    End Class
End Namespace
