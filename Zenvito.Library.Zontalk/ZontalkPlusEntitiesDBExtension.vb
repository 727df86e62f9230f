' Loads Downloads rows into lists of DownloadsT and inserts or updates a single Downloads record.
' Both ReadDownloads overloads follow the same steps: connect, execute the query (the second
' overload binds three string parameters), and pass each record to ReadDownloadsRecord, which maps
' the columns and appends a new object. After that they close the reader and disconnect.
' AddUpdateRecord first runs the parameterised read to find an existing row with the same
' terminal, download type and app name. It then either modifies that row by EntryId or inserts a
' new row keyed at the current maximum EntryId plus one. Every function returns 0 on success and 1
' on failure, and logs each failure through ApplicationLog.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.COMDatabase

Public Module ZontalkPlusEntitiesDBExtension

    ''' <summary>
    ''' Copies EntryId, DownloadType, TMSTerminalID, AppName and DownloadId from the record into a
    ''' new DownloadsT and appends it to the caller's list. When the record is Nothing it logs the
    ''' problem, adds nothing and returns 1.
    ''' </summary>
    Public Function ReadDownloadsRecord(ByVal downloads As List(Of DownloadsT), _
                                    ByRef record As DatabaseRecord, _
                                    ByRef errorInfo As ErrorInfo) As Integer
        Dim iReturnValue As Integer = 1

        Dim downloadsObject As DownloadsT = New DownloadsT()
        If record Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, errorInfo, -1)
        Else

            downloadsObject.EntryId = _
                record.GetIntegerValue(ZontalkPlusDatabaseFields.GetFieldName _
                (ZontalkPlusDatabaseFields.DatabaseField.EntryId))

            downloadsObject.DownloadType = _
                record.GetStringValue(ZontalkPlusDatabaseFields.GetFieldName _
                (ZontalkPlusDatabaseFields.DatabaseField.DownloadType))
            downloadsObject.TMSTerminalID = _
                record.GetStringValue(ZontalkPlusDatabaseFields.GetFieldName _
                (ZontalkPlusDatabaseFields.DatabaseField.TMSTerminalID))

            downloadsObject.AppName = _
                record.GetStringValue(ZontalkPlusDatabaseFields.GetFieldName _
                (ZontalkPlusDatabaseFields.DatabaseField.AppName))

            downloadsObject.DownloadId = _
                record.GetIntegerValue(ZontalkPlusDatabaseFields.GetFieldName _
                (ZontalkPlusDatabaseFields.DatabaseField.DownloadId))

            downloads.Add(downloadsObject)
            iReturnValue = 0
        End If

        Return iReturnValue
    End Function

    ''' <summary>
    ''' The query text is executed as given, with no parameter binding, so it must not contain
    ''' placeholders.
    ''' </summary>
    Public Function ReadDownloads(ByVal downloads As List(Of DownloadsT), _
                      ByRef dbConnectionInfo As DatabaseConnectionInfo, _
                      ByRef errorInfo As ErrorInfo, ByVal query As String) As Integer
        Dim iReturnValue As Integer = 1

        Dim databaseAccessor As DatabaseAccessor = New DatabaseAccessor(dbConnectionInfo, False)
        Dim errorOccurred As Boolean = False
        Dim record As DatabaseRecord = Nothing
        Dim reader As IDatabaseReader
        Dim isEndOfRecords As Boolean = False
        Dim tableDefinition As SqlFieldDefinition

        tableDefinition = ZontalkPlusDatabaseTables.GetTableDefinition(ZontalkPlusDatabaseTables.DatabaseTable.Downloads)

        If dbConnectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, errorInfo, -1)
            errorOccurred = True
        ElseIf databaseAccessor.Connect <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to site manager database", 0, errorInfo, -1)
            errorOccurred = True

        Else
            reader = databaseAccessor.GetDatabaseReader()
            If reader Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Reader object is nothing", 0, errorInfo, -1)
                errorOccurred = True
            ElseIf reader.ExecuteReader(query, False, tableDefinition) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed executing reader. Sql=[", query, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, errorInfo, -1)
                errorOccurred = True

            Else
                ' Reading stops when GetRecord returns Nothing or when a record fails to be
                ' stored. Objects appended before a failure stay in the caller's list even though
                ' the function then returns 1.
                If reader.HaveRecords Then
                    While (Not isEndOfRecords) And (Not errorOccurred)
                        record = reader.GetRecord()
                        If (record Is Nothing) Then
                            isEndOfRecords = True
                        Else
                            If (ReadDownloadsRecord(downloads, record, errorInfo) <> 0) Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed storing Downloads_T record", 0, errorInfo, -1)
                                errorOccurred = True
                            End If
                        End If
                    End While
                End If
                ' The reader is closed only after ExecuteReader succeeds. Disconnect below runs
                ' whenever Connect succeeded, including when getting or executing the reader
                ' failed.
                reader.CloseReader()
            End If
            databaseAccessor.Disconnect()
        End If

        ' Any logged failure above leaves the return value at 1.
        If Not errorOccurred Then iReturnValue = 0

        Return iReturnValue
    End Function

    ''' <summary>
    ''' This overload does the same work as the one above, but binds sTMSTerminalId, sDownloadType
    ''' and sAppName as string parameters. The query must use exactly the placeholder names that
    ''' GetSelectDownloadsRecordQueryForTerminalDownloadType writes.
    ''' </summary>
    Public Function ReadDownloads(ByVal downloads As List(Of DownloadsT), _
                        ByRef dbConnectionInfo As DatabaseConnectionInfo, _
                        ByRef errorInfo As ErrorInfo, ByVal query As String, _
                        ByVal sTMSTerminalId As String, ByVal sDownloadType As String, _
                        ByVal sAppName As String) As Integer
        Dim iReturnValue As Integer = 1

        Dim databaseAccessor As DatabaseAccessor = New DatabaseAccessor(dbConnectionInfo, False)
        Dim errorOccurred As Boolean = False
        Dim record As DatabaseRecord = Nothing
        Dim reader As IDatabaseReader
        Dim isEndOfRecords As Boolean = False
        Dim tableDefinition As SqlFieldDefinition
        Dim queryParameters As QueryParameters
        tableDefinition = ZontalkPlusDatabaseTables.GetTableDefinition(ZontalkPlusDatabaseTables.DatabaseTable.Downloads)

        queryParameters = New QueryParameters()
        ' Parameter names must match the placeholders in the query text character for character,
        ' including the mixed-case @appName.
        queryParameters.AddParameter("@tmsterminalid", SqlFieldDefinition.FieldType.FieldTypeString, sTMSTerminalId, False)
        queryParameters.AddParameter("@downloadtype", SqlFieldDefinition.FieldType.FieldTypeString, sDownloadType, False)
        queryParameters.AddParameter("@appName", SqlFieldDefinition.FieldType.FieldTypeString, sAppName, False)

        If dbConnectionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, errorInfo, -1)
            errorOccurred = True
        ElseIf databaseAccessor.Connect <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to site manager database", 0, errorInfo, -1)
            errorOccurred = True

        Else
            reader = databaseAccessor.GetDatabaseReader()
            If reader Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Reader object is nothing", 0, errorInfo, -1)
                errorOccurred = True
            ElseIf reader.ExecuteReader(query, False, tableDefinition, queryParameters) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed executing reader. Sql=[", query, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, errorInfo, -1)
                errorOccurred = True

            Else
                If reader.HaveRecords Then
                    While (Not isEndOfRecords) And (Not errorOccurred)
                        record = reader.GetRecord()
                        If (record Is Nothing) Then
                            isEndOfRecords = True
                        Else
                            If (ReadDownloadsRecord(downloads, record, errorInfo) <> 0) Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed storing Downloads_T record", 0, errorInfo, -1)
                                errorOccurred = True
                            End If
                        End If
                    End While
                End If
                reader.CloseReader()
            End If
            databaseAccessor.Disconnect()
        End If

        If Not errorOccurred Then iReturnValue = 0

        Return iReturnValue
    End Function

    ''' <summary>
    ''' Decides between insert and update by looking up an existing row with the same TMSTerminalID,
    ''' DownloadType and AppName. It sets downloads.RecordStatus, and on the insert path it also
    ''' sets downloads.EntryId, so the caller's object is changed either way.
    ''' </summary>
    Public Function AddUpdateRecord(ByVal downloads As DownloadsT, _
                        ByRef dbConnectionInfo As DatabaseConnectionInfo, _
                        ByRef errorInfo As ErrorInfo) As Integer

        Dim iReturnValue As Integer = 1
        Dim nNewDownloadEntryId As Integer
        Dim tableDef As TTableFieldDef = New TTableFieldDef()
        Dim tableRecords(0) As TTableRecord

        Dim databaseAccessor As DatabaseAccessor
        Dim downloadsTableAccessor As TDbAccessor

        databaseAccessor = New DatabaseAccessor(dbConnectionInfo, False)
        downloadsTableAccessor = New TDbAccessor()

        Try
            Dim lstDownloads As List(Of DownloadsT) = New List(Of DownloadsT)

            'Perform query
            If ReadDownloads(lstDownloads, dbConnectionInfo, errorInfo, ZontalkPlusEntitiesExtension.GetSelectDownloadsRecordQueryForTerminalDownloadType(dbConnectionInfo), downloads.TMSTerminalID, downloads.DownloadType, downloads.AppName) <> 0 Then
                ' A failed lookup returns 1 straight away. The Finally block still runs and
                ' disconnects both accessors.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading Downloads_T record", 0, errorInfo, -1)
                Return iReturnValue
            End If
            ' The lookup query sorts by EntryId descending, so First is the matching row with the
            ' highest EntryId. For example, if rows 7 and 3 match, the object takes EntryId 7 and
            ' only row 7 is updated.
            If lstDownloads.Any Then
                downloads.EntryId = lstDownloads.First().EntryId
                downloads.RecordStatus = ZontalkPlusDatabaseTables.RecordStatus.Modified
            Else
                downloads.RecordStatus = ZontalkPlusDatabaseTables.RecordStatus.Added
            End If

            ' Fills tableDef, which both AddRecord and ModifyRecord take below.
            ZontalkPlusDatabaseTables.GetTableDefinition(tableDef, ZontalkPlusDatabaseTables.DatabaseTable.Downloads)

            ' Two connections are used: TDbAccessor performs the write, and DatabaseAccessor is
            ' used only to find the current maximum EntryId. The connection-failure logs here pass
            ' a fresh ErrorInfo rather than the caller's, and the function returns 1.
            If downloadsTableAccessor.ConnectToDatabase(dbConnectionInfo) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to SiteManager database", 0, New ErrorInfo(), -1)
            Else
                If downloads.RecordStatus = ZontalkPlusDatabaseTables.RecordStatus.Added Then
                    If databaseAccessor.Connect <> 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to database", 0, New ErrorInfo(), -1)
                        nNewDownloadEntryId = -1
                    Else
                        ' The new key is the current maximum plus one; for example, a maximum of
                        ' 41 gives EntryId 42. The -1 set when Connect fails, or any negative
                        ' result from this call, is caught by the check below, and no insert is
                        ' attempted.
                        nNewDownloadEntryId = DatabaseUtils.GetMaximumFieldValue(databaseAccessor, _
                                                                         ZontalkPlusDatabaseTables.GetTableName(ZontalkPlusDatabaseTables.DatabaseTable.Downloads), _
                                                                          ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.EntryId))
                    End If

                    If nNewDownloadEntryId < 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting primary key for new terminal record", 0, errorInfo, -1)
                    Else
                        downloads.EntryId = nNewDownloadEntryId + 1

                        ' tableRecords was declared with upper bound 0, so it holds exactly one
                        ' record. The same slot is used on both the insert and the update path.
                        tableRecords(0) = New TTableRecord()

                        tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.EntryId), downloads.EntryId, False)
                        tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadType), downloads.DownloadType, False)
                        tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.TMSTerminalID), downloads.TMSTerminalID, False)
                        tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.AppName), downloads.AppName, False)
                        tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadId), downloads.DownloadId, False)

                        If downloadsTableAccessor.AddRecord(ZontalkPlusDatabaseTables.GetTableName(ZontalkPlusDatabaseTables.DatabaseTable.Downloads), _
                                           tableDef, _
                                           tableRecords) <> 0 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed add a new record in Downloads_T table in ZONTALKPLUSDB ", 0, errorInfo, -1)
                        Else
                            iReturnValue = 0
                        End If
                    End If
                Else
                    Dim sSqlQuery As String

                    ' The update finds its row by EntryId with a WHERE clause built by string
                    ' concatenation. It uses the table name as returned by GetTableName, without
                    ' ConstructTableName.
                    sSqlQuery = "SELECT * FROM " + ZontalkPlusDatabaseTables.GetTableName(ZontalkPlusDatabaseTables.DatabaseTable.Downloads)
                    sSqlQuery = sSqlQuery + " WHERE " + ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.EntryId) + "=" + CType(downloads.EntryId, String)
                    tableRecords(0) = New TTableRecord()
                    tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.EntryId), downloads.EntryId, False)
                    tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadType), downloads.DownloadType, False)
                    tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.TMSTerminalID), downloads.TMSTerminalID, False)
                    tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.AppName), downloads.AppName, False)
                    tableRecords(0).AddFieldValue(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadId), downloads.DownloadId, False)
                    ' ModifyRecord receives all five field values, including the unchanged
                    ' EntryId, for the row that sSqlQuery selects.
                    If downloadsTableAccessor.ModifyRecord(sSqlQuery, tableDef, tableRecords(0), Nothing) <> 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed updating a new record in Downloads_T table in ZONTALKPLUSDB ", 0, errorInfo, -1)
                    Else
                        iReturnValue = 0
                    End If

                End If
            End If

        Catch ex As Exception
            ' Any exception is logged with its full text, and the function returns the value
            ' reached so far, which is 1 unless the write had already succeeded.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString(), 0, errorInfo, -1)
        Finally
            ' Runs on every exit path, including the early Return, so both connections are
            ' released whether the function succeeds or fails.
            databaseAccessor.Disconnect()
            downloadsTableAccessor.DisconnectFromDatabase()
        End Try

        Return iReturnValue
    End Function
End Module
