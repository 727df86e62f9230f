''' <summary>
''' Holds one flat, mutable set of configuration values: ports, addresses, timeouts, file paths,
''' flags, integer limits and selections from GuardianConfigConstants enums. Each private field is
''' exposed through exactly one public read/write property. That property stores and returns the
''' value as given, with no validation, conversion, event or side effect. The defaults live in the
''' field initialisers, so a freshly constructed instance already has usable empty strings, zeros
''' and False flags, apart from the exceptions noted on the fields. Nothing is shared between
''' instances and no call order is required: callers fill the properties in any order and read them
''' back later.
''' </summary>
Public Class ServerConfig

    ''' <summary>
    ''' Port held as Int32 with a default of 0. Several other ports in this class are Strings
    ''' instead, so callers must not assume one port type across the class.
    ''' </summary>
    Private _listenerPort As Int32 = 0
    Private _xsdLocation As String = ""
    ''' <summary>
    ''' Timeout value whose unit is not fixed by this class. It defaults to 0, and no minimum or
    ''' maximum is enforced when it is set.
    ''' </summary>
    Private _readPacketTimeout As Integer = 0
    ''' <summary>
    ''' Backing field for DeviceRequestIPAddress. The names differ, so searching by the property
    ''' name will not find this field.
    ''' </summary>
    Private _drIPAddress As String = ""
    Private _drPort As Integer = 0
    ''' <summary>
    ''' Location and file name are kept in separate fields, and this class never joins them. A
    ''' caller builds the full path itself, for example with Path.Combine(LogFileLocation,
    ''' LogFileName).
    ''' </summary>
    Private _logFileLocation As String = ""
    Private _logFileName As String = ""
    ''' <summary>
    ''' Message, standard-input and voice-auth timeouts are independent Int32 values defaulting to
    ''' 0. A caller that treats 0 as "no wait" will get that behaviour until each one is configured.
    ''' </summary>
    Private _messageTimeout As Int32 = 0
    Private _standardInputTimeout As Int32 = 0
    Private _voiceAuthTimeout As Int32 = 0
    Private _merchantsAcquirer As String = ""
    Private _merchantsCurrency As String = ""
    Private _merchantsCurrencyName As String = ""
    ''' <summary>
    ''' Exponent is stored as a plain integer. This class performs no scaling of amounts with it, so
    ''' any conversion between whole and minor currency units happens in calling code.
    ''' </summary>
    Private _merchantsCurrencyExponent As Int32 = 0
    Private _merchantsFuelType As String = ""
    Private _configurationMode As String = ""
    ''' <summary>
    ''' IP address and port are both strings here. A caller needing a numeric port must parse it,
    ''' and Int32.Parse on the empty-string default throws FormatException, so Int32.TryParse is the
    ''' safer read.
    ''' </summary>
    Private _semiIntegratedIP As String = ""
    Private _semiIntegratedPort As String = ""
    Private _receiptConfirmMode As String = ""
    Private _receiptInfoMode As String = ""
    Private _installationType As String = ""
    ''' <summary>
    ''' Backing field for the NorsaToID property, which uses a different name from this field.
    ''' </summary>
    Private _sagePayID As String = ""
    Private _eposType As String = ""
    Private _payrouterMerchantID As String = ""
    Private _payrouterClientID As String = ""
    Private _chipAndPinDevice As String = ""
    Private _chipAndPinComPort As String = ""
    ''' <summary>
    ''' String port kept separately from the Int32 _listenerPort. The two are never synchronised, so
    ''' setting one leaves the other unchanged.
    ''' </summary>
    Private _guardianListenerPort As String = ""
    Private _splitCardTendering As String = ""
    Private _tenderValueasDecimal As Boolean = False
    Private _cardSwipeLocation As String = ""
    ''' <summary>
    ''' Start and end identifiers are stored independently. This class does not check that start is
    ''' less than or equal to end.
    ''' </summary>
    Private _track2StartID As Int32 = 0
    Private _track2EndID As Int32 = 0
    Private _customerNotPresentEnabled As Boolean = False
    Private _autoAcceptOnPinVerification As Boolean = False
    Private _autoAcceptTappedNoVerification As Boolean = False
    Private _customerReceiptFirstIfPinVerified As Boolean = False
    Private _dailyTmsCall As Boolean = False
    Private _tmsTaskWindow As Integer = 0
    Private _tmsTaskName As String = ""
    Private _tmsTaskDescription As String = ""
    Private _tmsCallType As Int32 = 0
    Private _obscureCardNumber As Boolean = False
    ''' <summary>
    ''' Enum fields without an initialiser start at the zero value of the enum's underlying type.
    ''' This holds whether or not the enum defines a member equal to zero.
    ''' </summary>
    Private _dccEnabled As GuardianConfigConstants.DCCTYPE
    Private _cashbackEnabled As GuardianConfigConstants.CASHBACKENTRY
    Private _e2EEEnabled As Boolean = False
    Private _autoRunReport As Boolean = False
    Private _offlineModeEnabled As Boolean = False
    Private _closeBatch As Boolean = False
    Private _reprintReceipt As Boolean = False
    ''' <summary>
    ''' An Int32 rather than a flag, so callers compare it with numbers, not True or False. It
    ''' defaults to 0.
    ''' </summary>
    Private _printReceipts As Int32 = 0
    Private _merchantReceiptsAvailableToClients As Boolean = False
    ''' <summary>
    ''' Enum-typed, with no initialiser, so it starts at the enum's zero value until assigned.
    ''' </summary>
    Private _rmsTill As GuardianConfigConstants.TILLTYPE
    Private _printMerchantHeader As Boolean = False
    Private _printCustomerHeader As Boolean = False
    Private _printWidth As Int32 = 0
    Private _promptTappedCustomerReceipt As Boolean = False
    Private _refundSigNoMerchantReceipt As Boolean = False
    ''' <summary>
    ''' Folder and file name for a configuration file are stored apart, like the log file pair. The
    ''' caller joins them into a path.
    ''' </summary>
    Private _configFileLocation As String = ""
    Private _configFileName As String = ""
    Private _payrouterPassword As String = ""
    Private _receiptFileLocation As String = ""
    Private _autoDeclinePinBypass As Boolean = False
    ''' <summary>
    ''' Date kept as text. This class neither parses nor formats it, so every reader and writer must
    ''' agree on the same string layout.
    ''' </summary>
    Private _lastZReportDate As String = ""
    Private _reportLocation As String = ""
    Private _obscureCardNumberInE2eeOfflineMode As Boolean = False
    Private _obscureCardNumberInOfflineMode As Boolean = False
    Private _opiImplementation As Boolean = False
    Private _taxFreeProviderField As String = ""
    Private _taxFreeMerchantIDField As String = ""
    Private _taxfreeClientIDField As String = ""
    Private _taxfreeProductFileField As String = ""
    Private _printTaxfreeFormField As Boolean = False
    Private _printMerchantTaxfreeReceiptField As Boolean = False
    Private _printCustomerTaxfreeReceiptField As Boolean = False
    Private _waitForCardTimeOutField As Integer = 0
    ''' <summary>
    ''' Enum selection with no initialiser, so it starts at the zero value of the ReferralHandling
    ''' enum.
    ''' </summary>
    Private _referralHandling As GuardianConfigConstants.ReferralHandling
    ''' <summary>
    ''' Numeric password with no initialiser, so it defaults to 0. Because it is an Int32, leading
    ''' zeros cannot be represented: a caller that parses "0123" stores 123.
    ''' </summary>
    Private _referralPassword As Int32
    Private _autoKeyEntryOnPed As Boolean = False
    ''' <summary>
    ''' The only Boolean field here that defaults to True. A new instance therefore reports
    ''' PrintReports as enabled until a caller clears it.
    ''' </summary>
    Private _printReports As Boolean = True
    ''' <summary>
    ''' No initialiser, so this string is Nothing rather than empty until set. Calling a member such
    ''' as .Length on it before assignment throws NullReferenceException, while String.IsNullOrEmpty
    ''' handles both cases.
    ''' </summary>
    Private _prefix As String
    Private _noCardEnquiry As Boolean = False
    ''' <summary>
    ''' Integer limit defaulting to 0. This class does not constrain it to be positive.
    ''' </summary>
    Private _maxPanTokens As Integer = 0
    Private _getBulkPanTokens As Boolean = False
    Private _p2pePed As Boolean = False
    Private _onlinePin As Boolean = False
    Private _keyCardOnTill As Boolean = False
    Private _tappedCardEnquiry As Boolean = False
    ''' <summary>
    ''' Second set of payrouter merchant ID, client ID and password, held alongside the first set.
    ''' Each is independent and defaults to an empty string.
    ''' </summary>
    Private _payRouterMerchantID2 As String = ""
    Private _payrouterClientID2 As String = ""
    Private _payrouterPassword2 As String = ""
    Private _autoAcceptCustomerNotPresent As Boolean = False
    ''' <summary>
    ''' No explicit initialiser, but a Boolean field still starts as False, the same as the fields
    ''' initialised explicitly.
    ''' </summary>
    Private _partialFuelAuthorisation As Boolean
    ''' <summary>
    ''' Receipt and report retention counts are Integers defaulting to 0. This class attaches no
    ''' meaning to 0 or to negative values; that is left to the code that reads them.
    ''' </summary>
    Private _deleteReceiptDays As Integer = 0
    Private _deleteReportDays As Integer = 0
    Private _twoStageCashback As Boolean = False
    Private _ecommGatewayUrl As String = ""
    Private _ecommVendorId As String = ""
    Private _ecommMID As String = ""
    Private _mspUrl As String = ""
    Private _mspUserId As String = ""
    Private _mspPassword As String = ""
    ''' <summary>
    ''' Retry count defaulting to 0, with no upper or lower bound enforced here.
    ''' </summary>
    Private _mspRetryAttempts As Int32 = 0
    Private _ecommDirectGatewayUrl As String = ""
    Private _ifsfPromptKeyEntryAllowed As Boolean = False
    Private _ifsfKeydPromptIfPresent As Boolean = False
    Private _disableKeyEntryOnUI As Boolean = False
    ''' <summary>
    ''' Integer amount with no unit fixed by this class. It defaults to 0 and is not checked against
    ''' any other cashback setting.
    ''' </summary>
    Private _maxCashbackAmount As Integer = 0
    Private _informUserInOfflineMode As Boolean = False
    ''' <summary>
    ''' The three _ped* fields back the ChipAndPinCommunicationType, ChipAndPinIPAddress and
    ''' ChipAndPinPort properties, whose names differ from the fields. The port is again a String.
    ''' </summary>
    Private _pedCommunicationType As String = ""
    Private _pedIPAddress As String = ""
    Private _pedPort As String = ""
    Private _logXmlTransaction As Boolean = False
    Private _logXmlTransactionFile As String = ""
    Private _cofTransaction As Boolean = False
    Private _gratuityPromptTypeOption As String = ""
    Private _gratuityPromptTypePercentValues As String = ""
    Private _gratuityPromptAdditionalText As String = ""
    ''' <summary>
    ''' Like _prefix, this string has no initialiser and is Nothing until assigned. That differs
    ''' from most other strings in the class, which start empty.
    ''' </summary>
    Private _lastTMSDate As String
    Private _disableNonChipSwipe As Boolean
    ''' <summary>
    ''' Nothing by default. Readers should check it with String.IsNullOrEmpty before use.
    ''' </summary>
    Private _merchantLanguageCode As String
    Private _ecommAccountType As String = ""
    ''' <summary>
    ''' Nothing by default, like the other uninitialised strings.
    ''' </summary>
    Private _prLocaleId As String
    Private _redactedPanInIfsfCardPanField As Boolean = False
    ''' <summary>
    ''' Enum selection starting at the zero value of CASHBACKPROMPT until set.
    ''' </summary>
    Private _cashbackPrompt As GuardianConfigConstants.CASHBACKPROMPT
    Private _donationsEnabled As Boolean = False
    ''' <summary>
    ''' Enum selection starting at the zero value of ECOMMINTEGRATIONMODE until set.
    ''' </summary>
    Private _ecommIntegrationMode As GuardianConfigConstants.ECOMMINTEGRATIONMODE
    ''' <summary>
    ''' The integration key, integration password and retail cloud password strings all have no
    ''' initialiser. All three are Nothing until assigned, and are stored and returned unchanged.
    ''' </summary>
    Private _integrationKey As String
    Private _integrationPassword As String
    Private _retailCloudPassword As String

    ''' <summary>
    ''' The property appears first although its field is declared far down the list. Declaration
    ''' order has no effect on behaviour.
    ''' </summary>
    Public Property OPIImplementation As Boolean
        Get
            Return _opiImplementation
        End Get

        Set(value As Boolean)
            _opiImplementation = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through accessor; any Int32, including 0 or a negative number, is accepted as written.
    ''' </summary>
    Public Property ListenerPort As Int32
        Get
            Return _listenerPort
        End Get

        Set(value As Int32)
            _listenerPort = value
        End Set
    End Property

    Public Property XsdLocation As String
        Get
            Return _xsdLocation
        End Get

        Set(value As String)
            _xsdLocation = value
        End Set
    End Property

    Public Property ReadPacketTimeout As Integer
        Get
            Return _readPacketTimeout
        End Get

        Set(value As Integer)
            _readPacketTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes _drIPAddress. No format check is made on the address string.
    ''' </summary>
    Public Property DeviceRequestIPAddress As String
        Get
            Return _drIPAddress
        End Get

        Set(value As String)
            _drIPAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes _drPort as an Integer. Unlike the semi-integrated and chip-and-pin ports, this one
    ''' needs no parsing.
    ''' </summary>
    Public Property DeviceRequestPort As Integer
        Get
            Return _drPort
        End Get

        Set(value As Integer)
            _drPort = value
        End Set
    End Property


    Public Property LogFileName As String
        Get
            Return _logFileName
        End Get

        Set(value As String)
            _logFileName = value
        End Set
    End Property

    Public Property LogFileLocation As String
        Get
            Return _logFileLocation
        End Get

        Set(value As String)
            _logFileLocation = value
        End Set
    End Property

    Public Property MessageTimeout As Int32
        Get
            Return _messageTimeout
        End Get

        Set(value As Int32)
            _messageTimeout = value
        End Set
    End Property

    Public Property StandardInputTimeout As Int32
        Get
            Return _standardInputTimeout
        End Get

        Set(value As Int32)
            _standardInputTimeout = value
        End Set
    End Property

    Public Property VoiceAuthTimeout As Int32
        Get
            Return _voiceAuthTimeout
        End Get

        Set(value As Int32)
            _voiceAuthTimeout = value
        End Set
    End Property

    Public Property MerchantsAcquirer As String
        Get
            Return _merchantsAcquirer
        End Get

        Set(value As String)
            _merchantsAcquirer = value
        End Set
    End Property

    Public Property MerchantsCurrency As String
        Get
            Return _merchantsCurrency
        End Get

        Set(value As String)
            _merchantsCurrency = value
        End Set
    End Property

    Public Property MerchantsCurrencyName As String
        Get
            Return _merchantsCurrencyName
        End Get

        Set(value As String)
            _merchantsCurrencyName = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Int32. A negative or very large exponent is stored without complaint.
    ''' </summary>
    Public Property MerchantsCurrencyExponent As Int32
        Get
            Return _merchantsCurrencyExponent
        End Get

        Set(value As Int32)
            _merchantsCurrencyExponent = value
        End Set
    End Property

    Public Property MerchantsFuelType As String
        Get
            Return _merchantsFuelType
        End Get

        Set(value As String)
            _merchantsFuelType = value
        End Set
    End Property

    Public Property ConfigurationMode As String
        Get
            Return _configurationMode
        End Get

        Set(value As String)
            _configurationMode = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes _semiIntegratedIP; the value is not validated as an address.
    ''' </summary>
    Public Property SemiIntegratedTCPIPAddress As String
        Get
            Return _semiIntegratedIP
        End Get

        Set(value As String)
            _semiIntegratedIP = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the port as text, so numeric use requires parsing by the caller.
    ''' </summary>
    Public Property SemiIntegratedTCPIPPort As String
        Get
            Return _semiIntegratedPort
        End Get

        Set(value As String)
            _semiIntegratedPort = value
        End Set
    End Property

    Public Property ReceiptConfirmMode As String
        Get
            Return _receiptConfirmMode
        End Get

        Set(value As String)
            _receiptConfirmMode = value
        End Set
    End Property

    Public Property ReceiptInfoMode As String
        Get
            Return _receiptInfoMode
        End Get

        Set(value As String)
            _receiptInfoMode = value
        End Set
    End Property

    Public Property InstallationType As String
        Get
            Return _installationType
        End Get

        Set(value As String)
            _installationType = value
        End Set
    End Property

    ''' <summary>
    ''' Property and backing field have different names, so both must be kept in mind when tracing
    ''' where the value is read or written.
    ''' </summary>
    Public Property NorsaToID As String
        Get
            Return _sagePayID
        End Get

        Set(value As String)
            _sagePayID = value
        End Set
    End Property

    Public Property EposType As String
        Get
            Return _eposType
        End Get

        Set(value As String)
            _eposType = value
        End Set
    End Property


    Public Property PayrouterMerchantID As String
        Get
            Return _payrouterMerchantID
        End Get

        Set(value As String)
            _payrouterMerchantID = value
        End Set
    End Property

    Public Property PayrouterClientID As String
        Get
            Return _payrouterClientID
        End Get

        Set(value As String)
            _payrouterClientID = value
        End Set
    End Property

    ''' <summary>
    ''' Second payrouter merchant ID. It has no link to PayrouterMerchantID, so setting one never
    ''' changes the other.
    ''' </summary>
    Public Property PayrouterMerchantID2 As String
        Get
            Return _payRouterMerchantID2
        End Get
        Set(value As String)
            _payRouterMerchantID2 = value
        End Set
    End Property

    Public Property PayrouterClientID2 As String
        Get
            Return _payrouterClientID2
        End Get
        Set(value As String)
            _payrouterClientID2 = value
        End Set
    End Property

    Public Property PayrouterPassword As String
        Get
            Return _payrouterPassword
        End Get

        Set(value As String)
            _payrouterPassword = value
        End Set
    End Property

    Public Property PayrouterPassword2 As String
        Get
            Return _payrouterPassword2
        End Get
        Set(value As String)
            _payrouterPassword2 = value
        End Set
    End Property

    Public Property ChipAndPinDevice As String
        Get
            Return _chipAndPinDevice
        End Get

        Set(value As String)
            _chipAndPinDevice = value
        End Set
    End Property

    ''' <summary>
    ''' Differs in letter case from the field and similar names. Visual Basic is case-insensitive,
    ''' so ChipAndPinComPort also resolves to this property.
    ''' </summary>
    Public Property ChipandPinComPort As String
        Get
            Return _chipAndPinComPort
        End Get

        Set(value As String)
            _chipAndPinComPort = value
        End Set
    End Property


    ''' <summary>
    ''' String port, separate from the Int32 ListenerPort property.
    ''' </summary>
    Public Property GuardianListenerPort As String
        Get
            Return _guardianListenerPort
        End Get

        Set(value As String)
            _guardianListenerPort = value
        End Set
    End Property

    Public Property SplitCardTendering As String
        Get
            Return _splitCardTendering
        End Get

        Set(value As String)
            _splitCardTendering = value
        End Set
    End Property

    Public Property TenderValueasDecimal As Boolean
        Get
            Return _tenderValueasDecimal
        End Get

        Set(value As Boolean)
            _tenderValueasDecimal = value
        End Set
    End Property

    Public Property CardSwipeLocation As String
        Get
            Return _cardSwipeLocation
        End Get

        Set(value As String)
            _cardSwipeLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Stored without comparing it with Track2EndID.
    ''' </summary>
    Public Property Track2StartID As Int32
        Get
            Return _track2StartID
        End Get

        Set(value As Int32)
            _track2StartID = value
        End Set
    End Property

    ''' <summary>
    ''' Stored without comparing it with Track2StartID.
    ''' </summary>
    Public Property Track2EndID As Int32
        Get
            Return _track2EndID
        End Get

        Set(value As Int32)
            _track2EndID = value
        End Set
    End Property

    Public Property CustomerNotPresentEnabled As Boolean
        Get
            Return _customerNotPresentEnabled
        End Get

        Set(value As Boolean)
            _customerNotPresentEnabled = value
        End Set
    End Property

    Public Property AutoAcceptOnPinVerification As Boolean
        Get
            Return _autoAcceptOnPinVerification
        End Get

        Set(value As Boolean)
            _autoAcceptOnPinVerification = value
        End Set
    End Property

    Public Property AutoAcceptTappedNoVerification As Boolean
        Get
            Return _autoAcceptTappedNoVerification
        End Get

        Set(value As Boolean)
            _autoAcceptTappedNoVerification = value
        End Set
    End Property


    Public Property CustomerReceiptFirstIfPinVerified As Boolean
        Get
            Return _customerReceiptFirstIfPinVerified
        End Get

        Set(value As Boolean)
            _customerReceiptFirstIfPinVerified = value
        End Set
    End Property

    Public Property DailyTMSCall As Boolean
        Get
            Return _dailyTmsCall
        End Get

        Set(value As Boolean)
            _dailyTmsCall = value
        End Set
    End Property

    Public Property TMSTaskName As String
        Get
            Return _tmsTaskName
        End Get

        Set(value As String)
            _tmsTaskName = value
        End Set
    End Property


    Public Property TMSTaskDescription As String
        Get
            Return _tmsTaskDescription
        End Get

        Set(value As String)
            _tmsTaskDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Integer window defaulting to 0. This class does not interpret its unit.
    ''' </summary>
    Public Property TMSTaskWindow As Integer
        Get
            Return _tmsTaskWindow
        End Get

        Set(value As Integer)
            _tmsTaskWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Int32 value rather than an enum, so callers compare it with plain numbers.
    ''' </summary>
    Public Property TMSCallType As Int32
        Get
            Return _tmsCallType
        End Get

        Set(value As Int32)
            _tmsCallType = value
        End Set
    End Property


    Public Property ObscureCardNumber As Boolean
        Get
            Return _obscureCardNumber
        End Get

        Set(value As Boolean)
            _obscureCardNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Despite the name, this returns a DCCTYPE enum value, not a Boolean, so callers compare it
    ''' with enum members.
    ''' </summary>
    Public Property DCCEnabled As GuardianConfigConstants.DCCTYPE
        Get
            Return _dccEnabled
        End Get

        Set(value As GuardianConfigConstants.DCCTYPE)
            _dccEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a CASHBACKENTRY enum value, not a Boolean, even though the name reads like a flag.
    ''' </summary>
    Public Property CashbackEnabled As GuardianConfigConstants.CASHBACKENTRY
        Get
            Return _cashbackEnabled
        End Get

        Set(value As GuardianConfigConstants.CASHBACKENTRY)
            _cashbackEnabled = value
        End Set
    End Property

    Public Property P2PEped As Boolean
        Get
            Return _p2pePed
        End Get

        Set(value As Boolean)
            _p2pePed = value
        End Set
    End Property

    Public Property OnlinePin As Boolean
        Get
            Return _onlinePin
        End Get

        Set(value As Boolean)
            _onlinePin = value
        End Set
    End Property

    Public Property PartialFuelAuthorisation As Boolean
        Get
            Return _partialFuelAuthorisation
        End Get
        Set(value As Boolean)
            _partialFuelAuthorisation = value
        End Set
    End Property

    Public Property E2EEEnabled As Boolean
        Get
            Return _e2EEEnabled

        End Get

        Set(value As Boolean)
            _e2EEEnabled = value
        End Set
    End Property

    Public Property AutoRunReport As Boolean
        Get
            Return _autoRunReport
        End Get

        Set(value As Boolean)
            _autoRunReport = value
        End Set
    End Property

    Public Property OfflineModeEnabled As Boolean
        Get
            Return _offlineModeEnabled
        End Get

        Set(value As Boolean)
            _offlineModeEnabled = value
        End Set
    End Property

    Public Property CloseBatch As Boolean
        Get
            Return _closeBatch
        End Get

        Set(value As Boolean)
            _closeBatch = value
        End Set
    End Property

    Public Property RePrintReceipt As Boolean
        Get
            Return _reprintReceipt
        End Get

        Set(value As Boolean)
            _reprintReceipt = value
        End Set
    End Property

    ''' <summary>
    ''' Int32, not Boolean, so zero and non-zero values can carry different meanings for the caller.
    ''' </summary>
    Public Property PrintReceipts As Int32
        Get
            Return _printReceipts
        End Get

        Set(value As Int32)
            _printReceipts = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _merchantReceiptsAvailableToClients, whose name differs from the property.
    ''' </summary>
    Public Property MakeReceiptsAvailabletoClient As Boolean
        Get
            Return _merchantReceiptsAvailableToClients
        End Get

        Set(value As Boolean)
            _merchantReceiptsAvailableToClients = value
        End Set
    End Property

    ''' <summary>
    ''' Enum-typed; the default is the enum's zero value.
    ''' </summary>
    Public Property RMSTill As GuardianConfigConstants.TILLTYPE
        Get
            Return _rmsTill
        End Get

        Set(value As GuardianConfigConstants.TILLTYPE)
            _rmsTill = value
        End Set
    End Property

    Public Property PrintMerchantHeader As Boolean
        Get
            Return _printMerchantHeader
        End Get

        Set(value As Boolean)
            _printMerchantHeader = value
        End Set
    End Property

    Public Property PrintCustomerHeader As Boolean
        Get
            Return _printCustomerHeader
        End Get

        Set(value As Boolean)
            _printCustomerHeader = value
        End Set
    End Property

    ''' <summary>
    ''' Width held as Int32 and defaulting to 0. No minimum is applied, so a caller using it to wrap
    ''' text must handle 0 itself.
    ''' </summary>
    Public Property PrintWidth As Int32
        Get
            Return _printWidth
        End Get

        Set(value As Int32)
            _printWidth = value
        End Set
    End Property

    Public Property PromptTappedCustomerReceipt As Boolean
        Get
            Return _promptTappedCustomerReceipt
        End Get

        Set(value As Boolean)
            _promptTappedCustomerReceipt = value
        End Set
    End Property

    Public Property RefundSigNoMerchantReceipt As Boolean
        Get
            Return _refundSigNoMerchantReceipt
        End Get

        Set(value As Boolean)
            _refundSigNoMerchantReceipt = value
        End Set
    End Property

    Public Property ConfigFileLocation As String
        Get
            Return _configFileLocation
        End Get

        Set(value As String)
            _configFileLocation = value
        End Set
    End Property

    Public Property ConfigFileName As String
        Get
            Return _configFileName
        End Get
        Set(value As String)
            _configFileName = value
        End Set
    End Property


    Public Property ReceiptFileLocation As String
        Get
            Return _receiptFileLocation
        End Get

        Set(value As String)
            _receiptFileLocation = value
        End Set
    End Property


    Public Property AutoDeclinePinBypass As Boolean
        Get
            Return _autoDeclinePinBypass
        End Get

        Set(value As Boolean)
            _autoDeclinePinBypass = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the date string exactly as stored, with no parsing.
    ''' </summary>
    Public Property LastZReportDate As String
        Get
            Return _lastZReportDate
        End Get

        Set(value As String)
            _lastZReportDate = value
        End Set
    End Property

    Public Property ReportLocation As String
        Get
            Return _reportLocation
        End Get

        Set(value As String)
            _reportLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of ObscureCardNumber and ObscureCardNumberInOfflineMode. Each of the three flags
    ''' is read and written separately.
    ''' </summary>
    Public Property ObscureCardNumberInE2eeOfflineMode As Boolean
        Get
            Return _obscureCardNumberInE2eeOfflineMode
        End Get

        Set(value As Boolean)
            _obscureCardNumberInE2eeOfflineMode = value
        End Set
    End Property

    Public Property ObscureCardNumberInOfflineMode As Boolean
        Get
            Return _obscureCardNumberInOfflineMode
        End Get

        Set(value As Boolean)
            _obscureCardNumberInOfflineMode = value
        End Set
    End Property

    ''' <summary>
    ''' This and the following properties use the Set block without a declared parameter. Visual
    ''' Basic then supplies an implicit parameter named Value of the property type, so they behave
    ''' the same as the explicit Set(value As ...) form.
    ''' </summary>
    Public Property TaxfreeProvider() As String
        Get
            Return Me._taxFreeProviderField
        End Get
        Set
            Me._taxFreeProviderField = Value
        End Set
    End Property

    Public Property TaxfreeMerchantID() As String
        Get
            Return Me._taxFreeMerchantIDField
        End Get
        Set
            Me._taxFreeMerchantIDField = Value
        End Set
    End Property

    Public Property TaxfreeClientID() As String
        Get
            Return Me._taxfreeClientIDField
        End Get
        Set
            Me._taxfreeClientIDField = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds a file location as text; existence of the file is not checked here.
    ''' </summary>
    Public Property TaxFreeProductFileLocation() As String
        Get
            Return Me._taxfreeProductFileField
        End Get
        Set
            Me._taxfreeProductFileField = Value
        End Set
    End Property

    Public Property PrintTaxfreeForm() As Boolean
        Get
            Return Me._printTaxfreeFormField
        End Get
        Set
            Me._printTaxfreeFormField = Value
        End Set
    End Property

    Public Property PrintMerchantTaxfreeReceipt() As Boolean
        Get
            Return Me._printMerchantTaxfreeReceiptField
        End Get
        Set
            Me._printMerchantTaxfreeReceiptField = Value
        End Set
    End Property

    Public Property PrintCustomerTaxFreeReceipt() As Boolean
        Get
            Return Me._printCustomerTaxfreeReceiptField
        End Get
        Set
            Me._printCustomerTaxfreeReceiptField = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer timeout defaulting to 0. Its unit is not set by this class.
    ''' </summary>
    Public Property WaitForCardTimeOut() As Integer
        Get
            Return Me._waitForCardTimeOutField
        End Get
        Set
            Me._waitForCardTimeOutField = Value
        End Set
    End Property

    ''' <summary>
    ''' The property shares its name with the enum type, so the type is written fully qualified as
    ''' GuardianConfigConstants.ReferralHandling to stay unambiguous.
    ''' </summary>
    Public Property ReferralHandling As GuardianConfigConstants.ReferralHandling
        Get
            Return _referralHandling
        End Get

        Set(value As GuardianConfigConstants.ReferralHandling)
            _referralHandling = value
        End Set
    End Property

    ''' <summary>
    ''' Int32, so the password holds only digits and drops leading zeros when a caller parses text
    ''' into it.
    ''' </summary>
    Public Property ReferralPassword As Int32
        Get
            Return _referralPassword
        End Get

        Set(value As Int32)
            _referralPassword = value
        End Set
    End Property

    Public Property AutoKeyEntryOnPed As Boolean
        Get
            Return _autoKeyEntryOnPed
        End Get
        Set(value As Boolean)
            _autoKeyEntryOnPed = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing if never set, not an empty string.
    ''' </summary>
    Public Property Prefix As String
        Get
            Return _prefix
        End Get

        Set(value As String)
            _prefix = value
        End Set
    End Property

    Public Property NoCardEnquiry As Boolean
        Get
            Return _noCardEnquiry
        End Get

        Set(value As Boolean)
            _noCardEnquiry = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Integer, including 0 or a negative number.
    ''' </summary>
    Public Property MaxPanTokens As Integer
        Get
            Return _maxPanTokens
        End Get

        Set(value As Integer)
            _maxPanTokens = value
        End Set
    End Property

    ''' <summary>
    ''' A property, not a method, despite the Get prefix. It is backed by _getBulkPanTokens.
    ''' </summary>
    Public Property GetBulkTokens As Boolean
        Get
            Return _getBulkPanTokens
        End Get

        Set(value As Boolean)
            _getBulkPanTokens = value
        End Set
    End Property

    Public Property KeyCardOnTill As Boolean
        Get
            Return _keyCardOnTill
        End Get

        Set(value As Boolean)
            _keyCardOnTill = value
        End Set
    End Property

    Public Property TappedCardEnquiry As Boolean
        Get
            Return _tappedCardEnquiry
        End Get

        Set(value As Boolean)
            _tappedCardEnquiry = value
        End Set
    End Property

    Public Property AutoAcceptCustomerNotPresent As Boolean
        Get
            Return _autoAcceptCustomerNotPresent
        End Get
        Set(value As Boolean)
            _autoAcceptCustomerNotPresent = value
        End Set
    End Property

    ''' <summary>
    ''' Day counts are stored without any range check.
    ''' </summary>
    Public Property DeleteReceiptDays As Integer
        Get
            Return _deleteReceiptDays
        End Get

        Set(value As Integer)
            _deleteReceiptDays = value
        End Set
    End Property

    Public Property DeleteReportDays As Integer
        Get
            Return _deleteReportDays
        End Get

        Set(value As Integer)
            _deleteReportDays = value
        End Set
    End Property

    Public Property TwoStageCashback As Boolean
        Get
            Return _twoStageCashback
        End Get
        Set(value As Boolean)
            _twoStageCashback = value
        End Set
    End Property

    ''' <summary>
    ''' The default comes from the field initialiser, so this is True on a new instance unless a
    ''' caller sets it False.
    ''' </summary>
    Public Property PrintReports() As Boolean
        Get
            Return Me._printReports
        End Get
        Set

            Me._printReports = Value
        End Set
    End Property

    ''' <summary>
    ''' Enum selection with no initialiser, so it reads as the enum's zero value until assigned.
    ''' </summary>
    Public Property EcommIntegrationMode As GuardianConfigConstants.ECOMMINTEGRATIONMODE
        Get
            Return _ecommIntegrationMode
        End Get
        Set(value As GuardianConfigConstants.ECOMMINTEGRATIONMODE)
            _ecommIntegrationMode = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned.
    ''' </summary>
    Public Property IntegrationKey As String
        Get
            Return _integrationKey
        End Get

        Set(value As String)
            _integrationKey = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until assigned, and stores the string exactly as supplied.
    ''' </summary>
    Public Property IntegrationPassword As String
        Get
            Return _integrationPassword
        End Get

        Set(value As String)
            _integrationPassword = value
        End Set
    End Property
    ''' <summary>
    ''' URL kept as plain text. It is not parsed into a Uri here, so malformed values are accepted.
    ''' </summary>
    Public Property EcommGatewayUrl() As String
        Get
            Return Me._ecommGatewayUrl
        End Get
        Set
            Me._ecommGatewayUrl = Value
        End Set
    End Property

    Public Property EcommVendorId() As String
        Get
            Return Me._ecommVendorId
        End Get
        Set
            Me._ecommVendorId = Value
        End Set
    End Property



    Public Property EcommMID() As String
        Get
            Return Me._ecommMID
        End Get
        Set
            Me._ecommMID = Value
        End Set
    End Property


    Public Property MSPUrl() As String
        Get
            Return Me._mspUrl
        End Get
        Set
            Me._mspUrl = Value
        End Set
    End Property


    Public Property MSPUserId() As String
        Get
            Return Me._mspUserId
        End Get
        Set
            Me._mspUserId = Value
        End Set
    End Property


    Public Property MSPPassword() As String
        Get
            Return Me._mspPassword
        End Get
        Set
            Me._mspPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Int32, so callers looping on it must handle 0 and negative values.
    ''' </summary>
    Public Property MSPRetryAttempts() As Int32
        Get
            Return Me._mspRetryAttempts
        End Get
        Set
            Me._mspRetryAttempts = Value
        End Set
    End Property

    ''' <summary>
    ''' Separate from EcommGatewayUrl; the two URLs are stored independently.
    ''' </summary>
    Public Property EcommDirectGatewayUrl As String
        Get
            Return Me._ecommDirectGatewayUrl

        End Get
        Set(value As String)
            Me._ecommDirectGatewayUrl = value

        End Set
    End Property

    Public Property IfsfPromptKeyEntryAllowed As Boolean
        Get
            Return _ifsfPromptKeyEntryAllowed
        End Get
        Set(value As Boolean)
            _ifsfPromptKeyEntryAllowed = value
        End Set
    End Property

    Public Property IfsfKeydPromptIfPresent As Boolean
        Get
            Return _ifsfKeydPromptIfPresent
        End Get

        Set(value As Boolean)
            _ifsfKeydPromptIfPresent = value
        End Set
    End Property

    Public Property DisableKeyEntryOnUI As Boolean
        Get
            Return _disableKeyEntryOnUI
        End Get
        Set(value As Boolean)
            _disableKeyEntryOnUI = value
        End Set
    End Property

    Public Property MaxCashbackAmount As Integer
        Get
            Return _maxCashbackAmount
        End Get

        Set(value As Integer)
            _maxCashbackAmount = value
        End Set
    End Property

    Public Property InformUserInOfflineMode As Boolean
        Get
            Return _informUserInOfflineMode
        End Get

        Set(value As Boolean)
            _informUserInOfflineMode = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _pedCommunicationType. The ChipAndPin* property names do not match their _ped*
    ''' field names.
    ''' </summary>
    Public Property ChipAndPinCommunicationType As String
        Get
            Return _pedCommunicationType
        End Get
        Set(value As String)
            _pedCommunicationType = value
        End Set
    End Property

    Public Property ChipAndPinIPAddress As String
        Get
            Return _pedIPAddress
        End Get
        Set(value As String)
            _pedIPAddress = value
        End Set
    End Property

    ''' <summary>
    ''' String port backed by _pedPort. Parse it before any numeric use.
    ''' </summary>
    Public Property ChipAndPinPort As String
        Get
            Return _pedPort
        End Get
        Set(value As String)
            _pedPort = value
        End Set
    End Property

    Public Property LogXmlTransaction As Boolean
        Get
            Return _logXmlTransaction
        End Get
        Set(value As Boolean)
            _logXmlTransaction = value
        End Set
    End Property

    ''' <summary>
    ''' File path as text, independent of the LogXmlTransaction flag: setting one does not change
    ''' the other.
    ''' </summary>
    Public Property LogXmlTransactionFile As String
        Get
            Return _logXmlTransactionFile
        End Get
        Set(value As String)
            _logXmlTransactionFile = value
        End Set
    End Property

    Public Property COFTransaction As Boolean
        Get
            Return _cofTransaction
        End Get
        Set(value As Boolean)
            _cofTransaction = value
        End Set
    End Property

    Public Property GratuityPromptTypeOption As String
        Get
            Return _gratuityPromptTypeOption
        End Get
        Set(value As String)
            _gratuityPromptTypeOption = value
        End Set
    End Property

    ''' <summary>
    ''' All percentage values live in a single string. This class does not split or validate them,
    ''' so the format is agreed between writer and reader.
    ''' </summary>
    Public Property GratuityPromptTypePercentValues As String
        Get
            Return _gratuityPromptTypePercentValues
        End Get
        Set(value As String)
            _gratuityPromptTypePercentValues = value
        End Set
    End Property

    Public Property GratuityPromptAdditionalText As String
        Get
            Return _gratuityPromptAdditionalText
        End Get
        Set(value As String)
            _gratuityPromptAdditionalText = value
        End Set
    End Property

    ''' <summary>
    ''' Date text that is Nothing until assigned, unlike LastZReportDate, which starts empty.
    ''' </summary>
    Public Property LastTmsDate As String
        Get
            Return _lastTMSDate
        End Get

        Set(value As String)
            _lastTMSDate = value
        End Set
    End Property

    Public Property EcommAccountType As String
        Get
            Return _ecommAccountType
        End Get
        Set(value As String)
            _ecommAccountType = value
        End Set
    End Property

    Public Property DisableNonChipSwipe As Boolean
        Get
            Return _disableNonChipSwipe
        End Get

        Set(value As Boolean)
            _disableNonChipSwipe = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until assigned; the code is stored as given, with no validation.
    ''' </summary>
    Public Property MerchantLanguageCode As String
        Get
            Return _merchantLanguageCode
        End Get
        Set(value As String)
            _merchantLanguageCode = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until assigned, because its field has no initialiser.
    ''' </summary>
    Public Property PrLocaleId As String
        Get
            Return _prLocaleId
        End Get

        Set(value As String)
            _prLocaleId = value
        End Set
    End Property

    Public Property RedactedPanInIfsfCardPanField As Boolean
        Get
            Return _redactedPanInIfsfCardPanField
        End Get

        Set(value As Boolean)
            _redactedPanInIfsfCardPanField = value
        End Set
    End Property

    ''' <summary>
    ''' Enum selection returning the zero value of CASHBACKPROMPT on a new instance.
    ''' </summary>
    Public Property CashbackPrompt As GuardianConfigConstants.CASHBACKPROMPT
        Get
            Return _cashbackPrompt
        End Get

        Set(value As GuardianConfigConstants.CASHBACKPROMPT)
            _cashbackPrompt = value
        End Set
    End Property

    Public Property DonationsEnabled As Boolean
        Get
            Return _donationsEnabled
        End Get
        Set(value As Boolean)
            _donationsEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until assigned; the value is stored and returned unchanged, like every other
    ''' property in the class.
    ''' </summary>
    Public Property RetailCloudPassword As String
        Get
            Return _retailCloudPassword
        End Get
        Set(value As String)
            _retailCloudPassword = value
        End Set
    End Property
End Class
