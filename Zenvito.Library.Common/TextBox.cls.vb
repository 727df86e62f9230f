Public Class TextBox

#Region " Variables "

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns the key code to accept it and 0 to reject it. And binds tighter than Or, so
    ''' digits or backspace pass. Omitted optionals are 0: a maximumLength of 0 means no limit,
    ''' and a non-zero selectLength lifts the limit because typing replaces the selection.
    ''' Example: max 5, length 5, no selection, "7" gives 0 and backspace gives 8.
    ''' </summary>
    Shared Function NumericBox(ByVal keyAscii As Short, Optional ByVal selectLength As Short = Nothing, Optional ByVal length As Short = Nothing, Optional ByVal maximumLength As Short = Nothing) As Short
        NumericBox = Nothing
        If keyAscii >= Asc("0") And keyAscii <= Asc("9") Or keyAscii = 8 Then
            ' The empty Then branch leaves the result at 0, rejecting the key.
            If length >= maximumLength And maximumLength <> Nothing And selectLength = Nothing And Not keyAscii = 8 Then
            Else
                NumericBox = keyAscii
            End If
        End If
    End Function

    ''' <summary>
    ''' Strips the decimal point and leading zeros, applies the key, then lets CurrencyUtils
    ''' place the point for the exponent. Example: "0.05" and key "3" become "005", then "5",
    ''' then "53" before formatting.
    ''' </summary>
    Shared Function FormatAmount(ByVal currencyExponent As Short, ByVal textboxValue As String, ByVal keyAscii As Short, ByVal maximumLength As Short) As String
        Dim decimalChar As String = "."
        Dim d As Integer = 0

        FormatAmount = ""
        If textboxValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            ' At the length limit, the text comes back unchanged unless the key is backspace.
            If maximumLength > 0 And textboxValue.Length >= maximumLength And Not (keyAscii = 8) Then
                FormatAmount = textboxValue
            Else
                'Remove the decimal point
                textboxValue = textboxValue.Replace(decimalChar, "")

                ' When the digits without the point do not convert to a value above zero, a
                ' digit key starts a new amount and any other key gives an empty result.
                If TextUtils.ConvertToDouble(textboxValue) > 0 Then
                    'Remove leading 0s
                    For d = 0 To textboxValue.Length - 1
                        ' The value is above zero, so a non-zero digit remains and stripping
                        ' never empties the string.
                        If textboxValue.Substring(0, 1) = "0" Then
                            textboxValue = textboxValue.Substring(1)
                        Else
                            Exit For
                        End If
                    Next

                    Select Case keyAscii
                        ' At least one digit is left here, so removing the last one cannot
                        ' fail. Keys other than backspace and digits leave the digits
                        ' unchanged.
                        Case 8
                            'Backspace key pressed, so strip out last character
                            textboxValue = textboxValue.Substring(0, textboxValue.Length - 1)
                        Case Asc("0") To Asc("9")
                            'Numeric character pressed, so concatenate character to end of string
                            textboxValue = TextUtils.Concatenate(textboxValue, CStr(Convert.ToChar(keyAscii)), "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End Select

                    'Insert the decimal point if required
                    textboxValue = CurrencyUtils.FormatAmount(textboxValue, currencyExponent)

                    'Return result
                    FormatAmount = textboxValue
                Else
                    Select Case keyAscii
                        Case Asc("0") To Asc("9")
                            'Numeric character pressed, so start the amount with it
                            FormatAmount = CurrencyUtils.FormatAmount(CStr(Convert.ToChar(keyAscii)), currencyExponent)
                        Case Else
                            FormatAmount = ""
                    End Select
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same limit rules as NumericBox, but ASCII letters are also accepted; rejected keys
    ''' return 0.
    ''' </summary>
    Shared Function AlphaNumericBox(ByVal keyAscii As Short, Optional ByVal selectLength As Integer = Nothing, Optional ByVal length As Integer = Nothing, Optional ByVal maximumLength As Integer = Nothing) As Short

        If keyAscii >= Asc("0") And keyAscii <= Asc("9") Or _
           keyAscii >= Asc("A") And keyAscii <= Asc("Z") Or _
           keyAscii >= Asc("a") And keyAscii <= Asc("z") Or _
           keyAscii = 8 Then 'allow 0-9, A-Z, a-z and backspace
            If length >= maximumLength And maximumLength <> Nothing And selectLength = Nothing And Not keyAscii = 8 Then
                'Disallow any other key
                AlphaNumericBox = 0
            Else
                AlphaNumericBox = keyAscii
            End If
        Else
            'Disallow any other key
            AlphaNumericBox = 0
        End If
    End Function

#End Region

End Class
