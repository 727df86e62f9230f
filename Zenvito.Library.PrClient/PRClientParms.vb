Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports Zenvito.Library.Common.File
Imports Zenvito.Library.Common
Imports Zenvito.Library.Services

''' <summary>
''' XPI Client Configuration Parameters 
''' </summary>
''' <remarks></remarks>
<ComClass(PRClientParms.ClassId, PRClientParms.InterfaceId, PRClientParms.EventsId)> _
Partial Public Class PRClientParms

#Region "Class Constants"
#Region "GUIDs"
    ''' <summary>
    ''' These GUIDs are the COM identity of the class, its interface and its events. Changing any of
    ''' them means registered COM clients can no longer find the class until they are re-registered
    ''' and rebuilt against the new IDs.
    ''' </summary>
    Public Const ClassId As String = "20E19BB4-B2A7-46BC-8CAB-3F727C79B0AF"
    Public Const InterfaceId As String = "0EEEED11-F326-4019-9B6B-A0AAAEE2D313"
    Public Const EventsId As String = "82004332-3C12-4EB3-94C3-1118C5E085E6"
#End Region

#Region " Section Keys  - PRCLIENTPARMS.DAT FILE"
    ''' <summary>
    ''' The section and item key texts are the names looked up in the settings file. Changing a
    ''' value here stops existing files from being read for that setting, so keep the text exactly
    ''' as it is, spelling included.
    ''' </summary>
    Private Const SECTION_ROOT As String = "PRCLIENTCONFIGURATION"
    Private Const SECTION_OPERATINGMODE As String = "OPERATINGMODE"
    Private Const SECTION_CLIENT As String = "CLIENTINFO"
    Private Const SECTION_TCPIPCOMMS As String = "TCPIPCOMMUNICATIONS"
    Private Const SECTION_SERIALCOMMS As String = "SERIALCOMMUNICATIONS"
    Private Const SECTION_TIMEOUTS As String = "TIMEOUTSANDATTEMPTS"
    Private Const SECTION_LOG As String = "LOGFILEINFO"
    Private Const SECTION_FILTERERR As String = "ERRORFILTERING"
    Private Const SECTION_ENCRYPTION As String = "ENCRYPTION"
    Private Const SECTION_AUTOCLIENTRESP As String = "LOCALRESPONSES"
    Private Const SECTION_LOCALPRIVILEGES As String = "LOCALPRIVILEGES"
    Private Const SECTION_REPORTS As String = "REPORTS"
    Private Const SECTION_SMARTMANAGER As String = "SMARTMANAGER"
    Private Const SECTION_STATUSFILE As String = "STATUSFILE"
    Private Const SECTION_TXNCONFIRMATION As String = "TRANSACTIONCONFIRMATION"
    Private Const SECTION_FUELPROCESSING As String = "FUELPROCESSING"
    Private Const SECTION_PROTOCOLVERSION As String = "PROTOCOLVERSION"
    Private Const SECTION_CERTIFICATION As String = "CERTIFICATION"
#End Region

#Region " Item Keys - PRCLIENTPARMS.DAT FILE"
    'Operating Mode Info
    Private Const ITEM_OPERATINGMODE As String = "Mode"
    Private Const ITEM_MERCHANTID As String = "MerchantID"
    Private Const ITEM_CLIENTID As String = "ClientID"
    Private Const ITEM_STANDINCHECK As String = "StandinCheck"
    Private Const ITEM_AUTODCC As String = "AutomaticDcc"
    Private Const ITEM_CONTACTLESSREFUNDS As String = "ContactlessRefunds"
    Private Const ITEM_PROMPTONTILLBITMAP As String = "PromptOnTillBitmap"
    Private Const ITEM_USEAUTHPACKETFORFUEL As String = "UseAuthPacketForFuel"

    'TCP/IP Comms Info
    Private Const ITEM_IPADDR1 As String = "IPAddress1"
    Private Const ITEM_IPADDR2 As String = "IPAddress2"
    Private Const ITEM_IPADDR3 As String = "IPAddress3"
    Private Const ITEM_IPADDR4 As String = "IPAddress4"
    Private Const ITEM_IPADDR5 As String = "IPAddress5"
    Private Const ITEM_IPADDR6 As String = "IPAddress6"
    Private Const ITEM_IPADDR7 As String = "IPAddress7"
    Private Const ITEM_IPADDR8 As String = "IPAddress8"
    Private Const ITEM_IPADDR9 As String = "IPAddress9"
    Private Const ITEM_IPADDR10 As String = "IPAddress10"
    ''' <summary>
    ''' There are ten port keys, numbered 1 to 10 like the address keys above. Adding an eleventh
    ''' needs a new key here as well as a new field.
    ''' </summary>
    Private Const ITEM_PORT1 As String = "PortNo1"
    Private Const ITEM_PORT2 As String = "PortNo2"
    Private Const ITEM_PORT3 As String = "PortNo3"
    Private Const ITEM_PORT4 As String = "PortNo4"
    Private Const ITEM_PORT5 As String = "PortNo5"
    Private Const ITEM_PORT6 As String = "PortNo6"
    Private Const ITEM_PORT7 As String = "PortNo7"
    Private Const ITEM_PORT8 As String = "PortNo8"
    Private Const ITEM_PORT9 As String = "PortNo9"
    Private Const ITEM_PORT10 As String = "PortNo10"
    Private Const ITEM_BLOCKEDSOCKET As String = "BlockedSocket"


    'Serial Comms Info
    Private Const ITEM_COMPORT As String = "ComPort"
    Private Const ITEM_BAUDRATE As String = "BaudRate"
    Private Const ITEM_PARITY As String = "Parity"
    Private Const ITEM_DATABITS As String = "Databits"
    Private Const ITEM_STOPBIT As String = "Stopbit"
    Private Const ITEM_FLOWCONTROL As String = "FlowControl"
    Private Const ITEM_PACKETATTEMPTS As String = "PacketAttempts"
    Private Const ITEM_ACKTIMEOUT As String = "ACKTimeout"
    Private Const ITEM_EXPECTDELAYPACKET As String = "ExpectDelayPackets"

    'General Timeout Keys
    Private Const ITEM_CONNECTTIME As String = "ConnectTimeout"
    Private Const ITEM_CONNATTEMPTS As String = "ConnectAttempts"
    Private Const ITEM_PUBLICKEYTIME As String = "PublicKeyTimeout"
    Private Const ITEM_SESSIONKEYTIME As String = "SessionKeyTimeout"
    Private Const ITEM_LOGINTIME As String = "LoginTimeout"
    Private Const ITEM_LOGOUTTIME As String = "LogoutTimeout"
    Private Const ITEM_CHANGEPASSWORDTIME As String = "ChangePasswordTimeout"
    Private Const ITEM_ARCHIVETIME As String = "ArchiveTimeout"
    Private Const ITEM_BATCHTIME As String = "BatchTimeout"
    Private Const ITEM_BATCHENQUIRYTIME As String = "BatchEnquiryTimeout"
    Private Const ITEM_CARDENQUIRYTIME As String = "CardEnquiryTimeout"
    Private Const ITEM_DCCENQUIRYTIME As String = "DccEnquiryTimeout"
    Private Const ITEM_GRATUITYTIME As String = "GratuityTimeout"
    Private Const ITEM_GENREPORTTIME As String = "GenerateReportTimeout"
    Private Const ITEM_GETREPORTRECORDTIME As String = "GetReportRecordTimeout"
    Private Const ITEM_AUTHTRANSTIME As String = "AuthTransactionTimeout"
    Private Const ITEM_SAVETRANSTIME As String = "SaveTransactionTimeout"
    Private Const ITEM_CANCELTRANSTIME As String = "CancelTransactionTimeout"
    Private Const ITEM_PINGTIME As String = "PingTimeout"
    Private Const ITEM_FETCHFILETIME As String = "FetchFileTimeout"
    Private Const ITEM_ENDSESSIONTIME As String = "EndSessionTimeout"
    Private Const ITEM_STARTPAYROUTERTIME As String = "StartPayRouterTimeout"
    Private Const ITEM_PREAUTHINFOTIME As String = "PreAuthInfoTimeout"
    Private Const ITEM_RECEIPTINFOTIME As String = "ReceiptInfoTimeout"
    Private Const ITEM_PETROLPRODENQTIME As String = "PetrolProductEnquiryTimeout"
    Private Const ITEM_PETROLPROCELOOKUPTIME As String = "PetrolPriceLookupTimeout"
    Private Const ITEM_LIMITSENQUIRYTIME As String = "LimitsEnquiryTimeout"
    Private Const ITEM_CARDREADERSTATUSTIME As String = "CardReaderStatusTimeout"
    Private Const ITEM_CONFIRMTRANSTIME As String = "ConfirmTransactionTimeout"
    Private Const ITEM_TERMINATESERVERTIME As String = "TerminateServerTimeout"
    Private Const ITEM_GIFTCARDADMINTIME As String = "GiftCardAdminTimeout"
    Private Const ITEM_TOPUPENQUIRYTIME As String = "TopupEnquiryTimeout"
    Private Const ITEM_TOPUPAUTHTIME As String = "TopupAuthTimeout"
    Private Const ITEM_TFSTIMEOUT As String = "TfsTimeout"
    Private Const ITEM_CARDTOKENTIMEOUT As String = "CardTokenTimeout"
    Private Const ITEM_MAXREADTIMEOUT As String = "MaxReadTimeout"
    Private Const ITEM_PAYMENTTIMEOUT As String = "PaymentTimeout"
    Private Const ITEM_BARCODEINTERVAL As String = "BarCodeInterval"
    Private Const ITEM_TERMINALINSTRUCTIONTIMEOUT As String = "TerminalInstructionTimeOut"

    'Timeouts per Xpi Group
    Private Const ITEM_ACRLOGIN As String = "Login"
    Private Const ITEM_ACRLOGOUT As String = "Logout"
    Private Const ITEM_ACRCHANGEPASS As String = "ChangePassword"
    ''' <summary>
    ''' Item keys only need to be unique within their section. "EndSession" also appears under local
    ''' privileges, and "Login" and "Logout" are separate from the LoginTimeout and LogoutTimeout
    ''' keys.
    ''' </summary>
    Private Const ITEM_ACRENDSESSION As String = "EndSession"

    'Log File Settings
    Private Const ITEM_LOGPATH As String = "FilePath"
    Private Const ITEM_LOGFILENAME As String = "FileName"
    Private Const ITEM_LOGENABLED As String = "Enabled"
    Private Const ITEM_LOGCONTROLPKTS As String = "LogControlPackets"
    Private Const ITEM_LOGPROCESSPKTS As String = "LogProcessingPackets"
    Private Const ITEM_LOGCRSPACKETS As String = "LogCardReaderStatusPackets"
    Private Const ITEM_LOGARCHIVEFILE As String = "ArchiveLogFile"
    Private Const ITEM_LOGBITMAP As String = "LogBitmap"

    'Error Filtering Settings
    Private Const ITEM_FILTERERROR As String = "FilterErrors"
    Private Const ITEM_FILTERERRPATH As String = "FilterErrorFilePath"
    Private Const ITEM_RECEIPTINFOERRORCODES As String = "ReceiptInfoErrorCodes"

    'Encryption Info
    Private Const ITEM_ENCRYPTTYPE As String = "Type"
    Private Const ITEM_MAKESECURE As String = "MakeSecure"
    Private Const ITEM_KEYFILE As String = "KeyFileLocation"
    Private Const ITEM_DEFRSAKEYSIZE As String = "DefaultRsaKeySize"

    'Autoclient Local Privileges Keys
    Private Const ITEM_LPMAILORDER As String = "MailOrder"
    Private Const ITEM_LPCUSTPRESENT As String = "CustomerPresent"
    Private Const ITEM_LPECOMMERCE As String = "ECommerce"
    Private Const ITEM_LPCONTORDER As String = "ContinuousOrder"
    Private Const ITEM_LPKEYENTRY As String = "KeyEntry"
    Private Const ITEM_LPSWIPEENTRY As String = "SwipeEntry"
    Private Const ITEM_LPDIPENTRY As String = "DipEntry"
    Private Const ITEM_LPCONFIGURATION As String = "Configuration"
    Private Const ITEM_LPGRATUITY As String = "Gratuity"
    Private Const ITEM_LPREPORT As String = "Report"
    Private Const ITEM_LPARCHIVE As String = "Archive"
    Private Const ITEM_LPBATCH As String = "Batch"
    Private Const ITEM_LPBATCHENQUIRY As String = "BatchEnquiry"
    Private Const ITEM_LPSEARCHTRANS As String = "SearchTransaction"
    Private Const ITEM_LPCANCELTRANS As String = "CancelTransaction"
    Private Const ITEM_LPENDSESSION As String = "EndSession"
    Private Const ITEM_LPRCPTINFOLOOKUP As String = "ReceiptInfoLookup"

    'Report Information
    Private Const ITEM_CONVERTRPTDATE As String = "ConvertDateFields"
    Private Const ITEM_CONVERTRPTTOVERBOSE As String = "ConvertIDsToVerbose"

    'Smartmanager Keys
    Private Const ITEM_SMINTERNALCOMMS As String = "InternalComms"
    ''' <summary>
    ''' This key is "IPAddress" without a number, so it is distinct from IPAddress1 to IPAddress10
    ''' used for TCP/IP comms.
    ''' </summary>
    Private Const ITEM_SMIPADDRESS As String = "IPAddress"
    Private Const ITEM_SMPORTNO As String = "PortNo"
    Private Const ITEM_SMGENERALTIMEOUT As String = "GeneralTimeout"
    Private Const ITEM_SMCONNATTEMPTS As String = "ConnectionAttempts"
    Private Const ITEM_SMCONNTIMEOUT As String = "ConnectionTimeout"
    Private Const ITEM_SMCONNECTIONMODE As String = "ConnectionMode"
    Private Const ITEM_SMOFFLINEMODEENABLED As String = "OfflineModeEnabled"
    Private Const ITEM_SMOFFLINECONFIGFILELOC As String = "ConfigFileLocation"
    Private Const ITEM_SMOFFLINETRANSFILELOC As String = "TransFileLocation"
    Private Const ITEM_SMOFFLINEBACKUPTRANSFILELOC As String = "BackupTransFileLocation"
    Private Const ITEM_SMOFFLINEENCRYPTTRANSFILE As String = "EncryptTransFile"
    Private Const ITEM_SMOFFLINEAUTOASKFORCHIP As String = "AutomaticAskForChip"
    Private Const ITEM_SMOFFLINECONFIGFILEPERCLIENT As String = "ConfigFilePerClient"
    Private Const ITEM_SMREADERINDEX As String = "ReaderIndex"
    Private Const ITEM_SMCONFIRMTRANS As String = "ConfirmTransaction"
    Private Const ITEM_SMOPERATINGMODE As String = "SMOperatingMode"
    Private Const ITEM_SMCOMPORT As String = "SMComPort"
    Private Const ITEM_SMBAUDRATE As String = "SMBaudRate"
    Private Const ITEM_SMPARITY As String = "SMParity"
    Private Const ITEM_SMDATABITS As String = "SMDatabits"
    Private Const ITEM_SMSTOPBIT As String = "SMStopbit"
    Private Const ITEM_SMFLOWCONTROL As String = "SMFlowControl"
    Private Const ITEM_SMSWIPEEXTERNAL As String = "ExternalSwipe"
    Private Const ITEM_SME2EEMODE As String = "E2EEMode"
    Private Const ITEM_SMSTORETXNSONPED As String = "StoreOfflineTransactionsOnPed"
    Private Const ITEM_OFFLINECARDENQUIRY As String = "OfflineCardEnquiry"

    'Status File Keys
    Private Const ITEM_STATUSFILELOC As String = "StatusFileLocation"
    Private Const ITEM_WRITETOSTATUSFILE As String = "WriteToStatusFile"

    'Confirm keys
    Private Const ITEM_CONFIRMENABLED As String = "LocalConfirmationEnabled"
    Private Const ITEM_CONFIRMFILELOC As String = "ConfirmFileLocation"
    ''' <summary>
    ''' This key text must stay character for character as written, because it is the name stored in
    ''' existing settings files.
    ''' </summary>
    Private Const ITEM_BACKUPCONFIRMFILELOC As String = "BackupConfirmFileLocaction"
    Private Const ITEM_SAVECONFIRMDECLINES As String = "SaveConfirmsForDeclines"
    Private Const ITEM_SAVECONFIRMREFERRALS As String = "SaveConfirmsForReferrals"
    Private Const ITEM_SETTLENOTBYPR As String = "SettlementNotByPayRouter"
    Private Const ITEM_NOTIFYCONFIRM As String = "NotifyConfirm"
    Private Const ITEM_RESULTSLOC As String = "ResultsFileLocation"
    Private Const ITEM_COMPLETEDLOC As String = "CompletedFileLocation"
    Private Const ITEM_CONFIRMEDLOC As String = "ConfirmedFileLocation"

    'Fuel processing keys
    Private Const ITEM_FUELCONFIGFILELOC As String = "FuelConfigFilelocation"
    Private Const ITEM_FUELENABLED As String = "FuelProcessingEnabled"
    Private Const ITEM_IGNOREFUELCHECKS As String = "IgnoreFuelChecks"
    Private Const ITEM_CHIPSWIPEMODE As String = "ChipSwipemode"
    Private Const ITEM_SERVERSIDEFUELPROCESSING As String = "ServerSideFuelProcessing"
    Private Const ITEM_INCLUDETWOBYTEHEADER As String = "IncludeTwoByteHeader"
    Private Const ITEM_REMOVECARDTRANSERRORMESSAGE As String = "RemoveCardTransErrorMessage"

    'PED BEEP KEY
    Private Const ITEM_PEDBEEP As String = "PedBeep"

    'Contactless processing
    Private Const ITEM_CONTACTLESSPREAUTHALLOWED As String = "ContactlessPreauthAllowed"

    'Donation Prompt Timeout
    Private Const ITEM_DONATIONPROMPTTIMEOUT As String = "DonationPromptTimeout"

    'Protocol Version keys
    Private Const ITEM_PRPROTOCOLVERSION As String = "PayRouterVersion"
    Private Const ITEM_SMPROTOCOLVERSION As String = "SmartManagerVersion"
    Private Const ITEM_USECONFIGUREDPRPROTOCOLVERSION As String = "UseConfiguredPRProtocolVersion"

    'Gratuity Keys
    Private Const ITEM_UPDATEWINDOW As String = "UpdateWindow"
    Private Const ITEM_LASTUPDATETIME As String = "LastUpdateTime"

    Private Const ITEM_GRATUITYPROMPTTYPEOPTION As String = "GratuityPromptTypeOption"
    Private Const ITEM_GRATUITYPROMPTTYPEPERCENTVALUES As String = "GratuityPromptTypePercentValues"
    Private Const ITEM_GRATUITYPROMPTADDITIONALTEXT As String = "GratuityPromptAdditionalText"
    Private Const ITEM_GRATUITYPROMPTMAXAMOUNT As String = "GratuityPromptMaxAmount"

#End Region

#Region " Additional Constants"
    ''' <summary>
    ''' Encryption levels are held as text, because that is how they appear in the settings file.
    ''' Compare them as strings, not as numbers.
    ''' </summary>
    Private Const ENCRYPT_NONE As String = "0"
    Private Const ENCRYPT_LEVEL1 As String = "1"
    Private Const ENCRYPT_LEVEL2 As String = "2"
    Private Const ENCRYPT_LEVEL3 As String = "3"
    ''' <summary>
    ''' Default protocol versions are also held as text in dotted form.
    ''' </summary>
    Private Const DEF_PRPROTOCOLVERSION As String = "3.6"
    Private Const DEF_SMPROTOCOLVERSION As String = "3.5"

    'Blank pre-auth gratuity type
    Private Const BLANK_PREAUTH_GRATUITY As String = ""
    'Standard pre-auth gratuity type
    Private Const STANDARD_PREAUTH_GRATUITY As String = "1 - Standard preauth gratuity"
    'Gratuity prompt is pre-auth with percent values and option to add/remove an amount, this will generate a preauth transaction with gratuity
    Private Const PREAUTH_GRATUITY_WITH_PERCENT As String = "3 - Preauth gratuity with percent"
    'Gratuity prompt is pre-auth with percent values and option to add/remove an amount with additional text on screen, this will generate a preauth transaction with gratuity
    Private Const PREAUTH_GRATUITY_WITH_PERCENT_AND_ADDITIONAL_TEXT As String = "5 – Preauth gratuity with percent and additional text"

#End Region

#End Region

#Region "Request Information Storage Fields"
    'INTERNAL USE : Operating Mode Info
    Private m_lOperatingMode As PRPARMS_OPERATINGMODE
    ''' <summary>
    ''' Until a value is loaded, String fields are Nothing rather than empty, Boolean fields are
    ''' False and numeric fields are 0. Code reading a field before the settings file is loaded sees
    ''' those defaults.
    ''' </summary>
    Private m_strMerchantID As String
    Private m_strClientID As String
    'Stand in mode
    Private m_bStandInCheck As Boolean
    'Autodcc mode, to set ‘DCC Loyalty Status’ to ‘Loyal’
    Private m_bAutomaticDcc As Boolean
    'Contactless vefunds
    Private m_bContactlessRefunds As Boolean
    'Data entries prompted for on the till
    Private m_lPromptOnTillBitmap As Integer

    'INTERNAL USE : Configuration file
    Private m_strConfigFileLocation As String
    Private m_strConfigFileName As String

    'INTERNAL USE : TCPIP Comms Info
    Private m_strIPAddress1 As String
    Private m_strIPAddress2 As String
    Private m_strIPAddress3 As String
    Private m_strIPAddress4 As String
    Private m_strIPAddress5 As String
    Private m_strIPAddress6 As String
    Private m_strIPAddress7 As String
    Private m_strIPAddress8 As String
    Private m_strIPAddress9 As String
    Private m_strIPAddress10 As String
    ''' <summary>
    ''' Port numbers are held as Integer, so 0 is the default when a port has not been set.
    ''' </summary>
    Private m_lPort1 As Integer
    Private m_lPort2 As Integer
    Private m_lPort3 As Integer
    Private m_lPort4 As Integer
    Private m_lPort5 As Integer
    Private m_lPort6 As Integer
    Private m_lPort7 As Integer
    Private m_lPort8 As Integer
    Private m_lPort9 As Integer
    Private m_lPort10 As Integer
    Private m_bBlockedSocket As Boolean

    'INTERNAL USE : Serial Comms Info
    Private m_iComPort As Short
    Private m_lBaudRate As Integer
    Private m_strParity As String
    Private m_iDatabits As Short
    ''' <summary>
    ''' The stop bit is held as Double so that a fractional setting such as 1.5 can be kept.
    ''' </summary>
    Private m_dStopBit As Double
    Private m_iFlowControl As Short
    Private m_lSerialPacketAttempts As Integer
    Private m_lSerialACKTimeout As Integer
    Private m_bSerialExpectDelayPackets As Boolean

    'INTERNAL USE : General Timeout Settings
    Private m_lConnectTimeout As Integer
    Private m_lConnectAttempts As Integer
    Private m_lPublicKeyTimeout As Integer
    Private m_lSessionKeyTimeout As Integer
    Private m_lLoginTimeout As Integer
    Private m_lLogoutTimeout As Integer
    Private m_lChangePasswordTimeout As Integer
    Private m_lArchiveTimeout As Integer
    Private m_lBatchTimeout As Integer
    Private m_lBatchEnquiryTimeout As Integer
    Private m_lCardEnquiryTimeout As Integer
    Private m_lDccEnquiryTimeout As Integer
    Private m_lFetchFileTimeout As Integer
    Private m_lGratuityTimeout As Integer
    Private m_lGenerateReportTimeout As Integer
    Private m_lReportRecordTimeout As Integer
    Private m_lAuthTransactionTimeout As Integer
    Private m_lSaveTransactionTimeout As Integer
    Private m_lCancelTransactionTimeout As Integer
    Private m_lPingTimeout As Integer
    Private m_lEndSessionTimeout As Integer
    Private m_lStartPayRouterTimeout As Integer
    Private m_lPreAuthInfoTimeout As Integer
    Private m_lReceiptInfoTimeout As Integer
    Private m_lPetrolProductEnquiryTimeout As Integer
    Private m_lPetrolPriceLookupTimeout As Integer
    Private m_lLimitsEnquiryTimeout As Integer
    Private m_lCardReaderStatusTimeout As Integer
    Private m_lConfirmTransTimeout As Integer
    Private m_lGiftCardAdminTimeout As Integer
    Private m_lTopupEnquiryTimeout As Integer
    Private m_lTopupAuthTimeout As Integer
    ''' <summary>
    ''' This timeout and the card token timeout below are Long (64-bit), unlike the Integer timeouts
    ''' around them. Copying either into an Integer can overflow unless its range is checked first.
    ''' </summary>
    Private m_lTfsTimeout As Long
    Private m_lCardTokenTimeout As Long
    Private m_lPaymentTimeout As Integer
    Private m_lBarcodeInterval As Integer
    Private m_terminalInstructionTimeOut As Integer

    'INTERNAL USE : Log File Settings
    Private m_strLogFilePath As String
    Private m_strLogFileName As String
    Private m_bLoggingEnabled As Boolean
    Private m_bLogPingPackets As Boolean
    Private m_bLogDelayPackets As Boolean
    Private m_bLogControlPackets As Boolean
    Private m_bLogProcessingPackets As Boolean
    Private m_bArchiveLogFile As Boolean
    'Specifies what to log.
    Private m_lLoggingBitmap As Integer
    Private m_bLogCardReaderStatusPackets As Boolean
    'Filter Errors Settings
    'Errors filtered will not prevent autoclient from being setup.
    'i.e Autoclient is configured as if no error had occured.
    Private m_bFilterErrors As Boolean
    Private m_strFilterErrorFilePath As String
    'If receipt info error codes stored on seperate file then this file will be populate with
    'seperated codes by separator defined in resrc_Acr
    Private m_strReceiptInfoErrorCodes As String

    'INTERNAL USE : Encryption Info
    Private m_lEncryptionType As PRPARMS_ENCRYPTION
    Private m_bMakeSecure As Boolean
    Private m_strEncryptionKeyFileLocation As String
    Private m_lDefaultRsaKeySize As Integer

    'INTERNAL USE : Autoclient Local Response Settings
    'End of Session processing - If false, will not notify
    Private m_bAutoResponseLogin As Boolean
    Private m_bAutoResponseLogout As Boolean
    Private m_bAutoResponseChangePassword As Boolean
    Private m_bAutoResponseEndSession As Boolean

    'INTERNAL USE : Autoclient Local Privileges
    'Forced to true when Operating Mode = LocalTransAsAU
    Private m_bLocalPrivMailOrder As Boolean
    Private m_bLocalPrivCustomerPresent As Boolean
    Private m_bLocalPrivECommerce As Boolean
    Private m_bLocalPrivContinuousOrder As Boolean
    Private m_bLocalPrivKeyEntry As Boolean
    Private m_bLocalPrivSwipeEntry As Boolean
    Private m_bLocalPrivDipEntry As Boolean
    Private m_bLocalPrivConfiguration As Boolean
    ''' <summary>
    ''' These privileges take a PRPARMS_LOCALPRIVILEGE value rather than a Boolean, so they can hold
    ''' more than an on/off state. Keep that type when reading or writing them.
    ''' </summary>
    Private m_lLocalPrivGratuity As PRPARMS_LOCALPRIVILEGE
    Private m_lLocalPrivReport As PRPARMS_LOCALPRIVILEGE
    Private m_bLocalPrivArchive As Boolean
    Private m_bLocalPrivBatch As Boolean
    Private m_lLocalPrivBatchEnquiry As PRPARMS_LOCALPRIVILEGE
    Private m_lLocalPrivSearchTransaction As PRPARMS_LOCALPRIVILEGE
    Private m_lLocalPrivCancelTransaction As PRPARMS_LOCALPRIVILEGE
    Private m_lLocalPrivEndSession As PRPARMS_LOCALPRIVILEGE
    Private m_lLocalPrivReceiptInfoLookup As PRPARMS_LOCALPRIVILEGE

    'INTERNAL USE : Report Information
    'Convert BCD date fields to Standard date fields (CCYYMMDD)
    'Convert ID's to verbose (BIN,CODE,NAME)
    Private m_bConvertReportDates As Boolean
    Private m_bConvertReportFieldsToVerbose As Boolean

    'INTERNAL USE :
    Private m_bInternalSmartManagerComms As Boolean
    Private m_strSmartManagerIPAddress As String
    Private m_lSmartManagerPortNo As Integer
    Private m_lSmartManagerGeneralTimeout As Integer
    Private m_lSmartManagerConnectionAttempts As Integer
    Private m_lSmartManagerConnectionTimeout As Integer
    Private m_lSmartManagerConnectionMode As PRPARMS_SMCONNECTIONMODE
    Private m_lSmartManagerReaderIndex As Integer
    Private m_bOfflineConfirmTransaction As Boolean
    Private m_bExternalSwipe As Boolean
    Private m_lE2EEMode As PRPARMS_E2EEMODE

    'INTERNAL USE : Status File
    Private m_strStatusFileLocation As String
    Private m_bWriteToStatusFile As Boolean

    'INTERNAL USE - Smartmanager offline mode config
    'Offline mode enabled or disabled flag
    Private m_bOfflineModeEnabled As Boolean
    'Offline config file location
    Private m_strOfflineConfigFileLocation As String
    'Trans file location
    Private m_strOfflineTransFileLocation As String
    'Backup trans file location
    Private m_strOfflineBackupTransFileLocation As String
    'Will save enquiry details per client as well as general
    Private m_bOfflineConfigFilePerClient As Boolean
    'Will encrypt offline trans file
    Private m_bOfflineEncryptTransFile As Boolean
    'This will ask the smartmanager user to dip or swipe card
    Private m_bOfflineAutoAskForChip As Boolean

    'INTERNAL USE :
    'Set to true if transactions are to be confirmed locally
    Private m_bLocalConfirmEnabled As Boolean

    'The location of confirm file
    '(This will only be relevant if the transactions are to be confirmed locally)
    Private m_strConfirmFileLocation As String
    Private m_strBackupConfirmFileLocation As String

    'If set to true, then declines (both Payrouter and Merchant) will be saved in confirm file
    Private m_bSaveConfirmsForDeclines As Boolean

    'If set to true, then referrals (both Payrouter and) will be saved in confirm file
    Private m_bSaveConfirmsForReferrals As Boolean

    'PayRouter will not settle any transactions
    Private m_bSettlementNotByPayRouter As Boolean

    'Smartmanager only - Ped serial number
    Private m_bStoreOfflineTxsOnPed As Boolean

    'This is to prevent sending notify packets whilst confirm processing.
    'as there is no point on sending notify when confirm has not finished (in case of tiny interval)
    Private m_bNotifyConfirm As Boolean

    'INTERNAL USE : Smartmanager comm config (this only applies to windows based xpi applications and servers)
    Private m_lSmartManagerOperatingMode As PRPARMS_OPERATINGMODE
    Private m_iSmartManagerComPort As Short
    Private m_lSmartManagerBaudRate As Integer
    Private m_strSmartManagerParity As String
    Private m_iSmartManagerDatabits As Short
    ''' <summary>
    ''' Like the serial stop bit above, this is a Double so that a fractional setting can be kept.
    ''' </summary>
    Private m_dSmartManagerStopBit As Double
    Private m_iSmartManagerFlowControl As Short

    'Smartmanager only: Check expiry of magstripe card dip and chip cards
    Private m_bOfflineCardEnquiry As Boolean

    'Long Timeout for LoadTransaction -> CardServerPacket -> TerminateServerPacket
    Private m_lTerminateServerTimeout As Integer

    'Protocol version to be configured to send to PayRouter
    Private m_lPrProtocolVersion As ProtocolVersion

    'Defines whether the configured Pr Protocol Version should be used even if 3.3+ is supported
    Private m_bUseConfiguredPRProtocolVersion As Boolean

    'Protocol version to be used to send to Smartmanager.
    'If set to 1.7, then PrClient will auto-detect what version Smartmanager is using
    'to communicate to PinPad and will set this accordingly.
    Private m_lSmProtocolVersion As ProtocolVersion
    'Indicates the max protocol version that Smartmanager supports.
    'This value differs from m_lSmProtocolVersion parameter if SM is started
    'with m_lSmProtocolVersion = AUTO (1.7)
    Private m_lMaxSmProtocolVersion As ProtocolVersion
    'Maximum allowed time interval for an EFT operation. This is basically a "send time-please wait-receive time"
    'maximum time. This is to be used to check that the Eftpos API overall is not frozen.
    'Furthermore, this global variable is configurable in place of a hard-coded value so that it can be set
    'to timeout more quickly in this maintained class (when used as a service for example).
    Private m_lMaxReadTimeout As Long

    'INTERNAL USE : Fuel processing
    Private m_strFuelConfigFileLocation As String
    Private m_bFuelProcessingEnabled As Boolean
    Private m_bIgnoreFuelChecks As Boolean
    Private m_lChipSwipeMode As Integer
    Private m_bServerSideFuelProcessing As Boolean

    Private m_lUpdateWindow As Integer
    Private m_lLastUpdateTime As Integer

    Private m_bPedBeep As Boolean

    Private m_bIncludeTwoByteHeader As Boolean

    Private m_strRemoveCardTransErrorMessage As String

    'Gratuity Parameters
    Private m_strGratuityPromptTypeOption As String
    Private m_strGratuityPromptTypePercentValues As String
    Private m_strGratuityAmount As String
    Private m_strGratuityPromptTypeAdditionalText As String
    Private m_strGratuityMaxAmount As String
    Private m_bGratuityRequestSent As Boolean

    Private m_bContactlessPreAuthAllowed As Boolean

    'Donation Parameters
    Private _donationRequestSent As Boolean
    ''' <summary>
    ''' Unlike the other timeouts, this value belongs to the donation prompt and is read from its
    ''' own key, DonationPromptTimeout.
    ''' </summary>
    Private _donationPromptTimeout As Integer
    Private _donationAccepted As Boolean

    Private m_bUseAuthPacketForFuel As Boolean
#End Region

#Region " Internal Functions "

    ''' <summary>
    ''' Tests one bit of m_lPromptOnTillBitmap for the requested entry type and returns True when
    ''' that bit is set. Each listed type owns one power of two: postcode 1, address digits 2,
    ''' mileage 4, expiry date 16, CV2 32, issue number 64, start date 128, supplementary ID 256,
    ''' vehicle code 512, driver code 1024, client reference 2048, additional info 4096, unencrypted
    ''' ID 8192, work order 16384. For example, a bitmap of 17 (16 + 1) means only expiry date and
    ''' postcode are prompted for on the till. A bitmap of 0 makes every type return False.
    ''' </summary>
    Friend Function IsDataEntryOnTill(ByVal lType As GETDATA_ENTRYPLACE) As Boolean

        Select Case lType
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_ADDRESSDIGITS
                ' The Case order does not follow the bit order, so check the bit value itself when
                ' adding or moving a case. Two types must never test the same bit.
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 2) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_MILEAGE
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 4) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_POSTCODE
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 1) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_CV2
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 32) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_EXPIRYDATE
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 16) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_ISSUENUMBER
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 64) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_STARTDATE
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 128) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_SUPPLEMENTARYID
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 256) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_VEHICLECODE
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 512) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_DRIVERCODE
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 1024) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_CLIENTREFERENCE
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 2048) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_ADDITIONALINFO
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 4096) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_UNENCRYPTEDID
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 8192) <> 0
            Case GETDATA_ENTRYPLACE.PROMPTONTILL_WORKORDER
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 16384) <> 0
            Case Else
                ' Any entry type without its own Case, including one added to GETDATA_ENTRYPLACE
                ' later, falls through to bit 8. A new type needs its own Case and an unused bit,
                ' or it will share the answer of whatever uses bit 8.
                IsDataEntryOnTill = (m_lPromptOnTillBitmap And 8) <> 0
        End Select

    End Function

#End Region

End Class
