' Provides Shared helpers that convert between strings, bytes and numbers, validate text such as
' digits, hex and mail addresses, and pad, split, join or scan strings. Most helpers treat Nothing
' or other bad input by writing a warning through ApplicationLog and returning a default such as
' "", False, 0 or Nothing, rather than throwing. Some helpers are built from others: the ConvertTo
' numeric methods check text with the three-argument IsNumeric before converting,
' GetNumericsAtEndOfString uses IsNumeric and ReverseString, the justify and centre methods use
' PadExtract, and the list methods hand splitting and joining to CSVRecord. The only state kept
' between calls is the random generator held by GenerateRandomString.
Imports System.Text
Imports System.Net.Mail
Imports System.Reflection
Imports System.ComponentModel
Imports System.Security.Cryptography

''' <summary>
''' Every member is Shared, so callers use TextUtils.Method directly and no instance is needed.
''' </summary>
Public Class TextUtils

#Region " Public Shared Methods "

    ''' <summary>
    ''' Copies bytes into output up to the first zero byte, which ends the string. For a 5-byte
    ''' buffer with a zero at index 2, output gets two characters. Each byte goes through
    ''' Convert.ToChar, which turns the byte value straight into the character with that code. For
    ''' bytes 128 to 255 this can differ from ConvertByteArray2String, which uses Chr. input is only
    ''' read, never changed.
    ''' </summary>
    Public Shared Sub ConvNullTerminatedByteArray2String(ByRef input() As Byte, ByRef output As String)
        Const procedureName As String = "TextUtils.ConvNullTerminatedByteArray2String"

        Dim i As Integer = 0
        Dim result As New StringBuilder("")

        For i = 0 To input.Length - 1
            If input(i) = 0 Then
                ' null -it is not a printable character
                Exit For
            End If
            result.Append(Convert.ToChar(input(i)))
        Next
        output = result.ToString()
    End Sub

    ''' <summary>
    ''' Turns every byte into a character through ConvertAsciiCodeToCharacter. Zero bytes are not
    ''' treated as an end marker, so they show up as characters in the result.
    ''' </summary>
    Public Shared Function ConvertByteArray2String(ByRef input() As Byte) As String
        Const procedureName As String = "TextUtils.ConvertByteArray2String"

        Dim i As Integer = 0
        Dim result As New StringBuilder("")

        For i = 0 To input.Length - 1
            result.Append(ConvertAsciiCodeToCharacter(input(i)))
        Next

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Returns the text of the member's DescriptionAttribute, or the member name if it has none.
    ''' The field is looked up by the name that ToString gives, so enumConstant must be a single
    ''' declared member of its enum.
    ''' </summary>
    Public Shared Function GetEnumDescription(ByVal enumConstant As [Enum]) As String
        Const procedureName As String = "TextUtils.GetEnumDescription"

        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        
        Dim attributes() As DescriptionAttribute = _
           DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False),  _
              DescriptionAttribute())
        
        ' Only the first attribute is used; the False argument means inherited attributes are not
        ' searched.
        If attributes.Length > 0 Then
           Return attributes(0).Description.ToString()
        Else
           Return enumConstant.ToString()
        End If
    End Function
        
    ''' <summary>
    ''' Returns true if the input string contains numeric characters (0-9) only
    ''' </summary>
    Public Shared Function IsNumeric(ByVal value As String) As Boolean
        ' Checks ASCII 0-9 only. There is no trimming and no sign or decimal point, so " 12", "-1"
        ' and "1.0" all fail. Encoding.ASCII turns any non-ASCII character into "?", so such
        ' characters also fail.
        Const procedureName As String = "TextUtils.IsNumeric"

        Dim result As Boolean = True
        Dim i As Integer = 0
        Dim valueBuffer() As Byte         ' Array to hold individual characters

        ' The following will catch nulls, spaces and empty strings:
        If value Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
            result = False
        ElseIf value.Length = 0 Then
            ' Zero length, even though not null
            result = False
        Else
            ' Convert to Ascii at the character level for 
            ' comparison with acceptable characters 
            valueBuffer = System.Text.Encoding.ASCII.GetBytes(value)
            ' From data char by char until found invalid character
            Do While i < valueBuffer.Length And result
                ' Check individual character versus ascii table
                ' Chars must be 0 to 9 only
                If valueBuffer(i) < 48 Or valueBuffer(i) > 57 Then
                    ' From character 0 to character 9
                    result = False
                Else
                    i += 1
                End If
            Loop
        End If
        Return result
    End Function

    ''' <summary>
    ''' Works like the one-argument IsNumeric but also accepts a single "." when allowDecimalPoint
    ''' is True. "3.14" passes, "3.1.4" fails on the second point, and "1.5" fails when
    ''' allowDecimalPoint is False. There is no trimming and no sign handling.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal value As String, ByVal allowDecimalPoint As Boolean) As Boolean
        Const procedureName As String = "TextUtils.IsNumeric"

        Dim result As Boolean = True
        Dim i As Integer = 0
        Dim valueBuffer() As Byte   ' Array to hold individual characters
        Dim decimalPointFound As Boolean = False

        ' The following will catch nulls, spaces and empty strings:
        If value Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
            result = False
        ElseIf value.Length = 0 Then
            ' Zero length, even though not null
            result = False
        Else
            ' Convert to Ascii at the character level for 
            ' comparison with acceptable characters 
            valueBuffer = System.Text.Encoding.ASCII.GetBytes(value)
            ' From data char by char until found invalid character
            While i < valueBuffer.Length And result
                ' Check individual character versus ascii table
                ' Chars must be 0 to 9 or decimal point (46)
                If valueBuffer(i) < 48 Or valueBuffer(i) > 57 Then
                    ' Not from character 0 to character 9 - check decimal point
                    If valueBuffer(i) = 46 Then
                        ' A "." is only legal once, and only when the caller allows it;
                        ' decimalPointFound records the first one.
                        If allowDecimalPoint Then
                            If decimalPointFound Then
                                ' We've already had a decimal point - fail
                                result = False
                            Else
                                ' Set flag to indicate decimal point found
                                decimalPointFound = True
                            End If
                        Else
                            ' Decimal point not allowed
                            result = False
                        End If
                    Else
                        ' Not numeric or decimal point
                        result = False
                    End If
                End If
                ' i is moved on even after a failure. The While test on result then ends the loop
                ' on the next pass.
                i += 1
            End While
        End If

        Return result
    End Function

    ''' <summary>
    ''' This is the most lenient check and the one ConvertToInt, ConvertToLong and ConvertToDouble
    ''' rely on. Spaces at either end are trimmed, and one leading "-" is accepted when
    ''' allowNegativeValue is True. After that the same digit and single-point rules apply. "  -12.5
    ''' " passes with both flags True. "--5" fails, because only one sign is removed and the second
    ''' "-" is not a digit.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal value As String, ByVal allowDecimalPoint As Boolean, _
    ByVal allowNegativeValue As Boolean) As Boolean
        Const procedureName As String = "TextUtils.IsNumeric"

        Dim result As Boolean = True
        Dim i As Integer = 0
        Dim valueBuffer() As Byte   ' Array to hold individual characters
        Dim decimalPointFound As Boolean = False

        ' The following will catch nulls, spaces and empty strings:
        If value Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
            result = False
        Else
            ' Trimming is local to this check; callers that convert afterwards pass their own
            ' untrimmed text to the conversion.
            value = value.Trim()
            If value.Length = 0 Then
                ' Zero length, even though not null
                result = False
            Else
                ' Check for negative sign
                If (value.Substring(0, 1) = "-") And (Not allowNegativeValue) Then
                    ' A leading "-" is rejected at once when negatives are not allowed, before any
                    ' digit is examined.
                    result = False
                Else
                    ' Remove negative sign
                    If value.Substring(0, 1) = "-" Then
                        value = value.Substring(1)
                        ' A sign with no digits after it is not a number
                        If value.Length = 0 Then
                            ' A lone "-" becomes an empty string once the sign is removed. Setting
                            ' result to False here stops the loop before it starts.
                            result = False
                        End If
                    End If

                    ' Convert to Ascii at the character level for comparison with acceptable characters 
                    valueBuffer = System.Text.Encoding.ASCII.GetBytes(value)

                    'From data char by char until found invalid character
                    Do While i < valueBuffer.Length And result
                        ' Check individual character versus ascii table
                        ' Chars must be 0 to 9 or decimal point (46)
                        If valueBuffer(i) < 48 Or valueBuffer(i) > 57 Then
                            ' Not from character 0 to character 9 - check decimal point
                            If valueBuffer(i) = 46 Then
                                If allowDecimalPoint Then
                                    If decimalPointFound Then
                                        ' We've already had a decimal point - fail
                                        result = False
                                    Else
                                        ' Set flag to indicate decimal point found
                                        decimalPointFound = True
                                    End If
                                Else
                                    ' Decimal point not allowed
                                    result = False
                                End If
                            Else
                                ' Not numeric or decimal point
                                result = False
                            End If
                        End If
                        i += 1
                    Loop
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Accepts only ASCII 0-9 and uppercase A-F. "FF00" passes, but "ff00" and "1aF" fail on the
    ''' lowercase letters. There is no "0x" prefix handling and no trimming.
    ''' </summary>
    Public Shared Function IsHexadecimal(ByVal value As String) As Boolean
        Const procedureName As String = "TextUtils.IsHexadecimal"

        Dim i As Integer = 0
        Dim valueBuffer() As Byte         ' Array to hold individual characters
        Dim result As Boolean = True

        ' The following will catch nulls, spaces and empty strings:
        If value Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
            result = False
        ElseIf value.Length = 0 Then
            ' Zero length, even though not null
            result = False
        Else
            ' Convert to Ascii at the character level for comparison with acceptable characters 
            valueBuffer = System.Text.Encoding.ASCII.GetBytes(value)
            'From data char by char until found invalid character
            Do While i < valueBuffer.Length And result
                ' Check individual character versus ascii table
                ' Chars must be 0 to 9, A - F only
                Select Case valueBuffer(i)
                    ' These two empty cases are the accepted ranges; a matching byte falls through
                    ' and leaves result True.
                    Case 48 To 57     'Ascii 0 to 9
                    Case 65 To 70     'Ascii A to F
                    Case Else
                        ' Reject characters other than 0-9, A-F:
                        result = False
                End Select
                ' i always advances, and the Do While test on result ends the loop after the first
                ' rejected byte.
                i += 1
            Loop
        End If

        Return result
    End Function

    ''' <summary>
    ''' Accepts digits with at most one "." anywhere, and the point is always allowed. Unlike
    ''' IsNumeric, result starts False and is only set True when the whole scan finds nothing
    ''' invalid. An empty string is logged as a warning and returns False. There is no sign or
    ''' trimming, so "-1.5" fails.
    ''' </summary>
    Public Shared Function IsDecimalValue(ByVal value As String) As Boolean
        Const procedureName As String = "TextUtils.IsDecimalValue"

        Dim result As Boolean = False
        Dim i As Integer = 0
        Dim valueBuffer() As Byte   'Array to hold individual characters
        Dim invalidValue As Boolean = False
        Dim decimalPointFound As Boolean = False

        ' The following will catch nulls, spaces and empty strings:
        If value Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        ElseIf value.Length = 0 Then
            ' Zero length, even though not null
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length value passed")
        Else
            'Convert to Ascii at the character level for comparison with acceptable characters 
            valueBuffer = System.Text.Encoding.ASCII.GetBytes(value)

            'From data char by char until found invalid character
            While i < valueBuffer.Length And Not invalidValue
                ' Check individual character versus ascii table
                ' Chars must be 0 to 9 or decimal point (46)
                If valueBuffer(i) = 46 Then
                    ' Decimal point
                    If decimalPointFound Then
                        ' We've already had a decimal point - fail
                        invalidValue = True
                    Else
                        ' Set flag to indicate decimal point found
                        decimalPointFound = True
                    End If
                Else
                    ' A "." has already been handled in the branch above, so any other byte
                    ' outside 0-9 marks the value invalid.
                    If valueBuffer(i) < 48 Or valueBuffer(i) > 57 Then
                        ' Not from character 0 to character 9 - and not a decimal point
                        invalidValue = True
                    End If
                End If

                i += 1
            End While

            ' If no invalidities found, we have a valid decimal value
            If Not invalidValue Then
                result = True
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Pads data with spaces on the left to bufferWidth through PadExtract. It returns "" with a
    ''' warning when data is Nothing or longer than bufferWidth; data is never truncated.
    ''' </summary>
    Public Shared Function RightJustifyData(ByVal data As String, ByVal bufferWidth As Integer) As String
        Const procedureName As String = "TextUtils.RightJustifyData"

        Dim result As String = ""

        If data Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        ElseIf data.Length > bufferWidth Then
            ' The Integer lengths are passed to Concatenate, which takes String parameters, so
            ' they are converted to text implicitly.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, _
                TextUtils.Concatenate("Data length (", data.Length, ") is greater than buffer width (", bufferWidth, ")"))
        Else
            With New PadExtract()
                ' Pad left with spaces
                result = .PadString(data, PadExtract.PaddingType.RightJustifiedSpacePadded, bufferWidth)
            End With
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds one line with leftData at the start and rightData pushed to the right edge. rightData
    ''' is padded to the width left over after leftData. With width 10 and leftData "Total", the
    ''' right part is fitted into 5 columns. It returns "" with a warning if either part is Nothing
    ''' or the two together exceed bufferWidth.
    ''' </summary>
    Public Shared Function LeftRightJustifyData(ByVal leftData As String, ByVal rightData As String, ByVal bufferWidth As Integer) As String
        Const procedureName As String = "TextUtils.LeftRightJustifyData"

        Dim result As String = ""

        If leftData Is Nothing Or rightData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        ElseIf leftData.Length + rightData.Length > bufferWidth Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, _
                TextUtils.Concatenate("(Left+Right) Data length (", leftData.Length + rightData.Length, ") is greater than buffer width (", bufferWidth, ")"))
        Else
            With New PadExtract()
                ' Pad left with spaces
                rightData = .PadString(rightData, PadExtract.PaddingType.RightJustifiedSpacePadded, bufferWidth - leftData.Length)
            End With

            ' The left part is not padded, so the total width equals bufferWidth only because
            ' rightData was padded to the remainder.
            result = Concatenate(leftData, rightData)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Centres text in width columns with spaces. Text that is as long as width or longer is cut to
    ''' the first width characters. Nothing returns "" after a warning.
    ''' </summary>
    Public Shared Function CentreText(ByVal text As String, ByVal width As Integer) As String
        Const procedureName As String = "TextUtils.CentreText"

        Dim result As New StringBuilder("")
        Dim remainingAreaToPad As Integer
        Dim centreBuffer As String = ""

        If text Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        ElseIf text.Length >= width Then
            ' Text length is equal to or exceeds width - truncate to width length
            result.Append(text.Substring(0, width))
        Else
            ' Pre-pend and append spaces to centre text field
            remainingAreaToPad = width - text.Length
            ' When the padding is odd, the extra space goes in front. For "abc" in width 8, the
            ' padding is 5, so centreBuffer holds 2 spaces and the result is " " + "  " + "abc" +
            ' "  ", 8 characters.
            With New PadExtract()
                ' The halves are computed with "/", which gives a Double. ConvertToInt turns it
                ' back to a whole number through its String parameter, so an exact half like 2.0
                ' becomes 2.
                Select Case remainingAreaToPad Mod 2
                    Case 0
                        ' Equal number of spaces before and after text
                        centreBuffer = .PadString("", PadExtract.PaddingType.LeftJustifiedSpacePadded, _
                            ConvertToInt(remainingAreaToPad / 2))

                        ' The same buffer is appended on both sides, so the two sides are equal in
                        ' the even case.
                        result.Append(centreBuffer)
                        result.Append(text)
                        result.Append(centreBuffer)
                    Case Else
                        ' One more space before text than after
                        centreBuffer = .PadString("", PadExtract.PaddingType.LeftJustifiedSpacePadded, _
                            ConvertToInt((remainingAreaToPad - 1) / 2))

                        result.Append(" ")
                        result.Append(centreBuffer)
                        result.Append(text)
                        result.Append(centreBuffer)
                End Select
            End With
        End If

        Return result.ToString()
    End Function
                            
    ''' <summary>
    ''' Splits valueList into fields on fieldSeparator, then splits each field on valueSeparator
    ''' into a name and a value. With ";" and "=", the text "b=2;a=1" yields a SortedList ordered by
    ''' key: a→1, b→2. Both separators must be single characters, because the two-argument overload
    ''' passes them to Convert.ToChar.
    ''' </summary>
    Public Shared Function BreakoutListOfFieldValues(ByVal valueList As String, _
    ByVal fieldSeparator As String, ByVal valueSeparator As String) As SortedList

        Const procedureName As String = "TextUtils.BreakoutListOfFieldValues"

        Dim result As New SortedList
        Dim fieldList() As String
        Dim i As Integer
        Dim fieldValue() As String

        ' Break out field list into individual fields:
        fieldList = TextUtils.BreakoutListOfFieldValues(valueList, fieldSeparator)

        ' Now break each field into name / value pair:
        For i = 0 To fieldList.Length - 1
            ' The same splitter is reused for the inner split, so a value that contains
            ' valueSeparator gives more than two parts and is rejected below.
            fieldValue = TextUtils.BreakoutListOfFieldValues( _
                fieldList(i), valueSeparator)

            ' Only exact name/value pairs are kept; any other field is logged and skipped. A
            ' repeated name makes SortedList.Add throw, and that exception is not caught here.
            If fieldValue.Length = 2 Then
                ' Add items to sorted list:
                result.Add(fieldValue(0), fieldValue(1))
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, _
                    "Incorrect format for breakout field [" & fieldList(i).ToString & "]")
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Splits valueList on a single-character separator through CSVRecord. The returned array is
    ''' whatever BreakOutFields leaves in result. For Nothing or "" it is the empty array created by
    ''' ReDim, never Nothing. Convert.ToChar throws if separator is Nothing or not exactly one
    ''' character long.
    ''' </summary>
    Public Shared Function BreakoutListOfFieldValues(ByVal valueList As String, _
    ByVal separator As String) As String()
        Const procedureName As String = "TextUtils.BreakoutListOfFieldValues"

        Dim result() As String


        ' ReDim to -1 makes a zero-length array, so callers can read Length without a Nothing
        ' check.
        ReDim result(-1)

        ' The following will catch nulls, spaces and empty strings:
        If valueList Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        ElseIf valueList.Length = 0 Then
            ' Zero length, even though not null
        Else
            If valueList.Length > 0 Then
                Dim recordLength As Integer

                ' The False argument and recordLength are CSVRecord's own inputs and outputs;
                ' recordLength is not used after the call.
                With New CSVRecord(False, Convert.ToChar(separator))
                    .BreakOutFields(result, recordLength, valueList)
                End With
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' The reverse of the two-argument BreakoutListOfFieldValues: it joins valueList into one
    ''' string through CSVRecord.BuildPacket using a single-character separator. It returns "" for
    ''' Nothing or an empty array.
    ''' </summary>
    Public Shared Function BuildListOfFieldValues(ByVal valueList() As String, _
    ByVal separator As String) As String
        Const procedureName As String = "TextUtils.BuildListOfFieldValues"

        Dim result As String = ""


        ' The following will catch nulls, spaces and empty strings:
        If valueList Is Nothing Or separator Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        ElseIf valueList.Length = 0 Then
            ' Zero length, even though not null
        Else
            If valueList.Length > 0 Then
                With New CSVRecord(False, Convert.ToChar(separator))
                    .BuildPacket(valueList, valueList.Length, result)
                End With
            End If
        End If

        Return result
    End Function
    
    ''' <summary>
    ''' Returns the text after the first character whose code equals findCharacter, or "" when the
    ''' character is missing or is the last character. Codes come from GetAsciiCode, so
    ''' findCharacter must use the same Asc numbering.
    ''' </summary>
    Public Shared Function GetValueAfterCharacter(ByVal inputData As String, _
    ByVal findCharacter As Integer) As String
        Const procedureName As String = "TextUtils.GetValueAfterCharacter"

        Dim result As String = ""
        Dim foundCharacter As Integer = -1
        Dim i As Integer = 0

        If inputData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            ' foundCharacter stays -1 until a match is found; this also ends the loop, so only the
            ' first occurrence counts.
            Do While i < inputData.Length And foundCharacter = -1
                If GetAsciiCode(inputData.Substring(i, 1)) = findCharacter Then
                    foundCharacter = i
                End If
                i += 1
            Loop

            If foundCharacter > -1 Then
                ' If the match is the last character, result stays "" rather than calling
                ' Substring past the end.
                If foundCharacter + 1 < inputData.Length Then
                    ' Extract value from after character
                    result = inputData.Substring(foundCharacter + 1)
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' The same with the character given as text, e.g. "=".
    ''' </summary>
    Public Shared Function GetValueAfterCharacter(ByVal inputData As String, ByVal findCharacter As String) As String
        ' Converts findCharacter with Asc, the same function GetAsciiCode uses, so both overloads
        ' match characters the same way. ("key=value", "=") gives "value", and ("a=b=c", "=")
        ' gives "b=c".
        Return GetValueAfterCharacter(inputData, Asc(findCharacter))
    End Function

    ''' <summary>
    ''' Converts each string through ConvertToInt, so any entry that is not numeric, or is too large
    ''' for an Integer, becomes 0 rather than throwing. The output has the same length as the input.
    ''' Nothing gives a one-element array holding 0, because result is declared with upper bound 0.
    ''' </summary>
    Public Shared Function ConvertStringArrayToIntegerArray( _
    ByRef input() As String) As Integer()
        Const procedureName As String = "TextUtils.ConvertStringArrayToIntegerArray"

        Dim i As Integer = 0
        Dim result(0) As Integer

        If input Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            ReDim result(input.Length - 1)
            For i = 0 To input.Length - 1
                ' Note that if any non-numeric values are encountered,
                ' a zero value is inserted in the array:
                result(i) = ConvertToInt(input(i))
            Next
        End If

        Return result
    End Function                                                                            

    ''' <summary>
    ''' Moves offset forward past a run of characters whose code equals skipCharacter, starting at
    ''' the current offset, and stops at the first other character or the end. Skipping the code of
    ''' a space moves offset from 0 to 3 for "   abc". An offset already at or past the end is left
    ''' unchanged.
    ''' </summary>
    Public Shared Sub SkipCharacter(ByVal inputData As String, ByVal skipCharacter As Integer, _
    ByRef offset As Integer)
        Const procedureName As String = "TextUtils.SkipCharacter"

        Dim nextChar As Integer
        Dim stopSkip As Boolean = False

        If inputData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If inputData.Length = 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length value(s) passed")
            Else
                Do While Not stopSkip And offset < inputData.Length
                    nextChar = GetAsciiCode(inputData.Substring(offset, 1))
                    If nextChar <> skipCharacter Then
                        stopSkip = True
                    Else
                        offset += 1
                    End If
                Loop

            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the Asc code of the first character only, and 0 for Nothing or "". The rest of the
    ''' string is ignored, so "AB" gives the same code as "A".
    ''' </summary>
    Public Shared Function GetAsciiCode(ByVal inputCharacter As String) As Integer
        Const procedureName As String = "TextUtils.GetAsciiCode"

        Dim result As Integer = 0

        If inputCharacter Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If inputCharacter.Length = 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length value(s) passed")
            Else
                If inputCharacter.Length > 0 Then
                    result = Asc(inputCharacter.Substring(0, 1))
                End If
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Chr maps the byte through the system's ANSI code page. Values 0-127 give the matching ASCII
    ''' character.
    ''' </summary>
    Public Shared Function ConvertAsciiCodeToCharacter(ByVal asciiCode As Byte) As Char
        Return Chr(asciiCode)
    End Function

    ''' <summary>
    ''' Decodes byteArray as UTF-8. Any exception, such as the one for a Nothing array, is logged
    ''' and String.Empty is returned.
    ''' </summary>
    Public Shared Function ConvertByteArrayToUTF8String(byteArray As Byte()) As String
        Const procedureName As String = "TextUtils.ConvertByteArrayToUTF8String"

        Try
            Return Encoding.UTF8.GetString(byteArray)
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Concatenate strings
    ''' </summary>
    Public Shared Function Concatenate(ByVal string1 As String, ByVal string2 As String, _
    Optional ByVal string3 As String = "", Optional ByVal string4 As String = "", _
    Optional ByVal string5 As String = "", Optional ByVal string6 As String = "", _
    Optional ByVal string7 As String = "", Optional ByVal string8 As String = "", _
    Optional ByVal string9 As String = "", Optional ByVal string10 As String = "", _
    Optional ByVal string11 As String = "", Optional ByVal string12 As String = "", _
    Optional ByVal string13 As String = "", Optional ByVal string14 As String = "", _
    Optional ByVal string15 As String = "", Optional ByVal string16 As String = "") As String
        ' Joins up to 16 strings in order. Only the first two are required and checked for
        ' Nothing; if either is Nothing the result is "" after a warning. Callers often pass
        ' numbers, which are converted to text implicitly.
        Const procedureName As String = "TextUtils.Concatenate"

        Dim result As New StringBuilder("")

        If string1 Is Nothing Or string2 Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            result.Append(string1)
            result.Append(string2)
            result.Append(string3)
            result.Append(string4)
            result.Append(string5)
            result.Append(string6)
            result.Append(string7)
            result.Append(string8)
            result.Append(string9)
            result.Append(string10)
            result.Append(string11)
            result.Append(string12)
            result.Append(string13)
            result.Append(string14)
            result.Append(string15)
            result.Append(string16)
        End If

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Adds a space after every interval characters, including after the last group when the length
    ''' is an exact multiple. "ABCDEFGH" with interval 4 becomes "ABCD EFGH ", and "ABCDE" with 2
    ''' becomes "AB CD E". Nothing or an interval below 1 returns "" after a warning.
    ''' </summary>
    Public Shared Function InsertSpaceCharacters(ByVal inputData As String, ByVal interval As Integer) As String
        Const procedureName As String = "TextUtils.InsertSpaceCharacters"

        Dim result As New StringBuilder("")
        Dim i As Integer

        If inputData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If interval <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, _
                    TextUtils.Concatenate("Interval value must be greater than 0 (", interval, ")"))
            Else
                For i = 1 To inputData.Length
                    result.Append(inputData.Substring(i - 1, 1))
                    If i Mod interval = 0 Then
                        result.Append(" ")
                    End If
                Next
            End If
        End If

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Uses "." as the separator.
    ''' </summary>
    Public Shared Function FormaAmount(ByVal amount As String, ByVal exponent As Integer) As String
        Return FormaAmount(amount, exponent, ".")
    End Function

    ''' <summary>
    ''' Treats amount as a string of minor-unit digits and inserts separator exponent places from
    ''' the right. ("12345", 2) gives "123.45" and ("5", 2) gives "0.05". exponent must be 0 to 3;
    ''' otherwise, and for Nothing or "", the result is "". The digits themselves are not checked.
    ''' </summary>
    Public Shared Function FormaAmount(ByVal amount As String, ByVal exponent As Integer, _
    ByVal separator As String) As String
        Const procedureName As String = "TextUtils.FormaAmount"

        Dim result As New StringBuilder("")

        If amount Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If exponent < 0 Or exponent > 3 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, _
                    TextUtils.Concatenate("Exponent valueis invalid (", exponent, ")"))
            Else
                If amount.Length > 0 Then
                    ' Zero-padding to exponent + 1 characters guarantees at least one digit before
                    ' the separator. "5" becomes "005", so the split gives "0" and "05".
                    If amount.Length <= exponent Then
                        ' Left-pad with zeros to ensure there are enough digits for the exponent
                        amount = amount.PadLeft(exponent + 1, Convert.ToChar(48))
                    End If

                    Select Case exponent
                        Case 0
                            ' No digits to right of separator
                            result.Append(amount)
                        Case 1
                            result.Append(TextUtils.Concatenate(amount.Substring(0, amount.Length - 1), _
                                separator, amount.Substring(amount.Length - 1, 1)))
                        Case 2
                            result.Append(TextUtils.Concatenate(amount.Substring(0, amount.Length - 2), _
                                separator, amount.Substring(amount.Length - 2, 2)))
                        Case 3
                            result.Append(TextUtils.Concatenate(amount.Substring(0, amount.Length - 3), _
                                separator, amount.Substring(amount.Length - 3, 3)))
                    End Select
                End If
            End If
        End If

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Maps Nothing to "" and returns any other string as it is.
    ''' </summary>
    Public Shared Function ConvertNothingToString(ByVal inputValue As String) As String
        Dim result As String = ""
        
        If inputValue Is Nothing Then
            result = ""
        Else
            result = inputValue
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns 0 for Nothing, "", text that is not numeric, or any value the conversion rejects.
    ''' The empty Catch turns overflow or format errors into 0. Text passes the lenient IsNumeric
    ''' check, so a decimal such as "12.5" reaches CType, which converts it with the VB rounding
    ''' rules rather than rejecting it.
    ''' </summary>
    Public Shared Function ConvertToInt(ByVal inputValue As String) As Integer
        Dim result As Integer = 0

        Try

            If (Not inputValue Is Nothing) AndAlso (inputValue.Length > 0) Then
                If IsNumeric(inputValue, True, True) Then
                    result = CType(inputValue, Integer)
                End If
            End If

        Catch ex As Exception

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same rules as ConvertToInt but with a Long result, so larger whole numbers fit before
    ''' overflow makes it return 0.
    ''' </summary>
    Public Shared Function ConvertToLong(ByVal inputValue As String) As Long
        Dim result As Long = 0

        Try

            If (Not inputValue Is Nothing) AndAlso (inputValue.Length > 0) Then
                If IsNumeric(inputValue, True, True) Then
                    result = CType(inputValue, Long)
                End If
            End If

        Catch ex As Exception

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes every "," before checking and converting, so "1,234.5" becomes "1234.5" and then
    ''' 1234.5. With Nothing, the Replace call throws, and the empty Catch returns 0. Any text that
    ''' fails the check or the conversion also gives 0.
    ''' </summary>
    Public Shared Function ConvertToDouble(ByVal inputValue As String) As Double
        Dim result As Double = 0

        Try
            inputValue = inputValue.Replace(",", "")
            If (Not inputValue Is Nothing) AndAlso (inputValue.Length > 0) Then
                If IsNumeric(inputValue, True, True) Then
                    result = CType(inputValue, Double)
                End If
            End If

        Catch ex As Exception

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Parses with the given culture. Any failure in the check or in Double.Parse leaves the result
    ''' at 0 because of the empty Catch.
    ''' </summary>
    Public Shared Function ConvertToDouble(ByVal inputValue As String, ByVal cultureInfo As System.Globalization.CultureInfo, ByVal separator As String) As Double
        Dim result As Double = 0

        Try
            If (Not inputValue Is Nothing) AndAlso (inputValue.Length > 0) Then
                ' The separator is removed only for the digit check. Double.Parse receives the
                ' original text and uses cultureInfo. For the check, the culture's decimal mark is
                ' read as ".", so "1.234,5" with separator "." passes when that mark is ",".
                If IsNumeric(inputValue.Replace(separator, "").Replace( _
                    System.Globalization.NumberFormatInfo.GetInstance(cultureInfo).NumberDecimalSeparator, "."), True, True) Then
                    result = Double.Parse(inputValue, cultureInfo)
                End If
            End If

        Catch ex As Exception

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Splits on the space character only; runs of spaces are collapsed and tabs or other
    ''' whitespace stay inside words. "  a  bc " gives {"a", "bc"}. For Nothing, "" or a string of
    ''' only spaces the result is Nothing rather than an empty array.
    ''' </summary>
    Public Shared Function ConvertToWordArray(ByVal inputValue As String) As String()
        Const procedureName As String = "TextUtils.ConvertToWordArray"

        Dim result() As String = Nothing
        Dim outputBuffer As New StringBuilder("")

        If inputValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            Dim index As Integer = 0
            Dim resultIndex As Integer = 0

            For index = 0 To inputValue.Length() - 1
                If inputValue.Substring(index, 1) = " " Then
                    If (outputBuffer.Length > 0) Then
                        ' The array grows by one slot for each finished word.
                        ReDim Preserve result(resultIndex)
                        result(resultIndex) = outputBuffer.ToString()
                        resultIndex += 1
                        outputBuffer = New StringBuilder("")
                    Else
                        'Do nothing. Ignore the space.
                    End If
                Else
                    outputBuffer.Append(inputValue.Substring(index, 1))
                End If
            Next

            ' The last word has no space after it, so it is flushed here once the loop ends.
            If (outputBuffer.Length > 0) Then
                ReDim Preserve result(resultIndex)
                result(resultIndex) = outputBuffer.ToString()
                resultIndex += 1
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds one byte per character from GetAsciiCode, which uses Asc. The Integer code is
    ''' narrowed to Byte, so a character whose code is above 255 raises an overflow. It returns
    ''' Nothing for Nothing or "".
    ''' </summary>
    Public Shared Function GetByteArray(ByVal inputData As String) As Byte()
        Const procedureName As String = "TextUtils.GetByteArray"

        Dim result() As Byte = Nothing

        If inputData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If inputData.Length = 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Empty string passed")
            Else
                Dim i As Integer = 0

                ReDim result(inputData.Length - 1)
                For i = 0 To inputData.Length - 1
                    result(i) = GetAsciiCode(inputData.Substring(i, 1))
                Next
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Unlike GetByteArray, characters outside ASCII take several bytes, so the array can be longer
    ''' than the string. It returns Nothing for Nothing or "".
    ''' </summary>
    Public Shared Function GetUtf8ByteArray(ByVal inputData As String) As Byte()
        Const procedureName As String = "TextUtils.GetUtf8ByteArray"

        Dim result() As Byte = Nothing

        If inputData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If inputData.Length = 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length value(s) passed")
            Else
                result = System.Text.Encoding.UTF8.GetBytes(inputData)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Counts bytes equal to countCharacter in the ASCII form of inputValue. Non-ASCII characters
    ''' become "?" in that form, so counting the code of "?" includes them too. lastInstanceIndex
    ''' returns the position of the last counted match, or -1 if there is none. It is left unchanged
    ''' when inputValue is Nothing.
    ''' </summary>
    Public Shared Function GetCharacterCount(ByVal inputValue As String, _
    ByVal countCharacter As Byte, ByRef lastInstanceIndex As Integer, _
    Optional ByVal stopAtThisInstance As Integer = 0) As Integer
        Const procedureName As String = "TextUtils.GetCharacterCount"

        Dim result As Integer = 0
        Dim index As Integer = 0

        If inputValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            Dim inputBuffer As Byte() = System.Text.Encoding.ASCII.GetBytes(inputValue)

            index = 0
            lastInstanceIndex = -1
            While index < inputBuffer.Length()
                If inputBuffer(index) = countCharacter Then
                    result += 1
                    lastInstanceIndex = index
                End If

                ' When stopAtThisInstance is positive, the scan stops as soon as that many matches
                ' are counted, so lastInstanceIndex then gives the position of the Nth match. For
                ' "a,b,c,d", counting "," with stop 2 gives 2 and index 3.
                If stopAtThisInstance > 0 AndAlso result = stopAtThisInstance Then
                    Exit While
                End If
                index += 1
            End While
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the run of ASCII digits at the end of the string. "INV0042" gives "0042", and "ABC"
    ''' or "" gives "". Digits are gathered from the end backwards and then reversed back into their
    ''' original order.
    ''' </summary>
    Public Shared Function GetNumericsAtEndOfString(ByVal inputBuffer As String) As String
        Const procedureName As String = "TextUtils.GetNumericsAtEndOfString"

        Dim result As New StringBuilder("")

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If inputBuffer.Length > 0 Then
                Dim index As Integer = inputBuffer.Length
                Dim stopFlag As Boolean = False

                Do While index > 0 And Not stopFlag
                    ' Each single character goes through the one-argument IsNumeric, which accepts
                    ' only 0-9.
                    If IsNumeric(inputBuffer.Substring(index - 1, 1)) Then
                        result.Append(inputBuffer.Substring(index - 1, 1))
                    Else
                        stopFlag = True
                    End If
                    index -= 1
                Loop
            End If
        End If

        Return ReverseString(result.ToString())
    End Function

    ''' <summary>
    ''' Reverses the string one UTF-16 character at a time; Nothing returns "" after a warning.
    ''' </summary>
    Public Shared Function ReverseString(ByVal inputBuffer As String) As String
        Const procedureName As String = "TextUtils.ReverseString"

        Dim result As New StringBuilder("")

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            Dim index As Integer = inputBuffer.Length - 1

            Do While Not (index < 0)
                result.Append(inputBuffer.Substring(index, 1))
                index -= 1
            Loop
        End If

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Cuts buffer into pieces of subStringLength characters, with a shorter last piece if needed.
    ''' "ABCDEFG" with 3 gives {"ABC", "DEF", "G"}. It returns Nothing for Nothing, "" or a length
    ''' below 1.
    ''' </summary>
    Public Shared Function SplitString(ByVal buffer As String, ByVal subStringLength As Integer) As String()
        Const procedureName As String = "TextUtils.SplitString"

        Dim result() As String = Nothing

        If buffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        ElseIf (buffer.Length > 0 And subStringLength > 0) Then
            Dim index As Integer = 0
            Dim resultIndex As Integer = 0
            Dim resultBufferCount As Integer = 0
            Dim resultBuffer As New StringBuilder("")

            For index = 0 To buffer.Length - 1
                ' A piece is only stored when the next character arrives and the buffer is already
                ' full, so the last piece is stored after the loop.
                If resultBufferCount < subStringLength Then
                    resultBuffer.Append(buffer.Substring(index, 1))
                    resultBufferCount += 1
                Else
                    ReDim Preserve result(resultIndex)
                    result(resultIndex) = resultBuffer.ToString()
                    resultIndex += 1
                    resultBuffer = New StringBuilder("")
                    resultBuffer.Append(buffer.Substring(index, 1))
                    resultBufferCount = 1
                End If
            Next

            If resultBuffer.Length > 0 Then
                ReDim Preserve result(resultIndex)
                result(resultIndex) = resultBuffer.ToString()
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads from startPosition up to the first character whose code is terminateCharacter. It
    ''' returns the text before it and leaves startPosition just past the terminator, so repeated
    ''' calls step through the fields. For "ab;cd" from 0 with the code of ";", it returns "ab" with
    ''' startPosition 3. The next call returns "cd" with startPosition 5.
    ''' </summary>
    Public Shared Function ExtractUpToSpecifiedCharacter(ByVal inputBuffer As String, _
    ByRef startPosition As Integer, ByVal terminateCharacter As Short) As String
        Const procedureName As String = "TextUtils.ExtractUpToSpecifiedCharacter"

        Dim result As New StringBuilder("")

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            ' A start outside the string returns "" and leaves startPosition unchanged, which lets
            ' a caller's loop end once the position reaches the length.
            If startPosition < 0 Or startPosition > inputBuffer.Length - 1 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, _
                    "StartPosition is out of bounds (<0 or > inputBuffer length)")
            Else
                Dim stopFlag As Boolean = False

                Do While startPosition < inputBuffer.Length And Not stopFlag
                    If inputBuffer.Substring(startPosition, 1) <> _
                        Convert.ToChar(terminateCharacter) Then
                        result.Append(inputBuffer.Substring(startPosition, 1))
                    Else
                        stopFlag = True
                    End If
                    startPosition += 1
                Loop
            End If
        End If

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Reads ASCII digits from startPosition. The first non-digit ends the read and is consumed as
    ''' well. "123abc" from 0 returns "123" and leaves startPosition at 4, past the "a". The default
    ''' of 0 applies when no position is passed, and then the caller does not see the updated value.
    ''' </summary>
    Public Shared Function ExtractUpToNonNumericChar(ByVal inputBuffer As String, _
    Optional ByRef startPosition As Integer = 0) As String
        Const procedureName As String = "TextUtils.ExtractUpToNonNumericChar"

        Dim result As New StringBuilder("")

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If startPosition < 0 Or startPosition > inputBuffer.Length - 1 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, _
                    "StartPosition is out of bounds (<0 or > inputBuffer length)")
            Else
                Dim stopFlag As Boolean = False

                Do While startPosition < inputBuffer.Length And Not stopFlag
                    If IsNumeric(inputBuffer.Substring(startPosition, 1)) Then
                        result.Append(inputBuffer.Substring(startPosition, 1))
                    Else
                        stopFlag = True
                    End If
                    startPosition += 1
                Loop
            End If
        End If

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Searches array from the start and stops at the first match. When caseSensitive is False,
    ''' both sides are compared after ToUpper, which is called on each element, so elements must not
    ''' be Nothing in that mode. An empty array gives False.
    ''' </summary>
    Public Shared Function IsValueInStringArray(ByRef array() As String, _
    ByVal searchValue As String, ByVal caseSensitive As Boolean) As Boolean
        Const procedureName As String = "TextUtils.IsValueInStringArray"

        Dim result As Boolean = False

        If array Is Nothing Or searchValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            Dim index As Integer = 0

            Do While result = False And index < array.Length
                If caseSensitive = False Then
                    If array(index).ToUpper() = searchValue.ToUpper() Then
                        result = True
                    End If
                Else
                    If array(index) = searchValue Then
                        result = True
                    End If
                End If

                index += 1
            Loop
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes one pair of double quotes only when the string both starts and ends with one.
    ''' "\"abc\"" becomes "abc" and "\"abc" is returned unchanged. A string that is just two quotes
    ''' becomes "". A single character is returned as it is, and Nothing or "" gives "".
    ''' </summary>
    Public Shared Function RemoveEnclosingDoubleQuotes(ByVal inputBuffer As String) As String
        Const procedureName As String = "TextUtils.RemoveEnclosingDoubleQuotes"

        Dim result As String = ""

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If inputBuffer.Length > 0 Then
                If inputBuffer.Length < 2 Then
                    result = inputBuffer
                Else
                    If inputBuffer.Substring(0, 1) = Convert.ToChar(CShort(34)) AndAlso _
                        inputBuffer.Substring(inputBuffer.Length - 1, 1) = Convert.ToChar(CShort(34)) Then
                        result = inputBuffer.Substring(1, inputBuffer.Length - 2)
                    Else
                        result = inputBuffer
                    End If
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds a string of stringLength characters drawn from charPool using the cryptographic
    ''' RandomNumberGenerator. The length must be 0 to 10000; otherwise the result is "" after a
    ''' warning.
    ''' </summary>
    Public Shared Function GenerateRandomString(ByVal stringLength As Integer) As String
        Const procedureName As String = "TextUtils.GenerateRandomString"

        Dim result As New StringBuilder("")

        If stringLength < 0 Or stringLength > 10000 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, _
                TextUtils.Concatenate("Invalid stringlength value passed [", stringLength, "]"))
        Else
            ' The pool has 59 characters and leaves out O, o and 0.
            Dim charPool As String = "ABCDEFGHIJKLMNPQRSTUVWXYZabcdefghijklmnpqrstuvwxyz123456789"
            ' Static keeps one generator for all calls instead of creating one per call.
            Static generator As RandomNumberGenerator = RandomNumberGenerator.Create()
            Dim randomBytes(3) As Byte
            Dim i As Integer

            For i = 0 To stringLength - 1
                generator.GetBytes(randomBytes)
                ' Four random bytes form a UInt32, and the remainder after dividing by the pool
                ' length picks the index, always from 0 to 58.
                result.Append(charPool.Substring(CInt(BitConverter.ToUInt32(randomBytes, 0) Mod CUInt(charPool.Length)), 1))
            Next
        End If

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Joins the lines with AsciiCharacter.LfCr between them and none after the last. An empty
    ''' array gives "", and a single line is returned without a terminator.
    ''' </summary>
    Public Shared Function StringArrayToCrLfString(ByVal input() As String) As String
        Const procedureName As String = "TextUtils.StringArrayToCrLfString"

        Dim result As New StringBuilder("")
        Dim i As Integer = 0

        If input Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            For i = 0 To input.Length - 1
                result.Append(input(i))

                ' Don't add terminator of last line
                If i < input.Length - 1 Then
                    result.Append(AsciiCharacter.LfCr)
                End If
            Next
        End If

        Return result.ToString()
    End Function

    Public Shared Function IsValidEmailFormat(ByVal emailAddress As String) As Boolean
        Const procedureName As String = "TextUtils.IsValidEmailFormat"

        Dim result As Boolean = False

        If emailAddress Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            Dim address As MailAddress
            Try
                address = New MailAddress(emailAddress)
                result = True
            Catch
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                    TextUtils.Concatenate("Email address is invalid [", emailAddress, "]"))
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns True only if every address passes the single-address check, and stops at the first
    ''' failure. An empty array counts as valid and returns True; Nothing returns False after a
    ''' warning.
    ''' </summary>
    Public Shared Function IsValidEmailFormat(ByVal emailAddress() As String) As Boolean
        Const procedureName As String = "TextUtils.IsValidEmailFormat"

        Dim result As Boolean = False
        Dim i As Integer = 0

        Dim validationError As Boolean = False

        If emailAddress Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
        Else
            If emailAddress.Length = 0 Then
                result = True
            Else
                Do While i < emailAddress.Length And Not validationError
                    validationError = Not IsValidEmailFormat(emailAddress(i))
                    i += 1
                Loop

                result = Not validationError
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Inserts a decimal point to the given string, in the given position
    ''' </summary>
    ''' <param name="str">The value e.g. 350</param>
    ''' <param name="precision">Decimal precision</param>
    ''' <returns>e.g. 3.50</returns>
    ''' <remarks>e.g str="350",precision=2 result = 3.50</remarks>
    Public Shared Function InsertDecimal(ByVal str As String, ByVal precision As Integer) As String
        ' Pads on the left to at least precision digits, then inserts "." precision places from
        ' the right. ("350", 2) gives "3.50". ("5", 2) gives ".05" with no leading zero, unlike
        ' FormaAmount, and precision 0 gives "350.".
        Dim result As String = str.PadLeft(precision, "0"c)
        Return result.Insert(result.Length - precision, ".")
    End Function

    ''' <summary>
    ''' Formats an empty string to nothing
    ''' </summary>
    Public Shared Function FormatEmptyStringToNothing(ByVal str As String) As String
        ' Both Nothing and "" give Nothing, and any other string is returned unchanged.
        Return If(String.IsNullOrEmpty(str), Nothing, str)
    End Function

#End Region

End Class
