' Stand-in for the user32 Declare SystemParametersInfoSS (Alias SystemParametersInfoA) the program reaches as CONSTS1.
''' <summary>
''' The user32 call SystemParametersInfo, for the one action the program asks.
''' </summary>
Public Module CONSTS1

    Private Const SPI_GETSCREENSAVERRUNNING As Integer = 114

    ''' <summary>
    ''' SPI_GETSCREENSAVERRUNNING: no screen saver runs here, so lpvParam = 0; returns nonzero.
    ''' Other actions are not supported and return 0.
    ''' </summary>
    Public Function SystemParametersInfoSS(ByVal uAction As Integer, ByVal uParam As Integer, ByRef lpvParam As Integer, ByVal fuWinIni As Integer) As Integer
        If uAction <> SPI_GETSCREENSAVERRUNNING Then Return 0
        lpvParam = 0
        Return 1
    End Function

End Module
