' Stand-in for GenTrsData.dll (AES128): AES-128 in ECB mode on single 16-byte blocks, handed on to .NET's Aes.
' The fixed key ELS2Key below is this stand-in's own value, not the one of the real library.
Imports System.Security.Cryptography

Namespace GenTrsData

    Public Class AES128

        Private Const FIXED_KEY As String = "pZ4#Lq8!vT2$wK6m"

        ''' <summary>
        ''' The fixed 16-character key used while no key of its own is installed.
        ''' </summary>
        Public ReadOnly Property ELS2Key() As String
            Get
                Return FIXED_KEY
            End Get
        End Property

        ''' <summary>
        ''' The fixed key, as 16 characters (False) or as 32 hex digits (True). ProKey(False) = ELS2Key.
        ''' </summary>
        Default Public ReadOnly Property ProKey(ByVal AsHex As Boolean) As String
            Get
                If AsHex Then
                    Return BytesToHex(KeyBytes(FIXED_KEY))
                End If
                Return FIXED_KEY
            End Get
        End Property

        ''' <summary>
        ''' Encrypts one 16-byte block in place. key: 16 characters, one byte each; rounds: 10.
        ''' </summary>
        Public Sub Encrypt4(ByRef data As Byte(), ByVal key As String, ByVal rounds As Integer)
            data = Transform(data, KeyBytes(key), rounds, True)
        End Sub

        ''' <summary>
        ''' Decrypts one 16-byte block in place. key: 16 characters, one byte each; rounds: 10.
        ''' </summary>
        Public Sub Decrypt4(ByRef data As Byte(), ByVal key As String, ByVal rounds As Integer)
            data = Transform(data, KeyBytes(key), rounds, False)
        End Sub

        ''' <summary>
        ''' Encrypts a block given as 32 hex digits with a 16-character key; returns 32 upper-case hex digits.
        ''' </summary>
        Public Function Encrypt4_32(ByVal data As String, ByVal key As String) As String
            Return BytesToHex(Transform(HexToBytes(data), KeyBytes(key), 10, True))
        End Function

        ''' <summary>
        ''' Reverses Encrypt4_32: 32 hex digits in, 32 upper-case hex digits out.
        ''' </summary>
        Public Function Decrypt4_32(ByVal data As String, ByVal key As String) As String
            Return BytesToHex(Transform(HexToBytes(data), KeyBytes(key), 10, False))
        End Function

        Private Shared Function Transform(ByVal block As Byte(), ByVal key As Byte(), ByVal rounds As Integer, ByVal encrypt As Boolean) As Byte()
            Dim t As ICryptoTransform
            If rounds <> 10 Then
                Throw New ArgumentException("AES-128 has 10 rounds, not " & rounds & ".")
            End If
            If block Is Nothing OrElse block.Length <> 16 Then
                Throw New ArgumentException("The data block must have 16 bytes.")
            End If
            Using a As Aes = Aes.Create()
                a.Mode = CipherMode.ECB
                a.Padding = PaddingMode.None
                a.Key = key
                If encrypt Then
                    t = a.CreateEncryptor()
                Else
                    t = a.CreateDecryptor()
                End If
                Using t
                    Return t.TransformFinalBlock(block, 0, 16)
                End Using
            End Using
        End Function

        Private Shared Function KeyBytes(ByVal key As String) As Byte()
            Dim b(15) As Byte
            Dim i As Integer
            If key Is Nothing OrElse key.Length <> 16 Then
                Throw New ArgumentException("The AES key must have 16 characters.")
            End If
            For i = 0 To 15
                b(i) = CByte(Asc(key.Chars(i)))
            Next
            Return b
        End Function

        Private Shared Function HexToBytes(ByVal hex32 As String) As Byte()
            Dim b(15) As Byte
            Dim i As Integer
            If hex32 Is Nothing OrElse hex32.Length <> 32 Then
                Throw New ArgumentException("32 hex digits expected.")
            End If
            For i = 0 To 15
                b(i) = Convert.ToByte(hex32.Substring(i * 2, 2), 16)
            Next
            Return b
        End Function

        Private Shared Function BytesToHex(ByVal b As Byte()) As String
            Dim s As String = ""
            Dim i As Integer
            For i = 0 To b.Length - 1
                s = s & b(i).ToString("X2")
            Next
            Return s
        End Function

    End Class

End Namespace
