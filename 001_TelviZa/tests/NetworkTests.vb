Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports TelviZa
Imports TelviZa.Core
Imports TelviZa.Devices
Imports TelviZa.Network

Public Class NetworkTests
    ''' <summary>
    ''' Upper bound for every wait on a BlockingCollection in this class, so a test fails instead of
    ''' hanging when an expected event never arrives.
    ''' </summary>
    Private Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    ''' Builds a TelviZa_2025 in which every field the round trip checks differs from its default
    ''' (raw bytes, Batt true, a negative bargraph, a range, UnitValue = Value / 1000, so 12.5 gives
    ''' 0.0125); a field the packet drops then shows as a failed assert.
    ''' </summary>
    Private Shared Function Frame(Value As Double, Unit As String) As Device
        Dim F As New TelviZa_2025(New Byte() {})
        F.RawData = New Byte() {0, 1, 2, 3}
        F.Primary = New ValueData With {.Value = Value, .UnitValue = Value / 1000, .Range = "m", .Unit = Unit, .IsSet = True, .DecimalPos = 2}
        F.Batt = True
        F.Bargraph = -7
        Return F
    End Function

    <Fact>
    Public Sub FramePacketCarriesNumberTypeLengthAndTheDecodedFrame()
        Dim Sent As Device = Frame(12.5, "V")
        Dim Bytes As Byte()
        Using S As New MemoryStream
            DataPacket.FromFrame(42, Sent).WriteTo(S)
            Bytes = S.ToArray
        End Using
        ' The header is read back by offset: a 4-byte packet number at 0, one type byte at 4, a
        ' 4-byte body length at 5, and the body from 9 on, so the length is the total size minus
        ' 9.
        Assert.Equal(42, BitConverter.ToInt32(Bytes, 0))
        Assert.Equal(CByte(DataPacket.PacketType.Frame), Bytes(4))
        Assert.Equal(Bytes.Length - 9, BitConverter.ToInt32(Bytes, 5))

        Dim Packet As DataPacket = DataPacket.ReadFrom(New MemoryStream(Bytes))
        Assert.Equal(42, Packet.Number)
        ' ToFrame rebuilds the concrete model class, which is why the type is checked before the
        ' fields.
        Dim Got As Device = Packet.ToFrame
        Assert.IsType(Of TelviZa_2025)(Got)
        Assert.Equal(12.5, Got.Primary.Value)
        Assert.Equal(0.0125, Got.Primary.UnitValue)
        Assert.Equal("m", Got.Primary.Range)
        Assert.Equal("V", Got.Primary.Unit)
        Assert.True(Got.Batt)
        Assert.Equal(-7, Got.Bargraph)
        Assert.Equal(New Byte() {0, 1, 2, 3}, Got.RawData)
        ' Frame never sets Secondary, so this checks that an unset reading stays unset after the
        ' trip.
        Assert.False(Got.Secondary.IsSet)
    End Sub

    <Fact>
    Public Sub StreamEndingInsideAPacketThrows()
        Dim Bytes As Byte()
        Using S As New MemoryStream
            DataPacket.FromFrame(1, Frame(1, "V")).WriteTo(S)
            Bytes = S.ToArray
        End Using
        ' An empty stream gives Nothing, the clean end between packets; a packet one byte short
        ' throws instead of being taken as whole.
        Assert.Null(DataPacket.ReadFrom(New MemoryStream(New Byte() {})))
        Assert.Throws(Of EndOfStreamException)(Function() DataPacket.ReadFrom(New MemoryStream(Bytes, 0, Bytes.Length - 1)))
    End Sub

    ''' <summary>
    ''' A client that connects gets the log so far, with progress up to 100 %, then each newly
    ''' logged frame; when the server stops, the client is disconnected.
    ''' </summary>
    <Fact>
    Public Sub NewClientGetsTheStoreThenEachUpdateThenTheServerEnd()
        ' The second entry carries a range and a secondary reading, so the store sent on connect
        ' must keep those fields.
        Dim Start As New Date(2026, 12, 15, 10, 0, 0)
        App.Device = New TelviZa_2025(New Byte() {})
        App.Data = New DataStore
        App.Data.AddEntry(New DataStore.DataEntry With {.DateTime = Start, .Value = 1.5, .UnitValue = 1.5, .Unit = "V"})
        App.Data.AddEntry(New DataStore.DataEntry With {.DateTime = Start.AddSeconds(1), .Value = 2.5, .Range = "m", .UnitValue = 0.0025, .Unit = "A",
                                                        .HasSecondary = True, .SecValue = 50, .SecUnitValue = 50, .SecUnit = "Hz"})

        ' One queue for all four client events keeps their order, so the asserts below also check
        ' that the store comes first, then the frame, then "disconnected"; DataLost would put an
        ' Integer here and fail the type checks.
        Dim Events As New BlockingCollection(Of Object)
        Dim Progress As Double = 0
        ' Keeps the highest percent reported, so the check after the store only needs 100 to have
        ' been reached once.
        Dim OnProgress As DataPacket.OnProgressChangedEventHandler = Sub(s, e) Progress = Math.Max(Progress, e.Percent)
        AddHandler DataPacket.OnProgressChanged, OnProgress
        ' The server must listen before the Client is built, because the Client constructor
        ' already connects (see ClosedPortFailsTheConnect).
        Dim Server As New Server("127.0.0.1", 37761)
        Dim Client As Client = Nothing
        Try
            Client = New Client("127.0.0.1", 37761)
            AddHandler Client.StoreRecieved, Sub(s, e) Events.Add(e.Store)
            AddHandler Client.FrameRecieved, Sub(s, e) Events.Add(e.Data)
            AddHandler Client.Disconnected, Sub(s, e) Events.Add("disconnected")
            AddHandler Client.DataLost, Sub(s, e) Events.Add(e.Missing)
            ' Handlers are added before Start so that the first packet, the store, reaches them.
            Client.Start()

            Dim Item As Object = Nothing
            Assert.True(Events.TryTake(Item, Wait))
            Dim Store As DataStore = Assert.IsType(Of DataStore)(Item)
            Assert.Equal(2, Store.Count)
            Assert.Equal(Start.AddSeconds(1), Store(1).DateTime)
            Assert.Equal(0.0025, Store(1).UnitValue)
            Assert.Equal("m", Store(1).Range)
            Assert.True(Store(1).HasSecondary)
            Assert.Equal("Hz", Store(1).SecUnit)
            Assert.Equal(100.0, Progress)
            Assert.Equal(1, Server.ClientCount)

            ' The frame becomes the latest reading and is logged; SendUpdate then sends it to the
            ' connected client, which raises FrameRecieved with the decoded device.
            App.LastFrame = Frame(3.25, "V")
            App.Data.AddEntry(App.LastFrame)
            Server.SendUpdate()
            Assert.True(Events.TryTake(Item, Wait))
            Assert.Equal(3.25, Assert.IsType(Of TelviZa_2025)(Item).Primary.Value)

            ' Stopping the server while the client is connected must raise Disconnected; the
            ' Finally disposes it a second time, so Dispose has to bear repeated calls.
            Server.Dispose()
            Assert.True(Events.TryTake(Item, Wait))
            Assert.Equal("disconnected", Item)
        Finally
            ' DataPacket.OnProgressChanged is shared, so the handler is removed or later tests
            ' would keep writing into this test's Progress.
            RemoveHandler DataPacket.OnProgressChanged, OnProgress
            Server.Dispose()
            If Client IsNot Nothing Then Client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Packets 6 and 7 never arrive: the client counts two missing when 8 follows 5.
    ''' </summary>
    <Fact>
    Public Sub GapInPacketNumbersIsCountedAsLost()
        ' Port 0 lets the system choose a free port; the listener plays the server by hand so
        ' packet numbers can be chosen freely.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Lost As New BlockingCollection(Of Integer)
        Dim Frames As New BlockingCollection(Of Device)
        Dim Client As New Client("127.0.0.1", Port)
        Try
            AddHandler Client.DataLost, Sub(s, e) Lost.Add(e.Missing)
            AddHandler Client.FrameRecieved, Sub(s, e) Frames.Add(e.Data)
            Client.Start()
            Using Remote As TcpClient = Listener.AcceptTcpClient()
                Dim S As NetworkStream = Remote.GetStream
                ' The store (number 4) is followed by frame 5, then frame 8: numbers 6 and 7 are
                ' skipped, so Missing is 8 - 5 - 1 = 2.
                DataPacket.FromStore(4, New List(Of DataStore.DataEntry)).WriteTo(S)
                DataPacket.FromFrame(5, Frame(1, "V")).WriteTo(S)
                DataPacket.FromFrame(8, Frame(2, "V")).WriteTo(S)
                Dim Got As Device = Nothing
                Assert.True(Frames.TryTake(Got, Wait))
                ' The second frame taken is number 8, whose value 2.0 shows the frame after a gap
                ' is still delivered.
                Assert.True(Frames.TryTake(Got, Wait))
                Assert.Equal(2.0, Got.Primary.Value)
            End Using
            ' Exactly one loss report: the step from store 4 to frame 5 counts none.
            Assert.Equal(New Integer() {2}, Lost.ToArray)
        Finally
            Client.Dispose()
            Listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ClosedPortFailsTheConnect()
        ' Starting and stopping a listener yields a port that nothing listens on, so the Client
        ' constructor's own connect fails.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Assert.Throws(Of SocketException)(Function() New Client("127.0.0.1", Port))
    End Sub
End Class
