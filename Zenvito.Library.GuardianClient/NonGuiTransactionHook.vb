' Wraps a Guardian server NonGuiTransaction so that a COM client can run a card transaction
' without a user interface. It translates between the client's TransactionInfo and TillInformation
' objects and Guardian's internal TransactionData types. StartTransaction must run first: it loads
' configuration from the chosen drive, initialises localisation and file logging, and builds the
' internal till data, the processor and a fresh internal TransactionInfo. The enquiry and
' authorise calls then fill that one shared _transactionInfo step by step, and each hands an
' external object built from it back through its ByRef argument. ConfirmTransaction records the
' outcome, and EndTransaction or AbortTransaction closes the processor.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianServer

''' <summary>
''' Exposes methods to launch transaction flow in Guardian for a transaction initiated from RPOS.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class NonGuiTransactionHook

    ''' <summary>
    ''' Result codes returned to the client. The members take the values 0 to 3 in order. Each alias
    ''' below shares the value of the member it is set to, so callers may use either name. Server
    ''' fall-forward results are reported as RETURNCODE_CASHBACKALLOWED, not as
    ''' RETURNCODE_FALLFORWARD.
    ''' </summary>
    Public Enum NONGUITRANSACTION_RETURNCODE
        RETURNCODE_SUCCESS
        RETURNCODE_FAILED
        RETURNCODE_CASHBACKALLOWED
        RETURNCODE_FALLFORWARD
        ' Aliases of 002 (tester forms)
        NONGUITRANSACTION_ok = RETURNCODE_SUCCESS
        NONGUITRANSACTION_error = RETURNCODE_FAILED
        NONGUITRANSACTION_invalid = RETURNCODE_CASHBACKALLOWED
    End Enum

    ''' <summary>
    ''' Allowed card entry methods. InternalCardEnquiry converts this with CType to
    ''' NonGuiTransaction.DATAENTRY_TYPES, so the conversion goes by numeric value:
    ''' DATAENTRY_CHIPORSWIPE is 0 and DATAENTRY_CHIPORSWIPEORTAP is 1. The two enums must therefore
    ''' stay in step.
    ''' </summary>
    Public Enum NONGUITRANSACTION_DATAENTRY
        DATAENTRY_CHIPORSWIPE
        DATAENTRY_CHIPORSWIPEORTAP
        ' Alias of 002 (tester forms)
        NONGUITRANSACTION_chip = DATAENTRY_CHIPORSWIPE
    End Enum

    ''' <summary>
    ''' Outcome the client reports to ConfirmTransaction, which passes it straight on to the
    ''' processor's ConfirmTransaction. The values run from 0 to 2, and each alias equals its target
    ''' member.
    ''' </summary>
    Public Enum NONGUITRANSACTION_CONFIRMTYPE
        CONFIRMTYPE_AUTHORISED
        CONFIRMTYPE_DECLINED
        CONFIRMTYPE_CANCELLED
        ' Aliases of 002 (tester forms)
        NONGUITRANSACTION_accept = CONFIRMTYPE_AUTHORISED
        NONGUITRANSACTION_reject = CONFIRMTYPE_DECLINED
        NONGUITRANSACTION_reverse = CONFIRMTYPE_CANCELLED
    End Enum

    ''' <summary>
    ''' Created by StartTransaction and Nothing until then. EndTransaction, AbortTransaction and the
    ''' read-only properties check for Nothing, while the enquiry, authorise and confirm calls use
    ''' it directly.
    ''' </summary>
    Private _transactionProcessor As GuardianServer.NonGuiTransaction
    ''' <summary>
    ''' Filled by LoadGuardianConfig in StartTransaction. It supplies the merchant language,
    ''' currency, log level and log file location.
    ''' </summary>
    Private _configuration As GuardianConfiguration.GuardianConfig
    Private _tillInformation As TransactionData.TillInformation
    ''' <summary>
    ''' Internal transaction record shared across calls. StartTransaction replaces it with a new
    ''' object, CardEnquiry and the AuthoriseTransaction overloads write into it, and
    ''' ConfirmTransaction and the logging calls read it, so values set by one call carry into the
    ''' next.
    ''' </summary>
    Private _transactionInfo As TransactionData.TransactionInfo
    ''' <summary>
    ''' Drive passed to LoadGuardianConfig. It stays empty if the drive constructor receives
    ''' Nothing.
    ''' </summary>
    Private _drive As String = ""
    Private _guardianLog As AddinLog

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Default drive used for loading configuration when no drive is given.
        _drive = "c:\"
        _guardianLog = New AddinLog()
    End Sub

    ''' <summary>
    ''' Construstor for supplying reference to configuration information, where user needs control over where core configuration data is stored.
    ''' </summary>
    ''' <param name="drive">Hard drive location of core configuration data</param>
    ''' <remarks>User needs only specify the hard disk letter, without backslash. E.g. for c:\, you would use only c - Guardian will append the backslash if required</remarks>
    Public Sub New(ByVal drive As String)
        ' On Nothing, only an error is logged: _drive keeps its empty initial value and no
        ' AddinLog is created for _guardianLog.
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            _drive = drive
            _guardianLog = New AddinLog()
        End If
    End Sub


    ' *******************************************************************************************
    ' *
    ' *  'PRIVATE' FUNCTIONS
    ' *
    ' *******************************************************************************************

    Private Function InternalAuthoriseTransaction(ByVal cashbackAmount As Integer, ByVal referenceText As String, ByRef transactionInfo As TransactionInfo) As NONGUITRANSACTION_RETURNCODE
        ' Starts as FAILED, so a null argument, or a server code not handled in the Select Case
        ' below, is reported to the client as a failure.
        Dim retVal As NONGUITRANSACTION_RETURNCODE = NONGUITRANSACTION_RETURNCODE.RETURNCODE_FAILED
        ' The check is made on the caller's object, while the steps below work on the internal
        ' _transactionInfo set up by StartTransaction and by any earlier enquiry or overload.
        If transactionInfo Is Nothing Then ' Particularly with this interface, internal routines do not check for null values.
            ' This keeps messy code out of Guardian, as we want this to be as easy for as many Clients to use as we can.
            ' Therefore if the Client supplies rubbish to this interface, the code can bugger off.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, Nothing, -1)
        Else
            Dim logOriginalTransaction As Boolean = False

            ' A positive cashback turns whatever type was set earlier into a sale with cash; zero
            ' or a negative amount leaves the type and cash amount untouched. For example, type
            ' TT_SALE with cashback 500 becomes TT_SALEWITHCASH with CashAmount "500".
            If cashbackAmount > 0 Then
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALEWITHCASH
                _transactionInfo.CashAmount = CStr(cashbackAmount)
            End If

            ' Overwritten on every call, so the two-argument overload replaces any earlier
            ' reference with an empty string.
            _transactionInfo.ReferenceText1 = referenceText

            ' Original transaction is logged to location/till
            If _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTH _
            OrElse _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTH _
            OrElse _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTHPARTIAL _
            OrElse _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALE _
            OrElse _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALEWITHCASH _
            OrElse _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTHADVISE _
            OrElse _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALEWITHECR _
            OrElse _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_ACCOUNTVERIFICATION Then
                ' Only the listed authorisation and sale types are logged as an original
                ' transaction. A refund, for example, reaches LogStartTransaction with this flag
                ' False.
                logOriginalTransaction = True
            End If

            _guardianLog.LogStartTransaction(_transactionInfo, logOriginalTransaction, False, 0, True)

            ' Maps server results to client codes. Fall-forward becomes CASHBACKALLOWED and
            ' cancelled is folded into FAILED. Any other server code leaves the FAILED default in
            ' place.
            Select Case _transactionProcessor.AuthoriseTransaction(_transactionInfo)
                Case Is = GuardianServerConstants.TRANSACTION_RETURNCODE.RETURNCODE_FALLFORWARD
                    retVal = NONGUITRANSACTION_RETURNCODE.RETURNCODE_CASHBACKALLOWED
                Case Is = GuardianServerConstants.TRANSACTION_RETURNCODE.RETURNCODE_FAILED
                    retVal = NONGUITRANSACTION_RETURNCODE.RETURNCODE_FAILED
                Case Is = GuardianServerConstants.TRANSACTION_RETURNCODE.RETURNCODE_CANCELLED
                    retVal = NONGUITRANSACTION_RETURNCODE.RETURNCODE_FAILED
                Case Is = GuardianServerConstants.TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS
                    retVal = NONGUITRANSACTION_RETURNCODE.RETURNCODE_SUCCESS
            End Select
            ' Replaces the caller's reference with an external object built from the internal
            ' record, so the client sees the fields the processor filled in.
            transactionInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_transactionInfo)
        End If
        Return retVal
    End Function

    Private Function InternalCardEnquiry(ByVal transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, ByVal transactionAmount As Integer, ByVal allowedDataEntryTypes As NONGUITRANSACTION_DATAENTRY, ByVal tokenisePan As Boolean, ByRef transactionInfo As TransactionInfo) As NONGUITRANSACTION_RETURNCODE
        Dim retVal As NONGUITRANSACTION_RETURNCODE = NONGUITRANSACTION_RETURNCODE.RETURNCODE_FAILED
        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            ' Only the listed hook types are mapped. Any other value, such as INT_TT_SALEWITHCASH,
            ' leaves the type from the previous call in place.
            Select Case transactionType
                Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTH
                    _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTH
                Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTHADVISE
                    _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTHADVISE
                Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTHPARTIAL
                    _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTHPARTIAL
                Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_REFUND
                    _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_REFUND
                Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE
                    _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALE
                Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTH
                    _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTH
                Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_ACCOUNTVERIFCATION
                    _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_ACCOUNTVERIFICATION
            End Select

            ' The currency always comes from the merchant configuration, never from the caller.
            _transactionInfo.CurrencyCode = _configuration.ServerConfig.MerchantsCurrency
            ' The amount travels as an integer turned into text, so 1250 is stored as "1250";
            ' whatever unit the caller uses passes through unchanged.
            _transactionInfo.TransactionAmount = CStr(transactionAmount)

            ' Marks the mode as manual entry before the processor reads the card.
            _transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_MANUALENTRY

            ' The tokenisePan flag comes from the public overload and is True only when the caller
            ' supplies its own TransactionInfo. Results are mapped by the same rules as in
            ' InternalAuthoriseTransaction.
            Select Case _transactionProcessor.CardEnquiry(_transactionInfo, CType(allowedDataEntryTypes, GuardianServer.NonGuiTransaction.DATAENTRY_TYPES), tokenisePan, False)
                Case Is = GuardianServerConstants.TRANSACTION_RETURNCODE.RETURNCODE_FALLFORWARD
                    retVal = NONGUITRANSACTION_RETURNCODE.RETURNCODE_CASHBACKALLOWED
                Case Is = GuardianServerConstants.TRANSACTION_RETURNCODE.RETURNCODE_FAILED
                    retVal = NONGUITRANSACTION_RETURNCODE.RETURNCODE_FAILED
                Case Is = GuardianServerConstants.TRANSACTION_RETURNCODE.RETURNCODE_CANCELLED
                    retVal = NONGUITRANSACTION_RETURNCODE.RETURNCODE_FAILED
                Case Is = GuardianServerConstants.TRANSACTION_RETURNCODE.RETURNCODE_SUCCESS
                    retVal = NONGUITRANSACTION_RETURNCODE.RETURNCODE_SUCCESS
            End Select
            ' Hands the enquiry result back. For the overload without a TransactionInfo argument,
            ' it lands in an object the caller never receives.
            transactionInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_transactionInfo)
        End If
        Return retVal
    End Function


    ' *******************************************************************************************
    ' *
    ' *  'PUBLIC' FUNCTIONS
    ' *
    ' *******************************************************************************************

    ''' <summary>
    ''' Starts a non gui transaction
    ''' </summary>
    ''' <param name="tillInformation">Information about the till to be used</param>
    ''' <returns>Boolean whether start was successful</returns>
    ''' <remarks></remarks>
    Public Function StartTransaction(ByRef tillInformation As TillInformation) As Boolean
        Dim retVal As Boolean = False

        If tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            ' Log level handed to InitialiseLogging. A configured level of 0 is sent as -1, and
            ' any other level is sent as it stands.
            Dim errorcode As Integer = 0
            ' Must call this before initialisation of application log
            GuardianConfiguration.GuardianConfigConstants.LoadGuardianConfig(_configuration, _drive)

            ' Line was previously deeper in the code
            Localisation.LocalisationLibrary.IntialiseLibrary(_configuration.ServerConfig.MerchantLanguageCode)

            ' Converts the caller's till data to Guardian's internal type before the processor is
            ' built from it.
            _tillInformation = GuardianClientUtils.GetInternalTillInformationObject(tillInformation)

            ' A new processor and a new internal transaction record are made on every start, so
            ' each StartTransaction discards the state of any earlier transaction on this object.
            _transactionProcessor = New GuardianServer.NonGuiTransaction(_configuration, _tillInformation)
            _transactionInfo = New TransactionData.TransactionInfo()

            If _configuration.AdminConfig.LogLevel = 0 Then
                errorcode = -1
            Else
                errorcode = _configuration.AdminConfig.LogLevel
            End If

            ' The log file path is the configured location, passed through ParsePath with OS.LINUX
            ' and joined with the configured file name. The trailing empty strings fill the
            ' remaining Concatenate arguments.
            ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.OUTPUT_FILE, TextUtils.Concatenate(Common.FileSystem.ParsePath(_configuration.ServerConfig.LogFileLocation, Common.FileSystem.OS.LINUX), _configuration.ServerConfig.LogFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), True, errorcode, 18, True, True, True, 1048576, True)
            ' Begin logging now that the application log has been initialised.
            _guardianLog.StartLog(False)
            ' AddinLog output begins only after InitialiseLogging above, which is why
            ' configuration loading and logging set-up come first.
            _guardianLog.LogNonGuiStart()

            ' The processor signals success with 0. Any other value is logged and reported to the
            ' client as False.
            If _transactionProcessor.StartTransaction() <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Failed starting non-gui transaction", 0, New ErrorInfo, -1)
            Else
                retVal = True
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Ends a non gui transaction
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EndTransaction()
        ' Guards against EndTransaction being called before StartTransaction has created the
        ' processor. The end of the non-GUI session is logged to AddinLog either way.
        If _transactionProcessor Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            _transactionProcessor.EndTransaction()
        End If

        ' Stop logging
        _guardianLog.LogNonGuiEnd()
    End Sub

    ''' <summary>
    ''' Aborts a non gui transaction
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AbortTransaction()
        If _transactionProcessor Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            ' The abort is logged before the processor is told to abort. With no processor,
            ' nothing is written to AddinLog.
            _guardianLog.LogNonGuiAbortTransaction()
            _transactionProcessor.AbortTransaction()
        End If
    End Sub

    ''' <summary>
    ''' Preforms a sale with cashback authorisation - treats any cardinfo that is passed to it as a swipe card
    ''' </summary>
    ''' <param name="cashbackAmount">the requested cashback amount</param>
    ''' <param name="transactionInfo">ref to the client transactioninfo</param>
    ''' <returns>NONGUITRANSACTION_RETURNCODE with a result code</returns>
    ''' <remarks></remarks>
    Public Overloads Function AuthoriseTransaction(ByVal cashbackAmount As Integer, ByRef transactionInfo As TransactionInfo) As NONGUITRANSACTION_RETURNCODE
        ' Leaves the transaction type and amount as set earlier, normally by CardEnquiry, and
        ' passes an empty reference.
        Return InternalAuthoriseTransaction(cashbackAmount, "", transactionInfo)
    End Function


    ''' <summary>
    ''' Same as the overload above, but the caller's reference text is stored in ReferenceText1.
    ''' </summary>
    Public Overloads Function AuthoriseTransaction(ByVal cashbackAmount As Integer, ByVal referenceText As String, ByRef transactionInfo As TransactionInfo) As NONGUITRANSACTION_RETURNCODE
        Return InternalAuthoriseTransaction(cashbackAmount, referenceText, transactionInfo)
    End Function

    ''' <summary>
    ''' Sets the type and amount itself before the shared authorisation. An unlisted type keeps the
    ''' previous one, and a positive cashback then overrides the type with TT_SALEWITHCASH, as
    ''' traced in InternalAuthoriseTransaction.
    ''' </summary>
    Public Overloads Function AuthoriseTransaction(ByVal transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, ByVal transactionAmount As Integer, ByVal cashbackAmount As Integer, ByVal referenceText As String, ByRef transactionInfo As TransactionInfo) As NONGUITRANSACTION_RETURNCODE
        Select Case transactionType
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_ACCOUNTVERIFCATION
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_ACCOUNTVERIFICATION
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTH
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTH
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTHADVISE
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTHADVISE
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTH
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTH
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTHPARTIAL
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTHPARTIAL
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_REFUND
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_REFUND
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALE
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALEWITHCASH
                _transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALEWITHCASH
        End Select
        _transactionInfo.TransactionAmount = CStr(transactionAmount)
        Return InternalAuthoriseTransaction(cashbackAmount, referenceText, transactionInfo)
    End Function

    Public Overloads Function CardEnquiry(ByVal transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, ByVal transactionAmount As Integer, ByVal allowedDataEntryTypes As NONGUITRANSACTION_DATAENTRY) As NONGUITRANSACTION_RETURNCODE
        ' Runs the enquiry without tokenising the PAN. The result object is created here and not
        ' returned.
        Return InternalCardEnquiry(transactionType, transactionAmount, allowedDataEntryTypes, False, New TransactionInfo())
    End Function

    Public Overloads Function CardEnquiry(ByVal transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, ByVal transactionAmount As Integer, ByVal allowedDataEntryTypes As NONGUITRANSACTION_DATAENTRY, ByRef transactionInfo As TransactionInfo) As NONGUITRANSACTION_RETURNCODE
        ' Same enquiry with tokenisePan True, returning the card details through the caller's
        ' TransactionInfo.
        Return InternalCardEnquiry(transactionType, transactionAmount, allowedDataEntryTypes, True, transactionInfo)
    End Function

    Public Function ConfirmTransaction(ByVal confirmType As NONGUITRANSACTION_CONFIRMTYPE, ByVal transactionReference As String, ByVal authCode As String, ByRef transactionInfo As TransactionInfo) As Boolean
        Dim retVal As Boolean = False
        ' Uses Or, so all three null checks are evaluated. Any Nothing skips the processor call
        ' and returns False, yet the end of the transaction is still logged afterwards from the
        ' internal record.
        If transactionReference Is Nothing Or authCode Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SEVERITY_ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            ' The processor works on the shared internal record, which is then converted back for
            ' the caller.
            retVal = _transactionProcessor.ConfirmTransaction(confirmType, transactionReference, authCode, _transactionInfo)
            transactionInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_transactionInfo)
        End If

        ' log the end transaction after confirming the transaction
        _guardianLog.LogEndTransaction(_transactionInfo)

        Return retVal
    End Function

    ''' <summary>
    ''' Each read-only property passes through the processor's value and returns an empty string
    ''' before StartTransaction has created the processor.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            If _transactionProcessor IsNot Nothing Then
                Return _transactionProcessor.ErrorMessage
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property MerchantReceipt() As String
        Get
            If _transactionProcessor IsNot Nothing Then
                Return _transactionProcessor.MerchantReceipt
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property StatusMessage() As String
        Get
            If _transactionProcessor IsNot Nothing Then
                Return _transactionProcessor.StatusMessage
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property TransactionReference() As String
        Get
            If _transactionProcessor IsNot Nothing Then
                Return _transactionProcessor.TransactionReference
            Else
                Return ""
            End If
        End Get
    End Property

End Class
