Imports System.Data.Odbc
Imports System.Globalization

''' <summary>
''' One ODBC connection (a DSN) in manual-commit mode: a transaction is always open, and
''' ODBC_Commit and ODBC_Rollback end it and start the next one. Values come back as
''' culture-invariant strings: dates and times as yyyy-MM-dd HH:mm:ss, numbers in plain decimal,
''' NULL as "". The SQL the callers give is used as it is, except for what the database needs in
''' another form: now(*) and the row limit, chosen by the dialect ODBC_Init sets. Errors are added
''' to the caller's DebugMsg with AddByCrLfTS.
''' </summary>
Public Class clsOdbc4
    Private Const DIALECT_DEFAULT As Integer = 0 ' PostgreSQL through psqlODBC
    Private Const DIALECT_MSSQL As Integer = 1
    Private Const DIALECT_FBSQL As Integer = 2

    Private OdbcCon As OdbcConnection
    Private OdbcTrans As OdbcTransaction
    Private Dialect As Integer = DIALECT_DEFAULT

    ''' <summary>
    ''' Set for the connections used on the UI thread. Every call here runs synchronously on the
    ''' calling thread, so the flag is only kept.
    ''' </summary>
    Public Property ODBC_RunAsThread As Boolean

    ''' <summary>
    ''' Chooses the SQL dialect for the next connection: MSSQL, Firebird, or otherwise the default.
    ''' </summary>
    Public Sub ODBC_Init(ByVal UseMSSQL As Boolean, ByVal UseFBSQL As Boolean)
        If UseMSSQL Then
            Dialect = DIALECT_MSSQL
        ElseIf UseFBSQL Then
            Dialect = DIALECT_FBSQL
        Else
            Dialect = DIALECT_DEFAULT
        End If
    End Sub

    Public Function ODBC_OpenDatabase(ByVal UserName As String, ByVal Password As String, ByVal DSN As String, ByRef DebugMsg As String) As Boolean
        Dim csb As New OdbcConnectionStringBuilder()

        If OdbcCon IsNot Nothing Then ODBC_CloseDatabase(DSN, DebugMsg)
        csb.Dsn = DSN
        csb("UID") = UserName
        csb("PWD") = Password
        Try
            OdbcCon = New OdbcConnection(csb.ConnectionString)
            OdbcCon.Open()
            OdbcTrans = OdbcCon.BeginTransaction()
            Return True
        Catch ex As Exception
            DebugMsg = AddByCrLfTS(DebugMsg, "Error opening database: '" & DSN & "': " & ex.Message)
            If OdbcCon IsNot Nothing Then OdbcCon.Dispose()
            OdbcCon = Nothing
            OdbcTrans = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the connection; work not committed is rolled back. DSN only names it in messages.
    ''' </summary>
    Public Function ODBC_CloseDatabase(ByVal DSN As String, ByRef DebugMsg As String) As Boolean
        If OdbcCon Is Nothing Then Return True
        Try
            If OdbcTrans IsNot Nothing Then OdbcTrans.Rollback()
            OdbcCon.Close()
            Return True
        Catch ex As Exception
            DebugMsg = AddByCrLfTS(DebugMsg, "Error closing database: '" & DSN & "': " & ex.Message)
            Return False
        Finally
            OdbcCon.Dispose()
            OdbcCon = Nothing
            OdbcTrans = Nothing
        End Try
    End Function

    Public Function ODBC_Commit(ByRef DebugMsg As String) As Boolean
        Return EndTransaction(True, DebugMsg)
    End Function

    Public Function ODBC_Rollback(ByRef DebugMsg As String) As Boolean
        Return EndTransaction(False, DebugMsg)
    End Function

    Private Function EndTransaction(ByVal DoCommit As Boolean, ByRef DebugMsg As String) As Boolean
        If Not IsOpen(DebugMsg) Then Return False
        Try
            If OdbcTrans IsNot Nothing Then
                If DoCommit Then OdbcTrans.Commit() Else OdbcTrans.Rollback()
                OdbcTrans = Nothing
            End If
            OdbcTrans = OdbcCon.BeginTransaction()
            Return True
        Catch ex As Exception
            DebugMsg = AddByCrLfTS(DebugMsg, If(DoCommit, "Error on commit: ", "Error on rollback: ") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs "select Fields from Table Where Order" and fills Values from index 1: row r, column c
    ''' is the c-th field of the r-th record. At most RowCnt rows (and the array's size) are read;
    ''' TopRows > 0 limits the query itself. StartAt and Mode (the accepted SQLCODE, 0 or 100) change
    ''' nothing here: no rows is never an error. NoMoreData tells that the result had no further
    ''' row.
    ''' </summary>
    Public Function ODBC_ReadXRowsXFields(ByVal Table As String, ByVal Fields As String, ByVal Where As String, ByVal Order As String, ByVal FieldCnt As Integer, ByVal RowCnt As Integer, ByRef Values As String(,), ByVal Mode As Integer, ByRef RecordCnt As Integer, ByRef NoMoreData As Boolean, ByRef DebugMsg As String, ByVal StartAt As Integer, ByVal TopRows As Integer) As Boolean
        Dim sql As String
        Dim col, cols As Integer

        RecordCnt = 0
        NoMoreData = True
        If Not IsOpen(DebugMsg) Then Return False
        sql = BuildSelect(Table, Fields, Where, Order, TopRows)
        Try
            Using cmd As OdbcCommand = NewCommand(sql)
                Using rdr As OdbcDataReader = cmd.ExecuteReader()
                    cols = Math.Min(Math.Min(FieldCnt, rdr.FieldCount), Values.GetUpperBound(1))
                    NoMoreData = False
                    Do While RecordCnt < Math.Min(RowCnt, Values.GetUpperBound(0))
                        If Not rdr.Read() Then
                            NoMoreData = True
                            Exit Do
                        End If
                        RecordCnt += 1
                        For col = 1 To cols
                            Values(RecordCnt, col) = FieldText(rdr.GetValue(col - 1))
                        Next
                    Loop
                    If Not NoMoreData Then NoMoreData = Not rdr.Read()
                End Using
            End Using
            Return True
        Catch ex As Exception
            ReportError(Table, sql, ex, DebugMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' First row's value of Field, or "" when there is no row. DbError is set only on a database
    ''' error. Flag (always False at the callers) changes nothing.
    ''' </summary>
    Public Function ODBC_Get_Field(ByVal Table As String, ByVal Field As String, ByVal Where As String, ByRef DbError As Boolean, ByRef DebugMsg As String, ByVal Flag As Boolean) As String
        Return FieldText(GetScalar(Table, Field, Where, DbError, DebugMsg))
    End Function

    ''' <summary>
    ''' First row's value of Field (also an expression such as max(DX_S4)) as a number; 0 when there
    ''' is no row or the value is NULL.
    ''' </summary>
    Public Function ODBC_Get_Result(ByVal Table As String, ByVal Field As String, ByVal Where As String, ByRef DbError As Boolean, ByRef DebugMsg As String) As Integer
        Dim v As Object = GetScalar(Table, Field, Where, DbError, DebugMsg)
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Try
            Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
        Catch ex As Exception
            ReportError(Table, Field, ex, DebugMsg)
            DbError = True
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Number of rows of Table that match Where. Mode (always 0) changes nothing.
    ''' </summary>
    Public Function ODBC_Get_Count(ByVal Table As String, ByVal Where As String, ByVal Mode As Integer, ByRef DbError As Boolean, ByRef DebugMsg As String) As Integer
        Dim v As Object = GetScalar(Table, "count(*)", Where, DbError, DebugMsg)
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The three statement runners share one meaning. NoRecord is True when the statement touched
    ''' no row, which is never an error (SQLCODE 100 "row not found"; 100100 asks for exactly this
    ''' report). AcceptErrNo -193 also accepts a duplicate key: nothing is inserted, NoRecord is True
    ''' and the result is True. DoCommit commits at once; otherwise the work waits for ODBC_Commit.
    ''' Table only names the statement in messages.
    ''' </summary>
    Public Function ODBC_ExecUpdateStatement(ByVal Table As String, ByVal SqlStatement As String, ByVal AcceptErrNo As Integer, ByRef NoRecord As Boolean, ByVal DoCommit As Boolean, ByRef DebugMsg As String) As Boolean
        Return ExecStatement(Table, SqlStatement, AcceptErrNo, NoRecord, DoCommit, DebugMsg)
    End Function

    Public Function ODBC_ExecInsertStatement(ByVal Table As String, ByVal SqlStatement As String, ByVal AcceptErrNo As Integer, ByRef NoRecord As Boolean, ByVal DoCommit As Boolean, ByRef DebugMsg As String) As Boolean
        Return ExecStatement(Table, SqlStatement, AcceptErrNo, NoRecord, DoCommit, DebugMsg)
    End Function

    Public Function ODBC_ExecDeleteStatement(ByVal Table As String, ByVal SqlStatement As String, ByVal AcceptErrNo As Integer, ByRef NoRecord As Boolean, ByVal DoCommit As Boolean, ByRef DebugMsg As String) As Boolean
        Return ExecStatement(Table, SqlStatement, AcceptErrNo, NoRecord, DoCommit, DebugMsg)
    End Function

    ''' <summary>
    ''' SQL literal for a database date-time string (yyyy-MM-dd HH:mm:ss, fractions dropped), or
    ''' null for "".
    ''' </summary>
    Public Function Convert_DateTime(ByVal DateTimeDb As String) As String
        Dim s As String
        If DateTimeDb = "" Then Return "null"
        s = "'" & Microsoft.VisualBasic.Left(DateTimeDb, 19).Replace("'", "''") & "'"
        Select Case Dialect
            Case DIALECT_MSSQL
                Return "convert(datetime," & s & ",120)"
            Case DIALECT_FBSQL
                Return "cast(" & s & " as timestamp)"
            Case Else
                Return s
        End Select
    End Function

    Private Function ExecStatement(ByVal Table As String, ByVal SqlStatement As String, ByVal AcceptErrNo As Integer, ByRef NoRecord As Boolean, ByVal DoCommit As Boolean, ByRef DebugMsg As String) As Boolean
        NoRecord = False
        If Not IsOpen(DebugMsg) Then Return False
        Try
            Using cmd As OdbcCommand = NewCommand(SqlStatement)
                NoRecord = (cmd.ExecuteNonQuery() = 0)
            End Using
        Catch ex As Exception
            If AcceptErrNo = -193 AndAlso IsDuplicateKey(ex) Then
                NoRecord = True
            Else
                ReportError(Table, SqlStatement, ex, DebugMsg)
                Return False
            End If
        End Try
        If DoCommit Then Return ODBC_Commit(DebugMsg)
        Return True
    End Function

    ''' <summary>
    ''' First column of the first row, Nothing when there is no row or on an error (DbError set).
    ''' </summary>
    Private Function GetScalar(ByVal Table As String, ByVal Field As String, ByVal Where As String, ByRef DbError As Boolean, ByRef DebugMsg As String) As Object
        Dim sql As String
        DbError = False
        If Not IsOpen(DebugMsg) Then
            DbError = True
            Return Nothing
        End If
        sql = BuildSelect(Table, Field, Where, "", 1)
        Try
            Using cmd As OdbcCommand = NewCommand(sql)
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            ReportError(Table, sql, ex, DebugMsg)
            DbError = True
            Return Nothing
        End Try
    End Function

    Private Function BuildSelect(ByVal Table As String, ByVal Fields As String, ByVal Where As String, ByVal Order As String, ByVal TopRows As Integer) As String
        Dim s As String = "select "
        If TopRows > 0 AndAlso Dialect = DIALECT_MSSQL Then s = s & "top " & TopRows & " "
        If TopRows > 0 AndAlso Dialect = DIALECT_FBSQL Then s = s & "first " & TopRows & " "
        s = s & Fields & " from " & Table
        If Where <> "" Then s = s & " " & Where
        If Order <> "" Then s = s & " " & Order
        If TopRows > 0 AndAlso Dialect = DIALECT_DEFAULT Then s = s & " limit " & TopRows
        Return s
    End Function

    ''' <summary>
    ''' A command in the open transaction, with now(*) in the dialect's form.
    ''' </summary>
    Private Function NewCommand(ByVal Sql As String) As OdbcCommand
        Dim NowExpr As String
        Select Case Dialect
            Case DIALECT_MSSQL
                NowExpr = "getdate()"
            Case DIALECT_FBSQL
                NowExpr = "current_timestamp"
            Case Else
                NowExpr = "now()"
        End Select
        Return New OdbcCommand(Replace(Sql, "now(*)", NowExpr, 1, -1, CompareMethod.Text), OdbcCon, OdbcTrans)
    End Function

    Private Function FieldText(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Unique violation: 23505 (PostgreSQL), 23W01 (SQL Anywhere), 23000 (MSSQL, Firebird).
    ''' </summary>
    Private Function IsDuplicateKey(ByVal ex As Exception) As Boolean
        Dim oex As OdbcException = TryCast(ex, OdbcException)
        If oex Is Nothing OrElse oex.Errors.Count = 0 Then Return False
        Select Case oex.Errors(0).SQLState
            Case "23505", "23W01", "23000"
                Return True
        End Select
        Return False
    End Function

    Private Function IsOpen(ByRef DebugMsg As String) As Boolean
        If OdbcCon IsNot Nothing Then Return True
        DebugMsg = AddByCrLfTS(DebugMsg, "Error: database connection is not open.")
        Return False
    End Function

    Private Sub ReportError(ByVal Table As String, ByVal Sql As String, ByVal ex As Exception, ByRef DebugMsg As String)
        DebugMsg = AddByCrLfTS(DebugMsg, "Database error (" & Table & "): " & ex.Message)
        DebugMsg = AddByCrLfTS(DebugMsg, "SQL: " & Sql)
    End Sub
End Class
