' Finds a top-level window whose title contains a given text by letting Windows call
' EnumWindowsProc once per top-level window. FindWindowByEnum stores the text and clears the
' result in the two module fields, because the callback only receives a handle and the lParam
' value; the callback writes the matching handle back and stops the walk.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Module ENUMWIN1
	
	Private WindowCaption As String
	Private WindowHWnd As Integer
	
	Public Declare Function GetWindowTextLength Lib "user32"  Alias "GetWindowTextLengthA"(ByVal hwnd As Integer) As Integer
	Public Declare Function GetWindowText Lib "user32"  Alias "GetWindowTextA"(ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
	Public Declare Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowsDelegate, ByVal lParam As Integer) As Integer
	
	Public Delegate Function EnumWindowsDelegate(ByVal hwnd As Integer, ByVal ProcID As Integer) As Integer
	
	Public Function EnumWindowsProc(ByVal hwnd As Integer, ByVal ProcID As Integer) As Integer
		Dim l As Integer
		Dim sString As String
		Dim i As Integer
		Dim Clen As Integer
		
		l = GetWindowTextLength(hwnd)
		If l > 0 Then
			' Leaves room for the terminating null, which GetWindowText counts within cch.
			l = l + 1
			sString = New String(vbNullChar, l)
			l = GetWindowText(hwnd, sString, l)
			If l > 0 Then
				sString = VB.Mid(sString, 1, l)
				i = InStr(1, sString, WindowCaption, CompareMethod.Text)
				If i > 0 Then
					Clen = Len(WindowCaption)
					' With FindOnly the title must start with the text and either equal it or go
					' on with one of two fixed suffixes; otherwise any case-insensitive occurrence
					' matches.
					If ProcID = 1111 Then
						If i = 1 AndAlso (l = Clen OrElse (VB.Mid(sString, Clen + 1, 27) = " - Adaptive Server Anywhere") OrElse (VB.Mid(sString, Clen + 1, 15) = " - SQL Anywhere")) Then
							WindowHWnd = hwnd
							Exit Function
						End If
					Else
						WindowHWnd = hwnd
						Exit Function
					End If
				End If
			End If
		End If
		
		EnumWindowsProc = 1
		
	End Function
	
	Public Function FindWindowByEnum(ByVal wCaption As String, ByRef hwnd As Integer, Optional ByVal FindOnly As Boolean = False) As Boolean
		
		WindowCaption = wCaption
		WindowHWnd = 0
		
		Dim pid As Integer
		If FindOnly Then
			pid = 1111
		Else
			pid = 1234
		End If

		' The callback returns 1 to keep going, while a match exits with the default 0, so
		' EnumWindows returns 0; WindowHWnd separates that stop from a failed call.
		If EnumWindows(AddressOf EnumWindowsProc, pid) = 0 Then
			If WindowHWnd Then
				hwnd = WindowHWnd
				FindWindowByEnum = True
			End If
		End If
		
	End Function
End Module
