Option Strict On
Option Explicit On

Imports Zenvito.Library.Common
Imports System.Runtime.InteropServices
Imports Zenvito.Library.Database

''' <summary>
''' ComClass gives the class its ClassId as GUID. Keep all three IDs unchanged, because
''' COM clients find the class and its interfaces by these values.
''' </summary>
<ComClass(TDbAccessor.ClassId, TDbAccessor.InterfaceId, TDbAccessor.EventsId)> _
Public Class TDbAccessor
    '
    ' This code is needed to support COM
    '
    Public Const ClassId As String = "eaeca989-8614-4433-b56e-478f2e3b8d9e"
    Public Const InterfaceId As String = "efc62831-cebf-48ac-a9d7-f32e7b3a247e"
    Public Const EventsId As String = "a463c95d-5a93-441d-b3df-03057326e3e1"
    ' Private member variables
    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer

    ' Initializes database accessor.
    Private _database As DatabaseAccessor
    Private _dbConnectioninfo As DatabaseConnectionInfo
    Private _provider As DatabaseAccessor.Provider

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Connect to database
    '
    ' Arguments: <see comments in interface: definition.txt>
    '
    ' Returns:
    '
    ''' <summary>
    ''' Connects to a database.
    ''' </summary>
    ''' <param name="lProvider">Database provider.</param>
    ''' <param name="strDsn">ODBC datasource name.</param>
    ''' <param name="strDbName">Database name.</param>
    ''' <param name="strDbSchema">Database schema.</param>
    ''' <param name="strUserId">User identifier.</param>
    ''' <param name="strPassword">User password.</param>
    ''' <param name="bUseWindowsAuthentication">Use windows authentication.</param>
    ''' <param name="strIpAddress">Ip address.</param>
    ''' <param name="lPortNumber">Port number.</param>
    ''' <param name="lReadTimeout">Read timeout.</param>
    ''' <param name="strSalt">Encryption salt.</param>
    ''' <param name="lProtocolVersion">Protocol version.</param>
    ''' <returns>0 if connectsuccessful, else non zero.</returns>
    ''' <remarks></remarks>
    Public Function ConnectToDatabase(lProvider As DatabaseAccessor.Provider,
                                      strDsn As String,
                                      strDbName As String,
                                      strDbSchema As String,
                                      strUserId As String,
                                      strPassword As String,
                                      bUseWindowsAuthentication As Boolean,
                                      strIpAddress As String,
                                      lPortNumber As Integer,
                                      lReadTimeout As Integer,
                                      strSalt As String,
                                      lProtocolVersion As Integer) As Integer
        ' AppServer uses the address, port, timeout, salt, protocol, schema and database name.
        ' Other providers use the DSN, database name, credentials, schema and Windows
        ' authentication flag. Arguments that the chosen branch does not use are ignored. Both
        ' branches connect at once with forceConnect True, so 1 means the settings could not
        ' connect.
        Try

            ' Check if MSSQL or ASA
            If lProvider = DatabaseAccessor.Provider.AppServer Then
                _provider = DatabaseAccessor.Provider.AppServer
                ' Create connection info
                _dbConnectioninfo = New DatabaseConnectionInfo(strIpAddress, lPortNumber, lReadTimeout,
                                                                           strSalt, lProtocolVersion,
                                                                           strDbSchema, False, strDbName)
            Else
                _provider = lProvider
                ' Create connection info
                _dbConnectioninfo = New DatabaseConnectionInfo(strDsn, strDbName, strUserId, strPassword, strDbSchema, bUseWindowsAuthentication, False, lProvider)
            End If

            ' Connect to database
            Return InternalConnect(True)
        Catch ex As Exception
            ApplicationLog.LogException(ex)

            m_strErrorMessage = ex.Message
            Return 1
        End Try
    End Function
    ''' <summary>
    ''' Connect to database.
    ''' </summary>
    ''' <param name="dbConnectionInfo">Database connection info.</param>
    ''' <returns>0 if connect successful else 1.</returns>
    ''' <remarks></remarks>
    Public Function ConnectToDatabase(ByRef dbConnectionInfo As DatabaseConnectionInfo) As Integer
        ' _provider is not changed here. Whether connections open for each call therefore follows
        ' the provider set by an earlier ConnectToDatabase call, or the enum's default value.
        Try
            ' Set connection info
            _dbConnectioninfo = dbConnectionInfo

            ' Connect to database
            Return InternalConnect(True)
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            m_strErrorMessage = ex.Message
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Connect to database.
    ''' </summary>
    ''' <param name="forceConnect">Force connection.</param>
    ''' <returns>0 if connected else 1.</returns>
    ''' <remarks></remarks>
    Private Function InternalConnect(forceConnect As Boolean) As Integer
        Dim lRetVal As Integer = 1

        ' Connect only for mssql. For asa pass in force connect as true after the calling function completes opening recordset.
        If Not forceConnect And Not _provider = DatabaseAccessor.Provider.AppServer Then
            lRetVal = 0
        Else
            _database = New DatabaseAccessor(_dbConnectioninfo)
            ' On failure both the accessor and the connection info are cleared, so no stored
            ' settings remain. ConnectToDatabase must be called again to restore them.
            If _database.Connect() <> 0 Then
                m_strErrorMessage = _database.ErrorInformation.ErrorMessage
                _database = Nothing
                _dbConnectioninfo = Nothing
            Else
                lRetVal = 0
            End If
        End If

        Return lRetVal
    End Function

    ''' <summary>
    ''' Disconnect from databases.
    ''' </summary>
    ''' <param name="forceDisconnect">Force disconnect.</param>
    ''' <returns>0 if disconnnected successfully else 1.</returns>
    ''' <remarks></remarks>
    Private Function InternalDisconnect(forceDisconnect As Boolean) As Integer
        Dim lRetVal As Integer = 1

        ' This pairs with InternalConnect(False). Only AppServer connections, which are opened for
        ' each call, are closed here. Other providers stay connected until DisconnectFromDatabase
        ' passes True.
        If Not forceDisconnect And Not _provider = DatabaseAccessor.Provider.AppServer Then
            lRetVal = 0
        Else
            ' Disconnect from database
            If _database IsNot Nothing Then
                _database.Disconnect()
            End If

            _database = Nothing

            lRetVal = 0
        End If

        Return lRetVal
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Disconnect from database
    '
    ' Arguments:
    '
    ' Returns:
    '
    ''' <summary>
    ''' Disconnect from database. 
    ''' </summary>
    ''' <returns>0 if disconnected successfully.</returns>
    ''' <remarks></remarks>
    Public Function DisconnectFromDatabase() As Integer
        ' Passing True closes the connection for every provider. Clearing the connection info
        ' leaves nothing to reconnect with until ConnectToDatabase is called again.
        Try
            ' Disconnect from database.
            Dim lRetVal As Integer = InternalDisconnect(True)

            _dbConnectioninfo = Nothing

            Return lRetVal
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            m_strErrorMessage = ex.Message
            Return 1
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Begin trans
    '
    ' Arguments:
    '
    ' Returns:
    '
    Public Function BeginTransaction() As Integer
        Try
            ' An AppServer connection lasts only for one call, so no transaction could span
            ' several calls. For AppServer the request is skipped and 0 is returned. For other
            ' providers a missing accessor raises an exception and returns 1.
            If _provider <> DatabaseAccessor.Provider.AppServer Then _database.BeginTransaction()

            Return 0
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            m_strErrorMessage = ex.Message
            Return 1
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Rollback trans
    '
    ' Arguments:
    '
    ' Returns:
    '
    Public Function RollbackTransaction() As Integer
        Try
            ' Skipped for AppServer, as in BeginTransaction.
            If _provider <> DatabaseAccessor.Provider.AppServer Then _database.RollbackTransaction()

            Return 0
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            m_strErrorMessage = ex.Message
            Return 1
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Commit trans
    '
    ' Arguments:
    '
    ' Returns:
    '
    Public Function CommitTransaction() As Integer
        Try
            ' Skipped for AppServer, as in BeginTransaction.
            If _provider <> DatabaseAccessor.Provider.AppServer Then _database.CommitTransaction()
            Return 0
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            m_strErrorMessage = ex.Message
            Return 1
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Generic routine to get 1 or more records for 1 or more fields
    '          from the database. Each field must be an unique column.
    '          For example: SELECT FirstName, LastName, LoginName FROM User WHERE LoginName = "master"
    '          That would get 3 fields for a single record.
    '
    ' Arguments: strSql - The SQL statement
    '   oFieldDef - User definition of fields returned from strSql. 
    '                A Field definition object. See comment blocks in 
    '                the TTableFieldDef for more information.
    '
    ' Returns: 0 - Success
    '           1={ Failure.
    '
    ''' <summary>
    ''' Get records from database. Pass the predifined where fields in the parameters.
    ''' </summary>
    ''' <param name="strSql">Sql statement to exexute.</param>
    ''' <param name="oFieldDef">Field list.</param>
    ''' <param name="oRecords">Records returned from database.</param>
    ''' <param name="lNumRecords">Number of records.</param>
    ''' <param name="parameters">Parammeters from sql statement where.</param>
    ''' <returns>0 if successfull.</returns>
    ''' <remarks></remarks>
    Public Function GetRecord(strSql As String,
                              ByRef oFieldDef As TTableFieldDef,
                              ByRef oRecords As TTableRecord(),
                              ByRef lNumRecords As Integer,
                              Optional ByRef parameters As QueryParameters = Nothing) As Integer
        Dim rdr As IDatabaseReader = Nothing
        Dim oDbRecord As DatabaseRecord
        Dim lIndex As Integer
        Dim strFieldName As String
        Dim bDone As Boolean = False
        Dim lRetVal As Integer = 1

        Try
            ' This stays 1 when connecting or ExecuteReader fails. If the connect fails,
            ' lNumRecords is left untouched.
            Dim returnValue As Integer = 1

            ' Connect to database
            If InternalConnect(False) = 0 Then
                lNumRecords = 0

                ' Open reader
                rdr = _database.GetDatabaseReader()

                If parameters Is Nothing Then
                    lRetVal = rdr.ExecuteReader(strSql, False, GetSqlDefinitionObject(oFieldDef))
                Else
                    lRetVal = rdr.ExecuteReader(strSql, False, GetSqlDefinitionObject(oFieldDef), parameters)
                End If

                If lRetVal <> 0 Then
                    m_strErrorMessage = rdr.ErrorInformation.ErrorMessage
                Else
                    ' Check that we have at least 1 record.  If not, don't bother reading record as we will 
                    ' just get a runtime error.
                    If Not rdr.HaveRecords() Then
                        ' No records
                        returnValue = 0
                    Else
                        lNumRecords = 0

                        ' Read all records
                        Do Until bDone
                            ' Get the record
                            oDbRecord = rdr.GetRecord()

                            ' null means no more records
                            If oDbRecord Is Nothing Then
                                bDone = True
                            Else
                                ' The array grows by one slot per record, so after at least one
                                ' record its length equals lNumRecords. With no records the array
                                ' is left as it was passed in, so callers should go by
                                ' lNumRecords, not the array length.
                                ReDim Preserve oRecords(lNumRecords)
                                oRecords(lNumRecords) = New TTableRecord

                                ' Loop through the fields and add to record
                                For lIndex = 0 To oFieldDef.lNumberOfFields - 1
                                    strFieldName = oFieldDef.GetFieldName(lIndex)

                                    ' LONG and INT are both read through GetIntegerValue. Any type
                                    ' other than LONG, INT, INT64 and DOUBLE, including strings,
                                    ' is read as a string.
                                    Select Case oFieldDef.GetFieldDataType(strFieldName)
                                        Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_LONG,
                                             TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT
                                            oRecords(lNumRecords).AddFieldValue(strFieldName, oDbRecord.GetIntegerValue(strFieldName))
                                        Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT64
                                            oRecords(lNumRecords).AddFieldValue(strFieldName, oDbRecord.GetInt64Value(strFieldName))
                                        Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_DOUBLE
                                            oRecords(lNumRecords).AddFieldValue(strFieldName, oDbRecord.GetDoubleValue(strFieldName))
                                        Case Else
                                            oRecords(lNumRecords).AddFieldValue(strFieldName, oDbRecord.GetStringValue(strFieldName))
                                    End Select
                                Next


                                lNumRecords += 1
                            End If
                        Loop
                    End If

                    ' Close the reader
                    rdr.CloseReader()

                    ' Clean up
                    returnValue = 0
                End If

                ' Disconnect from database
                InternalDisconnect(False)

            End If

            Return returnValue
        Catch ex As Exception
            ApplicationLog.LogException(ex)

            m_strErrorMessage = ex.Message

            ' Close record set if open
            If rdr IsNot Nothing Then rdr.CloseReader()

            ' Disconnect from database
            InternalDisconnect(False)

            Return 1
        End Try

    End Function

    ''' <summary>
    ''' Maps the caller's field types to reader column definitions. Strings get size 512, INT and
    ''' LONG map to INTEGER_FIELD_TYPE, and INT64 maps to LONG_FIELD_TYPE. Fields of any other type
    ''' are not added, so they are missing from the definition and from its field list.
    ''' </summary>
    Private Function GetSqlDefinitionObject(ByRef fieldDef As TTableFieldDef) As SqlFieldDefinition
        Dim lCurField As Integer = 0
        Dim sfd As New SqlFieldDefinition()
        Dim strFieldName As String = ""

        ' Setup the field
        For lCurField = 0 To fieldDef.lNumberOfFields - 1
            strFieldName = fieldDef.GetFieldName(lCurField)
            Select Case fieldDef.GetFieldDataType(strFieldName)
                Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_STRING
                    sfd.AddField(strFieldName, SqlFieldDefinition.FieldType.CHAR_FIELD_TYPE, 512)
                Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT,
                     TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_LONG
                    sfd.AddField(strFieldName, SqlFieldDefinition.FieldType.INTEGER_FIELD_TYPE)
                Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT64
                    sfd.AddField(strFieldName, SqlFieldDefinition.FieldType.LONG_FIELD_TYPE)
                Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_DOUBLE
                    sfd.AddField(strFieldName, SqlFieldDefinition.FieldType.DOUBLE_FIELD_TYPE)
                Case Else

            End Select
        Next

        Return sfd

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Add new record record.
    '
    ' Arguments: strTableName - Table name.
    '   oFieldDef - Column data type information.
    '   oRecords - Records to add.
    '
    ' Returns:
    '
    ''' <summary>
    ''' Add record(s) to table.
    ''' </summary>
    ''' <param name="strTableName">Table name.</param>
    ''' <param name="oFieldDef">Field list.</param>
    ''' <param name="oRecords">Records to add.</param>
    ''' <returns>0 if successfull.</returns>
    ''' <remarks></remarks>
    Public Function AddRecord(strTableName As String, ByRef oFieldDef As TTableFieldDef, ByRef oRecords As TTableRecord()) As Integer
        Dim strSql As New System.Text.StringBuilder("")
        Dim lRecIndex As Integer
        Dim lFldIndex As Integer
        Dim strFieldName As String
        Dim strFieldList As String = ""
        Dim bFailed As Boolean = False

        Try
            Dim lRetVal As Integer = 1
            Dim parameters As QueryParameters

            ' Connect to database
            If InternalConnect(False) = 0 Then

                ' Create field list 
                strFieldList = GetSqlDefinitionObject(oFieldDef).GetFieldList()

                ' Each record is inserted by its own statement with new parameters. A failed
                ' insert does not stop the loop, so later records are still added, and the result
                ' is 1 if any insert failed. No transaction is opened here. An empty array inserts
                ' nothing and returns 0, while a Nothing array raises an exception and returns 1.
                For lRecIndex = 0 To oRecords.Length - 1
                    parameters = New QueryParameters()
                    strSql = New System.Text.StringBuilder("")

                    strSql.Append("INSERT INTO " & strTableName & " (" & strFieldList & ") VALUES (")

                    For lFldIndex = 0 To oFieldDef.lNumberOfFields - 1
                        strFieldName = oFieldDef.GetFieldName(lFldIndex)

                        ' Placeholders are named by field position. For example, three fields give
                        ' 'VALUES (@0value,@1value,@2value)'.
                        strSql.Append("@" & lFldIndex & "value")
                        Select Case oFieldDef.GetFieldDataType(strFieldName)
                            Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_DOUBLE
                                ' Numeric values are turned into text with CStr and then converted
                                ' by TextUtils. INT64 uses the same LONG conversion and parameter
                                ' type as LONG.
                                parameters.AddParameter("@" & lFldIndex & "value", SqlFieldDefinition.FieldType.DOUBLE_FIELD_TYPE, TextUtils.ConvertToDouble(CStr(oRecords(lRecIndex).GetFieldValue(strFieldName))), oRecords(lRecIndex).GetFieldSensitivity(strFieldName))

                            Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT
                                parameters.AddParameter("@" & lFldIndex & "value", SqlFieldDefinition.FieldType.INTEGER_FIELD_TYPE, TextUtils.ConvertToInt(CStr(oRecords(lRecIndex).GetFieldValue(strFieldName))), oRecords(lRecIndex).GetFieldSensitivity(strFieldName))

                            Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_LONG
                                parameters.AddParameter("@" & lFldIndex & "value", SqlFieldDefinition.FieldType.LONG_FIELD_TYPE, TextUtils.ConvertToLong(CStr(oRecords(lRecIndex).GetFieldValue(strFieldName))), oRecords(lRecIndex).GetFieldSensitivity(strFieldName))

                            Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT64
                                parameters.AddParameter("@" & lFldIndex & "value", SqlFieldDefinition.FieldType.LONG_FIELD_TYPE, TextUtils.ConvertToLong(CStr(oRecords(lRecIndex).GetFieldValue(strFieldName))), oRecords(lRecIndex).GetFieldSensitivity(strFieldName))

                            Case Else
                                parameters.AddParameter("@" & lFldIndex & "value", SqlFieldDefinition.FieldType.CHAR_FIELD_TYPE, oRecords(lRecIndex).GetFieldValue(strFieldName), oRecords(lRecIndex).GetFieldSensitivity(strFieldName))
                        End Select

                        If lFldIndex < oFieldDef.lNumberOfFields - 1 Then strSql.Append(",")
                    Next

                    strSql.Append(")")

                    ' Execute add
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, strSql.ToString)
                    ' The logged text holds only placeholders, because the values are passed in
                    ' parameters. Only -1 from ExecuteNonQuery counts as failure.
                    If _database.ExecuteNonQuery(strSql.ToString(), False, parameters) = -1 Then
                        m_strErrorMessage = "Failed adding record"
                        bFailed = True
                    End If
                Next

                ' Disconnect from database
                InternalDisconnect(False)

                ' Set return value
                If Not bFailed Then lRetVal = 0

            End If


            Return lRetVal
        Catch ex As Exception
            ApplicationLog.LogException(ex)

            m_strErrorMessage = ex.Message

            ' Disconnect from database
            InternalDisconnect(False)

            Return 1
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Modify record(s).
    '
    ' Arguments: strSql - The sql statement.
    '             oFieldDef - Column data type information.
    '             oRecord - Record to modify.
    '             whereParameters - Parameters used in the where clause.
    '
    ' Returns:
    '
    ''' <summary>
    ''' Modify record(s). Update table set from the field values. Add 
    ''' the where clause with place holder values and pass in the parameters
    ''' with values for the place holders.
    ''' </summary>
    ''' <param name="strSql">Sql statement to execute.</param>
    ''' <param name="oFieldDef">Field list.</param>
    ''' <param name="oRecord">Record to update.</param>
    ''' <param name="whereParameters">Parameters used in sql where statement.</param>
    ''' <returns>0 if successful.</returns>
    ''' <remarks>Passing in the where parammeters is optional, but if using a
    ''' where statement with place holders with no parameters passed in then the query will fail.
    ''' </remarks>
    Public Function ModifyRecord(strSql As String,
                                 oFieldDef As TTableFieldDef,
                                 ByRef oRecord As TTableRecord,
                                 Optional ByRef whereParameters As QueryParameters = Nothing) As Integer
        Dim lFldIndex As Integer
        Dim strFieldName As String
        ' Only the word after FROM and the text from WHERE onward are taken from strSql; the rest
        ' is dropped and rebuilt as an UPDATE. Example: 'SELECT A, B FROM Users WHERE Id = @id'
        ' with fields A and B gives 'UPDATE Users SET A=@0value,B=@1value WHERE Id = @id'.
        Dim strWhere As String = GetWhereClause(strSql)
        Dim strUpdate As New System.Text.StringBuilder("")
        Dim strTable As String = GetTableName(strSql)
        Dim strFieldUpdates() As String = {}
        Dim lFieldUpdateIndex As Integer = 0
        Dim strSetValues As String = ""
        Dim parameters As New QueryParameters()

        Try
            Dim lRetVal As Integer = 1

            ' Connect to database
            If InternalConnect(False) = 0 Then

                ' Check table name exists
                If strTable = "" Then
                    m_strErrorMessage = "Failed extracting table name from sql. SQL=" & strSql
                Else
                    GetSqlDefinitionObject(oFieldDef)

                    ' Create update string
                    strUpdate.Append("UPDATE ")
                    strUpdate.Append(strTable)
                    strUpdate.Append(" SET ")

                    ' Create set values
                    For lFldIndex = 0 To oFieldDef.lNumberOfFields - 1
                        strFieldName = oFieldDef.GetFieldName(lFldIndex)

                        ' don't modify the linked field
                        If Not oFieldDef.IsLinkedField(strFieldName) Then

                            Select Case oFieldDef.GetFieldDataType(strFieldName)
                                Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_DOUBLE
                                    ReDim Preserve strFieldUpdates(lFieldUpdateIndex)
                                    ' Placeholders are numbered by lFieldUpdateIndex, which counts
                                    ' only non-linked fields, so the names stay consecutive when
                                    ' linked fields are skipped. Where parameters must not use
                                    ' @<n>value names, or they clash with these.
                                    strFieldUpdates(lFieldUpdateIndex) = strFieldName & "=" & "@" & lFieldUpdateIndex & "value"
                                    parameters.AddParameter("@" & lFieldUpdateIndex & "value", SqlFieldDefinition.FieldType.DOUBLE_FIELD_TYPE, TextUtils.ConvertToDouble(CStr(oRecord.GetFieldValue(strFieldName))), oRecord.GetFieldSensitivity(strFieldName))
                                    lFieldUpdateIndex += 1

                                Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT
                                    ReDim Preserve strFieldUpdates(lFieldUpdateIndex)
                                    strFieldUpdates(lFieldUpdateIndex) = strFieldName & "=" & "@" & lFieldUpdateIndex & "value"
                                    parameters.AddParameter("@" & lFieldUpdateIndex & "value", SqlFieldDefinition.FieldType.INTEGER_FIELD_TYPE, TextUtils.ConvertToInt(CStr(oRecord.GetFieldValue(strFieldName))), oRecord.GetFieldSensitivity(strFieldName))
                                    lFieldUpdateIndex += 1

                                Case TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_LONG,
                                     TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT64
                                    ReDim Preserve strFieldUpdates(lFieldUpdateIndex)
                                    strFieldUpdates(lFieldUpdateIndex) = strFieldName & "=" & "@" & lFieldUpdateIndex & "value"
                                    parameters.AddParameter("@" & lFieldUpdateIndex & "value", SqlFieldDefinition.FieldType.LONG_FIELD_TYPE, TextUtils.ConvertToLong(CStr(oRecord.GetFieldValue(strFieldName))), oRecord.GetFieldSensitivity(strFieldName))
                                    lFieldUpdateIndex += 1

                                Case Else
                                    ReDim Preserve strFieldUpdates(lFieldUpdateIndex)
                                    strFieldUpdates(lFieldUpdateIndex) = strFieldName & "=" & "@" & lFieldUpdateIndex & "value"
                                    parameters.AddParameter("@" & lFieldUpdateIndex & "value", SqlFieldDefinition.FieldType.CHAR_FIELD_TYPE, oRecord.GetFieldValue(strFieldName), oRecord.GetFieldSensitivity(strFieldName))
                                    lFieldUpdateIndex += 1
                            End Select

                            ' Admin set values together
                            If strSetValues <> "" Then strSetValues = strSetValues & ","

                            strSetValues = strSetValues & strFieldUpdates(lFieldUpdateIndex - 1)
                        End If
                    Next

                    ' add the whereparammeters
                    If whereParameters IsNot Nothing Then parameters.AddParameters(whereParameters)

                    ' Now add the update string values
                    strUpdate.Append(strSetValues & " ")

                    ' Now add the where clause
                    strUpdate.Append(strWhere)

                    ' Where parameters are added after the SET parameters. Only -1 counts as
                    ' failure, and any other result returns 0.
                    If _database.ExecuteNonQuery(strUpdate.ToString(), False, parameters) = -1 Then
                        m_strErrorMessage = "Failed updating record(s)"
                    Else
                        lRetVal = 0
                    End If

                End If

                ' Disconnect
                InternalDisconnect(False)

            End If
            Return lRetVal
        Catch ex As Exception
            ApplicationLog.LogException(ex)

            m_strErrorMessage = ex.Message

            ' Disconnect
            InternalDisconnect(False)

            Return 1
        End Try
    End Function

    Private Function GetTableName(strSql As String) As String
        Dim lIndex As Integer
        Dim bDone As Boolean = False
        Dim strWords() As String

        ' The statement is split on single spaces only. A table name is found only when FROM and
        ' the name are separated by spaces, and any punctuation or line break joined to the word
        ' stays in the name. The result is empty when there is no FROM word or FROM is the last
        ' word.
        strWords = strSql.Split(New Char() {" "c})

        ' Find the word "from" and after it will be the table name
        lIndex = 0
        bDone = False
        Dim strTableName As String = ""
        Do While lIndex < strWords.Length And bDone = False
            If strWords(lIndex).ToUpper = "FROM" Then
                ' Next word should be table
                If lIndex < strWords.Length - 1 Then
                    strTableName = strWords(lIndex + 1)
                    bDone = True
                End If
            End If
            lIndex += 1
        Loop

        Return strTableName
    End Function

    Private Function GetWhereClause(strSql As String) As String
        Dim lPos As Integer

        ' This matches the first ' WHERE ' in any letter case, with a space on both sides. InStr
        ' is 1-based, so Substring(lPos) starts just after the leading space. Example: 'x WHERE y'
        ' gives lPos 2 and returns 'WHERE y'. Anything after WHERE, such as ORDER BY, is kept.
        ' With no match the result is empty, and the UPDATE then has no where clause and applies
        ' to every row.
        lPos = InStr(UCase(strSql), " WHERE ")
        If lPos > 0 Then
            ' Substring is 0-based while lPos is 1-based, so the leading space is skipped and the
            ' text starts at WHERE.
            Return strSql.Substring(lPos)
        Else
            Return ""
        End If
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Execute a SQL statement. This function is intended to run
    '          SQL statements that change data.
    '          For example: UPDATE, SELECT and DELETE if your application
    '          layer can guarentee that only 1 record can be deleted and
    '          you want to use embedded SQL.
    '
    ' Arguments: strSql - The SQL statement to execute.
    '            parameters - Parameters used in the SQL statement.
    ' Returns: ErrorCode - DATABASE_SUCCESS=0=Success
    '           1={ErrorCode}=COM error
    '           availability.
    '           ErrorCode could be anything to indicate the failure. Just make sure
    '           it is non zero.
    ''' <summary>
    ''' Executes any sql statement that does not return values. Pass in a
    ''' paramterized sql statement and pass in the values for the parameters in the
    ''' parameters field
    ''' </summary>
    ''' <param name="strSql">Sql statement to execute.</param>
    ''' <param name="parameters">Parameters used for varaibles used in sql statement.</param>
    ''' <returns>0 if successful.</returns>
    ''' <remarks>Passing in the where parammeters is optional, but if using a
    ''' statement with place holders with no parameters passed in then the query will fail.
    ''' </remarks>
    Public Function ExecuteSQL(strSql As String,
                               Optional ByRef parameters As QueryParameters = Nothing) As Integer
        Dim lRetVal As Integer = 1

        Try
            ' Connect to database
            If InternalConnect(False) = 0 Then

                ' No need to create field definition object as we are only inserting
                ' or updating
                Dim returnValue As Integer

                ' Without parameters the statement must contain no placeholders, since nothing
                ' supplies their values.
                If parameters IsNot Nothing Then
                    returnValue = _database.ExecuteNonQuery(strSql, False, parameters)
                Else
                    returnValue = _database.ExecuteNonQuery(strSql, False)
                End If

                If returnValue = -1 Then
                    m_strErrorMessage = "Failed executing query"
                    lRetVal = 1
                Else
                    lRetVal = 0
                End If

                ' Disconnect from database
                InternalDisconnect(False)
            End If

            Return lRetVal
        Catch ex As Exception
            ApplicationLog.LogException(ex)

            m_strErrorMessage = ex.Message
            InternalDisconnect(False)
            Return 1
        End Try
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function Name:
    '
    ' Purpose: Generic routine to get 1 literal value for 1 field from the database.
    '          Not to be used to get more than 1 field.
    '
    ' Arguments: strSql - The SQL statement
    '            varValue - The returned value
    '            lDataType - The data type of the value.
    '            parameters - Parameters used in the SQL statement.
    ' Returns: ErrorCode
    '           DATABASE_SUCCESS=0=Success
    '           1={ErrorCode}=COM error
    '           availability.
    '           ErrorCode could be anything to indicate the failure. Just make sure
    '           it is non zero.
    ''' <summary>
    ''' Generic function to get individual values of specific type.
    ''' </summary>
    ''' <param name="strSql">Sql statement to execute.</param>
    ''' <param name="varValue">Return value.</param>
    ''' <param name="lDataType">Lata type to return.</param>
    ''' <param name="parameters">Parameters used to query.</param>
    ''' <returns>0 if successfull</returns>
    ''' <remarks></remarks>
    Public Function GenericGetValue(strSql As String,
                                    ByRef varValue As Object,
                                    lDataType As SqlFieldDefinition.FieldType,
                                    Optional ByRef parameters As QueryParameters = Nothing) As Integer
        Dim strValue As String = ""
        Dim sqlFieldDef As New SqlFieldDefinition()
        Dim rtn As Integer = 1

        Try
            Dim lRetVal As Integer = 1

            ' Connect to database
            If InternalConnect(False) = 0 Then

                ' A LONG request is read as INTEGER_FIELD_TYPE, the same as INT. Any type other
                ' than these and DOUBLE is read as text of size 512.
                Select Case lDataType
                    Case SqlFieldDefinition.FieldType.LONG_FIELD_TYPE,
                         SqlFieldDefinition.FieldType.INTEGER_FIELD_TYPE
                        sqlFieldDef.AddField("Value", SqlFieldDefinition.FieldType.INTEGER_FIELD_TYPE)
                    Case SqlFieldDefinition.FieldType.DOUBLE_FIELD_TYPE
                        sqlFieldDef.AddField("Value", SqlFieldDefinition.FieldType.DOUBLE_FIELD_TYPE)
                    Case Else
                        sqlFieldDef.AddField("Value", SqlFieldDefinition.FieldType.CHAR_FIELD_TYPE, 512)
                End Select

                If parameters Is Nothing Then
                    ' ExecuteScaler signals success with 0, while ExecuteNonQuery signals failure
                    ' with -1.
                    rtn = _database.ExecuteScaler(strSql, strValue, sqlFieldDef)
                Else
                    rtn = _database.ExecuteScaler(strSql, strValue, sqlFieldDef, parameters)
                End If

                If rtn <> 0 Then
                    m_strErrorMessage = "Failed executing sql query"
                Else
                    ' varValue always receives the String filled by ExecuteScaler, whatever type
                    ' lDataType asks for. On failure varValue is left unchanged.
                    varValue = strValue
                    lRetVal = 0
                End If

                ' Disconnect from database
                InternalDisconnect(False)
            End If

            Return lRetVal
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            m_strErrorMessage = ex.Message
            InternalDisconnect(False)
            Return 1
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Purpose: Returns a database connection info object.
    ' Arguments:
    ' Returns: 
    Public Function GetDatabaseConnectionInfoObject() As DatabaseConnectionInfo
        ' Returns the stored reference. It is Nothing before any connect, after
        ' DisconnectFromDatabase, and after a failed connect.
        GetDatabaseConnectionInfoObject = _dbConnectioninfo
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Purpose: Returns a database object.
    ' Arguments:
    ' Returns: 
    Public Function GetDatabaseObject() As DatabaseAccessor
        ' For AppServer, _database is Nothing between calls, so an accessor is connected on demand
        ' and returned still connected. If that connect fails, Nothing is returned and
        ' strErrorMessage holds the reason. Other providers return the accessor from
        ' ConnectToDatabase as it is.
        If _database Is Nothing And _provider.Equals(DatabaseAccessor.Provider.AppServer) Then
            InternalConnect(False)
        End If

        GetDatabaseObject = _database
    End Function

    Public ReadOnly Property strErrorMessage As String
        Get
            Return m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property
End Class
