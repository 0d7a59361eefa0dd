' Stand-in for Microsoft.VisualBasic.Compatibility.dll (VB6.FixedLengthString): a string of fixed length.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Class FixedLengthString

        Private mLength As Integer
        Private mValue As String

        Public Sub New(ByVal MaxChars As Integer)
            If MaxChars < 0 Then Throw New ArgumentOutOfRangeException("MaxChars")
            mLength = MaxChars
            mValue = New String(ChrW(0), MaxChars)
        End Sub

        ''' <summary>
        ''' Always MaxChars long: a shorter value is padded with spaces, a longer one cut.
        ''' </summary>
        Public Property Value() As String
            Get
                Return mValue
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If Value.Length >= mLength Then
                    mValue = Value.Substring(0, mLength)
                Else
                    mValue = Value.PadRight(mLength)
                End If
            End Set
        End Property

    End Class

End Namespace
