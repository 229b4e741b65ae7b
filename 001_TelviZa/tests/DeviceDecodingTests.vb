Imports TelviZa
Imports TelviZa.Devices

''' <summary>
''' Every serial model decodes a packet made for it the way the serial link hands it on: the bytes
''' go through the model's PreProcessData (a template instance, App.Device) and the packet it
''' returns builds a frame of the model's type.
''' </summary>
Public Class DeviceDecodingTests

    Private Shared Function Bytes(Hex As String) As Byte()
        Hex = Hex.Replace(" ", "")
        Return Enumerable.Range(0, Hex.Length \ 2).Select(Function(I) Convert.ToByte(Hex.Substring(I * 2, 2), 16)).ToArray
    End Function

    ''' <summary>
    ''' Feeds the packet up to three times, as a meter repeats it, and builds the first frame.
    ''' </summary>
    Private Shared Function Decode(Model As String, Packet As Byte()) As Device
        Dim Type As Type = GetType(Device).Assembly.GetType("TelviZa.Devices." & Model.Replace(" "c, "_"c))
        App.Connection = Nothing
        App.Device = CType(Activator.CreateInstance(Type, New Object() {New Byte() {}}), Device)
        For I As Integer = 1 To 3
            Dim Data As Byte() = App.Device.PreProcessData(CType(Packet.Clone, Byte()))
            If Data IsNot Nothing Then Return CType(Activator.CreateInstance(Type, New Object() {Data}), Device)
        Next
        Throw New Xunit.Sdk.XunitException(Model & " built no packet")
    End Function

    <Theory>
    <InlineData("TelviZa 2025", "2B 31 32 33 34 20 31 30 00 00 80 0C 0D 0A", 1.234)>
    <InlineData("TelviZa 3315", "31 31 32 33 34 3B 30 30 3A 0D 0A", 1.234)>
    <InlineData("TelviZa 3415", "16 20 3A 4B 5D 68 7F 84 9E A0 B0 C0 D2 E0 F0", 1.234)>
    <InlineData("TelviZa 3430", "B0 31 32 B3 34 B5 3B B0 B0 B0 BA B0 0D 8A", 1.2345)>
    <InlineData("TelviZa 3440 BT3", "A0 80 02 00 B6 F3 9D 3F 00 00 C0 40 36 56 20 20 00 26 12 15 19 50 00 00 00 00 A1", 1.234)>
    <InlineData("TelviZa 4000", "A1 01 00 00 00 01 02 03 04 00 00 00 00 00", 1.234)>
    <InlineData("TelviZa 4000", "A1 01 00 00 07 01 02 03 04 00 00 00 00 00", 71.234)>
    <InlineData("TelviZa 4075", "2B 31 2E 33 34 35 20 56 20 44 43 20 30 30 0D 0A", 1.345)>
    <InlineData("TelviZa 4090", "30 31 32 33 34 35 3B 30 30 30 3A 30 0D 0A", 1.2345)>
    <InlineData("TelviZa 4390", "A5 A5 06 D5 1B 2F 07 00 04 00", 1.234)>
    Public Sub SerialModelDecodesADcVoltage(Model As String, Packet As String, Volts As Double)
        Dim Frame As Device = Decode(Model, Bytes(Packet))
        Assert.Equal(Model, Frame.Model)
        Assert.Equal("V", Frame.Primary.Unit)
        Assert.Equal("", If(Frame.Primary.Range, ""))
        Assert.Equal(Volts, Frame.Primary.UnitValue, 4)
        Assert.True(Frame.DC)
    End Sub

    <Fact>
    Public Sub LowBatteryFlagIsDecoded()
        Assert.False(Decode("TelviZa 4390", Bytes("A5 A5 06 D5 1B 2F 07 00 04 00")).Batt)
        Assert.True(Decode("TelviZa 4390", Bytes("A5 A5 06 D5 1B 2F 07 00 05 00")).Batt)
    End Sub

    <Fact>
    Public Sub PacketSplitAcrossReadsIsJoined()
        App.Device = New TelviZa_4000(New Byte() {})
        Dim Packet As Byte() = Bytes("A1 01 00 00 00 01 02 03 04 00 00 00 00 00")
        Assert.Null(App.Device.PreProcessData(Packet.Take(5).ToArray))
        Assert.Equal(Packet, App.Device.PreProcessData(Packet.Skip(5).ToArray))
    End Sub

    ''' <summary>
    ''' A read that holds more than one packet gives the whole one: the 3315's frame with part of
    ''' the next, the 3415's packet with the start byte of the next.
    ''' </summary>
    <Fact>
    Public Sub ReadHoldingMoreThanOnePacketGivesTheWholeOne()
        App.Connection = Nothing
        App.Device = New TelviZa_3315(New Byte() {})
        Dim Frame As Byte() = Bytes("31 31 32 33 34 3B 30 30 3A 0D 0A")
        Assert.Null(App.Device.PreProcessData(Frame.Concat(Frame.Take(5)).ToArray))
        Assert.Equal(Frame, App.Device.PreProcessData(Frame.Skip(5).Concat(Frame).ToArray))

        App.Device = New TelviZa_3415(New Byte() {})
        Dim Packet As Byte() = Bytes("16 20 3A 4B 5D 68 7F 84 9E A0 B0 C0 D2 E0 F0")
        Assert.Equal(Packet, App.Device.PreProcessData(Packet.Concat(Packet.Take(1)).ToArray))
    End Sub

    <Fact>
    Public Sub Model3315TakesEveryOtherFrameOfAStream()
        App.Connection = Nothing
        App.Device = New TelviZa_3315(New Byte() {})
        Dim Frames As New List(Of Device)
        For I As Integer = 1 To 6
            Dim Data As Byte() = App.Device.PreProcessData(Bytes("31 31 32 33 34 3B 30 30 3A 0D 0A"))
            If Data IsNot Nothing Then Frames.Add(New TelviZa_3315(Data))
        Next
        Assert.Equal(3, Frames.Count)
        Assert.All(Frames, Sub(F) Assert.Equal(1.234, F.Primary.UnitValue, 6))
    End Sub
End Class
