' Reads one registry value as a string through the ANSI advapi32 calls. It opens the key for
' querying only, queries into a fixed buffer, trims the buffer to the returned size and closes the
' key on success and on failure. REG_DWORD values become a number string, and other types come
' back as their raw characters.
Option Strict Off
Option Explicit On
Module REGISTRY1

    '--- API-Constants
    Private Const READ_CONTROL As Integer = &H20000

    Private Const KEY_QUERY_VALUE As Integer = &H1
    Private Const KEY_SET_VALUE As Integer = &H2
    Private Const KEY_CREATE_SUB_KEY As Integer = &H4
    Private Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8
    Private Const KEY_NOTIFY As Integer = &H10
    Private Const KEY_CREATE_LINK As Integer = &H20
    Private Const KEY_ALL_ACCESS As Integer = &H2003F

    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_USERS As Integer = &H80000003

    Private Const ERROR_SUCCESS As Integer = 0&
    Private Const REG_SZ As Integer = 1
    Private Const REG_DWORD As Integer = 4

    Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32" (ByVal hKey As Integer) As Integer

    Public Function GetKeyValue(ByVal KeyRoot As Integer, ByVal KeyName As String, ByVal SubKeyRef As String, ByRef KeyVal As String) As Boolean

        Dim i As Integer
        Dim RC As Integer
        Dim hKey As Integer
        Dim KeyValType As Integer
        Dim tmpVal As String
        Dim KeyValSize As Integer
        'Open the specified key

        KeyVal = ""
        ' A nonzero return is an error code; the error path clears KeyVal and returns False.
        RC = RegOpenKeyEx(KeyRoot, KeyName, 0, KEY_QUERY_VALUE, hKey)
        If RC Then GoTo GetKeyError 'Handle Errors

        ' KeyValSize goes in as the buffer size and comes back as the number of bytes written; a
        ' value over 1024 bytes makes the query fail and leads to the error path.
        tmpVal = New String(Chr(0), 1024)
        KeyValSize = 1024

        RC = RegQueryValueEx(hKey, SubKeyRef, 0, KeyValType, tmpVal, KeyValSize)
        If RC Then GoTo GetKeyError 'Handle Errors
        'Retrieve The Key's Value
        If KeyValType = REG_SZ Then 'Search Data Types
            'String Return Value, Convert to VB-string and take away the Return value
            If KeyValSize > 0 AndAlso Asc(Mid(tmpVal, KeyValSize, 1)) = 0 Then
                ' The size returned for a string includes its terminating null; e.g. 'abc' returns
                ' 4 with a null at position 4, and this cut leaves 3 characters.
                tmpVal = Left(tmpVal, KeyValSize - 1)
            Else
                tmpVal = Left(tmpVal, KeyValSize)
            End If
        Else
            tmpVal = Left(tmpVal, KeyValSize)
        End If

        If KeyValType = REG_DWORD Then
            ' The DWORD arrives as four little-endian bytes, so walking from the last byte to the
            ' first puts the most significant byte first; each byte goes through hex0 at width 2,
            ' e.g. stored bytes 78 56 34 12 give 12345678 before valHexStrI.
            For i = Len(tmpVal) To 1 Step -1 'Convert Each Byte
                KeyVal = KeyVal & hex0(Asc(Mid(tmpVal, i, 1)), 2) 'Build Value Char. By Char
            Next
            KeyVal = valHexStrI(KeyVal)
        Else
            KeyVal = tmpVal
        End If

        GetKeyValue = True 'Return Success

        RegCloseKey(hKey) 'Close the Current open Reg-Key and Return a Success...
        GoTo GetKeyValueFin

GetKeyError: 'Clean up if Error
        KeyVal = ""
        GetKeyValue = False
        RegCloseKey(hKey)

GetKeyValueFin:
    End Function
End Module
