Option Strict On
Option Explicit On
Option Compare Binary

Imports System.Text.RegularExpressions


''' <summary>
''' Checks a string field's length first and then its content. Every failure is logged with the
''' field name and value and returns False.
''' </summary>
Public Class FieldValidator

    ''' <summary>
    ''' The content rule used by the first ValidateField overload.
    ''' </summary>
    Public Enum FieldValidatorFieldType
        alphanumeric
        numeric
        hexadecimal
    End Enum

    Public Shared Function ValidateField(ByVal fieldName As String, ByVal fieldValue As String, _
                            ByVal minLength As Integer, ByVal maxlength As Integer, _
                            ByVal fieldType As FieldValidatorFieldType, Optional ByVal allowNegativeValue As Boolean = False) _
                        As Boolean

        Dim returnValue As Boolean = False


        ' Length bounds are inclusive. If minLength exceeds maxlength, every value fails.
        If fieldName Is Nothing Or fieldValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' Is the length of the value OK
        If (fieldValue.Length < minLength) Or (fieldValue.Length > maxlength) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Validation of (field=", fieldName, ", Value=", fieldValue, _
                ") failed. Length of field = [", fieldValue.Length.ToString, "] " & _
                "is not within required range (" & _
                "MinLength=", CStr(minLength), ",MaxLength=", CStr(maxlength), ")", "", "", "", ""), 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' If we got here the length of the field is OK so check the value
        Select Case fieldType
            Case FieldValidatorFieldType.numeric
                ' An empty value passes the numeric and hexadecimal checks, so minLength alone
                ' decides whether empty is allowed. allowNegativeValue is passed through to
                ' TextUtils.IsNumeric.
                If fieldValue.Length > 0 AndAlso Not TextUtils.IsNumeric(fieldValue, False, allowNegativeValue) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Validation of (field=", fieldName, ", Value=", fieldValue, ") failed. Field value must be numeric", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                Else
                    returnValue = True
                End If
            Case FieldValidatorFieldType.hexadecimal
                If fieldValue.Length > 0 AndAlso Not TextUtils.IsHexadecimal(fieldValue) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Validation of (field=", fieldName, ", Value=", fieldValue, ") failed. Field value is not hexadecimal", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                Else
                    returnValue = True
                End If
            ' alphanumeric, and any value outside the enum, passes on length alone with no
            ' character check.
            Case Else
                returnValue = True
        End Select

        Return returnValue

    End Function

    ''' <summary>
    ''' This function validates an input field against a set of criteria
    ''' </summary>
    ''' <param name="fieldName">String - Name of the field to be validated</param>
    ''' <param name="fieldValue">String - Value contained in the field to be validated</param>
    ''' <param name="minLength">Integer - Minimum length of the input field</param>
    ''' <param name="maxlength">Integer - Maximum length of the input field</param>
    ''' <param name="regMatch">Regular expression to be matched by input field</param>
    ''' <returns>Boolean - Field is valid (True) or not (False)</returns>
    Public Shared Function ValidateField(ByVal fieldName As String, ByVal fieldValue As String, _
                            ByVal minLength As Integer, ByVal maxlength As Integer, _
                            ByVal regMatch As String) _
                        As Boolean

        Dim returnValue As Boolean = False
        Dim comparisonRegEx As Regex = Nothing

        If fieldName Is Nothing Or fieldValue Is Nothing Or regMatch Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' Is the length of the value OK
        If (fieldValue.Length < minLength) Or (fieldValue.Length > maxlength) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Validation of (field=", fieldName, ", Value=", fieldValue, _
                ") failed. Length of field = [", fieldValue.Length.ToString, "] " & _
                "is not within required range (" & _
                "MinLength=", CStr(minLength), ",MaxLength=", CStr(maxlength), ")", "", "", "", ""), 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' If we got here the length of the field is OK so check the value
        comparisonRegEx = New Regex(regMatch, RegexOptions.None, New TimeSpan(0, 0, 2))

        ' The pattern is not anchored automatically: "\d+" matches "a1b", so use ^ and $ to
        ' require a full match. A match running past the two-second timeout throws
        ' RegexMatchTimeoutException. An invalid pattern throws ArgumentException when the
        ' Regex is built. Neither exception is caught here.
        If Not comparisonRegEx.IsMatch(fieldValue) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Validation of (field=", fieldName, ", Value=", fieldValue, _
                ") failed. Length of field = [", fieldValue.Length.ToString, "] " & _
                "does not match reggular expression [", regMatch, "]", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        Else
            returnValue = True
        End If

        Return returnValue

    End Function

End Class
