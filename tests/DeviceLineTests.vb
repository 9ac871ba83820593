Imports xapmcsTemp0x

''' <summary>
''' Tests in one xUnit collection share this fixture and run one at a time, so each test puts back
''' any Common setting it changes.
''' </summary>
<Collection("Program")>
Public Class DeviceLineTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    ''' <summary>
    ''' Gives Nothing for a key the program has not made yet, so a WaitFor condition polled before
    ''' the first reading is false instead of throwing.
    ''' </summary>
    Private Function Value(ByVal sKey As String, Optional ByVal iChannel As Short = 0) As String
        If Not Common.SensorDictionary.ContainsKey(sKey) Then Return Nothing
        Return Common.SensorDictionary(sKey).Value(iChannel)
    End Function

    ''' <summary>
    ''' Reads the value again after waiting, so a wait that times out still reaches Assert.Equal and
    ''' shows the value actually held.
    ''' </summary>
    Private Function Settle(ByVal sKey As String, ByVal sExpected As String, Optional ByVal iChannel As Short = 0) As String
        WaitFor(Function() Value(sKey, iChannel) = sExpected)
        Return Value(sKey, iChannel)
    End Function

    <Fact>
    Public Sub TemperatureIsCalibratedPublishedAndDrivesItsSwitchWithHysteresis()
        ' The setpoint 70 of the companion switch turns on above 77 and off again at or below 63.
        P.Device.Send("Temp #01 [000000000000A110] = 72.5F")
        ' Expected temperatures are the reading plus 1.5: 72.5 gives 74 here and 68.5 gives 70
        ' below.
        Assert.Equal("74", Settle("000000000000A110", "74"))
        Assert.True(WaitFor(Function() P.Hub.Messages("000000000000A110.Temperature").Any(Function(s) s.Contains("class=xAPBSC.event") And s.Contains("Text=74"))))
        ' The first message on this source must carry a uid of FF.0007: and four upper-case hex
        ' digits, ended by a line feed.
        Assert.Matches("uid=FF\.0007:[0-9A-F]{4}\n", P.Hub.Messages("000000000000A110.Temperature")(0))
        ' 74 is under the on point of 77, so the switch is still off; 80 lifts it over.
        Assert.Equal("0", Value("000000000000A110I"))
        P.Device.Send("Temp #01 [000000000000A110] = 80.0F")
        Assert.Equal("1", Settle("000000000000A110I", "1"))
        Assert.True(WaitFor(Function() P.Hub.Messages("000000000000A110.DiscreteInput").Any(Function(s) s.Contains("State=ON"))))
        P.Device.Send("Temp #01 [000000000000A110] = 68.5F")
        Assert.Equal("70", Settle("000000000000A110", "70"))
        ' 70 lies between 63 and 77, so the switch keeps its on state; only 60, under 63, turns it
        ' off.
        Assert.Equal("1", Value("000000000000A110I"))
        P.Device.Send("Temp #01 [000000000000A110] = 60.0F")
        Assert.Equal("0", Settle("000000000000A110I", "0"))
        Common.MetricTemp = True
        Try
            P.Device.Send("Temp #01 [000000000000A110] = 72.5F")
            ' In Celsius 72.5F is 22.5, and the 1.5 calibration added after conversion gives 24.
            Assert.Equal("24", Settle("000000000000A110", "24"))
        Finally
            Common.MetricTemp = False
        End Try
    End Sub

    <Fact>
    Public Sub WeatherRecordsUpdateTheirSensors()
        ' Each reading lands under the serial plus its own suffix letter; the voltage line's
        ' second value goes to channel 1 of the same key.
        P.Device.Send("Humidity #01 [000000000000B126] = 45.2%", "Wind Dirn #01 [000000000000C120] = NE", _
                      "Wind Speed #01 [000000000000D11D] = 10 MPH Gust = 15", "Voltage #01 [000000000000A226] = 4.98V 2.10V", _
                      "Switch #01 [000000000000A312] = on")
        Assert.Equal("45.2", Settle("000000000000B126H", "45.2"))
        Assert.Equal("45", Settle("000000000000C120D", "45"))
        Assert.Equal("10", Settle("000000000000D11DS", "10"))
        Assert.Equal("15", Settle("000000000000D11DG", "15"))
        Assert.Equal("4.98", Settle("000000000000A226V", "4.98"))
        Assert.Equal("2.10", Settle("000000000000A226V", "2.10", 1).Trim)
        Assert.Equal("1", Settle("000000000000A312I", "1"))
        ' NNE is 22 degrees, and its icon is still NNE's.
        P.Device.Send("Wind Dirn #01 [000000000000C120] = NNE")
        Assert.Equal("22", Settle("000000000000C120D", "22"))
        Assert.Contains("sensors/NNE.gif", Common.SensorDictionary("000000000000C120D").Display(0))
        ' Every reading type publishes to its own hub source, named serial dot type, and each
        ' needs at least one message.
        For Each sSource As String In {"000000000000B126.Humidity", "000000000000C120.WindDirection", "000000000000D11D.WindSpeed", "000000000000D11D.WindGust", "000000000000A226.Voltage", "000000000000A312.DiscreteInput"}
            Assert.True(WaitFor(Function() P.Hub.Messages(sSource).Count > 0), sSource)
        Next
        ' Units and limits: mph to m/s, and a humidity below the minimum.
        Common.MetricWind = True
        Common.MinimumHumidity = 10
        Try
            P.Device.Send("Wind Speed #01 [000000000000D11D] = 20 MPH Gust = 30", "Humidity #01 [000000000000B126] = 5%")
            ' With MetricWind, 20 mph is 8.94 m/s and 30 mph is 13.41 m/s, shown as 9 and 13.
            Assert.Equal("9", Settle("000000000000D11DS", "9"))
            Assert.Equal("13", Settle("000000000000D11DG", "13"))
            Assert.Equal("15", Settle("000000000000B126H", "15"))
            Common.LimitHumidity = True
            P.Device.Send("Humidity #01 [000000000000B126] = 6%")
            Assert.Equal("100", Settle("000000000000B126H", "100"))
        Finally
            Common.MetricWind = False
            Common.MinimumHumidity = 0
            Common.LimitHumidity = False
        End Try
    End Sub

    <Fact>
    Public Sub RainCountsTodaysTotalAndBarometerItsTrend()
        P.Device.Send("Rain #01 [000000000000E11D] = 1.25in")
        ' The first reading shows 1.25; the second shows 0.05, the 1.30 read minus the 1.25 before
        ' it.
        Assert.Equal("1.25", Settle("000000000000E11DR", "1.25"))
        P.Device.Send("Rain #01 [000000000000E11D] = 1.30in")
        Assert.Equal("0.05", Settle("000000000000E11DR", "0.05"))
        Assert.True(WaitFor(Function() P.Hub.Messages("000000000000E11D.RainToday").Count > 0))
        Assert.True(WaitFor(Function() P.Hub.Messages("000000000000E11D.RainRate").Count > 0))
        ' A counter on the lightning input counts gallons, with its rate in slot 1.
        P.Device.Send("Lightning #01 [000000000000G11D] = 1000")
        ' The pause puts more than a second between the two counter readings, 100 apart, before
        ' channel 1 must show a positive rate.
        Threading.Thread.Sleep(1100)
        P.Device.Send("Lightning #01 [000000000000G11D] = 1100")
        Assert.True(WaitFor(Function() Val(Value("000000000000G11D" & Common.gSensorTypeSuffix(29), 1)) > 0))
        Common.SlowWeight = 9
        Common.FastWeight = 1
        Common.SlowBaroAccumulation = 30
        Common.FastBaroAccumulation = 30
        P.Device.Send("Barometer #01 [000000000000F126] = 30.10inHg")
        Assert.Equal("30.1", Settle("000000000000F126B", "30.1"))
        Assert.Equal("2.4", Settle("000000000000F126T", "2.4"))
        Assert.True(WaitFor(Function() P.Hub.Messages("000000000000F126.BarometerRate").Count > 0))
    End Sub

    <Fact>
    Public Sub Version4LinesUpdateSensorsAndRelays()
        ' False selects the version-4 line format for the records below, each followed by a >
        ' line.
        Common.Temp05Version5 = False
        Try
            P.Device.Send("Sensor 01 [0000000000000B10] = 71.3F", ">", "Relay = on,off", ">")
            Assert.Equal("71.3", Settle("0000000000000B10", "71.3"))
            ' Relay states map left to right onto keys numbered from 0, so on,off gives 1 for
            ' relay 0 and 0 for relay 1.
            Assert.Equal("1", Settle("Relay05_00000000O", "1"))
            Assert.Equal("0", Value("Relay05_00000001O"))
            Assert.True(WaitFor(Function() P.Hub.Messages("0000000000000B10.Temperature").Count > 0))
            ' Sensor 1 begins a data set, and the second set asks for a report. Calibration 1.5 is
            ' added in the units read; the humidity line carries no serial.
            Common.iReceivedDataSet = 1
            Dim iInfo As Integer = P.Hub.Messages("xAPBSC.info").Count
            P.Device.Send("Sensor #01 [000000000000A110] = 66.5F", ">", "Humidity #01 = 45%", ">")
            Assert.Equal("68", Settle("000000000000A110", "68"))
            Assert.True(WaitFor(Function() P.Hub.Messages("xAPBSC.info").Count > iInfo))
            Assert.Equal("45", Settle("Humidity05_00001H", "45"))
            ' A master-list record (direction, speed, gust, rain) carries no serial either; no rain
            ' leaves the rain history that all rain sensors share alone.
            P.Device.Send("===== NNE, 5mph, 12mph, 0.00in", ">")
            Assert.Equal("22", Settle("Master05_0000001D", "22"))
            Assert.Equal("5", Settle("Master05_0000001S", "5"))
        Finally
            ' The empty line and the cleared CommBuffer leave no half-read version-4 input behind
            ' once the version-5 format is restored.
            P.Device.Send("")
            Common.Temp05Version5 = True
            Common.CommBuffer = ""
        End Try
    End Sub

    <Fact>
    Public Sub DisLinesRegisterSensorsAndModuleOutputs()
        ' Clearing what the device has received lets the INP check at the end see only commands
        ' these lines caused.
        P.Device.Clear()
        P.Device.Send("01 000000000000D229 DS2408 OK O", "02 000000000000D329 DS2408 OK L", "03 000000000000D429 DS2408 OK I", _
                      "04 000000000000D526 DS2438 OK H", "05 000000000000D612 DS2405 OK")
        Assert.True(WaitFor(Function() Common.SensorDictionary.ContainsKey("000000000000D612I")))
        Dim oRelay0 As Sensor = Common.SensorDictionary("000000000000D229O0")
        Assert.Equal(12S, oRelay0.FunctionType(0))
        Assert.Equal(oRelay0.OutputIndex + 3S, Common.SensorDictionary("000000000000D229O3").OutputIndex)
        Assert.Equal(10S, Common.SensorDictionary("000000000000D329E7").FunctionType(0))
        Assert.Equal(11S, Common.SensorDictionary("000000000000D429I3").FunctionType(0))
        Assert.Equal(6S, Common.SensorDictionary("000000000000D526H").FunctionType(0))
        Assert.True(Common.SensorDictionary.ContainsKey("000000000000D526"))
        ' An input module asks for its inputs.
        Assert.True(WaitFor(Function() P.Device.Received.Contains("INP")))
    End Sub

    <Fact>
    Public Sub RelayOutputsFollowTheModulesReport()
        P.Device.Send("Relay #01 [000000000000A429] = off,on,off,on")
        ' States map left to right onto outputs 0 to 3, so off,on,off,on gives 0, 1, 0, 1 for O0
        ' to O3.
        Assert.Equal("1", Settle("000000000000A429O1", "1"))
        Assert.Equal("0", Value("000000000000A429O0"))
        Assert.True(Common.SensorDictionary("000000000000A429O3").isOn(0))
        Assert.True(WaitFor(Function() P.Hub.Messages("000000000000A429.Relay.1").Any(Function(s) s.Contains("output.state"))))
    End Sub

    <Fact>
    Public Sub QueueSendsInOrderWithItsDelaysAndResendsAnUnansweredRelayCommand()
        Dim oTimes As New List(Of KeyValuePair(Of String, Date))
        ' Waits until a part shows in what the device received and returns when it was seen, so
        ' the gap between parts can be measured.
        Dim fArrival As Func(Of String, Date) = Function(sPart)
                                                     WaitFor(Function() P.Device.Received.Contains(sPart))
                                                     Return Now
                                                 End Function
        P.Device.Clear()
        ' Each Chr(0) ends a part; the asserts require AAA and BBB to arrive as one run, CCC 1.3
        ' to 4 seconds later, and no control character to reach the device.
        CommPort.TemperatureSend("AAA" & Chr(0) & "BBB" & Chr(2) & Chr(0) & "CCC" & Chr(0))
        Dim dB As Date = fArrival("AAABBB")
        Dim dC As Date = fArrival("CCC")
        Assert.Equal("AAABBBCCC", P.Device.Received)
        Assert.InRange((dC - dB).TotalMilliseconds, 1300, 4000)
        ' A relay command sent while the device is busy with a scan, and not answered, goes again once.
        P.Device.Send("Reading Sensors...")
        ' The pause comes after the scan line, so the relay command below is queued while the
        ' device is taken as busy.
        Threading.Thread.Sleep(2500)
        P.Device.Clear()
        CommPort.TemperatureSend("RLY03" & Chr(1) & Chr(0) & " ON" & Chr(0))
        fArrival("RLY03")
        ' This line carries no relay report, so the command stays unanswered and must go out once
        ' more.
        P.Device.Send("Temp #01 [00000000000XA110] = 61.0F")
        Assert.True(WaitFor(Function() P.Device.Received = "RLY03 ONRLY03 ON", 15), P.Device.Received)
        ' The relay report answers the command and clears gTemp05AckNeeded; the 3 s pause then
        ' shows that no third copy is sent.
        P.Device.Send("Relay #01 [000000000000A429] = on,off,on,off")
        Assert.True(WaitFor(Function() Not Common.gTemp05AckNeeded))
        Threading.Thread.Sleep(3000)
        Assert.Equal("RLY03 ONRLY03 ON", P.Device.Received)
    End Sub

    <Fact>
    Public Sub QuietLineGetsTheWatchdogThenIsReopenedAndSilentSensorsGoOff()
        P.Device.Send("Reading Sensors...", "Temp #01 [00000000000XA110] = 62.0F", "Reading Sensors...", "Reading Sensors...")
        ' Not seen in the last scan: dropped at this one, and published as off.
        Assert.True(WaitFor(Function() Not Common.SensorDictionary("00000000000XA110").isOn(0)))
        ' The last message on the sensor's source must carry State=OFF, so the drop is published
        ' as well as recorded.
        Assert.True(WaitFor(Function() P.Hub.Messages("00000000000XA110.Temperature").Last.Contains("State=OFF")))
        P.Device.Clear()
        ' A 200 ms Timer1 interval makes the watchdog string go out quickly; both settings are
        ' restored so later tests see no stray W.
        Common.WDTString = "W"
        CommPort.Timer1.Interval = 200
        Try
            Assert.True(WaitFor(Function() P.Device.Received.Contains("W")), P.Device.Received)
        Finally
            CommPort.Timer1.Interval = 60000
            Common.WDTString = ""
        End Try
        ' The current connection is kept so that a reopen shows up as a different client object.
        Dim oOldClient As Net.Sockets.TcpClient = P.Device.Client
        P.Device.Send("Temp #01 [00000000000XA110] = 62.5F")
        Assert.True(WaitFor(Function() Common.SensorDictionary("00000000000XA110").Present))
        ' Moving the last-data time ten minutes back and shortening the monitor interval makes the
        ' monitor find the line quiet and reopen it.
        Common.dTimeLastDataReceived = Now.AddMinutes(-10)
        CommPort.ConnectionMonitorTimer.Interval = 300
        Try
            Assert.True(WaitFor(Function() P.Device.Client IsNot oOldClient AndAlso Common.Temp05CommPortOpened))
            Assert.False(Common.SensorDictionary("00000000000XA110").Present)
        Finally
            CommPort.ConnectionMonitorTimer.Interval = 60000
        End Try
    End Sub
End Class
