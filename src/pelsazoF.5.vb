Option Strict Off
Option Explicit On

Imports skwsock4
Imports skctrl4
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class pelsazoF
    Inherits System.Windows.Forms.Form
#Region "Declarations"
    '

    '

#End Region
    '
#Region "udp1"
    Private Function HandleUdp1Data(ByVal xdata As String) As Boolean '
        '
        Dim PlainB16(15) As Byte '
        Dim XorB16(15) As Byte '
        Dim CipherB16(15) As Byte '
        On Error GoTo errHandler
        Dim KeyName, Msg1, TmpS, Status5 As String
        Dim LocalHostNewIP, LocalHostSubnetMask, LocalHostGateway As String
        Dim xlen, ChkSum, ix, jx, ct1n4, CryptBytes, errnum As Int32
        Dim IP_config_has_changed, NetworkChangedOK As Boolean
        '
        Const CallSign5 As String = "D" '
        Const Passwd5 As String = "P" '
        Const Version5 As String = "V" '
        xlen = Len(xdata)
        Dim cs, rest As Int32
        rest = xlen - 5 'Start + Len + n x 16 Byte + crc_h + crc_l + End
        If rest Mod 16 <> 0 Then Exit Function '
        '
        cs = rest \ 16
        '
        If cs > 3 Then Exit Function '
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
        For ct1n4 = 1 To cs
            '
            For jx = 0 To 15 '16 Byte je AES-Block
                Select Case ct1n4
                    Case 1
                        PlainB16(jx) = Asc(Mid(xdata, ix, 1)) '
                        crc16 = M16C_crc16(PlainB16(jx), crc16)
                    Case 2
                        XorB16(jx) = Asc(Mid(xdata, ix, 1)) '
                        crc16 = M16C_crc16(XorB16(jx), crc16)
                    Case 3
                        CipherB16(jx) = Asc(Mid(xdata, ix, 1)) '
                        crc16 = M16C_crc16(CipherB16(jx), crc16)
                End Select
                ix = ix + 1
            Next jx
        Next ct1n4
        '
        ' crc vom End auslesen
        Dim crcByte1 As Byte = Asc(Mid(xdata, ix, 1))
        Dim crcByte2 As Byte = Asc(Mid(xdata, ix + 1, 1))
        '
        ' verarbeiten
        crc16 = M16C_crc16(crcByte1, crc16) '
        crc16 = M16C_crc16(crcByte2, crc16)

        If crc16 <> 0 Then Exit Function '
        '
        'Stop-Byte
        If Mid(xdata, xlen, 1) <> Chr(3) Then Exit Function '
        '
        KeyName = AES(False) ' Passwort ermitteln
        AES.Decrypt4(PlainB16, KeyName, 10) '
        If cs > 1 Then AES.Decrypt4(XorB16, KeyName, 10) '
        If cs > 2 Then AES.Decrypt4(CipherB16, KeyName, 10) '
        '
        'Len ermitteln - 1. Byte jedes AES-Blocks ist das LEN-Byte
        '
        ix = PlainB16(0)

        '
        Select Case cs
            '
            Case 1
                If (ix And &HF0) <> &H10 Then GoTo ERR_AES '
                '
                CryptBytes = ix And &HF
                '
                If CryptBytes = 0 Then GoTo ERR_AES '
                '
            Case 2
                If ix <> &HF Then GoTo ERR_AES '
                '
                ix = XorB16(0) '
                If (ix And &HF0) <> &H10 Then GoTo ERR_AES '
                '
                CryptBytes = (ix And &HF)
                '
                If CryptBytes = 0 Then GoTo ERR_AES '

                CryptBytes = CryptBytes + 15
            Case 3

                If ix <> &HF Then GoTo ERR_AES '
                '
                ix = XorB16(0)
                '
                If ix <> &HF Then GoTo ERR_AES '
                ix = CipherB16(0)
                If (ix And &HF0) <> &H10 Then GoTo ERR_AES '
                '
                CryptBytes = (ix And &HF)
                '
                If CryptBytes = 0 Then GoTo ERR_AES '
                '
                CryptBytes = CryptBytes + 30

        End Select
        '
        Dim DecacryptedDataB8 As String = ""
        '
        For ct1n4 = 1 To cs
            If ct1n4 = cs Then
                If (CryptBytes Mod 15) = 0 Then
                    ix = 15
                Else
                    ix = CryptBytes Mod 15
                End If
            Else
                ix = 15
            End If
            Select Case ct1n4
                Case 1
                    '
                    For jx = 1 To ix
                        DecacryptedDataB8 = DecacryptedDataB8 + Chr(PlainB16(jx))
                    Next jx
                    '
                Case 2
                    '
                    For jx = 1 To ix
                        DecacryptedDataB8 = DecacryptedDataB8 + Chr(XorB16(jx))
                    Next jx
                    '
                Case 3
                    '
                    For jx = 1 To ix
                        DecacryptedDataB8 = DecacryptedDataB8 + Chr(CipherB16(jx))
                    Next jx

            End Select
        Next ct1n4
        '
        AddToRtb1("Decoded HexData: " + StringToHex2x(DecacryptedDataB8, False), Color.Black, False)
        AddToRtb1("Decoded AsciiData: " + AsciiStr(DecacryptedDataB8), Color.Black, False)
        '
        Dim Typ As String = Chr(PlainB16(1)) 'Typ-Byte
        '
        Select Case Typ
            '
            'Format des Payload:
            ' 1 Byte Typ-ID z.B. "D"
            ' 1 Byte Serien-Nummer-Prefix
            ' 4 Byte Serien-Nummer
            '
            Case CallSign5 'Status-Request
                '
                If CryptBytes <> 8 Then GoTo ERR_LEN '
                '
                Dim LevelP As Byte = PlainB16(2) 'Level-Byte
                '
                Dim DeviceSNr As Int32
                '
                Select Case FUNCTIONS1.hex0(LevelP, 2)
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
                DeviceSNr = Extract_DeviceSNr(3, PlainB16)
                '
                Status5 = "" '
                ComSendReceiveActive = True '
                DoEvents() '
                '
                For ct1n4 = 1 To 4
                    ChkSum = domcom.Send_Command(LevelP, DeviceSNr, "R", -1, 0, 400, 0, False, False, False, False, False, Status5)
                    '
                    Msg1 = "StatusRequest -> " + FUNCTIONS1.hex0(LevelP, 2) + "." + FUNCTIONS1.hex0(DeviceSNr, 8) + " - rc = " + CStr(ChkSum)
                    AddToRtb1(Msg1, Color.DarkViolet, False)
                    '
                    If ChkSum = 0 Then ' Status 0
                        Status5 = "d" + Chr(PlainB16(2)) + Chr(PlainB16(3)) + Chr(PlainB16(4)) + Chr(PlainB16(5)) + Chr(PlainB16(6))
                        Status5 = Status5 + Chr(PlainB16(7)) + Chr(PlainB16(8))
                        Status5 = Status5 + PELSAZO_TypSNr5 + Chr(My.Application.Info.Version.Major And &HFF) + Chr(My.Application.Info.Version.Minor And &HFF)
                        Udp1SendReturnData(udpSock1, Status5)
                        Exit For
                    End If
                    pause(200) '
                Next ct1n4
                '
                ComSendReceiveActive = False '
                DoEvents() '
                '
            Case Passwd5 'IP-Einstellung
                '
                If CryptBytes <> 18 Then GoTo ERR_LEN '
                '
                Dim LevelLCR As Byte = PlainB16(2) 'Level-Byte
                Dim DeviceSNr As Int32 = Extract_DeviceSNr(3, PlainB16)
                '
                If LevelLCR <> PELSAZO_Typ Or DeviceSNr <> PELSAZO_SNr Then Exit Function
                '
                Status5 = "p" + PELSAZO_TypSNr5 '
                '
                For ct1n4 = 7 To 15 '
                    Status5 = Status5 + Chr(PlainB16(ct1n4)) '
                Next ct1n4
                '
                For ct1n4 = 1 To 3 '
                    Status5 = Status5 + Chr(XorB16(ct1n4)) '
                Next ct1n4
                '
                Udp1SendReturnData(udpSock1, Status5)
                '
                'IP-Adresse, Subnetz-Maske und Gateway
                LocalHostNewIP = CStr(PlainB16(7)) + "." + CStr(PlainB16(8)) + "." + CStr(PlainB16(9)) + "." + CStr(PlainB16(10))
                LocalHostSubnetMask = CStr(PlainB16(11)) + "." + CStr(PlainB16(12)) + "." + CStr(PlainB16(13)) + "." + CStr(PlainB16(14))
                LocalHostGateway = CStr(PlainB16(15)) + "." + CStr(XorB16(1)) + "." + CStr(XorB16(2)) + "." + CStr(XorB16(3))
                '
                If LocalHostSubnetMask = "0.0.0.0" Then LocalHostSubnetMask = "255.255.255.0"
                If LocalHostGateway = "0.0.0.0" Then LocalHostGateway = ""
                '
                TmpS = ""
                NetworkChangedOK = GET_CHANGE_IP1.ChangeIP(LocalHostIP, LocalHostNewIP, LocalHostSubnetMask, LocalHostGateway, IP_config_has_changed, TmpS)
                If TmpS <> "" Then AddToRtb1(TmpS, Color.DarkViolet, True)
                '
                If LocalHostIP <> LocalHostNewIP Then
                    Msg1 = using2S("IP-Address (#) could not be changed to #.!", LocalHostIP, LocalHostNewIP)
                    AddToRtb1(Msg1, Color.DarkViolet, True)
                    Exit Function
                End If
                '
                If LocalHostGateway = "" Then LocalHostGateway = "0.0.0.0"
                '
                WriteIniString(ITT_Inifile, "Settings", "IP_Address", LocalHostNewIP)
                WriteIniString(ITT_Inifile, "Settings", "IP_SubnetMask", LocalHostSubnetMask)
                WriteIniString(ITT_Inifile, "Settings", "IP_Gateway", LocalHostGateway)
                '
                IP_Address = LocalHostNewIP
                IP_Address4 = Hex2StringToString(IPF.IpToString4Hex(IP_Address))
                IP_SubnetMask = LocalHostSubnetMask
                IP_SubnetMask4 = Hex2StringToString(IPF.IpToString4Hex(IP_SubnetMask))
                If LocalHostGateway = "" Then LocalHostGateway = "0.0.0.0"
                IP_Gateway = LocalHostGateway
                IP_Gateway4 = Hex2StringToString(IPF.IpToString4Hex(IP_Gateway))
                '
                If NetworkChangedOK Then
                    LocalHostIP = LocalHostNewIP
                    If IP_config_has_changed Then
                        Msg1 = lg(26) + " -> " + LocalHostNewIP + " - " + LocalHostSubnetMask + " - " + LocalHostGateway
                        Msg1 = Msg1 + vbCrLf + "(" + lg(27) + ")"
                        MsgBox(Msg1, MsgBoxStyle.Exclamation)
                        CancelProgramRequest = True
                    End If
                End If
                '
                NetworkStateChanged = True
                itt4ConfigDone = True

            Case Version5 'Version
                If CryptBytes <> 1 Then GoTo ERR_LEN '
                Status5 = "v" + PELSAZO_TypSNr5 + Chr(My.Application.Info.Version.Major And &HFF) + Chr(My.Application.Info.Version.Minor And &HFF)
                'Major.Minor
                Status5 = Status5 + StringS("0", 11)
                Udp1SendReturnData(udpSock1, Status5)
            Case Else
                GoTo ERR_CMD '
        End Select
        '
        Exit Function '
        '
ERR_AES: 'Ungültiger AES-Block
        Status5 = "AES"
        GoTo ERR_CMD_LEN '
        '
ERR_TYP: '
        Status5 = "TYP"
        GoTo ERR_CMD_LEN '
        '
ERR_LEN: '
        Status5 = "LEN"
        GoTo ERR_CMD_LEN '
        '
ERR_CMD: 'Ungültiges Kommando
        Status5 = "CMD" '
ERR_CMD_LEN: '
        '
        Status5 = "e" + PELSAZO_TypSNr5 + Status5 '
        '
        Udp1SendReturnData(udpSock1, Status5) '
        '
ExitHandleUdp1Data:
        Exit Function '
'
errHandler:
'
TmpS = Err.Description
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
    AddToRtb1(using1I("DataArrival - Bytes: #", bytesTotal), Color.Black, False)
    AddToRtb1("RemoteHostIP: " & udpSock1.RemoteHostIP, Color.Black, False)
    AddToRtb1("RemotePort: " & CStr(udpSock1.RemotePort), Color.Black, False) '
    '
    If Show_udp19021F = False Then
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
    Dim DataLen, BlocksPerString, ix, jx, CryptBytes, crc_h, crc_l As Int32
    Dim crc16 As Short
    Dim PlainB16(15) As Byte
    Dim KeyName, RT3, TmpS, Msg1 As String
    On Error GoTo errHandler
    '
    'Key erzeugen
    If AESKey32 = "" Then
        KeyName = AES(False) ' Passwort ermitteln
    Else
        KeyName = AESKey16
    End If
    '
    'zu sendende Daten aufbereiten (Beliebig lang(DataLen))
    DataLen = Len(sData)
    CryptBytes = DataLen
    'n x 15 then add zero's
    While CryptBytes Mod 15 <> 0
        sData = sData + vbNullChar
        CryptBytes = Len(sData)
    End While
    '
    Dim ct1n4 As Int32
    'crc16 
    crc16 = 0
    BlocksPerString = (CryptBytes \ 15)
    '
    'cmd string  (2 Byte)
    RT3 = Chr(2) + Chr(BlocksPerString * 16 + 2)
    '
    'cmd string Data (n Bytes)
    TmpS = ""
    '
    For ix = 1 To CryptBytes Step 15
        ct1n4 = ct1n4 + 1
        If ct1n4 = BlocksPerString Then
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
        AES.Encrypt4(PlainB16, KeyName, 10)
        'setup cmd_str
        For jx = 0 To 15
            '
            RT3 = RT3 + Chr(PlainB16(jx))
            TmpS = TmpS + hex0(PlainB16(jx), 2)
            '
            crc16 = M16C_crc16(PlainB16(jx), crc16)
        Next jx
    Next ix
    ' crc als "Klartext" zufügen (Low-Byte zuerst)
    Dim crc4x As String
    '
    crc4x = hex0(crc16, 4)
    crc_h = valHexStrB(Mid(crc4x, 1, 2))
    crc_l = valHexStrB(Mid(crc4x, 3, 2))
    '
    RT3 = RT3 + Chr(crc_l) + Chr(crc_h) + Chr(3)
    '
    Msg1 = "TcpSendReturnData - DataLen: " + CStr(Len(RT3))
    AddToRtb3(Msg1, Color.DarkViolet, False) '
    '
    xsock.SendData(RT3) '
    '
NEXT_LINE_AFTER_ERROR:
    Exit Function
'
errHandler:
'
Msg1 = "TcpSendReturnData - Error: " + CStr(Err.Number And &HFFFF) + " - " + Err.Description
AddToRtb3(Msg1, Color.DarkViolet, True) '
'
Resume NEXT_LINE_AFTER_ERROR
End Function
'
#End Region
#Region "dom1"
#End Region
'
End Class
