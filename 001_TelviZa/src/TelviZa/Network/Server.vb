Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports TelviZa.Core

Namespace TelviZa.Network
  ''' <summary>
  ''' Relays the readings this program logs to every connected client. A new client first gets the
  ''' whole log as one store packet, then one numbered frame packet per logged entry. Each client
  ''' has a queue of its own; a packet that does not fit into a full queue is dropped, and the gap
  ''' in the numbers tells the client how many it missed. The server also answers AutoDiscovery
  ''' searches on the discovery port.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class Server

    ''' <summary>
    ''' Packets a client may have waiting before further ones are dropped.
    ''' </summary>
    Private Const QueueLimit As Integer = 256

    Private ReadOnly Listener As TcpListener
    Private ReadOnly Discovery As UdpClient
    Private ReadOnly Port As Integer
    Private ReadOnly Clients As New List(Of Remote)
    ''' <summary>
    ''' The number of the last packet sent, and how many entries of App.Data it covers.
    ''' </summary>
    Private Number As Integer
    Private Logged As Integer
    Private Disposed As Boolean

    ''' <summary>
    ''' Listens on the address IFace (0.0.0.0 for every interface) and Port. A port in use throws
    ''' SocketException.
    ''' </summary>
    Friend Sub New(ByVal IFace As String, ByVal Port As Integer)
      Listener = New TcpListener(IPAddress.Parse(IFace), Port)
      Listener.Start()
      Me.Port = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
      If App.Data IsNot Nothing Then Logged = App.Data.Count

      ' Several servers on one machine may all answer searches.
      Discovery = New UdpClient()
      Discovery.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
      Discovery.Client.Bind(New IPEndPoint(IPAddress.Any, AutoDiscovery.DiscoveryPort))

      StartThread(AddressOf AcceptLoop)
      StartThread(AddressOf DiscoveryLoop)
    End Sub

    ''' <summary>
    ''' Sends the frame just logged (App.LastFrame) to every client.
    ''' </summary>
    Friend Sub SendUpdate()
      SyncLock Clients
        If Disposed Then Return
        Number += 1
        Logged = App.Data.Count
        If Clients.Count = 0 Then Return
        Dim Packet As DataPacket = DataPacket.FromFrame(Number, App.LastFrame)
        For Each C As Remote In Clients
          C.Queue.TryAdd(Packet)
        Next
      End SyncLock
    End Sub

    Friend ReadOnly Property ClientCount() As Integer
      Get
        SyncLock Clients
          Return Clients.Count
        End SyncLock
      End Get
    End Property

    ''' <summary>
    ''' Stops listening and closes every client, which then sees the server gone.
    ''' </summary>
    Friend Sub Dispose()
      SyncLock Clients
        If Disposed Then Return
        Disposed = True
        Listener.Stop()
        Discovery.Close()
        For Each C As Remote In Clients
          C.Queue.CompleteAdding()
        Next
      End SyncLock
    End Sub

    Private Shared Sub StartThread(ByVal Start As ThreadStart)
      Dim T As New Thread(Start)
      T.IsBackground = True
      T.Start()
    End Sub

    Private Sub AcceptLoop()
      Do
        Dim Tcp As TcpClient
        Try
          Tcp = Listener.AcceptTcpClient()
        Catch ex As SocketException
          Return
        Catch ex As ObjectDisposedException
          Return
        Catch ex As InvalidOperationException
          Return
        End Try

        Dim C As New Remote(Me, Tcp)
        SyncLock Clients
          If Disposed Then
            Tcp.Close()
            Return
          End If
          ' The store holds every entry logged so far; entries logged later come as updates.
          Dim Entries As New List(Of DataStore.DataEntry)
          For I As Integer = 0 To Math.Min(Logged, App.Data.Count) - 1
            Entries.Add(App.Data(I))
          Next
          C.Queue.Add(DataPacket.FromStore(Number, Entries))
          Clients.Add(C)
        End SyncLock
        C.Start()
      Loop
    End Sub

    ''' <summary>
    ''' Answers each search with this server's port, the machine name and the device it relays.
    ''' </summary>
    Private Sub DiscoveryLoop()
      Dim Source As New IPEndPoint(IPAddress.Any, 0)
      Do
        Try
          Discovery.Receive(Source)
          Using S As New MemoryStream, W As New BinaryWriter(S, Text.Encoding.ASCII)
            W.Write(Port)
            W.Write(Environment.MachineName)
            W.Write(App.Device.Model)
            W.Flush()
            Discovery.Send(S.ToArray, CInt(S.Length), Source)
          End Using
        Catch ex As SocketException
          If Disposed Then Return
        Catch ex As ObjectDisposedException
          Return
        End Try
      Loop
    End Sub

    Private Sub Remove(ByVal C As Remote)
      SyncLock Clients
        Clients.Remove(C)
      End SyncLock
    End Sub

    ''' <summary>
    ''' One connected client: its queue, and a thread that writes the queue to it. A client only
    ''' listens, so a finished read means it has gone.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Private NotInheritable Class Remote
      Friend ReadOnly Queue As New BlockingCollection(Of DataPacket)(QueueLimit)
      Private ReadOnly Owner As Server
      Private ReadOnly Tcp As TcpClient
      Private ReadOnly Stream As NetworkStream

      Friend Sub New(ByVal Owner As Server, ByVal Tcp As TcpClient)
        Me.Owner = Owner
        Me.Tcp = Tcp
        Stream = Tcp.GetStream
      End Sub

      Friend Sub Start()
        StartThread(AddressOf SendLoop)
        Try
          Stream.BeginRead(New Byte(0) {}, 0, 1, AddressOf ReadDone, Nothing)
        Catch ex As IOException
          Close()
        End Try
      End Sub

      Private Sub SendLoop()
        Try
          For Each Packet As DataPacket In Queue.GetConsumingEnumerable
            Packet.WriteTo(Stream)
          Next
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
        Close()
      End Sub

      Private Sub ReadDone(ByVal Result As IAsyncResult)
        Try
          Stream.EndRead(Result)
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
        Close()
      End Sub

      Private Sub Close()
        Owner.Remove(Me)
        Queue.CompleteAdding()
        Tcp.Close()
      End Sub
    End Class

  End Class
End Namespace
