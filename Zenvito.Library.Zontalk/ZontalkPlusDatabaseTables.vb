Imports Zenvito.Library.COMDatabase
Imports Zenvito.Library.Database

''' <summary>
''' Table names and column definitions of the ZontalkPlus database.
''' </summary>
Public Class ZontalkPlusDatabaseTables

    ''' <summary>
    ''' Downloads is the only table. GetTableName and both GetTableDefinition overloads handle just
    ''' this case.
    ''' </summary>
    Public Enum DatabaseTable
        Downloads
    End Enum

    ''' <summary>
    ''' Whether AddUpdateRecord inserts a row or updates the one found.
    ''' </summary>
    Public Enum RecordStatus
        Added
        Modified
    End Enum

    ''' <summary>
    ''' Maps the enum to the stored table name. A value without a case gives an empty string.
    ''' </summary>
    Public Shared Function GetTableName(table As DatabaseTable) As String
        Dim strTableName As String = ""
        Select Case table
            Case DatabaseTable.Downloads
                strTableName = "Downloads_T"
        End Select
        Return strTableName
    End Function

    ''' <summary>
    ''' Builds the columns in the order EntryId, DownloadType, TMSTerminalID, AppName, DownloadId.
    ''' The text columns are 32 characters wide, and the integer columns are given length 0. A table
    ''' without a case gives an empty definition.
    ''' </summary>
    Public Shared Function GetTableDefinition(table As DatabaseTable) As SqlFieldDefinition
        Dim fieldDefinition As New SqlFieldDefinition
        Select Case table
            Case DatabaseTable.Downloads
                ' Column names come from the enum member names through GetFieldName, so renaming a
                ' DatabaseField member renames the column.
                fieldDefinition.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.EntryId), SqlFieldDefinition.FieldType.INT_TYP, 0)
                fieldDefinition.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadType), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fieldDefinition.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.TMSTerminalID), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fieldDefinition.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.AppName), SqlFieldDefinition.FieldType.CHAR_TYP, 32)
                fieldDefinition.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadId), SqlFieldDefinition.FieldType.INT_TYP, 0)
        End Select
        Return fieldDefinition
    End Function

    ''' <summary>
    ''' The same columns for the record writer of part 021.
    ''' </summary>
    Public Shared Sub GetTableDefinition(ByRef tableDef As TTableFieldDef, table As DatabaseTable)
        ' Lists the same five columns in the same order as the other overload, and the two must be
        ' kept in step. A table without a case leaves tableDef untouched.
        Select Case table
            Case DatabaseTable.Downloads
                ' Integer columns here match INT_TYP above, and string columns match CHAR_TYP,
                ' with False passed for every field.
                tableDef.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.EntryId), TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT, False)
                tableDef.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadType), TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_STRING, False)
                tableDef.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.TMSTerminalID), TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_STRING, False)
                tableDef.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.AppName), TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_STRING, False)
                tableDef.AddField(ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadId), TTableFieldDef.TABLEFIELDDEF_DATATYPE.TABLEFIELDDEF_DT_INT, False)
        End Select
    End Sub

End Class
