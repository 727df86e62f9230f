' Runs four PayRouter operations that sit beside ordinary sales: adding a gratuity to an earlier
' transaction, reading batch statistics, a fuel card balance enquiry and gift card administration.
' Each method follows the same path. It validates its arguments, optionally writes a start node to
' the XML transaction log, and gets a session. That session is either a new client started and
' logged in through InternalLogin, or the shared _session when _maintainConnection is set. It then
' runs one or more PrClient requests and tears down. In kept-connection mode the caller must
' already be logged in (_loggedIn), and a ProcessingError result makes each method call
' LogoutClient(False).
#Region "imports"

Imports System.Security
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database

#End Region

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

#Region "variables"

#End Region

#Region "'Special' Commands"

    ''' <summary>
    ''' Sends gratuityAmount against the earlier transaction identified by owningClient and
    ''' transactionReference, together with voiceAuthorisationCode, and reports only a return code.
    ''' Every string argument is checked for Nothing, but only merchantid is checked for being
    ''' empty, so an empty clientid, owningClient or voiceAuthorisationCode is passed on to
    ''' PayRouter as given. Argument failures return before any logging to the XML transaction file.
    ''' </summary>
    Public Function GratuityTransaction(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal owningClient As String, ByVal transactionReference As Integer, ByVal gratuityAmount As Integer, ByVal voiceAuthorisationCode As String) As Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GratuityTransaction

        ' This is ProcessingError on bad arguments, a missing parameters object or an
        ' unrecoverable comms error. Callers should read it as "no answer from PayRouter", not
        ' as a declined operation.
        Dim methodReturnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or owningClient Is Nothing Or voiceAuthorisationCode Is Nothing Then
            'Some sort of invalid data has been passed
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            'Some sort of invalid data has been passed
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection = True And _loggedIn = False Then
            'We're asked to look after the connection, but we're not logged in
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Client not logged in", 0, _errorInfo, -1)
        Else
            ' At this point methodReturnCode still holds its initial ProcessingError, so the start
            ' node always records that value. The end node written at the bottom records the real
            ' outcome.
            If _logXmlTransaction Then
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "GratuityTransaction", methodReturnCode)
            End If

            ' doTransaction becomes True only after a successful login on a freshly started
            ' client, or at once when the shared session is reused. Otherwise no request is sent,
            ' and the result stays ProcessingError (missing parameters), becomes GeneralFailure
            ' (StartClient failed), or is whatever InternalLogin returned.
            Dim doTransaction As Boolean = False
            ' A local session object is created even in kept-connection mode, where it is replaced
            ' by _session below. This means StopClient at the end always has an object to act on
            ' in the non-kept path, including when the parameters object was Nothing and
            ' StartClient was never called.
            Dim prClientSession As Zenvito.Library.PrClient.PRClientSession = New Zenvito.Library.PrClient.PRClientSession
            Dim prClientLogin As PrClient.PRClientLogin = New PrClient.PRClientLogin
            If _maintainConnection = False Then
                'We should set up the client and log in
                Dim prClientParms As PrClient.PRClientParms = GetPrClientParametersObject(connectionInfo)
                If prClientParms Is Nothing Then
                    'Problem getting the client parameters
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf prClientSession.StartClient(prClientParms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    'Failed connecting to prs
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                Else
                    'Connected
                    prClientLogin.Session = prClientSession
                    ' password cannot be Nothing here because the first check rejects it. For
                    ' example, "abc" is sent as given, while "" makes InternalLogin use the stored
                    ' _securePass instead.
                    If password.Length > 0 Then 'First time connection will have an in-the-clear password
                        methodReturnCode = InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else 'Otherwise, it's the secure password - or null
                        methodReturnCode = InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    ' Any result from InternalLogin other than Success is kept as the method's
                    ' return code, and the gratuity request is skipped.
                    If methodReturnCode = MethodReturnCodes.MethodReturnCode.Success Then
                        doTransaction = True
                    End If
                End If
            Else
                'We should use the existing connection
                prClientSession = _session
                ' In kept-connection mode no login happens here. The earlier _loggedIn check is
                ' the only guard that the shared session is usable.
                doTransaction = True
            End If
            If doTransaction = True Then

                ' prClientTransInfo is created but the gratuity request below reads all its inputs
                ' from prClientGratuity's own fields.
                Dim prClientTransInfo As PrClient.PRClientTransInfo = New PrClient.PRClientTransInfo
                Dim prClientGratuity As PrClient.PRClientGratuity = New PrClient.PRClientGratuity()


                prClientGratuity.Session = prClientSession
                prClientGratuity.strTransactionClientID = owningClient
                prClientGratuity.lTransactionRefNo = transactionReference
                prClientGratuity.strAuthCode = voiceAuthorisationCode
                ' The amount is sent as a string built with CStr. For example, 250 becomes "250"
                ' and -5 becomes "-5", with no scaling or decimal point added.
                prClientGratuity.strGratuityAmount = CStr(gratuityAmount)
                ' Gratuity returns 0 on success. Any other value is treated as failure, and the
                ' detail is read from strErrorMessage and lErrorCode on the same object.
                If prClientGratuity.Gratuity <> 0 Then
                    'Not success
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, prClientGratuity.strErrorMessage, prClientGratuity.lErrorCode, _errorInfo, -1)
                    ' Only an error that converts to UnrecoverableCommsError sets the code to
                    ' ProcessingError. Every other failure becomes GeneralFailure, and that
                    ' difference decides below whether a kept connection is dropped.
                    If PayRouterErrors.ConvertErrorCode(prClientGratuity.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                        methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                    Else
                        methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError
                    End If
                Else
                    'Success
                    methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                End If
                ' Logout is only called when this call logged in itself. A kept connection's login
                ' belongs to the shared session and is left in place.
                If _maintainConnection = False Then
                    'We need to log out
                    prClientLogin.Logout()
                End If
            End If
            ' In the non-kept path StopClient runs for every call that passed validation, whether
            ' or not StartClient succeeded. In kept mode only ProcessingError drops the shared
            ' login. A GeneralFailure, such as a rejected gratuity, leaves the session usable for
            ' the next call.
            If _maintainConnection = False Then
                'We established the connection to the server, and so here disconnect from it
                prClientSession.StopClient()
            Else
                If methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError Then
                    'We are no longer logged in on the payrouter
                    LogoutClient(False)
                End If
            End If

            If _logXmlTransaction Then
                ' The end node records the final code, so the start and end nodes together bracket
                ' each request that passed validation.
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "GratuityTransaction", methodReturnCode)
            End If
        End If
        Return methodReturnCode
    End Function


    ''' <summary>
    ''' Asks PayRouter for batch statistics and returns credit and debit counts and values through
    ''' the ByRef parameters. Those four outputs are written only when the batch call succeeds; on
    ''' any failure they keep whatever values the caller passed in. Connection handling, login and
    ''' teardown match GratuityTransaction.
    ''' </summary>
    Public Function CloseTransactionBatch(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal fuelTransactions As Boolean, ByRef creditCount As Integer, ByRef debitCount As Integer, ByRef creditValue As Integer, ByRef debitValue As Integer) As Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CloseTransactionBatch

        Dim methodReturnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Then
            'Some sort of invalid data has been passed
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            'Some sort of invalid data has been passed
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection = True And _loggedIn = False Then
            'We're asked to look after the connection, but we're not logged in
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Client not logged in", 0, _errorInfo, -1)
        Else
            If _logXmlTransaction Then
                ' As in the other methods, the start node always records the initial
                ' ProcessingError because no request has run yet.
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "CloseTransactionBatch", methodReturnCode)
            End If

            Dim doTransaction As Boolean = False
            Dim prClientSession As Zenvito.Library.PrClient.PRClientSession = New Zenvito.Library.PrClient.PRClientSession
            Dim prClientLogin As PrClient.PRClientLogin = New PrClient.PRClientLogin
            ' Login and session setup follow the same order as in GratuityTransaction: parameters,
            ' StartClient, then InternalLogin with either the given password or _securePass.
            If _maintainConnection = False Then
                'We should set up the client and log in
                Dim prClientParms As PrClient.PRClientParms = GetPrClientParametersObject(connectionInfo)
                If prClientParms Is Nothing Then
                    'Problem getting the client parameters
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf prClientSession.StartClient(prClientParms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    'Failed connecting to prs
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                Else
                    'Connected
                    prClientLogin.Session = prClientSession
                    If password.Length > 0 Then 'First time connection will have an in-the-clear password
                        methodReturnCode = InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else 'Otherwise, it's the secure password - or null
                        methodReturnCode = InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    If methodReturnCode = MethodReturnCodes.MethodReturnCode.Success Then
                        doTransaction = True
                    End If
                End If
            Else
                'We should use the existing connection
                prClientSession = _session
                doTransaction = True
            End If
            If doTransaction = True Then
                Dim prClientBatch As PrClient.PRClientBatch = New PrClient.PRClientBatch
                ' The batch mode is always statistics. fuelTransactions only selects the card
                ' class: True asks for the fuel card batch and False for the normal card batch, so
                ' a caller needing both makes two calls.
                prClientBatch.lBatchMode = PrClient.PRClientBatch.PRBATCH_BATCHMODE.PRBATCHMODE_STATISTICS
                If fuelTransactions Then
                    prClientBatch.lCardClass = PrClient.PRClientBatch.PRBATCH_CARDCLASS.PRBATCHCARD_FUELCARD
                Else
                    prClientBatch.lCardClass = PrClient.PRClientBatch.PRBATCH_CARDCLASS.PRBATCHCARD_NORMAL
                End If
                ' The session is attached after the mode and card class are set, and Batch then
                ' sends all three together.
                prClientBatch.Session = prClientSession

                ' Batch follows the same convention as the other PrClient calls, where 0 means
                ' success and any other value means the error fields hold the cause.
                If prClientBatch.Batch <> 0 Then
                    'Batch failed
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, prClientBatch.strErrorMessage, prClientBatch.lErrorCode, _errorInfo, -1)
                    ' As in GratuityTransaction, an unrecoverable comms error sets
                    ' ProcessingError so that a kept session is dropped below.
                    If PayRouterErrors.ConvertErrorCode(prClientBatch.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                        methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                    Else
                        methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError
                    End If
                Else
                    'Batch OK
                    creditCount = prClientBatch.lCreditRecordCount
                    debitCount = prClientBatch.lDebitRecordCount
                    creditValue = prClientBatch.lCreditRecordValue
                    debitValue = prClientBatch.lDebitRecordValue
                    methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                End If
                ' Only a login made by this call is undone here. A kept session stays logged in
                ' whatever the batch result.
                If _maintainConnection = False Then
                    'We need to log out
                    prClientLogin.Logout()
                End If
            End If
            If _maintainConnection = False Then
                'We established the connection to the server, and so here disconnect from it
                prClientSession.StopClient()
            Else
                If methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError Then
                    'We are no longer logged in on the payrouter
                    LogoutClient(False)
                End If
            End If

            If _logXmlTransaction Then
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "CloseTransactionBatch", methodReturnCode)
            End If
        End If
        Return methodReturnCode
    End Function

    ''' <summary>
    ''' Looks up a fuel card balance, filling the caller's balanceInfo object in place. A Success
    ''' return means only that PayRouter answered. Whether the card was accepted is in
    ''' balanceInfo.ResponseCode, so a caller must check both. balanceInfo must be a non-null object
    ''' because it is checked for Nothing and its properties are set rather than replaced.
    ''' </summary>
    Public Function FuelBalanceEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal transactionInfo As TransactionData.TransactionInfo, ByRef balanceInfo As TransactionData.FuelBalanceInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.FuelBalanceEnquiry

        Dim methodReturnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Or balanceInfo Is Nothing Then
            'Some sort of invalid data has been passed
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            'Some sort of invalid data has been passed
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection = True And _loggedIn = False Then
            'We're asked to look after the connection, but we're not logged in
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Client not logged in", 0, _errorInfo, -1)
        Else
            If _logXmlTransaction Then
                ' This method logs the whole transactionInfo node, not just the return code, at
                ' both start and end.
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "FuelBalanceEnquiry", transactionInfo, _errorInfo, methodReturnCode)
            End If

            Dim doTransaction As Boolean = False
            Dim prClientSession As Zenvito.Library.PrClient.PRClientSession = New Zenvito.Library.PrClient.PRClientSession
            Dim prClientLogin As PrClient.PRClientLogin = New PrClient.PRClientLogin
            ' cardDetails starts empty and is always overwritten before the enquiry is sent.
            Dim cardDetails As String = ""
            If _maintainConnection = False Then
                'We should set up the client and log in
                Dim prClientParms As PrClient.PRClientParms = GetPrClientParametersObject(connectionInfo)
                If prClientParms Is Nothing Then
                    'Problem getting the client parameters
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf prClientSession.StartClient(prClientParms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    'Failed connecting to prs
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                Else
                    'Connected
                    prClientLogin.Session = prClientSession
                    If password.Length > 0 Then 'First time connection will have an in-the-clear password
                        methodReturnCode = InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else 'Otherwise, it's the secure password - or null
                        methodReturnCode = InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    If methodReturnCode = MethodReturnCodes.MethodReturnCode.Success Then
                        doTransaction = True
                    End If
                End If
            Else
                'We should use the existing connection
                prClientSession = _session
                doTransaction = True
            End If
            ' On every path that reaches the request, the session is either freshly logged in or
            ' the shared one. Card data set on it below therefore goes to whichever session the
            ' call is using.
            If doTransaction = True Then
                'Request the fuelcard balance info
                Dim prClientFuelCardBalance As PrClient.PRClientFuelCardBalance = New PrClient.PRClientFuelCardBalance
                prClientFuelCardBalance.Session = prClientSession

                ' Track data is preferred over the keyed card number. For example, an empty
                ' TrackData sends CardNumber, and a non-empty TrackData is sent even if CardNumber
                ' is also set. TrackData must not be Nothing here, because only its Length is
                ' tested.
                If transactionInfo.TrackData.Length > 0 Then
                    cardDetails = transactionInfo.TrackData
                Else
                    cardDetails = transactionInfo.CardNumber
                End If
                ' The PED serial number is set only when one is supplied. An empty or Nothing
                ' value leaves the session's serial number as it was.
                If Not String.IsNullOrEmpty(transactionInfo.DeviceSerialNumber) Then
                    prClientSession.SetPedSerialNumber(transactionInfo.DeviceSerialNumber)
                End If

                ' The SRED and OPIN blocks are applied to the session before every enquiry, with
                ' no check for empty values. In kept-connection mode this means they are set on
                ' the shared _session.
                prClientSession.AddCardHolderTlvData(transactionInfo.SREDBlock, True)
                prClientSession.SetOPINBlock(transactionInfo.OPINBlock)

                ' The card string, currency code and expiry date are passed positionally. A 0
                ' result means PayRouter produced a response code, not that the card was accepted.
                If prClientFuelCardBalance.FuelCardBalance(cardDetails, transactionInfo.CurrencyCode, transactionInfo.ExpiryDate) <> 0 Then
                    'Card balance enquiry failed
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, prClientFuelCardBalance.strErrorMessage, prClientFuelCardBalance.lErrorCode, _errorInfo, -1)
                    ' An unrecoverable comms error sets ProcessingError, and balanceInfo is left
                    ' untouched.
                    If PayRouterErrors.ConvertErrorCode(prClientFuelCardBalance.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                        methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                    Else
                        methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError
                    End If
                Else
                    'We got the balance
                    Select Case prClientFuelCardBalance.lResponseCode
                        Case PrClient.PRClientFuelCardBalance.PRFUELCARD_RESPONSECODE.PRFUELCARDRESPONSE_SUCCESS
                            balanceInfo.CardBalance = prClientFuelCardBalance.lCardBalance
                            balanceInfo.ResponseCode = TransactionData.FuelBalanceInfo.FuelBalanceResponseCode.Authorised
                            balanceInfo.TransactionReference = prClientFuelCardBalance.lTransactionReference
                        Case PrClient.PRClientFuelCardBalance.PRFUELCARD_RESPONSECODE.PRFUELCARDRESPONSE_EXPIRED
                            balanceInfo.ResponseCode = TransactionData.FuelBalanceInfo.FuelBalanceResponseCode.InvalidExpiryDate
                        Case PrClient.PRClientFuelCardBalance.PRFUELCARD_RESPONSECODE.PRFUELCARDRESPONSE_LAST_RELOAD
                            balanceInfo.ResponseCode = TransactionData.FuelBalanceInfo.FuelBalanceResponseCode.NoReload
                        Case PrClient.PRClientFuelCardBalance.PRFUELCARD_RESPONSECODE.PRFUELCARDRESPONSE_LIMIT_EXCEEDED
                            balanceInfo.ResponseCode = TransactionData.FuelBalanceInfo.FuelBalanceResponseCode.LimitExceeded
                        Case PrClient.PRClientFuelCardBalance.PRFUELCARD_RESPONSECODE.PRFUELCARDRESPONSE_INVALID_CARD_NO
                            balanceInfo.ResponseCode = TransactionData.FuelBalanceInfo.FuelBalanceResponseCode.InvalidCardNumber
                        Case PrClient.PRClientFuelCardBalance.PRFUELCARD_RESPONSECODE.PRFUELCARDRESPONSE_BAD_TRACK_DATA
                            balanceInfo.ResponseCode = TransactionData.FuelBalanceInfo.FuelBalanceResponseCode.InvalidTrackData
                        Case Else
                            balanceInfo.ResponseCode = TransactionData.FuelBalanceInfo.FuelBalanceResponseCode.ProcessingError
                    End Select
                    ' Success here covers every card outcome mapped above, including expired or
                    ' invalid cards.
                    methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                End If
                If _maintainConnection = False Then
                    'We need to log out
                    prClientLogin.Logout()
                End If
            End If
            If _maintainConnection = False Then
                'We established the connection to the server, and so here disconnect from it
                prClientSession.StopClient()
            Else
                ' A failed enquiry that maps to UnrecoverableCommsError is the only outcome that
                ' drops a kept session here.
                If methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError Then
                    'We are no longer logged in on the payrouter
                    LogoutClient(False)
                End If
            End If

            If _logXmlTransaction Then
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "FuelBalanceEnquiry", transactionInfo, _errorInfo, methodReturnCode)
            End If
        End If
        Return methodReturnCode
    End Function

    ''' <summary>
    ''' responseCode and availableBalance are written only on the paths below; otherwise they
    ''' keep the caller's values.
    ''' </summary>
    Public Function GiftCardAdmin(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal adminFunction As GiftCardAdminFunction, ByVal cardDetails1 As String, ByVal cardDetails2 As String, ByVal currencyCode As String, ByVal amount As Integer, ByVal referenceText As String, ByRef responseCode As GiftCardAdminResponseCode, ByRef availableBalance As Integer) As Zenvito.Library.Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GiftCardAdmin

        ' Most admin functions map to a single PayRouter gift card call. DeIssueCard instead runs
        ' a chain: enquire, debit the remaining balance, cancel, then de-issue. The result has two
        ' levels: methodReturnCode says whether PayRouter answered, and responseCode carries the
        ' card-level outcome. Two PayRouter errors, invalid card number and invalid expiry date,
        ' are turned into Success with a matching responseCode, so callers see them as card
        ' rejections.
        Dim methodReturnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError

        ' All seven string arguments must be non-null, but empty strings other than merchantid are
        ' accepted. For example, an empty cardDetails2 is passed through as given.
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or cardDetails1 Is Nothing Or cardDetails2 Is Nothing Or currencyCode Is Nothing Or referenceText Is Nothing Then
            'Some sort of invalid data has been passed
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf merchantid.Length = 0 Then
            'Some sort of invalid data has been passed
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Zero length value(s) passed", 0, _errorInfo, -1)
        ElseIf _maintainConnection = True And _loggedIn = False Then
            'We're asked to look after the connection, but we're not logged in
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Client not logged in", 0, _errorInfo, -1)
        Else
            If _logXmlTransaction Then
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "GiftCardAdmin", methodReturnCode)
            End If

            Dim doTransaction As Boolean = False
            Dim prClientSession As Zenvito.Library.PrClient.PRClientSession = New Zenvito.Library.PrClient.PRClientSession
            Dim prClientLogin As PrClient.PRClientLogin = New PrClient.PRClientLogin
            ' Session setup and login follow the same sequence as the other methods in this class.
            If _maintainConnection = False Then
                'We should set up the client and log in
                Dim prClientParms As PrClient.PRClientParms = GetPrClientParametersObject(connectionInfo)
                If prClientParms Is Nothing Then
                    'Problem getting the client parameters
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Parameters object is nothing", 0, _errorInfo, -1)
                ElseIf prClientSession.StartClient(prClientParms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                    'Failed connecting to prs
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                    methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                Else
                    'Connected
                    prClientLogin.Session = prClientSession
                    If password.Length > 0 Then 'First time connection will have an in-the-clear password
                        methodReturnCode = InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                    Else 'Otherwise, it's the secure password - or null
                        methodReturnCode = InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                    End If
                    If methodReturnCode = MethodReturnCodes.MethodReturnCode.Success Then
                        doTransaction = True
                    End If
                End If
            Else
                'We should use the existing connection
                prClientSession = _session
                doTransaction = True
            End If


            If doTransaction = True Then
                ' One PRClientGiftCardAdmin object serves every call in this method, so its
                ' lCardBalance, lResponseCode and lErrorCode always describe the most recent call
                ' made on it.
                Dim prClientGiftCardAdmin As PrClient.PRClientGiftCardAdmin = New PrClient.PRClientGiftCardAdmin
                Dim giftCardResponseCode As PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE
                prClientGiftCardAdmin.Session = prClientSession
                ' The enquiry is sent with both card strings and the caller's amount. Its only
                ' purpose is to learn the balance left on the card before that balance is cleared.
                If adminFunction = GiftCardAdminFunction.DeIssueCard Then
                    If prClientGiftCardAdmin.GiftcardAdmin(PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_ENQUIRE, cardDetails1, cardDetails2, currencyCode, amount, referenceText, "") <> 0 Then
                        'Card admin failed
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, prClientGiftCardAdmin.strErrorMessage, prClientGiftCardAdmin.lErrorCode, _errorInfo, -1)

                        ' A failed enquiry stops the de-issue chain before any debit, cancel or
                        ' de-issue call is made.
                        If PayRouterErrors.ConvertErrorCode(prClientGiftCardAdmin.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                            methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                        Else
                            methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError
                        End If
                    Else
                        Dim debitFailed As Boolean = False
                        ' The remaining balance is cleared by debiting its negative. For example,
                        ' a balance of 1250 sends a DEBIT of -1250. A balance of 0 or less skips
                        ' the debit and moves straight to cancel.
                        If prClientGiftCardAdmin.lCardBalance > 0 Then
                            If prClientGiftCardAdmin.GiftcardAdmin(PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_DEBIT, cardDetails1, "", currencyCode, prClientGiftCardAdmin.lCardBalance * -1, referenceText, "") <> 0 Then
                                debitFailed = True
                            End If
                        End If

                        ' A failed debit or cancel stops the sequence. The first failing call
                        ' decides the return code and the error mapped afterwards.
                        If debitFailed OrElse prClientGiftCardAdmin.GiftcardAdmin(PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_CANCEL, cardDetails1, "", currencyCode, 0, referenceText, "") <> 0 OrElse prClientGiftCardAdmin.GiftcardAdmin(PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_DEISSUE, cardDetails1, cardDetails2, currencyCode, amount, referenceText, "") <> 0 Then
                            'Card admin failed
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, prClientGiftCardAdmin.strErrorMessage, prClientGiftCardAdmin.lErrorCode, _errorInfo, -1)
                            ' Because the calls share one object, the error mapped here comes from
                            ' whichever call failed last, whether debit, cancel or de-issue.
                            If PayRouterErrors.ConvertErrorCode(prClientGiftCardAdmin.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                                methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                            Else
                                methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError
                            End If
                        Else
                            'Card admin successful
                            giftCardResponseCode = prClientGiftCardAdmin.lResponseCode
                            ' In the de-issue chain the response code comes from the final DEISSUE
                            ' call, and availableBalance is never written on this path.
                            methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                        End If
                    End If
                Else
                    ' DeIssueCard is handled above, so it has no case here. AdjustBalance is sent
                    ' as a DEBIT with the caller's amount unchanged.
                    Dim adminFunctionValue As PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION
                    Select Case adminFunction
                        Case GiftCardAdminFunction.BalanceEnquiry
                            adminFunctionValue = PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_ENQUIRE
                        Case GiftCardAdminFunction.BalanceTransfer
                            adminFunctionValue = PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_TRANSFER
                        Case GiftCardAdminFunction.CancelCard
                            adminFunctionValue = PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_CANCEL
                        Case GiftCardAdminFunction.IssueCard
                            adminFunctionValue = PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_ISSUE
                        Case GiftCardAdminFunction.TopupCard
                            adminFunctionValue = PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_TOPUP
                        Case GiftCardAdminFunction.AdjustBalance
                            adminFunctionValue = PrClient.PRClientGiftCardAdmin.PRGIFTCARD_ADMINFUNCTION.PRGIFTCARDADMINFUNCTION_DEBIT
                    End Select

                    ' The chosen function is sent in one call with every caller argument
                    ' unchanged. The same failure mapping as the other methods applies.
                    If prClientGiftCardAdmin.GiftcardAdmin(adminFunctionValue, cardDetails1, cardDetails2, currencyCode, amount, referenceText, "") <> 0 Then
                        'Card admin failed
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, prClientGiftCardAdmin.strErrorMessage, prClientGiftCardAdmin.lErrorCode, _errorInfo, -1)
                        If PayRouterErrors.ConvertErrorCode(prClientGiftCardAdmin.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                            methodReturnCode = MethodReturnCodes.MethodReturnCode.GeneralFailure
                        Else
                            methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError
                        End If
                    Else
                        'Card admin successful
                        giftCardResponseCode = prClientGiftCardAdmin.lResponseCode
                        ' availableBalance is updated only when the response is SUCCESS. For
                        ' example, an InsufficientFunds response leaves the caller's value as it
                        ' was.
                        If giftCardResponseCode = PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_SUCCESS Then
                            availableBalance = prClientGiftCardAdmin.lCardBalance
                        End If

                        methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                    End If
                End If
                ' The PrClient response code is translated into the library's own enumeration. A
                ' code not listed here leaves responseCode unchanged, even though the method
                ' returns Success.
                If methodReturnCode = MethodReturnCodes.MethodReturnCode.Success Then
                    Select Case giftCardResponseCode
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_SUCCESS
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.Authorised
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_ALREADY_ISSUED
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.CardAlreadyIssued
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_CANCELLED
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.CardCancelled
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_EXPIRED
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.CardExpired
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_NOT_ISSUED
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.CardNotIssued
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_INSUFFICIENT_FUNDS
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.InsufficientFunds
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_INVALID_CURRENCY_CODE
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.InvalidCurrencyCode
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_INVALID_CARD_NUMBER
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.InvalidCardNumber
                        Case PrClient.PRClientGiftCardAdmin.PRGIFTCARD_RESPONSECODE.PRGIFTCARDRESPONSE_DECLINED
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.Declined
                    End Select
                Else
                    ' Two request errors become card-level answers. An invalid card number error
                    ' returns Success with InvalidCardNumber, and an invalid expiry error returns
                    ' Success with CardExpired. Other errors leave responseCode untouched.
                    ' UnrecoverableCommsError is not among these cases, so ProcessingError
                    ' survives this step and still drops a kept session below.
                    Select Case PayRouterErrors.ConvertErrorCode(prClientGiftCardAdmin.lErrorCode)
                        Case PayRouterErrors.PayRouterErrorCode.InvalidCardNumber
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.InvalidCardNumber
                            methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                        Case PayRouterErrors.PayRouterErrorCode.InvalidExpiryDate
                            responseCode = PayRouterProcessor.GiftCardAdminResponseCode.CardExpired
                            methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                    End Select
                End If

                ' The logout happens after the error conversion above, so it runs for every
                ' outcome of a call that logged in itself.
                If _maintainConnection = False Then
                    'We need to log out
                    prClientLogin.Logout()
                End If
            End If
            If _maintainConnection = False Then
                'We established the connection to the server, and so here disconnect from it
                prClientSession.StopClient()
            Else
                ' This check comes after the conversion step. A request error turned into Success
                ' therefore never drops the shared session.
                If methodReturnCode = MethodReturnCodes.MethodReturnCode.ProcessingError Then
                    'We are no longer logged in on the payrouter
                    LogoutClient(False)
                End If
            End If

            ' The end node records the code after conversion, so a converted invalid card or
            ' expiry error is logged as Success.
            If _logXmlTransaction Then
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "GiftCardAdmin", methodReturnCode)
            End If
        End If
        ' Argument failures return ProcessingError and write nothing to responseCode or
        ' availableBalance.
        Return methodReturnCode
    End Function

#End Region

End Class
