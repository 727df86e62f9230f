' Runs tax-free form operations (issue, void, reprint or any) for a till by passing a transaction
' to a GuardianServer.TaxfreeOperation and answering that operation's device requests on the UI
' thread. The constructor loads the configuration from the given drive, starts logging and builds
' the server operation with DeviceRequestHandler as its callback. Each Process method shows a
' splash window and sends a SHOW_MESSAGE request, then runs the operation, then sends
' CLOSE_TRANSACTION_FORM. During a run, DeviceRequestHandler hands each request to the dispatcher
' captured at construction, and ProcessDeviceRequest maps its type to a MainInterface action or to
' the printer. The shared field _deviceRequestDetails carries the request in and the response out.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.RequestConstants
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Communications
Imports Zenvito.Library.GuardianServer
Imports Zenvito.Library.GuardianServer.GuardianServerUtils
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.Printer
Imports Zenvito.Library.WPFClient

Friend Class ProcessTaxfreeOperation
	Private _errorInfo As ErrorInfo
	Private _taxfreeOperation As GuardianServer.TaxfreeOperation
	Private _tillInformation As TransactionData.TillInformation
	Private _configuration As GuardianConfig
	Private _deviceRequestHandler As HandleDeviceRequest
	Private _receiptDataHandler As HandleReceiptData
	''' <summary>
	''' Carries the current request into ProcessDeviceRequest and its response back out, because the
	''' Action sent to the dispatcher takes no arguments.
	''' </summary>
	Private _deviceRequestDetails As RequestDetails
	''' <summary>
	''' Created on the first device request and set back to Nothing after CLOSE_TRANSACTION_FORM, so
	''' each transaction builds its own MainInterface.
	''' </summary>
	Private _mainInterface As MainInterface

	''' <summary>
	''' Captured on the thread that constructs this object, and every device request is run there,
	''' so the object must be built on a thread whose dispatcher is running.
	''' </summary>
	Dim _mainDispatcher As System.Windows.Threading.Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
	''' <summary>
	''' Created once per instance. SetupTransaction shows it, FinishTransaction closes it only when
	''' the close request succeeds, and it is used as the owner form of MainInterface.
	''' </summary>
	Dim _splashBackground As Background = New Background()
	''' <summary>
	''' Set up again for each DISPLAY_RECEIPT or DISPLAY_TAXFREE_RECEIPT request by
	''' ConfigurePrinterObject. PrintReceipt relies on that having happened.
	''' </summary>
	Dim _oPrinter As IPrinter
	Dim _clientUtils As GuardianClientUtils = New GuardianClientUtils()
	Dim _defaultDrive As String = ""
	''' <summary>
	''' Chooses the print path in PrintReceipt: the raw line array for tax-free forms, or one joined
	''' string with paper feeds otherwise.
	''' </summary>
	Dim _taxfreeForm As Boolean = False

	''' <summary>
	''' When either argument is Nothing, this only logs, and _configuration and _taxfreeOperation
	''' stay Nothing. A later Process call then throws inside its Try and returns 1.
	''' </summary>
	Public Sub New(ByRef tillInformation As TillInformation, drive As String, suppressCustomerReceiptPrinting As Boolean)
		If tillInformation Is Nothing OrElse drive Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORLOG, "Null values(s) passed", 0, _errorInfo, -1)
		Else
			'Configure private variables
			_deviceRequestHandler = New HandleDeviceRequest(AddressOf DeviceRequestHandler)
			_receiptDataHandler = New HandleReceiptData(AddressOf ReceiptDataHandler)
			' Works on an internal copy of the till data. The two header flags set below are then
			' taken from the server configuration, not from the caller.
			_tillInformation = GuardianClientUtils.GetInternalTillInformationObject(tillInformation)
			_defaultDrive = drive
			' Fills _configuration from the given drive. This must come before any line that reads
			' the configuration.
			GuardianConfigConstants.LoadGuardianConfig(_configuration, _defaultDrive)
			_tillInformation.PrintHeaderInfoOnMerchantReceipt = _configuration.ServerConfig.PrintMerchantHeader
			_tillInformation.PrintHeaderInfoOnCustomerReceipt = _configuration.ServerConfig.PrintCustomerHeader

			'Start logging
			Dim logLevel As Integer = 0
			' A configured level of 0 means off and is passed to InitialiseLogging as -1. Any
			' other value goes through as it is, so 3 stays 3.
			If _configuration.AdminConfig.LogLevel = 0 Then 'Log level OFF was specified - switch OFF logging
				logLevel = -1
			Else
				logLevel = _configuration.AdminConfig.LogLevel
			End If
			Dim logFileDir As String = ""
			Dim logFileName As String = ""
			logFileDir = _configuration.ServerConfig.LogFileLocation
			logFileName = _configuration.ServerConfig.LogFileName
			' The log path is the configured directory, parsed as a Windows path, joined with the
			' configured file name.
			ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.FILE, TextUtils.Concatenate(FileSystem.ParsePath(logFileDir, FileSystem.OS.Windows), logFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), True, logLevel, 18, True, True, True, 1048576, False)

			'Put in logging for IfsfAddin - needed for stored procedures - entering this through the registry and the Logging control
			'screen does not appear to work
			Dim tmpLogger As AddinLog = New AddinLog()
			tmpLogger.StartLog(False)

			'Configure objects
			_taxfreeOperation = New GuardianServer.TaxfreeOperation(_deviceRequestHandler, _configuration, _tillInformation, suppressCustomerReceiptPrinting)
		End If
	End Sub

	''' <summary>
	''' Returns 1 unless ProcessOperation returns something else. Exceptions are swallowed, so a
	''' throw before ProcessOperation returns gives 1, while a throw in FinishTransaction keeps the
	''' code already returned.
	''' </summary>
	Public Function ProcessIssueForm(ByRef transactionInfo As TransactionData.TransactionInfo, customerReceiptDisabled As Boolean) As Integer
		Dim returnCode As Integer = 1 'FAILURE

		'Open waiting window - begin communication with server
		Try
			' Its return code isn't checked, so the operation starts whether or not till
			' information was found.
			SetupTransaction()

			'Do the work
			Dim tmpLogger As AddinLog = New AddinLog()
			tmpLogger.LogTaxfreeStartOperation(transactionInfo, TaxfreeHook.TAXFREEHOOK_OPERATION.INT_TF_ISSUENEWFORM)
			returnCode = _taxfreeOperation.ProcessOperation(transactionInfo, GuardianServerUtils.TaxfreeOperation.ISSUE_NEW_FORM)

			FinishTransaction()
			' A normal close already cleared this in ProcessDeviceRequest. Clearing it here as
			' well covers a close that threw before reaching that point.
			_mainInterface = Nothing

			' Only 1 is logged as a failure. Any other code, for example 0 or 2, is logged as
			' success.
			If returnCode = 1 Then
				tmpLogger.LogTaxfreeEndOperation(transactionInfo, False)
			Else
				tmpLogger.LogTaxfreeEndOperation(transactionInfo, True)
			End If
			tmpLogger = Nothing
		Catch ex As Exception
			'Note that individual Exceptions should already have been logged at their point of thrown
		End Try

		Return returnCode
	End Function

	''' <summary>
	''' Same sequence as ProcessIssueForm but runs VOID_FORM and does not clear _mainInterface
	''' afterwards.
	''' </summary>
	Public Function ProcessVoidForm(ByRef transactionInfo As TransactionData.TransactionInfo, customerReceiptDisabled As Boolean) As Integer
		Dim returnCode As Integer = 1 'FAILURE

		'Open waiting window - begin communication with server
		Try
			SetupTransaction()

			'Do the work
			Dim tmpLogger As AddinLog = New AddinLog()
			tmpLogger.LogTaxfreeStartOperation(transactionInfo, TaxfreeHook.TAXFREEHOOK_OPERATION.INT_TT_VOIDFORM)
			returnCode = _taxfreeOperation.ProcessOperation(transactionInfo, GuardianServerUtils.TaxfreeOperation.VOID_FORM)

			FinishTransaction()

			If returnCode = 1 Then
				tmpLogger.LogTaxfreeEndOperation(transactionInfo, False)
			Else
				tmpLogger.LogTaxfreeEndOperation(transactionInfo, True)
			End If
			tmpLogger = Nothing
		Catch ex As Exception
			'Note that individual Exceptions should already have been logged at their point of thrown
		End Try

		Return returnCode
	End Function

	''' <summary>
	''' Same sequence as ProcessIssueForm but runs REPRINT_FORM. As with void, _mainInterface is not
	''' cleared here.
	''' </summary>
	Public Function ProcessReprintForm(ByRef transactionInfo As TransactionData.TransactionInfo, customerReceiptDisabled As Boolean) As Integer
		Dim returnCode As Integer = 1 'FAILURE

		'Open waiting window - begin communication with server
		Try
			SetupTransaction()

			'Do the work
			Dim tmpLogger As AddinLog = New AddinLog()
			tmpLogger.LogTaxfreeStartOperation(transactionInfo, TaxfreeHook.TAXFREEHOOK_OPERATION.INT_TT_REPRINTFORM)
			returnCode = _taxfreeOperation.ProcessOperation(transactionInfo, GuardianServerUtils.TaxfreeOperation.REPRINT_FORM)

			FinishTransaction()

			If returnCode = 1 Then
				tmpLogger.LogTaxfreeEndOperation(transactionInfo, False)
			Else
				tmpLogger.LogTaxfreeEndOperation(transactionInfo, True)
			End If
			tmpLogger = Nothing
		Catch ex As Exception
			'Note that individual Exceptions should already have been logged at their point of thrown
		End Try

		Return returnCode
	End Function

	''' <summary>
	''' Same sequence as ProcessIssueForm but runs ANY_OPERATION, letting the server decide which
	''' tax-free action follows.
	''' </summary>
	Public Function ProcessAnyOperation(ByRef transactionInfo As TransactionData.TransactionInfo, customerReceiptDisabled As Boolean) As Integer
		Dim returnCode As Integer = 1 'FAILURE

		'Open waiting window - begin communication with server
		Try
			SetupTransaction()

			'Do the work
			Dim tmpLogger As AddinLog = New AddinLog()
			tmpLogger.LogTaxfreeStartOperation(transactionInfo, TaxfreeHook.TAXFREEHOOK_OPERATION.INT_TT_ANYOPERATION)
			returnCode = _taxfreeOperation.ProcessOperation(transactionInfo, GuardianServerUtils.TaxfreeOperation.ANY_OPERATION)

			FinishTransaction()

			If returnCode = 1 Then
				tmpLogger.LogTaxfreeEndOperation(transactionInfo, False)
			Else
				tmpLogger.LogTaxfreeEndOperation(transactionInfo, True)
			End If
			tmpLogger = Nothing
		Catch ex As Exception
			'Note that individual Exceptions should already have been logged at their point of thrown
		End Try

		Return returnCode
	End Function

	''' <summary>
	''' The server operation calls this as its callback, and SetupTransaction and FinishTransaction
	''' call it directly. It blocks until ProcessDeviceRequest has run on the captured dispatcher,
	''' then returns the updated request through both the ByRef parameter and the return value. If
	''' an exception is thrown, it returns a fresh, empty RequestDetails.
	''' </summary>
	Public Function DeviceRequestHandler(ByRef requestDetails As RequestDetails) As RequestDetails
		' Creates a request object and returns it to the server
		Dim returnObject As New RequestDetails
		Try
			_deviceRequestDetails = requestDetails
			' Dispatcher.Invoke is synchronous, so the next line reads the response
			' ProcessDeviceRequest wrote. When called from the dispatcher's own thread, it runs
			' the action directly.
			_mainDispatcher.Invoke(New Action(AddressOf ProcessDeviceRequest))
			requestDetails = _deviceRequestDetails
			returnObject = requestDetails
		Catch ex As Exception
			ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
		End Try

		Return returnObject

	End Function

	''' <summary>
	''' Forwards each receipt, together with the loaded configuration, to the shared receipt store.
	''' </summary>
	Public Sub ReceiptDataHandler(receiptType As ReceiptType, receiptData As String, cardNumber As String, signatureVerification As Boolean)
		GuardianClientReceiptCommon.gAddReceipt(True, receiptType, receiptData, cardNumber, signatureVerification, _configuration)
	End Sub

	''' <summary>
	''' Writes the given till information as XML to a fixed file. It writes only when the merchant
	''' name and the first address line are both non-blank after trimming, and returns 0 only in
	''' that case; any exception gives 1.
	''' </summary>
	Public Function CreateTillInfo(ByRef tillInfo As TransactionData.TillInformation) As Integer
		Dim returnCode As Integer = 1 ' FAILURE

		Try
			Dim writer As System.IO.StreamWriter
			Dim fileName As String = "C:\norsato\guardian\TillInformation.xml"

			' A merchant name of only spaces trims to "", so nothing is written and 1 is returned.
			If Not tillInfo.MerchantName.Trim() = "" AndAlso Not tillInfo.Address1.Trim() = "" Then
				' Opening a StreamWriter on a path creates the file or overwrites an existing one.
				writer = New System.IO.StreamWriter(fileName)
				' Uses the runtime type, so a derived object is serialized with its own members.
				Dim serializer = New System.Xml.Serialization.XmlSerializer(tillInfo.[GetType]())
				serializer.Serialize(writer, tillInfo)
				writer.Close()
				writer.Dispose()
				writer = Nothing
				returnCode = 0 ' SUCCESS
			End If
		Catch ex As Exception
			ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
		End Try

		Return returnCode
	End Function

	''' <summary>
	''' Builds one string from every line plus a newline, adds LineFeedsBeforePaperCut + 1 further
	''' newlines, then prints and cuts. With 3 lines and a setting of 4, that is 3 line newlines
	''' plus 5 feeds. Returns 0 only when Print reports IPRINTER_SUCCESS, and any exception gives 1.
	''' </summary>
	Public Function PrintReceipt(ReceiptLines As String()) As Integer
		Dim returnCode As Integer = 1 ' FAILURE

		Dim numLines As Integer = 0
		Dim outputString As String = ""
		Try
			' The loop is inclusive, so the last index is Count - 1. An empty array gives -1 and
			' the loop body never runs.
			numLines = ReceiptLines.Count - 1

			For index As Integer = 0 To numLines
				outputString += ReceiptLines(index) + _oPrinter.GetNewLineString()
			Next

			' Inclusive bounds give one more feed than the setting, so a setting of 0 still gives
			' one newline.
			For index As Integer = 0 To _configuration.ClientConfig.LineFeedsBeforePaperCut
				outputString += _oPrinter.GetNewLineString()
			Next

			_oPrinter.Open()
			' Tax-free forms print the array itself, so the feeds built above apply only to the
			' plain receipt path.
			If _taxfreeForm Then
				If _oPrinter.Print(ReceiptLines) = IPrinter.IPrinterReturnCode.IPRINTER_SUCCESS Then
					returnCode = 0
				End If
			Else
				If _oPrinter.Print(outputString) = IPrinter.IPrinterReturnCode.IPRINTER_SUCCESS Then
					returnCode = 0
				End If
			End If
			' Cut also runs when Print reports failure; only an exception skips it. Close
			' always runs.
			_oPrinter.Cutpaper()
		Catch ex As Exception

		Finally
			' Closing is wrapped separately so a failure here cannot replace the print result
			' already in returnCode.
			Try
				_oPrinter.Close()
			Catch ex As Exception
			End Try
		End Try

		Return returnCode
	End Function

	''' <summary>
	''' Runs on the dispatcher thread and reads and writes _deviceRequestDetails. Every request is
	''' marked TaxfreeWindow and then handled by its type. Success is set only by some branches; the
	''' others leave whatever value the request arrived with. RequestSuccessfullySent is True unless
	''' an exception is caught.
	''' </summary>
	Private Sub ProcessDeviceRequest()

		'Save request information.
		'Translate internal Guardian Server request into
		'format aimed at Guardian Client.
		'Carry out request.
		'Repackage information into a response and send that back
		'to Server
		Try
			' Created lazily so the first request after a close gets a new interface.
			If _mainInterface Is Nothing Then
				_mainInterface = New MainInterface()
			End If
			_mainInterface.Config = _configuration
			_mainInterface.OwnerForm = _splashBackground

			ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUGLOG, "DeviceRequest Received [" + _deviceRequestDetails.ToString + "]", 0, Nothing, -1)

			_deviceRequestDetails.TaxfreeWindow = True
			' Success is set only when CloseTransForm returns 0, but the interface is dropped in
			' every case so the next request creates a new one.
			If _deviceRequestDetails.TypeofRequest = RequestType.CLOSE_TRANSACTION_FORM Then
				' Close Main form
				_mainInterface.CancelTaxFreeDisplayMessage()
				If _mainInterface.CloseTransForm() = 0 Then
					_deviceRequestDetails.Success = True
				End If
				_mainInterface = Nothing
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.SHOW_SPLASH_FORM Then
				' Reopen/refresh Splash Form
				_mainInterface.StartUpDisplay()
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.CLOSE_SPLASH_FORM Then
				' Close Splash Form
				_mainInterface.EndDisplay()
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_RECEIPT OrElse _deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_TAXFREE_RECEIPT Then
				' Display a Receipt Form
				If _clientUtils.ConfigurePrinterObject(_oPrinter, _configuration, Nothing) Then
					' Reached only when the printer could be configured. Otherwise nothing is
					' printed and Success keeps its incoming value.
					If _deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_TAXFREE_RECEIPT Then
						_taxfreeForm = True
					Else
						_taxfreeForm = False
					End If
					' A return of 0 from PrintReceipt becomes Success; any other return code
					' becomes a failure.
					If PrintReceipt(_deviceRequestDetails.ReceiptTextLines) = 0 Then
						_deviceRequestDetails.Success = True
					Else
						_deviceRequestDetails.Success = False
					End If
				End If
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.PROCESS_TIMED_KEY_PRESS OrElse _deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_QUERY_CARD Then
				' Both the cancelled flag and the cancel-button flag come from the same
				' TransactionCancelled value.
				_deviceRequestDetails.TransactionCancelled = _mainInterface.TransactionCancelled
				_deviceRequestDetails.TaxfreeCancelButtonPressed = _mainInterface.TransactionCancelled
				_deviceRequestDetails.Success = True
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.PROCESS_TAXFREE_ISSUE_KEY_PRESS Then
				' Button queries copy one flag from the interface and always report Success.
				_deviceRequestDetails.TaxfreeIssueButtonPressed = _mainInterface.TaxfreeIssuePressed
				_deviceRequestDetails.Success = True
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.PROCESS_TAXFREE_REISSUE_KEY_PRESS Then
				' Issue original Form
				_deviceRequestDetails.TaxfreeReIssueButtonPressed = _mainInterface.TaxfreeReIssuePressed
				_deviceRequestDetails.Success = True
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.PROCESS_TAXFREE_REPRINT_KEY_PRESS Then
				' Just rePrint
				_deviceRequestDetails.TaxfreeRePrintButtonPressed = _mainInterface.TaxfreeRePrintPressed
				_deviceRequestDetails.Success = True
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.PROCESS_TAXFREE_VOID_FORM_KEY_PRESS Then
				_deviceRequestDetails.TaxFreeVoidButtonPressed = _mainInterface.TaxfreeVoidPressed
				_deviceRequestDetails.Success = True
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.PROCESS_KEY_CARD_PRESS Then
				_deviceRequestDetails.KeyCardButtonPressed = _mainInterface.KeyCardPressed
				_deviceRequestDetails.Success = True
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.SHOW_KEYPAD_FORM Then
				_deviceRequestDetails.KeyPadVisible = _mainInterface.KeyPadDisplayed
				_deviceRequestDetails.Success = True
			ElseIf (_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_MONETARY_VALUE) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_STAMP_ISSUER_NAME) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_ITEM_LIST) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_NUMBER) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_TAXFREE_SERIAL_NUMBER) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_PHONE_NO) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_NATIONALITY) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_PASSPORT_NO) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_ITEM_AMOUNT) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_ITEM_VAT_RATE) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_OPTION) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_ITEM_DESC) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_YES_NO) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_GI_ITEM) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.PASS_IN_READY_FORM_TO_ATTACH_VALUES) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_OPERATOR_ID) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_TRACK_DATA) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_VERIFY_DATA) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_PAN) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_MERCHANT) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_ACQUIRER_ATTR) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_MODE) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_EXPIRY_DATE) OrElse
				(_deviceRequestDetails.TypeofRequest = RequestType.SET_REQUEST_TO_AUTO) Then
				' Input requests hand the request object itself to MainInterface, which collects
				' the value. Success is not set here, and cancellation comes from the cancel
				' button.
				_mainInterface.Request = _deviceRequestDetails
				_mainInterface.GetInputValue()
				_deviceRequestDetails.TransactionCancelled = _mainInterface.TaxfreeCancelPressed
			ElseIf _deviceRequestDetails.TypeofRequest = RequestType.SHOW_MESSAGE Then
				' Same path as input requests but always reports Success. SetupTransaction uses
				' this path for its connecting message.
				_mainInterface.Request = _deviceRequestDetails
				_mainInterface.GetInputValue()
				_deviceRequestDetails.Success = True
			Else
				' Any other type clears the splash text and any tax-free message before asking for
				' input. The RETURN_INT, token and NIF types then copy extra results back.
				_splashBackground.UpdateDisplay("")
				_mainInterface.CancelTaxFreeDisplayMessage()
				_mainInterface.Request = _deviceRequestDetails
				_mainInterface.GetInputValue()
				_deviceRequestDetails.TransactionCancelled = _mainInterface.TaxfreeCancelPressed

				If (_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_OPTION_YES_NO_RETURN_INT) OrElse
					(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_REQUEST_OPTION_RETURN_INT) OrElse
					(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_TAXFREE_RECEIPT_RETURN_INT) OrElse
					(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_RECEIPT_RETURN_INT) OrElse
					(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_HANG_RECEIPT_RETURN_INT) OrElse
					(_deviceRequestDetails.TypeofRequest = RequestType.DISPLAY_TAXFREE_ALERT_RETURN_INT) Then
					' The result is read from _mainInterface.Request, the object handed over
					' above, instead of from _deviceRequestDetails directly.
					_deviceRequestDetails.ReturnValue = _mainInterface.Request.ReturnValue
					_deviceRequestDetails.TaxfreeCancelButtonPressed = _mainInterface.Request.TransactionCancelled
				ElseIf _deviceRequestDetails.TypeofRequest = RequestType.PROCESS_TAXFREE_TOKEN Then
					_deviceRequestDetails.ReturnValue = _mainInterface.Request.ReturnValue
					_deviceRequestDetails.TaxfreeCancelButtonPressed = _mainInterface.TaxfreeCancelPressed
					_deviceRequestDetails.TaxfreeIssueButtonPressed = _mainInterface.TaxfreeIssuePressed
					_deviceRequestDetails.TaxfreeRePrintButtonPressed = _mainInterface.TaxfreeRePrintPressed
					_deviceRequestDetails.TaxFreeVoidButtonPressed = _mainInterface.TaxfreeVoidPressed
				ElseIf _deviceRequestDetails.TypeofRequest = RequestType.NIF_MODEL_INPUT_GET_TOKEN_DATA_REQUEST Then
					' Also reports whether the passport or the phone-number option was chosen.
					_deviceRequestDetails.ReturnValue = _mainInterface.Request.ReturnValue
					_deviceRequestDetails.TaxfreeTokenPassportPressed = _mainInterface.PassportPressed
					_deviceRequestDetails.TaxfreeTokenPhoneNumberPressed = _mainInterface.PhoneNumberPressed
					_deviceRequestDetails.TransactionCancelled = _mainInterface.Request.TransactionCancelled
				End If
			End If
			' Reaching here means the handling finished without an exception, whatever Success
			' says.
			_deviceRequestDetails.RequestSuccessfullySent = True
		Catch ex As Exception
			_deviceRequestDetails.RequestSuccessfullySent = False
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.EXCEPTIONLOG, ex.Message, 0, Nothing, -1)
		End Try

		' Lets pending Windows Forms messages run before control goes back to the caller.
		System.Windows.Forms.Application.DoEvents()

		ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUGLOG, "DeviceResponse [" + _deviceRequestDetails.ToString + "]", 0, Nothing, -1)

	End Sub

	''' <summary>
	''' Shows the splash window and sends the connecting message on the current thread, then makes
	''' sure till information is present. It uses existing information, then the information from
	''' the configuration, then tries CreateTillInfo. Returns 0 only on the first two paths.
	''' </summary>
	Private Function SetupTransaction() As Integer
		Dim returnCode As Integer = 1 ' FAILURE

		_splashBackground.GuardianConfig = _configuration
		' Cast to Window so the WPF Show method is used.
		DirectCast(_splashBackground, System.Windows.Window).Show()

		'Open waiting window - begin communication with server
		Dim requestDetails As New RequestDetails
		requestDetails.TypeofRequest = RequestConstants.RequestType.SHOW_MESSAGE
		requestDetails.Message = "CONNECTING TO SERVER"
		requestDetails.TaxfreeWindow = True
		' Goes through the SHOW_MESSAGE branch of ProcessDeviceRequest.
		DeviceRequestHandler(requestDetails)
		requestDetails = Nothing

		'Get Current transaction details. Pick up Through IPC Link or Create dummy transaction data
		'from file of check that values passed through are correct.
		If _tillInformation Is Nothing Then
			If _configuration.CommonConfig.TillInformation IsNot Nothing Then
				_tillInformation = _configuration.CommonConfig.TillInformation
				returnCode = 0 'SUCCESS
			Else
				' returnCode stays 1 on this path, and only a failed write is logged.
				If Not CreateTillInfo(_tillInformation) = 0 Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORLOG, "TillInformation was not populated and could not create TillInformation object from file", 0, Nothing, -1)
				End If
			End If
		Else
			returnCode = 0 'SUCCESS
		End If
		Return returnCode
	End Function

	''' <summary>
	''' Sends CLOSE_TRANSACTION_FORM on a new request, whose Success starts False. The splash window
	''' is closed only when the close succeeded; otherwise it stays open.
	''' </summary>
	Private Sub FinishTransaction()
		'Finished sending data - inform client and close waiting window
		Dim requestDetails As New RequestDetails
		requestDetails.TypeofRequest = RequestType.CLOSE_TRANSACTION_FORM
		If DeviceRequestHandler(requestDetails).Success = True Then
			DirectCast(_splashBackground, System.Windows.Window).Close()
		End If
	End Sub
End Class
