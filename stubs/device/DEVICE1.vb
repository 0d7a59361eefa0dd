' Stand-in for the access-control device on COM A and its transponder reader on COM B: a plain test
' program speaking the wire rule of the domcom4 stand-in (see stubs/domcom4/domcom.vb), not a rebuild
' of the device.
' Run: mono device.exe <comA-path> <comB-path> [command-pipe]   (the far ends of socat pty pairs)
' Commands, one a line, from standard input or, if given, the named pipe:
'   serial XXXXXXXX           this device's SNr, 8 hex (type is 3F; default 12345678)
'   event <code> <typ> <SNr>  queue a 10-byte event with the current time (code decimal, typ 2 hex, SNr 8 hex)
'   trs <SNr> [flag]          present a transponder on COM B: sends 0C, SNr (4 bytes), flag (hex, default 01)
'   status <s1>               status byte 1 (hex) reported by R
'   offline / online          stop / resume answering on COM A
' COM A answers: N -> 3F + SNr; Q -> 01 00; R -> s1 00 00 00 s2 (s2 bit 7 = events queued);
' V -> up to 8 queued events; Z, Z8, 1, 2 -> no data (what was written is printed); any other command
' (a frame relayed from UDP 10002) -> short ACK: 61, typ, SNr, cmd+20, 02, request checksum, 00, chk, 0D.
' Frames are scrambled with this device's type + SNr as key; an N sent to SNr FFFFFFFF is answered
' too, scrambled with that key. Answers carry this device's own SNr.
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading

Module DEVICE1

    Private Const DEV_TYP As Byte = &H3F
    Private ReadOnly lk As New Object
    Private DevSNr As Integer = &H12345678
    Private Status1 As Byte = 0
    Private Online As Boolean = True
    Private ReadOnly Events As New List(Of Byte())
    Private comA As FileStream
    Private comB As FileStream

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: mono device.exe <comA-path> <comB-path> [command-pipe]")
            Return 1
        End If
        Dim readA As New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        comA = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        comB = New FileStream(args(1), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim t As New Thread(AddressOf ComAReader)
        t.IsBackground = True
        t.Start(readA)
        Console.WriteLine("device 3F." & DevSNr.ToString("X8") & " on " & args(0) & " (COM A) and " & args(1) & " (COM B)")
        If args.Length > 2 Then
            Do
                Using sr As New StreamReader(args(2))
                    ReadCommands(sr)
                End Using
            Loop
        End If
        ReadCommands(Console.In)
        ' Standard input has ended: go on answering on COM A.
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    Private Sub ReadCommands(ByVal tr As TextReader)
        Dim line As String = tr.ReadLine()
        Do While line IsNot Nothing
            Try
                DoCommand(line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception
                Console.WriteLine("? " & line & " (" & ex.Message & ")")
            End Try
            line = tr.ReadLine()
        Loop
    End Sub

    Private Sub DoCommand(ByVal w() As String)
        If w.Length = 0 Then Exit Sub
        SyncLock lk
            Select Case LCase(w(0))
                Case "serial"
                    DevSNr = Convert.ToInt32(w(1), 16)
                    Console.WriteLine("serial 3F." & DevSNr.ToString("X8"))
                Case "event"
                    Dim e(9) As Byte
                    Dim d As Date = Now
                    e(0) = CByte(w(1))
                    e(1) = CByte(d.Day * 8 + d.Month \ 2)
                    e(2) = CByte((d.Month And 1) * 128 + (d.Year Mod 2000) * 2 + d.Hour \ 16)
                    e(3) = CByte((d.Hour And 15) * 16 + d.Minute \ 4)
                    e(4) = CByte((d.Minute And 3) * 64 + d.Second)
                    e(5) = Convert.ToByte(w(2), 16)
                    PutSNr(e, 6, Convert.ToInt32(w(3), 16))
                    Events.Add(e)
                    Console.WriteLine("event queued: " & HexStr(e, 0, 10) & " (" & Events.Count & " queued)")
                Case "trs"
                    Dim b(5) As Byte
                    b(0) = &HC
                    PutSNr(b, 1, Convert.ToInt32(w(1), 16))
                    b(5) = 1
                    If w.Length > 2 Then b(5) = Convert.ToByte(w(2), 16)
                    comB.Write(b, 0, 6)
                    comB.Flush()
                    Console.WriteLine("COM B out: " & HexStr(b, 0, 6))
                Case "status"
                    Status1 = Convert.ToByte(w(1), 16)
                    Console.WriteLine("status1 " & Status1.ToString("X2"))
                Case "offline"
                    Online = False
                    Console.WriteLine("offline: COM A is not answered")
                Case "online"
                    Online = True
                    Console.WriteLine("online")
                Case Else
                    Console.WriteLine("? unknown command: " & w(0))
            End Select
        End SyncLock
    End Sub

    ' Collects frames from COM A; a frame is complete at (byte 8) + 10 bytes. The rest of a frame
    ' not received within 500 ms is dropped.
    Private Sub ComAReader(ByVal stream As Object)
        Dim r As FileStream = DirectCast(stream, FileStream)
        Dim b(4095) As Byte
        Dim buf As New List(Of Byte)
        Dim n As Integer
        Dim last As Integer = Environment.TickCount
        Try
            Do
                n = r.Read(b, 0, b.Length)
                If n <= 0 Then Exit Do
                If buf.Count > 0 AndAlso Environment.TickCount - last > 500 Then
                    Console.WriteLine("COM A in:  " & HexStr(buf.ToArray(), 0, buf.Count) & " - incomplete, dropped")
                    buf.Clear()
                End If
                last = Environment.TickCount
                For i As Integer = 0 To n - 1
                    buf.Add(b(i))
                Next
                Do While buf.Count >= 8 AndAlso buf.Count >= buf(7) + 10
                    Dim f() As Byte = buf.GetRange(0, buf(7) + 10).ToArray()
                    buf.RemoveRange(0, f.Length)
                    SyncLock lk
                        HandleFrame(f)
                    End SyncLock
                Loop
            Loop
        Catch ex As Exception
            Console.WriteLine("COM A: " & ex.Message)
        End Try
        Console.WriteLine("COM A closed")
    End Sub

    Private Sub HandleFrame(ByVal f() As Byte)
        Dim keySNr As Integer = DevSNr
        Dim p() As Byte = CType(f.Clone(), Byte())
        Scramble(p, DEV_TYP, keySNr)
        If p(1) <> DEV_TYP OrElse GetSNr(p, 2) <> DevSNr Then
            keySNr = -1
            p = CType(f.Clone(), Byte())
            Scramble(p, DEV_TYP, keySNr)
            If p(1) <> DEV_TYP OrElse GetSNr(p, 2) <> -1 OrElse p(6) <> Asc("N") Then
                Console.WriteLine("COM A in:  " & HexStr(f, 0, f.Length) & " (as received) - not for this device")
                Exit Sub
            End If
        End If
        Dim L As Integer = p(7)
        Dim s As String = "COM A in:  " & HexStr(p, 0, p.Length) & " (plain) " & CmdName(p(6))
        If p(L + 8) <> CheckSum(p) Then
            Console.WriteLine(s & " - bad checksum, not answered")
            Exit Sub
        End If
        If Not Online Then
            Console.WriteLine(s & " - offline, not answered")
            Exit Sub
        End If
        Dim data() As Byte
        Select Case p(6)
            Case &H4E ' N
                ReDim data(4)
                data(0) = DEV_TYP
                PutSNr(data, 1, DevSNr)
            Case &H51 ' Q
                data = New Byte() {1, 0}
            Case &H52 ' R
                data = New Byte() {Status1, 0, 0, 0, 0}
                If Events.Count > 0 Then data(4) = &H80
            Case &H56 ' V
                Dim n As Integer = Math.Min(8, Events.Count)
                ReDim data(n * 10 - 1)
                For i As Integer = 0 To n - 1
                    Array.Copy(Events(i), 0, data, i * 10, 10)
                Next
                Events.RemoveRange(0, n)
            Case &H5A, &HDA, &H31, &H32 ' Z, Z8, 1, 2
                If L >= 2 Then
                    s = s & " - write page " & p(8).ToString("X2") & ", address " & p(9) & ", " & (L - 2) & " bytes: " & HexStr(p, 10, L - 2)
                End If
                data = New Byte() {}
            Case Else
                data = New Byte() {p(L + 8), 0}
        End Select
        Console.WriteLine(s)
        Dim a(data.Length + 9) As Byte
        a(0) = &H61
        a(1) = DEV_TYP
        PutSNr(a, 2, DevSNr)
        a(6) = CByte((p(6) + &H20) And &HFF)
        a(7) = CByte(data.Length)
        Array.Copy(data, 0, a, 8, data.Length)
        a(a.Length - 2) = CheckSum(a)
        a(a.Length - 1) = &HD
        Console.WriteLine("COM A out: " & HexStr(a, 0, a.Length) & " (plain)")
        Scramble(a, DEV_TYP, keySNr)
        comA.Write(a, 0, a.Length)
        comA.Flush()
    End Sub

    Private Function CmdName(ByVal c As Byte) As String
        If c >= 128 Then Return Chr(c And 127) & "8"
        Return Chr(c)
    End Function

    Private Sub PutSNr(ByVal b() As Byte, ByVal idx As Integer, ByVal SNr As Integer)
        b(idx) = CByte((SNr >> 24) And &HFF)
        b(idx + 1) = CByte((SNr >> 16) And &HFF)
        b(idx + 2) = CByte((SNr >> 8) And &HFF)
        b(idx + 3) = CByte(SNr And &HFF)
    End Sub

    Private Function GetSNr(ByVal b() As Byte, ByVal idx As Integer) As Integer
        Return (CInt(b(idx)) << 24) Or (CInt(b(idx + 1)) << 16) Or (CInt(b(idx + 2)) << 8) Or b(idx + 3)
    End Function

    ' (Sum of the plain bytes 2 .. 8+L) And FF, 1-based.
    Private Function CheckSum(ByVal f() As Byte) As Byte
        Dim s As Integer = 0
        For i As Integer = 1 To f.Length - 3
            s += f(i)
        Next
        Return CByte(s And &HFF)
    End Function

    ' The program's Crypto() scheme, its own inverse: positions 2-6 and 9..end (1-based) are XORed with
    ' code(4), code(3) .. code(0); after code(0) the 40-bit code is rotated left by 3 bits.
    Private Sub Scramble(ByVal f() As Byte, ByVal Typ As Byte, ByVal SNr As Integer)
        Dim code(4) As Byte
        Dim c0 As Byte
        Dim i As Integer = 1
        Dim k As Integer = 4
        code(0) = Typ Xor &H48
        code(1) = CByte((SNr >> 24) And &HFF) Xor &H61
        code(2) = CByte((SNr >> 16) And &HFF) Xor &H72
        code(3) = CByte((SNr >> 8) And &HFF) Xor &H72
        code(4) = CByte(SNr And &HFF) Xor &H79
        Do While i < f.Length
            f(i) = f(i) Xor code(k)
            If k = 0 Then
                c0 = code(0)
                code(0) = CByte(((code(0) And 31) << 3) Or (code(1) >> 5))
                code(1) = CByte(((code(1) And 31) << 3) Or (code(2) >> 5))
                code(2) = CByte(((code(2) And 31) << 3) Or (code(3) >> 5))
                code(3) = CByte(((code(3) And 31) << 3) Or (code(4) >> 5))
                code(4) = CByte(((code(4) And 31) << 3) Or (c0 >> 5))
                k = 4
            Else
                k -= 1
            End If
            If i = 5 Then
                i = 8
            Else
                i += 1
            End If
        Loop
    End Sub

    Private Function HexStr(ByVal b() As Byte, ByVal idx As Integer, ByVal n As Integer) As String
        Return BitConverter.ToString(b, idx, n).Replace("-", " ")
    End Function

End Module
