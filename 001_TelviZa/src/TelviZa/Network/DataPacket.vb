Imports System.IO
Imports System.Reflection
Imports TelviZa.Core
Imports TelviZa.Devices

Namespace TelviZa.Network
  ''' <summary>
  ''' One numbered packet between a server and its clients. On the wire: Int32 number, Byte type,
  ''' Int32 payload length, then the payload. A frame's payload is the device type name and the
  ''' decoded fields of the frame, so the client gets the same class with the same values without
  ''' decoding the raw bytes again (a frame read over USB would not decode on a network link). A
  ''' store's payload is the entry count and the entries.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class DataPacket

    Friend Enum PacketType As Byte
      Frame = 1
      Store = 2
    End Enum

    ''' <summary>
    ''' Raised while the payload of a store packet arrives, so the client can show how much of the
    ''' log it has.
    ''' </summary>
    Friend Shared Event OnProgressChanged(ByVal Sender As Object, ByVal e As ProgressEventArgs)

    Private Const ChunkSize As Integer = 4096

    Friend ReadOnly Number As Integer
    Friend ReadOnly Type As PacketType
    Friend ReadOnly Payload As Byte()

    Friend Sub New(ByVal Number As Integer, ByVal Type As PacketType, ByVal Payload As Byte())
      Me.Number = Number
      Me.Type = Type
      Me.Payload = Payload
    End Sub

#Region "Frame and store"
    Friend Shared Function FromFrame(ByVal Number As Integer, ByVal Frame As Device) As DataPacket
      Using S As New MemoryStream, W As New BinaryWriter(S, Text.Encoding.UTF8)
        W.Write(Frame.GetType.FullName)
        WriteFields(W, Frame)
        W.Flush()
        Return New DataPacket(Number, PacketType.Frame, S.ToArray)
      End Using
    End Function

    ''' <summary>
    ''' Rebuilds the frame as the server's device class: an empty instance (ApplyInfo only), then
    ''' the server's field values.
    ''' </summary>
    Friend Function ToFrame() As Device
      Using R As New BinaryReader(New MemoryStream(Payload), Text.Encoding.UTF8)
        Dim FrameType As System.Type = GetType(Device).Assembly.GetType(R.ReadString(), True)
        Dim Frame As Device = DirectCast(Activator.CreateInstance(FrameType, New Object() {New Byte() {}}), Device)
        ReadFields(R, Frame)
        Return Frame
      End Using
    End Function

    Friend Shared Function FromStore(ByVal Number As Integer, ByVal Entries As IList(Of DataStore.DataEntry)) As DataPacket
      Using S As New MemoryStream, W As New BinaryWriter(S, Text.Encoding.UTF8)
        W.Write(Entries.Count)
        For Each Entry As DataStore.DataEntry In Entries
          WriteFields(W, Entry)
        Next
        W.Flush()
        Return New DataPacket(Number, PacketType.Store, S.ToArray)
      End Using
    End Function

    Friend Function ToStore() As DataStore
      Dim Store As New DataStore
      Using R As New BinaryReader(New MemoryStream(Payload), Text.Encoding.UTF8)
        Dim Count As Integer = R.ReadInt32()
        For I As Integer = 1 To Count
          Dim Entry As New DataStore.DataEntry
          ReadFields(R, Entry)
          Store.AddEntry(Entry)
        Next
      End Using
      Return Store
    End Function
#End Region

#Region "Wire"
    Friend Sub WriteTo(ByVal Stream As Stream)
      Dim W As New BinaryWriter(Stream)
      W.Write(Number)
      W.Write(CByte(Type))
      W.Write(Payload.Length)
      W.Write(Payload)
      W.Flush()
    End Sub

    ''' <summary>
    ''' Reads one packet; Nothing when the stream ended before a new packet began. A stream that
    ''' ends inside a packet throws EndOfStreamException.
    ''' </summary>
    Friend Shared Function ReadFrom(ByVal Stream As Stream) As DataPacket
      Dim Header(8) As Byte
      Dim Read As Integer = 0, N As Integer
      Do While Read < Header.Length
        N = Stream.Read(Header, Read, Header.Length - Read)
        If N = 0 Then
          If Read = 0 Then Return Nothing
          Throw New EndOfStreamException()
        End If
        Read += N
      Loop
      Dim Number As Integer = BitConverter.ToInt32(Header, 0)
      Dim Type As PacketType = CType(Header(4), PacketType)
      Dim Length As Integer = BitConverter.ToInt32(Header, 5)

      Dim Payload(Length - 1) As Byte
      Read = 0
      Do While Read < Length
        N = Stream.Read(Payload, Read, Math.Min(ChunkSize, Length - Read))
        If N = 0 Then Throw New EndOfStreamException()
        Read += N
        If Type = PacketType.Store Then RaiseEvent OnProgressChanged(Nothing, New ProgressEventArgs(Read * 100.0 / Length))
      Loop
      Return New DataPacket(Number, Type, Payload)
    End Function

    ''' <summary>
    ''' Writes the public fields, sorted by name, of a device or data entry: numbers, texts, dates,
    ''' byte arrays, enums, and nested values of this program (ValueData). Fields of other types are
    ''' left out on both sides.
    ''' </summary>
    Private Shared Sub WriteFields(ByVal W As BinaryWriter, ByVal Obj As Object)
      For Each F As FieldInfo In GetFields(Obj.GetType)
        WriteValue(W, F.FieldType, F.GetValue(Obj))
      Next
    End Sub

    Private Shared Sub ReadFields(ByVal R As BinaryReader, ByVal Obj As Object)
      For Each F As FieldInfo In GetFields(Obj.GetType)
        F.SetValue(Obj, ReadValue(R, F.FieldType, F.GetValue(Obj)))
      Next
    End Sub

    ''' <summary>
    ''' The same for a structure (ValueData): typed ValueType, the box is filled in place and not
    ''' copied as an Object argument would be.
    ''' </summary>
    Private Shared Function ReadStructure(ByVal R As BinaryReader, ByVal Obj As ValueType) As Object
      For Each F As FieldInfo In GetFields(Obj.GetType)
        F.SetValue(Obj, ReadValue(R, F.FieldType, F.GetValue(Obj)))
      Next
      Return Obj
    End Function

    Private Shared Function GetFields(ByVal T As System.Type) As IEnumerable(Of FieldInfo)
      Return T.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) _
        .Where(Function(F) (F.IsPublic OrElse F.IsAssembly) AndAlso IsTransferred(F.FieldType)) _
        .OrderBy(Function(F) F.Name, StringComparer.Ordinal)
    End Function

    Private Shared Function IsTransferred(ByVal T As System.Type) As Boolean
      If T.IsEnum OrElse T Is GetType(Byte()) Then Return True
      Select Case System.Type.GetTypeCode(T)
        Case TypeCode.Boolean, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
             TypeCode.Int64, TypeCode.Double, TypeCode.Single, TypeCode.String, TypeCode.DateTime
          Return True
      End Select
      Return T.Assembly Is GetType(DataPacket).Assembly AndAlso Not T.IsArray AndAlso Not GetType(ComponentModel.Component).IsAssignableFrom(T)
    End Function

    Private Shared Sub WriteValue(ByVal W As BinaryWriter, ByVal T As System.Type, ByVal Value As Object)
      If T.IsEnum Then
        W.Write(Convert.ToInt64(Value, App.ICul))
        Return
      End If
      Select Case System.Type.GetTypeCode(T)
        Case TypeCode.Boolean : W.Write(CBool(Value))
        Case TypeCode.Byte : W.Write(CByte(Value))
        Case TypeCode.Int16 : W.Write(CShort(Value))
        Case TypeCode.UInt16 : W.Write(CUShort(Value))
        Case TypeCode.Int32 : W.Write(CInt(Value))
        Case TypeCode.UInt32 : W.Write(CUInt(Value))
        Case TypeCode.Int64 : W.Write(CLng(Value))
        Case TypeCode.Double : W.Write(CDbl(Value))
        Case TypeCode.Single : W.Write(CSng(Value))
        Case TypeCode.DateTime : W.Write(CDate(Value).ToBinary)
        Case Else
          ' Texts, byte arrays and nested values may be Nothing.
          W.Write(Value IsNot Nothing)
          If Value Is Nothing Then Return
          If T Is GetType(String) Then
            W.Write(CStr(Value))
          ElseIf T Is GetType(Byte()) Then
            W.Write(DirectCast(Value, Byte()).Length)
            W.Write(DirectCast(Value, Byte()))
          Else
            WriteFields(W, Value)
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Reads a value written by WriteValue. A nested value is filled in place when the field
    ''' already holds one.
    ''' </summary>
    Private Shared Function ReadValue(ByVal R As BinaryReader, ByVal T As System.Type, ByVal Current As Object) As Object
      If T.IsEnum Then Return [Enum].ToObject(T, R.ReadInt64())
      Select Case System.Type.GetTypeCode(T)
        Case TypeCode.Boolean : Return R.ReadBoolean()
        Case TypeCode.Byte : Return R.ReadByte()
        Case TypeCode.Int16 : Return R.ReadInt16()
        Case TypeCode.UInt16 : Return R.ReadUInt16()
        Case TypeCode.Int32 : Return R.ReadInt32()
        Case TypeCode.UInt32 : Return R.ReadUInt32()
        Case TypeCode.Int64 : Return R.ReadInt64()
        Case TypeCode.Double : Return R.ReadDouble()
        Case TypeCode.Single : Return R.ReadSingle()
        Case TypeCode.DateTime : Return Date.FromBinary(R.ReadInt64())
      End Select
      If Not R.ReadBoolean() Then Return Nothing
      If T Is GetType(String) Then Return R.ReadString()
      If T Is GetType(Byte()) Then Return R.ReadBytes(R.ReadInt32())
      If Current Is Nothing Then Current = Activator.CreateInstance(T, True)
      If T.IsValueType Then Return ReadStructure(R, DirectCast(Current, ValueType))
      ReadFields(R, Current)
      Return Current
    End Function
#End Region

  End Class
End Namespace
