Imports System.Timers
Imports System.Math
Imports xapmcsTemp0x.Common
Imports System.Threading.Thread
Imports xapHTTPTray
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6


Module CommPort
    ''' <summary>
    ''' Not created in this module. InitCommPort, the monitor tick and SendToTemp0x call it
    ''' directly, and its Connected, Disconnected and RS232DataArrival events reach the handlers
    ''' below through WithEvents, so it must hold an instance before those paths run.
    ''' </summary>
    Public WithEvents oRS232 As RS232
    ''' <summary>
    ''' Once CommAndTimer_Load runs, it ticks every 60 seconds, checks how long the link has been
    ''' silent, and performs a close-then-reopen cycle across two consecutive ticks.
    ''' </summary>
    Public WithEvents ConnectionMonitorTimer As Timers.Timer
    ''' <summary>
    ''' Set to 60 seconds in CommAndTimer_Load, so the T05WDTCount countdown in Timer1_Tick is in
    ''' minutes.
    ''' </summary>
    Public WithEvents Timer1 As Timers.Timer
    ''' <summary>
    ''' Not created in this module. OnComm restarts it on every arrival with Temp05WaitMilliseconds,
    ''' so it elapses only after the line has been quiet that long. DoSendQueue sends nothing while
    ''' it is enabled and also arms it for per-command delays.
    ''' </summary>
    Public WithEvents Timer2 As Timers.Timer
    ''' <summary>
    ''' Not created in this module. While it is enabled, DoSendQueue returns at once. DoSendQueue
    ''' arms it for the seconds Temp05BusySeconds reports, and its handler resends a relay or LED
    ''' command that was never acknowledged.
    ''' </summary>
    Public WithEvents SendTimer As Timers.Timer
    ''' <summary>
    ''' Set by ConnectionMonitorTimer_Tick when it closes the port for silence. The next tick sees
    ''' it, reopens the port and clears it, so a forced reconnect always spans one full tick
    ''' interval.
    ''' </summary>
    Public bClosingCommPort As Boolean

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Short, ByVal wParam As Short, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Temp05CommPortOpened gates TemperatureSend, Timer2_Tick and the open attempt in Timer1_Tick,
    ''' so these two events decide whether commands are queued at all.
    ''' </summary>
    Private Sub RS232_Connected(ByVal sender As Object, ByVal e As xapHTTPTray.WinsockConnectedEventArgs) Handles oRS232.Connected
        Temp05CommPortOpened = True
    End Sub
    Private Sub RS232_DisConnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles oRS232.Disconnected
        Temp05CommPortOpened = False
    End Sub

    ''' <summary>
    ''' A one-shot wait that DoSendQueue armed. It must disable itself before calling DoSendQueue,
    ''' because DoSendQueue exits while SendTimer.Enabled is True.
    ''' </summary>
    Private Sub SendTimer_Elapsed(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles SendTimer.Elapsed
        SendTimer.Enabled = False
        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Temp05SendTimer AckNeeded=" & CStr(gTemp05AckNeeded))
        If gTemp05AckNeeded Then
            gTemp05AckNeeded = False  ' we never got a response
            ' The flag is cleared first, so only DoSendQueue can set it again, when the resent
            ' text starts with RLY or LED. gLastTemp05Command can hold several queue items joined
            ' by Chr(0), such as RLY and its argument, and TemperatureSend queues them all again.
            TemperatureSend(gLastTemp05Command)
        End If
        ' Runs even when nothing is resent, so items that waited behind this timer are released.
        DoSendQueue()
    End Sub

    ''' <summary>
    ''' Fires every 60 seconds. Example: with T05WDTInterval 5, once ten or more minute boundaries
    ''' have passed since dTimeLastDataReceived, the port is closed, and the following tick reopens
    ''' it. DateDiff counts boundaries crossed, so the real silence can be a little under ten
    ''' minutes.
    ''' </summary>
    Private Sub ConnectionMonitorTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles ConnectionMonitorTimer.Elapsed
        If DebugLog Then hsWritelogEx("xapmcsTemp0x", "ConnectionMonitorTimer Last Received=" & dTimeLastDataReceived & ", MinuteInterval=" & CStr(T05WDTInterval))
        If bClosingCommPort Then
            ' Runs before reopening, so sensors marked Present before the outage are reported as
            ' gone rather than keeping stale values.
            ReportDroppedSensors()
            Temp05CommPortOpened = InitCommPort(gCurrentIP)
            ' Restarting the silence clock here keeps the next tick from closing the port again
            ' before the device has had time to send.
            dTimeLastDataReceived = Now
            bClosingCommPort = False
        ElseIf DateDiff(DateInterval.Minute, dTimeLastDataReceived, Now) >= T05WDTInterval * 2 Then
            ' This only closes the port; the reopen happens on the next tick through the
            ' bClosingCommPort branch.
            oRS232.CloseRS232Port()
            bClosingCommPort = True
        End If
    End Sub
    ''' <summary>
    ''' Must run before traffic is expected. It creates Timer1 and ConnectionMonitorTimer, and
    ''' assigning them to the WithEvents fields is what connects their Handles clauses.
    ''' System.Timers.Timer repeats by default, so both fire every 60000 ms until disabled.
    ''' </summary>
    Sub CommAndTimer_Load()
        Timer1 = New Timers.Timer
        With Timer1
            .Interval = 60000
            .Enabled = True
        End With

        ConnectionMonitorTimer = New Timers.Timer
        With ConnectionMonitorTimer
            .Interval = 60000
            .Enabled = True
        End With

        FiveMinuteCounter = 0
    End Sub
    ''' <summary>
    ''' Timer1 and ConnectionMonitorTimer are created with no SynchronizingObject, so their handlers
    ''' run on thread-pool threads and can overlap this event. BusyServicingInterrupt is the flag
    ''' this module sets around record parsing.
    ''' </summary>
    Private Sub RS232DataArrival(ByVal sender As Object, ByVal e As xapHTTPTray.RS232DataArrivalEventArgs) Handles oRS232.RS232DataArrival
        OnComm(e.Data, e.Status)
    End Sub

    ''' <summary>
    ''' Handles each receive event. Restarting Timer2 (disable, set the interval, enable) moves its
    ''' elapse to Temp05WaitMilliseconds after this arrival, so queued sends wait for a quiet line.
    ''' Incoming text is copied into gEchoText with a time stamp after each CRLF, and gEchoText
    ''' keeps only its last 25000 characters. For status 2, receiving while at the start of the
    ''' watchdog string (WDTStringIndex 1) refills T05WDTCount, so steady traffic postpones the next
    ''' watchdog character. While BusyServicingInterrupt is set, text is buffered but no record is
    ''' extracted.
    ''' </summary>
    Private Sub OnComm(ByRef sData As String, ByRef iStatus As Short)
        Dim strTemp As String, stx, etx, iCrLf As Short
10:     Try
20:         With Timer2
30:             .Enabled = False
40:             .Interval = Temp05WaitMilliseconds
50:             .Enabled = True
60:         End With

100:        strTemp = Replace(sData, vbCrLf, vbCrLf & VB6.Format(Now, "hh:mm:ss") & " |  ")
110:        gEchoText = Right(gEchoText & strTemp, 25000)
170:        Select Case iStatus
                ' Case 2 carries received text. The buffer only grows while under 2000 characters,
                ' so text that arrives while it is full is dropped. Only one record is taken out
                ' per arrival, and the rest waits for the next event. Version 5 records end at the
                ' first CRLF, and 2 characters are consumed. Older records end at CRLF followed by
                ' the ">" prompt, and 3 characters are consumed. If an earlier CRLF exists, the
                ' record is the text between it and the prompt. Example: a buffer of CRLF "abc"
                ' CRLF ">" gives stx = 6 and iCrLf = 1, so the record is "abc" and the buffer
                ' becomes empty.
                Case 2
180:                If WDTStringIndex = 1 Then
190:                    T05WDTCount = T05WDTInterval
200:                End If
210:                If Len(CommBuffer) < 2000 Then
220:                    CommBuffer = CommBuffer & sData
230:                    If Not BusyServicingInterrupt Then
                            ' look for stx and then etx
240:                        If Temp05Version5 Then
250:                            stx = InStr(1, CommBuffer, vbCrLf) ' look for stx
260:                            etx = 2
270:                        Else
280:                            stx = InStr(1, CommBuffer, vbCrLf & ">")
290:                            etx = 3
300:                        End If
310:                        If stx > 0 Then
320:                            iCrLf = InStr(1, CommBuffer, vbCrLf)
330:                            If iCrLf < stx Then
340:                                TemperatureReceive(Mid(CommBuffer, iCrLf + 2, stx - iCrLf - 2))
350:                            Else
360:                                TemperatureReceive(Mid(CommBuffer, 1, stx - 1))
370:                            End If
380:                            CommBuffer = Mid(CommBuffer, stx + etx)
390:                        End If
400:                    End If
410:                End If

                Case 3    ' don't care
430:
                ' Any other status code is only logged, and only when DebugLog is on; the buffer
                ' is left untouched.
                Case Else
440:                If DebugLog Then
450:                    hsWritelogEx("xapmcsTemp0x Debug", "Temp05 Comm Event Code=" & Str(iStatus))
460:                End If
470:        End Select
        Catch ex As Exception
490:        hsWritelogEx("xapmcsTemp0x", "CommERROR ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Elapses once the line has been quiet for Temp05WaitMilliseconds, or after a delay
    ''' DoSendQueue set. It must disable itself before calling DoSendQueue, which sends nothing
    ''' while Timer2.Enabled is True. With the port closed it returns without disabling and leaves
    ''' the queue untouched.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles Timer2.Elapsed
10:     Try
20:         If Not Temp05CommPortOpened Then Exit Sub
30:         Timer2.Enabled = False
40:         DoSendQueue()
        Catch ex As Exception
70:         hsWritelogEx("xapmcsTemp0x", "Timer 2 ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs each minute. With the port open and Temp05Version5 set, T05WDTCount counts down, and
    ''' when it drops below 0 one character of WDTString is sent. While characters remain, the count
    ''' is set to 0 so the next tick sends the next one; after the last character it restarts at
    ''' T05WDTInterval. Example: a two-character string with interval 5 sends one character, then
    ''' the other a minute later, then waits six ticks (5 down to -1) before starting again. With
    ''' the port closed, it tries InitCommPort whenever Temp05CommPort is not empty.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Elapsed
        Try
            CheckIP() 'Detect a change in Temp05 IP address.
370:        If Temp05CommPortOpened Then
380:            If Temp05Version5 Then
410:                If WDTStringIndex > Len(WDTString) Then WDTStringIndex = 1
430:                T05WDTCount = T05WDTCount - 1
440:                If T05WDTCount < 0 Then
450:                    T05WDTCount = T05WDTInterval
460:                    If WDTString <> "" Then
470:                        TemperatureSend(Mid(WDTString, WDTStringIndex, 1))
480:                        WDTStringIndex = WDTStringIndex + 1
490:                        If WDTStringIndex > Len(WDTString) Then
500:                            WDTStringIndex = 1
510:                        Else
520:                            T05WDTCount = 0
530:                        End If
540:                    End If
560:                End If
570:            End If
580:        Else    ' initialize it
590:            If Temp05CommPort <> "" Then
601:                Temp05CommPortOpened = InitCommPort(gCurrentIP)
610:            End If
620:        End If
        Catch ex As Exception
640:        hsWritelogEx("xapmcsTemp0x", "Timer 1 ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when oRS232.OpenRS232Port succeeds, the only case that sets n to 3. If any
    ''' call throws, the error is logged and the function returns its default of False. Callers
    ''' store the result in Temp05CommPortOpened, which the Connected and Disconnected handlers also
    ''' set.
    ''' </summary>
    Public Function InitCommPort(ByRef strPort As String) As Boolean
        Dim n As Short
10:     Try
20:         n = 0
50:         If oRS232.OpenRS232Port(strPort) Then
60:             hsWritelogEx("xapmcsTemp0x", "Temp05 Comm Port " & strPort & " Opened", "")
70:             n = 3
140:        End If
160:        InitCommPort = n = 3
            If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "InitCommPort " & strPort & ", Result=" & CStr(n = 3))
        Catch ex As Exception
180:        hsWritelogEx("xapmcsTemp0x", " InitCommPort: ", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' With the port closed, data is dropped and nothing is queued. Items in sendQueue are
    ''' separated by Chr(0), so any Chr(0) inside data splits it into items that DoSendQueue sends
    ''' one by one. Example: an empty queue plus A gives A, and adding B then gives A, Chr(0), B.
    ''' DoSendQueue is tried at once and may still hold the item back for Timer2 or SendTimer.
    ''' </summary>
    Public Sub TemperatureSend(ByRef data As String)
10:     Try
20:         If Not Temp05CommPortOpened Then Exit Sub
30:         If DebugLog Then
40:             hsWritelogEx("xapmcsTemp0x Debug", "Send=" & Replace(data, Chr(0), "<>"))
50:         End If
60:         If sendQueue = "" Then
70:             sendQueue = data
80:         Else
90:             sendQueue = sendQueue & Chr(0) & data
100:        End If
110:        DoSendQueue()
        Catch ex As Exception
140:        hsWritelogEx("xapmcsTemp0x", "Temperature Send: ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The Chr(0) between RLY and data makes them two consecutive queue items, sent separately.
    ''' DoSendQueue marks the RLY item as needing an acknowledgement.
    ''' </summary>
    Public Sub RelaySend(ByRef data As String)
        Dim cmd As String
10:     If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "RelaySend=" & data)
20:     cmd = "RLY" & Chr(0) & data
30:     TemperatureSend(cmd)
    End Sub
    ''' <summary>
    ''' ONA and its argument likewise become two queue items. Neither starts with RLY or LED, so no
    ''' acknowledgement is tracked.
    ''' </summary>
    Public Sub SwitchOn(ByRef data As String)
        Dim cmd As String
10:     cmd = "ONA" & Chr(0) & data
20:     TemperatureSend(cmd)
    End Sub
    ''' <summary>
    ''' Same two-item pattern with OFA, also without acknowledgement tracking.
    ''' </summary>
    Public Sub SwitchOff(ByRef data As String)
        Dim cmd As String
10:     cmd = "OFA" & Chr(0) & data
20:     TemperatureSend(cmd)
    End Sub
    ''' <summary>
    ''' Takes one extracted record. BusyServicingInterrupt stays True for the whole call, so OnComm
    ''' only buffers text meanwhile. ConnectionMonitorTimer_Tick measures silence from
    ''' dTimeLastDataReceived, so any record that reaches this point keeps the port from being
    ''' closed. Temp05Version5 selects the parser.
    ''' </summary>
    Public Sub TemperatureReceive(ByRef data As String)
        Dim x As Short
10:     Try
20:         BusyServicingInterrupt = True
30:         dTimeLastDataReceived = Now()
40:         If ShowRawData Or DebugLog Then
50:             hsWritelogEx("xapmcsTemp0x", "Temp05 Data: " & data)
60:         End If
            ' In the older format, one record may carry several Humidity readings and a master
            ' list. The part from ===== on is parsed first, then Humidity segments are taken off
            ' the end with InStrRev. Example: Humidity A Humidity B parses Humidity B and cuts
            ' data to Humidity A, which is then found at position 1, parsed, and ends the loop.
            ' Records not starting with Humidity go to TemperatureReceiveVersion4 whole.
            If Temp05Version5 Then
110:            TemperatureReceiveVersion5(data)
120:        Else
130:            If Left$(data, Len("Humidity")) = "Humidity" Then
140:                x = InStr(data, "=====")
150:                If x > 0 Then
160:                    TemperatureReceiveVersion4(Mid$(data, x))
170:                    data = Left$(data, x - 1)
180:                End If
190:                Do
200:                    x = InStrRev(data, "Humidity")
210:                    If x > 0 Then
220:                        TemperatureReceiveVersion4(Mid$(data, x))
230:                        If x > 1 Then
240:                            data = Left$(data, x - 1)
250:                        Else
260:                            Exit Do
270:                        End If
280:                    Else
290:                        Exit Do
300:                    End If
                    Loop
320:            Else
330:                TemperatureReceiveVersion4(data)
340:            End If
350:        End If
        Catch ex As Exception
380:        hsWritelogEx("xapmcsTemp0x", " TemperatureReceive: ", ex.Message)
        Finally
            ' Cleared in Finally, so a record that throws cannot leave OnComm only buffering from
            ' then on.
            BusyServicingInterrupt = False
        End Try
    End Sub

    ''' <summary>
    ''' Called just before a reconnect. Each sensor still marked Present loses the mark, and unless
    ''' its function type is 11 or 12 it is also switched off and republished through FormatAnalog.
    ''' Sensors already not Present are left alone, and an empty dictionary returns at once.
    ''' </summary>
    Private Sub ReportDroppedSensors()
        If SensorDictionary.Count = 0 Then Exit Sub
        Dim entry As KeyValuePair(Of String, Sensor)
        Dim oSensor As Sensor

        For Each entry In SensorDictionary
            With entry
                oSensor = .Value
            End With
            If oSensor.Present Then
                oSensor.Present = False
                If oSensor.FunctionType(0) = 11 Or oSensor.FunctionType(0) = 12 Then

                Else
                    oSensor.isOn(0) = False
                    FormatAnalog(entry.Key, 0, oSensor.UIDindex)
                End If
            End If
            oSensor = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Called at the start of each version 5 data set and works in two phases. A sensor marked
    ''' Present during the last set only has its mark cleared, which arms it for the next check. A
    ''' sensor still unmarked since the previous check is switched off and, if it has a serial
    ''' number, republished. Example: a sensor seen in set N is cleared at the start of N+1, and if
    ''' it stays silent through N+1 it is reported at the start of N+2. Types 11 and 12 are skipped.
    ''' </summary>
    Private Sub CheckPresence()
        If SensorDictionary.Count = 0 Then Exit Sub
        Dim entry As KeyValuePair(Of String, Sensor)
        Dim oSensor As Sensor

        For Each entry In SensorDictionary
            With entry
                oSensor = .Value
            End With

            If oSensor.FunctionType(0) = 11 Or oSensor.FunctionType(0) = 12 Then

            Else
                If Not oSensor.Present Then
                    oSensor.isOn(0) = False
                    ' A sensor without a SerialNumber is switched off but not republished.
                    If oSensor.SerialNumber <> "" Then
                        FormatAnalog(entry.Key, 0, oSensor.UIDindex)
                        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "CheckPresence Dropped Out: " & oSensor.SerialNumber)

                    End If
                Else
                    oSensor.Present = False
                End If
            End If
            oSensor = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Clears Present on every sensor except function types 11 and 12, without switching anything
    ''' off or publishing.
    ''' </summary>
    Private Sub ResetPresence()
        Dim entry As KeyValuePair(Of String, Sensor)
        Dim oSensor As Sensor
10:     Try
20:         If SensorDictionary.Count = 0 Then
30:             Exit Sub
40:         End If

            For Each entry In SensorDictionary
80:             oSensor = entry.Value
90:             If oSensor.FunctionType(0) = 11 Or oSensor.FunctionType(0) = 12 Then
100:            Else
110:                oSensor.Present = False
120:            End If
130:            oSensor = Nothing
            Next

        Catch ex As Exception
170:        hsWritelogEx("xapmcsTemp0x", "ResetPresence", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns how many seconds DoSendQueue should hold back. Both limits are measured from
    ''' gLastTemp05StartTime: timeNext is four seconds before the next scan is due, and timeout is
    ''' 1.5 scans after the last one began. The checks run in order: a receive time later than now
    ''' or a passed timeout gives 0, data within the last 2 seconds gives 2, being past timeNext
    ''' gives 6, and anything else gives 0. Example with T05SampleInterval 1 and a scan starting at
    ''' 0 s: timeNext is 56 s and timeout 90 s, so at 58 s with data 10 s old the result is 6, and
    ''' at 95 s it is 0.
    ''' </summary>
    Private Function Temp05BusySeconds() As Integer
        ' this routine returns number of seconds until Temp05 is not busy
        Dim timeNext, timeout As Date
        Dim SecondDiff As Long
        Dim iResult As Integer
        ' A negative SecondDiff means gLastTemp05ReceiveTime lies after Now; this is treated as
        ' needing no wait.
        SecondDiff = DateDiff("s", gLastTemp05ReceiveTime, Now)
        timeNext = DateAdd("s", (T05SampleInterval * 60) - 4, gLastTemp05StartTime)
        timeout = DateAdd("s", T05SampleInterval * 60 * 3 / 2, gLastTemp05StartTime)
        If SecondDiff < 0 Then
            iResult = 0   'error condition
        ElseIf Now > timeout Then
            iResult = 0    ' timed out
        ElseIf SecondDiff < 2 Then
            iResult = 2   ' Recent data to be read, just wait
        ElseIf Now > timeNext Then
            iResult = 6
        Else
            iResult = 0    ' no wait needed
        End If
        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Temp05BusySeconds LastReceived=" & CStr(SecondDiff) & ", Next=" & CStr(timeNext) & ", Timemout=" & CStr(timeout) & ", Now=" & Now & ", Return=" & CStr(iResult))
        Return iResult
    End Function

    ''' <summary>
    ''' Parses one version 5 record. The serial is the text in square brackets, and the value is the
    ''' text after the first = at or past the bracket. The channel is the two characters after #,
    ''' and the tag is the trimmed text before #, or before [ or = when there is no #. Example: Temp
    ''' #02 [S] = 71.6F with a 16-character S gives tag Temp, channel 02, serial S and value 71.6F.
    ''' Tagged records are dispatched by tag, and records with nothing before #, [ or = go to the
    ''' banner, Reading and DIS checks at the end.
    ''' </summary>
    Public Sub TemperatureReceiveVersion5(ByRef data As String)
        Dim bReverseLogic As Boolean
        Dim ValueBefore As Single
        Dim n, sGust As String
        Dim X As Short
        Dim UIDindex As Integer
        Dim isC As Boolean
        Dim iType, y As Short
        Dim strState As String
        Dim limit As Single
        Dim oSensor, tempsensor As Sensor
        Dim v, tempstr, sKey, tag5 As String
        ' Holds the Split result of a Voltage value on V: element 0 is channel 0 and element 1 is
        ' channel 1.
        Dim delimitedStr0x As Object

10:     Try
20:         If Len(data) > 7 Then
                ' Read by Temp05BusySeconds: data received within the last 2 seconds makes
                ' DoSendQueue wait.
                gLastTemp05ReceiveTime = Now
30:             If Left(data, 7) = "Reading" Then ' first record is always sensor values
                    ' Marks the start of this scan; Temp05BusySeconds measures the next-scan
                    ' window and the timeout from it. On each Reading line, IgnoreData is also set
                    ' when the line, with ? marks removed, is longer than Reading Sensors...
                    ' followed by five spaces.
                    gLastTemp05StartTime = Now
                    ' Must run before this set's records mark sensors Present, so that only
                    ' sensors silent through a whole set drop out.
                    CheckPresence()
50:                 iReceivedDataSet = iReceivedDataSet + 1
                    ' iReceivedDataSet counts scans. Only when it reaches exactly 2 does the send
                    ' wait drop to 250 ms and the sensor table get saved; later scans keep the 250
                    ' ms wait. Until then Temp05WaitMilliseconds keeps any value ProcessDIScommand
                    ' set (6000 during discovery), and with that value DoSendQueue sends at most
                    ' one item per Timer2 elapse.
                    If iReceivedDataSet = 2 Then
                        Temp05WaitMilliseconds = 250
                        BSCQuery(">:>")
                        ' SaveSensors clears every Devices_ section before rewriting it, so it
                        ' runs here after discovery records have filled SensorDictionary.
                        SaveSensors()
                        hs.FlushIniCache()
60:                 ElseIf iReceivedDataSet > 2 Then
70:                     Temp05WaitMilliseconds = 250
80:                 End If
90:                 If Len(Replace(data, "?", "")) > Len("Reading Sensors...     ") Then
100:                    IgnoreData = True
120:                    hsWritelogEx("xapmcsTemp0x", "Temp05 Debug Mode Appears to be Enabled based upon reading " & data)
170:                Else
180:                    IgnoreData = False
190:                End If
200:            End If    ' Reading begins a data set
210:        End If    ' has 7 or more characters

220:        Dim v2 As String = ""
230:        X = InStr(data, "[")
240:        If X = 0 Then
250:            X = InStr(data, "=")
260:        Else
270:            y = InStr(X, data, "]")
280:            If y > 0 Then
290:                v2 = Mid(data, X + 1, y - X - 1)
300:            End If
310:        End If

320:        If X = 0 Then
330:            X = 1
340:        End If
350:        y = InStr(X, data, "=")
360:        If y > 0 Then
370:            v = Mid(data, y + 1)
380:            If InStr(v, "?") > 0 Then
390:                FormatError(v2, "??? Response")
400:            End If
410:            v = Trim(Replace(Replace(v, "???", ""), ".", decimalCharacter))
420:        Else ' no data
430:            v = ""
440:        End If
450:        y = InStr(data, "#")
460:        If y > 0 Then
470:            tempstr = Mid(data, y + 1, 2)
480:        Else
490:            y = X
500:            tempstr = "01"
510:        End If
520:        If Not IsNumeric(tempstr) Then
530:            tempstr = "0"
540:        End If
550:        If y > 1 Then
                hs.ActivateTray("Reading")
560:            tag5 = Trim(Left(data, y - 1))
                ' A Temp reading needs a 16-character serial. A raw value under -50 has 226 added
                ' to v (so -150 becomes 76), while n keeps the raw figure for the 185 check. A
                ' reading of exactly 185 is flagged through FormatError and not stored. Otherwise
                ' Calibration(0) of the serial's entry is an offset added after unit conversion.
                If tag5 = "Temp" Then
                    If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Received Temp Sensor " & v2 & "=" & v)
570:                If Len(v2) < 16 Then
580:                    Exit Sub
                    End If
600:                GetCalibration(v2, 0)
610:                oSensor = SensorDictionary(v2)
620:                With oSensor
630:                    UIDindex = .UIDindex
640:                    ValueBefore = .Calibration(0)
                        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Received Temp Cal " & CStr(ValueBefore))
650:                End With
660:                isC = Right(v, 1) = "C"
670:                n = MakeNumber(v)
680:                If Int(CDbl(n)) < -50 Then
                        ' 90k resistor returns really low values.
690:                    v = CSng(n) + 226
700:                End If
710:                Dim bBadReading As Boolean = False
720:                If n = "185" Then
730:                    FormatError(v2, "85 degree C reading")
740:                    bBadReading = True
750:                End If
760:                If Not bBadReading Then
770:                    If v <> "" Then
780:                        oSensor.Present = True
                            ' Present and isOn are set only for a non-empty value.
                            oSensor.isOn(0) = True
790:                    End If
                        ' Unit conversion: with MetricTemp and a Fahrenheit reading the value
                        ' becomes (F - 32) / 1.8, and with a Celsius reading and no MetricTemp it
                        ' becomes C * 1.8 + 32. The offset is added afterwards. Example: 71.6F,
                        ' metric, with offset 0.5 gives 22.5.
                        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Received Temp Cal2 MetricTemp=" & MetricTemp & "isC=" & isC, "xValue=" & v)
800:                    If MetricTemp And Not isC Then
810:                        v = (CSng(MakeNumber(v)) - 32) / 1.8 + ValueBefore
820:                    ElseIf isC And Not MetricTemp Then
830:                        v = CSng(MakeNumber(v)) * 1.8 + 32 + ValueBefore
                        Else
                            v = CSng(MakeNumber(v)) + ValueBefore
840:                    End If
850:                    n = MakeNumber(v)
                        ' Each Temp serial has a companion discrete entry (suffix 11) whose
                        ' Calibration(0) is a threshold with 10% hysteresis. When on, it stays on
                        ' while the value is above 0.9 times the threshold; when off, it needs
                        ' more than 1.1 times the threshold. Example: a threshold of 20 turns on
                        ' above 22 and off at 18 or below, and a threshold of 0 is on for any
                        ' positive value. ReversePolarity swaps 1 and 0. Only a changed state is
                        ' published, and the temperature itself is stored rounded to
                        ' SignificantDigits.
                        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Received Temp Cal3 ", n)
860:                    sKey = v2 & gSensorTypeSuffix(11)
870:                    GetCalibration(sKey, 11)
880:                    tempsensor = SensorDictionary(sKey)
890:                    tempsensor.Present = True
900:                    If tempsensor.Value(0) = "1" Then
910:                        limit = 0.9 * tempsensor.Calibration(0)
920:                    Else
930:                        limit = 1.1 * tempsensor.Calibration(0)
940:                    End If
950:                    If n > limit Then
960:                        If tempsensor.ReversePolarity(0) Then
970:                            strState = "0"
980:                        Else
990:                            strState = "1"
1000:                       End If
1010:                   Else
1020:                       If tempsensor.ReversePolarity(0) Then
1030:                           strState = "1"
1040:                       Else
1050:                           strState = "0"
1060:                       End If
1070:                   End If
1080:                   If strState <> tempsensor.Value(0) Then
1090:                       tempsensor.Value(0) = strState
1100:                       FormatDiscrete(sKey, 0, (tempsensor.UIDindex))
1110:                   End If
1120:                   tempsensor = Nothing
1130:                   v = Math.Round(CDbl(n), SignificantDigits)

1140:                   With oSensor
1150:                       If .Value(0) <> v Then
1160:                           .Value(0) = v
1170:                           FormatAnalog(v2, 0, UIDindex)
                                If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Temp Sensor: " & oSensor.SerialNumber & " from " & data)
1180:                       End If
1190:                   End With
1200:               End If
1210:           ElseIf tag5 = "Wind Dirn" Then
1220:               If Len(v2) < 16 Then
1230:                   Exit Sub
                    End If
1250:               n = "0"
1260:               For X = 0 To UBound(dirTable)
1270:                   If v = dirTable(X) Then
1280:                       n = CShort(X * 22.5) ' convert direction to degrees
1290:                       sKey = v2 & gSensorTypeSuffix(1)
1300:                       If GetCalibration(sKey, 1) Then
1310:                           n = Calibrate(sKey, n, 1)
1320:                       End If
1330:                       oSensor = SensorDictionary(sKey)
1340:                       With oSensor
1350:                           If .Value(0) <> n Then
1360:                               .Value(0) = n
1370:                               FormatAnalog(sKey, 0, .UIDindex)
1380:                           End If
1390:                           If v <> "" Then
1400:                               .Present = True
                                    ' Wind Dirn: the value must equal a dirTable entry exactly,
                                    ' and its index times 22.5 gives degrees, so index 4 gives 90.
                                    ' With a nonzero Calibration(0), Calibrate smooths the result.
                                    ' With no match, nothing is stored or marked.
                                    .isOn(0) = True
1410:                           End If
1420:                       End With
1430:                       Exit For
                        End If
1450:               Next X
1460:           ElseIf tag5 = "Wind Speed" Then
1470:               If Len(v2) < 16 Then
1480:                   Exit Sub
                    End If
1500:               sGust = v
1510:               y = InStr(sGust, " ")
1520:               If y > 0 Then
1530:                   v = Left(v, y - 1)
1540:               End If
1550:               n = MakeNumber(v)
1560:               If MetricWind Then
1570:                   v = Math.Round(CSng(MakeNumber(v)) * 0.44704)
1580:               End If
1590:               sKey = v2 & gSensorTypeSuffix(2)
1600:               If GetCalibration(sKey, 2) Then
1610:                   v = Calibrate(sKey, v, 2)
1620:               End If
1630:               oSensor = SensorDictionary(sKey)
1640:               With oSensor
1650:                   If .Value(0) <> v Then
1660:                       .Value(0) = v
1670:                       FormatAnalog(sKey, 0, .UIDindex)
1680:                   End If
1690:                   If v <> "" Then
1700:                       .Present = True
                            ' Wind Speed: the speed is the text before the first space, and the
                            ' gust is the number after = in the same value; each is stored under
                            ' its own suffix (2 and 3). MetricWind multiplies by 0.44704 and
                            ' rounds to a whole number, so 10 gives 4 and 15 gives 7. The gust
                            ' entry is not marked Present here.
                            .isOn(0) = True
1710:                   End If
1720:               End With
1730:               y = InStr(sGust, "=")
1740:               If y > 0 Then
1750:                   sGust = Trim(Mid$(sGust, y + 1))
1760:                   If IsNumeric(sGust) Then
1770:                       If MetricWind Then
1780:                           sGust = Math.Round(CSng(sGust) * 0.44704)
1790:                       End If
1800:                       sKey = v2 & gSensorTypeSuffix(3)
1810:                       If GetCalibration(sKey, 3) Then
1820:                           sGust = Calibrate(sKey, sGust, 3)
1830:                       End If
1840:                       oSensor = SensorDictionary(sKey)
1850:                       With oSensor
1860:                           If .Value(0) <> sGust Then
1870:                               .Value(0) = sGust
1880:                               FormatAnalog(sKey, 0, .UIDindex)
1890:                           End If
1900:                       End With
1910:                   End If
1920:               End If
1930:           ElseIf tag5 = "Humidity" Then
1940:               If (Len(v2) < 16) Or (InStr(v, "V", CompareMethod.Text) > 0) Then
1950:                   Exit Sub
                    End If
1970:               CalibratedHumidity(v2, v)
1980:           ElseIf tag5 = "Rain" Then
1990:               If Len(v2) < 16 Then
2000:                   Exit Sub
                    End If
2020:               n = MakeNumber(v)
2030:               ComputeRain(CSng(n * 100), v2, CShort(T05SampleInterval))
2040:           ElseIf tag5 = "Barometer" Then
2050:               If (Len(v2) < 16) Or (InStr(v, "V", CompareMethod.Text) > 0) Then
2060:                   Exit Sub
                    End If
2080:               ComputeBarometer(v2, v)
2090:           ElseIf tag5 = "Voltage" Then
2100:               If Len(v2) < 16 Then
2110:                   Exit Sub
                    End If
2130:               If tempstr = "00" Then
2140:                   v2 = "Internal_ADC__00"
2150:               End If
2160:               sKey = v2 & gSensorTypeSuffix(20)
2170:               GetCalibration(sKey, 20)
2180:               delimitedStr0x = Split(v, "V")
2190:               If UBound(delimitedStr0x) > 0 Then
2200:                   oSensor = SensorDictionary(sKey)
2210:                   With oSensor
2220:                       UIDindex = .UIDindex
2230:                       If v <> "" Then
2240:                           .Present = True
                                ' Voltage: channel 00 is renamed Internal_ADC__00 so that it has a
                                ' 16-character key. Splitting the value on V puts channel 0 in
                                ' element 0; for other channels element 1 holds channel 1, which
                                ' is published at UIDindex + 1. A value containing no V stores
                                ' nothing.
                                .isOn(0) = True
2250:                       End If

2260:                       If .Value(0) <> CStr(delimitedStr0x(0)) Then
2270:                           .Value(0) = delimitedStr0x(0)
2280:                           FormatAnalog(sKey, 0, UIDindex)
2290:                       End If
2300:                       If tempstr <> "00" Then
2310:                           If .Value(1) <> CStr(delimitedStr0x(1)) Then
2320:                               .Value(1) = delimitedStr0x(1)
2330:                               FormatAnalog(sKey, 1, UIDindex + 1, "1")
2340:                           End If
2350:                       End If
2360:                   End With
2370:               End If
2380:           ElseIf tag5 = "Lightning" Then
2390:               If Len(v2) < 16 Then
2400:                   Exit Sub
                    End If
2420:               If hs.GetINISetting("Devices_Name", v2 & "L", "", "xapmcsTemp0x.ini") = "" Then
2430:                   iType = 29
2440:               Else
2450:                   iType = 38
2460:               End If
2470:               sKey = v2 & gSensorTypeSuffix(iType)
2480:               GetCalibration(sKey, 29)
2490:               If iType = 29 Then
2500:                   n = MakeNumber(v)
2510:                   ComputeGallon(n, SensorDictionary(sKey), CShort(T05SampleInterval), sTemp05CommPort)
2530:               Else
2540:                   n = MakeNumber(v)
2550:                   If LightningDay <> Day(Now) Then
2560:                       LightningDay = Day(Now)
2570:                       hs.SaveIniSetting("Temp0x", "LightningCount", CStr(n), "xapmcsTemp0x.ini")
2580:                       LightningCount = n
2590:                   End If
2600:                   oSensor = SensorDictionary(sKey)
2610:                   With oSensor
2620:                       If .Value(0) <> v Then
2630:                           .Value(0) = v
2640:                           FormatAnalog(sKey, 0, .UIDindex)
2650:                       End If
2660:                       If v <> "" Then
2670:                           .Present = True
                                ' Lightning: if the Devices_Name setting for the serial plus L is
                                ' empty, the count is treated as type 29 and handed to
                                ' ComputeGallon; otherwise it is type 38. For type 38, the count
                                ' seen at the first reading of a new day number is kept in
                                ' LightningCount and saved, and the raw value is stored as it is.
                                .isOn(0) = True
2680:                       End If
2690:                   End With
2700:               End If
2710:           ElseIf tag5 = "Switch" Then
2720:               If Len(v2) < 16 Then
2730:                   Exit Sub
                    End If
2750:               sKey = v2 & gSensorTypeSuffix(11)
2760:               GetCalibration(sKey, 11)
2770:               oSensor = SensorDictionary(sKey)
2780:               With oSensor
2790:                   bReverseLogic = .ReversePolarity(0)
2800:                   If InStr(1, v, "on", CompareMethod.Text) > 0 Then
2810:                       If bReverseLogic Then
2820:                           strState = "0"
2830:                       Else
2840:                           strState = "1"
2850:                       End If
2860:                   Else
2870:                       If bReverseLogic Then
2880:                           strState = "1"
2890:                       Else
2900:                           strState = "0"
2910:                       End If
2920:                   End If
2930:                   If .Value(0) <> strState Then
2940:                       .Value(0) = strState
2950:                       FormatDiscrete(sKey, 0, .UIDindex)
2960:                   End If
2970:                   .Present = True
2980:               End With
                ElseIf tag5 = "Relay status" Then
3000:               If Len(v2) < 16 Then
3010:                   Exit Sub
                    End If
3030:               DoTemp05Relay(v)
                ElseIf tag5 = "1WIO" Then
                    ' Switch and Relay status are handled above. 1WIO, Relay and LED records go to
                    ' WIO with function types 11, 12 and 10, and unlike the other tags these three
                    ' skip the 16-character serial check.
                    WIO(v2, 11, v)
                ElseIf tag5 = "Relay" Then
                    WIO(v2, 12, v)
                ElseIf tag5 = "LED" Then
                    WIO(v2, 10, v)
3040:           Else
3080:           End If
                ' Reached by every record with a tag, including tags that match no branch. The
                ' Else after it handles records with nothing before #, [ or =: a TEMP0 banner is
                ' saved as Temp05Version and a sixth character of 8 sets Temp08, Reading lines are
                ' ignored, and anything else over 7 characters goes to ProcessDIScommand.
                hs.DeActivateTray("Temp0x Waiting")
3090:       Else
3100:           If UCase(Left(data, Len("Temp0"))) = "TEMP0" Then ' ascertain if its a 4 or 5
3120:               hs.SaveIniSetting("Temp0x", "Temp05Version", """" & data & """", "xapmcsTemp0x.ini")
3130:               If Mid(data, 6, 1) = "8" Then
3140:                   Temp08 = True
                    End If
3170:           ElseIf Left(data, Len("Reading")) = "Reading" Then
                ElseIf Len(data) > 7 Then
3190:               ProcessDIScommand(data)
3200:           Else
3220:           End If
            End If
        Catch ex As Exception
3250:       hsWritelogEx("xapmcsTemp0x", " TemperatureReceiveVersion5: ", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Reads exactly four comma-separated on/off values, one for each output key serial + suffix +
    ''' 0 to 3. WIO has no Try, so a list shorter than four throws here and the caller's Catch logs
    ''' it. Any value other than on, in any case, counts as off. RelayNumber stays 0, so slot 0 of
    ''' each output's own entry is used and FormatDiscrete receives its UIDindex.
    ''' </summary>
    Private Sub WIO(ByVal sSerial As String, ByVal iType As Short, ByVal xValue As String)
        Dim bReverseLogic As Boolean
        Dim stateValue As String
        Dim X As Integer
        Dim vals As String()
        Dim RelayNumber As Integer

        Dim SensorKey As String, oSensor As Sensor

        ' Each value in the 1WIO message encodes the output state of a relay or LED, e.g. on,on,on,off

        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "1WIO Device " & sSerial & "=" & sSerial & ", Raw value=" & xValue)
        vals = Split(LCase(xValue), ",")
        X = 0
        Do    ' each value in the 1WIO command represents an individual output
            SensorKey = sSerial & gSensorTypeSuffix(iType) & X.ToString()
            GetCalibration(SensorKey, iType)
            oSensor = SensorDictionary(SensorKey)
            With oSensor
                bReverseLogic = .ReversePolarity(RelayNumber)
                If vals(X) = "on" Then
                    If bReverseLogic Then
                        stateValue = "0"
                    Else
                        stateValue = "1"
                    End If
                Else
                    If bReverseLogic Then
                        stateValue = "1"
                    Else
                        stateValue = "0"
                    End If
                End If
                If .Value(RelayNumber) <> stateValue Then ' need to update
                    .Value(RelayNumber) = stateValue
                    ' isOn follows the stored state after ReversePolarity, not the raw on/off
                    ' text.
                    .isOn(RelayNumber) = (stateValue = "1")
                    FormatDiscrete(SensorKey, RelayNumber, .UIDindex + RelayNumber)
                End If
                .Present = True
            End With
            X = X + 1
        Loop Until X > 3
        ' A 1WIO, Relay or LED status reply counts as the acknowledgement: the retry flag is
        ' cleared, any pending SendTimer wait is cancelled, and the queue resumes.
        gTemp05AckNeeded = False
        SendTimer.Enabled = False
        DoSendQueue()
    End Sub

    ''' <summary>
    ''' Returns True only when the entry has a nonzero Calibration(0); callers use this to decide
    ''' whether to call Calibrate. For an unknown key of 16 or more characters it first creates an
    ''' entry (serial = first 16 characters, type iType, calibration 0, UID from ValidateUID), so
    ''' callers' SensorDictionary(key) lookups that follow can succeed. A shorter key returns False
    ''' and creates nothing, and an error is logged and also gives False.
    ''' </summary>
    Private Function GetCalibration(ByRef sensorCode As String, ByRef iType As Short) As Boolean
        Dim oSensor As Sensor, iIndex As Short
10:     Try
20:         If Len(sensorCode) < 16 Then
30:             GetCalibration = False
40:             Exit Function    ' bad parameters passed so we bail
50:         End If
60:         If Not SensorDictionary.ContainsKey(sensorCode) Then
                'if we don't have the sensor tracked
70:             oSensor = New Sensor

80:             With oSensor
90:                 .SerialNumber = Left(sensorCode, 16)
130:                iIndex = 0
150:                .Calibration(0) = 0
160:                .port = sTemp05CommPort
170:                .FunctionType(iIndex) = iType
180:                .UIDindex = ValidateUID(sensorCode)
190:            End With

                ' Add this sensor to our dictionary
200:            SensorDictionary.Add(sensorCode, oSensor)
210:        End If

220:        oSensor = SensorDictionary(sensorCode)
230:        With oSensor
240:            GetCalibration = (.Calibration(0) <> 0)
410:        End With
420:        oSensor = Nothing

        Catch ex As Exception
440:        hsWritelogEx("xapmcsTemp0x", "GetCalibration", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Keeps iDefaultUID when it is positive and no other key uses it. Otherwise it tries 2, 4, 6
    ''' and so on, up to twice the dictionary count, and returns the first value no entry uses,
    ''' counting the entry for sSensorKey itself; if all are taken it returns 0. Stepping by 2
    ''' leaves UIDindex + 1 free, which the voltage, barometer-rate and water-rate paths publish on.
    ''' Example: three entries using 2, 4 and 8 give 6, while three using 2, 4 and 6 give 0.
    ''' </summary>
    Private Function ValidateUID(ByVal sSensorKey As String, Optional ByVal iDefaultUID As Short = 0) As Short
        Dim testOK As Boolean, testUID As Short, i As Integer
        Dim UIDused As Boolean = False
        Dim kvPair As KeyValuePair(Of String, Sensor)

        If iDefaultUID > 0 Then

            For Each kvPair In SensorDictionary
                If kvPair.Value.UIDindex = iDefaultUID AndAlso kvPair.Key <> sSensorKey Then
                    UIDused = True
                End If
            Next

            If Not UIDused Then

                Return iDefaultUID

            End If

        End If

        testUID = 0
        For i = 1 To SensorDictionary.Count

            testOK = True
            testUID = testUID + 2

            For Each kvPair In SensorDictionary

                If kvPair.Value.UIDindex = testUID Then   ' is used
                    testOK = False
                    Exit For
                End If
            Next
            If testOK Then

                Return testUID

            End If

        Next
        Return 0
    End Function

    ''' <summary>
    ''' Handles a discovery record. After ' P' and ' M' are removed, it needs at least four
    ''' space-separated tokens, with token 1 exactly 16 characters long (the serial). Token 2 names
    ''' the device family, token 3 is OK when the device is present, and token 4 is an optional IO
    ''' code. It sets the send wait to 6000 ms, then creates or updates one entry per output.
    ''' Records that fail these checks are ignored.
    ''' </summary>
    Public Sub ProcessDIScommand(ByRef data As String)
        Dim delimitedStr As String()
        Dim iFunction As Integer
        Dim v As Integer
        Dim oSensor As Sensor
        Dim sensIO As String
        Dim onoff As String
        Dim X As Short
10:     Try
            Dim key As String = ""
            Dim sensIndex As Short = 0
30:         delimitedStr = Split(Replace(Replace(data, " P", ""), " M", ""), " ")

40:         If UBound(delimitedStr) > 2 Then

50:             If Len(delimitedStr(1)) = 16 Then
                    If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "DIS " & data, "Temp05WaitMilliseconds=" & Temp05WaitMilliseconds.ToString)
60:                 Temp05WaitMilliseconds = 6000

                    If delimitedStr(2) = "DS2408" Then

                        If Not gDiscreteRequestSent Then gDiscreteRequestSent = True

                        ' Found a DS2408 
                        ' which could be a relay, LED or input module

                        If delimitedStr(4) = "O" Then
                            delimitedStr(4) = gSensorTypeSuffix(12)
                            v = g1WIORelayModules * 4
                            sensIndex = 3
                            g1WIORelayModules = g1WIORelayModules + 1
                            iFunction = 12
                            If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "DIS 1WIO")
                        ElseIf delimitedStr(4) = "L" Then
                            delimitedStr(4) = gSensorTypeSuffix(10)
                            v = g1WIOLEDModules * 8
                            g1WIOLEDModules = g1WIOLEDModules + 1
                            sensIndex = 7
                            iFunction = 10
                        ElseIf delimitedStr(4) = "I" Then
                            delimitedStr(4) = gSensorTypeSuffix(11)
                            v = g1WIOInputModules * 4
                            sensIndex = 3
                            g1WIOInputModules = g1WIOInputModules + 1
                            iFunction = 11
                            TemperatureSend("INP")
                        End If

                    End If

70:                 sensIO = ""

80:                 If UBound(delimitedStr) > 3 Then
90:                     sensIO = delimitedStr(4)
100:                End If

110:                If delimitedStr(2) = "DS2405" Or delimitedStr(2) = "DS2406" Then

                        ' DS2405 and DS2406 become one discrete input key with suffix 11. An L
                        ' code takes suffix 38 when a Devices_Name setting exists for the serial
                        ' plus L, and suffix 29 otherwise, matching the Lightning branch of the
                        ' version 5 parser.
                        If Not gDiscreteRequestSent Then gDiscreteRequestSent = True

                        ' Found a DS2405 which looks like a wall button
120:                    sensIO = gSensorTypeSuffix(11)
130:                ElseIf sensIO = "L" Then
140:                    If hs.GetINISetting("Devices_Name", delimitedStr(1) & "L", "", "xapmcsTemp0x.ini") = "" Then
150:                        sensIO = gSensorTypeSuffix(29)
160:                    Else
170:                        sensIO = gSensorTypeSuffix(38)
180:                    End If
190:                End If


                    ' sensIndex stays 0 except for DS2408, which gives a single key of serial +
                    ' code. For DS2408 the output number is appended, as in serial + code + 0
                    ' through 3. After the loop, codes H and B also get an entry keyed by the bare
                    ' serial.
                    For X = 0 To sensIndex

                        If sensIndex = 0 Then
200:                        key = delimitedStr(1) & sensIO
                        Else
                            key = delimitedStr(1) & sensIO & X.ToString()
                        End If

210:                    If SensorDictionary.ContainsKey(key) Then
220:                        With SensorDictionary(key)
                                ' For an existing entry, the type is refreshed and the UID is kept
                                ' unless another key holds it. When token 3 is OK, discrete types
                                ' (suffixes 10, 11 and 12) take Value and isOn from the saved
                                ' Devices_Value setting, default 0, and other types are simply
                                ' switched on.
                                .FunctionType(0) = TypeLookup(sensIO)
230:                            .UIDindex = ValidateUID(key, .UIDindex)
                                .OutputIndex = v + X + 1
240:                            If delimitedStr(3) = "OK" Then
250:                                .Present = True
251:                                onoff = hs.GetINISetting("Devices_Value", key, "0", "xapmcsTemp0x.ini")
252:                                If (sensIO = gSensorTypeSuffix(12) OrElse sensIO = gSensorTypeSuffix(10)) OrElse sensIO = gSensorTypeSuffix(11) Then
253:                                    .Value(0) = onoff
254:                                    .isOn(0) = (onoff = "1")
255:                                Else
256:                                    .isOn(0) = True
257:                                End If
260:                            End If
270:                        End With
280:                    Else
290:                        oSensor = New Sensor
300:                        With oSensor
310:                            .FunctionType(0) = TypeLookup(sensIO)
320:                            .SerialNumber = delimitedStr(1)
330:                            .port = sTemp05CommPort
340:                            .UIDindex = ValidateUID(key)
                                .OutputIndex = v + X + 1
350:                            If delimitedStr(3) = "OK" Then
360:                                .Present = True
                                    ' A newly created input (suffix 11) stays off until a reading
                                    ' arrives.
                                    If sensIO <> gSensorTypeSuffix(11) Then .isOn(0) = True
370:                            End If
380:                        End With
390:                        SensorDictionary.Add(key, oSensor)
400:                    End If

                    Next
410:                If sensIO = "H" Or sensIO = "B" Then
420:                    key = delimitedStr(1)
430:                    If SensorDictionary.ContainsKey(key) Then
440:                        With SensorDictionary(key)
450:                            .UIDindex = ValidateUID(key, .UIDindex)
460:                            If delimitedStr(3) = "OK" Then
470:                                .Present = True
                                    .isOn(0) = True
480:                            End If
490:                        End With
500:                    Else
510:                        oSensor = New Sensor
520:                        With oSensor
530:                            .FunctionType(0) = TypeLookup(sensIO)
540:                            .SerialNumber = delimitedStr(1)
550:                            .port = sTemp05CommPort
560:                            .UIDindex = ValidateUID(key)
570:                            If delimitedStr(3) = "OK" Then
580:                                .Present = True
                                    .isOn(0) = True
590:                            End If
600:                        End With
610:                        SensorDictionary.Add(key, oSensor)
620:                    End If
630:                End If
                    If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "DIS Dictionary Size=" & SensorDictionary.Count.ToString, key)
640:            End If
650:        End If
        Catch ex As Exception
680:        hsWritelogEx("xapmcsTemp0x", "Process DIS Command: ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 12 when an entry for the serial plus suffix 12 exists, and 11 otherwise; no other
    ''' value is possible.
    ''' </summary>
    Public Function GetDS2405Config(ByRef SerialNumber As String) As Short

        If SensorDictionary.ContainsKey(SerialNumber & gSensorTypeSuffix(12)) Then
            Return 12
        Else
            Return 11
        End If
    End Function

    ''' <summary>
    ''' Takes a comma list of relay states: each element that equals on after trimming and
    ''' lower-casing gives 1, and anything else gives 0. Position i maps to the fixed serial
    ''' Relay05_0000000 + i with suffix 12. On first sight the entry is created with UID 255 - (8 -
    ''' i) * 2, which runs from 239 for relay 0 to 253 for relay 7; these odd values do not come
    ''' from ValidateUID's even series. Only changed states are published.
    ''' </summary>
    Public Sub DoTemp05Relay(ByRef data As String)
        Dim i As Short, strHomeID, strState As String, allstates As Object
        Dim oSensor As Sensor
10:     Try
20:         allstates = Split(data, ",")
30:         For i = 0 To UBound(allstates)
40:             If Trim(LCase(allstates(i))) = "on" Then
50:                 strState = "1"
60:             Else
70:                 strState = "0"
80:             End If
90:             strHomeID = "Relay05_0000000" & CStr(i) & gSensorTypeSuffix(12)
100:            If Not SensorDictionary.ContainsKey(strHomeID) Then
110:                oSensor = New Sensor
120:                With oSensor
130:                    .FunctionType(0) = 12
140:                    .SerialNumber = "Relay05_0000000" & CStr(i)
150:                    .port = sTemp05CommPort
160:                    .UIDindex = 255 - (8 - i) * 2
170:                End With
180:                SensorDictionary.Add(strHomeID, oSensor)
190:            End If
200:            oSensor = SensorDictionary.Item(strHomeID)
210:            With oSensor
220:                If .Value(0) <> strState Then
230:                    .Value(0) = strState
240:                    FormatDiscrete(strHomeID, 0, .UIDindex)
250:                End If
260:            End With
270:        Next
        Catch ex As Exception
300:        hsWritelogEx("xapmcsTemp0x", "DoTemp05Relay: ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Parses one older-format record through independent prefix checks, so one record can match
    ''' more than one. The checks are Sensor (temperature plus its threshold switch), Humidity = and
    ''' Humidity #, a TEMP05 banner, Relay status, and the ===== master list. The Relay branch
    ''' replaces data with the text after =, so the later checks see only that part. Finally, any
    ''' record whose second space-separated token has 16 characters goes to ProcessDIScommand.
    ''' </summary>
    Public Sub TemperatureReceiveVersion4(ByRef data As String)
        Dim tag4 As String, n As String, v2 As String, v As String, ValueBefore As Single, X As Short, y As Short
        Dim sItem As String, result As String, sensorKey As String, isC As Boolean, strState As String, strHomeID As String
        Dim UIDindex As Integer, limit As Single
        Dim delimitedStr0x As Object, tempSensor As Sensor
        Dim oSensor As Sensor

10:     Try
20:         If DebugLog Then
30:             hsWritelogEx("xapmcsTemp0x Debug", "Temp05 V4: " & data)
40:         End If
            strHomeID = ""
            v2 = ""
50:         If Mid(data, 1, 6) = "Sensor" Then
60:             tag4 = Mid(data, 9, 2)    'sensor number
70:             v2 = ""    'sensor name
80:             X = InStr(data, "[")
90:             If X > 0 Then
100:                y = InStr(X, data, "]")
110:                If y > 0 Then
120:                    v2 = Mid$(data, X + 1, y - X - 1)
130:                End If
140:            End If
150:            If Left(tag4, 1) = "0" Then
160:                tag4 = Mid(tag4, 2, 1) ' eliminate leading 0
170:            End If
180:            If Not VersionAfter416AndUsingV1 Then
190:                If tag4 = "0" Then tag4 = "30"
200:            End If
210:            If Left(tag4, 1) = "0" Then
220:                tag4 = Mid(tag4, 2)
230:            End If

240:            If tag4 = "1" Then    'if its sensor 1, its leading 0 gone
250:                iReceivedDataSet = iReceivedDataSet + 1
                    ' tag4 is the characters at positions 9 and 10; Sensor #01 gives 01, which
                    ' becomes 1 once the leading 0 is stripped. Without VersionAfter416AndUsingV1,
                    ' sensor 0 is renumbered 30. Sensor 1 starts a data set: the second set calls
                    ' BSCQuery, and later sets put the send wait at 250 ms.
                    If iReceivedDataSet = 2 Then
                        BSCQuery(">:>") ' final item from a data scan
                    ElseIf iReceivedDataSet > 2 Then
270:                    Temp05WaitMilliseconds = 250
280:                End If
290:            End If
300:            X = InStr(data, "=")
310:            v = Replace(Trim(Mid$(data, X + 1)), ".", decimalCharacter)
320:            isC = Right(v, 1) = "C"
330:            v = MakeNumber(v)
340:            If Left(v, 3) = "???" Then
350:                FormatError(v2, "??? Response")
360:            End If
370:            If Left(v, 3) = "185" Then
380:                FormatError(v2, "85 degree C reading")
390:            End If
400:            If Int(CDbl(v)) < -50 Then
                    ' 90k resistor returns really low values. 
410:                v = CSng(v) + 226
420:            End If

430:            If GetCalibration(v2, 0) Then
440:                oSensor = SensorDictionary(v2)
450:                With oSensor
460:                    ValueBefore = .Calibration(0)
470:                    UIDindex = .UIDindex
480:                End With
490:            Else
500:                oSensor = SensorDictionary(v2)
510:                ValueBefore = 0
520:                UIDindex = oSensor.UIDindex
530:            End If

540:            If MetricTemp And Not isC Then
550:                v = Math.Round((CSng(MakeNumber(v)) - 32) / 1.8 + ValueBefore, 1)
560:            ElseIf Not MetricTemp And isC Then
570:                v = Math.Round(CSng(MakeNumber(v)) * 1.8 + 32 + ValueBefore, 1)
                Else
                    ' A reading is converted as in the version 5 path and rounded to one decimal,
                    ' then rounded again to SignificantDigits for storage. Unlike version 5, a
                    ' value starting with 185 is only flagged and is still converted and stored.
                    ' The suffix 11 threshold switch uses the same 10% hysteresis.
                    v = Math.Round(CSng(MakeNumber(v)) + ValueBefore, 1)
580:            End If
590:            If DebugLog Then
600:                hsWritelogEx("xapmcsTemp0x Debug", "V4 Temp05 Temp Sensor Save " & strHomeID & ", " & v)
610:            End If

620:            n = Math.Round(CDbl(MakeNumber(v)), SignificantDigits)
630:            sensorKey = v2 & gSensorTypeSuffix(11) '"_DS2405_On"
640:            GetCalibration(sensorKey, 11)
650:            tempSensor = SensorDictionary(sensorKey)
660:            tempSensor.Present = True
670:            If tempSensor.Value(0) = "1" Then ' if  sensor/relay device is in the on state
680:                limit = 0.9 * tempSensor.Calibration(0)
690:            Else
700:                limit = 1.1 * tempSensor.Calibration(0)    ' if its in the off state, make it harder to go back on
710:            End If

720:            If n > limit Then
730:                If tempSensor.ReversePolarity(0) Then
740:                    strState = "0"
750:                Else
760:                    strState = "1"
770:                End If
780:            Else
790:                If tempSensor.ReversePolarity(0) Then
800:                    strState = "1"
810:                Else
820:                    strState = "0"
830:                End If
840:            End If
850:            If strState <> tempSensor.Value(0) Then
860:                tempSensor.Value(0) = strState
870:                FormatDiscrete(sensorKey, 0, (tempSensor.UIDindex))
880:            End If
890:            tempSensor = Nothing

900:            If oSensor.Value(0) <> n Then
910:                oSensor.Value(0) = n
920:                FormatAnalog(v2, 0, UIDindex)
930:            End If
940:        End If

950:        If Left(data, 11) = "Humidity = " Then
960:            v = Replace(Trim(Mid$(data, 11)), ".", decimalCharacter)
                ' Mid$ from position 11 starts at the space after =, which Trim removes.
                ' CalibratedHumidity adds the humidity suffix to this key.
                v2 = "Humidity05_00001" ' no serial: a fixed key, like the relays', for humidity 01
970:            If v = "???" Then
980:                FormatError(v2, "??? Response")
990:            End If
1000:           CalibratedHumidity(v2, v)
1010:       End If
1020:       If Left(data, 10) = "Humidity #" Then    ' Humidity #01 = 62>, 26.5%>
1030:           tag4 = Mid(data, 11, 2)
                ' The two characters after # complete the key, so #01 gives Humidity05_00001, the
                ' same key the Humidity = form uses. A ??? value is flagged and still passed on.
                v2 = "Humidity05_000" & tag4
1040:           X = InStr(data, "=")
1050:           v = Replace(Trim(Mid$(data, X + 1)), ".", decimalCharacter)
1060:           If v = "???" Then
1070:               FormatError(v2, "??? Response")
1080:           End If
1090:           CalibratedHumidity(v2, v)
1100:       End If

1110:       If Mid(data, 1, 6) = "TEMP05" Then ' ascertain if its a 4 or 5
1130:           hs.SaveIniSetting("Temp0x", "Temp05Version", """" & data & """", "xapmcsTemp0x.ini")
1140:       End If
1150:       If Mid(data, 1, 5) = "Relay" Then ' relay status of the form Relay = on,on,off
1160:           X = InStr(data, "=")
1170:           data = Mid(data, X + 1)
1180:           DoTemp05Relay(data)
1190:       End If

1200:       If Left(data, 5) = "=====" Then ' RG Master List mode
                ' The fields are used in order. Field 1 is direction, matched against dirTable at
                ' 22.5 degrees per index. Fields 2 and 3 are speed and gust; each has its last
                ' three characters dropped and is used only when the field is longer than three
                ' characters and the rest is numeric. Field 4 is rain, with its last two
                ' characters dropped and multiplied by 100 to give the count for ComputeRain.
                ' Speed and gust use suffixes 2 and 3, as in version 5.
                v2 = "Master05_0000001" ' no serial: a fixed key, like the relays', for the master list
1210:           v = Mid$(data, 6)
1220:           If InStr(v, ",") <> 0 Then
1230:               sItem = Trim(hs.StringItem(v, 1, ",")) ' Wind direction
1240:               If sItem <> "???" Then
1250:                   result = "0"
1260:                   For X = 0 To UBound(dirTable)
1270:                       If sItem = dirTable(X) Then
1280:                           result = CShort(X * 22.5) ' convert direction to degrees
1290:                           sensorKey = v2 & gSensorTypeSuffix(1)
1300:                           If GetCalibration(sensorKey, 1) Then
1310:                               result = Calibrate(sensorKey, result, 1)
1320:                           End If
1330:                           oSensor = SensorDictionary(sensorKey)
1340:                           With oSensor
1350:                               If .Value(0) <> result Then
1360:                                   .Value(0) = result
1370:                                   FormatAnalog(sensorKey, 0, .UIDindex)
1380:                               End If
1390:                           End With
1400:                           Exit For
                            End If
1420:                   Next X
1430:               Else
1440:                   FormatError(v2, "??? Response")
1450:               End If
1460:               sItem = hs.StringItem(v, 2, ",") ' Wind Speed
1470:               If Len(sItem) > 3 Then
1480:                   sItem = Trim(Left(sItem, Len(sItem) - 3))
1490:                   If IsNumeric(sItem) Then
1500:                       If MetricWind Then
1510:                           sItem = Math.Round(CSng(MakeNumber(sItem)) * 0.44704)
1520:                       End If
1530:                       sensorKey = v2 & gSensorTypeSuffix(2)
1540:                       If GetCalibration(sensorKey, 2) Then
1550:                           sItem = Calibrate(sensorKey, sItem, 2)
1560:                       End If
1570:                       oSensor = SensorDictionary(sensorKey)
1580:                       With oSensor
1590:                           If .Value(0) <> sItem Then
1600:                               .Value(0) = sItem
1610:                               FormatAnalog(sensorKey, 0, .UIDindex)
1620:                           End If
1630:                       End With
1640:                   End If
1650:               Else
1660:                   sItem = "0"
1670:               End If
1680:               sItem = hs.StringItem(v, 3, ",") ' Wind Gust
1690:               If Len(sItem) > 3 Then
1700:                   sItem = Trim(Left(sItem, Len(sItem) - 3))
1710:                   If IsNumeric(sItem) Then
1720:                       If MetricWind Then
1730:                           sItem = Math.Round(CSng(sItem) * 0.44704)
1740:                       End If
1750:                       sensorKey = v2 & gSensorTypeSuffix(3)
1760:                       If GetCalibration(sensorKey, 3) Then
1770:                           sItem = Calibrate(sensorKey, sItem, 3)
1780:                       End If
1790:                       oSensor = SensorDictionary(sensorKey)
1800:                       With oSensor
1810:                           If .Value(0) <> sItem Then
1820:                               .Value(0) = sItem
1830:                               FormatAnalog(sensorKey, 0, .UIDindex)
1840:                           End If
1850:                       End With
1860:                   End If
1870:               End If
1880:               v = Replace(hs.StringItem(v, 4, ","), ".", decimalCharacter) ' Rain
1890:               ComputeRain(CSng(Trim(Left(v, Len(v) - 2)) * 100), v2, CShort(T05SampleInterval))
1900:           End If
1910:       End If

1920:       delimitedStr0x = Split(data, " ")
1930:       If UBound(delimitedStr0x) > 0 Then
1940:           If Len(delimitedStr0x(1)) = 16 Then
1950:               ProcessDIScommand(data)
1960:           End If
1970:       End If

        Catch ex As System.Exception
1990:       hsWritelogEx("xapmcsTemp0x", " TemperatureReceiveVersion4: ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Strips &gt; and % from the value. A numeric value below MinimumHumidity becomes 100 when
    ''' LimitHumidity is set; otherwise it gets a leading 1, so with a minimum of 10 a reading of 5
    ''' gives either 15 or 100. CShort rounds, so 9.6 counts as 10 in that test. Non-numeric values
    ''' skip the test and are stored as they are. The entry is sensorCode + suffix 6, smoothed by
    ''' Calibrate when its calibration is nonzero and published only on change.
    ''' </summary>
    Public Sub CalibratedHumidity(ByRef sensorCode As String, ByRef strValue As String)
        Dim oSensor As Sensor, strValueN As String, sValueN As String
        Dim sTemp As String
10:     Try
20:         strValueN = Replace(Replace(strValue, ">", ""), "%", "")
30:         sValueN = strValueN
40:         If IsNumeric(sValueN) Then
50:             If CShort(sValueN) < MinimumHumidity Then
60:                 If LimitHumidity Then
70:                     strValueN = "100"
80:                 Else
90:                     strValueN = "1" & strValueN
100:                End If
110:            End If
120:        End If
130:        sTemp = sensorCode & gSensorTypeSuffix(6)
140:        If GetCalibration(sTemp, 6) Then
150:            strValueN = Calibrate(sTemp, strValueN, 6)
160:        End If

170:        oSensor = SensorDictionary(sTemp)
180:        With oSensor
190:            If .Value(0) <> strValueN Then
200:                .Value(0) = strValueN
210:                FormatAnalog(sTemp, 0, .UIDindex)
220:            End If
230:            .Present = True
                .isOn(0) = True
240:        End With
        Catch ex As Exception
270:        hsWritelogEx("xapmcsTemp0x", " CalibrateHumidity: ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' MetricBaro multiplies by 33.8638, so 30.00 becomes 1015.914, and the stored value is rounded
    ''' to 2 places. Two running averages then follow, each computed as (old * weight + new) /
    ''' (weight + 1) on the uncalibrated reading; with weight 3, old 1000 and new 1004 this gives
    ''' 1001. The rate is their difference divided by T05SampleInterval, times 60, stored under
    ''' suffix 9 and published at that entry's UIDindex + 1.
    ''' </summary>
    Public Sub ComputeBarometer(ByRef sensorCode As String, ByRef xvalue As String)
        Dim tempKey As String, oSensor As Sensor, newValue As String, itemp As Single

10:     Try
20:         itemp = CSng(MakeNumber(xvalue))
30:         If MetricBaro Then
40:             itemp = itemp * 33.8638
50:         End If
60:         tempKey = sensorCode & gSensorTypeSuffix(8)

70:         If GetCalibration(tempKey, 8) Then
80:             newValue = Calibrate(tempKey, CStr(itemp), 8)
90:         Else
100:            newValue = itemp
110:        End If

120:        oSensor = SensorDictionary(tempKey)

130:        With oSensor
140:            If .Value(0) <> Math.Round(CDbl(newValue), 2) Then
150:                .Value(0) = Math.Round(CDbl(newValue), 2)
160:                FormatAnalog(tempKey, 0, .UIDindex)
170:            End If

180:            .Present = True
                .isOn(0) = True
190:        End With

200:        SlowBaroAccumulation = (SlowBaroAccumulation * SlowWeight + itemp) / (SlowWeight + 1)
210:        FastBaroAccumulation = (FastBaroAccumulation * FastWeight + itemp) / (FastWeight + 1)
220:        barometerRate = (FastBaroAccumulation - SlowBaroAccumulation) / CSng(T05SampleInterval) * 60

230:        tempKey = sensorCode & gSensorTypeSuffix(9)

240:        GetCalibration(tempKey, 9)

250:        oSensor = SensorDictionary(tempKey)

260:        With oSensor
270:            If .Value(0) <> Math.Round(CDbl(CStr(barometerRate)), 2) Then
280:                .Value(0) = Math.Round(CDbl(CStr(barometerRate)), 2)
290:                FormatAnalog(tempKey, 0, .UIDindex + 1, sTemp05CommPort)
300:            End If
310:        End With
        Catch ex As Exception
340:        hsWritelogEx("xapmcsTemp0x", " ComputeBarometer: ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For type 0, Calibration(0) is an offset that is added. For other types it is the weight kept
    ''' from History in an exponential average, History = History * c + (1 - c) * new; for example,
    ''' c 0.8, History 10 and new 20 give 12. The result is rounded to Significant_Digits(iType). A
    ''' non-numeric strValue returns MakeNumber's result unchanged, and an error returns empty text.
    ''' </summary>
    Public Function Calibrate(ByRef sensorKey As String, ByRef strValue As String, ByRef iType As Short) As String
        Dim strTemp As String, itemp As Single, oSensor As Sensor

10:     Try
20:         strTemp = MakeNumber(strValue)
            ' Wind direction (type 1) is unwrapped before averaging. With History at or below 90,
            ' a new value above 270 has 360 subtracted; with History at or above 270, a new value
            ' below 90 has 360 added. The average is then folded back into range. Example: History
            ' 10, new 350 and c 0.5 give 0 rather than 180.
            If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Calibrate " & sensorKey & " Raw=" & strValue, "Type=" & CStr(iType))
30:         If IsNumeric(strValue) Then
40:             oSensor = SensorDictionary(sensorKey)
50:             With oSensor
60:                 If iType = 0 Then ' temperature types (we add)
70:                     strTemp = CSng(strValue) + .Calibration(0)
                        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Calibrate Temperature Calibrated Value=" & strTemp, "Cal Bias=" & .Calibration(0))
80:                 Else
90:                     If iType = 1 Then 'Instant wind directions
100:                        itemp = strValue
110:                        If .History <= 90 And itemp > 270 Then
120:                            itemp = itemp - 360
130:                        ElseIf .History >= 270 And itemp < 90 Then
140:                            itemp = itemp + 360
150:                        End If
160:                        .History = .History * .Calibration(0) + (1 - .Calibration(0)) * itemp
170:                        If .History > 360 Then
180:                            .History = .History - 360
190:                        ElseIf .History < 0 Then
200:                            .History = .History + 360
210:                        End If
220:                    Else    'weighted average
230:                        .History = .History * .Calibration(0) + (1 - .Calibration(0)) * CSng(strValue)
240:                    End If
250:                    strTemp = Math.Round(CDbl(CStr(.History)), Significant_Digits(iType))
260:                End If
270:            End With
280:        End If
290:        Calibrate = strTemp

        Catch ex As Exception
320:        hsWritelogEx("xapmcsTemp0x", " Calibrate: ", ex.Message)
            Calibrate = ""
        End Try

    End Function


    ''' <summary>
    ''' Gallon counters use type 29; ComputeWaterCount publishes their rate with the entry's own
    ''' FunctionType(0) plus one.
    ''' </summary>
    Public Sub ComputeGallonCount(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef sPort As String)
        ComputeWaterCount(29, AbsoluteCount, oSensor, SampleInterval, sPort)

    End Sub

    ''' <summary>
    ''' Rain counters use type 4, which also selects the rain_history key, the per-day rate and the
    ''' rain unit factors.
    ''' </summary>
    Public Sub ComputeRainCount(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef sPort As String)
        ComputeWaterCount(4, AbsoluteCount, oSensor, SampleInterval, sPort)

    End Sub

    ''' <summary>
    ''' Keeps a seven-field history in the rain_history or gallon_history setting: field 3 is the
    ''' smoothed rate, 4 the day of the month, 5 the previous count, 6 the time of that count, and 7
    ''' the count at the start of the day. A non-numeric count does nothing. The day total is the
    ''' count minus field 7, or 0 if the counter is below it. When the day number changes, field 7
    ''' becomes the current count. The rate is counts per hour (per day for rain) since field 6,
    ''' blended 0.9 old to 0.1 new and clamped at 0.
    ''' </summary>
    Public Sub ComputeWaterCount(ByRef sensorType As Short, ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef sPort As String)
        Dim sHistory, lastValue, DayH, sField, strPrior, strDrainRate, Strsavevalue, sHistoryKey As String
        ' Worked rate example: a previous count of 100, a count of 110 and 600 seconds since field
        ' 6 give 10 / 600 * 3600 = 60 per hour. With a stored rate of 40, the new rate is 0.9 * 40
        ' + 0.1 * 60 = 42.
        Dim currentCount, dayStartCount, rateOfUse, lastRate, SecondsInterval, rateInUnits As Single
        ' A non-numeric field 7 is rebuilt from the current count. A non-numeric field 5 is
        ' replaced by the current count, giving a raw rate of 0. A field 6 that is not a date is
        ' taken as three sample intervals ago.
        Dim lastCountTime As Date, i As Short, tempSensorIndex As Integer

10:     Try
20:         With oSensor
40:             tempSensorIndex = .UIDindex
50:         End With

60:         If sensorType = 4 Then    ' if its a rain sensor
70:             sHistoryKey = "rain_history"
80:         Else
90:             sHistoryKey = "gallon_history"
100:        End If

120:        sHistory = Replace(hs.GetINISetting("Temp0x", sHistoryKey, "0,1/1/2000,0,1/1/2000,0,1/1/2000,0", "xapmcsTemp0x.ini"), """", "")
130:        lastValue = hs.StringItem(sHistory, 7, ",")
140:        If IsNumeric(AbsoluteCount) Then
150:            currentCount = CSng(AbsoluteCount)
160:            If Not IsNumeric(lastValue) Then
170:                lastValue = AbsoluteCount
180:                sField = ""
190:                For i = 1 To 6
200:                    sField = sField & hs.StringItem(sHistory, i, ",") & ","
210:                Next
220:                sField = sField & AbsoluteCount & "," & AbsoluteCount
230:                sHistory = sField
240:            End If

250:            dayStartCount = CSng(lastValue)
260:            If currentCount < dayStartCount Then
270:                lastValue = "0"
280:            Else
290:                lastValue = CStr(Math.Round(currentCount - dayStartCount, 2))
300:            End If

310:            DayH = hs.StringItem(sHistory, 4, ",")
320:            If DayH <> CStr(Day(Now)) Then
330:                DayH = Day(Now)
340:                i = InStrRev(sHistory, ",")
350:                If i > 0 Then
360:                    sHistory = Left(sHistory, i) & AbsoluteCount
370:                End If
380:            End If

390:            strPrior = hs.StringItem(sHistory, 5, ",")
400:            If Not IsNumeric(strPrior) Then
410:                strPrior = AbsoluteCount
420:            End If
430:            If Not IsDate(hs.StringItem(sHistory, 6, ",")) Then
440:                lastCountTime = DateAdd(DateInterval.Minute, SampleInterval * -3, Now())
450:            Else
460:                lastCountTime = hs.StringItem(sHistory, 6, ",")
470:            End If

480:            sField = hs.StringItem(sHistory, 3, ",")
490:            If IsNumeric(sField) Then
500:                lastRate = CSng(sField)
510:            Else
520:                lastRate = 0
530:            End If
540:            SecondsInterval = DateDiff(DateInterval.Second, lastCountTime, Now)

550:            If DebugLog Then
560:                hsWritelogEx("xapmcsTemp0x Debug", "Water Counter=" & AbsoluteCount & ", Prior Counter=" & strPrior & ", Interval=" & SecondsInterval & " seconds")
570:            End If

580:            rateOfUse = (currentCount - CSng(strPrior)) / SecondsInterval * 60 * 60    'convert to gallons per hour or litres
590:            If sensorType = 4 Then    ' if its a rain sensor
600:                rateOfUse = rateOfUse * 24    'rain per day rateOfUse of use
610:            End If
620:            rateOfUse = lastRate * 0.9 + rateOfUse * 0.1
630:            If rateOfUse < 0 Then
640:                rateOfUse = 0
650:            End If

660:            Strsavevalue = ",," & CStr(rateOfUse) & "," & DayH & "," & AbsoluteCount & "," & Now & "," & hs.StringItem(sHistory, 7, ",")
670:            hs.SaveIniSetting("Temp0x", sHistoryKey, Strsavevalue, "xapmcsTemp0x.ini")

                ' now make the Instantaneous values
680:            If sensorType = 4 Then    ' if its a rain sensor
690:                If MetricRain Then
700:                    lastValue = CStr(Math.Round(CSng(MakeNumber(lastValue)) * 0.254, 2))    ' convert 1/100th inches rain to mm
710:                    rateInUnits = rateOfUse * 0.254
720:                Else
730:                    lastValue = CStr(Math.Round(CSng(MakeNumber(lastValue)) * 0.01, 2))    ' convert 1/100th inches rain to inches
740:                    rateInUnits = rateOfUse * 0.01
750:                End If
760:            Else
770:                If MetricRain Then    ' convert gallons to litres
780:                    lastValue = CStr(Math.Round(CSng(MakeNumber(lastValue)) * 4.544, 2))
790:                    rateInUnits = rateOfUse * 4.544
                    Else
                        ' With MetricRain, gallon figures are multiplied by 4.544; otherwise the
                        ' day total stays as computed and the rate is copied unchanged. Rain
                        ' figures are multiplied by 0.254 with MetricRain and by 0.01 without.
                        rateInUnits = rateOfUse
800:                End If
810:            End If
820:            strDrainRate = Math.Round(rateInUnits, 2)

830:            With oSensor
840:                If .Value(0) <> lastValue Then
850:                    .Value(0) = lastValue
860:                    FormatAnalog(.SerialNumber & TypeLookup(.FunctionType(0)), 0, tempSensorIndex)
870:                End If
880:                If .Value(1) <> strDrainRate Then
890:                    .Value(1) = strDrainRate
900:                    .FunctionType(1) = .FunctionType(0) + 1
910:                    FormatAnalog(.SerialNumber & TypeLookup(.FunctionType(1)), 1, tempSensorIndex + 1)
920:                End If

930:                .Present = True
                    ' The day total is published at UIDindex and the rate at UIDindex + 1, each
                    ' under a key rebuilt from SerialNumber and TypeLookup of its function type.
                    ' FunctionType(1) is set to FunctionType(0) + 1 before the rate is published.
                    .isOn(0) = True
940:            End With    ' gallon counter
950:        End If

        Catch ex As Exception
970:        hsWritelogEx("xapmcsTemp0x", " ComputeWaterCount: ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only counts of three or more characters are processed, so values from CSng(n * 100) such as
    ''' 5 or 85 are skipped while 125 is used. The entry is sensorCode + suffix 4, and with a
    ''' nonzero calibration the count is smoothed by Calibrate before the history calculation.
    ''' </summary>
    Public Sub ComputeRain(ByRef AbsoluteCount As String, ByRef sensorCode As String, ByRef SampleInterval As Short)
        Dim v2 As String

10:     Try
20:         If Len(AbsoluteCount) > 2 Then
30:             v2 = sensorCode & gSensorTypeSuffix(4)
40:             If GetCalibration(v2, 4) Then
50:                 AbsoluteCount = Calibrate(v2, AbsoluteCount, 4)
60:             End If
70:             ComputeRainCount(AbsoluteCount, SensorDictionary(v2), SampleInterval, sTemp05CommPort)
80:         End If

        Catch ex As Exception
100:        hsWritelogEx("xapmcsTemp0x", " ComputeRain: ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the same three-character minimum, without calibration; the caller supplies the
    ''' entry.
    ''' </summary>
    Public Sub ComputeGallon(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef sPort As String)

10:     Try
20:         If Len(AbsoluteCount) > 2 Then
30:             ComputeGallonCount(AbsoluteCount, oSensor, SampleInterval, sPort)
40:         End If

        Catch ex As Exception
60:         hsWritelogEx("xapmcsTemp0x", " ComputeGallon: ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds year-month-day with month and day padded to two digits: Left("00", 2 - Len) adds one
    ''' 0 for 3 and none for 12. The time part is copied from CStr(theDate) starting at its first
    ''' space, space included, so its format follows the current culture. A date whose CStr has no
    ''' space gets no time part.
    ''' </summary>
    Public Function StdTime(ByRef theDate As Date) As String
        Dim strTime As FastString
10:     strTime = New FastString
20:     strTime.Add(CStr(Year(theDate)))
30:     strTime.Add("-")
40:     strTime.Add(Left("00", 2 - Len(CStr(Month(theDate)))))
50:     strTime.Add(CStr(Month(theDate)))
60:     strTime.Add("-")
70:     strTime.Add(Left("00", 2 - Len(CStr(Day(theDate)))))
80:     strTime.Add(CStr(Day(theDate)))
        Dim sDate As String = CStr(theDate)
        Dim i As Short = InStr(CStr(theDate), " ")
        If i > 0 Then
90:         strTime.Add(Mid(sDate, i))
        End If
100:    StdTime = strTime.Value
110:    strTime = Nothing
    End Function

    ''' <summary>
    ''' Sends at most one queue item per call, then does one of three things: recurses for the next
    ''' item, arms Timer2 for a delay, or, when Temp05WaitMilliseconds is 6000 or more, enables
    ''' Timer2 so the next item waits for it. It returns at once while SendTimer is enabled, and
    ''' sends nothing while Timer2 is enabled. After a command with no delay marker, it first asks
    ''' Temp05BusySeconds and, if the device is busy, arms SendTimer for that many seconds instead.
    ''' </summary>
    Sub DoSendQueue()
        Dim i As Integer, interval As Integer, x As Short, itemp As Integer, s As String, tempstr As String

10:     Try
20:         If DebugLog Then
30:             hsWritelogEx("xapmcsTemp0x Debug", "SendQueue=" & (Replace(sendQueue, Chr(0), "<>")))
40:         End If
            If SendTimer.Enabled Then Exit Sub
            ' gPreviousCommandCompleted is False after a delayed command, so the busy check is
            ' skipped and the next item goes out when its delay ends.
            If gPreviousCommandCompleted Then
                With SendTimer
44:                 itemp = Temp05BusySeconds()
45:                 If itemp > 0 Then
46:                     .Interval = 1000 * itemp
47:                     .Enabled = True
48:                     Exit Sub
                    End If
                End With
            End If

50:         If sendQueue <> "" Then
60:             If Not Timer2.Enabled Then
70:                 x = InStr(sendQueue, Chr(0))
80:                 If x = 0 Then
90:                     x = Len(sendQueue) + 1
100:                End If
200:                If DebugLog Then
210:                    hsWritelogEx("xapmcsTemp0x Debug", "Delay=" & CStr(RelayCommandDelay) & " [Sent to Temp05:     " & (Replace(Left(sendQueue, x - 1), vbCrLf, "<crlf>")) & " ]")
220:                End If
                    ' An item is the text before the first Chr(0), so a queue of A, Chr(0), B
                    ' sends A and leaves B. A Chr(1) in the item asks for RelayCommandDelay before
                    ' the next item, and a Chr(2) asks for 1500 ms. The marker is removed before
                    ' sending, and the Chr(1) test takes precedence if both are present.
                    tempstr = Left(sendQueue, x - 1)
                    If InStr(tempstr, Chr(1)) > 0 Then
                        interval = RelayCommandDelay
                        tempstr = Replace(tempstr, Chr(1), "")
                    ElseIf InStr(tempstr, Chr(2)) > 0 Then
                        tempstr = Replace(tempstr, Chr(2), "")
                        interval = 1500
                    Else
                        interval = 0
                    End If
                    If interval > 0 Then
                        gPreviousCommandCompleted = False
                    Else
                        gPreviousCommandCompleted = True
                    End If
                    ' Items starting with RLY or LED set gTemp05AckNeeded so that
                    ' SendTimer_Elapsed can resend them. gLastTemp05Command is cut at the first
                    ' Chr(0) from position 8 on, which skips the separator right after the
                    ' three-letter command. Example: a queue of RLY, Chr(0), abc, Chr(0), INP
                    ' keeps RLY, Chr(0), abc, Chr(0). With no such separator, the previous value
                    ' stays.
                    s = Left$(tempstr, 3)
                    If s = "RLY" Then
                        gTemp05AckNeeded = True
                        i = InStr(8, sendQueue, Chr(0))
                        If i > 0 Then gLastTemp05Command = Left(sendQueue, i)
                    ElseIf s = "LED" Then
                        gTemp05AckNeeded = True
                        i = InStr(8, sendQueue, Chr(0))
                        If i > 0 Then gLastTemp05Command = Left(sendQueue, i)
                    End If
                    If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Temp05WaitMilliseconds=" & Temp05WaitMilliseconds.ToString & ".RelayDelay=" & RelayCommandDelay.ToString & ", Delay=" & CStr(interval) & " [Sent to Temp05:     " & (Replace(Left(sendQueue, x - 1), vbCrLf, "<crlf>")) & " ], AckNeeded=" & gTemp05AckNeeded & ", s3=" & s & ",LastCommand=" & Replace(gLastTemp05Command, Chr(0), "|"))

230:                SendToTemp0x(tempstr)

240:                If Len(sendQueue) > x Then
250:                    sendQueue = Mid(sendQueue, x + 1)
260:                Else
270:                    sendQueue = ""
280:                End If
290:                With Timer2
300:                    If Temp05WaitMilliseconds < 6000 Then
310:                        If interval > 0 Then ' an interval of greater than 0 means delay before sending next command
320:                            .Interval = interval
330:                            .Enabled = True
340:                        Else
350:                            DoSendQueue()
360:                        End If
370:                    Else
380:                        .Enabled = True
390:                    End If
400:                End With
410:                System.Windows.Forms.Application.DoEvents()

                    ' When an item has no delay and the wait is under 6000, the recursive call
                    ' above sends the next item before this line is reached, so a queue of N such
                    ' items nests N calls.
                    If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "DoSendQueueExit Timer2=" & Timer2.Interval.ToString & ", Enabled=" & Timer2.Enabled.ToString)

420:            End If
430:        End If

        Catch ex As Exception
450:        hsWritelogEx("xapmcsTemp0x", "DoSendQueue: ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each sent item is also added to gEchoText through EchoMessage, alongside the received text
    ''' OnComm adds.
    ''' </summary>
    Private Sub SendToTemp0x(ByRef s As String)
        oRS232.RS232SendData(s)
        EchoMessage(s)

    End Sub

    'Echo a string as hex values of its individual characters
    Public Sub EchoHex(ByRef sData As String)
        ' Each character's Asc code is passed through ToHex, and the results are joined with
        ' single spaces; Mid$ from 2 drops the leading space. Empty input echoes an empty message,
        ' which EchoMessage then wraps.
        Dim strTemp As String, i As Short

10:     Try
20:         strTemp = ""
30:         For i = 1 To Len(sData)
40:             strTemp = strTemp & " " & ToHex(Asc(Mid$(sData, i, 1)))
50:         Next i
60:         EchoMessage(Mid$(strTemp, 2))

        Catch ex As Exception
80:         hsWritelogEx("xapmcsTemp0x", "EchoHex ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the Devices_ sections of xapmcsTemp0x.ini from SensorDictionary. Each section is
    ''' cleared first, so a key no longer in the dictionary loses all its settings. Only index 0 of
    ''' each per-channel property is written. ReversePolarity is written for function types 10, 11
    ''' and 12, and Output only for 10 and 12.
    ''' </summary>
    Public Sub SaveSensors()
        Dim i As Short
        Dim entry As KeyValuePair(Of String, Sensor)
        Dim oSensor As Sensor
        Dim strVal1 As String
10:     Try
20:         hs.ClearIniSection("Devices_Cal", "xapmcsTemp0x.ini")
30:         hs.ClearIniSection("Devices_Index", "xapmcsTemp0x.ini")
40:         hs.ClearIniSection("Devices_Name", "xapmcsTemp0x.ini")
50:         hs.ClearIniSection("Devices_Ignore", "xapmcsTemp0x.ini")
60:         hs.ClearIniSection("Devices_Output", "xapmcsTemp0x.ini")
61:         hs.ClearIniSection("Devices_Value", "xapmcsTemp0x.ini")
70:         hs.ClearIniSection("Devices_LastChange", "xapmcsTemp0x.ini")
80:         hs.ClearIniSection("Devices_ReversePolarity", "xapmcsTemp0x.ini")
90:         If SensorDictionary.Count > 0 Then
                For Each entry In SensorDictionary
                    With entry
120:                    oSensor = .Value
130:                    strVal1 = .Key
170:                    i = 0
190:                    hs.SaveINISetting("Devices_Cal", strVal1, CStr(oSensor.Calibration(i)), "xapmcsTemp0x.ini")
200:                    hs.SaveINISetting("Devices_Index", strVal1, CStr(oSensor.UIDindex), "xapmcsTemp0x.ini")
210:                    hs.SaveINISetting("Devices_Name", strVal1, oSensor(i), "xapmcsTemp0x.ini")
220:                    hs.SaveINISetting("Devices_Ignore", strVal1, CStr(oSensor.Ignore(i)), "xapmcsTemp0x.ini")
240:                    hs.SaveINISetting("Devices_Value", strVal1, CStr(oSensor.Value(i)), "xapmcsTemp0x.ini")

                        If .Value.FunctionType(i) = 10 OrElse .Value.FunctionType(i) = 12 Then
230:                        hs.SaveINISetting("Devices_ReversePolarity", strVal1, BoolTo01(oSensor.ReversePolarity(i)), "xapmcsTemp0x.ini")
241:                        hs.SaveINISetting("Devices_Output", strVal1, CStr(oSensor.OutputIndex), "xapmcsTemp0x.ini")
                        ElseIf .Value.FunctionType(i) = 11 Then
231:                        hs.SaveINISetting("Devices_ReversePolarity", strVal1, BoolTo01(oSensor.ReversePolarity(i)), "xapmcsTemp0x.ini")
                        End If

250:                    hs.SaveINISetting("Devices_LastChange", strVal1, CStr(oSensor.LastChange(i)), "xapmcsTemp0x.ini")
260:                    oSensor = Nothing
                    End With
                Next
280:        End If

        Catch ex As Exception
300:        hsWritelogEx("xapmcsTemp0x", "SaveSensors", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gives 1 for True and 0 for False, the form written to Devices_ReversePolarity.
    ''' </summary>
    Private Function BoolTo01(ByRef b As Boolean) As String

        If b Then
            Return "1"
        Else
            Return "0"
        End If


    End Function

    ''' <summary>
    ''' Copies Temp05CommPort into gCurrentIP on each Timer1 tick. Every InitCommPort call in this
    ''' module reads gCurrentIP, so a changed port setting is used from the next tick on.
    ''' </summary>
    Public Sub CheckIP()
        Try
            gCurrentIP = Temp05CommPort
        Catch ex As Exception
301:        hsWritelogEx("xapmcsTemp0x", "CheckIP", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Messages of 9 characters or fewer are wrapped, so INP becomes [Sent to Temp0x INP ]; longer
    ''' ones are used as given. A date-time stamp and CRLFs on both sides are added, and gEchoText,
    ''' which also holds the received text from OnComm, keeps only its last 25000 characters.
    ''' </summary>
    Public Sub EchoMessage(ByRef sMessage As String)
        Dim strMessage As String
10:     Try
20:         If Len(sMessage) > 9 Then
30:             strMessage = sMessage
40:         Else
50:             strMessage = "[Sent to Temp0x " & sMessage & " ]"
60:         End If

70:         strMessage = VB6.Format(Now, "yyyy-mm-dd hh:mm:ss") & " | " & strMessage

90:         gEchoText = Right(gEchoText & vbCrLf & strMessage & vbCrLf, 25000)

        Catch ex As Exception
140:        hsWritelogEx("xapmcsTemp0x", "EchoMessage ", ex.Message)
        End Try

    End Sub
End Module
