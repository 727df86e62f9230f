' Sends card, voice, tax-free, cancel and confirm requests to the PayRouter gateway and writes
' each outcome back onto the caller's TransactionInfo. The six transaction methods follow one
' sequence: check the arguments, optionally write a start XML node, get a session, send one
' gateway request, tear down, write an end XML node and return a MethodReturnCode. The session is
' either the kept _session, usable only when _maintainConnection is set and _loggedIn is true, or
' one started and logged in just for that call. AuthoriseTransaction fills its request through
' SetAuthorisationRequest, reads the answer through SetAuthorisationResult, and can chain into
' ConfirmTransaction. InOfflineMode only queries the kept session.
Imports System.Runtime.InteropServices
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Common.TextUtils
Imports Zenvito.Library.Common.MethodReturnCodes

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

#Region "Variables..."

    ' Support for xml transaction info logging...

#End Region

#Region "Methods..."

    ''' <summary>
    ''' Saves a tax-free form with the gateway through PRClientTfsSave and, on an OK reply, stores
    ''' the returned form numbers and rendered receipt on transactionInfo. The result is Success for
    ''' an OK or duplicate reply, the local constant for connect and non-fatal gateway failures,
    ''' UnrecoverableCommsError for lost comms, and UnexpectedError for rejected arguments or a
    ''' missing parameters object. A failed login returns whatever InternalLogin reported.
    ''' </summary>
    Public Function AuthoriseTaxfreeTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.AuthoriseTaxfreeTransaction
        ' The value 2 is assigned straight into the MethodReturnCode result. Callers get it for a
        ' failed StartClient and for gateway errors that ConvertErrorCode does not class as
        ' unrecoverable.
        Const RET_VAL_FAILED_CONNECT = 2

        ' Starting at UnexpectedError means each early return, and any path that never assigns a
        ' result, reports UnexpectedError.
        Dim retVal As MethodReturnCode = MethodReturnCode.UnexpectedError

        ' Or evaluates all four tests, but each is an Is Nothing check and cannot throw. Any null
        ' argument ends the call before logging or connecting. An empty password passes this check
        ' and is handled at login.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Log(LogFileSeverity.Alert, "Null value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If
        ' Only merchantid is length-checked. An empty clientid goes on to the gateway, and an
        ' empty password selects _securePass further down.
        If merchantid.Length = 0 Then
            Log(LogFileSeverity.Alert, "Zero length value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If

        ' On a kept connection the shared _session can only be used after a successful login, so
        ' the call stops here instead of sending on a session that has no login.
        If _maintainConnection = True Then
            If _loggedIn = False Then
                Log(LogFileSeverity.Alert, "Client not logged in", 0, _errorInfo, -1)
                Return retVal
            End If
        End If

        ' The start node records transactionInfo as received, with retVal still at
        ' UnexpectedError. The matching end node near the end of the method records the final
        ' result.
        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "AuthoriseTaxfreeTransaction", transactionInfo, _errorInfo, retVal)
        End If

        ' connectionOk is the single gate for sending the request. It becomes True only after a
        ' successful per-call login or when the kept session is reused.
        Dim connectionOk As Boolean = False
        ' In the kept-connection branch this new session is replaced by _session, so only the
        ' per-call branch starts it. The login object is attached and used only in that branch.
        Dim prClientCurrentSession As New PRClientSession
        Dim prClientCurrentLogin As New PRClientLogin
        ' In per-call mode each request builds its own client from connectionInfo, logs in and is
        ' torn down at the end of the method, so no gateway state carries over between calls.
        If _maintainConnection = False Then
            ' Connect to PayRouter gateway if not connected to it...
            Dim params As PRClientParms
            params = GetPrClientParametersObject(connectionInfo)
            ' A missing parameters object leaves retVal at UnexpectedError and connectionOk False,
            ' so the request is skipped and the method goes straight to teardown.
            If params Is Nothing Then
                Log(LogFileSeverity.Alert, "Parameters object is nothing", 0, _errorInfo, -1)
            Else
                ' Connect to PayRouter gateway...
                If prClientCurrentSession.StartClient(params, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    Log(LogFileSeverity.Alert, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    ' Assigning the constant here tells a failed connect apart from the
                    ' UnexpectedError left by a missing parameters object.
                    retVal = RET_VAL_FAILED_CONNECT
                Else
                    ' Attempt login...
                    prClientCurrentLogin.Session = prClientCurrentSession
                    ' An empty password makes the call rely on the stored _securePass. A non-empty
                    ' one is used for this login only.
                    If password.Length > 0 Then
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    ' On failure, InternalLogin's own code stays as the method result, so a
                    ' rejected login is reported as that code rather than as UnexpectedError.
                    If retVal = MethodReturnCode.Success Then
                        connectionOk = True
                    End If
                End If
            End If
        Else
            ' The kept session is used as it is. No login happens here because the _loggedIn check
            ' above already required one.
            prClientCurrentSession = _session
            connectionOk = True
        End If

        ' When this is False nothing is sent and there is no per-call login to release, so only
        ' the StopClient step below runs in per-call mode.
        If connectionOk = True Then

            ' The save object holds the whole tax-free form. Its fields are set one by one, then
            ' SaveTransaction sends them as a single request.
            Dim prClientTfsSave As New PRClientTfsSave

            ' The save runs on whichever session was chosen above, kept or per-call.
            prClientTfsSave.Session = prClientCurrentSession

            ' lQuantity is assigned again further down from the first product's quantity, and that
            ' later value is the one sent.
            prClientTfsSave.lQuantity = transactionInfo.TaxFreeQuatity

            ' Refund type & transaction ref...
            ' Set refund type and original transaction reference, bearing in mind that the refund
            ' should be 'normal' refund is the refund type wasn't specified...
            If transactionInfo.TaxFreeTypeOfRefund = TransactionInfo.TaxFreeRefundType.Normal Then
                ' A Normal refund is a new form, so the transaction reference is sent as 0.
                prClientTfsSave.lRefundType = PRClientTfsReceiptInfo.PRTFSRECEIPT_REFUNDTYPE.PRTFSRECEIPT_REFUNDTYPE_NORMAL
                prClientTfsSave.lTransactionReference = 0
            Else
                ' Any refund type other than Normal is sent as a reissue and carries the
                ' transaction's existing TransactionReference.
                prClientTfsSave.lRefundType = PRClientTfsReceiptInfo.PRTFSRECEIPT_REFUNDTYPE.PRTFSRECEIPT_REFUNDTYPE_REISSUE
                prClientTfsSave.lTransactionReference = transactionInfo.TransactionReference
            End If
            ' Admin fee, currency code and form number are passed through unchanged, with no
            ' formatting or validation here.
            prClientTfsSave.strAdminFee = transactionInfo.TaxFreeAdminFee
            prClientTfsSave.strCurrencyCode = transactionInfo.CurrencyCode
            prClientTfsSave.strFormNumber = transactionInfo.TaxFreeFormNumber

            ' Global Blue forms take their product text from ConstructGBISOProductInformation.
            ' Every other provider sends only the description of product index 0, so later
            ' products are not described in this field.
            If transactionInfo.TaxFreeProvidedBy = TransactionInfo.TaxFreeProvider.GlobalBlue Then
                prClientTfsSave.strProductDescription = transactionInfo.ConstructGBISOProductInformation()
            Else
                prClientTfsSave.strProductDescription = transactionInfo.TaxFreeProductInfo.GetProductDescription(0)
            End If

            ' TransactionAmount goes out as the purchase amount. The refund and VAT amounts come
            ' from their own tax-free fields.
            prClientTfsSave.strPurchaseAmount = transactionInfo.TransactionAmount
            prClientTfsSave.strRefundAmount = transactionInfo.TaxFreeRefundAmount
            ' Shop number and tourist name are copied as supplied.
            prClientTfsSave.strShopNumber = transactionInfo.TaxFreeSiteId
            prClientTfsSave.strTouristName = transactionInfo.TaxFreeTouristName
            ' Local time is sent as eight digits of year, month and day, then six digits of
            ' 24-hour hour, minute and second. Both values come from a single Now read.
            Dim transactionNow As Date = Date.Now
            ' Using the one transactionNow value keeps the date and the time consistent. Two
            ' separate Now reads could fall either side of midnight and pair one day's date with
            ' the next day's time. A time of 14:05:09 becomes "140509".
            prClientTfsSave.strTransactionDate = transactionNow.ToString("yyyyMMdd")
            prClientTfsSave.strTransactionTime = transactionNow.ToString("HHmmss")
            prClientTfsSave.strUserRefText1 = transactionInfo.ReferenceText1
            prClientTfsSave.strUserRefText2 = transactionInfo.ReferenceText2
            prClientTfsSave.strVatAmount = transactionInfo.TaxFreeVatAmount

            ' Add member vars added to support new Global Blue Interface protocol...
            prClientTfsSave.strDeskId = transactionInfo.TaxFreeTillId
            ' Token lookup, token, operator id and card data are copied as supplied and are not
            ' checked here.
            prClientTfsSave.lTokenLookup = transactionInfo.TaxfreeTokenLookup
            prClientTfsSave.strToken = transactionInfo.TaxfreeToken
            prClientTfsSave.strOperatorId = transactionInfo.TaxfreeOperatorId
            prClientTfsSave.strCardData = transactionInfo.TaxfreeCardData
            ' These tax-free merchant and client names come from transactionInfo. They are
            ' separate from the merchantid and clientid used to log in.
            prClientTfsSave.strTfmerchantName = transactionInfo.TaxfreeMerchantId
            prClientTfsSave.strTfClientName = transactionInfo.TaxfreeClientId
            ' This overwrites the TaxFreeQuatity value set earlier, so the gateway receives the
            ' quantity of product index 0.
            prClientTfsSave.lQuantity = transactionInfo.TaxFreeProductInfo.GetProductQuantity(0)
            prClientTfsSave.strIsoCountryCode = transactionInfo.CustomerCountryCode
            ' The TaxFreeProvider enum value is sent as the numeric service provider.
            prClientTfsSave.lServiceProvider = transactionInfo.TaxFreeProvidedBy

            ' A non-zero return means the request itself failed. The gateway's verdict on the form
            ' is read from lResponseCode only when SaveTransaction returns 0.
            If prClientTfsSave.SaveTransaction() <> 0 Then
                ' The gateway's own error message and code are logged as received.
                Log(LogFileSeverity.Alert, prClientTfsSave.strErrorMessage, prClientTfsSave.lErrorCode, _errorInfo, -1)
                ' Connection lost with server?...
                If PayRouterErrors.ConvertErrorCode(prClientTfsSave.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                    retVal = RET_VAL_FAILED_CONNECT
                Else
                    retVal = MethodReturnCode.UnrecoverableCommsError
                End If
            Else

                ' Response codes not listed here, and UNDEFINED, set no state and leave retVal as
                ' it was before the save.
                Select Case prClientTfsSave.lResponseCode
                    Case PRClientTfsSave.PRTFSSAVE_RESPONSECODE.PRTFSSAVE_RESPONSECODE_UNDEFINED
                        ' Should never happen...
                        Log(LogFileSeverity.Alert, Concatenate("Invalid response code from server (", CStr(prClientTfsSave.lResponseCode), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
                    ' A duplicate reply still reports Success, but the state is set to Voided
                    ' rather than OK, and no form numbers or receipt are copied back.
                    Case PRClientTfsSave.PRTFSSAVE_RESPONSECODE.PRTFSSAVE_RESPONSECODE_DUPL
                        ' Form already authorised!!!...
                        transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Voided
                        retVal = MethodReturnCode.Success
                    Case PRClientTfsSave.PRTFSSAVE_RESPONSECODE.PRTFSSAVE_RESPONSECODE_OK
                        ' Only an OK reply copies gateway data back onto transactionInfo: the form
                        ' number, a second form number and the rendered receipt.
                        transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.OK

                        ' The form number read back here replaces the one sent. It is the value
                        ' CancelTaxFreeTransaction later sends to cancel the form.
                        transactionInfo.TaxFreeFormNumber = prClientTfsSave.strFormNumber

                        ' Store new fields provided by IPR, to support latest Global Blue specification...
                        transactionInfo.TaxfreeFormNumber2 = prClientTfsSave.strFormNumber2
                        transactionInfo.TaxfreeRenderedReceipt = prClientTfsSave.strRenderedCheck
                        retVal = MethodReturnCode.Success
                End Select
            End If

            ' Release internal PayRouter resources...
            If _maintainConnection = False Then
                ' The login was attached to the per-call session, so it is released before
                ' StopClient below. On a kept connection the login stays in place for later calls.
                prClientCurrentLogin.Logout()
            End If

        End If

        ' In per-call mode StopClient runs on every path through the method, including paths where
        ' no request was sent. On a kept connection, only an UnrecoverableCommsError result leads
        ' to LogoutClient.
        If _maintainConnection = False Then
            prClientCurrentSession.StopClient()
        ElseIf retVal = MethodReturnCode.UnrecoverableCommsError Then
            ' Only logout the client if an unrecoverable error was encountered. If the client logged in successfully
            ' and the clientid was invalid then the client is not logged out. Perhaps vd5000 would log the client out
            ' in this case, however...
            LogoutClient(False)
        End If

        ' The end node records transactionInfo after any state changes, together with the final
        ' retVal.
        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "AuthoriseTaxfreeTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Authorises a card payment with the gateway and records the outcome on transactionInfo. A
    ''' gateway request for the till to act (swipe on till, PIN bypass, insert card, fall forward)
    ''' returns Success with NextActionToPerform set. proessAsPinBypass answers the gateway's PIN
    ''' bypass request of the previous call, allowing the bypass when allowPinBypass is set.
    ''' convertoToSaveRequest saves the transaction instead of authorising it online. An authorised
    ''' transaction is confirmed at once when autoConfirmTransaction is set.
    ''' </summary>
    Public Function AuthoriseTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, Optional ByVal autoConfirmTransaction As Boolean = False, Optional ByVal proessAsPinBypass As Boolean = False, Optional ByVal allowPinBypass As Boolean = False, Optional ByVal convertoToSaveRequest As Boolean = False) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.AuthoriseTransaction
        Const RET_VAL_FAILED_CONNECT = 2

        ' As in the tax-free path, the result is UnexpectedError unless a later step assigns one.
        Dim retVal As MethodReturnCode = MethodReturnCode.UnexpectedError

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Log(LogFileSeverity.Alert, "Null value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If
        If merchantid.Length = 0 Then
            Log(LogFileSeverity.Alert, "Zero length value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If

        If _maintainConnection = True Then
            If _loggedIn = False Then
                Log(LogFileSeverity.Alert, "Client not logged in", 0, _errorInfo, -1)
                Return retVal
            End If
        End If

        ' This start node is written only after the argument and login checks pass, so rejected
        ' calls leave no XML record.
        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "AuthoriseTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Dim connectionOk As Boolean = False
        Dim prClientCurrentSession As New PRClientSession
        Dim prClientCurrentLogin As New PRClientLogin
        ' The per-call connect and login work as in AuthoriseTaxfreeTransaction. A failed login
        ' leaves connectionOk False and InternalLogin's code as the result.
        If _maintainConnection = False Then
            ' Connect to PayRouter gateway if not connected to it...
            Dim params As PRClientParms
            params = GetPrClientParametersObject(connectionInfo)
            If params Is Nothing Then
                Log(LogFileSeverity.Alert, "Parameters object is nothing", 0, _errorInfo, -1)
            Else
                ' Connect to PayRouter gateway...
                If prClientCurrentSession.StartClient(params, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    Log(LogFileSeverity.Alert, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    ' A failed StartClient is reported with the constant, and InternalLogin is not
                    ' called.
                    retVal = RET_VAL_FAILED_CONNECT
                Else
                    ' Attempt login...
                    prClientCurrentLogin.Session = prClientCurrentSession
                    If password.Length > 0 Then
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    If retVal = MethodReturnCode.Success Then
                        connectionOk = True
                    End If
                End If
            End If
        Else
            prClientCurrentSession = _session
            connectionOk = True
        End If

        If connectionOk = True Then

            ' prClientTransInfo carries the request fields out and the gateway's answer back.
            ' SetAuthorisationResult reads the answer from the same object.
            Dim prClientTransInfo As New PRClientTransInfo
            ' prClientTransaction sends the request. Its error text and code are read only when
            ' the call returns a value not handled below.
            Dim prClientTransaction As New PRClientTransaction
            Dim authResult As Integer

            prClientTransaction.Session = prClientCurrentSession
            ' Resetting _performAction before any request keeps an action left over from an
            ' earlier call out of this result, and out of the auto-confirm check at the end.
            _performAction = PerformAction.NoAction

            ' A PIN bypass answer copies no request fields from transactionInfo. prClientTransInfo
            ' starts empty and only receives the gateway's reply.
            If proessAsPinBypass Then
                If allowPinBypass Then
                    authResult = prClientTransaction.PinEntryBypass(PRClientTransaction.PRTRANS_PINBYPASS.PRTRANS_PB_ALLOWPINBYPASS, prClientTransInfo)
                Else
                    authResult = prClientTransaction.PinEntryBypass(PRClientTransaction.PRTRANS_PINBYPASS.PRTRANS_PB_DISALLOWPINBYPASS, prClientTransInfo)
                End If
            Else
                ' For a new request the fields are filled first. The same prClientTransInfo is
                ' then either saved or sent for online authorisation, and both return codes are
                ' handled alike below.
                SetAuthorisationRequest(transactionInfo, prClientTransInfo)
                If convertoToSaveRequest Then
                    authResult = prClientTransaction.SaveTransaction(prClientTransInfo)
                Else
                    authResult = prClientTransaction.AuthTransaction(prClientTransInfo)
                End If
            End If

            ' Return 0 carries the gateway's answer, 1 is an error and 2 to 5 ask the till to act,
            ' as in CardEnquiry.
            Select Case authResult
                Case 0
                    ' Only return 0 copies the full answer onto transactionInfo. The state set
                    ' there decides whether auto-confirm can follow.
                    SetAuthorisationResult(transactionInfo, prClientTransInfo)
                    retVal = MethodReturnCode.Success
                Case 2
                    Log(LogFileSeverity.Information, "Card must be swiped on till", 0, Nothing, -1)
                    ' Returns 2 to 5 report Success but leave the outcome in _performAction. The
                    ' caller has to act on it and call again, and auto-confirm is skipped because
                    ' the action is no longer NoAction.
                    _performAction = PerformAction.SwipeCardOnTill
                    retVal = MethodReturnCode.Success
                Case 3
                    Log(LogFileSeverity.Information, "Prompt for pin bypass", 0, Nothing, -1)
                    ' The caller answers this with proessAsPinBypass set, which takes the
                    ' PinEntryBypass branch above.
                    _performAction = PerformAction.PromptForPinBypass
                    retVal = MethodReturnCode.Success
                Case 4
                    Log(LogFileSeverity.Information, "Card must be inserted on ped", 0, Nothing, -1)
                    _performAction = PerformAction.InsertCardOnPed
                    retVal = MethodReturnCode.Success
                Case 5
                    Log(LogFileSeverity.Information, "Fall forward", 0, Nothing, -1)
                    _performAction = PerformAction.FallForward
                    ' Fall forward copies only ResponseReason. State, references and receipt data
                    ' are not updated from this reply.
                    transactionInfo.ResponseReason = prClientTransInfo.ResponseReason
                    retVal = MethodReturnCode.Success
                Case Else
                    ' Return 1 and any other unlisted value end up here. The error text and code
                    ' come from prClientTransaction, not from prClientTransInfo.
                    Log(LogFileSeverity.Alert, prClientTransaction.strErrorMessage, prClientTransaction.lErrorCode, _errorInfo, -1)
                    ' This uses the same classification as the tax-free path: unrecoverable comms
                    ' gives UnrecoverableCommsError, and anything else gives the constant.
                    If PayRouterErrors.ConvertErrorCode(prClientTransaction.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then retVal = RET_VAL_FAILED_CONNECT Else retVal = MethodReturnCode.UnrecoverableCommsError
            End Select

            ' Release internal PayRouter resources...
            If _maintainConnection = False Then
                ' The login is released before StopClient below, because it was attached to the
                ' per-call session.
                prClientCurrentLogin.Logout()
            End If

        End If

        ' Teardown for the authorisation happens before any auto-confirm. In per-call mode a
        ' chained ConfirmTransaction therefore connects and logs in again from the start.
        If _maintainConnection = False Then
            prClientCurrentSession.StopClient()
        ElseIf retVal = MethodReturnCode.UnrecoverableCommsError Then
            ' Only logout the client if an unrecoverable error was encountered...
            LogoutClient(False)
        End If

        ' The end node is written before auto-confirm, so it records the authorisation result. The
        ' confirm writes its own pair of nodes.
        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "AuthoriseTransaction", transactionInfo, _errorInfo, retVal)
        End If

        ' Auto-confirm needs all four conditions: a successful call, the flag, no pending till
        ' action and an Authorised state. A Referred, Declined or fall-forward result stays
        ' unconfirmed.
        If retVal = MethodReturnCode.Success AndAlso autoConfirmTransaction AndAlso _performAction = PerformAction.NoAction AndAlso transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
            ' clientid is passed as both the login client and the owner client. ConfirmTransaction
            ' does its own checks, connect, login and logging, and its result replaces retVal, so
            ' a failed confirm makes the whole call fail even after a successful authorisation.
            retVal = ConfirmTransaction(merchantid, clientid, password, clientid, connectionInfo, transactionInfo, ConfirmationType.ConfirmAsAuthorised)
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Copies the card, amounts and references of transactionInfo into an authorisation request.
    ''' Dates go from transactionInfo's MMYY to the gateway's YYMM.
    ''' </summary>
    Private Sub SetAuthorisationRequest(ByVal transactionInfo As TransactionData.TransactionInfo, ByRef prClientTransInfo As PRClientTransInfo)

        ' A transaction type not listed leaves lTransactionType as it was on the new
        ' PRClientTransInfo.
        Select Case transactionInfo.TransType
            Case TransactionInfo.TransactionType.Sale : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
            Case TransactionInfo.TransactionType.Refund : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
            Case TransactionInfo.TransactionType.SaleWithCash : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
            Case TransactionInfo.TransactionType.CashAdvance : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
            Case TransactionInfo.TransactionType.PreauthSale : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
            Case TransactionInfo.TransactionType.FinalSale : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE
            Case TransactionInfo.TransactionType.PreauthRefund : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
            Case TransactionInfo.TransactionType.FinalRefund : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND
            Case TransactionInfo.TransactionType.PreauthSalePartial : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHPARTIAL
            Case TransactionInfo.TransactionType.FinalSaleAdvise : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALEADVISE
            Case TransactionInfo.TransactionType.AccountVerification : prClientTransInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_ACCOUNTVERIFICATION
        End Select

        ' Every mode other than the three named here is sent as customer present.
        Select Case transactionInfo.TransMode
            Case TransactionInfo.TransactionMode.CustomerNotPresent : prClientTransInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
            Case TransactionInfo.TransactionMode.ECommerce : prClientTransInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_ELECTRONIC
            Case TransactionInfo.TransactionMode.ContinuousAuthority : prClientTransInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CAUTHORITY
            Case Else : prClientTransInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT
        End Select

        ' Chip entry is sent as dipped and contactless as tapped. Any other entry type is sent as
        ' none.
        Select Case transactionInfo.DataEntry
            Case TransactionInfo.DataEntryType.Keyed : prClientTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
            Case TransactionInfo.DataEntryType.Swiped : prClientTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
            Case TransactionInfo.DataEntryType.Chipped : prClientTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
            Case TransactionInfo.DataEntryType.Tapped : prClientTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
            Case Else : prClientTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
        End Select

        ' Only fuel cards set a card class here. Other classes, including Commercial, leave
        ' lCardClass untouched; Commercial is only sent by ConfirmTransaction.
        If transactionInfo.CardClassification = TransactionInfo.CardClass.FuelCard Then prClientTransInfo.lCardClass = PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL

        prClientTransInfo.strPan = transactionInfo.CardNumber
        prClientTransInfo.strTrack2Data = transactionInfo.TrackData
        ' The two halves are swapped, so an ExpiryDate of "0927" gives "27" then "09" and is sent
        ' as "2709". A value that is not exactly four characters sends no expiry date at all.
        If transactionInfo.ExpiryDate.Length = 4 Then prClientTransInfo.strExpiryDate = Concatenate(transactionInfo.ExpiryDate.Substring(2, 2), transactionInfo.ExpiryDate.Substring(0, 2))
        ' The start date uses the same swap and the same four-character rule.
        If transactionInfo.StartDate.Length = 4 Then prClientTransInfo.strStartDate = Concatenate(transactionInfo.StartDate.Substring(2, 2), transactionInfo.StartDate.Substring(0, 2))
        prClientTransInfo.strIssueNo = transactionInfo.IssueNumber
        prClientTransInfo.strCVV = transactionInfo.Cv2Number
        prClientTransInfo.strPostalCode = transactionInfo.PostalCode
        prClientTransInfo.strAddressDigits = transactionInfo.AddressDigits
        prClientTransInfo.strISOCode = transactionInfo.CurrencyCode
        ' Sale, cash and gratuity amounts pass through as strings, with no decimal or currency
        ' formatting here.
        prClientTransInfo.strSaleAmount = transactionInfo.TransactionAmount
        prClientTransInfo.strCashAmount = transactionInfo.CashAmount
        prClientTransInfo.strGratuity = transactionInfo.GratuityAmount
        prClientTransInfo.strUserRef1 = transactionInfo.ReferenceText1
        prClientTransInfo.strUserRef2 = transactionInfo.ReferenceText2
        prClientTransInfo.strUserRef3 = transactionInfo.ReferenceText3
        prClientTransInfo.strUserRef4 = transactionInfo.ReferenceText4
        ' Token, merchant reference, PRN and feature flags are copied out here and read back in
        ' SetAuthorisationResult, so values returned by the gateway replace the caller's.
        prClientTransInfo.strToken = transactionInfo.Token
        prClientTransInfo.MerchantReferenceNumber = transactionInfo.MerchantReferenceNumber
        prClientTransInfo.TransPRN = transactionInfo.TransactionPRN
        prClientTransInfo.TransactionFeatures = transactionInfo.TransactionFeaturess
        prClientTransInfo.DonationAmount = transactionInfo.DonationAmount

    End Sub

    ''' <summary>
    ''' Records the gateway's answer to an authorisation on transactionInfo, as ReceiptInfo does
    ''' for a stored transaction.
    ''' </summary>
    Private Sub SetAuthorisationResult(ByRef transactionInfo As TransactionData.TransactionInfo, ByVal prClientTransInfo As PRClientTransInfo)

        ' Any response code outside the four known ones becomes ErrorTransaction, which fails the
        ' Authorised test in AuthoriseTransaction's auto-confirm check.
        Select Case prClientTransInfo.lResponseCode
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED : transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED : transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Referred
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED : transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Declined
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED : transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Unconfirmed
            Case Else : transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.ErrorTransaction
        End Select

        ' An unlisted authorisation source falls to LocalAuthorised, while an explicit none maps
        ' to NoAuthorisationSource.
        Select Case prClientTransInfo.lAuthSource
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_ONLINEAUTH : transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.OnlineAuthorised
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_VOICEAUTH : transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.VoiceAuthorised
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_STANDINDEVGEN : transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.StandinAuthorised
            Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_NONE : transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.NoAuthorisationSource
            Case Else : transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.LocalAuthorised
        End Select

        ' Online and offline PIN both become PinVerification, so transactionInfo does not keep the
        ' difference between them.
        Select Case prClientTransInfo.lCustomerVerification
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN, PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.PinVerification
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE : transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.SignatureVerification
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE : transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.PinAndSignature
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_CARDHOLDERDEVICE : transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CardHolderDevice
            Case Else : transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.NoVerification
        End Select

        ' TransactionReference is the handle that VoiceAuthoriseTransaction, CancelTransaction and
        ' ConfirmTransaction later send, so it has to be stored before any of them is called.
        transactionInfo.TransactionReference = prClientTransInfo.lTransRefNo
        transactionInfo.AuthorisationCode = prClientTransInfo.strAuthCode
        transactionInfo.AuthorisationMessage = prClientTransInfo.strMessage
        transactionInfo.ReferralPhoneNumber = prClientTransInfo.strRefTelNo
        transactionInfo.ResponseReason = prClientTransInfo.ResponseReason
        transactionInfo.CardScheme(False) = prClientTransInfo.strScheme
        transactionInfo.MerchantNumber = prClientTransInfo.strMerchantNo
        transactionInfo.TerminalId = prClientTransInfo.strTerminalID
        ' The returned PAN goes into ObscuredCardNumber, and only when it is non-empty, so an
        ' empty reply keeps the earlier value. CardNumber itself is not changed.
        If prClientTransInfo.strPan.Length > 0 Then transactionInfo.ObscuredCardNumber = prClientTransInfo.strPan
        ' A returned token replaces the one sent only when it is non-empty.
        If prClientTransInfo.strToken.Length > 0 Then transactionInfo.Token = prClientTransInfo.strToken
        transactionInfo.MerchantReferenceNumber = prClientTransInfo.MerchantReferenceNumber
        transactionInfo.TransactionPRN = prClientTransInfo.TransPRN
        transactionInfo.TransactionFeaturess = prClientTransInfo.TransactionFeatures
        ' The cryptogram, TVR and application label stored here are among the EMV values
        ' ConfirmTransaction sends back with the confirmation.
        transactionInfo.EmvApplicationIdentifier = prClientTransInfo.strEmvApplicationIdentifier
        transactionInfo.EmvApplicationLabel = prClientTransInfo.strEmvApplicationLabel
        transactionInfo.EmvTransactionCryptogram = prClientTransInfo.strEmvTransCryptogram
        transactionInfo.EmvTvr = prClientTransInfo.strEmvTvr

        ' Receipt printing rules are stored from the same reply once the fields above are set.
        StoreReceiptPrintingRules(transactionInfo, prClientTransInfo)

    End Sub

    ''' <summary>
    ''' Completes a voice-referred transaction by confirming it as OK with the authorisation code
    ''' already on transactionInfo. The caller has to set that code, and TransactionReference,
    ''' beforehand. On success the state becomes OK and no other reply fields are copied.
    ''' </summary>
    Public Function VoiceAuthoriseTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.VoiceAuthoriseTransaction
        Const RET_VAL_FAILED_CONNECT = 2

        Dim retVal As MethodReturnCode = MethodReturnCode.UnexpectedError

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Log(LogFileSeverity.Alert, "Null value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If
        If merchantid.Length = 0 Then
            Log(LogFileSeverity.Alert, "Zero length value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If
        If _maintainConnection = True Then
            If _loggedIn = False Then
                Log(LogFileSeverity.Alert, "Client not logged in", 0, _errorInfo, -1)
                Return retVal
            End If
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "VoiceAuthoriseTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Dim connectionOk As Boolean = False
        Dim prClientCurrentSession As New PRClientSession
        Dim prClientCurrentLogin As New PRClientLogin
        If _maintainConnection = False Then
            ' Connect to PayRouter gateway if not connected to it...
            Dim params As PRClientParms
            params = GetPrClientParametersObject(connectionInfo)
            If params Is Nothing Then
                Log(LogFileSeverity.Alert, "Parameters object is nothing", 0, _errorInfo, -1)
            Else
                ' Connect to PayRouter gateway...
                If prClientCurrentSession.StartClient(params, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    Log(LogFileSeverity.Alert, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    retVal = RET_VAL_FAILED_CONNECT
                Else
                    ' Attempt login...
                    prClientCurrentLogin.Session = prClientCurrentSession
                    If password.Length > 0 Then
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    If retVal = MethodReturnCode.Success Then
                        connectionOk = True
                    End If
                End If
            End If
        Else
            prClientCurrentSession = _session
            connectionOk = True
        End If

        If connectionOk = True Then

            Dim prClientTransInfo As New PRClientTransInfo
            ' Voice authorisation sends a confirm request rather than a new authorisation, so it
            ' only applies to a transaction the gateway already holds under TransactionReference.
            Dim confirmPayment As New PRClientConfirmTransaction
            confirmPayment.Session = prClientCurrentSession
            ' clientid serves as both the login client and the owner, since this method has no
            ' separate owner parameter. It passes True and the default card class, where
            ' ConfirmTransaction passes False and can send the commercial class.
            If confirmPayment.ConfirmTransaction(clientid, transactionInfo.TransactionReference, PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_OK, _
             transactionInfo.AuthorisationCode, True, prClientTransInfo, PRClientConfirmTransaction.PRCONFIRMTRANS_CARDCLASS.PRCONFIRMTRANS_CARDCLASS_DEFAULT) <> 0 Then
                ' The log entry uses code 0, while the classification below still reads
                ' lErrorCode.
                Log(LogFileSeverity.Alert, confirmPayment.strErrorMessage, 0, _errorInfo, -1)
                If PayRouterErrors.ConvertErrorCode(confirmPayment.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then retVal = RET_VAL_FAILED_CONNECT Else retVal = MethodReturnCode.UnrecoverableCommsError
            Else
                ' The state goes straight to OK, the same state ConfirmTransaction sets for an
                ' authorised confirm.
                transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.OK
                retVal = MethodReturnCode.Success
            End If

            ' Release internal PayRouter resources...
            If _maintainConnection = False Then
                prClientCurrentLogin.Logout()
            End If

        End If

        If _maintainConnection = False Then
            prClientCurrentSession.StopClient()
        ElseIf retVal = MethodReturnCode.UnrecoverableCommsError Then
            ' Only logout the client if an unrecoverable error was encountered. If the client logged in successfully
            ' and the clientid was invalid then the client is not logged out. Perhaps vd5000 would log the client out
            ' in this case, however...
            LogoutClient(False)
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "VoiceAuthoriseTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Confirms a transaction payment with the PayRouter server...
    ''' </summary>
    ''' <param name="merchantid">The create client name</param>
    ''' <param name="clientid">The create client name</param>
    ''' <param name="password">The create client instance password</param>
    ''' <param name="transactionInfo">The class that holds all transaction info</param>
    Public Function CancelTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, Optional ByVal ownerClientId As String = "") As MethodReturnCode Implements ITransactionProcessor.CancelTransaction
        Const RET_VAL_FAILED_CONNECT = 2

        Dim retVal As MethodReturnCode = MethodReturnCode.UnexpectedError

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Log(LogFileSeverity.Alert, "Null value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If
        If merchantid.Length = 0 Then
            Log(LogFileSeverity.Alert, "Zero length value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If

        If _maintainConnection = True Then
            If _loggedIn = False Then
                Log(LogFileSeverity.Alert, "Client not logged in", 0, _errorInfo, -1)
                Return retVal
            End If
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "CancelTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Dim connectionOk As Boolean = False
        Dim prClientCurrentSession As New PRClientSession
        Dim prClientCurrentLogin As New PRClientLogin
        If _maintainConnection = False Then
            ' Connect to PayRouter gateway if not connected to it...
            Dim params As PRClientParms
            params = GetPrClientParametersObject(connectionInfo)
            If params Is Nothing Then
                Log(LogFileSeverity.Alert, "Parameters object is nothing", 0, _errorInfo, -1)
            Else
                ' Connect to PayRouter gateway...
                If prClientCurrentSession.StartClient(params, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    Log(LogFileSeverity.Alert, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    retVal = RET_VAL_FAILED_CONNECT
                Else
                    ' Attempt login...
                    prClientCurrentLogin.Session = prClientCurrentSession
                    If password.Length > 0 Then
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    If retVal = MethodReturnCode.Success Then
                        connectionOk = True
                    End If
                End If
            End If
        Else
            prClientCurrentSession = _session
            connectionOk = True
        End If

        If connectionOk = True Then

            ' New logic to add support for client id to Cancel method to customers can now confirm the transaction of other customers...
            Dim prClientTransInfo As New PRClientTransInfo
            ' Cancellation is sent as a confirm request with the cancel type and an empty
            ' authorisation code.
            Dim confirmPayment As New PRClientConfirmTransaction
            confirmPayment.Session = prClientCurrentSession

            ' An empty or missing ownerClientId falls back to the login clientid. A caller
            ' cancelling another client's transaction therefore has to name that client, otherwise
            ' the cancel is sent for its own clientid.
            If String.IsNullOrEmpty(ownerClientId) = True Then
                ownerClientId = clientid
            End If
            ' Only the merchant reference is set on the request body. The other PRClientTransInfo
            ' fields keep the values the new object starts with.
            prClientTransInfo.MerchantReferenceNumber = transactionInfo.MerchantReferenceNumber

            If confirmPayment.ConfirmTransaction(ownerClientId, transactionInfo.TransactionReference, PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_CANCEL, "", True, prClientTransInfo, PRClientConfirmTransaction.PRCONFIRMTRANS_CARDCLASS.PRCONFIRMTRANS_CARDCLASS_DEFAULT) <> 0 Then
                Log(LogFileSeverity.Alert, confirmPayment.strErrorMessage, 0, _errorInfo, -1)
                If PayRouterErrors.ConvertErrorCode(confirmPayment.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then retVal = RET_VAL_FAILED_CONNECT Else retVal = MethodReturnCode.UnrecoverableCommsError
            Else
                ' Success sets Cancelled. Apart from the receipt rules below, no reply fields are
                ' copied.
                transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled
                retVal = MethodReturnCode.Success
                ' Store any rendered receipts sent by the payrouter server...
                If transactionInfo.GetReceiptRules(True) Is Nothing Then
                    StoreReceiptPrintingRules(transactionInfo, prClientTransInfo)
                End If
            End If

            ' Release internal PayRouter resources...
            If _maintainConnection = False Then
                prClientCurrentLogin.Logout()
            End If

        End If

        If _maintainConnection = False Then
            prClientCurrentSession.StopClient()
        ElseIf retVal = MethodReturnCode.UnrecoverableCommsError Then
            ' Only logout the client if an unrecoverable error was encountered. If the client logged in successfully
            ' and the clientid was invalid then the client is not logged out. Perhaps vd5000 would log the client out
            ' in this case, however...
            LogoutClient(False)
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "CancelTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Reports whether the kept _session is in offline mode and returns False when there is none.
    ''' It opens no connection and needs no login.
    ''' </summary>
    Public Function InOfflineMode() As Boolean Implements ITransactionProcessor.InOfflineMode
        Dim retVal As Boolean = False

        ' The start node always records False, because retVal is logged before _session is
        ' queried. Only the end node carries the real answer.
        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddReturnValueNode(_pathAndFileNameStart, "InOfflineMode", retVal)
        End If

        If Not _session Is Nothing Then
            retVal = _session.InOfflineMode()
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddReturnValueNode(_pathAndFileNameEnd, "InOfflineMode", retVal)
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Cancels a saved tax-free form with a cancel confirmation keyed on the form number and the
    ''' provider identifiers, and sets Cancelled on success. Unlike AuthoriseTaxfreeTransaction, it
    ''' copies no reply data back.
    ''' </summary>
    Public Function CancelTaxFreeTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CancelTaxFreeTransaction
        Const RET_VAL_FAILED_CONNECT = 2

        Dim retVal As MethodReturnCode = MethodReturnCode.UnexpectedError

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Log(LogFileSeverity.Alert, "Null value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If
        If merchantid.Length = 0 Then
            Log(LogFileSeverity.Alert, "Zero length value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If

        If _maintainConnection = True Then
            If _loggedIn = False Then
                Log(LogFileSeverity.Alert, "Client not logged in", 0, _errorInfo, -1)
                Return retVal
            End If
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "CancelTaxFreeTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Dim connectionOk As Boolean = False
        Dim prClientCurrentSession As New PRClientSession
        Dim prClientCurrentLogin As New PRClientLogin
        If _maintainConnection = False Then
            ' Connect to PayRouter gateway if not connected to it...
            Dim params As PRClientParms
            params = GetPrClientParametersObject(connectionInfo)
            If params Is Nothing Then
                Log(LogFileSeverity.Alert, "Parameters object is nothing", 0, _errorInfo, -1)
            Else
                ' Connect to PayRouter gateway...
                If prClientCurrentSession.StartClient(params, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    Log(LogFileSeverity.Alert, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    retVal = RET_VAL_FAILED_CONNECT
                Else
                    ' Attempt login...
                    prClientCurrentLogin.Session = prClientCurrentSession
                    If password.Length > 0 Then
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    If retVal = MethodReturnCode.Success Then
                        connectionOk = True
                    End If
                End If
            End If
        Else
            prClientCurrentSession = _session
            connectionOk = True
        End If

        If connectionOk = True Then

            ' The form is identified by the tax-free merchant and client names, the service
            ' provider and TaxFreeFormNumber, the number stored from the gateway after a
            ' successful save.
            Dim prClientTfsConfirm As New PRClientTfsConfirm

            prClientTfsConfirm.Session = prClientCurrentSession
            prClientTfsConfirm.strTfMerchantName = transactionInfo.TaxfreeMerchantId
            prClientTfsConfirm.strTfClientName = transactionInfo.TaxfreeClientId
            prClientTfsConfirm.lServiceProvider = transactionInfo.TaxFreeProvidedBy
            prClientTfsConfirm.strFormNumber = transactionInfo.TaxFreeFormNumber
            ' strClientName is sent empty, so the cancel names no owner client.
            prClientTfsConfirm.strClientName = ""
            prClientTfsConfirm.lConfirmType = PRClientTfsConfirm.PRTFSCONFIRM_CONFIRMTYPE.PRTFSCONFIRM_CONFIRMTYPE_CANCEL

            ' A non-zero return is a request failure and is classified as in the save path. Zero
            ' means the cancel went through, and no response code is checked.
            If prClientTfsConfirm.ConfirmTransaction() <> 0 Then
                Log(LogFileSeverity.Alert, prClientTfsConfirm.strErrorMessage, prClientTfsConfirm.lErrorCode, _errorInfo, -1)
                ' Connection lost with server?...
                If PayRouterErrors.ConvertErrorCode(prClientTfsConfirm.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                    retVal = RET_VAL_FAILED_CONNECT
                Else
                    retVal = MethodReturnCode.UnrecoverableCommsError
                End If
            Else
                transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled
                retVal = MethodReturnCode.Success
            End If

            ' Release internal PayRouter resources...
            If _maintainConnection = False Then
                prClientCurrentLogin.Logout()
            End If

        End If

        If _maintainConnection = False Then
            prClientCurrentSession.StopClient()
        ElseIf retVal = MethodReturnCode.UnrecoverableCommsError Then
            ' Only logout the client if an unrecoverable error was encountered...
            LogoutClient(False)
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "CancelTaxFreeTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Confirms a card transaction as authorised, declined or cancelled and sends its EMV data
    ''' and feature flags. The caller
    ''' names the owning client.
    ''' </summary>
    Public Function ConfirmTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByVal ownerClientId As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionData.TransactionInfo, ByVal confirmType As PayRouterProcessor.ConfirmationType) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ConfirmTransaction
        Const RET_VAL_FAILED_CONNECT = 2

        Dim retVal As MethodReturnCode = MethodReturnCode.UnexpectedError

        ' Unlike the other methods, ownerClientId must also be non-null here. An empty one is sent
        ' as it is, with no fallback to clientid.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or ownerClientId Is Nothing Then
            Log(LogFileSeverity.Alert, "Null value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If
        If merchantid.Length = 0 Then
            Log(LogFileSeverity.Alert, "Zero length value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If

        If _maintainConnection = True Then
            If _loggedIn = False Then
                Log(LogFileSeverity.Alert, "Client not logged in", 0, _errorInfo, -1)
                Return retVal
            End If
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "ConfirmTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Dim connectionOk As Boolean = False
        Dim prClientCurrentSession As New PRClientSession
        Dim prClientCurrentLogin As New PRClientLogin
        If _maintainConnection = False Then
            ' Connect to PayRouter gateway if not connected to it...
            Dim params As PRClientParms
            params = GetPrClientParametersObject(connectionInfo)
            If params Is Nothing Then
                Log(LogFileSeverity.Alert, "Parameters object is nothing", 0, _errorInfo, -1)
            Else
                ' Connect to PayRouter gateway...
                If prClientCurrentSession.StartClient(params, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    Log(LogFileSeverity.Alert, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    retVal = RET_VAL_FAILED_CONNECT
                Else
                    ' Attempt login...
                    prClientCurrentLogin.Session = prClientCurrentSession
                    If password.Length > 0 Then
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        retVal = InternalLogin(prClientCurrentLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    If retVal = MethodReturnCode.Success Then
                        connectionOk = True
                    End If
                End If
            End If
        Else
            prClientCurrentSession = _session
            connectionOk = True
        End If

        If connectionOk = True Then

            Dim prClientTransInfo As New PRClientTransInfo
            Dim confirmPayment As New PRClientConfirmTransaction
            ' These defaults are OK with an empty code. A confirmType outside the three cases
            ' below keeps them, so it is sent as OK without an authorisation code.
            Dim confirmTypeValue As PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE = PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_OK
            Dim authorisationCode As String = ""
            Dim cardClass As PRClientConfirmTransaction.PRCONFIRMTRANS_CARDCLASS = PRClientConfirmTransaction.PRCONFIRMTRANS_CARDCLASS.PRCONFIRMTRANS_CARDCLASS_DEFAULT
            Dim transactionFeatures As Integer = 0

            confirmPayment.Session = prClientCurrentSession

            Select Case confirmType
                Case ConfirmationType.ConfirmAsAuthorised
                    confirmTypeValue = PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_OK
                    ' Only an authorised confirm carries the authorisation code. Cancel and
                    ' decline send an empty one.
                    authorisationCode = transactionInfo.AuthorisationCode
                Case ConfirmationType.ConfirmAsCancelled
                    confirmTypeValue = PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_CANCEL
                Case ConfirmationType.ConfirmAsDeclined
                    confirmTypeValue = PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_DECLINED
            End Select

            ' EMV data...
            prClientTransInfo.strEmvTransCryptogram = transactionInfo.EmvTransactionCryptogram
            ' The EMV values come from transactionInfo, including those SetAuthorisationResult
            ' stored from the authorisation reply.
            prClientTransInfo.strEmvTvr = transactionInfo.EmvTvr
            prClientTransInfo.strEmvTsi = transactionInfo.EmvTsi
            prClientTransInfo.strEmvIad = transactionInfo.EmvIad
            prClientTransInfo.strEmvCid = transactionInfo.EmvCid
            prClientTransInfo.strEmvApplicationLabel = transactionInfo.EmvApplicationLabel
            prClientTransInfo.strEmvPreferredApplicationLabel = transactionInfo.EmvPreferredApplicationLabel
            prClientTransInfo.strEmvAuc = transactionInfo.EmvAuc
            prClientTransInfo.strEmvTerminalCapabilities = transactionInfo.EmvTerminalCapabilities
            prClientTransInfo.strEmvIacDenial = transactionInfo.EmvIacDenial
            prClientTransInfo.strEmvIacOnline = transactionInfo.EmvIacOnline
            prClientTransInfo.strEmvIacDefault = transactionInfo.EmvIacDefault
            prClientTransInfo.strEmvDfName = transactionInfo.EmvDfName
            prClientTransInfo.MerchantReferenceNumber = transactionInfo.MerchantReferenceNumber

            ' Transaction features, flagging any accepted donation...
            transactionFeatures = ConvertToInt(transactionInfo.TransactionFeaturess)
            If transactionInfo.DonationAccepted Then
                transactionFeatures = transactionFeatures Or TF_DONATION
            End If
            prClientTransInfo.TransactionFeatures = CStr(transactionFeatures)

            ' Commercial cards get their own card class on confirm. All other classes use the
            ' default.
            If transactionInfo.CardClassification = TransactionInfo.CardClass.Commercial Then
                cardClass = PRClientConfirmTransaction.PRCONFIRMTRANS_CARDCLASS.PRCONFIRMTRANS_CARDCLASS_COMMERCIAL
            End If

            ' The owner client, not the login client, is named on the confirm. False is passed
            ' where VoiceAuthoriseTransaction and CancelTransaction pass True.
            If confirmPayment.ConfirmTransaction(ownerClientId, transactionInfo.TransactionReference, confirmTypeValue, authorisationCode, False, prClientTransInfo, cardClass) <> 0 Then
                Log(LogFileSeverity.Alert, confirmPayment.strErrorMessage, 0, _errorInfo, -1)
                If PayRouterErrors.ConvertErrorCode(confirmPayment.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then retVal = RET_VAL_FAILED_CONNECT Else retVal = MethodReturnCode.UnrecoverableCommsError
            Else
                ' The gateway's confirm message replaces any authorisation message stored earlier.
                transactionInfo.AuthorisationMessage = confirmPayment.strMessage
                ' The state follows the confirm type actually sent: OK for authorised, Voided for
                ' declined and Cancelled for cancel.
                Select Case confirmTypeValue
                    Case PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_OK
                        transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.OK
                    Case PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_DECLINED
                        transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Voided
                    Case PRClientConfirmTransaction.PRCONFIRMTRANS_CONFIRMTYPE.PRCONFIRMTRANS_CONFIRMTYPE_CANCEL
                        transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled
                End Select
                retVal = MethodReturnCode.Success
            End If

            ' Release internal PayRouter resources...
            If _maintainConnection = False Then
                prClientCurrentLogin.Logout()
            End If

        End If

        ' On a kept connection, a failure other than unrecoverable comms leaves the session logged
        ' in for the next call.
        If _maintainConnection = False Then
            prClientCurrentSession.StopClient()
        ElseIf retVal = MethodReturnCode.UnrecoverableCommsError Then
            ' Only logout the client if an unrecoverable error was encountered...
            LogoutClient(False)
        End If

        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "ConfirmTransaction", transactionInfo, _errorInfo, retVal)
        End If

        Return retVal

    End Function

#End Region

End Class
