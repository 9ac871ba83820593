''' <summary>
''' The server side of one SMTP dialogue. DoIt takes the text received (or "CONN" / "SMTP" at
''' connect) and returns the replies to send, "" when there is none yet. A complete mail goes to
''' the log with its sender, recipients and subject.
''' </summary>
Public Class SMTP
    Const SMTP_NULL As Short = 0
    Const SMTP_HEADER As Short = 1
    Const SMTP_DATA As Short = 2
    Const SMTP_MIME As Short = 3

    ''' <summary>
    ''' State chooses how DoLine treats each line. At SMTP_NULL, after QUIT, DoIt stops handling
    ''' lines.
    ''' </summary>
    Public State As Short
    Public Stream As IO.MemoryStream
    Public Boundry As String

    ''' <summary>
    ''' sBuffer keeps a partial line from one DoIt call to the next.
    ''' </summary>
    Private sBuffer As String = ""
    Private sFrom As String = ""
    Private sTo As String = ""
    Private sSubject As String = ""

    Public Function DoIt(ByVal sText As String, ByVal sRemoteHost As String) As String
        ' "CONN" resets the dialogue and returns the greeting, while "SMTP" resets it silently.
        ' Both discard any partial line.
        If sText = "CONN" Or sText = "SMTP" Then
            State = SMTP_HEADER
            sBuffer = ""
            Reset()
            If sText = "CONN" Then Return "220 " & GetThisComputerName() & " " & PLUGIN_NAME & " SMTP ready"
            Return ""
        End If
        Dim aReplies As New List(Of String)
        sBuffer &= sText
        Dim i As Integer = InStr(sBuffer, vbLf)
        ' After QUIT, any remaining text stays in sBuffer unprocessed.
        Do While i > 0 And State <> SMTP_NULL
            ' Lines end at LF, and a trailing CR is removed. For example, "HELO x\r\nMA" handles
            ' "HELO x" and keeps "MA" for the next call.
            Dim sLine As String = Left(sBuffer, i - 1).TrimEnd(vbCr)
            sBuffer = Mid(sBuffer, i + 1)
            Dim sReply As String = DoLine(sLine, sRemoteHost)
            If sReply <> "" Then aReplies.Add(sReply)
            i = InStr(sBuffer, vbLf)
        Loop
        ' The replies are joined with CRLF, and no CRLF is added after the last one.
        Return Join(aReplies.ToArray, vbCrLf)
    End Function

    Private Function DoLine(ByVal sLine As String, ByVal sRemoteHost As String) As String
        If State = SMTP_DATA Or State = SMTP_MIME Then
            If sLine = "." Then
                State = SMTP_HEADER
                hsWritelog(PLUGIN_NAME, "SMTP mail from " & sFrom & " to " & sTo & " Subject: " & sSubject & " (" & sRemoteHost & ")")
                Reset()
                Return "250 OK"
            End If
            ' Only the first Subject header is kept, and it is matched whatever its case.
            If sSubject = "" And LCase(Left(sLine, 8)) = "subject:" Then sSubject = Trim(Mid(sLine, 9))
            Return ""
        End If
        ' The command is taken from the first four characters, whatever their case.
        Dim sCommand As String = UCase(Left(sLine, 4))
        Select Case sCommand
            Case "HELO", "EHLO"
                Return "250 " & GetThisComputerName()
            Case "MAIL"
                ' The text after the first colon is kept, so "MAIL FROM:<a@b>" gives "<a@b>". With
                ' no colon, the appended ":" makes the result "".
                sFrom = Trim(Mid(sLine, InStr(sLine & ":", ":") + 1))
                Return "250 OK"
            Case "RCPT"
                ' Each RCPT adds its address to sTo, separated by a space.
                sTo = Trim(sTo & " " & Trim(Mid(sLine, InStr(sLine & ":", ":") + 1)))
                Return "250 OK"
            Case "DATA"
                State = SMTP_DATA
                Return "354 End data with <CR><LF>.<CR><LF>"
            Case "RSET"
                Reset()
                Return "250 OK"
            Case "NOOP"
                Return "250 OK"
            Case "QUIT"
                State = SMTP_NULL
                Return "221 Bye"
            Case Else
                Return "500 Command not recognised"
        End Select
    End Function

    Private Sub Reset()
        sFrom = ""
        sTo = ""
        sSubject = ""
    End Sub
End Class
