Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.EcommPi
Imports Zenvito.Library.GuardianSimulator

''' <summary>
''' One instance keeps state across the steps of a call and also across calls on the same instance.
''' The donation-enquiry flag and the IFSF cancel flag are not cleared anywhere in this class. The
''' credentials are reassigned at the start of each PayRouter-path transaction and each balance
''' enquiry, and the confirmation flags at the start of each PayRouter-path transaction. The ecomm
''' and Android paths set neither.
''' </summary>
Public Class FullyIntegratedTransaction
    '********************************************************************************
    ' Class Name: FullyIntegratedTransaction
    '
    ' Purpose: This class processes a single transaction (card, fuel card, ecomm,
    ' split tender and fuel balance enquiry) via PayRouter
    '**********************************************************************************

#Region "Private Declarations"
    ' States
    Private Enum TransactionState
        ''' <summary>
        ''' Each value names the step that ProcessTransaction's loop runs next. StateErrorOccurred,
        ''' StateTransactionAborted and StateTransactionComplete end the loop, and every other value
        ''' has its own Case there. StateCompleteTransaction also leaves the loop early, without
        ''' running the completion step, when this instance is a split tender leg.
        ''' </summary>
        StateStartTransaction
        StateCardEnquiry
        StateAuthoriseTransaction
        ''' <summary>
        ''' Step methods start with this value and return it whenever no other state was chosen. A
        ''' step that fails without picking a specific outcome therefore ends the transaction as an
        ''' error. ProcessTransaction then sets the card-removal status to error and shows
        ''' _userFriendlyErrorMessage, unless the IFSF cancel flag is set.
        ''' </summary>
        StateErrorOccurred
        StateTransactionComplete
        ''' <summary>
        ''' Returned when the operator cancels on the till or refuses key entry on an IFSF device.
        ''' It ends the loop with result 1, but unlike StateErrorOccurred it shows no error message
        ''' and does not set the card-removal status to error.
        ''' </summary>
        StateTransactionAborted
        StateReferralTransaction
        StateCompleteTransaction
        ''' <summary>
        ''' Re-enters StartTransaction with subsequentStartTransactionCall True. That skips the till
        ''' key-entry branch, so the card is read on the device even in keyed mode. The card enquiry
        ''' and pre-authorisation steps return it after showing a special-treatment error in an
        ''' ecomm integration.
        ''' </summary>
        StateStartTransactionMaintainLogin
        StateSplitTenders
        StatePreAuthInfo
        StateReceiptInfo
        ''' <summary>
        ''' Reached from ReceiptInfo once the stored transaction for a merchant reference number has
        ''' been found. It runs RRNCardEnquiry, which asks for no extra card data.
        ''' </summary>
        StateRRNCardEnquiry
        ''' <summary>
        ''' Set by AuthoriseTransaction when PayRouter reports TS_CANCELLED.
        ''' CompleteCancelledTransaction then prints both receipt copies and moves to completion
        ''' without calling ConfirmTransaction.
        ''' </summary>
        StateTransctionCancelled
    End Enum

    ' Class fields
    Private _errorInfo As ErrorInfo
    Private _configuration As GuardianConfig = Nothing
    ''' <summary>
    ''' Channel for all device and till traffic. It is invoked with a RequestDetails that describes
    ''' a prompt, a button change or a status poll, and the returned object carries Success,
    ''' RequestSuccessfullySent and the operator's answer. The constructor stores nothing when this
    ''' is Nothing, and both public entry points check it again before use.
    ''' </summary>
    Private _deviceRequestHandler As HandleDeviceRequest
    ''' <summary>
    ''' The constructor does not check this for Nothing. It is only forwarded to the receipt
    ''' printing helpers and to the split tender controller.
    ''' </summary>
    Private _receiptHandler As HandleReceiptData = Nothing
    Private _tillInformation As TillInformation = Nothing
    ''' <summary>
    ''' Stays Nothing until ProcessTransaction or ProcessFuelBalanceEnquiry creates it through
    ''' GetTransactionProcessorObject. Every private step method therefore relies on one of those
    ''' public methods having run first. Each PayRouter-path call replaces the previous processor
    ''' with a new one.
    ''' </summary>
    Private _transactionProcessor As ITransactionProcessor = Nothing
    ''' <summary>
    ''' Forwarded to PrintReceipt in the card paths. The ecomm, Android and cancelled-transaction
    ''' paths pass False to PrintReceipt explicitly instead of this value.
    ''' </summary>
    Private _suppressCustomerreceiptPrinting As Boolean = False

    ' Transaction status message timer fields
    Private _statusMessageTimer As Windows.Forms.Timer
    ''' <summary>
    ''' Category of the most recent failure, written by whichever step fails. ProcessTransaction
    ''' displays it together with _secondaryErrorMessage when the state loop ends in
    ''' StateErrorOccurred. The ecomm and Android paths set it, but nothing on those paths displays
    ''' it.
    ''' </summary>
    Private _userFriendlyErrorMessage As ErrorMessage = ErrorMessage.errorMsgUnknown
    ''' <summary>
    ''' Holds the processor's ErrorInformation.ErrorMessage after a failed card enquiry,
    ''' pre-authorisation status or authorisation. The final error display can then show PayRouter's
    ''' own wording under the general category.
    ''' </summary>
    Private _secondaryErrorMessage As String = ""
    ''' <summary>
    ''' Remembers which standard message the status timer last showed, so the processing message is
    ''' sent once rather than on every tick. StartStatusMessageTimer resets it to msgNone, so the
    ''' first tick of each new phase shows the message again.
    ''' </summary>
    Private _currentMessage As Message = Message.msgNone
    ''' <summary>
    ''' True when this instance is itself one leg of a split tender. StartTransaction then leaves
    ''' the split tender button off. ProcessTransaction also leaves the loop at
    ''' StateCompleteTransaction without printing or confirming, and returns 0.
    ''' </summary>
    Private _processingSplitTender As Boolean = False
    ''' <summary>
    ''' Gate read by ConfirmTransaction. ProcessTransaction sets it to True for each PayRouter-path
    ''' transaction. ReferralTransaction clears it after confirming a referral in the
    ''' rendered-receipt modes, so completion does not confirm a second time. A rejection in
    ''' PromptToCompleteTransaction sets it back so that the cancellation still reaches PayRouter.
    ''' </summary>
    Private _transactionConfirmationRequired As Boolean = True
    ''' <summary>
    ''' Set only by ReferralTransaction, and only in the two rendered-receipt modes.
    ''' CompleteTransaction and PromptToCompleteTransaction read it to learn whether the referral
    ''' step already sent the confirmation.
    ''' </summary>
    Private _transactionOriginallyReferred As Boolean = False

    ''' <summary>
    ''' These three credentials are assigned from configuration by ProcessTransaction on the
    ''' PayRouter path, or by ProcessFuelBalanceEnquiry, and are then passed to the processor calls.
    ''' A token transaction may use the second configured set instead of the primary one.
    ''' </summary>
    Private _merchantId As String = ""
    Private _clientId As String = ""
    Private _password As String = "xxx" ' Should never be left empty string !

    ''' <summary>
    ''' Raised from outside through the IFSFCancelTransaction property. StartTransaction's wait loop
    ''' tests it before anything else on each pass. At the end of ProcessTransaction it suppresses
    ''' both the disconnect message and the error display.
    ''' </summary>
    Private _ifsfCancelTransaction As Boolean = False
    ''' <summary>
    ''' Limits the donation enquiry to one successful send per instance. Nothing clears it, so a
    ''' later sale on the same instance skips the enquiry.
    ''' </summary>
    Private _donationEnquirySent As Boolean = False
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Only stores the collaborators for later calls; no processor work happens here. The optional
    ''' arguments mark this run as a split tender leg and set the customer-receipt suppression value
    ''' that is handed to PrintReceipt.
    ''' </summary>
    Public Sub New(ByRef requestHandler As HandleDeviceRequest, _
                    ByRef receiptHandler As HandleReceiptData, _
                    ByRef configuration As GuardianConfig, _
                    ByRef tillInformation As TillInformation, _
                    Optional ByVal suppressCustomerReceiptPrinting As Boolean = False, _
                    Optional ByVal splitTender As Boolean = False)

        ' Check passed parameters
        If (requestHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing) Then
            ' Returning here leaves every field at its default. ProcessTransaction and
            ' ProcessFuelBalanceEnquiry then fail their own member checks and return 1 rather than
            ' throwing. A single Nothing argument is enough to skip storing all of them, including
            ' the ones that were supplied.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Exit Sub
        End If

        ' Set up objects
        Me._deviceRequestHandler = requestHandler
        ' The receipt handler is stored without a check, unlike the three collaborators tested
        ' above.
        Me._receiptHandler = receiptHandler
        Me._configuration = configuration
        Me._tillInformation = tillInformation
        Me._suppressCustomerreceiptPrinting = suppressCustomerReceiptPrinting
        Me._processingSplitTender = splitTender

    End Sub

    ''' <summary>
    ''' Builds a new processor on each call, with a fixed priority: simulation mode wins over the
    ''' cloud router, and the cloud router wins over PayRouter. The cloud and PayRouter processors
    ''' both get the configuration file path, made by joining the parsed ConfigFileLocation with
    ''' ConfigFileName, plus the XML transaction logging settings. Only the simulator branch reads
    ''' transactionInfo.
    ''' </summary>
    Private Function GetTransactionProcessorObject(ByRef transactionInfo As TransactionInfo) As PayRouter.ITransactionProcessor

        ' Cloud router feature flags come from configuration. DCC is on unless DCCEnabled is
        ' DISABLED, gratuity is on when GratuityPromptTypeOption is non-empty, cashback is on
        ' unless CashbackEnabled is DISABLED, and donations follow DonationsEnabled directly.
        If (Me._configuration.AdminConfig.SimulationMode = True) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Entering Simulation mode, Guardian Server Config File : " + transactionInfo.GuardianConfigId + ", Test case Configuration File :  " + transactionInfo.TestCaseId)
            ' The simulator is built from the transaction's TestCaseId and the transaction itself,
            ' plus the same XML logging settings the real processors get. The log line names both
            ' identifiers so the simulated run can be traced.
            Return New TransactionSimulator(transactionInfo.TestCaseId, transactionInfo, Me._configuration.ServerConfig.LogXmlTransaction, Me._configuration.ServerConfig.LogXmlTransactionFile)
        ElseIf (Me._configuration.AdminConfig.UseRetailCloud = True) Then
            ' Initialise Cloud Pay Router
            Return New CloudPayRouter.CloudPayRouterProcessor(TextUtils.Concatenate( _
                               FileSystem.ParsePath(Me._configuration.ServerConfig.ConfigFileLocation, FileSystem.OS.Windows),
                               Me._configuration.ServerConfig.ConfigFileName), _
                               Me._configuration.ServerConfig.LogXmlTransaction, _
                               Me._configuration.ServerConfig.LogXmlTransactionFile, _
                               Zenvito.Library.GuardianConfiguration.GuardianConfigConstants.DCCTYPE.DISABLED <> Me._configuration.ServerConfig.DCCEnabled, _
                               Not String.IsNullOrEmpty(Me._configuration.ServerConfig.GratuityPromptTypeOption), _
                               Zenvito.Library.GuardianConfiguration.GuardianConfigConstants.CASHBACKENTRY.DISABLED <> Me._configuration.ServerConfig.CashbackEnabled, _
                               Me._configuration.ServerConfig.DonationsEnabled)

        End If

        ' Initialise client ready for transaction processing
        Return New PayRouter.PayRouterProcessor(True, _
                                TextUtils.Concatenate( _
                                FileSystem.ParsePath(Me._configuration.ServerConfig.ConfigFileLocation, FileSystem.OS.Windows),
                                Me._configuration.ServerConfig.ConfigFileName), Me._configuration.ServerConfig.LogXmlTransaction, Me._configuration.ServerConfig.LogXmlTransactionFile)

    End Function

    ''' <summary>
    ''' Brings the card to the point where it has been read, or a card number has been entered, and
    ''' returns the next state. Success gives StateCardEnquiry or StateAuthoriseTransaction. An
    ''' operator split tender request gives StateSplitTenders, an operator cancel gives
    ''' StateTransactionAborted, and anything else gives StateErrorOccurred. limitDataEntryTypes
    ''' narrows the accepted read methods after a fall forward, and subsequentStartTransactionCall
    ''' turns off till key entry on a restart.
    ''' </summary>
    Private Function StartTransaction(ByRef transactionInfo As TransactionInfo, _
                                        ByVal limitDataEntryTypes As Boolean, _
                                        Optional ByVal subsequentStartTransactionCall As Boolean = False) As TransactionState
        ' Used for manually keyed data/swiped transactions

        ' Check passed parameters
        If (transactionInfo Is Nothing) Then
            ' A Nothing transaction is reported with the generic system message before any login
            ' is attempted.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
            Return FullyIntegratedTransaction.TransactionState.StateErrorOccurred
        End If

        Dim exitLoop As Boolean = False
        Dim returnState As TransactionState = TransactionState.StateErrorOccurred
        ' Holds the prompt last sent to the device. The poll loop compares new prompts against it,
        ' so a prompt is sent only when it changes.
        Dim waitForCardMessage As Message = Message.msgProcessingTransaction
        ' Default wait of 120 seconds, counted from entry to this method, so it also covers the
        ' login and the device start call. When WaitForCardTimeOut is positive, the deadline is
        ' set again once the card prompt has been shown. For example, a setting of 45 gives 45
        ' seconds from that moment.
        Dim transactionTimeout As DateTime = DateTime.Now.AddSeconds(120)
        Dim abortTransaction As Boolean = False
        ' True when the existing login is reused because the card has to be read again. The login
        ' step below is then skipped.
        Dim cardReadAssume As Boolean = False

        ' Check if we are already logged in
        If (Me._transactionProcessor.LoggedIn = True) Then
            ' If the card has to be read again then keep the current login,
            ' otherwise log the client out so that it is logged in again
            If (transactionInfo.ResponseReason = ActionCode.ASSUME OrElse _
                    transactionInfo.ResponseReason = ActionCode.CARD_NOT_PRESENT OrElse _
                    transactionInfo.ResponseReason = ActionCode.SWIPE_SCHEMED_CARD OrElse _
                    transactionInfo.ResponseReason = ActionCode.FALL_FORWARD_ALL) Then
                ' For the four response reasons that call for another read, the session stays open
                ' and only the chip and PIN device is reset.
                Me._transactionProcessor.ResetChipAndPinDevice()

                ' Note that we already logged in as holiday check/card enquiry occur within it
                cardReadAssume = True
            Else
                ' Any other reason logs out, so the login below starts a new session. A processor
                ' that is not logged in skips both branches and simply logs in.
                Me._transactionProcessor.LogoutClient()
            End If
        End If

        ' When the session is reused, no connect message is shown and no login is sent.
        If (cardReadAssume = False) Then

            ' Display message to operator
            DisplayMessage(Me._deviceRequestHandler, Message.msgConnectToServer)

            ' Log client in
            If (Me._transactionProcessor.LoginClient(Me._merchantId, Me._clientId, Me._password, Nothing) <> MethodReturnCodes.MethodReturnCode.MRC_OK) Then
                ' A failed login sets the connect-to-server message and skips everything else, so
                ' the method returns StateErrorOccurred.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed logging client into PayRouter", 0, Me._errorInfo)
                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgConnectToServer
                abortTransaction = True
            End If
        End If

        ' Everything below runs only after a successful login or a reused session.
        If (abortTransaction = False) Then

            ' The offline notice is informational only; the steps after it run the same way in
            ' offline mode.
            If Me._configuration.ServerConfig.InformUserInOfflineMode And _
                Me._transactionProcessor.InOfflineMode Then
                DisplayPosOfflineMessage(Me._deviceRequestHandler, "POS IS IN OFFLINE MODE")
            End If

            ' If a token is provided in the incoming XML then this indicates that a customer is using their smart phone as card
            If (transactionInfo.Token.Length > 0) Then
                ' A token stands in for a card read. The card number becomes "TOK:" followed by
                ' the token (token 8f2 gives "TOK:8f2"), entry is marked keyed, and both the
                ' device start call and the card enquiry are skipped.
                transactionInfo.CardNumber = TextUtils.Concatenate("TOK:", transactionInfo.Token)
                transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_KEYED

                ' Omit card enquiry as we already have a card number
                returnState = TransactionState.StateAuthoriseTransaction

            ElseIf ((transactionInfo.TransMode = TransactionInfo.TransactionMode.KEY) And (subsequentStartTransactionCall = False) And (Me._configuration.ServerConfig.KeyCardOnTill = True)) Then
                ' Card number is key entered at the POS
                ' Get card number entry from operator
                If (GetCardNumberEntry(transactionInfo) = False) Then
                    ' This branch runs only on the first call, for keyed mode with KeyCardOnTill
                    ' set. A restart through StateStartTransactionMaintainLogin falls through to
                    ' the device path, even in keyed mode.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed egetting card number entry on till", 0, Me._errorInfo)
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgKeyCardOnTill
                    abortTransaction = True
                Else
                    transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_KEYED
                End If

                ' With a number entered on the till, NoCardEnquiry alone decides the next step. No
                ' device start call is made on this branch.
                If (abortTransaction = False) Then

                    If (Me._configuration.ServerConfig.NoCardEnquiry = True) Then
                        ' Omit card enquiry
                        returnState = TransactionState.StateAuthoriseTransaction
                    Else
                        ' Need to perform card enquiry
                        returnState = TransactionState.StateCardEnquiry
                    End If

                End If
            Else

                ' Set data entry type
                If (transactionInfo.TransMode = TransactionInfo.TransactionMode.KEY) Then
                    ' Keyed data transaction, add on allowed keyed data setting
                    transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_KEYED)
                    ' Keyed mode allows only keyed entry on the device and shows the key-card
                    ' prompt.
                    waitForCardMessage = Message.msgKeyCard

                Else

                    ' Allow card to be inserted or swiped or tapped
                    transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_CHIP)
                    transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_SWIPED)
                    transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_CONTACTLESS)
                    ' Non-keyed mode accepts chip, swipe and contactless reads with a combined
                    ' prompt. AutoKeyEntryOnPed adds keyed entry on the device as well.
                    waitForCardMessage = Message.msgInsertSwipeOrTap

                    ' Check if auto-key entry is enabled and allow key entry if it is
                    If Me._configuration.ServerConfig.AutoKeyEntryOnPed Then
                        transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_KEYED)
                    End If

                    ' Check if we want to limit the type of card the POS user can use
                    ' This is normally initiated by the onboard ECR if it has already attempted/completed card authorisation

                    If limitDataEntryTypes = True Then

                        ' After AuthoriseTransaction reports a fall forward, the accepted methods
                        ' are narrowed according to ResponseReason. For example, CARD_NOT_PRESENT
                        ' removes swipe, contactless and keyed entry, leaving chip only with the
                        ' insert-card prompt. ASSUME and FALL_FORWARD_ALL both leave chip and
                        ' swipe with the same insert-or-swipe prompt.
                        Select Case transactionInfo.ResponseReason

                            Case ActionCode.ASSUME
                                ' Force to chip/swipe
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_CONTACTLESS)
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_KEYED)
                                waitForCardMessage = Message.msgInsertOrSwipe
                            Case ActionCode.CARD_NOT_PRESENT
                                ' Force to chip
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_SWIPED)
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_CONTACTLESS)
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_KEYED)
                                waitForCardMessage = Message.msgInsertCard
                            Case ActionCode.SWIPE_SCHEMED_CARD
                                ' Force to tap
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_SWIPED)
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_CHIP)
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_KEYED)
                                waitForCardMessage = Message.msgInsertTap
                            Case ActionCode.FALL_FORWARD_ALL
                                ' Force to non keyed-method
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_CONTACTLESS)
                                transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DE_KEYED)
                                waitForCardMessage = Message.msgInsertOrSwipe
                            ' Any other reason keeps the full set chosen above, including keyed
                            ' entry if AutoKeyEntryOnPed added it.
                            Case Else
                                ' Pass through option, do nothing

                        End Select

                    End If

                End If

                ' The status timer runs while the donation enquiry and the device start call are
                ' in progress. PayRouter's status text is shown during them instead of a fixed
                ' prompt.
                StartStatusMessageTimer()

                ' The donation enquiry is sent only for sales with donations enabled, and succeeds
                ' at most once per instance. A failure records errorMsgDonationEnquiry but does
                ' not stop the transaction. It also leaves the flag clear, so a later start on
                ' this instance sends the enquiry again.
                If (transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_SALE AndAlso _
                        Me._configuration.ServerConfig.DonationsEnabled AndAlso _
                        Not Me._donationEnquirySent) Then

                    If (Me._transactionProcessor.DonationEnquiry(Me._merchantId, Me._clientId, Me._password, Nothing, transactionInfo) <> MethodReturnCodes.MethodReturnCode.MRC_OK) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Donation enquiry failed", 0, Me._errorInfo)
                        Me._userFriendlyErrorMessage = ErrorMessage.errorMsgDonationEnquiry
                    Else
                        Me._donationEnquirySent = True
                    End If
                End If

                ' Attempt to start transaction
                If (Me._transactionProcessor.StartTransaction(Me._merchantId, Me._clientId, Me._password, _
                                Me._configuration.AdminConfig.PedLanguage, _
                                Nothing, transactionInfo, _
                                Me._tillInformation) <> MethodReturnCodes.MethodReturnCode.MRC_OK) Then

                    ' The timer is stopped before returning, so no tick is left to draw over the
                    ' error display that follows. returnState still holds StateErrorOccurred at
                    ' this point.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "StartTransaction processsing failed", 0, Me._errorInfo)
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                    EndStatusMessageTimer()
                    Return returnState
                End If

                ' Inhibit status timer as we are about to display a message
                EndStatusMessageTimer()

                ' Display message back to operator (do not wait for a card if it cannot be displayed)
                exitLoop = Not DisplayMessage(Me._deviceRequestHandler, waitForCardMessage)

                ' If the card prompt could not be displayed, exitLoop is already True, the poll
                ' loop is skipped and the method returns StateErrorOccurred. The cancel button is
                ' always offered, and the key-card button is offered unless DisableKeyEntryOnUI is
                ' set.
                EnableDisableCancelButton(True)
                EnableDisableKeyCardButton(Not Me._configuration.ServerConfig.DisableKeyEntryOnUI)

                ' Split tender is offered only when SplitCardTendering equals this exact text and
                ' this instance is not already a split tender leg. Any other text leaves the
                ' button off.
                If Me._configuration.ServerConfig.SplitCardTendering = "Card split tendering is controlled by Credit Card Add-in" Then
                    If Not Me._processingSplitTender Then
                        EnableDisableSplitTenderButton(True)
                    End If
                End If

                ' Set time we will wait for insertion/tapping of card
                If (Me._configuration.ServerConfig.WaitForCardTimeOut > 0) Then
                    transactionTimeout = DateTime.Now.AddSeconds(Me._configuration.ServerConfig.WaitForCardTimeOut)
                End If

                ' Loop until we detect that card has been inserted/tapped/swiped or if we timeout
                While Not exitLoop

                    ' Each pass pumps the Windows message queue so that status timer ticks and the
                    ' till's button clicks get handled. It then checks, in this order: IFSF
                    ' cancel, operator cancel, key-card request, split tender request, and finally
                    ' the card reader status. Only the reader branch tests the timeout, and each
                    ' check is a separate round trip through the device handler.
                    Application.DoEvents()

                    If (Me._ifsfCancelTransaction = True) Then

                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "POS wants to abort transaction...", 0, Me._errorInfo)
                        ' An IFSF cancel leaves returnState at StateErrorOccurred with the
                        ' POS-aborted message. ProcessTransaction still skips the error display
                        ' and the disconnect message, because the flag is still set.
                        Me._userFriendlyErrorMessage = ErrorMessage.errorMsgPosAbortedTransaction

                        exitLoop = True
                    ElseIf (DoesOperatorWantToCancelTransaction() = True) Then

                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Operator wants to abort the transaction...")
                        ' An operator cancel ends with StateTransactionAborted, which
                        ' ProcessTransaction returns as 1 without any error display.
                        returnState = TransactionState.StateTransactionAborted

                        exitLoop = True

                        EnableDisableCancelButton(False)
                        EnableDisableKeyCardButton(False)
                        EnableDisableSplitTenderButton(False)

                    ElseIf (DoesOperatorWantToKeyEnterCard() = True) Then

                        ' The operator chose key entry. KEY mode is possible only when no non-zero
                        ' gratuity was requested and no donation was accepted; then, with
                        ' CustomerNotPresentEnabled, a customer-absent answer selects KEY, and
                        ' otherwise TransMode keeps its value. If a donation was accepted, or a
                        ' gratuity of, say, 150 was sent, MANUAL is forced.
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Operator wants to key enter a card number...")

                        EnableDisableCancelButton(False)
                        EnableDisableKeyCardButton(False)
                        EnableDisableSplitTenderButton(False)

                        ' Set transaction mode to be keyed data if we have not already
                        ' started gratuity or donation dialog
                        If ((transactionInfo.GratuityRequestSent = False OrElse TextUtils.ConvertToInt(transactionInfo.GratuityAmount) = 0) And transactionInfo.DonationAccepted = False) Then
                            If (Me._configuration.ServerConfig.CustomerNotPresentEnabled = True) Then
                                If (PromptIsCustomerPresent(Me._deviceRequestHandler) = False) Then
                                    ' Customer is not present and so key enter card number
                                    transactionInfo.TransMode = TransactionInfo.TransactionMode.KEY
                                End If
                            End If
                        Else
                            transactionInfo.TransMode = TransactionInfo.TransactionMode.MANUAL
                        End If

                        ' Entry is marked keyed whichever mode was picked above.
                        transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_KEYED

                        ' Key entry chosen during the wait follows the same NoCardEnquiry rule as
                        ' a number entered on the till.
                        If (Me._configuration.ServerConfig.NoCardEnquiry = True) Then
                            ' Omit card enquiry
                            returnState = TransactionState.StateAuthoriseTransaction
                        Else
                            ' Need to perform card enquiry
                            returnState = TransactionState.StateCardEnquiry
                        End If

                        exitLoop = True
                    ElseIf (DoesOperatorWantToSplitTenders() = True) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Operator wants to split tender...")

                        ' The display is cleared before the split tender step takes over.
                        ' SplitTenderController is later given this same transactionInfo.
                        DisplayMessage(Me._deviceRequestHandler, Message.msgNone)

                        exitLoop = True
                        returnState = TransactionState.StateSplitTenders

                    Else

                        ' Check the status of the card reader
                        System.Windows.Forms.Application.DoEvents()
                        ' The status call also receives transactionInfo. The tagged-card case
                        ' below reads CardClassification from it immediately afterwards.
                        Select Case (Me._transactionProcessor.GetCardReaderStatus(Me._merchantId, Me._clientId, Me._password, Nothing, transactionInfo))

                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_UNAVAILABLE

                                ' A missing reader ends the wait as an error with the
                                ' reader-unavailable message.
                                DisplayMessage(Me._deviceRequestHandler, Message.msgReaderUnavailable)
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Card Reader is unavailable.. aborting transaction", 0, Me._errorInfo)
                                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgCardReaderUnavailable

                                exitLoop = True

                                EnableDisableCancelButton(False)
                                EnableDisableKeyCardButton(False)
                                EnableDisableSplitTenderButton(False)

                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_IDLE

                                ' While the reader is idle, the prompt is sent only if it would
                                ' change, so the device is not sent the same text on every poll.
                                ' The wording depends on whether contactless is still allowed
                                ' after any narrowing above.
                                If (transactionInfo.IsStartTransactionDataEntryTypeAllowed(TransactionInfo.DataEntryType.DE_CONTACTLESS)) Then

                                    If (waitForCardMessage <> Message.msgInsertSwipeOrTap) Then

                                        DisplayMessage(Me._deviceRequestHandler, Message.msgInsertSwipeOrTap)
                                        waitForCardMessage = Message.msgInsertSwipeOrTap
                                    End If
                                Else

                                    If (waitForCardMessage <> Message.msgInsertOrSwipe) Then

                                        DisplayMessage(Me._deviceRequestHandler, Message.msgInsertOrSwipe)
                                        waitForCardMessage = Message.msgInsertOrSwipe
                                    End If
                                End If

                            ' These two statuses record DE_CHIP as the entry method and then
                            ' follow the NoCardEnquiry rule.
                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_KEYED, _
                                    PayRouterProcessor.CurrentCardReaderStatus.CRS_MANUALLY_ENTERED

                                ' Card has been detected, so now perform remaining tasks
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_CHIP

                                If (Me._configuration.ServerConfig.NoCardEnquiry = True) Then
                                    ' Omit card enquiry
                                    returnState = TransactionState.StateAuthoriseTransaction
                                Else
                                    ' Need to perform card enquiry
                                    returnState = TransactionState.StateCardEnquiry
                                End If

                                exitLoop = True

                                EnableDisableCancelButton(False)
                                EnableDisableKeyCardButton(False)
                                EnableDisableSplitTenderButton(False)

                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_TAGGED

                                ' Card has been detected, so now perform remaining tasks
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_CONTACTLESS

                                ' A tapped fuel card always goes to card enquiry, even with
                                ' NoCardEnquiry set, because CardEnquiry is where fuel products
                                ' are checked. Other tapped cards skip the enquiry when
                                ' NoCardEnquiry is on or TappedCardEnquiry is off.
                                If (transactionInfo.CardClassification = TransactionInfo.CardClass.CC_FUEL_CARD) Then
                                    ' If we are dealing with a tagged fuel card then we must first perform a card enquiry..
                                    ' ...which will determine what the fuel amount can be...

                                    returnState = TransactionState.StateCardEnquiry

                                ElseIf (Me._configuration.ServerConfig.NoCardEnquiry = True) OrElse (Me._configuration.ServerConfig.TappedCardEnquiry = False) Then
                                    ' If PayRouter has been setup not to perform card enquiries on all handsets..
                                    ' ...For non chip cards, omit card enquiry
                                    returnState = TransactionState.StateAuthoriseTransaction
                                Else
                                    ' ..otherwise, perform it anyway - for everything else,
                                    returnState = TransactionState.StateCardEnquiry
                                End If

                                exitLoop = True

                                EnableDisableCancelButton(False)
                                EnableDisableKeyCardButton(False)
                                EnableDisableSplitTenderButton(False)

                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_CHIP_AND_PIN_DEVICE

                                ' Card has been detected, so now perform remaining tasks
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_KEYED

                                ' For the NoCard and ApiSingleTransaction integrations,
                                ' IfsfPromptKeyEntryAllowed lets the operator refuse key entry,
                                ' which aborts. Otherwise IfsfKeydPromptIfPresent sets MANUAL, and
                                ' a customer-absent answer then switches to KEY unless a non-zero
                                ' gratuity was requested.
                                If (Me._configuration.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.NoCard OrElse Me._configuration.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.ApiSingleTransaction) Then
                                    If (Me._configuration.ServerConfig.IfsfPromptKeyEntryAllowed AndAlso PromptKeyEntryAllowed(Me._deviceRequestHandler) = False) Then
                                        returnState = TransactionState.StateTransactionAborted
                                        exitLoop = True
                                    Else
                                        If (Me._configuration.ServerConfig.IfsfKeydPromptIfPresent) Then
                                            transactionInfo.TransMode = TransactionInfo.TransactionMode.MANUAL
                                            If (transactionInfo.GratuityRequestSent = False OrElse TextUtils.ConvertToInt(transactionInfo.GratuityAmount) = 0) Then
                                                If (PromptIsCustomerPresent(Me._deviceRequestHandler) = False) Then
                                                    transactionInfo.TransMode = TransactionInfo.TransactionMode.KEY
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' exitLoop is already True here only after a refused key entry.
                                ' That abort is therefore not replaced by an enquiry or
                                ' authorisation state.
                                If (exitLoop = False) Then
                                    If (Me._configuration.ServerConfig.NoCardEnquiry = True) Then
                                        returnState = TransactionState.StateAuthoriseTransaction
                                    Else
                                        returnState = TransactionState.StateCardEnquiry
                                    End If
                                End If

                                ' Set unconditionally, so the wait ends for this status whether or
                                ' not key entry was refused.
                                exitLoop = True

                                EnableDisableCancelButton(False)
                                EnableDisableKeyCardButton(False)
                                EnableDisableSplitTenderButton(False)

                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_SWIPED, _
                                    PayRouterProcessor.CurrentCardReaderStatus.CRS_MANUAL_CLASSIFY, _
                                    PayRouterProcessor.CurrentCardReaderStatus.CRS_MANUAL_ENTRY

                                ' All three statuses are recorded as swiped before the
                                ' DisableNonChipSwipe check.
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_SWIPED

                                ' With DisableNonChipSwipe set, a swipe ends the wait as an error
                                ' with the swipe-disabled message instead of going on.
                                If (Me._configuration.ServerConfig.DisableNonChipSwipe = True) Then
                                    ' Card swiping is disabled
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Card swiping disabled...")

                                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgCardSwipeDisabled
                                    returnState = TransactionState.StateErrorOccurred

                                Else

                                    If (Me._configuration.ServerConfig.NoCardEnquiry = True) Then
                                        ' Omit card enquiry
                                        returnState = TransactionState.StateAuthoriseTransaction
                                    Else
                                        ' Need to perform card enquiry
                                        returnState = TransactionState.StateCardEnquiry
                                    End If
                                    EnableDisableCancelButton(False)
                                    EnableDisableKeyCardButton(False)
                                    EnableDisableSplitTenderButton(False)
                                End If

                                exitLoop = True

                            ' A cancel pressed on the card device keeps StateErrorOccurred with
                            ' the customer-abort message. Unlike an operator cancel on the till,
                            ' it is shown as an error at the end.
                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_CLIENT_ABORTED

                                ' User has pressed abort button
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Customer wished to abort transaction...", 0, Me._errorInfo)
                                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgCustomerAbort

                                exitLoop = True

                                EnableDisableCancelButton(False)
                                EnableDisableKeyCardButton(False)
                                EnableDisableSplitTenderButton(False)

                            ' The statuses from here to the end of the Select only change the
                            ' prompt, and only when it differs from the one last shown; the loop
                            ' keeps waiting.
                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_FORCE_INSERT ' Force insert
                                ' Display message back to operator
                                If (waitForCardMessage <> Message.msgInsertCard) Then

                                    DisplayMessage(Me._deviceRequestHandler, Message.msgInsertCard)
                                    waitForCardMessage = Message.msgInsertCard
                                End If
                            Case PayRouterProcessor.CurrentCardReaderStatus.CTRS_INSERT_OR_SWIPE
                                ' Display message back to operator
                                If (waitForCardMessage <> Message.msgInsertOrSwipe) Then

                                    DisplayMessage(Me._deviceRequestHandler, Message.msgInsertOrSwipe)
                                    waitForCardMessage = Message.msgInsertOrSwipe
                                End If
                                ' Display message back to operator
                            Case PayRouterProcessor.CurrentCardReaderStatus.CTRS_PROCESSING_TRANSACTION ' Processing
                                If (waitForCardMessage <> Message.msgProcessingTransaction) Then

                                    DisplayMessage(Me._deviceRequestHandler, Message.msgProcessingTransaction)
                                    waitForCardMessage = Message.msgProcessingTransaction
                                End If
                                ' Display message back to operator
                            Case PayRouterProcessor.CurrentCardReaderStatus.CTRS_REMOVE_CARD  ' Remove
                                If (waitForCardMessage <> Message.msgRemoveCard) Then

                                    DisplayMessage(Me._deviceRequestHandler, Message.msgRemoveCard)
                                    waitForCardMessage = Message.msgRemoveCard

                                End If
                                ' Display message back to operator
                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_CARD_BLOCKED ' Card Blocked
                                ' A blocked card only changes the prompt; the wait goes on until
                                ' another card, an operator action or the timeout ends it.
                                If (waitForCardMessage <> Message.msgCardNotAccepted) Then

                                    DisplayMessage(Me._deviceRequestHandler, Message.msgCardNotAccepted)
                                    waitForCardMessage = Message.msgCardNotAccepted
                                End If
                            ' The re-tap prompt is sent on every poll while this status lasts,
                            ' without comparing against the last prompt.
                            Case PayRouterProcessor.CurrentCardReaderStatus.CRS_RE_TAP  ' Re-Tap
                                ' Display message back to operator
                                DisplayMessage(Me._deviceRequestHandler, Message.msgReTap)
                        End Select

                        ' Check if we have timed out whilst waiting for insertion/tap/swipe
                        If (exitLoop = False AndAlso (DateTime.Compare(DateTime.Now, transactionTimeout) > 0)) Then
                            ' The timeout is tested only when nothing above ended the wait. A
                            ' DateTime.Compare result above zero means the current time is already
                            ' past the deadline.
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "System timeout waiting for card to be inserted/tapped/swiped", 0, Me._errorInfo)
                            ' Timeout
                            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgCardTimeout

                            exitLoop = True

                            EnableDisableCancelButton(False)
                            EnableDisableKeyCardButton(False)
                            EnableDisableSplitTenderButton(False)
                        End If

                        System.Windows.Forms.Application.DoEvents()

                    End If

                End While

                ' Remove any display message
                If (returnState <> TransactionState.StateErrorOccurred) Then
                    ' Unless an error ended the wait, the processing message replaces the card
                    ' prompt before the next step starts.
                    DisplayMessage(Me._deviceRequestHandler, Message.msgProcessingTransaction, , True)
                End If

            End If

        End If

        Return returnState

    End Function

    ''' <summary>
    ''' Asks PayRouter about the card read in StartTransaction, then collects the extra data the
    ''' card requires, in a fixed order, before authorisation. In balance enquiry mode every prompt
    ''' is skipped and success is reported as StateAuthoriseTransaction, which
    ''' ProcessFuelBalanceEnquiry treats as the go-ahead. Any failure returns StateErrorOccurred. A
    ''' special-treatment error in an ecomm integration returns StateStartTransactionMaintainLogin,
    ''' so the card is read again.
    ''' </summary>
    Private Function CardEnquiry(ByRef transactionInfo As TransactionInfo, Optional ByVal balanceEnquiryMode As Boolean = False) As TransactionState
        ' If a card is inserted then this method obtains key information from the card prior to authorisation
        ' Key information obtained is
        ' -> Holiday check result
        ' -> Expiry date
        ' -> Start date (maestro/solo cards)
        ' -> Issue umber (maestro/solo cards)

        ' Note that CARD ENQUIRY RESPONSE (451) or AUTHORISE RESPONSE (601) message is sent by
        ' PayRouter depending upon it is configured

        Dim returnState As TransactionState = TransactionState.StateErrorOccurred

        ' Check passed parameters
        If (transactionInfo Is Nothing) Then
            ' A Nothing transaction sets the system message and skips the enquiry; the timer stop
            ' at the end still runs.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
        Else

            Dim cardEnquiryInfo As New CurrencyInfo
            Dim abortTransaction As Boolean = False
            Dim cardEnquiryOk As Boolean = False

            ' Start status timer as we are about to carry out the card enquiry
            StartStatusMessageTimer()

            ' Attempt the card enquiry
            Select Case Me._transactionProcessor.CardEnquiry(Me._merchantId, Me._clientId, _
                                                                Me._password, Nothing, transactionInfo, cardEnquiryInfo, , , , Not balanceEnquiryMode)
                ' A plain enquiry error keeps PayRouter's text as the secondary message and ends
                ' in StateErrorOccurred. Any return code this Select does not handle gives the
                ' same state without setting a message.
                Case MethodReturnCodes.MethodReturnCode.MRC_ERROR
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Card Enquiry request failed", 0, Me._errorInfo)
                    Me._secondaryErrorMessage = Me._transactionProcessor.ErrorInformation.ErrorMessage
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                ' Special treatment restarts the card read only for an ecomm integration, with no
                ' token and an error number outside the four TRM-related codes. Every other
                ' combination ends as an error without a display. For example, any integration
                ' type other than Ecomm always ends as an error here.
                Case MethodReturnCodes.MethodReturnCode.MRC_SPECIAL_TREATMENT
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Card Enquiry request failed", 0, Me._errorInfo)
                    Me._secondaryErrorMessage = Me._transactionProcessor.ErrorInformation.ErrorMessage
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing

                    ' Inhibit status timer as we are about to display a message
                    EndStatusMessageTimer()

                    If Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_NO_SELECTED_CURRENCIES_FROM_TRM Or _
                        Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_MERCHANT_UNKNOW Or _
                            Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_AUTHENTIFICATION_FAILED_TRM_MISSING Or _
                                Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_TRM_MERCHANT_CANDIDATE Or _
                                    transactionInfo.Token.Length > 0 Or _
                                            Me._configuration.CommonConfig.IntegrationType <> GuardianConfigConstants.IntegrationType.Ecomm Then

                        ' No display message for this case, otherwise we go in an infinite dispaly message loop
                        returnState = TransactionState.StateErrorOccurred
                    Else
                        ' The error is shown first and the processing message restored before the
                        ' restart, so the operator sees why the card is being asked for again.
                        DisplayErrorMessage(Me._deviceRequestHandler, Me._userFriendlyErrorMessage, Me._secondaryErrorMessage)
                        ' display the balancing message and return to transaction processing state
                        DisplayMessage(Me._deviceRequestHandler, Message.msgProcessingTransaction, , False)
                        returnState = TransactionState.StateStartTransactionMaintainLogin

                    End If

                Case MethodReturnCodes.MethodReturnCode.MRC_OK
                    cardEnquiryOk = True
            End Select

            ' cardEnquiryOk is set only for MRC_OK, so the prompts below run only after a
            ' successful enquiry.
            If (cardEnquiryOk) Then

                ' Inhibit status timer as we are about to display a message
                EndStatusMessageTimer()

                ' The enquiry call above already received the negation of balanceEnquiryMode as
                ' its last argument, so the mode also reaches the processor.
                If (balanceEnquiryMode = False) Then

                    ' Check expiry date requirement
                    If (abortTransaction = False AndAlso transactionInfo.ExpiryDate.Length = 0 AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.EXPIRY_DATE) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        ' Expiry date is asked for only when the card did not supply one. The
                        ' other fields below are asked for whenever the card marks them as
                        ' anything other than NOT_REQUIRED.
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.EXPIRY_DATE, transactionInfo) = False)
                    End If

                    ' Check start date requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.START_DATE) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        ' Each check runs only while abortTransaction is False, so the first
                        ' failed entry skips every later prompt. GetTransactionDataEntry returns
                        ' False when the device request fails, not when the value entered is
                        ' empty.
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.START_DATE, transactionInfo) = False)
                    End If

                    ' Check issue number requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.ISSUE_NUMBER) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.ISSUE_NUMBER, transactionInfo) = False)
                    End If

                    ' Check CV2 data entry requirement - if refund, then do not obtain it
                    If (abortTransaction = False _
                            AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.CV2) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_REFUND _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_CHQREFIDENT _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_PSSREFUND) Then

                        ' CV2, address digits and postal code are never asked for in the three
                        ' refund transaction types, even when the card requires them.
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.CV2, transactionInfo) = False)
                    End If

                    ' Check address digits data entry requirement
                    If (abortTransaction = False _
                            AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.ADDRESS_DIGITS) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_REFUND _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_CHQREFIDENT _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_PSSREFUND) Then

                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.ADDRESS_DIGITS, transactionInfo) = False)
                    End If

                    ' Check postal code data entry requirement
                    If (abortTransaction = False _
                            AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.POSTAL_CODE) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_REFUND _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_CHQREFIDENT _
                            AndAlso transactionInfo.TransType <> TransactionInfo.TransactionType.TRAN_PSSREFUND) Then

                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.POSTAL_CODE, transactionInfo) = False)
                    End If

                    ' Check reference 1 requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.REFERENCE_1) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.REFERENCE_1, transactionInfo) = False)
                    End If

                    ' Check reference 2 requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.REFERENCE_2) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.REFERENCE_2, transactionInfo) = False)
                    End If

                    ' Check reference 3 requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.REFERENCE_3) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.REFERENCE_3, transactionInfo) = False)
                    End If

                    ' Check reference 4 requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.REFERENCE_4) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.REFERENCE_4, transactionInfo) = False)
                    End If

                    ' Check odometer reading data entry requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.ODOMETER_READING) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.ODOMETER_READING, transactionInfo) = False)
                    End If

                    ' Check registration number requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.REGISTRATION_NUMBER) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.REGISTRATION_NUMBER, transactionInfo) = False)
                    End If

                    ' Check product restriction requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.FUEL_PRODUCT_RESTRICTION) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.FUEL_PRODUCT_RESTRICTION, transactionInfo) = False)
                    End If

                    ' Check supplementary id requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.SUPPLEMENTARY_ID) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.SUPPLEMENTARY_ID, transactionInfo) = False)
                    End If

                    ' Check driver code
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.DRIVER_CODE) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.DRIVER_CODE, transactionInfo) = False)
                    End If

                    'Check order id
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.ORDER_ID) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.ORDER_ID, transactionInfo) = False)
                    End If

                    ' Check vehicle code - only prompt if no driver code has been obtained
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.VEHICLE_CODE) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED AndAlso
                            transactionInfo.DriverCode.Length = 0) Then
                        ' Vehicle code is asked for only while DriverCode is still empty, so a
                        ' driver code entered above suppresses this prompt.
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.VEHICLE_CODE, transactionInfo) = False)
                    End If

                    ' Check vehicle registration
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.VEHICLE_REGISTRATION) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetTransactionDataEntry(TransactionInfo.DataFields.VEHICLE_REGISTRATION, transactionInfo) = False)
                    End If

                    ' Check fuel client reference requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.FUEL_CLIENT_REFERENCE) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        ' GetFuelClientReferenceEntry always returns True, so this field can never
                        ' abort the transaction.
                        abortTransaction = (GetFuelClientReferenceEntry(transactionInfo) = False)
                    End If

                    ' Check driver ID requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.DRIVER_ID) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        ' For driver ID and international card, a False from AskQuestion aborts
                        ' the transaction, and no error message is set for it.
                        abortTransaction = (AskQuestion(Me._deviceRequestHandler, "Check Driver ID?") = False)
                    End If

                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.INTERNATIONAL_CARD) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (AskQuestion(Me._deviceRequestHandler, "Is international card?") = False)
                    End If

                    ' Check for additional PSS info
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.ADDITIONAL_INFO) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        ' The additional info, unencrypted id and work order helpers all return
                        ' True even when their request fails, so these optional fields never
                        ' abort.
                        abortTransaction = (GetAdditionalInfoEntry(transactionInfo) = False)
                    End If

                    ' Check for unencrypted id
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.UNENCRYPTED_ID) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetUnEncryptedIdEntry(transactionInfo) = False)
                    End If

                    ' Check work order requirement
                    If (abortTransaction = False AndAlso transactionInfo.GetDataFieldRequirement(TransactionInfo.DataFields.WORK_ORDER) <> TransactionInfo.DataFieldRequirement.NOT_REQUIRED) Then
                        abortTransaction = (GetWorkOrderEntry(transactionInfo) = False)
                    End If

                    ' Finally, if not aborting, carry on with authorisation
                    ' but check for one more conditions first

                    If (abortTransaction = False) Then

                        ' The cashback prompt and the fuel product check never both run. Cashback
                        ' is offered for a sale when the card allows cash-only transactions,
                        ' cashback is enabled and no gratuity amount is set; only when that test
                        ' fails does a fuel card get the product check.
                        If (transactionInfo.IsTransactionTypeAllowed(TransactionInfo.TransactionType.TRAN_CASHONLY) _
                                AndAlso Me._configuration.ServerConfig.CashbackEnabled <> GuardianConfigConstants.CASHBACKENTRY.DISABLED _
                                AndAlso transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_SALE _
                                AndAlso TextUtils.ConvertToInt(transactionInfo.GratuityAmount) = 0) Then

                            ' GetCashbackEntry returns False when its request could not be sent or
                            ' the terminal cashback call failed, and that False aborts the
                            ' transaction here.
                            abortTransaction = (GetCashbackEntry(transactionInfo) = False)

                        ElseIf (transactionInfo.CardClassification = TransactionInfo.CardClass.CC_FUEL_CARD) Then
                            ' If we are dealing with a fuel card then check the products that are allowed for this card
                            ' ... and extract the ones that the user has pre-selected for this transaction

                            ' Get any fuel products from the transaction info and see if any fuel products are allowed
                            If (transactionInfo.FuelProductInfo.TransactionProductCount = 0) Then
                                ' A fuel card with no products in the request is rejected before
                                ' the fuel product enquiry is sent.
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Invalid fuel products specified for this fuel card", 0, Me._errorInfo)
                                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgInvalidFuelProducts

                                abortTransaction = True
                            Else
                                ' Get fuel product enquiry before authorisation
                                If Me._transactionProcessor.FuelProductEnquiry(Me._merchantId, Me._clientId, Me._password, _
                                                                                   New ConnectionInfo, transactionInfo) <> MethodReturnCodes.MethodReturnCode.MRC_OK Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing fuel product enquiry", 0, Me._errorInfo)
                                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                                    abortTransaction = True
                                Else
                                    ' AreAllTransactionProductsAllowed is given the
                                    ' PartialFuelAuthorisation setting; a False result rejects the
                                    ' product list with the invalid-products message. Otherwise
                                    ' any disallowed products are logged and the amount is
                                    ' rebuilt.
                                    If Not (transactionInfo.FuelProductInfo.AreAllTransactionProductsAllowed(Me._configuration.ServerConfig.PartialFuelAuthorisation)) Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Invalid fuel products specified for this fuel card", 0, Me._errorInfo)
                                        Me._userFriendlyErrorMessage = ErrorMessage.errorMsgInvalidFuelProducts

                                        abortTransaction = True
                                    Else
                                        If transactionInfo.FuelProductInfo.GetDisallowedProducts().Length > 0 Then
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Following products are not allowed for this card [", transactionInfo.FuelProductInfo.GetDisallowedProducts(), _
                                                                                                                                "], Transaction value is now [", transactionInfo.FuelProductInfo.GetTransactionProductValue(), _
                                                                                                                                "], New ProductString [", transactionInfo.FuelProductInfo.BuildTransactionProductString(), "]"))
                                        End If

                                        ' TransactionAmount is overwritten with
                                        ' GetTransactionProductValue, the same figure logged above
                                        ' next to any disallowed products. The amount authorised
                                        ' therefore follows the product list, not the amount the
                                        ' till originally sent.
                                        transactionInfo.TransactionAmount = transactionInfo.FuelProductInfo.GetTransactionProductValue()
                                    End If

                                End If

                            End If

                        End If

                        ' Check communications with the client
                        If (abortTransaction = False AndAlso AreCommunicationsIntactWithClient()) Then

                            ' All questions has been answered, so get authorisation
                            returnState = TransactionState.StateAuthoriseTransaction
                        Else
                            ' Both branches end in StateErrorOccurred; the communications test
                            ' only decides whether the processing message is set. When a prompt
                            ' caused the abort, the message shown is whatever that step set, if
                            ' anything.
                            If (AreCommunicationsIntactWithClient() = False) Then
                                returnState = TransactionState.StateErrorOccurred

                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Communications with client have failed. Aborting transaction", 0, Me._errorInfo)
                                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                            End If

                            ' Customer wishes to abort the transaction
                            returnState = TransactionState.StateErrorOccurred
                        End If

                    End If

                Else

                    ' Check communications with the client
                    If (abortTransaction = False AndAlso AreCommunicationsIntactWithClient()) Then

                        ' Balance enquiry can carry on
                        returnState = TransactionState.StateAuthoriseTransaction
                    Else
                        ' Balance enquiry mode uses the same communications test. No prompts run
                        ' in this mode, so abortTransaction is always False here.
                        If (AreCommunicationsIntactWithClient() = False) Then
                            returnState = TransactionState.StateErrorOccurred

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Communications with client have failed. Aborting transaction", 0, Me._errorInfo)
                            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                        End If

                        ' Customer wishes to abort the transaction
                        returnState = TransactionState.StateErrorOccurred
                    End If

                End If

            End If

        End If

        ' EndStatusMessageTimer checks for Nothing, so calling it again after an earlier stop does
        ' nothing.
        EndStatusMessageTimer()

        Return returnState
    End Function

    ''' <summary>
    ''' Card enquiry for the merchant-reference path. It makes the same processor call and handles
    ''' errors the same way as CardEnquiry, but asks for no extra card data. On success it goes to
    ''' StatePreAuthInfo when DCC is enabled, or straight to authorisation otherwise.
    ''' </summary>
    Private Function RRNCardEnquiry(ByRef transactionInfo As TransactionInfo, Optional ByVal balanceEnquiryMode As Boolean = False) As TransactionState
        ' Card enquiry for transactions with a merchant reference number

        ' Note that CARD ENQUIRY RESPONSE (451) or AUTHORISE RESPONSE (601) message is sent by
        ' PayRouter depending upon it is configured

        Dim returnState As TransactionState = TransactionState.StateErrorOccurred

        ' Check passed parameters
        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
        Else

            Dim cardEnquiryInfo As New CurrencyInfo
            Dim abortTransaction As Boolean = False
            Dim cardEnquiryOk As Boolean = False

            ' Start status timer as we are about to carry out the card enquiry
            StartStatusMessageTimer()

            ' Attempt the card enquiry
            If (transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_CHQCSREF Or transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_CHQCS) _
                    And Not String.IsNullOrEmpty(transactionInfo.MerchantReferenceNumber) Then
                ' This path reaches the enquiry through ReceiptInfo without any StartTransaction
                ' card read. For the two reference-based types with a reference present, entry and
                ' mode are forced to keyed first.
                transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_KEYED
                transactionInfo.TransMode = TransactionInfo.TransactionMode.KEY
            End If
            Select Case Me._transactionProcessor.CardEnquiry(Me._merchantId, Me._clientId, Me._password, Nothing, transactionInfo, cardEnquiryInfo, , , , Not balanceEnquiryMode)
                Case MethodReturnCodes.MethodReturnCode.MRC_ERROR
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Card Enquiry request failed", 0, Me._errorInfo)
                    Me._secondaryErrorMessage = Me._transactionProcessor.ErrorInformation.ErrorMessage
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                Case MethodReturnCodes.MethodReturnCode.MRC_SPECIAL_TREATMENT
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Card Enquiry request failed", 0, Me._errorInfo)
                    Me._secondaryErrorMessage = Me._transactionProcessor.ErrorInformation.ErrorMessage
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing

                    ' Inhibit status timer as we are about to display a message
                    EndStatusMessageTimer()

                    ' Same rule as in CardEnquiry: only an ecomm integration, without a token and
                    ' with an error number outside the four listed codes, restarts the card read.
                    If Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_NO_SELECTED_CURRENCIES_FROM_TRM Or _
                        Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_MERCHANT_UNKNOW Or _
                            Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_AUTHENTIFICATION_FAILED_TRM_MISSING Or _
                                Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_TRM_MERCHANT_CANDIDATE Or _
                                    transactionInfo.Token.Length > 0 Or _
                                            Me._configuration.CommonConfig.IntegrationType <> GuardianConfigConstants.IntegrationType.Ecomm Then

                        ' No display message for this case, otherwise we go in an infinite dispaly message loop
                        returnState = TransactionState.StateErrorOccurred
                    Else
                        DisplayErrorMessage(Me._deviceRequestHandler, Me._userFriendlyErrorMessage, Me._secondaryErrorMessage)
                        ' display the balancing message and return to transaction processing state
                        DisplayMessage(Me._deviceRequestHandler, Message.msgProcessingTransaction, , False)
                        returnState = TransactionState.StateStartTransactionMaintainLogin

                    End If

                Case MethodReturnCodes.MethodReturnCode.MRC_OK
                    cardEnquiryOk = True
            End Select

            If (cardEnquiryOk) Then

                ' Inhibit status timer as we are about to display a message
                EndStatusMessageTimer()

                ' If card is to be accepted, continue to get transaction data/authorise transaction
                If (abortTransaction = False AndAlso AreCommunicationsIntactWithClient()) Then

                    ' With DCC enabled, the pre-authorisation status is fetched first so the
                    ' operator can be asked about DCC before authorising.
                    If Me._configuration.ServerConfig.DCCEnabled <> GuardianConfigConstants.DCCTYPE.DISABLED Then
                        returnState = TransactionState.StatePreAuthInfo
                    Else
                        ' All questions has been answered, so get authorisation
                        returnState = TransactionState.StateAuthoriseTransaction
                    End If
                Else

                    If (AreCommunicationsIntactWithClient() = False) Then
                        returnState = TransactionState.StateErrorOccurred

                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Communications with client have failed. Aborting transaction", 0, Me._errorInfo)
                        Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                    End If

                    ' Customer wishes to abort the transaction
                    returnState = TransactionState.StateErrorOccurred
                End If

            End If

        End If

        EndStatusMessageTimer()

        Return returnState
    End Function

    ''' <summary>
    ''' Fetches the pre-authorisation status after the reference-number card enquiry when DCC is
    ''' enabled. PreAuthStatus is given processingMessageDisplayed, which starts False; if it is
    ''' True afterwards, the operator is asked whether to go on without DCC. Any return code other
    ''' than the three handled ones ends as an error with no message set.
    ''' </summary>
    Private Function PreAuthInfo(ByRef transactionInfo As TransactionInfo) As TransactionState

        Dim returnState As TransactionState = TransactionState.StateErrorOccurred
        Dim processingMessageDisplayed As Boolean = False
        ' Defaults to True, so when no question is asked the transaction goes on to authorisation.
        Dim accept As Boolean = True

        ' Guard condition
        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
            Return returnState
        End If

        Dim cardEnquiryInfo As New CurrencyInfo
        StartStatusMessageTimer()

        ' Get the pre-authorisation status
        Select Case Me._transactionProcessor.PreAuthStatus(Me._merchantId, Me._clientId, _
                                                            Me._password, Nothing, transactionInfo, cardEnquiryInfo, _
                                                            False, processingMessageDisplayed)
            Case MethodReturnCodes.MethodReturnCode.MRC_ERROR
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Preauth status request failed", 0, Me._errorInfo)
                Me._secondaryErrorMessage = Me._transactionProcessor.ErrorInformation.ErrorMessage
                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                EndStatusMessageTimer()
                Return returnState

            Case MethodReturnCodes.MethodReturnCode.MRC_SPECIAL_TREATMENT
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Preauth status request failed", 0, Me._errorInfo)
                Me._secondaryErrorMessage = Me._transactionProcessor.ErrorInformation.ErrorMessage
                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                EndStatusMessageTimer()

                ' Same special-treatment rule as in the card enquiries. Here every early return
                ' stops the timer itself before leaving.
                If Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_NO_SELECTED_CURRENCIES_FROM_TRM Or _
                    Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_MERCHANT_UNKNOW Or _
                        Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_AUTHENTIFICATION_FAILED_TRM_MISSING Or _
                            Me._transactionProcessor.ErrorInformation.ErrorNumber = ErrorConstants.ERRNUM_TRM_MERCHANT_CANDIDATE Or _
                                transactionInfo.Token.Length > 0 Or _
                                        Me._configuration.CommonConfig.IntegrationType <> GuardianConfigConstants.IntegrationType.Ecomm Then

                    ' No display message for this case, otherwise we go in an infinite dispaly message loop
                    returnState = TransactionState.StateErrorOccurred
                    Return returnState
                Else
                    DisplayErrorMessage(Me._deviceRequestHandler, Me._userFriendlyErrorMessage, Me._secondaryErrorMessage)
                    ' display the balancing message and return to transaction processing state
                    DisplayMessage(Me._deviceRequestHandler, Message.msgProcessingTransaction, , False)
                    returnState = TransactionState.StateStartTransactionMaintainLogin
                    Return returnState

                End If

            Case MethodReturnCodes.MethodReturnCode.MRC_OK
                ' Do nothing
            Case Else
                EndStatusMessageTimer()
                Return returnState
        End Select

        ' if we have processing message displayed then get the confirmation of DCC from the user
        If (processingMessageDisplayed = True) Then
            ' AskQuestion's answer replaces the default of True. This question is asked only when
            ' the status call flagged the processing message.
            accept = AskQuestion(Me._deviceRequestHandler, LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgDCCNotAvailable))
        End If

        ' If exchange rate accepted from the user then go for authorisation or 
        ' if no processing message display, go for authorisation  
        If (accept = True) Then
            returnState = TransactionState.StateAuthoriseTransaction
        Else
            ' user rejected the exchange rate, finish this transaction as no further action required
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Dcc not available. User has chosen not to proceed with the transaction ")
            ' Declining to go on is logged only as information, but it still ends in
            ' StateErrorOccurred, so ProcessTransaction shows whatever error message is currently
            ' recorded.
            returnState = TransactionState.StateErrorOccurred
        End If

        EndStatusMessageTimer()

        Return returnState
    End Function

    ''' <summary>
    ''' First step of the merchant-reference path. It logs in, then looks up the stored transaction
    ''' for the reference number in a separate TransactionInfo, so only TransactionPRN is copied
    ''' into the live transaction. Success leads to StateRRNCardEnquiry. A failed lookup returns
    ''' StateErrorOccurred without setting an error message.
    ''' </summary>
    Private Function ReceiptInfo(ByRef transactionInfo As TransactionInfo) As TransactionState
        Dim returnState As TransactionState = TransactionState.StateErrorOccurred

        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
            Return returnState
        End If

        ' Log client in
        If (Me._transactionProcessor.LoginClient(Me._merchantId, Me._clientId, Me._password, Nothing) <> MethodReturnCodes.MethodReturnCode.MRC_OK) Then
            ' A failed login here ends the path with the connect-to-server message.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed logging client into PayRouter", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgConnectToServer
            Return returnState
        End If

        Dim tranInfo As New TransactionInfo
        tranInfo.MerchantReferenceNumber = transactionInfo.MerchantReferenceNumber

        If Me._transactionProcessor.ReceiptInfo(Me._merchantId, Me._clientId, Me._password, _
                                                Me._clientId, Nothing, tranInfo, New CurrencyInfo, False) = MethodReturnCodes.MethodReturnCode.MRC_OK Then
            returnState = TransactionState.StateRRNCardEnquiry
            transactionInfo.TransactionPRN = tranInfo.TransactionPRN
        End If

        Return returnState
    End Function

    ''' <summary>
    ''' Sends the authorisation, then turns PayRouter's next action and the transaction state it
    ''' reports into the next step. limitDataEntryTypes is reset to False on every call and set to
    ''' True only for a fall forward. ProcessTransaction keeps that value and passes it to the next
    ''' StartTransaction, so the re-read is narrowed.
    ''' </summary>
    Private Function AuthoriseTransaction(ByRef transactionInfo As TransactionInfo, ByRef limitDataEntryTypes As Boolean) As TransactionState
        ' AUTHORISE REQUEST message is sent here and AUTHORISE RESPONSE (601) message is received. This may
        ' contain state/action codes if a warning/error/referral is returned.
        Dim returnState As TransactionState = TransactionState.StateErrorOccurred

        ' Check passed parameters
        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
        Else

            Dim abortTransaction As Boolean = False

            ' Initialise variable
            limitDataEntryTypes = False

            ' Start status timer as we are about to authorise
            StartStatusMessageTimer()

            ' Only the exact "Fully Integrated" configuration mode copies the till's version
            ' information into the transaction before authorising.
            If (Me._configuration.ServerConfig.ConfigurationMode = "Fully Integrated") Then
                ' Business logic for transaction sent in Authorise Request is placed in TillInformation object 
                ' by TillInformation object. No need to send it from client to PayRouter 
                StoreVersionInfoInTransactionInfoObject(Me._tillInformation, transactionInfo)
            End If

            ' Authorise transaction
            If (Me._transactionProcessor.AuthoriseTransaction(Me._merchantId, Me._clientId, Me._password, Nothing, _
                                                                transactionInfo, , , , False) <> MethodReturnCodes.MethodReturnCode.MRC_OK) Then

                ' A failed authorisation keeps PayRouter's text as the secondary message and
                ' returns StateErrorOccurred.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Authorisation processing failed", 0, Me._errorInfo)
                Me._secondaryErrorMessage = Me._transactionProcessor.ErrorInformation.ErrorMessage
                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
            Else

                ' Inhibit status timer as we are about to display a message
                EndStatusMessageTimer()

                ' Check if we now have to request a pin bypass
                If (Me._transactionProcessor.NextActionToPerform = PayRouterProcessor.PerformAction.REQUEST_PIN_BYPASS) Then
                    ' A requested PIN bypass has to succeed before the next action is read.
                    ' PinByPass returns 0 on success, and any other value leaves
                    ' StateErrorOccurred.
                    If (PinByPass(transactionInfo) <> 0) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing pin bypass request", 0, Me._errorInfo)

                        abortTransaction = True
                    End If

                End If

                If (abortTransaction = False) Then
                    ' Get next step in transaction processing from PayRouter
                    Select Case Me._transactionProcessor.NextActionToPerform

                        ' PayRouter wants the card treated as chip, so entry is set to DE_CHIP and
                        ' the card enquiry runs again.
                        Case PayRouterProcessor.PerformAction.INSERT_CARD

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Authorisation response indicates to process the transaction as a chip based transaction. Moving to chip card enquiry stage.")
                            transactionInfo.DataEntry = TransactionInfo.DataEntryType.DE_CHIP
                            returnState = TransactionState.StateCardEnquiry

                        ' A fall forward restarts the card read with the entry methods narrowed by
                        ' ResponseReason. For the four reasons StartTransaction knows, only a
                        ' prompt is shown. For any other reason, receipt information is fetched
                        ' into a new TransactionInfo, marked TS_DECLINED and printed before the
                        ' restart.
                        Case PayRouterProcessor.PerformAction.FALL_FORWARD

                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Authorisation response indicates to fall forward to chip/swipe. Moving to StartTransaction stage.")
                            limitDataEntryTypes = True
                            Dim tranInfo As New TransactionInfo
                            tranInfo.TransactionReference = -1
                            If (transactionInfo.ResponseReason = ActionCode.CARD_NOT_PRESENT OrElse transactionInfo.ResponseReason = ActionCode.FALL_FORWARD_ALL OrElse transactionInfo.ResponseReason = ActionCode.ASSUME) Then
                                DisplayMessage(Me._deviceRequestHandler, Message.msgFallForwardChip)
                            ElseIf (transactionInfo.ResponseReason = ActionCode.SWIPE_SCHEMED_CARD) Then
                                DisplayMessage(Me._deviceRequestHandler, Message.msgFallForwardTap)
                            End If

                            If Not (transactionInfo.ResponseReason = ActionCode.ASSUME Or transactionInfo.ResponseReason = ActionCode.CARD_NOT_PRESENT Or transactionInfo.ResponseReason = ActionCode.SWIPE_SCHEMED_CARD Or transactionInfo.ResponseReason = ActionCode.FALL_FORWARD_ALL) Then
                                If (Me._transactionProcessor.ReceiptInfo(Me._merchantId, Me._clientId, Me._password, _
                                                                            Me._clientId, Nothing, tranInfo, New CurrencyInfo, False) = MethodReturnCodes.MethodReturnCode.MRC_OK) Then
                                    tranInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_DECLINED
                                    PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, tranInfo, False, Now, Me._suppressCustomerreceiptPrinting)
                                End If
                            End If

                            returnState = TransactionState.StateStartTransaction

                        ' Any other next action is settled by the transaction state PayRouter set
                        ' on the transaction.
                        Case Else

                            ' Check transaction pending flag 
                            Select Case transactionInfo.CurrentTransactionState

                                Case TransactionInfo.TransactionState.TS_ACCEPTED
                                    ' Transaction has been accepted, so get user acknowldegement of authorisation 
                                    ' message and then complete transaction
                                    returnState = TransactionState.StateCompleteTransaction

                                ' A declined fuel card that already had online allowed products
                                ' becomes TS_BLOCKED with the invalid-products error. Any other
                                ' decline still goes on to completion, so receipts are printed and
                                ' the decline is confirmed.
                                Case TransactionInfo.TransactionState.TS_DECLINED

                                    'Check if any subsequest fuel check is fail and Completed message should not display
                                    If (transactionInfo.HaveOnlineFuelAllowedProducts AndAlso transactionInfo.CardClassification = TransactionInfo.CardClass.CC_FUEL_CARD) Then

                                        ' We have already obtained a list of allowed fuel products at the card enquiry stage
                                        ' Now however, PayRouter (after authorisation), reports that some/all of the allowed fuel products
                                        ' can't be used. Therefore,....

                                        ' Update the transaction list with any disallowed "online" fuel products.
                                        transactionInfo.FuelProductInfo.UpdateDisallowedOnlineFuelProducts()

                                        If (transactionInfo.FuelProductInfo.GetDisallowedProducts().Length > 0) Then
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Following products are not allowed for this card [", transactionInfo.FuelProductInfo.GetDisallowedProducts(), _
                                                                                                                            "],  New ProductString [", transactionInfo.FuelProductInfo.BuildTransactionProductString(), "]"))
                                        End If

                                        ' ... now block the transaction, reporting the invalid product(s)
                                        returnState = TransactionState.StateErrorOccurred
                                        transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_BLOCKED
                                        Me._userFriendlyErrorMessage = ErrorMessage.errorMsgInvalidFuelProducts
                                    Else
                                        returnState = TransactionState.StateCompleteTransaction
                                    End If
                                Case TransactionInfo.TransactionState.TS_REFERRAL
                                    ' Transaction is waiting for initial referral or pin bypass response
                                    returnState = TransactionState.StateReferralTransaction
                                Case TransactionInfo.TransactionState.TS_CANCELLED
                                    ' Transaction has been cancelled
                                    returnState = TransactionState.StateTransctionCancelled
                                ' An unknown state is logged with its numeric value, and the
                                ' method returns StateErrorOccurred.
                                Case Else
                                    ' We should not reach here
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Unexpected transaction state. State=", CStr(CInt(transactionInfo.CurrentTransactionState))), 0, Me._errorInfo)
                                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                            End Select

                    End Select
                End If

            End If

        End If

        ' This test runs on every path, including a Nothing transaction. Lost communications
        ' override whatever state was chosen above, even completion.
        If (AreCommunicationsIntactWithClient() = False) Then

            ' Communications with the client have failed, abort the transaction
            returnState = TransactionState.StateErrorOccurred

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Communications with client have failed. Aborting transaction", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
        End If

        EndStatusMessageTimer()

        Return returnState

    End Function

    ''' <summary>
    ''' Returns 0 when the operator's answer was obtained and the follow-up authorisation succeeded,
    ''' and 1 otherwise. A QuestionResponse of 0 sets useAuthorisationNumber. That flag and True are
    ''' passed in the two argument positions the first authorisation left at their defaults.
    ''' </summary>
    Private Function PinByPass(ByRef transactionInfo As TransactionInfo) As Integer
        ' Implementation of REQ+ when PIN is required but has not been entered in the iBTM
        Dim rc As Integer = 1
        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
        Else

            ' First get confirmation from operator
            Dim requestDetails As New RequestDetails
            Dim useAuthorisationNumber As Boolean = False

            requestDetails.TypeofRequest = RequestConstants.RequestType.RT_QUESTION
            requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgProcessAsKeyedData)
            requestDetails.QuestionType = RequestDetails.RequestDetailsQuestionType.QT_ASKPIN
            ' The operator's answer comes back in the RequestDetails returned by the handler,
            ' which replaces the one sent.
            requestDetails = Me._deviceRequestHandler(requestDetails)

            If (requestDetails.Success = True) Then
                If (requestDetails.QuestionResponse = 0) Then
                    useAuthorisationNumber = True
                End If

                ' Start status timer as we are about to authorise
                StartStatusMessageTimer()

                ' Authorise transaction
                If (Me._transactionProcessor.AuthoriseTransaction(Me._merchantId, Me._clientId, Me._password, Nothing, _
                                                                    transactionInfo, , True, useAuthorisationNumber, False) <> MethodReturnCodes.MethodReturnCode.MRC_OK) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing pinbypass request", 0, Me._errorInfo)
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
                Else
                    rc = 0
                End If
            Else
                ' If the question could not be asked, no authorisation is attempted and the method
                ' returns 1.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed sending display message to client", 0, Me._errorInfo)
                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
            End If
        End If
        ' Runs on every path, including when the timer was never started.
        EndStatusMessageTimer()

        Return rc

    End Function

    ''' <summary>
    ''' Settles a referred transaction according to ReferralHandling, and returns
    ''' StateCompleteTransaction whenever an outcome is reached, approved or declined. Automatic PED
    ''' referral declines locally if PayRouter's referral call fails. Auto-decline needs no input.
    ''' Otherwise the operator enters an authorisation code. Only a Nothing transaction or a failed
    ''' operator request leaves StateErrorOccurred.
    ''' </summary>
    Private Function ReferralTransaction(ByRef transactionInfo As TransactionInfo) As TransactionState

        ' Special care is needed with referral transactions
        ' Methods used are GUARDIAN_LIBRARY.FuelTransaction.UpdateTransactionState, AdminReceiptInfo, AdminPEDReferral
        '                  CustomerReceiptInfo, BuildReceiptMessage

        Dim returnState As TransactionState = TransactionState.StateErrorOccurred
        Dim requestDetails As RequestDetails

        ' Guard condition
        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
        Else

            'do a referral transaction as per PED referral config otherwise ask forcourt operator
            Select Case Me._configuration.ServerConfig.ReferralHandling

                Case GuardianConfigConstants.ReferralHandling.REFERRAL_PED_AUTOMATIC

                    If Me._transactionProcessor.PedReferral(Me._merchantId, _
                                            Me._clientId, Me._password, _
                                            Nothing, transactionInfo, Me._configuration.ServerConfig.ReferralPassword) <> MethodReturnCodes.MethodReturnCode.MRC_OK Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Ped referral processing ended in error - auto declining transaction", 0, Me._errorInfo)

                        ' A failed PED referral is recorded as a PayRouter-sourced decline with an
                        ' empty authorisation code, and the transaction still goes on to
                        ' completion.
                        transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_DECLINED
                        transactionInfo.AuthorisationCode = ""
                        transactionInfo.AuthorisationMessage = "DECLINED"
                        transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.AS_PAYROUTER
                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Ped referral processing was successful")
                    End If

                    ' Both outcomes of the PED referral go on to completion, where receipts and
                    ' confirmation follow the recorded state.
                    returnState = TransactionState.StateCompleteTransaction

                Case GuardianConfigConstants.ReferralHandling.REFERRAL_AUTO_DECLINE
                    ' Bypass manual entry on the pinpad
                    transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_DECLINED
                    transactionInfo.AuthorisationCode = ""
                    transactionInfo.AuthorisationMessage = "DECLINED"
                    transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.AS_PAYROUTER

                    returnState = TransactionState.StateCompleteTransaction

                Case Else

                    ' Obtain authorisation number from forecourt operator
                    requestDetails = New RequestDetails
                    ' The request carries the referral phone number and merchant number for the
                    ' call, and accepts a code of 2 to 9 characters.
                    requestDetails.TypeofRequest = RequestConstants.RequestType.RT_REFERRAL
                    requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgCallAuthorisationCentre)
                    requestDetails.AuthMessage1 = TextUtils.Concatenate(LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgCallAuthorisationCentre), " (", transactionInfo.ReferralPhoneNumber, ")")
                    requestDetails.AuthMessage2 = TextUtils.Concatenate(LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgMerchantNumber), _
                                                                            transactionInfo.MerchantNumber)
                    requestDetails.AuthMessage3 = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgUseAuthCode)
                    requestDetails.OverrideYesCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgYes)
                    requestDetails.OverrideNoCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgNo)
                    requestDetails.InputMinLength = 2 'Following "FT" required for CNP SVT
                    requestDetails.InputMaxLength = 9
                    requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_GET_AUTH_CODE

                    requestDetails = Me._deviceRequestHandler(requestDetails)

                    If (requestDetails.RequestSuccessfullySent = True) Then
                        ' Any code entered approves the transaction; for example, code 12345 gives
                        ' the message "AUTH CODE:12345". An empty entry declines it.
                        If (requestDetails.ReturnValue.Length > 0) Then
                            ' Authcode has been entered
                            transactionInfo.AuthorisationCode = requestDetails.ReturnValue
                            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_ACCEPTED
                            transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.AS_PAYROUTER
                            transactionInfo.AuthorisationMessage = TextUtils.Concatenate("AUTH CODE:", requestDetails.ReturnValue)
                            returnState = TransactionState.StateCompleteTransaction
                        Else
                            ' No authcode entered, decline transaction
                            transactionInfo.AuthorisationMessage = "DECLINED"
                            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_DECLINED
                            returnState = TransactionState.StateCompleteTransaction
                        End If
                    End If

            End Select

        End If

        ' In the two rendered-receipt modes, the referral outcome is confirmed immediately. The
        ' two flags then record that confirmation, so completion does not send it again.
        If returnState = TransactionState.StateCompleteTransaction AndAlso (Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
                Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)") Then
            ConfirmTransaction(transactionInfo, False) 'PayRouter only needs empty confirmation with an auth code when DCC sensitive, so always send it.
            Me._transactionOriginallyReferred = True
            Me._transactionConfirmationRequired = False
        End If

        Return returnState

    End Function

    ''' <summary>
    ''' Finishes an authorised, declined or referred transaction. It prints receipts in the
    ''' configured order, confirms the outcome to PayRouter or lets PromptToCompleteTransaction do
    ''' so, then builds the receipt record and shows any decline. With both confirmSplitTenderOnly
    ''' and cancelTransaction set, the transaction is cancelled instead. The result is the state
    ''' returned by ConfirmTransaction or PromptToCompleteTransaction, one of which runs on every
    ''' branch.
    ''' </summary>
    Private Function CompleteTransaction(ByRef transactionInfo As TransactionInfo, Optional ByVal confirmSplitTenderOnly As Boolean = False, Optional ByVal cancelTransaction As Boolean = False) As TransactionState
        ' FUEL TRANSACTION CONFIRMATION/ECR RECEIPT RESPONSE is sent here
        Dim returnState As TransactionState = TransactionState.StateErrorOccurred
        Dim receiptType As ReceiptType = GuardianServerUtils.ReceiptType.Unknown
        Dim printTappedCustomerReceipts As Boolean = False
        ' One timestamp is taken at the start and passed to every receipt below, so all copies
        ' show the same time.
        Dim receiptPrintedTime As DateTime = Now()

        ' Check passed parameters
        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgSystem
            Return TransactionState.StateErrorOccurred
        End If

        receiptType = GetReceiptType(transactionInfo)

        'get receiptinfo from transaction processor
        If (Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Print on Till)" _
                Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Print on Till)") _
                And transactionInfo.DccAccepted Then

            ' In the print-on-till modes, a transaction with DCC accepted first has its receipt
            ' information refreshed from PayRouter using the configured PayRouter client id. A
            ' failure is only logged.
            If (Me._transactionProcessor.ReceiptInfo(Me._merchantId, Me._clientId, Me._password, Me._configuration.ServerConfig.PayrouterClientID, Nothing, transactionInfo, New CurrencyInfo, False)) <> MethodReturnCodes.MethodReturnCode.MRC_OK Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed filling ReceiptInfo", 0, Me._errorInfo)
            End If

        End If

        ' Fill the ReceiptData if configuration is for Rendered Receipts
        If (Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
            Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)") Then

            ' Rendered-receipt modes ask PayRouter to fill in the receipt data before printing,
            ' and its result is not checked.
            Me._transactionProcessor.ReceiptData(Me._merchantId, Me._clientId, Me._password, "", Nothing, transactionInfo, _
                                                    Me._tillInformation, Me._configuration.ServerConfig.PrintMerchantHeader, Me._configuration.ServerConfig.PrintCustomerHeader, False)

        End If

        If confirmSplitTenderOnly AndAlso cancelTransaction Then
            ' The cancelled state is set before anything else, so ConfirmTransaction, the receipt
            ' type and both receipts all see the cancellation.
            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_CANCELLED
            ' Acknowledge the transaction to PayRouter (MERCHANT-RECEIPT-ACK from PayRouter)
            returnState = ConfirmTransaction(transactionInfo, True)

            receiptType = GetReceiptType(transactionInfo, True)
            PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, True, receiptPrintedTime, Me._suppressCustomerreceiptPrinting)

            receiptType = GetReceiptType(transactionInfo)
            ' The customer copy becomes a question only when printing is required and the
            ' configuration asks for a prompt. In every other case printTappedCustomerReceipts is
            ' True and PrintReceipt decides. For example, if both tests hold and the answer is no,
            ' only the copy printed with True comes out.
            If (IsReceiptPrintingRequired(Me._configuration, transactionInfo, receiptType) _
                     AndAlso PromptToPrintCustomerTappedReceipt(Me._configuration, transactionInfo, receiptType)) Then
                printTappedCustomerReceipts = PromptToPrintTappedCustomerReceipt(transactionInfo)
            Else
                printTappedCustomerReceipts = True
            End If

            If printTappedCustomerReceipts Then
                PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, False, receiptPrintedTime, Me._suppressCustomerreceiptPrinting)
            End If

        Else
            ' A referral already confirmed in the rendered modes must not be confirmed again, so
            ' the flag is cleared before ConfirmTransaction runs below.
            If (Me._transactionOriginallyReferred AndAlso (Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
                                Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)")) Then
                ' A referred transaction has already been confirmed to PayRouter

                Me._transactionConfirmationRequired = False

            End If

            ' Logic for PrintFirst / CustPresent / TappedRecpt / CustmPrompt
            If (GuardianServerUtils.PrintCustomerReceiptFirst(Me._configuration, transactionInfo)) Then

                ' Prompt if in Semi-Integrated Print on Till mode, otherwise default to printing tapped receipts
                ' PayRouter dictates if tapped receipts should be printed in full integrated
                receiptType = GetReceiptType(transactionInfo)
                ' In customer-first order the customer copy is handled first, then the copy
                ' printed with True, and only then is the confirmation sent to PayRouter.
                If (IsReceiptPrintingRequired(Me._configuration, transactionInfo, receiptType) _
                         AndAlso PromptToPrintCustomerTappedReceipt(Me._configuration, transactionInfo, receiptType)) Then
                    printTappedCustomerReceipts = PromptToPrintTappedCustomerReceipt(transactionInfo)
                Else
                    printTappedCustomerReceipts = True
                End If

                If printTappedCustomerReceipts Then
                    PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, False, receiptPrintedTime, Me._suppressCustomerreceiptPrinting)
                End If

                receiptType = GetReceiptType(transactionInfo, True)
                PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, True, receiptPrintedTime, Me._suppressCustomerreceiptPrinting)

                ' Acknowledge the transaction to PayRouter (MERCHANT-RECEIPT-ACK from PayRouter)
                returnState = ConfirmTransaction(transactionInfo, False)

                ' Re-print receipt if necessary. We would only require if it was a transaction approved receipt
                If Me._configuration.ServerConfig.RePrintReceipt Then
                    ' The reprint screen follows the confirmation and is given the customer-copy
                    ' decision and the shared timestamp.
                    DisplayCompleteMessageWithReprint(Me._configuration, Me._deviceRequestHandler, Me._receiptHandler, Me._tillInformation, transactionInfo, True, printTappedCustomerReceipts, receiptPrintedTime, Me._suppressCustomerreceiptPrinting)
                End If
            Else
                ' Standard case - Thank you receipt is printed first
                receiptType = GetReceiptType(transactionInfo, True)
                ' Standard order prints the True copy first. An accepted transaction that needs
                ' the operator's accept or reject answer is handed to PromptToCompleteTransaction,
                ' which confirms it and handles the customer copy itself. Otherwise the customer
                ' copy and the confirmation follow here, as in the branch above.
                PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, True, receiptPrintedTime, Me._suppressCustomerreceiptPrinting)

                ' If transaction has been accepted and we need to accept/reject We dont need to create full receipts yet...
                If IsAcceptRejectRequired(Me._configuration, transactionInfo) And transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_ACCEPTED Then

                    ' ... we can do it when the PROMPT+ is complete. Prompt customer to accept transaction
                    returnState = PromptToCompleteTransaction(transactionInfo, receiptPrintedTime)
                Else

                    ' Prompt if in Semi-Integrated Print on Till mode, otherwise default to printing tapped receipts
                    ' PayRouter dictates if tapped receipts should be printed in full integrated
                    receiptType = GetReceiptType(transactionInfo)
                    If (IsReceiptPrintingRequired(Me._configuration, transactionInfo, receiptType) _
                             AndAlso PromptToPrintCustomerTappedReceipt(Me._configuration, transactionInfo, receiptType)) Then
                        printTappedCustomerReceipts = PromptToPrintTappedCustomerReceipt(transactionInfo)
                    Else
                        printTappedCustomerReceipts = True
                    End If

                    If printTappedCustomerReceipts Then
                        PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, False, receiptPrintedTime, Me._suppressCustomerreceiptPrinting)
                    End If

                    ' Acknowledge the transaction to PayRouter (MERCHANT-RECEIPT-ACK from PayRouter)
                    returnState = ConfirmTransaction(transactionInfo, False)

                    ' Re-print receipt if necessary. We would only require if it was a transaction approved receipt
                    If Me._configuration.ServerConfig.RePrintReceipt Then
                        DisplayCompleteMessageWithReprint(Me._configuration, Me._deviceRequestHandler, Me._receiptHandler, Me._tillInformation, transactionInfo, True, printTappedCustomerReceipts, receiptPrintedTime, Me._suppressCustomerreceiptPrinting)
                    End If
                End If
            End If

        End If

        If (Me._configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (Serial) (Rendered Receipts)" _
            And Me._configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (TCPIP) (Rendered Receipts)") Then
            ' Outside the rendered-receipt modes, the receipt record is built after confirmation.
            ' It is passed the shared timestamp, the inverse of RefundSigNoMerchantReceipt and the
            ' configured print width.
            CreateReceipt(Me._tillInformation, transactionInfo, receiptPrintedTime, , , , , Not Me._configuration.ServerConfig.RefundSigNoMerchantReceipt, True, Me._configuration.ServerConfig.PrintWidth)
        End If

        ' Display the decline message
        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_DECLINED _
            And Not Me._configuration.ServerConfig.RePrintReceipt Then
            ' With RePrintReceipt on, the decline text is not shown here.
            DisplayDeclinedMessage(Me._deviceRequestHandler, transactionInfo.AuthorisationMessage)
        End If

        Return returnState
    End Function

    ''' <summary>
    ''' Sends PayRouter the final outcome and always returns StateTransactionComplete, even for a
    ''' Nothing transaction or a failed send, so a confirmation problem never turns the transaction
    ''' into an error. A cancel takes precedence over the state, TS_ACCEPTED confirms, and every
    ''' other state, such as declined or blocked, is sent as a decline. Nothing is sent while
    ''' _transactionConfirmationRequired is False.
    ''' </summary>
    Private Function ConfirmTransaction(ByRef transactionInfo As TransactionInfo, ByVal cancelTransaction As Boolean) As TransactionState
        ' Acknowledge the transaction to PayRouter (MERCHANT-RECEIPT-ACK from PayRouter)

        ' Check passed parameters
        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Return TransactionState.StateTransactionComplete
        End If

        Dim returnCode As PayRouterProcessor.ConfirmationType

        If (Me._transactionConfirmationRequired) Then
            If (cancelTransaction = True) Then
                returnCode = PayRouterProcessor.ConfirmationType.CANCEL_REP
            ElseIf (transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_ACCEPTED) Then
                returnCode = PayRouterProcessor.ConfirmationType.CONFIRM_REP
            Else
                returnCode = PayRouterProcessor.ConfirmationType.DECLINE_REP
            End If

            ' A failed confirmation is only logged.
            If (Me._transactionProcessor.ConfirmTransaction(Me._merchantId, Me._clientId, Me._password, Me._clientId, Nothing, transactionInfo, returnCode) <> MethodReturnCodes.MethodReturnCode.MRC_OK) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed confirming transaction", 0, Me._errorInfo)
            End If
        End If

        Return TransactionState.StateTransactionComplete

    End Function

    ''' <summary>
    ''' Display and enable are set together, so the button is either shown and usable or hidden.
    ''' False is returned and logged when the handler reports failure, but none of the callers in
    ''' this class use the result.
    ''' </summary>
    Private Function EnableDisableCancelButton(ByVal enable As Boolean) As Boolean
        ' Returns false on error
        Dim returnCode As Boolean = False

        Dim requestDetails As New RequestDetails
        requestDetails.DisplayCancelButton = enable
        requestDetails.EnableCancelButton = enable
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DISPLAY_CANCEL_DELAY
        requestDetails = Me._deviceRequestHandler(requestDetails)

        If requestDetails.Success Then
            returnCode = True
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed enabling/disabling cancel button", 0, Me._errorInfo)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Key-card counterpart of EnableDisableCancelButton with its own request type. It returns
    ''' False when the handler reports failure.
    ''' </summary>
    Private Function EnableDisableKeyCardButton(ByVal enable As Boolean) As Boolean
        ' Returns false on error
        Dim returnCode As Boolean = False

        Dim requestDetails As New RequestDetails
        requestDetails.DisplayKeyCardButton = enable
        requestDetails.EnableKeyCardButton = enable
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DISPLAY_KEYCARD_DELAY
        requestDetails = Me._deviceRequestHandler(requestDetails)

        If requestDetails.Success Then
            returnCode = True
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed enabling/disabling key card button", 0, Me._errorInfo)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Split tender counterpart of EnableDisableCancelButton. Callers turn it on only in
    ''' StartTransaction and off when the wait ends.
    ''' </summary>
    Private Function EnableDisableSplitTenderButton(ByVal enable As Boolean) As Boolean
        ' Returns false on error
        Dim returnCode As Boolean = False

        Dim requestDetails As New RequestDetails
        requestDetails.DisplaySplitTenderButton = enable
        requestDetails.EnableSplitTenderButton = enable
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DISPLAY_SPLIT_TENDER_STAGE
        requestDetails = Me._deviceRequestHandler(requestDetails)

        If requestDetails.Success Then
            returnCode = True
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed enabling/disabling Split Tender button", 0, Me._errorInfo)
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Asks the operator for one data field the card enquiry requires and stores the answer on
    ''' transactionInfo. Each field sets its prompt, request type (keypad entry or barcode scan),
    ''' length limits and entry type, and a MANDATORY requirement marks the entry mandatory. The
    ''' result is True once the request was sent and succeeded, whatever was entered. Otherwise it
    ''' is False, and the processing error message is recorded.
    ''' </summary>
    Private Function GetTransactionDataEntry(ByVal field As TransactionInfo.DataFields, ByRef transactionInfo As TransactionInfo) As Boolean
        ' Gets transaction data entry from user
        Dim returnCode As Boolean = False
        Dim requestDetails As New Common.RequestDetails
        Dim promptMessage As String = ""
        Dim padExtract As New PadExtract

        ' Check for Mandatory
        If (transactionInfo.GetDataFieldRequirement(field) = TransactionInfo.DataFieldRequirement.MANDATORY) Then
            ' Anything other than MANDATORY leaves EntryMandatory at its default. Three fields
            ' below override this flag.
            requestDetails.EntryMandatory = True
        End If

        ' Do data entry according to which data field is required

        Select Case (field)

            ' Length limits by field: address digits up to 6, issue number up to 2, odometer and
            ' supplementary id up to 9, postal code up to 7, product restriction up to 8,
            ' references up to 32, order id up to 10, vehicle code up to 4, vehicle registration
            ' up to 12, registration 1 to 12, expiry date, start date and driver code exactly 4,
            ' fuel client reference exactly 6.
            Case TransactionInfo.DataFields.ADDRESS_DIGITS
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterAddressDigits)

                ' Set request type to normal data entry
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 6
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_ADDRESS_DIGITS

            Case TransactionInfo.DataFields.CV2
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterCardDigits)

                ' Set request type to normal data entry
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                ' The CV2 limit comes from the card's own Cv2NumberLength rather than a fixed
                ' value.
                requestDetails.InputMaxLength = transactionInfo.Cv2NumberLength
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_CVV

            Case TransactionInfo.DataFields.EXPIRY_DATE
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterExpiryDate)

                ' Set request type to date entry
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 4
                requestDetails.InputMaxLength = 4
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_DATE

            Case TransactionInfo.DataFields.ISSUE_NUMBER
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterIssueNumber)

                ' Set request type to normal data entry
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 2
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_SIGN_NUMBER

            Case TransactionInfo.DataFields.ODOMETER_READING
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterOdometerReading)

                ' Set request type to normal data entry
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 9
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_ODOMETER_READING

            Case TransactionInfo.DataFields.POSTAL_CODE
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterPostalCode)

                ' Set request type to barcode read
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 7
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_POSTAL_CODE

            Case TransactionInfo.DataFields.FUEL_PRODUCT_RESTRICTION
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterProductRestriction)

                ' Set request type to normal data entry
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 8
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_PRODUCT_RESTRICTION

            Case TransactionInfo.DataFields.REFERENCE_1
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterReference1)

                ' Set request type to barcode read
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 32
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_OPT_REF_1

            Case TransactionInfo.DataFields.REFERENCE_2
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterReference2)

                ' Set request type to barcode read
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 32
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_OPT_REF_2

            Case TransactionInfo.DataFields.REFERENCE_3
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterReference3)

                ' Set request type to barcode read
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 32
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_OPT_REF_3

            Case TransactionInfo.DataFields.REFERENCE_4
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterReference4)

                ' Set request type to barcode read
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 32
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_OPT_REF_4

            Case TransactionInfo.DataFields.REGISTRATION_NUMBER
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgOptRegNo)

                ' Set request type to barcode read
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 1
                requestDetails.InputMaxLength = 12
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_FIFTEEN_DIGITS

            Case TransactionInfo.DataFields.START_DATE
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterStartDate)

                ' Set request type to date entry
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 4
                requestDetails.InputMaxLength = 4
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_START_DATE

            Case TransactionInfo.DataFields.SUPPLEMENTARY_ID
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterSupplementaryId)

                ' Set request type to barcode read
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 9
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_CDTTRNO

            Case TransactionInfo.DataFields.DRIVER_CODE
                ' Set prompt message
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterDriverCode)

                ' Set request type to normal data entry masked off
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 4
                requestDetails.InputMaxLength = 4
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_DRIVER_CODE_MASKED

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Driver Code Mandatory=" & requestDetails.EntryMandatory)

            Case TransactionInfo.DataFields.ORDER_ID
                ' Set prompt message
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterDriverCode)

                ' Set request type to normal data entry masked off
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 10
                ' ORDER_ID, VEHICLE_CODE and VEHICLE_REGISTRATION set EntryMandatory to False
                ' after the check above. These fields are optional even when the card marks them
                ' MANDATORY.
                requestDetails.EntryMandatory = False
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_DRIVER_CODE_MASKED

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Driver Code Mandatory=" & requestDetails.EntryMandatory)

            Case TransactionInfo.DataFields.VEHICLE_CODE
                ' Set prompt message
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterVehicleCode)

                ' Set request type to normal data entry masked off
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 4
                requestDetails.EntryMandatory = False
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_VEHICLE_CODE_MASKED

            Case TransactionInfo.DataFields.VEHICLE_REGISTRATION
                ' Set prompt message
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterVehicleCode)

                ' Set request type to normal data entry masked off
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 0
                requestDetails.InputMaxLength = 12
                requestDetails.EntryMandatory = False
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_VEHICLE_CODE_MASKED

            Case TransactionInfo.DataFields.FUEL_CLIENT_REFERENCE
                ' Set prompt message
                promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterInternalRefMessage)

                ' Set request type to barcode read
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

                ' Set other required settings
                requestDetails.DecimalPlaces = 0
                requestDetails.DisplayKeyPad = True
                requestDetails.InputMinLength = 6
                requestDetails.InputMaxLength = 6
                requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_FUEL_CLIENT_REFERENCE

        End Select

        ' Send display message command and get response
        requestDetails.Message = promptMessage.ToUpper
        ' The prompt is upper-cased before sending. Every field CardEnquiry passes in has a Case
        ' above, so the message and request type are always set.
        requestDetails = Me._deviceRequestHandler(requestDetails)
        ' Both flags must be True; a request that was sent but reported failure still counts as a
        ' failed entry.
        If (requestDetails.Success = True AndAlso requestDetails.RequestSuccessfullySent = True) Then

            Select Case field

                Case TransactionInfo.DataFields.ADDRESS_DIGITS
                    ' for scan case, get only numeric digit
                    transactionInfo.AddressDigits = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True

                Case TransactionInfo.DataFields.CV2
                    ' for scan case, get only numeric digit
                    transactionInfo.Cv2Number = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True

                Case TransactionInfo.DataFields.EXPIRY_DATE
                    ' for scan case, get only numeric digit
                    transactionInfo.ExpiryDate = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    ' A three-digit expiry gets a leading zero to reach four digits, so 925
                    ' becomes 0925.
                    If (transactionInfo.ExpiryDate.Length = 3) Then
                        transactionInfo.ExpiryDate = TextUtils.Concatenate("0", transactionInfo.ExpiryDate)
                    End If
                    returnCode = True

                Case TransactionInfo.DataFields.ISSUE_NUMBER
                    ' for scan case, get only numeric digit
                    transactionInfo.IssueNumber = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True

                Case TransactionInfo.DataFields.ODOMETER_READING
                    ' An empty odometer entry is stored as 1 rather than 0. Any other entry goes
                    ' through ConvertToInt.
                    If (requestDetails.ReturnValue = "") Then
                        transactionInfo.OdometerReading = 1
                    Else
                        transactionInfo.OdometerReading = TextUtils.ConvertToInt(requestDetails.ReturnValue)
                    End If
                    returnCode = True

                Case TransactionInfo.DataFields.POSTAL_CODE
                    transactionInfo.PostalCode = requestDetails.ReturnValue ' Value can be alphanumeric
                    returnCode = True

                Case TransactionInfo.DataFields.FUEL_PRODUCT_RESTRICTION
                    ' for scan case, get only numeric digit
                    transactionInfo.ProductRestriction = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True

                Case TransactionInfo.DataFields.REFERENCE_1
                    transactionInfo.ReferenceText1 = requestDetails.ReturnValue
                    returnCode = True

                Case TransactionInfo.DataFields.REFERENCE_2
                    transactionInfo.ReferenceText2 = requestDetails.ReturnValue
                    returnCode = True

                Case TransactionInfo.DataFields.REFERENCE_3
                    transactionInfo.ReferenceText3 = requestDetails.ReturnValue
                    returnCode = True

                Case TransactionInfo.DataFields.REFERENCE_4
                    transactionInfo.ReferenceText4 = requestDetails.ReturnValue
                    returnCode = True

                Case TransactionInfo.DataFields.REGISTRATION_NUMBER
                    transactionInfo.RegistrationNumber = requestDetails.ReturnValue
                    returnCode = True

                Case TransactionInfo.DataFields.START_DATE
                    transactionInfo.StartDate = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True

                Case TransactionInfo.DataFields.SUPPLEMENTARY_ID
                    transactionInfo.SupplemntaryId = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True

                Case TransactionInfo.DataFields.DRIVER_CODE
                    transactionInfo.DriverCode = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True
                Case TransactionInfo.DataFields.ORDER_ID
                    transactionInfo.DriverCode = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True
                Case TransactionInfo.DataFields.VEHICLE_CODE
                    transactionInfo.VehicleCode = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True
                Case TransactionInfo.DataFields.VEHICLE_REGISTRATION
                    transactionInfo.VehicleCode = TextUtils.ExtractUpToNonNumericChar(requestDetails.ReturnValue)
                    returnCode = True

                Case TransactionInfo.DataFields.FUEL_CLIENT_REFERENCE

                    ' An empty fuel client reference is sent as six zeros, so the field is never
                    ' blank.
                    If requestDetails.ReturnValue.Length > 0 Then
                        transactionInfo.FuelClientReference = requestDetails.ReturnValue
                    Else
                        transactionInfo.FuelClientReference = "000000"
                    End If

                    returnCode = True

            End Select

            ' Reached only after a sent and successful request, so returnCode is True for every
            ' field that has a Case.
            Return returnCode

        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting transaction data entry", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgTransactionProcessing
            Return returnCode
        End If

    End Function

    ''' <summary>
    ''' Always returns True, so it cannot abort CardEnquiry. The request asks for exactly six
    ''' characters and is marked mandatory, regardless of the requirement level the card gave.
    ''' </summary>
    Private Function GetFuelClientReferenceEntry(ByRef transactionInfo As TransactionInfo) As Boolean
        ' Gets fuel client reference entry from user
        Dim returnCode As Boolean = False
        Dim requestDetails As New Common.RequestDetails
        Dim promptMessage As String = ""
        Dim padExtract As New PadExtract

        ' Set prompt message
        promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterInternalRefMessage)

        ' Set request type to barcode read
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

        ' Set other required settings
        requestDetails.DecimalPlaces = 0
        requestDetails.DisplayKeyPad = True
        requestDetails.InputMinLength = 6
        requestDetails.InputMaxLength = 6
        requestDetails.EntryMandatory = True
        requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_FUEL_CLIENT_REFERENCE

        ' Send display message command and get response
        requestDetails.Message = promptMessage.ToUpper
        requestDetails = Me._deviceRequestHandler(requestDetails)
        If (requestDetails.Success = True AndAlso requestDetails.RequestSuccessfullySent = True) Then
            transactionInfo.FuelClientReference = requestDetails.ReturnValue
            returnCode = True
        Else
            ' Transaction information should be sent even if the user didn't press enter
            transactionInfo.FuelClientReference = "000000"
            returnCode = True
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Optional entry of 0 to 18 characters, by scan or keypad. It always returns True and stores
    ''' an empty string when the request fails.
    ''' </summary>
    Private Function GetAdditionalInfoEntry(ByRef transactionInfo As TransactionInfo) As Boolean
        ' Gets additional info entry from user
        Dim returnCode As Boolean = False
        Dim requestDetails As New Common.RequestDetails
        Dim promptMessage As String = ""
        Dim padExtract As New PadExtract

        ' Set prompt message
        promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterAdditionalInfo)

        ' Set request type to barcode read
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_SCAN_BARCODE

        ' Set other required settings
        requestDetails.DecimalPlaces = 0
        requestDetails.DisplayKeyPad = True
        requestDetails.InputMinLength = 0
        requestDetails.InputMaxLength = 18
        requestDetails.EntryMandatory = False

        ' Send display message command and get response
        requestDetails.Message = promptMessage.ToUpper
        requestDetails = Me._deviceRequestHandler(requestDetails)
        If (requestDetails.Success = True AndAlso requestDetails.RequestSuccessfullySent = True) Then
            transactionInfo.AdditionalInfo = requestDetails.ReturnValue
            returnCode = True
        Else
            ' Do not abort the transaction as this is merely an optional field
            transactionInfo.AdditionalInfo = ""
            returnCode = True
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Optional keypad entry of up to 10 characters. It always returns True, with an empty value
    ''' after a failed request.
    ''' </summary>
    Private Function GetUnEncryptedIdEntry(ByRef transactionInfo As TransactionInfo) As Boolean
        ' Gets unencrypted id entry from user
        Dim returnCode As Boolean = False
        Dim requestDetails As New Common.RequestDetails
        Dim promptMessage As String = ""
        Dim padExtract As New PadExtract

        ' Set prompt message
        promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterUnEncryptedId)

        ' Set request type to normal data entry
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

        ' Set other required settings
        requestDetails.DecimalPlaces = 0
        requestDetails.DisplayKeyPad = True
        requestDetails.InputMinLength = 0
        requestDetails.InputMaxLength = 10
        requestDetails.EntryMandatory = False

        ' Send display message command and get response
        requestDetails.Message = promptMessage.ToUpper
        requestDetails = Me._deviceRequestHandler(requestDetails)
        If (requestDetails.Success = True AndAlso requestDetails.RequestSuccessfullySent = True) Then
            transactionInfo.UnEncryptedId = requestDetails.ReturnValue
            returnCode = True
        Else
            ' Do not abort the transaction as this is merely an optional field
            transactionInfo.UnEncryptedId = ""
            returnCode = True
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Same shape as the unencrypted id entry, storing the work order instead.
    ''' </summary>
    Private Function GetWorkOrderEntry(ByRef transactionInfo As TransactionInfo) As Boolean
        ' Gets work order entry from user
        Dim returnCode As Boolean = False
        Dim requestDetails As New Common.RequestDetails
        Dim promptMessage As String = ""
        Dim padExtract As New PadExtract

        ' Set prompt message
        promptMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterWorkOrder)

        ' Set request type to normal data entry
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

        ' Set other required settings
        requestDetails.DecimalPlaces = 0
        requestDetails.DisplayKeyPad = True
        requestDetails.InputMinLength = 0
        requestDetails.InputMaxLength = 10
        requestDetails.EntryMandatory = False

        ' Send display message command and get response
        requestDetails.Message = promptMessage.ToUpper
        requestDetails = Me._deviceRequestHandler(requestDetails)
        If (requestDetails.Success = True AndAlso requestDetails.RequestSuccessfullySent = True) Then
            transactionInfo.WorkOrder = requestDetails.ReturnValue
            returnCode = True
        Else
            ' Do not abort the transaction as this is merely an optional field
            transactionInfo.WorkOrder = ""
            returnCode = True
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' The operator types the card number on the till, up to 25 characters. False means the request
    ''' failed, and StartTransaction then aborts with the key-card-on-till error.
    ''' </summary>
    Private Function GetCardNumberEntry(ByRef transactionInfo As TransactionInfo) As Boolean
        ' Get card number entry from operator on till
        Dim returnCode As Boolean = False
        Dim requestDetails As New Common.RequestDetails

        requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterCardNumber)

        ' Set request type to normal data entry
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY

        ' Set other required settings
        requestDetails.DecimalPlaces = 0
        requestDetails.DisplayKeyPad = True
        requestDetails.InputMinLength = 0
        requestDetails.InputMaxLength = 25
        requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_CARD_NUMBER

        ' Send display message command and get response
        requestDetails = Me._deviceRequestHandler(requestDetails)
        If (requestDetails.Success = True AndAlso requestDetails.RequestSuccessfullySent = True) Then
            transactionInfo.CardNumber = requestDetails.ReturnValue ' Value can be alphanumeric
            returnCode = True
        End If

        Return returnCode

    End Function

    ''' <summary>
    ''' Offers cashback and, when an amount is given, turns the sale into TRAN_CASHONLY with
    ''' CashAmount in minor units. Terminal mode asks the card terminal through the processor;
    ''' otherwise the till is asked, optionally after a yes/no question. Returns True when the
    ''' customer declines or enters zero. Returns False when a request could not be sent or the
    ''' terminal call failed, which makes CardEnquiry abort.
    ''' </summary>
    Private Function GetCashbackEntry(ByRef transactionInfo As TransactionInfo) As Boolean

        Dim returnCode As Boolean = False
        Dim amountEntered As Boolean = False

        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Return returnCode
        End If

        If (Me._configuration.ServerConfig.CashbackPrompt = GuardianConfigConstants.CASHBACKPROMPT.TERMINAL) Then

            'Calling cashback with PR_CASHBACK at  earlier part of transaction before card is inserted. 

            If (Me._transactionProcessor.GetCashbackOnTerminal(Me._configuration.ServerConfig.PayrouterMerchantID, Me._configuration.ServerConfig.PayrouterClientID, Me._configuration.ServerConfig.PayrouterPassword, Nothing, 4, 7, Me._configuration.ServerConfig.MaxCashbackAmount, transactionInfo) = MethodReturnCodes.MethodReturnCode.MRC_OK) Then
                returnCode = True
            End If
        Else

            ' Get cashback entry from operator on till
            Dim requestDetails As New Common.RequestDetails
            Dim promptCashback As Boolean = True
            ' Two-stage cashback asks first whether cashback is wanted, before asking for an
            ' amount.
            If Me._configuration.ServerConfig.TwoStageCashback Then
                ' Ask if manual cashback is required
                ' Set request type to question entry
                requestDetails.TypeofRequest = RequestConstants.RequestType.RT_QUESTION
                requestDetails.QuestionType = RequestDetails.RequestDetailsQuestionType.QT_CASHBACK
                requestDetails.Message = UCase("Would the customer like cashback?")

                ' Send message and ask question
                requestDetails = Me._deviceRequestHandler(requestDetails)
                ' Only an explicit RR_NO skips the amount prompt. A failed question leaves
                ' promptCashback True, so the amount is still asked for.
                If requestDetails.QuestionResponse = Common.RequestResponses.RR_NO Then
                    ' If they say - No then don't ask how much they want
                    promptCashback = False
                End If
            End If

            If promptCashback Then
                ' The loop ends once an amount within the limit, or a zero amount, has been
                ' accepted from a sent request, or when a request could not be sent.
                While Not amountEntered
                    ' The entry mode decides the units. ENQUEUE takes a decimal amount with two
                    ' places and multiplies it by 100, so 12.50 becomes 1250. The second Case
                    ' stores the digits as entered. Any other mode takes whole units and
                    ' multiplies by 100, so 20 becomes 2000. IsValidCashbackAmount has already
                    ' shown the limit before the loop asks again.
                    Select Case Me._configuration.ServerConfig.CashbackEnabled
                        Case GuardianConfigConstants.CASHBACKENTRY.ENQUEUE
                            requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterCashbackEnqueue).ToUpper
                            requestDetails.DecimalPlaces = 2
                            ' Set request type to normal data entry
                            requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY
                            ' Set other required settings
                            requestDetails.InputMinLength = 0
                            requestDetails.InputMaxLength = 7
                            requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_NORMAL
                            ' Send display message command and get response
                            requestDetails = Me._deviceRequestHandler(requestDetails)

                            If (requestDetails.RequestSuccessfullySent) Then

                                If TextUtils.ConvertToDouble(requestDetails.ReturnValue, LocalisationLibrary.GetCultureInfo, LocalisationLibrary.GetDecimalSeparator) > 0 Then
                                    If IsValidCashbackAmount(requestDetails.ReturnValue) Then
                                        ' Entering cashback changes the transaction type to
                                        ' TRAN_CASHONLY. A zero entry leaves the transaction a
                                        ' sale, with CashAmount untouched.
                                        transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_CASHONLY
                                        ' Send cashback values in cents/pennies to PayRouter
                                        transactionInfo.CashAmount = TextUtils.ConvertToDouble(requestDetails.ReturnValue, LocalisationLibrary.GetCultureInfo, LocalisationLibrary.GetDecimalSeparator) * 100
                                    Else
                                        ' Amount exceeds the limit, so ask again
                                        Continue While
                                    End If
                                End If
                                ' Reached both for a valid amount and for a zero or empty entry.
                                ' The loop repeats only after an over-limit amount.
                                amountEntered = True
                                returnCode = True
                            End If

                        Case GuardianConfigConstants.CASHBACKENTRY.ZENVITO
                            requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterCashbackZenvito).ToUpper
                            requestDetails.DecimalPlaces = 0
                            ' Set request type to normal data entry
                            requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY
                            ' Set other required settings
                            requestDetails.InputMinLength = 0
                            requestDetails.InputMaxLength = 7
                            requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_CASHBACK_ZENVITO
                            ' Send display message command and get response
                            requestDetails = Me._deviceRequestHandler(requestDetails)
                            If (requestDetails.RequestSuccessfullySent) Then
                                ' ZENVITO amounts are entered in minor units and stored
                                ' unchanged. For example, "1250" stays 1250.
                                If TextUtils.ConvertToDouble(requestDetails.ReturnValue) > 0 Then
                                    If IsValidCashbackAmount(requestDetails.ReturnValue) Then
                                        transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_CASHONLY
                                        ' Send cashback values in cents/pennies to PayRouter
                                        transactionInfo.CashAmount = requestDetails.ReturnValue

                                    Else
                                        ' Amount exceeds the limit, so ask again
                                        Continue While
                                    End If
                                End If
                                amountEntered = True
                                returnCode = True
                            End If
                        Case Else
                            requestDetails.Message = TextUtils.Concatenate(LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgEnterCashback), ")").ToUpper
                            requestDetails.DecimalPlaces = 0
                            ' Set request type to normal data entry
                            requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DATAENTRY
                            ' Set other required settings
                            requestDetails.InputMinLength = 0
                            requestDetails.InputMaxLength = 7
                            requestDetails.DataEntryType = RequestDetails.RequestDetailsDataEntryType.DE_CASHBACK

                            ' Send display message command and get response
                            requestDetails = Me._deviceRequestHandler(requestDetails)

                            If (requestDetails.RequestSuccessfullySent) Then

                                If TextUtils.ConvertToDouble(requestDetails.ReturnValue, LocalisationLibrary.GetCultureInfo, LocalisationLibrary.GetDecimalSeparator) > 0 Then
                                    If IsValidCashbackAmount(requestDetails.ReturnValue) Then
                                        transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_CASHONLY
                                        ' Send cashback values in cents/pennies to PayRouter
                                        transactionInfo.CashAmount = TextUtils.ConvertToInt(requestDetails.ReturnValue) * 100
                                    Else
                                        ' Amount exceeds the limit, so ask again
                                        Continue While
                                    End If
                                End If
                                amountEntered = True
                                returnCode = True
                            End If
                    End Select
                    ' A request that was not sent ends the loop with returnCode still False.
                    If Not requestDetails.RequestSuccessfullySent Then Exit While
                End While
            Else
                ' Customer doesn't want cashback, go to payment
                Return True
            End If
        End If
        Return returnCode

    End Function

    ''' <summary>
    ''' Asks the operator to accept or reject an authorised transaction, with signature wording when
    ''' the verification method is signature or manual. A rejection cancels the transaction with
    ''' PayRouter and prints receipts. An acceptance confirms it and handles the customer copy. Any
    ''' other answer reprints when RePrintReceipt is on and asks again. Returns the state from
    ''' ConfirmTransaction, or StateErrorOccurred for a Nothing transaction.
    ''' </summary>
    Private Function PromptToCompleteTransaction(ByRef transactionInfo As TransactionInfo, ByVal receiptDate As DateTime) As TransactionState
        ' Prompts the operator to accept or reject the transaction
        Dim returnState As TransactionState = TransactionState.StateErrorOccurred
        Dim requestDetails As New RequestDetails
        Dim receiptType As ReceiptType = GuardianServerUtils.ReceiptType.Unknown
        Dim printTappedCustomerReceipts As Boolean = True
        Dim exitLoop As Boolean = False
        Dim isDccTransaction As Boolean = False

        ' Check passed parameters
        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, Me._errorInfo)
            Return returnState
        End If

        If (transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CV_SIGNATURE) Or
            (transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CV_MANUAL) Then

            requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgCustomerSignature)
            requestDetails.QuestionType = RequestDetails.RequestDetailsQuestionType.QT_CUSTOMER_SIGNATURE
        Else
            requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgAcceptReject)
            requestDetails.QuestionType = RequestDetails.RequestDetailsQuestionType.QT_ACCEPT_DECLINE
        End If

        ' The authorisation message, and any CV2/AVS result, are shown together with the question.
        requestDetails.AuthMessage1 = transactionInfo.AuthorisationMessage
        If transactionInfo.Cv2AvsMessage.Length > 0 Then
            requestDetails.AuthMessage2 = transactionInfo.Cv2AvsMessage
        End If
        ' RePrintReceipt switches to the two-option request type, which gives the operator more
        ' than a plain yes or no.
        If (Me._configuration.ServerConfig.RePrintReceipt = True) Then
            ' Then need to show one more screen as there are more options, 
            ' So set the request tyoe accordingly
            requestDetails.TypeofRequest = RequestConstants.RequestType.RT_TWO_OPTION
        Else
            requestDetails.TypeofRequest = RequestConstants.RequestType.RT_QUESTION
        End If
        requestDetails.OverrideYesCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgAccept)
        requestDetails.OverrideNoCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgReject)

        ' isDccTransaction starts False and is not changed here, so the loop runs until a yes or
        ' no answer sets exitLoop.
        While exitLoop = False And isDccTransaction = False
            requestDetails = Me._deviceRequestHandler(requestDetails)

            ' If there is no response from the device request then assume the transaction is rejected
            If (requestDetails.RequestSuccessfullySent = False) Then
                ' A request that was not sent counts as a rejection, so a lost device does not
                ' leave the transaction accepted.
                requestDetails.QuestionResponse = Common.RequestResponses.RR_NO
            End If

            If (requestDetails.QuestionResponse = Common.RequestResponses.RR_NO) Then

                ' Transaction has been rejected
                transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_CANCELLED

                If Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
                    Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)" Then
                    If (Me._transactionOriginallyReferred = True) Then
                        ' A referral already confirmed in the rendered modes cleared the
                        ' confirmation flag. It is set again here so the cancellation is actually
                        ' sent.
                        Me._transactionConfirmationRequired = True
                    End If
                End If
                ' Cancel the transaction with PayRouter
                returnState = ConfirmTransaction(transactionInfo, True)
                ' Fill the ReceiptData if configuration is for Rendered Receipts
                If (Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
                    Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)") Then

                    ' In the rendered modes the receipt data is refreshed after the cancel and
                    ' before printing.
                    Me._transactionProcessor.ReceiptData(Me._merchantId, Me._clientId, Me._password, "", Nothing, transactionInfo, _
                                                            Me._tillInformation, Me._configuration.ServerConfig.PrintMerchantHeader, Me._configuration.ServerConfig.PrintCustomerHeader, False)
                End If

                ' Only print tapped receipt if necessary
                ' PayRouter dictates if tapped receipts should be printed in full integrated
                receiptType = GetReceiptType(transactionInfo, True)
                ' On rejection, the copy printed with True always comes out, and the customer copy
                ' follows the usual tapped-receipt rule.
                PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, True, receiptDate, Me._suppressCustomerreceiptPrinting)

                receiptType = GetReceiptType(transactionInfo)
                If (IsReceiptPrintingRequired(Me._configuration, transactionInfo, receiptType) _
                         AndAlso PromptToPrintCustomerTappedReceipt(Me._configuration, transactionInfo, receiptType)) Then
                    printTappedCustomerReceipts = PromptToPrintTappedCustomerReceipt(transactionInfo)
                Else
                    printTappedCustomerReceipts = True
                End If

                If printTappedCustomerReceipts Then
                    PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, False, receiptDate, Me._suppressCustomerreceiptPrinting)
                End If

                If Me._configuration.ServerConfig.RePrintReceipt = True Then
                    DisplayCompleteMessageWithReprint(Me._configuration, Me._deviceRequestHandler, Me._receiptHandler, Me._tillInformation, transactionInfo, True, printTappedCustomerReceipts, receiptDate, Me._suppressCustomerreceiptPrinting)
                End If

                ' Exit loop 
                exitLoop = True
            ElseIf requestDetails.QuestionResponse = Common.RequestResponses.RR_YES Then
                ' Transaction has been accepted
                ' A referred transaction has already been confirmed to PayRouter
                If (Me._transactionOriginallyReferred = True AndAlso (Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
                    Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)")) Then
                    ' A referral confirmed earlier in the rendered modes is not confirmed again on
                    ' acceptance.
                    Me._transactionConfirmationRequired = False
                End If

                ' Acknowledge the transaction to PayRouter
                returnState = ConfirmTransaction(transactionInfo, False)

                ' Only print tapped receipt if necessary
                ' PayRouter dictates if tapped receipts should be printed in full integrated
                receiptType = GetReceiptType(transactionInfo)
                If (IsReceiptPrintingRequired(Me._configuration, transactionInfo, receiptType) _
                         AndAlso PromptToPrintCustomerTappedReceipt(Me._configuration, transactionInfo, receiptType)) Then
                    printTappedCustomerReceipts = PromptToPrintTappedCustomerReceipt(transactionInfo)
                Else
                    printTappedCustomerReceipts = True
                End If

                If printTappedCustomerReceipts Then
                    PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, False, receiptDate, Me._suppressCustomerreceiptPrinting)
                End If

                If Me._configuration.ServerConfig.RePrintReceipt = True Then
                    DisplayCompleteMessageWithReprint(Me._configuration, Me._deviceRequestHandler, Me._receiptHandler, Me._tillInformation, transactionInfo, False, printTappedCustomerReceipts, receiptDate, Me._suppressCustomerreceiptPrinting)
                End If

                ' Exit loop 
                exitLoop = True
            Else
                ' Give option to re-print pass/fail receipt if RePrintReceipt is true 
                If (Me._configuration.ServerConfig.RePrintReceipt = True) Then
                    ' When RePrintReceipt is on, any other answer reprints the True copy with an
                    ' extra flag, and the same request is sent again on the next pass.
                    PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, transactionInfo, True, receiptDate, Me._suppressCustomerreceiptPrinting, , True)
                End If
            End If

        End While

        Return returnState
    End Function

    ''' <summary>
    ''' Returns True only for an explicit RR_YES, so a failed request means no customer copy is
    ''' printed. Accepted transactions get different wording and a different question type from
    ''' every other state.
    ''' </summary>
    Private Function PromptToPrintTappedCustomerReceipt(ByRef transactionInfo As TransactionInfo) As Boolean
        ' Asks whether the customer receipt should be printed
        Dim returnCode As Boolean = False
        Dim requestDetails As New RequestDetails
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_QUESTION
        ' Only TS_ACCEPTED uses the sale wording; declined, cancelled and any other state use the
        ' other question.
        If (transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_ACCEPTED) Then
            requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgPrintYesNo).ToUpper
            requestDetails.QuestionType = RequestDetails.RequestDetailsQuestionType.QT_PRINT_SALE_RECEIPT
        Else
            requestDetails.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgPrintNoYes).ToUpper     ' Reversed
            requestDetails.QuestionType = RequestDetails.RequestDetailsQuestionType.QT_PRINT_DEC_RECEIPT ' Retained for future use
        End If

        requestDetails = Me._deviceRequestHandler(requestDetails)
        If (requestDetails.QuestionResponse = Common.RequestResponses.RR_YES) Then
            returnCode = True
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Windows Forms timer ticks are raised on the UI thread through the message queue, so during
    ''' StartTransaction's polling they fire from its DoEvents calls. Each call creates a new timer
    ''' with its own handler. EndStatusMessageTimer has to run before the step shows its own
    ''' message.
    ''' </summary>
    Private Sub StartStatusMessageTimer()

        ' Set current message cache
        Me._currentMessage = Message.msgNone

        ' Create new timer
        Me._statusMessageTimer = New Windows.Forms.Timer()
        AddHandler Me._statusMessageTimer.Tick, AddressOf HandleStatusMessageTimerEvent
        ' A 400 ms interval, so status text is refreshed a few times a second while a processor
        ' call is running.
        Me._statusMessageTimer.Interval = 400
        Me._statusMessageTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' A Nothing timer is skipped, so callers may stop it more than once, or without having started
    ''' it.
    ''' </summary>
    Private Sub EndStatusMessageTimer()
        If Me._statusMessageTimer IsNot Nothing Then
            Me._statusMessageTimer.Stop()
        End If
        ' Remove pointer to the timer
        Me._statusMessageTimer = Nothing
    End Sub

    ''' <summary>
    ''' The timer is disabled while the handler runs, so a nested message pump cannot raise it again
    ''' mid-display. It is re-enabled only after a successful display, so a failed display leaves it
    ''' off until the next StartStatusMessageTimer.
    ''' </summary>
    Private Sub HandleStatusMessageTimerEvent(ByVal sender As Object, ByVal e As EventArgs)
        ' Prevent double user
        If (Me._statusMessageTimer.Enabled = True) Then

            ' Disable timer during this event
            Me._statusMessageTimer.Enabled = False

            ' Ticks before a processor has been created do nothing beyond leaving the timer
            ' disabled.
            If (Not Me._transactionProcessor Is Nothing) Then
                Dim statusMessage As String = ""
                statusMessage = Me._transactionProcessor.GetStatusMessage()

                ' With no status text from PayRouter, the standard processing message is sent only
                ' when something else was last shown. Custom status text is sent on every tick and
                ' resets _currentMessage, so the standard message appears again once the custom
                ' text stops.
                If (statusMessage.Length = 0) Then
                    ' Display standard message
                    If (Me._currentMessage <> Message.msgProcessingTransaction) Then
                        If (DisplayMessage(Me._deviceRequestHandler, Message.msgProcessingTransaction) = False) Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed displaying message", 0, Me._errorInfo)
                        Else
                            'Enable timer iwth no error
                            Me._statusMessageTimer.Enabled = True
                        End If
                        ' Save which message has been displayed
                        Me._currentMessage = Message.msgProcessingTransaction
                    Else
                        'Enable timer as this message has previously been displayed
                        Me._statusMessageTimer.Enabled = True
                    End If
                Else
                    ' Display custom message
                    If (DisplayMessage(Me._deviceRequestHandler, Message.msgNone, statusMessage) = False) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed displaying PayRouter status message [", statusMessage, "]"), 0, Me._errorInfo)
                    Else
                        'Enable timer if no error
                        Me._statusMessageTimer.Enabled = True
                    End If
                    ' Save which message has been displayed
                    Me._currentMessage = Message.msgNone
                End If
            End If
        End If

    End Sub

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Polls the till's cancel state through the device handler. A failed poll reads as not
    ''' cancelled, so a handler failure never ends the wait by itself.
    ''' </summary>
    Private Function DoesOperatorWantToCancelTransaction() As Boolean
        Dim returnCode As Boolean = False
        Dim requestDetails As New RequestDetails
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_GET_CANCEL_DELAY_STATUS
        requestDetails = Me._deviceRequestHandler(requestDetails)
        If requestDetails.Success Then
            returnCode = requestDetails.TransactionCancelled
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed checking cancel status", 0, Me._errorInfo)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Key-card counterpart of the cancel poll. A failed poll reads as not pressed.
    ''' </summary>
    Private Function DoesOperatorWantToKeyEnterCard() As Boolean
        Dim returnCode As Boolean = False
        Dim requestDetails As New RequestDetails
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_GET_KEYCARD_DELAY_STATUS
        requestDetails = Me._deviceRequestHandler(requestDetails)
        If requestDetails.Success Then
            returnCode = requestDetails.KeyCardButtonPressed
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed checking key card button pressed", 0, Me._errorInfo)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Split tender counterpart of the cancel poll. A failed poll reads as not pressed.
    ''' </summary>
    Private Function DoesOperatorWantToSplitTenders() As Boolean
        Dim returnCode As Boolean = False
        Dim requestDetails As New RequestDetails
        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_GET_SPLIT_TENDER_STATUS
        requestDetails = Me._deviceRequestHandler(requestDetails)
        If requestDetails.Success Then
            returnCode = requestDetails.SplitTenderButtonPressed
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed checking Split Tender button pressed", 0, Me._errorInfo)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Runs a fuel card balance enquiry. It sets the transaction up as a zero-amount, MANUAL
    ''' TRAN_FUEL_BAL_ENQ, creates the processor, and reads the card with StartTransaction. It then
    ''' runs CardEnquiry in balance mode, and finally FuelBalanceEnquiry, which fills balanceInfo.
    ''' Returns 0 only if all three succeed. Errors are logged but not displayed, and the client is
    ''' logged out if a login is still active.
    ''' </summary>
    Public Function ProcessFuelBalanceEnquiry(ByRef transactionInfo As TransactionInfo, ByRef balanceInfo As FuelBalanceInfo) As Integer
        ' Processes a single fuel balance enquiry
        ' Returns 0 if successful, otherwise non-zero integer
        ' POS has already set securityCode and pan number into transactionInfo
        ' This method populates balanceInfo with balances in various currencies

        Dim returnCode As Integer = 1

        If (transactionInfo Is Nothing Or balanceInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null values(s) passed", 0, Me._errorInfo)
            Return returnCode
        End If

        ' Check if configuration been passed
        If (Me._configuration Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Configuration member is nothing", 0, Me._errorInfo)
            Return returnCode
        End If

        ' Check if device request handler been passed
        If (Me._deviceRequestHandler Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "DeviceRequestHandler member is nothing", 0, Me._errorInfo)
            Return returnCode
        End If

        If (Me._tillInformation Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "TillInformation member is nothing", 0, Me._errorInfo)
            Return returnCode
        End If

        ' Reset values in case used during a previous transaction
        If (Me._configuration.CommonConfig.IntegrationType <> GuardianConfigConstants.IntegrationType.Ecomm) Then
            EnableMessageDisplayDisabling()
        End If

        ' Initialise some variables
        Me._merchantId = Me._configuration.ServerConfig.PayrouterMerchantID
        Me._clientId = Me._configuration.ServerConfig.PayrouterClientID
        Me._password = Me._configuration.ServerConfig.PayrouterPassword

        ' A currency code supplied by the caller is kept. Otherwise the merchant currency is set,
        ' and the name and exponent always come from configuration.
        If (transactionInfo.CurrencyCode.Length > 0) Then
            transactionInfo.AddAllowedCurrency(transactionInfo.CurrencyCode, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)
        Else
            ' Get transaction details
            transactionInfo.AddAllowedCurrency(Me._configuration.ServerConfig.MerchantsCurrency, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)
            transactionInfo.CurrencyCode = Me._configuration.ServerConfig.MerchantsCurrency
        End If
        ' The amount is fixed at zero, because only the balance is being asked for.
        transactionInfo.TransactionAmount = "0"

        ' Indicate transaction is fuel balance enquiry
        transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_FUEL_BAL_ENQ

        ' Set the transaction mode
        transactionInfo.TransMode = TransactionInfo.TransactionMode.MANUAL

        ' Fetch client instance
        Me._transactionProcessor = GetTransactionProcessorObject(transactionInfo)

        ' Set the preferred locale
        Me._transactionProcessor.SetLocale(Me._configuration.ServerConfig.MerchantLanguageCode, Me._configuration.ServerConfig.PrLocaleId)

        ' Start the process - Process transaction start-up (processing on merchant front account) on PayRouter
        ' Our objective here is to get to the point where PAN and securityCode have been gathered...
        ' So that the PAN and securityCode are sent by PayRouter and...
        ' ..the FUEL-BALANCE-RESPONSE can be returned to the POS 

        ' This step will check holidays and Admin functions.
        Dim returnState As TransactionState = StartTransaction(transactionInfo, False, False)

        ' StartTransaction has to stop at StateCardEnquiry. With NoCardEnquiry set, or a tapped
        ' non-fuel card when TappedCardEnquiry is off, it returns StateAuthoriseTransaction
        ' instead, and the enquiry fails here.
        If (returnState <> TransactionState.StateCardEnquiry) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Start transaction failed", 0, Me._errorInfo)
        Else
            ' This part is only permitted as we are in awaiting balance enquiry mode
            ' Now retrieve the balance
            If (CardEnquiry(transactionInfo, True) <> TransactionState.StateAuthoriseTransaction) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Card enquiry failed", 0, Me._errorInfo)
            Else
                ' Only this last call fills balanceInfo; the earlier steps just bring the card to
                ' the point where it can be asked for.
                If (Me._transactionProcessor.FuelBalanceEnquiry(Me._merchantId, Me._clientId, Me._password, Nothing, transactionInfo, balanceInfo) = MethodReturnCodes.MethodReturnCode.MRC_OK) Then
                    returnCode = 0
                Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Fuel Balance Enquiry failed", 0, Me._errorInfo)
                End If

            End If
        End If

        ' disconnect pos device connected.
        If Not Me._transactionProcessor Is Nothing AndAlso Me._transactionProcessor.LoggedIn Then
            ' The disconnect message and logout run whether or not the enquiry succeeded.
            DisplayMessage(Me._deviceRequestHandler, Message.msgDisconnectFromServer)
            Me._transactionProcessor.LogoutClient()
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Main entry. Returns 0 on success and 1 on failure, with results written back into
    ''' transactionInfo. After the member checks and an optional simulator configuration, GUID-token
    ''' transactions go to the ecomm path and the Android device setting goes to the Android IFSF
    ''' path. Everything else runs the PayRouter state loop, then optional tax-free checking, logout
    ''' and error display. In the non-semi-integrated modes, confirmSplitTenderOnly goes straight to
    ''' completion, with cancelTransaction choosing a cancel.
    ''' </summary>
    Public Function ProcessTransaction(ByRef transactionInfo As TransactionInfo, Optional ByVal confirmSplitTenderOnly As Boolean = False, Optional ByVal cancelTransaction As Boolean = False) As Integer
        ' Processes a single transaction
        ' Key transaction parameters are sent in the transactionInfo object
        ' Transaction results are updated in the transactionInfo object
        ' Returns 0 if successful, otherwise non-zero integer

        Dim guardianConfigFileName As String = ""
        Dim guardianTestCaseConfigFile As New GuardianConfig
        Dim returnCode As Integer = 1

        If (transactionInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null values(s) passed", 0, Me._errorInfo)
            Return returnCode
        End If

        ' Check if configuration been passed
        If (Me._configuration Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Configuration member is nothing", 0, Me._errorInfo)
            Return returnCode
        End If

        ' Check if device request handler been passed
        If (Me._deviceRequestHandler Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "DeviceRequestHandler member is nothing", 0, Me._errorInfo)
            Return returnCode
        End If

        If (Me._tillInformation Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "TillInformation member is nothing", 0, Me._errorInfo)
            Return returnCode
        End If

        ' In simulation mode, a GuardianConfigId longer than one character names a test
        ' configuration whose ServerConfig replaces the current one. The replacement is made on
        ' the configuration object this instance was given, so it stays in place for later calls
        ' that use that object. An ObscureCardNumber setting of True is carried over.
        If Me._configuration.AdminConfig.SimulationMode = True Then
            ' Load the cofig file, provided by test case config file
            guardianConfigFileName = transactionInfo.GuardianConfigId

            'If runtime configuration name is provided and config file name is provided then use it
            If guardianConfigFileName.Length > 1 Then
                ' LoadGuardianServerTestConfig reports success with 0. Any other result keeps the
                ' current configuration.
                If GuardianConfigConstants.LoadGuardianServerTestConfig(guardianTestCaseConfigFile, guardianConfigFileName) = 0 Then

                    If Me._configuration.ServerConfig.ObscureCardNumber Then
                        ' Keep existing obscure card number value
                        guardianTestCaseConfigFile.ServerConfig.ObscureCardNumber = True
                    End If

                    Me._configuration.ServerConfig = guardianTestCaseConfigFile.ServerConfig
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Simulator: Guardian Server configuration: """ + guardianConfigFileName + """ ServerConfig section, has been loaded")
                Else
                    'fail to read config file,  still use as the default config server
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Simulator: Guardian Server configuration: """ + guardianConfigFileName + """ ServerConfig section load failed, using default Guardian Server configuration")
                End If
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Simulator: Using default Guardian Server configuration")
            End If

        End If

        ' The loop starts from StateStartTransaction unless a branch below chooses another
        ' starting state.
        Dim returnState As TransactionState = TransactionState.StateStartTransaction
        Dim restrictDataEntry As Boolean = False

        ' Reset values in case used during a previous transaction

        If (Me._configuration.CommonConfig.IntegrationType <> GuardianConfigConstants.IntegrationType.Ecomm) Then
            EnableMessageDisplayDisabling()
        End If

        ' Initialise some variables
        transactionInfo.EcommProcessing = False

        ' If we get a preAuthComplete message for a GUID token, then we need to process transaction via Ecomm gateway
        If (IsEcommTransaction(transactionInfo)) Then

            ' A token that parses as a GUID marks an ecomm transaction. Other tokens stay on the
            ' card path, where StartTransaction prefixes them with TOK:.
            transactionInfo.EcommProcessing = True
            returnCode = ProcessEcommTransaction(transactionInfo)
        ElseIf (Me._configuration.ServerConfig.ChipAndPinDevice = "Android") Then
            ' The Android path is chosen by this exact ChipAndPinDevice text, and no processor
            ' from GetTransactionProcessorObject is created for it.
            returnCode = ProcessAndroidIFSFTransaction(transactionInfo)
        Else

            ' Start the process - Process transaction start-up (processing on merchant front account) on PayRouter
            ' Our objective here is to get to the point where PAN and security have been gathered
            ' So that the PAN and security code are sent by PayRouter and Authorisation/Receipt/Settlement requests...
            ' ...can be handled properly by the POS

            ' Check if we need to use the token card MIDs as there is a token card involved
            If (transactionInfo.Token.Length > 0 AndAlso Me._configuration.ServerConfig.PayrouterMerchantID2.Length > 0 AndAlso Me._configuration.ServerConfig.PayrouterClientID2.Length > 0) Then
                ' The second credential set is used only when a token is present and both the
                ' second merchant id and the second client id are configured. An empty second
                ' password falls back to the primary one.
                Me._merchantId = Me._configuration.ServerConfig.PayrouterMerchantID2
                Me._clientId = Me._configuration.ServerConfig.PayrouterClientID2
                If (Me._configuration.ServerConfig.PayrouterPassword2.Length > 0) Then
                    Me._password = Me._configuration.ServerConfig.PayrouterPassword2
                Else
                    Me._password = Me._configuration.ServerConfig.PayrouterPassword
                End If
            Else
                Me._merchantId = Me._configuration.ServerConfig.PayrouterMerchantID
                Me._clientId = Me._configuration.ServerConfig.PayrouterClientID
                Me._password = Me._configuration.ServerConfig.PayrouterPassword
            End If

            ' Reset for every PayRouter transaction, so flags left by an earlier referral on this
            ' instance do not carry over.
            Me._transactionConfirmationRequired = True
            Me._transactionOriginallyReferred = False

            ' The four semi-integrated modes skip the card read and the enquiry and go straight to
            ' authorisation. When a gratuity request was sent, a customer-absent answer switches
            ' to KEY; without one the mode is set to MANUAL. The merchant currency is added and
            ' the client logged in here.
            If (Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Print on Till)" _
                Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Print on Till)" _
                Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
                Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)") Then

                ' Set the data entry mode if start transaction had a gratuity request
                If (transactionInfo.GratuityRequestSent = True) Then
                    If (Me._configuration.ServerConfig.CustomerNotPresentEnabled = True) Then
                        If (PromptIsCustomerPresent(Me._deviceRequestHandler) = False) Then
                            ' Customer is not present and so key enter card number
                            transactionInfo.TransMode = TransactionInfo.TransactionMode.KEY
                        End If
                    End If
                Else
                    transactionInfo.TransMode = TransactionInfo.TransactionMode.MANUAL
                End If
                returnState = TransactionState.StateAuthoriseTransaction
                ' Create and login client
                _transactionProcessor = GetTransactionProcessorObject(transactionInfo)
                _transactionProcessor.SetLocale(Me._configuration.ServerConfig.MerchantLanguageCode, Me._configuration.ServerConfig.PrLocaleId)
                transactionInfo.AddAllowedCurrency(Me._configuration.ServerConfig.MerchantsCurrency, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)

                If Me._transactionProcessor.LoginClient(Me._merchantId, Me._clientId, Me._password, Nothing) <> MethodReturnCodes.MethodReturnCode.MRC_OK Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed logging client into PayRouter", 0, Me._errorInfo)
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgConnectToServer
                Else
                    returnState = TransactionState.StateAuthoriseTransaction
                End If
            Else
                ' When card enquiries are turned off, the allowed currency is set here up front:
                ' the caller's currency code if present, otherwise the merchant currency.
                If (Me._configuration.ServerConfig.NoCardEnquiry = True) _
                        OrElse (Me._configuration.ServerConfig.TappedCardEnquiry = False) _
                        Then
                    ' This config is used to stop PayRouter for doing card enquirys for SIL/MSR
                    If transactionInfo.CurrencyCode.Length > 0 Then
                        transactionInfo.AddAllowedCurrency(transactionInfo.CurrencyCode, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)
                    Else
                        transactionInfo.AddAllowedCurrency(Me._configuration.ServerConfig.MerchantsCurrency, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)
                    End If
                End If
                'create client
                _transactionProcessor = GetTransactionProcessorObject(transactionInfo)
                _transactionProcessor.SetLocale(Me._configuration.ServerConfig.MerchantLanguageCode, Me._configuration.ServerConfig.PrLocaleId)

                'For split tender confirmation the client has to be logged in here
                If confirmSplitTenderOnly Then
                    If _transactionProcessor.LoginClient(Me._merchantId, Me._clientId, Me._password, Nothing) <> MethodReturnCodes.MethodReturnCode.MRC_OK Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed logging client into PayRouter", 0, Me._errorInfo)
                        Me._userFriendlyErrorMessage = ErrorMessage.errorMsgConnectToServer
                    Else
                        returnState = TransactionState.StateCompleteTransaction
                    End If
                End If

            End If

            ' Handle Registrations/refunds with merchant reference 
            If (transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_CHQCSREF Or transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_CHQCS) _
                And Not String.IsNullOrEmpty(transactionInfo.MerchantReferenceNumber) Then
                ' receipt info to get value pan from PayRouter database
                returnState = TransactionState.StateReceiptInfo
            End If

            ' Runs the step methods until error, abort or completion. The two reference-based
            ' transaction types with a merchant reference start at StateReceiptInfo instead,
            ' overriding any starting state chosen above. They then follow ReceiptInfo,
            ' RRNCardEnquiry, PreAuthInfo when DCC is on, and then authorisation.
            While Not (returnState = TransactionState.StateErrorOccurred) _
                    And Not (returnState = TransactionState.StateTransactionAborted) _
                    And Not (returnState = TransactionState.StateTransactionComplete)

                ' Check state
                Select Case returnState
                    ' restrictDataEntry holds what AuthoriseTransaction set on a fall forward, so
                    ' passing it here narrows the entry methods for the re-read.
                    Case TransactionState.StateStartTransaction

                        ' First check if alternative entry method (e.g. SWIPED/TAPPED)
                        ' have been disallowed on the iBTM for this transaction
                        returnState = StartTransaction(transactionInfo, restrictDataEntry)

                    Case TransactionState.StateStartTransactionMaintainLogin

                        ' This is used for a restart of the StartTransaction function - but keeping the login connection active
                        returnState = StartTransaction(transactionInfo, restrictDataEntry, True)

                    Case TransactionState.StateCardEnquiry

                        returnState = CardEnquiry(transactionInfo)

                    Case TransactionState.StateRRNCardEnquiry

                        returnState = RRNCardEnquiry(transactionInfo)

                    Case TransactionState.StateReceiptInfo

                        returnState = ReceiptInfo(transactionInfo)
                    Case TransactionState.StatePreAuthInfo
                        returnState = PreAuthInfo(transactionInfo)

                    ' AuthoriseTransaction writes restrictDataEntry back through its ByRef
                    ' parameter. It resets it to False unless it asks for a fall forward.
                    Case TransactionState.StateAuthoriseTransaction

                        ' Get authorisation
                        returnState = AuthoriseTransaction(transactionInfo, restrictDataEntry)

                    Case TransactionState.StateReferralTransaction

                        ' Need to obtain the auth code from the authorisation centre
                        returnState = ReferralTransaction(transactionInfo)

                    ' A split tender leg stops here with StateCompleteTransaction still set, which
                    ' later gives 0, without printing or confirming.
                    Case TransactionState.StateCompleteTransaction
                        If (Me._processingSplitTender = False) Then
                            returnState = CompleteTransaction(transactionInfo, confirmSplitTenderOnly, cancelTransaction)
                        Else
                            ' Do not complete here if we are in a split tender transaction
                            Exit While
                        End If

                    ' The current session is logged out before SplitTenderController starts. The
                    ' controller receives the full amount converted with CInt, and a result of 0
                    ' completes this transaction.
                    Case TransactionState.StateSplitTenders

                        ' Carry out any split tender transactions by creating new split tender transactions from here
                        ' NOTE..transaction info will be cloned and will be identical to transactionInfo, but very soon will differ

                        '... before this, disconnect the POS from PayRouter

                        Me._transactionProcessor.LogoutClient()

                        ' Tell user we're starting a split tender transaction
                        Dim requestDetails As New Common.RequestDetails
                        requestDetails.TypeofRequest = RequestConstants.RequestType.RT_DISPLAY
                        requestDetails = Me._deviceRequestHandler(requestDetails)

                        ' Call split tender controller object
                        Dim splitTenderCtrlrObj As New SplitTenderController(Me._deviceRequestHandler, Me._receiptHandler, Me._configuration, transactionInfo, Me._tillInformation, CInt(transactionInfo.TransactionAmount), Me._suppressCustomerreceiptPrinting)
                        ' The controller is given this same transactionInfo to clone and split.
                        If (splitTenderCtrlrObj.ProcessSplitTransactions(transactionInfo) = 0) Then
                            returnState = TransactionState.StateTransactionComplete
                        End If

                    Case TransactionState.StateTransctionCancelled
                        returnState = CompleteCancelledTransaction(transactionInfo)


                End Select
            End While

            ' Tax-free eligibility is checked only after success, and only when a provider is
            ' configured, the amount reaches the configured minimum, and the card is credit or
            ' debit. For example, a minimum of 100 and a credit card sale of 250 triggers the
            ' check. Its outcome only affects the log; the result is 0 either way.
            If (returnState = TransactionState.StateTransactionComplete) Then
                ' Transaction successful

                If (TextUtils.ConvertToInt(Me._configuration.ServerConfig.TaxfreeProvider) > 0) Then
                    ' This tax free provider has been configured...
                    If (CDbl(transactionInfo.TransactionAmount) >= CDbl(Me._configuration.CommonConfig.TaxFreeProviderDetails.MinimumTransactionAmount)) _
                            AndAlso (transactionInfo.CardClassification = TransactionInfo.CardClass.CC_CREDIT_CARD _
                                        Or transactionInfo.CardClassification = TransactionInfo.CardClass.CC_DEBIT_CARD) Then

                        ' The tax-free merchant and client ids go on the transaction, while the
                        ' call itself uses this transaction's PayRouter credentials.
                        transactionInfo.TaxfreeMerchantId = Me._configuration.ServerConfig.TaxfreeMerchantID
                        transactionInfo.TaxfreeClientId = Me._configuration.ServerConfig.TaxfreeClientID

                        ' Get taxfree elligibility status
                        If (Me._transactionProcessor.TaxfreeElligibility(Me._merchantId, Me._clientId, Me._password, Nothing, transactionInfo) <>
                            MethodReturnCodes.MethodReturnCode.MRC_OK) Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Taxfree elligibility check failed", 0, Me._errorInfo)
                        Else
                            If transactionInfo.TaxfreeElligible = True Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Customer is elligible for taxfree")
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Customer is not elligible for taxfree")
                            End If
                        End If

                        returnCode = 0 ' Success

                    Else
                        ' This transaction has not been eligible for taxfree...
                        returnCode = 0 ' Success
                    End If

                Else
                    ' This tax free provider has not been configured...

                    returnCode = 0 ' Success

                End If

            ElseIf (returnState = TransactionState.StateCompleteTransaction) AndAlso (Me._processingSplitTender = True) Then
                returnCode = 0 ' Success

            End If

            ' A failed transaction sets the card-removal status to error before the logout.
            If (returnState = TransactionState.StateErrorOccurred) Then
                ' Transaction failed, remove card state has to be set to error
                Me._transactionProcessor.SetRemoveCardStatusToError()
            End If

            ' disconnect pos device connected.
            If Not (Me._transactionProcessor Is Nothing) Then

                ' Nothing is logged out if the client is no longer logged in, for example after a
                ' split tender step.
                If Me._transactionProcessor.LoggedIn Then

                    If (Not Me._ifsfCancelTransaction) Then
                        DisplayMessage(Me._deviceRequestHandler, Message.msgDisconnectFromServer)
                    End If

                    ' Logout depends on the mode. The semi-integrated modes and till-keyed
                    ' transactions log out with False. Other integrations except NoCard and
                    ' ApiSingleTransaction log out fully and trigger the TMS service, while NoCard
                    ' and ApiSingleTransaction stay logged in.
                    If (Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Print on Till)" _
                            Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Print on Till)" _
                            Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial) (Rendered Receipts)" _
                            Or Me._configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP) (Rendered Receipts)" _
                            Or (Me._configuration.ServerConfig.KeyCardOnTill = True And transactionInfo.TransMode = TransactionInfo.TransactionMode.KEY)) Then
                        ' Semi integrated or keyed on till
                        Me._transactionProcessor.LogoutClient(False)
                    ElseIf (Me._configuration.CommonConfig.IntegrationType <> GuardianConfigConstants.IntegrationType.NoCard) _
                            And Me._configuration.CommonConfig.IntegrationType <> GuardianConfigConstants.IntegrationType.ApiSingleTransaction Then
                        Me._transactionProcessor.LogoutClient()
                        CallTmsService(Me._transactionProcessor.TerminalInstructionTrigger, Me._configuration, TMSType.TMS_Transaction)
                    End If

                End If

            End If

            ' Only StateErrorOccurred shows the error, and only when the IFSF cancel flag is
            ' clear; an operator abort ends without a message.
            If (returnState = TransactionState.StateErrorOccurred And Not Me._ifsfCancelTransaction) Then
                ' Display error message
                DisplayErrorMessage(Me._deviceRequestHandler, Me._userFriendlyErrorMessage, Me._secondaryErrorMessage)
            End If

        End If

        ' On the ecomm and Android paths returnCode comes from those processors. In the state loop
        ' it stays 1 for every end state except completion and a finished split tender leg.
        Return returnCode

    End Function

    ''' <summary>
    ''' Prints the True copy and then the customer copy, each with its own current timestamp and
    ''' without customer-receipt suppression, and reports completion. No confirmation is sent to
    ''' PayRouter.
    ''' </summary>
    Private Function CompleteCancelledTransaction(ByRef transactionInfo As TransactionInfo) As TransactionState
        ' Prepare and print receipts
        PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, _
                     transactionInfo, True, DateAndTime.Now, False)

        PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, _
                     transactionInfo, False, DateAndTime.Now, False)

        Return TransactionState.StateTransactionComplete
    End Function

    ''' <summary>
    ''' PI integration mode goes through the PI API; every other mode uses the direct ecomm gateway
    ''' followed by MSP.
    ''' </summary>
    Private Function ProcessEcommTransaction(ByVal transactionInfo As TransactionInfo) As Integer

        Dim rc As Integer = 1

        ' Diverge on whether the ecomm transaction is to be processed via MSP
        ' or directly via PI API
        If (Me._configuration.ServerConfig.EcommIntegrationMode = GuardianConfigConstants.ECOMMINTEGRATIONMODE.PI) Then
            rc = ProcessEcommPiTransaction(transactionInfo)
        Else
            ' By default process Ecomm transaction directly vis Ecomm gateway/MSP
            rc = ProcessEcommDirectTransaction(transactionInfo)
        End If

        Return rc

    End Function

    ''' <summary>
    ''' Returns 0 whenever the Android processor succeeds, including a decline, which gets the fixed
    ''' NOT AUTHORISED text and a decline display. A processor failure returns 1 with the ecomm
    ''' error category, and nothing here displays that error.
    ''' </summary>
    Private Function ProcessAndroidIFSFTransaction(ByVal transactionInfo As TransactionInfo) As Integer
        Dim rc As Integer = 1
        ' Process Android IFSF 
        Dim processor As New AndroidIFSFProcessor(transactionInfo, Me._configuration, Me._deviceRequestHandler, Me._tillInformation)
        If (processor.ProcessTransaction() <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing Android IFSF transaction", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction
        Else
            If (transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_DECLINED) Then
                ' Provide a decline message for the Android IFSF sale
                transactionInfo.AuthorisationMessage = "NOT AUTHORISED"
                ' Display authorisation message on POS
                DisplayDeclinedMessage(Me._deviceRequestHandler, transactionInfo.AuthorisationMessage)
            End If

            rc = 0 ' Success
        End If

        Return rc

    End Function

    ''' <summary>
    ''' Runs the ecomm gateway step, then fetches the transaction from MSP and prints both receipts.
    ''' The MSP password is decrypted from configuration just before use. The result depends only on
    ''' the gateway step: once that succeeds the method returns 0, and a failed MSP step only skips
    ''' the receipts.
    ''' </summary>
    Private Function ProcessEcommDirectTransaction(ByVal transactionInfo As TransactionInfo) As Integer

        Dim rc As Integer = 1

        ' Descrypt MSP password, which is stored encrypted in GuardianConfig.xml
        Dim mspPassword As String = EncryptionUtils.DecryptPassword(Me._configuration.ServerConfig.MSPPassword)

        ' Process first part of Ecomm transaction via Ecomm gateway
        Dim ecommProcessor As New EcommTokenProcessor(transactionInfo, Me._configuration.ServerConfig.EcommGatewayUrl, Me._configuration.ServerConfig.EcommVendorId, Me._configuration.ServerConfig.MSPUrl, Me._configuration.ServerConfig.MSPUserId, mspPassword, Me._configuration.ServerConfig.MSPRetryAttempts, Me._configuration.ServerConfig.COFTransaction, Me._configuration.ServerConfig.EcommAccountType)
        If (ecommProcessor.ProcessTransaction() <> 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed processing transaction via Ecomm Gateway", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction
        Else
            ' A gateway decline replaces the authorisation message with NOT AUTHORISED before it
            ' is displayed.
            If (transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_DECLINED) Then
                ' NOT AUTHORISED message is an MSP message..not applicable to ecomm sale, so provide an alternative here
                transactionInfo.AuthorisationMessage = "NOT AUTHORISED"
                ' Display authorisation message on POS
                DisplayDeclinedMessage(Me._deviceRequestHandler, transactionInfo.AuthorisationMessage)
            End If

            ' Process MSP part of Ecomm transaction
            If (ecommProcessor.GetTransactionfromMsp() <> 0) Then
                ' A failed MSP fetch records the MSP error category, but the method still returns
                ' 0 below.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting transaction details from MSP", 0, Me._errorInfo)
                Me._userFriendlyErrorMessage = ErrorMessage.errorMsgMSPTransaction
            Else

                If transactionInfo.CurrencyCode.Length > 0 Then
                    transactionInfo.AddAllowedCurrency(transactionInfo.CurrencyCode, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)
                Else
                    transactionInfo.AddAllowedCurrency(Me._configuration.ServerConfig.MerchantsCurrency, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)
                End If


                ' Generate ecomm receipts & print
                PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, _
                             transactionInfo, True, DateAndTime.Now, False)
                PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, _
                             transactionInfo, False, DateAndTime.Now, False)

            End If

            rc = 0 ' Success
        End If

        Return rc

    End Function

    ''' <summary>
    ''' Ecomm through the PI API. It loads default field values from the configuration folder,
    ''' decrypts the integration password and initialises the PI processor, where a result above 0
    ''' means failure. Refunds first look up the MSP transaction id; if that works the PI refund is
    ''' used, otherwise a new token is fetched from PI and the refund goes through the direct
    ''' gateway. Other types complete through PI. Success sets the ecomm merchant number and
    ''' currency and prints both copies.
    ''' </summary>
    Private Function ProcessEcommPiTransaction(ByVal transactionInfo As TransactionInfo) As Integer

        Dim rc As Integer = 1

        Dim ecommPiProcessor As New PiProcessor
        Dim directRefundProcessor As New DirectRefundProcessor
        Dim eCommSettingsDataFile As New PiDefaultFieldValues
        Dim errorProcessing As Boolean = False
        Dim transactionIdSuccess As Boolean = True
        Dim eCommToken As String = ""

        ' Get eCommTXN information from file eCommSetting.xml
        eCommSettingsDataFile = eCommSettingsDataFile.LoadEcommPiDefaults(Me._configuration.ServerConfig.ConfigFileLocation)
        ' Descrypt password, which is stored encrypted in GuardianConfig.xml
        Dim IntegrationPassword As String = EncryptionUtils.DecryptPassword(Me._configuration.ServerConfig.IntegrationPassword)
        ' Initialise the PI processor object
        If (ecommPiProcessor.Initialise(eCommSettingsDataFile, Me._configuration.ServerConfig.EcommGatewayUrl, Me._configuration.ServerConfig.EcommVendorId, Me._configuration.ServerConfig.IntegrationKey, IntegrationPassword, 0) > 0) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Initialising Pi processor ", 0, Me._errorInfo)
            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction

        Else
            ' Different aspects of the FINALISE transaction are now used for a DIRECT REFUND

            If (transactionInfo.TransType = TransactionInfo.TransactionType.TRAN_REFUND) Then
                ' A failed id lookup does not end the refund; it switches to the direct refund
                ' route below.
                Dim mspTransactionId As New MspGetTransactionId
                ' Descrypt password, which is stored encrypted in GuardianConfig.xml
                Dim mspPassword As String = EncryptionUtils.DecryptPassword(Me._configuration.ServerConfig.MSPPassword)
                ' Get the transaction Id from the gateway
                If (mspTransactionId.GetTransactionId(transactionInfo, Me._configuration.ServerConfig.MSPUrl, Me._configuration.ServerConfig.EcommVendorId, Me._configuration.ServerConfig.MSPUserId, mspPassword) <> 0) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting MSP Transaction Id ", 0, Me._errorInfo)
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction
                    transactionIdSuccess = False
                End If

                ' Process the ecomm refund.
                ' If no error then use PI to process transaction
                If (transactionIdSuccess = True) Then
                    ' A PI refund failure sets errorProcessing, which skips the receipts and
                    ' leaves the result at 1.
                    If (ecommPiProcessor.RefundTransaction(transactionInfo) <> 0) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed refunding ecomm transaction ", 0, Me._errorInfo)
                        Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction

                        errorProcessing = True
                    End If
                Else
                    ' Process the ecomm refund going direct to the gateway
                    If (ecommPiProcessor.GetTransactionDetails(transactionInfo, eCommToken) <> 0) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Getting transaction details  ", 0, Me._errorInfo)
                        Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction
                        errorProcessing = True
                    Else
                        ' retrieved a new token - use it in the direct refund transaction via the gateway
                        transactionInfo.Token = eCommToken
                        ' The token fetched from PI replaces the transaction's token before the
                        ' direct refund processor is initialised with it.
                        If (directRefundProcessor.Initialise(transactionInfo, Me._configuration.ServerConfig.EcommDirectGatewayUrl, Me._configuration.ServerConfig.EcommVendorId, Me._configuration.ServerConfig.EcommAccountType) <> 0) Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Initialising Direct refund processor ", 0, Me._errorInfo)
                            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction
                            errorProcessing = True
                        ElseIf (directRefundProcessor.ProcessTransaction() <> 0) Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Processing direct refund transaction ", 0, Me._errorInfo)
                            Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction
                            errorProcessing = True
                        End If
                    End If
                End If
            Else
                ' Process MSP part of Ecomm transaction via PI
                If (ecommPiProcessor.CompleteTransaction(transactionInfo) <> 0) Then
                    ' For every type other than refund, the PI CompleteTransaction call is the
                    ' only processing step.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Processing Ecomm PI transaction ", 0, Me._errorInfo)
                    Me._userFriendlyErrorMessage = ErrorMessage.errorMsgEcommTransaction
                    errorProcessing = True
                End If
            End If

            ' Fail gracefully (working under the assumption that if required, a reversal auth 
            ' has been performed in the pi on the error
            If (errorProcessing = False) Then

                ' A decline keeps the authorisation message PI returned, unlike the direct path,
                ' which replaces it.
                If (transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TS_DECLINED) Then
                    ' Display authorisation message on POS
                    DisplayDeclinedMessage(Me._deviceRequestHandler, transactionInfo.AuthorisationMessage)
                End If
                ' The ecomm merchant number from configuration replaces whatever number the
                ' transaction carried.
                transactionInfo.MerchantNumber = Me._configuration.ServerConfig.EcommMID

                If transactionInfo.CurrencyCode.Length > 0 Then
                    transactionInfo.AddAllowedCurrency(transactionInfo.CurrencyCode, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)
                Else
                    transactionInfo.AddAllowedCurrency(Me._configuration.ServerConfig.MerchantsCurrency, Me._configuration.ServerConfig.MerchantsCurrencyName, Me._configuration.ServerConfig.MerchantsCurrencyExponent)
                End If

                ' Generate ecomm receipts & and print
                PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, _
                             transactionInfo, True, DateAndTime.Now, False)
                PrintReceipt(Me._configuration, Me._tillInformation, Me._deviceRequestHandler, Me._receiptHandler, _
                             transactionInfo, False, DateAndTime.Now, False)

                rc = 0 ' Success
            End If
        End If

        Return rc

    End Function

    ''' <summary>
    ''' Checks an entered cashback amount against MaxCashbackAmount, which is held in minor units.
    ''' An over-limit amount shows the maximum and returns False. Below 500 the limit is not applied
    ''' at all, so, for example, a maximum of 0 accepts every amount.
    ''' </summary>
    Private Function IsValidCashbackAmount(ByVal cashBack As String) As Boolean
        ' Return False if amount is greater than configured limit
        Dim isValid As Boolean = False

        If Me._configuration.ServerConfig.MaxCashbackAmount < 500 Then
            Return True
        End If
        Select Case Me._configuration.ServerConfig.CashbackEnabled
            Case GuardianConfigConstants.CASHBACKENTRY.ENQUEUE
                ' ENQUEUE entries are decimal and are multiplied by 100 before the comparison.
                ' With a maximum of 5000, an entry of 60.00 gives 6000 and is refused, and the
                ' maximum is shown with two decimal places.
                If (TextUtils.ConvertToDouble(cashBack, LocalisationLibrary.GetCultureInfo, LocalisationLibrary.GetDecimalSeparator) * 100) > Me._configuration.ServerConfig.MaxCashbackAmount Then
                    DisplayErrorMessage(Me._deviceRequestHandler, ErrorMessage.errorMsgMaxCashbackExceeded, "Maximum cashback amount " + TextUtils.FormaAmount(CStr(Me._configuration.ServerConfig.MaxCashbackAmount), 2, LocalisationLibrary.GetDecimalSeparator()))
                Else
                    Return True
                End If
            Case GuardianConfigConstants.CASHBACKENTRY.ZENVITO
                ' ZENVITO entries are already in minor units and are compared as entered. With a
                ' maximum of 5000, "6000" is refused.
                If (TextUtils.ConvertToDouble(cashBack, LocalisationLibrary.GetCultureInfo, LocalisationLibrary.GetDecimalSeparator)) > Me._configuration.ServerConfig.MaxCashbackAmount Then
                    ' In this mode the maximum is shown exactly as stored, with no scaling or
                    ' formatting.
                    DisplayErrorMessage(Me._deviceRequestHandler, ErrorMessage.errorMsgMaxCashbackExceeded, "Maximum cashback amount " + CStr(Me._configuration.ServerConfig.MaxCashbackAmount))
                Else
                    Return True
                End If

            Case Else
                ' Other modes take whole units. With a maximum of 10000, an entry of 150 gives
                ' 15000 and is refused, and the message shows 100, the maximum divided by 100.
                If (TextUtils.ConvertToDouble(cashBack, LocalisationLibrary.GetCultureInfo, LocalisationLibrary.GetDecimalSeparator) * 100) > Me._configuration.ServerConfig.MaxCashbackAmount Then
                    DisplayErrorMessage(Me._deviceRequestHandler, ErrorMessage.errorMsgMaxCashbackExceeded, "Maximum cashback amount " + CStr(Me._configuration.ServerConfig.MaxCashbackAmount / 100))
                Else
                    Return True
                End If

        End Select

        ' Reached only after an over-limit message, so the result here is False.
        Return isValid
    End Function

    ''' <summary>
    ''' Guid.TryParse accepts the standard GUID text forms, such as 32 hex digits with or without
    ''' hyphens, so a token in any of those forms selects the ecomm path.
    ''' </summary>
    Private Function IsEcommTransaction(ByVal transactionInfo As TransactionInfo) As Boolean
        ' Indicate if transaction info contains requisite info to make transaction an ecomm transaction

        Dim rc As Boolean = False
        Dim returnGuid As Guid

        ' Basic check - providing we have a valid guid, assume ecomm transaction
        If (Guid.TryParse(transactionInfo.Token, returnGuid) = True) Then

            ' Initial check - assume we have an Ecomm transaction
            rc = True

        End If

        Return rc

    End Function

    ''' <summary>
    ''' Public logout for use outside a transaction: it logs out and triggers the TMS service. Any
    ''' exception, including the NullReferenceException raised when no processor was ever created,
    ''' is logged rather than passed on.
    ''' </summary>
    Public Sub LogoutAndDisconnect()
        Try
            Me._transactionProcessor.LogoutClient()
            CallTmsService(Me._transactionProcessor.TerminalInstructionTrigger, Me._configuration, TMSType.TMS_Transaction)
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, Me._errorInfo)
        End Try
    End Sub

    ''' <summary>
    ''' Written by the caller; StartTransaction reads it on each poll. Nothing in this class clears
    ''' it, so a cancel stays in effect for later calls on this instance until it is set back to
    ''' False.
    ''' </summary>
    Public Property IFSFCancelTransaction() As Boolean
        Get
            Return Me._ifsfCancelTransaction
        End Get
        Set(ByVal value As Boolean)
            Me._ifsfCancelTransaction = value
        End Set
    End Property

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Returns GetCopy of the stored ErrorInfo, or a new ErrorInfo while none is stored, so callers
    ''' always get an object.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If (Me._errorInfo Is Nothing) Then
                Return New ErrorInfo
            Else
                Return Me._errorInfo.GetCopy
            End If
        End Get
    End Property

#End Region

End Class
