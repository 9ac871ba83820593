Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation

''' <summary>
''' The xAP engine: one UDP socket on the xAP port (3639, or gPort3639 when set), or on a free
''' port when a hub on this machine already holds it; heartbeats once a minute; messages received
''' are queued for GetMessage and announced through Application.onMessage.
''' </summary>
Public Class xAP2
    Public Const XAP_PORT As Integer = 3639
    Public XapUID As String
    Public XapSource As String
    Public BroadcastAddress As String
    Public InterfaceAddress As String
    ''' <summary>
    ''' When True, every received text whose first nine characters are "xap-hbeat", whatever their
    ''' case, is dropped before queuing.
    ''' </summary>
    Public FilterHeartbeats As Boolean

    Private oSocket As UdpClient
    Private iPort As Integer
    ''' <summary>
    ''' The send target always uses the xAP port, even when this socket listens on another port.
    ''' </summary>
    Private oTarget As IPEndPoint
    Private WithEvents HeartbeatTimer As Timers.Timer
    ''' <summary>
    ''' The receiving thread and GetMessage callers share the queue, and both lock on it.
    ''' </summary>
    Private Received As New Queue(Of String)

    ''' <summary>
    ''' Returns the UDP port in use, or zero or less on failure.
    ''' </summary>
    Public Function Init() As Integer
        Try
            Dim oInterface As IPAddress = IPAddress.Any
            ' "default", whatever its case, or "" means every interface. Any other text must parse
            ' as an IP address, or Init logs the error and returns -1.
            If LCase(InterfaceAddress) <> "default" And InterfaceAddress <> "" Then oInterface = IPAddress.Parse(InterfaceAddress)
            If LCase(BroadcastAddress) <> "default" And BroadcastAddress <> "" Then
                oTarget = New IPEndPoint(IPAddress.Parse(BroadcastAddress), XAP_PORT)
            Else
                oTarget = New IPEndPoint(NetworkBroadcast(), XAP_PORT)
            End If
            iPort = XAP_PORT
            If gPort3639 <> 0 Then iPort = gPort3639
            Try
                oSocket = New UdpClient
                ' Binding fails with SocketException when another socket holds the port, which
                ' leads to the fallback below.
                oSocket.ExclusiveAddressUse = True
                oSocket.Client.Bind(New IPEndPoint(oInterface, iPort))
            Catch ex As SocketException
                ' A hub holds the port: listen on a free one and announce it in the heartbeat.
                oSocket = New UdpClient(New IPEndPoint(oInterface, 0))
                ' Binding to port 0 lets the system choose a port, and the number it chose is read
                ' back here.
                iPort = CType(oSocket.Client.LocalEndPoint, IPEndPoint).Port
            End Try
            ' Broadcast is enabled so that sends to a broadcast address are allowed.
            oSocket.EnableBroadcast = True
            Dim oThread As New Threading.Thread(AddressOf ReceiveLoop)
            oThread.IsBackground = True
            ' The reading thread starts only once the socket is bound.
            oThread.Start()
            Return iPort
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "xAP Init", ex.Message)
            Return -1
        End Try
    End Function

    Public Sub StartHeartbeat()
        ' The 60000 ms interval matches "interval=60" in the heartbeat. One heartbeat is also sent
        ' at once.
        HeartbeatTimer = New Timers.Timer(60000)
        HeartbeatTimer.Enabled = True
        SendHeartbeat()
    End Sub

    Private Sub HeartbeatTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles HeartbeatTimer.Elapsed
        SendHeartbeat()
    End Sub

    Private Sub SendHeartbeat()
        ' port= carries iPort, which is the fallback port when the xAP port was taken.
        SendToSocket("xap-hbeat" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=" & XapUID & vbLf & _
                     "class=xap-hbeat.alive" & vbLf & "source=" & XapSource & vbLf & "interval=60" & vbLf & "port=" & iPort & vbLf & "}" & vbLf)
    End Sub

    ''' <summary>
    ''' One message with one section; sData holds name Chr(1) value pairs separated by Chr(0).
    ''' </summary>
    Public Sub SendXap(ByVal sTarget As String, ByVal sClass As String, ByVal sSection As String, ByVal sData As String, ByVal sSubaddress As String, ByVal sUID As String)
        Dim oMsg As New XapMessage
        oMsg.MsgUID = sUID
        oMsg.MsgClass = sClass
        oMsg.MsgSource = XapSource
        ' A subaddress is added after a colon, as "source:sub".
        If sSubaddress <> "" Then oMsg.MsgSource = XapSource & ":" & sSubaddress
        oMsg.MsgTarget = sTarget
        oMsg.AddHeader()
        oMsg.AddSection(sSection)
        ' For example, "temp" Chr(1) "21" Chr(0) "unit" Chr(1) "C" gives items temp=21 and unit=C.
        ' A pair with no Chr(1) gets an empty value. The limit of 2 keeps any later Chr(1) inside
        ' the value. The empty pair left by a trailing Chr(0) is skipped.
        For Each sPair As String In Split(sData, Chr(0))
            If sPair <> "" Then
                Dim aPair() As String = Split(sPair, Chr(1), 2)
                oMsg.AddItem(sSection, aPair(0), If(UBound(aPair) > 0, aPair(1), ""))
            End If
        Next
        SendToSocket(oMsg.ToXap)
    End Sub

    Public Sub SendToSocket(ByVal sMessage As String)
        Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(sMessage)
        ' Every send goes to oTarget, so Init must have succeeded first.
        oSocket.Send(bytes, bytes.Length, oTarget)
    End Sub

    ''' <summary>
    ''' The next message received, or "" when none is waiting.
    ''' </summary>
    Public Function GetMessage() As String
        SyncLock Received
            If Received.Count = 0 Then Return ""
            Return Received.Dequeue
        End SyncLock
    End Function

    Private Sub ReceiveLoop()
        Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
        Do
            Try
                ' Receive blocks until a datagram arrives, and oFrom is overwritten with the
                ' sender.
                Dim sMessage As String = Text.Encoding.ASCII.GetString(oSocket.Receive(oFrom))
                If FilterHeartbeats And LCase(Left(sMessage, 9)) = "xap-hbeat" Then Continue Do
                SyncLock Received
                    Received.Enqueue(sMessage)
                End SyncLock
                ' The host is notified only after the message has been queued, so a GetMessage
                ' call made in answer finds it.
                hs.onMessage()
            Catch ex As ObjectDisposedException
                Exit Do
            Catch ex As Exception
                ' Any other receive error is logged only when debug logging is on, and the loop
                ' keeps receiving.
                If DebugLog Then hsWritelogEx(PLUGIN_DEBUG, "xAP receive", ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' This machine's first IPv4 address that is not a loopback one.
    ''' </summary>
    Public Function LANIP() As String
        Dim oInfo As UnicastIPAddressInformation = LANAddress()
        If oInfo Is Nothing Then Return IPAddress.Loopback.ToString
        Return oInfo.Address.ToString
    End Function

    Private Function LANAddress() As UnicastIPAddressInformation
        For Each oIF As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
            For Each oInfo As UnicastIPAddressInformation In oIF.GetIPProperties.UnicastAddresses
                ' The result is the first match in the order the interfaces are listed. IPv6 and
                ' loopback addresses are skipped.
                If oInfo.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(oInfo.Address) Then Return oInfo
            Next
        Next
        Return Nothing
    End Function

    Private Function NetworkBroadcast() As IPAddress
        Dim oInfo As UnicastIPAddressInformation = LANAddress()
        If oInfo Is Nothing OrElse oInfo.IPv4Mask Is Nothing Then Return IPAddress.Broadcast
        Dim aAddress() As Byte = oInfo.Address.GetAddressBytes
        Dim aMask() As Byte = oInfo.IPv4Mask.GetAddressBytes
        For i As Integer = 0 To 3
            aAddress(i) = aAddress(i) Or (Not aMask(i))
        Next
        Return New IPAddress(aAddress)
    End Function
End Class
