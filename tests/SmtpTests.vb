Imports System.Net.Sockets
Imports xapmcsTemp0x

''' <summary>
''' A host of its own that gives SMTPPort and hands everything else to the program's form, so the
''' program goes on working after this Startup.
''' </summary>
Public Class SmtpHost
    Public Const SMTP_PORT As String = "18025"
    Private ReadOnly oForm As Object

    Public Sub New(ByVal oProgramForm As Object)
        oForm = oProgramForm
    End Sub

    ''' <summary>
    ''' Answers the SMTP port and onconnectresponse itself and passes other property names, pages,
    ''' messages and tray clicks on to the form by late-bound calls.
    ''' </summary>
    Public Function GetProperty(ByVal sName As String) As Object
        If LCase(sName) = "smtpport" Then Return SMTP_PORT
        If LCase(sName) = "onconnectresponse" Then Return "1"
        Return oForm.GetProperty(sName)
    End Function

    Public Function SendPage(ByVal oRequest As xapHTTPTray.Request, ByRef sPage As String) As String
        Return oForm.SendPage(oRequest, sPage)
    End Function

    Public Sub xAPMessage(ByVal oMessage As xapHTTPTray.XapMessage)
        oForm.xAPMessage(oMessage)
    End Sub

    Public Sub TraySelection(ByVal iLine As Short)
        oForm.TraySelection(iLine)
    End Sub
End Class

<Collection("Program")>
Public Class SmtpTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    Private Class Session
        ''' <summary>
        ''' Connecting happens when the Session is made; Say sends one line with CR LF and reads one
        ''' reply line.
        ''' </summary>
        Public Client As New TcpClient("127.0.0.1", CInt(SmtpHost.SMTP_PORT))
        Public Reader As New IO.StreamReader(Client.GetStream)

        Public Function Say(ByVal sText As String) As String
            Dim b() As Byte = Text.Encoding.ASCII.GetBytes(sText & vbCrLf)
            Client.GetStream.Write(b, 0, b.Length)
            Return Reader.ReadLine
        End Function
    End Class

    <Fact>
    Public Sub MailsOnOneConnectionAreAnsweredAndLogged()
        ' Started from the program's own thread, as a host starts it, so its tray stays on that thread.
        Dim oForm As Windows.Forms.Control = P.Form
        ' Startup runs only when no SMTP server exists yet, so the server is started once however
        ' many times the test runs in the fixture.
        If xapHTTPTray.Headers.oSMTPServer Is Nothing Then oForm.Invoke(Sub() Common.hs.Startup(New SmtpHost(P.Form)))
        Dim a As New Session
        Assert.StartsWith("220 ", a.Reader.ReadLine)
        Assert.StartsWith("250 ", a.Say("EHLO tester"))
        For Each sSubject As String In {"First mail", "Second mail"}
            Assert.StartsWith("250 ", a.Say("MAIL FROM:<me@example.org>"))
            Assert.StartsWith("250 ", a.Say("RCPT TO:<you@example.org>"))
            Assert.StartsWith("354 ", a.Say("DATA"))
            ' The lone dot line ends the mail data, so each mail gets its 250 as soon as it is
            ' sent.
            Assert.StartsWith("250 ", a.Say("Subject: " & sSubject & vbCrLf & vbCrLf & "Hello" & vbCrLf & "."))
        Next
        ' A MIME mail: its headers come first, the rest and the end of data later.
        Assert.StartsWith("250 ", a.Say("MAIL FROM:<me@example.org>"))
        Assert.StartsWith("250 ", a.Say("RCPT TO:<you@example.org>"))
        Assert.StartsWith("354 ", a.Say("DATA"))
        Dim bHeaders() As Byte = Text.Encoding.ASCII.GetBytes("Subject: Third mail" & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""XYZ""" & vbCrLf & vbCrLf)
        a.Client.GetStream.Write(bHeaders, 0, bHeaders.Length)
        ' The pause makes the headers arrive on their own before the body, so the server must join
        ' the two reads into one mail.
        Threading.Thread.Sleep(300)
        Assert.StartsWith("250 ", a.Say("--XYZ" & vbCrLf & vbCrLf & "Hello" & vbCrLf & "--XYZ--" & vbCrLf & "."))
        Assert.StartsWith("5", a.Say("WHAT now"))
        ' A second client at the same time is served too.
        Dim b As New Session
        Assert.StartsWith("220 ", b.Reader.ReadLine)
        Assert.StartsWith("250 ", b.Say("NOOP"))
        Assert.StartsWith("250 ", a.Say("RSET"))
        Assert.StartsWith("221 ", b.Say("QUIT"))
        Assert.StartsWith("221 ", a.Say("QUIT"))
        Dim dQuit As Date = Now
        ' After QUIT the server closes the connection; ReadLine gives Nothing at end of stream,
        ' and the close must come 4 to 8 s after QUIT.
        Assert.Null(a.Reader.ReadLine)
        Assert.InRange((Now - dQuit).TotalSeconds, 4, 8)
        ' Each mail is written to the program's message file with sender, recipient and subject on
        ' one line.
        Dim sTrace As String = IO.File.ReadAllText(Common.hs.MessageFile)
        Assert.Contains("SMTP mail from <me@example.org> to <you@example.org> Subject: First mail", sTrace)
        Assert.Contains("Subject: Second mail", sTrace)
        Assert.Contains("Subject: Third mail", sTrace)
    End Sub
End Class
