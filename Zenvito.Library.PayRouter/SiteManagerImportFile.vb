' Exports merchant setup records from the database to a dated CSV file. CreateFile is the only
' public entry point. It checks its inputs and the output folder, connects, and loads card scheme
' names. It then reads every merchant whose name starts with a prefix into the shared _records
' array. For each merchant in turn it fills merchant numbers, the clients matching a client
' prefix, and one terminal per client. The lookups share a record index and must run in that
' order, and only when every merchant succeeds does WriteOutputFile turn each record into a
' template line between a header and trailer carrying the record count.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.PrClient
Imports System.Text

''' <summary>
''' Holds the state of one export across calls: the record array and its count, filled in turn by
''' the lookup methods, the card scheme table loaded by CreateFile, and the error info passed to
''' every log call.
''' </summary>
Public Class SiteManagerImportFile

    ''' <summary>
    ''' One merchant's export data, built up field by field by the lookups. It is a Structure, so
    ''' the code writes through _records(i).field; a copy taken into a local variable would leave
    ''' the array element unchanged.
    ''' </summary>
    Private Structure RecordData
        Public merchantId As Integer
        Public merchantName As String
        Public merchantFullName As String
        Public merchantAddress As String
        ''' <summary>
        ''' Client names from GetClients, kept parallel to clientIds: index i in both arrays is the
        ''' same client row, and clientCount is the number of filled entries in each.
        ''' </summary>
        Public clients() As String
        Public clientCount As Integer
        Public clientIds() As Integer
        ''' <summary>
        ''' Eight slots sized and blanked by GetMerchants and filled by GetMerchantNumbers;
        ''' WriteOutputFile writes indexes 0 to 7 into fixed template tokens, so slot order and
        ''' token mapping must stay in step.
        ''' </summary>
        Public merchantNumbers() As String
        ''' <summary>
        ''' Colon-joined terminal serial numbers, one per client in clientIds order, e.g. "T1:T2";
        ''' CreateFile sets it to "" before GetTerminals appends.
        ''' </summary>
        Public terminalIds As String
        ''' <summary>
        ''' Company id taken from the first acquirer row that is not transaction mode E; stays "" if
        ''' there is none.
        ''' </summary>
        Public companyId As String
        Public currencyId As Integer
        ''' <summary>
        ''' Read from the host profile row in GetTerminals, then used as a filter when picking each
        ''' client's terminal.
        ''' </summary>
        Public authHostId As Integer
        ''' <summary>
        ''' Scheme names, each added with a leading colon, so the value starts with ":" whenever at
        ''' least one scheme is kept.
        ''' </summary>
        Public cardSchemeNames As String
    End Structure

    '======================================================================
    Private _errorInfo As ErrorInfo
    '======================================================================
    '<property name="_records">Array of merchant/client/host/terminal details for export</property>

    Private _records() As RecordData

    '======================================================================
    '<property name="_recordCount">Number of record elements in above </property> 
    Private _recordCount As Integer = 0
    '======================================================================

    Private _payRouterCardSchemes As PayRouterCardScheme = Nothing

    ''' <summary>
    ''' Return codes for this class; results of ExecuteReader, Connect and ReadConfiguration are
    ''' also compared with SUCCESS, so those calls are taken to return 0 on success too.
    ''' </summary>
    Private Const SUCCESS As Integer = 0
    Private Const FAILURE As Integer = 1

    ''' <summary>
    ''' Record template: each uppercase token is a placeholder that WriteOutputFile swaps for data
    ''' with String.Replace, while AUM, TEMPLATEMERCHANT, TEMPLATECLIENT, 0 and the empty fields are
    ''' written as they stand. Replace changes every occurrence, so a token must appear once and
    ''' must not be contained in another token or in the fixed text.
    ''' </summary>
    Private Const DefaultRecord As String = "AUM,TEMPLATEMERCHANT,TEMPLATECLIENT,PRMID,MERCHNAME,MERCHADDRESS,,,CLIENTLIST,CLIENTCOUNT,,,,,MAINMID,COMPANYID,AMEXMID,DINERSMID,STYLEMID,GEMID,CREATIONMID,CHEQUEMID,FUELMID,0,,TIDCOUNT,TIDLIST,INFO"
    '----------------------------------------------------------------------
    Private Function WriteOutputFile(ByVal outputFolder As String) As Integer
        '----------------------------------------------------------------------
        ' RETURNS:      0 = SUCCESS, 1 = FAILURE
        '
        ' PARAMETERS:   outputFolder    output file path
        '               
        ' DESCRIPTION:  Writes the details for the merchant/client structures
        '               to a file
        '
        ' PRE:          
        '
        ' POST:         
        '
        '----------------------------------------------------------------------
        Dim returnValue As Integer = FAILURE

        ' outputFolder is the only argument; the data comes from _records and _recordCount, which
        ' GetMerchants and the per-merchant lookups must already have filled.
        If (outputFolder Is Nothing) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnValue

        End If

        Dim fileSys As New FileSystem
        Dim fileHandle As Integer = 0
        ' The name is PREXPORT_ plus the local time in yyyyMMdd_HHmmss form and .csv, appended to
        ' outputFolder as given with no separator added here; two runs in the same second produce
        ' the same name.
        Dim outputFile As String = TextUtils.Concatenate(outputFolder, "PREXPORT_", Date.Now.ToString("yyyyMMdd_HHmmss"), ".csv")
        Dim ctr As Integer = 0
        Dim recordText As String = ""

        ' A handle of zero or less means the open failed, and the method returns before anything
        ' is written.
        fileHandle = fileSys.OpenFile(outputFile, FileSystem.OpenFileMode.CREATE_NEW_OVERWRITE)

        If (fileHandle <= 0) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("Failed opening file [", outputFile, "]"), 0, _errorInfo)
            Return returnValue

        End If

        ' The header H,<count> and trailer T,<count> carry the same count; e.g. three merchants
        ' give H,3, three record lines, then T,3.
        fileSys.WriteLineToFile(fileHandle, TextUtils.Concatenate("H,", _recordCount))

        For ctr = 0 To _recordCount - 1

            ' Each record starts from the unchanged template, because String.Replace returns a new
            ' string and leaves the constant itself alone.
            recordText = DefaultRecord
            ' merchantName is the short name that matched the prefix and goes in as is, with no
            ' comma removal.
            recordText = recordText.Replace("PRMID", _records(ctr).merchantName)
            ' Commas are stripped from the full name too, which also stands in for an empty address.
            _records(ctr).merchantFullName = _records(ctr).merchantFullName.Replace(",", "")
            recordText = recordText.Replace("MERCHNAME", _records(ctr).merchantFullName)
            ' Commas would add CSV columns, so they are removed before the 50-character cut. A
            ' 60-character address with 4 commas becomes 56 characters and is then cut to 50.
            _records(ctr).merchantAddress = _records(ctr).merchantAddress.Replace(",", "")
            If (_records(ctr).merchantAddress.Length > 50) Then _records(ctr).merchantAddress = _records(ctr).merchantAddress.Substring(0, 50)
            ' The empty test runs after removal and truncation, so only an address that was empty
            ' or made only of commas falls back to the name.
            If (_records(ctr).merchantAddress.Length = 0) Then _records(ctr).merchantAddress = _records(ctr).merchantFullName
            recordText = recordText.Replace("MERCHADDRESS", _records(ctr).merchantAddress)
            ' clientCount is an Integer where Replace expects a String, so VB converts it to text,
            ' e.g. 3 becomes "3".
            recordText = recordText.Replace("CLIENTCOUNT", _records(ctr).clientCount)
            ' Client names are joined with a colon separator, which keeps the whole list inside
            ' one CSV column.
            recordText = recordText.Replace("CLIENTLIST", TextUtils.BuildListOfFieldValues(_records(ctr).clients, ":"))

            ' Slots 0 to 7 go to the eight merchant-number tokens in index order;
            ' GetMerchantNumbers alone decides which card scheme fills which slot.
            recordText = recordText.Replace("MAINMID", _records(ctr).merchantNumbers(0))
            recordText = recordText.Replace("AMEXMID", _records(ctr).merchantNumbers(1))
            recordText = recordText.Replace("DINERSMID", _records(ctr).merchantNumbers(2))
            recordText = recordText.Replace("STYLEMID", _records(ctr).merchantNumbers(3))
            ' Slot 4 is set only to "" (in GetMerchants and again for every non-E acquirer row),
            ' so this token is always written empty.
            recordText = recordText.Replace("GEMID", _records(ctr).merchantNumbers(4))
            recordText = recordText.Replace("CREATIONMID", _records(ctr).merchantNumbers(5))
            recordText = recordText.Replace("CHEQUEMID", _records(ctr).merchantNumbers(6))
            ' Slot 7 can hold a list such as "ECOMM:x" or "101:a1:105:b2", whose colons keep it in
            ' a single column.
            recordText = recordText.Replace("FUELMID", _records(ctr).merchantNumbers(7))
            ' After GetTerminals succeeds each client has added exactly one serial to TIDLIST, so
            ' clientCount also equals the number of terminals listed.
            recordText = recordText.Replace("TIDCOUNT", _records(ctr).clientCount)      'number of client/terminal combos available
            recordText = recordText.Replace("TIDLIST", _records(ctr).terminalIds)       'list of terminals for above
            recordText = recordText.Replace("COMPANYID", _records(ctr).companyId)
            ' INFO joins currency, auth host and scheme names with hyphens; because
            ' cardSchemeNames starts with a colon, currency 1, host 2 and schemes N6 and N9 give
            ' "1-2-:N6:N9".
            recordText = recordText.Replace("INFO", TextUtils.Concatenate(_records(ctr).currencyId, "-", _records(ctr).authHostId, "-", _records(ctr).cardSchemeNames))
            fileSys.WriteLineToFile(fileHandle, recordText)

        Next ctr

        fileSys.WriteLineToFile(fileHandle, TextUtils.Concatenate("T,", _recordCount))
        ' This is the only close of the handle, and no step between the open and here can return
        ' early.
        fileSys.CloseFile(fileHandle)
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, TextUtils.Concatenate("Output file successfully written [", outputFile, "]"))
        Return SUCCESS

    End Function

    '----------------------------------------------------------------------
    Private Function GetMerchants(ByRef database As DatabaseAccessor, ByRef dbConnectionInfo As DatabaseConnectionInfo, ByVal merchantPrefix As String) As Integer
        '----------------------------------------------------------------------
        ' RETURNS:      0 = SUCCESS, 1 = FAILURE
        '
        ' PARAMETERS:   database        database object
        '               dbConnectionInfo  connection Info   
        '               merchantPrefix  
        '
        ' DESCRIPTION:  reads the merchant records matching the specified
        '               prefix from the database
        '
        ' PRE:         
        '
        ' POST:         _records() array will contain the merchant records
        '               (if any). _recordCount will contain the number of 
        '               merchant records obtained
        '
        '----------------------------------------------------------------------
        Dim returnValue As Integer = FAILURE

        ' VB Or evaluates all three tests with no short-circuit, which is harmless here since each
        ' is only an Is Nothing check.
        If database Is Nothing Or dbConnectionInfo Is Nothing Or merchantPrefix Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnValue
        End If

        Dim sql As New StringBuilder("")
        Dim tableDef As SqlFieldDefinition = PayRouterDatabaseTables.GetTableDefinition(PayRouterDatabaseTables.DatabaseTable.Merchants)
        Dim reader As IDatabaseReader = Nothing
        Dim record As DatabaseRecord = Nothing
        Dim endReader As Boolean = False

        Dim queryParams As New QueryParameters
        ' The count is reset before the query, so a call that fails after the null check leaves
        ' _recordCount at 0 and the CreateFile loop then has nothing to process.
        _recordCount = 0

        ' The prefix becomes a LIKE pattern by appending %, e.g. "ABC" gives "ABC%" and matches
        ' ABC01 or ABCX. Any % or _ inside the prefix also act as wildcards. The pattern goes in
        ' as a parameter, not into the SQL text.
        queryParams.AddParameter("@merchantPrefix", SqlFieldDefinition.FieldType.CHAR, merchantPrefix & "%")
        ' Only merchant rows whose TimeDeleted is 0 are read.
        queryParams.AddParameter("@timeDeleted", SqlFieldDefinition.FieldType.INTEGER, 0)

        sql.Append("SELECT ")
        ' Every column of the Merchants table definition is selected, and the same tableDef is
        ' handed to ExecuteReader with the SQL.
        sql.Append(tableDef.GetFieldList)
        sql.Append(" FROM ")
        sql.Append(dbConnectionInfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Merchants)))

        sql.Append(" WHERE ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantName))
        sql.Append(" LIKE ")
        sql.Append("@merchantPrefix")

        sql.Append(" AND ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeDeleted))
        sql.Append(" = ")
        sql.Append("@timeDeleted")

        reader = database.GetDatabaseReader()
        If (reader Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Reader is nothing", 0, _errorInfo)
            Return returnValue
        End If

        If (reader.ExecuteReader(sql.ToString, False, tableDef, queryParams) <> SUCCESS) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("Failed getting merchant records. SQL=[", sql.ToString, "]"), 0, _errorInfo)
            Return returnValue
        End If

        ' Finding no merchant is a failure, so CreateFile writes no file for an empty selection.
        If (Not reader.HaveRecords) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "No merchants found matching merchant prefix", 0, _errorInfo)
            Return returnValue
        End If

        ' GetRecord returning Nothing marks the end of the rows and stops the loop.
        Do Until endReader

            record = reader.GetRecord
            If (record Is Nothing) Then
                endReader = True
            Else
                ' The array grows by one element per row, and ReDim Preserve keeps the merchants
                ' already read.
                ReDim Preserve _records(_recordCount)

                _records(_recordCount).merchantId = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
                _records(_recordCount).merchantName = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantName))
                _records(_recordCount).merchantFullName = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantFullName))
                _records(_recordCount).merchantAddress = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantAddress))
                _records(_recordCount).currencyId = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId))
                ' clientCount starts at 0 because GetClients appends each client at index
                ' clientCount.
                _records(_recordCount).clientCount = 0
                ' ReDim with upper bound 7 gives eight elements, indexes 0 to 7. Each is set to ""
                ' so GetMerchantNumbers can test Length and append without meeting Nothing.
                ReDim _records(_recordCount).merchantNumbers(7)
                _records(_recordCount).merchantNumbers(0) = ""  'main merchant id
                _records(_recordCount).merchantNumbers(1) = ""  'amex merchant id
                _records(_recordCount).merchantNumbers(2) = ""  'diners merchant id
                _records(_recordCount).merchantNumbers(3) = ""  'style merchant id
                _records(_recordCount).merchantNumbers(4) = ""  'was ecomm is now gemoney
                _records(_recordCount).merchantNumbers(5) = ""  'creation card
                _records(_recordCount).merchantNumbers(6) = ""  'cheque guarantee card
                _records(_recordCount).merchantNumbers(7) = ""  'fuel card merchant id - list eg. 6:a1234,9:b543,100:xyz123
                _recordCount = _recordCount + 1
            End If

        Loop

        reader.CloseReader()
        ' A reader that reported rows but returned none on the first GetRecord still ends as a
        ' failure here.
        If _recordCount = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "No merchants found matching merchant prefix", 0, _errorInfo)
        Else
            returnValue = SUCCESS
        End If

        Return returnValue

    End Function


    '----------------------------------------------------------------------
    Private Function GetClients(ByRef database As DatabaseAccessor, ByRef dbConnectionInfo As DatabaseConnectionInfo, ByVal clientPrefix As String, ByVal recordIndex As Integer) As Integer
        '----------------------------------------------------------------------
        ' RETURNS:      0 = SUCCESS, 1 = FAILURE
        '
        ' PARAMETERS:   database        database object
        '               dbConnectionInfo  connection Info   
        '               clientPrefix    client prefix  
        '               recordIndex     index position in _records array
        '                               being processed
        '
        ' DESCRIPTION:  reads the client records matching the specified
        '               prefix from the database for the specified
        '               merchant
        '
        ' PRE:          _records array for the corresponding client's
        '               merchantId must be populated
        '
        ' POST:         _records() array will contain the clients for the
        '               merchant specified in the _records array for the
        '               merchantId at _records(recordIndex)
        '
        '----------------------------------------------------------------------
        Dim returnValue As Integer = FAILURE

        ' recordIndex is not range-checked and must be below _recordCount; that merchant's
        ' clientCount must also be 0 so the clients are stored from index 0.
        If database Is Nothing Or dbConnectionInfo Is Nothing Or clientPrefix Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnValue
        End If

        Dim sql As New StringBuilder("")
        Dim tableDef As SqlFieldDefinition = Nothing
        Dim reader As IDatabaseReader = Nothing
        Dim record As DatabaseRecord = Nothing
        Dim endReader As Boolean = False
        Dim queryParams As New QueryParameters

        ' The definition is built by hand with just client name and id, so only these two columns
        ' are selected and read back.
        tableDef = New SqlFieldDefinition
        tableDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName), SqlFieldDefinition.FieldType.CHAR, 32)
        tableDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId), SqlFieldDefinition.FieldType.INTEGER)

        ' The client prefix becomes a pattern in the same way as the merchant prefix, e.g. "CL"
        ' gives "CL%".
        queryParams.AddParameter("@clientPrefix", SqlFieldDefinition.FieldType.CHAR, clientPrefix & "%")
        queryParams.AddParameter("@timeDeleted", SqlFieldDefinition.FieldType.INTEGER, 0)
        ' The merchant id filter limits the clients to the merchant at recordIndex.
        queryParams.AddParameter("@merchantId", SqlFieldDefinition.FieldType.INTEGER, _records(recordIndex).merchantId)

        sql.Append("SELECT ")
        sql.Append(tableDef.GetFieldList)
        sql.Append(" FROM ")
        sql.Append(dbConnectionInfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients)))

        sql.Append(" WHERE ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName))
        sql.Append(" LIKE ")
        sql.Append("@clientPrefix")

        sql.Append(" AND ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeDeleted))
        sql.Append(" = ")
        sql.Append("@timeDeleted")

        sql.Append(" AND ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
        sql.Append(" = ")
        sql.Append("@merchantId")

        reader = database.GetDatabaseReader()
        If (reader Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Reader is nothing", 0, _errorInfo)
            Return returnValue
        End If

        If (reader.ExecuteReader(sql.ToString, False, tableDef, queryParams) <> SUCCESS) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("Failed getting client records for merchant=", _records(recordIndex).merchantName, " SQL=[", sql.ToString, "]"), 0, _errorInfo)
            Return returnValue
        End If

        ' Finding no matching client returns FAILURE, which makes CreateFile stop at this merchant
        ' and write no file.
        If (Not reader.HaveRecords) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("No clients found matching prefix for merchant=", _records(recordIndex).merchantName, " SQL=[", sql.ToString, "]"), 0, _errorInfo)
            Return returnValue
        End If

        Do Until endReader

            record = reader.GetRecord
            If (record Is Nothing) Then
                endReader = True
            Else
                ' Both parallel arrays grow to index clientCount before the count moves on, so
                ' clients(i) and clientIds(i) come from the same row; with two rows the count goes
                ' 0, 1, 2 and both arrays end with length 2.
                ReDim Preserve _records(recordIndex).clients(_records(recordIndex).clientCount)
                ReDim Preserve _records(recordIndex).clientIds(_records(recordIndex).clientCount)
                _records(recordIndex).clients(_records(recordIndex).clientCount) = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName))
                _records(recordIndex).clientIds(_records(recordIndex).clientCount) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId))
                _records(recordIndex).clientCount += 1
            End If

        Loop

        reader.CloseReader()
        If (_records(recordIndex).clientCount = 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("No clients found matching prefix for merchant=", _records(recordIndex).merchantName, " SQL=[", sql.ToString, "]"), 0, _errorInfo)
        Else
            returnValue = SUCCESS
        End If

        Return returnValue

    End Function


    '----------------------------------------------------------------------
    Private Function GetTerminals(ByRef database As DatabaseAccessor, ByRef dbConnectionInfo As DatabaseConnectionInfo, ByVal recordIndex As Integer, ByVal cardSchemeId As Integer) As Integer
        '----------------------------------------------------------------------
        ' RETURNS:      0 = SUCCESS, 1 = FAILURE
        '
        ' PARAMETERS:   database        database object
        '               dbConnectionInfo  connection Info   
        '               recordIndex     index position in _records array
        '                               being processed
        '               cardSchemeId    card scheme
        '
        ' DESCRIPTION:  reads the terminal record for the specified
        '               merchant/client from the database. All client
        '               records for the specified merchant will be
        '               examined
        '
        ' PRE:          _records array for the corresponding client's
        '               merchantId and clientId must be populated
        '
        ' POST:         _records() array terminalIds field will be 
        '               populated with the terminals applicable
        '
        '----------------------------------------------------------------------
        Dim returnValue As Integer = FAILURE

        ' cardSchemeId is the value given to CreateFile; here it only chooses which host profile
        ' row supplies the auth host.
        If database Is Nothing Or dbConnectionInfo Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnValue
        End If

        Dim sql As New StringBuilder("")
        Dim tableDef As SqlFieldDefinition = Nothing
        Dim reader As IDatabaseReader = Nothing
        Dim record As DatabaseRecord = Nothing
        Dim endReader As Boolean = False
        Dim clientCtr As Integer = 0
        ' -1 is only a start value; the terminal queries run only after authHostId has been read
        ' from a host profile row.
        Dim authHostId As Integer = -1
        Dim queryParams As New QueryParameters

        tableDef = New SqlFieldDefinition
        tableDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthHost), SqlFieldDefinition.FieldType.INTEGER)

        ' The host profile is matched on merchant, currency and card scheme, and only the first
        ' row returned is used.
        queryParams.AddParameter("@merchantId", SqlFieldDefinition.FieldType.INTEGER, _records(recordIndex).merchantId)
        queryParams.AddParameter("@currencyId", SqlFieldDefinition.FieldType.INTEGER, _records(recordIndex).currencyId)
        queryParams.AddParameter("@cardSchemeId", SqlFieldDefinition.FieldType.INTEGER, cardSchemeId)

        sql.Append("SELECT ")
        sql.Append(tableDef.GetFieldList)
        sql.Append(" FROM ")
        sql.Append(dbConnectionInfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.HostProfile)))

        sql.Append(" WHERE ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
        sql.Append(" = ")
        sql.Append("@merchantId")

        sql.Append(" AND ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId))
        sql.Append(" = ")
        sql.Append("@currencyId")

        sql.Append(" AND ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
        sql.Append(" = ")
        sql.Append("@cardSchemeId")

        reader = database.GetDatabaseReader()
        If (reader Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Reader is nothing", 0, _errorInfo)
            ' endReader is used as this method's error flag: once it is set, the terminal phase is
            ' skipped or stopped and the result stays FAILURE.
            endReader = True
        Else

            If (reader.ExecuteReader(sql.ToString, False, tableDef, queryParams) <> SUCCESS) Then

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("Failed getting hostprofile record for merchant=", _records(recordIndex).merchantName, " SQL=[", sql.ToString, "]"), 0, _errorInfo)
                endReader = True
            Else
                If (Not reader.HaveRecords) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("No hostprofile record found for merchant=", _records(recordIndex).merchantName, " SQL=[", sql.ToString, "]"), 0, _errorInfo)
                    endReader = True
                Else
                    record = reader.GetRecord
                    authHostId = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthHost))
                    _records(recordIndex).authHostId = authHostId
                End If
                ' The reader is closed whether or not a host profile row was found.
                reader.CloseReader()
            End If
        End If

        If (Not endReader) Then

            ' The one-column definition is built once and reused for every client, while the SQL
            ' and parameters are rebuilt on each pass.
            tableDef = New SqlFieldDefinition
            tableDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TermSerialNum), SqlFieldDefinition.FieldType.CHAR, 32)
            ' Clients are visited in clientIds order, stopping at the first whose query fails or
            ' finds no terminal. And does not short-circuit here, but both tests are plain reads.
            Do While clientCtr < _records(recordIndex).clientCount And Not endReader

                sql = New StringBuilder("")
                ' The parameter set is rebuilt each pass with this client's id alongside the
                ' merchant, host and currency.
                queryParams = New QueryParameters
                queryParams.AddParameter("@merchantId", SqlFieldDefinition.FieldType.INTEGER, _records(recordIndex).merchantId)
                queryParams.AddParameter("@clientId", SqlFieldDefinition.FieldType.INTEGER, _records(recordIndex).clientIds(clientCtr))
                queryParams.AddParameter("@authHostId", SqlFieldDefinition.FieldType.INTEGER, authHostId)
                queryParams.AddParameter("@currencyId", SqlFieldDefinition.FieldType.INTEGER, _records(recordIndex).currencyId)

                sql.Append("SELECT ")
                sql.Append(tableDef.GetFieldList)
                sql.Append(" FROM ")
                sql.Append(dbConnectionInfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Terminals)))

                sql.Append(" WHERE ")
                sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
                sql.Append(" = ")
                sql.Append("@merchantId")

                sql.Append(" AND ")
                sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId))
                sql.Append(" = ")
                sql.Append("@clientId")

                sql.Append(" AND ")
                sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthHost))
                sql.Append(" = ")
                sql.Append("@authHostId")

                sql.Append(" AND ")
                sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId))
                sql.Append(" = ")
                sql.Append("@currencyId")

                reader = database.GetDatabaseReader()
                If (reader Is Nothing) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Reader is nothing", 0, _errorInfo)
                    endReader = True
                Else

                    If (reader.ExecuteReader(sql.ToString, False, tableDef, queryParams) <> SUCCESS) Then

                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("Failed getting terminal records for merchant/client=", _records(recordIndex).merchantName, " SQL=[", sql.ToString, "]"), 0, _errorInfo)
                        endReader = True
                    Else
                        If (Not reader.HaveRecords) Then

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("No terminal record for merchant/client=", _records(recordIndex).merchantName, " SQL=[", sql.ToString, "]"), 0, _errorInfo)
                            endReader = True
                        Else
                            ' Only the first terminal row for each client is taken, so each client
                            ' adds one serial.
                            record = reader.GetRecord
                            ' A colon goes before every serial except the first, so serials T1
                            ' then T2 give "T1:T2". This needs terminalIds to start as "", which
                            ' CreateFile ensures.
                            If (_records(recordIndex).terminalIds.Length > 0) Then _records(recordIndex).terminalIds = TextUtils.Concatenate(_records(recordIndex).terminalIds, ":")
                            _records(recordIndex).terminalIds = TextUtils.Concatenate(_records(recordIndex).terminalIds, record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TermSerialNum)))
                        End If
                        reader.CloseReader()
                    End If
                End If
                clientCtr += 1
            Loop
            ' Success requires the host profile row and a terminal for every client of the
            ' merchant.
            If (Not endReader) Then returnValue = SUCCESS
        End If

        Return returnValue

    End Function

    '----------------------------------------------------------------------
    Private Function GetMerchantNumbers(ByRef database As DatabaseAccessor, ByRef dbConnectionInfo As DatabaseConnectionInfo, ByVal recordIndex As Integer) As Integer
        '----------------------------------------------------------------------
        ' RETURNS:      0 = SUCCESS, 1 = FAILURE
        '
        ' PARAMETERS:   database        database object
        '               dbConnectionInfo  connection Info   
        '               recordIndex     index position in _records array
        '                               being processed
        '
        ' DESCRIPTION:  reads the merchant acquirerids for the specified
        '               merchant/currency from the database. 
        '
        ' PRE:          _records array for the corresponding merchant's
        '               merchantId amd currencyId  must be populated
        '
        ' POST:         _records() array merchantNumbers field will be 
        '               populated with the merchant ids per card scheme
        '
        '----------------------------------------------------------------------
        Dim returnValue As Integer = FAILURE

        If database Is Nothing Or dbConnectionInfo Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnValue
        End If

        Dim sql As New StringBuilder("")
        Dim tableDef As SqlFieldDefinition
        Dim reader As IDatabaseReader = Nothing
        Dim record As DatabaseRecord = Nothing
        Dim endReader As Boolean = False
        Dim ctr As Integer = 0
        ' An upper bound of -1 makes an empty array of Length 0, so the naming loop at the end
        ' runs zero times when no scheme id is kept.
        Dim cardSchemeIds(-1) As Integer
        Dim queryParams As New QueryParameters

        tableDef = New SqlFieldDefinition
        ' Each acquirer row supplies four columns: the auth id, the card scheme id, the company id
        ' and a one-character transaction mode.
        tableDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID), SqlFieldDefinition.FieldType.CHAR, 15)
        tableDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId), SqlFieldDefinition.FieldType.INTEGER)
        tableDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CompanyId), SqlFieldDefinition.FieldType.CHAR, 15)
        tableDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransactionMode), SqlFieldDefinition.FieldType.STRING, 1)

        ' All acquirer rows for the merchant in its currency are read; no card scheme filter is
        ' applied, and each row's scheme is sorted out below.
        queryParams.AddParameter("@merchantId", SqlFieldDefinition.FieldType.INTEGER, _records(recordIndex).merchantId)
        queryParams.AddParameter("@currencyId", SqlFieldDefinition.FieldType.INTEGER, _records(recordIndex).currencyId)

        sql.Append("SELECT ")
        sql.Append(tableDef.GetFieldList)
        sql.Append(" FROM ")
        sql.Append(dbConnectionInfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.AcquirerIds)))

        sql.Append(" WHERE ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
        sql.Append(" = ")
        sql.Append("@merchantId")

        sql.Append(" AND ")
        sql.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId))
        sql.Append(" = ")
        sql.Append("@currencyId")

        reader = database.GetDatabaseReader()
        If (reader Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Reader is nothing", 0, _errorInfo)
            Return returnValue
        End If

        If (reader.ExecuteReader(sql.ToString, False, tableDef, queryParams) <> SUCCESS) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("Failed getting merchant number  records. SQL=[", sql.ToString, "]"), 0, _errorInfo)
            Return returnValue
        End If

        ' No acquirer rows returns FAILURE, and CreateFile then stops processing merchants and
        ' writes no file.
        If (Not reader.HaveRecords) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("No merchant number records - this merchant will be exlcuded", ""), 0, _errorInfo)
            Return returnValue
        End If

        Do Until endReader

            record = reader.GetRecord
            If (record Is Nothing) Then
                endReader = True
            ElseIf (record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransactionMode)) = "E") Then
                ' Rows with transaction mode E skip the scheme switch. The first such row sets
                ' slot 7 to "ECOMM:" plus its auth id, and every E row still keeps its scheme id
                ' for naming. E rows never set companyId.
                If (_records(recordIndex).merchantNumbers(7).Length = 0) Then
                    _records(recordIndex).merchantNumbers(7) = TextUtils.Concatenate("ECOMM:", record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID)))
                End If

                ReDim Preserve cardSchemeIds(ctr)
                cardSchemeIds(ctr) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                ctr += 1
            Else

                ' For other modes the scheme id picks the slot. Only the first row for a slot sets
                ' it, but later rows still add their scheme id for naming. E.g. rows for 6 then 7
                ' leave slot 0 with the 6 row's auth id and keep both ids.
                Select Case record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                    Case 6, 7
                        '6=visa, 7=mastercard, proprietary cards - any of these
                        If (_records(recordIndex).merchantNumbers(0).Length = 0) Then
                            _records(recordIndex).merchantNumbers(0) = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID))
                        End If
                        ReDim Preserve cardSchemeIds(ctr)
                        cardSchemeIds(ctr) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                        ctr += 1
                    Case 8
                        'diners
                        If (_records(recordIndex).merchantNumbers(1).Length = 0) Then
                            _records(recordIndex).merchantNumbers(1) = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID))
                        End If
                        ReDim Preserve cardSchemeIds(ctr)
                        cardSchemeIds(ctr) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                        ctr = ctr + 1
                    Case 9
                        'amex
                        If (_records(recordIndex).merchantNumbers(2).Length = 0) Then
                            _records(recordIndex).merchantNumbers(2) = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID))
                        End If
                        ReDim Preserve cardSchemeIds(ctr)
                        cardSchemeIds(ctr) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                        ctr = ctr + 1
                    Case 40
                        'styleCard
                        If (_records(recordIndex).merchantNumbers(3).Length = 0) Then
                            _records(recordIndex).merchantNumbers(3) = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID))
                        End If
                        ReDim Preserve cardSchemeIds(ctr)
                        cardSchemeIds(ctr) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                        ctr = ctr + 1
                    Case 43, 44
                        'creation card
                        If (_records(recordIndex).merchantNumbers(5).Length = 0) Then
                            _records(recordIndex).merchantNumbers(5) = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID))
                        End If
                        ReDim Preserve cardSchemeIds(ctr)
                        cardSchemeIds(ctr) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                        ctr = ctr + 1
                    Case 51
                        'cheque guarantee card
                        If (_records(recordIndex).merchantNumbers(6).Length = 0) Then
                            _records(recordIndex).merchantNumbers(6) = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID))
                        End If
                        ReDim Preserve cardSchemeIds(ctr)
                        cardSchemeIds(ctr) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                        ctr = ctr + 1
                    Case Else
                        'reserve 100 to 199 for fuel cards 
                        If (record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)) >= 100) And (record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)) <= 199) Then
                            ' If slot 7 already holds an ECOMM entry or earlier fuel entries, the
                            ' new entry follows them after a colon.
                            If (_records(recordIndex).merchantNumbers(7).Length > 0) Then
                                _records(recordIndex).merchantNumbers(7) = TextUtils.Concatenate(_records(recordIndex).merchantNumbers(7), ":")
                            End If
                            _records(recordIndex).merchantNumbers(7) = TextUtils.Concatenate(_records(recordIndex).merchantNumbers(7), record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)), ":", record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID)))
                            ReDim Preserve cardSchemeIds(ctr)
                            cardSchemeIds(ctr) = record.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
                            ctr = ctr + 1
                        End If
                End Select

                ' The company id comes from the first non-E row, whatever its scheme, including
                ' rows that the switch skipped.
                If (_records(recordIndex).companyId.Length = 0) Then
                    _records(recordIndex).companyId = record.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CompanyId))
                End If
                _records(recordIndex).merchantNumbers(4) = ""
            End If

        Loop

        reader.CloseReader()

        ' Names come from _payRouterCardSchemes, which CreateFile loads before any merchant is
        ' read. Each name gets a leading colon, so ids 6 and 9 give ":" + name6 + ":" + name9, and
        ' two rows for 6 add that name twice.
        For ctr = 0 To cardSchemeIds.Length - 1
            _records(recordIndex).cardSchemeNames = TextUtils.Concatenate(_records(recordIndex).cardSchemeNames, ":", _payRouterCardSchemes.GetSchemeName(cardSchemeIds(ctr)))
        Next ctr

        ' Reaching this point counts as success even if the switch skipped every row and no slot
        ' was filled.
        returnValue = SUCCESS

        Return returnValue

    End Function


    '----------------------------------------------------------------------
    Public Function CreateFile(ByRef dbConnectionInfo As DatabaseConnectionInfo, _
                               ByVal cardSchemeId As Integer, _
                               ByVal merchantPrefix As String, _
                               ByVal clientPrefix As String, _
                               ByVal outputFolder As String _
                               ) As Integer
        '----------------------------------------------------------------------
        ' RETURNS:      0 = SUCCESS, 1 = FAILURE
        '
        ' PARAMETERS:   dbConnectionInfo    connection details
        '               cardSchemeId        card scheme id
        '               merchantPrefix      chars which all targetted merchant names start with
        '               clientPrefix        chars which all targetted client names start with
        '               outputFolder        file will be writen to this folder
        '
        ' DESCRIPTION:  Creates an output file containing merchant/client
        '               details. merchantPrefix and 
        '
        ' PRE:          
        '
        ' POST:         file will be written to locatiion identified
        '               by outputFolder
        '
        '----------------------------------------------------------------------
        Dim returnValue As Integer = FAILURE

        ' The three strings and the connection info must be non-null; cardSchemeId is not checked
        ' here.
        If dbConnectionInfo Is Nothing Or merchantPrefix Is Nothing Or clientPrefix Is Nothing Or outputFolder Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Null value(s) passed", 0, _errorInfo)
            Return returnValue
        End If
        ' An empty prefix would turn the LIKE pattern into just %, which matches every merchant
        ' name, so it is refused.
        If (merchantPrefix.Length = 0) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Merchant prefix is blank", 0, _errorInfo)
            Return returnValue
        End If
        ' The client prefix is refused for the same reason, since "" would match every client of
        ' each merchant.
        If (clientPrefix.Length = 0) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Client prefix is blank", 0, _errorInfo)
            Return returnValue
        End If

        Dim fileSys As New FileSystem
        Dim database As New DatabaseAccessor(dbConnectionInfo, False)
        Dim endRecordLoop As Boolean = False
        Dim ctr As Integer = 0

        ' The parsed path replaces outputFolder, and it is this value that is checked for
        ' existence and later passed to WriteOutputFile.
        outputFolder = FileSystem.ParsePath(outputFolder, FileSystem.OS.LOCAL)
        ' The folder is checked before connecting, so a missing folder fails without opening a
        ' database connection.
        If (Not fileSys.DoesFolderExist(outputFolder)) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, TextUtils.Concatenate("Output folder does not exist [", outputFolder, "]"), 0, _errorInfo)
            Return returnValue

        End If

        If (database.Connect <> SUCCESS) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Failed connecting to PayRouter database", 0, _errorInfo)
            Return returnValue
        End If

        ' Scheme names must be loaded before GetMerchantNumbers runs, because it resolves names
        ' through this object; if loading fails, no merchant is read.
        _payRouterCardSchemes = New PayRouterCardScheme
        If (_payRouterCardSchemes.ReadConfiguration(database, dbConnectionInfo) <> SUCCESS) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Failed reading card scheme records from database", 0, _errorInfo)

        ElseIf (GetMerchants(database, dbConnectionInfo, merchantPrefix) <> SUCCESS) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Failed getting merchants for specified prefix", 0, _errorInfo)

        Else

            ' Merchants are processed in order, and the loop stops at the first one whose merchant
            ' number, client or terminal lookup fails.
            Do While (Not endRecordLoop And ctr < _recordCount)
                ' These fields are Nothing in a new element. They must be "" before the lookups
                ' below, which test Length and append to them.
                _records(ctr).terminalIds = ""
                _records(ctr).companyId = ""
                _records(ctr).cardSchemeNames = ""

                ' The lookup order is fixed. Merchant numbers need only the merchant and currency,
                ' while GetClients must fill clientIds before GetTerminals loops over them.
                If (GetMerchantNumbers(database, dbConnectionInfo, ctr) <> SUCCESS) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Failed getting merchant numbers", 0, _errorInfo)
                    endRecordLoop = True

                ElseIf (GetClients(database, dbConnectionInfo, clientPrefix, ctr) <> SUCCESS) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Failed getting client names", 0, _errorInfo)
                    endRecordLoop = True

                ElseIf (GetTerminals(database, dbConnectionInfo, ctr, cardSchemeId) <> SUCCESS) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Failed getting terminals", 0, _errorInfo)
                    endRecordLoop = True

                End If

                ' ctr advances even after a failure, but the loop test ends the loop there anyway.
                ctr = ctr + 1
            Loop

            ' One failing merchant means no file at all; records are written only when every
            ' merchant's lookups succeeded.
            If (Not endRecordLoop) Then

                If (WriteOutputFile(outputFolder) <> SUCCESS) Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Failed writing output file", 0, _errorInfo)
                Else
                    returnValue = SUCCESS
                End If

            End If

        End If

        ' Every path after a successful Connect reaches this Disconnect, and all the early returns
        ' come before the connection is opened.
        database.Disconnect()
        Return returnValue

    End Function


    '----------------------------------------------------------------------
    '<property name="ErrorInformation">Error information from the last failed method call</property>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' A new ErrorInfo is returned rather than Nothing when none is held, so callers can
            ' read it without a null check.
            If (_errorInfo Is Nothing) Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property


End Class
