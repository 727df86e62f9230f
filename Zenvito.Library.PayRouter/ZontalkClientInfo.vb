Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports System.Text

''' <summary>
''' Looks up a terminal's software-download client id and its stored row; the read-only properties
''' stay Nothing or 0 until GetZontalkClientInfo loads a record.
''' </summary>
Public Class ZontalkClientInfo
    ''' <summary>
    ''' Every ApplicationLog.Log call in this class receives this field, and ErrorInformation hands
    ''' out a copy of it, or a new ErrorInfo while it is Nothing.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Stays Nothing when the constructor receives Nothing, and both lookups test it first so that
    ''' no DatabaseAccessor is built without connection details.
    ''' </summary>
    Private _dbConnectioninfo As DatabaseConnectionInfo = Nothing
    Private _zontalkTerminalIdFound As Boolean = False
    ''' <summary>
    ''' This field and the ones below up to _hostName are assigned together, only inside
    ''' GetZontalkClientInfo, and only after a row has been read; until then the strings are
    ''' Nothing.
    ''' </summary>
    Private _terminalPtId As String
    Private _serialNumber As String
    Private _dateAndTime As String
    Private _zontalkTerminalId As String
    Private _applicationName As String
    Private _platformName As String
    Private _epromId As String
    Private _relTitle As String
    Private _cfgTitle As String
    Private _commEngine As String
    Private _contactlessVersion As String
    Private _applicationVersion As String
    ''' <summary>
    ''' Read with GetIntegerValue rather than GetStringValue, so it stays 0, not Nothing, until a
    ''' record has been loaded.
    ''' </summary>
    Private _fet As Integer
    Private _vrks As String
    Private _emvVersion As String
    ''' <summary>
    ''' Like _fet, this is an integer column and reads as 0 before any successful load.
    ''' </summary>
    Private _countryCode As Integer
    Private _acquirerCode As String
    Private _prMerchantId As String
    Private _prClientId As String
    Private _connectionType As String
    Private _connectionInfo As String
    Private _lastAuthTime As String
    Private _lastBatchTime As String
    Private _hostName As String

    ''' <summary>
    ''' A Nothing argument is only logged; the object is still built, and both lookups then return
    ''' status 1 without touching the database.
    ''' </summary>
    Public Sub New(ByRef dbConnectionInfo As DatabaseConnectionInfo)

        ' Exit Sub skips the assignment below, which leaves _dbConnectioninfo as Nothing for the
        ' lifetime of the object.
        If dbConnectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If
        _dbConnectioninfo = dbConnectionInfo
    End Sub


    ''' <summary>
    ''' Resolves the id under which a terminal is stored in ZontalkClients, trying three keys in
    ''' order: terminalId itself, then merchantName-clientName, then clientName alone.
    ''' </summary>
    Public Function GetZontalkTerminalId(ByVal terminalId As String, ByVal clientName As String, ByVal merchantName As String, ByRef zontalkTerminalId As String, Optional ByVal prMerchantId As String = "") As Integer

        ' The returned status reflects only whether the database connection succeeded, not whether
        ' an id was found; zontalkTerminalId is left unchanged when no key matches.
        Dim status As Integer = 1
        ' One field definition serves all three queries: it supplies the select list and tells
        ' ExecuteScaler how to read the single returned value.
        Dim terminalIdField As New SqlFieldDefinition
        ' A fresh StringBuilder is created before each fallback query, because appending to this
        ' one would concatenate the new SQL onto the previous statement.
        Dim query As New StringBuilder("")
        ' Starts empty, and every branch below treats an empty result as "no row matched", so
        ' Length = 0 is the only not-found signal used.
        Dim fieldValue As String = ""
        ' Holds the candidate key of the fallback in progress, so that the same string can be
        ' copied to the output when that query returns a value.
        Dim zontalkClientId As String
        ' Replaced by a new collection before each fallback, so the next query carries only its
        ' own key bound to @value1.
        Dim queryParameters As New QueryParameters

        If _dbConnectioninfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "DbConnectionInfo object is nothing", 0, _errorInfo, -1)
            Return status
        End If

        Dim db As New DatabaseAccessor(_dbConnectioninfo, False)
        ' Connect returning 0 is the only thing that moves status from 1 to 0.
        If db.Connect <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Failed connecting todatabase", 0, _errorInfo, -1)
        Else
            status = 0
        End If

        ' The selected column is declared as a string of length 96 for the scalar read.
        terminalIdField.AddField("ZontalkTerminalId", SqlFieldDefinition.FieldType.FieldString, 96)

        ' Only an eight-digit numeric terminalId starts a lookup; any other value skips every
        ' query, including the name-based fallbacks.
        If terminalId.Length = 8 AndAlso
           TextUtils.IsNumeric(terminalId) Then

            ' For ids starting with six zeros the match also requires ApplicationName to equal
            ' prMerchantId, and only the row with the latest DateAndTime is taken.
            If (terminalId.StartsWith("000000")) Then
                ' The terminal id is bound as a parameter rather than spliced into the SQL text,
                ' as are all other values in this class.
                queryParameters.AddParameter("@value1", SqlFieldDefinition.FieldType.FieldString, terminalId, False)
                ' When the optional argument is omitted, the empty default is what gets compared
                ' with ApplicationName.
                queryParameters.AddParameter("@value2", SqlFieldDefinition.FieldType.FieldString, prMerchantId, False)

                query.Append("SELECT  TOP 1 ")
                query.Append(terminalIdField.GetFieldList())
                query.Append(" FROM ")
                ' The physical table name comes from the connection info applied to the logical
                ' ZontalkClients name, so every query here targets the same table.
                query.Append(_dbConnectioninfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.ZontalkClients)))
                query.Append(" WHERE ")
                query.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ZontalkTerminalId))
                query.Append("=@value1")
                query.Append(" AND ")
                query.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ApplicationName))
                query.Append("=@value2")
                query.Append(" ORDER BY  ")
                query.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.DateAndTime))
                query.Append(" DESC  ")
            Else
                ' Ids without the six-zero prefix are matched on ZontalkTerminalId alone, with no
                ' merchant condition and no ordering.
                queryParameters.AddParameter("@value1", SqlFieldDefinition.FieldType.FieldString, terminalId, False)

                query.Append("SELECT ")
                query.Append(terminalIdField.GetFieldList())
                query.Append(" FROM ")
                query.Append(_dbConnectioninfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.ZontalkClients)))
                query.Append(" WHERE ")
                query.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ZontalkTerminalId))
                query.Append("=@value1")
            End If

            ' A failed query ends the search here; the name-based keys are tried only after a
            ' query that succeeded and returned an empty value.
            If db.ExecuteScaler(query.ToString, fieldValue, terminalIdField, queryParameters) <> 0 Then
                ' The same message text is logged for each of the three queries, so the log entry
                ' alone does not show which key was being tried.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Record object is nothing", 0, _errorInfo, -1)

            Else
                ' For example, terminalId "12345678" with no stored row leaves fieldValue as "",
                ' so the merchant-client key is tried next; prMerchantId plays no part in either
                ' fallback.
                If fieldValue.Length = 0 Then
                        query = New StringBuilder()
                        ' For merchant "M1" and client "C7", the key tried is "M1-C7".
                        zontalkClientId = merchantName + "-" + clientName
                        ' A new parameter collection is built so that @value1 now carries the
                        ' combined key instead of the terminal id.
                        queryParameters = New QueryParameters
                        queryParameters.AddParameter("@value1", SqlFieldDefinition.FieldType.FieldString, zontalkClientId, False)

                        query.Append("SELECT ")
                        query.Append(terminalIdField.GetFieldList())
                        query.Append(" FROM ")
                        query.Append(_dbConnectioninfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.ZontalkClients)))
                        query.Append(" WHERE ")
                        query.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ZontalkTerminalId))
                        query.Append("=@value1")

                        ' fieldValue is passed again, so a hit here overwrites the empty string
                        ' left by the first query.
                        If db.ExecuteScaler(query.ToString, fieldValue, terminalIdField, queryParameters) <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Record object is nothing", 0, _errorInfo, -1)

                        Else
                            ' For client "C7", this last fallback searches for the bare "C7" once
                            ' "M1-C7" has also come back empty.
                            If fieldValue.Length = 0 Then
                                query = New StringBuilder()
                                ' An empty clientName still runs this query, with an empty key.
                                zontalkClientId = clientName
                                queryParameters = New QueryParameters
                                queryParameters.AddParameter("@value1", SqlFieldDefinition.FieldType.FieldString, zontalkClientId, False)

                                query.Append("SELECT ")
                                query.Append(terminalIdField.GetFieldList())
                                query.Append(" FROM ")
                                query.Append(_dbConnectioninfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.ZontalkClients)))
                                query.Append(" WHERE ")
                                query.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ZontalkTerminalId))
                                query.Append("=@value1")

                                ' This is the final attempt; when it fails, the error is only
                                ' logged and the output keeps whatever the caller passed in.
                                If db.ExecuteScaler(query.ToString, fieldValue, terminalIdField, queryParameters) <> 0 Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Record object is nothing", 0, _errorInfo, -1)

                                Else
                                    ' A non-empty value is the only condition for a match here;
                                    ' the value itself is not copied, because it equals the key
                                    ' that was searched for.
                                    If fieldValue.Length <> 0 Then
                                        ' The output is the key that was searched for, taken as
                                        ' found because the WHERE clause matches the same column
                                        ' that is selected.
                                        zontalkTerminalId = zontalkClientId
                                    End If
                                End If
                            Else
                                ' The merchant-client key matched, so for "M1" and "C7" the output
                                ' becomes "M1-C7".
                                zontalkTerminalId = zontalkClientId
                            End If
                        End If
                Else
                    ' A direct hit returns the caller's terminalId itself; the selected value is
                    ' the same string, because the WHERE clause compares that very column.
                    zontalkTerminalId = terminalId
                End If
            End If
        End If
        ' Disconnect runs on every path past the connection attempt, including when Connect
        ' failed.
        db.Disconnect()
        ' Since the output is ByRef and left untouched on a miss, a caller that presets it to an
        ' empty string can detect a miss by the value staying empty.
        Return status
    End Function

    ''' <summary>
    ''' Loads the newest ZontalkClients row for the id into this object's fields and returns 0 only
    ''' when a row was loaded.
    ''' </summary>
    Public Function GetZontalkClientInfo(ByVal zontalkTerminalId As String) As Integer
        ' Only the branch that actually copies a record sets this to 0; a failed query and an
        ' empty result both return 1.
        Dim status As Integer = 1
        Dim reader As IDatabaseReader = Nothing
        Dim record As DatabaseRecord = Nothing
        Dim query As New StringBuilder("")

        Dim queryParameters As New QueryParameters

        If _dbConnectioninfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "DbConnectionInfo object is nothing", 0, _errorInfo, -1)
            Return status
        End If

        ' A new accessor is created and connected on every call, so nothing is kept open between
        ' lookups.
        Dim db As New DatabaseAccessor(_dbConnectioninfo, False)
        If db.Connect <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Failed connecting todatabase", 0, _errorInfo, -1)
            ' This early return skips Disconnect, unlike the paths below.
            Return status
        End If

        ' The full table definition supplies both the select list and the column layout the reader
        ' uses, so the field names read below must be present in it.
        Dim resultTable As SqlFieldDefinition = PayRouterDatabaseTables.GetTableDefinition(PayRouterDatabaseTables.DatabaseTable.ZontalkClients)

        ' The id is expected in its resolved form, such as the output of GetZontalkTerminalId,
        ' since it is compared only with the ZontalkTerminalId column.
        queryParameters.AddParameter("@value1", SqlFieldDefinition.FieldType.FieldString, zontalkTerminalId, False)

        query.Append("SELECT ")
        query.Append(resultTable.GetFieldList)
        query.Append(" FROM ")
        query.Append(_dbConnectioninfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.ZontalkClients)))
        query.Append(" WHERE ")
        query.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ZontalkTerminalId))
        query.Append("=@value1")
        query.Append(" ORDER BY ")
        query.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.DateAndTime))
        ' Sorting by DateAndTime descending and reading a single record makes the most recent row
        ' win when an id has several.
        query.Append(" DESC")

        ' The reader is taken from the accessor after Connect has succeeded.
        reader = db.GetDatabaseReader()
        ' ExecuteReader returns 0 on success; any other value is logged together with the id and
        ' leaves status at 1.
        If reader.ExecuteReader(query.ToString, False, resultTable, queryParameters) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, TextUtils.Concatenate("Failed getting client record for ZontalkTerminalId=", zontalkTerminalId, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else
            ' When no row is found, or the query fails, the fields keep the values from any
            ' earlier successful call.
            If Not reader.HaveRecords Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, TextUtils.Concatenate("No client record found for ZontalkTerminalId=", zontalkTerminalId, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Else
                ' Only the first record is read; because of the descending sort, that is the row
                ' with the latest DateAndTime.
                record = reader.GetRecord()
                ' Each column is looked up by the name that PayRouterDatabaseFields gives it, so a
                ' renamed field enum or column breaks the read here rather than in the query.
                _terminalPtId = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TerminalPtid))
                _serialNumber = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SerialNumber))
                _dateAndTime = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.DateAndTime))
                _applicationName = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ApplicationName))
                _platformName = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PlatFormName))
                _epromId = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.EpRomId))
                _relTitle = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.RelTitle))
                _cfgTitle = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CfgTitle))
                _commEngine = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CommEngine))
                _contactlessVersion = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ContactlessVersion))
                _applicationVersion = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ApplicationVersion))
                ' FET and CountryCode are the only columns read as integers; every other column is
                ' read as a string, including the time values.
                _fet = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FET))
                _vrks = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.VRKs))
                _emvVersion = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.EMVVersion))
                _countryCode = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CountryCode))
                _acquirerCode = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AcquirerCode))
                ' This is the stored PrMerchantId column, which is separate from the
                ' ApplicationName column that GetZontalkTerminalId compares with its prMerchantId
                ' argument.
                _prMerchantId = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PrMerchantId))
                _prClientId = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PrClientId))
                _connectionType = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ConnectionType))
                _connectionInfo = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ConnectionInfo))
                _lastAuthTime = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LastAuthTime))
                _lastBatchTime = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LastBatchTime))
                _hostName = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Hostname))
                ' Set only after every field has been assigned, so a return value of 0 means that
                ' all properties describe the same row.
                status = 0
            End If
            ' The reader is closed only when the query executed; after a failed ExecuteReader it
            ' is left open.
            reader.CloseReader()
        End If


        ' Runs after the reader is closed when the query executed, and also after a failed
        ' ExecuteReader.
        db.Disconnect()
        Return status
    End Function

    ''' <summary>
    ''' Returns a copy so callers cannot change the stored ErrorInfo, and a new empty ErrorInfo
    ''' while none has been set.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each getter below simply returns the stored field, so after a failed GetZontalkClientInfo
    ''' call the values still describe the last row that was loaded, or are Nothing/0 if none ever
    ''' was.
    ''' </summary>
    Public ReadOnly Property TerminalPtid As String
        Get
            Return _terminalPtId
        End Get
    End Property
    Public ReadOnly Property SerialNumber As String
        Get
            Return _serialNumber
        End Get
    End Property
    Public ReadOnly Property DateAndTime As String
        Get
            Return _dateAndTime
        End Get
    End Property
    Public ReadOnly Property ApplicationName As String
        Get
            Return _applicationName
        End Get
    End Property
    Public ReadOnly Property PlatformName As String
        Get
            Return _platformName
        End Get
    End Property
    Public ReadOnly Property EpromId As String
        Get
            Return _epromId
        End Get
    End Property
    Public ReadOnly Property RelTitle As String
        Get
            Return _relTitle
        End Get
    End Property
    Public ReadOnly Property CfgTitle As String
        Get
            Return _cfgTitle
        End Get
    End Property
    Public ReadOnly Property CommEngine As String
        Get
            Return _commEngine
        End Get
    End Property
    Public ReadOnly Property ContactLessVersion As String
        Get
            Return _contactlessVersion
        End Get
    End Property
    Public ReadOnly Property ApplicationVersion As String
        Get
            Return _applicationVersion
        End Get
    End Property
    ''' <summary>
    ''' An integer property, so a missing load and a stored value of 0 look the same to callers.
    ''' </summary>
    Public ReadOnly Property FET As Integer
        Get
            Return _fet
        End Get
    End Property
    Public ReadOnly Property VRKs As String
        Get
            Return _vrks
        End Get
    End Property
    Public ReadOnly Property EMVVersion As String
        Get
            Return _emvVersion
        End Get
    End Property
    Public ReadOnly Property CountryCode As Integer
        Get
            Return _countryCode
        End Get
    End Property
    Public ReadOnly Property AcquirerCode As String
        Get
            Return _acquirerCode
        End Get
    End Property
    ''' <summary>
    ''' Returns the PrMerchantId column of the loaded row, not the prMerchantId argument that was
    ''' passed to GetZontalkTerminalId.
    ''' </summary>
    Public ReadOnly Property PRMerchantId As String
        Get
            Return _prMerchantId
        End Get
    End Property
    Public ReadOnly Property PRClientId As String
        Get
            Return _prClientId
        End Get
    End Property
    Public ReadOnly Property ConnectionType As String
        Get
            Return _connectionType
        End Get
    End Property
    Public ReadOnly Property ConnectionInfo As String
        Get
            Return _connectionInfo
        End Get
    End Property
    Public ReadOnly Property LastAuthTime As String
        Get
            Return _lastAuthTime
        End Get
    End Property
    Public ReadOnly Property LastBatchTime As String
        Get
            Return _lastBatchTime
        End Get
    End Property
    ''' <summary>
    ''' The last of the values filled from the record, read from the Hostname field.
    ''' </summary>
    Public ReadOnly Property HostName As String
        Get
            Return _hostName
        End Get
    End Property

End Class
