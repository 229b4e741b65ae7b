' Main window: it opens a device connection (USB HID, UDP, serial port or a network link), takes
' each measurement frame the connection raises, runs it through pause and trigger filters, and
' appends accepted frames to App.Data, the log list, the chart and any running App.Server. State
' shared with other code sits in App (Device, Connection, Data, LastFrame, LastUnit, Server),
' while the filter settings live in this form's fields and are changed through the Advanced menu.
' ConnectDevice and ConnectNetwork create App.Connection and subscribe the Connection_ handlers,
' and DisconnectDevice removes them again before disposing. UpdateWarnRegion decides which status
' text shows below the value labels, or whether the manual trigger button shows there instead.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports DMM.Connection
Imports DMM.Core
Imports DMM.DataFrames
Imports DMM.USB

Namespace DMM.UI
	<ComVisible(False)> _
	Friend NotInheritable Class MainForm

		''' <summary>
		''' Milliseconds for the auto-save timer, so App.Data is rewritten every 10 seconds while
		''' auto-save is checked.
		''' </summary>
		Private Const AutoSaveInterval As Integer = 10000

		''' <summary>
		''' Set anew each time auto-save is switched on, so every off/on cycle writes to a new
		''' timestamped file on the desktop and leaves the previous file as it was last written.
		''' </summary>
		Private AutoSaveFile As String

		''' <summary>
		''' Keeps the low-battery message to one per connection; Connection_Connected clears it.
		''' </summary>
		Private LowBattShown As Boolean

		''' <summary>
		''' Last result of AutoScrollEnabled; it is returned unchanged while the log is empty.
		''' </summary>
		Private LogAutoScroll As Boolean

		''' <summary>
		''' Filter settings read by Connection_DataRecieved, where Nothing, a zero interval, equal
		''' bounds or Date.MinValue mean a filter is off. AlertTrigger only raises a message and is
		''' cleared after it fires; StartTrigger holds back logging until it fires once and is then
		''' cleared.
		''' </summary>
		Private AlertTrigger As Trigger
		Private StartTrigger As Trigger
		''' <summary>
		''' The range filter only acts when MinValue &lt; MaxValue; MenuAdvancedMinMax sets both to
		''' 0 to switch it off.
		''' </summary>
		Private MinValue As Double
		Private MaxValue As Double
		''' <summary>
		''' While set, frames only refresh App.LastFrame, and btnTrigger logs the latest one.
		''' </summary>
		Private ManualTrigger As Boolean
		Private IntervalTrigger As TimeSpan
		''' <summary>
		''' Only their time of day takes part in the window test; both at Date.MinValue means no
		''' window.
		''' </summary>
		Private StartTime, EndTime As Date
		''' <summary>
		''' Paused frames still update the LCD and the labels, but they are neither checked against
		''' triggers nor logged.
		''' </summary>
		Private Pause As Boolean
		''' <summary>
		''' Set by ResetListview while it rebuilds the log, so no-data warnings raised meanwhile are
		''' ignored.
		''' </summary>
		Private HideNoData As Boolean

		''' <summary>
		''' UnsavedData is set by every incoming frame or store and cleared by New and Save;
		''' HadSecondary makes UpdateListview widen the secondary columns only once per log.
		''' </summary>
		Private UnsavedData, HadSecondary As Boolean

		Friend Sub New()
			' Only code in this same assembly may create the form; any other caller gets
			' InvalidProgramException.
			If Not Assembly.GetCallingAssembly.Equals(Assembly.GetExecutingAssembly) Then
				Throw New InvalidProgramException()
			End If

			Dim WorkArea As Rectangle

			WorkArea = Screen.PrimaryScreen.WorkingArea
			' Width is 800 scaled pixels, limited by the work area but never below 640 scaled.
			' With MulX = 1, a 1920-wide area gives Min(800, 1920) = 800 and a 600-wide area gives
			' Min(800, Max(600, 640)) = 640. Height follows the same rule with 500 and 400.
			Dim w As Integer = Math.Min(CInt(800 * Helper.MulX), Math.Max(WorkArea.Width, CInt(640 * Helper.MulX)))
			WorkArea = Screen.PrimaryScreen.WorkingArea
			Dim h As Integer = Math.Min(CInt(500 * Helper.MulY), Math.Max(WorkArea.Height, CInt(400 * Helper.MulY)))
			Me.Size = New Size(w, h)

			' Automatic scaling is off because every size and column width here is multiplied by
			' Helper.MulX or Helper.MulY by hand.
			Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None
			Me.DoubleBuffered = False

			Me.Icon = Helper.DefaultIcon

			Me.Menu = Me.MainMenu
			Me.Font = Helper.DefaultFont
			Me.StartPosition = FormStartPosition.CenterScreen

			' Enter clicks the manual trigger button, which stays hidden unless manual triggering
			' is on.
			Me.AcceptButton = Me.btnTrigger

			' SetText reads App.Device.Model, so App.Device must already be set when the form is
			' created.
			Me.SetText()

			Me.MenuFileNew.Shortcut = Shortcut.CtrlN
			Me.MenuFileOpen.Shortcut = Shortcut.CtrlO
			Me.MenuFileSave.Shortcut = Shortcut.CtrlS
			Me.MenuSeperator1.Text = "-"
			' A placeholder child turns the Language item into a submenu so that its Popup event
			' fires; MenuFileLanguage_Popup replaces the children with the real list.
			Me.MenuFileLanguage.MenuItems.Add("dummy")
			Me.MenuSeperator2.Text = "-"
			Me.MenuFileExit.Shortcut = Shortcut.AltF4

			Me.MenuFile.MenuItems.AddRange(New MenuItem() {Me.MenuFileNew, Me.MenuFileOpen, Me.MenuFileSave, Me.MenuFileAutoSave, Me.MenuSeperator1, Me.MenuFileLanguage, Me.MenuSeperator2, Me.MenuFileExit})

			Me.MenuSeperator3.Text = "-"

			Me.MenuConnection.MenuItems.AddRange(New MenuItem() {Me.MenuConnectionDevice, Me.MenuConnectionDisConnect, Me.MenuSeperator3, Me.MenuConnectionConnectServer, Me.MenuConnectionStartStopServer})
			Me.MenuAdvanced.MenuItems.AddRange(New MenuItem() {Me.MenuAdvancedAlert, Me.MenuAdvancedManual, Me.MenuAdvancedTrigger, Me.MenuAdvancedMinMax, Me.MenuAdvancedInterval, Me.MenuAdvancedTimeRegion})

			Me.MenuHelpHelp.Shortcut = Shortcut.F1

			Me.MenuHelp.MenuItems.AddRange(New MenuItem() {Me.MenuHelpHelp, Me.MenuHelpAbout})
			Me.MainMenu.MenuItems.AddRange(New MenuItem() {Me.MenuFile, Me.MenuConnection, Me.MenuAdvanced, Me.MenuRemoteControl, Me.MenuPause, Me.MenuHelp})

			' The LCD comes first at the padded origin; the label column and the log container are
			' positioned from its Bottom and Right.
			Me.Lcd.Location = New Point(Helper.OPadX, Helper.OPadY)
			Me.Controls.Add(Me.Lcd)

			Me.Controls.AddRange(New Control() {Me.lblActualText, Me.lblActual, _
			 Me.lblMinText, Me.lblMin, _
			 Me.lblMaxText, Me.lblMax, _
			 Me.lblAvgText, Me.lblAvg, _
			 Me.lblAvg1minText, Me.lblAvg1min})


			Dim Height, PadY As Integer
			Const Space As Integer = 2
			' The fixed-font height is measured with a sample text on an auto-sized label placed
			' off screen. AutoSize is then turned off so the Bounds set below stick.
			Me.lblMin.Left = -1000
			Me.lblMin.AutoSize = True
			Me.lblMin.Font = Helper.FixedFont
			Me.lblMin.Text = "13µTest"
			Height = Me.lblMin.Height
			Me.lblMin.AutoSize = False

			Me.lblActualText.AutoSize = True
			' PadY is how much taller the fixed-font value labels are than the caption labels.
			' With a measured height of 20 and a caption height of 15 it is 5, so each value label
			' runs from 2 above its caption to 5 below its caption's bottom.
			PadY = Height - Me.lblActualText.Height
			Me.lblActualText.AutoSize = True
			Me.lblActualText.Location = New Point(Helper.OPadX, Me.Lcd.Bottom + Helper.IPadY + Space)
			' Each value label fills from its caption's right edge to the LCD's right edge and
			' aligns right, so values line up with the LCD; the next caption starts IPadY below
			' it.
			Me.lblActual.Bounds = Rectangle.FromLTRB(Me.lblActualText.Right, Me.lblActualText.Top - Space, Me.Lcd.Right, Me.lblActualText.Bottom + PadY)
			Me.lblActual.Font = Helper.FixedFont
			Me.lblActual.Text = "-.---"
			Me.lblActual.TextAlign = ContentAlignment.MiddleRight

			Me.lblMinText.AutoSize = True
			Me.lblMinText.Location = New Point(Helper.OPadX, Me.lblActual.Bottom + Helper.IPadY)
			Me.lblMin.Bounds = Rectangle.FromLTRB(Me.lblMinText.Right, Me.lblMinText.Top - Space, Me.Lcd.Right, Me.lblMinText.Bottom + PadY)
			Me.lblMin.Font = Helper.FixedFont
			Me.lblMin.Text = "-.---"
			Me.lblMin.TextAlign = ContentAlignment.MiddleRight

			Me.lblMaxText.AutoSize = True
			Me.lblMaxText.Location = New Point(Helper.OPadX, Me.lblMin.Bottom + Helper.IPadY)
			Me.lblMax.Bounds = Rectangle.FromLTRB(Me.lblMaxText.Right, Me.lblMaxText.Top - Space, Me.Lcd.Right, Me.lblMaxText.Bottom + PadY)
			Me.lblMax.Font = Helper.FixedFont
			Me.lblMax.Text = "-.---"
			Me.lblMax.TextAlign = ContentAlignment.MiddleRight

			Me.lblAvgText.AutoSize = True
			Me.lblAvgText.Location = New Point(Helper.OPadX, Me.lblMax.Bottom + Helper.IPadY)
			Me.lblAvg.Bounds = Rectangle.FromLTRB(Me.lblAvgText.Right, Me.lblAvgText.Top - Space, Me.Lcd.Right, Me.lblAvgText.Bottom + PadY)
			Me.lblAvg.Font = Helper.FixedFont
			Me.lblAvg.Text = "-.---"
			Me.lblAvg.TextAlign = ContentAlignment.MiddleRight

			Me.lblAvg1minText.AutoSize = True
			Me.lblAvg1minText.Location = New Point(Helper.OPadX, Me.lblAvg.Bottom + Helper.IPadY)
			Me.lblAvg1min.Bounds = Rectangle.FromLTRB(Me.lblAvg1minText.Right, Me.lblAvg1minText.Top - Space, Me.Lcd.Right, Me.lblAvg1minText.Bottom + PadY)
			Me.lblAvg1min.Font = Helper.FixedFont
			Me.lblAvg1min.Text = "-.---"
			Me.lblAvg1min.TextAlign = ContentAlignment.MiddleRight

			' The logo goes below the last row; MainForm_Resize hides it when it no longer fits
			' above the warning area.
			Me.Logo.Location = New Point(Helper.OPadX, Me.lblAvg1min.Bottom + Helper.IPadY)
			Me.Controls.Add(Me.Logo)

			Me.Controls.AddRange(New Control() {Me.btnTrigger, Me.lblWarning1, Me.lblWarning2})

			' UpdateWarnRegion shows the button only for the no-warning state with ManualTrigger
			' set.
			Me.btnTrigger.Visible = False

			' Both warning labels take the caption height. Their positions are set in
			' MainForm_Resize, with lblWarning1 as the bold header and lblWarning2 below it.
			Me.lblWarning1.Height = Me.lblAvg1minText.Height
			Me.lblWarning1.Font = New Font(Me.Font, FontStyle.Bold)
			Me.lblWarning1.ForeColor = Color.Red
			Me.lblWarning1.TextAlign = ContentAlignment.MiddleCenter

			Me.lblWarning2.Height = Me.lblAvg1minText.Height
			Me.lblWarning2.ForeColor = Color.Red
			Me.lblWarning2.TextAlign = ContentAlignment.MiddleCenter

			Me.scLogContainer.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
			' The log container takes everything right of the LCD column inside the outer padding.
			' It is anchored on all sides, so it alone grows with the form.
			Me.scLogContainer.Bounds = New Rectangle(Me.Lcd.Right + Helper.IPadX, Helper.OPadY, Me.ClientSize.Width - Me.Lcd.Right - Helper.IPadX - Helper.OPadX, Me.ClientSize.Height - Helper.OPadY * 2)
			Me.scLogContainer.Orientation = Orientation.Horizontal
			' The chart panel starts at 153 scaled pixels and never shrinks below that.
			Me.scLogContainer.SplitterDistance = CInt(153 * Helper.MulY)
			Me.scLogContainer.Panel1MinSize = (CInt(153 * Helper.MulY))
			Me.scLogContainer.SplitterWidth = Helper.IPadY + 1
			Me.Chart.Dock = DockStyle.Fill
			Me.Chart.Form = Me
			Me.scLogContainer.Panel1.Controls.Add(Me.Chart)

			' A details ListView always left-aligns its first column, so an empty zero-width
			' column comes first and lets the index column align right.
			Me.chDummy.Width = 0
			Me.chDummy.Text = ""
			Me.chIndex.Width = CInt(60 * Helper.MulX)
			Me.chIndex.TextAlign = HorizontalAlignment.Right
			Me.chTime.Width = CInt(140 * Helper.MulX)
			Me.chTime.TextAlign = HorizontalAlignment.Right
			Me.chValue.TextAlign = HorizontalAlignment.Right
			Me.chValue.Width = CInt(60 * Helper.MulX)
			Me.chUnit.Width = CInt(75 * Helper.MulX)

			Me.chSecValue.TextAlign = HorizontalAlignment.Right
			' Secondary value and unit columns start hidden; lvLog_Resize gives them width once
			' App.Data contains secondary values.
			Me.chSecValue.Width = 0
			Me.chSecUnit.Width = 0


			Me.lvLog.Dock = DockStyle.Fill
			Me.lvLog.View = View.Details
			Me.lvLog.FullRowSelect = True
			Me.lvLog.GridLines = True
			Me.lvLog.HideSelection = False
			Me.lvLog.Columns.AddRange(New ColumnHeader() {Me.chDummy, Me.chIndex, Me.chTime, Me.chValue, Me.chUnit, Me.chSecValue, Me.chSecUnit})
			Me.scLogContainer.Panel2.Controls.Add(Me.lvLog)
			Me.Controls.Add(Me.scLogContainer)
			Me.lvLog.ContextMenu = Me.LogContext
			' The "-" caption makes the second item a separator.
			Me.LogContext.MenuItems.AddRange(New MenuItem() {Me.LogContextAutoScroll, New MenuItem("-"), Me.LogContextClearSelection, Me.LogContextSaveSelection})

			' The same 640 × 400 scaled size that bounds the initial size from below.
			Me.MinimumSize = New Size(CInt(640 * Helper.MulX), CInt(400 * Helper.MulY))
		End Sub

		#Region "FormEvents"
		Private Sub MainForm_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
			' The warning labels sit at the bottom of the LCD column, lblWarning2 lowest and
			' lblWarning1 4 pixels above it. The button starts 10 pixels above lblWarning1, and
			' its height of h1 + h2 + 14 ends exactly at lblWarning2's bottom, so it covers both
			' labels.
			Me.lblWarning2.Bounds = New Rectangle(Helper.OPadX, Me.ClientSize.Height - Helper.OPadX - Me.lblWarning1.Height, Me.Lcd.Width, Me.lblWarning1.Height)
			Me.lblWarning1.Bounds = New Rectangle(Helper.OPadX, Me.lblWarning2.Top - Me.lblWarning1.Height - 4, Me.Lcd.Width, Me.lblWarning1.Height)
			Me.btnTrigger.Bounds = New Rectangle(Me.lblWarning1.Left, Me.lblWarning1.Top - 10, Me.lblWarning2.Width, Me.lblWarning1.Height + Me.lblWarning2.Height + 14)

			' The logo stays visible only while its bottom plus IPadY clears the top of the
			' warning block, or the client area's bottom when nothing is shown there.
			If Me.lblWarning1.Visible OrElse Me.btnTrigger.Visible Then
				Me.Logo.Visible = (Me.Logo.Bottom + Helper.IPadY) < Me.btnTrigger.Top
			Else
				Me.Logo.Visible = (Me.Logo.Bottom + Helper.IPadY) < Me.ClientSize.Height
			End If
		End Sub

		''' <summary>
		''' Reads the command line once the form is visible. Args(0) is the program, so more than
		''' one further argument is parsed as switches, while exactly one is treated as a log file
		''' to open.
		''' </summary>
		Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
			Dim ComPort As String = String.Empty
			Dim RemoteComPort As String = String.Empty
			Dim NetConnect As String = String.Empty
			Dim ConnectNow As Boolean = False
			Dim Server As String = String.Empty
			Dim NetListen As String = String.Empty

			Try
				Dim Args() As String = Environment.GetCommandLineArgs()

				If Args.Length > 2 Then
					Dim i As Integer = 1
					' Each switch consumes itself and, except /CONNECT, the argument after it. A
					' switch that needs a value but comes last makes Args(i + 1) throw
					' IndexOutOfRangeException, which the handler at the end reports.
					Do While i < Args.Length
						Select Case Args(i).ToUpperInvariant
							Case "/DEVICE", "-DEVICE"
								RemoteComPort = Args(i + 1)
								i = i + 2
							Case "/COMPORT", "-COMPORT"
								ComPort = Args(i + 1)
								i = i + 2
							Case "/CONNECT", "-CONNECT"
								ConnectNow = True
								i = i + 1
							Case "/NETCONNECT", "-NETCONNECT"
								NetConnect = Args(i + 1)
								i = i + 2
							Case "/NETSERVER", "-NETSERVER"
								Server = Args(i + 1)
								i = i + 2
							Case "/NETCLIENT", "-NETCLIENT"
								NetListen = Args(i + 1)
								i = i + 2
							' An unknown switch ends parsing. The message box below shows it, and
							' the rest of startup, including focusing the log, is skipped.
							Case Else
								Throw New InvalidOperationException(String.Format(App.ICul, App.L.Item("MainForm.Error.UnknownArgument"), Args(i)))
						End Select
					Loop
				ElseIf Args.Length = 2 Then
					If File.Exists(Args(1)) Then
						' A file that fails to load is ignored without a message.
						Try
							App.Data.LoadFromXml(Args(1))
							Me.Chart.Update()
							Me.UpdateLabels()
							Me.ResetListview()
						Catch
						End Try
					End If
				End If

				' With /NETCLIENT only the network link is made; /DEVICE, /CONNECT and /NETSERVER
				' are not acted on.
				If String.IsNullOrEmpty(NetListen) Then
					Const Bindings As BindingFlags = BindingFlags.CreateInstance Or BindingFlags.Public Or BindingFlags.Instance
					Const CallConvs As CallingConventions = CallingConventions.Any
					Dim FrameType As Type
					If Not String.IsNullOrEmpty(RemoteComPort) Then
						' The /DEVICE value names a type in the DMM.DataFrames namespace; for
						' example, /DEVICE X looks up DMM.DataFrames.X. The type needs a public
						' instance constructor taking one Byte() argument, which is called with an
						' empty array to get the object for App.Device.
						FrameType = Assembly.GetExecutingAssembly().GetType("DMM.DataFrames." & RemoteComPort)
						If FrameType Is Nothing Then
							Throw New InvalidOperationException(String.Format(App.ICul, App.L.Item("MainForm.Error.UnknownDevice"), RemoteComPort))
						End If
						Dim Ctor As ConstructorInfo = FrameType.GetConstructor(Bindings, Nothing, CallConvs, {GetType(Byte())}, Nothing)
						If Ctor Is Nothing Then
							Throw New InvalidOperationException(String.Format(App.ICul, App.L.Item("MainForm.Error.UnknownDevice"), RemoteComPort))
						Else
							App.Device = DirectCast(Ctor.Invoke(New Object() {New Byte() {}}), DataFrame)
							' Swaps in the LCD that matches the chosen frame type before anything
							' is shown.
							Me.CheckLCD(FrameType.FullName)
						End If
					End If

					If ConnectNow Then
						' A COM port wins over /NETCONNECT, and without either the empty string
						' selects USB HID in ConnectDevice. For example, /COMPORT COM3 gives
						' "COM3," followed by the device's ComSettings.
						If Not String.IsNullOrEmpty(ComPort) Then
							Me.ConnectDevice(ComPort & "," & App.Device.ComSettings)
						ElseIf Not String.IsNullOrEmpty(NetConnect) Then
							Me.ConnectDevice(NetConnect)
						Else
							Me.ConnectDevice("")
						End If
						If Not App.Connection Is Nothing Then Me.UpdateWarnRegion(WarnState.NoWarn, 0)
					End If

					If Not String.IsNullOrEmpty(Server) Then
						' The value must be host:port. Without a colon, sServer(1) raises
						' IndexOutOfRangeException, and a port that is no number
						' InvalidCastException; both are reported below.
						Dim sServer() As String = Server.Split(CChar(":"))

						' Split cuts at every colon and only the first two parts are used, so
						' "name:5000:x" still gives port 5000.
						App.Server = New Network.Server(sServer(0), CInt(sServer(1)))
					End If
				Else
					Me.ConnectNetwork(NetListen)
				End If

			Catch ex As InvalidOperationException
				' Each of the three failures ends startup after one message and leaves any
				' connection already made in place.
				MsgBox(String.Format(App.ICul, App.L.Item("MainForm.Error.ArgumentError"), ex.Message), MsgBoxStyle.Critical)
				Exit Sub
			Catch ex As IndexOutOfRangeException
				MsgBox(String.Format(App.ICul, App.L.Item("MainForm.Error.ArgumentError"), ex.Message), MsgBoxStyle.Critical)
				Exit Sub
			Catch ex As InvalidCastException
				MsgBox(String.Format(App.ICul, App.L.Item("MainForm.Error.ArgumentError"), ex.Message), MsgBoxStyle.Critical)
				Exit Sub
			End Try

			' Reached only when the arguments were handled without error.
			Me.lvLog.Focus()
		End Sub

		Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
			' The question is asked only when data is unsaved; No is the default button and
			' cancels closing.
			If Me.UnsavedData AndAlso MsgBox(App.L.Item("MainForm.Warning.UnsavedLog"), MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then
				e.Cancel = True
				Exit Sub
			End If

			' Switching auto-save off here writes App.Data one last time before the connection is
			' closed.
			If Me.MenuFileAutoSave.Checked Then
				Me.MenuFileAutoSave_Click(sender, e)
			End If
			' Also stops any running server.
			Me.DisconnectDevice()
		End Sub

		#End Region

		#Region "LogEvents"
		Private Sub lvLog_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles lvLog.Resize
			' Keeps the last row in view when the list was scrolled to the bottom, reusing the
			' flag cached by AutoScrollEnabled.
			If Me.LogAutoScroll AndAlso (Me.lvLog.Items.Count > 0) Then
				Me.lvLog.EnsureVisible(Me.lvLog.Items.Count - 1)
			End If
			Dim c As Integer = Me.lvLog.ClientSize.Width
			Me.lvLog.BeginUpdate()
			' Columns share the client width by fixed fractions, and the last one takes the
			' remainder, so rounding never leaves a gap. For 500 pixels without secondary values
			' the widths are 100, 200, 125 and 75; with them they are 100, 150, 75, 50, 75 and 50.
			If App.Data Is Nothing OrElse App.Data.ContainsSecondary = False Then
				Me.chDummy.Width = 0
				Me.chIndex.Width = CInt(c * 0.2)
				Me.chTime.Width = CInt(c * 0.4)
				Me.chValue.Width = CInt(c * 0.25)
				Me.chUnit.Width = c - (Me.chIndex.Width + Me.chTime.Width + Me.chValue.Width)
				Me.chSecValue.Width = 0
				Me.chSecUnit.Width = 0
			Else
				Me.chDummy.Width = 0
				Me.chIndex.Width = CInt(c * 0.2)
				Me.chTime.Width = CInt(c * 0.3)
				Me.chValue.Width = CInt(c * 0.15)
				Me.chUnit.Width = CInt(c * 0.1)
				Me.chSecValue.Width = CInt(c * 0.15)
				Me.chSecUnit.Width = c - (Me.chIndex.Width + Me.chTime.Width + Me.chValue.Width + Me.chUnit.Width + Me.chSecValue.Width)
			End If
			Me.lvLog.EndUpdate()
		End Sub
		#End Region

		#Region "Functions"
		''' <summary>
		''' The values come in blocks of 16: connection and no-data states, progress states, trigger
		''' waits and pause. UpdateWarnRegion picks the texts for each member and throws for any
		''' other value.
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
			TriggerRegion = 35
			Paused = 48
		End Enum

		''' <summary>
		''' Applies every text for the current language and the window title, and is called again
		''' after a language change. The title and the device entry read App.Device.Model.
		''' </summary>
		Private Sub SetText()
			If Not App.Connection Is Nothing Then
				Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.ConnectedWith") & App.Device.Model
			Else
				Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.NotConnected")
			End If

			Me.MenuFile.Text = App.L.Item("MainForm.Menu.File")
			Me.MenuFileNew.Text = App.L.Item("MainForm.Menu.FileNew")
			Me.MenuFileOpen.Text = App.L.Item("MainForm.Menu.FileOpen")
			Me.MenuFileSave.Text = App.L.Item("MainForm.Menu.FileSave")
			Me.MenuFileAutoSave.Text = App.L.Item("MainForm.Menu.FileAutoSave")
			Me.MenuFileLanguage.Text = App.L.Item("MainForm.Menu.FileLanguage")
			Me.MenuFileExit.Text = App.L.Item("MainForm.Menu.FileExit")

			Me.MenuConnection.Text = App.L.Item("MainForm.Menu.Connection")
			' Underscores in the model name are shown as spaces.
			Me.MenuConnectionDevice.Text = String.Format(App.ICul, App.L.Item("MainForm.Menu.ConnectionDevice"), App.Device.Model.Replace("_"c, " "c))
			Me.MenuConnectionDisConnect.Text = App.L.Item("MainForm.Menu.ConnectionUsb")
			Me.MenuConnectionConnectServer.Text = App.L.Item("MainForm.Menu.ConnectionConnectServer")
			Me.MenuConnectionStartStopServer.Text = App.L.Item("MainForm.Menu.ConnectionServer")

			Me.MenuAdvanced.Text = App.L.Item("MainForm.Menu.Advanced")
			Me.MenuAdvancedManual.Text = App.L.Item("MainForm.Menu.AdvancedManual")
			Me.MenuAdvancedAlert.Text = App.L.Item("MainForm.Menu.AdvancedAlert")
			Me.MenuAdvancedTrigger.Text = App.L.Item("MainForm.Menu.AdvancedTrigger")
			Me.MenuAdvancedMinMax.Text = App.L.Item("MainForm.Menu.AdvancedRange")
			Me.MenuAdvancedInterval.Text = App.L.Item("MainForm.Menu.AdvancedInterval")
			Me.MenuAdvancedTimeRegion.Text = App.L.Item("MainForm.Menu.AdvancedRegion")

			Me.MenuPause.Text = App.L.Item("MainForm.Menu.Pause")
			Me.MenuRemoteControl.Text = App.L.Item("MainForm.Menu.RemoteControl")

			Me.MenuHelp.Text = App.L.Item("MainForm.Menu.Help")
			Me.MenuHelpHelp.Text = App.L.Item("MainForm.Menu.HelpHelp")
			Me.MenuHelpAbout.Text = App.L.Item("MainForm.Menu.HelpAbout")

			Me.lblActualText.Text = App.L.Item("MainForm.Info.Actual")
			Me.lblMinText.Text = App.L.Item("MainForm.Info.Min")
			Me.lblMaxText.Text = App.L.Item("MainForm.Info.Max")
			Me.lblAvgText.Text = App.L.Item("MainForm.Info.Avg")
			Me.lblAvg1minText.Text = App.L.Item("MainForm.Info.Avg1Min")

			Me.UpdateWarnRegion(WarnState.NotConnected, 0)
			Me.btnTrigger.Text = App.L.Item("MainForm.ManualTrigger")

			Me.chIndex.Text = App.L.Item("MainForm.Log.Index")
			Me.chTime.Text = App.L.Item("MainForm.Log.Time")
			Me.chValue.Text = App.L.Item("MainForm.Log.Value")
			Me.chUnit.Text = App.L.Item("MainForm.Log.Unit")
			' The secondary columns reuse the primary headings.
			Me.chSecValue.Text = App.L.Item("MainForm.Log.Value")
			Me.chSecUnit.Text = App.L.Item("MainForm.Log.Unit")

			' The LCD and the chart set their own texts.
			Me.Lcd.SetText()
			Me.Chart.SetText()

			Me.LogContextAutoScroll.Text = App.L.Item("MainForm.Log.AutoScroll")
			Me.LogContextClearSelection.Text = App.L.Item("MainForm.Log.ClearSelection")
			Me.LogContextSaveSelection.Text = App.L.Item("MainForm.Log.SaveSelected")
		End Sub
		#End Region

		#Region "TriggerEvents"
		Private Sub btnTrigger_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTrigger.Click
			' Logs App.LastFrame, the newest frame that Connection_DataRecieved kept while
			' ManualTrigger is on, and pushes it to server clients just like an automatic entry.
			App.Data.AddEntry(App.LastFrame)
			Me.UpdateListview(App.LastFrame)
			Me.Chart.Update()
			If Not App.Server Is Nothing Then
				App.Server.SendUpdate()
			End If
		End Sub
		#End Region

		#Region "ChartEvents"
		Private Sub Chart_DetailsViewChanged(ByVal sender As Object, ByVal e As DetailsViewChangedEventArgs) Handles Chart.DetailsViewChanged
			' A negative index means the chart no longer shows a detail range, so the selection is
			' cleared and the list goes to its end.
			If (e.StartIndex < 0) OrElse (e.EndIndex < 0) Then
				Me.lvLog.SelectedIndices.Clear()
				Me.lvLog.EnsureVisible(Me.lvLog.Items.Count - 1)
			Else
				Me.lvLog.BeginUpdate()
				Me.lvLog.SelectedIndices.Clear()
				' Otherwise the range is selected, clamped to the rows that exist; StartIndex 5
				' and EndIndex 120 with 100 rows selects 5 to 99. Scrolling to the top first makes
				' the last EnsureVisible bring the end of the range into view from above.
				For i As Integer = Math.Max(0, e.StartIndex) To Math.Min(e.EndIndex, Me.lvLog.Items.Count - 1)
					Me.lvLog.SelectedIndices.Add(i)
				Next i
				Me.lvLog.EnsureVisible(0)
				Me.lvLog.EnsureVisible(Math.Min(e.EndIndex, Me.lvLog.Items.Count - 1))
				Me.lvLog.EndUpdate()
			End If
		End Sub
		#End Region

		#Region "AutoSave"
		Private Sub AutoSaveTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoSaveTimer.Tick
			' Overwrites the same file with all of App.Data on every tick.
			If Not App.Data Is Nothing Then
				App.Data.SaveAsXml(Me.AutoSaveFile)
			End If
		End Sub
		#End Region

		#Region "ConnectionEvents"
		Private Sub Connection_Connected(ByVal sender As Object, ByVal e As EventArgs)
			' A new connection may warn about the battery again. The title uses the name the
			' connection reports, not App.Device.Model.
			Me.LowBattShown = False
			Me.UpdateWarnRegion(WarnState.NoWarn, 0)
			Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.ConnectedWith") & " " & App.Connection.DeviceName
		End Sub

		Private Sub Connection_DataRecieved(ByVal sender As Object, ByVal e As DataRecievedEventArgs)
			' Every frame counts as unsaved data, even one dropped by the filters below.
			Me.UnsavedData = True
			Dim StartUpdate As Boolean = False

			' The frame's own type decides the LCD, so a device sending a different frame type
			' gets a matching display.
			Me.CheckLCD(e.Data.GetType().FullName)

			' A change of unit starts a new store and drops this frame. With a log in V, a frame
			' in A replaces App.Data, sets App.LastUnit to A and returns; the next frame in A is
			' logged.
			If Not Me.CheckFrameUnit(e.Data.Primary.Unit) Then
				Exit Sub
			End If

			' The actual value and the LCD update before any filter, so they follow the device
			' even while paused or waiting. Min, max and averages come from App.Data and change
			' only when a frame is logged.
			Me.UpdateLabels(e.Data)

			Me.Lcd.Data = e.Data

			If e.Data.Batt AndAlso Not Me.LowBattShown Then
				Me.LowBattShown = True
				Helper.ShowExclaimation(String.Format(App.SCul, App.L.Item("MainForm.Warning.BattEmpty"), DateTime.Now))
			End If

			' Returning before App.LastFrame is set means the first frame after a pause is
			' compared with the last frame before it.
			If Me.Pause Then
				Return
			End If

			' Trigger.Check gets the previous and the current value, so the alert needs one
			' earlier frame. ShowAlert clears AlertTrigger, so the alert fires once.
			If Not App.LastFrame Is Nothing Then
				If Not Me.AlertTrigger Is Nothing Then
					If Me.AlertTrigger.Check(App.LastFrame.Primary.UnitValue, e.Data.Primary.UnitValue) Then
						Me.ShowAlert(e.Data)
					End If
				End If
			End If

			' Manual mode stops here: nothing is logged, but btnTrigger can log this frame.
			If Me.ManualTrigger Then
				App.LastFrame = e.Data
				Exit Sub
			End If

			' Time-window test on the time of day only. tTime drops the date and milliseconds and
			' places hour, minute and second on 1 January of year 1 for the comparison.
			If (Not Me.StartTime = Date.MinValue) OrElse (Not Me.EndTime = Date.MinValue) Then
				Dim bTime As Date = Date.Now
				Dim tTime As Date = New Date(1, 1, 1, bTime.Hour, bTime.Minute, bTime.Second)
				Dim ST As Date = Me.StartTime
				Dim ET As Date = Me.EndTime

				' An end before the start means the window spans midnight, and it is cut to the
				' half containing now. For 22:00 to 06:00: at 23:30 the end becomes 23:59:59.999
				' and the frame is inside; at 03:00 the start becomes 00:00 and it is inside; at
				' 12:00 the end becomes 23:59:59.999 and 12:00 < 22:00 drops it. With only
				' StartTime set, the window runs from it to midnight; with only EndTime set, it
				' runs from midnight to it.
				If Me.EndTime < Me.StartTime Then
					If tTime > Me.EndTime Then
						ET = New Date(1, 1, 1, 23, 59, 59, 999)
					ElseIf tTime < Me.StartTime Then
						ST = New Date(1, 1, 1, 0, 0, 0, 0)
					End If
				End If

				' Frames outside the window still become App.LastFrame, so the triggers later
				' compare against the newest reading.
				If tTime < ST OrElse tTime > ET Then
					App.LastFrame = e.Data
					Me.UpdateWarnRegion(WarnState.TriggerRegion, 0)
					Exit Sub
				Else
					' StartUpdate makes the end of this method leave the warning area as it is
					' instead of hiding it.
					StartUpdate = True
				End If
			End If

			' Interval mode logs a frame only once the last logged entry is at least
			' IntervalTrigger old. With 10 seconds and a last entry at 12:00:00, a frame at
			' 12:00:07 is dropped and one at 12:00:10.5 is logged. An empty store always takes the
			' first frame, and the notice shows the due time computed from the entry logged before
			' this frame.
			If Me.IntervalTrigger <> TimeSpan.Zero AndAlso App.Data.Count > 0 Then
				Me.UpdateWarnRegion(WarnState.TriggerIntervall, 0)
				Dim bFrame As DataStore.DataEntry = App.Data.Item(App.Data.Count - 1)
				If Date.Compare(bFrame.DateTime.Add(Me.IntervalTrigger), Date.Now) > 0 Then
					App.LastFrame = e.Data
					Exit Sub
				End If
				StartUpdate = True
			End If

			' Until StartTrigger fires on the change from the previous frame to this one, frames
			' are held back with a waiting notice. When it fires it is cleared, this frame is
			' logged and later frames pass freely.
			If Not App.LastFrame Is Nothing Then
				If Not Me.StartTrigger Is Nothing Then
					If Me.StartTrigger.Check(App.LastFrame.Primary.UnitValue, e.Data.Primary.UnitValue) Then
						Me.StartTrigger = Nothing
					Else
						App.LastFrame = e.Data
						Me.UpdateWarnRegion(WarnState.TriggerAuto, 0)
						Exit Sub
					End If
				End If
			End If

			' Range filter, active only when MinValue < MaxValue and compared against UnitValue.
			' With bounds 1 and 5, a value of 0.5 or 6 is dropped and 3 is logged.
			If Me.MinValue < Me.MaxValue Then
				If (e.Data.Primary.UnitValue > Me.MaxValue) OrElse (e.Data.Primary.UnitValue < Me.MinValue) Then
					App.LastFrame = e.Data
					Me.UpdateWarnRegion(WarnState.TriggerRange, 0)
					Exit Sub
				End If
			End If

			' Accepted frame: the store, the list, the chart and the server clients all get it.
			App.LastFrame = e.Data
			App.Data.AddEntry(e.Data)
			Me.UpdateListview(e.Data)
			Me.Chart.Update()
			If Not StartUpdate Then
				Me.UpdateWarnRegion(WarnState.NoWarn, 0)
			End If
			If Not App.Server Is Nothing Then
				App.Server.SendUpdate()
			End If
		End Sub

		Private Sub Connection_StoreRecieved(ByVal sender As Object, ByVal e As StoreRecievedEventArgs)
			' A store received from the connection replaces App.Data as a whole. App.LastUnit is
			' taken from its last entry, so the next live frame with that unit is appended rather
			' than starting a new store.
			Me.UnsavedData = True

			App.Data = e.Data
			App.LastUnit = e.Data.Item(e.Data.Count - 1).Unit
			' ForceRedraw makes the chart draw the new store in full, and then the log is rebuilt
			' from it.
			Me.Chart.ForceRedraw = True
			Me.Chart.Update()
			Me.ResetListview()
		End Sub

		Private Sub Connection_PacketLost(ByVal sender As Object, ByVal e As PacketLostEventArgs)
			Helper.ShowExclaimation(String.Format(App.ICul, App.L.Item("MainForm.PacketLoss"), e.Missing))
		End Sub

		Private Sub Connection_Disconnected(ByVal sender As Object, ByVal e As EventArgs)
			' Runs both when the connection raises Disconnected and when DisconnectDevice calls
			' it. The server is stopped through its menu handler, whose dispose branch runs
			' because App.Server is set.
			Me.Lcd.Data = Nothing
			Me.lblActual.Text = "-.---"
			Me.UpdateWarnRegion(WarnState.NotConnected, 0)
			If Not App.Server Is Nothing Then
				Me.MenuConnectionStartStopServer_Click(sender, e)
			End If
			' App.Connection is still set here only when the connection ended by itself. It is
			' then closed and disposed, errors from an already disposed object are ignored, and
			' the reference is cleared in any case.
			If Not App.Connection Is Nothing Then
				Try
					If App.Connection.IsConnected Then
						App.Connection.Disconnect()
					End If
					App.Connection.Dispose()
				Catch ex As ObjectDisposedException
				Catch ex As NullReferenceException
				Finally
					App.Connection = Nothing
				End Try
			End If
			Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.NotConnected")
		End Sub

		Private Sub Connection_NoDataReceived(ByVal sender As Object, ByVal e As System.EventArgs)
			' Ignored while ResetListview rebuilds the log.
			If Me.HideNoData Then
				Exit Sub
			End If

			Me.lblActual.Text = "-.---"

			' A network link gets its own message.
			If TypeOf App.Connection Is Connection.Network Then
				Me.UpdateWarnRegion(WarnState.NoDataNetwork, 0)
			Else
				Me.UpdateWarnRegion(WarnState.NoData, 0)
			End If

			Me.lblWarning1.Visible = True
			Me.lblWarning2.Visible = True
		End Sub

		''' <summary>
		''' Last whole percent shown while a network link loads data.
		''' </summary>
		Private ConnectProgress As Integer
		Private Sub Connection_ProgressChanged(ByVal Sender As Object, ByVal e As Network.ProgressEventArgs)
			' CInt rounds, so 12.3 and 12.4 both give 12 and cause only one update. This matters
			' because UpdateWarnRegion calls DoEvents on every call.
			Dim p = CInt(e.Percent)
			If Not Me.ConnectProgress = p Then
				Me.UpdateWarnRegion(WarnState.Connecting, p)
				Me.ConnectProgress = p
			End If
		End Sub
		#End Region

		#Region "FileEvents"
		Private Sub MenuFileNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileNew.Click
			' Auto-save is switched off and on again: switching it off writes the old log to its
			' file, and switching it on starts a new timestamped file for the empty log.
			If Me.MenuFileAutoSave.Checked Then
				Me.MenuFileAutoSave_Click(sender, e)
				Me.MenuFileAutoSave_Click(sender, e)
			End If
			Me.UnsavedData = False
			Me.HadSecondary = False
			App.Data.Clear()
			Me.lblActual.Text = "-.---"
			Me.lblMin.Text = "-.---"
			Me.lblMax.Text = "-.---"
			Me.lblAvg.Text = "-.---"
			Me.lblAvg1min.Text = "-.---"
			Me.Chart.Update()
			Me.lvLog.Items.Clear()
			' Recomputes the column widths for the emptied store.
			Me.lvLog_Resize(sender, e)
		End Sub


		Private Sub MenuFileOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileOpen.Click
			Using OFD As New OpenFileDialog
				' OpenFilter drops the second filter pair, so index 1 and 2 load XML and index 3
				' loads the other format.
				OFD.Filter = [OpenFilter]()
				OFD.FilterIndex = 1

				If OFD.ShowDialog = DialogResult.OK Then
					' An open connection is closed first so live frames do not mix with the loaded
					' log.
					If Not App.Connection Is Nothing Then
						Me.MenuConnectionDisConnect_Click(sender, e)
					End If
					Me.UpdateWarnRegion(WarnState.Loading, 0)
					Select Case OFD.FilterIndex
						Case 1, 2
							App.Data.LoadFromXml(OFD.FileName)
						Case 3
							App.Data.LoadFromP4075(OFD.FileName)
					End Select
					' The chart, the labels and the log are rebuilt from the loaded store;
					' ResetListview also clears the loading notice.
					Me.Chart.Update()
					Me.UpdateLabels()
					Me.ResetListview()
				End If
			End Using
		End Sub

		Private Sub MenuFileSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileSave.Click
			Using SFD As New SaveFileDialog
				' Index 1 and 2 save XML, 3 saves CSV and 4 saves text; only a completed save
				' clears UnsavedData.
				SFD.Filter = [SaveFilter]()
				SFD.FilterIndex = 1

				If SFD.ShowDialog = DialogResult.OK Then
					Select Case SFD.FilterIndex
						Case 1, 2
							App.Data.SaveAsXml(SFD.FileName)
						Case 3
							App.Data.SaveAsCsv(SFD.FileName)
						Case 4
							App.Data.SaveAsTxt(SFD.FileName)
						Case Else
							Throw New Exception("Whoops! Unsupported file type selected!")
					End Select
					Me.UnsavedData = False
				End If
			End Using
		End Sub

		Private Sub MenuFileAutoSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileAutoSave.Click
			' Checked means auto-save is running: the timer stops, App.Data is written once more
			' and the timer is disposed.
			If Me.MenuFileAutoSave.Checked Then
				Me.AutoSaveTimer.Enabled = False
				Me.AutoSaveTimer_Tick(sender, e)
				Me.AutoSaveTimer.Dispose()
			Else
				' Unchecked: the file is named from the current time as
				' DMMTool_yyyy_MM_dd_HH_mm_ss.xml on the desktop, and a new timer starts. Because
				' Handles AutoSaveTimer.Tick needs a WithEvents field, assigning the new Timer
				' moves the Tick handler to it.
				Me.AutoSaveFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "DMMTool_" & DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss") & ".xml")
				Me.AutoSaveTimer = New Timer
				Me.AutoSaveTimer.Interval = AutoSaveInterval
				Me.AutoSaveTimer.Enabled = True
			End If

			' The check mark flips last, so calling this twice stops and restarts auto-save, as
			' several callers do.
			Me.MenuFileAutoSave.Checked = Not Me.MenuFileAutoSave.Checked
		End Sub

		Private Sub MenuFileLanguage_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileLanguage.Popup
			' Each time the submenu opens, the old entries are unhooked and disposed before the
			' list is rebuilt.
			For Each Item As MenuItem In Me.MenuFileLanguage.MenuItems
				If Item Is Nothing Then Continue For
				RemoveHandler Item.Click, AddressOf MenuFileLanguageItem_Click
				Item.Dispose()
			Next Item
			Me.MenuFileLanguage.MenuItems.Clear()

			For Each Lang As String In App.L.Languages
				' An empty language name is listed as en.
				If Lang = "" Then
					Lang = "en"
				End If
				Dim Entry As New MenuItem
				' The item text starts with the language code; MenuFileLanguageItem_Click reads it
				' back from there.
				Entry.Text = Lang & " (" & CultureInfo.GetCultureInfo(Lang).DisplayName & ")"
				If App.L.Language = Lang Then
					Entry.Checked = True
				End If

				AddHandler Entry.Click, AddressOf Me.MenuFileLanguageItem_Click

				Me.MenuFileLanguage.MenuItems.Add(Entry)
			Next
		End Sub

		Private Sub MenuFileLanguageItem_Click(ByVal sender As Object, ByVal e As EventArgs)
			' Only the first two characters of the item text are taken as the language code;
			' SetText then reapplies all texts.
			Dim Lang As String = DirectCast(sender, MenuItem).Text.Substring(0, 2)
			App.L.Language = Lang
			Me.SetText()
		End Sub

		Private Sub MenuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileExit.Click
			' Application.Exit still raises FormClosing, so the unsaved-data question and the
			' final auto-save apply.
			Application.Exit()
		End Sub
		#End Region

		#Region "ConnectionMenu"
		Private Sub MenuConnection_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnection.Popup
			Dim Connected As Boolean = Not App.Connection Is Nothing
			Dim InServerMode As Boolean = Not App.Server Is Nothing

			' The device can be chosen only while disconnected.
			Me.MenuConnectionDevice.Enabled = Not Connected
			Me.MenuConnectionDevice.Text = String.Format(App.ICul, App.L.Item("MainForm.Menu.ConnectionDevice"), App.Device.Model.Replace("_"c, " "c))

			If Connected Then
				Me.MenuConnectionDisConnect.Text = App.L.Item("MainForm.Menu.ConnectionDisconnect")
			Else
				Me.MenuConnectionDisConnect.Text = App.L.Item("MainForm.Menu.ConnectionConnect")
			End If
			' While connected and serving clients, disconnecting is disabled; the server must be
			' stopped first.
			Me.MenuConnectionDisConnect.Enabled = Not (Connected AndAlso InServerMode)

			' Devices with a serial connection get a placeholder child, so the item becomes a
			' submenu and MenuConnectionDisConnect_Popup fills in the choices. Without one, or
			' while connected, the item has no children and a click goes to
			' MenuConnectionDisConnect_Click.
			If (App.Device.Connection And ConnectionType.Serial) <> 0 Then
				Me.MenuConnectionDisConnect.MenuItems.Clear()
				Me.MenuConnectionDisConnect.MenuItems.Add("dummy")
			Else
				Me.MenuConnectionDisConnect.MenuItems.Clear()
			End If

			If Not App.Connection Is Nothing Then
				Me.MenuConnectionDisConnect.MenuItems.Clear()
			End If

			Me.MenuConnectionConnectServer.Enabled = Not Connected

			If InServerMode Then
				' The stop text shows the number of connected clients.
				Me.MenuConnectionStartStopServer.Text = String.Format(App.SCul, App.L.Item("MainForm.Menu.ConnectionCloseServer"), App.Server.ClientCount)
			Else
				Me.MenuConnectionStartStopServer.Text = App.L.Item("MainForm.Menu.ConnectionServer")
			End If
			' A server can only be started while connected to a device, not while connected to
			' another server.
			Me.MenuConnectionStartStopServer.Enabled = (Connected AndAlso Not (TypeOf App.Connection Is Connection.Network))
		End Sub

		Private Sub MenuConnectionDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnectionDevice.Click
			' On OK the chosen device replaces App.Device, and the LCD is switched to match its
			' frame type.
			Using DD As New DeviceDialog
				DD.Device = App.Device
				If DD.ShowDialog = DialogResult.OK Then
					App.Device = DD.Device
					Me.CheckLCD(DD.Device.GetType().FullName)
				End If
			End Using
		End Sub

		Private Sub MenuConnectionDisConnect_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionDisConnect.Popup
			' Lists USB and LAN… first when the device supports them, then every serial port. A
			' trailing " ()" is removed, so "COM3 ()" becomes "COM3"; descriptions in brackets
			' stay in the text and are cut off on click.
			If ((App.Device.Connection And ConnectionType.Serial) <> 0) AndAlso App.Connection Is Nothing Then
				Me.MenuConnectionDisConnect.MenuItems.Clear()
				If ((App.Device.Connection And ConnectionType.UsbHid) <> 0) Then
					Me.MenuConnectionDisConnect.MenuItems.Add(New MenuItem("USB", AddressOf Me.MenuConnectionConnectItem_Click))
				End If
				If ((App.Device.Connection And ConnectionType.UdpNetwork) <> 0) Then
					Me.MenuConnectionDisConnect.MenuItems.Add(New MenuItem("LAN…", AddressOf Me.MenuConnectionConnectItem_Click))
				End If

				For Each ComPort As String In Serial.ComPorts
					If ComPort.EndsWith(" ()", StringComparison.Ordinal) Then
						ComPort = ComPort.Substring(0, ComPort.Length - 3)
					End If

					Me.MenuConnectionDisConnect.MenuItems.Add(New MenuItem(ComPort, AddressOf Me.MenuConnectionConnectItem_Click))
				Next ComPort

				' When nothing is available, a disabled entry says so.
				If Me.MenuConnectionDisConnect.MenuItems.Count = 0 Then
					Dim NoPort As New MenuItem
					NoPort.Text = App.L.Item("MainForm.Menu.ConnectionRs232NotFound")
					NoPort.Enabled = False
					Me.MenuConnectionDisConnect.MenuItems.Add(NoPort)
				End If
			Else
				Me.MenuConnectionDisConnect.MenuItems.Clear()
			End If
		End Sub

		Private Sub MenuConnectionConnectItem_Click(ByVal sender As Object, ByVal e As EventArgs)
			' Restarting auto-save gives the new connection its own file.
			If Me.MenuFileAutoSave.Checked Then
				Me.MenuFileAutoSave_Click(sender, e)
				Me.MenuFileAutoSave_Click(sender, e)
			End If

			Dim ComPort As String = DirectCast(sender, MenuItem).Text

			' The text up to " (" is the port, so "COM4 (adapter)" gives "COM4".
			If ComPort.Contains("(") Then
				ComPort = ComPort.Substring(0, ComPort.IndexOf(" (", StringComparison.Ordinal))
			End If

			' USB maps to the empty connection string, LAN… to the settings from the network
			' dialog, and anything else to the port joined with the device's serial settings.
			If ComPort = "USB" Then
				Me.ConnectDevice("")
			ElseIf ComPort = "LAN…" Then
				Using ND As New NetworkDialog()
					ND.Settings = App.Device.LanSettings
					If ND.ShowDialog = DialogResult.OK Then
						Me.ConnectDevice(ND.Settings)
					End If
				End Using
			Else
				Me.ConnectDevice(ComPort & "," & App.Device.ComSettings)
			End If
		End Sub

		''' <summary>
		''' This click only arrives when the item has no children: while connected, or for a device
		''' without a serial connection.
		''' </summary>
		Private Sub MenuConnectionDisConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuConnectionDisConnect.Click
			Dim Connected As Boolean = Not App.Connection Is Nothing

			If Connected Then
				Me.DisconnectDevice()
				Me.MenuRemoteControl.Visible = False
			Else
				' Only a device whose Connection is exactly UsbHid connects from here.
				Select Case App.Device.Connection
					Case ConnectionType.UsbHid
						Me.ConnectDevice("")
				End Select
			End If
		End Sub

		Private Sub MenuConnectionConnectServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionConnectServer.Click
			Using csd As New ConnectServerDialog
				If csd.ShowDialog = DialogResult.OK Then
					' The notice shows while connecting; ConnectNetwork then moves on to the
					' progress states.
					Me.UpdateWarnRegion(WarnState.BeginConnect, 0)
					' The port is formatted with App.ICul and appended after a colon, the form
					' ConnectNetwork expects.
					Dim Address As String = csd.IFaceIP & ":" & csd.Port.ToString(App.ICul)
					Me.ConnectNetwork(Address)
				End If
			End Using
		End Sub

		Private Sub MenuConnectionStartStopServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionStartStopServer.Click
			If App.Server Is Nothing Then
				' Errors from the dialog or from starting the server are shown, and App.Server
				' then stays Nothing.
				Try
					Using SSD As New StartServerDialog
						If SSD.ShowDialog = DialogResult.OK Then
							App.Server = New Network.Server(SSD.IFaceIP, SSD.Port)
						End If
					End Using
				Catch ex As Exception
					MsgBox(App.L.Item("MainForm.Menu.ConnectionServerError") & vbNewLine & ex.Message, MsgBoxStyle.Critical)
				End Try
				' Warns if a filter is already active that would hold back updates to clients.
				Me.CheckServerWithTrigger()
			Else
				Try
					' Errors during disposal are ignored, and App.Server is cleared in any case.
					App.Server.Dispose()
				Catch
				End Try
				App.Server = Nothing
			End If
		End Sub
		#End Region

		#Region "AdvancedMenu"
		Private Sub MenuAdvanced_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvanced.Popup
			' The check marks mirror the fields, and the click handlers read them: clicking a
			' checked item switches it off, and clicking an unchecked one opens its dialog.
			Me.MenuAdvancedAlert.Checked = Not Me.AlertTrigger Is Nothing
			Me.MenuAdvancedManual.Checked = Me.ManualTrigger
			Me.MenuAdvancedTrigger.Checked = Not Me.StartTrigger Is Nothing
			' Min = Max means the range is off. The time window counts as set while either time is.
			Me.MenuAdvancedMinMax.Checked = Not (Me.MinValue = Me.MaxValue)
			Me.MenuAdvancedInterval.Checked = (Me.IntervalTrigger <> TimeSpan.Zero)
			Me.MenuAdvancedTimeRegion.Checked = Not (Me.StartTime = Date.MinValue AndAlso Me.EndTime = Date.MinValue)
		End Sub

		Private Sub MenuAdvancedAlert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedAlert.Click
			' The alert is not part of CheckServerWithTrigger because it never holds back frames.
			If Me.MenuAdvancedAlert.Checked Then
				Me.AlertTrigger = Nothing
			Else
				Using AD As New AlertDialog
					AD.Trigger = Me.AlertTrigger
					If AD.ShowDialog = DialogResult.OK Then
						Me.AlertTrigger = AD.Trigger
					End If
				End Using
			End If
		End Sub

		Private Sub MenuAdvancedManual_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedManual.Click
			' The warning area update shows or hides btnTrigger to match.
			Me.ManualTrigger = Not Me.ManualTrigger
			Me.UpdateWarnRegion(WarnState.NoWarn, 0)
			Me.CheckServerWithTrigger()
		End Sub

		Private Sub MenuAdvancedTrigger_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedTrigger.Click
			If Me.MenuAdvancedTrigger.Checked Then
				Me.StartTrigger = Nothing
			Else
				Using TD As New TriggerDialog
					' The dialog starts from the current trigger; Cancel leaves the setting as it
					' was.
					TD.Trigger = Me.StartTrigger
					If TD.ShowDialog = DialogResult.OK Then
						Me.StartTrigger = TD.Trigger
					End If
				End Using
				Me.CheckServerWithTrigger()
			End If
		End Sub

		Private Sub MenuAdvancedMinMax_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedMinMax.Click
			If Me.MenuAdvancedMinMax.Checked Then
				' Equal bounds switch the range filter off.
				Me.MinValue = 0
				Me.MaxValue = 0
			Else
				Using MMD As New RangeDialog
					MMD.MinValue = Me.MinValue
					MMD.MaxValue = Me.MaxValue

					If MMD.ShowDialog = DialogResult.OK Then
						Me.MinValue = MMD.MinValue
						Me.MaxValue = MMD.MaxValue
					End If
				End Using
				Me.CheckServerWithTrigger()
			End If
		End Sub

		Private Sub MenuAdvancedInterval_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedInterval.Click
			If Me.MenuAdvancedInterval.Checked Then
				Me.IntervalTrigger = TimeSpan.Zero
			Else
				Using ID As New IntervalDialog
					ID.Interval = Me.IntervalTrigger
					If ID.ShowDialog = DialogResult.OK Then
						Me.IntervalTrigger = ID.Interval
					End If
				End Using
				Me.CheckServerWithTrigger()
			End If
		End Sub

		Private Sub MenuAdvancedTimeRegion_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedTimeRegion.Click
			If Me.MenuAdvancedTimeRegion.Checked Then
				' Setting both times to Date.MinValue switches the window off.
				Me.StartTime = Date.MinValue
				Me.EndTime = Date.MinValue
			Else
				Using TRD As New TimeRegionDialog
					TRD.StartTime = Me.StartTime
					TRD.EndTime = Me.EndTime
					If TRD.ShowDialog = DialogResult.OK Then
						Me.StartTime = TRD.StartTime
						Me.EndTime = TRD.EndTime
					End If
				End Using
				Me.CheckServerWithTrigger()
			End If
		End Sub
		#End Region

		Private Sub MenuPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuPause.Click
			' The notice stays up while paused; resuming clears the warning area.
			Me.Pause = Not Me.Pause
			If Me.Pause Then
				Me.UpdateWarnRegion(WarnState.Paused, 0)
			Else
				Me.UpdateWarnRegion(WarnState.NoWarn, 0)
			End If
		End Sub

		Private Sub MenuHelpHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpHelp.Click
			' Each click opens another non-modal help window.
			Dim help As New HelpForm()
			help.Show()
		End Sub

		Private Sub MenuHelpAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpAbout.Click
			Using a As New AboutForm
				a.ShowDialog()
			End Using
		End Sub

		#Region "LogMenu"
		Private Sub LogContext_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles LogContext.Popup
			' The auto-scroll check shows whether the log is scrolled to its end right now; it is
			' a state of the list, not a setting.
			Me.LogContextAutoScroll.Checked = Me.AutoScrollEnabled()
			Me.LogContextClearSelection.Enabled = Me.lvLog.SelectedIndices.Count > 0
			Me.LogContextSaveSelection.Enabled = Me.lvLog.SelectedIndices.Count > 0
		End Sub

		Private Sub LogContextAutoScroll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextAutoScroll.Click
			' Scrolling to the last row turns auto-scroll on, since AutoScrollEnabled then finds
			' the list at its end.
			If Me.lvLog.Items.Count > 0 Then
				Me.lvLog.EnsureVisible(Me.lvLog.Items.Count - 1)
			End If
		End Sub

		Private Sub LogContextClearSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextClearSelection.Click
			Me.lvLog.SelectedIndices.Clear()
		End Sub

		Private Sub LogContextSaveSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextSaveSelection.Click
			Dim DS As DataStore
			' Saves the range from the first to the last selected row, including any rows between
			' them that are not selected.
			DS = App.Data.GetRegionData(Me.lvLog.SelectedIndices(0), Me.lvLog.SelectedIndices(Me.lvLog.SelectedIndices.Count - 1))
			Using SFD As New SaveFileDialog()
				SFD.Filter = [SaveFilter]()
				' The same file types as File > Save; this dialog starts on CSV.
				SFD.FilterIndex = 2
				If SFD.ShowDialog = DialogResult.OK Then
					Select Case SFD.FilterIndex
						Case 1
							DS.SaveAsXml(SFD.FileName)
						Case 2
							DS.SaveAsCsv(SFD.FileName)
						Case 3
							DS.SaveAsTxt(SFD.FileName)
						Case Else
							Throw New Exception("Whoops! Unsupported file type selected!")
					End Select
				End If
			End Using
		End Sub
		#End Region

		Private Sub CheckServerWithTrigger()
			' Warns when a server runs while any filter that drops frames is active. SendUpdate
			' runs only for logged frames, so clients then get fewer updates.
			If (Not App.Server Is Nothing) AndAlso (Me.ManualTrigger OrElse _
				(Not Me.StartTrigger Is Nothing) OrElse _
				(Not (Me.MinValue = Me.MaxValue)) OrElse _
				(Not (Me.IntervalTrigger = TimeSpan.Zero)) OrElse _
				Not (Me.StartTime = Date.MinValue AndAlso Me.EndTime = Date.MinValue)) Then
				Helper.ShowExclaimation(App.L.Item("MainForm.Warning.ServerWithTrigger"))
			End If
		End Sub

		#Region "Subs"
		Private Sub ShowAlert(ByVal Frame As DataFrame)
			' Cleared before the message so the alert fires once; it must be set again through the
			' menu.
			Me.AlertTrigger = Nothing
			Helper.ShowExclaimation(String.Format(App.SCul, App.L.Item("MainForm.Alert.AlertReached"), DateTime.Now, Frame.Primary.UnitValue, Frame.Primary.Unit))
		End Sub

		Private Sub ConnectDevice(ByVal ConnectionString As String)
			Try
				' An empty string means USB HID, allowed only when the device supports it;
				' otherwise DeviceNotFoundException(False) leads to the no-USB-device message. A
				' string starting with UDP selects UdpNet, and anything else selects Serial.
				If String.IsNullOrEmpty(ConnectionString) Then
					If (App.Device.Connection And ConnectionType.UsbHid) <> 0 Then
						App.Connection = New UsbHid(Me)
					Else
						Throw New DeviceNotFoundException(False)
					End If
				ElseIf ConnectionString.StartsWith("UDP") Then
					App.Connection = New UdpNet(Me)
				Else
					App.Connection = New Serial(Me)
				End If

				' Handlers are attached after Connect returns, so events raised during Connect are
				' not handled here.
				App.Connection.Connect(ConnectionString)
				' The device fills the remote-control menu, which is shown only if it has items.
				App.Device.CreateRemoteControlMenu(MenuRemoteControl)
				MenuRemoteControl.Visible = MenuRemoteControl.MenuItems.Count > 0

				AddHandler App.Connection.Connected, AddressOf Connection_Connected
				AddHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
				AddHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
				AddHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
				AddHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
				AddHandler App.Connection.StoreRecieved, AddressOf Connection_StoreRecieved
			Catch ex As DeviceNotFoundException
				' FoundAny tells a device in use apart from none found. Each handled failure shows
				' a message and calls DisconnectDevice, which clears App.Connection so the title
				' and warning below show the not-connected state. Any other exception is rethrown
				' after the same clean-up.
				If ex.FoundAny Then
					MsgBox(String.Format(App.ICul, App.L.Item("MainForm.Error.DeviceInUse"), App.Device.Model), MsgBoxStyle.Critical)
				Else
					MsgBox(App.L.Item("MainForm.Error.NoUsbDevice"), MsgBoxStyle.Critical)
				End If
				Me.DisconnectDevice()
			Catch ex As HidException
				MsgBox(String.Format(App.ICul, App.L.Item("MainForm.Error.DeviceInUse"), App.Device.Model), MsgBoxStyle.Critical)
				Me.DisconnectDevice()
			Catch ex As UnauthorizedAccessException
				MsgBox(String.Format(App.ICul, App.L.Item("MainForm.Error.DeviceInUse"), ConnectionString), MsgBoxStyle.Critical)
				Me.DisconnectDevice()
			Catch ex As SocketException
				MsgBox(String.Format(App.ICul, App.L.Item("MainForm.Error.DeviceInUse"), ConnectionString), MsgBoxStyle.Critical)
				Me.DisconnectDevice()
			Catch ex As IOException
				MsgBox(ex.Message, MsgBoxStyle.Critical)
				Me.DisconnectDevice()
			Catch ex As InvalidDeviceException
				MsgBox(App.L.Item("InvalidDevice"), MsgBoxStyle.Critical)
				Me.DisconnectDevice()
			Catch ex As TimeoutException
				MsgBox(App.L.Item("InvalidDevice"), MsgBoxStyle.Critical)
				Me.DisconnectDevice()
			Catch ex As Exception
				Me.DisconnectDevice()
				Throw
			End Try

			If Not App.Connection Is Nothing Then
				Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.ConnectedWith") & App.Device.Model
				Me.UpdateWarnRegion(WarnState.NoWarn, 0)
			Else
				Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.NotConnected")
				Me.UpdateWarnRegion(WarnState.NotConnected, 0)
			End If
		End Sub

		''' <summary>
		''' Follows the same pattern as ConnectDevice, plus ProgressChanged for the transfer
		''' progress. The title shows the address, and the Connecting notice stays until progress
		''' updates it or Connection_Connected clears it. Failures go through the disconnect menu
		''' handler.
		''' </summary>
		Private Sub ConnectNetwork(ByVal ConnectionString As String)
			Try
				App.Connection = New Connection.Network(Me)
				App.Connection.Connect(ConnectionString)

				AddHandler App.Connection.Connected, AddressOf Me.Connection_Connected
				AddHandler App.Connection.DataRecieved, AddressOf Me.Connection_DataRecieved
				AddHandler App.Connection.Disconnected, AddressOf Me.Connection_Disconnected
				AddHandler App.Connection.NoDataReceived, AddressOf Me.Connection_NoDataReceived
				AddHandler App.Connection.PacketLost, AddressOf Me.Connection_PacketLost
				AddHandler App.Connection.StoreRecieved, AddressOf Me.Connection_StoreRecieved
				AddHandler App.Connection.ProgressChanged, AddressOf Me.Connection_ProgressChanged

				If Not App.Connection Is Nothing Then
					Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.ConnectedWith") & ConnectionString
					Me.UpdateWarnRegion(WarnState.Connecting, 0)
				Else
					Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.NotConnected")
				End If
			Catch ex As DeviceNotFoundException
				MsgBox(App.L.Item("MainForm.Error.ConnectionFailed"), MsgBoxStyle.Critical)
				Me.MenuConnectionDisConnect_Click(Me, System.EventArgs.Empty)
			Catch ex As SocketException
				MsgBox(App.L.Item("MainForm.Error.ConnectionFailed") & Environment.NewLine & ex.Message, MsgBoxStyle.Critical)
				Me.MenuConnectionDisConnect_Click(Me, System.EventArgs.Empty)
			Catch
				Me.MenuConnectionDisConnect_Click(Me, System.EventArgs.Empty)
				Throw
			End Try
		End Sub

		Private Sub DisconnectDevice()
			' The server goes first since it relays this connection's frames; errors while
			' disposing it are ignored.
			If Not App.Server Is Nothing Then
				Try
					App.Server.Dispose()
					App.Server = Nothing
				Catch
				End Try
			End If
			If Not App.Connection Is Nothing Then
				' Handlers are removed before Dispose so nothing from the closing connection
				' reaches the form. ProgressChanged is removed too, although only ConnectNetwork
				' attaches it.
				RemoveHandler App.Connection.Connected, AddressOf Connection_Connected
				RemoveHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
				RemoveHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
				RemoveHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
				RemoveHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
				RemoveHandler App.Connection.StoreRecieved, AddressOf Connection_StoreRecieved
				RemoveHandler App.Connection.ProgressChanged, AddressOf Connection_ProgressChanged
				App.Connection.Dispose()
				App.Connection = Nothing

				' Connection_Disconnected is then called directly to reset the display; because
				' App.Connection is already Nothing, it skips its own disposal block.
				Me.Connection_Disconnected(Nothing, EventArgs.Empty)
			End If
			Me.Text = "TelviZa DMM Tool - " & App.L.Item("MainForm.NotConnected")
			Me.MenuRemoteControl.MenuItems.Clear()
			Me.MenuRemoteControl.Visible = False
		End Sub

		Private Sub CheckLCD(ByVal FrameType As String)
			' The LCD type is named after the frame type in another namespace, so DMM.DataFrames.X
			' maps to DMM.UI.LCD.X. A fixed LCD type is used when no such type exists.
			Dim LCDname As String = FrameType.Replace("DMM.DataFrames.", "DMM.UI.LCD.")
			If Not LCDname.Equals(Me.Lcd.GetType.FullName) Then
				Dim NewLCD As Type = Assembly.GetExecutingAssembly.GetType(LCDname)
				If NewLCD Is Nothing Then
					NewLCD = Assembly.GetExecutingAssembly.GetType("DMM.UI.LCD.TelviZa_2025")
				End If
				' The old LCD is removed and disposed, and the new one is created with its
				' parameterless constructor at the same origin. Nothing changes when that type is
				' already in use.
				If Not NewLCD.Equals(Me.Lcd.GetType) Then
					Me.Controls.Remove(Me.Lcd)
					Me.Lcd.Dispose()
					Me.Lcd = DirectCast(Activator.CreateInstance(NewLCD), LCD.LcdBase)
					Me.Lcd.Location = New Point(Helper.OPadX, Helper.OPadY)
					Me.Controls.Add(Me.Lcd)
				End If
			End If
		End Sub

		Private Function CheckFrameUnit(ByVal Unit As String) As Boolean
			' String.Equals compares ordinally, so a unit that differs only in case also counts as
			' a change.
			If Not Unit.Equals(App.LastUnit) Then
				' Auto-save is restarted so the old log keeps its file and the new unit gets a new
				' one.
				If Me.MenuFileAutoSave.Checked Then
					Me.MenuFileAutoSave_Click(Me, EventArgs.Empty)
					Me.MenuFileAutoSave_Click(Me, EventArgs.Empty)
				End If
				App.Data = New DataStore
				Me.lvLog.Items.Clear()
				App.LastUnit = Unit
				Return False
			End If
			Return True
		End Function

		''' <summary>
		''' The occurrence times last put into the tooltips, so the tooltips are only reset when the
		''' minimum or maximum moved.
		''' </summary>
		Private MaxTipAt, MinTipAt As Date

		Private Sub UpdateLabels(ByVal Frame As DataFrame)
			' Infinity from the device shows as OL.
			If Double.IsInfinity(Frame.Primary.Value) Then
				Me.lblActual.Text = "OL"
			Else
				Me.lblActual.Text = DataStore.ValueToString(Frame.Primary.Value, Frame.Primary.Range, Frame.Primary.Unit)
			End If

			Me.lblMin.Text = DataStore.UnitValueToString(App.Data.Min, Frame.Primary.Unit, -3)
			' When the maximum is not a number, the largest finite value follows "∞ + ".
			If App.IsNumeric(App.Data.Max) Then
				Me.lblMax.Text = DataStore.UnitValueToString(App.Data.Max, Frame.Primary.Unit, -3)
			Else
				Me.lblMax.Text = "∞ + " & DataStore.UnitValueToString(App.Data.MaxNotInf, Frame.Primary.Unit, -3)
			End If
			Me.lblAvg.Text = DataStore.UnitValueToString(App.Data.Average, Frame.Primary.Unit, -3)
			Me.lblAvg1min.Text = DataStore.UnitValueToString(App.Data.Average1Min, Frame.Primary.Unit, -3)

			If Date.Compare(App.Data.MinOccoured, Me.MinTipAt) <> 0 Then
				Me.ToolTip.SetToolTip(Me.lblMin, String.Format(App.SCul, App.L.Item("MainForm.Info.At"), App.Data.MinOccoured))
				Me.MinTipAt = App.Data.MinOccoured
			End If

			If Date.Compare(App.Data.MaxOccoured, Me.MaxTipAt) <> 0 Then
				Me.ToolTip.SetToolTip(Me.lblMax, String.Format(App.SCul, App.L.Item("MainForm.Info.At"), App.Data.MaxOccoured))
				Me.MaxTipAt = App.Data.MaxOccoured
			End If
		End Sub

		Private Sub UpdateLabels()
			' Used after loading or receiving a whole store. There is no current reading, and the
			' unit comes from the last entry, so App.Data needs at least one entry.
			Me.lblActual.Text = "-.---"
			Me.lblMin.Text = DataStore.UnitValueToString(App.Data.Min, App.Data.Item(App.Data.Count - 1).Unit, -3)

			If App.IsNumeric(App.Data.Max) Then
				Me.lblMax.Text = DataStore.UnitValueToString(App.Data.Max, App.Data.Item(App.Data.Count - 1).Unit, -3)
			Else
				Me.lblMax.Text = "∞ + " & DataStore.UnitValueToString(App.Data.MaxNotInf, App.Data.Item(App.Data.Count - 1).Unit, -3)
			End If

			Me.lblAvg.Text = DataStore.UnitValueToString(App.Data.Average, App.Data.Item(App.Data.Count - 1).Unit, -3)
			Me.lblAvg1min.Text = DataStore.UnitValueToString(App.Data.Average1Min, App.Data.Item(App.Data.Count - 1).Unit, -3)
			Me.ToolTip.SetToolTip(Me.lblMin, String.Format(App.SCul, App.L.Item("MainForm.Info.At"), App.Data.MinOccoured))
			Me.ToolTip.SetToolTip(Me.lblMax, String.Format(App.SCul, App.L.Item("MainForm.Info.At"), App.Data.MaxOccoured))
		End Sub

		Private Sub UpdateListview(ByVal Frame As DataFrame)
			Me.lvLog.BeginUpdate()
			' Whether to follow is decided before the row is added: only a list already at its end
			' scrolls to the new row.
			Dim Scroll As Boolean = Me.AutoScrollEnabled()
			' The index is the row count before adding, so it starts at 0. The time is when the
			' row is added, and both primary and secondary values are written, with infinity shown
			' as ∞.
			Me.lvLog.Items.Add(New ListViewItem(New String() _
				{String.Empty, _
				Me.lvLog.Items.Count.ToString(App.SCul), _
				DateTime.Now.ToString(App.SCul), _
				If(Double.IsInfinity(Frame.Primary.Value), "∞", Frame.Primary.Value.ToString(App.SCul)), _
				Frame.Primary.Range & Frame.Primary.Unit, _
				If(Double.IsInfinity(Frame.Secondary.Value), "∞", Frame.Secondary.Value.ToString(App.SCul)), _
				Frame.Secondary.Range & Frame.Secondary.Unit}))
			If Scroll Then
				Me.lvLog.EnsureVisible(Me.lvLog.Items.Count - 1)
			End If
			Me.lvLog.EndUpdate()
			' The first time the store holds secondary values, the columns are resized to show
			' them; HadSecondary stops this from repeating.
			If Not Me.HadSecondary Then
				If App.Data.ContainsSecondary Then
					Me.lvLog_Resize(Me, EventArgs.Empty)
					Me.HadSecondary = True
				End If
			End If
		End Sub

		Private Sub UpdateWarnRegion(ByVal State As WarnState, ByVal Progress As Integer)
			' Every state except NoWarn shows the warning labels; only NoWarn with ManualTrigger
			' shows btnTrigger instead.
			Dim Show As Boolean = True
			Dim ShowTrigger As Boolean = False
			Select Case State
				Case WarnState.NoWarn
					ShowTrigger = Me.ManualTrigger
					Show = False
				Case WarnState.NotConnected
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.NotConnected.Header")
					Me.lblWarning2.Text = App.L.Item("MainForm.Warning.NotConnected.Message")
				Case WarnState.NoData
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.NoData.Header")
					Me.lblWarning2.Text = App.L.Item("MainForm.Warning.NoData.Message")
				Case WarnState.NoDataNetwork
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.NoDataNetwork.Header")
					Me.lblWarning2.Text = App.L.Item("MainForm.Warning.NoDataNetwork.Message")
				Case WarnState.Loading
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.OpenFile.Header")
					Me.lblWarning2.Text = App.L.Item("MainForm.Warning.OpenFile.Message")
				Case WarnState.BeginConnect
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.NetConnect.Header")
					Me.lblWarning2.Text = ""
				Case WarnState.Connecting
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.NetConnect.Header")
					Me.lblWarning2.Text = String.Format(App.ICul, App.L.Item("MainForm.Warning.NetConnect.ReceivingData"), Progress)
				Case WarnState.Processing
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.NetConnect.ProcessingData.Header")
					Me.lblWarning2.Text = String.Format(App.ICul, App.L.Item("MainForm.Warning.NetConnect.ProcessingData.Message"), Progress)
				Case WarnState.TriggerIntervall
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.IntervallTrigger.Header")
					' Needs at least one entry in App.Data, and the only caller checks Count > 0
					' first. The due time is the last entry's time plus IntervalTrigger.
					Me.lblWarning2.Text = String.Format(App.SCul, App.L.Item("MainForm.Warning.IntervallTrigger.Message"), App.Data.Item(App.Data.Count - 1).DateTime.Add(Me.IntervalTrigger).ToLongTimeString())
				Case WarnState.TriggerAuto
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.TriggerWaiting.Header")
					Me.lblWarning2.Text = App.L.Item("MainForm.Warning.TriggerWaiting.Message")
				Case WarnState.TriggerRange
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.RangeWaiting.Header")
					Me.lblWarning2.Text = App.L.Item("MainForm.Warning.RangeWaiting.Message")
				Case WarnState.TriggerRegion
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.RegionWaiting.Header")
					Me.lblWarning2.Text = String.Format(App.SCul, App.L.Item("MainForm.Warning.RegionWaiting.Message"), Me.StartTime, Me.EndTime)
				Case WarnState.Paused
					Me.lblWarning1.Text = App.L.Item("MainForm.Warning.Paused.Header")
					Me.lblWarning2.Text = App.L.Item("MainForm.Warning.Paused.Message")
				Case Else
					Throw New Exception("Unknown warning state!")
			End Select
			If (Me.MinValue <> Me.MaxValue) Then
				If (Not App.LastFrame Is Nothing) AndAlso (App.LastFrame.Primary.UnitValue > Me.MaxValue) AndAlso (App.LastFrame.Primary.UnitValue < Me.MinValue) Then
					Show = True
				End If
			End If
			Me.btnTrigger.Visible = ShowTrigger
			Me.lblWarning1.Visible = Show
			Me.lblWarning2.Visible = Show
			' DoEvents lets the labels repaint during long loops such as ResetListview. It also
			' lets other queued events, clicks included, run inside this call.
			Application.DoEvents()
		End Sub

		Private Sub ResetListview()
			' HideNoData keeps no-data warnings, which could arrive through DoEvents, from
			' replacing the progress notice.
			UpdateWarnRegion(WarnState.Processing, 0)
			Me.HideNoData = True
			Dim Last As Integer = -1
			Dim Proc As Integer
			Me.lvLog.BeginUpdate()
			Me.lvLog.Items.Clear()
			' Only primary values are written. The index is the row count before each add, so it
			' equals i.
			For i As Integer = 0 To App.Data.Count - 1
				Me.lvLog.Items.Add(New ListViewItem(New String() _
				{String.Empty, _
				 Me.lvLog.Items.Count.ToString(App.SCul), _
				 App.Data.Item(i).DateTime.ToString(App.SCul), _
				 If(Double.IsInfinity(App.Data.Item(i).Value), "∞", App.Data.Item(i).Value.ToString(App.SCul)), _
				 App.Data.Item(i).Range & App.Data.Item(i).Unit}))
				' Percent done before row i; with 200 entries, i = 100 gives 50. The notice is
				' refreshed only when the whole percent changes.
				Proc = CInt((i / App.Data.Count) * 100)

				If Proc <> Last Then
					UpdateWarnRegion(WarnState.Processing, Proc)
					Last = Proc
				End If
			Next i

			Me.lvLog.EnsureVisible(Me.lvLog.Items.Count - 1)
			Me.lvLog.EndUpdate()
			Me.HideNoData = False
			' Afterwards the warning area reflects whether a connection is open, and the column
			' widths are recomputed.
			If App.Connection Is Nothing Then
				UpdateWarnRegion(WarnState.NotConnected, 0)
			Else
				UpdateWarnRegion(WarnState.NoWarn, 0)
			End If
			Me.lvLog_Resize(Me, EventArgs.Empty)
		End Sub

		Private Function AutoScrollEnabled() As Boolean
			If Me.lvLog.Items.Count > 0 Then
				Dim PageVis, PageMax, PageMin, PagePos As Integer

				' Uses Win32 scroll data for the vertical bar: the list counts as at its end when
				' position plus visible rows reaches the range maximum. With a maximum of 99 and
				' 20 visible rows, any position of 79 or more qualifies. Visible rows are the
				' client height divided by the first row's height, rounded down.
				NativeMethods.GetScrollRange(Me.lvLog.Handle, NativeTypes.ScrollBar.Vertikal, PageMin, PageMax)

				PagePos = NativeMethods.GetScrollPos(Me.lvLog.Handle, NativeTypes.ScrollBar.Vertikal)
				PageVis = Me.lvLog.ClientSize.Height \ Me.lvLog.GetItemRect(0).Height

				Me.LogAutoScroll = PagePos + PageVis >= PageMax
			End If

			Return Me.LogAutoScroll
		End Function

		Private Shared Function OpenFilter() As String
			Dim Filter As String = String.Empty
			Dim i As Integer = 0
			' Parts 2 and 3 of the pipe-separated text, the second description and pattern, are
			' left out, so "A|*.a|B|*.b|C|*.c" becomes "A|*.a|C|*.c". The trailing pipe is cut off
			' at the end, so an empty text gives an empty filter.
			For Each x As String In App.L.Item("MainForm.File.OpenFilter").Split(CChar("|"))
				If i <> 2 AndAlso i <> 3 Then
					Filter &= x & "|"
				End If
				i += 1
			Next
			Return Filter.Substring(0, Filter.Length - 1)
		End Function

		Private Shared Function SaveFilter() As String
			Dim Filter As String = String.Empty
			Dim i As Integer = 0
			' Built the same way as OpenFilter, from the save filter text.
			For Each x As String In App.L.Item("MainForm.File.SaveFilter").Split(CChar("|"))
				If i <> 2 AndAlso i <> 3 Then
					Filter &= x & "|"
				End If
				i += 1
			Next
			Return Filter.Substring(0, Filter.Length - 1)
		End Function
		#End Region
	End Class
End Namespace
