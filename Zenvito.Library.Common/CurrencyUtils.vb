' Formats amount strings given in minor units by inserting a decimal separator before the last one
' to three digits, and computes a converted amount from a base amount and an exchange rate.
' FormatAmount's two-argument overload forwards to the separator overload with a point.
' CalculateDccAmount scales the rate by the exponent difference and hands the product to the
' private RoundDouble. Invalid FormatAmount input is logged and gives an empty string instead of
' an exception.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System.Text

Public Class CurrencyUtils

    ''' <summary>
    ''' This function Formats the input amount into a string, by adding
    ''' the decimal separator
    ''' </summary>
    ''' <param name="amount">Amount to be formatted</param>
    ''' <param name="exponent">Exponent of the Amount</param>
    ''' <returns>String - Formatted amount</returns>
    Public Shared Function FormatAmount(ByVal amount As String, ByVal exponent As Integer) As String
        ' Default decimal separator is a point
        Return FormatAmount(amount, exponent, ".")
    End Function

    ' Overload with separator passed
    Public Shared Function FormatAmount(ByVal amount As String, ByVal exponent As Integer, ByVal separator As String) As String
        ' Gets the optional minus sign first, then the separated digits.
        Dim FormattedAmount As New StringBuilder

        If amount Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return ""
        End If

        ' Exponents 0 to 3 inclusive pass; any other value is logged and gives "".
        If exponent < 0 Or exponent > 3 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Exponent must be greater than 0 and less than 4", 0, New ErrorInfo, -1)
            Return ""
        End If

        ' Is the amount negative
        If amount.Length > 1 Then
            ' The minus sign goes to the builder before padding, so "-5" with exponent 2 gives
            ' "-0.05" rather than "0.0-5".
            If amount.Substring(0, 1) = "-" Then
                amount = amount.Substring(1)
                FormattedAmount.Append("-")
            End If
        End If

        ' The exponent is the count of digits placed after the separator. The digits are not
        ' checked, so non-numeric text passes through.
        Select Case exponent

            Case 0 ' Just return amount as it is
                FormattedAmount.Append(amount)

            Case 1

                Select Case amount.Length

                    Case 0
                        ' Empty input becomes zero with exponent zeros: "0.0" here.
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, "0", "", "", "", "", "", "", "", "", "", "", "", ""))
                    Case 1
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, amount, "", "", "", "", "", "", "", "", "", "", "", ""))
                    Case Else
                        ' "1234" gives "123.4".
                        FormattedAmount.Append(TextUtils.Concatenate(amount.Substring(0, amount.Length - 1), _
                                     separator, amount.Substring(amount.Length - 1, 1), "", "", "", "", "", "", "", "", "", "", "", ""))

                End Select

            Case 2

                Select Case amount.Length

                    Case 0
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, "00", "", "", "", "", "", "", "", "", "", "", "", ""))
                    Case 1
                        ' A single digit is left-padded with zeros: "5" gives "0.05".
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, "0", amount, "", "", "", "", "", "", "", "", "", "", ""))
                    Case 2
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, amount, "", "", "", "", "", "", "", "", "", "", "", ""))
                    Case Else
                        ' "12345" gives "123.45".
                        FormattedAmount.Append(TextUtils.Concatenate(amount.Substring(0, amount.Length - 2), _
                                     separator, amount.Substring(amount.Length - 2, 2), "", "", "", "", "", "", "", "", "", "", "", ""))

                End Select

            Case 3

                Select Case amount.Length

                    Case 0
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, "000", "", "", "", "", "", "", "", "", "", "", "", ""))
                    Case 1
                        ' "7" gives "0.007".
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, "00", amount, "", "", "", "", "", "", "", "", "", "", ""))
                    Case 2
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, "0", amount, "", "", "", "", "", "", "", "", "", "", ""))
                    Case 3
                        FormattedAmount.Append(TextUtils.Concatenate("0", separator, amount, "", "", "", "", "", "", "", "", "", "", "", ""))
                    Case Else
                        FormattedAmount.Append(TextUtils.Concatenate(amount.Substring(0, amount.Length - 3), _
                                     separator, amount.Substring(amount.Length - 3, 3), "", "", "", "", "", "", "", "", "", "", "", ""))

                End Select

        End Select

        Return FormattedAmount.ToString

    End Function

    ''' <summary>
    ''' Each exponent step scales the rate by 10 so the product is in foreign minor units. For
    ''' example, amount 1000, base exponent 2, foreign exponent 0 and rate 1.5 give discrepancy -2,
    ''' rate 0.015 and result "15".
    ''' </summary>
    Public Shared Function CalculateDccAmount(ByVal baseCurrencyAmount As Double, ByVal baseCurrencyExponent As Integer, ByVal exchangeRate As Double, ByVal foreignCurrencyExponent As Integer) As String

        Dim dccAmount As String = "0"
        Dim discrepancy As Integer = foreignCurrencyExponent - baseCurrencyExponent
        Dim tempExchangeRate As Double = exchangeRate

        Do While discrepancy > 0
            tempExchangeRate *= 10
            discrepancy -= 1
        Loop


        Do While discrepancy < 0
            tempExchangeRate /= 10
            discrepancy += 1
        Loop

        ' With a foreign exponent of 3, the result is rounded to a multiple of 10.
        If foreignCurrencyExponent = 3 Then
            dccAmount = CStr(RoundDouble((baseCurrencyAmount * tempExchangeRate), True))
        Else
            dccAmount = CStr(RoundDouble((baseCurrencyAmount * tempExchangeRate), False))
        End If

        Return dccAmount

    End Function

    Private Shared Function RoundDouble(ByVal precise As Double, ByVal threeDigitExponent As Boolean) As Double

        ' CLng rounds halves to even, so the remainder lies between -0.5 and 0.5.
        Dim roundedToEven As Long = CLng(precise)
        Dim rounded As Double = CDbl(roundedToEven)
        Dim remainder As Double = precise - rounded
        Dim difference As Double = 0

        If threeDigitExponent Then
            ' This rounds the already-rounded whole value, not precise. For example, 1234.4
            ' becomes 1234, then 123.4, then 123, giving 1230. 1235 becomes 123.5, which CLng
            ' takes to 124, giving 1240.
            rounded = RoundDouble(rounded / 10, False)

            Return (rounded * 10)
        Else
            If remainder > 0.5 Then
                difference = remainder - 0.5
            Else
                difference = 0.5 - remainder
            End If

            ' A remainder within 1e-9 of 0.5 counts as an exact half. So 2.4999999999 rounds up to
            ' 3, absorbing floating-point error from the rate scaling.
            If difference < 0.000000001 Then
                remainder = 0.5
            End If

            If remainder > 0.5 Then
                rounded += 1
            ElseIf (remainder = 0.5) Then
                rounded += 1
            End If

            Return (rounded)
        End If

    End Function

End Class
