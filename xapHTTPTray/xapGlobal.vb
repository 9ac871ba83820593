' Holds the process-wide state of the xAP plug-in: paths, the xAP header prefix, a queue of unsent
' messages and a daily trace file. InitXap must run first. It sets the paths, creates the Data and
' Config folders and calls App_Initialize, which builds sHead1, the prefix that
' XapMessage.AddHeader writes. SendXap holds messages in XapSendCollection until gXAPReady is set,
' then sends the held ones before the new one. Each logging call reaches TraceMessage, which asks
' InitMessageFile for the current day's file before writing.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net

Module xapGlobal
  Public sXapSource As String
  Public sXapTarget As String
  Public sXapUID As String
  Public sXapClass As String
  Public sHead1 As String

  Public gXAPReady As Boolean
  Public gThisComputer As String
  Public gBroadcastAddress As String
  Public gInterfaceAddress As String
  Public gAppPath As String
  Public gHomeseerPath As String
  Public gXapUID As String
  Public gPort3639 As Short
  Public gXAPLoaded As Boolean
  Public gMessageFile As String

  Public Declare Ansi Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

  ''' <summary>
  ''' Messages waiting for gXAPReady, kept in the order they were added.
  ''' </summary>
  Private XapSendCollection As New Collection

  Public Sub InitXap()
    Dim j As Integer
    Dim iSlash As Integer
    Try
      gThisComputer = GetThisComputerName()

      gHomeseerPath = My.Application.Info.DirectoryPath
      ' When the executable runs from a folder whose path contains "\VB\" (case ignored), a fixed
      ' Program Files folder is used instead, with the drive chosen by the host name.
      If InStr(1, gHomeseerPath, "\VB\", CompareMethod.Text) > 0 Then
        If UCase(gThisComputer) = "DEVPC01" Then
          gHomeseerPath = "D:\Program Files\Xap\" & PLUGIN_NAME
        Else
          gHomeseerPath = "C:\Program Files\Xap\" & PLUGIN_NAME
        End If
      End If

      gAppPath = gHomeseerPath & "\" & My.Application.Info.AssemblyName & ".exe"
      CreateFolders(gHomeseerPath & "\Data")
      CreateFolders(gHomeseerPath & "\Config")

      ' Turns a share path into a drive path by using the share name as the drive letter. For
      ' "\\server\d\Xap\app.exe", iSlash stops at the slash after "server" and j at the one after
      ' "d", giving "d:\Xap\app.exe".
      iSlash = InStr(gAppPath, "\\")
      If iSlash > 0 Then
        iSlash = InStr((iSlash + 2), gAppPath, "\")
        If iSlash > 0 Then
          j = InStr((iSlash + 1), gAppPath, "\")
          If j > 0 Then
            gAppPath = Mid(gAppPath, iSlash + 1, j - iSlash - 1) & ":" & Mid(gAppPath, j)
          End If
        End If
      End If
      App_Initialize()
    Catch ex As Exception
      hsWritelogFileEx(xapAppModule.PLUGIN_NAME, "InitXap", ex.Message)
    End Try

  End Sub

  Private Sub App_Initialize()

    ' This routine initializes global variables
    ' This sub should only need to be run once

    Try

      ' Each of the four LastIni arrays restarts with a single slot for the control-system INI
      ' entry.
      ReDim LastIniDate(0)
      ReDim LastIniFile(0)
      ReDim LastIniObject(0)
      ReDim LastIniSave(0)

      LastIniDate(0) = CDate("1/1/2000")
      LastIniFile(0) = "ControlSystemIniFile"
      LastIniSave(0) = False
      LastIniObject(0) = New IniTool
      LastIniUbound = 0
      ' Ends in "uid=" so AddHeader can append the UID directly; the class, source and target
      ' lines follow it.
      sHead1 = "xap-header" & Chr(10) & "{" & Chr(10) & "v=12" & Chr(10) & "hop=1" & Chr(10) & "uid="
    Catch ex As Exception
      hsWritelogEx(xapAppModule.PLUGIN_NAME, "App_Initialize", ex.Message)
    End Try
  End Sub

  Public Function GetThisComputerName() As String
    Return Dns.GetHostName
  End Function

  Public Sub SendXap(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String, Optional ByRef sSubaddress As String = "", Optional ByRef sUIDIn As String = "")
    Dim MsgUID As String
    Try
      ' An empty sUIDIn falls back to the global gXapUID.
      If sUIDIn = "" Then
        MsgUID = gXapUID
      Else
        MsgUID = sUIDIn
      End If
      If gXAPReady Then
        If Not XapSendCollection Is Nothing Then
          ' Queued messages are sent before the current one, so the order of sending is kept once
          ' xAP becomes ready.
          If XapSendCollection.Count > 0 Then
            Dim aMsg As xapQueuedMessage
            For Each aMsg In XapSendCollection
              With aMsg
                Headers.oXap.SendXap(.MsgTarget, .MsgClass, .MsgSection, .MsgData, .MsgSubAddress, .MsgUID)
              End With
            Next aMsg
            aMsg = Nothing
            XapSendCollection = Nothing
          End If
        End If
        Headers.oXap.SendXap(sTarget, sClass, sSection, sData, sSubaddress, MsgUID)
      Else
        ' Before ready, the message is stored with the UID already resolved, so a later change to
        ' gXapUID does not affect it.
        Dim aMsg As New xapQueuedMessage
        With aMsg
          .MsgTarget = sTarget
          .MsgClass = sClass
          .MsgSection = sSection
          .MsgData = sData
          .MsgUID = MsgUID
          .MsgSubAddress = sSubaddress
        End With
        XapSendCollection.Add(aMsg)
      End If

    Catch ex As Exception
      hsWritelogFileEx(xapAppModule.PLUGIN_NAME, "SendXap  " & sData, ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Parses a received xAP text and hands it to the plug-in's xAPMessage.
  ''' </summary>
  Public Sub ReadMessage(ByVal sMessage As String)
    ' The callback receives the object even when FromXap rejected the text, in which case its
    ' header fields read "Unknown".
    Dim oMessage As New XapMessage
    oMessage.FromXap(sMessage)
    oCallback.xAPMessage(oMessage)
  End Sub

  Public Sub hsWritelog(ByVal s1 As String, ByVal s2 As String)
    hsWritelogEx(s1, s2, "")
  End Sub

  ''' <summary>
  ''' Writes to the trace file and then broadcasts the entry as a Homeseer.Event message whose data
  ''' joins Time, Type and Data pairs, Chr(1) between a name and its value and Chr(0) between pairs.
  ''' Sources whose name contains "Debug" (case ignored) are only written to the file.
  ''' </summary>
  Public Sub hsWritelogEx(ByRef s1 As String, ByRef s2 As String, ByVal s3 As String)
    hsWritelogFileEx(s1, s2, s3)
    Dim errorMessage As String
    If Err.Number <> 0 Then
      errorMessage = " Line " & Erl() & " " & Err.Description
    ElseIf s3 <> "" Then
      errorMessage = " " & s3
    Else
      errorMessage = ""
    End If

    If InStr(s1, "Debug", CompareMethod.Text) = 0 Then
      SendXap("", "Homeseer.Event", "Event.Log", "Time" & Chr(1) & Now & Chr(0) & "Type" & Chr(1) & s1 & Chr(0) & "Data" & Chr(1) & s2 & errorMessage)
    End If

  End Sub

  Public Sub hsWritelogFileEx(ByRef sName As String, ByRef sName2 As String, ByVal s3 As String)
    Dim doDebug As Boolean
    Dim errorMessage As String
    Dim traceMsg As String
    Dim suppressEvent As Boolean
    Dim supressEventViewer As Boolean
    ' Legacy Err state is reported once, with its line from Erl, and then cleared. Otherwise
    ' the error text s3 is written.
    If Err.Number <> 0 Then
      errorMessage = " Line " & Erl() & " " & Err.Description
      Err.Clear()
    Else
      errorMessage = s3
    End If

    ' Debug entries drop the source name and pass False as the first value written to the trace
    ' line; all other entries pass True.
    doDebug = (InStr(sName, "Debug", CompareMethod.Text) > 0)
    If doDebug = True Then
      traceMsg = sName2 & " " & errorMessage
      suppressEvent = False
      supressEventViewer = False
    Else
      traceMsg = sName & " " & sName2 & " " & errorMessage
      suppressEvent = True
      supressEventViewer = False
    End If
    TraceMessage(traceMsg, suppressEvent, supressEventViewer)
  End Sub

  Public Sub hsWritelogFile(ByRef sName As String, Optional ByRef sName2 As String = "")
    hsWritelogFileEx(sName, sName2, "")
  End Sub

  Public gPriorDayOfMonth As String = ""

  Public Sub InitMessageFile()
    Dim iCount As Integer
    Dim bFoundFile As Boolean
    Dim fspec As String

    ' The trace file is reopened on first use and whenever the day of the month (1 to 31) changes.
    If (Headers.tsoTrace Is Nothing) Or (gPriorDayOfMonth <> Now.Day.ToString) Then
      iCount = 0
      bFoundFile = False
      gPriorDayOfMonth = Now.Day.ToString
      Dim path As String = (gHomeseerPath & "\Data")
      CreateFolders(path)
      ' Files are named by plug-in and day of month, so each name comes back about a month later.
      ' A file for today's day number that was last written more than 24 hours ago is deleted and
      ' its name reused. A more recent one makes the loop try "_1", "_2" and so on until it finds
      ' a free or stale name.
      fspec = path & "\" & xapAppModule.PLUGIN_NAME & "_" & gPriorDayOfMonth & ".txt"
      Do Until bFoundFile = True
        If File.Exists(fspec) Then
          If DateDiff(DateInterval.Hour, File.GetLastWriteTime(fspec), Now) > 24 Then
            File.Delete(fspec)
            bFoundFile = True
          Else
            iCount += 1
            fspec = path & "\" & xapAppModule.PLUGIN_NAME & "_" & gPriorDayOfMonth & "_" & iCount & ".txt"
          End If
        Else
          bFoundFile = True
        End If
      Loop
      gMessageFile = fspec
      ' Errors from closing the previous writer are ignored so that the new file is still opened.
      Try
        If Not Headers.tsoTrace Is Nothing Then
          Headers.tsoTrace.Close()
          Headers.tsoTrace = Nothing
        End If
      Catch ex As Exception
      End Try

      Headers.tsoTrace = New tsoNet(fspec)
    End If
  End Sub

  Public Sub TraceMessage(ByRef sMessage As String, Optional ByRef bShowMessage As Boolean = False, Optional ByRef bDontBlinkIcon As Boolean = False)
    InitMessageFile()
    ' Each line is the flag ("True" or "False"), the current time, " | " and the message; the
    ' bDontBlinkIcon argument plays no part in it.
    Headers.tsoTrace.Writeline(CStr(bShowMessage) & " " & Now & " | " & sMessage)
  End Sub

  Public Sub CreateFolders(ByRef s As String)
    ' CreateDirectory also creates any missing parent folders.
    If Not Directory.Exists(s) Then
      Directory.CreateDirectory(s)
    End If
  End Sub

End Module
