' Runs five card-token and tax-free requests through the PayRouter client library: token
' allocation or return, tax-free product-code validation, a refresh of the tax-free product and
' VAT lists, tax-free token validation, and customer eligibility. Every method follows one
' pattern: check arguments, write an XML start record when _logXmlTransaction is set, then get a
' session. In kept-connection mode it reuses _session and requires an earlier login (_loggedIn);
' otherwise it starts a per-call client and logs in with the given password or _securePass. It
' then issues one request and writes an end record. TokenAction, ValidateTaxfreeProductInformation
' and TaxfreeElligibility also log out and stop a per-call client, and drop a kept session when
' the result is Failure.
Imports System.Security

Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.MethodReturnCodes
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

    ''' <summary>
    ''' Requests a card token action and copies the returned token into transactionInfo.Token.
    ''' Argument errors and a missing parameters object give Failure, a failed connect gives
    ''' CommunicationError, and a failed per-call login returns InternalLogin's own result. A
    ''' gateway error gives CommunicationError, or Failure when it maps to an unrecoverable comms
    ''' error. A zero return from the gateway gives Success.
    ''' </summary>
    Public Function TokenAction(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCode Implements ITransactionProcessor.TokenAction

        ' Starting at Failure makes every early exit (null or empty input, no login, no parameters
        ' object) return Failure without a further assignment.
        Dim returnCode As MethodReturnCode = MethodReturnCode.Failure

        ' Or evaluates all four tests, which is harmless here because each is only a reference
        ' comparison. clientid and password may be empty; only merchantid has its length checked.
        If (merchantid Is Nothing) Or (clientid Is Nothing) Or (password Is Nothing) Or (transactionInfo Is Nothing) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

        ElseIf merchantid.Length = 0 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)

        ElseIf _maintainConnection And (Not _loggedIn) Then

            ' In kept-connection mode there is no per-call login fallback, so the caller must have
            ' logged in first.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)

        Else

            If _logXmlTransaction Then
                ' The start record always carries Failure, because no work has run yet; the end
                ' record at the bottom carries the real result.
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "TokenAction", transactionInfo, _errorInfo, returnCode)
            End If

            ' Gates the gateway request. It becomes True only for a kept session or after a
            ' per-call login returns Success.
            Dim inSession As Boolean = False
            ' Both objects are created in every mode. In kept mode the session is replaced by
            ' _session and the login object stays unused.
            Dim prClientSession As New PRClientSession()
            Dim prClientLogin As New PRClientLogin()

            ' Start the client if not maintaining a connection
            If Not _maintainConnection Then

                ' A Nothing result leaves returnCode at Failure and inSession False, so no request
                ' is sent.
                Dim parms As PRClientParms = Me.GetPrClientParametersObject(connectionInfo)

                If parms Is Nothing Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)

                ElseIf prClientSession.StartClient(parms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    ' A failed connect reports CommunicationError, which is distinct from the
                    ' Failure returned for argument errors.
                    returnCode = MethodReturnCode.CommunicationError

                Else
                    ' The login object must be bound to the started session before InternalLogin
                    ' uses it.
                    prClientLogin.Session = prClientSession

                    ' Null was rejected above, so Length is safe here. An empty password means the
                    ' stored _securePass is used instead.
                    If password.Length > 0 Then
                        ' The login result becomes the method result. If login is not Success, no
                        ' request is sent and the caller receives that login code.
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCode.Success Then
                        inSession = True
                    End If
                End If

            Else
                ' The kept _session is taken as usable because the _loggedIn check above has
                ' passed.
                prClientSession = _session
                inSession = True
            End If

            If inSession Then

                Dim prClientCardToken As New PRClientCardToken
                Dim cardTokenAction As PRClientCardToken.PRCARDTOKEN_ACTION = PRClientCardToken.PRCARDTOKEN_ACTION.PRCARDTOKEN_ACTION_NONE
                ' Stays empty unless the stored expiry is exactly four characters long.
                Dim expiryDate As String = ""

                prClientCardToken.Session = prClientSession

                ' The four characters are swapped in pairs. For example, "1225" becomes
                ' Substring(2,2) "25" followed by Substring(0,2) "12", which gives "2512". Any
                ' other length sends an empty expiry.
                If transactionInfo.ExpiryDate.Length = 4 Then
                    'Payrouter takes yymm
                    expiryDate = TextUtils.Concatenate(transactionInfo.ExpiryDate.Substring(2, 2), transactionInfo.ExpiryDate.Substring(0, 2), "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                ' Any action outside the three mapped values is sent as PRCARDTOKEN_ACTION_NONE
                ' rather than being rejected.
                Select Case transactionInfo.CardTokenAction
                    Case TransactionInfo.TokenAction.AllocateToken
                        cardTokenAction = PRClientCardToken.PRCARDTOKEN_ACTION.PRCARDTOKEN_ACTION_GET
                    Case TransactionInfo.TokenAction.DeallocateToken
                        cardTokenAction = PRClientCardToken.PRCARDTOKEN_ACTION.PRCARDTOKEN_ACTION_RETURN
                    Case TransactionInfo.TokenAction.AllocateCVVToken
                        cardTokenAction = PRClientCardToken.PRCARDTOKEN_ACTION.PRCARDTOKEN_ACTION_CVV
                    Case Else
                        cardTokenAction = PRClientCardToken.PRCARDTOKEN_ACTION.PRCARDTOKEN_ACTION_NONE
                End Select

                ' The device serial number and SRED block are applied to _session only when they
                ' are non-empty.
                If Not String.IsNullOrEmpty(transactionInfo.DeviceSerialNumber) Then
                    _session.SetPedSerialNumber(transactionInfo.DeviceSerialNumber)
                End If

                If Not String.IsNullOrEmpty(transactionInfo.SREDBlock) Then
                    _session.AddCardHolderTlvData(transactionInfo.SREDBlock, True)
                End If

                ' A non-zero return signals an error, and the details are in strErrorMessage and
                ' lErrorCode.
                If prClientCardToken.TokenAction(transactionInfo.CardNumber, expiryDate, cardTokenAction, PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_NONE, "0") <> 0 Then

                    ' The gateway's own message and code are logged before the code is classified
                    ' below.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, prClientCardToken.strErrorMessage, prClientCardToken.lErrorCode, _errorInfo, -1)

                    ' An unrecoverable comms error sets Failure so the kept session is logged
                    ' out below; other errors report CommunicationError and keep it.
                    If PayRouterErrors.ConvertErrorCode(prClientCardToken.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                        returnCode = MethodReturnCode.CommunicationError
                    Else
                        returnCode = MethodReturnCode.Failure
                    End If

                Else

                    ' The token is written only on success; on any error transactionInfo.Token
                    ' keeps its previous value.
                    transactionInfo.Token = prClientCardToken.strToken
                    returnCode = MethodReturnCode.Success

                End If

                ' Logout if not maintaining a connection
                If Not _maintainConnection Then
                    ' Reached only after a successful per-call login, so a failed login is never
                    ' followed by Logout.
                    prClientLogin.Logout()
                End If

            End If

            ' Stop the client if not maintaining a connection
            If Not _maintainConnection Then

                ' In per-call mode StopClient runs on every path past the argument checks,
                ' including when the parameters object was Nothing or StartClient failed.
                prClientSession.StopClient()

            ElseIf returnCode = MethodReturnCode.Failure Then

                ' In kept mode the earlier checks have passed, so Failure here can only come from
                ' an unrecoverable comms error. CommunicationError and Success leave the kept
                ' connection open.
                Me.LogoutClient(False)

            End If

            If _logXmlTransaction Then
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "TokenAction", transactionInfo, _errorInfo, returnCode)
            End If

        End If

        ' Holds Failure, CommunicationError, Success or a login result, as traced above.
        Return returnCode

    End Function

    ''' <summary>
    ''' Looks up each tax-free product code in order and fills in its description and VAT rate. When
    ''' TaxFreeProvidedBy is not Processor, it returns Success at once without a session or XML
    ''' records. The first failing code stops the loop. For example, with three products where the
    ''' second fails, product 0 keeps its new description and rate, product 2 is untouched, and the
    ''' result is CommunicationError or Failure. Session handling and teardown match TokenAction.
    ''' </summary>
    Public Function ValidateTaxfreeProductInformation(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCode Implements ITransactionProcessor.ValidateTaxfreeProductInformation

        ' Failure is the result for every early exit, except the provider-skip branch, which sets
        ' Success.
        Dim returnCode As MethodReturnCode = MethodReturnCode.Failure

        If (merchantid Is Nothing) Or (clientid Is Nothing) Or (password Is Nothing) Or (transactionInfo Is Nothing) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

        ElseIf merchantid.Length = 0 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)

        ElseIf _maintainConnection And (Not _loggedIn) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)

        ElseIf transactionInfo.TaxFreeProvidedBy <> TransactionInfo.TaxFreeProvider.Processor Then

            'Processor not supporting taxfree so we skip this step
            returnCode = MethodReturnCode.Success

        Else
            If _logXmlTransaction Then
                ' The start record always carries Failure, because no work has run yet.
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "ValidateTaxfreeProductInformation", transactionInfo, _errorInfo, returnCode)
            End If

            Dim inSession As Boolean = False
            Dim prClientSession As New PRClientSession()
            Dim prClientLogin As New PRClientLogin()

            ' Start the client if not maintaining a connection
            If Not _maintainConnection Then

                ' Same start-and-login sequence as TokenAction; a Nothing result leaves Failure
                ' and sends no request.
                Dim parms As PRClientParms = Me.GetPrClientParametersObject(connectionInfo)

                If parms Is Nothing Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)

                ElseIf prClientSession.StartClient(parms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    ' A failed connect gives CommunicationError.
                    returnCode = MethodReturnCode.CommunicationError

                Else
                    prClientLogin.Session = prClientSession

                    If password.Length > 0 Then
                        ' The login result becomes the method result; only Success opens the
                        ' session.
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCode.Success Then
                        inSession = True
                    End If
                End If

            Else
                ' Reuses the kept session checked through _loggedIn.
                prClientSession = _session
                inSession = True
            End If

            If inSession Then

                Dim prClientTfsProductValidation As New PRClientTfsProductValidation()
                Dim successful As Boolean = True
                Dim counter As Integer = 0

                prClientTfsProductValidation.Session = prClientSession
                ' Called once before the loop rather than once per product.
                prClientTfsProductValidation.LoadTaxfreeProductFile()

                ' A ProductCount of zero skips the loop, leaves successful True, and so returns
                ' Success.
                Do While counter < transactionInfo.TaxFreeProductInfo.ProductCount And successful

                    If prClientTfsProductValidation.ValidateProductCode(transactionInfo.TaxFreeProductInfo.GetProductCode(counter)) <> 0 Then

                        ' The error details come from ErrorInformation on the validation object,
                        ' not from a return value.
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, prClientTfsProductValidation.ErrorInformation.ErrorMessage, prClientTfsProductValidation.ErrorInformation.ErrorNumber, _errorInfo, -1)

                        ' Same rule as for tokens: an unrecoverable comms error sets Failure
                        ' so a kept session is dropped.
                        If PayRouterErrors.ConvertErrorCode(prClientTfsProductValidation.ErrorInformation.ErrorNumber) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                            returnCode = MethodReturnCode.CommunicationError
                        Else
                            returnCode = MethodReturnCode.Failure
                        End If

                        ' Ends the loop after this pass; counter still increments, but no further
                        ' codes are checked.
                        successful = False

                    Else

                        ' The description and VAT rate are written at the same index as the
                        ' product code just validated.
                        transactionInfo.TaxFreeProductInfo.SetProductDescription(counter, prClientTfsProductValidation.ProductDescription)
                        transactionInfo.TaxFreeProductInfo.SetProductVatRate(counter, prClientTfsProductValidation.VatRate)

                    End If

                    counter += 1

                Loop

                ' Success only when every code passed; otherwise returnCode keeps the failing
                ' item's classification.
                If successful Then
                    returnCode = MethodReturnCode.Success
                End If

                ' Logout if not maintaining a connection
                If Not _maintainConnection Then
                    ' Runs only after a successful per-call login.
                    prClientLogin.Logout()
                End If

            End If

            If Not _maintainConnection Then

                ' Per-call clients are stopped on every path past the argument checks.
                prClientSession.StopClient()

            ElseIf returnCode = MethodReturnCode.Failure Then

                ' A kept connection is dropped only on Failure, which here means an unrecoverable
                ' comms error.
                Me.LogoutClient(False)

            End If

            If _logXmlTransaction Then
                ' The end record holds the final result and the updated product entries.
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "ValidateTaxfreeProductInformation", transactionInfo, _errorInfo, returnCode)
            End If
        End If

        ' Returns Success, Failure, CommunicationError or a login result.
        Return returnCode

    End Function

    ''' <summary>
    ''' Fetches the tax-free product and VAT-rate lists for the given service and tax-free merchant
    ''' and client, then passes them to SplitTaxfreeLists. There is no transactionInfo, so the XML
    ''' records store only the return code. The result is Success only when both gateway steps
    ''' return 0.
    ''' </summary>
    Public Function UpdateTaxfreeProductFile(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, serviceProvider As Integer, tfsMerchantID As String, tfsClientID As String) As MethodReturnCode Implements ITransactionProcessor.UpdateTaxfreeProductFile
        Dim returnCode As MethodReturnCode = MethodReturnCode.Failure

        ' clientid and password must be non-null but may be empty; the two tax-free ids must be
        ' both non-null and non-empty.
        If (merchantid Is Nothing) Or (clientid Is Nothing) Or (password Is Nothing) Or (tfsMerchantID Is Nothing) Or (tfsClientID Is Nothing) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

        ElseIf (merchantid.Length = 0) OrElse (tfsMerchantID.Length = 0) OrElse (tfsClientID.Length = 0) Then

            ' OrElse is safe here, because every value tested was already shown to be non-null.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)

        ElseIf serviceProvider = 0 Then

            ' Zero is treated as an unset service provider; every other value goes on to the enum
            ' conversion below.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Server not set", 0, _errorInfo, -1)

        ElseIf _maintainConnection And (Not _loggedIn) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)

        Else

            If _logXmlTransaction Then
                ' Records Failure as the starting code, before any work.
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "UpdateTaxfreeProductFile", returnCode)
            End If

            Dim inSession As Boolean = False
            Dim prClientSession As New PRClientSession()
            Dim prClientLogin As New PRClientLogin()

            ' Start the client if not maintaining a connection
            If Not _maintainConnection Then

                ' Same start-and-login sequence as the other methods.
                Dim parms As PRClientParms = Me.GetPrClientParametersObject(connectionInfo)

                If parms Is Nothing Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)

                ElseIf prClientSession.StartClient(parms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    ' A failed connect gives CommunicationError.
                    returnCode = MethodReturnCode.CommunicationError

                Else
                    prClientLogin.Session = prClientSession

                    If password.Length > 0 Then
                        ' A non-Success login code is returned unchanged, because no request
                        ' follows.
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCode.Success Then
                        inSession = True
                    End If
                End If

            Else
                ' Kept mode reuses the session checked through _loggedIn.
                prClientSession = _session
                inSession = True
            End If

            If inSession Then

                Dim prClientTfsProductInfo As New PRClientTfsProductInfo()

                prClientTfsProductInfo.Session = _session
                ' CType from Integer to an enum does no range check, so any non-zero integer is
                ' passed on as a service value.
                prClientTfsProductInfo.Service = CType(serviceProvider, PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER)
                prClientTfsProductInfo.TfClientName = tfsClientID
                prClientTfsProductInfo.TfMerchantName = tfsMerchantID

                ' A non-zero result from either step gives Failure, never CommunicationError,
                ' also after a per-call login's Success, and no gateway error text is logged.
                returnCode = MethodReturnCode.Failure
                ' The two lists handed to SplitTaxfreeLists are read from this object after
                ' GetProductInfo returns 0.
                If prClientTfsProductInfo.GetProductInfo() = 0 Then
                    Dim prClientTfsProductValidation As New PRClientTfsProductValidation()
                    prClientTfsProductValidation.Session = _session

                    If prClientTfsProductValidation.SplitTaxfreeLists(prClientTfsProductInfo.ProductList, prClientTfsProductInfo.vatRateList) = 0 Then
                        returnCode = MethodReturnCode.Success
                    End If

                End If

            End If

            If _logXmlTransaction Then
                ' The end record stores only the final return code.
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "UpdateTaxfreeProductFile", returnCode)
            End If
        End If

        ' Returns Success, Failure, CommunicationError or a login result.
        Return returnCode

    End Function

    ''' <summary>
    ''' Checks a tax-free token of the given type and value for the given tax-free merchant and
    ''' client. Every string argument except password must be non-null and non-empty. Success
    ''' requires both a zero return from ValidateToken and SuccessfulValidation True. A request that
    ''' completes but reports the token as invalid gives the same Failure as a request error, and no
    ''' gateway error text is logged.
    ''' </summary>
    Public Function ValidateTaxfreeToken(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, tokenType As PRClientTfsSave.PRTFSSAVE_TOKENTYPE, tokenValue As String, tfsMerchantID As String, tfsClientID As String) As MethodReturnCode Implements ITransactionProcessor.ValidateTaxfreeToken
        Dim returnCode As MethodReturnCode = MethodReturnCode.Failure

        ' OrElse stops at the first null value, so the length tests below never see a null.
        If (merchantid Is Nothing) OrElse (clientid Is Nothing) OrElse (password Is Nothing) OrElse (tokenValue Is Nothing) OrElse (tfsMerchantID Is Nothing) OrElse (tfsClientID Is Nothing) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

        ElseIf (merchantid.Length = 0) OrElse (clientid.Length = 0) OrElse (tokenValue.Length = 0) OrElse (tfsMerchantID.Length = 0) OrElse (tfsClientID.Length = 0) Then

            ' Unlike the other methods here, clientid must also be non-empty.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)

        ElseIf _maintainConnection And (Not _loggedIn) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)

        Else

            If _logXmlTransaction Then
                ' Stores only a return code, because there is no transactionInfo.
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "ValidateTaxfreeToken", returnCode)
            End If

            Dim inSession As Boolean = False
            Dim prClientSession As New PRClientSession()
            Dim prClientLogin As New PRClientLogin()

            ' Start the client if not maintaining a connection
            If Not _maintainConnection Then

                ' Same start-and-login sequence as the other methods.
                Dim parms As PRClientParms = Me.GetPrClientParametersObject(connectionInfo)

                If parms Is Nothing Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)

                ElseIf prClientSession.StartClient(parms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    ' A failed connect gives CommunicationError.
                    returnCode = MethodReturnCode.CommunicationError

                Else
                    prClientLogin.Session = prClientSession

                    If password.Length > 0 Then
                        ' A non-Success login code is returned unchanged.
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCode.Success Then
                        inSession = True
                    End If
                End If

            Else
                ' Kept mode reuses the session checked through _loggedIn.
                prClientSession = _session
                inSession = True
            End If

            If inSession Then

                Dim prClientTfsTokenLookup As New PRClientTfsTokenLookup()

                prClientTfsTokenLookup.Session = _session
                prClientTfsTokenLookup.TfClientName = tfsClientID
                prClientTfsTokenLookup.TfMerchantName = tfsMerchantID
                prClientTfsTokenLookup.TokenType = tokenType
                ' The token type and value are set on the lookup object before ValidateToken reads
                ' them.
                prClientTfsTokenLookup.TokenValue = tokenValue

                ' AndAlso reads SuccessfulValidation only after ValidateToken has returned 0.
                If (prClientTfsTokenLookup.ValidateToken() = 0) AndAlso (prClientTfsTokenLookup.SuccessfulValidation) Then
                    returnCode = MethodReturnCode.Success
                Else
                    ' Any other outcome is reported as Failure, never as CommunicationError.
                    returnCode = MethodReturnCode.Failure
                End If

            End If

            If _logXmlTransaction Then
                ' The end record stores only the final code.
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "ValidateTaxfreeToken", returnCode)
            End If

        End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Asks whether a customer is eligible for tax-free, using the card number, customer country
    ''' code and tax-free merchant and client ids from transactionInfo, and stores the answer in
    ''' TaxfreeElligible. Success means the lookup completed, not that the customer is eligible.
    ''' Error classification, session handling and teardown match TokenAction.
    ''' </summary>
    Public Function TaxfreeElligibility(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCode Implements ITransactionProcessor.TaxfreeElligibility
        Dim returnCode As MethodReturnCode = MethodReturnCode.Failure

        ' Or evaluates all four tests; only merchantid has its length checked.
        If (merchantid Is Nothing) Or (clientid Is Nothing) Or (password Is Nothing) Or (transactionInfo Is Nothing) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

        ElseIf merchantid.Length = 0 Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)

        ElseIf _maintainConnection And (Not _loggedIn) Then

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)

        Else
            If _logXmlTransaction Then
                ' The start record always carries Failure, because no work has run yet.
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "TaxfreeElligibility", transactionInfo, _errorInfo, returnCode)
            End If

            Dim inSession As Boolean = False
            Dim prClientSession As New PRClientSession()
            Dim prClientLogin As New PRClientLogin()

            ' Start the client if not maintaining a connection
            If Not _maintainConnection Then

                ' Same start-and-login sequence as the other methods.
                Dim parms As PRClientParms = Me.GetPrClientParametersObject(connectionInfo)

                If parms Is Nothing Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)

                ElseIf prClientSession.StartClient(parms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    ' A failed connect gives CommunicationError.
                    returnCode = MethodReturnCode.CommunicationError

                Else
                    prClientLogin.Session = prClientSession

                    If password.Length > 0 Then
                        ' A non-Success login code is returned unchanged.
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else
                        returnCode = Me.InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If

                    If returnCode = MethodReturnCode.Success Then
                        inSession = True
                    End If
                End If

            Else
                ' Kept mode reuses the session checked through _loggedIn.
                prClientSession = _session
                inSession = True
            End If

            If inSession Then

                Dim processor As New PRClientTfsElligibility()

                processor.Session = prClientSession

                ' A non-zero return is an error, and the details are in
                ' processor.ErrorInformation.
                If processor.CustomerElligibility(transactionInfo.CardNumber, transactionInfo.CustomerCountryCode, transactionInfo.TaxfreeMerchantId, transactionInfo.TaxfreeClientId) <> 0 Then

                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, processor.ErrorInformation.ErrorMessage, processor.ErrorInformation.ErrorNumber, _errorInfo, -1)

                    ' The same classification as TokenAction: unrecoverable comms errors give
                    ' Failure, which drops a kept session below.
                    If PayRouterErrors.ConvertErrorCode(processor.ErrorInformation.ErrorNumber) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                        returnCode = MethodReturnCode.CommunicationError
                    Else
                        returnCode = MethodReturnCode.Failure
                    End If

                Else
                    'Elligibility results
                    If processor.CustomerElligible = Zenvito.Library.PrClient.PRClientTfsElligibility.Elligibility.Eligibilty_Ok Then
                        ' Only Eligibilty_Ok counts as eligible; every other eligibility value
                        ' sets False.
                        transactionInfo.TaxfreeElligible = True
                    Else
                        transactionInfo.TaxfreeElligible = False
                    End If

                    ' Success is returned whether or not the customer is eligible, so callers must
                    ' read TaxfreeElligible.
                    returnCode = MethodReturnCode.Success
                End If

                ' Logout if not maintaining a connection
                If Not _maintainConnection Then
                    ' Runs only after a successful per-call login.
                    prClientLogin.Logout()
                End If

            End If

            If Not _maintainConnection Then

                ' Per-call clients are stopped on every path past the argument checks.
                prClientSession.StopClient()

            ElseIf returnCode = MethodReturnCode.Failure Then

                ' A kept connection is dropped only on Failure, which here means an unrecoverable
                ' comms error.
                Me.LogoutClient(False)

            End If

            If _logXmlTransaction Then
                ' The end record includes the eligibility flag when the lookup succeeded.
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "TaxfreeElligibility", transactionInfo, _errorInfo, returnCode)
            End If
        End If

        ' Returns Success, Failure, CommunicationError or a login result.
        Return returnCode
    End Function

End Class
