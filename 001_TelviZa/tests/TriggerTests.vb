Imports System.Runtime.InteropServices
Imports TelviZa
Imports TelviZa.Core

Public Class TriggerTests
    ''' <summary>
    ''' Each condition at the threshold 5, for a step from Last to New.
    ''' </summary>
    <Theory>
    <InlineData(CInt(TriggerCondition.SameOrHigherAlways), 6.0R, 5.0R, True)>
    <InlineData(CInt(TriggerCondition.SameOrHigherAlways), 1.0R, 4.9R, False)>
    <InlineData(CInt(TriggerCondition.SameOrHigherRising), 4.0R, 5.0R, True)>
    <InlineData(CInt(TriggerCondition.SameOrHigherRising), 5.0R, 6.0R, False)>
    <InlineData(CInt(TriggerCondition.LowerAlways), 1.0R, 4.9R, True)>
    <InlineData(CInt(TriggerCondition.LowerAlways), 9.0R, 5.0R, False)>
    <InlineData(CInt(TriggerCondition.LowerFalling), 5.0R, 4.9R, True)>
    <InlineData(CInt(TriggerCondition.LowerFalling), 4.0R, 3.0R, False)>
    Public Sub CheckMeetsTheCondition(Condition As Integer, Last As Double, [New] As Double, Expected As Boolean)
        Dim T As New Trigger With {.UnitValue = 5, .Condition = CType(Condition, TriggerCondition)}
        Assert.Equal(Expected, T.Check(Last, [New]))
    End Sub
End Class

''' <summary>
''' The program started from App.Main on a thread of its own (as "mono "DMM Tool.exe" /DEVICE
''' TelviZa_4000" starts it), once for the tests that drive its main window, and closed after them.
''' </summary>
Public NotInheritable Class RunningProgram
    Implements IDisposable

    ''' <summary>
    ''' Sets what Environment.GetCommandLineArgs returns (Mono runtime, exported by the mono
    ''' executable).
    ''' </summary>
    <DllImport("__Internal")>
    Friend Shared Function mono_runtime_set_main_args(argc As Integer, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> argv As String()) As Integer
    End Function

    Private Shared _Form As TelviZa.UI.MainForm
    Private ReadOnly RunnerArgs As String() = Environment.GetCommandLineArgs
    Private ReadOnly OldData As TelviZa.Core.DataStore = App.Data
    Private ReadOnly OldUnit As String = App.LastUnit
    Private ReadOnly OldDevice As TelviZa.Devices.Device = App.Device

    Friend Shared ReadOnly Property Form As TelviZa.UI.MainForm
        Get
            Return _Form
        End Get
    End Property

    Friend Shared Function OpenForms() As List(Of Form)
        Do
            Try
                Return Application.OpenForms.Cast(Of Form).ToList
            Catch ex As InvalidOperationException
            End Try
        Loop
    End Function

    Public Sub New()
        Dim Before As List(Of Form) = OpenForms()
        Dim Args As String() = {"DMM Tool.exe", "/DEVICE", "TelviZa_4000"}
        mono_runtime_set_main_args(Args.Length, Args)
        Dim T As New Threading.Thread(AddressOf App.Main) With {.IsBackground = True}
        T.SetApartmentState(Threading.ApartmentState.STA)
        T.Start()
        ' Waits for the window and its Shown handler, which takes the /DEVICE model; a call on the
        ' window's thread returns once the handler is through.
        Dim Until As Date = Date.Now.AddSeconds(30)
        Do While _Form Is Nothing OrElse Not TypeOf App.Device Is TelviZa.Devices.TelviZa_4000 OrElse App.Device Is OldDevice
            If Date.Now > Until Then Throw New TimeoutException("The main window did not come up")
            Threading.Thread.Sleep(100)
            _Form = OpenForms().Except(Before).OfType(Of TelviZa.UI.MainForm).FirstOrDefault
        Loop
        Run(Sub() Return)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Run(Sub()
                    SetField("UnsavedData", False)
                    _Form.Close()
                End Sub)
        Finally
            mono_runtime_set_main_args(RunnerArgs.Length, RunnerArgs)
            App.Data = OldData
            App.LastUnit = OldUnit
            App.Device = OldDevice
            _Form = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Every control under Root, at any depth (DialogBase keeps the content in a panel).
    ''' </summary>
    Friend Shared Function All(Of T As Control)(Root As Control) As List(Of T)
        Dim Result As New List(Of T)
        For Each C As Control In Root.Controls
            If TypeOf C Is T Then Result.Add(DirectCast(C, T))
            Result.AddRange(All(Of T)(C))
        Next
        Return Result
    End Function

    ''' <summary>Runs Action on the window's thread.</summary>
    Friend Shared Sub Run(Action As Action)
        Form.Invoke(Action)
    End Sub

    Friend Shared Function Field(Name As String) As Object
        Return GetType(TelviZa.UI.MainForm).GetField(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(_Form)
    End Function

    Friend Shared Sub SetField(Name As String, Value As Object)
        GetType(TelviZa.UI.MainForm).GetField(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(_Form, Value)
    End Sub

    ''' <summary>Calls one of the window's own (private) handlers on the window's thread.</summary>
    Friend Shared Sub CallHandler(Name As String, ParamArray Args As Object())
        Dim M As Reflection.MethodInfo = GetType(TelviZa.UI.MainForm).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Run(Sub()
                Try
                    M.Invoke(_Form, Args)
                Catch ex As Reflection.TargetInvocationException
                    Throw ex.InnerException
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Clicks a menu item whose handler opens dialog T, lets Fill set the dialog's values and presses
    ''' its OK button.
    ''' </summary>
    Friend Shared Sub UseDialog(Of T As Form)(MenuHandler As String, Fill As Action(Of T))
        Dim M As Reflection.MethodInfo = GetType(TelviZa.UI.MainForm).GetMethod(MenuHandler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        UseDialog(Sub() M.Invoke(_Form, New Object() {Nothing, EventArgs.Empty}), Fill)
    End Sub

    ''' <param name="Loaded">For a dialog whose Load asks the meter: true once Load is through
    ''' (Mono may run the Fill between two of its lines).</param>
    Friend Shared Sub UseDialog(Of T As Form)(Open As MethodInvoker, Fill As Action(Of T), Optional Loaded As Func(Of T, Boolean) = Nothing)
        Dim Pending As IAsyncResult = Form.BeginInvoke(Open)
        Dim Until As Date = Date.Now.AddSeconds(20), Dialog As T = Nothing
        Do While Dialog Is Nothing OrElse Not Dialog.Visible OrElse (Loaded IsNot Nothing AndAlso Not CBool(Dialog.Invoke(Function() Loaded(Dialog))))
            If Date.Now > Until Then Throw New TimeoutException(GetType(T).Name & " did not open")
            Threading.Thread.Sleep(100)
            Dialog = OpenForms().OfType(Of T).FirstOrDefault
        Loop
        Dialog.Invoke(Sub()
                          Fill(Dialog)
                          DirectCast(Dialog.AcceptButton, Button).PerformClick()
                      End Sub)
        Form.EndInvoke(Pending)
    End Sub

    ''' <summary>An empty log, every trigger and filter off, and the unit of the frames below.</summary>
    Friend Shared Sub Reset()
        Run(Sub()
                SetField("MinValue", 0.0R)
                SetField("MaxValue", 0.0R)
                SetField("InvertMinMax", False)
                SetField("ManualTrigger", False)
                SetField("IntervalTrigger", TimeSpan.Zero)
                SetField("StartTime", New Date)
                SetField("EndTime", New Date)
                SetField("Pause", False)
                SetField("StartTrigger", Nothing)
                SetField("AlertTrigger", Nothing)
            End Sub)
        CallHandler("MenuFileNew_Click", Nothing, EventArgs.Empty)
        App.LastUnit = "V"
    End Sub

    ''' <summary>A reading of the given volts reaching the window as from the meter.</summary>
    Friend Shared Sub Receive(Volts As Double)
        Dim Frame As New TelviZa.Devices.TelviZa_4000(New Byte() {})
        Frame.Primary.Value = Volts
        Frame.Primary.UnitValue = Volts
        Frame.Primary.Range = ""
        Frame.Primary.Unit = "V"
        CallHandler("Connection_DataRecieved", Nothing, New TelviZa.Connection.DataRecievedEventArgs(Frame))
    End Sub

    Friend Shared Function Logged() As Double()
        Dim Result As Double() = Nothing
        Run(Sub() Result = Enumerable.Range(0, App.Data.Count).Select(Function(I) App.Data(I).UnitValue).ToArray)
        Return Result
    End Function

    Friend Shared Function Warning() As String
        Dim Result As String = Nothing
        Run(Sub()
                Dim Label As Label = DirectCast(Field("lblWarning1"), Label)
                Result = If(Label.Visible, Label.Text, "")
            End Sub)
        Return Result
    End Function
End Class

''' <summary>
''' The Advanced menu's triggers and filters, and Pause, in the running program's main window.
''' </summary>
Public Class FilterTests
    Implements IClassFixture(Of RunningProgram)

    Public Sub New(Program As RunningProgram)
        RunningProgram.Reset()
    End Sub

    <Fact>
    Public Sub RangeLogsOnlyInsideOrWhenInvertedOnlyOutside()
        RunningProgram.UseDialog(Of TelviZa.UI.RangeDialog)("MenuAdvancedMinMax_Click", Sub(D)
                                                                                          D.MinValue = 2
                                                                                          D.MaxValue = 5
                                                                                      End Sub)
        For Each V As Double In {1, 3, 6}
            RunningProgram.Receive(V)
        Next
        Assert.Equal({3.0R}, RunningProgram.Logged)
        Assert.Equal(App.L("MainForm.Warning.RangeWaiting.Header"), RunningProgram.Warning)

        RunningProgram.Reset()
        RunningProgram.UseDialog(Of TelviZa.UI.RangeDialog)("MenuAdvancedMinMax_Click", Sub(D)
                                                                                          D.MinValue = 2
                                                                                          D.MaxValue = 5
                                                                                          D.Invert = True
                                                                                      End Sub)
        For Each V As Double In {1, 3, 6}
            RunningProgram.Receive(V)
        Next
        Assert.Equal({1.0R, 6.0R}, RunningProgram.Logged)
    End Sub

    <Fact>
    Public Sub IntervalLogsOneReadingPerInterval()
        RunningProgram.UseDialog(Of TelviZa.UI.IntervalDialog)("MenuAdvancedInterval_Click", Sub(D) D.Interval = TimeSpan.FromHours(1))
        For Each V As Double In {1, 2, 3}
            RunningProgram.Receive(V)
        Next
        Assert.Equal({1.0R}, RunningProgram.Logged)
        Assert.Equal(App.L("MainForm.Warning.IntervallTrigger.Header"), RunningProgram.Warning)
    End Sub

    <Fact>
    Public Sub TimeRegionLogsOnlyBetweenItsTimes()
        Dim Now As Date = Date.Now
        RunningProgram.UseDialog(Of TelviZa.UI.TimeRegionDialog)("MenuAdvancedTimeRegion_Click", Sub(D)
                                                                                                  D.StartTime = Now.AddHours(1)
                                                                                                  D.EndTime = Now.AddHours(2)
                                                                                              End Sub)
        RunningProgram.Receive(1)
        Assert.Empty(RunningProgram.Logged)
        Assert.Equal(App.L("MainForm.Warning.RegionWaiting.Header"), RunningProgram.Warning)

        RunningProgram.Reset()
        RunningProgram.UseDialog(Of TelviZa.UI.TimeRegionDialog)("MenuAdvancedTimeRegion_Click", Sub(D)
                                                                                                  D.StartTime = Now.AddHours(-1)
                                                                                                  D.EndTime = Now.AddHours(1)
                                                                                              End Sub)
        RunningProgram.Receive(2)
        Assert.Equal({2.0R}, RunningProgram.Logged)
    End Sub

    <Fact>
    Public Sub TriggerStartsLoggingWhenItsConditionIsMet()
        RunningProgram.UseDialog(Of TelviZa.UI.TriggerDialog)("MenuAdvancedTrigger_Click", Sub(D) D.Trigger = New Trigger With {.UnitValue = 5, .Condition = TriggerCondition.SameOrHigherRising})
        For Each V As Double In {6, 1, 4, 7, 2}
            RunningProgram.Receive(V)
        Next
        Assert.Equal({7.0R, 2.0R}, RunningProgram.Logged)
    End Sub

    ''' <summary>
    ''' The button comes up disabled and is enabled by the next reading; each click logs the reading
    ''' held at that moment.
    ''' </summary>
    <Fact>
    Public Sub ManualLogsOnlyOnTheTriggerButton()
        RunningProgram.CallHandler("MenuAdvancedManual_Click", Nothing, EventArgs.Empty)
        Dim Button As Button = DirectCast(RunningProgram.Field("_btnTrigger"), Button)
        RunningProgram.Run(Sub() Assert.False(Button.Visible AndAlso Button.Enabled))
        RunningProgram.Receive(1)
        RunningProgram.Receive(2)
        Assert.Empty(RunningProgram.Logged)
        RunningProgram.Run(AddressOf Button.PerformClick)
        RunningProgram.Receive(3)
        RunningProgram.Run(AddressOf Button.PerformClick)
        Assert.Equal({2.0R, 3.0R}, RunningProgram.Logged)
    End Sub

    ''' <summary>
    ''' The keys saved in File > Settings act while the log holds the focus: the pause key pauses
    ''' and resumes the log, the trigger key logs in manual mode, Ctrl+C copies the whole log. The
    ''' keys are pressed on the X display (xdotool), as a user presses them.
    ''' </summary>
    <Fact>
    Public Sub HotkeysActWhileTheLogHasTheFocus()
        Dim Saved As Keys() = {Settings.PauseModifier, Settings.PauseKey, Settings.TriggerModifier, Settings.TriggerKey}
        Settings.PauseModifier = Keys.Control
        Settings.PauseKey = Keys.P
        Settings.TriggerModifier = Keys.None
        Settings.TriggerKey = Keys.F9
        Dim Window As IntPtr
        RunningProgram.Run(Sub()
                               DirectCast(RunningProgram.Field("_lvLog"), ListView).Focus()
                               Clipboard.Clear()
                               Window = RunningProgram.Form.Handle
                           End Sub)
        Dim Press As Action(Of String, Func(Of Boolean)) =
            Sub(Key, Done)
                ' Ctrl stays down until the key has acted, as under a hand: Mono reads the modifiers
                ' when it handles the key, which under load comes after a quick chord let go of Ctrl.
                Dim Ctrl As Boolean = Key.StartsWith("ctrl+")
                Process.Start("xdotool", "windowfocus --sync " & Window.ToString & If(Ctrl, " keydown ctrl", "") & " key " & Key.Replace("ctrl+", "")).WaitForExit()
                Dim Until As Date = Date.Now.AddSeconds(10)
                Do Until Done() OrElse Date.Now > Until
                    Threading.Thread.Sleep(100)
                Loop
                If Ctrl Then Process.Start("xdotool", "keyup ctrl").WaitForExit()
            End Sub
        Try
            Press("ctrl+p", Function() RunningProgram.Warning = App.L("MainForm.Warning.Paused.Header"))
            RunningProgram.Receive(1)
            Press("ctrl+p", Function() RunningProgram.Warning = "")
            RunningProgram.Receive(2)
            Assert.Equal({2.0R}, RunningProgram.Logged)

            RunningProgram.CallHandler("MenuAdvancedManual_Click", Nothing, EventArgs.Empty)
            RunningProgram.Receive(3)
            Press("F9", Function() RunningProgram.Logged.Length = 2)
            Assert.Equal({2.0R, 3.0R}, RunningProgram.Logged)

            Dim Copied As String = ""
            Press("ctrl+c", Function()
                                RunningProgram.Run(Sub() Copied = Clipboard.GetText)
                                Return Copied <> ""
                            End Function)
            ' The column header and the two rows.
            Assert.Equal(3, Copied.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        Finally
            Settings.PauseModifier = Saved(0)
            Settings.PauseKey = Saved(1)
            Settings.TriggerModifier = Saved(2)
            Settings.TriggerKey = Saved(3)
        End Try
    End Sub

    ''' <summary>
    ''' With an interval set and the log not empty, the start trigger still compares each reading
    ''' with the one before it.
    ''' </summary>
    <Fact>
    Public Sub TriggerWithIntervalComparesConsecutiveReadings()
        RunningProgram.Receive(1)
        RunningProgram.Run(Sub() RunningProgram.SetField("IntervalTrigger", TimeSpan.FromMilliseconds(1)))
        RunningProgram.UseDialog(Of TelviZa.UI.TriggerDialog)("MenuAdvancedTrigger_Click", Sub(D) D.Trigger = New Trigger With {.UnitValue = 5, .Condition = TriggerCondition.SameOrHigherRising})
        RunningProgram.Receive(4)
        RunningProgram.Receive(6)
        Assert.Equal({1.0R, 6.0R}, RunningProgram.Logged)
    End Sub

    ''' <summary>
    ''' File > Save cancelled leaves the log unsaved, so closing still asks.
    ''' </summary>
    <Fact>
    Public Sub CancelledSaveKeepsTheLogUnsaved()
        RunningProgram.Receive(1)
        Dim Before As List(Of Form) = RunningProgram.OpenForms()
        Dim Pending As IAsyncResult = RunningProgram.Form.BeginInvoke(New MethodInvoker(Sub() RunningProgram.CallHandler("MenuFileSave_Click", Nothing, EventArgs.Empty)))
        Dim Until As Date = Date.Now.AddSeconds(20), Dialog As Form = Nothing
        Do While Dialog Is Nothing OrElse Not Dialog.Visible
            If Date.Now > Until Then Throw New TimeoutException("The save dialog did not open")
            Threading.Thread.Sleep(100)
            Dialog = RunningProgram.OpenForms().Except(Before).FirstOrDefault
        Loop
        Dialog.Invoke(New MethodInvoker(AddressOf Dialog.Close))
        RunningProgram.Form.EndInvoke(Pending)
        Assert.True(CBool(RunningProgram.Field("UnsavedData")))
    End Sub

    <Fact>
    Public Sub PauseStopsLoggingUntilResumed()
        RunningProgram.CallHandler("MenuPause_Click", Nothing, EventArgs.Empty)
        RunningProgram.Receive(1)
        Assert.Equal(App.L("MainForm.Warning.Paused.Header"), RunningProgram.Warning)
        RunningProgram.CallHandler("MenuPause_Click", Nothing, EventArgs.Empty)
        RunningProgram.Receive(2)
        Assert.Equal({2.0R}, RunningProgram.Logged)
    End Sub

    <Fact>
    Public Sub AlertWarnsOnceWhenTheReadingCrosses()
        RunningProgram.UseDialog(Of TelviZa.UI.AlertDialog)("MenuAdvancedAlert_Click", Sub(D) D.Trigger = New Trigger With {.UnitValue = 5, .Condition = TriggerCondition.LowerFalling})
        Dim Before As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList
        RunningProgram.Receive(6)
        Assert.NotNull(RunningProgram.Field("AlertTrigger"))
        RunningProgram.Receive(4)
        RunningProgram.Receive(6)
        RunningProgram.Receive(4)
        Assert.Null(RunningProgram.Field("AlertTrigger"))
        ' One message box comes up, from a thread of its own.
        Dim Until As Date = Date.Now.AddSeconds(10), Boxes As New List(Of Form)
        Do While Boxes.Count = 0 AndAlso Date.Now < Until
            Threading.Thread.Sleep(100)
            Boxes = Application.OpenForms.Cast(Of Form).Except(Before).Where(Function(F) F.GetType.Name = "MessageBoxForm").ToList
        Loop
        Threading.Thread.Sleep(500)
        Boxes = Application.OpenForms.Cast(Of Form).Except(Before).Where(Function(F) F.GetType.Name = "MessageBoxForm").ToList
        For Each Box As Form In Boxes
            Box.Invoke(New MethodInvoker(AddressOf Box.Close))
        Next
        Assert.Equal(1, Boxes.Count)
    End Sub
End Class
