Imports System.Runtime.InteropServices
Imports TelviZa.Core.CC2540.HCICmds

Namespace TelviZa.Core.CC2540

  ''' <summary>
  ''' Drives a TI CC2540 dongle through its HCI on a serial line: initialise as central, scan,
  ''' link to the first device found, switch on the notifications of its first notifying
  ''' characteristic and hand their bytes on as eventRxData. The bytes from the line come in
  ''' through CmdBLE.EnQueueData; the commands go out through the writer given to Start.
  ''' </summary>
  <ComVisible(False)>
  Friend NotInheritable Class halCC2540

    Friend Event Connected(ByVal sender As Object, ByVal e As EventArgs)
    Friend Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    Friend Event eventRxData(ByVal sender As Object, ByVal e As eventRxDataEventArgs)

    ''' <summary>
    ''' 0: silent; above 0 every HCI packet is written to the debug output.
    ''' </summary>
    Private ReadOnly DebugLevel As UShort
    Private Tx As Action(Of Byte())
    Private ConnHandle As UShort
    Private IsLinked As Boolean
    Private NotifyHandle As UShort

    Friend ReadOnly CmdBLE As RxQueue

    Friend Sub New()
      Me.New(0US)
    End Sub

    Friend Sub New(ByVal DebugLevel As UShort)
      Me.DebugLevel = DebugLevel
      CmdBLE = New RxQueue(Me)
    End Sub

    ''' <summary>
    ''' Sends GAP_DeviceInit; the replies of the dongle carry the rest of the sequence.
    ''' </summary>
    Friend Sub Start(ByVal Tx As Action(Of Byte()), ByVal Init As GAPCmds.GAP_DeviceInit)
      Me.Tx = Tx
      IsLinked = False
      NotifyHandle = 0
      Send(Init.GetBytes)
    End Sub

    ''' <summary>
    ''' Ends the link to the meter, if there is one. The dongle confirms with GAP_LinkTerminated.
    ''' </summary>
    Friend Sub TerminateBLEconn()
      If Not IsLinked OrElse Tx Is Nothing Then Return
      IsLinked = False
      Send(New GAPCmds.GAP_TerminateLinkRequest With {.ConnHandle = ConnHandle}.GetBytes)
    End Sub

    Private Sub Send(ByVal Packet As Byte())
      If DebugLevel > 0 Then Debug.WriteLine("CC2540 <- " & BitConverter.ToString(Packet))
      Tx(Packet)
    End Sub

    ''' <summary>
    ''' Handles one vendor-specific event: its opcode, status and the parameters after the status.
    ''' </summary>
    Private Sub HandleEvent(ByVal OpCode As HCIEvents, ByVal Status As Byte, ByVal Params As Byte())
      If DebugLevel > 0 Then Debug.WriteLine("CC2540 -> " & OpCode.ToString & " status " & Status & " " & BitConverter.ToString(Params))
      Select Case OpCode
        Case HCIEvents.GAP_HCI_ExtentionCommandStatus
          ' A refused command stops the sequence; a refused terminate only means no link.
          If Status <> 0 AndAlso Params.Length >= 2 AndAlso BitConverter.ToUInt16(Params, 0) <> GAPCmds.GAP_TerminateLinkRequest.OpCode Then
            RaiseEvent Disconnected(Me, EventArgs.Empty)
          End If

        Case HCIEvents.GAP_DeviceInitDone
          If Status <> 0 Then
            RaiseEvent Disconnected(Me, EventArgs.Empty)
          Else
            Send(New GAPCmds.GAP_DeviceDiscoveryRequest().GetBytes)
          End If

        Case HCIEvents.GAP_DeviceDiscoveryDone
          ' Params: number of devices, then per device event type, address type, address (6).
          If Status <> 0 OrElse Params.Length < 9 OrElse Params(0) = 0 Then
            RaiseEvent Disconnected(Me, EventArgs.Empty)
          Else
            Dim Link As New GAPCmds.GAP_EstablishLinkRequest
            Link.AddrTypePeer = Params(2)
            Array.Copy(Params, 3, Link.PeerAddr, 0, 6)
            Send(Link.GetBytes)
          End If

        Case HCIEvents.GAP_LinkEstablished
          ' Params: address type, address (6), connection handle, ...
          If Status <> 0 OrElse Params.Length < 9 Then
            RaiseEvent Disconnected(Me, EventArgs.Empty)
          Else
            ConnHandle = BitConverter.ToUInt16(Params, 7)
            IsLinked = True
            RaiseEvent Connected(Me, EventArgs.Empty)
            Send(New GATTCmds.GATT_DiscAllChars With {.ConnHandle = ConnHandle}.GetBytes)
          End If

        Case HCIEvents.ATT_ReadByTypeRsp
          ' Params: connection handle, PDU length, length of one entry, then the entries:
          ' handle (2), properties (1), value handle (2), UUID.
          If Status = 0 AndAlso Params.Length >= 4 AndAlso NotifyHandle = 0 Then
            Dim EntryLen As Integer = Params(3)
            Dim i As Integer = 4
            Do While EntryLen >= 5 AndAlso i + EntryLen <= Params.Length
              ' Property bit 0x10: notify.
              If (Params(i + 2) And &H10) <> 0 Then
                NotifyHandle = BitConverter.ToUInt16(Params, i + 3)
                Exit Do
              End If
              i += EntryLen
            Loop
          ElseIf Status <> 0 AndAlso IsLinked AndAlso NotifyHandle <> 0 Then
            ' The discovery is complete: the client configuration descriptor follows the value.
            Send(New GATTCmds.GATT_WriteCharValue With {.ConnHandle = ConnHandle, .Handle = CUShort(NotifyHandle + 1), .Value = New Byte() {1, 0}}.GetBytes)
          End If

        Case HCIEvents.ATT_HandleValueNotification
          ' Params: connection handle, PDU length, attribute handle, value.
          If Status = 0 AndAlso Params.Length >= 5 Then
            Dim Value(Params.Length - 6) As Byte
            Array.Copy(Params, 5, Value, 0, Value.Length)
            RaiseEvent eventRxData(Me, New eventRxDataEventArgs(Value))
          End If

        Case HCIEvents.GAP_LinkTerminated
          IsLinked = False
          RaiseEvent Disconnected(Me, EventArgs.Empty)
      End Select
    End Sub

    ''' <summary>
    ''' Collects the bytes from the dongle and cuts them into HCI event packets: type 0x04, event
    ''' code, parameter length, parameters.
    ''' </summary>
    <ComVisible(False)>
    Friend NotInheritable Class RxQueue
      Private ReadOnly Owner As halCC2540
      Private ReadOnly Buffer As New List(Of Byte)

      Friend Sub New(ByVal Owner As halCC2540)
        Me.Owner = Owner
      End Sub

      Friend Sub EnQueueData(ByVal Data As Byte())
        SyncLock Buffer
          Buffer.AddRange(Data)
          Do
            ' Bytes before an event packet are dropped.
            Dim Start As Integer = Buffer.IndexOf(EventPacket)
            If Start < 0 Then
              Buffer.Clear()
              Return
            End If
            If Start > 0 Then Buffer.RemoveRange(0, Start)
            If Buffer.Count < 3 Then Return
            Dim Length As Integer = Buffer(2)
            If Buffer.Count < 3 + Length Then Return
            Dim Packet As Byte() = Buffer.GetRange(0, 3 + Length).ToArray
            Buffer.RemoveRange(0, 3 + Length)
            ' Only the vendor-specific events carry the GAP, ATT and GATT answers.
            If Packet(1) = VendorSpecificEvent AndAlso Length >= 3 Then
              Dim Params(Length - 4) As Byte
              Array.Copy(Packet, 6, Params, 0, Params.Length)
              Owner.HandleEvent(CType(BitConverter.ToUInt16(Packet, 3), HCIEvents), Packet(5), Params)
            End If
          Loop
        End SyncLock
      End Sub
    End Class

    <ComVisible(False)>
    Friend NotInheritable Class eventRxDataEventArgs
      Inherits EventArgs

      Friend ReadOnly Data As Byte()

      Friend Sub New(ByVal Data As Byte())
        Me.Data = Data
      End Sub
    End Class
  End Class
End Namespace
