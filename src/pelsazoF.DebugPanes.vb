' Routes debug text into three rich text panes and their log files, marshalling to the UI thread
' when needed. DisplayDebugMsg splits a multi-line message and passes each non-blank line to
' AddToRtb0. Each AddToRtb method drops text while cancelling or outside debug mode unless forced.
' Outside debug mode, forced text goes only to that pane's log file. Otherwise it trims the pane
' when it grows long, appends a timestamped, coloured line and also logs it.
Option Compare Text

Imports PELSAZO.PELSAZO1
Imports PELSAZO.GlobalFuncs
Imports skwsock4.winsock

Partial Public Class pelsazoF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets handlers in this class bind to these socket events with Handles clauses.
    ''' </summary>
    Private WithEvents udpSock1 As skwsock4.winsock
    Private WithEvents udpSock2 As skwsock4.winsock
    Private WithEvents tcpListenerSocket As skwsock4.winsock
    Private WithEvents tcpSocket As skwsock4.winsock


#Region "Delegates/events"
    ''' <summary>
    ''' Enabling always resets Interval to 100 ms first. Disabling only stops the timer.
    ''' </summary>
    Private Property ComTimerEnabled() As Boolean
        Get
            Return comTimer.Enabled
        End Get
        Set(ByVal value As Boolean)
            If value Then
                comTimer.Interval = 100
                comTimer.Enabled = True
            Else
                comTimer.Enabled = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' DebugMsg is ByRef and is cleared once shown, so the caller's buffer is consumed. A blank or
    ''' whitespace-only message is left unchanged. The lock keeps the lines of concurrent messages
    ''' from interleaving.
    ''' </summary>
    Private Sub DisplayDebugMsg(ByRef DebugMsg As String, ByVal WriteLogFileAnyway As Boolean)
        SyncLock DisplayDebugMsgLock
            If Trim(DebugMsg) <> "" Then
                ' Only CRLF splits the message, so text joined by a bare LF stays on one pane
                ' line. Empty and whitespace-only pieces are skipped below.
                Dim lines() As String = Split(DebugMsg, vbCrLf, -1, CompareMethod.Binary)
                For i As Integer = 0 To UBound(lines)
                    If Trim(lines(i)) <> "" Then
                        AddToRtb0(lines(i), Color.DarkViolet, WriteLogFileAnyway)
                    End If
                Next
                DebugMsg = ""
            End If
        End SyncLock
    End Sub ' DisplayDebugMsg

    Private Sub AddToRtb0(ByVal txt As String, ByVal SelCol As Color, ByVal WriteLogFileAnyway As Boolean)
        If CancelProgram Then Exit Sub
        If Not DO_DEBUGMODE AndAlso Not WriteLogFileAnyway Then Exit Sub 'if in debugmode write even if DO_DEBUGMODE=False
        ' Off the UI thread, the method re-enters itself through Invoke with the same arguments
        ' and blocks until the UI thread has finished.
        If rtb0.InvokeRequired Then
            Dim d As New AddRtbCallback0(AddressOf AddToRtb0)
            Me.Invoke(d, New Object() {txt, SelCol, WriteLogFileAnyway})
        Else
            ' Outside debug mode, forced text reaches pelsazo.log only and never the pane.
            If Not DO_DEBUGMODE AndAlso WriteLogFileAnyway Then
                WriteLogFile(AppDir & "pelsazo.log", txt)
                Exit Sub
            End If
            ' Past 60000 characters the start is cut up to the first LF found from position 20000.
            ' For example, 61000 characters with an LF at 20040 leaves 40960 characters, starting
            ' on a line boundary. With no LF there, the pane is emptied. The pane is hidden during
            ' the cut, and ReadOnly is set back to True afterwards.
            Dim i As Integer = Len(rtb0.Text)
            If i > 60000 Then
                rtb0.Visible = False
                rtb0.ReadOnly = False
                Dim j As Integer = InStr(20000, rtb0.Text, vbLf)
                If j > 0 Then
                    rtb0.SelectionStart = 0
                    rtb0.SelectionLength = j
                    rtb0.SelectedText = ""
                Else
                    rtb0.Text = ""
                End If
                i = Len(rtb0.Text)
                rtb0.SelectionStart = i
                rtb0.ReadOnly = True
                rtb0.Visible = True
            End If
            ' Each SelectedText insert takes the current SelectionColor, so the timestamp is black
            ' and the text uses SelCol. The trailing LF is what the trim search relies on.
            rtb0.SelectionStart = rtb0.Text.Length
            rtb0.SelectionColor = Color.Black
            rtb0.SelectedText = TimeString & ": "
            rtb0.SelectionStart = rtb0.Text.Length
            rtb0.SelectionColor = SelCol
            rtb0.SelectedText = txt & vbLf
            WriteLogFile(AppDir & "pelsazo.log", txt)
        End If
    End Sub ' AddToRtb0

    ''' <summary>
    ''' Same flow as AddToRtb0, applied to rtb1 with 19021.log.
    ''' </summary>
    Private Sub AddToRtb1(ByVal txt As String, ByVal SelCol As Color, ByVal WriteLogFileAnyway As Boolean)
        If CancelProgram Then Exit Sub
        If Not DO_DEBUGMODE AndAlso Not WriteLogFileAnyway Then Exit Sub 'if in debugmode write even if DO_DEBUGMODE=False
        If rtb1.InvokeRequired Then
            Dim d As New AddRtbCallback1(AddressOf AddToRtb1)
            Me.Invoke(d, New Object() {txt, SelCol, WriteLogFileAnyway})
        Else
            ' Forced text outside debug mode goes only to 19021.log.
            If Not DO_DEBUGMODE AndAlso WriteLogFileAnyway Then
                WriteLogFile(AppDir & "19021.log", txt)
                Exit Sub
            End If
            Dim i As Integer = Len(rtb1.Text)
            If i > 60000 Then
                rtb1.Visible = False
                rtb1.ReadOnly = False
                Dim j As Integer = InStr(20000, rtb1.Text, vbLf)
                If j > 0 Then
                    rtb1.SelectionStart = 0
                    rtb1.SelectionLength = j
                    rtb1.SelectedText = ""
                Else
                    rtb1.Text = ""
                End If
                i = Len(rtb1.Text)
                rtb1.SelectionStart = i
                rtb1.ReadOnly = True
                rtb1.Visible = True
            End If
            rtb1.SelectionStart = rtb1.Text.Length
            rtb1.SelectionColor = Color.Black
            rtb1.SelectedText = TimeString & ": "
            rtb1.SelectionStart = rtb1.Text.Length
            rtb1.SelectionColor = SelCol
            rtb1.SelectedText = txt & vbLf
            WriteLogFile(AppDir & "19021.log", txt)
        End If
    End Sub ' AddToRtb1

    ''' <summary>
    ''' Same flow as AddToRtb0, applied to rtb2 with 10002.log.
    ''' </summary>
    Private Sub AddToRtb2(ByVal txt As String, ByVal SelCol As Color, ByVal WriteLogFileAnyway As Boolean)
        If CancelProgram Then Exit Sub
        If Not DO_DEBUGMODE AndAlso Not WriteLogFileAnyway Then Exit Sub 'if in debugmode write even if DO_DEBUGMODE=False
        If rtb2.InvokeRequired Then
            Dim d As New AddRtbCallback2(AddressOf AddToRtb2)
            Me.Invoke(d, New Object() {txt, SelCol, WriteLogFileAnyway})
        Else
            If Not DO_DEBUGMODE AndAlso WriteLogFileAnyway Then
                WriteLogFile(AppDir & "10002.log", txt)
                Exit Sub
            End If
            Dim i As Integer = Len(rtb2.Text)
            If i > 60000 Then
                rtb2.Visible = False
                rtb2.ReadOnly = False
                ' Same 60000/20000 trim as the other panes. When no LF follows position 20000, the
                ' whole pane is cleared.
                Dim j As Integer = InStr(20000, rtb2.Text, vbLf)
                If j > 0 Then
                    rtb2.SelectionStart = 0
                    rtb2.SelectionLength = j
                    rtb2.SelectedText = ""
                Else
                    rtb2.Text = ""
                End If
                i = Len(rtb2.Text)
                rtb2.SelectionStart = i
                rtb2.ReadOnly = True
                rtb2.Visible = True
            End If
            rtb2.SelectionStart = rtb2.Text.Length
            rtb2.SelectionColor = Color.Black
            rtb2.SelectedText = TimeString & ": "
            rtb2.SelectionStart = rtb2.Text.Length
            rtb2.SelectionColor = SelCol
            rtb2.SelectedText = txt & vbLf
            WriteLogFile(AppDir & "10002.log", txt)
        End If
    End Sub ' AddToRtb2

#End Region

End Class ' pelsazoF
