' Stand-in for domcom4.dll (domcom): the device protocol driver on serial port A (CommObject, an
' skwcomm4.xcomm). The wire format is this stand-in's own rule, built on the frame the program
' itself uses in HandleUdp2Data:
'   start, type, SNr (4 bytes, big-endian), command, L, data (L bytes), checksum, 0D
'   checksum = (sum of the plain bytes 2 .. 8+L) And FF (1-based positions)
'   Requests start with 41; answers start with 61 and carry command + 20 (And FF).
'   Type, SNr, data, checksum and 0D are scrambled as the program's Crypto() does it. The key is the
'   type and SNr of the request's header (SNr FFFFFFFF for "N" while the SNr is not known); the
'   device answers with its own type and SNr in the header, scrambled with the key of the request.
'   PRO_DisableSNrCheck lets the next answer carry another SNr (a device answers an "N" sent to
'   FFFFFFFF with its real SNr); it applies to one Send_Command only.
'   Read commands (N, Q, R, V) carry no data. Write commands (Z, Z8 = Chr(&HDA), 1, 2) carry:
'   page (the 4th argument, FF for -1), address (Set_EpromAddr), the bytes of Set_EpromHexBuf.
'   The device acknowledges a write with L = 0.
' Answer data given back: V as raw bytes (one Char per byte, "" = no events), the others as upper
' case hex text (N: "3F" + 8 hex SNr; R: status1 in chars 1-2, status2 in chars 9-10).
' Return codes: 0 OK; -3 bad answer; -4 answer without data (success for the writes; V returns 0
' and "" instead, since ComStatusThread2 counts -4 as a failure); -5 timeout; -8 the request could
' not be built or sent (no port, port closed, bad hex buffer, more than 255 data bytes).
Imports System.Threading

Namespace domcom4

    Public Class domcom

        Private ReadOnly lk As New Object
        Private m_EpromAddr As Integer
        Private m_EpromHexBuf As String = ""
        Private m_HandheldDevice As Integer = 255

        Public Property CommObject As Object
        Public Property SockObject As Object
        Public Property PRO_DisableSNrCheck As Boolean

        ''' <summary>
        ''' Address for the next write command. The second argument is not used (always -1).
        ''' </summary>
        Public Sub Set_EpromAddr(ByVal EpromAddr As Integer, ByVal Param2 As Integer)
            m_EpromAddr = EpromAddr
        End Sub

        ''' <summary>
        ''' Data for the next write command, as hex text.
        ''' </summary>
        Public Sub Set_EpromHexBuf(ByVal HexBuf As String)
            m_EpromHexBuf = HexBuf
        End Sub

        ''' <summary>
        ''' Handheld device between PC and device; 255 = none, the only value used. Kept only.
        ''' </summary>
        Public Sub Set_HandheldDevice(ByVal HandheldDevice As Integer, ByVal Param2 As Integer)
            m_HandheldDevice = HandheldDevice
        End Sub

        Public Function Send_Command(ByVal DeviceTyp As Byte, ByVal DeviceSNr As Integer, ByVal Command As String, ByVal Param As Integer, ByVal VZNr As Integer, ByVal Timeout As Integer, ByVal Status2 As Integer, ByVal AsyncQueue As Boolean, ByVal PrioDisp As Boolean, ByVal Flag10 As Boolean, ByVal Flag11 As Boolean, ByVal Flag12 As Boolean, ByRef RetInfo As String) As Integer
            Dim port As skwcomm4.xcomm = TryCast(CommObject, skwcomm4.xcomm)
            Dim noSNrCheck As Boolean = PRO_DisableSNrCheck
            Dim cmd, L, i, n As Integer
            Dim f() As Byte
            Dim ans As String
            PRO_DisableSNrCheck = False
            RetInfo = ""
            If port Is Nothing OrElse Len(Command) <> 1 Then Return -8
            cmd = Asc(Command)

            ' Build the plain request.
            Dim data() As Byte = New Byte() {}
            If (cmd And &H7F) = Asc("Z") OrElse cmd = Asc("1") OrElse cmd = Asc("2") Then
                If Len(m_EpromHexBuf) Mod 2 <> 0 Then Return -8
                ReDim data(Len(m_EpromHexBuf) \ 2 + 1)
                data(0) = CByte(Param And &HFF)
                data(1) = CByte(m_EpromAddr And &HFF)
                Try
                    For i = 2 To data.Length - 1
                        data(i) = Convert.ToByte(Mid(m_EpromHexBuf, 2 * i - 3, 2), 16)
                    Next
                Catch
                    Return -8
                End Try
            End If
            L = data.Length
            If L > 255 Then Return -8
            ReDim f(L + 9)
            f(0) = &H41
            f(1) = DeviceTyp
            PutSNr(f, DeviceSNr)
            f(6) = CByte(cmd)
            f(7) = CByte(L)
            Array.Copy(data, 0, f, 8, L)
            f(L + 8) = CheckSum(f)
            f(L + 9) = &HD
            Scramble(f, DeviceTyp, DeviceSNr)

            ' Send it and wait for a whole answer frame (its length follows from byte 8).
            SyncLock lk
                Try
                    If Not port.PortOpen Then Return -8
                    ans = port.Input   ' stale bytes are dropped
                    ans = ""
                    port.Output = BytesToStr(f)
                    Dim t0 As Integer = Environment.TickCount
                    Do
                        Thread.Sleep(5)
                        ans &= port.Input
                        If Len(ans) >= 8 AndAlso Len(ans) >= Asc(Mid(ans, 8, 1)) + 10 Then Exit Do
                        If Environment.TickCount - t0 > Timeout Then Return -5
                    Loop
                Catch
                    Return -8
                End Try
            End SyncLock

            ' Check the answer, descrambled with the key of the request.
            n = Asc(Mid(ans, 8, 1)) + 10
            ReDim f(n - 1)
            For i = 0 To n - 1
                f(i) = CByte(Asc(Mid(ans, i + 1, 1)))
            Next
            Scramble(f, DeviceTyp, DeviceSNr)
            If f(0) <> &H61 OrElse f(6) <> ((cmd + &H20) And &HFF) OrElse f(n - 2) <> CheckSum(f) OrElse f(n - 1) <> &HD Then Return -3
            If f(1) <> DeviceTyp Then Return -3
            If Not noSNrCheck AndAlso GetSNr(f) <> DeviceSNr Then Return -3
            L = f(7)
            If L = 0 Then
                If cmd = Asc("V") Then Return 0
                Return -4
            End If
            For i = 8 To L + 7
                If cmd = Asc("V") Then
                    RetInfo &= Chr(f(i))
                Else
                    RetInfo &= f(i).ToString("X2")
                End If
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Encodes a ddMMyyHHmm value (as from ShortDateTimeDbToDouble) into 5 bytes: day, month,
        ''' year (two digits), hour, minute. The same for valid-from and valid-to.
        ''' </summary>
        Public Sub PRO_Insert_Gueltig(ByVal DateValue As Double, ByVal IsValidFrom As Boolean, ByVal Param3 As Integer, ByRef ValidBytes() As Byte)
            Dim v As Long = CLng(DateValue)
            ValidBytes(0) = CByte((v \ 100000000L) Mod 100)
            ValidBytes(1) = CByte((v \ 1000000L) Mod 100)
            ValidBytes(2) = CByte((v \ 10000L) Mod 100)
            ValidBytes(3) = CByte((v \ 100L) Mod 100)
            ValidBytes(4) = CByte(v Mod 100)
        End Sub

        Private Shared Sub PutSNr(ByVal f() As Byte, ByVal SNr As Integer)
            f(2) = CByte((SNr >> 24) And &HFF)
            f(3) = CByte((SNr >> 16) And &HFF)
            f(4) = CByte((SNr >> 8) And &HFF)
            f(5) = CByte(SNr And &HFF)
        End Sub

        Private Shared Function GetSNr(ByVal f() As Byte) As Integer
            Return (CInt(f(2)) << 24) Or (CInt(f(3)) << 16) Or (CInt(f(4)) << 8) Or f(5)
        End Function

        ' Sum of the plain bytes 2 .. 8+L (1-based), i.e. indexes 1 .. Length-3.
        Private Shared Function CheckSum(ByVal f() As Byte) As Byte
            Dim s As Integer = 0
            For i As Integer = 1 To f.Length - 3
                s += f(i)
            Next
            Return CByte(s And &HFF)
        End Function

        ' The program's Crypto() scheme, its own inverse: positions 2-6 and 9..end (1-based) are XORed
        ' with code(4), code(3) .. code(0); after code(0) the 40-bit code is rotated left by 3 bits.
        Private Shared Sub Scramble(ByVal f() As Byte, ByVal Typ As Byte, ByVal SNr As Integer)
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

        Private Shared Function BytesToStr(ByVal b() As Byte) As String
            Dim s As String = ""
            For i As Integer = 0 To b.Length - 1
                s &= Chr(b(i))
            Next
            Return s
        End Function

    End Class

End Namespace
