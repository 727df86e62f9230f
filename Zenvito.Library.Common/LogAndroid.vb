''' <summary>
''' Writes log lines to a file on Android paths. Each Log call creates its own FileSystem, opens the
''' file, writes one line and closes it. Once the file is larger than the size limit, the next call
''' opens it for writing instead of appending. Any exception during a call is ignored, so logging
''' never throws.
''' </summary>
Friend Class LogAndroid
    Implements ILog

    Private _logfilePath As String
    Private _logfilename As String
    Private _errorInfo As ErrorInfo
    Private _LogfileSize As Integer = _defaultLogfileSize
    ''' <summary>
    ''' 256 * 1024 = 262144, used when the constructor gets a size of zero or less.
    ''' </summary>
    Private Const _defaultLogfileSize As Integer = 256 * 1024

    Public Sub New(logFile As String, maxLogFileSize As Integer)
        ' In Visual Basic a Nothing string also equals "", so both cases log an error and return
        ' with the path and file name left unset.
        If logFile = "" Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", , _errorInfo)
            Return
        End If

        _logfilePath = FileSystem.ParsePath(FileSystem.ExtractPathFromFile(logFile, FileSystem.OS.Android), FileSystem.OS.Android)
        _logfilename = FileSystem.ExtractFilename(logFile, FileSystem.OS.Android)

        If maxLogFileSize > 0 Then
            _LogfileSize = maxLogFileSize
        End If
    End Sub

    Public Sub Log(logData As String) Implements ILog.Log
        If logData IsNot Nothing Then
            Try
                Dim logFileSystem As FileSystem = New FileSystem
                logFileSystem.WritingToApplicationLog = True
                Dim hFile As Integer
                If (logFileSystem.GetFileSize(_logfilePath + _logfilename) > _LogfileSize) Then
                    hFile = logFileSystem.OpenFile(_logfilePath + _logfilename, FileSystem.OpenFileMode.ForWriting)
                Else
                    hFile = logFileSystem.OpenFile(_logfilePath + _logfilename, FileSystem.OpenFileMode.ForAppending)
                End If
                ' A handle of zero or less means the open failed, so nothing is written.
                If hFile > 0 Then
                    logFileSystem.WriteLineToFile(hFile, logData)
                    logFileSystem.CloseFile(hFile)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Sub Log(logData() As Byte) Implements ILog.Log

    End Sub

End Class
