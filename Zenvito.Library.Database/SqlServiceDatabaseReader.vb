''' <summary>
''' Reads results from the remote SQL service. All work is delegated to a SqlServiceCommand,
''' which is given the shared Device and connection settings on every call.
''' </summary>
Friend Class SqlServiceDatabaseReader
    Implements IDatabaseReader

#Region "Private Variables"

    Private _errorInfo As Common.ErrorInfo
    Private _cancelQuery As Boolean = False
    Private _executionTime As Integer = 0

    Private _connection As Communications.Device
    Private _connectionStringBuilder As SqlServiceConnectionStringBuilder
    ''' <summary>
    ''' Starts as an empty command so CancelQuery, HaveRecords and GetRecord work before any
    ''' ExecuteReader. Each ExecuteReader replaces it.
    ''' </summary>
    Private _command As SqlServiceCommand = New SqlServiceCommand

    ''' <summary>
    ''' Passed to every DatabaseRecord that GetRecord builds. Once set to True it stays True for
    ''' later queries on this reader.
    ''' </summary>
    Private _removeTableName As Boolean = False

#End Region

#Region "New"

    ''' <summary>
    ''' Initalizes an SqlServiceDatabaseReader object.
    ''' </summary>
    ''' <param name="connection">PrClient object.</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef connection As Communications.Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder)

        ' When connection is Nothing nothing is stored, and later calls hand Nothing to the
        ' command as the Device.
        If connection Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)

            Exit Sub
        End If

        _connection = connection
        _connectionStringBuilder = connectionBuilder

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Cancel the query processing of this object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CancelQuery() Implements IDatabaseReader.CancelQuery

        ' The flag is also set on the command, which does the fetching. A new ExecuteReader
        ' creates a fresh command, so a cancel issued earlier does not carry over.
        _cancelQuery = True

        If _command Is Nothing = False Then
            _command.CancelQuery = True
        End If

    End Sub

    ''' <summary>
    ''' Closes this reader object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseReader() Implements IDatabaseReader.CloseReader

        If _command Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Sql service command object is nothing", 0, _errorInfo, -1)

            Exit Sub
        End If

        _command.CloseReader(_connection, _connectionStringBuilder)

    End Sub

    ''' <summary>
    ''' Gets the retrieved records as a DataTable object.
    ''' </summary>
    ''' <returns>DataTable containing the records.</returns>
    ''' <remarks></remarks>
    Public Function GetDataTable() As DataTable Implements IDatabaseReader.GetDataTable

        Dim returnValue As DataTable = Nothing
        Dim databaseRecord As DatabaseRecord = Nothing
        Dim fieldDefinition As SqlFieldDefinition = Nothing
        Dim count As Integer = 0
        Dim fieldValues() As String = {}

        Dim finishedRetrieveProcess As Boolean = False

        If _command Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Sql service command object is nothing", 0, _errorInfo, -1)

            Exit Function
        End If

        fieldDefinition = _command.GetFieldDefinition

        If fieldDefinition Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Field definition object inside command object is nothing", 0, _errorInfo, -1)

            Exit Function
        End If

        returnValue = New DataTable
        ' One buffer of FieldCount values is reused for every row. Rows.Add copies the values
        ' into a new DataRow, so overwriting the buffer does not change rows already added.
        ReDim fieldValues(fieldDefinition.FieldCount - 1)

        For count = 0 To fieldDefinition.FieldCount - 1
            ' Columns are created from the command's field definition with only a name, so
            ' every column is of type String.
            returnValue.Columns.Add(fieldDefinition.GetFieldNameByIndex(count))
        Next

        ' With no rows the table is still returned with its columns, and a warning is logged.
        If _command.HasRows = False Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Warning, "Sql service command object does not contain any rows", 0, Nothing, -1)

            Return returnValue
        End If

        ' Reads until GetRecord returns Nothing, so this consumes the remaining rows of the
        ' current result.
        Do While finishedRetrieveProcess = False

            databaseRecord = GetRecord()

            If databaseRecord Is Nothing Then
                finishedRetrieveProcess = True
            Else

                For count = 0 To fieldDefinition.FieldCount - 1
                    fieldValues(count) = databaseRecord.GetFieldValue(count)
                Next

                returnValue.Rows.Add(fieldValues)

            End If

        Loop

        Return returnValue

    End Function

    ''' <summary>
    ''' Asks the server to execute an SQL statement and return the results of
    ''' that SQL statement.
    ''' </summary>
    ''' <param name="sql">Value that specifies the SQL statement.</param>
    ''' <param name="asyncExecute">Set to 'True' to execute the SQL statement asynchronously</param>
    ''' <param name="fieldDefinition">Value that specifies the SqlFieldDefinition object for the SQL Statement being passed in.</param>
    ''' <returns>1 if failed, 0 if successful.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteReader(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef fieldDefinition As SqlFieldDefinition, ByRef queryParameters As QueryParameters) As Integer Implements IDatabaseReader.ExecuteReader

        Dim returnValue As Integer = 1

        If (sql Is Nothing) Or (queryParameters Is Nothing) Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)

            Return returnValue
        End If

        ' A missing or empty field definition makes records drop table names from field names.
        If fieldDefinition Is Nothing Then
            _removeTableName = True
        ElseIf fieldDefinition.FieldCount = 0 Then
            _removeTableName = True
        End If

        ' The debug log gets the text with sensitive values masked; the command executes the real values.
        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, queryParameters.GetSqlForLogging(sql), 0, Nothing, -1)
        sql = queryParameters.GetSqlForExecution(sql)

        _command = New SqlServiceCommand
        returnValue = _command.ExecuteReader(_connection, _connectionStringBuilder, sql, fieldDefinition)

        Return returnValue

    End Function

    ''' <summary>
    ''' Asks the server to execute an SQL statement and return the results of
    ''' that SQL statement.
    ''' </summary>
    ''' <param name="sql">Value that specifies the SQL statement.</param>
    ''' <param name="asyncExecute">Set to 'True' to execute the SQL statement asynchronously</param>
    ''' <returns>1 if failed, 0 if successful.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteReader(ByVal sql As String, ByVal asyncExecute As Boolean, ByRef fieldDefinition As SqlFieldDefinition) As Integer Implements IDatabaseReader.ExecuteReader

        Dim returnValue As Integer = 1

        If sql Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)

            Return returnValue
        End If

        If fieldDefinition Is Nothing Then
            _removeTableName = True
        ElseIf fieldDefinition.FieldCount = 0 Then
            _removeTableName = True
        End If

        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Debug, sql, 0, Nothing, -1)

        _command = New SqlServiceCommand
        returnValue = _command.ExecuteReader(_connection, _connectionStringBuilder, sql, fieldDefinition)

        Return returnValue

    End Function

    ''' <summary>
    ''' Gets the next record as a DatabaseRecord object.
    ''' </summary>
    ''' <returns>DatabaseRecord object.</returns>
    ''' <remarks></remarks>
    Public Function GetRecord() As DatabaseRecord Implements IDatabaseReader.GetRecord

        Dim returnValue As DatabaseRecord = Nothing
        Dim customRecord As SqlServiceRecord

        If _command Is Nothing = False Then

            customRecord = _command.GetNextRow(_connection, _connectionStringBuilder)

            If customRecord Is Nothing = False Then
                returnValue = New DatabaseRecord(customRecord, _removeTableName)
            End If
        End If

        ' Nothing both when rows run out and when there is no command. Loops rely on it to
        ' stop.
        Return returnValue

    End Function

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Returns a boolean value that indicates if this SqlServiceReader has 
    ''' any records to retrieve.
    ''' </summary>
    ''' <value></value>
    ''' <returns>'True' if there are records to be retrieved.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HaveRecords() As Boolean Implements IDatabaseReader.HaveRecords
        Get

            If _command Is Nothing = False Then
                Return _command.HasRows
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Gets the number of milliseconds it took to execute
    ''' the most recent ExecuteReader.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property ExecutionTime() As Integer Implements IDatabaseReader.ExecutionTime
        Get

            Return _executionTime

        End Get
    End Property

    ''' <summary>
    ''' Gets an ErrorInfo object that contains the error information 
    ''' that was generated from the most recent executing method or
    ''' property of this SqlDatabaseReader instance.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property ErrorInformation() As Common.ErrorInfo Implements IDatabaseReader.ErrorInformation
        Get

            ' Never returns Nothing. An empty ErrorInfo stands in when none is held.
            If _errorInfo Is Nothing Then
                Return New Common.ErrorInfo
            Else
                Return (_errorInfo.GetCopy)
            End If

        End Get
    End Property

#End Region

End Class
