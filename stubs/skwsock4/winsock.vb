' Stand-in for skwsock4.dll (winsock): a socket in the style of the VB6 Winsock control, on System.Net.Sockets.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace skwsock4

    ''' <summary>
    ''' UDP: Bind, then Listen(False); one DataArrival per datagram, SendData answers its sender.
    ''' TCP: Listen(True) raises ConnectionRequest; Accept hands the connection to a new winsock
    ''' through AcceptedSocket. Events are raised one at a time on the thread that created the
    ''' socket (through its SynchronizationContext), or on the I/O thread if it has none.
    ''' </summary>
    Public Class winsock

        ''' <summary>
        ''' The states of the VB6 control that this class takes on.
        ''' </summary>
        Public Enum SocketStateEnum
            Closed = 0
            Listening = 2
            Connected = 7
            Closing = 8
            [Error] = 9
        End Enum

        Public Event DataArrival(ByVal bytesTotal As Integer)
        Public Event xError(ByVal Number As Integer, ByVal Description As String, ByVal Source As String)
        Public Event Close()
        Public Event ConnectionRequest(ByVal requestID As Integer)

        Private ReadOnly m_ctx As SynchronizationContext
        Private ReadOnly m_events As EventQueue
        Private ReadOnly m_lock As New Object
        Private ReadOnly m_sendLock As New Object
        Private m_sock As Socket
        Private m_state As SocketStateEnum = SocketStateEnum.Closed
        Private m_remote As IPEndPoint
        Private ReadOnly m_buffer As New StringBuilder
        Private m_dataPending As Boolean
        Private ReadOnly m_requests As New Dictionary(Of Integer, Socket)

        Public Property Protocol As ProtocolType = ProtocolType.Tcp
        Public Property LocalIP As String = ""
        Public Property LocalPort As Integer

        Public Sub New()
            m_ctx = SynchronizationContext.Current
            m_events = EventQueue.ForCurrentThread(m_ctx)
        End Sub

        Public ReadOnly Property LocalHostName As String
            Get
                Return Dns.GetHostName()
            End Get
        End Property

        Public ReadOnly Property SocketState As SocketStateEnum
            Get
                Return m_state
            End Get
        End Property

        ''' <summary>
        ''' Sender of the datagram last raised (UDP) or the peer (TCP); "" if none.
        ''' </summary>
        Public ReadOnly Property RemoteHostIP As String
            Get
                Dim ep As IPEndPoint = m_remote
                If ep Is Nothing Then Return ""
                Return ep.Address.ToString()
            End Get
        End Property

        Public ReadOnly Property RemotePort As Integer
            Get
                Dim ep As IPEndPoint = m_remote
                If ep Is Nothing Then Return 0
                Return ep.Port
            End Get
        End Property

        ''' <summary>
        ''' Opens a socket of the kind Protocol names on LocalIP ("" = any address) and the port.
        ''' A failure raises xError and also an error with the Winsock number (e.g. 10048).
        ''' </summary>
        Public Sub Bind(ByVal LocalPort As Integer, ByVal LocalIP As String)
            Me.LocalPort = LocalPort
            If LocalIP <> "" Then Me.LocalIP = LocalIP
            Open(Protocol = ProtocolType.Udp)
        End Sub

        ''' <summary>
        ''' False: start receiving datagrams on the bound UDP socket. True: listen for TCP
        ''' connections on LocalIP:LocalPort. The state is Listening afterwards.
        ''' </summary>
        Public Sub Listen(ByVal Tcp As Boolean)
            If m_sock Is Nothing Then Open(Not Tcp)
            Dim s As Socket = m_sock
            Dim t As Thread
            If Tcp Then
                Try
                    s.Listen(5)
                Catch ex As SocketException
                    Fail(s, ex, "Listen", True)
                End Try
                t = New Thread(Sub() AcceptLoop(s))
            Else
                t = New Thread(Sub() ReceiveFromLoop(s))
            End If
            m_state = SocketStateEnum.Listening
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>
        ''' Takes the connection that ConnectionRequest announced under requestID.
        ''' </summary>
        Public Function Accept(ByVal requestID As Integer) As Socket
            Return TakeRequest(requestID)
        End Function

        ''' <summary>
        ''' Makes this winsock the owner of an accepted connection: from now on it raises
        ''' DataArrival, Close and xError for it.
        ''' </summary>
        Public WriteOnly Property AcceptedSocket As Socket
            Set(ByVal value As Socket)
                m_sock = value
                m_remote = CType(value.RemoteEndPoint, IPEndPoint)
                m_state = SocketStateEnum.Connected
                Dim t As New Thread(Sub() ReceiveLoop(value))
                t.IsBackground = True
                t.Start()
            End Set
        End Property

        ''' <summary>
        ''' Hands out the data of the current DataArrival: the datagram (UDP) or all bytes received
        ''' so far (TCP), one Char per byte, and removes it.
        ''' </summary>
        Public Sub GetData(ByRef data As String)
            SyncLock m_lock
                data = m_buffer.ToString()
                m_buffer.Length = 0
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sends the bytes (one Char per byte) to the last sender (UDP) or the peer (TCP). Safe to
        ''' call from any thread; a failure raises xError.
        ''' </summary>
        Public Sub SendData(ByVal data As String)
            Dim b As Byte() = StringToBytes(data)
            SyncLock m_sendLock
                Dim s As Socket = m_sock
                Dim ep As IPEndPoint = m_remote
                If s Is Nothing OrElse ep Is Nothing Then
                    RaiseError(10057, "Socket is not connected", "SendData")
                    Exit Sub
                End If
                Try
                    If s.SocketType = SocketType.Dgram Then
                        s.SendTo(b, ep)
                    Else
                        s.Send(b)
                    End If
                Catch ex As SocketException
                    RaiseError(CInt(ex.SocketErrorCode), ex.Message, "SendData")
                Catch ex As ObjectDisposedException
                    RaiseError(10057, "Socket is not connected", "SendData")
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Closes the socket and drops connections not yet accepted. Raises no event.
        ''' </summary>
        Public Sub xClose()
            Dim s As Socket
            Dim waiting As List(Of Socket)
            SyncLock m_lock
                s = m_sock
                m_sock = Nothing
                m_state = SocketStateEnum.Closed
                m_buffer.Length = 0
                waiting = New List(Of Socket)(m_requests.Values)
                m_requests.Clear()
            End SyncLock
            For Each r As Socket In waiting
                r.Close()
            Next
            If s IsNot Nothing Then s.Close()
        End Sub

        Private Sub Open(ByVal udp As Boolean)
            Dim s As Socket
            If udp Then
                s = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Else
                s = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            End If
            Dim ip As IPAddress = IPAddress.Any
            If LocalIP <> "" Then ip = IPAddress.Parse(LocalIP)
            ' Ports behave as on Windows: a port in use is refused (Mono would share a UDP port),
            ' while old TCP connections still in TIME_WAIT do not keep a listener from the port.
            Dim reuse As Boolean = Not udp AndAlso Environment.OSVersion.Platform = PlatformID.Unix
            s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, reuse)
            Try
                s.Bind(New IPEndPoint(ip, LocalPort))
            Catch ex As SocketException
                s.Close()
                Fail(Nothing, ex, "Bind", True)
            End Try
            m_sock = s
            m_state = SocketStateEnum.Closed
        End Sub

        Private Sub ReceiveFromLoop(ByVal s As Socket)
            Dim buf(65535) As Byte
            Do
                Dim from As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim n As Integer
                Try
                    n = s.ReceiveFrom(buf, from)
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
                    ' Windows reports an ICMP "port unreachable" for an earlier answer this way.
                    Continue Do
                Catch ex As SocketException
                    Fail(s, ex, "Receive", False)
                    Exit Sub
                Catch ex As ObjectDisposedException
                    Exit Sub
                End Try
                Dim data As String = BytesToString(buf, n)
                Dim sender As IPEndPoint = CType(from, IPEndPoint)
                Raise(s, Sub()
                             SyncLock m_lock
                                 m_buffer.Length = 0
                                 m_buffer.Append(data)
                             End SyncLock
                             m_remote = sender
                             RaiseEvent DataArrival(data.Length)
                         End Sub)
            Loop
        End Sub

        Private Sub AcceptLoop(ByVal s As Socket)
            Do
                Dim c As Socket
                Try
                    c = s.Accept()
                Catch ex As SocketException
                    Fail(s, ex, "Accept", False)
                    Exit Sub
                Catch ex As ObjectDisposedException
                    Exit Sub
                End Try
                Dim id As Integer = c.Handle.ToInt32()
                SyncLock m_lock
                    m_requests(id) = c
                End SyncLock
                Raise(s, Sub()
                             RaiseEvent ConnectionRequest(id)
                             ' A request the handler did not accept is refused.
                             Dim left As Socket = TakeRequest(id)
                             If left IsNot Nothing Then left.Close()
                         End Sub)
            Loop
        End Sub

        Private Sub ReceiveLoop(ByVal s As Socket)
            Dim buf(65535) As Byte
            Do
                Dim n As Integer
                Try
                    n = s.Receive(buf)
                Catch ex As SocketException
                    Fail(s, ex, "Receive", False)
                    Exit Sub
                Catch ex As ObjectDisposedException
                    Exit Sub
                End Try
                If n = 0 Then
                    ' The peer closed: raise Close, then close this end too.
                    m_state = SocketStateEnum.Closing
                    Raise(s, Sub()
                                 RaiseEvent Close()
                                 If m_sock Is s Then xClose()
                             End Sub)
                    Exit Sub
                End If
                Dim notify As Boolean
                SyncLock m_lock
                    m_buffer.Append(BytesToString(buf, n))
                    notify = Not m_dataPending
                    m_dataPending = True
                End SyncLock
                If notify Then
                    ' One DataArrival for whatever has come in until it is raised.
                    Raise(s, Sub()
                                 Dim total As Integer
                                 SyncLock m_lock
                                     m_dataPending = False
                                     total = m_buffer.Length
                                 End SyncLock
                                 If total > 0 Then RaiseEvent DataArrival(total)
                             End Sub)
                End If
            Loop
        End Sub

        Private Function TakeRequest(ByVal id As Integer) As Socket
            Dim c As Socket = Nothing
            SyncLock m_lock
                If m_requests.TryGetValue(id, c) Then m_requests.Remove(id)
            End SyncLock
            Return c
        End Function

        ''' <summary>
        ''' A socket error: raises xError with the Winsock number unless the socket s has been
        ''' closed by xClose meanwhile; with throwIt also raises it as a run-time error.
        ''' </summary>
        Private Sub Fail(ByVal s As Socket, ByVal ex As SocketException, ByVal where As String, ByVal throwIt As Boolean)
            Dim number As Integer = CInt(ex.SocketErrorCode)
            If s IsNot Nothing AndAlso s IsNot m_sock Then Exit Sub
            m_state = SocketStateEnum.Error
            RaiseError(number, ex.Message, where)
            If throwIt Then Err.Raise(number, "winsock." & where, ex.Message)
        End Sub

        Private Sub RaiseError(ByVal number As Integer, ByVal description As String, ByVal where As String)
            m_events.Add(m_ctx, Sub() RaiseEvent xError(number, description, "winsock." & where))
        End Sub

        ''' <summary>
        ''' Queues an event of socket s; it is dropped if s has been closed before its turn.
        ''' </summary>
        Private Sub Raise(ByVal s As Socket, ByVal a As Action)
            m_events.Add(m_ctx, Sub()
                                    If s Is m_sock Then a()
                                End Sub)
        End Sub

        Friend Shared Function BytesToString(ByVal b As Byte(), ByVal n As Integer) As String
            Dim c(n - 1) As Char
            For i As Integer = 0 To n - 1
                c(i) = Chr(b(i))
            Next
            Return New String(c)
        End Function

        Friend Shared Function StringToBytes(ByVal s As String) As Byte()
            Dim b(Len(s) - 1) As Byte
            For i As Integer = 0 To b.Length - 1
                b(i) = CByte(Asc(s.Chars(i)))
            Next
            Return b
        End Function

        ''' <summary>
        ''' The events of all sockets made on one thread, run one at a time in the order they came.
        ''' A handler that pumps messages (DoEvents) does not get the next one before it returns.
        ''' </summary>
        Private Class EventQueue

            Private Shared ReadOnly Queues As New Dictionary(Of Integer, EventQueue)

            Private ReadOnly m_items As New Queue(Of Action)
            Private m_running As Boolean
            Private m_ctx As SynchronizationContext

            Public Shared Function ForCurrentThread(ByVal ctx As SynchronizationContext) As EventQueue
                ' Sockets made where there is no context share one queue, run on the I/O threads.
                Dim key As Integer = 0
                If ctx IsNot Nothing Then key = Thread.CurrentThread.ManagedThreadId
                SyncLock Queues
                    If Not Queues.ContainsKey(key) Then Queues(key) = New EventQueue
                    Return Queues(key)
                End SyncLock
            End Function

            Public Sub Add(ByVal ctx As SynchronizationContext, ByVal a As Action)
                SyncLock m_items
                    m_items.Enqueue(a)
                    m_ctx = ctx
                End SyncLock
                If ctx Is Nothing Then
                    RunAll(Nothing)
                Else
                    ctx.Post(AddressOf RunAll, Nothing)
                End If
            End Sub

            Private Sub RunAll(ByVal state As Object)
                Do
                    Dim a As Action
                    SyncLock m_items
                        If m_running OrElse m_items.Count = 0 Then Exit Sub
                        m_running = True
                        a = m_items.Dequeue()
                    End SyncLock
                    Try
                        a()
                    Catch
                        ' The handler's exception goes on to the caller; the rest run later.
                        SyncLock m_items
                            m_running = False
                        End SyncLock
                        If m_ctx IsNot Nothing Then m_ctx.Post(AddressOf RunAll, Nothing)
                        Throw
                    End Try
                    SyncLock m_items
                        m_running = False
                    End SyncLock
                Loop
            End Sub

        End Class

    End Class

End Namespace
