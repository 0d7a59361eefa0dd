Imports System
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Net.Sockets
Imports skctrl4				'Bibliothek skctrl4.dll
Imports domcom4				'Bibliothek domcom4.dll
Imports GenTrsData			'Bibliothek GenTrsData.dll
Imports System.Data.SqlClient
Partial Public Class pelsazoF
    Inherits System.Windows.Forms.Form

    '******************************************************************************************
    Private Function HandleTcpData(ByVal xdata As String) As Boolean
        'Parameter: Stringdaten

        Dim tmpc(15) As Byte
        ' tmpc, tmpd and tmpe hold the first, second and third 16-byte block of the frame. Each is
        ' decrypted in place. After that, byte 0 of a block is its length marker and bytes 1 to 15
        ' are its payload.
        Dim tmpd(15) As Byte
        Dim tmpe(15) As Byte
        ' On an error, the handler at xErrTcpHandleData logs it and ends the function without a
        ' reply. An overflow (error 6) skips only the failing statement.
        On Error GoTo xErrTcpHandleData
        Dim datalen As Integer = Len(xdata)
        Dim addlen, blkcnt, blki, blks, i, j As Integer
        Dim IP_config_has_changed, NetworkChangedOK, NewKeySaved As Boolean
        Dim nr, s, resp, tmpAESKey As String
        Dim tmpIP_Add, tmpIP_Mask, tmpIP_Gtw, errmsg, errmsg1 As String
        Dim tmpSNr8, tmpDB2ServerName, tmpDBHost As String
        Dim tmpByt1, tmpByt2, tmpByt3, tmpByt4, tmpdata As String
        Dim tb3, tb4 As Integer
        ' A frame is STX, a length byte, 1 to 3 blocks of 16 bytes, two CRC bytes and ETX, so its
        ' length minus 5 must be a multiple of 16. A 21-character frame gives 16, which is one
        ' block. Every framing or CRC failure up to the decryption ends the function without any
        ' reply.
        addlen = datalen - 5
        blkcnt = addlen Mod 16
        If blkcnt <> 0 Then Exit Function
        blkcnt = addlen \ 16
        ' More than three blocks would not fit tmpc, tmpd and tmpe, so such frames are dropped.
        If blkcnt > 3 Then Exit Function
        ' The length byte counts the blocks plus both CRC bytes: Chr(18) for one block, Chr(34)
        ' for two, Chr(50) for three.
        addlen = addlen + 2
        If Mid(xdata, 1, 1) <> Chr(2) Then
            Exit Function
        End If
        If Mid(xdata, 2, 1) <> Chr(addlen) Then
            Exit Function
        End If
        ' The CRC starts at 0 and runs over every block byte and then over both CRC bytes. Because
        ' the sender appends its CRC low byte first, a frame that arrived intact leaves exactly 0.
        Dim CRC As Int16 = &H0
        Dim x As Integer
        i = 3
        For x = 1 To blkcnt
            For j = 0 To 15
                Select Case x
                    Case 1
                        tmpc(j) = Asc(Mid(xdata, i, 1))
                        CRC = M16C_crc16(tmpc(j), CRC)
                    Case 2
                        tmpd(j) = Asc(Mid(xdata, i, 1))
                        CRC = M16C_crc16(tmpd(j), CRC)
                    Case 3
                        tmpe(j) = Asc(Mid(xdata, i, 1))
                        CRC = M16C_crc16(tmpe(j), CRC)
                End Select
                i = i + 1
            Next j
        Next x
        ' i now points just past the last block, at the CRC low byte. tb1 and tb2 are reused
        ' further down for decrypted bytes.
        Dim tb1, tb2 As Byte
        tb1 = CByte(Asc(Mid(xdata, i, 1)))
        tb2 = CByte(Asc(Mid(xdata, i + 1, 1)))
        CRC = M16C_crc16(tb1, CRC)
        CRC = M16C_crc16(tb2, CRC)
        If CRC <> 0 Then
            Exit Function
        End If
        ' ETX is checked only after the CRC, on the last character of the frame.
        If Mid(xdata, datalen, 1) <> Chr(3) Then
            Exit Function
        End If
        ' Until a key has been taken over through commands K and O, AESKey32 is empty and the key
        ' from AES(False) decrypts. After that AESKey16 does. Only as many blocks as the frame
        ' carries are decrypted.
        If AESKey32 = "" Then
            tmpAESKey = AES(False)
        Else
            tmpAESKey = AESKey16
        End If
        AES.Decrypt4(tmpc, tmpAESKey, 10)	' 1 bis 3 Decrypt-Blöcke
        If blkcnt > 1 Then
            AES.Decrypt4(tmpd, tmpAESKey, 10)
        End If
        If blkcnt > 2 Then
            AES.Decrypt4(tmpe, tmpAESKey, 10)
        End If
        ' Each block but the last must start with &HF (15 payload bytes). The last block must
        ' start with &H1n, where n (1 to 15) is its number of payload bytes. addlen then becomes
        ' the payload length: with two blocks and &H17 in the second, 15 + 7 = 22. A marker that
        ' does not fit is answered with error AES.
        tb1 = tmpc(0)		 '1. Block immer auf gültigen Wert testen
        Select Case blkcnt
            Case 1
                If (tb1 And &HF0) <> &H10 Then
                    errmsg = "AES"
                    GoTo xT901
                End If
                addlen = tb1 And &HF			'addlen
                If addlen = 0 Then
                    errmsg = "AES"
                    GoTo xT901
                End If
            Case 2
                If tb1 <> &HF Then
                    errmsg = "AES"
                    GoTo xT901
                End If
                tb1 = tmpd(0)
                If (tb1 And &HF0) <> &H10 Then
                    errmsg = "AES"
                    GoTo xT901
                End If
                addlen = tb1 And &HF
                If addlen = 0 Then
                    errmsg = "AES"
                    GoTo xT901
                End If
                addlen = addlen + 15
            Case 3
                If tb1 <> &HF Then
                    errmsg = "AES"
                    GoTo xT901
                End If
                tb1 = tmpd(0)
                If tb1 <> &HF Then
                    errmsg = "AES"
                    GoTo xT901
                End If
                tb1 = tmpe(0)
                If (tb1 And &HF0) <> &H10 Then
                    errmsg = "AES"
                    GoTo xT901
                End If
                addlen = tb1 And &HF
                If addlen = 0 Then
                    errmsg = "AES"
                    GoTo xT901
                End If
                addlen = addlen + 30			'max. 45
        End Select

        ' tmpByt1 collects payload bytes 1 to 15 of each block in order, so its position k is
        ' payload byte k: tmpc(k) up to 15, then tmpd(k - 15). For addlen 22 the first block gives
        ' 15 bytes and the second 22 Mod 15 = 7. A last block whose Mod is 0 counts as full.
        tmpByt1 = ""
        For i = 1 To blkcnt
            If i = blkcnt Then
                If addlen Mod 15 = 0 Then
                    blks = 15
                Else
                    blks = addlen Mod 15		'Restlänge
                End If
            Else
                blks = 15
            End If
            Select Case i
                Case 1
                    For blki = 1 To blks		'1. Block (16Byte)
                        tmpByt1 = tmpByt1 & Chr(tmpc(blki))
                    Next
                Case 2
                    For blki = 1 To blks		'2. Block (16Byte)
                        tmpByt1 = tmpByt1 & Chr(tmpd(blki))
                    Next
                Case 3
                    For blki = 1 To blks		'3. Block (16Byte)
                        tmpByt1 = tmpByt1 & Chr(tmpe(blki))
                    Next
            End Select
        Next
        ' The decrypted payload is logged through AddToRtb3 twice, once as hex and once as ASCII,
        ' before the command is acted on.
        AddToRtb3("Decoded HexData: " & StringToHex2x(tmpByt1, False), Color.Black, False)
        AddToRtb3("Decoded AsciiData: " & AsciiStr(tmpByt1), Color.Black, False)

        ' Payload byte 1 is the command. Byte 2 and the value Extract_DeviceSNr reads from
        ' position 3 are checked against a type and a serial number. Parameters start at byte 7,
        ' so addlen 6 means a command without parameters. Every failed check leaves a code in
        ' errmsg and falls through to the error reply at xT901. Every accepted command sends its
        ' own reply and leaves.
        Dim tmpCmd As String = Chr(tmpc(1))
        Select Case tmpCmd
            Case "0" '	Kommando 0 - else Init-Problem!
                ' Command 0 is checked against DeviceTyp and DeviceSNr rather than PELSAZO_Typ and
                ' PELSAZO_SNr, and it needs no login. It gets a real answer only while no key is
                ' stored; once a key exists it gets NAK.
                If addlen <> 6 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> DeviceTyp Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> DeviceSNr Then
                            errmsg = "SNR"
                        Else
                            If AESKey32 = "" Then
                                ' Reply P carries the version's major and minor number as one byte
                                ' each. Then come the address, the subnet mask and the gateway as
                                ' four bytes each, then eleven "0" characters.
                                resp = "P" & PELSAZO_TypSNr5 & Chr(My.Application.Info.Version.Major And 255) & Chr(My.Application.Info.Version.Minor And 255)
                                tmpIP_Mask = IPF.IpToString4Hex(IP_SubnetMask)
                                tmpIP_Gtw = IPF.IpToString4Hex(IP_Gateway)
                                tmpIP_Add = Hex2StringToString(IPF.IpToString4Hex(IP_Address))
                                tmpIP_Gtw = Hex2StringToString(tmpIP_Gtw)
                                resp = resp & tmpIP_Add & Hex2StringToString(tmpIP_Mask) & tmpIP_Gtw & "00000000000"
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            Else
                                errmsg = "NAK"
                            End If
                        End If
                    End If
                End If

            Case "1" '	Kommando 1
                ' Command 1 takes "server;host" from byte 7 on. It is applied only while the ELS
                ' connection is not done or not ok, and only when both parts are non-empty, that
                ' is, when the semicolon is neither first nor last. The settings file is written
                ' only when a value changed. Update_ODBC_DSN is set in any case, so Timer2
                ' rewrites the data source and reconnects. The parameters are echoed in reply Q
                ' even when they were not applied.
                If addlen < 7 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                tmpByt2 = Mid(tmpByt1, 7)
                                If ElsConDone = False OrElse ElsConOk = False Then
                                    '*** ELS_DB_SERV und ELS_DB_HOST
                                    j = InStr(tmpByt2, ";")
                                    If j > 1 AndAlso j < Len(tmpByt2) Then
                                        tmpDB2ServerName = Mid(tmpByt2, 1, j - 1)
                                        tmpDBHost = Mid(tmpByt2, j + 1)
                                        If ELS_DB_SERV <> tmpDB2ServerName OrElse tmpDBHost <> ELS_DB_HOST Then
                                            ELS_DB_SERV = tmpDB2ServerName
                                            ELS_DB_HOST = tmpDBHost
                                            WriteIniString(ITT_Inifile, "Settings", "ELS_SQLservername", ELS_DB_SERV)
                                            WriteIniString(ITT_Inifile, "Settings", "ELS_DatabaseHost", ELS_DB_HOST)
                                        End If
                                        Update_ODBC_DSN = True
                                    End If
                                End If
                                resp = "Q" & PELSAZO_TypSNr5 & tmpByt2
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "A" '	Kommando A - Quittung
                ' Command A needs no login. The status byte holds EventMode in bit value 1,
                ' DeviceConOk in 2 and PSrvConOk in 4. CInt(True) is -1, hence Math.Abs. With
                ' EventMode and PSrvConOk set and DeviceConOk clear, the byte is 1 + 4 = 5.
                If addlen <> 6 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            tb4 = CByte(Math.Abs(CInt(EventMode)) + Math.Abs(CInt(DeviceConOk)) * 2 + Math.Abs(CInt(PSrvConOk)) * 4)
                            resp = "a" & PELSAZO_TypSNr5 & Chr(tb4)
                            TcpSendReturnData(tcpSocket, resp)
                            Exit Function
                        End If
                    End If
                End If

            Case "B" '	Kommando B
                If addlen <> 7 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                ' Byte 7 set to 1 switches event mode on; any other value switches
                                ' it off. Turning it on from off sets StammNrDeleteDone. Every B
                                ' command resets InactiveDeviceCount and saves the mode as 0 or 1.
                                tb1 = tmpc(7)	'1 oder 0
                                If EventMode = False AndAlso tb1 = 1 Then
                                    StammNrDeleteDone = True
                                End If
                                InactiveDeviceCount = 0
                                EventMode = (tb1 = 1)
                                WriteIniString(ITT_Inifile, "Settings", "EventMode", CStr(Math.Abs(CInt(EventMode))))
                                resp = "b" & PELSAZO_TypSNr5 & Chr(tb1)
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "G" '	Kommando G
                If addlen <> 6 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                ' Reply g carries the five bytes of DeviceTypSNr5, then DialogTyp2
                                ' and RS232Para2, each turned from two hex digits into one byte.
                                resp = "g" & PELSAZO_TypSNr5 & DeviceTypSNr5 & Chr(valHexStrB(DialogTyp2)) & Chr(valHexStrB(RS232Para2))
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "H" '	Kommando H
                If addlen <> 6 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                ' Reply h carries address, subnet mask and gateway in their
                                ' four-byte forms. These forms are refreshed when O applies a new
                                ' network setting.
                                resp = "h" & PELSAZO_TypSNr5 & IP_Address4
                                resp = resp & IP_SubnetMask4 & IP_Gateway4
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "I" '	Kommando I
                If addlen <> 6 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            tmpAESKey16 = ""
                            tmpAESKey32 = ""
                            tmpPSrvIPData = ""
                            tmpIP_Address = ""
                            tmpIP_SubnetMask = ""
                            tmpIP_Gateway = ""
                            tmpDialogTyp2 = ""
                            tmpRS232Para2 = ""
                            tmpDeviceTyp = 0  '3F -> 63 = SG1
                            tmpDeviceSNr = 0
                            tmpPSrvPort = 0
                            resp = "i" & PELSAZO_TypSNr5
                            TcpSendReturnData(tcpSocket, resp)
                            LoggedIn = True
                            Exit Function
                        End If
                    End If
                End If

            Case "J" '	Kommando J
                If addlen <> 6 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                ' PushParameter is kept as hex text and is returned as bytes.
                                resp = "j" & PELSAZO_TypSNr5 & Hex2StringToString(PushParameter)
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "K" '	Kommando K
                ' K carries a 16-byte key: bytes 7 to 15 of the first block and bytes 1 to 7 of
                ' the second, so addlen is 6 + 16 = 22. The key is kept as bytes in tmpAESKey16
                ' and as 32 hex digits in tmpAESKey32. It takes effect only on a logout O with
                ' byte 7 set to 1; the reply echoes the bytes.
                If addlen <> 22 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                tmpAESKey16 = Chr(tmpc(7))
                                tmpAESKey32 = hex0(tmpc(7), 2)
                                For i = 8 To 15
                                    tmpAESKey16 = tmpAESKey16 & Chr(tmpc(i))
                                    tmpAESKey32 = tmpAESKey32 & hex0(tmpc(i), 2)
                                Next i
                                For i = 1 To 7
                                    tmpAESKey16 = tmpAESKey16 & Chr(tmpd(i))
                                    tmpAESKey32 = tmpAESKey32 & hex0(tmpd(i), 2)
                                Next i
                                resp = "k" & PELSAZO_TypSNr5 & tmpAESKey16
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "L" '	Kommando L
                ' L takes the nine bytes 7 to 15 as 18 hex digits. Unlike the values that wait for
                ' O, it saves them at once.
                If addlen <> 15 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                PushParameter = hex0(tmpc(7), 2)
                                For i = 8 To 15
                                    PushParameter = PushParameter & hex0(tmpc(i), 2)
                                Next i
                                WriteIniString(ITT_Inifile, "Settings", "PushParameter", PushParameter)
                                resp = "l" & PELSAZO_TypSNr5 & Hex2StringToString(PushParameter)
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "O" '	Kommando O
                If addlen <> 7 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                LoggedIn = False
                                tb4 = CInt(tmpc(7))	'1 oder 0
                                resp = "o" & PELSAZO_TypSNr5 & Chr(tb4)
                                TcpSendReturnData(tcpSocket, resp)

                                If (tb4 = 1) Then
                                    If tmpPSrvIPData <> "" Then
                                        WriteIniString(ITT_Inifile, "Settings", "PSrv_IP_Address", tmpPSrvIPData)
                                        WriteIniString(ITT_Inifile, "Settings", "PSrv_Port", CStr(tmpPSrvPort))
                                        If tmpPSrvIPData = "0.0.0.0" Then
                                            PSrvIPData = ""
                                            WriteIniString(ITT_Inifile, "Settings", "EventMode", "0")
                                            EventMode = False
                                        Else
                                            PSrvIPData = tmpPSrvIPData
                                        End If
                                        PSrvPort = tmpPSrvPort
                                        PSrvIPData4 = StringC(Chr(0), 4)
                                        If IPF.IsIpAddr(PSrvIPData) Then
                                            PSrvIPData4 = Hex2StringToString(IPF.IpToString4Hex(PSrvIPData))
                                        End If
                                        ' PSrvPort2 holds the port as two bytes, high byte first.
                                        ' Port 5000 is "1388" in hex, which gives the bytes &H13
                                        ' and &H88.
                                        tmpByt1 = hex0(PSrvPort, 4)
                                        PSrvPort2 = Chr(valHexStrB(Mid(tmpByt1, 1, 2)))
                                        PSrvPort2 = PSrvPort2 & Chr(valHexStrB(Mid(tmpByt1, 3, 2)))
                                        tmpPSrvIPData = ""
                                        tmpPSrvPort = 0
                                    End If
                                    ' A key is taken only with all 32 hex digits. It is saved
                                    ' encrypted with AES.ELS2Key and replaces AESKey16 and
                                    ' AESKey32 at once, so the next frame must be encrypted with
                                    ' the new key. NewKeySaved suppresses the configuration check
                                    ' at the end.
                                    If Len(tmpAESKey32) = 32 Then
                                        tmpdata = AES.Encrypt4_32(tmpAESKey32, AES.ELS2Key)
                                        WriteIniString(ITT_Inifile, "Settings", "PELSAZO_Key", tmpdata)
                                        AESKey16 = tmpAESKey16
                                        AESKey32 = tmpAESKey32
                                        NewKeySaved = True
                                        tmpAESKey16 = ""
                                        tmpAESKey32 = ""
                                    End If
                                    ' tmpDeviceTyp is non-zero only after an accepted S command.
                                    ' For RS232 value 42, the serial port is closed, set to
                                    ' 38400,n,8,1 and reopened, but only when its settings differ.
                                    If tmpDeviceTyp Then
                                        Select Case tmpRS232Para2
                                            Case "42"
                                                If xcom1.Settings <> "38400,n,8,1" Then
                                                    xcom1.PortOpen = False  'Anpassen an Devices über config-Powerup
                                                    xcom1.Settings = "38400,n,8,1"
                                                    xcom1.PortOpen = True
                                                End If
                                        End Select
                                        DeviceTyp = tmpDeviceTyp
                                        DeviceTyp2 = hex0(DeviceTyp, 2)
                                        tmpDeviceTyp = 0
                                        DeviceSNr = tmpDeviceSNr
                                        DeviceSNr8 = hex0(DeviceSNr, 8)
                                        tmpDeviceSNr = 0
                                        ' DeviceTypSNr5 is the type byte followed by the serial
                                        ' number's four bytes, high byte first. Serial &H0001E240
                                        ' gives "0001E240" and the bytes 00, 01, E2 and 40.
                                        DeviceTypSNr5 = Chr(DeviceTyp)
                                        For i = 1 To 8 Step 2
                                            DeviceTypSNr5 = DeviceTypSNr5 & Chr(valHexStrB(Mid(DeviceSNr8, i, 2)))
                                        Next
                                        WriteIniString(ITT_Inifile, "Settings", "DeviceSNr", DeviceSNr8)
                                        DialogTyp2 = tmpDialogTyp2
                                        RS232Para2 = tmpRS232Para2
                                    End If
                                    ' ChangeIP applies the pending address. If LocalHostIP still
                                    ' differs afterwards, the message is logged and the function
                                    ' ends. That skips the settings file, the four-byte forms, the
                                    ' flags and the logout time that follow.
                                    If tmpIP_Address <> "" Then
                                        IP_Address = tmpIP_Address
                                        IP_SubnetMask = tmpIP_SubnetMask
                                        IP_Gateway = tmpIP_Gateway
                                        errmsg1 = ""
                                        NetworkChangedOK = ChangeIP(LocalHostIP, IP_Address, IP_SubnetMask, IP_Gateway, IP_config_has_changed, errmsg1)
                                        If errmsg1 <> "" Then
                                            AddToRtb3(errmsg1, Color.DarkViolet, True)
                                        End If
                                        If LocalHostIP <> IP_Address Then
                                            tmpByt1 = using2S("IP-Address (#) could not be changed to #.!", LocalHostIP, IP_Address)
                                            AddToRtb3(tmpByt1, Color.DarkViolet, True)
                                            Exit Function
                                        End If
                                        WriteIniString(ITT_Inifile, "Settings", "IP_Address", IP_Address)
                                        WriteIniString(ITT_Inifile, "Settings", "IP_SubnetMask", IP_SubnetMask)
                                        WriteIniString(ITT_Inifile, "Settings", "IP_Gateway", IP_Gateway)
                                        IP_Address4 = Hex2StringToString(IPF.IpToString4Hex(IP_Address))
                                        IP_SubnetMask4 = Hex2StringToString(IPF.IpToString4Hex(IP_SubnetMask))
                                        IP_Gateway4 = Hex2StringToString(IPF.IpToString4Hex(IP_Gateway))
                                        ' The program is asked to end only when the change
                                        ' succeeded and the system's IP configuration really
                                        ' changed, after the message lg(26)/lg(27) has been shown.
                                        If NetworkChangedOK = True Then
                                            LocalHostIP = IP_Address
                                            If IP_config_has_changed = True Then
                                                errmsg = lg(26) & " -> " & IP_Address & " - " & IP_SubnetMask & " - " & IP_Gateway
                                                errmsg = errmsg & vbNewLine & "(" & lg(27) & ")"
                                                MsgBox1(errmsg, MsgBoxStyle.Exclamation, "")
                                                CancelProgramRequest = True
                                            End If
                                        End If
                                    End If
                                    Show_udp19021F = False
                                    ' NetworkStateChanged is the same flag that the network
                                    ' availability handler in MAIN1 sets.
                                    NetworkStateChanged = True
                                    itt4ConfigDone = True
                                End If
                                ' A logout without a new key sets CheckElsIttConfig unless the
                                ' previous logout was at most 60000 ticks ago. LastLogoutTickCount
                                ' > nTick covers a tick counter that has wrapped. With the last
                                ' logout at 100000, one at 130000 gives no check, while one at
                                ' 170000 (70000 later) does.
                                Dim nTick As Integer = Get_TickCount()
                                If NewKeySaved = False Then
                                    If LastLogoutTickCount > nTick OrElse nTick - LastLogoutTickCount > 60000 Then
                                        CheckElsIttConfig = True
                                    End If
                                End If
                                LastLogoutTickCount = nTick
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "Q" '	Kommando Q
                ' Q needs at least the two port bytes and a first address byte, so addlen must be
                ' at least 12. The address stays pending until O applies it.
                If addlen < 12 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                ' The port is bytes 7 and 8, high byte first: &H13 and &H88 give
                                ' 19 * 256 + 136 = 5000.
                                tmpPSrvPort = tmpc(7)
                                tmpPSrvPort = tmpPSrvPort * 256
                                tmpPSrvPort = tmpPSrvPort + tmpc(8)
                                If tmpc(9) = 0 And tmpc(10) <> 0 Then
                                    s = ""
                                    j = MinI(addlen, 15)
                                    For i = 10 To j
                                        s = s & Chr(tmpc(i))
                                    Next i
                                    For i = 16 To addlen
                                        s = s & Mid(tmpByt1, i, 1)
                                    Next i
                                Else
                                    s = CStr(tmpc(9))
                                    For i = 10 To addlen
                                        s = s & "." & CStr(tmpc(i))
                                    Next i
                                End If
                                tmpPSrvIPData = s
                                ' Reply q echoes payload bytes 7 to addlen unchanged.
                                tmpdata = Chr(tmpc(7))
                                For i = 8 To addlen
                                    tmpdata = tmpdata & Mid(tmpByt1, i, 1)
                                Next i
                                resp = "q" & PELSAZO_TypSNr5 & tmpdata
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "R" '	Kommando R
                If addlen <> 6 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                resp = "r" & PELSAZO_TypSNr5 & PSrvPort2 & PSrvIPData4
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "S" '	Kommando S
                ' S sets a pending device. Type byte 7 must be &H3F, the serial number is read
                ' from position 8, dialog type byte 12 must be 01 and RS232 byte 13 must be &H42.
                ' Other values are answered with TYP or VAL. The device takes effect only on O
                ' with byte 7 set to 1.
                If addlen <> 13 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                tmpDeviceTyp = tmpc(7)
                                nr = hex0(tmpDeviceTyp, 2)
                                Select Case nr
                                    Case "3F"
                                    Case Else
                                        errmsg = "TYP"
                                        GoTo xT901
                                End Select
                                tmpDeviceSNr = Extract_DeviceSNr(8, tmpc)
                                tmpSNr8 = hex0(tmpDeviceSNr, 8)
                                tmpDialogTyp2 = hex0(tmpc(12), 2)
                                Select Case tmpDialogTyp2
                                    Case "01"
                                    Case Else
                                        errmsg = "VAL"
                                        GoTo xT901
                                End Select
                                tmpRS232Para2 = hex0(tmpc(13), 2)
                                Select Case tmpRS232Para2
                                    Case "42" '38400,n,8,1
                                    Case Else
                                        errmsg = "VAL"
                                        GoTo xT901
                                End Select
                                tmpByt3 = Chr(tmpDeviceTyp)
                                For i = 1 To 8 Step 2
                                    tmpByt3 = tmpByt3 & Chr(valHexStrB(Mid(tmpSNr8, i, 2)))
                                Next
                                resp = "s" & PELSAZO_TypSNr5 & tmpByt3 & Chr(tmpc(12)) & Chr(tmpc(13))
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "T" 	'	Kommando T
                ' T sets pending address, mask and gateway from twelve bytes starting at byte 7.
                ' The gateway's last three bytes are bytes 1 to 3 of the second block, so addlen
                ' is 6 + 12 = 18. The reply turns the three values back into four bytes each.
                If addlen <> 18 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else
                            If LoggedIn = False Then
                                errmsg = "NOL"
                            Else
                                tmpIP_Address = tmpc(7) & "." & tmpc(8) & "." & tmpc(9) & "." & tmpc(10)
                                tmpIP_SubnetMask = tmpc(11) & "." & tmpc(12) & "." & tmpc(13) & "." & tmpc(14)
                                tmpIP_Gateway = tmpc(15) & "." & tmpd(1) & "." & tmpd(2) & "." & tmpd(3)
                                tmpByt2 = IPF.IpToString4Hex(tmpIP_Address)
                                tmpByt3 = IPF.IpToString4Hex(tmpIP_SubnetMask)
                                tmpByt4 = IPF.IpToString4Hex(tmpIP_Gateway)
                                s = Hex2StringToString(tmpByt2)
                                tmpIP_Mask = Hex2StringToString(tmpByt3)
                                tmpIP_Gtw = Hex2StringToString(tmpByt4)
                                resp = "t" & PELSAZO_TypSNr5 & s & tmpIP_Mask & tmpIP_Gtw
                                TcpSendReturnData(tcpSocket, resp)
                                Exit Function
                            End If
                        End If
                    End If
                End If

            Case "U" '	Kommando U
                ' U needs no login and reads no parameter bytes. It answers with the version
                ' bytes, eleven "0" characters and two zero bytes.
                If addlen <> 8 Then
                    errmsg = "LEN"
                Else
                    tb2 = tmpc(2)
                    If tb2 <> PELSAZO_Typ Then
                        errmsg = "TYP"
                    Else
                        tb3 = Extract_DeviceSNr(3, tmpc)
                        If tb3 <> PELSAZO_SNr Then
                            errmsg = "SNR"
                        Else

                            'neuere/ältere Version?
                            resp = "u" & PELSAZO_TypSNr5 & Chr(My.Application.Info.Version.Major And 255) & Chr(My.Application.Info.Version.Minor And 255)
                            resp = resp & StringS("0", 11) & Chr(0) & Chr(0)
                            TcpSendReturnData(tcpSocket, resp)
                            Exit Function
                        End If
                    End If
                End If

            Case Else
                errmsg = "CMD"
        End Select
' The error reply is e, this station's type and serial number, and the code left in errmsg: AES,
' LEN, TYP, SNR, NOL, NAK, VAL or CMD.
xT901:
        resp = "e" & PELSAZO_TypSNr5 & errmsg
        TcpSendReturnData(tcpSocket, resp)
xT902:
        Exit Function

xErrTcpHandleData:
        errmsg1 = Err.Description
        ' Error 6 is overflow; Resume Next goes on with the statement after the failing one. Any
        ' other error is logged in red, and the function ends at xT902 without a reply.
        If Err.Number = 6 Then Resume Next
        AddToRtb3("TcpHandleData - " & using2S("Error: # (#)", CStr(Err.Number), errmsg1), Color.Red, True)
        Resume xT902
    End Function

End Class
