Imports Microsoft.VisualBasic
Imports TelviZa
Imports TelviZa.Connection
Imports TelviZa.Core.USBHID
Imports TelviZa.Devices

''' <summary>
''' USB HID on a machine without the meter's HID device: the link reports "no device", which
''' MainForm shows as the "no USB device" message, and the HidManager answers behind it.
''' </summary>
Public Class HidTests

    <Fact>
    Public Sub UsbLinkWithoutDeviceReportsNoneFound()
        App.Device = New TelviZa_2025(New Byte() {})
        Dim Link As New UsbHid(Nothing)
        App.Connection = Link
        Try
            Dim Ex = Assert.Throws(Of DeviceNotFoundException)(Sub() Link.Connect(""))
            Assert.False(Ex.FoundAny)
            Assert.False(Link.IsConnected)
        Finally
            Link.Dispose()
            App.Connection = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub HidManagerWithoutDeviceFindsNoneAndRefusesToOpen()
        Dim Hid As New HidManager(&H1A86, &HE008)
        Hid.AutoConnect = True
        Assert.Equal(TriState.False, Hid.CheckForDevice())
        Assert.False(Hid.IsConnected)
        Assert.Throws(Of HidException)(Sub() Hid.Connect())
    End Sub
End Class
