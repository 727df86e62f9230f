Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' Wraps one SqlConnection. Commands made while _transactional is True are enlisted in
''' _transaction, so at most one transaction is pending per provider.
''' </summary>
Friend Class SqlServerProvider
    Implements IDatabaseProvider

#Region "Private Variables"

    Private _errorInfo As Common.ErrorInfo
    Private _asyncModeSupported As Boolean = True

    Private _connectionString As String = ""
    Private _connection As SqlConnection
    Private _transaction As SqlTransaction
    Private _transactional As Boolean
    Private _cancelQuery As Boolean = False
    ''' <summary>
    ''' Milliseconds taken by the last execute. Each call resets it to 0 first, so it stays 0
    ''' after a validation failure, an exception or a cancel.
    ''' </summary>
    Private _executionTime As Integer = 0
    ''' <summary>
    ''' In seconds and copied to every SqlCommand. 0 means a command waits indefinitely.
    ''' </summary>
    Private _commandTimeout As Integer = 0

#End Region

#Region "New"

    ''' <summary>
    ''' Initializes an SqlServerProvider object.
    ''' </summary>
    ''' <param name="connectionString">String that contains SQL Server connection information.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal connectionString As String, ByVal commandTimeout As Integer)

        ' On Nothing the connection string stays "", so Connect later fails when it opens and
        ' returns 1.
        If connectionString Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _connectionString = connectionString

        _commandTimeout = commandTimeout

    End Sub

#End Region

#Region "Private Methods"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Performs the connection to the database.
    ''' </summary>
    ''' <returns>0 if successful, otherwise 1.</returns>
    ''' <remarks></remarks>
    Public Function Connect() As Integer Implements IDatabaseProvider.Connect

        ' Stays 1 unless Open succeeds. Exception types other than the three caught below
        ' reach the caller.
        Dim returnValue As Integer = 1

        Try

            _connection = New SqlConnection(_connectionString)
            _connection.Open()

            returnValue = 0

        Catch ex As ArgumentException

            Common.ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        Catch ex As InvalidOperationException

            Common.ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        Catch ex As SqlException

            Common.ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Disconnects the database.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Disconnect() Implements IDatabaseProvider.Disconnect

        ' Does nothing when Connect never ran or the connection is already closed.
        If _connection Is Nothing = False Then
            If _connection.State <> ConnectionState.Closed Then
                _connection.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Begins a transaction and makes all further 
    ''' execution related functions under this object transactional
    ''' until a COMMIT or ROLLBACK is issued.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BeginTransaction() Implements IDatabaseProvider.BeginTransaction

        ' Without a connection this only logs, so later commands run outside any transaction.
        If _connection Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "_connection object is nothing", 0, _errorInfo, -1)

            Exit Sub
        End If

        ' After Commit or Rollback, _transaction still refers to the finished transaction, so
        ' _transactional alone marks whether commands are enlisted.
        _transaction = _connection.BeginTransaction()
        _transactional = True

    End Sub

    ''' <summary>
    ''' Rolls back a transaction from a pending state and
    ''' causes all further execution related functions to become non-transactional.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RollbackTransaction() Implements IDatabaseProvider.RollbackTransaction

        If _connection Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "_connection object is nothing", 0, _errorInfo, -1)

            Exit Sub
        End If

        ' Exceptions from Rollback are not caught here, and when one is thrown _transactional
        ' stays True.
        _transaction.Rollback()
        _transactional = False

    End Sub

    ''' <summary>
    ''' Commits a transaction from a pending state and
    ''' causes all further execution related functions to become non-transactional.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CommitTransaction() Implements IDatabaseProvider.CommitTransaction

        If _connection Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "_connection object is nothing", 0, _errorInfo, -1)

            Exit Sub
        End If

        ' Exceptions from Commit are not caught here, and when one is thrown _transactional
        ' stays True.
        _transaction.Commit()
        _transactional = False

    End Sub

    ''' <summary>
    ''' Performs an SQL statement against the database connection.
    ''' </summary>
    ''' <param name="sql">Value that specifies the SQL statement.</param>
    ''' <param name="asyncExecute">Set to 'True' to execute the SQL statement asynchronously</param>
    ''' <returns>-2 if the query was cancelled, -1 if failed, 0 if successful otherwise returns the number of records affected.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean) As Integer Implements IDatabaseProvider.ExecuteNonQuery

        ' Result codes: -1 when validation fails or an exception is caught, -2 when cancelled,
        ' otherwise the rows affected.
        Dim returnValue As Integer = -1

        Try

            _executionTime = 0

            If sql Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)

                Exit Try
            End If

            If _connection Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "_connection object is nothing", 0, _errorInfo, -1)

                Exit Try
            End If

            If _connection.State <> ConnectionState.Open Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Database connection is closed", 0, _errorInfo, -1)

                Exit Try
            End If

            Dim cmd As New SqlCommand(sql, _connection)

            ' The command must carry the pending transaction. SqlClient rejects a command on a
            ' connection with an open local transaction unless its Transaction is set.
            If _transactional = True Then
                cmd.Transaction = _transaction
            End If

            cmd.CommandTimeout = _commandTimeout

            Dim returnedAsyncResult As IAsyncResult

            If asyncExecute = False Then

                Dim startQueryTime As DateTime
                startQueryTime = Date.Now()
                returnValue = cmd.ExecuteNonQuery

                ' SqlCommand returns -1 when no row count applies, for example with DDL or SET
                ' NOCOUNT ON. Mapping it to 0 keeps -1 free to mean failure.
                If returnValue = -1 Then
                    returnValue = 0
                End If

                Dim elapsedQueryTime As TimeSpan
                elapsedQueryTime = Date.Now() - startQueryTime
                ' Wall-clock time rounded to whole milliseconds, e.g. 1.2504 s elapsed gives
                ' 1250.
                _executionTime = CInt(elapsedQueryTime.TotalMilliseconds)

            Else

                Dim startQueryTime As DateTime
                startQueryTime = Date.Now()
                _cancelQuery = False
                returnedAsyncResult = cmd.BeginExecuteNonQuery()

                ' Polls every 100 ms and pumps the Windows Forms message queue. This keeps the
                ' UI responsive and lets a click that calls CancelQuery run on this same
                ' thread. Other UI events can also run here and call back into this provider
                ' while the query is still pending.
                Do While returnedAsyncResult.IsCompleted = False And _cancelQuery = False
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                Loop

                If _cancelQuery = True Then

                    ' The command is cancelled and its pending operation is ended, so no row
                    ' count is returned and _executionTime stays 0.
                    cmd.Cancel()
                    Try
                        cmd.EndExecuteNonQuery(returnedAsyncResult)
                    Catch ex As SqlException
                    End Try
                    returnValue = -2

                Else

                    ' EndExecuteNonQuery rethrows any error raised during execution, and the
                    ' Catch below turns it into -1.
                    returnValue = cmd.EndExecuteNonQuery(returnedAsyncResult)

                    If returnValue = -1 Then
                        returnValue = 0
                    End If

                    Dim elapsedQueryTime As TimeSpan
                    elapsedQueryTime = Date.Now() - startQueryTime
                    _executionTime = CInt(elapsedQueryTime.TotalMilliseconds)

                End If

            End If

        Catch ex As Exception

            ' Every exception, including a command timeout, is logged and reported only
            ' through the -1 result.
            Common.ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Performs an SQL statement against the database connection.
    ''' </summary>
    ''' <param name="sql">Value that specifies the SQL statement.</param>
    ''' <param name="asyncExecute">Set to 'True' to execute the SQL statement asynchronously</param>
    ''' <param name="queryParameters">Value that specifies the query parameters. This value will only be used by relational DBMS.</param>
    ''' <returns>-2 if the query was cancelled, -1 if failed, 0 if successful otherwise returns the number of records affected.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseProvider.ExecuteNonQuery

        Dim returnValue As Integer = -1

        Try

            _executionTime = 0

            If sql Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)

                Exit Try
            End If

            If _connection Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "_connection object is nothing", 0, _errorInfo, -1)

                Exit Try
            End If

            If _connection.State <> ConnectionState.Open Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Database connection is closed", 0, _errorInfo, -1)

                Exit Try
            End If

            Dim cmd As New SqlCommand

            ' Parameters are added to the new, empty command before its text and connection
            ' are set. If queryParameters is Nothing this throws, and the Catch returns -1.
            queryParameters.PopulateSqlServerCommandParameters(cmd)
            cmd.CommandText = sql
            cmd.Connection = _connection

            If _transactional = True Then
                cmd.Transaction = _transaction
            End If

            cmd.CommandTimeout = _commandTimeout

            Dim returnedAsyncResult As IAsyncResult

            If asyncExecute = False Then

                Dim startQueryTime As DateTime
                startQueryTime = Date.Now()
                returnValue = cmd.ExecuteNonQuery

                If returnValue = -1 Then
                    returnValue = 0
                End If

                Dim elapsedQueryTime As TimeSpan
                elapsedQueryTime = Date.Now() - startQueryTime
                _executionTime = CInt(elapsedQueryTime.TotalMilliseconds)

            Else

                Dim startQueryTime As DateTime
                startQueryTime = Date.Now()
                _cancelQuery = False
                returnedAsyncResult = cmd.BeginExecuteNonQuery()

                Do While returnedAsyncResult.IsCompleted = False And _cancelQuery = False
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                Loop

                If _cancelQuery = True Then

                    cmd.Cancel()
                    Try
                        cmd.EndExecuteNonQuery(returnedAsyncResult)
                    Catch ex As SqlException
                    End Try
                    returnValue = -2

                Else

                    returnValue = cmd.EndExecuteNonQuery(returnedAsyncResult)

                    If returnValue = -1 Then
                        returnValue = 0
                    End If

                    Dim elapsedQueryTime As TimeSpan
                    elapsedQueryTime = Date.Now() - startQueryTime
                    _executionTime = CInt(elapsedQueryTime.TotalMilliseconds)

                End If

            End If

        Catch ex As Exception

            Common.ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Performs an SQL statement that will return a single value against the database connection.
    ''' </summary>
    ''' <param name="sql">Value that specifies the SQL statement.</param>
    ''' <param name="retrievedValue">String that contains the value retrieved by the scaler execution.</param>
    ''' <returns>1 if failed, 0 if successful.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition) As Integer Implements IDatabaseProvider.ExecuteScaler

        ' 1 on any failure, 0 on success. There is no async or cancel path for scalar queries.
        Dim returnValue As Integer = 1

        Try

            _executionTime = 0

            If sql Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)

                Exit Try
            End If

            If _connection Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "_connection object is nothing", 0, _errorInfo, -1)

                Exit Try
            End If

            If _connection.State <> ConnectionState.Open Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Database connection is closed", 0, _errorInfo, -1)

                Exit Try
            End If

            Dim cmd As New SqlCommand(sql, _connection)

            If _transactional = True Then
                cmd.Transaction = _transaction
            End If

            cmd.CommandTimeout = _commandTimeout

            Dim startQueryTime As DateTime
            startQueryTime = Date.Now()
            ' Convert.ToString turns both "no rows" (Nothing) and a NULL value (DBNull) into
            ' "", so neither can be told apart from an empty string.
            retrievedValue = Convert.ToString(cmd.ExecuteScalar)

            Dim elapsedQueryTime As TimeSpan
            elapsedQueryTime = Date.Now() - startQueryTime
            _executionTime = CInt(elapsedQueryTime.TotalMilliseconds)

            returnValue = 0

        Catch ex As Exception

            Common.ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Performs an SQL statement that will return a single value against the database connection.
    ''' </summary>
    ''' <param name="sql">Value that specifies the SQL statement.</param>
    ''' <param name="retrievedValue">String that contains the value retrieved by the scaler execution.</param>
    ''' <param name="queryParameters">Value that specifies the query parameters. This value will only be used by relational DBMS.</param>
    ''' <returns>1 if failed, 0 if successful.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseProvider.ExecuteScaler

        Dim returnValue As Integer = 1

        Try

            _executionTime = 0

            If sql Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)

                Exit Try
            End If

            If _connection Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "_connection object is nothing", 0, _errorInfo, -1)

                Exit Try
            End If

            If _connection.State <> ConnectionState.Open Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Database connection is closed", 0, _errorInfo, -1)

                Exit Try
            End If

            Dim cmd As New SqlCommand

            ' If queryParameters is Nothing this throws, and the Catch returns 1.
            queryParameters.PopulateSqlServerCommandParameters(cmd)
            cmd.CommandText = sql
            cmd.Connection = _connection

            If _transactional = True Then
                cmd.Transaction = _transaction
            End If

            cmd.CommandTimeout = _commandTimeout

            Dim startQueryTime As DateTime
            startQueryTime = Date.Now()
            ' Convert.ToString turns both "no rows" (Nothing) and a NULL value (DBNull) into
            ' "", so neither can be told apart from an empty string.
            retrievedValue = Convert.ToString(cmd.ExecuteScalar)

            Dim elapsedQueryTime As TimeSpan
            elapsedQueryTime = Date.Now() - startQueryTime
            _executionTime = CInt(elapsedQueryTime.TotalMilliseconds)

            returnValue = 0

        Catch ex As Exception

            Common.ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Produces an IDatabaseReader object that will assist in the processing
    ''' of results from this DatabaseConnection object.
    ''' </summary>
    ''' <returns>IDatabaseReader object.</returns>
    ''' <remarks></remarks>
    Public Function GetDatabaseReader() As IDatabaseReader Implements IDatabaseProvider.GetDatabaseReader

        Dim returnObject As IDatabaseReader

        ' Returns Nothing when Connect has never been called. The reader is given the current
        ' connection, transaction flag, transaction and timeout.
        If _connection Is Nothing = False Then
            returnObject = New SqlServerDatabaseReader(_connection, _transactional, _transaction, _commandTimeout)
        Else
            returnObject = Nothing
        End If

        Return returnObject

    End Function

    ''' <summary>
    ''' Gets the async mode supported Boolean value.
    ''' </summary>
    ''' <returns>'True' if async mode is supported.</returns>
    ''' <remarks></remarks>
    Public Function IsAsyncModeSupported() As Boolean Implements IDatabaseProvider.IsAsyncModeSupported

        Return _asyncModeSupported

    End Function

    ''' <summary>
    ''' Cancels the current query.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CancelQuery() Implements IDatabaseProvider.CancelQuery

        ' Checked only by the polling loop of an async ExecuteNonQuery. Synchronous calls and
        ' ExecuteScaler ignore it.
        _cancelQuery = True

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets an ErrorInfo object that contains the error information 
    ''' that was generated from the most recent executing method or
    ''' property of this IDatabaseProvider instance.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ErrorInformation() As Common.ErrorInfo Implements IDatabaseProvider.ErrorInformation
        Get

            ' Never returns Nothing. An empty ErrorInfo stands in when none is held.
            If _errorInfo Is Nothing Then
                Return New Common.ErrorInfo
            Else
                Return (_errorInfo.GetCopy)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Gets the number of milliseconds it took to execute
    ''' the most recent ExecuteNonQuery or ExecuteScaler call.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ExecutionTime() As Integer Implements IDatabaseProvider.ExecutionTime
        Get

            Return _executionTime

        End Get
    End Property

#End Region

End Class
