Imports TelviZa.Core.CC2540
Imports TelviZa.Core.CC2540.HCICmds.GAPCmds

Namespace TelviZa.Connection
  Friend NotInheritable Class BLE
    Inherits Serial

    Friend Sub New(ByVal Form As Form)
      MyBase.New(Form)
      halCC2540 = New halCC2540()
    End Sub

    Friend Sub New(ByVal Form As Form, ByVal dbgLevel As UShort)
      MyBase.New(Form)
      halCC2540 = New halCC2540(dbgLevel)
    End Sub

    Friend WithEvents halCC2540 As halCC2540

    Friend GAP_DeviceInit As New GAP_DeviceInit

#Region "Overrides"
    Protected Overrides Sub DoConnect(ByVal ConnectionString As String)
      MyBase.DoConnect(ConnectionString)
      ' The port is open: the dongle is initialised, and its replies lead on to the scan, the link
      ' and the meter's notifications.
      halCC2540.Start(AddressOf Write, GAP_DeviceInit)
    End Sub

    Friend Overrides Sub Dispose()
      ' The BLE link is ended before the base class disposes its own resources.
      halCC2540.TerminateBLEconn()
      MyBase.Dispose()
    End Sub

    Friend Overrides Sub HandleDataReceived()
      Dim Data As Byte() = ReadExisting()
      ' An empty read queues nothing.
      If Data.Length = 0 Then
        Return
      End If
      halCC2540.CmdBLE.EnQueueData(Data)
    End Sub
#End Region

    Private Sub halCC2540_Connected(ByVal sender As Object, ByVal e As EventArgs) Handles halCC2540.Connected
      RaiseConnected()
    End Sub
    Private Sub halCC2540_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles halCC2540.Disconnected
      RaiseDisconnected()
    End Sub
    Private Sub HandleRxDataEvent(ByVal sender As Object, ByVal e As Global.TelviZa.Core.CC2540.halCC2540.eventRxDataEventArgs) Handles halCC2540.eventRxData
      ' Decoded as the serial link decodes, which also reports data the device rejects.
      Decode(e.Data)
    End Sub

  End Class
End Namespace
