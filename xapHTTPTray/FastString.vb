''' <summary>
''' Collects text in one StringBuilder: Add appends pieces, Value returns everything joined so far,
''' and Reset_Renamed empties the buffer so it can be reused.
''' </summary>
Public Class FastString
    Dim oString As New System.Text.StringBuilder
    Private Sub Class_Initialize_Renamed()
    End Sub
    Public Sub Reset_Renamed()
        ' Remove is skipped when the buffer is already empty; otherwise Remove(0, Length) clears
        ' all text and keeps the same builder.
        If oString.Length > 0 Then
            oString.Remove(0, oString.Length)
        End If
    End Sub
    ReadOnly Property Value() As String
        Get
            Value = oString.ToString
        End Get
    End Property
    Public Sub Add(ByVal strValue As String)
        ' Appending Nothing adds no text.
        oString.Append(strValue)
    End Sub

End Class
