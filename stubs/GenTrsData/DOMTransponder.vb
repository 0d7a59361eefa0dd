' Stand-in for GenTrsData.dll (DOMTransponder, SINGLE_ID): builds the plain 16-byte header and ID blocks of a transponder.
'
' Block layout of this stand-in (the caller encrypts each block afterwards):
'   Check nibble C = XOR of the eight 4-bit halves of the 4-byte transponder serial.
'   Header block:
'     0      HeaderVersion (high nibble, 0..15) and AuthMode (low nibble, 0..15)
'     1      IntelliConfig
'     2      TZLimiter (0..255)
'     3      SFunction
'     4..6   ObjectID (3 bytes)
'     7..8   IndexedID (2 bytes)
'     9..15  56 bits, most significant first: C (4 bits), ValidFrom (26 bits), ValidTo (26 bits).
'            A date is the five bytes day (1..31), month (1..12), year - 2000 (0..63), hour (0..23),
'            minute (0..59) packed into 5 + 4 + 6 + 5 + 6 bits in that order.
'   ID blocks (block numbers 3..15):
'     0      C (high nibble) and the block number (low nibble)
'     1..15  group block: 20 time zones (0..63) of 6 bits each, most significant first
'            single block: 5 entries of 3 bytes: TZ (0..31) in the upper 5 bits with ID(0) (0..7)
'            in the lower 3 bits, then ID(1), ID(2)
' Return values: 1 = done, 0 = argument out of range or of the wrong size, 2 = header asked for
' before SetTransponder, SetValidFrom and SetValidTo.

Namespace GenTrsData

    Public Structure SINGLE_ID
        Public TZ As Byte
        Public ID() As Byte
    End Structure

    Public Class DOMTransponder

        Private HeaderVersion As Integer
        Private IntelliConfig As Byte
        Private TZLimiter As Integer
        Private AuthMode As Integer
        Private SFunction As Byte
        Private TrsSNr(3) As Byte
        Private ValidFrom As Long
        Private ValidTo As Long
        Private ObjectID(2) As Byte
        Private IndexedID(1) As Byte
        Private HasTransponder, HasValidFrom, HasValidTo As Boolean

        Public Function SetHeaderVersion(ByVal HeaderVersion As Integer) As Integer
            If HeaderVersion < 0 Or HeaderVersion > 15 Then Return 0
            Me.HeaderVersion = HeaderVersion
            Return 1
        End Function

        Public Function SetIntelliConfig(ByVal IntelliConfig As Byte) As Integer
            Me.IntelliConfig = IntelliConfig
            Return 1
        End Function

        Public Function SetTZLimiter(ByVal TZLimiter As Integer) As Integer
            If TZLimiter < 0 Or TZLimiter > 255 Then Return 0
            Me.TZLimiter = TZLimiter
            Return 1
        End Function

        Public Sub SetTransponder(ByVal TrsSNr As Byte())
            If TrsSNr Is Nothing OrElse TrsSNr.Length <> 4 Then Exit Sub
            Array.Copy(TrsSNr, Me.TrsSNr, 4)
            HasTransponder = True
        End Sub

        Public Function SetAuthMode(ByVal AuthMode As Integer) As Integer
            If AuthMode < 0 Or AuthMode > 15 Then Return 0
            Me.AuthMode = AuthMode
            Return 1
        End Function

        Public Function SetSFunction(ByVal SFunction As Byte) As Integer
            Me.SFunction = SFunction
            Return 1
        End Function

        Public Function SetValidFrom(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte) As Integer
            Dim d As Long = PackDate(b0, b1, b2, b3, b4)
            If d < 0 Then Return 0
            ValidFrom = d
            HasValidFrom = True
            Return 1
        End Function

        Public Function SetValidTo(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte) As Integer
            Dim d As Long = PackDate(b0, b1, b2, b3, b4)
            If d < 0 Then Return 0
            ValidTo = d
            HasValidTo = True
            Return 1
        End Function

        Public Function SetObjectID(ByVal ObjectID As Byte()) As Integer
            If ObjectID Is Nothing OrElse ObjectID.Length <> 3 Then Return 0
            Array.Copy(ObjectID, Me.ObjectID, 3)
            Return 1
        End Function

        Public Function SetIndexedID(ByVal IndexedID As Byte()) As Integer
            If IndexedID Is Nothing OrElse IndexedID.Length <> 2 Then Return 0
            Array.Copy(IndexedID, Me.IndexedID, 2)
            Return 1
        End Function

        Public Function CreateDomHeaderFromTransponder(ByRef DataBlock As Byte()) As Integer
            Dim bits As Long
            Dim i As Integer
            If DataBlock Is Nothing OrElse DataBlock.Length <> 16 Then Return 0
            If Not (HasTransponder And HasValidFrom And HasValidTo) Then Return 2
            DataBlock(0) = CByte(HeaderVersion * 16 + AuthMode)
            DataBlock(1) = IntelliConfig
            DataBlock(2) = CByte(TZLimiter)
            DataBlock(3) = SFunction
            Array.Copy(ObjectID, 0, DataBlock, 4, 3)
            Array.Copy(IndexedID, 0, DataBlock, 7, 2)
            bits = (CLng(CheckNibble(TrsSNr)) << 52) Or (ValidFrom << 26) Or ValidTo
            For i = 15 To 9 Step -1
                DataBlock(i) = CByte(bits And 255)
                bits = bits >> 8
            Next
            Return 1
        End Function

        Public Function CreateGroupIDsBlock(ByVal GroupTZ As Byte(), ByRef DataBlock As Byte(), ByVal BlockNr As Integer, ByVal TrsSNr As Byte()) As Integer
            Dim i, bitpos As Integer
            If GroupTZ Is Nothing OrElse GroupTZ.Length <> 20 Then Return 0
            If Not IdBlockArgsOk(DataBlock, BlockNr, TrsSNr) Then Return 0
            For i = 0 To 19
                If GroupTZ(i) > 63 Then Return 0
            Next
            Array.Clear(DataBlock, 0, 16)
            DataBlock(0) = CByte(CheckNibble(TrsSNr) * 16 + BlockNr)
            ' 6-bit values written from bit 8 (the top of byte 1) onwards.
            For i = 0 To 19
                bitpos = 8 + i * 6
                PutBits(DataBlock, bitpos, 6, GroupTZ(i))
            Next
            Return 1
        End Function

        Public Function CreateSingleIDsBlock(ByVal SingleIDs As SINGLE_ID(), ByRef DataBlock As Byte(), ByVal BlockNr As Integer, ByVal TrsSNr As Byte()) As Integer
            Dim i As Integer
            If SingleIDs Is Nothing OrElse SingleIDs.Length <> 5 Then Return 0
            If Not IdBlockArgsOk(DataBlock, BlockNr, TrsSNr) Then Return 0
            For i = 0 To 4
                If SingleIDs(i).ID Is Nothing OrElse SingleIDs(i).ID.Length <> 3 Then Return 0
                If SingleIDs(i).TZ > 31 Or SingleIDs(i).ID(0) > 7 Then Return 0
            Next
            DataBlock(0) = CByte(CheckNibble(TrsSNr) * 16 + BlockNr)
            For i = 0 To 4
                DataBlock(1 + i * 3) = CByte(SingleIDs(i).TZ * 8 + SingleIDs(i).ID(0))
                DataBlock(2 + i * 3) = SingleIDs(i).ID(1)
                DataBlock(3 + i * 3) = SingleIDs(i).ID(2)
            Next
            Return 1
        End Function

        ' Returns the 26-bit date value, or -1 when a field is out of range.
        Private Shared Function PackDate(ByVal day As Byte, ByVal month As Byte, ByVal year As Byte, ByVal hour As Byte, ByVal minute As Byte) As Long
            If day < 1 Or day > 31 Or month < 1 Or month > 12 Or year > 63 Or hour > 23 Or minute > 59 Then Return -1
            Return ((((CLng(day) * 16 + month) * 64 + year) * 32 + hour) * 64) + minute
        End Function

        Private Shared Function IdBlockArgsOk(ByVal DataBlock As Byte(), ByVal BlockNr As Integer, ByVal TrsSNr As Byte()) As Boolean
            If DataBlock Is Nothing OrElse DataBlock.Length <> 16 Then Return False
            If TrsSNr Is Nothing OrElse TrsSNr.Length <> 4 Then Return False
            Return BlockNr >= 3 And BlockNr <= 15
        End Function

        Private Shared Function CheckNibble(ByVal sn As Byte()) As Integer
            Dim c As Integer = 0
            Dim i As Integer
            For i = 0 To 3
                c = c Xor (sn(i) >> 4) Xor (sn(i) And 15)
            Next
            Return c
        End Function

        ' Writes the lowest n bits of v into b, starting at bit position pos (0 = top bit of b(0)).
        Private Shared Sub PutBits(ByVal b As Byte(), ByVal pos As Integer, ByVal n As Integer, ByVal v As Integer)
            Dim k, p As Integer
            For k = 0 To n - 1
                If ((v >> (n - 1 - k)) And 1) = 1 Then
                    p = pos + k
                    b(p \ 8) = CByte(b(p \ 8) Or (128 >> (p Mod 8)))
                End If
            Next
        End Sub

    End Class

End Namespace
