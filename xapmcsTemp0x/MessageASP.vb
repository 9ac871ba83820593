Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System.IO
Imports System.Net.Sockets
Module MessageASP
    Dim gLastReadTime As DateTime

    ''' <summary>
    ''' Entry point for the messages page. PMessagePage builds all of the HTML, and then the read
    ''' time is recorded. Any exception is logged under this procedure name and gives an empty page.
    ''' </summary>
    Function MessagePage(ByRef oRequest As xapHTTPTray.Request) As String
        Dim iStep As Integer

        Try

            iStep = 20
            iStep = 40
            MessagePage = PMessagePage(oRequest)
            iStep = 50
            gLastReadTime = Now()
            iStep = 60

        Catch excep As Exception
            iStep = 80
            Const cProc As String = "MessagePage"
            hsWritelogEx("xapmcsTemp0x", cProc, excep.Message)
            MessagePage = ""

        End Try
    End Function
    ''' <summary>
    ''' Builds the page in a fixed order: header, a one-cell table holding the filtered message log,
    ''' then footer. The title text is assembled in sTemp first because global flags decide whether
    ''' it goes into the header or the footer. Any exception is logged and "" is returned.
    ''' </summary>
    Function PMessagePage(ByRef oRequest As xapHTTPTray.Request) As String

        Dim sFooter As String
        Dim sFooterTitle As String

        Dim soRet As FastString
        Dim sTemp As FastString
        Dim sBanner As String
        Dim iStep As Integer

        Try
            soRet = New FastString
            sTemp = New FastString
            iStep = 250
            soRet.Add(vbCrLf)
            iStep = 21
            sFooter = ""
            iStep = 20
            soRet.Add("<html><head>")
            iStep = 90
            With sTemp
                iStep = 100
                .Add("1 Wire Messages&nbsp;&nbsp;<small><font size='1'></b>")
                'get the application version and revision
                iStep = 110
                .Add(" V")
                iStep = 120
                .Add(My.Application.Info.Version.Major.ToString)
                iStep = 130
                .Add(".")
                iStep = 140
                .Add(My.Application.Info.Version.Minor.ToString)
                iStep = 150
                .Add(".")
                iStep = 160
                .Add(My.Application.Info.Version.Revision.ToString)
                iStep = 170
                .Add(" Copyright 2005-2010 branelorSolutions")
                iStep = 180
                .Add("</font></small>")
                iStep = 190
                ' When gHSHeader is set, the title goes into the header from BuildHSHeader and
                ' sFooter stays empty, so the title appears only once.
                If gHSHeader = True Then
                    iStep = 200
                    soRet.Add(BuildHSHeader(oRequest, .Value))
                    iStep = 210
                Else
                    ' gFooterTitle moves the title out of the header and into the footer. Only one
                    ' of sFooterTitle and sFooter holds it.
                    If gFooterTitle Then
                        sFooterTitle = ""
                        sFooter = .Value
                    Else
                        sFooterTitle = .Value
                        sFooter = ""
                    End If
                    ' sBanner is passed as the tenth argument of hs.CustomHeader. It is "NO_LOGO"
                    ' when gExcludeBanner is set and empty otherwise.
                    If gExcludeBanner Then
                        sBanner = "NO_LOGO"
                    Else
                        sBanner = ""
                    End If
                    iStep = 220
                    soRet.Add(hs.CustomHeader(oRequest, sFooterTitle, "", gBackground, "x", gStyleSheet, LocalLinks(), "", "", sBanner, "", ""))
                    iStep = 230
                End If
                iStep = 240
            End With
            iStep = 121
            soRet.Add("<div><center><small>")
            iStep = 131
            soRet.Add("<Table width='780' border='5' frame='box'><tr>")
            iStep = 141
            ' When the log file is missing, MessageFile returns "", and an empty cell is still
            ' rendered.
            soRet.Add(hs.FormatCell(MessageFile(), "TABLEROWEVEN", "1", "Left"))
            iStep = 151
            soRet.Add("</table>")
            ' sFooter is "" unless gFooterTitle placed the title here.
            soRet.Add(hs.CustomFooter(sFooter))
            iStep = 161
            PMessagePage = soRet.Value
            iStep = 237

        Catch excep As Exception
            iStep = 191
            hsWritelogEx("xapmcsTemp0x", "MessageASP", excep.Message)
            PMessagePage = ""

        End Try
    End Function
    ''' <summary>
    ''' Reads the file whose path is hs.MessageFile and returns only its flagged lines, each
    ''' followed by &lt;br&gt;. A missing file gives "", and any read error is logged and also gives
    ''' "".
    ''' </summary>
    Private Function MessageFile() As String
        Const cProcName As String = "MessageFile"
        Dim iStep As Integer

        Dim sLine() As String
        Dim iStart As Integer
        Dim iEnd As Integer
        Dim sTemp As String
        Dim sFile As String
        Dim soOutput As FastString

        Try
            sFile = hs.MessageFile

            If File.Exists(sFile) = False Then
                MessageFile = ""
                Exit Function
            End If
            sTemp = New tsoNet(sFile).ReadAll
            ' The text is split only on CRLF, so a file with bare LF line endings comes back as a
            ' single element, and only its first four characters are tested.
            sLine = Split(sTemp, vbCrLf)
            iEnd = UBound(sLine)
            soOutput = New FastString
            For iStart = 0 To iEnd
                ' A line is kept when it starts with "true" in any case. Mid from position 6 drops
                ' those four characters plus one separator, and the Replace removes the plug-in
                ' name. For example "true,10:02 | xapmcsTemp0x | TMP" becomes "10:02 | | TMP".
                If LCase(Left(sLine(iStart), 4)) = "true" Then
                    soOutput.Add(Replace(Mid(sLine(iStart), 6), "| xapmcsTemp0x", "|"))
                    soOutput.Add("<br>")

                End If
            Next
            MessageFile = soOutput.Value

            soOutput = Nothing
        Catch excep As Exception
            iStep = 190
            hsWritelogEx("xapmcsTemp0x", cProcName, excep.Message)
            MessageFile = ""

        End Try
    End Function

    ''' <summary>
    ''' Works the same way as MessagePage but for the communications page built by CommASP. It also
    ''' updates gLastReadTime after the build.
    ''' </summary>
    Function CommPage(ByRef oRequest As xapHTTPTray.Request) As String
        Dim iStep As Integer

        Try

            iStep = 20
            iStep = 40
            CommPage = CommASP(oRequest)
            iStep = 50
            gLastReadTime = Now()
            iStep = 60

        Catch excep As Exception
            iStep = 80
            Const cProc As String = "MessagePage"
            hsWritelogEx("xapmcsTemp0x", cProc, excep.Message)
            CommPage = ""

        End Try
    End Function
    ''' <summary>
    ''' Builds the communications page. When the request was posted by the page's own Send Command
    ''' button, it first sends the typed command to the device. The send happens before rendering,
    ''' so the echo cell shows gEchoText as it stands right after the send.
    ''' </summary>
    Function CommASP(ByRef oRequest As xapHTTPTray.Request) As String

        Dim sFooter As String
        Dim sFooterTitle As String

        Dim soRet As FastString
        Dim sTemp As FastString
        Dim sBanner As String
        Dim iStep As Integer

        Try
            soRet = New FastString
            sTemp = New FastString
            iStep = 250
            soRet.Add(vbCrLf)

            ' "sendcmd" is the name of the submit button rendered below, so it is non-empty only
            ' on a post from that button. A plain request renders the page without sending
            ' anything.
            If Not oRequest.Form("sendcmd") = "" Then
                Dim sCommand As String
                Dim iLoc As Integer
                sCommand = oRequest.Form("Temp05cmd")
                If Not sCommand = "" Then
                    iLoc = InStr(sCommand, " ")
                    ' Inserts Chr(2) & Chr(0) in front of the first space. InStr is 1-based and
                    ' Substring is 0-based, so for "RLY 3" iLoc is 4 and the result is "RLY" &
                    ' Chr(2) & Chr(0) & " 3". A command with no space is sent unchanged.
                    If iLoc > 0 Then sCommand = sCommand.Substring(0, iLoc - 1) & Chr(2) & Chr(0) & sCommand.Substring(iLoc - 1)
                    SendToTemp05(sCommand)
                    iStep = 470
                End If
            End If
            sFooter = ""
            iStep = 20
            soRet.Add("<html><head>")
            iStep = 440
            ' The drop-down from ControlPulldown calls this script. It copies the first three
            ' characters of the chosen option into the text box with id temp05cmd, so "TMP: Return
            ' current sensor readings" becomes "TMP". The blank first option clears the box.
            soRet.Add("<SCRIPT LANGUAGE=""JavaScript"">")
            iStep = 450
            soRet.Add("function moveselection(sel) {")
            soRet.Add("var selection=sel.value.substring(0,3);")
            soRet.Add("document.getElementById('temp05cmd').value=selection;")
            iStep = 460
            soRet.Add("}</script>")
            iStep = 90
            With sTemp
                iStep = 100
                .Add("1 Wire Communications&nbsp;&nbsp;<small><font size='1'></b>")
                'get the application version and revision
                iStep = 110
                .Add(" V")
                iStep = 120
                .Add(My.Application.Info.Version.Major.ToString)
                iStep = 130
                .Add(".")
                iStep = 140
                .Add(My.Application.Info.Version.Minor.ToString)
                iStep = 150
                .Add(".")
                iStep = 160
                .Add(My.Application.Info.Version.Revision.ToString)
                iStep = 170
                .Add(" Copyright 2005-2010 branelorSolutions")
                iStep = 180
                .Add("</font></small>")
                iStep = 190
                If gHSHeader = True Then
                    iStep = 200
                    soRet.Add(BuildHSHeader(oRequest, .Value))
                    iStep = 210
                Else
                    If gFooterTitle Then
                        sFooterTitle = ""
                        sFooter = .Value
                    Else
                        sFooterTitle = .Value
                        sFooter = ""
                    End If
                    If gExcludeBanner Then
                        sBanner = "NO_LOGO"
                    Else
                        sBanner = ""
                    End If
                    iStep = 220
                    soRet.Add(hs.CustomHeader(oRequest, sFooterTitle, "", gBackground, "x", gStyleSheet, LocalLinks(), "", "", sBanner, "", ""))
                    iStep = 230
                End If
                iStep = 240
            End With

            iStep = 121
            soRet.Add("<div><center><small>")
            iStep = 232
            ' The form has no action, so it posts back to the same page. That brings the request
            ' into CommASP again with sendcmd filled in.
            soRet.Add("<form name='control' method='post'>")
            iStep = 131
            soRet.Add("<Table width='780' border='5' frame='box'><tr>")
            soRet.Add(hs.FormatCell("Available Commands&nbsp;" & ControlPulldown(), "TABLEROWEVEN", "1", "Center"))
            soRet.Add(hs.FormatCell("Command&nbsp;<input type='text' size='5' name='temp05cmd' id='temp05cmd'>", "TABLEROWEVEN", "1", "Center"))
            soRet.Add(hs.FormatCell("<input type='submit' value='Send Command' name='sendcmd'>", "TABLEROWEVEN", "1", "Center"))
            ' Shows gCurrentIP and the value of Temp05CommPortOpened as the connection state.
            soRet.Add(hs.FormatCell(gCurrentIP & "&nbsp;Connected=&nbsp;" & Temp05CommPortOpened, "TABLEROWEVEN", "1", "Center"))
            soRet.Add("</tr><tr>")
            iStep = 141
            soRet.Add(hs.FormatCell(CommWindow(), "TABLEROWEVEN", "4", "Left"))
            iStep = 151
            soRet.Add("</table>")
            soRet.Add("</form>")
            soRet.Add(hs.CustomFooter(sFooter))
            iStep = 161
            CommASP = soRet.Value
            iStep = 237
        Catch excep As Exception
            iStep = 191
            hsWritelogEx("xapmcsTemp0x", "CommASP", excep.Message)
            CommASP = ""

        End Try
    End Function

    ''' <summary>
    ''' Builds the select element that lists the device commands. When Temp05Version5 is True the
    ''' 19-entry list is used, otherwise the 15-entry list. The same flag picks the array inside the
    ''' loop, so the array read matches the one iLast came from. Each option carries the full
    ''' description as both value and text, and the client script keeps only the first three
    ''' characters. Errors are logged and return "".
    ''' </summary>
    Private Function ControlPulldown() As String
        Dim sControl As FastString
        Dim i As Short
        Dim iLast As Short
        Dim sTemp1 As String
        Dim sControlsTemp05V4() As String = {"DEB: Debug Mode (DEB or DEB <on|off>)", _
                                     "DEL: Delete sensor from EEPROM (DEL <sensorid>)", _
                                     "DIS: Display detected sensors", _
                                     "EEP: Edit EPROM (EEP <location><cr>)", _
                                     "ERA: Erase all sensors", _
                                     "HLP: Help", _
                                     "INI: Search for sensors", _
                                     "MEM: Edit RAM (MEM <location><cr>)", _
                                     "NOR: Calibrate North", _
                                     "OFA: Set Discrete Off (OFA <sensorid>", _
                                     "ONA: Set Discrete On (ONA <sensorid>", _
                                     "RLB: Actuate all relays (RLB <8 bits>)", _
                                     "RLY: Actuate single relay (RLY <relay#>)", _
                                     "RST: Reset Rain Gauge counter", _
                                     "SET: Set parameters", _
                                     "TMP: Return current sensor readings", _
                                     "TYP: Set DS2423/DS2438 usage (TYP <sensorid>)", _
                                     "VER: Display Temp05 firmware version", _
                                     "ZZZ: Soft reset the processor"}
        Dim sControlsTemp05() As String = {"DEL: Delete sensor from EEPROM (DEL <sensorid>)", _
                             "DIS: Display detected sensors", _
                             "EEP: Edit EPROM (EEP <location><cr>)", _
                             "ERA: Erase all sensors", _
                             "HLP: Help", _
                             "INI: Search for sensors", _
                             "MEM: Edit RAM (MEM <location><cr>)", _
                             "NOR: Calibrate North", _
                             "RLB: Actuate all relays (RLB <8 bits>)", _
                             "RLY: Actuate single relay (RLY <relay#>)", _
                             "RST: Reset Rain Gauge counter", _
                             "SET: Set parameters", _
                             "TMP: Return current sensor readings", _
                             "VER: Display Temp05 firmware version", _
                             "ZZZ: Soft reset the processor"}

        Const cProcName As String = "ControlPulldown"
        Dim iStep As Integer

        Try

            sControl = New FastString
            If Temp05Version5 = True Then
                iLast = UBound(sControlsTemp05V4)
            Else
                iLast = UBound(sControlsTemp05)
            End If

            iStep = 21
            sControl.Add("<select onchange='moveselection(this)' class='formdropdown' id='Temp05Selection' size='1'>")
            ' The leading empty option means that choosing any real command changes the selection
            ' and fires onchange.
            sControl.Add("<option selected=' '>")
            iStep = 50
            For i = 0 To iLast
                If Temp05Version5 = True Then
                    sTemp1 = sControlsTemp05V4(i)
                Else
                    iStep = 60
                    sTemp1 = sControlsTemp05(i)
                End If

                iStep = 100
                sControl.Add("<option value='")
                iStep = 120
                sControl.Add(sTemp1)
                iStep = 130
                sControl.Add("'>")
                iStep = 140
                sControl.Add(sTemp1)
                iStep = 150
                sControl.Add("</option>")
                iStep = 160
            Next i
            iStep = 170
            sControl.Add("</select>")
            iStep = 180
            ControlPulldown = sControl.Value
            iStep = 200
            sControl = Nothing

        Catch excep As Exception
            iStep = 220
            hsWritelogEx("xapmcsTemp0x", cProcName, excep.Message)
            ControlPulldown = ""

        End Try
    End Function
    ''' <summary>
    ''' Converts the accumulated echo text for the page. Only CRLF pairs become &lt;br&gt;; a lone
    ''' CR or LF is left as it is.
    ''' </summary>
    Private Function CommWindow() As String
        CommWindow = Replace(gEchoText, vbCrLf, "<br>")
    End Function
    ''' <summary>
    ''' Returns a page header from the COM application object held in gHS. It falls back to
    ''' hs.CustomHeader, with sValue as the title and empty link and banner arguments, when the
    ''' object cannot be used or anything throws.
    ''' </summary>
    Public Function BuildHSHeader(ByRef oRequest As xapHTTPTray.Request, ByRef sValue As String) As String
        Dim iStep As Integer
        Dim sPort As String
        Try

            'hack into process and PageBuilder
            iStep = 20
            ' The COM object is created only once, through its ProgID, and cached in the
            ' module-level gHS for every later call.
            If gHS Is Nothing Then
                iStep = 30
                gHS = CreateObject("Homeseer.Application")
                iStep = 40
                If Not Err.Number = 0 Then
                    iStep = 50
                    hsWritelogEx("xapmcsTemp0x", "BuildHSHeader not able to attach to Homeseer ", "")
                    iStep = 60
                    gHS = Nothing
                    iStep = 70
                    BuildHSHeader = hs.CustomHeader(oRequest, sValue, "", gBackground, "x", gStyleSheet, "", "", "", "", "", "")
                    iStep = 80
                    Exit Function
                End If
                iStep = 100
            End If
            iStep = 110
            Err.Clear()
            iStep = 120
            ' Reads the web server port from the application's ini settings. The default is "80"
            ' when the setting is absent.
            sPort = gHS.GetIniSetting("Settings", "svrport", "80")
            iStep = 130
            If Not Err.Number = 0 Then
                iStep = 140
                hsWritelogEx("xapmcsTemp0x", "BuildHSHeader not able to use Homeseer WebServerPort , HS=" & TypeName(gHS), "")
                iStep = 150
                Err.Clear()
                iStep = 160
            End If

            iStep = 170
            BuildHSHeader = Replace(gHS.GetPageHeader(sValue, "", "", False, False, False, False, False), "onClick=""location.href='/", "onClick=""location.href='http://" & gThisComputer & ":" & sPort & "/")
            iStep = 180
            If Not Err.Number = 0 Then
                iStep = 190
                hsWritelogEx("xapmcsTemp0x", "BuildHSHeader not able to use Homeseer GetPageHeader ", "")
                iStep = 200
                BuildHSHeader = hs.CustomHeader(oRequest, sValue, "", gBackground, "x", gStyleSheet, "", "", "", "", "", "")
                iStep = 210
            End If
            iStep = 220
            Err.Clear()
            iStep = 230
        Catch excep As Exception
            ' iStep is written into the log text so the step that failed can be identified.
            hsWritelogEx("xapmcsTemp0x", "BuildHSHeader step " & iStep, excep.Message)
            BuildHSHeader = hs.CustomHeader(oRequest, sValue, "", gBackground, "x", gStyleSheet, "", "", "", "", "", "")
        End Try

    End Function
    ''' <summary>
    ''' Appends CRLF and sends one command to the device, then advances the relay-status sequence if
    ''' GetRelayStatus is set. With Temp05Version5 the sequence ends after this single send.
    ''' Otherwise, when SetStep is 1, "RLT0" is sent too and SetStep becomes 2. A later call with
    ''' any other SetStep resets it to 1 and clears GetRelayStatus, so two calls are needed to
    ''' finish.
    ''' </summary>
    Private Sub SendToTemp05(ByVal sCmd As String)
        sCmd = sCmd & vbCrLf
        TemperatureSend(sCmd)
        If GetRelayStatus = True Then
            If Temp05Version5 = True Then
                SetStep = 1
                GetRelayStatus = False
            Else
                If SetStep = 1 Then
                    SetStep = 2
                    sCmd = "RLT0"
                    TemperatureSend(sCmd)
                Else
                    SetStep = 1
                    GetRelayStatus = False
                End If
            End If
        End If
    End Sub

End Module
