Imports System.IO
Public Class Application

#Region "Startup and Shutdown Routines"

    Public bStatus As Boolean
    Dim bBusyWithReceivedMessage As Boolean = False

    Private XapSendCollection As New Collection     'QueueIn

    Private Const INI_READ As Boolean = False
    Private Const INI_WRITE As Boolean = True

    Sub New()

        ' Gives the Headers module a reference back to this instance.
        Headers.hs = Me

    End Sub

    Public Sub Startup(ByVal Callback As Object)
        ' Receives startup msg from HS2
        ' Initializes xAP engine and GUI
        ' Starts the receiving and broadcast of xAP messages

        Headers.oCallback = Callback
        Try

            PLUGIN_NAME = CStr(oCallback.GetProperty("PluginName"))
            PLUGIN_DEBUG = PLUGIN_NAME & "_Debug"

            ' Setup folder locations etc, before the log and the ini files are used
            If gHomeseerPath Is Nothing Then InitXap()

            ' Val gives 0 for missing or non-numeric text, so debug logging is then off.
            DebugLog = CInt(Val(oCallback.GetProperty("Debug"))) <> 0

            If DebugLog Then hsWritelog(PLUGIN_DEBUG, "Startup Assembly Version =" & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)

            bTCPDebug = (CInt(Val(oCallback.GetProperty("TCPDebug"))) <> 0)

            gHeaderLinks = oCallback.getProperty("HeaderLinks")

            ' The TCP debug writer is created only once, even if Startup runs again.
            If bTCPDebug And TCPtso Is Nothing Then
                ' Now is turned into text by the current culture, so "/", ":" and "," are replaced
                ' to get a usable file name.
                Dim sfile As String = gHomeseerPath & "\Data\" & PLUGIN_NAME & "\" & PLUGIN_NAME & "_TCPServerDebug" & Replace(Replace(Replace(Now, "/", "_"), ":", "_"), ",", "") & ".txt"

                If System.IO.File.Exists(sfile) Then System.IO.File.Delete(sfile)

                TCPtso = New tsoNet(sfile)

            End If

            gXAPReady = False
            bBusyWithReceivedMessage = False

            gShutdown = False

            gInterfaceAddress = hs.GetIniSetting("Interface", "InterfaceAddress", "Default", "branelorXap.ini")
            gBroadcastAddress = hs.GetIniSetting("Interface", "BroadcastAddress", "Default", "branelorXap.ini")
            gLoginUserName = hs.GetIniSetting("Interface", "LoginUserName", "", "branelorXap.ini")
            gLoginPassword = hs.GetIniSetting("Interface", "LoginPassword", "", "branelorXap.ini")

            gHTTPPort = CStr(oCallback.GetProperty("HTTPPort"))

            If oHTTPServer Is Nothing Then oHTTPServer = New HTTPServer

            gXapUID = CStr(oCallback.GetProperty("XAPUID"))
            ' Normalises the UID. With one or two colon parts it becomes first part & ":0000",
            ' e.g. "FF.1234:56" gives "FF.1234:0000". Three or more parts are left alone.
            Dim aXapUID() As String = Split(gXapUID, ":")
            If UBound(aXapUID) <= 1 Then gXapUID = aXapUID(0) & ":0000"
            ' This tests the first segment of the value as supplied, not the result above. Without
            ' a "." at position 3 (e.g. "ABC.12") the whole UID becomes "FF.0000:0000".
            If InStr(aXapUID(0), ".") <> 3 Then gXapUID = "FF.0000:0000"
            gPort3639 = Val(oCallback.GetProperty("port3639"))

            oTray = New TraySetup
            oTray.Tray_Load()

            oXap = New xAP2
            With oXap
                .XapUID = gXapUID

                .XapSource = oCallback.GetProperty("XapSource")
                .BroadcastAddress = gBroadcastAddress
                .InterfaceAddress = gInterfaceAddress
                .FilterHeartbeats = True   ' default - set to False to catch all Heartbeat messages if required
                Dim iReturn As Integer = .Init
                ' Init returns the port in use on success and zero or less on error. On error
                ' gXAPReady stays False, so SendXap keeps queueing.
                If iReturn <= 0 Then
                    hsWritelogFile(PLUGIN_NAME, "xAP Init Error " & Str(iReturn) & " occurred")
                Else
                    oXap.StartHeartbeat()
                    gXAPReady = True
                    hsWritelog(PLUGIN_NAME, "Using xAP port " & Str(iReturn))
                End If
            End With


            gServerPath = gHomeseerPath & "\HTML"
            gServerPluginPath = gServerPath & "\" & PLUGIN_NAME & "\"

            gSMTPPort = oCallback.GetProperty("SMTPPort")
            ' The SMTP listener starts only when an SMTPPort property is supplied.
            If gSMTPPort <> "" Then
                gOnConnectResponse = (Val(oCallback.GetProperty("OnConnectResponse")) <> 0)
                oSMTPServer = New Listen
                oSMTPServer.SMTPServer_Load()
            End If
        Catch ex As Exception
            hsWritelogFileEx(PLUGIN_NAME, "Startup", ex.Message)
        End Try
        Return
    End Sub

    Public Function GetAppPath() As String
        ' allow client to find out where technology application folder is
        If gHomeseerPath Is Nothing Then InitXap()
        Return gHomeseerPath
    End Function

    Public Function GetThisComputer() As String
        If gThisComputer Is Nothing Then InitXap()
        Return gThisComputer
    End Function

    Public Function LANIP() As String
        ' Share xAP module function to provide this LAN's internal network address
        Return oXap.LANIP
    End Function

    Public Sub Shutdown()
        ' Terminates the xAP engine
        Try
            ' Dirty ini files are written before the objects are released, so cached settings
            ' reach disk.
            FlushIniCache()
            oXap = Nothing
            ListenErrorTimer = Nothing
            oSMTPServer = Nothing
            oHTTPServer = Nothing

            oTray = Nothing
        Catch ex As Exception

        End Try

    End Sub

    Public Sub ActivateTray(ByVal sText As String)
        oTray.ActivateTray(sText)
    End Sub

    Public Sub DeActivateTray(ByVal sText As String)
        oTray.DeActivateTray(sText)
    End Sub

    Public Sub HideTray()

        oTray.HideTray()

    End Sub

#End Region

#Region "xAP message functions"

    Public Sub SendXap(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String, Optional ByRef sSubaddress As String = "", Optional ByRef sUIDIn As String = "")
        'send DEFINITIVE message
        Try

            Dim cQueue As xapQueuedMessage
            Dim MsgUID As String
            ' An empty sUIDIn means the message goes out under this plug-in's own UID.
            If sUIDIn = "" Then MsgUID = gXapUID Else MsgUID = sUIDIn

            If DebugLog Then hsWritelogFile(PLUGIN_DEBUG, "SendXap Ready=" & gXAPReady & ", QueueDepth=" & XapSendCollection.Count)

            ' Until Init has succeeded, messages are held in XapSendCollection instead of reaching
            ' oXap.
            If gXAPReady Then
                'See if we have any messages sitting around outstanding & ready to send
                If XapSendCollection IsNot Nothing Then
                    If XapSendCollection.Count > 0 Then
                        ' Queued messages go out before the new one so the send order is kept. The
                        ' queue only drains on a later SendXap call made once the engine is ready.
                        For Each cQueue In XapSendCollection
                            With cQueue
                                oXap.SendXap(.MsgTarget, .MsgClass, .MsgSection, .MsgData, .MsgSubAddress, .MsgUID)
                            End With
                        Next
                        cQueue = Nothing
                        ' The Collection is replaced after the loop rather than emptied while it
                        ' is enumerated, because changing a Collection inside For Each throws.
                        XapSendCollection = New Collection
                    End If
                End If

                oXap.SendXap(sTarget, sClass, sSection, sData, sSubaddress, MsgUID)
            Else
                'need to push message into collection for sending in due course
                cQueue = New xapQueuedMessage
                With cQueue
                    .MsgTarget = sTarget
                    .MsgClass = sClass
                    .MsgSection = sSection
                    .MsgData = sData
                    .MsgUID = MsgUID
                    .MsgSubAddress = sSubaddress
                End With
                XapSendCollection.Add(cQueue)
            End If
        Catch ex As Exception
            hsWritelogFileEx(PLUGIN_NAME, "SendXap  " & sData, ex.Message)
        End Try


    End Sub

    Public Sub SendXapFile(ByVal sFilename As String)
        'sends the specified file to xAP

        If gXAPReady Then

            Dim sData As String
            sData = gHomeseerPath & "\xAP\" & sFilename
            If File.Exists(sData) Then

                ' FileShare.ReadWrite lets the file be read while another process has it open for
                ' writing.
                Using FileToLoad As New FileStream(sData, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using sr As StreamReader = New StreamReader(FileToLoad)
                        ' Carriage returns are stripped so only line feeds end each line sent to
                        ' the socket.
                        oXap.SendToSocket(Replace(sr.ReadToEnd, vbCr, ""))
                        sr.Close()
                    End Using
                    FileToLoad.Close()
                End Using


            End If
        End If

    End Sub

    Public Sub SendXapMessage(ByVal sMessage As String)
        ' Push a formatted text message to xAP Port
        If gXAPReady Then oXap.SendToSocket(Replace(sMessage, vbCr, ""))
    End Sub

#End Region

#Region "xAP handler routines"

    Public Sub onMessage()
        ' Message received from xAP process.
        '
        ' Obtain the whole message and scan for confirmation, error or request 
        ' Route the message for handling by the appropriate plugin via the Main interface
        '***********************************
        Dim sMessage As String
        Try
            ' Re-entrancy guard: a call that arrives while the buffer is still being drained
            ' returns at once, and the running loop picks up its message.
            If bBusyWithReceivedMessage Then Exit Sub
            bBusyWithReceivedMessage = True

            ' Any non-empty seed makes the loop body run at least once; it stops at the first
            ' empty string GetMessage returns.
            sMessage = "x" ' dummy to start things off
            Do Until sMessage = ""
                ' pick up all the lines in the reply buffer
                sMessage = oXap.GetMessage  'there may be more than one message so be tolerant

                If sMessage <> "" Then ReadMessage(sMessage)
            Loop

            bBusyWithReceivedMessage = False
        Catch ex As Exception
            ' A message that failed must not keep the later ones out.
            bBusyWithReceivedMessage = False
            hsWritelogFileEx(PLUGIN_NAME, "Main OnMessage", ex.Message)
        End Try

    End Sub

#End Region

#Region "Writelog and Write XAP messages to File"


    Public Function XapSource() As String
        Return oXap.XapSource
    End Function


    Public Sub Writelog(ByRef s1 As String, ByRef s2 As String)
        ' kludge for calling plugin filenames
        hsWritelog(s1, s2)
    End Sub


    Public Sub WritelogFile(ByRef s1 As String, ByRef s2 As String)
        ' kludge for calling plugin filenames
        hsWritelogFile(s1, s2)
    End Sub

    Public ReadOnly Property MessageFile() As String
        Get
            Return gMessageFile
        End Get
    End Property

#End Region

#Region "Ini File Caching Functions"


    Public Sub ClearIniSection(ByRef group As String, ByRef sFile As String)
        'clears everything from section group in ini cache including the section name
        Try
            'look for buffer object used last time around
            LastIniObject(FindIniFile(sFile, False)).RemoveSection(group)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ClearINISection ", ex.Message)
        End Try

    End Sub
    Private Function FindIniFile(ByRef sIniFile As String, ByRef bWrite As Boolean) As Short
        Dim sFilePlusPath As String = ""

        Try
            If sIniFile = "False" Then sIniFile = sIniFile
            'Clean up the file path if needed
            Dim sTempFile As String = LCase(sIniFile)
            sFilePlusPath = gHomeseerPath & "\Config\" & sIniFile

            'Find the ini file, if already buffered 
            Dim iIndex As Short
            For iIndex = 0 To LastIniUbound
                If LastIniFile(iIndex) = sTempFile Then

                    Dim dModifiedTime As DateTime = If(System.IO.File.Exists(sFilePlusPath), FileDateTime(sFilePlusPath), LastIniDate(iIndex))
                    ' A file changed on disk since it was cached is reloaded, and the new time is
                    ' recorded.
                    If dModifiedTime > LastIniDate(iIndex) Then
                        'update our time stamp and re-read the file
                        LastIniDate(iIndex) = dModifiedTime
                        ' In write mode the reload is skipped, since it would replace keys written
                        ' to the cache but not yet flushed.
                        If bWrite = False Then   'only load it when we aren't going to write to it
                            LastIniObject(iIndex).Load(sFilePlusPath)
                        End If
                    End If
                    Return iIndex
                End If
            Next

            'Didn't find the file in our cache...increase ubound of cache and add it in
            LastIniUbound += 1

            ' All four parallel arrays must grow together because they share one index.
            ReDim Preserve LastIniDate(LastIniUbound)
            ReDim Preserve LastIniFile(LastIniUbound)
            ReDim Preserve LastIniObject(LastIniUbound)
            ReDim Preserve LastIniSave(LastIniUbound)

            ' The dirty flag starts False, so FlushIniCache will not save this file until
            ' SaveINISetting marks it.
            LastIniSave(LastIniUbound) = False  'we haven't written anything to this one yet

            If System.IO.File.Exists(sFilePlusPath) Then
                LastIniDate(LastIniUbound) = FileDateTime(sFilePlusPath)
            Else
                ' A file that does not exist yet gets the current time, so a later file on disk
                ' with an older time will not be reloaded over the cache.
                LastIniDate(LastIniUbound) = Now
            End If

            LastIniFile(LastIniUbound) = sTempFile

            LastIniObject(LastIniUbound) = New IniTool
            LastIniObject(LastIniUbound).Load(sFilePlusPath)

            Return LastIniUbound

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "FindIniFile " & sFilePlusPath, ex.Message)

        End Try

    End Function

    Public Sub FlushIniCache()
        'Loads all dirty ini files out to disk
        Dim uCount As Short

        For uCount = 0 To LastIniUbound
            ' Only entries marked dirty are saved, and the flag is cleared so the next flush skips
            ' them.
            If LastIniSave(uCount) Then
                LastIniObject(uCount).Save()
                LastIniSave(uCount) = False
            End If
        Next

    End Sub

    Public Function GetINISection(ByRef group As String, ByRef sFile As String) As String
        'returns the entire ini section as an ENTER/Equals string
        Try
            Dim oFS As New FastString
            ' Find the ini file, loading if necessary
            Dim file_index As Short = FindIniFile(sFile, False)

            Dim aSection As String() = LastIniObject(file_index).Keys(group)

            If aSection Is Nothing Then
                Return ""
            Else
                With oFS
                    ' An empty section comes back as a single empty key and is treated like a
                    ' missing one.
                    If UBound(aSection) = 0 And aSection(0) = "" Then Return ""
                    Dim key As String
                    For x As Integer = 0 To UBound(aSection)
                        key = LastIniObject(file_index).Read(group, aSection(x), "")
                        ' Each pair is prefixed with Chr(0), and Mid drops the leading one. Keys
                        ' a=1 and b=2 give "a=1" & Chr(0) & "b=2".
                        .Add(Chr(0))
                        .Add(aSection(x))
                        .Add("=")
                        .Add(key)
                    Next
                    Return Mid(oFS.Value, 2)
                End With
            End If

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "GetINISection " & group, ex.Message)
            Return ""
        End Try
        'we don't reveal the internal ini buffer to the world
    End Function
    Public Function GetIniSetting(ByRef group As String, ByRef Key As String, ByRef [default] As String, ByRef sFile As String) _
                                                                                                                     As String
        'Returns the setting for group and key or default if none present.
        Try
            Dim file_index As Short = FindIniFile(sFile, False)

            ' The index is range-checked before use, and "" is returned instead of the default
            ' when it is out of range.
            If file_index >= 0 And file_index <= UBound(LastIniObject) Then
                Return LastIniObject(file_index).Read(group, Key, [default])
            Else
                hsWritelog(PLUGIN_NAME, "Attempting to read from .ini file " & sFile & ", Index returned is " & file_index & _
                           " and buffer .ini max index is " & UBound(LastIniObject))
                Return ""
            End If

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "GetIniSetting ", ex.Message)
            Return ""
        End Try
        'we don't reveal the internal ini buffer to the world



    End Function


    Public Sub SaveINISetting(ByRef group As String, ByRef Key As String, ByRef Value As String, ByRef sFile As String)
        'Name value pair are stored in group and .ini file.
        ' Sets the value for group and key.  Creates new section & Key if needed.  Value is saved.

        Try
            Dim file_index As Short = FindIniFile(sFile, True)


            LastIniObject(file_index).WriteKey(group, Key, Value)
            ' The value only changes the cache here; it reaches disk on FlushIniCache.
            LastIniSave(file_index) = True

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SaveIniSetting ", ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' iPosition is 1-based: StringItem("a,b,c", 2, ",") gives "b". A position past the last item
    ''' returns "".
    ''' </summary>
    Public Function StringItem(ByRef sString As String, ByRef iPosition As Short, ByRef sDelimiter As String) As String
        'Returns a specific item from our string
        If sString = "" Then
            Return ""
        Else
            StringItem = ""
            Dim aTemp() As String = Split(sString, sDelimiter)
            If UBound(aTemp) >= iPosition - 1 Then
                Return aTemp(iPosition - 1)
            End If
        End If
    End Function
#End Region
    Public Function FormatCell(ByVal p1 As String, ByRef p2 As String, ByRef p3 As String, ByRef p4 As String) As String
        'Set up a cell for inclusion in a row
        FormatCell = XFormatCell(p1, p2, p3, p4)

    End Function

    Public Function CustomHeader(ByRef oRequest As Request, ByRef s1 As String, ByRef s2 As String, ByRef s3 As String, ByRef s4 As String, ByRef s5 As String, ByRef s6 As String, ByRef s7 As String, ByRef s8 As String, _
                                        ByRef s9 As String, ByRef s10 As String, ByRef s11 As String) As String

        Try

            Return XCustomHeader(oRequest, s1, s2, s3, s4, s5, s6, s7, s8, s9, s10, s11)

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "CustomHeader: ", ex.Message)
            Return ""
        End Try
    End Function


    Public Function CustomFooter(ByVal sFooterTitle As String) As String

        Return Xcustomfooter(sFooterTitle)

    End Function
End Class
