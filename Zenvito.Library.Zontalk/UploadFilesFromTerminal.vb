''' <summary>
''' Pass-thru upload: the terminal sends its files to the Zontalk service through this client. The
''' terminal drives the session; the relay between the two is DownloadTerminal's.
''' </summary>
Friend Class UploadFilesFromTerminal
    Inherits DownloadTerminal

End Class
