''' <summary>
''' Converts between byte arrays, character strings and hexadecimal strings, returning 0 on success
''' and 1 on failure with the error logged through ApplicationLog. The encoders split each byte into
''' its high and low four bits and write each as a digit or an uppercase letter. The decoders take
''' the input two characters at a time and hand each pair to the private ConvertHexValueToByte. They
''' catch the InvalidCastException that pair conversion raises on an unreadable character, so a bad
''' digit ends the call with 1 rather than an exception.
''' </summary>
Public Class Hex
#Region "Class level variables"
    ''' <summary>
    ''' Passed to every ApplicationLog.Log call in the class and read back only through
    ''' ErrorInformation.
    ''' </summary>
    Private _errorInfo As ErrorInfo
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Turns a two-character pair into one byte: the first character gives the high four bits and
    ''' the second the low four, so "3C" gives 3*16 + 12 = 60. Only uppercase A to F are matched by
    ''' the Select cases; any other character goes to CByte, which reads 0 to 9 and throws
    ''' InvalidCastException on non-numeric text such as "a" or "G". Nothing or a wrong length is
    ''' logged and returns 0.
    ''' </summary>
    Private Function ConvertHexValueToByte(ByVal inputHexadecimal As String) As Byte
        Dim oneByte As Byte = 0
        Dim leftByte As Byte = 0
        Dim rightByte As Byte = 0

        If inputHexadecimal Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf inputHexadecimal.Length <> 2 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Input hexadecimal value (", inputHexadecimal, ") is invalid", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else
            Select Case inputHexadecimal.Substring(0, 1)
                Case "F"
                    leftByte = 240
                Case "E"
                    leftByte = 224
                Case "D"
                    leftByte = 208
                Case "C"
                    leftByte = 192
                Case "B"
                    leftByte = 176
                Case "A"
                    leftByte = 160
                Case Else
                    ' CByte reads the character as a decimal number, and multiplying by 16 moves
                    ' it into the high nibble, so "7" becomes 112.
                    leftByte = CByte(inputHexadecimal.Substring(0, 1)) * 16
            End Select

            Select Case inputHexadecimal.Substring(1, 1)
                Case "F"
                    rightByte = 15
                Case "E"
                    rightByte = 14
                Case "D"
                    rightByte = 13
                Case "C"
                    rightByte = 12
                Case "B"
                    rightByte = 11
                Case "A"
                    rightByte = 10
                Case Else
                    rightByte = CByte(inputHexadecimal.Substring(1, 1))
            End Select

            oneByte = leftByte + rightByte
        End If

        Return oneByte
    End Function
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Writes two uppercase hex digits per byte, high nibble first, so {167, 5} gives "A705"; with
    ''' singleByte set only each low nibble is written, so the same array gives "75". An empty array
    ''' logs, returns 1 and leaves outputHexadecimal as it was.
    ''' </summary>
    Public Function ConvertByteArrayToHexString(ByRef inputBytes() As Byte, ByRef outputHexadecimal As String, Optional ByVal singleByte As Boolean = False) As Integer
        Dim ret As Integer = 1
        Dim higherNibble As Byte = 0
        Dim lowerNibble As Byte = 0
        Dim index As Integer = 0
        Dim outputBuffer As New Text.StringBuilder("")

        If inputBytes.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Empty byte array passed", 0, _errorInfo, -1)
        Else
            For index = 0 To inputBytes.Length - 1
                ' Masking with 240 keeps the top four bits, a multiple of 16, so the division is
                ' exact: 167 And 240 = 160, and 160 / 16 = 10.
                higherNibble = (inputBytes(index) And 240) / 16
                lowerNibble = inputBytes(index) And 15

                If Not singleByte Then
                    If higherNibble < 10 Then
                        ' Appending a Byte writes its decimal form, which for 0 to 9 is the single
                        ' matching hex digit.
                        outputBuffer.Append(higherNibble)
                    ElseIf higherNibble = 10 Then
                        outputBuffer.Append("A")
                    ElseIf higherNibble = 11 Then
                        outputBuffer.Append("B")
                    ElseIf higherNibble = 12 Then
                        outputBuffer.Append("C")
                    ElseIf higherNibble = 13 Then
                        outputBuffer.Append("D")
                    ElseIf higherNibble = 14 Then
                        outputBuffer.Append("E")
                    Else
                        ' Only 15 reaches this branch, because a four-bit value is at most 15.
                        outputBuffer.Append("F")
                    End If
                End If

                If lowerNibble < 10 Then
                    outputBuffer.Append(lowerNibble)
                ElseIf lowerNibble = 10 Then
                    outputBuffer.Append("A")
                ElseIf lowerNibble = 11 Then
                    outputBuffer.Append("B")
                ElseIf lowerNibble = 12 Then
                    outputBuffer.Append("C")
                ElseIf lowerNibble = 13 Then
                    outputBuffer.Append("D")
                ElseIf lowerNibble = 14 Then
                    outputBuffer.Append("E")
                Else
                    outputBuffer.Append("F")
                End If
            Next

            outputHexadecimal = outputBuffer.ToString
            ret = 0
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Encodes each character as its code (0 to 255) in two hex digits, so "AB" gives "4142".
    ''' Nothing or "" returns 1 without setting outputHexadecimal.
    ''' </summary>
    Public Function ConvertCharStringToHexString(ByVal inputBuffer As String, ByRef outputHexadecimal As String) As Integer
        Dim ret As Integer = 1
        Dim higherNibble As Byte = 0
        Dim lowerNibble As Byte = 0
        Dim hexValues() As Byte = {0}
        Dim index As Integer = 0
        Dim outputBuffer As New Text.StringBuilder("")

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf inputBuffer.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value passed", 0, _errorInfo, -1)
        Else
            For index = 0 To inputBuffer.Length - 1
                ' Each character is encoded on its own so that only hexValues(0) is read for it
                ' and every character yields exactly two digits.
                hexValues = System.Text.Encoding.GetEncoding(28591).GetBytes(inputBuffer.Substring(index, 1))
                higherNibble = (hexValues(0) And 240) / 16
                lowerNibble = hexValues(0) And 15

                If higherNibble < 10 Then
                    outputBuffer.Append(higherNibble)
                ElseIf higherNibble = 10 Then
                    outputBuffer.Append("A")
                ElseIf higherNibble = 11 Then
                    outputBuffer.Append("B")
                ElseIf higherNibble = 12 Then
                    outputBuffer.Append("C")
                ElseIf higherNibble = 13 Then
                    outputBuffer.Append("D")
                ElseIf higherNibble = 14 Then
                    outputBuffer.Append("E")
                Else
                    outputBuffer.Append("F")
                End If

                If lowerNibble < 10 Then
                    outputBuffer.Append(lowerNibble)
                ElseIf lowerNibble = 10 Then
                    outputBuffer.Append("A")
                ElseIf lowerNibble = 11 Then
                    outputBuffer.Append("B")
                ElseIf lowerNibble = 12 Then
                    outputBuffer.Append("C")
                ElseIf lowerNibble = 13 Then
                    outputBuffer.Append("D")
                ElseIf lowerNibble = 14 Then
                    outputBuffer.Append("E")
                Else
                    outputBuffer.Append("F")
                End If
            Next

            outputHexadecimal = outputBuffer.ToString
            ret = 0
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Decodes pairs left to right, so "0AFF" becomes {10, 255}. Nothing, "", odd length or an
    ''' unreadable digit each log and return 1; lowercase digits such as "0a" fail because
    ''' ConvertHexValueToByte matches only uppercase letters.
    ''' </summary>
    Public Function ConvertHexStringToByteArray(ByVal inputHexadecimal As String, ByRef outputBytes() As Byte) As Integer
        Dim ret As Integer = 1
        Dim index As Integer = 0
        Dim offset As Integer = 0
        Dim length As Integer = 0

        If inputHexadecimal Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf inputHexadecimal.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
        Else
            length = inputHexadecimal.Length
            'Avoid this condition
            If length Mod 2 <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid input hex value (", inputHexadecimal, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Else
                ' The length is even here, so length / 2 is whole; the array is replaced, not
                ' extended, and only once every pair has converted.
                Dim convertedBytes(CInt(length / 2) - 1) As Byte

                Try
                    While offset < length
                        ' index advances one byte while offset advances two characters, so index
                        ' stays at offset / 2 and inside the array sized length / 2.
                        convertedBytes(index) = ConvertHexValueToByte(inputHexadecimal.Substring(offset, 2))

                        index += 1
                        offset += 2
                    End While

                    outputBytes = convertedBytes
                    ret = 0
                Catch ex As InvalidCastException
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid input hex value (", inputHexadecimal, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                End Try
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Decodes each pair to one byte and then to the character with that code, so "4142" gives
    ''' "AB". Unlike ConvertHexStringToByteArray, it clears outputCharacters once the input is
    ''' non-empty, so odd length or a bad digit returns 1 with "" rather than the caller's earlier
    ''' value.
    ''' </summary>
    Public Function ConvertHexStringToCharString(ByVal inputHexadecimal As String, ByRef outputCharacters As String) As Integer
        Dim ret As Integer = 1
        Dim index As Integer = 0
        Dim length As Integer = 0
        Dim outputBuffer As New Text.StringBuilder("")

        If inputHexadecimal Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf inputHexadecimal.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
        Else
            outputCharacters = ""
            length = inputHexadecimal.Length

            'Avoid this condition
            If length Mod 2 <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid input hex value (", inputHexadecimal, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Else
                Try
                    While index < length
                        ' Convert.ToChar of a Byte gives the character whose code equals that
                        ' byte, 0 to 255.
                        outputBuffer.Append(Convert.ToChar(ConvertHexValueToByte(inputHexadecimal.Substring(index, 2))))

                        index += 2
                    End While

                    ' Assigned only after every pair converts, so a failure part-way leaves the ""
                    ' set above rather than a partial string.
                    outputCharacters = outputBuffer.ToString
                    ret = 0
                Catch ex As InvalidCastException
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, TextUtils.Concatenate("Invalid input hex value (", inputHexadecimal, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                End Try
            End If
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
