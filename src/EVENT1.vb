' Packs a calendar date and time into 32 bits over four bytes. Per the code, the layout is day 5
' bits, month 4 bits, year-since-2000 6 bits, hour 5 bits, minute 6 bits and second 6 bits.
' BuildDateTime8String reads these fields from a "yyyy-mm-dd hh:nn:ss" text and returns the four
' bytes as 8 hex digits. BuildEventString reads the system clock instead and returns ten one-byte
' characters: the event number, the four time bytes, the transponder type and four serial-number
' bytes parsed from hex.
Option Strict Off
Option Explicit On

Module EVENT1

  ' ###################################################################################################################################
  ' ###       Events  4.5.5.2102                                                                                                    ###
  ' ###################################################################################################################################

  Function BuildDateTime8String(ByVal DateTimeDB As String) As String
    Dim au As Byte(), A8 As Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString
    Dim tt As String, dd As Integer, mm As Integer, yy As Integer, t As String, hh As Integer, nn As Integer, ss As Integer
    Dim s As Integer, i As Integer
    '
    ReDim au(4)
    A8 = New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(8)
    tt = Mid(DateTimeDB, 1, 10)
    dd = valI(Mid(tt, 9, 2))
    mm = valI(Mid(tt, 6, 2))
    yy = valI(Mid(tt, 1, 4))
    t = Mid(DateTimeDB, 12, 8)
    hh = valI(Mid(t, 1, 2))
    nn = valI(Mid(t, 4, 2))
    ss = valI(Mid(t, 7, 2))
    'jjjjjjjjmmmmmddd dddddhhhhhhhmmmm mmssssss
    au(1) = CByte(dd * 8 + mm \ 2)
    ' yy Mod 2000 must stay below 64, or it spills into the month bit or overflows the byte in
    ' CByte.
    au(2) = CByte((mm And 1) * 128 + (yy Mod 2000) * 2 + hh \ 16)
    au(3) = CByte((hh And 15) * 16 + nn \ 4)
    au(4) = CByte((nn And 3) * 64 + (ss And 63))
    s = 1                              ' Index Source
    For i = 1 To 8 Step 2
      Mid(A8.Value, i, 2) = hex0(au(s), 2)
      s = s + 1
    Next
    BuildDateTime8String = A8.Value
  End Function

  Function BuildEventString(ByVal EreignisNr As Byte, ByVal trspndrTyp2 As String, ByVal trspndrSNr8 As String) As String
    Dim au As Byte(), AU10 As Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString
    Dim tt As String, dd As Integer, mm As Integer, yy As Integer, t As String, hh As Integer, nn As Integer, ss As Integer
    Dim i As Integer
    '
    ReDim au(10)
    AU10 = New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(10)
    ' DateString is month-day-year, which is why the offsets differ from those used for the
    ' database text in BuildDateTime8String.
    tt = DateString
    dd = valI(Mid(tt, 4, 2))
    mm = valI(Mid(tt, 1, 2))
    yy = valI(Mid(tt, 7, 4))
    t = TimeString
    hh = valI(Mid(t, 1, 2))
    nn = valI(Mid(t, 4, 2))
    ss = valI(Mid(t, 7, 2))
    'jjjjjjjjmmmmmddd dddddhhhhhhhmmmm mmssssss
    au(1) = EreignisNr
    au(2) = CByte(dd * 8 + mm \ 2)
    au(3) = CByte((mm And 1) * 128 + (yy Mod 2000) * 2 + hh \ 16)
    au(4) = CByte((hh And 15) * 16 + nn \ 4)
    au(5) = CByte((nn And 3) * 64 + (ss And 63))
    au(6) = valHexStrB(trspndrTyp2)
    au(7) = valHexStrB(Mid(trspndrSNr8, 1, 2))
    au(8) = valHexStrB(Mid(trspndrSNr8, 3, 2))
    au(9) = valHexStrB(Mid(trspndrSNr8, 5, 2))
    au(10) = valHexStrB(Mid(trspndrSNr8, 7, 2))
    For i = 1 To 10
      Mid$(AU10.Value, i, 1) = Chr(au(i))
    Next
    BuildEventString = AU10.Value
  End Function

End Module
