Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Net
''' <summary>
''' Converts dotted IPv4 text to and from a packed 32-bit Integer and resolves host names to IPv4
''' addresses.
''' </summary>
Class IP_FCT
	
	' Component for handling IP Facilities
	
	Public Function IpToLong(ByVal ip As String) As Integer
		
		' Text rejected by IsIpAddr returns 0.
		If IsIpAddr(ip) Then
			IpToLong = valHexStrI(IpToString4Hex(ip))
		End If
		
	End Function
	
	Public Function LongToIP(ByVal lIP As Integer) As String
		
		Dim xIpX As String = hex0(lIP, 4 * 2)
		Dim i As Short
		Dim xByte As Byte
		
		Dim S As String = ""
		' Takes two hex digits per octet, so the first pair becomes the first dotted octet.
		For i = 1 To 4 * 2 Step 2
			xByte = valHexStrB(VB.Mid(xIpX, i, 2))
			If i = 1 Then
				S = xByte
			Else
				S = S & "." & xByte
			End If
		Next i
		LongToIP = S
		
	End Function
	
	Public Function IpToString4Hex(ByVal ip As String) As String
		
		Dim cx As Integer
		Dim x As Integer
		Dim ip_no As Integer
		
		' Fewer than three dots leaves cx at 0, so Mid gets a negative length and raises an error,
		' which ends in the all-zero result.
		On Error GoTo lblANIp_Ehl
		
		x = 1
		cx = InStr(x, ip, ".", CompareMethod.Text)
		IpToString4Hex = hex0(CInt(Val(VB.Mid(ip, x, cx - x))), 2)
		x = cx + 1
		cx = InStr(x, ip, ".", CompareMethod.Text)
		IpToString4Hex = IpToString4Hex & hex0(CInt(Val(VB.Mid(ip, x, cx - x))), 2)
		x = cx + 1
		cx = InStr(x, ip, ".", CompareMethod.Text)
		IpToString4Hex = IpToString4Hex & hex0(CInt(Val(VB.Mid(ip, x, cx - x))), 2)
		x = cx + 1
		IpToString4Hex = IpToString4Hex & hex0(CInt(Val(VB.Mid(ip, x))), 2)
lblIpKehl: 
		
		Exit Function
		
lblANIp_Ehl: 
		
		IpToString4Hex = New String("0", 4 * 2)
		Resume lblIpKehl
		
	End Function
	
	Public Function IsIpAddr(ByVal ip As String) As Boolean
		
		' True, if IP is OK
		Dim cc As String
		
		If VB.Len(ip) > 15 Then
			Exit Function
		End If
		
		' Split gives exactly four parts only when the text holds exactly three dots.
		Dim ipElements() As String = Split(ip, ".")
		
		' Check to make sure that there ARE 4 elements
		If UBound(ipElements) <> 3 Then
			Exit Function
		End If
		
		' For every ip element
		Dim i As Integer
		For i = 0 To 3
			cc = ipElements(i)
			
			' Check to make sure the len is between 1 and 3
			If VB.Len(cc) = 0 Or VB.Len(cc) > 3 Then
				Exit Function
			End If
			
			If cc Like "*[!0-9]*" OrElse CInt(cc) > 255 Then
				Exit Function
			End If
		Next i
		
		' If we made it through those checks then this is a valid
		' IP Address
		IsIpAddr = True
		
	End Function
	
	'--- Remote IP and Hostname ----------------------------------------------
	
	Private Function RemoteHostIP(ByVal hostname As String, ByVal IPIndex As Integer) As String
		' Returns the IPIndex'th IP via hostname convert
		
		Dim iph As IPHostEntry = Nothing
		Dim ipa As IPAddress = Nothing
		Dim i, j, x As Integer
		
		RemoteHostIP = ""
		On Error GoTo lblERR
		iph = Dns.GetHostEntry(hostname)
		' x counts IPv4 entries only, so IPIndex is a position among IPv4 addresses, not in
		' AddressList.
		x = -1 ' IP_index 0...x
		j = UBound(iph.AddressList)
		' The bound uses the full address count, so an index past the IPv4 entries returns "".
		If IPIndex >= 0 And IPIndex <= j Then
			For i = 0 To j
				ipa = iph.AddressList(i)
				If ipa.AddressFamily = Sockets.AddressFamily.InterNetwork Then ' AF_INET IPv4
					x = x + 1
					If x = IPIndex Then
						RemoteHostIP = ipa.ToString()
						Exit Function
					End If
				End If
			Next i
		End If
lblEnd: 
		Exit Function 'no IP found
' A failed lookup returns "".
lblERR: 
		Resume lblEnd
		
	End Function

    ''' <summary>
    ''' Dotted text is returned unchanged without a DNS lookup, and IPIndex is then ignored.
    ''' </summary>
    Public Function Get_RemoteIP(ByVal hostname As String, Optional ByVal IPIndex As Integer = 0) As String
        ' Returns IP from hostname
        If IsIpAddr(hostname) Then
            Get_RemoteIP = hostname
        Else
            Get_RemoteIP = RemoteHostIP(hostname, IPIndex)
        End If

    End Function
End Class
