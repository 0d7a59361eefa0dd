Imports System.IO
Imports System.Reflection

''' <summary>
''' The windows: the language dialog, the touchscreen's language flags, the
''' debug window's log panes and status panels, and the rule that closing waits for the start.
''' </summary>
<Collection("program")>
Public Class WindowTests
    ''' <summary>
    ''' The shared fixture of the "program" collection. Every test here drives the one program
    ''' instance it holds, so each test puts back whatever it changes.
    ''' </summary>
    Private ReadOnly P As ProgramFixture

    ''' <summary>
    ''' xUnit passes the collection fixture in and builds this class again for each test. So the
    ''' copy and chmod repeat every time, and File.Copy is allowed to overwrite.
    ''' </summary>
    Public Sub New(ByVal fixture As ProgramFixture)
        P = fixture
        ' The Notepad stand-in where Shell finds it, as start.sh puts it: executable, in the
        ' program folder, under both names the program calls it by.
        Dim np As String = Path.Combine(P.Dir, "notepad.exe")
        ' On Linux file names are case-sensitive, so the capitalised name is a separate file and
        ' must exist on its own.
        File.Copy(np, Path.Combine(P.Dir, "Notepad.exe"), True)
        ' Waits for chmod to exit, so both files are executable before any test makes the program
        ' start them.
        Process.Start("chmod", "+x """ & np & """ """ & Path.Combine(P.Dir, "Notepad.exe") & """").WaitForExit()
    End Sub

    ''' <summary>The ids of the processes whose command line contains text.</summary>
    Friend Shared Function Pids(ByVal text As String) As List(Of Integer)
        ' Reads /proc so it can match on the full command line. cmdline separates arguments with
        ' NUL bytes, which become spaces, so "notepad.exe <path>" matches as one string.
        Dim r As New List(Of Integer)
        For Each d As String In Directory.GetDirectories("/proc")
            Dim pid As Integer
            ' Only folders with numeric names are processes. The test host's own process is left
            ' out, so it is never returned or killed.
            If Integer.TryParse(Path.GetFileName(d), pid) AndAlso pid <> Process.GetCurrentProcess().Id Then
                Try
                    ' A process can exit between the listing and the read, which raises
                    ' IOException. That process is then simply left out.
                    If File.ReadAllText(d & "/cmdline").Replace(ChrW(0), " ").Contains(text) Then r.Add(pid)
                Catch ex As IOException
                End Try
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' A process that is already gone makes GetProcessById throw ArgumentException, which is
    ''' ignored, so stale ids from Pids are harmless.
    ''' </summary>
    Friend Shared Sub Kill(ByVal pids As List(Of Integer))
        For Each pid As Integer In pids
            Try
                Process.GetProcessById(pid).Kill()
            Catch ex As ArgumentException
            End Try
        Next
    End Sub

    ''' <summary>Raises the event (Click, DoubleClick) of a control or status panel.</summary>
    Private Shared Function Raise(ByVal target As Object, ByVal name As String) As Boolean
        ' Runs the protected OnClick or OnDoubleClick method through reflection, so the program's
        ' own handlers fire as for a user event. The Boolean result lets it be used inside P.OnUi,
        ' which takes a function.
        target.GetType().GetMethod("On" & name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {EventArgs.Empty})
        Return True
    End Function

    Private Function ScrollLock() As Boolean
        ' Reads the keyboard state on the UI thread, through the same My.Computer.Keyboard
        ' property the program uses.
        Return P.OnUi(Function() Global.PELSAZO.My.MyProject.Computer.Keyboard.ScrollLock)
    End Function

    ''' <summary>Presses Scroll Lock on the display and waits until the program sees the state.</summary>
    Private Sub PressScrollLock(ByVal turnsOn As Boolean)
        ' xdotool sends the key to the X display. The poll then waits up to 5 seconds until the
        ' toggle reads turnsOn, so the next double-click sees it.
        Process.Start("xdotool", "key Scroll_Lock").WaitForExit()
        Assert.True(ProgramFixture.WaitFor(Function() ScrollLock() = turnsOn, 5))
    End Sub

    ''' <summary>Runs the language dialog as pelsazoF_Load does, choosing radio n and OK.</summary>
    Private Function ChooseLanguage(ByVal n As Integer) As DialogResult
        ' Shown fires after the modal loop starts, so choosing radio n and clicking OK there
        ' closes the dialog from inside ShowDialog. The Using disposes the form afterwards.
        Return P.OnUi(Function()
                          Using f As New languageF
                              AddHandler f.Shown, Sub()
                                                      f.optLg(CShort(n)).Checked = True
                                                      f.cmdOk.PerformClick()
                                                  End Sub
                              Return f.ShowDialog()
                          End Using
                      End Function)
    End Function

    <Fact>
    Public Sub LanguageDialogStoresChosenLanguageAndLoadsItsTexts()
        ' Saves the language number for the Finally. A radio index is one less than the resulting
        ' xLG_PG: radio 3 gives 4 and "FR".
        Dim was As Integer = xLG_PG
        Try
            Assert.Equal(DialogResult.OK, ChooseLanguage(3))
            Assert.Equal(4, xLG_PG)
            Assert.Equal("FR", P.Ini("Language"))
            ' The choice must land both in the fixture's ini and in the file at ITT_Inifile2.
            Assert.Equal("FR", SearchIniString(ITT_Inifile2, "Settings", "Language", ""))
            Assert.Equal("Programme démarré", lg(7))
        Finally
            ' Choosing radio was - 1 is the reverse of the +1 above, so the old language comes
            ' back.
            ChooseLanguage(was - 1)
        End Try
        Assert.Equal(was, xLG_PG)
    End Sub

    <Fact>
    Public Sub FlagClickSwitchesEveryTextAtOnce()
        ' The touchscreen form is already open in the test host. lbl3 is not public, so it is read
        ' through reflection and its text saved for the Finally.
        Dim ts As touchscreenF = Application.OpenForms.OfType(Of touchscreenF)().First()
        Dim flags() As PictureBox = {ts.picGR, ts.picUK, ts.picNL, ts.picFR, ts.picSP, ts.picIT}
        Dim lbl3 As Label = CType(GetType(touchscreenF).GetProperty("lbl3", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ts), Label)
        Dim was As Integer = xLG_PG
        Dim middle As String = P.OnUi(Function() lbl3.Text)
        Try
            ' Clicking picXX shows all six flags. Clicking one flag then hides them all and shows
            ' its language name in lblPicXX.
            P.OnUi(Function() Raise(ts.picXX, "Click"))
            Assert.True(P.OnUi(Function() flags.All(Function(f) f.Visible)))
            P.OnUi(Function() Raise(ts.picIT, "Click"))
            Assert.Equal("Italiano", P.OnUi(Function() ts.lblPicXX.Text))
            Assert.False(P.OnUi(Function() flags.Any(Function(f) f.Visible)))
            Assert.Equal("IT", P.Ini("Language"))
            Assert.Equal("IT", SearchIniString(ITT_Inifile2, "Settings", "Language", ""))
            Assert.Equal("Programma avviato", lg(7))
            Assert.Equal("Pronto", lg(79))
        Finally
            P.OnUi(Function()
                       ' flags is ordered like the language numbers, so flags(was - 1) restores
                       ' the earlier language. picXX, lblPicXX and lbl3 are then reset by hand.
                       Raise(flags(was - 1), "Click")
                       ts.picXX.Visible = False
                       ts.lblPicXX.Visible = False
                       lbl3.Text = middle
                       Return True
                   End Function)
        End Try
        Assert.Equal(was, xLG_PG)
    End Sub

    <Fact>
    Public Sub PaneDoubleClickShowsItsLogInNotepad()
        ' The expected command line: lowercase notepad.exe with the log of rtb2, in AppDir.
        Dim shown As String = "notepad.exe " & AppDir & "10002.log"
        Try
            P.OnUi(Function() Raise(P.Form.rtb2, "DoubleClick"))
            ' Exactly one matching process must appear within 10 seconds. The Finally kills it, so
            ' later tests find none.
            Assert.True(ProgramFixture.WaitFor(Function() Pids(shown).Count = 1, 10))
        Finally
            Kill(Pids(shown))
        End Try
    End Sub

    <Fact>
    Public Sub FirstStatusPanelOpensSettingsOnlyWithScrollLock()
        ' The settings panel runs the capitalised Notepad.exe name, which is why the constructor
        ' provides both names.
        Dim shown As String = "Notepad.exe " & AppDir & "pelsazo.ini"
        Try
            P.OnUi(Function() Raise(P.Form._stb2_Panel0, "DoubleClick"))
            ' Without Scroll Lock the double-click must start nothing, checked at once.
            Assert.Empty(Pids(shown))
            PressScrollLock(True)
            P.OnUi(Function() Raise(P.Form._stb2_Panel0, "DoubleClick"))
            Assert.True(ProgramFixture.WaitFor(Function() Pids(shown).Count = 1, 10))
        Finally
            ' Scroll Lock is a display-wide toggle, so it is turned off again whatever the
            ' outcome.
            If ScrollLock() Then PressScrollLock(False)
            Kill(Pids(shown))
        End Try
    End Sub

    ''' <summary>Clicks the button of the open message box.</summary>
    Private Sub Answer(ByVal text As String)
        ' Polls up to 10 seconds, on the UI thread, for a visible button with this text on any
        ' open form, and clicks it. Returning whether one was found ends the wait.
        Assert.True(ProgramFixture.WaitFor(Function() P.OnUi(Function()
                                                                 Dim b As Button = Application.OpenForms.Cast(Of Form)() _
                                                                     .SelectMany(Function(f) f.Controls.OfType(Of Button)()) _
                                                                     .FirstOrDefault(Function(x) x.Text = text AndAlso x.Visible)
                                                                 If b IsNot Nothing Then b.PerformClick()
                                                                 Return b IsNot Nothing
                                                             End Function), 10))
    End Sub

    Private Sub Timer1(ByVal enabled As Boolean)
        ' Invoke runs the change on the program's UI thread and returns only when it is done.
        P.Form.Invoke(New MethodInvoker(Sub() P.Form.Timer1.Enabled = enabled))
    End Sub

    <Fact>
    Public Sub SecondStatusPanelClearsKeyAndEventModeAndRestarts()
        Dim key As String = P.Ini("PELSAZO_Key"), mode As String = P.Ini("EventMode")
        ' The timer is stopped for the test and started again in the Finally.
        Timer1(False)
        Try
            ' Stores a 32-character key so that there is one to clear.
            WriteIniString(ITT_Inifile, "Settings", "PELSAZO_Key", StrDup(32, "A"))
            PressScrollLock(True)
            ' This uses BeginInvoke, not OnUi. The double-click opens modal message boxes that
            ' would block a waiting call, so Answer clicks them from the test thread.
            P.Form.BeginInvoke(New MethodInvoker(Sub() Raise(P.Form._stb2_Panel1, "DoubleClick")))
            ' The OK box comes first, then the Yes confirmation, and the answers must follow that
            ' order.
            Answer("OK")
            Answer("Yes")
            Assert.True(ProgramFixture.WaitFor(Function() RestartRequired, 10))
            Assert.True(CancelProgramRequest)
            Assert.Equal("", P.Ini("PELSAZO_Key"))
            Assert.Equal("0", P.Ini("EventMode"))
        Finally
            ' Both flags are cleared, so the fixture's program keeps running for the other tests.
            CancelProgramRequest = False
            RestartRequired = False
            WriteIniString(ITT_Inifile, "Settings", "PELSAZO_Key", key)
            ' If EventMode was absent before, it is deleted again rather than written as an empty
            ' value.
            If mode = "" Then DeleteIniString(ITT_Inifile, "Settings", "EventMode") Else WriteIniString(ITT_Inifile, "Settings", "EventMode", mode)
            If ScrollLock() Then PressScrollLock(False)
            Timer1(True)
        End Try
    End Sub

    <Fact>
    Public Sub CloseIsRefusedUntilStartHasFinished()
        ' Marks the start as unfinished, so the program's close handling must refuse the close.
        P.SetField("FormShownDone", False)
        Try
            P.OnUi(Function()
                       P.Form.Close()
                       Return True
                   End Function)
            Assert.False(CancelProgram)
            Assert.True(P.OnUi(Function() P.Form.Visible AndAlso Not P.Form.IsDisposed))
        Finally
            ' Set back in any case, so the program accepts a close again.
            P.SetField("FormShownDone", True)
        End Try
    End Sub

End Class

''' <summary>
''' The program as its own process, started the way start.sh starts it, from a fresh folder with the
''' shipped pelsazo.ini (no key stored). These run outside the "program" collection, when its
''' program in the test host is not running.
''' </summary>
Public Class WindowProcessTests
    Implements IDisposable

    ''' <summary>
    ''' A fixed temp folder, deleted and rebuilt by the constructor before each test.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "pelsazo-windows")
    ''' <summary>
    ''' Every process started through Start, so Dispose can kill whatever is still running.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)

    Public Sub New()
        ' Copies the built program but not its log, ini and dat files, so the run starts without
        ' earlier state.
        Dim bin As String = Path.GetDirectoryName(GetType(pelsazoF).Assembly.Location)
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Directory.CreateDirectory(Dir)
        For Each f As String In Directory.GetFiles(bin)
            If Not {".log", ".ini", ".dat"}.Contains(Path.GetExtension(f)) Then File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        Dim repo As String = bin
        ' Walks up from bin until src/pelsazo.ini is found. The loop has no other exit.
        Do Until File.Exists(Path.Combine(repo, "src", "pelsazo.ini"))
            repo = Path.GetDirectoryName(repo)
        Loop
        File.Copy(Path.Combine(repo, "src", "pelsazo.ini"), Path.Combine(Dir, "pelsazo.ini"))
    End Sub

    Private Function Start(ByVal exe As String, ByVal args As String, Optional ByVal output As Boolean = False) As Process
        ' The working directory is the fresh folder. XCOMM_PORT1 and XCOMM_PORT2 point at comA and
        ' comB inside it.
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .WorkingDirectory = Dir, .RedirectStandardOutput = output}
        psi.EnvironmentVariables("XCOMM_PORT1") = Dir & "/comA"
        psi.EnvironmentVariables("XCOMM_PORT2") = Dir & "/comB"
        Dim p As Process = Process.Start(psi)
        Started.Add(p)
        Return p
    End Function

    ''' <summary>xdotool with the given arguments; its output, or "" after 60 seconds.</summary>
    Private Function Xdo(ByVal args As String) As String
        Dim p As Process = Start("xdotool", args, True)
        ' search --sync waits until a window appears, so this timeout keeps a missing window from
        ' hanging the test.
        If Not p.WaitForExit(60000) Then p.Kill()
        Return p.StandardOutput.ReadToEnd().Trim()
    End Function

    <Fact>
    Public Sub EscOnLanguageDialogEndsWithExitCode1()
        Dim prog As Process = Start("mono", Path.Combine(Dir, "pelsazo.exe"))
        Dim dialog As String = Xdo("search --sync --onlyvisible --name ""Select language""")
        ' The window id from search is passed to windowfocus, so Escape reaches the dialog itself.
        Xdo("windowfocus --sync " & dialog & " key Escape")
        Assert.True(prog.WaitForExit(20000))
        Assert.Equal(1, prog.ExitCode)
    End Sub

    <Fact>
    Public Sub RestartButtonStartsProgramAgain()
        For Each p As String In {"A", "B"}
            ' socat links each comX path to a devX pseudo-terminal. Nothing listens on the dev
            ' side.
            Start("socat", "pty,raw,echo=0,link=" & Dir & "/com" & p & " pty,raw,echo=0,link=" & Dir & "/dev" & p)
        Next
        Dim prog As Process = Start("mono", Path.Combine(Dir, "pelsazo.exe"))
        ' %1 is the first window search found. Return accepts the dialog with its current choice.
        Xdo("search --sync --onlyvisible --name ""Select language"" windowfocus --sync %1 key Return")
        ' No device answers, so its serial stays unknown: the touchscreen shows the restart
        ' button (lg(72) of the shipped language GR).
        Dim button As String = Xdo("search --sync --onlyvisible --name ""^Neustart$""")
        ' Outside debug mode the debug window stays hidden.
        Assert.True(ProgramFixture.WaitFor(Function() Xdo("search --onlyvisible --name ""^PELSAZO \("" ") = "", 10))
        ' Clicks 10 pixels inside the button's window.
        Xdo("mousemove --window " & button & " 10 10 click 1")
        Assert.True(prog.WaitForExit(30000))
        ' The first process must end with 0, and exactly one new pelsazo.exe from this folder must
        ' then run.
        Assert.Equal(0, prog.ExitCode)
        Assert.True(ProgramFixture.WaitFor(Function() WindowTests.Pids(Dir & "/pelsazo.exe").Count = 1, 10))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The restarted program was not started through Start, so it is found by command line.
        ' Everything still running from Started is killed afterwards.
        WindowTests.Kill(WindowTests.Pids(Dir & "/pelsazo.exe"))
        For Each p As Process In Started
            If Not p.HasExited Then p.Kill()
        Next
    End Sub

End Class
