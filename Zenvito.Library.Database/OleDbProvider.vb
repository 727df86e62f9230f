' Executes SQL over one OLE DB connection, with an optional local transaction, for callers of
' IDatabaseProvider. The expected order is construct, Connect, optionally BeginTransaction, any
' number of ExecuteNonQuery or ExecuteScaler calls, then CommitTransaction or RollbackTransaction,
' and finally Disconnect. Each execute creates and disposes its own OleDbCommand on the shared
' connection, enlists it in the open transaction while _transactional is set, and times the call.
' GetDatabaseReader passes the connection and transaction state to an OleDbDatabaseReader, which
' stores them when it is created. Connect and the execute methods log exceptions to ApplicationLog
' and return status codes instead of throwing.
Imports System.Data.OleDb
Imports Zenvito.Library.Common

Friend Class OleDbProvider
    Implements IDatabaseProvider

    Dim _errorInfo As ErrorInfo
    Dim _asyncModeSupported As Boolean = False
    Dim _connectionString As String = ""
    Dim _connection As OleDbConnection
    Dim _transaction As OleDbTransaction
    ''' <summary>
    ''' Set by BeginTransaction and cleared by CommitTransaction or RollbackTransaction. The execute
    ''' methods and GetDatabaseReader read it to decide whether to attach _transaction.
    ''' </summary>
    Dim _transactional As Boolean
    Dim _cancelQuery As Boolean = False
    ''' <summary>
    ''' Whole milliseconds of the last execute that finished. The Double delta is rounded on
    ''' assignment, so 250.5 ms becomes 250 and 250.6 ms becomes 251.
    ''' </summary>
    Dim _executionTime As Integer = 0
    ''' <summary>
    ''' Applied to every command; 0 lets commands run without a time limit.
    ''' </summary>
    Dim _commandTImeout As Integer = 0

    Public Sub New(ByVal connectionString As String, ByVal commandTimeout As Integer)

        ' A Nothing string is only logged; the object still exists with the connection string and
        ' timeout at their initial values.
        If connectionString Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If
        _connectionString = connectionString
        _commandTImeout = commandTimeout

    End Sub

    ''' <summary>
    ''' Returns 0 when the new connection opened and 1 when any exception was caught and logged.
    ''' </summary>
    Public Function Connect() As Integer Implements IDatabaseProvider.Connect
        Connect = 1

        Try
            ' Each call builds a fresh OleDbConnection and replaces the reference held before.
            _connection = New OleDbConnection(_connectionString)
            _connection.Open()
            Connect = 0
        Catch ex As ArgumentException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Catch ex As InvalidOperationException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Catch ex As OleDbException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try

    End Function


    ''' <summary>
    ''' Close runs only for an existing connection that is not already closed. The closed object
    ''' stays in _connection, so GetDatabaseReader still returns a reader after Disconnect.
    ''' </summary>
    Public Sub Disconnect() Implements IDatabaseProvider.Disconnect
        If _connection Is Nothing Then
            Exit Sub
        Else
            If _connection.State = ConnectionState.Closed Then Exit Sub
        End If

        _connection.Close()
    End Sub

    ''' <summary>
    ''' The transaction object is stored so later commands and readers can be bound to it. An
    ''' exception from BeginTransaction, for example on a connection that is not open, reaches the
    ''' caller.
    ''' </summary>
    Public Sub BeginTransaction() Implements IDatabaseProvider.BeginTransaction
        If _connection Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If

        _transaction = _connection.BeginTransaction
        _transactional = True
    End Sub

    ''' <summary>
    ''' Clearing the flag after the rollback makes later commands and readers run outside any
    ''' transaction. If Rollback throws, the flag stays True.
    ''' </summary>
    Public Sub RollbackTransaction() Implements IDatabaseProvider.RollbackTransaction
        If _connection Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If

        _transaction.Rollback()
        _transactional = False
    End Sub

    ''' <summary>
    ''' After Commit the ended transaction object remains in _transaction but is no longer attached
    ''' to new commands, because the flag is cleared.
    ''' </summary>
    Public Sub CommitTransaction() Implements IDatabaseProvider.CommitTransaction
        If _connection Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If

        _transaction.Commit()
        _transactional = False
    End Sub

    ''' <summary>
    ''' Returns the affected-row count, 0 when OLE DB reports no count, or -1 when sql is Nothing,
    ''' the connection is missing or not open, or execution throws.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean) As Integer Implements IDatabaseProvider.ExecuteNonQuery
        Dim dBCommandObj As OleDbCommand = Nothing
        ExecuteNonQuery = -1
        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                dBCommandObj = New OleDbCommand(sql, _connection)
                If _transactional Then dBCommandObj.Transaction = _transaction
                dBCommandObj.CommandTimeout = _commandTImeout
                Dim startTime As Date = Date.Now
                ' OLE DB gives -1 for statements without a row count. The mapping below turns that
                ' into 0, so -1 from this method only signals failure.
                ExecuteNonQuery = dBCommandObj.ExecuteNonQuery
                ' This test is for Postgres (but cannot be only for postgres because we do not use this same 
                ' provider for both MS SQL Server and PostgreSQL, now)
                If ExecuteNonQuery = -1 Then ExecuteNonQuery = 0
                Dim delta As TimeSpan = Date.Now - startTime
                ' Only the ExecuteNonQuery call itself is measured; a failed execution leaves the
                ' previous time in place.
                _executionTime = delta.TotalMilliseconds

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Finally
            ' Finally disposes the command on every path; the shared connection and transaction
            ' remain open.
            If dBCommandObj IsNot Nothing Then dBCommandObj.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Parameterized overload. Unlike the ODBC provider, the SQL text is not rewritten, so it must
    ''' already hold the positional placeholders that OLE DB binds, in order, to the parameters
    ''' added here.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseProvider.ExecuteNonQuery
        Dim oleDBCommand As OleDbCommand = Nothing
        ExecuteNonQuery = -1
        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                oleDBCommand = New OleDbCommand

                ' A Nothing queryParameters throws here, inside the Try, so the call is logged and
                ' returns -1.
                queryParameters.PopulateOleDbCommandParameters(oleDBCommand)

                oleDBCommand.CommandText = sql
                oleDBCommand.Connection = _connection
                If _transactional Then oleDBCommand.Transaction = _transaction
                oleDBCommand.CommandTimeout = _commandTImeout
                Dim startTime As Date = Date.Now
                ExecuteNonQuery = oleDBCommand.ExecuteNonQuery
                ' This test is for Postgres (but cannot be only for postgres because we do not use this same 
                ' provider for both MS SQL Server and PostgreSQL, now)
                If ExecuteNonQuery = -1 Then ExecuteNonQuery = 0
                Dim delta As TimeSpan = Date.Now - startTime
                _executionTime = delta.TotalMilliseconds

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Finally
            If oleDBCommand IsNot Nothing Then oleDBCommand.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns 0 with retrievedValue set, or 1 with retrievedValue left as the caller passed it.
    ''' </summary>
    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition) As Integer Implements IDatabaseProvider.ExecuteScaler
        Dim dBCommandObj As OleDbCommand = Nothing
        ExecuteScaler = 1
        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                dBCommandObj = New OleDbCommand(sql, _connection)
                If _transactional Then dBCommandObj.Transaction = _transaction
                dBCommandObj.CommandTimeout = _commandTImeout
                Dim startTime As Date = Date.Now
                ' Convert.ToString maps both an empty result and a NULL first column to an empty
                ' string.
                retrievedValue = Convert.ToString(dBCommandObj.ExecuteScalar)
                Dim delta As TimeSpan = Date.Now - startTime
                _executionTime = delta.TotalMilliseconds
                ExecuteScaler = 0
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Finally
            If dBCommandObj IsNot Nothing Then dBCommandObj.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Parameterized scalar query. Parameters are bound as in the parameterized ExecuteNonQuery,
    ''' and a Nothing queryParameters is logged and gives 1.
    ''' </summary>
    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseProvider.ExecuteScaler
        Dim oleDBCommand As OleDbCommand = Nothing
        ExecuteScaler = 1
        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                oleDBCommand = New OleDbCommand

                queryParameters.PopulateOleDbCommandParameters(oleDBCommand)

                oleDBCommand.CommandText = sql
                oleDBCommand.Connection = _connection
                If _transactional Then oleDBCommand.Transaction = _transaction
                oleDBCommand.CommandTimeout = _commandTImeout
                Dim startTime As Date = Date.Now
                retrievedValue = Convert.ToString(oleDBCommand.ExecuteScalar)
                Dim delta As TimeSpan = Date.Now - startTime
                _executionTime = delta.TotalMilliseconds
                ExecuteScaler = 0
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Finally
            If oleDBCommand IsNot Nothing Then oleDBCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Always False: _asyncModeSupported keeps its initial value throughout this class.
    ''' </summary>
    Public Function IsAsyncModeSupported() As Boolean Implements IDatabaseProvider.IsAsyncModeSupported
        IsAsyncModeSupported = _asyncModeSupported
    End Function

    Public Sub CancelQuery() Implements IDatabaseProvider.CancelQuery
        _cancelQuery = True
    End Sub

    ''' <summary>
    ''' Returns Nothing until Connect has run. The reader copies the transaction flag and object as
    ''' they are now, so start a transaction before asking for a reader that should run inside it.
    ''' </summary>
    Public Function GetDatabaseReader() As IDatabaseReader Implements IDatabaseProvider.GetDatabaseReader

        If _connection Is Nothing Then
            Return Nothing
        End If

        Return New OleDbDatabaseReader(_connection, _transactional, _transaction, _commandTImeout)

    End Function

    ''' <summary>
    ''' Returns a new ErrorInfo when none is held, otherwise the result of GetCopy.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IDatabaseProvider.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo()
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    ''' <summary>
    ''' Latest time stored by this provider's execute methods; readers it creates keep their own
    ''' ExecutionTime.
    ''' </summary>
    Public ReadOnly Property ExecutionTime As Integer Implements IDatabaseProvider.ExecutionTime
        Get
            Return _executionTime
        End Get
    End Property
End Class
