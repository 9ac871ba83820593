' Serves HTTP requests taken from an HttpListener: each accepted context is checked by
' Authenticate, then ProcessURI routes it by file extension. Image-like files are sent from disk
' by SendBinary, text files by SendText, and other paths as a page built by oCallback.SendPage.
' FullPath keeps disk reads inside the HTML folder under gHomeseerPath and returns an empty string
' for anything outside it, which the senders then answer with 404. SendText writes through
' SendString, so both send UTF-8 bytes with a byte-accurate length. The code reads the shared
' settings gLoginUserName, gLoginPassword, gHomeseerPath and DebugLog but never writes them, and
' it logs failures instead of rethrowing them.
Imports System.Net

Public Class HttpWorker
    ''' <summary>
    ''' Runs once per accepted request. The Finally queues a fresh worker for the next request, so
    ''' the listener keeps accepting even when this request throws, until it is stopped or closed.
    ''' </summary>
    Public Sub Handle(ByVal ar As IAsyncResult)
        Dim listener As HttpListener = DirectCast(ar.AsyncState, HttpListener)
        Try
            ' A stopped or closed listener makes EndGetContext throw one of the two exceptions
            ' caught below, which are only logged when DebugLog is set.
            Dim Context As HttpListenerContext = listener.EndGetContext(ar)
            If Authenticate(Context) Then
                ProcessURI(Context)
            Else
                ReturnUnauthorized(Context)
            End If
        Catch ex As HttpListenerException
            If DebugLog Then hsWritelogEx(PLUGIN_DEBUG, "HTTPWorker ", ex.Message)
        Catch ex As ObjectDisposedException
            If DebugLog Then hsWritelogEx(PLUGIN_DEBUG, "HTTPWorker ", ex.Message)
        Finally
            Try
                ' HttpWorker holds no fields, so a fresh instance per request shares nothing with
                ' this one.
                Dim nextWorker As New HttpWorker()
                listener.BeginGetContext(New AsyncCallback(AddressOf nextWorker.Handle), listener)
            Catch ex As InvalidOperationException
                ' A stopped or closed listener takes no next request.
            End Try
        End Try

    End Sub
    Public Shared Function Authenticate(ByVal context As HttpListenerContext) As Boolean
        Dim basicIdentity As HttpListenerBasicIdentity

        ' Check if anonymous access is allowed
        Dim schemes As System.Net.AuthenticationSchemes = HTTPServer.AuthenticationSchemesForClient(context.Request)
        ' The test masks out the Anonymous bit, so if the scheme chosen for this request includes
        ' Anonymous next to Basic, the request passes without any credentials.
        If (schemes And System.Net.AuthenticationSchemes.Anonymous) = System.Net.AuthenticationSchemes.Anonymous Then
            Return True
        End If

        ' Check if we know what the user identity is
        If context.User Is Nothing Then
            Return False
        End If

        If context.User.Identity Is Nothing Then
            Return False
        End If

        ' Host auth requires basic auth
        If TypeOf context.User.Identity Is HttpListenerBasicIdentity Then
            basicIdentity = DirectCast(context.User.Identity, HttpListenerBasicIdentity)

            ' The name matches regardless of letter case, the password only exactly. Only Basic
            ' identities get this far.
            If LCase(basicIdentity.Name) = LCase(gLoginUserName) And basicIdentity.Password = gLoginPassword Then
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Returns the host's resolved addresses as text; on failure it returns one empty string rather
    ''' than an empty array, so a caller sees Length 1.
    ''' </summary>
    Private Function GetIPList() As String()
        Try
            Dim gethost As String
            gethost = Net.Dns.GetHostName()
            Dim hostEntry As Net.IPHostEntry
            hostEntry = Net.Dns.GetHostEntry(gethost)
            ' A VB array bound is the upper index, so the array gets AddressList.Length slots; an
            ' empty list gives bound -1 and a zero-length array.
            Dim aryLocalAddrs(hostEntry.AddressList.GetUpperBound(0)) As String
            Dim intLoopIndex As Integer
            For intLoopIndex = 0 To hostEntry.AddressList.GetUpperBound(0)
                aryLocalAddrs(intLoopIndex) = hostEntry.AddressList(intLoopIndex).ToString()
            Next


            Return aryLocalAddrs
        Catch ex As Exception
            hsWritelogFileEx(PLUGIN_NAME, "GetIPList", ex.Message)
            Return New String() {""}

        End Try
    End Function
    Public Sub ProcessURI(ByVal Context As HttpListenerContext)

        ' LocalPath is the decoded path without the query string, e.g. "/img/a.png".
        Dim sUrl As String = Context.Request.Url.LocalPath
        Dim sFile As String
        Dim oRequest As New Request(0)
        Try
            ' After this, "/img/a.png" becomes "\img\a.png", matching the separators FullPath
            ' builds.
            sFile = Replace(sUrl, "/", "\")
            Dim sType As String
            sType = LCase(Right(sFile, 4))
            oRequest.GetRequest(Context)
            If Right(sType, 3) = ".js" Then sType = ".js"
            ' A path that FullPath rejects comes back empty, fails the file-exists test in
            ' SendBinary, and gets a 404.
            If sType = ".gif" Or sType = ".jpg" Or sType = ".png" Or sType = ".wmz" Or sType = ".swf" Or sType = ".ico" Then
                SendBinary(Context, FullPath(sFile))
                Exit Sub
            End If
            If sType = ".css" Or sType = ".txt" Or sType = ".htc" Or sType = ".js" Then
                SendText(Context, FullPath(sFile))
                Exit Sub
            End If
            ' The text "Unknown.txt" is sent as the body itself; no file is read.
            If sFile = "" Then
                SendString(Context, "Unknown.txt")
                Exit Sub
            End If
            ' Every other path, including "\" for the site root, is handed with the filled request
            ' to SendPage, and the string it returns is sent as HTML.
            SendString(Context, oCallback.SendPage(oRequest, sFile))


        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ProcessURI ", ex.Message)
            ' The client gets an error reply instead of waiting on an open connection.
            Context.Response.StatusCode = 500
            Context.Response.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Answers with 401, a short HTML body and a Basic challenge header, so a browser prompts for
    ''' credentials that Authenticate checks on the next request.
    ''' </summary>
    Private Sub ReturnUnauthorized(ByVal Context As HttpListenerContext)
        Try
            With Context.Response
                Dim sOut As String
                sOut = "<HTML>Unauthorized</HTML>"

                .StatusCode = 401 ' Unauthorized 
                .ContentType = "text/html"
                ' A character count works as the length here because the body is pure ASCII, which
                ' UTF-8 writes one byte per character.
                .ContentLength64 = sOut.Length
                .AddHeader("WWW-Authenticate", "Basic realm=\" & Chr(34) & "branelor\" & Chr(34))

                Dim myWriter As New IO.StreamWriter(.OutputStream)
                myWriter.Write(sOut)
                myWriter.Close()
                .OutputStream.Close()
                .Close()
            End With
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ReturnUnauthorized", ex.Message)
        End Try

    End Sub
    Private Function FullPath(ByVal sFile As String) As String
        ' Inputs of zero or one character, such as "\", are returned unchanged without the
        ' containment test below.
        If sFile.Length < 2 Then Return sFile
        Dim sPath As String
        sPath = Replace(sFile, "/", "\")
        ' Rooted paths such as "\img\a.png" become gHomeseerPath & "\HTML\img\a.png", and relative
        ' names get the same folder plus a separator. UNC ("\\...") and drive ("C:...") paths are
        ' kept as given and then pass only if they lie inside the HTML folder.
        If Left(sPath, 1) = "\" Then
            If Left(sPath, 2) <> "\\" Then
                sPath = gHomeseerPath & "\HTML" & sPath
            End If
        Else
            If Mid(sPath, 2, 1) <> ":" Then
                sPath = gHomeseerPath & "\HTML\" & sPath
            End If
        End If

        ' The trailing separator stops a sibling such as "HTMLX" from passing the prefix test. For
        ' example, with base "D:\HS\HTML\", the input "\..\x.txt" resolves to "D:\HS\x.txt" and
        ' the function returns empty. GetFullPath gives the platform's separator.
        Dim sBase As String = IO.Path.GetFullPath(gHomeseerPath & "\HTML").TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim sFull As String = IO.Path.GetFullPath(sPath)
        If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Return String.Empty
        End If

        Return sFull

    End Function
    Private Sub SendString(ByVal Context As HttpListenerContext, ByVal sText As String)
        Dim lStep As Int32
        Try
            Dim Bytes() As Byte
            Bytes = New System.Text.UTF8Encoding().GetBytes(sText)
            With Context.Response
                lStep = 10
                .ContentType = "text/html"
                lStep = 20
                ' The length counts encoded bytes, not characters, so "é" adds 2.
                .ContentLength64 = Bytes.Length
            End With
            ' A failed write, for example from a disconnected client, is logged only under
            ' DebugLog, while failures while setting headers fall to the outer handlers, which
            ' close the response.
            Try
                Dim OutputStream As IO.Stream
                OutputStream = Context.Response.OutputStream

                lStep = 30
                OutputStream.Write(Bytes, 0, Bytes.Length)

                lStep = 40
                ' Closing the output stream completes the response to the client.
                OutputStream.Close()
                OutputStream = Nothing

            Catch ex As Exception
                If DebugLog Then hsWritelogEx(PLUGIN_NAME, "HTTPServerString Length=" & sText.Length.ToString, ex.Message)
            End Try


        Catch ex As System.Net.ProtocolViolationException
            hsWritelogEx(PLUGIN_NAME, "HTTPServerSendStringProtocol ", ex.Message)
            If Context.Response IsNot Nothing Then
                If Context.Response.OutputStream IsNot Nothing Then
                    Context.Response.OutputStream.Close()
                End If
                Context.Response.Close()
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HTTPServerSendString ", ex.Message)
            If Context.Response IsNot Nothing Then
                If Context.Response.OutputStream IsNot Nothing Then
                    Context.Response.OutputStream.Close()
                End If
                Context.Response.Close()
            End If

        End Try
    End Sub
    Private Sub SendText(ByVal Context As HttpListenerContext, ByVal sFileIn As String)
        Try
            If IO.File.Exists(sFileIn) Then
                ' FileShare.ReadWrite lets the file be read while another process still has it
                ' open for writing.
                Using fs As New IO.FileStream(sFileIn, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Using sr As New IO.StreamReader(fs)
                        SendString(Context, sr.ReadToEnd)
                        sr.Close()
                    End Using
                    fs.Close()
                End Using

            Else
                ' The 404 status is set before SendString, which keeps it and sends the message as
                ' the body.
                Context.Response.StatusCode = 404
                SendString(Context, sFileIn & " not available")
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HTTPServerSendText " & sFileIn, ex.Message)
        End Try
    End Sub
    Private Sub SendBinary(ByVal Context As HttpListenerContext, ByVal sFileIn As String)
        Dim Bytes() As Byte = Nothing
        Dim lStep As Integer

        Try
            If IO.File.Exists(sFileIn) Then
                Dim fInfo As New IO.FileInfo(sFileIn)
                ' A file longer than Integer.MaxValue bytes makes this conversion throw, and the
                ' outer Catch logs it.
                Dim iSize As Integer = CType(fInfo.Length, Integer)

                Dim f As New IO.FileStream(sFileIn, IO.FileMode.Open, IO.FileAccess.Read)

                Dim r As New IO.BinaryReader(f)
                lStep = 10
                Bytes = r.ReadBytes(iSize)
                lStep = 20

                r.Close()
                lStep = 30
                f.Close()
                With Context.Response
                    lStep = 40
                    lStep = 50
                    ' The type comes from the last three characters, e.g. "a.png" gives
                    ' "image/png" and "x.ico" gives "image/ico".
                    .ContentType = "image/" & Right(sFileIn, 3)
                    lStep = 60
                    .ContentLength64 = Bytes.Length

                End With

                Try
                    Dim OutputStream As IO.Stream
                    OutputStream = Context.Response.OutputStream

                    OutputStream.Write(Bytes, 0, Bytes.Length)

                    OutputStream.Close()
                    OutputStream = Nothing

                Catch ex As Exception
                    If DebugLog Then
                        hsWritelogEx(PLUGIN_NAME, "HTTPServerSend Binary Length=" & Bytes.Length.ToString & " " & sFileIn, ex.Message)
                    End If

                End Try
            Else

                lStep = 90
                Context.Response.StatusCode = 404
                lStep = 100
                ' Closing the output stream sends the 404 with an empty body.
                Context.Response.OutputStream.Close()

            End If
        Catch ex As Exception
            Dim sError As String
            lStep = 110
            ' Bytes is still Nothing when the failure came before the file was read, so the log
            ' shows "Null" instead of a length.
            If Bytes Is Nothing Then
                lStep = 120
                sError = "Null"
            Else
                lStep = 130
                sError = Bytes.Length
            End If

            lStep = 140
            hsWritelogEx(PLUGIN_NAME, "HTTPServerSend Binary Length=" & sError & " " & sFileIn, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Gives back the path when the file exists, otherwise vbNullString, which is Nothing.
    ''' </summary>
    Function FileExistsLinux(ByVal sPath As String) As String
        If IO.File.Exists(sPath) Then
            Return sPath
        Else
            Return vbNullString
        End If

    End Function
End Class
