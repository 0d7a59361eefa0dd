' Shared helpers used across the program: tolerant number parsers that return 0 instead of
' raising, hex and zero-padded formatting, quoting and path helpers, display strings for names,
' cards and weekday timestamps, and a polling pause. The parsers trap conversion errors and show a
' message only when DO_DEBUGMODE is set. pause relies on PauseTimer and Get_TickCount through two
' module fields, and pumps messages through the local DoEvents while it waits, so other code can
' run during a pause.
Option Strict Off
Option Explicit On

Module FUNCTIONS1

    ' ###################################################################################################################################
    ' ###     Functions  4.5.5.2102                                                                                                   ###
    ' ###################################################################################################################################

    'TRUE wenn die Security-Station gerade läuft
    Function SSRunning() As Boolean
        Dim ssMutex As Integer
        'Mutex noch nicht definiert >> Variable "SSMutex" wird mit 0 angelegt
        On Error Resume Next
        ' Any failure of the call is ignored, so ssMutex stays 0 and the result is False.
        CONSTS1.SystemParametersInfoSS(114, 0, ssMutex, 0)
        SSRunning = ssMutex <> 0
    End Function

    ' ###     MousePtr Management  ##############################################################################################

    Private ScrMousePtr As Integer
    Public Property ScreenMousePointer() As Integer
        Get
            ScreenMousePointer = ScrMousePtr
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored before it is checked, so an unsupported code is still returned
            ' by Get even though Err.Raise(5) fires.
            ScrMousePtr = Value
            Select Case Value
                Case 0
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                Case 11
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                Case 13
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.AppStarting
                Case Else
                    Err.Raise(5)
            End Select
        End Set
    End Property

    ' ###     Division 0  ################################################################################################################

    Function TagDatumZeit(Optional ByVal DoFullTime As Boolean = False) As String
      Static tg(0 To 7) As String
      Static LG_PG As Integer
      Dim w As Integer
      ' The day names are cached in static storage and reloaded only when xLG_PG differs from the
      ' value seen last time, which starts at 0.
      If LG_PG <> xLG_PG Then
        LG_PG = xLG_PG
        tg(0) = ""
        tg(1) = lg(51)
        tg(2) = lg(45)
        tg(3) = lg(46)
        tg(4) = lg(47)
        tg(5) = lg(48)
        tg(6) = lg(49)
        tg(7) = lg(50)
      End If
      ' With Sunday as the first day, Weekday returns 1 to 7, so tg(1) holds the Sunday text and
      ' tg(0) is never read.
      w = Weekday(Now, FirstDayOfWeek.Sunday)
      If DoFullTime Then
        TagDatumZeit = tg(w) & " " & Microsoft.VisualBasic.Compatibility.VB6.Format(Now, "dd.MM.yyyy HH:mm:ss")
      Else
        TagDatumZeit = tg(w) & " " & Microsoft.VisualBasic.Compatibility.VB6.Format(Now, "dd.MM.yyyy HH:mm")
      End If
    End Function

    Function cmd1(ByVal cmd2 As String) As String
        Dim c1 As String
        If Len(cmd2) = 1 Then
            cmd1 = cmd2
        Else
            c1 = Mid(cmd2, 1, 1)
            ' A second character "8" sets bit 7 of the first, so "A8" gives Chr(65 Or 128) =
            ' Chr(193); any other second character is simply dropped.
            If Mid(cmd2, 2, 1) = "8" Then c1 = Chr(Asc(c1) Or &H80)
            cmd1 = c1
        End If
    End Function

    Sub BeepZ()
        If DO_DEBUGMODE Then Beep()
    End Sub

    Function AddByCrLf(ByVal s1 As String, ByVal s2 As String) As String
        If s1 = "" Then
            AddByCrLf = s2
        Else
            AddByCrLf = s1 & vbCrLf & s2
        End If
    End Function

    Function AddByCrLfTS(ByVal s1 As String, ByVal s2 As String) As String
        If s1 = "" Then
            ' Each appended line gets the current time as a prefix.
            AddByCrLfTS = TimeString & ": " & s2
        Else
            AddByCrLfTS = s1 & vbCrLf & TimeString & ": " & s2
        End If
    End Function

    Function MinI(ByVal a As Integer, ByVal b As Integer) As Integer
        If a < b Then MinI = a Else MinI = b
    End Function

    Function MaxI(ByVal a As Integer, ByVal b As Integer) As Integer
        If a > b Then MaxI = a Else MaxI = b
    End Function

    ' ###     Division 1  ################################################################################################################

    Function valI(ByVal v As String) As Integer
        On Error GoTo x0
        ' On a failed conversion the error handler leaves the result at its default of 0.
        valI = CInt(v)
x1:     Exit Function
' Empty input returns 0 silently; other bad input shows a message, but only in debug mode.
x0:     If v = "" Then Resume x1
        If DO_DEBUGMODE Then
            MsgBox1(using1S("Overflow in function valI(#)", v), MsgBoxStyle.Exclamation, "DEBUG")
        End If
        Resume x1
    End Function

    Function valD(ByVal v As String) As Double
        On Error GoTo x0
        valD = CDbl(v)
x1:     Exit Function
' "&H" on its own is also treated like empty input.
x0:     If v = "" Or v = "&H" Then Resume x1
        If DO_DEBUGMODE Then
            MsgBox1(using1S("Overflow in function valD(#)", v), MsgBoxStyle.Exclamation, "DEBUG")
        End If
        Resume x1
    End Function

    Function valHexStrB(ByVal v As String) As Byte
        On Error GoTo x0
        ' "FF" gives 255; anything that is not hex or that exceeds 255 drops into the handler and
        ' returns 0 without notice.
        valHexStrB = CByte("&H" & v)
x1:     Exit Function
x0:     Resume x1
    End Function

    Function valHexStrI(ByVal v As String) As Integer
        Dim vy As String
        Dim vx As Long
        On Error GoTo x0
        vy = "&H" & v
        vx = CLng(vy)
        ' Hex text above the Integer range is re-read with Val; the final narrowing to Integer
        ' runs under Resume Next, so a result that still does not fit leaves 0.
        If vx > 2147483647 Then
            vx = Val(vy)
        End If
x1:     On Error Resume Next
        valHexStrI = vx
        Exit Function
x0:     If v = "" Or v = "&H" Then Resume x1
        If DO_DEBUGMODE Then
            MsgBox1(using1S("Overflow in function valHexStrI(#)", v), MsgBoxStyle.Exclamation, "DEBUG")
        End If
        Resume x1
    End Function

    Function hex0(ByVal x As Integer, ByVal stellen As Integer) As String
        ' Pads with zeros and then keeps the rightmost digits, so hex0(10, 2) is "0A" but
        ' hex0(300, 2) loses the high digit and gives "2C".
        hex0 = Right(StringS("0", stellen) & Hex(x), stellen)
    End Function

    Function str0(ByVal x As Integer, ByVal stellen As Integer) As String
        str0 = Right(StringS("0", stellen) & CStr(x), stellen)
    End Function

    Function AsciiStr(ByVal s1 As String) As String
        Dim s2 As String
        Dim l As Integer, i As Integer
        l = Len(s1)
        If l = 0 Then
            AsciiStr = ""
        Else
            s2 = s1
            For i = 1 To l
                ' Characters below code 32 are replaced by dots in the copy, so the length stays
                ' the same.
                If Asc(Mid(s1, i, 1)) < 32 Then Mid(s2, i, 1) = "."
            Next i
            AsciiStr = s2
        End If
    End Function

    Function StrEqual(ByVal s1 As String, ByVal s2 As String) As Boolean
        StrEqual = LCase(Trim(s1)) = LCase(Trim(s2))
    End Function

    Function StrUnEqual(ByVal s1 As String, ByVal s2 As String) As Boolean
        StrUnEqual = LCase(Trim(s1)) <> LCase(Trim(s2))
    End Function

    Function StringC(ByVal c As Char, ByVal count As Integer) As String
        StringC = New String(c, count)
    End Function

    Function StringS(ByVal c As String, ByVal count As Integer) As String
        ' Only the first character of c is repeated.
        StringS = New String(CChar(c), count)
    End Function

    Function Format2(ByVal s1 As String, ByVal s2 As String) As String
        If s2 = "" Then
            Format2 = s1
        Else
            Format2 = using2S("# (#)", s1, s2)
        End If
    End Function

    ' #######################################

    Function Get_TickCount() As Integer
        ' Masking to 30 bits keeps the count non-negative; it wraps back to 0 roughly every 12.4
        ' days (2^30 ms).
        Get_TickCount = My.Computer.Clock.TickCount And 1073741823
    End Function

    Sub pause(ByVal msec As Integer)
        ' Mode 1 records the start tick and the target; the loop then polls mode 2, yielding to
        ' the message queue between checks.
        PauseTimer(msec, 1)
        While Not PauseTimer(0, 2)
            DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' These are module-level, so a pause started from an event handler during another pause's
    ''' DoEvents overwrites the outer wait's start and target.
    ''' </summary>
    Private PauseTimerBase As Integer
    Private PauseTimerMsec As Integer

    Private Function PauseTimer(ByVal msec As Integer, ByVal mode As Integer) As Boolean
        ' 1 > setzt Basis-Timer und Sollwert
        ' 2 > prüft, ob Wartezeit abgelaufen ist, gibt True zurück, wenn diese erreicht ist
        Dim pts As Integer
        Select Case mode
            Case 1
                PauseTimerBase = Get_TickCount()
                PauseTimerMsec = msec
            Case 2
                pts = Get_TickCount()
                ' A tick below the base means the counter has wrapped; this is treated as elapsed,
                ' so the wait ends instead of hanging.
                If (pts < PauseTimerBase) Or (pts - PauseTimerBase) >= PauseTimerMsec Then
                    PauseTimerMsec = 0
                    PauseTimer = True
                End If
        End Select
    End Function

    Sub DoEvents()
        ' Sleeping 1 ms keeps the polling loop in pause from spinning a core, and Sleep(0)
        ' afterwards gives up the rest of the time slice.
        System.Threading.Thread.Sleep(1)
        ' Only the UI thread (STA, as Sub Main starts it) has events of its own; under Mono a worker
        ' thread would take the UI thread's.
        If System.Threading.Thread.CurrentThread.GetApartmentState() = System.Threading.ApartmentState.STA Then System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(0)
    End Sub

    ''' <summary>
    ''' In-place variant of Add_BS; an empty path stays empty.
    ''' </summary>
    Sub AddBS(ByRef f As String)
        ' adds a Backslash to the string (if necessary)
        If f <> "" Then
            If Right(f, 1) <> "\" Then
                f = f & "\"
            End If
        End If
    End Sub

    Function Add_BS(ByVal f As String) As String
        ' adds a Backslash to the string (if necessary)
        If f = "" Then
            Add_BS = ""
        ElseIf Right(f, 1) = "\" Then
            Add_BS = f
        Else
            Add_BS = f & "\"
        End If
    End Function

    ''' <summary>
    ''' Wraps s in single quotes, adding only the missing ones: "abc" and "'abc" both give "'abc'",
    ''' and a lone "'" stays as it is because it both starts and ends with a quote.
    ''' </summary>
    Function AddHk(ByVal s As String) As String
        Dim hk As String
        If s = "" Then
            AddHk = "''"
        Else
            If Left(s, 1) <> "'" Then
                hk = "'" & s
            Else
                hk = s
            End If
            If Right(s, 1) <> "'" Then hk = hk & "'"
            AddHk = hk
        End If

    End Function

    ''' <summary>
    ''' Same rules as AddHk but with double quotes; empty input gives two quote characters.
    ''' </summary>
    Function AddChr34(ByVal s As String) As String
        Dim chr34 As String
        If s = "" Then
            AddChr34 = Chr(34) & Chr(34)
        Else
            If Left(s, 1) <> Chr(34) Then
                chr34 = Chr(34) & s
            Else
                chr34 = s
            End If
            If Right(s, 1) <> Chr(34) Then chr34 = chr34 & Chr(34)
            AddChr34 = chr34
        End If

    End Function

    ' ####  Division 2  ####################################################
    Function NameVorname(ByVal na As String, ByVal vn As String) As String
        ' Only vn is trimmed for the test; na and vn are joined as given.
        If Trim(vn) <> "" Then
            NameVorname = na & ", " & vn
        Else
            NameVorname = na
        End If
    End Function

    Function KartenName(ByVal StammNr As Integer, ByVal KartenNr As String, ByVal StammDesc As String) As String
        Dim kn As String
        If KartenNr = "" Then
            ' Without a card number, the lg(71) label and StammNr are shown; otherwise the karte
            ' label and the card number are shown.
            kn = "[" & lg(71) & ": " & StammNr & "]"
        Else
            kn = "[" & karte & ": " & KartenNr & "]"
        End If
        If StammDesc = "" Then
            KartenName = kn
        Else
            KartenName = StammDesc & " " & kn
        End If
    End Function

    ' ####  Division 3  ########################################################

    Function Extract_DeviceSNr(ByVal idx As Integer, ByVal Buffer() As Byte) As Integer
        Dim h As String, i As Integer
        h = ""
        ' Reads Buffer(idx) to Buffer(idx+3) as a big-endian number, so bytes 00 00 01 02 give
        ' "00000102" and 258; idx+3 must lie inside the buffer.
        For i = idx To idx + 3
            h = h & hex0(Buffer(i), 2)
        Next
        Extract_DeviceSNr = valHexStrI(h)
    End Function

    Function Hex2StringToString(ByVal h2 As String) As String

        Dim s1 As String, i As Integer, b As Byte, l As Integer
        s1 = ""
        l = Len(h2)
        If l = 0 Then
            Hex2StringToString = ""
        ElseIf l Mod 2 = 1 Then
            Hex2StringToString = h2
        Else
            For i = 1 To l Step 2
                b = valHexStrB(Mid(h2, i, 2))
                s1 = s1 & Chr(b)
            Next
            Hex2StringToString = s1
        End If
    End Function

    Function StringToHex2x(ByVal s As String, Optional ByVal InsertDots As Boolean = False) As String

        Dim s1 As String, dc As String, i As Integer
        s1 = ""
        For i = 1 To Len(s)
            dc = hex0(Asc(Mid(s, i, 1)), 2)
            ' With InsertDots the byte pairs are separated by dots, so "AB" gives "41.42".
            If InsertDots Then
                If i > 1 Then
                    s1 = s1 & "."
                End If
            End If
            s1 = s1 & dc
        Next
        Return s1

    End Function

    Function StringMaxChars(ByVal s As String, ByVal MaxChars As Integer) As String

        Const DOTS = 2
        Dim sLen As Integer, s1 As String
        sLen = Len(s)
        If sLen = 0 Then
            StringMaxChars = ""
        ElseIf MaxChars < 3 Then
            StringMaxChars = ".."
        Else
            If sLen > MaxChars Then
                ' Keeps MaxChars-2 characters plus two dots, so the total equals MaxChars:
                ' ("abcdefgh", 5) gives "abc..".
                s1 = Mid(s, 1, MaxChars - DOTS)
                s1 = s1 & ".."
            Else
                s1 = s
            End If
            StringMaxChars = s1
        End If

    End Function

    ' ####  Division 6  #############################################################

    Function ShortDateTimeDbToDouble(ByVal d16 As String) As Double
        Dim d6 As String, t4 As String
        ' Input shorter than 16 characters returns 0.
        If Len(d16) >= 16 Then
            ' Years whose first two digits are below 20 collapse to a fixed value; otherwise the
            ' digits become ddmmyyhhnn, so "2024-03-15 10:30" gives 1503241030.
            If valI(Mid(d16, 1, 2)) < 20 Then
                d6 = "010100"
                t4 = "0000"
            Else
                d6 = Mid(d16, 9, 2) & Mid(d16, 6, 2) & Mid(d16, 3, 2)
                t4 = Mid(d16, 12, 2) & Mid(d16, 15, 2)
            End If
            ShortDateTimeDbToDouble = valD(d6 & t4)
        End If
    End Function

    Sub SortIntegerArray(ByVal xcol As Integer, ByVal xrows As Integer, ByRef xarray(,) As Integer, ByRef IndexArray() As Integer, Optional ByVal IncludeIndex0 As Boolean = False)
        ' sorts a 2-dimensional Array containing Integer-Values
        ' xcol: Column of the array containing numdbers to be sorted
        Dim i As Integer, arr() As Integer, z0 As Integer
        z0 = 0
        If Not IncludeIndex0 Then z0 = 1
        ReDim arr(0 To xrows)
        ' Row 0 is copied and sorted only when IncludeIndex0 is set; IndexArray must hold at least
        ' xrows+1 elements.
        For i = z0 To xrows
            arr(i) = xarray(i, xcol)
            IndexArray(i) = i
        Next

        ' Sorting keys and items together leaves IndexArray listing the original row numbers in
        ' ascending order of column xcol; xarray itself is not reordered.
        Array.Sort(Of Integer, Integer)(arr, IndexArray, z0, xrows + 1 - z0)
        arr = Nothing
    End Sub

End Module
