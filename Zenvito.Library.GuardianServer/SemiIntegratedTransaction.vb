' Authorises one semi-integrated card transaction through the payment processor. The constructor
' stores the device handler, configuration and till data. ProcessTransaction checks that these and
' the transaction are present. It then sets the transaction mode, shows a processing message on
' the device and calls AuthoriseTransaction. A failure is logged and shown on the device as an
' error.
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Common.ErrorHandling
Imports Zenvito.Library.Common.FileSystem
Imports Zenvito.Library.Common.MethodReturnCodes
Imports Zenvito.Library.Common.TextUtils

Public Class SemiIntegratedTransaction

#Region "Private Members"
	Private _errorInfo As Common.ErrorInfo = Nothing
	Private _configuration As GuardianConfiguration.GuardianConfig = Nothing
	Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest = Nothing
	Private _tillInformation As TransactionData.TillInformation = Nothing
#End Region

#Region "Public Methods"
	''' <summary>
	''' With any Nothing argument, no member is set, so every ProcessTransaction call then returns
	''' an error.
	''' </summary>
	Public Sub New(ByRef requestHandler As GuardianServerUtils.HandleDeviceRequest,
								 ByRef configuration As GuardianConfiguration.GuardianConfig,
	 							ByRef tillInformation As TransactionData.TillInformation)
		If requestHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
		Else
			_deviceRequestHandler = requestHandler
			_configuration = configuration
			_tillInformation = tillInformation
		End If
	End Sub

	Public Function ProcessTransaction(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer
		' Every path except a successful authorisation leaves this error code as the result.
		ProcessTransaction = METHODRETURNCODE_ERROR

		If transactionInfo Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "Null values(s) passed", 0, _errorInfo, -1)
		ElseIf _configuration Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "Configuration member is nothing", 0, _errorInfo, -1)
		ElseIf _deviceRequestHandler Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "DeviceRequestHandler member is nothing", 0, _errorInfo, -1)
		ElseIf _tillInformation Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "TillInformation member is nothing", 0, _errorInfo, -1)
		Else
			Dim payRouterProcessor As PayRouter.PayRouterProcessor = New PayRouter.PayRouterProcessor(False, Concatenate(ParsePath(_configuration.ServerConfig.ConfigFileLocation, Common.FileSystem.OS.OS_Windows), _configuration.ServerConfig.ConfigFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))
			Dim conInfo As PayRouter.ConnectionInfo = New PayRouter.ConnectionInfo

			payRouterProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

			' If a gratuity request was already sent, the mode becomes PR_TRANS_SECOND. If not,
			' and customer-not-present is on, a "not present" answer sets PR_TRANS_MOTO. In every
			' other case TransMode is left as the caller set it. These changes are visible to the
			' caller through transactionInfo.
			If transactionInfo.GratuityRequestSent = False Then
				If _configuration.ServerConfig.CustomerNotPresentEnabled = True Then
					If GuardianServerUtils.PromptIsCustomerPresent(_deviceRequestHandler) = False Then
						transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.PR_TRANS_MOTO
					End If
				End If

			Else
				transactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.PR_TRANS_SECOND
			End If

			DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgProcessingTransaction, "", False)

			' The same transactionInfo object, with the mode set above, goes to the processor.
			If payRouterProcessor.AuthoriseTransaction(_configuration.ServerConfig.PayrouterMerchantID,
																								 _configuration.ServerConfig.PayrouterClientID,
																								 _configuration.ServerConfig.PayrouterPassword,
																								 conInfo,
																								 transactionInfo,
																								 False,
																								 False,
																								 False,
																								 False) <> METHODRETURNCODE_SUCCESS Then

				Log(LogFileSeverity.LOGSEVERITY_ERROR, "Failed processing semi-integrated transacton", 0, _errorInfo, -1)
				' The operator sees the error on the device, and the function then falls through
				' with the error code.
				DisplayErrorMessage(_deviceRequestHandler, GuardianServerUtils.ErrorMessage.errorMsgTransactionProcessing, "")
			Else
				Return METHODRETURNCODE_SUCCESS
			End If
		End If
	End Function
#End Region

#Region "Properties"

	''' <summary>
	''' Gets the error info related to the last error raised
	''' </summary>
	Public ReadOnly Property ErrorInformation() As Common.ErrorInfo
		Get
			' The caller always receives a separate object, either a copy or a new empty one.
			If _errorInfo Is Nothing Then
				Return New Common.ErrorInfo
			End If
			Return _errorInfo.GetCopy()
		End Get
	End Property
#End Region

End Class
