''' <summary>
''' Column names of the ZontalkPlus tables.
''' </summary>
Public Class ZontalkPlusDatabaseFields

    Public Enum DatabaseField
        EntryId
        DownloadType
        TMSTerminalID
        AppName
        DownloadId
    End Enum

    Public Shared Function GetFieldName(field As DatabaseField) As String
        Return field.ToString()
    End Function

End Class
