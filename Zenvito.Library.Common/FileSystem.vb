' Wraps System.IO file and folder work in methods that log failures through ApplicationLog and
' report them as a return value instead of throwing: 0 for success and 1 for failure, except for
' OpenFile, which returns a handle. Text files opened with OpenFile are held in a growing table of
' reader/writer slots. The 1-based handle it returns is what the line, character, end-of-file,
' counting and closing methods take. A separate single byte FileStream per instance is opened by
' OpenFileStream, written by the WriteToFileStream family and closed by CloseFileStream, and each
' open closes the stream before it. Shared helpers normalize and split path strings with a
' separator chosen by the OS enum, and the recursive listing and deletion methods walk subfolders
' through GetListOfSubFolders.
Imports System.IO

Public Class FileSystem
    ''' <summary>
    ''' Handle table that OpenFile grows one slot at a time, indexed by handle minus one. Slots are
    ''' never removed: CloseFile only clears the stream inside a slot, so a closed handle stays in
    ''' range but fails the Nothing checks of the read and write methods.
    ''' </summary>
    Private _fileStreams() As FileHandle
    ''' <summary>
    ''' Number of handles handed out so far; the newest handle equals this value, and every handle
    ''' check accepts 1 through _fileCount. Nothing in the class decreases it.
    ''' </summary>
    Private _fileCount As Integer = 0
    ''' <summary>
    ''' Passed to most instance-level log calls; the subfolder failure messages of the recursive
    ''' helpers create a fresh ErrorInfo instead. ErrorInformation exposes this same object.
    ''' </summary>
    Private _errorInfo As ErrorInfo = New ErrorInfo
    ''' <summary>
    ''' When True, instance methods skip the ApplicationLog calls they guard with it. The messages
    ''' in CountLinesInFile(String), DeleteFilesOlderThanDays, CreateEmptyFile, the failure message
    ''' of GetFilesInFolderWithoutLeadingPath and the null checks of the three FileStream write
    ''' methods are written regardless.
    ''' </summary>
    Private _writingToApplicationLog As Boolean = False
    ''' <summary>
    ''' The one byte stream used by OpenFileStream, the WriteToFileStream methods and
    ''' CloseFileStream; it is independent of the handle table and stays Nothing until
    ''' OpenFileStream succeeds.
    ''' </summary>
    Private _fileStream As System.IO.FileStream

    ''' <summary>
    ''' OpenFile acts only on the numeric value: 0 opens a reader, 1 creates a writer, and every
    ''' other value appends, so each alias behaves exactly like the base member it equals.
    ''' </summary>
    Public Enum OpenFileMode
        ''' <summary>
        ''' Uses File.OpenText, so the file must already exist; a missing file is logged as
        ''' FileNotFoundException and OpenFile returns 0.
        ''' </summary>
        ForReading = 0
        ''' <summary>
        ''' Uses File.CreateText, which creates the file or empties an existing one before writing.
        ''' </summary>
        ForWriting = 1
        ''' <summary>
        ''' Uses File.AppendText, which creates a missing file and otherwise writes after the
        ''' existing content.
        ''' </summary>
        ForAppending = 2
        ' Aliases of 029
        TEXT_READ = ForReading
        OpenForRead = ForReading
        READ_MODE = ForReading
        OpenExisting = ForReading
        TEXT_WRITE = ForWriting
        Create = ForWriting
        OpenForAppend = ForAppending
        ForAppend = ForAppending
        FM_APPEND = ForAppending
        OPEN_READ_ONLY = ForReading
        OPEN_READ_WRITE = ForWriting
        ' Aliases of 026
        READ = ForReading
        WRITE = ForWriting
        ' Aliases of 028: each opens a new or emptied file for writing
        Write_Only = ForWriting
        READ_WRITE = ForWriting
        CREATE_NEW_OVERWRITE = ForWriting
        ' Aliases of 027
        [ReadOnly] = ForReading
        FILE_READONLY = ForReading
        [WriteOnly] = ForWriting
        FILE_APPENDCREATE = ForAppending
        ' Aliases of 010
        WriteMode = ForWriting
        AppendMode = ForAppending
        K_OPEN_FILE_READONLY = ForReading
        ' Alias of 002
        FILEMODE_WRITE = ForWriting
        ' Alias of 016
        WriteNewEmpty = ForWriting
    End Enum

    ''' <summary>
    ''' Only chooses the path separator in the shared path helpers: WindowsDesktop uses this
    ''' machine's own ("\" on Windows, "/" elsewhere, where its "\" become "/"), all others "/".
    ''' </summary>
    Public Enum OS
        WindowsDesktop = 0
        ''' <summary>
        ''' Android and iOS reach the Case Else branch of the path helpers, which uses "/" as
        ''' separator and leaves any backslashes in the input untouched.
        ''' </summary>
        Android = 1
        iOS = 2
        ' Aliases of 026
        USING_REMOTE_OS = WindowsDesktop
        ' Aliases of 029
        Windows = WindowsDesktop
        WIN_OS = WindowsDesktop
        WindowsApplication = WindowsDesktop
        ' Aliases of 028
        NT = WindowsDesktop
        LOCAL = WindowsDesktop
        ' Alias of 027
        OS_WINDOWS = WindowsDesktop
        ' Alias of 025 (this machine's own separator)
        NATIVE = WindowsDesktop
        ' Alias of 017 (no OS named: ParsePath's default)
        Undefined = WindowsDesktop
        ' Aliases of 004 for the log folder of this machine
        LINUX = WindowsDesktop
        EntireSystem = WindowsDesktop
    End Enum

    ''' <summary>
    ''' The OS value of the desktop programs that use these helpers (010's VB6-era classes).
    ''' </summary>
    Public Shared ReadOnly Property CurrentOS As OS
        Get
            ' A fixed value, so passing CurrentOS to ParsePath, ExtractPathFromFile or
            ' ExtractFilename gives the same result as omitting their optional argument.
            Return OS.WindowsDesktop
        End Get
    End Property

    ''' <summary>
    ''' Deletes every file matching pattern in filePath and then, when includeSubfolders is set,
    ''' repeats the same work in each subfolder returned by GetListOfSubFolders. Folders themselves
    ''' are left in place. Returns 0 once this folder's files are gone and its subfolder list was
    ''' read. A subfolder that fails is logged and the walk moves on, so it does not change the
    ''' result. A Nothing argument, an empty path or a caught exception gives 1.
    ''' </summary>
    Private Function InternalDeleteFiles(filePath As String, pattern As String, includeSubfolders As Boolean) As Integer
        Dim returnCode As Integer = 1

        ' Only filePath is checked for length; pattern is checked for Nothing and is otherwise
        ' passed to GetFiles as it stands.
        If filePath Is Nothing Or pattern Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf filePath.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                '
                ' Delete the files in this directory
                '
                Dim files() As String = Directory.GetFiles(ParsePath(filePath), pattern, SearchOption.TopDirectoryOnly)
                Dim fileIndex As Integer = 0
                Dim abortThisFunction As Boolean = False

                ' The search covers only this folder's top level. Deletion stops at the first file
                ' whose File.Delete throws, and the files deleted before it stay deleted while the
                ' rest remain.
                For fileIndex = 0 To files.Length - 1
                    File.Delete(files(fileIndex))
                Next

                If includeSubfolders Then
                    ' Perform same function on each subfolder recursively
                    Dim subFolders() As String = New String() {}
                    Dim subFolderCount As Integer = 0

                    ' Subfolders come back as full paths, so each recursive call receives a
                    ' complete path and applies the same pattern and flag.
                    If GetListOfSubFolders(filePath, subFolders, subFolderCount) <> 0 Then
                        If Not _writingToApplicationLog Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed getting sub folder list for folder [", filePath, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                        End If
                    Else
                        fileIndex = 0
                        ' Subfolders are processed in the order GetDirectories returned them, and
                        ' fileIndex is reused here as the subfolder position.
                        While fileIndex < subFolderCount And Not abortThisFunction
                            If InternalDeleteFiles(subFolders(fileIndex), pattern, includeSubfolders) <> 0 Then
                                If Not _writingToApplicationLog Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed deleting files from subfolder [", subFolders(fileIndex), "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                                End If
                            End If
                            fileIndex += 1
                        End While
                        If Not abortThisFunction Then
                            returnCode = 0
                        End If
                    End If
                Else
                    returnCode = 0
                End If

            Catch ex As ArgumentNullException
                ' Each catch logs and leaves returnCode at 1; exception types not listed propagate
                ' to the caller.
                If Not (_writingToApplicationLog) Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Appends the full paths of matching files in fileFolder to files and adds their number to
    ''' fileCount, then recurses into subfolders when asked. Because files and fileCount are passed
    ''' ByRef into the recursion, the whole tree lands in one list. Example: files empty, fileCount
    ''' 0, a folder with a.txt and b.txt plus a subfolder holding c.txt, pattern "*.txt", subfolders
    ''' on: files ends with the two top-level paths followed by the subfolder's path, and fileCount
    ''' is 3.
    ''' </summary>
    Private Function InternalGetFilesInFolder(fileFolder As String, filePattern As String, ByRef files() As String, ByRef fileCount As Integer, includeSubfolders As Boolean) As Integer
        Dim returnCode As Integer = 1

        ' Only fileFolder is tested for length; an empty filePattern is replaced by the catch-all
        ' pattern below.
        If fileFolder Is Nothing Or filePattern Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf fileFolder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Dim index As Integer = 0
            Dim abortThisFunction As Boolean = False
            Dim localFiles() As String = {}
            Dim localFileCount As Integer = 0

            ' An empty pattern is read as every file in the folder.
            If filePattern.Length = 0 Then
                filePattern = "*.*"
            End If
            Try
                ' The folder is searched as given, without passing through ParsePath first.
                localFiles = Directory.GetFiles(fileFolder, filePattern, SearchOption.TopDirectoryOnly)
                If localFiles.Length > 0 Then
                    ' New paths go after whatever files already holds, since the write position is
                    ' the array's current length and not fileCount. A caller starting fresh passes
                    ' an empty or Nothing array and zero. Example: files holding 2 entries plus 3
                    ' matches is redimensioned to upper bound 4, and the new paths land at 2, 3
                    ' and 4.
                    If Not (files Is Nothing) Then
                        localFileCount = files.Length
                    End If
                    ReDim Preserve files(localFileCount + localFiles.Length - 1)
                    For index = 0 To localFiles.Length - 1
                        files(localFileCount + index) = localFiles(index)
                    Next
                    ' The counter grows by the matches found in this folder, and the recursion
                    ' below adds the matches of each subfolder to the same variable.
                    fileCount += localFiles.Length
                End If
                ' The same array and counter are handed down, so subfolder results are appended
                ' after this folder's results.
                If includeSubfolders Then
                    ' Perform same function on each subfolder recursively
                    Dim subFolders() As String = New String() {}
                    Dim subFolderCount As Integer = 0

                    If GetListOfSubFolders(fileFolder, subFolders, subFolderCount) <> 0 Then
                        If Not _writingToApplicationLog Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed getting sub folder list for folder [", fileFolder, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                        End If
                    Else
                        index = 0
                        ' A subfolder whose listing fails is logged and skipped; the paths
                        ' collected before it stay in files, and the result is still 0.
                        While index < subFolderCount And Not abortThisFunction
                            If InternalGetFilesInFolder(subFolders(index), filePattern, files, fileCount, includeSubfolders) <> 0 Then
                                If Not _writingToApplicationLog Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed getting files from subfolder [", subFolders(index), "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                                End If
                            End If
                            index += 1
                        End While
                        If Not abortThisFunction Then
                            returnCode = 0
                        End If
                    End If
                Else
                    returnCode = 0
                End If
            Catch ex As ArgumentNullException
                If Not (_writingToApplicationLog) Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Same as the overload above, except that filePattern may hold several patterns joined by
    ''' filePatternSeparator. Each pattern is searched in turn and the results are concatenated in
    ''' pattern order. Example: "*.txt;*.log" with separator ";" lists the .txt matches and then the
    ''' .log matches. A file that matches two patterns is listed once for each pattern.
    ''' </summary>
    Private Function InternalGetFilesInFolder(fileFolder As String, filePattern As String, ByRef files() As String, ByRef fileCount As Integer, includeSubfolders As Boolean, filePatternSeparator As String) As Integer
        Dim returnCode As Integer = 1

        If fileFolder Is Nothing Or filePattern Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf fileFolder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Dim index As Integer = 0
            Dim abortThisFunction As Boolean = False
            Dim localFiles() As String = {}
            Dim localFileCount As Integer = 0

            ' The catch-all default is applied before splitting, so an empty filePattern becomes a
            ' single pattern.
            If filePattern.Length = 0 Then
                filePattern = "*.*"
            End If
            Try
                ' ToArray runs every search before anything is appended, so an exception from any
                ' one pattern leaves files and fileCount untouched for this folder.
                localFiles = filePattern.Split(filePatternSeparator).SelectMany(Function(pattern) Directory.GetFiles(fileFolder, pattern, SearchOption.TopDirectoryOnly)).ToArray()

                If localFiles.Length > 0 Then
                    If Not (files Is Nothing) Then
                        localFileCount = files.Length()
                    End If
                    ReDim Preserve files(localFileCount + localFiles.Length - 1)
                    For index = 0 To localFiles.Length - 1
                        files(localFileCount + index) = localFiles(index)
                    Next
                    fileCount += localFiles.Length
                End If
                If includeSubfolders Then
                    ' Perform same function on each subfolder recursively
                    Dim subFolders() As String = New String() {}
                    Dim subFolderCount As Integer = 0

                    If GetListOfSubFolders(fileFolder, subFolders, subFolderCount) <> 0 Then
                        If Not _writingToApplicationLog Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed getting sub folder list for folder [", fileFolder, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                        End If
                    Else
                        index = 0
                        While index < subFolderCount And Not abortThisFunction
                            ' The separator is passed down with the pattern so that subfolders are
                            ' searched with the same pattern list.
                            If InternalGetFilesInFolder(subFolders(index), filePattern, files, fileCount, includeSubfolders, filePatternSeparator) <> 0 Then
                                If Not _writingToApplicationLog Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed getting files from subfolder [", subFolders(index), "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                                End If
                            End If
                            index += 1
                        End While
                        If Not abortThisFunction Then
                            returnCode = 0
                        End If
                    End If
                Else
                    returnCode = 0
                End If
            Catch ex As ArgumentNullException
                If Not (_writingToApplicationLog) Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Opens a text file in the given mode and returns its handle: 1 for the first file this
    ''' instance opens, 2 for the next, and so on. 0 means failure, which has already been logged.
    ''' Handles stay numbered for the instance's lifetime and are not reissued, even after
    ''' CloseFile.
    ''' </summary>
    Public Function OpenFile(filePathAndName As String, openMode As OpenFileMode) As Integer
        Dim index As Integer = 0

        If filePathAndName Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf filePathAndName.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            ' The table is grown to _fileCount + 1 slots before the open is tried. If the open
            ' throws, _fileCount is not advanced, so the next call fills this spare slot. Example:
            ' with two files open and a failed third open, the array has 3 slots and _fileCount
            ' stays 2; the next success fills slot index 2 and returns 3.
            ReDim Preserve _fileStreams(_fileCount)
            Try
                Select Case openMode
                    Case OpenFileMode.ForReading
                        ' The reader flag routes CloseFile and IsEndOfFile to the reader member of
                        ' this slot.
                        _fileStreams(_fileCount).streamTextReader = File.OpenText(filePathAndName)
                        _fileStreams(_fileCount).isStreamTextReader = True
                    Case OpenFileMode.ForWriting
                        ' The reader flag is cleared explicitly because a spare slot left by a
                        ' failed open may be reused here.
                        _fileStreams(_fileCount).streamTextWriter = File.CreateText(filePathAndName)
                        _fileStreams(_fileCount).isStreamTextReader = False
                    ' Any value other than 0 and 1 lands here, including an integer cast to
                    ' OpenFileMode that none of the declared members carries.
                    Case Else
                        _fileStreams(_fileCount).streamTextWriter = File.AppendText(filePathAndName)
                        _fileStreams(_fileCount).isStreamTextReader = False
                End Select
                ' The count moves only after the stream exists, so the returned handle always
                ' points at a filled slot.
                _fileCount += 1
                index = _fileCount
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As FileNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return index
    End Function

    ''' <summary>
    ''' Calls OpenFile up to attempts times in a row with no pause, stopping at the first success,
    ''' and returns that handle; each failed try is logged by OpenFile itself. Example: attempts 3,
    ''' where the first try fails and the second succeeds, makes two calls and returns the new
    ''' handle. A value of attempts below 1 is rejected and gives 0.
    ''' </summary>
    Public Function OpenFile(filePathAndName As String, openMode As OpenFileMode, attempts As Integer) As Integer
        Dim index As Integer = 0

        If filePathAndName Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf filePathAndName.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf attempts < 1 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Attempt value is invalid (", CStr(attempts), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            End If
        Else
            Dim attempt As Integer = 0
            Dim successfullyOpenedFile As Boolean = False

            While attempt < attempts And Not successfullyOpenedFile
                If OpenFile(filePathAndName, openMode) > 0 Then
                    successfullyOpenedFile = True
                End If
                attempt += 1
            End While

            If successfullyOpenedFile Then
                ' _fileCount equals the handle the successful inner call returned, because failed
                ' tries never advance it.
                index = _fileCount
            End If
        End If

        Return index
    End Function

    ''' <summary>
    ''' Reads the next line, without its terminator, into inputBuffer and returns 0. At end of file
    ''' it also returns 0, with an empty string, so an empty line and the end look alike;
    ''' IsEndOfFile tells them apart. An out-of-range handle, a write handle or a closed handle
    ''' gives 1 and leaves inputBuffer unchanged.
    ''' </summary>
    Public Function ReadLineFromFile(fileIndex As Integer, ByRef inputBuffer As String) As Integer
        Dim returnCode As Integer = 1

        Try
            ' Handles are 1-based, so 0, negatives and anything above _fileCount are rejected; the
            ' slot used is fileIndex - 1.
            If fileIndex < 1 Or fileIndex > _fileCount Then
                If Not _writingToApplicationLog Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("File index value (", CStr(fileIndex), ") is invalid, file count (", CStr(_fileCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                End If
            Else
                ' A write handle never had a reader, and CloseFile sets the reader back to
                ' Nothing, so both cases end here with 1.
                If _fileStreams(fileIndex - 1).streamTextReader Is Nothing Then
                    If Not _writingToApplicationLog Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "TextReader is nothing", 0, _errorInfo, -1)
                    End If
                Else
                    inputBuffer = _fileStreams(fileIndex - 1).streamTextReader.ReadLine()
                    If inputBuffer Is Nothing Then
                        inputBuffer = ""
                    End If
                    returnCode = 0
                End If
            End If
        Catch ex As IO.IOException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As OutOfMemoryException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As ObjectDisposedException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As ArgumentOutOfRangeException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        End Try

        Return returnCode
    End Function

    ''' <summary>
    ''' Reads characters from where the previous read on this handle stopped. A charsToRead of 0
    ''' reads the rest of the file; a positive count reads up to that many characters. Example:
    ''' charsToRead 10 with 4 characters left yields a 4-character string and returns 0; at end of
    ''' file it yields "" and also returns 0.
    ''' </summary>
    Public Function ReadFromFile(fileIndex As Integer, ByRef inputBuffer As String, charsToRead As Integer, filePosition As Integer) As Integer
        Dim returnCode As Integer = 1
        Dim intCharNum As Integer = 0
        Dim charBuffer() As Char

        Try
            ' Same 1-based handle check as ReadLineFromFile.
            If fileIndex < 1 Or fileIndex > _fileCount Then
                If Not _writingToApplicationLog Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("File index value (", CStr(fileIndex), ") is invalid, file count (", CStr(_fileCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                End If
            Else
                If _fileStreams(fileIndex - 1).streamTextReader Is Nothing Then
                    If Not _writingToApplicationLog Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "TextReader is nothing", 0, _errorInfo, -1)
                    End If
                Else
                    inputBuffer = ""
                    ' After this branch the reader sits at end of file, so IsEndOfFile then
                    ' reports True.
                    If charsToRead = 0 Then
                        inputBuffer = _fileStreams(fileIndex - 1).streamTextReader.ReadToEnd()
                    Else
                        ' An upper bound of charsToRead - 1 gives exactly charsToRead slots for
                        ' Read to fill.
                        ReDim charBuffer(charsToRead - 1)
                        ' Only the characters that Read returns are kept, so near end of file the
                        ' string can be shorter than charsToRead.
                        intCharNum = _fileStreams(fileIndex - 1).streamTextReader.Read(charBuffer, 0, charsToRead)
                        If charBuffer IsNot Nothing Then
                            inputBuffer = New String(charBuffer, 0, intCharNum)
                        End If
                    End If
                    If inputBuffer Is Nothing Then
                        inputBuffer = ""
                    End If
                    returnCode = 0
                End If
            End If
        Catch ex As IOException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As OutOfMemoryException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As ObjectDisposedException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As ArgumentOutOfRangeException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As Exception
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        End Try

        Return returnCode
    End Function

    ''' <summary>
    ''' Returns the whole file as a byte array, independent of the handle table. On any exception it
    ''' logs and returns an empty array, so an empty file and a failure both give length 0.
    ''' </summary>
    Public Function ReadFileToByteArray(pathAndFilename As String) As Byte()
        Dim returnArray() As Byte = {}

        Try
            returnArray = File.ReadAllBytes(pathAndFilename)
        Catch ex As IOException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As OutOfMemoryException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As ObjectDisposedException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As ArgumentOutOfRangeException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As Exception
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        End Try

        Return returnArray
    End Function

    ''' <summary>
    ''' Writes outputBuffer followed by the writer's newline to a handle opened for writing or
    ''' appending and returns 0. The text may stay in the writer's buffer until CloseFile. A Nothing
    ''' buffer, a bad handle, a read handle or a closed handle gives 1.
    ''' </summary>
    Public Function WriteLineToFile(fileIndex As Integer, outputBuffer As String) As Integer
        Dim returnCode As Integer = 1

        ' The buffer is tested before the handle, so a Nothing buffer is reported even for a valid
        ' handle. An empty string is accepted and writes only the newline.
        If outputBuffer Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                If fileIndex < 1 Or fileIndex > _fileCount Then
                    If Not _writingToApplicationLog Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("File index value (", CStr(fileIndex), ") is invalid, file count (", CStr(_fileCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                    End If
                Else
                    ' Read handles have no writer, and closed handles had theirs set to Nothing by
                    ' CloseFile.
                    If _fileStreams(fileIndex - 1).streamTextWriter Is Nothing Then
                        If Not _writingToApplicationLog Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "TextWriter is nothing", 0, _errorInfo, -1)
                        End If
                    Else
                        _fileStreams(fileIndex - 1).streamTextWriter.WriteLine(outputBuffer)
                        returnCode = 0
                    End If
                End If
            Catch ex As ObjectDisposedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Writes outputBuffer with no newline appended, so successive calls build one line piece by
    ''' piece; the checks and return codes match WriteLineToFile.
    ''' </summary>
    Public Function WriteToFile(fileIndex As Integer, outputBuffer As String) As Integer
        Dim returnCode As Integer = 1

        If outputBuffer Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                If fileIndex < 1 Or fileIndex > _fileCount Then
                    If Not _writingToApplicationLog Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("File index value (", CStr(fileIndex), ") is invalid, file count (", CStr(_fileCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                    End If
                Else
                    If _fileStreams(fileIndex - 1).streamTextWriter Is Nothing Then
                        If Not _writingToApplicationLog Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "TextWriter is nothing", 0, _errorInfo, -1)
                        End If
                    Else
                        _fileStreams(fileIndex - 1).streamTextWriter.Write(outputBuffer)
                        returnCode = 0
                    End If
                End If
            Catch ex As ObjectDisposedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Returns False only when the handle is an open reader and Peek finds another character. An
    ''' invalid handle, a write handle, a closed reader or a caught exception all give True, so a
    ''' loop such as While Not IsEndOfFile(h) ends on errors as well as at the end of the data.
    ''' </summary>
    Public Function IsEndOfFile(fileIndex As Integer) As Boolean
        Dim returnValue As Boolean = True

        Try
            If fileIndex < 1 Or fileIndex > _fileCount Then
                If Not _writingToApplicationLog Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("File index value (", CStr(fileIndex), ") is invalid, file count (", CStr(_fileCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                End If
            Else
                ' Write handles skip the test and keep the True default.
                If _fileStreams(fileIndex - 1).isStreamTextReader Then
                    If _fileStreams(fileIndex - 1).streamTextReader Is Nothing Then
                        If Not _writingToApplicationLog Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "TextReader is nothing", 0, _errorInfo, -1)
                        End If
                    Else
                        ' Peek returns -1 at the end of the data without consuming a character, so
                        ' the next ReadLineFromFile still receives it.
                        If _fileStreams(fileIndex - 1).streamTextReader.Peek() > -1 Then
                            returnValue = False
                        End If
                    End If
                End If
            End If
        Catch ex As ObjectDisposedException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        Catch ex As IOException
            If Not _writingToApplicationLog Then
                ApplicationLog.LogException(ex, 0, _errorInfo, -1)
            End If
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Closes the reader or the writer of a handle, chosen by isStreamTextReader, and clears it.
    ''' The slot and its number remain, so later calls on the handle fail their Nothing checks. A
    ''' second close finds Nothing and does nothing. Any index outside 1 to _fileCount, including 0,
    ''' is logged with the "greater than file count" message.
    ''' </summary>
    Public Sub CloseFile(fileIndex As Integer)
        If fileIndex > 0 And fileIndex <= _fileCount Then
            If _fileStreams(fileIndex - 1).isStreamTextReader Then
                If _fileStreams(fileIndex - 1).streamTextReader Is Nothing Then
                Else
                    _fileStreams(fileIndex - 1).streamTextReader.Close()
                    _fileStreams(fileIndex - 1).streamTextReader = Nothing
                End If
            Else
                If _fileStreams(fileIndex - 1).streamTextWriter Is Nothing Then
                Else
                    ' Closing the writer flushes text that WriteLineToFile and WriteToFile left in
                    ' its buffer.
                    _fileStreams(fileIndex - 1).streamTextWriter.Close()
                    _fileStreams(fileIndex - 1).streamTextWriter = Nothing
                End If
            End If
        Else
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("File index value (", CStr(fileIndex), ") is greater than file count (", CStr(_fileCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the lines from the reader's current position to the end by reading them all, which
    ''' leaves the reader at end of file so later reads on the handle return empty strings. Example:
    ''' a fresh handle on a file holding "a", a newline and "b", with or without a final newline,
    ''' gives 2; an empty file gives 0. After a caught exception it returns the count reached so
    ''' far; a bad or non-reader handle gives 0.
    ''' </summary>
    Public Function CountLinesInFile(fileIndex As Integer) As Integer
        Dim returnValue As Integer = 0

        ' The handle is checked before the Try, and exceptions are caught only around the reading
        ' loop.
        If fileIndex < 1 Or fileIndex > _fileCount Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("File index value (", CStr(fileIndex), ") is invalid, file count (", CStr(_fileCount), ")", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            End If
        Else
            If _fileStreams(fileIndex - 1).streamTextReader Is Nothing Then
                If Not _writingToApplicationLog Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "TextReader object is nothing", 0, _errorInfo, -1)
                End If
            Else
                Try
                    Dim endOfFile As Boolean = False

                    While Not endOfFile
                        ' ReadLine returns Nothing only at end of file; an empty line comes back
                        ' as an empty string and is counted.
                        If _fileStreams(fileIndex - 1).streamTextReader.ReadLine() Is Nothing Then
                            endOfFile = True
                        Else
                            returnValue += 1
                        End If
                    End While
                Catch ex As IOException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As OutOfMemoryException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As ObjectDisposedException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As ArgumentOutOfRangeException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                End Try
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Opens the file on a new read handle, counts its lines and closes it, so each call uses up
    ''' one slot of the handle table. A missing file gives 0, the same result as an empty file.
    ''' </summary>
    Public Function CountLinesInFile(file As String) As Integer
        Dim returnValue As Integer = 0

        If file Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            Dim fileIndex As Integer = OpenFile(file, OpenFileMode.ForReading)

            If fileIndex > 0 Then
                returnValue = CountLinesInFile(fileIndex)
            End If
            ' This also runs when OpenFile failed and fileIndex is 0, in which case CloseFile only
            ' logs the out-of-range index.
            CloseFile(fileIndex)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Copies sourceFile to targetFile, overwriting an existing target because the third argument
    ''' is True, and returns 0. The target folder must already exist; otherwise
    ''' DirectoryNotFoundException is logged and 1 is returned.
    ''' </summary>
    Public Function CopyFile(sourceFile As String, targetFile As String) As Integer
        Dim returnCode As Integer = 1

        If sourceFile Is Nothing Or targetFile Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf sourceFile.Length = 0 Or targetFile.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                File.Copy(sourceFile, targetFile, True)
                returnCode = 0
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As FileNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Repeats CopyFile up to attempts times in a row with no pause, stopping at the first success;
    ''' each failure is logged by the inner call. With attempts 1 it matches the two-argument
    ''' overload apart from the attempt check.
    ''' </summary>
    Public Function CopyFile(sourceFile As String, targetFile As String, attempts As Integer) As Integer
        Dim returnCode As Integer = 1

        If sourceFile Is Nothing Or targetFile Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf sourceFile.Length = 0 Or targetFile.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf attempts < 1 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Attempt value is invalid (", CStr(attempts), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            End If
        Else
            Dim attempt As Integer = 0
            Dim successfulCopy As Boolean = False

            While attempt < attempts And Not successfulCopy
                If CopyFile(sourceFile, targetFile) = 0 Then
                    successfulCopy = True
                End If
                attempt += 1
            End While

            If successfulCopy Then
                returnCode = 0
            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Moves or renames a file with the two-argument File.Move, which does not overwrite, so an
    ''' existing targetFile is logged as an IOException and gives 1.
    ''' </summary>
    Public Function MoveFile(sourceFile As String, targetFile As String) As Integer
        Dim returnCode As Integer = 1

        If sourceFile Is Nothing Or targetFile Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf sourceFile.Length = 0 Or targetFile.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                File.Move(sourceFile, targetFile)
                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Moves a whole folder tree; destinationDirectory must not exist yet, otherwise Directory.Move
    ''' throws IOException and 1 is returned.
    ''' </summary>
    Public Function MoveDirectory(sourceDirectory As String, destinationDirectory As String) As Integer
        Dim returnCode As Integer = 1

        If sourceDirectory Is Nothing Or destinationDirectory Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf sourceDirectory.Length = 0 Or destinationDirectory.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                Directory.Move(sourceDirectory, destinationDirectory)
                returnCode = 0
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Returns 0 whenever the folder exists afterwards, whether it was created here or was already
    ''' there. CreateDirectory also creates any missing parent folders along the path.
    ''' </summary>
    Public Function CreateFolder(newFolder As String) As Integer
        Dim returnCode As Integer = 1

        If newFolder Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf newFolder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                ' The existence check goes through DoesFolderExist, which applies ParsePath, while
                ' creation uses the path as given.
                If Not DoesFolderExist(newFolder) Then
                    Directory.CreateDirectory(newFolder)
                    returnCode = 0
                Else
                    returnCode = 0
                End If
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' File.Exists returns False instead of throwing for an invalid path or a path it cannot
    ''' access, so False does not prove the file is absent. A folder path also gives False.
    ''' </summary>
    Public Function DoesFileExist(pathAndFilename As String) As Boolean
        Dim returnValue As Boolean = False

        If pathAndFilename Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf pathAndFilename.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            returnValue = File.Exists(pathAndFilename)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' ParsePath appends a trailing separator first, which Directory.Exists accepts, so "C:\data"
    ''' and "C:\data\" give the same answer.
    ''' </summary>
    Public Function DoesFolderExist(folder As String) As Boolean
        Dim returnValue As Boolean = False

        If folder Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf folder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            returnValue = Directory.Exists(ParsePath(folder))
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Deletes one file and returns 0. File.Delete raises nothing for a file that is already gone,
    ''' so a missing file in an existing folder also gives 0, while a missing folder raises
    ''' DirectoryNotFoundException and gives 1.
    ''' </summary>
    Public Function DeleteFile(file As String) As Integer
        Dim returnCode As Integer = 1

        If file Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf file.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                ' IO.File is written in full because the parameter named file hides the File class
                ' inside this method, since Visual Basic names ignore case.
                IO.File.Delete(file)
                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Deletes the folder and everything under it, because the recursive flag is True. A missing
    ''' folder is logged as DirectoryNotFoundException and returns 1, unlike DeleteFile on a missing
    ''' file.
    ''' </summary>
    Public Function DeleteFolder(fileFolder As String) As Integer
        Dim returnCode As Integer = 1

        If fileFolder Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf fileFolder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                Directory.Delete(fileFolder, True)
                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Replaces subFolders with the full paths of the folder's immediate subfolders and sets
    ''' subFolderCount to their number. Unlike InternalGetFilesInFolder, it does not append. On
    ''' failure the count is 0 but subFolders keeps whatever it held before, and the callers in this
    ''' class read entries only after a 0 result.
    ''' </summary>
    Public Function GetListOfSubFolders(parentFolder As String, ByRef subFolders() As String, ByRef subFolderCount As Integer) As Integer
        Dim returnCode As Integer = 1

        If parentFolder Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf parentFolder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            ' The count is reset before the call so that any failure leaves it at 0.
            subFolderCount = 0
            Try
                subFolders = Directory.GetDirectories(parentFolder)
                subFolderCount = subFolders.Length
                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Calls DeleteFile up to attempts times in a row with no pause, stopping at the first success;
    ''' a value of attempts below 1 is rejected with 1.
    ''' </summary>
    Public Function DeleteFile(file As String, attempts As Integer) As Integer
        Dim returnCode As Integer = 1

        If file Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf file.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf attempts < 1 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Attempt value is invalid (", CStr(attempts), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            End If
        Else
            Dim attempt As Integer = 0
            Dim successfulDelete As Boolean = False

            While attempt < attempts And Not successfulDelete
                If DeleteFile(file) = 0 Then
                    successfulDelete = True
                End If
                attempt += 1
            End While

            If successfulDelete Then
                returnCode = 0
            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Deletes the matching files in filePath only; subfolders and their contents are untouched.
    ''' </summary>
    Public Function DeleteFiles(filePath As String, pattern As String) As Integer
        Return InternalDeleteFiles(filePath, pattern, False)
    End Function

    ''' <summary>
    ''' With includeSubfolders True, matching files are deleted throughout the tree, but no folder
    ''' is removed.
    ''' </summary>
    Public Function DeleteFiles(filePath As String, pattern As String, includeSubfolders As Boolean) As Integer
        Return InternalDeleteFiles(filePath, pattern, includeSubfolders)
    End Function

    ''' <summary>
    ''' Returns the file's length in bytes, or 0 when the file is missing or anything else fails.
    ''' The exception is swallowed without logging, so 0 also stands for an empty file.
    ''' </summary>
    Public Function GetFileSize(file As String) As Long
        Dim fileLength As Long = 0

        Try
            Dim fileObject As System.IO.FileInfo = New FileInfo(file)
            fileLength = fileObject.Length
        Catch ex As Exception

        End Try

        Return fileLength
    End Function

    ''' <summary>
    ''' Fills the three dates from FileInfo, in local time, and returns 0. For a missing file
    ''' FileInfo yields a default time rather than throwing, so a 0 result alone does not show that
    ''' the file exists.
    ''' </summary>
    Public Function GetFileTimes(file As String, ByRef creationDate As DateTime, ByRef accessedDate As DateTime, ByRef modifiedDate As DateTime) As Integer
        Dim returnCode As Integer = 1

        If file Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                Dim fileObject As New System.IO.FileInfo(file)
                creationDate = fileObject.CreationTime
                accessedDate = fileObject.LastAccessTime
                modifiedDate = fileObject.LastWriteTime
                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' The ErrorInfo object that this instance hands to its guarded log calls.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            Return _errorInfo
        End Get
    End Property

    ''' <summary>
    ''' Setting this to True switches off the guarded logging of every instance method, including
    ''' the recursive helpers.
    ''' </summary>
    Public Property WritingToApplicationLog() As Boolean
        Get
            Return _writingToApplicationLog
        End Get
        Set(value As Boolean)
            _writingToApplicationLog = value
        End Set
    End Property

    ''' <summary>
    ''' Normalizes a folder path so that it ends in a separator, ready for a file name to be
    ''' appended. For WindowsDesktop, "C:\data" becomes "C:\data\" on Windows, and "logs\app"
    ''' becomes "logs/app/" elsewhere. For Android or iOS, "a/b" becomes "a/b/" and any backslashes
    ''' stay. Nothing is logged and gives ""; an empty input gives "" without logging.
    ''' </summary>
    Public Shared Function ParsePath(inputPath As String, Optional os As OS = FileSystem.OS.WindowsDesktop) As String
        Dim returnPath As New System.Text.StringBuilder("")
        ' This is only a default; each branch of the Select below sets the separator actually
        ' used.
        Dim pathSeparator As String = "\"

        If inputPath Is Nothing Then
            ' As a Shared method it cannot see WritingToApplicationLog, so it logs with a fresh
            ' ErrorInfo every time.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            If inputPath.Length = 0 Then

            Else
                Select Case os
                    Case FileSystem.OS.WindowsDesktop
                        ' DirectorySeparatorChar is "\" on Windows, so the Replace changes nothing
                        ' there; on other systems it turns each backslash into "/".
                        pathSeparator = IO.Path.DirectorySeparatorChar : inputPath = inputPath.Replace("\", pathSeparator)
                    Case Else
                        pathSeparator = "/"
                End Select

                ' Only the last character is compared with the chosen separator, so a path that
                ' already ends in it is kept as it is and not given a second one.
                If Not inputPath.Substring(inputPath.Length - 1, 1) = pathSeparator Then
                    returnPath.Append(inputPath)
                    returnPath.Append(pathSeparator)
                Else
                    returnPath.Append(inputPath)
                End If
            End If
        End If

        Return returnPath.ToString()
    End Function

    ''' <summary>
    ''' Returns everything before the last separator, with no trailing separator: "C:\logs\app.log"
    ''' gives "C:\logs", and "C:\app.log" gives "C:". A name with no separator, Nothing or an empty
    ''' string gives "".
    ''' </summary>
    Public Shared Function ExtractPathFromFile(pathAndFilename As String, Optional os As OS = FileSystem.OS.WindowsDesktop) As String
        Dim returnValue As String = ""
        Dim lastSlash As Integer = -1
        Dim pathSeparator As String = "\"

        If pathAndFilename Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, New ErrorInfo, -1)
        ElseIf pathAndFilename.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, New ErrorInfo, -1)
        Else
            Select Case os
                Case FileSystem.OS.WindowsDesktop
                    ' Backslashes become the local separator first, so input such as
                    ' "logs\day\app.log" splits correctly on a machine whose separator is "/".
                    pathSeparator = IO.Path.DirectorySeparatorChar : pathAndFilename = pathAndFilename.Replace("\", pathSeparator)
                Case Else
                    pathSeparator = "/"
            End Select

            ' LastIndexOf finds the final separator, so only the last path element is dropped.
            lastSlash = pathAndFilename.LastIndexOf(pathSeparator)

            If lastSlash > -1 Then
                returnValue = pathAndFilename.Substring(0, lastSlash)
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns the part after the last separator, so "C:\logs\app.log" gives "app.log". A bare name
    ''' with no separator, or a path that ends in a separator, gives "", so the input must contain
    ''' at least one separator. GetFilesOlderThanDays and GetFilesInFolderWithoutLeadingPath pass it
    ''' full paths from Directory.GetFiles.
    ''' </summary>
    Public Shared Function ExtractFilename(pathAndFilename As String, Optional os As OS = FileSystem.OS.WindowsDesktop) As String
        Dim returnValue As String = ""
        Dim lastSlash As Integer = -1
        Dim pathSeparator As String = "\"

        ' With = the comparison against Nothing is a string comparison in Visual Basic, so an
        ' empty string also matches here and is logged as a null value; the zero-length branch
        ' below is not reached.
        If pathAndFilename = Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, New ErrorInfo, -1)
        ElseIf pathAndFilename.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, New ErrorInfo, -1)
        Else
            Select Case os
                Case FileSystem.OS.WindowsDesktop
                    pathSeparator = IO.Path.DirectorySeparatorChar : pathAndFilename = pathAndFilename.Replace("\", pathSeparator)
                Case Else
                    pathSeparator = "/"
            End Select

            lastSlash = pathAndFilename.LastIndexOf(pathSeparator)

            ' The second test excludes a path that ends in a separator, for which there is no name
            ' to return.
            If lastSlash > -1 And pathAndFilename.Length - 1 > lastSlash Then
                returnValue = pathAndFilename.Substring(lastSlash + 1)
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Cuts at the last dot, so "report.final.txt" gives "report.final". A name with no dot gives
    ''' "" rather than the name itself, and ".profile" also gives "". A dot in a folder name counts
    ''' as well, so pass a file name rather than a full path.
    ''' </summary>
    Public Shared Function GetFilenameWithNoExtension(filename As String) As String
        Dim returnValue As String = ""

        If filename Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, New ErrorInfo, -1)
        ElseIf filename.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, New ErrorInfo, -1)
        Else
            Dim dot As Integer = filename.LastIndexOf(".")

            If dot > -1 Then
                returnValue = filename.Substring(0, dot)
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns the text after the last dot, without the dot: "archive.tar.gz" gives "gz". No dot,
    ''' or a trailing dot as in "name.", gives "".
    ''' </summary>
    Public Shared Function GetFilenameExtension(filename As String) As String
        Dim returnValue As String = ""

        If filename Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, New ErrorInfo, -1)
        ElseIf filename.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, New ErrorInfo, -1)
        Else
            Dim dot As Integer = filename.LastIndexOf(".")

            If dot > -1 AndAlso dot < filename.Length - 1 Then
                returnValue = filename.Substring(dot + 1)
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Lists the top-level files in fileFolder that match filePattern and were last written at
    ''' least olderThanDays days ago, then deletes them one by one. No matching files gives 0; a
    ''' listing failure or a failed delete gives 1.
    ''' </summary>
    Public Function DeleteFilesOlderThanDays(fileFolder As String, filePattern As String, olderThanDays As Integer) As Integer
        Dim returnCode As Integer = 1

        If fileFolder Is Nothing Or filePattern Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            Dim files() As String = {}
            Dim fileCount As Integer = 0

            ' GetFilesOlderThanDays has already logged its own failure; this adds a message naming
            ' the folder, age and pattern.
            If GetFilesOlderThanDays(fileFolder, files, fileCount, filePattern, olderThanDays) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed getting array of files from folder [", fileFolder, "] older than [", CStr(olderThanDays), "] pattern=", filePattern, "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            ElseIf fileCount > 0 Then
                Dim fileIndex As Integer = 0
                Dim abortThisFunction As Boolean = False

                ' The listing holds bare names, so the folder gets a trailing separator and each
                ' name is appended to rebuild the full path: "C:\logs" and "a.log" give
                ' "C:\logs\a.log".
                fileFolder = ParsePath(fileFolder)
                ' Deletion stops at the first failure. With fileCount 5 and the third delete
                ' failing, two files are gone, three remain and the result is 1.
                While Not abortThisFunction And fileIndex < fileCount
                    ' A file that disappeared after the listing still counts as deleted, because
                    ' DeleteFile returns 0 for a missing file.
                    If DeleteFile(TextUtils.Concatenate(fileFolder, files(fileIndex), "", "", "", "", "", "", "", "", "", "", "", "", "")) <> 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed deleting file [", fileFolder, files(fileIndex), "]", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                        abortThisFunction = True
                    End If
                    fileIndex += 1
                End While

                If Not abortThisFunction Then
                    returnCode = 0
                End If
            Else
                returnCode = 0
            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Resets fileCount, then collects the bare names of top-level files whose last write time is
    ''' at or before the current time minus olderThanDays days. Example: olderThanDays 7 takes a
    ''' file last written exactly seven days ago or earlier and skips one written six days ago. A
    ''' value of 0 takes every file not stamped in the future, and a negative value moves the cutoff
    ''' past the current time.
    ''' </summary>
    Public Function GetFilesOlderThanDays(fileFolder As String, ByRef files() As String, ByRef fileCount As Integer, filePattern As String, olderThanDays As Integer) As Integer
        Dim returnCode As Integer = 1

        If fileFolder Is Nothing Or filePattern Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf fileFolder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Dim localFiles() As String = {}
            Dim index As Integer = 0
            ' Computed once, before the scan, so every file is compared with the same cutoff; both
            ' the cutoff and GetLastWriteTime are in local time.
            Dim lastOKDate As Date = DateTime.Now.AddDays(olderThanDays * -1)

            If filePattern.Length = 0 Then
                filePattern = "*.*"
            End If
            fileCount = 0
            Try
                localFiles = Directory.GetFiles(fileFolder, filePattern, SearchOption.TopDirectoryOnly)
                For index = 0 To localFiles.Length - 1
                    ' A result of 0 from Compare means equal times, so a file stamped exactly at
                    ' the cutoff is included.
                    If Date.Compare(File.GetLastWriteTime(localFiles(index)), lastOKDate) <= 0 Then
                        ' ReDim Preserve sizes the array to exactly fileCount + 1, so after the
                        ' loop files holds just the matches when at least one was found; with
                        ' none, files keeps what the caller passed and fileCount is 0. Example:
                        ' the third match redimensions the array to upper bound 2.
                        ReDim Preserve files(fileCount)
                        ' Only the name is kept; DeleteFilesOlderThanDays rebuilds the full path
                        ' from the folder.
                        files(fileCount) = ExtractFilename(localFiles(index))
                        fileCount += 1
                    Else
                        'Do nothing
                    End If
                Next
                returnCode = 0
            Catch ex As ArgumentNullException
                If Not (_writingToApplicationLog) Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' True only when the folder has no files and no subfolders at its top level. A Nothing,
    ''' missing or unreadable folder gives False, the same as a folder that has contents.
    ''' </summary>
    Public Function IsFolderEmpty(fileFolder As String) As Boolean
        Dim returnValue As Boolean = False

        If fileFolder Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Dim files() As String = {}
            Dim fileCount As Integer = 0

            ' A local empty array and a zero counter make fileCount exactly the number of files
            ' found, without mixing in any caller data.
            If GetFilesInFolder(fileFolder, "*.*", files, fileCount) = 0 Then
                If fileCount = 0 Then
                    ' The same array and counter are reused for the subfolder list, which
                    ' GetListOfSubFolders replaces instead of appending to.
                    If GetListOfSubFolders(fileFolder, files, fileCount) = 0 Then
                        If fileCount = 0 Then
                            returnValue = True
                        End If
                    End If
                End If
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Top-level search only; results are appended to files and added to fileCount as in
    ''' InternalGetFilesInFolder.
    ''' </summary>
    Public Function GetFilesInFolder(fileFolder As String, filePattern As String, ByRef files() As String, ByRef fileCount As Integer) As Integer
        Return InternalGetFilesInFolder(fileFolder, filePattern, files, fileCount, False)
    End Function

    Public Function GetFilesInFolder(fileFolder As String, filePattern As String, ByRef files() As String, ByRef fileCount As Integer, includeSubfolders As Boolean) As Integer
        Return InternalGetFilesInFolder(fileFolder, filePattern, files, fileCount, includeSubfolders)
    End Function

    ''' <summary>
    ''' Lists the matching top-level files and then strips each entry down to its file name.
    ''' fileCount starts at 0, but the new paths are appended after files' current contents while
    ''' the loop converts entries 0 to fileCount - 1, so files has to be passed empty.
    ''' </summary>
    Public Function GetFilesInFolderWithoutLeadingPath(fileFolder As String, filePattern As String, ByRef files() As String, ByRef fileCount As Integer) As Integer
        Dim returnCode As Integer = 1

        fileCount = 0
        If fileFolder Is Nothing Or filePattern Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf fileFolder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            ' Subfolders are off, so only this folder's files are returned, and they all share the
            ' same leading path.
            If InternalGetFilesInFolder(fileFolder, filePattern, files, fileCount, False) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed getting list of files in folder. FileFolder=", fileFolder, ", pattern=", filePattern, "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Else
                Dim fileIndex As Integer = 0

                For fileIndex = 0 To fileCount - 1
                    ' ExtractFilename uses this machine's separator, which matches the paths
                    ' Directory.GetFiles returned.
                    files(fileIndex) = ExtractFilename(files(fileIndex))
                Next fileIndex

                returnCode = 0
            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Same as the overload above, with several patterns joined by filePatternSeparator and
    ''' searched through the multi-pattern InternalGetFilesInFolder.
    ''' </summary>
    Public Function GetFilesInFolderWithoutLeadingPath(fileFolder As String, filePattern As String, ByRef files() As String, ByRef fileCount As Integer, filePatternSeparator As String) As Integer
        Dim returnCode As Integer = 1

        fileCount = 0
        If fileFolder Is Nothing Or filePattern Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf fileFolder.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            If InternalGetFilesInFolder(fileFolder, filePattern, files, fileCount, False, filePatternSeparator) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed getting list of files in folder. FileFolder=", fileFolder, ", pattern=", filePattern, "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Else
                Dim fileIndex As Integer = 0

                For fileIndex = 0 To fileCount - 1
                    files(fileIndex) = ExtractFilename(files(fileIndex))
                Next fileIndex

                returnCode = 0
            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Creates the file, or empties an existing one, by opening a write handle and closing it at
    ''' once, so any previous content is lost. Each call uses up one more slot of the handle table.
    ''' </summary>
    Public Function CreateEmptyFile(file As String) As Integer
        Dim returnCode As Integer = 1

        If file Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            Dim fileIndex As Integer = 0

            fileIndex = OpenFile(file, FileSystem.OpenFileMode.ForWriting)
            ' OpenFile returns 0 on failure; a positive value is a handle that has to be closed to
            ' release the file.
            If fileIndex <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed opening file [", file, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Else
                CloseFile(fileIndex)
                returnCode = 0
            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' This function will rename a directory - even if it is not empty.
    ''' </summary>
    Public Function RenameDirectory(oldname As String, newname As String) As Integer
        ' newname is a bare folder name, not a path. RenamedFolderPath places it beside oldname to
        ' detect a name that is already taken, and My.Computer.FileSystem.RenameDirectory rejects
        ' names that contain a path. The method returns 0 on success and 1 when oldname is
        ' missing, the new name is taken or the rename throws.
        Dim returnCode As Integer = 1

        If oldname Is Nothing OrElse newname Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf oldname.Length = 0 OrElse newname.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            If Not DoesFolderExist(oldname) Then
                If Not _writingToApplicationLog Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Direcotry to be renamed does not exist", 0, _errorInfo, -1)
                End If
            ElseIf DoesFolderExist(RenamedFolderPath(oldname, newname)) Then
                If Not _writingToApplicationLog Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "New Directory name already exists", 0, _errorInfo, -1)
                End If
            Else
                Try
                    ' The folder keeps its parent and only its name changes.
                    My.Computer.FileSystem.RenameDirectory(oldname, newname)
                    returnCode = 0
                Catch ex As ArgumentNullException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As ArgumentException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As UnauthorizedAccessException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As PathTooLongException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As DirectoryNotFoundException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As NotSupportedException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                Catch ex As IOException
                    If Not _writingToApplicationLog Then
                        ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                    End If
                End Try
            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Builds the path the renamed folder would have by combining the parent of oldname with
    ''' newname: "C:\data\old" and "new" give "C:\data\new". For a root such as "C:\" Parent is
    ''' Nothing, and an ArgumentException is swallowed; in both cases newname is returned unchanged,
    ''' and DoesFolderExist then resolves it against the current directory.
    ''' </summary>
    Private Function RenamedFolderPath(oldname As String, newname As String) As String
        Try
            Dim parentFolder As DirectoryInfo = New DirectoryInfo(oldname).Parent
            If parentFolder IsNot Nothing Then
                Return Path.Combine(parentFolder.FullName, newname)
            End If
        Catch ex As ArgumentException
        End Try
        Return newname
    End Function

    ''' <summary>
    ''' Opens a FileStream.  The FileStream is opened with Read-ability and Write-ability.
    ''' </summary>
    ''' <param name="filePathAndName">Full path and file name of data file to open</param>
    ''' <param name="append">Optional Boolean</param>
    ''' <returns>Integer : 0 = Success, Non-zero = failure</returns>
    Public Function OpenFileStream(filePathAndName As String, Optional append As Boolean = False) As Integer
        Dim returnCode As Integer = 1

        If filePathAndName Is Nothing Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            End If
        ElseIf filePathAndName.Length = 0 Then
            If Not _writingToApplicationLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            End If
        Else
            Try
                ' Only one FileStream is kept per instance, so opening a new one closes the
                ' previous stream first.
                If _fileStream IsNot Nothing Then
                    _fileStream.Close()
                End If
                If append Then
                    ' Append creates a missing file and positions writes at its end.
                    _fileStream = New System.IO.FileStream(filePathAndName, FileMode.Append)
                Else
                    ' Create empties an existing file, so nothing of its old content is left.
                    _fileStream = New System.IO.FileStream(filePathAndName, FileMode.Create)
                End If

                ' Unlike OpenFile, success is reported as 0 and not as a handle; the write methods
                ' use _fileStream directly.
                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentOutOfRangeException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IO.FileNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As UnauthorizedAccessException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IO.DirectoryNotFoundException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As PathTooLongException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Writes data to the FileStream that was opened previously.
    ''' </summary>
    ''' <returns>Integer : 0 = Success, Non-zero means failure</returns>
    Public Function WriteToFileStream(writeData As String) As Integer
        ' Requires a successful OpenFileStream first. With no stream open, _fileStream is Nothing,
        ' and the resulting NullReferenceException is not among the caught types, so it reaches
        ' the caller.
        Dim returnCode = 1

        If writeData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            ' The conversion to bytes happens before the Try, so an exception from
            ' TextUtils.GetByteArray is not caught here.
            Dim data As Byte() = TextUtils.GetByteArray(writeData)

            Try
                ' Bytes go to the stream's current position, which is 0 after a Create open and
                ' the old end of the file after an Append open.
                _fileStream.Write(data, 0, data.Length)

                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentOutOfRangeException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ObjectDisposedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function


    ''' <summary>
    ''' Writes data to the FileStream that was opened previously.
    ''' </summary>
    ''' <returns>Integer : 0 = Success, Non-zero means failure</returns>
    Public Function WriteToFileStream(writeData() As Byte) As Integer
        ' Writes the bytes exactly as given, with no conversion and no terminator; it needs an
        ' open stream, just like the string overload.
        Dim returnCode = 1

        ' Only Nothing is rejected; an empty array is accepted and writes no bytes.
        If writeData Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            Try
                _fileStream.Write(writeData, 0, writeData.Length)

                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentOutOfRangeException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ObjectDisposedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Writes byte data along with newline character to the FileStream that was opened previously.
    ''' </summary>
    ''' <returns>Integer : 0 = Success, Non-zero means failure</returns>
    Public Function WriteByteDataWithnewLineCharToFileStream(byteData() As Byte) As Integer
        ' Writes byteData and then this machine's line terminator as ASCII bytes: two bytes (CR
        ' LF) on Windows, one (LF) elsewhere. The two writes are separate, so if the second fails
        ' the data is already in the stream without its terminator and 1 is returned.
        Dim returnCode = 1

        If byteData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            Dim newLineAsCrLfArray As Byte()

            Try
                ' The bytes are built from Environment.NewLine on every call, so the terminator
                ' follows the machine the code runs on.
                newLineAsCrLfArray = System.Text.Encoding.ASCII.GetBytes(Environment.NewLine)

                _fileStream.Write(byteData, 0, byteData.Length)

                _fileStream.Write(newLineAsCrLfArray, 0, newLineAsCrLfArray.Length)

                returnCode = 0
            Catch ex As ArgumentNullException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentOutOfRangeException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ArgumentException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As NotSupportedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As IOException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            Catch ex As ObjectDisposedException
                If Not _writingToApplicationLog Then
                    ApplicationLog.LogException(ex, 0, _errorInfo, -1)
                End If
            End Try
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Joins the parts with Path.Combine, which inserts separators as needed and starts over at any
    ''' rooted part: ("C:\a", "b") gives "C:\a\b", while ("C:\a", "C:\b") gives "C:\b". Any
    ''' exception, such as one from a Nothing element, is logged and gives an empty string.
    ''' </summary>
    Public Shared Function Combine(ParamArray paths() As String) As String
        Dim returnValue As String

        Try
            returnValue = System.IO.Path.Combine(paths)
        Catch ex As ArgumentNullException
            ' As a Shared method it cannot consult WritingToApplicationLog, so every failure is
            ' logged.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, ex.ToString(), 0, Nothing, -1)
            returnValue = String.Empty
        Catch ex As ArgumentException
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, ex.ToString(), 0, Nothing, -1)
            returnValue = String.Empty
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, ex.ToString(), 0, Nothing, -1)
            returnValue = String.Empty
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Closes the FileStream that was previously opened. 
    ''' </summary>
    Public Sub CloseFileStream()
        ' Does nothing when no stream is open, so it can be called more than once.
        If _fileStream IsNot Nothing Then
            Try
                ' Closing flushes bytes still buffered by the FileStream to the file.
                _fileStream.Close()
                _fileStream = Nothing
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' One slot of the handle table: isStreamTextReader tells which member is in use, and OpenFile
    ''' sets only the matching one, so the other stays Nothing.
    ''' </summary>
    Private Structure FileHandle
        Dim isStreamTextReader As Boolean
        Dim streamTextReader As TextReader
        Dim streamTextWriter As TextWriter
    End Structure
End Class
