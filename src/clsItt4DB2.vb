' Manages a single ODBC connection. Connecting fetches the login and opens the configured DSN.
' Disconnecting closes it and then waits while still processing messages. A flag makes both calls
' return True when there is nothing to do.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports skwsock4
Imports DOMCom4
Class clsItt4DB2
	
	Public OdbcConITT As New clsOdbc4
	''' <summary>
	''' Cleared on disconnect whatever the close returns, so a failed close still lets a new connect
	''' try again.
	''' </summary>
	Private itt4Connected As Boolean
	
	
	Public Function itt4_ConnectAsDOMITTDBA(ByRef DebugMsg As String) As Boolean
		
		Dim DomITTDBA_Name As String = ""
		Dim DomITTDBA_Password As String = ""
		
		If itt4Connected Then
			itt4_ConnectAsDOMITTDBA = True
			Exit Function
		End If
		Call Get_DOMITTDBA_Login(DomITTDBA_Name, DomITTDBA_Password)
		OdbcConITT.ODBC_Init(ITT_USE_MSSQL, ITT_USE_FBSQL)
		If Not OdbcConITT.ODBC_OpenDatabase(DomITTDBA_Name, DomITTDBA_Password, ITT_DB_DSN, DebugMsg) Then
			itt4_ConnectAsDOMITTDBA = False
			Exit Function
		End If
		Dim DbgX As String = "Connection to database: '#' opened..."
		DbgX = Using1S(DbgX, ITT_DB_START)
		DebugMsg = AddByCrLfTS(DebugMsg, DbgX)
		itt4Connected = True
		itt4_ConnectAsDOMITTDBA = True
		
	End Function
	
	Public Function itt4_DisconnectDOMITTDBA(ByRef DebugMsg As String) As Boolean
		
		If Not itt4Connected Then
			itt4_DisconnectDOMITTDBA = True
			Exit Function
		End If
		itt4_DisconnectDOMITTDBA = OdbcConITT.ODBC_CloseDatabase(ITT_DB_DSN, DebugMsg)
		' Blocks for about 100 ms but calls DoEvents throughout, so the UI keeps running.
		xWait = 100
		itt4Connected = False
		
	End Function
	
	Private WriteOnly Property xWait() As Integer
		Set(ByVal Value As Integer)
			Call xWaitTimer(Value, 1)
			Do While Not xWaitTimer(0, 2)
				Call DoEvents()
			Loop 
		End Set
	End Property
	
	
	''' <summary>
	''' Mode 2 returns True once the time set by mode 1 has elapsed, or at once if the tick count
	''' has dropped below the start.
	''' </summary>
	Private Function xWaitTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
		
		Static xTickStart As Integer
		Static xTickTime As Integer
		Dim xTickNow As Integer
		
		Select Case mode
			Case 1 'Init
				xTickStart = Get_TickCount
				xTickTime = msec
			Case 2 ' Check
				xTickNow = Get_TickCount
				If xTickStart > xTickNow Or (xTickNow - xTickStart) >= xTickTime Then
					xTickTime = 0
					xWaitTimer = True
				End If
			Case Else
				
		End Select
	End Function
End Class
