' Runs SQL Server queries over a connection supplied by the caller, optionally inside the caller's
' transaction, and exposes the results row by row or as a DataTable. ExecuteReader closes any
' earlier reader, builds a SqlCommand and runs it either blocking or asynchronously, in a polling
' loop that honours CancelQuery and the command timeout. The resulting SqlDataReader is kept in
' _reader, which GetRecord, GetDataTable and HaveRecords read and CloseReader releases. The
' expected order is: construct with an open connection, call ExecuteReader, read the results, then
' call CloseReader.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading
Imports Zenvito.Library.Common

Friend Class SqlServerDatabaseReader
    Implements IDatabaseReader

    Private _connection As SqlConnection
    Private _transaction As SqlTransaction
    Private _transactional As Boolean = False      '/ Whether the connection object has been generated using a SQL transaction
    Private _reader As SqlDataReader

    Private _errorInfo As ErrorInfo   '/ Information about the last error during a database operation
    ''' <summary>
    ''' Reset to False at the start of each ExecuteReader and only checked inside the asynchronous
    ''' polling loop, so it has no effect on a blocking execution.
    ''' </summary>
    Private _cancelQuery As Boolean = False  '/ Whether the query execution has been cancelled
    ''' <summary>
    ''' In milliseconds. Reset to 0 at the start of each ExecuteReader, so it stays 0 after a
    ''' failed, cancelled or timed-out query.
    ''' </summary>
    Private _executionTime As Integer = 0    '/ How long it took to execute the last query
    ''' <summary>
    ''' Zero disables the polling loop's own timeout check. It is also passed to
    ''' SqlCommand.CommandTimeout, where 0 likewise means wait indefinitely.
    ''' </summary>
    Private _commandTimeout As Integer = 0   '/ Command execution timeout, in seconds


    Public Sub New(ByRef connection As SqlConnection, transactional As Boolean, ByRef transaction As SqlTransaction, commandTimeout As Integer)
        ' On a null connection the fields stay unset, so every later ExecuteReader logs
        ' "_connection object is nothing" and returns 1.
        If connection Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", _
                           0, _errorInfo)
            Exit Sub
        End If

        _connection = connection
        _transactional = transactional
        _transaction = transaction
        _commandTimeout = commandTimeout
    End Sub


    ''' <summary>
    ''' Only takes effect while an asynchronous ExecuteReader is polling. Because that loop calls
    ''' DoEvents, a UI handler on the same thread can call this during the wait.
    ''' </summary>
    Public Sub CancelQuery() Implements IDatabaseReader.CancelQuery
        _cancelQuery = True
    End Sub


    ''' <summary>
    ''' Can be called repeatedly. Clearing _reader makes GetRecord return Nothing and HaveRecords
    ''' return False until the next successful ExecuteReader.
    ''' </summary>
    Public Sub CloseReader() Implements IDatabaseReader.CloseReader
        If _reader IsNot Nothing Then
            If _reader.IsClosed = False Then
                _reader.Close()
            End If
        End If
        _reader = Nothing
    End Sub

    ''' <summary>
    ''' Every BeginExecuteReader must be matched by EndExecuteReader. After Cancel this usually
    ''' throws, and the exception is swallowed. If the query finished anyway, its reader is closed
    ''' at once so its rows are discarded.
    ''' </summary>
    Private Shared Sub EndCancelledReader(command As SqlCommand, asyncResult As IAsyncResult)
        Try
            command.EndExecuteReader(asyncResult).Close()
        Catch ex As Exception
            '/ A cancelled execution normally ends with an exception here
        End Try
    End Sub


    '/ *****************  FUNCTIONS  *************************

    '/ Returns a DataTable object with the current buffer. This method can be used instead
    '/ of looping through the records in the stream
    Public Function GetDataTable() As DataTable Implements IDatabaseReader.GetDataTable
        Dim table As DataTable = Nothing

        If _reader Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Reader object is nothing",
                           0, _errorInfo)
        Else
            Try
                '/ Load the datatable with the contents of the reader object
                table = New DataTable()
                ' Load reads the remaining rows from _reader, so GetRecord calls made afterwards
                ' find no rows left to return.
                table.Load(_reader)
            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, _errorInfo)
                ' A failed load returns Nothing rather than a partly filled table.
                table = Nothing
            End Try
        End If

        Return table
    End Function

    '/ Executes a query against the SQL server
    Public Function ExecuteReader(sql As String, asyncExecute As Boolean,
        ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseReader.ExecuteReader

        ' Return codes: 0 for success, 1 for bad input, a closed connection or an exception, and
        ' -1 for a cancelled or timed-out asynchronous query.
        Dim returnValue As Integer = 1
        Dim command As SqlCommand
        Dim asyncResult As IAsyncResult
        Dim startTime As DateTime
        Dim executionTime As TimeSpan
        Dim commandTimedOut As Boolean = False

        Try
            _executionTime = 0
            _cancelQuery = False

            ' fieldDefinition is only checked for null here and is not used further by this
            ' overload.
            If sql Is Nothing Or fieldDefinition Is Nothing Or queryParameters Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", _
                           0, _errorInfo)
            Else
                If _connection Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", _
                           0, _errorInfo)
                Else
                    If _connection.State = ConnectionState.Open Then

                        ' SqlConnection normally allows only one open reader at a time, so the
                        ' previous result set is dropped before the new command runs.
                        CloseReader()

                        '/ Create the query parameters
                        command = New SqlCommand()
                        ' Parameters are added by name with AddWithValue and sql keeps its @names.
                        ' The trace line gets the values substituted by GetSqlForLogging, with
                        ' sensitive values masked. The return code is ignored because command
                        ' cannot be Nothing here.
                        queryParameters.PopulateSqlServerCommandParameters(command)
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Trace, queryParameters.GetSqlForLogging(sql), 0, Nothing)

                        '/ Add the actual command
                        command.CommandText = sql
                        command.Connection = _connection
                        ' SqlClient requires the command's Transaction to match a transaction
                        ' pending on the connection, so it is set only when the reader was created
                        ' as transactional.
                        If _transactional Then
                            command.Transaction = _transaction
                        End If
                        command.CommandTimeout = _commandTimeout

                        ' The blocking path measures time only until ExecuteReader returns the
                        ' reader, not the time spent reading its rows.
                        If asyncExecute = False Then
                            startTime = DateTime.Now
                            _reader = command.ExecuteReader()
                            executionTime = DateTime.Now - startTime
                            _executionTime = CInt(executionTime.TotalMilliseconds)
                            returnValue = 0
                        Else
                            startTime = DateTime.Now
                            asyncResult = command.BeginExecuteReader()

                            ' Polls about every 100 ms. For example, with _commandTimeout = 30 the
                            ' loop stops once more than 30000 ms have elapsed, so the effective
                            ' timeout overshoots by up to one poll plus DoEvents time.
                            Do While (asyncResult.IsCompleted = False And _cancelQuery = False And _
                                commandTimedOut = False)
                                '/ Check if the timeout has expired. A timeout of Zero
                                '/ indicates an infinite timeout
                                If _commandTimeout > 0 Then
                                    If (DateTime.Now - startTime).TotalMilliseconds > _commandTimeout * 1000 Then
                                        commandTimedOut = True
                                    End If
                                End If
                                If commandTimedOut = False Then
                                    Thread.Sleep(100)
                                    ' Pumps Windows Forms messages so the UI stays responsive,
                                    ' which means event handlers can run inside this loop.
                                    System.Windows.Forms.Application.DoEvents()
                                End If
                            Loop

                            If _cancelQuery = True Or commandTimedOut = True Then
                                ' Cancel asks the server to stop. The pending asynchronous call is
                                ' still ended below so the command's resources are released.
                                command.Cancel()
                                If (_cancelQuery = True) Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "User cancelled the query execution ", 0, _errorInfo)
                                Else
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Sql execution timedout ", 0, _errorInfo)
                                End If

                                '/ In any of these cases, the pending reader is ended; _reader stays nothing, so
                                '/ retrieving records returns nothing instead of rows from an earlier query
                                EndCancelledReader(command, asyncResult)

                                ' -1 lets callers tell a cancelled or timed-out query apart from a
                                ' failure (1).
                                returnValue = -1
                            Else
                                ' EndExecuteReader rethrows any error raised during execution. The
                                ' outer Catch logs it and the method returns 1.
                                _reader = command.EndExecuteReader(asyncResult)
                                executionTime = DateTime.Now - startTime
                                _executionTime = CInt(executionTime.TotalMilliseconds)
                                returnValue = 0
                            End If
                        End If
                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Every exception path returns 1, because returnValue is only set to 0 after the
            ' reader has been obtained.
            ApplicationLog.LogException(ex, 0, _errorInfo)
        End Try

        Return returnValue
    End Function


    '/ Executes a query against the SQL server
    Public Function ExecuteReader(sql As String, asyncExecute As Boolean,
        ByRef fieldDefinition As SqlFieldDefinition) As Integer Implements IDatabaseReader.ExecuteReader

        ' Same flow as the parameterized overload, but sql is sent verbatim, and fieldDefinition
        ' is neither checked nor used.
        Dim returnValue As Integer = 1
        Dim command As SqlCommand
        Dim asyncResult As IAsyncResult
        Dim startTime As DateTime
        Dim executionTime As TimeSpan
        Dim commandTimedOut As Boolean = False

        Try
            _executionTime = 0
            _cancelQuery = False

            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
            Else
                If _connection Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "_connection object is nothing", 0, _errorInfo)
                Else
                    If _connection.State = ConnectionState.Open Then

                        CloseReader()

                        If _transactional Then
                            ' The constructor overload binds the transaction directly. It has the
                            ' same requirement as setting command.Transaction.
                            command = New SqlCommand(sql, _connection, _transaction)
                        Else
                            command = New SqlCommand(sql, _connection)
                        End If
                        command.CommandTimeout = _commandTimeout

                        '/ Execute the command
                        If asyncExecute = False Then
                            ' The statement is traced before execution, so a failing statement
                            ' still appears in the trace.
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Trace, sql, 0, Nothing)
                            startTime = DateTime.Now
                            _reader = command.ExecuteReader()
                            executionTime = DateTime.Now - startTime
                            _executionTime = CInt(executionTime.TotalMilliseconds)
                            returnValue = 0
                        Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Trace, sql, 0, Nothing)
                            startTime = DateTime.Now
                            asyncResult = command.BeginExecuteReader()

                            Do While (asyncResult.IsCompleted = False And _cancelQuery = False And _
                                commandTimedOut = False)
                                '/ Check if the timeout has expired. A timeout of Zero
                                '/ indicates an infinite timeout
                                If _commandTimeout > 0 Then
                                    If (DateTime.Now - startTime).TotalMilliseconds > _commandTimeout * 1000 Then
                                        commandTimedOut = True
                                    End If
                                End If
                                If commandTimedOut = False Then
                                    Thread.Sleep(100)
                                    System.Windows.Forms.Application.DoEvents()
                                End If
                            Loop

                            If _cancelQuery = True Or commandTimedOut = True Then
                                command.Cancel()
                                If (_cancelQuery = True) Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "User cancelled the query execution ", 0, _errorInfo)
                                Else
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Sql execution timedout ", 0, _errorInfo)
                                End If

                                '/ In any of these cases, the pending reader is ended; _reader stays nothing, so
                                '/ retrieving records returns nothing instead of rows from an earlier query
                                EndCancelledReader(command, asyncResult)

                                returnValue = -1
                            Else
                                _reader = command.EndExecuteReader(asyncResult)
                                executionTime = DateTime.Now - startTime
                                _executionTime = CInt(executionTime.TotalMilliseconds)
                                returnValue = 0
                            End If
                        End If
                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Database connection is closed", 0, _errorInfo)
                    End If
                End If
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
        End Try

        Return returnValue
    End Function

    '/ Returns a record from the database. This routine is essentially a wrapper around the
    '/ DataReader object. 
    Public Function GetRecord() As DatabaseRecord Implements IDatabaseReader.GetRecord
        Dim record As DatabaseRecord

        ' Returns Nothing when no query has produced a reader, including after a cancel, a timeout
        ' or CloseReader.
        If _connection IsNot Nothing And _reader IsNot Nothing Then
            ' Read advances _reader by one row, so each call consumes one row. Nothing marks the
            ' end of the result set.
            If _reader.Read() Then
                ' The record is built over the live reader, which is positioned on the current
                ' row.
                record = New DatabaseRecord(CType(_reader, IDataRecord), True)
            Else
                record = Nothing
            End If
        Else
            record = Nothing
        End If

        Return record
    End Function

    '/ *****************  PROPERTIES  *************************

    Public ReadOnly Property HaveRecords() As Boolean Implements IDatabaseReader.HaveRecords
        Get
            If _connection IsNot Nothing And _reader IsNot Nothing Then
                ' HasRows reports whether the result set has any row at all, regardless of how
                ' many rows have already been read.
                Return _reader.HasRows
            Else
                Return False
            End If
        End Get
    End Property


    Public ReadOnly Property ExecutionTime() As Integer Implements IDatabaseReader.ExecutionTime
        Get
            Return _executionTime
        End Get
    End Property

    Public ReadOnly Property ErrorInformation() As ErrorInfo Implements IDatabaseReader.ErrorInformation
        Get
            ' Callers get a copy, or a new ErrorInfo when none exists, so they cannot change this
            ' reader's stored error state.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo()
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property


End Class
