' Runs SQL commands on a remote SQL service over a device connection. Each command goes into a
' SqlServicePacket, which goes inside a PayRouterPacket and is sent through a RequestHandler. The
' transaction methods and ExecuteNonQuery each make one round trip. ExecuteScaler and
' ExecuteReader run a command that returns a query identifier, then send FETCH with that
' identifier and DESTROY to release it. Reader state lives in fields shared by ExecuteReader,
' GetNextRow and CloseReader, so the order of calls is ExecuteReader, then GetNextRow until it
' returns Nothing, then CloseReader. At protocol V15 and above, one fetch can carry several
' records, which are queued and handed out one per call.
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Common

Friend Class SqlServiceCommand

    ''' <summary>
    ''' Passed to every ApplicationLog.Log call in this class. ErrorInformation hands out a copy of
    ''' it, or a fresh ErrorInfo when it is Nothing.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Query identifier that the server returned to ExecuteReader. GetNextRow and CloseReader send
    ''' it with FETCH and DESTROY, so it must stay unchanged while a reader is open.
    ''' </summary>
    Private _sqlQueryId As Integer = 0
    ''' <summary>
    ''' Stays V7 until SetProtocolVersion replaces it. ProcessFetchRequest and ProcessDestroyRequest
    ''' never set it themselves, so they use whatever version the calling public method last
    ''' selected.
    ''' </summary>
    Private _protocolVersion As New ProtocolVersion(ProtocolVersion.SupportedVersions.V7)
    ''' <summary>
    ''' Data from ExecuteReader's first FETCH. It is held so the first GetNextRow call can return it
    ''' without another round trip, and it is emptied once used.
    ''' </summary>
    Private _firstRow As String = ""
    ''' <summary>
    ''' Set True only after ExecuteReader's first fetch succeeds. GetNextRow clears it when a fetch
    ''' reports no more data or fails, and CloseReader sends DESTROY only while it is True.
    ''' </summary>
    Private _hasRows As Boolean = False
    ''' <summary>
    ''' Column layout given to every SqlServiceRecord built here. It is either the caller's
    ''' definition or one built by SetFieldDefinition from the field names the server sent.
    ''' </summary>
    Private _fieldDefinition As SqlFieldDefinition
    ''' <summary>
    ''' ExecuteReader resets this to False. GetNextRow checks it before any further fetch.
    ''' </summary>
    Private _cancelQuery As Boolean = False
    ''' <summary>
    ''' Handler for the request in flight. ProcessRequest replaces it on every request, so
    ''' CancelQuery always reaches the current one.
    ''' </summary>
    Private _process As RequestHandler = New RequestHandler

    ''' <summary>
    ''' Record count reported by the most recent fetch. CreateQueue enqueues exactly this many
    ''' pieces of a batch.
    ''' </summary>
    Private _recordCount As Integer = 0
    Private _records() As String
    ''' <summary>
    ''' Records of a multi-record batch not yet returned. It is used only at protocol V15 and above.
    ''' </summary>
    Private _queue As Queue
    ''' <summary>
    ''' While True, the next CreateQueue call rebuilds the queue. It is set False after a build so
    ''' repeated calls cannot overwrite unread records, and set True again once the queue runs
    ''' empty.
    ''' </summary>
    Private _createQueue As Boolean = True
    Private _getNextRecordFromQueue As Boolean = False
    ''' <summary>
    ''' Tells GetNextRow whether the first row has been handed out. This separates a first fetch
    ''' that returned empty data from a first row that was already consumed.
    ''' </summary>
    Private _firstRowProcessed As Boolean = False

#Region "Public Functions"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sends the SETCOMMIT1 command with empty data; the response payload is not parsed. Only a
    ''' NO_ERROR result from ProcessRequest gives NO_ERROR. Any other outcome, including a cancel
    ''' result, returns GENERAL_ERROR_CODE, because no Case matches it.
    ''' </summary>
    Public Function BeginTransaction(ByRef device As Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim sqlServicePacket As SqlServicePacket
        Dim sqlServiceRequest As String = ""
        Dim sqlServiceResponse As String = ""

        ' Returns at once with GENERAL_ERROR_CODE when either argument is Nothing, so nothing is
        ' sent to the server.
        If device Is Nothing Or connectionBuilder Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket = New SqlServicePacket

        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceCommand, "SETCOMMIT1")
        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceData, "")
        ' Must run before BuildRequestPacket, because both packet building and ProcessRequest read
        ' _protocolVersion.
        SetProtocolVersion(connectionBuilder.ProtocolVersion)

        If sqlServicePacket.BuildRequestPacket(_protocolVersion, sqlServiceRequest, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        ' Only NO_ERROR counts as success. SQL_NO_MORE_DATA is only logged as unexpected, and
        ' returnCode stays GENERAL_ERROR_CODE.
        Select Case ProcessRequest(device, connectionBuilder.ReadTimeout, sqlServiceRequest, sqlServiceResponse)
            Case ErrorCodes.SQL_NO_MORE_DATA
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Not expecting 'no more data' error from sql service", 0, _errorInfo, -1)
            Case ErrorCodes.NO_ERROR
                returnCode = ErrorCodes.NO_ERROR
            Case ErrorCodes.GENERAL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing sqlservice request packet", 0, _errorInfo, -1)
        End Select

        Return returnCode

    End Function

    ''' <summary>
    ''' Same flow and result rules as BeginTransaction, with the ROLLBACK command.
    ''' </summary>
    Public Function RollbackTransaction(ByRef device As Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim sqlServicePacket As SqlServicePacket
        Dim sqlServiceRequest As String = ""
        Dim sqlServiceResponse As String = ""

        If device Is Nothing Or connectionBuilder Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket = New SqlServicePacket

        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceCommand, "ROLLBACK")
        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceData, "")
        SetProtocolVersion(connectionBuilder.ProtocolVersion)

        If sqlServicePacket.BuildRequestPacket(_protocolVersion, sqlServiceRequest, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        Select Case ProcessRequest(device, connectionBuilder.ReadTimeout, sqlServiceRequest, sqlServiceResponse)
            Case ErrorCodes.SQL_NO_MORE_DATA
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Not expecting 'no more data' error from sql service", 0, _errorInfo, -1)
            Case ErrorCodes.NO_ERROR
                returnCode = ErrorCodes.NO_ERROR
            Case ErrorCodes.GENERAL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing sqlservice request packet", 0, _errorInfo, -1)
        End Select

        Return returnCode

    End Function

    ''' <summary>
    ''' Same flow and result rules as BeginTransaction, with the COMMIT command.
    ''' </summary>
    Public Function CommitTransaction(ByRef device As Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim sqlServicePacket As SqlServicePacket
        Dim sqlServiceRequest As String = ""
        Dim sqlServiceResponse As String = ""

        If device Is Nothing Or connectionBuilder Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket = New SqlServicePacket

        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceCommand, "COMMIT")
        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceData, "")
        SetProtocolVersion(connectionBuilder.ProtocolVersion)

        If sqlServicePacket.BuildRequestPacket(_protocolVersion, sqlServiceRequest, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        Select Case ProcessRequest(device, connectionBuilder.ReadTimeout, sqlServiceRequest, sqlServiceResponse)
            Case ErrorCodes.SQL_NO_MORE_DATA
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Not expecting 'no more data' error from sql service", 0, _errorInfo, -1)
            Case ErrorCodes.NO_ERROR
                returnCode = ErrorCodes.NO_ERROR
            Case ErrorCodes.GENERAL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing sqlservice request packet", 0, _errorInfo, -1)
        End Select

        Return returnCode

    End Function

    ''' <summary>
    ''' Sends the trimmed SQL as the command with empty data. On success it returns the number that
    ''' TextUtils.ConvertToInt makes from the response's data field. Cancellation, a build failure
    ''' or a transport failure returns -1.
    ''' </summary>
    Public Function ExecuteNonQuery(ByRef device As Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder, _
                    ByVal sql As String, ByVal asyncExecute As Boolean) As Integer

        Dim returnCode As Integer = -1
        Dim sqlServicePacket As SqlServicePacket
        Dim sqlServiceRequest As String = ""
        Dim sqlServiceResponse As String = ""

        If device Is Nothing Or connectionBuilder Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket = New SqlServicePacket

        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceCommand, sql.Trim)
        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceData, "")
        SetProtocolVersion(connectionBuilder.ProtocolVersion)

        If sqlServicePacket.BuildRequestPacket(_protocolVersion, sqlServiceRequest, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        Select Case ProcessRequest(device, connectionBuilder.ReadTimeout, sqlServiceRequest, sqlServiceResponse)
            Case ErrorCodes.CANCEL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Verbose, "Execution cancelled", 0, Nothing, -1)
            Case ErrorCodes.SQL_NO_MORE_DATA
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Not expecting 'no more data' error from sql service", 0, _errorInfo, -1)
            Case ErrorCodes.NO_ERROR
                ' The response is broken out only on NO_ERROR, since only then does
                ' sqlServiceResponse hold an SQL service payload.
                If sqlServicePacket.BreakOutResponsePacket(_protocolVersion, sqlServiceResponse, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed breaking out sql service response packet", 0, _errorInfo, -1)
                    Return returnCode
                End If
                returnCode = TextUtils.ConvertToInt(sqlServicePacket.GetResponseField(SqlServicePacket.ResponseFields.SqlServiceData))
            Case ErrorCodes.GENERAL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing sqlservice request packet", 0, _errorInfo, -1)
        End Select

        Return returnCode

    End Function

    ''' <summary>
    ''' Runs the query, fetches once with the returned identifier, and puts the fetched data in
    ''' retrievedValue. Returns NO_ERROR only if that fetch succeeded, and -1 on cancellation. A
    ''' fetch that reports no more data counts as failure: GENERAL_ERROR_CODE comes back and
    ''' retrievedValue is left unchanged.
    ''' </summary>
    Public Function ExecuteScaler(ByRef device As Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder, _
                    ByVal sql As String, ByRef retrievedValue As String, ByRef fieldDefinition As SqlFieldDefinition) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim sqlServicePacket As SqlServicePacket
        Dim sqlServiceRequest As String = ""
        Dim sqlServiceResponse As String = ""
        Dim queryIdentifier As Integer = 0
        Dim fetchData As String = ""
        Dim fieldDefinitionList As String = ""
        Dim fieldNames As String = ""

        ' Unlike ExecuteNonQuery, this also rejects a Nothing sql before sql.Trim is reached.
        If device Is Nothing Or connectionBuilder Is Nothing Or sql Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket = New SqlServicePacket

        ' Runs before any network traffic, so an unknown field type ends the call with nothing
        ' sent. A Nothing definition gives an empty data field.
        If BuildFieldDefinition(fieldDefinition, fieldDefinitionList) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Build field type definition field failed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceCommand, sql.Trim)
        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceData, fieldDefinitionList.Trim)
        SetProtocolVersion(connectionBuilder.ProtocolVersion)

        If sqlServicePacket.BuildRequestPacket(_protocolVersion, sqlServiceRequest, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        Select Case ProcessRequest(device, connectionBuilder.ReadTimeout, sqlServiceRequest, sqlServiceResponse)
            Case ErrorCodes.CANCEL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Verbose, "Execution cancelled", 0, Nothing, -1)
                Return -1
            Case ErrorCodes.SQL_NO_MORE_DATA
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Not expecting 'no more data' error from sql service", 0, _errorInfo, -1)
                Return returnCode
            Case ErrorCodes.NO_ERROR
                If sqlServicePacket.BreakOutResponsePacket(_protocolVersion, sqlServiceResponse, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed breaking out sql service response packet", 0, _errorInfo, -1)
                    Return returnCode
                End If
                ' The server sends the identifier as text in the data field. For example, "12"
                ' becomes 12 and is used for FETCH and DESTROY; a value that converts to 0 or less
                ' is rejected before any fetch.
                queryIdentifier = TextUtils.ConvertToInt(sqlServicePacket.GetResponseField(SqlServicePacket.ResponseFields.SqlServiceData))
                If queryIdentifier <= 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid query identifier value (", queryIdentifier, ")", _
                                "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                    Return returnCode
                End If

                ' _recordCount is passed ByRef, so this fetch overwrites the shared count even
                ' though no queue is built here.
                If ProcessFetchRequest(device, connectionBuilder, queryIdentifier, fetchData, fieldNames, _recordCount) <> ErrorCodes.NO_ERROR Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed fetching data for query identifier (", queryIdentifier, ")", _
                                "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                Else
                    retrievedValue = fetchData
                    returnCode = ErrorCodes.NO_ERROR
                End If
                ' DESTROY is sent after the fetch whether the fetch succeeded or not. Its failure
                ' is only logged and falls through to the final Return, so the fetch result
                ' decides returnCode.
                If ProcessDestroyRequest(device, connectionBuilder, queryIdentifier) = ErrorCodes.NO_ERROR Then
                    Return returnCode
                End If
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed processing destroy rewuest for query identifier (", queryIdentifier, ")", _
                            "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Case ErrorCodes.GENERAL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing sqlservice request packet", 0, _errorInfo, -1)
        End Select

        Return returnCode

    End Function

    ''' <summary>
    ''' Opens a reader. It resets the shared reader state, runs the query, keeps the query
    ''' identifier and fetches the first batch into _firstRow. NO_ERROR comes back both when data
    ''' arrived (_hasRows True) and when the query had no data (identifier already destroyed,
    ''' _hasRows False), so callers must check HasRows.
    ''' </summary>
    Public Function ExecuteReader(ByRef device As Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder, _
                    ByVal sql As String, ByRef fieldDefinition As SqlFieldDefinition) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim sqlServicePacket As SqlServicePacket
        Dim sqlServiceRequest As String = ""
        Dim sqlServiceResponse As String = ""
        Dim fieldDefinitionList As String = ""
        Dim fieldNames As String = ""
        Dim requestResult As Integer = ErrorCodes.GENERAL_ERROR_CODE

        If device Is Nothing Or connectionBuilder Is Nothing Or sql Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket = New SqlServicePacket

        ' Clears every field a previous reader on this instance may have left behind. _createQueue
        ' is set True so the first GetNextRow builds a fresh queue.
        _hasRows = False
        _firstRow = ""
        _queue = Nothing
        _createQueue = True
        _getNextRecordFromQueue = False
        _firstRowProcessed = False
        _cancelQuery = False
        ' Stored before the request is built. It may be replaced by SetFieldDefinition after the
        ' first fetch.
        _fieldDefinition = fieldDefinition

        If BuildFieldDefinition(fieldDefinition, fieldDefinitionList) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Build field type definition field failed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceCommand, sql.Trim)
        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceData, fieldDefinitionList.Trim)
        SetProtocolVersion(connectionBuilder.ProtocolVersion)

        If sqlServicePacket.BuildRequestPacket(_protocolVersion, sqlServiceRequest, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        requestResult = ProcessRequest(device, connectionBuilder.ReadTimeout, sqlServiceRequest, sqlServiceResponse)

        Select Case requestResult
            Case ErrorCodes.CANCEL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Verbose, "Execution cancelled", 0, Nothing, -1)
                Return -1
            Case ErrorCodes.SQL_NO_MORE_DATA
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Not expecting 'no more data' error from sql service", 0, _errorInfo, -1)
                Return returnCode
            Case ErrorCodes.NO_ERROR
                If sqlServicePacket.BreakOutResponsePacket(_protocolVersion, sqlServiceResponse, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed breaking out sql service response packet", 0, _errorInfo, -1)
                    Return returnCode
                End If
                ' Kept in a field rather than a local, because GetNextRow and CloseReader need it
                ' after this method returns.
                _sqlQueryId = TextUtils.ConvertToInt(sqlServicePacket.GetResponseField(SqlServicePacket.ResponseFields.SqlServiceData))
                If _sqlQueryId <= 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid query identifier value (", _sqlQueryId, ")", _
                                "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                    Return returnCode
                End If

                'Get the first row of data if any...
                Select Case ProcessFetchRequest(device, connectionBuilder, _sqlQueryId, _firstRow, fieldNames, _recordCount)
                    ' No data at all: the identifier is released right away and NO_ERROR is
                    ' returned with _hasRows still False, so GetNextRow will log and return
                    ' Nothing.
                    Case ErrorCodes.SQL_NO_MORE_DATA
                        ProcessDestroyRequest(device, connectionBuilder, _sqlQueryId)
                        Return ErrorCodes.NO_ERROR
                    Case ErrorCodes.GENERAL_ERROR_CODE
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed fetching data for query identifier (", _sqlQueryId, ")", _
                                    "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                        ProcessDestroyRequest(device, connectionBuilder, _sqlQueryId)
                        Return returnCode
                    Case ErrorCodes.CANCEL_ERROR_CODE
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Verbose, "Execution cancelled", 0, Nothing, -1)
                        ProcessDestroyRequest(device, connectionBuilder, _sqlQueryId)
                        Return -1
                    Case ErrorCodes.NO_ERROR
                        ' If the caller gave no columns, the server's field-name list from this
                        ' first fetch sets the layout, with every column treated as a string.
                        If _fieldDefinition Is Nothing OrElse _fieldDefinition.FieldCount = 0 Then
                            SetFieldDefinition(fieldNames)
                        End If
                        ' This is the only place _hasRows becomes True.
                        _hasRows = True
                        Return ErrorCodes.NO_ERROR
                End Select

                Return returnCode

            Case ErrorCodes.GENERAL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing sqlservice request packet", 0, _errorInfo, -1)
        End Select

        Return returnCode

    End Function

    ''' <summary>
    ''' Returns the next record, or Nothing at end of data, on failure or on cancel. Sources are
    ''' tried in order: the buffered first row, then queued records, then a new FETCH. Example at
    ''' V15 with a first fetch of _recordCount 3: call 1 splits the batch and returns record 1.
    ''' Calls 2 and 3 dequeue. Call 4 finds the queue empty and fetches the next batch. Below V15,
    ''' each call after the first does its own FETCH and wraps the whole data string as one record.
    ''' </summary>
    Public Function GetNextRow(ByRef device As Device, ByVal connectionBuilder As SqlServiceConnectionStringBuilder) As SqlServiceRecord

        Dim sqlServiceRow As String = ""
        Dim sqlServiceData As String = ""

        ' Sets the default result for any path that reaches End Function without a Return.
        GetNextRow = Nothing

        If device Is Nothing Or connectionBuilder Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return Nothing
        End If

        If _hasRows = False Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "No reader rows available", 0, _errorInfo, -1)
            Return Nothing
        End If

        ' The first row is still pending from ExecuteReader. At V15 and above it is split into the
        ' queue and the first queued record is returned.
        If _firstRow.Length > 0 Then
            If _protocolVersion.Version >= ProtocolVersion.SupportedVersions.V15 Then
                CreateQueue(_firstRow)
                GetNextRow = GetRecordFromQueue()
            Else
                GetNextRow = New SqlServiceRecord(_fieldDefinition, _firstRow)
            End If

            ' Emptying _firstRow sends later calls to the queue-or-fetch branch.
            _firstRow = ""
            _firstRowProcessed = True
        Else
            ' A cancel stops reading only here; the buffered first row above is still returned.
            If _cancelQuery Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Verbose, "Execution cancelled", 0, Nothing, -1)
                Return Nothing
            Else
                ' Reached when ExecuteReader's first fetch succeeded but returned an empty data
                ' string. A single record is built from that empty data and returned once.
                If _firstRow.Length = 0 And _firstRowProcessed = False Then
                    Dim newSqlServiceRecord As SqlServiceRecord
                    newSqlServiceRecord = New SqlServiceRecord(_fieldDefinition, _firstRow)
                    _firstRowProcessed = True
                    Return newSqlServiceRecord
                Else
                    sqlServiceData = ""

                    ' At V15 and above, the queue is used while it still holds records. Once it is
                    ' empty, _createQueue is set True so the coming fetch's batch replaces it.
                    If _protocolVersion.Version >= ProtocolVersion.SupportedVersions.V15 Then
                        If _queue IsNot Nothing AndAlso _queue.Count > 0 Then
                            _getNextRecordFromQueue = True
                        Else
                            _getNextRecordFromQueue = False
                            _createQueue = True
                        End If
                    Else
                        _getNextRecordFromQueue = False
                    End If

                    ' A FETCH is sent only when no queued record is available.
                    If _getNextRecordFromQueue = False Then
                        Select Case ProcessFetchRequest(device, connectionBuilder, _sqlQueryId, sqlServiceData, sqlServiceRow, _recordCount)
                            Case ErrorCodes.CANCEL_ERROR_CODE
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Verbose, "Execution cancelled", 0, Nothing, -1)
                                Return Nothing
                            ' End of data: the identifier is destroyed and _hasRows is cleared.
                            ' Later calls then log and return Nothing, and CloseReader sends no
                            ' second DESTROY.
                            Case ErrorCodes.SQL_NO_MORE_DATA
                                If ProcessDestroyRequest(device, connectionBuilder, _sqlQueryId) <> ErrorCodes.NO_ERROR Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed destroying database connection", 0, _errorInfo, -1)
                                End If
                                _hasRows = False
                                Return Nothing
                            ' _hasRows is also cleared on failure, so CloseReader sends no DESTROY
                            ' for this identifier.
                            Case ErrorCodes.GENERAL_ERROR_CODE
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting next record from sql service", 0, _errorInfo, -1)
                                _hasRows = False
                                Return Nothing
                            Case ErrorCodes.NO_ERROR
                                'Fill our queue and return the next record...
                                If _protocolVersion.Version >= ProtocolVersion.SupportedVersions.V15 Then
                                    CreateQueue(sqlServiceData)
                                    Return GetRecordFromQueue()
                                Else
                                    Return New SqlServiceRecord(_fieldDefinition, sqlServiceData)
                                End If
                        End Select
                    Else
                        Return GetRecordFromQueue()
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Dequeues one record and wraps it with _fieldDefinition. It returns Nothing when the queue is
    ''' missing or empty; in the empty case it also flags the queue for rebuilding.
    ''' </summary>
    Private Function GetRecordFromQueue() As SqlServiceRecord

        GetRecordFromQueue = Nothing

        If _queue IsNot Nothing Then
            If _queue.Count > 0 Then
                Return (New SqlServiceRecord(_fieldDefinition, _queue.Dequeue))
            Else
                _createQueue = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Splits a batch on the character with code 29 and enqueues the first _recordCount pieces. The
    ''' batch must split into at least _recordCount pieces. Example: a batch of three pieces with
    ''' _recordCount 2 queues only the first two. A count of 0 leaves the queue empty, so the caller
    ''' gets Nothing.
    ''' </summary>
    Private Sub CreateQueue(ByVal row As String)

        Dim recordNumber As Integer = 0

        If _createQueue = True Then
            ' _recordCount serves as the initial capacity, since exactly that many items are
            ' enqueued.
            _queue = New Queue(_recordCount)
            _records = TextUtils.BreakoutListOfFieldValues(row, Convert.ToChar(29S))

            For recordNumber = 0 To _recordCount - 1
                _queue.Enqueue(_records(recordNumber))
            Next

            ' Blocks a second call from replacing records that have not been read yet.
            _createQueue = False
        End If

    End Sub

    ''' <summary>
    ''' Sends DESTROY only while a reader is still open, meaning _hasRows is True and the identifier
    ''' is positive. After GetNextRow reached end of data or failed, nothing is sent. A failed
    ''' DESTROY is only logged.
    ''' </summary>
    Public Sub CloseReader(ByVal device As Device, ByVal connectionBuilder As SqlServiceConnectionStringBuilder)

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE


        If device Is Nothing Or connectionBuilder Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return
        End If

        If _hasRows = True And _sqlQueryId > 0 Then
            returnCode = ProcessDestroyRequest(device, connectionBuilder, _sqlQueryId)
            If returnCode <> ErrorCodes.NO_ERROR Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed closing reader", 0, _errorInfo, -1)
            End If
        End If

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns a copy, so callers cannot change the instance's own error record.
    ''' </summary>
    ReadOnly Property ErrorInformation As Common.ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                ErrorInformation = New ErrorInfo
            Else
                ErrorInformation = _errorInfo.GetCopy
            End If
        End Get
    End Property

    ReadOnly Property HasRows As Boolean
        Get
            Return _hasRows
        End Get
    End Property

    ''' <summary>
    ''' The setter stores the flag and sets Cancel to True on the current RequestHandler. When that
    ''' handler reports TERMINATED, ProcessRequest turns it into CANCEL_ERROR_CODE. ExecuteReader
    ''' resets the flag at its start.
    ''' </summary>
    Property CancelQuery As Boolean
        Get
            Return _cancelQuery
        End Get
        Set(value As Boolean)
            _cancelQuery = value

            If _process IsNot Nothing Then
                _process.Cancel = True
            End If
        End Set
    End Property

    ReadOnly Property GetFieldDefinition As SqlFieldDefinition
        Get
            Return _fieldDefinition
        End Get
    End Property

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Maps the builder's version constant to a protocol version: VERSION_4_0 gives V7, 3_9 gives
    ''' V6, 3_8 gives V5, 3_7 gives V4 and 3_6 gives V3. Any other value, including an unrecognised
    ''' one, gives V15, which switches GetNextRow to multi-record batches.
    ''' </summary>
    Private Sub SetProtocolVersion(ByVal version As Integer)

        Select Case version

            Case ApplicationConstants.SqlServiceConstants.VERSION_4_0

                _protocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.V7)

            Case ApplicationConstants.SqlServiceConstants.VERSION_3_9

                _protocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.V6)

            Case ApplicationConstants.SqlServiceConstants.VERSION_3_8

                _protocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.V5)

            Case ApplicationConstants.SqlServiceConstants.VERSION_3_7

                _protocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.V4)

            Case ApplicationConstants.SqlServiceConstants.VERSION_3_6

                _protocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.V3)

            Case Else

                _protocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.V15)

        End Select

    End Sub

    ''' <summary>
    ''' Builds a layout from a colon-separated name list; every field is a string with a max length
    ''' of 1. Example: "id:name" gives two string fields. An empty list gives an empty definition.
    ''' Nothing is logged and leaves _fieldDefinition unchanged.
    ''' </summary>
    Private Sub SetFieldDefinition(ByVal fieldNameList As String)

        Dim fieldName() As String
        Dim i As Integer = 0

        If fieldNameList Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return
        End If

        _fieldDefinition = New SqlFieldDefinition

        If fieldNameList.Length > 0 Then
            fieldName = TextUtils.BreakoutListOfFieldValues(fieldNameList, ":")

            For i = 0 To fieldName.Length - 1
                _fieldDefinition.AddField(fieldName(i), SqlFieldDefinition.FieldType.FieldTypeString, 1)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Turns a field definition into the colon-separated type list sent as request data. For
    ''' example, an Integer field then a Double field give "&lt;int&gt;:&lt;double&gt;". Nothing
    ''' gives an empty string and NO_ERROR. An unknown type returns GENERAL_ERROR_CODE and leaves
    ''' builtField unchanged.
    ''' </summary>
    Private Function BuildFieldDefinition(ByRef fieldDefinition As SqlFieldDefinition, ByRef builtField As String) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim sqlFieldDefinitionData As Text.StringBuilder
        Dim fieldIndex As Integer = 0
        Dim exitLoop As Boolean = False

        If fieldDefinition Is Nothing Then
            builtField = ""
            returnCode = ErrorCodes.NO_ERROR
        Else
            sqlFieldDefinitionData = New Text.StringBuilder("")

            For fieldIndex = 0 To fieldDefinition.FieldCount - 1
                If exitLoop = False Then
                    Select Case fieldDefinition.GetFieldType(fieldIndex)
                        Case SqlFieldDefinition.FieldType.FieldTypeChar
                            sqlFieldDefinitionData.Append("<char>")

                        Case SqlFieldDefinition.FieldType.FieldTypeInteger
                            sqlFieldDefinitionData.Append("<int>")

                        Case SqlFieldDefinition.FieldType.FieldTypeLong
                            sqlFieldDefinitionData.Append("<bigint>")

                        Case SqlFieldDefinition.FieldType.FieldTypeString
                            ' String and binary fields carry their max length inside the tag, put
                            ' together by TextUtils.Concatenate.
                            sqlFieldDefinitionData.Append(TextUtils.Concatenate("<varchar", fieldDefinition.GetFieldMaxLength(fieldIndex), ">", _
                                    "", "", "", "", "", "", "", "", "", "", "", ""))

                        Case SqlFieldDefinition.FieldType.FieldTypeDouble
                            sqlFieldDefinitionData.Append("<double>")

                        Case SqlFieldDefinition.FieldType.FieldGuid
                            sqlFieldDefinitionData.Append("<uniqueidentifier>")

                        Case SqlFieldDefinition.FieldType.FieldBinary
                            sqlFieldDefinitionData.Append(TextUtils.Concatenate("<varbinary", fieldDefinition.GetFieldMaxLength(fieldIndex), ">", _
                                    "", "", "", "", "", "", "", "", "", "", "", ""))

                        Case Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Unknown field type for index (", fieldIndex, _
                                        ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                            ' Exit Select leaves only the Select, so this flag turns the remaining
                            ' loop passes into no-ops and keeps the partial text from being
                            ' returned.
                            exitLoop = True
                            Exit Select
                    End Select

                    If exitLoop = False Then
                        ' A separator goes between fields only, so nothing trails the last one.
                        If fieldIndex < fieldDefinition.FieldCount - 1 Then
                            sqlFieldDefinitionData.Append(":")
                        End If
                    End If
                End If
            Next

            If exitLoop = False Then
                builtField = sqlFieldDefinitionData.ToString
                returnCode = ErrorCodes.NO_ERROR
            End If
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Wraps an SQL service payload in a PayRouterPacket and sends it through a new RequestHandler.
    ''' The outcome maps as follows: TERMINATED gives CANCEL_ERROR_CODE; a RESPONSE packet with
    ''' error code 22700 gives SQL_NO_MORE_DATA; an SQL_SERVICE packet gives NO_ERROR and fills
    ''' responsePayload; anything else gives GENERAL_ERROR_CODE.
    ''' </summary>
    Private Function ProcessRequest(ByRef device As Device, ByVal readTimeout As Integer, ByVal requestPayload As String, _
                    ByRef responsePayload As String) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim protocolParameters As PayRouterProtocolParameters = New PayRouterProtocolParameters
        Dim payRouterProtocol As PayRouterProtocol
        Dim payRouterPacket As PayRouterPacket = New PayRouterPacket
        Dim request As String = ""
        Dim response As String = ""

        If device Is Nothing Or requestPayload Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        ' A fresh handler for each request lets CancelQuery reach the request now in flight.
        _process = New RequestHandler

        ' A timeout of zero or less keeps the default timeout of PayRouterProtocolParameters.
        If readTimeout > 0 Then
            protocolParameters.ReadPacketTimeout = readTimeout
        End If
        payRouterProtocol = New PayRouterProtocol(device, protocolParameters)

        payRouterPacket.ClientId = ""
        payRouterPacket.Direction = PayRouterPacket.PacketDirection.TERMINAL_PACKET
        payRouterPacket.MerchantId = ""
        payRouterPacket.Type = PayRouterPacket.PacketType.SQL_SERVICE
        ' The length is counted in characters of the payload string.
        payRouterPacket.PayloadLength = requestPayload.Length
        payRouterPacket.ProtocolVersion = _protocolVersion.ToString
        payRouterPacket.PayLoad = requestPayload

        If payRouterPacket.BuildPacket(request) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        ' PROCESSING counts as failure. Only COMPLETED falls through to unpacking the response.
        Select Case _process.HandleRequest(payRouterProtocol, request, response, False)
            Case RequestHandler.RequestHandlerReturnCodes.TERMINATED
                Return ErrorCodes.CANCEL_ERROR_CODE
            Case RequestHandler.RequestHandlerReturnCodes.PROCESSING
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed process sql service request", 0, _errorInfo, -1)
                Return returnCode
            Case RequestHandler.RequestHandlerReturnCodes.COMPLETED
            Case Else
                Return returnCode
        End Select

        If payRouterPacket.BreakPacket(response) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed breaking payrouter reqsponse packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        Select Case payRouterPacket.Type
            Case PayRouterPacket.PacketType.RESPONSE
                ' Any other error code in a RESPONSE packet is logged and returns
                ' GENERAL_ERROR_CODE.
                If payRouterPacket.PayRouterErrorCode = 22700 Then
                    returnCode = ErrorCodes.SQL_NO_MORE_DATA
                Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Error processing request", 0, _errorInfo, -1)
                End If
                Return returnCode

            Case PayRouterPacket.PacketType.DISCONNECT
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Connection terminated by server", 0, _errorInfo, -1)
                Return returnCode

            Case PayRouterPacket.PacketType.SQL_SERVICE
                responsePayload = payRouterPacket.PayLoad
                returnCode = ErrorCodes.NO_ERROR
                Return returnCode

        End Select

        ' Reached for packet types not handled above.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Received unexpected packet from server", 0, _errorInfo, -1)

        Return returnCode

    End Function

    ''' <summary>
    ''' Sends FETCH with the query identifier, using the current _protocolVersion. On success it
    ''' fills the data, the field-name list and the record count from the response. Both strings are
    ''' emptied first, so on failure the caller sees empty strings while recordCount keeps its old
    ''' value. CANCEL_ERROR_CODE and SQL_NO_MORE_DATA pass straight through to the caller.
    ''' </summary>
    Private Function ProcessFetchRequest(ByRef device As Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder, _
                    ByVal queryIdentifier As Integer, ByRef fetchedData As String, ByRef fieldNameList As String, ByRef recordCount As Integer) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim sqlServicePacket As SqlServicePacket
        Dim sqlServiceRequest As String = ""
        Dim sqlServiceResponse As String = ""

        If device Is Nothing Or connectionBuilder Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket = New SqlServicePacket

        fetchedData = ""
        fieldNameList = ""

        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceCommand, "FETCH")
        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceData, queryIdentifier)

        If sqlServicePacket.BuildRequestPacket(_protocolVersion, sqlServiceRequest, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        Select Case ProcessRequest(device, connectionBuilder.ReadTimeout, sqlServiceRequest, sqlServiceResponse)
            Case ErrorCodes.CANCEL_ERROR_CODE
                Return ErrorCodes.CANCEL_ERROR_CODE
            Case ErrorCodes.SQL_NO_MORE_DATA
                Return ErrorCodes.SQL_NO_MORE_DATA
            Case ErrorCodes.NO_ERROR
                If sqlServicePacket.BreakOutResponsePacket(_protocolVersion, sqlServiceResponse, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed breaking out sql service response packet", 0, _errorInfo, -1)
                    Return returnCode
                End If
                fetchedData = sqlServicePacket.GetResponseField(SqlServicePacket.ResponseFields.SqlServiceData)
                fieldNameList = sqlServicePacket.GetResponseField(SqlServicePacket.ResponseFields.SqlServiceFieldList)
                recordCount = TextUtils.ConvertToInt(sqlServicePacket.GetResponseField(SqlServicePacket.ResponseFields.RecordCount))
                Return ErrorCodes.NO_ERROR
            Case ErrorCodes.GENERAL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processsing sql servicr request", 0, _errorInfo, -1)
        End Select

        Return returnCode

    End Function

    ''' <summary>
    ''' Sends DESTROY to release a query identifier. Returns NO_ERROR on success and -1 if the
    ''' server reports no more data. Every other result, including a cancel, returns
    ''' GENERAL_ERROR_CODE.
    ''' </summary>
    Private Function ProcessDestroyRequest(ByRef device As Device, ByRef connectionBuilder As SqlServiceConnectionStringBuilder, _
                    ByVal queryIdentifier As Integer) As Integer

        Dim returnCode As Integer = ErrorCodes.GENERAL_ERROR_CODE
        Dim sqlServicePacket As SqlServicePacket
        Dim sqlServiceRequest As String = ""
        Dim sqlServiceResponse As String = ""

        If device Is Nothing Or connectionBuilder Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        sqlServicePacket = New SqlServicePacket

        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceCommand, "DESTROY")
        sqlServicePacket.AddRequestField(SqlServicePacket.RequestFields.SqlServiceData, queryIdentifier)

        If sqlServicePacket.BuildRequestPacket(_protocolVersion, sqlServiceRequest, connectionBuilder.Salt) <> ErrorCodes.NO_ERROR Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building sql service request packet", 0, _errorInfo, -1)
            Return returnCode
        End If

        Select Case ProcessRequest(device, connectionBuilder.ReadTimeout, sqlServiceRequest, sqlServiceResponse)
            Case ErrorCodes.SQL_NO_MORE_DATA
                Return -1

            Case ErrorCodes.NO_ERROR
                Return ErrorCodes.NO_ERROR

            Case ErrorCodes.GENERAL_ERROR_CODE
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processsing sql service request", 0, _errorInfo, -1)
        End Select

        Return returnCode

    End Function

#End Region

End Class
