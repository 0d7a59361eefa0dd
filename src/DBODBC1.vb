Imports System.IO

''' <summary>
''' Keeps the ODBC data source of the ELS database in unixODBC's file of user data sources:
''' $ODBCINI when set, otherwise ~/.odbc.ini.
''' </summary>
Module DBODBC1

    ''' <summary>
    ''' Set when the configuration tool sends a new ELS server or host; Timer2 then rewrites the data
    ''' source and reconnects.
    ''' </summary>
    Public Update_ODBC_DSN As Boolean

    Private Const ELS_ODBC_DRIVER As String = "PostgreSQL Unicode"
    Private Const ELS_DB_NAME As String = "els4"

    ''' <summary>
    ''' Makes sure the section [ELS_DB_DSN] exists with the driver, the database els4 and
    ''' ELS_DB_HOST ("host" or "host:port"; localhost when empty) as its server. Other sections
    ''' and keys of the file are kept, and the file is written only when something changed.
    ''' RegistryAccessDenied is set when the file may not be written; ErrMsg gets the error text.
    ''' Flag (always False at the caller) changes nothing.
    ''' </summary>
    Public Function CheckOrInsertSQLANY1xDSN(ByRef RegistryAccessDenied As Boolean, ByRef ErrMsg As String, ByVal Flag As Boolean) As Boolean
        Dim IniFile, Host, Port, Header, Line As String
        Dim Lines As List(Of String)
        Dim Keys(), Values() As String
        Dim First, Last, i, k, p As Integer
        Dim Found, Changed As Boolean

        RegistryAccessDenied = False
        If ELS_DB_DSN = "" Then
            ErrMsg = "No ELS data source name."
            Return False
        End If

        Host = Trim(ELS_DB_HOST)
        Port = "5432"
        If Host = "" Then Host = "localhost"
        p = InStrRev(Host, ":")
        If p > 1 AndAlso IsNumeric(Mid(Host, p + 1)) Then
            Port = Mid(Host, p + 1)
            Host = Microsoft.VisualBasic.Left(Host, p - 1)
        End If
        Keys = {"Driver", "Servername", "Port", "Database"}
        Values = {ELS_ODBC_DRIVER, Host, Port, ELS_DB_NAME}

        IniFile = Environment.GetEnvironmentVariable("ODBCINI")
        If IniFile = "" Then IniFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".odbc.ini")

        Try
            Lines = New List(Of String)
            If File.Exists(IniFile) Then Lines.AddRange(File.ReadAllLines(IniFile))

            ' The section runs from the line after its header up to the next header.
            Header = "[" & ELS_DB_DSN & "]"
            First = Lines.FindIndex(Function(s) String.Equals(s.Trim(), Header, StringComparison.OrdinalIgnoreCase))
            If First < 0 Then
                If Lines.Count > 0 AndAlso Lines(Lines.Count - 1).Trim() <> "" Then Lines.Add("")
                Lines.Add(Header)
                First = Lines.Count - 1
                Changed = True
            End If
            Last = First
            Do While Last + 1 < Lines.Count AndAlso Not Lines(Last + 1).TrimStart().StartsWith("[")
                Last += 1
            Loop
            Do While Last > First AndAlso Lines(Last).Trim() = ""
                Last -= 1
            Loop

            For k = 0 To Keys.Length - 1
                Line = Keys(k) & "=" & Values(k)
                Found = False
                For i = First + 1 To Last
                    p = InStr(Lines(i), "=")
                    If p > 0 AndAlso StrEqual(Microsoft.VisualBasic.Left(Lines(i), p - 1), Keys(k)) Then
                        Found = True
                        If Trim(Mid(Lines(i), p + 1)) <> Values(k) Then
                            Lines(i) = Line
                            Changed = True
                        End If
                        Exit For
                    End If
                Next
                If Not Found Then
                    Last += 1
                    Lines.Insert(Last, Line)
                    Changed = True
                End If
            Next

            If Changed Then File.WriteAllLines(IniFile, Lines)
            Return True
        Catch ex As UnauthorizedAccessException
            RegistryAccessDenied = True
            ErrMsg = ex.Message
            Return False
        Catch ex As Exception
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

End Module
