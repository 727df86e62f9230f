' Implements the receipt lookup and the pre-auth status query for the PayRouter transaction
' processor, and copies the service's answer into the caller's TransactionInfo. Both methods run
' the same way: check the arguments, write a start XML node if logging is on, obtain a session,
' make one service call, translate the result, then release resources. In per-call mode each
' method starts its own client session and logs in. In kept-open mode both borrow the shared
' _session, which requires an earlier login that set _loggedIn. An unrecoverable comms error
' returns GeneralError, which callers treat as the signal to reverse; any other service error
' returns Fail.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports System.Security

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

#Region "Receipt Info"

    ''' <summary>
    ''' Looks up a stored transaction by owning client, transaction reference, unique client
    ''' reference, unique id and merchant reference, and fills transactionInfo from the reply.
    ''' Returns Success when the service answers with zero. Fail covers a failed connect and
    ''' ordinary service errors. GeneralError covers bad arguments and unrecoverable comms errors. A
    ''' failed login returns whatever InternalLogin returned.
    ''' </summary>
    Public Function ReceiptInfo(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal owningClient As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef currencyInfo As CurrencyInfo, ByVal validateCurrencies As Boolean) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ReceiptInfo

        ' Starts as GeneralError so any exit before a real outcome is set, including argument
        ' rejection, reports a general failure.
        Dim returnCode As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.GeneralError
        ' Holds the per-call session only while it still needs stopping. The Catch block uses it
        ' to stop a client that an exception left running.
        Dim clientToStop As PrClient.PRClientSession = Nothing
        ' Holds the login only while it still needs logging out, for the same cleanup in the Catch
        ' block.
        Dim loginToClose As PrClient.PRClientLogin = Nothing

        Try

            ' Check passed parameters
            If (merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or owningClient Is Nothing) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            ElseIf (merchantid.Length = 0) Then
                'Allow blank passwords for EFT ISO pre telium transaction integrations. Telium uses CMS for password encyption,
                'with all requests now being sent through a common terminal (CompanyX) whilst the customer provides their client/merchant number in the request
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
            ElseIf Me._maintainConnection = True And Me._loggedIn = False Then
                ' Kept-open mode relies on the shared _session being logged in. Without that login
                ' there is no session to borrow, so the call is refused here with GeneralError.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
            Else

                ' The start node records transactionInfo as it came in, with returnCode still
                ' GeneralError at this point.
                If Me._logXmlTransaction = True Then
                    Me._xmlTransactionInfoParameters.AddTransactionInfoNode(Me._pathAndFileNameStart, "ReceiptInfo", transactionInfo, Me._errorInfo, returnCode)
                End If

                Dim PayRouterOpen As Boolean = False

                ' A fresh session is created on both paths. Kept-open mode discards it below in
                ' favour of the shared one.
                Dim prClientSession As PrClient.PRClientSession = New PrClient.PRClientSession

                Dim prClientLogin As PrClient.PRClientLogin = New PrClient.PRClientLogin

                ' Per-call mode: build the client parameters from connectionInfo, start a session
                ' with the culture name "en-IE", then log in on it.
                If Me._maintainConnection = False Then

                    Dim prClientParameters As PrClient.PRClientParms = GetPrClientParametersObject(connectionInfo)
                    If prClientParameters Is Nothing Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
                    ElseIf prClientSession.StartClient(prClientParameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                        ' Only a failed StartClient gives Fail. A Nothing parameters object leaves
                        ' returnCode at GeneralError.
                        returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.Fail
                    Else

                        prClientLogin.Session = prClientSession
                        ' Recorded here, once StartClient has succeeded, so the Catch block stops
                        ' this session only if it was really started.
                        clientToStop = prClientSession

                        'Code change to login with secure password or plain text password. Validating password length. Moving block of code from Login function to here 
                        If (password.Length > 0) Then
                            'Attempt to login to PayRouter service
                            returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                        Else
                            'Attempt to login to PayRouter service
                            returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, Me._securePass, connectionInfo)
                        End If

                        ' An empty password makes the login above use the stored _securePass
                        ' instead. On any non-Success result PayRouterOpen stays False, so the
                        ' lookup is skipped and that login result is returned.
                        If (returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.Success) Then
                            PayRouterOpen = True
                            ' Only a successful login is marked for logout in the Catch block.
                            loginToClose = prClientLogin
                        End If
                    End If

                Else

                    ' In kept-open mode the freshly created session is replaced by the shared
                    ' one, and prClientLogin is never used on this path.
                    prClientSession = Me._session
                    PayRouterOpen = True
                End If

                ' Reached in kept-open mode, or in per-call mode after a successful login.
                ' Otherwise the code goes straight to resource release.
                If PayRouterOpen = True Then

                    'then retrieve data
                    Dim RequestData As PrClient.PRClientTransInfo = New PrClient.PRClientTransInfo
                    ' RequestData carries the unique id out and is filled with the transaction's
                    ' details on return. ReceiptClient carries the error code and message.
                    Dim ReceiptClient As PrClient.PRClientReceiptInfo = New PrClient.PRClientReceiptInfo

                    ReceiptClient.Session = prClientSession

                    ' The unique id travels inside RequestData. The references are passed as
                    ' separate arguments, with MerchantReferenceNumber converted to a Long by
                    ' TextUtils.ConvertToLong.
                    RequestData.TransactionUniqueId = transactionInfo.TransactionUniqueId
                    Dim lRetVal As Integer = ReceiptClient.ReceiptInfo(owningClient, transactionInfo.TransactionReference, transactionInfo.UniqueClientReference, RequestData, TextUtils.ConvertToLong(transactionInfo.MerchantReferenceNumber))
                    ' Any non-zero result counts as failure. ReceiptClient's own error code and
                    ' message are logged, not lRetVal.
                    If (lRetVal <> 0) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, ReceiptClient.strErrorMessage, ReceiptClient.lErrorCode, _errorInfo, -1)
                        ' Only unrecoverable comms errors set GeneralError, which the caller
                        ' reads as a signal to reverse; every other service error becomes
                        ' Fail, so the two outcomes must stay distinct.
                        If PayRouterErrors.ConvertErrorCode(ReceiptClient.lErrorCode) = PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                            'return code 1 will trigger the client to initiate a reversal
                            returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.GeneralError
                        Else
                            returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.Fail
                        End If
                    Else
                        'Transaction has been found or is still snowploughing

                        'Process return data

                        Select Case RequestData.lTransactionMode
                            ' Only mail order is recognised. Every other mode, phone and ecommerce
                            ' included, is reported back as Normal.
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_MAIL_ORDER
                                transactionInfo.TransMode = Zenvito.Library.TransactionData.TransactionInfo.TransactionMode.MailOrder
                            Case Else
                                transactionInfo.TransMode = Zenvito.Library.TransactionData.TransactionInfo.TransactionMode.Normal
                        End Select

                        ' Data entry values other than the four listed become None.
                        Select Case RequestData.lDataEntry
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_SWIPED
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.Swiped
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_EMV
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.EMV
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_CONTACTLESS
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.Contactless
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_KEYED
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.Keyed
                            Case Else : transactionInfo.DataEntry = TransactionInfo.DataEntryType.None
                        End Select

                        ' The service's transaction type is mapped one to one onto the
                        ' TransactionInfo types. Any type not listed falls through to CardCheck.
                        Select Case RequestData.lTransactionType
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_PREAUTH
                                transactionInfo.TransType = TransactionInfo.TransactionType.Preauth
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_SALE
                                transactionInfo.TransType = TransactionInfo.TransactionType.Purchase
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_REFUND
                                ' The service's plain refund type is reported as MoneySend, and
                                ' its repeat refund below as StoredCredentialMoneySend.
                                transactionInfo.TransType = TransactionInfo.TransactionType.MoneySend
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_VOID
                                transactionInfo.TransType = TransactionInfo.TransactionType.Void
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_COMPLETION
                                transactionInfo.TransType = TransactionInfo.TransactionType.Completion
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_CREDIT_RECEIPT_VOUCHER
                                transactionInfo.TransType = TransactionInfo.TransactionType.CreditReceiptVoucher
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_REFUND_REFERENCED
                                transactionInfo.TransType = TransactionInfo.TransactionType.ReferencedRefund
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_REPEAT_AUTH
                                transactionInfo.TransType = TransactionInfo.TransactionType.StoredCredentialAuth
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_REPEAT_SALE
                                transactionInfo.TransType = TransactionInfo.TransactionType.StoredCredentialSale
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_REPEAT_REFUND
                                transactionInfo.TransType = TransactionInfo.TransactionType.StoredCredentialMoneySend
                            Case Else
                                transactionInfo.TransType = TransactionInfo.TransactionType.CardCheck

                        End Select

                        ' Terminal and fallback authorisation both map to Manual. Any source not
                        ' listed, including unknown values, is treated as Online.
                        Select Case RequestData.lAuthSource
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AUTHSOURCE_OFFLINE
                                transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.Offline
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AUTHSOURCE_TERMINAL,
                                 PrClient.PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AUTHSOURCE_FALLBACK
                                transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.Manual
                            Case Else
                                transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.Online
                        End Select

                        ' The cancelled flag takes priority, so a cancelled transaction reports
                        ' Cancelled whatever its response code says.
                        If RequestData.bTransactionCancelled = True Then
                            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled
                        Else
                            Select Case RequestData.lResponseCode
                                ' An offline referral counts as Successful alongside an accepted
                                ' response. Codes not listed leave the state as None.
                                Case PrClient.PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RESPONSECODE_ACCEPTED,
                                     PrClient.PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RESPONSECODE_OFFLINE_REFERRAL
                                    transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Successful
                                Case PrClient.PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RESPONSECODE_DECLINED
                                    transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Declined
                                Case PrClient.PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RESPONSECODE_SYS_FAILURE
                                    transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.SystemFailure
                                Case PrClient.PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RESPONSECODE_COMMS_FAILURE
                                    transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.CommsFailure
                                Case Else
                                    transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.None
                            End Select
                        End If

                        ' CardNumber is set from strPan again further down, and ObscuredCardNumber
                        ' receives the same value.
                        transactionInfo.CardNumber = RequestData.strPan

                        ' A four-character date has its two halves swapped, so "2512" becomes
                        ' "1225". Any other length, empty included, stores an empty string.
                        If RequestData.strExpiryDate.Length = 4 Then
                            transactionInfo.ExpiryDate = RequestData.strExpiryDate.Substring(2, 2) _
                            + RequestData.strExpiryDate.Substring(0, 2)
                        Else
                            transactionInfo.ExpiryDate = ""
                        End If

                        ' Same swap as the expiry date, so "0321" becomes "2103". Any other length
                        ' gives an empty StartDate.
                        If RequestData.strStartDate.Length = 4 Then
                            transactionInfo.StartDate = RequestData.strStartDate.Substring(2, 2) _
                           + RequestData.strStartDate.Substring(0, 2)
                        Else
                            transactionInfo.StartDate = ""
                        End If

                        transactionInfo.IssueNumber = RequestData.strIssueNo
                        transactionInfo.PostalCode = RequestData.strPostalCode
                        transactionInfo.AddressDigits = RequestData.strAddressDigits

                        transactionInfo.ReferenceText1 = RequestData.strUserRef1
                        transactionInfo.ReferenceText2 = RequestData.strUserRef2
                        transactionInfo.ReferenceText3 = RequestData.strUserRef3
                        transactionInfo.ReferenceText4 = RequestData.strUserRef4

                        transactionInfo.AuthorisationCode = RequestData.strAuthCode
                        transactionInfo.AuthorisationMessage = RequestData.strMessage
                        ' CardScheme is a parameterised property. The scheme text is stored under
                        ' the False index.
                        transactionInfo.CardScheme(False) = RequestData.strScheme
                        transactionInfo.MerchantNumber = RequestData.strMerchantNo
                        transactionInfo.TerminalId = RequestData.strTerminalID
                        transactionInfo.TransactionDate = RequestData.strTransactionDate
                        transactionInfo.TransactionTime = RequestData.strTransactionTime
                        transactionInfo.GratuityAmount = RequestData.strGratuity
                        transactionInfo.ReferralPhoneNumber = RequestData.strRefTelNo

                        transactionInfo.ObscuredCardNumber = RequestData.strPan
                        transactionInfo.TransactionDate = RequestData.strTransactionDate
                        transactionInfo.TransactionTime = RequestData.strTransactionTime
                        transactionInfo.Token = RequestData.strToken
                        transactionInfo.CardNumber = RequestData.strPan
                        transactionInfo.EmvApplicationIdentifier = RequestData.strEmvApplicationIdentifier
                        transactionInfo.EmvApplicationLabel = RequestData.strEmvApplicationLabel
                        transactionInfo.EmvPreferredApplicationLabel = RequestData.strEmvPreferredApplicationLabel
                        transactionInfo.EmvTransactionCryptogram = RequestData.strEmvTransCryptogram
                        transactionInfo.EmvTvr = RequestData.strEmvTvr
                        transactionInfo.EmvPanSequenceNumber = RequestData.strEmvPanSequenceNo
                        transactionInfo.ContactlessAvailableOfflineSpend = RequestData.strAvailableOfflineSpend
                        ' The reference returned by the service replaces the one that was sent in
                        ' the lookup.
                        transactionInfo.TransactionReference = RequestData.lTransRefNo
                        transactionInfo.CardHolderName = RequestData.strCardHolderName
                        transactionInfo.MerchantReferenceNumber = RequestData.MerchantReferenceNumber
                        transactionInfo.RegistrationNumber = RequestData.strRegistrationNo

                        ' Only the first colon-separated field is used. "12345:ABC" sets
                        ' OdometerReading from "12345". A string with no colon is used whole,
                        ' because Split returns a one-element array.
                        Dim FuelExtraItems() As String = RequestData.strExtraFuelInfo.Split(":")
                        ' Split on a non-null string always returns at least one element, so this
                        ' passes whenever strExtraFuelInfo is set.
                        If FuelExtraItems IsNot Nothing AndAlso FuelExtraItems.Length >= 1 Then
                            transactionInfo.OdometerReading = TextUtils.ConvertToInt(FuelExtraItems(0))
                        End If

                        transactionInfo.DonationAmount = RequestData.DonationAmount

                        ' Receipt printing rules are copied after the basic fields and before the
                        ' fuel product handling.
                        StoreReceiptPrintingRules(transactionInfo, RequestData)

                        ' Fuel product details are parsed only when the service returned a
                        ' non-empty product string. The session is passed along with it.
                        If (RequestData.strPetrolProductInfo.Length > 0) Then
                            SetFuelProductInfoFromReceiptInfo(transactionInfo, prClientSession, RequestData.strPetrolProductInfo)
                        End If

                        ' Checked after the product info is filled in, so products found in this
                        ' reply mark the card as a fleet card. The classification is never set to
                        ' anything else here.
                        If transactionInfo.FuelProductInfo.TransactionProductCount > 0 Then
                            transactionInfo.CardClassification = TransactionInfo.CardClass.FleetCard
                        End If


                        ' The plain and encrypted variants of CVM and PIN map to the same
                        ' verification method. Anything not listed becomes None.
                        Select Case RequestData.lCustomerVerification
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CUSTVERIFICATION_CVM, PrClient.PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CUSTVERIFICATION_CVM_ENCRYPTED
                                transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CardValidationMethod
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CUSTVERIFICATION_PIN, PrClient.PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CUSTVERIFICATION_PIN_ENCRYPTED
                                transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.PIN
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CUSTVERIFICATION_NOVERIFICATION
                                transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.NoVerification
                            Case PrClient.PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CUSTVERIFICATION_SIG
                                transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.Signature
                            Case Else
                                transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.None
                        End Select

                        ' The feature flags are copied first because the DeliveryNote test below
                        ' reads them back from transactionInfo.
                        transactionInfo.TransactionPRN = RequestData.TransPRN
                        transactionInfo.TransactionFeaturess = RequestData.TransactionFeatures
                        ' DeliveryNote is only ever set to True here. A True already held by the
                        ' caller is never cleared.
                        If transactionInfo.IsTransactionFeaturesEnabled(TransactionInfo.TransactionFeatures.DeliveryNote) Then transactionInfo.DeliveryNote = True

                        ' When lDccStatus is anything but NOTPROCESSED, the code reports the base
                        ' ISO currency and sale and cash amounts. NOTPROCESSED takes the branch
                        ' that reports the DCC currency and amount and records the DCC details.
                        If RequestData.lDccStatus <> PrClient.PRClientTransInfo.PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCCSTATUS_NOTPROCESSED Then
                            ' ProcessCurrencyList receives the currency code and exponent combined
                            ' by TextUtils.Concatenate, together with the currency tables and the
                            ' validateCurrencies flag.
                            Me.ProcessCurrencyList(TextUtils.Concatenate(RequestData.strISOCode, RequestData.lCurrencyExponent), currencyInfo, transactionInfo, validateCurrencies)
                            transactionInfo.CurrencyCode = RequestData.strISOCode
                            transactionInfo.TransactionAmount = RequestData.strSaleAmount
                            transactionInfo.CashAmount = RequestData.strCashAmount
                        Else
                            ' This branch reports the DCC currency and amount as the transaction's
                            ' own. The base ISO code, sale amount and exchange rate are kept as
                            ' DCC details by the two calls below.
                            Me.ProcessCurrencyList(TextUtils.Concatenate(RequestData.strDccCurrCode, RequestData.lDccCurrencyExponent), currencyInfo, transactionInfo, validateCurrencies)
                            transactionInfo.CurrencyCode = RequestData.strDccCurrCode
                            transactionInfo.TransactionAmount = RequestData.strDccAmount
                            transactionInfo.DccAllowed = True
                            transactionInfo.DccAccepted = True
                            ' Blank strings fill the unused positions. Exponent, rate source,
                            ' timestamp, display options, decimals and markup text all come
                            ' straight from the reply.
                            transactionInfo.AddDccInformation(RequestData.strExchangeRate, "", RequestData.strDccTrailor, RequestData.strISOCode, "", RequestData.lCurrencyExponent,
                                                              RequestData.strForeignSourceTimestamp, RequestData.strRateSource, RequestData.lDccDisplayOptions, RequestData.lExchangeRateDisplayDecimals, RequestData.strMarkupTrailerText)
                            ' The DCC margin is passed here. The two blank arguments carry no data
                            ' from this reply.
                            transactionInfo.SetDccValues(RequestData.strISOCode, RequestData.strExchangeRate, RequestData.strSaleAmount, RequestData.lCurrencyExponent,
                                                         "", RequestData.DccMargin, "")
                        End If

                        ' Success is set only after every field has been copied, so an exception
                        ' part-way through leaves GeneralError from the default.
                        returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.Success
                    End If

                    'Disconnect and release resources

                    If Me._maintainConnection = False Then
                        'Attempt to logout
                        loginToClose = Nothing
                        ' loginToClose is cleared before Logout, so if Logout throws, the Catch
                        ' block does not try to log out a second time.
                        prClientLogin.Logout()
                    End If

                End If

                'Disconnect and release resources
                If Me._maintainConnection = False Then
                    ' Runs in per-call mode whichever branch was taken above. Clearing
                    ' clientToStop first keeps the Catch block from stopping the session twice if
                    ' StopClient throws.
                    clientToStop = Nothing
                    prClientSession.StopClient()
                Else
                    ' Unrecoverable comms errors set returnCode to GeneralError, so on a
                    ' kept-open connection the shared session is also logged out. The next
                    ' call then fails the _loggedIn check until the caller logs in again.
                    If returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.GeneralError Then
                        ' LogoutClient(False) acts on the shared connection that later calls
                        ' depend on, not on this call's objects.
                        Me.LogoutClient(False)
                    End If
                End If
            End If
            ' The end node is written with the final returnCode. It is skipped when an exception
            ' reaches the Catch block.
            If Me._logXmlTransaction = True Then
                Me._xmlTransactionInfoParameters.AddTransactionInfoNode(Me._pathAndFileNameEnd, "ReceiptInfo", transactionInfo, Me._errorInfo, returnCode)
            End If

        Catch ex As Exception

            ' Exceptions go to a new ErrorInfo rather than _errorInfo. The closing XML node
            ' is skipped, a per-call client still open is logged out and stopped, and
            ' returnCode keeps the last value it had.
            ApplicationLog.LogException(ex, 0, New Zenvito.Library.Common.ErrorInfo, -1)
            ' Cleanup has its own Try, so a failure while logging out or stopping is logged and
            ' never escapes ReceiptInfo.
            Try
                ' Logout runs before StopClient because the login depends on the session it was
                ' given.
                If loginToClose IsNot Nothing Then loginToClose.Logout()
                If clientToStop IsNot Nothing Then clientToStop.StopClient()
            Catch cleanupEx As Exception
                ApplicationLog.LogException(cleanupEx, 0, New Zenvito.Library.Common.ErrorInfo, -1)
            End Try

        End Try

        ' After an exception this is whatever returnCode held when the exception was raised.
        Return returnCode
    End Function

#End Region

#Region "Request Preauth Status"

    ''' <summary>
    ''' This functions checks the PayRouter to determine a state of play for an re-auth (PreAuth) transaction.
    ''' </summary>
    ''' <param name="merchantid">Merchant number</param>
    ''' <param name="clientid">Terminal device ID</param>
    ''' <param name="password">terminal Password</param>
    ''' <param name="connectionInfo">Reference to a ConnectionInfo object, containing details of the comms link parameters for the connection</param>
    ''' <param name="transactionInfo">TransactionInfo to populate.</param>
    ''' <param name="currencyInfo">Currency lookup tables</param>
    ''' <param name="validateCurrencies">Determines if a currency is valid before processing</param>
    ''' <returns>MethodReturnCode values</returns>
    Public Function PreAuthStatus(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, _
                                  ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, _
                                  ByRef currencyInfo As CurrencyInfo, ByVal validateCurrencies As Boolean, ByRef dccNotAvailable As Boolean) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.PreAuthStatus
        ' GeneralError is the default for rejected arguments and for any early exit, matching
        ' ReceiptInfo.
        Dim returnCode As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.GeneralError

        Try

            ' Check passed parameters
            If (merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing) Then
                ' owningClient is not part of this method, so only the four values used here are
                ' checked for Nothing.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            ElseIf (merchantid.Length = 0) Then
                'Allow blank passwords for EFT ISO pre telium transaction integrations. Telium uses CMS for password encyption,
                'with all requests now being sent through a common terminal (CompanyX) whilst the customer provides their client/merchant number in the request
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
            ElseIf Me._maintainConnection = True And Me._loggedIn = False Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
            Else

                If Me._logXmlTransaction = True Then
                    ' Logged under the name "PreauthStatus", with returnCode still GeneralError in
                    ' the start node.
                    Me._xmlTransactionInfoParameters.AddTransactionInfoNode(Me._pathAndFileNameStart, "PreauthStatus", transactionInfo, Me._errorInfo, returnCode)
                End If

                Dim PayRouterOpen As Boolean = False

                Dim prClientSession As PrClient.PRClientSession = New PrClient.PRClientSession

                Dim prClientLogin As PrClient.PRClientLogin = New PrClient.PRClientLogin

                ' These values are filled only from a DCC extra-data string with at least seven
                ' fields. Otherwise AddDccInformation and SetDccValues receive the empty strings
                ' and zeros set here.
                Dim accountToken As String = ""
                Dim dccExchangeRateSource As String = ""
                Dim dccRateSourceTimeStamp As String = ""
                Dim dccDisplayOptions As Integer
                Dim dccExchangeRateDecimals As Integer
                Dim dccExchangeRateMarkupText As String = ""

                ' Per-call mode logs in with the password exactly as given. Unlike ReceiptInfo, an
                ' empty password does not fall back to _securePass.
                If Me._maintainConnection = False Then

                    Dim prClientParameters As PrClient.PRClientParms = GetPrClientParametersObject(connectionInfo)
                    If prClientParameters Is Nothing Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
                    ElseIf prClientSession.StartClient(prClientParameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                        returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.Fail
                    Else

                        ' This path does not track the session or login for the Catch block, so an
                        ' exception after this point leaves them open.
                        prClientLogin.Session = prClientSession

                        'Attempt to login to PayRouter service
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                        ' A failed login leaves PayRouterOpen False. InternalLogin's code is
                        ' returned and the session is still stopped below.
                        If (returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.Success) Then
                            PayRouterOpen = True
                        End If
                    End If

                Else

                    ' In kept-open mode the freshly created session is replaced by the shared
                    ' one, and prClientLogin stays unused.
                    prClientSession = Me._session
                    PayRouterOpen = True
                End If

                ' The request below is built from the caller's transactionInfo rather than from a
                ' stored lookup key as in ReceiptInfo.
                If PayRouterOpen = True Then

                    'then retreive data
                    Dim RequestData As PrClient.PRClientTransInfo = New PrClient.PRClientTransInfo
                    Dim PreAuthInfo As PrClient.PRClientPreAuthInfo = New PrClient.PRClientPreAuthInfo

                    PreAuthInfo.Session = prClientSession

                    ' The PAN is sent for None and Keyed entry, and for EMV only on fleet cards.
                    ' Contactless and Swiped send no PAN.
                    Select Case transactionInfo.DataEntry
                        Case TransactionInfo.DataEntryType.None
                            RequestData.lDataEntry = PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_NOT_GIVEN
                            RequestData.strPan = transactionInfo.CardNumber
                        Case TransactionInfo.DataEntryType.Keyed
                            RequestData.lDataEntry = PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_KEYED
                            RequestData.strPan = transactionInfo.CardNumber
                        ' Swiped has an empty Case body, so lDataEntry and strPan keep whatever a
                        ' new PRClientTransInfo holds.
                        Case TransactionInfo.DataEntryType.Swiped
                        Case TransactionInfo.DataEntryType.EMV
                            RequestData.lDataEntry = PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_EMV
                            ' A non-fleet EMV card goes without its PAN. A fleet card classified
                            ' earlier, for example by ReceiptInfo, sends it.
                            If transactionInfo.CardClassification = TransactionInfo.CardClass.FleetCard Then
                                RequestData.strPan = transactionInfo.CardNumber
                            Else
                                'dont send pan
                            End If

                        ' Contactless sets only the entry mode and never the PAN.
                        Case TransactionInfo.DataEntryType.Contactless
                            RequestData.lDataEntry = PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_CONTACTLESS
                    End Select

                    ' Currency and amount are copied as given. The response handling below reads
                    ' the amount back from this same RequestData object.
                    RequestData.strISOCode = transactionInfo.CurrencyCode
                    RequestData.strSaleAmount = transactionInfo.TransactionAmount
                    ' Only Preauth and Purchase set a type. Any other TransType leaves
                    ' lTransactionType at its default.
                    Select Case transactionInfo.TransType
                        Case TransactionInfo.TransactionType.Preauth : RequestData.lTransactionType = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_PREAUTH
                        Case TransactionInfo.TransactionType.Purchase : RequestData.lTransactionType = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_SALE
                    End Select

                    ' Unknown and any unlisted mode leave lTransactionMode at its default.
                    Select Case transactionInfo.TransMode
                        Case TransactionInfo.TransactionMode.Normal : RequestData.lTransactionMode = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_NORMAL
                        Case TransactionInfo.TransactionMode.MailOrder : RequestData.lTransactionMode = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_MAIL_ORDER
                        Case TransactionInfo.TransactionMode.Phone : RequestData.lTransactionMode = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_PHONE
                        Case TransactionInfo.TransactionMode.Ecommerce : RequestData.lTransactionMode = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_ECOMMERCE
                        Case TransactionInfo.TransactionMode.Unknown
                            'nothing
                    End Select

                    ' The merchant reference, PRN and track data are sent unchanged, so an empty
                    ' value in transactionInfo is sent as empty.
                    RequestData.MerchantReferenceNumber = transactionInfo.MerchantReferenceNumber
                    RequestData.TransPRN = transactionInfo.TransactionPRN
                    RequestData.strTrack2Data = transactionInfo.TrackData


                    ' The request object goes in. Reply fields are read back from PreAuthInfo, and
                    ' error details from its lErrorCode and strErrorMessage.
                    Dim lRetVal As Integer = PreAuthInfo.PreAuthInfo(RequestData)
                    If (lRetVal <> 0) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, PreAuthInfo.strErrorMessage, PreAuthInfo.lErrorCode, _errorInfo, -1)
                        ' we need to check if this is a recoverable error, if not we need to set 
                        If PayRouterErrors.ConvertErrorCode(PreAuthInfo.lErrorCode) = PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                            'return code 1 will trigger the client to initiate a reversal
                            returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.GeneralError
                        Else
                            returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.Fail
                        End If
                    Else
                        'Transaction has been found or is still snowploughing

                        'Process return data

                        Select Case PreAuthInfo.lDataEntry
                            ' The caller's DataEntry is overwritten with the entry mode the
                            ' service reports. Any mode other than EMV, contactless or keyed
                            ' becomes None, including swiped.
                            Case PrClient.PRClientPreAuthInfo.PRPREAUTHINFO_DATAENTRY.PRPREAUTHINFO_DATAENTRY_EMV
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.EMV
                            Case PrClient.PRClientPreAuthInfo.PRPREAUTHINFO_DATAENTRY.PRPREAUTHINFO_DATAENTRY_CONTACTLESS
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.Contactless
                            Case PrClient.PRClientPreAuthInfo.PRPREAUTHINFO_DATAENTRY.PRPREAUTHINFO_DATAENTRY_KEYED
                                transactionInfo.DataEntry = TransactionInfo.DataEntryType.Keyed
                            Case Else : transactionInfo.DataEntry = TransactionInfo.DataEntryType.None
                        End Select

                        ' dccNotAvailable is raised only for Purchase or Preauth with a PRN
                        ' present, and only when the service says it could not process DCC.
                        If ((transactionInfo.TransType = TransactionInfo.TransactionType.Purchase Or transactionInfo.TransType = TransactionInfo.TransactionType.Preauth) And Not String.IsNullOrEmpty(transactionInfo.TransactionPRN)) Then
                            ' dccNotAvailable is only ever set to True here, so the caller's own
                            ' value passes through in every other case.
                            If PreAuthInfo.PreAuthDccError = PrClient.PRClientPreAuthInfo.PRPREAUTHINFO_DCCERROR.PRPREAUTHINFO_DCCERROR_UNABLE_TO_PROCESS Then
                                dccNotAvailable = True
                            End If
                        End If

                        ' Any DCC status other than SUCCESS uses the plain currency and clears no
                        ' DCC flags already on transactionInfo.
                        If Not PreAuthInfo.lDccStatus = PrClient.PRClientPreAuthInfo.PRPREAUTHINFO_DCCSTATUS.PRPREAUTHINFO_DCCSTATUS_SUCCESS Then
                            Me.ProcessCurrencyList(TextUtils.Concatenate(PreAuthInfo.strCurrencyCode, PreAuthInfo.CurrencyExponent), currencyInfo, transactionInfo, validateCurrencies)
                            transactionInfo.CurrencyCode = PreAuthInfo.strCurrencyCode
                            ' The amount is read back from RequestData, which held
                            ' transactionInfo.TransactionAmount when it was sent.
                            transactionInfo.TransactionAmount = RequestData.strSaleAmount
                        Else
                            ' In the DCC branch the currency tables are checked against the DCC
                            ' currency, but CurrencyCode and TransactionAmount still come from the
                            ' base currency and request amount. The DCC amount goes only into
                            ' SetDccValues.
                            Me.ProcessCurrencyList(TextUtils.Concatenate(PreAuthInfo.DccCurrencyCode, PreAuthInfo.CurrencyExponent), currencyInfo, transactionInfo, validateCurrencies)
                            transactionInfo.CurrencyCode = PreAuthInfo.strCurrencyCode
                            transactionInfo.TransactionAmount = RequestData.strSaleAmount
                            transactionInfo.DccAllowed = True
                            transactionInfo.DccAccepted = True

                            ' The extra data is a "~" separated list. Field 0 is the account
                            ' token, fields 2 to 6 fill the rate details, and field 1 is skipped.
                            If (Not String.IsNullOrEmpty(PreAuthInfo.DccExtraData)) Then
                                Dim DccExtraData() As String = PreAuthInfo.DccExtraData.Split("~")
                                ' Fewer than seven fields leaves every extra value at its blank or
                                ' zero default. For example, "tok~x~ts~src~1~4~text" sets the
                                ' token "tok", timestamp "ts", source "src", display options 1,
                                ' decimals 4 and markup text "text".
                                If DccExtraData.Length >= 7 Then
                                    accountToken = DccExtraData(0)
                                    dccRateSourceTimeStamp = DccExtraData(2)
                                    dccExchangeRateSource = DccExtraData(3)
                                    dccDisplayOptions = TextUtils.ConvertToInt(DccExtraData(4))
                                    dccExchangeRateDecimals = TextUtils.ConvertToInt(DccExtraData(5))
                                    dccExchangeRateMarkupText = DccExtraData(6)
                                End If
                            End If
                            ' The exponent arrives as text and is converted with
                            ' TextUtils.ConvertToInt. The DCC trailer and currency code come from
                            ' the reply.
                            transactionInfo.AddDccInformation(PreAuthInfo.strExchangeRate, "", PreAuthInfo.DccTrailer, PreAuthInfo.DccCurrencyCode, "", TextUtils.ConvertToInt(PreAuthInfo.CurrencyExponent), dccRateSourceTimeStamp, dccExchangeRateSource,
                                                              dccDisplayOptions, dccExchangeRateDecimals, dccExchangeRateMarkupText)
                            ' Unlike ReceiptInfo, the DCC trailer and the account token are passed
                            ' here, and the amount is the reply's DccAmount.
                            transactionInfo.SetDccValues(PreAuthInfo.DccCurrencyCode, PreAuthInfo.strExchangeRate, PreAuthInfo.DccAmount, _
                                                         TextUtils.ConvertToInt(PreAuthInfo.CurrencyExponent), PreAuthInfo.DccTrailer, accountToken, "")
                        End If
                        ' Success is set after all fields are copied, so an exception before this
                        ' point keeps the GeneralError default.
                        returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.Success
                    End If

                    'Disconnect and release resources

                    If Me._maintainConnection = False Then
                        'Attempt to logout
                        prClientLogin.Logout()
                    End If


                End If

                'Disconnect and release resources
                If Me._maintainConnection = False Then
                    ' In per-call mode the session is stopped on every branch, including after a
                    ' failed start or login.
                    prClientSession.StopClient()
                Else
                    ' Unrecoverable comms errors set returnCode to GeneralError, so on a
                    ' kept-open connection the shared session is logged out here and later
                    ' calls fail the _loggedIn check until a new login.
                    If returnCode = Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode.GeneralError Then
                        Me.LogoutClient(False)
                    End If
                End If

            End If
            ' The end node records the final returnCode. It is skipped when an exception is
            ' caught.
            If Me._logXmlTransaction = True Then
                Me._xmlTransactionInfoParameters.AddTransactionInfoNode(Me._pathAndFileNameEnd, "PreauthStatus", transactionInfo, Me._errorInfo, returnCode)
            End If

        Catch ex As Exception

            ' Exceptions are logged against a new ErrorInfo rather than _errorInfo. No logout or
            ' StopClient happens here, and no closing XML node is written.
            ApplicationLog.LogException(ex, 0, New Zenvito.Library.Common.ErrorInfo, -1)

        End Try

        ' After an exception this is whatever returnCode held at that point, usually the
        ' GeneralError default.
        Return returnCode
    End Function

#End Region

End Class
