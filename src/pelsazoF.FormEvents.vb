' Runs the main form's startup, shutdown and small UI actions, and packs reply data for UDP. Load
' optionally asks for a language, calls InitProgram, fills the status bar and hides the form
' unless DO_DEBUGMODE is set. Shown then starts the receive thread, asks the device for its serial
' number with command "N", confirms contact with "Q", shows network details and finally starts
' both timers. FormClosing is refused until Shown has set FormShownDone, and it saves any pending
' event data to a file. Udp1SendReturnData splits a string into encrypted 16-byte frames and adds
' a CRC and start and end bytes.
Imports System.IO.Ports
Imports System.Threading
Imports System.Net
Imports Microsoft.VisualBasic.FileIO.FileSystem

Imports Microsoft.VisualBasic.Compatibility

Imports skwsock4

Partial Public Class pelsazoF
    Inherits System.Windows.Forms.Form

    '================================================================================================================

    Private Sub pelsazoF_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Local flag. It only chooses which info label is shown at the end of this handler.
        Dim RestartRequired As Boolean
        Dim IPAddress As String
        Dim IPHost As String
        Dim rc As Integer
        Dim sData As String
        Dim q As String
        Dim p As String
        Dim sMACAddress As String
        Dim i, ii, zz As Integer
        DoEvents()
        IPAddress = IPF.Get_RemoteIP("", 0)
        If udpSock2 Is Nothing Then
            udpSock2 = New winsock
        End If
        ' udpSock2 is created here only if nothing has created it yet, so that its LocalHostName
        ' can be read for the status bar.
        IPHost = LCase(udpSock2.LocalHostName)
        stb2.Items(0).Text = Format2(XXX_ITT & ": " & IPHost, IPAddress)

        ' The receive thread starts only when initialisation succeeded. As a background thread it
        ' does not keep the process alive on exit, and Sleep(0) gives up the rest of this thread's
        ' time slice so it can begin.
        If InitProgramOk Then
            RecvThread2 = New Thread(AddressOf ComReceiveThread2)
            RecvThread2.IsBackground = True
            RecvThread2.Start()
            Thread.Sleep(0)
        End If

        sData = ""
        domcom.Set_EpromAddr(5, -1)
        domcom.Set_EpromHexBuf(StringS("F", 10))
        domcom.Set_HandheldDevice(255, -1)

        ' Errors from Send_Command are caught through Err.Number and end the loop. rc then keeps
        ' the value from the last call that did not fail.
        On Error Resume Next
        ' Sends "N" with serial -1 up to three times. Only rc = -5 causes another try, with xWait0
        ' set to 200 between tries but not after the third. Any other rc ends the loop.
        For ii = 1 To 3
            domcom.PRO_DisableSNrCheck = True
            rc = domcom.Send_Command(DeviceTyp, -1, "N", -1, 0, 600, 0, False, False, False, False, False, sData)
            zz = Err.Number
            If zz Then
                Exit For
            End If
            If DO_DEBUGMODE Then
                q = "Command: N - rc: " & rc & " - data: " & AsciiStr(sData)
                AddToRtb2(q, Color.DarkViolet, False)
            End If
            If rc = -5 Then
                If ii < 3 Then
                    xWait0 = 200
                End If
            Else
                Exit For
            End If
        Next 'For ii = 1 To 3
        On Error GoTo 0

        ' A good reply is exactly 10 characters: "3F" and then 8 hex digits. For example
        ' "3F0000ABCD" gives DeviceSNr8 "0000ABCD", stores it in the ini file, and builds
        ' DeviceTypSNr5 from Chr(DeviceTyp) plus the four bytes 00, 00, AB and CD. A 10-character
        ' reply without "3F" changes nothing and does not take the error branch.
        If rc = 0 And Len(sData) = 10 Then
            If Mid(sData, 1, 2) = "3F" Then
                DeviceSNr8 = Mid(sData, 3)
                DeviceSNr = valHexStrI(DeviceSNr8)

                WriteIniString(ITT_Inifile, "Settings", "DeviceSNr", DeviceSNr8)

                DeviceTypSNr5 = Chr(DeviceTyp)
                For i = 1 To 8 Step 2
                    DeviceTypSNr5 = DeviceTypSNr5 & Chr(valHexStrB(Mid(DeviceSNr8, i, 2)))
                Next
            End If
        Else
            ' This branch also runs when rc is 0 but the reply length is wrong. A restart is
            ' flagged only if no serial was ever known (DeviceSNr8 is still "FFFFFFFF").
            q = lg(8)
            AddToMiddleLabel(q, 6000, False, Color.DarkRed)
            xWait0 = ALIVE_INTERVAL_5
            If DeviceSNr8 = "FFFFFFFF" Then
                RestartErrorMsg = q
                RestartRequired = True
            End If
        End If

        ' "Q" is sent only when a serial is known, addressed to DeviceSNr instead of -1.
        If DeviceSNr8 <> "FFFFFFFF" Then
            q = ""
            On Error Resume Next
            For ii = 1 To 3
                ' rc = -5 sets DeviceConDone and tries again, up to three times. rc = 0 sets both
                ' DeviceConOk and DeviceConDone. Any other rc, or an error (its number is copied
                ' into rc), stops with an error message.
                rc = domcom.Send_Command(DeviceTyp, DeviceSNr, "Q", -1, 0, 400, 0, False, False, False, False, False, sData)
                zz = Err.Number
                If zz Then
                    rc = zz
                    q = "Device communication error: " & rc
                    Exit For
                End If
                If DO_DEBUGMODE Then
                    q = "Command: Q - rc: " & rc & " - data: " & AsciiStr(sData)
                    AddToRtb2(q, Color.DarkViolet, False)
                End If
                If rc = -5 Then
                    q = lg(8)
                    DeviceConDone = True
                    If ii < 3 Then
                        xWait0 = 200
                    Else
                        Exit For
                    End If
                Else
                    If rc = 0 Then
                        q = lg(9)
                        DeviceConOk = True
                        DeviceConDone = True
                        Exit For
                    Else
                        q = "Device communication error: " & rc
                        Exit For
                    End If
                End If
            Next 'For ii = 1 To 3
            On Error GoTo 0
            ' A nonzero rc here, which includes three -5 replies in a row, shows q in red and
            ' flags a restart with q as RestartErrorMsg.
            If rc = 0 Then
                If AESKey32 = "" Then
                    AddToMiddleLabel(q, 6000, False, Color.Blue)
                    xWait0 = ALIVE_INTERVAL_5
                End If
            Else
                AddToMiddleLabel(q, 6000, False, Color.DarkRed)
                xWait0 = ALIVE_INTERVAL_5
                RestartErrorMsg = q
                RestartRequired = True
            End If
        End If

        sMACAddress = ""
        ' When AESKey32 is empty, a full summary is shown with duration Int32.MaxValue: version,
        ' host, IP, mask, gateway, MAC, and the network and device type.serial pairs. A missing
        ' network flags a restart.
        If AESKey32 = "" Then
            HandleIPConfig(IPAddress, sMACAddress)
            q = XXX_ITT & " - V" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & ControlChars.NewLine
            q = q & lg(82) & ": " & IPHost & ControlChars.NewLine & ControlChars.NewLine

            q = q & lg(83) & ": " & IP_Address & ControlChars.NewLine
            q = q & lg(10) & ": " & IP_SubnetMask & ControlChars.NewLine
            q = q & lg(11) & ": " & IP_Gateway & ControlChars.NewLine
            q = q & lg(12) & ": " & sMACAddress & ControlChars.NewLine & ControlChars.NewLine
            p = Format2(lg(13), "NET")
            q = q & p & ": " & PELSAZO_Typ2 & "." & PELSAZO_SNr8 & ControlChars.NewLine
            p = Format2(lg(13), "ITT")
            q = q & p & ": " & DeviceTyp2 & "." & DeviceSNr8
            AddToMiddleLabel(q, Int32.MaxValue, False, Color.DarkViolet)

            If NetworkAvailable Then
                touchscreenF.SetErrorLabel(lg(14), False, False)
            Else
                q = lg(77)
                touchscreenF.SetErrorLabel(q, False, True)
                RestartRequired = True
            End If
        Else
            ' When a key exists, HandleIPConfig runs only if the current IP differs from the
            ' stored IP_Address, after a red warning showing old --> new.
            If IPAddress <> IP_Address Then
                q = Format2(lg(26), using2S("# --> #", IP_Address, IPAddress))
                AddToRtb2(q, Color.Red, True)
                q = lg(26) & ControlChars.NewLine
                q = q & using2S("# --> #", IP_Address, IPAddress)
                'warning
                AddToMiddleLabel(q, 8000, False, Color.Red)
                HandleIPConfig(IPAddress, sMACAddress)
            End If
        End If

        ' UpdateTrsProgDates is set only when no restart was flagged in this handler.
        If RestartRequired Then
            touchscreenF.SetInfoLabel(lg(17), 3000, 24)
        Else
            touchscreenF.SetInfoLabel(lg(7), 3000, 24)
            UpdateTrsProgDates = True
        End If
        ' The tick runs once at once, so its work does not wait for the first 1-second interval.
        ' FormShownDone is set last, which is what lets FormClosing proceed.
        Timer1_Tick(Me, New System.EventArgs)
        Timer1.Interval = 1000
        Timer1.Enabled = True
        Timer2.Interval = 1000
        Timer2.Enabled = True
        FormShownDone = True
    End Sub

    Private Sub pelsazoF_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rc As DialogResult
        Dim p As String
        Dim scrGom As Rectangle
        Dim sWidth As Integer
        Static LoadDone As Boolean
        ' Under Mono, ShowInTaskbar below recreates the window handle, which raises Load again.
        If LoadDone Then Exit Sub
        LoadDone = True
        ' The language dialog appears only when AESKey32 is empty. Cancel ends the process at once
        ' with exit code 1.
        If AESKey32 = "" Then
            Dim f2 As New languageF
            rc = f2.ShowDialog()
            xWait0 = 100
            f2.Dispose()
            If rc = Windows.Forms.DialogResult.Cancel Then
                Environment.Exit(1)
            End If
        End If
        touchscreenF.Show()
        xWait0 = 100
        Me.Text = Format2(XXX_ITT, lg(15))

        p = lg(16) & " ..."
        touchscreenF.SetInfoLabel(p, 600, 24)
        GetDeviceEventsFirstTime = True
        ' A failed InitProgram only records RestartErrorMsg. Loading goes on, but ComTimerEnabled
        ' stays off and Shown will not start the receive thread.
        If InitProgram() = False Then
            RestartErrorMsg = lg(17)
        End If
        ' When ITT_DEVICE_NR is set, the title shows the device number and group id in place of
        ' the loading text.
        If ITT_DEVICE_NR <> -1 Then
            p = lg(18) & ": " & ITT_DEVICE_NR & " / " & using1I(lg(19), ITT_GROUP_ID)
            Me.Text = Format2(XXX_ITT, p)
        End If

        stb1.Items(0).Text = "els4psrv: " & PSrvIPData & ":" & PSrvPort
        stb1.Items(0).ToolTipText = "Peripherie-Server"

        stb1.Items(1).ForeColor = Color.DarkGreen
        stb1.Items(1).Text = "---"
        stb1.Items(1).AutoSize = True
        stb1.Items(1).ToolTipText = lg(20)

        stb1.Items(2).ForeColor = Color.Red
        stb1.Items(2).Text = "---"
        stb1.Items(2).AutoSize = True
        stb1.Items(2).ToolTipText = lg(21)

        stb1.Items(4).Text = "acm: " & DeviceTyp2 & "." & DeviceSNr8
        stb1.Items(4).ToolTipText = lg(22)

        If InitProgramOk Then
            ComTimerEnabled = True
        End If

        If Show_udp19021F = False Then
            sc1.Panel1Collapsed = True
        End If

        '########################
        If DO_DEBUGMODE Then
            ' Debug layout depends on the screen width. At 1920 the width becomes the larger of
            ' the current width and 1120, aligned to the right edge. At 800 it is 240 wide at the
            ' left. At 640 or less the height is also capped at 480.
            scrGom = My.Computer.Screen.WorkingArea
            Me.Top = 0
            Me.Height = MinI(600, scrGom.Height)
            sWidth = scrGom.Width

            If sWidth > 800 Then
                Me.Width = MaxI(Me.Width, scrGom.Width - 800)
                Me.Left = scrGom.Right - Me.Width
            ElseIf sWidth > 640 Then
                Me.Width = 240
                Me.Left = 0
            Else
                Me.Height = MinI(480, scrGom.Height)
                Me.Width = 240
                Me.Left = 0
            End If
        Else
            ' Outside debug mode the form is moved off the right edge of the screen and kept out
            ' of the taskbar, so it runs unseen. Under Mono the new window that ShowInTaskbar makes
            ' starts at the default place, and made during Load it leaves the old one on the
            ' screen, so that is done once Load is over.
            Me.Left = My.Computer.Screen.WorkingArea.Right + 100
            Me.BeginInvoke(Sub()
                               Me.ShowInTaskbar = False
                               Me.Left = My.Computer.Screen.WorkingArea.Right + 100
                           End Sub)
        End If

        '########################
    End Sub

    Private Sub pelsazoF_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim p As String
        ' Closing before Shown has finished only beeps and cancels, so the startup sequence cannot
        ' be cut short.
        If FormShownDone = False Then
            Beep()
            e.Cancel = True
        Else
            AddToRtb0(TagDatumZeit(False), Color.Green, True)
            AddToRtb0("Closing PELSAZO.", Color.Blue, True)
            ' CancelProgram is set and both timers are stopped before cleanup, so no tick runs
            ' during shutdown.
            CancelProgram = True
            Timer1.Enabled = False
            Timer2.Enabled = False

            xWait0 = 200

            ' The database timer and listener are closed only while RestartErrorMsgDone is False.
            If RestartErrorMsgDone = False Then
                CloseDatabaseTimerAndListener()
            End If

            ' Pending event data is written to temp-event.dat after the old file is deleted.
            ' Errors are ignored, and the field is cleared either way.
            If TempEventDataHex <> "" Then
                On Error Resume Next
                p = AppDir & "temp-event.dat"
                DeleteFileData(p)
                WriteDatFile(p, TempEventDataHex)
                TempEventDataHex = ""
                On Error GoTo 0
            End If

            If touchscreenF_loaded Then
                touchscreenF.Close()
            End If
        End If
    End Sub

    Private Sub pelsazoF_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
    End Sub

    ''' <summary>
    ''' Opens the log file that belongs to this box in Notepad. If StartProgram fails, the message
    ''' it returns in p is shown in the same box. The next three handlers do the same for their own
    ''' logs.
    ''' </summary>
    Private Sub rtb0_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rtb0.DoubleClick
        Dim p As String
        Dim fPath As String
        fPath = AppDir & "pelsazo.log"
        p = ""
        If StartProgram("notepad.exe " & fPath, p, True) = False Then
            AddToRtb0(p, Color.Red, False)
        End If
    End Sub

    Private Sub rtb1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rtb1.DoubleClick
        Dim p As String
        Dim fPath As String
        fPath = AppDir & "19021.log"
        p = ""
        If StartProgram("notepad.exe " & fPath, p, True) = False Then
            AddToRtb1(p, Color.Red, False)
        End If
    End Sub

    Private Sub rtb2_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rtb2.DoubleClick
        Dim p As String
        Dim fPath As String
        fPath = AppDir & "10002.log"
        p = ""
        If StartProgram("notepad.exe " & fPath, p, True) = False Then
            AddToRtb2(p, Color.Red, False)
        End If
    End Sub

    Private Sub rtb3_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rtb3.DoubleClick
        Dim p As String
        Dim fPath As String
        fPath = AppDir & "19000.log"
        p = ""
        If StartProgram("notepad.exe " & fPath, p, True) = False Then
            AddToRtb3(p, Color.Red, False)
        End If
    End Sub

    ''' <summary>
    ''' Works only while Scroll Lock is on. A non-empty message from StartProgram is shown in a
    ''' message box.
    ''' </summary>
    Private Sub _stb2_Panel0_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _stb2_Panel0.DoubleClick
        Dim p As String
        If My.Computer.Keyboard.ScrollLock = True Then
            p = ""
            StartProgram("Notepad.exe " & AppDir & "pelsazo.ini", p, True)
            If p <> "" Then
                MsgBox1(p, MsgBoxStyle.Exclamation, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works only while Scroll Lock is on and asks twice, with the second button as default each
    ''' time. Yes also clears PELSAZO_Key and sets EventMode to 0 in the ini file. Yes or No then
    ''' request cancel and restart. Cancel at either prompt does nothing.
    ''' </summary>
    Private Sub _stb2_Panel1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _stb2_Panel1.DoubleClick
        Dim ret, rc As MsgBoxResult
        If My.Computer.Keyboard.ScrollLock = True Then
            ret = MsgBox(lg(23), MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2)
            If ret = MsgBoxResult.Ok Then
                rc = MsgBox(lg(24) & ControlChars.NewLine & "(" & lg(25) & ")", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel + MsgBoxStyle.DefaultButton2)
                If rc = MsgBoxResult.Yes Or rc = MsgBoxResult.No Then
                    If rc = MsgBoxResult.Yes Then
                        WriteIniString(ITT_Inifile, "Settings", "PELSAZO_Key", "")
                        WriteIniString(ITT_Inifile, "Settings", "EventMode", "0")
                    End If
                    CancelProgramRequest = True
                    RestartRequired = True
                End If
            End If
        End If
    End Sub

    '================

    Private Function Udp1SendReturnData(ByVal xsock As winsock, ByVal sData As String) As Boolean
        Dim cFrame(15) As Byte
        Dim e As String
        Dim p As String
        Dim crc As String
        Dim crc_l, crc_h As Byte
        Dim DataLaenge, DataLaenge2 As Integer
        Dim i As Integer
        Dim ii As Integer
        Dim zCount As Integer
        Dim bCRC16 As Short
        Dim aeskey As String

        On Error GoTo proc_err

        ' The key comes from AES(False) when AESKey32 is empty, otherwise from AESKey16.
        If AESKey32 = "" Then
            aeskey = AES(False)
        Else
            aeskey = AESKey16
        End If

        DataLaenge = Len(sData)
        DataLaenge2 = DataLaenge

        ' Pads with Chr(0) to a multiple of 15. An empty string needs no padding and gives no
        ' frames: only Chr(2) Chr(2), the CRC and Chr(3).
        Do Until DataLaenge2 Mod 15 = 0
            sData = sData & Chr(0)
            DataLaenge2 = Len(sData)
        Loop

        Dim anz As Integer
        bCRC16 = 0
        anz = DataLaenge2 \ 15
        ' The second byte is frame count × 16 + 2. For 20 characters, padded to 30, anz = 2 and
        ' the byte is 34.
        e = Chr(2) & Chr(anz * 16 + 2)
        zCount = 0
        For i = 1 To DataLaenge2 Step 15
            zCount = zCount + 1
            ' Byte 0 of a frame is 15, except in the last frame, where it is 16 plus the real
            ' bytes left. For 20 characters the frames start with 15 and then 21. For exactly 15
            ' characters the single frame starts with 31.
            If zCount = anz Then
                cFrame(0) = 16 + DataLaenge
            Else
                cFrame(0) = 15
                DataLaenge = DataLaenge - 15
            End If
            For ii = 0 To 14
                cFrame(ii + 1) = Asc(Mid(sData, i + ii, 1))
            Next
            ' Each 16-byte frame is encrypted in place. The CRC is then run over the encrypted
            ' bytes, carried on from frame to frame.
            AES.Encrypt4(cFrame, aeskey, 10)
            For ii = 0 To 15
                e = e & Chr(cFrame(ii))
                bCRC16 = M16C_crc16(cFrame(ii), bCRC16)
            Next
        Next

        ' The 16-bit CRC is sent low byte first, then Chr(3). For 20 characters the packet is 2 +
        ' 32 + 3 = 37 bytes.
        crc = hex0(bCRC16, 4)
        ' hex0 gives the high byte first.
        crc_h = valHexStrB(Mid(crc, 1, 2))
        crc_l = valHexStrB(Mid(crc, 3, 2))

        e = e & Chr(crc_l) & Chr(crc_h) & Chr(3)
        p = "Udp1SendReturnData - DataLen: " & Len(e)
        AddToRtb1(p, Color.DarkViolet, False)
        xsock.SendData(e)
        Udp1SendReturnData = True
proc_exit:
        Exit Function
' Logs the error number masked to its low 16 bits, then leaves with the default False result.
proc_err:
        p = "Udp1SendReturnData - Error: " & (Err.Number And 65535) & " - " & Err.Description
        AddToRtb1(p, Color.DarkViolet, True)
        Resume proc_exit
    End Function
End Class
