' Stand-in for skwcomm4.dll (xcomm): an MSComm-style serial port. Port n is the device path named by
' the environment variable XCOMM_PORT<n> (e.g. XCOMM_PORT1=/tmp/x/comA, one end of a socat
' pseudo-terminal pair), opened as a byte stream, because Mono's SerialPort cannot open a
' pseudo-terminal. A background thread reads into the input buffer. Settings, Handshaking and
' RTSEnable are kept as set; a pseudo-terminal has no line settings. Safe to use from several threads.
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace skwcomm4

    Public Class xcomm

        Public Enum HandshakeEnum
            comNone = 0
        End Enum

        Private m_CommPort As Integer = 1
        Private m_Settings As String = "9600,n,8,1"
        Private m_Handshaking As HandshakeEnum = HandshakeEnum.comNone
        Private m_RTSEnable As Boolean

        ' lk guards the input buffer and the stream references; openLock serialises opening and closing.
        Private ReadOnly lk As New Object
        Private ReadOnly openLock As New Object
        Private ReadOnly inBuf As New StringBuilder
        Private rs As FileStream
        Private ws As FileStream
        Private reader As Thread

        Public Property CommPort() As Integer
            Get
                Return m_CommPort
            End Get
            Set(ByVal value As Integer)
                m_CommPort = value
            End Set
        End Property

        Public Property Settings() As String
            Get
                Return m_Settings
            End Get
            Set(ByVal value As String)
                m_Settings = value
            End Set
        End Property

        Public Property Handshaking() As HandshakeEnum
            Get
                Return m_Handshaking
            End Get
            Set(ByVal value As HandshakeEnum)
                m_Handshaking = value
            End Set
        End Property

        Public Property RTSEnable() As Boolean
            Get
                Return m_RTSEnable
            End Get
            Set(ByVal value As Boolean)
                m_RTSEnable = value
            End Set
        End Property

        ''' <summary>
        ''' True opens the port (throws when the device cannot be opened), False closes it.
        ''' </summary>
        Public Property PortOpen() As Boolean
            Get
                SyncLock lk
                    Return rs IsNot Nothing
                End SyncLock
            End Get
            Set(ByVal value As Boolean)
                SyncLock openLock
                    If value Then
                        OpenPort()
                    Else
                        ClosePort()
                    End If
                End SyncLock
            End Set
        End Property

        Public ReadOnly Property InBufferCount() As Integer
            Get
                SyncLock lk
                    Return inBuf.Length
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Returns and removes every byte waiting, one Char per byte.
        ''' </summary>
        Public ReadOnly Property Input() As String
            Get
                SyncLock lk
                    Dim s As String = inBuf.ToString()
                    inBuf.Length = 0
                    Return s
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Writes the String's characters as bytes.
        ''' </summary>
        Public WriteOnly Property Output() As String
            Set(ByVal value As String)
                Dim w As FileStream
                SyncLock lk
                    w = ws
                End SyncLock
                If w Is Nothing Then
                    Throw New InvalidOperationException("COM" & CStr(m_CommPort) & " is not open")
                End If
                Dim b(Len(value) - 1) As Byte
                For i As Integer = 0 To b.Length - 1
                    b(i) = CByte(Asc(value.Chars(i)))
                Next
                SyncLock w
                    w.Write(b, 0, b.Length)
                    w.Flush()
                End SyncLock
            End Set
        End Property

        Private Sub OpenPort()
            If PortOpen Then Exit Sub
            Dim path As String = Environment.GetEnvironmentVariable("XCOMM_PORT" & CStr(m_CommPort))
            If String.IsNullOrEmpty(path) Then
                Throw New IOException("COM" & CStr(m_CommPort) & " does not exist (environment variable XCOMM_PORT" & CStr(m_CommPort) & " is not set)")
            End If
            Dim r As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            Dim w As FileStream
            Try
                w = New FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            Catch
                r.Close()
                Throw
            End Try
            SyncLock lk
                inBuf.Length = 0
                rs = r
                ws = w
                reader = New Thread(AddressOf ReadLoop)
                reader.IsBackground = True
                reader.Start(r)
            End SyncLock
        End Sub

        Private Sub ClosePort()
            Dim t As Thread, r As FileStream, w As FileStream
            SyncLock lk
                t = reader : r = rs : w = ws
                reader = Nothing : rs = Nothing : ws = Nothing
            End SyncLock
            If t Is Nothing Then Exit Sub
            ' A read blocked on the device is not woken by closing the stream; the abort ends it.
            t.Abort()
            t.Join(1000)
            r.Close()
            w.Close()
        End Sub

        Private Sub ReadLoop(ByVal stream As Object)
            Dim r As FileStream = DirectCast(stream, FileStream)
            Dim b(4095) As Byte
            Dim n As Integer
            Try
                Do
                    n = r.Read(b, 0, b.Length)
                    If n <= 0 Then Exit Do
                    SyncLock lk
                        If r IsNot rs Then Exit Do
                        For i As Integer = 0 To n - 1
                            inBuf.Append(Chr(b(i)))
                        Next
                    End SyncLock
                Loop
            Catch ex As Exception
                ' The port was closed or the device went away: the thread ends.
            End Try
        End Sub

    End Class

End Namespace
