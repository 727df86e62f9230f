Imports Zenvito.Library.Common

''' <summary>
''' Shared helpers that build single-statement SQL text, run it through a DatabaseAccessor or its
''' reader and report outcomes through sentinel return values rather than exceptions. The query
''' helpers log each failure at error severity together with the SQL text.
''' </summary>
Public Class DatabaseUtils


    ''' <summary>
    ''' Returns the largest value of fieldName across the whole table, converted by
    ''' TextUtils.ConvertToInt, or -1 when an argument is Nothing or the query fails. A caller
    ''' cannot tell a failure from a stored maximum of -1. Table and field names go into the SQL
    ''' unquoted and unescaped, so they must be plain identifiers.
    ''' </summary>
    Public Shared Function GetMaximumFieldValue(ByRef database As DatabaseAccessor, _
                                                ByVal tableName As String, _
                                                ByVal fieldName As String) As Integer


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        ' -1 is the failure result that every early exit below returns.
        Dim returnValue As Integer = -1
        Dim value As String = ""


        If database Is Nothing Or tableName Is Nothing Or fieldName Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        ' Describes the single scalar column to ExecuteScaler as an integer.
        fieldDefinition.AddField(fieldName, SqlFieldDefinition.FieldType.FieldTypeInteger, 0)

        ' For table Orders and field OrderId this builds "SELECT MAX(OrderId) FROM Orders".
        sql.Append("SELECT MAX(")
        sql.Append(fieldName)
        sql.Append(") FROM ")
        sql.Append(tableName)

        ' ExecuteScaler signals failure with a true (nonzero) result, so this branch is the error
        ' path. On success the scalar arrives as text in value.
        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed getting maximum field value. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        ' The lookup methods check value for emptiness first; this one does not, so whatever
        ' ConvertToInt yields for the returned text becomes the result.
        returnValue = TextUtils.ConvertToInt(value)

        Return returnValue

    End Function

    ''' <summary>
    ''' Returns returnFieldName, as an integer, from the row where searchFieldName equals a text
    ''' value. -1 covers a Nothing argument, a failed query or an empty scalar, so it cannot be told
    ''' apart from a stored -1.
    ''' </summary>
    Public Shared Function GetIntegerFieldValue(ByRef database As DatabaseAccessor, _
                                                ByVal tableName As String, _
                                                ByVal returnFieldName As String, _
                                                ByVal searchFieldName As String, _
                                                ByVal searchFieldValue As String) As Integer


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        Dim returnValue As Integer = -1
        Dim value As String = ""


        If database Is Nothing Or tableName Is Nothing Or returnFieldName Is Nothing Or searchFieldName Is Nothing Or searchFieldValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        fieldDefinition.AddField(returnFieldName, SqlFieldDefinition.FieldType.FieldTypeInteger, 0)

        sql.Append("SELECT ")
        sql.Append(returnFieldName)
        sql.Append(" FROM ")
        sql.Append(tableName)
        sql.Append(" WHERE ")
        sql.Append(searchFieldName)
        sql.Append("='")
        ' Single quotes in the value are doubled so it stays one SQL string literal: it's becomes
        ' 'it''s'. Only the value is escaped; the table and field names are not.
        sql.Append(searchFieldValue.Replace("'", "''"))
        sql.Append("'")

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed getting field value. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        ' Empty scalar text leaves the -1 default in place rather than being converted.
        If value.Length > 0 Then returnValue = TextUtils.ConvertToInt(value)

        Return returnValue

    End Function

    ''' <summary>
    ''' Same lookup with a numeric key, which is appended without quotes. searchFieldValue 42 on
    ''' field Id gives "... WHERE Id=42", so the column must compare correctly against a bare
    ''' number.
    ''' </summary>
    Public Shared Function GetIntegerFieldValue(ByRef database As DatabaseAccessor, _
                                                ByVal tableName As String, _
                                                ByVal returnFieldName As String, _
                                                ByVal searchFieldName As String, _
                                                ByVal searchFieldValue As Integer) As Integer


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        Dim returnValue As Integer = -1
        Dim value As String = ""


        If database Is Nothing Or tableName Is Nothing Or returnFieldName Is Nothing Or searchFieldName Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        fieldDefinition.AddField(returnFieldName, SqlFieldDefinition.FieldType.FieldTypeInteger, 0)

        sql.Append("SELECT ")
        sql.Append(returnFieldName)
        sql.Append(" FROM ")
        sql.Append(tableName)
        sql.Append(" WHERE ")
        sql.Append(searchFieldName)
        sql.Append("=")
        sql.Append(searchFieldValue)

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed getting field value. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        If value.Length > 0 Then returnValue = TextUtils.ConvertToInt(value)

        Return returnValue

    End Function

    ''' <summary>
    ''' Takes a condition written by the caller, which is appended verbatim after WHERE. The caller
    ''' must quote and escape any values inside it, as in "Status='A' AND Id&gt;10".
    ''' </summary>
    Public Shared Function GetIntegerFieldValue(ByRef database As DatabaseAccessor, _
                                                ByVal tableName As String, _
                                                ByVal returnFieldName As String, _
                                                ByVal whereClause As String) As Integer


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        Dim returnValue As Integer = -1
        Dim value As String = ""


        If database Is Nothing Or tableName Is Nothing Or returnFieldName Is Nothing Or whereClause Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        fieldDefinition.AddField(returnFieldName, SqlFieldDefinition.FieldType.FieldTypeInteger, 0)

        sql.Append("SELECT ")
        sql.Append(returnFieldName)
        sql.Append(" FROM ")
        sql.Append(tableName)
        sql.Append(" WHERE ")
        sql.Append(whereClause)

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed getting field value. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        If value.Length > 0 Then returnValue = TextUtils.ConvertToInt(value)

        Return returnValue

    End Function

    ''' <summary>
    ''' String counterpart of the text-key lookup. It returns "" when an argument is Nothing or the
    ''' query fails, and otherwise the text ExecuteScaler produced. An empty stored value and a
    ''' failure therefore both come back as "".
    ''' </summary>
    Public Shared Function GetStringFieldValue(ByRef database As DatabaseAccessor, _
                                                ByVal tableName As String, _
                                                ByVal returnFieldName As String, _
                                                ByVal searchFieldName As String, _
                                                ByVal searchFieldValue As String) As String


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        Dim returnValue As String = ""
        Dim value As String = ""


        If database Is Nothing Or tableName Is Nothing Or returnFieldName Is Nothing Or searchFieldName Is Nothing Or searchFieldValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        fieldDefinition.AddField(returnFieldName, SqlFieldDefinition.FieldType.FieldTypeString, 0)

        sql.Append("SELECT ")
        sql.Append(returnFieldName)
        sql.Append(" FROM ")
        sql.Append(tableName)
        sql.Append(" WHERE ")
        sql.Append(searchFieldName)
        sql.Append("='")
        ' Same quote doubling as in the integer lookup; only the value is escaped.
        sql.Append(searchFieldValue.Replace("'", "''"))
        sql.Append("'")

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed getting field value. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        returnValue = value

        Return returnValue

    End Function

    ''' <summary>
    ''' Numeric-key string lookup: the key is written bare after "=", and any failure returns "".
    ''' </summary>
    Public Shared Function GetStringFieldValue(ByRef database As DatabaseAccessor, _
                                                ByVal tableName As String, _
                                                ByVal returnFieldName As String, _
                                                ByVal searchFieldName As String, _
                                                ByVal searchFieldValue As Integer) As String


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        Dim returnValue As String = ""
        Dim value As String = ""


        If database Is Nothing Or tableName Is Nothing Or returnFieldName Is Nothing Or searchFieldName Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        fieldDefinition.AddField(returnFieldName, SqlFieldDefinition.FieldType.FieldTypeString, 0)

        sql.Append("SELECT ")
        sql.Append(returnFieldName)
        sql.Append(" FROM ")
        sql.Append(tableName)
        sql.Append(" WHERE ")
        sql.Append(searchFieldName)
        sql.Append("=")
        sql.Append(searchFieldValue)

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed getting field value. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        returnValue = value

        Return returnValue

    End Function

    ''' <summary>
    ''' Free-form WHERE variant of the string lookup; whereClause goes into the SQL unchanged.
    ''' </summary>
    Public Shared Function GetStringFieldValue(ByRef database As DatabaseAccessor, _
                                                ByVal tableName As String, _
                                                ByVal returnFieldName As String, _
                                                ByVal whereClause As String) As String


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        Dim returnValue As String = ""
        Dim value As String = ""


        If database Is Nothing Or tableName Is Nothing Or returnFieldName Is Nothing Or whereClause Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        fieldDefinition.AddField(returnFieldName, SqlFieldDefinition.FieldType.FieldTypeString, 0)

        sql.Append("SELECT ")
        sql.Append(returnFieldName)
        sql.Append(" FROM ")
        sql.Append(tableName)
        sql.Append(" WHERE ")
        sql.Append(whereClause)

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed getting field value. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        returnValue = value

        Return returnValue

    End Function


    ''' <summary>
    ''' Returns the number of rows where searchFieldName equals the text value, not a Boolean. 0
    ''' means no match, a Nothing argument or a failed query, and a result above 1 means duplicates,
    ''' so compare the result against 0.
    ''' </summary>
    Public Shared Function DoesRecordExist(ByRef database As DatabaseAccessor, _
                                           ByVal tableName As String, _
                                           ByVal searchFieldName As String, _
                                           ByVal searchFieldValue As String) As Integer


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        ' The default here is 0 rather than -1, so every failure reads as "no record".
        Dim returnValue As Integer = 0
        Dim value As String = ""

        If database Is Nothing Or tableName Is Nothing Or searchFieldName Is Nothing Or searchFieldValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        ' Describes the COUNT column as an integer under the search field's name.
        fieldDefinition.AddField(searchFieldName, SqlFieldDefinition.FieldType.FieldTypeInteger, 0)

        ' COUNT(field) skips NULLs, but a row that matches field='x' is never NULL in that field,
        ' so the count equals the number of matching rows. Key A12 on field Code in table Items
        ' gives "SELECT COUNT(Code) FROM Items WHERE Code='A12'".
        sql.Append("SELECT COUNT(")
        sql.Append(searchFieldName)
        sql.Append(") FROM ")
        sql.Append(tableName)
        sql.Append(" WHERE ")
        sql.Append(searchFieldName)
        sql.Append("='")
        sql.Append(searchFieldValue.Replace("'", "''"))
        sql.Append("'")

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed determining if record exists. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        returnValue = TextUtils.ConvertToInt(value)

        Return returnValue

    End Function

    ''' <summary>
    ''' Numeric-key count with the key written bare, as in "SELECT COUNT(Id) FROM Items WHERE Id=7".
    ''' </summary>
    Public Shared Function DoesRecordExist(ByRef database As DatabaseAccessor, _
                                           ByVal tableName As String, _
                                           ByVal searchFieldName As String, _
                                           ByVal searchFieldValue As Integer) As Integer


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        Dim returnValue As Integer = 0
        Dim value As String = ""


        If database Is Nothing Or tableName Is Nothing Or searchFieldName Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        fieldDefinition.AddField(searchFieldName, SqlFieldDefinition.FieldType.FieldTypeInteger, 0)

        sql.Append("SELECT COUNT(")
        sql.Append(searchFieldName)
        sql.Append(") FROM ")
        sql.Append(tableName)
        sql.Append(" WHERE ")

        sql.Append(searchFieldName)
        sql.Append("=")
        sql.Append(CStr(searchFieldValue))
        sql.Append("")

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed determining if record exists. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        returnValue = TextUtils.ConvertToInt(value)

        Return returnValue

    End Function

    ''' <summary>
    ''' Runs sql on a reader taken from the accessor and returns the first row in record. The result
    ''' is 1 when a row was read and 0 when the result set is empty. It is -1 for a Nothing
    ''' argument, a missing reader, an execution failure or a first row that comes back as Nothing.
    ''' When there are no rows, record keeps the caller's value.
    ''' </summary>
    Public Shared Function GetRecord(ByRef database As DatabaseAccessor, _
                                     ByRef fieldDefinition As SqlFieldDefinition, _
                                     ByVal sql As String, _
                                     ByRef record As DatabaseRecord) As Integer

        Dim returnValue As Integer = -1
        Dim reader As IDatabaseReader

        If database Is Nothing Or sql Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        reader = database.GetDatabaseReader

        If reader Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Reader object is nothing. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        ' The reader returns 0 on success, so a nonzero result is the failure path.
        If reader.ExecuteReader(sql, False, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed executing sql. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        ' Only one row is read, even if the query returns more.
        If Not reader.HaveRecords Then
            returnValue = 0
        Else
            record = reader.GetRecord

            If record Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Record object is nothing. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Else
                returnValue = 1
            End If
        End If

        ' Reached on every path after a successful execution, so the reader and its command are
        ' released before the method returns.
        reader.CloseReader()

        Return returnValue

    End Function

    ''' <summary>
    ''' Reads every row into records and returns the row count. An empty result returns 0 and leaves
    ''' records untouched. A Nothing argument, a missing reader or an execution failure returns -1.
    ''' </summary>
    Public Shared Function GetRecord(ByRef database As DatabaseAccessor, _
                                     ByRef fieldDefinition As SqlFieldDefinition, _
                                     ByVal sql As String, _
                                     ByRef records() As DatabaseRecord) As Integer

        Dim returnValue As Integer = -1
        Dim reader As IDatabaseReader
        Dim record As DatabaseRecord
        Dim finished As Boolean = False
        Dim recordCount As Integer = 0


        If database Is Nothing Or sql Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        reader = database.GetDatabaseReader

        If reader Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Reader object is nothing. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        If reader.ExecuteReader(sql, False, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed executing sql. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        If Not reader.HaveRecords Then
            returnValue = 0
        Else
            ' The loop ends when GetRecord returns Nothing at the end of the rows. HaveRecords
            ' could not end it, because HasRows stays true after every row has been read.
            Do While Not finished

                record = reader.GetRecord

                If record Is Nothing Then
                    finished = True
                Else
                    ' Grows the array by one slot per row and keeps earlier entries: three rows
                    ' fill records(0) to records(2) and return 3. An array supplied by the caller
                    ' ends up sized exactly to the row count.
                    ReDim Preserve records(recordCount)
                    records(recordCount) = record
                    recordCount += 1
                End If

            Loop

            returnValue = recordCount
        End If

        reader.CloseReader()

        Return returnValue

    End Function

    ''' <summary>
    ''' Checks whether an ODBC data source name is registered, first machine-wide and then for the
    ''' current user. The result is inverted: 0 when found, 1 otherwise. Names are compared trimmed
    ''' and uppercased, so " Sales " matches "SALES". Any exception is swallowed and yields 1.
    ''' </summary>
    Public Shared Function DoesDSNExist(ByVal dsn As String) As Integer

        Dim returnValue As Integer = 1
        Dim found As Boolean = False

        Try

            Dim dataSourceName As String

            ' The registered data source names are the value names under this key, which is opened
            ' read-only.
            Using machineKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", False)
                If machineKey IsNot Nothing Then
                    ' The loop does not stop at a match; found can only change from False to True.
                    For Each dataSourceName In machineKey.GetValueNames
                        If dsn.Trim.ToUpper = dataSourceName.Trim.ToUpper Then
                            found = True
                        End If
                    Next
                End If
            End Using

            If Not found Then
                ' Searched only when the machine-wide key gave no match. If this key is absent,
                ' calling GetValueNames on Nothing throws, and the Catch leaves the result at 1.
                Using userKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", False)
                    For Each dataSourceName In userKey.GetValueNames
                        If dsn.Trim.ToUpper = dataSourceName.Trim.ToUpper Then
                            found = True
                        End If
                    Next
                End Using
            End If

            If found Then returnValue = 0

        Catch ex As Exception

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Takes the next value of a database sequence and returns it as an integer, or -1 when an
    ''' argument is Nothing or the query fails. Both names are formatted straight into the SQL.
    ''' </summary>
    Public Shared Function GetSequenceNextValue(ByRef database As DatabaseAccessor, _
                                                ByVal sequenceName As String, _
                                                ByVal fieldName As String) As Integer


        Dim sql As New System.Text.StringBuilder("")
        Dim fieldDefinition As New SqlFieldDefinition
        Dim returnValue As Integer = -1
        Dim value As String = ""


        If database Is Nothing Or sequenceName Is Nothing Or fieldName Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return returnValue
        End If

        ' SQL Server 2012 and above only
        sql.Append(String.Format("SELECT NEXT VALUE FOR {0} AS {1}", sequenceName, fieldName))
        ' The SQL aliases the column as fieldName, so this integer definition describes that
        ' alias. Sequence OrderSeq and field NextId give "SELECT NEXT VALUE FOR OrderSeq AS
        ' NextId".
        fieldDefinition.AddField(fieldName, SqlFieldDefinition.FieldType.FieldTypeInteger, 0)

        If database.ExecuteScaler(sql.ToString, value, fieldDefinition) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, TextUtils.Concatenate("Failed getting next field value. SQL=", sql.ToString, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Return returnValue
        End If

        returnValue = TextUtils.ConvertToInt(value)

        Return returnValue

    End Function

End Class
