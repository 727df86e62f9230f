' Holds the shared configuration vocabulary (folder and file names, enums, and display texts kept
' both as arrays and as constants) together with the routines that read, write and interpret the
' configuration XML. LoadGuardianConfig is the main path: it resolves a root folder from the drive
' argument and normalises boolean text through ProcessBoolean, saving the file again if anything
' changed. It then deserialises a GuardianConfig, rebuilds its folder locations from the root and
' attaches the matching tax-free provider read by LoadTaxfreeProviders. ProcessBoolean reports
' through the module-level _booleanValueUpdated flag, so that flag must be reset before each walk.
' GetOperatingMode compares saved setting strings with the constants here, so a text changed in an
' array must also change in its constant. LoadGuardianConfig, LoadGuardianServerTestConfig and
' WriteConfigFile return 0 on success and 1 otherwise, logging any exception they catch.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml.Serialization
Imports Zenvito.Library.Common.PSAErrors
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Encryption


''' <summary>
''' Module members are shared by the whole process and can be used unqualified by importing code;
''' the Public arrays are ordinary mutable fields, so any caller can replace their entries, unlike
''' the Const texts beside them.
''' </summary>
Public Module GuardianConfigConstants

#Region "Common Folder Constants"

    ''' <summary>
    ''' Joined to the resolved drive by LoadGuardianConfig to form the base folder; the subfolder
    ''' constants below are then appended to that base. Each folder constant ends in a backslash,
    ''' which ParsePath converts for the local machine, so a file name can follow directly, as
    ''' GuardianConfigName follows ConfigFolder.
    ''' </summary>
    Public Const SagePayFolder As String = "norsato\guardian\"
    Public Const ReportFolder As String = "reports\"
    Public Const ConfigFolder As String = "config\"
    Public Const LogFolder As String = "logfiles\"
    Public Const BinFolder As String = "bin\"
    Public Const ReceiptFolder As String = "receipts\"
    ''' <summary>
    ''' Read, and possibly rewritten, by LoadGuardianConfig under the base config folder, and
    ''' written by WriteConfigFile into ServerConfig.ConfigFileLocation, which the loader sets to
    ''' that same folder.
    ''' </summary>
    Public Const GuardianConfigName As String = "GuardianConfig.xml"
    ''' <summary>
    ''' Optional: when this file is absent, LoadGuardianConfig logs the fact and leaves the provider
    ''' details as they were deserialised.
    ''' </summary>
    Public Const TaxfreeProvidersConfigName As String = "TaxfreeProviders.xml"

    Public Const TaxfreeProductsFileName As String = "TaxfreeProducts.xml"

    Public Const TMSConfigName As String = "TmsConfig.xml"
    Public Const ZontalkClientConfigName As String = "ZontalkClient.xml"
    Public Const LanguagesConfigName As String = "MerchantLanguages.xml"

#End Region

#Region "Global Vars and Status Constants"

    ''' <summary>
    ''' Backing field of ConfigErrorInfo. WriteConfigFile passes it to Log when it catches an
    ''' exception, while the two loaders pass a fresh ErrorInfo instead, so only write failures go
    ''' through this shared instance.
    ''' </summary>
    Private _errorInfo As New Common.ErrorInfo

    ''' <summary>
    ''' Public Property ConfigErrorInfo Access and Update  (Read/Write)
    ''' </summary>
    Public Property ConfigErrorInfo() As Common.ErrorInfo
        Get
            ' READ Accessor
            Return _errorInfo
        End Get
        Set(ByVal value As Common.ErrorInfo)
            ' WRITE Accessor
            _errorInfo = value
        End Set
    End Property

#End Region

#Region "Supported Merchant Constants"

    ''' <summary>
    ''' Values are positional, EUR 0 and GBP 1, matching the first two entries of
    ''' AvailableCurrencies; the USD text in that array and in CURR_USD has no member here.
    ''' </summary>
    Public Enum MerchantsCurrency
        EUR = 0
        GBP = 1
    End Enum

    Public Enum InstallationType
        LIVE = 0
        TEST = 1
    End Enum

    ''' <summary>
    ''' Implicit values run 0 to 5 in declaration order, the same order as AvailableAcquirers and
    ''' the ACQ_ constants, so an index into that array equals the enum value; for example, Barclays
    ''' is 2 and is AvailableAcquirers(2).
    ''' </summary>
    Public Enum MerchantsAcquirer
        AIB
        Elavon
        Barclays
        Streamline
        Lloyds
        HSBC
    End Enum

    ''' <summary>
    ''' Values 0 to 6 follow the order of AvailableFuelTypes, so index and value coincide; for
    ''' example, Texaco is 3 and AvailableFuelTypes(3) is "Texaco".
    ''' </summary>
    Public Enum MerchantsFuelType
        Maxol = 0
        Topaz = 1
        DCI = 2
        Texaco = 3
        Morgan = 4
        Top = 5
        Arval = 6
    End Enum

    Public Structure FUELINFO
        Public fuelName As String
        Public zontalkAppPrefix As String
    End Structure

    Public Const CURR_EURO As String = "EUR"
    Public Const CURR_GBP As String = "GBP"
    Public Const CURR_USD As String = "USD"

    Public Const ACQ_AIB As String = "AIB"
    Public Const ACQ_ELAVON As String = "Elavon"
    Public Const ACQ_BARCLAYS As String = "Barclays"
    Public Const ACQ_STREAMLINE As String = "Streamline"
    Public Const ACQ_LLOYDS As String = "Lloyds"
    Public Const ACQ_HSBC As String = "HSBC"

    Public Const INSTALLTYPE_LIVE As String = "LIVE"
    Public Const INSTALLTYPE_TEST As String = "TEST"

    Public Const FUEL_MAXOL As String = "Maxol"
    Public Const FUEL_TOPAZ As String = "Topaz"
    Public Const FUEL_DCI As String = "DCI"
    Public Const FUEL_TEXACO As String = "Texaco"
    Public Const FUEL_MORGAN As String = "Morgan"
    Public Const FUEL_TOP As String = "Top"
    Public Const FUEL_ARVAL As String = "Arval"

    ''' <summary>
    ''' Arrays repeat their neighbouring constants as literals rather than referring to them, so
    ''' each text must be edited in both places to keep comparisons matching.
    ''' </summary>
    Public AvailableCurrencies() As String = {"EUR", "GBP", "USD"}
    Public AvailableAcquirers() As String = {"AIB", _
                                             "Elavon", _
                                             "Barclays", _
                                             "Streamline", _
                                             "Lloyds", _
                                             "HSBC"}
    Public AvailableInstallTypes() As String = {"LIVE", "TEST"}
    Public AvailableFuelTypes() As String = {"Maxol", _
                                             "Topaz", _
                                             "DCI", _
                                             "Texaco", _
                                             "Morgan", _
                                             "Top", _
                                             "Arval"}

#End Region


#Region "Operating Mode Constants"

    ''' <summary>
    ''' The numbering does not follow AvailableEposTypes: index 0 of that array is the RMS V2 text,
    ''' while TILLTYPE_NONRMS is 0, so an array index cannot be cast straight to this enum and the
    ''' EPOS_ strings have to be mapped by text.
    ''' </summary>
    Public Enum TILLTYPE
        TILLTYPE_NONRMS = 0
        TILLTYPE_RMSV2 = 1
        TILLTYPE_RMSv3 = 2
    End Enum

    ''' <summary>
    ''' The two texts are identical to SWIPE_TILL and SWIPE_EXTERNAL.
    ''' </summary>
    Public AvailableSwipeTypes() As String = {"Card is swiped on till", _
                                              "Card is swiped on chip and pin device"}

    Public AvailableEposTypes() As String = {"Till is a Microsoft Retail Management till (RMS V2)", _
                                             "Till is a Microsoft Retail Management till (RMS V3)", _
                                             "Till is not a Microsoft Retail Management till"}

    Public AvailableCardSplitTypes() As String = {"Card split tendering is controlled by EPOS application", _
                                                  "Card split tendering is controlled by Credit Card Add-in"}

    Public Const SWIPE_TILL As String = "Card is swiped on till"
    Public Const SWIPE_EXTERNAL As String = "Card is swiped on chip and pin device"
    Public Const EPOS_RMSV2 As String = "Till is a Microsoft Retail Management till (RMS V2)"
    Public Const EPOS_RMSV3 As String = "Till is a Microsoft Retail Management till (RMS V3)"
    Public Const EPOS_NONRMS As String = "Till is not a Microsoft Retail Management till"
    Public Const SPLIT_BYTILL As String = "Card split tendering is controlled by EPOS application"
    Public Const SPLIT_BYADDIN As String = "Card split tendering is controlled by Credit Card Add-in"

#End Region

#Region "Device Constants"

#Region "Supported device types"

    ''' <summary>
    ''' Five device texts in the same order as the DEVICE_ constants, which hold the identical
    ''' strings.
    ''' </summary>
    Public AvailableDeviceTypes() As String = {"VeriFone SC5000", _
                                               "VeriFone VX810", _
                                               "VeriFone VX820", _
                                               "Engage", _
                                               "Android"}


    Public Const DEVICE_SC5000 As String = "VeriFone SC5000"
    Public Const DEVICE_VX810 As String = "VeriFone VX810"
    Public Const DEVICE_VX820 As String = "VeriFone VX820"
    Public Const DEVICE_ENGAGE As String = "Engage"
    Public Const DEVICE_ANDROID As String = "Android"

#End Region

#End Region

#Region "Configuration Modes Constants"

    ''' <summary>
    ''' The configuration tool (019) writes DCC_NOT_ENABLED and DCC, so these names come first and
    ''' are the ones saved in GuardianConfig.xml. The rest are other callers' names for the same
    ''' values.
    ''' </summary>
    Public Enum DCCTYPE
        DCC_NOT_ENABLED = 0
        DCC = 1
        ''' <summary>
        ''' DCCTYPE_NODCC and DISABLED share 0 with DCC_NOT_ENABLED, and DCCTYPE_OFFERONTILL shares
        ''' 1 with DCC; DCCTYPE_OFFERONPED is the only member with a value of its own, 2.
        ''' </summary>
        DCCTYPE_NODCC = 0
        DCCTYPE_OFFERONTILL = 1
        DCCTYPE_OFFERONPED = 2
        DISABLED = 0
    End Enum

    ''' <summary>
    ''' Seven mode texts; GetOperatingMode tells apart only "Fully Integrated" and the two plain
    ''' semi modes (Serial and TCPIP), so the print-on-till and rendered-receipt variants all come
    ''' out of it as MODE_FULLYINTEGRATED.
    ''' </summary>
    Public AvailableConfigModes() As String = {"Fully Integrated", _
                                               "Semi Integrated (Serial)", _
                                               "Semi Integrated (TCPIP)", _
                                               "Semi Integrated (Serial) (Print on Till)", _
                                               "Semi Integrated (TCPIP) (Print on Till)", _
                                               "Semi Integrated (Serial) (Rendered Receipts)", _
                                               "Semi Integrated (TCPIP) (Rendered Receipts)"}
    Public AvailableConfirmationModes() As String = {"Transaction confirmation/receipt printing on terminal", _
                                                     "Transaction confirmation/receipt printing on till"}
    Public AvailableReceiptInfos() As String = {"No receipt information lookup", _
                                                "Receipt information lookup after every transaction", _
                                                "Receipt information lookup after dcc transaction"}
    ''' <summary>
    ''' Texts match the DCCTYPE_ String constants below, whose order (no DCC, front-end, device)
    ''' follows the DCCTYPE values 0, 1 and 2.
    ''' </summary>
    Public AvailableDCCTypes() As String = {"No DCC Offered", _
                                            "Rate is offered on the Guardian front-end", _
                                            "Rate is offered on the attached chip&pin device"}


    Public Const CFGMODE_FULLYINTEGRATED As String = "Fully Integrated"
    Public Const CFGMODE_SEMIINTEGRATED As String = "Semi Integrated (Serial)"
    Public Const CFGMODE_SEMI_TCPIP As String = "Semi Integrated (TCPIP)"
    Public Const CFGMODE_SEMI_TCPIP_PRINT_ON_TILL As String = "Semi Integrated (TCPIP) (Print on Till)"
    Public Const CFGMODE_SEMI_TCPIP_RENDERED_RECEIPT As String = "Semi Integrated (TCPIP) (Rendered Receipts)"
    Public Const CFGMODE_SEMI_SERIAL_PRINT_ON_TILL As String = "Semi Integrated (Serial) (Print on Till)"
    Public Const CFGMODE_SEMI_SERIAL_RENDERED_RECEIPT As String = "Semi Integrated (Serial) (Rendered Receipts)"

    Public Const SEMIMODE_CONFIRMONTERMINAL As String = "Transaction confirmation/receipt printing on terminal"
    Public Const SEMIMODE_CONFIRMONTILL As String = "Transaction confirmation/receipt printing on till"

    Public Const RECEIPTINFO_NEVER As String = "No receipt information lookup"
    Public Const RECEIPTINFO_AFTERALLTRANS As String = "Receipt information lookup after every transaction"
    Public Const RECEIPTINFO_AFTERDCCTRANS As String = "Receipt information lookup after dcc transaction"

    ''' <summary>
    ''' These names clash with DCCTYPE enum members, but VB enum members need qualification, so
    ''' inside this module an unqualified DCCTYPE_NODCC is this String and the enum member must be
    ''' written DCCTYPE.DCCTYPE_NODCC.
    ''' </summary>
    Public Const DCCTYPE_NODCC As String = "No DCC Offered"
    Public Const DCCTYPE_ONTILL As String = "Rate is offered on the Guardian front-end"
    Public Const DCCTYPE_ONPED As String = "Rate is offered on the attached chip&pin device"


#End Region

#Region "Transaction Result to response constants"

    ''' <summary>
    ''' Each value is a distinct power of two, from 2 to 64, so results can be combined with Or and
    ''' tested with And; for example, 2 Or 16 gives 18, which carries both the merchant-authorised
    ''' and the customer-authorised bits.
    ''' </summary>
    Public Const PR_MERCHANTAUTHORISED As Integer = 2
    Public Const PR_MERCHANTDECLINED As Integer = 4
    Public Const PR_MERCHANTCANCELLED As Integer = 8
    Public Const PR_CUSTOMERAUTHORISED As Integer = 16
    Public Const PR_CUSTOMERDECLINED As Integer = 32
    Public Const PR_CUSTOMERCANCELLED As Integer = 64

#End Region

#Region "Printer Related Constants"

    ''' <summary>
    ''' Implicit values 0, 1 and 2 follow the order of AvailablePrinterTypes (Windows, OPOS, direct
    ''' serial), so an index into that array equals the enum value.
    ''' </summary>
    Public Enum PrinterTypes
        Windows
        OPOS
        Direct
    End Enum

    Public AvailablePrinterTypes() As String = {"Windows Printer", _
                                                "OPOS Printer", _
                                                "Print Direct Serial"}

    Public Const PRINTER_TYPE_OPOS As String = "OPOS Printer"
    Public Const PRINTER_TYPE_WINDOWS As String = "Windows Printer"
    Public Const PRINTER_TYPE_DIRECT As String = "Print Direct Serial"
#End Region

#Region "Comms Protocol constants "

    ''' <summary>
    ''' Being a Structure, a CONNINFO assigned to another variable is copied, so changing the copy
    ''' does not touch the original.
    ''' </summary>
    Public Structure CONNINFO
        Public bTestMode As Boolean
        Public strName As String
        Public strIpaddress1 As String
        Public strIpAddress2 As String
        Public strIpAddress3 As String
        Public lPortNo1 As Integer
        Public lPortNo2 As Integer
        Public lPortNo3 As Integer
    End Structure

    ''' <summary>
    ''' HARDWARE shares 1 with CONNECTIONINFO_FC_RTSCTS and XONXOFF shares 3 with
    ''' CONNECTIONINFO_FC_XONXOFF, while DTR/DSR (2) has no short name. CommsFlowControl below
    ''' numbers Xon/Xoff 1 and hardware 2, so a value cannot be cast from one enum to the other.
    ''' </summary>
    Public Enum CONNECTIONINFO_FLOWCONTROL
        NONE_ = 0
        HARDWARE = 1
        XONXOFF = 3
        CONNECTIONINFO_FC_NONE = 0
        CONNECTIONINFO_FC_RTSCTS = 1
        CONNECTIONINFO_FC_DTRDSR = 2
        CONNECTIONINFO_FC_XONXOFF = 3
        CI_FC_NONE = CONNECTIONINFO_FC_NONE
        CI_FC_RTS_CTS = CONNECTIONINFO_FC_RTSCTS
        CI_FC_XON_XOFF = CONNECTIONINFO_FC_XONXOFF
    End Enum

    Public Enum CommsFlowControl
        COMMS_FLOWCONTROLID_NONE = 0
        COMMS_FLOWCONTROLID_XONXOFF = 1
        COMMS_FLOWCONTROLID_HARDWARE = 2
    End Enum

    ''' <summary>
    ''' Ten rates in ascending order, each equal to one of the COMMS_BAUD_ constants.
    ''' </summary>
    Public AvailableCommsBaudRates() As Integer = {110, _
                                                   300, _
                                                   1200, _
                                                   2400, _
                                                   4800, _
                                                   9600, _
                                                   19200, _
                                                   38400, _
                                                   57600, _
                                                   115200}
    'Preset Baud rates
    Public Const COMMS_BAUD_110 As Integer = 110
    Public Const COMMS_BAUD_300 As Integer = 300
    Public Const COMMS_BAUD_1200 As Integer = 1200
    Public Const COMMS_BAUD_2400 As Integer = 2400
    Public Const COMMS_BAUD_4800 As Integer = 4800
    Public Const COMMS_BAUD_9600 As Integer = 9600
    Public Const COMMS_BAUD_19200 As Integer = 19200
    Public Const COMMS_BAUD_38400 As Integer = 38400
    Public Const COMMS_BAUD_57600 As Integer = 57600
    Public Const COMMS_BAUD_115200 As Integer = 115200

    Public AvailableCommsParity() As String = {"EVEN", _
                                               "ODD", _
                                               "NONE", _
                                               "SPACE", _
                                               "MARK"}
    'Preset Parity Types
    Public Const COMMS_PARITY_EVEN As String = "EVEN"
    Public Const COMMS_PARITY_ODD As String = "ODD"
    Public Const COMMS_PARITY_NONE As String = "NONE"
    Public Const COMMS_PARITY_SPACE As String = "SPACE"
    Public Const COMMS_PARITY_MARK As String = "MARK"

    Public AvailableCommsDatabits() As Integer = {5, 6, 7, 8}
    'Preset Databit Types
    Public Const COMMS_DATABIT_5 As Integer = 5
    Public Const COMMS_DATABIT_6 As Integer = 6
    Public Const COMMS_DATABIT_7 As Integer = 7
    Public Const COMMS_DATABIT_8 As Integer = 8

    ''' <summary>
    ''' Stop bits are kept as strings because "1.5" is not an Integer value, unlike the baud rates
    ''' and data bits.
    ''' </summary>
    Public AvailableCommsStopbit() As String = {"1", "1.5", "2"}
    'Preset Stopbit Types
    Public Const COMMS_STOPBIT_1 As String = "1"
    Public Const COMMS_STOPBIT_15 As String = "1.5"
    Public Const COMMS_STOPBIT_2 As String = "2"

    ''' <summary>
    ''' This order (Xon/Xoff, Hardware, None) follows neither CommsFlowControl (None 0, Xon/Xoff 1,
    ''' Hardware 2) nor CONNECTIONINFO_FLOWCONTROL, so an index here is not an enum value; for
    ''' example, index 0 is Xon/Xoff, but value 0 is None in both enums.
    ''' </summary>
    Public AvailableCommsFlowcontrol() As String = {"Xon/Xoff", "Hardware", "None"}
    'Preset Flowcontrol Types
    Public Const COMMS_FLOWCONTROL_XONXOFF As String = "Xon/Xoff"
    Public Const COMMS_FLOWCONTROL_HARDWARE As String = "Hardware"
    Public Const COMMS_FLOWCONTROL_NONE As String = "None"

    'Preset Com Port Name
    Public Const COMMS_PORTNO As String = "COM"

    Public AvailableRMSPrinters() As String = {"1", "2"}

    Public Const RMS_PRINTER_1 As String = "1"
    Public Const RMS_PRINTER_2 As String = "2"
#End Region

#Region "Window Size & Position Constants"

    ''' <summary>
    ''' Values 0 to 5 follow the order of AvailableStartupPositions, from centred through the four
    ''' corners to entered values, so index and value coincide; the later names only share values
    ''' with earlier members and add no new value.
    ''' </summary>
    Public Enum StartupPositioning
        POS_ID_CENTREOWNER = 0
        POS_ID_TOPLEFT = 1
        POS_ID_TOPRIGHT = 2
        POS_ID_BOTTOMLEFT = 3
        POS_ID_BOTTOMRIGHT = 4
        POS_ID_SETVALUE = 5
        ' Aliases used by 030's keypad window.
        Manual = POS_ID_SETVALUE
        Top_Left_Screen_Position = POS_ID_TOPLEFT
        Top_Right_Screen_Position = POS_ID_TOPRIGHT
        Bottom_Left_Screen_Position = POS_ID_BOTTOMLEFT
        Bottom_Right_Screen_Position = POS_ID_BOTTOMRIGHT
    End Enum

    ''' <summary>
    ''' The three display-mode texts follow the DISPLAYMODE enum order, Standard 0, Compact 1 and
    ''' entered values 2; the width and height arrays each pair a screen-size choice with an entered
    ''' value.
    ''' </summary>
    Public AvailableDisplayModes() As String = {"Standard", "Compact", "Specify width and height twip values"}
    Public AvailableWidthSettings() As String = {"Screen width", "Enter width"}
    Public AvailableHeightSettings() As String = {"Screen height", "Enter height"}
    Public AvailableStartupPositions() As String = {"Centered on screen", "Top left of screen", "Top right of screen", "Bottom left of screen", "Bottom right of screen", "Enter left and top twip values"}
    Public Const DISPLAYMODE_STR_STANDARD As String = "Standard"
    Public Const DISPLAYMODE_STR_COMPACT As String = "Compact"
    Public Const DISPLAYMODE_STR_ENTERVALUES As String = "Specify width and height twip values"
    Public Const ADDINSIZE_STR_SCREENWIDTH As String = "Screen width"
    Public Const ADDINSIZE_STR_SCREENHEIGHT As String = "Screen height"
    Public Const ADDINSIZE_STR_ENTERWIDTH As String = "Enter width"
    Public Const ADDINSIZE_STR_ENTERHEIGHT As String = "Enter height"
    Public Const POS_STR_CENTREOWNER As String = "Centered on screen"
    Public Const POS_STR_TOPLEFT As String = "Top left of screen"
    Public Const POS_STR_TOPRIGHT As String = "Top right of screen"
    Public Const POS_STR_BOTTOMLEFT As String = "Bottom left of screen"
    Public Const POS_STR_BOTTOMRIGHT As String = "Bottom right of screen"
    Public Const POS_STR_SETVALUE As String = "Enter left and top twip values"

#End Region

#Region "Background Image Related Constants"
    ''' <summary>
    ''' Implicit values 0, 1 and 2 follow the order of AvailableBackgroundType (gradient, solid,
    ''' image).
    ''' </summary>
    Public Enum BackgroundType
        BackgroundGradient
        BackgroundSolid
        BackgroundImage
    End Enum

    Public AvailableBackgroundType() As String = {"Linear GradientBrush background", "Solid Brush background", "Image as background"}

    Public Const Background_Gradient As String = "Linear GradientBrush background"
    Public Const Background_Solid As String = "Solid Brush background"
    Public Const Background_Image As String = "Image as background"
#End Region

#Region "Barcode Types"

    ''' <summary>
    ''' The values match the printer's BarcodeType (008), which the client assigns them to.
    ''' </summary>
    Public Enum BarcodeType
        GlobalBlue = 0
        Others = 1
        CODE128 = 2
    End Enum

#End Region

#Region "TMS Call Related Constants"

    ''' <summary>
    ''' Numbering starts at 1, so AvailableTMSTimes index i corresponds to value i + 1; for example,
    ''' "1AM - 3AM" at index 1 is oneToThree, 2. No member is 0, so a default-initialised variable
    ''' of this type holds no named value.
    ''' </summary>
    Public Enum TMSCallTimes
        elevenToOne = 1
        oneToThree = 2
        threeToFive = 3
    End Enum

    ''' <summary>
    ''' None (0) has no text in AvailableTMSCallTypes, so array index i maps to value i + 1; for
    ''' example, index 2, the IFSF text, is IFSFService, 3. SchedulesCall is a second name for
    ''' Scheduled.
    ''' </summary>
    Public Enum TMSCallTypes
        None = 0
        Scheduled = 1
        AfterFist = 2
        IFSFService = 3
        SchedulesCall = Scheduled
    End Enum

    Public AvailableTMSCallTypes() As String = {"Scheduled TMS call as Windows Task", "Perform TMS call after first transaction of the day", "Allow IFSF service to perfom TMS call"}
    Public AvailableTMSTimes() As String = {"11PM - 1AM", "1AM - 3AM", "3AM - 5AM"}
    Public Const TMSCallDaily As String = "Scheduled TMS call as Windows Task"
    Public Const TMSCallAfterFirst As String = "Perform TMS call after first transaction of the day"
    Public Const TMSCallIFSF As String = "Allow IFSF service to perfom TMS call"

    Public Const TMSTime11 As String = "11PM - 1AM"
    Public Const TMSTime1 As String = "1AM - 3AM"
    Public Const TMSTime3 As String = "3AM - 5AM"

#End Region

#Region "Referral Constants"

    ''' <summary>
    ''' Only three values exist, 0 to 2, in the same order as AvailableReferralTypes; every later
    ''' name is an alias of one of them.
    ''' </summary>
    Public Enum ReferralHandling
        ON_GUARDIAN_FRONTEND = 0
        ON_PED = 1
        ON_AUTODECLINE_AUTOREFERRED = 2
        GuardianFrontEnd = 0
        Ped = 1
        AutoDecline = 2
        REFERRAL_PED_AUTOMATIC = Ped
        REFERRALHANDLING_ENABLEPEDREFERRAL = Ped
        REFERRAL_AUTO_DECLINE = AutoDecline
        REFERRALHANDLING_AUTODECLINE = AutoDecline
    End Enum

    Public AvailableReferralTypes() As String = {"Referral handling on Guardian Front End", "Referral handling on PED", "Auto Decline Auto referred Transactions"}
    Public Const REFERRAL_GUARDIAN As String = "Referral handling on Guardian Front End"
    Public Const REFERRAL_PED As String = "Referral handling on PED"
    Public Const REFERRAL_AUTODECLINE As String = "Auto Decline Auto referred Transactions"

#End Region
#Region "Integration Type Constants"

    ''' <summary>
    ''' OPI and OPIM name the IFSF link with OPI framing, CloudHosted the in-process (Direct) one.
    ''' Ecomm, NoCard and ApiSingleTransaction have no setting of their own, and iType_Counter comes
    ''' after every type: NonGuiTransaction sets it so that no type-specific branch runs.
    ''' </summary>
    Public Enum IntegrationType
        ''' <summary>
        ''' Implicit values run from IFSF 0 to iType_Counter 7. The aliases take the value of the
        ''' member they name and do not continue the count, so OPI, OPIM and FullyIntegrated are all
        ''' 1 and CloudHosted is 2.
        ''' </summary>
        IFSF
        IFSFOPI
        Direct
        OracleOPI
        Ecomm
        NoCard
        ApiSingleTransaction
        iType_Counter
        OPI = IFSFOPI
        OPIM = IFSFOPI
        FullyIntegrated = IFSFOPI
        CloudHosted = Direct
    End Enum


    ''' <summary>
    ''' The four texts follow the first four IntegrationType members, so indexes 0 to 3 equal the
    ''' enum values, for example "Direct" at index 2 and Direct equal to 2.
    ''' </summary>
    Public AvailableIntegrationTypes() As String = {"IFSF", "IFSF - OPI", "Direct", "Oracle OPI"}
    Public Const INTEGRATION_IFSF As String = "IFSF"
    Public Const INTEGRATION_IFSFOPI As String = "IFSF - OPI"
    Public Const INTEGRATION_DIRECT As String = "Direct"
    Public Const INTEGRATION_ORACLE As String = "Oracle OPI"

#End Region

#Region " Ped Communication Types "

    ''' <summary>
    ''' Two PED link texts, identical to PEDCOMMSTYPE_SERIALUSB and PEDCOMMSTYPE_IP.
    ''' </summary>
    Public AvailablePedCommunicationTypes() As String = {"Serial/Usb", "IP"}

    Public Const PEDCOMMSTYPE_SERIALUSB As String = "Serial/Usb"
    Public Const PEDCOMMSTYPE_IP As String = "IP"


#End Region


#Region "Cashback Types"

    ''' <summary>
    ''' The names 019 writes come first. ENQUEUE and TRANSACTIONENTRY take the amount with decimals,
    ''' ZENVITO and FRONTOFFICEENTRY in cent/pence without a separator; FRONTOFFICEENTRY_SUPPRESSED
    ''' (cashback already taken on the split tender screen) prompts for none, and WITHCARD has the
    ''' card terminal take the amount.
    ''' </summary>
    Public Enum CASHBACKENTRY
        ''' <summary>
        ''' Three naming schemes over four values, 0 to 3. Value 3 (FIXED_NO_CENT,
        ''' CBENTRY_WHOLEEUROONLY) has no further alias, and ENQUEUE, TRANSACTIONENTRY and WITHCARD
        ''' all equal 2.
        ''' </summary>
        NOT_ENABLED = 0
        FREEENTRY_EXCLUDE_CENT = 1
        FREEENTRY_INCLUDE_CENT = 2
        FIXED_NO_CENT = 3
        CBENTRY_NOTENABLED = 0
        CBENTRY_NODECIMALPOINTWITHCENT = 1
        CBENTRY_DECIMALPOINT = 2
        CBENTRY_WHOLEEUROONLY = 3
        DISABLED = CBENTRY_NOTENABLED
        FRONTOFFICEENTRY_SUPPRESSED = CBENTRY_NOTENABLED
        ZENVITO = CBENTRY_NODECIMALPOINTWITHCENT
        FRONTOFFICEENTRY = CBENTRY_NODECIMALPOINTWITHCENT
        ENQUEUE = CBENTRY_DECIMALPOINT
        TRANSACTIONENTRY = CBENTRY_DECIMALPOINT
        WITHCARD = CBENTRY_DECIMALPOINT
    End Enum

    ''' <summary>
    ''' Two values: 0 for the till and 1 for the terminal; TERMINAL is another name for 1.
    ''' </summary>
    Public Enum CASHBACKPROMPT
        CBPROMPT_TILL = 0
        CBPROMPT_TERMINAL = 1
        TERMINAL = CBPROMPT_TERMINAL
    End Enum

    Public Const CASHBACKTYPE_DISABLED As String = "Cashback not enabled"
    Public Const CASHBACKTYPE_AMOUNTWITHCENTANDDECIMALPOINT As String = "Enter amount (including cent/pence) and display decimal separator"
    Public Const CASHBACKTYPE_AMOUNTWITHCENTANDNODECIMALPOINT As String = "Enter amount (including cent/pence) and do not display decimal separator"
    Public Const CASHBACKTYPE_AMOUNTNOCENT As String = "Enter amount in whole euros/pounds with no cent/pence entry"

    ''' <summary>
    ''' Array positions 1 and 2 are swapped relative to CASHBACKENTRY: index 1 is the
    ''' decimal-separator text, but CBENTRY_DECIMALPOINT is 2, and index 2 is the no-separator text,
    ''' but CBENTRY_NODECIMALPOINTWITHCENT is 1. Indexes 0 and 3 do line up.
    ''' </summary>
    Public AvailableCashBackTypes() As String = {"Cashback not enabled", _
                                                 "Enter amount (including cent/pence) and display decimal separator", _
                                                 "Enter amount (including cent/pence) and do not display decimal separator", _
                                                 "Enter amount in whole euros/pounds with no cent/pence entry"}

    ''' <summary>
    ''' Implicit numbering after TONE gives PULSE 1 and ISDN 2.
    ''' </summary>
    Public Enum COMMS_DIALTYPEID
        TONE = 0
        PULSE
        ISDN
    End Enum

    ''' <summary>
    ''' Values 0, 1 and 2 follow AvailableDisplayModes (Standard, Compact, entered values), and the
    ''' two aliases reuse 0 and 2.
    ''' </summary>
    Public Enum DISPLAYMODE
        DISPLAYMODE_STANDARD
        DISPLAYMODE_COMPACT
        DISPLAYMODE_ENTEREDVALUES
        ' Aliases used by 030's keypad window: the fixed-size window and the add-in of entered size.
        FullScreen = DISPLAYMODE_STANDARD
        AddIn = DISPLAYMODE_ENTEREDVALUES
    End Enum

#End Region

#Region "Gratuity Text Constants"

    ''' <summary>
    ''' The empty text is the first entry of GRATUITY_PROMPT_TYPES. The last constant uses a
    ''' different dash character from the others, so comparisons should go through the constant
    ''' rather than retyped text.
    ''' </summary>
    Public Const BLANK_PREAUTH_GRATUITY As String = ""
    Public Const STANDARD_PREAUTH_GRATUITY As String = "1 - Standard preauth gratuity"
    Public Const PREAUTH_GRATUITY_WITH_PERCENT As String = "3 - Preauth gratuity with percent"
    Public Const PREAUTH_GRATUITY_WITH_PERCENT_AND_ADDITIONAL_TEXT As String = "5 – Preauth gratuity with percent and additional text"

    Public GRATUITY_PROMPT_TYPES() As String = { _
                                            BLANK_PREAUTH_GRATUITY, _
                                            STANDARD_PREAUTH_GRATUITY, _
                                            PREAUTH_GRATUITY_WITH_PERCENT, _
                                            PREAUTH_GRATUITY_WITH_PERCENT_AND_ADDITIONAL_TEXT}

#End Region

#Region "Ecomm Integration "

    ''' <summary>
    ''' DIRECT and ECOMM_DIRECT are both 0, PI and ECOMM_PI are both 1, and ECOMM_INTEGRATION_TYPES
    ''' lists the texts in that same order.
    ''' </summary>
    Public Enum ECOMMINTEGRATIONMODE
        DIRECT = 0
        PI = 1
        ECOMM_DIRECT = 0
        ECOMM_PI = 1
    End Enum

    Public Const ECOMM_DIRECT As String = "Direct"
    Public Const ECOMM_PI As String = "Pi"
    ''' <summary>
    ''' Unlike the other arrays, this one is built from the constants themselves, so its texts stay
    ''' in step with them.
    ''' </summary>
    Public ECOMM_INTEGRATION_TYPES() As String = {ECOMM_DIRECT, ECOMM_PI}

#End Region

#Region "Config Mode Constants"

    ''' <summary>
    ''' Type of Operating type
    ''' </summary>
    Public Enum OPERATINGMODE
        ''' <summary>
        ''' Implicit values 0 to 4; MODE_FULLYINTEGRATED, being 0, is also the starting value and
        ''' the fallback of GetOperatingMode.
        ''' </summary>
        MODE_FULLYINTEGRATED
        MODE_SEMICONFIRMONTERMINAL
        MODE_SEMICONFIRMBYTILL_NORECEIPTINFO
        MODE_SEMICONFIRMBYTILL_RECEIPTINFOALLTRANS
        MODE_SEMICONFIRMBYTILL_RECEIPTINFODCCTRANS
    End Enum

#End Region

#Region "Uilities"

    ''' <summary>
    ''' Loads the Guardian configuration from config file
    ''' </summary>
    Public Function LoadGuardianConfig(ByRef guardianConfig As GuardianConfig, Optional ByRef driveLetter As String = "") As Integer

        ' The result starts at 1 and is set to 0 only after every step has succeeded, so any
        ' exception caught below leaves 1.
        Dim i As Integer = 1
        Dim e As Object
        Dim m_DriveLetter As String
        Dim m_GuardianBasePath As String
        Dim m_GuardianConfig As String
        Dim taxfreeProvidersFile As String
        Dim m_TaxfreeProviders As TaxfreeProviders

        Try

            m_DriveLetter = ""
            m_GuardianBasePath = ""
            m_GuardianConfig = ""
            taxfreeProvidersFile = ""
            m_TaxfreeProviders = Nothing

            ' Used only for the existence check on the tax-free providers file.
            Dim fs = New Common.FileSystem

            ' A blank or Nothing drive falls back to "C:\". Text without a colon keeps only its
            ' first character, so "D" and "DATA" both become "D:". Text that has a colon, or a
            ' folder rooted on this machine (e.g. /srv/guardian), is used whole.
            If driveLetter = "" Then
                'assumes to be C Drive
                m_DriveLetter = "C:\"
            Else
                If Not (driveLetter.Contains(":")) AndAlso Not IO.Path.IsPathRooted(driveLetter) Then
                    m_DriveLetter = Left(driveLetter, 1) & ":"
                Else
                    m_DriveLetter = driveLetter

                End If
                m_DriveLetter = Common.FileSystem.ParsePath(m_DriveLetter)
            End If
            ' Where paths have no drive letters, a drive such as C:\ is the folder of that name in
            ' the working folder; made full, so that file and URI loads find the same place.
            m_DriveLetter = IO.Path.GetFullPath(Common.FileSystem.ParsePath(m_DriveLetter))


            ' The full root goes back to the caller through the ByRef argument, so a blank drive
            ' argument comes back as the full path of C:\ and can be reused on later calls.
            driveLetter = m_DriveLetter

            'set guardian path
            m_GuardianBasePath = Common.TextUtils.Concatenate(m_DriveLetter, Common.FileSystem.ParsePath(SagePayFolder))
            'set the guardian XML config path
            m_GuardianConfig = Common.TextUtils.Concatenate(Common.FileSystem.ParsePath(m_GuardianBasePath), Common.FileSystem.ParsePath(ConfigFolder), GuardianConfigName)

            Dim xDoc As XDocument
            ' Throws if the file is missing or is not well-formed XML; the Catch below then
            ' returns 1, and the caller's guardianConfig has not yet been touched.
            xDoc = XDocument.Load(m_GuardianConfig)

            'update boolean values to align them to corespond to type boolean
            _booleanValueUpdated = False
            ' Lower-casing the exact spellings True, TRUE, False and FALSE is needed because
            ' XmlSerializer reads Boolean fields as XML Schema booleans, which accept only "true",
            ' "false", "1" and "0".
            ProcessBoolean(xDoc.Root)
            If _booleanValueUpdated Then
                Call Log(Common.ApplicationLog.LogFileSeverity.Information, "About to update configuration file to align boolean fields correctly")
                ' The corrected document is saved before deserialisation, so the file on disk is
                ' fixed even if the later steps fail.
                xDoc.Save(m_GuardianConfig)
                Call Log(Common.ApplicationLog.LogFileSeverity.Information, "Boolean fields in configuration file successfully aligned")
            End If

            'load the config
            Dim m_ConfigFileReader As StreamReader
            ' Opens the file just saved, so deserialisation sees the normalised boolean values.
            m_ConfigFileReader = New StreamReader(m_GuardianConfig)
            Try
                Dim m_XmlSerializer As New XmlSerializer(GetType(GuardianConfig))
                ' Throws InvalidOperationException when the XML does not fit GuardianConfig; the
                ' inner Finally still releases the file before the outer Catch runs.
                e = m_XmlSerializer.Deserialize(m_ConfigFileReader)
            Finally
                m_ConfigFileReader.Dispose()
            End Try

            'get the GuardianConfig object
            guardianConfig = New GuardianConfig
            ' The New instance is replaced at once by the deserialised object, so only the cast
            ' result reaches the caller.
            guardianConfig = CType(e, GuardianConfig)

            'set server locations relevant to drive letter
            guardianConfig.ClientConfig.LogFileLocation = Common.TextUtils.Concatenate(m_GuardianBasePath, LogFolder)
            ' These locations, like the client log location above, are always rebuilt from the
            ' drive and base folder, so the values the XML holds for them are dropped on load.
            ' XsdLocation is the only path here kept from the file, and it only gains a trailing
            ' separator.
            guardianConfig.ServerConfig.ConfigFileLocation = Common.TextUtils.Concatenate(m_GuardianBasePath, ConfigFolder)
            guardianConfig.ServerConfig.LogFileLocation = Common.TextUtils.Concatenate(m_GuardianBasePath, LogFolder)
            guardianConfig.ServerConfig.ReceiptFileLocation = Common.TextUtils.Concatenate(m_GuardianBasePath, ReceiptFolder)
            guardianConfig.ServerConfig.ReportLocation = Common.TextUtils.Concatenate(m_GuardianBasePath, ReportFolder)

            ' Each folder ends in this machine's path separator (FileSystem.ParsePath turns "\"
            ' into it). An XsdLocation absent from the file stays empty.
            guardianConfig.ServerConfig.LogFileLocation = Common.FileSystem.ParsePath(guardianConfig.ServerConfig.LogFileLocation)
            guardianConfig.ServerConfig.XsdLocation = Common.FileSystem.ParsePath(guardianConfig.ServerConfig.XsdLocation)
            guardianConfig.ServerConfig.ConfigFileLocation = Common.FileSystem.ParsePath(guardianConfig.ServerConfig.ConfigFileLocation)
            guardianConfig.ServerConfig.ReceiptFileLocation = Common.FileSystem.ParsePath(guardianConfig.ServerConfig.ReceiptFileLocation)
            guardianConfig.ServerConfig.ReportLocation = Common.FileSystem.ParsePath(guardianConfig.ServerConfig.ReportLocation)
            guardianConfig.ClientConfig.LogFileLocation = Common.FileSystem.ParsePath(guardianConfig.ClientConfig.LogFileLocation)
            guardianConfig.ClientConfig.XsdLocation = Common.FileSystem.ParsePath(guardianConfig.ClientConfig.XsdLocation)


            'now tidy up
            m_ConfigFileReader.Dispose()
            m_ConfigFileReader = Nothing

            'set the TaxfreeProviders Config
            taxfreeProvidersFile = Common.TextUtils.Concatenate(Common.FileSystem.ParsePath(m_GuardianBasePath), Common.FileSystem.ParsePath(ConfigFolder), TaxfreeProvidersConfigName)

            'use the provider that has already been selected, if it is in the file

            If fs.DoesFileExist(taxfreeProvidersFile) Then
                ' An error inside LoadTaxfreeProviders reaches the outer Catch after
                ' guardianConfig has already been assigned, so the caller can hold a loaded config
                ' while the result is 1.
                m_TaxfreeProviders = LoadTaxfreeProviders(taxfreeProvidersFile)
                For providerIndex As Integer = 0 To m_TaxfreeProviders.Providers.Count - 1
                    ' A blank TaxfreeProvider setting is compared as 0, and the first provider
                    ' with an equal ProviderID wins; for example, "3" selects the provider whose
                    ' ProviderID is 3. With no match, TaxFreeProviderDetails keeps the value from
                    ' the XML.
                    If m_TaxfreeProviders.Providers(providerIndex).ProviderID = CInt(IIf(guardianConfig.ServerConfig.TaxfreeProvider = "", 0, guardianConfig.ServerConfig.TaxfreeProvider)) Then
                        guardianConfig.CommonConfig.TaxFreeProviderDetails = m_TaxfreeProviders.Providers(providerIndex)
                        Exit For
                    End If
                Next
            Else
                Call Log(Common.ApplicationLog.LogFileSeverity.Information, taxfreeProvidersFile & " does not exist - No Taxfree Providers information has been loaded")
            End If


            'tada, we have a config loaded
            i = 0
        Catch ex As Exception
            ' Logged with a fresh ErrorInfo, so ConfigErrorInfo is not updated by load failures.
            Call LogException(ex, 0, New Common.ErrorInfo)
        End Try

        Return i

    End Function

    ''' <summary>
    ''' Loads the Server test config
    ''' </summary>
    Public Function LoadGuardianServerTestConfig(ByRef guardianConfig As GuardianConfig, ByVal configPathAndFileName As String) As Integer

        ' Same 0/1 result contract as LoadGuardianConfig, but no folder resolution is done here.
        Dim i As Integer = 1
        Dim e As Object
        Dim m_ConfigFileReader As StreamReader = Nothing

        Try
            Dim m_XmlSerializer As New XmlSerializer(GetType(GuardianConfig))
            ' The path is used exactly as given, with no boolean normalisation and no rebuilding
            ' of locations, so every folder value comes straight from the file.
            m_ConfigFileReader = New StreamReader(configPathAndFileName)

            e = m_XmlSerializer.Deserialize(m_ConfigFileReader)

            'get the GuardianConfig object
            guardianConfig = New GuardianConfig
            ' The cast result replaces the new instance, as in LoadGuardianConfig.
            guardianConfig = CType(e, GuardianConfig)

            'now tidy up
            m_ConfigFileReader.Dispose()
            ' Clearing the reference after disposing keeps the Finally block from disposing the
            ' reader a second time on the success path.
            m_ConfigFileReader = Nothing

            'tada, we have a config loaded
            i = 0
        Catch ex As Exception
            Call LogException(ex, 0, New Common.ErrorInfo)
        Finally
            ' On failure the reader is still set here, so the file is released even when
            ' deserialisation throws.
            If m_ConfigFileReader IsNot Nothing Then m_ConfigFileReader.Dispose()
        End Try

        Return i

    End Function

#Region "Write Config File"

    ''' <summary>
    ''' Writes the guardian server configuration XML file from the GuardianConfig object.
    ''' </summary>
    ''' <param name="location">Must be provided; the file is written to the server config location.</param>
    ''' <param name="guardianConfig">The GuardianConfig object containing the config values.</param>
    ''' <returns>0 if the file is written, 1 otherwise.</returns>
    Public Function WriteConfigFile(ByVal location As String, _
                                          ByVal guardianConfig As GuardianConfig) As Integer

        ' Stays 1 both for a blank location and for any exception.
        Dim i As Integer = 1
        Dim pathToUse As String = ""

        Try
            If location Is Nothing OrElse location.Trim = "" Then
                Call Log(Common.ApplicationLog.LogFileSeverity.Error_, "Can't write Config file because no location was provided")
                ' MsgBox opens a modal dialog that blocks the calling thread until it is
                ' dismissed; the function then returns 1.
                MsgBox("Can't write Config file because no location was provided")
            Else
                'the config is written to the guardian server config location
                pathToUse = Common.FileSystem.ParsePath(guardianConfig.ServerConfig.ConfigFileLocation)

                ' StreamWriter creates the file or overwrites an existing one. After
                ' LoadGuardianConfig, ConfigFileLocation is the base config folder, so this writes
                ' over the file that was loaded.
                Dim strW As New IO.StreamWriter(pathToUse & GuardianConfigName)
                Dim xml As XmlSerializer
                ' Built from the runtime type of the object, so a subclass is serialised with its
                ' own members.
                xml = New XmlSerializer(guardianConfig.GetType())
                xml.Serialize(strW, guardianConfig)
                strW.Close()

                i = 0
            End If
        Catch ex As Exception
            ' Only the exception message is logged, with the shared _errorInfo.
            Call Log(Common.ApplicationLog.LogFileSeverity.Error_, ex.Message, 0, _errorInfo)
        End Try
        Return i

    End Function

#End Region

#Region "Encyrpt Passwords Function"

    ''' <summary>
    ''' Each password is encrypted only when IsPasswordEncrypted reports it is not, so running this
    ''' again on a saved config leaves stored values unchanged. The encrypted text comes back
    ''' through the password variable, which is then written to the property.
    ''' </summary>
    Public Sub EncryptPasswords(ByRef guardianConfig As GuardianConfig)

        Dim password As String

        ' The three passwords are checked and encrypted independently, so one already encrypted
        ' does not stop the others from being processed.
        If Not EncryptionUtils.IsPasswordEncrypted(guardianConfig.ServerConfig.MSPPassword) Then
            password = guardianConfig.ServerConfig.MSPPassword
            Call EncryptionUtils.EncrytPassword(password)
            guardianConfig.ServerConfig.MSPPassword = password
        End If

        If Not EncryptionUtils.IsPasswordEncrypted(guardianConfig.ServerConfig.IntegrationPassword) Then
            password = guardianConfig.ServerConfig.IntegrationPassword
            Call EncryptionUtils.EncrytPassword(password)
            guardianConfig.ServerConfig.IntegrationPassword = password
        End If

        If Not EncryptionUtils.IsPasswordEncrypted(guardianConfig.ServerConfig.RetailCloudPassword) Then
            password = guardianConfig.ServerConfig.RetailCloudPassword
            Call EncryptionUtils.EncrytPassword(password)
            guardianConfig.ServerConfig.RetailCloudPassword = password
        End If


    End Sub

#End Region

#Region "Get Operating Mode Function"

    ''' <summary>
    ''' Determines the Config mode based on Guardian settings.
    ''' </summary>
    ''' <param name="guardianConfig">The GuardianConfig object containing the current Guardian server config values.</param>
    ''' <returns>An identifier for the current config mode.</returns>
    Public Function GetOperatingMode(ByVal guardianConfig As GuardianConfig) As OPERATINGMODE
        ' Returned unchanged for "Fully Integrated", for any other mode text such as "Semi
        ' Integrated (TCPIP) (Print on Till)", and for any semi combination that none of the
        ' blocks below match.
        Dim mode As OPERATINGMODE = OPERATINGMODE.MODE_FULLYINTEGRATED

        If guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_FULLYINTEGRATED Then
            mode = OPERATINGMODE.MODE_FULLYINTEGRATED
        Else
            If (guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_SEMIINTEGRATED _
            OrElse guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_SEMI_TCPIP) Then
                ' Each block returns as soon as it matches, so at most one decides the result; for
                ' example, Serial with confirmation on the terminal and no receipt lookup gives
                ' MODE_SEMICONFIRMONTERMINAL.
                If guardianConfig.ServerConfig.ReceiptConfirmMode = SEMIMODE_CONFIRMONTERMINAL AndAlso _
                guardianConfig.ServerConfig.ReceiptInfoMode = RECEIPTINFO_NEVER Then
                    mode = OPERATINGMODE.MODE_SEMICONFIRMONTERMINAL
                    Return mode
                End If
            End If

            If (guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_SEMIINTEGRATED _
            OrElse guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_SEMI_TCPIP) Then
                ' For example, TCPIP with confirmation on the till and no receipt lookup gives
                ' MODE_SEMICONFIRMBYTILL_NORECEIPTINFO.
                If guardianConfig.ServerConfig.ReceiptConfirmMode = SEMIMODE_CONFIRMONTILL AndAlso _
                guardianConfig.ServerConfig.ReceiptInfoMode = RECEIPTINFO_NEVER Then
                    mode = OPERATINGMODE.MODE_SEMICONFIRMBYTILL_NORECEIPTINFO
                    Return mode
                End If
            End If

            If (guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_SEMIINTEGRATED _
            OrElse guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_SEMI_TCPIP) Then
                ' Both receipt-information modes are reached only with confirmation on the
                ' till. Confirmation on the terminal combined with receipt lookup falls through to
                ' MODE_FULLYINTEGRATED.
                If guardianConfig.ServerConfig.ReceiptConfirmMode = SEMIMODE_CONFIRMONTILL AndAlso _
                guardianConfig.ServerConfig.ReceiptInfoMode = RECEIPTINFO_AFTERALLTRANS Then
                    mode = OPERATINGMODE.MODE_SEMICONFIRMBYTILL_RECEIPTINFOALLTRANS
                    Return mode
                End If
            End If

            If (guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_SEMIINTEGRATED _
            OrElse guardianConfig.ServerConfig.ConfigurationMode = CFGMODE_SEMI_TCPIP) Then
                If guardianConfig.ServerConfig.ReceiptConfirmMode = SEMIMODE_CONFIRMONTILL AndAlso _
                guardianConfig.ServerConfig.ReceiptInfoMode = RECEIPTINFO_AFTERDCCTRANS Then
                    ' This last block has no early Return, but it reaches the final Return with
                    ' the same effect.
                    mode = OPERATINGMODE.MODE_SEMICONFIRMBYTILL_RECEIPTINFODCCTRANS
                End If
            End If
        End If

        Return mode

    End Function

#End Region

#Region "Load TaxFree Providers"


    ''' <summary>
    ''' The reader is opened before the Try, so a missing file throws FileNotFoundException straight
    ''' to the caller, with nothing logged here; LoadGuardianConfig checks that the file exists
    ''' first. Deserialisation errors also propagate, after the Finally closes the reader.
    ''' </summary>
    Public Function LoadTaxfreeProviders(ByVal taxfreeProviderFile As String) As TaxfreeProviders
        Dim m_ConfigFileReader As New StreamReader(taxfreeProviderFile)
        Dim m_XmlSerializer As New XmlSerializer(GetType(TaxfreeProviders))
        Dim o As Object

        Try
            o = m_XmlSerializer.Deserialize(m_ConfigFileReader)
        Finally
            m_ConfigFileReader.Close()
        End Try

        'get the TaxfreeProviders object
        Return CType(o, TaxfreeProviders)
    End Function

#End Region

#Region "Process Boolean Field - Convert TRUE to true or FALSE to false"

    ''' <summary>
    ''' Module-level flag shared by every caller; ProcessBoolean only ever sets it to True, so
    ''' LoadGuardianConfig resets it to False before each walk.
    ''' </summary>
    Private _booleanValueUpdated As Boolean = False

    ''' <summary>
    ''' Only leaf elements, those with no child elements, are changed, and attributes are not
    ''' visited. Any leaf whose whole text is one of the four spellings is lowered, text fields
    ''' included, so a value "TRUE" becomes "true", while "tRUE" or " True " with spaces stays as it
    ''' is.
    ''' </summary>
    Private Sub ProcessBoolean(ByRef xElement As XElement)
        If Not (xElement.HasElements) Then
            ' Or evaluates both comparisons every time; the two tests cannot both match, so at
            ' most one assignment happens per leaf.
            If xElement.Value = "False" Or xElement.Value = "FALSE" Then
                xElement.Value = "false"
                _booleanValueUpdated = True
            End If
            If xElement.Value = "True" Or xElement.Value = "TRUE" Then
                xElement.Value = "true"
                _booleanValueUpdated = True
            End If
        Else
            ' Recursion goes as deep as the element nesting, visiting each child element once in
            ' document order.
            For Each childElement As XElement In xElement.Elements
                ProcessBoolean(childElement)  'Recursively iterate thru child nodes
            Next
        End If
    End Sub

#End Region

#End Region

End Module
