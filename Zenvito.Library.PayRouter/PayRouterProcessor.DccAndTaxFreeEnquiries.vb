' Sends DCC, tax-free and PED-input requests to the PayRouter gateway through PrClient request
' objects, and copies the replies into the caller's TransactionInfo. Each public method runs the
' same sequence: validate inputs, write an optional XML start node, get a session, build and send
' one request object, map the result to a MethodReturnCode, tear down, and write the XML end node.
' The shared _maintainConnection flag picks the session. Either a fresh session is started from
' connectionInfo and logged in through InternalLogin for this call only, or the class-wide
' _session is reused, which needs _loggedIn to be set by an earlier login. Gateway calls return
' True on failure, and PayRouterErrors.ConvertErrorCode decides between TransactionError and
' CriticalError.
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Common.CachedConfig
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common.Enums
Imports System.Xml.XPath
Imports Zenvito.Library.Database

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

#Region "Private Variables"


#End Region

#Region "Main Methods"


    ''' <summary>
    ''' Performs a dynamic currency conversion enquiry
    ''' </summary>
    ''' <param name="merchantid">Merchant login id</param>
    ''' <param name="clientid">Client id</param>
    ''' <param name="password">Client Password</param>
    ''' <param name="connectionInfo">Terminal Connection Info</param>
    ''' <param name="transactionInfo">Transaction Info</param>
    ''' <returns>Method Return Code:
    ''' MethodReturnCode.Successful - Success
    ''' MethodReturnCode.TransactionError - Transaction error, do not bypass
    ''' MethodReturnCode.CriticalError - Critical Error, do not bypass</returns>
    Public Function DccEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String,
                                      ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) _
        As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.DccEnquiry
        ' Starts as CriticalError and stays so when validation fails or the parameters object is
        ' missing. A failed login returns the login's code, and an UnrecoverableCommsError from
        ' the gateway sets CriticalError. With a maintained connection a CriticalError outcome
        ' also logs the shared client out at the end.
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError
        ' Becomes True only when a usable, logged-in session exists. Without it the request block
        ' is skipped, but teardown and XML end logging still run.
        Dim continueProcess As Boolean
        Dim session As Library.PrClient.PRClientSession
        Dim connectionLogin As PRClientLogin
        Dim prClientParameters As Library.PrClient.PRClientParms
        Dim dccRequest As Library.PrClient.PRClientDccEnquiry

        ' VB's Or evaluates every operand, which is harmless here because each is an Is Nothing
        ' test. Only merchantid is length-checked, so an empty password passes and later selects
        ' _securePass. Any failed check returns CriticalError without touching a session or the
        ' XML log.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Log(LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            Log(LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection And Not _loggedIn Then
            Log(LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
        Else
            ' The start node is written while returnCode still holds its initial CriticalError, so
            ' it records that value rather than an outcome. The end node below records the real
            ' result.
            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "DccEnquiry", transactionInfo, _errorInfo, returnCode)
            continueProcess = False
            ' In maintained mode this new session is replaced by the shared _session below and is
            ' never started.
            session = New Library.PrClient.PRClientSession()
            connectionLogin = New PRClientLogin()

            If Not _maintainConnection Then
                ' If no parameters object can be built from connectionInfo, returnCode stays
                ' CriticalError. The teardown below still calls StopClient on this session.
                prClientParameters = GetPrClientParametersObject(connectionInfo)

                If prClientParameters Is Nothing Then
                    Log(LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf session.StartClient(prClientParameters, False, False, "en-IE") Then
                    Log(LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                Else
                    connectionLogin.Session = session

                    ' An empty caller password falls back to the stored _securePass. Any non-empty
                    ' value, even a wrong one, is sent as given.
                    If password.Length > 0 Then
                        ' The login's return code becomes the method's result. Any non-Successful
                        ' code is returned unchanged, and no enquiry is sent.
                        returnCode = InternalLogin(connectionLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = InternalLogin(connectionLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCodes.MethodReturnCode.Successful Then
                        continueProcess = True
                    End If
                End If
            Else
                ' Reuses the class-wide session opened by an earlier login, so no login or logout
                ' happens inside this call.
                session = _session
                continueProcess = True
            End If

            If continueProcess Then
                dccRequest = New Library.PrClient.PRClientDccEnquiry()
                dccRequest.Session = session
                ' Only Manual entry sends the keyed card number. Every other entry type is sent as
                ' a magstripe read using the track data.
                If transactionInfo.DataEntry = TransactionInfo.DataEntryType.Manual Then
                    dccRequest.lDataEntry = PrClient.PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DATAENTRY_MANUAL
                    dccRequest.strCardNumber = transactionInfo.CardNumber
                Else
                    dccRequest.lDataEntry = PrClient.PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DATAENTRY_MAGSTRIPE
                    dccRequest.strTrackData = transactionInfo.TrackData
                End If
                dccRequest.strDccCurrencyCode = transactionInfo.CurrencyCode
                ' The DCC amount is the sum of three amount strings, each converted to an integer.
                ' For example, transaction "1000", cash "500" and gratuity "200" give 1700, which
                ' is stored in the string field as "1700".
                dccRequest.strDccAmount = TextUtils.ConvertToInt(transactionInfo.TransactionAmount) +
                                              TextUtils.ConvertToInt(transactionInfo.CashAmount) +
                                              TextUtils.ConvertToInt(transactionInfo.GratuityAmount)
                ' Maps the local transaction type to the gateway's DCC type. A type not listed
                ' here leaves lTransactionType at whatever the new request object holds.
                Select Case transactionInfo.TransType
                    Case TransactionInfo.TransactionType.CardBalance
                        dccRequest.lTransactionType =
                            Library.PrClient.PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANSTYPE_CARD_BALANCE_ENQ
                        Exit Select
                    Case TransactionInfo.TransactionType.ChequeGuaranteeCardCheck
                        dccRequest.lTransactionType =
                            Library.PrClient.PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANSTYPE_ECHEQUE
                        Exit Select
                    Case TransactionInfo.TransactionType.ChequeWithCard
                        dccRequest.lTransactionType =
                            Library.PrClient.PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANSTYPE_CHEQCARD
                        Exit Select
                    Case TransactionInfo.TransactionType.CreditPurchase
                        dccRequest.lTransactionType =
                            Library.PrClient.PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANSTYPE_CREDIT
                        Exit Select
                    Case TransactionInfo.TransactionType.Purchase
                        dccRequest.lTransactionType =
                            Library.PrClient.PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANSTYPE_PURCHASE
                        Exit Select
                    Case TransactionInfo.TransactionType.PreAuth
                        dccRequest.lTransactionType =
                            Library.PrClient.PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANSTYPE_PREAUTH
                        Exit Select
                    Case TransactionInfo.TransactionType.GetCardType
                        dccRequest.lTransactionType =
                            Library.PrClient.PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANSTYPE_GET_CARD_TYPE
                        Exit Select
                    Case TransactionInfo.TransactionType.VoucherPurchase
                        dccRequest.lTransactionType =
                            Library.PrClient.PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANSTYPE_VOUCHER_PURCHASE
                        Exit Select
                End Select
                ' True only for CustomerPresent. Every other mode is sent as customer not present.
                dccRequest.bCustomerPresent = transactionInfo.TransMode = TransactionInfo.TransactionMode.CustomerPresent

                ' The PED serial number and SRED block are applied to the request's session before
                ' sending, and only when non-empty. In maintained mode that is the shared session.
                If Not String.IsNullOrEmpty(transactionInfo.DeviceSerialNumber) Then
                    dccRequest.Session.SetPedSerialNumber(transactionInfo.DeviceSerialNumber)
                End If
                If Not String.IsNullOrEmpty(transactionInfo.SREDBlock) Then
                    dccRequest.Session.AddCardHolderTlvData(transactionInfo.SREDBlock, True)
                End If


                ' DccEnquiry returns True on failure. Only errors that do not map to
                ' UnrecoverableCommsError are downgraded to TransactionError; an unrecoverable
                ' comms error sets CriticalError, which drops a maintained connection below.
                If dccRequest.DccEnquiry Then
                    ' Logs the gateway's own message and raw error code before the code is mapped
                    ' to a return value.
                    Log(LogFileSeverity.Error,
                        TextUtils.Concatenate("Dcc enquiry failed [", dccRequest.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""),
                        dccRequest.lErrorCode, _errorInfo, -1)
                    If (PayRouterErrors.ConvertErrorCode(dccRequest.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError) Then
                        returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                    Else
                        returnCode = MethodReturnCodes.MethodReturnCode.CriticalError
                    End If
                Else
                    ' When the gateway allows DCC, its reply is copied into transactionInfo. When
                    ' it does not, the call still succeeds but no DCC data is written.
                    If dccRequest.bDccAllowed Then
                        Dim mycsv = New Global.Zenvito.Library.Common.CSVRecord
                        Dim splitFields() As String = {}
                        Dim numOFfields As Integer
                        Dim MarkupId As String = ""
                        Dim OptOutCode As String = ""
                        ' Colons become commas so the CSV splitter can break the extra info into
                        ' fields. For example, "M7:OPT1" becomes "M7,OPT1", which gives MarkupId
                        ' "M7" and OptOutCode "OPT1".
                        Dim strDccExtraInfo As String = dccRequest.strExtraDccInfo.Replace(":", ",")
                        mycsv.BreakOutFields(splitFields, numOFfields, strDccExtraInfo)
                        ' Missing fields leave the empty defaults. With "M7" alone, MarkupId is
                        ' "M7" and OptOutCode stays "".
                        If (numOFfields >= 1) Then
                            MarkupId = splitFields(0)
                        End If
                        If (numOFfields >= 2) Then
                            OptOutCode = splitFields(1)
                        End If
                        ' The display and receipt data, including the opt-out code, go through
                        ' AddDccInformation. The converted currency, rate, amount, exponent and
                        ' markup id go through SetDccValues.
                        transactionInfo.AddDccInformation(dccRequest.strExchangeRate, dccRequest.strDccNarrative, dccRequest.strReceiptDisclaimer, dccRequest.strCurrencyCode, dccRequest.strCurrencyName, dccRequest.lCurrencyExponent, dccRequest.strForeignSourceTimestamp, OptOutCode, dccRequest.lDccDisplayOptions, dccRequest.lExchangeRateDisplayDecimals, dccRequest.strMarkupTrailerText)
                        transactionInfo.SetDccValues(dccRequest.strCurrencyCode, dccRequest.strExchangeRate, dccRequest.strAmount, dccRequest.lCurrencyExponent, "", MarkupId, "")
                        returnCode = MethodReturnCodes.MethodReturnCode.Successful
                    Else
                        ' A card not eligible for DCC is a normal outcome, not an error.
                        ' transactionInfo is left unchanged here.
                        returnCode = MethodReturnCodes.MethodReturnCode.Successful
                    End If
                End If

                dccRequest = Nothing

                ' Logout happens only in per-call mode and only inside the continueProcess block.
                ' A failed login is therefore never followed by a logout, only by StopClient.
                If Not _maintainConnection Then
                    connectionLogin.Logout()
                End If
            End If

            ' Per-call mode always stops the client session, whatever the outcome. Maintained mode
            ' keeps the shared session open unless the result is CriticalError.
            If Not _maintainConnection Then
                session.StopClient()
            ElseIf returnCode = MethodReturnCodes.MethodReturnCode.CriticalError Then
                'Client logout
                LogoutClient(False)
            End If

            ' Written after teardown, so the end node carries the final return code and any DCC
            ' data copied into transactionInfo.
            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "DccEnquiry", transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Asks the gateway for the tax-free refund figures for the transaction amount and
    ''' refundIdentifier, and copies the VAT rate, admin fee, refund amount, VAT amount and
    ''' calculation type into transactionInfo. Session setup, login, error mapping and teardown
    ''' follow the same pattern as DccEnquiry.
    ''' </summary>
    Public Function TaxFreeRefundDataEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal refundIdentifier As Integer,
                                      ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) _
        As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.TaxFreeRefundDataEnquiry

        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError
        Dim continueProcess As Boolean
        Dim connectionLogin As PRClientLogin
        Dim prClientParameters As Library.PrClient.PRClientParms

        ' Same validation as DccEnquiry. refundIdentifier and connectionInfo are not checked here.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Log(LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            Log(LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection And Not _loggedIn Then
            Log(LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
        Else
            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "TaxFreeRefundDataEnquiry", transactionInfo, _errorInfo, returnCode)
            continueProcess = False
            ' Declared here because it is used only in the request block below.
            Dim tfsRefundData As PRClientTfsRefundData
            Dim session As Library.PrClient.PRClientSession = New Library.PrClient.PRClientSession()
            connectionLogin = New PRClientLogin()

            If Not _maintainConnection Then
                prClientParameters = GetPrClientParametersObject(connectionInfo)

                If prClientParameters Is Nothing Then
                    Log(LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf session.StartClient(prClientParameters, False, False, "en-IE") Then
                    Log(LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                Else
                    connectionLogin.Session = session

                    ' As in DccEnquiry, an empty password selects _securePass for the per-call
                    ' login.
                    If password.Length > 0 Then
                        returnCode = InternalLogin(connectionLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = InternalLogin(connectionLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCodes.MethodReturnCode.Successful Then
                        continueProcess = True
                    End If
                End If
            Else
                session = _session
                continueProcess = True
            End If

            If continueProcess Then

                tfsRefundData = New Library.PrClient.PRClientTfsRefundData()
                tfsRefundData.Session = session

                ' RefundData returns True on failure. The tax-free provider, merchant id and
                ' client id all come from transactionInfo, so the caller must fill them in first.
                If tfsRefundData.RefundData(transactionInfo.TransactionAmount, refundIdentifier, transactionInfo.TaxFreeProvidedBy, transactionInfo.TaxfreeMerchantId, transactionInfo.TaxfreeClientId) Then
                    Log(LogFileSeverity.Error, TextUtils.Concatenate("Taxfree refund data request failed [", tfsRefundData.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""), tfsRefundData.lErrorCode, _errorInfo, -1)
                    ' Only an error mapped to UnrecoverableCommsError becomes CriticalError, which
                    ' also logs out a maintained connection. Every other gateway error becomes
                    ' TransactionError.
                    If (PayRouterErrors.ConvertErrorCode(tfsRefundData.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError) Then
                        returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                    Else
                        returnCode = MethodReturnCodes.MethodReturnCode.CriticalError
                    End If
                Else
                    ' The gateway's values are stored as returned strings, with no parsing or
                    ' conversion.
                    transactionInfo.TaxFreeVatRate = tfsRefundData.strVatRate
                    transactionInfo.TaxFreeAdminFee = tfsRefundData.strAdminFee
                    transactionInfo.TaxFreeRefundAmount = tfsRefundData.strRefundAmount
                    transactionInfo.TaxFreeVatAmount = tfsRefundData.strVatAmount

                    ' A calculation type not listed here leaves TaxFreeRefundCalculationType at
                    ' its previous value while the call still returns Successful.
                    Select Case tfsRefundData.lCalculationType
                        Case PRClientTfsRefundData.PRTFSREFUNDDATA_CALCULATIONTYPE.PRTFSREFUNDDATA_CALCULATIONTYPE_BASIC
                            transactionInfo.TaxFreeRefundCalculationType = TransactionInfo.TaxFreeRefundCalcType.Basic

                        Case PRClientTfsRefundData.PRTFSREFUNDDATA_CALCULATIONTYPE.PRTFSREFUNDDATA_CALCULATIONTYPE_EXCT
                            transactionInfo.TaxFreeRefundCalculationType = TransactionInfo.TaxFreeRefundCalcType.Exct

                        Case PRClientTfsRefundData.PRTFSREFUNDDATA_CALCULATIONTYPE.PRTFSREFUNDDATA_CALCULATIONTYPE_PREMI
                            transactionInfo.TaxFreeRefundCalculationType = TransactionInfo.TaxFreeRefundCalcType.Premi
                    End Select


                    returnCode = MethodReturnCodes.MethodReturnCode.Successful
                End If


                ' Logout in per-call mode happens only after a successful login, whether or not
                ' the refund request itself succeeded.
                If Not _maintainConnection Then
                    connectionLogin.Logout()
                End If
            End If

            ' Same teardown rule as the other methods: always stop a per-call session, and log out
            ' a maintained client only on CriticalError.
            If Not _maintainConnection Then
                session.StopClient()
            ElseIf returnCode = MethodReturnCodes.MethodReturnCode.CriticalError Then
                'Client logout
                LogoutClient(False)
            End If

            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "TaxFreeRefundDataEnquiry", transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Looks up a tax-free form by form and reference number for ownerClientid, and fills
    ''' transactionInfo with the stored purchase: date, time, amounts, product line, tourist, shop,
    ''' card data, rendered receipt, state and references.
    ''' </summary>
    Public Function TaxFreeFormNumberInfo(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal ownerClientid As String,
                                      ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) _
        As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.TaxFreeFormNumberInfo

        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError
        Dim continueProcess As Boolean
        Dim connectionLogin As PRClientLogin
        Dim prClientParameters As Library.PrClient.PRClientParms

        ' Unlike DccEnquiry, ownerClientid must also be non-null, because it is sent as the first
        ' argument of the receipt lookup.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or ownerClientid Is Nothing Then
            Log(LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            Log(LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection And Not _loggedIn Then
            Log(LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
        Else
            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "TaxFreeFormNumberInfo", transactionInfo, _errorInfo, returnCode)
            continueProcess = False
            ' Despite its name, this variable holds a receipt-info request, not a refund-data
            ' request.
            Dim tfsRefundData As PRClientTfsReceiptInfo
            Dim session As Library.PrClient.PRClientSession = New Library.PrClient.PRClientSession()
            connectionLogin = New PRClientLogin()


            If Not _maintainConnection Then
                prClientParameters = GetPrClientParametersObject(connectionInfo)

                If prClientParameters Is Nothing Then
                    Log(LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf session.StartClient(prClientParameters, False, False, "en-IE") Then
                    Log(LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                Else
                    connectionLogin.Session = session

                    ' An empty password selects _securePass, as in the other tax-free methods.
                    If password.Length > 0 Then
                        returnCode = InternalLogin(connectionLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = InternalLogin(connectionLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCodes.MethodReturnCode.Successful Then
                        continueProcess = True
                    End If
                End If
            Else
                session = _session
                continueProcess = True
            End If

            If continueProcess Then

                tfsRefundData = New Library.PrClient.PRClientTfsReceiptInfo()
                tfsRefundData.Session = session

                ' The form number, reference number and provider details are read from
                ' transactionInfo, so they must be set before the call. A True result means the
                ' lookup failed.
                If tfsRefundData.ReceiptInfo(ownerClientid, transactionInfo.TaxFreeFormNumber, transactionInfo.TaxfreeReferenceNumber, transactionInfo.TaxFreeProvidedBy, transactionInfo.TaxfreeMerchantId, transactionInfo.TaxfreeClientId) Then
                    Log(LogFileSeverity.Error, TextUtils.Concatenate("Taxfree receipt info request failed [", tfsRefundData.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""), tfsRefundData.lErrorCode, _errorInfo, -1)
                    ' Maps the raw error code the same way as the other requests: only
                    ' UnrecoverableCommsError becomes CriticalError.
                    If (PayRouterErrors.ConvertErrorCode(tfsRefundData.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError) Then
                        returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                    Else
                        returnCode = MethodReturnCodes.MethodReturnCode.CriticalError
                    End If
                Else
                    ' From here the caller's transactionInfo is overwritten with the stored form's
                    ' data, replacing any values it held.
                    transactionInfo.TransactionDate = tfsRefundData.strTransactionDate
                    transactionInfo.TransactionTime = tfsRefundData.strTransactionTime

                    ' Only the VAT refund type maps to VatOnly. Any other value from the gateway
                    ' is treated as NonVat.
                    If tfsRefundData.lRefundType = PRClientTfsReceiptInfo.PRTFSRECEIPT_REFUNDTYPE.PRTFSRECEIPT_REFUNDTYPE_VAT Then
                        transactionInfo.TaxFreeTypeOfRefund = TransactionInfo.TaxFreeRefundType.VatOnly
                    Else
                        transactionInfo.TaxFreeTypeOfRefund = TransactionInfo.TaxFreeRefundType.NonVat
                    End If

                    transactionInfo.CurrencyCode = tfsRefundData.strCurrencyCode
                    ' TransactionAmount is replaced with the form's purchase amount string. The
                    ' same string, converted to an integer, is also used for the product line
                    ' below.
                    transactionInfo.TransactionAmount = tfsRefundData.strPurchaseAmount
                    transactionInfo.TaxFreeVatAmount = tfsRefundData.strVatAmount
                    transactionInfo.TaxFreeAdminFee = tfsRefundData.strAdminFee
                    transactionInfo.TaxFreeRefundAmount = tfsRefundData.strRefundAmount
                    ' One product line is added from the single description, VAT rate, quantity
                    ' and purchase amount in the reply. The first argument is passed as an empty
                    ' string.
                    transactionInfo.TaxFreeProductInfo.AddProductInfo("", tfsRefundData.strProductDescription, tfsRefundData.strVatRate, tfsRefundData.lQuantity, TextUtils.ConvertToInt(tfsRefundData.strPurchaseAmount))
                    transactionInfo.TaxFreeQuatity = tfsRefundData.lQuantity
                    transactionInfo.TaxFreeTouristName = tfsRefundData.strTouristName
                    transactionInfo.TaxFreeSiteId = tfsRefundData.strShopNumber
                    transactionInfo.TaxfreeCardData = tfsRefundData.strCardData
                    transactionInfo.TaxfreeRenderedReceipt = tfsRefundData.strRenderedCheck

                    ' Only Accepted and Refunded map directly. Any other response code, including
                    ' values added later on the gateway side, is reported as Refused.
                    Select Case tfsRefundData.lResponseCode

                        Case PRClientTfsReceiptInfo.PRTFSRECEIPT_RESPONSECODE.PRTFSRECEIPT_RESPONSECODE_ACCEPTED
                            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Accepted

                        Case PRClientTfsReceiptInfo.PRTFSRECEIPT_RESPONSECODE.PRTFSRECEIPT_RESPONSECODE_REFUNDED
                            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Refunded

                        Case Else
                            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Refused
                    End Select

                    ' The numeric transaction reference from the reply is assigned directly to
                    ' TransactionReference.
                    transactionInfo.TransactionReference = tfsRefundData.lTransactionReference
                    transactionInfo.ReferenceText1 = tfsRefundData.strUserRefText1
                    transactionInfo.ReferenceText2 = tfsRefundData.strUserRefText2

                    returnCode = MethodReturnCodes.MethodReturnCode.Successful
                End If

                ' Per-call logout only runs after a successful login, as in the other methods.
                If Not _maintainConnection Then
                    connectionLogin.Logout()
                End If
            End If

            If Not _maintainConnection Then
                session.StopClient()
            ElseIf returnCode = MethodReturnCodes.MethodReturnCode.CriticalError Then
                'Client logout
                LogoutClient(False)
            End If

            ' The end node records the transactionInfo as filled from the form lookup, together
            ' with the final code.
            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "TaxFreeFormNumberInfo", transactionInfo, _errorInfo, returnCode)
        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Sends a tax-free confirmation for the form in transactionInfo, either a cancel or a refund
    ''' depending on confirmType. Only the return code reports the outcome, because nothing is
    ''' copied back into transactionInfo.
    ''' </summary>
    Public Function TaxFreeConfirmation(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal ownerClientid As String,
                                      ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByVal confirmType As ConfirmationType) _
        As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.TaxFreeConfirmation

        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError
        Dim continueProcess As Boolean
        Dim connectionLogin As PRClientLogin
        Dim prClientParameters As Library.PrClient.PRClientParms

        ' ownerClientid is required because it is sent as the confirmation's client name.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or ownerClientid Is Nothing Then
            Log(LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            Log(LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection And Not _loggedIn Then
            Log(LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
        Else
            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "TaxFreeConfirmation", transactionInfo, _errorInfo, returnCode)
            continueProcess = False
            Dim tfsConfirmation As PRClientTfsConfirm
            Dim session As PRClientSession = New Library.PrClient.PRClientSession()
            connectionLogin = New PRClientLogin()


            If Not _maintainConnection Then
                prClientParameters = GetPrClientParametersObject(connectionInfo)

                If prClientParameters Is Nothing Then
                    Log(LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf session.StartClient(prClientParameters, False, False, "en-IE") Then
                    Log(LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                Else
                    connectionLogin.Session = session

                    ' An empty password selects _securePass for the per-call login.
                    If password.Length > 0 Then
                        returnCode = InternalLogin(connectionLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = InternalLogin(connectionLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCodes.MethodReturnCode.Successful Then
                        continueProcess = True
                    End If
                End If
            Else
                session = _session
                continueProcess = True
            End If

            If continueProcess Then

                tfsConfirmation = New Library.PrClient.PRClientTfsConfirm()
                tfsConfirmation.Session = session

                ' Only ConfirmationType.Cancel sends a cancel. Every other value, including any
                ' added later, sends a refund confirmation.
                Select Case confirmType
                    Case ConfirmationType.Cancel
                        tfsConfirmation.lConfirmType = PRClientTfsConfirm.PRTFSCONFIRM_CONFIRMTYPE.PRTFSCONFIRM_CONFIRMTYPE_CANCEL

                    Case Else
                        tfsConfirmation.lConfirmType = PRClientTfsConfirm.PRTFSCONFIRM_CONFIRMTYPE.PRTFSCONFIRM_CONFIRMTYPE_REFUND
                End Select

                ' The tax-free merchant, client, provider and form number must already be in
                ' transactionInfo, for example from TaxFreeFormNumberInfo.
                tfsConfirmation.strTfMerchantName = transactionInfo.TaxfreeMerchantId
                tfsConfirmation.strTfClientName = transactionInfo.TaxfreeClientId
                tfsConfirmation.lServiceProvider = transactionInfo.TaxFreeProvidedBy
                tfsConfirmation.strFormNumber = transactionInfo.TaxFreeFormNumber
                tfsConfirmation.strClientName = ownerClientid


                ' ConfirmTransaction returns True on failure. The error mapping matches the other
                ' tax-free requests.
                If tfsConfirmation.ConfirmTransaction() Then
                    Log(LogFileSeverity.Error, TextUtils.Concatenate("Taxfree confirmation request failed [", tfsConfirmation.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""), tfsConfirmation.lErrorCode, _errorInfo, -1)
                    If (PayRouterErrors.ConvertErrorCode(tfsConfirmation.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError) Then
                        returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                    Else
                        returnCode = MethodReturnCodes.MethodReturnCode.CriticalError
                    End If
                Else
                    ' Success is reported only through the return code. No reply fields are read.
                    returnCode = MethodReturnCodes.MethodReturnCode.Successful
                End If

                If Not _maintainConnection Then
                    connectionLogin.Logout()
                End If
            End If

            ' Teardown follows the same rule: stop a per-call session, or log out a maintained
            ' client only on CriticalError.
            If Not _maintainConnection Then
                session.StopClient()
            ElseIf returnCode = MethodReturnCodes.MethodReturnCode.CriticalError Then
                'Client logout
                LogoutClient(False)
            End If

            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "TaxFreeConfirmation", transactionInfo, _errorInfo, returnCode)
        End If
        Return returnCode
    End Function

    ''' <summary>
    ''' Gets a cashback amount entered on the terminal
    ''' </summary>
    ''' <param name="merchantid">Merchant login id</param>
    ''' <param name="clientid">Client id</param>
    ''' <param name="password">Client Password</param>
    ''' <param name="connectionInfo">Terminal Connection Info</param>
    ''' <param name="transactionInfo">Transaction Info</param>
    ''' <returns>Method Return Code:
    ''' MethodReturnCode.Successful - Success
    ''' MethodReturnCode.TransactionError - Transaction error, do not bypass
    ''' MethodReturnCode.CriticalError - Critical Error, do not bypass</returns>
    Public Function GetCashbackOnTerminal(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal minimumLength As Integer, ByVal maximumLength As Integer, ByVal maximumValue As Integer, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GetCashbackOnTerminal
        ' Errors before the PED read leave this initial CriticalError. A login failure returns the
        ' login's code, and a connection failure returns TransactionError.
        Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError
        Dim continueProcess As Boolean
        Dim session As PRClientSession
        Dim connectionLogin As PRClientLogin
        Dim prClientParameters As Library.PrClient.PRClientParms
        Dim pedData As PRClientGetDataFromPed

        ' Only the three login strings are null-checked here. transactionInfo is first used after
        ' a successful PED read.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Then
            Log(LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            Log(LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection And Not _loggedIn Then
            Log(LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
        Else
            ' This method logs only method return codes to the XML log, not transaction info
            ' nodes, at both start and end.
            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "GetCashbackOnTerminal", returnCode)
            continueProcess = False
            session = New PRClientSession()
            connectionLogin = New PRClientLogin()

            If Not _maintainConnection Then
                prClientParameters = GetPrClientParametersObject(connectionInfo)

                If prClientParameters Is Nothing Then
                    Log(LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf session.StartClient(prClientParameters, False, False, "en-IE") Then
                    Log(LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    returnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                Else
                    connectionLogin.Session = session
                    ' The password is passed as given, with no _securePass fallback for an empty
                    ' value as in the other methods.
                    returnCode = InternalLogin(connectionLogin, merchantid, clientid, password, connectionInfo)

                    If returnCode = MethodReturnCodes.MethodReturnCode.Successful Then
                        continueProcess = True
                    End If
                End If
            Else
                session = _session
                continueProcess = True
            End If

            If continueProcess Then
                ' The PED data reader is bound to the chosen session through its constructor
                ' rather than a Session property.
                pedData = New PRClientGetDataFromPed(session)

                ' GetCashback returns True on failure. Here a failure is not downgraded to
                ' TransactionError: it is CriticalError, and with a maintained connection that
                ' logs the client out.
                If pedData.GetCashback(minimumLength, maximumLength, maximumValue) Then
                    Log(LogFileSeverity.Error, "Failed getting Cashback from ped", 0, _errorInfo, -1)
                    returnCode = MethodReturnCodes.MethodReturnCode.CriticalError
                Else
                    ' A positive amount marks the transaction as cashback and stores the PED's raw
                    ' string. For example, "250" sets CashAmount to "250". A reply of "0" leaves
                    ' transactionInfo unchanged.
                    If TextUtils.ConvertToInt(pedData.ReadData) > 0 Then
                        transactionInfo.TransType = TransactionInfo.TransactionType.ShowCashBack
                        transactionInfo.CashAmount = pedData.ReadData
                    End If

                    ' Successful is returned whether or not a cashback amount was entered, so
                    ' callers check TransType or CashAmount to tell the two apart.
                    returnCode = MethodReturnCodes.MethodReturnCode.Successful
                End If

                If Not _maintainConnection Then
                    connectionLogin.Logout()
                End If
            End If

            ' Because a failed PED read is CriticalError, in maintained mode it ends the shared
            ' client's login through LogoutClient(False).
            If Not _maintainConnection Then
                session.StopClient()
            ElseIf returnCode = MethodReturnCodes.MethodReturnCode.CriticalError Then
                'Client logout
                LogoutClient(False)
            End If

            ' The end node records only the final return code, not the cashback amount.
            If _logXmlTransaction Then _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "GetCashbackOnTerminal", returnCode)
        End If

        Return returnCode
    End Function

#End Region

End Class
