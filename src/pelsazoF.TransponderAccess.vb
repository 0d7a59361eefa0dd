' Handles a presented transponder and runs the background device status polling. HandleTrsData
' looks up the transponder's owner row over ODBC and falls back to the ELS database when no row
' exists. It writes authorisation data and a handling code to the device through
' domcom.Send_Command and updates the database rows. It then builds an event string, which is
' saved to temp-event.dat when EventMode is set. ComStatusPolling2, gated by StatusTimer2, starts,
' wakes or replaces the ComStatusThread2 thread, which polls the device with "R" and fetches
' events with "V". The two sides coordinate through RestartComStatusThread2, CancelProgram and the
' event file.
Imports Microsoft.VisualBasic
Imports System.Threading
Imports System.Data.Odbc

Partial Public Class pelsazoF
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Returns True only when a device write ends with rc -4 and every later database update
  ''' succeeds. Every other exit leaves the default False. If objPwdOk is False, a full
  ''' authorisation write is forced.
  ''' </summary>
  Private Function HandleTrsData(ByVal tTyp2 As String, ByVal tSNr8 As String, ByVal objPwdOk As Boolean) As Boolean
    Dim DebugMsg, xTable, s1, s2, s3, myCmd1, Fields, LockStatus, ValidFrom, ValidTo, DtNew, NameInfo, DayText, MsgText, sSql, Help1, EventText, Trs1() As String
    Dim RowCnt, FieldCnt, xAentFeld, DtAct, rc, StammNr, Pd, RecordCnt, Pi, IntData As Integer
    Dim Err_Flag, Flg_1, Flg_2, NoMoreData, CheckOk, NotValid, UpdFlag, AccessOk, CurrentlyValid, ProgRequired As Boolean
    Dim values(,) As String
    Dim OdbcCon As clsOdbc4
    ' Trs1 gets 13 slots (0 to 12), which are filled from the owner row before Build_TrsProgData
    ' receives the array.
    ReDim Trs1(12)
    DisableScreenSaver()
    OdbcCon = itt4db2.OdbcConITT
    xTable = "quadalin.ITT_Stamms"
    Fields = "StammNr"
    ' Single quotes are doubled so the values can sit inside the quoted literals. The two values
    ' fill the # placeholders in order.
    sSql = using2S("where TransponderTyp='#' and TransponderSNr='#'", Replace(tTyp2, "'", "''"), Replace(tSNr8, "'", "''"))
    DebugMsg = ""
    ' A StammNr of 0 is handled below as no matching ITT row.
    StammNr = valI(OdbcCon.ODBC_Get_Field(xTable, Fields, sSql, Err_Flag, DebugMsg, False))
    If Err_Flag Then
      AddToInfoLabel(DebugMsg, -1, 8)
      DisplayDebugMsg(DebugMsg, True)
      RestartErrorMsg = lg(28)
      Exit Function
    End If
    DisplayDebugMsg(DebugMsg, False)
' This label is entered again, with StammNr reset to 0, when the TrsProgData row is missing and
' ELS has not been queried yet.
CHK_NEXT_STAMM:
    If StammNr = 0 Then
      StammNr = 1
      DebugMsg = ""
      MsgText = using2S(lg(30), tTyp2, tSNr8)
      ' Without an ELS connection the unknown transponder is only reported, and event 129 is sent
      ' straight away.
      If ElsConOk Then
        MsgText = MsgText & ControlChars.CrLf & ControlChars.CrLf & lg(41) & "..."
        AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
      Else
        AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
        'return via event to domcom
        EventText = BuildEventString(129, tTyp2, tSNr8)
        GoTo SEND_EVENT_END
      End If
      Dim objElsDb As New clsEls4DB
      Set_PicDbSrv_Visible = 1
      CheckOk = objElsDb.Check_NextStammNr(StammNr, DebugMsg, tTyp2, tSNr8)
      Set_PicDbSrv_Visible = 0
      ' Flg_2 records that ELS has been queried. A later missing TrsProgData row then ends the
      ' call instead of looping back a second time.
      Flg_2 = True
      If CheckOk = False Then
        DisplayDebugMsg(DebugMsg, True)
        MsgText = "Error: Query transponder in ELS database.!"
        AddToRtb2(MsgText, Color.Red, False)
        MsgText = using2S(lg(30), tTyp2, tSNr8) & ControlChars.CrLf & ControlChars.CrLf
        MsgText = MsgText & lg(29)
        AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
        xWait2 = 2000
        ' StammNr -1 routes to the lookup in quadalin.DeletedStamms.
        StammNr = -1
      Else
        DisplayDebugMsg(DebugMsg, False)
      End If
      If StammNr = -1 Then
        Fields = "Name,Vorname,KartenNr"
        sSql = using2S("where TransponderTyp='#' and TransponderSNr='#'", Replace(tTyp2, "'", "''"), Replace(tSNr8, "'", "''"))
        RowCnt = 1 : FieldCnt = 3
        ' The arrays are read 1-based, so ReDim (1, 3) holds values(1,1) to values(1,3).
        ReDim values(RowCnt, FieldCnt)
        If OdbcCon.ODBC_ReadXRowsXFields("quadalin.DeletedStamms", Fields, sSql, "", FieldCnt, RowCnt, values, 0, RecordCnt, NoMoreData, DebugMsg, 0, 0) = False Then
          AddToInfoLabel(DebugMsg, -1, 8)
          DisplayDebugMsg(DebugMsg, True)
          RestartErrorMsg = lg(28)
          Exit Function
        End If
        DisplayDebugMsg(DebugMsg, False)
        If RecordCnt = 0 Then
          MsgText = "Transponder not found in ITT or in ELS database.!"
          AddToRtb2(MsgText, Color.Red, False)
          MsgText = using2S(lg(30), tTyp2, tSNr8)
          AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
          'return via event to domcom
          EventText = BuildEventString(129, tTyp2, tSNr8)
          GoTo SEND_EVENT_END
        End If
        s1 = values(1, 1) : s2 = values(1, 2) : s3 = values(1, 3)
        ' If Name is "X" and Vorname is "Y", Help1 becomes "Y X". A second line with karte and
        ' KartenNr is added when KartenNr is not empty.
        Help1 = s1
        If s2 <> "" Then
          s1 = s2 & " " & Help1
          Help1 = s1
        End If
        If s3 <> "" Then
          s1 = karte & ": " & s3
          Help1 = AddByCrLf(Help1, s1)
        End If

        ' For a deleted transponder, 32 "0" characters are written at EPROM address 16 with
        ' command Z8, up to four attempts. If any attempt returns -4, event 224 is sent. Otherwise
        ' the last rc is only shown and the function exits without building an event.
        domcom.Set_EpromAddr(16, -1)
        myCmd1 = StringS("0", 32)
        domcom.Set_EpromHexBuf(myCmd1)
        Pd = 1
        For Pi = 1 To 4
          xWait2 = 50
          EventText = ""
          rc = domcom.Send_Command(DeviceTyp, DeviceSNr, cmd1("Z8"), Pd, 0, 800, 0, False, False, False, False, False, EventText)
          AddToRtb2("Writing transponder data / rc=" & rc, Color.DarkViolet, False)
          If rc = -4 Then
            MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & lg(39) & ControlChars.CrLf & ControlChars.CrLf
            MsgText = MsgText & "(" & lg(40) & ")"
            AddToMiddleLabel(MsgText, 3000, False, Color.Black)
            'return via event to domcom
            EventText = BuildEventString(224, tTyp2, tSNr8)
            GoTo SEND_EVENT_END
          End If
        Next

        ' rc 2 gets its own message. Any other rc is inserted into the lg(38) text.
        If rc = 2 Then
          MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & lg(36) & ControlChars.CrLf & lg(37)
          AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
        Else
          MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & using1I(lg(38), rc)
          AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
        End If
        Exit Function
      End If
    End If
    xTable = "quadalin.ITT_Stamms"
    Fields = "StammTyp,Name,Vorname,KartenNr,gesperrt,Gueltig_von,Gueltig_bis,ITT_ZZone,ITT_ST_T1,ITT_ST_T2"
    sSql = WhereStammNr(StammNr)
    RowCnt = 1 : FieldCnt = 10
    ' With ReplaceNameInfoOnAccess = 2, the column Feld2 is appended and FieldCnt becomes 11, so
    ' NameInfo is read from values(1,11).
    If ReplaceNameInfoOnAccess > 0 Then
      Fields = Fields & ",Feld" & ReplaceNameInfoOnAccess
      FieldCnt += 1
    End If
    ReDim values(RowCnt, FieldCnt)
    If OdbcCon.ODBC_ReadXRowsXFields(xTable, Fields, sSql, "", FieldCnt, RowCnt, values, 0, RecordCnt, NoMoreData, DebugMsg, 0, 0) = False Then
      AddToInfoLabel(DebugMsg, -1, 8)
      DisplayDebugMsg(DebugMsg, True)
      RestartErrorMsg = lg(28)
      Exit Function
    End If
    DisplayDebugMsg(DebugMsg, False)
    If RecordCnt = 0 Then
      MsgText = using2I("COM# - StammNr: # no more found in ITT database.!", DEVICE_COM_B, StammNr)
      AddToRtb2(MsgText, Color.Red, False)
      Exit Function
    End If
    Dim StammTyp As Byte
    ' The type is parsed as a hex byte. Values above 4 are reset to 0 below, before hex0 stores it
    ' in Trs1(2).
    StammTyp = valHexStrB(values(1, 1))
    s1 = values(1, 2) : s2 = values(1, 3) : s3 = values(1, 4)
    LockStatus = values(1, 5)
    ' The date-time text is cut to 19 characters. Later the first 10 are parsed as the date and
    ' characters 12 to 16 are shown as the time.
    ValidFrom = Microsoft.VisualBasic.Left(values(1, 6), 19)
    ValidTo = Microsoft.VisualBasic.Left(values(1, 7), 19)
    xAentFeld = valI(values(1, 8))
    ' ProgRequired is True whenever ITT_ST_T1 holds any text. The final ITT_Stamms update sets
    ' that column, which affects the next call.
    ProgRequired = (values(1, 9) <> "")
    DtNew = Mid(values(1, 10), 1, 19)
    NameInfo = ""
    If ReplaceNameInfoOnAccess > 0 Then
      NameInfo = values(1, 11)
      If NameInfo = "" Then NameInfo = "--------"
    End If
    If StammTyp > 4 Then StammTyp = 0
    Trs1(0) = DtNew
    Trs1(1) = StammNr
    Trs1(2) = hex0(StammTyp, 2)
    Trs1(3) = tSNr8
    Trs1(4) = s3
    Trs1(5) = s1
    Trs1(6) = s2
    Trs1(7) = ""
    Trs1(8) = ""
    Trs1(9) = ""
    Trs1(10) = LockStatus
    Trs1(11) = ValidFrom
    Trs1(12) = ValidTo
    ' CurrentlyValid is bit value 2 of the hex byte at characters 7 and 8 of SetValidTo's result.
    ' For example "03" gives 3 And 2 = 2, so True, while "01" gives False.
    CurrentlyValid = CBool(valHexStrB(Mid(SetValidTo(StammTyp), 7, 2)) And 2)

    ' Case 0 builds "Vorname Name". Cases 1 to 3 show the configured Feld column, and any other
    ' setting shows dashes.
    Select Case ReplaceNameInfoOnAccess
      Case 0
        Help1 = s1
        If s2 <> "" Then
          s1 = s2 & " " & Help1
          Help1 = s1
        End If
      Case 1, 2, 3 : Help1 = NameInfo
      Case Else : Help1 = "--------"
    End Select
    If s3 <> "" Then
      s1 = karte & ": " & s3
      Help1 = AddByCrLf(Help1, s1)
    End If
    MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & lg(41) & "..."
    AddToMiddleLabel(MsgText, 4000, False, Color.Black)

    Dim objTrsDb As New clsEls4DB
    ' myCmd1 is the payload written to the device later. An empty result is treated the same as
    ' Err_Flag.
    myCmd1 = objTrsDb.Build_TrsProgData(Trs1, False, DebugMsg, Err_Flag, NotValid, ValidTo, IntData)
    If Err_Flag OrElse myCmd1 = "" Then
      AddToInfoLabel(DebugMsg, -1, 8)
      DisplayDebugMsg(DebugMsg, True)
      RestartErrorMsg = lg(42)
      Exit Function
    End If
    DisplayDebugMsg(DebugMsg, False)

    ' When CurrentlyValid is True, the access decision comes before any programming. Locked or
    ' zone 0 gives "06", NotValid gives "09", zone 32 gives "01", and other zones are checked by
    ' time, giving "01" or "08". Only "01" continues to programming.
    If CurrentlyValid Then
      If LockStatus <> "0" Then
        AddToRtb2("Transponder is locked.!", Color.Red, False)
        s3 = "06"
      ElseIf xAentFeld = 0 Then
        AddToRtb2("Transponder not authorised.!", Color.Red, False)
        s3 = "06"
      ElseIf NotValid Then
        AddToRtb2("Transponder not valid.!", Color.Red, False)
        s3 = "09"
      ElseIf xAentFeld = 32 Then
        AddToRtb2("Transponder authorised all time", Color.Blue, False)
        s3 = "01"
      Else
        AccessOk = CheckAccessOk(xAentFeld, itt4db2.OdbcConITT, Err_Flag, DebugMsg)
        If Err_Flag Then
          AddToInfoLabel(DebugMsg, -1, 8)
          DisplayDebugMsg(DebugMsg, True)
          RestartErrorMsg = lg(28)
          Exit Function
        End If
        If AccessOk Then
          AddToRtb2(using1I("Timezone: # is valid at time", xAentFeld), Color.Blue, False)
          s3 = "01"
        Else
          AddToRtb2(using1I("Timezone: # is not valid at time", xAentFeld), Color.Red, False)
          s3 = "08"
        End If
      End If
      If s3 <> "01" Then
        MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & lg(78) & ControlChars.CrLf
        Select Case s3
          Case "08" : MsgText = MsgText & lg(34)
          Case "09" : MsgText = MsgText & lg(35)
          Case Else : MsgText = MsgText & lg(33)
        End Select
        AddToMiddleLabel(MsgText, 4000, False, Color.BlueViolet)
        ' The handling payload is the two-character code followed by type and serial, for example
        ' "08" & tTyp2 & tSNr8. It is written at address 6 with command "2".
        s3 = s3 & tTyp2 & tSNr8 'cmd1("2")
        domcom.Set_EpromAddr(6, -1)
        domcom.Set_EpromHexBuf(s3)
        EventText = ""
        rc = domcom.Send_Command(DeviceTyp, DeviceSNr, "2", -1, 0, 3000, 0, False, False, False, False, False, EventText)
        AddToRtb2("Writing handling action / rc=" & rc, Color.DarkViolet, False)
        xWait2 = 600
        ' This exit happens after the handling write and builds no event.
        Exit Function
      End If
    End If

    xTable = "quadalin.TrsProgData"
    Fields = "ProgRequired,ProgIncomplete,IntData"
    sSql = WhereStammNr(StammNr)
    RowCnt = 1 : FieldCnt = 3
    ReDim values(RowCnt, FieldCnt)
    If OdbcCon.ODBC_ReadXRowsXFields(xTable, Fields, sSql, "", FieldCnt, RowCnt, values, 0, RecordCnt, NoMoreData, DebugMsg, 0, 0) = False Then
      AddToInfoLabel(DebugMsg, -1, 8)
      DisplayDebugMsg(DebugMsg, True)
      RestartErrorMsg = lg(28)
      Exit Function
    End If
    DisplayDebugMsg(DebugMsg, False)
    ' A missing TrsProgData row ends the call if ELS was already queried or is unavailable.
    ' Otherwise the transponder is looked up again through ELS.
    If RecordCnt = 0 Then
      MsgText = using2I("COM# - StammNr: # - TrsProgData not found in ITT database.!", DEVICE_COM_B, StammNr)
      AddToRtb2(MsgText, Color.Red, True)
      If Flg_2 OrElse ElsConOk = False Then
        xWait2 = 1000
        MsgText = lg(42)
        AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
        Exit Function
      End If
      MsgText = "Trying to query neccessary data from ELS database..."
      AddToRtb2(MsgText, Color.Red, False)
      StammNr = 0
      GoTo CHK_NEXT_STAMM
    End If
    Flg_1 = (values(1, 1) = "1") : IntData = valI(values(1, 2))
    ' Full write when the stored row asks for programming, when none is required, or when the
    ' password check failed; otherwise DO_WRITEALLBLOCKS decides. Flg_2 now means a full write was
    ' chosen. IntData takes the stored ProgIncomplete, as it took Build_TrsProgData's above.
    Flg_2 = (Flg_1 OrElse ProgRequired = False OrElse objPwdOk = False)
    If Flg_2 = False Then Flg_2 = DO_WRITEALLBLOCKS
    If Flg_2 Then
      MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & lg(41) & "..."
      AddToMiddleLabel(MsgText, 4000, True, Color.Black)
      ' A full write sends myCmd1 followed by the stored IntData column text at address 224 with
      ' command "1", at most twice.
      s3 = myCmd1 & values(1, 3)
      domcom.Set_EpromAddr(224, -1) 'startaddress "Teilnehmerberechtigungen"
      domcom.Set_EpromHexBuf(s3)
      Pd = -1
      For Pi = 1 To 2
        EventText = ""
        rc = domcom.Send_Command(DeviceTyp, DeviceSNr, "1", Pd, 0, 3000, 0, False, False, False, False, False, EventText)
        AddToRtb2("Writing complete authorisation data / rc=" & rc, Color.DarkViolet, False)
        If rc = -4 Then
          ' WriteTrsInitData runs unless both ProgRequired and objPwdOk are True. If it returns
          ' False, the call ends with no event.
          If Not (ProgRequired AndAlso objPwdOk) Then
            If WriteTrsInitData(Help1, ProgRequired) = False Then Exit Function
          End If
          Exit For
        End If
        ' The pause is set only between the first and second attempts.
        If Pi = 1 Then xWait2 = 50
      Next
    Else
      ' A partial write sends only myCmd1 at address 16 with Z8, up to four attempts, pausing
      ' between attempts but not after the last.
      domcom.Set_EpromAddr(16, -1)
      domcom.Set_EpromHexBuf(myCmd1)
      Pd = 1
      For Pi = 1 To 4
        EventText = ""
        rc = domcom.Send_Command(DeviceTyp, DeviceSNr, cmd1("Z8"), Pd, 0, 800, 0, False, False, False, False, False, EventText)
        AddToRtb2("Writing transponder data / rc=" & rc, Color.DarkViolet, False)
        If rc = -4 Then Exit For
        If Pi < 4 Then xWait2 = 50
      Next
    End If
    ' Only rc -4 counts as a successful write. Any other rc skips the handling code and the
    ' database updates and sends event 158.
    If rc <> -4 Then
      If rc = 2 Then
        MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & lg(36) & ControlChars.CrLf & lg(37)
        AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
      Else
        MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & using1I(lg(38), rc)
        AddToMiddleLabel(MsgText, 4000, False, Color.DarkViolet)
      End If
      GoTo TRS_HANDLE_OUT
    End If
    ' IntData 0 gives the plain success text. Any other value shows two extra lines and sets a
    ' longer pause.
    If IntData = 0 Then
      MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & lg(44)
      AddToMiddleLabel(MsgText, 3000, False, Color.Black)
    Else
      MsgText = Help1 & ControlChars.CrLf & ControlChars.CrLf & lg(80)
      MsgText = AddByCrLf(MsgText, lg(81))
      AddToMiddleLabel(MsgText, 3000, False, Color.DarkViolet)
      xWait2 = 600
    End If
    ' With Monday as the first day, a Monday gives 1 and a Sunday gives 7, selecting lg(45) to
    ' lg(51).
    DtAct = Weekday(CDate(Mid(ValidTo, 1, 10)), FirstDayOfWeek.Monday)
    Select Case DtAct
      Case 1 : DayText = lg(45)
      Case 2 : DayText = lg(46)
      Case 3 : DayText = lg(47)
      Case 4 : DayText = lg(48)
      Case 5 : DayText = lg(49)
      Case 6 : DayText = lg(50)
      Case 7 : DayText = lg(51)
      Case Else : DayText = "<?>."
    End Select
    DayText = DayText & " " & DateDbToGr(Mid(ValidTo, 1, 10))
    MsgText = using2S(lg(52) & ": " & lg(53), DayText, Mid(ValidTo, 12, 5))
    AddToInfoLabel(MsgText, 3000, 24)
    ' When CurrentlyValid is True, the checks already passed before programming, so the code is
    ' "01" directly. Otherwise the same decision chain runs now.
    If CurrentlyValid Then
      s3 = "01"
    ElseIf LockStatus <> "0" Then
      AddToRtb2("Transponder is locked.!", Color.Red, False)
      s3 = "06"
    ElseIf xAentFeld = 0 Then
      AddToRtb2("Transponder not authorised.!", Color.Red, False)
      s3 = "06"
    ElseIf NotValid Then
      AddToRtb2("Transponder not valid.!", Color.Red, False)
      s3 = "09"
    ElseIf xAentFeld = 32 Then
      AddToRtb2("Transponder authorised all time", Color.Blue, False)
      s3 = "01"
    Else
      AccessOk = CheckAccessOk(xAentFeld, itt4db2.OdbcConITT, Err_Flag, DebugMsg)
      If Err_Flag Then
        AddToInfoLabel(DebugMsg, -1, 8)
        DisplayDebugMsg(DebugMsg, True)
        RestartErrorMsg = lg(28)
        Exit Function
      End If
      If AccessOk Then
        AddToRtb2(using1I("Timezone: # is valid at time", xAentFeld), Color.Blue, False)
        s3 = "01"
      Else
        AddToRtb2(using1I("Timezone: # is not valid at time", xAentFeld), Color.Red, False)
        s3 = "08"
      End If
    End If
    s3 = s3 & tTyp2 & tSNr8 'cmd1("2")
    domcom.Set_EpromAddr(6, -1)
    domcom.Set_EpromHexBuf(s3)
    EventText = ""
    rc = domcom.Send_Command(DeviceTyp, DeviceSNr, "2", -1, 0, 3000, 0, False, False, False, False, False, EventText)
    AddToRtb2("Writing handling action / rc=" & rc, Color.DarkViolet, False)
    ' ProgRequired in TrsProgData is cleared only after a full write.
    If Flg_2 Then
      sSql = "update quadalin.TrsProgData set ProgRequired=0 where StammNr=" & StammNr
      If OdbcCon.ODBC_ExecUpdateStatement("quadalin.TrsProgData", sSql, 0, UpdFlag, True, DebugMsg) = False Then
        AddToInfoLabel(DebugMsg, -1, 8)
        DisplayDebugMsg(DebugMsg, True)
        RestartErrorMsg = lg(43)
        Exit Function
      End If
    End If
    ' ITT_ST_T1 is set to the current time and ITT_ST_T2 to ValidTo, so the next call reads
    ' ProgRequired as True from ITT_ST_T1.
    s3 = "UpdateT1T2=1,ITT_ST_T1=now(*),ITT_ST_T2=" & OdbcCon.Convert_DateTime(ValidTo)
    sSql = "update quadalin.ITT_Stamms set " & s3 & " where StammNr=" & StammNr
    If OdbcCon.ODBC_ExecUpdateStatement("quadalin.ITT_Stamms", sSql, 0, UpdFlag, True, DebugMsg) = False Then
      AddToInfoLabel(DebugMsg, -1, 8)
      DisplayDebugMsg(DebugMsg, True)
      RestartErrorMsg = lg(43)
      Exit Function
    End If
    ' UpdateTrsProgDates is set only after both updates succeed.
    UpdateTrsProgDates = True

TRS_HANDLE_OUT:
    OdbcCon = Nothing
    ' rc -4 here means the authorisation write succeeded. Event 157 carries "FF" and ValidTo
    ' converted by BuildDateTime8String.
    If rc = -4 Then
      'Trs Auth Ok, prepare devcom database transfer
      s3 = BuildDateTime8String(ValidTo)
      'return via event to domcom
      EventText = BuildEventString(157, "FF", s3)
      HandleTrsData = True
    Else
      EventText = BuildEventString(158, tTyp2, tSNr8)
    End If
SEND_EVENT_END:

    ' Both event paths and the unknown-transponder paths reach this point. The event is saved as
    ' hex only in EventMode.
    If EventMode Then
      WriteDatFile(AppDir & "temp-event.dat", StringToHex2x(EventText, False))
      TempEventDataExists = True
    End If
  End Function
  ''' <summary>
  ''' Each cycle polls status, fetches and handles events when flagged, and sets the next timer
  ''' interval. It then sleeps until woken or cancelled. Any runtime error is logged and ends the
  ''' thread.
  ''' </summary>
  Protected Sub ComStatusThread2()
    'this thread is only usesd to allow a continuus not frozen main screen
    'via status polling requests.
    On Error GoTo ThreadErr

STAT_THREAD_LOOP:
    ' The flag stays True only while a poll cycle runs and is cleared before the thread sleeps.
    ComStatusPolling2Active = True
    Dim StatusInfo As String = "", cfErr As String = ""
    Dim rc As Integer = 0
    If True Then
      rc = domcom.Send_Command(DeviceTyp, DeviceSNr, "R", -1, 0, 500, 0, False, False, False, False, False, StatusInfo)
      ' Any non-zero rc counts as failure. Codes -8, -5 and -4 get names, and the next poll is set
      ' 2000 ms out.
      If rc Then
        Select Case rc
          Case -8 : cfErr = "Message Error"
          Case -5 : cfErr = "TimeOut"
          Case -4 : cfErr = "Got no Return Data"
          Case Else : cfErr = "Other Error: " & rc
        End Select
        AddToRtb2("ComPolling2 - Cmd: StatusRequest failed with rc=" & rc & " - " & cfErr, Color.DarkViolet, False)
        If StatusInfo <> "" AndAlso StatusInfo <> "[0]" Then AddToRtb2("(RetInfo: " & StatusInfo & ")", Color.DarkViolet, False)
        DeviceConOk = False
        DeviceConDone = True
        StatusTimer2(2000, 1)
        GoTo ComStatusPolling_70
      Else
        If DeviceConOk = False Then
          AddToRtb2("ComPolling2 - Device is online (Cmd: StatusRequest ok)", Color.DarkViolet, False)
          DeviceConOk = True
        End If
        DeviceConDone = True

        ' Characters 9 and 10 of the status reply are parsed as a hex byte. "80" has bit 128 set
        ' and triggers the "V" event fetch, while "7F" does not.
        If (valHexStrB(Mid(StatusInfo, 9, 2)) And 128) = 0 Then
          StatusTimer2(500, 1)
          GoTo ComStatusPolling_70
        Else
          rc = domcom.Send_Command(DeviceTyp, DeviceSNr, "V", -1, 0, 500, 0, False, False, False, False, False, StatusInfo)
          If rc Then
            Select Case rc
              Case -8 : cfErr = "Message Error"
              Case -5 : cfErr = "TimeOut"
              Case -4 : cfErr = "Got no Return Data"
              Case Else : cfErr = "Other Error: " & rc
            End Select
            AddToRtb2("ComPolling2 - Cmd: GetEvents failed with rc=" & rc & " - " & cfErr, Color.DarkViolet, False)
            If StatusInfo <> "" AndAlso StatusInfo <> "[0]" Then AddToRtb2("(RetInfo: " & StatusInfo & ")", Color.DarkViolet, False)
            DeviceConOk = False
            StatusTimer2(2000, 1)
            GoTo ComStatusPolling_70
          End If
        End If
      End If
    End If
    ' An empty event reply is neither handled nor saved.
    If StatusInfo = "" Then
      StatusTimer2(500, 1)
      GoTo ComStatusPolling_70
    End If

    ' HandleEventDataActive is True only during the call. The raw reply is then saved as hex to
    ' the same file HandleTrsData uses.
    HandleEventDataActive = True
    HandleEventData(StatusInfo)
    HandleEventDataActive = False
    WriteDatFile(AppDir & "temp-event.dat", StringToHex2x(StatusInfo, False))
    TempEventDataExists = True

    StatusTimer2(500, 1)

ComStatusPolling_70:
    RestartComStatusThread2 = False
    ComStatusPolling2Active = False
    If CancelProgram Then Exit Sub

    ' The thread wakes every 40 ms until ComStatusPolling2 sets RestartComStatusThread2 or
    ' CancelProgram is set.
    Do
      Thread.Sleep(40)    'Put this thread to sleep... it will be waken on a specific statusevent
    Loop While RestartComStatusThread2 = False AndAlso CancelProgram = False
    If CancelProgram = False Then GoTo STAT_THREAD_LOOP
THREAD_END:
    Exit Sub
ThreadErr:
    ' Only the low 16 bits of the error number are shown.
    AddToRtb2(using2S("ComStatusThread2 - Error: # - #", Err.Number And 65535, Err.Description), Color.Red, True)
    Resume THREAD_END
  End Sub
  ''' <summary>
  ''' This runs only when StatusTimer2 reports it is due, and it sets the next check 2000 ms out
  ''' straight away.
  ''' </summary>
  Private Sub ComStatusPolling2()
    If StatusTimer2(0, 2) = False Then Exit Sub
    StatusTimer2(2000, 1)			'does reinstall the statusTimer

    Dim EventFile As String
    EventFile = AppDir & "temp-event.dat"
    ' An event file of at least 20000 bytes delays the next check to ALIVE_INTERVAL_5 and leaves
    ' the thread untouched.
    If FileExists(EventFile, False) AndAlso FileLen(EventFile) >= 20000 Then
      'during this time itt is moving associated transponder data over; do not cancel the thread
      StatusTimer2(ALIVE_INTERVAL_5, 1)
      Exit Sub
    End If

    If Not (SendThread2 Is Nothing) Then
      ' A sleeping thread is woken by setting the flag. A thread that is still alive with a wake
      ' already pending is aborted and replaced below.
      If SendThread2.IsAlive AndAlso RestartComStatusThread2 = False Then
        RestartComStatusThread2 = True
        Thread.Sleep(0)
        Exit Sub
      End If

      If SendThread2.IsAlive Then SendThread2.Abort()
      RestartComStatusThread2 = False
      SendThread2 = Nothing
    End If
    ' The new thread is a background thread, so it does not keep the process alive.
    SendThread2 = New System.Threading.Thread(AddressOf ComStatusThread2)
    SendThread2.IsBackground = True
    SendThread2.Start()			'start 
    Thread.Sleep(0)
    AddToRtb2("sendThread2 started...", Color.Blue, False)
  End Sub
End Class
