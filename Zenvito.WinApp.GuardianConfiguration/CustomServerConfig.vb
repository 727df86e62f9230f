Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Reflection
Imports System.Windows.Forms.Design
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' The Server tab: the settings of the Guardian server, on the pattern of CustomClientConfig.
''' MainGuardianConfiguration maps them to and from ServerConfig.
''' </summary>
Public Class CustomServerConfig

    ''' <summary>
    ''' This backing field for IFSFEnabled starts False. The four rows it governs are declared
    ''' [ReadOnly](False), so they stay editable until the IFSFEnabled setter first runs; only from
    ''' then on do the flag and the grid's locking agree.
    ''' </summary>
    Private _ifsfEnabled As Boolean = False

    ''' <summary>
    ''' The sites of connectioninfo.ini, offered for the live and test ids.
    ''' </summary>
    <Browsable(False)>
    Public Property ConnInfo As GuardianConfigConstants.CONNINFO()

    ''' <summary>
    ''' Set from the General tab's integration type: the IFSF listener and device request rows
    ''' are editable only for the IFSF integrations.
    ''' </summary>
    <Browsable(False), RefreshProperties(RefreshProperties.All)>
    Public Property IFSFEnabled() As Boolean
        Get
            ' The getter returns the stored flag only. Reading it neither checks nor changes the
            ' read-only state of any row.
            Return _ifsfEnabled
        End Get
        Set(ByVal value As Boolean)
            ' The flag is stored first, and the loop then sets each listed row's read-only state
            ' to its inverse. For example, assigning True passes isReadOnly = False for all four
            ' rows, and assigning False locks all four. Assigning the same value again rewrites
            ' the same state.
            _ifsfEnabled = value
            ' These strings must match the property names exactly, because SetIsReadOnlyProperty
            ' looks each one up through TypeDescriptor by name. Renaming one of the four
            ' properties without updating this array makes that lookup return Nothing, and the
            ' setter then throws. Each name here also needs its own [ReadOnly] attribute on the
            ' property.
            For Each fieldName As String In {"ListenerPort", "XSDLocation", "ClientIPAddress", "ClientPortNumber"}
                ' This is the only call of the private SetIsReadOnlyProperty. Rows not in the
                ' array above keep whatever read-only state their attributes declare.
                Me.SetIsReadOnlyProperty(fieldName, Not value)
            Next
        End Set
    End Property

    ''' <summary>
    ''' The grid groups rows by these literal Category strings, so the group names are not
    ''' localized; display names and descriptions are passed as keys to the ResourceManagerClass
    ''' attributes. The TypeConverter supplies conversion and any drop-down list for this string,
    ''' and nothing here checks the stored value again.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ConfigurationMode"), ResourceManagerClass.LocalizedDescription("DescConfigurationMode"),
     TypeConverter(GetType(ConfigModes))>
    Public Property ConfigMode As String = ""

    ''' <summary>
    ''' Like ConfigMode, this is a String whose choices come from its converter, InstallTypes. An
    ''' unset row reads as "".
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("InstallationType"), ResourceManagerClass.LocalizedDescription("DescInstallationType"),
     TypeConverter(GetType(InstallTypes))>
    Public Property InstallType As String = ""

    ''' <summary>
    ''' The live and test ids use separate converter classes, NorsaToIDs and NorsaToTestIDs, so each
    ''' row can offer different choices. Both are plain strings, and nothing here checks one against
    ''' the other.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("LiveNorsaToID"), ResourceManagerClass.LocalizedDescription("DescLiveNorsaToID"),
     TypeConverter(GetType(NorsaToIDs))>
    Public Property NorsaToLiveID As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("TestNorsaToID"), ResourceManagerClass.LocalizedDescription("DescTestNorsaToID"),
     TypeConverter(GetType(NorsaToTestIDs))>
    Public Property NorsaToTestID As String = ""

    ''' <summary>
    ''' The four Payrouter id rows have no converter, so the grid accepts any text, including
    ''' blanks. The second pair is independent of the first, and nothing here requires both pairs to
    ''' be filled.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("PayrouterMerchantID"), ResourceManagerClass.LocalizedDescription("DescPayrouterMerchantID")>
    Public Property PayrouterMerchantID As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("PayrouterClientID"), ResourceManagerClass.LocalizedDescription("DescPayrouterClientID")>
    Public Property PayrouterClienID As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("PayrouterMerchantID2"), ResourceManagerClass.LocalizedDescription("DescPayrouterMerchantID2")>
    Public Property PayrouterMerchantID2 As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("PayrouterClientID2"), ResourceManagerClass.LocalizedDescription("DescPayrouterClientID2")>
    Public Property PayrouterClientID2 As String = ""

    ''' <summary>
    ''' Currency, acquirer, fuel type, language code and EPOS type each take their choices from the
    ''' named converter class. The value kept is the converted string, and an unset row stays "".
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("AvailableCurrency"), ResourceManagerClass.LocalizedDescription("DescAvailableCurrency"),
     TypeConverter(GetType(Currencies))>
    Public Property AvailableCurrency As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("MerchantsAcquirer"), ResourceManagerClass.LocalizedDescription("DescMerchantsAcquirer"),
     TypeConverter(GetType(Acquirers))>
    Public Property MerchantsAcquirer As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("AvailableFuelType"), ResourceManagerClass.LocalizedDescription("DescAvailableFuelType"),
     TypeConverter(GetType(FuelTypes))>
    Public Property AvailableFuelType As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("MerchantLanguageCode"), ResourceManagerClass.LocalizedDescription("DescMerchantLanguageCode"),
     TypeConverter(GetType(MerchantLanguages))>
    Public Property MerchantLanguageCode As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("EposType"), ResourceManagerClass.LocalizedDescription("DescEposType"),
     TypeConverter(GetType(EposTypes))>
    Public Property EposType As String = ""

    ''' <summary>
    ''' The semi-integrated address and port are both strings, so the port is not checked to be
    ''' numeric. ListenerPort and ClientPortNumber below are Integer instead, and the grid accepts
    ''' them only if the text parses as a whole number.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("SemiIntTCPIPAddress"), ResourceManagerClass.LocalizedDescription("DescSemiTCPIPAddress")>
    Public Property SemiIntegratedTCPIPAddress As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("SemiIntTCPPort"), ResourceManagerClass.LocalizedDescription("DescSemiTCPPort")>
    Public Property SemiIntegratedTCPIPPort As String = ""

    ''' <summary>
    ''' The two receipt mode rows take their values from their converters, ConfirmationModes and
    ''' ReceiptInfos. They are stored independently of each other.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ReceiptConfirmMode"), ResourceManagerClass.LocalizedDescription("DescReceiptConfirmMode"),
     TypeConverter(GetType(ConfirmationModes))>
    Public Property ReceiptConfirmMode As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ReceiptInfoMode"), ResourceManagerClass.LocalizedDescription("DescReceiptInfoMode"),
     TypeConverter(GetType(ReceiptInfos))>
    Public Property ReceiptInfoMode As String = ""

    ''' <summary>
    ''' This is the first of the four rows IFSFEnabled locks and unlocks. The explicit
    ''' [ReadOnly](False) gives this property its own ReadOnlyAttribute object for
    ''' SetIsReadOnlyProperty to change; without it, the lookup would return the shared default
    ''' attribute instead. The value defaults to 0 until assigned.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ServerListenerPort"), ResourceManagerClass.LocalizedDescription("DescServerListenerPort"),
     [ReadOnly](False)>
    Public Property ListenerPort As Integer

    ''' <summary>
    ''' This row is also toggled by IFSFEnabled. FolderNameEditor adds a browse button that picks a
    ''' folder, so the value is a directory path rather than a file path. Typed text is not checked
    ''' for existence here.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ServerXSDLocation"), ResourceManagerClass.LocalizedDescription("DescServerXSDLocation"),
     [ReadOnly](False), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property XSDLocation As String = ""

    ''' <summary>
    ''' This row is toggled by IFSFEnabled. It is a plain string with no address-format check in
    ''' this class.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ClientIPAddress"), ResourceManagerClass.LocalizedDescription("DescClientIPAddress"),
     [ReadOnly](False)>
    Public Property ClientIPAddress As String = ""

    ''' <summary>
    ''' This is the last of the four IFSF rows. As an Integer, the grid rejects text that is not a
    ''' whole number, but any Int32 is kept, including 0 or a negative value.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ClientPortNumber"), ResourceManagerClass.LocalizedDescription("DescClientPortNumber"),
     [ReadOnly](False)>
    Public Property ClientPortNumber As Integer

    ''' <summary>
    ''' Prefix is free text. Nothing here checks that it starts with a scheme or ends with a
    ''' separator.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("HttpsPrefix"), ResourceManagerClass.LocalizedDescription("DescHttpsPrefix")>
    Public Property Prefix As String = ""

    ''' <summary>
    ''' [ReadOnly](True) blocks editing only in the grid; code can still assign the property.
    ''' IFSFEnabled's loop does not include this name, so the row stays locked.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ConfigFileLocation"), ResourceManagerClass.LocalizedDescription("DescConfigFileLocation"),
     [ReadOnly](True)>
    Public Property ConfigFileLocation As String = ""

    ''' <summary>
    ''' The file name is editable while the location above is locked. Nothing here checks it for
    ''' invalid path characters.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ConfigFileName"), ResourceManagerClass.LocalizedDescription("DescConfigFileName")>
    Public Property ConfigFileName As String = ""

    ''' <summary>
    ''' The server log follows the same pattern: a locked location row paired with an editable name
    ''' row.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ServerLogFileLocation"), ResourceManagerClass.LocalizedDescription("DescServerLogFileLocation"),
     [ReadOnly](True)>
    Public Property LogfileLocation As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ServerLogFileName"), ResourceManagerClass.LocalizedDescription("DescServerLogFileName")>
    Public Property LogfileName As String = ""

    ''' <summary>
    ''' LogXmlTransaction and LogXmlTransactionFile are independent. The file name is kept even
    ''' while the flag is False.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("LogXmlTransaction"), ResourceManagerClass.LocalizedDescription("LogXmlTransaction")>
    Public Property LogXmlTransaction As Boolean

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("LogXmlTransactionFile"), ResourceManagerClass.LocalizedDescription("LogXmlTransactionFile")>
    Public Property LogXmlTransactionFile As String = ""

    ''' <summary>
    ''' The receipt and report locations are locked in the grid like the other location rows, and
    ''' only code can set them.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ReceiptFileLocation"), ResourceManagerClass.LocalizedDescription("DescReceiptFileLocation"),
     [ReadOnly](True)>
    Public Property ReceiptFileLocation As String = ""

    <Category("General"), ResourceManagerClass.LocalizedDisplayName("ReportLocation"), ResourceManagerClass.LocalizedDescription("DescReportLocation"),
     [ReadOnly](True)>
    Public Property ReportLocation As String = ""

    ''' <summary>
    ''' PasswordPropertyText only masks the text in the grid. The property still holds and returns
    ''' the plain string.
    ''' </summary>
    <Category("General"), ResourceManagerClass.LocalizedDisplayName("RetailCloudPassword"), ResourceManagerClass.LocalizedDescription("DescRetailCloudPassword"),
     PasswordPropertyText(True)>
    Public Property RetailCloudPassword As String = ""

    ''' <summary>
    ''' This is the first Chip and PIN row, a single string chosen through the ChipAndPinDevices
    ''' converter.
    ''' </summary>
    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("ChipAndPinDevice"), ResourceManagerClass.LocalizedDescription("DescChipAndPinDevice"),
     TypeConverter(GetType(ChipAndPinDevices))>
    Public Property DeviceTypes As String = ""

    ''' <summary>
    ''' The communication type, COM port, IP address and port are all stored whichever type is
    ''' chosen. Nothing in this class clears or locks the rows the chosen type does not use.
    ''' </summary>
    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("ChipAndPinCommunicationType"), ResourceManagerClass.LocalizedDescription("DescPedCommunuicationType"),
     TypeConverter(GetType(PedCommunicationTypes))>
    Public Property ChipAndPinCommunicationType As String = ""

    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("ChipAndPinComPort"), ResourceManagerClass.LocalizedDescription("DescChipAndPinComPort"),
     TypeConverter(GetType(ComPorts))>
    Public Property ComPort As String = ""

    ''' <summary>
    ''' The device IP address is a plain string with no format check.
    ''' </summary>
    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("ChipAndPinIPAddress"), ResourceManagerClass.LocalizedDescription("DescPedIPAddress")>
    Public Property ChipAndPinIPAddress As String = ""

    ''' <summary>
    ''' ChipAndPinPort and GuardianListenerPort are strings, so they accept any text, unlike the
    ''' Integer ListenerPort.
    ''' </summary>
    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("ChipAndPinPort"), ResourceManagerClass.LocalizedDescription("DescPedPort")>
    Public Property ChipAndPinPort As String = ""

    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("GuardlianListenerPort"), ResourceManagerClass.LocalizedDescription("DescGuardianListenerPort")>
    Public Property GuardianListenerPort As String = ""

    ''' <summary>
    ''' The card swipe location and split tendering values come from their converters, SwipeTypes
    ''' and CardSplitTypes.
    ''' </summary>
    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("CardSwipeLocation"), ResourceManagerClass.LocalizedDescription("DescCardSwipeLocation"),
     TypeConverter(GetType(SwipeTypes))>
    Public Property CardSwipeLocation As String = ""

    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("SplitCardTendering"), ResourceManagerClass.LocalizedDescription("DescSplitCardTendering"),
     TypeConverter(GetType(CardSplitTypes))>
    Public Property SplitCardTendering As String = ""

    ''' <summary>
    ''' Boolean rows default to False, so each Chip and PIN switch is off until a value is loaded or
    ''' set.
    ''' </summary>
    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("TenderValuesAsDecimal"), ResourceManagerClass.LocalizedDescription("DescTenderValuesAsDecimal")>
    Public Property TenderValuesAsDecimal As Boolean

    ''' <summary>
    ''' The Track2 start and end are Integers defaulting to 0. The class accepts any Int32 pair,
    ''' including a start larger than the end.
    ''' </summary>
    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("Track2StartID"), ResourceManagerClass.LocalizedDescription("DescTrack2StartID")>
    Public Property Track2StartId As Integer

    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("Track2EndID"), ResourceManagerClass.LocalizedDescription("DescTrack2EndID")>
    Public Property Track2EndId As Integer

    ''' <summary>
    ''' The E2EE, P2PE, online PIN and key entry flags are separate Booleans. No rule here ties one
    ''' to another.
    ''' </summary>
    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("E2eeEnabled"), ResourceManagerClass.LocalizedDescription("DescE2eeEnabled")>
    Public Property E2EEEnabled As Boolean

    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("P2pePed"), ResourceManagerClass.LocalizedDescription("DescP2pePed")>
    Public Property P2pePed As Boolean

    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("OnlinePin"), ResourceManagerClass.LocalizedDescription("DescOnlinePin")>
    Public Property OnlinePin As Boolean

    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("AutoKeyEntry"), ResourceManagerClass.LocalizedDescription("DescAutoKeyEntry")>
    Public Property AutoKeyEntry As Boolean

    <Category("Chip and PIN"), ResourceManagerClass.LocalizedDisplayName("DisableKeyEntryOnUI"), ResourceManagerClass.LocalizedDescription("DescDisableKeyEntryOnUI")>
    Public Property DisableKeyEntryOnUI As Boolean

    ''' <summary>
    ''' In the Transactions group, CustomerNotPresentEnabled and AutoAcceptCustomerNotPresent are
    ''' not linked. The auto-accept flag can be True while the feature flag is False.
    ''' </summary>
    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("CustomerNotPresentEnabled"), ResourceManagerClass.LocalizedDescription("DescCustomerNotPresentEnabled")>
    Public Property CustomerNotPresentEnabled As Boolean

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("AutoAcceptCustomerNotPresent"), ResourceManagerClass.LocalizedDescription("DescAutoAcceptCustomerNotPresent")>
    Public Property AutoAcceptCustomerNotPresent As Boolean

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("AutoAcceptonPinVerification"), ResourceManagerClass.LocalizedDescription("DescAutoAcceptonPinVerification")>
    Public Property AutoAcceptOnPinVerification As Boolean

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("AutoAcceptTappednoVerification"), ResourceManagerClass.LocalizedDescription("DescAutoAcceptTappednoVerification")>
    Public Property AutoAcceptTappedNoVerification As Boolean

    ''' <summary>
    ''' CashbackType is a string whose choices come from the CashbackTypes converter.
    ''' </summary>
    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("CashbackType"), ResourceManagerClass.LocalizedDescription("DescCashbackType"),
     TypeConverter(GetType(CashbackTypes))>
    Public Property CashbackType As String = ""

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("DccEnabled"), ResourceManagerClass.LocalizedDescription("DescDccEnabled")>
    Public Property DCCEnabled As Boolean

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("OfflineModeEnabled"), ResourceManagerClass.LocalizedDescription("DescOfflineModeEnabled")>
    Public Property OfflineModeEnabled As Boolean

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("PartialFuelAuthorisation"), ResourceManagerClass.LocalizedDescription("DescPartialFuelAuthorisation")>
    Public Property PartialFuelAuthorisaton As Boolean

    ''' <summary>
    ''' ReferralHandling takes its values from ReferralTypes. ReferralPassword below is kept
    ''' whichever handling is chosen.
    ''' </summary>
    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("ReferralHandling"), ResourceManagerClass.LocalizedDescription("DescReferralHandling"),
     TypeConverter(GetType(ReferralTypes))>
    Public Property ReferralHandling As String = ""

    ''' <summary>
    ''' This value is held as an Integer without PasswordPropertyText. The grid shows it as a plain
    ''' number, accepts only whole numbers and keeps no leading zeros.
    ''' </summary>
    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("ReferralPassword"), ResourceManagerClass.LocalizedDescription("DescReferralPassword")>
    Public Property ReferralPassword As Integer

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("DonationsEnabled"), ResourceManagerClass.LocalizedDescription("DescDonationsEnabled")>
    Public Property DonationsEnabled As Boolean

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("CloseBatch"), ResourceManagerClass.LocalizedDescription("DescCloseBatch")>
    Public Property CloseBatch As Boolean

    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("AutoRunReports"), ResourceManagerClass.LocalizedDescription("DescAutoRunReports")>
    Public Property AutorunReports As Boolean

    ''' <summary>
    ''' DailyTMSCall ends the Transactions group. Like the other switches, it is off until set.
    ''' </summary>
    <Category("Transactions"), ResourceManagerClass.LocalizedDisplayName("DailyTMSCall"), ResourceManagerClass.LocalizedDescription("DescDailyTMSCall")>
    Public Property DailyTMSCall As Boolean

    ''' <summary>
    ''' The gratuity prompt option comes from the GratuityPromptTypes converter. The two gratuity
    ''' rows below are stored whatever option is chosen.
    ''' </summary>
    <Category("Gratuity"), ResourceManagerClass.LocalizedDisplayName("GratuityPromptTypeOption"), ResourceManagerClass.LocalizedDescription("GratuityPromptTypeOption"),
     TypeConverter(GetType(GratuityPromptTypes))>
    Public Property GratuityPromptTypeOption As String = ""

    ''' <summary>
    ''' The percentage values are kept as one free-text string. Nothing here splits, parses or
    ''' range-checks them.
    ''' </summary>
    <Category("Gratuity"), ResourceManagerClass.LocalizedDisplayName("GratuityPromptTypePercentageValues"), ResourceManagerClass.LocalizedDescription("GratuityPromptTypePercentageValues")>
    Public Property GratuityPromptTypePercentageValues As String = ""

    <Category("Gratuity"), ResourceManagerClass.LocalizedDisplayName("GratuityPromptAdditionalText"), ResourceManagerClass.LocalizedDescription("GratuityPromptAdditionalText")>
    Public Property GratuityPromptAdditionalText As String = ""

    ''' <summary>
    ''' The three obscure flags are independent. For example, ObscureCardNumber False with
    ''' ObscureCardNumberInOfflineMode True is stored exactly as given.
    ''' </summary>
    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("ObscureCardNumber"), ResourceManagerClass.LocalizedDescription("DescObscureCardNumber")>
    Public Property ObscureCardNumber As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("ObscureCardOfflineMode"), ResourceManagerClass.LocalizedDescription("DescObscureCardOfflineMode")>
    Public Property ObscureCardNumberInOfflineMode As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("ObscureE2eeOffline"), ResourceManagerClass.LocalizedDescription("DescObscureE2eeOffline")>
    Public Property ObscureCardNumberInE2eeOfflineMode As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintMerchantHeader"), ResourceManagerClass.LocalizedDescription("DescPrintMerchantHeader")>
    Public Property PrintMerchantHeader As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintCustomerHeader"), ResourceManagerClass.LocalizedDescription("DescPrintCustomerHeader")>
    Public Property PrintCustomerHeader As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintCustomerReceiptFirst"), ResourceManagerClass.LocalizedDescription("DescPrintCustomerReceiptFirst")>
    Public Property PrintCustomerReceiptFirst As Boolean

    ''' <summary>
    ''' The six PrintMerch/PrintCust copy rows cover merchant and customer copies for authorised,
    ''' declined and cancelled outcomes. Each combination is its own Boolean.
    ''' </summary>
    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintMerchCopyAuthorisedReceipts"), ResourceManagerClass.LocalizedDescription("DescPrintMerchCopyAuthorisedReceipts")>
    Public Property PrintMerchCopyAuthorisedReceipts As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintMerchCopyDeclinedReceipts"), ResourceManagerClass.LocalizedDescription("DescPrintMerchCopyDeclinedReceipts")>
    Public Property PrintMerchCopyDeclinedReceipts As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintMerchCopyCancelledReceipts"), ResourceManagerClass.LocalizedDescription("DescPrintMerchCopyCancelledReceipts")>
    Public Property PrintMerchCopyCancelledReceipts As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintCustCopyAuthorisedReceipts"), ResourceManagerClass.LocalizedDescription("DescPrintCustCopyAuthorisedReceipts")>
    Public Property PrintCustCopyAuthorisedReceipts As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintCustCopyDeclinedReceipts"), ResourceManagerClass.LocalizedDescription("DescPrintCustCopyDeclinedReceipts")>
    Public Property PrintCustCopyDeclinedReceipts As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintCustCopyCancelledReceipts"), ResourceManagerClass.LocalizedDescription("DescPrintCustCopyCancelledReceipts")>
    Public Property PrintCustCopyCancelledReceipts As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintRefundSignature"), ResourceManagerClass.LocalizedDescription("DescPrintRefundSignature")>
    Public Property PrintRefundSignature As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PromptPrintTappedReceipt"), ResourceManagerClass.LocalizedDescription("DescPromptPrintTappedReceipt")>
    Public Property PromptPrintTappedReceipt As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("ReprintReceipt"), ResourceManagerClass.LocalizedDescription("DescReprintReceipt")>
    Public Property ReprintReceipt As Boolean

    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("PrintReports"), ResourceManagerClass.LocalizedDescription("DescPrintReports")>
    Public Property PrintReports As Boolean

    ''' <summary>
    ''' This is the last Receipts row, another independent switch defaulting to False.
    ''' </summary>
    <Category("Receipts"), ResourceManagerClass.LocalizedDisplayName("MakeReceiptsAvailabletoClient"), ResourceManagerClass.LocalizedDescription("DescMakeReceiptsAvailabletoClient")>
    Public Property MakeReceiptsAvailabletoClient As Boolean

    ''' <summary>
    ''' The Ecomm integration mode comes from EcommIntegrationModes. Both gateway URLs below are
    ''' stored whichever mode is chosen.
    ''' </summary>
    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("EcommIntegrationMode"), ResourceManagerClass.LocalizedDescription("DescEcommIntegrationMode"),
     TypeConverter(GetType(EcommIntegrationModes))>
    Public Property EcommIntegrationMode As String = ""

    ''' <summary>
    ''' The gateway URLs, vendor id and MID are plain strings with no format check in this class.
    ''' </summary>
    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("EcommGatewayUrl"), ResourceManagerClass.LocalizedDescription("DescEcommGatewayUrl")>
    Public Property EcommGatewayUrl As String = ""

    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("EcommDirectGatewayUrl"), ResourceManagerClass.LocalizedDescription("DescEcommDirectGatewayUrl")>
    Public Property EcommDirectGatewayUrl As String = ""

    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("EcommVendorId"), ResourceManagerClass.LocalizedDescription("DescEcommVendorId")>
    Public Property EcommVendorId As String = ""

    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("EcommMID"), ResourceManagerClass.LocalizedDescription("DescEcommMID")>
    Public Property EcommMID As String = ""

    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("IntegrationKey"), ResourceManagerClass.LocalizedDescription("DescIntegrationKey")>
    Public Property IntegrationKey As String = ""

    ''' <summary>
    ''' IntegrationPassword is masked in the grid like RetailCloudPassword, while IntegrationKey
    ''' above is shown in the clear.
    ''' </summary>
    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("IntegrationPassword"), ResourceManagerClass.LocalizedDescription("DescIntegrationPassword"),
     PasswordPropertyText(True)>
    Public Property IntegrationPassword As String = ""

    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("MspUrl"), ResourceManagerClass.LocalizedDescription("DescMspUrl")>
    Public Property MspUrl As String = ""

    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("MspUserId"), ResourceManagerClass.LocalizedDescription("DescMspUserId")>
    Public Property MspUserId As String = ""

    ''' <summary>
    ''' MspPassword is masked the same way, but only on screen.
    ''' </summary>
    <Category("Ecomm"), ResourceManagerClass.LocalizedDisplayName("MspPassword"), ResourceManagerClass.LocalizedDescription("DescMspPassword"),
     PasswordPropertyText(True)>
    Public Property MspPassword As String = ""

    ''' <summary>
    ''' The taxfree provider comes from the TaxfreeProviderNames converter. The merchant and client
    ''' ids below are free text.
    ''' </summary>
    <Category("Taxfree Settings"), ResourceManagerClass.LocalizedDisplayName("TaxfreeProvider"), ResourceManagerClass.LocalizedDescription("DescTaxFreeProvider"),
     TypeConverter(GetType(TaxfreeProviderNames))>
    Public Property TaxfreeProvider As String = ""

    <Category("Taxfree Settings"), ResourceManagerClass.LocalizedDisplayName("TaxfreeMerchant"), ResourceManagerClass.LocalizedDescription("DescTaxFreeMerchant")>
    Public Property TaxfreeMerchantID As String = ""

    <Category("Taxfree Settings"), ResourceManagerClass.LocalizedDisplayName("TaxfreeClient"), ResourceManagerClass.LocalizedDescription("DescTaxFreeClient")>
    Public Property TaxfreeClientID As String = ""

    ''' <summary>
    ''' FolderNameEditor makes the browse button return a folder, so the stored value is a directory
    ''' even though the row is labelled a file location.
    ''' </summary>
    <Category("Taxfree Settings"), ResourceManagerClass.LocalizedDisplayName("TaxfreeProductLocation"), ResourceManagerClass.LocalizedDescription("DescTaxFreeProductFile"),
     Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property TaxFreeProductFileLocation As String = ""

    ''' <summary>
    ''' The three taxfree print flags are independent Booleans defaulting to False.
    ''' </summary>
    <Category("Taxfree Settings"), ResourceManagerClass.LocalizedDisplayName("TaxfreePrintForm"), ResourceManagerClass.LocalizedDescription("DescTaxfreePrintForm")>
    Public Property PrintTaxfreeForm As Boolean

    <Category("Taxfree Settings"), ResourceManagerClass.LocalizedDisplayName("TaxfreePrintMerchant"), ResourceManagerClass.LocalizedDescription("DescTaxFreePrintMerchant")>
    Public Property PrintMerchantTaxfreeReceipt As Boolean

    <Category("Taxfree Settings"), ResourceManagerClass.LocalizedDisplayName("TaxfreePrintCustomer"), ResourceManagerClass.LocalizedDescription("DescTaxFreePrintCustomer")>
    Public Property PrintCustomerTaxFreeReceipt As Boolean

    ''' <summary>
    ''' Locks or unlocks one row, as CustomClientConfig.SetIsReadOnlyProperty does.
    ''' </summary>
    Private Sub SetIsReadOnlyProperty(ByVal fieldName As String, ByVal isReadOnly As Boolean)
        ' TypeDescriptor.GetProperties(Me.GetType) works per type, not per instance. An unknown
        ' name makes the indexer return Nothing, and .Attributes then throws.
        ' Attributes(GetType(ReadOnlyAttribute)) returns the declared attribute, or the shared
        ' ReadOnlyAttribute.Default when none is declared. Because TypeDescriptor caches these
        ' descriptors, the object changed here is the one the grid reads next, and the change
        ' holds for every CustomServerConfig instance.
        Dim isReadOnlyAttribute As ReadOnlyAttribute = TypeDescriptor.GetProperties(Me.GetType)(fieldName).Attributes(GetType(ReadOnlyAttribute))
        ' ReadOnlyAttribute keeps its flag in a private field whose name differs between .NET
        ' runtimes: "isReadOnly" in one, the IsReadOnly auto-property backing field in another.
        ' If() takes the first lookup that is not Nothing. If neither field exists, fieldInfo is
        ' Nothing and the next line throws.
        Dim fieldInfo As FieldInfo = If(isReadOnlyAttribute.GetType.GetField("isReadOnly", BindingFlags.NonPublic Or BindingFlags.Instance), isReadOnlyAttribute.GetType.GetField("<IsReadOnly>k__BackingField", BindingFlags.NonPublic Or BindingFlags.Instance))
        ' ReadOnlyAttribute has no public setter, so this writes the private field directly and
        ' changes the attribute object in place. With isReadOnly True, the grid shows the row
        ' locked the next time it reads the property descriptors.
        fieldInfo.SetValue(isReadOnlyAttribute, isReadOnly)
    End Sub

End Class
