Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Data.Odbc
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath
Partial Public Class pelsazoF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the device status loop on its own thread. Each cycle first retries a send that failed
    ''' earlier. It then asks the device for status with command "R" and reports online, offline and
    ''' status changes to the server. Next it fetches events, either from buffered file data or from
    ''' the device with command "V", and forwards them. It ends by loading StatusTimer with the next
    ''' interval and sleeping until a restart is requested.
    ''' </summary>
    Protected Sub ComStatusThread()
        Dim rc As Integer
        Dim ITT_Retinfo As String
        Dim errstring As String
        Dim command As String
        Dim LastSendFailedTimediff As String
        Dim CmdParam As Integer
        Dim CounterLastStat As Integer
        Dim tempstr As String
        Dim prio_disp As Boolean
        Dim async_queue As Boolean
        Dim VZNr As Integer
        Dim TimeoutMs As Integer
        Dim Status2 As Integer
        Dim RecvStat1 As Integer
        Dim RecvStat2 As Integer
        Dim WaitRequired As Boolean

        ' On any runtime error the low 16 bits of the error number and its description are logged,
        ' comTimerActive is cleared and the thread ends; nothing here starts it again.
        On Error GoTo ComStatusThread_Error

        Do
            LastSendFailedTimediff = ""
            ITT_Retinfo = ""
            CounterLastStat = 0
            WaitRequired = False
            CheckForMsg = 0
            ' LastSendFailedData holds one event that could not be sent, and LastSendFlag holds
            ' its type: 0 for event data, 1 for offline, 3 for online, 5 for status change. As
            ' long as it is set, the cycle does nothing but retry it.
            If LastSendFailedData <> "" Then
                If LastSendFlag = 0 Then
                    LastSendFailedTimediff = TimeDiff16(LastSendFailedTime)
                End If
                ' On their first retry, flags 1 and 3 become 2 and 4, so the offline or online
                ' event is sent again under a separate type with the elapsed time appended to it.
                If LastSendFlag = 1 Then
                    LastSendFlag = 2
                End If
                If LastSendFlag = 2 Then
                    LastSendFailedTimediff = TimeDiff16(LastSendFailedTime)
                End If
                If LastSendFlag = 3 Then
                    LastSendFlag = 4
                End If
                If LastSendFlag = 4 Then
                    LastSendFailedTimediff = TimeDiff16(LastSendFailedTime)
                End If
                ' For flags 0, 2 and 4, a type-6 event with the device id and the time since the
                ' failure is sent first. Flag 5 skips this step, and its data is resent with no
                ' time attached.
                If LastSendFlag = 0 Or LastSendFlag = 2 Or LastSendFlag = 4 Then
                    If Not SendPSrvEventData(6, DeviceTypSNr5 & LastSendFailedTimediff, WaitRequired) Then
                        ' A failed send makes the next try come after 8000 ms. When the sender
                        ' asks to wait, the next try comes after ALIVE_INTERVAL_5 instead. Either
                        ' way the stored failure is kept.
                        StatusTimer(8000, 1)
                        GoTo NextCycle
                    End If
                    If WaitRequired Then
                        StatusTimer(ALIVE_INTERVAL_5, 1)
                        GoTo NextCycle
                    End If
                End If
                ' For flag 0, the elapsed time went only into the type-6 event, and the event data
                ' itself is resent unchanged.
                If LastSendFlag = 0 Then LastSendFailedTimediff = ""
                If Not SendPSrvEventData(LastSendFlag, LastSendFailedData & LastSendFailedTimediff, WaitRequired) Then
                    StatusTimer(8000, 1)
                    GoTo NextCycle
                End If
                If WaitRequired Then
                    StatusTimer(ALIVE_INTERVAL_5, 1)
                    GoTo NextCycle
                End If
                ' The stored failure is cleared only once both sends have succeeded and no wait
                ' was requested.
                LastSendFailedData = ""
                LastSendFailedTime = ""
            End If
            prio_disp = False
            async_queue = False
            VZNr = 0
            TimeoutMs = 500
            Status2 = 0
            command = "R"
            CmdParam = -1
            ' The status request is tried at most twice, with one second between the tries, and rc
            ' keeps the last result. Example: two time-outs log "TimeOut" twice and leave rc=-5,
            ' which leads to the offline branch.
            Do
                rc = domcom.Send_Command(DeviceTyp, DeviceSNr, command, CmdParam, VZNr, TimeoutMs, Status2, False, prio_disp, False, False, False, ITT_Retinfo)
                If rc = 0 Then
                    Exit Do
                End If
                Select Case rc
                    Case -8 : errstring = "Message Error"
                    Case -5 : errstring = "TimeOut"
                    Case -4 : errstring = "Got no Return Data"
                    Case -3 : errstring = "Error in Answer (Dialog-2)"
                    Case -2 : errstring = "TimeOut (Dialog-2)"
                    Case Else : errstring = "Other Error: " & rc
                End Select
                AddToRtb2("comTimer - Cmd: StatusRequest failed with rc=" & rc & " - " & errstring, Color.DarkViolet, False)
                If ITT_Retinfo <> "" And ITT_Retinfo <> "[0]" Then
                    AddToRtb2("(RetInfo: " & ITT_Retinfo & ")", Color.DarkViolet, False)
                End If
                CounterLastStat += 1
                If CounterLastStat >= 2 Then Exit Do
                System.Threading.Thread.Sleep(1000)
            Loop
            If rc = 0 Then
                ' The reply is hex text. Characters 1-2 give status byte 1 and characters 9-10
                ' give status byte 2. Bit 7 of status 2, or buffered file data, asks for an event
                ' read. DoEventCmdAnyway forces a read even when neither applies.
                RecvStat1 = valHexStrB(Mid(ITT_Retinfo, 1, 2))
                RecvStat2 = valHexStrB(Mid(ITT_Retinfo, 9, 2))
                If (RecvStat2 And &H80) > 0 Or TempEventDataExists Then CheckForMsg = 2
                If DoEventCmdAnyway Then
                    If CheckForMsg = 0 Then CheckForMsg = 2
                End If
                ' The online event (type 3) is sent once for each change to online. Clearing
                ' SendNoConnectionDone lets the next failed request send the offline event again.
                If Not SendConnectedDone Then
                    AddToRtb2("comTimer - Device is online (Cmd: StatusRequest ok)", Color.DarkViolet, False)
                    DeviceConDone = True
                    DeviceConOk = True
                    tempstr = DeviceTypSNr5
                    If Not SendPSrvEventData(3, tempstr, WaitRequired) Then
                        LastSendFlag = 3
                        LastSendFailedData = tempstr
                        LastSendFailedTime = TimeString
                    End If
                    SendConnectedDone = True
                    SendNoConnectionDone = False
                End If
                ' While a failed send is pending, no status or event data goes out; the cycle ends
                ' and the next cycle starts with the retry.
                If LastSendFailedData <> "" Then
                    DoEventCmdAnyway = True
                    StatusTimer(ALIVE_INTERVAL_5, 1)
                    GoTo NextCycle
                End If
                ' Only the low four bits of status 2 are compared and reported. Example: a status
                ' 2 of &H93 is sent and stored as &H03. The type-5 event carries the device id
                ' plus one character for each status.
                If RecvStat1 <> LastStat1 Or (RecvStat2 And &HF) <> LastStat2 Then
                    tempstr = DeviceTypSNr5 & Chr(RecvStat1) & Chr(RecvStat2 And &HF)
                    If Not SendPSrvEventData(5, tempstr, WaitRequired) Then
                        LastSendFlag = 5
                        LastSendFailedData = tempstr
                        LastSendFailedTime = TimeString
                    End If
                    ' The last values are updated even when the send fails, so the same change is
                    ' not reported again in the next cycle. The failed event stays in
                    ' LastSendFailedData for the retry.
                    LastStat1 = RecvStat1
                    LastStat2 = RecvStat2 And &HF
                End If
                If LastSendFailedData <> "" Or WaitRequired Then
                    DoEventCmdAnyway = True
                    StatusTimer(ALIVE_INTERVAL_5, 1)
                    GoTo NextCycle
                End If
                If CheckForMsg > 0 Then
                    Dim eventfile_name As String = AppDir & "temp-event.dat"
                    Dim cmdbuflen As Integer = 0
                    ' The event file is read once, then deleted, and its hex text is handed out
                    ' over the following cycles from TempEventDataHex. Text whose length is not a
                    ' multiple of 20 characters (10 bytes) is dropped as a whole.
                    If TempEventDataExists Then
                        TempEventDataExists = False
                        TempEventDataHex = ReadDatFile(eventfile_name)
                        cmdbuflen = Len(TempEventDataHex)
                        If cmdbuflen > 0 Then
                            DeleteFileData(eventfile_name)
                            If (cmdbuflen Mod 20 <> 0) Then
                                TempEventDataHex = ""
                                cmdbuflen = 0
                            End If
                        End If
                    Else
                        cmdbuflen = Len(TempEventDataHex)
                    End If
                    If cmdbuflen > 0 Then
                        ' At most 160 hex characters (80 bytes) go out in each cycle. Example: 400
                        ' characters go out as 160, 160 and then 80. Setting rc to 0 lets buffered
                        ' data take the same sending path as a device reply.
                        ITT_Retinfo = Hex2StringToString(Mid(TempEventDataHex, 1, MinI(160, cmdbuflen)))
                        rc = 0
                        If cmdbuflen <= 160 Then
                            TempEventDataHex = ""
                        Else
                            TempEventDataHex = Mid(TempEventDataHex, 161)
                        End If
                    Else
                        ' The first read from the device records its tick count in
                        ' FullEventBlockReceivedTick.
                        If GetDeviceEventsFirstTime Then
                            GetDeviceEventsFirstTime = False
                            FullEventBlockReceivedTick = Get_TickCount()
                        End If
                        command = "V"
                        rc = domcom.Send_Command(DeviceTyp, DeviceSNr, command, -1, VZNr, TimeoutMs, Status2, async_queue, prio_disp, False, False, False, ITT_Retinfo)
                    End If
                    If rc = 0 Then
                        If ITT_Retinfo <> "" Then
                            ' Only data read from the device is passed to HandleEventData, with
                            ' HandleEventDataActive set during the call. Buffered file data is
                            ' only forwarded to the server as a type-0 event.
                            If cmdbuflen = 0 Then
                                HandleEventDataActive = True
                                HandleEventData(ITT_Retinfo)
                                HandleEventDataActive = False
                            End If
                            tempstr = DeviceTypSNr5 & ITT_Retinfo
                            If Not SendPSrvEventData(0, tempstr, WaitRequired) Then
                                LastSendFlag = 0
                                LastSendFailedData = tempstr
                                LastSendFailedTime = TimeString
                            End If
                        End If
                    End If
                Else
                    ' A value of -4 marks that nothing was read. It is then treated like a
                    ' successful read for the choice of the next interval.
                    rc = -4
                End If
                If LastSendFailedData <> "" Or WaitRequired Then
                    DoEventCmdAnyway = True
                    StatusTimer(ALIVE_INTERVAL_5, 1)
                    GoTo NextCycle
                End If
                ' A full 80-character result suggests that more events are waiting, so the next
                ' cycle comes after 200 ms with an event read forced. A shorter or empty result
                ' waits 500 ms and does not force a read. Any other error waits ALIVE_INTERVAL_5
                ' and forces a read.
                If rc = 0 And Len(ITT_Retinfo) = 80 Then
                    StatusTimer(200, 1)
                    DoEventCmdAnyway = True
                ElseIf rc = 0 Or rc = -4 Then
                    StatusTimer(500, 1)
                    DoEventCmdAnyway = False
                Else
                    StatusTimer(ALIVE_INTERVAL_5, 1)
                    DoEventCmdAnyway = True
                End If
            Else
                ' The offline event (type 1) is sent once for each change to offline, just as the
                ' online event is.
                If Not SendNoConnectionDone Then
                    AddToRtb2("comTimer - Device is offline (Cmd: StatusRequest failed)", Color.DarkViolet, False)
                    DeviceConDone = True
                    DeviceConOk = False
                    tempstr = DeviceTypSNr5
                    If Not SendPSrvEventData(1, tempstr, WaitRequired) Then
                        LastSendFlag = 1
                        LastSendFailedData = tempstr
                        LastSendFailedTime = TimeString
                    End If
                    SendNoConnectionDone = True
                    SendConnectedDone = False
                End If
                DoEventCmdAnyway = True
                StatusTimer(ALIVE_INTERVAL_5, 1)
            End If
' The restart flag is cleared before the wait, so only a request set after this point starts the
' next cycle. The wait checks in steps of 40 ms.
NextCycle:
            comTimerActive = False

            RestartComStatusThread = False
            If CancelProgram Then Exit Sub
            Do
                Thread.Sleep(40)
            Loop Until RestartComStatusThread Or CancelProgram
        Loop Until CancelProgram
        Exit Sub
ComStatusThread_Exit:
        comTimerActive = False
        Exit Sub
ComStatusThread_Error:
        AddToRtb2(Using2S("ComStatusThread - Error: # - #", Err.Number And &HFFFF, Err.Description), Color.Red, True)
        Resume ComStatusThread_Exit
    End Sub

    ''' <summary>
    ''' Writes DeviceSNr into Buffer(idx) to Buffer(idx+3), most significant byte first. The
    ''' eight-character hex text from hex0 is cut into four pairs. Example: &amp;H12345678 at idx 1
    ''' fills bytes 1-4 with 12, 34, 56 and 78. idx is passed ByVal, so the caller's value does not
    ''' change.
    ''' </summary>
    Private Sub Insert_DeviceSNr(ByVal DeviceSNr As Integer, ByVal idx As Integer, ByRef Buffer() As Byte)
        Dim ch2 As String
        Dim ch4 As String
        Dim i As Integer
        ch2 = hex0(DeviceSNr, 8)
        i = 1
        Do
            ch4 = Mid(ch2, i, 2)
            Buffer(idx) = Val("&H" & ch4)
            idx = idx + 1
            i = i + 2
        Loop Until i > 8
    End Sub

    ''' <summary>
    ''' buf(0) holds the frame length L, and bytes 0 to L are copied into bufX, so bufX needs at
    ''' least L+1 elements. A five-byte key is built from the device type and serial and XORed with
    ''' fixed constants. The same routine turns plain frames into coded ones and coded frames back
    ''' into plain ones.
    ''' </summary>
    Private Sub Crypto(ByVal DeviceTyp As Byte, ByVal DeviceSNr As Integer, ByVal buf() As Byte, ByRef bufX() As Byte)
        Dim code(5) As Byte
        Dim idx1 As Integer
        Dim idx2 As Integer
        Dim idx3 As Integer
        Dim idx4 As Integer
        Dim lenX As Integer = 6
        '1. l?schen
        Array.Clear(bufX, 0, bufX.Length)
        '2. ?bertragen
        idx3 = buf(0)
        For idx2 = 0 To idx3
            bufX(idx2) = buf(idx2)
        Next
        '3. code ausbauen
        code(0) = DeviceTyp
        Insert_DeviceSNr(DeviceSNr, 1, code)
        '4. code verfremden
        idx1 = 72 : code(0) = code(0) Xor idx1
        idx1 = 97 : code(1) = code(1) Xor idx1
        idx1 = 114 : code(2) = code(2) Xor idx1
        idx1 = 114 : code(3) = code(3) Xor idx1
        idx1 = 121 : code(4) = code(4) Xor idx1
        '5. bufX verschl?sseln
        idx2 = 2 : idx3 = 4
        ' L-3 bytes are XORed: first bytes 2-6, then, after a jump over bytes 7 and 8, bytes 9 to
        ' L. Bytes 1, 7 and 8 stay plain. Example: with L=12, nine bytes change, namely 2-6 and
        ' 9-12. The key bytes are used from code(4) down to code(0).
        For idx4 = 1 To (bufX(0) - 3)
            bufX(idx2) = bufX(idx2) Xor code(idx3)
            If idx2 = lenX Then
                idx2 = idx2 + 3
            Else
                idx2 = idx2 + 1
            End If
            ' After code(0) has been used, the 40-bit key is rotated left by three bits, and
            ' code(5) keeps the old top bits for code(4). Example: 01 00 00 00 00 becomes 08 00 00
            ' 00 00.
            If idx3 = 0 Then
                code(5) = code(0)
                '6. trick
                code(0) = ((code(0) And 31) * 8) + ((code(1) And 224) \ 32)
                code(1) = ((code(1) And 31) * 8) + ((code(2) And 224) \ 32)
                code(2) = ((code(2) And 31) * 8) + ((code(3) And 224) \ 32)
                code(3) = ((code(3) And 31) * 8) + ((code(4) And 224) \ 32)
                code(4) = ((code(4) And 31) * 8) + ((code(5) And 224) \ 32)
                idx3 = 4
            Else
                idx3 = idx3 - 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks and decodes one host frame received on UDP port 2, then applies it. Only commands "0"
    ''' and "3" set IsITTCommand and produce a coded answer in retstring. "D", "K", "L" and "P8" act
    ''' only locally here.
    ''' </summary>
    Private Sub HandleUdp2Data(ByVal udp2Data As String, ByRef IsITTCommand As Boolean, ByRef retstring As String)
        Dim strtemp As String
        Dim cmd As String
        Dim DataLen As Integer
        Dim byt As Integer
        Dim errstring As String
        Dim errNr As Integer
        Dim val_byte As Byte
        Dim HexData As String
        Dim idx1 As Integer
        Dim idx2 As Integer
        Dim NoData As Boolean
        ' Byte 7 holds the command. If bit 7 is set, the low seven bits give the letter and "8" is
        ' appended. Example: &HD0 gives "P8". byt keeps the stripped value, which is used for the
        ' answer.
        byt = Asc(Mid(udp2Data, 7, 1))
        If byt < 128 Then
            cmd = Chr(byt)
        Else
            byt = byt Xor 128
            cmd = Chr(byt) & "8"
        End If
        AddToRtb2("Command: " & cmd & " received", Color.Green, False)
        Select Case cmd
            ' "F" and "G" only set their done flags, and "H" and unknown commands are only logged;
            ' all of them end without decoding or answering.
            Case "0", "3", "D", "K", "L", "P8" 'Events
            Case "F" : StammNrUpdateDone = True : GoTo fertig 'SetStammNrOk
            Case "G" : StammNrDeleteDone = True : GoTo fertig 'DelStammNrOk
            Case "H" : GoTo fertig 'InpUnprotected
            Case Else : GoTo fertig
        End Select
        ' Byte 8 gives the payload length, and the frame adds 10 bytes to it. Example: a 6-byte
        ' payload needs a 16-character frame. The limit of 255 keeps the length within code(0),
        ' which is a Byte.
        DataLen = Asc(Mid(udp2Data, 8, 1)) + 10
        If Len(udp2Data) <> DataLen Or DataLen > 255 Then
            AddToRtb2("Error datalength.!", Color.DarkViolet, False)
            GoTo fertig
        End If
        ' Index 0 of each array holds the length and indexes 1 to DataLen hold the frame bytes,
        ' which is the layout Crypto expects.
        Dim code(DataLen) As Byte
        Dim dat1(DataLen) As Byte
        code(0) = DataLen
        For idx1 = 1 To code(0)
            code(idx1) = Asc(Mid(udp2Data, idx1, 1))
        Next
        Crypto(DeviceTyp, DeviceSNr, code, dat1)
        ' Each frame byte n takes hex characters 2n-1 and 2n. So the type sits at characters 3-4,
        ' the serial at 5-12, and the payload starts at character 17.
        HexData = StringS(" ", DataLen * 2)
        idx2 = 1
        For idx1 = 1 To code(0)
            Mid(HexData, idx2, 2) = hex0(dat1(idx1), 2)
            idx2 = idx2 + 2
        Next
        ' The second-to-last frame byte is kept in val_byte and echoed back at byte 9 of the
        ' answer.
        val_byte = dat1(DataLen - 1)
        DataLen = DataLen - 10
        AddToRtb2("Datalength = " & DataLen, Color.Green, False)
        ' A frame for another device type or serial is dropped without an answer.
        If Mid(HexData, 3, 2) <> DeviceTyp2 Or Mid(HexData, 5, 8) <> DeviceSNr8 Then
            AddToRtb2("Error DeviceTyp or DeviceSNr.!", Color.DarkViolet, False)
            GoTo fertig
        End If
        Select Case cmd
            Case "0"
                If DataLen <> 6 Then
                    AddToRtb2("Error datalength.!", Color.DarkViolet, False)
                    GoTo fertig
                End If
                strtemp = Mid(HexData, 17, 12)
                AddToRtb2("HexData: " & strtemp & " received", Color.Green, False)
                StammNrUpdateDone = True
                ' Command "0" takes exactly 6 payload bytes, logs them as 12 hex characters and
                ' sets the update counter to 5.
                ForceStammNrUpdateCnt = 5
                IsITTCommand = True
            Case "3" 'AckWrite
                ' Command "3" with no payload asks for the current validity values back, which
                ' leads to the long answer. With exactly 20 payload bytes it carries five values
                ' of four bytes each. Each value is stored as 8 hex characters in SetValidTo and
                ' in both ini files.
                If DataLen = 0 Then 'acknoledge to pc -> ack V8
                    NoData = True
                ElseIf DataLen <> 20 Then
                    AddToRtb2("Error datalength.!", Color.DarkViolet, False)
                    GoTo fertig
                Else
                    strtemp = Mid(HexData, 17, (4 * 10))
                    AddToRtb2("HexData: " & strtemp & " received", Color.Green, False)
                    idx2 = 1
                    For idx1 = 0 To 4
                        SetValidTo(idx1) = Mid(strtemp, idx2, 8)
                        WriteIniStringIfUnequal(ITT_Inifile, "Settings", "SetValidTo_" & idx1, SetValidTo(idx1))
                        WriteIniStringIfUnequal(ITT_Inifile2, "Settings", "SetValidTo_" & idx1, SetValidTo(idx1))
                        idx2 = idx2 + 8
                    Next
                End If
                IsITTCommand = True
            Case "D"
                If DataLen <> 8 Then
                    AddToRtb2("Error datalength.!", Color.DarkViolet, False)
                    GoTo fertig
                End If
                Dim DayByte As Integer
                Dim MonthByte As Integer
                Dim CenturyByte As Integer
                Dim YearByte As Integer
                Dim DayOfWeekReceived As Integer
                Dim HoursByte As Integer
                Dim MinutesByte As Integer
                Dim SecondsByte As Integer
                ' Payload bytes 9-16 hold day, month, century, year, weekday, hours, minutes and
                ' seconds. Example: century 20 and year 24 give year 2024. The text is built as
                ' yyyy-MM-dd HH:mm:ss and parsed with CDate; if parsing fails, the clock is left
                ' unchanged.
                DayByte = dat1(9)
                MonthByte = dat1(10)
                CenturyByte = dat1(11) * 100
                YearByte = dat1(12)
                DayOfWeekReceived = dat1(13)
                HoursByte = dat1(14)
                MinutesByte = dat1(15)
                SecondsByte = dat1(16)
                Dim TempTimeString As String
                TempTimeString = str0(CenturyByte + YearByte, 4) & "-" & str0(MonthByte, 2) & "-" & str0(DayByte, 2) & " " & str0(HoursByte, 2) & ":" & str0(MinutesByte, 2) & ":" & str0(SecondsByte, 2)
                Dim tdate As Date
                AddToRtb2("Date/time (DB) = " & TempTimeString, Color.Green, False)
                On Error Resume Next
                tdate = CDate(TempTimeString)
                errNr = Err.Number
                On Error GoTo 0
                If errNr <> 0 Then
                    AddToRtb2("Error converting date/time.!", Color.DarkViolet, False)
                    GoTo fertig
                End If
                On Error Resume Next
                ' The system date is set first. The time of day is set only if the date succeeded,
                ' and an error from either step is logged.
                Today = tdate
                errNr = Err.Number
                strtemp = Err.Description
                If errNr = 0 Then
                    TimeOfDay = tdate
                    errNr = Err.Number
                    strtemp = Err.Description
                End If
                On Error GoTo 0
                If errNr <> 0 Then
                    AddToRtb2(Using2S("Error: # (#) while setting date/time.!", errNr, strtemp), Color.DarkViolet, False)
                    GoTo fertig
                End If
                AddToRtb2("Date/time (GR) = " & Now.ToString, Color.Blue, False)
                Wochentag = 0
            Case "K"
                If (DataLen Mod 4) <> 0 Then
                    AddToRtb2("Error datalength.!", Color.DarkViolet, False)
                    GoTo fertig
                End If
                Dim days As Integer
                ' Each holiday takes 4 payload bytes, so 12 bytes mean 3 holidays. They are
                ' written through the third database connection.
                days = DataLen \ 4
                AddToRtb2(Using1I("Setting up # holiday(s)", days), Color.Blue, False)
                errstring = ""
                If Not InsertFeiertage(dat1, days, itt4db3.OdbcConITT, errstring) Then DisplayDebugMsg(errstring, True)
                Wochentag = 0
            Case "L"
                ' Command "L" needs exactly 100 payload bytes. The first payload byte gives the
                ' timezone number, and the whole buffer is passed to UpdateOrInsertZeitzone.
                If DataLen <> 100 Then
                    AddToRtb2("Error datalength.!", Color.DarkViolet, False)
                    GoTo fertig
                End If
                Dim tzone As Integer
                tzone = dat1(9)
                AddToRtb2(Using1I("Setting up timezone: #", tzone), Color.Blue, False)
                errstring = ""
                If Not UpdateOrInsertZeitzone(dat1, tzone, itt4db3.OdbcConITT, errstring) Then
                    DisplayDebugMsg(errstring, True)
                End If
            Case "P8"
                If (DataLen Mod 6) <> 0 Then
                    AddToRtb2("Error datalength.!", Color.DarkViolet, False)
                    GoTo fertig
                End If
                Dim vacations As Integer
                ' Each vacation takes 6 payload bytes, so a length that is not a multiple of 6 is
                ' rejected.
                vacations = DataLen \ 6
                AddToRtb2(Using1I("Setting up # vacations(s)", vacations), Color.Blue, False)
                errstring = ""
                If Not InsertFerientage(dat1, vacations, itt4db3.OdbcConITT, errstring) Then DisplayDebugMsg(errstring, True)
                Wochentag = 0
        End Select
        ' The long answer is 32 bytes long: &H61, the type, the serial, the command plus &H20
        ' (e.g. "3", which is &H33, answers with &H53), the payload length 22, val_byte, a zero,
        ' 20 bytes of validity values, a checksum and a closing 13.
        If IsITTCommand AndAlso NoData Then
            Dim code2(32) As Byte
            code2(0) = (&H20)
            code2(1) = (&H61)
            code2(2) = DeviceTyp
            Insert_DeviceSNr(DeviceSNr, 3, code2)
            code2(7) = (byt + (&H20)) And &HFF
            code2(8) = (&H16)
            code2(9) = (val_byte) And &HFF
            code2(10) = 0
            code2(11) = valHexStrB(Mid(SetValidTo(0), 1, 2))
            code2(12) = valHexStrB(Mid(SetValidTo(0), 3, 2))
            code2(13) = valHexStrB(Mid(SetValidTo(0), 5, 2))
            code2(14) = valHexStrB(Mid(SetValidTo(0), 7, 2))
            code2(15) = valHexStrB(Mid(SetValidTo(1), 1, 2))
            code2(16) = valHexStrB(Mid(SetValidTo(1), 3, 2))
            code2(17) = valHexStrB(Mid(SetValidTo(1), 5, 2))
            code2(18) = valHexStrB(Mid(SetValidTo(1), 7, 2))
            code2(19) = valHexStrB(Mid(SetValidTo(2), 1, 2))
            code2(20) = valHexStrB(Mid(SetValidTo(2), 3, 2))
            code2(21) = valHexStrB(Mid(SetValidTo(2), 5, 2))
            code2(22) = valHexStrB(Mid(SetValidTo(2), 7, 2))
            code2(23) = valHexStrB(Mid(SetValidTo(3), 1, 2))
            code2(24) = valHexStrB(Mid(SetValidTo(3), 3, 2))
            code2(25) = valHexStrB(Mid(SetValidTo(3), 5, 2))
            code2(26) = valHexStrB(Mid(SetValidTo(3), 7, 2))
            code2(27) = valHexStrB(Mid(SetValidTo(4), 1, 2))
            code2(28) = valHexStrB(Mid(SetValidTo(4), 3, 2))
            code2(29) = valHexStrB(Mid(SetValidTo(4), 5, 2))
            code2(30) = valHexStrB(Mid(SetValidTo(4), 7, 2))
            code2(32) = 13
            idx1 = 0
            For idx2 = 2 To 30
                ' The checksum is the low byte of the sum of bytes 2-30. Example: a sum of 300
                ' gives 44.
                idx1 = idx1 + code2(idx2)
            Next
            code2(31) = (idx1) And &HFF
            Dim dat21(32) As Byte
            Crypto(DeviceTyp, DeviceSNr, code2, dat21)
            ' The coded bytes 1-32 become the answer characters; index 0 only carries the length
            ' for Crypto.
            retstring = Chr(dat21(1))
            For idx1 = 2 To 32
                retstring = retstring & Chr(dat21(idx1))
            Next
        ElseIf IsITTCommand Then
            'ACK
            Dim code2(12) As Byte
            ' The short answer is 12 bytes long and uses the same header with a payload length of
            ' 2, which covers val_byte and the zero. Its checksum covers bytes 2-10.
            code2(0) = 12
            code2(1) = (&H61)
            code2(2) = DeviceTyp
            Insert_DeviceSNr(DeviceSNr, 3, code2)
            code2(7) = (byt + (&H20)) And &HFF
            code2(8) = 2
            code2(9) = (val_byte) And &HFF
            code2(10) = 0
            code2(12) = 13
            idx1 = 0
            For idx2 = 2 To 10
                idx1 = idx1 + code2(idx2)
            Next
            code2(11) = (idx1) And &HFF
            Dim dat21(12) As Byte
            Crypto(DeviceTyp, DeviceSNr, code2, dat21)
            retstring = Chr(dat21(1))
            For idx1 = 2 To 12
                retstring = retstring & Chr(dat21(idx1))
            Next
        End If
' The separator line is logged for every frame, including the rejected ones.
fertig:
        AddToRtb2("------------------------------------------------------------------------------------", Color.Black, False)
    End Sub
End Class
