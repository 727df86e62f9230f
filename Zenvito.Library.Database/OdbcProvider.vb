' Runs SQL statements over one ODBC connection, with an optional local transaction, for callers of
' IDatabaseProvider. A caller constructs it with a connection string and timeout, calls Connect,
' may call BeginTransaction, runs ExecuteNonQuery or ExecuteScaler any number of times, then calls
' CommitTransaction or RollbackTransaction and finally Disconnect. Each execute method builds its
' own OdbcCommand on the shared connection and attaches the current transaction while one is open.
' It then times the call and disposes the command. The execute methods log exceptions to
' ApplicationLog and report failure through their return values instead of throwing.
' GetDatabaseReader hands the same connection, transaction state and timeout to an
' OdbcDatabaseReader for row-by-row queries.
Imports System.Data.Odbc
Imports Zenvito.Library.Common

Friend Class OdbcProvider
    Implements IDatabaseProvider


    Dim _errorInfo As ErrorInfo
    Dim _asyncModeSupported As Boolean = False
    Dim _connectionString As String = ""
    Dim _connection As Data.Odbc.OdbcConnection
    Dim _transaction As Odbc.OdbcTransaction
    ''' <summary>
    ''' True from BeginTransaction until CommitTransaction or RollbackTransaction; every execute
    ''' method attaches _transaction only while this is set.
    ''' </summary>
    Dim _transactional As Boolean
    Dim _cancelQuery As Boolean = False
    ''' <summary>
    ''' Milliseconds taken by the last execute call that completed. A call that throws leaves the
    ''' earlier value in place.
    ''' </summary>
    Dim _executionTime As Integer = 0
    ''' <summary>
    ''' Copied onto every command; 0, the initial value, lets ODBC commands wait without a time
    ''' limit.
    ''' </summary>
    Dim _commandTimeout As Integer = 0

    Public Sub New(ByVal connectionString As String, ByVal commandTimeout As Integer)

        ' On a Nothing string the constructor only logs, so the object is still created with
        ' _connectionString and _commandTimeout at their initial values.
        If connectionString Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If
        _connectionString = connectionString
        _commandTimeout = commandTimeout

    End Sub


    ''' <summary>
    ''' Returns 0 once the connection is open and 1 otherwise. Each call replaces _connection with a
    ''' new OdbcConnection. Only the three exception types caught below are logged; any other type
    ''' leaves the method.
    ''' </summary>
    Public Function Connect() As Integer Implements IDatabaseProvider.Connect
        Connect = 1

        Try
            _connection = New Odbc.OdbcConnection(_connectionString)
            _connection.Open()
            ' Reached only after Open succeeds, so every caught exception keeps the result of 1
            ' set above.
            Connect = 0
        Catch ex As ArgumentException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Catch ex As InvalidOperationException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Catch ex As Odbc.OdbcException
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try

    End Function


    Public Sub Disconnect() Implements IDatabaseProvider.Disconnect
        If _connection Is Nothing Then
            Exit Sub
        Else
            ' Close runs only for an existing connection that is not already closed, so repeated
            ' calls do nothing; the closed object stays in _connection.
            If _connection.State = ConnectionState.Closed Then Exit Sub
        End If

        _connection.Close()
    End Sub

    ''' <summary>
    ''' The transaction is stored so that each later command, and any reader created afterwards, can
    ''' be bound to it. An exception from BeginTransaction, for example on a connection that is not
    ''' open, is not caught here.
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
    ''' Clearing the flag after the rollback makes later commands run outside any transaction.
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
    ''' If Commit throws, the flag is not cleared and _transactional stays True.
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
    ''' Returns the affected-row count, 0 when the driver reports no count, or -1 when sql is
    ''' Nothing, the connection is missing or not open, or execution throws.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean) As Integer Implements IDatabaseProvider.ExecuteNonQuery
        Dim odbcCommand As OdbcCommand = Nothing
        ExecuteNonQuery = -1
        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                odbcCommand = New OdbcCommand(sql, _connection)
                odbcCommand.CommandTimeout = _commandTimeout
                If _transactional Then odbcCommand.Transaction = _transaction
                Dim startTime As Date = Date.Now
                ' The driver reports -1 for statements that have no affected-row count. The test
                ' below maps that value to 0, so a result of -1 from this method only ever means
                ' the call failed.
                ExecuteNonQuery = odbcCommand.ExecuteNonQuery
                ' This test is for Postgres (but cannot be only for postgres because we do not use this same 
                ' provider for both MS SQL Server and PostgreSQL, now)
                If ExecuteNonQuery = -1 Then ExecuteNonQuery = 0
                Dim delta As TimeSpan = Date.Now - startTime
                ' The timing covers only the ExecuteNonQuery call. The Double from
                ' TotalMilliseconds is rounded on assignment, so a 1234.6 ms delta is stored as
                ' 1235.
                _executionTime = delta.TotalMilliseconds

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Finally
            ' Finally disposes the command on every path, including after an exception; the shared
            ' connection and transaction stay open.
            If odbcCommand IsNot Nothing Then odbcCommand.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Same flow as the first overload, with values supplied by queryParameters. A Nothing
    ''' queryParameters throws inside the Try, so the call logs it and returns -1.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseProvider.ExecuteNonQuery
        Dim odbcCommand As OdbcCommand = Nothing
        ExecuteNonQuery = -1
        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                odbcCommand = New OdbcCommand

                ' Parameters are added first, and the text returned by GetOdbcParameterizedQuery,
                ' not the caller's sql, becomes CommandText. ODBC binds parameters by position, so
                ' the final text must match the order in which they were added.
                queryParameters.PopulateOdbcCommandParameters(odbcCommand)
                sql = queryParameters.GetOdbcParameterizedQuery(sql)

                odbcCommand.CommandText = sql
                odbcCommand.Connection = _connection
                If _transactional Then odbcCommand.Transaction = _transaction
                odbcCommand.CommandTimeout = _commandTimeout
                Dim startTime As Date = Date.Now
                ExecuteNonQuery = odbcCommand.ExecuteNonQuery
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
            If odbcCommand IsNot Nothing Then odbcCommand.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns 0 on success and 1 on any failure; retrievedValue is assigned only on success and
    ''' otherwise keeps what the caller passed in.
    ''' </summary>
    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition) As Integer Implements IDatabaseProvider.ExecuteScaler
        Dim odbcCommand As OdbcCommand = Nothing
        ExecuteScaler = 1
        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                odbcCommand = New OdbcCommand(sql, _connection)
                If _transactional Then odbcCommand.Transaction = _transaction
                odbcCommand.CommandTimeout = _commandTimeout
                Dim startTime As Date = Date.Now
                ' Convert.ToString turns both an empty result and a NULL first column into an
                ' empty string, so those cases look the same as an empty text value.
                retrievedValue = Convert.ToString(odbcCommand.ExecuteScalar)
                Dim delta As TimeSpan = Date.Now - startTime
                _executionTime = delta.TotalMilliseconds
                ExecuteScaler = 0

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Finally
            If odbcCommand IsNot Nothing Then odbcCommand.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Parameterized form of ExecuteScaler. The parameters and SQL rewrite are handled as in the
    ''' parameterized ExecuteNonQuery, and a Nothing queryParameters is logged and yields 1.
    ''' </summary>
    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseProvider.ExecuteScaler
        Dim odbcCommand As OdbcCommand = Nothing
        ExecuteScaler = 1
        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                odbcCommand = New OdbcCommand

                queryParameters.PopulateOdbcCommandParameters(odbcCommand)
                sql = queryParameters.GetOdbcParameterizedQuery(sql)

                odbcCommand.CommandText = sql
                odbcCommand.Connection = _connection
                If _transactional Then odbcCommand.Transaction = _transaction
                odbcCommand.CommandTimeout = _commandTimeout
                Dim startTime As Date = Date.Now
                retrievedValue = Convert.ToString(odbcCommand.ExecuteScalar)
                Dim delta As TimeSpan = Date.Now - startTime
                _executionTime = delta.TotalMilliseconds
                ExecuteScaler = 0

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        Finally
            If odbcCommand IsNot Nothing Then odbcCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Always False, since _asyncModeSupported keeps its initial value everywhere in this class.
    ''' </summary>
    Public Function IsAsyncModeSupported() As Boolean Implements IDatabaseProvider.IsAsyncModeSupported
        IsAsyncModeSupported = _asyncModeSupported
    End Function

    Public Sub CancelQuery() Implements IDatabaseProvider.CancelQuery
        _cancelQuery = True
    End Sub

    ''' <summary>
    ''' Returns Nothing until Connect has created a connection. Otherwise the reader receives the
    ''' transaction flag and transaction as they stand at this call, so begin a transaction before
    ''' requesting a reader meant to run inside it.
    ''' </summary>
    Public Function GetDatabaseReader() As IDatabaseReader Implements IDatabaseProvider.GetDatabaseReader
        If _connection Is Nothing Then
            Return Nothing
        End If

        Return New OdbcDatabaseReader(_connection, _transactional, _transaction, _commandTimeout)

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
    ''' Whole milliseconds of the most recent execute call in this provider that finished.
    ''' </summary>
    Public ReadOnly Property ExecutionTime As Integer Implements IDatabaseProvider.ExecutionTime
        Get
            Return _executionTime
        End Get
    End Property
End Class
