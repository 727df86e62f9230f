Public Class PadExtract

    Public Enum PaddingType
        LeftJustifiedZeroPadded = 0
        LeftJustifiedSpacePadded = 1
        RightJustifiedZeroPadded = 2
        RightJustifiedSpacePadded = 3
        ' Alias: padded on the left with zeros (003 Aes length field, 011 RRN)
        Left = RightJustifiedZeroPadded
        ' Alias of 005: two-digit hours, minutes and seconds
        FrontPad = RightJustifiedZeroPadded
        ' Aliases of 020: zeros before amounts, form-number parts and the receipt's transaction
        ' reference; spaces after product codes (padRight) and before receipt columns (padLeft)
        PadZero = RightJustifiedZeroPadded
        PadLeadingZeros = RightJustifiedZeroPadded
        paddingLeft = RightJustifiedZeroPadded
        padRight = LeftJustifiedSpacePadded
        padLeft = RightJustifiedSpacePadded
        ' Aliases of 029: zeros before fuel product codes and amounts
        LeadingZeros = RightJustifiedZeroPadded
        PAD_LEFTZERO = RightJustifiedZeroPadded
        ' Alias of 028: zeros before the milliseconds of a time stamp
        LEFT_ZERO_PADDING = RightJustifiedZeroPadded
        ' Alias of 027: zeros before the transaction reference of a receipt file name
        PADDING_LHS_ZERO = RightJustifiedZeroPadded
        ' Alias of 004: spaces after the log labels
        RightPad = LeftJustifiedSpacePadded
        ' Aliases of 002: spaces after the result labels and product codes
        RightPadded = LeftJustifiedSpacePadded
        PADTYPE_RIGHT = LeftJustifiedSpacePadded
        ' PKCS#7: n trailing characters, each of code n (StripPadding only; 027 token IDs)
        PKCS7 = 4
    End Enum

    ''' <summary>
    ''' "LeftJustified" keeps the text on the left and appends padding; "RightJustified" puts
    ''' padding before it. For example, "42" padded to 5 gives "00042" with
    ''' RightJustifiedZeroPadded and "42   " with LeftJustifiedSpacePadded. Longer input is cut
    ''' to its first maxBufferLength characters. Nothing returns "".
    ''' </summary>
    Public Function PadString(inputBuffer As String, padType As PaddingType, maxBufferLength As Integer) As String
        Dim PaddedBuffer As System.Text.StringBuilder = New System.Text.StringBuilder("")

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            ' maxBufferLength must not be negative, or Substring throws.
            If inputBuffer.Length >= maxBufferLength Then
                'No padding required
                PaddedBuffer.Append(inputBuffer.Substring(0, maxBufferLength))
            Else
                Select Case padType
                    Case PaddingType.LeftJustifiedSpacePadded
                        PaddedBuffer.Append(Convert.ToChar(&H20), maxBufferLength - inputBuffer.Length)
                        PaddedBuffer.Insert(0, inputBuffer)

                    Case PaddingType.RightJustifiedSpacePadded
                        PaddedBuffer.Append(Convert.ToChar(&H20), maxBufferLength - inputBuffer.Length)
                        PaddedBuffer.Append((inputBuffer))

                    Case PaddingType.LeftJustifiedZeroPadded
                        PaddedBuffer.Append(Convert.ToChar(&H30), maxBufferLength - inputBuffer.Length)
                        PaddedBuffer.Insert(0, inputBuffer)

                    ' Any padType value not listed above lands here and is zero-padded on the
                    ' left.
                    Case Else   'PaddingType.RightJustifiedZeroPadded
                        PaddedBuffer.Append(Convert.ToChar(&H30), maxBufferLength - inputBuffer.Length)
                        PaddedBuffer.Append((inputBuffer))

                End Select
            End If
        End If

        Return PaddedBuffer.ToString
    End Function

    ''' <summary>
    ''' Trims every padding character from the padded side, including zeros that belong to the
    ''' data: "00420" with RightJustifiedZeroPadded gives "420", and "00000" gives "". The space
    ''' cases trim all whitespace, not only spaces. A padType that is not listed returns "".
    ''' </summary>
    Public Function StripPadding(padType As PaddingType, inputBuffer As String) As String
        Dim returnBuffer As System.Text.StringBuilder = New System.Text.StringBuilder("")
        Dim zeroPaddedCharacter() As Char = {Convert.ToChar(48)}

        If inputBuffer Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If inputBuffer.Length > 0 Then
                Select Case padType
                    Case PaddingType.LeftJustifiedSpacePadded
                        returnBuffer.Append(inputBuffer.TrimEnd())

                    Case PaddingType.RightJustifiedSpacePadded
                        returnBuffer.Append(inputBuffer.TrimStart())

                    Case PaddingType.LeftJustifiedZeroPadded
                        returnBuffer.Append(inputBuffer.TrimEnd(zeroPaddedCharacter))

                    Case PaddingType.RightJustifiedZeroPadded
                        returnBuffer.Append(inputBuffer.TrimStart(zeroPaddedCharacter))

                    Case PaddingType.PKCS7
                        ' Text without a valid padding block is returned unchanged.
                        Dim padLength As Integer = AscW(inputBuffer(inputBuffer.Length - 1))
                        If padLength >= 1 AndAlso padLength <= inputBuffer.Length AndAlso
                                inputBuffer.EndsWith(New String(ChrW(padLength), padLength)) Then
                            returnBuffer.Append(inputBuffer.Substring(0, inputBuffer.Length - padLength))
                        Else
                            returnBuffer.Append(inputBuffer)
                        End If

                End Select
            End If
        End If

        Return returnBuffer.ToString()
    End Function
End Class
