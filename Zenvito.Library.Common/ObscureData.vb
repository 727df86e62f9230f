' Masks digit runs and card-style numbers in text and byte buffers before they are logged. Hidden
' characters are replaced with '*', and a chosen number of leading and trailing characters is
' kept. ObscurePortionOfString and ObscurePortionOfByte mask a single value, and the
' ObscureNumericStrings overloads scan a buffer for runs of ASCII digits and pass each long enough
' run to them. ObscureTrackData splits text on ';', '?' and '=' and routes each part through
' ObscureTrack2Data, ObscureCardNumber or ObscureNumericStrings. Each method logs a null input and
' returns an empty result.
Imports System.Text

Public Class ObscureData

    Public Shared Function ObscurePortionOfString(inputBuffer As String, showStartCharacterCount As Integer, showEndCharacterCount As Integer) As String
        Dim returnBuffer As StringBuilder = New StringBuilder("")
        Dim obscureChar As Char = "*"c
        Dim totalStringLen As Integer

        If inputBuffer Is Nothing Then 'inputBuffer is a string for printing during logging...non-null must be asserted
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If inputBuffer.Length > 0 Then
                totalStringLen = inputBuffer.Length
                ' The ends are kept only when the string is longer than both of them together, so
                ' at least one character is hidden. "1234567890123456" with 6 and 4 gives
                ' "123456******3456", while "12345" with 6 and 4 becomes "*****".
                If totalStringLen > showStartCharacterCount + showEndCharacterCount Then
                    returnBuffer.Append(inputBuffer.Substring(0, showStartCharacterCount))
                    returnBuffer.Append(obscureChar, totalStringLen - (showStartCharacterCount + showEndCharacterCount))
                    returnBuffer.Append(inputBuffer.Substring(totalStringLen - showEndCharacterCount, showEndCharacterCount))
                Else
                    'string is too small a value to obscure
                    returnBuffer.Append(obscureChar, totalStringLen)
                End If
            End If
        End If

        Return returnBuffer.ToString
    End Function

    Public Shared Function ObscurePortionOfByte(inputBuffer As Byte(), showStartCharacterCount As Integer, showEndCharacterCount As Integer) As List(Of Byte)
        Dim returnBuffer As List(Of Byte) = New List(Of Byte)
        Dim i As Integer = 0
        ' 42 is the ASCII code of '*', the same mask character the string version uses.
        Dim obscureChar As Byte = 42
        Dim totalByteLen As Integer

        If inputBuffer Is Nothing Then 'inputBuffer is a byte buffer for printing during logging...non-null must be asserted
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If inputBuffer.Length > 0 Then
                totalByteLen = inputBuffer.Length
                ' Same rule as the string version: with 6 and 4, a 10-byte buffer is fully masked
                ' because nothing would be hidden, while an 11-byte one keeps 6 and 4 bytes around
                ' one '*'.
                If totalByteLen > showStartCharacterCount + showEndCharacterCount Then
                    For i = 0 To showStartCharacterCount - 1
                        returnBuffer.Add(inputBuffer(i))
                    Next
                    For i = 1 To totalByteLen - (showStartCharacterCount + showEndCharacterCount)
                        returnBuffer.Add(obscureChar)
                    Next i
                    For i = totalByteLen - showEndCharacterCount To totalByteLen - 1
                        returnBuffer.Add(inputBuffer(i))
                    Next
                Else
                    'string is too small a value to obscure
                    For i = 1 To totalByteLen
                        returnBuffer.Add(obscureChar)
                    Next i
                End If
            End If
        End If

        Return returnBuffer
    End Function

    Public Shared Function ObscureNumericStrings(inputBuffer As String, digitSequenceLength As Integer,
                                                      showStartDigitCount As Integer, showEndDigitCount As Integer) As String
        Dim returnBuffer As StringBuilder = New StringBuilder("")
        Dim characterAsAsciiArray As Byte()
        Dim currentPosition As Integer = 0
        Dim totalStringLen As Integer
        Dim sequenceStartPos As Integer = -1

        If inputBuffer Is Nothing Then 'inputBuffer is a string for printing during logging...non-null must be asserted
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If inputBuffer.Length > 0 Then
                totalStringLen = inputBuffer.Length
                Do While (currentPosition < totalStringLen)
                    ' Each character goes through ASCII encoding, so digits are found by byte
                    ' codes 48 to 57 ('0' to '9'). A non-ASCII character encodes as '?' and is
                    ' written out as '?' rather than as itself.
                    characterAsAsciiArray = System.Text.Encoding.ASCII.GetBytes(inputBuffer.Substring(currentPosition, 1))

                    If characterAsAsciiArray(0) >= 48 And characterAsAsciiArray(0) <= 57 Then
                        ' sequenceStartPos is -1 outside a digit run and holds the run's first
                        ' index inside one. Digits are not copied until their run ends.
                        If sequenceStartPos = -1 Then
                            sequenceStartPos = currentPosition
                        End If
                    Else
                        If sequenceStartPos > -1 Then
                            ' A run is masked only when its length reaches digitSequenceLength.
                            ' With 16, 6 and 4, "card 1234567890123456 ok" becomes "card
                            ' 123456******3456 ok", while a 15-digit run is copied as is. With a
                            ' length of 0, every run goes to ObscurePortionOfString.
                            If (currentPosition - sequenceStartPos) >= digitSequenceLength Then
                                returnBuffer.Append(ObscurePortionOfString(inputBuffer.Substring(sequenceStartPos, (currentPosition - sequenceStartPos)),
                                                                  showStartDigitCount, showEndDigitCount))
                            Else
                                returnBuffer.Append(inputBuffer.Substring(sequenceStartPos, currentPosition - sequenceStartPos))
                            End If
                            ' The non-digit that ended the run is appended after the run, so
                            ' separators keep their places.
                            returnBuffer.Append(Convert.ToChar(characterAsAsciiArray(0)))
                            sequenceStartPos = -1
                        Else
                            returnBuffer.Append(Convert.ToChar(characterAsAsciiArray(0)))
                        End If
                    End If
                    currentPosition = currentPosition + 1
                Loop

                ' A run that reaches the end of the input is never closed inside the loop, so it
                ' is flushed here under the same length rule.
                If sequenceStartPos > -1 Then
                    If (currentPosition - sequenceStartPos) >= digitSequenceLength Then
                        returnBuffer.Append(ObscurePortionOfString(inputBuffer.Substring(sequenceStartPos, (currentPosition - sequenceStartPos)),
                                                              showStartDigitCount, showEndDigitCount))
                    Else
                        returnBuffer.Append(inputBuffer.Substring(sequenceStartPos, currentPosition - sequenceStartPos))
                    End If
                End If
            End If
        End If

        Return returnBuffer.ToString
    End Function

    Public Shared Function ObscureNumericStrings(inputBuffer As Byte(), digitSequenceLength As Integer,
                                      showStartDigitCount As Integer, showEndDigitCount As Integer) As Byte()
        Dim currentPosition As Integer = 0
        Dim totalBufferLen As Integer
        Dim index As Integer = 0
        Dim sequenceStartPos As Integer = -1
        Dim listofBytes As List(Of Byte) = New List(Of Byte)

        Dim c As Byte

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If inputBuffer.Length > 0 Then
                totalBufferLen = inputBuffer.Length

                Do While (currentPosition < totalBufferLen)
                    c = inputBuffer(currentPosition)

                    ' This works on raw bytes with no text conversion: bytes 48 to 57 are the
                    ' ASCII digits, and any other byte is copied unchanged.
                    If c >= 48 And c <= 57 Then
                        If sequenceStartPos = -1 Then
                            sequenceStartPos = currentPosition
                        End If
                    Else
                        If sequenceStartPos > -1 Then
                            If (currentPosition - sequenceStartPos) >= digitSequenceLength Then
                                ' The run's first and last indices are passed to
                                ' ByteArrayUtils.Extract, and the masked bytes take the run's
                                ' place in the output.
                                listofBytes.AddRange(ObscurePortionOfByte(ByteArrayUtils.Extract(inputBuffer, sequenceStartPos, currentPosition - 1),
                                                                 showStartDigitCount, showEndDigitCount))
                            Else
                                For index = sequenceStartPos To currentPosition - 1
                                    listofBytes.Add(inputBuffer(index))
                                Next
                            End If
                            'Reached an end to the digit sequence
                            listofBytes.Add(c)
                            sequenceStartPos = -1
                        Else
                            listofBytes.Add(c)
                        End If
                    End If
                    currentPosition = currentPosition + 1
                Loop
                'End of buffer...deal with any sequence

                If sequenceStartPos > -1 Then
                    ' Flushes a run that ends at the last byte, as the string overload does.
                    If (currentPosition - sequenceStartPos) >= digitSequenceLength Then
                        listofBytes.AddRange(ObscurePortionOfByte(ByteArrayUtils.Extract(inputBuffer, sequenceStartPos, currentPosition - 1),
                                                         showStartDigitCount, showEndDigitCount))
                    Else
                        For index = sequenceStartPos To currentPosition - 1
                            listofBytes.Add(inputBuffer(index))
                        Next
                    End If
                End If
            End If
        End If

        Return listofBytes.ToArray
    End Function

    ''' <summary>
    ''' Builds a masked number of panLength characters from its two visible ends: short parts are
    ''' left-padded with zeros, and '*' fills the gap. "123456", "7890" and 16 give
    ''' "123456******7890", while "12", "34" and 10 pad to "000012" and "0034" and give "0000120034"
    ''' with no stars.
    ''' </summary>
    Public Shared Function ConstructCardNumber(firstSix As String, lastFour As String, panLength As Integer) As String
        Dim panBuffer As StringBuilder = New StringBuilder("")
        Dim padExtractor As PadExtract = New PadExtract

        If firstSix Is Nothing Or lastFour Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If firstSix.Length < 6 Then
                ' RightJustifiedZeroPadded puts the zeros in front, so "12" becomes "000012".
                firstSix = padExtractor.PadString(firstSix, PadExtract.PaddingType.RightJustifiedZeroPadded, 6)
            End If
            If lastFour.Length < 4 Then
                lastFour = padExtractor.PadString(lastFour, PadExtract.PaddingType.RightJustifiedZeroPadded, 4)
            End If

            ' If both ends together are longer than panLength, nothing is appended and an empty
            ' string is returned.
            If firstSix.Length + lastFour.Length <= panLength Then
                panBuffer.Append(firstSix)
                ' Insert with a repeat count adds panLength minus both lengths copies of '*' at
                ' index 6, directly after the first six characters.
                panBuffer.Insert(6, "*", panLength - firstSix.Length - lastFour.Length)
                panBuffer.Append(lastFour)
            End If
        End If

        Return panBuffer.ToString
    End Function

    Public Shared Function ObscureCardNumber(cardNumber As String) As String
        Dim obscurePanNumber As String = ""

        If cardNumber Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            ' Only input that TextUtils.IsNumeric accepts is masked, keeping 6 leading and 4
            ' trailing characters; anything else is returned unchanged.
            If TextUtils.IsNumeric(cardNumber) Then
                obscurePanNumber = ObscurePortionOfString(cardNumber, 6, 4)
            Else
                obscurePanNumber = cardNumber
            End If
        End If

        Return obscurePanNumber
    End Function

    Public Shared Function ObscureCardNumber(cardNumber As String, displayLastnDigitsOnly As Integer) As String
        ' Hides all but the last displayLastnDigitsOnly characters, with no numeric check.
        ' "1234567890123456" with 4 gives "************3456", and a string of 4 or fewer
        ' characters is fully starred.
        Return ObscurePortionOfString(cardNumber, 0, displayLastnDigitsOnly)
    End Function

    ''' <summary>
    ''' Splits track data on the first ';' and the first '?' after it. Text before ';' is treated as
    ''' track 1, text between ';' and a later '?' as track 2, and text after '?' as track 3. If
    ''' that framing is not found but '=' appears, the whole input is handled as track 2.
    ''' Otherwise every digit run of 16 or more is masked 6/4.
    ''' </summary>
    Public Shared Function ObscureTrackData(inputTrackData As String) As String
        Dim returnBuffer As StringBuilder = New StringBuilder("")
        Dim track1 As String = ""
        Dim track2 As String = ""
        Dim track3 As String = ""

        Dim track1Start As Integer = -1
        Dim track2And3Start As Integer = -1

        Dim includeTrackSeparator As Boolean = False
        Dim includeTrackEndSentinel As Boolean = False
        Dim multiTracksEntered As Boolean = False

        If inputTrackData Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If inputTrackData.Length > 0 Then
                ' IndexOf returns -1 when there is no ';'. That leaves multiTracksEntered False
                ' and sends the input on to the '=' test.
                track1Start = inputTrackData.IndexOf(";")

                multiTracksEntered = False
                If track1Start >= 0 Then
                    'Find start of Track2 or Track3
                    If inputTrackData.Length > track1Start + 1 Then
                        ' IndexOf finds the first '?' after the ';'. A '?' that comes
                        ' before the ';' belongs to track 1 and stays in that part.
                        track2And3Start = inputTrackData.IndexOf("?", track1Start + 1)
                        ' IndexOf returns -1 when no '?' follows, and -1 is never greater than
                        ' track1Start, so this test also rules out the not-found case.
                        If track2And3Start > track1Start Then
                            track2 = inputTrackData.Substring(track1Start + 1, track2And3Start - track1Start - 1)
                            multiTracksEntered = True
                            includeTrackSeparator = True
                            includeTrackEndSentinel = True
                        End If
                    End If
                End If

                If Not multiTracksEntered Then
                    ' Without the ';' and '?' framing, an '=' anywhere makes the whole input track
                    ' 2. The separator and sentinel flags stay False, so no ';' or '?' is added
                    ' back.
                    If inputTrackData.IndexOf("=") > -1 Then
                        track2 = inputTrackData
                        multiTracksEntered = True
                    End If
                End If

                If Not multiTracksEntered Then
                    'mask all the data
                    returnBuffer.Append(ObscureNumericStrings(inputTrackData, 16, 6, 4))
                Else
                    'Mask parts of data
                    If track1Start > 0 Then
                        ' track1 is set only when the ';' is past index 0, so input that starts
                        ' with ';' has an empty track 1.
                        track1 = inputTrackData.Substring(0, track1Start)
                    End If

                    ' track3 is the text after the '?', taken only when at least one character
                    ' follows it.
                    If (track2And3Start > -1) And (inputTrackData.Length > (track2And3Start + 1)) Then
                        track3 = inputTrackData.Substring(track2And3Start + 1)
                    End If

                    returnBuffer.Append(ObscureNumericStrings(track1, 16, 6, 4))

                    If includeTrackSeparator Then
                        returnBuffer.Append(";")
                    End If

                    ' Take ";1234567890123456=1234567890?", assuming TextUtils.IsNumeric accepts
                    ' the digits. Track 1 and track 3 are empty, track 2 is
                    ' "1234567890123456=1234567890", and the result is
                    ' ";123456******3456=1234567***?".
                    returnBuffer.Append(ObscureTrack2Data(track2))

                    If includeTrackEndSentinel Then
                        returnBuffer.Append("?")
                    End If
                    returnBuffer.Append(ObscureNumericStrings(track3, 16, 6, 4))
                End If
            End If
        End If

        Return returnBuffer.ToString
    End Function

    ''' <summary>
    ''' Masks track 2 text split at its first '='. The part before it goes through
    ''' ObscureCardNumber, the next seven characters are kept in the clear, and every digit after
    ''' them is replaced with '*'.
    ''' </summary>
    Private Shared Function ObscureTrack2Data(inputTrack2Data As String) As String
        Dim returnBuffer As StringBuilder = New StringBuilder("")
        Dim panAsString As String = ""
        Dim expiryAndService As String = ""
        Dim remainingNumericData As String = ""
        Dim equalPosition As Integer = -1
        Dim expiryAndServiceLength As Integer

        If inputTrack2Data Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            equalPosition = inputTrack2Data.IndexOf("=")

            If equalPosition = -1 Then
                'No Equals in remaining Track2 contents
                returnBuffer.Append(ObscureNumericStrings(inputTrack2Data, 16, 6, 4))
            Else
                ' Math.Min keeps the Substring calls in range when fewer than seven characters
                ' follow the '='. For "123=45" the kept part is "45" and nothing remains after it.
                expiryAndServiceLength = Math.Min(7, inputTrack2Data.Length - equalPosition - 1)
                panAsString = ObscureCardNumber(inputTrack2Data.Substring(0, equalPosition))
                expiryAndService = inputTrack2Data.Substring(equalPosition + 1, expiryAndServiceLength)
                ' A minimum run length of 0 with no kept ends stars every digit of the rest and
                ' leaves non-digits in place, so "890X1" becomes "***X*".
                remainingNumericData = ObscureNumericStrings(inputTrack2Data.Substring(equalPosition + 1 + expiryAndServiceLength), 0, 0, 0)

                returnBuffer.Append(panAsString)
                returnBuffer.Append("=")
                returnBuffer.Append(expiryAndService)
                returnBuffer.Append(remainingNumericData)
            End If
        End If

        Return returnBuffer.ToString
    End Function
End Class
