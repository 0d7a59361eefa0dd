' Stand-in for Microsoft.VisualBasic.Compatibility.dll (VB6.Format, MousePointerConstants): VB6's Format with "@" placeholders.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ''' <summary>
        ''' VB6 Format. A style with "@" placeholders fills them from the right with the characters of
        ''' the value (spaces where the value is shorter; a longer value keeps its extra characters in
        ''' front), so Format(5, "@@@") = "  5". Any other style goes to Microsoft.VisualBasic's Format.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Dim s, r As String
            Dim i, k As Integer
            If Style Is Nothing OrElse Style.IndexOf("@"c) < 0 Then
                Return Global.Microsoft.VisualBasic.Strings.Format(Expression, Style)
            End If
            If Expression Is Nothing OrElse IsDBNull(Expression) Then
                s = ""
            Else
                s = CStr(Expression)
            End If
            r = ""
            k = s.Length
            For i = Style.Length - 1 To 0 Step -1
                If Style.Chars(i) = "@"c Then
                    If k > 0 Then
                        k = k - 1
                        r = s.Chars(k) & r
                    Else
                        r = " " & r
                    End If
                Else
                    r = Style.Chars(i) & r
                End If
            Next
            ' Characters that found no placeholder stand before the first one.
            If k > 0 Then
                i = Style.IndexOf("@"c)
                r = r.Substring(0, i) & s.Substring(0, k) & r.Substring(i)
            End If
            Return r
        End Function

    End Module

    ''' <summary>
    ''' VB6 mouse pointer values (as FUNCTIONS1.ScreenMousePointer takes them).
    ''' </summary>
    Public Enum MousePointerConstants
        vbDefault = 0
        vbHourglass = 11
    End Enum

End Namespace
