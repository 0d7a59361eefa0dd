' Loads the numbered lines of one bracketed section of a text file into lg and checks that entries
' 1 to anz each appear exactly once. Option Compare Text makes the header match case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
Module LOAD_LG1
    Public Function LoadTextFile(ByVal f As String, ByVal LgExt As String, ByVal anz As Integer) As Boolean
        Dim FN As Integer
        Dim txt As String
        Dim searchs As String
        Dim l As Integer
        Dim akt As Integer
        Dim newakt As Integer
        Dim i As Integer
        Dim found1 As Boolean

        lg(0) = "Unused"

        For i = 1 To MAX_SZ
            lg(i) = ""
        Next i

        searchs = "[" & UCase(LgExt) & "]"

        FN = FreeFile()
        FileOpen(FN, f, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        While Not EOF(FN)
            txt = LineInput(FN)
            If found1 Then
                If Left(LTrim(txt), 1) = "[" Then Exit While
                ' Entry lines have a four-character number, '=' in column 5 and the text after it;
                ' e.g. '0012=Hello "x"' stores Hello x in lg(12), with all quotes removed.
                If Mid(txt, 5, 1) = "=" Then
                    newakt = Val(Mid(txt, 1, 4))
                    If newakt > 0 And newakt <= anz Then
                        ' An empty slot counts as unused, so an entry with empty text can repeat
                        ' without error and is later reported as missing.
                        If lg(newakt) = "" Then
                            lg(newakt) = Replace(Mid(txt, 6), """", "", 1, -1, CompareMethod.Text)
                        Else
                            FileClose(FN)
                            MsgBox1(using1S("Fehler in Datei: #.", f) & vbNewLine & using2S("Eintrag: '#=' im Abschnitt: '#' wurde doppelt gefunden.!", str0(newakt, 4), searchs), MsgBoxStyle.Exclamation, "")
                            LoadTextFile = False
                            Exit Function
                        End If
                    End If
                    ' akt tracks the highest number seen, including numbers above anz that were
                    ' not stored, so any such entry fails the count check below.
                    If newakt > akt Then akt = newakt
                End If
            Else
                ' The header must match the whole line, so leading or trailing spaces prevent a
                ' match.
                If txt = searchs Then found1 = True
            End If
        End While
        FileClose(FN)
        'check lines
        If akt <> anz Then
            MsgBox1(f & vbNewLine & using2S("hat # Textzeilen in Sektion: #.", CStr(akt), searchs) & vbNewLine & vbNewLine & using1I("Erwartet wurden aber # Textzeilen !", anz), MsgBoxStyle.Exclamation, "")
            LoadTextFile = False
        Else
            For l = 1 To anz
                If lg(l) = "" Then
                    MsgBox1(using1S("Fehler in Datei: #.", f) & vbNewLine & using2S("Eintrag: '#=' im Abschnitt: '#' wurde nicht gefunden.!", str0(l, 4), searchs), MsgBoxStyle.Exclamation, "")
                    LoadTextFile = False
                    Exit Function
                End If
            Next l
            LoadTextFile = True
        End If

    End Function
End Module
