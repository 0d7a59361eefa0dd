' Copies configuration, time zones, holidays, vacation periods and person records from the ELS
' database into the ITT database, and builds the encrypted transponder programming strings that
' are stored there. Two ODBC connections are held as fields. ELS tables are read through
' OdbcConELS, with a few ELS writes for area IDs and person dates, and ITT tables are written
' through OdbcConITT; the two Boolean flags make connecting and disconnecting repeatable.
' Check_ElsIttConfig, and Check_NextStammNr in mode 0, run Get_ELS_Config, which fills
' PRO_TRSCONFIG and other shared globals that Build_TrsProgData needs. Check_NextStammNr is called
' repeatedly with a mode or cursor in StammNr and hands back the next value to pass, so one pass
' spans many calls. For each person who qualifies, Build_TrsProgData asks PRO_GetDeviceRechte to
' split the person's rights into group and single IDs, then encodes them into thirteen 16-byte
' blocks through GenTrsData.DOMTransponder and AES128.
Imports GenTrsData

Friend Class clsEls4DB
    ''' <summary>
    ''' Connection used for every ELS table access in this class; whether it is open is tracked by
    ''' els4Connected.
    ''' </summary>
    Private OdbcConELS As New clsOdbc4
    ''' <summary>
    ''' Connection for the ITT tables; itt4Connected tracks whether it is open.
    ''' </summary>
    Private OdbcConITT As New clsOdbc4
    ''' <summary>
    ''' Encrypts each 16-byte block produced by DOMTransponder in place before Build_TrsProgData
    ''' hex-encodes it.
    ''' </summary>
    Private AES As New AES128
    ''' <summary>
    ''' Set by els4_ConnectAsDomtronic and cleared by els4_DisconnectDomtronic; both methods check
    ''' it first, so repeated connect or disconnect calls do nothing.
    ''' </summary>
    Private els4Connected As Boolean
    ''' <summary>
    ''' Same role for the ITT connection; the public entry points read it to decide whether they
    ''' must open the connection themselves.
    ''' </summary>
    Private itt4Connected As Boolean

    ''' <summary>
    ''' Escapes a value for use inside single quotes by doubling each quote, e.g. O'Brien becomes
    ''' O''Brien; Nothing yields an empty string. It is applied where Using2s places raw text
    ''' between quotes in a where clause.
    ''' </summary>
    Private Function SqlQuote(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the column named by xfield from ELS_VarConfig, read with an empty where clause and
    ''' so without a row filter. Get_ELS_Config uses it with I3 to fetch the value that may replace
    ''' ANLAGEN_NR; DbError and DebugMsg are passed straight through to ODBC_Get_Field.
    ''' </summary>
    Private Function Get_ELS_VarConfig(ByVal xfield As String, ByRef DbError As Boolean, ByRef DebugMsg As String) As String
        Dim retstr As String
        Dim w_table As String
        Dim w_xfield As String
        Dim w_where As String
        w_table = "domtronic.ELS_VarConfig"
        w_xfield = xfield
        w_where = ""
        retstr = OdbcConELS.ODBC_Get_Field(w_table, w_xfield, w_where, DbError, DebugMsg, False)
        Get_ELS_VarConfig = retstr
    End Function
    ''' <summary>
    ''' Reads the Beschreibung column of Gruppen for one group number. The number is appended to the
    ''' where clause without quotes, so callers pass numeric text; PRO_GetDeviceRechte passes an
    ''' Integer, which VB converts to String.
    ''' </summary>
    Private Function Get_ELS_GruppenDesc(ByVal xGruppenNr As String, ByRef DbError As Boolean, ByRef DebugMsg As String) As String
        Dim w_table As String
        Dim w_xfield As String
        Dim w_where As String

        w_table = "domtronic.Gruppen"
        w_xfield = "Beschreibung"
        w_where = "where GruppenNr=" & xGruppenNr
        Return OdbcConELS.ODBC_Get_Field(w_table, w_xfield, w_where, DbError, DebugMsg, False)
    End Function
    ''' <summary>
    ''' Reads the Beschreibung column of Devices for one device number, appended unquoted like in
    ''' Get_ELS_GruppenDesc. The callers use the text for debug output and for the message when no
    ''' area ID is left.
    ''' </summary>
    Private Function Get_ELS_DeviceDesc(ByVal xDeviceNr As String, ByRef DbError As Boolean, ByRef DebugMsg As String) As String
        Dim w_table As String
        Dim w_xfield As String
        Dim w_where As String

        w_table = "domtronic.Devices"
        w_xfield = "Beschreibung"
        w_where = "where DeviceNr=" & xDeviceNr
        Return OdbcConELS.ODBC_Get_Field(w_table, w_xfield, w_where, DbError, DebugMsg, False)
    End Function
    ''' <summary>
    ''' Loads customer and option settings from ELS, mirrors them into ITT, derives PRO_TRSCONFIG
    ''' and ANLAGEN_NR, and then copies the current device's identity, the time zones, and future
    ''' holidays and vacation periods into ITT. Each stage ends the method with False at its first
    ''' failure, and ITT writes made before that point stay in place. The results live in shared
    ''' globals read later by Build_TrsProgData, Get_MaxGroupIDs and Get_MaxSingleIDs, so this
    ''' method must have succeeded before programming data is built.
    ''' </summary>
    Private Function Get_ELS_Config(ByRef DebugMsg As String) As Boolean
        Dim retval As Boolean
        Dim RecordCnt, XFieldCnt As Integer
        Dim DbError, NoMoreData, NoRecord As Boolean
        Dim myValues(,) As String
        Dim w_table, w_fields, w_where, w_order, xfields, xvalues As String
        Dim xValue As Integer

        w_table = "domtronic.VELS_Config"
        w_fields = "kunden_seriennr,kunden_name,max_personen,max_user,max_mandanten,max_geraete,optionen"
        w_where = ""
        w_order = ""

        Dim xrow, xcolumn As Integer
        ' Arrays are used 1-based: ReDim (1, 7) gives indexes 0..1 by 0..7, and only row 1,
        ' columns 1..7 are read below, so xrow and xcolumn are the last usable indexes.
        xrow = 1
        xcolumn = 7

        ReDim myValues(xrow, xcolumn)
        ' Reads at most one row of VELS_Config. On failure Exit Function returns the function's
        ' default value, False.
        If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                            w_fields,
                                            w_where,
                                            w_order,
                                            xcolumn,
                                            xrow,
                                            myValues,
                                            0,
                                            RecordCnt,
                                            NoMoreData,
                                            DebugMsg,
                                            0,
                                            0) = False Then
            Erase myValues
            Exit Function
        End If

        ' An empty result means there is no customer configuration; a critical message is shown
        ' and the method ends with False.
        If RecordCnt = 0 Then
            w_table = "domtronic.ELS_Config"
            MsgBox1(Using1s(lg(69), w_table), vbCritical, "")
            Erase myValues
            Exit Function
        Else
            ' Columns follow the order of w_fields: serial, name, then the five numeric limits and
            ' option bits, converted with valI.
            KUNDEN_SERIENNR = myValues(1, 1)
            KUNDEN_NAME = myValues(1, 2)
            MAX_PERSON = valI(myValues(1, 3))
            MAX_USER = valI(myValues(1, 4))
            MAX_MANDANT = valI(myValues(1, 5))
            MAX_LESER = valI(myValues(1, 6))
            OPTIONEN = valI(myValues(1, 7))
            Erase myValues

            ' ITT_Config is written as an upsert: first an update of all seven columns, then an
            ' insert only when the update reports NoRecord.
            w_table = "domtronic.ITT_Config"
            xfields = Using1s("update # set ", w_table)
            xfields = xfields & "Kunden_SerienNr=" & Addhk(KUNDEN_SERIENNR)
            xfields = xfields & ",Kunden_Name=" & Addhk(KUNDEN_NAME)
            xfields = xfields & ",Max_Personen=" & MAX_PERSON
            xfields = xfields & ",Max_User=" & MAX_USER
            xfields = xfields & ",Max_Mandanten=" & MAX_MANDANT
            xfields = xfields & ",Max_Geraete=" & MAX_LESER
            xfields = xfields & ",Optionen=" & OPTIONEN
            If OdbcConITT.ODBC_ExecUpdateStatement(w_table,
                                                        xfields,
                                                        100100,
                                                        NoRecord,
                                                        True,
                                                        DebugMsg) = False Then
                Return False
            End If

            If NoRecord = True Then
                ' Positional insert: the seven values follow the order the update names them, so
                ' it relies on ITT_Config having its columns in exactly that order.
                xfields = "insert into " & w_table & " values ("
                xfields = xfields & Addhk(KUNDEN_SERIENNR) & ","
                xfields = xfields & Addhk(KUNDEN_NAME) & ","
                xfields = xfields & MAX_PERSON & ","
                xfields = xfields & MAX_USER & ","
                xfields = xfields & MAX_MANDANT & ","
                xfields = xfields & MAX_LESER & ","
                xfields = xfields & OPTIONEN & ")"
                If OdbcConITT.ODBC_ExecInsertStatement(w_table,
                                                            xfields,
                                                            0,
                                                            NoRecord,
                                                            True,
                                                            DebugMsg) = False Then
                    Return False
                End If
            End If

            ' A serial equal to this fixed text ends the method. RestartErrorMsg receives lg(70)
            ' formatted with the marker text, and the message is appended to DebugMsg; ITT_Config
            ' has already been written by then.
            If KUNDEN_SERIENNR = "0-0-0" Then
                'DEMO-Version
                Dim farbe As String
                farbe = "DEMO-VERSION"
                RestartErrorMsg = Format2(lg(70), farbe)
                DebugMsg = AddByCrLfTS(DebugMsg, RestartErrorMsg)
                Return False
            End If

            ' The serial must contain a dash, because the dash's position decides how much of the
            ' prefix is parsed into ANLAGEN_NR.
            Dim xPos As Integer
            xPos = InStr(1, KUNDEN_SERIENNR, "-", vbTextCompare)
            If xPos = 0 Then
                RestartErrorMsg = Using1s("Error in customer serial number.! (#)", KUNDEN_SERIENNR)
                DebugMsg = AddByCrLfTS(DebugMsg, RestartErrorMsg)
                Return False
            End If

            Dim Anlagennr_neu As String
            ' ANLAGEN_NR is the text left of the dash minus its last four characters, read by
            ' valHexStrI as hex. Example: for 00012345-7 the dash is at 9, Left takes 4
            ' characters, 0001, which gives 1.
            ANLAGEN_NR = valHexStrI(Microsoft.VisualBasic.Left(KUNDEN_SERIENNR, xPos - 5))
            ' A non-empty I3 value in ELS_VarConfig replaces ANLAGEN_NR after passing through
            ' valI, hex0 with eight digits and valI again. The serial-derived number is kept in
            ' ANLAGEN_NR_ALT and reset to 0 when both agree, so a non-zero ANLAGEN_NR_ALT means
            ' the override differs.
            Anlagennr_neu = Get_ELS_VarConfig("I3", DbError, DebugMsg)
            If DbError Then
                Return False
            Else
                If Anlagennr_neu <> "" Then
                    ANLAGEN_NR_ALT = ANLAGEN_NR
                    ANLAGEN_NR = valI(hex0(valI(Anlagennr_neu), 8))
                    If ANLAGEN_NR = ANLAGEN_NR_ALT Then
                        ANLAGEN_NR_ALT = 0
                    End If
                End If
            End If

            ' PRO_TRSCONFIG is built from the option bits: 8192 must be set or the method fails,
            ' 2048 adds 1 and 4096 adds 2. Example: OPTIONEN = 8192 + 4096 = 12288 gives 2; with
            ' both lower bits it is 3, so the value lies in 0..3 here.
            PRO_TRSCONFIG = 0
            Dim I3_Optionen_ok As Boolean
            I3_Optionen_ok = ((OPTIONEN And 8192) = 8192)
            If I3_Optionen_ok Then
                If (OPTIONEN And 2048) = 2048 Then PRO_TRSCONFIG = 1
                If (OPTIONEN And 4096) = 4096 Then PRO_TRSCONFIG = PRO_TRSCONFIG Or 2
            End If
            ' Without bit 8192 only the plain lg(70) text is recorded, and PRO_TRSCONFIG stays at
            ' the 0 it was reset to.
            If I3_Optionen_ok = False Then
                RestartErrorMsg = lg(70)
                DebugMsg = AddByCrLfTS(DebugMsg, RestartErrorMsg)
                Return False
            End If

            ' The second ELS read fetches language, password number, the texts C1..C3 and C8,
            ' again from a single row.
            w_table = "domtronic.ELS_VarConfig"
            w_fields = "S4,I4,C1,C2,C3,C8"
            w_where = ""
            w_order = ""

            xrow = 1
            xcolumn = 6

            ReDim myValues(xrow, xcolumn)
            If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                                w_fields,
                                                w_where,
                                                w_order,
                                                xcolumn,
                                                xrow,
                                                myValues,
                                                0,
                                                RecordCnt,
                                                NoMoreData,
                                                DebugMsg,
                                                0,
                                                0) = False Then
                Erase myValues
                Return False
            End If

            If RecordCnt = 0 Then
                MsgBox1(Using1s(lg(69), w_table), vbCritical, "")
                Erase myValues
                Return False
            Else
                ELS_LANGUAGE = valI(myValues(1, 1))
                OBJECT_PWD = valI(myValues(1, 2))
                ' Empty C1..C3 values do not overwrite karte, leser and gruppe, so whatever they
                ' held before this call remains.
                If myValues(1, 3) <> "" Then karte = myValues(1, 3)
                If myValues(1, 4) <> "" Then leser = myValues(1, 4)
                If myValues(1, 5) <> "" Then gruppe = myValues(1, 5)
                KUNDE_BEZ = myValues(1, 6)
                Erase myValues

                ' Commits the work pending on the ITT connection before ITT_VarConfig is written.
                If OdbcConITT.ODBC_Commit(DebugMsg) = False Then
                    DbError = True
                    Return False
                End If

                ' ITT_VarConfig also gets update-then-insert. The update sets only the columns
                ' this stage owns, so S1, S2, S5 and C4, which are maintained further down, keep
                ' their stored values.
                w_table = "domtronic.ITT_VarConfig"
                xfields = Using1s("update # set ", w_table)
                xfields = xfields & "S3=" & PRO_TRSCONFIG
                xfields = xfields & ",S4=" & ELS_LANGUAGE
                xfields = xfields & ",I4=" & OBJECT_PWD
                xfields = xfields & ",C1=" & Addhk(karte)
                xfields = xfields & ",C2=" & Addhk(leser)
                xfields = xfields & ",C3=" & Addhk(gruppe)
                xfields = xfields & ",C8=" & Addhk(KUNDE_BEZ)
                If OdbcConITT.ODBC_ExecUpdateStatement(w_table,
                                                            xfields,
                                                            100100,
                                                            NoRecord,
                                                            True,
                                                            DebugMsg) = False Then
                    Return False
                End If

                If NoRecord = True Then
                    ' A new row is inserted positionally with 32 values; S1 starts at -1 and S2 at
                    ' 0, and the columns not handled here are null. The number and order of values
                    ' must match the table's columns exactly.
                    xfields = "insert into " & w_table & " values ("
                    xfields = xfields & "-1" & "," ' <-- S1 same as INDCOM_NR
                    xfields = xfields & "0" & "," ' <-- S2 same as INDCOM_ADDR
                    xfields = xfields & PRO_TRSCONFIG & "," ' <-- S3 same as INDCOM_CTRL / TRSCONFIG
                    xfields = xfields & ELS_LANGUAGE & "," ' <-- S4
                    xfields = xfields & "null" & "," ' <-- S5 same as FTagKalenderNr)
                    xfields = xfields & "null" & "," ' <-- S6
                    xfields = xfields & "null" & "," ' <-- S7
                    xfields = xfields & "null" & "," ' <-- S8
                    xfields = xfields & "null" & "," ' <-- I1
                    xfields = xfields & "null" & "," ' <-- I2
                    xfields = xfields & "null" & "," ' <-- I3
                    xfields = xfields & OBJECT_PWD & "," ' <-- I4
                    xfields = xfields & "null" & "," ' <-- I5
                    xfields = xfields & "null" & "," ' <-- I6
                    xfields = xfields & "null" & "," ' <-- I7
                    xfields = xfields & "null" & "," ' <-- I8
                    xfields = xfields & "null" & "," ' <-- D1
                    xfields = xfields & "null" & "," ' <-- D2
                    xfields = xfields & "null" & "," ' <-- D3
                    xfields = xfields & "null" & "," ' <-- D4
                    xfields = xfields & "null" & "," ' <-- D5
                    xfields = xfields & "null" & "," ' <-- D6
                    xfields = xfields & "null" & "," ' <-- D7
                    xfields = xfields & "null" & "," ' <-- D8
                    xfields = xfields & Addhk(karte) & "," ' <-- C1
                    xfields = xfields & Addhk(leser) & "," ' <-- C2
                    xfields = xfields & Addhk(gruppe) & "," ' <-- C3
                    xfields = xfields & "null" & "," ' <-- C4
                    xfields = xfields & "null" & "," ' <-- T1
                    xfields = xfields & "null" & "," ' <-- T2
                    xfields = xfields & "null" & "," ' <-- T3
                    xfields = xfields & EncloseOrNull(KUNDE_BEZ)
                    xfields = xfields & ")"
                    If OdbcConITT.ODBC_ExecInsertStatement(w_table,
                                                               xfields,
                                                               0,
                                                               NoRecord,
                                                               True,
                                                               DebugMsg) = False Then
                        Return False
                    End If
                End If

                ' Reads back the device, area and configuration values stored in ITT so they can
                ' be compared with the current ELS state below.
                w_fields = "S1,S2,S3,C4"
                w_where = ""
                w_order = ""

                xrow = 1
                xcolumn = 4

                ReDim myValues(xrow, xcolumn)
                If OdbcConITT.ODBC_ReadXRowsXFields(w_table,
                                                    w_fields,
                                                    w_where,
                                                    w_order,
                                                    xcolumn,
                                                    xrow,
                                                    myValues,
                                                    0,
                                                    RecordCnt,
                                                    NoMoreData,
                                                    DebugMsg,
                                                    0,
                                                    0) = False Then
                    Erase myValues
                    Return False
                End If

                If RecordCnt = 0 Then
                    MsgBox1(Using1s(lg(69), w_table), vbCritical, "")
                    Erase myValues
                    Return False
                Else
                    ITT_DEVICE_NR = valI(myValues(1, 1))
                    ITT_GROUP_ID = valI(myValues(1, 2))
                    ' Only the low byte of S3 is kept; for example, a stored 258 becomes 2. S3 was
                    ' written from PRO_TRSCONFIG just above.
                    PRO_TRSCONFIG = valI(myValues(1, 3)) And 255
                    ITT_DEVICE_DESC = myValues(1, 4)
                    Erase myValues

                    ' Looks up in ELS the device identified by the globals DeviceTyp2 and
                    ' DeviceSNr8; xvalue3 is its DeviceNr and drives the next three lookups.
                    w_table = "domtronic.Devices"
                    Dim xvalue2, xvalue3, FTagNr As Integer
                    Dim where_sel, desc2 As String
                    w_fields = "DeviceNr"
                    ' DeviceTyp2 and DeviceSNr8 go through SqlQuote because Using2s places them
                    ' between single quotes.
                    where_sel = Using2s("where DeviceTyp='#' and DeviceSerienNr='#'", SqlQuote(DeviceTyp2), SqlQuote(DeviceSNr8))
                    xvalue3 = OdbcConELS.ODBC_Get_Result(w_table,
                                                         w_fields,
                                                         where_sel,
                                                         DbError,
                                                         DebugMsg)
                    If DbError Then
                        Return False
                    End If

                    ' Reads the description and calendar number of that device; w_where stays on
                    ' xvalue3 for the Device_Zuordnung lookup as well.
                    w_fields = "Beschreibung"
                    w_where = WhereDeviceNr(xvalue3)
                    desc2 = OdbcConELS.ODBC_Get_Field(w_table, w_fields, w_where, DbError, DebugMsg, False)
                    If DbError Then
                        Return False
                    End If

                    w_fields = "FTagKalenderNr"
                    ' FTagNr is compared with FTagKalenderNr below and then decides which holidays
                    ' and vacation periods are copied.
                    FTagNr = OdbcConELS.ODBC_Get_Result(w_table, w_fields, w_where, DbError, DebugMsg)
                    If DbError Then
                        Return False
                    End If

                    ' HandheldNr in Device_Zuordnung is the device this one is assigned to. Its
                    ' DX_S4 value becomes ITT_GROUP_ID, the same field that PRO_AssignGroupID
                    ' fills with area IDs.
                    w_table = "domtronic.Device_Zuordnung"
                    w_fields = "HandheldNr"
                    xvalue2 = OdbcConELS.ODBC_Get_Result(w_table, w_fields, w_where, DbError, DebugMsg)
                    If DbError Then
                        Return False
                    End If

                    w_table = "domtronic.Devices"
                    w_fields = "DX_S4"
                    w_where = WhereDeviceNr(xvalue2)
                    xvalue = OdbcConELS.ODBC_Get_Result(w_table, w_fields, w_where, DbError, DebugMsg)
                    If DbError Then
                        Return False
                    End If

                    ' ITT_VarConfig is rewritten and the values logged only when one of the four
                    ' values changed; otherwise the stored row is left alone. FTagKalenderNr is
                    ' updated here before the holiday and vacation filters below use it.
                    If ITT_DEVICE_NR <> xvalue3 OrElse ITT_GROUP_ID <> xvalue OrElse FTagKalenderNr <> FTagNr OrElse ITT_DEVICE_DESC <> desc2 Then
                        ITT_DEVICE_NR = xvalue3
                        ITT_GROUP_ID = xvalue
                        FTagKalenderNr = FTagNr
                        ITT_DEVICE_DESC = desc2

                        w_table = "domtronic.ITT_VarConfig"
                        xfields = Using1s("update # set ", w_table)
                        xfields = xfields & "S1=" & ITT_DEVICE_NR
                        xfields = xfields & ",S2=" & ITT_GROUP_ID
                        xfields = xfields & ",S5=" & FTagKalenderNr
                        xfields = xfields & ",C4=" & Addhk(ITT_DEVICE_DESC)
                        If OdbcConITT.ODBC_ExecUpdateStatement(w_table,
                                                                    xfields,
                                                                    0,
                                                                    NoRecord,
                                                                    True,
                                                                    DebugMsg) = False Then
                            Return False
                        End If
                        DebugMsg = AddByCrLfTS(DebugMsg, "ITT_DEVICE_NR = " & CStr(ITT_DEVICE_NR))
                        DebugMsg = AddByCrLfTS(DebugMsg, "ITT_AREA(GROUP)_ID = " & CStr(ITT_GROUP_ID))
                        DebugMsg = AddByCrLfTS(DebugMsg, "FTagKalenderNr = " & CStr(FTagKalenderNr))
                        DebugMsg = AddByCrLfTS(DebugMsg, "ITT_DEVICE_DESC = " & ITT_DEVICE_DESC)
                    End If

                    'Zeitzone
                    w_table = "domtronic.Zeitzonen"
                    ' Time zones are replaced as a whole. The ITT table is emptied with the commit
                    ' flag set, and then every ELS zone below 32 is inserted again with the flag
                    ' cleared and committed together later, so ODBC_Rollback after an insert
                    ' failure undoes only the inserts.
                    xfields = "delete from " & w_table
                    If OdbcConITT.ODBC_ExecDeleteStatement(w_table,
                                                                xfields,
                                                                100100,
                                                                NoRecord,
                                                                True,
                                                                DebugMsg) = False Then
                        DbError = True
                        Return False
                    End If

                    ' ZzoneDa records which zone numbers came from ELS, so that the default fill
                    ' below can target the rest.
                    Array.Clear(ZzoneDa, 0, ZzoneDa.Length)

                    w_fields = "ZeitzonenNr,ZeitenString,ZeitenString2"
                    w_where = "where ZeitzonenNr < 32"
                    w_order = "order by ZeitzonenNr"

                    ' Up to 31 rows, because only zone numbers below 32 are requested, ordered by
                    ' number.
                    xrow = 31
                    xcolumn = 3

                    ReDim myValues(xrow, xcolumn)
                    If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                                        w_fields,
                                                        w_where,
                                                        w_order,
                                                        xcolumn,
                                                        xrow,
                                                        myValues,
                                                        100,
                                                        RecordCnt,
                                                        NoMoreData,
                                                        DebugMsg,
                                                        0,
                                                        0) = False Then
                        DbError = True
                        Return False
                    End If

                    Dim zi, zii As Integer
                    ' Each ELS zone row is copied unchanged: the number unquoted, both time
                    ' strings quoted with Addhk.
                    For zi = 1 To RecordCnt
                        xfields = "insert into " & w_table & " values ("
                        xfields = xfields & myValues(zi, 1) & ","
                        xfields = xfields & Addhk(myValues(zi, 2)) & ","
                        xfields = xfields & Addhk(myValues(zi, 3)) & ")"
                        If OdbcConITT.ODBC_ExecInsertStatement(w_table,
                                                                   xfields,
                                                                   0,
                                                                   NoRecord,
                                                                   False,
                                                                   DebugMsg) = False Then
                            OdbcConITT.ODBC_Rollback(DebugMsg)
                            DbError = True
                            Return False
                        End If
                        ' The zone number read from the row indexes ZzoneDa and is handed to
                        ' Fill_ZZoneMinuten, so it must stay within ZzoneDa's bounds; the where
                        ' clause limits it to below 32.
                        zii = valI(myValues(zi, 1))
                        ZzoneDa(zii) = True
                        Fill_ZZoneMinuten(zii, myValues(zi, 2), myValues(zi, 3))
                    Next

                    ' Zones 1..31 that are missing in ELS get all-'0' strings of the lengths 168
                    ' and 96, so each of them has minute data even without an ELS row. Zone 0 gets
                    ' no default.
                    Dim zstring, zstring2 As String
                    zstring = StringS("0", 168)
                    zstring2 = StringS("0", 96)
                    For zi = 1 To 31
                        If ZzoneDa(zi) = False Then
                            Fill_ZZoneMinuten(zi, zstring, zstring2)
                        End If
                    Next

                    If OdbcConITT.ODBC_Commit(DebugMsg) = False Then
                        OdbcConITT.ODBC_Rollback(DebugMsg)
                        DbError = True
                        Return False
                    End If

                    'Feiertage
                    w_table = "domtronic.Feiertage"
                    ' Holidays: ITT is emptied, then only dates of calendar FTagKalenderNr that
                    ' lie after now are copied. When none qualify, there is no read, insert or
                    ' extra commit, and the ITT table stays empty.
                    xfields = "delete from " & w_table
                    If OdbcConITT.ODBC_ExecDeleteStatement(w_table,
                                                                xfields,
                                                                100100,
                                                                NoRecord,
                                                                True,
                                                                DebugMsg) = False Then
                        DbError = True
                        Return False
                    End If

                    w_fields = "FeiertagsNr,Datum"
                    w_where = "where FTagKalenderNr=" & FTagKalenderNr
                    ' The current time is formatted by the ELS connection's Convert_DateTime
                    ' before it is compared with Datum.
                    w_where = w_where & " and Datum > " & OdbcConELS.Convert_DateTime(DateToDateTimeDB(Now))
                    w_order = "order by FeiertagsNr"

                    ' The count sizes myValues; the read then returns at most that many rows.
                    xrow = OdbcConELS.ODBC_Get_Count(w_table,
                                                     w_where,
                                                     0,
                                                     DbError,
                                                     DebugMsg)
                    If DbError Then
                        Return False
                    End If

                    If xrow > 0 Then
                        xcolumn = 2

                        ReDim myValues(xrow, xcolumn)
                        If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                                            w_fields,
                                                            w_where,
                                                            w_order,
                                                            xcolumn,
                                                            xrow,
                                                            myValues,
                                                            100,
                                                            RecordCnt,
                                                            NoMoreData,
                                                            DebugMsg,
                                                            0,
                                                            0) = False Then
                            DbError = True
                            Return False
                        End If

                        For zi = 1 To RecordCnt
                            xfields = "insert into " & w_table & " values ("
                            xfields = xfields & myValues(zi, 1) & ","
                            xfields = xfields & Addhk(myValues(zi, 2)) & ","
                            ' Each holiday row receives a constant 1 as its third value.
                            xfields = xfields & "1)"
                            If OdbcConITT.ODBC_ExecInsertStatement(w_table,
                                                                       xfields,
                                                                       0,
                                                                       NoRecord,
                                                                       False,
                                                                       DebugMsg) = False Then
                                OdbcConITT.ODBC_Rollback(DebugMsg)
                                DbError = True
                                Return False
                            End If
                        Next

                        If OdbcConITT.ODBC_Commit(DebugMsg) = False Then
                            OdbcConITT.ODBC_Rollback(DebugMsg)
                            DbError = True
                            Return False
                        End If
                    End If

                    'Ferientage
                    w_table = "domtronic.Ferientage"
                    ' Vacation periods are copied like holidays, but the filter is on DatumBis, so
                    ' periods that have begun and have not ended yet are included.
                    xfields = "delete from " & w_table
                    If OdbcConITT.ODBC_ExecDeleteStatement(w_table,
                                                                xfields,
                                                                100100,
                                                                NoRecord,
                                                                True,
                                                                DebugMsg) = False Then
                        DbError = True
                        Return False
                    End If

                    w_fields = "FerienNr,DatumVon,DatumBis"
                    w_where = "where FTagKalenderNr=" & FTagKalenderNr
                    w_where = w_where & " and DatumBis > " & OdbcConELS.Convert_DateTime(DateToDateTimeDB(Now))
                    w_order = "order by FerienNr"

                    xrow = OdbcConELS.ODBC_Get_Count(w_table,
                                                     w_where,
                                                     0,
                                                     DbError,
                                                     DebugMsg)
                    If DbError Then
                        Return False
                    End If

                    If xrow > 0 Then
                        xcolumn = 3

                        ReDim myValues(xrow, xcolumn)
                        If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                                            w_fields,
                                                            w_where,
                                                            w_order,
                                                            xcolumn,
                                                            xrow,
                                                            myValues,
                                                            100,
                                                            RecordCnt,
                                                            NoMoreData,
                                                            DebugMsg,
                                                            0,
                                                            0) = False Then
                            DbError = True
                            Return False
                        End If

                        For zi = 1 To RecordCnt
                            xfields = "insert into " & w_table & " values ("
                            xfields = xfields & myValues(zi, 1) & ","
                            xfields = xfields & Addhk(myValues(zi, 2)) & ","
                            xfields = xfields & Addhk(myValues(zi, 3)) & ")"
                            If OdbcConITT.ODBC_ExecInsertStatement(w_table,
                                                                       xfields,
                                                                       0,
                                                                       NoRecord,
                                                                       False,
                                                                       DebugMsg) = False Then
                                OdbcConITT.ODBC_Rollback(DebugMsg)
                                DbError = True
                                Return False
                            End If
                        Next

                        If OdbcConITT.ODBC_Commit(DebugMsg) = False Then
                            OdbcConITT.ODBC_Rollback(DebugMsg)
                            DbError = True
                            Return False
                        End If
                    End If

                    ' Reached only after every stage has succeeded.
                    Return True
                End If
            End If
        End If
        Return retval
    End Function
    ''' <summary>
    ''' Sets one column of one ELS Devices row. The literal text NULL writes SQL null; any other
    ''' value is quoted with Addhk, so numbers are written as quoted text too. DoCommit is passed on
    ''' to the update, and the result is the update's success.
    ''' </summary>
    Private Function ELS_UpdateX_DeviceFeldX(ByVal DeviceNr As Integer, ByVal xfield As String, ByVal xset As String, ByVal DoCommit As Boolean, ByRef DebugMsg As String) As Boolean
        Dim NoRecord As Boolean
        Dim w_table, w_where, w_set, updString As String
        w_table = "domtronic.Devices"
        w_where = WhereDeviceNr(DeviceNr)
        If xset = "NULL" Then
            w_set = Using1s("#=null", xfield)
        Else
            w_set = Using2s("#=#", xfield, Addhk(xset))
        End If
        updString = Using2s("update # set # ", w_table, w_set) & w_where
        If OdbcConELS.ODBC_ExecUpdateStatement(w_table,
                                               updString,
                                               0,
                                               NoRecord,
                                               DoCommit,
                                               DebugMsg) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Number of group IDs the transponder layout offers: 20 per block, with 13, 8 or 4 blocks for
    ''' configurations 0, 1 and 2; configuration 3 and every other value give 0. Added to the
    ''' single-ID blocks of Get_MaxSingleIDs, the block count is 13 for each of 0..3, e.g.
    ''' configuration 1 has 8 + 5, which matches the 416-character check in Build_TrsProgData.
    ''' </summary>
    Private Function Get_MaxGroupIDs() As Integer
        Select Case PRO_TRSCONFIG
            Case 0 ' intelligent 13pages
                Get_MaxGroupIDs = 13 * 20
            Case 1 ' intelligent 8pages
                Get_MaxGroupIDs = 8 * 20
            Case 2 ' intelligent 4pages
                Get_MaxGroupIDs = 4 * 20
            Case Else
                Get_MaxGroupIDs = 0
        End Select
    End Function
    ''' <summary>
    ''' Number of single IDs: 5 per block, with 5, 9 or 13 blocks for configurations 1, 2 and 3;
    ''' configuration 0 has none. Example: configuration 2 gives 45.
    ''' </summary>
    Private Function Get_MaxSingleIDs() As Integer
        Select Case PRO_TRSCONFIG
            Case 1 ' intelligent 8pages
                Get_MaxSingleIDs = 5 * 5
            Case 2 ' intelligent 4pages
                Get_MaxSingleIDs = 9 * 5
            Case 3 ' intelligent 1page
                Get_MaxSingleIDs = 13 * 5
            Case Else
                Get_MaxSingleIDs = 0
        End Select
    End Function
    ''' <summary>
    ''' Splits the rights of person StammNr on devices of the listed types into group IDs, single
    ''' IDs and failures. A group entry names an area device from Device_Zuordnung, its DX_S4 number
    ''' and a zone, and it replaces the rights on the area's devices when the zones fit. Everything
    ''' else becomes a single ID while SingleIDMax allows, otherwise a failure. Entries start at
    ''' index 1, the caller sizes GroupIDArray and SingleIDArray, gIDs and sIDs receive the counts,
    ''' and the failure count is returned.
    ''' </summary>
    Private Function PRO_GetDeviceRechte(ByVal StammNr As Integer, ByVal GroupIDMax As Integer, ByVal SingleIDMax As Integer, ByRef GroupIDArray(,) As Integer, ByRef SingleIDArray(,) As Integer, ByRef SingleIDFailedArray(,) As Integer, ByRef gIDs As Integer, ByRef sIDs As Integer, ByRef DbError As Boolean, ByRef DebugMsg As String) As Integer
        Dim RecordCnt, RecordCnt2 As Integer
        Dim NoMoreData As Boolean
        Dim DeviceZuoNrArray(,) As String
        Dim DeviceZuoNrArray2(,) As String
        Dim RightsCnt As Integer
        Dim DeviceNr As Integer
        Dim ZeitzonenNr As Integer
        Dim RechteErstellt As Boolean
        Dim AuthorizedDeviceNr As Integer
        Dim AuthorizedZeitzonenNr As Integer
        Dim zi, zii, zk As Integer
        Dim DeviceTypes As String
        Dim DeviceGroupID As Integer
        Dim GroupZeitzonenNr As Integer
        Dim GroupIDcnt, SingleIDcnt, SingleIDFailedcnt As Integer
        Dim w_table, w_fields, w_where, w_order, xstring As String
        w_table = "domtronic.VDevice_Rechte"
        ' Device types whose rights are processed; PRO_AssignGroupID and PRO_CheckGroupIDs use the
        ' same list, so all three places must change together.
        DeviceTypes = "'21','22','26','28','36','3F','41','47','48','49','4B','4D','4F'"
        ' DeviceTypes is already a list of quoted values and goes into the in clause unchanged.
        w_where = Using2s("where StammNr=# and DeviceTyp in (#)", StammNr, DeviceTypes)

        RightsCnt = OdbcConELS.ODBC_Get_Count(w_table,
                                              w_where,
                                              0,
                                              DbError,
                                              DebugMsg)
        If DbError = True Then
            Return 0
        End If
        ' With no rights the method returns before gIDs, sIDs or SingleIDFailedArray are touched,
        ' so the caller's counts and the failed array's size stay as they were.
        If RightsCnt = 0 Then
            Return 0
        End If

        w_fields = "DeviceNr,ZeitzonenNr"
        w_order = ""
        ' DeviceZuoNrArray is the work list, with DeviceNr in column 1 and zone in column 2.
        ' Entries that a group entry takes over are later set to "0" so that the loop skips them.
        ReDim DeviceZuoNrArray(RightsCnt, 2)
        If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                            w_fields,
                                            w_where,
                                            w_order,
                                            2,
                                            RightsCnt,
                                            DeviceZuoNrArray,
                                            0,
                                            RecordCnt,
                                            NoMoreData,
                                            DebugMsg,
                                            0,
                                            0) = False Then
            DbError = True
            Return 0
        End If

        ' Sized for the case that every right fails; Build_TrsProgData subtracts the failure count
        ' from its upper bound to get the number of rights placed.
        ReDim SingleIDFailedArray(RecordCnt, 1)

        GroupIDcnt = 0
        SingleIDcnt = 0
        SingleIDFailedcnt = 0
        For zi = 1 To RecordCnt
            DeviceNr = valI(DeviceZuoNrArray(zi, 1))
            ZeitzonenNr = valI(DeviceZuoNrArray(zi, 2))
            ' Rights already taken over by a group entry, or with DeviceNr 0, are skipped. Once
            ' all group slots are used, the remaining rights can only become single IDs or
            ' failures.
            If DeviceNr = 0 Then GoTo skipLoop
            'FailedID Limit
            If GroupIDcnt >= GroupIDMax Then
                'Single
                If SingleIDcnt >= SingleIDMax Then
                    SingleIDFailedcnt = SingleIDFailedcnt + 1
                    SingleIDFailedArray(SingleIDFailedcnt, 0) = DeviceNr
                    SingleIDFailedArray(SingleIDFailedcnt, 1) = ZeitzonenNr
                Else
                    SingleIDcnt = SingleIDcnt + 1
                    SingleIDArray(SingleIDcnt, 0) = DeviceNr
                    SingleIDArray(SingleIDcnt, 1) = ZeitzonenNr
                End If
                GoTo skipLoop
            End If

            ' HandheldNr is the area device that the rights device is assigned to; 0 means no
            ' assignment and forces a single ID.
            w_table = "domtronic.Device_Zuordnung"
            w_where = WhereDeviceNr(DeviceNr)
            AuthorizedDeviceNr = OdbcConELS.ODBC_Get_Result(w_table,
                                                            "HandheldNr",
                                                            w_where,
                                                            DbError,
                                                            DebugMsg)
            If DbError Then Return 0

            If AuthorizedDeviceNr = 0 Then
                'Single
                If SingleIDcnt >= SingleIDMax Then
                    SingleIDFailedcnt = SingleIDFailedcnt + 1
                    SingleIDFailedArray(SingleIDFailedcnt, 0) = DeviceNr
                    SingleIDFailedArray(SingleIDFailedcnt, 1) = ZeitzonenNr
                Else
                    SingleIDcnt = SingleIDcnt + 1
                    SingleIDArray(SingleIDcnt, 0) = DeviceNr
                    SingleIDArray(SingleIDcnt, 1) = ZeitzonenNr
                End If
                GoTo skipLoop
            End If

            'Group
            w_table = "domtronic.Devices"
            ' The area's DX_S4 is its group ID. IDs outside 1..GroupIDMax, including a missing
            ' one, cannot be placed in a group block and fall back to a single ID.
            w_fields = "DX_S4"
            w_where = WhereDeviceNr(AuthorizedDeviceNr)
            DeviceGroupID = OdbcConELS.ODBC_Get_Result(w_table,
                                                       w_fields,
                                                       w_where,
                                                       DbError,
                                                       DebugMsg)
            If DbError Then Return 0
            If DeviceGroupID < 1 Or DeviceGroupID > GroupIDMax Then
                'Single
                If SingleIDcnt >= SingleIDMax Then
                    SingleIDFailedcnt = SingleIDFailedcnt + 1
                    SingleIDFailedArray(SingleIDFailedcnt, 0) = DeviceNr
                    SingleIDFailedArray(SingleIDFailedcnt, 1) = ZeitzonenNr
                Else
                    SingleIDcnt = SingleIDcnt + 1
                    SingleIDArray(SingleIDcnt, 0) = DeviceNr
                    SingleIDArray(SingleIDcnt, 1) = ZeitzonenNr
                End If
                GoTo skipLoop
            End If

            'Verify GroupID!!!
            w_table = "domtronic.VStamms_GpZuordnung"
            ' Checks that the person is linked to a group on that area; the linked group's zone
            ' becomes GroupZeitzonenNr.
            w_where = Using2i("where StammNr=# and DeviceNr=#", StammNr, AuthorizedDeviceNr)

            RightsCnt = OdbcConELS.ODBC_Get_Count(w_table,
                                                  w_where,
                                                  0,
                                                  DbError,
                                                  DebugMsg)
            If DbError Then Return 0

            ' GroupZeitzonenNr is the time zone a group entry would carry; 0 means no group entry is
            ' possible.
            If RightsCnt = 0 Then
                GroupZeitzonenNr = 0
            Else
                w_fields = "GruppenNr,ZeitzonenNr"
                w_order = "order by GruppenNr"
                ReDim DeviceZuoNrArray2(RightsCnt, 2)
                If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                                    w_fields,
                                                    w_where,
                                                    w_order,
                                                    2,
                                                    RightsCnt,
                                                    DeviceZuoNrArray2,
                                                    0,
                                                    RecordCnt2,
                                                    NoMoreData,
                                                    DebugMsg,
                                                    0,
                                                    0) = False Then
                    DbError = True
                    Return 0
                End If
                ' With several group links the group zone is kept only when every link uses the
                ' current right's zone; one differing zone sets it to 0. Example: right zone 3
                ' with links of zones 3 and 3 gives 3, with links of 3 and 5 gives 0.
                If RecordCnt2 > 1 Then
                    GroupZeitzonenNr = ZeitzonenNr
                    For zii = 1 To RecordCnt2
                        If DeviceZuoNrArray2(zii, 2) <> CStr(ZeitzonenNr) Then
                            GroupZeitzonenNr = 0
                            Exit For
                        End If
                    Next
                    ' In debug mode the links are listed with their descriptions; a failed
                    ' description lookup ends the whole method with 0.
                    If DO_DEBUGMODE = True Then
                        Dim xDebugMsg, xDesc, xMsg As String
                        Dim gpi As Integer
                        xMsg = ""
                        For zii = 1 To RecordCnt2
                            gpi = valI(DeviceZuoNrArray2(zii, 1))
                            xDesc = Get_ELS_GruppenDesc(gpi, DbError, DebugMsg)
                            If DbError Then Return 0
                            xMsg = AddByCrLf(xMsg, Format2("Group-ID: " & gpi, xDesc))
                        Next
                        xDesc = Get_ELS_DeviceDesc(DeviceNr, DbError, DebugMsg)
                        If DbError Then Return 0
                        xDebugMsg = Format2("Device-ID: " & DeviceNr, xDesc)
                        xDesc = Get_ELS_DeviceDesc(AuthorizedDeviceNr, DbError, DebugMsg)
                        If DbError Then Return 0
                        xDebugMsg = AddByCrLf(xDebugMsg, Using1s("More than 1 group assignment to area: # found.!", Addhk(xDesc)))
                        xDebugMsg = AddByCrLf(xDebugMsg, xMsg)
                        DebugMsg = AddByCrLf(DebugMsg, xDebugMsg)
                    End If
                Else
                    ' With exactly one link its zone is taken as it is, even when it differs from
                    ' the right's zone.
                    GroupZeitzonenNr = valI(DeviceZuoNrArray2(1, 2))
                End If
            End If

            ' A group entry needs a group zone, so 0 sends the right down the single path.
            If GroupZeitzonenNr = 0 Then
                If SingleIDcnt >= SingleIDMax Then
                    SingleIDFailedcnt = SingleIDFailedcnt + 1
                    SingleIDFailedArray(SingleIDFailedcnt, 0) = DeviceNr
                    SingleIDFailedArray(SingleIDFailedcnt, 1) = ZeitzonenNr
                Else
                    SingleIDcnt = SingleIDcnt + 1
                    SingleIDArray(SingleIDcnt, 0) = DeviceNr
                    SingleIDArray(SingleIDcnt, 1) = ZeitzonenNr
                End If
                GoTo skipLoop
            End If

            'Device_Zuordnung lesen
            w_table = "domtronic.VDevice_Zuordnung"
            ' Counts the other devices of the listed types assigned to the same area, excluding
            ' the current one, to see whether one group entry could cover several rights.
            w_where = Using2s("where HandheldNr=# and DeviceTyp in (#)", AuthorizedDeviceNr, DeviceTypes)
            w_where = w_where & Using1i(" and not (DeviceNr=#)", DeviceNr)

            RightsCnt = OdbcConELS.ODBC_Get_Count(w_table,
                                                  w_where,
                                                  0,
                                                  DbError,
                                                  DebugMsg)
            If DbError Then Return 0

            ' Only device in the area: the right becomes a group entry when the zones agree. When
            ' they differ, a single ID carries the right's own zone and the group entry is added
            ' as well, but only if a single slot was free; otherwise the right fails and no group
            ' entry is made.
            If RightsCnt = 0 Then
                'GroupID
                If GroupIDcnt >= GroupIDMax Then
                    'SingleID
                    If SingleIDcnt >= SingleIDMax Then
                        SingleIDFailedcnt = SingleIDFailedcnt + 1
                        SingleIDFailedArray(SingleIDFailedcnt, 0) = DeviceNr
                        SingleIDFailedArray(SingleIDFailedcnt, 1) = ZeitzonenNr
                    Else
                        SingleIDcnt = SingleIDcnt + 1
                        SingleIDArray(SingleIDcnt, 0) = DeviceNr
                        SingleIDArray(SingleIDcnt, 1) = ZeitzonenNr
                    End If
                Else
                    If ZeitzonenNr <> GroupZeitzonenNr Then
                        'SingleID
                        If SingleIDcnt >= SingleIDMax Then
                            SingleIDFailedcnt = SingleIDFailedcnt + 1
                            SingleIDFailedArray(SingleIDFailedcnt, 0) = DeviceNr
                            SingleIDFailedArray(SingleIDFailedcnt, 1) = ZeitzonenNr
                        Else
                            SingleIDcnt = SingleIDcnt + 1
                            SingleIDArray(SingleIDcnt, 0) = DeviceNr
                            SingleIDArray(SingleIDcnt, 1) = ZeitzonenNr

                            'GroupID
                            GroupIDcnt = GroupIDcnt + 1
                            GroupIDArray(GroupIDcnt, 0) = DeviceGroupID
                            GroupIDArray(GroupIDcnt, 1) = AuthorizedDeviceNr
                            GroupIDArray(GroupIDcnt, 2) = GroupZeitzonenNr
                        End If
                    Else
                        'GroupID
                        GroupIDcnt = GroupIDcnt + 1
                        GroupIDArray(GroupIDcnt, 0) = DeviceGroupID
                        GroupIDArray(GroupIDcnt, 1) = AuthorizedDeviceNr
                        GroupIDArray(GroupIDcnt, 2) = GroupZeitzonenNr
                    End If
                End If
            Else
                w_table = "domtronic.VDevice_Zuordnung"
                w_fields = "DeviceNr"
                w_order = ""
                ReDim DeviceZuoNrArray2(RightsCnt, 1)
                ' The siblings' DeviceNrs are read as text and compared as text with column 1 of
                ' the work list.
                If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                                    w_fields,
                                                    w_where,
                                                    w_order,
                                                    1,
                                                    RightsCnt,
                                                    DeviceZuoNrArray2,
                                                    0,
                                                    RecordCnt2,
                                                    NoMoreData,
                                                    DebugMsg,
                                                    0,
                                                    0) = False Then
                    DbError = True
                    Return 0
                End If

                ' Row 0 holds the current right and rows 1..RecordCnt2 the area's other devices,
                ' each with DeviceNr, zone and its index in DeviceZuoNrArray. A sibling the person
                ' has no right on keeps zeros. RightsCnt counts matched siblings, and
                ' RechteErstellt stays True only while every matched zone equals the current
                ' right's zone.
                Dim DeviceRechteArray4(,) As Integer
                ReDim DeviceRechteArray4(RecordCnt2, 2)
                DeviceRechteArray4(0, 0) = DeviceNr
                DeviceRechteArray4(0, 1) = ZeitzonenNr
                DeviceRechteArray4(0, 2) = zi
                RightsCnt = 0
                RechteErstellt = True
                For zii = 1 To RecordCnt2
                    xstring = DeviceZuoNrArray2(zii, 1)
                    ' Searches the person's rights for each sibling in order; the first match is
                    ' taken.
                    For zk = 1 To RecordCnt
                        If DeviceZuoNrArray(zk, 1) = xstring Then
                            DeviceRechteArray4(zii, 0) = valI(xstring)
                            DeviceRechteArray4(zii, 2) = zk
                            AuthorizedZeitzonenNr = valI(DeviceZuoNrArray(zk, 2))
                            DeviceRechteArray4(zii, 1) = AuthorizedZeitzonenNr
                            If AuthorizedZeitzonenNr <> ZeitzonenNr Then RechteErstellt = False
                            RightsCnt = RightsCnt + 1
                            Exit For
                        End If
                    Next
                Next

                Dim zj As Integer
                ' Every sibling matched and a group slot is free: when all zones equal the group
                ' zone, one group entry replaces them and their work-list entries are zeroed.
                ' Example: area ID 5 with group zone 3 and rights on D1 and D2, both zone 3, gives
                ' one group entry instead of two single IDs.
                If RightsCnt = RecordCnt2 Then
                    If GroupIDcnt < GroupIDMax Then
                        If RechteErstellt = True And ZeitzonenNr = GroupZeitzonenNr Then
                            'GroupID
                            GroupIDcnt = GroupIDcnt + 1
                            GroupIDArray(GroupIDcnt, 0) = DeviceGroupID
                            GroupIDArray(GroupIDcnt, 1) = AuthorizedDeviceNr
                            GroupIDArray(GroupIDcnt, 2) = ZeitzonenNr
                            For zii = 1 To RecordCnt2
                                zj = DeviceRechteArray4(zii, 2)
                                DeviceZuoNrArray(zj, 1) = "0"
                            Next
                            GoTo skipLoop
                        End If

                        'SingleIDs
                        RightsCnt = 0
                        For zii = 0 To RecordCnt2
                            AuthorizedZeitzonenNr = DeviceRechteArray4(zii, 1)
                            If AuthorizedZeitzonenNr <> GroupZeitzonenNr Then RightsCnt = RightsCnt + 1
                        Next
                        If (SingleIDMax - SingleIDcnt) >= (RightsCnt) Then
                            'GroupID
                            GroupIDcnt = GroupIDcnt + 1
                            GroupIDArray(GroupIDcnt, 0) = DeviceGroupID
                            GroupIDArray(GroupIDcnt, 1) = AuthorizedDeviceNr
                            GroupIDArray(GroupIDcnt, 2) = GroupZeitzonenNr
                            'SingleID
                            For zii = 0 To RecordCnt2
                                AuthorizedZeitzonenNr = DeviceRechteArray4(zii, 1)
                                If AuthorizedZeitzonenNr <> GroupZeitzonenNr Then
                                    DeviceNr = DeviceRechteArray4(zii, 0)
                                    ZeitzonenNr = DeviceRechteArray4(zii, 1)
                                    If SingleIDcnt >= SingleIDMax Then
                                        SingleIDFailedcnt = SingleIDFailedcnt + 1
                                        SingleIDFailedArray(SingleIDFailedcnt, 0) = DeviceNr
                                        SingleIDFailedArray(SingleIDFailedcnt, 1) = ZeitzonenNr
                                    Else
                                        SingleIDcnt = SingleIDcnt + 1
                                        SingleIDArray(SingleIDcnt, 0) = DeviceNr
                                        SingleIDArray(SingleIDcnt, 1) = ZeitzonenNr
                                    End If
                                End If
                                ' Row 0 is the right the loop is processing, so only the sibling
                                ' rows have their work-list entries zeroed.
                                If zii > 0 Then
                                    zj = DeviceRechteArray4(zii, 2)
                                    DeviceZuoNrArray(zj, 1) = "0"
                                End If
                            Next
                            GoTo skipLoop
                        End If
                    End If
                End If

                ' Fallback when no group entry is possible: each row with a DeviceNr becomes a
                ' single ID or a failure, and siblings are zeroed so they are not handled again.
                ' Siblings without a matching right have DeviceNr 0 and are skipped.
                For zii = 0 To RecordCnt2
                    DeviceNr = DeviceRechteArray4(zii, 0)
                    If DeviceNr > 0 Then
                        ZeitzonenNr = DeviceRechteArray4(zii, 1)
                        If SingleIDcnt >= SingleIDMax Then
                            SingleIDFailedcnt = SingleIDFailedcnt + 1
                            SingleIDFailedArray(SingleIDFailedcnt, 0) = DeviceNr
                            SingleIDFailedArray(SingleIDFailedcnt, 1) = ZeitzonenNr
                        Else
                            SingleIDcnt = SingleIDcnt + 1
                            SingleIDArray(SingleIDcnt, 0) = DeviceNr
                            SingleIDArray(SingleIDcnt, 1) = ZeitzonenNr
                        End If
                        If zii > 0 Then
                            zj = DeviceRechteArray4(zii, 2)
                            DeviceZuoNrArray(zj, 1) = "0"
                        End If
                    End If
                Next
            End If
skipLoop:
        Next
        ' gIDs and sIDs are set only here, on the normal exit; the return value is the number of
        ' failures.
        gIDs = GroupIDcnt
        sIDs = SingleIDcnt
        Return SingleIDFailedcnt

    End Function

    ''' <summary>
    ''' Gives area device ZuoDeviceNr a free group ID and stores it in its DX_S4, committed at once.
    ''' The number above the current maximum among type FF devices is tried first; when that exceeds
    ''' the configured maximum, the IDs in use are collected and the lowest free one is taken.
    ''' Returns 0 when the configuration has no group IDs, when every ID is taken, or on a database
    ''' error, which also sets DbError.
    ''' </summary>
    Private Function PRO_AssignGroupID(ByVal ZuoDeviceNr As Integer, ByRef DbError As Boolean, ByRef DebugMsg As String) As Integer
        Dim RecordCnt, RecordCnt2, MaxIDs As Integer
        Dim NoMoreData As Boolean
        Dim DeviceNrArray(,) As String
        Dim found() As Boolean
        Dim w_table, w_field, w_where, w_fields, w_order As String
        Dim GroupID, xi, xvalue, MinGroupID As Integer
        Dim DeviceNr As Integer
        Dim VelsDesc As String
        Dim DebugMsg2 As String

        ' Only configurations 0, 1 and 2 have group IDs; any other value returns 0 without
        ' touching the database.
        Select Case PRO_TRSCONFIG
            Case 0, 1, 2
            Case Else
                Return 0
        End Select

        w_table = "domtronic.Devices"
        ' Highest DX_S4 among type FF devices that already have a value.
        w_field = "max(DX_S4)"
        w_where = Addhk("FF")
        w_where = Using1s("where DeviceTyp in (#) and not (DX_S4 is null)", w_where)
        GroupID = OdbcConELS.ODBC_Get_Result(w_table,
                                            w_field,
                                            w_where,
                                            DbError,
                                            DebugMsg)
        If DbError = True Then
            Return 0
        End If

        MaxIDs = Get_MaxGroupIDs()
        If MaxIDs = 0 Then
            Return 0
        End If

        ' Example: a current maximum of 12 under configuration 1, which allows 160 IDs, gives 13,
        ' which is used without the scan.
        GroupID = GroupID + 1

        ' Example: config 2 allows 80 IDs. With ID 80 in use GroupID becomes 81, and the scan looks
        ' for a gap from 1 upward.
        If GroupID > MaxIDs Then
            ' found(1..MaxIDs) marks the IDs in use; it is indexed by ID value.
            ReDim found(MaxIDs)

            w_table = "domtronic.Devices"
            w_where = Addhk("FF")
            w_where = Using1s("where DeviceTyp in (#) and not (DX_S4 is null)", w_where)
            RecordCnt = OdbcConELS.ODBC_Get_Count(w_table,
                                                  w_where,
                                                  0,
                                                  DbError,
                                                  DebugMsg)
            If DbError = True Then
                Return 0
            End If

            If RecordCnt > 0 Then
                w_fields = "DeviceNr,DX_S4"
                w_order = ""

                ReDim DeviceNrArray(RecordCnt, 2)
                If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                                    w_fields,
                                                    w_where,
                                                    w_order,
                                                    2,
                                                    RecordCnt,
                                                    DeviceNrArray,
                                                    0,
                                                    RecordCnt2,
                                                    NoMoreData,
                                                    DebugMsg,
                                                    0,
                                                    0) = False Then
                    DbError = True
                    Return 0
                End If

                For xi = 1 To RecordCnt2
                    DeviceNr = valI(DeviceNrArray(xi, 1))
                    GroupID = valI(DeviceNrArray(xi, 2))
                    w_where = Using2s("where HandheldNr=# and DeviceTyp in (#)", DeviceNr, "'21','22','26','28','36','3F','41','47','48','49','4B','4D','4F'")
                    xvalue = OdbcConELS.ODBC_Get_Count("domtronic.VDevice_Zuordnung",
                                                       w_where,
                                                       0,
                                                       DbError,
                                                       DebugMsg)
                    If DbError = True Then Return 0
                    ' An area with no devices of the listed types gives up its ID at once,
                    ' committed, and does not count as used. MinGroupID = 0 lets GroupID 0 pass the range
                    ' check; found(0) is never read.
                    If xvalue = 0 Then
                        If ELS_UpdateX_DeviceFeldX(DeviceNr, "DX_S4", "NULL", True, DebugMsg) = False Then
                            DbError = True
                            Return 0
                        End If
                        GroupID = 0
                        MinGroupID = 0
                    Else
                        MinGroupID = 1
                    End If
                    If GroupID < MinGroupID Or GroupID > MaxIDs Then GoTo skip1
                    found(GroupID) = True
skip1:
                Next
            End If
            ' Takes the lowest unused ID; the GoTo leaves the If block so that the write at
            ' exitloop serves both paths.
            For xi = 1 To MaxIDs
                If found(xi) = False Then
                    GroupID = xi
                    GoTo exitloop
                End If
            Next
            'MaxID erreicht!
            VelsDesc = Get_ELS_DeviceDesc(ZuoDeviceNr, DbError, DebugMsg)
            If DbError = True Then Return 0
            DebugMsg2 = Using1i("The maximum number (#) of available AREA-IDs has been reached.", MaxIDs) & vbCrLf
            DebugMsg2 = DebugMsg2 & Using1s("Unable to assign an AREA-ID to area: '#'", VelsDesc)
            DebugMsg = AddByCrLf(DebugMsg, DebugMsg2)
            Return 0
        End If

exitloop:
        ' GroupID is an Integer passed to a String parameter, so it is written quoted.
        If ELS_UpdateX_DeviceFeldX(ZuoDeviceNr, "DX_S4", GroupID, True, DebugMsg) = False Then
            DbError = True
            Return 0
        End If
        Return GroupID
    End Function
    ''' <summary>
    ''' Calls PRO_AssignGroupID for each type FF device that has no DX_S4 value but has at least one
    ''' device of the listed types assigned. Only configurations with group IDs run it, and its
    ''' static state is kept per instance.
    ''' </summary>
    Private Sub PRO_CheckGroupIDs(ByRef DbError As Boolean, ByRef DebugMsg As String)
        Static lasttime As DateTime
        Static firsttime As Boolean
        Dim DeviceNrArray(,) As String
        Dim w_table, w_where, w_fields, w_order As String
        Dim DeviceNr, RecordCnt, RecordCnt2, xi, xvalue As Integer
        Dim NoMoreData As Boolean
        Dim tdatetime As DateTime

        Select Case PRO_TRSCONFIG
            Case 0, 1, 2
            Case Else
                Exit Sub
        End Select

        ' firsttime becomes True after the first call. Later calls return early when less than 3
        ' minutes have passed since the previous call, and lasttime is also updated on those early
        ' returns.
        tdatetime = DateTime.Now
        If firsttime = True Then
            If DateDiff(DateInterval.Minute, lasttime, tdatetime) < 3 Then
                lasttime = tdatetime
                Exit Sub
            End If
        Else
            firsttime = True
        End If
        lasttime = tdatetime

        ' Type FF devices without a DX_S4 value are the candidates.
        w_table = "domtronic.Devices"
        w_where = Addhk("FF")
        w_where = Using1s("where DeviceTyp in (#) and (DX_S4 is null)", w_where)
        RecordCnt = OdbcConELS.ODBC_Get_Count(w_table,
                                              w_where,
                                              0,
                                              DbError,
                                              DebugMsg)
        If DbError Then Exit Sub
        If RecordCnt = 0 Then Exit Sub

        w_fields = "DeviceNr"
        w_order = ""

        ReDim DeviceNrArray(RecordCnt, 1)
        If OdbcConELS.ODBC_ReadXRowsXFields(w_table,
                                            w_fields,
                                            w_where,
                                            w_order,
                                            1,
                                            RecordCnt,
                                            DeviceNrArray,
                                            0,
                                            RecordCnt2,
                                            NoMoreData,
                                            DebugMsg,
                                            0,
                                            0) = False Then
            DbError = True
            Exit Sub
        End If

        For xi = 1 To RecordCnt2
            DeviceNr = valI(DeviceNrArray(xi, 1))
            w_where = Using2s("where HandheldNr=# and DeviceTyp in (#)", DeviceNr, "'21','22','26','28','36','3F','41','47','48','49','4B','4D','4F'")
            xvalue = OdbcConELS.ODBC_Get_Count("domtronic.VDevice_Zuordnung",
                                               w_where,
                                               0,
                                               DbError,
                                               DebugMsg)
            ' Areas with no assigned devices of the listed types stay without an ID.
            If xvalue <= 0 Then GoTo weiter

            ' Stops at the first assignment failure; assignments made before it are already
            ' committed.
            PRO_AssignGroupID(DeviceNr, DbError, DebugMsg)
            If DbError Then Exit Sub

weiter:
        Next
        Exit Sub
    End Sub
    ''' <summary>
    ''' Builds the programming data for one person. xrecord(0) is the valid-to held in ITT and
    ''' xrecord(1..12) the Stamms columns StammNr to Gueltig_bis in the order Check_NextStammNr
    ''' reads them. With BuildFullDataString False the result is the 32-character hex header; with
    ''' True it is thirteen encrypted 16-byte blocks as 416 hex characters. Blocked or expired
    ''' persons get all-'0' strings of those lengths, and errors give an empty string. GueltigBisDB
    ''' receives the valid-to actually encoded, ProgIncomplete the number of rights not placed.
    ''' </summary>
    Public Function Build_TrsProgData(ByVal xrecord() As String, ByVal BuildFullDataString As Boolean, ByRef DebugMsg As String, ByRef DbError As Boolean, ByRef NichtGueltig As Boolean, ByRef GueltigBisDB As String, ByRef ProgIncomplete As Integer) As String
        Dim Trs As DOMTransponder
        Dim Datum_von_SQL, Datum_bis_SQL, Datum_bis_ITT As String
        Dim Datum_von_DInt, Datum_bis_DInt As Double
        Dim StammNrIDMatchArray As Integer(,)
        Dim StammNrIDMatchArrayS As Integer(,)
        Dim StammNrIDMatchArrayF As Integer(,)
        Dim SortMatchArray As Integer()
        Dim GroupIDBytes As Byte(,)
        Dim SingleIDBytes As Byte(,,)
        Dim PosDone(15) As String
        Dim IntDataValue(19) As Byte
        Dim DataBlock(15) As Byte
        Dim TrsSNr4(3) As Byte
        Dim xTrsSNr, xKartenNr, xName, xVorname As String
        Dim Msg, SetErrorMsg, VazStr, IDStr, TransponderName As String
        Dim Datum_bis_dDate, dDate, aDate As Date
        Dim FixDate, rc, SFunc As Byte
        Dim Gesperrt As Boolean
        Dim StammNr, TZ As Integer
        Dim xlong, xhours, xhour, xmin, xminutes As Integer
        Dim GroupID, GroupIDMax, SingleIDMax As Integer
        Dim ID_Cnt, ID_CntS, ID_CntF, MaxID_Cnt, BlockNr As Integer
        Dim j, xpos, GruppenPos, GruppenPos2 As Integer
        Dim IntellKey1 As Integer = -1

        ' 255 marks the configuration as not loaded, so Get_ELS_Config must have run first.
        If PRO_TRSCONFIG = 255 Then
            Msg = "Get_ELS_Config() not done.!"
            DebugMsg = AddByCrLfTS(DebugMsg, Msg)
            Return ""
        End If

        Datum_bis_ITT = xrecord(0)
        StammNr = valI(xrecord(1))
        ' The StammTyp column is read as a hex byte and selects the SetValidTo entry used below.
        FixDate = valHexStrB(xrecord(2))
        xTrsSNr = xrecord(3)
        xKartenNr = xrecord(4)
        xName = xrecord(5)
        xVorname = xrecord(6)
        ' Any gesperrt value other than the text 0 counts as blocked.
        Gesperrt = (xrecord(10) <> "0")
        NichtGueltig = False
        ' Only the first 19 characters of the start and end texts are used, so anything after the
        ' seconds is dropped.
        Datum_von_SQL = Microsoft.VisualBasic.Left(xrecord(11), 19)
        Datum_bis_SQL = Microsoft.VisualBasic.Left(xrecord(12), 19)
        ProgIncomplete = 0

        ' Blocked persons skip all further work and get the zero placeholder, with NichtGueltig
        ' left False.
        If Gesperrt Then
            'Transponder gesperrt
            If BuildFullDataString Then
                GoTo Build_StringTest
            Else
                GoTo Build_HeaderTest
            End If
        End If

        ' A start in the future only sets NichtGueltig and the data is still built; an end in the
        ' past sets it and returns the placeholder.
        dDate = DateTime.Now
        If CDate(Datum_von_SQL) > dDate Then NichtGueltig = True
        Datum_bis_dDate = CDate(Datum_bis_SQL)
        If Datum_bis_dDate < dDate Then
            NichtGueltig = True
            If BuildFullDataString Then
                GoTo Build_StringTest
            Else
                GoTo Build_HeaderTest
            End If
        End If

        ' Valid-to dates in 2064 or later are clamped to the fixed value below before encoding.
        If Datum_bis_dDate.Year >= 2064 Then
            Datum_bis_SQL = "2063-12-31 23:50:59"
            Datum_bis_dDate = CDate(Datum_bis_SQL)
        End If

        ' SetValidTo(FixDate) is read as hex pairs: characters 1–2 select the mode, the following
        ' characters carry its parameter, and characters 7–8 a flag byte. Types above 4 use entry 0.
        If FixDate > 4 Then FixDate = 0
        rc = valHexStrB(Mid(SetValidTo(FixDate), 1, 2))
        ' Mode 3 uses the person's own end. Mode 2 adds days from four hex digits, at most 365;
        ' mode 1 adds hours from two, at most 240. Any other mode means today at hh:mm from two
        ' hex pairs capped at 23 and 50, moved to tomorrow when that time has passed. Example:
        ' pairs 0E and 1E give 14:30; at 16:00 the end becomes tomorrow 14:30.
        Select Case rc
            Case 3
                aDate = Datum_bis_dDate
            Case 2
                'Datum-bis: max. 365 Tage ab heute
                xlong = MinI(365, valHexStrI(Mid(SetValidTo(FixDate), 3, 4)))
                aDate = DateAdd(DateInterval.Day, xlong, dDate)
            Case 1
                'Datum-bis: max. 240 Stunden ab jetzt
                xhours = MinI(240, valHexStrI(Mid(SetValidTo(FixDate), 3, 2)))
                aDate = DateAdd(DateInterval.Minute, xhours * 60, dDate)
            Case Else
                'Datum-bis: heute zur Uhrzeit (max. 23:50), sonst morgen
                xhour = MinI(23, valHexStrI(Mid(SetValidTo(FixDate), 3, 2)))
                xmin = MinI(50, valHexStrI(Mid(SetValidTo(FixDate), 5, 2)))
                xminutes = xhour * 60 + xmin
                aDate = DateAdd(DateInterval.Minute, xminutes, Today)
                If aDate < dDate Then
                    aDate = DateAdd(DateInterval.Day, 1, aDate)
                End If
        End Select
        ' A computed end after the person's valid-to is cut back to it. Otherwise, when bit 0 of
        ' the flag byte is clear, an ITT valid-to of at least 19 characters that lies later
        ' replaces the computed end. Example: computed tomorrow 14:30 and an ITT value a week
        ' ahead give the ITT value.
        If aDate > Datum_bis_dDate Then
            aDate = Datum_bis_dDate
        Else
            rc = valHexStrB(Mid(SetValidTo(FixDate), 7, 2))
            If (rc And 1) <> 1 Then
                If Len(Datum_bis_ITT) >= 19 Then
                    Datum_bis_dDate = CDate(Datum_bis_ITT)
                    If aDate < Datum_bis_dDate Then
                        aDate = Datum_bis_dDate
                    End If
                End If
            End If
        End If

        Datum_bis_SQL = DateToDateTimeDB(aDate)

        ' The start and end texts are converted to the numeric form that PRO_Insert_Gueltig takes.
        Datum_von_DInt = ShortDateTimeDbToDouble(Datum_von_SQL)
        Datum_bis_DInt = ShortDateTimeDbToDouble(Datum_bis_SQL)

        ' Each DOMTransponder setter returns 1 on success; any other result jumps to
        ' ErrorDomTransponder with the call's name in SetErrorMsg.
        Trs = New DOMTransponder

        SetErrorMsg = ""
        If Trs.SetHeaderVersion(0) <> 1 Then
            SetErrorMsg = "SetHeaderVersion(0)"
            GoTo ErrorDomTransponder
        End If
        If Trs.SetIntelliConfig(PRO_TRSCONFIG) <> 1 Then
            SetErrorMsg = Using1i("SetIntelliConfig(#)", PRO_TRSCONFIG)
            GoTo ErrorDomTransponder
        End If
        If Trs.SetTZLimiter(0) <> 1 Then
            SetErrorMsg = "SetTZLimiter(0)"
            GoTo ErrorDomTransponder
        End If

        ' The first eight characters of the transponder serial become four bytes by hex pairs,
        ' e.g. 0A1B2C3D gives 0x0A, 0x1B, 0x2C, 0x3D; these bytes are also passed to every block
        ' builder below.
        TrsSNr4(0) = valHexStrB(Mid(xTrsSNr, 1, 2))
        TrsSNr4(1) = valHexStrB(Mid(xTrsSNr, 3, 2))
        TrsSNr4(2) = valHexStrB(Mid(xTrsSNr, 5, 2))
        TrsSNr4(3) = valHexStrB(Mid(xTrsSNr, 7, 2))
        Trs.SetTransponder(TrsSNr4)

        If Trs.SetAuthMode(1) <> 1 Then
            SetErrorMsg = "SetAuthMode(1)"
            GoTo ErrorDomTransponder
        End If
        VazStr = "00"
        SFunc = valHexStrB(VazStr)
        If Trs.SetSFunction(SFunc) <> 1 Then
            SetErrorMsg = Using1s("SetSFunction(0x#)", VazStr)
            GoTo ErrorDomTransponder
        End If

        ' PRO_Insert_Gueltig fills five bytes for the start (True) and for the end (False), which
        ' go to SetValidFrom and SetValidTo.
        Dim validbytes(4) As Byte
        domcom.PRO_Insert_Gueltig(Datum_von_DInt, True, 0, validbytes)
        If Trs.SetValidFrom(validbytes(0), validbytes(1), validbytes(2), validbytes(3), validbytes(4)) <> 1 Then
            SetErrorMsg = Using1s("SetValidFrom(#)", Datum_von_DInt)
            GoTo ErrorDomTransponder
        End If
        domcom.PRO_Insert_Gueltig(Datum_bis_DInt, False, 0, validbytes)
        If Trs.SetValidTo(validbytes(0), validbytes(1), validbytes(2), validbytes(3), validbytes(4)) <> 1 Then
            SetErrorMsg = Using1s("SetValidTo(#)", Datum_bis_DInt)
            GoTo ErrorDomTransponder
        End If
        'Datum_bis tatsächlich gesetzt!
        Mid(Datum_bis_SQL, 12, 2) = str0(validbytes(3), 2)
        Mid(Datum_bis_SQL, 15, 2) = str0(validbytes(4), 2)
        'DB Validbis-Date updaten!
        GueltigBisDB = Datum_bis_SQL

        ' ANLAGEN_NR is written as six decimal digits and each pair is read as a hex byte, so
        ' 123456 becomes 0x12, 0x34, 0x56.
        VazStr = str0(ANLAGEN_NR, 6)
        Dim ObjID(2) As Byte
        ObjID(0) = valHexStrB(Mid(VazStr, 1, 2))
        ObjID(1) = valHexStrB(Mid(VazStr, 3, 2))
        ObjID(2) = valHexStrB(Mid(VazStr, 5, 2))
        If Trs.SetObjectID(ObjID) <> 1 Then
            SetErrorMsg = Using1s("SetObjectID(0x#)", VazStr)
            GoTo ErrorDomTransponder
        End If

        Dim IndexID(1) As Byte
        ' IntellKey1 is -1, so MaxI makes it 0 and the indexed ID is two zero bytes.
        VazStr = hex0(MaxI(0, IntellKey1), 4)
        IndexID(0) = valHexStrB(Mid(VazStr, 1, 2))
        IndexID(1) = valHexStrB(Mid(VazStr, 3, 2))
        If Trs.SetIndexedID(IndexID) <> 1 Then
            SetErrorMsg = Using1s("SetIndexedID(0x#)", VazStr)
            GoTo ErrorDomTransponder
        End If

        ' The header block is encrypted in place and then hex-encoded to 32 characters.
        If Trs.CreateDomHeaderFromTransponder(DataBlock) <> 1 Then
            SetErrorMsg = "CreateDomHeaderFromTransponder()"
            GoTo ErrorDomTransponder
        End If
        AES.Encrypt4(DataBlock, AES.ProKey(False), 10)
        VazStr = ""
        For j = 0 To 15
            VazStr = VazStr & hex0(DataBlock(j), 2)
        Next
        ' Header-only callers get these 32 characters, and nothing else is built.
        If Not BuildFullDataString Then
            Build_TrsProgData = VazStr
            Exit Function
        End If
        PosDone(0) = ""
        PosDone(1) = VazStr
        PosDone(2) = ""

        ' Missing area IDs are assigned first so that PRO_GetDeviceRechte can use them; a database
        ' error ends the method with an empty string.
        PRO_CheckGroupIDs(DbError, DebugMsg)
        If DbError Then
            Build_TrsProgData = ""
            Exit Function
        End If

        GroupIDMax = Get_MaxGroupIDs()
        SingleIDMax = Get_MaxSingleIDs()
        '0 GroupID, 1 DeviceNr, 2 TZ
        ReDim StammNrIDMatchArray(GroupIDMax, 2)
        '0 DeviceNr, 1 TZ
        ReDim StammNrIDMatchArrayS(SingleIDMax, 1)
        ' The group and single result arrays are sized to the limits and filled from row 1; the
        ' failed array is resized by PRO_GetDeviceRechte itself.
        ReDim StammNrIDMatchArrayF(0, 0)

        ID_CntF = PRO_GetDeviceRechte(StammNr, GroupIDMax, SingleIDMax, StammNrIDMatchArray, StammNrIDMatchArrayS, StammNrIDMatchArrayF, ID_Cnt, ID_CntS, DbError, DebugMsg)
        If DbError Then
            Build_TrsProgData = ""
            Exit Function
        End If

        ' Blocks are numbered from 3 upward, first the group blocks and then the single blocks.
        BlockNr = 3
        If GroupIDMax <> 0 Then
            ' One block per 20 group IDs; GroupIDBytes holds one zone byte per slot, left at 0 for
            ' IDs the person does not use.
            MaxID_Cnt = GroupIDMax \ 20
            ReDim GroupIDBytes(MaxID_Cnt, 19)

            If ID_Cnt > 0 Then
                ReDim SortMatchArray(ID_Cnt)
                ' SortMatchArray receives the row order SortIntegerArray produces, and the loop
                ' visits the rows in that order.
                SortIntegerArray(0, ID_Cnt, StammNrIDMatchArray, SortMatchArray, False)
                If DO_DEBUGMODE Then
                    Msg = StringS("-", 20) & vbCrLf & "AREA-ID - TZ" & vbCrLf & StringS("-", 20) & vbCrLf
                Else
                    Msg = ""
                End If
                For j = 1 To ID_Cnt
                    xpos = SortMatchArray(j)
                    ' Group IDs are 1-based and slots 0-based: ID 1 goes to block 1 slot 0, ID 21
                    ' to block 2 slot 0, ID 45 to block 3 slot 4.
                    GroupID = StammNrIDMatchArray(xpos, 0) - 1 'Versatz!
                    TZ = StammNrIDMatchArray(xpos, 2)
                    If DO_DEBUGMODE Then
                        VazStr = Get_ELS_DeviceDesc(StammNrIDMatchArray(xpos, 1), DbError, DebugMsg)
                        If DbError Then
                            Build_TrsProgData = ""
                            Exit Function
                        End If
                        Msg = Msg & CStr(GroupID + 1) & " - " & Format2(CStr(TZ), VazStr) & vbCrLf
                    End If
                    GruppenPos = GroupID \ 20 + 1
                    GruppenPos2 = GroupID Mod 20
                    GroupIDBytes(GruppenPos, GruppenPos2) = TZ
                Next
                If DO_DEBUGMODE Then
                    Msg = Msg & StringS("-", 20)
                    DebugMsg = AddByCrLf(DebugMsg, Msg)
                End If
            End If
            ' Every group block is written whether it holds entries or not, so the number of
            ' blocks depends only on the configuration.
            For GruppenPos = 1 To MaxID_Cnt
                For GruppenPos2 = 0 To 19
                    IntDataValue(GruppenPos2) = GroupIDBytes(GruppenPos, GruppenPos2)
                Next
                Array.Clear(DataBlock, 0, 16)
                If Trs.CreateGroupIDsBlock(IntDataValue, DataBlock, BlockNr, TrsSNr4) <> 1 Then
                    SetErrorMsg = Using1i("CreateGroupIDsBlock(#)", BlockNr)
                    GoTo ErrorDomTransponder
                End If
                AES.Encrypt4(DataBlock, AES.ProKey(False), 10)
                VazStr = ""
                For GruppenPos2 = 0 To 15
                    VazStr = VazStr & hex0(DataBlock(GruppenPos2), 2)
                Next
                PosDone(BlockNr) = VazStr
                BlockNr = BlockNr + 1
            Next
        End If

        If SingleIDMax <> 0 Then
            'maxSingleID ist immer vielfaches von 5!
            MaxID_Cnt = SingleIDMax \ 5
            ReDim SingleIDBytes(MaxID_Cnt, 4, 3)

            ' Single slots are pre-filled, the first half with one fixed pattern and the rest with
            ' another, so slots without a right still hold defined bytes.
            For j = 1 To SingleIDMax
                xpos = j - 1
                GruppenPos = xpos \ 5 + 1
                GruppenPos2 = xpos Mod 5
                If j <= SingleIDMax \ 2 Then
                    SingleIDBytes(GruppenPos, GruppenPos2, 0) = 30
                    SingleIDBytes(GruppenPos, GruppenPos2, 1) = 0
                    SingleIDBytes(GruppenPos, GruppenPos2, 2) = 0
                    SingleIDBytes(GruppenPos, GruppenPos2, 3) = 0
                Else
                    SingleIDBytes(GruppenPos, GruppenPos2, 0) = 31
                    SingleIDBytes(GruppenPos, GruppenPos2, 1) = 7
                    SingleIDBytes(GruppenPos, GruppenPos2, 2) = 255
                    SingleIDBytes(GruppenPos, GruppenPos2, 3) = 255
                End If
            Next
            If ID_CntS > 0 Then
                ReDim SortMatchArray(ID_CntS)
                SortIntegerArray(0, ID_CntS, StammNrIDMatchArrayS, SortMatchArray, False)
                ' Assigned single IDs are placed as a run centred on the middle slot. Example: 45
                ' slots and 6 IDs start at 22 - 3 = 19, which is block 4 slot 4, and fill slots
                ' 19..24.
                j = SingleIDMax \ 2
                GruppenPos = ID_CntS \ 2
                xpos = MaxI(0, j - GruppenPos)
                GruppenPos = xpos \ 5 + 1
                GruppenPos2 = xpos Mod 5
                If DO_DEBUGMODE Then
                    Msg = StringS("-", 20) & vbCrLf & "SINGLE-ID - TZ" & vbCrLf & StringS("-", 20) & vbCrLf
                Else
                    Msg = ""
                End If
                For j = 1 To ID_CntS
                    xpos = SortMatchArray(j)
                    ' DeviceNr is written as six decimal digits and read in pairs as hex bytes,
                    ' e.g. 1234 gives 0x00, 0x12, 0x34.
                    IDStr = str0(StammNrIDMatchArrayS(xpos, 0), 6)
                    TZ = StammNrIDMatchArrayS(xpos, 1)
                    If DO_DEBUGMODE Then
                        VazStr = Get_ELS_DeviceDesc(StammNrIDMatchArrayS(xpos, 0), DbError, DebugMsg)
                        If DbError Then
                            Build_TrsProgData = ""
                            Exit Function
                        End If
                        Msg = Msg & "0x" & IDStr & " - " & Format2(CStr(TZ), VazStr) & vbCrLf
                    End If
                    ' Entries overwrite the pre-fill in sorted order; after slot 4 the position
                    ' moves to slot 0 of the next block.
                    SingleIDBytes(GruppenPos, GruppenPos2, 0) = TZ
                    SingleIDBytes(GruppenPos, GruppenPos2, 1) = valHexStrB(Mid(IDStr, 1, 2))
                    SingleIDBytes(GruppenPos, GruppenPos2, 2) = valHexStrB(Mid(IDStr, 3, 2))
                    SingleIDBytes(GruppenPos, GruppenPos2, 3) = valHexStrB(Mid(IDStr, 5, 2))
                    GruppenPos2 = GruppenPos2 + 1
                    If GruppenPos2 > 4 Then
                        GruppenPos = GruppenPos + 1
                        GruppenPos2 = 0
                    End If
                Next
                If DO_DEBUGMODE Then
                    Msg = Msg & vbCrLf & StringS("-", 20)
                    DebugMsg = AddByCrLf(DebugMsg, Msg)
                End If
            End If
            ' Each single block takes five SINGLE_ID entries; ID is resized to three bytes before
            ' it is filled.
            For GruppenPos = 1 To MaxID_Cnt
                Dim MatchArray2(4) As SINGLE_ID
                For GruppenPos2 = 0 To 4
                    ReDim MatchArray2(GruppenPos2).ID(2)
                    MatchArray2(GruppenPos2).TZ = SingleIDBytes(GruppenPos, GruppenPos2, 0)
                    MatchArray2(GruppenPos2).ID(0) = SingleIDBytes(GruppenPos, GruppenPos2, 1)
                    MatchArray2(GruppenPos2).ID(1) = SingleIDBytes(GruppenPos, GruppenPos2, 2)
                    MatchArray2(GruppenPos2).ID(2) = SingleIDBytes(GruppenPos, GruppenPos2, 3)
                Next
                Array.Clear(DataBlock, 0, 16)
                ' CreateSingleIDsBlock also receives the block number and the serial bytes, like
                ' the group blocks.
                If Trs.CreateSingleIDsBlock(MatchArray2, DataBlock, BlockNr, TrsSNr4) <> 1 Then
                    SetErrorMsg = Using1i("CreateSingleIDsBlock(#)", BlockNr)
                    GoTo ErrorDomTransponder
                End If
                AES.Encrypt4(DataBlock, AES.ProKey(False), 10)
                VazStr = ""
                For GruppenPos2 = 0 To 15
                    VazStr = VazStr & hex0(DataBlock(GruppenPos2), 2)
                Next
                PosDone(BlockNr) = VazStr
                BlockNr = BlockNr + 1
            Next
        End If

        'If ID-Assignment error...
        If ID_CntF > 0 Then
            ' The upper bound of the failed array equals the number of rights read, so j is the
            ' number of rights that were placed.
            j = UBound(StammNrIDMatchArrayF)
            j = j - ID_CntF
            If DO_DEBUGMODE Then
                If j = 1 Then
                    Msg = "1 authorisation found."
                Else
                    Msg = Using1i("# authorisations found.", j)
                End If
                Msg = Msg & vbCrLf & StringS("_", 40) & vbCrLf & vbCrLf
            Else
                Msg = ""
            End If
            ' A single failure is described by device and zone; with several, up to ten are listed
            ' and the list is then cut short.
            If ID_CntF = 1 Then
                VazStr = Get_ELS_DeviceDesc(StammNrIDMatchArrayF(1, 0), DbError, DebugMsg)
                If DbError Then
                    Build_TrsProgData = ""
                    Exit Function
                End If
                TZ = StammNrIDMatchArrayF(1, 1)
                If DO_DEBUGMODE Then
                    Msg = Msg & "1 authorisation failed to assign." & vbCrLf
                    Msg = Format2(Msg, Using1s("Device: #", Addhk(VazStr) & " - " & Using1i("Timezone: #", TZ)))
                End If
            Else
                If DO_DEBUGMODE Then
                    Msg = Msg & Using1i("# authorisations failed to assign.", ID_CntF) & vbCrLf & "("
                End If
                For j = 1 To ID_CntF
                    If j > 10 Then
                        '... für mehr als 10!
                        Msg = Msg & ", .........."
                        Exit For
                    End If
                    If DO_DEBUGMODE Then
                        VazStr = Get_ELS_DeviceDesc(StammNrIDMatchArrayF(j, 0), DbError, DebugMsg)
                        If DbError Then
                            Build_TrsProgData = ""
                            Exit Function
                        End If
                        TZ = StammNrIDMatchArrayF(j, 1)
                        If j > 1 Then Msg = Msg & "," & vbCrLf
                        Msg = Msg & Using1s("Device: #", Addhk(VazStr) & " - " & Using1i("Timezone: #", TZ))
                    End If
                Next
                If DO_DEBUGMODE Then
                    Msg = Msg & ")"
                End If
            End If
            If DO_DEBUGMODE Then
                DebugMsg = AddByCrLf(DebugMsg, Msg)
            End If
            ' ProgIncomplete tells the caller how many rights are missing from the data;
            ' Check_NextStammNr stores it in TrsProgData.
            ProgIncomplete = ID_CntF
        ElseIf DO_DEBUGMODE Then
            ' Success message in debug mode: j is the number of rights read, or 0 when the person
            ' has none, because the failed array then keeps its initial size.
            TransponderName = NameVorname(xName, xVorname)
            TransponderName = KartenName(StammNr, xKartenNr, TransponderName)
            Msg = Using1s("Transponder: '#' successfully verified.", TransponderName)
            Msg = Msg & vbCrLf
            j = UBound(StammNrIDMatchArrayF)
            If j = 1 Then
                Msg = Format2(Msg, "INFO: 1 (intelligent) authorisation is assigned.")
            Else
                Msg = Format2(Msg, Using1i("INFO: # (intelligent) authorisations are assigned.", j))
            End If
            Msg = Msg & vbCrLf & vbCrLf
            Msg = Msg & Using1s("Programming is valid until #", DateTimeDbToGr(Datum_bis_SQL))
            Msg = Msg & vbCrLf & StringS("-", 20)
            DebugMsg = AddByCrLf(DebugMsg, Msg)
        End If

        ' The full result is blocks 3 to 15 concatenated.
        VazStr = PosDone(3)
        For j = 4 To 15
            VazStr = VazStr & PosDone(j)
        Next

        ' Thirteen blocks of 16 bytes at two hex characters each give 416; a different length
        ' means the blocks do not add up to thirteen, and nothing is returned.
        If Len(VazStr) <> 13 * 16 * 2 Then
            MsgBox1("Internal error in Build_TrsProgData().!", vbCritical, "")
            Build_TrsProgData = ""
            Exit Function
        End If

        Build_TrsProgData = VazStr
        GoTo EndOfCase

' Placeholders: 32 zeros stand for an empty header, 416 for empty full data.
Build_HeaderTest:
        Build_TrsProgData = StringS("0", 32)
        GoTo EndOfCase

Build_StringTest:
        Build_TrsProgData = StringS("0", 13 * 16 * 2)
        GoTo EndOfCase

' A failed DOMTransponder call is reported in a message box and yields an empty string; DbError is
' not set on this path.
ErrorDomTransponder:
        Msg = "Error: GenTrsData.DOMTransponder." & SetErrorMsg
        MsgBox1(Msg, vbExclamation, "")
        Build_TrsProgData = ""
        GoTo EndOfCase

EndOfCase:
    End Function
    ''' <summary>
    ''' Copies the transponder times held in ITT back to ELS Stamms for each ITT_Stamms row flagged
    ''' UpdateT1T2 = 1, then clears all flags. A person missing in ELS sets StammNrDeleteDone and
    ''' one whose ELS ST_T1 is later sets StammNrUpdateDone; both are skipped.
    ''' </summary>
    Private Function Update_TrsProgDates(ByRef DebugMsg As String) As Boolean
        Dim RecordCnt, RecordCnt2 As Integer
        Dim myValues(,), myValues2(,), w_table, w_fields, w_where As String
        Dim w_order As String
        Dim DbError, NoMoreData As Boolean
        Dim updString As String
        Dim DoubleVon, DoubleBis, DoubleVon2, DoubleBis2 As Double
        Dim zi As Integer

        w_table = "domtronic.ITT_Stamms"
        w_fields = "StammNr,TransponderSNr,Name,Vorname,ITT_ST_T1,ITT_ST_T2"
        w_where = "where UpdateT1T2=1"
        w_order = ""
        RecordCnt = OdbcConITT.ODBC_Get_Count(w_table,
                                              w_where,
                                              0,
                                              DbError,
                                              DebugMsg)
        If DbError = True Then
            Return False
        End If

        If RecordCnt = 0 Then
            Return True
        End If

        Dim xrow, xcolumn As Integer
        xrow = RecordCnt
        xcolumn = 6

        ReDim myValues(xrow, xcolumn)
        ' Reads every flagged row in one go, sized by the count; RecordCnt then holds the number
        ' actually read.
        If OdbcConITT.ODBC_ReadXRowsXFields(w_table,
                                            w_fields,
                                            w_where,
                                            w_order,
                                            xcolumn,
                                            xrow,
                                            myValues,
                                            100,
                                            RecordCnt,
                                            NoMoreData,
                                            DebugMsg,
                                            0,
                                            0) = False Then
            Return False
        End If

        If RecordCnt = 0 Then
            Return True
        End If

        ' The ELS lookup reuses a one-row buffer for each person.
        w_fields = "ST_T1,ST_T2"
        xrow = 1
        xcolumn = 2

        Dim xstring, xstring2 As String
        Dim StammNr As Integer
        ReDim myValues2(xrow, xcolumn)
        For zi = 1 To RecordCnt
            StammNr = valI(myValues(zi, 1))
            xstring = myValues(zi, 5)
            xstring2 = myValues(zi, 6)
            DebugMsg = AddByCrLfTS(DebugMsg, "Comparing SID: " & CStr(StammNr) & " - " & myValues(zi, 2) & " - " & NameVorname(myValues(zi, 3), myValues(zi, 4)))

            w_where = WhereStammNr(StammNr)
            'RecordCnt2 ist immer 1 aber RecordCnt2=0 bei nicht gefunden!!!
            If OdbcConELS.ODBC_ReadXRowsXFields("domtronic.Stamms",
                                                w_fields,
                                                w_where,
                                                w_order,
                                                xcolumn,
                                                xrow,
                                                myValues2,
                                                100,
                                                RecordCnt2,
                                                NoMoreData,
                                                DebugMsg,
                                                0,
                                                0) = False Then
                Return False
            End If
            If RecordCnt2 = 0 Then
                StammNrDeleteDone = True
                Continue For
            End If

            ' Times are compared as numbers; an ELS start later than the ITT start means ELS is
            ' newer, and the row is left alone.
            DoubleVon = DateTimeDbToDouble(xstring)
            DoubleBis = DateTimeDbToDouble(xstring2)
            DoubleVon2 = DateTimeDbToDouble(myValues2(1, 1))
            DoubleBis2 = DateTimeDbToDouble(myValues2(1, 2))
            If DoubleVon2 > DoubleVon Then
                StammNrUpdateDone = True
                Continue For
            End If

            ' NoMoreData is reused as a write flag, set when the ITT start is later or the ends
            ' differ. Example: ITT start 10:00 against ELS 09:00 writes both values; equal starts
            ' and equal ends write nothing.
            NoMoreData = False
            If DoubleVon > DoubleVon2 Then NoMoreData = True
            If Not NoMoreData Then
                If DoubleBis2 <> DoubleBis Then NoMoreData = True
            End If
            If NoMoreData = True Then
                updString = "update domtronic.Stamms set ST_T1=" & OdbcConELS.Convert_DateTime(xstring)
                updString = updString & ",ST_T2=" & OdbcConELS.Convert_DateTime(xstring2)
                updString = updString & " where StammNr=" & StammNr
                If OdbcConELS.ODBC_ExecUpdateStatement("domtronic.Stamms",
                                                       updString,
                                                       100,
                                                       DbError,
                                                       True,
                                                       DebugMsg) = False Then
                    Return False
                End If
            End If

            ' Cancelling returns False before the flags are cleared, so the next run sees the same
            ' rows again.
            DoEvents()
            If CancelProgram = True Then
                Return False
            End If
        Next

        ' Clears every flag in one statement, including the rows skipped above.
        updString = "update domtronic.ITT_Stamms set UpdateT1T2=0 where UpdateT1T2=1"
        If OdbcConITT.ODBC_ExecUpdateStatement("domtronic.ITT_Stamms",
                                               updString,
                                               100,
                                               DbError,
                                               True,
                                               DebugMsg) = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Removes ITT_Stamms rows whose StammNr no longer exists in ELS Stamms and records each
    ''' removed transponder in DeletedStamms with the current time. The count logged at the end is
    ''' the number of rows checked, not the number deleted.
    ''' </summary>
    Private Function Check_ITT_Stamms(ByRef DebugMsg As String) As Boolean
        Dim RecordCnt As Integer
        Dim myValues(,) As String
        Dim w_table, w_fields, w_where, w_order As String
        Dim w_xstring As String
        Dim DbError, NoMoreData As Boolean
        Dim zi As Integer

        w_table = "domtronic.ITT_Stamms"
        w_fields = "StammNr,TransponderTyp,TransponderSNr,KartenNr,Name,Vorname"
        w_where = ""
        w_order = ""
        RecordCnt = OdbcConITT.ODBC_Get_Count(w_table,
                                              w_where,
                                              0,
                                              DbError,
                                              DebugMsg)
        If DbError = True Then
            Return False
        End If

        If RecordCnt = 0 Then
            Return True
        End If

        Dim xrow, xcolumn As Integer
        xrow = RecordCnt
        xcolumn = 6

        ReDim myValues(xrow, xcolumn)
        ' All ITT persons are read into memory first and then checked one by one against ELS.
        If OdbcConITT.ODBC_ReadXRowsXFields(w_table,
                                            w_fields,
                                            w_where,
                                            w_order,
                                            xcolumn,
                                            xrow,
                                            myValues,
                                            100,
                                            RecordCnt,
                                            NoMoreData,
                                            DebugMsg,
                                            0,
                                            0) = False Then
            Return False
        End If

        Dim m_stmnr As Integer
        For zi = 1 To RecordCnt
            m_stmnr = valI(myValues(zi, 1))

            w_fields = "StammNr"
            w_where = WhereStammNr(m_stmnr)
            w_xstring = OdbcConELS.ODBC_Get_Field("domtronic.Stamms",
                                                  w_fields,
                                                  w_where,
                                                  DbError,
                                                  DebugMsg,
                                                  False)
            If DbError Then
                Return False
            End If
            ' An empty result is taken to mean the person no longer exists in ELS.
            If w_xstring = "" Then
                w_xstring = "Deleting SID: " & CStr(m_stmnr) & " - " & myValues(zi, 3) & " - " & NameVorname(myValues(zi, 5), myValues(zi, 6))
                DebugMsg = AddByCrLfTS(DebugMsg, w_xstring)

                w_xstring = "delete from domtronic.ITT_Stamms " & w_where
                ' The ITT row is deleted before the DeletedStamms insert, and each statement is
                ' committed on its own.
                If OdbcConITT.ODBC_ExecDeleteStatement("domtronic.ITT_Stamms",
                                                       w_xstring,
                                                       0,
                                                       NoMoreData,
                                                       True,
                                                       DebugMsg) = False Then
                    Return False
                End If

                ' The DeletedStamms row is filled positionally with type, serial, card number,
                ' name, first name and time stamp; card number and first name go through
                ' EncloseOrNull, the others through Addhk.
                w_xstring = "insert into domtronic.DeletedStamms values ("
                w_xstring = w_xstring & Addhk(myValues(zi, 2)) & "," & Addhk(myValues(zi, 3)) & ","
                w_xstring = w_xstring & EncloseOrNull(myValues(zi, 4)) & "," & Addhk(myValues(zi, 5)) & ","
                w_xstring = w_xstring & EncloseOrNull(myValues(zi, 6)) & ",now(*))"

                If OdbcConITT.ODBC_ExecInsertStatement("domtronic.DeletedStamms",
                                                       w_xstring,
                                                       -193,
                                                       NoMoreData,
                                                       True,
                                                       DebugMsg) = False Then
                    Return False
                End If
            End If
            ' Cancelling ends the method with False; rows handled so far stay deleted.
            DoEvents()
            If CancelProgram = True Then
                Return False
            End If
        Next

        DebugMsg = AddByCrLfTS(DebugMsg, CStr(RecordCnt) & " transponders have been verified.")
        Return True
    End Function
    ''' <summary>
    ''' Opens whichever connection is closed, runs Get_ELS_Config and reports its success. On
    ''' success only the connections opened here are closed again; on failure both are closed if
    ''' open, including ones the caller had opened. ElsConOk becomes True once ELS is open and False
    ''' when ELS cannot be opened or Get_ELS_Config fails.
    ''' </summary>
    Public Function Check_ElsIttConfig(ByRef DebugMsg As String) As Boolean
        Dim ITTwasClosed As Boolean
        Dim ELSwasClosed As Boolean
        Dim StepOk As Boolean

        If itt4Connected = False Then
            StepOk = itt4_ConnectAsDOMITTDBA(DebugMsg)
            If StepOk = False Then GoTo ErrorTerminate
            ITTwasClosed = True
        End If

        If els4Connected = False Then
            StepOk = els4_ConnectAsDomtronic(DebugMsg)
            If StepOk = False Then
                ElsConOk = False
                GoTo ErrorTerminate
            End If
            ELSwasClosed = True
        End If

        ElsConOk = True

        DebugMsg = AddByCrLfTS(DebugMsg, "Started verify: ELS-ITT-Config...")
        StepOk = Get_ELS_Config(DebugMsg)
        If StepOk = False Then
            DebugMsg = AddByCrLfTS(DebugMsg, "Verify done with error.!")
            ElsConOk = False
            GoTo ErrorTerminate
        Else
            DebugMsg = AddByCrLfTS(DebugMsg, "Verify done.")
            If ITTwasClosed = True Then
                StepOk = itt4_DisconnectDOMITTDBA(DebugMsg)
                If StepOk = True Then
                    DebugMsg = AddByCrLfTS(DebugMsg, "ITT database connection closed.")
                End If
            End If

            If ELSwasClosed = True Then
                StepOk = els4_DisconnectDomtronic(DebugMsg)
                If StepOk = True Then
                    DebugMsg = AddByCrLfTS(DebugMsg, "ELS database connection closed.")
                End If
            End If
            Return True
        End If

ErrorTerminate:
        If itt4Connected = True Then
            itt4_DisconnectDOMITTDBA(DebugMsg)
        End If
        If els4Connected = True Then
            els4_DisconnectDomtronic(DebugMsg)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Processes the next part of the person synchronisation; StammNr selects the step and returns
    ''' what to pass next. Below 0 nothing happens. Mode 4 runs Check_ITT_Stamms and returns 3, mode
    ''' 3 runs Update_TrsProgDates and returns 2, mode 2 checks changed persons from the start, 0
    ''' reloads the configuration and checks all persons, and 1 looks up one transponder by tTyp2
    ''' and tSNr8. Other values continue after that StammNr, four persons per call, returning the
    ''' last handled or -1 at the end or on failure.
    ''' </summary>
    Public Function Check_NextStammNr(ByRef StammNr As Integer, ByRef DebugMsg As String, Optional ByVal tTyp2 As String = "", Optional ByVal tSNr8 As String = "") As Boolean
        ' The statics keep state across calls: xdate is the change cut-off, Datum_von_MSSQL the
        ' start time of the running pass, StammMaxStammNr the last StammNr seen in a full check.
        Static xdate As String = ""
        Static Datum_von_MSSQL As String = ""
        Static StammMaxStammNr As Integer
        Dim NoMoreData As Boolean
        Dim myValues(,) As String
        Dim myValues2(,) As String
        Dim myBuildValues(12) As String
        Dim w_where, w_order, w_fields, w_field As String
        Dim GueltigVon2, GueltigBis As String
        Dim GueltigBis2 As String
        Dim GueltigVon2Valid As Boolean
        Dim GueltigVon3Valid As Boolean
        Dim ProgString, InfoString As String
        Dim TransponderTyp, LastChanged, LastChangedELS As String
        Dim RecordCnt, RecordCnt2, RecordCnt3, TrsProgIncomplete As Integer
        Dim Ind1 As Integer
        Dim StepOk, DbError2, NoMoreData2, updateOK As Boolean
        Dim NichtGueltig, DoTrsProg As Boolean
        Dim ST_S1, ST_S2 As Integer
        Dim ss As String

        If StammNr < 0 Then
            Check_NextStammNr = True
            Exit Function
        End If

        Dim DO_VERIFY_ALL, DO_VERIFY_NEXT_ONLY, DO_VERIFY_GUELTIG_BIS, DO_VERIFY_DELETED_STAMMNR, DO_VERIFY_CHANGES_ONLY As Boolean

        ' Only the values 0 to 4 are modes, and each flag is True for exactly one of them.
        DO_VERIFY_ALL = (StammNr = 0)
        DO_VERIFY_NEXT_ONLY = (StammNr = 1)
        DO_VERIFY_CHANGES_ONLY = (StammNr = 2)
        DO_VERIFY_GUELTIG_BIS = (StammNr = 3)
        DO_VERIFY_DELETED_STAMMNR = (StammNr = 4)

        ' The first full check sets the cut-off to now; StammMaxStammNr is reset on every mode-0
        ' call.
        If DO_VERIFY_ALL Then
            If xdate = "" Then
                xdate = DateToDateTimeDB(Now)
                Datum_von_MSSQL = xdate
            End If
            StammMaxStammNr = 100000
        End If

        If itt4Connected = False Then
            If itt4_ConnectAsDOMITTDBA(DebugMsg) = False Then
                GoTo ErrorTerminate
            End If
        End If
        ' ElsConDone is set once the ITT connection is open, before ELS is tried.
        ElsConDone = True

        If els4Connected = False Then
            If els4_ConnectAsDomtronic(DebugMsg) = False Then
                ElsConOk = False
                GoTo ErrorTerminate
            End If
        End If
        ElsConOk = True

        ' Mode 0 reloads the configuration first; a failure there ends the call with False.
        If DO_VERIFY_ALL = True Then
            DebugMsg = AddByCrLfTS(DebugMsg, "Started verify: ELS-ITT-Config...")
            StepOk = Get_ELS_Config(DebugMsg)
            If StepOk = False Then
                DebugMsg = AddByCrLfTS(DebugMsg, "Verify done with error.!")
                ElsConOk = False
                GoTo ErrorTerminate
            Else
                DebugMsg = AddByCrLfTS(DebugMsg, "Verify done.")
                DebugMsg = AddByCrLfTS(DebugMsg, "Started verify: All transponders...")
                ' Recording the start of the pass here means changes made while it runs are picked
                ' up by the next changes-only pass, since xdate takes this value at the end.
                Datum_von_MSSQL = DateToDateTimeDB(Now)
            End If
        ElseIf DO_VERIFY_CHANGES_ONLY Then
            DebugMsg = AddByCrLfTS(DebugMsg, "Started verify: Changed transponders...")
            Datum_von_MSSQL = DateToDateTimeDB(Now)
            ' The mode number 2 is no cursor: the change check starts before the first person.
            StammNr = 0
        ElseIf DO_VERIFY_GUELTIG_BIS Then
            DebugMsg = AddByCrLfTS(DebugMsg, "Started verify: TrsProgDates...")
            StepOk = Update_TrsProgDates(DebugMsg)
            If StepOk = False Then
                DebugMsg = AddByCrLfTS(DebugMsg, "Verify done with error.!")
                GoTo ErrorTerminate
            Else
                Check_NextStammNr = True
                DebugMsg = AddByCrLfTS(DebugMsg, "Verify done.")
                ForceStammNrUpdateCnt = 0
                StammNrUpdateDone = False
                ' Sends the caller on to the changes-only step.
                StammNr = 2
                Exit Function
            End If
        ElseIf DO_VERIFY_DELETED_STAMMNR Then
            DebugMsg = AddByCrLfTS(DebugMsg, "Started verify: Deleted transponders...")
            StepOk = Check_ITT_Stamms(DebugMsg)
            If StepOk = False Then
                DebugMsg = AddByCrLfTS(DebugMsg, "Verify done with error.!")
                GoTo ErrorTerminate
            Else
                Check_NextStammNr = True
                DebugMsg = AddByCrLfTS(DebugMsg, "Verify done.")
                DO_VERIFY_GUELTIG_BIS = False
                ' Sends the caller on to the date step.
                StammNr = 3
                Exit Function
            End If
        End If

        w_fields = "StammNr,StammTyp,TransponderSNr,KartenNr,Name,Vorname,Feld1,Feld2,Feld3,gesperrt,Gueltig_von,Gueltig_bis,LetzteAenderung_am,TransponderTyp,ST_S1,ST_S2,ST_T1,ST_T2"
        ' Single-transponder mode filters by type and serial; the other modes page by StammNr.
        ' While ElsCheckAll is set, every person after the cursor is read; otherwise only those
        ' changed after xdate.
        If DO_VERIFY_NEXT_ONLY Then
            w_where = Using2s("where TransponderTyp='#' and TransponderSNr='#'", SqlQuote(tTyp2), SqlQuote(tSNr8))
            w_order = ""
        Else
            If ElsCheckAll Then
                w_where = Using1i("where StammNr > #", StammNr)
            Else
                w_where = Using2s("where StammNr > # and LetzteAenderung_am > #", StammNr, OdbcConELS.Convert_DateTime(xdate))
            End If
            w_order = "order by StammNr"
        End If

        Dim xrow, xcolumn As Integer
        ' Four persons per call; a page with fewer than four rows is treated below as the end of
        ' the pass.
        xrow = 4
        xcolumn = 18

        ReDim myValues(xrow, xcolumn)
        If OdbcConELS.ODBC_ReadXRowsXFields("domtronic.Stamms",
                                            w_fields,
                                            w_where,
                                            w_order,
                                            xcolumn,
                                            xrow,
                                            myValues,
                                            100,
                                            RecordCnt,
                                            NoMoreData,
                                            DebugMsg,
                                            0,
                                            4) = False Then
            ElsConOk = False
            GoTo ErrorTerminate
        End If

        For RecordCnt2 = 1 To RecordCnt
            ' RecordCnt2 is the row index here, and StammNr advances with each row so that it
            ' holds the last person handled.
            StammNr = valI(myValues(RecordCnt2, 1))
            LastChangedELS = myValues(RecordCnt2, 13)
            TransponderTyp = myValues(RecordCnt2, 14)

            ' Transponder types 09 and 47 are not synchronised.
            If TransponderTyp = "09" Or TransponderTyp = "47" Then Continue For

            ST_S1 = valI(myValues(RecordCnt2, 15))
            ST_S2 = valI(myValues(RecordCnt2, 16))
            ' Only persons with transponder type 0C, ST_S1 = 1 and ST_S2 = -1 get programming
            ' data.
            DoTrsProg = (TransponderTyp = "0C" AndAlso ST_S1 = 1 AndAlso ST_S2 = -1)

            GueltigVon2Valid = False
            GueltigVon3Valid = False

            If DO_DEBUGMODE Then
                InfoString = "Verifying SID: " & StammNr & " - " & myValues(RecordCnt2, 3) & " - " & NameVorname(myValues(RecordCnt2, 5), myValues(RecordCnt2, 6))
                DebugMsg = AddByCrLfTS(DebugMsg, InfoString)
            End If

            w_fields = "ITT_ST_T1,ITT_ST_T2,LastChanged"
            w_where = WhereStammNr(StammNr)
            w_order = ""

            xrow = 1
            xcolumn = 3

            ' The ITT row is read again for each person. If the person has no ITT row and the
            ' cells stay as ReDim left them, LastChanged is Nothing, which VB's = treats as equal
            ' to "", so the person is handled as new.
            ReDim myValues2(xrow, xcolumn)
            If OdbcConITT.ODBC_ReadXRowsXFields("domtronic.ITT_Stamms",
                                                w_fields,
                                                w_where,
                                                w_order,
                                                xcolumn,
                                                xrow,
                                                myValues2,
                                                100,
                                                RecordCnt3,
                                                NoMoreData2,
                                                DebugMsg,
                                                0,
                                                0) = False Then
                GoTo ErrorTerminate
            End If

            GueltigVon2 = myValues2(1, 1)
            GueltigBis2 = myValues2(1, 2)
            LastChanged = myValues2(1, 3)

            ' New in ITT: the zone of the right on ITT_DEVICE_NR is fetched, or 0 is used, any
            ' ITT_Stamms and DeletedStamms rows with the same type and serial are removed, and a
            ' fresh row is inserted, so that the serial then appears in one ITT_Stamms row.
            If LastChanged = "" Then
                If DoTrsProg = True Then
                    w_fields = "ZeitzonenNr"
                    ' ITT_DEVICE_NR comes from Get_ELS_Config; the zone found here is stored as
                    ' ITT_ZZone.
                    w_where = WhereStammNr(StammNr) & " and DeviceNr=" & ITT_DEVICE_NR

                    ss = OdbcConELS.ODBC_Get_Field("domtronic.Device_Rechte",
                                                   w_fields,
                                                   w_where,
                                                   DbError2,
                                                   DebugMsg,
                                                   False)
                    If DbError2 Then
                        GoTo ErrorTerminate
                    End If
                Else
                    ss = "0"
                End If

                w_fields = "StammNr"
                w_where = Using2s("where TransponderTyp='#' and TransponderSNr='#'", SqlQuote(TransponderTyp), SqlQuote(myValues(RecordCnt2, 3)))
                w_fields = OdbcConITT.ODBC_Get_Field("domtronic.ITT_Stamms",
                                                     w_fields,
                                                     w_where,
                                                     DbError2,
                                                     DebugMsg,
                                                     False)
                If DbError2 Then
                    GoTo ErrorTerminate
                End If

                ' w_fields now holds the StammNr found, or an empty string when no ITT row uses
                ' this transponder.
                If w_fields <> "" Then
                    w_field = "delete from domtronic.ITT_Stamms"
                    w_field = w_field & " " & w_where
                    updateOK = OdbcConITT.ODBC_ExecDeleteStatement("domtronic.ITT_Stamms",
                                                                   w_field,
                                                                   0,
                                                                   NoMoreData,
                                                                   True,
                                                                   DebugMsg)
                    If updateOK = False Then
                        GoTo ErrorTerminate
                    End If
                End If

                w_fields = "LastChanged"
                w_where = Using2s("where TransponderTyp='#' and TransponderSNr='#'", SqlQuote(TransponderTyp), SqlQuote(myValues(RecordCnt2, 3)))
                ' A DeletedStamms entry for the same transponder is removed too, since the
                ' transponder is active again.
                w_fields = OdbcConITT.ODBC_Get_Field("domtronic.DeletedStamms",
                                                     w_fields,
                                                     w_where,
                                                     DbError2,
                                                     DebugMsg,
                                                     False)
                If DbError2 Then
                    GoTo ErrorTerminate
                End If

                If w_fields <> "" Then
                    w_field = "delete from domtronic.DeletedStamms"
                    w_field = w_field & " " & w_where
                    updateOK = OdbcConITT.ODBC_ExecDeleteStatement("domtronic.ITT_Stamms",
                                                                   w_field,
                                                                   0,
                                                                   NoMoreData,
                                                                   True,
                                                                   DebugMsg)
                    If updateOK = False Then
                        GoTo ErrorTerminate
                    End If
                End If

                ' For new rows the ELS ST_T1 and ST_T2 values become the ITT times and also give
                ' the valid-to passed to Build_TrsProgData.
                GueltigVon2 = myValues(RecordCnt2, 17)
                GueltigBis2 = myValues(RecordCnt2, 18)

                With OdbcConITT
                    ' 26 positional values, whose order must match ITT_Stamms; the last one is the
                    ' ELS change time that later calls compare with LastChanged.
                    w_field = "insert into domtronic.ITT_Stamms values ("
                    w_field = w_field & StammNr & ","
                    w_field = w_field & Addhk(myValues(RecordCnt2, 2)) & ","
                    w_field = w_field & Addhk(TransponderTyp) & ","
                    w_field = w_field & Addhk(myValues(RecordCnt2, 3)) & ","
                    w_field = w_field & EncloseOrNull(myValues(RecordCnt2, 4)) & ","
                    w_field = w_field & Addhk(myValues(RecordCnt2, 5)) & ","
                    w_field = w_field & EncloseOrNull(myValues(RecordCnt2, 6)) & ","
                    w_field = w_field & EncloseOrNull(myValues(RecordCnt2, 7)) & ","
                    w_field = w_field & EncloseOrNull(myValues(RecordCnt2, 8)) & ","
                    w_field = w_field & EncloseOrNull(myValues(RecordCnt2, 9)) & ","
                    w_field = w_field & myValues(RecordCnt2, 10) & ","
                    w_field = w_field & .Convert_DateTime(myValues(RecordCnt2, 11)) & ","
                    w_field = w_field & .Convert_DateTime(myValues(RecordCnt2, 12)) & ","
                    w_field = w_field & CStr(valI(ss)) & ","
                    w_field = w_field & "0" & ","
                    w_field = w_field & "null" & ","
                    w_field = w_field & "null" & ","
                    w_field = w_field & "null" & ","
                    w_field = w_field & "null" & ","
                    w_field = w_field & .Convert_DateTime(GueltigVon2) & ","
                    w_field = w_field & .Convert_DateTime(GueltigBis2) & ","
                    w_field = w_field & "null" & ","
                    w_field = w_field & "null" & ","
                    w_field = w_field & "null" & ","
                    w_field = w_field & "null" & ","
                    w_field = w_field & .Convert_DateTime(LastChangedELS)
                    w_field = w_field & ")"
                End With

                updateOK = OdbcConITT.ODBC_ExecInsertStatement("domtronic.ITT_Stamms",
                                                               w_field,
                                                               0,
                                                               NoMoreData,
                                                               True,
                                                               DebugMsg)
                If updateOK = False Then
                    GoTo ErrorTerminate
                End If

                GueltigVon2Valid = True
            ElseIf Left(LastChangedELS, 19) <> Left(LastChanged, 19) Then
                If DoTrsProg = True Then
                    w_fields = "ZeitzonenNr"
                    w_where = WhereStammNr(StammNr) & " and DeviceNr=" & ITT_DEVICE_NR

                    ss = OdbcConELS.ODBC_Get_Field("domtronic.Device_Rechte",
                                                   w_fields,
                                                   w_where,
                                                   DbError2,
                                                   DebugMsg,
                                                   False)
                    If DbError2 Then
                        GoTo ErrorTerminate
                    End If
                Else
                    ss = "0"
                End If

                ' A changed person is rewritten from ELS, including the ITT times, which then feed
                ' Build_TrsProgData.
                With OdbcConITT
                    w_field = "update domtronic.ITT_Stamms set "
                    w_field = w_field & "StammTyp=" & Addhk(myValues(RecordCnt2, 2))
                    w_field = w_field & ",Transpondertyp=" & Addhk(TransponderTyp)
                    w_field = w_field & ",TransponderSNr=" & Addhk(myValues(RecordCnt2, 3))
                    w_field = w_field & ",KartenNr=" & Addhk(myValues(RecordCnt2, 4))
                    w_field = w_field & ",Name=" & Addhk(myValues(RecordCnt2, 5))
                    w_field = w_field & ",Vorname=" & EncloseOrNull(myValues(RecordCnt2, 6))
                    w_field = w_field & ",Feld1=" & EncloseOrNull(myValues(RecordCnt2, 7))
                    w_field = w_field & ",Feld2=" & EncloseOrNull(myValues(RecordCnt2, 8))
                    w_field = w_field & ",Feld3=" & EncloseOrNull(myValues(RecordCnt2, 9))
                    w_field = w_field & ",gesperrt=" & myValues(RecordCnt2, 10)
                    w_field = w_field & ",Gueltig_von=" & .Convert_DateTime(myValues(RecordCnt2, 11))
                    w_field = w_field & ",Gueltig_bis=" & .Convert_DateTime(myValues(RecordCnt2, 12))
                    w_field = w_field & ",ITT_ZZone=" & CStr(valI(ss))
                    w_field = w_field & ",ITT_ST_T1=" & .Convert_DateTime(myValues(RecordCnt2, 17))
                    GueltigVon2 = myValues(RecordCnt2, 17)
                    w_field = w_field & ",ITT_ST_T2=" & .Convert_DateTime(myValues(RecordCnt2, 18))
                    GueltigBis2 = myValues(RecordCnt2, 18)
                    w_field = w_field & ",LastChanged=" & .Convert_DateTime(LastChangedELS)
                    w_field = w_field & " " & WhereStammNr(StammNr)
                End With

                updateOK = OdbcConITT.ODBC_ExecUpdateStatement("domtronic.ITT_Stamms",
                                                               w_field,
                                                               0,
                                                               NoMoreData,
                                                               True,
                                                               DebugMsg)
                If updateOK = False Then
                    GoTo ErrorTerminate
                End If
                GueltigVon3Valid = True
            Else
                ' Unchanged person: a missing TrsProgData row is built for persons who qualify,
                ' and an existing row is deleted for persons who no longer do.
                w_fields = "StammNr"
                w_where = WhereStammNr(StammNr)
                w_fields = OdbcConITT.ODBC_Get_Field("domtronic.TrsProgData",
                                                     w_fields,
                                                     w_where,
                                                     DbError2,
                                                     DebugMsg,
                                                     False)
                If DbError2 Then
                    GoTo ErrorTerminate
                End If

                If w_fields = "" Then
                    If DoTrsProg = True Then
                        GueltigVon2Valid = True
                    End If
                Else
                    If DoTrsProg = False Then
                        w_field = "delete from domtronic.TrsProgData"
                        w_field = w_field & " " & w_where
                        updateOK = OdbcConITT.ODBC_ExecDeleteStatement("domtronic.TrsProgData",
                                                                       w_field,
                                                                       0,
                                                                       NoMoreData,
                                                                       True,
                                                                       DebugMsg)
                        If updateOK = False Then
                            GoTo ErrorTerminate
                        End If
                    End If
                End If
            End If

            ' myBuildValues(0) carries the valid-to held in ITT and 1..12 the Stamms columns in
            ' read order, the layout Build_TrsProgData expects.
            If DoTrsProg = True And (GueltigVon2Valid = True Or GueltigVon3Valid = True) Then
                NichtGueltig = False
                GueltigBis = ""

                myBuildValues(0) = GueltigBis2
                For Ind1 = 1 To 12
                    myBuildValues(Ind1) = myValues(RecordCnt2, Ind1)
                Next

                ' DbError2 ends the whole pass; an empty ProgString without DbError2 simply writes
                ' nothing.
                ProgString = Build_TrsProgData(myBuildValues, True, DebugMsg, DbError2, NichtGueltig, GueltigBis, TrsProgIncomplete)
                If DbError2 Then
                    ElsConOk = False
                    GoTo ErrorTerminate
                End If

                ' The DoEvents calls let the application handle pending window messages between
                ' persons.
                DoEvents()
                DoEvents()
                DoEvents()
                DoEvents()

                If ProgString <> "" Then
                    ' TrsProgData is upserted: update first, insert when the update reports
                    ' NoMoreData; ProgRequired is set to 1 either way.
                    w_field = "update domtronic.TrsProgData set "
                    w_field = w_field & "ProgRequired=1"
                    w_field = w_field & ",ProgIncomplete=" & CStr(TrsProgIncomplete)
                    w_field = w_field & ",IntData=" & Addhk(ProgString)
                    w_field = w_field & ",LastChanged=now(*)"
                    w_field = w_field & " " & WhereStammNr(StammNr)
                    updateOK = OdbcConITT.ODBC_ExecUpdateStatement("domtronic.TrsProgData",
                                                                   w_field,
                                                                   100100,
                                                                   NoMoreData,
                                                                   True,
                                                                   DebugMsg)
                    If updateOK = False Then
                        GoTo ErrorTerminate
                    End If

                    If NoMoreData = True Then
                        w_field = "insert into domtronic.TrsProgData values ("
                        w_field = w_field & StammNr & ","
                        w_field = w_field & 1 & ","
                        w_field = w_field & TrsProgIncomplete & ","
                        w_field = w_field & Addhk(ProgString) & ","
                        w_field = w_field & "now(*))"
                        updateOK = OdbcConITT.ODBC_ExecInsertStatement("domtronic.TrsProgData",
                                                                       w_field,
                                                                       0,
                                                                       NoMoreData,
                                                                       True,
                                                                       DebugMsg)
                        If updateOK = False Then
                            GoTo ErrorTerminate
                        End If
                    End If
                End If
            End If

            If ElsCheckAll = True AndAlso Not DO_VERIFY_NEXT_ONLY Then
                ' During a full check, ITT_Stamms rows between the previous and this StammNr have
                ' no ELS person and are deleted; a single lookup deletes nothing.
                If StammMaxStammNr + 1 < StammNr Then
                    w_field = "delete from domtronic.ITT_Stamms"
                    w_field = w_field & " where StammNr > " & StammMaxStammNr
                    w_field = w_field & " and StammNr < " & StammNr
                    If OdbcConITT.ODBC_ExecDeleteStatement("domtronic.ITT_Stamms",
                                                           w_field,
                                                           100100,
                                                           NoMoreData,
                                                           True,
                                                           DebugMsg) = False Then
                        GoTo ErrorTerminate
                    End If
                End If
                ' Remembers this StammNr for the gap check of the next person, across calls as
                ' well.
                StammMaxStammNr = StammNr
            End If
            DoEvents()
            DoEvents()
            DoEvents()
            DoEvents()
            If CancelProgram = True Then
                GoTo ErrorTerminate
            End If

            ' With both flags set the page is left early; StammNr keeps the last person handled,
            ' so the next call resumes after it.
            If HandleTrsDataActive = True And CheckStammNrActive = True Then
                Exit For
            End If
        Next

        ' End of the pass: in a full check ITT rows above the last StammNr are deleted, the
        ' cut-off moves to this pass's start time and ElsCheckAll is cleared, so later passes only
        ' look at changes. Both connections are then closed, and a failed ELS close turns the
        ' result into an error.
        If RecordCnt < 4 Then
            If DO_VERIFY_NEXT_ONLY = False Then
                If ElsCheckAll = True Then
                    w_field = "delete from domtronic.ITT_Stamms"
                    w_field = w_field & " where StammNr > " & StammNr
                    If OdbcConITT.ODBC_ExecDeleteStatement("domtronic.ITT_Stamms",
                                                           w_field,
                                                           100100,
                                                           NoMoreData,
                                                           True,
                                                           DebugMsg) = False Then
                        GoTo ErrorTerminate
                    End If
                End If
                DebugMsg = AddByCrLfTS(DebugMsg, "Verify transponders done.")
                xdate = Datum_von_MSSQL
                ElsCheckAll = False
            End If

            If itt4Connected = True Then
                If itt4_DisconnectDOMITTDBA(DebugMsg) = True Then
                    DebugMsg = AddByCrLfTS(DebugMsg, "ITT database connection closed.")
                End If
            End If

            If els4Connected = True Then
                StepOk = els4_DisconnectDomtronic(DebugMsg)
                If StepOk = False Then
                    ElsConOk = False
                    GoTo ErrorTerminate
                End If
                DebugMsg = AddByCrLfTS(DebugMsg, "ELS database connection closed.")
            End If

            ' In single-transponder mode StammNr keeps the number found. It becomes -1 only when
            ' nothing was found.
            If DO_VERIFY_NEXT_ONLY = True Then
                If RecordCnt = 0 Then
                    StammNr = -1
                End If
            Else
                StammNr = -1
            End If
        End If

        Check_NextStammNr = True
        Exit Function

' Any failure closes both connections and returns -1 in StammNr with False, so the caller starts
' again from a mode value.
ErrorTerminate:
        If itt4Connected = True Then
            If itt4_DisconnectDOMITTDBA(DebugMsg) = True Then
                DebugMsg = AddByCrLfTS(DebugMsg, "ITT database connection closed. (FctFailed)")
            End If
        End If
        If els4Connected = True Then
            If els4_DisconnectDomtronic(DebugMsg) = True Then
                DebugMsg = AddByCrLfTS(DebugMsg, "ELS database connection closed. (FctFailed)")
            End If
        End If
        StammNr = -1
        Check_NextStammNr = False
        Exit Function
    End Function
    ''' <summary>
    ''' Passes the threading setting through to the ELS connection object.
    ''' </summary>
    Public Property els4_RunAsThread() As Boolean
        Set(ByVal value As Boolean)
            OdbcConELS.ODBC_RunAsThread = value
        End Set
        Get
            Return OdbcConELS.ODBC_RunAsThread
        End Get
    End Property
    ''' <summary>
    ''' Opens the ELS connection once: login data comes from Get_Domtronic_Login, ODBC_Init selects
    ''' the database kind from ELS_USE_MSSQL and ELS_USE_FBSQL, and the DSN is ELS_DB_DSN. The flag
    ''' is set only after the open succeeds.
    ''' </summary>
    Private Function els4_ConnectAsDomtronic(ByRef DebugMsg As String) As Boolean
        Dim adman, adpas As String
        Dim xMsg As String
        If els4Connected = True Then
            els4_ConnectAsDomtronic = True
            Exit Function
        End If

        adman = ""
        adpas = ""
        Get_Domtronic_Login(adman, adpas)
        OdbcConELS.ODBC_Init(ELS_USE_MSSQL, ELS_USE_FBSQL)

        If OdbcConELS.ODBC_OpenDatabase(adman, adpas, ELS_DB_DSN, DebugMsg) = False Then
            els4_ConnectAsDomtronic = False
            Exit Function
        End If
        xMsg = Using1s("Connection to database: '#' opened...", ELS_DB_START)
        DebugMsg = AddByCrLfTS(DebugMsg, xMsg)
        els4Connected = True
        els4_ConnectAsDomtronic = True
    End Function
    ''' <summary>
    ''' Returns the close result but clears els4Connected in any case, after a 100 ms wait through
    ''' xWait.
    ''' </summary>
    Public Function els4_DisconnectDomtronic(ByRef DebugMsg As String) As Boolean
        If els4Connected = False Then
            els4_DisconnectDomtronic = True
            Exit Function
        End If
        els4_DisconnectDomtronic = OdbcConELS.ODBC_CloseDatabase(ELS_DB_DSN, DebugMsg)
        xWait = 100
        els4Connected = False
    End Function
    ''' <summary>
    ''' Passes the threading setting through to the ITT connection object.
    ''' </summary>
    Public Property itt4_RunAsThread() As Boolean
        Set(ByVal value As Boolean)
            OdbcConITT.ODBC_RunAsThread = value
        End Set
        Get
            Return OdbcConITT.ODBC_RunAsThread
        End Get
    End Property
    ''' <summary>
    ''' Same sequence as els4_ConnectAsDomtronic for the ITT connection, using Get_DOMITTDBA_Login,
    ''' ITT_USE_MSSQL and ITT_USE_FBSQL, and ITT_DB_DSN.
    ''' </summary>
    Private Function itt4_ConnectAsDOMITTDBA(ByRef DebugMsg As String) As Boolean
        Dim adman, adpas As String
        Dim xMsg As String
        If itt4Connected = True Then
            itt4_ConnectAsDOMITTDBA = True
            Exit Function
        End If

        adman = ""
        adpas = ""
        Get_DOMITTDBA_Login(adman, adpas)
        OdbcConITT.ODBC_Init(ITT_USE_MSSQL, ITT_USE_FBSQL)

        If OdbcConITT.ODBC_OpenDatabase(adman, adpas, ITT_DB_DSN, DebugMsg) = False Then
            itt4_ConnectAsDOMITTDBA = False
            Exit Function
        End If
        xMsg = Using1s("Connection to database: '#' opened...", ITT_DB_START)
        DebugMsg = AddByCrLfTS(DebugMsg, xMsg)
        itt4Connected = True
        itt4_ConnectAsDOMITTDBA = True
    End Function
    ''' <summary>
    ''' Closes the ITT connection if it is open; the flag is cleared even when the close fails, and
    ''' a 100 ms wait follows.
    ''' </summary>
    Public Function itt4_DisconnectDOMITTDBA(ByRef DebugMsg As String) As Boolean
        If itt4Connected = False Then
            itt4_DisconnectDOMITTDBA = True
            Exit Function
        End If
        itt4_DisconnectDOMITTDBA = OdbcConITT.ODBC_CloseDatabase(ITT_DB_DSN, DebugMsg)
        xWait = 100
        itt4Connected = False
    End Function
    ''' <summary>
    ''' Assigning a value waits that many milliseconds while calling DoEvents, so that the
    ''' application keeps handling messages during the wait.
    ''' </summary>
    Private WriteOnly Property xWait() As Integer
        Set(ByVal Value As Integer)
            xWaitTimer(Value, 1)
            Do
                DoEvents()
            Loop Until xWaitTimer(0, 2)
        End Set
    End Property

    ''' <summary>
    ''' Two-phase timer on static state: mode 1 stores the start tick and the wait, and mode 2
    ''' returns True once the wait has elapsed or the tick has dropped below the start. Example:
    ''' start 1000 with wait 100 reports False at 1050 and True at 1100. Because the state is
    ''' shared, a second wait started before the first ends overwrites it.
    ''' </summary>
    Private Function xWaitTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
        Static timeStart As Integer
        Static timeWait As Integer
        Dim timeNow As Integer

        Select Case mode
            Case 1
                timeStart = Get_TickCount()
                timeWait = msec
            Case 2
                timeNow = Get_TickCount()
                ' A start tick above the current one counts as finished, so the loop in xWait ends
                ' even when the counter restarts lower.
                If timeStart > timeNow Or timeNow - timeStart >= timeWait Then
                    timeWait = 0
                    xWaitTimer = True
                End If
        End Select
    End Function
End Class
