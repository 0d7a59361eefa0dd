' Stand-in for skwsock4.dll (xsock): a TCP client in the style of a comm control, on System.Net.Sockets.
Imports System.Net.Sockets
Imports System.Threading

Namespace skwsock4

    ''' <summary>
    ''' Settings = host name or IP, CommPort = port; PortOpen = True connects, False closes.
    ''' Output sends, InBufferCount and xInput read what has arrived. Errors are raised as
    ''' run-time errors with the Winsock number (e.g. 10061 refused, 10060 timed out).
    ''' </summary>
    Public Class xsock

        Public Enum ProtocolEnum
            Tcp = 0
        End Enum

        Private m_sock As Socket

        Public Property xProtocol As ProtocolEnum = ProtocolEnum.Tcp

        ''' <summary>
        ''' Seconds PortOpen = True waits for the connection (0 = no limit).
        ''' </summary>
        Public Property ConnectTimeout As Integer

        Public Property Settings As String = ""
        Public Property CommPort As Integer

        ''' <summary>
        ''' Set True: connects to Settings:CommPort within ConnectTimeout. Set False: closes.
        ''' Get: whether connected.
        ''' </summary>
        Public Property PortOpen As Boolean
            Get
                If m_sock IsNot Nothing AndAlso Not m_sock.Connected Then CloseSocket()
                Return m_sock IsNot Nothing
            End Get
            Set(ByVal value As Boolean)
                If Not value Then
                    CloseSocket()
                ElseIf m_sock Is Nothing Then
                    Connect()
                End If
            End Set
        End Property

        Public WriteOnly Property Output As String
            Set(ByVal value As String)
                If m_sock Is Nothing Then Err.Raise(10057, "xsock.Output", "Socket is not connected")
                Try
                    m_sock.Send(winsock.StringToBytes(value))
                Catch ex As SocketException
                    Err.Raise(CInt(ex.SocketErrorCode), "xsock.Output", ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Bytes received and waiting to be read.
        ''' </summary>
        Public ReadOnly Property InBufferCount As Integer
            Get
                If m_sock Is Nothing Then Return 0
                Return m_sock.Available
            End Get
        End Property

        ''' <summary>
        ''' Returns and removes all waiting bytes, one Char per byte.
        ''' </summary>
        Public ReadOnly Property xInput As String
            Get
                If m_sock Is Nothing OrElse m_sock.Available = 0 Then Return ""
                Dim buf(m_sock.Available - 1) As Byte
                Dim n As Integer
                Try
                    n = m_sock.Receive(buf)
                Catch ex As SocketException
                    Err.Raise(CInt(ex.SocketErrorCode), "xsock.xInput", ex.Message)
                End Try
                Return winsock.BytesToString(buf, n)
            End Get
        End Property

        Private Sub Connect()
            Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Try
                Dim ar As IAsyncResult = s.BeginConnect(Settings, CommPort, Nothing, Nothing)
                Dim ms As Integer = Timeout.Infinite
                If ConnectTimeout > 0 Then ms = ConnectTimeout * 1000
                If Not ar.AsyncWaitHandle.WaitOne(ms) Then
                    s.Close()
                    Err.Raise(10060, "xsock.PortOpen", "Connection timed out")
                End If
                s.EndConnect(ar)
            Catch ex As SocketException
                s.Close()
                Err.Raise(CInt(ex.SocketErrorCode), "xsock.PortOpen", ex.Message)
            End Try
            m_sock = s
        End Sub

        Private Sub CloseSocket()
            If m_sock Is Nothing Then Exit Sub
            m_sock.Close()
            m_sock = Nothing
        End Sub

    End Class

End Namespace
