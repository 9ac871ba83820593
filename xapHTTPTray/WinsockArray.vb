' Serves one SMTP connection: bytes that arrive on the Winsock become text for the SMTP handler's
' DoIt, and each non-empty reply goes back with CRLF appended. A block that holds both a quoted
' boundary and a MIME-Version header puts the handler in MIME state, so the raw bytes of that
' block and later ones are also copied into a memory stream. Socket state changes adjust the
' shared iNumberofOpenSMTPSockets count and reset the handler. Close here only restarts
' CloseTimer; the socket is shut in CloseDelayed when the timer elapses.
Option Explicit On

Imports System.Text

Public Class WinsockArray

    ''' <summary>
    ''' Drives the delayed close. Its Elapsed event runs on a thread pool thread, not the socket's
    ''' event thread.
    ''' </summary>
    Public WithEvents CloseTimer As New Timers.Timer
    Public WithEvents Winsock As Winsock

    Public iIndex As Short
    ''' <summary>
    ''' State seen at the previous StateChanged. It only appears in debug lines, next to the current
    ''' state.
    ''' </summary>
    Public LastSocketState As WinsockStates
    Private oParent As Object
    Private oRequest As Request
    Private oSMTP As SMTP
    Private oStream As System.IO.MemoryStream

    Private sRemoteIP As String
    Private sBlockedPage As String
    Private sItemData As String

    Private bOnConnectResponse As Boolean
    Private thdResponse As System.Threading.Thread

    ''' <summary>
    ''' Values written to oSMTP.State. NULL ends the session and leads to a close, and MIME sends
    ''' the raw bytes to oSMTP.Stream.
    ''' </summary>
    Const SMTP_NULL As Short = 0
    Const SMTP_HEADER As Short = 1
    Const SMTP_DATA As Short = 2
    Const SMTP_MIME As Short = 3

    Public Sub New(ByRef Parent As Object, ByVal Index As Short)
        oParent = Parent
        iIndex = Index
        Winsock = New Winsock
        oSMTP = New SMTP
        LastSocketState = WinsockStates.Closed
        iNumberofOpenSMTPSockets = 0

    End Sub

    Public Property OnConnectResponse() As Boolean
        Get
            Return bOnConnectResponse
        End Get
        Set(ByVal value As Boolean)
            bOnConnectResponse = value
        End Set
    End Property

    Private Sub Winsock_ErrorReceived(ByVal sender As Object, ByVal e As WinsockErrorReceivedEventArgs) Handles Winsock.ErrorReceived
        If bTCPDebug Then TCPtsoWriteLine("ErrorReceived: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State & ", " & e.Message)
        SendComplete()

    End Sub

    Sub Winsock_ConnectionRequest(ByVal sender As Object, ByVal e As WinsockConnectionRequestEventArgs) Handles Winsock.ConnectionRequest

        If bTCPDebug Then TCPtsoWriteLine("ConnectionRequest: socket " _
        & iIndex _
        & ", LastState=" _
        & LastSocketState _
        & ", CurrentState=" _
        & Winsock.State)
    End Sub

    Sub Winsock_Connected(ByVal sender As Object, ByVal e As WinsockConnectedEventArgs) Handles Winsock.Connected

        If bTCPDebug Then TCPtsoWriteLine("Connected: socket " _
        & iIndex _
        & ", LastState=" _
        & LastSocketState _
        & ", CurrentState=" _
        & Winsock.State)

        ' Both calls pass the remote host. Only the first argument differs, "CONN" or "SMTP", and
        ' whatever DoIt returns for it is sent as the opening reply.
        If bOnConnectResponse Then
            DoSMTPResponse(oSMTP.DoIt("CONN", Winsock.RemoteHost))
        Else
            DoSMTPResponse(oSMTP.DoIt("SMTP", Winsock.RemoteHost))
        End If

    End Sub

    Sub Winsock_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles Winsock.Disconnected

        If bTCPDebug Then TCPtsoWriteLine("Disconnected: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
        If Not oStream Is Nothing Then

        End If

    End Sub

    Private Sub Winsock_SendComplete(ByVal sender As Object, ByVal e As WinsockSendEventArgs) Handles Winsock.SendComplete
        SendComplete()
    End Sub

    Sub Winsock_ReceiveProgress(ByVal sender As Object, ByVal e As WinsockReceiveProgressEventArgs) Handles Winsock.ReceiveProgress

        If bTCPDebug Then TCPtsoWriteLine("ReceiveProgress: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)

    End Sub

    Sub Winsock_SendProgress(ByVal sender As Object, ByVal e As WinsockSendEventArgs) Handles Winsock.SendProgress

        If bTCPDebug Then TCPtsoWriteLine("SendProgress: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)

    End Sub

    Sub Winsock_StateChanged(ByVal sender As Object, ByVal e As WinsockStateChangedEventArgs) Handles Winsock.StateChanged


        ' On Closed the counter drops, the handler goes back to NULL and any pending delayed close
        ' is cancelled. On Connected the counter rises and any leftover MIME stream is dropped.
        If Winsock.State = WinsockStates.Closed Then
            iNumberofOpenSMTPSockets -= 1
            oSMTP.State = SMTP_NULL

            If CloseTimer Is Nothing Then
            Else
                CloseTimer.Stop()
            End If
        ElseIf Winsock.State = WinsockStates.Connected Then
            iNumberofOpenSMTPSockets += 1

            oSMTP.Stream = Nothing
        End If


        If bTCPDebug Then TCPtsoWriteLine("StateChanged: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State & ",SocketState=" & e.SocketState)
        ' This is updated after logging, so the debug line shows the previous and the new state
        ' together.
        LastSocketState = Winsock.State

    End Sub

    ''' <summary>
    ''' Decodes as ASCII. If the last byte is non-zero, the whole array is used. Otherwise the text
    ''' is cut at the first zero past index 0, so "HI" followed by two zero bytes gives "HI". A zero
    ''' at index 0 is passed over, and the empty string comes back only when there is no later zero
    ''' to cut at.
    ''' </summary>
    Private Function ByteArrayToString(ByVal ByteArray As Byte()) As String

        Dim i, iLength As Integer

        iLength = ByteArray.Length
        If iLength = 0 Then Return ""

        If ByteArray(iLength - 1) <> 0 Then
            Return System.Text.Encoding.ASCII.GetString(ByteArray)
        Else

            For i = 0 To iLength - 1
                If ByteArray(i) = 0 Then
                    If i > 0 Then Return System.Text.Encoding.ASCII.GetString(ByteArray, 0, i)
                End If
            Next

        End If

        Return ""

    End Function

    Private Sub Winsock_DataArrival(ByVal sender As Object, ByVal e As WinsockDataArrivalEventArgs) Handles Winsock.DataArrival

        Dim bBuffer() As Byte
        Dim iBoundrystart As Integer
        Dim iMimestart As Integer
        Dim iLenIn As Integer
        Dim sResponse As String
        Try

            ' The remote host is read again on each block, so sRemoteIP always holds the peer of
            ' the latest data.
            bBuffer = Winsock.Get()
            sRemoteIP = Winsock.RemoteHost

            ' In MIME state the bytes are appended, and the text still goes to the handler, which
            ' ends the mail at its end-of-data line.
            If oSMTP.State = SMTP_MIME Then
                oSMTP.Stream.Write(bBuffer, 0, bBuffer.Length)
                DoSMTPResponse(oSMTP.DoIt(ByteArrayToString(bBuffer), Winsock.RemoteHost))
            Else
                sItemData = ByteArrayToString(bBuffer)
                ' This search ignores case, while the MIME-Version check below is case-sensitive.
                ' Both must match within the same block to enter MIME state.
                iBoundrystart = InStr(sItemData, "boundary=" & Chr(34), CompareMethod.Text)

                If iBoundrystart > 0 Then
                    If InStr(sItemData, "MIME-Version:", CompareMethod.Binary) > 0 Then
                        oSMTP.State = SMTP_MIME
                        ' Positions are 1-based. For the text boundary="ab", the marker starts at
                        ' 1 and is 10 characters long, so iMimestart is 11. The closing quote is
                        ' at 13, and Mid(11, 2) gives "ab".
                        iMimestart = iBoundrystart + ("boundary=" & Chr(34)).Length
                        iLenIn = InStr(iMimestart, sItemData, Chr(34), CompareMethod.Binary)
                        If iLenIn > 0 Then
                            ' If no closing quote follows, the state is still MIME but no stream
                            ' is created for this block.
                            oSMTP.Boundry = Mid(sItemData, iMimestart, iLenIn - iMimestart)
                            oSMTP.Stream = New System.IO.MemoryStream
                            oSMTP.Stream.Write(bBuffer, 0, bBuffer.Length)
                        End If
                    End If
                End If
                If bTCPDebug Then TCPtsoWriteLine("DataArrival: for socket " & iIndex & " with status " & Winsock.State & " with data " & Replace(sItemData, vbCrLf, " | "))
                ' The full decoded text goes to the handler whether or not MIME was detected, so
                ' headers are also handled as commands or data.
                sResponse = oSMTP.DoIt(sItemData, Winsock.RemoteHost)
                DoSMTPResponse(sResponse)
            End If

        Catch ex As Exception
            ' Any failure while reading or parsing is logged, and the client gets a 451 reply
            ' instead of silence.
            xapGlobal.hsWritelogEx(PLUGIN_NAME, "socket_DataArrival ", ex.Message)
            DoSMTPResponse("451 Local error in processing")
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is sent for an empty reply. Sending goes through the entry at this instance's index
    ''' in oSMTPSocket, not through Me.
    ''' </summary>
    Private Sub DoSMTPResponse(ByVal sResponse As String)

        If sResponse <> "" Then
            ' If the socket is no longer connected, the reply is dropped and the session is marked
            ' over, which leads to the close below.
            If oSMTPSocket(iIndex).Winsock.State = WinsockStates.Connected Then
                oSMTPSocket(iIndex).Winsock.Send(Encoding.ASCII.GetBytes(sResponse & vbCrLf))
            Else
                oSMTP.State = SMTP_NULL
            End If

            ' The handler sets NULL when it ends a session. The close is then requested right
            ' after the reply is handed to the socket.
            If oSMTP.State = SMTP_NULL Then
                If oSMTPSocket(iIndex).Winsock.State <> WinsockStates.Closed Then
                    oSMTPSocket(iIndex).Close()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' The text after the first space, or all of it if there is no space, is Base64-decoded. It
    ''' must equal the configured user name and password joined by a colon.
    ''' </summary>
    Private Function ValidateLogin(ByRef sUserID As String) As Boolean
        Dim iSpace As Short
        iSpace = InStr(sUserID, " ")
        If iSpace > 0 Then
            Return Enc64.Decode64(Mid(sUserID, iSpace + 1)) = Headers.gLoginUserName & ":" & Headers.gLoginPassword
        Else
            Return Enc64.Decode64(sUserID) = Headers.gLoginUserName & ":" & Headers.gLoginPassword
        End If

    End Function

    ''' <summary>
    ''' This runs after every completed send and after any socket error. Each call restarts the
    ''' five-second close countdown, so an active session keeps pushing the close back.
    ''' </summary>
    Public Sub SendComplete()
        Try
            If bTCPDebug Then TCPtsoWriteLine("SendComplete: for socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
            Close()
        Catch ex As Exception
            xapGlobal.hsWritelogEx(PLUGIN_DEBUG, "WinsockArray SendComplete", ex.Message)
        End Try
    End Sub

    Public Sub Close()
        If bTCPDebug Then
            If CloseTimer.Enabled Then
                TCPtsoWriteLine("CloseCommand ReSent: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
            Else
                TCPtsoWriteLine("CloseCommand Sent: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
            End If
        End If

        ' Stop before Start restarts the 5000 ms interval, so repeated calls put off the close
        ' rather than stack up.
        If Not CloseTimer Is Nothing Then
            With CloseTimer
                .Stop()
                .Interval = 5000
                .Start()
            End With
        End If


    End Sub

    Public Sub CloseDelayed()
        Try

            CloseTimer.Stop()

            ' Skipping an already closed socket avoids a second close. Errors are only logged,
            ' because this runs from the timer.
            If Not Winsock.State = WinsockStates.Closed Then Call Winsock.Close()
        Catch ex As Exception
            xapGlobal.hsWritelogEx(PLUGIN_DEBUG, "WinsockArray Close (" & iIndex & ")", ex.Message)
        End Try
    End Sub

    Private Sub CloseTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles CloseTimer.Elapsed
        ' AutoReset is on by default for this timer, so stopping it first keeps CloseDelayed from
        ' running again every five seconds.
        CloseTimer.Stop()
        If bTCPDebug Then TCPtsoWriteLine("CloseTimer: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
        CloseDelayed()

    End Sub


End Class
