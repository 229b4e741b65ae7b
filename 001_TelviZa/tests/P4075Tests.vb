Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports TelviZa
Imports TelviZa.Connection
Imports TelviZa.Core
Imports TelviZa.Devices

''' <summary>
''' The TelviZa 4075's remote control over UDP against the meter stand-in (stubs/meter, python3,
''' at 127.0.0.2: UdpNet binds the port it sends to): Measure, the settings, and the logger with
''' the download of its file through LoadFromP4075.
''' </summary>
Public Class P4075Tests
    ''' <summary>
    ''' Limit for readings, for the meter process to start listening, and for the disconnect in the
    ''' menu test.
    ''' </summary>
    Private Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    ''' CallerFilePath fills in this source file's path at compile time; two levels up from its
    ''' folder lies the stubs folder, so the tests need the source tree at that path.
    ''' </summary>
    Private Shared Function StubsFolder(<CallerFilePath> Optional ThisFile As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(ThisFile), "..", "..", "stubs"))
    End Function

    ''' <summary>
    ''' The meter stand-in on UDP with the 4075's readings, and the 4075 linked to it.
    ''' </summary>
    Private NotInheritable Class Meter4075
        Implements IDisposable
        ''' <summary>
        ''' A GUID makes the log folder unique per instance, so the logger test can expect exactly
        ''' one file in it.
        ''' </summary>
        Friend ReadOnly LogDir As String = Path.Combine(Path.GetTempPath, "dmm-4075-" & Guid.NewGuid.ToString("N"))
        Friend ReadOnly Device As TelviZa_4075
        Friend ReadOnly Link As UdpNet
        ''' <summary>
        ''' Filled by the link's DataRecieved handler and emptied by NextReading.
        ''' </summary>
        Friend ReadOnly Got As New BlockingCollection(Of Device)
        Private ReadOnly Stand As Process

        Friend Sub New()
            ' The folder must exist before meter.py starts, as it is handed over with --log-dir.
            Directory.CreateDirectory(LogDir)
            ' Random.Next excludes its upper bound, so ports run from 20000 to 39999.
            Dim Port As Integer = New Random().Next(20000, 40000)
            Stand = StartStandIn(Port, LogDir)
            Device = New TelviZa_4075(New Byte() {})
            App.Device = Device
            Link = New UdpNet(Nothing)
            App.Connection = Link
            ' The handler is added before Connect so the first readings are queued too.
            AddHandler Link.DataRecieved, Sub(S, E) Got.Add(E.Data)
            Link.Connect("UDP://127.0.0.2:" & Port)
        End Sub

        Friend Function NextReading() As Device
            Dim Frame As Device = Nothing
            Assert.True(Got.TryTake(Frame, Wait), "no reading")
            Return Frame
        End Function

        ''' <summary>
        ''' The link is closed and App.Connection cleared before the process ends; Kill runs only if
        ''' the process is still running, and WaitForExit comes before Delete so the folder is no
        ''' longer written to when it is removed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Link.Dispose()
            App.Connection = Nothing
            If Not Stand.HasExited Then Stand.Kill()
            Stand.WaitForExit()
            Directory.Delete(LogDir, True)
        End Sub
    End Class

    ''' <summary>
    ''' The meter stand-in on UDP at 127.0.0.2:Port, once it listens.
    ''' </summary>
    Private Shared Function StartStandIn(Port As Integer, LogDir As String) As Process
        ' meter.py is given the address to listen on, the DC volts line (+1.345 V) and the
        ' resistance reading (+9.200 OHM) that the tests below expect as 1.345 and 9.2;
        ' UseShellExecute False starts python3 directly with these arguments.
        Dim Stand As Process = Process.Start(New ProcessStartInfo("python3", """" & Path.Combine(StubsFolder, "meter", "meter.py") & """ --udp 127.0.0.2:" & Port &
            " --on-read --interval 0.2 --line ""+1.345 V DC 00"" --conf ""Resistance OHM=+9.200 OHM"" --log-dir " & LogDir) With {.UseShellExecute = False})
        Dim Until As Date = Date.Now.Add(Wait)
        ' Polls the active UDP listeners every 50 ms until one has the port or Wait passes; it
        ' returns either way, so a meter that never listens shows up later as a missing reading.
        Do Until Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.GetActiveUdpListeners.Any(Function(E) E.Port = Port) OrElse Date.Now > Until
            Threading.Thread.Sleep(50)
        Loop
        Return Stand
    End Function

    ''' <summary>
    ''' In the running program: Remote control > Device settings with a new IP address disconnects,
    ''' the Remote control menu goes with the connection, and the next connection brings it back.
    ''' </summary>
    <Fact>
    Public Sub RemoteControlMenuGoesWithTheConnection()
        Dim Port As Integer = New Random().Next(20000, 40000)
        ' Its own meter process, logging into the temp folder, since the program's connection is
        ' used here rather than a Meter4075.
        Dim Stand As Process = StartStandIn(Port, Path.GetTempPath)
        Try
            Using New RunningProgram
                Dim Menu As MenuItem = DirectCast(RunningProgram.Field("MenuRemoteControl"), MenuItem)
                RunningProgram.Run(Sub() App.Device = New TelviZa_4075(New Byte() {}))
                RunningProgram.CallHandler("ConnectDevice", "UDP://127.0.0.2:" & Port)
                Assert.True(Menu.Visible)
                ' File > Disable standby is on, so the connection keeps the system awake.
                Assert.Equal(Core.NativeTypes.Execution_State.Continuous Or Core.NativeTypes.Execution_State.System_Required, Core.NativeMethods.SetThreadExecutionState(0))

                RunningProgram.UseDialog(Of UI.P4075SettingsDialog)(AddressOf Menu.MenuItems(0).PerformClick,
                                                                   Sub(D) RunningProgram.All(Of TextBox)(D).Single(Function(B) B.Text = "127.0.0.2").Text = "127.0.0.3",
                                                                   Function(D) RunningProgram.All(Of ComboBox)(D).Single.SelectedIndex >= 0)
                ' The disconnect after the new address does not happen at once, so App.Connection
                ' is polled until it becomes Nothing or Wait passes.
                Dim Until As Date = Date.Now.Add(Wait)
                Do While App.Connection IsNot Nothing AndAlso Date.Now < Until
                    Threading.Thread.Sleep(100)
                Loop
                RunningProgram.Run(Sub()
                                       Assert.False(Menu.Visible)
                                       Assert.Equal(0, Menu.MenuItems.Count)
                                   End Sub)

                RunningProgram.CallHandler("ConnectDevice", "UDP://127.0.0.2:" & Port)
                Assert.True(Menu.Visible)
                Assert.Equal(3, Menu.MenuItems.Count)
            End Using
        Finally
            Stand.Kill()
            Stand.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub MeasureSwitchesTheMetersFunctionAndItsReadingsFollow()
        Using Meter As New Meter4075
            Assert.Equal("V", Meter.NextReading().Primary.Unit)
            Dim Root As New MenuItem
            ' A fresh root item receives the 4075's Remote control menu, whose third item is
            ' Measure.
            Meter.Device.CreateRemoteControlMenu(Root)
            ' Remote control > Measure > Resistance (V, mV, A, mA, µA, then Resistance).
            Root.MenuItems(2).MenuItems(1).MenuItems(0).PerformClick()
            Assert.Equal(TelviZa_4075.ConfigType.MVoltDC, Meter.Device.Config)
            Root.MenuItems(2).MenuItems(5).PerformClick()
            Assert.Equal(TelviZa_4075.ConfigType.Resistance, Meter.Device.Config)
            Dim Frame As Device
            ' Readings queued before the switch are still in volts, so they are skipped until one
            ' in ohms comes or Wait passes.
            Dim Until As Date = Date.Now.Add(Wait)
            Do
                Frame = Meter.NextReading()
            Loop Until Frame.Primary.Unit = "Ω" OrElse Date.Now > Until
            Assert.Equal("Ω", Frame.Primary.Unit)
            Assert.Equal(9.2, Frame.Primary.UnitValue, 6)
        End Using
    End Sub

    ''' <summary>
    ''' The logging dialog opens on the internal storage, which caps the interval as the samples.
    ''' </summary>
    <Fact>
    Public Sub LoggingDialogOpensWithTheInternalStoragesCaps()
        Using D As New UI.P4075LoggingDialog
            ' The interval and the sample count share the same cap of 31424.
            Assert.All(RunningProgram.All(Of NumericUpDown)(D), Sub(N) Assert.Equal(31424D, N.Maximum))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreReadFromAndWrittenToTheMeter()
        Using Meter As New Meter4075
            ' ID, IpAddress and Time are read from the meter; the address matches the one it
            ' listens on and its clock gives the current year.
            Dim Id As TelviZa_4075.IdInfo = Meter.Device.ID
            Assert.Equal("TELVIZA 4075", Id.Model)
            Assert.Equal("127.0.0.2", Meter.Device.IpAddress.ToString)
            Assert.Equal(Date.Now.Year, Meter.Device.Time.Year)

            ' The setter sends the unit to the meter and the getter reads it back from it.
            Meter.Device.TemperatureUnit = "°F"
            Assert.Equal("°F", Meter.Device.TemperatureUnit)
            ' The meter takes and gives the MAC address with dots.
            Meter.Device.MacAddress = "0a:11:22:33:44:66"
            Assert.Equal("0A.11.22.33.44.66", Meter.Device.MacAddress)
            Assert.Matches(App.MacTest, Meter.Device.MacAddress)
        End Using
    End Sub

    <Fact>
    Public Sub LoggerStartsAndStopsAndItsFileLoadsIntoTheLog()
        Using Meter As New Meter4075
            ' One sample per second; the 2.3 s between start and stop fit samples at 0, 1 and 2 s,
            ' hence three entries 1 s apart.
            Meter.Device.LoggingConfig = New TelviZa_4075.LogInfo With {.Target = TelviZa_4075.LoggingTarget.Internal, .Samples = 10, .Interval = 1}
            Meter.Device.StartLog(True)
            Threading.Thread.Sleep(2300)
            Meter.Device.StopLog(True)

            Dim Store As New DataStore
            ' Assert.Single requires exactly one file written by meter.py into LogDir, which
            ' LoadFromP4075 then reads into the store.
            Store.LoadFromP4075(Assert.Single(Directory.GetFiles(Meter.LogDir)))
            Assert.Equal(3, Store.Count)
            Assert.Equal(1.345, Store(2).UnitValue, 6)
            Assert.Equal("V", Store(2).Unit)
            Assert.Equal(1.0, Store(2).DateTime.Subtract(Store(1).DateTime).TotalSeconds)
        End Using
    End Sub
End Class
