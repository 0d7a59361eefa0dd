Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Public Class pelsazoF
	Inherits System.Windows.Forms.Form

#Region "Delegate-Objects (declarations)"

	Public Delegate Sub AddRtbCallback0(ByVal txt As String, ByVal SelCol As System.Drawing.Color, ByVal WriteLogFileAnyway As Boolean)
	Public Delegate Sub AddRtbCallback1(ByVal txt As String, ByVal SelCol As System.Drawing.Color, ByVal WriteLogFileAnyway As Boolean)
	Public Delegate Sub AddRtbCallback2(ByVal txt As String, ByVal SelCol As System.Drawing.Color, ByVal WriteLogFileAnyway As Boolean)
	Public Delegate Sub AddRtbCallback3(ByVal txt As String, ByVal SelCol As System.Drawing.Color, ByVal WriteLogFileAnyway As Boolean)

	Public Delegate Sub AddTxt2Callback(ByVal txt As String, ByVal xduration As Integer, ByVal FontHeight As Integer)
	Public Delegate Sub AddTxt3Callback(ByVal txt As String, ByVal xduration As Integer, ByVal DisplayProgressBar As Boolean, ByVal xColor As System.Drawing.Color)
#End Region

#Region "tcpListener"

	''' <summary>
	''' Runs on every tick but does the listener check at most once per 5-second slot of the clock
	''' minute. It stays off for good once CancelProgram is set.
	''' </summary>
	Private Sub tcpListenerTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tcpListenerTimer.Tick
        ' Twelve flags, one per 5-second slot: seconds 0..59 \ 5 gives 0..11.
        Static TcpCheckArray(11) As Boolean
		Static Busy As Boolean

		If PELSAZO1.CancelProgram Then
			tcpListenerTimer.Enabled = False
			Exit Sub
		End If

		' 1. TcpSocket	with ConnectionFileHandling
		' 2. TcpListenerSocket with confirmation request if format differs from expected format. (If it comes to ITT data receiption, 
		'    there is a check afterwards for validity, ItsMe (i.e. correct lot number etc.), 
		'    and of course there is the CheckSum checking for every received line of text
		' 3. TcpClientDialogSocket (only relevant at startup and when in progress lists are distributed to ITT client computers

		If Busy OrElse CloseTcpListenerRequired Then Exit Sub
		' Static Busy skips any tick that arrives while an earlier one is still inside this
		' handler.
		Busy = True

		If tcpSocket IsNot Nothing AndAlso TcpCheckConnectionDurationTimer(0, 2) Then
			AddToRtb3("tcpSocket - Connection cancelled (Duration > 5s)", Color.DarkViolet, False) ' Don't translate
			tcpSocket.xClose()
			tcpSocket = Nothing
		End If

		' The last two characters of TimeString are the seconds, e.g. 37 \ 5 = slot 7.
		Dim Slot As Integer = CInt(Microsoft.VisualBasic.Right(TimeString, 2)) \ 5 ' i.e. every 5 seconds
		If Not TcpCheckArray(Slot) Then
			' Entering a new slot clears all the others, so the same slot fires again next minute.
			Array.Clear(TcpCheckArray, 0, TcpCheckArray.Length)
			TcpCheckArray(Slot) = True
			If tcpListenerSocket.SocketState <> skwsock4.winsock.SocketStateEnum.Listening Then
				If tcpListenerSocket.SocketState <> skwsock4.winsock.SocketStateEnum.Closed Then tcpListenerSocket.xClose()
				tcpListenerSocket = Nothing
				' tcp19000_Error is True when the restart returns False.
				tcp19000_Error = Not TcpStartListener()
			End If
		End If

		Busy = False
	End Sub
#End Region 'tcpListener

End Class
