Imports System.Globalization

''' <summary>
''' Database settings of the ELS and ITT databases (set by Get_ELS_DbStart, Get_ITT_DbStart and
''' MainInit from pelsazo.ini), the logins, SQL text helpers, conversions of the database
''' date-time form yyyy-MM-dd HH:mm:ss, the time-zone minute tables and the access check of the
''' transponder programming station.
''' </summary>
Module DATABASE1

    Public ELS_DB_SERV As String = ""
    Public ELS_DB_HOST As String = ""
    Public ELS_DB_START As String = ""
    ''' <summary>
    ''' ODBC data source name ELS_DB_SERV & "-els4".
    ''' </summary>
    Public ELS_DB_DSN As String = ""
    Public ELS_FB_DBNAME As String = ""
    Public ELS_SQLSERVER As Boolean
    Public ELS_SQLCLIENT As Boolean
    Public ELS_USE_MSSQL As Boolean
    Public ELS_USE_FBSQL As Boolean

    Public ITT_DB_SERV As String = ""
    Public ITT_DB_START As String = ""
    ''' <summary>
    ''' ODBC data source name ITT_DB_SERV & "-itt4".
    ''' </summary>
    Public ITT_DB_DSN As String = ""
    Public ITT_FB_DBNAME As String = ""
    Public ITT_SQLSERVER As Boolean
    Public ITT_SQLCLIENT As Boolean
    Public ITT_USE_MSSQL As Boolean
    Public ITT_USE_FBSQL As Boolean

    ''' <summary>
    ''' Minute tables of the time zones 0 to 31: day type 0 to 6 is Monday to Sunday, 7 to 10 the
    ''' special day types 1 to 4; three intervals each, holding the first (0) and last (1) minute of
    ''' the day that grants access. An unused interval holds -1.
    ''' </summary>
    Public ZZoneMinuten(31, 10, 2, 1) As Integer

    ''' <summary>
    ''' The date Wochentag (PELSAZO1) was worked out for. Wochentag caches the day type of that date
    ''' for CheckAccessOk: 1 to 7 Monday to Sunday, 8 to 11 special day types 1 to 4, 0 not known.
    ''' The program sets it to 0 every hour and when the date, holidays or vacations change.
    ''' </summary>
    Private WochentagDatum As Date

    Public Sub Get_Domtronic_Login(ByRef UserName As String, ByRef Password As String)
        UserName = "domtronic"
        Password = "els4pwd"
    End Sub

    Public Sub Get_DOMITTDBA_Login(ByRef UserName As String, ByRef Password As String)
        UserName = "domittdba"
        Password = "itt4pwd"
    End Sub

    Public Function WhereStammNr(ByVal StammNr As Integer) As String
        Return "where StammNr=" & StammNr
    End Function

    Public Function WhereDeviceNr(ByVal DeviceNr As Integer) As String
        Return "where DeviceNr=" & DeviceNr
    End Function

    ''' <summary>
    ''' SQL literal of a text value with its quotes doubled, or null for "".
    ''' </summary>
    Public Function EncloseOrNull(ByVal Value As String) As String
        If Value = "" Then Return "null"
        Return "'" & Value.Replace("'", "''") & "'"
    End Function

    Public Function DateToDateTimeDB(ByVal Value As Date) As String
        Return Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' yyyyMMddHHmmss as a number, so later times give larger values; "" gives 0.
    ''' </summary>
    Public Function DateTimeDbToDouble(ByVal DateTimeDb As String) As Double
        Dim digits As String = ""
        For Each c As Char In Microsoft.VisualBasic.Left(DateTimeDb, 19)
            If Char.IsDigit(c) Then digits = digits & c
        Next
        If digits = "" Then Return 0
        Return Val(Microsoft.VisualBasic.Left(digits & "00000000000000", 14))
    End Function

    ''' <summary>
    ''' yyyy-MM-dd HH:mm:ss to the display form dd.MM.yyyy HH:mm:ss.
    ''' </summary>
    Public Function DateTimeDbToGr(ByVal DateTimeDb As String) As String
        If Len(DateTimeDb) < 10 Then Return DateTimeDb
        If Len(DateTimeDb) < 12 Then Return DateDbToGr(DateTimeDb)
        Return DateDbToGr(DateTimeDb) & " " & Mid(DateTimeDb, 12, 8)
    End Function

    ''' <summary>
    ''' yyyy-MM-dd to the display form dd.MM.yyyy.
    ''' </summary>
    Public Function DateDbToGr(ByVal DateDb As String) As String
        If Len(DateDb) < 10 Then Return DateDb
        Return Mid(DateDb, 9, 2) & "." & Mid(DateDb, 6, 2) & "." & Mid(DateDb, 1, 4)
    End Function

    ''' <summary>
    ''' Fills the minute table of one zone from its 21 intervals HHMMHHMM (Monday to Sunday, three
    ''' each) and 12 more (special day types 1 to 4). "00000000" is an unused interval.
    ''' </summary>
    Public Sub Fill_ZZoneMinuten(ByVal ZoneNr As Integer, ByVal ZeitenString As String, ByVal ZeitenString2 As String)
        Dim s As String
        Dim d, i, p, von, bis As Integer
        If ZoneNr < 0 OrElse ZoneNr > 31 Then Exit Sub
        s = Microsoft.VisualBasic.Left(ZeitenString & StringS("0", 168), 168) & Microsoft.VisualBasic.Left(ZeitenString2 & StringS("0", 96), 96)
        For d = 0 To 10
            For i = 0 To 2
                p = (d * 3 + i) * 8 + 1
                von = valI(Mid(s, p, 2)) * 60 + valI(Mid(s, p + 2, 2))
                bis = valI(Mid(s, p + 4, 2)) * 60 + valI(Mid(s, p + 6, 2))
                If von = 0 AndAlso bis = 0 Then
                    von = -1
                    bis = -1
                End If
                ZZoneMinuten(ZoneNr, d, i, 0) = von
                ZZoneMinuten(ZoneNr, d, i, 1) = bis
            Next
        Next
    End Sub

    ''' <summary>
    ''' Time-zone part of the access decision at the programming station; the caller has already
    ''' checked lock, validity, zone 0 (no access) and zone 32 (any time). True when the current
    ''' minute lies in one of the zone's intervals for today's day type. ErrFlag is set, and the
    ''' message added to ErrMsg, when the day type cannot be read from the database.
    ''' </summary>
    Public Function CheckAccessOk(ByVal TimeZoneNr As Integer, ByVal OdbcCon As clsOdbc4, ByRef ErrFlag As Boolean, ByRef ErrMsg As String) As Boolean
        Dim jetzt As Date = Now
        Dim minute, i, von, bis As Integer

        ErrFlag = False
        If TimeZoneNr = 32 Then Return True
        If TimeZoneNr < 1 OrElse TimeZoneNr > 31 Then Return False

        If Wochentag = 0 OrElse WochentagDatum <> jetzt.Date Then
            Wochentag = Get_Wochentag(jetzt.Date, OdbcCon, ErrFlag, ErrMsg)
            If ErrFlag Then
                Wochentag = 0
                Return False
            End If
            WochentagDatum = jetzt.Date
        End If

        minute = jetzt.Hour * 60 + jetzt.Minute
        For i = 0 To 2
            von = ZZoneMinuten(TimeZoneNr, Wochentag - 1, i, 0)
            bis = ZZoneMinuten(TimeZoneNr, Wochentag - 1, i, 1)
            If von >= 0 AndAlso minute >= von AndAlso minute <= bis Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Day type of a date: a holiday (quadalin.Feiertage) gives special day type Funktion (1 to 4,
    ''' anything else counts as 1), else a vacation day (quadalin.Ferientage) special day type 4,
    ''' else the weekday. Returned as Wochentag: 1 to 7 Monday to Sunday, 8 to 11 special types.
    ''' </summary>
    Private Function Get_Wochentag(ByVal Datum As Date, ByVal OdbcCon As clsOdbc4, ByRef ErrFlag As Boolean, ByRef ErrMsg As String) As Integer
        Dim sDatum As String = DateToDateTimeDB(Datum).Substring(0, 10)
        Dim rows(,) As String = Nothing
        Dim i, fn As Integer

        If Read_AllRows("quadalin.Feiertage", "Datum,Funktion", 2, OdbcCon, rows, ErrFlag, ErrMsg) Then
            For i = 1 To rows.GetUpperBound(0)
                If Microsoft.VisualBasic.Left(rows(i, 1), 10) = sDatum Then
                    fn = CInt(Val(rows(i, 2)))
                    If fn < 1 OrElse fn > 4 Then fn = 1
                    Return 7 + fn
                End If
            Next
        End If
        If ErrFlag Then Return 0

        If Read_AllRows("quadalin.Ferientage", "DatumVon,DatumBis", 2, OdbcCon, rows, ErrFlag, ErrMsg) Then
            For i = 1 To rows.GetUpperBound(0)
                If Microsoft.VisualBasic.Left(rows(i, 1), 10) <= sDatum AndAlso Microsoft.VisualBasic.Left(rows(i, 2), 10) >= sDatum Then Return 11
            Next
        End If
        If ErrFlag Then Return 0

        Return Weekday(Datum, FirstDayOfWeek.Monday)
    End Function

    ''' <summary>
    ''' Every row of a small table, filled from index 1 as ODBC_ReadXRowsXFields fills it.
    ''' </summary>
    Private Function Read_AllRows(ByVal Table As String, ByVal Fields As String, ByVal FieldCnt As Integer, ByVal OdbcCon As clsOdbc4,
                                  ByRef rows(,) As String, ByRef ErrFlag As Boolean, ByRef ErrMsg As String) As Boolean
        Dim n, RecordCnt As Integer
        Dim NoMoreData As Boolean

        n = OdbcCon.ODBC_Get_Count(Table, "", 0, ErrFlag, ErrMsg)
        If ErrFlag Then Return False
        ReDim rows(n, FieldCnt)
        If n = 0 Then Return True
        If Not OdbcCon.ODBC_ReadXRowsXFields(Table, Fields, "", "", FieldCnt, n, rows, 0, RecordCnt, NoMoreData, ErrMsg, 0, 0) Then
            ErrFlag = True
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Host part of a Firebird database name "host:path" (or "host/port:path"); "" when it has
    ''' none. A colon in position 2 is a drive letter, as in C:\data\els4.fdb.
    ''' </summary>
    Public Function SelectFbServerName(ByVal FbDbName As String) As String
        Dim p As Integer = InStr(FbDbName, ":")
        If p > 2 Then Return Trim(Microsoft.VisualBasic.Left(FbDbName, p - 1))
        Return ""
    End Function

    ''' <summary>
    ''' Starts the Firebird server command line. A failure is raised, so the callers read it from
    ''' Err.
    ''' </summary>
    Public Sub StartFbServer(ByVal FbServerCmd As String)
        Shell(FbServerCmd, AppWinStyle.MinimizedNoFocus)
    End Sub

End Module
