' Runs card-payment operations for a till. Most public Process methods follow the same steps:
' check folders on the configured drive, show a background splash, hand the work to an
' IGuardianProcessor, tear the screens down and reset the thread culture. The constructor chooses
' that processor from the configured integration type. The direct processor also gets the receipt
' callback; the socket processor gets only the device callback, which is DeviceRequestHandler.
' While the processor runs, it calls DeviceRequestHandler for every screen, input or print step.
' The handler passes the request through a shared field to ProcessDeviceRequest on the UI
' dispatcher and returns the same RequestDetails with results filled in.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.GuardianServer.GuardianServerUtils
Imports System.Xml.Serialization
Imports Zenvito.Library.IfsfPacket
Imports Zenvito.Library.GuardianClient.GuardianClientUtils
Imports System.Windows.Threading

''' <summary>
''' An instance keeps one UI session at a time. _mainInterface is created lazily by the first device
''' request and dropped after each operation, so the next operation starts with fresh forms on the
''' same background window.
''' </summary>
Class ProcessTransaction

#Region "Private data members"

    Private _errorInfo As Common.ErrorInfo
    Private _guardianProcessor As IGuardianProcessor
    Private _tillInformation As TransactionData.TillInformation
    Private _configuration As GuardianConfig
    Private _directRequest As Boolean = False
    Private _cardRequest As CardServiceRequest
    Private _deviceRequestHandler As HandleDeviceRequest
    Private _receiptDataHandler As HandleReceiptData
    Private _transInfo As TransactionData.TransactionInfo

    ''' <summary>
    ''' Hand-off slot between DeviceRequestHandler and ProcessDeviceRequest. The handler writes the
    ''' incoming request here, the dispatched method reads and updates it, and the handler reads it
    ''' back. PrintReceipt also reads its MerchantReceipt flag from here.
    ''' </summary>
    Private _deviceRequestDetails As Common.RequestDetails

    ''' <summary>
    ''' Created on demand in ProcessDeviceRequest. It is set to Nothing after a FinishTransforUI
    ''' request and again by each public operation once it finishes.
    ''' </summary>
    Private _mainInterface As WPFClient.MainInterface
    ''' <summary>
    ''' Field initialisers run as part of construction, so this is the dispatcher of the thread that
    ''' created the object. Every device request is marshalled onto it.
    ''' </summary>
    Private _mainDispatcher As Dispatcher = Dispatcher.CurrentDispatcher

    ''' <summary>
    ''' One background window per instance. It is shown at the start of each operation and closed by
    ''' FinishTransaction only when the transaction form reported a clean close.
    ''' </summary>
    Private _splashBackground As New WPFClient.Background
    ''' <summary>
    ''' Configured by ConfigurePrinterObject in the PrintReceipt branch just before PrintReceipt is
    ''' called; PrintReceipt uses it without further setup.
    ''' </summary>
    Private _oPrinter As Printer.IPrinter
    Private _clientUtils As New GuardianClientUtils

    ''' <summary>
    ''' Drive root passed to the config loader and to CheckFoldersandPermissions at the start of
    ''' every operation. It becomes C:\ when the caller passes a blank value.
    ''' </summary>
    Private _defaultDrive As String = ""

#End Region


#Region "Constructor(s)"
    ''' <summary>
    ''' Builds the shared services in a fixed order. Every later call relies on _configuration and
    ''' _guardianProcessor being set here.
    ''' </summary>
    Public Sub New(ByRef tillDetails As TillInformation, ByVal drive As String)

        ' If either argument is Nothing, only an error is logged. No handlers, configuration,
        ' logging or processor are set up on this path.
        If tillDetails Is Nothing Or drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null values(s) passed", 0, _errorInfo)
        Else
            ' somethign better then this will be needed
            _deviceRequestHandler = New HandleDeviceRequest(AddressOf DeviceRequestHandler)
            ' Both delegates must exist before the processor is built further down, because they
            ' are passed into its constructor.
            _receiptDataHandler = New HandleReceiptData(AddressOf ReceiptDataHandler)
            _tillInformation = GetInternalTillInformationObject(tillDetails)

            ' A blank or whitespace-only drive, for example "  ", falls back to C:\ so config
            ' loading and folder checks always get a root.
            If drive Is Nothing OrElse drive.Trim = "" Then
                drive = "C:\"
            End If

            _defaultDrive = drive
            ' The next line is the first to read _configuration, so every later step in the
            ' constructor depends on this load.
            GuardianConfigConstants.LoadGuardianConfig(_configuration, _defaultDrive)
            ' The receipt-header flags come from the server configuration and overwrite whatever
            ' the till data passed in held.
            _tillInformation.PrintHeaderInfoOnMerchantReceipt = _configuration.ServerConfig.PrintMerchantHeader
            _tillInformation.PrintHeaderInfoOnCustomerReceipt = _configuration.ServerConfig.PrintCustomerHeader

            ' Setup local logging (if necessary)
            Dim intLogging As Integer = 0
            ' LogLevel 0 selects the All severity. Any other value is cast straight to
            ' LogFileSeverity further down, so a LogLevel of 3 becomes severity value 3.
            If (_configuration.AdminConfig.LogLevel = 0) Then
                intLogging = Common.ApplicationLog.LogFileSeverity.All
            Else
                intLogging = _configuration.AdminConfig.LogLevel
            End If

            Dim logFileLocation As String = ""
            Dim logFileName As String = ""

            ' Direct integration logs to the server's log location, socket integration to the
            ' client's. This matches the processor chosen at the end of the constructor.
            If (_configuration.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.Direct) Then
                logFileLocation = _configuration.ServerConfig.LogFileLocation
                logFileName = _configuration.ServerConfig.LogFileName
            Else
                logFileLocation = _configuration.ClientConfig.LogFileLocation
                logFileName = _configuration.ClientConfig.LogFileName
            End If

            ' The log path is the parsed folder followed by the file name. Logging is initialised
            ' here, before AddinLog starts and before any processor is created.
            Common.ApplicationLog.InitialiseLogging(Common.ApplicationLog.LogOutputType.SimpleFile, Common.TextUtils.Concatenate(Common.FileSystem.ParsePath(logFileLocation), logFileName), True, CType(intLogging, Common.ApplicationLog.LogFileSeverity), 18, True, True, True, 1024 * 1024)

            Dim tmpLogger As New AddinLog()

            tmpLogger.StartLog(False)
            ' The merchant language set here supplies the localised strings used later, such as
            ' the waiting message sent at the start of each operation.
            Localisation.LocalisationLibrary.IntialiseLibrary(_configuration.ServerConfig.MerchantLanguageCode)

            ' Guardian processor
            If (_configuration.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.Direct) Then
                ' Only the direct processor receives _receiptDataHandler, so ReceiptDataHandler is
                ' called back only in direct integration.
                _guardianProcessor = New DirectGuardianProcessor(_deviceRequestHandler, _receiptDataHandler, _configuration, _tillInformation)
                _directRequest = True
            Else
                _guardianProcessor = New SocketGuardianProcessor(_deviceRequestHandler, _tillInformation, _configuration)
            End If

        End If

    End Sub
#End Region

#Region "Methods (private)"

    ''' <summary>
    ''' Runs on the UI dispatcher and is reached through DeviceRequestHandler. It reads the request
    ''' from _deviceRequestDetails and writes results back into that same object. Success is set
    ''' only by the branches that set it, so requests such as DisplayMessage come back with the
    ''' Success value they arrived with.
    ''' </summary>
    Private Sub ProcessDeviceRequest()
        Try
            ' Creating forms on demand means the first request of an operation builds a fresh
            ' interface; that request is the waiting message sent by SetupTransaction or
            ' ProcessTransaction.
            If _mainInterface Is Nothing Then
                _mainInterface = New WPFClient.MainInterface
            End If

            ' Set configuration details
            _mainInterface.Config = _configuration

            ' Set main owner to display which is always the Background
            _mainInterface.OwnerForm = _splashBackground

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "DeviceRequest Received [" & _deviceRequestDetails.ToString & "]")

            ' Finishing the UI closes the forms and drops the interface, so any later request from
            ' this instance creates a new one.
            If _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.FinishTransforUI Then

                ' Close transaction screens and cancel any standing messages on display
                _mainInterface.CancelDisplayMessage()

                ' Success is reported only when CloseTransForm returns 0. FinishTransaction uses
                ' that flag to decide whether to close the background window.
                If _mainInterface.CloseTransForm() = 0 Then
                    _deviceRequestDetails.Success = True
                End If

                ' Release forms...
                _mainInterface = Nothing

            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.CancelSplitTender Then
                ' Close transaction screens and cancel any standing messages on display
                _mainInterface.CancelDisplayMessage()

                ' Unlike the finish case, the interface is kept here, so the next request of the
                ' same transaction reuses the same forms.
                If _mainInterface.CloseSplitTenderForm = 0 Then
                    _deviceRequestDetails.Success = True
                End If

            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.DisplayMessage Then
                ' Display message, normally activating a form
                _mainInterface.StartUpDisplay()

            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.EndDisplayMessage Then
                ' End a message display
                _mainInterface.EndDisplay()

            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.PrintReceipt Then

                ' If printer setup returns False, nothing is printed and Success keeps its
                ' incoming value. Otherwise Success mirrors the PrintReceipt result: true for 0,
                ' false for anything else.
                If _clientUtils.ConfigurePrinterObject(_oPrinter, _configuration, Nothing) Then
                    If PrintReceipt(_deviceRequestDetails.ReceiptTextLines) = 0 Then
                        _deviceRequestDetails.Success = True
                    Else
                        _deviceRequestDetails.Success = False
                    End If
                End If
            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.CheckTransactionCancelled Then
                ' Check if transaction has been cancelled and return flag on the request
                _deviceRequestDetails.TransactionCancelled = _mainInterface.TransactionCancelled
                ' Status checks like this one only read a flag from the interface, and they always
                ' report Success.
                _deviceRequestDetails.Success = True
            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.CheckKeyPadVisible Then
                _deviceRequestDetails.KeyPadVisible = _mainInterface.KeyPadDisplayed
                _deviceRequestDetails.Success = True
            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.CheckSplitTenderPressed Then
                _deviceRequestDetails.SplitTenderButtonPressed = _mainInterface.SplitTenderPressed
                _deviceRequestDetails.Success = True
            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.OdometerEntryDetails _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetPumpController _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetBarcode _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetRegistration _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetVechicleNumber _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetAmountEntry _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetIntegerEntry _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.SelectProduct _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetVoucherNumber _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetAgeVerification _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetRewardsCardNumber _
                OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetTaxfreeToken Then

                ' Input requests hand the whole request object to the interface, which collects
                ' the value on it. Only the cancel flag is copied back here; Success is not set in
                ' this branch.
                _mainInterface.Request = _deviceRequestDetails
                _mainInterface.GetInputValue()
                _deviceRequestDetails.TransactionCancelled = _mainInterface.TransactionCancelled

            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.CheckKeyCardButtonPressed Then
                _deviceRequestDetails.KeyCardButtonPressed = _mainInterface.KeyCardPressed
                _deviceRequestDetails.Success = True

            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.CheckGetToken Then
                ' No Cases as yet
            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.CheckAllSplitTendersCancelled Then
                ' Same input flow as above, but the cancel flag returned is whether all split
                ' tenders were cancelled, and Success is always set.
                _mainInterface.Request = _deviceRequestDetails
                _mainInterface.GetInputValue()
                _deviceRequestDetails.TransactionCancelled = _mainInterface.AllSplitTendersCancelled
                _deviceRequestDetails.Success = True

            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetTaxfreeTokenNumber Then
                ' Besides the cancel flag, this branch copies the passport and phone-number button
                ' states back onto the request, so the caller can tell which button was pressed.
                _mainInterface.Request = _deviceRequestDetails
                _mainInterface.GetInputValue()
                _deviceRequestDetails.TransactionCancelled = _mainInterface.TransactionCancelled
                _deviceRequestDetails.Success = True

                ' this is not great... but just go with it at the moment 

                _deviceRequestDetails.TaxfreeTokenPassportPressed = _mainInterface.PassportPressed
                _deviceRequestDetails.TaxfreeTokenPhoneNumberPressed = _mainInterface.PhoneNumberPressed
            ElseIf _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.CheckCancelPressed Then
                ' Check Cancel Key Pressed
                _mainInterface.Request = _deviceRequestDetails
                ' Success is set once GetInputValue returns, whatever was pressed. The waiting
                ' message at the start of each operation is sent as this request type.
                _mainInterface.GetInputValue()
                _deviceRequestDetails.Success = True
            Else
                ' Just clear the background message in case something is there
                ' should be blank 
                _splashBackground.UpdateDisplay("")

                ' Cancel any standing message
                _mainInterface.CancelDisplayMessage()

                ' Assign requestDetail to interface module
                _mainInterface.Request = _deviceRequestDetails
                ' Any request type not matched above takes this generic path. It first clears the
                ' background text and any standing message, then collects input through the
                ' interface.
                _mainInterface.GetInputValue()
                _deviceRequestDetails.TransactionCancelled = _mainInterface.TransactionCancelled

                ' Set decision point if required
                If _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.DecisionPoint _
                    OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.ChoicePoint _
                    OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetToken _
                    OrElse _deviceRequestDetails.TypeofRequest = Common.RequestConstants.RequestType.GetInput Then

                    ' ReturnValue is copied only for these four choice and input types. Other
                    ' generic requests return with only the cancel flag updated.
                    _deviceRequestDetails.ReturnValue = _mainInterface.Request.ReturnValue

                End If

            End If
            ' Set whenever the chosen branch finishes without throwing, including branches that
            ' change nothing else on the request.
            _deviceRequestDetails.RequestSuccessfullySent = True

        Catch ex As Exception
            ' An exception anywhere above marks the request as not delivered. Success keeps
            ' whatever value it had reached before the throw.
            _deviceRequestDetails.RequestSuccessfullySent = False
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, ex.Message)
        End Try

        ' Force message process
        System.Windows.Forms.Application.DoEvents()

        ' The DoEvents call just above pumps pending window messages first, so display changes are
        ' processed before control returns to DeviceRequestHandler.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, "DeviceResponse [" & _deviceRequestDetails.ToString & "]")

    End Sub

    ''' <summary>
    ''' Shows the background and sends a CheckCancelPressed request carrying the waiting message,
    ''' then makes sure till information exists. Returns 0 when till info is already set or can be
    ''' taken from the configuration, and 1 otherwise.
    ''' </summary>
    Private Function SetupTransaction() As Integer
        Dim ret As Integer = 1

        ' Setup interface

        ' Display message to screen around background
        ' Message that shows while interface activates
        _splashBackground.GuardianConfig = _configuration
        _splashBackground.Show()

        Dim deviceRequest As New Common.RequestDetails
        deviceRequest.TypeofRequest = Common.RequestConstants.RequestType.CheckCancelPressed
        deviceRequest.Message = Localisation.LocalisationLibrary.GetLocalisedString(Localisation.LocalisationLibrary.MessageStrings.WaitingForCommand)
        ' Called directly rather than by the processor, but it still goes through the dispatcher
        ' and creates the interface for the operation.
        DeviceRequestHandler(deviceRequest)
        deviceRequest = Nothing

        ' Get Till information
        If _tillInformation Is Nothing Then
            ' This branch is reached only when the field is Nothing; till info set by the
            ' constructor or the TillInfo property is kept as it is.
            If _configuration.CommonConfig.TillInformation IsNot Nothing Then
                _tillInformation = _configuration.CommonConfig.TillInformation
                ret = 0
            Else
                ' Generate new TillInfo
                If CreateTillInfo(_tillInformation) <> 0 Then
                    ' ret stays 1 on this path whatever CreateTillInfo returns.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "TillInformation was not populated and could not create TillInformation object from file")
                End If
            End If
        Else
            ret = 0
        End If


        Return ret
    End Function

    ''' <summary>
    ''' Sends FinishTransforUI through the same handler the processor uses. The background is closed
    ''' only when Success comes back true, which happens only when CloseTransForm returned 0.
    ''' </summary>
    Private Sub FinishTransaction()

        ' Create deviceRequest
        Dim deviceRequest As New Common.RequestDetails
        deviceRequest.TypeofRequest = Common.RequestConstants.RequestType.FinishTransforUI
        Dim deviceResponse As New Common.RequestDetails


        ' Remove transaction screens
        deviceResponse = DeviceRequestHandler(deviceRequest)
        If deviceResponse.Success = True Then
            _splashBackground.Close()
        End If

    End Sub

    ' Voids are done slightly differently
    Private Function ProcessVoidRequest(ByRef txnInfo As TransactionData.TransactionInfo) As Integer
        ' ret stays 1 if the folder check fails or an exception is thrown. Otherwise it is the
        ' processor's own void result, passed through unchanged.
        Dim ret As Integer = 1
        Dim tmpLogger As New AddinLog

        Try
            ' Each operation begins with this check. If it fails, no screen is shown and nothing
            ' reaches the processor.
            If CheckFoldersandPermissions(_defaultDrive) = 0 Then

                ' The SetupTransaction result is not checked, so the void goes ahead even when
                ' till information could not be found.
                Call SetupTransaction()

                ret = _guardianProcessor.VoidTransaction(txnInfo)

                ' Skipped if VoidTransaction throws; in that case the catch below logs the
                ' exception and ret stays 1.
                Call FinishTransaction()

                ' Release forms...
                _mainInterface = Nothing
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        ' Reset culture back to thread
        ' This might be needed if the cash register is
        ' before the GUI is opened... need some way of checking this ...
        Localisation.LocalisationLibrary.ResetCulture()

        ' The culture reset just above runs on every path, including failures and exceptions,
        ' before the result is returned.
        Return ret

    End Function
#End Region

#Region "Methods (public)"

    ''' <summary>
    ''' Process a normal transaction
    ''' </summary>
    ''' <param name="txnInfo">Details of the transaction</param>
    ''' <returns>zero if successful, one if failed</returns>
    ''' <remarks></remarks>
    Public Function ProcessTransaction(ByRef txnInfo As TransactionData.TransactionInfo, ByVal customerReceiptDisabled As Boolean) As Integer

        ' Stays 1 for a Nothing argument, a failed folder check, a processor failure or an
        ' exception. It becomes 0 only when the processor's ProcessTransaction returns 0.
        Dim ret As Integer = 1

        If txnInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
        Else

            Try
                Dim tmpLogger As New AddinLog

                ' Work out if we need to show the pump details

                Dim showPumpDetails As Boolean = False
                ' Pump details are logged for these eight transaction types. Any other type is
                ' logged without them.
                If txnInfo.TransType = TransactionData.TransactionInfo.TransactionType.Purchase OrElse txnInfo.TransType = TransactionData.TransactionInfo.TransactionType.PurchaseWithCashback OrElse txnInfo.TransType = TransactionData.TransactionInfo.TransactionType.Preauthorisation OrElse txnInfo.TransType = TransactionData.TransactionInfo.TransactionType.Refund OrElse txnInfo.TransType = TransactionData.TransactionInfo.TransactionType.AuthorisationOnly OrElse txnInfo.TransType = TransactionData.TransactionInfo.TransactionType.PreauthorisationCompletion OrElse txnInfo.TransType = TransactionData.TransactionInfo.TransactionType.LoyaltyRedemptionOnly OrElse txnInfo.TransType = TransactionData.TransactionInfo.TransactionType.TaxfreeTransaction Then
                    showPumpDetails = True
                End If

                tmpLogger.LogStartTransaction(txnInfo, showPumpDetails)

                Dim deviceResponse As Common.RequestDetails
                ' On failure the splash, processor call and teardown are all skipped, but the
                ' start and end of the transaction are still logged below.
                If CheckFoldersandPermissions(_defaultDrive) = 0 Then

                    ' Create deviceRequest
                    deviceResponse = New Common.RequestDetails

                    ' Setup interface
                    ' Display message to screen around background
                    ' Message that shows while interface activates
                    _splashBackground.GuardianConfig = _configuration
                    ' This opens the operation the same way SetupTransaction does, but without its
                    ' till-information step.
                    _splashBackground.Show()

                    deviceResponse.TypeofRequest = Common.RequestConstants.RequestType.CheckCancelPressed
                    deviceResponse.Message = Localisation.LocalisationLibrary.GetLocalisedString(Localisation.LocalisationLibrary.MessageStrings.WaitingForCommand)
                    DeviceRequestHandler(deviceResponse)
                    deviceResponse = Nothing

                    ' The merchant currency from the server configuration replaces any currency
                    ' code the caller set.
                    txnInfo.CurrencyCode = _configuration.ServerConfig.MerchantsCurrency

                    ' txnInfo is passed by reference and the same object goes to the processor, so
                    ' anything the processor writes into it is visible to the caller afterwards.
                    If _guardianProcessor.ProcessTransaction(txnInfo, customerReceiptDisabled) <> 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed prcoessing transaction", 0, _errorInfo)
                    Else
                        ret = 0
                    End If

                    ' Runs after both success and failure, so the screens are closed before
                    ' returning.
                    Call FinishTransaction()

                    ' Release forms...
                    _mainInterface = Nothing
                End If

                ' Not reached if an exception is thrown above; in that case the end-of-transaction
                ' and end-of-log entries are not written.
                tmpLogger.LogEndTransaction(txnInfo)
                tmpLogger.EndLog()
            Catch ex As Exception
                ApplicationLog.LogException(ex)
            End Try
        End If

        ' Reset culture back to thread
        ' This might be needed if the cash register is
        ' before the GUI is opened... need some way of checking this ...
        Localisation.LocalisationLibrary.ResetCulture()

        Return ret

    End Function

    ''' <summary>
    ''' Voids a transaction that has already been processed
    ''' </summary>
    ''' <param name="transactionReference">reference number of the transaction</param>
    ''' <returns>0 if successful any error returns a positve integer</returns>
    ''' <remarks></remarks>
    Public Function ProcessVoidTransaction(ByVal transactionReference As Integer) As Integer

        ' Voids by numeric transaction reference only; every other field of the new txnInfo keeps
        ' its default value.
        Dim ret As Integer = 1
        Dim tmpLogger As New AddinLog

        Try
            tmpLogger.LogVoidTransaction(transactionReference)

            If CheckFoldersandPermissions(_defaultDrive) = 0 Then

                Call SetupTransaction()

                Dim txnInfo As New TransactionData.TransactionInfo
                txnInfo.TransactionReference = transactionReference
                If _guardianProcessor.VoidTransaction(txnInfo) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Failed voiding transaction. TransactionReference=", CStr(txnInfo.TransactionReference)), 0, _errorInfo)
                Else
                    ret = 0
                End If

                Call FinishTransaction()

                ' Release forms...
                _mainInterface = Nothing
            End If

            tmpLogger.EndLog()

            tmpLogger = Nothing
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        ' Reset culture back to thread
        ' This might be needed if the cash register is
        ' before the GUI is opened... need some way of checking this ...
        Localisation.LocalisationLibrary.ResetCulture()

        Return ret

    End Function

    ''' <summary>
    ''' Voids a transaction that has already been processed
    ''' </summary>
    ''' <param name="transactionReference">reference number of the transaction</param>
    ''' <returns>0 if successful any error returns a positve integer</returns>
    ''' <remarks></remarks>
    Public Function ProcessVoidTransaction(ByVal transactionReference As Integer, ByVal transactionRRN As String, ByVal clientTransactionReference As String) As Integer

        ' Same flow as the single-reference overload. It also puts the merchant reference number
        ' and the cloud client reference on the request passed to VoidTransaction.
        Dim ret As Integer = 1
        Dim tmpLogger As New AddinLog

        Try
            tmpLogger.LogVoidTransaction(transactionReference)

            If CheckFoldersandPermissions(_defaultDrive) = 0 Then

                Call SetupTransaction()

                Dim txnInfo As New TransactionData.TransactionInfo
                txnInfo.TransactionReference = transactionReference
                txnInfo.MerchantReferenceNumber = transactionRRN
                txnInfo.CloudClientTransactionReferenceGuid = clientTransactionReference

                If _guardianProcessor.VoidTransaction(txnInfo) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Failed voiding transaction. TransactionReference=", CStr(txnInfo.TransactionReference)), 0, _errorInfo)
                Else
                    ret = 0
                End If

                Call FinishTransaction()

                ' Release forms...
                _mainInterface = Nothing
            End If

            tmpLogger.EndLog()

            tmpLogger = Nothing
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        ' Reset culture back to thread
        ' This might be needed if the cash register is
        ' before the GUI is opened... need some way of checking this ...
        Localisation.LocalisationLibrary.ResetCulture()

        Return ret

    End Function

    ''' <summary>
    ''' Void a Transaction via the Transaction Reference
    ''' </summary>
    ''' <param name="transactionRRN"> Transaction Reference</param>
    ''' <returns>Return 0 for success and 1 for failure</returns>
    ''' <remarks>RRN entered by user instead of TRANSACTION</remarks>
    Public Function ProcessVoidTransaction(ByVal transactionRRN As String, ByVal voidAssociatedPreauths As Boolean) As Integer

        ' Unlike the other overloads, the logging and request building here sit outside any Try.
        ' The folder check, screens and culture reset are left to ProcessVoidRequest.
        Dim ret As Integer = 1
        Dim tmpLogger As New AddinLog

        tmpLogger.LogVoidTransaction(transactionRRN)

        Dim txnInfo As New TransactionData.TransactionInfo
        txnInfo.MerchantReferenceNumber = transactionRRN
        ' Passes the caller's choice about associated preauthorisations through to the processor
        ' on the same request object.
        txnInfo.VoidAssociatedPreauths = voidAssociatedPreauths

        If ProcessVoidRequest(txnInfo) <> 0 Then
            ' The reference written to this log entry is the RRN string rather than a numeric
            ' reference.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Failed voiding transaction. TransactionReference=", transactionRRN), 0, _errorInfo)
        Else
            ret = 0
        End If

        tmpLogger.EndLog()

        Return ret
    End Function

    Public Function ProcessFuelBalance(ByRef balanceInfo As FuelBalanceInfo) As Integer
        ' balanceInfo is passed by reference and handed to the processor together with a fresh
        ' txnInfo. The card number and scheme from txnInfo are logged only when the enquiry
        ' succeeds.
        Dim ret As Integer = 1
        Dim tmpLogger As New AddinLog

        Try
            tmpLogger.LogFuelBalanceStart()

            If CheckFoldersandPermissions(_defaultDrive) = 0 Then
                Call SetupTransaction()

                Dim txnInfo As New TransactionData.TransactionInfo
                If _guardianProcessor.FuelBalanceEnquiry(balanceInfo, txnInfo) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Fuel Balance Enquiry failed", 0, _errorInfo)
                Else
                    ret = 0
                    tmpLogger.LogFuelBalanceEnd(txnInfo.CardNumber, txnInfo.CardScheme, balanceInfo.ResponseCode, balanceInfo.CardBalance)
                End If

                Call FinishTransaction()

                ' Release forms...
                _mainInterface = Nothing
            End If

            tmpLogger.EndLog()

            tmpLogger = Nothing
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        Localisation.LocalisationLibrary.ResetCulture()

        Return ret

    End Function

    Public Function ProcessDuplicateReceipt(ByVal transactionReference As Integer) As Integer

        ' txnInfo is created before the Try, and only its TransactionReference is set before the
        ' processor is asked for the duplicate.
        Dim ret As Integer = 1
        Dim txnInfo As New TransactionData.TransactionInfo
        Dim tmpLogger As New AddinLog

        Try
            tmpLogger.LogDuplicateReceipt(transactionReference)

            If CheckFoldersandPermissions(_defaultDrive) = 0 Then

                Call SetupTransaction()

                txnInfo.TransactionReference = transactionReference
                If _guardianProcessor.DuplicateReceipt(txnInfo) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Failed printing duplicate receipt. TransactionReference=", CStr(txnInfo.TransactionReference)), 0, _errorInfo)
                Else
                    ret = 0
                End If

                Call FinishTransaction()

                ' Release forms...
                _mainInterface = Nothing
            End If

            tmpLogger.EndLog()

            tmpLogger = Nothing
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        Localisation.LocalisationLibrary.ResetCulture()

        Return ret

    End Function


    Public Function ProcessDuplicateReceipt(ByVal transactionReference As Integer, ByVal transactionRRN As String, ByVal cloudClientTransactionReference As String) As Integer

        ' Differs from the single-reference overload by also setting the RRN and cloud client
        ' reference, and by setting IsPaymentEnquiryRequired to True before asking for the
        ' duplicate.
        Dim ret As Integer = 1
        Dim txnInfo As New TransactionData.TransactionInfo
        Dim tmpLogger As New AddinLog

        Try
            tmpLogger.LogDuplicateReceipt(transactionReference)

            If CheckFoldersandPermissions(_defaultDrive) = 0 Then

                Call SetupTransaction()

                txnInfo.TransactionReference = transactionReference
                txnInfo.MerchantReferenceNumber = transactionRRN
                txnInfo.CloudClientTransactionReferenceGuid = cloudClientTransactionReference
                txnInfo.IsPaymentEnquiryRequired = True

                If _guardianProcessor.DuplicateReceipt(txnInfo) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Failed printing duplicate receipt. TransactionReference=", CStr(txnInfo.TransactionReference)), 0, _errorInfo)
                Else
                    ret = 0
                End If

                Call FinishTransaction()

                ' Release forms...
                _mainInterface = Nothing
            End If

            tmpLogger.EndLog()

            tmpLogger = Nothing
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        Localisation.LocalisationLibrary.ResetCulture()

        Return ret

    End Function

    Public Function ProcessReport(ByVal reportType As ReportHook.REPORTHOOK_REPORTTYPE, ByRef reportAsString As String) As Integer

        ' reportAsString is passed by reference and filled by GenerateReport. It is left as the
        ' caller passed it when the folder check fails.
        Dim ret As Integer = 1
        Dim tmpLogger As New AddinLog

        Try
            ' The CloseBatch setting from the server configuration is logged together with the
            ' report type.
            tmpLogger.LogReport(reportType, _configuration.ServerConfig.CloseBatch)

            If CheckFoldersandPermissions(_defaultDrive) = 0 Then

                Call SetupTransaction()

                ' Generate report
                If _guardianProcessor.GenerateReport(reportType, reportAsString) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed generating report", 0, _errorInfo)
                Else
                    ret = 0
                End If

                Call FinishTransaction()

                ' Release forms...
                _mainInterface = Nothing
            End If

            tmpLogger.EndLog()

            tmpLogger = Nothing
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        ' Reset culture back to thread
        ' This might be needed if the cash register is
        ' before the GUI is opened... need some way of checking this ...
        Localisation.LocalisationLibrary.ResetCulture()

        Return ret

    End Function

    ''' <summary>
    ''' Runs the task through GuardianServer.RunTask with the loaded configuration. There is no
    ''' splash screen, no device request and no processor call, and no status is returned.
    ''' </summary>
    Public Sub ProcessRunTask(ByVal task As RunTaskHook.GUARDIAN_TASKTYPE)
        Dim tmpLogger As New AddinLog()

        Try
            tmpLogger.LogRunTask(task)

            If CheckFoldersandPermissions(_defaultDrive) = 0 Then
                Dim taskRunner As New GuardianServer.RunTask(_configuration)

                taskRunner.Run(task)
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        ' Reset culture back to thread
        ' This might be needed if the cash register is
        ' before the GUI is opened... need some way of checking this ...
        Localisation.LocalisationLibrary.ResetCulture()

    End Sub
    ''' <summary>
    ''' Serialises the till data as XML to a fixed file path and returns 0. It returns 1 without
    ''' writing when the merchant name or the first address line is blank.
    ''' </summary>
    Public Function CreateTillInfo(ByRef tillData As TransactionData.TillInformation) As Integer
        Dim ret As Integer = 1

        Try
            ' Trim makes whitespace-only values count as blank, so a merchant name of "   " fails
            ' the check.
            If tillData.MerchantName.Trim <> "" AndAlso tillData.Address1.Trim <> "" Then
                ' If Serialize throws, the catch logs the exception and ret stays 1.
                Dim fs As New System.IO.StreamWriter("C:\norsato\guardian\TillInformation.xml")
                Dim serializer As New XmlSerializer(tillData.GetType)
                serializer.Serialize(fs, tillData)
                fs.Close()
                fs.Dispose()
                fs = Nothing
                ret = 0
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Callback handed to the processor and also used inside this class. On return, the ByRef
    ''' requestInfo holds whatever _deviceRequestDetails contains after the UI step, and that same
    ''' object is returned.
    ''' </summary>
    Public Function DeviceRequestHandler(ByRef requestInfo As Common.RequestDetails) As Common.RequestDetails
        Dim deviceResponse As New Common.RequestDetails

        Try
            _deviceRequestDetails = requestInfo

            ' Make sure running on the same thread of execution as UI
            _mainDispatcher.Invoke(New System.Action(AddressOf ProcessDeviceRequest))

            requestInfo = _deviceRequestDetails

            deviceResponse = requestInfo
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        ' If an exception is caught, a new empty RequestDetails is returned instead of the
        ' request.
        Return deviceResponse

    End Function

    ''' <summary>
    ''' Callback given only to the direct processor. Each receipt is forwarded to gAddReceipt
    ''' together with the current configuration.
    ''' </summary>
    Public Sub ReceiptDataHandler(ByVal receiptKind As ReceiptType, ByVal receiptData As String, ByVal cardNumber As String, ByVal signatureVerification As Boolean)
        gAddReceipt(True, receiptKind, receiptData, cardNumber, signatureVerification, _configuration)
    End Sub

    ''' <summary>
    ''' Joins the lines, prints them and cuts the paper according to the receipt kind. ret is set
    ''' before cutting, so a successful print returns 0 even if Cutpaper then throws.
    ''' </summary>
    Public Function PrintReceipt(ByVal ReceiptLines As String()) As Integer
        Dim ret As Integer = 1
        Dim i As Integer = 0
        Dim fullReceipt As String = ""

        Try
            ' Every line, including the last, is followed by the printer's newline string. For
            ' example, {"A","B"} becomes A, newline, B, newline.
            For i = 0 To ReceiptLines.Count - 1
                fullReceipt = fullReceipt & ReceiptLines(i) & _oPrinter.GetNewLineString
            Next

            _oPrinter.Open()

            If _oPrinter.Print(fullReceipt) = 0 Then
                ret = 0
            End If

            ' Cut paper if required
            If _deviceRequestDetails.MerchantReceipt = True Then
                If _configuration.ClientConfig.CutPaperAfterMerchantCopy = True Then
                    _oPrinter.Cutpaper()
                End If
            Else
                If _configuration.ClientConfig.CutPaperAfterCustomerCopy = True Then
                    _oPrinter.Cutpaper()
                End If
            End If

        Catch ex As Exception
            ' Left as this is in the Guradian socket... but need to think of a good reason for not logging
            ' it... probably as its logged in the _oPrinter currently
        Finally
            ' Runs even if Open, Print or Cutpaper throws. That exception is swallowed and the
            ' method returns 1.
            Try
                _oPrinter.Close()
            Catch ex As Exception
            End Try
        End Try

        Return ret

    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' The getter returns the till object prepared in the constructor. The setter replaces only
    ''' this field; the processor built in the constructor is not rebuilt.
    ''' </summary>
    Public Property TillInfo() As TransactionData.TillInformation
        ' Still don't like this - seems very proprietary (still hanging over from guardian server)

        Get
            Return _tillInformation
        End Get
        Set(ByVal value As TransactionData.TillInformation)
            If _tillInformation Is Nothing Then
                _tillInformation = New TransactionData.TillInformation
            End If
            _tillInformation = value
        End Set
    End Property
    Public Property CardRequest() As CardServiceRequest
        Get
            Return _cardRequest
        End Get
        Set(ByVal value As CardServiceRequest)
            _cardRequest = value
        End Set
    End Property
    Public Property TransInfo() As TransactionData.TransactionInfo
        Get
            Return _transInfo
        End Get
        Set(ByVal value As TransactionData.TransactionInfo)
            _transInfo = value
        End Set
    End Property

#End Region
#Region "Enumerations (public)"
    ''' <summary>
    ''' Each member has an explicit value from 0 to 5, so its number stays the same whatever order
    ''' the members are declared in.
    ''' </summary>
    Enum TXN_TYPE
        Transaction = 0
        NonGuiTransaction = 1
        TokenTransaction = 2
        VoidTransaction = 3
        RunTask = 4
        FuelBalance = 5
    End Enum

#End Region


End Class
