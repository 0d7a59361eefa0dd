Option Strict Off
Option Explicit On
Module GlobalFuncs

    ''' <summary>
    ''' One step of the CRC-16 that the M16C's CRC unit computes in its LSB-first mode (CRC-CCITT
    ''' reflected, polynomial &H8408, start value 0). Senders append the CRC low byte first, so a
    ''' receiver that runs it over the data and both CRC bytes gets 0.
    ''' </summary>
    Public Function M16C_crc16(ByVal DataByte As Byte, ByVal Crc As Short) As Short

        Dim i As Integer
        Dim c As Integer

        c = (CInt(Crc) And &HFFFF) Xor DataByte
        For i = 1 To 8
            If (c And 1) = 1 Then
                c = (c >> 1) Xor &H8408
            Else
                c = c >> 1
            End If
        Next
        If c > &H7FFF Then c = c - &H10000
        M16C_crc16 = CShort(c)

    End Function

    Public Function Get_ComputerName() As String

        Get_ComputerName = Environment.MachineName

    End Function

End Module
