Namespace My

    ' My.Computer.Keyboard gives the Scroll Lock stand-in (stubs/vbruntime/XKEYBOARD1.vb), made with
    ' My.Computer at the start so that it sees every press of Scroll Lock from then on.
    Partial Friend Class MyComputer

        Private ReadOnly XKeyboard1 As New XKeyboard

        Public Shadows ReadOnly Property Keyboard As XKeyboard
            Get
                Return XKeyboard1
            End Get
        End Property

    End Class

End Namespace
