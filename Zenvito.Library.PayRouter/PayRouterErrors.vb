''' <summary>
''' Translates numeric error codes from the payment router into a small enumeration that callers can
''' branch on. It also declares an enumeration of method results whose values mirror the common
''' method return codes. ConvertErrorCode is shared and keeps no state. It tests the code against
''' fixed hundred-wide bands and a few exact values, and falls back to Unknown when nothing matches.
''' </summary>
Public Class PayRouterErrors

#Region "Public Methods"

    Public Shared Function ConvertErrorCode(ByVal errorCode As Integer) As PayRouterErrorCode

        ' Unknown is the result for any code of 100 or less, and for any larger code that matches
        ' no band below.
        Dim convertedCode As PayRouterErrorCode = PayRouterErrorCode.Unknown

        If errorCode > 100 Then

            ' Bands are tested in order and the first match wins. No two bands overlap, so
            ' reordering them would not change results. For example, 2850 gives InvalidCardNumber
            ' and 2950 gives InvalidExpiryDate.
            If errorCode >= 2800 And errorCode <= 2899 Then

                convertedCode = PayRouterErrorCode.InvalidCardNumber

            ElseIf errorCode >= 16000 And errorCode <= 16099 Then

                convertedCode = PayRouterErrorCode.InvalidCardNumber

            ElseIf errorCode >= 11900 And errorCode <= 11999 Then

                convertedCode = PayRouterErrorCode.InvalidCardNumber

            ElseIf errorCode >= 14800 And errorCode <= 14899 Then

                convertedCode = PayRouterErrorCode.InvalidCardNumber

            ElseIf errorCode >= 2900 And errorCode <= 2999 Then

                convertedCode = PayRouterErrorCode.InvalidExpiryDate

            ElseIf errorCode >= 3100 And errorCode <= 3199 Then

                convertedCode = PayRouterErrorCode.InvalidStartDate

            ElseIf errorCode >= 16500 And errorCode <= 16599 Then

                convertedCode = PayRouterErrorCode.TransactionNotFound

            ElseIf errorCode >= 21400 And errorCode <= 21499 Then

                convertedCode = PayRouterErrorCode.TaxFreeRefundDataNotFound

            ElseIf (errorCode >= 16100 And errorCode <= 16199) Or (errorCode >= 16200 And errorCode <= 16299) Then

                ' The two adjacent bands together cover 16100 through 16299.
                convertedCode = PayRouterErrorCode.NoReceiptInfoPrivilege

            ElseIf errorCode >= 24900 And errorCode <= 24999 Then

                convertedCode = PayRouterErrorCode.PaymentReferenceNotFound

            ElseIf errorCode >= 24500 And errorCode <= 24599 Then

                convertedCode = PayRouterErrorCode.PaymentUpdateFailed

            ElseIf errorCode = 30001 Or errorCode = 30003 Or errorCode = 30006 Or errorCode = 30056 Then

                ' Only these four exact codes map here, so 30002 stays Unknown.
                convertedCode = PayRouterErrorCode.UnrecoverableCommsError

            End If

        End If

        Return convertedCode

    End Function

#End Region

#Region "Public Enumerations"

    Public Enum PayRouterErrorCode

        Unknown
        InvalidCardNumber
        InvalidStartDate
        InvalidIssueNumber
        InvalidCv2Number
        InvalidExpiryDate
        TransactionNotFound
        TaxFreeRefundDataNotFound
        NoReceiptInfoPrivilege
        UnrecoverableCommsError
        PaymentReferenceNotFound
        PaymentUpdateFailed

    End Enum

    ''' <summary>
    ''' The method results that the PayRouter calls return, by their values in
    ''' MethodReturnCodes.MethodReturnCode.
    ''' </summary>
    Public Enum PayRouterMethodReturnCode
        ''' <summary>
        ''' Each member copies its value from the common enumeration, so converting between the two
        ''' by integer value keeps the same result.
        ''' </summary>
        Success = Common.MethodReturnCodes.MethodReturnCode.Success
        UnrecoverableCommsError = Common.MethodReturnCodes.MethodReturnCode.UnrecoverableCommsError
    End Enum

#End Region

End Class
