' Declares the contract for an object that drives card payments against a payment router. It
' covers sign-in and sign-out, card, currency-conversion and donation enquiries, the authorise,
' confirm and cancel steps, tax-free, gift-card and fuel operations, reports, and prompts shown on
' the card terminal. Most operations take a merchant id, client id and password, take a
' ConnectionInfo ByRef, and return a MethodReturnCode. Credentials therefore travel with each
' call, and the caller's connection and transaction variables may be replaced by the
' implementation. Read-only properties at the end expose state held by the implementing object.
Imports System.Data.OleDb
Imports System.Math
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.Encryption


Public Interface ITransactionProcessor

    ''' <summary>
    ''' This is the only member that callers can both read and write.
    ''' </summary>
    Property TerminalInstructionTrigger As String
    Sub SetRemoveCardStatusToError()
    Sub SetLocale(ByVal languageCode As String, ByVal prLocaleId As String)
    ''' <summary>
    ''' The two LoginClient overloads differ only in the type of password. Overload resolution picks
    ''' this one for a String argument and the one below for a SecureString. Both default disableDcc
    ''' to False.
    ''' </summary>
    Function LoginClient(ByVal merchantId As String, ByVal clientId As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, Optional ByVal disableDcc As Boolean = False) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' Optional parameter values are compiled into each calling assembly. If this default of False
    ''' changes, callers that omit the argument keep the old value until they are rebuilt.
    ''' </summary>
    Function LogoutClient(Optional ByVal sendRemoveCardRequest As Boolean = False) As MethodReturnCodes.MethodReturnCode
    Function LoginClient(ByVal merchantId As String, ByVal clientId As String, ByVal password As System.Security.SecureString, ByRef connectionInfo As ConnectionInfo, Optional ByVal disableDcc As Boolean = False) As MethodReturnCodes.MethodReturnCode
    Function ResetChipAndPinDevice() As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' Both passwords come in as SecureString. This matches the second LoginClient overload rather
    ''' than the plain String credentials used by the other operations.
    ''' </summary>
    Function ChangePassword(ByVal merchantId As String, ByVal clientId As String, ByVal currentSecPass As Security.SecureString, ByVal newSecurePass As Security.SecureString, ByRef connectionInfo As ConnectionInfo) As MethodReturnCodes.MethodReturnCode
    Function GetClientPrivilege(ByVal privilege As PayRouterProcessor.LoginPrivilege) As Boolean
    ''' <summary>
    ''' The four trailing Boolean options have mixed defaults: getEntryOnPed defaults to True and
    ''' the other three to False. Positional callers must keep this exact order, so named arguments
    ''' are the safer way to set a later flag alone.
    ''' </summary>
    Function CardEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef currencyInfo As CurrencyInfo, Optional ByVal dccLookup As Boolean = False, Optional ByVal validateCurrencies As Boolean = False, Optional ByVal getCustomerCountryCode As Boolean = False, Optional ByVal getEntryOnPed As Boolean = True) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' Four optional Boolean flags follow the ByRef transactionInfo, all defaulting to False.
    ''' Adding or reordering them silently changes the meaning of positional calls already written
    ''' against this signature.
    ''' </summary>
    Function AuthoriseTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, Optional ByVal autoConfirmTransaction As Boolean = False, Optional ByVal proessAsPinBypass As Boolean = False, Optional ByVal allowPinBypass As Boolean = False, Optional ByVal convertoToSaveRequest As Boolean = False) As MethodReturnCodes.MethodReturnCode
    Function AuthoriseTaxfreeTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    Function VoiceAuthoriseTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' Here ownerClientId is optional and last. In ConfirmTransaction it is required and sits
    ''' before connectionInfo, so the two signatures cannot be called with the same argument order.
    ''' </summary>
    Function CancelTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, Optional ownerClientId As String = "") As MethodReturnCodes.MethodReturnCode
    Function InOfflineMode() As Boolean
    Function CancelTaxFreeTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' ownerClientId has no ByVal or ByRef keyword, which Visual Basic treats as ByVal.
    ''' </summary>
    Function ConfirmTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String,ownerClientId As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByVal confirmType As PayRouterProcessor.ConfirmationType) As MethodReturnCodes.MethodReturnCode
    Function TokenAction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    Function ValidateTaxfreeProductInformation(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    Function UpdateTaxfreeProductFile(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal serviceProvider As Integer, ByVal tfsMerchantID As String, ByVal tfsClientID As String) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' The token type is written with its fully qualified name. PrClient is already imported, so
    ''' PRClientTfsSave.PRTFSSAVE_TOKENTYPE alone would also resolve.
    ''' </summary>
    Function ValidateTaxfreeToken(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal tokenType As Zenvito.Library.PrClient.PRClientTfsSave.PRTFSSAVE_TOKENTYPE, ByVal tokenValue As String, ByVal tfsMerchantID As String, ByVal tfsClientID As String) As MethodReturnCodes.MethodReturnCode
    Function TaxfreeElligibility(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' Both transactionInfo and tillInformation are ByRef, so the implementation may hand back new
    ''' objects in place of the ones passed.
    ''' </summary>
    Function StartTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal languageCode As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef tillInformation As TillInformation) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' The three trailing Boolean parameters share one type. Swapping them by position still
    ''' compiles, so their order must be kept by every caller.
    ''' </summary>
    Function ReceiptData(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal languageCode As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef tillInformation As TillInformation, ByVal printMerchantHeader As Boolean, ByVal printCustomerHeader As Boolean, ByVal duplicateReceipt As Boolean) As MethodReturnCodes.MethodReturnCode
    Function CheckPaymentStatus(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef paymentInfo As PaymentInfo) As MethodReturnCodes.MethodReturnCode
    Function PaymentAction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef paymentInfo As PaymentInfo) As MethodReturnCodes.MethodReturnCode
    Function DccEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' The refund identifier is passed separately as an Integer by value, alongside the ByRef
    ''' transactionInfo.
    ''' </summary>
    Function TaxFreeRefundDataEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal refundIdentifier As Integer, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    Function TaxFreeFormNumberInfo(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal ownerClientid As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' confirmType omits ByVal, which Visual Basic treats as ByVal. It uses the same
    ''' ConfirmationType as ConfirmTransaction.
    ''' </summary>
    Function TaxFreeConfirmation(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal ownerClientid As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, confirmType As PayRouterProcessor.ConfirmationType) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' Unlike most operations, this one takes no TransactionInfo. The target transaction is
    ''' identified by owningClient and the Integer transactionReference, and the gratuity is passed
    ''' as an Integer.
    ''' </summary>
    Function GratuityTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal owningClient As String, ByVal transactionReference As Integer, ByVal gratuityAmount As Integer, ByVal voiceAuthorisationCode As String) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' The four ByRef Integer counts and values are outputs. Visual Basic accepts an expression or
    ''' property for a ByRef argument but copies into a temporary, so the result is lost unless a
    ''' plain variable is passed.
    ''' </summary>
    Function CloseTransactionBatch(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal fuelTransactions As Boolean, ByRef creditCount As Integer, ByRef debitCount As Integer, ByRef creditValue As Integer, ByRef debitValue As Integer) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' transactionInfo is ByVal here, unlike the other operations. The implementation cannot
    ''' replace the caller's variable. Whether changes to its contents reach the caller depends on
    ''' whether TransactionInfo is a class or a structure.
    ''' </summary>
    Function FuelBalanceEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal transactionInfo As TransactionInfo, ByRef balanceInfo As FuelBalanceInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' The outcome comes back in two places: the MethodReturnCode result, and the ByRef
    ''' responseCode with availableBalance. A caller needs to read both.
    ''' </summary>
    Function GiftCardAdmin(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal adminFunction As PayRouterProcessor.GiftCardAdminFunction, ByVal cardDetails1 As String, ByVal cardDetails2 As String, ByVal currencyCode As String, ByVal amount As Integer, ByVal referenceText As String, ByRef responseCode As PayRouterProcessor.GiftCardAdminResponseCode, ByRef availableBalance As Integer) As MethodReturnCodes.MethodReturnCode
    Function ReceiptInfo(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal owningClient As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef currencyInfo As CurrencyInfo, ByVal validateCurrencies As Boolean) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' dccnotAvailable is a ByRef Boolean output returned in addition to the updated transaction
    ''' and currency objects.
    ''' </summary>
    Function PreAuthStatus(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef currencyInfo As CurrencyInfo, ByVal validateCurrencies As Boolean, ByRef dccnotAvailable As Boolean) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' This has the same parameter list as CsvDetailReport below. The start and end dates are
    ''' passed as String, so their format is fixed by the implementation rather than by the type.
    ''' </summary>
    Function FormattedDetailReport(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal reportLocation As String, ByVal reportName As String, ByVal reportClientId As String, ByVal transactionStartDate As String, ByVal transactionEndDate As String, ByVal settledTransactions As Boolean) As MethodReturnCodes.MethodReturnCode
    Function CsvDetailReport(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal reportLocation As String, ByVal reportName As String, ByVal reportClientId As String, ByVal transactionStartDate As String, ByVal transactionEndDate As String, ByVal settledTransactions As Boolean) As MethodReturnCodes.MethodReturnCode
    Function FuelProductEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' This returns a CurrentCardReaderStatus instead of a MethodReturnCode. transactionInfo is
    ''' Optional ByRef with a default of Nothing. When it is omitted, Visual Basic passes a
    ''' temporary, and anything the implementation assigns to it is discarded.
    ''' </summary>
    Function GetCardReaderStatus(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, Optional ByRef transactionInfo As TransactionInfo = Nothing) As PayRouterProcessor.CurrentCardReaderStatus
    ''' <summary>
    ''' The minimum and maximum lengths are passed by value on each call rather than taken from
    ''' transactionInfo.
    ''' </summary>
    Function GetCv2DataEntry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal minimumLength As Integer, ByVal maximumLength As Integer, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    Function GetExpiryDateEntry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' Besides the entry length limits, maximumValue caps the cashback amount that can be
    ''' requested.
    ''' </summary>
    Function GetCashbackOnTerminal(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal minimumLength As Integer, ByVal maximumLength As Integer, ByVal maximumValue As Integer, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    Function PedReferral(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByVal referralPassword As String) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' Results come back through the ByRef TokenInfo rather than a TransactionInfo.
    ''' </summary>
    Function GetBulkPanTokens(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef tokenInfo As TokenInfo) As MethodReturnCodes.MethodReturnCode
    Function BulkCloudPaymentsStatus(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef paymentInfo As PaymentInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' transactionAmount is a Double, while the other amounts in this interface are Integer. The
    ''' card-number fragments, auth code and sRRNCode are plain String filters.
    ''' </summary>
    Function FindTransactionReport(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal reportLocation As String, ByVal reportName As String, ByVal reportClientId As String, ByVal transactionStartDate As String, ByVal transactionEndDate As String, ByVal transactionAmount As Double, ByVal firstSixDigits As String, ByVal lastFourDigits As String, ByVal authCode As String, ByVal sRRNCode As String) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' This has the same shape as DccEnquiry: the three credentials, plus ConnectionInfo and
    ''' TransactionInfo passed ByRef.
    ''' </summary>
    Function DonationEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String,  ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode
    ''' <summary>
    ''' This takes no parameters, so the message it returns comes from state kept by the
    ''' implementing object.
    ''' </summary>
    Function GetStatusMessage() As String
    ''' <summary>
    ''' These properties are read-only and take no arguments. Callers can inspect them but not set
    ''' them, and their values come from the implementing object rather than from any one call's
    ''' parameters.
    ''' </summary>
    ReadOnly Property ErrorInformation() As ErrorInfo
    ReadOnly Property IsPasswordExpired() As Boolean
    ''' <summary>
    ''' The value is a PayRouterProcessor.PerformAction, the same type family as the
    ''' ConfirmationType and LoginPrivilege parameters used above.
    ''' </summary>
    ReadOnly Property NextActionToPerform As PayRouterProcessor.PerformAction
    ReadOnly Property LoggedIn() As Boolean

End Interface
