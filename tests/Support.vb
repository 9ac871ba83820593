Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Plays the xAP hub on 127.0.0.1:3639: keeps what it receives and sends to the port the
''' program's latest heartbeat announced.
''' </summary>
Public Class FakeHub
    ''' <summary>
    ''' Bound to loopback port 3639, so construction fails if another socket already holds that
    ''' port. The receive thread and Send share this one socket.
    ''' </summary>
    Public Socket As New UdpClient(New IPEndPoint(IPAddress.Loopback, 3639))
    ''' <summary>
    ''' Every datagram as ASCII text, in arrival order, heartbeats included. The background thread
    ''' appends to it while tests read it, so all access locks on the list itself.
    ''' </summary>
    Public Received As New List(Of String)
    ''' <summary>
    ''' Zero until the first heartbeat carrying "port=N" arrives, and overwritten by each later one.
    ''' Send aims at this port, and ProgramFixture waits for it to be nonzero before any test runs.
    ''' </summary>
    Public ProgramPort As Integer

    Public Sub New()
        ' Loops forever on a blocking Receive. For a heartbeat whose text holds "port=3701",
        ' ProgramPort becomes 3701. A message that is not a heartbeat leaves ProgramPort alone
        ' even when it contains "port=", but it is still stored.
        Dim t As New Thread(Sub()
                                Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
                                Do
                                    Dim s As String = Text.Encoding.ASCII.GetString(Socket.Receive(oFrom))
                                    Dim m = Text.RegularExpressions.Regex.Match(s, "port=(\d+)")
                                    ' Both conditions must hold before CInt runs, so it never sees
                                    ' an empty group. Only the first digit run after "port=" is
                                    ' taken.
                                    If s.StartsWith("xap-hbeat") And m.Success Then ProgramPort = CInt(m.Groups(1).Value)
                                    SyncLock Received
                                        Received.Add(s)
                                    End SyncLock
                                Loop
                            End Sub)
        ' Background, so the endless receive loop does not keep the test process alive after the
        ' tests end.
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' The copy is made inside the lock, so callers can count or enumerate it while the thread
    ''' keeps appending. The match is a plain substring test, so a message counts when sPart appears
    ''' anywhere in its header or its body.
    ''' </summary>
    Public Function Messages(ByVal sPart As String) As List(Of String)
        SyncLock Received
            Return Received.Where(Function(s) s.Contains(sPart)).ToList
        End SyncLock
    End Function

    ''' <summary>
    ''' This reaches the program only after a heartbeat has set ProgramPort.
    ''' </summary>
    Public Sub Send(ByVal sMessage As String)
        Dim b() As Byte = Text.Encoding.ASCII.GetBytes(sMessage)
        Socket.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, ProgramPort))
    End Sub
End Class

''' <summary>
''' Plays the Temp08 on a TCP port of 127.0.0.1: keeps what the program sends and sends records,
''' one write each.
''' </summary>
Public Class FakeDevice
    ''' <summary>
    ''' Port 0 lets the system pick a free port. The Port property reads back the chosen one for the
    ''' program's commport setting.
    ''' </summary>
    Public Listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' The most recently accepted connection, Nothing until the program connects. Send writes to
    ''' it, and the fixtures treat its being set as the sign that the program opened its line.
    ''' </summary>
    Public Client As TcpClient
    ''' <summary>
    ''' Everything read from every connection since the last Clear. The accept thread, Received and
    ''' Clear all lock on it.
    ''' </summary>
    Private sReceived As New Text.StringBuilder

    Public Sub New()
        Listener.Start()
        ' Serves one connection at a time. When a read returns 0 or throws, the inner loop ends
        ' and AcceptTcpClient waits for a reconnect, which replaces Client. Text from successive
        ' connections collects in the same buffer.
        Dim t As New Thread(Sub()
                                Do
                                    Dim c As TcpClient = Listener.AcceptTcpClient
                                    Client = c
                                    Dim b(1023) As Byte
                                    Do
                                        Dim n As Integer
                                        Try
                                            ' A failed read is treated like end of stream, so a
                                            ' dropped connection just ends the inner loop.
                                            n = c.GetStream.Read(b, 0, b.Length)
                                        Catch
                                            n = 0
                                        End Try
                                        If n <= 0 Then Exit Do
                                        SyncLock sReceived
                                            sReceived.Append(Text.Encoding.ASCII.GetString(b, 0, n))
                                        End SyncLock
                                    Loop
                                Loop
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            ' Valid because the constructor has already started the listener, which binds the
            ' chosen port.
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Tests poll this with Contains, so a command only needs to appear once since the last Clear.
    ''' </summary>
    Public Function Received() As String
        SyncLock sReceived
            Return sReceived.ToString
        End SyncLock
    End Function

    ''' <summary>
    ''' Lets a test ignore bytes left over from earlier tests that share this device.
    ''' </summary>
    Public Sub Clear()
        SyncLock sReceived
            sReceived.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Needs the program to have connected, since it writes to Client. Each line gets CRLF and its
    ''' own write, followed by a 60 ms pause, so three lines take about 180 ms.
    ''' </summary>
    Public Sub Send(ByVal ParamArray aLines() As String)
        For Each sLine As String In aLines
            Dim b() As Byte = Text.Encoding.ASCII.GetBytes(sLine & vbCrLf)
            Client.GetStream.Write(b, 0, b.Length)
            Thread.Sleep(60)
        Next
    End Sub
End Class

''' <summary>
''' Stands before the program's form and hands it every call, but throws from SendPage while
''' ThrowOnPage is set, and from the next xAPMessage when ThrowOnMessage is set.
''' </summary>
Public Class FaultyHost
    ''' <summary>
    ''' Held as Object, so every forwarded call is late bound by name on the program's host.
    ''' </summary>
    Private ReadOnly oHost As Object
    ''' <summary>
    ''' Stays set: every SendPage throws until the test clears it.
    ''' </summary>
    Public ThrowOnPage As Boolean
    Public ThrowOnMessage As Boolean

    Public Sub New(ByVal oProgramHost As Object)
        oHost = oProgramHost
    End Sub

    Public Function GetProperty(ByVal sName As String) As Object
        Return oHost.GetProperty(sName)
    End Function

    Public Function SendPage(ByVal oRequest As xapHTTPTray.Request, ByRef sPage As String) As String
        If ThrowOnPage Then Throw New InvalidOperationException("page failed")
        Return oHost.SendPage(oRequest, sPage)
    End Function

    Public Sub xAPMessage(ByVal oMessage As xapHTTPTray.XapMessage)
        ' Clearing the flag before throwing makes exactly one message fail. A test can watch the
        ' flag turn False to learn that the failing message was delivered.
        If ThrowOnMessage Then
            ThrowOnMessage = False
            Throw New InvalidOperationException("message failed")
        End If
        oHost.xAPMessage(oMessage)
    End Sub

    Public Sub TraySelection(ByVal iLine As Short)
        oHost.TraySelection(iLine)
    End Sub
End Class

Public Module Wait
    ''' <summary>
    ''' Tests fTest first, then the clock, then sleeps 50 ms. A condition already true returns at
    ''' once with no sleep, and once the deadline passes it returns False with no final test. The
    ''' default of 10 seconds allows about 200 polls. An exception from fTest is not caught here.
    ''' </summary>
    Public Function WaitFor(ByVal fTest As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until fTest()
            If Now > dEnd Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' WebClient throws on a refused connection or an error status, which is why StartProgram
    ''' catches inside its test.
    ''' </summary>
    Public Function HttpGet(ByVal sUrl As String) As String
        Using w As New WebClient
            Return w.DownloadString(sUrl)
        End Using
    End Function

    Public Function HttpPost(ByVal sUrl As String, ByVal sBody As String) As String
        Using w As New WebClient
            ' The program's Request class splits such a body on & and =, and reads + as a space.
            w.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return w.UploadString(sUrl, sBody)
        End Using
    End Function
End Module

''' <summary>
''' The program as its Main starts it, on a thread of its own, in the test folder, with the xAP
''' hub and the device played by the test on 127.0.0.1.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable
    ''' <summary>
    ''' The test assembly's folder. The program runs here, and its Config, Data, HTML and xAP
    ''' folders are rebuilt under it.
    ''' </summary>
    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A string because it is pasted into the ini file and into URLs. It differs from
    ''' TrayHostTests' port, so the two program instances do not collide.
    ''' </summary>
    Public Const HTTP_PORT As String = "18015"
    ' The sensors the user has accepted (A on the status page) before this start.
    Public Shared ReadOnly Accepted() As String = {"000000000000A110", "000000000000A110I", "000000000000B126H", "000000000000C120D", _
        "000000000000D11DS", "000000000000D11DG", "000000000000E11DR", "000000000000F126B", "000000000000F126T", "000000000000A226V", _
        "000000000000A312I", "00000000000XA110", "000000000000A429O0", "000000000000A429O1", "000000000000A429O2", "000000000000A429O3", "0000000000000B10"}
    Public Hub As FakeHub
    Public Device As FakeDevice
    ''' <summary>
    ''' Set only if Main throws on the program thread, and then added to the start failure message.
    ''' </summary>
    Private StartError As String = ""
    ' The program's form, as the library holds it.
    Public Form As Object

    Public Sub New()
        ' Without it the program's "\Config" paths are not this folder's, and its xAP would not reach 127.0.0.1.
        If Environment.GetEnvironmentVariable("MONO_IOMAP") <> "all" Then Throw New Exception("run the tests with MONO_IOMAP=all")
        ' Each folder is deleted and recreated, so a run starts with no state saved by an earlier
        ' one.
        For Each sDir As String In {"Config", "Data", "HTML", "xAP"}
            If Directory.Exists(Path.Combine(Folder, sDir)) Then Directory.Delete(Path.Combine(Folder, sDir), True)
            Directory.CreateDirectory(Path.Combine(Folder, sDir))
        Next
        ' The hub and device start before the ini is written, because the ini must name the
        ' device's chosen port.
        Hub = New FakeHub
        Device = New FakeDevice
        ' Interface and broadcast on loopback send the program's xAP traffic to FakeHub.
        File.WriteAllText(Path.Combine(Folder, "Config", "branelorXap.ini"), "[Interface]" & vbCrLf & "InterfaceAddress=127.0.0.1" & vbCrLf & _
                          "BroadcastAddress=127.0.0.1" & vbCrLf & "LoginUserName=admin" & vbCrLf & "LoginPassword=secret" & vbCrLf)
        ' Every Accepted key goes under Devices_Ignore with "=0". Join only puts "=0" and CRLF
        ' between keys, so one more "=0" and CRLF close the last one, giving "000000000000A110=0",
        ' "000000000000A110I=0" and so on.
        File.WriteAllText(Path.Combine(Folder, "Config", "xapmcsTemp0x.ini"), "[Temp0x]" & vbCrLf & "HTTPPort=""" & HTTP_PORT & """" & vbCrLf & _
                          "temp05commport=""127.0.0.1:" & Device.Port & """" & vbCrLf & "t05sampleinterval=""1""" & vbCrLf & "RelayCommandDelay=""300""" & vbCrLf & _
                          "[Devices_Ignore]" & vbCrLf & String.Join("=0" & vbCrLf, Accepted) & "=0" & vbCrLf & _
                          "[Devices_Cal]" & vbCrLf & "000000000000A110=1.5" & vbCrLf & "000000000000A110I=70" & vbCrLf & _
                          "[Devices_Output]" & vbCrLf & "000000000000A429O0=1" & vbCrLf & "[Devices_Index]" & vbCrLf & "000000000000A429O0=10" & vbCrLf)

        ' Exceptions are caught so a failed Main is reported through StartError rather than lost.
        ' The thread is STA and in the background, so a running form does not hold the process
        ' open.
        Dim t As New Thread(Sub()
                                Try
                                    xapmcsTemp0x.xapTemp0xForm.Main()
                                Catch ex As Exception
                                    StartError = ex.ToString
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ' Started means all three of these within 60 seconds: the device line is connected, a
        ' heartbeat has given the port, and the program's gInitialStateLoaded is set.
        If Not WaitFor(Function() Device.Client IsNot Nothing AndAlso Hub.ProgramPort <> 0 AndAlso xapmcsTemp0x.Common.gInitialStateLoaded, 60) Then
            Throw New Exception("the program did not start " & StartError)
        End If
        ' Read only after start-up, from the library's shared callback field. XapTests swaps that
        ' field and puts it back.
        Form = xapHTTPTray.Headers.oCallback
    End Sub

    Public ReadOnly Property Url() As String
        Get
            Return "http://127.0.0.1:" & HTTP_PORT
        End Get
    End Property

    ''' <summary>
    ''' Nothing to release: the program thread is in the background and ends with the process.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' Test classes marked Collection("Program") share one ProgramFixture, so the program starts once
''' for all of them.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class

Public Module Browser
    ''' <summary>
    ''' The fields of a page's form as a browser would post them, with sChanges (name=value&amp;...)
    ''' put in or over them.
    ''' </summary>
    Public Function FormBody(ByVal sPage As String, ByVal sChanges As String) As String
        ' A list of pairs keeps page order and allows repeated names, as a browser posts them.
        Dim oFields As New List(Of KeyValuePair(Of String, String))
        ' Matches either an input tag, with its attributes in group 1, or a select's name with the
        ' text of an option marked selected, in groups 2 and 3. Singleline lets the lazy .*? cross
        ' line breaks. The option's text is taken as the value, not a value attribute.
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sPage, "<input([^>]*)>|<select[^>]*name='([^']*)'.*?<option selected='[^']*'>([^<]*)<", Text.RegularExpressions.RegexOptions.Singleline)
            If m.Groups(2).Success Then
                oFields.Add(New KeyValuePair(Of String, String)(m.Groups(2).Value, m.Groups(3).Value))
                Continue For
            End If
            Dim sAttributes As String = m.Groups(1).Value
            Dim a As New Dictionary(Of String, String)
            ' Only single-quoted attributes are read. Names are lowercased and values
            ' HTML-decoded, so value='a&amp;b' gives "a&b".
            For Each mA As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sAttributes, "(\w+)='([^']*)'")
                a(mA.Groups(1).Value.ToLower) = WebUtility.HtmlDecode(mA.Groups(2).Value)
            Next
            ' Unnamed inputs, submit buttons and plain buttons are skipped. The lookup of "type"
            ' relies on every named input carrying a type attribute.
            If Not a.ContainsKey("name") OrElse {"submit", "button"}.Contains(a("type").ToLower) Then Continue For
            ' Unchecked boxes and radios are left out, as a browser omits them. "checked" is found
            ' by the text " checked" among the attributes.
            If {"checkbox", "radio"}.Contains(a("type")) AndAlso Not sAttributes.Contains(" checked") Then Continue For
            oFields.Add(New KeyValuePair(Of String, String)(a("name"), If(a.ContainsKey("value"), a("value"), "")))
        Next
        ' Each name=value replaces every field of that name, and an empty value only removes it.
        ' So "Save=Save&Name3=Porch" adds Save and sets Name3. Values are taken literally, so a +
        ' here is escaped to %2B below, not read as a space.
        For Each sChange As String In sChanges.Split("&"c)
            Dim aChange() As String = sChange.Split("="c)
            oFields.RemoveAll(Function(f) f.Key = aChange(0))
            If aChange(1) <> "" Then oFields.Add(New KeyValuePair(Of String, String)(aChange(0), aChange(1)))
        Next
        ' EscapeDataString writes a space as %20, which the program's Decode turns back into a
        ' space.
        Return String.Join("&", oFields.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value)))
    End Function

    ''' <summary>
    ''' The row number the status page gives the sensor with this key (its Serial column).
    ''' </summary>
    Public Function RowOf(ByVal sPage As String, ByVal sKey As String) As String
        ' Finds the key as a cell's whole text, followed by a cell whose text input is named
        ' NameN, and returns N. For "...>0000000000E2E010</td><td class='c'><input type='text'
        ' name='Name4'" it returns "4". With no match the group is empty, so "" comes back.
        Dim m = Text.RegularExpressions.Regex.Match(sPage, ">" & sKey & "</td><td[^>]*><input type='text' name='Name(\d+)'")
        Return m.Groups(1).Value
    End Function
End Module
