' Defines the enums the PayRouter processor shares with its callers, exposes its error, login and
' next-action state as read-only properties, and runs two requests against the gateway client: a
' donation enquiry and a transaction search report. Both requests follow one pattern. They check
' the inputs and login state first. When _maintainConnection is false they open their own
' PRClientSession, log in, run the request, log out and stop the session. When it is true they
' reuse the shared _session and log the client out after a CriticalError. Each request starts its
' result at CriticalError and moves it to TransactionError or Success only as steps complete, and
' with _logXmlTransaction set it writes XML log nodes before and after the work.
Option Explicit On

Imports System
Imports System.Text

Imports Zenvito.Library.Common
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Database
Imports Zenvito.Library.Encryption

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

    ''' <summary>
    ''' Members without explicit values take consecutive numbers from 0, so NoAction is 0 and
    ''' FallForward is 4, and an unassigned PerformAction reads as NoAction. The aliases below reuse
    ''' those numbers. Because several names share a value, ToString on such a value may return any
    ''' of them, so compare by value, not by name.
    ''' </summary>
    Enum PerformAction
        NoAction
        SwipeCardOnTill
        InsertCardOnPed
        PromptForPinBypass
        FallForward
        ' The callers' other names
        NoActionDefined = NoAction
        ''' <summary>
        ''' Each alias is only a second name for the value on its right, so PAA_DOCARDENQUIRY and
        ''' INSERT_CARD both equal InsertCardOnPed (2) and cannot be told apart once stored.
        ''' </summary>
        PAA_NOACTION = NoAction
        PAA_MAGSTRIPEFALLBACK = SwipeCardOnTill
        INSERT_CARD = InsertCardOnPed
        PAA_DOCARDENQUIRY = InsertCardOnPed
        REQUEST_PIN_BYPASS = PromptForPinBypass
        FALL_FORWARD = FallForward
        PAA_GETPRCARD = FallForward
    End Enum

    ''' <summary>
    ''' ConfirmAsAuthorised is 0, ConfirmAsCancelled 1 and ConfirmAsDeclined 2.
    ''' CONFIRMATIONTYPE_SPECIFYSTATE follows them without an explicit value, so it is 3, and the
    ''' explicit aliases after it do not shift it.
    ''' </summary>
    Enum ConfirmationType
        ConfirmAsAuthorised
        ConfirmAsCancelled
        ConfirmAsDeclined
        ' Matches no case of ConfirmTransaction, so it confirms with the defaults there.
        CONFIRMATIONTYPE_SPECIFYSTATE
        ' The callers' other names
        CONFIRMATIONTYPE_AUTHORISED = ConfirmAsAuthorised
        ''' <summary>
        ''' CONFIRM_REP and Success both equal 0, so they are interchangeable with
        ''' ConfirmAsAuthorised in any comparison or Select Case.
        ''' </summary>
        CONFIRM_REP = ConfirmAsAuthorised
        Success = ConfirmAsAuthorised
        CONFIRMATIONTYPE_CANCELLED = ConfirmAsCancelled
        CANCEL_REP = ConfirmAsCancelled
        Cancel = ConfirmAsCancelled
        DECLINE_REP = ConfirmAsDeclined
        ' 012 sends these as the cloud confirm types A, D and C
        Reversal = ConfirmAsAuthorised
        VoidTransaction = ConfirmAsDeclined
        Confirmation = ConfirmAsCancelled
    End Enum

    ''' <summary>
    ''' Values run consecutively from MailOrder = 0 to TaxFree = 29 in declaration order, so
    ''' inserting or reordering a member changes the number of every member after it.
    ''' </summary>
    Enum LoginPrivilege
        MailOrder
        CustomerPresent
        ECommerce
        ContinuousOrder
        KeyEntry
        SwipeEntry
        DippedEntry
        GratuityClientOnly
        GratuityAll
        ReportClientOnly
        ReportAll
        ArchiveDatabase
        BatchUpload
        BatchEnquiryClientOnly
        BatchEnquiryAll
        ClientConfiguration
        SearchTransactionClientOnly
        SearchTransactionAll
        ConfirmTransactionClientOnly
        ConfirmtransactionAll
        EndSessionClientOnly
        EndSessionAll
        ReceiptInfoClientOnly
        ReceiptInfoAll
        Dcc
        GiftCard
        NoDataEntry
        ETopup
        ActivateClient
        TaxFree
    End Enum

    ''' <summary>
    ''' ALL is 0, ACTIVE 1, COMPLETED 2 and REVERSED 3, so an unassigned TransactionStatus reads as
    ''' ALL.
    ''' </summary>
    Enum TransactionStatus
        ALL
        ACTIVE
        COMPLETED
        REVERSED
    End Enum

    ''' <summary>
    ''' Numbered from BalanceEnquiry = 0 to AdjustBalance = 6 in declaration order.
    ''' </summary>
    Enum GiftCardAdminFunction
        BalanceEnquiry
        CancelCard
        IssueCard
        DeIssueCard
        TopupCard
        BalanceTransfer
        AdjustBalance
    End Enum
    ''' <summary>
    ''' Authorised is 0, so an unassigned GiftCardAdminResponseCode reads as Authorised rather than
    ''' as a failure code.
    ''' </summary>
    Enum GiftCardAdminResponseCode
        Authorised
        CardNotFound
        CardExpired
        InvalidCurrencyCode
        InsufficientFunds
        Declined
        CardCancelled
        CardNotIssued
        InvalidCardNumber
        CardAlreadyIssued
    End Enum

    ''' <summary>
    ''' The primary states number from ReaderUnavailable = 0 to Retap = 18; for example CardSwiped
    ''' is 9 and CustomerCancel is 16. Every name after Retap is an alias for one of these.
    ''' AddAmountComplete (4), PreOnlineComplete (5) and IssDataProcessed (6) have no alias.
    ''' </summary>
    Enum CurrentCardReaderStatus
        ReaderUnavailable
        CardNotInserted
        CardInserted
        CardOpened
        AddAmountComplete
        PreOnlineComplete
        IssDataProcessed
        Processing
        RemoveCard
        CardSwiped
        MagFallback
        CardNotAccepted
        MagstripeCaptured
        Tapped
        FallbackInsert
        FallbackInsertOrSwipe
        CustomerCancel
        KeyCard
        Retap
        ' The callers' other names, by what each caller does with the status
        CRFAULTY = ReaderUnavailable
        ' 027 FullyIntegratedTransaction
        CRS_UNAVAILABLE = ReaderUnavailable
        ''' <summary>
        ''' Several caller names fold onto one state. CRFAULTY, CRS_UNAVAILABLE,
        ''' CARDREADERSTATUS_RESET, CARDREADERSTATUS_TIMEDOUT, Unknown and
        ''' StatusCardReaderUnavailable all equal 0, so the distinction between them is lost once a
        ''' value is stored.
        ''' </summary>
        CRS_IDLE = CardNotInserted
        CRS_KEYED = CardInserted
        CRS_MANUALLY_ENTERED = CardOpened
        CTRS_PROCESSING_TRANSACTION = Processing
        CTRS_REMOVE_CARD = RemoveCard
        CRS_SWIPED = CardSwiped
        CRS_MANUAL_ENTRY = MagFallback
        CRS_CARD_BLOCKED = CardNotAccepted
        CRS_MANUAL_CLASSIFY = MagstripeCaptured
        CRS_TAGGED = Tapped
        CRS_FORCE_INSERT = FallbackInsert
        CTRS_INSERT_OR_SWIPE = FallbackInsertOrSwipe
        CRS_CLIENT_ABORTED = CustomerCancel
        CRS_CHIP_AND_PIN_DEVICE = KeyCard
        CRS_RE_TAP = Retap
        ' 027 NonGuiTransaction
        CARDREADERSTATUS_RESET = ReaderUnavailable
        ''' <summary>
        ''' RESET and TIMEDOUT are both ReaderUnavailable (0), so a caller cannot tell a timeout
        ''' from a reset by this value.
        ''' </summary>
        CARDREADERSTATUS_TIMEDOUT = ReaderUnavailable
        CARDREADERSTATUS_CHIPCARDPRESENT = CardInserted
        CARDREADERSTATUS_WAITCHIPCARD = CardOpened
        CARDREADERSTATUS_INSERTCARDPRESENT = RemoveCard
        CARDREADERSTATUS_SWIPPEDCARDPRESENT = CardSwiped
        CARDREADERSTATUS_CHIPFAILEDNOTALLOWED = MagFallback
        CARDREADERSTATUS_SWIPPEDCARDENTRY = MagstripeCaptured
        CARDREADERSTATUS_CONTACTLESSCARDPRESENT = Tapped
        CARDREADERSTATUS_ABORTREQUESTED = CustomerCancel
        CARDREADERSTATUS_KEYEDCARDENTRY = KeyCard
        ' 027 CustomerValidation
        Unknown = ReaderUnavailable
        Insert = CardInserted
        Removed = RemoveCard
        Swipe = CardSwiped
        Unsupported = CardNotAccepted
        Available = MagstripeCaptured
        Tap = Tapped
        AbortByCustomer = CustomerCancel
        KeyEntered = KeyCard
        ' 027 TaxfreeOperation
        StatusCardReaderUnavailable = ReaderUnavailable
        StatusWaitingForCard = CardNotInserted
        StatusWaitingForCardInserted = CardInserted
        ''' <summary>
        ''' These two error states both map to CardOpened (3), the same value as
        ''' CRS_MANUALLY_ENTERED and CARDREADERSTATUS_WAITCHIPCARD.
        ''' </summary>
        StatusWaitingForCardInsertionError = CardOpened
        StatusWaitingForCardRemovedAfterCardInsertionError = CardOpened
        StatusWaitingForCardProcessing = Processing
        StatusWaitingForCardRemoval = RemoveCard
        StatusWaitingForCardSwiped = CardSwiped
        StatusWaitingForCardSwipeError = MagFallback
        StatusWaitingForCardNotAccepted = CardNotAccepted
        StatusWaitingForCardTapped = Tapped
        ''' <summary>
        ''' Both tapped states equal Tapped (13). Only StatusWaitingForCardTapNotProcessed maps to
        ''' Retap (18).
        ''' </summary>
        StatusWaitingForCardTapProcessingController = Tapped
        StatusWaitingForCardTapNotProcessed = Retap
        StatusWaitingForCardNone = FallbackInsert
        StatusWaitingForCardPin = FallbackInsertOrSwipe
        StatusWaitingForAbort = CustomerCancel
        StatusWaitingForCardManualEntryRequested = KeyCard
    End Enum

    ' Oct 27, 2020 . Change to encrypt the password of merchant

#Region "Outbound read only properties"

    ''' <summary>
    ''' Never returns Nothing. Before any error has been recorded it gives a new ErrorInfo;
    ''' afterwards it returns what _errorInfo.GetCopy gives, not the field itself.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo Implements ITransactionProcessor.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    Public ReadOnly Property IsPasswordExpired() As Boolean Implements ITransactionProcessor.IsPasswordExpired
        Get
            Return _passwordExpired
        End Get
    End Property

    ''' <summary>
    ''' Returns the last action stored in _performAction. Callers may compare it against any alias
    ''' of PerformAction, because the aliases share the primary members' values.
    ''' </summary>
    Public ReadOnly Property NextActionToPerform() As PerformAction Implements ITransactionProcessor.NextActionToPerform
        Get
            Return _performAction
        End Get
    End Property

    Public ReadOnly Property LoggedIn() As Boolean Implements ITransactionProcessor.LoggedIn
        Get
            Return _loggedIn
        End Get
    End Property

    ''' <summary>
    ''' Stored and returned as given, with no validation, so Nothing or an empty string passes
    ''' through unchanged.
    ''' </summary>
    Public Property TerminalInstructionTrigger() As String Implements ITransactionProcessor.TerminalInstructionTrigger
        Get
            Return _terminalInstructionTrigger
        End Get
        Set(value As String)
            _terminalInstructionTrigger = value
        End Set
    End Property

#End Region

#Region "DONATIONENQUIRY"

#Region "Interface"

    ''' <summary>
    ''' Asks the gateway for a suggested charity donation on transactionInfo's amount and currency.
    ''' On success it fills DonationAmount and CharityName. The result is CriticalError when
    ''' input is rejected, when not logged in, or on an unrecoverable comms error.
    ''' </summary>
    Public Function DonationEnquiry(
        ByVal merchantid As String,
        ByVal clientid As String,
        ByVal password As String,
        ByRef connectionInfo As ConnectionInfo,
        ByRef transactionInfo As TransactionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.DonationEnquiry

        ' Starting at CriticalError means every rejected-input branch below, which only logs,
        ' returns CriticalError without assigning the code again.
        Dim methodReturnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError

        Try

            ' Check we have valid values before we start

            If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
                ' The checks use Or, which does not short-circuit, so all four operands are
                ' evaluated. Each is only a null test, so none of them can throw.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Null value(s) passed", 0, _errorInfo, -1)
            Else
                ' Only merchantid is checked for length here; an empty clientid or password goes
                ' on to the login step.
                If merchantid.Length = 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Zero length value(s) passed", 0, _errorInfo, -1)
                Else

                    ' If we are using single connection then perhaps we are not logged in so return
                    ' an error. If maintaining multiple connection, the Client ID passed in can be
                    ' different on every transaction

                    If _maintainConnection And Not _loggedIn Then
                        ' This check blocks requests only in maintained mode. In single-connection
                        ' mode each call logs in for itself below, so _loggedIn is not consulted.
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Client not logged in", 0, _errorInfo, -1)
                    Else

                        '..............................................................................
                        If _logXmlTransaction Then
                            ' The start node is written only after the input checks pass, and it
                            ' records the initial CriticalError code.
                            _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "DonationEnquiry", transactionInfo, _errorInfo, methodReturnCode)
                        End If
                        '..............................................................................


                        Dim gotConnection As Boolean = False
                        ' Both objects are created in either mode. In maintained mode session is
                        ' replaced by _session and login is never used.
                        Dim session As New PRClientSession
                        Dim login As New PRClientLogin

                        If _maintainConnection = False Then

                            Dim parameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

                            If parameters Is Nothing Then

                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Parameters object is nothing", 0, _errorInfo, -1)
                            Else
                                ' Start a connection to Pay Router
                                ' ---------------------------------

                                If session.StartClient(parameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then

                                    ' A failed start is reported as TransactionError. The shutdown
                                    ' step below still calls StopClient on this session.
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Failed connecting to PayRouter", 0, _errorInfo, -1)

                                    methodReturnCode = MethodReturnCodes.MethodReturnCode.TransactionError

                                Else

                                    ' Login
                                    ' -----
                                    login.Session = session
                                    ' The login result becomes the method result. Any code other
                                    ' than Success leaves gotConnection False, so the enquiry is
                                    ' skipped and that code is returned.
                                    methodReturnCode = Me.InternalLogin(login, merchantid, clientid, password, connectionInfo)
                                    If methodReturnCode = MethodReturnCodes.MethodReturnCode.Success Then
                                        gotConnection = True
                                    End If
                                End If
                            End If
                        Else
                            ' Just use the already established session
                            session = _session
                            ' The only guard on _session here is the _loggedIn check made above.
                            gotConnection = True

                        End If

                        If gotConnection = True Then

                            ' Enquire on a donation
                            ' ---------------------------------
                            Dim donationEnquiryInfo As New PRClientTransInfo
                            Dim donationEnquiryRequest As New PrClientDonationEnquiry(session)

                            ' The amount and currency are taken straight from transactionInfo. A
                            ' non-zero return from the client means the enquiry failed.
                            If donationEnquiryRequest.DonationEnquiry(transactionInfo.TransactionAmount, transactionInfo.CurrencyCode) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, donationEnquiryRequest.ErrorInformation.ErrorMessage, donationEnquiryRequest.ErrorInformation.ErrorNumber, _errorInfo, -1)
                                ' An unrecoverable comms error sets the result to CriticalError.
                                ' In maintained-connection mode this triggers the logout below.
                                If PayRouterErrors.ConvertErrorCode(donationEnquiryRequest.ErrorInformation.ErrorNumber) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                                    methodReturnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                                Else
                                    methodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError
                                End If
                            Else
                                ' DonationAmount and CharityName are written only on success;
                                ' after a failure they keep whatever transactionInfo already held.
                                transactionInfo.DonationAmount = donationEnquiryRequest.DonationAmount
                                transactionInfo.CharityName = donationEnquiryRequest.CharityName
                                methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                            End If

                            ' If we are working with a single connection all the time then leave session open
                            ' so logout here.
                            If _maintainConnection = False Then
                                ' This is reached only when login succeeded, so logout is sent
                                ' only for a session that actually logged in.
                                login.Logout()
                            End If

                        End If

                        ' Shutdown the connection if running in single connection mode
                        ' ------------------------------------------------------------

                        If _maintainConnection = False Then
                            ' In single-connection mode StopClient runs on every path that reaches
                            ' here, including after a failed start or a failed login.
                            session.StopClient()
                        Else
                            If methodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError Then
                                LogoutClient(False)
                            End If

                        End If

                    End If

                End If
            End If

            '..............................................................................
            If _logXmlTransaction Then
                ' Unlike the start node, the end node is written on every path that does not
                ' throw, including rejected input, where it records CriticalError.
                _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "DonationEnquiry", transactionInfo, _errorInfo, methodReturnCode)
            End If
            '..............................................................................


        Catch ex As Exception

            ' The exception is logged and swallowed, and the method returns whatever
            ' methodReturnCode held when it was thrown. For example, an exception raised during
            ' logout after a successful enquiry still returns Success.
            ApplicationLog.LogException(ex, 0, New Common.ErrorInfo, -1)

        End Try

        Return methodReturnCode

    End Function


#End Region


#End Region

#Region "REPORTS"

#Region "Interface"

#Region "CsvDetailReport"


    ''' <summary>
    ''' Forwards the call only when a shared session exists; with no _session it does nothing.
    ''' </summary>
    Public Sub SetRemoveCardStatusToError() Implements ITransactionProcessor.SetRemoveCardStatusToError
        If _session Is Nothing = False Then
            _session.SetRemoveCardStatusToError()
        End If
    End Sub

    ''' <summary>
    ''' Stores both values as given, with no validation or null check.
    ''' </summary>
    Public Sub SetLocale(languageCode As String, prLocaleId As String) Implements ITransactionProcessor.SetLocale
        _merchantLanguageCode = languageCode

        _prLocaleId = prLocaleId
    End Sub


    ''' <summary>
    ''' Searches gateway transactions by date range, exact amount, masked card digits, RRN or auth
    ''' code, and has the client library generate a concise transaction report at reportLocation
    ''' under reportName. It uses the same connection pattern as DonationEnquiry, but has no
    ''' exception handler, so exceptions reach the caller.
    ''' </summary>
    Public Function FindTransactionReport(
        ByVal merchantid As String,
        ByVal clientid As String,
        ByVal password As String,
        ByRef connectionInfo As ConnectionInfo,
        ByVal reportLocation As String,
        ByVal reportName As String,
        ByVal reportClientId As String,
        ByVal transactionStartDate As String,
        ByVal transactionEndDate As String,
        ByVal transactionAmount As Double,
        ByVal firstSixDigits As String,
        ByVal lastFourDigits As String,
        ByVal authCode As String,
        ByVal sRRNCode As String) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.FindTransactionReport

        ' As in DonationEnquiry, every rejected-input branch returns this initial CriticalError.
        Dim methodReturnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError

        ' Check we have valid values before we start

        If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or reportLocation Is Nothing Or reportName Is Nothing Or reportClientId Is Nothing Then
            ' transactionInfo is not involved here; the null check covers the identity values and
            ' the report location, name and client id.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Null value(s) passed", 0, _errorInfo, -1)
        Else
            If merchantid.Length = 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Zero length value(s) passed", 0, _errorInfo, -1)
            Else

                ' If we are using single connection then perhaps we are not logged in so return
                ' an error. If maintaining multiple connection, the Client ID passed in can be
                ' different on every transaction

                If _maintainConnection And Not _loggedIn Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Client not logged in", 0, _errorInfo, -1)
                Else

                    ' At least one search criterion is required. With empty dates, amount 0.0, and
                    ' empty card digits, auth code and RRN, the request is rejected with
                    ' CriticalError. Supplying only authCode, for example, is enough to proceed.
                    If String.IsNullOrEmpty(transactionStartDate) And String.IsNullOrEmpty(transactionEndDate) And transactionAmount = 0.0 And String.IsNullOrEmpty(transactionEndDate) And String.IsNullOrEmpty(firstSixDigits) And String.IsNullOrEmpty(lastFourDigits) And String.IsNullOrEmpty(authCode) And String.IsNullOrEmpty(sRRNCode) Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Null value(s) passed", 0, _errorInfo, -1)
                    Else

                        '..............................................................................
                        If _logXmlTransaction Then
                            ' There is no TransactionInfo to record, so only the return code is
                            ' logged, under the label CsvDetailReport.
                            _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "CsvDetailReport", methodReturnCode)
                        End If
                        '..............................................................................


                        Dim gotConnection As Boolean = False
                        Dim session As New PRClientSession
                        Dim login As New PRClientLogin

                        If _maintainConnection = False Then

                            Dim parameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

                            If parameters Is Nothing Then

                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Parameters object is nothing", 0, _errorInfo, -1)
                            Else

                                ' Start a connection to Pay Router
                                ' ---------------------------------
                                If session.StartClient(parameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Failed connecting to PayRouter", 0, _errorInfo, -1)
                                    methodReturnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                                Else

                                    ' Login
                                    ' -----
                                    login.Session = session
                                    ' An empty password falls back to _securePass. DonationEnquiry
                                    ' has no such fallback.
                                    If password.Length > 0 Then

                                        methodReturnCode = Me.InternalLogin(login, merchantid, clientid, password, connectionInfo)

                                    Else

                                        methodReturnCode = Me.InternalLogin(login, merchantid, clientid, _securePass, connectionInfo)

                                    End If

                                    If methodReturnCode = MethodReturnCodes.MethodReturnCode.Success Then
                                        gotConnection = True
                                    End If
                                End If
                            End If
                        Else
                            ' Just use the already established session
                            session = _session
                            gotConnection = True

                        End If

                        If gotConnection = True Then

                            Dim report As New PRClientReport
                            report.Session = session
                            report.Session.Parameters.bConvertReportDates = True

                            report.strClientID = ""
                            ' This requests a transaction report with concise responses. The
                            ' filters set below narrow which transactions it returns.
                            report.lReportType = PRClientReport.PRREPORT_REPORTTYPE.PRREPORT_REPORTTYPE_TRANSACTION
                            report.lResponseType = PRClientReport.PRREPORT_RESPONSETYPE.PRREPORT_RESPONSETYPE_CONCISE


                            ' Dates are passed through as strings, with no parsing or range check,
                            ' so their format is whatever the gateway accepts.
                            If String.IsNullOrEmpty(transactionStartDate) = False Then
                                report.strTransactionStartDateTime = transactionStartDate
                            End If
                            If String.IsNullOrEmpty(transactionEndDate) = False Then
                                report.strTransactionEndDateTime = transactionEndDate
                            End If
                            ' Setting the upper and lower bounds to the same value asks for that
                            ' exact amount; zero or a negative amount applies no amount filter.
                            ' ToString uses the current culture, so 12.5 may become "12.5" or
                            ' "12,5".
                            If transactionAmount > 0.0 Then
                                report.strUpperAmount = transactionAmount.ToString()
                                report.strLowerAmount = transactionAmount.ToString()
                            End If

                            ' Whenever either part is present, the filter is written as
                            ' first:last. A missing part concatenates as empty, so only "7890" as
                            ' the last digits gives ":7890".
                            If String.IsNullOrEmpty(firstSixDigits) = False And String.IsNullOrEmpty(lastFourDigits) = False Then
                                report.strCardNumber = firstSixDigits + ":" + lastFourDigits
                            ElseIf String.IsNullOrEmpty(firstSixDigits) = False Then
                                report.strCardNumber = firstSixDigits + ":" + lastFourDigits
                            ElseIf String.IsNullOrEmpty(lastFourDigits) = False Then
                                report.strCardNumber = firstSixDigits + ":" + lastFourDigits
                            End If

                            ' The RRN takes precedence over the auth code. When both are given,
                            ' only "RRN:" plus the RRN is sent.
                            If String.IsNullOrEmpty(sRRNCode) = False Then
                                report.TransactionIdentifier = "RRN:" + sRRNCode
                            ElseIf String.IsNullOrEmpty(authCode) = False Then
                                report.TransactionIdentifier = "AUTHCODE:" + authCode
                            End If

                            ' The report draws on both transaction sources with settled totals,
                            ' and includes six transaction types: sale, refund, pre-check,
                            ' cash-out, e-topup and no-data-entry.
                            report.lTransactionSource = PRClientReport.PRREPORT_TRANSACTIONSOURCE.PRREPORT_TRANSACTIONSOURCE_BOTH
                            report.lSettledType = PRClientReport.PRREPORT_SETTLEDTYPE.PRREPORT_SETTLEDTYPE_TOTALS
                            report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRREPORT_TRANSACTIONTYPE_SALE)
                            report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRREPORT_TRANSACTIONTYPE_REFUND)
                            report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRREPORT_TRANSACTIONTYPE_PRECHECK)
                            report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRREPORT_TRANSACTIONTYPE_CASH_OUT)
                            report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRREPORT_TRANSACTIONTYPE_E_TOPUP)
                            report.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRREPORT_TRANSACTIONTYPE_NO_DATA_ENTRY)

                            ' Each call adds one column to the field bitmap that selects which
                            ' fields the generated report contains.
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_ACCOUNTTYPE)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_ACQUIRERID)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_AUTHNUMBER)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_CARDNAME)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_CARDNUMBER)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_CARDEXPIRY)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_CASHBACK)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_CURRENCY)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_CUSTOMERNAME)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_CARDNUMBER)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_MERCHREF)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_TXNDATETIME)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_TXNCODE)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_OPERATORID)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_PARENTKEY)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_TRANSACTIONSTATUS)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_TRANSAMOUNT)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_TRANSACTIONKEY)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_TERMINALID)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_CHIPTXN)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_STAN)
                            report.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_REPORTFIELD_RRN)

                            ' A non-zero return means generation failed. The error text and code
                            ' are logged from the report object before the result is chosen.
                            If report.GenerateReport(True, reportLocation, reportName) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Report request failed [" & report.strErrorMessage & "]", report.lErrorCode, _errorInfo, -1)
                                ' An unrecoverable comms error sets the result to CriticalError.
                                ' In maintained-connection mode this makes the shared client log
                                ' out below.
                                If PayRouterErrors.ConvertErrorCode(report.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                                    methodReturnCode = MethodReturnCodes.MethodReturnCode.TransactionError
                                Else
                                    methodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError
                                End If
                            Else
                                methodReturnCode = MethodReturnCodes.MethodReturnCode.Success
                            End If

                            ' This only drops the local reference; logout and session shutdown
                            ' still follow.
                            report = Nothing

                            ' If we are working with a single connection all the time then leave session open
                            ' so logout here.
                            If _maintainConnection = False Then
                                login.Logout()
                            End If

                        End If

                        ' Shutdown the connection if running in single connection mode
                        ' ------------------------------------------------------------

                        If _maintainConnection = False Then
                            ' As in DonationEnquiry, StopClient runs in single-connection mode
                            ' even when the start or the login failed.
                            session.StopClient()
                        Else
                            If methodReturnCode = MethodReturnCodes.MethodReturnCode.CriticalError Then
                                LogoutClient(False)
                            End If

                        End If

                        '..............................................................................
                        If _logXmlTransaction Then
                            ' The end node is inside the validation branches, so rejected input
                            ' writes neither a start node nor an end node.
                            _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "CsvDetailReport", methodReturnCode)
                        End If
                        '..............................................................................

                    End If

                End If
            End If
        End If

        Return methodReturnCode

    End Function

    ''' <summary>
    ''' Loads the products string into transactionInfo.FuelProductInfo, then asks the gateway which
    ''' fuel products are allowed. Returns 0 when the enquiry succeeds and 1 when it fails.
    ''' </summary>
    Private Function SetFuelProductInfoFromReceiptInfo(ByRef transactionInfo As TransactionInfo, ByVal session As PRClientSession, ByVal products As String) As Integer

        Dim returnCode As Integer = 1
        Dim productIndex As Integer = 0
        Dim productCodes As New StringBuilder("")

        ' This must run first, because the loop below reads TransactionProductCount and the
        ' product fields that it sets.
        transactionInfo.FuelProductInfo.SetTransactionProducts(products)

        ' The product codes are joined with colons. The separator goes in only before the second
        ' and later codes, so two codes become "a:b" with no leading colon.
        For productIndex = 0 To transactionInfo.FuelProductInfo.TransactionProductCount - 1
            If productCodes.ToString().Length > 0 Then
                productCodes.Append(":")
            End If
            productCodes.Append(TextUtils.ConvertToInt(transactionInfo.FuelProductInfo.GetTransactionProductField(productIndex, FuelProductInfo.FuelTransactionProductFields.ProductCode)))
        Next productIndex

        Dim iClientFuelProductEnquiry As New PRClientPetrolProductEnquiry()

        iClientFuelProductEnquiry.Session = session

        ' A non-zero return means the enquiry failed. It runs on the session passed in, which the
        ' caller must already have started.
        If iClientFuelProductEnquiry.ProductEnquiry() <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING1, "Fuel product enquiry request failed [" & iClientFuelProductEnquiry.strErrorMessage & "]", iClientFuelProductEnquiry.lErrorCode, _errorInfo, -1)
            ' On failure the transaction's product count is reset to 0, discarding the products
            ' loaded above.
            transactionInfo.FuelProductInfo.TransactionProductCount = 0
        Else
            ' On success the allowed-product list from the gateway is stored, and returnCode
            ' changes from 1 to 0.
            transactionInfo.FuelProductInfo.SetAllowedProducts(iClientFuelProductEnquiry.strProductInfo, False)
            returnCode = 0
        End If

        iClientFuelProductEnquiry = Nothing

        Return returnCode


    End Function

#End Region

#End Region

#End Region

End Class
