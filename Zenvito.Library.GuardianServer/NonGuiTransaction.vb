Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.TextUtils
Imports Zenvito.Library.Common.FileSystem
Imports Zenvito.Library.Common.PadExtract
Imports Zenvito.Library.Common.DateTimeUtils
Imports Zenvito.Library.Common.MethodReturnCodes
Imports Zenvito.Library.GuardianConfiguration.GuardianConfigConstants
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.Localisation.LocalisationLibrary
Imports Zenvito.Library.GuardianServer.GuardianServerConstants
Imports System.Windows.Forms

''' <summary>
''' Runs card operations through a PayRouterProcessor for a caller without a screen. The
''' expected order is New, StartTransaction to log in, any of the operations, then
''' EndTransaction. Operations block while they poll, and status and error text are exposed
''' through properties.
''' </summary>
Public Class NonGuiTransaction
    ''' <summary>CardEnquiry's data entry choices under 004 NonGuiTransactionHook's name.</summary>
    Public Enum DATAENTRY_TYPES
        DATAENTRY_CHIPORSWIPE = TRANSACTION_DATAENTRY.DATAENTRY_CHIPORSWIPE
        DATAENTRY_CHIPORSWIPEORTAP = TRANSACTION_DATAENTRY.DATAENTRY_CHIPORSWIPEORTAP
    End Enum

    Private _configuration As Zenvito.Library.GuardianConfiguration.GuardianConfig = Nothing
    Private _transactionProcessor As PayRouterProcessor = Nothing
    Private _tillInformation As TillInformation = Nothing
    Private _errorInfo As Zenvito.Library.Common.ErrorInfo
    Private _errorMessage As String = ""
    Private _merchantReceipt As String = ""
    Private _transactionReference As String = ""
    Private _abortTransaction As Boolean = False
    Private _performAction As PayRouterProcessor.PerformAction = PayRouterProcessor.PerformAction.PAA_NOACTION
    Private _allowedDataEntryTypes As TRANSACTION_DATAENTRY = TRANSACTION_DATAENTRY.DATAENTRY_CHIPORSWIPE
    Private _statusMessageTimer As Timer
    Private _statusMessage As String = ""
    Private _originalIntegrationType As Zenvito.Library.GuardianConfiguration.GuardianConfigConstants.IntegrationType
    Private _cancelledByCustomer As Boolean = False

    Public Sub New(ByRef configuration As Zenvito.Library.GuardianConfiguration.GuardianConfig, ByRef tillInformation As TillInformation)
        ' Both arguments are required. On Nothing only a log entry is written, and every field
        ' keeps its default.
        If configuration Is Nothing Or tillInformation Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        _configuration = configuration
        ' Read before the overwrite below, because EndTransaction restores this value.
        _originalIntegrationType = _configuration.CommonConfig.IntegrationType
        ' This changes the caller's configuration object, so anything else holding it sees
        ' iType_Counter until EndTransaction.
        _configuration.CommonConfig.IntegrationType = Zenvito.Library.GuardianConfiguration.GuardianConfigConstants.IntegrationType.iType_Counter
        _tillInformation = tillInformation

        ' Based on admin config
        _tillInformation.PrintHeaderInfoOnCustomerReceipt = _configuration.ServerConfig.PrintCustomerHeader
        _tillInformation.PrintHeaderInfoOnMerchantReceipt = _configuration.ServerConfig.PrintMerchantHeader
    End Sub

    Private Sub StartStatusMessageTimer()
        ' Set initial status
        _statusMessage = GetLocalisedString(MessageStrings.MSG_PROCESSING)

        ' Each call creates a new timer. Its Tick fires every 200 ms, and only while this
        ' thread's messages are pumped.
        If _statusMessageTimer IsNot Nothing Then _statusMessageTimer.Stop()
        _statusMessageTimer = New Timer()
        AddHandler _statusMessageTimer.Tick, AddressOf HandleStatusMessageTimerEvent
        _statusMessageTimer.Interval = 200
        _statusMessageTimer.Enabled = True
    End Sub

    Private Sub EndStatusMessageTimer()
        _statusMessage = ""
        ' Tick handlers run on the message loop, so none can run between clearing the message
        ' and stopping the timer.
        If _statusMessageTimer IsNot Nothing Then _statusMessageTimer.Stop()
        _statusMessageTimer = Nothing
    End Sub

    ''' <summary>
    ''' Handler to update the status message in a timer event 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub HandleStatusMessageTimerEvent(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _transactionProcessor IsNot Nothing Then
            Dim status As String = ""

            status = _transactionProcessor.GetStatusMessage()
            ' An empty processor status keeps the last message, so prompts set in CardEnquiry
            ' stay until the processor reports its own text.
            If status.Length <> 0 Then
                _statusMessage = status
            End If
        End If
    End Sub

    ''' <summary>
    ''' This will start a new transaction. It should be called at initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartTransaction() As Integer
        ' Returns 0 after a successful login, and 1 otherwise with MSG_CONNECTION_FAILED in
        ' ErrorMessage.
        Dim returnCode As Integer = 1

        ' The processor is created before login, so even after a failed login EndTransaction
        ' will log out, restore the integration type and call the TMS service.
        _transactionProcessor = New PayRouterProcessor(True, Concatenate(ParsePath(_configuration.ServerConfig.ConfigFileLocation, OS.OS_WINDOWS), _configuration.ServerConfig.ConfigFileName))

        ' Set language
        Call _transactionProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

        If _transactionProcessor.LoginClient(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, False) = MethodReturnCode.SUCCESS Then
            returnCode = 0
        Else
            _errorMessage = GetLocalisedString(MessageStrings.MSG_CONNECTION_FAILED)
        End If

        StartTransaction = returnCode
    End Function

    ''' <summary>
    ''' This will end a transaction. It should be called on termination
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Sub EndTransaction()
        ' Skipped entirely when StartTransaction never ran. In that case the integration type
        ' changed in New is not restored and no TMS call is made.
        If _transactionProcessor IsNot Nothing Then
            _transactionProcessor.LogoutClient(True)

            ' Reset integration type to original
            _configuration.CommonConfig.IntegrationType = _originalIntegrationType

            ' Call TMS handler
            Call GuardianServerUtils.CallTmsService(_transactionProcessor.TerminalInstructionTrigger, _configuration, GuardianServerUtils.TMSType.TMS_Transaction)
        End If


    End Sub

    ''' <summary>
    ''' This will abort a transaction. It can be called on receipt of the appropriate XML message received from the client
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Sub AbortTransaction()
        ' Only sets a flag, which the polling loops check on their next pass.
        _abortTransaction = True
    End Sub

    ''' <summary>
    ''' This will authorise a transaction. It should be called on receipt of the appropriate XML message from the client
    ''' </summary>
    ''' <param name="transactionInfo">A TransactionInfo object. These can be obtained via the ReceiptLibrary or TransactionLibrary. If obtained 
    ''' via the ReceiptLibrary, this object should have already been populated with details of the original transaction details. Its CurrentTransactionState 
    ''' must be set to TRANSACTIONSTATE_REFER if there is already a receipt file for this transaction. Its ResponseReason must be set correctly if this
    ''' in a referral. Any of the following three scenarios can apply:
    ''' a) This is a new inclined transaction with no receipt file (use this option to test a transaction which cannot be authorised online). In this case, 
    ''' the TransactionState should be TRANSACTIONSTATE_NOTSTARTED.
    ''' b) This is a new transaction with no receipt file. In this case, the TransactionState should be TRANSACTIONSTATE_NOTSTARTED.
    ''' c) The client has sent a referral. In this case, the TransactionState should be TRANSACTIONSTATE_REFER and the ResponseReason Must 
    ''' be set to one of the values shown in the TransactionInfo enumeration, describing the referral reason.
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AuthoriseTransaction(ByRef transactionInfo As TransactionInfo) As TRANSACTION_RETURNCODE
        Dim returnCode As TRANSACTION_RETURNCODE = TRANSACTION_RETURNCODE.RETURNCODE_FAILED
        Dim generator As ReceiptGenerator = Nothing
        Dim finished As Boolean = False
        Dim receiptDateTime As Date = Date.Now

        If transactionInfo Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_TRANSACTION_NOT_AUTHORISED)
        Else
            Call StartStatusMessageTimer()

            ' Store version info 
            Call GuardianServerUtils.StoreVersionInfoInTransactionInfoObject(_tillInformation, transactionInfo)

            ' The condition is tested before the first pass. If _abortTransaction is still
            ' True from an earlier abort, no authorisation is attempted and RETURNCODE_FAILED
            ' is returned. Only CardEnquiry sets the flag back to False.
            Do Until finished = True Or _abortTransaction = True
                If _transactionProcessor.AuthoriseTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo, False, False, False, False) = MethodReturnCode.SUCCESS Then
                    _performAction = _transactionProcessor.NextActionToPerform

                    ' Only the NOACTION branch, magstripe fallback and a failed card read end
                    ' the loop. A successful card enquiry or PAA_GETPRCARD read and any action not
                    ' listed here leave finished False. The router is then asked again with
                    ' the updated transactionInfo, and a later pass decides returnCode.
                    Select Case _performAction
                        Case PayRouterProcessor.PerformAction.PAA_MAGSTRIPEFALLBACK
                            ' Alert merchant to magstripe fallback
                            returnCode = TRANSACTION_RETURNCODE.RETURNCODE_MAGSTRIPEFALLBACK
                            finished = True

                        Case PayRouterProcessor.PerformAction.PAA_DOCARDENQUIRY
                            Select Case CardEnquiry(transactionInfo, _allowedDataEntryTypes)
                                ' This message replaces any more specific text CardEnquiry has
                                ' set, such as the merchant-cancelled or card read error
                                ' message.
                                Case TRANSACTION_RETURNCODE.RETURNCODE_FAILED
                                    ' Error reading card - abort transaction
                                    _errorMessage = GetLocalisedString(MessageStrings.MSG_TRANSACTION_NOT_AUTHORISED)
                                    finished = True

                                Case TRANSACTION_RETURNCODE.RETURNCODE_MAGSTRIPEFALLBACK
                                    ' Alert merchant to magstripe fallback
                                    returnCode = TRANSACTION_RETURNCODE.RETURNCODE_MAGSTRIPEFALLBACK
                                    finished = True

                            End Select

                        Case PayRouterProcessor.PerformAction.PAA_NOACTION
                            ' Referral handling values other than the two below leave the
                            ' state as REFER, and the receipts are built with that state.
                            If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TRANSACTIONSTATE_REFER Then
                                ' Perform ped referral processing if enabled
                                Select Case _configuration.ServerConfig.ReferralHandling
                                    ' A failed PED referral becomes a decline with the same
                                    ' fields as the auto-decline case below, so both paths
                                    ' produce the same declined record.
                                    Case ReferralHandling.REFERRALHANDLING_ENABLEPEDREFERRAL
                                        ' Only return a successful result if the referral succeeded
                                        If _transactionProcessor.PedReferral(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo, _configuration.ServerConfig.ReferralPassword) <> MethodReturnCode.SUCCESS Then
                                            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Ped referral processing ended in error - auto declining transaction", 0, _errorInfo, -1)
                                            ' Set the transaction state to declined
                                            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TRANSACTIONSTATE_DECLINED
                                            transactionInfo.AuthorisationCode = ""
                                            transactionInfo.AuthorisationMessage = "DECLINED"
                                            transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.AUTHSOURCE_NOTAUTHORISED
                                        Else
                                            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Ped referral processing was successful", 0, Nothing, -1)
                                        End If
                                    Case ReferralHandling.REFERRALHANDLING_AUTODECLINE
                                        ' Set the transaction state to declined
                                        transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.TRANSACTIONSTATE_DECLINED
                                        transactionInfo.AuthorisationCode = ""
                                        transactionInfo.AuthorisationMessage = "DECLINED"
                                        transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.AUTHSOURCE_NOTAUTHORISED
                                End Select
                            End If

                            ' Build receipts and store to disk
                            receiptDateTime = Date.Now
                            ' The same time stamp goes into the receipt and into the file
                            ' name. GetDateFromTransactionReference can therefore recover the
                            ' printed receipt time from TransactionReference.
                            generator = New ReceiptGenerator(ReceiptGenerator.ReceiptFormat.RECEIPTFORMAT_TEXT, receiptDateTime, False, 0, Not _configuration.ServerConfig.RefundSigNoMerchantReceipt, True)
                            generator.BuildReceipt(_tillInformation, transactionInfo, True, False, _configuration.ServerConfig.PrintWidth)
                            ' One generator builds both receipts, and ReceiptString holds only
                            ' the last build. The merchant text must therefore be read before
                            ' the customer receipt is built.
                            _merchantReceipt = generator.ReceiptString
                            generator.BuildReceipt(_tillInformation, transactionInfo, False, False, _configuration.ServerConfig.PrintWidth)
                            ' The customer receipt is stored in transactionInfo before saving,
                            ' so the record written to disk includes it.
                            transactionInfo.CustomerReceipt = generator.ReceiptString

                            Call SaveTransactionInfoToFile(transactionInfo, receiptDateTime)

                            finished = True
                            ' RETURNCODE_SUCCESS here means the router exchange completed, not
                            ' that the card was approved. A declined referral also ends here,
                            ' so callers must read CurrentTransactionState. The result of
                            ' SaveTransactionInfoToFile is not checked: on a failed save only
                            ' _errorMessage changes, and TransactionReference keeps its
                            ' previous value.
                            returnCode = TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS

                        Case PayRouterProcessor.PerformAction.PAA_GETPRCARD
                            ' A successful read is not final. finished stays False, so the loop
                            ' authorises again using the card read under the referral limits.
                            returnCode = CardEnquiry(transactionInfo, _allowedDataEntryTypes, False, True)
                            If returnCode = TRANSACTION_RETURNCODE.RETURNCODE_FAILED Or returnCode = TRANSACTION_RETURNCODE.RETURNCODE_MAGSTRIPEFALLBACK Then
                                finished = True
                            End If

                    End Select
                Else
                    _errorMessage = GetLocalisedString(MessageStrings.MSG_TRANSACTION_NOT_AUTHORISED)
                    finished = True
                End If
            Loop
        End If

        Call EndStatusMessageTimer()

        AuthoriseTransaction = returnCode
    End Function


    ''' <summary>
    ''' This will obtain details of a card. It should be called on receipt of the appropriate XML message from the client
    ''' </summary>
    ''' <param name="transactionInfo"></param>
    ''' <param name="allowedDataEntryTypes"></param>
    ''' <param name="tokenisePan"></param>
    ''' <param name="limitDataEntryTypes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CardEnquiry(ByRef transactionInfo As TransactionInfo, ByVal allowedDataEntryTypes As TRANSACTION_DATAENTRY, Optional ByVal tokenisePan As Boolean = False, Optional ByVal limitDataEntryTypes As Boolean = False) As TRANSACTION_RETURNCODE
        Dim returnCode As TRANSACTION_RETURNCODE = TRANSACTION_RETURNCODE.RETURNCODE_FAILED
        Dim cardGood As Boolean = False
        Dim finished As Boolean = False
        ' The default wait is 45 seconds, counted from entry, before StartTransaction runs. A
        ' positive WaitForCardTimeOut replaces it, so 30 gives 30 seconds, while 0 or less
        ' keeps 45.
        Dim timeOutTime As Date = Date.Now.AddSeconds(45)
        Dim enquiryCurrency As CurrencyInfo = New CurrencyInfo

        If transactionInfo Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        ' Clearing the flag here discards any AbortTransaction call made before this point.
        ' Only an abort that arrives while the polling loop below runs takes effect.
        _abortTransaction = False
        _cancelledByCustomer = False

        Call StartStatusMessageTimer()

        ' Set allowed data entry types
        Call transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_CHIP)
        Call transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_SWIPE)
        Call transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_CONTACTLESS)
        ' Chip, swipe and tap are always offered. Keyed entry is offered only when
        ' AutoKeyEntryOnPed is set.
        If _configuration.ServerConfig.AutoKeyEntryOnPed = True Then
            Call transactionInfo.AddStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_KEYED)
        End If

        ' Modify wait for card options
        If limitDataEntryTypes = True Then
            ' The chip reason leaves chip and swipe, no-scheme leaves chip only, the swipe
            ' reason leaves tap only, and contactless leaves chip and swipe. Keyed entry is
            ' always removed here, and any other reason removes nothing.
            Select Case transactionInfo.ResponseReason
                Case TransactionInfo.ReferralReason.REFERRALREASON_CHIP
                    ' Waiting for chip on pin pad, not allowable
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_CONTACTLESS)
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_KEYED)

                Case TransactionInfo.ReferralReason.REFERRALREASON_NOSCHEME
                    ' Waiting for chip on pin pad 
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_SWIPE)
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_CONTACTLESS)
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_KEYED)

                Case TransactionInfo.ReferralReason.REFERRALREASON_SWIPE
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_SWIPE)
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_CHIP)
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_KEYED)

                Case TransactionInfo.ReferralReason.REFERRALREASON_CONTACTLESS
                    ' Waiting for tap on pin pad, not allowable
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_CONTACTLESS)
                    Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_KEYED)

            End Select

            ' The device is reset whenever limiting is requested, whatever the referral
            ' reason.
            Call _transactionProcessor.ResetChipAndPinDevice()
        End If

        ' Display status message
        _allowedDataEntryTypes = allowedDataEntryTypes
        ' AuthoriseTransaction passes this stored value to its own card enquiries, so the
        ' choice from the last CardEnquiry call carries over.
        Select Case _allowedDataEntryTypes
            Case TRANSACTION_DATAENTRY.DATAENTRY_MANUALONLY
                _statusMessage = GetLocalisedString(MessageStrings.MSG_ENTER_CARD_DETAILS)

            Case Else
                _statusMessage = GetLocalisedString(MessageStrings.MSG_PRESENT_CARD)

        End Select

        ' Set up timeout options, if used
        If _configuration.ServerConfig.WaitForCardTimeOut > 0 Then
            timeOutTime = Date.Now.AddSeconds(_configuration.ServerConfig.WaitForCardTimeOut)
        End If

        ' MANUALONLY drops only tap. Chip, swipe and, if configured, keyed entry stay offered.
        If allowedDataEntryTypes = TRANSACTION_DATAENTRY.DATAENTRY_MANUALONLY Then
            ' Remove  tap from allowed data entry types to avoid tap and pay during login
            Call transactionInfo.RemoveStartTransactionDataEntryType(TransactionInfo.DataEntryType.DATAENTRY_CONTACTLESS)
        End If

        ' Begin transaction with language set on till screen
        If _transactionProcessor.StartTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, _configuration.AdminConfig.PedLanguage, Nothing, transactionInfo, _tillInformation) <> MethodReturnCode.SUCCESS Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "StartTransaction processsing failed", 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_TRANSACTION_NOT_AUTHORISED)
            Return returnCode
        End If

        ' Now loop waiting for the card
        Do Until _abortTransaction = True Or finished = True Or cardGood = True
            ' Allow device driver timers etc to fire
            Call Application.DoEvents()

            ' The status timer is a Windows Forms timer, which ticks only while this thread
            ' pumps messages. The DoEvents calls around each poll keep status updates flowing.
            ' They also let an AbortTransaction call delivered on this thread run.
            Select Case _transactionProcessor.GetCardReaderStatus(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, Nothing)
                ' A reset or a reader timeout ends the wait with RETURNCODE_FAILED and no
                ' error message.
                Case PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_RESET, PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_TIMEDOUT
                    ' No card has been input so return a no card status
                    finished = True

                ' Waiting for a chip card counts as a chip read, the same as a card already
                ' present.
                Case PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_CHIPCARDPRESENT, PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_WAITCHIPCARD
                    transactionInfo.DataEntry = TransactionInfo.DataEntryType.DATAENTRY_CHIP
                    cardGood = True

                Case PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_CONTACTLESSCARDPRESENT
                    transactionInfo.DataEntry = TransactionInfo.DataEntryType.DATAENTRY_CONTACTLESS
                    cardGood = True

                Case PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_KEYEDCARDENTRY
                    transactionInfo.DataEntry = TransactionInfo.DataEntryType.DATAENTRY_KEYED
                    cardGood = True

                Case PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_CHIPFAILEDNOTALLOWED
                    ' Return fallback value
                    returnCode = TRANSACTION_RETURNCODE.RETURNCODE_MAGSTRIPEFALLBACK
                    finished = True

                Case PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_SWIPPEDCARDPRESENT, PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_SWIPPEDCARDENTRY
                    ' DataEntry is set to swipe even when swiping is rejected below.
                    transactionInfo.DataEntry = TransactionInfo.DataEntryType.DATAENTRY_SWIPE
                    If _configuration.ServerConfig.DisableNonChipSwipe = True Then
                        Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_INFO, "Card swiping disabled...", 0, Nothing, -1)
                        _errorMessage = GetLocalisedString(MessageStrings.MSG_NONCHIP_CARD_READ_DSABLED)
                        finished = True
                    Else
                        cardGood = True
                    End If

                Case PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_ABORTREQUESTED
                    finished = True
                    ' This is set back to False at the start of each card enquiry. The abort
                    ' flag is not set, so the result is RETURNCODE_FAILED.
                    _cancelledByCustomer = True

                Case PayRouterProcessor.CurrentCardReaderStatus.CARDREADERSTATUS_INSERTCARDPRESENT
                    ' An unreadable chip card has been inserted, this will need to be removed, continue polling
                    _statusMessage = GetLocalisedString(MessageStrings.MSG_REMOVE_CARD)

            End Select

            ' Abort if timed out
            If finished = False And cardGood = False AndAlso Date.Compare(Date.Now, timeOutTime) > 0 Then
                ' The timeout applies only when this poll made no card decision and the
                ' current time is past timeOutTime. It returns RETURNCODE_FAILED with no error
                ' message.
                finished = True
            End If

            ' Allow device driver timers etc to fire
            Call Application.DoEvents()
        Loop

        ' Now cater for various conditions
        If _abortTransaction = True Then
            ' An abort takes precedence even when a card was read.
            Call _transactionProcessor.ResetChipAndPinDevice()
            _errorMessage = GetLocalisedString(MessageStrings.MSG_CANCELLED_BY_MERCHANT)

        ElseIf cardGood = True And _configuration.ServerConfig.NoCardEnquiry = True Then
            ' Card read, NoCardEnquiry config is true - do not perform online enquiry
            Call transactionInfo.AddAllowedCurrency(_configuration.ServerConfig.MerchantsCurrency, _configuration.ServerConfig.MerchantsCurrencyName, _configuration.ServerConfig.MerchantsCurrencyExponent)
            ' NoCardEnquiry is tested before the tap rule, so it skips the online enquiry for
            ' every entry type. Both skipping branches allow only the merchant's currency and
            ' return SUCCESS, never CASHBACKALLOWED.
            returnCode = TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS

        ElseIf cardGood = True And transactionInfo.DataEntry = TransactionInfo.DataEntryType.DATAENTRY_CONTACTLESS And _configuration.ServerConfig.TappedCardEnquiry = False Then
            ' Card tapped, TappedCardEnquiry config is false - do not perform online enquiry
            Call transactionInfo.AddAllowedCurrency(_configuration.ServerConfig.MerchantsCurrency, _configuration.ServerConfig.MerchantsCurrencyName, _configuration.ServerConfig.MerchantsCurrencyExponent)
            returnCode = TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS

        ElseIf cardGood = True Then
            ' Perform online enquiry
            If _transactionProcessor.CardEnquiry(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo, enquiryCurrency, False, False, False, True) <> MethodReturnCode.SUCCESS Then
                _errorMessage = GetLocalisedString(MessageStrings.MSG_CARD_READ_ERROR)

            Else
                If tokenisePan = True Then
                    ' Tokenise card details
                    transactionInfo.TokenCardAction = TransactionInfo.TokenAction.TOKENACTION_NEWCARD
                    ' TokenCardAction must be set before TokenAction. A tokenisation failure
                    ' reports a card read error and returns FAILED, even though the enquiry
                    ' succeeded.
                    If _transactionProcessor.TokenAction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, Nothing, transactionInfo) <> MethodReturnCode.SUCCESS Then
                        _errorMessage = GetLocalisedString(MessageStrings.MSG_CARD_READ_ERROR)
                    Else
                        If transactionInfo.IsTransactionTypeAllowed(TransactionInfo.TransactionType.TRANSACTIONTYPE_CASHBACK) = True Then
                            returnCode = TRANSACTION_RETURNCODE.RETURNCODE_CASHBACKALLOWED
                        Else
                            returnCode = TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS
                        End If
                    End If

                Else
                    If transactionInfo.IsTransactionTypeAllowed(TransactionInfo.TransactionType.TRANSACTIONTYPE_CASHBACK) = True Then
                        returnCode = TRANSACTION_RETURNCODE.RETURNCODE_CASHBACKALLOWED
                    Else
                        returnCode = TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS
                    End If
                End If

            End If
        End If

        CardEnquiry = returnCode
    End Function


    ''' <summary>
    ''' This will reverse a transaction. It should be called on receipt of the appropriate XML message from the client
    ''' </summary>
    ''' <param name="transactionInfo">A TransactionInfo object. It is expected that the Transaction Reference, Client Reference, Date & Time, 
    ''' Amount and RCT will have been extracted from the receipt and populated in this class by the server</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReverseTransaction(ByRef transactionInfo As TransactionInfo) As Boolean
        ' Returns False for Nothing, for a record that cannot be found or read, for a state
        ' other than AUTHORISED, and when the cancel confirmation fails. Only the file-read
        ' failures set _errorMessage; the other cases are only logged.
        Dim returnCode As Boolean = False
        Dim transactionFailed As Boolean = False
        Dim receiptFileList() As String = New String() {}
        Dim receiptFilesFound As Integer = 0
        Dim receiptFileSpec As String = ""

        If transactionInfo Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        ' Online, the host's receipt record replaces the caller's details; offline, the saved
        ' receipt file does. Either way the record must be AUTHORISED before it is confirmed
        ' as cancelled.
        If _transactionProcessor.InOfflineMode() = False Then
            ' Try and obtain auth code from the host
            If _transactionProcessor.ReceiptInfo(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, _configuration.ServerConfig.PayrouterClientID, Nothing, transactionInfo, New CurrencyInfo, False) <> MethodReturnCode.SUCCESS Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("Failed finding transaction. [TransactionReference=", transactionInfo.TransactionReference, ", ClientReference=", transactionInfo.UniqueClientReference, "]"), 0, _errorInfo, -1)
                transactionFailed = True
            Else
                If transactionInfo.CurrentTransactionState <> TransactionInfo.TransactionState.TRANSACTIONSTATE_AUTHORISED Then
                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Transaction is not authorised so cannot be voided", 0, _errorInfo, -1)
                    transactionFailed = True
                End If
            End If
        Else
            ' Offline mode, obtain info from disk
            Dim fSys As New FileSystem
            ' Reference 1234 gives "0000001234_*.rcpt", which matches every receipt saved for
            ' that reference whatever its date and time. Only the first match returned by
            ' GetFilesInFolder is read, so with several receipts the one used depends on that
            ' listing order. Its name without the extension is passed to
            ' ReadTransactionInfoFromFile, which adds ".rcpt" again.
            receiptFileSpec = Concatenate(New PadExtract().PadString(transactionInfo.TransactionReference, PadExtract.PaddingType.PADDING_LHS_ZERO, 10), "_*.rcpt")

            ' First try to find the receipt in the old format
            If fSys.GetFilesInFolder(ParsePath(_configuration.ServerConfig.ReceiptFileLocation, OS.OS_WINDOWS), receiptFileSpec, receiptFileList, receiptFilesFound) <> 0 Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("Failed finding receipt files matching pattern [", receiptFileSpec, "]", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                transactionFailed = True
            ElseIf receiptFilesFound = 0 Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("No receipt files found matching pattern [", receiptFileSpec, "]", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                transactionFailed = True
            Else
                ' Read the file
                If ReadTransactionInfoFromFile(GetFilenameWithNoExtension(ExtractFilename(receiptFileList(0), OS.OS_WINDOWS)), transactionInfo) <> 0 Then
                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("Failed de-serialing receipt data. Receipt file [", receiptFileList(0), "]", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                    transactionFailed = True
                ElseIf transactionInfo.CurrentTransactionState <> TransactionInfo.TransactionState.TRANSACTIONSTATE_AUTHORISED Then
                    ' Check that the state is authorised
                    Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Transaction is not authorised so cannot be voided", 0, _errorInfo, -1)
                    transactionFailed = True
                End If
            End If
        End If

        ' If everything checks out, cancel the transaction
        If transactionFailed = False Then
            ' Both the online and the offline path end in a CANCELLED confirmation to the
            ' router.
            If _transactionProcessor.ConfirmTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, _configuration.ServerConfig.PayrouterClientID, Nothing, transactionInfo, PayRouterProcessor.ConfirmationType.CONFIRMATIONTYPE_CANCELLED) <> MethodReturnCode.SUCCESS Then
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Failed confirming transaction as cancelled", 0, _errorInfo, -1)
            Else
                returnCode = True
            End If
        End If

        ReverseTransaction = returnCode
    End Function


    ''' <summary>
    ''' This will void a transaction. It should be called on receipt of the appropriate XML message from the client
    ''' </summary>
    ''' <param name="transactionInfo">A TransactionInfo object. It is expected that the Transaction Reference, Client Reference, Date & Time, 
    ''' Amount and RCT will have been extracted from the receipt and populated in this class by the server</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VoidTransaction(ByRef transactionInfo As TransactionInfo) As Boolean
        ' ReverseTransaction fills transactionInfo from the host or the saved file. The
        ' receipts below therefore reflect that record rather than the caller's fields.
        Dim returnCode As Boolean = False

        If transactionInfo Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        ' This will update the transactionInfo
        If ReverseTransaction(transactionInfo) = False Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Failed reversing transaction", 0, _errorInfo, -1)
            Exit Function
        End If

        ' Build receipts
        Dim receiptDateTime As Date = Date.Now
        Dim generator As ReceiptGenerator = Nothing
        ' These receipts carry the time of the void, and unlike AuthoriseTransaction nothing
        ' is saved to disk.
        generator = New ReceiptGenerator(ReceiptGenerator.ReceiptFormat.RECEIPTFORMAT_TEXT, receiptDateTime, False, 0, Not _configuration.ServerConfig.RefundSigNoMerchantReceipt, True)
        generator.BuildReceipt(_tillInformation, transactionInfo, True, False, _configuration.ServerConfig.PrintWidth)
        _merchantReceipt = generator.ReceiptString
        generator.BuildReceipt(_tillInformation, transactionInfo, False, False, _configuration.ServerConfig.PrintWidth)
        transactionInfo.CustomerReceipt = generator.ReceiptString

        returnCode = True
        VoidTransaction = returnCode
    End Function


    ''' <summary>
    ''' This will confirm if a transaction is authorised or cancelled. It should be called on receipt of the appropriate XML message from the client
    ''' </summary>
    ''' <param name="confirmType">A constant describing whether the transaction is being confirmed as authorised or cancelled</param>
    ''' <param name="transactionReference">The Zenvito Payment Solutions reference for the transaction</param>
    ''' <param name="authCode">The authorisation code received from the acquirer if the transaction is authroised. This can be null if the transaction is cancelled</param>
    ''' <param name="transactionInfo">An appropriate TransactionInfo object. These can be obtained via the ReceiptLibrary or TransactionLibrary 
    ''' and must have had its CurrentTransactionState set to either AUTHORISED or CANCELLED</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConfirmTransaction(ByVal confirmType As TRANSACTION_CONFIRMTYPE, ByVal transactionReference As String, ByVal authCode As String, ByRef transactionInfo As TransactionInfo) As Boolean
        ' transactionReference is the receipt file name without ".rcpt", as returned by
        ' TransactionReference. The record read from that file replaces the contents of
        ' transactionInfo. When the file cannot be read, False is returned without contacting
        ' the router.
        Dim returnCode As Boolean = False
        Dim confirmationTypePRL As PayRouterProcessor.ConfirmationType = PayRouterProcessor.ConfirmationType.CONFIRMATIONTYPE_SPECIFYSTATE

        ' authCode must not be Nothing, even for a cancellation. Pass an empty string when
        ' there is no code.
        If transactionReference Is Nothing Or authCode Is Nothing Or transactionInfo Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        ' Load in receipt information
        If ReadTransactionInfoFromFile(transactionReference, transactionInfo) = 0 Then
            ' Update transaction authorisation state and auth code
            Select Case confirmType
                Case TRANSACTION_CONFIRMTYPE.CONFIRMTYPE_AUTHORISED
                    confirmationTypePRL = PayRouterProcessor.ConfirmationType.CONFIRMATIONTYPE_AUTHORISED
                    ' The supplied code is applied only when the saved record has none. An
                    ' existing code is kept, and an empty authCode changes nothing.
                    If transactionInfo.AuthorisationCode.Length = 0 And authCode.Length > 0 Then
                        transactionInfo.AuthorisationCode = authCode
                        transactionInfo.AuthorisationMessage = Concatenate("AUTH CODE:", authCode)
                    End If

                Case TRANSACTION_CONFIRMTYPE.CONFIRMTYPE_CANCELLED
                    confirmationTypePRL = PayRouterProcessor.ConfirmationType.CONFIRMATIONTYPE_CANCELLED

                Case Else
                    ' Any other confirm type asks the router to use the state already loaded
                    ' from the file.
                    confirmationTypePRL = PayRouterProcessor.ConfirmationType.CONFIRMATIONTYPE_SPECIFYSTATE

            End Select

            ' Confirm transaction
            If _transactionProcessor.ConfirmTransaction(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, _configuration.ServerConfig.PayrouterClientID, Nothing, transactionInfo, confirmationTypePRL) = MethodReturnCode.SUCCESS Then
                ' Build receipts
                Dim generator As ReceiptGenerator = Nothing
                ' The receipt time comes from the reference, so a confirmation receipt shows
                ' the original transaction time rather than the current time.
                generator = New ReceiptGenerator(ReceiptGenerator.ReceiptFormat.RECEIPTFORMAT_TEXT, GetDateFromTransactionReference(transactionReference), False, 0, Not _configuration.ServerConfig.RefundSigNoMerchantReceipt, True)
                generator.BuildReceipt(_tillInformation, transactionInfo, True, False, _configuration.ServerConfig.PrintWidth)
                _merchantReceipt = generator.ReceiptString
                generator.BuildReceipt(_tillInformation, transactionInfo, False, False, _configuration.ServerConfig.PrintWidth)
                transactionInfo.CustomerReceipt = generator.ReceiptString
                returnCode = True
            End If
        End If

        ConfirmTransaction = returnCode
    End Function

    ''' <summary>
    ''' A utility function to retrieve the date of a transaction record from a transaction reference
    ''' </summary>
    ''' <param name="reference">A UTI reference</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDateFromTransactionReference(ByVal reference As String) As Date

        Dim transactionDateTime As Date = Date.Now
        If reference.Length >= 19 Then
            ' The reference is the receipt file name written by SaveTransactionInfoToFile: ten
            ' padded digits, "_", yyyyMMdd, "_", HHmmss, 26 characters in all. Characters
            ' 11-14 hold the year, 15-16 the month, 17-18 the day and 20-25 the time. So
            ' "0000001234_YYYYMMDD_hhmmss" is rearranged into DDMMYYYY followed by hhmmss. A
            ' length of 19 is enough for the date part, and shorter references keep Date.Now.
            transactionDateTime = DDMMYYYYhhmmsstoDate(Concatenate(reference.Substring(17, 2), reference.Substring(15, 2), reference.Substring(11, 4), GetTimeFromTransactionReference(reference)))
        End If

        Return transactionDateTime
    End Function

    ''' <summary>
    ''' A utility function to retrieve the time of a transaction record from a transaction reference
    ''' </summary>
    ''' <param name="reference">A UTI reference</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTimeFromTransactionReference(ByVal reference As String) As String

        Dim transactionTime As String = ""
        If reference.Length >= 26 Then
            ' This needs all 26 characters. For a reference of 19 to 25 characters the time is
            ' an empty string, and only the date digits reach DDMMYYYYhhmmsstoDate.
            transactionTime = reference.Substring(20, 6)
        End If

        Return transactionTime
    End Function


    ''' <summary>
    ''' Internal function to save transaction information to file
    ''' </summary>
    ''' <param name="transactionInfo"></param>
    ''' <param name="receiptDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveTransactionInfoToFile(ByRef transactionInfo As TransactionInfo, ByVal receiptDate As Date) As Integer
        ' Returns 0 on success and 1 on any failure.
        Dim returnCode As Integer = 1

        If transactionInfo Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        Dim fSys As New FileSystem
        Dim padder As New PadExtract
        Dim fileHandle As Integer = 0
        Dim fileName As String = ""
        Dim serialiser As New SerialiseTransInfo
        ' The file name is ten zero-padded reference digits followed by the receipt date and
        ' time. For example, reference 1234 gives 0000001234_yyyyMMdd_HHmmss.rcpt.
        ' ReverseTransaction searches on this prefix and GetDateFromTransactionReference reads
        ' fixed positions, so the layout must stay in step with both.
        Dim transactionInfoString As String = ""

        ' Link transaction info to file
        fileName = Concatenate(padder.PadString(transactionInfo.TransactionReference, PadExtract.PaddingType.PADDING_LHS_ZERO, 10), "_", receiptDate.ToString("yyyyMMdd"), "_", receiptDate.ToString("HHmmss"), ".rcpt")

        ' Open file
        fileHandle = fSys.OpenFile(Concatenate(ParsePath(_configuration.ServerConfig.ReceiptFileLocation, OS.OS_WINDOWS), fileName), FileSystem.OpenFileMode.FILE_APPENDCREATE)

        ' With APPENDCREATE, a second save under the same name appends another line.
        ' ReadTransactionInfoFromFile reads only the first line.
        If fileHandle <= 0 Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("Failed opening file [", fileName, "]"), 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_SYSTEM_ERROR)
            Return returnCode
        End If

        ' Serialise transaction info
        transactionInfoString = serialiser.SerialiseObject(transactionInfo)
        ' An empty string is treated as a serialisation failure. The record is read back with
        ' a single ReadLineFromFile, so the serialised text must stay on one line to
        ' round-trip.
        If transactionInfoString = "" Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Failed serailizing transaction", 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_SYSTEM_ERROR)
            fSys.CloseFile(fileHandle)
            Return returnCode
        End If

        ' Write to file
        If fSys.WriteLineToFile(fileHandle, transactionInfoString) <> 0 Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Failed saving serialized transaction", 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_SYSTEM_ERROR)
            fSys.CloseFile(fileHandle)
            Return returnCode
        End If

        fSys.CloseFile(fileHandle)

        ' The stored reference is the file name without ".rcpt", which is the form
        ' ConfirmTransaction and ReadTransactionInfoFromFile expect.
        _transactionReference = GetFilenameWithNoExtension(fileName)
        returnCode = 0

        SaveTransactionInfoToFile = returnCode
    End Function

    ''' <summary>
    ''' Internal function to read transaction information from file
    ''' </summary>
    ''' <param name="transactionReference"></param>
    ''' <param name="transactionInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadTransactionInfoFromFile(ByVal transactionReference As String, ByRef transactionInfo As TransactionInfo) As Integer
        Dim returnCode As Integer = 1

        If transactionReference Is Nothing Or transactionInfo Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
            Return returnCode
        End If

        ' The normalised receipt folder is written back into the configuration below. Every
        ' later save, search and read on this configuration then uses the ParsePath form.
        Dim fSys As New FileSystem
        Dim padder As New PadExtract
        Dim fileHandle As Integer = 0
        Dim fileName As String = ""
        Dim serialiser As New SerialiseTransInfo
        Dim transactionInfoString As String = ""

        ' Load transaction info from file
        fileName = Concatenate(transactionReference, ".rcpt")

        ' Append folder location
        _configuration.ServerConfig.ReceiptFileLocation = ParsePath(_configuration.ServerConfig.ReceiptFileLocation, OS.OS_WINDOWS)

        ' Ensure the receipt file lies within the receipt folder
        If IsPathInsideFolder(_configuration.ServerConfig.ReceiptFileLocation, Concatenate(_configuration.ServerConfig.ReceiptFileLocation, fileName)) = False Then
            ' Reached when transactionReference holds separators or ".." segments that resolve
            ' outside the receipt folder. Such references are rejected before the file's
            ' existence is checked.
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("Receipt file not found. [", _configuration.ServerConfig.ReceiptFileLocation, fileName), 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_RECEIPT_NOTFOUND)
            Return returnCode
        End If

        ' Check if the file actually exists
        If fSys.DoesFileExist(Concatenate(_configuration.ServerConfig.ReceiptFileLocation, fileName)) = False Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("Receipt file not found. [", _configuration.ServerConfig.ReceiptFileLocation, fileName), 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_RECEIPT_NOTFOUND)
            Return returnCode
        End If

        fileHandle = fSys.OpenFile(Concatenate(ParsePath(_configuration.ServerConfig.ReceiptFileLocation, OS.OS_WINDOWS), fileName), FileSystem.OpenFileMode.FILE_READONLY)

        If fileHandle <= 0 Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("Failed opening file [", ParsePath(_configuration.ServerConfig.ReceiptFileLocation, OS.OS_WINDOWS), fileName, "]"), 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_RECEIPT_NOTFOUND)
            Return returnCode
        End If

        ' Read from file
        If fSys.ReadLineFromFile(fileHandle, transactionInfoString) <> 0 Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOG_ERROR, Concatenate("Failed reading file [", ParsePath(_configuration.ServerConfig.ReceiptFileLocation, OS.OS_WINDOWS), fileName, "]"), 0, _errorInfo, -1)
            _errorMessage = GetLocalisedString(MessageStrings.MSG_RECEIPT_NOTFOUND)
        Else
            ' Deserialise transaction info
            serialiser.DeSerialiseObject(transactionInfoString, transactionInfo)
            returnCode = 0
        End If

        fSys.CloseFile(fileHandle)

        ReadTransactionInfoFromFile = returnCode
    End Function

    ''' <summary>
    ''' Determines whether a file path resolves to a location within the given folder
    ''' </summary>
    ''' <param name="folder"></param>
    ''' <param name="filePath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsPathInsideFolder(ByVal folder As String, ByVal filePath As String) As Boolean
        ' Exceptions from GetFullPath, such as illegal path characters or an over-long path,
        ' land in the Catch and count as outside the folder.
        Try
            Dim folderText As String = If(folder, "")
            ' An empty or Nothing folder resolves against the current directory.
            Dim basePath As String = System.IO.Path.GetFullPath(If(folderText.Length = 0, ".", folderText))
            ' Without the trailing separator, folder C:\Rcpt would also accept
            ' C:\Rcpt2\x.rcpt, because the prefix test alone would match.
            If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                basePath = basePath & System.IO.Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = System.IO.Path.GetFullPath(filePath)
            ' GetFullPath has already collapsed "." and ".." segments, so "..\other\x.rcpt" is
            ' compared in resolved form. The comparison ignores case, as Windows paths do.
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' _errorMessage is never cleared in this class, so it can still hold text from an earlier
    ''' failed operation.
    ''' </summary>
    ReadOnly Property ErrorMessage() As String
        Get
            ErrorMessage = _errorMessage
        End Get
    End Property

    ReadOnly Property CancelledByCustomer() As Boolean
        Get
            CancelledByCustomer = _cancelledByCustomer
        End Get
    End Property

    ReadOnly Property MerchantReceipt() As String
        Get
            MerchantReceipt = _merchantReceipt
        End Get
    End Property

    ''' <summary>
    ''' Set only by a successful save in AuthoriseTransaction. It holds the receipt file name
    ''' without its extension.
    ''' </summary>
    ReadOnly Property TransactionReference() As String
        Get
            TransactionReference = _transactionReference
        End Get
    End Property

    ReadOnly Property StatusMessage() As String
        Get
            StatusMessage = _statusMessage
        End Get
    End Property


    ReadOnly Property ErrorInformation() As Zenvito.Library.Common.ErrorInfo
        Get
            ' Never returns Nothing. A new ErrorInfo is handed out when none has been
            ' recorded.
            If _errorInfo Is Nothing Then
                ErrorInformation = New Zenvito.Library.Common.ErrorInfo()
            Else
                ErrorInformation = _errorInfo.GetCopy
            End If
        End Get
    End Property

End Class
