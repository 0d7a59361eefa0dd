' Stand-in for kernel32.dll (Get/Write/DeletePrivateProfileString): the Windows INI-file calls on a managed INI parser.
'
' Arguments may end in Chr(0) (C strings); everything from the first Chr(0) on is dropped. Section and key
' names compare case-insensitively. Files are read as UTF-8 when they decode as such (with or without BOM),
' otherwise as ANSI (Windows-1252); a file is written back in the encoding it was read in, new files in
' UTF-8 without BOM, with CRLF line ends. '\' in paths becomes '/' where that is the separator.
Imports System.IO
Imports System.Text

Public Module PrivateProfile

    Private ReadOnly IniLock As New Object

    ''' <summary>
    ''' Copies the value of key in section (or lpDefault when the file, section or key is missing)
    ''' into lpReturnedString, cut to nSize - 1 characters and padded with Chr(0) to nSize; returns
    ''' the number of characters copied.
    ''' </summary>
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim lines As List(Of String)
        Dim enc As Encoding = Nothing
        Dim v As String
        Dim i As Integer
        If nSize <= 0 Then Return 0
        v = CStrZ(lpDefault).TrimEnd()
        SyncLock IniLock
            lines = ReadLines(CStrZ(lpFileName), enc)
            i = FindKey(lines, CStrZ(lpApplicationName), CStrZ(lpKeyName))
            If i >= 0 Then
                v = LineValue(lines(i))
                ' Windows drops one pair of enclosing quotation marks.
                If v.Length >= 2 AndAlso (v.Chars(0) = """"c Or v.Chars(0) = "'"c) AndAlso v.Chars(v.Length - 1) = v.Chars(0) Then
                    v = v.Substring(1, v.Length - 2)
                End If
            End If
        End SyncLock
        If v.Length > nSize - 1 Then v = v.Substring(0, nSize - 1)
        lpReturnedString = v.PadRight(nSize, ChrW(0))
        Return v.Length
    End Function

    ''' <summary>
    ''' Writes key=value into section, creating the file, section or key as needed. A lpString of
    ''' Nothing deletes the key. Returns nonzero on success.
    ''' </summary>
    Public Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim file As String = CStrZ(lpFileName)
        Dim section As String = CStrZ(lpApplicationName)
        Dim key As String = CStrZ(lpKeyName).Trim()
        Dim lines As List(Of String)
        Dim enc As Encoding = Nothing
        Dim i, s As Integer
        If file = "" Or section = "" Or key = "" Then Return 0
        Try
            SyncLock IniLock
                lines = ReadLines(file, enc)
                i = FindKey(lines, section, key)
                If lpString Is Nothing Then
                    If i < 0 Then Return 1
                    lines.RemoveAt(i)
                ElseIf i >= 0 Then
                    lines(i) = key & "=" & CStrZ(lpString)
                Else
                    s = FindSection(lines, section)
                    If s < 0 Then
                        lines.Add("[" & section & "]")
                        lines.Add(key & "=" & CStrZ(lpString))
                    Else
                        ' After the last non-blank line of the section.
                        i = s
                        For s = s + 1 To lines.Count - 1
                            If IsSectionLine(lines(s)) Then Exit For
                            If lines(s).Trim() <> "" Then i = s
                        Next
                        lines.Insert(i + 1, key & "=" & CStrZ(lpString))
                    End If
                End If
                WriteLines(file, lines, enc)
            End SyncLock
            Return 1
        Catch ex As IOException
            Return 0
        Catch ex As UnauthorizedAccessException
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' WritePrivateProfileString with a numeric lpString: 0 (NULL) deletes the key.
    ''' </summary>
    Public Function DeletePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As Integer, ByVal lpFileName As String) As Integer
        If lpString <> 0 Then Return 0
        Return WritePrivateProfileString(lpApplicationName, lpKeyName, Nothing, lpFileName)
    End Function

    ' The part before the first Chr(0); Nothing gives "".
    Private Function CStrZ(ByVal s As String) As String
        Dim i As Integer
        If s Is Nothing Then Return ""
        i = s.IndexOf(ChrW(0))
        If i >= 0 Then s = s.Substring(0, i)
        Return s
    End Function

    Private Function MapPath(ByVal file As String) As String
        If Path.DirectorySeparatorChar = "/"c Then file = file.Replace("\"c, "/"c)
        Return file
    End Function

    ' Reads the file's lines; a missing file gives no lines. enc receives the encoding to write back with.
    Private Function ReadLines(ByVal file As String, ByRef enc As Encoding) As List(Of String)
        Dim bytes As Byte()
        Dim text As String
        Dim result As New List(Of String)
        enc = New UTF8Encoding(False)
        file = MapPath(file)
        If file = "" OrElse Not System.IO.File.Exists(file) Then Return result
        bytes = System.IO.File.ReadAllBytes(file)
        If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
            enc = New UTF8Encoding(True)
            text = New UTF8Encoding(False, True).GetString(bytes, 3, bytes.Length - 3)
        Else
            Try
                text = New UTF8Encoding(False, True).GetString(bytes)
            Catch ex As DecoderFallbackException
                enc = Encoding.GetEncoding(1252)
                text = enc.GetString(bytes)
            End Try
        End If
        result.AddRange(text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10)))
        ' A final line end leaves one empty entry behind.
        If result.Count > 0 AndAlso result(result.Count - 1) = "" Then result.RemoveAt(result.Count - 1)
        Return result
    End Function

    Private Sub WriteLines(ByVal file As String, ByVal lines As List(Of String), ByVal enc As Encoding)
        Dim sb As New StringBuilder
        For Each l As String In lines
            sb.Append(l).Append(vbCrLf)
        Next
        System.IO.File.WriteAllText(MapPath(file), sb.ToString(), enc)
    End Sub

    Private Function IsSectionLine(ByVal line As String) As Boolean
        Return line.TrimStart().StartsWith("[")
    End Function

    Private Function FindSection(ByVal lines As List(Of String), ByVal section As String) As Integer
        Dim i, j As Integer
        Dim t As String
        For i = 0 To lines.Count - 1
            t = lines(i).Trim()
            If t.StartsWith("[") Then
                j = t.IndexOf("]"c)
                If j > 0 AndAlso String.Equals(t.Substring(1, j - 1).Trim(), section.Trim(), StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function

    ' Index of the line holding key within section, or -1.
    Private Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String) As Integer
        Dim i, j As Integer
        Dim t As String
        i = FindSection(lines, section)
        If i < 0 Then Return -1
        For i = i + 1 To lines.Count - 1
            t = lines(i)
            If IsSectionLine(t) Then Exit For
            j = t.IndexOf("="c)
            If j > 0 AndAlso Not t.TrimStart().StartsWith(";") AndAlso String.Equals(t.Substring(0, j).Trim(), key.Trim(), StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Function LineValue(ByVal line As String) As String
        Return line.Substring(line.IndexOf("="c) + 1).Trim()
    End Function

End Module
