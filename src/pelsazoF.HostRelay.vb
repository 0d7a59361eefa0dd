' Relays requests between a UDP socket and the ELS device on serial port xcom1, reads 6-byte
' transponder messages from xcom2, and reports events to a TCP server. udpSock2_DataArrival
' decrypts a datagram, stores it in the shared udp2Data field and starts ComSendReceiveThread,
' which writes it to xcom1 and sends the encoded reply back over udpSock2. ComReceiveThread2 runs
' as an endless loop on xcom2 and passes valid transponders to HandleTrsData. The two threads
' share the ports through the flags ComSendReceiveActive, HandleTrsDataActive, comTimerActive and
' ComStatusPolling2Active, polling in 40 ms steps until the other side is idle. SendPSrvAlive and
' SendPSrvEventData each open a short-lived TCP connection and record the outcome in PSrvConOk and
' its counters.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports skwsock4


Partial Public Class pelsazoF
    Inherits System.Windows.Forms.Form

#Region "UserFunctionsL0"

    ''' <summary>
    ''' Runs on the thread started by udpSock2_DataArrival and takes its request from udp2Data. The
    ''' normal paths all end at ExitThread, so ComSendReceiveActive returns to False. An abort from
    ''' udpSock2_DataArrival skips ExitThread, which is why that handler resets the flag itself.
    ''' </summary>
    Protected Sub ComSendReceiveThread()
        '******************************************************************************
        'Description: Flow-control for ELS-Data
        '             - Sending answer back
        'Parameters: -
        'Returns:    -
        '******************************************************************************
        Dim nByte As Integer
        Dim IsITTCommand As Boolean
        Dim IsTooMuchBytes As Boolean
        Dim EncodedResult As String
        Dim sErr As String
        Dim Result As String
        ' Expected reply length. It is fixed from the first moment the accumulated reply reaches 8
        ' characters; -1 means it is not known yet.
        Dim ModuloNr As Integer = -1
        Dim ModuloCorrection As Integer = 10

        ' Set before any waiting so that ComReceiveThread2, which loops while this flag is True,
        ' holds off before using the ports.
        ComSendReceiveActive = True

        Result = ""
        HandleUdp2Data(udp2Data, IsITTCommand, Result)
        ' IsITTCommand means the answer was produced locally, so the waits and port access are
        ' skipped and Result is sent directly.
        If IsITTCommand Then GoTo SendAnswer
        '-------------------------------------------------------
WaitForComStatusPolling2:
        '-------------------------------------------------------
        If comTimerActive Then
            ' There is no timeout, so the thread blocks for as long as comTimerActive stays True.
            Thread.Sleep(40)
            DoEvents()
            GoTo WaitForComStatusPolling2
        End If
        '-------------------------------------------------------
WaitForPsrvAlive3:
        '-------------------------------------------------------
        If PELSAZO1.PSrvConOk = False Then
            ' When the server connection is down, status polling 2 may be using the port. The code
            ' waits for it once and does not loop back to recheck PSrvConOk.
            Thread.Sleep(40)
            DoEvents()
            '............................................
WaitForStatusPolling2Active:
            '............................................
            If ComStatusPolling2Active Then
                Thread.Sleep(40)
                DoEvents()
                GoTo WaitForStatusPolling2Active
            End If
            '............................................
        End If
        '-------------------------------------------------------
WaitForHandleTrsDataActive4:
        '-------------------------------------------------------
        If PELSAZO1.HandleTrsDataActive = True Then
            ' ComReceiveThread2 holds this flag while it handles a transponder. It drops the flag
            ' briefly in each pass of its own wait on ComSendReceiveActive, which lets this loop
            ' pass.
            Thread.Sleep(40)
            DoEvents()
            GoTo WaitForHandleTrsDataActive4
        End If
        '-------------------------------------------------------
        'Empty xcom1 Buffer
        While PELSAZO1.xcom1.InBufferCount > 0
            ' Drains stale input so that the reply read below holds only the answer to this
            ' request; the discarded text is logged in red.
            sErr = PELSAZO1.xcom1.Input
            AddToRtb2("Discarded from xcom1: " & AsciiStr(sErr), Color.Red, True)
            Thread.Sleep(10)
            DoEvents()
        End While
        '-------------------------------------------------------
        PELSAZO1.xcom1.Output = udp2Data 'Send Data to ELS
        ' Cleared once written, so the field holds only a request that has not yet been sent.
        udp2Data = ""
        '********************************************************
        '* Read ELS-Reply
        '********************************************************
        Result = ""
        Dim ReplyIncomplete As Boolean = True
        ' Starts the overall reply timeout. PassThroughTimer(0, 2) is polled until it returns
        ' True, and CancelProgram ends the wait early.
        PassThroughTimer(ALIVE_INTERVAL_5, 1)
        While PassThroughTimer(0, 2) = False
            Thread.Sleep(4)
            If PELSAZO1.CancelProgram Then GoTo ExitThread
            'Loop until full string is received

            If PELSAZO1.xcom1.InBufferCount > 0 Then
                sErr = PELSAZO1.xcom1.Input

                If Result = "" Then
                    Result = sErr
                Else
                    Result &= sErr
                End If

                ' Counts the whole accumulated reply, not just the latest chunk; more than 255
                ' characters aborts the read.
                nByte = Len(Result)
                If nByte > 255 Then
                    IsTooMuchBytes = True
                    Exit While
                End If
                If nByte > 7 Then
                    ' The eighth character carries the length, and ModuloNr is its code plus 10.
                    ' If that character is Chr(20), the reply is complete at exactly 30
                    ' characters. A reply that passes its length without exceeding 255 keeps
                    ' reading until the timer runs out, and is then reported as too many or too
                    ' few bytes.
                    If ModuloNr = -1 Then ModuloNr = Asc(Mid(Result, 8, 1)) + ModuloCorrection
                    If nByte = ModuloNr Then
                        ReplyIncomplete = False
                        Exit While
                    End If
                End If
                ' Each received chunk restarts the timer with 400, so the timeout counts from the
                ' last chunk rather than from the request.
                PassThroughTimer(400, 1)
            End If
        End While

        If IsTooMuchBytes Then
            sErr = using2I("COM# - Too much bytes (#) received.!", DEVICE_COM_A, nByte)
            AddToRtb2(sErr, Color.Red, True)
            GoTo ExitThread
        End If
        If ReplyIncomplete Then
            ' nByte stays 0 only if nothing arrived at all, which selects the plain timeout
            ' message.
            If nByte = 0 Then
                sErr = using1I("COM# - Timeout while waiting for answer", DEVICE_COM_A)
            Else
                sErr = using2I("COM# - Too much or less bytes (#) received.!", DEVICE_COM_A, nByte)
            End If
            AddToRtb2(sErr, Color.Red, True)
            GoTo ExitThread
        End If

SendAnswer:
        ' The locally produced answer and the device reply are encoded the same way before
        ' sending.
        EncodedResult = Encode_1_15(Result)

        AddToRtb2(using1I("COM# - Sending answer to ", DEVICE_COM_A) & udpSock2.RemoteHostIP & ":" & udpSock2.RemotePort, Color.DarkViolet, False)
        AddToRtb2("------------------------------------------------------------------------------------", Color.Black, False)

        '********************************************************
        '* Send Answer
        '********************************************************
        udpSock2.SendData(EncodedResult)
        '********************************************************
ExitThread:
        ' Runs after success, error and cancel alike, restarting the status timer with
        ' ALIVE_INTERVAL_5, the same call made on the abort path in udpSock2_DataArrival.
        StatusTimer(ALIVE_INTERVAL_5, 1)
        ComSendReceiveActive = False
    End Sub


    ''' <summary>
    ''' Each cycle reads one 6-byte message from xcom2, checks it, waits until the ports are free
    ''' and hands it to HandleTrsData. Errors pass through ReceiveError2 and ErrorHandling02, which
    ''' reopen xcom2 and start the next cycle with the handler re-armed.
    ''' </summary>
    Protected Sub ComReceiveThread2()
        '******************************************************************************
        'Description: Flow-control for CAN transmissions
        '             - Receive CAN-Data     -> stage = 1
        '             - Handle CAN-Data      -> stage = 2
        'Parameters: -
        'Returns:    -
        '******************************************************************************
        Static xError As Boolean
        Dim rx, sbuf, msg1, IType, iNr As String
        Dim PrevIType, PrevINr As String
        Dim nByte, Timeout As Integer
        Dim IsTooMuchBytes As Boolean
        ' Stays True unless exactly 6 bytes were collected, so after the loop it marks a short
        ' message that was cut off by the timeout.
        Dim WaitCycle0 As Boolean

        PrevIType = ""
        PrevINr = ""
BeginError02:
        ' Re-armed after each error, because ErrorHandling02 switches error handling off while it
        ' reopens the port.
        On Error GoTo ReceiveError2
BeginCycle0:                                              'Stage = 0: Waiting for a PELSAZO
        '----------------------------------------------------------------------------------
        'Stage 1: Receive CAN-Data
        '----------------------------------------------------------------------------------
        rx = "" 'Received string from port
        msg1 = "" 'Result for stage 1
        IType = ""
        iNr = ""
        nByte = 0 'Number of bytes read
        Timeout = 0
        WaitCycle0 = True
        IsTooMuchBytes = False
        '----------------------------------------------------------------------------------
        While 1
            ' Over 6 bytes rejects the message and exactly 6 accepts it. Otherwise Timeout is
            ' reset to 6 after each chunk and counted down on passes without input. With nothing
            ' read yet, Timeout is 0, so the loop only sleeps 100 ms and keeps waiting.
            If PELSAZO1.xcom2.InBufferCount > 0 Then
                rx = PELSAZO1.xcom2.Input
                If msg1 = "" Then
                    msg1 = rx
                Else
                    msg1 = msg1 & rx
                End If
                nByte = Len(msg1)

                If nByte > 6 Then
                    IsTooMuchBytes = True
                    Exit While
                End If

                If nByte = 6 Then
                    WaitCycle0 = False
                    Exit While
                End If

                Timeout = 6

                Thread.Sleep(20)
                DoEvents()
            ElseIf Timeout > 0 Then
                ' Counted in passes, not in time: six empty checks in a row after a chunk end the
                ' read with fewer than 6 bytes.
                Timeout = Timeout - 1
                If Timeout = 0 Then Exit While
            Else
                Thread.Sleep(100)
            End If
        End While

        If IsTooMuchBytes Then
            sbuf = using2I("COM# - Too much bytes (#) received.!", DEVICE_COM_B, nByte)
            AddToRtb2(sbuf, Color.Red, True)
            ' Both rejections log the problem and restart at BeginCycle0, which clears all
            ' per-message values.
            GoTo BeginCycle0
        End If

'***********************************************
        If WaitCycle0 Then
            sbuf = using2I("COM# - Too much or less bytes (#) received.!", DEVICE_COM_B, nByte)
            AddToRtb2(sbuf, Color.Red, True)
            GoTo BeginCycle0
        End If
'***********************************************

        '----------------------------------------------------------------------------------
        'Stage 3: Handle Transmission-Data (Monitor and MiddleLabel)
        '----------------------------------------------------------------------------------

        msg1 = StringToHex2x(msg1, False)

        sbuf = Using2S("COM# - # received", DEVICE_COM_B, msg1)
        AddToRtb2(sbuf, Color.Blue, False)
        DoEvents()

        ' Without AESKey32 the message is only shown in the info label and is not processed
        ' further.
        If AESKey32 = "" Then
            AddToInfoLabel(sbuf, 1500, 24)
            GoTo BeginCycle0
        End If

        AddToMiddleLabel("....................", ALIVE_INTERVAL_30, False, System.Drawing.Color.Green)

        ' Fields are read from the hex text: characters 1-2 are the type, 3-10 the number and
        ' 11-12 the device flag. For bytes 0C 00 00 12 34 01 the type is 0C, the number 00001234
        ' and TrsDevice is True.
        IType = Mid(msg1, 1, 2)
        iNr = Mid(msg1, 3, 8)
        Dim TrsDevice As Boolean = (Mid(msg1, 11, 2) = "01")

        If IType <> "0C" Then
            sbuf = Using2S("COM# - Invalid intelligent transponder type (#) received.!", _
                           DEVICE_COM_B, IType)
            AddToRtb2(sbuf, Color.Red, True)
            GoTo BeginCycle0
        End If

        ' Raised before the waits below so that ComSendReceiveThread, which waits while this is
        ' True, cannot start a new port exchange in the meantime.
        PELSAZO1.HandleTrsDataActive = True

        Thread.Sleep(20)
        DoEvents()

        '---------------------------------------------------------------------------------
WaitForCheckStammNr:
        '---------------------------------------------------------------------------------
        If PELSAZO1.CheckStammNrActive Then
            ' The wait on CheckStammNr ends as soon as ElsConOk is False, so a lost ELS connection
            ' does not block transponder handling.
            If PELSAZO1.ElsConOk Then
                Thread.Sleep(40)
                DoEvents()
                GoTo WaitForCheckStammNr
            End If
        End If
        '---------------------------------------------------------------------------------
WaitForComStatusPolling:
        '---------------------------------------------------------------------------------
        If comTimerActive Then
            Thread.Sleep(40)
            DoEvents()
            GoTo WaitForComStatusPolling
        End If

        '***** Wait #ComStatusPolling Active ******************************************
        If PELSAZO1.PSrvConOk = False Then
            Thread.Sleep(40)
            DoEvents()
            '........................................................................
            While ComStatusPolling2Active
                Thread.Sleep(40)
                DoEvents()
            End While
            '........................................................................
        End If

        ' Wait for any running request and reply exchange with the lock controller. Meanwhile the
        ' flag is down, so that an exchange waiting for this transponder goes first.
        While ComSendReceiveActive
            PELSAZO1.HandleTrsDataActive = False
            Thread.Sleep(40)
            DoEvents()
            PELSAZO1.HandleTrsDataActive = True
        End While

        Dim AddToDataBase As Boolean = True
        ' A repeat of the last successfully handled transponder is accepted only once
        ' TrsDataTimer(0, 2) returns True. Prev values change only after success, so a failed
        ' transponder is never treated as a repeat.
        If IType = PrevIType AndAlso iNr = PrevINr Then AddToDataBase = TrsDataTimer(0, 2)
        If AddToDataBase = False Then
            sbuf = "Transponder ignored, because the same in the last 3 seconds"
            AddToRtb2(sbuf, Color.DarkViolet, False)
            AddToMiddleLabel("<<" & lg(55) & ">>", 1000, False, Color.Black)
            ' Each ignored repeat restarts the hold with 2000, so a transponder that keeps
            ' arriving stays ignored until it pauses for that period.
            TrsDataTimer(2000, 1)
        ElseIf HandleTrsData(IType, iNr, TrsDevice) Then
            PrevIType = IType
            PrevINr = iNr
            ' After success the same transponder is held off with 3000. After a failure the timer
            ' is restarted with 0 instead.
            TrsDataTimer(3000, 1)
        Else
            TrsDataTimer(0, 1)
        End If
        '********************
        PELSAZO1.HandleTrsDataActive = False
        '********************
ErrorHandling02:
        ' On the normal path xError is False and control returns to the next cycle; after an error
        ' the port is reopened first.
        If Not xError Then GoTo BeginCycle0
        On Error Resume Next
        ' xError is Static, so the flag set in ReceiveError2 is still there when Resume reaches
        ' ErrorHandling02.
        xError = False
        If PELSAZO1.xcom2.PortOpen = False Then PELSAZO1.xcom2.PortOpen = True
        On Error GoTo 0
        GoTo BeginError02

ReceiveError2:
        ' Err.Number And &HFFFF keeps only the low 16 bits, so a long error code is logged in its
        ' short form.
        AddToRtb2(using2S("ComReceiveThread2 - Error: # - #", Err.Number And &HFFFF, Err.Description), Color.Red, True)
        ' An abort (the program closing its ports) ends the thread; Mono, unlike .NET, does not
        ' raise it again when the handler resumes.
        If TypeOf Err.GetException() Is ThreadAbortException Then Exit Sub
        xWait0 = 1000
        xError = True
        ' Released so that ComSendReceiveThread is not left waiting on a transponder that will not
        ' finish.
        PELSAZO1.HandleTrsDataActive = False
        '*****************
        Resume ErrorHandling02
        '*****************
    End Sub

    '***************************************************************************************************
    Private Function TimeDiff16(ByVal tx As String) As String
        'Description: Function calculates the timedifference
        'Parameters: tx. Format of tx = hh:mm:ss
        'Returns:    Time difference in seconds (Hex-format 4 digits)
        '****************************************
        Dim rx As String
        ' The result is two raw characters, high byte first, not hex text: the 4-digit hex string
        ' from hex0 is split into pairs and each pair becomes one Chr.
        Dim RecTime As Integer
        Dim hh As Integer, mm As Integer, ss As Integer
        '****************************************
        hh = valI(Mid(tx, 1, 2))
        mm = valI(Mid(tx, 4, 2))
        ss = valI(Mid(tx, 7, 2))
        RecTime = hh * 60 * 60 + mm * 60 + ss
        '****************************************
        'Get actual time in seconds (TimeString = hh:mm:ss)
        rx = TimeString
        hh = valI(Mid(rx, 1, 2))
        mm = valI(Mid(rx, 4, 2))
        ss = valI(Mid(rx, 7, 2))
        Dim ActTime As Integer = hh * 60 * 60 + mm * 60 + ss
        '****************************************
        If RecTime > ActTime Then ActTime = ActTime + 86400
        rx = hex0(ActTime - RecTime, 4)
        tx = ""
        For i = 1 To 4 Step 2
            tx = tx & Chr(valHexStrB(Mid(rx, i, 2)))
        Next i
        TimeDiff16 = tx
    End Function

    '***************************************************************************************************
    Private Function SendPSrvAlive() As Boolean
        '******************************************************************************
        'Description: Check if Host/Port ok (valid ip-address and port open)
        'Parameters: -
        'Returns:    True if connection ok
        '******************************************************************************
        On Error GoTo ErrorHandler
        '****************************************
        'Open socket
        Dim xsock As New xsock
        '****************************************
        xsock.xProtocol = xsock.ProtocolEnum.Tcp
        ' The test is only a TCP connect to PSrvIPData:PSrvPort; nothing is sent. If opening the
        ' port raises an error, ErrorHandler runs and the result stays False.
        xsock.ConnectTimeout = 5
        xsock.Settings = PSrvIPData
        xsock.CommPort = PSrvPort
        xsock.PortOpen = True
        '****************************************
        Thread.Sleep(10)
        AddToRtb2("SendPSrvAlive ok.", Color.Black, False)
        SendPSrvAlive = True
        '****************************************
KillSocket:
        ' Reached on both success and error. It closes the socket, then records the outcome in
        ' PSrvConOk and in exactly one of the two counters.
        If Not xsock Is Nothing Then
            If xsock.PortOpen Then xsock.PortOpen = False
            xsock = Nothing
        End If
        PSrvConOk = SendPSrvAlive
        If Not PSrvConOk Then
            PSrvConFailedCnt = PSrvConFailedCnt + 1
            Exit Function
        End If
        '... at this point, we know, that PSrvConOk is true
        PSrvConOkCnt = PSrvConOkCnt + 1
        Exit Function
        '****************************************
ErrorHandler:
        Dim ErrType As Integer = Err.Number And &HFFFF
        ' Error &H274D (10061) is logged with the third argument False, and all other errors with
        ' True.
        Dim LogAnyway As Boolean = (ErrType <> &H274D)
        AddToRtb2("SendPSrvAlive - Error: " & ErrType & " - " & Err.Description, Color.Red, LogAnyway)
        Resume KillSocket
    End Function

    '***************************************************************************************************
    Private Function SendPSrvEventData(ByVal xstat As Integer, ByVal sData As String, ByRef WaitRequired As Boolean) As Boolean
        '******************************************************************************
        'Description: Send xdata to Pick Server
        'Parameters: xstat = transmission status
        '            sdata = 8 bytes (CAN-Transponder) or xx bytes (backup battery voltage)
        '            WaitRequired = True, if 'Socket or Port is bysy or next to
        'Returns:    True, if data has been successfully transmitted
        '******************************************************************************
        Dim xsock As xsock
        ' One cipher block: byte 0 is the length byte and bytes 1-15 are data.
        Dim xbuf(15) As Byte
        Dim sbuf As String
        Dim Result As String
        Dim BlockCnt As Integer
        Dim ModuloNeeded As Integer
        '****************************************
        WaitRequired = False
        '****************************************
        Result = ""
        ' Set to Nothing before the handler is armed, so KillSocket can tell whether a socket was
        ' ever created.
        xsock = Nothing
        '****************************************
        On Error GoTo ErrorHandler
        '****************************************
        'Start new alive ritmus
        PSrvAliveInterval = ALIVE_INTERVAL_30
        ' Every event restarts the alive timer at ALIVE_INTERVAL_30; a failed send shortens it to
        ' ALIVE_INTERVAL_5 at KillSocket.
        PSrvAliveTimer(PSrvAliveInterval, 1)

        '****************************************
        'Encode data
        '****************************************
        Dim DataLeft As Integer = Len(sData)
        ' Pads with Chr(0) to a multiple of 15, so 8 bytes become 15 and 20 become 30. Empty data
        ' stays empty, so no block is built and only the status byte is sent.
        Dim PaddedLen As Integer = DataLeft
        While PaddedLen Mod 15 <> 0
            sData = sData & Chr(0)
            PaddedLen = Len(sData)
        End While
        '****************************************
        Result = Chr(xstat)
        '****************************************
        BlockCnt = PaddedLen \ 15
        '****************************************
        For i = 1 To PaddedLen Step 15
            '################################
            ModuloNeeded = ModuloNeeded + 1
            ' Each 16-byte block is a length byte plus 15 data bytes. The final block's length
            ' byte is 16 plus the data left, and the others get 15. For 20 bytes, block 1 gets 15
            ' (DataLeft drops to 5) and block 2 gets 21. For 8 bytes, the only block gets 24.
            If ModuloNeeded = BlockCnt Then
                xbuf(0) = 16 + DataLeft
            Else
                xbuf(0) = 15
                DataLeft = DataLeft - 15
            End If
            '################################
            For j = 0 To 14
                xbuf(j + 1) = Asc(Mid(sData, i + j, 1))
            Next j
            ' The block is encrypted in place with AESKey16, and the 16 bytes are appended after
            ' the status byte, so 8 bytes of data give a 17-character message.
            AES.Encrypt4(xbuf, AESKey16, 10)
            For j = 0 To 15
                Result = Result & Chr(xbuf(j))
            Next j
        Next i
        '****************************************
        'Send Data
        '****************************************
        xsock = New xsock
        xsock.xProtocol = xsock.ProtocolEnum.Tcp
        xsock.ConnectTimeout = 5
        xsock.Settings = PSrvIPData
        xsock.CommPort = PSrvPort
        xsock.PortOpen = True
        '****************************************
        Dim ReturnCode As String = ""
        ' The reply is awaited for this timer period, and only the first chunk that arrives is
        ' used as the return code.
        SendEventTimer(2000, 1)
        '************************************
        AddToRtb2("EventData -> Host: " & PSrvIPData & ":" & PSrvPort & " - DataLen: " & Len(Result), Color.DarkViolet, False)
        xsock.Output = Result
        '*****************
        'wait for ReturnCode from server
        '*****************
        While SendEventTimer(0, 2) = False
            DoEvents()
            If xsock.InBufferCount > 0 Then
                '#############################
                ReturnCode = xsock.xInput
                '#############################
                Exit While
            End If
        End While
        ' No reply leaves the result False, which marks the server connection as failed at
        ' KillSocket.
        If ReturnCode = "" Then
            AddToRtb2("<els4psrv> - No ReturnCode received.!", Color.DarkViolet, False)
            GoTo KillSocket
        End If
        '*****************
        If Len(ReturnCode) = 1 Then
            '-----------------------------------------------------
            Dim xout As Byte = Asc(ReturnCode)
            '-----------------------------------------------------
            If xout <> 107 Then InactiveDeviceCount = 0     'RetCodeInactiveDevice
            ' Codes 0, 11, 103, 105, 106 and 107 count as delivered, and 11 and 107 also set
            ' WaitRequired. Codes 1, 2, 3, 101, 102, 104 and unknown codes only log and leave the
            ' result False. Any code other than 107 resets InactiveDeviceCount.
            Select Case xout
                '******************************************************************************************************
                Case 0  'RetCodeOk
                    'Nothing to do
                    '************************
                    SendPSrvEventData = True
                    GoTo KillSocket
                    '************************
                Case 1  'RetCodeFileBusy
                    sbuf = "<els4psrv> - 'File busy' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)

                Case 2  'RetCodeFileOverflow
                    sbuf = "<els4psrv> - 'File overflow' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                Case 3  'RetCodeFileOtherError
                    sbuf = "<els4psrv> - 'File other error' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                Case 11  'RetCodeSocketNextBusy
                    sbuf = "<els4psrv> - 'Socket next busy' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, False)
                    WaitRequired = True
                    SendPSrvEventData = True
                    GoTo KillSocket
                    '************************
                Case 101  'RetCodeUnknownIP
                    sbuf = "<els4psrv> - 'Unknown IP-Address' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                Case 102  'RetCodeWrongDeviceType
                    sbuf = "<els4psrv> - 'Wrong device type' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                Case 103    'RetCodeInvalidDeviceType
                    '-------------------------------------------------------------------------------
                    '                This case has been accidentially implemented, when
                    '                DevStatMode has been implemented in the els4p software
                    '       ELS Server 101-117   Return code 103 for ELS 4240-C1 device
                    '    so should be valid even, if sent by ELS Servers 101-117
                    '-------------------------------------------------------------------------------
                    sbuf = "<els4psrv> - 'Invalid device type' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                    SendPSrvEventData = True
                    GoTo KillSocket
                    '************************
                Case 104    'RetCodeWrongDeviceNr
                    sbuf = "<els4psrv> - 'Wrong device serial no.' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                Case 105  'RetCodeInvalidData
                    sbuf = "<els4psrv> - 'Invalid data' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                    SendPSrvEventData = True    'This value has been hardcoded for ELS 4240-Vx (meanwhile 4240-Wx)
                    GoTo KillSocket
                    '************************
                Case 106  'RetCodeWrongModulo
                    sbuf = "<els4psrv> - 'Wrong modulo' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                    SendPSrvEventData = True    'Hard coded since 15.7.2013
                    GoTo KillSocket
                    '************************
                Case 107   'RetCodeInactiveDevice
                    sbuf = "<els4psrv> - 'Inactive device' received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                    SendPSrvEventData = True    'Hardcoded in server 3.4.3, if during eventdata-transmission
                    WaitRequired = True 'Hardcoded in server 3.4.3, if during eventdata-transmission
                    If EventMode = False Then GoTo KillSocket
                    ' Counts 107 replies in a row while EventMode is on. The fourth one passes >
                    ' 3, turns EventMode off and writes 0 to the ini file so the setting persists.
                    InactiveDeviceCount = InactiveDeviceCount + 1
                    If InactiveDeviceCount > 3 Then
                        InactiveDeviceCount = 0
                        EventMode = False
                        WriteIniString(ITT_Inifile, "Settings", "EventMode", "0")
                        AddToRtb2("Switching off EventMode (Inactive device)", Color.Blue, True)
                    End If
                    '************************
                Case Else
                    sbuf = "<els4psrv> - Unknown Return Code: " & xout & " received.!"
                    AddToRtb2(sbuf, Color.DarkViolet, True)
                    '******************************************************************************************************
            End Select
        Else
            ' A reply longer than one character is not a known code and leaves the result False.
            sbuf = "<els4psrv> - Unknown Return Code: " & StringToHex2x(ReturnCode, True) & "(" & AsciiStr(ReturnCode) & ") received.!"
            AddToRtb2(sbuf, Color.DarkViolet, True)
        End If
        '*****************
KillSocket:
        If Not xsock Is Nothing Then
            If xsock.PortOpen Then xsock.PortOpen = False
            xsock = Nothing
        End If
        ' PSrvConOk follows the result of this send, so a server that answers with an error code
        ' is treated as not connected.
        PSrvConOk = SendPSrvEventData

        If Not PSrvConOk Then
            PSrvAliveInterval = ALIVE_INTERVAL_5
            PSrvAliveTimer(PSrvAliveInterval, 1)
            PSrvConFailedCnt = PSrvConFailedCnt + 1
        Else
            PSrvConOkCnt = PSrvConOkCnt + 1
        End If
        ' Set on every path through KillSocket, whether the send succeeded or not.
        PSrvConDone = True
        '*****************
        Exit Function
        '*****************
ErrorHandler:
        ' Any error, including a failed connect, reaches KillSocket with the result False.
        sbuf = "SendPSrvEventData - Error: " & (Err.Number And &HFFFF) & " - " & Err.Description
        AddToRtb2(sbuf, Color.Red, True)
        '*****************
        Resume KillSocket
        '*****************
    End Function

#End Region

#Region "UserFunctionsL2" 'Level 2: SubClassXXX_Raise-Methods

    ''' <summary>
    ''' A new valid request replaces any exchange still running: the old ComSendReceiveThread is
    ''' aborted and a new one is started with the decoded data.
    ''' </summary>
    Private Sub udpSock2_DataArrival(ByVal bytesTotal As Integer) Handles udpSock2.DataArrival
        Dim Data As String = ""
        udpSock2.GetData(Data)
        '----------------------------------------------------
        AddToRtb2(using1I("DataArrival - Bytes: #", bytesTotal), Color.Black, False)
        AddToRtb2("RemoteHostIP: " & udpSock2.RemoteHostIP, Color.Black, False)
        AddToRtb2("RemotePort: " & udpSock2.RemotePort, Color.Black, False)
        '----------------------------------------------------
        Dim RetData As String
        Dim DemodulationComplete As Boolean
        '----------------------------------------------------
        RetData = Decode_1_15(Data, DemodulationComplete)
        '----------------------------------------------------
        If RetData = "" Then
            ' An empty decode result is treated as a decryption failure, and the raw bytes are
            ' logged as hex and text.
            AddToRtb2("DataArrival - AES-Error.!", Color.DarkViolet, True)
            AddToRtb2("HexData: " & StringToHex2x(Data, False), Color.DarkViolet, False)
            AddToRtb2("AsciiData: " & AsciiStr(Data), Color.DarkViolet, False)
            Exit Sub
        End If
        '----------------------------------------------------
        If Not DemodulationComplete Then
            ' The data decoded, but the last block was not marked complete, so the request is
            ' dropped.
            AddToRtb2("DataArrival - LastAESBlockDone-Error.!", Color.DarkViolet, True)
            Exit Sub
        End If
        '----------------------------------------------------
        If Not RecvThread Is Nothing Then
            If RecvThread.IsAlive Then
                RecvThread.Abort()
                AddToRtb2("DataArrival - Last ComSendReceiveThread has been cancelled.!", Color.DarkViolet, True)
                StatusTimer(ALIVE_INTERVAL_5, 1)
                ' The aborted thread never reaches its ExitThread, so its cleanup is repeated
                ' here; otherwise ComReceiveThread2 would keep waiting on this flag.
                ComSendReceiveActive = False
                Thread.Sleep(40)
                DoEvents()
            End If
            RecvThread = Nothing
        End If
        '----------------------------------------------------
        udp2Data = RetData
        RecvThread = New Thread(AddressOf ComSendReceiveThread)
        RecvThread.IsBackground = True
        RecvThread.Start()
        Thread.Sleep(0)
        '----------------------------------------------------
        If Not PSrvConOk Then
            ' A request that arrives while the server is marked down switches the alive check to
            ' the ALIVE_INTERVAL_5 period and restarts it.
            PSrvAliveInterval = ALIVE_INTERVAL_5
            PSrvAliveTimer(PSrvAliveInterval, 1)
        End If
        '----------------------------------------------------
    End Sub

    Private Sub udpSock2_xError(ByVal Number As Integer, ByVal Description As String, ByVal Source As String) Handles udpSock2.xError
        AddToRtb2(using2S("udpSock2_Error - Number: # - Description: #", Number, Description) & " - Source: " & Source, Color.DarkRed, True)
        ' Only error 10048 sets RestartErrorMsg; other errors are only logged.
        If Number = 10048 Then RestartErrorMsg = "Error in Function Bind - Address already in use.!"
    End Sub

    Private Sub udpSock2_Close() Handles udpSock2.Close
        AddToRtb2("udpSock2_Close", Color.Blue, False)
    End Sub

#End Region

End Class
