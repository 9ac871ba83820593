Imports System.Net
Imports System.Net.Sockets

Public Enum WinsockStates
    Closed = 0
    Connected = 7
    Closing = 8
End Enum

Public Class WinsockErrorReceivedEventArgs
    Inherits EventArgs
    Public ReadOnly Message As String
    Public Sub New(ByVal sMessage As String)
        Message = sMessage
    End Sub
End Class

Public Class WinsockConnectionRequestEventArgs
    Inherits EventArgs
End Class

Public Class WinsockConnectedEventArgs
    Inherits EventArgs
End Class

Public Class WinsockSendEventArgs
    Inherits EventArgs
    Public ReadOnly BytesSent As Integer
    Public Sub New(ByVal iBytes As Integer)
        BytesSent = iBytes
    End Sub
End Class

Public Class WinsockReceiveProgressEventArgs
    Inherits EventArgs
End Class

Public Class WinsockStateChangedEventArgs
    Inherits EventArgs
    Public ReadOnly SocketState As WinsockStates
    Public Sub New(ByVal iState As WinsockStates)
        SocketState = iState
    End Sub
End Class

Public Class WinsockDataArrivalEventArgs
    Inherits EventArgs
    Public ReadOnly TotalBytes As Integer
    Public Sub New(ByVal iBytes As Integer)
        TotalBytes = iBytes
    End Sub
End Class

''' <summary>
''' One TCP connection taken from a listener. Received bytes wait in Get() until the next read.
''' </summary>
Public Class Winsock
    Public Event ConnectionRequest(ByVal sender As Object, ByVal e As WinsockConnectionRequestEventArgs)
    Public Event Connected(ByVal sender As Object, ByVal e As WinsockConnectedEventArgs)
    Public Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DataArrival(ByVal sender As Object, ByVal e As WinsockDataArrivalEventArgs)
    Public Event SendProgress(ByVal sender As Object, ByVal e As WinsockSendEventArgs)
    Public Event SendComplete(ByVal sender As Object, ByVal e As WinsockSendEventArgs)
    Public Event ReceiveProgress(ByVal sender As Object, ByVal e As WinsockReceiveProgressEventArgs)
    Public Event StateChanged(ByVal sender As Object, ByVal e As WinsockStateChangedEventArgs)
    Public Event ErrorReceived(ByVal sender As Object, ByVal e As WinsockErrorReceivedEventArgs)

    Private oClient As TcpClient
    ''' <summary>
    ''' Close compares against this field, so a second call to Close does nothing.
    ''' </summary>
    Private iState As WinsockStates = WinsockStates.Closed
    ''' <summary>
    ''' Each read replaces this array and does not add to it. A DataArrival handler must call Get
    ''' before the next read, or that chunk is lost.
    ''' </summary>
    Private bReceived() As Byte = New Byte() {}

    Public ReadOnly Property State() As WinsockStates
        Get
            Return iState
        End Get
    End Property

    Public ReadOnly Property RemoteHost() As String
        Get
            If oClient Is Nothing Then Return ""
            ' Only the remote address is returned, without its port.
            Return CType(oClient.Client.RemoteEndPoint, IPEndPoint).Address.ToString
        End Get
    End Property

    Public Sub Accept(ByVal oNewClient As TcpClient)
        ' The events come in this order: ConnectionRequest, StateChanged to Connected, then
        ' Connected. Only after that does the reading thread start, so no DataArrival comes before
        ' them.
        RaiseEvent ConnectionRequest(Me, New WinsockConnectionRequestEventArgs)
        oClient = oNewClient
        SetState(WinsockStates.Connected)
        RaiseEvent Connected(Me, New WinsockConnectedEventArgs)
        Dim oThread As New Threading.Thread(AddressOf ReadLoop)
        oThread.IsBackground = True
        ' The thread gets its own client, so it can notice when a later Accept has reused this
        ' object.
        oThread.Start(oNewClient)
    End Sub

    Public Function [Get]() As Byte()
        Return bReceived
    End Function

    Public Sub Send(ByVal bytes() As Byte)
        Try
            ' The write is synchronous. Both events carry the full length once Write returns. Any
            ' failure, including no client, is reported through ErrorReceived and is not thrown.
            oClient.GetStream.Write(bytes, 0, bytes.Length)
            RaiseEvent SendProgress(Me, New WinsockSendEventArgs(bytes.Length))
            RaiseEvent SendComplete(Me, New WinsockSendEventArgs(bytes.Length))
        Catch ex As Exception
            RaiseEvent ErrorReceived(Me, New WinsockErrorReceivedEventArgs(ex.Message))
        End Try
    End Sub

    Public Sub Close()
        If iState = WinsockStates.Closed Then Exit Sub
        ' Closing raises StateChanged twice, first Closing and then Closed, and then Disconnected.
        SetState(WinsockStates.Closing)
        Try
            oClient.Close()
        Catch ex As Exception
        End Try
        SetState(WinsockStates.Closed)
        RaiseEvent Disconnected(Me, EventArgs.Empty)
    End Sub

    Private Sub SetState(ByVal iNewState As WinsockStates)
        iState = iNewState
        RaiseEvent StateChanged(Me, New WinsockStateChangedEventArgs(iNewState))
    End Sub

    Private Sub ReadLoop(ByVal oObject As Object)
        Dim oMyClient As TcpClient = oObject
        Dim buffer(4095) As Byte
        Dim iCount As Integer
        Do
            Try
                iCount = oMyClient.GetStream.Read(buffer, 0, buffer.Length)
            Catch ex As Exception
                iCount = 0
            End Try
            ' When a newer Accept has replaced oClient, the old thread exits without closing the
            ' new connection.
            If Not oClient Is oMyClient Then Exit Do
            ' A read of zero bytes or a failed read means the peer has gone, so the connection is
            ' closed once.
            If iCount <= 0 Then
                Close()
                Exit Do
            End If
            ' The array is sized to the bytes read. A 10-byte read gives a 10-element array even
            ' though the buffer holds 4096.
            bReceived = New Byte(iCount - 1) {}
            Array.Copy(buffer, bReceived, iCount)
            RaiseEvent ReceiveProgress(Me, New WinsockReceiveProgressEventArgs)
            RaiseEvent DataArrival(Me, New WinsockDataArrivalEventArgs(iCount))
        Loop
    End Sub
End Class

''' <summary>
''' Listens on gSMTPPort and gives each connection to a closed oSMTPSocket(i), adding one when
''' all are busy. After an error ListenErrorTimer tries again a minute later.
''' </summary>
Public Class Listen
    Private oListener As TcpListener

    Public Sub SMTPServer_Load()
        Try
            ' The listener accepts on every local interface.
            oListener = New TcpListener(IPAddress.Any, CInt(gSMTPPort))
            oListener.Start()
            oListener.BeginAcceptTcpClient(AddressOf OnAccept, oListener)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SMTP Listen on port " & gSMTPPort, ex.Message)
            ' Each failure makes a one-shot timer that tries again after 60000 ms, so retries keep
            ' going until the listen succeeds or shutdown starts.
            ListenErrorTimer = New Timers.Timer(60000)
            ListenErrorTimer.AutoReset = False
            AddHandler ListenErrorTimer.Elapsed, AddressOf ListenErrorTimer_Elapsed
            ListenErrorTimer.Start()
        End Try
    End Sub

    Private Sub ListenErrorTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        ' gShutdown stops further retries.
        If Not gShutdown Then SMTPServer_Load()
    End Sub

    Private Sub OnAccept(ByVal ar As IAsyncResult)
        Try
            Dim oClient As TcpClient = oListener.EndAcceptTcpClient(ar)
            Dim i As Short = 0
            ' The lock makes concurrent accepts choose and add slots one at a time.
            SyncLock Me
                ' An array with upper bound -1 makes the search loop below run zero times, so slot
                ' 0 is added.
                If oSMTPSocket Is Nothing Then ReDim oSMTPSocket(-1)
                Do While i <= UBound(oSMTPSocket)
                    ' The first closed slot is reused. For example, if slots 0 and 1 are busy and
                    ' slot 2 is closed, i is 2. If all three are busy, i is 3 and the array grows
                    ' to four slots.
                    If oSMTPSocket(i).Winsock.State = WinsockStates.Closed Then Exit Do
                    i += 1S
                Loop
                If i > UBound(oSMTPSocket) Then
                    ReDim Preserve oSMTPSocket(i)
                    oSMTPSocket(i) = New WinsockArray(Me, i)
                End If
                oSMTPSocket(i).OnConnectResponse = gOnConnectResponse
            End SyncLock
            ' Accept raises events and starts the reading thread outside the lock.
            oSMTPSocket(i).Winsock.Accept(oClient)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SMTP Accept", ex.Message)
        End Try
        Try
            ' The next accept is started even after a failure above. If this call throws, no
            ' further connections are accepted.
            oListener.BeginAcceptTcpClient(AddressOf OnAccept, oListener)
        Catch ex As Exception
        End Try
    End Sub
End Class

Module Enc64
    Public Function Decode64(ByVal sText As String) As String
        ' Bytes above 127 become "?" when decoded as ASCII. Input that is not valid Base64 throws
        ' FormatException.
        Return Text.Encoding.ASCII.GetString(Convert.FromBase64String(sText))
    End Function
End Module
