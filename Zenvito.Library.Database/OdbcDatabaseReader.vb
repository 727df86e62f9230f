Imports System.Data.Odbc
Imports Zenvito.Library.Common

''' <summary>
''' ODBC implementation of IDatabaseReader that holds one command and one data reader at a time on a
''' connection the caller supplies. ExecuteReader opens a result set, GetRecord and GetDataTable
''' consume it, and CloseReader releases it.
''' </summary>
Friend Class OdbcDatabaseReader
    Implements IDatabaseReader

    ''' <summary>
    ''' Supplied by the caller; CloseReader releases only the reader and the command and leaves this
    ''' connection open.
    ''' </summary>
    Private _connection As OdbcConnection
    Private _transaction As OdbcTransaction
    Private _transactional As Boolean = False
    Private _reader As OdbcDataReader
    Private _command As OdbcCommand
    ''' <summary>
    ''' Passed to every log call; ErrorInformation hands out GetCopy of it, or a new ErrorInfo when
    ''' it is unset.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _cancelQuery As Boolean = False
    ''' <summary>
    ''' Milliseconds spent in the last successful ExecuteReader call; 0 before any call.
    ''' </summary>
    Private _executionTime As Integer = 0
    Private _commandTimeout As Integer = 0

    ''' <summary>
    ''' A Nothing connection is logged and every field keeps its default, so later ExecuteReader
    ''' calls log a missing connection and return 1. The transaction is attached to commands only
    ''' when transactional is True.
    ''' </summary>
    Public Sub New(ByRef connection As OdbcConnection, ByVal transactional As Boolean, ByRef transaction As OdbcTransaction, ByVal commandTimeout As Integer)

        If connection Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _connection = connection
        _transactional = transactional
        _transaction = transaction
        _commandTimeout = commandTimeout

    End Sub

    Public Sub CancelQuery() Implements IDatabaseReader.CancelQuery
        _cancelQuery = True
    End Sub

    ''' <summary>
    ''' Closes the open data reader and disposes the command. Both fields are reset to Nothing, so a
    ''' repeated call does nothing.
    ''' </summary>
    Public Sub CloseReader() Implements IDatabaseReader.CloseReader
        If _reader IsNot Nothing AndAlso Not _reader.IsClosed Then _reader.Close()
        _reader = Nothing
        If _command IsNot Nothing Then
            _command.Dispose()
            _command = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loads the current result set, from the reader's present position, into a new DataTable, so
    ''' rows already taken by GetRecord are not included. Returns Nothing when no query is open or
    ''' when loading throws.
    ''' </summary>
    Public Function GetDataTable() As System.Data.DataTable Implements IDatabaseReader.GetDataTable

        Dim retDataTable As System.Data.DataTable = Nothing

        If _reader Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Reader object is nothing", 0, _errorInfo, -1)
            Return retDataTable
        End If

        Try
            retDataTable = New System.Data.DataTable
            retDataTable.Load(_reader)
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            retDataTable = Nothing
        End Try


        Return retDataTable

    End Function

    ''' <summary>
    ''' Parameterised execution that returns 0 on success. It returns 1 for a Nothing argument, a
    ''' missing or closed connection, or any exception, and logs the problem instead of throwing.
    ''' </summary>
    Public Function ExecuteReader(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseReader.ExecuteReader


        Dim returnValue As Integer = 1

        Try

            If sql Is Nothing Or fieldDefinition Is Nothing Or queryParameters Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "_connection object is nothing", 0, _errorInfo, -1)
            ElseIf _connection.State() = ConnectionState.Open Then

                ' Releases any previous reader and command before a new command replaces them.
                CloseReader()

                Dim command As OdbcCommand = New OdbcCommand
                _command = command

                ' Parameters are attached first and the SQL is logged through GetSqlForLogging.
                ' Only then is the text rewritten into the ODBC parameterised form that the
                ' command executes.
                queryParameters.PopulateOdbcCommandParameters(command)

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DebugSeverity, queryParameters.GetSqlForLogging(sql), 0, Nothing, -1)

                sql = queryParameters.GetOdbcParameterizedQuery(sql)

                command.CommandText = sql
                command.Connection = _connection

                If _transactional Then
                    command.Transaction = _transaction
                End If

                command.CommandTimeout = _commandTimeout

                ' Timing covers command execution only, not row reading; a duration of 12.6 ms is
                ' stored as 13 through CInt.
                Dim startTime As Date = Date.Now
                _reader = command.ExecuteReader
                Dim queryTime As TimeSpan = Date.Now - startTime
                _executionTime = CInt(queryTime.TotalMilliseconds)

                returnValue = 0

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Database connection is closed", 0, _errorInfo, -1)
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Plain-text execution with the same 0/1 result convention. The sql runs as given and is
    ''' logged at debug severity.
    ''' </summary>
    Public Function ExecuteReader(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef fieldDefinition As SqlFieldDefinition) As Integer Implements IDatabaseReader.ExecuteReader


        Dim returnValue As Integer = 1

        Try

            If sql Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, _errorInfo, -1)
            ElseIf _connection Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "_connection object is nothing", 0, _errorInfo, -1)
            ElseIf _connection.State() = ConnectionState.Open Then

                CloseReader()

                Dim command As OdbcCommand

                If _transactional Then
                    command = New OdbcCommand(sql, _connection, _transaction)
                Else
                    command = New OdbcCommand(sql, _connection)
                End If
                _command = command

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DebugSeverity, sql, 0, Nothing, -1)

                command.CommandTimeout = _commandTimeout

                Dim startTime As Date = Date.Now
                _reader = command.ExecuteReader
                Dim queryTime As TimeSpan = Date.Now - startTime
                _executionTime = CInt(queryTime.TotalMilliseconds)

                returnValue = 0

            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Database connection is closed", 0, _errorInfo, -1)
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try

        Return returnValue

    End Function


    ''' <summary>
    ''' Advances the reader one row and wraps that row in a DatabaseRecord. Returns Nothing once the
    ''' rows run out or when no query is open.
    ''' </summary>
    Public Function GetRecord() As DatabaseRecord Implements IDatabaseReader.GetRecord
        Dim retRec As DatabaseRecord

        If _connection IsNot Nothing And _reader IsNot Nothing Then
            If _reader.Read Then
                Dim dataRecord As System.Data.IDataRecord = _reader
                retRec = New DatabaseRecord(dataRecord, True)
            Else
                retRec = Nothing
            End If
        Else
            retRec = Nothing
        End If

        Return retRec

    End Function

    ''' <summary>
    ''' Uses HasRows, which tells whether the result set had any rows at all and stays true after
    ''' they have been read, so it cannot detect the end of reading.
    ''' </summary>
    Public ReadOnly Property HaveRecords As Boolean Implements IDatabaseReader.HaveRecords
        Get
            Dim returnValue As Boolean

            If _connection Is Nothing OrElse _reader Is Nothing Then
                returnValue = False
            Else
                returnValue = _reader.HasRows
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Reflects only the most recent successful execution.
    ''' </summary>
    Public ReadOnly Property ExecutionTime As Integer Implements IDatabaseReader.ExecutionTime
        Get
            Return _executionTime
        End Get
    End Property

    ''' <summary>
    ''' Returns a new ErrorInfo when none has been stored, otherwise the result of GetCopy.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IDatabaseReader.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

End Class
