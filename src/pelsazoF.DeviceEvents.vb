' Handles the events of a TCP socket and a listener close timer, decodes reader event blocks into
' on-screen messages, and writes initialization pages to a device. Received socket data is read as
' a string and passed to HandleTcpData while HandleTcpDataActive is True; the error and close
' handlers also clear that flag. HandleEventData cuts event strings into 10-character blocks,
' decodes the date, time and transponder of reader events, finds the person in the ITT_Stamms
' table over ODBC (asking clsEls4DB when the transponder is unknown) and shows the result in the
' middle label. WriteTrsInitData writes EPROM pages 9, 10 and 11 through domcom.Send_Command,
' trying each page up to four times.
Partial Public Class pelsazoF
	Inherits System.Windows.Forms.Form
	'         ==================================================
	'Declare  (als Form-Variable)
	'         --------------------------------------------------
	'
	'
	'
	'=======================================================================================================================================
	Private Sub tcpSocket_DataArrival(ByVal bytesTotal As Integer) Handles tcpSocket.DataArrival
		'
		Dim s As String = "" : tcpSocket.GetData(s)
		'
		AddToRtb3(using1I("DataArrival - Bytes: #", bytesTotal), Color.Black, False)
		AddToRtb3("RemoteHostIP: " & tcpSocket.RemoteHostIP, Color.Black, False)
		AddToRtb3("RemotePort: " & tcpSocket.RemotePort, Color.Black, False)
		'
		HandleTcpDataActive = True
		' The flag brackets the call so other code can tell that received data is being handled;
		' the error and close handlers reset it too.
		HandleTcpData(s)    'Handle DomCom Data received
		HandleTcpDataActive = False
	End Sub
	'=======================================================================================================================================
	Private Sub tcpSocket_xError(ByVal Number As Integer, ByVal Description As String, ByVal Source As String) Handles tcpSocket.xError
		AddToRtb3(using2S("tcpSocket_Error - Number: # - Description: #", Number, Description) & " - Source: " & Source, Color.DarkRed, True)
		HandleTcpDataActive = False
	End Sub
	'=======================================================================================================================================
	Private Sub tcpSocket_Close() Handles tcpSocket.Close
		AddToRtb3("tcpSocket_Close", Color.Blue, False)
		' Assigning Nothing to this WithEvents field detaches these handlers, so a new socket
		' instance must be assigned before further use.
		tcpSocket = Nothing
		AddToRtb3("------------------------------------------------------------------------------------", Color.Black, False)
		HandleTcpDataActive = False
	End Sub
	'=======================================================================================================================================
	Private Sub tcpListenerCloseTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tcpListenerCloseTimer.Tick
		' The timer is disabled first so the close runs once per enabling; the listener is closed
		' only if it is not already in the Closed state.
		tcpListenerCloseTimer.Enabled = False
		If tcpListenerSocket.SocketState <> skwsock4.winsock.SocketStateEnum.Closed Then tcpListenerSocket.xClose()
		CloseTcpListenerRequired = False
	End Sub
	'=======================================================================================================================================
	Private Sub HandleEventData(ByVal EventData As String)
		'
		Dim EventBlock(10) As Byte
		Dim eEventBlock, eKarteInfo, eName, eVorname, eKartenNr As String
		Dim j, EventCode, ii As Integer
		Dim tBookLeser As Boolean
		Dim ODBCrows As Integer, ODBCeof As Boolean
		'
		Dim BytesLen As Integer = Len(EventData)
		' Only whole 10-character blocks are accepted; a 25-character string, for example, is
		' dropped entirely without any message.
		If BytesLen Mod 10 <> 0 Then Exit Sub
		'
		If BytesLen = 80 Then 'Full Event Block received
			' An 80-character string (eight blocks) counts as a full event block: none of its
			' blocks is decoded, only lg(96) is shown for 1000 ms and the tick is stored.
			eEventBlock = lg(96)
			AddToMiddleLabel(eEventBlock, 1000, False, Color.DarkViolet)
			'
			FullEventBlockReceivedTick = Get_TickCount()
			Exit Sub
			'
		Else
			' The first input after a full block is also dropped if it comes within 2000 ms; the
			' tick is reset, so only that one input is suppressed. Full block at tick 5000 and
			' data at 6500 gives 1500 < 2000, dropped; data at 7500 would be decoded.
			If FullEventBlockReceivedTick <> 0 Then
				Dim tk As Integer = FullEventBlockReceivedTick : FullEventBlockReceivedTick = 0
				If Get_TickCount() - tk < 2000 Then
					eEventBlock = lg(96)
					AddToMiddleLabel(eEventBlock, 1600, False, Color.DarkViolet)
					Exit Sub
				End If
			End If
		End If
		'
		With itt4db1.OdbcConITT
			'
			For ii = 1 To BytesLen Step 10
				' Mid is 1-based, so blocks start at 1, 11, 21 and so on; each character goes
				' through Asc into EventBlock(1..10), and index 0 is unused.
				Dim RawEventBlock As String = Mid(EventData, ii, 10)
				'
				For j = 1 To 10 : EventBlock(j) = Asc(Mid$(RawEventBlock, j, 1)) : Next j
				EventCode = EventBlock(1)
				'
				Select Case EventCode
				' Only codes 116 to 131 and 206 are reader events; blocks with any other code are
				' passed over without output.
				Case 116, 117, 118, 119, 120, 121, 122, 123, _
				124, 125, 126, 127, _
				128, 129, 130, 131, 206
					tBookLeser = True
				Case Else
					tBookLeser = False
				End Select
				'
				If tBookLeser Then 'BookLeser Events
					'
					DisableScreenSaver()
					'
					'Byte2-5: Tag (5 Bit), Monat (4 Bit), Jahr-2000 (6 Bit), Stunde (5 Bit), Minute (6 Bit), Sekunde (6 Bit)
					'Byte6-10: Transponder (Typ + Seriennummer)
					'
					Dim tJahr As Integer, tMonat As Integer, tTag As Integer, tStunde As Integer, tMinute As Integer, tSekunde As Integer
					Dim DatumZeit As String, Hex_01_02 As String, Hex_03_to_16 As String, xID_Zeile As String
					'
					tTag =     CInt(( EventBlock(2) And &HF8) \    8)
					tMonat =   CInt(( EventBlock(2) And &H7 )  *    2 + (EventBlock(3) And &H80) \ &H80)
					tJahr =    CInt(( EventBlock(3) And &H7E) \    2) + 2000
					tStunde =  CInt(( EventBlock(3) And &H1 )  * &H10 + (EventBlock(4) And &HF0) \ &H10)
					tMinute =  CInt(( EventBlock(4) And &HF )  *    4 + (EventBlock(5) And &HC0) \ &H40)
					tSekunde = CInt(  EventBlock(5) And &H3F)
					'
					DatumZeit = tJahr & "-" & _
								str0(tMonat, 2) & "-" & _
								str0(tTag, 2) & " " & _
								str0(tStunde, 2) & ":" & _
								str0(tMinute, 2) & ":" & _
								str0(tSekunde, 2)
					'
					Hex_01_02 = hex0( EventBlock(6) And &H3F, 2)
					' The transponder type is the low six bits of byte 6 as two hex digits; bytes
					' 7 to 10 give an eight-digit hex serial number.
					Hex_03_to_16 = hex0(EventBlock(7), 2)	 'Byte7-10
					For j = 8 To 10
						Hex_03_to_16 = Hex_03_to_16 & hex0(EventBlock(j), 2)
					Next j
					'
					eEventBlock = str0(EventCode, 3) & " - " & DatumZeit & " - " & Hex_01_02 & "." & Hex_03_to_16
					AddToRtb2(eEventBlock, Color.Blue, False)
					'
					'
					If Hex_01_02 = "3F" Then
						' Type "3F" (all six bits set) skips the database lookup; the name stays
						' empty and the message is built from the event code alone.
						eName = "" : eVorname = "" : eKartenNr = "" : eKarteInfo = ""
					Else
						Dim xTable$ = "quadalin.ITT_Stamms"
						Dim xFields$ = "StammNr"
						' The two hex strings go straight into the where clause to find the
						' StammNr that matches this transponder.
						Dim xWhere$ = using2S("where TransponderTyp='#' and TransponderSNr='#'", Hex_01_02, Hex_03_to_16)
						xID_Zeile = ""
						' Exit For after a failed query abandons the remaining blocks of this chunk.
						Dim xDbError As Boolean : Dim xStammNr As Integer = valI(.ODBC_Get_Field(xTable, xFields, xWhere, xDbError, xID_Zeile, False))
						' On a query error lg(28) is kept in RestartErrorMsg besides the info
						' label and debug output.
						If xDbError Then
							AddToInfoLabel(xID_Zeile, -1, 8) 'Fehler ODBC_Get_Field
							DisplayDebugMsg(xID_Zeile, True) : RestartErrorMsg = lg(28)
							Exit For
							'
						Else
							DisplayDebugMsg(xID_Zeile, False)
						End If
						'
						If xStammNr = 0 Then
							' A StammNr of 0 means the transponder is not in ITT; the variable is
							' set to 1 before it goes to Check_NextStammNr, and afterwards -1 in
							' it is read as not found in ELS either.
							xStammNr = 1 : xID_Zeile = ""
							eEventBlock = using2S(lg(30), Hex_01_02, Hex_03_to_16)
							'ElsConOk= ELS connection open...
							If ElsConOk Then
								eEventBlock = eEventBlock & vbCrLf & vbCrLf & lg(41) & "..."
								AddToMiddleLabel(eEventBlock, 4000, False, Color.DarkViolet)
							Else
								AddToMiddleLabel(eEventBlock, 4000, False, Color.DarkViolet)
								' Without an ELS connection this block ends after the message,
								' with xWait1 set to 1000, and the loop moves to the next block.
								xWait1 = 1000 : Continue For
							End If
							'
							Dim els4db As New clsEls4DB
							' The database server picture is shown only while the ELS query runs.
							Set_PicDbSrv_Visible = 1
							Dim CheckOk As Boolean = els4db.Check_NextStammNr(xStammNr, xID_Zeile, Hex_01_02, Hex_03_to_16)
							Set_PicDbSrv_Visible = 0
							If Not CheckOk Then
								DisplayDebugMsg(xID_Zeile, True)
								eEventBlock = "Error: Query transponder in ELS database.!"
								AddToRtb2(eEventBlock, Color.Red, False)
								eEventBlock = using2S(lg(30), Hex_01_02, Hex_03_to_16) & vbCrLf & vbCrLf
								eEventBlock = eEventBlock & lg(29)
								AddToMiddleLabel(eEventBlock, 4000, False, Color.DarkViolet)
								xWait1 = 1000 : Continue For
							End If
							DisplayDebugMsg(xID_Zeile, False)
							'
							If xStammNr = -1 Then
								eEventBlock = "Transponder not found in ITT or in ELS database.!"
								AddToRtb2(eEventBlock, Color.Red, False)
								eEventBlock = using2S(lg(30), Hex_01_02, Hex_03_to_16)
								AddToMiddleLabel(eEventBlock, 4000, False, Color.DarkViolet)
								xWait1 = 1000 : Continue For
							End If
						End If
						'
						xFields = "Name,Vorname,KartenNr" : xWhere = WhereStammNr(xStammNr)
						Dim NoRows2Read As Integer = 1
						Dim NoFields2Read As Integer = 3
						If ReplaceNameInfoOnAccess > 0 Then
							xFields = xFields & ",Feld" & ReplaceNameInfoOnAccess
							NoFields2Read = NoFields2Read + 1
						End If
						' VB array bounds are upper bounds, so this is (1,3), or (1,4) when
						' ReplaceNameInfoOnAccess > 0; a value of 2 reads
						' "Name,Vorname,KartenNr,Feld2" into columns 1 to 4, and row 0 and column
						' 0 stay unused.
						Dim IstaResult(NoRows2Read, NoFields2Read) As String 'Resulting Array(1...x,1...3)
						If Not .ODBC_ReadXRowsXFields( _
											xTable, xFields, xWhere, "", _
											NoFields2Read, NoRows2Read, IstaResult, 0, ODBCrows, ODBCeof, xID_Zeile, 0, 0) Then
							AddToInfoLabel(xID_Zeile, -1, 8)
							DisplayDebugMsg(xID_Zeile, True) : RestartErrorMsg = lg(28)
							Exit For
							'
						Else
							DisplayDebugMsg(xID_Zeile, False)
						End If
						' Zero rows means the StammNr found a moment ago no longer exists in ITT,
						' so the block ends with lg(31).
						If ODBCrows = 0 Then
							eEventBlock = using2I("COM# - StammNr: # no more found in ITT database.!", DEVICE_COM_B, xStammNr)
							AddToRtb2(eEventBlock, Color.Red, False)
							eEventBlock = lg(31)
							AddToMiddleLabel(eEventBlock, 4000, False, Color.DarkViolet)
							xWait1 = 1000 : Continue For
						End If
						eName = IstaResult(1, 1) : eVorname = IstaResult(1, 2) : eKartenNr = IstaResult(1, 3)
						eKarteInfo = ""
						If ReplaceNameInfoOnAccess > 0 Then
							eKarteInfo = IstaResult(1, 4) : If eKarteInfo = "" Then eKarteInfo = "--------"
						End If
						' Value 0 shows "Vorname Name", or only the name when Vorname is empty; 1
						' to 3 show the extra field, which is dashes when empty; any other value
						' shows dashes.
						Select Case ReplaceNameInfoOnAccess
						Case 0 'ITT_Vorname_Name (default)
							If eVorname <> "" Then
								eName = eVorname & " " & eName
							End If
						Case 1, 2, 3 'Personalinfo
							eName = eKarteInfo
						Case Else
							eName = "--------"
						End Select
						If eKartenNr <> "" Then
							' The card number goes on its own line under the chosen name text.
							eName = AddByCrLf(eName, karte & ": " & eKartenNr)
						End If
					End If
					'
					'
					Select Case EventCode
					' Codes 116 to 127 replace the person text with the device description and a
					' message; only 116 to 120 also set xWait1 to 1000.
					Case 116
						'------------------------------------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(85)
						xWait1 = 1000
						'
					Case 117
						'----------------------------------------------------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(86)
						xWait1 = 1000
						'
					Case 118
						'-----------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(87)
						xWait1 = 1000
						'
					Case 119
						'----------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(88)
						xWait1 = 1000
						'
					Case 120
						'---------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(89)
						xWait1 = 1000
						'
					Case 121
						'-------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & Format2(lg(86), lg(84))
					Case 122
						'-------------------------------------------------------------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & Format2(lg(87), lg(84))
						'
					Case 123
						'------------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(90)
						'
					Case 124
						'---------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(91)
						'
					Case 125
						'-------------------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(92)
						'
					Case 126
						'------------------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(93)
						'
					Case 127
						'-----------------------------------------------------------------------------------------------
						eName = ITT_DEVICE_DESC & vbCrLf & lg(94)
					' Codes 128 to 131 and 206 keep the person text and add the device description
					' and message below a blank line.
					Case 128
						'-----------------------------------------------------
						eName = eName & vbCrLf & vbCrLf & ITT_DEVICE_DESC & vbCrLf & lg(32)
					Case 129
						'-----------------------------------------------------
						eName = eName & vbCrLf & vbCrLf & ITT_DEVICE_DESC & vbCrLf & lg(33)
					Case 130
						'-----------------------------------------------------
						eName = eName & vbCrLf & vbCrLf & ITT_DEVICE_DESC & vbCrLf & lg(34)
					Case 131
						'-----------------------------------------------------
						eName = eName & vbCrLf & vbCrLf & ITT_DEVICE_DESC & vbCrLf & lg(35)
					Case 206
						'--------------------------------------------
						eName = eName & vbCrLf & vbCrLf & ITT_DEVICE_DESC & vbCrLf & lg(95)
					End Select
					'
					If EventCode = 128 Then
						' Only code 128 is shown in blue; every other reader event is red, each
						' for 2500 ms.
						AddToMiddleLabel(eName, 2500, False, Color.Blue)
					Else
						AddToMiddleLabel(eName, 2500, False, Color.Red)
					End If
				End If
			Next ii
			'
		End With
	End Sub
	'=======================================================================================================================================
	Private Function WriteTrsInitData(ByVal xname As String, ByVal TrsProgLeserDone As Boolean) As Boolean
		'Variablendeklarationen...
		Dim eMsgText As String
		Dim retc As Integer
		Dim ii As Integer
		Dim i As Integer
		'_________________________________________________________________
		If TrsProgLeserDone = False Then
			' If the reader has not yet been programmed, pages 9 and 10 are first written with
			' FFFFFFFF and 00000000 at EPROM address 4; otherwise only page 11 is written.
			domcom.Set_EpromAddr(4, -1) : domcom.Set_EpromHexBuf("FFFFFFFF")
			'-------------------------------------------------------------------
			ii = 9 'Page: 9
			' Each page gets up to four attempts with xWait2 set to 50 before each one; -4 counts
			' as success and ends the retries. Any other code after the fourth try ends the
			' function with a message: lg(36) and lg(37) for 2, lg(38) with the code otherwise.
			For i = 1 To 4
				xWait2 = 50 : Dim MsgText$ = "" : retc = domcom.Send_Command(DeviceTyp, DeviceSNr, "Z", ii, 0, 3000, 0, False, False, False, False, False, MsgText)
				AddToRtb2("Programming page: 9 / rc=" & retc, Color.DarkViolet, False)
				If retc = -4 Then Exit For
			Next i
			If retc <> -4 Then
				If retc = 2 Then
					eMsgText = xname & vbCrLf & vbCrLf & lg(36) & vbCrLf & lg(37)
					AddToMiddleLabel(eMsgText, 4000, False, Color.DarkRed)
					Exit Function
				Else
					eMsgText = xname & vbCrLf & vbCrLf & using1I(lg(38), retc)
					AddToMiddleLabel(eMsgText, 4000, False, Color.DarkRed)
					Exit Function
				End If
			End If
			'-------------------------------------------------------------------
			domcom.Set_EpromAddr(4, -1) : domcom.Set_EpromHexBuf("00000000")
			'-------------------------------------------------------------------
			ii = 10 'Page: 10
			For i = 1 To 4
				xWait2 = 50 : Dim MsgText$ = "" : retc = domcom.Send_Command(DeviceTyp, DeviceSNr, "Z", ii, 0, 3000, 0, False, False, False, False, False, MsgText)
				AddToRtb2("Programming page: 10 / rc=" & retc, Color.DarkViolet, False)
				If retc = -4 Then Exit For
			Next i
			If retc <> -4 Then
				If retc = 2 Then
					eMsgText = xname & vbCrLf & vbCrLf & lg(36) & vbCrLf & lg(37)
					AddToMiddleLabel(eMsgText, 4000, False, Color.DarkRed)
					Exit Function
				Else
					eMsgText = xname & vbCrLf & vbCrLf & using1I(lg(38), retc)
					AddToMiddleLabel(eMsgText, 4000, False, Color.DarkRed)
					Exit Function
				End If
			End If
		End If
		'-------------------------------------------------------------------
		Dim RsltCharStr As String = hex0(OBJECT_PWD, 8)
		domcom.Set_EpromAddr(4, -1) : domcom.Set_EpromHexBuf(RsltCharStr)
		'-------------------------------------------------------------------
		ii = 11 'Page: 11
		For i = 1 To 4
			xWait2 = 50 : Dim MsgText$ = "" : retc = domcom.Send_Command(DeviceTyp, DeviceSNr, "Z", ii, 0, 3000, 0, False, False, False, False, False, MsgText)
			AddToRtb2("Programming page: 11 / rc=" & retc, Color.DarkViolet, False)
			If retc = -4 Then Exit For
		Next i
		If retc <> -4 Then
			If retc = 2 Then
				eMsgText = xname & vbCrLf & vbCrLf & lg(36) & vbCrLf & lg(37)
				AddToMiddleLabel(eMsgText, 4000, False, Color.DarkRed)
			Else
				eMsgText = xname & vbCrLf & vbCrLf & using1I(lg(38), retc)
				AddToMiddleLabel(eMsgText, 4000, False, Color.DarkRed)
			End If
		Else
			' True comes only from page 11 answering -4; every early exit or failure leaves the
			' default False.
			WriteTrsInitData = True
		End If
	End Function
	'_____________________________________________________________________________
End Class
