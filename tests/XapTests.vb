Imports xapmcsTemp0x

<Collection("Program")>
Public Class XapTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    ''' <summary>
    ''' Builds a header with LF line ends and a fixed uid and source, then appends sBody after the
    ''' closing brace.
    ''' </summary>
    Private Function Message(ByVal sClass As String, ByVal sTarget As String, ByVal sBody As String) As String
        Return "xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF.9999:0000" & vbLf & "class=" & sClass & vbLf & _
               "source=acme.tester.one" & vbLf & "target=" & sTarget & vbLf & "}" & vbLf & sBody
    End Function

    <Fact>
    Public Sub HeartbeatAnnouncesTheProgramAndItsPort()
        ' The fixture waited for a heartbeat, so at least one is there.
        Dim sBeat As String = P.Hub.Messages("xap-hbeat")(0)
        Assert.Contains("class=xap-hbeat.alive", sBeat)
        Assert.Contains("source=" & Common.PLUGIN_XAP_SOURCE & vbLf, sBeat)
        Assert.Contains("uid=FF.0007:0000", sBeat)
        Assert.Contains("interval=60", sBeat)
        Assert.Contains("port=" & P.Hub.ProgramPort, sBeat)
    End Sub

    <Fact>
    Public Sub QueryGetsOneInfoPerChannelAndOtherTargetsAreIgnored()
        ' A device record first, then a wait for any message naming the channel, so the program
        ' knows the sensor before it is queried.
        P.Device.Send("Temp #01 [00000000000XA110] = 65.0F")
        Assert.True(WaitFor(Function() P.Hub.Messages("00000000000XA110.Temperature").Count > 0))
        ' Aimed at another source. After 1.5 s, no info for the sensor may have arrived.
        P.Hub.Send(Message("xAPBSC.query", "acme.other.thing:>", "request" & vbLf & "{" & vbLf & "}" & vbLf))
        Threading.Thread.Sleep(1500)
        Assert.Empty(P.Hub.Messages("xAPBSC.info").Where(Function(s) s.Contains("00000000000XA110")))
        P.Hub.Send(Message("xAPBSC.query", Common.PLUGIN_XAP_SOURCE & ":>", "request" & vbLf & "{" & vbLf & "}" & vbLf))
        Assert.True(WaitFor(Function() P.Hub.Messages("xAPBSC.info").Any(Function(s) s.Contains("00000000000XA110.Temperature") And s.Contains("Text=65"))))
        ' Counts every info received since the fixture started, so only one info for this channel
        ' may ever have gone out.
        Assert.Single(P.Hub.Messages("xAPBSC.info").Where(Function(s) s.Contains("00000000000XA110.Temperature")))
    End Sub

    <Fact>
    Public Sub CommandsReachTheDevice()
        P.Device.Clear()
        ' A BSC command naming output 1 must reach the device as "RLY01 ON". Then a Temp0x
        ' command's text goes to the device as it stands.
        P.Hub.Send(Message("xAPBSC.cmd", Common.PLUGIN_XAP_SOURCE & ":>", "output.state.1" & vbLf & "{" & vbLf & "ID=000A" & vbLf & "State=ON" & vbLf & "}" & vbLf))
        Assert.True(WaitFor(Function() P.Device.Received.Contains("RLY01 ON")), P.Device.Received)
        P.Hub.Send(Message("Temp0x.cmd", Common.PLUGIN_XAP_SOURCE, "output.command" & vbLf & "{" & vbLf & "Command=VER" & vbLf & "}" & vbLf))
        Assert.True(WaitFor(Function() P.Device.Received.Contains("VER")), P.Device.Received)
        ' A relay record is sent back, with nothing awaited afterwards.
        P.Device.Send("Relay #01 [000000000000A429] = on,off,off,off")
    End Sub

    <Fact>
    Public Sub ReceivedMessagesKeepTheirSectionsAndOneThatFailsStopsNoLaterOne()
        Dim m As New xapHTTPTray.XapMessage
        m.FromXap(Message("acme.any", "*", "first" & vbLf & "{" & vbLf & "a=1" & vbLf & "}" & vbLf & "second" & vbLf & "{" & vbLf & "b=2" & vbLf & "}" & vbLf))
        Assert.Equal({"first", "second"}, m.MsgSection)
        Assert.Equal("2", m.GetItem("second", "b"))

        Dim oHost As Object = xapHTTPTray.Headers.oCallback
        ' The one-shot fault host replaces the callback. The flag turning False shows the first
        ' message reached it. A later command must still get through, and the Finally block
        ' restores the real host.
        Dim oFaulty As New FaultyHost(oHost) With {.ThrowOnMessage = True}
        xapHTTPTray.Headers.oCallback = oFaulty
        Try
            P.Hub.Send(Message("acme.any", Common.PLUGIN_XAP_SOURCE, "x" & vbLf & "{" & vbLf & "}" & vbLf))
            Assert.True(WaitFor(Function() Not oFaulty.ThrowOnMessage))
            Threading.Thread.Sleep(500)
            P.Device.Clear()
            P.Hub.Send(Message("Temp0x.cmd", Common.PLUGIN_XAP_SOURCE, "output.command" & vbLf & "{" & vbLf & "Command=VER" & vbLf & "}" & vbLf))
            Assert.True(WaitFor(Function() P.Device.Received.Contains("VER")), P.Device.Received)
        Finally
            xapHTTPTray.Headers.oCallback = oHost
        End Try
    End Sub

    <Fact>
    Public Sub PeriodicReportSendsInfoMessages()
        P.Device.Send("Temp #01 [00000000000XA110] = 66.0F")
        Dim iBefore As Integer = P.Hub.Messages("xAPBSC.info").Count
        ' Turns on the periodic report with a 300 ms timer. At least two further infos must
        ' appear, and the Finally block restores 0 and 60000.
        Common.gSendBSCinfo = 1
        xAPGlobal.BSCTimer.Interval = 300
        Try
            Assert.True(WaitFor(Function() P.Hub.Messages("xAPBSC.info").Count > iBefore + 1))
        Finally
            Common.gSendBSCinfo = 0
            xAPGlobal.BSCTimer.Interval = 60000
        End Try
    End Sub

    <Fact>
    Public Sub FilesAndMessagesGoOutAsTheyAre()
        Dim sText As String = Message("acme.file", "*", "body" & vbLf & "{" & vbLf & "x=1" & vbLf & "}" & vbLf)
        ' The file is written with CRLF. The hub must receive both the file and the message
        ' exactly as the LF text.
        IO.File.WriteAllText(IO.Path.Combine(ProgramFixture.Folder, "xAP", "test.xap"), sText.Replace(vbLf, vbCrLf))
        Common.hs.SendXapFile("test.xap")
        Common.hs.SendXapMessage(sText.Replace("acme.file", "acme.text"))
        Assert.True(WaitFor(Function() P.Hub.Received.Contains(sText) And P.Hub.Received.Contains(sText.Replace("acme.file", "acme.text"))))
    End Sub

    <Fact>
    Public Sub LogLinesGoToTheTraceFileAndOutAsEventsQueuedUntilReady()
        ' While gXAPReady is False, two sends are held back. The send after it turns True must let
        ' out all three in order, each carrying n=1, n=2 or n=3, built from the name and value
        ' joined by Chr(1).
        xapHTTPTray.xapGlobal.gXAPReady = False
        Common.hs.SendXap("", "acme.queued", "s", "n" & Chr(1) & "1")
        Common.hs.SendXap("", "acme.queued", "s", "n" & Chr(1) & "2")
        Threading.Thread.Sleep(500)
        Assert.Empty(P.Hub.Messages("acme.queued"))
        xapHTTPTray.xapGlobal.gXAPReady = True
        Common.hs.SendXap("", "acme.queued", "s", "n" & Chr(1) & "3")
        Assert.True(WaitFor(Function() P.Hub.Messages("acme.queued").Count = 3))
        Assert.Equal({"n=1", "n=2", "n=3"}, P.Hub.Messages("acme.queued").Select(Function(s) s.Split(vbLf)(10)))

        ' A plain log line goes out as a Homeseer.Event. A Debug line is not sent, but both lines
        ' reach the trace file under Data, whose path is compared after backslashes become
        ' slashes.
        Common.hs.Writelog("xapmcsTemp0x", "plain line")
        Common.hs.Writelog("xapmcsTemp0x Debug", "debug line")
        Assert.True(WaitFor(Function() P.Hub.Messages("Data=plain line").Any(Function(s) s.Contains("class=Homeseer.Event"))))
        Threading.Thread.Sleep(500)
        Assert.Empty(P.Hub.Messages("debug line"))
        Dim sTrace As String = IO.File.ReadAllText(Common.hs.MessageFile)
        Assert.Contains("| xapmcsTemp0x plain line", sTrace)
        Assert.Contains("| debug line", sTrace)
        Assert.StartsWith(IO.Path.Combine(ProgramFixture.Folder, "Data"), Common.hs.MessageFile.Replace("\", "/"))
    End Sub
End Class
