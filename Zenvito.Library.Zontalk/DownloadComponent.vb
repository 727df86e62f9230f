Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications


''' <summary>
''' Receives one Zontalk download session from a ZontalkProtocol and writes each file the server
''' sends into the profile's working folder. DownloadFile reads packets until success, failure or
''' cancel. OpenFile, WriteToFile and CloseCurrentFile share a single FileSystem stream and the
''' _current* fields. Closed files are added to a list that DeleteDownloadedFiles,
''' LogDownloadedFiles and ExecuteScriptFile work from afterwards.
''' </summary>
Public Class DownloadComponent

    ''' <summary>
    ''' Passed to every error log call and handed out through ErrorInformation.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _currentFile As String = ""
    Private _currentFileSize As Long = 0
    Private _currentFilePosition As Long = 0
    Private _statusMessage As String = ""
    ''' <summary>
    ''' Starts as an empty array with upper bound -1. CloseCurrentFile grows it one slot per
    ''' recorded file, and the loops bound themselves by _downloadedFileCount.
    ''' </summary>
    Private _downloadedFiles(-1) As String
    Private _downloadedFileCount As Integer = 0
    ''' <summary>
    ''' The one stream this instance holds. Every write and close acts on whichever file was opened
    ''' last.
    ''' </summary>
    Private _file As New FileSystem
    ''' <summary>
    ''' Receives OpenFileStream's status; OpenFile treats any nonzero value as failure.
    ''' </summary>
    Private _fileHandle As Integer = 0

    ''' <summary>
    ''' -1 means no script file has been seen. Otherwise it is set to _downloadedFileCount at open
    ''' time, which is the slot the file will take once CloseCurrentFile(True) records it.
    ''' </summary>
    Private _scriptFileIndex As Integer = -1
    ''' <summary>
    ''' DownloadFile checks this before each packet read. A cancel therefore takes effect only after
    ''' the current ReadPacket returns.
    ''' </summary>
    Private _cancel As Boolean = False

#Region " File functions "

    ''' <summary>
    ''' Returns 0 on success and 1 on any failure. Both local error constants are 1, so callers can
    ''' only distinguish success from failure. On a rejected path or a failed open, the current-file
    ''' fields are reset to empty and zero.
    ''' </summary>
    Private Function OpenFile(ByRef zontalkPacket As TZontalkPacket, ByRef profile As ZontalkProfile, ByVal openFileMode As FileSystem.OpenFileMode) As Integer

        Const ERRNO_INVALIDPARAMETER As Integer = 1
        Const ERRNO_FILE As Integer = 1

        If zontalkPacket Is Nothing Or profile Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo, -1)
            Return ERRNO_INVALIDPARAMETER
        End If

        ' Save in the working folder

        Dim workingFolder As String = FileSystem.ParsePath(profile.WorkingFolder, FileSystem.OS.Windows)

        ' Joins the working folder with the file name taken from the packet. That name can contain
        ' relative segments or a rooted path, which is why the next check resolves both paths
        ' before trusting the result.
        _currentFile = TextUtils.Concatenate( _
                    workingFolder, _
                    zontalkPacket.strFilename, "", "", "", "", "", "", "", "", "", "", "", "", "")

        ' A name such as ..\x.exe resolves into the working folder's parent, fails the prefix test
        ' and is refused before any stream is opened.
        If Not IsInsideFolder(workingFolder, _currentFile) Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, _
                             TextUtils.Concatenate("File name outside working folder [", _currentFile, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            _currentFile = ""
            _currentFilePosition = 0
            _currentFileSize = 0
            Return ERRNO_FILE
        End If

        ' The position restarts at 0 even in append mode. CurrentFilePosition therefore counts
        ' bytes received in this session, not the file's length on disk.
        _currentFilePosition = 0
        _currentFileSize = zontalkPacket.lFileSize

        ' The second argument is True only for AppendMode; WriteMode passes False.
        _fileHandle = _file.OpenFileStream(_currentFile, openFileMode = FileSystem.OpenFileMode.AppendMode)
        If _fileHandle <> 0 Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, _
                             TextUtils.Concatenate("Failed opening file [", _currentFile, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            _currentFile = ""
            _currentFilePosition = 0
            _currentFileSize = 0
            Return ERRNO_FILE
        End If

        ' Compares only the file name, ignoring case, with profile.ScriptFileName. If several
        ' downloaded files match, the last one opened wins.
        If profile.ExecuteScriptFile Then
            ' Check if this file name is the script file
            If FileSystem.ExtractFilename(_currentFile, FileSystem.OS.Windows).ToUpper = profile.ScriptFileName.ToUpper Then
                ' Set the script file index here to this file
                _scriptFileIndex = _downloadedFileCount
            End If
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Resolves both paths to absolute form and requires the file to start with the folder plus a
    ''' trailing separator and to be strictly longer. The separator stops C:\Work2\a from matching
    ''' C:\Work, and the length test rejects the folder itself. An empty folder means the current
    ''' directory. Any exception from GetFullPath, such as from illegal characters, yields False, so
    ''' a bad name is refused rather than thrown.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal folder As String, ByVal filePath As String) As Boolean
        Try
            Dim baseFull As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
            If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                baseFull &= System.IO.Path.DirectorySeparatorChar
            End If
            Dim fileFull As String = System.IO.Path.GetFullPath(filePath)
            Return fileFull.Length > baseFull.Length AndAlso fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the parsed packet's strData and advances the position by the packet's lDataSize.
    ''' </summary>
    Private Function WriteToFile(ByRef zontalkPacket As TZontalkPacket) As Integer

        Const ERRNO_INVALIDPARAMETER As Integer = 1
        Const ERRNO_WRITETOFILE As Integer = 1

        If zontalkPacket Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo, -1)
            Return ERRNO_INVALIDPARAMETER
        End If

        If _file.WriteToFileStream(zontalkPacket.strData) <> 0 Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed writing data to file", 0, _errorInfo, -1)
            Return ERRNO_WRITETOFILE
        End If

        _currentFilePosition += zontalkPacket.lDataSize
        Return 0

    End Function

    ''' <summary>
    ''' Unlike the packet overload, this one leaves _currentFilePosition alone. DownloadFile adds
    ''' the data size itself after calling it.
    ''' </summary>
    Private Function WriteToFile(ByVal writeData() As Byte) As Integer

        Const ERRNO_INVALIDPARAMETER As Integer = 1
        Const ERRNO_WRITETOFILE As Integer = 1

        If writeData Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo, -1)
            Return ERRNO_INVALIDPARAMETER
        End If

        If _file.WriteToFileStream(writeData) <> 0 Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed writing data to file", 0, _errorInfo, -1)
            Return ERRNO_WRITETOFILE
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Always closes the stream. Only when the flag is True is _currentFile added to the downloaded
    ''' list. The return value is 0 whatever the close did.
    ''' </summary>
    Private Function CloseCurrentFile(ByVal addFileToDownloadList As Boolean) As Integer

        Call _file.CloseFileStream()

        If addFileToDownloadList Then

            ' ReDim to the current count raises the upper bound by one. For example, with 2 files
            ' recorded the bounds become 0..2, and the new file goes in slot 2.
            ReDim Preserve _downloadedFiles(_downloadedFileCount)
            _downloadedFiles(_downloadedFileCount) = _currentFile
            _downloadedFileCount += 1

        End If

        Return 0

    End Function


#End Region

    Public Sub ExecuteScriptFile()
        If _scriptFileIndex <= -1 Then Return
        ' Runs only after a successful download, because that is the only path in DownloadFile
        ' that calls it.
        Call ProcessUtils.ShellProcess(_downloadedFiles(_scriptFileIndex), True, "")
    End Sub

    ''' <summary>
    ''' Returns 0 on success, 1 for a missing profile or a failed session, and 2 when cancelled. On
    ''' success it also runs a downloaded script file.
    ''' </summary>
    Public Function DownloadFile(ByRef profile As ZontalkProfile, ByRef zontalkPacket As TZontalkPacket, ByRef protocol As ZontalkProtocol) As Integer

        Const ERRNO_INVALIDPARAMETER As Integer = 1
        Const ERRNO_DOWNLOADFAIL As Integer = 1
        Const ERRNO_USERCANCEL As Integer = 2

        If profile Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo, -1)
            Return ERRNO_INVALIDPARAMETER
        End If

        Dim bDownloadFailed As Boolean = False
        Dim textPacket As String = ""
        Dim readData() As Byte = Nothing

        Dim bSessionSuccess As Boolean = False

        ' There is no packet limit. The loop ends only on a read error, a failing packet, a
        ' success or failure packet from the server, or a cancel.
        Do Until bDownloadFailed Or bSessionSuccess Or _cancel

            If protocol.ReadPacket(readData) <> 0 Then

                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed reading packet fromm server", 0, _errorInfo, -1)
                bDownloadFailed = True

            Else

                ' The first byte gives the packet type. Write-data packets are handled as raw
                ' bytes before any UTF-8 conversion, so binary file content is never altered by
                ' text decoding.
                If zontalkPacket.GetPacketType(readData(0)) = TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_WRITEDATA Then

                    ' Write data packet, straight to file, ignore first seven bytes
                    If WriteToFile(ByteArrayUtils.Extract(readData, 7, readData.Length - 1)) <> 0 Then
                        bDownloadFailed = True
                    End If

                    ' The position advances by the size parsed from the packet header, not by a
                    ' count of bytes written. When the write failed this still runs, but the loop
                    ' then exits.
                    zontalkPacket.SetDataSizeAndoffset(readData)
                    _currentFilePosition += zontalkPacket.lDataSize

                Else

                    ' Every packet type other than write-data is text. After a successful
                    ' BreakOutPacket, the packet's fields are what OpenFile and the message case
                    ' read.
                    textPacket = TextUtils.ConvertByteArrayToUTF8String(readData)

                    If zontalkPacket.BreakOutPacket(textPacket) <> 0 Then

                        Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed breaking out zontalk packet", 0, _errorInfo, -1)
                        bDownloadFailed = True

                    Else

                        Select Case zontalkPacket.GetPacketType(textPacket)

                            ' Time and set-directory packets are accepted and ignored; the loop
                            ' carries on.
                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_TIME

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_SETDIRECTORY 'Set directory command (ignore)

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_OPENFILE

                                If OpenFile(zontalkPacket, profile, FileSystem.OpenFileMode.WriteMode) <> 0 Then
                                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed opening file for write", 0, _errorInfo, -1)
                                    bDownloadFailed = True
                                End If

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_APPENDTOFILE

                                If OpenFile(zontalkPacket, profile, FileSystem.OpenFileMode.AppendMode) <> 0 Then
                                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed opening file for append", 0, _errorInfo, -1)
                                    bDownloadFailed = True
                                End If

                            ' Insert-data, config-sys and password packets are not handled here;
                            ' each one ends the session as a failure.
                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_INSERTDATA
                                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Got packet type INSERT DATA", 0, _errorInfo, -1)
                                bDownloadFailed = True

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_CLOSEFILE
                                ' Records the closed file in the downloaded list; the return value
                                ' is not checked.
                                Call CloseCurrentFile(True)

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_CONFIGSYS
                                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Config Sys packet type not supported", 0, _errorInfo, -1)
                                bDownloadFailed = True

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_MESSAGE
                                ' Each message replaces the previous one, and the latest is
                                ' exposed through StatusMessage.
                                _statusMessage = zontalkPacket.strData

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_PASSWORD
                                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Password packet type not supported", 0, _errorInfo, -1)
                                bDownloadFailed = True

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_SESSIONSUCCESS
                                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, "Download completed successfully - exiting", 0, Nothing, -1)
                                bSessionSuccess = True

                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_SESSIONUNSUCCESSFUL
                                bDownloadFailed = True
                                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Download failed - exiting", 0, _errorInfo, -1)


                            ' Database-update packets are only logged and do not end the session.
                            Case TZontalkPacket.ZONTALK_PACKETTYPE.ZONTALK_PT_DBUPDATE
                                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, "packet type B", 0, Nothing, -1)

                            Case Else

                                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Received unknown packet type", 0, _errorInfo, -1)
                                bDownloadFailed = True

                        End Select
                    End If

                End If
            End If
        Loop


        ' On failure or cancel, the open stream is closed without recording the current file.
        ' Files closed earlier stay on the list and on disk, so the caller can still remove them
        ' with DeleteDownloadedFiles. Cancel is tested first, so it returns 2 even if a failure
        ' was also flagged.
        If bDownloadFailed Or _cancel Then

            Call CloseCurrentFile(False)
            If _cancel Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, _
            "Run Zontalk Profile Cancelled by User", 0, Nothing, -1)
                Return ERRNO_USERCANCEL
            End If
            Return ERRNO_DOWNLOADFAIL

        Else

            ' Execute the script file if it exists
            ' Any errors for script files are down to the user to trap
            Call ExecuteScriptFile()

            Return 0

        End If

    End Function

    ''' <summary>
    ''' Attempts every recorded file even after one deletion fails. Returns 1 if any deletion
    ''' failed, and 0 when all succeed or the list is empty. The list is not cleared, so a second
    ''' call retries the same paths.
    ''' </summary>
    Public Function DeleteDownloadedFiles() As Integer

        Const ERRNO_CLEARDOWNLOADEDFILES As Integer = 1

        Dim index As Integer = 0
        Dim bFailedDeleteOfAnyFile As Boolean = False

        Do While index < _downloadedFileCount
            If _file.DeleteFile(_downloadedFiles(index)) <> 0 Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, _
                    TextUtils.Concatenate("Failed deleting file ]", _downloadedFiles(index), "]", "", "", "", "", "", "", "", "", "", "", "", ""), _
                    0, _errorInfo, -1)
                bFailedDeleteOfAnyFile = True
            End If
            index += 1
        Loop

        If Not bFailedDeleteOfAnyFile Then
            Return 0
        Else
            Return ERRNO_CLEARDOWNLOADEDFILES
        End If

    End Function

    ''' <summary>
    ''' Logs one INFO line per recorded file, in the order they were closed.
    ''' </summary>
    Public Sub LogDownloadedFiles()

        Dim index As Integer = 0
        Do While index < _downloadedFileCount
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, _
                                    TextUtils.Concatenate("Successfully downloaded file [", _downloadedFiles(index), "]", "", "", "", "", "", "", "", "", "", "", "", ""), _
                                    0, _errorInfo, -1)
            index += 1
        Loop

    End Sub

#Region " Properties "

    Public ReadOnly Property CurrentFile() As String
        Get
            Return _currentFile
        End Get
    End Property

    Public ReadOnly Property CurrentFileSize() As Long
        Get
            Return _currentFileSize
        End Get
    End Property

    Public ReadOnly Property CurrentFilePosition() As Long
        Get
            Return _currentFilePosition
        End Get
    End Property

    Public ReadOnly Property StatusMessage() As String
        Get
            Return _statusMessage
        End Get
    End Property

    ''' <summary>
    ''' Never returns Nothing. A fresh ErrorInfo stands in when none is held; otherwise the result
    ''' is whatever GetCopy produces.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nothing in the class resets this flag. Once set, a later DownloadFile call on the same
    ''' instance exits before reading any packet and returns 2, until the flag is set back to False.
    ''' </summary>
    Public Property Cancel() As Boolean
        Set(ByVal value As Boolean)
            _cancel = value
        End Set
        Get
            Return _cancel
        End Get
    End Property

#End Region

End Class
