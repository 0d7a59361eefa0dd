Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A configuration tool's side of UDP 19021 and TCP 19000: STX, length, 16-byte AES blocks with
''' the 1_15 headers, CRC16 over the encrypted bytes (low byte first), ETX. The key is the
''' program's own: AES(False) while no key is stored, else the installed key. Payloads are Strings,
''' one Char per byte. Nothing means no answer (or a frame that does not decode).
''' </summary>
Friend Class ConfigClient
    Implements IDisposable

    Private ReadOnly Tcp As TcpClient

    ''' <summary>Opens a TCP 19000 session once the program has let go of the last one.</summary>
    Public Sub New(ByVal p As ProgramFixture)
        ProgramFixture.WaitFor(Function() p.Field("_tcpSocket") Is Nothing, 10)
        Tcp = New TcpClient("127.0.0.1", 19000)
        Tcp.ReceiveTimeout = 3000
    End Sub

    ''' <summary>hdr, if given, replaces the last block's header.</summary>
    Public Shared Function StxFrame(ByVal payload As String, Optional ByVal hdr As Integer = -1) As Byte()
        Dim n As Integer = Math.Max(1, (payload.Length + 14) \ 15)
        Dim f As New List(Of Byte) From {2, CByte(16 * n + 2)}
        Dim crc As Short = 0
        For i As Integer = 0 To n - 1
            Dim b(15) As Byte
            b(0) = CByte(If(i < n - 1, &HF, If(hdr < 0, &H10 + payload.Length - 15 * i, hdr)))
            For j As Integer = 1 To Math.Min(15, payload.Length - 15 * i)
                b(j) = CByte(Asc(payload(15 * i + j - 1)))
            Next
            AES.Encrypt4(b, Key(), 10)
            For Each x As Byte In b
                crc = M16C_crc16(x, crc)
                f.Add(x)
            Next
        Next
        f.AddRange({CByte(crc And &HFF), CByte((crc >> 8) And &HFF), CByte(3)})
        Return f.ToArray()
    End Function

    Public Shared Function Payload(ByVal f As Byte()) As String
        If f Is Nothing OrElse f.Length < 21 OrElse (f.Length - 5) Mod 16 <> 0 Then Return Nothing
        Dim n As Integer = (f.Length - 5) \ 16
        Dim crc As Short = 0
        For i As Integer = 2 To f.Length - 2
            crc = M16C_crc16(f(i), crc)
        Next
        If f(0) <> 2 OrElse f(1) <> 16 * n + 2 OrElse crc <> 0 OrElse f(f.Length - 1) <> 3 Then Return Nothing
        Dim s As String = ""
        For i As Integer = 0 To n - 1
            Dim b(15) As Byte
            Array.Copy(f, 2 + 16 * i, b, 0, 16)
            AES.Decrypt4(b, Key(), 10)
            If If(i < n - 1, b(0) <> &HF, b(0) < &H11 OrElse b(0) > &H1F) Then Return Nothing
            For j As Integer = 1 To If(i < n - 1, 15, b(0) - &H10)
                s &= Chr(b(j))
            Next
        Next
        Return s
    End Function

    ''' <summary>Sends one datagram to UDP 19021 and returns the answer's payload.</summary>
    Public Shared Function Udp(ByVal f As Byte(), Optional ByVal waitMs As Integer = 3000) As String
        Using u As New UdpClient(0)
            u.Client.ReceiveTimeout = waitMs
            u.Send(f, f.Length, "127.0.0.1", 19021)
            Try
                Return Payload(u.Receive(Nothing))
            Catch ex As SocketException
                Return Nothing
            End Try
        End Using
    End Function

    Public Shared Function Udp(ByVal payload As String, Optional ByVal waitMs As Integer = 3000) As String
        Return Udp(StxFrame(payload), waitMs)
    End Function

    ''' <summary>Sends one frame on the session and returns the answer's payload.</summary>
    Public Function Ask(ByVal f As Byte()) As String
        Dim s As NetworkStream = Tcp.GetStream()
        s.Write(f, 0, f.Length)
        Dim r(52) As Byte, got As Integer = 0
        Try
            Do
                Dim k As Integer = s.Read(r, got, r.Length - got)
                If k = 0 Then Return Nothing
                got += k
            Loop Until got >= 2 AndAlso got >= r(1) + 3
        Catch ex As IOException
            Return Nothing
        End Try
        Return Payload(r.Take(got).ToArray())
    End Function

    Public Function Ask(ByVal payload As String) As String
        Return Ask(StxFrame(payload))
    End Function

    Private Shared Function Key() As String
        Return If(AESKey32 = "", AES(False), AESKey16)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Tcp.Close()
    End Sub

End Class
