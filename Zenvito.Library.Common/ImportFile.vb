''' <summary>
''' Loads a text file line by line into memory, checks its layout, and then serves the lines back by
''' position. One ReadInFile overload expects a header line "H,count[,version]" and a trailer line
''' "T,count" whose counts agree with each other and with the lines between them. The other expects
''' the first line to equal a given header and every later line to have as many comma-separated
''' fields as that header. Both set _hasTrailor, which GetRecord uses to decide whether the last
''' line is data, and the getters only read what the last ReadInFile call left.
''' </summary>
Public Class ImportFile
#Region "   Class level variables"
    Private _errorInfo As ErrorInfo

    ''' <summary>
    ''' Number of lines read, header and trailer included; the getters use it rather than the array
    ''' length.
    ''' </summary>
    Private _recordCount As Integer = 0
    ''' <summary>
    ''' Grown by one element per line read with ReDim Preserve; element 0 is the header line.
    ''' </summary>
    Private _records() As String = {}
    Private _file As String = ""
    ''' <summary>
    ''' Stays "V1" unless a third header field starting with "V" replaces it; only the first
    ''' ReadInFile overload changes it.
    ''' </summary>
    Private _fileVersion As String = "V1"
    Private _headerRecord As String = ""
    ''' <summary>
    ''' Set True by the header-and-trailer overload and False by the header-match overload.
    ''' </summary>
    Private _hasTrailor As Boolean = True
#End Region
#Region "Public methods"
    ''' <summary>
    ''' Returns 0 only when the file opens, every line reads, there are at least two lines and the
    ''' counts agree; otherwise it logs and returns 1. Example: "H,3,V2", three data lines and "T,3"
    ''' make 5 lines, both counts are 3 and 5 - 2 = 3, so it returns 0 with version "V2". Lines read
    ''' before a failed check stay stored.
    ''' </summary>
    Public Function ReadInFile(ByVal inputFile As String) As Integer
        Dim ret As Integer = 1
        Dim trailorCount As Integer = 0
        Dim headerCount As Integer = 0
        Dim failure As Boolean = False
        Dim tempRecord As String = ""
        Dim strs() As String = {}
        Dim handle As Integer = 0

        If inputFile Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            Dim fileUtils As New FileSystem
            _recordCount = 0
            _hasTrailor = True
            _file = inputFile
            handle = fileUtils.OpenFile(inputFile, FileSystem.OpenFileMode.ForReading)
            If handle <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed opening input file", 0, _errorInfo, -1)
                failure = True
            Else
                While (Not fileUtils.IsEndOfFile(handle)) And Not failure
                    tempRecord = ""
                    'Attempt to read in a line from the file and append it to our records
                    If fileUtils.ReadLineFromFile(handle, tempRecord) = 0 Then
                        ReDim Preserve _records(_recordCount)
                        _records(_recordCount) = tempRecord
                        _recordCount += 1
                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed reading record from input file", 0, _errorInfo, -1)
                        failure = True
                    End If
                End While

                fileUtils.CloseFile(handle)
                'Check the header and trailor record now
                If Not failure Then
                    ' With zero lines the trailer lookup at _recordCount - 1 would index -1, and
                    ' with one line the header and trailer would be the same line.
                    If _recordCount < 2 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid number of records in file  [", CStr(_recordCount), "]. There should be at least a header and trailor record.", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                        failure = True
                    Else
                        'Check the header information - It should be "H",XXXXXX,Yn,where XXXXXX is the number of records in the file, excluding the header and trailor record
                        strs = TextUtils.BreakoutListOfFieldValues(_records(0), ",")
                        If strs.Length < 2 Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid number of fields in header record [", CStr(strs.Length), "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                            failure = True
                        Else
                            ' The tag must be exactly "H" and the count field must pass
                            ' TextUtils.IsNumeric before ConvertToInt reads it.
                            If strs(0) <> "H" Or Not TextUtils.IsNumeric(strs(1)) Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid header record [", _records(0), "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                                failure = True
                            Else
                                headerCount = TextUtils.ConvertToInt(strs(1))
                                ' A third field is kept only if non-empty and starting with "V",
                                ' so "V2" is kept while "" or "2" become "V1". If the header is
                                ' rejected, _fileVersion keeps whatever it held before this call.
                                If strs.Length > 2 Then
                                    _fileVersion = TextUtils.ConvertNothingToString(strs(2))
                                    If _fileVersion.Length = 0 Then
                                        _fileVersion = "V1"
                                    Else
                                        If Left(_fileVersion, 1) <> "V" Then
                                            _fileVersion = "V1"
                                        End If
                                    End If
                                Else
                                    'Version defaults to V1 if not present
                                    _fileVersion = "V1"
                                End If
                            End If
                        End If

                        If Not failure Then
                            'Check the trailor record
                            strs = TextUtils.BreakoutListOfFieldValues(_records(_recordCount - 1), ",")
                            If strs.Length < 2 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid number of fields in trailor record [", CStr(strs.Length), "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                                failure = True
                            Else
                                If strs(0) <> "T" Or Not TextUtils.IsNumeric(strs(1)) Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid trailor record [", _records(_recordCount - 1), "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                                    failure = True
                                Else
                                    trailorCount = TextUtils.ConvertToInt(strs(1))
                                End If
                            End If
                        End If
                        'Compare count in header with count in trailor
                        If Not failure Then
                            If headerCount <> trailorCount Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Header count [", CStr(headerCount), "] does not match trailor count [", CStr(trailorCount), "]", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                                failure = True
                            Else
                                ' Data lines are all lines minus header and trailer, so a count of
                                ' 3 needs exactly 5 lines.
                                If _recordCount - 2 <> headerCount Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Number of records [", CStr(_recordCount - 2), "] does not match header and trailor count [", CStr(trailorCount), "]", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                                    failure = True
                                End If
                            End If
                        End If
                    End If
                End If
                If Not failure Then
                    ret = 0
                End If
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns 0 when the file opens, every line reads, the first line equals header exactly and
    ''' each later line splits into as many comma-separated fields as header; otherwise it logs and
    ''' returns 1. Header "A,B,C" accepts "1,2,3" but rejects "1,2". _fileVersion is left untouched.
    ''' </summary>
    Public Function ReadInFile(ByVal inputFile As String, ByVal header As String) As Integer
        Dim ret As Integer = 1
        Dim nbrFields As Integer = 0
        Dim failure As Boolean = False
        Dim tempRecord As String = ""
        Dim strs() As String = {}
        Dim handle As Integer = 0

        If inputFile Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            Dim fileUtils As New FileSystem
            _recordCount = 0
            _hasTrailor = False
            _file = inputFile
            handle = fileUtils.OpenFile(inputFile, FileSystem.OpenFileMode.ForReading)
            If handle <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed opening input file", 0, _errorInfo, -1)
                failure = True
            Else
                While (Not fileUtils.IsEndOfFile(handle)) And Not failure
                    tempRecord = ""
                    'Attempt to read in a line from the file and append it to our records
                    If fileUtils.ReadLineFromFile(handle, tempRecord) = 0 Then
                        ReDim Preserve _records(_recordCount)
                        _records(_recordCount) = tempRecord
                        _recordCount += 1
                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Failed reading record from input file", 0, _errorInfo, -1)
                        failure = True
                    End If
                End While

                fileUtils.CloseFile(handle)
                'Check the header and rows now
                If Not failure Then

                    'Check the header information against argument
                    If _recordCount < 1 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid number of records in file  [", CStr(_recordCount), "]. There should be at least a header record.", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                        failure = True
                    ElseIf _records(0) <> header Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid header record [", _records(0), "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                        failure = True
                    End If
                    'Determine the expected number of columns
                    nbrFields = TextUtils.BreakoutListOfFieldValues(header, ",").Length
                    ' Runs over every data row even after a failure, but the And Not failure test
                    ' logs only the first bad row, and none once the header has failed.
                    For index As Integer = 1 To _recordCount - 1
                        strs = TextUtils.BreakoutListOfFieldValues(_records(index), ",")
                        If strs.Length <> nbrFields And Not failure Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid number of fields [", CStr(strs.Length), "] in row ", CStr(index), "]", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                            failure = True
                        End If
                    Next

                End If
                If Not failure Then
                    ret = 0
                End If
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Always subtracts two lines for header and trailer, whichever overload ran, so 5 lines give
    ''' 3, and it gives -2 before any read.
    ''' </summary>
    Public Function GetRecordCount() As Integer
        Return _recordCount - 2
    End Function

    Public Function GetFileName() As String
        Return _file
    End Function

    Public Function GetFileVersion() As String
        Return _fileVersion
    End Function

    Public Function GetHeadRecord() As String
        Return _headerRecord
    End Function

    ''' <summary>
    ''' recordIndex is zero-based over data lines and maps to _records(recordIndex + 1), past the
    ''' header. With a trailer and 5 lines lastIndex is 3, so 0 to 2 are valid; without one it is 4,
    ''' so 0 to 3 are valid. Any other index returns "".
    ''' </summary>
    Public Function GetRecord(ByVal recordIndex As Integer) As String
        Dim ret As String = ""

        Dim lastIndex As Integer = _recordCount - 2
        If Not _hasTrailor Then
            lastIndex = _recordCount - 1
        End If
        If recordIndex > -1 And recordIndex < lastIndex Then
            ret = _records(recordIndex + 1)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the first line read, or "" when nothing was read.
    ''' </summary>
    Public Function GetHeader() As String
        Dim ret As String = ""
        If _recordCount >= 1 Then
            ret = _records(0)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the last line whenever at least two were read, without checking _hasTrailor, so
    ''' after the header-match overload it is the last data row.
    ''' </summary>
    Public Function GetTrailor() As String
        Dim ret As String = ""
        If _recordCount >= 2 Then
            ret = _records(_recordCount - 1)
        End If
        Return ret
    End Function
#End Region
#Region "Public properties"
    ''' <summary>
    ''' Falls back to a new ErrorInfo while _errorInfo is Nothing; otherwise returns
    ''' _errorInfo.GetCopy rather than the field itself.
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
#End Region
End Class
