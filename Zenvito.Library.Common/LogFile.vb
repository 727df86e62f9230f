''' <summary>
''' Appends log entries, either text lines or raw byte data, to one file and moves that file into an
''' archive subfolder once it grows past a size limit. The constructor fixes the folder, file name
''' and limit. Each successful write is followed by ArchiveLogfile, so the size check always comes
''' after a completed write. Both Log overloads catch and ignore any exception, so a logging failure
''' does not reach their caller.
''' </summary>
Friend Class LogFile
    Implements ILog

    Dim _logfilePath As String
    Dim _logfilename As String
    Dim _archiveLogFile As Boolean
    Dim _archiveLogfileSize As Integer
    Const _defaultArchiveLogfileSize As Integer = 1073741824 'Default to 1Gb
    ReadOnly _archiveFolder As String = FileSystem.ParsePath("old")

    Public Sub New(logFile As String, archiveLogFile As Boolean, maxLogFileSize As Integer)
        _logfilePath = "c:\temp\"  'Default log file folder if log file path not specified
        _logfilename = "clientapplication.log" 'Default log file filename if log file path not specified
        _archiveLogFile = True
        _archiveLogfileSize = _defaultArchiveLogfileSize


        ' With no file given, the defaults above stand and archiving stays on regardless of
        ' archiveLogFile. A maxLogFileSize under 262144 also keeps the 1073741824-byte default.
        If logFile IsNot Nothing Then
            _archiveLogFile = archiveLogFile
            _logfilePath = FileSystem.ParsePath(FileSystem.ExtractPathFromFile(logFile, FileSystem.OS.WindowsDesktop), FileSystem.OS.WindowsDesktop)
            _logfilename = FileSystem.ExtractFilename(logFile, FileSystem.OS.WindowsDesktop)
            If maxLogFileSize >= 262144 Then
                _archiveLogfileSize = maxLogFileSize
            End If
        End If
    End Sub

    Private Sub ArchiveLogfile()
        Dim fs As FileSystem
        Dim archiveFile(8) As String

        If _archiveLogFile And _archiveLogfileSize > 0 And _logfilePath.Length > 0 Then
            fs = New FileSystem

            If fs.DoesFolderExist(_logfilePath) Then
                ' The check runs after the write, so the entry that crosses the limit ends up in
                ' the archived file.
                If fs.GetFileSize(_logfilePath & _logfilename) > _archiveLogfileSize Then
                    ' The archive name is path, archive folder, base name, "-", yyyyMMdd, "-",
                    ' HHmmss, "." and extension, joined by String.Concat and stamped with the
                    ' local time of the move.
                    archiveFile(0) = _logfilePath
                    archiveFile(1) = _archiveFolder
                    archiveFile(2) = FileSystem.GetFilenameWithNoExtension(_logfilename)
                    archiveFile(3) = "-"
                    Dim archiveTime As DateTime = DateTime.Now
                    archiveFile(4) = archiveTime.ToString("yyyyMMdd")
                    archiveFile(5) = "-"
                    archiveFile(6) = archiveTime.ToString("HHmmss")
                    archiveFile(7) = "."
                    archiveFile(8) = FileSystem.GetFilenameExtension(_logfilename)
                    If fs.DoesFolderExist(_logfilePath & _archiveFolder) Then
                    Else
                        fs.CreateFolder(_logfilePath & _archiveFolder)
                    End If
                    fs.MoveFile(_logfilePath & _logfilename, String.Concat(archiveFile))
                End If
            End If
        End If
    End Sub

    Public Sub Log(logData As String) Implements ILog.Log
        Dim fileHandle As Integer

        If logData IsNot Nothing Then
            Try

                Dim fs As FileSystem = New FileSystem
                fs.WritingToApplicationLog = True
                fileHandle = fs.OpenFile(_logfilePath & _logfilename, FileSystem.OpenFileMode.ForAppending)

                ' OpenFile reports success with a positive handle. The byte overload below uses a
                ' different convention, where 0 means success.
                If fileHandle > 0 Then
                    'Log file is a text based file
                    fs.WriteLineToFile(fileHandle, logData)
                    fs.CloseFile(fileHandle)
                    ArchiveLogfile()
                End If
            Catch ex As Exception
                'Do nothing
            End Try
        End If
    End Sub

    Public Sub Log(logData As Byte()) Implements ILog.Log
        Dim fileHandle As Integer

        If logData IsNot Nothing Then
            Try

                Dim fs As FileSystem = New FileSystem
                fs.WritingToApplicationLog = True
                fileHandle = fs.OpenFileStream(_logfilePath & _logfilename, True)

                If fileHandle = 0 Then
                    'Log file is a text based file
                    fs.WriteByteDataWithnewLineCharToFileStream(logData)
                    fs.CloseFileStream()
                    ArchiveLogfile()
                End If
            Catch ex As Exception
                'Do nothing
            End Try
        End If
    End Sub

End Class
