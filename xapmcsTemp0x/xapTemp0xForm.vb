' Hosts the plug-in as a hidden Windows form inside the xapHTTPTray application wrapper. Main runs
' the form. Its Load handler creates the wrapper, builds the xAP source from the computer name,
' stores the UID, calls Startup, initialises the device port and hides the form. Startup receives
' the form itself, whose public members supply properties, forward xAP messages to ReadMessage,
' act on tray menu picks and build web pages for requests.
Option Strict Off
Option Explicit On
Imports System
Imports Microsoft.VisualBasic
Imports xapHTTPTray
Imports System.Runtime.InteropServices


Friend Class xapTemp0xForm
    Inherits System.Windows.Forms.Form
    Public bStatus As Boolean
    Private bBusyWithReceivedMessage As Boolean

    <STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(My.Forms.xapTemp0xForm)
    End Sub
    ''' <summary>
    ''' The order matters. hs must exist before GetThisComputer, and PLUGIN_XAP_SOURCE and the UID
    ''' must be set before Startup, because GetProperty returns them. Since GetProperty("Instance")
    ''' gives "", a computer named PC1 yields the source "branelor.Temp0X.PC1".
    ''' </summary>
    Public Sub xapTemp0xForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Try
80:         bBusyWithReceivedMessage = False
90:         gShutdown = False
            'create the application wrapper
250:        hs = New xapHTTPTray.Application()
            'get my instance
            gThisComputer = hs.GetThisComputer
            'set source for filtering
            PLUGIN_XAP_SOURCE = "branelor.Temp0X." & gThisComputer & GetProperty("Instance")
            'get home directory
            gHomeseerPath = hs.GetAppPath()

            'moved here from xAPGlobal.ReadSettings, which is called once per sent xAP message
            Common.SetIniValue("UID", PLUGIN_XAP_UID)
            hs.Startup(Me)
            hs.ActivateTray("Initializing")

291:        Dim ErrorRet As Integer
            'init device port
            xapmcsTemp0x.Common.InitIO(ErrorRet)


            'find my form and hide it
300:        Me.Visible = False

            ' Reached only if nothing above threw. On an exception the tray stays in its
            ' "Initializing" state and the failure goes to the log file.
            hs.DeActivateTray("Temp0x Waiting")


        Catch ex As Exception
380:        Common.hsWritelogFileEx("xapmcsTemp0x", "Main Load", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Property names are matched case-insensitively through LCase, and any unlisted name returns
    ''' "". INI-backed values come from section Temp0x of xapmcsTemp0x.ini, using the default shown
    ''' when the key is absent, with all double quotes stripped.
    ''' </summary>
    Public Function GetProperty(ByVal sName As String) As Object
        Select Case LCase(sName)
            Case "pluginname" 'the name of your plug-in
                GetProperty = "xapmcsTemp0x"
            Case "traylist"
                GetProperty = New String() {"xapTemp0x", "xapTemp0x Comm", "xapTemp0x Messages", "Exit"}
            Case "xapsource" ' "vendor.device.instance"
                GetProperty = PLUGIN_XAP_SOURCE
            Case "instance" 'xap instance - if plugin supports multiple instances
                GetProperty = ""
            Case "xapuid"
                GetProperty = Replace(hs.GetIniSetting("Temp0x", "UID", PLUGIN_XAP_UID, "xapmcsTemp0x.ini"), Chr(34), "")
            Case "httpport"
                GetProperty = Replace(hs.GetIniSetting("Temp0x", "HTTPPort", PLUGIN_HTTP_PORT, "xapmcsTemp0x.ini"), Chr(34), "")
            Case "headerlinks"
                GetProperty = Replace(hs.GetIniSetting("Temp0x", "HeaderLinks", "xapmcsTemp0x\Links.htm", "xapmcsTemp0x.ini"), Chr(34), "")
            Case "debug"
                GetProperty = Replace(hs.GetIniSetting("Temp0x", "DebugLog", "0", "xapmcsTemp0x.ini"), Chr(34), "")
            Case "tcpdebug"
                GetProperty = Replace(hs.GetIniSetting("Temp0x", "TCPDebug", "0", "xapmcsTemp0x.ini"), Chr(34), "")
            Case "role"
                GetProperty = "Application"
            Case "roleform"
                GetProperty = "xapTemp0x"
            Case "trayicon"
                ' Returns two icons loaded from embedded resources by manifest name.
                GetProperty = New Object() {GetEmbeddedIcon("xapmcsTemp0x.xapTemp0x.ico"), GetEmbeddedIcon("xapmcsTemp0x.xapTemp0xActive.ico")}
            Case Else
                GetProperty = ""
        End Select

    End Function
    'gets files from internal sources
    Public Function GetEmbeddedIcon(ByVal strName As String) As Icon
        ' A resource name that is not embedded gives no stream, and the Icon constructor then
        ' throws.
        Return New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(strName))
    End Function
    'gets list of embedded resources
    Public Function GetListOfEmbeddedResources() As Array
        Dim thisAssembly As System.Reflection.Assembly
        thisAssembly = System.Reflection.Assembly.GetExecutingAssembly
        Return thisAssembly.GetManifestResourceNames()
    End Function
    Public Sub SetInternalValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
        ' Only writes aimed at xapmcsTemp0x.ini, section Temp0x (compared case-insensitively), are
        ' stored. All other writes are ignored.
        If LCase(sFile) = LCase("xapmcsTemp0x.ini") And LCase(sSection) = LCase("Temp0x") Then Common.SetIniValue(sKey, sValue)
    End Sub
    Public Sub xAPMessage(ByVal oXapMessage As XapMessage)
        ReadMessage(oXapMessage)
    End Sub
    'runs when the tray icon/menu is manipulated
    Public Sub TraySelection(ByVal iLine As Short)
        ' Indexes 0 to 3 open a browser on the local web server at gHTTPPort. Both 0 and 1 open
        ' the status page. The page paths use backslashes because SendPage matches "\stat",
        ' "\comm" and "\mess".
        Select Case iLine
            Case 0
                xapmcsTemp0x.Common.ShellExecute(0, vbNullString, "Iexplore", "http://localhost:" & xapmcsTemp0x.Common.gHTTPPort & "\stat", vbNullString, 1)
            Case 1
                xapmcsTemp0x.Common.ShellExecute(0, vbNullString, "Iexplore", "http://localhost:" & xapmcsTemp0x.Common.gHTTPPort & "\stat", vbNullString, 1)
            Case 2
                xapmcsTemp0x.Common.ShellExecute(0, vbNullString, "Iexplore", "http://localhost:" & xapmcsTemp0x.Common.gHTTPPort & "\comm", vbNullString, 1)
            Case 3
                xapmcsTemp0x.Common.ShellExecute(0, vbNullString, "Iexplore", "http://localhost:" & xapmcsTemp0x.Common.gHTTPPort & "\mess", vbNullString, 1)
            Case 4
                ' The shutdown steps run in this order because End stops the process at once. The
                ' shutdown flag and sensor save happen first, and the INI cache is flushed before
                ' the wrapper is released.
                hs.HideTray()
                gShutdown = True
                CommPort.SaveSensors()
                hs.FlushIniCache()
                hs = Nothing
                End
        End Select
    End Sub

    'Don't return an empty (non-)string
    Public Function SendPage(ByVal oRequest As Request, ByRef sPage As String) As String
        ' Starts empty so that every unmatched page returns "" rather than Nothing.
        Dim sPageText As String = ""
        ' Only the first five characters pick the page, so "\stat?x=1" shows the status page.
        ' sPage must be at least five characters long or Substring throws. "\tray", "\help" and
        ' unmatched pages return the empty sPageText.
        Select Case sPage.Substring(0, 5)
            Case "\stat"
                sPageText = StatusASP.StatusPage(oRequest)
            Case "\tray"
            Case "\comm"
                sPageText = MessageASP.CommPage(oRequest)
            Case "\mess"
                sPageText = MessageASP.MessagePage(oRequest)
            Case "\help"
        End Select
        Return sPageText

    End Function

End Class
