' Reports device data that could not be interpreted. ShowAsync packs the exception, device name
' and raw data into one object array and queues it on the thread pool, so the caller returns at
' once. The worker builds the dialog on that pool thread, fills a read-only fixed-width text box
' and shows it modally.
Namespace TelviZa.UI
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend NotInheritable Class UnknownDataDialog
    Inherits DialogBase

    Friend Shared Sub ShowAsync(ByVal ex As Exception, ByVal DeviceName As String, ByVal Data As String)
        ' WaitCallback takes a single state object, so the three values travel as an array that
        ' the worker unpacks by the same positions.
        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf ShowAsyncWorker), New Object() {ex, DeviceName, Data})
    End Sub

    Private Shared Sub ShowAsyncWorker(ByVal State As Object)
        Dim Params() As Object = CType(State, Object())
        Dim ex As Exception = CType(Params(0), Exception)
        Dim DeviceName As String = CType(Params(1), String)
        Dim Data As String = CType(Params(2), String)

        Using uddlg As New UnknownDataDialog
            ' The text is the inner exception message, then the device name with underscores shown
            ' as spaces (for example "Meter_A" becomes "Meter A"), then a blank line, then the raw
            ' data.
            uddlg.Data = ex.InnerException.Message & vbNewLine & "Device: " & DeviceName.Replace("_"c, " "c) & vbNewLine & vbNewLine & Data
            uddlg.ShowDialog()
        End Using
    End Sub

    Friend Sub New()
        Image = Helper.GetImage("Warning_128.png")
        Text = App.L("MainForm.Warning.UnknownDataTitle")
        Help = App.L("MainForm.Warning.UnknownDataMessage")
        OkOnly = True

        Controls.AddRange(New Control() {lblDetails, txtDetails})

        lblDetails.AutoSize = True
        lblDetails.Text = App.L("MainForm.Warning.UnknownDataDetails")
        lblDetails.Location = New Point(Helper.OPadX, Helper.OPadY + 2)

        txtDetails.ReadOnly = True
        txtDetails.Multiline = True
        ' The width of 210 is provisional and only used while ApplyLayout runs.
        txtDetails.Bounds = New Rectangle(Helper.OPadX, lblDetails.Bottom + Helper.IPadY, CInt(210 * Helper.MulX), CInt(200 * Helper.MulY))
        txtDetails.Font = Helper.SmallFixedFont


        ApplyLayout()

        ' After layout, the box is stretched across the final client width minus the outer padding
        ' on both sides.
        txtDetails.Bounds = New Rectangle(Helper.OPadX, lblDetails.Bottom + Helper.IPadY, ClientSize.Width - (2 * Helper.OPadX), CInt(200 * Helper.MulY))
    End Sub

    Friend WriteOnly Property Data() As String
        Set(ByVal value As String)
            txtDetails.Text = value
        End Set
    End Property

End Class
End Namespace
