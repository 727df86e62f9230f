Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PayRouter

''' <summary>
''' Runs one taxfree form operation (issue, void or reprint) for a till by driving the device screen
''' through a request delegate and the PayRouter gateway through a processor object.
''' ProcessOperation is the only public entry point. It validates its inputs, logs into the gateway,
''' fills the taxfree fields on the transaction, and then loops over OperationState values, calling
''' a private method for each step until the state is cancelled, errored or completed. The private
''' methods assume ProcessOperation has already created _transactionProcessor.
''' </summary>
Public Class TaxfreeOperation
    ''' <summary>
    ''' Passed as the error context to every error log call in this class.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Set only by the constructor. It supplies the PayRouter merchant ID, client ID and password
    ''' that every gateway call receives, plus the taxfree provider settings.
    ''' </summary>
    Private _configuration As GuardianConfig = Nothing
    ''' <summary>
    ''' Every screen prompt, button change and status check goes through this delegate. Each caller
    ''' builds a RequestDetails, invokes the delegate, and then reads the RequestDetails object it
    ''' returns.
    ''' </summary>
    Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest
    ''' <summary>
    ''' The till's own details are used only for StartTransaction. Receipts are printed with
    ''' _taxfreeTillInformation instead.
    ''' </summary>
    Private _tillInformation As TillInformation = Nothing
    ''' <summary>
    ''' Replaced with a new processor on every ProcessOperation call and logged out at the end. The
    ''' issue, void and reprint methods dereference it without a check, so they must run only from
    ''' inside ProcessOperation.
    ''' </summary>
    Private _transactionProcessor As PayRouterProcessor
    ''' <summary>
    ''' The operation to run. It is written either by ProcessOperation, when the caller names one,
    ''' or by DoesOperatorWantToProcessOperation, when the operator presses a button. The dispatch
    ''' loop reads it on each StatePerformOperation pass.
    ''' </summary>
    Private _operation As GuardianServerUtils.TaxfreeOperation
    ''' <summary>
    ''' Holds whatever the most recent failing step wrote. ProcessOperation shows it only when the
    ''' final state is StateErrorOccurred.
    ''' </summary>
    Private _userFriendlyErrorMessage As GuardianServerUtils.ErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgUnknown
    ''' <summary>
    ''' Gateway detail text shown under the main error. Some failure paths set it to the processor's
    ''' error text, some clear it to an empty string, and some leave it as it was.
    ''' </summary>
    Private _secondaryErrorMessage As String = ""
    ''' <summary>
    ''' Exists only between StartStatusMessageTimer and EndStatusMessageTimer, which bracket the
    ''' card enquiry call.
    ''' </summary>
    Private _statusMessageTimer As Timer
    ''' <summary>
    ''' The message the status timer last drew. It lets the handler skip redrawing the default
    ''' message on every tick.
    ''' </summary>
    Private _currentMessage As GuardianServerUtils.Message = GuardianServerUtils.Message.msgNone
    ''' <summary>
    ''' Passed unchanged to every PrintTaxfreeReceipts call, whether issuing, voiding or reprinting.
    ''' </summary>
    Private _suppressCustomerReceiptPrinting As Boolean = False

    ''' <summary>
    ''' Built in ProcessOperation after a successful login from the taxfree provider's details. It
    ''' is used only when printing receipts.
    ''' </summary>
    Private _taxfreeTillInformation As TillInformation = Nothing

    ''' <summary>
    ''' StateCancelled, StateErrorOccurred and StateOperationCompleted end the ProcessOperation
    ''' loop. StateSelectOperaton and StatePerformOperation choose the next step. StateCardEnquiry
    ''' is used only inside IssueTaxfreeForm, to mark that a card was presented and the gateway
    ''' enquiry should run.
    ''' </summary>
    Private Enum OperationState
        StateCancelled = 0                   'Operation is cancelled
        StateErrorOccurred = 1               'An error occurred
        StatePerformOperation = 2            'Operation selected, so do processing
        StateOperationCompleted = 3          'Operation has completed successfully
        StateSelectOperaton = 4
        StateCardEnquiry = 5
        StateCardErrorRetryTransaction = 6
    End Enum

    ''' <summary>
    ''' On a null argument the constructor only logs and returns, leaving the members Nothing.
    ''' ProcessOperation checks each one and returns 1 in that case.
    ''' </summary>
    Public Sub New(ByRef requestHandler As GuardianServerUtils.HandleDeviceRequest, ByRef configuration As GuardianConfig, ByRef tillInformation As TillInformation, ByVal suppressCustomerReceiptPrinting As Boolean)
        ' Or evaluates all three tests. Any one Nothing skips every assignment below, including
        ' the suppress flag, which then stays False.
        If requestHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo)
            Exit Sub
        End If

        ' The three references are kept as they are passed. The configuration and till objects are
        ' read later, on each ProcessOperation call.
        _deviceRequestHandler = requestHandler
        _configuration = configuration
        _tillInformation = tillInformation
        _suppressCustomerReceiptPrinting = suppressCustomerReceiptPrinting

    End Sub

    ''' <summary>
    ''' Blocks in a polling loop until the operator cancels or picks an operation, keeping the UI
    ''' responsive with DoEvents. Every exit disables the selection buttons again.
    ''' </summary>
    Private Function PromptForOperation(ByRef transactionInfo As TransactionInfo) As OperationState
        ' Starts as an error, so a Nothing transaction returns StateErrorOccurred and
        ' ProcessOperation shows the error message.
        Dim tmpState As OperationState = OperationState.StateErrorOccurred

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo)
            Return tmpState
        End If

        Dim exitLoop As Boolean = False

        ' All five taxfree buttons are enabled before the prompt, and each exit branch below
        ' disables the same five.
        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, True, False)
        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonIssueTaxfreeForm, True, False)
        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonVoidTaxfreeForm, True, False)
        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonReprintTaxfreeForm, True, False)
        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonReissueTaxfreeForm, True, False)

        ' The selection prompt is drawn once. The loop then only polls and does not redraw it.
        DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgSelectTaxfreeOperation)

        ' Each pass makes up to two device requests, a cancel-status check and a taxfree-window
        ' query, and exits only when one of them reports a press.
        Do While Not exitLoop

            ' Lets the UI thread handle pending messages so the screen stays responsive while this
            ' loop blocks.
            Application.DoEvents()

            ' Cancel is checked before the operation window on each pass, so a cancel wins over a
            ' button press in the same pass.
            If DoesOperatorWantToCancelTransaction() Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Operator wants to abort the transaction...")
                tmpState = OperationState.StateCancelled
                exitLoop = True

                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False, False)
                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonIssueTaxfreeForm, False, False)
                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonVoidTaxfreeForm, False, False)
                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonReprintTaxfreeForm, False, False)
                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonReissueTaxfreeForm, False, False)

            ElseIf DoesOperatorWantToProcessOperation() Then
                ' CStr on the enum logs the numeric value of _operation, which
                ' DoesOperatorWantToProcessOperation has just set.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Operator wants to perform taxfree operation (", CStr(_operation), ")"))

                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False, False)
                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonIssueTaxfreeForm, False, False)
                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonVoidTaxfreeForm, False, False)
                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonReprintTaxfreeForm, False, False)
                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonReissueTaxfreeForm, False, False)

                ' A taxfree Cancel press arrives here as SelectOperation. It becomes
                ' StateCancelled, so ProcessOperation ends without showing an error.
                If _operation = GuardianServerUtils.TaxfreeOperation.SelectOperation Then
                    tmpState = OperationState.StateCancelled
                Else
                    ' Any other recognised button goes to StatePerformOperation, and the dispatch
                    ' loop then picks the method from _operation.
                    tmpState = OperationState.StatePerformOperation
                End If
                exitLoop = True
            Else
                ' Runs only when neither check saw a press. Together with the DoEvents at the top
                ' of the loop, it pumps messages twice per idle pass.
                Application.DoEvents()
            End If
        Loop

        Return tmpState

    End Function

    ''' <summary>
    ''' Returns False when the status request fails, so the caller keeps polling instead of
    ''' cancelling.
    ''' </summary>
    Private Function DoesOperatorWantToCancelTransaction() As Boolean

        Dim tmpReturnValue As Boolean = False
        Dim tmpRequestDetails As New RequestDetails

        ' A status query only: it reads whether cancel was pressed and sends no screen change.
        tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.REQUEST_EZI_CHECK_CANCEL_STATUS
        ' Keeps the message already on screen while the cancel status is queried.
        tmpRequestDetails.RetainLastMessage = True

        ' The returned RequestDetails replaces the one sent, so Success and TransactionCancelled
        ' come from the handler's reply.
        tmpRequestDetails = _deviceRequestHandler.Invoke(tmpRequestDetails)
        If (tmpRequestDetails.Success) Then
            ' On success the handler's cancel flag is returned as is. A reply with Success False
            ' always returns False.
            tmpReturnValue = tmpRequestDetails.TransactionCancelled
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Failed checking cancel status", 0, _errorInfo)
        End If

        Return tmpReturnValue

    End Function

    ''' <summary>
    ''' Returns True for any recognised button, and sets _operation for Issue, Reprint and Void,
    ''' or to SelectOperation for Cancel.
    ''' </summary>
    Private Function DoesOperatorWantToProcessOperation() As Boolean
        Dim tmpReturnValue As Boolean = False
        Dim tmpRequestDetails As New RequestDetails

        ' Asks for the taxfree window with the cancel, issue, reprint and void buttons shown and
        ' enabled. No reissue button is requested here.
        tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.REQUEST_EZI_TAXFREEWINDOW
        tmpRequestDetails.TaxfreeWindow = True
        tmpRequestDetails.DisplayTaxFreeCancelButton = True
        tmpRequestDetails.DisplayTaxFreeIssueButton = True
        tmpRequestDetails.DisplayTaxFreeRePrintButton = True
        tmpRequestDetails.DisplayTaxFreeVoidButton = True
        tmpRequestDetails.EnableTaxFreeCancelButton = True
        tmpRequestDetails.EnableTaxFreeIssueButton = True
        tmpRequestDetails.EnableTaxFreeRePrintButton = True
        tmpRequestDetails.EnableTaxFreeVoidbutton = True
        ' Plain message text sent with the window request, separate from the
        ' msgSelectTaxfreeOperation message drawn before polling.
        tmpRequestDetails.Message = "SELECT TAXFREE OPERATION"

        tmpRequestDetails = _deviceRequestHandler.Invoke(tmpRequestDetails)
        ' A failed request returns False and leaves _operation unchanged, so PromptForOperation
        ' keeps polling.
        If (tmpRequestDetails.Success) Then
            ' A taxfree Cancel press also returns True, and sets _operation to SelectOperation.
            If tmpRequestDetails.TaxfreeCancelButtonPressed Then
                tmpReturnValue = tmpRequestDetails.TaxfreeCancelButtonPressed
                _operation = GuardianServerUtils.TaxfreeOperation.SelectOperation
            ElseIf tmpRequestDetails.TaxfreeIssueButtonPressed Then
                tmpReturnValue = tmpRequestDetails.TaxfreeIssueButtonPressed
                _operation = GuardianServerUtils.TaxfreeOperation.IssueNewForm
            ElseIf tmpRequestDetails.TaxfreeRePrintButtonPressed Then
                tmpReturnValue = tmpRequestDetails.TaxfreeRePrintButtonPressed
                _operation = GuardianServerUtils.TaxfreeOperation.ReprintForm
            ElseIf tmpRequestDetails.TaxFreeVoidButtonPressed Then
                tmpReturnValue = tmpRequestDetails.TaxFreeVoidButtonPressed
                _operation = GuardianServerUtils.TaxfreeOperation.VoidForm
            End If
        End If

        ' False when no button flag is set. _operation then keeps its previous value.
        Return tmpReturnValue

    End Function

    ' 0 - Yes, 1 - No, 2 - Cancel
    Private Function PromptToProcessAsCardBased() As Integer

        ' Starts as 2, meaning cancel. The Cancel button is checked before the yes/no answer, so
        ' pressing it always gives 2.
        Dim tmpReturnValue As Integer = 2

        ' Only the Cancel button is requested. The yes/no answer is read from QuestionResponse on
        ' the reply.
        Dim tmpRequestDetails As New RequestDetails

        tmpRequestDetails.Message = "PROCESS TAXFREE FORM AS A CARD BASED TRANSACTION?"
        tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.REQUEST_EZI_CONFIRMACTION
        tmpRequestDetails.DisplayTaxFreeCancelButton = True
        tmpRequestDetails.EnableTaxFreeCancelButton = True

        ' Success is not read here. A reply with no Cancel flag and no Yes response gives 1, so a
        ' cash refund follows.
        tmpRequestDetails = _deviceRequestHandler.Invoke(tmpRequestDetails)

        If Not tmpRequestDetails.TaxfreeCancelButtonPressed Then
            If tmpRequestDetails.QuestionResponse = RequestConstants.QuestionResponse.ResponseYes Then
                tmpReturnValue = 0
            Else
                tmpReturnValue = 1
            End If
        End If

        Return tmpReturnValue

    End Function

    ''' <summary>
    ''' Asks only when the transaction already has a positive reference. Otherwise it returns False
    ''' without prompting.
    ''' </summary>
    Private Function PromptToUseExistingCard(ByVal transactionInfo As TransactionInfo) As Boolean
        ' False unless the operator answers Yes to the prompt below.
        Dim tmpReturnValue As Boolean = False

        Dim tmpRequestDetails As New RequestDetails

        ' Zero or a negative reference means no earlier card transaction, so the operator is not
        ' asked and a fresh card is read.
        If transactionInfo.TransactionReference > 0 Then
            tmpRequestDetails.Message = "USE THE CARD ALREADY ASSOCIATED WITH THIS TRANSACTION?"
            tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.REQUEST_EZI_CONFIRMACTION

            ' No Cancel button is requested on this prompt, so the operator can only answer yes or
            ' no.
            tmpRequestDetails = _deviceRequestHandler.Invoke(tmpRequestDetails)

            ' Any response other than Yes, including one from a failed request, returns False, and
            ' the caller then starts a fresh card read.
            If tmpRequestDetails.QuestionResponse = RequestConstants.QuestionResponse.ResponseYes Then
                tmpReturnValue = True
            End If
        End If

        Return tmpReturnValue

    End Function

    Private Function IssueTaxfreeForm(ByRef transactionInfo As TransactionInfo) As OperationState
        ' Every branch that fails without setting a state returns this initial StateErrorOccurred,
        ' so the three pre-checks below end as errors.
        Dim tmpState As OperationState = OperationState.StateErrorOccurred

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo)
            Return tmpState
        End If

        ' Shared by every pass of the card retry loop. It is reassigned from the display result
        ' after each StartTransaction, so a retry enters the polling loop again.
        Dim exitLoop As Boolean = False

        ' The prompt last drawn during card polling. Each reader status redraws only when its
        ' message differs from this, so repeated statuses do not resend the same screen.
        Dim lastMessage As GuardianServerUtils.Message = GuardianServerUtils.Message.msgProcessingTransaction
        ' Set True by a reused card, by a successful card enquiry, or by the cash path. It gates
        ' both the eligibility check and the form issue below.
        Dim transactionStarted As Boolean = False
        ' True only after the operator answers yes to the card-based prompt. It later selects
        ' RefundToCard and builds TaxfreeCardData.
        Dim processAsCardBased As Boolean = False
        Dim tokenType As GuardianServerUtils.TaxfreeTokenType = GuardianServerUtils.TaxfreeTokenType.TokenNoToken
        Dim taxfreeToken As String = ""
        ' True only when the till's existing reference is confirmed, and then the eligibility
        ' check is skipped.
        Dim usingExistingCardNumber As Boolean = False

        ' Issuing runs three checks in order and stops at the first that fails, so only that
        ' check's message reaches the operator: the product data must validate, the product total
        ' must equal the purchase amount, and the amount must not be below the provider minimum.
        If _transactionProcessor.ValidateTaxfreeProductInformation(_configuration.ServerConfig.PayrouterMerchantID,
                                                                   _configuration.ServerConfig.PayrouterClientID,
                                                                   _configuration.ServerConfig.PayrouterPassword,
                                                                   New ConnectionInfo, transactionInfo) <> MethodReturnCodes.EXIT_SUCCESS Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Validate taxfree product information failed", 0, _errorInfo)

            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeProductsInvalid

        ElseIf transactionInfo.TaxFreeProductInfo.GetTotalSaleAmount <> ConvertToInt(transactionInfo.TransactionAmount) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Total taxfree product amount does not match purchase amount", 0, _errorInfo)

            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreePurchaseTotal

        ElseIf CDbl(transactionInfo.TransactionAmount) < CDbl(_configuration.CommonConfig.TaxFreeProviderDetails.MinimumTransactionAmount) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, TextUtils.Concatenate("Total taxfree product amount is below the minimum allowed amount for taxfree form issuing. [MinAmount=", _configuration.CommonConfig.TaxFreeProviderDetails.MinimumTransactionAmount, "]"), 0, _errorInfo)

            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeMinimumAmount

        Else

            ' 0 reads a card for a refund to card, 1 refunds in cash, and 2 cancels the operation.
            Dim prResult As Integer = PromptToProcessAsCardBased()

            ' Case 0 refunds to a card, Case 1 refunds in cash, and Case 2 cancels.
            ' PromptToProcessAsCardBased returns nothing else.
            Select Case prResult
                Case 0
                    processAsCardBased = True

                    If PromptToUseExistingCard(transactionInfo) Then
                        ' Saved before the lookup, so ReceiptInfo's result can be compared with
                        ' the reference the till originally supplied.
                        Dim existingTransactionReference As Integer = transactionInfo.TransactionReference
                        ' The reference is cleared before ReceiptInfo so the comparison below only
                        ' sees what that call wrote back. If the call leaves it unchanged, -1
                        ' never equals a positive saved reference, so the card is rejected.
                        transactionInfo.TransactionReference = -1
                        ' Looks up receipt data for the transaction's reference. The configured
                        ' client ID is passed in two argument positions.
                        If _transactionProcessor.ReceiptInfo(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, _configuration.ServerConfig.PayrouterClientID, Nothing, transactionInfo, New CurrencyInfo, False) <> MethodReturnCodes.EXIT_SUCCESS Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Receipt Info processsing failed", 0, _errorInfo)
                            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing
                            ' The processor's error text is copied so ProcessOperation can show it
                            ' under the main message.
                            _secondaryErrorMessage = _transactionProcessor.ErrorInformation.ErrorMessage
                        Else
                            ' The card counts as already associated only when ReceiptInfo returns
                            ' the same reference the till supplied.
                            If transactionInfo.TransactionReference <> existingTransactionReference Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Till is trying to associate a card with TF form that is not the last card used on the till", 0, _errorInfo)
                                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeInvalidTransactonReference
                                _secondaryErrorMessage = _transactionProcessor.ErrorInformation.ErrorMessage
                            Else
                                ' Both flags are set, so the form is issued with this card and the
                                ' eligibility check below is skipped.
                                usingExistingCardNumber = True
                                transactionStarted = True
                            End If
                        End If
                    Else
                        ' Controls the outer retry loop. Each outcome except a server error from
                        ' CardEnquiry clears it.
                        Dim wait As Boolean = True
                        ' The outer loop repeats the whole card read only after a server error
                        ' from CardEnquiry. Every other outcome sets wait to False.
                        Do While wait

                            ' All four entry methods are offered to StartTransaction. They are
                            ' added again on every retry pass.
                            transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.EntryTypeSwiped)
                            transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.EntryTypeKeyed)
                            transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.EntryTypeChipAndPin)
                            transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.EntryTypeContactless)

                            ' Starts a card session with the PED language and the till's details.
                            ' If it fails, tmpState is not changed here and stays
                            ' StateErrorOccurred on a first pass.
                            If _transactionProcessor.StartTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, _configuration.AdminConfig.PedLanguage, Nothing, transactionInfo, _tillInformation) <> MethodReturnCodes.EXIT_SUCCESS Then

                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "StartTransaction processsing failed", 0, _errorInfo)
                                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing
                                wait = False

                            Else

                                ' StartTransaction decides whether contactless is allowed, and the
                                ' prompt wording follows that result.
                                If transactionInfo.IsStartTransactionDataEntryTypeAllowed(TransactionInfo.DataEntryType.EntryTypeContactless) Then
                                    ' If the prompt cannot be displayed, exitLoop is already True
                                    ' and the polling loop is skipped. tmpState then decides what
                                    ' follows.
                                    exitLoop = Not DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgInsertSwipeOrTap)
                                    lastMessage = GuardianServerUtils.Message.msgInsertSwipeOrTap
                                Else
                                    exitLoop = Not DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgInsertOrSwipe)
                                    lastMessage = GuardianServerUtils.Message.msgInsertOrSwipe
                                End If

                                ' Cancel and Key Card stay enabled during polling, and every
                                ' branch that leaves the loop disables both.
                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, True)
                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonKeyCard, True, False)
                                ' Draws the prompt again after the button changes.
                                DisplayMessage(_deviceRequestHandler, lastMessage)

                                Do While Not exitLoop

                                    ' Each pass checks the operator's Cancel first, then the
                                    ' key-card button, then the reader status.
                                    Application.DoEvents()

                                    ' A cancel ends both loops with StateCancelled, so the
                                    ' operator sees no error.
                                    If DoesOperatorWantToCancelTransaction() Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Operator wants to abort the transaction...")
                                        tmpState = OperationState.StateCancelled
                                        exitLoop = True

                                        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False)
                                        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonKeyCard, False)

                                        wait = False
                                    ElseIf DoesOperatorWantToKeyEnterCard() Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Operator wants to key enter a card number...")

                                        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False)
                                        EnableDisableButton(_deviceRequestHandler, ButtonType.buttonKeyCard, False)

                                        ' Tells the gateway enquiry that the card number will be
                                        ' keyed, not read.
                                        transactionInfo.DataEntry = TransactionInfo.DataEntryType.EntryTypeKeyed

                                        tmpState = OperationState.StateCardEnquiry
                                        exitLoop = True
                                    Else
                                        Application.DoEvents()

                                        ' Credentials only, with Nothing for the other two
                                        ' arguments. A status with no matching Case below does
                                        ' nothing, and polling continues.
                                        Select Case _transactionProcessor.GetCardReaderStatus(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, Nothing)

                                            ' tmpState is not set here, so the value it held on
                                            ' entering the loop decides the result. On a first
                                            ' pass that is StateErrorOccurred from the method's
                                            ' start.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusCardReaderUnavailable

                                                DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgReaderUnavailable)
                                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Card Reader is unavailable.. aborting transaction", 0, _errorInfo)
                                                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgCardReaderUnavailable
                                                exitLoop = True

                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False)
                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonKeyCard, False)

                                                wait = False

                                            ' A card is still awaited. Only the prompt is
                                            ' refreshed, following the contactless rule used when
                                            ' the loop started.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCard

                                                If transactionInfo.IsStartTransactionDataEntryTypeAllowed(TransactionInfo.DataEntryType.EntryTypeContactless) Then
                                                    If lastMessage <> GuardianServerUtils.Message.msgInsertSwipeOrTap Then
                                                        DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgInsertSwipeOrTap)
                                                        lastMessage = GuardianServerUtils.Message.msgInsertSwipeOrTap
                                                    End If
                                                Else
                                                    If lastMessage <> GuardianServerUtils.Message.msgInsertOrSwipe Then
                                                        DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgInsertOrSwipe)
                                                        lastMessage = GuardianServerUtils.Message.msgInsertOrSwipe
                                                    End If
                                                End If

                                            ' A swipe error is handled like a good swipe: both go
                                            ' to the card enquiry with entry type Swiped.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardSwipeError, PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardSwiped

                                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.EntryTypeSwiped

                                                tmpState = OperationState.StateCardEnquiry
                                                exitLoop = True

                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False)
                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonKeyCard, False)

                                            ' Visual Basic Case blocks do not fall through, so
                                            ' these three tap statuses do nothing and the loop
                                            ' keeps polling.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardTapNotProcessed

                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardTapped

                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardTapProcessingController

                                            ' Shows the processing message while the reader works.
                                            ' It is drawn once, then skipped while lastMessage
                                            ' matches.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardProcessing

                                                If lastMessage <> GuardianServerUtils.Message.msgProcessingTransaction Then
                                                    DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgProcessingTransaction)
                                                    lastMessage = GuardianServerUtils.Message.msgProcessingTransaction
                                                End If

                                            ' Asks for the card to be removed and keeps polling
                                            ' until a terminal status arrives.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardRemoval

                                                If lastMessage <> GuardianServerUtils.Message.msgRemoveCard Then
                                                    DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgRemoveCard)
                                                    lastMessage = GuardianServerUtils.Message.msgRemoveCard
                                                End If

                                            ' An insertion, an insertion error, and removal after
                                            ' an insertion error all go to the enquiry as chip and
                                            ' PIN.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardInserted, PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardInsertionError, PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardRemovedAfterCardInsertionError

                                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.EntryTypeChipAndPin

                                                tmpState = OperationState.StateCardEnquiry
                                                exitLoop = True

                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False)
                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonKeyCard, False)

                                            ' The card is refused, but polling continues so the
                                            ' customer can present another card.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardNotAccepted

                                                If lastMessage <> GuardianServerUtils.Message.msgCardNotAccepted Then
                                                    DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgCardNotAccepted)
                                                    lastMessage = GuardianServerUtils.Message.msgCardNotAccepted
                                                End If

                                            ' The reader itself requests manual entry, so the same
                                            ' keyed path is used as for the Key Card button.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardManualEntryRequested

                                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.EntryTypeKeyed

                                                tmpState = OperationState.StateCardEnquiry
                                                exitLoop = True

                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False)
                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonKeyCard, False)

                                            ' This status asks for insertion only.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardNone

                                                If lastMessage <> GuardianServerUtils.Message.msgInsertCard Then
                                                    DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgInsertCard)
                                                    lastMessage = GuardianServerUtils.Message.msgInsertCard
                                                End If

                                            ' A PIN status during this wait is shown as the
                                            ' insert-or-swipe prompt.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForCardPin

                                                If lastMessage <> GuardianServerUtils.Message.msgInsertOrSwipe Then
                                                    DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgInsertOrSwipe)
                                                    lastMessage = GuardianServerUtils.Message.msgInsertOrSwipe
                                                End If

                                            ' The customer aborted at the reader. This is reported
                                            ' as an error with the abort message, not as a cancel.
                                            Case PayRouterProcessor.CurrentCardReaderStatus.StatusWaitingForAbort

                                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Customer wished to abort transaction...", 0, _errorInfo)
                                                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgCustomerAbort
                                                exitLoop = True

                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonCancel, False)
                                                EnableDisableButton(_deviceRequestHandler, ButtonType.buttonKeyCard, False)

                                        End Select

                                        ' Pumps messages again after the status call before the
                                        ' next poll.
                                        Application.DoEvents()
                                    End If
                                Loop

                                ' Only StateCardEnquiry, set by a swipe, chip insertion, key entry
                                ' or a manual entry request, goes on to the gateway card enquiry.
                                If tmpState = OperationState.StateCardEnquiry Then
                                    ' Gateway status text is shown for the length of the
                                    ' CardEnquiry call, and the timer is stopped straight after
                                    ' it.
                                    StartStatusMessageTimer()

                                    ' Card enquiry against the gateway using the DataEntry set
                                    ' above. Return codes other than the three handled leave wait
                                    ' True and tmpState as StateCardEnquiry, so the card read
                                    ' repeats.
                                    Select Case _transactionProcessor.CardEnquiry(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo, New CurrencyInfo, False, False, True, True)
                                        Case MethodReturnCodes.EXIT_SUCCESS
                                            wait = False
                                            ' Marks the card as read, and the eligibility check
                                            ' follows after the loop.
                                            transactionStarted = True

                                        ' Ends the retry loop with an error state and the
                                        ' gateway's error text.
                                        Case MethodReturnCodes.EXIT_ERROR_ERL
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Card Enquiry request failed", 0, _errorInfo)
                                            _secondaryErrorMessage = _transactionProcessor.ErrorInformation.ErrorMessage
                                            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing
                                            tmpState = OperationState.StateErrorOccurred
                                            wait = False
                                        ' wait stays True here: the error is shown, the
                                        ' chip-and-PIN device is reset, and StartTransaction is
                                        ' called again.
                                        Case MethodReturnCodes.EXIT_ERROR_SERVER
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Card Enquiry request failed", 0, _errorInfo)

                                            _secondaryErrorMessage = _transactionProcessor.ErrorInformation.ErrorMessage
                                            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing

                                            ' The error is shown at once because the loop
                                            ' continues, instead of leaving it for
                                            ' ProcessOperation at the end.
                                            DisplayErrorMessage(_deviceRequestHandler, _userFriendlyErrorMessage, _secondaryErrorMessage)
                                            DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgProcessingTransaction)
                                            ' Resets the chip-and-PIN device so the next
                                            ' StartTransaction begins from a clean reader state.
                                            _transactionProcessor.ResetChipAndPinDevice()

                                    End Select

                                    ' Stops the status timer after every enquiry outcome, so
                                    ' gateway text is not drawn once the call returns.
                                    EndStatusMessageTimer()

                                Else
                                    ' Cancel, reader unavailable and customer abort all leave the
                                    ' retry loop without a card enquiry.
                                    wait = False
                                End If
                            End If
                        Loop
                    End If

                    ' Eligibility is checked only for a card read just now. A card reused from the
                    ' till's transaction skips the check.
                    If transactionStarted And Not usingExistingCardNumber Then

                        'Now determine if the customer is elligible for taxfree
                        If _transactionProcessor.TaxfreeElligibility(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo) <> MethodReturnCodes.EXIT_SUCCESS Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Taxfree elligibility check failed", 0, _errorInfo)
                            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing
                            tmpState = OperationState.StateErrorOccurred
                            ' Clearing transactionStarted skips the issue block below, so only the
                            ' error message is shown.
                            transactionStarted = False
                        Else
                            If transactionInfo.TaxfreeElligible Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Customer is elligible for taxfree")
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Customer is not elligible for taxfree")
                                ' An ineligible customer is an error to the operator, not a
                                ' cancel.
                                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeNotElligible
                                tmpState = OperationState.StateErrorOccurred
                                transactionStarted = False
                            End If
                        End If
                    End If

                ' Cash refund.
                Case 1

                    If tokenType <> GuardianServerUtils.TaxfreeTokenType.TokenNoToken Then

                        taxfreeToken = PromptForTaxfreeTokenEntry(_deviceRequestHandler, tokenType)

                        If _transactionProcessor.ValidateTaxfreeToken(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, New ConnectionInfo, tokenType, taxfreeToken, _configuration.ServerConfig.TaxfreeMerchantID, _configuration.ServerConfig.TaxfreeClientID) = MethodReturnCodes.EXIT_SUCCESS Then
                            transactionInfo.TaxfreeToken = taxfreeToken
                            transactionInfo.TaxfreeTokenLookup = tokenType
                            transactionStarted = True
                        Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Invalid taxfree token entered", 0, _errorInfo)
                            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeTokenInvalid
                        End If

                    Else
                        ' With no token type, a cash refund goes straight to form issue.
                        transactionStarted = True
                    End If

                ' Cancel leaves transactionStarted False, so no form is issued.
                Case 2
                    ' transactionStarted is still False, so the method returns StateCancelled and
                    ' ProcessOperation shows no error.
                    tmpState = OperationState.StateCancelled

            End Select

            If transactionStarted Then
                ' Shown before the gateway lookup and authorisation, which can take time.
                DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgProcessingTransaction)

                ' The refund type and card data must be set before the refund data lookup and
                ' authorisation below, which both receive this transactionInfo.
                If processAsCardBased Then
                    ' Card refunds carry the card number and expiry in TaxfreeCardData. Cash
                    ' refunds set only the refund type.
                    transactionInfo.TaxFreeTypeOfRefund = TransactionInfo.TaxFreeRefundType.RefundToCard

                    ' A four-character expiry has its halves swapped before being appended after
                    ' "~". For example, 0427 becomes 2704, giving "<card number>~2704". Any other
                    ' length gets a fixed suffix instead.
                    If transactionInfo.ExpiryDate.Length = 4 Then
                        transactionInfo.TaxfreeCardData = TextUtils.Concatenate(transactionInfo.CardNumber, "~", transactionInfo.ExpiryDate.Substring(2, 2), transactionInfo.ExpiryDate.Substring(0, 2))
                    Else
                        ' Any expiry that is not four characters, including an empty one, appends
                        ' the fixed text ~2512 in its place.
                        transactionInfo.TaxfreeCardData = TextUtils.Concatenate(transactionInfo.CardNumber, "~2512")
                    End If

                Else
                    transactionInfo.TaxFreeTypeOfRefund = TransactionInfo.TaxFreeRefundType.RefundToCash
                End If

                ' Called before the gateway steps below, all of which receive this same
                ' transactionInfo.
                transactionInfo.ConstructAndSetFormNumber()

                ' Produces "::<assembly version>:1", using the four-part version of this assembly.
                transactionInfo.ReferenceText1 = TextUtils.Concatenate(":",
                                                                       ":",
                                                                       System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString,
                                                                       ":1")

                ' For provider ID 3 the refund data lookup is skipped and authorisation follows
                ' directly.
                If _configuration.CommonConfig.TaxFreeProviderDetails.ProviderID <> 3 Then
                    ' Refund data enquiry for every other provider ID. Its failure returns
                    ' straight away, so the form is never authorised.
                    If _transactionProcessor.TaxFreeRefundDataEnquiry(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, New ConnectionInfo, transactionInfo) <> MethodReturnCodes.EXIT_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Tax free refund data lookup failed", 0, _errorInfo)
                        _secondaryErrorMessage = _transactionProcessor.ErrorInformation.ErrorMessage
                        _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing
                        ' Returns at once, so nothing after this point runs and no form is
                        ' authorised.
                        Return OperationState.StateErrorOccurred
                    End If
                End If

                ' Authorises the form with the gateway, which is expected to fill the form number
                ' and rendered receipt.
                If _transactionProcessor.AuthoriseTaxfreeTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, New ConnectionInfo, transactionInfo) <> MethodReturnCodes.EXIT_SUCCESS Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Authorise taxfree form failed", 0, _errorInfo)

                    _secondaryErrorMessage = _transactionProcessor.ErrorInformation.ErrorMessage
                    _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing

                    tmpState = OperationState.StateErrorOccurred

                Else
                    ' Authorisation can succeed and still leave no form number or rendered
                    ' receipt. That case is treated as an error and nothing prints.
                    If transactionInfo.TaxFreeFormNumber.Length = 0 Or transactionInfo.TaxfreeRenderedReceipt.Length = 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Taxfree form number or renderedreceipt is empty", 0, _errorInfo)

                        _secondaryErrorMessage = _transactionProcessor.ErrorInformation.ErrorMessage
                        _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing

                        tmpState = OperationState.StateErrorOccurred
                    Else
                        ' The confirmation is sent before printing, so a print problem does not
                        ' hold it back.
                        _transactionProcessor.TaxFreeConfirmation(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, "", New ConnectionInfo, transactionInfo, PayRouterProcessor.ConfirmationType.Success)

                        ' Prints with the provider's details and the current time. The final False
                        ' marks it as an original print, not a reprint.
                        PrintTaxfreeReceipts(_configuration, _taxfreeTillInformation, _deviceRequestHandler, transactionInfo, Date.Now(), _suppressCustomerReceiptPrinting, False)

                        tmpState = OperationState.StateOperationCompleted
                    End If
                End If

            End If

        End If

        ' Any branch that set no later state returns the initial StateErrorOccurred.
        Return tmpState

    End Function

    Private Function VoidTaxfreeForm(ByRef transactionInfo As TransactionInfo) As OperationState
        ' Every failure below leaves this StateErrorOccurred, and ProcessOperation then shows the
        ' message set on that path.
        Dim tmpState As OperationState = OperationState.StateErrorOccurred

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo)
            Return tmpState
        End If

        Dim okToContinue As Boolean = True

        ' The operator is asked for a form number only when the transaction arrives without one.
        If transactionInfo.TaxFreeFormNumber.Length = 0 Then
            If Not PromptForFormNumberEntry(transactionInfo) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Failed getting form number entry", 0, _errorInfo)
                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgGetTaxfreeFormNumber

                ' A failed or declined entry skips the lookup and cancel, and the method returns
                ' an error.
                okToContinue = False
            End If
        End If

        If okToContinue Then
            ' Void passes an empty client ID to the form lookup.
            If _transactionProcessor.TaxFreeFormNumberInfo(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, "", New ConnectionInfo, transactionInfo) <> MethodReturnCodes.EXIT_SUCCESS Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, TextUtils.Concatenate("Failed getting taxfree transaction. FormNumber=", transactionInfo.TaxFreeFormNumber), 0, _errorInfo)
                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeVoidForm
                ' Cleared so no earlier gateway text is shown with the void error.
                _secondaryErrorMessage = ""
            Else
                ' The form's current state is fetched first so an already-voided form is reported
                ' before any cancel request is sent.
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TransactionCancelled Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, TextUtils.Concatenate("Taxfree form is already voided. FormNumber=", transactionInfo.TaxFreeFormNumber), 0, _errorInfo)
                    _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errormsgTaxfreAlreadyVoided
                    _secondaryErrorMessage = ""
                Else
                    ' Cancels the form with the gateway only after the lookup confirmed it is not
                    ' already cancelled.
                    If _transactionProcessor.CancelTaxFreeTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, New ConnectionInfo, transactionInfo) <> MethodReturnCodes.EXIT_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, TextUtils.Concatenate("Failed cancelling taxfree transaction. FormNumber=", transactionInfo.TaxFreeFormNumber), 0, _errorInfo)
                        _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeVoidForm
                        _secondaryErrorMessage = ""
                    Else

                        ' The void prints with the same routine and flags as an issue, so a void
                        ' receipt is produced for the cancelled form.
                        PrintTaxfreeReceipts(_configuration, _taxfreeTillInformation, _deviceRequestHandler, transactionInfo, Date.Now(), _suppressCustomerReceiptPrinting, False)

                        tmpState = OperationState.StateOperationCompleted
                    End If
                End If

            End If

        End If

        Return tmpState

    End Function

    Private Function ReprintTaxfreeForm(ByRef transactionInfo As TransactionInfo) As OperationState
        ' As in VoidTaxfreeForm, every failed check returns StateErrorOccurred with its own
        ' message.
        Dim tmpState As OperationState = OperationState.StateErrorOccurred

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo)
            Return tmpState
        End If

        Dim okToContinue As Boolean = True

        ' An empty form number triggers the keypad prompt, and a failed entry stops the reprint.
        If transactionInfo.TaxFreeFormNumber.Length = 0 Then
            If Not PromptForFormNumberEntry(transactionInfo) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Failed getting form number entry", 0, _errorInfo)
                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgGetTaxfreeFormNumber
                okToContinue = False
            End If
        ElseIf transactionInfo.TaxFreeFormNumber = "-1" Then
            transactionInfo.TaxFreeFormNumber = ""
        End If

        If okToContinue Then
            ' Unlike the void lookup, this passes the transaction's taxfree client ID instead of
            ' an empty string.
            If _transactionProcessor.TaxFreeFormNumberInfo(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, transactionInfo.TaxfreeClientId, New ConnectionInfo, transactionInfo) <> MethodReturnCodes.EXIT_SUCCESS Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, TextUtils.Concatenate("Failed getting taxfree receipt info. FormNumber=", transactionInfo.TaxFreeFormNumber), 0, _errorInfo)
                ' Lookup failure sets only the main message. _secondaryErrorMessage keeps whatever
                ' it held before.
                _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeProcessingFailed
            Else
                ' Voided forms are never reprinted, even when a rendered receipt comes back.
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TransactionCancelled Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, TextUtils.Concatenate("Taxfree form is already voided - Cannot reprint. FormNumber=", transactionInfo.TaxFreeFormNumber), 0, _errorInfo)
                    _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errormsgTaxfreAlreadyVoidedCannotReprint
                Else
                    ' A lookup that succeeds but returns no rendered receipt is reported as form
                    ' not found.
                    If transactionInfo.TaxfreeRenderedReceipt.Length = 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Rendered receipt is blank", 0, _errorInfo)
                        _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgTaxfreeFormNotFound
                    Else
                        ' The final True marks this print as a reprint. Issue and void pass False.
                        PrintTaxfreeReceipts(_configuration, _taxfreeTillInformation, _deviceRequestHandler, transactionInfo, Date.Now(), _suppressCustomerReceiptPrinting, True)

                        ' Completion is set only after the print call returns.
                        tmpState = OperationState.StateOperationCompleted
                    End If
                End If
            End If
        End If

        Return tmpState

    End Function

    ''' <summary>
    ''' The entry must be 10 to 50 characters. It is stored only when the request both succeeds and
    ''' is actually sent.
    ''' </summary>
    Private Function PromptForFormNumberEntry(ByRef transactionInfo As TransactionInfo) As Boolean
        ' False on a Nothing transaction, on a failed request, or when the request was not sent.
        Dim tmpReturnValue As Boolean = False

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo)
            Return tmpReturnValue
        End If

        Dim tmpRequestDetails As New RequestDetails

        ' The prompt is upper-cased before sending, so the device shows ENTER TAXFREE FORM NUMBER.
        Dim prompt As String = ""

        prompt = "Enter taxfree Form Number"

        ' A string entry request with the keypad shown and no decimal places, so the entry is
        ' taken as text.
        tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.REQUEST_EZI_STRING
        tmpRequestDetails.DecimalPlaces = 0
        tmpRequestDetails.DisplayKeyPad = True
        ' Entries shorter than 10 or longer than 50 characters are left to the device to refuse.
        tmpRequestDetails.InputMinLength = 10
        tmpRequestDetails.InputMaxLength = 50
        tmpRequestDetails.Message = prompt.ToUpper

        tmpRequestDetails = _deviceRequestHandler.Invoke(tmpRequestDetails)

        If tmpRequestDetails.Success AndAlso tmpRequestDetails.RequestSuccessfullySent Then
            ' The returned text is stored unchanged. The void and reprint lookups then send it to
            ' the gateway.
            transactionInfo.TaxFreeFormNumber = tmpRequestDetails.ReturnValue
            tmpReturnValue = True
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Failed getting taxfree form number entered", 0, _errorInfo)
        End If

        Return tmpReturnValue

    End Function

    ''' <summary>
    ''' Returns False when the request fails, so a failed check never starts key entry.
    ''' </summary>
    Private Function DoesOperatorWantToKeyEnterCard() As Boolean

        ' False by default, so a failed status request never switches to keyed entry.
        Dim tmpReturnValue As Boolean = False
        Dim tmpRequestDetails As New RequestDetails

        ' A status query only. It reads whether Key Card was pressed since the last check.
        tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.REQUEST_EZI_CHECK_KEYCARD_STATUS

        tmpRequestDetails = _deviceRequestHandler.Invoke(tmpRequestDetails)
        If (tmpRequestDetails.Success) Then
            ' The handler's flag is returned as is when the request succeeds.
            tmpReturnValue = tmpRequestDetails.KeyCardButtonPressed
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Failed checking key card button pressed", 0, _errorInfo)
        End If

        Return tmpReturnValue

    End Function

    ''' <summary>
    ''' The message is reset to msgNone so the first tick draws the default message even if it was
    ''' shown before.
    ''' </summary>
    Private Sub StartStatusMessageTimer()

        ' Reset before each enquiry so the first tick with no gateway text always draws the
        ' processing message.
        _currentMessage = GuardianServerUtils.Message.msgNone

        ' A new timer is created on every start, and EndStatusMessageTimer stops it and drops the
        ' reference.
        _statusMessageTimer = New Timer

        ' Tick events run HandleStatusMessageTimerEvent, which polls the processor for status
        ' text.
        AddHandler _statusMessageTimer.Tick, AddressOf HandleStatusMessageTimerEvent
        ' Polls the gateway for a status message every 200 ms.
        _statusMessageTimer.Interval = 200
        _statusMessageTimer.Enabled = True

    End Sub

    Private Sub EndStatusMessageTimer()
        ' Checked because the timer field is Nothing outside an enquiry.
        If _statusMessageTimer IsNot Nothing Then
            _statusMessageTimer.Stop()
        End If

        ' Cleared so a later start creates its own timer.
        _statusMessageTimer = Nothing

    End Sub

    ''' <summary>
    ''' Does nothing until a processor exists.
    ''' </summary>
    Private Sub HandleStatusMessageTimerEvent(sender As Object, e As EventArgs)

        ' The timer can fire only while a processor exists, but the check also covers a tick that
        ' arrives first.
        If _transactionProcessor Is Nothing Then
            Return
        End If

        Dim prStatusMessage As String = ""

        ' Returns the gateway's current status text, or an empty string when there is none.
        prStatusMessage = _transactionProcessor.GetStatusMessage()

        ' When the gateway has no text, the default message is redrawn only if it is not already
        ' showing. Gateway text is redrawn on every tick.
        If prStatusMessage.Length = 0 Then
            'Use default message
            If _currentMessage = GuardianServerUtils.Message.msgProcessingTransaction Then
                Return
            End If

            If Not DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgProcessingTransaction) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Failed displaying message", 0, _errorInfo)
            End If

            _currentMessage = GuardianServerUtils.Message.msgProcessingTransaction
        Else
            ' msgNone with text makes DisplayMessage show the gateway's own words instead of a
            ' stock message.
            If Not DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgNone, prStatusMessage) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, TextUtils.Concatenate("Failed displaying PayRouter status message [", prStatusMessage, "]"), 0, _errorInfo)
            End If

            ' Reset to msgNone so that, once the gateway text clears, the next empty tick redraws
            ' the processing message.
            _currentMessage = GuardianServerUtils.Message.msgNone
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 only when the operation completes. Cancel, error and invalid input all return 1,
    ''' and only an error shows a message to the operator.
    ''' </summary>
    Public Function ProcessOperation(ByRef transactionInfo As TransactionInfo, ByVal operation As GuardianServerUtils.TaxfreeOperation) As Integer

        ' 1 unless the final state is StateOperationCompleted. Every early return below also gives
        ' 1.
        Dim tmpReturnValue As Integer = 1

        ' These early returns happen before a processor exists, so nothing is logged in or shown
        ' to the operator.
        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Null values(s) passed", 0, _errorInfo)
            Return tmpReturnValue
        End If

        ' The constructor leaves these members Nothing when it received a null argument. These
        ' checks catch that here.
        If _configuration Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Configuration member is nothing", 0, _errorInfo)
            Return tmpReturnValue
        End If

        If _deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "DeviceRequestHandler member is nothing", 0, _errorInfo)
            Return tmpReturnValue
        End If

        If _tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "TillInformation member is nothing", 0, _errorInfo)
            Return tmpReturnValue
        End If


        ' A fresh PayRouter processor is created and logged in on every call, and logged out
        ' before returning.
        Dim tmpState As OperationState = OperationState.StateSelectOperaton

        'Create transaction processor
        _transactionProcessor = New PayRouterProcessor(True, (TextUtils.Concatenate(FileSystem.ParsePath(_configuration.ServerConfig.ConfigFileLocation), _configuration.ServerConfig.ConfigFileName)))
        ' The locale is set before login, so the gateway uses the merchant's language and locale
        ' ID.
        _transactionProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

        ' Tells the operator a gateway connection is being made before the login call blocks.
        DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgConnectToServer)

        'Now login client
        If _transactionProcessor.LoginClient(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing) <> MethodReturnCodes.EXIT_SUCCESS Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Errors, "Failed logging client into PayRouter", 0, _errorInfo)
            _userFriendlyErrorMessage = GuardianServerUtils.ErrorMessage.errorMsgConnectToServer

            tmpState = OperationState.StateErrorOccurred
        Else
            ' Taxfree fields are filled only after a successful login.
            transactionInfo.TaxfreeTransaction = True

            ' The provider setting is compared as text. "1" and "2" select specific providers, and
            ' any other value, including empty, falls back to TAXFREE_GENERAL.
            If _configuration.ServerConfig.TaxfreeProvider = "1" Then
                transactionInfo.TaxFreeProvidedBy = TransactionInfo.TaxFreeProvider.GLOBALBLUE
            ElseIf _configuration.ServerConfig.TaxfreeProvider = "2" Then
                transactionInfo.TaxFreeProvidedBy = TransactionInfo.TaxFreeProvider.PREMIER_SERVICES
            Else
                transactionInfo.TaxFreeProvidedBy = TransactionInfo.TaxFreeProvider.TAXFREE_GENERAL
            End If

            ' The taxfree merchant and client IDs from configuration go onto the transaction for
            ' the gateway calls.
            transactionInfo.TaxfreeMerchantId = _configuration.ServerConfig.TaxfreeMerchantID
            transactionInfo.TaxfreeClientId = _configuration.ServerConfig.TaxfreeClientID

            ' Adds the merchant's currency, name and exponent as the allowed currency for this
            ' transaction.
            transactionInfo.AddAllowedCurrency(_configuration.ServerConfig.MerchantsCurrency, _configuration.ServerConfig.MerchantsCurrencyName, _configuration.ServerConfig.MerchantsCurrencyExponent)

            ' Receipts print the provider's name, address and contact details from this object,
            ' not the till's own details.
            _taxfreeTillInformation = New TillInformation
            ' All seven provider fields are copied, and PrintTaxfreeReceipts receives this object
            ' as the till details.
            _taxfreeTillInformation.MerchantName = _configuration.CommonConfig.TaxFreeProviderDetails.Name
            _taxfreeTillInformation.Address1 = _configuration.CommonConfig.TaxFreeProviderDetails.Address1
            _taxfreeTillInformation.Address2 = _configuration.CommonConfig.TaxFreeProviderDetails.Address2
            _taxfreeTillInformation.Address3 = _configuration.CommonConfig.TaxFreeProviderDetails.Address3
            _taxfreeTillInformation.Address4 = _configuration.CommonConfig.TaxFreeProviderDetails.Address4
            _taxfreeTillInformation.PhoneNumber = _configuration.CommonConfig.TaxFreeProviderDetails.PhoneNumber
            _taxfreeTillInformation.WebAddress = _configuration.CommonConfig.TaxFreeProviderDetails.WebAddress

            ' When a specific operation is passed, the selection screen is skipped and that
            ' operation runs directly.
            If operation = GuardianServerUtils.TaxfreeOperation.SelectOperation Then
                tmpState = OperationState.StateSelectOperaton
            Else
                tmpState = OperationState.StatePerformOperation
                _operation = operation
            End If

        End If

        ' The loop ends only on an error, a cancel or a completed operation.
        Do While tmpState <> OperationState.StateErrorOccurred And tmpState <> OperationState.StateCancelled And tmpState <> OperationState.StateOperationCompleted

            Select Case tmpState

                ' After the operator picks an operation, PromptForOperation returns
                ' StatePerformOperation and the next pass dispatches it.
                Case OperationState.StateSelectOperaton
                    tmpState = PromptForOperation(transactionInfo)

                Case OperationState.StatePerformOperation
                    ' Each operation method returns a terminal state, so the loop always ends
                    ' after one operation.
                    Select Case _operation
                        Case GuardianServerUtils.TaxfreeOperation.IssueNewForm
                            tmpState = IssueTaxfreeForm(transactionInfo)
                        Case GuardianServerUtils.TaxfreeOperation.VoidForm
                            tmpState = VoidTaxfreeForm(transactionInfo)
                        Case GuardianServerUtils.TaxfreeOperation.ReprintForm
                            tmpState = ReprintTaxfreeForm(transactionInfo)
                        ' Any operation other than issue, void or reprint, including reissue, ends
                        ' as an error.
                        Case Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Reissue form functionality is not supported")
                            tmpState = OperationState.StateErrorOccurred
                    End Select

            End Select
        Loop

        ' Only a completed operation returns 0. Cancel and error both return 1.
        If tmpState = OperationState.StateOperationCompleted Then
            tmpReturnValue = 0
        End If

        'Now logout client
        If _transactionProcessor IsNot Nothing AndAlso _transactionProcessor.LoggedIn Then
            DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgDisconnectFromServer)
            _transactionProcessor.LogoutClient()
        End If

        If tmpState = OperationState.StateErrorOccurred Then
            ' The error is shown after logout, with the last main and secondary messages set
            ' during the operation.
            DisplayErrorMessage(_deviceRequestHandler, _userFriendlyErrorMessage, _secondaryErrorMessage)
        End If

        Return tmpReturnValue

    End Function

End Class
