Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace TelviZa.Network
  ''' <summary>
  ''' Receives what a Server relays: first the store, then one frame per logged entry. The events
  ''' are raised on the client's reading thread. A gap in the packet numbers raises DataLost with
  ''' the number of packets missed.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class Client

    Friend Event Connected(ByVal sender As Object, ByVal e As EventArgs)
    Friend Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    Friend Event FrameRecieved(ByVal sender As Object, ByVal e As Global.TelviZa.Connection.DataRecievedEventArgs)
    Friend Event StoreRecieved(ByVal sender As Object, ByVal e As StoreRecievedEventArgs)
    Friend Event DataLost(ByVal sender As Object, ByVal e As DataLostEventArgs)

    Private ReadOnly Tcp As TcpClient
    Private ReadOnly Reader As New Thread(AddressOf ReadLoop)
    Private Closing As Boolean

    ''' <summary>
    ''' Connects at once: an unknown host or a closed port throws SocketException.
    ''' </summary>
    Friend Sub New(ByVal Server As String, ByVal Port As Integer)
      Tcp = New TcpClient(Server, Port)
      Reader.IsBackground = True
    End Sub

    ''' <summary>
    ''' Starts reading once the handlers are attached, so the store that follows at once is not lost.
    ''' </summary>
    Friend Sub Start()
      Reader.Start()
    End Sub

    Friend Sub Dispose()
      Closing = True
      Tcp.Close()
    End Sub

    Private Sub ReadLoop()
      ' The number the next packet should carry; unknown until the store arrives.
      Dim Expected As Integer, First As Boolean = True
      RaiseEvent Connected(Me, EventArgs.Empty)
      Try
        Dim Stream As NetworkStream = Tcp.GetStream
        Do
          Dim Packet As DataPacket = DataPacket.ReadFrom(Stream)
          If Packet Is Nothing Then Exit Do
          If Not First AndAlso Packet.Number > Expected Then RaiseEvent DataLost(Me, New DataLostEventArgs(Packet.Number - Expected))
          First = False
          Expected = Packet.Number + 1

          Select Case Packet.Type
            Case DataPacket.PacketType.Frame
              RaiseEvent FrameRecieved(Me, New Global.TelviZa.Connection.DataRecievedEventArgs(Packet.ToFrame))
            Case DataPacket.PacketType.Store
              ' An empty log is not handed on: the form takes the unit of the last entry.
              Dim Store As Core.DataStore = Packet.ToStore
              If Store.Count > 0 Then RaiseEvent StoreRecieved(Me, New StoreRecievedEventArgs(Store))
          End Select
        Loop
      Catch ex As IOException
      Catch ex As ObjectDisposedException
      Catch ex As InvalidOperationException
      End Try
      Tcp.Close()
      If Not Closing Then RaiseEvent Disconnected(Me, EventArgs.Empty)
    End Sub

  End Class
End Namespace
