' Builds the SQL text used to read rows from the Downloads table. The select-all query supplies
' the field list and the table name. The terminal/download-type query reuses it and adds a WHERE
' clause with the named placeholders @tmsterminalid, @downloadtype and @appName. Whoever runs that
' text must bind all three placeholders. ZontalkPlusEntities holds the resulting DownloadsT
' objects in a list.
Imports System.Text
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database

Public Class ZontalkPlusEntitiesExtension

    ''' <summary>
    ''' The column list comes from the table definition, and the table name is passed through
    ''' connectionInfo.ConstructTableName. The result has no WHERE clause, so callers may append
    ''' one.
    ''' </summary>
    Public Shared Function GetSelectAllRecordQuery(ByVal connectionInfo As DatabaseConnectionInfo, _
                                                ByVal table As ZontalkPlusDatabaseTables.DatabaseTable) As String
        Dim tableDef As SqlFieldDefinition
        Dim sql As New StringBuilder("")

        tableDef = ZontalkPlusDatabaseTables.GetTableDefinition(table)
        sql.Append("SELECT  ")
        sql.Append(tableDef.GetFieldList())
        sql.Append(String.Format(" FROM {0}  ", connectionInfo.ConstructTableName(ZontalkPlusDatabaseTables.GetTableName(table))))

        Return sql.ToString()
    End Function
    Public Shared Function GetSelectDownloadsRecordQueryForTerminalDownloadType(ByVal connectionInfo As DatabaseConnectionInfo) As String
        Dim sTableName As String
        Dim sTMSTerminalID As String, sDownloadType As String, sEntryId As String, sAppName As String
        Dim sql As StringBuilder

        ZontalkPlusDatabaseTables.GetTableDefinition(ZontalkPlusDatabaseTables.DatabaseTable.Downloads)
        sql = New StringBuilder(GetSelectAllRecordQuery(connectionInfo, ZontalkPlusDatabaseTables.DatabaseTable.Downloads))
        sTableName = connectionInfo.ConstructTableName(ZontalkPlusDatabaseTables.GetTableName(ZontalkPlusDatabaseTables.DatabaseTable.Downloads))
        sTMSTerminalID = ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.TMSTerminalID)
        sDownloadType = ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.DownloadType)
        sEntryId = ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.EntryId)
        sAppName = ZontalkPlusDatabaseFields.GetFieldName(ZontalkPlusDatabaseFields.DatabaseField.AppName)
        ' The conditions qualify each column with the constructed table name, while ORDER BY uses
        ' the bare column name.
        sql.Append(String.Format(" WHERE {0}.{1}=@tmsterminalid", sTableName, sTMSTerminalID))
        sql.Append(String.Format(" AND {0}.{1}=@downloadtype", sTableName, sDownloadType))
        sql.Append(String.Format(" AND {0}.{1}=@appName ", sTableName, sAppName))
        ' Descending order puts the highest EntryId first, so a caller that takes the first row
        ' gets the newest entry for that terminal, download type and app.
        sql.Append(String.Format(" ORDER BY {0} DESC ", sEntryId))
        Return sql.ToString()
    End Function

End Class

Public Class ZontalkPlusEntities

    Public Property Downloads() As List(Of DownloadsT)

    Public Sub New()
        ' The list is created here so that readers can Add to it without a null check.
        Downloads = New List(Of DownloadsT)()
    End Sub

End Class
