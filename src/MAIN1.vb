Option Strict Off
Option Explicit On
Module MAIN1

    ''' <summary>
    ''' Start of the program: MainInit reads the settings and texts, pelsazoF runs the rest. The
    ''' network state is kept in NetworkAvailable and NetworkStateChanged while the program runs,
    ''' and a restart asked for by the touchscreen or the key reset starts the program again.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()

        NetworkAvailable = My.Computer.Network.IsAvailable
        AddHandler My.Computer.Network.NetworkAvailabilityChanged, AddressOf NetworkAvailabilityChanged

        If Not MainInit() Then Exit Sub

        Application.Run(New pelsazoF)

        If RestartRequired Then
            Process.Start(Application.ExecutablePath, Command())
        End If

        ' At the end of Main, Mono aborts the background threads and waits for them to end, but
        ' ComReceiveThread2's error handler can catch the abort and poll on, and the process then
        ' never ends. Environment.Exit ends it, as Windows ends background threads.
        Environment.Exit(0)

    End Sub

    Private Sub NetworkAvailabilityChanged(ByVal sender As Object, _
                                           ByVal e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs)

        NetworkAvailable = e.IsNetworkAvailable
        NetworkStateChanged = True

    End Sub

End Module
