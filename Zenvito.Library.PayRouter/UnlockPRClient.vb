' Looks up and unlocks clients. GetClientstoUnlock turns a merchant name (exact, LIKE pattern or
' "*") and a client name (exact or "*") into merchant and client ids, which it stores in the
' instance; callers read them back through NumberofMerchants, GetMerchantId, GetClientCount and
' GetClientId. UnlockClient takes one merchant/client id pair and reads that client's row. It
' builds a colon-separated string that includes the registration key from GetQManagerRegKey,
' encrypts it, and writes it as the new checksum while zeroing the lock and login columns.
' GetClientstoUnlock must run before the index accessors are used, but UnlockClient works on its
' own. Methods return Constants.cSuccess or cFailed and log problems through ApplicationLog.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.PrClient

''' <summary>
''' Each GetClientstoUnlock call replaces the results in the fields below, so the accessors always
''' reflect the most recent call on this instance.
''' </summary>
Public Class UnlockPRClient

    ''' <summary>
    ''' One merchant found by GetClientstoUnlock, with the ids of its matching clients.
    ''' </summary>
    Private Structure MERCHANTS
        Dim merchantiD As Integer
        ''' <summary>
        ''' Grows by one element per client row read, so its length equals numClients once loading
        ''' finishes.
        ''' </summary>
        Dim clientsIds() As Integer        ' Client Id array
        ''' <summary>
        ''' Number of valid entries in clientsIds, and the upper bound callers should use with
        ''' GetClientId.
        ''' </summary>
        Dim numClients As Integer          ' number of clients in the array
    End Structure

    Private _errorInfo As ErrorInfo            ' error info

    ''' <summary>
    ''' Only entries 0 to _numMerchants-1 belong to the latest search. The array is resized with
    ''' ReDim Preserve and is never shrunk or cleared.
    ''' </summary>
    Private _Merchants() As MERCHANTS
    ''' <summary>
    ''' Set when encryption fails in UnlockClient and when GetQManagerRegKey finds no key. Nothing
    ''' here ever sets it back to empty, so a message can outlive the call that produced it.
    ''' </summary>
    Private _errorMessage As String = ""
    Private _numMerchants As Integer = 0
    ''' <summary>
    ''' Total client ids loaded across all merchants in the latest GetClientstoUnlock call.
    ''' </summary>
    Private _numClients As Integer = 0

    ''' <summary>Results of this class's methods and of the connect, query and encrypt calls it checks.</summary>
    Private NotInheritable Class Constants
        Public Const cSuccess As Integer = 0
        Public Const cFailed As Integer = 1
    End Class

''' <summary>
''' Unlocks one client identified by merchant id and client id and returns cSuccess only if the
''' UPDATE changed at least one row. Opens its own DatabaseAccessor, separate from the one
''' GetQManagerRegKey uses.
''' </summary>
Public Function UnlockClient(ByVal dbConnectionInfo As DatabaseConnectionInfo, ByVal merchantiD As Integer, ByVal clientId As Integer) As Integer
    Dim status As Integer = Constants.cFailed
    Dim regkey As String = ""

    Dim ClientSql As New System.Text.StringBuilder("")
    Dim DbAccessor As New DatabaseAccessor(dbConnectionInfo)
    Dim DbReader As IDatabaseReader = Nothing
    Dim sqlFields As SqlFieldDefinition
    Dim UpdateSQL As New System.Text.StringBuilder("")
    Dim encryptData As String = ""
    Dim Decrytionstring As String = ""

    Try
        ' The registration key goes into the checksum, so without one the method stops before
        ' touching the database and returns cFailed.
        If GetQManagerRegKey(regkey, dbConnectionInfo) <> Constants.cSuccess Then Exit Try

        ' The column order matters: the loop below reads positions 0 (ClientName), 7 (ClientMode)
        ' and 9 (ClientType) by index, so adding or reordering columns here changes the checksum
        ' contents.
        ClientSql.Append("SELECT " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Locked) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LastIPAddress) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeLoggedIn) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LoggedIn) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SessionID) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransactionReference) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientMode) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PosFeature) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientType) & "," & _
                         PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Checksum) & _
                         " FROM " & PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients) & _
                         " WHERE " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & "=" & merchantiD & _
                         " AND " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId) & "=" & clientId)

        If DbAccessor.Connect <> Constants.cSuccess Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "Failed connecting to Payrouter database", 0, New ErrorInfo)
            Exit Try
        End If

        ' setup for a merchant read
        sqlFields = New SqlFieldDefinition
        sqlFields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId), SqlFieldDefinition.FieldType.NumberField)

        ' get a new reader class - releases message if for some reason one is left lying around
        DbReader = DbAccessor.GetDatabaseReader
        If DbReader Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "Database reader is nothing", 0, New ErrorInfo)
            Exit Try
        End If

        ' execute the reader
        If DbReader.ExecuteReader(ClientSql.ToString, False, sqlFields) <> Constants.cSuccess Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, TextUtils.Concatenate("Failed executing reader. Sql=[", ClientSql.ToString, "]"), 0, New ErrorInfo)
            Exit Try
        End If

        ' check some records were returned
        If Not DbReader.HaveRecords Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "No Records matching", 0, New ErrorInfo)
            Exit Try
        End If

        ' The rows are copied into a DataTable and walked there, instead of using the GetRecord
        ' loop the other methods use.
        Dim ClientTable As DataTable
        ClientTable = DbReader.GetDataTable
        For Each clientRow As DataRow In ClientTable.Rows
            Dim visibleEncrypt As New VisibleCharacter
            ' Builds the plain text for the checksum. For example, client name "Till1", type 2,
            ' mode 1 and merchant 15 give "Till1:2:15:0:<regkey>:0:0:0:1", with the key from
            ' GetQManagerRegKey in the fifth position.
            Decrytionstring = clientRow.Item(0).ToString & ":" & clientRow.Item(9).ToString & ":" & merchantiD.ToString & ":" & "0" & ":" & regkey & ":" & "0" & ":" & "0" & ":" & "0" & ":" & clientRow.Item(7).ToString

            ' An encryption failure only records ErrorMessage. The row is skipped, and status
            ' stays failed unless another row succeeds.
            If visibleEncrypt.Encrypt(Decrytionstring, encryptData) <> Constants.cSuccess Then
                _errorMessage = "Failed to Encrypt Data"
            Else
                ' Clears Locked, TimeLoggedIn, LoggedIn and LastIPAddress and stores the new
                ' encrypted checksum. The WHERE uses the same merchant and client ids as the
                ' SELECT.
                UpdateSQL.Append("UPDATE " & PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients) & _
                                 " SET " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Locked) & " = 0, " & _
                                 PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeLoggedIn) & " = 0, " & _
                                 PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LoggedIn) & " = 0, " & _
                                 PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LastIPAddress) & " = 0, " & _
                                 PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Checksum) & " = '" & encryptData & "'" & _
                                 " WHERE " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & " = " & merchantiD & _
                                 " AND " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId) & " = " & clientId)
                ' Status is only ever moved to success, so once one row updates, the method
                ' reports success even if a later row fails.
                If DbAccessor.ExecuteNonQuery(UpdateSQL.ToString, False) > 0 Then
                    status = Constants.cSuccess
                End If
            End If
        Next

    Catch ex As Exception
        ' Exceptions are logged at ErrorSev and swallowed. If one occurs after an update has
        ' succeeded, cSuccess is still returned.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSev, ex.Message, 0, New ErrorInfo)
    End Try
    Return status
End Function

    ''' <summary>
    ''' Loads the merchants matching the merchant argument, then for each one loads the client ids
    ''' matching the client argument. Returns cSuccess if at least one merchant's client query
    ''' returned records.
    ''' </summary>
    Public Function GetClientstoUnlock(ByVal dbConnectionInfo As DatabaseConnectionInfo, ByVal merchant As String, ByVal client As String) As Integer

        Const id As String = "GetClientstoUnlock"

        Dim status As Integer = Constants.cFailed
        Dim merchantssql As System.Text.StringBuilder
        Dim dbaccessor As DatabaseAccessor
        Dim dbrdr As IDatabaseReader = Nothing
        Dim sqlfields As SqlFieldDefinition
        Dim EOF As Boolean = False, EndOfData As Boolean = False
        Dim dbRecord As DatabaseRecord = Nothing

        Try
            ' Both counters restart at zero, so the results of an earlier call are not added to
            ' the new ones.
            _numMerchants = 0
            _numClients = 0
            ' A Nothing merchant string is not checked here. Its Contains call below throws, and
            ' the Catch block returns cFailed.
            If dbConnectionInfo Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "Null value(s) passed", 0, New ErrorInfo)
                Exit Try
            End If

            dbaccessor = New DatabaseAccessor(dbConnectionInfo)

            Dim i As Integer = 0
            ' create a new merchant search SQL
            merchantssql = New System.Text.StringBuilder("")
            ' Create SQL for all merchants
            If merchant = "*" Then
                ' Only an exact "*" selects every merchant. Unlike the client argument, the
                ' merchant string is not trimmed first.
                merchantssql.Append("SELECT " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & _
                                    " FROM " & _
                                    PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Merchants))
            ElseIf merchant.Contains("%") Then
                ' Any "%" switches to a LIKE match on the merchant name. Single quotes are
                ' doubled, so Joe's% becomes 'Joe''s%'.
                merchantssql.Append("SELECT " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & _
                                    " FROM " & _
                                    PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Merchants) & _
                                    " WHERE " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantName) & " LIKE '" & merchant.Replace("'", "''") & "'")
            Else
                ' Without wildcards the merchant name must match exactly, again with single quotes
                ' doubled.
                merchantssql.Append("SELECT " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & _
                                    " FROM " & _
                                     PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Merchants) & _
                                    " WHERE " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantName) & "='" & merchant.Replace("'", "''") & "'")
            End If

            ' connect to the database
            If dbaccessor.Connect <> Constants.cSuccess Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "Failed connecting to database", 0, New ErrorInfo)
                Exit Try
            End If

            ' setup for a merchant id read
            sqlfields = New SqlFieldDefinition
            sqlfields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId), SqlFieldDefinition.FieldType.NumberField)

            ' get a new reader class - releases message if for some reason one is left lying around
            dbrdr = dbaccessor.GetDatabaseReader

            ' If the reader is missing, the query fails or no rows come back, the merchant list
            ' stays empty. The client stage is then skipped and cFailed is returned.
            If dbrdr Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "Database reader is nothing", 0, New ErrorInfo)

            ' execute the reader
            ElseIf dbrdr.ExecuteReader(merchantssql.ToString, False, sqlfields) <> Constants.cSuccess Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, TextUtils.Concatenate("Failed executing reader. Sql=[", merchantssql.ToString, "]"), 0, New ErrorInfo)

            ' check some records were returned
            ElseIf Not dbrdr.HaveRecords Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "No Records matching", 0, New ErrorInfo)

            Else
                ' get all the Merchants into a temporary array
                EOF = False
                EndOfData = False

                ' EndOfData is never set inside the loop, so it ends only when GetRecord returns
                ' Nothing.
                Do While (Not EOF) And (Not EndOfData)
                    ' load some data
                    dbRecord = dbrdr.GetRecord
                    If dbRecord Is Nothing Then
                        ' no more records
                        EOF = True
                    Else
                        ' Grows the array by one per row, so after the n-th row it holds n
                        ' elements and the newest is at index n-1. _numMerchants is reset at
                        ' the start of each call.
                        ReDim Preserve _Merchants(_numMerchants)
                        _Merchants(_numMerchants).merchantiD = dbRecord.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
                        _numMerchants += 1
                    End If

                Loop
            End If

            ' release the reader
            dbrdr = Nothing

            ' deal with Clients now
            ' for each Merchants, for each client, get and update
            If _numMerchants > 0 Then
                ' Each merchant gets its own client query and reader. A failure for one merchant
                ' is logged, and the loop moves on to the next with that merchant's numClients
                ' left at 0.
                For i = 0 To _numMerchants - 1
                    _Merchants(i).numClients = 0

                    ' create a new clients search SQL
                    merchantssql = New System.Text.StringBuilder("")

                    ' Create SQL for all clients of the merchant
                    If client.Trim = "*" Then
                        ' A client argument that trims to "*" selects every client of the current
                        ' merchant.
                        merchantssql.Append("SELECT " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId) & _
                                            " FROM " & _
                                             PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients) & _
                                            " WHERE " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & _
                                            "=" & _Merchants(i).merchantiD)
                    Else
                        ' Otherwise the client name must match exactly, with single quotes
                        ' doubled, and only within the current merchant.
                        merchantssql.Append("SELECT " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId) & _
                                            " FROM " & _
                                            PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients) & _
                                            " WHERE " & _
                                            PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName) & "='" & client.Replace("'", "''") & "'" & _
                                            " AND " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & _
                                            "=" & _Merchants(i).merchantiD)
                    End If

                    ' setup for a client id read
                    sqlfields = New SqlFieldDefinition
                    sqlfields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId), SqlFieldDefinition.FieldType.NumberField)

                    ' get a new reader class - releases message if for some reason one is left lying around
                    dbrdr = dbaccessor.GetDatabaseReader

                    If dbrdr Is Nothing Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "Database reader is nothing", 0, New ErrorInfo)

                    ' execute the reader
                    ElseIf dbrdr.ExecuteReader(merchantssql.ToString, False, sqlfields) <> Constants.cSuccess Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, TextUtils.Concatenate("Failed executing reader. Sql=[", merchantssql.ToString, "]"), 0, New ErrorInfo)

                    ' check some records were returned
                    ElseIf Not dbrdr.HaveRecords Then
                        ' The log message shows the merchant and client arguments as passed in,
                        ' not the merchant id being searched.
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, TextUtils.Concatenate("No client records found matching [", merchant & ", " & client & "]"), 0, New ErrorInfo)
                    Else

                        ' get all the Clients into a temporary array
                        EOF = False
                        EndOfData = False

                        ' The status becomes cSuccess after the first merchant whose client query
                        ' returns rows, and later merchants cannot set it back to failed.
                        Do While (Not EOF) And (Not EndOfData)
                            ' load some data
                            dbRecord = dbrdr.GetRecord
                            If dbRecord Is Nothing Then
                                ' no more records
                                EOF = True
                            Else
                                ' Same growth pattern as the merchant array: after the n-th client
                                ' of this merchant, the array holds n ids.
                                ReDim Preserve _Merchants(i).clientsIds(_Merchants(i).numClients)
                                _Merchants(i).clientsIds(_Merchants(i).numClients) = dbRecord.GetIntegerValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId))
                                _Merchants(i).numClients += 1
                                ' _numClients is the total over all merchants and, like
                                ' _numMerchants, is reset at the start of each call.
                                _numClients += 1
                            End If

                        Loop

                        ' return an OK status
                        status = Constants.cSuccess

                    End If
                Next


            End If

        Catch ex As Exception
            ' Logged at Warn, while UnlockClient logs its exceptions at ErrorSev. The status stays
            ' as it was when the exception occurred.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, ex.Message, 0, New ErrorInfo)

        End Try

        Return status

    End Function

    ''' <summary>
    ''' No bounds checking. MerchantIdx should be below NumberofMerchants and ClientIdx below
    ''' GetClientCount(MerchantIdx). Other indexes throw IndexOutOfRangeException to the caller, and
    ''' calling before any GetClientstoUnlock throws NullReferenceException because _Merchants is
    ''' Nothing.
    ''' </summary>
    Public Function GetClientId(ByVal MerchantIdx As Integer, ByVal ClientIdx As Integer) As Integer
        Return _Merchants(MerchantIdx).clientsIds(ClientIdx)
    End Function

    ''' <summary>
    ''' Upper bound for ClientIdx in GetClientId. Returns 0 for a merchant whose client query found
    ''' nothing.
    ''' </summary>
    Public Function GetClientCount(ByVal MerchantIdx As Integer) As Integer
        Return _Merchants(MerchantIdx).numClients
    End Function

    ''' <summary>
    ''' Returns the merchant id stored at position MerchantIdx, for use with UnlockClient.
    ''' </summary>
    Public Function GetMerchantId(ByVal MerchantIdx As Integer) As Integer
        Return _Merchants(MerchantIdx).merchantiD
    End Function


    ''' <summary>
    ''' Reads the registration key from the server-info table into RegKey and returns cSuccess when
    ''' the final value is not empty. UnlockClient calls it before building the checksum.
    ''' </summary>
    Public Function GetQManagerRegKey(ByRef RegKey As String, ByVal dbconnectionInfo As DatabaseConnectionInfo) As Integer

        Const id As String = "GetQManagerRegKey"

        Dim status As Integer = Constants.cFailed
        Dim dbAccessor As New DatabaseAccessor(dbconnectionInfo)
        Dim serverInfoWhere As String = ""
        Dim dbrdr As IDatabaseReader = Nothing
        Dim sqlFields As SqlFieldDefinition
        Dim EOF As Boolean = False, EndOfData As Boolean = False
        Dim dbRecord As DatabaseRecord = Nothing

        ' created wild card to ignore 2008 from qmanager 
        serverInfoWhere = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ServiceName) & " LIKE '" & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.QManager) & "%'"

        Dim ServerInfoSql As New System.Text.StringBuilder("")

        ' The LIKE prefix is the field-name string returned for the QManager entry, used here as a
        ' value matched against ServiceName.
        ServerInfoSql.Append("SELECT " & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.RegKey) & " FROM " & PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.ServerInfo) & " WHERE " & serverInfoWhere)

        If dbAccessor.Connect <> Constants.cSuccess Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "Failed connecting to database", 0, New ErrorInfo)
        Else
            ' get a new reader class - releases message if for some reason one is left lying around
            sqlFields = New SqlFieldDefinition
            sqlFields.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.RegKey), SqlFieldDefinition.FieldType.StringField)
            dbrdr = dbAccessor.GetDatabaseReader

            If dbrdr Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "Database reader is nothing", 0, New ErrorInfo)

            ' execute the reader
            ElseIf dbrdr.ExecuteReader(ServerInfoSql.ToString, False, sqlFields) <> Constants.cSuccess Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, TextUtils.Concatenate("Failed executing reader. Sql=[", ServerInfoSql.ToString, "]"), 0, New ErrorInfo)

            ' check some records were returned
            ElseIf Not dbrdr.HaveRecords Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warn, "No Records matching", 0, New ErrorInfo)

            Else
                ' get all the servers into a temporary array
                EOF = False
                EndOfData = False

                ' Every matching row overwrites RegKey, so when several services match, the key
                ' from the last row read is the one returned.
                Do While (Not EOF) And (Not EndOfData)
                    ' load some data
                    dbRecord = dbrdr.GetRecord
                    If dbRecord Is Nothing Then
                        ' no more records
                        EOF = True
                    Else
                        RegKey = dbRecord.GetStringValue(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.RegKey))

                    End If
                Loop
            End If
        End If

        ' The result depends only on RegKey's final value. A non-empty key passed in by the caller
        ' survives a failed connection or query and still gives cSuccess. A Nothing RegKey
        ' compares equal to "" in Visual Basic and gives cFailed.
        If RegKey = "" Then
            _errorMessage = "Registration key is empty"
        Else
            status = Constants.cSuccess
        End If
        Return status
    End Function

    ''' <summary>
    ''' Holds the latest message set by UnlockClient or GetQManagerRegKey. It may come from an
    ''' earlier call.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property

    ''' <summary>
    ''' Number of merchants loaded by the latest GetClientstoUnlock call, and the bound for
    ''' MerchantIdx in the accessors.
    ''' </summary>
    Public ReadOnly Property NumberofMerchants() As Integer
        Get
            Return _numMerchants
        End Get
    End Property

    ''' <summary>
    ''' Total client ids loaded across all merchants in the latest call. Use GetClientCount for the
    ''' count per merchant.
    ''' </summary>
    Public ReadOnly Property NumberofClients() As Integer
        Get
            Return _numClients
        End Get
    End Property

End Class
