''' <summary>
''' One row of the ZontalkPlus Downloads_T table: the download last recorded for a terminal, download
''' type and application.
''' </summary>
Public Class DownloadsT

    Public Property EntryId As Integer
    Public Property DownloadType As String = ""
    Public Property TMSTerminalID As String = ""
    Public Property AppName As String = ""
    Public Property DownloadId As Integer
    Public Property RecordStatus As ZontalkPlusDatabaseTables.RecordStatus

End Class
