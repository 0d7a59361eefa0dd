' Drives a full-screen touchscreen form with four display areas: an info line, a middle message
' area with an idle spinner, an error line with a restart button, and a language flag picker. Info
' messages are packed into one string and handed to a background thread. That thread holds a lock
' while it shows the text through Invoke, waits and clears it. The lbl2.Tag flag ("1" busy, "0"
' free) and WaitValue tell the one-second Timer1 when it may show the clock and animate the
' spinner. Timer2 and Timer10 poll tick-count deadlines kept by lbl3Timer and xTimer10 to clear
' the middle message and to close the flag list.
#Region "Option"
Option Strict On
Option Explicit On
Option Infer Off
#End Region
#Region "Imports"
Imports System.Threading
#End Region
Public Class touchscreenF

#Region "InfoMsg-ThreadMethode"
    'SetInfoLabel!!!
    Delegate Sub AddInfoMsgCallback(ByVal InfoMsg As String, ByVal FontHeight As Integer)

    ''' <summary>
    ''' Runs on the UI thread; a call from another thread re-enters itself through Invoke. Height 8
    ''' gives small, left-aligned black text. Height 14 keeps whatever style lbl2 already has. Every
    ''' other height, including the default 24 and 0, gives the large, centred blue style.
    ''' </summary>
    Private Sub AddInfoMsg(ByVal InfoMsg As String, ByVal FontHeight As Integer)

        If CancelProgram Then 'Programm wird beendet...
            Exit Sub
        End If

        If lbl2.InvokeRequired Then

            Dim d As New AddInfoMsgCallback(AddressOf AddInfoMsg)
            Me.Invoke(d, New Object() {InfoMsg, FontHeight})

        Else
            Select Case FontHeight
                Case 8
                    Me.lbl2.Font = Me.lblx8.Font
                    lbl2.TextAlign = ContentAlignment.MiddleLeft
                    lbl2.ForeColor = System.Drawing.Color.Black
                Case 14 'Standard-Ausgabe
                Case Else
                    Me.lbl2.Font = Me.lblx14.Font
                    lbl2.TextAlign = ContentAlignment.MiddleCenter
                    lbl2.ForeColor = System.Drawing.Color.Blue
            End Select
            Me.lbl2.Text = InfoMsg
        End If
    End Sub

    Dim InfoThreadLock As New Object                 '-lock für touchscreenF_AddInfoMsg
    Dim InfoThread As Thread
    ''' <summary>
    ''' Read by Timer1 as a countdown of ticks during which the clock must not overwrite lbl2.
    ''' </summary>
    Dim WaitValue As Integer                         'Lock für touch-Anzeige...
    ''' <summary>
    ''' Set while a message waits forever; SetInfoLabel then ignores every new request.
    ''' </summary>
    Dim TimeoutInfinite As Boolean                   'gesperrt...

    Protected Sub InfoThreadExec(ByVal xpara As Object) 'Format:  Zeichen 1..8 = Durationzeit (hex), Zeichen 9..10 = FontHeight (hex), ab Zeichen 11 = Infotext
        If CancelProgram Then
            Exit Sub
        End If
        ' The lock lets only one thread show a message at a time; threads started by later
        ' SetInfoLabel calls wait here until the current message has been cleared.
        SyncLock InfoThreadLock
            If Not CancelProgram Then
                Dim xpara2 As String
                Dim xDurationTime As Integer
                Dim xFontHeight As Integer
                Dim xInfoText As String

                xpara2 = CStr(xpara)
                xDurationTime = valHexStrI(Microsoft.VisualBasic.Left(xpara2, 8))
                xFontHeight = valHexStrI(Mid(xpara2, 9, 2))
                xInfoText = Mid(xpara2, 11)

                ' Tag "1" stops Timer1 from writing the date and time over the message while it is
                ' shown.
                Me.lbl2.Tag = "1"

                Call Me.AddInfoMsg(xInfoText, xFontHeight)

                TimeoutInfinite = False

                ' A duration that decodes to -1 sleeps this thread for good, so the message stays
                ' and the lock is never released.
                If xDurationTime = -1 Then 'Infinite-Modus
                    TimeoutInfinite = True
                    Thread.Sleep(System.Threading.Timeout.Infinite)

                Else
                    ' Waits in 100 ms steps, rounding up to the next multiple of 100. For example,
                    ' 250 sleeps three times (250, 150, 50, then -50). A duration of 0 or less
                    ' clears the message at once.
                    While xDurationTime > 0
                        Thread.Sleep(100)
                        xDurationTime = xDurationTime - 100
                    End While

                End If

                ' Clearing with height 0 falls into Case Else, so a small message is followed by
                ' the large blue style again. Clearing with height 14 leaves the style unchanged.
                If xFontHeight = 8 Then
                    Call AddInfoMsg("", 0)
                Else
                    Call AddInfoMsg("", 14)
                End If


                ' Makes Timer1 skip its clock update for two more ticks before the time reappears.
                WaitValue = 2
                Me.lbl2.Tag = "0"
            End If

            DoEvents()

        End SyncLock

    End Sub

#End Region

#Region "lbl3Timer"
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Mode 1 stores the current tick and the wait in msec. Mode 2 returns True once that wait has
    ''' passed, otherwise the default False; every other mode returns False. Example: armed at tick
    ''' 1000 with 3000, a check at 2500 gives False (1500 &lt; 3000), and a check at 4200 gives
    ''' True.
    ''' </summary>
    Private Function lbl3Timer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
        Static lbl3_Wait As Integer, lbl3_WaitCounter As Integer

        Select Case mode
            Case 1 're-set timer 
                lbl3_Wait = Get_TickCount()
                lbl3_WaitCounter = msec
            Case 2 'Test waiting...
                Dim lbl3_xTimer As Integer
                lbl3_xTimer = Get_TickCount()

                ' A start tick later than the current tick is taken as a counter wrap and counts
                ' as expired.
                If lbl3_Wait > lbl3_xTimer Then  'Null-Pointer-Überlauf!
                    GoTo lbl3_xTimer_OK

                ElseIf ((lbl3_xTimer - lbl3_Wait) < lbl3_WaitCounter) Then
                    Exit Function

                End If

lbl3_xTimer_OK:
                ' Zeroing the wait means later mode-2 checks return True at once until mode 1 arms
                ' it again.
                lbl3_WaitCounter = 0
                lbl3Timer = True

        End Select

    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

#End Region

    Public Sub SetInfoLabel(ByVal xinfo As String, ByVal xduration As Integer, Optional ByVal FontHeight As Integer = 24)
        ' While a message is held indefinitely, new info requests are dropped without starting a
        ' thread.
        If TimeoutInfinite Then Exit Sub

        ' Packs duration, font height and text in the layout that InfoThreadExec unpacks. Each
        ' call starts its own background thread, and the field keeps only the newest one.
        Dim t As Object = hex0(xduration, 8) + hex0(FontHeight, 2) + xinfo
        InfoThread = New Thread(AddressOf Me.InfoThreadExec)

        'Entgültig...
        InfoThread.IsBackground = True
        InfoThread.Start(t)

    End Sub

    ''' <summary>
    ''' The text stays in lbl3 until Timer2, polling every 500 ms, finds that xduration has passed,
    ''' so it may linger up to about half a second longer.
    ''' </summary>
    Public Sub SetMiddleLabel(ByVal xinfo As String, ByVal xduration As Integer, ByVal DisplayProgressBar As Boolean, ByVal xColor As System.Drawing.Color)

        Me.lbl3.ForeColor = xColor
        Me.lbl3.Text = (xinfo + vbCrLf)
        Me.lbl3.Image = lbl3x0.Image

        ' Arms the deadline before Timer2 starts, so the first tick does not test an old value.
        lbl3Timer(xduration, 1) 'Werte einstellen

        Me.Timer2.Interval = 500
        Me.Timer2.Enabled = True

        If DisplayProgressBar Then 'Sollbreite sichtbar machen...
            Me.pb1.MarqueeAnimationSpeed = 25
            Me.pb1.Style = ProgressBarStyle.Marquee
            Me.pb1.ForeColor = System.Drawing.Color.Tomato
            Me.pb1.Visible = True

        ElseIf Me.pb1.Visible Then
            Me.pb1.Visible = False
            DoEvents()
            Me.pb1.Style = ProgressBarStyle.Blocks
            Me.pb1.Value = 0

        End If

        DoEvents()

    End Sub

    ''' <summary>
    ''' A non-empty message also beeps. The restart button is captioned with lg(72) because
    ''' btn1_Click recognises a restart request by that caption.
    ''' </summary>
    Public Sub SetErrorLabel(ByVal ErrorMsg As String, ByVal DisplayOkButton As Boolean, ByVal DisplayRestartButton As Boolean)

        lbl4.Text = ErrorMsg
        If Not ErrorMsg = "" Then
            Beep()
        End If
        If DisplayRestartButton Then
            btn1.Text = lg(72)
            btn1.Visible = True
            btn1.Focus()
        End If

    End Sub

    Private Sub Load_Images()

        ' A missing or unreadable image file is skipped, and the label keeps its previous image.
        On Error Resume Next


        If DENY_VALNONO Then
            lbl1.ForeColor = Color.DarkBlue
            lbl1.Image = Image.FromFile(AppDir & "Deny_PNG\800x70.PNG")
            lbl3.Image = Image.FromFile(AppDir & "Deny_PNG\800x418-x0.PNG")
            lbl3x0.Image = Image.FromFile(AppDir & "Deny_PNG\800x418-x0.PNG")
            lbl3x1.Image = Image.FromFile(AppDir & "Deny_PNG\800x418-x1.PNG")
            lbl3x2.Image = Image.FromFile(AppDir & "Deny_PNG\800x418-x2.PNG")
            lbl3x4.Image = Image.FromFile(AppDir & "Deny_PNG\800x418-x4.PNG")
            lbl3x5.Image = Image.FromFile(AppDir & "Deny_PNG\800x418-x5.PNG")

        Else
            lbl1.ForeColor = Color.Red
            Dim xx_PG As String
            ' Only codes 2–4 have their own image folder; codes 1, 5, 6 and any other value load
            ' the "GR" images. '#' in the path template is handed to using1S together with the
            ' folder code.
            Select Case xLG_PG
                Case 2 : xx_PG = "UK"
                Case 3 : xx_PG = "NL"
                Case 4 : xx_PG = "FR"
                Case Else : xx_PG = "GR"
            End Select

            lbl1.Image = Image.FromFile(AppDir & using1S("DOM_PNG\#\800x70.PNG", xx_PG))
            lbl3.Image = Image.FromFile(AppDir & using1S("DOM_PNG\#\800x418-x0.PNG", xx_PG))
            lbl3x0.Image = Image.FromFile(AppDir & using1S("DOM_PNG\#\800x418-x0.PNG", xx_PG))
            lbl3x1.Image = Image.FromFile(AppDir & using1S("DOM_PNG\#\800x418-x1.PNG", xx_PG))
            lbl3x2.Image = Image.FromFile(AppDir & using1S("DOM_PNG\#\800x418-x2.PNG", xx_PG))
            lbl3x4.Image = Image.FromFile(AppDir & using1S("DOM_PNG\#\800x418-x4.PNG", xx_PG))
            lbl3x5.Image = Image.FromFile(AppDir & using1S("DOM_PNG\#\800x418-x5.PNG", xx_PG))

            On Error GoTo 0
        End If

    End Sub

    Private Sub touchscreenF_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        Me.Timer1.Interval = 1000
        Me.Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Sets up the titles, cleared labels, images and current-language flag. It then picks window
    ''' or kiosk mode and finally raises touchscreenF_loaded, which Disposed clears again.
    ''' </summary>
    Private Sub touchscreenF_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = XXX_ITT

        'LAZY BUGFIX (hide FALSE border-line, when close program with alt-f4)
        If Not DO_DEBUGMODE Then
            Me.BackColor = Color.White
        End If

        Me.lbl1.Text = XXX_ITT
        Me.lbl2.Text = ""
        Me.lbl3.Text = ""
        Me.lbl4.Text = ""

        Call Load_Images()

        Select Case xLG_PG
            Case 2 : Me.picXX.Image = Me.picUK.Image : lblPicXX.Text = "English"
            Case 3 : Me.picXX.Image = Me.picNL.Image : lblPicXX.Text = "Nederlands"
            Case 4 : Me.picXX.Image = Me.picFR.Image : lblPicXX.Text = "Français"
            Case 5 : Me.picXX.Image = Me.picSP.Image : lblPicXX.Text = "Español"
            Case 6 : Me.picXX.Image = Me.picIT.Image : lblPicXX.Text = "Italiano"
            Case Else : Me.picXX.Image = Me.picGR.Image : lblPicXX.Text = "Deutsch"
        End Select
        ' The Tag keeps the current language name so the label can be restored after the flag list
        ' has replaced its text.
        lblPicXX.Tag = lblPicXX.Text

        Me.Left = 0
        Me.Top = 0

        ' Window mode is kept only if the working area is wider than 800 pixels; otherwise the
        ' form runs maximised and topmost.
        If DO_WINDOWMODE Then DO_WINDOWMODE = My.Computer.Screen.WorkingArea.Width > 800

        If DO_DEBUGMODE OrElse DO_WINDOWMODE Then   'Debug-Modus
            Me.TopMost = False
            If DO_WINDOWMODE Then
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
                Me.ControlBox = True
                Me.MinimizeBox = True
            End If
        Else                                        'Praxis-Modus...
            Me.TopMost = True
            Me.WindowState = FormWindowState.Maximized
            Me.Cursor.Dispose()
        End If

        touchscreenF_loaded = True

    End Sub

    Private Sub touchscreenF_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Until CancelProgram is set, every close is cancelled. With Scroll Lock on or in window
        ' mode, the close instead raises CancelProgramRequest. Once CancelProgram is true, the
        ' timers stop and the most recent info thread is aborted if it is still running.
        If Not CancelProgram Then
            If My.Computer.Keyboard.ScrollLock OrElse DO_WINDOWMODE Then
                CancelProgramRequest = True
            End If
            e.Cancel = True
        Else
            Me.Timer1.Enabled = False
            Me.Timer2.Enabled = False
            If Not (Me.InfoThread Is Nothing) Then
                If Me.InfoThread.IsAlive Then
                    Me.InfoThread.Abort()
                End If
                InfoThread = Nothing
            End If

        End If

    End Sub

    Private Sub touchscreenF_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        touchscreenF_loaded = False

    End Sub

    Private Sub btn1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn1.Click

        ' Acts only when the caption is the restart text set by SetErrorLabel.
        If Me.btn1.Text = lg(72) Then    'Internal "lg-Restart"
            Me.btn1.Enabled = False
            DoEvents()
            CancelProgramRequest = True
            RestartRequired = True
        End If

    End Sub

    ''' <summary>
    ''' Runs every second. When lbl3, lbl4, Timer2 and lbl2 are all idle, it steps the spinner
    ''' through states 0–5: states 0 and 3 show the ready text for 6 ticks, and states 1, 2, 4 and 5
    ''' show an image for 3 ticks, giving a 24-tick cycle. It then updates the clock unless
    ''' WaitValue or a busy info message blocks it.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        'xLG_PG (1...6): 1=Deutsch, 2=English, 3=Holland, 4=French, 5=Espanol, 6=italiano

        Static spinx As Integer, xcur As String = "lbl3.Image", xx As Integer

        If Not AESKey32 = "" Then 'sonst: Programm wird beendet

            ' The ready text is written by this timer itself, so it is removed first; otherwise it
            ' would make the area look busy and stop the cycle.
            If Me.lbl3.Text = lg(79) Then   'bereit..(=1170)
                Me.lbl3.Text = ""
            End If

            If Me.lbl3.Text = "" AndAlso Me.lbl4.Text = "" AndAlso Me.Timer2.Enabled = False AndAlso CStr(Me.lbl2.Tag) = "0" Then

                xcur = "lbl3x.Image"

                Select Case spinx
                    Case 1 : Me.lbl3.Image = Me.lbl3x1.Image 'Wartezeichen 1 anzeigen
                    Case 2 : Me.lbl3.Image = Me.lbl3x2.Image 'Wartezeichen 2 anzeigen
                    Case 4 : Me.lbl3.Image = Me.lbl3x4.Image 'Wartezeichen 4 anzeigen
                    Case 5 : Me.lbl3.Image = Me.lbl3x5.Image 'Wartezeichen 5 anzeigen
                    Case Else '0, 3
                        xcur = "lbl3.Image"
                        Me.lbl3.ForeColor = System.Drawing.Color.Brown
                        Me.lbl3.Text = lg(79) 'bereit..(=1170)
                        Me.lbl3.Image = Me.lbl3x0.Image 'Kein Wartezeichen anzeigen
                End Select

                xx += 1
                Dim xcount As Integer
                If spinx = 0 OrElse spinx = 3 Then
                    xcount = 6
                Else
                    xcount = 3
                End If
                ' Example: in state 0, xcount is 6, so ticks 1–5 stay in state 0 and tick 6 moves
                ' to state 1 and resets xx.
                If xx Mod xcount = 0 Then
                    xx = 0 : spinx += 1
                End If

                If spinx > 5 Then
                    spinx = 0
                End If

                ' Brings the current-language flag back once the area is idle, but not while the
                ' full flag list (picGR visible) is open.
                If ShowLanguageFlag AndAlso Not (Me.picXX.Visible) Then
                    Me.picXX.Visible = Not (Me.picGR).Visible
                    Me.lblPicXX.Visible = Me.picXX.Visible OrElse Me.picGR.Visible
                End If

            Else
                ' xcur records which image was set, so the blank image is written only once when
                ' the area becomes busy.
                If Not xcur = "lbl3.Image" Then
                    xcur = "lbl3.Image"
                    Me.lbl3.Image = Me.lbl3x0.Image
                End If
                ' Snaps the cycle back to the start of its current half (state 0 or 3), so the
                ' animation restarts cleanly after the area is busy.
                If spinx >= 3 Then
                    spinx = 3
                Else
                    spinx = 0
                End If
                xx = 0

                If ShowLanguageFlag AndAlso Me.picXX.Visible Then
                    Me.picXX.Visible = False
                    Me.lblPicXX.Visible = False
                End If


            End If

        End If


        'Init OK (Set=0)
        If WaitValue > 0 Then
            WaitValue -= 1
            Exit Sub
            'Ausgabe-Sperre aufheben...
        ElseIf CStr(Me.lbl2.Tag) = "0" Then 'Zeit-Anzeige
            Me.lbl2.Text = TagDatumZeit(True)

        End If

    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        ' Clears the middle message once the deadline set by SetMiddleLabel has passed, and stops
        ' polling.
        If lbl3Timer(0, 2) Then
            Me.Timer2.Enabled = False
            Me.lbl3.Text = ""
            Me.lbl3.Image = Me.lbl3x0.Image

        End If

    End Sub

#Region "SelectLanguage (picXX_click)"
    ''' <summary>
    ''' Opens the list of all six flags and arms a 10-second deadline. Timer10 checks it every 100
    ''' ms and closes the list if no flag is chosen.
    ''' </summary>
    Private Sub picXX_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picXX.Click

        Me.picGR.Visible = True
        Me.picFR.Visible = True
        Me.picNL.Visible = True
        Me.picUK.Visible = True
        Me.picSP.Visible = True
        Me.picIT.Visible = True
        Me.picXX.Visible = False
        Me.lblPicXX.Text = Space(16) + "Deutsch Français Nederlands English Español Italiano"
        xTimer10(10000, 1)
        Me.Timer10.Interval = 100
        Me.Timer10.Enabled = True

    End Sub

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Works the same way as lbl3Timer, but keeps its own static deadline for the flag list.
    ''' </summary>
    Private Function xTimer10(ByVal msec As Integer, ByVal mode As Integer) As Boolean
        Static xTimer10_Wait As Integer, xTimer10_WaitCounter As Integer
        Select Case mode
            Case 1 're-set timer 
                xTimer10_Wait = Get_TickCount()
                xTimer10_WaitCounter = msec
            Case 2 'Test waiting...
                Dim curTime As Integer
                curTime = Get_TickCount()
                If xTimer10_Wait > curTime Then  'Null-Pointer-Überlauf!
                    GoTo ExitTimer_xTimer10_OK
                ElseIf ((curTime - xTimer10_Wait) < xTimer10_WaitCounter) Then
                    Exit Function
                End If
ExitTimer_xTimer10_OK:
                xTimer10_WaitCounter = 0
                xTimer10 = True
        End Select
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub Timer10_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer10.Tick
        If xTimer10(0, 2) Then

            Me.picGR.Visible = False
            Me.picFR.Visible = False
            Me.picNL.Visible = False
            Me.picUK.Visible = False
            Me.picSP.Visible = False
            Me.picIT.Visible = False
            Me.lblPicXX.Visible = False

            ' Puts the language name saved in the Tag back into the label that showed the list of
            ' names.
            Me.lblPicXX.Text = CStr(Me.lblPicXX.Tag)
            Me.Timer10.Enabled = False

        End If
    End Sub

    Private Sub Load_Language(ByVal LG_xx As Integer)
        ' Re-arming with 1 ms makes the next Timer10 tick close the flag list. The loop pumps
        ' messages until that tick has disabled the timer.
        xTimer10(1, 1)
        While Me.Timer10.Enabled
            DoEvents()
        End While
        ' Picking the current language only restores the label, with no reload.
        If xLG_PG = LG_xx Then
            Me.lblPicXX.Text = CStr(Me.lblPicXX.Tag)
        Else
            Dim LgExt As String

            xLG_PG = LG_xx

            Select Case xLG_PG
                Case 2
                    Me.picXX.Image = Me.picUK.Image
                    Me.lblPicXX.Text = "English"
                    LgExt = "UK"
                Case 3
                    Me.picXX.Image = Me.picNL.Image
                    Me.lblPicXX.Text = "Nederlands"
                    LgExt = "NL"
                Case 4
                    Me.picXX.Image = Me.picFR.Image
                    Me.lblPicXX.Text = "Français"
                    LgExt = "FR"
                Case 5
                    Me.picXX.Image = Me.picSP.Image
                    Me.lblPicXX.Text = "Español"
                    LgExt = "SP"
                Case 6
                    Me.picXX.Image = Me.picIT.Image
                    Me.lblPicXX.Text = "Italiano"
                    LgExt = "IT"
                Case Else
                    Me.picXX.Image = Me.picGR.Image
                    Me.lblPicXX.Text = "Deutsch"
                    LgExt = "GR"
            End Select

            ' Saves the choice in both ini files and reloads the language texts and images for the
            ' new code.
            WriteIniString(ITT_Inifile, "Settings", "Language", LgExt)
            WriteIniString(ITT_Inifile2, "Settings", "Language", LgExt)

            LoadTextFile(LCase(AppDir & "pelsazo.lg"), LgExt, MAX_SZ)

            Me.Load_Images()

            ' Clearing lbl3 removes the ready text in the old language. Timer1 compares against
            ' the new lg(79), so an old text left in place would no longer match and would block
            ' the spinner.
            Me.lbl3.Text = ""
            Me.lblPicXX.Tag = Me.lblPicXX.Text

        End If
        Me.picXX.Visible = True
        Me.lblPicXX.Visible = True
    End Sub

    ''' <summary>
    ''' Each flag passes its language code (1–6) to Load_Language.
    ''' </summary>
    Private Sub picGR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picGR.Click
        Me.Load_Language(1)
    End Sub
    Private Sub picUK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picUK.Click
        Me.Load_Language(2)
    End Sub
    Private Sub picNL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picNL.Click
        Me.Load_Language(3)
    End Sub
    Private Sub picFR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picFR.Click
        Me.Load_Language(4)
    End Sub
    Private Sub picSP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picSP.Click
        Me.Load_Language(5)
    End Sub
    Private Sub picIT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picIT.Click
        Me.Load_Language(6)
    End Sub
#End Region

End Class
