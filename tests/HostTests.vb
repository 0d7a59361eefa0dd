Imports System.Data.Odbc
Imports System.IO

''' <summary>
''' Host commands over UDP 10002, sent as a host sends them (HostClient): the relay to the
''' device, the program's own answers to 0 and 3, and the copies of K, L and P8 into the ITT
''' database and of D into the PC clock on their way to the device.
''' </summary>
<Collection("program")>
Public Class HostTests
    ''' <summary>
    ''' The one ProgramFixture of the "program" collection, shared with the other test classes.
    ''' Every test therefore measures device output and logs from offsets taken before it acts, not
    ''' from their start.
    ''' </summary>
    Private ReadOnly P As ProgramFixture
    ''' <summary>
    ''' Indexed by position: 0 holidays (K), 1 zones (L), 2 vacations (P8). Keeping restores them in
    ''' this order and inserts three values per row.
    ''' </summary>
    Private Shared ReadOnly Tables() As String = {"quadalin.Feiertage", "quadalin.Zeitzonen", "quadalin.Ferientage"}
    ''' <summary>
    ''' The five keys in the Settings section. The n-th 4-byte group of a 3 write is stored under
    ''' SetValidTo_n.
    ''' </summary>
    Private Shared ReadOnly Keys() As String = {"SetValidTo_0", "SetValidTo_1", "SetValidTo_2", "SetValidTo_3", "SetValidTo_4"}
    ''' <summary>
    ''' 96 bytes of 255 that fill out an L frame after its 4 leading bytes.
    ''' WrongLengthsArePassedOnUntouched adds two more to get a length that is refused.
    ''' </summary>
    Private Shared ReadOnly NoTimes() As Byte = Enumerable.Repeat(CByte(255), 96).ToArray()

    Public Sub New(ByVal fixture As ProgramFixture)
        P = fixture
    End Sub

    <Fact>
    Public Sub RelayReturnsTheDeviceAnswer()
        Dim n As Integer = P.DeviceOutput().Length
        Dim q() As Byte = Frame(&H48, {1, 2})
        Assert.Equal(Ack(q), Ask(q))
        Assert.True(DeviceGot(n, q))
    End Sub

    <Fact>
    Public Sub UpdateTriggerIsAnsweredHere()
        Keeping(Sub()
                    Dim n As Integer = P.DeviceOutput().Length
                    Dim q() As Byte = Frame(&H30, {1, 2, 3, 4, 5, 6})
                    Assert.Equal(Ack(q), Ask(q))
                    ' Keeping cleared both before the test, so True and 5 can only come from this
                    ' 0 command.
                    Assert.True(StammNrUpdateDone)
                    Assert.Equal(5, ForceStammNrUpdateCnt)
                    ' Answered by the program alone: the frame's hex must not appear in what the
                    ' device printed since n.
                    Assert.DoesNotContain(HexOf(q), P.DeviceOutput().Substring(n))
                End Sub)
    End Sub

    <Fact>
    Public Sub SetValidToIsStoredAndReadHere()
        Keeping(Sub()
                    Dim n As Integer = P.DeviceOutput().Length
                    ' Five 4-byte groups. Each is stored as its bytes in two hex digits, so 0,
                    ' &H18, &H32, 1 becomes 00183201.
                    Dim vals() As Byte = {0, &H18, &H32, 1, 0, &H18, &H32, 2, 0, &H18, &H32, 3, 0, &H18, &H32, 4, 0, &H18, &H32, 5}
                    Dim w() As Byte = Frame(&H33, vals)
                    Assert.Equal(Ack(w), Ask(w))
                    ' Both ini files must hold the same five values, in key order.
                    For Each f As String In {ITT_Inifile, ITT_Inifile2}
                        Assert.Equal({"00183201", "00183202", "00183203", "00183204", "00183205"}, Keys.Select(Function(k) SearchIniString(f, "Settings", k, "")))
                    Next
                    Dim r() As Byte = Frame(&H33, {})
                    ' A 3 without data reads them back. The answer echoes byte 8 of the request,
                    ' then 0, then the 20 stored bytes in the order written.
                    Assert.Equal(Frame(&H53, New Byte() {r(8), 0}.Concat(vals).ToArray(), &H61), Ask(r))
                    ' Neither the write nor the read reached the device.
                    Assert.DoesNotContain("(plain) 3", P.DeviceOutput().Substring(n))
                End Sub)
    End Sub

    <Fact>
    Public Sub HolidaysZoneAndVacationsAreCopiedOnTheWay()
        Keeping(Sub()
                    Dim n As Integer = P.DeviceOutput().Length
                    ' Zone 5 is cleared both in memory and in the table, so only the L below can
                    ' bring both back.
                    ZzoneDa(5) = False
                    Using c As OdbcConnection = Db(), del As New OdbcCommand("delete from quadalin.Zeitzonen where ZeitzonenNr = ?", c)
                        del.Parameters.AddWithValue("", 5)
                        del.ExecuteNonQuery()
                    End Using
                    ' K carries two 4-byte groups, L carries zone 5 with its 96 filler bytes, and
                    ' P8 carries 1 followed by two day, month, two-digit-year dates.
                    For Each q As Byte() In {Frame(&H4B, {24, 12, 25, 1, 1, 1, 26, 2}),
                                             Frame(&H4C, New Byte() {5, &H20, &H35, &H85}.Concat(NoTimes).ToArray()),
                                             Frame(&HD0, {1, 7, 25, 31, 8, 25})}
                        ' Each one is acknowledged like a relayed command and must reach the
                        ' device as well as the database.
                        Assert.Equal(Ack(q), Ask(q))
                        Assert.True(DeviceGot(n, q))
                    Next
                    ' 24,12,25,1 gives 1 2025-12-24 1, and 1,1,26,2 gives 2 2026-01-01 2. The year
                    ' is 2000 plus the third byte.
                    Assert.Equal("1 2025-12-24 1|2 2026-01-01 2", Text(Tables(0)))
                    ' Only the row whose first field is 5 is compared. Strings of 160 and 96 zeros
                    ' follow its eight-digit field.
                    Assert.Equal("5 03081105" & New String("0"c, 160) & " " & New String("0"c, 96), Text(Tables(1), 5))
                    ' 1,7,25,31,8,25 gives row 1 running from 2025-07-01 to 2025-08-31.
                    Assert.Equal("1 2025-07-01 2025-08-31", Text(Tables(2)))
                    ' The L also marks zone 5 as present again in memory.
                    Assert.True(ZzoneDa(5))
                End Sub)
    End Sub

    <Fact>
    Public Sub DateAndTimeGoOnToTheDeviceWhenTheClockRefuses()
        Dim n As Integer = P.DeviceOutput().Length
        ' Log offset, so the assertions below see only the lines this command wrote.
        Dim m As Integer = LogText("10002.log").Length
        ' 15, 6, 20, 25 and 12, 30, 0 appear in the log as 2025-06-15 12:30:00.
        Dim q() As Byte = Frame(&H44, {15, 6, 20, 25, 0, 12, 30, 0})
        Assert.Equal(Ack(q), Ask(q))
        ' Setting the clock failed, yet the frame is still relayed.
        Assert.True(DeviceGot(n, q))
        Dim log As String = LogText("10002.log").Substring(m)
        Assert.Contains("Date/time (DB) = 2025-06-15 12:30:00", log)
        Assert.Contains("while setting date/time.!", log)
        Assert.DoesNotContain("Date/time (GR)", log)
    End Sub

    ''' <summary>Damaged 1_15 blocks around a frame the program would answer at once: no answer, nothing relayed.</summary>
    <Fact>
    Public Sub BadBlocksAreDroppedUnanswered()
        Dim n As Integer = P.DeviceOutput().Length
        Dim m As Integer = LogText("10002.log").Length
        ' The base plaintext is a 3 read, which the program would answer at once. The two clones
        ' differ from it only in their first byte.
        Dim plain() As Byte = Plain1_15(Scramble(Frame(&H33, {})))
        Dim lastOpen() As Byte = CType(plain.Clone(), Byte())
        lastOpen(0) = 15
        Dim badLast() As Byte = CType(plain.Clone(), Byte())
        badLast(0) = &H2A
        ' There are four damaged sends: one extra trailing byte, two altered first bytes, and the
        ' plain data twice over. None of them may get a reply.
        Assert.Null(Send(Crypt(plain, True).Concat({CByte(0)}).ToArray(), 1))
        Assert.Null(Send(Crypt(lastOpen, True), 1))
        Assert.Null(Send(Crypt(badLast, True), 1))
        Assert.Null(Send(Crypt(plain.Concat(plain).ToArray(), True), 1))
        Dim log As String = LogText("10002.log").Substring(m)
        ' The four sends yield three AES errors and one LastAESBlockDone error in 10002.log.
        Assert.Equal(3, Split(log, "DataArrival - AES-Error.!").Length - 1)
        Assert.Equal(1, Split(log, "DataArrival - LastAESBlockDone-Error.!").Length - 1)
        ' The device output length is unchanged, so not a byte was relayed.
        Assert.Equal(n, P.DeviceOutput().Length)
    End Sub

    ''' <summary>A command for another device is not answered here but passed on (the stand-in drops it).</summary>
    <Fact>
    Public Sub OtherDevicesFramesArePassedOn()
        Dim n As Integer = P.DeviceOutput().Length
        Dim m As Integer = LogText("10002.log").Length
        ' Xor 1 flips the lowest bit, so the serial differs from DeviceSNr whatever its value, and
        ' no answer comes back.
        Assert.Null(Ask(Frame(&H33, {}, snr:=DeviceSNr Xor 1), 7))
        Dim log As String = LogText("10002.log").Substring(m)
        Assert.Contains("Error DeviceTyp or DeviceSNr.!", log)
        Assert.Contains("Timeout while waiting for answer", log)
        Assert.Contains("not for this device", P.DeviceOutput().Substring(n))
    End Sub

    ''' <summary>Each inspected command with a wrong data length is passed on and changes nothing.</summary>
    <Fact>
    Public Sub WrongLengthsArePassedOnUntouched()
        Keeping(Sub()
                    Dim n As Integer = P.DeviceOutput().Length
                    Dim m As Integer = LogText("10002.log").Length
                    ' Snapshots of the three tables and of the first ini file, compared after the
                    ' loop.
                    Dim db As String = String.Join("/", Tables.Select(AddressOf Text))
                    Dim ini As String = String.Join(",", Keys.Select(Function(k) SearchIniString(ITT_Inifile, "Settings", k, "")))
                    ' Each length is off: 0 with 5 bytes instead of 6, 3 with 4 instead of 0 or
                    ' 20, K with 6 where 4 and 8 pass, L with 102 instead of 100, P8 with 5
                    ' instead of 6, D with 5 instead of 8.
                    For Each q As Byte() In {Frame(&H30, {1, 2, 3, 4, 5}), Frame(&H33, {0, &H18, &H32, 1}), Frame(&H4B, {24, 12, 25, 1, 1, 1}),
                                             Frame(&H4C, New Byte() {5}.Concat(NoTimes).Concat({CByte(255), CByte(255)}).ToArray()),
                                             Frame(&HD0, {1, 7, 25, 31, 8}), Frame(&H44, {15, 6, 20, 25, 0})}
                        Assert.Equal(Ack(q), Ask(q))
                        Assert.True(DeviceGot(n, q))
                    Next
                    ' One Error datalength line per frame, six in all.
                    Assert.Equal(6, Split(LogText("10002.log").Substring(m), "Error datalength.!").Length - 1)
                    Assert.False(StammNrUpdateDone)
                    Assert.Equal(ini, String.Join(",", Keys.Select(Function(k) SearchIniString(ITT_Inifile, "Settings", k, ""))))
                    Assert.Equal(db, String.Join("/", Tables.Select(AddressOf Text)))
                End Sub)
    End Sub

    ''' <summary>A second L for a zone updates its row; a K whose insert fails leaves none of its rows, and the connection goes on.</summary>
    <Fact>
    Public Sub ZoneUpdatesAndFailedHolidaysRollBack()
        Keeping(Sub()
                    ' The database error for the failed K goes to pelsazo.log, not to 10002.log.
                    Dim n As Integer = LogText("pelsazo.log").Length
                    ' The same L twice, differing only in the fourth byte.
                    For Each rk As Byte In {&H85, &H86}
                        Dim q() As Byte = Frame(&H4C, New Byte() {5, &H20, &H35, rk}.Concat(NoTimes).ToArray())
                        Assert.Equal(Ack(q), Ask(q))
                    Next
                    ' A single row for zone 5, holding the second L's value ending in 06.
                    Assert.Equal("5 03081106" & New String("0"c, 160) & " " & New String("0"c, 96), Text(Tables(1), 5))
                    ' Month 13 in the second group makes its insert fail.
                    Dim bad() As Byte = Frame(&H4B, {24, 12, 25, 1, 1, 13, 26, 2})
                    Assert.Equal(Ack(bad), Ask(bad))
                    ' The table is empty: even the valid first group 24,12,25,1 was not kept.
                    Assert.Equal("", Text(Tables(0)))
                    Assert.Contains("Database error (quadalin.Feiertage)", LogText("pelsazo.log").Substring(n))
                    Dim good() As Byte = Frame(&H4B, {24, 12, 25, 1})
                    ' A valid K right afterwards must succeed, which shows the failure left the
                    ' database connection usable.
                    Assert.Equal(Ack(good), Ask(good))
                    Assert.Equal("1 2025-12-24 1", Text(Tables(0)))
                End Sub)
    End Sub

    ' ---- helpers

    ''' <summary>Runs a test and puts back what the host commands change: flags, SetValidTo, zones, the three tables.</summary>
    Private Sub Keeping(ByVal test As Action)
        ' Snapshot taken before the test; the Finally block restores it even when an assertion
        ' throws.
        Dim done As Boolean = StammNrUpdateDone
        Dim cnt As Integer = ForceStammNrUpdateCnt
        ' SetValidTo and ZzoneDa are cloned and later copied back into the program's own arrays,
        ' so references it holds stay valid. ZZoneMinuten is assigned back whole instead.
        Dim valid() As String = CType(SetValidTo.Clone(), String())
        Dim files() As String = {ITT_Inifile, ITT_Inifile2}
        ' Values are kept per file and per key. A key that reads back empty is deleted on restore
        ' rather than written.
        Dim ini = files.Select(Function(f) Keys.Select(Function(k) SearchIniString(f, "Settings", k, "")).ToArray()).ToArray()
        Dim zones() As Boolean = CType(ZzoneDa.Clone(), Boolean())
        Dim minutes(,,,) As Integer = CType(ZZoneMinuten.Clone(), Integer(,,,))
        ' The rows of each table, ordered by their first column, kept as raw values for
        ' re-insertion.
        Dim saved = Tables.Select(AddressOf Rows).ToArray()
        Try
            ' Tests start with both flags cleared, so they can assert what a command sets.
            StammNrUpdateDone = False
            ForceStammNrUpdateCnt = 0
            test()
        Finally
            StammNrUpdateDone = done
            ForceStammNrUpdateCnt = cnt
            Array.Copy(valid, SetValidTo, valid.Length)
            For f As Integer = 0 To 1
                For k As Integer = 0 To 4
                    If ini(f)(k) = "" Then DeleteIniString(files(f), "Settings", Keys(k)) Else WriteIniString(files(f), "Settings", Keys(k), ini(f)(k))
                Next
            Next
            Array.Copy(zones, ZzoneDa, zones.Length)
            ZZoneMinuten = minutes
            ' Each table is emptied and refilled from the snapshot on one connection. The insert
            ' assumes three columns.
            Using c As OdbcConnection = Db()
                For t As Integer = 0 To Tables.Length - 1
                    Using del As New OdbcCommand("delete from " & Tables(t), c)
                        del.ExecuteNonQuery()
                    End Using
                    For Each v As Object() In saved(t)
                        Using ins As New OdbcCommand("insert into " & Tables(t) & " values (?,?,?)", c)
                            For Each x As Object In v
                                ins.Parameters.AddWithValue("", x)
                            Next
                            ins.ExecuteNonQuery()
                        End Using
                    Next
                Next
            End Using
        End Try
    End Sub

    Private Function DeviceGot(ByVal since As Integer, ByVal q() As Byte) As Boolean
        ' Polls for up to 3 seconds for the frame's hex followed by " (plain)" in output after the
        ' given offset.
        Return ProgramFixture.WaitFor(Function() P.DeviceOutput().Substring(since).Contains(HexOf(q) & " (plain)"), 3)
    End Function

    Private Function LogText(ByVal f As String) As String
        ' ReadWrite sharing lets the log be read while the program holds it open for writing.
        ' Callers cut the text at a length taken earlier.
        Using s As New FileStream(Path.Combine(P.Dir, f), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(s)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>A connection of our own to the ITT database, with the program's data source and login.</summary>
    Private Function Db() As OdbcConnection
        Dim user As String = "", pwd As String = ""
        ' Fills user and password through its ByRef parameters. The caller owns and disposes the
        ' opened connection.
        Get_DOMITTDBA_Login(user, pwd)
        Dim c As New OdbcConnection("DSN=" & ITT_DB_DSN & ";UID=" & user & ";PWD=" & pwd)
        c.Open()
        Return c
    End Function

    Private Function Rows(ByVal table As String) As List(Of Object())
        Dim l As New List(Of Object())
        ' Ordered by the first column, so snapshots and texts compare in a stable order. Each call
        ' opens and closes its own connection.
        Using c As OdbcConnection = Db(), cmd As New OdbcCommand("select * from " & table & " order by 1", c), r As OdbcDataReader = cmd.ExecuteReader()
            Do While r.Read()
                Dim v(r.FieldCount - 1) As Object
                r.GetValues(v)
                l.Add(v)
            Loop
        End Using
        Return l
    End Function

    ''' <summary>The table's rows (or the one whose first field is key) as text: fields by blanks, rows by "|", dates as yyyy-MM-dd.</summary>
    Private Function Text(ByVal table As String, Optional ByVal key As Integer = -1) As String
        ' A key of -1 keeps every row; otherwise the first field is compared as an integer. For
        ' example, row (1, 2025-12-24, 1) becomes "1 2025-12-24 1".
        Return String.Join("|", Rows(table).Where(Function(v) key < 0 OrElse CInt(v(0)) = key).Select(Function(v) String.Join(" ", v.Select(Function(x) If(TypeOf x Is Date, CDate(x).ToString("yyyy-MM-dd"), CStr(x))))))
    End Function

End Class
