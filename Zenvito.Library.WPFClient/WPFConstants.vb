Imports Zenvito.Library.Common

Public Module WPFConstants


    ''' <summary>
    ''' Rebuilds the amount after one keypad press: strips decimal separators and leading zeros,
    ''' applies the digit or "BS", then reformats with currencyExponent unless noDecimals. With
    ''' maximumLength of zero or less it returns an empty string.
    ''' </summary>
    Function ExpFormat(ByVal currencyExponent As Integer, ByVal textboxValuePassed As String, ByVal key As String, ByVal maximumLength As Integer, ByVal noDecimals As Boolean, ByVal selectionStart As Integer) As String
        Dim sExpFormat As String = ""

        If textboxValuePassed Is Nothing Then
            ' A null value is logged and yields an empty string, so the caller's field is
            ' cleared rather than left holding null.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)

            Return sExpFormat
        End If

        ' System decimal separator (international support)
        Dim systemDecimalSeparator As String = Localisation.LocalisationLibrary.GetDecimalSeparator()

        ' Loop counter
        Dim i As Integer = 0
        Dim builder As Text.StringBuilder
        If maximumLength > 0 Then

            ' FORCE INPUT TO SET LENGTH
            ' -------------------------
            If textboxValuePassed.Length >= maximumLength And key <> "BS" Then
                ' The limit is checked before separators are stripped, so the separator counts
                ' toward it. With a limit of 10, "1234567.89" is returned unchanged and the
                ' key is dropped; a backspace still shortens it.
                sExpFormat = textboxValuePassed.ToString()
                Return sExpFormat
            End If

            ' Remove all decimal separators and direct currency separators
            ' ------------------------------------------------------------
            ' The digits from the caret on are counted first, so a backspace finds the caret's
            ' digit among the stripped digits.
            Dim digitsFromCaret As Integer = Mid(textboxValuePassed, selectionStart + 1).Replace(systemDecimalSeparator, "").Length
            textboxValuePassed = textboxValuePassed.Replace(systemDecimalSeparator, "")

            ' Process only if a number
            ' ------------------------
            If TextUtils.ConvertToDouble(textboxValuePassed.ToString()) > 0 Then

                ' Remove leading zeros
                ' --------------------
                For i = 0 To (textboxValuePassed.Length - 1)
                    ' This only runs when the value is above zero, so a non-zero digit always
                    ' stops the loop before the text is emptied.
                    If textboxValuePassed.Substring(0, 1) = "0" Then
                        ' Remove the first character
                        textboxValuePassed = textboxValuePassed.Substring(1)
                    Else
                        Exit For
                    End If
                Next

                ' Form the result
                ' ---------------
                builder = New Text.StringBuilder(textboxValuePassed)

                If key = "BS" Then

                    ' Backspace pressed
                    ' -----------------

                    If selectionStart > 0 And digitsFromCaret > 0 And digitsFromCaret <= builder.Length Then
                        ' remove selected char
                        builder = builder.Remove(builder.Length - digitsFromCaret, 1)
                    Else

                        ' Remove the last character
                        builder = builder.Remove(builder.Length - 1, 1)
                    End If

                Else

                    ' Number or direct currency separator pressed
                    ' -------------------------------------------
                    builder.Append(key)

                End If

                ' Insert the decimal separatator if not noDecimals
                ' ------------------------------------------------
                If Not noDecimals Then

                    'use the currencyexponent to decide where to put the decimal point
                    Dim passToCurrencyFormatter As String = ""

                    ' FormatAmount receives plain digits only. For example, "1234" plus key
                    ' "5" is passed as "12345".
                    passToCurrencyFormatter = builder.ToString()
                    builder = New Text.StringBuilder()
                    builder.Append(CurrencyUtils.FormatAmount(passToCurrencyFormatter, currencyExponent, systemDecimalSeparator))
                End If

                sExpFormat = builder.ToString()


            ElseIf textboxValuePassed.ToString().Trim() = "" Then

                ' Blank text means nothing has been entered yet, so the key becomes the first
                ' digit.
                builder = New Text.StringBuilder(textboxValuePassed)
                builder.Append(key)

                ' Unless noDecimals, format with the currency exponent
                If Not noDecimals Then


                    'use the currencyexponent to decide where to put the decimal point
                    Dim passToCurrencyFormatter As String = ""
                    passToCurrencyFormatter = builder.ToString()
                    builder = New Text.StringBuilder()
                    builder.Append(CurrencyUtils.FormatAmount(passToCurrencyFormatter, currencyExponent, systemDecimalSeparator))


                End If

                sExpFormat = builder.ToString()

                Return sExpFormat


            Else

                ' STRAY VALUE NOT NUMERIC
                ' ----------------------
                sExpFormat = ""
                ' Any text that is not blank and does not convert to a value above zero, such
                ' as "0.00", comes back empty, which clears the field.
                Return sExpFormat
            End If
        End If

        Return sExpFormat
    End Function

    ' cashadvance doesn't use the conventional form's numeric keypad, it inserts its own SKs based on the samples
    ' provided. Input length is hardcoded (max 10 digits) and position of decimal point (2 decimal places).
    Sub ProcessNumericKeyPress(ByVal buttonName As String, ByVal decimalPlaces As Integer, ByVal maxInputLength As Integer, ByRef returnedString As String, ByVal selectionStart As Integer)

        Dim formatted As String = ""
        Dim intChar As Integer = 99

        Dim noDecimals As Boolean = False
        ' decimalPlaces only switches decimal formatting on or off. The exponent passed to
        ' ExpFormat is always 2.
        If decimalPlaces = 0 Then
            noDecimals = True
        End If

        Dim inputMaxLength As Integer = 0

        inputMaxLength = maxInputLength
        ' A maximum of zero means the 10-digit default.
        If inputMaxLength = 0 Then
            inputMaxLength = 10

        End If

        ' Being a currency field, there will be a maximum of 10 digits allowed as input.

        intChar = CInt(Right(buttonName, 1))

        ' If nodecimals is true, the function must still expect a divider either side of the
        ' string that it is passed, i.e. 50/50. If update is required, using the validated return string
        ' will cause the screen to lose the change in value and will remain unchanged. Therefore,
        ' a work around has to be implemented.

        ' Processing for currency format - 2DP
        ' ------------------------------------------

        If noDecimals = True Then

            ' Without decimals the digit is appended raw, with no separator and no
            ' leading-zero removal. Once the limit is reached, further presses are ignored.
            If returnedString.Length >= inputMaxLength Then
                returnedString = returnedString

            Else
                returnedString = returnedString & intChar
            End If

            Exit Sub
        End If


        ' Process the ExpFormat Function
        ' ------------------------------
        Dim decValue As String = returnedString


        ' Right(buttonName, 1) yields a single character, so only the digits 0 to 9 get this
        ' far.
        Select Case intChar


            Case 0
                formatted = ExpFormat(2, decValue, "0", inputMaxLength, noDecimals, selectionStart)
            Case 1
                formatted = ExpFormat(2, decValue, "1", inputMaxLength, noDecimals, selectionStart)
            Case 2
                formatted = ExpFormat(2, decValue, "2", inputMaxLength, noDecimals, selectionStart)
            Case 3
                formatted = ExpFormat(2, decValue, "3", inputMaxLength, noDecimals, selectionStart)
            Case 4
                formatted = ExpFormat(2, decValue, "4", inputMaxLength, noDecimals, selectionStart)
            Case 5
                formatted = ExpFormat(2, decValue, "5", inputMaxLength, noDecimals, selectionStart)
            Case 6
                formatted = ExpFormat(2, decValue, "6", inputMaxLength, noDecimals, selectionStart)
            Case 7
                formatted = ExpFormat(2, decValue, "7", inputMaxLength, noDecimals, selectionStart)
            Case 8
                formatted = ExpFormat(2, decValue, "8", inputMaxLength, noDecimals, selectionStart)
            Case 9
                formatted = ExpFormat(2, decValue, "9", inputMaxLength, noDecimals, selectionStart)

        End Select

        ' An empty result from ExpFormat is written back as well, so a zero or non-numeric
        ' amount clears the caller's text.
        returnedString = formatted
    End Sub

    ''' <summary>
    ''' Removes one character. With decimals it reformats through ExpFormat using a fixed
    ''' exponent of 2 and a limit of 10.
    ''' </summary>
    Sub ProcessDeleteKey(ByRef returnedString As String, ByVal decimalPlaces As Integer, ByVal selectionStart As Integer)

        Dim noDecimals As Boolean = False
        If decimalPlaces = 0 Then
            noDecimals = True
        End If

        ' If any character to remain, process the backspace function

        If returnedString.Length > 0 Then

            If (noDecimals = False) Then
                returnedString = ExpFormat(2, returnedString, "BS", 10, noDecimals, selectionStart)
            Else
                ' Without decimals the last character is always removed, whatever
                ' selectionStart says.
                returnedString = returnedString.Substring(0, returnedString.Length - 1)
            End If


        End If

        ' Val reads only the leading numeric part and knows only "." as the decimal point, so the
        ' culture's separator is turned into "." first. An amount reduced to zero, such as "0.00", is
        ' blanked so the field shows nothing rather than zero.
        If noDecimals = False Then

            ' If empty string or zero, set to empty string

            If (returnedString.Length = 0) OrElse (Val(returnedString.Replace(Localisation.LocalisationLibrary.GetDecimalSeparator(), ".")) = 0) Then
                returnedString = ""
                Exit Sub
            End If
        End If

    End Sub

    Sub ProcessNumericKeyboardEntry(ByRef currentText As String, ByVal buttonName As String, ByVal decimalPlaces As Integer, ByVal inputMaxLength As Integer)
    End Sub
End Module
