Option Explicit On 

Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.PayRouter.ConfigSettings
Imports LibraryTransactionInfo = Zenvito.Library.TransactionData.TransactionInfo


Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

    ' ***********************************************************************************
    ' Sub:          Start Transaction 
    '
    ' Description:  Tells SmartPay about the start of a transaction
    '
    ' Parameters:   Byref Transaction Information object that is used to link the 
    '               encrypted started transaction to the encryption details. 
    '
    ' Return:       Method Return Code
    ' ***********************************************************************************
    ' 17.09.08  Shared secure object
    '+++ 
    ' Password not re-obtained in every transaction, if prior logon was with a SecureString.
    '--- 
    ' 15.01.13  Build 9 of V4.0
    ' Move  Multi currency items to securestring login parameters
    '+++
    ' New parameters in TransactionInfo object: DonationAccepted, DonationAmount
    ' Donation not done through start transaction for type terminal part pay.
    '---
    Public Function StartTransaction(ByVal merchantid As String, _
                                ByVal clientid As String, _
                                ByVal password As String, _
                                ByVal languageCode As String, _
                                ByRef connectionInfo As ConnectionInfo, _
                                ByRef transactionInfo As TransactionInfo, _
                                ByRef tillInformation As TillInformation) _
                            As MethodReturnCodes.MethodReturnCode _
                                Implements ITransactionProcessor.StartTransaction

        ' The result is UNDEFINED_ERROR, VALUE_ERROR or SUCCESSFUL, or InternalLogin's code
        ' when login fails.
        Dim rtn As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR


        'Validate passed values
        If merchantid Is Nothing Or clientid Is Nothing Or _
                    password Is Nothing Or transactionInfo Is Nothing Then
            ' Any Nothing argument ends the call with UNDEFINED_ERROR before anything is
            ' connected or written to the XML log.
            Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) 'E1000
            Return rtn
        Else
            ' Only merchantid must be non-empty. An empty password is allowed and selects the
            ' stored SecureString below.
            If merchantid.Length = 0 Then 'Validate length
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo) 'E1000
                Return rtn
            End If
        End If

        'Check whether maintaining connection and whether client is currently logged in
        If _maintainConnection And Not _loggedIn Then
            ' With a kept connection there is no login in this call. It relies on an earlier
            ' login having set _loggedIn and _session.
            Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo) 'E1000
            Return rtn
        End If

        ' The start node is written before any connection is made, so it always records rtn as
        ' UNDEFINED_ERROR. The end node written after the call carries the final code.
        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "StartTransaction", transactionInfo, _errorInfo, rtn)
        End If

        Dim loginSucceeded As Boolean = False
        ' When the connection is kept, prs is replaced by _session. Otherwise this new session
        ' is started and stopped within this call.
        Dim prs As New PRClientSession 'Object to keep track of client session
        Dim prl As New PRClientLogin 'Object to login to PayRouter


        If _maintainConnection = False Then
            'Get the instance of prclientparms object
            Dim prcp As PRClientParms
            Dim rc As Long

            'Connect to TF and create a session/context
            prcp = GetPrClientParametersObject(connectionInfo)

            ' TypeOf returns False for Nothing, so this catches a missing parameters object.
            ' No client has been started yet, so there is nothing to stop.
            If TypeOf prcp Is PRClientParms = False Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo) 'E1095
                Return rtn
            End If

            rc = prs.StartClient(prcp, False, False)
            ' A non-zero StartClient result is treated as a communications failure. It returns
            ' VALUE_ERROR at once, so no end node is written to the XML log.
            If rc <> 0 Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo)
                rtn = MethodReturnCodes.MethodReturnCode.VALUE_ERROR 'Code E1000 Return informational error to indicate PayRouter communications failure
                Return rtn
            Else
                'Login
                prl.Session = prs
                If password.Length > 0 Then
                    rtn = InternalLogin(prl, merchantid, clientid, password, connectionInfo)
                Else
                    ' An empty password means the SecureString from a prior logon is used, so
                    ' the password is not asked for again. Nothing is rejected above, so
                    ' callers pass an empty string to reuse it.
                    rtn = InternalLogin(prl, merchantid, clientid, _securePass, connectionInfo)
                End If
                ' A failed login leaves rtn as the code InternalLogin returned. The work below
                ' is skipped and no Logout is sent, but the client is still stopped.
                If rtn = MethodReturnCodes.MethodReturnCode.SUCCESSFUL Then loginSucceeded = True
            End If

        Else
            ' The kept session is used as it is. loginSucceeded is set without a check because
            ' _loggedIn was tested above.
            prs = _session
            loginSucceeded = True
        End If

        If loginSucceeded Then
            Dim prst As New PrClientStartTransaction
            Dim transType As PRClientTransInfo.PRTRANSINFO_TRANSTYPES

            Dim promptForTip As Boolean = False
            Dim promptForName As Boolean = False
            Dim promptForSwipe As Boolean = False
            Dim promptForMessage As Boolean = False


            'We need to set this property here in case the secure login is the
            'first login and therefore is run after this property is initialised in smart pay.login
            _session.PrLocaleId = _prLocaleId

            'Send start transaction to PayRouter

            prst.Session = _session

            'Translate transaction type to PayRouter enumeration value
            Select Case transactionInfo.TransType
                ' Transaction types not listed here leave transType at its default enumeration
                ' value.
                Case LibraryTransactionInfo.TransactionType.Background
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_BACKGROUND
                Case LibraryTransactionInfo.TransactionType.InstalmentPayment
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_INSTALMENTPAYMENT
                Case LibraryTransactionInfo.TransactionType.RecurringPayment
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_RECURRINGPAYMENT
                ' CreditAuthorisation is sent as the PayRouter deposit type.
                Case LibraryTransactionInfo.TransactionType.CreditAuthorisation
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_DEPOSIT
                Case LibraryTransactionInfo.TransactionType.PartialRefund
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_PARTIAL_REFUND
                Case LibraryTransactionInfo.TransactionType.ReFund
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_REFUND
                Case LibraryTransactionInfo.TransactionType.OpenTab
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_OPENTAB
                Case LibraryTransactionInfo.TransactionType.CashAdvance
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_CASHADVANCE
                Case LibraryTransactionInfo.TransactionType.Sale
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_SALE
                Case LibraryTransactionInfo.TransactionType.PreAuth
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_PREAUTH_SALE
                Case LibraryTransactionInfo.TransactionType.TerminalPartPay
                    transType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANSTYPE_TERMINAL_PARTPAY
            End Select

            ' Each prompt flag is True only when the caller allowed that data entry type on
            ' transactionInfo. All four default to False.
            If transactionInfo.IsStartTransactionDataEntryTypeAllowed(LibraryTransactionInfo.DataEntryType.Tip) Then promptForTip = True
            If transactionInfo.IsStartTransactionDataEntryTypeAllowed(LibraryTransactionInfo.DataEntryType.Name) Then promptForName = True
            If transactionInfo.IsStartTransactionDataEntryTypeAllowed(LibraryTransactionInfo.DataEntryType.Message) Then promptForMessage = True
            If transactionInfo.IsStartTransactionDataEntryTypeAllowed(LibraryTransactionInfo.DataEntryType.LoyaltyCardSwipe) Then promptForSwipe = True

            'Save object to hold donation settings
            prst.Session.Parameters.DonationAccepted = transactionInfo.DonationAccepted

            ' The donation setting written to the session parameters just above must be set
            ' before this call, because it is read back afterwards. Amounts pass through
            ' TextUtils.ConvertToInt and the donation amount through ConvertToLong.
            If prst.StartTransaction(transactionInfo.CurrencyCode, TextUtils.ConvertToInt(transactionInfo.TransactionAmount), TextUtils.ConvertToInt(transactionInfo.CashAmount), TextUtils.ConvertToInt(transactionInfo.GratuityAmount), _
                                                                transType, _
                                                                tillInformation.MerchantName, _
                                                                tillInformation.Address1, _
                                                                languageCode, _
                                                                promptForTip, promptForMessage, promptForName, _
                                                                promptForSwipe, _
                                                                transactionInfo.TransactionSettings, _
                                                                TextUtils.ConvertToLong(transactionInfo.DonationAmount), transactionInfo.CharityName) <> 0 Then


                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, prst.strErrorMessage, prst.lErrorCode, _errorInfo)

                ' An unrecoverable comms error sets rtn to UNDEFINED_ERROR on purpose, so a
                ' kept session is logged out further down. Any other PayRouter error becomes
                ' VALUE_ERROR and the kept session stays open.
                If PayRouterErrors.ConvertErrorCode(prst.lErrorCode) = PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                    rtn = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR
                Else
                    rtn = MethodReturnCodes.MethodReturnCode.VALUE_ERROR 'Code 1001
                End If

            Else
                ' Gratuity values are taken from the session parameters only when the start
                ' succeeded. On failure transactionInfo keeps the caller's values.
                transactionInfo.GratuityAmount = _session.Parameters.GratuityAmount
                transactionInfo.GratuityRequestSent = _session.Parameters.GratuityRequestSent

                ' A zero return from StartTransaction only means the request went through. The
                ' terminal's own answer is in lResponseCode, and the method still returns
                ' SUCCESSFUL when the terminal did not accept.
                If prst.lResponseCode = PrClientStartTransaction.PRSTARTTRANS_RESPONSECODE.PRSTARTTRANS_RESPONSECODE_ACCEPTED Then
                    transactionInfo.StartTransactionAcceptedByPed = True
                Else
                    transactionInfo.StartTransactionAcceptedByPed = False
                End If

                'Set the required start transaction data entry info
                If prst.IsDataEntryTypeSupported(PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_NAME) Then
                    ' The requested data entry types, read into the prompt flags above, are
                    ' replaced by what the terminal reports it supports. After a successful
                    ' start the set lists supported types, not requested ones.
                    transactionInfo.AddStartTransactionDataEntryType(LibraryTransactionInfo.DataEntryType.Name)
                Else
                    transactionInfo.RemoveStartTransactionDataEntryType(LibraryTransactionInfo.DataEntryType.Name)
                End If
                If prst.IsDataEntryTypeSupported(PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_TIP) Then
                    transactionInfo.AddStartTransactionDataEntryType(LibraryTransactionInfo.DataEntryType.Tip)
                Else
                    transactionInfo.RemoveStartTransactionDataEntryType(LibraryTransactionInfo.DataEntryType.Tip)
                End If
                If prst.IsDataEntryTypeSupported(PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_MESSAGE_ACKNOWLEDGEMENT) Then
                    transactionInfo.AddStartTransactionDataEntryType(LibraryTransactionInfo.DataEntryType.Message)
                Else
                    transactionInfo.RemoveStartTransactionDataEntryType(LibraryTransactionInfo.DataEntryType.Message)
                End If
                If prst.IsDataEntryTypeSupported(PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_CARDSWIPE) Then
                    transactionInfo.AddStartTransactionDataEntryType(LibraryTransactionInfo.DataEntryType.LoyaltyCardSwipe)
                Else
                    transactionInfo.RemoveStartTransactionDataEntryType(LibraryTransactionInfo.DataEntryType.LoyaltyCardSwipe)
                End If

                'update object whether terminal part pay is required.
                If prst.Session.Parameters.DonationAccepted Then
                    ' DonationAccepted was copied into the session parameters before the call.
                    ' If it is still set afterwards, or the terminal confirmed the donation
                    ' prompt, the donation stands.
                    transactionInfo.DonationAccepted = True
                ElseIf prst.DonationPromptResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RESPONSECODE_CONFIRMED Then
                    transactionInfo.DonationAccepted = True
                Else
                    ' Neither the session flag nor a confirmed prompt is set, so the donation
                    ' is dropped and its amount reset to "0". Later steps then see no
                    ' donation.
                    transactionInfo.DonationAccepted = False
                    transactionInfo.DonationAmount = "0"
                End If

                rtn = MethodReturnCodes.MethodReturnCode.SUCCESSFUL
            End If

            'Only logout if we are not maintaining the connection and we logged in
            If _maintainConnection = False Then prl.Logout()

        End If

        'Shut down the connection
        If _maintainConnection = False Then
            prs.StopClient()
        Else
            'Only log out the proxy client if a value error occured.
            'Any recoverable comms error will have been corrected for immediately.
            If rtn = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR Then
                ' With a kept connection loginSucceeded is always True, so rtn here is
                ' SUCCESSFUL, VALUE_ERROR or UNDEFINED_ERROR. UNDEFINED_ERROR only comes from
                ' an unrecoverable comms error.
                LogoutClient(False)
            End If

        End If

        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "StartTransaction", transactionInfo, _errorInfo, rtn)
        End If

        Return rtn

    End Function

    ' ***********************************************************************************
    ' Function:      Receipt Data 
    '
    ' Description:  Gets the receipt data item
    '
    ' Parameters:   Byref Transaction Information object that is used to link the 
    '               encrypted started transaction to the encryption details.
    '
    ' Return:       Method Return Code
    ' ***********************************************************************************
    ' 17.09.08  Shared secure object
    '+++ 
    ' Password not re-obtained in every transaction, if prior logon was with a SecureString.
    '---
    ' 27.02.11  Build 22. Duplicate receipt printing
    '+++ 
    ' New input parameter to print duplicate receipt
    '--- 
    Public Function ReceiptData(ByVal merchantid As String, _
                             ByVal clientid As String, _
                             ByVal password As String, _
                             ByVal languageCode As String, _
                             ByRef connectionInfo As ConnectionInfo, _
                             ByRef transactionInfo As TransactionInfo, _
                             ByRef tillInformation As TillInformation, _
                             ByVal printMerchantHeader As Boolean, _
                             ByVal printCustomerHeader As Boolean, _
                             ByVal duplicateReceipt As Boolean) _
                         As MethodReturnCodes.MethodReturnCode _
                             Implements ITransactionProcessor.ReceiptData


        ' Returns SUCCESSFUL only when rendered receipts were fetched. The header and
        ' duplicate flags are passed straight to GetReceipts.
        Dim rtn As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR



        'Validate passed values
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
            Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) 'E1000
            Return rtn
        Else
            If merchantid.Length = 0 Then 'Validate length
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo) 'E1000
                Return rtn
            End If
        End If

        'Check whether maintaining connection and whether client is currently logged in
        If _maintainConnection And Not _loggedIn Then
            Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo) 'E1000
            Return rtn
        End If

        If _logXmlTransaction Then
            ' The start node records rtn before the call, which is always UNDEFINED_ERROR at
            ' this point.
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "ReceiptData", transactionInfo, _errorInfo, rtn)
        End If

        Dim loginSucceeded As Boolean = False
        Dim prs As New PRClientSession 'Object to keep track of client session
        Dim prl As New PRClientLogin 'Object to login to PayRouter

        If _maintainConnection = False Then
            'Get the instance of prclientparms object
            Dim prcp As PRClientParms
            Dim rc As Long

            'Connect to TF and create a session/context
            prcp = GetPrClientParametersObject(connectionInfo)

            If TypeOf prcp Is PRClientParms = False Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo) 'E1095
                Return rtn
            End If
            rc = prs.StartClient(prcp, False, False)
            If rc <> 0 Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo)
                rtn = MethodReturnCodes.MethodReturnCode.VALUE_ERROR 'Code E1000 Return informational error to indicate communications failure 
                Return rtn
            Else
                'Login
                prl.Session = prs
                ' An empty password selects the SecureString from a prior logon.
                If password.Length > 0 Then
                    rtn = InternalLogin(prl, merchantid, clientid, password, connectionInfo)
                Else
                    rtn = InternalLogin(prl, merchantid, clientid, _securePass, connectionInfo)
                End If
                ' On a failed login rtn keeps InternalLogin's code, and the client is stopped
                ' without a Logout.
                If rtn = MethodReturnCodes.MethodReturnCode.SUCCESSFUL Then loginSucceeded = True
            End If
        Else
            prs = _session
            loginSucceeded = True
        End If

        If loginSucceeded Then
            Dim prrr As New PRClientRenderedReceipt

            prrr.Session = prs

            ' TransactionReference and UniqueClientReference are the keys used to find the
            ' receipts.
            If prrr.GetReceipts(transactionInfo.TransactionReference, transactionInfo.UniqueClientReference, printMerchantHeader, printCustomerHeader, duplicateReceipt) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, prrr.ErrorInformation.ErrorMessage, prrr.ErrorInformation.ErrorNumber, _errorInfo)


                ' As in StartTransaction, an unrecoverable comms error sets rtn to
                ' UNDEFINED_ERROR, so a kept session is logged out below.
                If PayRouterErrors.ConvertErrorCode(prrr.ErrorInformation.ErrorNumber) = PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                    rtn = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR
                Else
                    rtn = MethodReturnCodes.MethodReturnCode.VALUE_ERROR 'code 1001
                End If

            Else
                ' Receipts are replaced only on success. On failure transactionInfo keeps any
                ' earlier receipt text.
                transactionInfo.MerchantRenderedReceipt = prrr.MerchantReceipt
                transactionInfo.CustomerRenderedReceipt = prrr.CustomerReceipt
                rtn = MethodReturnCodes.MethodReturnCode.SUCCESSFUL
            End If

            'Only logout if we are not maintaining the connection and we logged in
            If _maintainConnection = False Then prl.Logout()

        End If

        'Shut down the connection
        If _maintainConnection = False Then
            prs.StopClient()
        Else
            'Only log out the proxy client if a value error occured.
            'Any recoverable comms error will have been corrected for immediately.
            If rtn = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR Then
                ' With a kept connection, UNDEFINED_ERROR here only comes from an
                ' unrecoverable comms error.
                LogoutClient(False)
            End If

        End If
        

        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "ReceiptData", transactionInfo, _errorInfo, rtn)
        End If


        Return rtn

    End Function

    ' ***********************************************************************************
    ' Function:      CheckPaymentStatus
    '
    ' Description:  Gets the status and prepares the session for that status
    '               Allows the core library to ask the status of a payment and prepare data 
    '               required for the collection of additional information
    '               
    '
    ' Parameters:   Byref Payment Information object that is used to obtain the transaction
    '               references and settings
    '               Also returns the status code of the current payment
    '
    ' Return:       Method Return Code
    ' ***********************************************************************************
    ' 17.09.08  Shared secure object
    '+++ 
    ' Password not re-obtained in every transaction, if prior logon was with a SecureString.
    '--- 
    Public Function CheckPaymentStatus(ByVal merchantid As String, _
                                       ByVal clientid As String, _
                                       ByVal password As String, _
                                       ByRef connectionInfo As ConnectionInfo, _
                                       ByRef paymentInfo As PaymentInfo) _
                                    As MethodReturnCodes.MethodReturnCode _
                                    Implements ITransactionProcessor.CheckPaymentStatus

        Dim rtn As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR

        'Validate passed values
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or paymentInfo Is Nothing Then
            Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) 'E1000
            Return rtn
        Else
            If merchantid.Length = 0 Then  'Validate length
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo) 'E1000
                Return rtn
            End If
        End If

        'Check whether maintaining connection and whether client is currently logged in
        If _maintainConnection And Not _loggedIn Then
            Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo) 'E1000
            Return rtn
        End If

        If _logXmlTransaction Then
            ' Only return codes are logged for this call, not payment data. The start node
            ' therefore always shows UNDEFINED_ERROR.
            _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "CheckPaymentStatus", rtn)
        End If

        Dim loginSucceeded As Boolean = False
        Dim prs As New PRClientSession 'Object to keep track of client session
        Dim prl As New PRClientLogin 'Object to login to PayRouter

        If _maintainConnection = False Then
            'Get the instance of prclientparms object
            Dim prcp As PRClientParms
            Dim rc As Long

            'Connect to TF and create a session/context
            prcp = GetPrClientParametersObject(connectionInfo)

            If TypeOf prcp Is PRClientParms = False Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo) 'E1095
                Return rtn
            End If
            rc = prs.StartClient(prcp, False, False)
            If rc <> 0 Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo)
                rtn = MethodReturnCodes.MethodReturnCode.VALUE_ERROR 'Code E1000 Return informational error to indicate PayRouter communications failure
                Return rtn
            Else
                'Login
                prl.Session = prs
                ' An empty password selects the SecureString from a prior logon.
                If password.Length > 0 Then
                    rtn = InternalLogin(prl, merchantid, clientid, password, connectionInfo)
                Else
                    rtn = InternalLogin(prl, merchantid, clientid, _securePass, connectionInfo)
                End If
                ' On a failed login rtn keeps InternalLogin's code, and the client is stopped
                ' without a Logout.
                If rtn = MethodReturnCodes.MethodReturnCode.SUCCESSFUL Then loginSucceeded = True
            End If
        Else
            prs = _session
            loginSucceeded = True
        End If

        'If we successfully logged in then continue with the status check
        If loginSucceeded Then
            Dim prc As New PRClientPaymentStatus

            prc.Session = prs
            If prc.CheckPaymentStatus(paymentInfo) <> 0 Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Check payment status failed [", prc.ErrorInformation.ErrorMessage, "]"), prc.ErrorInformation.ErrorNumber, _errorInfo)

                ' An unrecoverable comms error sets rtn to UNDEFINED_ERROR, so a kept session
                ' is logged out below. Other errors give VALUE_ERROR.
                If PayRouterErrors.ConvertErrorCode(prc.ErrorInformation.ErrorNumber) = PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                    rtn = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR
                Else
                    rtn = MethodReturnCodes.MethodReturnCode.VALUE_ERROR 'Code 1001
                End If

            Else
                rtn = MethodReturnCodes.MethodReturnCode.SUCCESSFUL
            End If

            'Only logout if we are not maintaining the connection and we logged in
            If _maintainConnection = False Then prl.Logout()
        End If

        'Shut down the connection
        If _maintainConnection = False Then
            prs.StopClient()
        Else
            'Only log out the proxy client if a value error occured.
            'Any recoverable comms error will have been corrected for immediately.
            If rtn = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR Then
                ' With a kept connection, UNDEFINED_ERROR here only comes from an
                ' unrecoverable comms error.
                LogoutClient(False)
            End If

        End If

        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "CheckPaymentStatus", rtn)
        End If

        Return rtn

    End Function

    ' ***********************************************************************************
    ' Function:      PaymentAction
    '
    ' Description:  Interacts with the device inside payrouter for an event
    '               using the data passed in a paymentInfo object
    ' 
    '
    ' Parameters:   Byref Payment Information object that is used to obtain the transaction
    '               references and settings
    '
    ' Return:       Method Return Code
    ' ***********************************************************************************
    ' 17.09.08  Shared secure object
    '+++ 
    ' Password not re-obtained in every transaction, if prior logon was with a SecureString.
    '--- 
    Public Function PaymentAction(ByVal merchantid As String, _
                                  ByVal clientid As String, _
                                  ByVal password As String, _
                                  ByRef connectionInfo As ConnectionInfo, _
                                  ByRef paymentInfo As PaymentInfo _
                            ) As MethodReturnCodes.MethodReturnCode _
                                Implements ITransactionProcessor.PaymentAction

        Dim rtn As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR

        'Validate passed values
        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or paymentInfo Is Nothing Then
            Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) 'E1000
            Return rtn
        Else
            If merchantid.Length = 0 Then  'Validate length
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo) 'E1000
                Return rtn
            End If
        End If

        'Check whether maintaining connection and whether client is currently logged in
        If _maintainConnection And Not _loggedIn Then
            Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo) 'E1000
            Return rtn
        End If

        If _logXmlTransaction Then
            ' Only return codes are logged for this call, so the start node always shows
            ' UNDEFINED_ERROR.
            _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "PaymentAction", rtn)
        End If

        Dim loginSucceeded As Boolean = False
        Dim prs As New PRClientSession 'Object to keep track of client session
        Dim prl As New PRClientLogin 'Object to login to PayRouter

        If _maintainConnection = False Then
            'Get the instance of prclientparms object
            Dim prcp As PRClientParms
            Dim rc As Long

            'Connect to TF and create a session/context
            prcp = GetPrClientParametersObject(connectionInfo)

            If TypeOf prcp Is PRClientParms = False Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo) 'E1095
                Return rtn
            End If
            rc = prs.StartClient(prcp, False, False)
            If rc <> 0 Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo)
                rtn = MethodReturnCodes.MethodReturnCode.VALUE_ERROR 'Code E1000 Return informational error to indicate PayRouter communication failure
                Return rtn
            Else
                'Login
                prl.Session = prs
                ' An empty password selects the SecureString from a prior logon.
                If password.Length > 0 Then
                    rtn = InternalLogin(prl, merchantid, clientid, password, connectionInfo)
                Else
                    rtn = InternalLogin(prl, merchantid, clientid, _securePass, connectionInfo)
                End If
                ' On a failed login rtn keeps InternalLogin's code, and the client is stopped
                ' without a Logout.
                If rtn = MethodReturnCodes.MethodReturnCode.SUCCESSFUL Then loginSucceeded = True
            End If

        Else
            prs = _session
            loginSucceeded = True
        End If

        'If we successfully logged in then continue with the payment update
        If loginSucceeded Then
            Dim pru As New PRClientUpdatePayment

            'Send the update to PayRouter
            pru.Session = prs
            If pru.UpdatePayment(paymentInfo) <> 0 Then
                Library.Common.ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Payment update failed [", pru.ErrorInformation.ErrorMessage, "]"), pru.ErrorInformation.ErrorNumber, _errorInfo)

                ' An unrecoverable comms error sets rtn to UNDEFINED_ERROR, so a kept session
                ' is logged out below. Other errors give VALUE_ERROR.
                If PayRouterErrors.ConvertErrorCode(pru.ErrorInformation.ErrorNumber) = PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                    rtn = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR
                Else
                    rtn = MethodReturnCodes.MethodReturnCode.VALUE_ERROR 'Code 1001
                End If

            Else
                rtn = MethodReturnCodes.MethodReturnCode.SUCCESSFUL
            End If

            pru = Nothing

            'Only logout if we are not maintaining the connection and we logged in
            If _maintainConnection = False Then prl.Logout()
        End If

        'Shut down the connection
        If _maintainConnection = False Then
            prs.StopClient()
        Else
            'Only log out the proxy client if a value error occured.
            'Any recoverable comms error will have been corrected for immediately.
            If rtn = MethodReturnCodes.MethodReturnCode.UNDEFINED_ERROR Then
                ' With a kept connection, UNDEFINED_ERROR here only comes from an
                ' unrecoverable comms error.
                LogoutClient(False)
            End If
        End If

        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "PaymentAction", rtn)
        End If

        Return rtn

    End Function


End Class
