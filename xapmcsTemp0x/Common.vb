''' <summary>
''' The program's shared state: the application wrapper, the settings of the Temp0x section of
''' xapmcsTemp0x.ini, the sensors, the sensor-type tables and the state of the device line.
''' </summary>
Module Common
    ''' <summary>
    ''' The log helpers below skip writing while hs is Nothing, but SetIniValue, ReadSetting and
    ''' InitIniSection call it directly, so hs must be assigned before InitIO runs.
    ''' </summary>
    Public hs As xapHTTPTray.Application
    Public PLUGIN_XAP_SOURCE As String
    Public gShutdown As Boolean
    Public gHS As Object
    Public gInitialStateLoaded As Boolean

    ' A sensor's key is its 16-character serial, its type's suffix (none for temperature), then an
    ' output index where the device has several outputs.
    Public SensorDictionary As New Dictionary(Of String, Sensor)

    ''' <summary>
    ''' Indexed by type number, 0 to 38, in step with gSensorTypeSuffix. A type's name with its
    ''' spaces removed becomes the last dotted part of an event source, and Significant_Digits and
    ''' FormatHTML select on the same numbers.
    ''' </summary>
    Public DeviceTypeName() As String = Split("Temperature|Wind Direction|Wind Speed|Wind Gust|Rain Today|Rain Rate|Humidity|Power|" & _
        "Barometer|Barometer Rate|LED|Discrete Input|Relay|Index|Visibility|Other|Other|Other|Other|Other|Voltage|Other|Other|" & _
        "Moisture|Minutes|Status|Rainfall2|Temperature2|Text|Water Flow Today|Water Flow Rate|Wattage Today|Wattage Rate|Other|Other|" & _
        "Sunlight|Other|Other|Lightning Today", "|")
    ' A rate shares its total's suffix, since both channels of one sensor stand under one key.
    Public gSensorTypeSuffix() As String = Split("|D|S|G|R|R|H|P|B|T|E|I|O|X|Y|?|?|?|?|?|V|?|?|M|N|U|F|C|Z|W|W|A|A|?|?|K|?|?|L", "|")
    ''' <summary>
    ''' There are 16 sectors, clockwise from north, each 22.5 degrees wide; a bearing maps to index
    ''' bearing/22.5 rounded, so 90 gives 4, "E".
    ''' </summary>
    Public dirTable() As String = {"N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE", "S", "SSW", "SW", "WSW", "W", "WNW", "NW", "NNW"}
    ''' <summary>
    ''' Closes the img tag that FormatHTML opens, then adds a non-breaking space before the value
    ''' text.
    ''' </summary>
    Public Const iconSize As String = ".gif' height='16' width='16'>&nbsp;"
    Public Const Degree As String = "&deg;"

    ' Settings
    Public Temp05CommPort As String = ""
    ''' <summary>
    ''' InitIniKeys also sets T05WDTInterval to this value plus one, so a sample interval of 5 gives
    ''' 6.
    ''' </summary>
    Public T05SampleInterval As Integer
    Public WDTString As String = ""
    Public Temp05Version5 As Boolean = True
    Public VersionAfter416AndUsingV1 As Boolean
    Public RelayCommandDelay As Integer
    Public MetricTemp As Boolean
    Public MetricBaro As Boolean
    Public MetricRain As Boolean
    Public MetricWind As Boolean
    ''' <summary>
    ''' MakeNumber keeps this character as well as ".", so with "," configured "1,5mm" becomes
    ''' "1,5".
    ''' </summary>
    Public decimalCharacter As String = "."
    Public gShowIcons As Boolean
    Public gShowRejected As Boolean
    ''' <summary>
    ''' Significant_Digits treats a negative setting as 0, which keeps Math.Round from being given
    ''' negative digits.
    ''' </summary>
    Public SignificantDigits As Integer = 1
    Public DebugLog As Boolean
    Public MinimumHumidity As Integer
    Public LimitHumidity As Boolean
    Public SlowWeight As Single
    Public FastWeight As Single
    Public gDisplayKey As Boolean
    Public gHTTPPort As String = PLUGIN_HTTP_PORT
    Public gHSHeader As Boolean
    Public gFooterTitle As Boolean
    Public gExcludeBanner As Boolean
    Public ShowRawData As Boolean
    ''' <summary>
    ''' Counted in BSCTimer ticks of 60 seconds, so 5 sends a full BSC report every five minutes.
    ''' </summary>
    Public gSendBSCinfo As Integer

    ' The device line
    Public sendQueue As String = ""
    Public CommBuffer As String = ""
    Public gEchoText As String = ""
    Public iReceivedDataSet As Integer
    ''' <summary>
    ''' Timer2 reads this interval when InitIO creates it, so a change made after InitIO does not
    ''' reach that timer.
    ''' </summary>
    Public Temp05WaitMilliseconds As Integer = 1000
    Public Temp05CommPortOpened As Boolean
    Public sTemp05CommPort As String = ""
    Public gCurrentIP As String = ""
    Public gTemp05AckNeeded As Boolean
    Public gLastTemp05Command As String = ""
    Public gPreviousCommandCompleted As Boolean = True
    Public gDiscreteRequestSent As Boolean
    Public dTimeLastDataReceived As Date = Now
    Public gLastTemp05StartTime As Date
    Public gLastTemp05ReceiveTime As Date
    ''' <summary>
    ''' InitIniKeys replaces this default with the sample interval plus one.
    ''' </summary>
    Public T05WDTInterval As Integer = 1
    Public T05WDTCount As Integer
    Public WDTStringIndex As Integer = 1
    Public BusyServicingInterrupt As Boolean
    Public IgnoreData As Boolean
    Public Temp08 As Boolean
    Public g1WIORelayModules As Integer
    Public g1WIOLEDModules As Integer
    Public g1WIOInputModules As Integer
    ''' <summary>
    ''' FormatHTML checks only the sign: above zero shows the rising icon, below zero falling, and
    ''' zero steady.
    ''' </summary>
    Public barometerRate As Single
    Public SlowBaroAccumulation As Single
    Public FastBaroAccumulation As Single
    Public LightningDay As Integer
    Public LightningCount As Single
    Public SetStep As Short
    Public GetRelayStatus As Boolean
    Public FiveMinuteCounter As Integer
    ''' <summary>
    ''' Starts at zero, so the first tick after gSendBSCinfo becomes positive drops it to -1 and
    ''' sends a report at once.
    ''' </summary>
    Public gSendBSCinfoCount As Integer

    ''' <summary>
    ''' Trim drops the joining space when sError is empty, so ("x", "InitIO") logs just "InitIO".
    ''' </summary>
    Public Sub hsWritelogEx(ByVal sName As String, ByVal sText As String, Optional ByVal sError As String = "")
        If Not hs Is Nothing Then hs.Writelog(sName, Trim(sText & " " & sError))
    End Sub

    Public Sub hsWritelogFileEx(ByVal sName As String, ByVal sText As String, ByVal sError As String)
        If Not hs Is Nothing Then hs.WritelogFile(sName, Trim(sText & " " & sError))
    End Sub

    ''' <summary>
    ''' Each call writes one key to the general section and flushes at once, so a following
    ''' GetIniSetting sees the new value.
    ''' </summary>
    Public Sub SetIniValue(ByVal sKey As String, ByVal sValue As String)
        hs.SaveINISetting(GENERAL_GROUP, sKey, sValue, XAP_INI_FILE)
        hs.FlushIniCache()
    End Sub

    ''' <summary>
    ''' Creates the line and its timers, reads the settings and the saved sensors, and opens the
    ''' configured port; ErrorRet is 0 when it opened.
    ''' </summary>
    Public Sub InitIO(ByRef ErrorRet As Integer)
        ' Starts as failure, so an exception or a port that does not open leaves 1 for the caller.
        ErrorRet = 1
        Try
            oRS232 = New xapHTTPTray.RS232
            Timer2 = New Timers.Timer(Temp05WaitMilliseconds)
            SendTimer = New Timers.Timer(1000)
            CommAndTimer_Load()
            ' Must come before the Devices sections, because InitIniSection copies sTemp05CommPort
            ' into each sensor's port, and a sensor with an empty port publishes no events.
            InitIniKeys()
            ' Any of these sections can create a sensor, so a key found only in, say, the value
            ' section still gets a sensor with its serial and type.
            For Each sGroup As String In New String() {DEVICES_NAME_GROUP, DEVICES_CAL_GROUP, DEVICES_INDEX_GROUP, DEVICES_OUTPUT_GROUP, _
                    DEVICES_IGNORE_GROUP, DEVICES_REVERSE_GROUP, DEVICES_VALUE_GROUP, DEVICES_LASTCHANGE_GROUP}
                InitIniSection(sGroup, DEVICES_INI_FILE)
            Next
            gInitialStateLoaded = True
            ' Ticks every 60 seconds; BSCTimer_Tick counts these ticks down against gSendBSCinfo.
            BSCTimer = New Timers.Timer(60000)
            BSCTimer.Enabled = True
            gCurrentIP = Temp05CommPort
            ' With no port configured, nothing is opened and ErrorRet stays 1.
            If Temp05CommPort <> "" Then Temp05CommPortOpened = InitCommPort(gCurrentIP)
            If Temp05CommPortOpened Then ErrorRet = 0
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "InitIO", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the status page's settings, and the others of the Temp0x section, into the globals.
    ''' </summary>
    Public Sub InitIniKeys()
        ' The keys pair with gArrIniDefault by position, 26 of each, so adding a key means adding
        ' its default at the same place.
        gArrIniKey = Split("temp05commport t05sampleinterval wdtstring Temp05Version5 VersionAfter416AndUsingV1 userrelay05 RelayCommandDelay " & _
            "metricintemp metrictemp metricbaro metricrain metricwind decimalcharacter ShowIcons StyleSheet Background ShowRejected " & _
            "SignificantDigits DebugLog minimumhumidity limithumidity slowweight fastweight displaykey uid httpport", " ")
        ' A default of " " is trimmed to empty before ReadSetting uses it.
        gArrIniDefault = Split("|1| |1|0| | | | | | | |.|1|StyleNoBody.css|Black|1|1|0| | | | | |FF.0007|8015", "|")
        ReDim gArrIniSection(UBound(gArrIniKey))
        Dim sValue As String
        For i As Integer = 0 To UBound(gArrIniKey)
            gArrIniSection(i) = GENERAL_GROUP
            sValue = ReadSetting(gArrIniKey(i), Trim(gArrIniDefault(i)))
            ' LCase lets mixed-case keys such as "Temp05Version5" match the lowercase Case labels.
            Select Case LCase(gArrIniKey(i))
                Case "temp05commport" : Temp05CommPort = sValue : sTemp05CommPort = sValue
                ' Val returns 0 for text that is not numeric, which gives a watchdog interval of
                ' 1.
                Case "t05sampleinterval" : T05SampleInterval = Val(sValue) : T05WDTInterval = T05SampleInterval + 1
                Case "wdtstring" : WDTString = sValue
                Case "temp05version5" : Temp05Version5 = ToBoolean(sValue)
                Case "versionafter416andusingv1" : VersionAfter416AndUsingV1 = ToBoolean(sValue)
                Case "relaycommanddelay" : RelayCommandDelay = Val(sValue)
                Case "metrictemp" : MetricTemp = ToBoolean(sValue)
                Case "metricbaro" : MetricBaro = ToBoolean(sValue)
                Case "metricrain" : MetricRain = ToBoolean(sValue)
                Case "metricwind" : MetricWind = ToBoolean(sValue)
                Case "decimalcharacter" : decimalCharacter = sValue
                Case "showicons" : gShowIcons = ToBoolean(sValue)
                Case "stylesheet" : gStyleSheet = sValue
                Case "background" : gBackground = sValue
                Case "showrejected" : gShowRejected = ToBoolean(sValue)
                Case "significantdigits" : SignificantDigits = Val(sValue)
                Case "debuglog" : DebugLog = ToBoolean(sValue)
                Case "minimumhumidity" : MinimumHumidity = Val(sValue)
                Case "limithumidity" : LimitHumidity = ToBoolean(sValue)
                Case "slowweight" : SlowWeight = Val(sValue)
                Case "fastweight" : FastWeight = Val(sValue)
                Case "displaykey" : gDisplayKey = ToBoolean(sValue)
                Case "uid" : gXapUID = sValue
                Case "httpport" : gHTTPPort = sValue
            End Select
        Next
        ' These five settings are read outside the key arrays, each defaulting to "0".
        gHSHeader = ToBoolean(ReadSetting("HSHeader", "0"))
        gFooterTitle = ToBoolean(ReadSetting("FooterTitle", "0"))
        gExcludeBanner = ToBoolean(ReadSetting("ExcludeBanner", "0"))
        ShowRawData = ToBoolean(ReadSetting("ShowRawData", "0"))
        gSendBSCinfo = Val(ReadSetting("SendBSCinfo", "0"))
    End Sub

    ''' <summary>
    ''' Every double quote is removed, so a stored value "5" in quotes comes back as 5.
    ''' </summary>
    Private Function ReadSetting(ByVal sKey As String, ByVal sDefault As String) As String
        Return Replace(hs.GetIniSetting(GENERAL_GROUP, sKey, sDefault, XAP_INI_FILE), q, "")
    End Function

    ''' <summary>
    ''' Applies one Devices_ section that SaveSensors or the status page wrote to the sensors,
    ''' creating those not yet known.
    ''' </summary>
    Public Sub InitIniSection(ByVal sSection As String, ByVal sFile As String)
        ' The section comes back as key=value pairs separated by Chr(0), and an empty result means
        ' the section has no entries.
        Dim sAll As String = hs.GetINISection(sSection, sFile)
        If sAll = "" Then Exit Sub
        For Each sPair As String In Split(sAll, Chr(0))
            Dim i As Integer = InStr(sPair, "=")
            ' "=" must come after position 16, so only keys of at least 16 characters, the serial
            ' length, are used.
            If i > 16 Then
                Dim sKey As String = Left(sPair, i - 1)
                Dim sValue As String = Replace(Mid(sPair, i + 1), q, "")
                If Not SensorDictionary.ContainsKey(sKey) Then
                    Dim oNew As New Sensor
                    oNew.SerialNumber = Left(sKey, 16)
                    ' The 17th character is the type suffix. A 16-character key gives an empty
                    ' suffix and type 0, and a shared suffix takes its first type: "R" gives 4,
                    ' never 5.
                    oNew.FunctionType(0) = TypeLookup(Mid(sKey, 17, 1))
                    SensorDictionary.Add(sKey, oNew)
                End If
                With SensorDictionary(sKey)
                    ' Every sensor named in a section is tied to the currently configured port,
                    ' whatever port it had before.
                    .port = sTemp05CommPort
                    Select Case sSection
                        Case DEVICES_NAME_GROUP : .Name(0) = sValue
                        Case DEVICES_CAL_GROUP : .Calibration(0) = Val(sValue)
                        Case DEVICES_INDEX_GROUP : .UIDindex = Val(sValue)
                        Case DEVICES_OUTPUT_GROUP : .OutputIndex = Val(sValue)
                        ' One setting covers both channels.
                        Case DEVICES_IGNORE_GROUP : .Ignore(0) = Val(sValue) : .Ignore(1) = Val(sValue)
                        Case DEVICES_REVERSE_GROUP : .ReversePolarity(0) = ToBoolean(sValue)
                        Case DEVICES_VALUE_GROUP : .Value(0) = sValue
                        ' A value that is not a date leaves LastChange as it was.
                        Case DEVICES_LASTCHANGE_GROUP : If IsDate(sValue) Then .LastChange(0) = CDate(sValue)
                    End Select
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first match wins, so "W" gives 29, "A" gives 31 and "?" gives 15; an unknown suffix
    ''' gives 0, temperature.
    ''' </summary>
    Public Function TypeLookup(ByVal sSuffix As String) As Short
        For i As Short = 0 To UBound(gSensorTypeSuffix)
            If gSensorTypeSuffix(i) = sSuffix Then Return i
        Next
        Return 0
    End Function

    Public Function TypeLookup(ByVal iType As Short) As String
        ' A type outside the table gives "" instead of an index exception.
        If iType < 0 Or iType > UBound(gSensorTypeSuffix) Then Return ""
        Return gSensorTypeSuffix(iType)
    End Function

    ''' <summary>
    ''' Decimal places shown for a type: none for directions, discretes and levels, two for the
    ''' barometer, the SignificantDigits setting for the rest.
    ''' </summary>
    Public Function Significant_Digits(ByVal iType As Short) As Integer
        Select Case iType
            Case 1, 10, 11, 12, 13 : Return 0
            Case 8, 9 : Return 2
            ' Math.Max keeps a negative setting from reaching Math.Round as a digit count.
            Case Else : Return Math.Max(SignificantDigits, 0)
        End Select
    End Function

    ''' <summary>
    ''' The number of a reading without its unit letters: "72.5F" gives "72.5".
    ''' </summary>
    Public Function MakeNumber(ByVal sText As String) As String
        Dim oNumber As New Text.StringBuilder
        For Each c As Char In Trim(sText)
            ' Digits, minus signs and separators are kept wherever they appear, so "10-20" stays
            ' "10-20" and "" gives "".
            If Char.IsDigit(c) Or c = "-"c Or c = "."c Or c = decimalCharacter Then oNumber.Append(c)
        Next
        Return oNumber.ToString
    End Function

    ''' <summary>
    ''' Starts the program named by sFile with sParameters, as the Windows shell call did.
    ''' </summary>
    Public Function ShellExecute(ByVal hwnd As Integer, ByVal sOperation As String, ByVal sFile As String, ByVal sParameters As String, ByVal sDirectory As String, ByVal nShowCmd As Integer) As Integer
        Try
            ' Mono reads the parameters as a shell would, where "\" escapes the next character.
            If Environment.OSVersion.Platform = PlatformID.Unix Then sParameters = Replace(sParameters, "\", "\\")
            Dim oStart As New ProcessStartInfo(sFile, sParameters)
            ' With UseShellExecute off, sFile is started as a program rather than opened through
            ' file associations.
            oStart.UseShellExecute = False
            Process.Start(oStart)
            ' Returns 33 when the process starts and 0 when Process.Start throws.
            Return 33
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ShellExecute " & sFile, ex.Message)
            Return 0
        End Try
    End Function
End Module
