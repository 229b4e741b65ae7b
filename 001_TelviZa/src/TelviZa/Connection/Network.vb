' Reaches a remote server named as "host:port" and passes on what its client reports, such as
' frames, stores, lost packets, disconnects and progress, through the base Connection's events.
' DoConnect creates and starts the client and subscribes to the shared DataPacket progress event.
' DoDisconnect removes that subscription and disposes of the client, so the two must stay paired.
Namespace TelviZa.Connection


  <Obsolete, System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class Network
    Inherits Connection

    Private WithEvents Client As Global.TelviZa.Network.Client

    Friend Sub New(ByVal Form As Form)
      MyBase.New(Form)
    End Sub
    Protected Overrides Sub DoConnect(ByVal ConnectionString As String)
      ' The last colon splits the string. For "a:b:5000" this gives server "a:b" and port 5000.
      ' With no colon, split is -1 and Substring throws, and a port that is not a number makes
      ' CInt throw.
      Dim split As Integer = ConnectionString.LastIndexOf(":", StringComparison.Ordinal)
      Dim Server As String = ConnectionString.Substring(0, split)
      Dim Port As Integer = CInt(ConnectionString.Substring(split + 1))
      Client = New Global.TelviZa.Network.Client(Server, Port)
      ' The connection string itself becomes the device name shown for this connection.
      _DeviceName = ConnectionString
      ' OnProgressChanged is reached through the type, so it is shared. The handler added here
      ' holds this object until DoDisconnect removes it.
      AddHandler Global.TelviZa.Network.DataPacket.OnProgressChanged, AddressOf DataPacket_OnProgressChanged
      Client.Start()
    End Sub
    Protected Overrides Sub DoDisconnect()
      RemoveHandler Global.TelviZa.Network.DataPacket.OnProgressChanged, AddressOf DataPacket_OnProgressChanged
      If Client IsNot Nothing Then
        Client.Dispose()
      End If
      ' Clearing the field also detaches its WithEvents handlers, so a client that was disposed
      ' raises nothing further here.
      Client = Nothing
    End Sub

    Private Sub Client_Connected(ByVal sender As Object, ByVal e As EventArgs) Handles Client.Connected
    End Sub
    Private Sub Client_FrameRecieved(ByVal sender As Object, ByVal e As DataRecievedEventArgs) Handles Client.FrameRecieved
      OnDataRecieved(e.Data)
    End Sub
    Private Sub Client_StoreRecieved(ByVal sender As Object, ByVal e As Global.TelviZa.Network.StoreRecievedEventArgs) Handles Client.StoreRecieved
      OnStoreRecieved(e.Store)
    End Sub
    Private Sub Client_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles Client.Disconnected
      RaiseDisconnected()
    End Sub
    Friend Overrides Sub Write(ByVal Data() As Byte)
    End Sub
    Private Sub Client_DataLost(ByVal sender As Object, ByVal e As Global.TelviZa.Network.DataLostEventArgs) Handles Client.DataLost
      OnPacketLoss(e.Missing)
    End Sub
    Private Sub DataPacket_OnProgressChanged(ByVal Sender As Object, ByVal e As Global.TelviZa.Network.ProgressEventArgs)
      OnProgressChanged(e)
    End Sub

  End Class

End Namespace
