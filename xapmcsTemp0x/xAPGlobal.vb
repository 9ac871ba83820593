''' <summary>
''' Publishes sensor readings as xAP BSC messages, carries out BSC commands, and provides helpers
''' for hex conversion, display text and HTML. FormatAnalog and FormatDiscrete look up one sensor
''' channel in SensorDictionary, stamp its LastChange and build a body with IncludeContent. They
''' then send an xAPBSC.event whose source is xapmcsTemp0x_ plus name, serial, type name and
''' optional reference. BSCQuery and BSCCmd parse targets the same way: the fields after the colon
''' are matched against each channel's name, serial, type name and reference, with '*' matching
''' anything. BSCTimer counts down gSendBSCinfo ticks and then runs BSCQuery over every channel.
''' Message UIDs come from uID, which joins part of gXapUID with a four-digit hex index from
''' ToLongHex.
''' </summary>
Module xAPGlobal
    ''' <summary>
    ''' A one-character string holding a double quote.
    ''' </summary>
    Public Const q As String = """"
	Public gXAPEcho As Boolean

	''' <summary>
	''' Only the folders above the last path element are made; the piece after the final backslash
	''' is taken as a file name and skipped.
	''' </summary>
	Public Sub CreateFolders(ByRef s As String)
		'Take a path name and check for the existance of each level of the path, creating each directory if needed
		Dim sfolder As String = ""
		Dim iStart As Short
		Try
			Dim s1() As String
			Dim i, il As Short

			iStart = 20
			' For a drive path such as C:\a\b\log.txt the root is the text up to and including the
			' colon, so sfolder starts as C:.
			i = InStr(s, ":")
			' With no colon the path must be a UNC name. The root becomes \\server\share, ending
			' just before the backslash that follows the share name. A path lacking any of those
			' backslashes makes the routine return without creating anything.
			If i = 0 Then
				iStart = 40
				i = InStr(s, "\\")
				If i = 0 Then Exit Sub
				iStart = 80
				i = InStr(i + 2, s, "\")
				If i = 0 Then Exit Sub
				iStart = 120
				i = InStr(i + 1, s, "\")
				If i = 0 Then Exit Sub
				iStart = 160
				i = i - 1
				iStart = 170
			End If
			iStart = 190
			sfolder = Left(s, i)
			iStart = 200
			' The remainder starts with a backslash, so the split gives an empty first entry and
			' the file name as the last one. The loop from 1 to UBound-1 walks only the folders
			' between: for C:\a\b\log.txt the pieces are '', a, b, log.txt and it creates C:\a,
			' then C:\a\b.
			s1 = Split(Mid(s, i + 1), "\")
			iStart = 220
			For il = 1 To UBound(s1) - 1
				iStart = 230
				sfolder = sfolder & "\" & s1(il)
				iStart = 240
				' Levels that already exist are passed over, so repeating the call for the same
				' path creates nothing new.
				If Not System.IO.Directory.Exists(sfolder) Then
					iStart = 250
					System.IO.Directory.CreateDirectory(sfolder)
					iStart = 260
				End If
				iStart = 270
			Next il
		Catch ex As Exception
			iStart = 280
			' Failures are logged with the folder reached so far and are not rethrown to the
			' caller.
			hsWritelogEx("xapmcsTemp0x", " CreateFolders " & sfolder, ex.Message)
		End Try
	End Sub

    ''' <summary>
    ''' Publishes one analog channel of the sensor stored under sSensorKey. A key missing from
    ''' SensorDictionary makes the lookup throw, and the only result is a log line.
    ''' </summary>
    Public Sub FormatAnalog(ByRef sSensorKey As String, ByRef iChannel As Short, ByRef iIndex As Short, Optional ByRef sChannel As String = "")
		Dim sReading As String = ""
		Dim sHex As String = ""
		Dim sSensorSerial As String = ""
		Try
			Dim oSensor As Sensor = SensorDictionary(sSensorKey)
			sSensorSerial = oSensor.SerialNumber


			' The UID index is the sensor's UIDindex plus the channel, not iIndex. iIndex only
			' takes part in this test, and when it and the channel sum below 1 the fixed index
			' FFFE is used instead. With UIDindex 10 and channel 1 the index is 000B.
			If (iIndex + iChannel) < 1 Then
				sHex = "FFFE"
			Else
				sHex = ToLongHex(oSensor.UIDindex + iChannel)
			End If
			oSensor.LastChange(iChannel) = Now
			sReading = oSensor.Value(iChannel)

			Dim sRef As String = ""
			' Keys longer than 17 characters carry their own reference after character 17, which
			' wins over sChannel. Either way the reference becomes a dot-prefixed suffix on the
			' source address, so a key ending in A past that point gives .A.
			If sSensorKey.Length > 17 Then
				sRef = "." & sSensorKey.Substring(17)
			ElseIf Not IsNothing(sChannel) Then
				If sChannel <> "" Then
					sRef = "." & sChannel
				End If
			End If

            Dim sReadingFormatted As String = MakeNumber(sReading)
			Dim sPort As String = oSensor.port
            If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "Format Analog " & sSensorSerial & "=" & sReadingFormatted & ", port=" & sPort & ", accept=" & (oSensor.Ignore(iChannel) = 0S) & ", Channel=" & iChannel & ", Type=" & oSensor.FunctionType(iChannel), "")

            ' Nothing is sent when the sensor has an empty port or the channel's Ignore flag is
            ' non-zero.
            If sPort <> "" Then
                Dim s As String = "input.state"
                If oSensor.Ignore(iChannel) = 0S Then
                    Dim sAction As String
                    ' Type 37 takes its address name from the type of channel 0 rather than its
                    ' own.
                    If oSensor.FunctionType(iChannel) = 37 Then
                        sAction = DeviceTypeName(oSensor.FunctionType(0S))
                    ElseIf oSensor.FunctionType(iChannel) > (-1S) Then
                        sAction = DeviceTypeName(oSensor.FunctionType(iChannel))
                        ' Channels above 4 get a cumulative name, with 'Cum ' prefixed and '
                        ' Today' removed. This happens when the reference channel has type 29, 4,
                        ' 31 or 38; the reference is channel 0 for channel 5 and channel 2 for
                        ' channels 6 and up.
                        If iChannel > 4 Then
                            If iChannel = 5 Then
                                If oSensor.FunctionType(0S) = 29 Or oSensor.FunctionType(0S) = 4 Or oSensor.FunctionType(0S) = 31 Or oSensor.FunctionType(0S) = 38 Then
                                    sAction = "Cum " & Replace(sAction, " Today", "")
                                End If
                            Else
                                If oSensor.FunctionType(2S) = 29 Or oSensor.FunctionType(2S) = 4 Or oSensor.FunctionType(2S) = 31 Or oSensor.FunctionType(2S) = 38 Then
                                    sAction = "Cum " & Replace(sAction, " Today", "")
                                End If
                            End If
                        End If
                    Else
                        ' A negative type ends the call here, before anything is sent.
                        Exit Sub
                    End If
					' Spaces are stripped from the type name so the address segment contains none;
					' the body is built by IncludeContent with bQuery False.
					hs.SendXap("", "xAPBSC.event", s, IncludeContent(oSensor, iChannel, False), "xapmcsTemp0x_" & oSensor(iChannel) & "." & oSensor.SerialNumber & "." & Replace(sAction, " ", "") & sRef, uID(sHex))
                End If
            End If
            oSensor = Nothing
		Catch e As Exception
			hsWritelogEx("xapmcsTemp0x", "FormatAnalog " & sSensorSerial & " Channel=" & iChannel & "=" & sReading, e.Message)
		End Try
    End Sub


	''' <summary>
	''' Converts 0 to 254 into two upper-case hex digits; anything outside that range, 255 included,
	''' gives FE. For 171, Int(171/16) is 10 and 171 Mod 16 is 11, giving AB.
	''' </summary>
	Public Function ToHex(ByRef iDec As Short) As String
		Try
			If iDec > 254 Or iDec < 0 Then
                ToHex = "FE"
			Else
				Dim sChars() As String = New String() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}
                ToHex = (sChars(Int(iDec / 16)) + sChars(iDec Mod 16))
			End If
		Catch e As Exception
			hsWritelogEx("xapmcsTemp0x", "ToHex " & CStr(iDec), e.Message)
            ToHex = ""
		End Try
    End Function

    ''' <summary>
    ''' Publishes one discrete channel. When the message is sent, it also stores the raw reading
    ''' under the sensor key in the Devices_Value section of xapmcsTemp0x.ini.
    ''' </summary>
    Public Sub FormatDiscrete(ByRef sSensorKey As String, ByRef iChannel As Short, ByRef iIndex As Short, Optional ByRef sChannel As String = "")
		Dim sReading As String = ""
		Dim sHex As String = ""
		Dim iType As Short
		Try
            Dim oSensor As Sensor = SensorDictionary(sSensorKey)

			' Same UID rule as FormatAnalog: the index is UIDindex plus channel unless iIndex plus
			' channel is below 1.
			If (iIndex + iChannel) < 1 Then
				sHex = "FFFE"
			Else
				sHex = ToLongHex(oSensor.UIDindex + iChannel)
			End If
			oSensor.LastChange(iChannel) = Now
			iType = oSensor.FunctionType(iChannel)
			' A channel with a negative type is handled as type 11, which sets the type name used
			' in the address.
			If iType < 0 Then
				iType = 11
			End If
			sReading = oSensor.Value(iChannel)
			' A discrete's State follows its value, so a switch that reads 1 is published as ON.
			oSensor.isOn(iChannel) = (sReading = "1")
			Dim sRef As String = ""
			If sSensorKey.Length > 17 Then
				sRef = "." & sSensorKey.Substring(17)
			ElseIf Not IsNothing(sChannel) Then
				If sChannel <> "" Then
					sRef = "." & sChannel
				End If
			End If

			Dim s As String
			' Types 12 and 13 publish as output.state and all others as input.state; BSCQuery also
			' counts type 28 as an output.
			If iType = 12 Or iType = 13 Then
				s = "output.state"
			Else
				s = "input.state"
			End If

			Dim sPort As String = oSensor.port
			' The send and the ini write share this condition, so a reading that is skipped for an
			' empty port or an Ignore flag is not saved either.
			If sPort <> "" And oSensor.Ignore(iChannel) = 0S Then
                hs.SendXap("", "xAPBSC.event", s, IncludeContent(oSensor, iChannel, False), "xapmcsTemp0x_" & oSensor(iChannel) & "." & oSensor.SerialNumber & "." & Replace(DeviceTypeName(iType), " ", "") & sRef, uID(sHex))
                hs.SaveINISetting("Devices_Value", sSensorKey, sReading, "xapmcsTemp0x.ini")
                hs.FlushIniCache()
            End If
            oSensor = Nothing
		Catch e As Exception
            hsWritelogEx("xapmcsTemp0x", "FormatDiscrete: ", e.Message)
        End Try
	End Sub


	''' <summary>
	''' Logs sText against a sensor ID, adding item 0 of the sensor entry as its name when the ID is
	''' known. An unknown ID gives an empty pair of brackets, as in Sensor X () text.
	''' </summary>
	Public Sub FormatError(ByRef SensorID As String, ByRef sText As String)
		Dim sName As String
		Try
			If (SensorDictionary.ContainsKey(SensorID)) Then
                sName = SensorDictionary(SensorID)(0)
			Else
				sName = ""
			End If
            hsWritelogEx("xapmcsTemp0x", "Sensor " & SensorID & " (" & sName & ") " & sText, "")
        Catch e As Exception
			hsWritelogEx("xapmcsTemp0x", "FormatError: ", e.Message)
		End Try
	End Sub

    ''' <summary>
    ''' Returns True whenever UBound succeeds, including for a zero-length array whose UBound is -1.
    ''' Only an exception, as raised for Nothing, gives False.
    ''' </summary>
    Public Function IsBounded(ByRef arrTemp As Object) As Boolean
		'Takes an array and returns a value indicating if it has at least one row
		'by trying to use that number
		Try
			IsBounded = IsNumeric(UBound(arrTemp))
		Catch
			IsBounded = False
		End Try

	End Function

	''' <summary>
	''' Records the function type of one channel, creating the sensor entry the first time sID
	''' appears. sChannel and sType must be numeric text; otherwise CShort throws, and with no
	''' handler here the exception reaches the caller.
	''' </summary>
	Public Sub UpdateConfiguration(ByRef sID As String, ByRef sChannel As String, ByRef sType As String)
		If Not SensorDictionary.ContainsKey(sID) Then
			Dim myDictEntry As New Sensor
			With myDictEntry
				.SerialNumber = sID
                .FunctionType(CShort(sChannel)) = CShort(sType)
			End With
			SensorDictionary.Add(sID, myDictEntry)
			myDictEntry = Nothing
        Else
            ' An existing entry keeps all its other fields; only this channel's type is
            ' overwritten.
            SensorDictionary(sID).FunctionType(CShort(sChannel)) = CShort(sType)
		End If
    End Sub

    ''' <summary>
    ''' Answers a BSC query by sending an xAPBSC.info for each of channels 0 and 1 of every sensor
    ''' that matches the target mask.
    ''' </summary>
    Public Sub BSCQuery(ByRef sTarget As String)
        'Synchronous BSCQuery
		Try
            Dim sQuery(3) As String
            ' Every field starts as '*', so fields the target leaves out match anything.
            Dim sMask() As String = Split("* * * *", " ")
            Dim c1 As Short = InStr(sTarget, ":")
            ' A target without a colon is ignored, and one with nothing after the colon matches
            ' every channel.
            If c1 > 0 Then
                Dim sSensor As String = Mid(sTarget, c1 + 1)
                If sSensor <> "" Then
                    Dim sMaskInput() As String = Split(sSensor, ".")
                    ' Fields past the fourth are dropped so the input never indexes beyond the
                    ' four-entry mask.
                    If UBound(sMaskInput) > UBound(sMask) Then ReDim Preserve sMaskInput(UBound(sMask))
                    Dim c2 As Short
                    For c2 = 0 To UBound(sMaskInput)
                        ' A '>' field stops filling, so it and the fields after it stay '*'. The
                        ' timer's target *.*.*:> therefore matches all channels.
                        If sMaskInput(c2) = ">" Then
                            Exit For
                        Else
                            sMask(c2) = LCase(sMaskInput(c2))
                        End If
                    Next
                End If
            Else
                Exit Sub
            End If

            For Each kvp As KeyValuePair(Of String, Sensor) In SensorDictionary
                Dim xSensor As Sensor = kvp.Value
                ' Matching is case-insensitive because both the query fields and the mask are
                ' lower-cased.
                sQuery(1) = LCase(xSensor.SerialNumber)
                For iSensorChannel As Short = 0 To 1S
                    If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "BSC Query " & kvp.Key & "(" & iSensorChannel & ") Type=" & xSensor.FunctionType(iSensorChannel) & ", Port=" & xSensor.port & ", SerialNum=" & xSensor.SerialNumber & ", name=" & xSensor(iSensorChannel), "")

                    Dim iType As Short = xSensor.FunctionType(iSensorChannel)
                    ' Channels with a negative type are skipped and produce no message.
                    If iType >= 0 Then
                        sQuery(0) = LCase("xapmcsTemp0x_" & xSensor(iSensorChannel))
                        sQuery(2) = LCase(DeviceTypeName(iType))
                        ' Field 3 is matched against the channel number here, while BSCCmd matches
                        ' it against the key suffix for long keys.
                        sQuery(3) = LCase(iSensorChannel)
                        Dim bMatch As Boolean = True
                        Dim i As Short
                        For i = 0 To 3
                            If sMask(i) <> "*" And sQuery(i) <> sMask(i) Then
                                bMatch = False
                                Exit For
                            End If
                        Next
                        If bMatch Then
                            ' Characters 15 and 16 of the serial, upper-cased, decide together
                            ' with the channel whether the address gets a reference.
                            Dim sFamily As String = UCase(Mid(sQuery(1), 15, 2))
                            Dim sRef As String
                            ' Channel 1 always gets a reference, and channel 0 gets one only when
                            ' those characters are 29, 1F or 12. The reference is the key text
                            ' after character 17 when the key is longer, otherwise the channel
                            ' number, as in .0.
                            If iSensorChannel <> 0 OrElse Not (sFamily <> "29" And sFamily <> "1F" And sFamily <> "12") Then
                                If kvp.Key.Length > 17 Then
                                    sRef = "." & kvp.Key.Substring(17)
                                Else
                                    sRef = "." & iSensorChannel
                                End If
                            Else
                                sRef = ""
                            End If

                            Dim s As String
                            ' Types 12, 28 and 13 are reported as output.state, the rest as
                            ' input.state.
                            If iType = 12 Or iType = 28 Or iType = 13 Then
                                s = "output.state"
                            Else
                                s = "input.state"
                            End If

                            Dim sPort As String = xSensor.port
                            If sPort <> "" And xSensor.Ignore(iSensorChannel) = 0S Then
                                ' The UID index is always UIDindex plus channel through ToLongHex,
                                ' so the FFFE index used by the Format routines never appears in
                                ' info replies.
                                hs.SendXap("", "xAPBSC.info", s, IncludeContent(kvp.Value, iSensorChannel, True), "xapmcsTemp0x_" & xSensor(iSensorChannel) & "." & xSensor.SerialNumber & "." & Replace(DeviceTypeName(iType), " ", "") & sRef, uID(ToLongHex(xSensor.UIDindex + iSensorChannel)))
                            End If
                        End If
                    End If
                Next iSensorChannel
                xSensor = Nothing
            Next kvp
        Catch ex As Exception
            hsWritelogEx("xapmcsTemp0x", "BSCQuery", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the BSC body as name and value pairs, with ChrW(1) between a name and its value and
    ''' vbNullChar between pairs. A typical result is State with OFF, then Text with the rounded
    ''' reading, and a DisplayText pair in between when gDisplayKey is set. If Text rounding meets a
    ''' non-numeric reading, CDbl throws and the function returns an empty string.
    ''' </summary>
    Public Function IncludeContent(ByRef oSensor As Sensor, ByRef iChannel As Short, Optional ByRef bQuery As Boolean = False) As String
        Try
            Dim xTalkString As New FastString
            Dim iType As Short
            Dim sOnOff As String

            ' State follows the channel's isOn flag, not the reading itself.
            If oSensor.isOn(iChannel) Then
                sOnOff = "ON"
            Else
                sOnOff = "OFF"
            End If

            With xTalkString
                .Add("State")
                .Add(ChrW(1))
                .Add(sOnOff)
                'state
                If gDisplayKey Then
                    If .Value <> "" Then .Add(vbNullChar)
                    .Add("DisplayText") : .Add(ChrW(1))
                    If IsNumeric(oSensor.Value(iChannel)) Then
                        ' A numeric type 1 value is shown as compass text from WindText, unless
                        ' the serial ends in 29.
                        If (oSensor.FunctionType(iChannel) = 1 And Not Microsoft.VisualBasic.Right(oSensor.SerialNumber, 2) = "29") Then
                            .Add(WindText(oSensor.Value(iChannel)))
                        Else
                            ' For other numeric values, gShowIcons chooses between the sensor's
                            ' Display text for the channel and the value rounded to
                            ' Significant_Digits for its type.
                            If gShowIcons Then
                                .Add(oSensor.Display(iChannel))
                            Else
                                .Add(Math.Round(CDbl(oSensor.Value(iChannel)), Significant_Digits(oSensor.FunctionType(iChannel))))
                            End If
                        End If
                    Else
                        .Add(oSensor.Value(iChannel))
                    End If
                End If
                'displaytext
                If .Value <> "" Then .Add(vbNullChar)
                ' Type 13 sends a Level pair such as 128/255 in place of Text.
                If oSensor.FunctionType(iChannel) = 13 Then
                    'level
                    .Add("Level") : .Add(ChrW(1))
                    .Add(oSensor.Value(iChannel)) : .Add("/255")
                Else
                    'text
                    .Add("Text") : .Add(ChrW(1))
                    iType = oSensor.FunctionType(iChannel)
                    ' Types 0 and up, other than 28, are rounded; for example 21.456 becomes 21.5
                    ' when Significant_Digits returns 1. Type 28 and negative types pass the
                    ' reading through as it is.
                    If iType >= 0 And iType <> 28 Then
                        .Add(Math.Round(CDbl(oSensor.Value(iChannel)), Significant_Digits(oSensor.FunctionType(iChannel))))
                    Else
                        .Add(oSensor.Value(iChannel))
                    End If
                End If
                IncludeContent = .Value
			End With
		Catch ex As Exception
			hsWritelogEx("xapmcsTemp0x", "IncludeContent", ex.Message)
            IncludeContent = ""
		End Try
	End Function
    ''' <summary>
    ''' Turns a bearing in degrees into a dirTable entry followed by the number in brackets. The
    ''' index is the bearing over 22.5, rounded, so 100 gives 4.44 and entry 4. Math.Round sends
    ''' halves to even, so 11.25 gives entry 0. Indexes outside dirTable give UNK, and non-numeric
    ''' input comes back unchanged.
    ''' </summary>
    Public Function WindText(ByRef sWindDirection As String) As String

		Dim i As Short
		Try
			If IsNumeric(sWindDirection) Then
				i = Math.Round(CSng(sWindDirection) / 22.5)
				If i < LBound(dirTable) Or i > UBound(dirTable) Then
					WindText = "UNK (" & sWindDirection & ")"
				Else
					WindText = dirTable(i) & " (" & sWindDirection & ")"
				End If
			Else
				WindText = sWindDirection
			End If
		Catch ex As Exception
			hsWritelogEx("xapmcsTemp0x", "WindText:", ex.Message)
            WindText = ""
		End Try
	End Function

    ''' <summary>
    ''' Carries out a BSC command by switching every matching output channel to sState. A channel
    ''' matches when its UIDindex equals the value parsed from sUID (any value when that is -1), its
    ''' type is 12 or 10, and the four mask fields fit as in BSCQuery.
    ''' </summary>
    Public Sub BSCCmd(ByRef sTarget As String, ByRef sUID As String, ByRef sState As String)
        Try
            Dim iUID As Int32
            Dim sQuery(3) As String
            If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "BSCCmd " & sTarget & ", UID=" & sUID & ", State=" & sState, "")
            Dim sMask() As String = Split("* * * *", " ")
            Dim c1 As Short = InStr(sTarget, ":")
            If c1 > 0 Then
                Dim sSensor As String = Mid(sTarget, c1 + 1)
                If sSensor <> "" Then
                    Dim sMaskInput() As String = Split(sSensor, ".")
                    If UBound(sMaskInput) > UBound(sMask) Then ReDim Preserve sMaskInput(UBound(sMask))
                    Dim c2 As Short
                    For c2 = 0 To UBound(sMaskInput)
                        If sMaskInput(c2) = ">" Then
                            Exit For
                        Else
                            sMask(c2) = LCase(sMaskInput(c2))
                        End If
                    Next
                End If
            Else
                Exit Sub
            End If

            If sUID <> "*" Then
                ' An empty UID or one longer than four characters makes FromHex return -1, which
                ' then acts like "*" and addresses every sensor.
                iUID = FromHex(sUID)
            Else
                iUID = -1
            End If

            For Each kvp As KeyValuePair(Of String, Sensor) In SensorDictionary
                Dim xSensor As Sensor = kvp.Value
                sQuery(1) = xSensor.SerialNumber.ToLower
                For i As Short = 0 To 1S
                    ' bAll is set per channel, so a mask mismatch on channel 0 does not rule out
                    ' channel 1.
                    Dim bAll As Boolean = True
                    ' A negative type on channel 0 ends the channel loop, so channel 1 of that
                    ' sensor is never tried.
                    If xSensor.FunctionType(i) < 0 Then
                        Exit For
                    ElseIf (xSensor.UIDindex = iUID OrElse iUID = -1) AndAlso (xSensor.FunctionType(i) = 12 OrElse xSensor.FunctionType(i) = 10) Then
                        sQuery(0) = ("xapmcsTemp0x_" & xSensor(i)).ToLower
                        sQuery(2) = DeviceTypeName(xSensor.FunctionType(i)).ToLower
                        Dim sKey As String = kvp.Key
                        If sKey.Length > 17 Then
                            ' Field 3 of the mask is matched against the key text after position
                            ' 17, or the channel number for short keys, as BSCQuery publishes them.
                            sQuery(3) = sKey.Substring(17)
                        Else
                            sQuery(3) = CStr(i)
                        End If
                        For k As Short = 0 To 3S
                            If sMask(k) <> "*" AndAlso sQuery(k) <> sMask(k) Then bAll = False : Exit For
                        Next
                        If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "BSCCmd Match=" & bAll.ToString & ", Query=" & Join(sMask, ".") & ", Mask=" & Join(sQuery, "."), "")

                        If bAll Then
                            If DebugLog Then hsWritelogEx("xapmcsTemp0x Debug", "BSCCmd Match OutputIndex=" & xSensor.OutputIndex.ToString & ", Type=" & xSensor.FunctionType(0).ToString, "")
                            ' Serials ending in 29 are driven through TemperatureSend: an LED
                            ' command when channel 0 has type 10, an RLY command otherwise. The
                            ' message is the output number as two hex digits from ToHex, then
                            ' ChrW(1), a null, a space, sState and a closing null. Output index 5
                            ' with ON gives RLY05, ChrW(1), null, ' ON', null.
                            If Microsoft.VisualBasic.Right(xSensor.SerialNumber, 2) = "29" Then
                                If xSensor.FunctionType(0) = 10 Then
                                    CommPort.TemperatureSend("LED" & ToHex(xSensor.OutputIndex) & ChrW(1) & vbNullChar & " " & sState & vbNullChar)
                                Else
                                    CommPort.TemperatureSend("RLY" & ToHex(xSensor.OutputIndex) & ChrW(1) & vbNullChar & " " & sState & vbNullChar)
                                End If

                            Else
                                ' All other serials are switched through Relay.
                                Relay(xSensor.SerialNumber, sState)
                            End If
                            ' With a specific UID, a match ends the channel loop for this sensor.
                            ' The sensor loop still runs on, so other sensors with the same
                            ' UIDindex are switched too.
                            If iUID <> -1 Then Exit For
                        End If
                    End If
                Next i
                xSensor = Nothing
            Next kvp
        Catch ex As Exception
            hsWritelogEx("xapmcsTemp0x", "BSCCmd " & sTarget, ex.Message)
        End Try
	End Sub

	''' <summary>
	''' Serials starting with RELAY05, in any case, send their last character followed by the state
	''' text to RelaySend, so a serial ending in 3 with ON sends 3ON. Other serials call SwitchOn
	''' when the state is ON in any case, and SwitchOff for every other state.
	''' </summary>
	Private Sub Relay(ByVal sid As String, ByVal sOnOff As String)
		If UCase(Left(sid, 7)) = "RELAY05" Then
			CommPort.RelaySend(Right(sid, 1) & sOnOff)
		Else
			If UCase(sOnOff) = "ON" Then
				CommPort.SwitchOn(sid)
			Else
				CommPort.SwitchOff(sid)
			End If
		End If
    End Sub

	''' <summary>
	''' Text not starting with ! is returned unchanged. Otherwise each pair of hex digits after the
	''' ! becomes one character, so !4142 gives AB. An odd last digit is read on its own through
	''' FromHex's padding.
	''' </summary>
	Private Function DeMux(ByRef sHex As String) As String
		'Convert incoming HEX as necessary to accomodate upper 128 ASCII characters
		'used in DisplayText
		If Left(sHex, 1) <> "!" Then
			DeMux = sHex
		Else
			Dim i As Short
			Dim s1 As String = ""
			For i = 2 To Len(sHex) Step 2
				s1 = s1 & Chr(FromHex(Mid(sHex, i, 2)))
			Next
            DeMux = s1
		End If
	End Function

    ''' <summary>
    ''' Left-pads the input to four digits, upper-cases them and folds them in base 16. Digits count
    ''' through Val, and letters count as their character code minus 65 plus 10. For 1F the digits
    ''' 0, 0, 1, F give 1*16+15 = 31. If an exception is raised, it is logged and the result is 0.
    ''' </summary>
    Public Function FromHex(ByRef sNumber As String) As Integer
        'This routine will return a decimal integer indicating the
        '  value of the incoming Hex number
        'Any invalid hex numbers will return a -1 value
        Try
            Dim c(3) As String
            Dim i As Short = Len(sNumber)
            If i < 1 Or i > 4 Then
                FromHex = -1
                Exit Function
            End If
            'Standardize to a 4 digit hex number
            If i = 1 Then
                c(0) = "0" : c(1) = "0" : c(2) = "0" : c(3) = UCase(sNumber)
            ElseIf i = 2 Then
                c(0) = "0" : c(1) = "0" : c(2) = UCase(Microsoft.VisualBasic.Left(sNumber, 1)) : c(3) = UCase(Microsoft.VisualBasic.Right(sNumber, 1))
            ElseIf i = 3 Then
                c(0) = "0" : c(1) = UCase(Microsoft.VisualBasic.Left(sNumber, 1)) : c(2) = UCase(Mid(sNumber, 2, 1)) : c(3) = UCase(Microsoft.VisualBasic.Right(sNumber, 1))
            Else
                c(0) = UCase(Microsoft.VisualBasic.Left(sNumber, 1)) : c(1) = UCase(Mid(sNumber, 2, 1)) : c(2) = UCase(Mid(sNumber, 3, 1)) : c(3) = UCase(Microsoft.VisualBasic.Right(sNumber, 1))
            End If
            Dim iNumber As Integer = 0
            For i = 0 To 3
                If IsNumeric(c(i)) Then
                    ' The accumulator is an Integer, so "FFFF" (65535) fits.
                    iNumber = (iNumber * 16) + CInt(Val(c(i)))
                Else
                    iNumber = (iNumber * 16) + Asc(c(i)) - 65 + 10
                End If
            Next
            FromHex = iNumber
        Catch ex As Exception
            hsWritelogEx("xapmcsTemp0x", "FromHex", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Renders a reading as a small HTML table holding an icon image whose alt text names the kind
    ''' of reading, followed by the value and its unit. sensorType selects the icon, the label, the
    ''' rounding through Significant_Digits and the unit, while the global Metric flags choose
    ''' metric or imperial unit text. Most cases format MakeNumber's result, but some use strValue
    ''' directly. A conversion failure is logged and the result is an empty string.
    ''' </summary>
    Public Function FormatHTML(ByRef sensorType As Short, ByRef strValue As String, Optional ByRef strIcon As String = "") As String
        Try
            Dim bTemp As Boolean
            Dim sKeyword As FastString
            Dim sKeywordtype As Short
            Dim sMetricValue As String = MakeNumber(strValue)
            sKeyword = New FastString
            sKeyword.Reset_Renamed()
            sKeyword.Add("<table><td><img alt='")
            Select Case sensorType
                Case 0, 27 'Temperature
                    bTemp = False
                    sKeyword.Add("Temperature'")
                    sKeyword.Add(" src='/images/")
                    ' A missing or empty strIcon picks a temperature image by value: below -59 is
                    ' cold, above 159 is hot, and anything else uses the integer part, so 72.6
                    ' gives temperatures/72. A given icon name is used as the whole path after
                    ' /images/.
                    If IsNothing(strIcon) Then
                        bTemp = True
                    ElseIf strIcon = "" Then
                        bTemp = True
                    End If
                    If bTemp Then
                        sKeyword.Add("temperatures/")
                        If CInt(Val(sMetricValue)) < -59 Then
                            sKeyword.Add("cold")
                        ElseIf CInt(Val(sMetricValue)) > 159 Then
                            sKeyword.Add("hot")
                        Else
                            sKeyword.Add(Int(CType(sMetricValue, Double)))
                        End If
                    Else
                        sKeyword.Add(strIcon)
                    End If
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add(Degree)
                    If MetricTemp Then
                        sKeyword.Add("C")
                    Else
                        sKeyword.Add("F")
                    End If
                Case 1 'Wind Direction
                    sKeyword.Add("Wind Dir'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/")
                    ' Rounded to the nearest sector as WindText does, so 40 degrees (1.78
                    ' sectors) gives sector 2, and 350 wraps round to N. Results below the table
                    ' are clamped to its first entry.
                    sKeywordtype = Math.Round(CSng(Val(strValue)) / 22.5) Mod (UBound(dirTable) + 1)
                    If sKeywordtype < 0 Then
                        sKeywordtype = 0
                    ElseIf sKeywordtype > UBound(dirTable) Then
                        sKeywordtype = UBound(dirTable)
                    End If
                    sKeyword.Add(dirTable(sKeywordtype))
                    sKeyword.Add(iconSize)
                    sKeyword.Add(dirTable(sKeywordtype))
                    sKeyword.Add(" (")
                    sKeyword.Add(strValue)           'Always show the compass direction
                    sKeyword.Add(Degree)
                    sKeyword.Add(")")
                Case 2, 3 'Wind Speed
                    sKeyword.Add("Wind Gust'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/WindSpeed")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                    If MetricWind Then
                        sKeyword.Add(" km/h")
                    Else
                        sKeyword.Add(" mph")
                    End If
                Case 6 'Humidity
                    sKeyword.Add("Humidity'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/humidity")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add("%")
                Case 8 'Barometer
                    sKeyword.Add("Barometer'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/")
                    ' The barometer icon follows the sign of the global barometerRate, not this
                    ' reading.
                    If 0 < barometerRate Then
                        sKeyword.Add("rising")
                    ElseIf 0 > barometerRate Then
                        sKeyword.Add("falling")
                    Else
                        sKeyword.Add("steady")
                    End If
                    sKeyword.Add(iconSize)
                    ' The reading is padded with zeros after its last decimalCharacter up to the
                    ' type's digit count. With '.' and 2 digits, 29.9 becomes 29.90 and 1013
                    ' becomes 1013.00.
                    sKeywordtype = InStrRev(sMetricValue, (decimalCharacter))
                    If sKeywordtype = 0 Then
                        sKeyword.Add(sMetricValue & decimalCharacter & Microsoft.VisualBasic.Left("0000", Significant_Digits(sensorType)))
                    Else
                        sKeyword.Add(Microsoft.VisualBasic.Left(sMetricValue, sKeywordtype) & Microsoft.VisualBasic.Left(Mid(sMetricValue, sKeywordtype + 1) & "0000", Significant_Digits(sensorType)))
                    End If
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                    If MetricBaro Then
                        sKeyword.Add(" mbar")
                    Else
                        sKeyword.Add(" inHg")
                    End If
                Case 35 'Light (Sunlight)
                    sKeyword.Add("Sunlight'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/sun")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                Case 4 'Rainfall
                    sKeyword.Add("Rainfall'")
                    sKeyword.Add(" src='/images/")
                    ' The rain icon is chosen whenever the text is anything other than exactly 0.
                    If sMetricValue <> "0" Then
                        sKeyword.Add("sensors/rain")
                    Else
                        sKeyword.Add("sensors/blank3")
                    End If
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                    If MetricRain Then
                        sKeyword.Add(" mm")
                    Else
                        sKeyword.Add(" in")
                    End If
                Case 5 'Rain Rate
                    sKeyword.Add("Rain Rate'")
                    sKeyword.Add(" src='/images/")
                    If sMetricValue <> "0" Then
                        sKeyword.Add("sensors/rain")
                    Else
                        sKeyword.Add("sensors/blank3")
                    End If
                    sKeyword.Add(iconSize)
                    If sMetricValue <> "0" Then
                        sKeyword.Add("Raining at ")
                    End If
                    ' CShort rounds, so a rate whose magnitude is below 0.5 is shown as given
                    ' rather than rounded to Significant_Digits.
                    If CShort(sMetricValue) <> 0 Then
                        sMetricValue = Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType))
                    End If
                    sKeyword.Add(sMetricValue)
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                    If MetricRain Then
                        sKeyword.Add(" mm/day")
                    Else
                        sKeyword.Add(" in/day")
                    End If
                Case 9 'Barometer Rate
                    sKeyword.Add("Baro Trend'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/")
                    If Int(CType(sMetricValue, Double)) > 0 Then
                        sKeyword.Add("rising")
                    ElseIf Int(CType(sMetricValue, Double)) < 0 Then
                        sKeyword.Add("falling")
                    Else
                        sKeyword.Add("steady")
                    End If
                    sKeyword.Add(iconSize)
                    If CShort(sMetricValue) <> 0 Then
                        sMetricValue = Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType))
                    End If
                    sKeyword.Add(sMetricValue)
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                    If MetricBaro Then
                        sKeyword.Add(" mbar/Hr")
                    Else
                        sKeyword.Add(" inHg/Hr")
                    End If
                Case 7 'Power
                Case 38 'Lightning
                    sKeyword.Add("Lightning'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/Lightning")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(strValue, Double), Significant_Digits(sensorType)))
                Case 13 'Index
                    sKeyword.Add("Index'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/Index")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(strValue, Double), Significant_Digits(sensorType)))
                Case 14 'Visibility (Distance)
                    sKeyword.Add("Visibility'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/Distance")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(strValue, Double), Significant_Digits(sensorType)))
                Case 20 'Voltage 
                    sKeyword.Add("Voltage'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/voltage")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(strValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add(" v")
                Case 23 'Moisture (humidity)
                    sKeyword.Add("Moisture'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/humidity")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                Case 24 'Minutes
                    sKeyword.Add("Minutes'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("clockW")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(strValue, Double), Significant_Digits(sensorType)))
                Case 25 'Status (Icon Text)
                    sKeyword.Add("Status'")
                    sKeyword.Add(" src='/images/")
                    ' bTemp is only set in the temperature case, so here it is False and the image
                    ' is always sensors/ followed by strIcon.
                    If Not bTemp Then
                        sKeyword.Add("sensors/")
                        sKeyword.Add(strIcon)
                    Else
                        sKeyword.Add("sensors/blank3")
                    End If
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(strValue, Double), Significant_Digits(sensorType)))
                Case 26 'Rainfall2
                    sKeyword.Add("Rainfall'")
                    sKeyword.Add(" src='/images/")
                    If sMetricValue <> "0" Then
                        sKeyword.Add("sensors/rain")
                    Else
                        sKeyword.Add("sensors/blank3")
                    End If
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                    If MetricRain Then
                        sKeyword.Add(" mm")
                    Else
                        sKeyword.Add(" in")
                    End If
                Case 28 'Text
                    sKeyword.Add("Text'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/blank3")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(strValue)
                Case 29 'Water Flow
                    sKeyword.Add("Water Flow'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/Water")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    If MetricRain Then
                        sKeyword.Add(" liter")
                    Else
                        sKeyword.Add(" gal")
                    End If
                Case 30 'Water Flow Rate
                    sKeyword.Add("Water Flow Rate'")
                    If sMetricValue <> "0" Then
                        sKeyword.Add(" src='/images/")
                        sKeyword.Add("sensors/on")
                    Else
                        sKeyword.Add(" src='/images/")
                        sKeyword.Add("sensors/blank3")
                    End If
                    sKeyword.Add(iconSize)
                    If sMetricValue <> "0" Then
                        sKeyword.Add("Running at ")
                    End If
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                    If MetricRain Then
                        sKeyword.Add(" liter/hr")
                    Else
                        sKeyword.Add(" gal/hr")
                    End If
                Case 31 'Wattage
                    sKeyword.Add("Wattage'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/Lightning")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add(" watt")
                Case 32 'Wattage Rate
                    sKeyword.Add("Wattage Rate'")
                    If sMetricValue <> "0" Then
                        sKeyword.Add(" src='/images/")
                        sKeyword.Add("sensors/on")
                    Else
                        sKeyword.Add(" src='/images/")
                        sKeyword.Add("sensors/blank3")
                    End If
                    sKeyword.Add(iconSize)
                    If sMetricValue <> "0" Then
                        sKeyword.Add("Use at ")
                    End If
                    sKeyword.Add(Math.Round(CType(sMetricValue, Double), Significant_Digits(sensorType)))
                    sKeyword.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
                    sKeyword.Add(" watt/hr")
                Case 11, 12 'Discrete
                    sKeyword.Add("Discrete'")
                    sKeyword.Add(" src='/images/")
                    ' A discrete reading shows ON only when the text is exactly 1; anything else
                    ' shows OFF.
                    If sMetricValue = "1" Then
                        sKeyword.Add("sensors/On")
                        sKeyword.Add(iconSize)
                        sKeyword.Add("ON")
                    Else
                        sKeyword.Add("sensors/Off")
                        sKeyword.Add(iconSize)
                        sKeyword.Add("OFF")
                    End If

                Case Else
                    sKeyword.Add("Other'")
                    sKeyword.Add(" src='/images/")
                    sKeyword.Add("sensors/blank3")
                    sKeyword.Add(iconSize)
                    sKeyword.Add(strValue)
            End Select
            sKeyword.Add("</td></table>")
            FormatHTML = sKeyword.Value
            sKeyword = Nothing
        Catch ex As Exception
            hsWritelogEx("xapmcsTemp0x", "FormatHTML: ", ex.Message)
            FormatHTML = ""
        End Try
    End Function


    ''' <summary>
    ''' Joins the first seven characters of gXapUID, a colon and the hex index, so index 000B yields
    ''' that prefix followed by :000B.
    ''' </summary>
    Public Function uID(ByRef sHex As String) As String
        Return Microsoft.VisualBasic.Left(gXapUID, 7) + ":" + sHex
    End Function

    ''' <summary>
    ''' Pads Hex(iIndex) with zeros and keeps the last four digits, so 300 gives 012C and a value
    ''' above FFFF keeps only its low four digits.
    ''' </summary>
    Public Function ToLongHex(ByRef iIndex As Integer) As String
        Return Microsoft.VisualBasic.Right("0000" & Hex(iIndex), 4)
    End Function

    Public gThisComputer As String

    Public gArrIniKey() As String
    Public gArrIniSection() As String
    Public gArrIniDefault
    Public gXapUID As String
    Public gHomeseerPath As String

    ''' <summary>
    ''' Rebroadcast timer; on each tick its Elapsed handler below decides whether a full BSCQuery is
    ''' due.
    ''' </summary>
    Public WithEvents BSCTimer As System.Timers.Timer

    ''' <summary>
    ''' A gSendBSCinfo of zero or less turns rebroadcasting off. Otherwise gSendBSCinfoCount counts
    ''' ticks down, and on reaching zero it is reset and BSCQuery runs, so a value of 3 sends info
    ''' on every third tick.
    ''' </summary>
    Private Sub BSCTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles BSCTimer.Elapsed
        Try
            If gSendBSCinfo <= 0 Then Exit Sub
            gSendBSCinfoCount -= 1I
            If gSendBSCinfoCount <= 0I Then

                gSendBSCinfoCount = gSendBSCinfo

                Dim sTarget As String = "*.*.*:>"

                BSCQuery(sTarget)

            End If
        Catch ex As Exception
            hsWritelogEx("xapmcsTemp0x", "BSCTimer", ex.Message)
        End Try
    End Sub
End Module
