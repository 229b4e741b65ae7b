' Dialog for picking a time-of-day window with two up/down pickers showing hours, minutes and
' seconds. Setters place the given time on a fixed date, so the pickers differ only by time.
' Getters return that time on day 1/1/0001 with milliseconds dropped. When both pickers hold the
' same value, both getters return an empty DateTime, so start equals end.
Imports TelviZa.Core

Namespace TelviZa.UI
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend NotInheritable Class TimeRegionDialog
    Inherits DialogBase

    Friend Sub New()
        Image = Helper.GetImage("Time_128.png")
        Text = App.L("TriggerDialogs.RegionTitle")
        Help = App.L("TriggerDialogs.RegionMessage")

        Controls.AddRange(New Control() {lblStartTime, dtpStartTime, lblEndTime, dtpEndTime})

        lblStartTime.AutoSize = True
        lblStartTime.Text = App.L("TriggerDialogs.RegionStart")
        lblStartTime.Location = New Point(Helper.OPadX, Helper.OPadY + 2)
        ' Sizes are fixed pixel values scaled by the display factors; the end picker copies this
        ' geometry below.
        dtpStartTime.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        dtpStartTime.CustomFormat = "HH:mm:ss"
        dtpStartTime.Format = DateTimePickerFormat.Custom
        dtpStartTime.ShowUpDown = True

        lblEndTime.AutoSize = True
        lblEndTime.Text = App.L("TriggerDialogs.RegionEnd")
        lblEndTime.Location = New Point(Helper.OPadX, dtpStartTime.Bottom + Helper.IPadY + 2)
        dtpEndTime.Bounds = New Rectangle(dtpStartTime.Left, dtpStartTime.Bottom + Helper.IPadY, dtpStartTime.Width, dtpStartTime.Height)
        dtpEndTime.CustomFormat = "HH:mm:ss"
        dtpEndTime.Format = DateTimePickerFormat.Custom
        dtpEndTime.ShowUpDown = True

        ApplyLayout()
    End Sub

    Friend Property StartTime() As DateTime
        Get
            ' With equal pickers, for example 08:00:00 and 08:00:00, the region has no length, and
            ' both properties return New DateTime() instead of the picked time.
            If dtpStartTime.Value = dtpEndTime.Value Then
                Return New DateTime()
            Else
                Return New DateTime(1, 1, 1, dtpStartTime.Value.Hour, dtpStartTime.Value.Minute, dtpStartTime.Value.Second)
            End If
        End Get
        Set(ByVal value As DateTime)
            ' The seconds are kept but milliseconds are discarded, so a later equality test
            ' compares whole seconds only.
            dtpStartTime.Value = New DateTime(2000, 1, 1, value.Hour, value.Minute, value.Second)
        End Set
    End Property

    Friend Property EndTime() As DateTime
        Get
            If dtpStartTime.Value = dtpEndTime.Value Then
                Return New DateTime()
            Else
                Return New DateTime(1, 1, 1, dtpEndTime.Value.Hour, dtpEndTime.Value.Minute, dtpEndTime.Value.Second)
            End If
        End Get
        Set(ByVal value As DateTime)
            dtpEndTime.Value = New DateTime(2000, 1, 1, value.Hour, value.Minute, value.Second)
        End Set
    End Property

End Class
End Namespace
