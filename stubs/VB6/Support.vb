' Stand-in for the VB6 compatibility library (not to be had here): Format only, with VB6's date
' and time format letters (h, n, s, d, m, y, AMPM); "m" after an hour or before seconds is minutes.
Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Module Support
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If Not TypeOf Expression Is Date Then Return Strings.Format(Expression, Style)
            Dim bAMPM As Boolean = InStr(Style, "AMPM", CompareMethod.Text) > 0 Or InStr(Style, "AM/PM", CompareMethod.Text) > 0
            Dim sPattern As New Text.StringBuilder
            Dim sLast As Char = " "c
            Dim i As Integer = 0
            Do While i < Style.Length
                If UCase(Mid(Style, i + 1, 4)) = "AMPM" Or UCase(Mid(Style, i + 1, 5)) = "AM/PM" Then
                    sPattern.Append("tt")
                    i += If(UCase(Mid(Style, i + 1, 4)) = "AMPM", 4, 5)
                    Continue Do
                End If
                Dim c As Char = Char.ToLower(Style(i))
                Dim n As Integer = 1
                Do While i + n < Style.Length AndAlso Char.ToLower(Style(i + n)) = c
                    n += 1
                Loop
                Select Case c
                    Case "y"c
                        ' A lone y gives a two-digit year in this stub, unlike VB6's Format, which
                        ' gives the day of the year.
                        sPattern.Append(If(n > 2, "yyyy", "yy"))
                    Case "m"c
                        If n < 3 And (sLast = "h"c Or Style.Substring(i + n).TrimStart(":"c, " "c).ToLower.StartsWith("s")) Then
                            sPattern.Append(New String("m"c, n))
                        Else
                            sPattern.Append(New String("M"c, Math.Min(n, 4)))
                        End If
                    Case "n"c
                        sPattern.Append(New String("m"c, Math.Min(n, 2)))
                    Case "d"c
                        sPattern.Append(New String("d"c, Math.Min(n, 4)))
                    Case "h"c
                        sPattern.Append(New String(If(bAMPM, "h"c, "H"c), Math.Min(n, 2)))
                    Case "s"c
                        sPattern.Append(New String("s"c, Math.Min(n, 2)))
                    ' Other letters, such as q and w, come out literally here, whereas VB6 gives
                    ' the quarter and the weekday number.
                    Case Else
                        For Each ch As Char In Style.Substring(i, n)
                            If Char.IsLetter(ch) Or ch = "\"c Then sPattern.Append("\"c)
                            sPattern.Append(ch)
                        Next
                End Select
                If Char.IsLetter(c) Then sLast = c
                i += n
            Loop
            Return CDate(Expression).ToString(sPattern.ToString)
        End Function
    End Module
End Namespace
