Imports System.Net
Imports TelviZa
Imports TelviZa.Core
Imports TelviZa.UI

''' <summary>
''' The screens behind the File and Help menus and the update check: AppSettingsDialog,
''' ShortcutDialog, FeedbackDialog, HelpForm and AboutForm, and the Update menu at the start. The
''' servers are a listener on this machine that answers as the stand-in in stubs/http does.
''' Settings that a test changes are put back at its end, since they live in the user's registry.
''' </summary>
Public Class ScreensTests
    Implements IDisposable

    Shared Sub New()
        Using Stream As Stream = GetType(App).Assembly.GetManifestResourceStream("TelviZa.DMMTool.loc")
            App.L.Load(Stream)
        End Using
        App.L.Language = "en"
        ' The device list reads every type, HidManager's too: HidSharp comes from the program's
        ' resources through its own AssemblyResolve handler, which App.Main registers.
        Dim Missing As Reflection.MethodInfo = GetType(App).GetMethod("AssemblyMissing", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(Sender, Args) CType(Missing.Invoke(Nothing, New Object() {Sender, Args}), Reflection.Assembly)
    End Sub

    Private ReadOnly Saved As New Dictionary(Of String, Object) From {
        {"DefaultDevice", Settings.DefaultDevice}, {"UpdateCheck", Settings.UpdateCheck},
        {"AutoSavePath", Settings.AutoSavePath}, {"AutoSaveInterval", Settings.AutoSaveInterval},
        {"PauseModifier", Settings.PauseModifier}, {"PauseKey", Settings.PauseKey},
        {"TriggerModifier", Settings.TriggerModifier}, {"TriggerKey", Settings.TriggerKey},
        {"LastUser", Settings.LastUser}, {"LastMail", Settings.LastMail}}
    Private ReadOnly OldUpdateUrl As String = App.UpdateUrl
    Private ReadOnly OldFeedbackUrl As String = App.FeedbackUrl
    Private ReadOnly OldDevice As Devices.Device = App.Device
    Private ReadOnly OldData As DataStore = App.Data
    Private Listener As HttpListener
    Private ReadOnly Received As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Item As KeyValuePair(Of String, Object) In Saved
            GetType(Settings).GetProperty(Item.Key, Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, Item.Value)
        Next
        App.UpdateUrl = OldUpdateUrl
        App.FeedbackUrl = OldFeedbackUrl
        App.Device = OldDevice
        App.Data = OldData
        If Listener IsNot Nothing Then Listener.Close()
    End Sub

    ''' <summary>
    ''' A web server on this machine that answers every form with "200 OK" and the given version,
    ''' as stubs/http does, and keeps the bodies it receives. Returns its address.
    ''' </summary>
    Private Function Serve(Version As String) As String
        Dim Port As Integer
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Port = DirectCast(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Dim Url As String = "http://127.0.0.1:" & Port & "/"
        Listener = New HttpListener
        Listener.Prefixes.Add(Url)
        Listener.Start()
        Dim Worker As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim Context As HttpListenerContext = Listener.GetContext()
                        Using Reader As New StreamReader(Context.Request.InputStream)
                            SyncLock Received
                                Received.Add(Context.Request.Url.AbsolutePath & "?" & Reader.ReadToEnd())
                            End SyncLock
                        End Using
                        Dim Answer As Byte() = Text.Encoding.UTF8.GetBytes("200 OK" & vbLf & Version & vbLf)
                        Context.Response.OutputStream.Write(Answer, 0, Answer.Length)
                        Context.Response.Close()
                    Loop
                Catch
                    ' The listener was closed.
                End Try
            End Sub) With {.IsBackground = True}
        Worker.Start()
        Return Url
    End Function

    Private Shared Sub PressKey(Box As TextBox, Key As Keys)
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Box, New Object() {New KeyEventArgs(Key)})
    End Sub

    ''' <summary>
    ''' File > Settings: OK writes what the dialog shows into Settings, Cancel writes nothing, and
    ''' the next dialog shows what was written.
    ''' </summary>
    <Fact>
    Public Sub SettingsDialogWritesOnOkAndNotOnCancel()
        Dim Folder As String = Path.GetTempPath.TrimEnd(Path.DirectorySeparatorChar)
        Settings.DefaultDevice = ""
        Settings.UpdateCheck = TriState.False
        Settings.AutoSavePath = "/nowhere"
        Settings.AutoSaveInterval = 10000
        Settings.PauseModifier = Keys.None
        Settings.PauseKey = Keys.None
        Settings.TriggerModifier = Keys.None
        Settings.TriggerKey = Keys.None

        For Each Ok As Boolean In {False, True}
            Using Dialog As New AppSettingsDialog
                Dialog.Show()
                Dim Device As ComboBox = RunningProgram.All(Of ComboBox)(Dialog).Single
                Assert.Equal("(ask at start)", Device.Text)
                Device.SelectedItem = "TelviZa 4075"
                RunningProgram.All(Of CheckBox)(Dialog).Single.Checked = True
                Dim Boxes As List(Of TextBox) = RunningProgram.All(Of TextBox)(Dialog).Where(Function(B) B.GetType Is GetType(TextBox)).ToList
                Assert.Equal({"/nowhere", "None", "None"}, Boxes.Select(Function(B) B.Text).ToArray)
                Boxes(0).Text = Folder
                PressKey(Boxes(1), Keys.Control Or Keys.P)
                PressKey(Boxes(2), Keys.F9)
                Assert.Equal({"Ctrl+P", "F9"}, {Boxes(1).Text, Boxes(2).Text})
                Dim Interval As NumericUpDown = RunningProgram.All(Of NumericUpDown)(Dialog).Single
                Assert.Equal(10D, Interval.Value)
                Interval.Value = 42
                DirectCast(If(Ok, Dialog.AcceptButton, Dialog.CancelButton), Button).PerformClick()
            End Using
            If Not Ok Then
                Assert.Equal("", Settings.DefaultDevice)
                Assert.Equal(TriState.False, Settings.UpdateCheck)
                Assert.Equal("/nowhere", Settings.AutoSavePath)
                Assert.Equal(10000, Settings.AutoSaveInterval)
                Assert.Equal(Keys.None, Settings.PauseKey)
            End If
        Next

        Assert.Equal("TelviZa 4075", Settings.DefaultDevice)
        Assert.Equal(TriState.True, Settings.UpdateCheck)
        Assert.Equal(Folder, Settings.AutoSavePath)
        Assert.Equal(42000, Settings.AutoSaveInterval)
        Assert.Equal({Keys.Control, Keys.P, Keys.None, Keys.F9}, {Settings.PauseModifier, Settings.PauseKey, Settings.TriggerModifier, Settings.TriggerKey})

        Using Dialog As New AppSettingsDialog
            Assert.Equal("TelviZa 4075", RunningProgram.All(Of ComboBox)(Dialog).Single.Text)
            Assert.True(RunningProgram.All(Of CheckBox)(Dialog).Single.Checked)
            Assert.Equal(42D, RunningProgram.All(Of NumericUpDown)(Dialog).Single.Value)
        End Using
    End Sub

    ''' <summary>
    ''' Connection > Create shortcut: the options chosen make the shortcut's command line, in the
    ''' form MainForm_Shown reads, for this program. A server to connect to stands alone.
    ''' </summary>
    <Fact>
    Public Sub ShortcutCommandLineFollowsTheOptions()
        App.Device = New Devices.TelviZa_2025(New Byte() {})
        Using Dialog As New ShortcutDialog
            Dialog.Show()
            Assert.Equal(GetType(App).Assembly.Location, Dialog.Target)
            Assert.EndsWith("DMM Tool.exe", Dialog.Target)
            Assert.Equal("/DEVICE TelviZa_2025", Dialog.Arguments)

            Dim Combos As List(Of ComboBox) = RunningProgram.All(Of ComboBox)(Dialog)
            Dim Boxes As List(Of TextBox) = RunningProgram.All(Of TextBox)(Dialog).Where(Function(B) B.GetType Is GetType(TextBox)).ToList
            Combos(0).SelectedItem = "TelviZa_4075"
            ' The port and the LAN address count only with /CONNECT.
            Combos(1).Text = "/dev/ttyS0"
            Assert.Equal("/DEVICE TelviZa_4075", Dialog.Arguments)
            RunningProgram.All(Of CheckBox)(Dialog).Single.Checked = True
            Boxes(1).Text = "127.0.0.1:3775"
            Assert.Equal("/DEVICE TelviZa_4075 /CONNECT /COMPORT /dev/ttyS0 /NETSERVER 127.0.0.1:3775", Dialog.Arguments)
            Assert.Equal(Dialog.Arguments, Boxes(3).Text)

            Combos(1).Text = ""
            Boxes(0).Text = "UDP://127.0.0.1:4000"
            Assert.Equal("/DEVICE TelviZa_4075 /CONNECT /NETCONNECT UDP://127.0.0.1:4000 /NETSERVER 127.0.0.1:3775", Dialog.Arguments)

            Boxes(2).Text = "localhost:3775"
            Assert.Equal("/NETCLIENT localhost:3775", Dialog.Arguments)
            Assert.False(Combos(0).Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Presses OK in the shortcut dialog and answers what comes up: the save dialog with FileName,
    ''' a message box with OK. Returns the message box's text, or "".
    ''' </summary>
    Private Shared Function PressOk(Dialog As ShortcutDialog, FileName As String) As String
        Dim Shown As String = ""
        Using Answer As New Timer With {.Interval = 100}
            AddHandler Answer.Tick, Sub()
                                        For Each F As Form In Application.OpenForms.Cast(Of Form).Where(Function(O) O.Visible).ToArray
                                            Select Case F.GetType.Name
                                                Case "DialogForm"
                                                    RunningProgram.All(Of ComboBox)(F).First(Function(C) C.Text.EndsWith(".lnk")).Text = FileName
                                                    RunningProgram.All(Of Button)(F).First(Function(B) B.Text = "Save").PerformClick()
                                                Case "MessageBoxForm"
                                                    Shown = StartTests.MessageText(F)
                                                    F.Close()
                                            End Select
                                        Next
                                    End Sub
            Answer.Start()
            DirectCast(Dialog.AcceptButton, Button).PerformClick()
        End Using
        Return Shown
    End Function

    ''' <summary>
    ''' Connection > Create shortcut, OK, a file name chosen: the shortcut (written as text by the
    ''' ShellLink stand-in, stubs/win32) starts this program in its folder with the command line the
    ''' dialog built; a second one with other entries holds its own.
    ''' </summary>
    <Fact>
    Public Sub ShortcutHoldsTheProgramAndItsCommandLine()
        App.Device = New Devices.TelviZa_2025(New Byte() {})
        Dim Folder As String = Path.Combine(Path.GetTempPath, "dmm-links-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Try
            For Each Entries As String() In {({"TelviZa_4075", "/dev/ttyS0", "127.0.0.1:3775"}), ({"TelviZa_3315", "/dev/ttyUSB9", ""})}
                Dim Link As String = Path.Combine(Folder, Entries(0) & ".lnk")
                Dim Target As String, Arguments As String
                Using Dialog As New ShortcutDialog
                    Dialog.Show()
                    Dim Combos As List(Of ComboBox) = RunningProgram.All(Of ComboBox)(Dialog)
                    Combos(0).SelectedItem = Entries(0)
                    RunningProgram.All(Of CheckBox)(Dialog).Single.Checked = True
                    Combos(1).Text = Entries(1)
                    RunningProgram.All(Of TextBox)(Dialog).Where(Function(B) B.GetType Is GetType(TextBox)).ToList(1).Text = Entries(2)
                    Target = Dialog.Target
                    Arguments = Dialog.Arguments
                    Assert.Equal("", PressOk(Dialog, Link))
                    Assert.False(Dialog.Visible)
                End Using
                Assert.Contains(Entries(1), Arguments)
                Assert.Equal({"Path=" & Target, "Arguments=" & Arguments, "WorkingDirectory=" & Path.GetDirectoryName(Target),
                              "Description=TelviZa DMM Tool", "IconLocation=" & Target & ",0"}, File.ReadAllLines(Link))
            Next
        Finally
            Directory.Delete(Folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' A shortcut in a folder that does not exist: the could-not-be-created message, and the dialog
    ''' stays open for another name.
    ''' </summary>
    <Fact>
    Public Sub ShortcutThatCannotBeWrittenIsReported()
        App.Device = New Devices.TelviZa_2025(New Byte() {})
        Dim Link As String = Path.Combine(Path.GetTempPath, "dmm-missing-" & Guid.NewGuid.ToString("N"), "DMM Tool.lnk")
        Using Dialog As New ShortcutDialog
            Dialog.Show()
            Assert.StartsWith("The shortcut could not be created:", PressOk(Dialog, Link))
            Assert.True(Dialog.Visible)
        End Using
        Assert.False(File.Exists(Link))
    End Sub

    ''' <summary>
    ''' With the update check on, the program asks App.UpdateUrl at its start; the Update menu
    ''' appears when the answer names a newer version than this program's (1.0.2026.1215) and not
    ''' for the same one.
    ''' </summary>
    <Theory>
    <InlineData("1.0.2027.101", True)>
    <InlineData("1.0.2026.1215", False)>
    Public Sub UpdateMenuShowsOnlyForANewerVersion(Latest As String, Shown As Boolean)
        App.UpdateUrl = Serve(Latest) & "DMMTool.php"
        Settings.UpdateCheck = TriState.True
        Dim RunnerArgs As String() = Environment.GetCommandLineArgs
        Dim Before As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList
        Dim Main As MainForm = Nothing
        RunningProgram.mono_runtime_set_main_args(3, {"DMM Tool.exe", "/DEVICE", "TelviZa 2025"})
        Try
            Dim Thread As New Threading.Thread(AddressOf App.Main) With {.IsBackground = True}
            Thread.SetApartmentState(Threading.ApartmentState.STA)
            Thread.Start()
            Dim Until As Date = Date.Now.AddSeconds(30)
            Do While Main Is Nothing AndAlso Date.Now < Until
                Threading.Thread.Sleep(100)
                Try
                    Main = Application.OpenForms.Cast(Of Form).Except(Before).OfType(Of MainForm).FirstOrDefault
                Catch ex As InvalidOperationException
                End Try
            Loop
            Assert.NotNull(Main)
            Until = Date.Now.AddSeconds(10)
            Do While Received.Count = 0 AndAlso Date.Now < Until
                Threading.Thread.Sleep(100)
            Loop
            Assert.Single(Received)
            Assert.StartsWith("/DMMTool.php?Program=DMM%20Tool&Version=1.0.2026.1215&", Received(0))
            Threading.Thread.Sleep(1000)
            Dim Update As MenuItem = CType(Main.Invoke(New Func(Of MenuItem)(Function() Main.Menu.MenuItems.Cast(Of MenuItem).Last)), MenuItem)
            Assert.Equal("Update available!", Update.Text)
            Assert.Equal(Shown, Update.Visible)
        Finally
            RunningProgram.mono_runtime_set_main_args(RunnerArgs.Length, RunnerArgs)
            If Main IsNot Nothing Then Main.Invoke(New MethodInvoker(AddressOf Main.Close))
        End Try
    End Sub

    ''' <summary>
    ''' Help > Feedback: no message, nothing to send; a message goes with the name and e-mail to
    ''' App.FeedbackUrl, and the name and e-mail are remembered.
    ''' </summary>
    <Fact>
    Public Sub FeedbackNeedsAMessageAndSendsItWithNameAndMail()
        App.FeedbackUrl = Serve("1.0.0.0") & "mailer/feedback.php"
        Settings.LastUser = "Old Name"
        Settings.LastMail = "old@localhost"
        Using Dialog As New FeedbackDialog
            Dialog.Show()
            Dim Send As Button = DirectCast(Dialog.AcceptButton, Button)
            Dim Boxes As List(Of TextBox) = RunningProgram.All(Of TextBox)(Dialog).Where(Function(B) B.GetType Is GetType(TextBox)).ToList
            Dim Message As TextBox = Boxes.Single(Function(B) B.Multiline)
            Dim User As TextBox = Boxes.Single(Function(B) B.Text = "Old Name")
            Dim Mail As TextBox = Boxes.Single(Function(B) B.Text = "old@localhost")
            Assert.False(Send.Enabled)
            Message.Text = "   "
            Assert.False(Send.Enabled)
            Message.Text = "Works & fine"
            Assert.True(Send.Enabled)

            User.Text = "Tester"
            Mail.Text = "tester@localhost"
            Assert.StartsWith("200 OK", Dialog.Send())
        End Using
        Assert.Single(Received)
        Assert.StartsWith("/mailer/feedback.php?Program=DMM%20Tool&", Received(0))
        Assert.EndsWith("&Name=Tester&EMail=tester%40localhost&Feedback=Works%20%26%20fine", Received(0))
        Assert.Equal("Tester", Settings.LastUser)
        Assert.Equal("tester@localhost", Settings.LastMail)
    End Sub

    ''' <summary>
    ''' Help > Help finds its page for each language; Help > About reads the build date from the
    ''' FileVersion (1.0.2026.1215).
    ''' </summary>
    <Fact>
    Public Sub HelpPagesAndAboutBoxComeUp()
        Dim Before As String() = Directory.GetFiles(Path.GetTempPath, "*.mht")
        For Each Language As String In {"en", "de"}
            App.L.Language = Language
            Using Help As New HelpForm
            End Using
        Next
        App.L.Language = "en"
        Dim Files As String() = Directory.GetFiles(Path.GetTempPath, "*.mht").Except(Before).ToArray
        Dim Pages As String() = Files.Select(Function(F) File.ReadAllText(F)).ToArray
        For Each F As String In Files
            File.Delete(F)
        Next
        Assert.Contains(Pages, Function(P) P.Contains("<h2>Getting started</h2>"))
        Assert.Contains(Pages, Function(P) P.Contains("<h2>Erste Schritte</h2>"))

        Using About As New AboutForm
            Dim Texts As String() = RunningProgram.All(Of Label)(About).Select(Function(L) L.Text).ToArray
            Assert.Contains(String.Format(App.SCul, App.L("AboutDialog.Version"), 1, 0, New Date(2026, 12, 15)), Texts)
            Assert.Equal("About TelviZa DMM Tool", About.Text)
        End Using
    End Sub
End Class
