' Converts an INI-style offline card configuration (.cfg) into an XML file with the same name
' ending in .xml, in the same folder. ConvertCfgFileToXml is the entry point. ReadInCfgFile first
' fills the class fields with seven GENERAL items and eight list sections, each read by
' ReadIniFileSection as numbered keys. Only then is the output opened and written line by line
' through WriteData and WriteXmlSection. The parsed values, the open file handle and the
' _writeFailed flag are state shared between these steps, so one instance should run one
' conversion at a time. Results come back as PASS or FAIL, and ErrorMessage and OutputFileName are
' read afterwards.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common

Public Class ConvertFiletoXML

    Private _errorMessage As String = ""
    Private _outputFileName As String = ""
    Private _clientPrivileges As Integer = 0
    Private _transRefNo As Integer = 0
    Private _receiptRules As String = ""
    Private _maxValue As Integer = 0
    Private _maxTransactions As Integer = 0
    Private _maxDays As Integer = 0
    Private _posFeatures As Integer = 0
    ''' <summary>
    ''' Each list section has an array and a count. The count is authoritative, because
    ''' ReadIniFileSection leaves one unused slot when a section is empty. The arrays start empty,
    ''' with an upper bound of -1.
    ''' </summary>
    Private _cardRanges(-1) As String
    Private _cardRangeCount As Integer = 0
    Private _limits(-1) As String
    Private _limitCount As Integer = 0
    Private _currency(-1) As String
    Private _currencyCount As Integer = 0
    Private _acquirer(-1) As String
    Private _acquirerCount As Integer = 0
    Private _extraFields(-1) As String
    Private _extraFieldCount As Integer = 0
    Private _schemeRules(-1) As String
    Private _schemeRuleCount As Integer = 0
    Private _cardTypes(-1) As String
    Private _cardTypeCount As Integer = 0
    Private _emvAids(-1) As String
    Private _emvAidCount As Integer = 0

    Private _file As New FileSystem
    ''' <summary>
    ''' Handle returned by FileSystem.OpenFile; a value of 0 or less means the open failed.
    ''' </summary>
    Private _fileHandle As Integer = 0
    ''' <summary>
    ''' Set by WriteData on any failed write and reset before the header is written. One bad line
    ''' therefore makes the whole conversion return FAIL, even though writing continues to the end.
    ''' </summary>
    Private _writeFailed As Boolean = False

    ''' <summary>
    ''' The same constants name both the INI sections and keys read from the .cfg and the XML
    ''' elements written to the output.
    ''' </summary>
    Private Const SECTION_ROOT As String = "OFFLINECARDCONFIGURATION"
    Private Const SECTION_GENERAL As String = "GENERAL"
    '...Section Data

    Private Const SECTION_CARDRANGE As String = "CARDRANGE"
    Private Const SECTION_LIMITS As String = "LIMITS"
    Private Const SECTION_CURRENCY As String = "CURRENCY"
    Private Const SECTION_ACQUIRER As String = "ACQUIRER"
    Private Const SECTION_EXTRAFIELDS As String = "EXTRAFIELDS"
    Private Const SECTION_SCHEMERULES As String = "SCHEMERULES"
    Private Const SECTION_CARDTYPE As String = "CARDTYPE"
    Private Const SECTION_EMVAIDS As String = "EMVAIDS"

    Private Const ITEM_PRIVILEGES As String = "ClientPrivileges"
    Private Const ITEM_SEQUENCENO As String = "TransRefNo"
    Private Const ITEM_RECEIPTINFO As String = "ReceiptRules"
    Private Const ITEM_POSFEATURES As String = "PosFeatures"
    Private Const ITEM_MAXVALUE As String = "MaxValue"
    Private Const ITEM_MAXTRANS As String = "MaxTransactions"
    Private Const ITEM_MAXDAYS As String = "MaxDays"


    ''' <summary>
    ''' Returns PASS only when the .cfg was read, the .xml was opened and every line was written.
    ''' Every other path returns FAIL, and ErrorMessage is set on a name clash, an open failure or a
    ''' read failure.
    ''' </summary>
    Public Function ConvertCfgFileToXml(ByVal inFileLocation As String, ByVal inFileName As String) As Integer
        Dim i As Integer = 0
        Dim ret As Integer = FAIL

        Try

            ' Appends a trailing backslash so the folder can be passed to the reader and joined
            ' with the output name; for example, "C:\Cfg" becomes "C:\Cfg\".
            If (VB6Wrapper.Mid(inFileLocation, VB6Wrapper.Len(inFileLocation), 1) <> "\") Then
                inFileLocation &= "\"
            End If

            ' Replace ignores case and affects every occurrence. "offline.cfg" and "offline.CFG"
            ' give "offline.xml". A name without ".cfg" would be its own output and is refused.
            _outputFileName = Replace(inFileName, ".cfg", ".xml", Compare:=CompareMethod.Text)
            If (String.Compare(_outputFileName, inFileName, StringComparison.OrdinalIgnoreCase) = 0) Then
                _errorMessage = "Output file name matches input file name [" & inFileName & "]"
                Return FAIL
            End If

            If (ReadInCfgFile(inFileLocation, inFileName) = PASS) Then

                ' The output goes next to the input: the folder passed through ParsePath, followed
                ' by the .xml name.
                _fileHandle = _file.OpenFile(FileSystem.ParsePath(inFileLocation) & _outputFileName, FileSystem.OpenFileMode.Write_Only)

                If (_fileHandle <= 0) Then
                    _errorMessage = "Failed opening file [" & inFileLocation & _outputFileName & "]"

                Else
                    '...Header Info
                    _writeFailed = False
                    ' Resulting layout: the root start tag, a blank line, and a tab-indented
                    ' GENERAL block with one element per item, such as <MaxDays>30</MaxDays>. Then
                    ' come the eight list sections, a blank line and the closing root tag. GENERAL
                    ' values are written as read, without escaping.
                    WriteData(StartTag(SECTION_ROOT), True)
                    WriteData("", True)
                    '...Section Data
                    WriteData(vbTab & StartTag(SECTION_GENERAL), True)
                    WriteData(vbTab & vbTab & StartTag(ITEM_PRIVILEGES) & _clientPrivileges & EndTag(ITEM_PRIVILEGES), True)
                    WriteData(vbTab & vbTab & StartTag(ITEM_SEQUENCENO) & _transRefNo & EndTag(ITEM_SEQUENCENO), True)
                    WriteData(vbTab & vbTab & StartTag(ITEM_RECEIPTINFO) & _receiptRules & EndTag(ITEM_RECEIPTINFO), True)
                    WriteData(vbTab & vbTab & StartTag(ITEM_POSFEATURES) & _posFeatures & EndTag(ITEM_POSFEATURES), True)
                    WriteData(vbTab & vbTab & StartTag(ITEM_MAXVALUE) & _maxValue & EndTag(ITEM_MAXVALUE), True)
                    WriteData(vbTab & vbTab & StartTag(ITEM_MAXTRANS) & _maxTransactions & EndTag(ITEM_MAXTRANS), True)
                    WriteData(vbTab & vbTab & StartTag(ITEM_MAXDAYS) & _maxDays & EndTag(ITEM_MAXDAYS), True)
                    WriteData(vbTab & EndTag(SECTION_GENERAL), True)
                    ' The case order fixes the order of sections in the XML, and it matches the
                    ' order in which ReadInCfgFile reads them.
                    For i = 1 To 8

                        Select Case i

                            Case 1
                                WriteXmlSection(_cardRanges, _cardRangeCount, SECTION_CARDRANGE)
                            Case 2
                                WriteXmlSection(_limits, _limitCount, SECTION_LIMITS)
                            Case 3
                                WriteXmlSection(_currency, _currencyCount, SECTION_CURRENCY)
                            Case 4
                                WriteXmlSection(_acquirer, _acquirerCount, SECTION_ACQUIRER)
                            Case 5
                                WriteXmlSection(_extraFields, _extraFieldCount, SECTION_EXTRAFIELDS)
                            Case 6
                                WriteXmlSection(_schemeRules, _schemeRuleCount, SECTION_SCHEMERULES)
                            Case 7
                                WriteXmlSection(_cardTypes, _cardTypeCount, SECTION_CARDTYPE)
                            Case 8
                                WriteXmlSection(_emvAids, _emvAidCount, SECTION_EMVAIDS)
                        End Select

                    Next

                    '...Footer Info
                    WriteData("", True)
                    WriteData(EndTag(SECTION_ROOT), True)
                    _file.CloseFile(_fileHandle)
                    ' The file is closed before the flag is checked, so a partly written .xml
                    ' stays on disk when this returns FAIL.
                    If (Not _writeFailed) Then ret = PASS
                End If

            End If

        Catch ex As Exception
            ' An unexpected exception is logged and turns the result into FAIL; ErrorMessage is
            ' not updated on this path.
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
            ret = FAIL
        End Try

        Return ret

    End Function


    ''' <summary>
    ''' Returns PASS only when WriteLineToFile reports PASS; an exception is logged and leaves FAIL.
    ''' Callers ignore the return value, so any non-PASS result also sets _writeFailed, which is how
    ''' ConvertCfgFileToXml learns of a failure.
    ''' </summary>
    Private Function WriteData(ByVal buffer As String, ByVal lineOutput As Boolean) As Integer
        Dim ret As Integer = FAIL

        Try

            Select Case lineOutput

                Case True
                    If (_file.WriteLineToFile(_fileHandle, buffer) = PASS) Then
                        ret = PASS
                    Else
                        ret = FAIL
                    End If

                Case Else
                    If (_file.WriteLineToFile(_fileHandle, buffer) = PASS) Then
                        ret = PASS
                    Else
                        ret = FAIL
                    End If

            End Select

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

        If (ret <> PASS) Then _writeFailed = True
        Return ret

    End Function

    ''' <summary>
    ''' Writes a blank line, the tab-indented section tag, one RECORD element per record and the
    ''' closing tag. With NoRecords at 0, only the empty section pair appears. Only the first
    ''' NoRecords entries are used, so the spare slot left by ReadIniFileSection is never read.
    ''' </summary>
    Private Sub WriteXmlSection(ByRef Records() As String, ByVal NoRecords As Integer, ByVal Section As String)
        Dim iRec As Integer = 0

        Try

            WriteData("", True)
            WriteData(vbTab & StartTag(Section), True)

            For iRec = 0 To (NoRecords - 1)

                ' & is escaped before < so that the & inside a new &lt; is not escaped again. For
                ' example, "A<B&C" first becomes "A<B&amp;C" and then "A&lt;B&amp;C".
                WriteData(vbTab & vbTab & StartTag("RECORD") & Records(iRec).Replace("&", "&amp;").Replace("<", "&lt;") & EndTag("RECORD"), True)

            Next

            WriteData(vbTab & EndTag(Section), True)

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try
    End Sub

    '...Read the .cfg file
    Private Function ReadInCfgFile(ByVal fileLoc As String, ByVal fileName As String) As Long
        ' Fills the GENERAL fields and all eight sections. A GENERAL value that CInt cannot
        ' convert, such as an empty or non-numeric string, throws, and the catch returns FAIL with
        ' the message in ErrorMessage. ReadIniFileSection catches its own errors, so a problem
        ' inside a section does not change this result.
        Dim oFile As IniFileReadWrite
        Dim i As Long
        Dim ret As Integer = FAIL

        Try

            oFile = New IniFileReadWrite

            _clientPrivileges = CInt(oFile.GetFieldValue(fileLoc, fileName, SECTION_GENERAL, ITEM_PRIVILEGES, ""))
            _transRefNo = CInt(oFile.GetFieldValue(fileLoc, fileName, SECTION_GENERAL, ITEM_SEQUENCENO, ""))
            ' ReceiptRules is the one GENERAL item kept as text, so it needs no numeric
            ' conversion.
            _receiptRules = oFile.GetFieldValue(fileLoc, fileName, SECTION_GENERAL, ITEM_RECEIPTINFO, "")
            _maxValue = CInt(oFile.GetFieldValue(fileLoc, fileName, SECTION_GENERAL, ITEM_MAXVALUE, ""))
            _maxTransactions = CInt(oFile.GetFieldValue(fileLoc, fileName, SECTION_GENERAL, ITEM_MAXTRANS, ""))
            _maxDays = CInt(oFile.GetFieldValue(fileLoc, fileName, SECTION_GENERAL, ITEM_MAXDAYS, ""))
            _posFeatures = CInt(oFile.GetFieldValue(fileLoc, fileName, SECTION_GENERAL, ITEM_POSFEATURES, ""))


            For i = 1 To 8
                Select Case i
                    Case 1
                        ReadIniFileSection(fileLoc, fileName, oFile, _cardRanges, _cardRangeCount, SECTION_CARDRANGE)
                    Case 2
                        ReadIniFileSection(fileLoc, fileName, oFile, _limits, _limitCount, SECTION_LIMITS)
                    Case 3
                        ReadIniFileSection(fileLoc, fileName, oFile, _currency, _currencyCount, SECTION_CURRENCY)
                    Case 4
                        ReadIniFileSection(fileLoc, fileName, oFile, _acquirer, _acquirerCount, SECTION_ACQUIRER)
                    Case 5
                        ReadIniFileSection(fileLoc, fileName, oFile, _extraFields, _extraFieldCount, SECTION_EXTRAFIELDS)
                    Case 6
                        ReadIniFileSection(fileLoc, fileName, oFile, _schemeRules, _schemeRuleCount, SECTION_SCHEMERULES)
                    Case 7
                        ReadIniFileSection(fileLoc, fileName, oFile, _cardTypes, _cardTypeCount, SECTION_CARDTYPE)
                    Case 8
                        ReadIniFileSection(fileLoc, fileName, oFile, _emvAids, _emvAidCount, SECTION_EMVAIDS)
                End Select

            Next

            ret = PASS

        Catch ex As Exception
            _errorMessage = "ConvertFile2Xml.ReadInCfgFile() Failed - " & ex.Message
            ret = FAIL
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Reads keys "1", "2", "3" and so on from a section until the first empty value, appending
    ''' each value to Records and counting in NoRecords. For example, keys 1=A and 2=B with no key 3
    ''' give Records {A, B} and NoRecords 2, and a key 4 after that gap is never read. Both outputs
    ''' are reset first, so a rerun replaces the records instead of appending to them.
    ''' </summary>
    Private Sub ReadIniFileSection(ByVal fileLoc As String, ByVal fileName As String, ByRef oIni As IniFileReadWrite, ByRef Records() As String, ByRef NoRecords As Integer, ByVal Section As String)
        Dim sectionEnded As Boolean = False
        Dim value As String = ""
        Dim iRec As Integer = Nothing

        Try

            NoRecords = 0
            iRec = 1
            ' Leaves a one-element array when the section is empty, so callers must use NoRecords,
            ' not the array length.
            ReDim Records(0)

            Do While sectionEnded = False

                value = ""
                value = oIni.GetSectionValue(fileLoc, fileName, Section, CStr(iRec), "")

                If value <> "" Then
                    ' Grows the array by one slot per record while keeping the earlier entries.
                    ReDim Preserve Records(NoRecords)
                    Records(NoRecords) = value
                    NoRecords += 1

                Else
                    sectionEnded = True

                End If

                iRec += 1

            Loop

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)

        End Try

    End Sub


    '...Start a Xml Tag
    Private Function StartTag(ByVal strTag As String) As String
        ' StartTag("LIMITS") gives <LIMITS> and EndTag("LIMITS") gives </LIMITS>; the name is
        ' inserted exactly as given.
        Return "<" & strTag & ">"
    End Function

    '...End a Xml Tag
    Private Function EndTag(ByVal strTag As String) As String
        Return "</" & strTag & ">"
    End Function

    ''' <summary>
    ''' Holds the last message set by ConvertCfgFileToXml or ReadInCfgFile. A conversion does not
    ''' clear it, so check the return value before reading it.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property

    ''' <summary>
    ''' Set from the input name before any file is touched, so it is filled in even when the
    ''' conversion returns FAIL.
    ''' </summary>
    Public ReadOnly Property OutputFileName() As String
        Get
            Return _outputFileName
        End Get
    End Property

End Class
