' Connects to a USB HID device, identified by the current device's vendor and product IDs, through
' HidManager, whose DataRecieved and Disconnected events drive the class. Incoming reports are
' preprocessed, turned into frames through FrameConstructor and passed to OnDataRecieved.
' Unknown-data errors are throttled into one dialog, as in the UDP connection.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports TelviZa.Core.USBHID

Namespace TelviZa.Connection
	<ComVisible(False)>
	Friend NotInheritable Class UsbHid
		Inherits Connection

		Private WithEvents UsbPort As HidManager

		Friend Sub New(Form As Form)
			MyBase.New(Form)
		End Sub

		Friend Overrides Sub Dispose()
			If UsbPort IsNot Nothing Then
				If UsbPort.IsConnected Then
					UsbPort.Disconnect()
				End If
				UsbPort = Nothing
			End If
			MyBase.Dispose()
		End Sub

		Private LastErr As Date
		Private ErrCount As Integer
		Private ErrShown As Boolean
		Private ErrData As String
		Protected Overrides Sub DoConnect(ConnectionString As String)
			ErrCount = 0
			LastErr = Nothing
			ErrShown = False
			ErrData = String.Empty

			_DeviceName = App.Device.Model
			UsbPort = New HidManager(App.Device.VendorID, App.Device.ProductID)
			' AutoConnect is turned off so that Connect runs only after CheckForDevice reports the
			' device present; the other two results throw.
			UsbPort.AutoConnect = False
			Select Case UsbPort.CheckForDevice
				Case TriState.True
					'Do nothing
				Case TriState.False
					Throw New DeviceNotFoundException(False)
				Case TriState.UseDefault
					Throw New DeviceNotFoundException(True)
			End Select
			UsbPort.Connect()

			Dim InitData = App.Device.CreateInitData()
			If InitData IsNot Nothing Then
				' Init data goes straight to UsbPort because this class's Write sends nothing.
				UsbPort.Write(InitData)
			End If
		End Sub

		Protected Overrides Sub DoDisconnect()
			If UsbPort IsNot Nothing AndAlso UsbPort.IsConnected Then
				UsbPort.Disconnect()
			End If
		End Sub

		Friend Overrides Sub Write(Data As Byte())
		End Sub

		Private Sub UsbPort_DataRecieved(sender As Object, e As DataEventArgs) Handles UsbPort.DataRecieved
			Dim RawData As Byte() = Nothing
			Try
				RawData = App.Device.PreProcessData(e.Data)
				' When PreProcessData returns Nothing, the report is dropped without building a
				' frame.
				If RawData Is Nothing Then Exit Sub
				Dim Frame = CType(FrameConstructor.Invoke(New Object() {RawData}), Devices.Device)
				OnDataRecieved(Frame)
			Catch ex As TargetInvocationException
				If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is Devices.UnknownDataException Then
					If LastErr > DateTime.UtcNow.AddSeconds(-5) AndAlso ErrCount > 5 AndAlso Not ErrShown Then
						UI.UnknownDataDialog.ShowAsync(ex, App.Device.GetType.Name, ErrData)
						ErrShown = True
					Else
						If RawData IsNot Nothing Then
							ErrData &= App.HexView(RawData)
							' Each error appends the hex view of the processed data, cut by its
							' last four characters, to the text shown in the dialog.
							ErrData = ErrData.Substring(0, ErrData.Length - 4)
						End If
						LastErr = DateTime.UtcNow
						ErrCount += 1
					End If
				Else
					Throw
				End If
			Catch ex As NullReferenceException
				Exit Sub
			End Try
		End Sub

		Private Sub UsbPort_Disconnected(sender As Object, e As EventArgs) Handles UsbPort.Disconnected
			' Clears the connected flag before notifying, so handlers already see the connection
			' as closed.
			_Connected = False
			RaiseDisconnected()
		End Sub
	End Class
End Namespace
