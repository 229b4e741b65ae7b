Imports System.Collections.Concurrent
Imports TelviZa
Imports TelviZa.Connection
Imports TelviZa.Devices

''' <summary>
''' The links to a meter: the serial link over a pseudo-terminal pair (socat; the run needs
''' LD_PRELOAD=libptyserial.so, stubs/meter, for Mono to open a pty as a serial port), the
''' simulator, and Connect's checks.
''' </summary>
Public Class SerialTests
    Private Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(8)
    ''' <summary>
    ''' Space-separated hex of one frame. The first test expects the 4000 model to decode it to a
    ''' primary unit value of 1.234. Send strips the spaces before parsing.
    ''' </summary>
    Private Const Packet4000 As String = "A1 01 00 00 00 01 02 03 04 00 00 00 00 00"

    ''' <summary>
    ''' A socat pseudo-terminal pair: ProgramEnd is opened by the link, the test writes MeterEnd.
    ''' </summary>
    Private NotInheritable Class PtyPair
        Implements IDisposable
        ''' <summary>
        ''' A fresh GUID in the temp path keeps repeated or parallel runs from sharing a link name.
        ''' </summary>
        Friend ReadOnly ProgramEnd As String = Path.Combine(Path.GetTempPath, "dmm-test-" & Guid.NewGuid.ToString("N"))
        Friend ReadOnly MeterEnd As String = ProgramEnd & "-meter"
        Private ReadOnly Socat As Process

        Friend Sub New()
            ' socat joins two raw ptys without echo, so bytes written at MeterEnd come out at
            ' ProgramEnd, where the link under test reads them.
            Socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & ProgramEnd & " pty,raw,echo=0,link=" & MeterEnd) With {.UseShellExecute = False})
            ' Polls for up to five seconds until both links exist. If they never appear, the loop
            ' still ends, and the later Connect or Send fails instead of hanging.
            Dim Until As Date = Date.Now.AddSeconds(5)
            Do Until (File.Exists(ProgramEnd) AndAlso File.Exists(MeterEnd)) OrElse Date.Now > Until
                Threading.Thread.Sleep(50)
            Loop
        End Sub

        Friend Sub Send(Hex As String, Optional Times As Integer = 1)
            Hex = Hex.Replace(" ", "")
            ' Each pair of hex digits becomes one byte, e.g. "A101" gives &HA1, &H01. An odd
            ' trailing digit is dropped by the integer division.
            Dim Data As Byte() = Enumerable.Range(0, Hex.Length \ 2).Select(Function(I) Convert.ToByte(Hex.Substring(I * 2, 2), 16)).ToArray
            Using Meter As New FileStream(MeterEnd, FileMode.Open, FileAccess.Write)
                ' Every copy is flushed and followed by 150 ms, so ten sends take about 1.5
                ' seconds.
                For I As Integer = 1 To Times
                    Meter.Write(Data, 0, Data.Length)
                    Meter.Flush()
                    Threading.Thread.Sleep(150)
                Next
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kills socat only if it is still running, then waits until it has exited before the
            ' test goes on.
            If Not Socat.HasExited Then Socat.Kill()
            Socat.WaitForExit()
        End Sub
    End Class

    ''' <summary>
    ''' A meter that is never the chosen model.
    ''' </summary>
    Public Class RejectingMeter
        Inherits Device
        Public Sub New(Data As Byte())
            MyBase.New(Data)
        End Sub
        Public Overrides Sub ApplyInfo()
            Model = "Rejecting meter"
        End Sub
        Public Overrides Sub ApplyData()
        End Sub
        ''' <summary>
        ''' Returning False here is what makes Connect throw InvalidDeviceException in the last
        ''' test.
        ''' </summary>
        Public Overrides Function ValidateDevice() As Boolean
            Return False
        End Function
    End Class

    <Fact>
    Public Sub SerialLinkDecodesMeterPacketsOffTheCallingThread()
        Using Pair As New PtyPair
            ' The model is set globally before connecting, because its ComSettings build the
            ' connect string and the test expects it to decode the frames.
            App.Device = New TelviZa_4000(New Byte() {})
            Dim Link As New Serial(Nothing)
            App.Connection = Link
            Dim Got As New BlockingCollection(Of Tuple(Of Device, Integer))
            ' Records each decoded device with the id of the thread that raised the event.
            ' BlockingCollection lets the test thread wait for it with a timeout.
            AddHandler Link.DataRecieved, Sub(S, E) Got.Add(Tuple.Create(E.Data, Threading.Thread.CurrentThread.ManagedThreadId))
            Try
                ' The connect string is the port path, a comma, then the serial settings, e.g.
                ' "…,2400,8,E,1" as in the missing-port test.
                Link.Connect(Pair.ProgramEnd & "," & App.Device.ComSettings)
                Assert.True(Link.IsConnected)
                Assert.Equal(Pair.ProgramEnd, Link.DeviceName)
                Pair.Send(Packet4000)
                Dim Item As Tuple(Of Device, Integer) = Nothing
                Assert.True(Got.TryTake(Item, Wait), "no frame")
                Assert.IsType(Of TelviZa_4000)(Item.Item1)
                Assert.Equal(1.234, Item.Item1.Primary.UnitValue, 6)
                ' A different thread id shows the event was raised away from the thread that
                ' called Connect.
                Assert.NotEqual(Threading.Thread.CurrentThread.ManagedThreadId, Item.Item2)
            Finally
                ' Disposing in Finally frees the port even when an assertion fails, and clearing
                ' App.Connection keeps later tests from seeing this link.
                Link.Dispose()
                App.Connection = Nothing
            End Try
            Assert.False(Link.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub MissingPortIsReportedAsIOException()
        App.Device = New TelviZa_4000(New Byte() {})
        Dim Link As New Serial(Nothing)
        ' The GUID makes a device name that cannot exist. ThrowsAny also accepts subclasses of
        ' IOException.
        Assert.ThrowsAny(Of IOException)(Sub() Link.Connect("/dev/ttyUSB-missing-" & Guid.NewGuid.ToString("N") & ",2400,8,E,1"))
        Assert.False(Link.IsConnected)
        Link.Dispose()
    End Sub

    <Fact>
    Public Sub RepeatedUnknownDataOpensTheDialogOnce()
        Using Pair As New PtyPair
            App.Device = New TelviZa_4000(New Byte() {})
            Dim Link As New Serial(Nothing)
            App.Connection = Link
            Dim Frames As Integer
            AddHandler Link.DataRecieved, Sub(S, E) Threading.Interlocked.Increment(Frames)
            Try
                Link.Connect(Pair.ProgramEnd & "," & App.Device.ComSettings)
                ' Unit code &H1F is none the model knows.
                Pair.Send("A1 1F 00 00 00 01 02 03 04 00 00 00 00 00", 10)
                Dim Until As Date = Date.Now.Add(Wait)
                ' Polls the open forms until a dialog shows or Wait runs out.
                Do Until Application.OpenForms.OfType(Of UI.UnknownDataDialog).Any OrElse Date.Now > Until
                    Threading.Thread.Sleep(100)
                Loop
                ' The extra half second lets the later frames arrive, so a count of one shows the
                ' dialog opened once, not once per frame.
                Threading.Thread.Sleep(500)
                Dim Dialogs = Application.OpenForms.OfType(Of UI.UnknownDataDialog).ToList
                Assert.Equal(1, Dialogs.Count)
                ' Unknown frames must never reach DataRecieved. Interlocked keeps the count exact,
                ' since the handler runs on another thread.
                Assert.Equal(0, Frames)
                For Each Dialog In Dialogs
                    ' The dialog belongs to another thread's message loop, so it is closed through
                    ' Invoke.
                    Dialog.Invoke(New MethodInvoker(AddressOf Dialog.Close))
                Next
            Finally
                Link.Dispose()
                App.Connection = Nothing
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SilentMeterRaisesNoDataReceived()
        Using Pair As New PtyPair
            App.Device = New TelviZa_4000(New Byte() {})
            Dim Link As New Serial(Nothing)
            App.Connection = Link
            Dim Silent As New Threading.ManualResetEvent(False)
            ' No bytes are ever sent on the pty, so this event can come only from the link
            ' noticing silence.
            AddHandler Link.NoDataReceived, Sub(S, E) Silent.Set()
            Try
                Link.Connect(Pair.ProgramEnd & "," & App.Device.ComSettings)
                Assert.True(Silent.WaitOne(Wait), "no NoDataReceived")
            Finally
                Link.Dispose()
                App.Connection = Nothing
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SimulatorSendsFramesOfTheChosenModel()
        App.Device = New TelviZa_4390(New Byte() {})
        Dim Link As New Simulator(Nothing)
        App.Connection = Link
        Dim Got As New BlockingCollection(Of Device)
        AddHandler Link.DataRecieved, Sub(S, E) Got.Add(E.Data)
        Try
            ' The simulator needs no port, so an empty connect string is enough. Its frames follow
            ' App.Device's model.
            Link.Connect("")
            Dim Frame As Device = Nothing
            Assert.True(Got.TryTake(Frame, Wait), "no frame")
            Assert.IsType(Of TelviZa_4390)(Frame)
            Assert.True(Frame.Primary.IsSet)
            Assert.InRange(Frame.Primary.UnitValue, 1.0, 2.0)
            ' The LCDs show RawValue's digits, padded to five, with the point DecimalPos digits in.
            Assert.Equal(Frame.Primary.Value, Frame.Primary.RawValue / 10 ^ (5 - Frame.Primary.DecimalPos), 3)
        Finally
            Link.Dispose()
            App.Connection = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub ConnectRefusesAMeterThatIsNotTheChosenModel()
        ' With a model that always fails validation, Connect must refuse before any frame is
        ' delivered.
        App.Device = New RejectingMeter(New Byte() {})
        Dim Link As New Simulator(Nothing)
        App.Connection = Link
        Try
            Assert.Throws(Of InvalidDeviceException)(Sub() Link.Connect(""))
        Finally
            Link.Dispose()
            App.Connection = Nothing
        End Try
    End Sub
End Class
