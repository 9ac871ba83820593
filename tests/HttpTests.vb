Imports System.Net
Imports xapmcsTemp0x

<Collection("Program")>
Public Class HttpTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    <Fact>
    Public Sub StatusPageShowsSensorsAndSettings()
        P.Device.Send("Switch #01 [000000000000A312] = off")
        Assert.True(WaitFor(Function() Common.SensorDictionary.ContainsKey("000000000000A312I")))
        Dim sPage As String = HttpGet(P.Url & "/stat")
        ' The switch row's key must appear as a table cell, each setting named in gArrIniKey as a
        ' form field, and the device's address and port as a field value.
        Assert.Contains(">000000000000A312I</td>", sPage)
        For Each sKey As String In xAPGlobal.gArrIniKey
            Assert.Contains("name='" & sKey & "'", sPage)
        Next
        Assert.Contains("value='127.0.0.1:" & P.Device.Port & "'", sPage)
        Assert.EndsWith("</body></html>", sPage)
    End Sub

    <Fact>
    Public Sub SaveStoresSettingsAndSensorsAndReloadsThem()
        P.Device.Send("Switch #01 [000000000000A312] = off", "Temp #02 [00000000000EE010] = 60.0F")
        Assert.True(WaitFor(Function() Common.SensorDictionary.ContainsKey("00000000000EE010")))
        Dim sPage As String = HttpGet(P.Url & "/stat")
        ' RowOf finds the row the page drew for a key; fields such as Name, Cal, Reverse and Type
        ' end in that row number.
        Dim sRow As String = RowOf(sPage, "000000000000A312I")
        ' A changed type is posted as its option's number, an unchanged one as its name.
        HttpPost(P.Url & "/stat", FormBody(sPage, "Save=Save&wdtstring=QZ&metricbaro=1&Name" & sRow & "=Back Door&Cal" & sRow & "=2.5&Reverse" & sRow & "=1&Type" & RowOf(sPage, "00000000000EE010") & "=20"))
        ' The ini file stores the watchdog string in double quotes, while WDTString holds it bare.
        Assert.Equal("""QZ""", Common.hs.GetIniSetting("Temp0x", "wdtstring", "", "xapmcsTemp0x.ini"))
        Assert.Equal("QZ", Common.WDTString)
        Assert.True(Common.MetricBaro)
        Dim sIni As String = IO.File.ReadAllText(IO.Path.Combine(ProgramFixture.Folder, "Config", "xapmcsTemp0x.ini"))
        ' The space in Back Door is stored as an underscore, both in the ini file and in the
        ' sensor's Name.
        Assert.Contains("000000000000A312I=Back_Door", sIni)
        Assert.Contains("000000000000A312I=2.5", sIni)
        ' After the type change, the sensor's ini line is keyed by its serial with V appended.
        Assert.Contains(vbCrLf & "00000000000EE010V=", sIni)
        Dim oSwitch As Sensor = Common.SensorDictionary("000000000000A312I")
        Assert.Equal("Back_Door", oSwitch.Name(0))
        Assert.Equal(2.5!, oSwitch.Calibration(0))
        Assert.True(oSwitch.ReversePolarity(0))
        Assert.Equal(0S, oSwitch.Ignore(0))
        ' Accepted sensors stay accepted, since the page posts them back as shown.
        Assert.Equal(0S, Common.SensorDictionary("000000000000A110").Ignore(0))
        ' An empty metricbaro turns the setting off; the page this post returns is kept to stand
        ' in for one left open across a restart.
        sPage = HttpPost(P.Url & "/stat", FormBody(HttpGet(P.Url & "/stat"), "Save=Save&wdtstring=&metricbaro=&Reverse" & sRow & "="))
        Assert.False(Common.MetricBaro)
        ' A page left open across a restart is saved before the program has drawn one: its rows
        ' cannot be told apart, so the sensors keep what they have.
        GetType(Common).Assembly.GetType("xapmcsTemp0x.StatusASP").GetField("oRS", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        HttpPost(P.Url & "/stat", FormBody(sPage, "Save=Save"))
        Assert.Equal("2.5", Common.hs.GetIniSetting("Devices_Cal", "000000000000A312I", "", "xapmcsTemp0x.ini"))
    End Sub

    <Fact>
    Public Sub ButtonsQueryAndSwitch()
        P.Device.Send("Temp #01 [00000000000XA110] = 64.0F")
        Dim iBefore As Integer = P.Hub.Messages("xAPBSC.info").Count
        HttpPost(P.Url & "/stat", "clientinput=yes&clientvalue=yes&BSCQuery=Report")
        Assert.True(WaitFor(Function() P.Hub.Messages("xAPBSC.info").Count > iBefore))
        P.Device.Clear()
        ' The button B02 becomes the device command RLY02 OFF, so the relay number is the button's
        ' name after its first letter.
        HttpPost(P.Url & "/stat", "clientinput=B02&clientvalue=OFF")
        Assert.True(WaitFor(Function() P.Device.Received.Contains("RLY02 OFF")), P.Device.Received)
        ' The relay report answers the command, which clears the wait for an acknowledgement, as
        ' the queue test shows, so nothing is resent into later tests.
        P.Device.Send("Relay #01 [000000000000A429] = on,off,off,off")
    End Sub

    <Fact>
    Public Sub HeaderClicksSortAndASecondClickReverses()
        ' Collects, in page order, the serials of 16 to 18 characters that follow 'Left'> in the
        ' page.
        Dim fSerials As Func(Of String, List(Of String)) = Function(s) Text.RegularExpressions.Regex.Matches(s, "'Left'>([0-9A-Z_]{16,18})</td>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToList
        Dim aUp As List(Of String) = fSerials(HttpPost(P.Url & "/stat", "clientinput=yes&clientvalue=yes&Serial=Serial"))
        Assert.True(aUp.Count > 3)
        ' Order is checked with ordinal comparison, so digits come before upper-case letters and
        ' the underscore after them.
        Assert.Equal(aUp.OrderBy(Function(s) s, StringComparer.Ordinal), aUp)
        Dim aDown As List(Of String) = fSerials(HttpPost(P.Url & "/stat", "clientinput=yes&clientvalue=yes&Serial=Serial"))
        Assert.Equal(aUp.AsEnumerable.Reverse, aDown)
        ' STATUS has no column of its own: the page is still drawn whole.
        Dim sPage As String = HttpPost(P.Url & "/stat", "clientinput=yes&clientvalue=yes&Status=Status")
        ' The same number of rows and the closing tags show that a key with no column still draws
        ' every row.
        Assert.Equal(aUp.Count, fSerials(sPage).Count)
        Assert.EndsWith("</body></html>", sPage)
        HttpPost(P.Url & "/stat", "clientinput=yes&clientvalue=yes&Serial=Serial")
    End Sub

    <Fact>
    Public Sub NoHeaderSwitchesAndSaveFollowsTheDrawnOrder()
        ' Not accepted yet: first by serial, after the accepted sensors by A.
        P.Device.Send("Temp #01 [0000000000000010] = 60.0F")
        Assert.True(WaitFor(Function() Common.SensorDictionary.ContainsKey("0000000000000010")))
        P.Device.Clear()
        Assert.EndsWith("</body></html>", HttpPost(P.Url & "/stat", "clientinput=yes&clientvalue=yes&Rev=Rev"))
        Dim sPage As String = HttpPost(P.Url & "/stat", "clientinput=yes&clientvalue=yes&A=A")
        ' The save follows the order the page was drawn in, so the row RowOf finds after the A
        ' sort names the new sensor.
        HttpPost(P.Url & "/stat", FormBody(sPage, "Save=Save&Name" & RowOf(sPage, "0000000000000010") & "=Shed"))
        Assert.Equal("Shed", Common.hs.GetIniSetting("Devices_Name", "0000000000000010", "", "xapmcsTemp0x.ini"))
        Threading.Thread.Sleep(1500)
        ' B02 gave RLY02 OFF earlier, so treating this form's clientinput of yes the same way
        ' would send RLYes; after 1.5 s none must have gone out.
        Assert.DoesNotContain("RLYes", P.Device.Received)
        ' A key without a column of its own gives the serial order again.
        HttpPost(P.Url & "/stat", "clientinput=yes&clientvalue=yes&Status=Status")
    End Sub

    <Fact>
    Public Sub APageThatFailsGetsAnErrorReply()
        Dim oHost As Object = xapHTTPTray.Headers.oCallback
        ' FaultyHost wraps the real callback host and is set to throw on pages; the original host
        ' is put back in Finally.
        xapHTTPTray.Headers.oCallback = New FaultyHost(oHost) With {.ThrowOnPage = True}
        Try
            Dim ex = Assert.Throws(Of WebException)(Sub() HttpGet(P.Url & "/comm"))
            Assert.Equal(HttpStatusCode.InternalServerError, CType(ex.Response, HttpWebResponse).StatusCode)
        Finally
            xapHTTPTray.Headers.oCallback = oHost
        End Try
    End Sub

    <Fact>
    Public Sub CommPageShowsTheLineAndSendsCommands()
        P.Device.Send("Temp #01 [00000000000XA110] = 63.0F")
        ' Links.htm in the program's own HTML folder is copied into the page as it stands.
        IO.Directory.CreateDirectory(IO.Path.Combine(ProgramFixture.Folder, "HTML", "xapmcsTemp0x"))
        IO.File.WriteAllText(IO.Path.Combine(ProgramFixture.Folder, "HTML", "xapmcsTemp0x", "Links.htm"), "<a href='/x'>My link</a>")
        Dim sPage As String = HttpGet(P.Url & "/comm")
        Assert.Contains("<a href='/x'>My link</a>", sPage)
        Assert.Contains("Temp #01 [00000000000XA110] = 63.0F", sPage)
        Assert.Contains("VER: Display Temp05 firmware version", sPage)
        P.Device.Clear()
        HttpPost(P.Url & "/comm", "temp05cmd=VER&sendcmd=Send+Command")
        ' The posted command must reach the device followed by CR LF.
        Assert.True(WaitFor(Function() P.Device.Received.Contains("VER" & vbCrLf)), P.Device.Received)
    End Sub

    <Fact>
    Public Sub MessagePageShowsTheDaysLog()
        Common.hs.Writelog("xapmcsTemp0x", "a line for the page")
        Assert.Contains("a line for the page", HttpGet(P.Url & "/mess"))
    End Sub

    <Fact>
    Public Sub StaticFilesComeOnlyFromTheHtmlFolder()
        IO.Directory.CreateDirectory(IO.Path.Combine(ProgramFixture.Folder, "HTML", "images"))
        ' The image bytes must come back unchanged, with image/png as the content type.
        Dim bImage() As Byte = {137, 80, 78, 71, 0, 1, 2}
        IO.File.WriteAllBytes(IO.Path.Combine(ProgramFixture.Folder, "HTML", "images", "dot.png"), bImage)
        IO.File.WriteAllText(IO.Path.Combine(ProgramFixture.Folder, "HTML", "look.css"), "body {}")
        IO.File.WriteAllText(IO.Path.Combine(ProgramFixture.Folder, "secret.txt"), "not for you")
        Using w As New WebClient
            Assert.Equal(bImage, w.DownloadData(P.Url & "/images/dot.png"))
            Assert.Equal("image/png", w.ResponseHeaders("Content-Type"))
            Assert.Equal("body {}", w.DownloadString(P.Url & "/look.css"))
        End Using
        Dim ex = Assert.Throws(Of WebException)(Sub() HttpGet(P.Url & "/images/none.gif"))
        Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
        ' A raw socket is used because WebClient would normalise /../ out of the URL; the request
        ' must get 404 and none of the file that lies beside the HTML folder.
        Using c As New Sockets.TcpClient("127.0.0.1", CInt(ProgramFixture.HTTP_PORT))
            Dim b() As Byte = Text.Encoding.ASCII.GetBytes("GET /../secret.txt HTTP/1.0" & vbCrLf & vbCrLf)
            c.GetStream.Write(b, 0, b.Length)
            Dim sReply As String = New IO.StreamReader(c.GetStream).ReadToEnd
            Assert.Contains(" 404 ", sReply)
            Assert.DoesNotContain("not for you", sReply)
        End Using
    End Sub

    <Fact>
    Public Sub HomeSeerHeaderComesFromTheHost()
        Common.gHSHeader = True
        Try
            Dim sPage As String = HttpGet(P.Url & "/comm")
            Assert.Contains("<title>HomeSeer</title>", sPage)
            ' The host header's relative link to /stat appears made absolute, with this computer's
            ' name and port 80.
            Assert.Contains("location.href='http://" & xAPGlobal.gThisComputer & ":80/stat'", sPage)
        Finally
            Common.gHSHeader = False
        End Try
    End Sub

    ''' <summary>
    ''' A client in a network namespace of its own, on another subnet, reaches the server through
    ''' a veth pair.
    ''' </summary>
    <Fact>
    Public Sub ClientOutsideTheSubnetsMustLogIn()
        Dim fRun As Func(Of String, String) = Function(sArgs)
                                                   ' Runs the ip command and returns its standard
                                                   ' output, which for the curl calls is only the
                                                   ' status code written by -w.
                                                   Dim o As Process = Process.Start(New ProcessStartInfo("ip", sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
                                                   Dim sOut As String = o.StandardOutput.ReadToEnd
                                                   o.WaitForExit()
                                                   Return sOut
                                               End Function
        ' Any namespace left over from an earlier run is removed first, and again in Finally.
        fRun("netns del xaptest")
        ' The pair puts the server side and the client namespace on two different /24 subnets with
        ' a host route back, so the client is outside the server's subnets; this needs permission
        ' to change network namespaces.
        For Each sArgs As String In {"netns add xaptest", "link add xapv0 type veth peer name xapv1", "link set xapv1 netns xaptest", _
                                     "addr add 10.203.0.1/24 dev xapv0", "link set xapv0 up", "netns exec xaptest ip addr add 10.204.0.2/24 dev xapv1", _
                                     "netns exec xaptest ip link set xapv1 up", "netns exec xaptest ip route add 10.203.0.0/24 dev xapv1", "route add 10.204.0.2/32 dev xapv0"}
            fRun(sArgs)
        Next
        Try
            Dim sCurl As String = "netns exec xaptest curl -s -m 10 -o /dev/null -w %{http_code} "
            ' No credentials, a wrong password and a password differing only in case all get 401;
            ' only the exact one gets 200.
            Assert.Equal("401", fRun(sCurl & "http://10.203.0.1:" & ProgramFixture.HTTP_PORT & "/stat"))
            Assert.Equal("401", fRun(sCurl & "-u admin:wrong http://10.203.0.1:" & ProgramFixture.HTTP_PORT & "/stat"))
            Assert.Equal("401", fRun(sCurl & "-u admin:SECRET http://10.203.0.1:" & ProgramFixture.HTTP_PORT & "/stat"))
            Assert.Equal("200", fRun(sCurl & "-u admin:secret http://10.203.0.1:" & ProgramFixture.HTTP_PORT & "/stat"))
        Finally
            fRun("netns del xaptest")
        End Try
    End Sub
End Class
