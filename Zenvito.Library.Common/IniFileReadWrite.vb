' Reads and writes INI-style text files through two separate models. In the line-array model,
' StoreIni loads sections, fields and blank lines into _fields, UpdateIni changes values in place,
' and the three-argument WriteIniFile writes them back in order. In the collection model,
' LoadIniFile fills a case-insensitive table of IniSection objects holding IniKey objects, and the
' two-argument WriteIniFile writes that table out. GetFieldValue and GetSectionValue scan a file
' for one value. Every file operation goes through InitialiseFile, which sets the shared _file and
' _fileHandle that ReadRecord, WriteRecord and CloseFile use, so callers must initialise, then
' read or write, then close.
Imports System.IO
Imports System.Text

Public Class IniFileReadWrite
    ''' <summary>
    ''' One line of the file as kept by StoreIni. Section records store the name with its brackets
    ''' restored in FieldName, field records store both name and value, and blank-line records leave
    ''' both Nothing.
    ''' </summary>
    Private Structure IniFields
        Dim FieldName As String
        Dim Fieldvalue As String
        Dim RecordType As IniFileRecordType
    End Structure

    ''' <summary>
    ''' Members take the implicit values 0 to 5 in order. The three aliases below reuse the values
    ''' of the members they name, so an alias and its original compare equal in Select Case and in
    ''' comparisons.
    ''' </summary>
    Public Enum IniFileRecordType
        RecordTypeSection
        RecordTypeComment
        RecordTypeBlankLine
        RecordTypeField
        RecordTypeEndOfFile
        RecordTypeError
        ' Aliases of 010
        IniProfileSectionRecord = RecordTypeSection
        IniCompleteItemRecord = RecordTypeField
        IniEofRecord = RecordTypeEndOfFile
    End Enum

    ''' <summary>
    ''' Passed to every ApplicationLog call made by this class and handed out through
    ''' ErrorInformation.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Handle from the last InitialiseFile call; a value of 0 or less means the open failed.
    ''' </summary>
    Private _fileHandle As Integer = 0
    ''' <summary>
    ''' Created anew by each InitialiseFile call. CloseFile, ReadRecord and WriteRecord log an error
    ''' and do no file work while it is still Nothing.
    ''' </summary>
    Private _file As FileSystem
    ''' <summary>
    ''' Maps a section name to its IniSection, using the case-insensitive comparer set in New, so
    ''' "main" and "MAIN" find the same section.
    ''' </summary>
    Private _sections As Hashtable
    ''' <summary>
    ''' Starts as an empty array, so UpdateIni and the three-argument WriteIniFile see zero records
    ''' before StoreIni has run.
    ''' </summary>
    Private _fields() As IniFields = {}

    ''' <summary>
    ''' Opens filePath plus fileName for reading or writing and keeps the handle for later record
    ''' calls. It returns 0 on success and 1 on failure, which is why callers test it with a plain
    ''' If, where 1 converts to True.
    ''' </summary>
    Public Function InitialiseFile(filePath As String, fileName As String, readFile As Boolean) As Integer

        ' parameter validation
        If ((filePath Is Nothing) Or (fileName Is Nothing)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", , _errorInfo)
            Return 1
        End If

        _file = New FileSystem
        ' The parsed path is joined to fileName below with no separator added, and the same parsed
        ' value appears in the failure message.
        filePath = FileSystem.ParsePath(filePath, FileSystem.OS.WindowsDesktop)

        Dim openMode As FileSystem.OpenFileMode
        If readFile Then
            openMode = FileSystem.OpenFileMode.ForReading
        Else
            openMode = FileSystem.OpenFileMode.ForWriting
        End If
        _fileHandle = _file.OpenFile((filePath + fileName), openMode)

        ' check the value of the file handle returned, if <= 0 indicates an error
        If _fileHandle <= 0 Then
            ' Builds a message naming the full path and the FileSystem error text before returning
            ' failure.
            Dim sBuffer As StringBuilder = New StringBuilder("")

            sBuffer.Append("Failed opening file [")
            sBuffer.Append(filePath)
            sBuffer.Append(fileName)
            sBuffer.Append("] - ")
            sBuffer.Append(_file.ErrorInformation.ErrorMessage)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, sBuffer.ToString(), , _errorInfo)
            Return 1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Loads the whole file into _fields for later UpdateIni and WriteIniFile calls; sections,
    ''' fields and blank lines are kept in file order, but comment lines are not, so a later rewrite
    ''' drops them. It returns 0 only when end of file is reached without an error record. A line
    ''' that ReadRecord rejects stops the load and returns 1, leaving the records read so far in
    ''' _fields.
    ''' </summary>
    Public Function StoreIni(filePath As String, fileName As String) As Integer

        Dim retVal As Integer = 1
        Dim fileErrored As Boolean = False
        Dim fileEndReached As Boolean = False
        Dim section As String = ""
        Dim fieldName As String = ""
        Dim fieldvalue As String = ""
        Dim i As Integer = 0

        If InitialiseFile(filePath, fileName, True) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed opening ini file, file=", fileName), , _errorInfo)
            Return 1
        End If

        ' ReDim to -1 gives an empty array, clearing records from any earlier load before i starts
        ' again at 0.
        ReDim _fields(-1)
        Dim recordType As IniFileRecordType

        Do Until fileEndReached Or fileErrored

            ' ReadRecord rejects a Nothing fieldName and only assigns these outputs on field
            ' lines, so both are cleared before every read.
            fieldName = ""
            fieldvalue = ""

            recordType = ReadRecord(section, fieldName, fieldvalue)

            Select Case recordType
                Case IniFileReadWrite.IniFileRecordType.RecordTypeSection
                    ' Grows the array by one while keeping earlier entries. For a header "[Main]",
                    ' ReadRecord returns section "Main", and the brackets are added back here so
                    ' WriteIniFile can write FieldName unchanged.
                    ReDim Preserve _fields(i)
                    _fields(i).FieldName = TextUtils.Concatenate("[", section, "]")
                    _fields(i).RecordType = IniFileRecordType.RecordTypeSection
                    i += 1
                Case IniFileReadWrite.IniFileRecordType.RecordTypeField
                    ReDim Preserve _fields(i)
                    _fields(i).FieldName = fieldName
                    _fields(i).Fieldvalue = fieldvalue
                    _fields(i).RecordType = IniFileRecordType.RecordTypeField
                    i += 1
                ' Comment records match this empty case and are skipped, so they never reach
                ' _fields.
                Case IniFileReadWrite.IniFileRecordType.RecordTypeComment
                Case IniFileReadWrite.IniFileRecordType.RecordTypeBlankLine
                    ReDim Preserve _fields(i)
                    _fields(i).RecordType = IniFileRecordType.RecordTypeBlankLine
                    i += 1
                ' Error covers failed line reads and lines that are neither bracketed headers nor
                ' name=value pairs, such as "abc" or "=abc".
                Case IniFileReadWrite.IniFileRecordType.RecordTypeError
                    fileErrored = True
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Error reading from Ini file", , _errorInfo)
                Case IniFileReadWrite.IniFileRecordType.RecordTypeEndOfFile
                    fileEndReached = True
                Case Else
            End Select
        Loop

        If (fileEndReached And Not fileErrored) Then
            retVal = 0
        End If

        ' Runs after the loop whether it ended by end of file or by error, since the file was
        ' opened successfully above.
        CloseFile()

        Return retVal
    End Function

    ''' <summary>
    ''' Sets newValue on every field record whose name matches fieldName case-insensitively, in any
    ''' section, so a name repeated under two sections is changed in both. It works only on the
    ''' _fields array filled by StoreIni and writes nothing to disk. It returns 0 whether or not a
    ''' match was found, and fieldName must not be Nothing because ToUpper is called on it.
    ''' </summary>
    Public Function UpdateIni(fieldName As String, newValue As String) As Integer
        Dim retVal As Integer = 1
        Dim i As Integer = 0

        fieldName = fieldName.ToUpper

        While i < _fields.Length
            ' Blank-line records have a Nothing FieldName, so this test must come first to keep
            ' ToUpper from being called on them.
            If (_fields(i).RecordType <> IniFileRecordType.RecordTypeBlankLine) Then
                ' Section records are excluded by type even though their bracketed FieldName is
                ' compared too.
                If ((_fields(i).FieldName.ToUpper = fieldName) And (_fields(i).RecordType = IniFileRecordType.RecordTypeField)) Then
                    _fields(i).Fieldvalue = newValue
                End If
            End If
            i += 1
        End While

        retVal = 0
        Return retVal
    End Function

    ''' <summary>
    ''' Writes the records stored in the Fields array to file
    ''' </summary>
    ''' <param name="filePath">The filepath of the ini file to be updated</param>
    ''' <param name="fileName">The name of the ini file to be updated</param>
    Public Function WriteIniFile(filePath As String, fileName As String, usingArray As Boolean) As Integer
        Dim retVal As Integer = 1
        Dim i As Integer = 0

        If InitialiseFile(filePath, fileName, False) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed initialising output file (", filePath, fileName, ")"), , _errorInfo)
            Return 1
        End If

        Dim writeFailures As Integer = 0
        While i < _fields.Length
            If _fields(i).RecordType = IniFileRecordType.RecordTypeSection Then
                writeFailures += WriteRecord(String.Format("{0}", _fields(i).FieldName))
            ElseIf _fields(i).RecordType = IniFileRecordType.RecordTypeField Then
                writeFailures += WriteRecord(String.Format("{0}={1}", _fields(i).FieldName, _fields(i).Fieldvalue))
            Else
                ' Only blank-line records reach this branch, since StoreIni stores no other kind
                ' besides sections and fields.
                writeFailures += WriteRecord("")
            End If
            i += 1
        End While

        CloseFile()
        If writeFailures = 0 Then retVal = 0
        Return retVal
    End Function

    ''' <summary>
    ''' Closes whatever handle the last InitialiseFile stored; it does not reset _fileHandle or
    ''' _file.
    ''' </summary>
    Public Sub CloseFile()
        If _file IsNot Nothing Then
            _file.CloseFile(_fileHandle)
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "_file object is nothing", , _errorInfo)
        End If
        Return
    End Sub

    ''' <summary>
    ''' Reads one line from the open handle and classifies it after trimming. Each output is set
    ''' only for the kind of line found: section gets the text between the brackets of a header, and
    ''' fieldName and fieldValue get the parts on either side of the first "=". Otherwise the
    ''' outputs keep the caller's values, which lets callers carry the current section across field
    ''' lines. Example: "  Port = 8080 " trims to "Port = 8080", where the first "=" is at index 5,
    ''' so fieldName is "Port " and fieldValue is " 8080", with the spaces kept.
    ''' </summary>
    Public Function ReadRecord(ByRef section As String, ByRef fieldName As String, ByRef fieldValue As String) As IniFileRecordType
        Dim record As String = ""
        Dim pos As Integer = 0
        ' Starts as Error, so a failed line read falls through to the return below as an error
        ' record.
        Dim retVal As IniFileRecordType = IniFileRecordType.RecordTypeError

        ' fieldValue is not checked because it is only ever assigned here, never read.
        If ((section Is Nothing) Or (fieldName Is Nothing)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", , _errorInfo)
            Return IniFileRecordType.RecordTypeError
        End If

        If _file Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "_file object is nothing", , _errorInfo)
            Return IniFileRecordType.RecordTypeError
        End If

        ' End of file is checked before reading, so the call after the last line reports end of
        ' file rather than an error.
        If _file.IsEndOfFile(_fileHandle) Then
            Return IniFileRecordType.RecordTypeEndOfFile
        End If

        If _file.ReadLineFromFile(_fileHandle, record) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed reading line from ini file", , _errorInfo)
        Else

            record = record.Trim()
            Select Case record.Length
                ' A line of only spaces or tabs trims to length 0 and counts as blank.
                Case 0
                    retVal = IniFileRecordType.RecordTypeBlankLine
                Case Else
                    ' ";" is the only comment marker. A line starting with "#" is treated as a
                    ' field if it contains "=" and as an error otherwise.
                    If record(0) = ";" Then
                        retVal = IniFileRecordType.RecordTypeComment
                    ElseIf (((record(0) = "[") And (record(record.Length - 1) = "]"))) Then
                        ' Drops the first and last characters, so "[Main]" gives "Main"; spaces
                        ' inside the brackets are kept for callers to trim.
                        section = record.Substring(1, record.Length - 2)
                        retVal = IniFileRecordType.RecordTypeSection
                    ElseIf (record.Contains("=")) Then
                        pos = record.IndexOf("=")
                        ' Index 0 means the line starts with "=" and has no name, so it is
                        ' reported as an error. Values may contain further "=" characters, since
                        ' only the first one splits the line.
                        If pos > 0 Then
                            fieldName = record.Substring(0, pos)
                            fieldValue = record.Substring(pos + 1)
                            retVal = IniFileRecordType.RecordTypeField
                        Else
                            retVal = IniFileRecordType.RecordTypeError
                        End If
                    Else
                        retVal = IniFileRecordType.RecordTypeError
                    End If
            End Select

        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Writes one line to the open handle and returns 0 on success or 1 on any failure, a form that
    ''' callers add up to count failed lines.
    ''' </summary>
    Public Function WriteRecord(ByVal record As String) As Integer
        Dim retVal As Integer = 1

        If record Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", , _errorInfo)
            Return retVal
        End If

        If _file Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "_file object is nothing", , _errorInfo)
            Return retVal
        End If

        If _file.WriteLineToFile(_fileHandle, record) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed writing record to in file, record=", record), , _errorInfo)
            Return retVal
        End If

        retVal = 0
        Return retVal
    End Function

    ''' <summary>
    ''' Scans the file for the first field named fieldName inside a section named section, comparing
    ''' both case-insensitively after trimming the names read from the file. It returns that field's
    ''' value with enclosing double quotes removed by TextUtils. The scan stops at that match, at
    ''' end of file, or at the first line ReadRecord rejects, returning defaultValue in the last two
    ''' cases. Null or empty arguments return an empty string rather than defaultValue, because
    ''' returnValue is only set to defaultValue after validation.
    ''' </summary>
    Public Function GetFieldValue(filePath As String, _
                                  fileName As String, _
                                  section As String, _
                                  fieldName As String, _
                                  defaultValue As String) As String

        Dim returnValue As String = ""
        Dim eof As Boolean = False
        Dim record As String = ""
        Dim sectionFound As Boolean = False
        Dim currSection As String = ""
        Dim currField As String = ""

        ' parameter validation
        If ((filePath Is Nothing) Or (fileName Is Nothing) _
            Or (section Is Nothing) Or (fieldName Is Nothing) _
            Or (defaultValue Is Nothing)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", , _errorInfo)
            Return returnValue
        End If
        ' defaultValue is left out of this check, so an empty default is allowed.
        If ((filePath.Length = 0) Or (fileName.Length = 0) _
            Or (section.Length = 0) Or (fieldName.Length = 0)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length value(s) passed", , _errorInfo)
            Return returnValue
        End If

        returnValue = defaultValue

        If InitialiseFile(filePath, fileName, True) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed initialising file (", _
                FileSystem.ParsePath(filePath, FileSystem.OS.WindowsDesktop), _
                fileName), , _errorInfo)
            Return returnValue
        End If

        Dim t As IniFileRecordType

        While Not eof
            t = ReadRecord(currSection, currField, record)
            Select Case t
                Case IniFileRecordType.RecordTypeComment, IniFileRecordType.RecordTypeBlankLine
                    ' do nothing with this record type
                Case IniFileRecordType.RecordTypeSection
                    ' Reassigned on every header, so moving on to another section turns it back to
                    ' False, and the same header repeated later in the file turns it on again.
                    sectionFound = (currSection.Trim.ToUpper = section.ToUpper)
                Case IniFileRecordType.RecordTypeField
                    ' are we in the correct section ?
                    If (sectionFound And (currField.Trim.ToUpper = fieldName.ToUpper)) Then
                        returnValue = TextUtils.RemoveEnclosingDoubleQuotes(record)
                        eof = True
                    End If
                Case IniFileRecordType.RecordTypeEndOfFile, IniFileRecordType.RecordTypeError
                    eof = True
                Case Else
            End Select
        End While

        CloseFile()
        Return returnValue
    End Function

    ''' <summary>
    ''' Performs the same search as GetFieldValue, except that once the target section has been
    ''' entered, the first blank or comment line ends the search. Example: for the lines "[A]",
    ''' "x=1", "", "y=2", asking for y in A returns defaultValue, because the empty line stops the
    ''' scan before "y=2" is read. Blank lines before the section have no effect, since sectionFound
    ''' is still False there.
    ''' </summary>
    Public Function GetSectionValue(filePath As String, _
                                 fileName As String, _
                                 section As String, _
                                 fieldName As String, _
                                 defaultValue As String) As String

        Dim returnValue As String = ""
        Dim eof As Boolean = False
        Dim record As String = ""
        Dim sectionFound As Boolean = False
        Dim currSection As String = ""
        Dim currField As String = ""

        ' parameter validation
        If ((filePath Is Nothing) Or (fileName Is Nothing) _
            Or (section Is Nothing) Or (fieldName Is Nothing) _
            Or (defaultValue Is Nothing)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", , _errorInfo)
            Return returnValue
        End If
        If ((filePath.Length = 0) Or (fileName.Length = 0) _
            Or (section.Length = 0) Or (fieldName.Length = 0)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length value(s) passed", , _errorInfo)
            Return returnValue
        End If

        returnValue = defaultValue

        If InitialiseFile(filePath, fileName, True) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed initialising file (", _
                FileSystem.ParsePath(filePath, FileSystem.OS.WindowsDesktop), _
                fileName), , _errorInfo)
            Return returnValue
        End If

        Dim t As IniFileRecordType

        While Not eof
            t = ReadRecord(currSection, currField, record)

            Select Case t
                Case IniFileRecordType.RecordTypeComment, IniFileRecordType.RecordTypeBlankLine
                    If sectionFound Then
                        eof = True
                    End If
                Case IniFileRecordType.RecordTypeSection
                    sectionFound = (currSection.Trim.ToUpper = section.ToUpper)
                Case IniFileRecordType.RecordTypeField
                    ' are we in the correct section ?
                    If (sectionFound And (currField.Trim.ToUpper = fieldName.ToUpper)) Then
                        returnValue = TextUtils.RemoveEnclosingDoubleQuotes(record)
                        eof = True
                    End If
                Case IniFileRecordType.RecordTypeEndOfFile, IniFileRecordType.RecordTypeError
                    eof = True
                Case Else
            End Select
        End While

        CloseFile()
        Return returnValue
    End Function

    ' some methods to allow new access via collection based objects

    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' Returns a new ErrorInfo while no error object exists, so callers never get Nothing;
            ' otherwise the result of GetCopy is returned rather than _errorInfo.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo()
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the section collection from a file. Sections already held are removed first, even
    ''' when validation fails, so a failed call leaves the collection empty. Comment and blank lines
    ''' are dropped, and fields before the first header are ignored because no section is open yet.
    ''' A repeated header adds to the existing section, and a repeated key keeps the last value
    ''' read. An error record ends the read just like end of file, and the method still returns 0
    ''' with the sections read up to that line.
    ''' </summary>
    Public Function LoadIniFile(filePath As String, fileName As String) As Integer
        Dim retVal As Integer = 1

        RemoveAllSections()

        ' parameter validation
        If (filePath Is Nothing) Or (fileName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", , _errorInfo)
            Return retVal
        End If

        If ((filePath.Length = 0) Or (fileName.Length = 0)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero-length value(s) passed", , _errorInfo)
            Return retVal
        End If

        If InitialiseFile(filePath, fileName, True) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed initialising file (", _
                FileSystem.ParsePath(filePath, FileSystem.OS.WindowsDesktop), _
                fileName), , _errorInfo)
            Return retVal
        End If

        Dim eof As Boolean = False
        Dim record As String = ""
        Dim currSection As String = ""
        Dim currField As String = ""
        Dim currSectionInfo As IniSection = Nothing
        Dim t As IniFileRecordType

        While Not eof
            t = ReadRecord(currSection, currField, record)

            Select Case t
                Case IniFileRecordType.RecordTypeComment, IniFileRecordType.RecordTypeBlankLine
                    ' we are using a collection based ini read/writer, comments and blank lines are not stored
                Case IniFileRecordType.RecordTypeSection
                    ' AddSection returns the existing section for a name seen before, so repeated
                    ' headers merge. Because the table ignores case, "[Main]" and "[MAIN]" merge
                    ' too.
                    currSectionInfo = AddSection(currSection)
                Case IniFileRecordType.RecordTypeField
                    If currSectionInfo IsNot Nothing Then
                        ' ReadRecord trims the line first, so a field name always starts with a
                        ' visible character. AddKey returns Nothing only for a blank name, so it
                        ' returns a key here.
                        currSectionInfo.AddKey(currField).Value = TextUtils.RemoveEnclosingDoubleQuotes(record)
                    End If
                Case IniFileRecordType.RecordTypeEndOfFile, IniFileRecordType.RecordTypeError
                    eof = True
                Case Else
            End Select
        End While

        CloseFile()
        retVal = 0
        Return retVal
    End Function

    ''' <summary>
    ''' Deletes all sections from the Sections collection
    ''' </summary>
    ''' <remarks>True indicates successful operation</remarks>
    Public Function RemoveAllSections() As Boolean
        ' Hashtable.Clear leaves Count at 0, so this returns True.
        _sections.Clear()
        Return _sections.Count = 0
    End Function

    ''' <summary>
    ''' Returns a reference to the dictionary entry for sSection, Null is returned if no match is found
    ''' </summary>
    Public Function GetSection(sSection As String) As IniSection
        ' Trimmed so that " Main " finds the section stored as "Main"; the lookup also ignores
        ' case through the comparer set in New.
        sSection = sSection.Trim

        If _sections.ContainsKey(sSection) Then
            Return CType(_sections.Item(sSection), IniSection)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A collection of all the section entries on file as IniSection objects
    ''' </summary>
    Public ReadOnly Property Sections() As ICollection
        Get
            ' Hashtable values enumerate in no defined order, so this does not follow the order of
            ' the file.
            Return _sections.Values()
        End Get
    End Property

    ''' <summary>
    ''' Pointer for access to the internal hash table Used whilst we are in the "transition" stage of 
    ''' replacing the original object
    ''' </summary>
    Public ReadOnly Property SectionsHT() As Hashtable
        Get
            ' Exposes the live table rather than its values, and IniSection.SetName uses it to
            ' move a section to its new name.
            Return _sections
        End Get
    End Property

    ''' <summary>
    ''' If a section of that name already exists then its reference is returned – otherwise the section is added 
    ''' using the given name
    ''' </summary>
    Public Function AddSection(ByVal sSection As String) As IniSection
        'Note: If one already exists, it will be returned rather than a new one

        Dim section As IniSection = Nothing

        sSection = sSection.Trim

        ' With the case-insensitive table, adding "MAIN" after "Main" returns the existing
        ' section, which keeps the name "Main".
        If _sections.ContainsKey(sSection) Then
            section = CType(_sections.Item(sSection), IniSection)
        Else
            section = New IniSection(Me, sSection)
            _sections.Add(sSection, section)
        End If

        Return section
    End Function

    ''' <summary>
    ''' Writes the records stored in the sections collection to the given file(text based)
    ''' </summary>
    ''' <param name="filePath">The path of the ini file to be generated</param>
    ''' <param name="fileName">The name of the ini file to be generated</param>
    Public Function WriteIniFile(filePath As String, fileName As String) As Integer
        Dim retVal As Integer = 1

        If InitialiseFile(filePath, fileName, False) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Failed initialising output file (", filePath, fileName, ")"), , _errorInfo)
            Return retVal
        End If

        Dim writeFailures As Integer = 0
        For Each section As IniSection In Sections

            writeFailures += WriteRecord(String.Format("[{0}]", section.Name))

            For Each pvPair As IniSection.IniKey In section.Keys
                ' In Visual Basic a Nothing string compares equal to String.Empty, so a key whose
                ' value was never set takes the second branch and is written as "Name=".
                If pvPair.Value <> String.Empty Then
                    writeFailures += WriteRecord(String.Format("{0}={1}", pvPair.Name, pvPair.Value))
                Else
                    writeFailures += WriteRecord(String.Format("{0}=", pvPair.Name))
                End If
            Next
            writeFailures += WriteRecord("")
        Next

        CloseFile()
        If writeFailures = 0 Then retVal = 0
        Return retVal

    End Function

    Public Sub New()
        ' The table must exist before RemoveAllSections, GetSection or AddSection runs, since each
        ' calls a method on it directly.
        _sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
    End Sub
End Class

''' <summary>
''' Represents a section within an IniFileReadWrite Object, implemented as a collection of IniKey objects
''' </summary>
Public Class IniSection
    ''' <summary>
    ''' Owning reader, used by SetName to check and update the owner's section table.
    ''' </summary>
    Private _iniFile As IniFileReadWrite
    ''' <summary>
    ''' Current section name, which is also this section's key in the owner's table; SetName keeps
    ''' the two in step.
    ''' </summary>
    Private _section As String

    ''' <summary>
    ''' A collection that maps key names to IniKey objects
    ''' </summary>
    Private _keys As Hashtable

    ''' <summary>
    ''' Protected Friend limits construction to this assembly and derived types, so sections are
    ''' normally created through AddSection, which also registers them in the owner's table.
    ''' </summary>
    Protected Friend Sub New(parent As IniFileReadWrite, sSection As String)
        _iniFile = parent
        _section = sSection
        ' Key names are compared ignoring case, just as section names are.
        _keys = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
    End Sub

    Public ReadOnly Property Keys() As ICollection
        Get
            ' Enumerates in hashtable order, so keys are written out in no defined order.
            Return _keys.Values()
        End Get
    End Property

    ''' <summary>
    ''' Returns the section name
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return _section
        End Get
    End Property

    ''' <summary>
    ''' If a key of that name already exists then its reference is returned – otherwise the key is 
    ''' added using the given name
    ''' </summary>
    Public Function AddKey(ByVal sKey As String) As IniKey
        'Note: If one already exists, it will be returned rather than a new one

        sKey = sKey.Trim

        ' An empty or whitespace-only name gives Nothing, so callers that use the result directly
        ' need a non-blank name.
        If sKey.Length = 0 Then Return Nothing

        Dim key As IniKey = Nothing

        ' An existing key is returned with its current value, so LoadIniFile overwrites a repeated
        ' key rather than duplicating it.
        If _keys.ContainsKey(sKey) Then
            key = CType(_keys.Item(sKey), IniKey)
        Else
            key = New IniKey(Me, sKey)
            ' Indexer assignment adds the new entry; the check above means no existing entry is
            ' replaced here.
            _keys(sKey) = key
        End If

        Return key

    End Function

    ''' <summary>
    ''' Removes the IniKey object with the given name
    ''' </summary>
    ''' <returns>True indicates success</returns>
    Public Function RemoveKey(ByVal sKey As String) As Boolean
        ' GetKey gives Nothing for an unknown name, which the overload below turns into False.
        Return RemoveKey(GetKey(sKey))
    End Function

    ''' <summary>
    ''' Removes the given IniKey object object
    ''' </summary>
    ''' <returns>True indicates success</returns>
    Public Function RemoveKey(ByVal Key As IniKey) As Boolean
        ' Removes the entry stored under the key's name. Any exception is logged to a fresh
        ' ErrorInfo and reported as False.
        If Not Key Is Nothing Then
            Try
                _keys.Remove(Key.Name)
                Return True
            Catch ex As Exception
                Dim err As New ErrorInfo
                ApplicationLog.LogException(ex, , err)
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Deletes all keys
    ''' </summary>
    Public Function RemoveAllKeys() As Boolean
        _keys.Clear()
        Return _keys.Count = 0
    End Function

    ''' <summary>
    ''' Returns a reference to the dictionary entry for sKey, Null is returned if no match is found
    ''' </summary>
    Public Function GetKey(ByVal sKey As String) As IniKey
        ' Trimmed just as in AddKey, so lookups match the names it stored.
        sKey = sKey.Trim

        If _keys.ContainsKey(sKey) Then
            Return CType(_keys.Item(sKey), IniKey)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets this section’s name to the given name
    ''' </summary>
    ''' <remarks>True indicates success</remarks>
    Public Function SetName(ByVal sSection As String) As Boolean

        sSection = sSection.Trim

        If sSection.Length = 0 Then Return False

        'Use the section object returned in case it is the wrong
        'case but keeps the same key
        Dim sectionPrev As IniSection = _iniFile.GetSection(sSection)
        ' Fails when a different section already holds the name. If the match is this section, as
        ' with a change of letter case only, the rename goes ahead. Example: renaming "main" to
        ' "Main" finds this section, removes the "main" entry and stores the section again under
        ' "Main", so the new casing is kept.
        If Not sectionPrev Is Me AndAlso Not sectionPrev Is Nothing Then Return False

        Try
            ' Removes the entry under the old name before storing this section under the new one,
            ' so the owner's table keeps one entry per section.
            _iniFile.SectionsHT.Remove(_section)
            _iniFile.SectionsHT(sSection) = Me
            _section = sSection
            Return True
        Catch ex As Exception
            Dim err As New ErrorInfo
            ApplicationLog.LogException(ex, , err)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the new name
    ''' </summary>
    Public Function GetName() As String
        ' Gives the same value as the Name property.
        Return _section
    End Function

    ''' <summary>
    ''' Represents a key name and associated value within an IniSection object, note that the key name is 
    ''' case - insensitive By default
    ''' </summary>
    Public Class IniKey
        Private _key As String
        ''' <summary>
        ''' Stays Nothing until set; WriteIniFile writes such a key as "Name=".
        ''' </summary>
        Private _value As String
        ''' <summary>
        ''' Owning section, whose _keys table SetName updates.
        ''' </summary>
        Private _section As IniSection

        ''' <summary>
        ''' Created through AddKey, which also registers the key in the section's table.
        ''' </summary>
        Protected Friend Sub New(parent As IniSection, sKey As String)
            _section = parent
            _key = sKey
        End Sub

        ''' <summary>
        ''' Returns the key name
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return _key
            End Get
        End Property

        ''' <summary>
        ''' gets and sets the key value
        ''' </summary>
        Public Property Value() As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = value
            End Set
        End Property

        ''' <summary>
        ''' Sets the value to the given value
        ''' </summary>
        Public Sub SetValue(ByVal sValue As String)
            ' Value, SetValue and GetValue all read or write the same _value field.
            _value = sValue
        End Sub

        ''' <summary>
        ''' Returns the value
        ''' </summary>
        Public Function GetValue() As String
            Return _value
        End Function

        ''' <summary>
        ''' Sets this key’s name to the given name (takes care of replacing the key )
        ''' </summary>
        ''' <remarks>True indicates success</remarks>
        Public Function SetName(ByVal sKey As String) As Boolean

            sKey = sKey.Trim

            If sKey.Length = 0 Then Return False

            'Use the key object returned in case it is the wrong
            'case but keeps the same key
            Dim keyPrev As IniKey = _section.GetKey(sKey)
            ' Fails when another key in the section already has the name, ignoring case. A
            ' case-only rename of this key finds the key itself, so it goes ahead.
            If Not keyPrev Is Me AndAlso Not keyPrev Is Nothing Then Return False

            Try
                ' As a nested class, IniKey can reach the section's private _keys table directly.
                ' The old entry is removed before the key is stored under its new name.
                _section._keys.Remove(_key)
                _section._keys(sKey) = Me
                _key = sKey
                Return True
            Catch ex As Exception
                Dim err As New ErrorInfo
                ApplicationLog.LogException(ex, , err)
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Returns the name of this key
        ''' </summary>
        Public Function GetName() As String
            Return _key
        End Function

    End Class

End Class
