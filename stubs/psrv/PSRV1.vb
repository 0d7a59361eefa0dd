' Stand-in for the peripheral server (els4psrv) that receives the program's device events and status
' messages over TCP. It decodes and prints each message and answers 0 (Ok), or 105 (invalid data)
' when a block does not decrypt to a valid "1_15" header (with zero padding in the last block).
'
'   mono psrv.exe <port> <key>           key: the installed key as 32 hex digits (AESKey32)
'   mono psrv.exe <port> --ini <path>    the key is read from PELSAZO_Key in that pelsazo.ini at
'                                        every connection, so a key installed later is picked up
'
' A message is one status byte in clear, then the data in 16-byte AES blocks under the installed
' key: header byte 0x0F on every block but the last, 0x10 + n on the last (n data bytes in it),
' then 15 data bytes. The data starts with the device type and serial (5 bytes). A connection
' that is closed without sending anything is an alive check.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GenTrsData

Module PSRV1

    Private ReadOnly AES As New AES128()
    Private KeyArg As String = ""
    Private IniPath As String = ""

    Function Main(ByVal args() As String) As Integer
        If args.Length = 2 Then
            KeyArg = args(1)
        ElseIf args.Length = 3 AndAlso args(1) = "--ini" Then
            IniPath = args(2)
        End If
        Dim port As Integer
        If (KeyArg = "" And IniPath = "") OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: psrv.exe <port> <key as 32 hex digits> | psrv.exe <port> --ini <pelsazo.ini>")
            Return 2
        End If
        If KeyArg <> "" AndAlso Key16(KeyArg) = "" Then
            Console.Error.WriteLine("psrv: the key must be 32 hex digits")
            Return 2
        End If
        Dim listener As New TcpListener(IPAddress.Any, port)
        listener.Start()
        Say("psrv: listening on port " & port)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    HandleConnection(client)
                Catch ex As Exception
                    Say(client.Client.RemoteEndPoint.ToString() & " error: " & ex.Message)
                End Try
            End Using
        Loop
    End Function

    Private Sub HandleConnection(ByVal client As TcpClient)
        Dim peer As String = client.Client.RemoteEndPoint.ToString()
        Dim stream As NetworkStream = client.GetStream()
        Dim messages As Integer = 0
        client.ReceiveTimeout = 5000
        Do
            Dim status As Integer = stream.ReadByte()
            If status < 0 Then
                If messages = 0 Then Say(peer & " alive check (closed without data)")
                Exit Sub
            End If
            messages = messages + 1

            Dim key As String = GetKey()
            If key = "" Then
                Say(peer & " status " & status & ": no PELSAZO_Key in " & IniPath & ", no answer")
                Exit Sub
            End If

            ' Blocks follow at once when there is data; a status byte alone has none.
            Dim data As New List(Of Byte)
            Dim blocks As Integer = 0
            Dim valid As Boolean = True
            Do While client.Client.Poll(If(blocks = 0, 500000, 5000000), SelectMode.SelectRead) AndAlso client.Available > 0
                Dim block(15) As Byte
                Dim got As Integer = 0
                While got < 16
                    Dim n As Integer = stream.Read(block, got, 16 - got)
                    If n = 0 Then Throw New IOException("connection closed inside a block")
                    got = got + n
                End While
                blocks = blocks + 1
                AES.Decrypt4(block, key, 10)
                Dim hdr As Integer = block(0)
                If hdr = &HF Then
                    For i As Integer = 1 To 15 : data.Add(block(i)) : Next
                ElseIf hdr >= &H11 And hdr <= &H1F AndAlso Array.FindIndex(block, hdr - &H10 + 1, Function(b) b <> 0) < 0 Then
                    ' The last block: n data bytes, then the sender's zero padding.
                    For i As Integer = 1 To hdr - &H10 : data.Add(block(i)) : Next
                    Exit Do
                Else
                    Say(peer & " status " & status & ": block " & blocks & " does not decrypt to a valid header (wrong key?)")
                    valid = False
                    Exit Do
                End If
            Loop

            If valid Then PrintMessage(peer, status, blocks, data.ToArray())
            Dim answer As Byte = If(valid, CByte(0), CByte(105))
            stream.WriteByte(answer)
            Say("  answer " & answer)
            If Not valid Then Exit Sub
        Loop
    End Sub

    Private Sub PrintMessage(ByVal peer As String, ByVal status As Integer, ByVal blocks As Integer, ByVal d() As Byte)
        Dim s As String = peer & " status " & status & ", " & blocks & " block(s), " & d.Length & " data byte(s)"
        If d.Length >= 5 Then
            s = s & ", device " & Hex2(d(0)) & "." & HexBytes(d, 1, 4, "")
        End If
        Say(s)
        Dim rest As Integer = d.Length - 5
        If rest <= 0 Then Exit Sub
        Select Case status
            Case 0
                Dim i As Integer = 5
                While i + 10 <= d.Length
                    Say("  event " & HexBytes(d, i, 10, " ") & "  " & DecodeEvent(d, i))
                    i = i + 10
                End While
                If i < d.Length Then Say("  left over: " & HexBytes(d, i, d.Length - i, " "))
            Case 5
                Say("  status1 " & Hex2(d(5)) & If(rest > 1, ", status2 " & Hex2(d(6)), ""))
            Case 2, 4, 6
                Say("  seconds since the failed send: " & If(rest >= 2, CStr(d(5) * 256 + d(6)), "?") & " (" & HexBytes(d, 5, rest, " ") & ")")
            Case Else
                Say("  data: " & HexBytes(d, 5, rest, " "))
        End Select
    End Sub

    ''' <summary>
    ''' One 10-byte event: code, then day 5 bits, month 4, year-2000 6, hour 5, minute 6, second 6,
    ''' then the transponder type (low 6 bits) and its serial (4 bytes, big-endian).
    ''' </summary>
    Private Function DecodeEvent(ByVal d() As Byte, ByVal i As Integer) As String
        Dim b2 As Integer = d(i + 1), b3 As Integer = d(i + 2), b4 As Integer = d(i + 3), b5 As Integer = d(i + 4)
        Dim day As Integer = b2 \ 8
        Dim month As Integer = (b2 And 7) * 2 + b3 \ &H80
        Dim year As Integer = (b3 And &H7E) \ 2 + 2000
        Dim hour As Integer = (b3 And 1) * 16 + b4 \ 16
        Dim minute As Integer = (b4 And &HF) * 4 + b5 \ &H40
        Dim second As Integer = b5 And &H3F
        Return "code " & d(i) & ", " & year & "-" & Format(month, "00") & "-" & Format(day, "00") & " " &
               Format(hour, "00") & ":" & Format(minute, "00") & ":" & Format(second, "00") &
               ", transponder " & Hex2(d(i + 5) And &H3F) & "." & HexBytes(d, i + 6, 4, "")
    End Function

    ''' <summary>The key as 16 characters, one per byte, from 32 hex digits; "" if it is not that.</summary>
    Private Function Key16(ByVal key32 As String) As String
        Dim k As String = ""
        If Len(key32) <> 32 Then Return ""
        For i As Integer = 0 To 30 Step 2
            Dim b As Byte
            If Not Byte.TryParse(key32.Substring(i, 2), Globalization.NumberStyles.HexNumber, Nothing, b) Then Return ""
            k = k & Chr(b)
        Next
        Return k
    End Function

    ''' <summary>
    ''' The key given on the command line, or PELSAZO_Key of [Settings] in the INI, decrypted with
    ''' ELS2Key as the program does; "" when there is none.
    ''' </summary>
    Private Function GetKey() As String
        If KeyArg <> "" Then Return Key16(KeyArg)
        Dim section As String = ""
        For Each line As String In File.ReadAllLines(IniPath)
            Dim t As String = line.Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                section = t.Substring(1, t.Length - 2).Trim()
            ElseIf String.Equals(section, "Settings", StringComparison.OrdinalIgnoreCase) AndAlso t.Contains("=") Then
                Dim p As Integer = t.IndexOf("="c)
                If String.Equals(t.Substring(0, p).Trim(), "PELSAZO_Key", StringComparison.OrdinalIgnoreCase) Then
                    Dim v As String = t.Substring(p + 1).Trim().Trim(""""c)
                    If Len(v) <> 32 Then Return ""
                    Return Key16(AES.Decrypt4_32(v, AES.ELS2Key))
                End If
            End If
        Next
        Return ""
    End Function

    Private Function Hex2(ByVal b As Integer) As String
        Return b.ToString("X2")
    End Function

    Private Function HexBytes(ByVal d() As Byte, ByVal start As Integer, ByVal count As Integer, ByVal sep As String) As String
        Dim parts(count - 1) As String
        For i As Integer = 0 To count - 1
            parts(i) = Hex2(d(start + i))
        Next
        Return String.Join(sep, parts)
    End Function

    Private Sub Say(ByVal s As String)
        Console.WriteLine(Now.ToString("HH:mm:ss") & " " & s)
        Console.Out.Flush()
    End Sub

End Module
