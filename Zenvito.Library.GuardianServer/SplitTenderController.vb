Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.RequestConstants
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData

''' <summary>
''' Splits one sale across several tenders. Each tender is authorised on its own, all authorised
''' tenders are confirmed once the total is reached, and they are reversed if the split is
''' cancelled or a confirmed tender is not left authorised.
''' </summary>
Public Class SplitTenderController

#Region "Private Declarations"

    Private _deviceRequest As RequestDetails
    Private _tenders As New List(Of Common.RequestConstants.Tender)
    Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest
    Private _receiptDataHandler As GuardianServerUtils.HandleReceiptData
    Private _configuration As GuardianConfig
    Private _tillInformation As TillInformation
    Private _transInfo As TransactionInfo
    ''' <summary>
    ''' Sale amount in minor units, e.g. 1250 for 12.50. Tender amounts are in major units and
    ''' are compared against this value divided by 100.
    ''' </summary>
    Private _transAmount As Integer = 0
    'When Processing individual tenders a list of individual Transaction (Created prior to confirmation) is stored in this collection
    Private _tendersTransactionInfo As New List(Of TransactionInfo)
    Private _suppressCustomerReceiptPrinting As Boolean = False
    Private _errorInfo As New ErrorInfo
    'variable used to indicate whether the process was cancelled before all tenders were complete
    Private _allTransactionsCancelled As Boolean = False

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' For an Integer, transAmount = Nothing means zero, so a zero amount is rejected like a
    ''' null reference and no member is stored.
    ''' </summary>
    Public Sub New(ByRef deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest, _
                   ByRef receiptDataHandler As GuardianServerUtils.HandleReceiptData, _
                   ByRef configuration As GuardianConfig, _
                   ByRef transInfo As TransactionInfo, _
                   ByRef tillInformation As TillInformation, _
                   ByVal transAmount As Integer, _
                   ByVal suppressCustomerReceiptPrinting As Boolean)

        If deviceRequestHandler Is Nothing OrElse configuration Is Nothing OrElse _
            receiptDataHandler Is Nothing OrElse transAmount = Nothing OrElse _
            transInfo Is Nothing OrElse tillInformation Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)

        Else

            'assign variables to class members
            _deviceRequestHandler = deviceRequestHandler
            _receiptDataHandler = receiptDataHandler
            _configuration = configuration
            _tillInformation = tillInformation
            _transAmount = transAmount
            _suppressCustomerReceiptPrinting = suppressCustomerReceiptPrinting
            _transInfo = transInfo

        End If

    End Sub

    ''' <summary>
    ''' Shows the split screen until the completed tenders add up to the sale amount or the
    ''' split is cancelled. On success transInfo is replaced by a copy of one tender's data that
    ''' carries the whole sale amount and the summed donations. An exception is swallowed and
    ''' the return code reached so far is returned.
    ''' </summary>
    Public Function ProcessSplitTransactions(ByRef transInfo As TransactionInfo) As Integer

        Dim returnCode As Integer = ErrorCodes.ERROR_GENERAL
        Dim newTender As New RequestConstants.Tender
        Dim tenderTransactionsProcessed As Boolean = False
        Dim totalTenderValue As Double = 0
        Dim transactionStateIndex As Integer = 0
        Dim revertTransaction As Boolean = False

        'loop through procesisng of individual tender transactions until all have been processed
        'loop is exited if all transactions are cancelled
        Try

            ' Ends only when the tender total matches, or after a cancel when reversal
            ' succeeds or no tenders exist. A screen request that fails without a cancel just
            ' shows the screen again.
            While tenderTransactionsProcessed = False

                'This payment option is not available for donations routine
                _configuration.ServerConfig.CashbackEnabled = GuardianConfigConstants.CASHBACKENTRY.TRANSACTIONENTRY

                Select Case DisplaySplitTenderScreen()

                    Case ErrorCodes.OK
                        'Continue processing the tenders that have not been 
                        'confirmed, or are not processed because an error occured on that screen in the previous loop
                        _tenders = _deviceRequest.Tenders

                        ' Handles at most one in-progress, unprocessed tender per pass, so
                        ' each authorisation gets its own screen round trip.
                        For Each t As Zenvito.Library.Common.RequestConstants.Tender In _tenders

                            'Only process ONE transaction at a time
                            If t.TransactionInProgress = True AndAlso t.Processed = False Then

                                ProcessIndividualTransactions(t)

                                'Replace existing tender in the collection of tenders with updated tender
                                newTender = New Tender
                                newTender.Amount = t.Amount
                                newTender.Cancelled = t.Cancelled
                                newTender.Confirmed = t.Confirmed
                                newTender.ID = t.ID
                                ' Only these fields are carried over. TransactionInProgress is
                                ' cleared only for a processed tender.
                                newTender.TransactionID = t.TransactionID

                                If t.Processed = True Then
                                    newTender.Processed = True
                                    newTender.TransactionInProgress = False
                                Else
                                    newTender.Processed = False
                                End If

                                ' Exit For must follow the replacement directly, because
                                ' setting a List item during For Each makes the next iteration
                                ' throw InvalidOperationException.
                                Dim i As Integer = _tenders.FindIndex(Function(m As Tender) m.ID = t.ID)

                                If i = -1 Then
                                    Exit For
                                Else
                                    _tenders.Item(i) = newTender
                                    Exit For
                                End If

                            End If

                        Next

                        ' The result is not checked; the device is told the pass has ended
                        ' either way.
                        FinishTransaction()

                        'Total the values of those which have been completed.  If the total is 
                        'equal to the payment amount then all tenders have been processed
                        totalTenderValue = 0

                        ' Val reads digits with a '.' decimal point and stops at the first
                        ' other character. For example, "7.50" gives 7.5 and an unreadable
                        ' amount gives 0.
                        For Each i As Tender In _tenders

                            If i.Processed = True AndAlso i.Cancelled = False Then
                                totalTenderValue += Val(i.Amount)
                            End If
                        Next

                        ' Rounded to two places before the exact comparison. For example, 5.00
                        ' + 7.50 = 12.5 matches 1250 / 100 and ends the loop. A total above
                        ' the sale amount does not end it.
                        If Math.Round(totalTenderValue, 2) = _transAmount / 100 Then

                            tenderTransactionsProcessed = True

                        End If

                    ' Also covers a screen request that failed without a cancel. Only a cancel
                    ' sets _allTransactionsCancelled.
                    Case Else 'If cancel button on split tender screen is pressed while in process or when process starts

                        If _allTransactionsCancelled Then
                            Select Case CancelTransactions()

                                Case ErrorCodes.OK
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "All Tenders cancelled", 0, Nothing, -1)
                                    tenderTransactionsProcessed = True
                                    returnCode = ErrorCodes.OK

                                Case Else
                                    ' CancelTransactions returns ERROR_GENERAL when there are
                                    ' no tenders at all, so an empty list still counts as a
                                    ' finished cancel.
                                    If _tenders.Count = 0 Then
                                        tenderTransactionsProcessed = True
                                        returnCode = ErrorCodes.OK
                                    Else
                                        _allTransactionsCancelled = False
                                    End If


                            End Select
                        End If

                End Select

            End While

            'Finish split tender loop
            FinishTransaction()

            'If all transactions were cancelled before completing then do not confirm.
            If _allTransactionsCancelled = False Then
                'Confirm all transactions
                If ConfirmTransactions(False) = ErrorCodes.OK Then

                    revertTransaction = False
                    transactionStateIndex = 0

                    'check state of all transactions
                    'revert to the first transaction in the collection that is not in an authorised state
                    For stateIndex As Integer = 0 To _tendersTransactionInfo.Count - 1
                        If _tendersTransactionInfo(stateIndex).CurrentTransactionState <> TransactionInfo.TransactionState.Authorised Then
                            transactionStateIndex = stateIndex
                            revertTransaction = True
                            Exit For
                        End If
                    Next

                    ' After a revert, OK is returned only if every still-authorised tender was
                    ' reversed. transInfo is replaced below either way.
                    If revertTransaction Then

                        'cancel all split transactions 
                        If CancelSplitTransactions() = ErrorCodes.OK Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "All previously Authorised Tenders cancelled", 0, Nothing, -1)
                            returnCode = ErrorCodes.OK
                        End If

                    Else
                        returnCode = ErrorCodes.OK
                    End If

                    ' ConfirmTransactions returns OK only after matching an entry of
                    ' _tendersTransactionInfo, so the list is not empty here.
                    transInfo = _tendersTransactionInfo(transactionStateIndex).CopyObject

                    'Set the transaction amount of transinfo to the total tender value and set donation value
                    transInfo.TransactionAmount = _transAmount.ToString
                    transInfo.DonationAmount = ""
                    Dim total_donation_value As Double = 0

                    For Each t As TransactionInfo In _tendersTransactionInfo
                        total_donation_value += TextUtils.ConvertToDouble(t.DonationAmount)
                    Next

                    transInfo.DonationAmount = CType(total_donation_value, String)

                Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Error confirming Split Tender Transaction", 0, Nothing, -1)
                End If

            End If

        Catch ex As Exception
            'do nothing
        End Try

        Return returnCode

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns OK only when the device request succeeds and is not cancelled. A cancel sets
    ''' _allTransactionsCancelled. A failure without a cancel returns ERROR_GENERAL and leaves
    ''' the flag unchanged.
    ''' </summary>
    Private Function DisplaySplitTenderScreen() As Integer
        Dim returnCode As Integer = ErrorCodes.ERROR_GENERAL

        _deviceRequest = New RequestDetails
        _deviceRequest.TypeofRequest = RequestConstants.RequestType.SplitTenderentry
        ' Shows the amount in minor units, e.g. "TOTAL TENDER VALUE IS 1250".
        _deviceRequest.Message = "TOTAL TENDER VALUE IS " & CStr(_transAmount)
        _deviceRequest.AuthMessage1 = _transAmount.ToString

        'If donation is enabled 
        'or if cashback amount is entered upfront
        'update deviceRequest decimal places accordingly
        If _configuration.ServerConfig.CashbackEnabled = GuardianConfigConstants.CASHBACKENTRY.TRANSACTIONENTRY Then
            ' ProcessSplitTransactions sets TRANSACTIONENTRY before every screen, so two
            ' decimal places apply there.
            _deviceRequest.DecimalPlaces = 2
        End If

        'Set tenders for display
        _deviceRequest.Tenders = _tenders

        _deviceRequestHandler.Invoke(_deviceRequest)

        If _deviceRequest.Success = True Then
            If _deviceRequest.TransactionCancelled = False Then
                returnCode = ErrorCodes.OK
            Else
                _allTransactionsCancelled = True
            End If
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Authorises one tender. OK means the processing call succeeded, not that it was
    ''' authorised. Only an authorised tender is marked Processed, given a TransactionID and
    ''' kept for confirmation.
    ''' </summary>
    Private Function ProcessIndividualTransactions(ByRef tender As RequestConstants.Tender) As Integer

        Dim returnCode As Integer = ErrorCodes.ERROR_GENERAL
        Dim individualTransactionInfo As New TransactionInfo
        Dim processTransaction As New FullyIntegratedTransaction(_deviceRequestHandler, _receiptDataHandler, _configuration _
                                                                  , _tillInformation _
                                                                  , _suppressCustomerReceiptPrinting, True)

        'Pass tender amount to TransInfo.TransactionAmount
        Select Case _configuration.ServerConfig.CashbackEnabled
            Case GuardianConfigConstants.CASHBACKENTRY.FRONTOFFICEENTRY
                ' Passed through unchanged.
                individualTransactionInfo.TransactionAmount = tender.Amount

            ' The amount is decimal in major units, e.g. "12.50" becomes 1250.
            Case GuardianConfigConstants.CASHBACKENTRY.TRANSACTIONENTRY
                'if Cashback enabled and displayed on tender screen, AmountString includes cashback amount if it exists
                individualTransactionInfo.TransactionAmount = CStr(TextUtils.ConvertToDouble(tender.Amount) * 100)

            ' Whole major units, e.g. "12" becomes 1200.
            Case Else
                'if no cashback then multiply by by 100
                individualTransactionInfo.TransactionAmount = CStr(TextUtils.ConvertToInt(tender.Amount) * 100)
        End Select

        individualTransactionInfo.TransType = _transInfo.TransType
        individualTransactionInfo.TransMode = _transInfo.TransMode
        individualTransactionInfo.CurrencyCode = _transInfo.CurrencyCode
        ' Set after the amount has been chosen above, so that choice is unaffected. The caller
        ' restores TRANSACTIONENTRY on its next pass.
        _configuration.ServerConfig.CashbackEnabled = GuardianConfigConstants.CASHBACKENTRY.FRONTOFFICEENTRY_SUPPRESSED

        ' On failure the tender is reset, so the split screen offers it again.
        If processTransaction.ProcessTransaction(individualTransactionInfo, False, False) <> ErrorCodes.OK Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Transaction processing failed", 0, _errorInfo, -1)
            'set tender processed flag to false in order to revert back 
            'to original tender amount screen in split tender process
            tender.Processed = False
            tender.TransactionInProgress = False
        Else

            returnCode = ErrorCodes.OK

            'If transaction reference exists (ie Authorisation success) then confirm transaction
            If individualTransactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then

                tender.Processed = True

                'Set transaction ref for tender.  Used when cancelling transaction
                tender.TransactionID = individualTransactionInfo.TransactionReference.ToString

                'Store Confirmed transInfo object for later use when confirming transaction 
                _tendersTransactionInfo.Add(individualTransactionInfo)

            Else
                tender.TransactionInProgress = False
                tender.Processed = False
            End If

        End If

        processTransaction = Nothing

        Return returnCode

    End Function

    ''' <summary>
    ''' Confirm all previously authorised transactions
    ''' </summary>
    ''' <returns>OK or ERROR_GENERAL</returns>
    ''' <remarks>
    ''' Loop through all individual confirmed transactions for a match on a processed, uncancelled Tender
    ''' Only confirmed transactions are confirmed
    ''' </remarks>
    Private Function ConfirmTransactions(ByVal cancelTransactions As Boolean) As Integer

        ' OK if at least one confirmation succeeds, even when others fail.
        Dim returnCode As Integer = ErrorCodes.ERROR_GENERAL
        Dim reversal As Boolean = False

        For Each t As RequestConstants.Tender In _tenders

            If t.Processed = True AndAlso t.Cancelled = False AndAlso t.Confirmed = False Then

                For Each transInfo As TransactionInfo In _tendersTransactionInfo

                    'Create new FullyIntegratedTransaction object for each individual transaction
                    Dim finishTransaction As New FullyIntegratedTransaction(_deviceRequestHandler, _receiptDataHandler, _configuration _
                                                  , _tillInformation _
                                                  , _suppressCustomerReceiptPrinting, False)

                    ' TransactionID holds the authorised reference as text. CInt converts it
                    ' back, and an empty or non-numeric ID throws, which is caught in
                    ' ProcessSplitTransactions.
                    If transInfo.TransactionReference = CInt(t.TransactionID) Then

                        If t.Cancelled = True Then

                            reversal = True

                        End If

                        If finishTransaction.ProcessTransaction(transInfo, True, reversal) = ErrorCodes.OK Then
                            'set return code to Ok as long as one of the confirmations is successfull
                            finishTransaction = Nothing
                            returnCode = ErrorCodes.OK

                        End If

                        'Set reversal equal to false, in case the next tender is not cancelled. 
                        'Reversal will then get set to True if the next tender is cancelled
                        reversal = False

                    End If

                Next

            End If

        Next

        Return returnCode

    End Function

    ''' <summary>
    ''' Used to revert to original amount if one of the transactions fails during the split 
    ''' tender process, i.e. if the transaction fails after some of the split transactions have
    ''' been processed the original transaction will be reverted back to
    ''' </summary>
    ''' <returns>ErrorCodes.OK or ErrorCodes.ERROR_GENERAL</returns>
    ''' <remarks>
    ''' Reverts back to previous transaction if any individual tenders fail during processing
    ''' </remarks>
    Private Function CancelSplitTransactions() As Integer

        ' OK unless a reversal fails. Only entries still in the Authorised state are reversed,
        ' so an empty list returns OK. One object is reused for every reversal.
        Dim returnCode As Integer = ErrorCodes.OK
        Dim finishTransaction As New FullyIntegratedTransaction(_deviceRequestHandler _
                                                 , _receiptDataHandler, _configuration _
                                                 , _tillInformation _
                                                 , _suppressCustomerReceiptPrinting, False)


        For Each transInfo As TransactionInfo In _tendersTransactionInfo
            'Loop through each transaction that has been authorised and cancel
            If transInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
                If finishTransaction.ProcessTransaction(transInfo, True, True) <> ErrorCodes.OK Then
                    returnCode = ErrorCodes.ERROR_GENERAL
                End If

            End If

        Next

        Return returnCode

    End Function

    ''' <summary>
    ''' Used to cancel any processed tenders in the event that the cancel button is 
    ''' pressed on display while the individual tenders are being processed.
    ''' </summary>
    ''' <returns>ErrorCodes.OK or ERROR_GENERAL</returns>
    ''' <remarks>
    ''' Returns OK if any Tender is cancelled successfully 
    ''' - Loop through each tender, if it has been processed and not cancelled, then cancel all individual transactions associated with it
    ''' - Individual transactions are fetched by the TransactionId property on the Tender object
    ''' </remarks>
    Private Function CancelTransactions() As Integer

        ' OK if any reversal succeeds, if nothing has been authorised yet, or if any tender
        ' has no TransactionID. With no tenders it stays ERROR_GENERAL.
        Dim returnCode As Integer = ErrorCodes.ERROR_GENERAL

        If _allTransactionsCancelled = True Then

            For Each t As Tender In _tenders
                Dim finishTransaction As New FullyIntegratedTransaction(_deviceRequestHandler _
                                                    , _receiptDataHandler, _configuration _
                                                    , _tillInformation _
                                                    , _suppressCustomerReceiptPrinting, False)

                'Customer was cancelled before completing transactions
                'Tenders are cancelled if the tender is in progress, so all transactions 
                'are reversed whether they are processed or not

                If _tendersTransactionInfo.Count = 0 Then
                    'This is the case where the first tender tranaction processing was cancelled
                    returnCode = ErrorCodes.OK

                Else
                    'cancel transaction if a corresponding tender can be found for it by searching for the transactionID
                    For Each ti As TransactionInfo In _tendersTransactionInfo

                        ' A tender without an ID, such as one that needed no processing, still
                        ' yields OK although nothing is reversed for it.
                        If Not String.IsNullOrEmpty(t.TransactionID) Then
                            If ti.TransactionReference = CInt(t.TransactionID) Then

                                If finishTransaction.ProcessTransaction(ti, True, True) = ErrorCodes.OK Then

                                    returnCode = ErrorCodes.OK

                                End If
                            End If
                        Else
                            'We have a tender with no TransactionId to match against, this is 
                            'because the tender did not need processing, e.g. Cash, but we want
                            'to ensure that a value of OK is returned even though nothing was cancelled
                            returnCode = ErrorCodes.OK

                        End If

                    Next
                End If

                finishTransaction = Nothing

            Next

        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Tells the device that the split step has ended. This replaces _deviceRequest, so tenders
    ''' from the last screen request must already have been read.
    ''' </summary>
    Private Function FinishTransaction() As Integer
        Dim returnCode As Integer = ErrorCodes.ERROR_GENERAL

        _deviceRequest = New RequestDetails
        _deviceRequest.TypeofRequest = RequestConstants.RequestType.FinishTransaction

        _deviceRequestHandler.Invoke(_deviceRequest)

        If _deviceRequest.Success = True AndAlso _deviceRequest.TransactionCancelled = False Then
            returnCode = ErrorCodes.OK
        End If
        Return returnCode

    End Function

#End Region

End Class
