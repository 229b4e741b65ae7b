Imports System.Reflection
Imports TelviZa
Imports TelviZa.UI

''' <summary>
''' The start of the program: App.Main on a thread of its own, with a command line of the test's
''' choosing (as "mono "DMM Tool.exe" args" would give it), up to the main window and its LCD. The
''' window is closed at the end of each test, and the program's globals are put back, since other
''' tests share them.
''' </summary>
Public Class StartTests
    Implements IDisposable

    Private ReadOnly RunnerArgs As String() = Environment.GetCommandLineArgs
    Private ReadOnly OldDevice As Devices.Device = App.Device
    Private ReadOnly OldData As Core.DataStore = App.Data
    Private ReadOnly OldUnit As String = App.LastUnit
    Private ReadOnly OldDefault As String = Core.Settings.DefaultDevice
    Private Main As MainForm
    Private Before As List(Of Form)

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            For Each F As Form In RunningProgram.OpenForms().Except(Before)
                If F IsNot Main Then F.Invoke(New MethodInvoker(AddressOf F.Close))
            Next
            If Main IsNot Nothing AndAlso Not Main.IsDisposed Then Main.Invoke(New MethodInvoker(AddressOf Main.Close))
        Finally
            RunningProgram.mono_runtime_set_main_args(RunnerArgs.Length, RunnerArgs)
            Core.Settings.DefaultDevice = OldDefault
            App.Device = OldDevice
            App.Data = OldData
            App.LastUnit = OldUnit
        End Try
    End Sub

    ''' <summary>
    ''' Runs App.Main with the given arguments and returns the first visible form of type T that
    ''' the start brings up (not one that was open before).
    ''' </summary>
    Private Function Start(Of T As Form)(ParamArray Args As String()) As T
        Before = RunningProgram.OpenForms()
        Dim All As String() = {"DMM Tool.exe"}.Concat(Args).ToArray
        RunningProgram.mono_runtime_set_main_args(All.Length, All)
        Dim Thread As New Threading.Thread(AddressOf App.Main) With {.IsBackground = True}
        Thread.SetApartmentState(Threading.ApartmentState.STA)
        Thread.Start()
        Return WaitFor(Of T)(Before)
    End Function

    Private Function WaitFor(Of T As Form)(Before As List(Of Form)) As T
        Dim Until As Date = Date.Now.AddSeconds(30)
        Do
            Dim Forms As List(Of Form) = RunningProgram.OpenForms().Except(Before).ToList
            If Main Is Nothing Then Main = Forms.OfType(Of MainForm).FirstOrDefault
            Dim Found As T = Forms.OfType(Of T).FirstOrDefault(Function(F) F.Visible AndAlso (GetType(T) Is GetType(MainForm) OrElse Not TypeOf F Is MainForm))
            If Found IsNot Nothing Then
                ' Lets the form finish its Shown handler.
                Threading.Thread.Sleep(500)
                Return Found
            End If
            If Date.Now > Until Then Throw New TimeoutException(GetType(T).Name & " did not come up")
            Threading.Thread.Sleep(100)
        Loop
    End Function

    Private Shared Function Lcd(Form As MainForm) As LCD.LcdBase
        Return CType(Form.Invoke(New Func(Of LCD.LcdBase)(Function() Form.Controls.OfType(Of LCD.LcdBase).Single)), LCD.LcdBase)
    End Function

    ''' <summary>
    ''' The text of a message box: Mono keeps it in a field of its message box form.
    ''' </summary>
    Friend Shared Function MessageText(Box As Form) As String
        Return String.Join(vbLf, Box.GetType.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Where(Function(F) F.FieldType Is GetType(String)).Select(Function(F) CStr(F.GetValue(Box))))
    End Function

    <Fact>
    Public Sub DeviceOptionShowsThatModelsLcdAndEmptyViews()
        Main = Start(Of MainForm)("/DEVICE", "TelviZa 4000")
        Main.Invoke(Sub()
                        Assert.IsType(Of Devices.TelviZa_4000)(App.Device)
                        Assert.IsType(Of LCD.TelviZa_4000)(Main.Controls.OfType(Of LCD.LcdBase).Single)
                        Dim Labels As String() = Main.Controls.OfType(Of Label).Select(Function(L) L.Text).ToArray
                        Assert.Contains("Actual:", Labels)
                        Assert.Contains("Average (1 min):", Labels)
                        Assert.Equal(5, Labels.Count(Function(T) T = "-.---"))
                        Dim Log As ListView = Main.Controls.OfType(Of SplitContainer).Single.Panel2.Controls.OfType(Of ListView).Single
                        Assert.Equal(0, Log.Items.Count)
                        Assert.Equal(0, App.Data.Count)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Each wrong command line is reported in a box, and the default model stays.
    ''' </summary>
    <Theory>
    <InlineData("Unknown device: TelviZa_9999", New String() {"/DEVICE", "TelviZa 9999"})>
    <InlineData("Unknown argument: /FOO", New String() {"/FOO", "x", "y"})>
    <InlineData("Index was outside the bounds of the array.", New String() {"/CONNECT", "/DEVICE"})>
    <InlineData("""abc""", New String() {"/DEVICE", "TelviZa 2025", "/NETSERVER", "localhost:abc"})>
    Public Sub BadCommandLineIsReported(Expected As String, Args As String())
        Dim Box As Form = Start(Of Form)(Args)
        Assert.IsNotType(Of MainForm)(Box)
        Dim Text As String = MessageText(Box)
        Assert.Contains("The command line is invalid:", Text)
        Assert.Contains(Expected, Text)
        Box.Invoke(New MethodInvoker(AddressOf Box.Close))
        Assert.IsType(Of Devices.TelviZa_2025)(App.Device)
    End Sub

    ''' <summary>
    ''' Without arguments and without a default model the DeviceDialog asks, listing every model in
    ''' its group (the BT4, whose base is the BT3, included), and the model chosen there is used.
    ''' </summary>
    <Fact>
    Public Sub WithoutArgumentsTheDeviceDialogChoosesTheModel()
        Core.Settings.DefaultDevice = ""
        Dim Dialog As DeviceDialog = Start(Of DeviceDialog)()
        Dialog.Invoke(Sub()
                          Dim List As ListView = RunningProgram.All(Of ListView)(Dialog).Single
                          Dim Hand As String() = List.Groups("HandDMM").Items.Cast(Of ListViewItem).Select(Function(I) I.Text).OrderBy(Function(S) S).ToArray
                          Dim Table As String() = List.Groups("TableDMM").Items.Cast(Of ListViewItem).Select(Function(I) I.Text).OrderBy(Function(S) S).ToArray
                          Assert.Equal({"TelviZa 2025", "TelviZa 3315", "TelviZa 3415", "TelviZa 3430", "TelviZa 3440 BT3", "TelviZa 3440 BT4", "TelviZa 4390"}, Hand)
                          Assert.Equal({"TelviZa 4000", "TelviZa 4075", "TelviZa 4090"}, Table)
                          Assert.Equal("Hand-held meters", List.Groups("HandDMM").Header)
                          Assert.Equal("Bench meters", List.Groups("TableDMM").Header)

                          Dialog.Device = New Devices.TelviZa_4075(New Byte() {})
                          Assert.NotNull(RunningProgram.All(Of PictureBox)(Dialog).Single(Function(P) P.BorderStyle = BorderStyle.FixedSingle).Image)
                          Dim Buttons As String() = RunningProgram.All(Of Button)(Dialog).Select(Function(B) B.Text).ToArray
                          Assert.Contains("No manual for the TelviZa 4075", Buttons)
                          Assert.Contains("Install the driver for the TelviZa 4075", Buttons)
                          DirectCast(Dialog.AcceptButton, Button).PerformClick()
                      End Sub)
        Main = WaitFor(Of MainForm)(Before)
        Assert.IsType(Of Devices.TelviZa_4075)(App.Device)
        Assert.IsType(Of LCD.TelviZa_4075)(Lcd(Main))
    End Sub

    ''' <summary>
    ''' Connection > Device switches the model and its LCD.
    ''' </summary>
    <Fact>
    Public Sub ConnectionDeviceSwitchesModelAndLcd()
        Main = Start(Of MainForm)("/DEVICE", "TelviZa 2025")
        Assert.IsType(Of LCD.TelviZa_2025)(Lcd(Main))
        Dim Open As List(Of Form) = RunningProgram.OpenForms()
        Main.BeginInvoke(New MethodInvoker(AddressOf Main.Menu.MenuItems(1).MenuItems(0).PerformClick))
        Dim Dialog As DeviceDialog = WaitFor(Of DeviceDialog)(Open)
        Dialog.Invoke(Sub()
                          Assert.Equal("TelviZa 2025", RunningProgram.All(Of ListView)(Dialog).Single.SelectedItems(0).Text)
                          Dialog.Device = New Devices.TelviZa_3315(New Byte() {})
                          DirectCast(Dialog.AcceptButton, Button).PerformClick()
                      End Sub)
        Threading.Thread.Sleep(500)
        Assert.IsType(Of Devices.TelviZa_3315)(App.Device)
        Assert.IsType(Of LCD.TelviZa_3315)(Lcd(Main))
    End Sub
End Class
