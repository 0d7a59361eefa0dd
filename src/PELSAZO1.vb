' Keeps program-wide state in shared fields: settings, objects for communication, encryption and
' databases, and connection flags. It also has helpers for INI files, log and data files, message
' boxes, a single tick timer, AES block framing, and writing decoded time-zone, holiday and
' vacation blocks to ODBC tables. MainInit fills the state at startup. It reads pelsazo.ini, loads
' the text table lg, creates the shared objects, derives binary forms of serials, IP addresses,
' key and port, and then resolves how both databases are started. Anything that uses lg, AES,
' AESKey16 or the ITT_DB_* values depends on MainInit having run first.
Imports skwcomm4
Imports skwsock4
Imports GenTrsData
Imports Microsoft.VisualBasic.Compatibility.VB6

Module PELSAZO1

    ''' <summary>
    ''' MAX_SZ is both the upper bound of lg and the count passed to LoadTextFile, so lg has indices
    ''' 0 to 96 and every lg(...) lookup must stay within that range.
    ''' </summary>
    Public Const MAX_SZ As Integer = 96
    Public lg(MAX_SZ) As String
    ''' <summary>
    ''' Five validity strings in slots 0 to 4, each held at eight characters by MainInit, which uses
    ''' "00173201" for any slot read empty or with the wrong length.
    ''' </summary>
    Public SetValidTo(4) As String

    ''' <summary>
    ''' These objects are created once in MainInit and are Nothing until then, so the AES and IP
    ''' helpers below must not be called before it.
    ''' </summary>
    Public AES As AES128
    Public IPF As IP_FCT
    Public xcom1 As xcomm
    Public xcom2 As xcomm
    Public domcom As domcom4.domcom
    Public els4db1 As clsEls4DB
    Public itt4db1 As clsItt4DB1
    Public itt4db2 As clsItt4DB2
    Public itt4db3 As clsItt4DB3

    Public KUNDEN_SERIENNR As String
    Public KUNDEN_NAME As String
    Public KUNDE_BEZ As String
    Public MAX_PERSON As Integer
    Public MAX_USER As Integer
    Public MAX_MANDANT As Integer
    Public MAX_LESER As Integer
    Public OPTIONEN As Integer
    Public ANLAGEN_NR As Integer
    Public ANLAGEN_NR_ALT As Integer
    Public ELS_LANGUAGE As Integer
    Public FTagKalenderNr As Integer
    Public Wochentag As Integer

    Public AppTitle As String
    Public AppDir As String
    Public AppDir0 As String
    Public ITT_Inifile As String
    Public ITT_Inifile2 As String

    Public PC_NAME As String
    Public karte As String
    Public leser As String
    Public gruppe As String

    Public ITT_GROUP_ID As Integer = 0
    Public ITT_DEVICE_NR As Integer = -1

    Public ElsCheckAll As Boolean = True

    Public RestartErrorMsg As String
    Public ITT_DEVICE_DESC As String

    ''' <summary>
    ''' The ...2 strings hold hex text, the ...8 strings hold eight hex digits from the ini, and the
    ''' ...5 strings hold five raw characters (type byte plus four serial bytes) built from them in
    ''' MainInit.
    ''' </summary>
    Public PELSAZO_Typ2 As String
    Public PELSAZO_SNr8 As String
    Public PELSAZO_TypSNr5 As String
    Public DeviceTyp2 As String
    Public DeviceSNr8 As String
    Public DeviceTypSNr5 As String
    Public DialogTyp2 As String

    Public RS232Para2 As String

    ''' <summary>
    ''' Each IP setting is kept twice: as the text from the ini and, in the ...4 variant, as its
    ''' four-character binary form, which is only built when the text is not empty.
    ''' </summary>
    Public IP_Address As String
    Public IP_Address4 As String
    Public IP_SubnetMask As String
    Public IP_SubnetMask4 As String
    Public IP_Gateway As String
    Public IP_Gateway4 As String

    ''' <summary>
    ''' AESKey32 also selects the key used by Encode_1_15 and Decode_1_15: empty means AES.ELS2Key,
    ''' non-empty means AESKey16, the 16-character packed form of the same hex key.
    ''' </summary>
    Public AESKey32 As String
    Public AESKey16 As String

    ''' <summary>
    ''' PSrvIPData4 and PSrvPort2 are the binary forms of the push server address and port, four and
    ''' two characters long, built in MainInit.
    ''' </summary>
    Public PSrvIPData As String
    Public PSrvIPData4 As String
    Public PSrvPort As Integer
    Public PSrvPort2 As String
    Public PushParameter As String
    Public EventMode As Boolean
    Public PSrvConOkCnt As Long
    Public PSrvConFailedCnt As Long

    Public LocalHostIP As String

    Public PELSAZO_Typ As Byte
    Public DeviceTyp As Byte
    Public DeviceSNr As Integer
    Public PELSAZO_SNr As Integer

    Public DEVICE_COM_A As Integer
    Public DEVICE_COM_B As Integer
    Public OBJECT_PWD As Integer

    Public PRO_TRSCONFIG As Byte

    Public DO_DEBUGMODE As Boolean
    Public DO_WINDOWMODE As Boolean
    Public DO_WRITEALLBLOCKS As Boolean

    Public NetworkAvailable As Boolean
    Public NetworkStateChanged As Boolean
    Public DENY_VALNONO As Boolean
    Public XXX_ITT As String

    Public ShowLanguageFlag As Boolean
    Public ShowEls4DbConIcon As Boolean
    Public xLG_PG As Integer

    Public ForceStammNrUpdateCnt As Integer
    Public ReplaceNameInfoOnAccess As Integer

    Public DeviceConOk As Boolean
    Public DeviceConDone As Boolean

    Public PSrvConOk As Boolean
    Public PSrvConDone As Boolean

    Public ElsConOk As Boolean
    Public ElsConDone As Boolean

    Public CancelProgram As Boolean
    Public CancelProgramRequest As Boolean
    Public RestartRequired As Boolean
    Public itt4ConfigDone As Boolean

    Public touchscreenF_loaded As Boolean

    Public StammNrUpdateDone As Boolean
    Public StammNrDeleteDone As Boolean
    Public CheckStammNrActive As Boolean

    Public HandleTrsDataActive As Boolean

    Private DisableTrsCheckTimerLock As New Object

    ''' <summary>
    ''' Uses AppTitle as the caption when none is given. DoEvents before and after lets pending
    ''' window messages run so the screen is repainted, which also means other event handlers can
    ''' run during this call.
    ''' </summary>
    Public Function MsgBox1(ByVal xText As String, _
                            ByVal xType As Microsoft.VisualBasic.MsgBoxStyle, _
                            Optional ByVal xCaption As String = "") As Microsoft.VisualBasic.MsgBoxResult

        DoEvents()
        If xCaption = "" Then
            MsgBox1 = MsgBox(xText, xType, AppTitle)
        Else
            MsgBox1 = MsgBox(xText, xType, xCaption)
        End If
        DoEvents()

    End Function

    ''' <summary>
    ''' Builds readable error text from a VB error object: the low 16 bits of the number, shown in
    ''' hex and decimal through the lg(62) template, then the description. For example, an
    ''' Err.Number of -2147024891 masks to 5, giving "0x5" and "5".
    ''' </summary>
    Public Function BuildErrMsg( _
                ByVal xError As ErrObject, _
                ByVal info As String) As String

        Dim s As String
        Dim lngErrNum0 As Integer
        Dim ErrNumHex As String
        Dim ErrDscrptn As String
        Dim ErrSource As String

        lngErrNum0 = xError.Number And 65535
        ErrDscrptn = xError.Description
        ErrSource = xError.Source
        ErrNumHex = "0x" & Hex(lngErrNum0)

        ' A numeric or empty Source names nothing useful, so info is used on its own in that case.
        If ErrSource <> "" AndAlso Not IsNumeric(ErrSource) Then
            s = Format2(info, ErrSource)
        Else
            s = info
        End If

        s = s & vbCrLf & using1S(lg(62), _
            Format2(ErrNumHex, CStr(lngErrNum0)))
        s = Format2(s, ErrDscrptn)

        BuildErrMsg = s

    End Function

    ''' <summary>
    ''' Reads one value through the Win32 GetPrivateProfileString call into a 256-character buffer
    ''' and returns as many characters as the call reports copied. A missing key or file yields
    ''' DefaultString, and a longer value comes back cut to fit the buffer. Callers pass a default
    ''' such as "@@" when they must tell a missing key from an empty one.
    ''' </summary>
    Public Function SearchIniString(ByVal Inifile As String, _
                                    ByVal section As String, _
                                    ByVal SearchString As String, _
                                    ByVal DefaultString As String) As String

        Dim Value As String
        Dim section1 As String
        Dim KeyString1 As String
        Dim DefaultString1 As String
        Dim size As Integer
        Dim Lenval As Integer
        Dim Inifile1 As String

        ' The explicit Chr(0) terminators hand each argument to the API as a terminated C string.
        section1 = section & Chr(0)
        KeyString1 = SearchString & Chr(0)
        DefaultString1 = DefaultString & Chr(0)
        size = 256
        Value = New String(Chr(0), size)
        Inifile1 = Inifile & Chr(0)

        Lenval = GetPrivateProfileString(section1, KeyString1, _
                                        DefaultString1, Value, _
                                        size, Inifile1)
        ' Lenval excludes the terminator, so Mid drops the unused zeros left in the buffer.
        SearchIniString = Mid(Value, 1, Lenval)

    End Function

    ''' <summary>
    ''' Writes or replaces one key; the profile API creates the section, and the file, when they do
    ''' not exist yet.
    ''' </summary>
    Public Sub WriteIniString(ByVal Inifile As String, _
                              ByVal section As String, _
                              ByVal KeyString As String, _
                              ByVal WriteString As String)

        Dim section1 As String
        Dim KeyString1 As String
        Dim WriteString1 As String

        section1 = section & Chr(0)
        KeyString1 = KeyString & Chr(0)
        WriteString1 = WriteString & Chr(0)
        WritePrivateProfileString(section1, KeyString1, _
                                  WriteString1, Inifile & Chr(0))

    End Sub

    ''' <summary>
    ''' Reads before writing so an unchanged file is left untouched. Because the read uses an empty
    ''' default, writing an empty string to a missing key is skipped as well.
    ''' </summary>
    Public Sub WriteIniStringIfUnequal(ByVal Inifile As String, _
                                       ByVal section As String, _
                                       ByVal KeyString As String, _
                                       ByVal WriteString As String)

        If SearchIniString(Inifile, section, KeyString, "") <> WriteString Then
            Call WriteIniString(Inifile, section, KeyString, WriteString)
        End If

    End Sub

    ''' <summary>
    ''' Removes a single key by passing 0 in place of the value string, which the profile API treats
    ''' as a request to delete the key.
    ''' </summary>
    Public Sub DeleteIniString(ByVal Inifile As String, _
                               ByVal section As String, _
                               ByVal KeyString As String)

        Dim section1 As String
        Dim KeyString1 As String

        section1 = section & Chr(0)
        KeyString1 = KeyString & Chr(0)
        DeletePrivateProfileString(section1, KeyString1, 0, Inifile & Chr(0))

    End Sub

    ''' <summary>
    ''' tick0 and tickt are the only state of xTimer1, so there is one timer for the whole program
    ''' and a second start overwrites the first.
    ''' </summary>
    Private tick0 As Integer
    Private tickt As Integer
    ''' <summary>
    ''' Mode 1 starts the timer for msec milliseconds and returns False. Mode 2 returns True once
    ''' the elapsed ticks reach the duration: started at 1000 with 500, a check at 1499 gives False
    ''' and one at 1500 gives True. Any other mode returns False.
    ''' </summary>
    Public Function xTimer1(ByVal msec As Integer, _
                            ByVal mode As Integer) As Boolean

        Select Case mode
            Case 1  'start
                tick0 = Get_TickCount()
                tickt = msec
            Case 2 ' check
                Dim tick00 As Integer
                tick00 = Get_TickCount()
                ' A current tick below tick0 means the counter wrapped, which is treated as
                ' expired. Clearing tickt makes every later check return True until the next
                ' start.
                If tick0 > tick00 OrElse _
                   tick00 - tick0 >= tickt Then
                    tickt = 0
                    xTimer1 = True
                End If
        End Select

    End Function

    ''' <summary>
    ''' Tests for a file by opening it for shared reading and closing it at once, so any file the
    ''' open fails on, for example one without read rights, counts as absent. With DisplayErrMsg,
    ''' the lg(63) message shows the error and the file name.
    ''' </summary>
    Public Function FileExists(ByVal FileName As String, _
                               ByVal DisplayErrMsg As Boolean) As Boolean

        Dim fh As Integer
        Dim ErrMsg As String
        Dim ErrNum As Integer

        On Error GoTo IoErrorHandler

        fh = FreeFile()
        FileOpen(fh, FileName, OpenMode.Input, _
                 OpenAccess.Read, OpenShare.Shared)

        ' File found/OK !
        FileClose(fh)
        FileExists = True
        Exit Function

IoErrorExit:

        Exit Function

IoErrorHandler:

        If DisplayErrMsg Then
            ErrNum = Err.Number
            ErrMsg = Format2(CStr(ErrNum), Err.Description)
            MsgBox1(using2S(lg(63), ErrMsg, _
                   FileName), MsgBoxStyle.Exclamation)
        End If
        Resume IoErrorExit

    End Function

    ''' <summary>
    ''' Launches a command line with Shell and returns True when no error is raised; ErrorMsg is
    ''' only set on failure.
    ''' </summary>
    Public Function StartProgram(ByVal xFile As String, _
                                 ByRef ErrorMsg As String, _
                                 Optional ByVal WithFocus As Boolean = False) As Boolean

        ' The hourglass pointer doubles as a busy flag: while it is not the default pointer, a new
        ' call only beeps and returns False.
        If ScreenMousePointer <> MousePointerConstants.vbDefault Then Beep() : Exit Function

        ScreenMousePointer = MousePointerConstants.vbHourglass

        On Error GoTo StartProgramErr

        If WithFocus Then
            ' With focus, Shell waits up to 2000 ms for the started program to end. A program
            ' still running after that is not an error, so the call still returns True.
            Shell(xFile, AppWinStyle.NormalFocus, True, 2000)
        Else
            Shell(xFile, AppWinStyle.NormalNoFocus)
        End If

        StartProgram = True

StartProgramErrXX:

        ' The success and error paths both pass here, so the pointer is always reset and the busy
        ' check above is released.
        ScreenMousePointer = MousePointerConstants.vbDefault
        Exit Function

StartProgramErr:

        ErrorMsg = BuildErrMsg(Err(), Format2("StartProgram", xFile))
        Resume StartProgramErrXX

    End Function

    ''' <summary>
    ''' One lock object per file kind serialises writers inside this process; the LockWrite share
    ''' mode in the X variant keeps other processes from writing while the file is open.
    ''' </summary>
    Private WriteLogFileLock As New Object

    ''' <summary>
    ''' Entry point for use from several threads; WriteLogFileX takes no lock of its own, so
    ''' concurrent callers should come through here.
    ''' </summary>
    Public Sub WriteLogFile(ByVal f As String, ByVal s As String)

        SyncLock WriteLogFileLock
            WriteLogFileX(f, s)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Appends one line of the form "time: text" to file f, creating the file when it does not
    ''' exist. Errors are not raised to the caller but shown in a message box.
    ''' </summary>
    Public Sub WriteLogFileX(ByVal f As String, ByVal s As String)

        Dim fh As Integer
        Dim ErrNum As Integer
        Dim ErrDsc As String
        Dim s1 As String

        On Error GoTo IoErrorHandler

        fh = FreeFile()
        FileOpen(fh, f, OpenMode.Append, _
                 OpenAccess.Write, OpenShare.LockWrite)

        ' Print To The File
        Print(fh, TimeString & ": ")
        PrintLine(fh, s)

        FileClose(fh)
        ' Zeroing fh marks the handle as closed, so the exit code does not close it again.
        ' FreeFile never returns 0, so fh > 0 there means a file is still open after an error.
        fh = 0

IoErrorExit:

        If fh > 0 Then
            ' Errors while closing after a failure are ignored, so the message already shown is
            ' not followed by a second one.
            On Error Resume Next
            FileClose(fh)
            On Error GoTo 0
        End If
        Exit Sub

IoErrorHandler:

        ErrNum = Err.Number
        ErrDsc = Err.Description
        s1 = using2S("WriteLogFile (#) - #", f, s)
        s1 = s1 & vbCrLf
        s1 = s1 & using2S("Error: # - #", CStr(ErrNum), _
                          ErrDsc)
        MsgBox1(s1, MsgBoxStyle.Exclamation)
        Resume IoErrorExit

    End Sub

    Private WriteDatFileLock As New Object

    ''' <summary>
    ''' Same locking wrapper as WriteLogFile, with its own lock, so log and data writes do not block
    ''' each other.
    ''' </summary>
    Public Sub WriteDatFile(ByVal f As String, ByVal s As String)

        SyncLock WriteDatFileLock
            WriteDatFileX(f, s)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Like WriteLogFileX, but writes s exactly as given, with no time prefix or line end, so
    ''' callers supply their own separators.
    ''' </summary>
    Public Sub WriteDatFileX(ByVal f As String, ByVal s As String)

        Dim fh As Integer
        Dim ErrNum As Integer
        Dim ErrDsc As String
        Dim s1 As String

        On Error GoTo IoErrorHandler

        fh = FreeFile()
        FileOpen(fh, f, OpenMode.Append, _
                 OpenAccess.Write, OpenShare.LockWrite)

        ' Print To The File
        Print(fh, s)

        FileClose(fh)
        fh = 0

IoErrorExit:

        If fh > 0 Then
            On Error Resume Next
            FileClose(fh)
            On Error GoTo 0
        End If
        Exit Sub

IoErrorHandler:

        ErrNum = Err.Number
        ErrDsc = Err.Description
        s1 = using2S("WriteDatFile (#) - #", f, s)
        s1 = s1 & vbCrLf
        s1 = s1 & using2S("Error: # - #", CStr(ErrNum), _
                           ErrDsc)
        MsgBox1(s1, MsgBoxStyle.Exclamation)
        Resume IoErrorExit

    End Sub

    ''' <summary>
    ''' Leaves f as an existing, empty file. The binary open creates it when missing, and only a
    ''' file with content is reopened in Output mode, which truncates it to zero length. Errors are
    ''' shown in a message box, not raised.
    ''' </summary>
    Public Sub DeleteFileData(ByVal f As String)

        Dim fh As Integer
        Dim FileLength As Integer

        Dim ErrNum As Integer
        Dim ErrDsc As String
        Dim s1 As String

        On Error GoTo IoErrorHandler

        fh = FreeFile()
        FileOpen(fh, f, OpenMode.Binary, _
                 OpenAccess.Default, OpenShare.Default)

        FileLength = valI(LOF(fh))
        FileClose(fh)
        fh = 0

        If FileLength > 0 Then
            fh = FreeFile()
            FileOpen(fh, f, OpenMode.Output, OpenAccess.Default, _
                     OpenShare.Default)
            FileClose(fh)
            fh = 0
            fh = FreeFile()
            FileOpen(fh, f, OpenMode.Binary, OpenAccess.Default, _
                     OpenShare.Default)
            FileClose(fh)
            fh = 0
        End If

IoErrorExit:

        If fh > 0 Then
            On Error Resume Next
            FileClose(fh)
            On Error GoTo 0
        End If
        Exit Sub

IoErrorHandler:

        ErrNum = Err.Number
        ErrDsc = Err.Description
        s1 = using1S("DeleteFileData (#)", f)
        s1 = s1 & vbCrLf
        s1 = s1 & using2S("Error: # - #", CStr(ErrNum), _
                         ErrDsc)
        MsgBox1(s1, MsgBoxStyle.Exclamation)
        Resume IoErrorExit

    End Sub

    ''' <summary>
    ''' Returns the whole file as one string, or "" for an empty file. A file that FileExists
    ''' reports as absent is passed to DeleteFileData, which leaves it existing and empty, and "" is
    ''' returned.
    ''' </summary>
    Public Function ReadDatFile(ByVal f As String) As String

        Dim fh As Integer
        Dim FileLength As Integer
        Dim s As String

        Dim ErrNum As Integer
        Dim ErrDsc As String
        Dim s1 As String

        On Error GoTo IoErrorHandler

        If Not FileExists(f, False) Then
            Call DeleteFileData(f)
            ReadDatFile = ""
        Else
            fh = FreeFile()
            ' LockReadWrite keeps other processes out of the file while it is being read.
            FileOpen(fh, f, OpenMode.Binary, _
                     OpenAccess.ReadWrite, OpenShare.LockReadWrite)
            FileLength = valI(LOF(fh))

            s = ""
            If FileLength > 0 Then
                ' The buffer is sized to the file length before FileGet fills it, so the read
                ' covers the complete content.
                s = StringS(".", FileLength)
                FileGet(fh, s, , False)
            End If

            FileClose(fh)
            fh = 0
            ReadDatFile = s
        End If

IoErrorExit:

        If fh > 0 Then
            On Error Resume Next
            FileClose(fh)
            On Error GoTo 0
        End If
        Exit Function

IoErrorHandler:

        ErrNum = Err.Number
        ErrDsc = Err.Description
        s1 = using1S("ReadDatFile (#)", f)
        s1 = s1 & vbCrLf
        s1 = s1 & using2S("Error: # - #", CStr(ErrNum), _
                         ErrDsc)
        MsgBox1(s1, MsgBoxStyle.Exclamation)
        Resume IoErrorExit

    End Function

#Region "AES_ECB Subs"

    ''' <summary>
    ''' Encrypts a string in 16-byte blocks, each holding a one-byte header and 15 payload
    ''' characters, after padding the input with Chr(0) to a multiple of 15. Every block but the
    ''' last has header 15; the last has 16 plus its count of real characters, so Decode_1_15 can
    ''' drop the padding. Example: 20 characters pad to 30, giving block 1 with header 15 and block
    ''' 2 with header 21 (0x15) holding 5 real characters, 32 characters in all. Empty input gives
    ''' "".
    ''' </summary>
    Public Function Encode_1_15(ByVal sData1 As String) As String

        Dim xdata(15) As Byte
        Dim s0 As String
        Dim lg0 As Integer
        Dim lg00 As Integer
        Dim aesKey0 As String
        Dim cnt, cnto As Integer

        Dim s1 As String

        Dim i As Integer
        Dim i0 As Integer
        Dim j As Integer

        s0 = sData1

        lg0 = Len(s0)
        lg00 = lg0
        ' A length that is already a multiple of 15 gets no padding, so its last block holds 15
        ' real characters and header 31.
        Do While lg0 Mod 15 <> 0
            s0 = s0 & Chr(0)
            lg0 = Len(s0)
        Loop

        ' Without a configured PELSAZO_Key the fixed AES.ELS2Key is used; otherwise the
        ' 16-character key built in MainInit is used. Encode and decode must pick the same key.
        If AESKey32 = "" Then
            aesKey0 = AES.ELS2Key
        Else
            aesKey0 = AESKey16
        End If
        s1 = ""

        ' cnto is the block count, used inside the loop to recognise the last block.
        cnto = (lg0 \ 15)
        cnt = 0

        For i0 = 1 To lg0 Step 15
            cnt = cnt + 1
            If cnt = cnto Then
                xdata(0) = 16 + lg00
            Else
                xdata(0) = 15
                ' lg00 counts the real characters still to come; by the last block it lies between
                ' 1 and 15, keeping its header between 17 and 31.
                lg00 = lg00 - 15
            End If
            j = 1
            For i = 0 To 14
                ' Each character code goes into a byte, so the input is expected to hold only
                ' codes 0 to 255.
                xdata(j) = Asc((Mid(s0, i0 + i, 1)))
                j = j + 1
            Next i

            ' Encrypt4 changes the contents of xdata, which is why the array is read back
            ' afterwards as the 16 output characters.
            AES.Encrypt4(xdata, aesKey0, 10)

            For i = 0 To 15
                s1 = s1 & Chr(xdata(i))
            Next i
        Next i0

        Encode_1_15 = s1

    End Function

    ''' <summary>
    ''' Reverses Encode_1_15 with the same key choice. LastAESBlockDone reports whether the final
    ''' block carried the end flag (high nibble 16); a final header of plain 15 is accepted as a
    ''' full block of an unfinished stream and sets the flag to False. Example: a 32-character input
    ''' whose headers decrypt to 15 and 21 yields 15 + 5 = 20 characters.
    ''' </summary>
    Public Function Decode_1_15(ByVal rData1 As String, _
                                ByRef LastAESBlockDone As Boolean) As String

        Dim xdata(15) As Byte
        Dim s1 As String
        Dim s0 As String
        Dim aesKey0 As String
        Dim lg0 As Integer
        Dim cnt, cnto As Integer

        Dim xhdr As Integer
        Dim xhdr2 As Integer

        Dim i As Integer
        Dim i0 As Integer
        Dim j As Integer


        s0 = rData1

        ' Worst Case
        LastAESBlockDone = True

        If AESKey32 = "" Then
            aesKey0 = AES.ELS2Key
        Else
            aesKey0 = AESKey16
        End If
        lg0 = Len(s0)

        ' Input that is empty or not a multiple of 16 cannot be whole blocks. On this and every
        ' other rejection, LastAESBlockDone stays True, so callers must test the result for ""
        ' rather than the flag.
        If (lg0 Mod 16) <> 0 Or lg0 = 0 Then  ' NO
            Decode_1_15 = ""
            Exit Function
        End If

        s1 = ""

        cnto = (lg0 \ 16)
        cnt = 0

        For i0 = 1 To lg0 Step 16
            j = 0
            For i = 0 To 15
                xdata(j) = Asc((Mid(s0, i0 + i, 1)))
                j = j + 1
            Next i

            AES.Decrypt4(xdata, aesKey0, 10)

            cnt = cnt + 1
            xhdr = CInt(xdata(0))
            ' Only the last block may carry the end flag; its low nibble gives how many of the 15
            ' payload bytes are real, so header 21 keeps 5.
            If cnt = cnto Then
                If (xhdr And 240) <> 16 Then
                    If xhdr <> 15 Then      ' NO
                        Decode_1_15 = ""
                        Exit Function
                    Else
                        LastAESBlockDone = False
                    End If
                End If
                xhdr2 = (xhdr And 15)
            Else
                ' Every earlier block must have header exactly 15, otherwise the whole input is
                ' rejected with "".
                If xhdr <> 15 Then          ' NO
                    Decode_1_15 = ""
                    Exit Function
                End If
                xhdr2 = 15
            End If

            For i = 1 To xhdr2
                s1 = s1 & Chr(xdata(i))
            Next i

        Next i0

        Decode_1_15 = s1

    End Function

#End Region

#Region "InsertFunctions"

    ''' <summary>
    ''' One flag per time zone from 0 to 31. zzone must lie in that range, because it indexes this
    ''' array after the database write has already happened.
    ''' </summary>
    Public ZzoneDa(31) As Boolean

    ''' <summary>
    ''' Decodes 21 three-byte entries of buf, starting at index 10, into RecStr1, and 12 following
    ''' entries into RecStr2. It then stores both in the Zeitzonen row of zzone, updating the row or
    ''' inserting it when the update finds none. On success the zone is flagged in ZzoneDa and
    ''' passed to Fill_ZZoneMinuten; any database failure returns False with DebugMsg filled by the
    ''' connection.
    ''' </summary>
    Public Function UpdateOrInsertZeitzone(ByVal buf() As Byte, _
                                           ByVal zzone As Integer, _
                                           ByVal OdbcCon As clsOdbc4, _
                                           ByRef DebugMsg As String) As Boolean

        Dim sa As String
        Dim RecStr1 As String
        Dim RecStr2 As String
        Dim r3, r2, rt, rts, rtm, rk As Integer

        Dim cnt As Integer
        Dim datax(3) As Byte

        With OdbcCon

            ' Pending work on the connection is committed before this zone is written; a failed
            ' commit aborts without touching the table.
            If Not .ODBC_Commit(DebugMsg) Then
                UpdateOrInsertZeitzone = False
                Exit Function
            End If

            RecStr1 = ""
            RecStr2 = ""
            cnt = 10
            For r3 = 1 To 7
                For r2 = 1 To 3
                    datax(0) = buf(cnt)
                    cnt = cnt + 1
                    datax(1) = buf(cnt)
                    cnt = cnt + 1
                    datax(2) = buf(cnt)
                    cnt = cnt + 1
                    ' All three bytes at 255 mark an empty entry, which is stored as four zero
                    ' fields.
                    If datax(0) = 255 AndAlso _
                       datax(1) = 255 AndAlso _
                       datax(2) = 255 Then
                        rts = 0
                        rtm = 0
                        rt = 0
                        rk = 0
                    Else
                        ' Bit layout of an entry: rtm is the top six bits of byte 0; rts is the
                        ' low two bits of byte 0 followed by the high nibble of byte 1; rt is the
                        ' low nibble of byte 1 followed by the top bit of byte 2; rk is the low
                        ' six bits of byte 2. Bit 6 of byte 2 is not used. Example: 0x1D 0x45 0xA3
                        ' gives rts 20, rtm 7, rt 11, rk 35.
                        rts = ((datax(0) And 3) * 16) + _
                              ((datax(1) And 240) \ 16)
                        rtm = (datax(0) And 252) \ 4
                        rt = ((datax(1) And 15) * 2) + _
                             ((datax(2) And 128) \ 128)
                        rk = (datax(2) And 63)
                    End If

                    ' Each entry adds four str0(...,2) fields in the order rts, rtm, rt, rk.
                    RecStr1 = RecStr1 & str0(rts, 2) & _
                              str0(rtm, 2) & str0(rt, 2) & _
                              str0(rk, 2)

                Next r2

            Next r3

            ' The second group is decoded the same way. cnt continues at 73, so buf must reach at
            ' least index 108.
            For r3 = 1 To 4
                For r2 = 1 To 3
                    datax(0) = buf(cnt)
                    cnt = cnt + 1
                    datax(1) = buf(cnt)
                    cnt = cnt + 1
                    datax(2) = buf(cnt)
                    cnt = cnt + 1
                    If datax(0) = 255 AndAlso _
                       datax(1) = 255 AndAlso _
                       datax(2) = 255 Then
                        rts = 0
                        rtm = 0
                        rt = 0
                        rk = 0
                    Else
                        rts = ((datax(0) And 3) * 16) + _
                              ((datax(1) And 240) \ 16)
                        rtm = (datax(0) And 252) \ 4
                        rt = ((datax(1) And 15) * 2) + _
                             ((datax(2) And 128) \ 128)
                        rk = (datax(2) And 63)
                    End If

                    RecStr2 = RecStr2 & str0(rts, 2) & _
                              str0(rtm, 2) & str0(rt, 2) & _
                              str0(rk, 2)

                Next r2

            Next r3

            Dim da As Boolean

            sa = "update quadalin.Zeitzonen set "
            sa = sa & "ZeitenString=" & AddHk(RecStr1) & ","
            sa = sa & "ZeitenString2=" & AddHk(RecStr2)
            sa = sa & " where ZeitzonenNr=" & zzone

            If Not .ODBC_ExecUpdateStatement("quadalin.Zeitzonen", _
                        sa, _
                        100100, _
                        da, _
                        True, _
                        DebugMsg) Then

                UpdateOrInsertZeitzone = False
                Exit Function

            End If

            If da Then  ' Record is not there

                ' The insert gives zzone and the two strings without column names, so it relies on
                ' the table having exactly these three columns in this order.
                sa = "insert into quadalin.Zeitzonen values ("
                sa = sa & zzone & "," & AddHk(RecStr1) & "," & _
                          AddHk(RecStr2) & ")"

                If Not .ODBC_ExecInsertStatement("quadalin.Zeitzonen", _
                            sa, _
                            0, _
                            da, _
                            True, _
                            DebugMsg) Then

                    UpdateOrInsertZeitzone = False
                    Exit Function

                End If

            End If

        End With

        ' The flag and Fill_ZZoneMinuten are only reached after both strings are stored in the
        ' table.
        ZzoneDa(zzone) = True
        Call Fill_ZZoneMinuten(zzone, RecStr1, RecStr2)

        UpdateOrInsertZeitzone = True

    End Function

    ''' <summary>
    ''' Replaces the whole Feiertage table with FTagCnt records read from buf at index 9. Each
    ''' record is four bytes: day, month, year byte, and a value stored unchanged in the last
    ''' column. The delete is issued with the flag True and the inserts with False. The inserts end
    ''' with an explicit commit, and a failing insert or commit calls ODBC_Rollback. With FTagCnt 0
    ''' the table is only emptied.
    ''' </summary>
    Public Function InsertFeiertage(ByVal buf() As Byte, _
                                    ByVal FTagCnt As Integer, _
                                    ByVal OdbcCon As clsOdbc4, _
                                    ByRef DebugMsg As String) As Boolean

        Dim sa As String
        Dim sb As String

        Dim d1 As Integer
        Dim m1 As Integer
        Dim jhh, jll As Integer
        Dim fn As Integer

        Dim cnt, cnt1 As Integer

        Dim da As Boolean

        With OdbcCon

            If Not .ODBC_Commit(DebugMsg) Then
                InsertFeiertage = False
                Exit Function
            End If

            sa = "delete from quadalin.Feiertage"

            If Not .ODBC_ExecDeleteStatement("quadalin.Feiertage", _
                        sa, _
                        100100, _
                        da, _
                        True, _
                        DebugMsg) Then

                InsertFeiertage = False
                Exit Function

            End If

            If FTagCnt = 0 Then
                InsertFeiertage = True
                Exit Function
            End If

            ' With FTagCnt 2, the records are read from buf(9) to buf(16).
            cnt = 9

            For cnt1 = 1 To FTagCnt

                d1 = buf(cnt) : cnt = cnt + 1
                m1 = buf(cnt) : cnt = cnt + 1

                ' The year byte is added to 2000 (20 * 100), so years range from 2000 to 2255 and
                ' the date text takes the form yyyy-mm-dd.
                jhh = 20
                jll = buf(cnt) : cnt = cnt + 1
                fn = buf(cnt) : cnt = cnt + 1

                sb = str0(jhh * 100 + jll, 4) & "-" & _
                     str0(m1, 2) & "-" & _
                     str0(d1, 2)

                sa = "insert into quadalin.Feiertage values ("
                ' cnt1 numbers the records from 1 to FTagCnt in the first column.
                sa = sa & cnt1 & "," & AddHk(sb) & "," & fn & ")"

                If Not .ODBC_ExecInsertStatement("quadalin.Feiertage", _
                            sa, _
                            0, _
                            da, _
                            False, _
                            DebugMsg) Then
                    .ODBC_Rollback(DebugMsg)
                    InsertFeiertage = False
                    Exit Function
                End If

            Next cnt1

            If Not .ODBC_Commit(DebugMsg) Then
                .ODBC_Rollback(DebugMsg)
                InsertFeiertage = False
                Exit Function
            End If

        End With

        InsertFeiertage = True

    End Function

    ''' <summary>
    ''' Same scheme as InsertFeiertage, for the Ferientage table. Each record is six bytes from
    ''' index 9: day, month and year byte of the first date, then of the second, stored as two
    ''' yyyy-mm-dd strings. With FTagCnt 2, buf(9) to buf(20) are read.
    ''' </summary>
    Public Function InsertFerientage(ByVal buf() As Byte, _
                                     ByVal FTagCnt As Integer, _
                                     ByVal OdbcCon As clsOdbc4, _
                                     ByRef DebugMsg As String) As Boolean

        Dim sa As String
        Dim sb, sc As String

        Dim d0, d1 As Integer
        Dim m0, m1 As Integer
        Dim jhh, jll As Integer

        Dim cnt, cnt1 As Integer

        Dim da As Boolean

        With OdbcCon

            If Not .ODBC_Commit(DebugMsg) Then
                InsertFerientage = False
                Exit Function
            End If

            sa = "delete from quadalin.Ferientage"

            If Not .ODBC_ExecDeleteStatement("quadalin.Ferientage", _
                        sa, _
                        100100, _
                        da, _
                        True, _
                        DebugMsg) Then

                InsertFerientage = False
                Exit Function

            End If

            If FTagCnt = 0 Then
                InsertFerientage = True
                Exit Function
            End If

            cnt = 9

            For cnt1 = 1 To FTagCnt

                d0 = buf(cnt) : cnt = cnt + 1
                m0 = buf(cnt) : cnt = cnt + 1

                jhh = 20
                jll = buf(cnt) : cnt = cnt + 1

                sb = str0(jhh * 100 + jll, 4) & "-" & _
                     str0(m0, 2) & "-" & _
                     str0(d0, 2)

                d1 = buf(cnt) : cnt = cnt + 1
                m1 = buf(cnt) : cnt = cnt + 1

                jhh = 20
                jll = buf(cnt) : cnt = cnt + 1

                sc = str0(jhh * 100 + jll, 4) & "-" & _
                     str0(m1, 2) & "-" & _
                     str0(d1, 2)

                sa = "insert into quadalin.Ferientage values ("
                sa = sa & cnt1 & "," & AddHk(sb) & "," & _
                    AddHk(sc) & ")"

                If Not .ODBC_ExecInsertStatement("quadalin.Ferientage", _
                            sa, _
                            0, _
                            da, _
                            False, _
                            DebugMsg) Then
                    .ODBC_Rollback(DebugMsg)
                    InsertFerientage = False
                    Exit Function
                End If

            Next cnt1

            If Not .ODBC_Commit(DebugMsg) Then
                .ODBC_Rollback(DebugMsg)
                InsertFerientage = False
                Exit Function
            End If

        End With

        InsertFerientage = True

    End Function

#End Region

    ''' <summary>
    ''' Resolves how the ELS database is started and sets the ELS_* globals. The start string and
    ''' DSN come from ELS_SQLservername, and the database kind from the first five characters of
    ''' that name. Server or client mode comes from the SQLstart entry in the ini section named
    ''' after the server. Returns False only when ELS_SQLservername is missing.
    ''' </summary>
    Public Function Get_ELS_DbStart() As Boolean

        ' All flags are reset first, so a repeated call keeps nothing from an earlier one.
        ELS_SQLSERVER = False
        ELS_SQLCLIENT = False

        ELS_USE_MSSQL = False
        ELS_USE_FBSQL = False
        ELS_FB_DBNAME = ""

        Dim sa As String
        Dim sb As String
        Dim sc As String
        Dim X1 As Integer
        Dim ErrMsg As String

        sa = "ELS_SQLservername"
        ELS_DB_SERV = SearchIniString(ITT_Inifile, "Settings", _
                                      sa, "")
        If ELS_DB_SERV = "" Then

            ErrMsg = using1S(lg(64), ITT_Inifile) & vbCrLf
            ErrMsg = ErrMsg & using2S(lg(65), sa, "Settings")

            MsgBox1(ErrMsg, MsgBoxStyle.Exclamation)
            Exit Function

        End If

        ELS_DB_START = ELS_DB_SERV & ":els4"
        ELS_DB_DSN = ELS_DB_SERV & "-els4"

        sa = "SQLstart"
        sc = Trim(SearchIniString(ITT_Inifile, _
                  ELS_DB_SERV, sa, ""))
        ' A missing SQLstart is written back as "$(ODBC)$(CLIENT)", so the entry exists after the
        ' first run and selects client mode.
        If sc = "" Then
            sc = "$(ODBC)$(CLIENT)"
            WriteIniString(ITT_Inifile, ELS_DB_SERV, sa, sc)
        End If

        ' Only a leading $(ODBC) is removed, so the remaining keywords can be tested at position
        ' 1.
        If StrEqual(Mid(sc, 1, 7), "$(ODBC)") Then
            sc = Trim(Replace(sc, "$(ODBC)", "", 1, 1, CompareMethod.Text))
        End If

        ELS_USE_MSSQL = StrEqual(Mid(ELS_DB_START, 1, 5), "MSSQL")
        ELS_USE_FBSQL = StrEqual(Mid(ELS_DB_START, 1, 5), "FBSQL")

        If ELS_USE_MSSQL Or ELS_USE_FBSQL Then

            ' For MSSQL and FBSQL, the mode is server only when SQLstart begins with $(SERVER);
            ' anything else means client.
            ELS_SQLSERVER = _
                (InStr(1, sc, "$(SERVER)", CompareMethod.Text) = 1)

            If Not ELS_SQLSERVER Then ELS_SQLCLIENT = True

            If ELS_USE_FBSQL Then
                ' The database name is the text after $(DBNAME). $(DBNAME) and $(SERVER) are both
                ' nine characters, hence X1 + 9 here and position 10 below. Example: "$(SERVER) X
                ' $(DBNAME) Y" gives X1 = 13, database name "Y" and server argument "X".
                X1 = InStr(1, sc, "$(DBNAME)", CompareMethod.Text)
                If X1 > 0 Then
                    ELS_FB_DBNAME = Trim(Mid(sc, X1 + 9))
                    If ELS_SQLSERVER Then
                        'See if DBNAME is already set to localhost
                        '  if this is a networkpath
                        sa = SelectFbServerName(ELS_FB_DBNAME)

                        ' Only a non-empty name that differs from LocalHost turns server mode into
                        ' client mode; an empty result leaves server mode as it is.
                        If sa <> "" Then
                            If StrUnEqual(sa, "LocalHost") Then
                                ELS_SQLSERVER = False
                                ELS_SQLCLIENT = True
                            End If
                        End If

                    End If
                End If

                If ELS_SQLSERVER Then
                    sb = "Firebird Server"
                    ' The server is only started when no window titled "Firebird Server" is found.
                    ' Errors from StartFbServer are ignored here, so a failed start does not stop
                    ' this function.
                    If Not FindWindowByEnum(sb, 0&, True) Then
                        ' Without $(DBNAME), everything after $(SERVER) is passed as the argument.
                        If X1 = 0 Then
                            sb = Trim(Mid(sc, 10))
                        Else
                            sb = Trim(Mid(sc, 10, X1 - 10))
                        End If
                        On Error Resume Next
                        Call StartFbServer(sb)
                        On Error GoTo 0
                    End If
                End If

            End If

        Else

            ' Other database kinds are client only when SQLstart begins with $(CLIENT), and server
            ' otherwise.
            ELS_SQLCLIENT = _
                     (InStr(1, sc, "$(CLIENT)", CompareMethod.Text) = 1)
            ELS_SQLSERVER = Not ELS_SQLCLIENT

        End If

        ' For Firebird, the database name is appended to the start string as ";DBNAME=...".
        If ELS_USE_FBSQL Then
            If ELS_FB_DBNAME <> "" Then
                ELS_DB_START = ELS_DB_START & _
                               ";DBNAME=" & ELS_FB_DBNAME
            End If
        End If

        Get_ELS_DbStart = True

    End Function

    ''' <summary>
    ''' Same resolution for the ITT database, with three differences. ITT_SQLservername is optional,
    ''' and the defaults MainInit sets are kept when it is absent. A missing SQLstart is an error
    ''' rather than being defaulted. A failed StartFbServer is reported and returns False. It must
    ''' run after MainInit has set ITT_DB_SERV.
    ''' </summary>
    Private Function Get_ITT_DbStart() As Boolean

        ITT_SQLSERVER = False
        ITT_SQLCLIENT = False

        ITT_USE_MSSQL = False
        ITT_USE_FBSQL = False
        ITT_FB_DBNAME = ""

        Dim sa As String
        Dim sb As String
        Dim sc As String
        Dim X1 As Integer
        Dim ErrMsg As String

        sa = "ITT_SQLservername"
        sc = SearchIniString(ITT_Inifile, "Settings", _
                             sa, "")
        If sc <> "" Then
            ITT_DB_SERV = sc
            ITT_DB_START = ITT_DB_SERV & ":itt4"
            ITT_DB_DSN = ITT_DB_SERV & "-itt4"
        End If

        sa = "SQLstart"
        sc = Trim(SearchIniString(ITT_Inifile, _
                  ITT_DB_SERV, sa, ""))
        If sc = "" Then

            ErrMsg = using1S(lg(64), ITT_Inifile) & vbCrLf
            ErrMsg = ErrMsg & using2S(lg(65), sa, ITT_DB_SERV)

            MsgBox1(ErrMsg, MsgBoxStyle.Exclamation)
            Exit Function

        End If

        ' Here $(ODBC) is removed wherever it appears, not only at the start.
        If InStr(1, sc, "$(ODBC)", CompareMethod.Text) > 0 Then
            sc = Trim(Replace(sc, "$(ODBC)", "", 1, 1, CompareMethod.Text))
        End If

        ITT_USE_MSSQL = StrEqual(Mid(ITT_DB_START, 1, 5), "MSSQL")
        ITT_USE_FBSQL = StrEqual(Mid(ITT_DB_START, 1, 5), "FBSQL")

        If ITT_USE_MSSQL Or ITT_USE_FBSQL Then

            ITT_SQLSERVER = _
                (InStr(1, sc, "$(SERVER)", CompareMethod.Text) = 1)
            If Not ITT_SQLSERVER Then ITT_SQLCLIENT = True

            If ITT_USE_FBSQL Then
                X1 = InStr(1, sc, "$(DBNAME)", CompareMethod.Text)
                If X1 > 0 Then
                    ITT_FB_DBNAME = Trim(Mid(sc, X1 + 9))
                    If ITT_SQLSERVER Then
                        'See if DBNAME is already set to localhost
                        '  if this is a networkpath
                        sa = SelectFbServerName(ITT_FB_DBNAME)

                        If sa <> "" Then
                            If StrUnEqual(sa, "LocalHost") Then
                                ITT_SQLSERVER = False
                                ITT_SQLCLIENT = True
                            End If
                        End If

                    End If
                End If

                If ITT_SQLSERVER Then
                    sb = "Firebird Server"
                    If Not FindWindowByEnum(sb, 0&, True) Then
                        If X1 = 0 Then
                            sb = Trim(Mid(sc, 10))
                        ElseIf (X1 - 10) < 1 Then
                            sb = ""
                        Else
                            sb = Trim(Mid(sc, 10, X1 - 10))
                        End If
                        On Error Resume Next
                        Call StartFbServer(sb)
                        ' Err is read before On Error GoTo 0, because that statement clears it.
                        Dim ErrNum As Integer
                        Dim ErrDsc As String
                        ErrNum = Err.Number
                        ErrDsc = Err.Description
                        On Error GoTo 0
                        If ErrNum <> 0 Then
                            ErrMsg = using1S("StartFbServer(#)", sb) & vbCrLf
                            ErrMsg = ErrMsg & using2S("Error: # - #", CStr(ErrNum), _
                                              ErrDsc)
                            MsgBox1(ErrMsg, MsgBoxStyle.Exclamation)
                            Exit Function
                        End If
                    End If
                End If
            End If

        Else

            ' Other kinds only set client mode, which is true when $(CLIENT) appears anywhere in
            ' SQLstart; ITT_SQLSERVER keeps the False set at the top.
            ITT_SQLCLIENT = _
                (InStr(1, sc, "$(CLIENT)", CompareMethod.Text) > 0)

        End If

        Get_ITT_DbStart = True

    End Function

    ''' <summary>
    ''' Runs startup: parses switches, loads pelsazo.ini and the language table, creates the shared
    ''' objects and derives all settings. It returns False after telling the user when the language
    ''' file, vbntsvc.dll or a database setting is missing. Many settings are given defaults that
    ''' are written back to pelsazo.ini, and they are copied to the companion file ITT_Inifile2 when
    ''' they differ.
    ''' </summary>
    Public Function MainInit() As Boolean

        Dim s1 As String
        Dim s As String
        Dim cp As String
        Dim sa As String
        Dim sb As String
        Dim LG_LANGUAGE As String

        Dim X2 As Integer

        AppTitle = "ELS4 PELSAZO"

        ' Padding the upper-cased command line with spaces lets each switch match only as a whole
        ' word, so "/DEBUGMODEX" does not match. /WINDOWMODE is only evaluated without /DEBUGMODE.
        s1 = " " & UCase(Command()) & " "
        X2 = InStr(s1, " /DEBUGMODE ")
        DO_DEBUGMODE = (X2 > 0)
        If Not DO_DEBUGMODE Then
            X2 = InStr(s1, " /WINDOWMODE ")
            DO_WINDOWMODE = (X2 > 0)
        End If
        X2 = InStr(s1, " /WRITEALLBLOCKS ")
        DO_WRITEALLBLOCKS = (X2 > 0)

        AppDir0 = My.Application.Info.DirectoryPath
        ' The working directory is set to the program folder, so relative file names resolve
        ' there.
        ChDrive(AppDir0)
        ChDir(AppDir0)
        AppDir = AppDir0
        AddBS(AppDir)
        ITT_Inifile = AppDir & "pelsazo.ini"
        ITT_Inifile2 = AppDir & "#pelsazo.ini"

        ' The "@@" default separates a missing key from an empty one. A missing, empty or unknown
        ' code is written back as GR, and xLG_PG ends up between 1 and 6.
        LG_LANGUAGE = SearchIniString(ITT_Inifile, "Settings", _
                                      "Language", "@@")
        If LG_LANGUAGE = "@@" Then
            LG_LANGUAGE = "GR"
            WriteIniString(ITT_Inifile, "Settings", "Language", LG_LANGUAGE)
        End If
        Select Case UCase(LG_LANGUAGE)
            Case "GR"
                xLG_PG = 1
            Case "UK"
                xLG_PG = 2
            Case "NL"
                xLG_PG = 3
            Case "FR"
                xLG_PG = 4
            Case "SP"
                xLG_PG = 5
            Case "IT"
                xLG_PG = 6
            Case Else
                LG_LANGUAGE = "GR"
                WriteIniString(ITT_Inifile, "Settings", "Language", LG_LANGUAGE)
                xLG_PG = 1
        End Select

        s = LCase(AppDir & "pelsazo.lg")
        ' The lg table is not loaded yet, so this message is hard-coded in German or English.
        If Not FileExists(s, False) Then
            If StrEqual(LG_LANGUAGE, "GR") Then
                cp = using1S("Textfile: # nicht gefunden !", s)
            Else
                cp = using1S("Language file: # not found !", s)
            End If
            MsgBox1(cp, MsgBoxStyle.Critical, AppTitle)
            MainInit = False
            Exit Function
        End If

        ' LoadTextFile fills lg for the chosen language; every lg(...) lookup from here on depends
        ' on it.
        If Not LoadTextFile(s, LG_LANGUAGE, MAX_SZ) Then
            MainInit = False
            Exit Function
        End If

        ' Defaults
        ITT_DB_SERV = "itt4db"
        ' These ITT defaults hold unless Get_ITT_DbStart finds ITT_SQLservername.
        ITT_DB_START = ITT_DB_SERV & ":itt4"
        ITT_DB_DSN = ITT_DB_SERV & "-itt4"
        PC_NAME = Get_ComputerName()
        karte = lg(66)
        leser = lg(67)
        gruppe = lg(68)

        If Not FileExists(AppDir & "vbntsvc.dll", True) Then
            MainInit = False
            Exit Function
        End If

        AES = New AES128()
        IPF = New IP_FCT()

        xcom1 = New xcomm()
        xcom2 = New xcomm()

        domcom = New domcom4.domcom()
        ' domcom works through xcom1; xcom2 stays separate.
        domcom.CommObject = xcom1

        els4db1 = New clsEls4DB()
        els4db1.els4_RunAsThread = True
        els4db1.itt4_RunAsThread = True

        itt4db1 = New clsItt4DB1()
        itt4db2 = New clsItt4DB2()
        itt4db3 = New clsItt4DB3()

        PRO_TRSCONFIG = 255

        sa = "ELS_SQLservername"
        ELS_DB_SERV = SearchIniString(ITT_Inifile, "Settings", _
                                       sa, "")
        sa = "ELS_DatabaseHost"
        ELS_DB_HOST = SearchIniString(ITT_Inifile, "Settings", _
                                       sa, "")
        sa = "Deny_ITT"
        sb = SearchIniString(ITT_Inifile, "Settings", _
                             sa, "")
        ' A missing key is written as "0" so the file lists it; only "1" turns the option on.
        ' LanguageFlag and ELS_DbConIcon below follow the same pattern.
        If sb = "" Then
            sb = "0"
            WriteIniString(ITT_Inifile, "Settings", sa, sb)
        End If
        DENY_VALNONO = (sb = "1")
        ' Deny_ITT also switches the companion file to #deny_itt.ini, so every later mirror write,
        ' including the one just below, goes there.
        If DENY_VALNONO Then
            ITT_Inifile2 = AppDir & "#deny_itt.ini"
            XXX_ITT = "Evvorix ITT"
            AppTitle = "ELS4 Evvorix ITT"
        Else
            XXX_ITT = "PELSAZO"
        End If
        Call WriteIniStringIfUnequal(ITT_Inifile2, "Settings", sa, sb)

        PELSAZO_Typ2 = "CF"
        PELSAZO_Typ = valHexStrB(PELSAZO_Typ2)
        sa = "PELSAZO_SNr"
        PELSAZO_SNr8 = SearchIniString(ITT_Inifile, "Settings", sa, "")
        ' A serial that is not eight characters is replaced and stored as FFFFFFFF.
        If Len(PELSAZO_SNr8) <> 8 Then
            PELSAZO_SNr8 = StringS("F", 8)
            WriteIniString(ITT_Inifile, "Settings", sa, PELSAZO_SNr8)
        End If
        PELSAZO_SNr = valHexStrI(PELSAZO_SNr8)
        ' The five-character form is the type byte followed by the hex digits read in pairs, so
        ' "0012ABCD" gives the type, then 0x00, 0x12, 0xAB, 0xCD.
        PELSAZO_TypSNr5 = Chr(PELSAZO_Typ)
        For X2 = 1 To 8 Step 2
            PELSAZO_TypSNr5 = PELSAZO_TypSNr5 + _
                   Chr((valHexStrB(Mid$(PELSAZO_SNr8, X2, 2))))
        Next X2

        DeviceTyp2 = "3F"
        DeviceTyp = valHexStrB(DeviceTyp2)
        sa = "DeviceSNr"
        DeviceSNr8 = SearchIniString(ITT_Inifile, "Settings", sa, "")
        If Len(DeviceSNr8) <> 8 Then
            DeviceSNr8 = StringS("F", 8)
            WriteIniString(ITT_Inifile, "Settings", sa, DeviceSNr8)
        End If
        DeviceSNr = valHexStrI(DeviceSNr8)
        DeviceTypSNr5 = Chr(DeviceTyp)
        For X2 = 1 To 8 Step 2
            DeviceTypSNr5 = DeviceTypSNr5 + _
                   Chr((valHexStrB(Mid$(DeviceSNr8, X2, 2))))
        Next X2

        DialogTyp2 = "01"

        RS232Para2 = "42"

        sa = "DeviceComA"
        X2 = valI(SearchIniString(ITT_Inifile, "Settings", sa, "1"))
        ' Port numbers outside 1 to 8 fall back to 1, for both A and B.
        If X2 < 1 OrElse X2 > 8 Then X2 = 1
        DEVICE_COM_A = X2
        sa = "DeviceComB"
        X2 = valI(SearchIniString(ITT_Inifile, "Settings", sa, "2"))
        If X2 < 1 OrElse X2 > 8 Then X2 = 1
        DEVICE_COM_B = X2

        sa = "SetValidTo_0"
        sb = SearchIniString(ITT_Inifile, "Settings", sa, "")
        ' A slot 0 that is missing or not eight characters triggers migration from the older
        ' single "SetValidTo" key. That key is read and deleted; a six-character value gets "01"
        ' appended, anything else becomes "00173201", and the result is written to all five slots.
        If sb = "" OrElse _
           Len(sb) <> 8 Then

            sa = "SetValidTo"
            sb = SearchIniString(ITT_Inifile, "Settings", _
                                 sa, "")
            If sb <> "" Then
                Call DeleteIniString(ITT_Inifile, "Settings", sa)
            End If

            If sb = "" OrElse _
               Len(sb) <> 6 Then

                sb = "00173201"

            Else

                sb = sb & "01"

            End If

            sa = "SetValidTo_"

            For X2 = 0 To 4
                WriteIniString(ITT_Inifile, "Settings", sa & X2, sb)
                SetValidTo(X2) = sb
            Next X2

        Else

            ' With a valid slot 0, slots 1 to 4 are read one by one. Invalid ones use "00173201"
            ' in memory and in ITT_Inifile2, but are not rewritten in pelsazo.ini.
            SetValidTo(0) = sb
            Call WriteIniStringIfUnequal(ITT_Inifile2, "Settings", _
                                         sa, sb)

            sa = "SetValidTo_"

            For X2 = 1 To 4
                sb = SearchIniString(ITT_Inifile, "Settings", _
                                     sa & X2, "")
                If sb = "" OrElse _
                   Len(sb) <> 8 Then

                    sb = "00173201"

                End If
                SetValidTo(X2) = sb
                Call WriteIniStringIfUnequal(ITT_Inifile2, "Settings", _
                                             sa & X2, sb)
            Next X2

        End If

        sa = "IP_Address"
        IP_Address = SearchIniString(ITT_Inifile, "Settings", sa, "")
        If IP_Address <> "" Then
            ' The binary four-character forms are only built for addresses actually set in the
            ' ini.
            IP_Address4 = Hex2StringToString(IPF.IpToString4Hex _
                                     (IP_Address))
        End If

        sa = "IP_SubnetMask"
        IP_SubnetMask = SearchIniString(ITT_Inifile, "Settings", sa, "")
        If IP_SubnetMask <> "" Then
            IP_SubnetMask4 = Hex2StringToString(IPF.IpToString4Hex _
                                        (IP_SubnetMask))
        End If

        sa = "IP_Gateway"
        IP_Gateway = SearchIniString(ITT_Inifile, "Settings", sa, "")
        If IP_Gateway <> "" Then
            IP_Gateway4 = Hex2StringToString(IPF.IpToString4Hex _
                                     (IP_Gateway))
        End If

        sa = "PELSAZO_Key"
        sb = SearchIniString(ITT_Inifile, "Settings", sa, "")
        ' Only a 32-character key is used. It is decrypted with AES.ELS2Key into the hex text
        ' AESKey32, whose 16 digit pairs are packed into the 16 characters of AESKey16. Any other
        ' length leaves AESKey32 unset, which the AES helpers treat like empty.
        If Len(sb) = 32 Then
            AESKey32 = AES.Decrypt4_32(sb, AES.ELS2Key)
            AESKey16 = Chr(valHexStrB(Mid$(AESKey32, 1, 2)))
            For X2 = 3 To 32 Step 2
                AESKey16 = AESKey16 + _
                       Chr((valHexStrB(Mid$(AESKey32, X2, 2))))
            Next X2
        End If

        PSrvIPData = SearchIniString(ITT_Inifile, "Settings", _
                                     "PSrv_IP_Address", "")
        PSrvPort = valI(SearchIniString(ITT_Inifile, "Settings", _
                                        "PSrv_Port", ""))
        If PSrvIPData = "0.0.0.0" Then PSrvIPData = ""
        PSrvIPData4 = StringC(Chr(0), 4)
        If IPF.IsIpAddr(PSrvIPData) Then
            PSrvIPData4 = Hex2StringToString(IPF.IpToString4Hex(PSrvIPData))
        End If
        ' The port becomes four hex digits split into two characters, high byte first: 4001 gives
        ' "0FA1", then Chr(&H0F) and Chr(&HA1).
        sa = hex0(PSrvPort, 4)
        PSrvPort2 = Chr(valHexStrB(Mid$(sa, 1, 2))) & _
                         Chr(valHexStrB(Mid$(sa, 3, 2)))
        sa = SearchIniString(ITT_Inifile, "Settings", _
                                         "EventMode", "1")
        ' A missing EventMode key counts as "1", so the mode is on unless the ini holds some other
        ' value.
        EventMode = (sa = "1")
        PushParameter = SearchIniString(ITT_Inifile, "Settings", _
                                        "PushParameter", "FFFFFFFFFFFFFFFFFF")

        sa = "LanguageFlag"
        sb = SearchIniString(ITT_Inifile, "Settings", sa, "")
        If sb = "" Then
            sb = "0"
            WriteIniString(ITT_Inifile, "Settings", sa, sb)
        End If
        ShowLanguageFlag = (sb = "1")
        WriteIniStringIfUnequal(ITT_Inifile2, "Settings", sa, sb)

        sa = "ELS_DbConIcon"
        sb = SearchIniString(ITT_Inifile, "Settings", sa, "")
        If sb = "" Then
            sb = "0"
            WriteIniString(ITT_Inifile, "Settings", sa, sb)
        End If
        ShowEls4DbConIcon = (sb = "1")
        WriteIniStringIfUnequal(ITT_Inifile2, "Settings", sa, sb)

        sa = "ReplaceNameInfoOnAccess"
        sb = SearchIniString(ITT_Inifile, "Settings", sa, "")
        If sb = "" Then
            sb = "0"
            WriteIniString(ITT_Inifile, "Settings", sa, sb)
        End If
        ' Only 0 to 3 are accepted and anything else sets -1, while the raw text is still copied
        ' to the companion file.
        If sb = "0" OrElse _
           sb = "1" OrElse _
           sb = "2" OrElse _
           sb = "3" Then
            ReplaceNameInfoOnAccess = valI(sb)
        Else
            ReplaceNameInfoOnAccess = -1
        End If
        WriteIniStringIfUnequal(ITT_Inifile2, "Settings", sa, sb)

        LocalHostIP = IPF.Get_RemoteIP("", 0)

        ' Database resolution comes last because it reads ITT_Inifile and the ITT defaults set
        ' above. ElsConOk is only set once both parts succeed.
        If Not Get_ELS_DbStart() Then
            MainInit = False
            Exit Function
        End If
        If Not Get_ITT_DbStart() Then
            MainInit = False
            Exit Function
        End If

        ElsConOk = True

        MainInit = True

    End Function

End Module
