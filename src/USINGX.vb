' Fills '#' placeholders in message templates. using1I and using1S fill the first run of
' consecutive '#', and using2I and using2S also fill the next run after it. A run sets the field
' width; a longer value gets spaces inserted before the run, so the rest of the text shifts right.
' Integers are written right-aligned through an '@' format of the field width, and strings are
' written from the start of the run. The Short overloads only widen their arguments and delegate.
Imports Microsoft.VisualBasic.Compatibility
Module USINGX
    Public Function using1I16(ByVal u As String, ByVal p1 As Short) As String
        using1I16 = using1I(u, p1)
    End Function
    Public Function using1I(ByVal u As String, ByVal p1 As Integer) As String

        Dim r As String
        Dim temp As String
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer

        r = u
        i1 = InStr(u, "#")
        i2 = 1
        If i1 = 0 Then
            using1I = r
        Else
            ' "#"
            For i3 = i1 + 1 To Len(u)
                ' Counts the run length by checking each following position for '#'; counting
                ' stops at the first other character.
                If InStr(i3, u, "#") <> i3 Then Exit For
                i2 = i2 + 1
            Next i3
            ' Gives the number's width without the leading blank that Str puts before positives;
            ' e.g. 123 needs 3 and -5 needs 2.
            i3 = Len(LTrim(Str(p1)))
            If i3 > i2 Then
                Dim l As Integer
                l = i3 - i2
                temp = r
                ' For example, 'Wert: ## Ende' with 123 has a run of 2, so one space is inserted
                ' before the run and the 3 characters from i1 become '123', giving 'Wert: 123
                ' Ende'.
                r = Mid(temp, 1, i1 - 1) & Space(l) & Mid(temp, i1)
                i2 = i3
            End If
            ' The '@' placeholders right-align, so 7 in a run of 3 becomes two spaces followed by
            ' 7.
            Mid(r, i1, i2) = VB6.Format(p1, StringS("@", i2))
            using1I = r
        End If
    End Function

    Public Function using1S(ByVal u As String, ByVal p1 As String) As String

        Dim r As String
        Dim temp As String
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer

        r = u
        i1 = InStr(u, "#")
        i2 = 1
        If i1 = 0 Then
            using1S = r
        Else
            ' "#"
            For i3 = i1 + 1 To Len(u)
                If InStr(i3, u, "#") <> i3 Then Exit For
                i2 = i2 + 1
            Next i3
            i3 = Len(p1)
            If i3 > i2 Then
                Dim l As Integer
                l = i3 - i2
                temp = r
                r = Mid(temp, 1, i1 - 1) & Space(l) & Mid(temp, i1)
                i2 = i3
            End If
            ' The Mid statement replaces only as many characters as p1 has, so a shorter string
            ' leaves the rest of the run in place; e.g. 'ab' into '###' gives 'ab#'.
            Mid(r, i1, i2) = p1
            using1S = r
        End If
    End Function

    Public Function using2I16(ByVal u As String, ByVal p1 As Short, ByVal p2 As Short) As String
        using2I16 = using2I(u, p1, p2)
    End Function
    Public Function using2I(ByVal u As String, ByVal p1 As Integer, ByVal p2 As Integer) As String
        Dim r As String
        Dim temp As String
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim i6 As Integer


        r = u
        i1 = InStr(u, "#")
        i2 = 1
        If i1 = 0 Then
            using2I = r
            Exit Function
        Else
            ' "#"
            For i3 = i1 + 1 To Len(u)
                ' When the loop stops at a position that is not '#', i4 is the next '#' after it,
                ' which is the start of the second run, or 0 if there is none.
                i4 = InStr(i3, u, "#")
                If i4 <> i3 Then Exit For
                i2 = i2 + 1
            Next i3
            ' A run that ends the template has no second run after it.
            If i3 > Len(u) Then i4 = 0
            i3 = Len(LTrim(Str(p1)))
            If i3 > i2 Then
                Dim l As Integer
                l = i3 - i2
                ' The second run moves right by the spaces inserted before the first run.
                If i4 > 0 Then i4 = i4 + l
                temp = r
                r = Mid(temp, 1, i1 - 1) & Space(l) & Mid(temp, i1)
                i2 = i3
            End If
            Mid(r, i1, i2) = VB6.Format(p1, StringS("@", i2))
        End If

        '... No Check in 2.Value
        '... First Value
        i5 = i4
        i6 = 1
        ' i5 is either 0 or after the first run, so this returns only when there is no second run.
        If i5 < i1 Then
            using2I = r
            Exit Function
        End If

        '... Second Value
        For i3 = i5 + 1 To Len(r)
            i4 = InStr(i3, r, "#")
            If i4 <> i3 Then Exit For
            i6 = i6 + 1
        Next i3
        i3 = Len(LTrim(Str(p2)))
        If i3 > i6 Then
            Dim l As Integer
            l = i3 - i6
            temp = r
            r = Mid(temp, 1, i5 - 1) & Space(l) & Mid(temp, i5)
            i6 = i3
        End If
        Mid(r, i5, i6) = VB6.Format(p2, StringS("@", i6))

        using2I = r
    End Function

    Public Function using2S(ByVal u As String, ByVal p1 As String, ByVal p2 As String) As String

        Dim r As String
        Dim temp As String
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim i6 As Integer

        r = u
        i1 = InStr(u, "#")

        i2 = 1
        If i1 = 0 Then
            using2S = r
            Exit Function
        Else
            ' "#"
            For i3 = i1 + 1 To Len(u)
                i4 = InStr(i3, u, "#")
                If i4 <> i3 Then Exit For
                i2 = i2 + 1
            Next i3
            ' A run that ends the template has no second run after it.
            If i3 > Len(u) Then i4 = 0
            i3 = Len(p1)
            If i3 > i2 Then
                Dim l As Integer
                l = i3 - i2
                If i4 > 0 Then i4 = i4 + l
                temp = r
                r = Mid(temp, 1, i1 - 1) & Space(l) & Mid(temp, i1)
                i2 = i3
            End If
            Mid(r, i1, i2) = p1
        End If

        '... No Check in 2.Value
        '... First Value
        i5 = i4
        i6 = 1
        If i5 < i1 Then
            using2S = r
            Exit Function
        End If

        '... Second Value
        For i3 = i5 + 1 To Len(r)
            i4 = InStr(i3, r, "#")
            If i4 <> i3 Then Exit For
            i6 = i6 + 1
        Next i3
        i3 = Len(p2)
        If i3 > i6 Then
            Dim l As Integer
            l = i3 - i6
            temp = r
            r = Mid(temp, 1, i5 - 1) & Space(l) & Mid(temp, i5)
            i6 = i3
        End If
        Mid(r, i5, i6) = p2

        using2S = r
    End Function

End Module
