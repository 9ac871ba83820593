Option Strict Off
Option Explicit On
Imports xapHTTPTray
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

''' <summary>
''' The module keeps its fields between requests, so one drawn page's sort settings and data table
''' are still there when the next post from that page arrives.
''' </summary>
Module StatusASP
#Region "definitions"
  Public gLatitude As Double
  Public gLongitude As Double

  Public styleSheet As String

  ''' <summary>
  ''' gBackground and gStyleSheet are passed unchanged to hs.CustomHeader each time the page header
  ''' is built.
  ''' </summary>
  Public gBackground As String
  Public gStyleSheet As String

  ''' <summary>
  ''' The value is always an uppercase column name of the Items table, such as "NAME". It is used
  ''' both to sort the drawn rows and to re-sort them on Save, so the two orders match.
  ''' </summary>
  Dim sSort As String ' the field that is the sort key
  ''' <summary>
  ''' ClientRequest compares a newly clicked header with this value. Clicking the same header twice
  ''' flips sDirection; clicking a different one resets it to ascending.
  ''' </summary>
  Dim pSort As String ' the field that was the previous sort key
  ''' <summary>
  ''' Holds either "" (ascending) or "DESC". Status_ASP turns any other value read from the INI into
  ''' "".
  ''' </summary>
  Dim sDirection As String
  ''' <summary>
  ''' Status_ASP creates a new instance for every page. FormatScreen and the Add* section builders
  ''' append to it, and it is released once its Value has been returned.
  ''' </summary>
  Public fsg As FastString ' This holds the pages as we try to avoid excessive string handling.
  ''' <summary>
  ''' Set to midnight at the start of the current day on each request. ShowDate uses it to decide
  ''' whether a change time is labelled Today.
  ''' </summary>
  Dim dToday As Date
  ''' <summary>
  ''' Set to midnight one day before dToday, which is the lower bound for the Yesterday label in
  ''' ShowDate.
  ''' </summary>
  Dim dYesterday As Date
  ''' <summary>
  ''' oDS and oRS are rebuilt by every FormatScreen call and kept afterwards. ClientRequest's Save
  ''' branch reads oRS to map posted row numbers back to sensor keys.
  ''' </summary>
  Dim oDS As DataSet
  Dim oRS As DataTable
  ''' <summary>
  ''' On draw this is a view over oRS. Save replaces it with oRS.DefaultView, so filter and sort are
  ''' set again there.
  ''' </summary>
  Dim oDataView As DataView
  ''' <summary>
  ''' Shared by the drawing loop and the Save loop. Each loop reassigns it on every iteration.
  ''' </summary>
  Dim oSortedRow As DataRowView

#End Region
#Region "status"
  ''' <summary>
  ''' Exceptions from building the page are logged, and an empty string is returned instead of
  ''' propagating them.
  ''' </summary>
  Public Function StatusPage(ByRef RequestObject As Request) As String
    'statuspage is the entry point for status.asp
    Try
200:  StatusPage = Status_ASP(RequestObject)
    Catch ex As Exception
230:  hsWritelogEx("xapmcsTemp0x", "StatusPage: ", ex.Message)
      StatusPage = ""
    End Try
  End Function
#End Region


#Region "Status page Code."
  Const SEASONAL_SHUTDOWN_ON As String = "Seasonal or Emergency Shutdown"
  Const SEASONAL_SHUTDOWN_OFF As String = "Activate For Season"
  Const MANUAL_OFF As String = "Exit Manual Mode"
  Const MANUAL_ON As String = "Enter Manual Mode"

  ''' <summary>
  ''' Posted input is handled first, so a Save or a header click is already applied when the sort
  ''' settings are read back and the page is drawn. For example, an INI StatusSortKey of "name"
  ''' becomes "NAME". An unknown key such as "STATUS" falls back to "SERIAL", and a direction of
  ''' "ASC" becomes "" (ascending).
  ''' </summary>
  Private Function Status_ASP(ByVal oRequest As Request) As String
    Try
20:   If Not oRequest.Form("clientinput") = "" Then
30:     ClientRequest(oRequest)
40:   End If

50:   fsg = New FastString
60:   sDirection = UCase(Replace(GetINISetting("Temp0x", "StatusSortDirection", "", "xapmcsTemp0x.ini"), """", ""))
70:   If sDirection <> "" And sDirection <> "DESC" Then
80:     sDirection = ""
90:   End If
100:  sSort = UCase(Replace(GetINISetting("Temp0x", "StatusSortKey", "Serial", "xapmcsTemp0x.ini"), """", ""))
110:  If sSort <> "SERIAL" And sSort <> "NAME" And sSort <> "CHANGED" And sSort <> "TYPE" And sSort <> "ACCEPT" And sSort <> "PRESENT" And _
        sSort <> "CALIBRATION" And sSort <> "REVERSE" And sSort <> "CONTROL" Then
120:    sSort = "SERIAL"
130:    pSort = sSort
140:  End If


150:  dToday = DateSerial(Year(Now), Month(Now), DateAndTime.Day(Now))
160:  dYesterday = DateAdd(Microsoft.VisualBasic.DateInterval.Day, -1, dToday)
170:  FormatScreen(oRequest)
180:  Status_ASP = fsg.Value
190:  fsg = Nothing

    Catch Ex As Exception
220:  hsWritelogEx("xapmcsTemp0x", "Status_ASP: ", Ex.Message)
      Status_ASP = ""
    End Try
  End Function


  ''' <summary>
  ''' The page is assembled in this order: a script, the header, and a form with hidden fields. Next
  ''' come the column buttons and a DataTable built from SensorDictionary with one row per sensor
  ''' function. The table is sorted and filtered, and each visible row is written with inputs named
  ''' by row index. The settings sections, the hidden iframe and the closing tags come last.
  ''' </summary>
  Private Sub FormatScreen(ByVal oRequest As Request)
    Try
      ' Collects only the title text that is handed to hs.CustomHeader. The rest of the page goes
      ' into fsg.
      Dim sb As FastString
      Dim f As String
      Dim sKey As String
      ' The visible row index is appended to input names, giving for example Name0, Cal0, Reject0
      ' and so on. ClientRequest reads the same names back in the same sorted order on Save.
      Dim r As Short ' rowcounter
      ' Alternates between TABLEROWEVEN and TABLEROWODD after each row to stripe the table.
      Dim sList As String ' row class
      Dim sLed As String
      Dim [oR] As DataRow ' temporary data row
      Dim sAccept As String ' filter string
      Dim sRow As String ' temporary storage for the actual row we are processing

      sb = New FastString
20:   fsg.Add("<html><head>")
30:   fsg.Add("<SCRIPT LANGUAGE=""JavaScript"">")
40:   fsg.Add("function ClearSubmit(button) {")
50:   fsg.Add("  document.control.clientvalue.value = button.value;")
60:   fsg.Add("  document.control.clientinput.value = button.name;")
70:   fsg.Add("  document.control.submit();}")
80:   fsg.Add("</script>")
90:   With sb
100:    .Add("Temp05 / Temp08 Status&nbsp;&nbsp;<small><font size='1'></b>")
110:    .Add(" V")
120:    .Add(My.Application.Info.Version.Major)
130:    .Add(".")
140:    .Add(My.Application.Info.Version.Minor)
150:    .Add(".")
160:    .Add(My.Application.Info.Version.Revision)
170:    .Add(" Copyright 2005-2010 cydaRio")
180:    .Add("</font></small>")
190:    fsg.Add(hs.CustomHeader(oRequest, .Value, "", gBackground, "x", gStyleSheet, LocalLinks(), "", "", "", "", ""))
200:  End With

      'Add the top header
210:  fsg.Add(vbCrLf)
220:  fsg.Add("<div><center><small>")
230:  fsg.Add("<form name='control' method='post'>")
240:  fsg.Add("<input type='hidden' name='clientinput' value='yes'>")
250:  fsg.Add("<input type='hidden' name='clientvalue' value='yes'>")
260:  fsg.Add("<input type='hidden' name='page' value='status'>")
271:  fsg.Add("<center><table><tr><td align='right'><input type='submit' name='Refresh' value='Refresh'>&nbsp;&nbsp;&nbsp;</td>")
270:  fsg.Add("<td align='left'><input type='submit' name='Save' value='Save Setup Changes'></td></tr><tr>&nbsp;</tr></table></center>")

280:  fsg.Add("<br><table  width=600 border='5' frame='box'><tr>")
290:  fsg.Add(hs.FormatCell("<input type='submit' name='R' value='R'>", "TABLEHEADER", "1", "Center"))
300:  fsg.Add(hs.FormatCell("<input type='submit' name='A' value='A'>", "TABLEHEADER", "1", "Center"))
310:  fsg.Add(hs.FormatCell("<input type='submit' name='P' value='P'>", "TABLEHEADER", "1", "Center"))
320:  fsg.Add(hs.FormatCell("<input type='submit' name='Status' value='Status'>", "TABLEHEADER", "1", "Center"))
330:
340:  fsg.Add(hs.FormatCell("<input type='submit' name='Serial' value='Serial'>", "TABLEHEADER", "1", "Center"))
350:  fsg.Add(hs.FormatCell("<input type='submit' name='Name' value='Name'>", "TABLEHEADER", "1", "Center"))
360:  fsg.Add(hs.FormatCell("<input type='submit' name='Type' value='Type'>", "TABLEHEADER", "1", "Center"))
370:  fsg.Add(hs.FormatCell("<input type='submit' name='Cal' value='Cal'>", "TABLEHEADER", "1", "Center"))
380:  fsg.Add(hs.FormatCell("<input type='submit' name='Rev' value='Rev'>", "TABLEHEADER", "1", "Center"))
390:  fsg.Add(hs.FormatCell("<input type='submit' name='Changed' value='Changed'>", "TABLEHEADER", "1", "Center"))
400:  fsg.Add(hs.FormatCell("<input type='submit' name='Control' value='Control'>", "TABLEHEADER", "1", "Center"))

410:  fsg.Add("</tr><tr>")

      ' Data Table
420:
430:  oDS = New DataSet("Sorter")
510:  oRS = oDS.Tables.Add("Items")
520:  With oRS.Columns
440:    .Add("Serial", Type.GetType("System.String"))
450:    .Add("Name", Type.GetType("System.String"))
460:    .Add("Changed", Type.GetType("System.DateTime"))
470:    .Add("Type", Type.GetType("System.Int32"))
480:    .Add("OutputIndex", Type.GetType("System.String"))
490:    .Add("Calibration", Type.GetType("System.String"))
500:    .Add("Value", Type.GetType("System.String"))
511:    .Add("Control", Type.GetType("System.Boolean"))
521:    .Add("Accept", Type.GetType("System.Int32"))
530:    .Add("Present", Type.GetType("System.Boolean"))
540:    .Add("Reverse", Type.GetType("System.Boolean"))
550:    .Add("Key", Type.GetType("System.String"))
560:  End With
      ' Now populate the table
570:
580:  If SensorDictionary.Count > 0 Then
581:    For Each Pair As KeyValuePair(Of String, Sensor) In SensorDictionary
701:
590:
600:
610:      sKey = Pair.Key
          ' Empty keys are skipped. A 16-character key gets a trailing "-", so its Key column is
          ' 17 characters long, while Serial drops every "-". On Save, a Key of length 18 keeps
          ' its 18th character as a suffix, and a 17-character Key keeps none.
          If sKey <> "" Then
620:        With Pair.Value
630:          If Len(sKey) = 16 Then
640:            sKey = sKey & "-"
650:          End If
              ' Iterate through the device types
660:
670:          For t As Short = 0 To 1
680:            If .FunctionType(t) >= 0 Then
690:              [oR] = oRS.NewRow
700:              [oR].Item("Calibration") = .Calibration(t)
710:              [oR].Item("OutputIndex") = xAPGlobal.ToHex(.OutputIndex)
720:              [oR].Item("Name") = .Name(t)
730:              [oR].Item("Serial") = Replace(sKey, "-", "")
740:              [oR].Item("Type") = .FunctionType(t)
750:              If gShowIcons = True Then
760:                [oR].Item("Value") = .Display(t)
770:              Else
780:                [oR].Item("Value") = .Value(t)
790:              End If
800:              [oR].Item("Control") = (.FunctionType(t) = 12 Or .FunctionType(t) = 10)
810:              [oR].Item("Changed") = .LastChange(t)
820:              [oR].Item("Key") = sKey
830:              [oR].Item("Accept") = .Ignore(t)
840:              [oR].Item("Present") = .Present
850:              [oR].Item("Reverse") = .ReversePolarity(t)
860:              oRS.Rows.Add([oR])
870:            End If
880:          Next
890:
900:        End With
          End If
910:    Next
920:  End If

      ' Prepare the DataView Sort
1000: r = 0
1010: sList = "TABLEROWEVEN"
      ' and sort it.
      oDataView = New DataView(oRS)
      ' The sort string is the column name plus the direction. For example, "NAME DESC" sorts
      ' descending. With an empty direction, Trim removes the trailing space and leaves "NAME",
      ' which sorts ascending.
      Try
1250:   oDataView.Sort = Trim(sSort & " " & sDirection)
      Catch exSort As Exception
        ' a sort key with no column of its own sorts nothing but keeps the rows
        oDataView.Sort = ("")
      End Try

      ' Now filter by show rejected
1260: If gShowRejected = False Then
1270:   sAccept = ("Accept<>2")
1280: Else
1290:   sAccept = ("")
1300: End If
      ' With ShowRejected off, rows whose Accept is 2 are hidden and take no row index.
      ' ClientRequest allows for those missing indexes when it saves.
      oDataView.RowFilter = sAccept


      ' Each row shows the following. Reject is checked for Accept 2 and Ignore for Accept 0. The
      ' LED is green when the sensor is Present, otherwise red for Accept 0 and yellow for any
      ' other value. Rows whose type is 10 or 12 also get ON and OFF buttons named "B" plus the
      ' hex output index. ClearSubmit copies the button name and value into the hidden clientinput
      ' and clientvalue fields and submits the form.
      Try
1330:   sList = "TABLEROWEVEN"
1340:   For Each oSortedRow In oDataView
1020:
1030:
          ' Add serial
1501:     sRow = CStr(r)
1040:     If oSortedRow.Item("Accept") = 2 Then
1050:       f = " checked "
1060:     Else
1070:       f = ""
1080:     End If
1090:     fsg.Add(hs.FormatCell("<input type='checkbox' value='1' " & f & "name='Reject" & sRow & "'>", sList, "1", "Left"))

1100:     If oSortedRow.Item("Accept") = 0 Then
1110:       f = " checked "
1120:     Else
1130:       f = ""
1140:     End If
1150:     fsg.Add(hs.FormatCell("<input type='checkbox' value='1' " & f & "name='Ignore" & sRow & "'>", sList, "1", "Left"))
1160:     If oSortedRow.Item("Present") Then
1170:       sLed = "green"
1180:     ElseIf oSortedRow.Item("Accept") = 0 Then
1190:       sLed = "red"
1200:     Else
1210:       sLed = "yellow"
1220:     End If
1230:     fsg.Add(hs.FormatCell("<img src='\images\sensors\led-" & sLed & ".gif'>", sList, "1", "Left"))
1240:     fsg.Add(hs.FormatCell(oSortedRow.Item("Value").ToString, sList, "1", "Left"))
1251:
1261:     fsg.Add(hs.FormatCell(oSortedRow.Item("Serial").ToString, sList, "1", "Left"))
1271:     fsg.Add(hs.FormatCell("<input type='text' name='Name" & sRow & "' value='" & HtmlAttribute(oSortedRow.Item("Name").ToString) & "' size='20'>", sList, "1", "Left"))
1281:     fsg.Add(hs.FormatCell(ControlPulldown("Type" & (r), oSortedRow.Item("Type")), sList, "1", "Left"))
1291:     fsg.Add(hs.FormatCell("<input type='text' name='Cal" & sRow & "' value='" & HtmlAttribute(oSortedRow.Item("Calibration").ToString) & "' size='4'>", sList, "1", "Left"))
1301:     If oSortedRow.Item("Reverse") Then
1310:       f = " checked "
1320:     Else
1331:       f = ""
1341:     End If
1350:     fsg.Add(hs.FormatCell("<input type='checkbox' value='1' " & f & "name='Reverse" & sRow & "'>", sList, "1", "Left"))

1360:     fsg.Add(hs.FormatCell(ShowDate(oSortedRow.Item("Changed")), sList, "1", "Left"))

1370:     If oSortedRow.Item("Control") Then
1380:       fsg.Add(hs.FormatCell("<input type='button' onClick='ClearSubmit(this)' name='B" & oSortedRow.Item("OutputIndex").ToString & "' value='ON'><input type='button' onClick='ClearSubmit(this)' name='B" & oSortedRow.Item("OutputIndex").ToString & "' value='OFF'>", sList, "1", "Left"))
1390:     End If
1400:     fsg.Add("</tr><tr>")
1410:     If sList = "TABLEROWEVEN" Then
1420:       sList = "TABLEROWODD"
1430:     Else
1440:       sList = "TABLEROWEVEN"
1450:     End If
1460:     r += 1
1470:
1480:   Next
1490:   AddSerialComm(fsg)
1500:   AddHardwareConfiguration(fsg)
1510:   AddRelay05(fsg)
1520:   AddUnitsofMeasure(fsg)
1530:   AddFormatting(fsg)
1540:   AddHumidity(fsg)
1550:   AddBarometricPressure(fsg)
1560:   AddxAP(fsg)
2130:   AddQuery(fsg)

1570:   fsg.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'>")
1580:   fsg.Add("</IFRAME>")
1590:   fsg.Add("</tr></table></form></small></center></div>")
1600:   fsg.Add("</body></html>")
      Catch ex1 As Exception
        ' A failure here is logged, and the page keeps whatever was appended before the failure.
        hsWritelogEx("xapmcsTemp0x", "Status FormatScreen ", ex1.Message)
      End Try

    Catch Ex As Exception
1620: hsWritelogEx("xapmcsTemp0x", "Status FormatScreen ", Ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Every Add* section follows the same pattern. It opens a 600-wide table with a header cell and
  ''' writes inputs prefilled from the INI through HtmlAttribute. On Save, a field is stored only if
  ''' its input name is listed in xAPGlobal.gArrIniKey.
  ''' </summary>
  Private Sub AddSerialComm(ByRef fs As FastString)
    Try
      Dim tl As String
      ' Serial Comm
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("Serial Comm", "TABLEHEADER", "2", "Center"))
50:   fs.Add("</tr>")
60:   tl = "TABLEROWODD"
70:   fs.Add(hs.FormatCell("Comm/TCP Port&nbsp;<input type='text'  size='60' name='temp05commport' value='" _
                           & HtmlAttribute(GetINISetting("Temp0x", "temp05commport", "", "xapmcsTemp0x.ini")) & "'>" _
                , tl, "2", "Center"))
      fs.Add("</tr><tr>")
80:   fs.Add(hs.FormatCell("Sample Interval&nbsp;<input type='text'  size='3' name='t05sampleinterval' value='" _
                           & HtmlAttribute(GetINISetting("Temp0x", "t05sampleinterval", "1", "xapmcsTemp0x.ini")) & "'>&nbsp;mins" _
                           , tl, "1", "Center"))


90:   fs.Add(hs.FormatCell("WDT String&nbsp;<input type='text'  size='5' name='wdtstring' value='" _
                           & HtmlAttribute(GetINISetting("Temp0x", "wdtstring", "", "xapmcsTemp0x.ini")) & "'>" _
                           , tl, "1", "Center"))

100:  fs.Add("</tr>")
110:  fs.Add("</table>")

    Catch ex As Exception
140:  hsWritelogEx("xapmcsTemp0x", "AddSerialComm", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Each radio pair is driven by ToBoolean of its INI value. A true value checks the second button
  ''' (sYC) and a false value checks the first (sNC). Temp05Version5 defaults to "1", so when it is
  ''' missing the V5/Temp08 button is checked.
  ''' </summary>
  Private Sub AddHardwareConfiguration(ByRef fs As FastString)
    Try
      Dim tl As String
      Dim sNC As String
      Dim sYC As String
      ' Hardware Configuration
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("Hardware Configuration", "TABLEHEADER", "2", "Center"))
50:   fs.Add("</tr>")
60:   tl = "TABLEROWODD"
70:   If ToBoolean(GetINISetting("Temp0x", "Temp05Version5", "1", "xapmcsTemp0x.ini")) = True Then
80:     sNC = ""
90:     sYC = " checked"
100:  Else
110:    sNC = " checked"
120:    sYC = ""
130:  End If
140:  fs.Add(hs.FormatCell("Temp05 V4&nbsp;<input type='radio' value='0' name='Temp05Version5'" & sNC & ">" _
                                  & "&nbsp;&nbsp;Temp05 V5/Temp08&nbsp;<input type='radio' value='1' name='Temp05Version5'" & sYC & ">" _
                              , tl, "1", "Center"))

150:  If ToBoolean(GetINISetting("Temp0x", "VersionAfter416AndUsingV1", "0", "xapmcsTemp0x.ini")) = True Then
160:    sNC = ""
170:    sYC = " checked"
180:  Else
190:    sNC = " checked"
200:    sYC = ""
210:  End If
220:  fs.Add(hs.FormatCell("Early Wind (Switches)&nbsp;<input type='radio' value='1' name='VersionAfter416AndUsingV1'" & sNC & ">" _
                                  & "&nbsp;&nbsp;Later Wind (A/D)&nbsp;<input type='radio' value='0' name='VersionAfter416AndUsingV1'" & sYC & ">" _
                              , tl, "1", "Center"))

230:  fs.Add("</tr>")
240:  fs.Add("</table>")

    Catch ex As Exception
270:  hsWritelogEx("xapmcsTemp0x", "AddHardwareConfiguration", ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' The checkbox is posted only when ticked. If it is unticked, Save stores an empty quoted value,
  ''' which ToBoolean reads as False the next time the page is drawn.
  ''' </summary>
  Private Sub AddRelay05(ByRef fs As FastString)
    Try
      Dim tl As String
      ' Relay05
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("Relay05", "TABLEHEADER", "2", "Center"))
50:   fs.Add("</tr>")
60:   tl = "TABLEROWODD"

70:   fs.Add(hs.FormatCell("Relay05 is Connected<input type='checkbox' name='userrelay05' value='1'" & _
                            IsChecked(GetINISetting("Temp0x", "userrelay05", "", "xapmcsTemp0x.ini")) & _
                          ">" _
                           , tl, "1", "Center"))

80:   fs.Add(hs.FormatCell("Relay Command Delay&nbsp;<input type='text'  size='3' name='RelayCommandDelay' value='" _
                            & HtmlAttribute(GetINISetting("Temp0x", "RelayCommandDelay", "", "xapmcsTemp0x.ini")) & "'>" _
                            , tl, "1", "Center"))

90:   fs.Add("</tr><tr>")


100:  fs.Add("</tr>")
110:  fs.Add("</table>")

    Catch ex As Exception
140:  hsWritelogEx("xapmcsTemp0x", "AddRelay05", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' The five unit choices are radio pairs posting 0 for the first unit and 1 for the second. Their
  ''' INI defaults are "", which ToBoolean treats as False, so the first unit (F, inHg, in, mph) is
  ''' checked when no setting exists.
  ''' </summary>
  Private Sub AddUnitsofMeasure(ByRef fs As FastString)
    Try
      Dim tl As String
      Dim sNC As String
      Dim sYC As String
      ' Units of Measure
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("Units of Measure", "TABLEHEADER", "3", "Center"))
50:   fs.Add("</tr>")
60:   tl = "TABLEROWODD"

70:   If ToBoolean(GetINISetting("Temp0x", "metricintemp", "", "xapmcsTemp0x.ini")) = True Then
80:     sNC = ""
90:     sYC = " checked"
100:  Else
110:    sNC = " checked"
120:    sYC = ""
130:  End If
140:  fs.Add(hs.FormatCell("In from Temp0x&nbsp;<input type='radio' value='0' name='metricintemp'" & sNC & ">&nbsp;F&nbsp;&nbsp;" _
                           & "<input type='radio' value='1' name='metricintemp'" & sYC & ">&nbsp;C" _
                         , tl, "1", "Right"))

150:  If ToBoolean(GetINISetting("Temp0x", "metrictemp", "", "xapmcsTemp0x.ini")) = True Then
160:    sNC = ""
170:    sYC = " checked"
180:  Else
190:    sNC = " checked"
200:    sYC = ""
210:  End If
220:  fs.Add(hs.FormatCell("Temperature&nbsp;<input type='radio' value='0' name='metrictemp'" & sNC & ">&nbsp;F&nbsp;&nbsp;" _
                           & "<input type='radio' value='1' name='metrictemp'" & sYC & ">&nbsp;C" _
                         , tl, "1", "Center"))


230:  If ToBoolean(GetINISetting("Temp0x", "metricbaro", "", "xapmcsTemp0x.ini")) = True Then
240:    sNC = ""
250:    sYC = " checked"
260:  Else
270:    sNC = " checked"
280:    sYC = ""
290:  End If
300:  fs.Add(hs.FormatCell("Pressure&nbsp;<input type='radio' value='0' name='metricbaro'" & sNC & ">&nbsp;inHg&nbsp;&nbsp;" _
                           & "<input type='radio' value='1' name='metricbaro'" & sYC & ">&nbsp;kpa " _
                         , tl, "1", "Center"))

310:  fs.Add("</tr><tr>")
320:  If ToBoolean(GetINISetting("Temp0x", "metricrain", "", "xapmcsTemp0x.ini")) = True Then
330:    sNC = ""
340:    sYC = " checked"
350:  Else
360:    sNC = " checked"
370:    sYC = ""
380:  End If
390:  fs.Add(hs.FormatCell("Rainfall&nbsp;<input type='radio' value='0' name='metricrain'" & sNC & ">&nbsp;in&nbsp;&nbsp;" _
                           & "<input type='radio' value='1' name='metricrain'" & sYC & ">&nbsp;mm" _
                         , tl, "1", "Center"))


400:  If ToBoolean(GetINISetting("Temp0x", "metricwind", "", "xapmcsTemp0x.ini")) = True Then
410:    sNC = ""
420:    sYC = " checked"
430:  Else
440:    sNC = " checked"
450:    sYC = ""
460:  End If
470:  fs.Add(hs.FormatCell("Windspeed&nbsp;<input type='radio' value='0' name='metricwind'" & sNC & ">&nbsp;mph&nbsp;&nbsp;" _
                           & "<input type='radio' value='1' name='metricwind'" & sYC & ">&nbsp;kph" _
                         , tl, "1", "Center"))
480:  fs.Add(hs.FormatCell("Decimal Character&nbsp;<input type='text'  size='1' name='decimalcharacter' value='" _
                            & HtmlAttribute(GetINISetting("Temp0x", "decimalcharacter", ".", "xapmcsTemp0x.ini")) & "'>" _
                          , tl, "1", "Center"))

490:  fs.Add("</tr>")
500:  fs.Add("</table>")

    Catch ex As Exception
530:  hsWritelogEx("xapmcsTemp0x", "AddUnitsofMeasure", ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' ShowIcons and ShowRejected default to "1", so their boxes are checked when absent. DebugLog is
  ''' read with hs.GetIniSetting rather than the local GetINISetting, so any quotes remain, and
  ''' ToBoolean strips them itself.
  ''' </summary>
  Private Sub AddFormatting(ByRef fs As FastString)
    Try
      Dim tl As String
      Dim sL As String
      ' Formatting
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("Formatting", "TABLEHEADER", "3", "Center"))
50:   fs.Add("</tr>")
60:   tl = "TABLEROWODD"

70:   If ToBoolean(GetINISetting("Temp0x", "ShowIcons", "1", "xapmcsTemp0x.ini")) = True Then
80:     sL = " checked"
90:   Else
100:    sL = ""
110:  End If
120:  fs.Add(hs.FormatCell("Show Icons&nbsp;<input type='checkbox'" & sL & " name='ShowIcons' value='1'>", tl, "1", "Center"))

130:  fs.Add(hs.FormatCell("Style Sheet&nbsp;<input type='text'  size='20' name='StyleSheet' value='" _
       & HtmlAttribute(GetINISetting("Temp0x", "StyleSheet", "StyleNoBody.css", _
       "xapmcsTemp0x.ini")) & "'>", tl, "1", "Center"))
140:  fs.Add(hs.FormatCell("Background&nbsp;<input type='text'  size='8' name='Background' value='" _
                           & HtmlAttribute(GetINISetting("Temp0x", "Background", "Black", "xapmcsTemp0x.ini")) & "'>", _
                           tl, "1", "Center"))
150:  fs.Add("</tr><tr>")
160:  If ToBoolean(GetINISetting("Temp0x", "ShowRejected", "1", "xapmcsTemp0x.ini")) = True Then
170:    sL = " checked"
180:  Else
190:    sL = ""
200:  End If
210:  fs.Add(hs.FormatCell("Show Rejected&nbsp;<input type='checkbox'" & sL & " name='ShowRejected' value='1'>", tl, "1", "Center"))


220:  fs.Add(hs.FormatCell("SignificantDigits&nbsp;<input type='text'  size='2' name='SignificantDigits' value='" _
                           & HtmlAttribute(GetINISetting("Temp0x", "SignificantDigits", "1", "xapmcsTemp0x.ini")) & "'>", _
                           tl, "1", "Center"))

230:  If ToBoolean(hs.GetIniSetting("Temp0x", "DebugLog", "0", "xapmcsTemp0x.ini")) = True Then
240:    sL = " checked"
250:  Else
260:    sL = ""
270:  End If

280:  fs.Add(hs.FormatCell("Debug&nbsp;<input type='checkbox'" & sL & " name='DebugLog' value='1'>", tl, "1", "Center"))

290:  fs.Add("</tr></table>")

    Catch ex As Exception
320:  hsWritelogEx("xapmcsTemp0x", "AddFormatting", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Both humidity values are shown exactly as stored. Empty defaults leave the text box blank and
  ''' the checkbox unchecked.
  ''' </summary>
  Private Sub AddHumidity(ByRef fs As FastString)
    Try
      Dim tl As String
      ' Humidity
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("Humidity", "TABLEHEADER", "2", "Center"))
50:   fs.Add("</tr>")
60:   tl = "TABLEROWODD"

70:   fs.Add(hs.FormatCell("Minimum Humidity&nbsp;<input type='text'  size='4' name='minimumhumidity' value='" _
                            & HtmlAttribute(GetINISetting("Temp0x", "minimumhumidity", "", "xapmcsTemp0x.ini")) & "'>" _
                           , tl, "1", "Center"))

80:   fs.Add(hs.FormatCell("Limit Humidity to 100%&nbsp;<input type='checkbox' name='limithumidity' value='1'" & _
                           IsChecked(GetINISetting("Temp0x", "limithumidity", "", "xapmcsTemp0x.ini")) & _
                         ">" _
                         , tl, "1", "Center"))


90:   fs.Add("</tr>")
100:  fs.Add("</table>")

    Catch ex As Exception
130:  hsWritelogEx("xapmcsTemp0x", "AddHumidity", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' The slow and fast weights are shown as free text with empty defaults. No range is checked
  ''' here.
  ''' </summary>
  Private Sub AddBarometricPressure(ByRef fs As FastString)
    Try
      Dim tl As String
      'BarometricPressure
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("Barometric Pressure", "TABLEHEADER", "2", "Center"))
50:   fs.Add("</tr>")
60:   tl = "TABLEROWODD"

70:   fs.Add(hs.FormatCell("Slow Weight&nbsp;<input type='text'  size='3' name='slowweight' value='" _
                       & HtmlAttribute(GetINISetting("Temp0x", "slowweight", "", "xapmcsTemp0x.ini")) & "'>" _
                       , tl, "1", "Center"))

80:   fs.Add(hs.FormatCell("Fast Weight&nbsp;<input type='text'  size='3' name='fastweight' value='" _
                       & HtmlAttribute(GetINISetting("Temp0x", "fastweight", "", "xapmcsTemp0x.ini")) & "'>" _
                       , tl, "1", "Center"))

90:   fs.Add("</tr>")
100:  fs.Add("</table>")

    Catch ex As Exception
130:  hsWritelogEx("xapmcsTemp0x", "AddBarometricPressure", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' When no value is stored, the UID and HTTP port fields fall back to PLUGIN_XAP_UID and
  ''' PLUGIN_HTTP_PORT.
  ''' </summary>
  Private Sub AddxAP(ByRef fs As FastString)
    Try
      Dim tl As String
      ' xAP
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("xAP / HTTP", "TABLEHEADER", "3", "Center"))
50:   fs.Add("</tr><tr>")
60:   tl = "TABLEROWODD"

70:   fs.Add(hs.FormatCell("Include DisplayText Key&nbsp;<input type='checkbox' name='displaykey' value='1'" & _
                           IsChecked(GetINISetting("Temp0x", "displaykey", "", "xapmcsTemp0x.ini")) & _
                           ">" _
                           , tl, "1", "Center"))

80:
90:
100:
110:  fs.Add(hs.FormatCell("UID&nbsp;<input type='text'  size='10' name='uid' value='" _
       & HtmlAttribute(GetINISetting("Temp0x", "uid", PLUGIN_XAP_UID, "xapmcsTemp0x.ini")) & "'>", _
                        tl, "1", "Center"))


120:
130:  fs.Add(hs.FormatCell("HTTP Port&nbsp;<input type='text'  size='10' name='httpport' value='" _
       & HtmlAttribute(GetINISetting("Temp0x", "HTTPPort", PLUGIN_HTTP_PORT, "xapmcsTemp0x.ini")) & "'>", _
                        tl, "1", "Center"))

140:  fs.Add("</tr>")
150:  fs.Add("</table>")

    Catch ex As Exception
180:  hsWritelogEx("xapmcsTemp0x", "AddxAP", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' The single submit button posts BSCQuery. ClientRequest answers it with
  ''' xAPGlobal.BSCQuery("&gt;:&gt;") before any sort or relay handling.
  ''' </summary>
  Private Sub AddQuery(ByRef fs As FastString)
    Try
      Dim tl As String
      ' Query
30:   fs.Add("<br><Table width='600' border='5' frame='box'><tr>")
40:   fs.Add(hs.FormatCell("Query Devices", "TABLEHEADER", "3", "Center"))
50:   fs.Add("</tr>")
60:   tl = "TABLEROWODD"
70:   fs.Add(hs.FormatCell("<input type='Submit' name='BSCQuery' value='Report Status of All Devices via XapBSC Schema'>" _
                          , tl, "3", "Center"))

80:   fs.Add("</tr>")
90:   fs.Add("</table>")

    Catch ex As Exception
120:  hsWritelogEx("xapmcsTemp0x", "AddxAP", ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' All double quotes are removed first. The result is True only for "1" or any casing of "true".
  ''' For example, a stored "\"True\"" gives True, while "", "0" and "yes" give False.
  ''' </summary>
  Function ToBoolean(ByRef s As String) As Boolean
    Dim g As String
    g = Replace(s, """", "")
    ToBoolean = (g = "1" Or LCase(g) = "true")
  End Function

  ''' <summary>
  ''' The spaces around " checked " let the result be concatenated directly after the value
  ''' attribute inside an input tag.
  ''' </summary>
  Function IsChecked(ByRef s As String) As String
    If ToBoolean(s) = True Then
      IsChecked = " checked "
    Else
      IsChecked = ""
    End If
  End Function
  ''' <summary>
  ''' The match is made against either the type's display name or its index as text, for example "3"
  ''' matching i = 3. The posted Type can be either form: option text when the chosen option has no
  ''' value attribute, otherwise the index. Returns "" when nothing matches, so the key then gets no
  ''' type suffix.
  ''' </summary>
  Private Function TypeCodeFromName(ByRef sName As String) As String
    Dim i As Short
    TypeCodeFromName = ""
    For i = 0 To UBound(DeviceTypeName)
      If DeviceTypeName(i) = sName Or CStr(i) = sName Then
        TypeCodeFromName = gSensorTypeSuffix(i)
        Exit For
      End If
    Next
  End Function

  ' Control pulldown.
  Private Function ControlPulldown(ByRef sName As String, ByRef iType As Short) As String
    ' One option is emitted for each DeviceTypeName entry, from index 0 to UBound. Option values
    ' are the index as text, and the entry whose index equals iType is the one marked selected.
    Try
      Dim ft As New FastString
      Dim i, j As Short ' counter
      Dim v As String ' Value in dropdown
20:   With ft
30:     .Add("<select class='formdropdown' name='" & sName & "' size='1'>")
40:     j = UBound(DeviceTypeName)
50:     For i = 0 To j
60:       v = DeviceTypeName(i)
70:       If i = iType Then
80:         .Add("<option selected='")
90:       Else
100:        .Add("<option value='")
110:      End If
120:      .Add(CStr(i))
130:      .Add("'>")
140:      .Add(v)
150:      .Add("</option>")
160:    Next
170:    .Add("</select>")
        ControlPulldown = .Value
      End With
    Catch ex As Exception
220:  hsWritelogEx("xapmcsTemp0x", "ControlPulldown", ex.Message)
      ' After logging, an empty string is returned, so the row's Type cell is left blank rather
      ' than the page failing.
      ControlPulldown = ""
    End Try
  End Function

  ''' <summary>
  ''' Maps True to 1 and False to 0.
  ''' </summary>
  Public Function BooleanToInteger(ByRef b As Boolean) As Short
    If b = True Then
      BooleanToInteger = 1
    Else : BooleanToInteger = 0
    End If
  End Function

  ''' <summary>
  ''' A Date that was never assigned equals midnight of the default date and is shown as a blank
  ''' cell. For example, with dToday at 00:00 today, a change yesterday at 18:30 shows "Yesterday
  ''' 6:30:00 PM". Anything at or after dToday, including future times, shows as Today.
  ''' </summary>
  Private Function ShowDate(ByRef dDate As Date)
    If dDate = #12:00:00 AM# Then ' was never set.
      ShowDate = "&nbsp;"
    ElseIf dDate < dYesterday Then
      ShowDate = FormatDateTime(dDate, DateFormat.GeneralDate)
    ElseIf dDate < dToday Then
      ShowDate = "Yesterday " & VB6.Format(dDate, "h:mm:ss AMPM")
    Else
      ShowDate = "Today " & VB6.Format(dDate, "h:mm:ss AMPM")
    End If
  End Function

  ''' <summary>
  ''' Returns 1 when the named form field was posted with any non-empty value. Unchecked checkboxes
  ''' are not posted, so they give 0.
  ''' </summary>
  Private Function SubmitCheckbox(ByVal oRequest As Request, ByRef sKey As String) As Short
    If Not oRequest.Form(sKey) = "" Then
      SubmitCheckbox = 1
    Else
      SubmitCheckbox = 0
    End If
  End Function

  ''' <summary>
  ''' Only one action runs per post, checked in this order: Save, BSCQuery, a header sort button,
  ''' Refresh, then a JavaScript relay button. The header buttons are all concatenated because only
  ''' the clicked submit is posted, so sHeader equals that button's value, such as "Name". Errors
  ''' are logged, and the function still returns True.
  ''' </summary>
  Private Function ClientRequest(ByVal oRequest As Request) As Boolean
    Try
      Dim sV As String
      Dim sR As String
      Dim sA As String
      Dim sHeader As String
      Dim sF As String
      Dim sClick As String
      Dim sCommand As String
      Dim sRelay As String
      Dim sName As String
      Dim sCal As String
      Dim sType As String

      Dim i As Short
20:   ClientRequest = True
600:  sHeader = oRequest.Form("A") & oRequest.Form("R") & oRequest.Form("P") & oRequest.Form("Status") & oRequest.Form("ID") & _
          oRequest.Form("Serial") & oRequest.Form("Name") & oRequest.Form("Type") & oRequest.Form("Cal") & oRequest.Form("Poll") & _
          oRequest.Form("Rev") & oRequest.Form("Changed") & oRequest.Form("Control")

      ' Ignore the command line since if it existed, it is in this request

30:   If oRequest.Form("Save") <> "" Then
        ' Rows are known only from a page drawn since the start; without one the sensors are left as they are.
        If oRS IsNot Nothing Then
40:     hs.ClearIniSection("Devices_Name", "xapmcsTemp0x.ini")
50:     hs.ClearIniSection("Devices_Ignore", "xapmcsTemp0x.ini")
60:     hs.ClearIniSection("Devices_Cal", "xapmcsTemp0x.ini")
70:     hs.ClearIniSection("Devices_ReversePolarity", "xapmcsTemp0x.ini")

80:     i = 0
130:    If oRS.Rows.Count > 0 Then
          ' Rows come from the table kept since the last draw. The filter is cleared so that
          ' hidden rejected rows are visited too, and the same sort is applied so that index i
          ' lines up with the posted Name/Cal/Type inputs numbered i. The four device sections
          ' have just been cleared, so only keys of these rows are written back.
          oDataView = oRS.DefaultView
          oDataView.RowFilter = ("")
          ' in the order the page drew the rows
          oDataView.Sort = Trim(sSort & " " & sDirection)
          For Each oSortedRow In oDataView

150:        sV = CStr(i)
160:        sName = oRequest.Form("Name" & sV)
170:        sCal = oRequest.Form("Cal" & sV)
180:        sType = oRequest.Form("Type" & sV)
811:        If oRequest.Form("Ignore" & sV) <> "" Then
821:          sA = "0"
831:        ElseIf oRequest.Form("Reject" & sV) <> "" Then
840:          sA = "2"
851:        Else
861:          sA = "1"
871:        End If

200:        sR = oRequest.Form("Reverse" & sV)
            ' a rejected row the page hid was not posted, so it keeps its own settings
            If Not gShowRejected And oSortedRow.Item("Accept") = 2 Then
              sName = oSortedRow.Item("Name").ToString
              sCal = oSortedRow.Item("Calibration").ToString
              sType = oSortedRow.Item("Type").ToString
              sA = "2"
              sR = IIf(oSortedRow.Item("Reverse"), "1", "")
              ' This undoes the later increment, so the next visible row reuses the index. For
              ' example, if A is shown (index 0), B is rejected and hidden, and C is shown, then
              ' at B i goes from 1 to 0 and back to 1, and C reads Name1.
              i -= 1
            End If

210:        sV = oSortedRow.Item("Key").ToString
220:        If Len(sV) = 18 Then
230:          sF = Mid(sV, 18, 1)
240:        Else
250:          sF = ""
260:        End If
270:        sV = Left(sV, 16) & TypeCodeFromName(sType) & sF
280:        hs.SaveINISetting("Devices_Ignore", sV, sA, "xapmcsTemp0x.ini")
290:        hs.SaveINISetting("Devices_Cal", sV, sCal, "xapmcsTemp0x.ini")
300:        hs.SaveINISetting("Devices_Name", sV, Replace(sName, " ", "_"), "xapmcsTemp0x.ini")
310:        hs.SaveINISetting("Devices_ReversePolarity", sV, sR, "xapmcsTemp0x.ini")
320:
330:        i += 1
340:      Next
350:    End If
        End If


360:

380:    For i = 0 To UBound(xAPGlobal.gArrIniKey)
390:      hs.SaveINISetting("Temp0x", xAPGlobal.gArrIniKey(i), """" & oRequest.Form(xAPGlobal.gArrIniKey(i)) & """" _
                        , "xapmcsTemp0x.ini")
400:    Next
410:    hs.FlushIniCache()

        ' Reinitialize the sensor dictonaries
420:    InitIniSection("Devices_Cal", "xapmcsTemp0x.ini")
430:    InitIniSection("Devices_Name", "xapmcsTemp0x.ini")
440:    InitIniSection("Devices_Ignore", "xapmcsTemp0x.ini")
450:    InitIniSection("Devices_ReversePolarity", "xapmcsTemp0x.ini")
        ' and the keys.
1181:   RemoveIgnoredDevices()
460:    InitIniKeys()


470:  ElseIf oRequest.Form("BSCQuery") <> "" Then

1660:   xAPGlobal.BSCQuery(">:>")

      ElseIf sHeader <> "" Then
610:    If sHeader <> "" Then

620:      If sHeader = "A" Or sHeader = "R" Then
630:        sSort = ("ACCEPT")
640:      ElseIf sHeader = "P" Then
650:        sSort = ("PRESENT")
660:      ElseIf sHeader = "Cal" Then
670:        sSort = ("CALIBRATION")
680:      ElseIf sHeader = "Poll ms" Then
690:        sSort = ("POLL")
700:      ElseIf sHeader = "Rev" Then
710:        sSort = ("REVERSE")
720:      Else
730:        sSort = (sHeader)
740:      End If

750:      If sSort = pSort Then
760:        If sDirection = "" Then
770:          sDirection = "DESC"
780:        Else
790:          sDirection = ""
800:        End If
810:      Else
820:        pSort = sSort
830:        sDirection = ""
841:      End If
850:      hs.SaveINISetting("Temp0x", "StatusSortKey", """" & sSort & """", "xapmcsTemp0x.ini")
860:      hs.SaveINISetting("Temp0x", "StatusSortDirection", """" & sDirection & """", "xapmcsTemp0x.ini")
870:    End If

      ElseIf oRequest.Form("Refresh") <> "" Then
        ' Nothing needed
      Else
490:    sClick = oRequest.Form("clientinput")
        ' This part handles the JavaScript submits
500:
510:    If sClick <> "" And sClick <> "yes" Then
          ' The button name is "B" plus the output index, so removing the first character leaves
          ' the relay id. For example, "B0A" gives "0A". The clicked value (ON or OFF) arrives in
          ' clientvalue.
          sRelay = sClick.Substring(1)
520:      sCommand = oRequest.Form("clientvalue")
          If DebugLog Then
            hsWritelogEx("xapmcsTemp0x Debug", "StatusASP RLY " & sClick & "=" & sCommand, "")
          End If

          ' The command is "RLY", the relay id, Chr(1), Chr(0), a space, the clicked value, and a
          ' closing Chr(0).
          TemperatureSend("RLY" & sRelay & Chr(1) & Chr(0) & " " & sCommand & Chr(0))
570:    End If
580:
      End If

    Catch ex As Exception
900:  hsWritelogEx("xapmcsTemp0x", "Status ClientRequest ", ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Called after Save reloads the device sections, so sensors now flagged IgnoreDevice are dropped
  ''' from SensorDictionary.
  ''' </summary>
  Private Sub RemoveIgnoredDevices()
    ' Remove all the sensors marked for ignore

    If Not SensorDictionary.Count = 0 Then

      ' A Dictionary cannot be changed while it is being enumerated. The loop therefore leaves the
      ' For Each after each removal and starts a new pass, stopping once a full pass removes
      ' nothing.
      Dim notFinished As Boolean = True
      While notFinished
        notFinished = False
        For Each Pair As KeyValuePair(Of String, Sensor) In SensorDictionary
          If Pair.Value.IgnoreDevice Then
            SensorDictionary.Remove(Pair.Key)
            notFinished = True
            Exit For 'restart the iterator since we changed things.
          End If
        Next
      End While
    End If
  End Sub

  ''' <summary>
  ''' Settings are saved wrapped in double quotes. This wrapper removes every quote, so a stored
  ''' "\"DESC\"" comes back as DESC.
  ''' </summary>
  Private Function GetINISetting(ByRef sGroup As String, ByRef sKey As String, ByRef sDefault As String, ByRef sFile As String) As String
    ' Returns a setting from the INI file

    GetINISetting = Replace(hs.GetIniSetting(sGroup, sKey, sDefault, sFile), """", "")
  End Function

  Private Function HtmlAttribute(ByVal s As String) As String
    ' Encodes text for use inside a quoted HTML attribute value
    If s Is Nothing Then Return ""
    ' The ampersand is replaced first so that the entities added afterwards are not encoded again.
    ' For example, a<b's becomes a&lt;b&#39;s.
    Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&#39;").Replace("""", "&quot;")
  End Function

  ''' <summary>
  ''' Builds the three navigation links, each followed by " |", that FormatScreen passes into
  ''' hs.CustomHeader.
  ''' </summary>
  Public Function LocalLinks() As String
    Dim oLinks As New System.Text.StringBuilder
    With oLinks
      .Append("<center>")
      .Append("<a href=""/stat"" target=""_top"">OneWire</a> |")
      .Append("<a href=""/comm"" target=""_top"">Communications</a> |")
      .Append("<a href=""/mess"" target=""_top"">Messages</a> |")
      LocalLinks = .ToString
    End With
    oLinks = Nothing
  End Function

#End Region

End Module
