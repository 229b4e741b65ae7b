' Exchanges device frames over UDP. DoConnect parses the connection string, binds a UdpClient and
' starts an asynchronous receive loop, then sends any init data. OnReceive preprocesses each
' datagram, builds a frame through FrameConstructor, passes it to OnDataRecieved and then re-arms
' the receive. Unknown-data failures are collected and, when they come quickly, reported once in a
' dialog. Closing the client ends the loop.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace TelviZa.Connection
	<ComVisible(False)>
	Friend NotInheritable Class UdpNet
		Inherits Connection

		Private IP As IPAddress = IPAddress.Parse("192.168.1.25")
		Private MeterPort As Integer = 1200
		Private Client As UdpClient

		''' <summary>
		''' Kept in a field so that each re-arm of BeginReceive reuses the same delegate.
		''' </summary>
		Private OnReceiveCallback As New AsyncCallback(AddressOf OnReceive)

		Friend Sub New(Form As Form)
			MyBase.New(Form)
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

			_DeviceName = ConnectionString
			' The host lies between the first and last colon, skipping the three characters after
			' the first one. With the first colon at index 3 and the last at 15, the nine
			' characters from index 6 are parsed. The text after the last colon must be an integer
			' or CType throws.
			Dim left = ConnectionString.IndexOf(":", StringComparison.Ordinal)
			Dim right = ConnectionString.LastIndexOf(":", StringComparison.Ordinal)
			IP = IPAddress.Parse(ConnectionString.Substring(left + 3, right - left - 3))
			MeterPort = CType(ConnectionString.Substring(right + 1), Integer)

			' Binds a local port equal to the meter port, so datagrams sent to that port are
			' received.
			Client = New UdpClient(MeterPort, AddressFamily.InterNetwork)

			Client.BeginReceive(OnReceiveCallback, Client)

			Dim InitData = App.Device.CreateInitData()
			If InitData IsNot Nothing Then
				Write(InitData)
			End If
		End Sub

		Protected Overrides Sub DoDisconnect()
			Client.Close()
			Client = Nothing
			RaiseDisconnected()
		End Sub

		Friend Overrides Sub Write(Data As Byte())
			Client.Send(Data, Data.Length, New IPEndPoint(IP, MeterPort))
		End Sub

		Private Sub OnReceive(ar As IAsyncResult)
			Dim receivingClient = CType(ar.AsyncState, UdpClient)

			Dim RawData As Byte() = Nothing
			Try
				RawData = receivingClient.EndReceive(ar, New IPEndPoint(IP, MeterPort))
				RawData = App.Device.PreProcessData(RawData)
				If RawData IsNot Nothing Then
					Dim Frame = CType(FrameConstructor.Invoke(New Object() {RawData}), Devices.Device)
					OnDataRecieved(Frame)
				End If
			Catch ex As TargetInvocationException
				If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is Devices.UnknownDataException Then
					' The dialog appears when an unknown-data error arrives within five seconds of
					' the previous one after six have been recorded, and it appears only once per
					' connection.
					If LastErr > DateTime.UtcNow.AddSeconds(-5) AndAlso ErrCount > 5 AndAlso Not ErrShown Then
						UI.UnknownDataDialog.ShowAsync(ex, _DeviceName, ErrData)
						ErrShown = True
					Else
						If RawData IsNot Nothing Then
							ErrData &= App.HexView(RawData)
							ErrData = ErrData.Substring(0, ErrData.Length - 4)
						End If
						LastErr = DateTime.UtcNow
						ErrCount += 1
					End If
				Else
					Throw
				End If
			Catch ex As ObjectDisposedException
				Exit Sub
			Catch ex As SocketException When ex.SocketErrorCode = SocketError.Interrupted
				' Mono ends the pending receive of a closed client this way.
				Exit Sub
			End Try

			Try
				If receivingClient IsNot Nothing Then
					receivingClient.BeginReceive(OnReceiveCallback, receivingClient)
				Else
					RaiseDisconnected()
				End If
			Catch ex As ObjectDisposedException
				RaiseDisconnected()
			Catch
				RaiseDisconnected()
				Throw
			End Try
		End Sub
	End Class
End Namespace
