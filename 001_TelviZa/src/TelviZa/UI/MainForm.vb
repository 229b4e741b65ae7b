' The main window of a multimeter logging tool. It builds its menus and layout in code, picks a
' device class and an LCD view by reflection, and routes each frame from a connection into the
' data store, chart, log list and summary labels. ConnectDevice or ConnectNetwork attach the
' connection event handlers and DisconnectDevice removes them. Connection_DataRecieved runs each
' frame through pause, alert, manual, time window, interval, start and range stages before
' recording it. State shared with the rest of the program lives in App (Device, Connection, Data,
' LastFrame, LastUnit, Server), and UpdateWarnRegion alone decides what the warning labels and the
' manual trigger button show.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports TelviZa.Core

Namespace TelviZa.UI
<ComVisible(False)>
Partial Friend NotInheritable Class MainForm
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Target path for autosave. It is chosen each time autosave is switched on and is overwritten on
  ''' every timer tick.
  ''' </summary>
  Private AutoSaveFile As String
  ''' <summary>
  ''' Set after the first low-battery frame so the warning shows once per connection;
  ''' Connection_Connected clears it.
  ''' </summary>
  Private LowBattShown As Boolean
  ''' <summary>
  ''' Last result of AutoScrollEnabled, kept because that function can only measure while the list
  ''' has rows.
  ''' </summary>
  Private LogAutoScroll As Boolean
  ''' <summary>
  ''' One-shot alert checked against the previous and current primary value; ShowAlert clears it
  ''' when it fires. Nothing means no alert.
  ''' </summary>
  Private AlertTrigger As Trigger
  ''' <summary>
  ''' Condition that must be met before recording starts; it is cleared once it matches, after which
  ''' frames pass that stage freely.
  ''' </summary>
  Private StartTrigger As Trigger
  ''' <summary>
  ''' Range filter bounds. Equal values, such as both zero after unchecking the menu, switch the
  ''' filter off.
  ''' </summary>
  Private MinValue As Double
  Private MaxValue As Double
  ''' <summary>
  ''' When set, the range marks the values to skip instead of the values to keep.
  ''' </summary>
  Private InvertMinMax As Boolean
  ''' <summary>
  ''' In manual mode frames only refresh App.LastFrame, and the user records one with btnTrigger.
  ''' </summary>
  Private ManualTrigger As Boolean
  ''' <summary>
  ''' TimeSpan.Zero switches the interval filter off.
  ''' </summary>
  Private IntervalTrigger As TimeSpan
  ''' <summary>
  ''' Time-of-day window for recording; both at the default Date value means no window.
  ''' </summary>
  Private StartTime As Date
  Private EndTime As Date
  ''' <summary>
  ''' While paused, frames still update the LCD and labels, but none is recorded and no trigger is
  ''' checked.
  ''' </summary>
  Private Pause As Boolean
  ''' <summary>
  ''' Set while ResetListview rebuilds the list, so no-data events do not overwrite its progress
  ''' message.
  ''' </summary>
  Private HideNoData As Boolean
  ''' <summary>
  ''' Set by every received frame or store, and cleared by File &gt; New and by a successful save;
  ''' FormClosing asks before discarding.
  ''' </summary>
  Private UnsavedData As Boolean
  ''' <summary>
  ''' Records whether the columns were already laid out for secondary values, so lvLog_Resize runs
  ''' once when the first secondary appears.
  ''' </summary>
  Private HadSecondary As Boolean

  ''' <summary>
  ''' Every value has a Case in UpdateWarnRegion; a value without one makes it throw.
  ''' </summary>
  Private Enum WarnState As Integer
    NoWarn = 0
    NotConnected = 1
    NoData = 2
    NoDataNetwork = 3
    Loading = 16
    BeginConnect = 17
    Connecting = 18
    Processing = 19
    TriggerIntervall = 32
    TriggerAuto = 33
    TriggerRange = 34
    TriggerTimeRange = 35
    Paused = 48
  End Enum

  Friend Sub New()
    ' Only code from this same assembly may construct the form; any other caller gets
    ' InvalidProgramException.
    If Not Reflection.Assembly.GetCallingAssembly Is Reflection.Assembly.GetExecutingAssembly Then Throw New InvalidProgramException

    ' Width and height are clamped between a minimum and a default, both scaled by the Helper
    ' factors. Example with MulX 1: a 1920 px working area gives Min(800, 1920) = 800, and a 600
    ' px one gives Min(800, Max(600, 640)) = 640.
    Dim X, Y As Integer
    X = Math.Min(CInt(800 * Helper.MulX), Math.Max(Screen.PrimaryScreen.WorkingArea.Width, CInt(640 * Helper.MulX)))
    Y = Math.Min(CInt(500 * Helper.MulY), Math.Max(Screen.PrimaryScreen.WorkingArea.Height, CInt(400 * Helper.MulY)))
    Size = New Size(X, Y)
    ' Sizes are scaled by hand through Helper.MulX and MulY, so automatic form scaling is off to
    ' avoid scaling twice.
    AutoScaleMode = Windows.Forms.AutoScaleMode.None
    DoubleBuffered = False

    Me.Icon = Helper.DefaultIcon
    Menu = MainMenu
    MyBase.Font = Helper.DefaultFont

    StartPosition = FormStartPosition.CenterScreen
    AcceptButton = btnTrigger
    KeyPreview = True

    ' SetText runs before the layout below because the caption labels autosize to their localized
    ' text, and their sizes decide where the value labels go.
    SetText()
    MenuFileNew.Shortcut = Shortcut.CtrlN
    MenuFileOpen.Shortcut = Shortcut.CtrlO
    MenuFileSave.Shortcut = Shortcut.CtrlS
    MenuFileDisableStandby.Checked = True
    MenuSeperator1.Text = "-"
    ' The placeholder child makes Language a submenu, so its Popup event fires;
    ' MenuFileLanguage_Popup replaces the placeholder with the real list each time.
    MenuFileLanguage.MenuItems.Add("dummy")
    MenuSeperator2.Text = "-"
    MenuFileExit.Shortcut = Shortcut.AltF4
    MenuFile.MenuItems.AddRange(New MenuItem() {MenuFileNew, MenuFileOpen, MenuFileSave, MenuFileCopy, MenuSeperator1, MenuFileDisableStandby, MenuFileAutoSave, MenuFileLanguage, MenuFileSettings, MenuSeperator2, MenuFileExit})
    MenuFileCopy.MenuItems.AddRange(New MenuItem() {MenuFileCopyWithHeader, MenuFileCopyAll, MenuFileCopySelection})
    MenuSeperator3.Text = "-"
    MenuSeperator4.Text = "-"
    MenuConnection.MenuItems.AddRange(New MenuItem() {MenuConnectionDevice, MenuConnectionDisConnect, MenuSeperator3, MenuConnectionConnectServer, MenuConnectionStartStopServer, MenuSeperator4, MenuConnectionCreateShortcut})
    MenuAdvanced.MenuItems.AddRange(New MenuItem() {MenuAdvancedAlert, MenuAdvancedManual, MenuAdvancedTrigger, MenuAdvancedMinMax, MenuAdvancedInterval, MenuAdvancedTimeRegion})
    MenuHelpHelp.Shortcut = Shortcut.F1
    MenuHelp.MenuItems.AddRange(New MenuItem() {MenuHelpHelp, MenuHelpFeedback, MenuHelpPrivacy, MenuHelpAbout})
    MainMenu.MenuItems.AddRange(New MenuItem() {MenuFile, MenuConnection, MenuAdvanced, MenuRemoteControl, MenuPause, MenuHelp, MenuUpdate})
    MenuFileCopyWithHeader.Checked = True
    MenuUpdate.Visible = False

    Lcd.Location = New Point(Helper.OPadX, Helper.OPadY)
    Controls.Add(Lcd)

    Controls.AddRange(New Control() {lblActualText, lblActual, lblMinText, lblMin, lblMaxText, lblMax, lblAvgText, lblAvg, lblAvg1minText, lblAvg1min})

    ' LineHeight is the height of one line in the fixed font, measured by autosizing lblMin off
    ' screen with sample text. ExtraHeight is how much taller that is than a caption in the form
    ' font. It is added to each value label's bottom so the larger digits fit.
    Dim ExtraHeight, LineHeight As Integer
    lblMin.Left = -1000
    lblMin.AutoSize = True
    lblMin.Font = Helper.FixedFont
    lblMin.Text = "13µTest"
    LineHeight = lblMin.Height
    lblMin.AutoSize = False

    lblActualText.AutoSize = True
    ExtraHeight = LineHeight - lblActualText.Height
    lblActualText.AutoSize = True
    lblActualText.Location = New Point(Helper.OPadX, Lcd.Bottom + Helper.IPadY + 2)

    ' Each value label spans from the right of its caption to the LCD's right edge, starting 2 px
    ' above the caption. Each next caption sits below the previous value label.
    lblActual.Bounds = Rectangle.FromLTRB(lblActualText.Right, lblActualText.Top - 2, Lcd.Right, lblActualText.Bottom + ExtraHeight)
    lblActual.Font = Helper.FixedFont
    lblActual.Text = "-.---"
    lblActual.TextAlign = ContentAlignment.MiddleRight

    lblMinText.AutoSize = True
    lblMinText.Location = New Point(Helper.OPadX, lblActual.Bottom + Helper.IPadY)

    lblMin.Bounds = Rectangle.FromLTRB(lblMinText.Right, lblMinText.Top - 2, Lcd.Right, lblMinText.Bottom + ExtraHeight)
    lblMin.Font = Helper.FixedFont
    lblMin.Text = "-.---"
    lblMin.TextAlign = ContentAlignment.MiddleRight

    lblMaxText.AutoSize = True
    lblMaxText.Location = New Point(Helper.OPadX, lblMin.Bottom + Helper.IPadY)

    lblMax.Bounds = Rectangle.FromLTRB(lblMaxText.Right, lblMaxText.Top - 2, Lcd.Right, lblMaxText.Bottom + ExtraHeight)
    lblMax.Font = Helper.FixedFont
    lblMax.Text = "-.---"
    lblMax.TextAlign = ContentAlignment.MiddleRight

    lblAvgText.AutoSize = True
    lblAvgText.Location = New Point(Helper.OPadX, lblMax.Bottom + Helper.IPadY)

    lblAvg.Bounds = Rectangle.FromLTRB(lblAvgText.Right, lblAvgText.Top - 2, Lcd.Right, lblAvgText.Bottom + ExtraHeight)
    lblAvg.Font = Helper.FixedFont
    lblAvg.Text = "-.---"
    lblAvg.TextAlign = ContentAlignment.MiddleRight

    lblAvg1minText.AutoSize = True
    lblAvg1minText.Location = New Point(Helper.OPadX, lblAvg.Bottom + Helper.IPadY)

    lblAvg1min.Bounds = Rectangle.FromLTRB(lblAvg1minText.Right, lblAvg1minText.Top - 2, Lcd.Right, lblAvg1minText.Bottom + ExtraHeight)
    lblAvg1min.Font = Helper.FixedFont
    lblAvg1min.Text = "-.---"
    lblAvg1min.TextAlign = ContentAlignment.MiddleRight

    ' The logo goes under the last row; MainForm_Resize hides it when it would reach the warning
    ' area.
    Logo.Location = New Point(Helper.OPadX, lblAvg1min.Bottom + Helper.IPadY)
    Controls.Add(Logo)

    Controls.AddRange(New Control() {btnTrigger, lblWarning1, lblWarning2})
    ' Hidden until UpdateWarnRegion shows it for the NoWarn state in manual trigger mode.
    btnTrigger.Visible = False
    lblWarning1.Height = lblAvg1minText.Height
    lblWarning1.Font = New System.Drawing.Font(Font, FontStyle.Bold)
    lblWarning1.ForeColor = Color.Red
    lblWarning1.TextAlign = ContentAlignment.MiddleCenter
    lblWarning2.Height = lblAvg1minText.Height
    lblWarning2.ForeColor = Color.Red
    lblWarning2.TextAlign = ContentAlignment.MiddleCenter

    scLogContainer.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
    ' The splitter fills everything to the right of the LCD column. Panel1 holds the chart with a
    ' scaled minimum height, and Panel2 holds the log list.
    scLogContainer.Bounds = New Rectangle(Lcd.Right + Helper.IPadX, Helper.OPadY, ClientSize.Width - Lcd.Right - Helper.IPadX - Helper.OPadX, ClientSize.Height - Helper.OPadY * 2)
    scLogContainer.Orientation = Orientation.Horizontal
    scLogContainer.SplitterDistance = CInt(153 * Helper.MulY)
    scLogContainer.Panel1MinSize = CInt(153 * Helper.MulY)
    scLogContainer.SplitterWidth = Helper.IPadY + 1

    Chart.Dock = DockStyle.Fill
    Chart.Form = Me
    scLogContainer.Panel1.Controls.Add(Chart)

    ' A ListView always left-aligns its first column, so this zero-width column lets index, time
    ' and value be right-aligned. CopyToClipboard starts at column 1 to skip it.
    chDummy.Width = 0
    chDummy.Text = ""
    chIndex.Width = CInt(60 * Helper.MulX)
    chIndex.TextAlign = HorizontalAlignment.Right
    chTime.Width = CInt(140 * Helper.MulX)
    chTime.TextAlign = HorizontalAlignment.Right
    chValue.TextAlign = HorizontalAlignment.Right
    chValue.Width = CInt(60 * Helper.MulX)
    chUnit.Width = CInt(75 * Helper.MulX)
    ' Secondary columns stay zero wide until lvLog_Resize sees secondary data.
    chSecValue.TextAlign = HorizontalAlignment.Right
    chSecValue.Width = 0
    chSecUnit.Width = 0
    lvLog.Dock = DockStyle.Fill
    lvLog.View = View.Details
    lvLog.FullRowSelect = True
    lvLog.GridLines = True
    lvLog.HideSelection = False
    lvLog.Columns.AddRange(New ColumnHeader() {chDummy, chIndex, chTime, chValue, chUnit, chSecValue, chSecUnit})
    scLogContainer.Panel2.Controls.Add(lvLog)
    Me.Controls.Add(scLogContainer)

    lvLog.ContextMenu = LogContext
    LogContext.MenuItems.AddRange(New MenuItem() {LogContextAutoScroll, New MenuItem("-"), LogContextClearSelection, LogContextSaveSelection, LogContextCopyAll, LogContextCopySelection})

    MinimumSize = New Size(CInt(640 * Helper.MulX), CInt(400 * Helper.MulY))

    Controls.Add(Wait)

    ' The serial port list is read once on a pool thread while the form starts, away from the UI
    ' thread.
    Threading.ThreadPool.QueueUserWorkItem(AddressOf PreloadComPorts)
  End Sub


  ''' <summary>
  ''' Ctrl+C copies the selected rows, or all rows when none is selected. The pause and trigger keys
  ''' come from Settings, and the trigger key only acts while the button is visible and enabled, as
  ''' a mouse click would.
  ''' </summary>
  Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
    If e.Modifiers = Keys.Control OrElse e.Modifiers = Keys.ControlKey Then
      If e.KeyCode = Keys.C Then CopyToClipboard(lvLog.SelectedItems.Count > 0)
    End If

    If e.Modifiers = Settings.PauseModifier AndAlso e.KeyCode = Settings.PauseKey Then MenuPause_Click(sender, e)

    If e.Modifiers = Settings.TriggerModifier AndAlso e.KeyCode = Settings.TriggerKey AndAlso btnTrigger.Visible AndAlso btnTrigger.Enabled Then btnTrigger_Click(sender, e)
  End Sub

  ''' <summary>
  ''' Both warning labels are pinned to the bottom of the LCD column, and the trigger button covers
  ''' both with a margin. The logo is shown only if it ends above whichever of them is visible, or
  ''' above the client bottom.
  ''' </summary>
  Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
    lblWarning2.Bounds = New Rectangle(Helper.OPadX, ClientSize.Height - Helper.OPadX - lblWarning1.Height, Lcd.Width, lblWarning1.Height)
    lblWarning1.Bounds = New Rectangle(Helper.OPadX, lblWarning2.Top - lblWarning1.Height - 4, Lcd.Width, lblWarning1.Height)
    btnTrigger.Bounds = New Rectangle(lblWarning1.Left, lblWarning1.Top - 10, lblWarning2.Width, lblWarning1.Height + lblWarning2.Height + 14)

    If lblWarning1.Visible OrElse btnTrigger.Visible Then
      Logo.Visible = Logo.Bottom + Helper.IPadY < btnTrigger.Top
    Else
      Logo.Visible = Logo.Bottom + Helper.IPadY < ClientSize.Height
    End If
  End Sub


  ''' <summary>
  ''' With two or more arguments, each switch reads the next argument as its value, so a switch
  ''' missing its value raises IndexOutOfRangeException, which is caught below. A single argument is
  ''' only treated as a log file to open and is ignored if no such file exists. Example: "/COMPORT
  ''' COM3 /CONNECT" uses the default device and connects on COM3 with the device's serial settings.
  ''' </summary>
  Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    Dim DeviceType As String = String.Empty
    Dim ComPort As String = String.Empty
    Dim DeviceNet As String = String.Empty
    Dim Connect As Boolean = False
    Dim NetServer As String = String.Empty, NetClient As String = String.Empty
    Try
      Dim CmdArgs() As String = Environment.GetCommandLineArgs()
      ' Index 0 holds the program path, so switches start at 1.
      If CmdArgs.Length > 2 Then
        Dim I As Integer = 1
        While I < CmdArgs.Length
          Select Case CmdArgs(I).ToUpperInvariant
            Case "/DEVICE", "-DEVICE"
              DeviceType = CmdArgs(I + 1)
              I += 2

            Case "/COMPORT", "-COMPORT"
              ComPort = CmdArgs(I + 1)
              I += 2

            Case "/CONNECT", "-CONNECT"
              Connect = True
              I += 1

            Case "/NETCONNECT", "-NETCONNECT"
              DeviceNet = CmdArgs(I + 1)
              I += 2

            Case "/NETSERVER", "-NETSERVER"
              NetServer = CmdArgs(I + 1)
              I += 2

            Case "/NETCLIENT", "-NETCLIENT"
              NetClient = CmdArgs(I + 1)
              I += 2

            Case Else
              ' Any unknown switch ends parsing; the handler at the end shows this
              ' InvalidOperationException.
              Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownArgument"), CmdArgs(I)))
          End Select
        End While
      ElseIf CmdArgs.Length = 2 AndAlso IO.File.Exists(CmdArgs(1)) Then
        Try
          App.Data.LoadFromXml(CmdArgs(1))
          Chart.Update()
          UpdateLabels()
          ResetListview()
        Catch ex As Exception
          MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
      End If


      ' A network client gets its data from a server, so choosing and connecting a local device is
      ' skipped in that case.
      If String.IsNullOrEmpty(NetClient) Then
        ' Order of the device choice: /DEVICE first, then Settings.DefaultDevice, then the
        ' DeviceDialog choice, then a built-in default name.
        If String.IsNullOrEmpty(DeviceType) Then
          DeviceType = Settings.DefaultDevice
          If String.IsNullOrEmpty(DeviceType) Then
            Using DevDia As New DeviceDialog
              If DevDia.ShowDialog() = DialogResult.OK Then
                ' Type.Name fits the reflection lookup below, which prepends the devices namespace
                ' itself.
                DeviceType = DevDia.Device.GetType.Name
                CheckLCD(DevDia.Device.GetType.FullName)
              End If
            End Using
          End If
          If String.IsNullOrEmpty(DeviceType) Then DeviceType = "TelviZa 2025"
        End If
        DeviceType = DeviceType.Replace(" "c, "_"c)
        If Not String.IsNullOrEmpty(DeviceType) Then
          ' The device class is found by name in the App.NS & ".Devices." namespace, with spaces
          ' already replaced by underscores. Example: "TelviZa 2025" becomes "TelviZa_2025". The
          ' class must have a public instance constructor taking Byte(), or the type is reported
          ' as unknown.
          Dim DeviceClass As Type = [Assembly].GetExecutingAssembly().GetType(App.NS & ".Devices." & DeviceType), Constructor As System.Reflection.ConstructorInfo
          If DeviceClass Is Nothing Then
            Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownDevice"), DeviceType))
          Else
            Constructor = DeviceClass.GetConstructor(Reflection.BindingFlags.CreateInstance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance, Nothing, CallingConventions.Any, New Type() {GetType(Byte())}, Nothing)
            If Constructor Is Nothing Then
              Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownDevice"), DeviceType))
            Else
              ' The device is built with an empty byte array; this instance serves as App.Device,
              ' supplying the model name and the connection settings.
              App.Device = DirectCast(Constructor.Invoke(New Object() {New Byte() {}}), Devices.Device)
            End If
          End If
          ' Swaps the LCD control to the one matching the chosen device class before any frame
          ' arrives.
          CheckLCD(DeviceClass.FullName)
        End If
        If Connect Then
          If Not String.IsNullOrEmpty(ComPort) Then
            ' A COM port is joined to the device's serial settings after a comma, the same form
            ' MenuConnectionConnectItem_Click builds. An empty string lets ConnectDevice choose
            ' USB or the simulator.
            ConnectDevice(ComPort & "," & App.Device.ComSettings)
          ElseIf Not String.IsNullOrEmpty(DeviceNet) Then
            ConnectDevice(DeviceNet)
          Else
            ConnectDevice("")
          End If
          ' ConnectDevice leaves App.Connection as Nothing on failure, so the warning is only
          ' cleared after success.
          If Not App.Connection Is Nothing Then UpdateWarnRegion(WarnState.NoWarn)
        End If

        If Not String.IsNullOrEmpty(NetServer) Then
          ' Expects "host:port". Without a colon, HostAndPort(1) raises IndexOutOfRangeException,
          ' and a port that is no number InvalidCastException; both are caught below.
          Dim HostAndPort() As String = NetServer.Split(":"c)
          App.Server = New TelviZa.Network.Server(HostAndPort(0), CInt(HostAndPort(1)))
        End If
      Else
        ConnectNetwork(NetClient)
      End If
    Catch ex As InvalidOperationException
      MsgBox(String.Format(App.ICul, App.L("MainForm.Error.ArgumentError"), ex.Message), vbCritical)
      Return
    Catch ex As IndexOutOfRangeException
      MsgBox(String.Format(App.ICul, App.L("MainForm.Error.ArgumentError"), ex.Message), vbCritical)
      Return
    Catch ex As InvalidCastException
      MsgBox(String.Format(App.ICul, App.L("MainForm.Error.ArgumentError"), ex.Message), vbCritical)
      Return
    End Try

    lvLog.Focus()

    ' Only an explicit True starts the background update check.
    If Settings.UpdateCheck = TriState.True Then StartUpdateSearch()
  End Sub


  ''' <summary>
  ''' Answering No to the unsaved-log question cancels closing. With autosave on, its click handler
  ''' stops the timer and writes one last save before the connection is closed.
  ''' </summary>
  Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    If UnsavedData Then
      If MsgBox(App.L("MainForm.Warning.UnsavedLog"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
        e.Cancel = True
        Return
      End If
    End If

    If MenuFileAutoSave.Checked Then MenuFileAutoSave_Click(sender, e)

    DisconnectDevice()
  End Sub

  ''' <summary>
  ''' If the view was at the bottom, the last row is kept in view. Then the client width is split by
  ''' percentage, and the last visible column takes the remainder so rounding leaves no gap. Example
  ''' at 500 px without secondary data: 100, 200, 125 and 75 px. With secondary data: 100, 150, 75,
  ''' 50, 75 and 50 px.
  ''' </summary>
  Private Sub lvLog_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvLog.Resize
    If LogAutoScroll AndAlso lvLog.Items.Count > 0 Then lvLog.EnsureVisible(lvLog.Items.Count - 1)

    Dim ClientWidth As Integer = lvLog.ClientSize.Width
    lvLog.BeginUpdate()

    If App.Data Is Nothing OrElse Not App.Data.ContainsSecondary Then
      chDummy.Width = 0
      chIndex.Width = CInt(ClientWidth * 0.2)
      chTime.Width = CInt(ClientWidth * 0.4)
      chValue.Width = CInt(ClientWidth * 0.25)
      chUnit.Width = ClientWidth - (chIndex.Width + chTime.Width + chValue.Width)
      chSecValue.Width = 0
      chSecUnit.Width = 0
    Else
      chDummy.Width = 0
      chIndex.Width = CInt(ClientWidth * 0.2)
      chTime.Width = CInt(ClientWidth * 0.3)
      chValue.Width = CInt(ClientWidth * 0.15)
      chUnit.Width = CInt(ClientWidth * 0.1)
      chSecValue.Width = CInt(ClientWidth * 0.15)
      chSecUnit.Width = ClientWidth - (chIndex.Width + chTime.Width + chValue.Width + chUnit.Width + chSecValue.Width)
    End If

    lvLog.EndUpdate()
  End Sub

  ''' <summary>
  ''' Applies localized text to every menu, label and column. It runs from the constructor and on
  ''' each language change. App.Device must already be set, because the device menu text reads its
  ''' Model.
  ''' </summary>
  Private Sub SetText()
    If Not App.Connection Is Nothing Then
      Text = "TelviZa DMM Tool - " & App.L("MainForm.ConnectedWith") & App.Device.Model
    Else
      Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
    End If
    MenuFile.Text = App.L("MainForm.Menu.File")
    MenuFileNew.Text = App.L("MainForm.Menu.FileNew")
    MenuFileOpen.Text = App.L("MainForm.Menu.FileOpen")
    MenuFileSave.Text = App.L("MainForm.Menu.FileSave")
    MenuFileCopy.Text = App.L("MainForm.Menu.Copy")
    MenuFileCopyWithHeader.Text = App.L("MainForm.Menu.CopyWithHeader")
    MenuFileCopyAll.Text = App.L("MainForm.Menu.CopyAll")
    MenuFileCopySelection.Text = App.L("MainForm.Menu.CopySelection")
    MenuFileDisableStandby.Text = App.L("MainForm.Menu.FileDisableStandby")
    MenuFileAutoSave.Text = App.L("MainForm.Menu.FileAutoSave")
    MenuFileLanguage.Text = App.L("MainForm.Menu.FileLanguage")
    MenuFileSettings.Text = App.L("MainForm.Menu.FileSettings")
    MenuFileExit.Text = App.L("MainForm.Menu.FileExit")
    MenuConnection.Text = App.L("MainForm.Menu.Connection")
    MenuConnectionDevice.Text = String.Format(App.ICul, App.L("MainForm.Menu.ConnectionDevice"), App.Device.Model.Replace("_"c, " "c))
    MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionUsb")
    MenuConnectionConnectServer.Text = App.L("MainForm.Menu.ConnectionConnectServer")
    MenuConnectionStartStopServer.Text = App.L("MainForm.Menu.ConnectionServer")
    MenuConnectionCreateShortcut.Text = App.L("MainForm.Menu.ConnectionCreateShortcut")
    MenuAdvanced.Text = App.L("MainForm.Menu.Advanced")
    MenuAdvancedManual.Text = App.L("MainForm.Menu.AdvancedManual")
    MenuAdvancedAlert.Text = App.L("MainForm.Menu.AdvancedAlert")
    MenuAdvancedTrigger.Text = App.L("MainForm.Menu.AdvancedTrigger")
    MenuAdvancedMinMax.Text = App.L("MainForm.Menu.AdvancedRange")
    MenuAdvancedInterval.Text = App.L("MainForm.Menu.AdvancedInterval")
    MenuAdvancedTimeRegion.Text = App.L("MainForm.Menu.AdvancedRegion")
    MenuPause.Text = App.L("MainForm.Menu.Pause")
    MenuRemoteControl.Text = App.L("MainForm.Menu.RemoteControl")
    If Not App.Device Is Nothing Then App.Device.CreateRemoteControlMenu(MenuRemoteControl)
    MenuHelp.Text = App.L("MainForm.Menu.Help")
    MenuHelpHelp.Text = App.L("MainForm.Menu.HelpHelp")
    MenuHelpFeedback.Text = App.L("MainForm.Menu.HelpSendFeedback")
    MenuHelpPrivacy.Text = App.L("MainForm.Menu.HelpPrivacy")
    MenuHelpAbout.Text = App.L("MainForm.Menu.HelpAbout")
    MenuUpdate.Text = App.L("MainForm.Menu.UpdateAvailable")

    lblActualText.Text = App.L("MainForm.Info.Actual")
    lblMinText.Text = App.L("MainForm.Info.Min")
    lblMaxText.Text = App.L("MainForm.Info.Max")
    lblAvgText.Text = App.L("MainForm.Info.Avg")
    lblAvg1minText.Text = App.L("MainForm.Info.Avg1Min")

    UpdateWarnRegion(WarnState.NotConnected)
    btnTrigger.Text = App.L("MainForm.ManualTrigger")

    chIndex.Text = App.L("MainForm.Log.Index")
    chTime.Text = App.L("MainForm.Log.Time")
    chValue.Text = App.L("MainForm.Log.Value")
    chUnit.Text = App.L("MainForm.Log.Unit")
    chSecValue.Text = App.L("MainForm.Log.Value")
    chSecUnit.Text = App.L("MainForm.Log.Unit")

    Lcd.SetText()
    Chart.SetText()

    LogContextAutoScroll.Text = App.L("MainForm.Log.AutoScroll")
    LogContextClearSelection.Text = App.L("MainForm.Log.ClearSelection")
    LogContextSaveSelection.Text = App.L("MainForm.Log.SaveSelected")
    LogContextCopyAll.Text = App.L("MainForm.Log.CopyAll")
    LogContextCopySelection.Text = App.L("MainForm.Log.CopySelection")

    Wait.Text = App.L("MainForm.Connecting")
  End Sub

  ''' <summary>
  ''' In manual mode App.LastFrame holds the newest frame. The click stores it, adds its row and
  ''' chart point, and pushes an update to a running server.
  ''' </summary>
  Private Sub btnTrigger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTrigger.Click
    App.Data.AddEntry(App.LastFrame)
    UpdateListview(App.LastFrame)
    Chart.Update()

    If Not App.Server Is Nothing Then
      App.Server.SendUpdate()
    End If
  End Sub

  ''' <summary>
  ''' Negative indices mean the chart shows no detail region, so the selection is cleared and the
  ''' list scrolls to the end. Otherwise the selection covers the region, clamped to existing rows.
  ''' Scrolling to row 0 first and then to the region's end brings that end row in from below,
  ''' whatever the previous position was.
  ''' </summary>
  Private Sub Chart_DetailsViewChanged(ByVal sender As Object, ByVal e As DetailsViewChangedEventArgs) Handles Chart.DetailsViewChanged
    If e.StartIndex < 0 OrElse e.EndIndex < 0 Then
      lvLog.SelectedIndices.Clear()
      If lvLog.Items.Count > 0 Then lvLog.EnsureVisible(lvLog.Items.Count - 1)
    Else
      lvLog.BeginUpdate()
      lvLog.SelectedIndices.Clear()

      For I As Integer = Math.Max(0, e.StartIndex) To Math.Min(e.EndIndex, lvLog.Items.Count - 1)
        lvLog.SelectedIndices.Add(I)
      Next

      lvLog.EnsureVisible(0)
      lvLog.EnsureVisible(Math.Min(e.EndIndex, lvLog.Items.Count - 1))
      lvLog.EndUpdate()
    End If
  End Sub

  ''' <summary>
  ''' Each tick writes the whole store to the same file, replacing the earlier save.
  ''' </summary>
  Private Sub AutoSaveTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoSaveTimer.Tick
    If Not App.Data Is Nothing Then App.Data.SaveAsXml(AutoSaveFile)
  End Sub

#Region "Connection events"
  ''' <summary>
  ''' A new connection clears LowBattShown so a low battery is reported again, and it re-enables the
  ''' manual trigger button if that button is shown.
  ''' </summary>
  Private Sub Connection_Connected(ByVal sender As Object, ByVal e As System.EventArgs)
    LowBattShown = False
    UpdateWarnRegion(WarnState.NoWarn)
    If btnTrigger.Visible Then btnTrigger.Enabled = True

    Text = "TelviZa DMM Tool - " & App.L("MainForm.ConnectedWith") & " " & App.Connection.DeviceName
  End Sub

  ''' <summary>
  ''' Per-frame path. The first frame after the wait control re-enables the menus. A change of unit
  ''' resets the store and drops the frame. Labels, LCD and the battery warning update even while
  ''' paused. Unless paused, the frame then goes through the alert, manual mode, time window,
  ''' interval, start trigger and range stages in that order. Each stage that rejects it still
  ''' stores it in App.LastFrame, so triggers compare consecutive frames.
  ''' </summary>
  Private Sub Connection_DataRecieved(ByVal sender As Object, ByVal e As TelviZa.Connection.DataRecievedEventArgs)
    If Wait.Visible Then
      For Each mi As MenuItem In MainMenu.MenuItems
        mi.Enabled = True
      Next
      Wait.Hide()
    End If

    UnsavedData = True
    Dim StartTS As Date, EndTS As Date, TSNow As Date
    Dim TimeOfDayNow As Date
    ' Set when the time window or the interval lets the frame through, so their warning text stays
    ' instead of being replaced by NoWarn at the end.
    Dim ShowingTrigger As Boolean = False
    CheckLCD(e.Data.GetType.FullName)
    If Not CheckFrameUnit(e.Data.Primary.Unit) Then Return

    UpdateLabels(e.Data)
    Lcd.Data = e.Data
    If e.Data.Batt AndAlso LowBattShown = False Then
      LowBattShown = True
      Helper.ShowExclaimation(String.Format(App.SCul, App.L("MainForm.Warning.BattEmpty"), Date.Now))
    End If

    If Not Pause Then
      ' The alert needs a previous frame to compare with, so it cannot fire while App.LastFrame is
      ' Nothing.
      If Not App.LastFrame Is Nothing AndAlso Not AlertTrigger Is Nothing AndAlso AlertTrigger.Check(App.LastFrame.Primary.UnitValue, e.Data.Primary.UnitValue) Then ShowAlert(e.Data)
      If ManualTrigger Then
        App.LastFrame = e.Data
        btnTrigger.Enabled = True
      Else
        ' The window may cross midnight. Example, 22:00 to 06:00: at 23:00 the end moves to
        ' 23:59:59.999, giving 22:00–23:59, which contains it. At 03:00 the start moves to 0:00,
        ' giving 0:00–06:00, which contains it. At 12:00 the window is 22:00–23:59 and the frame
        ' is skipped.
        If StartTime <> Nothing OrElse EndTime <> Nothing Then
          TSNow = Date.Now
          ' The current time is rebuilt on year 1 with whole seconds, so only the time of day
          ' takes part in the comparisons.
          TimeOfDayNow = New DateTime(1, 1, 1, TSNow.Hour, TSNow.Minute, TSNow.Second)
          StartTS = StartTime
          EndTS = EndTime
          If EndTime < StartTime Then
            If TimeOfDayNow > EndTime Then
              EndTS = New DateTime(1, 1, 1, 23, 59, 59, 999)
            ElseIf TimeOfDayNow < StartTime Then
              StartTS = New DateTime(1, 1, 1, 0, 0, 0, 0)
            End If
          End If
          If TimeOfDayNow < StartTS OrElse TimeOfDayNow > EndTS Then
            App.LastFrame = e.Data
            UpdateWarnRegion(WarnState.TriggerTimeRange)
            Return
          Else
            ShowingTrigger = True
          End If
        End If
        ' A frame is recorded only when the last stored entry is at least IntervalTrigger old.
        ' Example with 10 s and the last entry at 12:00:00: a frame at 12:00:07 is skipped, and
        ' one at 12:00:10 is recorded. With an empty store the frame passes.
        If IntervalTrigger <> TimeSpan.Zero AndAlso App.Data.Count > 0 Then
          UpdateWarnRegion(WarnState.TriggerIntervall)
          If App.Data(App.Data.Count - 1).DateTime.Add(IntervalTrigger) <= DateTime.Now Then
            ShowingTrigger = True
          Else
            App.LastFrame = e.Data
            Return
          End If
        End If
        ' The start trigger fires once. When it matches the previous and current frame it is set
        ' to Nothing and recording continues from this frame on; until then frames are skipped
        ' with the waiting message.
        If Not StartTrigger Is Nothing Then
          If Not App.LastFrame Is Nothing AndAlso StartTrigger.Check(App.LastFrame.Primary.UnitValue, e.Data.Primary.UnitValue) Then
            StartTrigger = Nothing
          Else
            App.LastFrame = e.Data
            UpdateWarnRegion(WarnState.TriggerAuto)
            Return
          End If
        End If

        ' The range applies only when Min < Max; otherwise everything is recorded. Normal mode
        ' keeps values inside the range, bounds included: with 1 and 5, a 6 is skipped and a 5
        ' recorded. Inverted mode skips values strictly inside: a 3 is skipped while 1 and 5 are
        ' recorded.
        If InvertMinMax Then
          If MinValue < MaxValue AndAlso e.Data.Primary.UnitValue < MaxValue AndAlso e.Data.Primary.UnitValue > MinValue Then
            App.LastFrame = e.Data
            UpdateWarnRegion(WarnState.TriggerRange)
            Return
          End If
        Else
          If MinValue < MaxValue Then
            If e.Data.Primary.UnitValue > MaxValue OrElse e.Data.Primary.UnitValue < MinValue Then
              App.LastFrame = e.Data
              UpdateWarnRegion(WarnState.TriggerRange)
              Return
            End If
          End If
        End If

        ' The frame passed every stage. It becomes the last frame, is stored, listed and charted,
        ' and a running server is told about the new entry.
        App.LastFrame = e.Data
        App.Data.AddEntry(e.Data)
        UpdateListview(e.Data)
        Chart.Update()
        If Not ShowingTrigger Then UpdateWarnRegion(WarnState.NoWarn)
        If Not App.Server Is Nothing Then App.Server.SendUpdate()
      End If
    End If
  End Sub

  ''' <summary>
  ''' A full store read from the device replaces App.Data. App.LastUnit is taken from its last
  ''' entry, so the next live frame in that unit keeps the data. The chart is forced to redraw and
  ''' the list is rebuilt.
  ''' </summary>
  Private Sub Connection_StoreRecieved(ByVal sender As Object, ByVal e As TelviZa.Connection.StoreRecievedEventArgs)
    UnsavedData = True

    App.Data = e.Data
    App.LastUnit = e.Data.Item(e.Data.Count - 1).Unit
    Chart.ForceRedraw = True
    Chart.Update()

    ResetListview()
  End Sub

  ''' <summary>
  ''' e.Missing is the number of lost packets shown in the message.
  ''' </summary>
  Private Sub Connection_PacketLost(ByVal sender As Object, ByVal e As TelviZa.Connection.PacketLostEventArgs)
    Helper.ShowExclaimation(String.Format(App.ICul, App.L("MainForm.PacketLoss"), e.Missing))
  End Sub

  ''' <summary>
  ''' Resets the UI after a connection ends. DisconnectDevice also calls it after clearing
  ''' App.Connection, and then only the UI part runs. A running server is stopped through its menu
  ''' handler, which disposes it when App.Server is set.
  ''' </summary>
  Private Sub Connection_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs)
    If Wait.Visible Then
      For Each mi As MenuItem In MainMenu.MenuItems
        mi.Enabled = True
      Next
      Wait.Hide()
    End If

    Lcd.Data = Nothing

    lblActual.Text = "-.---"
    UpdateWarnRegion(WarnState.NotConnected)
    If Not App.Server Is Nothing Then MenuConnectionStartStopServer_Click(sender, e)
    If Not App.Connection Is Nothing Then
      ' Disposed or null errors from an already closed connection are ignored and any other error
      ' is rethrown; Finally clears App.Connection either way.
      Try
        If App.Connection.IsConnected Then App.Connection.Disconnect()
        App.Connection.Dispose()
      Catch ex As ObjectDisposedException
      Catch ex As NullReferenceException
      Catch
        Throw
      Finally
        App.Connection = Nothing
      End Try
    End If

    If btnTrigger.Visible Then btnTrigger.Enabled = False
    MenuRemoteControl.MenuItems.Clear()
    MenuRemoteControl.Visible = False

    Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
  End Sub

  ''' <summary>
  ''' Suppressed while ResetListview rebuilds the list. Otherwise the current value is blanked and a
  ''' message fitting the connection type is shown.
  ''' </summary>
  Private Sub Connection_NoDataReceived(ByVal sender As Object, ByVal e As System.EventArgs)
    If HideNoData Then Return

    lblActual.Text = "-.---"
    If TypeOf App.Connection Is TelviZa.Connection.Network Then
      UpdateWarnRegion(WarnState.NoDataNetwork)
    Else
      UpdateWarnRegion(WarnState.NoData)
    End If

    lblWarning1.Visible = True
    lblWarning2.Visible = True
  End Sub

  ''' <summary>
  ''' LastPercent is Static, so it lasts across calls. The warning only refreshes when the whole
  ''' percent changes: 12.3 and 12.4 both round to 12 and cause one update.
  ''' </summary>
  Private Sub Connection_ProgressChanged(ByVal Sender As Object, ByVal e As Network.ProgressEventArgs)
    Static LastPercent As Integer
    Dim Percent As Integer = CInt(e.Percent)
    If LastPercent <> Percent Then
      UpdateWarnRegion(WarnState.Connecting, Percent)
      LastPercent = Percent
      If Wait.Visible Then Wait.Update()
    End If
  End Sub
#End Region

#Region "Menu file events"
  ''' <summary>
  ''' Save and Copy need at least one row.
  ''' </summary>
  Private Sub MenuFile_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFile.Popup
    MenuFileSave.Enabled = lvLog.Items.Count > 0
    MenuFileCopy.Enabled = lvLog.Items.Count > 0
  End Sub

  ''' <summary>
  ''' With autosave on, the first call stops the timer and saves the current file, and the second
  ''' starts a fresh timer on a new file, so the cleared log does not overwrite the old autosave.
  ''' Then store, labels, chart and list are reset. LastFrame is cleared so triggers start without a
  ''' previous frame.
  ''' </summary>
  Private Sub MenuFileNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileNew.Click
    If MenuFileAutoSave.Checked Then
      MenuFileAutoSave_Click(sender, e)
      MenuFileAutoSave_Click(sender, e)
    End If

    UnsavedData = False
    HadSecondary = False
    App.Data.Clear()
    lblActual.Text = "-.---"
    lblMin.Text = "-.---"
    lblMax.Text = "-.---"
    lblAvg.Text = "-.---"
    lblAvg1min.Text = "-.---"
    Chart.Update()
    lvLog.Items.Clear()
    lvLog_Resize(sender, e)
    App.LastFrame = Nothing
  End Sub

  ''' <summary>
  ''' A live connection is closed before loading so incoming frames do not mix with the file.
  ''' FilterIndex 1 reads XML and 2 reads the other supported format, the order OpenFilter leaves.
  ''' </summary>
  Private Sub MenuFileOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileOpen.Click
    Using Diag As New OpenFileDialog
      Diag.Filter = OpenFilter()
      Diag.FilterIndex = 1
      If Diag.ShowDialog = DialogResult.OK Then
        If Not App.Connection Is Nothing Then MenuConnectionDisConnect_Click(sender, e)
        UpdateWarnRegion(WarnState.Loading)
        Select Case Diag.FilterIndex
          Case 1
            App.Data.LoadFromXml(Diag.FileName)
          Case 2
            App.Data.LoadFromP4075(Diag.FileName)
        End Select
        Chart.Update()
        UpdateLabels()
        ResetListview()
      End If
    End Using
  End Sub

  ''' <summary>
  ''' FilterIndex 1, 2 and 3 map to XML, CSV and text, matching the pairs SaveFilter keeps.
  ''' UnsavedData is cleared only after a save succeeds; any error is shown and leaves it set.
  ''' </summary>
  Private Sub MenuFileSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileSave.Click
    Using Diag As New SaveFileDialog
      Diag.Filter = SaveFilter()
      Try
        Diag.FilterIndex = 1
        If Diag.ShowDialog = DialogResult.OK Then
          Select Case Diag.FilterIndex
            Case 1
              App.Data.SaveAsXml(Diag.FileName)
            Case 2
              App.Data.SaveAsCsv(Diag.FileName)
            Case 3
              App.Data.SaveAsTxt(Diag.FileName)
            Case Else
              Throw New App.DeveloperOutOfCoffeeException("Whoops! Unsupported file type selected!")

          End Select
          UnsavedData = False
        End If
      Catch ex As Exception
        MsgBox(String.Format(App.L("MainForm.Error.SaveFile"), ex.Message), MsgBoxStyle.Critical)
      End Try
    End Using
  End Sub

  Private Sub MenuFileCopy_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileCopy.Popup
    MenuFileCopySelection.Enabled = lvLog.SelectedItems.Count > 0
  End Sub

  Private Sub MenuFileCopyWithHeader_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileCopyWithHeader.Click
    MenuFileCopyWithHeader.Checked = Not MenuFileCopyWithHeader.Checked
  End Sub

  Private Sub MenuFileCopyAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileCopyAll.Click
    CopyToClipboard(False)
  End Sub

  Private Sub MenuFileCopySelection_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileCopySelection.Click
    CopyToClipboard(True)
  End Sub

  ''' <summary>
  ''' ApplyStandbySetting reads the new check state, so it must run after the toggle.
  ''' </summary>
  Private Sub MenuFileDisableStandby_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileDisableStandby.Click
    MenuFileDisableStandby.Checked = Not MenuFileDisableStandby.Checked
    ApplyStandbySetting()
  End Sub

  ''' <summary>
  ''' When autosave is on, the timer is stopped, one last save is written and the timer disposed.
  ''' When it is off, a new timestamped file name is made in Settings.AutoSavePath and a new timer
  ''' started. Assigning a new instance to the WithEvents field moves the Handles clause to it. The
  ''' check mark flips last, so the test at the top reads the state from before the click.
  ''' </summary>
  Private Sub MenuFileAutoSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileAutoSave.Click
    If MenuFileAutoSave.Checked Then
      AutoSaveTimer.Enabled = False
      AutoSaveTimer_Tick(sender, e)
      AutoSaveTimer.Dispose()
    Else
      AutoSaveFile = IO.Path.Combine(Settings.AutoSavePath, "DMMTool_" & Date.Now.ToString("yyyy_MM_dd_HH_mm_ss") & ".xml")
      AutoSaveTimer = New Timer
      ' A Windows Forms timer takes its interval in milliseconds, so the setting must be given in
      ' milliseconds.
      AutoSaveTimer.Interval = Settings.AutoSaveInterval
      AutoSaveTimer.Enabled = True
    End If
    MenuFileAutoSave.Checked = Not MenuFileAutoSave.Checked
  End Sub

  Private Sub MenuFileLanguage_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileLanguage.Popup
    Dim LanguageItem As MenuItem

    ' Old items are unhooked and disposed before rebuilding, so repeated popups do not stack
    ' handlers. Dispose takes an item out of MenuItems, so the loop runs over a copy.
    For Each Current As MenuItem In MenuFileLanguage.MenuItems.Cast(Of MenuItem).ToArray
      If Current Is Nothing Then Continue For
      RemoveHandler Current.Click, AddressOf MenuFileLanguageItem_Click
      Current.Dispose()
    Next
    MenuFileLanguage.MenuItems.Clear()

    For Each Item As String In App.L.Languages
      ' An empty language entry stands for the default language and is listed as "en".
      If Item = "" Then Item = "en"
      LanguageItem = New MenuItem
      LanguageItem.Text = Item & " (" & System.Globalization.CultureInfo.GetCultureInfo(Item).DisplayName & ")"
      If App.L.Language = Item Then LanguageItem.Checked = True
      AddHandler LanguageItem.Click, AddressOf MenuFileLanguageItem_Click
      MenuFileLanguage.MenuItems.Add(LanguageItem)
    Next
  End Sub

  ''' <summary>
  ''' The language code is the first two characters of the item text, for example "en (English)"
  ''' gives "en", so only two-letter codes work. SetText then applies the new language.
  ''' </summary>
  Private Sub MenuFileLanguageItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim NewLang As String
    NewLang = DirectCast(sender, MenuItem).Text.Substring(0, 2)
    App.L.Language = NewLang
    SetText()
  End Sub

  Private Sub MenuFileSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileSettings.Click
    Using Diag As New AppSettingsDialog
      Diag.ShowDialog()
    End Using
  End Sub

  ''' <summary>
  ''' Application.Exit still raises FormClosing, so the unsaved-data question and the disconnect
  ''' still run.
  ''' </summary>
  Private Sub MenuFileExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuFileExit.Click
    System.Windows.Forms.Application.Exit()
  End Sub
#End Region


#Region "Menu connection events"
  ''' <summary>
  ''' The device can only be changed while disconnected, and the connect item is disabled while
  ''' connected and serving. For serial-capable devices a placeholder child makes it a submenu so
  ''' its Popup lists ports. Once connected the children are removed so the item acts as a plain
  ''' Disconnect click. The server item needs a local, non-network connection.
  ''' </summary>
  Private Sub MenuConnection_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnection.Popup
    Dim Connected As Boolean, Server As Boolean

    Connected = Not App.Connection Is Nothing
    Server = Not App.Server Is Nothing
    MenuConnectionDevice.Enabled = Not Connected
    MenuConnectionDevice.Text = String.Format(App.ICul, App.L("MainForm.Menu.ConnectionDevice"), App.Device.Model.Replace("_"c, " "c))

    If Connected Then
      MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionDisconnect")
    Else
      MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionConnect")
    End If
    MenuConnectionDisConnect.Enabled = Not Connected OrElse Not Server
    If (App.Device.Connection And Devices.ConnectionType.Serial) <> 0 Then
      MenuConnectionDisConnect.MenuItems.Clear()
      MenuConnectionDisConnect.MenuItems.Add("dummy")
    Else
      MenuConnectionDisConnect.MenuItems.Clear()
    End If
    If Not App.Connection Is Nothing Then MenuConnectionDisConnect.MenuItems.Clear()

    MenuConnectionConnectServer.Enabled = Not Connected
    If Server Then
      MenuConnectionStartStopServer.Text = String.Format(App.SCul, App.L("MainForm.Menu.ConnectionCloseServer"), App.Server.ClientCount)
    Else
      MenuConnectionStartStopServer.Text = App.L("MainForm.Menu.ConnectionServer")
    End If
    MenuConnectionStartStopServer.Enabled = Connected AndAlso Not TypeOf App.Connection Is TelviZa.Connection.Network
  End Sub

  ''' <summary>
  ''' DeviceDialog starts from the current device; on OK the LCD is swapped to match the new one.
  ''' </summary>
  Private Sub MenuConnectionDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnectionDevice.Click
    Using Diag As New DeviceDialog
      Diag.Device = App.Device
      If Diag.ShowDialog() = DialogResult.OK Then
        App.Device = Diag.Device
        CheckLCD(Diag.Device.GetType.FullName)
      End If
    End Using
  End Sub

  ''' <summary>
  ''' Lists USB and LAN entries when the device supports them, then every COM port, dropping an
  ''' empty " ()" description. With none found, a disabled "not found" entry is shown. When
  ''' connected, or for a device without serial support, the submenu is emptied.
  ''' </summary>
  Private Sub MenuConnectionDisConnect_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnectionDisConnect.Popup
    If (App.Device.Connection And Devices.ConnectionType.Serial) <> 0 AndAlso App.Connection Is Nothing Then
      MenuConnectionDisConnect.MenuItems.Clear()
      If (App.Device.Connection And Devices.ConnectionType.UsbHid) <> 0 Then
        MenuConnectionDisConnect.MenuItems.Add(New MenuItem("USB", AddressOf MenuConnectionConnectItem_Click))
      End If
      If (App.Device.Connection And Devices.ConnectionType.UdpNetwork) <> 0 Then
        MenuConnectionDisConnect.MenuItems.Add(New MenuItem("LAN…", AddressOf MenuConnectionConnectItem_Click))
      End If
      For Each CurPort As String In Connection.Serial.ComPorts
        If CurPort.EndsWith(" ()", StringComparison.Ordinal) Then CurPort = CurPort.Substring(0, CurPort.Length - 3)
        MenuConnectionDisConnect.MenuItems.Add(New MenuItem(CurPort, AddressOf MenuConnectionConnectItem_Click))
      Next

      If MenuConnectionDisConnect.MenuItems.Count = 0 Then
        Dim NoComport As New MenuItem
        NoComport.Text = App.L("MainForm.Menu.ConnectionRs232NotFound")
        NoComport.Enabled = False
        MenuConnectionDisConnect.MenuItems.Add(NoComport)
      End If
    Else
      MenuConnectionDisConnect.MenuItems.Clear()
    End If
  End Sub

  ''' <summary>
  ''' For BLE the menus are disabled and the wait control shown until the first frame or a
  ''' disconnect re-enables them. Autosave is restarted on a new file, as in MenuFileNew_Click. The
  ''' clicked text selects the connection, with a port description in parentheses cut off: "COM3
  ''' (USB Serial)" becomes "COM3", and the device's serial settings follow after a comma.
  ''' </summary>
  Private Sub MenuConnectionConnectItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim ConStr As String

    If App.Device.Connection = Devices.ConnectionType.BLE Then
      For Each c As MenuItem In MainMenu.MenuItems
        c.Enabled = False
      Next
      Wait.Show()
    End If

    If MenuFileAutoSave.Checked Then
      MenuFileAutoSave_Click(sender, e)
      MenuFileAutoSave_Click(sender, e)
    End If

    ConStr = DirectCast(sender, MenuItem).Text
    If ConStr.Contains("(") Then ConStr = ConStr.Substring(0, ConStr.IndexOf(" (", StringComparison.Ordinal))
    If ConStr = "USB" Then
      ConnectDevice("")
    ElseIf ConStr = "LAN…" Then
      Using nd As New NetworkDialog
        nd.Settings = App.Device.LanSettings
        If nd.ShowDialog() = DialogResult.OK Then ConnectDevice(nd.Settings)
      End Using
    Else
      ConnectDevice(ConStr & "," & App.Device.ComSettings)
    End If
  End Sub

  ''' <summary>
  ''' Serial and UDP connections are chosen from the submenu built in
  ''' MenuConnectionDisConnect_Popup, so their case does nothing here. USB and the simulator connect
  ''' directly with an empty string.
  ''' </summary>
  Private Sub MenuConnectionDisConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnectionDisConnect.Click
    Dim Connected As Boolean = Not App.Connection Is Nothing

    If Connected Then
      DisconnectDevice()
      MenuRemoteControl.Visible = False
    Else
      Select Case App.Device.Connection
        Case Devices.ConnectionType.UsbHid ' USB
          ConnectDevice("")

        Case Devices.ConnectionType.Serial, Devices.ConnectionType.UdpNetwork

        Case Devices.ConnectionType.Simulator
          ConnectDevice("")

      End Select
    End If
  End Sub

  ''' <summary>
  ''' The connecting state is shown before connecting to "address:port".
  ''' </summary>
  Private Sub MenuConnectionConnectServer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnectionConnectServer.Click
    Using Diag As New ConnectServerDialog
      If Diag.ShowDialog() = DialogResult.OK Then
        UpdateWarnRegion(WarnState.BeginConnect)
        ConnectNetwork(Diag.IFaceIP & ":" & Diag.Port.ToString(App.ICul))
      End If
    End Using
  End Sub

  ''' <summary>
  ''' Starts or stops the server. Errors while starting are shown, and the trigger warning follows
  ''' either way. Errors while disposing are ignored and App.Server is cleared anyway.
  ''' </summary>
  Private Sub MenuConnectionStartStopServer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnectionStartStopServer.Click
    If App.Server Is Nothing Then
      Try
        Using Diag As New StartServerDialog
          If Diag.ShowDialog() = DialogResult.OK Then
            App.Server = New TelviZa.Network.Server(Diag.IFaceIP, Diag.Port)
          End If
        End Using
      Catch ex As Exception
        MsgBox(App.L("MainForm.Menu.ConnectionServerError") & vbNewLine & ex.Message, MsgBoxStyle.Critical)
      End Try
      CheckServerWithTrigger()
    Else
      Try
        App.Server.Dispose()
      Catch
      End Try
      App.Server = Nothing
    End If
  End Sub

  Private Sub MenuConnectionCreateShortcut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnectionCreateShortcut.Click
    Using Diag As New ShortcutDialog
      Diag.ShowDialog()
    End Using
  End Sub
#End Region

#Region "Menu advanced events"
  ''' <summary>
  ''' The check marks are derived from the filter fields each time the menu opens, so they match
  ''' what Connection_DataRecieved uses.
  ''' </summary>
  Private Sub MenuAdvanced_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuAdvanced.Popup
    MenuAdvancedAlert.Checked = Not AlertTrigger Is Nothing
    MenuAdvancedManual.Checked = ManualTrigger
    MenuAdvancedTrigger.Checked = Not StartTrigger Is Nothing
    MenuAdvancedMinMax.Checked = MinValue <> MaxValue
    MenuAdvancedInterval.Checked = IntervalTrigger <> TimeSpan.Zero
    MenuAdvancedTimeRegion.Checked = StartTime <> Nothing OrElse EndTime <> Nothing
  End Sub

  ''' <summary>
  ''' Every Advanced item follows the same pattern: clicking a checked item turns it off, and
  ''' clicking an unchecked one opens its dialog seeded with the current value.
  ''' </summary>
  Private Sub MenuAdvancedAlert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuAdvancedAlert.Click
    If MenuAdvancedAlert.Checked Then
      AlertTrigger = Nothing
    Else
      Using Diag As New AlertDialog
        Diag.Trigger = AlertTrigger
        If Diag.ShowDialog() = DialogResult.OK Then AlertTrigger = Diag.Trigger
      End Using
    End If
  End Sub

  ''' <summary>
  ''' The button stays disabled until the next frame arrives in manual mode; NoWarn shows or hides
  ''' it according to the new mode.
  ''' </summary>
  Private Sub MenuAdvancedManual_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuAdvancedManual.Click
    ManualTrigger = Not ManualTrigger
    btnTrigger.Enabled = False
    UpdateWarnRegion(WarnState.NoWarn)
    CheckServerWithTrigger()
  End Sub

  Private Sub MenuAdvancedTrigger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuAdvancedTrigger.Click
    If MenuAdvancedTrigger.Checked Then
      StartTrigger = Nothing
    Else
      Using Diag As New TriggerDialog
        Diag.Trigger = StartTrigger
        If Diag.ShowDialog() = DialogResult.OK Then
          StartTrigger = Diag.Trigger
          ' Clearing the last frame makes the first frame after arming only a reference, so the
          ' trigger cannot fire against an older value.
          App.LastFrame = Nothing
        End If
      End Using
      CheckServerWithTrigger()
    End If
  End Sub

  Private Sub MenuAdvancedMinMax_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuAdvancedMinMax.Click
    If MenuAdvancedMinMax.Checked Then
      MinValue = 0
      MaxValue = 0
    Else
      Using Diag As New RangeDialog
        Diag.MinValue = MinValue
        Diag.MaxValue = MaxValue
        Diag.Invert = InvertMinMax
        If Diag.ShowDialog() = DialogResult.OK Then
          MinValue = Diag.MinValue
          MaxValue = Diag.MaxValue
          InvertMinMax = Diag.Invert
          CheckServerWithTrigger()
        End If
      End Using
    End If
  End Sub

  Private Sub MenuAdvancedInterval_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuAdvancedInterval.Click
    If MenuAdvancedInterval.Checked Then
      IntervalTrigger = TimeSpan.Zero
    Else
      Using Diag As New IntervalDialog
        Diag.Interval = IntervalTrigger
        If Diag.ShowDialog() = DialogResult.OK Then
          IntervalTrigger = Diag.Interval
        End If
      End Using
      ' Warns if a server is running while any trigger is active.
      CheckServerWithTrigger()
    End If
  End Sub

  Private Sub MenuAdvancedTimeRegion_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuAdvancedTimeRegion.Click
    If MenuAdvancedTimeRegion.Checked Then
      StartTime = Nothing
      EndTime = Nothing
    Else
      Using Diag As New TimeRegionDialog
        Diag.StartTime = StartTime
        Diag.EndTime = EndTime
        If Diag.ShowDialog() = DialogResult.OK Then
          StartTime = Diag.StartTime
          EndTime = Diag.EndTime
        End If
      End Using
      CheckServerWithTrigger()
    End If
  End Sub

#End Region

  ''' <summary>
  ''' Toggled by this menu and by the pause key from Settings.
  ''' </summary>
  Private Sub MenuPause_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuPause.Click
    Pause = Not Pause
    If Pause Then
      UpdateWarnRegion(WarnState.Paused)
    Else
      UpdateWarnRegion(WarnState.NoWarn)
    End If
  End Sub

#Region "Menu help events"
  Private Sub MenuHelpHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuHelpHelp.Click
    ' Shown without a modal loop, so the main window stays usable.
    Dim H As New HelpForm
    H.Show()
  End Sub

  Private Sub MenuHelpFeedback_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuHelpFeedback.Click
    Using Diag As New FeedbackDialog
      Diag.ShowDialog()
    End Using
  End Sub

  Private Sub MenuHelpPrivacy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuHelpPrivacy.Click
    Using Diag As New PrivacyForm
      Diag.ShowDialog()
    End Using
  End Sub

  Private Sub MenuHelpAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuHelpAbout.Click
    Using Diag As New AboutForm
      Diag.ShowDialog()
    End Using
  End Sub
#End Region

  Private Sub MenuUpdate_Click(sender As Object, e As EventArgs) Handles MenuUpdate.Click
    ' The link is taken from the language resources and opened by the shell.
    Process.Start(App.L("Links.DMMTool"))
  End Sub


#Region "Log context menu events"

  ''' <summary>
  ''' The check mark reflects whether the list is scrolled to the bottom at this moment.
  ''' </summary>
  Private Sub LogContext_Popup(sender As Object, e As EventArgs) Handles LogContext.Popup
    LogContextAutoScroll.Checked = AutoScrollEnabled()
    LogContextClearSelection.Enabled = lvLog.SelectedIndices.Count > 0
    LogContextSaveSelection.Enabled = lvLog.SelectedIndices.Count > 0
  End Sub

  ''' <summary>
  ''' Auto-scroll follows the scroll position, so this item just scrolls to the last row, and the
  ''' next measurement finds the view at the bottom.
  ''' </summary>
  Private Sub LogContextAutoScroll_Click(sender As Object, e As EventArgs) Handles LogContextAutoScroll.Click
    If lvLog.Items.Count > 0 Then lvLog.EnsureVisible(lvLog.Items.Count - 1)
  End Sub

  Private Sub LogContextClearSelection_Click(sender As Object, e As EventArgs) Handles LogContextClearSelection.Click
    lvLog.SelectedIndices.Clear()
  End Sub

  ''' <summary>
  ''' Saves the range from the first to the last selected row, unselected rows in between included.
  ''' List rows and store entries share indices, since both grow in the same order.
  ''' </summary>
  Private Sub LogContextSaveSelection_Click(sender As Object, e As EventArgs) Handles LogContextSaveSelection.Click
    Dim Selection As DataStore = App.Data.GetRegionData(lvLog.SelectedIndices(0), lvLog.SelectedIndices(lvLog.SelectedIndices.Count - 1))

    Try
      Using Diag As New SaveFileDialog
        Diag.Filter = SaveFilter()
        Diag.FilterIndex = 1
        If Diag.ShowDialog() = DialogResult.OK Then
          Select Case Diag.FilterIndex
            Case 1
              Selection.SaveAsXml(Diag.FileName)
            Case 2
              Selection.SaveAsCsv(Diag.FileName)
            Case 3
              Selection.SaveAsTxt(Diag.FileName)
            Case Else
              Throw New App.DeveloperOutOfCoffeeException("Whoops! Unsupported file type selected!")

          End Select
        End If
      End Using
    Catch ex As Exception
      MsgBox(String.Format(App.L("MainForm.Error.SaveFile"), ex.Message), MsgBoxStyle.Critical)
    End Try
  End Sub

  Private Sub LogContextCopyAll_Click(sender As Object, e As EventArgs) Handles LogContextCopyAll.Click
    CopyToClipboard(False)
  End Sub

  Private Sub LogContextCopySelection_Click(sender As Object, e As EventArgs) Handles LogContextCopySelection.Click
    CopyToClipboard(True)
  End Sub
#End Region

  Private Sub PreloadComPorts()
    Dim Ports As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Connection.Serial.ComPorts
  End Sub

  ''' <summary>
  ''' Any active trigger or filter counts, including manual mode.
  ''' </summary>
  Private Sub CheckServerWithTrigger()
    If Not App.Server Is Nothing AndAlso (ManualTrigger OrElse StartTrigger IsNot Nothing OrElse MinValue <> MaxValue OrElse IntervalTrigger <> TimeSpan.Zero OrElse StartTime <> Nothing OrElse EndTime <> Nothing) Then
      Helper.ShowExclaimation(App.L("MainForm.Warning.ServerWithTrigger"))
    End If
  End Sub

  ''' <summary>
  ''' The alert fires once, because it is cleared before the message shows.
  ''' </summary>
  Private Sub ShowAlert(ByVal Frame As Devices.Device)
    AlertTrigger = Nothing
    Helper.ShowExclaimation(String.Format(App.SCul, App.L("MainForm.Alert.AlertReached"), Date.Now, Frame.Primary.UnitValue, Frame.Primary.Unit))
  End Sub

  ''' <summary>
  ''' An empty string means USB HID if the device supports it, otherwise the simulator. A "UDP"
  ''' prefix means UdpNet. Otherwise BLE is tested before serial, so a device with both flags uses
  ''' BLE. Handlers are attached before Connect so early events arrive. Each known failure shows a
  ''' message and calls DisconnectDevice to clean up; any other error is cleaned up the same way and
  ''' rethrown.
  ''' </summary>
  Private Sub ConnectDevice(ByVal ConnectionString As String)
    Dim Item As MenuItem
    Try
      If String.IsNullOrEmpty(ConnectionString) Then
        If (App.Device.Connection And Devices.ConnectionType.UsbHid) <> 0 Then
          App.Connection = New TelviZa.Connection.UsbHid(Me)
        Else
          App.Connection = New TelviZa.Connection.Simulator(Me)
        End If
      ElseIf ConnectionString.StartsWith("UDP") Then
        App.Connection = New TelviZa.Connection.UdpNet(Me)
      ElseIf (App.Device.Connection And Devices.ConnectionType.BLE) = Devices.ConnectionType.BLE Then
        App.Connection = New TelviZa.Connection.BLE(Me)
        For Each Item In MainMenu.MenuItems
          Item.Enabled = False
        Next
        Wait.Show()
      ElseIf (App.Device.Connection And Devices.ConnectionType.Serial) = Devices.ConnectionType.Serial Then
        App.Connection = New TelviZa.Connection.Serial(Me)
      End If
      ' Reached when the device flags match none of the branches; the general handler below cleans
      ' up and rethrows it.
      If App.Connection Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("Dafuq?! Unknown connection type!")

      AddHandler App.Connection.Connected, AddressOf Connection_Connected
      AddHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
      AddHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
      AddHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
      AddHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
      AddHandler App.Connection.StoreRecieved, AddressOf Connection_StoreRecieved
      App.Connection.Connect(ConnectionString)
      App.Device.CreateRemoteControlMenu(MenuRemoteControl)
      MenuRemoteControl.Visible = MenuRemoteControl.MenuItems.Count > 0
      ' Standby blocking is applied only once Connect has returned.
      ApplyStandbySetting()
    Catch ex As Connection.DeviceNotFoundException
      If ex.FoundAny Then
        MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), App.Device.Model), MsgBoxStyle.Critical)
      Else
        MsgBox(App.L("MainForm.Error.NoUsbDevice"), MsgBoxStyle.Critical)
      End If
      DisconnectDevice()
    Catch ex As Core.USBHID.HidException
      MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), App.Device.Model), MsgBoxStyle.Critical)
      DisconnectDevice()
    Catch ex As UnauthorizedAccessException
      MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), ConnectionString), MsgBoxStyle.Critical)
      DisconnectDevice()
    Catch ex As Net.Sockets.SocketException
      MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), ConnectionString), MsgBoxStyle.Critical)
      DisconnectDevice()
    Catch ex As IO.IOException
      MsgBox(ex.Message, MsgBoxStyle.Critical)
      DisconnectDevice()
    Catch ex As Devices.InvalidDeviceException
      MsgBox(App.L("InvalidDevice"), MsgBoxStyle.Critical)
      DisconnectDevice()
    Catch ex As TimeoutException
      MsgBox(App.L("InvalidDevice"), MsgBoxStyle.Critical)
      DisconnectDevice()
    Catch ex As Exception
      DisconnectDevice()
      Throw
    End Try
    ' DisconnectDevice clears App.Connection on failure, so this test shows the outcome.
    If Not App.Connection Is Nothing Then
      Text = "TelviZa DMM Tool - " & App.L("MainForm.ConnectedWith") & App.Device.Model
      UpdateWarnRegion(WarnState.NoWarn)
    Else
      Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
      UpdateWarnRegion(WarnState.NotConnected)
    End If
  End Sub

  ''' <summary>
  ''' Connects as a client to a server given as "address:port". Known failures show a message and go
  ''' through the disconnect handler, which closes the half-made connection; other errors pass the
  ''' same handler and are rethrown.
  ''' </summary>
  Private Sub ConnectNetwork(ByVal ConnectionString As String)
    Try
      App.Connection = New TelviZa.Connection.Network(Me)
      App.Connection.Connect(ConnectionString)

      AddHandler App.Connection.Connected, AddressOf Connection_Connected
      AddHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
      AddHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
      AddHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
      AddHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
      AddHandler App.Connection.StoreRecieved, AddressOf Connection_StoreRecieved
      AddHandler App.Connection.ProgressChanged, AddressOf Connection_ProgressChanged

      ApplyStandbySetting()
    Catch ex As Connection.DeviceNotFoundException
      MsgBox(App.L("MainForm.Error.ConnectionFailed"), MsgBoxStyle.Critical)
      MenuConnectionDisConnect_Click(Me, EventArgs.Empty)
    Catch ex As Net.Sockets.SocketException
      MsgBox(App.L("MainForm.Error.ConnectionFailed") & Environment.NewLine & ex.Message, MsgBoxStyle.Critical)
      MenuConnectionDisConnect_Click(Me, EventArgs.Empty)
    Catch
      MenuConnectionDisConnect_Click(Me, EventArgs.Empty)
      Throw
    End Try

    If Not App.Connection Is Nothing Then
      Text = "TelviZa DMM Tool - " & App.L("MainForm.ConnectedWith") & ConnectionString
      ' The connecting state stays until progress events or the first frame replace it.
      UpdateWarnRegion(WarnState.Connecting)
    Else
      Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
    End If
  End Sub

  ''' <summary>
  ''' Stops the server, detaches every handler, disposes the connection and then calls
  ''' Connection_Disconnected to reset the UI. App.Connection is cleared first, so that call skips
  ''' its own dispose block. Removing ProgressChanged does nothing for connections that never had it
  ''' attached. Standby blocking is released at the end.
  ''' </summary>
  Private Sub DisconnectDevice()
    If Not App.Server Is Nothing Then
      Try
        App.Server.Dispose()
        App.Server = Nothing
      Catch
      End Try
    End If
    If Not App.Connection Is Nothing Then
      RemoveHandler App.Connection.Connected, AddressOf Connection_Connected
      RemoveHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
      RemoveHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
      RemoveHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
      RemoveHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
      RemoveHandler App.Connection.StoreRecieved, AddressOf Connection_StoreRecieved
      RemoveHandler App.Connection.ProgressChanged, AddressOf Connection_ProgressChanged
      App.Connection.Dispose()
      App.Connection = Nothing
      Connection_Disconnected(Nothing, EventArgs.Empty)
    End If
    Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
    MenuRemoteControl.MenuItems.Clear()
    MenuRemoteControl.Visible = False
    ApplyStandbySetting()
  End Sub

  ''' <summary>
  ''' The LCD class is named after the device class in the UI.LCD namespace. Example: App.NS &amp;
  ''' ".Devices.X" maps to App.NS &amp; ".UI.LCD.X". Unknown names fall back to the TelviZa_2025
  ''' LCD. The control is only replaced when the type differs, since this runs on every frame.
  ''' </summary>
  Private Sub CheckLCD(ByVal FrameType As String)
    Dim LcdType As String = App.NS & ".UI.LCD.TelviZa_2025"
    Dim TargetTypeName As String = FrameType.Replace(App.NS & ".Devices.", App.NS & ".UI.LCD.")
    If Not TargetTypeName.Equals(Lcd.GetType.FullName) Then
      Dim TargetType As Type = [Assembly].GetExecutingAssembly.GetType(TargetTypeName)
      If TargetType Is Nothing Then TargetType = [Assembly].GetExecutingAssembly.GetType(LcdType)
      ' The fallback type may equal the current one, so this second comparison avoids replacing an
      ' LCD with one of the same kind.
      If Not TargetType.Equals(Lcd.GetType) Then
        Controls.Remove(Lcd)
        Lcd.Dispose()
        Lcd = DirectCast(Activator.CreateInstance(TargetType), TelviZa.UI.LCD.LcdBase)
        Lcd.Location = New Point(Helper.OPadX, Helper.OPadY)
        Controls.Add(Lcd)
      End If
    End If
  End Sub

  ''' <summary>
  ''' On a unit change, autosave is restarted on a new file, the store replaced, the list cleared
  ''' and the frame dropped (False). Example: after volt frames, the first ampere frame only sets
  ''' App.LastUnit and the next one is recorded. An unchanged unit returns True.
  ''' </summary>
  Private Function CheckFrameUnit(ByVal Unit As String) As Boolean
    If Not Unit.Equals(App.LastUnit) Then
      If MenuFileAutoSave.Checked Then
        MenuFileAutoSave_Click(Me, EventArgs.Empty)
        MenuFileAutoSave_Click(Me, EventArgs.Empty)
      End If

      App.Data = New TelviZa.Core.DataStore
      lvLog.Items.Clear()

      App.LastUnit = Unit

      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Shows the frame's value, or "OL" when it is infinite, and the store's min, max and averages in
  ''' the frame's unit. An infinite maximum shows as "∞ + " plus the largest finite value. The
  ''' Static times remember the last tooltips, so each is only set again when its min or max time
  ''' changes.
  ''' </summary>
  Private Sub UpdateLabels(ByVal Frame As Devices.Device)
    Static MinOccoured, MaxOccoured As Date
    If Double.IsInfinity(Frame.Primary.Value) Then
      lblActual.Text = "OL"
    Else
      lblActual.Text = TelviZa.Core.DataStore.ValueToString(Frame.Primary.Value, Frame.Primary.Range, Frame.Primary.Unit)
    End If

    lblMin.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Min, Frame.Primary.Unit, -3)
    If App.IsNumeric(App.Data.Max) Then
      lblMax.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Max, Frame.Primary.Unit, -3)
    Else
      lblMax.Text = "∞ + " & TelviZa.Core.DataStore.UnitValueToString(App.Data.MaxNotInf, Frame.Primary.Unit, -3)
    End If
    lblAvg.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Average, Frame.Primary.Unit, -3)
    lblAvg1min.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Average1Min, Frame.Primary.Unit, -3)
    If App.Data.MinOccoured <> MinOccoured Then
      ToolTip.SetToolTip(lblMin, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MinOccoured))
      MinOccoured = App.Data.MinOccoured
    End If
    If App.Data.MaxOccoured <> MaxOccoured Then
      ToolTip.SetToolTip(lblMax, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MaxOccoured))
      MaxOccoured = App.Data.MaxOccoured
    End If
  End Sub

  ''' <summary>
  ''' Used after loading a file or store, when there is no live frame. The actual value is blanked,
  ''' the unit comes from the last entry and both tooltips are always set.
  ''' </summary>
  Private Sub UpdateLabels()
    lblActual.Text = "-.---"
    lblMin.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Min, App.Data.Item(App.Data.Count - 1).Unit, -3)
    If App.IsNumeric(App.Data.Max) Then
      lblMax.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Max, App.Data.Item(App.Data.Count - 1).Unit, -3)
    Else
      lblMax.Text = "∞ + " & TelviZa.Core.DataStore.UnitValueToString(App.Data.MaxNotInf, App.Data.Item(App.Data.Count - 1).Unit, -3)
    End If
    lblAvg.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Average, App.Data.Item(App.Data.Count - 1).Unit, -3)
    lblAvg1min.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Average1Min, App.Data.Item(App.Data.Count - 1).Unit, -3)
    ToolTip.SetToolTip(lblMin, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MinOccoured))
    ToolTip.SetToolTip(lblMax, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MaxOccoured))
  End Sub

  ''' <summary>
  ''' The index column is the row count before adding, so rows are numbered from 0, and the time is
  ''' the moment of display. Whether to scroll is measured before the row is added, because
  ''' afterwards the view is no longer at the bottom. Columns are relaid once when the first
  ''' secondary value appears.
  ''' </summary>
  Private Sub UpdateListview(ByVal Frame As Devices.Device)
    lvLog.BeginUpdate()

    Dim DoScroll As Boolean = AutoScrollEnabled()
    lvLog.Items.Add(New ListViewItem(New String() {"", lvLog.Items.Count.ToString(App.SCul), Date.Now.ToString(App.SCul), If(Double.IsInfinity(Frame.Primary.Value), "∞", Frame.Primary.Value.ToString(App.SCul)), Frame.Primary.Range & Frame.Primary.Unit, If(Double.IsInfinity(Frame.Secondary.Value), "∞", Frame.Secondary.Value.ToString(App.SCul)), Frame.Secondary.Range & Frame.Secondary.Unit}))

    lvLog.EndUpdate()
    ' After EndUpdate: Mono's ListView ignores EnsureVisible while an update is open.
    If DoScroll Then lvLog.EnsureVisible(lvLog.Items.Count - 1)

    If Not HadSecondary AndAlso App.Data.ContainsSecondary Then
      lvLog_Resize(Me, EventArgs.Empty)
      HadSecondary = True
    End If
  End Sub

  ''' <summary>
  ''' Sets the label texts for State, then the visibility of the labels and the button. Every state
  ''' except NoWarn shows the labels and hides the button; NoWarn hides the labels and shows the
  ''' button in manual mode. DoEvents repaints at once, so ResetListview's loop can show progress.
  ''' TriggerIntervall reads the last entry, so the store must not be empty then.
  ''' </summary>
  Private Sub UpdateWarnRegion(ByVal State As WarnState, Optional ByVal Progress As Integer = 0)
    Dim WarnVisible As Boolean = True
    Dim TriggerVisible As Boolean = False

    Select Case State
      Case WarnState.NoWarn
        TriggerVisible = ManualTrigger
        WarnVisible = False

      Case WarnState.NotConnected
        lblWarning1.Text = App.L("MainForm.Warning.NotConnected.Header")
        lblWarning2.Text = App.L("MainForm.Warning.NotConnected.Message")

      Case WarnState.NoData
        lblWarning1.Text = App.L("MainForm.Warning.NoData.Header")
        lblWarning2.Text = App.L("MainForm.Warning.NoData.Message")

      Case WarnState.NoDataNetwork
        lblWarning1.Text = App.L("MainForm.Warning.NoDataNetwork.Header")
        lblWarning2.Text = App.L("MainForm.Warning.NoDataNetwork.Message")

      Case WarnState.Loading
        lblWarning1.Text = App.L("MainForm.Warning.OpenFile.Header")
        lblWarning2.Text = App.L("MainForm.Warning.OpenFile.Message")

      Case WarnState.BeginConnect
        lblWarning1.Text = App.L("MainForm.Warning.NetConnect.Header")
        lblWarning2.Text = ""

      Case WarnState.Connecting
        lblWarning1.Text = App.L("MainForm.Warning.NetConnect.Header")
        lblWarning2.Text = String.Format(App.ICul, App.L("MainForm.Warning.NetConnect.ReceivingData"), Progress)

      Case WarnState.Processing
        lblWarning1.Text = App.L("MainForm.Warning.NetConnect.ProcessingData.Header")
        lblWarning2.Text = String.Format(App.ICul, App.L("MainForm.Warning.NetConnect.ProcessingData.Message"), Progress)

      Case WarnState.TriggerIntervall
        lblWarning1.Text = App.L("MainForm.Warning.IntervallTrigger.Header")
        lblWarning2.Text = String.Format(App.SCul, App.L("MainForm.Warning.IntervallTrigger.Message"), (App.Data(App.Data.Count - 1).DateTime.Add(IntervalTrigger)).ToLongTimeString())

      Case WarnState.TriggerAuto
        lblWarning1.Text = App.L("MainForm.Warning.TriggerWaiting.Header")
        lblWarning2.Text = App.L("MainForm.Warning.TriggerWaiting.Message")

      Case WarnState.TriggerRange
        lblWarning1.Text = App.L("MainForm.Warning.RangeWaiting.Header")
        lblWarning2.Text = App.L("MainForm.Warning.RangeWaiting.Message")

      Case WarnState.TriggerTimeRange
        lblWarning1.Text = App.L("MainForm.Warning.RegionWaiting.Header")
        lblWarning2.Text = String.Format(App.SCul, App.L("MainForm.Warning.RegionWaiting.Message"), StartTime, EndTime)

      Case WarnState.Paused
        lblWarning1.Text = App.L("MainForm.Warning.Paused.Header")
        lblWarning2.Text = App.L("MainForm.Warning.Paused.Message")

      Case Else
        Throw New Exception("Unknown warning state!")
    End Select

    If MinValue <> MaxValue Then
      If Not App.LastFrame Is Nothing AndAlso App.LastFrame.Primary.UnitValue > MaxValue AndAlso App.LastFrame.Primary.UnitValue < MinValue Then WarnVisible = True
    End If

    btnTrigger.Visible = TriggerVisible
    lblWarning1.Visible = WarnVisible
    lblWarning2.Visible = WarnVisible
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Rebuilds the list from App.Data with progress in the warning labels; only primary values are
  ''' filled in. Progress is the share of rows done: with 4 entries it is 0, 25, 50 and 75, and the
  ''' labels update only when it changes. The no-data warning is held back during the loop, and the
  ''' final state depends on whether a connection exists.
  ''' </summary>
  Private Sub ResetListview()
    UpdateWarnRegion(WarnState.Processing)
    HideNoData = True
    lvLog.BeginUpdate()
    lvLog.Items.Clear()
    Dim LastProgressUpdate As Integer = -1, CurProgress As Integer

    For I As Integer = 0 To App.Data.Count - 1
      lvLog.Items.Add(New ListViewItem(New String() {"", lvLog.Items.Count.ToString(App.SCul), App.Data(I).DateTime.ToString(App.SCul), If(Double.IsInfinity(App.Data(I).Value), "∞", App.Data(I).Value.ToString(App.SCul)), App.Data(I).Range & App.Data(I).Unit}))
      CurProgress = CInt(I / App.Data.Count * 100)
      If CurProgress <> LastProgressUpdate Then
        UpdateWarnRegion(WarnState.Processing, CurProgress)
        LastProgressUpdate = CurProgress
      End If
    Next
    If lvLog.Items.Count > 0 Then lvLog.EnsureVisible(lvLog.Items.Count - 1)
    lvLog.EndUpdate()

    HideNoData = False
    If App.Connection Is Nothing Then
      UpdateWarnRegion(WarnState.NotConnected)
    Else
      UpdateWarnRegion(WarnState.NoWarn)
    End If
    lvLog_Resize(Me, EventArgs.Empty)
  End Sub

  ''' <summary>
  ''' The view counts as at the bottom when the scroll position plus the visible rows reaches the
  ''' range maximum. Example: maximum 100, 20 visible rows and position 80 give True. With an empty
  ''' list the previous result is returned.
  ''' </summary>
  Private Function AutoScrollEnabled() As Boolean
    Dim MinScroll, MaxScroll, CurrentScroll, PageSize As Integer
    If lvLog.Items.Count > 0 Then
      NativeMethods.GetScrollRange(lvLog.Handle, NativeTypes.ScrollBar.Vertikal, MinScroll, MaxScroll)
      CurrentScroll = NativeMethods.GetScrollPos(lvLog.Handle, NativeTypes.ScrollBar.Vertikal)
      ' Visible rows are the client height divided by the first row's height: 200 px over 20 px
      ' rows gives 10.
      PageSize = lvLog.ClientSize.Height \ lvLog.GetItemRect(0).Height
      LogAutoScroll = CurrentScroll + PageSize >= MaxScroll
    End If
    Return LogAutoScroll
  End Function

  ''' <summary>
  ''' Drops the third pair of the localized open filter; the FilterIndex values in
  ''' MenuFileOpen_Click refer to the remaining pairs.
  ''' </summary>
  Private Shared Function OpenFilter() As String
    Dim AllFilters As List(Of String) = SplitFilter(App.L("MainForm.File.OpenFilter"))
    AllFilters.RemoveAt(2)
    Return String.Join("|", AllFilters.ToArray)
  End Function

  ''' <summary>
  ''' Drops the second pair of the localized save filter; the save handlers number the remaining
  ''' pairs 1 to 3.
  ''' </summary>
  Private Shared Function SaveFilter() As String
    Dim AllFilters As List(Of String) = SplitFilter(App.L("MainForm.File.SaveFilter"))
    AllFilters.RemoveAt(1)
    Return String.Join("|", AllFilters.ToArray)
  End Function

  ''' <summary>
  ''' Joins split parts back into pairs, so the string needs an even number of non-empty parts. An
  ''' odd count fails at Parts(I + 1). Example: "A|*.a|B|*.b" gives "A|*.a" and "B|*.b".
  ''' </summary>
  Private Shared Function SplitFilter(ByVal Data As String) As List(Of String)
    Dim Result As New List(Of String)
    Dim Parts As New List(Of String)
    Parts.AddRange(Data.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries))
    For I As Integer = 0 To Parts.Count - 1 Step 2
      Result.Add(Parts(I) & "|" & Parts(I + 1))
    Next
    Return Result
  End Function

  ''' <summary>
  ''' Standby is blocked only while the menu option is checked and a connection is open. Continuous
  ''' with System_Required keeps the system awake until the next call; Continuous alone lifts that
  ''' request.
  ''' </summary>
  Private Sub ApplyStandbySetting()
    Dim BlockStandby As Boolean

    If MenuFileDisableStandby.Checked Then
      If Not App.Connection Is Nothing AndAlso App.Connection.IsConnected Then
        BlockStandby = True
      Else
        BlockStandby = False
      End If
    Else
      BlockStandby = False
    End If

    If BlockStandby Then
      Core.NativeMethods.SetThreadExecutionState(Core.NativeTypes.Execution_State.Continuous Or Core.NativeTypes.Execution_State.System_Required)
    Else
      Core.NativeMethods.SetThreadExecutionState(Core.NativeTypes.Execution_State.Continuous)
    End If
  End Sub

  ''' <summary>
  ''' Builds tab-separated text from columns wider than zero only, which skips the dummy first
  ''' column and hidden secondary columns, with an optional header row. The trailing tab of each row
  ''' is removed before the line break. Nothing is copied from an empty list.
  ''' </summary>
  Private Sub CopyToClipboard(ByVal SelectedOnly As Boolean)
    If lvLog.Items.Count > 0 Then
      Dim ClipText As New System.Text.StringBuilder
      If MenuFileCopyWithHeader.Checked Then
        For I As Integer = 1 To lvLog.Columns.Count - 1
          If lvLog.Columns(I).Width > 0 Then ClipText.Append(lvLog.Columns(I).Text & vbTab)
        Next
        ClipText = ClipText.Remove(ClipText.Length - vbTab.Length, vbTab.Length)
        ClipText.AppendLine()
      End If

      If SelectedOnly Then
        For Row As Integer = 0 To lvLog.SelectedItems.Count - 1
          For I As Integer = 1 To lvLog.Columns.Count - 1
            If lvLog.Columns(I).Width > 0 Then ClipText.Append(lvLog.SelectedItems(Row).SubItems(I).Text & vbTab)
          Next
          ClipText = ClipText.Remove(ClipText.Length - vbTab.Length, vbTab.Length)
          ClipText.AppendLine()
        Next
      Else
        For Row As Integer = 0 To lvLog.Items.Count - 1
          For I As Integer = 1 To lvLog.Columns.Count - 1
            If lvLog.Columns(I).Width > 0 Then ClipText.Append(lvLog.Items(Row).SubItems(I).Text & vbTab)
          Next
          ClipText = ClipText.Remove(ClipText.Length - vbTab.Length, vbTab.Length)
          ClipText.AppendLine()
        Next
      End If

      Clipboard.SetText(ClipText.ToString)
    End If
  End Sub

#Region "Updater"
  ''' <summary>
  ''' The check runs on a pool thread so the network call does not block the UI.
  ''' </summary>
  Private Sub StartUpdateSearch()
    Threading.ThreadPool.QueueUserWorkItem(AddressOf PerformUpdateSearch, Nothing)
  End Sub

  Private Sub PerformUpdateSearch()
    If Core.Online.UpdateCheck(App.UpdateUrl) Then OnNewUpdate()
  End Sub

  ''' <summary>
  ''' Called from the pool thread, so it invokes itself on the UI thread before touching the menu.
  ''' DoEvents lets the menu bar show the item before it is right-aligned.
  ''' </summary>
  Private Sub OnNewUpdate()
    If Me.InvokeRequired Then
      Me.Invoke(New MethodInvoker(AddressOf OnNewUpdate))
    Else
      MenuUpdate.Visible = True
      Application.DoEvents()
      Core.NativeMethods.RightAlignMenuItem(Me, MenuUpdate)
    End If
  End Sub
#End Region

End Class
End Namespace
