Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace TelviZa.Connection
	''' <summary>
	''' Base class of every link to a meter. The links read and decode on their own threads; only
	''' the events are handed to the form's thread, so a device may wait on the form's thread for a
	''' reply that its PreProcessData signals.
	''' </summary>
	<ComVisible(False)>
	Friend MustInherit Class Connection

		''' <summary>
		''' Milliseconds without a reading before NoDataReceived is raised.
		''' </summary>
		Private Const NoDataTimeout As Integer = 5000

		Private ReadOnly Form As Form
		Private WithEvents NoDataTimer As Timers.Timer
		Private LastData As Date
		Private NoDataRaised As Boolean

		Protected _DeviceName As String = String.Empty
		Protected _Connected As Boolean
		''' <summary>
		''' The constructor of App.Device's type taking the packet bytes, set by Connect.
		''' </summary>
		Protected FrameConstructor As ConstructorInfo

		Friend Event Connected As EventHandler
		Friend Event Disconnected As EventHandler
		Friend Event NoDataReceived As EventHandler
		Friend Event DataRecieved As EventHandler(Of DataRecievedEventArgs)
		Friend Event PacketLost As EventHandler(Of PacketLostEventArgs)
		Friend Event StoreRecieved As EventHandler(Of StoreRecievedEventArgs)
		Friend Event ProgressChanged As EventHandler(Of Global.TelviZa.Network.ProgressEventArgs)

		Friend Sub New(ByVal Form As Form)
			Me.Form = Form
		End Sub

#Region "Public"
		''' <summary>
		''' Opens the link, then asks the device to validate itself over it. A device that fails
		''' is reported with InvalidDeviceException; the caller disconnects.
		''' </summary>
		Friend Sub Connect(ByVal ConnectionString As String)
			If App.Device IsNot Nothing Then
				FrameConstructor = App.Device.GetType.GetConstructor(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, CallingConventions.HasThis, New Type() {GetType(Byte())}, Nothing)
			End If
			DoConnect(ConnectionString)
			_Connected = True
			If App.Device IsNot Nothing AndAlso Not App.Device.ValidateDevice Then
				Throw New Devices.InvalidDeviceException()
			End If
			LastData = Date.UtcNow
			NoDataRaised = False
			NoDataTimer = New Timers.Timer(1000)
			NoDataTimer.Start()
			RaiseConnected()
		End Sub

		Friend Sub Disconnect()
			StopWatchdog()
			DoDisconnect()
			_Connected = False
		End Sub

		''' <summary>
		''' Stops the watchdog and closes the link if it is still open.
		''' </summary>
		Friend Overridable Sub Dispose()
			StopWatchdog()
			If _Connected Then
				_Connected = False
				DoDisconnect()
			End If
		End Sub

		Friend ReadOnly Property IsConnected() As Boolean
			Get
				Return _Connected
			End Get
		End Property

		Friend ReadOnly Property DeviceName() As String
			Get
				Return _DeviceName
			End Get
		End Property

		''' <summary>
		''' The port a server offers this connection's data on, shown by the start server dialog.
		''' </summary>
		Friend ReadOnly Property Port() As Integer = 3775
#End Region

#Region "For the links"
		Protected MustOverride Sub DoConnect(ByVal ConnectionString As String)
		Protected MustOverride Sub DoDisconnect()
		Friend MustOverride Sub Write(ByVal Data() As Byte)

		Protected Sub RaiseConnected()
			_Connected = True
			Post(Sub() RaiseEvent Connected(Me, EventArgs.Empty))
		End Sub

		Protected Sub RaiseDisconnected()
			_Connected = False
			StopWatchdog()
			Post(Sub() RaiseEvent Disconnected(Me, EventArgs.Empty))
		End Sub

		Protected Sub OnDataRecieved(ByVal Data As Devices.Device)
			LastData = Date.UtcNow
			NoDataRaised = False
			Post(Sub() RaiseEvent DataRecieved(Me, New DataRecievedEventArgs(Data)))
		End Sub

		Protected Sub OnStoreRecieved(ByVal Store As DataStore)
			LastData = Date.UtcNow
			Post(Sub() RaiseEvent StoreRecieved(Me, New StoreRecievedEventArgs(Store)))
		End Sub

		Protected Sub OnPacketLoss(ByVal Missing As Integer)
			Post(Sub() RaiseEvent PacketLost(Me, New PacketLostEventArgs(Missing)))
		End Sub

		Protected Sub OnProgressChanged(ByVal e As Global.TelviZa.Network.ProgressEventArgs)
			Post(Sub() RaiseEvent ProgressChanged(Me, e))
		End Sub
#End Region

		''' <summary>
		''' Runs the action on the form's thread without waiting for it. Before the form has a
		''' handle, or after it is gone, the action runs on the calling thread.
		''' </summary>
		Private Sub Post(ByVal Action As MethodInvoker)
			If Form IsNot Nothing AndAlso Form.IsHandleCreated AndAlso Not Form.IsDisposed Then
				Try
					Form.BeginInvoke(Action)
					Return
				Catch ex As InvalidOperationException
					Return
				End Try
			End If
			Action()
		End Sub

		Private Sub StopWatchdog()
			If NoDataTimer IsNot Nothing Then
				NoDataTimer.Stop()
				NoDataTimer.Dispose()
				NoDataTimer = Nothing
			End If
		End Sub

		''' <summary>
		''' Raises NoDataReceived once per silence longer than NoDataTimeout.
		''' </summary>
		Private Sub NoDataTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles NoDataTimer.Elapsed
			If Not _Connected OrElse NoDataRaised Then Return
			If Date.UtcNow.Subtract(LastData).TotalMilliseconds < NoDataTimeout Then Return
			NoDataRaised = True
			Post(Sub() RaiseEvent NoDataReceived(Me, EventArgs.Empty))
		End Sub

	End Class
End Namespace
