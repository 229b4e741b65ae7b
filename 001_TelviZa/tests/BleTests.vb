Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports TelviZa
Imports TelviZa.Connection
Imports TelviZa.Core.CC2540
Imports TelviZa.Devices

''' <summary>
''' The TelviZa 3440 BT4 through a CC2540 dongle: the BLE link against the dongle stand-in
''' (stubs/dongle, python3 on a socat pseudo-terminal pair; the run needs
''' LD_PRELOAD=libptyserial.so, stubs/meter, for Mono to open a pty as a serial port), and the
''' HCI exchange of halCC2540 on bytes.
''' </summary>
Public Class BleTests
    Private Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(10)
    ' A 3440 frame: normal content, V DC, 1.234 V.
    Private Const Frame3440 As String = "A0800200B6F39D3F000080403456202000261215203000000000A1"

    Private Shared Function StubsFolder(<CallerFilePath> Optional ThisFile As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(ThisFile), "..", "..", "stubs"))
    End Function

    ''' <summary>
    ''' socat's pty pair with the dongle stand-in on one end; its -v log is collected.
    ''' </summary>
    Private NotInheritable Class Dongle
        Implements IDisposable
        Friend ReadOnly ProgramEnd As String = Path.Combine(Path.GetTempPath, "dmm-ble-" & Guid.NewGuid.ToString("N"))
        Private ReadOnly Socat, Stand As Process
        Friend ReadOnly Log As New BlockingCollection(Of String)

        Friend Sub New(ParamArray Args As String())
            Socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & ProgramEnd & " pty,raw,echo=0,link=" & ProgramEnd & "-dongle") With {.UseShellExecute = False})
            Dim Until As Date = Date.Now.AddSeconds(5)
            Do Until File.Exists(ProgramEnd & "-dongle") OrElse Date.Now > Until
                Threading.Thread.Sleep(50)
            Loop
            Stand = New Process With {.StartInfo = New ProcessStartInfo("python3", """" & Path.Combine(StubsFolder, "dongle", "dongle.py") & """ " & ProgramEnd & "-dongle -v " & String.Join(" ", Args)) With {.UseShellExecute = False, .RedirectStandardError = True}}
            AddHandler Stand.ErrorDataReceived, Sub(S, E) If E.Data IsNot Nothing Then Log.Add(E.Data)
            Stand.Start()
            Stand.BeginErrorReadLine()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each P As Process In {Stand, Socat}
                If Not P.HasExited Then P.Kill()
                P.WaitForExit()
            Next
        End Sub
    End Class

    <Fact>
    Public Sub BleLinkReadsTheMeterThroughTheDongleAndEndsTheLink()
        Using Stand As New Dongle("--packet " & Frame3440 & " --interval 0.3")
            App.Device = New TelviZa_3440_BT4(New Byte() {})
            Dim Link As New BLE(Nothing)
            App.Connection = Link
            Dim Got As New BlockingCollection(Of Device)
            AddHandler Link.DataRecieved, Sub(S, E) Got.Add(E.Data)
            Try
                Link.Connect(Stand.ProgramEnd & "," & App.Device.ComSettings)
                Dim Frame As Device = Nothing
                Assert.True(Got.TryTake(Frame, Wait), "no reading")
                Assert.IsType(Of TelviZa_3440_BT4)(Frame)
                Assert.Equal(1.234, Frame.Primary.UnitValue, 3)
                Assert.Equal("V", Frame.Primary.Unit)
            Finally
                Link.Dispose()
                App.Connection = Nothing
            End Try
            ' Dispose asks the dongle to end the link (GAP_TerminateLinkRequest).
            Dim Terminated As Boolean
            Dim Line As String = Nothing
            Dim Until As Date = Date.Now.Add(Wait)
            Do While Not Terminated AndAlso Date.Now < Until AndAlso Stand.Log.TryTake(Line, Wait)
                Terminated = Line.StartsWith("<- FE0A", StringComparison.Ordinal)
            Loop
            Assert.True(Terminated, "no GAP_TerminateLinkRequest")
        End Using
    End Sub

    ''' <summary>
    ''' A vendor-specific HCI event as the dongle sends it: 04 FF length, opcode, status, parameters.
    ''' </summary>
    Private Shared Function HciEvent(OpCode As Integer, Status As Byte, ParamArray Params As Byte()) As Byte()
        Dim Body As New List(Of Byte) From {CByte(OpCode And &HFF), CByte(OpCode >> 8), Status}
        Body.AddRange(Params)
        Return New Byte() {4, &HFF, CByte(Body.Count)}.Concat(Body).ToArray
    End Function

    <Fact>
    Public Sub LinkSwitchesOnTheNotifyingCharacteristicAndHandsOnItsValues()
        Dim Sent As New List(Of Byte())
        Dim Hal As New halCC2540()
        Dim Linked, Lost As Integer
        Dim Values As New List(Of Byte())
        AddHandler Hal.Connected, Sub(S, E) Linked += 1
        AddHandler Hal.Disconnected, Sub(S, E) Lost += 1
        AddHandler Hal.eventRxData, Sub(S, E) Values.Add(E.Data)

        Hal.Start(Sub(B) Sent.Add(B), New HCICmds.GAPCmds.GAP_DeviceInit)
        ' GAP_DeviceInit as central, 5 scan responses, zero keys, sign counter 1.
        Assert.Equal(New Byte() {1, 0, &HFE, 38, 8, 5}, Sent(0).Take(6).ToArray)
        Hal.CmdBLE.EnQueueData(HciEvent(&H600, 0, New Byte(40) {}))
        Assert.Equal(New Byte() {1, 4, &HFE, 3, 3, 1, 0}, Sent(1))
        ' One device found: event type, address type 0, address.
        Hal.CmdBLE.EnQueueData(HciEvent(&H601, 0, 1, 0, 0, &H11, &H22, &H33, &H44, &H55, &H66))
        Assert.Equal(New Byte() {1, 9, &HFE, 9, 0, 0, 0, &H11, &H22, &H33, &H44, &H55, &H66}, Sent(2))
        ' Linked with connection handle 0x0040.
        Hal.CmdBLE.EnQueueData(HciEvent(&H605, 0, 0, &H11, &H22, &H33, &H44, &H55, &H66, &H40, 0, 80, 0, 0, 0, &HD0, 7, 0))
        Assert.Equal(1, Linked)
        Assert.Equal(New Byte() {1, &HB2, &HFD, 6, &H40, 0, 1, 0, &HFF, &HFF}, Sent(3))
        ' Two characteristics: a readable one at value handle 3, a notifying one at value handle 0x0C.
        Hal.CmdBLE.EnQueueData(HciEvent(&H509, 0, &H40, 0, 15, 7, 2, 0, 2, 3, 0, 0, &H2A, &HB, 0, &H10, &HC, 0, &HF4, &HFF))
        Hal.CmdBLE.EnQueueData(HciEvent(&H509, &H1A, &H40, 0, 0))
        ' Its client configuration (0x0D) gets 01 00.
        Assert.Equal(New Byte() {1, &H92, &HFD, 6, &H40, 0, &HD, 0, 1, 0}, Sent(4))

        ' A notification split over two reads, with noise before it.
        Dim Notification As Byte() = HciEvent(&H51B, 0, &H40, 0, 5, &HC, 0, &HA0, &H80, &H2)
        Hal.CmdBLE.EnQueueData(New Byte() {&H55, &HAA}.Concat(Notification.Take(5)).ToArray)
        Assert.Empty(Values)
        Hal.CmdBLE.EnQueueData(Notification.Skip(5).ToArray)
        Assert.Equal(New Byte() {&HA0, &H80, &H2}, Assert.Single(Values))

        Hal.TerminateBLEconn()
        Assert.Equal(New Byte() {1, &HA, &HFE, 3, &H40, 0, &H13}, Sent(5))
        Hal.CmdBLE.EnQueueData(HciEvent(&H606, 0, &H40, 0, &H16))
        Assert.Equal(1, Lost)
    End Sub

    <Fact>
    Public Sub ScanWithoutMeterOrRefusedCommandEndsTheAttempt()
        Dim Sent As New List(Of Byte())
        Dim Hal As New halCC2540(1US)
        Dim Lost As Integer
        AddHandler Hal.Disconnected, Sub(S, E) Lost += 1
        Hal.Start(Sub(B) Sent.Add(B), New HCICmds.GAPCmds.GAP_DeviceInit)
        Hal.CmdBLE.EnQueueData(HciEvent(&H600, 0, New Byte(40) {}))
        Hal.CmdBLE.EnQueueData(HciEvent(&H601, 0, 0))
        Assert.Equal(1, Lost)
        Assert.Equal(2, Sent.Count)

        ' A refused command (status 0x12 for GAP_DeviceInit) ends it too; a refused terminate does not.
        Hal.CmdBLE.EnQueueData(HciEvent(&H67F, &H12, 0, &HFE, 0))
        Hal.CmdBLE.EnQueueData(HciEvent(&H67F, &H12, &HA, &HFE, 0))
        Assert.Equal(2, Lost)
        ' Without a link there is nothing to end.
        Hal.TerminateBLEconn()
        Assert.Equal(2, Sent.Count)
    End Sub
End Class
