' Stand-in for WMI (the "winmgmts:" scripting objects): the root\cimv2 namespace of this machine
' with the one class the program queries, Win32_NetworkAdapterConfiguration, filled from the real
' network interfaces. EnableStatic and SetGateways check their arguments and answer with WMI's
' return codes, but do not change the machine: the new values are kept for this process, so later
' queries report them.

Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace WbemScripting

    Public Class SWbemServices

        Private Const WBEM_E_INVALID_NAMESPACE As Integer = &H8004100E
        Private Const WBEM_E_INVALID_CLASS As Integer = &H80041010
        Private Const WBEM_E_INVALID_QUERY As Integer = &H80041017
        Private Const RPC_S_SERVER_UNAVAILABLE As Integer = &H800706BA

        ''' <summary>
        ''' Connects to "winmgmts:[{security}!][\\host\]namespace". Only this machine and
        ''' root\cimv2 (the default namespace) are served.
        ''' </summary>
        Friend Shared Function FromMoniker(ByVal Moniker As String) As SWbemServices
            Dim path As String = Moniker.Substring(Len("winmgmts:"))
            If path.StartsWith("{") Then
                Dim i As Integer = path.IndexOf("}"c)
                path = If(i < 0, "", path.Substring(i + 1))
            End If
            path = path.TrimStart("!"c).Replace("/"c, "\"c)
            If path.StartsWith("\\") Then
                Dim parts() As String = path.Substring(2).Split(New Char() {"\"c}, 2)
                Dim host As String = parts(0)
                If host <> "." AndAlso Not StrEqual(host, "localhost") AndAlso Not StrEqual(host, Environment.MachineName) Then
                    Throw New COMException("The RPC server is unavailable.", RPC_S_SERVER_UNAVAILABLE)
                End If
                path = If(parts.Length > 1, parts(1), "")
            End If
            If path <> "" AndAlso Not StrEqual(path, "root\cimv2") Then
                Throw New COMException("Invalid namespace", WBEM_E_INVALID_NAMESPACE)
            End If
            Return New SWbemServices()
        End Function

        ''' <summary>
        ''' Runs "SELECT * FROM class [WHERE property = value]" and returns the matching objects.
        ''' </summary>
        Public Function ExecQuery(ByVal strQuery As String) As Object
            Dim m As Match = Regex.Match(strQuery, "^\s*SELECT\s+\*\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*(?:'([^']*)'|""([^""]*)""|(\S+)))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New COMException("Invalid query", WBEM_E_INVALID_QUERY)
            If Not StrEqual(m.Groups(1).Value, "Win32_NetworkAdapterConfiguration") Then
                Throw New COMException("Invalid class", WBEM_E_INVALID_CLASS)
            End If
            Dim items As New List(Of Win32_NetworkAdapterConfiguration)
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    items.Add(New Win32_NetworkAdapterConfiguration(nic))
                End If
            Next
            If m.Groups(2).Success Then
                Dim value As String = m.Groups(3).Value & m.Groups(4).Value & m.Groups(5).Value
                Dim prop As String = m.Groups(2).Value
                items = items.FindAll(Function(o) StrEqual(CStr(CallByName(o, prop, CallType.Get)), value))
            End If
            Return items
        End Function

        Friend Shared Function StrEqual(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

    Public Class Win32_NetworkAdapterConfiguration

        ' Values set through EnableStatic/SetGateways in this process, by interface id.
        Private Shared ReadOnly StaticIP As New Dictionary(Of String, Object())
        Private Shared ReadOnly StaticSubnet As New Dictionary(Of String, Object())
        Private Shared ReadOnly StaticGateway As New Dictionary(Of String, Object())

        Private ReadOnly Id As String

        ''' <summary>The IPv4 addresses; Nothing if there is none.</summary>
        Public Property IPAddress As Object
        ''' <summary>The masks, in the order of IPAddress.</summary>
        Public Property IPSubnet As Object
        ''' <summary>Nothing if the adapter has no gateway.</summary>
        Public Property DefaultIPGateway As Object
        ''' <summary>"00:1A:2B:3C:4D:5E"</summary>
        Public Property MACAddress As String
        Public Property IPEnabled As Boolean

        Friend Sub New(ByVal nic As NetworkInterface)
            Id = nic.Id
            Dim props As IPInterfaceProperties = nic.GetIPProperties()
            Dim ips As New List(Of Object), masks As New List(Of Object), gws As New List(Of Object)
            ' IPv4 only: Mono has no prefix lengths for IPv6 addresses, which WMI would list after these.
            For Each u As UnicastIPAddressInformation In props.UnicastAddresses
                If u.Address.AddressFamily = AddressFamily.InterNetwork Then
                    ips.Add(u.Address.ToString())
                    masks.Add(If(u.IPv4Mask Is Nothing, "0.0.0.0", u.IPv4Mask.ToString()))
                End If
            Next
            For Each g As GatewayIPAddressInformation In props.GatewayAddresses
                If g.Address.AddressFamily = AddressFamily.InterNetwork Then gws.Add(g.Address.ToString())
            Next
            IPEnabled = ips.Count > 0
            If ips.Count > 0 Then IPAddress = ips.ToArray() : IPSubnet = masks.ToArray()
            If gws.Count > 0 Then DefaultIPGateway = gws.ToArray()
            Dim mac As Byte() = nic.GetPhysicalAddress().GetAddressBytes()
            If mac.Length > 0 Then MACAddress = BitConverter.ToString(mac).Replace("-", ":")
            SyncLock StaticIP
                If StaticIP.ContainsKey(Id) Then IPAddress = StaticIP(Id) : IPSubnet = StaticSubnet(Id)
                If StaticGateway.ContainsKey(Id) Then DefaultIPGateway = StaticGateway(Id)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sets static IPv4 addresses and masks. Returns 0 (done, no reboot), 66 (invalid subnet
        ''' mask), 68 (invalid input parameter) or 70 (invalid IP address).
        ''' </summary>
        Public Function EnableStatic(ByVal IPAddress As Object, ByVal SubnetMask As Object) As Integer
            If Not IsArray(IPAddress) OrElse Not IsArray(SubnetMask) Then Return 68
            Dim ips() As Object = ToObjects(IPAddress), masks() As Object = ToObjects(SubnetMask)
            If ips.Length = 0 OrElse ips.Length <> masks.Length Then Return 68
            For i As Integer = 0 To ips.Length - 1
                If Not IsIPv4(ips(i)) Then Return 70
                If Not IsIPv4(masks(i)) Then Return 66
            Next
            Me.IPAddress = ips
            Me.IPSubnet = masks
            SyncLock StaticIP
                StaticIP(Id) = ips
                StaticSubnet(Id) = masks
            End SyncLock
            Return 0
        End Function

        ''' <summary>
        ''' Sets the default gateways (at most five, with their metrics). Returns 0 (done, no
        ''' reboot), 68 (invalid input parameter), 69 (more than five gateways) or 71 (invalid
        ''' gateway IP address).
        ''' </summary>
        Public Function SetGateways(ByVal DefaultIPGateway As Object, Optional ByVal GatewayCostMetric As Object = Nothing) As Integer
            If Not IsArray(DefaultIPGateway) Then Return 68
            Dim gws() As Object = ToObjects(DefaultIPGateway)
            If gws.Length > 5 Then Return 69
            If GatewayCostMetric IsNot Nothing AndAlso (Not IsArray(GatewayCostMetric) OrElse ToObjects(GatewayCostMetric).Length <> gws.Length) Then Return 68
            For Each g As Object In gws
                If Not IsIPv4(g) Then Return 71
            Next
            Me.DefaultIPGateway = If(gws.Length = 0, Nothing, gws)
            SyncLock StaticIP
                StaticGateway(Id) = Me.DefaultIPGateway
            End SyncLock
            Return 0
        End Function

        Private Shared Function ToObjects(ByVal a As Object) As Object()
            Dim src As Array = CType(a, Array)
            Dim r(src.Length - 1) As Object
            For i As Integer = 0 To src.Length - 1
                r(i) = CStr(src.GetValue(i))
            Next
            Return r
        End Function

        Private Shared Function IsIPv4(ByVal s As Object) As Boolean
            Dim a As Net.IPAddress = Nothing
            Return Net.IPAddress.TryParse(CStr(s), a) AndAlso a.AddressFamily = AddressFamily.InterNetwork AndAlso CStr(s).Split("."c).Length = 4
        End Function

    End Class

End Namespace
