''' <summary>The start through MainInit and the form's own start.</summary>
<Collection("program")>
Public Class StartTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal fixture As ProgramFixture)
        P = fixture
    End Sub

    <Fact>
    Public Sub StartReachesWorkingState()
        ' InitProgramOk is read from the running form by reflection.
        Assert.True(CBool(P.Field("InitProgramOk")))
        Dim opened As String = "Connection to database: '" & ITT_DB_START & "' opened..."
        ' The database-opened message must appear at least three times in pane 0.
        Assert.True(Split(P.Pane(0), opened).Length - 1 >= 3)
        Assert.Contains("UDP Listener started...", P.Pane(1))
        Assert.Contains("COM1 opened...", P.Pane(2))
        Assert.Contains("COM2 opened...", P.Pane(2))
        Assert.Contains("UDP Listener started...", P.Pane(2))
        Assert.Contains("TCP Listener started...", P.Pane(3))
        ' The N answer's data 3F12345678 ends in the 12345678 that must be stored as DeviceSNr in
        ' the ini file.
        Assert.Contains("Command: N - rc: 0 - data: 3F12345678", P.Pane(2))
        Assert.Contains("Command: Q - rc: 0", P.Pane(2))
        Assert.Equal("12345678", P.Ini("DeviceSNr"))
        Assert.True(DeviceConOk)
    End Sub

End Class
