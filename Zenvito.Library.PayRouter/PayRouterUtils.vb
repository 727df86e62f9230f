' Turns PayRouter configuration stored in the database into plain arrays for callers. Two
' functions have PayRouterCardScheme read scheme records, either all of them or only those for one
' card class, then copy each scheme's name and id into parallel arrays passed ByRef. A third
' builds a single SELECT joining the acquirer id, card scheme and merchant tables and collects one
' MerchantNumbers entry per returned row. Each of these logs failures, returns 0 for success and 1
' otherwise, and leaves the output arrays unchanged on failure. The last function only trims a
' leading S: marker from a scheme name.
Imports System.Text
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Database
Imports Zenvito.Library.PayRouter.PayRouterDatabaseFields
Imports Zenvito.Library.PayRouter.PayRouterDatabaseTables

''' <summary>
''' Miscelaneous utility functions for PayRouter processing
''' </summary>
''' <remarks></remarks>
Public Class PayRouterUtils
    'merchant numbers container type
    Structure MerchantNumbers
        ''' <summary>
        ''' Filled from the AcquirerIds table's CardSchemeId column, the column the query joins to
        ''' the card scheme table.
        ''' </summary>
        Dim CardSchemeId As Integer
        Dim CardScheme As String
        ''' <summary>
        ''' Holds the AuthorisationId column value of the matching row.
        ''' </summary>
        Dim MerchantNumber As String
    End Structure

    'get pay router card scheme characteristics
    Public Shared Function GetPayRouterCardSchemes(ByRef database As DatabaseAccessor, _
                                                   ByRef dbConnectionInfo As DatabaseConnectionInfo, _
                                                   ByRef cardSchemeName() As String, _
                                                   ByRef cardSchemeId() As Integer, _
                                                   ByRef cardSchemeCount As Integer) As Integer

        ' Starts as failure and becomes 0 only once at least one scheme has been copied. A read
        ' that succeeds but finds no schemes still returns 1, with cardSchemeCount set to 0 and
        ' both arrays left as the caller passed them.
        Dim result As Integer = 1

        ' Validate the supplied arguments
        If (database Is Nothing) Or (dbConnectionInfo Is Nothing) Then

            'log event and exit
            Zenvito.Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_MESSAGE, _
                                                       "Null value(s) passed", _
                                                       0, _
                                                       New Common.ErrorInfo(), _
                                                       -1)

        Else 'got valid values from the input

            Dim ret As Integer
            Dim ctr As Integer

            ' Holds the records read for this call only; the copy loop below indexes it from 0 to
            ' SchemeInfoCount minus 1.
            Dim schemeArray As New PayRouterCardScheme

            'get card scheme records from the database
            ret = schemeArray.ReadConfiguration(database, dbConnectionInfo)
            ctr = 0

            ' Any non-zero status from ReadConfiguration is treated as failure, and
            ' cardSchemeCount is not touched on this path.
            If ret <> 0 Then

                'log event and exit
                Zenvito.Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_MESSAGE, _
                                                           "Failed getting PayRouter card scheme records", _
                                                           0, _
                                                           New Common.ErrorInfo(), _
                                                           -1)


            Else

                'get the scheme count and define the array to hold schemes
                cardSchemeCount = schemeArray.SchemeInfoCount()

                If cardSchemeCount > 0 Then

                    ' ReDim without Preserve discards whatever the caller's arrays held and sizes
                    ' them to exactly the count. For example, a count of 3 gives indices 0 to 2,
                    ' which the loop fills with ctr = 0, 1, 2.
                    ReDim cardSchemeName(cardSchemeCount - 1)
                    ReDim cardSchemeId(cardSchemeCount - 1)

                    'read data from the scheme array to cardScheme, cardSchemeId and CardSchemeCount
                    While ctr <= (cardSchemeCount - 1)

                        ' Name and id are read at the same index so the arrays stay paired:
                        ' cardSchemeId(i) belongs to cardSchemeName(i).
                        cardSchemeName(ctr) = schemeArray.GetSchemeNameByIndex(ctr)
                        cardSchemeId(ctr) = schemeArray.GetSchemeIdByIndex(ctr)
                        ctr += 1

                    End While

                    result = 0

                End If

            End If

            ' Drops the local reference to the scheme records; the copied names and ids remain in
            ' the caller's arrays.
            schemeArray = Nothing

        End If

        Return result

    End Function

    'get pay router card scheme characteristics by Card Class
    Public Shared Function GetPayRouterCardSchemesByCardClass(ByRef database As DatabaseAccessor, _
                                                   ByRef dbConnectionInfo As DatabaseConnectionInfo, _
                                                   ByRef cardSchemeName() As String, _
                                                   ByRef cardSchemeId() As Integer, _
                                                   ByRef cardSchemeCount As Integer, _
                                                   ByVal cardClassId As Integer) As Integer

        ' Same contract as GetPayRouterCardSchemes: the result stays 1 until at least one scheme
        ' of the class is copied, so a class with no schemes returns 1 with cardSchemeCount 0.
        Dim result As Integer = 1

        ' Validate the supplied arguments
        If (database Is Nothing) Or (dbConnectionInfo Is Nothing) Then

            'log event and exit
            Zenvito.Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_MESSAGE, _
                                                       "Null value(s) passed", _
                                                       0, _
                                                       New Common.ErrorInfo(), _
                                                       -1)

        Else 'got valid values from the input

            Dim ret As Integer
            Dim ctr As Integer

            ' Only the read call differs from the unfiltered version; cardClassId is passed
            ' through unchanged and the copying below is identical.
            Dim schemeArray As New PayRouterCardScheme

            'get card scheme records from the database
            ret = schemeArray.ReadConfigurationByCardClass(database, dbConnectionInfo, cardClassId)
            ctr = 0



            If ret <> 0 Then

                'log event and exit
                Zenvito.Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_MESSAGE, _
                                                           "Failed getting PayRouter card scheme records", _
                                                           0, _
                                                           New Common.ErrorInfo(), _
                                                           -1)


            Else

                'get the scheme count and define the array to hold schemes
                cardSchemeCount = schemeArray.SchemeInfoCount()

                If cardSchemeCount > 0 Then

                    ' The caller's arrays are replaced, not extended, so results from an earlier
                    ' call are lost.
                    ReDim cardSchemeName(cardSchemeCount - 1)
                    ReDim cardSchemeId(cardSchemeCount - 1)

                    'read data from the scheme array to cardScheme, cardSchemeId and CardSchemeCount
                    While ctr <= (cardSchemeCount - 1)

                        cardSchemeName(ctr) = schemeArray.GetSchemeNameByIndex(ctr)
                        cardSchemeId(ctr) = schemeArray.GetSchemeIdByIndex(ctr)
                        ctr += 1

                    End While

                    result = 0

                End If

            End If

            schemeArray = Nothing

        End If

        Return result

    End Function

    'get card scheme and corresponding merchant numbers records for the given PayRouterMerchantId
    Public Shared Function GetCardSchemesAndMerchantNumbers(ByRef database As DatabaseAccessor, _
                                                   ByRef dbConnectionInfo As DatabaseConnectionInfo, _
                                                   ByVal payRouterMerchantId As String, _
                                                   ByRef merchantNumbers() As MerchantNumbers) As Integer

        ' Set to 0 whenever the query runs, even if it returns no rows, so only null arguments or
        ' a failed ExecuteReader give 1. Callers must also check merchantNumbers, which stays as
        ' passed when nothing matches.
        Dim result As Integer = 1

        ' Validate the supplied arguments
        If (database Is Nothing) Or (dbConnectionInfo Is Nothing) Then

            'log event and exit
            Zenvito.Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_MESSAGE, _
                                                       "Null value(s) passed", _
                                                       0, _
                                                       New Common.ErrorInfo(), _
                                                       -1)

        Else 'got valid values from the input

            Dim reader As IDatabaseReader = Nothing
            ' The same definition both produces the SELECT column list and is handed to
            ' ExecuteReader, so the three AddField calls fix the columns and types of each record.
            Dim fieldDef As New SqlFieldDefinition
            Dim queryBuilder As New StringBuilder("")
            Dim record As DatabaseRecord = Nothing
            Dim ret As Integer
            Dim allRecordsRead As Boolean = False
            Dim off As Integer = 0

            'add the required fields to the field definition object
            fieldDef.AddField(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.AcquirerIds)) & "." & PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId), _
                              SqlFieldDefinition.FieldType.FIELD_TYPE_INTEGER, _
                              0)
            ' CardSchemeId, added just above, is qualified with the AcquirerIds table name because
            ' the card scheme table joined below has a column of the same name. The two string
            ' columns are left unqualified.
            fieldDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName), _
                              SqlFieldDefinition.FieldType.FIELD_TYPE_STRING, _
                              50)
            fieldDef.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthorisationId), _
                              SqlFieldDefinition.FieldType.FIELD_TYPE_STRING, _
                              15)

            'Build the query based on the supplied merchantId
            queryBuilder.Append("SELECT DISTINCT ")
            ' Builds: SELECT DISTINCT the three fields FROM AcquirerIds INNER JOIN CardScheme ON
            ' matching CardSchemeId INNER JOIN Merchants ON matching MerchantId and CurrencyId
            ' WHERE MerchantName equals the supplied value. DISTINCT collapses rows that repeat
            ' the same scheme id, name and authorisation id, so each combination appears once.
            queryBuilder.Append(fieldDef.GetFieldList())            'list of required fields
            queryBuilder.Append(" FROM ")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.AcquirerIds)))
            queryBuilder.Append(" INNER JOIN ")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.CardScheme)))
            queryBuilder.Append(" ON ")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.AcquirerIds)))
            queryBuilder.Append(".")
            queryBuilder.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))
            queryBuilder.Append("=")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.CardScheme)))
            queryBuilder.Append(".")
            queryBuilder.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))

            ' Joining on both MerchantId and CurrencyId keeps only acquirer id rows whose currency
            ' matches the merchant row's currency. Rows for another currency of the same merchant
            ' are excluded.
            queryBuilder.Append(" INNER JOIN ")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.Merchants)))
            queryBuilder.Append(" ON ")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.Merchants)))
            queryBuilder.Append(".")
            queryBuilder.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
            queryBuilder.Append("=")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.AcquirerIds)))
            queryBuilder.Append(".")
            queryBuilder.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId))
            queryBuilder.Append(" AND ")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.Merchants)))
            queryBuilder.Append(".")
            queryBuilder.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId))
            queryBuilder.Append("=")
            queryBuilder.Append(dbConnectionInfo.ConstructTableName(GetTableName(PayRouterDatabaseTables.DatabaseTable.AcquirerIds)))
            queryBuilder.Append(".")
            queryBuilder.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId))


            ' The filter compares the unqualified MerchantName column with payRouterMerchantId, so
            ' the caller must pass the value stored in that column.
            queryBuilder.Append(" WHERE ")
            queryBuilder.Append(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantName))
            queryBuilder.Append("='")
            ' A Nothing argument becomes an empty string, and each single quote is doubled so the
            ' value stays inside the SQL literal; for example, AB'C is sent as 'AB''C'.
            queryBuilder.Append(If(payRouterMerchantId, "").Replace("'", "''"))
            queryBuilder.Append("'")


            'create dbreader
            reader = database.GetDatabaseReader()

            'execute bulk reader
            ret = reader.ExecuteReader(queryBuilder.ToString(), False, fieldDef)

            ' A non-zero status from ExecuteReader leaves result at 1 and merchantNumbers
            ' unchanged.
            If (ret <> 0) Then

                'log event and exit
                Zenvito.Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_MESSAGE, _
                                                           "Failed getting merchant number records for merchantid=" & payRouterMerchantId, _
                                                           0, _
                                                           New Common.ErrorInfo(), _
                                                           -1)

            Else

                ' No matching rows is logged as an error, yet result is still set to 0 below, so a
                ' success return can come with an untouched merchantNumbers.
                If (reader.HaveRecords() = False) Then

                    'no merchant number record found
                    Zenvito.Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_MESSAGE, _
                                                               "No merchant number record found for PrMerchantId=" & payRouterMerchantId, _
                                                               0, _
                                                               New Common.ErrorInfo(), _
                                                               -1)

                Else

                    'read all merchant number records
                    While Not allRecordsRead


                        'read database record
                        record = reader.GetRecord()

                        ' A Nothing from GetRecord marks the end of the result set and ends the
                        ' loop, so rows are consumed one at a time without a prior count.
                        If record Is Nothing Then
                            allRecordsRead = True
                        Else
                            'success getting next merchant number record
                            ReDim Preserve merchantNumbers(off)


                            ' The ReDim Preserve just above grows the array to off + 1 elements
                            ' and keeps earlier entries; off is the next free slot. For example,
                            ' after two rows off is 2 and the third row resizes the array to three
                            ' elements. On the first row it also cuts any array the caller passed
                            ' down to one element, so the result holds exactly the rows read.
                            ' Values are fetched by the same column names used in the field
                            ' definition.
                            merchantNumbers(off).CardSchemeId = record.GetIntegerValue(GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId))                           'cardscheme id
                            merchantNumbers(off).CardScheme = record.GetStringValue(GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName))                                   'cardscheme
                            merchantNumbers(off).MerchantNumber = record.GetStringValue(GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthorisationId))

                            'increment record offset
                            off += 1

                        End If
                    End While

                End If

                ' Reached both when rows were read and when none matched, and the reader is closed
                ' only on this path.
                result = 0
                reader.CloseReader()

            End If

        End If

        Return result

    End Function

    'removes subscheme prefixes i.e S:MC to MC
    Public Shared Function RemoveSubschemePrefixfromCardScheme(ByVal cardScheme As String) As String


        ' Returned as is, after logging, only when cardScheme is Nothing.
        Dim updatedCardScheme As String = ""

        ' Validate the supplied arguments
        If (cardScheme Is Nothing) Then

            'log event and exit
            Zenvito.Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_MESSAGE, _
                                                       "Null value(s) passed", _
                                                       0, _
                                                       New Common.ErrorInfo(), _
                                                       -1)

        ElseIf (cardScheme.Length > 3) AndAlso (cardScheme.Substring(0, 2).ToUpper() = "S:") Then '  got valid values from the input

            ' Reached only when the string is longer than 3 characters and starts with S: in
            ' either case. "S:MC" becomes "MC" and "s:VI" becomes "VI", while "S:V" (length 3)
            ' falls to the branch below unchanged.
            updatedCardScheme = cardScheme.Substring(2)

        Else    'just set the value

            ' Covers strings without the prefix and short ones such as "S:" or "S:V", which are
            ' returned unchanged.
            updatedCardScheme = cardScheme


        End If

        Return updatedCardScheme


    End Function

End Class
