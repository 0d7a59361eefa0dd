' Opens one ODBC connection, reads the device settings and time-zone tables through it into shared
' module-level variables, and closes it again. itt4_ConnectAsDOMITTDBA must succeed before
' Get_ITT_Config, because the reads go through OdbcConITT. A flag guards connecting and
' disconnecting, so repeated calls do no harm. Disconnecting ends with a short tick-count wait
' that keeps the message loop running.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports skwsock4
Imports DOMCom4
Imports GenTrsData
Class clsItt4DB1
	
	Public OdbcConITT As New clsOdbc4
	
	''' <summary>
	''' Set only after a successful open. Disconnect clears it even when the close fails, so a later
	''' connect opens the database again.
	''' </summary>
	Private itt4Connected As Boolean
	
	
	'-------------------------------------------------------------------------
	Public Function Get_ITT_Config(ByRef DebugMsg As String) As Boolean
		' Lies Gobinfos aus DB
		'-------------------------------------------------------------------------
		Dim xTable As String
		Dim xFields As String
		Dim xWhere As String
		Dim XOrder As String
		Dim xFieldsCnt As Short
		Dim zz As Integer
		Dim DataDa(,) As String
		Dim RecCnt As Integer
		Dim ii As Integer
		Dim i As Short
		Dim xZNr As Integer
		Dim ZeitS1 As String
		Dim ZeitS2 As String
		Dim EOD As Boolean
		
		' Hole Konfig (Spez. Conf)
		xTable = "quadalin.ITT_VarConfig"
		xFields = "S1,S2,S3,S4,S5,I4,C4"
		xWhere = ""
		XOrder = ""
		xFieldsCnt = 7
		zz = 1
		ReDim DataDa(zz, xFieldsCnt)
		' DataDa is used from index 1: row 0 and column 0 are allocated but never read. A failed
		' read returns False before any global is changed.
		If Not OdbcConITT.ODBC_ReadXRowsXFields(xTable, xFields, xWhere, XOrder, xFieldsCnt, zz, DataDa, 0, RecCnt, EOD, DebugMsg, 0, 0) Then
			DataDa = Nothing
			Get_ITT_Config = False
			Exit Function
		End If
		ii = 1 ' take first tuple only
		' With no config row the defaults are used. Otherwise PRO_TRSCONFIG keeps only the low
		' byte of the stored value, so 300 becomes 44.
		If RecCnt = 0 Then
			ITT_DEVICE_NR = -1
			ITT_GROUP_ID = 0
			PRO_TRSCONFIG = &HFF ' TRSCONFIG_TRANSFERLOGFILES or TRSCONFIG_CREATELOGFILES
			ELS_LANGUAGE = 1 'Tok.DeuDeu
			FTagKalenderNr = 0
			OBJECT_PWD = 0
			ITT_DEVICE_DESC = ""
		Else
			ITT_DEVICE_NR = valI(DataDa(ii, 1))
			ITT_GROUP_ID = valI(DataDa(ii, 2))
			PRO_TRSCONFIG = CByte(valI(DataDa(ii, 3)) And &HFFS)
			ELS_LANGUAGE = valI(DataDa(ii, 4))
			FTagKalenderNr = valI(DataDa(ii, 5))
			OBJECT_PWD = valI(DataDa(ii, 6))
			ITT_DEVICE_DESC = DataDa(ii, 7)
		End If
		' Clearing every zone flag first means a zone removed from the table since the last call
		' is no longer marked present.
		Array.Clear(ZzoneDa, 0, ZzoneDa.Length) ' =False
		
		'Hole Zeitzonen
		xTable = "quadalin.Zeitzonen"
		xFields = "ZeitzonenNr,ZeitenString,ZeitenString2"
		xWhere = "where ZeitzonenNr < 32"
		XOrder = "order by ZeitzonenNr"
		xFieldsCnt = 3
		' Up to 31 rows are read, and the where clause keeps zone numbers below 32.
		zz = 31
		ReDim DataDa(zz, xFieldsCnt)
		If Not OdbcConITT.ODBC_ReadXRowsXFields(xTable, xFields, xWhere, XOrder, xFieldsCnt, zz, DataDa, 100, RecCnt, EOD, DebugMsg, 0, 0) Then
			DataDa = Nothing
			Get_ITT_Config = False
			Exit Function
		End If
		For ii = 1 To RecCnt
			xZNr = valI(DataDa(ii, 1))
			ZzoneDa(xZNr) = True
			Fill_ZZoneMinuten(xZNr, DataDa(ii, 2), DataDa(ii, 3))
		Next ii
		
		' Im Display sollen immer 31 Zeilen angezeigt werden
		ZeitS1 = StringS("0", 168) ' non active time zones have 0000 if not filled in DB
		ZeitS2 = StringS("0", 96)
		For i = 1 To 31
			If Not ZzoneDa(i) Then
				Call Fill_ZZoneMinuten(i, ZeitS1, ZeitS2)
			End If
		Next i
		
		DataDa = Nothing
		Get_ITT_Config = True
		
	End Function
	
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
		' Pauses 100 ms after closing, then clears the connected flag.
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
	''' Mode 1 stores the start tick and the duration. Mode 2 returns True once the duration has
	''' passed, or when the tick count is below the start, which treats a wrapped counter as
	''' finished. For example, start 5000, duration 100 and now 5100 give True. The static state is
	''' kept per instance, so only one wait can run at a time.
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
