Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' The program as Sub Main starts it: MainInit, then pelsazoF on its own UI thread, with the
''' switch /DEBUGMODE set as the command line would set it (the test host's command line has none),
''' beside the device stand-in on two pseudo-terminal pairs and the peripheral-server stand-in.
''' It runs from the test output folder with a fresh copy of the shipped pelsazo.ini. The language
''' dialog that the unconfigured start shows is answered with OK.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Public ReadOnly Dir As String
    Public Form As pelsazoF
    Private ReadOnly Procs As New List(Of Process)
    Private ReadOnly Device As Process
    Private ReadOnly DeviceOut As New Text.StringBuilder
    Private ReadOnly PsrvOut As New Text.StringBuilder
    Private ReadOnly Ui As Thread

    Public Sub New()
        Dir = Path.GetDirectoryName(GetType(pelsazoF).Assembly.Location)
        For Each f As String In {"pelsazo.ini", "#pelsazo.ini", "temp-event.dat", "pelsazo.log", "19021.log", "10002.log", "19000.log"}
            File.Delete(Path.Combine(Dir, f))
        Next
        Dim repo As String = Dir
        Do Until File.Exists(Path.Combine(repo, "src", "pelsazo.ini"))
            repo = Path.GetDirectoryName(repo)
        Loop
        File.Copy(Path.Combine(repo, "src", "pelsazo.ini"), Path.Combine(Dir, "pelsazo.ini"))

        Dim pty As String = Path.Combine(Dir, "pty")
        Directory.CreateDirectory(pty)
        For Each p As String In {"A", "B"}
            Start("socat", "pty,raw,echo=0,link=" & pty & "/com" & p & " pty,raw,echo=0,link=" & pty & "/dev" & p, Nothing)
        Next
        WaitFor(Function() File.Exists(pty & "/devA") AndAlso File.Exists(pty & "/devB"), 10)
        Device = Start("mono", Path.Combine(Dir, "device.exe") & " " & pty & "/devA " & pty & "/devB", DeviceOut)
        Start("mono", Path.Combine(Dir, "psrv.exe") & " 19200 --ini " & Path.Combine(Dir, "pelsazo.ini"), PsrvOut)
        Environment.SetEnvironmentVariable("XCOMM_PORT1", pty & "/comA")
        Environment.SetEnvironmentVariable("XCOMM_PORT2", pty & "/comB")

        Ui = New Thread(AddressOf RunProgram)
        Ui.SetApartmentState(ApartmentState.STA)
        Ui.IsBackground = True
        Ui.Start()
        Dim lf As languageF = Nothing
        WaitFor(Function()
                    lf = Application.OpenForms.OfType(Of languageF)().FirstOrDefault()
                    Return lf IsNot Nothing AndAlso lf.IsHandleCreated
                End Function, 60)
        lf.Invoke(Sub() lf.cmdOk.PerformClick())
        WaitFor(Function() Form IsNot Nothing AndAlso CBool(Field("FormShownDone")), 90)
    End Sub

    Private Sub RunProgram()
        ' Without an application domain of its own the entry assembly is the test host, so
        ' My.Application.Info is pointed at the program as its own start would see it.
        GetType(ApplicationServices.ApplicationBase).GetField("m_AssemblyInfo", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .SetValue(Global.PELSAZO.My.MyProject.Application, New ApplicationServices.AssemblyInfo(GetType(pelsazoF).Assembly))
        NetworkAvailable = Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
        If Not MainInit() Then Exit Sub
        DO_DEBUGMODE = True
        Form = New pelsazoF
        Application.Run(Form)
    End Sub

    Private Function Start(ByVal exe As String, ByVal args As String, ByVal output As Text.StringBuilder) As Process
        Dim psi As New ProcessStartInfo(exe, args)
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = output IsNot Nothing
        Dim p As Process = Process.Start(psi)
        If output IsNot Nothing Then
            AddHandler p.OutputDataReceived, Sub(s, e)
                                                 SyncLock output
                                                     output.AppendLine(e.Data)
                                                 End SyncLock
                                             End Sub
            p.BeginOutputReadLine()
        End If
        Procs.Add(p)
        Return p
    End Function

    ''' <summary>Runs f on the form's UI thread; fails when the UI thread does not get to it in a minute.</summary>
    Public Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        Dim r As IAsyncResult = Form.BeginInvoke(f)
        If Not r.AsyncWaitHandle.WaitOne(60000) Then Throw New TimeoutException("The UI thread is blocked.")
        Return CType(Form.EndInvoke(r), T)
    End Function

    ''' <summary>A private field of the running pelsazoF.</summary>
    Public Function Field(ByVal name As String) As Object
        Return GetType(pelsazoF).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
    End Function

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        GetType(pelsazoF).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, value)
    End Sub

    ''' <summary>The text of log pane n (rtb0 to rtb3).</summary>
    Public Function Pane(ByVal n As Integer) As String
        Return OnUi(Function() {Form.rtb0, Form.rtb1, Form.rtb2, Form.rtb3}(n).Text)
    End Function

    ''' <summary>A line for the device stand-in's input.</summary>
    Public Sub DeviceSays(ByVal line As String)
        Device.StandardInput.WriteLine(line)
        Device.StandardInput.Flush()
    End Sub

    Public Function DeviceOutput() As String
        SyncLock DeviceOut
            Return DeviceOut.ToString()
        End SyncLock
    End Function

    Public Function PsrvOutput() As String
        SyncLock PsrvOut
            Return PsrvOut.ToString()
        End SyncLock
    End Function

    Public Function Ini(ByVal key As String) As String
        Return SearchIniString(ITT_Inifile, "Settings", key, "")
    End Function

    Public Shared Function WaitFor(ByVal cond As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim t As Date = Now.AddSeconds(seconds)
        Do Until cond()
            If Now > t Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then
            CancelProgramRequest = True
            Ui.Join(30000)
        End If
        For Each p As Process In Procs
            If Not p.HasExited Then p.Kill()
        Next
    End Sub

End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
