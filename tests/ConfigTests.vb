Imports System.IO
Imports System.Reflection
Imports PELSAZO.Tests.ConfigClient

''' <summary>
''' Configuration over UDP 19021 and TCP 19000, through the running form's listeners
''' with real sockets. Every test leaves the program unconfigured, as it found it.
''' </summary>
<Collection("program")>
Public Class ConfigTests
    ''' <summary>
    ''' The shared program fixture; every test drives the same running form through it, so each test
    ''' restores what it changes.
    ''' </summary>
    Private ReadOnly P As ProgramFixture
    Private ReadOnly Ver As String

    ''' <summary>
    ''' The test framework hands in the fixture of the "program" collection, so all these tests
    ''' share one running program.
    ''' </summary>
    Public Sub New(ByVal fixture As ProgramFixture)
        P = fixture
        Dim v As Version = GetType(pelsazoF).Assembly.GetName().Version
        ' Two one-byte characters: the assembly's major and minor version, each cut to its low
        ' byte, for example 4.2 gives Chr(4) & Chr(2) and a major of 260 gives Chr(4).
        Ver = Chr(v.Major And 255) & Chr(v.Minor And 255)
    End Sub

    ' --- UDP 19021 ---

    <Fact>
    Public Sub UdpVersionAnswersIdentity()
        ' The identity answer is "v", the program's five-byte type and serial, the two version
        ' bytes and eleven "0" characters.
        Assert.Equal("v" & PELSAZO_TypSNr5 & Ver & "00000000000", Udp("V"))
    End Sub

    <Fact>
    Public Sub UdpStatusAnswersOnlyWhenTheDeviceAnswers()
        ' D, device type &H3F, serial bytes 12 34 56 78, then two more bytes; the answer echoes
        ' everything after the D and appends the program's type, serial and version.
        Dim req As String = "D" & Chr(&H3F) & Chr(&H12) & Chr(&H34) & Chr(&H56) & Chr(&H78) & "ab"
        Assert.Equal("d" & Mid(req, 2) & PELSAZO_TypSNr5 & Ver, Udp(req))
        ' Pane 1 is the program's log text, where each status request and its return code is
        ' written.
        Assert.Contains("StatusRequest -> 3F.12345678 - rc = 0", P.Pane(1))
        ' No device 3F.12345679 answers: four tries, then silence.
        Assert.Null(Udp("D" & Chr(&H3F) & Chr(&H12) & Chr(&H34) & Chr(&H56) & Chr(&H79) & "ab", 5000))
        ' Split gives one piece more than there are matches, so four failed tries leave five
        ' pieces; the log is read only after Udp has waited out its 5000 ms.
        Assert.Equal(4, Split(P.Pane(1), "StatusRequest -> 3F.12345679 - rc = -").Length - 1)
    End Sub

    <Fact>
    Public Sub UdpIpSettingChangesAddressAndIni()
        ' Taken before any change, so the finally block can put the old address back.
        Dim back As Action = KeepIp()
        ' For an address ending in .10, ip ends in .77 and gw in .254; if the address already ends
        ' in .77, ip ends in .76.
        Dim ip As String = Near(LocalHostIP, 77), gw As String = Near(LocalHostIP, 254)
        Try
            ' P plus the program's type and serial, then twelve bytes: address, mask and gateway,
            ' four bytes each.
            Dim req As String = Pz("P", Ip4(ip) & Ip4("255.255.0.0") & Ip4(gw))
            ' The answer is the request with a lowercase command letter.
            Assert.Equal("p" & Mid(req, 2), Udp(req))
            ' IP_Address4 is set after the three ini lines are written.
            Assert.True(ProgramFixture.WaitFor(Function() IP_Address4 = Ip4(ip), 5))
            ' All three values reach pelsazo.ini in dotted form.
            Assert.Equal({ip, "255.255.0.0", gw}, {P.Ini("IP_Address"), P.Ini("IP_SubnetMask"), P.Ini("IP_Gateway")})
            Assert.Equal(ip, LocalHostIP)
            Dim mask As String = "", g As String = "", mac As String = ""
            ' Read back through GetIPData rather than the ini, so the mask checked is the one
            ' reported for the interface.
            GetIPData(ip, mask, g, mac, "")
            Assert.Equal("255.255.0.0", mask)
        Finally
            ' Runs even when an assertion fails.
            back()
        End Try
    End Sub

    <Fact>
    Public Sub UdpErrorsAreAnsweredOrDropped()
        ' Every error answer is "e", the program's type and serial, and a three-letter code.
        Dim e As String = "e" & PELSAZO_TypSNr5
        ' V takes no data, so a second byte gives LEN.
        Assert.Equal(e & "LEN", Udp("VV"))
        ' Device type &H40 instead of &H3F gives TYP.
        Assert.Equal(e & "TYP", Udp("D" & Chr(&H40) & Chr(&H12) & Chr(&H34) & Chr(&H56) & Chr(&H78) & "ab"))
        Assert.Equal(e & "CMD", Udp("X"))
        ' A last-block header of &H20 or &H10 claims more than fifteen or no payload bytes; the
        ' frame still decodes and is answered with AES.
        Assert.Equal(e & "AES", Udp(StxFrame("V", &H20)))
        Assert.Equal(e & "AES", Udp(StxFrame("V", &H10)))
        ' A one-block frame is 21 bytes: STX, length, 16 encrypted bytes (2 to 17), CRC low byte
        ' at 18, CRC high byte, ETX; flipping bit 0 of byte 18 breaks the CRC, and such a frame
        ' gets no answer.
        Dim f As Byte() = StxFrame("V")
        f(18) = f(18) Xor CByte(1)
        Assert.Null(Udp(f, 1000))
        ' A P for another PELSAZO is ignored without an answer.
        Assert.Null(Udp("P" & Chr(&HCF) & Chr(1) & Chr(2) & Chr(3) & Chr(4) & Ip4("10.0.0.9") & Ip4("255.0.0.0") & Ip4("10.0.0.1"), 1000))
    End Sub

    ' --- TCP 19000 ---

    <Fact>
    Public Sub TcpSessionStagesValuesAndLogoutAppliesThem()
        ' Globals and ini entries that the session and its logout change, saved for the finally
        ' block.
        Dim back As Action = Keep("AESKey16 AESKey32 PSrvIPData PSrvIPData4 PSrvPort PSrvPort2 DeviceSNr DeviceSNr8 DeviceTypSNr5",
                                  "PELSAZO_Key PSrv_IP_Address PSrv_Port DeviceSNr")
        Dim backIp As Action = KeepIp()
        Dim ip As String = Near(LocalHostIP, 78), gw As String = Near(LocalHostIP, 254)
        ' Sixteen characters, one key byte each, including 80, 9F, FF and 0.
        Dim key As String = "0123456789" & Chr(&H80) & Chr(&H9F) & Chr(&HFF) & Chr(0) & "yz"
        ' The first two bytes are the port, high byte first: &H4B * 256 + 1 = 19201, the PSrv_Port
        ' checked below.
        Dim psrv As String = Chr(&H4B) & Chr(&H1) & Chr(0) & "psrv.gateway.example.test"
        ' Device type &H3F and serial 12 34 56 79, which shows up as "12345679" in the ini and in
        ' the status bar.
        Dim dev As String = Chr(&H3F) & Chr(&H12) & Chr(&H34) & Chr(&H56) & Chr(&H79) & Chr(1) & Chr(&H42)
        Dim net As String = Ip4(ip) & Ip4("255.255.255.0") & Ip4(gw)
        HoldTimer2(True)
        Try
            Using c As New ConfigClient(P)
                Assert.Equal(Pz("i"), c.Ask(Pz("I")))
                Assert.Equal(Pz("k", key), c.Ask(Pz("K", key)))
                Assert.Equal(Pz("q", psrv), c.Ask(Pz("Q", psrv)))
                Assert.Equal(Pz("s", dev), c.Ask(Pz("S", dev)))
                Assert.Equal(Pz("t", net), c.Ask(Pz("T", net)))
                ' K, Q, S and T only stage their values: the key is not in the ini before the
                ' logout.
                Assert.Equal("", P.Ini("PELSAZO_Key"))
                ' O with 1 logs out and applies what was staged.
                Assert.Equal(Pz("o", Chr(1)), c.Ask(Pz("O", Chr(1))))
                Assert.True(ProgramFixture.WaitFor(Function() P.Ini("IP_Address") = ip, 5))
                ' Logged out, and the session now speaks with the installed key.
                Assert.Equal(Pz("e", "NOL"), c.Ask(Pz("G")))
            End Using
            ' Each key character as two hex digits: "0" gives "30", Chr(&H80) gives "80", Chr(0)
            ' gives "00", 32 digits in all.
            Dim key32 As String = String.Concat(key.Select(Function(ch) Asc(ch).ToString("X2")))
            ' The ini holds the key encrypted under ELS2Key; decrypted it is the 32-digit hex
            ' form.
            Assert.Equal(key32, AES.Decrypt4_32(P.Ini("PELSAZO_Key"), AES.ELS2Key))
            Assert.Equal(key, AESKey16)
            Assert.Equal({"psrv.gateway.example.test", "19201", "12345679", "255.255.255.0", gw},
                         {P.Ini("PSrv_IP_Address"), P.Ini("PSrv_Port"), P.Ini("DeviceSNr"), P.Ini("IP_SubnetMask"), P.Ini("IP_Gateway")})
            Assert.Equal(ip, LocalHostIP)
            ' After the logout UDP 19021 is closed, so a V gets no answer.
            Assert.True(ProgramFixture.WaitFor(Function() P.Field("_udpSock1") Is Nothing, 5))
            Assert.Null(Udp("V", 1000))
            ' Status bar item 0 shows the new server and port, item 4 the configured device.
            Assert.True(ProgramFixture.WaitFor(Function() P.OnUi(Function() P.Form.stb1.Items(0).Text) = "els4psrv: psrv.gateway.example.test:19201", 5))
            Assert.Equal("acm: 3F.12345679", P.OnUi(Function() P.Form.stb1.Items(4).Text))
        Finally
            ' Globals and ini first, then the address, then UDP and login state, and Timer2 is let
            ' go last.
            back()
            backIp()
            Unconfigured()
            HoldTimer2(False)
        End Try
    End Sub

    <Fact>
    Public Sub TcpPushParameterAndEventModeApplyAtOnceAndO0DropsStaged()
        ' PushParameter and EventMode reach the ini at once, so both are restored there too.
        Dim back As Action = Keep("PushParameter EventMode StammNrDeleteDone", "PushParameter EventMode")
        ' Private form fields that these steps can change, saved and put back by reflection.
        Dim fields As String() = {"CheckElsIttConfig", "LastLogoutTickCount", "InactiveDeviceCount"}
        Dim kept As Object() = fields.Select(Function(f) P.Field(f)).ToArray()
        ' Kept to show that the Q staged below is dropped.
        Dim psrv As String = P.Ini("PSrv_IP_Address")
        Try
            Using c As New ConfigClient(P)
                Assert.Equal(Pz("i"), c.Ask(Pz("I")))
                ' Nine bytes; the program keeps them as eighteen hex digits, "010203040506070889".
                Dim push As String = Chr(1) & Chr(2) & Chr(3) & Chr(4) & Chr(5) & Chr(6) & Chr(7) & Chr(8) & Chr(&H89)
                Assert.Equal(Pz("l", push), c.Ask(Pz("L", push)))
                Assert.Equal({"010203040506070889", "010203040506070889"}, {PushParameter, P.Ini("PushParameter")})
                Assert.Equal(Pz("b", Chr(1)), c.Ask(Pz("B", Chr(1))))
                Assert.True(EventMode)
                Assert.Equal("1", P.Ini("EventMode"))
                ' Port bytes &H0F &HA0, high byte first as in R's answer (4000), then the four
                ' bytes of 10.1.2.3.
                Dim q As String = Chr(&HF) & Chr(&HA0) & Ip4("10.1.2.3")
                Assert.Equal(Pz("q", q), c.Ask(Pz("Q", q)))
                ' O with 0 logs out without applying staged values, so R after it gives NOL and
                ' the server address is unchanged.
                Assert.Equal(Pz("o", Chr(0)), c.Ask(Pz("O", Chr(0))))
                Assert.Equal(Pz("e", "NOL"), c.Ask(Pz("R")))
            End Using
            Assert.Equal(psrv, P.Ini("PSrv_IP_Address"))
            Assert.Equal(psrv, PSrvIPData)
        Finally
            back()
            For i As Integer = 0 To fields.Length - 1
                P.SetField(fields(i), kept(i))
            Next
        End Try
    End Sub

    <Fact>
    Public Sub TcpReadBacksReportTheSettings()
        Dim net As String = Ip4(P.Ini("IP_Address")) & Ip4(P.Ini("IP_SubnetMask")) & Ip4(P.Ini("IP_Gateway"))
        ' An empty PushParameter is read back as nine &HFF bytes.
        Dim pp As String = If(P.Ini("PushParameter") = "", "FFFFFFFFFFFFFFFFFF", P.Ini("PushParameter"))
        ' Eighteen hex digits become nine one-byte characters, "01" to Chr(1) and so on.
        Dim push As String = String.Concat(Enumerable.Range(0, 9).Select(Function(i) Chr(Convert.ToInt32(pp.Substring(2 * i, 2), 16))))
        Dim port As Integer = CInt(P.Ini("PSrv_Port"))
        ' EventMode is bit 1, DeviceConOk bit 2, PSrvConOk bit 4; EventMode and PSrvConOk give 5.
        Dim bits As Integer = If(EventMode, 1, 0) + If(DeviceConOk, 2, 0) + If(PSrvConOk, 4, 0)
        Try
            Using c As New ConfigClient(P)
                ' Command 0 is addressed to the device's type and serial and works without a login
                ' while no key is stored; it answers P with the program's identity and network
                ' settings.
                Assert.Equal("P" & PELSAZO_TypSNr5 & Ver & net & "00000000000", c.Ask("0" & DeviceTypSNr5))
                Assert.Equal(Pz("a", Chr(bits)), c.Ask(Pz("A")))
                Assert.Equal(Pz("u", Ver & "00000000000" & Chr(0) & Chr(0)), c.Ask(Pz("U", Chr(4) & Chr(0))))
                Assert.Equal(Pz("i"), c.Ask(Pz("I")))
                Assert.Equal(Pz("g", Chr(&H3F) & Chr(&H12) & Chr(&H34) & Chr(&H56) & Chr(&H78) & Chr(1) & Chr(&H42)), c.Ask(Pz("G")))
                Assert.Equal(Pz("h", net), c.Ask(Pz("H")))
                Assert.Equal(Pz("j", push), c.Ask(Pz("J")))
                ' Port high byte first: 19201 gives Chr(75) & Chr(1).
                Assert.Equal(Pz("r", Chr(port \ 256) & Chr(port And 255) & Ip4(P.Ini("PSrv_IP_Address"))), c.Ask(Pz("R")))
            End Using
            ' R's address is taken only from a text of four numbers up to 255.
            Assert.Equal({True, False, False}, {IPF.IsIpAddr("10.0.0.255"), IPF.IsIpAddr("10.0.0.256"), IPF.IsIpAddr("10.0.0.-1")})
        Finally
            ' The session logged in and never sent O, so the login is cleared here.
            P.SetField("LoggedIn", False)
        End Try
    End Sub

    <Fact>
    Public Sub TcpElsServerRewritesDataSourceAndTimer2Reconnects()
        ' The ODBC file named by ODBCINI, or .odbc.ini in the home folder; its text is kept and
        ' written back at the end.
        Dim odbc As String = If(Environment.GetEnvironmentVariable("ODBCINI"), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".odbc.ini"))
        Dim text As String = File.ReadAllText(odbc)
        Dim back As Action = Keep("ELS_DB_SERV ELS_DB_HOST ElsConDone ElsConOk Update_ODBC_DSN AESKey16 AESKey32", "ELS_SQLservername ELS_DatabaseHost")
        Dim opened As String = "Connection to database: '" & ELS_DB_SERV & ":els4' opened"
        ' Pieces of the log split at the open message, one more than the times it was written,
        ' compared later to see a new open.
        Dim n As Integer = Split(P.Pane(0), opened).Length
        ' The ELS connection has failed.
        ElsConDone = True
        ElsConOk = False
        Try
            Using c As New ConfigClient(P)
                Assert.Equal(Pz("i"), c.Ask(Pz("I")))
                ' Command 1 is answered with Q and the same data.
                Assert.Equal(Pz("Q", ELS_DB_SERV & ";127.0.0.1"), c.Ask(Pz("1", ELS_DB_SERV & ";127.0.0.1")))
            End Using
            Assert.Equal("127.0.0.1", P.Ini("ELS_DatabaseHost"))
            Assert.True(Update_ODBC_DSN)
            ' Timer2 does this once a key is stored; a TCP exchange in hand keeps its ELS sync steps back.
            Assert.True(ProgramFixture.WaitFor(Function() P.Field("_tcpSocket") Is Nothing, 10))
            ' Set on the UI thread: a stored key lets Timer2 start its ELS work.
            P.OnUi(Function()
                       P.SetField("HandleTcpDataActive", True)
                       AESKey16 = "0123456789abcdef"
                       ' The hex form of the sixteen characters above, "0" as "30" up to "f" as
                       ' "66".
                       AESKey32 = "30313233343536373839616263646566"
                       Return True
                   End Function)
            Assert.True(ProgramFixture.WaitFor(Function() ElsConOk AndAlso Not Update_ODBC_DSN, 10))
            Assert.Matches("\[" & ELS_DB_DSN & "\][^\[]*Servername=127\.0\.0\.1", File.ReadAllText(odbc))
            Assert.True(ProgramFixture.WaitFor(Function() Split(P.Pane(0), opened).Length > n, 5))
        Finally
            ' Globals and form flags restored together on the UI thread.
            P.OnUi(Function()
                       back()
                       P.SetField("HandleTcpDataActive", False)
                       P.SetField("LoggedIn", False)
                       Return True
                   End Function)
            File.WriteAllText(odbc, text)
        End Try
    End Sub

    <Fact>
    Public Sub TcpErrorsAndTheLoginRule()
        Dim e As String = "e" & PELSAZO_TypSNr5
        ' The program's own type with serial 01 02 03 04, which is not its own.
        Dim other As String = Chr(PELSAZO_Typ) & Chr(1) & Chr(2) & Chr(3) & Chr(4)
        Try
            Using c As New ConfigClient(P)
                ' K before a login gives NOL.
                Assert.Equal(e & "NOL", c.Ask(Pz("K", StrDup(16, "k"))))
                Assert.Equal(e & "AES", c.Ask(StxFrame(Pz("A"), &H20)))
                ' A takes no data, so one extra byte gives LEN.
                Assert.Equal(e & "LEN", c.Ask(Pz("A", "x")))
                ' The program's serial with device type &H3F in place of its own type gives TYP.
                Assert.Equal(e & "TYP", c.Ask("A" & Chr(&H3F) & Mid(PELSAZO_TypSNr5, 2)))
                Assert.Equal(e & "SNR", c.Ask("A" & other))
                ' Command 0 with the device type but another serial gives SNR.
                Assert.Equal(e & "SNR", c.Ask("0" & Chr(DeviceTyp) & Chr(1) & Chr(2) & Chr(3) & Chr(4)))
                Assert.Equal(e & "CMD", c.Ask(Pz("Z")))
                Assert.Equal(Pz("i"), c.Ask(Pz("I")))
                Assert.Equal(e & "TYP", c.Ask(Pz("S", Chr(&H40) & Chr(&H12) & Chr(&H34) & Chr(&H56) & Chr(&H78) & Chr(1) & Chr(&H42))))
                ' Changing the byte after the serial from 1 to 2, or the last byte from &H42 to
                ' &H41, gives VAL.
                Assert.Equal(e & "VAL", c.Ask(Pz("S", Chr(&H3F) & Chr(&H12) & Chr(&H34) & Chr(&H56) & Chr(&H78) & Chr(2) & Chr(&H42))))
                Assert.Equal(e & "VAL", c.Ask(Pz("S", Chr(&H3F) & Chr(&H12) & Chr(&H34) & Chr(&H56) & Chr(&H78) & Chr(1) & Chr(&H41))))
            End Using
            ' Once a key is stored, 0 no longer gives the identity.
            Dim back As Action = Keep("AESKey16 AESKey32", "")
            ' Held because a stored key would start Timer2's ELS-ITT sync.
            HoldTimer2(True)
            Try
                AESKey16 = "0123456789abcdef"
                AESKey32 = "30313233343536373839616263646566"
                Using c As New ConfigClient(P)
                    ' With a key stored, command 0 answers NAK.
                    Assert.Equal(e & "NAK", c.Ask("0" & DeviceTypSNr5))
                End Using
            Finally
                back()
                HoldTimer2(False)
            End Try
        Finally
            P.SetField("LoggedIn", False)
        End Try
    End Sub

    ' --- helpers ---

    Private Shared Function Pz(ByVal cmd As String, Optional ByVal data As String = "") As String
        ' Command letter, the program's type and serial, then the data; Pz("I") is six characters.
        Return cmd & PELSAZO_TypSNr5 & data
    End Function

    Private Shared Function Ip4(ByVal ip As String) As String
        Return String.Concat(ip.Split("."c).Select(Function(x) Chr(CInt(x))))
    End Function

    ''' <summary>The address with its last number replaced (another one if it is that already).</summary>
    Private Shared Function Near(ByVal ip As String, ByVal last As Integer) As String
        Dim a As String() = ip.Split("."c)
        a(3) = CStr(If(CInt(a(3)) = last, last - 1, last))
        Return String.Join(".", a)
    End Function

    ''' <summary>Saves program globals and pelsazo.ini entries; the action puts them back.</summary>
    Private Function Keep(ByVal globals As String, ByVal keys As String) As Action
        Dim types As Type() = GetType(pelsazoF).Assembly.GetTypes()
        ' Each name is looked up as a public shared field on the program's types, in assembly
        ' order; the first type that has it is used, and First throws if none has it.
        Dim g As FieldInfo() = globals.Split(" "c).Select(Function(n) types.Select(Function(t) t.GetField(n, BindingFlags.Public Or BindingFlags.Static)).First(Function(f) f IsNot Nothing)).ToArray()
        Dim gv As Object() = g.Select(Function(f) f.GetValue(Nothing)).ToArray()
        ' Empty entries are dropped, so "" saves no ini keys.
        Dim k As String() = keys.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim kv As String() = k.Select(Function(x) P.Ini(x)).ToArray()
        ' Writes back the saved values, globals first, then each key into the Settings section of
        ' ITT_Inifile.
        Return Sub()
                   For i As Integer = 0 To g.Length - 1
                       g(i).SetValue(Nothing, gv(i))
                   Next
                   For i As Integer = 0 To k.Length - 1
                       WriteIniString(ITT_Inifile, "Settings", k(i), kv(i))
                   Next
               End Sub
    End Function

    ''' <summary>Puts this PC's address back through the program's ChangeIP (the WMI stand-in keeps what it is given).</summary>
    Private Function KeepIp() As Action
        Dim ip As String = LocalHostIP, mask As String = "", gw As String = "", mac As String = ""
        ' The current mask, gateway and MAC, read before any test changes them.
        GetIPData(ip, mask, gw, mac, "")
        Dim back As Action = Keep("IP_Address IP_Address4 IP_SubnetMask IP_SubnetMask4 IP_Gateway IP_Gateway4", "IP_Address IP_SubnetMask IP_Gateway")
        Return Sub()
                   ' ChangeIP runs only if the address moved; the saved globals and ini entries
                   ' are restored after it.
                   If LocalHostIP <> ip Then ChangeIP(LocalHostIP, ip, mask, gw, False, "")
                   back()
               End Sub
    End Function

    ''' <summary>A stored key starts Timer2's ELS-ITT sync, which is no part of these jobs: it is held meanwhile.</summary>
    Private Sub HoldTimer2(ByVal hold As Boolean)
        P.OnUi(Function()
                   ' Timer2Busy is set on the UI thread.
                   P.SetField("Timer2Busy", hold)
                   Return True
               End Function)
    End Sub

    ''' <summary>Back to unconfigured after an O 1: UDP 19021 re-opened as the program opens it, logged out.</summary>
    Private Sub Unconfigured()
        P.OnUi(Function()
                   P.SetField("LoggedIn", False)
                   P.SetField("Show_udp19021F", True)
                   ' The listener is started only if the logout closed the socket, then its timer
                   ' and the log panel come back.
                   If P.Field("_udpSock1") Is Nothing Then
                       GetType(pelsazoF).GetMethod("Udp1StartListener", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(P.Form, Nothing)
                   End If
                   CType(P.Field("_udpTimer1"), System.Windows.Forms.Timer).Enabled = True
                   P.Form.sc1.Panel1Collapsed = False
                   NetworkStateChanged = True
                   Return True
               End Function)
    End Sub

End Class
