' Starts and stops the form's communication layer and supplies its logging and timing helpers.
' InitProgram connects three database handles, reads the configuration, opens the UDP listeners,
' both COM ports and the TCP listener, and then enables the polling timers.
' CloseDatabaseTimerAndListener tears the same resources down and checks each one for Nothing
' first, so it can also run after a start that stopped partway. The tick-count timers each keep
' their own static start tick and interval, which mode 1 loads and mode 2 polls. The xWait
' properties block on those timers while pumping messages.
Option Strict Off
Option Explicit On

Imports skwcomm4
Imports skwsock4
Imports System.Net.Sockets

Partial Public Class pelsazoF
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Writes a timestamped line to the rtb3 panel and appends txt to a log file. The panel is only
  ''' touched in debug mode, while WriteLogFileAnyway forces the file write even outside debug mode.
  ''' </summary>
  Private Sub AddToRtb3(ByVal txt As String, ByVal SelCol As System.Drawing.Color, ByVal WriteLogFileAnyway As Boolean)
    If Not CancelProgram Then
      If DO_DEBUGMODE OrElse WriteLogFileAnyway Then
        Dim zzLen As Integer
        ' A call from a worker thread re-enters this method on the UI thread, and that second pass
        ' does all of the writing, so each message reaches the log file only once.
        If rtb3.InvokeRequired Then
          Dim d As New AddRtbCallback3(AddressOf AddToRtb3)
          Me.Invoke(d, New Object() {txt, SelCol, WriteLogFileAnyway})
        Else
          ' When debug mode is off, this point is only reached with WriteLogFileAnyway set, so the
          ' panel is skipped and only the log file below is written.
          If Not DO_DEBUGMODE Then
            If Not WriteLogFileAnyway Then
              Exit Sub
            End If
          Else
            zzLen = Len(rtb3.Text)
            ' Keeps the panel from growing without limit. With 61000 characters and the first line
            ' feed at or after position 20000 found at 20015, the first 20015 characters are
            ' removed, including that line feed, and about 40985 remain. If no line feed follows
            ' position 20000, the whole panel is cleared instead.
            If zzLen > 60000 Then
              rtb3.Visible = False
              rtb3.ReadOnly = False
              Dim sReadText As String = rtb3.Text
              Dim StartPos As Integer = InStr(20000, sReadText, vbLf, CompareMethod.Text)
              If StartPos > 0 Then
                rtb3.SelectionStart = 0
                rtb3.SelectionLength = StartPos
                rtb3.SelectedText = ""
              Else
                rtb3.Text = ""
              End If
              zzLen = Len(rtb3.Text)
              rtb3.SelectionStart = zzLen
              rtb3.ReadOnly = True
              rtb3.Visible = True
            End If

            ' The timestamp and the message are inserted separately, each at the current end of
            ' the text, so the black timestamp colour does not carry over into the message colour.
            rtb3.SelectionStart = rtb3.Text.Length
            rtb3.SelectionColor = Color.Black
            rtb3.SelectedText = TimeString & ": "

            rtb3.SelectionStart = rtb3.Text.Length
            rtb3.SelectionColor = SelCol
            rtb3.SelectedText = txt & vbLf
          End If

          ' Reached for every call that passes the outer checks, whether or not the panel was
          ' updated.
          WriteLogFile(AppDir & "19000.log", txt)
        End If
      End If
    End If
  End Sub

  Private Sub AddToInfoLabel(ByVal txt As String, ByVal xduration As Integer, Optional ByVal FontHeight As Integer = 24)
    If Not CancelProgram Then
      ' Called from worker threads, so the update is marshalled to the UI thread. The form is
      ' asked: under Mono the hidden txt2 has no window handle and never reports InvokeRequired.
      If Me.InvokeRequired Then
        Dim d As New AddTxt2Callback(AddressOf AddToInfoLabel)
        Me.Invoke(d, New Object() {txt, xduration, FontHeight})
      Else
        txt2.Text = txt
        touchscreenF.SetInfoLabel(txt, xduration, FontHeight)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Works like AddToInfoLabel: it marshals to the UI thread when needed, mirrors the text into
  ''' txt3 and hands the duration, progress-bar flag and colour to the touchscreen form.
  ''' </summary>
  Private Sub AddToMiddleLabel(ByVal txt As String, ByVal xduration As Integer, ByVal DisplayProgressBar As Boolean, ByVal xColor As System.Drawing.Color)
    If Not CancelProgram Then
      If Me.InvokeRequired Then
        Dim d As New AddTxt3Callback(AddressOf AddToMiddleLabel)
        Me.Invoke(d, New Object() {txt, xduration, DisplayProgressBar, xColor})
      Else
        txt3.Text = txt
        touchscreenF.SetMiddleLabel(txt, xduration, DisplayProgressBar, xColor)
      End If
    End If
  End Sub

  ''' <summary>
  ''' A one-shot interval timer whose state lives in static locals, so each timer function in this
  ''' file keeps its own independent countdown. Mode 1 records the current tick and the interval and
  ''' returns False. Mode 2 returns True once the interval has elapsed. Any other mode returns
  ''' False.
  ''' </summary>
  Private Function PassThroughTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()                  '3seconds
        ReloadValue = msec
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        ' A tick count below the start tick (counter wrap or reset) counts as expired. Example:
        ' loaded with 3000 at tick 10000, a read at 12999 gives False and a read at 13000 gives
        ' True.
        If StartTicks > ActTickCount OrElse ActTickCount - StartTicks >= ReloadValue Then
          ' Zeroing the interval latches the timer, so every later read returns True until mode 1
          ' reloads it.
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  ''' <summary>
  ''' Same load/read scheme with its own state. InitProgram loads it with 3000 ms.
  ''' </summary>
  Private Function StatusTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()                  '3seconds
        ReloadValue = msec
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        If StartTicks > ActTickCount OrElse ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  Private Function StatusTimer2(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()                  '3seconds
        ReloadValue = msec
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        If StartTicks > ActTickCount OrElse ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function
  Private Function SendEventTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()
        ReloadValue = msec                  '3seconds
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        If StartTicks > ActTickCount OrElse ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  ''' <summary>
  ''' Same scheme. InitProgram loads it with PSrvAliveInterval.
  ''' </summary>
  Private Function PSrvAliveTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()                  '3seconds
        ReloadValue = msec
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        If StartTicks > ActTickCount OrElse ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  Private Function TrsDataTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()
        ReloadValue = msec                  '3seconds
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        If StartTicks > ActTickCount OrElse ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  ''' <summary>
  ''' Setting this value blocks the caller for that many milliseconds. DoEvents keeps the UI
  ''' responsive, but it also lets other event handlers run during the wait.
  ''' </summary>
  Private WriteOnly Property xWait0() As Integer
    Set(ByVal Value As Integer)
      xWait0Timer(Value, 1)
      Do Until xWait0Timer(0, 2) = True
        DoEvents()
      Loop
    End Set
  End Property

  Private Function xWait0Timer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()                  '3seconds
        ReloadValue = msec
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        ' Or evaluates both sides, but neither side has side effects, so the result matches the
        ' OrElse form used by the other timers.
        If StartTicks > ActTickCount Or ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  ''' <summary>
  ''' Uses its own timer state, so a wait started here while an xWait0 wait is pumping events does
  ''' not reset the other wait.
  ''' </summary>
  Private WriteOnly Property xWait1() As Integer
    Set(ByVal Value As Integer)
      xWait1Timer(Value, 1)
      Do Until xWait1Timer(0, 2) = True
        DoEvents()
      Loop
    End Set
  End Property

  Private Function xWait1Timer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()                  '3seconds
        ReloadValue = msec
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        If StartTicks > ActTickCount Or ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  Private WriteOnly Property xWait2() As Integer
    Set(ByVal Value As Integer)
      xWait2Timer(Value, 1)
      Do Until xWait2Timer(0, 2) = True
        DoEvents()
      Loop
    End Set
  End Property

  Private Function xWait2Timer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()
        ReloadValue = msec ' 3seconds
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        If StartTicks > ActTickCount Or ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  Private Sub DisableScreenSaver()
  End Sub

  ''' <summary>
  ''' Creates the socket only if none exists yet and binds it to udpConnectPort1. Returns True on
  ''' success. On any error it falls through to ErrExit and returns the default False.
  ''' </summary>
  Private Function Udp1StartListener() As Boolean
    On Error GoTo ErrExit
    If udpSock1 Is Nothing Then
      udpSock1 = New winsock
    End If
    With udpSock1
      .Protocol = ProtocolType.Udp
      .LocalIP = "0.0.0.0"
      .Bind(udpConnectPort1, "")
      .Listen(False)
      AddToRtb1("UDP Listener started...", Color.Blue, False)
      Return True
    End With
ExitPoint:
    Exit Function
' Reports the failure, including the local IP and port, in red to the log (forced even outside
' debug mode) and on the touchscreen info label with duration -1 and font height 8.
ErrExit:
    Dim sMsg As String = BuildErrMsg(Err, using2S("Udp1StartListener - # - #", udpSock1.LocalIP, CStr(udpConnectPort1)))
    AddToRtb3(sMsg, Color.Red, True)
    touchscreenF.SetInfoLabel(sMsg, -1, 8)
    Resume ExitPoint
  End Function

  ' *
  ' * CheckingTimer
  ' *
  Private Function TcpCheckConnectionDurationTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
    Static StartTicks As Integer
    Static ReloadValue As Integer
    Static ActTickCount As Integer

    Select Case mode
      Case 1      ' load timer
        StartTicks = Get_TickCount()
        ReloadValue = msec
      Case 2      ' read timer
        ActTickCount = Get_TickCount()
        If StartTicks > ActTickCount OrElse ActTickCount - StartTicks >= ReloadValue Then
          ReloadValue = 0
          Return True
        End If
    End Select
  End Function

  ''' <summary>
  ''' Same as Udp1StartListener, but for udpSock2 on udpConnectPort2, logging to rtb2.
  ''' </summary>
  Private Function Udp2StartListener() As Boolean
    On Error GoTo ErrExit
    If udpSock2 Is Nothing Then
      udpSock2 = New winsock
    End If
    With udpSock2
      .Protocol = ProtocolType.Udp
      .LocalIP = "0.0.0.0"
      .Bind(udpConnectPort2, "")
      .Listen(False)
      AddToRtb2("UDP Listener started...", Color.Blue, False)
      Return True
    End With
ExitPoint:
    Exit Function
ErrExit:
    Dim sMsg As String = BuildErrMsg(Err, using2S("Udp2StartListener - # - #", udpSock2.LocalIP, CStr(udpConnectPort2)))
    AddToRtb2(sMsg, Color.Red, True)
    touchscreenF.SetInfoLabel(sMsg, -1, 8)
    Resume ExitPoint
  End Function

  ''' <summary>
  ''' Unlike the UDP listeners, this one sets LocalPort and calls Listen(True) instead of calling
  ''' Bind.
  ''' </summary>
  Private Function TcpStartListener() As Boolean
    On Error GoTo ErrExit
    If tcpListenerSocket Is Nothing Then
      tcpListenerSocket = New winsock
    End If
    With tcpListenerSocket
      .Protocol = ProtocolType.Tcp
      .LocalIP = "0.0.0.0"
      .LocalPort = tcpConnectPort
      .Listen(True)
      AddToRtb3("TCP Listener started...", Color.Blue, False)
      Return True
    End With
ExitPoint:
    Exit Function
ErrExit:
    Dim sMsg As String = BuildErrMsg(Err, using2S("TcpStartListener - # - #", tcpListenerSocket.LocalIP, CStr(tcpConnectPort)))
    AddToRtb3(sMsg, Color.Red, True)
    touchscreenF.SetInfoLabel(sMsg, -1, 8)
    Resume ExitPoint
  End Function

  ''' <summary>
  ''' Opens xcom1 on DEVICE_COM_A at 38400 baud, no parity, 8 data bits and 1 stop bit, with no
  ''' handshaking and RTS off. Returns False after reporting any error.
  ''' </summary>
  Private Function Open_COM_A() As Boolean
    On Error GoTo ErrExit
    With xcom1
      .CommPort = DEVICE_COM_A
      .Handshaking = xcomm.HandshakeEnum.comNone
      .Settings = "38400,n,8,1"
      .RTSEnable = False
      .PortOpen = True
      AddToRtb2(using1I("COM# opened...", DEVICE_COM_A), Color.Blue, False)
      Return True
    End With
ExitPoint:
    Exit Function
ErrExit:
    Dim sMsg As String = BuildErrMsg(Err, "Open COM " & CStr(DEVICE_COM_A) & " - 38400,n,8,1")
    AddToRtb2(sMsg, Color.Red, True)
    touchscreenF.SetInfoLabel(sMsg, -1, 8)
    Resume ExitPoint
  End Function

  ''' <summary>
  ''' Same settings as Open_COM_A on xcom2, except that RTSEnable is not set here and keeps its
  ''' current value.
  ''' </summary>
  Private Function Open_COM_B() As Boolean
    On Error GoTo ErrExit
    With xcom2
      .CommPort = DEVICE_COM_B
      .Handshaking = xcomm.HandshakeEnum.comNone
      .Settings = "38400,n,8,1"
      .PortOpen = True
      AddToRtb2(using1I("COM# opened...", DEVICE_COM_B), Color.Blue, False)
      Return True
    End With
ExitPoint:
    Exit Function
ErrExit:
    Dim sMsg As String = BuildErrMsg(Err, "Open COM " & CStr(DEVICE_COM_B) & " - 38400,n,8,1")
    AddToRtb2(sMsg, Color.Red, True)
    touchscreenF.SetInfoLabel(sMsg, -1, 8)
    Resume ExitPoint
  End Function

  ''' <summary>
  ''' Runs the start sequence in a fixed order and returns False at the first failing step.
  ''' Resources opened before that step stay open, and InitProgramOk stays unset.
  ''' </summary>
  Private Function InitProgram() As Boolean
    Dim s As String, sTmp As String, sDbMsg As String
    sDbMsg = ""

    AddToRtb0(TagDatumZeit(False), Color.Green, True)
    AddToRtb0(using1S("# started...", XXX_ITT), Color.Blue, True)

    ' sDbMsg is passed in and afterwards shown in the info label and the debug output, in red form
    ' on failure.
    If Not itt4db1.itt4_ConnectAsDOMITTDBA(sDbMsg) Then
      sTmp = using1S(lg(1), ITT_DB_START)
      AddToInfoLabel(sTmp, 3000)
      AddToInfoLabel(sDbMsg, -1, 8)
      DisplayDebugMsg(sDbMsg, True)
      Return False
    End If
    DisplayDebugMsg(sDbMsg, False)

    If Not itt4db2.itt4_ConnectAsDOMITTDBA(sDbMsg) Then
      sTmp = using1S(lg(1), ITT_DB_START)
      AddToInfoLabel(sTmp, 3000)
      AddToInfoLabel(sDbMsg, -1, 8)
      DisplayDebugMsg(sDbMsg, True)
      Return False
    End If
    DisplayDebugMsg(sDbMsg, False)

    If Not itt4db3.itt4_ConnectAsDOMITTDBA(sDbMsg) Then
      sTmp = using1S(lg(1), ITT_DB_START)
      AddToInfoLabel(sTmp, 3000)
      AddToInfoLabel(sDbMsg, -1, 8)
      DisplayDebugMsg(sDbMsg, True)
      Return False
    End If
    DisplayDebugMsg(sDbMsg, False)

    sTmp = using1S(lg(2), ITT_DB_START)
    touchscreenF.SetInfoLabel(sTmp, 500, 24)

    '----> read config
    If Not itt4db1.Get_ITT_Config(sDbMsg) Then
      sTmp = using1S(lg(3), ITT_DB_START)
      AddToInfoLabel(sTmp, 3000)
      AddToInfoLabel(sDbMsg, -1, 8)
      DisplayDebugMsg(sDbMsg, True)
      Return False
    End If
    DisplayDebugMsg(sDbMsg, False)

    ' Comparisons bind tighter than Or, so the flag is True when DeviceSNr equals -1 or AESKey32
    ' is empty. CloseDatabaseTimerAndListener reads the same flag to decide whether udpSock1 must
    ' be closed.
    Show_udp19021F = DeviceSNr = -1 Or AESKey32 = ""
    If Show_udp19021F Then
      ' A new socket is created on every start, so the Is Nothing check in Udp1StartListener finds
      ' it and does not create a second one.
      udpSock1 = New winsock
      s = LCase(udpSock1.LocalHostName)
      AddToRtb1("UDP-Listener" & _
                using2S(" (#/#)", s, CStr(udpConnectPort1)), _
                Color.Blue, False)

      If Not Udp1StartListener() Then
        Return False
      End If
      sTmp = lg(4)
      touchscreenF.SetInfoLabel(sTmp, 500, 24)
    End If

    ' Both COM ports must open before the UDP listener on udpSock2 is started.
    If Not Open_COM_A() Then
      Return False
    End If

    If Not Open_COM_B() Then
      Return False
    End If

    udpSock2 = New winsock
    s = LCase(udpSock2.LocalHostName)
    AddToRtb2("UDP-Listener" & _
              using2S(" (#/#)", s, CStr(udpConnectPort2)), _
              Color.Blue, False)

    If Not Udp2StartListener() Then
      Return False
    End If
    sTmp = lg(5)
    touchscreenF.SetInfoLabel(sTmp, 500, 24)

    ' ---> Init first domcom-Com-channel
    With domcom
      ' The first domcom channel runs over the serial port xcom1 and has no socket.
      .CommObject = xcom1
      .SockObject = Nothing
    End With

    tcpListenerSocket = New winsock
    s = LCase(tcpListenerSocket.LocalHostName)
    AddToRtb3("TCP-Listener" & _
              using2S(" (#/#)", s, CStr(tcpConnectPort)), _
              Color.Blue, False)

    If Not TcpStartListener() Then
      Return False
    End If
    sTmp = lg(6)
    touchscreenF.SetInfoLabel(sTmp, 500, 24)

    ' These start values are set only after every listener and port is open, immediately before
    ' the timers that rely on them are enabled.
    LastLogoutTickCount = Get_TickCount()
    DoEventCmdAnyway = True

    StatusTimer(3000, 1)
    TempEventDataExists = True

    PSrvAliveInterval = ALIVE_INTERVAL_30
    PSrvAliveTimer(PSrvAliveInterval, 1)
    ' Only True when both AESKey32 and PSrvIPData are non-empty.
    PSrvConOk = AESKey32 <> "" AndAlso PSrvIPData <> ""
    ' udpTimer1 is enabled here even when udpSock1 was not started, while the close routine
    ' disables it only when Show_udp19021F is set.
    udpTimer1.Interval = 1000
    udpTimer1.Enabled = True
    udpTimer2.Interval = ALIVE_INTERVAL_5
    udpTimer2.Enabled = True
    tcpListenerTimer.Interval = 400
    tcpListenerTimer.Enabled = True
    InitProgramOk = True
    Return True
  End Function

  ''' <summary>
  ''' Disconnects the database handles and then stops each timer before closing the socket or port
  ''' it serves. The DoEvents after each timer stop lets messages that are already queued run before
  ''' the resource goes away.
  ''' </summary>
  Private Sub CloseDatabaseTimerAndListener()

    Dim sDbMsg As String = ""

    If els4db1 IsNot Nothing Then
      els4db1.els4_DisconnectDomtronic(sDbMsg)
      els4db1.itt4_DisconnectDOMITTDBA(sDbMsg)
      els4db1 = Nothing
    End If

    If itt4db1 IsNot Nothing Then
      itt4db1.itt4_DisconnectDOMITTDBA(sDbMsg)
      itt4db1 = Nothing
    End If

    If itt4db2 IsNot Nothing Then
      itt4db2.itt4_DisconnectDOMITTDBA(sDbMsg)
      itt4db2 = Nothing
    End If

    If itt4db3 IsNot Nothing Then
      itt4db3.itt4_DisconnectDOMITTDBA(sDbMsg)
      itt4db3 = Nothing
    End If

    tcpListenerTimer.Enabled = False
    DoEvents()
    If tcpListenerSocket IsNot Nothing Then
      tcpListenerSocket.xClose()
      tcpListenerSocket = Nothing
    End If

    udpTimer2.Enabled = False
    comTimer.Enabled = False
    DoEvents()
    ' The send thread gets 400 ms to finish, with message pumping, and is aborted only if it is
    ' still alive after that.
    If comTimerActive AndAlso SendThread IsNot Nothing Then
      If SendThread.IsAlive Then
        xWait0 = 400
        If SendThread.IsAlive Then
          SendThread.Abort()
        End If
      End If
      SendThread = Nothing
    End If
    If udpSock2 IsNot Nothing Then
      udpSock2.xClose()
      udpSock2 = Nothing
    End If

    ' udpSock1 only exists when InitProgram took the Show_udp19021F branch.
    If Show_udp19021F Then
      udpTimer1.Enabled = False
      DoEvents()
      If udpSock1 IsNot Nothing Then
        udpSock1.xClose()
        udpSock1 = Nothing
      End If
    End If

    AES = Nothing

    IPF = Nothing

    If xcom1 IsNot Nothing Then
      If xcom1.PortOpen Then
        xcom1.PortOpen = False
      End If
      xcom1 = Nothing
    End If

    ' RecvThread2 is stopped after xcom1 is closed and before xcom2 is closed.
    If RecvThread2 IsNot Nothing Then
      If (RecvThread2.IsAlive) Then
        RecvThread2.Abort()
      End If
      RecvThread2 = Nothing
    End If

    If xcom2 IsNot Nothing Then
      If xcom2.PortOpen Then
        xcom2.PortOpen = False
      End If
      xcom2 = Nothing
    End If

    ' The domcom reference to the serial object is cleared before domcom itself is released.
    If domcom IsNot Nothing Then
      domcom.CommObject = Nothing
      domcom = Nothing
    End If

  End Sub


  ''' <summary>
  ''' When a network is available, reads the subnet mask, gateway and MAC for ip and stores each
  ''' setting both as text and in converted form, writing it to the ini file. XMAC is always reset
  ''' to an empty string first. If the lookup fails, a message box is shown and nothing is stored.
  ''' </summary>
  Private Sub HandleIPConfig(ByVal ip As String, ByRef XMAC As String)
    Dim subnetmask As String = ""
    Dim Gateway As String = ""
    XMAC = ""
    Dim sMsg As String = ""
    If NetworkAvailable Then
      If Not GetIPData(ip, subnetmask, Gateway, XMAC, sMsg) Then
        MsgBox1(sMsg, MsgBoxStyle.Exclamation, "")
        Exit Sub
      End If
      ' A 17-character MAC is taken as six colon-separated pairs, and its last four pairs form the
      ' serial number. Example: 00:1A:2B:3C:4D:5E gives 2B3C4D5E. The serial is kept only if that
      ' text parses as hex.
      If Len(XMAC) = 17 Then
        Dim SNr8 As String = Mid(XMAC, 7, 2) & Mid(XMAC, 10, 2) & Mid(XMAC, 13, 2) & Mid(XMAC, 16, 2)
        If IsNumeric("&H" & SNr8) Then
          PELSAZO_SNr8 = SNr8
          PELSAZO_SNr = valHexStrI(PELSAZO_SNr8)
          PELSAZO_TypSNr5 = Hex2StringToString(PELSAZO_Typ2 & PELSAZO_SNr8)
          WriteIniString(ITT_Inifile, "Settings", "PELSAZO_SNr", PELSAZO_SNr8)
        End If
      End If

      IP_Address = ip
      IP_Address4 = Hex2StringToString(IPF.IpToString4Hex(IP_Address))
      WriteIniString(ITT_Inifile, "Settings", "IP_Address", ip)
      IP_SubnetMask = subnetmask
      IP_SubnetMask4 = Hex2StringToString(IPF.IpToString4Hex(IP_SubnetMask))
      WriteIniString(ITT_Inifile, "Settings", "IP_SubnetMask", IP_SubnetMask)
      If Gateway = "" Then
        Gateway = "0.0.0.0"
      End If
      IP_Gateway = Gateway
      IP_Gateway4 = Hex2StringToString(IPF.IpToString4Hex(IP_Gateway))
      WriteIniString(ITT_Inifile, "Settings", "IP_Gateway", IP_Gateway)
    End If
  End Sub

End Class
