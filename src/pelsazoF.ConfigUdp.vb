Option Strict Off
Option Explicit On

Imports skwsock4
Imports skctrl4
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class pelsazoF
    Inherits System.Windows.Forms.Form
#Region "udp1"
    ''' <summary>
    ''' Checks an encrypted UDP frame, decrypts it and acts on one of three commands, answering
    ''' through Udp1SendReturnData. The frame is STX, a length byte, one to three 16-byte AES
    ''' blocks, two CRC bytes and ETX. Faults in length, CRC, start or stop byte end the function
    ''' without any reply. Faults found after decryption send an "e" reply carrying a three-letter
    ''' code.
    ''' </summary>
    Private Function HandleUdp1Data(ByVal xdata As String) As Boolean '
        '
        Dim Block1B16(15) As Byte '
        Dim Block2B16(15) As Byte '
        Dim Block3B16(15) As Byte '
        ' errHandler resumes after run-time error 6 (overflow). Any other error is logged, closes
        ' udpSock1 and ends the function.
        On Error GoTo errHandler
        Dim AesKey, Msg1, TmpS, resp As String
        Dim LocalHostNewIP, LocalHostSubnetMask, LocalHostGateway As String
        Dim xlen, rc, ix, jx, k, CryptBytes, errnum As Int32
        Dim IP_config_has_changed, NetworkChangedOK As Boolean
        '
        Const CmdStatusRequest As String = "D" '
        Const CmdSetIP As String = "P" '
        Const CmdVersion As String = "V" '
        xlen = Len(xdata)
        Dim BlockCount, rest As Int32
        ' The five framing bytes are STX, length, two CRC bytes and ETX. For example, a 37-byte
        ' frame leaves 32, so BlockCount is 2 and the length byte must be Chr(34).
        rest = xlen - 5 'Start + Len + n x 16 Byte + crc_h + crc_l + End
        If rest Mod 16 <> 0 Then Exit Function '
        '
        BlockCount = rest \ 16
        '
        If BlockCount > 3 Then Exit Function '
        '
        rest = rest + 2
        '
        'Kontrolle Start-Byte und Länge
        If Mid(xdata, 1, 1) <> Chr(2) Then Exit Function '
        '
        If Mid(xdata, 2, 1) <> Chr(rest) Then Exit Function ' LÄNGE inklusive CRC_H, CRC_L
        '
        'crc16 ausrechnen
        Dim crc16 As Short = 0 'accu reload for calculation checksum
        '
        ix = 3 'Startbyte und Längenbyte überspringen
        '
        For k = 1 To BlockCount
            '
            For jx = 0 To 15 '16 Byte je AES-Block
                ' Each cipher byte is copied into its block and fed into the running CRC in
                ' arrival order. ix walks the frame from the first byte after the length byte.
                Select Case k
                    Case 1
                        Block1B16(jx) = Asc(Mid(xdata, ix, 1)) '
                        crc16 = M16C_crc16(Block1B16(jx), crc16)
                    Case 2
                        Block2B16(jx) = Asc(Mid(xdata, ix, 1)) '
                        crc16 = M16C_crc16(Block2B16(jx), crc16)
                    Case 3
                        Block3B16(jx) = Asc(Mid(xdata, ix, 1)) '
                        crc16 = M16C_crc16(Block3B16(jx), crc16)
                End Select
                ix = ix + 1
            Next jx
        Next k
        '
        ' crc vom End auslesen
        Dim crcByte1 As Byte = Asc(Mid(xdata, ix, 1))
        Dim crcByte2 As Byte = Asc(Mid(xdata, ix + 1, 1))
        '
        ' verarbeiten
        crc16 = M16C_crc16(crcByte1, crc16) '
        crc16 = M16C_crc16(crcByte2, crc16)

        ' Feeding both received CRC bytes after the data must leave the accumulator at zero. Any
        ' other value drops the frame without a reply.
        If crc16 <> 0 Then Exit Function '
        '
        'Stop-Byte
        If Mid(xdata, xlen, 1) <> Chr(3) Then Exit Function '
        '
        AesKey = AES(False) ' Passwort ermitteln
        ' All blocks are decrypted in place with the same key, so from here on Block1B16 to
        ' Block3B16 hold plaintext.
        AES.Decrypt4(Block1B16, AesKey, 10) '
        If BlockCount > 1 Then AES.Decrypt4(Block2B16, AesKey, 10) '
        If BlockCount > 2 Then AES.Decrypt4(Block3B16, AesKey, 10) '
        '
        'Len ermitteln - 1. Byte jedes AES-Blocks ist das LEN-Byte
        '
        ix = Block1B16(0)

        '
        Select Case BlockCount
            '
            Case 1
                ' In the last block, byte 0 must have high nibble 1, and its low nibble gives the
                ' used bytes, 1 to 15.
                If (ix And &HF0) <> &H10 Then GoTo ERR_AES '
                '
                CryptBytes = ix And &HF
                '
                If CryptBytes = 0 Then GoTo ERR_AES '
                '
            Case 2
                ' Every block before the last must start with &H0F, which marks it as full.
                If ix <> &HF Then GoTo ERR_AES '
                '
                ix = Block2B16(0) '
                If (ix And &HF0) <> &H10 Then GoTo ERR_AES '
                '
                CryptBytes = (ix And &HF)
                '
                If CryptBytes = 0 Then GoTo ERR_AES '

                ' Each full block adds 15 to the plaintext length. For example, &H13 in block 2
                ' gives 3 + 15 = 18, the size a set-IP request needs.
                CryptBytes = CryptBytes + 15
            Case 3

                ' With three blocks, both leading blocks must be full, and the third supplies its
                ' count plus 30.
                If ix <> &HF Then GoTo ERR_AES '
                '
                ix = Block2B16(0)
                '
                If ix <> &HF Then GoTo ERR_AES '
                ix = Block3B16(0)
                If (ix And &HF0) <> &H10 Then GoTo ERR_AES '
                '
                CryptBytes = (ix And &HF)
                '
                If CryptBytes = 0 Then GoTo ERR_AES '
                '
                CryptBytes = CryptBytes + 30

        End Select
        '
        Dim DecryptedData As String = ""
        '
        For k = 1 To BlockCount
            ' The last block contributes CryptBytes Mod 15 bytes, or all 15 when that is zero, and
            ' earlier blocks contribute 15 each. Byte 0 of each block is skipped because it holds
            ' the length.
            If k = BlockCount Then
                If (CryptBytes Mod 15) = 0 Then
                    ix = 15
                Else
                    ix = CryptBytes Mod 15
                End If
            Else
                ix = 15
            End If
            Select Case k
                Case 1
                    '
                    For jx = 1 To ix
                        DecryptedData = DecryptedData + Chr(Block1B16(jx))
                    Next jx
                    '
                Case 2
                    '
                    For jx = 1 To ix
                        DecryptedData = DecryptedData + Chr(Block2B16(jx))
                    Next jx
                    '
                Case 3
                    '
                    For jx = 1 To ix
                        DecryptedData = DecryptedData + Chr(Block3B16(jx))
                    Next jx

            End Select
        Next k
        '
        AddToRtb1("Decoded HexData: " + StringToHex2x(DecryptedData, False), Color.Black, False)
        AddToRtb1("Decoded AsciiData: " + AsciiStr(DecryptedData), Color.Black, False)
        '
        Dim Typ As String = Chr(Block1B16(1)) 'Typ-Byte
        '
        Select Case Typ
            '
            'Format des Payload:
            ' 1 Byte Typ-ID z.B. "D"
            ' 1 Byte Serien-Nummer-Prefix
            ' 4 Byte Serien-Nummer
            '
            Case CmdStatusRequest 'Status-Request
                '
                If CryptBytes <> 8 Then GoTo ERR_LEN '
                '
                Dim LevelP As Byte = Block1B16(2) 'Level-Byte
                '
                Dim DeviceSNr As Int32
                '
                Select Case FUNCTIONS1.hex0(LevelP, 2)
                    ' Only level &H3F is accepted. If the serial port uses other settings, it is
                    ' closed, set to 38400,n,8,1 and reopened before the poll. Any other level
                    ' answers "TYP".
                    Case "3F" 'Level0
                        '
                        If xcom1.Settings <> "38400,n,8,1" Then
                            xcom1.PortOpen = False
                            xcom1.Settings = "38400,n,8,1"
                            xcom1.PortOpen = True
                        End If
                    Case Else
                        GoTo ERR_TYP '
                End Select
                '
                DeviceSNr = Extract_DeviceSNr(3, Block1B16)
                '
                resp = "" '
                ' ComSendReceiveActive stays True for the whole retry loop and is cleared after
                ' it. DoEvents lets pending messages run after each change.
                ComSendReceiveActive = True '
                DoEvents() '
                '
                For k = 1 To 4
                    ' The device is polled up to four times, 200 ms apart. The first rc of 0 sends
                    ' a "d" reply and ends the loop. If no attempt returns 0, no reply is sent at
                    ' all.
                    rc = domcom.Send_Command(LevelP, DeviceSNr, "R", -1, 0, 400, 0, False, False, False, False, False, resp)
                    '
                    Msg1 = "StatusRequest -> " + FUNCTIONS1.hex0(LevelP, 2) + "." + FUNCTIONS1.hex0(DeviceSNr, 8) + " - rc = " + CStr(rc)
                    AddToRtb1(Msg1, Color.DarkViolet, False)
                    '
                    If rc = 0 Then ' Status 0
                        ' The reply echoes payload bytes 2 to 8, that is the level, the serial
                        ' bytes and the two bytes after them. It then adds this station's type and
                        ' serial string and the low bytes of the application's major and minor
                        ' version.
                        resp = "d" + Chr(Block1B16(2)) + Chr(Block1B16(3)) + Chr(Block1B16(4)) + Chr(Block1B16(5)) + Chr(Block1B16(6))
                        resp = resp + Chr(Block1B16(7)) + Chr(Block1B16(8))
                        resp = resp + PELSAZO_TypSNr5 + Chr(My.Application.Info.Version.Major And &HFF) + Chr(My.Application.Info.Version.Minor And &HFF)
                        Udp1SendReturnData(udpSock1, resp)
                        Exit For
                    End If
                    pause(200) '
                Next k
                '
                ComSendReceiveActive = False '
                DoEvents() '
                '
            Case CmdSetIP 'IP-Einstellung
                '
                If CryptBytes <> 18 Then GoTo ERR_LEN '
                '
                Dim LevelP As Byte = Block1B16(2) 'Level-Byte
                ' A set-IP request for another type or serial number is ignored without any reply.
                Dim DeviceSNr As Int32 = Extract_DeviceSNr(3, Block1B16)
                '
                If LevelP <> PELSAZO_Typ Or DeviceSNr <> PELSAZO_SNr Then Exit Function
                '
                resp = "p" + PELSAZO_TypSNr5 '
                '
                For k = 7 To 15 '
                    ' The "p" reply echoes the twelve address bytes, payload bytes 7 to 18. It is
                    ' sent before the change is tried, so it does not tell whether the change
                    ' worked.
                    resp = resp + Chr(Block1B16(k)) '
                Next k
                '
                For k = 1 To 3 '
                    resp = resp + Chr(Block2B16(k)) '
                Next k
                '
                Udp1SendReturnData(udpSock1, resp)
                '
                'IP-Adresse, Subnetz-Maske und Gateway
                LocalHostNewIP = CStr(Block1B16(7)) + "." + CStr(Block1B16(8)) + "." + CStr(Block1B16(9)) + "." + CStr(Block1B16(10))
                ' The address is payload bytes 7-10 and the mask 11-14. The gateway is byte 15 of
                ' block 1 plus bytes 1-3 of block 2.
                LocalHostSubnetMask = CStr(Block1B16(11)) + "." + CStr(Block1B16(12)) + "." + CStr(Block1B16(13)) + "." + CStr(Block1B16(14))
                LocalHostGateway = CStr(Block1B16(15)) + "." + CStr(Block2B16(1)) + "." + CStr(Block2B16(2)) + "." + CStr(Block2B16(3))
                '
                If LocalHostSubnetMask = "0.0.0.0" Then LocalHostSubnetMask = "255.255.255.0"
                If LocalHostGateway = "0.0.0.0" Then LocalHostGateway = ""
                '
                TmpS = ""
                ' ChangeIP reports success in NetworkChangedOK and sets IP_config_has_changed. A
                ' message it leaves in TmpS is logged when not empty.
                NetworkChangedOK = GET_CHANGE_IP1.ChangeIP(LocalHostIP, LocalHostNewIP, LocalHostSubnetMask, LocalHostGateway, IP_config_has_changed, TmpS)
                If TmpS <> "" Then AddToRtb1(TmpS, Color.DarkViolet, True)
                '
                If LocalHostIP <> LocalHostNewIP Then
                    ' If LocalHostIP does not equal the requested address after the call, the
                    ' failure is logged and nothing is saved.
                    Msg1 = using2S("IP-Address (#) could not be changed to #.!", LocalHostIP, LocalHostNewIP)
                    AddToRtb1(Msg1, Color.DarkViolet, True)
                    Exit Function
                End If
                '
                WriteIniString(ITT_Inifile, "Settings", "IP_Address", LocalHostNewIP)
                WriteIniString(ITT_Inifile, "Settings", "IP_SubnetMask", LocalHostSubnetMask)
                WriteIniString(ITT_Inifile, "Settings", "IP_Gateway", LocalHostGateway)
                '
                IP_Address = LocalHostNewIP
                ' Each address is also kept in a four-byte form, converted through its hex text.
                IP_Address4 = Hex2StringToString(IPF.IpToString4Hex(IP_Address))
                IP_SubnetMask = LocalHostSubnetMask
                IP_SubnetMask4 = Hex2StringToString(IPF.IpToString4Hex(IP_SubnetMask))
                If LocalHostGateway = "" Then LocalHostGateway = "0.0.0.0"
                IP_Gateway = LocalHostGateway
                IP_Gateway4 = Hex2StringToString(IPF.IpToString4Hex(IP_Gateway))
                '
                If NetworkChangedOK Then
                    LocalHostIP = LocalHostNewIP
                    ' A changed configuration shows a message box and asks for program shutdown
                    ' through CancelProgramRequest.
                    If IP_config_has_changed Then
                        Msg1 = lg(26) + " -> " + LocalHostNewIP + " - " + LocalHostSubnetMask + " - " + LocalHostGateway
                        Msg1 = Msg1 + vbCrLf + "(" + lg(27) + ")"
                        MsgBox(Msg1, MsgBoxStyle.Exclamation)
                        CancelProgramRequest = True
                    End If
                End If
                '
                NetworkStateChanged = True
                ' These two flags are set whenever the address check passed, whether or not
                ' ChangeIP reported success.
                itt4ConfigDone = True

            Case CmdVersion 'Version
                If CryptBytes <> 1 Then GoTo ERR_LEN '
                ' The "v" reply carries the station string and the low bytes of major and minor,
                ' padded with eleven "0" characters.
                resp = "v" + PELSAZO_TypSNr5 + Chr(My.Application.Info.Version.Major And &HFF) + Chr(My.Application.Info.Version.Minor And &HFF)
                'Major.Minor
                resp = resp + StringS("0", 11)
                Udp1SendReturnData(udpSock1, resp)
            Case Else
                GoTo ERR_CMD '
        End Select
        '
        Exit Function '
        '
ERR_AES: 'Ungültiger AES-Block
        ' Each error label stores a three-letter code and falls through to ERR_CMD_LEN, which
        ' sends "e", the station string and the code.
        resp = "AES"
        GoTo ERR_CMD_LEN '
        '
ERR_TYP: '
        resp = "TYP"
        GoTo ERR_CMD_LEN '
        '
ERR_LEN: '
        resp = "LEN"
        GoTo ERR_CMD_LEN '
        '
ERR_CMD: 'Ungültiges Kommando
        resp = "CMD" '
ERR_CMD_LEN: '
        '
        resp = "e" + PELSAZO_TypSNr5 + resp '
        '
        Udp1SendReturnData(udpSock1, resp) '
        '
ExitHandleUdp1Data:
        Exit Function '
'
errHandler:
'
TmpS = Err.Description
' Only the low 16 bits of the error number are compared and logged.
errnum = Err.Number And &HFFFF
'
If errnum = 6 Then Resume Next
AddToRtb1(using2S("Udp1HandleData - Error: # - #", CStr(errnum), TmpS), Color.Red, True) '
'
udpSock1.xClose() '
Resume ExitHandleUdp1Data
'
End Function
'
Private Sub udpSock1_DataArrival(ByVal bytesTotal As Integer) Handles udpSock1.DataArrival
    '
    Dim ReadData As String = ""
    '
    udpSock1.GetData(ReadData)
    ' Every datagram is read and logged with its sender first, so it is consumed even when it is
    ' not handled.
    AddToRtb1(using1I("DataArrival - Bytes: #", bytesTotal), Color.Black, False)
    AddToRtb1("RemoteHostIP: " & udpSock1.RemoteHostIP, Color.Black, False)
    AddToRtb1("RemotePort: " & CStr(udpSock1.RemotePort), Color.Black, False) '
    '
    If Show_udp19021F = False Then
        ' With Show_udp19021F False, the read datagram is discarded.
        AddToRtb1("Nothing done...", Color.DarkGreen, False)
        AddToRtb1("INFO: Broadcast no more active.!", Color.DarkGreen, False)
    Else
        HandleUdp1Data(ReadData)
    End If

    AddToRtb1("------------------------------------------------------------------------------------", Color.Black, False)
End Sub
'
Private Sub udpSock1_xError(ByVal Number As Integer, ByVal Description As String, ByVal Source As String) Handles udpSock1.xError
    'unhandled Errors -> WinsockError Number + GetLastError
    AddToRtb1(using2S("udpSock1_Error - Number: # - Description: #", CStr(Number), Description) + " - Source: " + Source, Color.DarkRed, True)
    '
End Sub
'
Private Sub udpSock1_Close() Handles udpSock1.Close
    AddToRtb1("udpSock1_Close", Color.Blue, False)
    '
End Sub
'
#End Region
#Region "tcpl1"
''' <summary>
''' Only one TCP client is served at a time. While tcpSocket is set, each new request is accepted
''' and at once shut down and closed. tcpSocket_Close sets tcpSocket back to Nothing, so the next
''' request is taken.
''' </summary>
Private Sub tcpListenerSocket_ConnectionRequest(ByVal Handle As Integer) Handles tcpListenerSocket.ConnectionRequest
    AddToRtb3("tcpListenerSocket - ConnectionRequest - " + CStr(Handle), Color.Blue, False) '
    If tcpSocket Is Nothing = False Then
        Dim s As Socket = tcpListenerSocket.Accept(Handle)
        AddToRtb3("tcpListenerSocket - ConnectionRequest cancelled.!", Color.Red, False)
        s.Shutdown(SocketShutdown.Both)
        s.Close()
        Exit Sub
    End If
    TcpCheckConnectionDurationTimer(ALIVE_INTERVAL_5, 1)
    '
    tcpSocket = New winsock()
    tcpSocket.AcceptedSocket = tcpListenerSocket.Accept(Handle)
    '
End Sub
'
Private Sub tcpListenerSocket_xError(ByVal Number As Integer, ByVal Description As String, ByVal Source As String) Handles tcpListenerSocket.xError
    'unhandled Errors -> WinsockError Number + GetLastError
    AddToRtb3(using2S("tcpListenerSocket_Error - Number: # - Description: #", CStr(Number), Description) + " - Source: " + Source, Color.DarkRed, True)
    ' The listener is not closed inside its own error event. The flag and a 500 ms timer leave the
    ' close to tcpListenerCloseTimer_Tick, which closes it only if it is not already closed.
    CloseTcpListenerRequired = True
    tcpListenerCloseTimer.Interval = 500
    tcpListenerCloseTimer.Enabled = True
End Sub
'
Private Sub tcpListenerSocket_Close() Handles tcpListenerSocket.Close
    AddToRtb3("tcpListenerSocket_Close", Color.Blue, False)
    '
End Sub
'
Private Function TcpSendReturnData(ByVal xsock As winsock, ByVal sData As String) As Boolean
    ' Builds a frame in the layout HandleUdp1Data checks and sends it on xsock. The frame is STX,
    ' a length byte of blocks*16+2, AES blocks with a length header at index 0, two CRC bytes and
    ' ETX.
    Dim DataLen, BlocksPerString, ix, jx, CryptBytes, crc_h, crc_l As Int32
    Dim crc16 As Short
    Dim PlainB16(15) As Byte
    Dim AesKey, Frame, Msg1 As String
    On Error GoTo errHandler
    '
    'Key erzeugen
    If AESKey32 = "" Then
        ' When AESKey32 is empty, the key comes from AES(False). Otherwise AESKey16 is used.
        AesKey = AES(False) ' Passwort ermitteln
    Else
        AesKey = AESKey16
    End If
    '
    'zu sendende Daten aufbereiten (Beliebig lang(DataLen))
    DataLen = Len(sData)
    ' The data is padded with NUL characters to a multiple of 15, one block's payload. Empty data
    ' stays empty and yields a frame with no blocks.
    CryptBytes = DataLen
    'n x 15 then add zero's
    While CryptBytes Mod 15 <> 0
        sData = sData + vbNullChar
        CryptBytes = Len(sData)
    End While
    '
    Dim BlockNr As Int32
    'crc16 
    crc16 = 0
    BlocksPerString = (CryptBytes \ 15)
    '
    'cmd string  (2 Byte)
    Frame = Chr(2) + Chr(BlocksPerString * 16 + 2)
    '
    'cmd string Data (n Bytes)
    '
    For ix = 1 To CryptBytes Step 15
        BlockNr = BlockNr + 1
        ' The last block's header is &H10 plus its real byte count, and earlier headers are &H0F,
        ' with DataLen reduced by 15 for each. For example, 30 bytes give headers 15 and 16 + 15 =
        ' 31 (&H1F), which the receiver reads as a full last block.
        If BlockNr = BlocksPerString Then
            PlainB16(0) = 16 + DataLen
        Else
            PlainB16(0) = 15
            DataLen = DataLen - 15
        End If
        For jx = 0 To 14
            PlainB16(jx + 1) = Asc(Mid(sData, ix + jx, 1))
        Next jx
        'PlainB16(0) = Length
        'create Cipher AES-block
        AES.Encrypt4(PlainB16, AesKey, 10)
        'setup cmd_str
        For jx = 0 To 15
            '
            Frame = Frame + Chr(PlainB16(jx))
            '
            crc16 = M16C_crc16(PlainB16(jx), crc16)
        Next jx
    Next ix
    ' crc als "Klartext" zufügen (Low-Byte zuerst)
    Dim crc4x As String
    '
    crc4x = hex0(crc16, 4)
    ' The CRC covers only the encrypted bytes. It is split into high and low byte through its
    ' four-digit hex text, and the low byte is appended first, ahead of ETX.
    crc_h = valHexStrB(Mid(crc4x, 1, 2))
    crc_l = valHexStrB(Mid(crc4x, 3, 2))
    '
    Frame = Frame + Chr(crc_l) + Chr(crc_h) + Chr(3)
    '
    Msg1 = "TcpSendReturnData - DataLen: " + CStr(Len(Frame))
    AddToRtb3(Msg1, Color.DarkViolet, False) '
    '
    xsock.SendData(Frame) '
    '
NEXT_LINE_AFTER_ERROR:
    Exit Function
'
errHandler:
'
Msg1 = "TcpSendReturnData - Error: " + CStr(Err.Number And &HFFFF) + " - " + Err.Description
' Any error is logged, and the function returns without sending.
AddToRtb3(Msg1, Color.DarkViolet, True) '
'
Resume NEXT_LINE_AFTER_ERROR
End Function
'
#End Region
'
End Class
