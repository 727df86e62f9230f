' Builds a card-payment report for a till and keeps the per-card-scheme totals it produced. The
' constructor stores the device handler, configuration and till data. GenerateReport then
' optionally closes the batch for a Z report, asks the payment processor for a CSV of details
' covering the time since the last Z report, and passes that file to CreateReport. It copies each
' scheme's totals into _totals, saves a new last-Z-report time, prints, and exposes the text. The
' getters read _totals, so they are only meaningful after a successful GenerateReport call.
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Common.ErrorHandling
Imports Zenvito.Library.Common.FileSystem
Imports Zenvito.Library.Common.MethodReturnCodes
Imports Zenvito.Library.Common.TextUtils

Public Class ProcessReport

#Region "Public Enums and Types"

#Region "Enumerations"
	''' <summary>
	''' The numeric values are what CreateReport.GenerateReport receives as the report type.
	''' </summary>
	Public Enum REPORTHOOK_REPORTTYPE
		REPORTHOOK_RT_ZREPORT = 0   '// End of day ZReport - resets counters
		REPORTHOOK_RT_XREPORT = 1   '// XReport - does not reset counters
	End Enum
#End Region

#End Region

#Region "Private Members"
	Private _errorInfo As Common.ErrorInfo
	Private _configuration As GuardianConfiguration.GuardianConfig
	Private _tillInformation As TransactionData.TillInformation
	Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest
	''' <summary>
	''' Filled by GenerateReport, one entry per card scheme that CreateReport reported; stays
	''' Nothing until the first successful run.
	''' </summary>
	Private _totals() As CreateReport.CARDSCHEMETOTALS
	Private _cardSchemeCount As Integer = 0
	Private _reportAsString As String = ""
#End Region

#Region "Public Methods"
	''' <summary>
	''' If any argument is Nothing, the error is logged and no member is set, so a later
	''' GenerateReport call fails its member checks and returns an error.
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

	Public Function GenerateReport(reportType As REPORTHOOK_REPORTTYPE) As Integer
		' The result stays as an error unless the report is created and then printed or skipped;
		' only the success branch below changes it.
		GenerateReport = METHODRETURNCODE_ERROR

		If _configuration Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "Configuration member is nothing", 0, _errorInfo, -1)
		ElseIf _deviceRequestHandler Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "DeviceRequestHandler member is nothing", 0, _errorInfo, -1)
		ElseIf _tillInformation Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "TillInformation member is nothing", 0, _errorInfo, -1)
		Else
			Dim payRouterProcessor As PayRouter.PayRouterProcessor = New PayRouter.PayRouterProcessor(False, Concatenate(ParsePath(_configuration.ServerConfig.ConfigFileLocation, OS.OS_Windows), _configuration.ServerConfig.ConfigFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))
			Dim reportCreator As CreateReport = Nothing
			Dim credits As Integer = 0
			Dim debits As Integer = 0
			Dim creditValue As Integer = 0
			Dim debitValue As Integer = 0
			' Temporary name: "TMP_" plus a timestamp to the second plus ".txt". The processor
			' writes this file and CreateReport then reads it from the same ReportLocation.
			Dim detailsFile As String = Concatenate("TMP_", Date.Now.ToString("yyyyMMdd_HHmmss"), ".txt", "", "", "", "", "", "", "", "", "", "", "", "")
			' The window runs from the last Z report to now. Both ends use the same yyyyMMddHHmmss
			' format, because toDate is saved as the next fromDate.
			Dim fromDate As String = _configuration.ServerConfig.LastZReportDate
			Dim toDate As String = Date.Now.ToString("yyyyMMddHHmmss")
			Dim fuelReceiptsPresent As Boolean = False

			payRouterProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

			GuardianServerUtils.DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgPrintReport, "", False)

			' The batch is closed only for a Z report with CloseBatch on. A failure is only
			' logged, and report generation still goes ahead.
			If _configuration.ServerConfig.CloseBatch = True And reportType = REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_ZREPORT Then
				If payRouterProcessor.CloseTransactionBatch(_configuration.ServerConfig.PayrouterMerchantID,
																					   _configuration.ServerConfig.PayrouterClientID,
																					   _configuration.ServerConfig.PayrouterPassword,
																						 New PayRouter.ConnectionInfo,
																						 False,
																						 credits,
																						 debits,
																						 creditValue,
																						 debitValue) <> METHODRETURNCODE_SUCCESS Then
					Log(LogFileSeverity.LOGSEVERITY_ERROR, "Failed closing batch", 0, _errorInfo, -1)
				Else
					Log(LogFileSeverity.LOGSEVERITY_INFO, Concatenate("Close Batch Successful. CreditCount/CreditValue/DebitCount/DebitValue=", CStr(credits), "/", CStr(creditValue), "/", CStr(debits), "/", CStr(debitValue), "", "", "", "", "", "", ""), 0, Nothing, -1)
				End If
				' The 2000 ms pause runs after both outcomes of the batch close, before the detail
				' report is requested.
				Log(LogFileSeverity.LOGSEVERITY_INFO, "Sleeping for 2 seconds before proceeding to report generation.", 0, Nothing, -1)
				System.Threading.Thread.Sleep(2000)
			End If
			' The client ID is passed twice: once for the login and again as the seventh argument.
			If payRouterProcessor.CsvDetailReport(_configuration.ServerConfig.PayrouterMerchantID,
													_configuration.ServerConfig.PayrouterClientID,
													_configuration.ServerConfig.PayrouterPassword,
													New PayRouter.ConnectionInfo,
													_configuration.ServerConfig.ReportLocation,
													detailsFile,
													_configuration.ServerConfig.PayrouterClientID,
													fromDate,
													toDate,
													False) <> METHODRETURNCODE_SUCCESS Then
				Log(LogFileSeverity.LOGSEVERITY_ERROR, "Failed generating PayRouter report", 0, _errorInfo, -1)
			Else
				reportCreator = New CreateReport
				' Any non-empty fuel type turns on fuel receipts for CreateReport.
				If _configuration.ServerConfig.MerchantsFuelType <> "" Then
					fuelReceiptsPresent = True
				End If
				If reportCreator.GenerateReport(_tillInformation, _configuration.ServerConfig.ReportLocation, detailsFile, reportType, fuelReceiptsPresent, _configuration.ServerConfig.MerchantsCurrencyExponent) <> METHODRETURNCODE_SUCCESS Then
					Log(LogFileSeverity.LOGSEVERITY_ERROR, "Failed creating Guardian report", 0, _errorInfo, -1)
				Else
					Dim cardScheme As Integer = 0
					_cardSchemeCount = reportCreator.CardSchemeCount
					' ReDim takes an upper bound, so the array gets CardSchemeCount + 1 slots. The
					' loop fills indexes 0 to CardSchemeCount - 1. Preserve keeps earlier entries
					' up to the new size.
					ReDim Preserve _totals(_cardSchemeCount)

					' CardSchemeCount is this class's property and was just set from
					' reportCreator. For example, with three schemes, indexes 0, 1 and 2 are
					' copied.
					For cardScheme = 0 To CardSchemeCount - 1
						_totals(cardScheme).cardScheme = reportCreator.GetCardScheme(cardScheme)
						_totals(cardScheme).saleAmount = reportCreator.GetSaleAmount(cardScheme)
						_totals(cardScheme).SaleTransactionCount = reportCreator.GetSaleTransactionCount(cardScheme)
						_totals(cardScheme).cashAmount = reportCreator.GetCashbackAmount(cardScheme)
						_totals(cardScheme).cashbackTansactionCount = reportCreator.GetCashbackTransactionCount(cardScheme)
						_totals(cardScheme).refundAmount = reportCreator.GetRefundAmount(cardScheme)
						_totals(cardScheme).refundTransactionCount = reportCreator.GetRefundTransactionCount(cardScheme)
						_totals(cardScheme).transactionCount = reportCreator.GetransactionCount(cardScheme)
					Next

					' The new last-Z time is saved only after the report file was created, so a
					' failed run leaves the window open for the next attempt. X reports never move
					' it.
					If reportType = REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_ZREPORT Then
						'we set the Date of the Last Z Report here because the transactions after this would be from next report
						_configuration.ServerConfig.LastZReportDate = toDate
						GuardianConfiguration.GuardianConfigConstants.WriteConfigFile("c:\norsato\guardian\", _configuration)
					End If

					' Because of AndAlso, PrintReport runs only when PrintReports is on. With
					' printing off, the run counts as a success and the text is still captured.
					If _configuration.ServerConfig.PrintReports = True AndAlso PrintReport(_deviceRequestHandler, reportCreator.ReportFile) = False Then
						Log(LogFileSeverity.LOGSEVERITY_ERROR, "Failed printing report", 0, _errorInfo, -1)
					Else
						_reportAsString = reportCreator.ReportAsString

						GenerateReport = METHODRETURNCODE_SUCCESS
					End If
				End If
			End If

			' Runs whenever the three members were set, whether or not the report succeeded.
			CallTmsService(Nothing, _configuration, GuardianServerUtils.TMSType.TMS_Report)
		End If
	End Function
#End Region

#Region "Properties"

	''' <summary>
	''' Gets the error info related to the last error raised
	''' </summary>
	Public ReadOnly Property ErrorInformation() As Common.ErrorInfo
		Get
			' Callers get either a copy of the stored error or a new empty ErrorInfo, never the
			' stored object itself.
			If _errorInfo Is Nothing Then
				Return New Common.ErrorInfo
			End If
			Return _errorInfo.GetCopy()
		End Get
	End Property

	Public ReadOnly Property ReportAsString As String
		Get
			Return _reportAsString
		End Get
	End Property

	Public ReadOnly Property CardSchemeCount() As Integer
		Get
			Return _cardSchemeCount
		End Get
	End Property

	Public Function GetCardScheme(cardSchemeIndex As Integer) As String
		' Every getter expects an index from 0 to CardSchemeCount - 1. Before the first successful
		' GenerateReport, _totals is Nothing.
		GetCardScheme = _totals(cardSchemeIndex).cardScheme
	End Function

	Public Function GetSaleAmount(cardSchemeIndex As Integer) As Integer
		' Returns sale plus gratuity plus donation for the scheme. GenerateReport does not assign
		' gratuityAmount or donationAmount.
		GetSaleAmount = _totals(cardSchemeIndex).saleAmount + _totals(cardSchemeIndex).gratuityAmount + _totals(cardSchemeIndex).donationAmount
	End Function

	Public Function GetSaleTransactionCount(cardSchemeIndex As Integer) As Integer
		GetSaleTransactionCount = _totals(cardSchemeIndex).SaleTransactionCount
	End Function

	Public Function GetCashbackAmount(cardSchemeIndex As Integer) As Integer
		GetCashbackAmount = _totals(cardSchemeIndex).cashAmount
	End Function

	Public Function GetCashbackTransactionCount(cardSchemeIndex As Integer) As Integer
		GetCashbackTransactionCount = _totals(cardSchemeIndex).cashbackTansactionCount
	End Function

	Public Function GetRefundAmount(cardSchemeIndex As Integer) As Integer
		GetRefundAmount = _totals(cardSchemeIndex).refundAmount
	End Function

	Public Function GetRefundTransactionCount(cardSchemeIndex As Integer) As Integer
		GetRefundTransactionCount = _totals(cardSchemeIndex).refundTransactionCount
	End Function

	Public Function GetransactionCount(cardSchemeIndex As Integer) As Integer
		GetransactionCount = _totals(cardSchemeIndex).transactionCount
	End Function
#End Region

End Class
