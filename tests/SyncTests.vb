Imports System.Data.Odbc
Imports System.IO
Imports System.Reflection

''' <summary>
''' ELS to ITT synchronisation: the passes of clsEls4DB called as Timer2 and the event
''' handling call them, against the ELS stand-in database (shipped rows, demo licence) and the ITT
''' database. Each test runs inside a Sync, which puts both databases, the globals the passes set
''' and els4db1 back as they were. The licence check stays in force: its tests are its refusals,
''' and a test of what lies behind it sets the state a passed check leaves (Sync.Passed).
''' </summary>
<Collection("program")>
Public Class SyncTests
    Private ReadOnly P As ProgramFixture
    Private Msg As String

    Public Sub New(ByVal fixture As ProgramFixture)
        P = fixture
    End Sub

    ''' <summary>
    ''' One test's hold: Timer1 and Timer2 are stopped (so a licence stop does not close the
    ''' program), the globals below and every field of els4db1 are kept, every table of both
    ''' databases is copied into a temporary table, and the ITT tables are emptied. Dispose puts
    ''' all of it back.
    ''' </summary>
    Private Class Sync
        Implements IDisposable
        Private Shared ReadOnly Globals As String() = {"KUNDEN_SERIENNR", "KUNDEN_NAME", "KUNDE_BEZ", "MAX_PERSON", "MAX_USER",
            "MAX_MANDANT", "MAX_LESER", "OPTIONEN", "ANLAGEN_NR", "ANLAGEN_NR_ALT", "ELS_LANGUAGE", "FTagKalenderNr", "karte",
            "leser", "gruppe", "ITT_GROUP_ID", "ITT_DEVICE_NR", "ITT_DEVICE_DESC", "OBJECT_PWD", "PRO_TRSCONFIG", "RestartErrorMsg",
            "ElsConOk", "ElsConDone", "ElsCheckAll", "ForceStammNrUpdateCnt", "StammNrUpdateDone", "StammNrDeleteDone", "ZzoneDa",
            "ZZoneMinuten", "ELS_DB_SERV", "ELS_DB_DSN", "ELS_DB_HOST"}
        Private Shared ReadOnly ElsTables As String() = {"ELS_Config", "ELS_VarConfig", "Devices", "Device_Zuordnung",
            "Device_Rechte", "Gruppen", "Stamms_Gruppen", "Stamms", "Zeitzonen", "Feiertage", "Ferientage"}
        Private Shared ReadOnly IttTables As String() = {"ITT_Config", "ITT_VarConfig", "Zeitzonen", "Feiertage", "Ferientage",
            "ITT_Stamms", "DeletedStamms", "TrsProgData"}
        Private ReadOnly P As ProgramFixture
        Private ReadOnly Kept As New Dictionary(Of FieldInfo, Object)
        Private ReadOnly Timers As Boolean()
        Public ReadOnly Els, Itt As OdbcConnection

        Public Sub New(ByVal fixture As ProgramFixture)
            P = fixture
            Timers = P.OnUi(Function()
                                Dim t As Boolean() = {P.Form.Timer1.Enabled, P.Form.Timer2.Enabled}
                                P.Form.Timer1.Enabled = False
                                P.Form.Timer2.Enabled = False
                                Return t
                            End Function)
            Dim asm As Assembly = GetType(pelsazoF).Assembly
            For Each name As String In Globals
                Dim f As FieldInfo = If(asm.GetType("PELSAZO.PELSAZO1").GetField(name), asm.GetType("PELSAZO.DATABASE1").GetField(name))
                Dim v As Object = f.GetValue(Nothing)
                Kept(f) = If(TypeOf v Is Array, CType(v, Array).Clone(), v)
            Next
            For Each f As FieldInfo In GetType(clsEls4DB).GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                Kept(f) = f.GetValue(els4db1)
            Next
            Dim u As String = "", pw As String = ""
            Get_Domtronic_Login(u, pw)
            Els = Open(ELS_DB_DSN, u, pw, "domtronic", ElsTables, False)
            Get_DOMITTDBA_Login(u, pw)
            Itt = Open(ITT_DB_DSN, u, pw, "quadalin", IttTables, True)
        End Sub

        Private Function Open(ByVal dsn As String, ByVal user As String, ByVal pwd As String, ByVal schema As String,
                              ByVal tables As String(), ByVal empty As Boolean) As OdbcConnection
            Dim con As New OdbcConnection("DSN=" & dsn & ";UID=" & user & ";PWD=" & pwd)
            con.Open()
            For Each t As String In tables
                Exec(con, "create temp table s_" & t & " as select * from " & schema & "." & t)
                If empty Then Exec(con, "delete from " & schema & "." & t)
            Next
            Return con
        End Function

        Private Sub Restore(ByVal con As OdbcConnection, ByVal schema As String, ByVal tables As String())
            For Each t As String In tables
                Exec(con, "delete from " & schema & "." & t)
                Exec(con, "insert into " & schema & "." & t & " select * from s_" & t)
            Next
            con.Dispose()
        End Sub

        Private Function Command(ByVal con As OdbcConnection, ByVal sql As String, ByVal values As Object()) As OdbcCommand
            Dim cmd As New OdbcCommand(sql, con)
            For Each v As Object In values
                cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count, v)
            Next
            Return cmd
        End Function

        Public Sub Exec(ByVal con As OdbcConnection, ByVal sql As String, ParamArray values As Object())
            Using cmd As OdbcCommand = Command(con, sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The rows of a query as "a|b;c|d", dates as yyyy-MM-dd HH:mm:ss, NULL as "".</summary>
        Public Function Rows(ByVal con As OdbcConnection, ByVal sql As String, ParamArray values As Object()) As String
            Dim all As New List(Of String)
            Using cmd As OdbcCommand = Command(con, sql, values), r As OdbcDataReader = cmd.ExecuteReader()
                Do While r.Read()
                    Dim cols As New List(Of String)
                    For i As Integer = 0 To r.FieldCount - 1
                        Dim v As Object = r.GetValue(i)
                        cols.Add(If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(v)))
                    Next
                    all.Add(String.Join("|", cols))
                Loop
            End Using
            Return String.Join(";", all)
        End Function

        ''' <summary>
        ''' The state a passed Get_ELS_Config leaves with option bits 8192 + 2048 and this device
        ''' as ELS device 1 in area group 1, once the full pass is done. With moved, the full pass
        ''' goes on instead (ElsCheckAll set) and the ELS persons become 11 to 13, so that it goes
        ''' on after cursor 10 as Timer2 goes on after its first call's four persons.
        ''' </summary>
        Public Sub Passed(Optional ByVal moved As Boolean = False)
            PRO_TRSCONFIG = 1 : ANLAGEN_NR = 171 : ITT_DEVICE_NR = 1 : ITT_GROUP_ID = 1
            ElsCheckAll = moved
            If Not moved Then Return
            For Each t As String In {"Stamms", "Device_Rechte", "Stamms_Gruppen"}
                Exec(Els, "update domtronic." & t & " set StammNr = StammNr + ?", 10)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            P.OnUi(Function()
                       Dim m As String = ""
                       els4db1.els4_DisconnectDomtronic(m)
                       Return els4db1.itt4_DisconnectDOMITTDBA(m)
                   End Function)
            Restore(Els, "domtronic", ElsTables)
            Restore(Itt, "quadalin", IttTables)
            P.OnUi(Function()
                       For Each kv As KeyValuePair(Of FieldInfo, Object) In Kept
                           Dim target As Object = If(kv.Key.IsStatic, Nothing, els4db1)
                           If TypeOf kv.Value Is Array Then
                               Array.Copy(CType(kv.Value, Array), CType(kv.Key.GetValue(target), Array), CType(kv.Value, Array).Length)
                           Else
                               kv.Key.SetValue(target, kv.Value)
                           End If
                       Next
                       P.Form.Timer1.Enabled = Timers(0)
                       P.Form.Timer2.Enabled = Timers(1)
                       Return True
                   End Function)
        End Sub
    End Class

    ''' <summary>els4db1.Check_NextStammNr(n, ...) on the UI thread, as Timer2 calls it.</summary>
    Private Function Pass(ByRef n As Integer, Optional ByVal typ As String = "", Optional ByVal snr As String = "") As Boolean
        Dim k As Integer = n, m As String = ""
        Dim ok As Boolean = P.OnUi(Function() els4db1.Check_NextStammNr(k, m, typ, snr))
        n = k
        Msg = m
        Return ok
    End Function

    ''' <summary>els4db1.Check_ElsIttConfig on the UI thread, as Timer2 calls it after logout.</summary>
    Private Function ConfigCheck() As Boolean
        Dim m As String = ""
        Dim ok As Boolean = P.OnUi(Function() els4db1.Check_ElsIttConfig(m))
        Msg = m
        Return ok
    End Function

    ''' <summary>The rest of a full pass, from cursor 10 (Sync.Passed with moved persons).</summary>
    Private Function FullPass() As Boolean
        Dim n As Integer = 10
        Dim ok As Boolean = Pass(n)
        Assert.Equal(-1, n)
        Return ok
    End Function

    Private Const Persons As String = "select StammNr, Name from quadalin.ITT_Stamms order by 1"

    ' ---- one test a job ----

    <Fact>
    Public Sub ElsFailureTurnsElsConOffUntilTheRewrittenDataSourceOpens()
        Using s As New Sync(P)
            ELS_DB_DSN = "nosuch-els4"
            Dim n As Integer = 1
            Assert.False(Pass(n, "0C", "00000001"))
            Assert.Equal(-1, n)
            Assert.False(ElsConOk)
            Assert.True(ElsConDone)
            Assert.Contains("Connection to database: '" & ITT_DB_START & "' opened...", Msg)
            Assert.Contains("Error opening database: 'nosuch-els4'", Msg)

            ' Timer2 after TCP 1 with a new server: its data source is written, then the probe opens it.
            Dim ini As String = Environment.GetEnvironmentVariable("ODBCINI")
            If ini = "" Then ini = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".odbc.ini")
            Dim before As Byte() = File.ReadAllBytes(ini)
            Try
                ELS_DB_SERV = "synctest"
                ELS_DB_DSN = "synctest-els4"
                ELS_DB_HOST = "localhost:5432"
                Assert.True(CheckOrInsertSQLANY1xDSN(False, "", False))
                n = 1
                Assert.True(Pass(n, "0C", "00000001"))
                Assert.True(ElsConOk)
                Assert.Equal(-1, n)
            Finally
                File.WriteAllBytes(ini, before)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FullPassStopsAtTheDemoLicence()
        Using s As New Sync(P)
            Dim n As Integer = 0
            Assert.False(Pass(n))
            Assert.Equal(-1, n)
            Assert.Equal(Format2(lg(70), "DEMO-VERSION"), RestartErrorMsg)
            Assert.Equal("0-0-0", s.Rows(s.Itt, "select Kunden_SerienNr from quadalin.ITT_Config"))
            Assert.Equal("", s.Rows(s.Itt, Persons))
        End Using
    End Sub

    <Fact>
    Public Sub FullPassGoesOnFromItsCursorAndCopiesPersonsAndTheirProgrammingData()
        Using s As New Sync(P)
            s.Passed(True)
            Assert.True(FullPass())
            Assert.False(ElsCheckAll)
            Assert.Equal("11|00|0C|0000A001|Mueller|0|1;12|01|0C|0000A002|Schmidt|0|2;13|00|0C|0000A003|Visitor|1|1",
                         s.Rows(s.Itt, "select StammNr, StammTyp, TransponderTyp, TransponderSNr, Name, gesperrt, ITT_ZZone " &
                                       "from quadalin.ITT_Stamms order by 1"))
            Assert.Equal("11|1|416;12|1|416;13|1|416",
                         s.Rows(s.Itt, "select StammNr, ProgRequired, length(IntData) from quadalin.TrsProgData order by 1"))
        End Using
    End Sub

    <Fact>
    Public Sub LookupCopiesTheOneTransponder()
        Using s As New Sync(P)
            Dim n As Integer = 1
            Assert.True(Pass(n, "0C", "0000A001"))
            Assert.Equal(1, n)
            Assert.Equal("1|Mueller", s.Rows(s.Itt, Persons))
            n = 1
            Assert.True(Pass(n, "0C", "0000FFFF"))
            Assert.Equal(-1, n)
        End Using
    End Sub

    <Fact>
    Public Sub ChangePassCopiesPersonsChangedSinceTheLastPass()
        Using s As New Sync(P)
            s.Passed()
            ' No person changed since the last pass started, so the first change pass copies none.
            Dim n As Integer = 2
            Assert.True(Pass(n))
            Assert.Equal("", s.Rows(s.Itt, Persons))
            s.Exec(s.Els, "update domtronic.Stamms set Name = ?, LetzteAenderung_am = now() where StammNr = ?", "Mueller-Lang", 1)
            n = 2
            Assert.True(Pass(n))
            Assert.Equal(-1, n)
            Assert.Equal("1|Mueller-Lang", s.Rows(s.Itt, Persons))
        End Using
    End Sub

    <Fact>
    Public Sub ValidityPassWritesProgrammedTimesBackToEls()
        Using s As New Sync(P)
            Dim n As Integer = 1
            Pass(n, "0C", "0000A002")
            s.Exec(s.Itt, "update quadalin.ITT_Stamms set UpdateT1T2 = ?, ITT_ST_T1 = ?, ITT_ST_T2 = ?", 1, #2025-02-01 08:00#, #2027-02-01 18:00#)
            n = 3
            Assert.True(Pass(n))
            Assert.Equal(2, n)
            Assert.Equal("2025-02-01 08:00:00|2027-02-01 18:00:00", s.Rows(s.Els, "select ST_T1, ST_T2 from domtronic.Stamms where StammNr = ?", 2))
            Assert.Equal("0", s.Rows(s.Itt, "select UpdateT1T2 from quadalin.ITT_Stamms"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletePassRemovesPersonsGoneFromEls()
        Using s As New Sync(P)
            Dim n As Integer = 1
            Pass(n, "0C", "0000A003")
            s.Exec(s.Els, "delete from domtronic.Stamms where StammNr = ?", 3)
            n = 4
            Assert.True(Pass(n))
            Assert.Equal(3, n)
            Assert.Equal("", s.Rows(s.Itt, Persons))
            Assert.Equal("0C|0000A003||Visitor|",
                         s.Rows(s.Itt, "select TransponderTyp, TransponderSNr, KartenNr, Name, Vorname from quadalin.DeletedStamms"))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigCheckStopsAtTheDemoLicenceAndAtASerialWithoutADash()
        Using s As New Sync(P)
            Assert.False(ConfigCheck())
            Assert.Equal(Format2(lg(70), "DEMO-VERSION"), RestartErrorMsg)
            Assert.Equal("", s.Rows(s.Itt, "select S1 from quadalin.ITT_VarConfig"))
            Assert.Equal("", s.Rows(s.Itt, "select ZeitzonenNr from quadalin.Zeitzonen"))
            s.Exec(s.Els, "update domtronic.ELS_Config set kunden_seriennr = ?", "00AB1234")
            Assert.False(ConfigCheck())
            Assert.Equal("Error in customer serial number.! (00AB1234)", RestartErrorMsg)
            Assert.Equal("", s.Rows(s.Itt, "select S1 from quadalin.ITT_VarConfig"))
        End Using
    End Sub

    ' ---- the rules the passes rest on ----

    <Fact>
    Public Sub ProgrammingDataFollowsPersonTypeLockAndTransponderKind()
        Using s As New Sync(P)
            s.Passed(True)
            ' Type 05 has no SetValidTo entry of its own and uses entry 0.
            s.Exec(s.Els, "update domtronic.Stamms set StammTyp = ? where StammNr = ?", "05", 12)
            ' Person 11 is no programmable transponder (ST_S2 not -1); person 13 is blocked.
            s.Exec(s.Els, "update domtronic.Stamms set ST_S2 = ? where StammNr = ?", 0, 11)
            Assert.True(FullPass())
            Assert.Equal("12|05", s.Rows(s.Itt, "select StammNr, StammTyp from quadalin.ITT_Stamms where StammNr = ?", 12))
            Assert.Equal("12|1;13|0", s.Rows(s.Itt, "select StammNr, case when IntData = ? then 0 else 1 end " &
                                                  "from quadalin.TrsProgData order by 1", New String("0"c, 416)))
        End Using
    End Sub

    <Fact>
    Public Sub LookupKeepsOtherPersonsButTheFullPassDropsThoseNotInEls()
        Using s As New Sync(P)
            ' After a restart, before the first full pass is done, events look persons up.
            s.Passed(True)
            For Each snr As String In {"0000A001", "0000A002", "0000A003"}
                Dim n As Integer = 1
                Assert.True(Pass(n, "0C", snr))
            Next
            Assert.Equal("11|Mueller;12|Schmidt;13|Visitor", s.Rows(s.Itt, Persons))

            ' Type 47 is skipped, so its row falls in a gap; rows after the last person go too.
            s.Exec(s.Els, "update domtronic.Stamms set TransponderTyp = ? where StammNr = ?", "47", 12)
            s.Exec(s.Itt, "insert into quadalin.ITT_Stamms (StammNr, StammTyp, TransponderTyp, TransponderSNr, Name, gesperrt, " &
                          "Gueltig_von, Gueltig_bis, ITT_ZZone, LastChanged) values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                   20, "00", "0C", "0000B009", "Stray", 0, Now, Now, 0, Now)
            Assert.True(FullPass())
            Assert.Equal("11|Mueller;13|Visitor", s.Rows(s.Itt, Persons))
        End Using
    End Sub

    <Fact>
    Public Sub ValidityPassLeavesNewerElsStartsAndReportsGonePersons()
        Using s As New Sync(P)
            For Each snr As String In {"0000A001", "0000A002", "0000A003"}
                Dim k As Integer = 1
                Pass(k, "0C", snr)
            Next
            s.Exec(s.Els, "update domtronic.Stamms set ST_T1 = ? where StammNr = ?", #2025-06-01#, 1)
            s.Exec(s.Els, "delete from domtronic.Stamms where StammNr = ?", 3)
            s.Exec(s.Itt, "update quadalin.ITT_Stamms set UpdateT1T2 = ?, ITT_ST_T1 = ?, ITT_ST_T2 = ?", 1, #2025-01-01#, #2026-01-01#)
            StammNrDeleteDone = False
            Dim n As Integer = 3
            Assert.True(Pass(n))
            Assert.True(StammNrDeleteDone)
            Assert.Equal("1|2025-06-01 00:00:00|;2|2025-01-01 00:00:00|2026-01-01 00:00:00",
                         s.Rows(s.Els, "select StammNr, ST_T1, ST_T2 from domtronic.Stamms order by 1"))
            Assert.Equal("0;0;0", s.Rows(s.Itt, "select UpdateT1T2 from quadalin.ITT_Stamms"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletedTransponderIsLoggedOnceAndForgottenWhenItComesBack()
        Using s As New Sync(P)
            Dim n As Integer = 1
            Pass(n, "0C", "0000A003")
            s.Exec(s.Els, "delete from domtronic.Stamms where StammNr = ?", 3)
            ' A transponder logged already: the second log is a duplicate key, which the pass accepts.
            s.Exec(s.Itt, "insert into quadalin.DeletedStamms values (?, ?, null, ?, null, now())", "0C", "0000A003", "Earlier")
            n = 4
            Assert.True(Pass(n))
            Assert.Equal("Earlier", s.Rows(s.Itt, "select Name from quadalin.DeletedStamms"))
            s.Exec(s.Els, "insert into domtronic.Stamms select * from s_Stamms where StammNr = ?", 3)
            n = 1
            Assert.True(Pass(n, "0C", "0000A003"))
            Assert.Equal("", s.Rows(s.Itt, "select Name from quadalin.DeletedStamms"))
            Assert.Equal("3|Visitor", s.Rows(s.Itt, Persons))
        End Using
    End Sub

    <Fact>
    Public Sub AreasWithDevicesButNoGroupIdGetTheNextFreeOne()
        Using s As New Sync(P)
            s.Passed()
            ' Area 2 lost its ID; area 4 holds ID 1 and device 3; area 5 has no devices.
            s.Exec(s.Els, "update domtronic.Devices set DX_S4 = null where DeviceNr = ?", 2)
            s.Exec(s.Els, "insert into domtronic.Devices values (?, ?, null, ?, ?, ?), (?, ?, null, ?, ?, null)",
                   4, "FF", "Area side", 1, 1, 5, "FF", "Area empty", 1)
            s.Exec(s.Els, "update domtronic.Device_Zuordnung set HandheldNr = ? where DeviceNr = ?", 4, 3)
            ' The lookup builds the person's programming data, which first gives areas their IDs.
            Dim n As Integer = 1
            Assert.True(Pass(n, "0C", "0000A001"))
            Assert.Equal("2|2;4|1;5|", s.Rows(s.Els, "select DeviceNr, DX_S4 from domtronic.Devices where DeviceTyp = ? order by 1", "FF"))
        End Using
    End Sub

End Class
