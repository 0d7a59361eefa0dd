Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography

''' <summary>
''' A host on UDP 10002, written apart from the program's code:
''' the device frame, its scramble keyed by the configured device, the 1_15 AES blocks around it,
''' and the answer read back the same way.
''' </summary>
Friend Module HostClient

    ''' <summary>
    ''' A plain frame: start, type, SNr (4 bytes, big-endian), command, L, data, checksum (sum of
    ''' the bytes from the type on), CR. The SNr is the configured device's unless given.
    ''' </summary>
    Function Frame(ByVal cmd As Integer, ByVal data() As Byte, Optional ByVal start As Integer = &H41, Optional ByVal snr As Integer? = Nothing) As Byte()
        Dim s As Integer = If(snr, DeviceSNr)
        Dim f As New List(Of Byte) From {CByte(start), DeviceTyp, CByte((s >> 24) And 255), CByte((s >> 16) And 255), CByte((s >> 8) And 255), CByte(s And 255), CByte(cmd), CByte(data.Length)}
        f.AddRange(data)
        f.Add(CByte(f.Skip(1).Sum(Function(b) CInt(b)) And 255))
        f.Add(13)
        Return f.ToArray()
    End Function

    ''' <summary>The short acknowledgement to a request q: 61, type, SNr, cmd + 20, 02, q's checksum, 00, checksum, CR.</summary>
    Function Ack(ByVal q() As Byte) As Byte()
        Return Frame((q(6) + &H20) And 255, {q(q.Length - 2), 0}, &H61)
    End Function

    ''' <summary>
    ''' The scramble (its own inverse): positions 2 to 6 and 9 to the end (1-based) are XORed with
    ''' code 4, 3 .. 0, where code = type, SNr MSB first, XOR "Harry"; after code 0 the 40 bits of
    ''' code are rotated left by 3 and it starts again at code 4.
    ''' </summary>
    Function Scramble(ByVal f() As Byte) As Byte()
        Dim x() As Byte = CType(f.Clone(), Byte())
        Dim s As Integer = DeviceSNr
        Dim code() As Integer = {DeviceTyp Xor &H48, ((s >> 24) And 255) Xor &H61, ((s >> 16) And 255) Xor &H72, ((s >> 8) And 255) Xor &H72, (s And 255) Xor &H79}
        Dim k As Integer = 4
        Dim i As Integer = 1
        Do While i < x.Length
            x(i) = CByte(x(i) Xor code(k))
            If k > 0 Then
                k -= 1
            Else
                Dim c0 As Integer = code(0)
                For j As Integer = 0 To 4
                    code(j) = ((code(j) And 31) << 3) Or (If(j < 4, code(j + 1), c0) >> 5)
                Next
                k = 4
            End If
            i = If(i = 5, 8, i + 1)
        Loop
        Return x
    End Function

    ''' <summary>The 1_15 plain blocks: a header (0F, the last 10 + count) and 15 data bytes, zero-padded.</summary>
    Function Plain1_15(ByVal d() As Byte) As Byte()
        Dim n As Integer = (d.Length + 14) \ 15
        Dim p(n * 16 - 1) As Byte
        For b As Integer = 0 To n - 1
            p(b * 16) = CByte(If(b < n - 1, 15, 16 + d.Length - 15 * b))
            Array.Copy(d, b * 15, p, b * 16 + 1, Math.Min(15, d.Length - b * 15))
        Next
        Return p
    End Function

    ''' <summary>AES-128 ECB over 16-byte blocks with the program's key: ELS2Key while none is installed.</summary>
    Function Crypt(ByVal d() As Byte, ByVal encrypt As Boolean) As Byte()
        Using a As SymmetricAlgorithm = System.Security.Cryptography.Aes.Create()
            a.Mode = CipherMode.ECB
            a.Padding = PaddingMode.None
            a.Key = If(AESKey32 = "", PELSAZO1.AES.ELS2Key, AESKey16).Select(Function(c) CByte(Asc(c))).ToArray()
            Using t As ICryptoTransform = If(encrypt, a.CreateEncryptor(), a.CreateDecryptor())
                Return t.TransformFinalBlock(d, 0, d.Length)
            End Using
        End Using
    End Function

    Function Unblocks(ByVal a() As Byte) As Byte()
        Dim p() As Byte = Crypt(a, False)
        Dim r As New List(Of Byte)
        For b As Integer = 0 To p.Length - 1 Step 16
            r.AddRange(p.Skip(b + 1).Take(If(p(b) = 15, 15, p(b) - 16)))
        Next
        Return r.ToArray()
    End Function

    ''' <summary>Sends one datagram to UDP 10002; the answer, or Nothing after wait seconds.</summary>
    Function Send(ByVal datagram() As Byte, Optional ByVal wait As Integer = 8) As Byte()
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            u.Client.ReceiveTimeout = wait * 1000
            u.Send(datagram, datagram.Length, New IPEndPoint(IPAddress.Loopback, 10002))
            Try
                Return u.Receive(Nothing)
            Catch ex As SocketException
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>A plain frame there and back: scrambled and in blocks, the answer out of its blocks and unscrambled.</summary>
    Function Ask(ByVal q() As Byte, Optional ByVal wait As Integer = 8) As Byte()
        Dim a() As Byte = Send(Crypt(Plain1_15(Scramble(q)), True), wait)
        If a Is Nothing Then Return Nothing
        Return Scramble(Unblocks(a))
    End Function

    Function HexOf(ByVal b() As Byte) As String
        Return BitConverter.ToString(b).Replace("-", " ")
    End Function

End Module
