Imports System.Runtime.InteropServices

Namespace TelviZa.Core.CC2540

  ''' <summary>
  ''' The vendor-specific HCI commands of the CC2540 dongle, as command packets: type 0x01, the
  ''' opcode little-endian, the parameter length, the parameters.
  ''' </summary>
  <ComVisible(False)>
  Friend NotInheritable Class HCICmds

    ''' <summary>
    ''' Every packet that Packet builds starts with CommandPacket; EventPacket and
    ''' VendorSpecificEvent are the first two bytes of the dongle's replies, which the values of
    ''' HCIEvents then follow.
    ''' </summary>
    Friend Const CommandPacket As Byte = &H1
    Friend Const EventPacket As Byte = &H4
    Friend Const VendorSpecificEvent As Byte = &HFF

    ''' <summary>
    ''' Packet puts four header bytes in front of the parameters, with the opcode low byte first.
    ''' For example, OpCode &amp;HFE04 with three parameters gives 01 04 FE 03 followed by those
    ''' three bytes.
    ''' </summary>
    Friend Shared Function Packet(ByVal OpCode As UShort, ByVal Params As Byte()) As Byte()
      ' VB array bounds are upper indexes, so this holds 4 + Params.Length bytes: the header plus
      ' every parameter byte.
      Dim Data(3 + Params.Length) As Byte
      Data(0) = CommandPacket
      Data(1) = CByte(OpCode And &HFF)
      Data(2) = CByte(OpCode >> 8)
      ' The length field is a single byte, so CByte throws an OverflowException once Params has
      ' more than 255 bytes.
      Data(3) = CByte(Params.Length)
      Array.Copy(Params, 0, Data, 4, Params.Length)
      Return Data
    End Function

    <ComVisible(False)>
    Friend NotInheritable Class GAPCmds

      ''' <summary>
      ''' Starts the GAP layer of the dongle, by default as central (profile role 0x08).
      ''' </summary>
      <ComVisible(False)>
      Friend NotInheritable Class GAP_DeviceInit
        Friend Const OpCode As UShort = &HFE00
        Friend ProfileRole As Byte = &H8
        Friend MaxScanResponses As Byte = 5
        Friend IRK(15) As Byte
        Friend CSRK(15) As Byte
        Friend SignCounter As UInteger = 1

        ''' <summary>
        ''' The parameters are role, scan responses, 16 IRK bytes, 16 CSRK bytes and a 4-byte
        ''' counter, which gives 38 parameter bytes and a 42-byte packet.
        ''' </summary>
        Friend Function GetBytes() As Byte()
          Dim Params As New List(Of Byte)
          Params.Add(ProfileRole)
          Params.Add(MaxScanResponses)
          Params.AddRange(IRK)
          Params.AddRange(CSRK)
          ' BitConverter uses the machine's byte order, which puts the low byte first only on
          ' little-endian hosts.
          Params.AddRange(BitConverter.GetBytes(SignCounter))
          Return Packet(OpCode, Params.ToArray)
        End Function
      End Class

      ''' <summary>
      ''' Scans for advertising devices; mode 0x03 finds all of them.
      ''' </summary>
      <ComVisible(False)>
      Friend NotInheritable Class GAP_DeviceDiscoveryRequest
        Friend Const OpCode As UShort = &HFE04
        Friend Mode As Byte = &H3
        Friend ActiveScan As Byte = 1
        Friend WhiteList As Byte = 0

        Friend Function GetBytes() As Byte()
          ' The defaults give the packet 01 04 FE 03 03 01 00.
          Return Packet(OpCode, New Byte() {Mode, ActiveScan, WhiteList})
        End Function
      End Class

      <ComVisible(False)>
      Friend NotInheritable Class GAP_EstablishLinkRequest
        Friend Const OpCode As UShort = &HFE09
        Friend HighDutyCycle As Byte = 0
        Friend WhiteList As Byte = 0
        Friend AddrTypePeer As Byte
        ''' <summary>
        ''' The six address bytes are sent in the order the caller stores them; nothing here
        ''' reverses them.
        ''' </summary>
        Friend PeerAddr(5) As Byte

        Friend Function GetBytes() As Byte()
          Dim Params As New List(Of Byte)
          Params.Add(HighDutyCycle)
          Params.Add(WhiteList)
          Params.Add(AddrTypePeer)
          ' This builds 3 fixed bytes plus the 6 of PeerAddr, so the parameter length is always 9.
          Params.AddRange(PeerAddr)
          Return Packet(OpCode, Params.ToArray)
        End Function
      End Class

      ''' <summary>
      ''' Ends a link; reason 0x13 is "remote user terminated connection".
      ''' </summary>
      <ComVisible(False)>
      Friend NotInheritable Class GAP_TerminateLinkRequest
        Friend Const OpCode As UShort = &HFE0A
        Friend ConnHandle As UShort
        Friend Reason As Byte = &H13

        Friend Function GetBytes() As Byte()
          ' ConnHandle is split low byte first, like the opcode, before the reason byte.
          Return Packet(OpCode, New Byte() {CByte(ConnHandle And &HFF), CByte(ConnHandle >> 8), Reason})
        End Function
      End Class
    End Class

    <ComVisible(False)>
    Friend NotInheritable Class GATTCmds

      ''' <summary>
      ''' Lists the characteristics between two handles; the answers come as ATT_ReadByTypeRsp.
      ''' </summary>
      <ComVisible(False)>
      Friend NotInheritable Class GATT_DiscAllChars
        Friend Const OpCode As UShort = &HFDB2
        Friend ConnHandle As UShort
        ''' <summary>
        ''' The defaults span every attribute handle, 1 through &amp;HFFFF.
        ''' </summary>
        Friend StartHandle As UShort = &H1
        Friend EndHandle As UShort = &HFFFF

        Friend Function GetBytes() As Byte()
          ' This gives six parameter bytes: the connection, start and end handles, each low byte
          ' first.
          Return Packet(OpCode, New Byte() {CByte(ConnHandle And &HFF), CByte(ConnHandle >> 8), _
            CByte(StartHandle And &HFF), CByte(StartHandle >> 8), CByte(EndHandle And &HFF), CByte(EndHandle >> 8)})
        End Function
      End Class

      <ComVisible(False)>
      Friend NotInheritable Class GATT_WriteCharValue
        Friend Const OpCode As UShort = &HFD92
        Friend ConnHandle As UShort
        Friend Handle As UShort
        ''' <summary>
        ''' With the empty default, only the four handle bytes are sent. Value may hold up to 251
        ''' bytes before the length byte in Packet overflows.
        ''' </summary>
        Friend Value As Byte() = New Byte() {}

        Friend Function GetBytes() As Byte()
          Dim Params As New List(Of Byte)
          Params.AddRange(New Byte() {CByte(ConnHandle And &HFF), CByte(ConnHandle >> 8), CByte(Handle And &HFF), CByte(Handle >> 8)})
          Params.AddRange(Value)
          Return Packet(OpCode, Params.ToArray)
        End Function
      End Class
    End Class
  End Class

  ''' <summary>
  ''' The vendor-specific events the dongle answers with (event code 0xFF, then this opcode).
  ''' </summary>
  Friend Enum HCIEvents As UShort
    ''' <summary>
    ''' Each value is the 16-bit opcode that follows event code &amp;HFF in a vendor-specific event.
    ''' </summary>
    GAP_DeviceInitDone = &H600
    GAP_DeviceDiscoveryDone = &H601
    GAP_LinkEstablished = &H605
    GAP_LinkTerminated = &H606
    GAP_HCI_ExtentionCommandStatus = &H67F
    ATT_ReadByTypeRsp = &H509
    ATT_HandleValueNotification = &H51B
  End Enum
End Namespace
