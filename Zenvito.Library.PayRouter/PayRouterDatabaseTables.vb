' Maps each member of the DatabaseTable enumeration to a physical table name and, for nine of
' those tables, builds a SqlFieldDefinition that lists each column's name, type and width.
' GetTableName is a plain literal lookup. GetTableDefinition gets every column name from
' PayRouterDatabaseFields.GetFieldName, so a column's name is set in that class while its type and
' width are set here. Both methods are Shared, keep no state and do not depend on each other, so
' they can be called in any order. Tables outside the nine get a definition with nothing added by
' this code.
Imports Zenvito.Library.Database


''' <summary>
''' Holds only Shared functions and a nested enum, with no instance fields. Callers reach everything
''' through the class name and never need an instance.
''' </summary>
Public Class PayRouterDatabaseTables

    ''' <summary>
    ''' No member has an explicit value, so values follow declaration order from 0
    ''' (TaxfreeMerchants) to 28 (MerchantGroups). Inserting or reordering a member changes the
    ''' integer behind every member after it, which matters anywhere a value is stored or cast as a
    ''' number. A new member also needs a Case in GetTableName; without one it gets the initial
    ''' value there.
    ''' </summary>
    Public Enum DatabaseTable
        ''' <summary>
        ''' Both taxfree members shorten their prefix to Tf in the table name (TfMerchants_T,
        ''' TfClients_T), so the table name cannot be built from the member text.
        ''' </summary>
        TaxfreeMerchants
        TaxfreeClients
        PanTokens
        Currency
        TransferResults
        SubmissionInfo
        ExpectedSubmissions
        AuditTrail
        ''' <summary>
        ''' GetTableName still gives this member a table name, but GetTableDefinition reaches an
        ''' empty Case for it and adds no columns.
        ''' </summary>
        Clients
        Merchants
        ''' <summary>
        ''' Like Clients, this member has a table name but an empty Case in GetTableDefinition, so
        ''' its definition carries no columns.
        ''' </summary>
        ServerInfo
        ''' <summary>
        ''' Maps to LookupTable_T rather than a plural form. Its definition is a name/value pair of
        ''' two 254-character string columns.
        ''' </summary>
        Lookup
        CardRanges
        Limits
        Acquirer
        AcquirerIds
        ExtraField
        ''' <summary>
        ''' Maps to CardSchemeRules_T. The Card prefix and plural are added in the table name but
        ''' are absent from the member name.
        ''' </summary>
        SchemeRule
        CardType
        EmvAids
        CardScheme
        CardClass
        HostProfile
        Terminals
        AuthHost
        Checks
        ZontalkClients
        PedHardware
        MerchantGroups
    End Enum

    ''' <summary>
    ''' Returns the name for the specified table
    ''' </summary>
    ''' <param name="table">Table enumerator</param>
    ''' <returns></returns>
    Public Shared Function GetTableName(table As DatabaseTable) As String

        ' The initial value is what gets returned when no Case matches. Every declared member has
        ' its own Case, so this only happens for an integer cast to DatabaseTable that is not a
        ' member, such as CType(99, DatabaseTable). In that case no exception is raised.
        Dim strTableName As String = ""

        ' Each Case assigns a fixed literal. Most follow the pattern of the plural member name
        ' plus "_T", for example Currency gives Currencies_T and Acquirer gives Acquirers_T.
        ' Lookup, SchemeRule and the two taxfree members do not follow it, so names must always
        ' come from here. They are returned exactly as written, with no schema prefix or quoting
        ' added.
        Select Case table

            Case DatabaseTable.TaxfreeMerchants
                strTableName = "TfMerchants_T"
            Case DatabaseTable.TaxfreeClients
                strTableName = "TfClients_T"
            Case DatabaseTable.PanTokens
                strTableName = "PanTokens_T"
            Case DatabaseTable.Currency
                strTableName = "Currencies_T"
            Case DatabaseTable.TransferResults
                strTableName = "TransferResults_T"
            Case DatabaseTable.SubmissionInfo
                strTableName = "SubmissionInfo_T"
            Case DatabaseTable.ExpectedSubmissions
                strTableName = "ExpectedSubmissions_T"
            Case DatabaseTable.AuditTrail
                strTableName = "AuditTrail_T"
            ' Clients and ServerInfo keep their table names here even though GetTableDefinition
            ' adds no fields for them. Code that only needs a name for these two tables still
            ' works.
            Case DatabaseTable.Clients
                strTableName = "Clients_T"
            Case DatabaseTable.Merchants
                strTableName = "Merchants_T"
            Case DatabaseTable.ServerInfo
                strTableName = "ServerInfo_T"
            ' This Case is one of the exceptions to the plural-plus-suffix pattern: the table is
            ' LookupTable_T.
            Case DatabaseTable.Lookup
                strTableName = "LookupTable_T"
            Case DatabaseTable.CardRanges
                strTableName = "CardRanges_T"
            Case DatabaseTable.Limits
                strTableName = "Limits_T"
            Case DatabaseTable.Acquirer
                strTableName = "Acquirers_T"
            Case DatabaseTable.AcquirerIds
                strTableName = "AcquirerIds_T"
            Case DatabaseTable.ExtraField
                strTableName = "ExtraFields_T"
            ' SchemeRule is another exception: the literal adds both a Card prefix and a plural.
            Case DatabaseTable.SchemeRule
                strTableName = "CardSchemeRules_T"
            Case DatabaseTable.CardType
                strTableName = "CardTypes_T"
            Case DatabaseTable.EmvAids
                strTableName = "EmvAids_T"
            Case DatabaseTable.CardScheme
                strTableName = "CardSchemes_T"
            Case DatabaseTable.CardClass
                strTableName = "CardClasses_T"
            Case DatabaseTable.HostProfile
                strTableName = "HostProfiles_T"
            Case DatabaseTable.Terminals
                strTableName = "Terminals_T"
            Case DatabaseTable.AuthHost
                strTableName = "AuthHosts_T"
            Case DatabaseTable.Checks
                strTableName = "Checks_T"
            Case DatabaseTable.ZontalkClients
                strTableName = "ZontalkClients_T"
            Case DatabaseTable.PedHardware
                strTableName = "PedHardware_T"
            Case DatabaseTable.MerchantGroups
                strTableName = "MerchantGroups_T"

        End Select

        ' This is the single exit point. The caller gets whatever the matching Case assigned, and
        ' nothing checks that a name was found.
        Return strTableName

    End Function

    ''' <summary>
    ''' Returns a table definition for the given table.
    ''' </summary>
    ''' <param name="table"></param>
    ''' <returns></returns>
    Public Shared Function GetTableDefinition(table As DatabaseTable) As SqlFieldDefinition

        ' A new instance is created on every call, so changes a caller makes to the result cannot
        ' reach later calls. AddField is called on it in the order written in each Case below.
        Dim fldDefintion As New SqlFieldDefinition

        ' Each Case appends columns through AddField, which takes three arguments: the name from
        ' PayRouterDatabaseFields.GetFieldName, a SqlFieldDefinition.FieldType and a width. Only
        ' CHAR_TYP columns get a nonzero width in this method. Every INT_TYP, REAL_TYP,
        ' CHAR_TYP_MAX and VARBIN_TYP column is passed 0. Members with no Case at all, such as
        ' Currency, Terminals or CardRanges, fall through and return the new definition unchanged.
        Select Case table

            ' This is the largest layout in the method, with 33 columns in three runs separated by
            ' blank lines. Its first column is the integer TransferResultId. Times such as
            ' StartDateTime and FinishDateTime are INT_TYP, and so is RunTimeInMilliSeconds.
            Case DatabaseTable.TransferResults

                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransferResultId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransferClientName), SqlFieldDefinition.FieldType.CHAR_TYP, 128)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.StartDateTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FinishDateTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.RunTimeInMilliSeconds), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Outcome), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.OutcomeDescription), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Size), SqlFieldDefinition.FieldType.INT_TYP, 0)
                ' BytesPerSecond is the only REAL_TYP column in the first run. Size, Outcome and
                ' the counters around it are INT_TYP, so only this column holds a fractional rate.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.BytesPerSecond), SqlFieldDefinition.FieldType.REAL_TYP, 0)
                ' The file and folder columns (Filename, ArchiveFilename, TargetFilename,
                ' UploadFolder, ArchiveFolder, TargetFolder) all use 256 characters.
                ' SettlementServiceName also uses 256, the same as in SubmissionInfo and
                ' ExpectedSubmissions.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Filename), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ArchiveFilename), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TargetFilename), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.UploadFolder), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ArchiveFolder), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TargetFolder), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SettlementServiceName), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                ' AcquirerName is 30 characters here, and also in SubmissionInfo and
                ' ExpectedSubmissions. A value that fits one of these tables therefore fits the
                ' other two.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AcquirerName), SqlFieldDefinition.FieldType.CHAR_TYP, 30)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.BatchNumber), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileNumber), SqlFieldDefinition.FieldType.INT_TYP, 0)

                ' This run holds credit and debit figures. Counts (NumberOfCredits,
                ' NumberOfDebits) are INT_TYP, while values (RemainingCreditValue, ValueOfCredits,
                ' ValueOfDebits) are REAL_TYP. SubmissionInfo uses the same types for its matching
                ' count and value columns.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Success), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.RemainingCreditValue), SqlFieldDefinition.FieldType.REAL_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.NumberOfCredits), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ValueOfCredits), SqlFieldDefinition.FieldType.REAL_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.NumberOfDebits), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ValueOfDebits), SqlFieldDefinition.FieldType.REAL_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SettlementResultCode), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Basenames), SqlFieldDefinition.FieldType.CHAR_TYP, 128)
                ' FileMode is the only CHAR_TYP_MAX column in the class. It is passed width 0,
                ' like the numeric types, rather than a character count like Basenames just above
                ' it with 128.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileMode), SqlFieldDefinition.FieldType.CHAR_TYP_MAX, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LinesAppended), SqlFieldDefinition.FieldType.INT_TYP, 0)

                ' Hostname is 128 characters in this table but 30 in SubmissionInfo and
                ' ExpectedSubmissions and 32 in ZontalkClients. Widths are set per Case, so
                ' changing one table never changes another. A hostname that fits here may still be
                ' too long for those tables.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Hostname), SqlFieldDefinition.FieldType.CHAR_TYP, 128)
                ' EndToEndId is 64 characters both here and in SubmissionInfo, so the same
                ' identifier fits in either table.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.EndToEndId), SqlFieldDefinition.FieldType.CHAR_TYP, 64)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeSynched), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Notes), SqlFieldDefinition.FieldType.CHAR_TYP, 128)

            ' This table has 28 columns in three runs. The first holds identifiers and the two
            ' integer times FileGenerationTime and FileSubmissionTime. The second holds file
            ' details and totals. The third holds the Expected-prefixed columns and
            ' ManuallyConfirmed.
            Case DatabaseTable.SubmissionInfo
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SubmissionInfoId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.EndToEndId), SqlFieldDefinition.FieldType.CHAR_TYP, 64)
                ' Hostname is only 30 characters here, compared with 128 in TransferResults.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Hostname), SqlFieldDefinition.FieldType.CHAR_TYP, 30)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AcquirerName), SqlFieldDefinition.FieldType.CHAR_TYP, 30)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileGenerationTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileSubmissionTime), SqlFieldDefinition.FieldType.INT_TYP, 0)

                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SettlementServiceName), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Filename), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.BatchNumber), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileNumber), SqlFieldDefinition.FieldType.INT_TYP, 0)
                ' SubmissionStatus and the count, value and LinesAppended columns below it use the
                ' same types as their namesakes in TransferResults.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SubmissionStatus), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.NumberOfCredits), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ValueOfCredits), SqlFieldDefinition.FieldType.REAL_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.NumberOfDebits), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ValueOfDebits), SqlFieldDefinition.FieldType.REAL_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LinesAppended), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ReceiptFile), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                ' This is a 512-character string column, and it is separate from the AuditTrail
                ' table, which has its own enum member and Case.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuditTrail), SqlFieldDefinition.FieldType.CHAR_TYP, 512)

                ' FileSubmissionStartTime is INT_TYP here but a 14-character CHAR_TYP in
                ' ExpectedSubmissions. The same field name therefore holds different types
                ' depending on the table, and a value moved between the two tables needs
                ' converting.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileSubmissionStartTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                ' Compare these with the ExpectedSubmissions columns. The four Expected time
                ' columns here are INT_TYP, while FileGenerationStartTime and its three siblings
                ' there are 14-character strings. ExpectedConfigBitmap,
                ' ExpectedIntermediateSubmitHostname (32) and ExpectedMinTransactionCount do match
                ' the type and width of ConfigBitmap, IntermediateSubmissionHostname and
                ' MinimumTransactionCount there.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedSubmissionStatus), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedFileGenStartTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedFileGenEndTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedFileSubmitStartTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedFileSubmitEndTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedConfigBitmap), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedIntermediateSubmitHostname), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedMinTransactionCount), SqlFieldDefinition.FieldType.INT_TYP, 0)
                ' ManuallyConfirmed is the last column of this table. Like the other flag-like
                ' values in this class, it is INT_TYP rather than a string.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ManuallyConfirmed), SqlFieldDefinition.FieldType.INT_TYP, 0)

            ' This table has 17 columns and opens with the integer ExpectedSubmissionId. Unlike
            ' most tables here, its four time columns and the two delay columns are all
            ' 14-character strings. Numeric settings such as MinimumTransactionCount,
            ' ConfigBitmap, SubmissionInfoInsertionTime and ReceiptEnabled stay INT_TYP.
            Case DatabaseTable.ExpectedSubmissions
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ExpectedSubmissionId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Hostname), SqlFieldDefinition.FieldType.CHAR_TYP, 30)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AcquirerName), SqlFieldDefinition.FieldType.CHAR_TYP, 30)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SettlementServiceName), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileGenerationStartTime), SqlFieldDefinition.FieldType.CHAR_TYP, 14)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileGenerationEndTime), SqlFieldDefinition.FieldType.CHAR_TYP, 14)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileSubmissionStartTime), SqlFieldDefinition.FieldType.CHAR_TYP, 14)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileSubmissionEndTime), SqlFieldDefinition.FieldType.CHAR_TYP, 14)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MinimumTransactionCount), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ConfigBitmap), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IntermediateSubmissionHostname), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SubmissionInfoInsertionTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FileAcceptor), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                ' ReceiptLocation, at 1024 characters, is the widest fixed width in this method.
                ' The next widest is the 512-character AuditTrail column in SubmissionInfo.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ReceiptLocation), SqlFieldDefinition.FieldType.CHAR_TYP, 1024)
                ' ReceiptWaitTime and DelayBeforeCheck use the same 14-character width as the four
                ' time columns above. All six are strings, not integers.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ReceiptWaitTime), SqlFieldDefinition.FieldType.CHAR_TYP, 14)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.DelayBeforeCheck), SqlFieldDefinition.FieldType.CHAR_TYP, 14)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ReceiptEnabled), SqlFieldDefinition.FieldType.INT_TYP, 0)

            ' This table has ten columns. Its DateTime column is INT_TYP, and CaseNumber and
            ' Edited are also integers.
            Case DatabaseTable.AuditTrail
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuditTrailId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Person), SqlFieldDefinition.FieldType.CHAR_TYP, 64)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Action), SqlFieldDefinition.FieldType.CHAR_TYP, 15)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.DateTime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Method), SqlFieldDefinition.FieldType.CHAR_TYP, 15)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CaseNumber), SqlFieldDefinition.FieldType.INT_TYP, 0)
                ' OldValue and NewValue are only 15 characters, the same as Action and Method, so
                ' a longer value will not fit. Notes is 128 characters, the same width Notes has
                ' in TransferResults.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.OldValue), SqlFieldDefinition.FieldType.CHAR_TYP, 15)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.NewValue), SqlFieldDefinition.FieldType.CHAR_TYP, 15)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Notes), SqlFieldDefinition.FieldType.CHAR_TYP, 128)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Edited), SqlFieldDefinition.FieldType.INT_TYP, 0)

            ' This table has no integer id column, unlike most definitions here, which open with
            ' one. It has only the two 254-character name and value strings.
            Case DatabaseTable.Lookup
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LookupName), SqlFieldDefinition.FieldType.CHAR_TYP, 254)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LookupValue), SqlFieldDefinition.FieldType.CHAR_TYP, 254)

            ' This table has 24 columns and opens with the integer MerchantId. The lifecycle times
            ' TimeCreated, TimeSuspended, TimeDeleted and TimeLastSettled are all INT_TYP.
            Case DatabaseTable.Merchants
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                ' MerchantName is 32 characters both here and in PedHardware. MerchantFullName is
                ' slightly wider at 35.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantName), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantFullName), SqlFieldDefinition.FieldType.CHAR_TYP, 35)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantAddress), SqlFieldDefinition.FieldType.CHAR_TYP, 150)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CountryId), SqlFieldDefinition.FieldType.INT_TYP, 0) ' no longer used
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.BankDetails), SqlFieldDefinition.FieldType.CHAR_TYP, 35)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ProductType), SqlFieldDefinition.FieldType.CHAR_TYP, 35)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ReceiptPrintingRules), SqlFieldDefinition.FieldType.CHAR_TYP, 35)
                ' MerchantGroupId is INT_TYP here and also as the first column of MerchantGroups,
                ' so the two tables agree on its type.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantGroupId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LimitsMerchantId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeLastSettled), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantFeatures), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeCreated), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeSuspended), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeDeleted), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SagePayVendorName), SqlFieldDefinition.FieldType.CHAR_TYP, 64)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CloudTransReference), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PanTokenLifetime), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.HomePayRouter), SqlFieldDefinition.FieldType.CHAR_TYP, 256)
                ' VendorId is the only VARBIN_TYP column in the class. Like the other
                ' non-character types, it is passed width 0.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.VendorId), SqlFieldDefinition.FieldType.VARBIN_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FuelCompany), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.BatchLabel), SqlFieldDefinition.FieldType.CHAR_TYP, 16)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ThirdPartyIdentifier), SqlFieldDefinition.FieldType.CHAR_TYP, 32)

            ' This table has 24 columns and no integer id column. The only INT_TYP columns are FET
            ' and CountryCode. Times such as DateAndTime, LastAuthTime and LastBatchTime are
            ' 32-character strings, unlike the integer times used in most other tables here.
            Case DatabaseTable.ZontalkClients

                ' TerminalPtid is 9 characters. PedHardware uses a different field member, PTID,
                ' with 8 characters, so the two are not interchangeable by width.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TerminalPtid), SqlFieldDefinition.FieldType.CHAR_TYP, 9)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SerialNumber), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.DateAndTime), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ZontalkTerminalId), SqlFieldDefinition.FieldType.CHAR_TYP, 96)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ApplicationName), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PlatFormName), SqlFieldDefinition.FieldType.CHAR_TYP, 16)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.EpRomId), SqlFieldDefinition.FieldType.CHAR_TYP, 16)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.RelTitle), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CfgTitle), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CommEngine), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ContactlessVersion), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ApplicationVersion), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FET), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.VRKs), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.EMVVersion), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CountryCode), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AcquirerCode), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                ' PrMerchantId and PrClientId are 32-character strings, whereas MerchantId in the
                ' Merchants table is INT_TYP.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PrMerchantId), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PrClientId), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ConnectionType), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                ' ConnectionInfo is 255 characters, the widest column in this table. Every other
                ' string here is 9, 16, 32 or 96 characters.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ConnectionInfo), SqlFieldDefinition.FieldType.CHAR_TYP, 255)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LastAuthTime), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LastBatchTime), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Hostname), SqlFieldDefinition.FieldType.CHAR_TYP, 32)

            ' This table has 15 columns and opens with the integer PedHardwareId. SerialNumber is
            ' 16 characters here but 32 in ZontalkClients. MerchantGroupName is 32 characters here
            ' but 64 in MerchantGroups, so a full-length group name does not fit this table.
            Case DatabaseTable.PedHardware

                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PedHardwareId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SerialNumber), SqlFieldDefinition.FieldType.CHAR_TYP, 16)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PTID), SqlFieldDefinition.FieldType.CHAR_TYP, 8)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantName), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeLastused), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.StatusBitmap), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Password), SqlFieldDefinition.FieldType.CHAR_TYP, 20)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantGroupName), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TimeFirstLoggedIn), SqlFieldDefinition.FieldType.INT_TYP, 0)
                ' The three key slot columns are INT_TYP. The two transaction counter columns
                ' below are 10-character strings rather than integers.
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SREDKeySlot), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.OPINKeySlot), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.SREDTransCounter), SqlFieldDefinition.FieldType.CHAR_TYP, 10)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.OPINTransCounter), SqlFieldDefinition.FieldType.CHAR_TYP, 10)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.NonPciOPINKeySlot), SqlFieldDefinition.FieldType.INT_TYP, 0)

            ' This table has four columns. MerchantGroupId and MerchantGroupType are integers,
            ' while MerchantGroupName, at 64 characters, is twice the width of its namesake in
            ' PedHardware.
            Case DatabaseTable.MerchantGroups
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantGroupId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantGroupName), SqlFieldDefinition.FieldType.CHAR_TYP, 64)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Description), SqlFieldDefinition.FieldType.CHAR_TYP, 128)
                fldDefintion.AddField(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantGroupType), SqlFieldDefinition.FieldType.INT_TYP, 0)


            ' An explicit empty Case behaves the same as having no Case: nothing is added and the
            ' new definition is returned. GetTableName still gives Clients and ServerInfo table
            ' names.
            Case DatabaseTable.Clients
                ' no longer supported

            Case DatabaseTable.ServerInfo
                ' no longer supported

        End Select

        ' The definition is returned whether or not any field was added, and it is never Nothing.
        ' Callers that need columns must check its contents rather than testing the reference.
        Return fldDefintion

    End Function


End Class
