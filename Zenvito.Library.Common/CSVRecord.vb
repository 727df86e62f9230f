' Splits one delimited text record into fields and joins fields back into a record. The separator
' is configurable (comma by default), and double quotes go around fields that need them.
' BreakOutFields walks the record with a single offset passed ByRef through SkipLeadingSpace and
' the two Extract helpers, each of which leaves the offset just past what it consumed. The two
' BuildPacket overloads do the reverse, from a string array or from a DataRow. Public methods
' return 0 on success and 1 on failure, and log the reason through ApplicationLog with _errorInfo.
Imports System.Text

Public Class CSVRecord

    ''' <summary>
    ''' No code in this class assigns it, so log calls receive Nothing and ErrorInformation falls
    ''' back to a new ErrorInfo.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' When True, BuildPacket quotes every field; when False, it quotes only fields that contain
    ''' the separator or a double quote.
    ''' </summary>
    Private _encloseFields As Boolean = False
    Private _seperatorCharacter As Char = Convert.ToChar(44)
    ''' <summary>
    ''' Trims unquoted fields on build and on parse, and trims the whole record before parsing; the
    ''' content of quoted fields is left as is.
    ''' </summary>
    Private _trimFields As Boolean = True

    Public Sub New()

    End Sub
    Public Sub New(ByVal encloseFields As Boolean)
        _encloseFields = encloseFields
    End Sub
    Public Sub New(ByVal encloseFields As Boolean, ByVal seperatorCharacter As Char)
        _encloseFields = encloseFields
        _seperatorCharacter = seperatorCharacter
    End Sub
    Public Sub New(ByVal encloseFields As Boolean, ByVal seperatorCharacter As Char, ByVal trimFields As Boolean)
        _encloseFields = encloseFields
        _seperatorCharacter = seperatorCharacter
        _trimFields = trimFields
    End Sub

    ''' <summary>
    ''' Moves nonSpacePosition past spaces (character 32) only, so a tab stops it. A negative start
    ''' or an empty buffer leaves the position unchanged, and it can end equal to the buffer length
    ''' when only spaces remain.
    ''' </summary>
    Private Sub SkipLeadingSpace(ByVal inputBuffer As String, ByRef nonSpacePosition As Int32)
        Dim SpaceCharacter As Char = Convert.ToChar(32)
        Dim bGotNonSpace As Boolean = False

        If (inputBuffer Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        If (inputBuffer.Length > 0 And nonSpacePosition >= 0) Then
            While ((nonSpacePosition < inputBuffer.Length) And (bGotNonSpace = False))
                If (inputBuffer.Substring(nonSpacePosition, 1) <> SpaceCharacter) Then
                    bGotNonSpace = True
                Else
                    nonSpacePosition = nonSpacePosition + 1
                End If
            End While
        End If
    End Sub

    ''' <summary>
    ''' Expects recordOffset on an opening quote and reads to the matching closing quote, turning
    ''' each doubled quote into one. After the closing quote it accepts only spaces, one separator
    ''' or the record end. It returns 0 with the unquoted text and the offset past the separator, or
    ''' 1 when the quote never closes or other text follows it. For "a""b" ,x from offset 0, the
    ''' field is a"b and the offset ends at 8, on the x.
    ''' </summary>
    Private Function ExtractEnclosedField(ByVal inputRecord As String, _
                                          ByRef outputField As String, _
                                          ByRef recordOffset As Int32) As Int32
        Dim returnCode As Int32 = 1
        Dim CLOSEDQUOTECharacter = Convert.ToChar(34)
        Dim SpaceCharacter As Char = Convert.ToChar(32)
        Dim fieldBuilder As StringBuilder = New StringBuilder("")
        Dim bClosingQuoteDetected As Boolean = False
        Dim bInvalidCharacterDetected As Boolean = False

        outputField = ""
        If (inputRecord Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                                   "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        If (recordOffset < inputRecord.Length) Then
            ' The quotes stay in the builder while scanning and are removed as a pair once the
            ' field is accepted.
            fieldBuilder.Append(CLOSEDQUOTECharacter)
            recordOffset = recordOffset + 1

            While ((recordOffset < inputRecord.Length) And (bClosingQuoteDetected = False))
                If (inputRecord.Substring(recordOffset, 1) = CLOSEDQUOTECharacter) Then
                    If ((recordOffset + 1) < inputRecord.Length) Then
                        If (inputRecord.Substring(recordOffset + 1, 1) = CLOSEDQUOTECharacter) Then
                            fieldBuilder.Append(CLOSEDQUOTECharacter)
                            recordOffset = recordOffset + 1
                        Else
                            fieldBuilder.Append(CLOSEDQUOTECharacter)
                            bClosingQuoteDetected = True
                        End If
                    Else
                        fieldBuilder.Append(CLOSEDQUOTECharacter)
                        bClosingQuoteDetected = True
                    End If
                Else
                    fieldBuilder.Append(inputRecord.Substring(recordOffset, 1))
                End If
                recordOffset = recordOffset + 1
            End While

            If (bClosingQuoteDetected = True) Then
                If (recordOffset < inputRecord.Length) Then

                    While (recordOffset < inputRecord.Length And returnCode = 1 And bInvalidCharacterDetected = False)
                        Select Case inputRecord.Substring(recordOffset, 1)
                            Case _seperatorCharacter
                                recordOffset = recordOffset + 1
                                returnCode = 0
                            Case SpaceCharacter
                                recordOffset = recordOffset + 1
                                ' Spaces that run to the end of the record still count as a
                                ' successful last field.
                                If (recordOffset >= inputRecord.Length) Then
                                    returnCode = 0
                                End If
                            Case Else
                                bInvalidCharacterDetected = True
                        End Select
                    End While
                Else
                    'End of the string
                    returnCode = 0
                End If

                If (returnCode = 0) Then
                    outputField = fieldBuilder.ToString
                    ' Removes the opening and closing quotes held in the builder; the text between
                    ' them is not trimmed, even when _trimFields is True.
                    outputField = outputField.Substring(1, outputField.Length - 2)
                End If

            End If
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Collects characters up to the next separator or the record end, then moves the offset one
    ''' past the separator so the next field starts right after it. A separator at the offset gives
    ''' an empty field, and an offset already at or past the end returns 1. For ab,c from offset 0,
    ''' the field is ab and the offset becomes 3.
    ''' </summary>
    Private Function ExtractNonEnclosedField(ByVal inputRecord As String, _
                                             ByRef outputField As String, _
                                             ByRef recordOffset As Int32) As Int32
        Dim returnCode As Int32 = 1
        Dim fieldBuilder As StringBuilder = New StringBuilder("")
        Dim bEndOfField As Boolean = False

        outputField = ""
        If (inputRecord Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                                   "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        If (recordOffset < inputRecord.Length) Then
            While ((recordOffset < inputRecord.Length) And (bEndOfField = False))
                If (inputRecord.Substring(recordOffset, 1) = _seperatorCharacter) Then
                    bEndOfField = True
                Else
                    fieldBuilder.Append(inputRecord.Substring(recordOffset, 1))
                    recordOffset = recordOffset + 1
                    If (recordOffset >= inputRecord.Length) Then
                        'End of the string
                        bEndOfField = True
                    End If
                End If
            End While
        End If

        If (bEndOfField = True) Then
            If (_trimFields = True) Then
                outputField = fieldBuilder.ToString.Trim
            Else
                outputField = fieldBuilder.ToString
            End If
            ' At the record end this moves the offset beyond Length, which BreakOutFields treats
            ' the same as reaching the end.
            recordOffset = recordOffset + 1
            returnCode = 0
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Joins the first fieldCount entries with the separator into csvRecord and returns 0, or
    ''' returns 1 if the array is Nothing or shorter than fieldCount. The array elements are
    ''' overwritten in place: Nothing becomes an empty string, and each entry is replaced by its
    ''' quoted or trimmed form. With the defaults, fields " a ", "x,y" and q"r give a,"x,y","q""r".
    ''' </summary>
    Public Function BuildPacket(ByRef csvFields() As String, ByVal fieldCount As Integer, ByRef csvRecord As String) As Integer
        Dim returnCode As Int32 = 1
        Dim CLOSEDQUOTECharacter = Convert.ToChar(34)
        Dim fieldBuilder As StringBuilder = New StringBuilder("")
        Dim bSpecialCharactersDetected As Boolean = False
        Dim i As Integer = 0

        csvRecord = ""
        If (csvFields Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                                   "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        If (csvFields.Length < fieldCount) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               TextUtils.Concatenate("Invalid number of fields (", _
                                                   csvFields.Length, _
                                                   ") in passed array - must be less than field count (", _
                                                   fieldCount, ")", _
                                                   "", "", "", "", "", "", "", "", "", ""), _
                               0, _errorInfo, -1)
            Return returnCode
        End If

        For i = 0 To fieldCount - 1
            If (csvFields(i) Is Nothing) Then
                csvFields(i) = ""
            End If

            If (_encloseFields = False) Then
                ' Checked only when quoting is optional; a separator or quote inside the value
                ' forces quoting so the record can be split back correctly.
                If ((csvFields(i).Contains(_seperatorCharacter) = True) Or (csvFields(i).Contains(CLOSEDQUOTECharacter) = True)) Then
                    bSpecialCharactersDetected = True
                Else
                    bSpecialCharactersDetected = False
                End If
            End If

            If ((_encloseFields = True) Or (bSpecialCharactersDetected = True)) Then
                ' Quotes inside the value are doubled before the field is wrapped, which matches
                ' how ExtractEnclosedField turns a doubled quote back into one.
                csvFields(i) = csvFields(i).Replace(CLOSEDQUOTECharacter, CLOSEDQUOTECharacter + CLOSEDQUOTECharacter)
                csvFields(i) = CLOSEDQUOTECharacter + csvFields(i) + CLOSEDQUOTECharacter
            Else
                If (_trimFields = True) Then
                    csvFields(i) = csvFields(i).Trim()
                End If
            End If

            fieldBuilder.Append(csvFields(i))
            ' No separator follows the last field, so fieldCount 0 gives an empty record with
            ' return code 0.
            If (i < fieldCount - 1) Then
                fieldBuilder.Append(_seperatorCharacter)
            End If

        Next
        csvRecord = fieldBuilder.ToString()
        returnCode = 0
        Return returnCode
    End Function

    ''' <summary>
    ''' Uses the same encoding as the array overload, reading the first fieldCount items of the row
    ''' through ToString. The row's values are left unchanged, apart from items that are Nothing.
    ''' Items holding DBNull.Value are not Nothing and come out as an empty string.
    ''' </summary>
    Public Function BuildPacket(ByRef csvRow As DataRow, ByVal fieldCount As Integer, ByRef csvRecord As String) As Integer
        Dim returnCode As Int32 = 1
        Dim CLOSEDQUOTECharacter = Convert.ToChar(34)
        Dim fieldBuilder As StringBuilder = New StringBuilder("")
        Dim bSpecialCharactersDetected As Boolean = False
        Dim i As Integer = 0
        Dim fields() As String = Nothing
        csvRecord = ""

        If (csvRow Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                                   "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        If (csvRow.Table.Columns.Count < fieldCount) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                               TextUtils.Concatenate("Invalid number of fields (", _
                                                   csvRow.Table.Columns.Count, _
                                                   ") in passed DataRow - must be less than field count (", _
                                                   fieldCount, ")", _
                                                   "", "", "", "", "", "", "", "", "", ""), _
                               0, _errorInfo, -1)
            Return returnCode
        End If

        ' Sized to the column count, so every index below fieldCount is valid; entries past
        ' fieldCount stay Nothing and are not used.
        ReDim fields(0 To csvRow.Table.Columns.Count - 1)

        For i = 0 To fieldCount - 1
            If (csvRow.Item(i) Is Nothing) Then
                csvRow.Item(i) = ""
            End If

            If (_encloseFields = False) Then
                If ((csvRow.Item(i).ToString.Contains(_seperatorCharacter) = True) _
                    Or (csvRow.Item(i).ToString.Contains(CLOSEDQUOTECharacter) = True)) Then
                    bSpecialCharactersDetected = True
                Else
                    bSpecialCharactersDetected = False
                End If
            End If

            If ((_encloseFields = True) Or (bSpecialCharactersDetected = True)) Then
                fields(i) = csvRow.Item(i).ToString.Replace(CLOSEDQUOTECharacter, CLOSEDQUOTECharacter + CLOSEDQUOTECharacter)
                fields(i) = CLOSEDQUOTECharacter + fields(i) + CLOSEDQUOTECharacter
            Else
                If (_trimFields = True) Then
                    fields(i) = csvRow.Item(i).ToString.Trim()
                Else
                    fields(i) = csvRow.Item(i).ToString()
                End If
            End If

            fieldBuilder.Append(fields(i))
            If (i < fieldCount - 1) Then
                fieldBuilder.Append(_seperatorCharacter)
            End If

        Next
        csvRecord = fieldBuilder.ToString()

        returnCode = 0
        Return returnCode
    End Function

    ''' <summary>
    ''' Splits csvRecord into csvFields and sets fieldCount, growing the array by one element per
    ''' field with ReDim Preserve. Returns 0 when every field parses. Returns 1 on Nothing or when a
    ''' field fails; in that case the fields read before the failure stay in csvFields and
    ''' fieldCount. A trailing separator adds a final empty field, so a,b, gives a, b and an empty
    ''' string.
    ''' </summary>
    Public Function BreakOutFields(ByRef csvFields() As String, ByRef fieldCount As Integer, ByVal csvRecord As String) As Integer
        Dim returnCode As Int32 = 1
        Dim CLOSEDQUOTECharacter = Convert.ToChar(34)
        Dim recordByteOffset As Integer = 0
        Dim outputField As String = ""
        Dim recordEndFound As Boolean = False

        If (csvRecord Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, _
                                   "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        recordByteOffset = 0
        fieldCount = 0

        If (_trimFields = True) Then
            csvRecord = csvRecord.Trim()
        End If

        ' An empty record (or one made only of spaces when trimming) exits with fieldCount 0 and
        ' csvFields as passed. Exit Function returns the Integer default 0, which is the success
        ' code.
        If (csvRecord.Length = 0) Then
            returnCode = 0
            Exit Function
        End If

        While ((recordEndFound = False) And (recordByteOffset < csvRecord.Length))
            outputField = ""

            ' Saved so the offset can be wound back after SkipLeadingSpace; spaces are then
            ' skipped only before a quoted field, or before any field when trimming is on.
            Dim fieldStartOffset As Integer = recordByteOffset
            SkipLeadingSpace(csvRecord, recordByteOffset)
            ' With trimming off, leading spaces belong to an unquoted field.
            If (_trimFields = False) AndAlso ((recordByteOffset >= csvRecord.Length) OrElse (csvRecord.Substring(recordByteOffset, 1) <> CLOSEDQUOTECharacter)) Then
                recordByteOffset = fieldStartOffset
            End If
            If (recordByteOffset < csvRecord.Length) Then
                Select Case csvRecord.Substring(recordByteOffset, 1)
                    Case CLOSEDQUOTECharacter
                        ' A result of 1 ends the loop and makes the whole call fail; the failed
                        ' field is not added.
                        If (ExtractEnclosedField(csvRecord, outputField, recordByteOffset) = 1) Then
                            recordEndFound = True
                        Else
                            ReDim Preserve csvFields(0 To fieldCount)
                            csvFields(fieldCount) = outputField
                            fieldCount = fieldCount + 1
                        End If

                    Case Else
                        If (ExtractNonEnclosedField(csvRecord, outputField, recordByteOffset) = 1) Then
                            recordEndFound = True
                        Else
                            ReDim Preserve csvFields(0 To fieldCount)
                            csvFields(fieldCount) = outputField
                            fieldCount = fieldCount + 1
                        End If
                End Select

                ' The Extract helpers consume the separator, so without this a record ending in a
                ' separator would lose its final empty field.
                If (recordByteOffset >= csvRecord.Length) Then
                    If (csvRecord.Substring(csvRecord.Length - 1, 1) = _seperatorCharacter) Then
                        ReDim Preserve csvFields(0 To fieldCount)
                        csvFields(fieldCount) = ""
                        fieldCount = fieldCount + 1
                    End If
                End If
            End If
        End While

        If (recordEndFound = False) Then
            returnCode = 0
        End If

        Return returnCode
    End Function

    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If (_errorInfo Is Nothing) Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

End Class
