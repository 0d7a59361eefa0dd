' Holds the shared state of a partial class: fixed UDP and TCP port numbers, form timers, thread
' references, temporary device and network values, alive-interval constants and many status flags.
' The constructor only calls InitializeComponent, so no field below is set beyond its initializer
' until other members assign it.
Option Strict On
Option Explicit On
Option Infer Off

Imports skwsock4
Imports skwcomm4
Imports System.Threading 'Required for Thread
Imports System.Text 'Required for ASCIIEncoding
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.Ports

Partial Public Class pelsazoF
#Region "Declarations"

    ''' <summary>
    ''' The names of the udp19021_Error, udp10002_Error and tcp19000_Error flags below repeat these
    ''' same port values.
    ''' </summary>
    Private Const udpConnectPort1 As Integer = 19021
    Private Const udpConnectPort2 As Integer = 10002
    Private Const tcpConnectPort As Integer = 19000

    Private udp2Data As String = ""

    ''' <summary>
    ''' Windows Forms timers raise Tick on the UI thread that runs the message loop, and WithEvents
    ''' lets Handles clauses bind to these instances.
    ''' </summary>
    Private WithEvents udpTimer1 As New System.Windows.Forms.Timer
    Private WithEvents udpTimer2 As New System.Windows.Forms.Timer
    Private WithEvents comTimer As New System.Windows.Forms.Timer
    Private WithEvents tcpListenerTimer As New System.Windows.Forms.Timer
    Private WithEvents tcpListenerCloseTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Holds no data, so it can only serve as a SyncLock target.
    ''' </summary>
    Private DisplayDebugMsgLock As New Object

    ''' <summary>
    ''' These stay Nothing until a Thread instance is assigned, so calling Start before that fails.
    ''' </summary>
    Private SendThread As Thread
    Private SendThread2 As Thread
    Private RecvThread As Thread
    Private RecvThread2 As Thread

    Private tmpAESKey16 As String = ""
    Private tmpAESKey32 As String = ""
    Private tmpDeviceSNr As Integer
    Private tmpPSrvIPData As String = ""
    Private tmpPSrvPort As Integer
    Private tmpIP_Address As String = ""
    Private tmpIP_SubnetMask As String = ""
    Private tmpIP_Gateway As String = ""

    Private tmpDeviceTyp As Byte
    Private tmpDialogTyp2 As String = ""
    Private tmpRS232Para2 As String = ""

    ''' <summary>
    ''' Values are in milliseconds: 30000 is 30 seconds, 5000 is 5 seconds and 120000 is 2 minutes.
    ''' </summary>
    Private Const ALIVE_INTERVAL_30 As Integer = 30000
    Private Const ALIVE_INTERVAL_5 As Integer = 5000
    Private Const ALIVE_INTERVAL_120 As Integer = 120000
    ''' <summary>
    ''' Starts at 0 until assigned, as do the other Integer fields; Boolean fields start at False.
    ''' </summary>
    Private PSrvAliveInterval As Integer

    Private LastSendFailedData As String = ""
    Private LastSendFailedTime As String = ""
    Private LastLogoutTickCount As Integer

    Private TempEventDataHex As String = ""
    Private FullEventBlockReceivedTick As Integer

    Private InactiveDeviceCount As Integer

    Private LastSendFlag As Integer
    Private LastStat1 As Integer
    Private LastStat2 As Integer

    Private LoggedIn As Boolean
    Private CheckForMsg As Integer
    Private CloseTcpListenerRequired As Boolean

    Private InitProgramOk As Boolean
    Private DoEventCmdAnyway As Boolean

    Private TempEventDataExists As Boolean
    Private RestartComStatusThread As Boolean
    Private RestartComStatusThread2 As Boolean
    Private UpdateTrsProgDates As Boolean
    Private SendNoConnectionDone As Boolean
    Private SendConnectedDone As Boolean
    Private RestartErrorMsgDone As Boolean
    Private FormShownDone As Boolean
    ''' <summary>
    ''' One declaration for five flags, each starting as False.
    ''' </summary>
    Private comTimerActive, HandleEventDataActive, ComSendReceiveActive, HandleTcpDataActive, ComStatusPolling2Active As Boolean
    Private CheckElsIttConfig As Boolean
    Private GetDeviceEventsFirstTime As Boolean
    Private GCcnt As Integer
    Private Set_PicDbSrv_Visible As Integer
    Private Show_udp19021F As Boolean

    Private Timer1Busy, Timer2Busy As Boolean
    Private udp19021_Error, udp10002_Error, tcp19000_Error As Boolean
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
