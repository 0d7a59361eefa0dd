' Periodic timer handlers for the main form: Timer1 refreshes the status bars and touchscreen
' labels for the device, PSrv and Els connections and runs an hourly task block, Timer2 runs the
' database checks through els4db1 and reconnects the Els database, comTimer shows the database
' icon and in event mode sends alive messages and starts ComStatusThread, and two UDP timers keep
' their listeners open. Each handler has a Busy or link flag so a tick that arrives while the
' previous one is still running returns at once. Timer2 skips its database steps while any of the
' HandleEventDataActive, ComSendReceiveActive, HandleTrsDataActive or HandleTcpDataActive flags is
' set. Timer2 and comTimer share Set_PicDbSrv_Visible, which Timer2 sets to 1 before a database
' call and to 0 after it, and which comTimer turns into the picDbSrv visibility. Once
' RestartErrorMsgDone is set, Timer2 stops and Timer1 only updates the clock and checks for a
' cancel request.
Imports System.Resources
Imports System.Net

Imports PELSAZO.PELSAZO1
Imports PELSAZO.FUNCTIONS1
Imports PELSAZO.DATABASE1
Imports PELSAZO.DBODBC1

Partial Public Class pelsazoF
    Inherits System.Windows.Forms.Form

#Region "timer - events"

    ' Timer - update status display
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' One flag per hour 0 to 23, with at most one set at a time; the hourly block runs
        ' whenever the current hour's flag is False, which happens on the first tick after start
        ' and on the first tick of each new hour.
        Static ftasks(23) As Boolean
        ' Last connection states shown on the touchscreen; they start as True, so an OK state at
        ' start shows nothing and only a failure produces a message.
        Static cc4ConOkOld As Boolean = True
        Static pc4ConOkOld As Boolean = True
        Static els4ConOkOld As Boolean = True
        Dim zeit As String
        Dim s2 As String

        ' The timer stops for good here and Timer1Busy stays as it is.
        If CancelProgram Then
            Timer1.Enabled = False
            Exit Sub
        End If

        ' The Busy flag keeps ticks from overlapping if a called routine pumps messages while this
        ' tick is still running.
        If Timer1Busy = True Then Exit Sub
        Timer1Busy = True

        ' zeit is reused below as a scratch string for tooltips and label texts, not only for the
        ' time.
        zeit = TagDatumZeit()

        stb2.Items(1).Text = Space(1) & zeit & Space(1)

        ' RestartErrorMsgDone is set at the end of this block when a restart error is shown, and
        ' from then on the whole block is skipped.
        If RestartErrorMsgDone = False Then

            If DO_DEBUGMODE = False Then
                ' Outside debug mode the form is hidden again on every tick, so showing it
                ' elsewhere does not last.
                If Me.Visible = True Then Me.Visible = False
            End If

            ' --- server connection status messages
            s2 = TimeString

            ' Each status item is written only when its text differs, so unchanged items are not
            ' rewritten on every tick.
            If stb1.Items(1).Text <> CStr(PSrvConOkCnt) Then stb1.Items(1).Text = CStr(PSrvConOkCnt)
            If stb1.Items(2).Text <> CStr(PSrvConFailedCnt) Then stb1.Items(2).Text = CStr(PSrvConFailedCnt)

            zeit = "acm: " + DeviceTyp2 + "." + DeviceSNr8
            If stb1.Items(4).Text <> zeit Then stb1.Items(4).Text = zeit


            ' itt4ConfigDone is a one-shot flag. Setting the three old states back to True means a
            ' connection that is still down is reported again on later ticks.
            If itt4ConfigDone = True Then
                itt4ConfigDone = False
                ' reset info/error label
                AddToMiddleLabel(lg(54), 4000, False, Color.DarkGreen)
                touchscreenF.SetErrorLabel("", False, False)

                ' Setting the old states back to True makes any connection that is still down
                ' differ from its stored value, so the blocks below show its error again.
                cc4ConOkOld = True
                pc4ConOkOld = True
                els4ConOkOld = True
            End If

            ' cc4  -  status
            If DeviceConOk = True AndAlso DeviceConDone = True Then
                If stb1.Items(5).Text <> lg(55) Then
                    stb1.Items(5).ForeColor = Color.Black
                    stb1.Items(5).Text = lg(55)
                    zeit = lg(9)
                    stb1.Items(5).ToolTipText = zeit
                End If
            Else
                If stb1.Items(5).Text <> "---" Then
                    stb1.Items(5).ForeColor = Color.Red
                    stb1.Items(5).Text = "---"
                    ' The tooltip tells a connection that failed after an attempt (DeviceConDone
                    ' True) apart from one that has not been attempted yet.
                    If DeviceConDone = True Then
                        zeit = lg(8)
                    Else
                        zeit = lg(56)
                    End If
                    stb1.Items(5).ToolTipText = zeit
                End If
            End If

            ' display connection status
            If DeviceConDone = True AndAlso DeviceConOk <> cc4ConOkOld Then
                ' The stored state is updated only when lbl4 is in the expected state. Recovery
                ' clears the error only if lbl4 still shows this connection's failure text, and a
                ' failure is shown only if lbl4 is empty. Otherwise the change stays pending and
                ' is retried on later ticks, so, for example, a device failure waits while lbl4
                ' shows the server error.
                If DeviceConOk = True Then
                    If touchscreenF.lbl4.Text = lg(8) Then
                        zeit = lg(9)
                        touchscreenF.SetErrorLabel("", False, False)
                        touchscreenF.SetInfoLabel(zeit, ALIVE_INTERVAL_5, 24)
                        cc4ConOkOld = DeviceConOk
                    End If
                Else
                    ' An empty lbl4 means no other error is shown, so this failure text does not
                    ' overwrite another one.
                    If touchscreenF.lbl4.Text = "" Then
                        zeit = lg(8)
                        touchscreenF.SetErrorLabel(zeit, False, False)
                        cc4ConOkOld = DeviceConOk
                    End If
                End If
            End If

            ' pc4  -  status
            If PSrvConOk = True AndAlso PSrvConDone = True Then
                If stb1.Items(3).Text <> "Ok" Then
                    stb1.Items(3).ForeColor = Color.Black
                    stb1.Items(3).Text = "Ok"
                    zeit = lg(57)
                    stb1.Items(3).ToolTipText = zeit
                End If
            Else
                If stb1.Items(3).Text <> "---" Then
                    stb1.Items(3).ForeColor = Color.Red
                    stb1.Items(3).Text = "---"
                    If PSrvConDone = True Then
                        zeit = lg(58)
                    Else
                        zeit = lg(59)
                    End If
                    stb1.Items(3).ToolTipText = zeit
                End If
            End If

            ' display connection status
            If PSrvConDone = True AndAlso PSrvConOk <> pc4ConOkOld Then
                ' The same pending-change rule as for the device connection, using the lg(58)
                ' failure text and the lg(57) info text.
                If PSrvConOk = True Then
                    If touchscreenF.lbl4.Text = lg(58) Then
                        zeit = lg(57)
                        touchscreenF.SetErrorLabel("", False, False)
                        touchscreenF.SetInfoLabel(zeit, ALIVE_INTERVAL_5, 24)
                        pc4ConOkOld = PSrvConOk
                    End If
                Else
                    If touchscreenF.lbl4.Text = "" Then
                        zeit = lg(58)
                        touchscreenF.SetErrorLabel(zeit, False, False)
                        pc4ConOkOld = PSrvConOk
                    End If
                End If
            End If

            ' display connection status
            If ElsConDone = True AndAlso ElsConOk <> els4ConOkOld Then
                ' The Els connection has no status bar item here; it is reported only through the
                ' touchscreen labels, with the same pending-change rule.
                If ElsConOk = True Then
                    If touchscreenF.lbl4.Text = lg(60) Then
                        zeit = lg(61)
                        touchscreenF.SetErrorLabel("", False, False)
                        touchscreenF.SetInfoLabel(zeit, ALIVE_INTERVAL_5, 24)
                        els4ConOkOld = ElsConOk
                    End If
                Else
                    If touchscreenF.lbl4.Text = "" Then
                        zeit = lg(60)
                        touchscreenF.SetErrorLabel(zeit, False, False)
                        els4ConOkOld = ElsConOk
                    End If
                End If
            End If

            ' NetworkStateChanged is a one-shot flag, so the host and server texts are rebuilt
            ' only after a network change, not on every tick.
            If NetworkStateChanged Then
                NetworkStateChanged = False

                stb1.Items(0).Text = "els4psrv: " + PSrvIPData + ":" + CStr(PSrvPort)

                Dim ipdata As IPHostEntry
                ' An empty host name makes Dns.GetHostEntry resolve the local machine, whose name
                ' is shown in lower case next to the address from IPF.
                ipdata = Dns.GetHostEntry("")
                stb2.Items(0).Text = Format2(XXX_ITT & ": " & LCase(ipdata.HostName), IPF.Get_RemoteIP("", 0))

                ipdata = Nothing

                ' The debug message says whether the network became available or went away with
                ' this change.
                If NetworkAvailable Then
                    DisplayDebugMsg(lg(76) + Space(1) + "...", True)
                Else
                    DisplayDebugMsg(lg(77), True)
                End If
            End If

            ' once per hour tasks
            Dim h As Integer = CInt(Microsoft.VisualBasic.Left(s2, 2))

            ' h comes from the first two characters of TimeString, which is in 24-hour HH:mm:ss
            ' form, so "14:05:09" gives 14 and indexes ftasks(14).
            If ftasks(h) = False Then
                Array.Clear(ftasks, 0, ftasks.Length)
                ftasks(h) = True

                If DO_DEBUGMODE Then
                    zeit = TagDatumZeit(False)
                    AddToRtb0(zeit, Color.Green, False)
                    AddToRtb2(zeit, Color.Green, False)
                    AddToRtb3(zeit, Color.Green, False)

                    If Show_udp19021F Then AddToRtb1(zeit, Color.Green, False)
                End If

                ' Wochentag is reset to 0 once per hour, in or out of debug mode.
                Wochentag = 0
            End If

            ' A non-empty RestartErrorMsg is shown as an error and the database timer and listener
            ' are closed. Setting RestartErrorMsgDone stops this block and makes Timer2 disable
            ' itself on its next tick.
            If RestartErrorMsg <> "" Then
                touchscreenF.SetErrorLabel(RestartErrorMsg, False, True)
                CloseDatabaseTimerAndListener()
                RestartErrorMsgDone = True
            End If
        End If

        ' This runs even after a restart error, so a cancel request still closes the form.
        If CancelProgramRequest Then
            Timer1.Enabled = False
            Me.Close()
            Exit Sub
        End If

        Timer1Busy = False
    End Sub

    ' Timer - update database
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        ' Selects the next database step. Values of 0 or more run els4db1.Check_NextStammNr with
        ' that value. Below zero, the tick goes to the scheduling branch, whose steps start only
        ' when the value is exactly -1. Its default of 0 makes the first tick run a check.
        Static ElsCheckStammNr As Integer
        ' Tick counters that stop at their cap, so reaching 60 (or 300 for cnt5) means that many
        ' ticks have passed since they were set back to 1. cnt5 starts at 300 so the first
        ' scheduled round can begin at once.
        Static cnt2 As Integer = 1
        Static cnt3 As Integer = 1
        Static cnt4 As Integer = 1
        Static cnt5 As Integer = 300

        Dim msg As String
        Dim msg2 As String

        Dim errNr As Integer
        Dim errMsg As String

        ' A restart error stops database work for good, as well as program cancel.
        If CancelProgram OrElse RestartErrorMsgDone = True Then
            Timer2.Enabled = False
            Exit Sub
        End If

        If Timer2Busy = True Then Exit Sub
        Timer2Busy = True

        If cnt2 < 60 Then cnt2 += 1
        If cnt3 < 60 Then cnt3 += 1
        If cnt4 < 60 Then cnt4 += 1
        If cnt5 < 300 Then cnt5 += 1

        If NetworkAvailable = True Then

            ' Database work needs a device serial number and an AES key; without either the tick
            ' does only the counter updates.
            If DeviceSNr <> -1 AndAlso AESKey32 <> "" Then

                ' CheckElsIttConfig is a request flag. The config check waits until the Els
                ' connection is up and none of the four Active flags is set.
                If CheckElsIttConfig Then

                    ' check elsitt.config
                    If ElsConOk Then
                        If HandleEventDataActive = False Then
                            If ComSendReceiveActive = False Then
                                If HandleTrsDataActive = False Then
                                    If HandleTcpDataActive = False Then

                                        ' These values are saved before the check so that any
                                        ' change the check makes to them can be detected
                                        ' afterwards.
                                        Dim devNr As Integer = ITT_DEVICE_NR
                                        Dim groupID As Integer = ITT_GROUP_ID
                                        Dim devDesc As String = ITT_DEVICE_DESC

                                        ' The request is cleared before the call, so each request
                                        ' gets one attempt even if the check fails.
                                        CheckElsIttConfig = False
                                        msg = ""
                                        CheckStammNrActive = True
                                        ' Any exception from the check goes into Err instead of
                                        ' escaping the handler; CheckOk then stays False because
                                        ' the assignment is skipped.
                                        On Error Resume Next
                                        ' Set_PicDbSrv_Visible tells comTimer_Tick to show the
                                        ' database icon (1) or hide it (0) around the call.
                                        Set_PicDbSrv_Visible = 1
                                        Dim CheckOk As Boolean = els4db1.Check_ElsIttConfig(msg)
                                        Set_PicDbSrv_Visible = 0
                                        ' Err is read before On Error GoTo 0, because that
                                        ' statement clears it.
                                        errNr = Err.Number
                                        errMsg = Err.Description
                                        On Error GoTo 0

                                        If DO_DEBUGMODE = True AndAlso errNr <> 0 Then
                                            msg2 = "Timer2_Tick() - Check_ElsIttConfig()" & vbNewLine
                                            msg2 += using2S("Error: # - #", CStr(errNr), errMsg)
                                            MsgBox1(msg2, MsgBoxStyle.Exclamation, "")
                                        End If

                                        CheckStammNrActive = False
                                        ' The check's message is always shown; CheckOk decides
                                        ' only whether it is shown as an error.
                                        If CheckOk = True Then
                                            DisplayDebugMsg(msg, False)
                                        Else
                                            DisplayDebugMsg(msg, True)
                                        End If

                                        ' read new device data from elsitt.conifg? - RestartErrorMsgDone
                                        If ITT_DEVICE_NR <> devNr OrElse ITT_GROUP_ID <> groupID Then
                                            ' A new device number or group ID updates the window
                                            ' title. Setting ElsCheckAll and step 0 starts a full
                                            ' check from the beginning.
                                            msg = lg(18) + ": " + CStr(ITT_DEVICE_NR) + " / " + using1I(lg(19), ITT_GROUP_ID)
                                            Me.Text = Format2(XXX_ITT, msg)

                                            ' update all data
                                            ElsCheckAll = True
                                            ElsCheckStammNr = 0
                                        End If

                                        ' update logout time by touchscreen
                                        If ElsCheckAll OrElse ITT_DEVICE_DESC <> devDesc Then
                                            ' A reset to 0 when a full check is pending or the
                                            ' device description changed.
                                            LastLogoutTickCount = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Only one database step runs per tick, and only while none of the four Active
                ' flags is set; otherwise the same step is tried again on the next tick.
                If ElsCheckStammNr >= 0 Then

                    If HandleEventDataActive = False Then
                        If ComSendReceiveActive = False Then
                            If HandleTrsDataActive = False Then
                                If HandleTcpDataActive = False Then


                                    Dim devNr As Integer = ITT_DEVICE_NR
                                    Dim groupID As Integer = ITT_GROUP_ID

                                    msg = ""
                                    CheckStammNrActive = True
                                    On Error Resume Next
                                    Set_PicDbSrv_Visible = 1
                                    ' ElsCheckStammNr is passed as the step to run; the scheduling
                                    ' branch below starts only after it is back at -1.
                                    Dim CheckOk As Boolean = els4db1.Check_NextStammNr(ElsCheckStammNr, msg, "", "")
                                    Set_PicDbSrv_Visible = 0
                                    errNr = Err.Number
                                    errMsg = Err.Description
                                    On Error GoTo 0

                                    If DO_DEBUGMODE = True AndAlso errNr <> 0 Then
                                        msg2 = using1I("Timer2_Tick() - Check_NextStammNr(#)", ElsCheckStammNr) & vbNewLine
                                        msg2 += using2S("Error: # - #", CStr(errNr), errMsg)
                                        MsgBox1(msg2, MsgBoxStyle.Exclamation, "")
                                    End If

                                    CheckStammNrActive = False
                                    If CheckOk = True Then
                                        DisplayDebugMsg(msg, False)
                                    Else
                                        DisplayDebugMsg(msg, True)
                                    End If

                                    ' read new device data from elsitt.conifg? - RestartErrorMsgDone
                                    If ITT_DEVICE_NR <> devNr OrElse ITT_GROUP_ID <> groupID Then
                                        ' Unlike the config check, a device change found here only
                                        ' updates the title and does not start a full check.
                                        msg = lg(18) + ": " + CStr(ITT_DEVICE_NR) + " / " + using1I(lg(19), ITT_GROUP_ID)
                                        Me.Text = Format2(XXX_ITT, msg)
                                    End If

                                    ' Each step that runs sets cnt5 back to 1, so the five-minute
                                    ' wait counts from the last step. For example, a step at cnt5
                                    ' = 2 sets it to 1, and the next round can start about 299
                                    ' ticks after the steps stop. If cnt5 had already reached 300
                                    ' and no full check is pending, it is set to 290, which delays
                                    ' the next round by ten ticks.
                                    If cnt5 = 300 Then
                                        ' start every 5 minutes
                                        If ElsCheckAll = False Then cnt5 = 290      ' until next db-update is done
                                    Else
                                        cnt5 = 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' force update - update change-stamps & start update-check
                    If cnt5 = 300 Then
                        ' Round start: step 0 when a full check is pending, step 3 once after
                        ' UpdateTrsProgDates is requested, and step 2 otherwise, after
                        ' ForceStammNrUpdateCnt and StammNrUpdateDone are cleared.
                        cnt5 = 1
                        If ElsCheckAll Then
                            ElsCheckStammNr = 0
                        Else
                            If UpdateTrsProgDates Then
                                UpdateTrsProgDates = False
                                ElsCheckStammNr = 3
                            Else
                                ForceStammNrUpdateCnt = 0
                                StammNrUpdateDone = False
                                ElsCheckStammNr = 2
                            End If
                        End If
                    End If

                    ' update change-stamps of protected table
                    If StammNrDeleteDone AndAlso ElsCheckStammNr = -1 Then
                        ' The step-4 change-stamp update runs at most once per 60 ticks (cnt2). It
                        ' needs StammNrDeleteDone, an idle step of -1, no pending full check and
                        ' an open Els connection.
                        If ElsCheckAll = False Then
                            If ElsConOk Then
                                If cnt2 = 60 Then
                                    cnt2 = 1
                                    StammNrDeleteDone = False
                                    ElsCheckStammNr = 4
                                End If
                            End If
                        End If
                    End If

                    ' update table
                    If StammNrUpdateDone AndAlso ElsCheckStammNr = -1 Then
                        ' This block is skipped on a tick where step 4 was just scheduled, because
                        ' ElsCheckStammNr is no longer -1.
                        If ElsCheckAll = False Then
                            If ElsConOk Then

                                ' While ForceStammNrUpdateCnt counts down, cnt3 is held at 1, and
                                ' when the count reaches 0, cnt3 is set to 60 so step 2 restarts
                                ' on that same tick. For example, a count of 3 gives two waiting
                                ' ticks and a restart on the third. With no count, step 2 restarts
                                ' every 60 ticks.
                                If ForceStammNrUpdateCnt > 0 Then
                                    ForceStammNrUpdateCnt -= 1
                                    If ForceStammNrUpdateCnt = 0 Then
                                        cnt3 = 60
                                    Else
                                        ' no timer? - check next 10 minutes
                                        cnt3 = 1
                                    End If
                                End If

                                If cnt3 = 60 Then
                                    cnt3 = 1
                                    ' restart check update
                                    StammNrUpdateDone = False
                                    ElsCheckStammNr = 2
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' --- Connect elsitt.Config ---
        If ElsConDone AndAlso NetworkAvailable Then
            If DeviceSNr <> -1 AndAlso AESKey32 <> "" Then
                If ElsConOk = False Then
                    ' Reconnection is tried every 60 ticks (cnt4) while the Els connection is
                    ' down, or at once when Update_ODBC_DSN is set.
                    If cnt4 = 60 OrElse Update_ODBC_DSN = True Then
                        cnt4 = 1

                        If Update_ODBC_DSN = True Then

                            ' update ODBC-DSN - create DSN from config file
                            If Get_ELS_DbStart() Then
                                Dim err3 As Boolean
                                Dim msg3 As String = ""

                                ' err3 set by the DSN routine means registry access was denied;
                                ' otherwise msg3 carries the reason for the failure.
                                If CheckOrInsertSQLANY1xDSN(err3, msg3, False) = False Then

                                    msg = "Error writing ODBC-DSN.!" & vbNewLine
                                    If err3 = True Then
                                        msg += "Registry access denied"
                                    Else
                                        msg += msg3
                                    End If
                                    DisplayDebugMsg(msg, True)
                                End If
                            End If

                            ' The request is cleared whether or not the DSN write worked, so a
                            ' failed write is not tried again until it is requested again.
                            Update_ODBC_DSN = False
                        End If


                        ' reconnect
                        msg = ""
                        CheckStammNrActive = True
                        ' A local step number is used, so ElsCheckStammNr and the check schedule
                        ' are not changed by this reconnect attempt.
                        Dim cnr As Integer = 1
                        On Error Resume Next
                        Set_PicDbSrv_Visible = 1
                        Dim CheckOk As Boolean = els4db1.Check_NextStammNr(cnr, msg, "0C", "00000001")
                        Set_PicDbSrv_Visible = 0
                        errNr = Err.Number
                        errMsg = Err.Description
                        On Error GoTo 0

                        If DO_DEBUGMODE = True AndAlso errNr <> 0 Then
                            msg2 = "Timer2_Tick() - Check_NextStammNr(1, '0C', '00000001')" & vbNewLine
                            msg2 += using2S("Error: # - #", CStr(errNr), errMsg)
                            MsgBox1(msg2, MsgBoxStyle.Exclamation, "")
                        End If

                        If CheckOk = False Then DisplayDebugMsg(msg, True) Else DisplayDebugMsg(msg, False)

                        CheckStammNrActive = False
                    End If
                End If
            End If
        End If

        Timer2Busy = False

    End Sub


    ' ---------------------- timer - send status to client
    Private Sub comTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comTimer.Tick

        ' this timer activates the sendStatus-thread

        If CancelProgram Then
            comTimer.Enabled = False
            Exit Sub
        End If

        ' A small handshake with Timer2: 1 shows the icon and moves to 2, 0 hides it and moves to
        ' -1, so each change is applied once and the resting values 2 and -1 do nothing.
        If ShowEls4DbConIcon Then
            If Set_PicDbSrv_Visible = 1 Then
                touchscreenF.picDbSrv.Visible = True
                Set_PicDbSrv_Visible = 2
            End If

            If Set_PicDbSrv_Visible = 0 Then
                touchscreenF.picDbSrv.Visible = False
                Set_PicDbSrv_Visible = -1
            End If
        End If

        ' Sending status happens only in event mode; otherwise this tick only updates the icon.
        If EventMode Then

            ' --- server time tick ---
            If comTimerActive Then Exit Sub                 ' in progress
            ' Any running send, transfer or event handling, or missing device number, AES key or
            ' server address, skips this tick.
            If ComSendReceiveActive Then Exit Sub
            If HandleTrsDataActive Then Exit Sub
            If HandleEventDataActive Then Exit Sub          ' in progress

            If DeviceSNr = -1 Then Exit Sub
            If AESKey32 = "" Then Exit Sub
            If PSrvIPData = "" Then Exit Sub

            comTimerActive = True

            ' --- check status timer - start status thread ---
            If StatusTimer(0, 2) = False Then
                ' comTimerActive is cleared again on each early exit below, so the next tick can
                ' run.
                comTimerActive = False
                Exit Sub
            End If

            ' --- send ALIVE to psrv ---
            If PSrvAliveTimer(0, 2) Then
                ' The retry interval grows after failures. Each failed alive message adds
                ' ALIVE_INTERVAL_5, up to ALIVE_INTERVAL_120, and returns; a successful one sets
                ' the interval back to ALIVE_INTERVAL_30.
                If SendPSrvAlive() = False Then
                    PSrvAliveInterval += ALIVE_INTERVAL_5
                    If PSrvAliveInterval > ALIVE_INTERVAL_120 Then PSrvAliveInterval = ALIVE_INTERVAL_120
                    PSrvAliveTimer(PSrvAliveInterval, 1)
                    comTimerActive = False
                    Exit Sub
                Else
                    PSrvAliveInterval = ALIVE_INTERVAL_30
                    PSrvAliveTimer(PSrvAliveInterval, 1)
                End If
            End If

            ' --- com-status timer - polling ---
            If PSrvConOk = False Then
                ' Without a server connection, ComStatusPolling2 runs on this thread and no status
                ' thread is started.
                ComStatusPolling2()
                comTimerActive = False
                Exit Sub
            End If

            ' StatusTimer is set to 2000 here, and the StatusTimer(0, 2) check above decides when
            ' the status thread is next started.
            StatusTimer(2000, 1)

            ' --- re-start?
            If Not SendThread Is Nothing Then
                ' A thread that is still running gets one more tick: the first time it is found
                ' alive, RestartComStatusThread is set and the tick returns. If it is still alive
                ' on a later tick, it is aborted and replaced.
                If SendThread.IsAlive AndAlso Not RestartComStatusThread Then
                    ' show depracted thread
                    RestartComStatusThread = True

                    ' try to shutdown thread
                    Threading.Thread.Sleep(0)

                    ' count and perform garbage collection
                    GCcnt += 1
                    If GCcnt = 30 Then
                        GCcnt = 0
                        DoEvents()
                        ' Passing True makes GetTotalMemory run a full collection before
                        ' measuring, so this happens once per 30 thread overruns.
                        Dim memcount As Long = System.GC.GetTotalMemory(True)
                        If DO_DEBUGMODE Then
                            AddToRtb2("System.GC.GetTotalMemory: " & CStr(memcount), Color.DarkGreen, False)
                        End If
                    End If
                    Exit Sub
                End If

                If SendThread.IsAlive Then SendThread.Abort()

                RestartComStatusThread = False
                SendThread = Nothing
            End If

            ' A background thread does not keep the process running when the form closes.
            SendThread = New Threading.Thread(AddressOf ComStatusThread)
            SendThread.IsBackground = True
            SendThread.Start()
            Threading.Thread.Sleep(0)
            AddToRtb2("sendThread started...", Color.Blue, False)

        End If


    End Sub

#End Region

#Region "UDP-Processing"

    Private Sub udpTimer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles udpTimer1.Tick

        ' This flag is local to this handler and keeps ticks from overlapping, like the Busy flags
        ' of the other timers.
        Static udp19021link As Boolean

        If CancelProgram Then
            udpTimer1.Enabled = False
            Exit Sub
        End If

        If udp19021link Then Exit Sub

        udp19021link = True

        ' When the UDP view is hidden, the socket is closed, its panel is collapsed and this timer
        ' stops itself.
        If Show_udp19021F = False Then

            If udpSock1 IsNot Nothing Then
                udpSock1.xClose()
                udpSock1 = Nothing
            End If

            If sc1.Panel1Collapsed = False Then sc1.Panel1Collapsed = True

            udpTimer1.Enabled = False

        Else

            ' Any socket state other than Listening counts as broken. The socket is closed unless
            ' it is already closed, then replaced by a new listener, and udp19021_Error records
            ' whether starting it failed; the same check runs again on the next tick.
            If udpSock1.SocketState <> skwsock4.winsock.SocketStateEnum.Listening Then
                If udpSock1.SocketState <> skwsock4.winsock.SocketStateEnum.Closed Then udpSock1.xClose()
                udpSock1 = Nothing
                udp19021_Error = Udp1StartListener() = False
            End If
        End If
        udp19021link = False

    End Sub

    Private Sub udpTimer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles udpTimer2.Tick

        ' The same overlap guard and restart rule as udpTimer1, but this listener runs whether or
        ' not any view is shown.
        Static udp10002link As Boolean

        If CancelProgram Then
            udpTimer2.Enabled = False
            Exit Sub
        End If

        If udp10002link Then Exit Sub

        udp10002link = True

        ' A socket that is not listening is closed if needed and rebuilt, and udp10002_Error is
        ' set when Udp2StartListener fails, so starting is tried again on the next tick.
        If udpSock2.SocketState <> skwsock4.winsock.SocketStateEnum.Listening Then
            If udpSock2.SocketState <> skwsock4.winsock.SocketStateEnum.Closed Then udpSock2.xClose()
            udpSock2 = Nothing
            udp10002_Error = Udp2StartListener() = False
        End If

        udp10002link = False

    End Sub

#End Region

End Class
