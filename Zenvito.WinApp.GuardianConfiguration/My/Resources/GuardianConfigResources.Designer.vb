Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class GuardianConfigResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Zenvito.WinApp.GuardianConfiguration.GuardianConfigResources", GetType(GuardianConfigResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property AppendLineFeed() As String
            Get
                Return ResourceManager.GetString("AppendLineFeed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AutoAcceptCustomerNotPresent() As String
            Get
                Return ResourceManager.GetString("AutoAcceptCustomerNotPresent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AutoAcceptonPinVerification() As String
            Get
                Return ResourceManager.GetString("AutoAcceptonPinVerification", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AutoAcceptTappednoVerification() As String
            Get
                Return ResourceManager.GetString("AutoAcceptTappednoVerification", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AutoKeyEntry() As String
            Get
                Return ResourceManager.GetString("AutoKeyEntry", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AutoRunReports() As String
            Get
                Return ResourceManager.GetString("AutoRunReports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvailableCurrency() As String
            Get
                Return ResourceManager.GetString("AvailableCurrency", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AvailableFuelType() As String
            Get
                Return ResourceManager.GetString("AvailableFuelType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CardSwipeLocation() As String
            Get
                Return ResourceManager.GetString("CardSwipeLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CashbackEnabled() As String
            Get
                Return ResourceManager.GetString("CashbackEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CashbackType() As String
            Get
                Return ResourceManager.GetString("CashbackType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChipAndPinCommunicationType() As String
            Get
                Return ResourceManager.GetString("ChipAndPinCommunicationType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChipAndPinComPort() As String
            Get
                Return ResourceManager.GetString("ChipAndPinComPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChipAndPinDevice() As String
            Get
                Return ResourceManager.GetString("ChipAndPinDevice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChipAndPinIPAddress() As String
            Get
                Return ResourceManager.GetString("ChipAndPinIPAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChipAndPinPort() As String
            Get
                Return ResourceManager.GetString("ChipAndPinPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientAlwaysOnTop() As String
            Get
                Return ResourceManager.GetString("ClientAlwaysOnTop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientBackgroundImage() As String
            Get
                Return ResourceManager.GetString("ClientBackgroundImage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientBackgroundType() As String
            Get
                Return ResourceManager.GetString("ClientBackgroundType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientDisplayLogo() As String
            Get
                Return ResourceManager.GetString("ClientDisplayLogo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientDisplaySize() As String
            Get
                Return ResourceManager.GetString("ClientDisplaySize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientEndColour() As String
            Get
                Return ResourceManager.GetString("ClientEndColour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientHeightType() As String
            Get
                Return ResourceManager.GetString("ClientHeightType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientIPAddress() As String
            Get
                Return ResourceManager.GetString("ClientIPAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientLeftTwips() As String
            Get
                Return ResourceManager.GetString("ClientLeftTwips", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientListenerPort() As String
            Get
                Return ResourceManager.GetString("ClientListenerPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientLogfileLocation() As String
            Get
                Return ResourceManager.GetString("ClientLogfileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientLogfileName() As String
            Get
                Return ResourceManager.GetString("ClientLogfileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientPortNumber() As String
            Get
                Return ResourceManager.GetString("ClientPortNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientScreenHeight() As String
            Get
                Return ResourceManager.GetString("ClientScreenHeight", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientScreenWidth() As String
            Get
                Return ResourceManager.GetString("ClientScreenWidth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientSolidColour() As String
            Get
                Return ResourceManager.GetString("ClientSolidColour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientStartColour() As String
            Get
                Return ResourceManager.GetString("ClientStartColour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientStartupPosition() As String
            Get
                Return ResourceManager.GetString("ClientStartupPosition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientTopTwips() As String
            Get
                Return ResourceManager.GetString("ClientTopTwips", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientWidthType() As String
            Get
                Return ResourceManager.GetString("ClientWidthType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientXSDLocation() As String
            Get
                Return ResourceManager.GetString("ClientXSDLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CloseBatch() As String
            Get
                Return ResourceManager.GetString("CloseBatch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfigFileLocation() As String
            Get
                Return ResourceManager.GetString("ConfigFileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfigFileName() As String
            Get
                Return ResourceManager.GetString("ConfigFileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfigurationMode() As String
            Get
                Return ResourceManager.GetString("ConfigurationMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomerNotPresentEnabled() As String
            Get
                Return ResourceManager.GetString("CustomerNotPresentEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CutPaperAfterCustomerReceipt() As String
            Get
                Return ResourceManager.GetString("CutPaperAfterCustomerReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CutPaperAfterMerchantReceipt() As String
            Get
                Return ResourceManager.GetString("CutPaperAfterMerchantReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DailyTMSCall() As String
            Get
                Return ResourceManager.GetString("DailyTMSCall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DccEnabled() As String
            Get
                Return ResourceManager.GetString("DccEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DccType() As String
            Get
                Return ResourceManager.GetString("DccType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultDrive() As String
            Get
                Return ResourceManager.GetString("DefaultDrive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescAppendLineFeed() As String
            Get
                Return ResourceManager.GetString("DescAppendLineFeed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescAutoAcceptCustomerNotPresent() As String
            Get
                Return ResourceManager.GetString("DescAutoAcceptCustomerNotPresent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescAutoAcceptonPinVerification() As String
            Get
                Return ResourceManager.GetString("DescAutoAcceptonPinVerification", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescAutoAcceptTappednoVerification() As String
            Get
                Return ResourceManager.GetString("DescAutoAcceptTappednoVerification", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescAutoKeyEntry() As String
            Get
                Return ResourceManager.GetString("DescAutoKeyEntry", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescAutoRunReports() As String
            Get
                Return ResourceManager.GetString("DescAutoRunReports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescAvailableCurrency() As String
            Get
                Return ResourceManager.GetString("DescAvailableCurrency", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescAvailableFuelType() As String
            Get
                Return ResourceManager.GetString("DescAvailableFuelType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescCardSwipeLocation() As String
            Get
                Return ResourceManager.GetString("DescCardSwipeLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescCashbackEnabled() As String
            Get
                Return ResourceManager.GetString("DescCashbackEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescCashbackType() As String
            Get
                Return ResourceManager.GetString("DescCashbackType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescChipAndPinComPort() As String
            Get
                Return ResourceManager.GetString("DescChipAndPinComPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescChipAndPinDevice() As String
            Get
                Return ResourceManager.GetString("DescChipAndPinDevice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientAlwaysOnTop() As String
            Get
                Return ResourceManager.GetString("DescClientAlwaysOnTop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientBackgroundImage() As String
            Get
                Return ResourceManager.GetString("DescClientBackgroundImage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientBackgroundType() As String
            Get
                Return ResourceManager.GetString("DescClientBackgroundType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientDisplayLogo() As String
            Get
                Return ResourceManager.GetString("DescClientDisplayLogo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientDisplaySize() As String
            Get
                Return ResourceManager.GetString("DescClientDisplaySize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientEndColour() As String
            Get
                Return ResourceManager.GetString("DescClientEndColour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientHeightType() As String
            Get
                Return ResourceManager.GetString("DescClientHeightType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientIPAddress() As String
            Get
                Return ResourceManager.GetString("DescClientIPAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientLeftTwips() As String
            Get
                Return ResourceManager.GetString("DescClientLeftTwips", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientListenerPort() As String
            Get
                Return ResourceManager.GetString("DescClientListenerPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientLogfileLocation() As String
            Get
                Return ResourceManager.GetString("DescClientLogfileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientLogfileName() As String
            Get
                Return ResourceManager.GetString("DescClientLogfileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientPortNumber() As String
            Get
                Return ResourceManager.GetString("DescClientPortNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientScreenHeight() As String
            Get
                Return ResourceManager.GetString("DescClientScreenHeight", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientScreenWidth() As String
            Get
                Return ResourceManager.GetString("DescClientScreenWidth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientSolidColour() As String
            Get
                Return ResourceManager.GetString("DescClientSolidColour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientStartColour() As String
            Get
                Return ResourceManager.GetString("DescClientStartColour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientStartupPosition() As String
            Get
                Return ResourceManager.GetString("DescClientStartupPosition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientTopTwips() As String
            Get
                Return ResourceManager.GetString("DescClientTopTwips", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientWidthType() As String
            Get
                Return ResourceManager.GetString("DescClientWidthType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescClientXSDLocation() As String
            Get
                Return ResourceManager.GetString("DescClientXSDLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescCloseBatch() As String
            Get
                Return ResourceManager.GetString("DescCloseBatch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescConfigFileLocation() As String
            Get
                Return ResourceManager.GetString("DescConfigFileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescConfigFileName() As String
            Get
                Return ResourceManager.GetString("DescConfigFileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescConfigurationMode() As String
            Get
                Return ResourceManager.GetString("DescConfigurationMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescCustomerNotPresentEnabled() As String
            Get
                Return ResourceManager.GetString("DescCustomerNotPresentEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescCutPaperAfterCustomerReceipt() As String
            Get
                Return ResourceManager.GetString("DescCutPaperAfterCustomerReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescCutPaperAfterMerchantReceipt() As String
            Get
                Return ResourceManager.GetString("DescCutPaperAfterMerchantReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDailyTMSCall() As String
            Get
                Return ResourceManager.GetString("DescDailyTMSCall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDccEnabled() As String
            Get
                Return ResourceManager.GetString("DescDccEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDccType() As String
            Get
                Return ResourceManager.GetString("DescDccType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDefaultDrive() As String
            Get
                Return ResourceManager.GetString("DescDefaultDrive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDirectIntegration() As String
            Get
                Return ResourceManager.GetString("DescDirectIntegration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDirectSerialBaudRate() As String
            Get
                Return ResourceManager.GetString("DescDirectSerialBaudRate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDirectSerialDatabit() As String
            Get
                Return ResourceManager.GetString("DescDirectSerialDatabit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDirectSerialFlowControl() As String
            Get
                Return ResourceManager.GetString("DescDirectSerialFlowControl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDirectSerialPaperCutSequence() As String
            Get
                Return ResourceManager.GetString("DescDirectSerialPaperCutSequence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDirectSerialParity() As String
            Get
                Return ResourceManager.GetString("DescDirectSerialParity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDirectSerialPrinterPort() As String
            Get
                Return ResourceManager.GetString("DescDirectSerialPrinterPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDirectSerialStopbit() As String
            Get
                Return ResourceManager.GetString("DescDirectSerialStopbit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDisableKeyEntryOnUI() As String
            Get
                Return ResourceManager.GetString("DescDisableKeyEntryOnUI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescDonationsEnabled() As String
            Get
                Return ResourceManager.GetString("DescDonationsEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescE2eeEnabled() As String
            Get
                Return ResourceManager.GetString("DescE2eeEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescEcommDirectGatewayUrl() As String
            Get
                Return ResourceManager.GetString("DescEcommDirectGatewayUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescEcommGatewayUrl() As String
            Get
                Return ResourceManager.GetString("DescEcommGatewayUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescEcommIntegrationMode() As String
            Get
                Return ResourceManager.GetString("DescEcommIntegrationMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescEcommMID() As String
            Get
                Return ResourceManager.GetString("DescEcommMID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescEcommVendorId() As String
            Get
                Return ResourceManager.GetString("DescEcommVendorId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescEposType() As String
            Get
                Return ResourceManager.GetString("DescEposType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescFontBold() As String
            Get
                Return ResourceManager.GetString("DescFontBold", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescGuardianListenerPort() As String
            Get
                Return ResourceManager.GetString("DescGuardianListenerPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescHttpsPrefix() As String
            Get
                Return ResourceManager.GetString("DescHttpsPrefix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescIFSFIntegration() As String
            Get
                Return ResourceManager.GetString("DescIFSFIntegration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescInstallationType() As String
            Get
                Return ResourceManager.GetString("DescInstallationType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescIntegrationKey() As String
            Get
                Return ResourceManager.GetString("DescIntegrationKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescIntegrationPassword() As String
            Get
                Return ResourceManager.GetString("DescIntegrationPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescIntegrationType() As String
            Get
                Return ResourceManager.GetString("DescIntegrationType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescLineFeedsBeforePapercut() As String
            Get
                Return ResourceManager.GetString("DescLineFeedsBeforePapercut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescLiveNorsaToID() As String
            Get
                Return ResourceManager.GetString("DescLiveNorsaToID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescLogLevel() As String
            Get
                Return ResourceManager.GetString("DescLogLevel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescMakeReceiptsAvailabletoClient() As String
            Get
                Return ResourceManager.GetString("DescMakeReceiptsAvailabletoClient", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescMerchantLanguageCode() As String
            Get
                Return ResourceManager.GetString("DescMerchantLanguageCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescMerchantsAcquirer() As String
            Get
                Return ResourceManager.GetString("DescMerchantsAcquirer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescMspPassword() As String
            Get
                Return ResourceManager.GetString("DescMspPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescMspUrl() As String
            Get
                Return ResourceManager.GetString("DescMspUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescMspUserId() As String
            Get
                Return ResourceManager.GetString("DescMspUserId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescObscureCardNumber() As String
            Get
                Return ResourceManager.GetString("DescObscureCardNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescObscureCardOfflineMode() As String
            Get
                Return ResourceManager.GetString("DescObscureCardOfflineMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescObscureE2eeOffline() As String
            Get
                Return ResourceManager.GetString("DescObscureE2eeOffline", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescOfflineModeEnabled() As String
            Get
                Return ResourceManager.GetString("DescOfflineModeEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescOnlinePin() As String
            Get
                Return ResourceManager.GetString("DescOnlinePin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescOPOSPrinterName() As String
            Get
                Return ResourceManager.GetString("DescOPOSPrinterName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescP2pePed() As String
            Get
                Return ResourceManager.GetString("DescP2pePed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPartialFuelAuthorisation() As String
            Get
                Return ResourceManager.GetString("DescPartialFuelAuthorisation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPayrouterClientID() As String
            Get
                Return ResourceManager.GetString("DescPayrouterClientID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPayrouterClientID2() As String
            Get
                Return ResourceManager.GetString("DescPayrouterClientID2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPayrouterMerchantID() As String
            Get
                Return ResourceManager.GetString("DescPayrouterMerchantID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPayrouterMerchantID2() As String
            Get
                Return ResourceManager.GetString("DescPayrouterMerchantID2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPayrouterPassword() As String
            Get
                Return ResourceManager.GetString("DescPayrouterPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPedCommunuicationType() As String
            Get
                Return ResourceManager.GetString("DescPedCommunuicationType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPedIPAddress() As String
            Get
                Return ResourceManager.GetString("DescPedIPAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPedLanguage() As String
            Get
                Return ResourceManager.GetString("DescPedLanguage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPedPort() As String
            Get
                Return ResourceManager.GetString("DescPedPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintBoldControl() As String
            Get
                Return ResourceManager.GetString("DescPrintBoldControl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintCustCopyAuthorisedReceipts() As String
            Get
                Return ResourceManager.GetString("DescPrintCustCopyAuthorisedReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintCustCopyCancelledReceipts() As String
            Get
                Return ResourceManager.GetString("DescPrintCustCopyCancelledReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintCustCopyDeclinedReceipts() As String
            Get
                Return ResourceManager.GetString("DescPrintCustCopyDeclinedReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintCustomerHeader() As String
            Get
                Return ResourceManager.GetString("DescPrintCustomerHeader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintCustomerReceiptFirst() As String
            Get
                Return ResourceManager.GetString("DescPrintCustomerReceiptFirst", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrinterType() As String
            Get
                Return ResourceManager.GetString("DescPrinterType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintMerchantHeader() As String
            Get
                Return ResourceManager.GetString("DescPrintMerchantHeader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintMerchCopyAuthorisedReceipts() As String
            Get
                Return ResourceManager.GetString("DescPrintMerchCopyAuthorisedReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintMerchCopyCancelledReceipts() As String
            Get
                Return ResourceManager.GetString("DescPrintMerchCopyCancelledReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintMerchCopyDeclinedReceipts() As String
            Get
                Return ResourceManager.GetString("DescPrintMerchCopyDeclinedReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintNormalControl() As String
            Get
                Return ResourceManager.GetString("DescPrintNormalControl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintRefundSignature() As String
            Get
                Return ResourceManager.GetString("DescPrintRefundSignature", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPrintReports() As String
            Get
                Return ResourceManager.GetString("DescPrintReports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescPromptPrintTappedReceipt() As String
            Get
                Return ResourceManager.GetString("DescPromptPrintTappedReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescReceiptConfirmMode() As String
            Get
                Return ResourceManager.GetString("DescReceiptConfirmMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescReceiptFileLocation() As String
            Get
                Return ResourceManager.GetString("DescReceiptFileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescReceiptFileName() As String
            Get
                Return ResourceManager.GetString("DescReceiptFileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescReceiptInfoMode() As String
            Get
                Return ResourceManager.GetString("DescReceiptInfoMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescReferralHandling() As String
            Get
                Return ResourceManager.GetString("DescReferralHandling", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescReferralPassword() As String
            Get
                Return ResourceManager.GetString("DescReferralPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescReportLocation() As String
            Get
                Return ResourceManager.GetString("DescReportLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescReprintReceipt() As String
            Get
                Return ResourceManager.GetString("DescReprintReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescRetailCloudPassword() As String
            Get
                Return ResourceManager.GetString("DescRetailCloudPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescRMSReceiptPrinterType() As String
            Get
                Return ResourceManager.GetString("DescRMSReceiptPrinterType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescSemiTCPIPAddress() As String
            Get
                Return ResourceManager.GetString("DescSemiTCPIPAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescSemiTCPPort() As String
            Get
                Return ResourceManager.GetString("DescSemiTCPPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescServerIPAddress() As String
            Get
                Return ResourceManager.GetString("DescServerIPAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescServerListenerPort() As String
            Get
                Return ResourceManager.GetString("DescServerListenerPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescServerLogFileLocation() As String
            Get
                Return ResourceManager.GetString("DescServerLogFileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescServerLogFileName() As String
            Get
                Return ResourceManager.GetString("DescServerLogFileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescServerPortNumber() As String
            Get
                Return ResourceManager.GetString("DescServerPortNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescServerXSDLocation() As String
            Get
                Return ResourceManager.GetString("DescServerXSDLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescSplitCardTendering() As String
            Get
                Return ResourceManager.GetString("DescSplitCardTendering", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxFreeClient() As String
            Get
                Return ResourceManager.GetString("DescTaxFreeClient", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxFreeFileLocation() As String
            Get
                Return ResourceManager.GetString("DescTaxFreeFileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxFreeLogoName() As String
            Get
                Return ResourceManager.GetString("DescTaxFreeLogoName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxFreeMerchant() As String
            Get
                Return ResourceManager.GetString("DescTaxFreeMerchant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxFreePrintCustomer() As String
            Get
                Return ResourceManager.GetString("DescTaxFreePrintCustomer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxfreePrintForm() As String
            Get
                Return ResourceManager.GetString("DescTaxfreePrintForm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxFreePrintMerchant() As String
            Get
                Return ResourceManager.GetString("DescTaxFreePrintMerchant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxFreeProductFile() As String
            Get
                Return ResourceManager.GetString("DescTaxFreeProductFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTaxFreeProvider() As String
            Get
                Return ResourceManager.GetString("DescTaxFreeProvider", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTenderValuesAsDecimal() As String
            Get
                Return ResourceManager.GetString("DescTenderValuesAsDecimal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTestNorsaToID() As String
            Get
                Return ResourceManager.GetString("DescTestNorsaToID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillAddressLine1() As String
            Get
                Return ResourceManager.GetString("DescTillAddressLine1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillAddressLine2() As String
            Get
                Return ResourceManager.GetString("DescTillAddressLine2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillAddressLine3() As String
            Get
                Return ResourceManager.GetString("DescTillAddressLine3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillAddressLine4() As String
            Get
                Return ResourceManager.GetString("DescTillAddressLine4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillMerchantName() As String
            Get
                Return ResourceManager.GetString("DescTillMerchantName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillNumber() As String
            Get
                Return ResourceManager.GetString("DescTillNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillOperatorID() As String
            Get
                Return ResourceManager.GetString("DescTillOperatorID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillPhoneNumber() As String
            Get
                Return ResourceManager.GetString("DescTillPhoneNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillReceiptNumber() As String
            Get
                Return ResourceManager.GetString("DescTillReceiptNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillRefText1() As String
            Get
                Return ResourceManager.GetString("DescTillRefText1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillRefText2() As String
            Get
                Return ResourceManager.GetString("DescTillRefText2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillRefText3() As String
            Get
                Return ResourceManager.GetString("DescTillRefText3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillRefText4() As String
            Get
                Return ResourceManager.GetString("DescTillRefText4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTillSiteNumber() As String
            Get
                Return ResourceManager.GetString("DescTillSiteNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTMSTaskDescription() As String
            Get
                Return ResourceManager.GetString("DescTMSTaskDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTMSTaskName() As String
            Get
                Return ResourceManager.GetString("DescTMSTaskName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTMSTaskStart() As String
            Get
                Return ResourceManager.GetString("DescTMSTaskStart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTMSTaskType() As String
            Get
                Return ResourceManager.GetString("DescTMSTaskType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTrack2EndID() As String
            Get
                Return ResourceManager.GetString("DescTrack2EndID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescTrack2StartID() As String
            Get
                Return ResourceManager.GetString("DescTrack2StartID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescWindowsFontName() As String
            Get
                Return ResourceManager.GetString("DescWindowsFontName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescWindowsFontSize() As String
            Get
                Return ResourceManager.GetString("DescWindowsFontSize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescWindowsPrinterName() As String
            Get
                Return ResourceManager.GetString("DescWindowsPrinterName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectIntegration() As String
            Get
                Return ResourceManager.GetString("DirectIntegration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectSerialBaudRate() As String
            Get
                Return ResourceManager.GetString("DirectSerialBaudRate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectSerialDatabit() As String
            Get
                Return ResourceManager.GetString("DirectSerialDatabit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectSerialFlowControl() As String
            Get
                Return ResourceManager.GetString("DirectSerialFlowControl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectSerialPaperCutSequence() As String
            Get
                Return ResourceManager.GetString("DirectSerialPaperCutSequence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectSerialParity() As String
            Get
                Return ResourceManager.GetString("DirectSerialParity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectSerialPrinterPort() As String
            Get
                Return ResourceManager.GetString("DirectSerialPrinterPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectSerialStopbit() As String
            Get
                Return ResourceManager.GetString("DirectSerialStopbit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisableKeyEntryOnUI() As String
            Get
                Return ResourceManager.GetString("DisableKeyEntryOnUI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DonationsEnabled() As String
            Get
                Return ResourceManager.GetString("DonationsEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E2eeEnabled() As String
            Get
                Return ResourceManager.GetString("E2eeEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EcommDirectGatewayUrl() As String
            Get
                Return ResourceManager.GetString("EcommDirectGatewayUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EcommGatewayUrl() As String
            Get
                Return ResourceManager.GetString("EcommGatewayUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EcommIntegrationMode() As String
            Get
                Return ResourceManager.GetString("EcommIntegrationMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EcommMID() As String
            Get
                Return ResourceManager.GetString("EcommMID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EcommVendorId() As String
            Get
                Return ResourceManager.GetString("EcommVendorId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EposType() As String
            Get
                Return ResourceManager.GetString("EposType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FontBold() As String
            Get
                Return ResourceManager.GetString("FontBold", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GratuityPromptAdditionalText() As String
            Get
                Return ResourceManager.GetString("GratuityPromptAdditionalText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GratuityPromptTypeOption() As String
            Get
                Return ResourceManager.GetString("GratuityPromptTypeOption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GratuityPromptTypePercentageValues() As String
            Get
                Return ResourceManager.GetString("GratuityPromptTypePercentageValues", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GuardlianListenerPort() As String
            Get
                Return ResourceManager.GetString("GuardlianListenerPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HttpsPrefix() As String
            Get
                Return ResourceManager.GetString("HttpsPrefix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IFSFIntegration() As String
            Get
                Return ResourceManager.GetString("IFSFIntegration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InstallationType() As String
            Get
                Return ResourceManager.GetString("InstallationType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IntegrationKey() As String
            Get
                Return ResourceManager.GetString("IntegrationKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IntegrationPassword() As String
            Get
                Return ResourceManager.GetString("IntegrationPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IntegrationType() As String
            Get
                Return ResourceManager.GetString("IntegrationType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LineFeedsBeforePapercut() As String
            Get
                Return ResourceManager.GetString("LineFeedsBeforePapercut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LiveNorsaToID() As String
            Get
                Return ResourceManager.GetString("LiveNorsaToID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LogLevel() As String
            Get
                Return ResourceManager.GetString("LogLevel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LogXmlTransaction() As String
            Get
                Return ResourceManager.GetString("LogXmlTransaction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LogXmlTransactionFile() As String
            Get
                Return ResourceManager.GetString("LogXmlTransactionFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MakeReceiptsAvailabletoClient() As String
            Get
                Return ResourceManager.GetString("MakeReceiptsAvailabletoClient", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MerchantLanguageCode() As String
            Get
                Return ResourceManager.GetString("MerchantLanguageCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MerchantsAcquirer() As String
            Get
                Return ResourceManager.GetString("MerchantsAcquirer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MspPassword() As String
            Get
                Return ResourceManager.GetString("MspPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MspUrl() As String
            Get
                Return ResourceManager.GetString("MspUrl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MspUserId() As String
            Get
                Return ResourceManager.GetString("MspUserId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObscureCardNumber() As String
            Get
                Return ResourceManager.GetString("ObscureCardNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObscureCardOfflineMode() As String
            Get
                Return ResourceManager.GetString("ObscureCardOfflineMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObscureE2eeOffline() As String
            Get
                Return ResourceManager.GetString("ObscureE2eeOffline", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OfflineModeEnabled() As String
            Get
                Return ResourceManager.GetString("OfflineModeEnabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OnlinePin() As String
            Get
                Return ResourceManager.GetString("OnlinePin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OPOSPrinterName() As String
            Get
                Return ResourceManager.GetString("OPOSPrinterName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P2pePed() As String
            Get
                Return ResourceManager.GetString("P2pePed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PartialFuelAuthorisation() As String
            Get
                Return ResourceManager.GetString("PartialFuelAuthorisation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PayrouterClientID() As String
            Get
                Return ResourceManager.GetString("PayrouterClientID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PayrouterClientID2() As String
            Get
                Return ResourceManager.GetString("PayrouterClientID2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PayrouterMerchantID() As String
            Get
                Return ResourceManager.GetString("PayrouterMerchantID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PayrouterMerchantID2() As String
            Get
                Return ResourceManager.GetString("PayrouterMerchantID2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PayrouterPassword() As String
            Get
                Return ResourceManager.GetString("PayrouterPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PedLanguage() As String
            Get
                Return ResourceManager.GetString("PedLanguage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintBoldControl() As String
            Get
                Return ResourceManager.GetString("PrintBoldControl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintCustCopyAuthorisedReceipts() As String
            Get
                Return ResourceManager.GetString("PrintCustCopyAuthorisedReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintCustCopyCancelledReceipts() As String
            Get
                Return ResourceManager.GetString("PrintCustCopyCancelledReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintCustCopyDeclinedReceipts() As String
            Get
                Return ResourceManager.GetString("PrintCustCopyDeclinedReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintCustomerHeader() As String
            Get
                Return ResourceManager.GetString("PrintCustomerHeader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintCustomerReceiptFirst() As String
            Get
                Return ResourceManager.GetString("PrintCustomerReceiptFirst", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrinterType() As String
            Get
                Return ResourceManager.GetString("PrinterType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintMerchantHeader() As String
            Get
                Return ResourceManager.GetString("PrintMerchantHeader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintMerchCopyAuthorisedReceipts() As String
            Get
                Return ResourceManager.GetString("PrintMerchCopyAuthorisedReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintMerchCopyCancelledReceipts() As String
            Get
                Return ResourceManager.GetString("PrintMerchCopyCancelledReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintMerchCopyDeclinedReceipts() As String
            Get
                Return ResourceManager.GetString("PrintMerchCopyDeclinedReceipts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintNormalControl() As String
            Get
                Return ResourceManager.GetString("PrintNormalControl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintRefundSignature() As String
            Get
                Return ResourceManager.GetString("PrintRefundSignature", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintReports() As String
            Get
                Return ResourceManager.GetString("PrintReports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PromptPrintTappedReceipt() As String
            Get
                Return ResourceManager.GetString("PromptPrintTappedReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReceiptConfirmMode() As String
            Get
                Return ResourceManager.GetString("ReceiptConfirmMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReceiptFileLocation() As String
            Get
                Return ResourceManager.GetString("ReceiptFileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReceiptFileName() As String
            Get
                Return ResourceManager.GetString("ReceiptFileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReceiptInfoMode() As String
            Get
                Return ResourceManager.GetString("ReceiptInfoMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReferralHandling() As String
            Get
                Return ResourceManager.GetString("ReferralHandling", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReferralPassword() As String
            Get
                Return ResourceManager.GetString("ReferralPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReportLocation() As String
            Get
                Return ResourceManager.GetString("ReportLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReprintReceipt() As String
            Get
                Return ResourceManager.GetString("ReprintReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RetailCloudPassword() As String
            Get
                Return ResourceManager.GetString("RetailCloudPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RMSReceiptPrinterType() As String
            Get
                Return ResourceManager.GetString("RMSReceiptPrinterType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SemiIntTCPIPAddress() As String
            Get
                Return ResourceManager.GetString("SemiIntTCPIPAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SemiIntTCPPort() As String
            Get
                Return ResourceManager.GetString("SemiIntTCPPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerIPAddress() As String
            Get
                Return ResourceManager.GetString("ServerIPAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerListenerPort() As String
            Get
                Return ResourceManager.GetString("ServerListenerPort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerLogFileLocation() As String
            Get
                Return ResourceManager.GetString("ServerLogFileLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerLogFileName() As String
            Get
                Return ResourceManager.GetString("ServerLogFileName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerPortNumber() As String
            Get
                Return ResourceManager.GetString("ServerPortNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerXSDLocation() As String
            Get
                Return ResourceManager.GetString("ServerXSDLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SplitCardTendering() As String
            Get
                Return ResourceManager.GetString("SplitCardTendering", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreeClient() As String
            Get
                Return ResourceManager.GetString("TaxfreeClient", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreeLogoLocation() As String
            Get
                Return ResourceManager.GetString("TaxfreeLogoLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreeLogoName() As String
            Get
                Return ResourceManager.GetString("TaxfreeLogoName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreeMerchant() As String
            Get
                Return ResourceManager.GetString("TaxfreeMerchant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreePrintCustomer() As String
            Get
                Return ResourceManager.GetString("TaxfreePrintCustomer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreePrintForm() As String
            Get
                Return ResourceManager.GetString("TaxfreePrintForm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreePrintMerchant() As String
            Get
                Return ResourceManager.GetString("TaxfreePrintMerchant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreeProductLocation() As String
            Get
                Return ResourceManager.GetString("TaxfreeProductLocation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TaxfreeProvider() As String
            Get
                Return ResourceManager.GetString("TaxfreeProvider", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TenderValuesAsDecimal() As String
            Get
                Return ResourceManager.GetString("TenderValuesAsDecimal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TestNorsaToID() As String
            Get
                Return ResourceManager.GetString("TestNorsaToID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillAddressLine1() As String
            Get
                Return ResourceManager.GetString("TillAddressLine1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillAddressLine2() As String
            Get
                Return ResourceManager.GetString("TillAddressLine2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillAddressLine3() As String
            Get
                Return ResourceManager.GetString("TillAddressLine3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillAddressLine4() As String
            Get
                Return ResourceManager.GetString("TillAddressLine4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillMerchantName() As String
            Get
                Return ResourceManager.GetString("TillMerchantName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillNumber() As String
            Get
                Return ResourceManager.GetString("TillNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillOperatorID() As String
            Get
                Return ResourceManager.GetString("TillOperatorID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillPhoneNumber() As String
            Get
                Return ResourceManager.GetString("TillPhoneNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillReceiptNumber() As String
            Get
                Return ResourceManager.GetString("TillReceiptNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillRefText1() As String
            Get
                Return ResourceManager.GetString("TillRefText1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillRefText2() As String
            Get
                Return ResourceManager.GetString("TillRefText2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillRefText3() As String
            Get
                Return ResourceManager.GetString("TillRefText3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillRefText4() As String
            Get
                Return ResourceManager.GetString("TillRefText4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TillSiteNumber() As String
            Get
                Return ResourceManager.GetString("TillSiteNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TMSTaskDescription() As String
            Get
                Return ResourceManager.GetString("TMSTaskDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TMSTaskName() As String
            Get
                Return ResourceManager.GetString("TMSTaskName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TMSTaskStart() As String
            Get
                Return ResourceManager.GetString("TMSTaskStart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TMSTaskType() As String
            Get
                Return ResourceManager.GetString("TMSTaskType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Track2EndID() As String
            Get
                Return ResourceManager.GetString("Track2EndID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Track2StartID() As String
            Get
                Return ResourceManager.GetString("Track2StartID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UseRetailCloud() As String
            Get
                Return ResourceManager.GetString("UseRetailCloud", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WindowsFontName() As String
            Get
                Return ResourceManager.GetString("WindowsFontName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WindowsFontSize() As String
            Get
                Return ResourceManager.GetString("WindowsFontSize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WindowsPrinterName() As String
            Get
                Return ResourceManager.GetString("WindowsPrinterName", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
