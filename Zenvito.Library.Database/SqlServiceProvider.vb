' Carries out the IDatabaseProvider contract by sending requests over a socket Device to a remote
' SQL service. The constructor parses the connection string into a
' SqlServiceConnectionStringBuilder and derives socket parameters from its address and port.
' Connect then builds the Device from those parameters. Every statement and transaction call
' creates a fresh SqlServiceCommand and hands it the shared Device plus the builder, so Connect
' has to run before any of them. Failures are written to ApplicationLog rather than thrown;
' methods that return a code use 0 for success.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications

Class SqlServiceProvider

    Implements IDatabaseProvider

    Private _errorInfo As Zenvito.Library.Common.ErrorInfo
    ''' <summary>
    ''' Created by Connect and shared by every command and reader this provider hands out; it stays
    ''' set after Disconnect and after a failed Connect.
    ''' </summary>
    Private _connection As Zenvito.Library.Communications.Device
    Private _asyncModeSupported As Boolean = False
    Private _executionTime As Integer = 0
    ''' <summary>
    ''' Both this and the builder below are filled only by the constructor, and both stay Nothing
    ''' when the constructor receives a Nothing connection string.
    ''' </summary>
    Private _connectionInfo As Zenvito.Library.Communications.SocketDeviceParameters
    Private _connectionStringBuilder As SqlServiceConnectionStringBuilder

    Private _cancelQuery As Boolean = False


    ''' <summary>
    ''' A Nothing connection string is logged but the object is still created, with the builder and
    ''' socket parameters left unset, so Connect then builds its Device from Nothing parameters.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)

        If Not (connectionString Is Nothing) Then

            _connectionStringBuilder = New SqlServiceConnectionStringBuilder()
            _connectionStringBuilder.DeconstructConnectionString(connectionString)

            ' Address and port come from what DeconstructConnectionString parsed; the builder
            ' itself is also kept because every SqlServiceCommand call receives it alongside the
            ' Device.
            Dim socketParams As New SocketDeviceParameters()
            socketParams.RemoteIpAddress = _connectionStringBuilder.IpAddress
            socketParams.RemotePortNumber = _connectionStringBuilder.PortNumber
            socketParams.BlockedSocket = False
            _connectionInfo = socketParams
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Null value(s) passed", 0, _errorInfo, -1)
        End If

    End Sub

    ''' <summary>
    ''' Returns a new ErrorInfo when none is held, otherwise the result of _errorInfo.GetCopy
    ''' instead of the field itself.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As Zenvito.Library.Common.ErrorInfo Implements IDatabaseProvider.ErrorInformation
        Get
            If (_errorInfo Is Nothing) Then
                ErrorInformation = New ErrorInfo()
            Else
                ErrorInformation = _errorInfo.GetCopy()
            End If
        End Get
    End Property

    Public ReadOnly Property ExecutionTime() As Integer Implements IDatabaseProvider.ExecutionTime
        Get
            Return _executionTime
        End Get
    End Property

    Public Function Connect() As Integer Implements IDatabaseProvider.Connect

        ' Starts at 1 and becomes 0 only when Device.Connect returns 0, so callers test for 0 to
        ' mean connected.
        Dim connectResult As Integer = 1

        ' Each call replaces _connection with a new Device, and the assignment happens before
        ' connecting, so a failed attempt still leaves _connection non-Nothing and passes the
        ' Nothing checks in the transaction methods.
        _connection = New Device(_connectionInfo, Nothing)

        If (_connection.Connect() <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Failed connecting to sql service", 0, _errorInfo, -1)
        Else
            connectResult = 0
        End If

        Return connectResult
    End Function

    ''' <summary>
    ''' Does nothing if Connect never ran or the Device reports it is not connected; a failed
    ''' disconnect is only logged, and _connection is kept, so GetDatabaseReader still returns a
    ''' reader afterwards.
    ''' </summary>
    Public Sub Disconnect() Implements IDatabaseProvider.Disconnect

        If (_connection IsNot Nothing) Then
            If (_connection.Connected()) Then
                If (_connection.Disconnect() <> 0) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Disconnection from sql service failed", 0, _errorInfo, -1)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The Nothing check only catches Connect never having been called; the outcome of the service
    ''' call is not returned, so callers learn of a failure only from the log.
    ''' </summary>
    Public Sub BeginTransaction() Implements IDatabaseProvider.BeginTransaction

        If (_connection Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "_connection object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If

        Dim ssCommand As New SqlServiceCommand()
        If (ssCommand.BeginTransaction(_connection, _connectionStringBuilder) <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Sql Service Begin transaction failed", 0, _errorInfo, -1)
            'no rollback initiated, the sql service will recover
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as BeginTransaction, sending the rollback through a new SqlServiceCommand on
    ''' the shared Device and builder.
    ''' </summary>
    Public Sub RollbackTransaction() Implements IDatabaseProvider.RollbackTransaction

        If (_connection Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "_connection object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If

        Dim ssCommand As New SqlServiceCommand()
        If (ssCommand.RollbackTransaction(_connection, _connectionStringBuilder) <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Sql Service Rollback transaction failed", 0, _errorInfo, -1)
            'no rollback initiated, the sql service will recover
        End If
    End Sub

    ''' <summary>
    ''' Same pattern again for commit; nothing is returned, so a failed commit is visible only in
    ''' the log.
    ''' </summary>
    Public Sub CommitTransaction() Implements IDatabaseProvider.CommitTransaction

        If (_connection Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "_connection object is nothing", 0, _errorInfo, -1)
            Exit Sub
        End If

        Dim ssCommand As New SqlServiceCommand()
        If (ssCommand.CommitTransaction(_connection, _connectionStringBuilder) <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Sql Service Commit transaction failed", 0, _errorInfo, -1)
            'no rollback initiated, the sql service will recover
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when sql is Nothing or the command reports -1, otherwise the command's result
    ''' unchanged; _connection is passed without a Nothing check, so Connect should have run first.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean) As Integer Implements IDatabaseProvider.ExecuteNonQuery

        Dim rowsAffected As Integer = -1

        If (sql Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Null value(s) passed", 0, _errorInfo, -1)
        Else

            Dim ssCommand As New SqlServiceCommand()
            rowsAffected = ssCommand.ExecuteNonQuery(_connection, _connectionStringBuilder, sql, asyncExecute)
            If (rowsAffected = -1) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "ExecuteNonQuery failed", 0, _errorInfo, -1)
            End If

        End If

        Return rowsAffected

    End Function
    ''' <summary>
    ''' queryParameters must be supplied here, because both the logged text and the executed text
    ''' are produced by it.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseProvider.ExecuteNonQuery

        Dim rowsAffected As Integer = -1

        If (sql Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Null value(s) passed", 0, _errorInfo, -1)
        Else

            Dim ssCommand As New SqlServiceCommand()

            ' The log gets the text with sensitive values masked; the command executes the real values.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, queryParameters.GetSqlForLogging(sql), 0, Nothing, -1) 'log sql passed to execute nonquery 
            ' The log line is built before sql is overwritten, so logging works from the caller's
            ' text while execution gets the substituted one; swapping the two steps would hand
            ' already substituted text to GetSqlForLogging.
            sql = queryParameters.GetSqlForExecution(sql)

            rowsAffected = ssCommand.ExecuteNonQuery(_connection, _connectionStringBuilder, sql, asyncExecute)
            If (rowsAffected = -1) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "ExecuteNonQuery failed", 0, _errorInfo, -1)
            End If

        End If

        Return rowsAffected

    End Function

    ''' <summary>
    ''' Returns 0 on success and -1 when sql is Nothing or the command returns non-zero;
    ''' retrievedValue and fieldDefinition pass straight through by reference, so within this class
    ''' any value they get comes from SqlServiceCommand.ExecuteScaler.
    ''' </summary>
    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition) As Integer Implements IDatabaseProvider.ExecuteScaler

        Dim executeResult As Integer = -1

        If (sql Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Null value(s) passed", 0, _errorInfo, -1)
        Else

            Dim ssCommand As New SqlServiceCommand()
            If (ssCommand.ExecuteScaler(_connection, _connectionStringBuilder, sql, retrievedValue, fieldDefinition) <> 0) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "ExecuteScaler failed", 0, _errorInfo, -1)
            Else
                executeResult = 0
            End If

        End If

        Return executeResult

    End Function

    Public Function ExecuteScaler(ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseProvider.ExecuteScaler

        Dim executeResult As Integer = -1

        If (sql Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "Null value(s) passed", 0, _errorInfo, -1)
        Else

            Dim ssCommand As New SqlServiceCommand()

            ' The log gets the text with sensitive values masked; the command executes the real values.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, queryParameters.GetSqlForLogging(sql), 0, Nothing, -1) 'log sql passed to execute scaler 
            ' Same log-then-substitute order as the parameterised ExecuteNonQuery, applied before
            ' the single-value command runs.
            sql = queryParameters.GetSqlForExecution(sql)

            If (ssCommand.ExecuteScaler(_connection, _connectionStringBuilder, sql, retrievedValue, fieldDefinition) <> 0) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationErrors, "ExecuteScaler failed", 0, _errorInfo, -1)
            Else
                executeResult = 0
            End If

        End If

        Return executeResult

    End Function

    ''' <summary>
    ''' Returns Nothing until Connect has run; otherwise each call builds a new
    ''' SqlServiceDatabaseReader over the same Device and builder, so all readers share the
    ''' provider's connection.
    ''' </summary>
    Public Function GetDatabaseReader() As IDatabaseReader Implements IDatabaseProvider.GetDatabaseReader
        If (_connection IsNot Nothing) Then
            Return New SqlServiceDatabaseReader(_connection, _connectionStringBuilder)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns _asyncModeSupported, which starts False and is not reassigned in this class.
    ''' </summary>
    Public Function IsAsyncModeSupported() As Boolean Implements IDatabaseProvider.IsAsyncModeSupported
        Return _asyncModeSupported
    End Function

    Public Sub CancelQuery() Implements IDatabaseProvider.CancelQuery
        _cancelQuery = True
    End Sub

End Class
