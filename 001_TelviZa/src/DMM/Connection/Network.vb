Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports DMM.Network

Namespace DMM.Connection
	<ComVisible(False)>
	Friend NotInheritable Class Network
		Inherits Connection

		Private WithEvents Client As Global.DMM.Network.Client

		Friend Sub New(Form As Form)
			MyBase.New(Form)
		End Sub

		Protected Overrides Sub DoConnect(ConnectionString As String)
			Dim ip As String
			Dim ind = ConnectionString.LastIndexOf(":", StringComparison.Ordinal)
			ip = ConnectionString.Substring(0, ind)
			Dim port As Integer = CType(ConnectionString.Substring(ind + 1), Integer)

			' Assigning the WithEvents field wires the Handles methods below to this client.
			Client = New Global.DMM.Network.Client(ip, port)

			' The device name is the whole connection string, port included.
			_DeviceName = ConnectionString
			AddHandler DataPacket.OnProgressChanged, AddressOf DataPacket_OnProgressChanged
		End Sub

		Protected Overrides Sub DoDisconnect()
			' This must pair with the AddHandler in DoConnect, or each reconnect adds another
			' progress handler.
			RemoveHandler DataPacket.OnProgressChanged, AddressOf DataPacket_OnProgressChanged
			' Client is Nothing when disconnecting before any connect has assigned it.
			If Client IsNot Nothing Then
				Client.Dispose()
			End If
			' Clearing the WithEvents field also detaches its Handles methods.
			Client = Nothing
		End Sub

		Private Sub Client_Connected(sender As Object, e As EventArgs) Handles Client.Connected
		End Sub

		''' <summary>
		''' Received frames, stores and data-loss reports go straight to the base class notifiers
		''' unchanged.
		''' </summary>
		Private Sub Client_FrameRecieved(sender As Object, e As DataRecievedEventArgs) Handles Client.FrameRecieved
			OnDataRecieved(e.Data)
		End Sub

		Private Sub Client_StoreRecieved(sender As Object, e As Global.DMM.Network.StoreRecievedEventArgs) Handles Client.StoreRecieved
			OnStoreRecieved(e.Store)
		End Sub

		''' <summary>
		''' A drop reported by the client is passed on as this connection's disconnect.
		''' </summary>
		Private Sub Client_Disconnected(sender As Object, e As EventArgs) Handles Client.Disconnected
			RaiseDisconnected()
		End Sub

		Friend Overrides Sub Write(Data As Byte())
		End Sub

		Private Sub Client_DataLost(sender As Object, e As DataLostEventArgs) Handles Client.DataLost
			OnPacketLoss(e.Missing)
		End Sub

		''' <summary>
		''' Relays DataPacket progress to the base class only between DoConnect and DoDisconnect,
		''' because the handler is attached only in that window.
		''' </summary>
		Private Sub DataPacket_OnProgressChanged(Sender As Object, e As ProgressEventArgs)
			OnProgressChanged(e)
		End Sub
	End Class
End Namespace
