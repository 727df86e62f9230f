' Runs queries through an OleDbCommand on a provider's connection and exposes the resulting
' OleDbDataReader either row by row or as a DataTable. Each ExecuteReader first calls CloseReader,
' so only one result and its command are held at a time. It then builds the command, logs the SQL
' at SQL severity, and stores the reader and the elapsed time. GetRecord, GetDataTable and
' HaveRecords all work on that stored reader, and CloseReader releases it. ExecuteReader and
' GetDataTable log errors to ApplicationLog and signal them through a return code or Nothing.
Imports System.Data.OleDb
Imports Zenvito.Library.Common

''' <summary>
''' Runs queries on a connection and transaction owned by the provider that created it; nothing here
''' opens or closes them. Holds the result of the last ExecuteReader until CloseReader or the next one.
''' </summary>
Friend Class OleDbDatabaseReader
    Implements IDatabaseReader

    Dim _connection As OleDbConnection
    Dim _transaction As OleDbTransaction
    Dim _transactional As Boolean = False
    ''' <summary>
    ''' Current result. It is Nothing before the first successful ExecuteReader and after
    ''' CloseReader.
    ''' </summary>
    Dim _reader As OleDbDataReader
    ''' <summary>
    ''' Kept with _reader so CloseReader can dispose the command after closing its reader. It is set
    ''' even when execution then throws.
    ''' </summary>
    Dim _command As OleDbCommand
    Dim _errorInfo As ErrorInfo
    Dim _cancelQuery As Boolean = False
    Dim _executionTime As Integer = 0
    Dim _commandTImeout As Integer = 0

    ''' <summary>
    ''' The references are stored as given and the flag is a snapshot, so a transaction begun or
    ''' ended on the provider later is not seen by this reader. A Nothing connection only logs and
    ''' leaves every field at its default, so later calls report that there is no connection.
    ''' </summary>
    Public Sub New(ByRef connection As OleDbConnection, ByVal transactional As Boolean, ByRef transaction As OleDbTransaction, ByVal commandTImeout As Integer)

        If connection Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _connection = connection
        _transactional = transactional
        _transaction = transaction
        _commandTImeout = commandTImeout

    End Sub

    Public Sub CancelQuery() Implements IDatabaseReader.CancelQuery
        _cancelQuery = True
    End Sub

    ''' <summary>
    ''' Closes the reader, if open, and releases it and its command.
    ''' </summary>
    Public Sub CloseReader() Implements IDatabaseReader.CloseReader
        ' The reader is closed before its command is disposed. Both fields are reset, so a second
        ' call finds nothing to release.
        If _reader IsNot Nothing AndAlso Not _reader.IsClosed Then _reader.Close()
        _reader = Nothing
        If _command IsNot Nothing Then _command.Dispose()
        _command = Nothing
    End Sub

    ''' <summary>
    ''' Load consumes all remaining rows, so GetRecord returns Nothing afterwards. The result is
    ''' Nothing when no query has run or Load fails.
    ''' </summary>
    Public Function GetDataTable() As DataTable Implements IDatabaseReader.GetDataTable
        Dim dataTable As DataTable = Nothing

        If _reader Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Reader object is nothing", 0, _errorInfo, -1)
        Else
            Try
                dataTable = New System.Data.DataTable
                dataTable.Load(_reader)
            Catch Ex As Exception
                ApplicationLog.LogException(Ex, 0, _errorInfo, -1)
                dataTable = Nothing
            End Try
        End If

        Return dataTable
    End Function


    ''' <summary>
    ''' Returns 0 on success and 1 on failure; on a failure to execute no rows are held. Any of
    ''' the three arguments being Nothing counts as a failure.
    ''' </summary>
    Public Function ExecuteReader(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseReader.ExecuteReader
        Dim oleDBCommand As OleDbCommand
        ExecuteReader = 1

        Try
            If sql Is Nothing Or fieldDefinition Is Nothing Or queryParameters Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                ' An OLE DB connection allows only one open data reader at a time, so the previous
                ' result is released before executing. A call rejected by the checks above keeps
                ' the previous result.
                CloseReader()
                oleDBCommand = New OleDbCommand
                _command = oleDBCommand

                ' Parameters are bound to the command while the SQL text goes to OLE DB unchanged;
                ' GetSqlForLogging only shapes the logged form. The log entry is written before
                ' execution, so a statement that fails is still recorded.
                queryParameters.PopulateOleDbCommandParameters(oleDBCommand)
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.SQL, queryParameters.GetSqlForLogging(sql), 0, Nothing, -1)

                oleDBCommand.CommandText = sql
                oleDBCommand.Connection = _connection
                If _transactional Then oleDBCommand.Transaction = _transaction
                oleDBCommand.CommandTimeout = _commandTImeout
                Dim startTime As Date = Date.Now
                ' If this throws, _command is already set and _reader stays Nothing; the next
                ' CloseReader disposes the command.
                _reader = oleDBCommand.ExecuteReader
                ' The elapsed time covers opening the result only, not fetching rows through
                ' GetRecord or GetDataTable. Rounding on assignment is to even, so 40.5 ms is
                ' stored as 40.
                Dim delta As TimeSpan = Date.Now - startTime
                _executionTime = delta.TotalMilliseconds
                ExecuteReader = 0

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try
    End Function

    ''' <summary>
    ''' Unparameterized form. Only sql is checked for Nothing, the SQL is logged exactly as it runs,
    ''' and the transaction captured at construction goes through the command constructor.
    ''' </summary>
    Public Function ExecuteReader(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef fieldDefinition As SqlFieldDefinition) As Integer Implements IDatabaseReader.ExecuteReader
        Dim oleDBCommand As OleDbCommand
        ExecuteReader = 1

        Try
            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo, -1)

            ElseIf _connection.State = ConnectionState.Open Then
                CloseReader()
                If _transactional Then
                    oleDBCommand = New OleDbCommand(sql, _connection, _transaction)
                Else
                    oleDBCommand = New OleDbCommand(sql, _connection)
                End If
                _command = oleDBCommand
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.SQL, sql, 0, Nothing, -1)

                oleDBCommand.CommandTimeout = _commandTImeout
                Dim startTime As Date = Date.Now
                _reader = oleDBCommand.ExecuteReader
                Dim delta As TimeSpan = Date.Now - startTime
                _executionTime = delta.TotalMilliseconds
                ExecuteReader = 0

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo, -1)

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try
    End Function

    ''' <summary>
    ''' Each call advances the reader by one row and wraps that row in a DatabaseRecord. A two-row
    ''' result gives two records and then Nothing. Exceptions from Read are not caught here.
    ''' </summary>
    Public Function GetRecord() As DatabaseRecord Implements IDatabaseReader.GetRecord
        If _connection Is Nothing Or _reader Is Nothing Then
            Return Nothing
        End If

        If _reader.Read = True Then
            Dim r As Data.IDataRecord = _reader
            Return New DatabaseRecord(r, False)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Reports whether the result has any rows at all, not whether unread rows remain. False
    ''' when no query result is held.
    ''' </summary>
    Public ReadOnly Property HaveRecords As Boolean Implements IDatabaseReader.HaveRecords
        Get
            If _connection Is Nothing Or _reader Is Nothing Then Return False
            Return _reader.HasRows
        End Get
    End Property

    ''' <summary>
    ''' A failed ExecuteReader leaves this at the value from the previous successful one.
    ''' </summary>
    Public ReadOnly Property ExecutionTime As Integer Implements IDatabaseReader.ExecutionTime
        Get
            Return _executionTime
        End Get
    End Property

    ''' <summary>
    ''' Returns a new ErrorInfo when none is held, otherwise the result of GetCopy.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IDatabaseReader.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo()
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

End Class
