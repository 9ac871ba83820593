Imports System.IO

''' <summary>
''' One ini file held in memory: [section] lines and key=value lines. Section and key names match
''' whatever their case; the file is only written by Save.
''' </summary>
Public Class IniTool
    Private sPath As String
    ''' <summary>
    ''' The outer dictionary and every inner one made by GetSection compare names with
    ''' OrdinalIgnoreCase, so "Main" and "MAIN" are the same section and "Port" and "port" are the
    ''' same key.
    ''' </summary>
    Private Sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub Load(ByVal sFile As String)
        sPath = sFile
        ' The sections are cleared and the path is kept even when the file does not exist, so a
        ' missing file loads as empty and a later Save creates it.
        Sections.Clear()
        If Not File.Exists(sFile) Then Exit Sub
        Dim oSection As Dictionary(Of String, String) = Nothing
        For Each sLine As String In File.ReadAllLines(sFile)
            sLine = Trim(sLine)
            If sLine.StartsWith("[") And sLine.EndsWith("]") Then
                ' A repeated header reuses the section it names, so its keys merge with the
                ' earlier ones.
                oSection = GetSection(Mid(sLine, 2, Len(sLine) - 2), True)
            ElseIf InStr(sLine, "=") > 0 And Not oSection Is Nothing Then
                Dim i As Integer = InStr(sLine, "=")
                ' The line splits at its first "=", and only the key is trimmed. For example, "a =
                ' b=c" gives key "a" and value " b=c". A later duplicate key overwrites the
                ' earlier one.
                oSection(Trim(Left(sLine, i - 1))) = Mid(sLine, i + 1)
            End If
        Next
    End Sub

    Public Sub Save()
        Dim sText As New System.Text.StringBuilder
        For Each kvSection As KeyValuePair(Of String, Dictionary(Of String, String)) In Sections
            sText.Append("[" & kvSection.Key & "]" & vbCrLf)
            For Each kvKey As KeyValuePair(Of String, String) In kvSection.Value
                sText.Append(kvKey.Key & "=" & kvKey.Value & vbCrLf)
            Next
        Next
        ' The whole file is rewritten from memory at the path given to Load, so lines that Load
        ' dropped are lost.
        File.WriteAllText(sPath, sText.ToString)
    End Sub

    Public Function Read(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        Dim oSection As Dictionary(Of String, String) = GetSection(sSection, False)
        If Not oSection Is Nothing AndAlso oSection.ContainsKey(sKey) Then Return oSection(sKey)
        Return sDefault
    End Function

    Public Sub WriteKey(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        ' GetSection creates a missing section, and the value stays in memory until Save.
        GetSection(sSection, True)(sKey) = sValue
    End Sub

    ''' <summary>
    ''' Nothing for a missing section, and one empty name for an empty one.
    ''' </summary>
    Public Function Keys(ByVal sSection As String) As String()
        Dim oSection As Dictionary(Of String, String) = GetSection(sSection, False)
        If oSection Is Nothing Then Return Nothing
        ' One empty name tells an existing but empty section apart from a missing section, which
        ' returns Nothing.
        If oSection.Count = 0 Then Return New String() {""}
        Return oSection.Keys.ToArray
    End Function

    Public Sub RemoveSection(ByVal sSection As String)
        ' Removing a section that does not exist does nothing.
        Sections.Remove(sSection)
    End Sub

    Private Function GetSection(ByVal sSection As String, ByVal bCreate As Boolean) As Dictionary(Of String, String)
        If Not Sections.ContainsKey(sSection) Then
            ' Lookups pass False, so reading never adds an empty section that Save would then
            ' write.
            If Not bCreate Then Return Nothing
            Sections(sSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If
        Return Sections(sSection)
    End Function
End Class
