' Asks for a server host and port to connect to, and offers servers found by network
' auto-discovery as one-click choices. The constructor starts a search. Each reply is decoded on
' the thread it arrives on, stored in ADEndpoints under its display text, and marshalled to the UI
' thread to add a list row. Picking a row looks its endpoint up in the same dictionary and fills
' the host and port fields. OnValidate then checks the host by DNS before the caller reads IFaceIP
' and Port.
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports TelviZa.Network

Namespace TelviZa.UI
	<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class ConnectServerDialog
    Inherits DialogBase

    Private lblHostOrIP As New Label
    Private txtHostOrIP As New TextBox
    Private lblPortText As New Label
    Private WithEvents nudPort As New NumericUpDown
    Private grpAD As New GroupBox
    Private WithEvents lvAD As New ListView
    ''' <summary>
    ''' Created with the field, so replies can arrive as soon as the constructor starts the search.
    ''' </summary>
    Private WithEvents AD As New AutoDiscovery(AutoDiscovery.DiscoveryPort)
    ''' <summary>
    ''' Maps each list row's text to the endpoint it stands for. The reply handler and the UI thread
    ''' both use it, so every access locks it.
    ''' </summary>
    Private ReadOnly ADEndpoints As New Dictionary(Of String, IPEndPoint)

    Friend Sub New()
        Image = GetImage("Connect_with_Server_128.png")
        Text = L.Item("ConnectServerDialog.Title")
        Help = L.Item("ConnectServerDialog.Message")
        OkText = L.Item("ConnectServerDialog.Connect")
        OkOnly = True

        grpAD.Controls.Add(lvAD)

        Controls.AddRange(New Control() {lblHostOrIP, txtHostOrIP, lblPortText, nudPort, grpAD})

        lblHostOrIP.AutoSize = True
        lblHostOrIP.Location = New Point(OPadX, OPadY + 2)
        lblHostOrIP.Text = L.Item("ConnectServerDialog.HostOrIP")

        txtHostOrIP.Bounds = New Rectangle(CInt(140 * MulX), OPadY, CInt(210 * MulX), CInt(21 * MulY))

        lblPortText.AutoSize = True
        lblPortText.Location = New Point(OPadX, txtHostOrIP.Bottom + IPadY + 2)
        lblPortText.Text = L.Item("ConnectServerDialog.Port")

        nudPort.Bounds = New Rectangle(txtHostOrIP.Left, txtHostOrIP.Bottom + IPadY, txtHostOrIP.Width, txtHostOrIP.Height)
        ' Ports are kept within 1 to 65535.
        nudPort.Maximum = UInt16.MaxValue
        nudPort.Minimum = 1
        nudPort.Value = 3775

        grpAD.Bounds = New Rectangle(OPadX, nudPort.Bottom + IPadY, txtHostOrIP.Right - OPadX, 100)
        grpAD.Text = L.Item("ConnectServerDialog.AutoDiscovery")

        lvAD.View = View.List
        ' The list sits inside the group box, starting 20 scaled pixels down so it clears the
        ' group caption.
        lvAD.Bounds = Rectangle.FromLTRB(IPadX, CInt(20 * MulY), grpAD.ClientRectangle.Width - IPadX, _
                                         grpAD.ClientRectangle.Height - IPadY)
        lvAD.MultiSelect = False

        ApplyLayout()

        ' Starts discovery with an empty payload; replies come back through AD_ResponseReceived.
        AD.PerformSearch(New Byte() {})
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' AD is released and set to Nothing before the base dispose, so a second Dispose call
        ' skips it.
        If AD IsNot Nothing Then
            AD.Dispose()
            AD = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub


    Private Sub nudPort_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles nudPort.GotFocus
        ' Selects the digits of the current value so that typing replaces them; for 3775 that is
        ' four characters.
        nudPort.Select(0, nudPort.Value.ToString(ICul).Length)
    End Sub


    ''' <summary>
    ''' The host must be given and resolve through DNS, and IP literals resolve as well. On
    ''' failure the dialog stays open with the text selected.
    ''' </summary>
    Protected Overrides Function OnValidate() As Boolean
        Try
            If txtHostOrIP.Text = "" Then Throw New ArgumentException(L.Item("ConnectServerDialog.HostError"))
            ' Only success matters here: the addresses are discarded, and a failed lookup throws
            ' into the Catch below.
            Dns.GetHostAddresses(txtHostOrIP.Text)

        Catch
            MsgBox(L.Item("ConnectServerDialog.HostError"), MsgBoxStyle.Critical)
            txtHostOrIP.Focus()
            txtHostOrIP.SelectAll()
            Return False

        End Try

        Return True
    End Function


    Friend ReadOnly Property IFaceIP() As String
        Get
            ' Returns the text without surrounding whitespace.
            Return txtHostOrIP.Text.Trim
        End Get
    End Property


    Friend ReadOnly Property Port() As Integer
        Get
            ' The control's range keeps this within 1 to 65535.
            Return CInt(nudPort.Value)
        End Get
    End Property

    Private Sub AD_ResponseReceived(ByVal sender As Object, ByVal e As ResponseEventArgs) Handles AD.ResponseReceived
        Dim Info As String, Entry As String, Name As String
        Dim Port As Integer

        Try
            Using S As New MemoryStream
                S.Write(e.Data, 0, e.Data.Length)
                S.Position = 0
                ' A reply holds a 32-bit little-endian port, then the name and the info as
                ' length-prefixed ASCII strings.
                Using R As New BinaryReader(S, System.Text.Encoding.ASCII)
                    Port = R.ReadInt32()
                    Name = R.ReadString()
                    Info = R.ReadString()
                End Using
            End Using

        Catch ex As IOException
            Return

        Catch ex As FormatException
            Return

        End Try

        ' Rejects ports that nudPort would not accept, so selecting this entry later cannot set an
        ' out-of-range value.
        If Port < 1 OrElse Port > UInt16.MaxValue Then Return

        ' The key combines name, sender address, port and info. A repeat reply with the same text
        ' replaces the endpoint and keeps its one row.
        Entry = Name & " (" & e.Source.Address.ToString & ":" & Port.ToString(ICul) & ") - " & Info

        SyncLock ADEndpoints
            ADEndpoints(Entry) = New IPEndPoint(e.Source.Address, Port)
        End SyncLock
        ' The handler may run off the UI thread, and Invoke waits until the row has been added
        ' there.
        If Me.InvokeRequired = True Then
            Dim args() As Object = {Entry}
            Me.Invoke(New AddADEntryDelegate(AddressOf Me.AddADEntry), args)
        Else
            AddADEntry(Entry)
        End If
    End Sub

    Private Delegate Sub AddADEntryDelegate(ByVal Label As String)
    Private Sub AddADEntry(ByVal Label As String)
        ' Adds a row only if no row already has the same text, so repeat replies keep one row per
        ' entry.
        If Not lvAD.Items.Cast(Of ListViewItem).Any(Function(I) I.Text = Label) Then lvAD.Items.Add(Label)
    End Sub

    Private Sub lvAD_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvAD.SelectedIndexChanged
        ' Clearing the selection also raises this event, so it is ignored here.
        If lvAD.SelectedIndices.Count <> 1 Then
            Return
        End If
        Dim item As String = lvAD.SelectedItems(0).Text
        Dim EndPoint As IPEndPoint = Nothing
        SyncLock ADEndpoints
            ADEndpoints.TryGetValue(item, EndPoint)
        End SyncLock
        ' A row with no endpoint in the dictionary leaves the fields as they are.
        If EndPoint Is Nothing Then
            Return
        End If
        txtHostOrIP.Text = EndPoint.Address.ToString
        nudPort.Value = EndPoint.Port
    End Sub
End Class
End Namespace
