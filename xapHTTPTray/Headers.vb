''' <summary>
''' The state the library's parts share: the application and its host's callback, the servers,
''' the tray, the xAP engine, the SMTP sockets and the ini cache.
''' </summary>
Module Headers
    Public hs As Application
    Public oCallback As Object
    Public DebugLog As Boolean
    Public bTCPDebug As Boolean
    Public TCPtso As tsoNet
    Public tsoTrace As tsoNet
    Public gHeaderLinks As String
    Public gShutdown As Boolean
    Public gHTTPPort As String
    Public gLoginUserName As String
    Public gLoginPassword As String

    Public oHTTPServer As HTTPServer
    Public oTray As TraySetup
    Public oXap As xAP2
    Public oSMTPServer As Listen
    Public ListenErrorTimer As Timers.Timer

    Public gServerPath As String
    Public gServerPluginPath As String
    Public gSMTPPort As String
    Public gOnConnectResponse As Boolean
    Public iNumberofOpenSMTPSockets As Integer
    Public oSMTPSocket() As WinsockArray

    ' The ini cache: four arrays that share one index, up to LastIniUbound.
    Public LastIniDate() As Date
    Public LastIniFile() As String
    Public LastIniObject() As IniTool
    Public LastIniSave() As Boolean
    Public LastIniUbound As Short

    Public Sub TCPtsoWriteLine(ByVal sText As String)
        If Not TCPtso Is Nothing Then TCPtso.Writeline(Now & " " & sText)
    End Sub
End Module

Module xapAppModule
    ' Set by Application.Startup from the host's PluginName property.
    Public PLUGIN_NAME As String
    Public PLUGIN_DEBUG As String
End Module

Public Class xapQueuedMessage
    Public MsgTarget As String
    Public MsgClass As String
    Public MsgSection As String
    Public MsgData As String
    Public MsgUID As String
    Public MsgSubAddress As String
End Class
