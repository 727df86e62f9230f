' Performs card-terminal voice referrals, bulk PAN/token conversion, bulk cloud payment status
' queries, status-message lookup and two history reports against a PayRouter server, all as part
' of the PayRouterProcessor partial class. Every operation follows one pattern driven by
' _maintainConnection. When it is False, the method builds parameters from connectionInfo, starts
' its own PRClientSession, logs in through InternalLogin, runs the request, then calls Logout and
' StopClient. When it is True, the method reuses the shared _session that an earlier login set up
' and leaves it open. Results come back as a MethodReturnCode that starts as
' UnrecoverableCommsError and becomes Success only on an explicit success path. XML start and end
' snapshots are written when _logXmlTransaction is set.
Imports Zenvito.Library
Imports Zenvito.Library.Common
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData
Imports System.IO
Imports Zenvito.Library.Encryption
Imports System.Security

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

#Region "Private Members"

#End Region ' Private Members

    ''' <summary>
    ''' Runs a voice referral on the card terminal and writes the outcome into transactionInfo.
    ''' Exceptions are logged and returned as a comms error.
    ''' </summary>
    Public Function PedReferral(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As Zenvito.Library.TransactionData.TransactionInfo, referralPassword As String) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.PedReferral
        ' The return code starts as an error, so any path that never reaches an explicit Success
        ' reports UnrecoverableCommsError to the caller. One example is a Nothing parameters
        ' object.
        Dim returnCode As MethodReturnCodes.MethodReturnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
        ' This flag gates the referral step and the Logout in the Catch block. It becomes True
        ' only after a successful InternalLogin or when the shared session is reused.
        Dim clientAuthorised As Boolean = False
        ' Both objects are created before the Try so the Catch block can still reach them. In
        ' maintained mode, session is replaced by _session and login is never used.
        Dim session As New PRClientSession()
        Dim login As New PRClientLogin()
        Try

            ' The start snapshot records transactionInfo together with the initial error code. If
            ' an exception is thrown, the matching end snapshot is never written.
            If _logXmlTransaction = True Then
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "PedReferral", transactionInfo, _errorInfo, returnCode)
            End If

            ' In per-call mode this method owns the whole connection lifecycle: start, login,
            ' operation, logout and stop.
            If _maintainConnection = False Then
                ' We need to manage the PayRouter client here!

                ' Get the host address and port from the config file.
                Dim parameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

                ' Set up environment
                If parameters Is Nothing Then
                    ' returnCode keeps its initial error value and clientAuthorised stays False,
                    ' so the only cleanup that runs later is StopClient.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Parameters object is nothing", 0, _errorInfo, -1)
                Else
                    ' Every method in this file passes the same two False flags and the "en-IE"
                    ' locale to StartClient.
                    If session.StartClient(parameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                        returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                    Else
                        ' Start client was OK, so go ahead and login
                        ' Assign pointers to class here
                        login.Session = session
                        ' An empty password falls back to the stored _securePass. A Nothing
                        ' password throws on .Length, and the Catch block turns that into a comms
                        ' error.
                        If password.Length > 0 Then
                            returnCode = InternalLogin(login, merchantid, clientid, password, connectionInfo)
                        Else
                            returnCode = InternalLogin(login, merchantid, clientid, _securePass, connectionInfo)
                        End If

                        ' A login code other than Success becomes the method's return value,
                        ' because the referral block is skipped.
                        If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
                            ' Login OK, we are authorised to progress
                            clientAuthorised = True
                        End If
                    End If
                End If
            Else
                ' Maintained mode uses _session without checking _loggedIn. This differs from the
                ' three methods further down, which reject the call when not logged in.
                session = _session
                clientAuthorised = True
            End If
            ' If we are connected and authorised, or we are maintaining the connection and already logged in..
            If clientAuthorised Then
                ' Create pedReferral object
                Dim referral As New PRClientPedReferral(session)
                ' Process the referral
                If referral.ProcessReferral(transactionInfo.AuthorisationMessage, transactionInfo.ReferralPhoneNumber, referralPassword) <> 0 Then
                    ' A nonzero result from ProcessReferral means the terminal exchange itself
                    ' failed. In that case transactionInfo keeps the values it had before the
                    ' call.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed processing referral on ped", 0, _errorInfo, -1)
                    returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                Else
                    ' Only Accepted counts as authorised. Every other response code, including
                    ' CancelledDeclined, falls into Case Else and marks the transaction Declined.
                    Select Case referral.ResponseCode
                        Case PRClientPedReferral.VoiceResponseCode.Accepted
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Transaction voice authorised on ped", 0, Nothing, -1)
                            transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Complete
                            transactionInfo.AuthorisationCode = referral.AuthorisationCode
                            ' This overwrites the referral message that was just sent to the
                            ' terminal. The trailing empty strings only fill out Concatenate's
                            ' argument list.
                            transactionInfo.AuthorisationMessage = TextUtils.Concatenate("AUTH CODE:", referral.AuthorisationCode, "", "", "", "", "", "", "", "", "", "", "", "", "")
                            transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.VoiceAuth
                        Case Else
                            ' A decline clears any authorisation code but still records VoiceAuth
                            ' as the source, the same as an acceptance does.
                            transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.Declined
                            transactionInfo.AuthorisationCode = ""
                            transactionInfo.AuthorisationMessage = "DECLINED"
                            transactionInfo.AuthSource = TransactionInfo.AuthorisationSource.VoiceAuth
                            ' The two decline cases differ only in the log text. The state written
                            ' to transactionInfo is identical.
                            If referral.ResponseCode = PRClientPedReferral.VoiceResponseCode.CancelledDeclined Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Invalid password entered on ped or entry cancelled by operator. Auto-declining transaction", 0, Nothing, -1)
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Transaction voice declined on ped", 0, Nothing, -1)
                            End If
                    End Select
                    ' Both an accepted and a declined referral count as Success here. The actual
                    ' verdict is carried in transactionInfo.CurrentTransactionState, not in the
                    ' return code.
                    returnCode = MethodReturnCodes.MethodReturnCode.Success
                End If
                ' Logout after the operation...
                ' Add this here to ensure the TCP config setting AUTOLOGOUT TIMEOUT does not cause a logout..
                If _maintainConnection = False Then
                    ' Logout must run before StopClient below, because StopClient tears down the
                    ' session this login is bound to.
                    login.Logout()
                End If
            End If
            ' Disconnect from PayRouter.....
            If _maintainConnection = False Then
                ' In per-call mode this runs even when login failed or parameters were Nothing, so
                ' a session started earlier is stopped on every non-exception path.
                session.StopClient()
            Else
                ' We successfully connected...so no explicit logout, just reset the connection, most
                ' likely something has gone wrong in the PayRouter client or network connection so logout
                If returnCode = MethodReturnCodes.MethodReturnCode.LoggingRequired Then
                    ' LogoutClient(False) resets the shared connection. No return code other than
                    ' LoggingRequired triggers it.
                    LogoutClient(False)
                End If
            End If
            If _logXmlTransaction = True Then
                ' The end snapshot captures transactionInfo after the referral result has been
                ' written into it, along with the final return code.
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "PedReferral", transactionInfo, _errorInfo, returnCode)
            End If
        Catch ex As Exception
            ' The exception is logged with a new ErrorInfo rather than the shared _errorInfo.
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
            returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
            ' In maintained mode the shared session is left as it is after an exception. Only a
            ' per-call session is cleaned up here.
            If _maintainConnection = False Then
                ' Logout is attempted only if login had succeeded. StopClient runs either way in
                ' per-call mode.
                If clientAuthorised Then
                    login.Logout()
                End If
                session.StopClient()
            End If
        End Try
        Return returnCode
    End Function

    ''' <summary>
    ''' Converts between card numbers and tokens in bulk, with the direction chosen by
    ''' tokenInfo.TransType. GetBulkTokens sends a PAN list and maps the returned tokens back. Any
    ''' other type sends a token list and maps the returned PANs back.
    ''' </summary>
    Public Function GetBulkPanTokens(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef tokenInfo As TokenInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GetBulkPanTokens
        Dim returnCode As MethodReturnCodes.MethodReturnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
        Try
            ' Only Nothing is rejected here. An empty password is allowed and triggers the
            ' _securePass fallback below. VB's Or evaluates all four tests, which is harmless for
            ' these Is Nothing checks.
            If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or tokenInfo Is Nothing Then
                ' No start node is written on this path, but the end node at the bottom still is,
                ' because that block sits outside the parameter check.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Null value(s) passed", 0, _errorInfo, -1)
            Else
                Dim clientAuthorised As Boolean = False
                Dim session As New PRClientSession()
                Dim login As New PRClientLogin()
                If _logXmlTransaction = True Then
                    ' Unlike PedReferral, the XML node holds only the method name and return code,
                    ' not the tokenInfo contents.
                    _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "GetBulkPanTokens", returnCode)
                End If

                If _maintainConnection = False Then
                    ' We need to manage the PayRouter client here!

                    ' Get the host address and port from the config file.
                    Dim parameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

                    ' Set up environment
                    If parameters Is Nothing Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Parameters object is nothing", 0, _errorInfo, -1)
                    Else
                        ' This is the same connect-and-login sequence as in PedReferral. A start
                        ' failure leaves clientAuthorised False, so no token work is attempted.
                        If session.StartClient(parameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                            returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                        Else
                            ' Start client was OK, so go ahead and login
                            ' Assign pointers to class here
                            login.Session = session
                            ' An empty password means the stored _securePass is used for the login
                            ' instead.
                            If password.Length > 0 Then
                                returnCode = InternalLogin(login, merchantid, clientid, password, connectionInfo)
                            Else
                                returnCode = InternalLogin(login, merchantid, clientid, _securePass, connectionInfo)
                            End If
                            If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
                                ' Login OK, we are authorised to progress
                                clientAuthorised = True
                            End If
                        End If
                    End If
                Else
                    ' The shared session is assumed to be logged in. This method does not check
                    ' _loggedIn.
                    session = _session
                    clientAuthorised = True
                End If
                ' If we are connected and authorised, or we are maintaining the connection and already logged in..
                If clientAuthorised Then

                    ' Declare the arrays for the an yother function..(Vaiable Length Array Only)
                    Dim tokenList() As String
                    ' ReDim to -1 gives an empty but non-Nothing array, which is handed to
                    ' BuildPanlist or BuildTokenlist to fill.
                    ReDim tokenList(-1)
                    Dim listBuildResult As Integer
                    ' This equality test chooses the PAN-to-token direction. Every other TransType
                    ' value falls to the Else branch and does the token-to-PAN lookup.
                    If tokenInfo.TransType = TokenInfo.TransactionType.GetBulkTokens Then

                        listBuildResult = BuildPanlist(tokenInfo, tokenList)
                        ' A builder result of 0 means the list was built. Any other value skips
                        ' the network request entirely.
                        If listBuildResult = 0 Then
                            ' Create the Client side of the protocol
                            Dim getBulkToken As New PrClientBulkToken(session)

                            ' Get the Tokens
                            If getBulkToken.GetBulkTokens(tokenList) <> 0 Then
                                ' The server request failed, so no mapping is attempted and
                                ' tokenInfo keeps its previous token data apart from the state set
                                ' below.
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed Getting Bulk Tokens", 0, _errorInfo, -1)
                                returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                            Else

                                ' Now we have The array of tokens for the transaction
                                Dim mapResult As Integer = MapTokenResponseToTokenInfo(getBulkToken.Tokens, tokenInfo)
                                ' Mapping writes the returned tokens into tokenInfo. A nonzero
                                ' result fails the whole call, even though the server did answer.
                                If mapResult <> 0 Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed Mapping Bulk Token response", 0, _errorInfo, -1)
                                    returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                                Else
                                    ' Success is reported only after both the server request and
                                    ' the mapping into tokenInfo have succeeded.
                                    returnCode = MethodReturnCodes.MethodReturnCode.Success
                                End If
                            End If
                        Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed building list of Pan", 0, _errorInfo, -1)
                            returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                        End If
                    Else ' GetBulkTokens

                        ' In the reverse direction, the list built from tokenInfo holds tokens
                        ' whose card numbers are being requested.
                        listBuildResult = BuildTokenlist(tokenInfo, tokenList)
                        If listBuildResult = 0 Then
                            ' Create the Client side of the protocol
                            Dim getBulkPan As New PrClientBulkPan(session)


                            ' Get the Pans
                            If getBulkPan.GetBulkPan(tokenList) <> 0 Then
                                ' This failure path mirrors the token branch: no mapping runs and
                                ' the error code is kept.
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed Getting Bulk Pan", 0, _errorInfo, -1)
                                returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                            Else

                                ' Now we have The array of Pans for the transaction
                                Dim mapResult As Integer = MapPanResponseToTokenInfo(getBulkPan.Pans, tokenInfo)
                                ' A nonzero result from MapPanResponseToTokenInfo is treated like
                                ' a comms failure, even though the PANs were received.
                                If mapResult <> 0 Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed Mapping Bulk Pan response", 0, _errorInfo, -1)
                                    returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                                Else
                                    returnCode = MethodReturnCodes.MethodReturnCode.Success
                                End If
                            End If
                        Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed building list of Token", 0, _errorInfo, -1)
                            returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                        End If
                    End If
                    ' Failures inside this authorised block are marked TokensUnRetrieved on
                    ' tokenInfo. A failed login never reaches this line, because the block runs
                    ' only when authorised.
                    If returnCode = MethodReturnCodes.MethodReturnCode.UnrecoverableCommsError Then
                        tokenInfo.PanTokenState = TokenInfo.PanTokenStatus.TokensUnRetrieved
                    End If

                    ' Logout after the operation...
                    ' Add this here to ensure the TCP config setting AUTOLOGOUT TIMEOUT does not cause a logout..
                    If _maintainConnection = False Then
                        ' Logout runs before StopClient, for the same ordering reason as in
                        ' PedReferral.
                        login.Logout()
                    End If
                End If
                ' Disconnect from PayRouter.....
                If _maintainConnection = False Then
                    ' The per-call session is stopped whether or not login or the lookup
                    ' succeeded.
                    session.StopClient()
                Else
                    ' In maintained mode the connection stays open. Only a LoggingRequired code
                    ' forces a reset of the shared client.
                    If returnCode = MethodReturnCodes.MethodReturnCode.LoggingRequired Then
                        LogoutClient(False)
                    End If
                    ' Do not disconnect....!
                End If
            End If  ' Parameter check
            ' The end node is written even when the Nothing check failed, but not when an
            ' exception was thrown.
            If _logXmlTransaction = True Then
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "GetBulkPanTokens", returnCode)
            End If
        Catch ex As Exception
            ' The Catch block only logs. The method returns whatever returnCode held when the
            ' exception occurred.
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try
        Return returnCode
    End Function
#Region "Cloud Enrollment with Apple Pay and Android Pay"
    ''' <summary>
    ''' Asks the server for the status of a batch of cloud payments, reading from and writing to
    ''' paymentInfo through PRClientBulkCloudPaymentsStatus. There is no Try block, so exceptions
    ''' propagate to the caller. Input is validated in three ordered steps before any connection is
    ''' made: Nothing values, then an empty merchant id, then maintained mode without a login.
    ''' </summary>
    Public Function BulkCloudPaymentsStatus(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, ByRef paymentInfo As PaymentInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.BulkCloudPaymentsStatus

        Dim returnCode As MethodReturnCodes.MethodReturnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or paymentInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection And Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Client not logged in", 0, _errorInfo, -1)
        Else
            ' Both XML nodes sit inside this Else, so calls rejected by validation leave no XML
            ' trace.
            If _logXmlTransaction = True Then
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "BulkCloudPaymentsStatus", returnCode)
            End If

            Dim clientAuthorised As Boolean = False
            Dim session As New PRClientSession()
            Dim login As New PRClientLogin()

            If _maintainConnection = False Then
                ' We need to manage the PayRouter client here!

                ' Get the host address and port from the config file.
                Dim parameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

                ' Set up environment
                If parameters Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Parameters object is nothing", 0, _errorInfo, -1)
                Else
                    ' This is the same connect-and-login sequence as the methods above. A failure
                    ' leaves clientAuthorised False and skips the status request.
                    If session.StartClient(parameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                        returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                    Else
                        ' Start client was OK, so go ahead and login
                        ' Assign pointers to class here
                        login.Session = session

                        If password.Length > 0 Then
                            returnCode = InternalLogin(login, merchantid, clientid, password, connectionInfo)
                        Else
                            returnCode = InternalLogin(login, merchantid, clientid, _securePass, connectionInfo)
                        End If

                        If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
                            ' Login OK, we are authorised to progress
                            clientAuthorised = True
                        End If
                    End If
                End If
            Else
                ' _loggedIn was confirmed in the validation above, so the shared session is taken
                ' as authorised.
                session = _session
                clientAuthorised = True
            End If

            ' If we are connected and authorised, or we are maintaining the connection and already logged in..
            If clientAuthorised Then

                ' The session is attached through a property rather than passed to the
                ' constructor, unlike the bulk token and PAN classes.
                Dim cloudPaymentsStatus As New PRClientBulkCloudPaymentsStatus
                cloudPaymentsStatus.Session = session

                ' The result is compared with PayRouterErrors Success. Any other value is logged
                ' using the server's own message and error number, which replace the usual 0.
                If cloudPaymentsStatus.BulkCloudPaymentsStatus(paymentInfo) <> PayRouterErrors.PayRouterMethodReturnCode.Success Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError,
                    TextUtils.Concatenate(
                            "Bulk Cloud Payments Status failed [", cloudPaymentsStatus.ErrorInformation.ErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""),
                            cloudPaymentsStatus.ErrorInformation.ErrorNumber, _errorInfo, -1)
                    ' The server's detailed error is available only in the log. The caller sees
                    ' just UnrecoverableCommsError.
                    returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                Else
                    returnCode = MethodReturnCodes.MethodReturnCode.Success
                End If

                ' Logout after the operation...
                ' Add this here to ensure the TCP config setting AUTOLOGOUT TIMEOUT does not cause a logout..
                If _maintainConnection = False Then
                    login.Logout()
                End If
            End If

            ' Disconnect from PayRouter.....
            If _maintainConnection = False Then
                ' The per-call session is always stopped here, including after a failed login.
                session.StopClient()
            Else
                ' We successfully connected...so no explicit logout, just reset the connection, most
                ' likely something has gone wrong in the PayRouter client or network connection so logout
                If returnCode = MethodReturnCodes.MethodReturnCode.LoggingRequired Then
                    ' Only LoggingRequired resets the shared client. Other failures leave it
                    ' connected for the next call.
                    LogoutClient(False)
                End If
            End If

            If _logXmlTransaction = True Then
                ' The end node records the final return code. Any status detail is available only
                ' through paymentInfo.
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "BulkCloudPaymentsStatus", returnCode)
            End If
        End If
        Return returnCode
    End Function
#End Region


    ''' <summary>
    ''' Returns the current status message held by the shared _session. When _session is Nothing, it
    ''' returns an empty string.
    ''' </summary>
    Public Function GetStatusMessage() As String Implements ITransactionProcessor.GetStatusMessage
        Dim strReturnString As String = ""
        If _logXmlTransaction = True Then
            ' The start node always records the empty initial string, because it is written before
            ' the session is queried.
            _xmlTransactionInfoParameters.AddReturnStringNode(_pathAndFileNameStart, "GetStatusMessage", strReturnString)
        End If
        If _session IsNot Nothing Then
            Dim message As String = ""
            Dim statusCode As Integer = 0
            ' Both values come back through the arguments. The status code is discarded and only
            ' the message text is returned.
            _session.GetStatusCodeAndMessage(statusCode, message)
            strReturnString = message
        End If
        If _logXmlTransaction = True Then
            _xmlTransactionInfoParameters.AddReturnStringNode(_pathAndFileNameEnd, "GetStatusMessage", strReturnString)
        End If
        Return strReturnString
    End Function

    ''' <summary>
    ''' Requests a pre-authorisation history report from the server, written out as a binary report
    ''' under reportLocation and reportName. The request is filtered by client id, optional date
    ''' range, optional prefixed reference and one transaction type chosen from the status. No XML
    ''' snapshots are written by this method.
    ''' </summary>
    Public Function PreAuthDetailReport(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, reportLocation As String, reportName As String, reportClientId As String, transactionStartDate As String, transactionEndDate As String, status As TransactionStatus, preAuthReference As String, preAuthRefPrefix As String) As MethodReturnCodes.MethodReturnCode
        Dim returnCode As MethodReturnCodes.MethodReturnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError

        ' preAuthReference and preAuthRefPrefix are not checked here. A Nothing or empty reference
        ' is handled later by the IsNullOrEmpty test.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or reportLocation Is Nothing Or reportName Is Nothing Or reportClientId Is Nothing Or transactionStartDate Is Nothing Or transactionEndDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection And Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Client not logged in", 0, _errorInfo, -1)
        Else
            Dim clientAuthorised As Boolean = False
            Dim session As New PRClientSession()
            Dim login As New PRClientLogin()

            If _maintainConnection = False Then
                ' We need to manage the PayRouter client here!

                ' Get the host address and port from the config file.
                Dim parameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

                ' Set up environment
                If parameters Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Parameters object is nothing", 0, _errorInfo, -1)
                Else
                    ' A start failure leaves clientAuthorised False, so no report is requested and
                    ' StopClient still runs below.
                    If session.StartClient(parameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                        returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                    Else
                        ' Start client was OK, so go ahead and login
                        ' Assign pointers to class here
                        login.Session = session

                        ' As in the other methods, an empty password falls back to _securePass.
                        If password.Length > 0 Then
                            returnCode = InternalLogin(login, merchantid, clientid, password, connectionInfo)
                        Else
                            returnCode = InternalLogin(login, merchantid, clientid, _securePass, connectionInfo)
                        End If

                        If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
                            ' Login OK, we are authorised to progress
                            clientAuthorised = True
                        End If
                    End If
                End If
            Else
                session = _session
                clientAuthorised = True
            End If
            ' If we are connected and authorised, or we are maintaining the connection and already logged in..
            If clientAuthorised Then
                ' Generate the Transaction summary report if History is requested.
                Dim report As New PRClientReport
                ' The report must be bound to a started, logged-in session before GenerateReport
                ' is called.
                report.Session = session
                report.lReportType = PRClientReport.PRREPORT_REPORTTYPE.HISTORY
                ' The binary response type is what distinguishes this report from
                ' TransactionViewerReport, which asks for a summary only.
                report.lResponseType = PRClientReport.PRREPORT_RESPONSETYPE.BINARYREPORT
                ' The report's client id filter comes from reportClientId, which can differ from
                ' the clientid used to log in.
                report.strClientID = reportClientId

                ' Nothing dates were already rejected, so this test only skips empty strings,
                ' leaving that report date field unset.
                If Not String.IsNullOrEmpty(transactionStartDate) Then
                    ' No Date, no action
                    report.strTransactionStartDateTime = transactionStartDate
                End If
                If Not String.IsNullOrEmpty(transactionEndDate) Then
                    ' No Date, no action
                    report.strTransactionEndDateTime = transactionEndDate
                End If
                If Not String.IsNullOrEmpty(preAuthReference) Then
                    ' The prefix is prepended to the reference and sent as the card number filter.
                    ' For example, prefix "PA" with reference "1001" gives "PA1001". An empty
                    ' reference sets no card number filter.
                    report.strCardNumber = preAuthRefPrefix + preAuthReference
                End If

                ' Both settled and unsettled transactions are included, so settlement state never
                ' filters results out.
                report.lSettledType = PRClientReport.PRREPORT_SETTLEDTYPE.BOTH_SETTLED_AND_NON_SETTLED
                ' ACTIVE adds PREAUTHORISATION, COMPLETED adds TORNADO and REVERSED adds
                ' PREAUTH_REVERSAL. Any other status adds no transaction type to the bitmap.
                Select Case status
                    Case TransactionStatus.ACTIVE
                        report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PREAUTHORISATION)
                    Case TransactionStatus.COMPLETED
                        report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.TORNADO)
                    Case TransactionStatus.REVERSED
                        report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PREAUTH_REVERSAL)
                End Select

                ' Each call sets one bit in the field bitmap. The bits that are set decide which
                ' columns the generated report contains.
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.ACQUIRER_RESPONSE_CODE)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.CARD_LABEL)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.CV2_RESPONSE)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.AVS_RESPONSE)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.MERCHANT_ID)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.CLIENT_ID)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.TRANSACTION_DATETIME_LOCAL)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.HOLDER_NAME)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.SETTLEMENT_DATE)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.TOKEN_RESPONSE_CODE)

                ' Add application data fields
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.CARD_APPLICATION_TYPE)
                ' The two application-data fields are requested only by this report, not by
                ' TransactionViewerReport.
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.APPLICATION_NAME)

                ' A nonzero result means failure. The report's own message and error code are
                ' logged in place of 0.
                If report.GenerateReport(True, reportLocation, reportName) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, TextUtils.Concatenate("Report request failed [", report.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""), report.lErrorCode, _errorInfo, -1)
                    returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                Else
                    returnCode = MethodReturnCodes.MethodReturnCode.Success
                End If
                ' The report object is released before logout, so nothing further uses it.
                report = Nothing
                ' Logout after the operation...
                If _maintainConnection = False Then
                    login.Logout()
                End If
            End If
            ' Disconnect from PayRouter.....
            If (_maintainConnection = False) Then
                ' In per-call mode the session is stopped whether or not the report succeeded.
                session.StopClient()
            Else
                ' We successfully connected...so no explicit logout, just reset the connection, most
                ' likely something has gone wrong in the PayRouter client or network connection so logout
                If returnCode = MethodReturnCodes.MethodReturnCode.LoggingRequired Then
                    ' Only LoggingRequired resets the shared connection in maintained mode.
                    LogoutClient(False)
                End If
            End If
        End If  ' Parameter check
        Return returnCode
    End Function

    ''' <summary>
    ''' Requests a transaction-viewer summary of one transaction from the server, matching the
    ''' reference number and exact amount within an optional date range. The search covers sales,
    ''' cashback, refunds, completions, voids and cancels. It follows the same connect, login,
    ''' generate and stop sequence as PreAuthDetailReport, and it also writes no XML snapshots.
    ''' </summary>
    Public Function TransactionViewerReport(merchantid As String, clientid As String, password As String, ByRef connectionInfo As ConnectionInfo, reportLocation As String, reportName As String, reportClientId As String, transactionReference As Integer, transactionAmount As String, transactionStartDate As String, transactionEndDate As String) As MethodReturnCodes.MethodReturnCode
        Dim returnCode As MethodReturnCodes.MethodReturnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError

        ' transactionAmount is required here because it is written into both amount bounds without
        ' a further check.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or reportLocation Is Nothing Or reportName Is Nothing Or reportClientId Is Nothing Or transactionStartDate Is Nothing Or transactionEndDate Is Nothing Or transactionAmount Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection And Not _loggedIn Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Client not logged in", 0, _errorInfo, -1)
        Else
            Dim clientAuthorised As Boolean = False
            Dim session As New PRClientSession()
            Dim login As New PRClientLogin()

            If _maintainConnection = False Then
                ' We need to manage the PayRouter client here!

                ' Get the host address and port from the config file.
                Dim parameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

                ' Set up environment
                If parameters Is Nothing Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Parameters object is nothing", 0, _errorInfo, -1)
                Else
                    ' A start failure skips the report and still reaches StopClient in per-call
                    ' mode.
                    If session.StartClient(parameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                        returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                    Else
                        ' Start client was OK, so go ahead and login
                        ' Assign pointers to class here
                        login.Session = session

                        ' An empty password selects _securePass for the login.
                        If password.Length > 0 Then
                            returnCode = InternalLogin(login, merchantid, clientid, password, connectionInfo)
                        Else
                            returnCode = InternalLogin(login, merchantid, clientid, _securePass, connectionInfo)
                        End If

                        If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
                            ' Login OK, we are authorised to progress
                            clientAuthorised = True
                        End If
                    End If
                End If
            Else
                session = _session
                clientAuthorised = True
            End If
            ' If we are connected and authorised, or we are maintaining the connection and already logged in..
            If clientAuthorised Then
                ' Generate the Transaction summary report if History is requested.
                Dim report As New PRClientReport
                report.Session = session
                report.lReportType = PRClientReport.PRREPORT_REPORTTYPE.HISTORY
                ' TVSUMMARY_ONLY asks for a summary rather than the binary report used by
                ' PreAuthDetailReport.
                report.lResponseType = PRClientReport.PRREPORT_RESPONSETYPE.TVSUMMARY_ONLY
                report.strClientID = reportClientId

                ' An empty date leaves the corresponding report date field unset. Nothing was
                ' already rejected above.
                If Not String.IsNullOrEmpty(transactionStartDate) Then
                    report.strTransactionStartDateTime = transactionStartDate
                End If
                If Not String.IsNullOrEmpty(transactionEndDate) Then
                    report.strTransactionEndDateTime = transactionEndDate
                End If

                ' Using the same value for both bounds narrows the range to a single amount. For
                ' example, "25.00" only matches transactions of 25.00.
                report.strLowerAmount = transactionAmount
                report.strUpperAmount = transactionAmount
                ' The reference filter is always set, because transactionReference is an Integer
                ' and cannot be Nothing.
                report.lTransactionRefNo = transactionReference

                ' Settled and unsettled transactions are both included, so a transaction is found
                ' whatever its settlement state.
                report.lSettledType = PRClientReport.PRREPORT_SETTLEDTYPE.BOTH_SETTLED_AND_NON_SETTLED
                ' Sale, Sale with cash back, Refund, Preauthorisation completion, Void, Cancel
                report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.TORNADO)
                ' All six transaction types are added unconditionally, unlike PreAuthDetailReport,
                ' where the status argument picks a single type.
                report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.SALEWITHCASHBACK)
                report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.TRADERREFUND)
                report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PREAUTHCOMPLETION)
                report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.VOID)
                report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.CANCEL)

                ' These fields define the columns of the summary, including both entry and
                ' submission timestamps and the cashback amount.
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.AUTHORISATION_CODE)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.ACQUIRER_RESPONSE_CODE)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.CARD_LABEL)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.MERCHANT_ID)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.CLIENT_ID)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.HOLDER_NAME)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.SETTLEMENT_DATE)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.TRANSACTION_STATUS)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.DATE_TIME_ENTERED)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.DATE_TIME_SUBMITTED)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PREPAY_TRANSACTION_AMOUNT)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.CASH_BACK_AMOUNT)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.HOST_RESPONSE_CODE)
                report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.TOKEN_RESPONSE_CODE)

                ' A nonzero result is logged with the report's error text and error code, and the
                ' method returns UnrecoverableCommsError.
                If report.GenerateReport(True, reportLocation, reportName) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ApplicationError, TextUtils.Concatenate("Report request failed [", report.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""), report.lErrorCode, _errorInfo, -1)
                    returnCode = PayRouterErrors.PayRouterMethodReturnCode.UnrecoverableCommsError
                Else
                    returnCode = MethodReturnCodes.MethodReturnCode.Success
                End If
                ' The report object is released before logout, as in PreAuthDetailReport.
                report = Nothing
                ' Logout after the operation...
                If _maintainConnection = False Then
                    login.Logout()
                End If
            End If
            ' Disconnect from PayRouter.....
            If (_maintainConnection = False) Then
                ' The per-call session is stopped on every path through this block, including a
                ' failed login.
                session.StopClient()
            Else
                ' We successfully connected...so no explicit logout, just reset the connection, most
                ' likely something has gone wrong in the PayRouter client or network connection so logout
                If returnCode = MethodReturnCodes.MethodReturnCode.LoggingRequired Then
                    ' Only LoggingRequired resets the shared client. Any other result leaves the
                    ' maintained connection open.
                    LogoutClient(False)
                End If
            End If
        End If  ' Parameter check
        Return returnCode
    End Function

End Class
