Imports System.Net

''' <summary>
''' Listens on gHTTPPort for every host name and hands each request to an HttpWorker; each worker
''' queues the next one.
''' </summary>
Public Class HTTPServer
    Private oListener As HttpListener

    Public Sub New()
        Try
            oListener = New HttpListener
            oListener.Prefixes.Add("http://*:" & gHTTPPort & "/")
            oListener.AuthenticationSchemeSelectorDelegate = AddressOf AuthenticationSchemesForClient
            oListener.Start()
            Dim oWorker As New HttpWorker
            oListener.BeginGetContext(AddressOf oWorker.Handle, oListener)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HTTPServer port " & gHTTPPort, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Anonymous for a client on this machine or its subnets, Basic for the others.
    ''' </summary>
    Public Shared Function AuthenticationSchemesForClient(ByVal request As HttpListenerRequest) As AuthenticationSchemes
        If IPAddress.IsLoopback(request.RemoteEndPoint.Address) OrElse LocalSubnetChecker.CheckIsLocalSubnet(request.LocalEndPoint.Address, request.RemoteEndPoint.Address) Then
            Return AuthenticationSchemes.Anonymous
        End If
        Return AuthenticationSchemes.Basic
    End Function
End Class

''' <summary>
''' The query string and a url-encoded form body of one request.
''' </summary>
Public Class Request
    Private oValues As New Specialized.NameValueCollection(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal iUnused As Integer)
    End Sub

    Public Sub GetRequest(ByVal oContext As HttpListenerContext)
        AddValues(oContext.Request.Url.Query.TrimStart("?"c))
        If oContext.Request.HasEntityBody Then
            Using oReader As New IO.StreamReader(oContext.Request.InputStream, oContext.Request.ContentEncoding)
                AddValues(oReader.ReadToEnd)
            End Using
        End If
    End Sub

    Private Sub AddValues(ByVal sText As String)
        For Each sPair As String In Split(sText, "&")
            If sPair <> "" Then
                Dim aPair() As String = Split(sPair, "=", 2)
                oValues.Add(Decode(aPair(0)), If(UBound(aPair) > 0, Decode(aPair(1)), ""))
            End If
        Next
    End Sub

    Private Function Decode(ByVal s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+", " "))
    End Function

    ''' <summary>
    ''' The value sent under sName, or "".
    ''' </summary>
    Public Function Form(ByVal sName As String) As String
        If oValues(sName) Is Nothing Then Return ""
        Return oValues(sName)
    End Function
End Class

''' <summary>
''' The page pieces behind Application.FormatCell, CustomHeader and CustomFooter.
''' </summary>
Module PageFormat
    Public Function XFormatCell(ByVal sContent As String, ByVal sClass As String, ByVal sColspan As String, ByVal sAlign As String) As String
        Return "<td class='" & sClass & "' colspan='" & sColspan & "' align='" & sAlign & "'>" & sContent & "</td>"
    End Function

    ''' <summary>
    ''' Follows the caller's "&lt;html&gt;&lt;head&gt;": style sheet, background, title, the links
    ''' passed, the gHeaderLinks file when it exists, and a logo unless sBanner is NO_LOGO.
    ''' </summary>
    Public Function XCustomHeader(ByVal oRequest As Request, ByVal sTitle As String, ByVal s2 As String, ByVal sBackground As String, ByVal s4 As String, ByVal sStyleSheet As String, ByVal sLinks As String, ByVal s7 As String, ByVal s8 As String, _
                                  ByVal sBanner As String, ByVal s10 As String, ByVal s11 As String) As String
        Dim oFS As New FastString
        With oFS
            If sStyleSheet <> "" Then .Add("<link rel='stylesheet' type='text/css' href='/" & sStyleSheet & "'>")
            .Add("<title>" & PLUGIN_NAME & "</title></head>")
            .Add("<body bgcolor='" & sBackground & "'>")
            If sBanner <> "NO_LOGO" Then .Add("<img alt='xAP' src='/images/xap_logo.gif'>")
            .Add("<h3>" & sTitle & "</h3>")
            .Add(sLinks)
            If gHeaderLinks <> "" AndAlso IO.File.Exists(gServerPath & "\" & gHeaderLinks) Then .Add(IO.File.ReadAllText(gServerPath & "\" & gHeaderLinks))
            .Add("<br>")
            Return .Value
        End With
    End Function

    Public Function Xcustomfooter(ByVal sFooterTitle As String) As String
        Return "<br>" & sFooterTitle & "</body></html>"
    End Function
End Module
