' Stand-in for the HomeSeer host program, which is not on these machines: the two members the
' pages' HomeSeer header calls. CreateObject("Homeseer.Application") finds it by its ProgId.
<System.Runtime.InteropServices.ProgId("Homeseer.Application")>
Public Class HomeseerApplication
    Public Function GetIniSetting(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        Return sDefault
    End Function

    Public Function GetPageHeader(ByVal sTitle As String, ByVal s2 As String, ByVal s3 As String, ByVal b4 As Boolean, ByVal b5 As Boolean, ByVal b6 As Boolean, ByVal b7 As Boolean, ByVal b8 As Boolean) As String
        Return "<html><head><title>HomeSeer</title></head><body><button onClick=""location.href='/stat'"">Home</button><h3>" & sTitle & "</h3>"
    End Function
End Class
