' Shared helpers for a payment server that drive a client device through the HandleDeviceRequest
' delegate, decide which receipts to print, build and store receipt files, and schedule terminal
' management calls. Each device helper fills a fresh RequestDetails, passes it to the delegate and
' reads Success, QuestionResponse, ReturnValue or RequestSuccessfullySent from the object that
' comes back. PrintReceipt and PrintTaxfreeReceipts chain GetReceiptType,
' IsReceiptPrintingRequired, CreateReceipt, StoreReceiptFile and DisplayMessage in a fixed order.
' Two shared flags, armed by EnableMessageDisplayDisabling, let the first failed display silence
' later display calls for the whole process. CallTmsService reads, and may rebuild, an XML run
' file to decide whether a management call is due.
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PayRouter
Imports Zenvito.Library.Common
Imports Zenvito.Library.Localisation

Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml

''' <summary>
''' Every member is Shared, so the class is used without an instance and its private flags are
''' common to every caller in the process, across all transactions that run while it is loaded.
''' </summary>
Public Class GuardianServerUtils
    ''' <summary>
    ''' Trigger value that makes CallTmsService run an immediate management call and then skip the
    ''' scheduled check, because isTmsForcedDone is set only for this value.
    ''' </summary>
    Private Const TMS_CALL_TM As String = "TM"
    ''' <summary>
    ''' Trigger value that makes CallTmsService pass the extra argument "2" to DoTmsCall; unlike TM
    ''' it leaves isTmsForcedDone False, so the scheduled check still runs in the same call.
    ''' </summary>
    Private Const TMS_CALL_UPLOADLOG As String = "1191"
    ''' <summary>
    ''' Trigger value with an empty Case in CallTmsService: it causes no immediate call and behaves
    ''' like an unknown or empty trigger, leaving only the scheduled check.
    ''' </summary>
    Private Const TMS_CALL_NO_INSTRUCTION As String = "NO"
    ''' <summary>
    ''' File name of the XML run record. CallTmsService joins it to FileSystem.ParsePath of the
    ''' config folder, reads it to decide when a call is due, and rebuilds it through
    ''' CreateNewTMSRunConfig when it cannot be parsed.
    ''' </summary>
    Private Const TMS_RUN_CONFIG = "TMSRunConfig.xml"


#Region "Private Variables"

    ''' <summary>
    ''' Set by a failed display only while _allowMessageDisplayDisabling is True. While both are
    ''' True, DisplayMessage, DisplayErrorMessage, DisplayDeclinedMessage and
    ''' DisplayPosOfflineMessage return True without contacting the device, and
    ''' AreCommunicationsIntactWithClient returns False.
    ''' </summary>
    Private Shared _messageDisplayDisabled As Boolean = False
    ''' <summary>
    ''' Starts False, so display failures have no lasting effect until EnableMessageDisplayDisabling
    ''' is called. No code in this class sets it back to False, so once armed it stays armed for the
    ''' life of the process.
    ''' </summary>
    Private Shared _allowMessageDisplayDisabling As Boolean = False
    Private Shared _tmsAlreadyDone As Boolean = False


#End Region

#Region "Public Delegates"

    ''' <summary>
    ''' Sends one request to the client device and returns the reply. Every caller here replaces its
    ''' local RequestDetails with the returned object before reading the outcome, so a handler may
    ''' return a new object or the same one it was given.
    ''' </summary>
    Public Delegate Function HandleDeviceRequest(ByRef requestDetails As RequestDetails) As RequestDetails
    ''' <summary>
    ''' Receives a finished receipt as one string with lines joined by CR LF, plus the card number
    ''' and a signature flag. PrintReceipt calls it only when MakeReceiptsAvailabletoClient is set,
    ''' the receipt is not store-only and the handler is not Nothing.
    ''' </summary>
    Public Delegate Sub HandleReceiptData(ByVal receiptType As ReceiptType, ByVal receiptData As String, ByVal cardNumber As String, ByVal signatureVerification As Boolean)

#End Region

#Region "Public Constants"

    ''' <summary>
    ''' Keys for DisplayMessage. Values 11, 28, 29 and 30 have no Case there and fall through to the
    ''' generic processing text, while msgSwipeCard and msgNone both leave the text at its initial
    ''' empty value.
    ''' </summary>
    Public Enum Message As Integer
        msgConnectToServer = 0
        msgKeyCard = 1
        msgSwipeCard = 2
        msgInsertOrSwipe = 3
        msgInsertSwipeOrTap = 4
        msgInsertTap = 5
        msgCardNotAccepted = 6
        msgReaderUnavailable = 7
        msgCardMustBeSwiped = 8
        msgDisconnectServer = 9
        msgInsertCard = 10
        msgProcessingTransaction = 11
        msgConnectionClosed = 12
        msgConfirmAuth = 13
        msgConfirmDecline = 14
        msgConfirmCancelled = 15
        msgRefundSignature = 16
        msgCheckSignature = 17
        msgPrintReceipt = 18
        msgPrintReport = 19
        msgOverTender = 20
        msgZReport = 21
        msgXReport = 22
        msgRemoveCard = 23
        msgDuplicateReceipt = 24
        msgVoidTransaction = 25
        msgDisconnectFromServer = 26
        msgSelectTaxfreeOperation = 27
        msgSwipeGBISOCard = 28
        msgEnterPhoneNumber = 29
        msgEnterPassportNumber = 30
        msgNone = 31
        msgPosOffline = 32
        msgReTap = 33
        msgFallForwardChip = 34
        msgFallForwardTap = 35

    End Enum

    ''' <summary>
    ''' Picks the schedule CallTmsService applies: TMS_Transaction uses the seven-day rule gated by
    ''' the run file's weekly flag, while TMS_EndOfDay and TMS_Report share the 24-hour rule and
    ''' differ only in the debug line they log.
    ''' </summary>
    Public Enum TMSType As Integer
        TMS_Transaction = 0
        TMS_EndOfDay = 1
        TMS_Report = 2

    End Enum

    ''' <summary>
    ''' Keys for DisplayErrorMessage, which has a Case for every value from 0 to 29, each mapped to
    ''' one localised string; a value outside that range would leave the request's Message at its
    ''' default.
    ''' </summary>
    Public Enum ErrorMessage As Integer
        errorMsgUnknown = 0
        errorMsgConnectToServer = 1
        errorMsgVoidTransaction = 2
        errorMsgDuplicateTransaction = 3
        errorMsgTransactionProcessing = 4
        errorMsgSystem = 5
        errorMsgCardReaderUnavailable = 6
        errorMsgNoFueldProductsSpecified = 7
        errorMsgInvalidFuelProducts = 8
        errorMsgTaxfreeProductsInvalid = 9
        errorMsgCustomerAbort = 10
        errorMsgGetTaxfreeFormNumber = 11
        errorMsgTaxfreeProcessingFailed = 12
        errorMsgTaxfreePurchaseTotal = 13
        errorMsgTaxfreeNotElligible = 14
        errorMsgCardTimeout = 15
        errorMsgTaxfreeInvalidTransactonReference = 16
        errorMsgTaxfreeTokenInvalid = 17
        errorMsgTaxfreeFormNotFound = 18
        errorMsgTaxfreeMinimumAmount = 19
        errorMsgTaxfreeVoidForm = 20
        errormsgTaxfreAlreadyVoided = 21
        errormsgTaxfreAlreadyVoidedCannotReprint = 22
        errorMsgKeyCardOnTill = 23
        errorMsgEcommTransaction = 24
        errorMsgMSPTransaction = 25
        errorMsgMaxCashbackExceeded = 26
        errorMsgCardSwipeDisabled = 27
        errorMsgPosAbortedTransaction = 28
        errorMsgDonationEnquiry = 29

    End Enum

    ''' <summary>
    ''' Receipt kinds as chosen by GetReceiptType. IsReceiptPrintingRequired maps the six real kinds
    ''' to bits 2, 4, 8, 16, 32 and 64 of the PrintReceipts setting, and Unknown to no bit at all.
    ''' </summary>
    Public Enum ReceiptType As Integer
        Unknown = 0
        MerchantAuthorised = 1
        MerchantDeclined = 2
        MerchantCancelled = 3
        CustomerAuthorised = 4
        CustomerDeclined = 5
        CustomerCancelled = 6
        ' 016's names, by the copy and transaction state each is asked for
        SaleApproved = MerchantAuthorised
        RefundApproved = CustomerAuthorised
        SaleDeclined = MerchantDeclined
        RefundDeclined = CustomerDeclined
        ''' <summary>
        ''' CardAuthorisation and CardAuthorisationCustomer reuse values 1 and 4, so any Select Case
        ''' on these values treats them exactly as MerchantAuthorised and CustomerAuthorised, and
        ''' they print under bits 2 and 16.
        ''' </summary>
        CardAuthorisation = MerchantAuthorised
        CardAuthorisationCustomer = CustomerAuthorised

    End Enum

    ''' <summary>
    ''' Buttons that EnableDisableButton can switch; buttonReissueTaxfreeForm is matched there but
    ''' sends no device request, so the call returns False for it.
    ''' </summary>
    Public Enum ButtonType As Integer
        buttonCancel = 0
        buttonKeyCard = 1
        buttonIssueTaxfreeForm = 2
        buttonVoidTaxfreeForm = 3
        buttonReprintTaxfreeForm = 4
        buttonReissueTaxfreeForm = 5

    End Enum

    ''' <summary>
    ''' Token kinds for PromptForTaxfreeTokenEntry. Only TokenGBISOCard, TokenPassport and
    ''' TokenPhoneNumber have a Case there; TokenOtherCard and TokenNoToken send a request with an
    ''' empty message and RequestDetails' default request type.
    ''' </summary>
    Public Enum TaxfreeTokenType As Integer
        TokenGBISOCard = 0
        TokenOtherCard = 1
        TokenPhoneNumber = 2
        TokenPassport = 3
        TokenNoToken = 4

    End Enum

    ''' <summary>
    ''' Several names share one value: AnyOperation, SelectOperation and ANY_OPERATION are all 0,
    ''' and ISSUE_NEW_FORM, VOID_FORM and REPRINT_FORM equal 1 to 3. ReIssueForm (4) has no
    ''' upper-case alias.
    ''' </summary>
    Public Enum TaxfreeOperation As Integer
        AnyOperation = 0
        IssueNewForm = 1
        VoidForm = 2
        ReprintForm = 3
        ReIssueForm = 4
        ' ProcessOperation shows the selection screen for AnyOperation
        SelectOperation = AnyOperation
        ' 004 ProcessTaxfreeOperation's names
        ANY_OPERATION = AnyOperation
        ISSUE_NEW_FORM = IssueNewForm
        VOID_FORM = VoidForm
        REPRINT_FORM = ReprintForm

    End Enum

#End Region

#Region "Public Methods"


    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of CreateReceipt.
    ''' 
    ''' <param name="tillInformation">Till configuration information</param>
    ''' <param name="transactionInfo">Transaction configuration information</param>
    ''' <param name="receiptDate">Receipt date</param>
    ''' <param name="merchantCopy">True if receipt is for merchant, false otherwise</param>
    ''' <param name="duplicateReceipt">True if receipt is a duplicate receipt, false otherwise</param>
    ''' <param name="dumpEmvData">True if the emv data is to be dumped on the receipt, false otherwise</param>
    ''' <param name="dumpEmvBitmap">Determines which emv tags are to be dumped</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CreateReceipt(ByRef tillInformation As TillInformation, _
                                         ByRef transactionInfo As TransactionInfo, _
                                         ByVal receiptDate As DateTime, _
                                         Optional ByVal merchantCopy As Boolean = False, _
                                         Optional ByVal duplicateReceipt As Boolean = False, _
                                         Optional ByVal dumpEmvData As Boolean = False, _
                                         Optional ByVal dumpEmvBitmap As Integer = 0, _
                                         Optional ByVal refundSignatureCustomerReceipt As Boolean = False, _
                                         Optional ByVal obscurePanMerchantCopy As Boolean = False, _
                                         Optional ByVal printWidth As Integer = 0) As String()

        ' Stays Nothing on null arguments or a failed build, which is how callers see failure;
        ' passing that Nothing on to StoreReceiptFile makes it log and write no file.
        Dim _receiptLines As String() = Nothing
        Dim _receiptGenerator As ReceiptGenerator

        ' Or evaluates both tests, which is harmless here; either Nothing argument skips all work,
        ' leaves transactionInfo untouched and returns Nothing.
        If tillInformation Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
        Else

            ' Taxfree receipts use a separate constructor that takes only the format, type, date
            ' and obscure flag, so dumpEmvData, dumpEmvBitmap and refundSignatureCustomerReceipt
            ' have no effect for them.
            If transactionInfo.TaxfreeTransaction Then

                _receiptGenerator = New ReceiptGenerator(ReceiptGenerator.ReceiptFormat.StandardTillPrinter, _
                                                         ReceiptGenerator.ReceiptType.TaxfreeReceipt, _
                                                         receiptDate, obscurePanMerchantCopy)

            Else

                _receiptGenerator = New ReceiptGenerator(ReceiptGenerator.ReceiptFormat.StandardTillPrinter, _
                                                         receiptDate, dumpEmvData, dumpEmvBitmap, _
                                                         refundSignatureCustomerReceipt, obscurePanMerchantCopy)

            End If

            ' BuildReceipt returns 0 on success; any other value is logged, leaves _receiptLines
            ' Nothing and writes nothing back onto transactionInfo.
            If (_receiptGenerator.BuildReceipt(tillInformation, transactionInfo, merchantCopy, duplicateReceipt, printWidth) <> 0) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed build receipt")
            Else

                ' Because transactionInfo is ByRef and updated in place, the rendered text is kept
                ' on the caller's object: a taxfree build fills the merchant or customer taxfree
                ' field according to merchantCopy.
                If transactionInfo.TaxfreeTransaction Then

                    If merchantCopy Then
                        transactionInfo.TaxfreeMerchantReceipt = _receiptGenerator.ReceiptString
                    Else
                        transactionInfo.TaxfreeCustomerReceipt = _receiptGenerator.ReceiptString
                    End If

                    _receiptLines = _receiptGenerator.GetReceiptLines

                Else

                    ' A non-taxfree merchant copy is returned as lines but not kept on
                    ' transactionInfo. PrintReceipt's final call with merchantCopy False relies on
                    ' this branch to refresh CustomerReceipt after each print.
                    If Not merchantCopy Then
                        transactionInfo.CustomerReceipt = _receiptGenerator.ReceiptString
                    End If

                    _receiptLines = _receiptGenerator.GetReceiptLines

                End If

            End If
        End If

        Return _receiptLines

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of StoreReceiptFile.
    ''' 
    ''' <param name="tillInformation">Till config information</param>
    ''' <param name="receiptLines">Receipt to write to file</param>
    ''' <param name="receiptFileDate">Date to write to receipt file name and corresponds to date receipt file written</param>
    ''' <param name="receiptFileLocation">Location to store receipt file</param>
    ''' <param name="merchantCopy">True if merchant copy, False if customer copy</param>
    ''' <param name="duplicateReceipt">True if duplicate receipt, False otherwise</param>
    ''' <param name="transactionReference">Guardian transaction reference</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub StoreReceiptFile(ByRef tillInformation As TillInformation, _
                                       ByVal receiptLines As String(), _
                                       ByVal receiptFileDate As DateTime, _
                                       ByVal receiptFileLocation As String, _
                                       ByVal merchantCopy As Boolean, _
                                       ByVal duplicateReceipt As Boolean, _
                                       ByVal transactionReference As Integer)
        Dim _fileSystem As FileSystem
        Dim _filenameBuilder As System.Text.StringBuilder
        Dim _padExtract As PadExtract
        Dim _receiptFileHandle As Integer
        Dim _counter As Integer

        ' The null checks run before the FileSystem object is created or the folder tested, so a
        ' Nothing argument creates no file and leaves no handle open.
        If tillInformation Is Nothing Or receiptFileLocation Is Nothing Or receiptLines Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return
        End If

        _fileSystem = New FileSystem
        _padExtract = New PadExtract
        _filenameBuilder = New System.Text.StringBuilder("")
        _receiptFileHandle = 0
        _counter = 0

        ' A missing folder is logged and not created, so the receipt is dropped rather than
        ' written elsewhere.
        If Not _fileSystem.DoesFolderExist(receiptFileLocation) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Receipt folder does not exist [", receiptFileLocation, "]"))
            Exit Sub
        End If

        ' Name parts in order: optional DUP_, then M_ or C_, site, till, reference, date and time,
        ' then .rcpt. Each of site, till and reference passes through PadString at widths 7, 7 and
        ' 10 and is followed by an underscore.
        If duplicateReceipt Then
            _filenameBuilder.Append("DUP_")
        End If

        If merchantCopy Then
            _filenameBuilder.Append("M_")
        Else
            _filenameBuilder.Append("C_")
        End If

        ' VB's = treats a Nothing string as equal to "", so a missing site number also produces
        ' UNKNOWN_ instead of failing in PadString. The till number below follows the same rule.
        If tillInformation.SiteNumber = "" Then
            _filenameBuilder.Append("UNKNOWN_")
        Else
            _filenameBuilder.Append(_padExtract.PadString(tillInformation.SiteNumber, PadExtract.PaddingType.LeadingZeros, 7))
            _filenameBuilder.Append("_")
        End If

        If tillInformation.TillNumber = "" Then
            _filenameBuilder.Append("UNKNOWN_")
        Else
            _filenameBuilder.Append(_padExtract.PadString(tillInformation.TillNumber, PadExtract.PaddingType.LeadingZeros, 7))
            _filenameBuilder.Append("_")
        End If

        ' CStr gives plain decimal digits of the Integer reference, with a minus sign for a
        ' negative value, before padding to width 10.
        _filenameBuilder.Append(_padExtract.PadString(CStr(transactionReference), PadExtract.PaddingType.LeadingZeros, 10))
        _filenameBuilder.Append("_")
        ' Date and time are written as separate 8-digit and 6-digit fields joined by an
        ' underscore, using the 24-hour clock; two receipts of the same kind and reference built
        ' within the same second produce the same file name.
        _filenameBuilder.Append(receiptFileDate.ToString("yyyyMMdd"))
        _filenameBuilder.Append("_")
        _filenameBuilder.Append(receiptFileDate.ToString("HHmmss"))
        _filenameBuilder.Append(".rcpt")

        ' The full path is ParsePath of the folder followed by the built name, opened write-only;
        ' OpenFile returns a handle and zero or less is treated as failure below.
        _receiptFileHandle = _fileSystem.OpenFile(TextUtils.Concatenate(FileSystem.ParsePath(receiptFileLocation), _filenameBuilder.ToString), FileSystem.OpenFileMode.WriteOnly)

        If _receiptFileHandle <= 0 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                                TextUtils.Concatenate("Failed opening receipt file [", _
                                    FileSystem.ParsePath(receiptFileLocation), _
                                                    _filenameBuilder.ToString, "]"))
            Return

        End If

        ' A Nothing receiptLines is rejected above. An empty array writes an empty file.
        While _counter <= receiptLines.Length - 1

            ' A failed line is logged and the loop moves on to the next line, so the file can end
            ' up missing lines; the handle is still closed afterwards.
            If _fileSystem.WriteLineToFile(_receiptFileHandle, receiptLines(_counter)) <> 0 Then

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                                    TextUtils.Concatenate("Failed writing receipt to file [", _
                                        FileSystem.ParsePath(receiptFileLocation), _
                                                        _filenameBuilder.ToString))
            End If

            _counter = _counter + 1

        End While

        ' Reached on every path that opened the file, since the write loop has no early exit.
        _fileSystem.CloseFile(_receiptFileHandle)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of IsReceiptPrintingRequired.
    ''' 
    ''' <param name="configuration">Current configuration information</param>
    ''' <param name="transactionInfo">Current transaction information</param>
    ''' <param name="receiptType">Determines which type of receipt is required</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function IsReceiptPrintingRequired(ByRef configuration As GuardianConfig, _
                                                     ByRef transactionInfo As TransactionInfo, _
                                                     ByVal receiptType As ReceiptType) As Boolean
        Dim _requiresPrinting As Boolean = False

        If configuration Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                                "Null value(s) passed")
            Return _requiresPrinting
        End If

        ' PrintReceipts is a bit mask, except that exactly 1 means print every kind. A value such
        ' as 3 is not 1, so only its bit 2 counts per type and bit 1 is ignored.
        If configuration.ServerConfig.PrintReceipts = 1 Then
            Return (True)
        End If

        ' Worked example: PrintReceipts = 18 (2 + 16) prints MerchantAuthorised and
        ' CustomerAuthorised, but not MerchantDeclined, because 18 And 4 is 0.
        Select Case receiptType
            Case ReceiptType.MerchantAuthorised
                _requiresPrinting = (configuration.ServerConfig.PrintReceipts And 2) <> 0
                ' When bit 2 is clear a merchant authorised copy is still forced for a refund with
                ' RefundSigNoMerchantReceipt set, or for a non-refund verified by signature; a
                ' signature-verified refund without that setting stays unprinted.
                If Not _requiresPrinting Then
                    If (transactionInfo.TransType = TransactionInfo.TransactionType.Refund And configuration.ServerConfig.RefundSigNoMerchantReceipt = True) Then
                        _requiresPrinting = True
                        Exit Select
                    End If
                    If Not (transactionInfo.TransType = TransactionInfo.TransactionType.Refund) And
                            transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CustomerVerifiedBySignature Then
                        _requiresPrinting = True
                    End If
                End If

            Case ReceiptType.MerchantDeclined
                _requiresPrinting = (configuration.ServerConfig.PrintReceipts And 4) <> 0

            Case ReceiptType.MerchantCancelled
                _requiresPrinting = (configuration.ServerConfig.PrintReceipts And 8) <> 0

            Case ReceiptType.CustomerAuthorised
                _requiresPrinting = (configuration.ServerConfig.PrintReceipts And 16) <> 0

            Case ReceiptType.CustomerDeclined
                _requiresPrinting = (configuration.ServerConfig.PrintReceipts And 32) <> 0

            Case ReceiptType.CustomerCancelled
                _requiresPrinting = (configuration.ServerConfig.PrintReceipts And 64) <> 0

        End Select

        ' Unknown matches no Case and keeps the initial False; GetReceiptType never produces it,
        ' so it only arrives from other callers.
        Return _requiresPrinting

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PromptToPrintCustomerTappedReceipt.
    ''' 
    ''' <param name="configuration">Current configuration information</param>
    ''' <param name="transactionInfo">Current transaction information</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PromptToPrintCustomerTappedReceipt(ByRef configuration As GuardianConfig, _
                                                              ByRef transactionInfo As TransactionInfo, _
                                                              ByVal receiptType As ReceiptType) As Boolean
        Dim _promptToPrint As Boolean = False

        If configuration Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                                "Null value(s) passed")
            Return _promptToPrint
        End If

        ' Starts from the normal print decision, then narrows it. A receipt that need not be
        ' printed stays False, and a required one becomes True only when every condition below
        ' holds.
        _promptToPrint = IsReceiptPrintingRequired(configuration, transactionInfo, receiptType)

        If _promptToPrint Then
            ' Worked case: a tapped sale with NoCVM, type CustomerAuthorised and bit 16 set
            ' returns PromptTappedCustomerReceipt; the same sale verified by PIN, or a merchant
            ' copy of it, returns False.
            If transactionInfo.DataEntry = TransactionInfo.DataEntryType.PosTapped And _
                (receiptType = ReceiptType.CustomerAuthorised Or receiptType = ReceiptType.CustomerCancelled _
                Or receiptType = ReceiptType.CustomerDeclined) And _
                (transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.NotAsked Or _
                 transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.NoCVM) Then

                ' Only for plain tapped transactions print customer copy first and ask if successful

                If configuration.ServerConfig.PromptTappedCustomerReceipt Then
                    _promptToPrint = True
                Else
                    _promptToPrint = False
                End If
            Else
                _promptToPrint = False
            End If
        End If

        Return _promptToPrint

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PromptIsCustomerPresent.
    ''' 
    ''' <param name="deviceRequestHandler">Handles requests to client device</param>
    ''' <returns>True if customer present else False</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PromptIsCustomerPresent(ByRef deviceRequestHandler As HandleDeviceRequest) As Boolean
        Dim _clientResponse As RequestDetails
        Dim _isCustomerPresent As Boolean = False

        _clientResponse = New RequestDetails

        ' The question text comes from the localisation table; the request is a GetAnswer with a
        ' question type the client uses to pick the customer-present prompt.
        _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.CustomerPresent)
        _clientResponse.TypeofRequest = RequestConstants.RequestType.GetAnswer
        _clientResponse.QuestionType = RequestDetails.RequestDetailsQuestionType.GetCustomerPresentResponse

        _clientResponse = deviceRequestHandler(_clientResponse)

        ' QuestionResponse 0 is read as yes; any other value gives False, so an unanswered or
        ' refused prompt counts as customer not present.
        If _clientResponse.QuestionResponse = 0 Then
            _isCustomerPresent = True
        End If

        Return _isCustomerPresent

    End Function


    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PromptKeyEntryAllowed.
    ''' 
    ''' <param name="deviceRequestHandler">Handles requests to client device</param>
    ''' <returns>True if manual accepted else False</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PromptKeyEntryAllowed(ByRef deviceRequestHandler As HandleDeviceRequest) As Boolean
        Dim _clientResponse As RequestDetails
        Dim _PromptKeyEntryAllowed As Boolean = False

        _clientResponse = New RequestDetails

        _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ManualAvailable)
        _clientResponse.TypeofRequest = RequestConstants.RequestType.GetAnswer
        _clientResponse.QuestionType = RequestDetails.RequestDetailsQuestionType.GetKeyEntryAllowed

        _clientResponse = deviceRequestHandler(_clientResponse)

        ' Same answer convention as PromptIsCustomerPresent: only QuestionResponse 0 allows manual
        ' key entry, and every other value refuses it.
        If _clientResponse.QuestionResponse = 0 Then
            _PromptKeyEntryAllowed = True
        End If

        Return _PromptKeyEntryAllowed

    End Function


    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of AskQuestion.
    ''' 
    ''' <param name="deviceRequestHandler">Handles requests to client device</param>
    ''' <param name="question">Question to be asked</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function AskQuestion(ByRef deviceRequestHandler As HandleDeviceRequest, ByVal question As String) As Boolean
        Dim _clientResponse As RequestDetails
        Dim _questionResponse As Boolean = False

        _clientResponse = New RequestDetails

        ' The question is upper-cased before sending, so callers may pass mixed case; a Nothing
        ' question raises a NullReferenceException here before the device is contacted.
        _clientResponse.Message = question.ToUpper
        _clientResponse.TypeofRequest = RequestConstants.RequestType.GetAnswer
        _clientResponse.QuestionType = RequestDetails.RequestDetailsQuestionType.GetYesNoUnknownAnswer

        _clientResponse = deviceRequestHandler(_clientResponse)

        ' Only 0 returns True, so an unknown answer to this yes/no/unknown question is treated the
        ' same as no.
        If _clientResponse.QuestionResponse = 0 Then
            _questionResponse = True
        End If

        Return _questionResponse

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of GetReceiptFileDate.
    ''' 
    ''' Returns the date and time as a string to be used in the receipt name
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetReceiptFileDate() As String
        ' Uses the local clock in the pattern eight digits, underscore, six digits on the 24-hour
        ' clock. StoreReceiptFile builds the same layout from its own date argument rather than
        ' calling this.
        Return DateTime.Now.ToString("yyyyMMdd_HHmmss")

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of GetReceiptType.
    ''' 
    ''' <remarks>
    ''' Takes the information from the transaction data object and extracts the type
    ''' </remarks>
    ''' <param name="transactionInfo">Transaction configuration information</param>
    ''' <param name="merchantCopy">True if merchant copy required, False otherwise</param>
    ''' <returns>Receipt Type as per ReceiptType enumeration</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetReceiptType(ByRef transactionInfo As TransactionInfo, Optional ByVal merchantCopy As Boolean = False) As ReceiptType

        ' transactionInfo must not be Nothing, because CurrentTransactionState is read without a
        ' check in both branches.
        Dim _return As ReceiptType = ReceiptType.Unknown

        If merchantCopy Then
            Select Case transactionInfo.CurrentTransactionState
                Case TransactionInfo.TransactionState.Approved
                    _return = ReceiptType.MerchantAuthorised

                Case TransactionInfo.TransactionState.VoidedCancelled
                    _return = ReceiptType.MerchantCancelled

                ' Every state other than Approved and VoidedCancelled is treated as declined, so
                ' the merchant and customer branches each return exactly one of three kinds and
                ' never Unknown.
                Case Else
                    _return = ReceiptType.MerchantDeclined

            End Select

        Else
            Select Case transactionInfo.CurrentTransactionState
                Case TransactionInfo.TransactionState.Approved
                    _return = ReceiptType.CustomerAuthorised

                Case TransactionInfo.TransactionState.VoidedCancelled
                    _return = ReceiptType.CustomerCancelled

                Case Else
                    _return = ReceiptType.CustomerDeclined

            End Select


        End If

        Return _return
    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PrintCustomerReceiptFirst.
    ''' 
    ''' <param name="configuration">Till configuration information</param>
    ''' <param name="transactionInfo">Transaction configuration information</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PrintCustomerReceiptFirst(ByRef configuration As GuardianConfig, _
                                                     ByRef transactionInfo As TransactionInfo) As Boolean

        Dim _return As Boolean = False

        If configuration Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return _return
        End If

        ' Two routes give True, and both need CustomerReceiptFirstIfPinVerified: PIN verification
        ' with AutoAcceptOnPinVerification, or a tapped card with verification NotAsked and
        ' AutoAcceptTappedNoVerification. A tapped NoCVM transaction does not qualify here,
        ' although IsAcceptRejectRequired does auto-accept it.
        If (configuration.ServerConfig.AutoAcceptOnPinVerification = True And configuration.ServerConfig.CustomerReceiptFirstIfPinVerified = True And
            transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CustomerVerifiedByPIN) Or
            (configuration.ServerConfig.AutoAcceptTappedNoVerification = True And configuration.ServerConfig.CustomerReceiptFirstIfPinVerified = True And
            transactionInfo.DataEntry = TransactionInfo.DataEntryType.PosTapped And
            transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.NotAsked) Then

            _return = True

        End If

        Return _return

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of IsAcceptRejectRequired.
    ''' 
    ''' <param name="configuration">Till configuration information</param>
    ''' <param name="transactionInfo">Transaction configuration information</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function IsAcceptRejectRequired(ByRef configuration As GuardianConfig, ByRef transactionInfo As TransactionInfo) As Boolean

        ' Defaults to requiring an operator accept or reject; any one of the three auto-accept
        ' rules below turns that off. Neither argument is checked for Nothing.
        Dim _return As Boolean = True
        ' Worked case: a transaction whose TransMode is not CustomerPresent, with
        ' AutoAcceptCustomerNotPresent set, returns False whatever its verification method or
        ' entry type.
        If (configuration.ServerConfig.AutoAcceptOnPinVerification = True And transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CustomerVerifiedByPIN) Or _
            (configuration.ServerConfig.AutoAcceptTappedNoVerification = True And transactionInfo.DataEntry = TransactionInfo.DataEntryType.PosTapped And _
            (transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.NotAsked Or _
             transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.NoCVM)) Or _
            (configuration.ServerConfig.AutoAcceptCustomerNotPresent = True And transactionInfo.TransMode <> TransactionInfo.TransactionMode.CustomerPresent) Then

            _return = False

        End If

        Return _return

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of CreatePayrouterConnection.
    ''' 
    ''' <remarks>
    ''' Creates the processor from the SDK configuration file if it has not been
    ''' instantiated, sets its locale and logs the client in
    ''' </remarks>
    ''' <param name="process">Payrouter for communicating with middleware</param>
    ''' <param name="config">configuration information</param>
    ''' <returns>method return codes</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CreatePayrouterConnection(ByRef process As Zenvito.Library.PayRouter.PayRouterProcessor, _
                                                     ByVal config As GuardianConfig) As MethodReturnCodes.MethodReturnCode

        Dim _sdkFile As String = ""

        ' The path is a plain concatenation, so ConfigFileLocation needs its trailing separator
        ' here, unlike CallTmsService, which passes the same setting through ParsePath.
        _sdkFile = config.ServerConfig.ConfigFileLocation & config.ServerConfig.ConfigFileName

        ' ByRef lets the caller keep the processor: it is built from the SDK file only on the
        ' first call and reused on later calls, when the file name is not read again.
        If process Is Nothing Then
            process = New PayRouterProcessor(True, _sdkFile)
        End If

        ' The locale is reapplied and the client logged in on every call, even when the processor
        ' already existed; the login return code is passed straight back to the caller.
        process.SetLocale(config.ServerConfig.MerchantLanguageCode, config.ServerConfig.PrLocaleId)

        Return process.LoginClient(config.ServerConfig.PayrouterMerchantID, _
                                   config.ServerConfig.PayrouterClientID, _
                                   config.ServerConfig.PayrouterPassword, _
                                   Nothing, _
                                   False)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of DisplayMessage.
    ''' 
    ''' <param name="deviceRequestHandler">Handles requests to client device</param>
    ''' <param name="message">Message to be displayed on client screen</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DisplayMessage(ByRef deviceRequestHandler As HandleDeviceRequest, _
                                          ByVal message As Message, _
                                          Optional ByVal overrideMessage As String = "", _
                                          Optional ByVal cardPresented As Boolean = False) As Boolean
        Dim _clientResponse As RequestDetails
        Dim _returnValue As Boolean = False
        Dim _clientMessage As String = ""

        _clientResponse = New RequestDetails

        ' The Nothing check comes first, so a missing handler returns False even while displays
        ' are silenced.
        If deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return False
        End If

        ' A silenced display returns True without sending anything, so callers carry on as if the
        ' message had been shown.
        If _messageDisplayDisabled And _allowMessageDisplayDisabling Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "DisplayMessage disabled")
            Return True
        End If

        ' CardPresented is only ever set to True here; when the argument is False the request
        ' keeps RequestDetails' default.
        If cardPresented Then
            _clientResponse.CardPresented = cardPresented
        End If
        _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayMessage

        ' overrideMessage replaces the lookup whenever it is non-empty; passing Nothing raises an
        ' exception at .Length.
        If overrideMessage.Length > 0 Then
            _clientMessage = overrideMessage
        Else
            Select Case message
                Case Message.msgConnectToServer
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConnectingToServer)

                Case Message.msgKeyCard
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.KeyCard)

                Case Message.msgSwipeCard

                Case Message.msgInsertOrSwipe
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.InsertOrSwipe)

                Case Message.msgInsertSwipeOrTap
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.SwipeInsertOrTap)

                Case Message.msgInsertTap
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.InsertOrTap)

                Case Message.msgCardNotAccepted
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorCardNotAccepted)

                Case Message.msgReaderUnavailable
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ReaderUnavailable)

                Case Message.msgCardMustBeSwiped
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.CardMustBeSwiped)

                ' This one text is a fixed literal rather than localised, unlike
                ' msgDisconnectFromServer, which uses the localised disconnecting string.
                Case Message.msgDisconnectServer
                    _clientMessage = "DISCONNECTING FROM SERVER"

                Case Message.msgInsertCard
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.InsertCard)

                Case Message.msgConnectionClosed
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConnectionClosed)

                Case Message.msgConfirmAuth
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConfirmAuthorised)

                Case Message.msgConfirmDecline
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConfirmDeclined)

                Case Message.msgConfirmCancelled
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConfirmCancelled)

                Case Message.msgRefundSignature
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.RefundSignature)

                Case Message.msgCheckSignature
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.CheckSignature)

                Case Message.msgPrintReceipt
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Printing)

                Case Message.msgPrintReport
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.PrintingReport)

                Case Message.msgOverTender
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.OverTender)

                Case Message.msgZReport
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ZReport)

                Case Message.msgXReport
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.XReport)

                Case Message.msgRemoveCard
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.RemoveCard)

                Case Message.msgDuplicateReceipt
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.PrintDuplicateReceipt)

                Case Message.msgVoidTransaction
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.VoidTransaction)

                Case Message.msgDisconnectFromServer
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Disconnecting)

                Case Message.msgNone
                    _clientMessage = ""

                Case Message.msgSelectTaxfreeOperation
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.SelectTaxfreeOperation)

                Case Message.msgPosOffline
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.PosOffline)

                Case Message.msgReTap
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ReTap)

                Case Message.msgFallForwardChip
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.FallForwardInsert)

                Case Message.msgFallForwardTap
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.FallForwardTap)

                ' Reached by msgProcessingTransaction, msgSwipeGBISOCard, msgEnterPhoneNumber and
                ' msgEnterPassportNumber, which all show the generic processing text.
                Case Else
                    _clientMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Processing)

            End Select
        End If

        ' Every text, localised or override, is upper-cased just before it is sent.
        _clientResponse.Message = _clientMessage.ToUpper()

        _clientResponse = deviceRequestHandler(_clientResponse)

        If _clientResponse.Success Then
            _returnValue = True
        Else
            ' A failure silences later displays only once disabling has been allowed; before that
            ' each failure is just logged and returned as False.
            If _allowMessageDisplayDisabling Then
                _messageDisplayDisabled = True
            End If
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed sending display message to client")
        End If

        Return _returnValue

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PromptForTransactionReferenceNumber.
    ''' 
    ''' <param name="deviceRequestHandler">Handles requests to client device</param>
    ''' <param name="transactionInfo">Transaction configuration information</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PromptForTransactionReferenceNumber(ByRef deviceRequestHandler As HandleDeviceRequest, _
                                       ByRef transactionInfo As TransactionInfo) As Boolean
        Dim _clientRequest As RequestDetails
        Dim _clientResponse As RequestDetails
        Dim _returnValue As Boolean = False

        If deviceRequestHandler Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s)n passed")
            Return False
        End If

        _clientRequest = New RequestDetails
        _clientRequest.TypeofRequest = RequestConstants.RequestType.GetNumber
        _clientRequest.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.TransactionReferenceNumber)
        ' The device asks for a number of 1 to 10 characters; the reply is converted with
        ' TextUtils.ConvertToInt and stored on the ByRef transactionInfo.
        _clientRequest.InputMinLength = 1
        _clientRequest.InputMaxLength = 10

        _clientRequest.DataEntryType = RequestDetails.RequestDetailsDataEntryType.TransactionReference
        _clientResponse = deviceRequestHandler(_clientRequest)

        ' On failure TransactionReference is left as it was, and only the logged error and the
        ' False result report it.
        If _clientResponse.Success Then
            transactionInfo.TransactionReference = TextUtils.ConvertToInt(_clientResponse.ReturnValue)
            _returnValue = True

        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting transaction reference number entry")
        End If

        Return _returnValue

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PromptForTaxfreeTokenEntry.
    ''' 
    ''' <param name="deviceRequestHandler">Handles requests to client device</param>
    ''' <param name="messageType">Determines which token type to prompt for</param>
    ''' <returns>Token entered if successful, Empty string otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PromptForTaxfreeTokenEntry(ByRef deviceRequestHandler As HandleDeviceRequest, _
                                        ByVal messageType As TaxfreeTokenType) As String
        Dim _clientResponseMessage As String = ""
        Dim _clientResponse As RequestDetails
        Dim _returnValue As String = ""

        If deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s)n passed")
            Return ""
        End If

        _clientResponse = New RequestDetails
        ' Only three token kinds have a Case; TokenOtherCard and TokenNoToken leave the message
        ' empty and TypeofRequest at its default before the request is sent.
        Select Case messageType
            ' The card token is requested as a display message, so the returned token is whatever
            ' ReturnValue the handler supplies for that display request.
            Case TaxfreeTokenType.TokenGBISOCard
                _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayMessage
                _clientResponseMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.SwipeGBISOCard)

            Case TaxfreeTokenType.TokenPassport
                _clientResponse.TypeofRequest = RequestConstants.RequestType.GetAlphaNumeric
                _clientResponseMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.EnterPassportNumber)
                ' Passport and phone entries both accept 7 to 32 alphanumeric characters.
                _clientResponse.InputMinLength = 7
                _clientResponse.InputMaxLength = 32

            Case TaxfreeTokenType.TokenPhoneNumber
                _clientResponse.TypeofRequest = RequestConstants.RequestType.GetAlphaNumeric
                _clientResponseMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.EnterPhoneNumber)
                _clientResponse.InputMinLength = 7
                _clientResponse.InputMaxLength = 32

        End Select

        _clientResponse.Message = _clientResponseMessage

        _clientResponse = deviceRequestHandler(_clientResponse)

        ' On failure the initial value is returned and the failure is only logged.
        If _clientResponse.Success Then
           _returnValue = _clientResponse.ReturnValue

        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting token entry")
        End If

        Return (_returnValue)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of EnableDisableButton.
    ''' 
    ''' <param name="deviceRequestHandler">Handles requests to client device</param>
    ''' <param name="button">Determines which button to enable</param>
    ''' <param name="enable">True if to enable, False to disable</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function EnableDisableButton(ByRef deviceRequestHandler As HandleDeviceRequest, _
                                    ByVal button As ButtonType, ByVal enable As Boolean, _
                                    Optional ByVal TaxFreeWindow As Boolean = False) As Boolean
        Dim _clientResponse As RequestDetails
        Dim _returnValue As Boolean = False
        Dim _notImplemented As Boolean = False

        If deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s)n passed")
            Return (_returnValue)
        End If

        _clientResponse = New RequestDetails

        ' Display and enable flags are set to the same value for each button, so a disabled button
        ' is also not displayed.
        Select Case button
            Case ButtonType.buttonCancel
                ' TaxFreeWindow only affects the cancel button; the three taxfree form buttons
                ' below set TaxfreeWindow True on the request themselves.
                If TaxFreeWindow Then
                    _clientResponse.DisplayTaxFreeCancelButton = enable
                    _clientResponse.EnableTaxFreeCancelButton = enable
                    _clientResponse.TypeofRequest = RequestConstants.RequestType.EnableDisableTaxfreeCancel
                Else
                    _clientResponse.DisplayCancelButton = enable
                    _clientResponse.EnableCancelButton = enable
                    _clientResponse.TypeofRequest = RequestConstants.RequestType.EnableDisableCancel
                End If

            Case ButtonType.buttonKeyCard
                _clientResponse.DisplayKeyCardButton = enable
                _clientResponse.EnableKeyCardButton = enable
                _clientResponse.TypeofRequest = RequestConstants.RequestType.EnableDisableKeyCard

            Case ButtonType.buttonIssueTaxfreeForm
                _clientResponse.DisplayTaxFreeIssueButton = enable
                _clientResponse.TypeofRequest = RequestConstants.RequestType.EnableDisableTaxfreeIssue
                _clientResponse.EnableTaxFreeIssueButton = enable
                _clientResponse.TaxfreeWindow = True

            Case ButtonType.buttonVoidTaxfreeForm
                _clientResponse.DisplayTaxFreeVoidButton = enable
                _clientResponse.TypeofRequest = RequestConstants.RequestType.EnableDisableTaxfreeVoid
                _clientResponse.EnableTaxFreeVoidbutton = enable
                _clientResponse.TaxfreeWindow = True

            Case ButtonType.buttonReprintTaxfreeForm
                _clientResponse.DisplayTaxFreeRePrintButton = enable
                _clientResponse.TypeofRequest = RequestConstants.RequestType.EnableDisableTaxfreeReprint
                _clientResponse.EnableTaxFreeRePrintButton = enable
                _clientResponse.TaxfreeWindow = True

            ' This value sends no request, logs at debug level and leaves the result False.
            Case ButtonType.buttonReissueTaxfreeForm
                _notImplemented = True

        End Select

        If Not _notImplemented Then
            _clientResponse = deviceRequestHandler(_clientResponse)

            If _clientResponse.Success Then
                _returnValue = True
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                        TextUtils.Concatenate("Failed ", enable, "ing  button (", button, ")"))
            End If
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, _
                TextUtils.Concatenate("Button (", button, ") Not Implemented"))

        End If

        Return (_returnValue)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of DisplayErrorMessage.
    ''' 
    ''' <param name="msg">Error message number to display</param>
    ''' <param name="deviceRequesthandler">Handles requests to client device</param>
    ''' <param name="secondaryMessage">Second line of error message to be displayed</param>
    ''' <returns>True if message successfully displayed, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DisplayErrorMessage(ByRef deviceRequesthandler As HandleDeviceRequest, _
                                ByVal msg As ErrorMessage, _
                                Optional ByVal secondaryMessage As String = "") As Boolean
        Dim _returnValue As Boolean = False
        Dim _clientResponse As RequestDetails

        If deviceRequesthandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return (_returnValue)
        End If

        ' The Nothing check comes first, so a missing handler returns False even while displays
        ' are silenced; a silenced call otherwise returns True unsent.
        If _messageDisplayDisabled And _allowMessageDisplayDisabling Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "DisplayErrorMessage disabled")
            Return True
        End If

        _clientResponse = New RequestDetails
        ' Error screens are sent as GetAnswer requests with only an OK caption, the same shape
        ' DisplayDeclinedMessage and DisplayPosOfflineMessage use; the answer itself is not read,
        ' only Success.
        _clientResponse.TypeofRequest = RequestConstants.RequestType.GetAnswer
        _clientResponse.GetAnswerDisplayOkOnly = True
        _clientResponse.OverrideYesCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Ok)

        Select Case msg
            Case ErrorMessage.errorMsgConnectToServer
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorConnectToServer)

            Case ErrorMessage.errorMsgDuplicateTransaction
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorDuplicateTransaction)

            Case ErrorMessage.errorMsgVoidTransaction
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorVoidTransaction)

            Case ErrorMessage.errorMsgTransactionProcessing
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTransactionProcessing)

            Case ErrorMessage.errorMsgUnknown
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorUnknown)

            Case ErrorMessage.errorMsgSystem
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorSystemError)

            Case ErrorMessage.errorMsgCardReaderUnavailable
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorCardReaderUnavailble)

            Case ErrorMessage.errorMsgNoFueldProductsSpecified
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorNoFuelProducts)

            Case ErrorMessage.errorMsgInvalidFuelProducts
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorInvalidFuelProducts)

            Case ErrorMessage.errorMsgTaxfreeProductsInvalid
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorInvalidTaxfreeProducts)

            Case ErrorMessage.errorMsgCustomerAbort
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorCustomerAbort)

            Case ErrorMessage.errorMsgGetTaxfreeFormNumber
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorGetTaxfreeFormNumber)

            Case ErrorMessage.errorMsgTaxfreeProcessingFailed
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreeProcessingFailed)

            Case ErrorMessage.errorMsgTaxfreePurchaseTotal
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreePurchaseTotal)

            Case ErrorMessage.errorMsgTaxfreeNotElligible
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreeNotElligible)

            Case ErrorMessage.errorMsgCardTimeout
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorCardTimeout)

            Case ErrorMessage.errorMsgTaxfreeInvalidTransactonReference
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreeTransactionReference)

            Case ErrorMessage.errorMsgTaxfreeTokenInvalid
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreeTokenInvalid)

            Case ErrorMessage.errorMsgTaxfreeFormNotFound
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreeFormNotFound)

            Case ErrorMessage.errorMsgTaxfreeMinimumAmount
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreeMinimumAmount)

            Case ErrorMessage.errorMsgKeyCardOnTill
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorKeyCardOnTill)

            Case ErrorMessage.errorMsgTaxfreeVoidForm
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreeVoidForm)

            Case ErrorMessage.errormsgTaxfreAlreadyVoided
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorTaxfreeAlreadyVoided)

            Case ErrorMessage.errormsgTaxfreAlreadyVoidedCannotReprint
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorCannotPrint)

            Case ErrorMessage.errorMsgEcommTransaction
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorEcommTransaction)

            Case ErrorMessage.errorMsgMSPTransaction
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorMSPTransaction)

            Case ErrorMessage.errorMsgMaxCashbackExceeded
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorMaxCashBack)

            Case ErrorMessage.errorMsgCardSwipeDisabled
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorCardSwipeDisabled)

            Case ErrorMessage.errorMsgPosAbortedTransaction
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ErrorPosAborted)

            Case ErrorMessage.errorMsgDonationEnquiry
                _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.DonationEnquiry)

        End Select

        ' Change message on error aborted to cancelled
        secondaryMessage = secondaryMessage.Replace("aborted", "cancelled")
        ' Replace is case sensitive, so only lowercase "aborted" changes: "Transaction aborted"
        ' becomes "TRANSACTION CANCELLED", while "ABORTED" is upper-cased unchanged. A Nothing
        ' secondaryMessage raises an exception at Replace.
        _clientResponse.AuthMessage1 = secondaryMessage.ToUpper()
        _clientResponse = deviceRequesthandler(_clientResponse)

        If _clientResponse.Success Then
            _returnValue = True
        Else
            If _allowMessageDisplayDisabling Then
                _messageDisplayDisabled = True
            End If
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Display final error message failed")
        End If

        Return _returnValue
    End Function

    ''' <summary>
    ''' Enables message display disabling. To be called when the displaying of 
    ''' messages is deemed to no longer be necessary, or desirable.
    ''' </summary>
    Public Shared Sub EnableMessageDisplayDisabling()

        ' Also clears any earlier silenced state, so calling it again gives the device a fresh
        ' chance before the next failure silences displays.
        _allowMessageDisplayDisabling = True
        _messageDisplayDisabled = False

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of DisplayDeclinedMessage.
    ''' 
    ''' <param name="deviceRequesthandler">Handles requests to client device</param>
    ''' <param name="message">Declined message to display as well as declined string</param>
    ''' <returns>True if successfully sent to client, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DisplayDeclinedMessage(ByRef deviceRequesthandler As HandleDeviceRequest, ByVal message As String) As Boolean
        Dim _returnValue As Boolean = False
        Dim _clientResponse As RequestDetails

        If deviceRequesthandler Is Nothing Or message Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return (_returnValue)
        End If

        If _messageDisplayDisabled And _allowMessageDisplayDisabling Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "DisplayDeclinedMessage disabled")
            Return True
        End If

        _clientResponse = New RequestDetails
        _clientResponse.TypeofRequest = RequestConstants.RequestType.GetAnswer
        _clientResponse.GetAnswerDisplayOkOnly = True
        _clientResponse.OverrideYesCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Ok)
        ' The headline is always the localised declined text; the caller's message goes on the
        ' second line, upper-cased.
        _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConfirmDeclined)
        _clientResponse.AuthMessage1 = message.ToUpper()

        _clientResponse = deviceRequesthandler(_clientResponse)

        If _clientResponse.Success Then
            _returnValue = True
        Else
            If _allowMessageDisplayDisabling Then
                _messageDisplayDisabled = True
            End If
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Display declined message failed")
        End If

        Return _returnValue
    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of DisplayPosOfflineMessage.
    ''' 
    ''' <param name="deviceRequesthandler">Handles requests to client device</param>
    ''' <param name="message">Offline message to display</param>
    ''' <returns>True if successfully sent to client, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DisplayPosOfflineMessage(ByRef deviceRequesthandler As HandleDeviceRequest, ByVal message As String) As Boolean
        Dim _returnValue As Boolean = False
        Dim _clientResponse As RequestDetails

        If deviceRequesthandler Is Nothing Or message Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return (_returnValue)
        End If

        If _messageDisplayDisabled And _allowMessageDisplayDisabling Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "DisplayPosOfflineMessage disabled")
            Return True
        End If

        _clientResponse = New RequestDetails
        _clientResponse.TypeofRequest = RequestConstants.RequestType.GetAnswer
        _clientResponse.GetAnswerDisplayOkOnly = True
        _clientResponse.OverrideYesCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Ok)
        ' Unlike DisplayDeclinedMessage, the caller's text is the headline itself, upper-cased,
        ' and no second line is set.
        _clientResponse.Message = message.ToUpper

        _clientResponse = deviceRequesthandler(_clientResponse)

        If _clientResponse.Success Then
            _returnValue = True
        Else
            If _allowMessageDisplayDisabling Then
                _messageDisplayDisabled = True
            End If
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Display Pos Offline message failed")
        End If

        Return _returnValue
    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of DisplayCompleteMessageWithReprint.
    ''' 
    ''' <param name="configuration">Till configuration information</param>
    ''' <param name="deviceRequesthandler">Handles requests to client device</param>
    ''' <param name="receiptHandler">Handles receipt returned to client</param>
    ''' <param name="tillinformation">Till configuration information</param>
    ''' <param name="transactionInfo">Transaction configuration information</param>
    ''' <param name="printMerchantCopy">True if merchant copy is to be printed, False otherwise</param>
    ''' <param name="printCustomerCopy">True if the customer copy is to be printed, False otherwise</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DisplayCompleteMessageWithReprint(ByRef configuration As GuardianConfig, _
                                            ByRef deviceRequesthandler As HandleDeviceRequest, _
                                            ByRef receiptHandler As HandleReceiptData, _
                                            ByRef tillinformation As TillInformation, _
                                            ByVal transactionInfo As TransactionInfo, _
                                            ByVal printMerchantCopy As Boolean, _
                                            ByVal printCustomerCopy As Boolean, _
                                            ByVal receiptDate As DateTime, _
                                            ByVal supressCustomerReceipt As Boolean) As Boolean
        Dim _returnValue As Boolean = False
        Dim _clientResponse As RequestDetails

        ' receiptHandler must be non-Nothing here, although PrintReceipt itself accepts Nothing
        ' for it.
        If configuration Is Nothing Or deviceRequesthandler Is Nothing Or tillinformation Is Nothing Or _
                transactionInfo Is Nothing Or receiptHandler Is Nothing Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return (_returnValue)
        End If

        _clientResponse = New RequestDetails

        Dim _printedReceiptComplete As Boolean = False
        Dim _errorDisplayingMessage As Boolean = False

        ' One request object is built and then resent each time round the loop, carrying whatever
        ' fields the handler left on the returned object.
        _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayCompleteWithReprint
        _clientResponse.GetAnswerDisplayOkOnly = True
        _clientResponse.OverrideYesCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Ok)

        ' The headline follows the same three-way split as GetReceiptType: approved, voided or
        ' cancelled, and anything else declined.
        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Approved Then
            _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConfirmAuthorised)

        ElseIf transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.VoidedCancelled Then
            _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConfirmCancelled)

        Else
            _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.ConfirmDeclined)

        End If

        ' AuthorisationMessage must not be Nothing, or ToUpper raises an exception before anything
        ' is shown.
        _clientResponse.AuthMessage1 = transactionInfo.AuthorisationMessage.ToUpper

        ' The loop ends when the operator answers 0 or a send fails; any other answer reprints the
        ' chosen copies and shows the screen again, with no limit on reprints.
        While (Not _printedReceiptComplete And Not _errorDisplayingMessage)

            _clientResponse = deviceRequesthandler(_clientResponse)

            If _clientResponse.Success Then
                If _clientResponse.QuestionResponse = 0 Then

                    _printedReceiptComplete = True
                Else
                    If printMerchantCopy Then
                        ' Reprints go through PrintReceipt with duplicateReceipt True and
                        ' storeReceiptOnly False, so they follow the same print rules and file
                        ' storage as the first print, marked as duplicates. Their results are not
                        ' checked.
                        PrintReceipt(configuration, tillinformation, deviceRequesthandler, receiptHandler, transactionInfo, True, receiptDate, supressCustomerReceipt, False, True)
                    End If

                    If printCustomerCopy Then
                        PrintReceipt(configuration, tillinformation, deviceRequesthandler, receiptHandler, transactionInfo, False, receiptDate, supressCustomerReceipt, False, True)
                    End If
                End If
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Display declined message failed")
                _errorDisplayingMessage = True
            End If
        End While

        ' Reprint results do not affect the outcome; only a failed display of the completion
        ' screen makes it False.
        _returnValue = Not _errorDisplayingMessage

        Return _returnValue
    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PrintReceipt.
    ''' 
    ''' <param name="configuration">Till configuration information</param>
    ''' <param name="tillInformation">Till config information</param>
    ''' <param name="deviceHandler">Handles requests to client device</param>
    ''' <param name="receiptHandler">Returns generated receipt to client</param>
    ''' <param name="transactionInfo">Transaction configuration info</param>
    ''' <param name="merchantReceipt">True if merchant receipt to be printed, False otherwise</param>
    ''' <param name="receiptDate">Date of receipt</param>
    ''' <param name="suppressCustomerReceiptPrinting">Suppresses printing of receipt if True</param>
    ''' <param name="storeReceiptOnly">True if receipt is only to be stored and not printed.</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PrintReceipt(ByRef configuration As GuardianConfig, _
                                            ByRef tillInformation As TillInformation, _
                                            ByRef deviceHandler As HandleDeviceRequest, _
                                            ByRef receiptHandler As HandleReceiptData, _
                                            ByRef transactionInfo As TransactionInfo, _
                                            ByVal merchantReceipt As Boolean, _
                                            ByVal receiptDate As DateTime, _
                                            ByVal suppressCustomerReceiptPrinting As Boolean, _
                                            Optional ByVal storeReceiptOnly As Boolean = False, _
                                            Optional ByVal duplicateReceipt As Boolean = False) As Boolean
        Dim _returnValue As Boolean = False
        Dim _clientResponse As RequestDetails
        Dim _receiptLines As String() = Nothing
        Dim _receiptType As ReceiptType
        Dim _signatureVerification As Boolean = False

        ' receiptHandler is not in this check; it is used further down only when it is
        ' non-Nothing.
        If configuration Is Nothing Or tillInformation Is Nothing Or deviceHandler Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return (_returnValue)
        End If

        _clientResponse = New RequestDetails

        ' The receipt kind drives every later decision; when printing is not required the method
        ' goes straight to the final CreateReceipt and returns True.
        _receiptType = GetReceiptType(transactionInfo, merchantReceipt)
        If IsReceiptPrintingRequired(configuration, transactionInfo, _receiptType) Then
            _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayMessage


            ' Outside the two rendered-receipt modes and off the Android device, the receipt is
            ' built here only to write a stored file, with obscurePanMerchantCopy True whatever
            ' the configuration says.
            If configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (Serial) (Rendered Receipts)" And _
               configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (TCPIP) (Rendered Receipts)" AndAlso _
               configuration.ServerConfig.ChipAndPinDevice <> "Android" Then

                ' Create and store Guardian receipt file if receipts not rendered by Apache 

                _receiptLines = CreateReceipt(tillInformation, _
                                              transactionInfo, _
                                              receiptDate, _
                                              merchantReceipt, _
                                              duplicateReceipt, _
                                              False, _
                                              0, _
                                              Not configuration.ServerConfig.RefundSigNoMerchantReceipt, _
                                              True, configuration.ServerConfig.PrintWidth)

                ' The stored copy is written before any print attempt, so the file exists even if
                ' printing later fails.
                StoreReceiptFile(tillInformation, _
                                            _receiptLines, _
                                            receiptDate, _
                                            configuration.ServerConfig.ReceiptFileLocation, _
                                            merchantReceipt, _
                                            duplicateReceipt, _
                                            transactionInfo.TransactionReference)

            ElseIf configuration.ServerConfig.ConfigurationMode = "Fully Integrated" _
                    AndAlso configuration.ServerConfig.ChipAndPinDevice = "Android" Then
                ' Populate Receipt Array with one provided by PayRouter to Android

                If merchantReceipt Then
                    ' Android receipts arrive ready-made on transactionInfo. CRLF is listed before
                    ' LF, so "A CRLF B LF C" splits into A, B and C with no stray carriage return;
                    ' a trailing newline adds one empty line.
                    _receiptLines = transactionInfo.MerchantRenderedReceipt.Split(New String() {Environment.NewLine, vbCrLf, vbLf}, StringSplitOptions.None)
                Else
                    _receiptLines = transactionInfo.CustomerRenderedReceipt.Split(New String() {Environment.NewLine, vbCrLf, vbLf}, StringSplitOptions.None)
                End If

            End If

            ' Only signature verification sets this flag; PIN-and-signature does not, though it
            ' does mark a merchant copy for reprint below.
            If transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CustomerVerifiedBySignature Then
                _signatureVerification = True
            End If

            ' Send receipt to monitor
            If configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (Serial) (Rendered Receipts)" And _
               configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (TCPIP) (Rendered Receipts)" AndAlso _
                    ((storeReceiptOnly = False) And (Not receiptHandler Is Nothing) And configuration.ServerConfig.MakeReceiptsAvailabletoClient) Then

                ' Client receipt route: sends the kind, the lines joined with CR LF, the card
                ' number and the signature flag. This call is skipped in the two rendered-receipt
                ' modes.
                receiptHandler(GetReceiptType(transactionInfo, merchantReceipt), TextUtils.StringArrayToCrLfString(_receiptLines), transactionInfo.CardNumber, _signatureVerification)
            End If

            ' Device printing and the receipt handler are alternatives:
            ' MakeReceiptsAvailabletoClient True sends to the handler above, False prints here,
            ' and a store-only request does neither.
            If storeReceiptOnly = False And configuration.ServerConfig.MakeReceiptsAvailabletoClient = False Then

                ' Display to client and print receipt
                If ((_receiptType = ReceiptType.CustomerAuthorised Or _receiptType = ReceiptType.CustomerCancelled Or _receiptType = ReceiptType.CustomerDeclined) _
                     And (Not suppressCustomerReceiptPrinting)) _
                     Or (_receiptType = ReceiptType.MerchantAuthorised Or _receiptType = ReceiptType.MerchantCancelled _
                     Or _receiptType = ReceiptType.MerchantDeclined) Then

                    ' Off Android the lines are rebuilt for the printer; on Android the rendered
                    ' lines split above are sent as they are.
                    If configuration.ServerConfig.ChipAndPinDevice <> "Android" Then
                        ' Lines built for the stored file are discarded so the printed copy can be
                        ' rebuilt with its own obscure rule.
                        _receiptLines = Nothing

                        If configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (Serial) (Rendered Receipts)" And _
                           configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (TCPIP) (Rendered Receipts)" AndAlso _
                            configuration.ServerConfig.ChipAndPinDevice <> "Android" Then
                            'Not apache, create the receipt

                            'Default to true to ensure that we need to obscure the card number
                            Dim obscurePanMerchantCopy As Boolean = True

                            ' obscurePanMerchantCopy is cleared only for a non-taxfree merchant
                            ' copy when neither ObscureCardNumber nor the transaction's merchant
                            ' receipt rules ask for obscured digits; customer copies and taxfree
                            ' receipts keep it True.
                            If Not transactionInfo.TaxfreeTransaction Then
                                'Only clear the obscure pan flag for a merchant copy when neither the configuration
                                'nor the receipt rules of the current transaction require obscured digits
                                If merchantReceipt AndAlso
                                   Not configuration.ServerConfig.ObscureCardNumber AndAlso
                                   Not transactionInfo.GetReceiptRules(True).ObscureDigits Then
                                    obscurePanMerchantCopy = False
                                End If
                            End If

                            _receiptLines = CreateReceipt(tillInformation, _
                                                          transactionInfo, _
                                                          receiptDate, _
                                                          merchantReceipt, _
                                                          duplicateReceipt, _
                                                          False, _
                                                          0, _
                                                          Not configuration.ServerConfig.RefundSigNoMerchantReceipt, _
                                                          obscurePanMerchantCopy, _
                                                          configuration.ServerConfig.PrintWidth)

                            _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayReceipt

                            ' Ingenico                    
                            _clientResponse.ReceiptTextLines = _receiptLines

                        Else
                            If merchantReceipt Then
                                ' Rendered-receipt modes print the decoded receipt text split on
                                ' LF instead of building one here.
                                _receiptLines = TextUtils.BreakoutListOfFieldValues(transactionInfo.GetDecodedMerchantReceipt(), vbLf)
                            Else
                                _receiptLines = TextUtils.BreakoutListOfFieldValues(transactionInfo.GetDecodedCustomerReceipt(), vbLf)
                            End If

                            ' Rendered taxfree receipts use the taxfree print request; every other
                            ' receipt is a DisplayReceipt.
                            If transactionInfo.TaxfreeTransaction Then
                                ' Taxfree receipt
                                _clientResponse.TypeofRequest = RequestConstants.RequestType.PrintTaxfreeReceipt
                            Else
                                _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayReceipt
                            End If

                            ' Apache
                            _clientResponse.ReceiptTextLines = _receiptLines
                        End If

                    Else
                        ' Android
                        _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayReceipt
                        ' Android reuses the lines split from the rendered receipt earlier in this
                        ' method.
                        _clientResponse.ReceiptTextLines = _receiptLines
                    End If

                    ' The printing notice is sent first and its result ignored; while displays are
                    ' silenced it returns True without sending.
                    DisplayMessage(deviceHandler, Message.msgPrintReceipt)

                    _clientResponse.MerchantReceipt = merchantReceipt
                    If merchantReceipt Then
                        _clientResponse.ReceiptType = RequestDetails.RequestDetailsReceiptType.MerchantReceipt

                        ' An approved merchant copy verified by signature, alone or with PIN, is
                        ' flagged MerchantReceiptToBeReprinted instead of MerchantReceipt.
                        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Approved AndAlso _
                                (transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CustomerVerifiedBySignature Or _
                                transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CustomerVerifiedByPINAndSignature) Then

                            _clientResponse.ReceiptType = RequestDetails.RequestDetailsReceiptType.MerchantReceiptToBeReprinted

                        End If

                    Else
                        _clientResponse.ReceiptType = RequestDetails.RequestDetailsReceiptType.CustomerReceipt
                    End If

                    ' When printing was required and not skipped, only this device reply can make
                    ' the result False.
                    _clientResponse = deviceHandler(_clientResponse)

                    If Not _clientResponse.Success Then
                        ' Print customer receipt failure
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed printing receipt")
                    Else
                        _returnValue = True
                    End If
                Else
                    ' Reached for a suppressed customer copy, which still counts as success.
                    _returnValue = True
                End If
            Else
                _returnValue = True
            End If
        Else
            _returnValue = True
        End If

        ' Runs on every return path that passed the null check, printed or not. Building a
        ' customer copy refreshes transactionInfo.CustomerReceipt, or TaxfreeCustomerReceipt, when
        ' the build succeeds; the returned lines are discarded.
        If configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (Serial) (Rendered Receipts)" And _
           configuration.ServerConfig.ConfigurationMode <> "Semi Integrated (TCPIP) (Rendered Receipts)" And _
           configuration.ServerConfig.ChipAndPinDevice <> "Android" Then

            CreateReceipt(tillInformation, _
                          transactionInfo, _
                          receiptDate, _
                          False, _
                          duplicateReceipt, _
                          False, _
                          0, _
                          Not configuration.ServerConfig.RefundSigNoMerchantReceipt, _
                          True, configuration.ServerConfig.PrintWidth)
        End If

        Return _returnValue
    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PrintTaxfreeReceipts.
    ''' 
    ''' <param name="configuration">Till configuration information</param>
    ''' <param name="tillInformation">Till config information</param>
    ''' <param name="deviceHandler">Handles requests to client device</param>
    ''' <param name="transactionInfo">Transaction configuration information</param>
    ''' <param name="receiptDate">Date of receipt</param>
    ''' <param name="suppressCustomerReceiptPrinting">True to suppress customer receipt printing</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PrintTaxfreeReceipts(ByRef configuration As GuardianConfig, _
                                        ByRef tillInformation As TillInformation, _
                                        ByRef deviceHandler As HandleDeviceRequest, _
                                        ByRef transactionInfo As TransactionInfo, _
                                        ByVal receiptDate As DateTime, _
                                        ByVal suppressCustomerReceiptPrinting As Boolean, _
                                        Optional ByVal duplicateReceipt As Boolean = False) As Boolean
        Dim _returnValue As Boolean = False
        Dim _clientResponse As RequestDetails
        Dim _receiptLines As String() = Nothing
        Dim _printFailed As Boolean = False

        If configuration Is Nothing Or tillInformation Is Nothing Or deviceHandler Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return (_returnValue)
        End If

        _clientResponse = New RequestDetails

        _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayMessage
        ' The form text comes decoded from transactionInfo and is split on LF; the separate
        ' merchant and customer receipts are built later with CreateReceipt.
        _receiptLines = TextUtils.BreakoutListOfFieldValues(transactionInfo.GetDecodedTaxfreeReceipt(), vbLf)

        ' If Cancelled then add VOID to the end of taxfree form text.

        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.VoidedCancelled Then

            ' Provider ID 3 replaces the whole form with a short void slip whose first three
            ' entries are a blank line, the form number and VOID.
            If configuration.CommonConfig.TaxFreeProviderDetails.ProviderID = 3 Then
                ReDim _receiptLines(3)
                _receiptLines(0) = ""
                _receiptLines(1) = TextUtils.Concatenate("DOC ID:", transactionInfo.TaxFreeFormNumber)
                _receiptLines(2) = "     VOID"
            Else
                ' Other providers append a line: a 12-line form (indices 0 to 11) is resized to 13
                ' entries and VOID goes at index 12.
                ReDim Preserve _receiptLines(_receiptLines.Length)
                _receiptLines(_receiptLines.Length - 1) = "     VOID"
            End If

        End If

        'If reprint add duplicate to form
        If duplicateReceipt And Not (configuration.CommonConfig.TaxFreeProviderDetails.ProviderID = 3) Then
            ' Provider 3 never gets the DUPLICATE line; for others it goes last, after VOID when
            ' both apply.
            ReDim Preserve _receiptLines(_receiptLines.Length)
            _receiptLines(_receiptLines.Length - 1) = "     DUPLICATE"
        End If

        ' When PrintTaxfreeForm is False the form is skipped without counting as a failure, and
        ' the receipts below still proceed.
        If (configuration.ServerConfig.PrintTaxfreeForm) Then

            DisplayMessage(deviceHandler, Message.msgPrintReceipt)

            ' The provider 3 void slip goes as a DisplayReceipt; every other form uses the taxfree
            ' print request.
            If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.VoidedCancelled And _
                configuration.CommonConfig.TaxFreeProviderDetails.ProviderID = 3 Then

                _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayReceipt
                _clientResponse.ReceiptTextLines = _receiptLines
                _clientResponse = deviceHandler(_clientResponse)
            Else
                _clientResponse.TypeofRequest = RequestConstants.RequestType.PrintTaxfreeReceipt
                _clientResponse.ReceiptTextLines = _receiptLines
                _clientResponse = deviceHandler(_clientResponse)
            End If

            If Not _clientResponse.Success Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed printing taxfree form")
                _printFailed = True
            End If

        End If

        ' Pumps the Windows Forms message queue of the calling thread, then blocks it for one
        ' second; the pause runs whether or not the form was printed.
        Application.DoEvents()
        Thread.Sleep(1000)

        If Not _printFailed Then

            _receiptLines = Nothing
            ' The merchant receipt is built and stored even when PrintMerchantTaxfreeReceipt is
            ' False, and its obscure flag follows ObscureCardNumber directly, unlike
            ' PrintReceipt's merchant-copy rule.
            _receiptLines = CreateReceipt(tillInformation,
                                          transactionInfo,
                                          receiptDate,
                                          True,
                                          duplicateReceipt, _
                                          False, _
                                          0, _
                                          Not configuration.ServerConfig.RefundSigNoMerchantReceipt, _
                                          configuration.ServerConfig.ObscureCardNumber, _
                                          configuration.ServerConfig.PrintWidth)

            StoreReceiptFile(tillInformation,
                             _receiptLines,
                             receiptDate,
                             configuration.ServerConfig.ReceiptFileLocation,
                             True,
                             duplicateReceipt,
                             transactionInfo.TransactionReference)

            'Print Merchant Receipt:

            If configuration.ServerConfig.PrintMerchantTaxfreeReceipt Then
                DisplayMessage(deviceHandler, Message.msgPrintReceipt)
                ' Reuses the object returned by the last device call, if any, so fields left from
                ' the form request travel with this one apart from the two set here.
                _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayReceipt
                _clientResponse.ReceiptTextLines = _receiptLines
                _clientResponse = deviceHandler(_clientResponse)

                ' A failure here also skips the customer receipt, including its stored file.
                If Not _clientResponse.Success Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed printing taxfree merchant receipt")
                    _printFailed = True
                End If
            End If
        End If

        ' Store customer copy for backup in case merchant prints all customer copies but no merchant copy

        Application.DoEvents()
        ' Second one-second pause, reached even after a failure.
        Thread.Sleep(1000)

        If Not _printFailed Then

            _receiptLines = Nothing
            ' The customer copy is built and stored whenever nothing failed, even if it will not
            ' be printed.
            _receiptLines = CreateReceipt(tillInformation, _
                                          transactionInfo, _
                                          receiptDate, _
                                          False, _
                                          duplicateReceipt, _
                                          False, _
                                          0, _
                                          Not configuration.ServerConfig.RefundSigNoMerchantReceipt, _
                                          configuration.ServerConfig.ObscureCardNumber, _
                                          configuration.ServerConfig.PrintWidth)

            StoreReceiptFile(tillInformation, _
                             _receiptLines, _
                             receiptDate, _
                             configuration.ServerConfig.ReceiptFileLocation, _
                             False, _
                                duplicateReceipt, _
                             transactionInfo.TransactionReference)

            ' If told to print customer receipt then print it if not suppressing customer receipt printing

            If configuration.ServerConfig.PrintCustomerTaxFreeReceipt And (Not suppressCustomerReceiptPrinting) Then

                ' Printed only when PrintCustomerTaxFreeReceipt is set and the caller did not
                ' suppress customer printing.
                DisplayMessage(deviceHandler, Message.msgPrintReceipt)
                _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayReceipt
                _clientResponse.ReceiptTextLines = _receiptLines
                _clientResponse = deviceHandler(_clientResponse)

                If Not _clientResponse.Success Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed printing taxfree customer receipt")
                    _printFailed = True
                End If
            End If

        End If

        ' True only when none of the up to three device prints failed; skipped prints count as
        ' success.
        If Not _printFailed Then
            _returnValue = True
        End If

        Return (_returnValue)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of PrintReport.
    ''' 
    ''' <param name="deviceHandler">Handles requests to client device</param>
    ''' <param name="reportFile">Report file to be printed</param>
    ''' <returns>True if successfully printed, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function PrintReport(ByRef deviceHandler As HandleDeviceRequest, ByVal reportFile As String) As Boolean
        Dim _returnValue As Boolean = False
        Dim _clientResponse As RequestDetails
        Dim _reportLines As String() = Nothing
        Dim _fileSystem As FileSystem
        Dim _fileLines As Integer
        Dim _fileHandle As Integer
        Dim _line As String

        If deviceHandler Is Nothing Or reportFile Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return (_returnValue)
        End If

        _clientResponse = New RequestDetails
        _fileSystem = New FileSystem

        _fileLines = 0
        _fileHandle = 0
        _line = ""

        ' The printing notice goes out before the file is opened, so it is shown even when the
        ' file cannot be read.
        DisplayMessage(deviceHandler, Message.msgPrintReport)

        _fileHandle = _fileSystem.OpenFile(reportFile, FileSystem.OpenFileMode.ReadOnly)

        If _fileHandle > 0 Then
            ' Each line grows the array by one with ReDim Preserve: after three lines it holds
            ' indices 0 to 2 and _fileLines is 3.
            While Not _fileSystem.IsEndOfFile(_fileHandle)
                _line = ""
                _fileSystem.ReadLineFromFile(_fileHandle, _line)
                ReDim Preserve _reportLines(_fileLines)
                _reportLines(_fileLines) = _line
                _fileLines = _fileLines + 1

            End While
            ' The file is closed before the device is contacted, so a slow or failing print holds
            ' no file handle.
            _fileSystem.CloseFile(_fileHandle)
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed opening report file [", reportFile, "]"))
            Return (_returnValue)
        End If

        ' An empty file sends no print request and still returns True.
        If _fileLines > 0 Then
            _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayReceipt
            _clientResponse.ReceiptTextLines = _reportLines

            _clientResponse = deviceHandler(_clientResponse)

            If Not _clientResponse.Success Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed printing report")
                Return (_returnValue)
            End If
        End If

        ' Once the file has opened, the result is True unless the device fails to print. False
        ' also comes from Nothing arguments or a file that would not open.
        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of StoreVersionInfoInTransactionInfoObject.
    ''' 
    ''' <param name="tillInformation">Till config info</param>
    ''' <param name="transactionInfo">Transaction configuration info</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub StoreVersionInfoInTransactionInfoObject(ByVal tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo)

        If tillInformation Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed")
            Return
        End If

        ' ReferenceText3 becomes site:till:receipt number:version, where the version is the
        ' four-part version of the assembly holding this code, not of the calling program.
        transactionInfo.ReferenceText3 = TextUtils.Concatenate(tillInformation.SiteNumber,
                                                               ":",
                                                               tillInformation.TillNumber,
                                                               ":",
                                                               tillInformation.ReceiptNumber,
                                                               ":",
                                                               System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of DisplayTaxFreeForm.
    ''' 
    ''' <param name="deviceRequesthandler">Handles requests to client device</param>
    ''' <param name="displayCancel">True to display Cancel Button, False otherwise</param>
    ''' <param name="displayIssueButton">True to display Issue Button, False otherwise</param>
    ''' <param name="displayReIssueButton">True to display Re-Issue Button, False otherwise</param>
    ''' <param name="displayRePrintButton">True to display Re-print Button, False otherwise</param>
    ''' <param name="displayVoidButton">True to display Void Button, False otherwise</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DisplayTaxFreeForm(ByRef deviceRequesthandler As HandleDeviceRequest, _
                                        ByVal displayCancel As Boolean, _
                                        ByVal displayIssueButton As Boolean, _
                                        ByVal displayReIssueButton As Boolean, _
                                        ByVal displayRePrintButton As Boolean, _
                                        ByVal displayVoidButton As Boolean) As Boolean

        Dim _returnValue As Boolean = False
        Dim _clientResponse As RequestDetails

        If deviceRequesthandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s)n passed")
            Return (_returnValue)
        Else

            _clientResponse = New RequestDetails
            ' Each button's display and enable flags take the same argument, so a button is either
            ' shown and usable or neither.
            _clientResponse.TypeofRequest = RequestConstants.RequestType.DisplayTaxfreePopUp
            _clientResponse.Message = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.SelectTaxfreeOperation)
            _clientResponse.DisplayTaxFreeCancelButton = displayCancel
            _clientResponse.EnableTaxFreeCancelButton = displayCancel
            _clientResponse.DisplayTaxFreeIssueButton = displayIssueButton
            _clientResponse.EnableTaxFreeIssueButton = displayIssueButton
            _clientResponse.DisplayTaxFreeReIssueButton = displayReIssueButton
            _clientResponse.EnableTaxFreeReIssueButton = displayReIssueButton
            _clientResponse.DisplayTaxFreeRePrintButton = displayRePrintButton
            _clientResponse.EnableTaxFreeRePrintButton = displayRePrintButton
            _clientResponse.DisplayTaxFreeVoidButton = displayVoidButton
            _clientResponse.EnableTaxFreeVoidbutton = displayVoidButton

            ' Only the send result is reported; which button the operator presses is not read
            ' here.
            _clientResponse = deviceRequesthandler(_clientResponse)

            If _clientResponse.Success Then
                _returnValue = True
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error,
                        TextUtils.Concatenate("Failed displaying TaxFree Window ", _
                                               ")"))
            End If
        End If

        Return (_returnValue)
    End Function

    ''' <summary>
    ''' Returns whether communications are intact with the client.
    ''' </summary>
    Public Shared Function AreCommunicationsIntactWithClient() As Boolean

        ' Reports False only after disabling was allowed and a later display failed; device
        ' failures before EnableMessageDisplayDisabling never change it.
        If _allowMessageDisplayDisabling AndAlso _messageDisplayDisabled Then

            Return False

        Else

            Return True

        End If

    End Function

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' Summary of CallTmsService
    ''' 
    ''' <param name="terminalInstructionTrigger">This parameter determines what action will be instructed to be taken by the Chip-and-Pin device</param>
    ''' <param name="configuration">Needed to retrieve configuration settings</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub CallTmsService(ByVal terminalInstructionTrigger As String, ByRef configuration As GuardianConfig, ByVal tmsType As TMSType)
        ' Every exception, including a Nothing configuration or a failed DoTmsCall, is caught by
        ' the outer handler and logged, so the caller never sees it.
        Try
            Dim fileSys As New FileSystem
            Dim tmsRunConfigFile As String = TextUtils.Concatenate(FileSystem.ParsePath(configuration.ServerConfig.ConfigFileLocation), TMS_RUN_CONFIG)
            Dim isTmsForcedDone As Boolean = False
            Dim tms As New TmsCall

            ' A Nothing or empty trigger skips the instruction and goes straight to the scheduled
            ' check.
            If Not String.IsNullOrEmpty(terminalInstructionTrigger) Then

                Select Case terminalInstructionTrigger

                    Case TMS_CALL_TM
                        ' A forced call sets isTmsForcedDone, so the schedule below is skipped and
                        ' this path makes one call.
                        tms.DoTmsCall(configuration.ServerConfig.ConfigFileLocation)
                        isTmsForcedDone = True

                    Case TMS_CALL_UPLOADLOG
                        ' The upload call passes "2" and leaves isTmsForcedDone False, so a
                        ' scheduled call can follow in the same invocation.
                        tms.DoTmsCall(configuration.ServerConfig.ConfigFileLocation, "2")

                    Case TMS_CALL_NO_INSTRUCTION

                    Case Else

                End Select

            End If

            ' Scheduling applies only when ChipAndPinDevice is "Engage"; for any other device only
            ' the trigger above can cause a call.
            If Not isTmsForcedDone AndAlso configuration.ServerConfig.ChipAndPinDevice = "Engage" Then

                ' With no run file a call is made at once; the file is created here only after an
                ' XmlException.
                If Not fileSys.DoesFileExist(tmsRunConfigFile) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "TMSRunConfig file not found. Running TMS for the first time.")
                    tms.DoTmsCall(configuration.ServerConfig.ConfigFileLocation)

                Else
                    Dim doc As New XmlDocument
                    ' With no resolver, DTDs and external entities named in the file are not
                    ' fetched while loading.
                    doc.XmlResolver = Nothing

                    Dim lastTmsDate As Date
                    Dim tmsAfterFirstTransaction As Boolean

                    Try
                        doc.Load(tmsRunConfigFile)

                        Dim lastTmsDateNode As XmlNode = doc.SelectSingleNode("//LastTMSRunDate")
                        If lastTmsDateNode IsNot Nothing Then
                            ' The date must be exactly 14 digits, year first, as
                            ' CreateNewTMSRunConfig writes; a missing node or failed parse leaves
                            ' lastTmsDate at Date.MinValue, which makes any elapsed-time test
                            ' below pass.
                            Date.TryParseExact(lastTmsDateNode.InnerText, "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, lastTmsDate)
                        End If

                        Dim tmsAfterFirstTransactionNode As XmlNode = doc.SelectSingleNode("//TmsAfterFirstTransactionPerWeek")
                        If tmsAfterFirstTransactionNode IsNot Nothing Then
                            ' Boolean.TryParse ignores case and surrounding spaces. A missing node
                            ' or any other text leaves tmsAfterFirstTransaction False, and transaction-triggered
                            ' calls are then never scheduled.
                            Boolean.TryParse(tmsAfterFirstTransactionNode.InnerText, tmsAfterFirstTransaction)
                        End If
                    Catch xmlEx As XmlException
                        ' Only XmlException is caught here; I/O errors from Load go to the outer
                        ' handler and no scheduled call is made.
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "TMSRunConfig.xml is invalid. Deleting and recreating file.")
                        fileSys.DeleteFile(tmsRunConfigFile)
                        CreateNewTMSRunConfig(tmsRunConfigFile)
                        ' The rebuilt file records now, and with lastTmsDate also set to now the
                        ' checks below do not fire on this run.
                        lastTmsDate = Date.Now
                        tmsAfterFirstTransaction = True
                    End Try

                    ' Worked case: a transaction with the weekly flag True and a last run 8 days
                    ' ago gives 8 > 7 and calls; exactly 7 days does not.
                    If tmsType = TMSType.TMS_Transaction Then
                        If tmsAfterFirstTransaction Then
                            If (DateTime.Now - lastTmsDate).TotalDays > 7 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, " TMS after the transaction processing")
                                tms.DoTmsCall(configuration.ServerConfig.ConfigFileLocation)
                            End If
                        End If
                    Else
                        ' End-of-day and report calls ignore the weekly flag and run once more
                        ' than 24 hours have passed, for example 25 hours after the last run.
                        If (DateTime.Now - lastTmsDate).TotalHours > 24 Then
                            If tmsType = TMSType.TMS_EndOfDay Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, " TMS after the end of day processing")
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, " TMS after the Report Generation")
                            End If
                            tms.DoTmsCall(configuration.ServerConfig.ConfigFileLocation)
                        End If
                    End If


                End If
            End If

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ex.ToString)
        End Try
    End Sub

    Private Shared Sub DoTMS(tmscall As TmsCall, ByRef configuration As GuardianConfig)
        tmscall.DoTmsCall(configuration.ServerConfig.ConfigFileLocation)
        configuration.ServerConfig.LastTmsDate = DateTime.Now.ToString("yyyyMMddHHmmss")
        GuardianConfigConstants.WriteConfigFile("c:\norsato\guardian\", configuration)

        _tmsAlreadyDone = True
    End Sub

    ''' <summary>
    ''' Makes the request to Android during a transaction that wants data from the operator
    ''' </summary>
    ''' <param name="clientInstruction">Instruction describing the value to enter; receives the entered value</param>
    Public Shared Function GetValueForIFSFTransaction(ByRef deviceRequestHandler As HandleDeviceRequest, ByRef clientInstruction As AndroidIFSFClientInstruction) As String
        Dim _result As String = ""
        Dim _clientRequest As RequestDetails
        Dim _clientResponse As RequestDetails

        If deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s)n passed")
            Return ""
        End If

        _clientRequest = New RequestDetails
        ' Message1 is the prompt; clientInstruction must not be Nothing.
        _clientRequest.Message = clientInstruction.Message1

        ' The entry type picks the request type; entry types not listed keep RequestDetails'
        ' default request type.
        Select Case clientInstruction.IFSFEntryType
            Case AndroidIFSFClientInstruction.IFSFDataEntryType.Other

                ' For the generic type, Currency and Numeric values use numeric entry and anything
                ' else alphanumeric.
                If clientInstruction.ValueType = AndroidIFSFClientInstruction.GetValueType.Currency Or clientInstruction.ValueType = AndroidIFSFClientInstruction.GetValueType.Numeric Then
                    _clientRequest.TypeofRequest = RequestConstants.RequestType.GetNumber
                Else
                    _clientRequest.TypeofRequest = RequestConstants.RequestType.GetAlphaNumeric
                End If

            Case AndroidIFSFClientInstruction.IFSFDataEntryType.CashbackDecimal
                _clientRequest.TypeofRequest = RequestConstants.RequestType.GetNumber
                ' Only the decimal cashback type passes a decimal place count; cent and
                ' whole-amount cashback use plain numeric entry.
                _clientRequest.DecimalPlaces = clientInstruction.DecimalPlaces

            Case AndroidIFSFClientInstruction.IFSFDataEntryType.CashbackCent, _
                 AndroidIFSFClientInstruction.IFSFDataEntryType.CashbackWholeAmount
                _clientRequest.TypeofRequest = RequestConstants.RequestType.GetNumber

            Case AndroidIFSFClientInstruction.IFSFDataEntryType.VoiceAuthCode
                ' Voice referral shows three extra lines and relabels the yes and no buttons with
                ' the localised authorise and decline captions.
                _clientRequest.TypeofRequest = RequestConstants.RequestType.VoiceReferral
                _clientRequest.AuthMessage1 = clientInstruction.Message2
                _clientRequest.AuthMessage2 = clientInstruction.Message3
                _clientRequest.AuthMessage3 = clientInstruction.Message4

                _clientRequest.OverrideYesCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.AuthoriseCaption)
                _clientRequest.OverrideNoCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.DeclineCaption)

            Case AndroidIFSFClientInstruction.IFSFDataEntryType.ExpiryDate, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.Cv2, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.AddressDigits, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.IssueNo, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.StartDate, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.Odometer, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.ProductRestriction, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.DriverCode, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.VehicleCode, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.UnEncryptedId, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.WorkOrder
                _clientRequest.TypeofRequest = RequestConstants.RequestType.GetNumber

            Case AndroidIFSFClientInstruction.IFSFDataEntryType.PostCode, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.Reftext1, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.Reftext2, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.Reftext3, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.Reftext4, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.Registration, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.SupplementaryId, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.FuelClientReference, _
                  AndroidIFSFClientInstruction.IFSFDataEntryType.AdditionalInfo
                _clientRequest.TypeofRequest = RequestConstants.RequestType.GetAlphaNumeric

        End Select

        ' Length limits are copied for every entry type, after the type-specific setup.
        _clientRequest.InputMinLength = clientInstruction.MinValueLength
        _clientRequest.InputMaxLength = clientInstruction.MaxValueLength

        _clientResponse = deviceRequestHandler(_clientRequest)

        ' Checks RequestSuccessfullySent, not Success; when it is set the entered text is written
        ' back through the ByRef clientInstruction, which is how the caller receives it.
        If _clientResponse.RequestSuccessfullySent Then
            clientInstruction.EnterdValue = _clientResponse.ReturnValue
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting user entry")
        End If

        Return (_result)
    End Function

    ''' <summary>
    ''' Makes the request to Android during a transaction that wants a question asked
    ''' </summary>
    ''' <param name="clientInstruction">Instruction describing the question to ask</param>
    ''' <returns>True if the operator accepted, False otherwise</returns>
    Public Shared Function AcceptRejectForIFSFTransaction(ByRef deviceRequestHandler As HandleDeviceRequest, ByRef clientInstruction As AndroidIFSFClientInstruction) As Boolean
        Dim _result As Boolean = False
        Dim _clientRequest As RequestDetails
        Dim _clientResponse As RequestDetails

        If deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s)n passed")
            Return (_result)
        End If

        _clientRequest = New RequestDetails
        _clientRequest.Message = clientInstruction.Message1

        ' Only the two signature question types get the extra lines, the accept and decline
        ' captions and a GetAnswer request type; other types go with Message1 alone and the
        ' default request type.
        If clientInstruction.QuestionType = AndroidIFSFClientInstruction.IFSFQuestionType.CheckSignature Or
            clientInstruction.QuestionType = AndroidIFSFClientInstruction.IFSFQuestionType.NoCheckSignature Then
            _clientRequest.AuthMessage1 = clientInstruction.Message2
            _clientRequest.AuthMessage2 = clientInstruction.Message3
            _clientRequest.AuthMessage3 = clientInstruction.Message4

            _clientRequest.OverrideYesCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.InterruptAccept)
            _clientRequest.OverrideNoCaption = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.InterruptDecline)
            _clientRequest.TypeofRequest = RequestConstants.RequestType.GetAnswer

        End If

        _clientResponse = deviceRequestHandler(_clientRequest)

        ' A request that was not sent is forced to answer 1, so it reads as a rejection.
        If Not _clientResponse.RequestSuccessfullySent Then
            _clientResponse.QuestionResponse = 1
        End If

        ' As elsewhere in this class, 0 is acceptance and any other value rejects.
        If _clientResponse.QuestionResponse = 0 Then
            _result = True
        End If

        Return (_result)
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Writes a fresh run file with the current time in the 14-digit format CallTmsService parses
    ''' and TmsAfterFirstTransactionPerWeek set to "true", which Boolean.TryParse accepts. Save
    ''' replaces any existing file at that path.
    ''' </summary>
    Private Shared Sub CreateNewTMSRunConfig(ByVal configFilePath As String)
        Dim tmsRunConfig As New XmlDocument
        Dim root As XmlElement = tmsRunConfig.CreateElement("TMSRunConfig")
        tmsRunConfig.AppendChild(root)
        Dim lastTmsRunNode As XmlElement = tmsRunConfig.CreateElement("LastTMSRunDate")
        lastTmsRunNode.InnerText = Date.Now.ToString("yyyyMMddHHmmss")
        root.AppendChild(lastTmsRunNode)
        Dim afterTxnNode As XmlElement = tmsRunConfig.CreateElement("TmsAfterFirstTransactionPerWeek")
        afterTxnNode.InnerText = "true"
        root.AppendChild(afterTxnNode)

        tmsRunConfig.Save(configFilePath)
    End Sub

#End Region

End Class
