' Reporting and PIN pad entry operations on PayRouterProcessor, each of which talks to PayRouter
' through a PRClientSession. Every method follows one pattern. When _maintainConnection is False,
' it starts its own session from connectionInfo, logs in through InternalLogin, and logs out and
' stops the session before returning. When it is True, it borrows the shared _session, and the
' validated methods require _loggedIn. Each method builds a PrClient request object on that
' session and maps the numeric result to a MethodReturnCode or a card reader status; an
' UnhandledError outcome on a shared session calls LogoutClient(False). With _logXmlTransaction
' set, a start node and an end node bracket each call.
Imports System.Data.SqlClient
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common

Partial Public Class PayRouterProcessor
	Implements ITransactionProcessor

#Region " Private variables "

#End Region

#Region " Public functions "

#Region " Reporting "

	''' <summary>
	''' Requests a formatted detail report through GenerateReport, using reportLocation and
	''' reportName, for reportClientId between the two date strings, filtered by
	''' settledTransactions. It returns Success only when GenerateReport returns 0. A failed
	''' connection gives CommsError, a failed login returns InternalLogin's code, and failed
	''' validation returns UnhandledError without touching any session.
	''' </summary>
	Public Function FormattedDetailReport( _
	  ByVal merchantid As String, _
	  ByVal clientid As String, _
	  ByVal password As String, _
	  ByRef connectionInfo As ConnectionInfo, _
	  ByVal reportLocation As String, _
	  ByVal reportName As String, _
	  ByVal reportClientId As String, _
	  ByVal transactionStartDate As String, _
	  ByVal transactionEndDate As String, _
	  ByVal settledTransactions As Boolean _
	 ) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.FormattedDetailReport

		' Is UnhandledError when validation fails, and also when the report fails with an
		' unrecoverable comms error. In the maintained case that value is what drops the shared
		' login further down.
		Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.UnhandledError

		' Or rather than OrElse evaluates every test, which is harmless here because each test is
		' only a null check. Only merchantid is checked for being empty: an empty password is
		' replaced by _securePass at login, and other empty strings are passed on to PayRouter.
		If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or reportLocation Is Nothing Or reportName Is Nothing Or reportClientId Is Nothing Or transactionStartDate Is Nothing Or transactionEndDate Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
		ElseIf merchantid.Length = 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
		ElseIf _maintainConnection And Not _loggedIn Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
		Else

			' The start node records returnCode while it still holds the UnhandledError default;
			' the end node below records the final value.
			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "FormattedDetailReport", returnCode)
			End If

			Dim [continue] As Boolean = False

			' Both objects are created on every path. In maintained mode, session is replaced by
			' _session and clientLogin is never used.
			Dim session As New PRClientSession
			Dim clientLogin As New PRClientLogin

			If Not _maintainConnection Then
				' Per-call mode builds a fresh session from connectionInfo, starts it and logs in;
				' the session is torn down again before the method returns.
				Dim prClientParameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

				' With no parameters object, [continue] stays False and returnCode stays
				' UnhandledError, so no report is requested.
				If prClientParameters Is Nothing Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
				Else
					' Any result other than PRRES_SUCCESS counts as a connection failure and gives
					' CommsError.
					If session.StartClient(prClientParameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
						returnCode = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						clientLogin.Session = session

						If password.Length > 0 Then
							returnCode = InternalLogin(clientLogin, merchantid, clientid, password, connectionInfo)
						Else
							returnCode = InternalLogin(clientLogin, merchantid, clientid, _securePass, connectionInfo)
						End If

						' Only Success from InternalLogin lets the request go ahead; any other
						' login code becomes the method's result unchanged.
						If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
							[continue] = True
						End If
					End If
				End If
			Else
				' Maintained mode borrows the shared, already logged-in session and skips login;
				' the session created above is discarded without being started.
				session = _session
				[continue] = True
			End If

			If [continue] Then
				Dim payRouterClientReport As New PRClientReport
				payRouterClientReport.Session = session
				payRouterClientReport.strClientID = reportClientId
				' The request shape is fixed: a formatted detail report, delivered as a file, for
				' the caller's date range. The date strings are passed through without parsing.
				payRouterClientReport.lReportType = PRClientReport.PRREPORT_REPORTTYPE.PRREPORTTYPE_FMTDETAIL
				payRouterClientReport.lResponseType = PRClientReport.PRREPORT_RESPONSETYPE.PRRESPONSETYPE_FILE
				payRouterClientReport.strTransactionStartDateTime = transactionStartDate	' TransactionDateTime
				payRouterClientReport.strTransactionEndDateTime = transactionEndDate	' TransactionDateTime
				If settledTransactions Then
					payRouterClientReport.lSettledType = PRClientReport.PRREPORT_SETTLEDTYPE.PRSETTLEDTYPE_SETTLED
				Else
					payRouterClientReport.lSettledType = PRClientReport.PRREPORT_SETTLEDTYPE.PRSETTLEDTYPE_UNSETTLED
				End If

				' Seven transaction types go into the type bitmap and fourteen fields into the
				' field bitmap before the request is sent.
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_DEBIT)
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_CREDIT)
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_CREDITVOUCHER)
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_FULLREVERSAL)
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_OCTDEBIT)
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_ORIGCREDIT)
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_ORIGDEBIT)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_CARDEXPIRYDATE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_CARDREFERENCE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_CARDTYPE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_CASHBACKAMOUNT)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_CLIENTHOST)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_CVCFLAG)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_ECOMODE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_EMV)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_ENTRYMODE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_OCTSENDERACCOUNTNUMBER)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_ORIGCREDITPRESENTED)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_PRODUCTCODE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_RESULTCODE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_SCHEDULEDATE)

				' GenerateReport returns 0 on success. Any non-zero result is logged with the
				' report's lErrorCode and strErrorMessage and then mapped through
				' PayRouterErrors.ConvertErrorCode.
				If payRouterClientReport.GenerateReport(True, reportLocation, reportName) <> 0 Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Report request failed [", payRouterClientReport.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""), payRouterClientReport.lErrorCode, _errorInfo, -1)

					' An unrecoverable comms error is deliberately not turned into CommsError. It
					' sets returnCode back to UnhandledError, over a per-call login's Success, so
					' that a maintained connection is logged out below.
					If PayRouterErrors.ConvertErrorCode(payRouterClientReport.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
						returnCode = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError
					End If
				Else
					returnCode = MethodReturnCodes.MethodReturnCode.Success
				End If

				' The report object is released before logout. In per-call mode, the login ends
				' here, while its session is still started, and before StopClient below.
				payRouterClientReport = Nothing
				If Not _maintainConnection Then
					clientLogin.Logout()
				End If
			End If

			' Teardown differs by mode. A per-call session is always stopped, even when login
			' failed. A shared session is kept unless the result is UnhandledError, in which case
			' LogoutClient(False) drops the shared login.
			If Not _maintainConnection Then
				session.StopClient()
			Else
				If returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError Then
					LogoutClient(False)
				End If
			End If

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "FormattedDetailReport", returnCode)
			End If
		End If

		Return returnCode

	End Function

	''' <summary>
	''' Follows the same flow as FormattedDetailReport and requests the same formatted-detail report
	''' type as a file. The settled filter is fixed to both settled and unsettled, only three
	''' transaction types are included, and six fields are requested.
	''' </summary>
	Public Function CsvDetailReport(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal reportLocation As String, ByVal reportName As String, ByVal reportClientId As String, ByVal transactionStartDate As String, ByVal transactionEndDate As String, ByVal settledTransactions As Boolean) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CsvDetailReport

		Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.UnhandledError

		' Uses the same validation as FormattedDetailReport: all string arguments must be
		' non-null, merchantid must be non-empty, and a maintained connection must be logged in.
		' Any failure returns UnhandledError.
		If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or reportLocation Is Nothing Or reportName Is Nothing Or reportClientId Is Nothing Or transactionStartDate Is Nothing Or transactionEndDate Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
		ElseIf merchantid.Length = 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
		ElseIf _maintainConnection And Not _loggedIn Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
		Else

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "CsvDetailReport", returnCode)
			End If

			Dim [continue] As Boolean = False

			Dim session As New PRClientSession
			Dim clientLogin As New PRClientLogin

			' Per-call mode connects and logs in exactly as in FormattedDetailReport.
			If Not _maintainConnection Then
				Dim prClientParameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

				If prClientParameters Is Nothing Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
				Else
					' A start failure gives CommsError; a login failure leaves InternalLogin's
					' code in returnCode, and the request is skipped.
					If session.StartClient(prClientParameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
						returnCode = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						clientLogin.Session = session

						If password.Length > 0 Then
							returnCode = InternalLogin(clientLogin, merchantid, clientid, password, connectionInfo)
						Else
							returnCode = InternalLogin(clientLogin, merchantid, clientid, _securePass, connectionInfo)
						End If

						If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
							[continue] = True
						End If
					End If
				End If
			Else
				' Maintained mode uses the shared session without logging in.
				session = _session
				[continue] = True
			End If

			If [continue] Then

				Dim payRouterClientReport As New PRClientReport
				payRouterClientReport.Session = session
				payRouterClientReport.strClientID = reportClientId
				payRouterClientReport.lReportType = PRClientReport.PRREPORT_REPORTTYPE.PRREPORTTYPE_FMTDETAIL
				payRouterClientReport.lResponseType = PRClientReport.PRREPORT_RESPONSETYPE.PRRESPONSETYPE_FILE
				payRouterClientReport.strTransactionStartDateTime = transactionStartDate ' TransactionDateTime
				payRouterClientReport.strTransactionEndDateTime = transactionEndDate 	' TransactionDateTime
				payRouterClientReport.lSettledType = PRClientReport.PRREPORT_SETTLEDTYPE.PRSETTLEDTYPE_BOTH   ' either

				' Only debit, credit and original debit are requested here; credit vouchers,
				' reversals and the other types that FormattedDetailReport adds are not.
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_DEBIT)
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_CREDIT)
				payRouterClientReport.AddTransactionType2Bitmap(PRClientReport.PRREPORT_TRANSACTIONTYPES.PRTRANSTYPE_ORIGDEBIT)
				' The columns 027's CreateReport reads after merchant and client: type, sale, cash,
				' gratuity, card scheme and donation.
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_RF_TRANSTYPE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_RF_SALEAMOUNT)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_CASHBACKAMOUNT)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_RF_GRATUITYAMOUNT)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORTFIELD_CARDTYPE)
				payRouterClientReport.AddReportFieldToBitmap(PRClientReport.PRREPORT_REPORTFIELDS.PRREPORT_RF_DONATIONAMOUNT)
				payRouterClientReport.strClientID = reportClientId
				' The result is mapped as in the formatted report: 0 gives Success, an
				' unrecoverable comms error gives UnhandledError so that a shared login is dropped
				' below, and any other error gives CommsError.
				If payRouterClientReport.GenerateReport(True, reportLocation, reportName) <> 0 Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Report request failed [", payRouterClientReport.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""), payRouterClientReport.lErrorCode, _errorInfo, -1)

					If PayRouterErrors.ConvertErrorCode(payRouterClientReport.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
						returnCode = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError
					End If
				Else
					returnCode = MethodReturnCodes.MethodReturnCode.Success
				End If

				payRouterClientReport = Nothing
				If Not _maintainConnection Then
					clientLogin.Logout()
				End If
			End If

			' A per-call session is always stopped; the shared one is logged out only on
			' UnhandledError.
			If Not _maintainConnection Then
				session.StopClient()
			Else
				If returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError Then
					LogoutClient(False)
				End If
			End If

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "CsvDetailReport", returnCode)
			End If
		End If

		Return returnCode

	End Function

#End Region

	''' <summary>
	''' Asks PayRouter which fuel products the card described by transactionInfo may buy and, on
	''' success, stores the answer in transactionInfo.FuelProductInfo. Validation, session handling
	''' and error mapping match the report methods. transactionInfo is never reassigned; only its
	''' contents change.
	''' </summary>
	Public Function FuelProductEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.FuelProductEnquiry

		Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.UnhandledError

		' transactionInfo must be non-null here, but connectionInfo is not checked; in per-call
		' mode it goes straight to GetPrClientParametersObject.
		If merchantid Is Nothing Or clientid Is Nothing Or password Is Nothing Or transactionInfo Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
		ElseIf merchantid.Length = 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo, -1)
		ElseIf _maintainConnection And Not _loggedIn Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Client not logged in", 0, _errorInfo, -1)
		Else

			If _logXmlTransaction Then
				' The start node captures transactionInfo before the enquiry and the end node
				' captures it after, with the final returnCode.
				_xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "FuelProductEnquiry", transactionInfo, _errorInfo, returnCode)
			End If

			Dim [continue] As Boolean = False

			Dim session As New PRClientSession
			Dim clientLogin As New PRClientLogin

			If Not _maintainConnection Then
				Dim prClientParameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

				If prClientParameters Is Nothing Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
				Else
					If session.StartClient(prClientParameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
						returnCode = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						clientLogin.Session = session

						If password.Length > 0 Then
							returnCode = InternalLogin(clientLogin, merchantid, clientid, password, connectionInfo)
						Else
							returnCode = InternalLogin(clientLogin, merchantid, clientid, _securePass, connectionInfo)
						End If

						If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
							[continue] = True
						End If
					End If
				End If
			Else
				session = _session
				[continue] = True
			End If

			If [continue] Then
				Dim productEnquiry As New PRClientPetrolProductEnquiry
				productEnquiry.Session = session
				productEnquiry.strProductRestriction = transactionInfo.ProductRestriction

				' Card data is sent according to the entry mode. Manual entry sends only
				' CardNumber, swipe sends only TrackData, and any other mode is sent as unknown
				' with neither.
				Select Case transactionInfo.DataEntry
					Case TransactionInfo.DataEntryType.ManualCardEntry
						productEnquiry.lDataEntry = PRClientPetrolProductEnquiry.PRPETROLPRODUCT_DATAENTRY.PRDATAENTRY_MANUAL
						productEnquiry.strCardNumber = transactionInfo.CardNumber
					Case TransactionInfo.DataEntryType.SwipeCardEntry
						productEnquiry.lDataEntry = PRClientPetrolProductEnquiry.PRPETROLPRODUCT_DATAENTRY.PRDATAENTRY_TRACK
						productEnquiry.strTrackData = transactionInfo.TrackData
					Case Else
						productEnquiry.lDataEntry = PRClientPetrolProductEnquiry.PRPETROLPRODUCT_DATAENTRY.PRDATAENTRY_UNKNOWN
				End Select
				productEnquiry.CardScheme = transactionInfo.CardScheme(False)

				' ProductEnquiry returns 0 on success. A failure maps to CommsError, or to
				' UnhandledError for an unrecoverable comms error.
				If productEnquiry.ProductEnquiry() <> 0 Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Fuel product enquiry request failed [", productEnquiry.strErrorMessage, "]", "", "", "", "", "", "", "", "", "", "", "", ""), productEnquiry.lErrorCode, _errorInfo, -1)

					If PayRouterErrors.ConvertErrorCode(productEnquiry.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
						returnCode = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError
					End If
				Else
					' strProductInfo is handed to SetAllowedProducts with False. On failure, this
					' method writes nothing to transactionInfo.
					transactionInfo.FuelProductInfo.SetAllowedProducts(productEnquiry.strProductInfo, False)

					returnCode = MethodReturnCodes.MethodReturnCode.Success
				End If

				productEnquiry = Nothing
				If Not _maintainConnection Then
					clientLogin.Logout()
				End If
			End If

			' A per-call session is always stopped; the shared one is logged out only on
			' UnhandledError.
			If Not _maintainConnection Then
				session.StopClient()
			Else
				If returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError Then
					LogoutClient(False)
				End If
			End If

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "FuelProductEnquiry", transactionInfo, _errorInfo, returnCode)
			End If
		End If

		Return returnCode

	End Function

	''' <summary>
	''' Returns ReaderUnavailable unless the status request succeeds. There is no argument
	''' validation; any exception, such as a null password reaching password.Length, is swallowed by
	''' the Catch and also gives ReaderUnavailable.
	''' </summary>
	Public Function GetCardReaderStatus(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, Optional ByRef transactionInfo As TransactionInfo = Nothing) As CurrentCardReaderStatus Implements ITransactionProcessor.GetCardReaderStatus
		' mrc tracks only the login outcome. It starts as CommsError and becomes Success only
		' after a per-call login succeeds.
		Dim mrc As MethodReturnCodes.MethodReturnCode
		Dim ccrs As CurrentCardReaderStatus = CurrentCardReaderStatus.ReaderUnavailable
		mrc = MethodReturnCodes.MethodReturnCode.CommsError
		Dim [continue] As Boolean = False

		Dim session As New PRClientSession
		Dim clientLogin As New PRClientLogin
		Try
			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddCurrentCardReaderStatusNode(_pathAndFileNameStart, "GetCardReaderStatus", ccrs)
			End If

			' Per-call mode starts and logs in its own session. A missing parameters object, a
			' failed start or a failed login leaves [continue] False, so ReaderUnavailable is
			' returned.
			If Not _maintainConnection Then
				Dim prClientParameters As PRClientParms = GetPrClientParametersObject(connectionInfo)

				If prClientParameters Is Nothing Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
				Else
					If session.StartClient(prClientParameters, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
						mrc = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						clientLogin.Session = session
						If password.Length > 0 Then
							mrc = InternalLogin(clientLogin, merchantid, clientid, password, connectionInfo)
						Else
							mrc = InternalLogin(clientLogin, merchantid, clientid, _securePass, connectionInfo)
						End If

						If mrc = MethodReturnCodes.MethodReturnCode.Success Then
							[continue] = True
						End If
					End If
				End If
			Else
				' Maintained mode uses the shared session with no login and no _loggedIn check.
				session = _session
				[continue] = True
			End If

			If [continue] Then
				Dim cardReaderStatus As New PRClientCardReaderStatus()

				cardReaderStatus.Session = session
				' A zero result means success. The card classification is copied only when the
				' caller passed transactionInfo, and any card class not listed maps to Unknown.
				If cardReaderStatus.GetCardReaderStatus() = 0 Then
					If Not transactionInfo Is Nothing Then
						Select Case cardReaderStatus.lCardClass
							Case PRClientCardReaderStatus.PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CARDCLASS_CREDITCARD
								transactionInfo.CardClassification = TransactionInfo.CardClass.CreditCard
							Case PRClientCardReaderStatus.PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CARDCLASS_DEBITCARD
								transactionInfo.CardClassification = TransactionInfo.CardClass.DebitCard
							Case PRClientCardReaderStatus.PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CARDCLASS_TICKET
								transactionInfo.CardClassification = TransactionInfo.CardClass.TicketRetrieval
							Case PRClientCardReaderStatus.PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CARDCLASS_READERLESS_CONSUMERINPUTS
								transactionInfo.CardClassification = TransactionInfo.CardClass.ReaderlessConsumerInputs
							Case PRClientCardReaderStatus.PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CARDCLASS_TOKENONLY
								transactionInfo.CardClassification = TransactionInfo.CardClass.TokenOnly
							Case Else
								transactionInfo.CardClassification = TransactionInfo.CardClass.Unknown
						End Select
					End If
					' lCurrentStatus is assigned directly to the CurrentCardReaderStatus result,
					' so the result relies on PrClient's status values lining up with that
					' enumeration.
					ccrs = cardReaderStatus.lCurrentStatus
				End If

				' The per-call login ends before its session is stopped.
				If Not _maintainConnection Then
					clientLogin.Logout()
				End If
			End If

			' A per-call session is stopped here on the normal path; the Catch below repeats the
			' cleanup if an exception skipped it.
			If Not _maintainConnection Then
				session.StopClient()
			Else
				If mrc = MethodReturnCodes.MethodReturnCode.UnhandledError Then
					LogoutClient(False)
				End If
			End If

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddCurrentCardReaderStatusNode(_pathAndFileNameEnd, "GetCardReaderStatus", ccrs)
			End If

		Catch ex As Exception
			' On an exception, a per-call session is cleaned up by logging out only if login had
			' succeeded and then calling StopClient. A shared session is left as it is. Nothing is
			' logged, and ccrs is returned as it stood when the exception occurred.
			If Not _maintainConnection Then
				If [continue] Then
					clientLogin.Logout()
				End If
				session.StopClient()
			End If
		End Try

		Return ccrs

	End Function

	''' <summary>
	''' Asks the PIN pad, via PRClientGetDataFromPed with minimumLength and maximumLength, for a CV2
	''' entry and stores what was read in transactionInfo.Cv2Number. Unlike the report methods, it
	''' performs no argument validation and no _loggedIn check. Problems such as a null password or
	''' a null transactionInfo surface as exceptions, which the Catch logs and turns into
	''' UnhandledError.
	''' </summary>
	Public Function GetCv2DataEntry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByVal minimumLength As Integer, ByVal maximumLength As Integer, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GetCv2DataEntry
		' Starts as CommsError, so a PIN pad failure is reported as CommsError; an exception
		' caught below is logged and reported as UnhandledError.
		Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CommsError

		Dim [continue] As Boolean = False

		Dim session As New PRClientSession
		Dim clientLogin As New PRClientLogin
		Try

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "GetCv2DataEntry", transactionInfo, _errorInfo, returnCode)
			End If

			If Not _maintainConnection Then
				' Per-call mode connects and logs in. A missing parameters object leaves
				' returnCode at its CommsError starting value, and the pad is not asked.
				Dim clientParms As PRClientParms = GetPrClientParametersObject(connectionInfo)

				If clientParms Is Nothing Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
				Else
					If session.StartClient(clientParms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
						returnCode = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						clientLogin.Session = session

						If password.Length > 0 Then
							returnCode = InternalLogin(clientLogin, merchantid, clientid, password, connectionInfo)
						Else
							returnCode = InternalLogin(clientLogin, merchantid, clientid, _securePass, connectionInfo)
						End If

						If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
							[continue] = True
						End If
					End If
				End If
			Else
				session = _session
				[continue] = True
			End If

			If [continue] Then
				' The reader object is bound to the session through its constructor rather than a
				' Session property.
				Dim getDataFromPed As New PRClientGetDataFromPed(session)
				' A non-zero result from GetCv2Entry is a failure, and nothing is written to
				' transactionInfo in that case.
				If getDataFromPed.GetCv2Entry(minimumLength, maximumLength) <> 0 Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting cv2 entry from ped", 0, _errorInfo, -1)
					returnCode = MethodReturnCodes.MethodReturnCode.CommsError
				Else
					' ReadData is copied as it is, with no length check in this method.
					transactionInfo.Cv2Number = getDataFromPed.ReadData
					returnCode = MethodReturnCodes.MethodReturnCode.Success
				End If

				' The per-call login ends before the session is stopped.
				If Not _maintainConnection Then
					clientLogin.Logout()
				End If
			End If

			' A per-call session is stopped at the end of the Try body on the normal path.
			If Not _maintainConnection Then
				session.StopClient()
			Else
				If returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError Then
					LogoutClient(False)
				End If
			End If

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "GetCv2DataEntry", transactionInfo, _errorInfo, returnCode)
			End If

		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Cv2 entry failed [", ex.Message, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
			returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError
			' Exception cleanup matches the normal path for per-call sessions: log out only if
			' login had succeeded, then stop. The shared session is not logged out here.
			If Not _maintainConnection Then
				If [continue] Then
					clientLogin.Logout()
				End If
				session.StopClient()
			End If
		End Try

		Return returnCode

	End Function

	''' <summary>
	''' Reads an expiry date from the PIN pad and, when the pad returns exactly four characters,
	''' stores it in transactionInfo.ExpiryDate with its two halves swapped. Session handling,
	''' return codes and exception handling match GetCv2DataEntry, and there is likewise no argument
	''' validation.
	''' </summary>
	Public Function GetExpiryDateEntry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.GetExpiryDateEntry
		' Starting at CommsError means a missing parameters object or a failed start reports
		' CommsError.
		Dim returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.CommsError

		Dim [continue] As Boolean = False

		Dim session As New PRClientSession
		Dim clientLogin As New PRClientLogin
		Try

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "GetExpiryDateEntry", transactionInfo, _errorInfo, returnCode)
			End If

			If Not _maintainConnection Then
				Dim clientParms As PRClientParms = GetPrClientParametersObject(connectionInfo)

				If clientParms Is Nothing Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Parameters object is nothing", 0, _errorInfo, -1)
				Else
					If session.StartClient(clientParms, False, False, "en-IE") <> PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Then
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to PayRouter", 0, _errorInfo, -1)
						returnCode = MethodReturnCodes.MethodReturnCode.CommsError
					Else
						clientLogin.Session = session

						If password.Length > 0 Then
							returnCode = InternalLogin(clientLogin, merchantid, clientid, password, connectionInfo)
						Else
							returnCode = InternalLogin(clientLogin, merchantid, clientid, _securePass, connectionInfo)
						End If

						If returnCode = MethodReturnCodes.MethodReturnCode.Success Then
							[continue] = True
						End If
					End If
				End If
			Else
				session = _session
				[continue] = True
			End If

			If [continue] Then
				Dim getDataFromPed As New PRClientGetDataFromPed(session)
				' A non-zero result from GetExpiryDate is a failure and leaves transactionInfo
				' untouched.
				If getDataFromPed.GetExpiryDate() <> 0 Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed getting expiry date from ped", 0, _errorInfo, -1)
					returnCode = MethodReturnCodes.MethodReturnCode.CommsError
				Else
					' For example, ReadData "0125" becomes "2501": characters 2 and 3 first, then
					' characters 0 and 1. Any other length leaves ExpiryDate unchanged, yet the
					' method still returns Success.
					If getDataFromPed.ReadData.Length = 4 Then
						'
						' Swap the month and year around
						'
						transactionInfo.ExpiryDate = TextUtils.Concatenate(getDataFromPed.ReadData.Substring(2, 2), getDataFromPed.ReadData.Substring(0, 2), "", "", "", "", "", "", "", "", "", "", "", "", "")
					End If
					returnCode = MethodReturnCodes.MethodReturnCode.Success
				End If

				If Not _maintainConnection Then
					clientLogin.Logout()
				End If
			End If

			' A per-call session is stopped on the normal path; the Catch repeats this if an
			' exception skipped it.
			If Not _maintainConnection Then
				session.StopClient()
			Else
				If returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError Then
					LogoutClient(False)
				End If
			End If

			If _logXmlTransaction Then
				_xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "GetExpiryDateEntry", transactionInfo, _errorInfo, returnCode)
			End If

		Catch ex As Exception
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Expiry date entry failed [", ex.Message, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
			returnCode = MethodReturnCodes.MethodReturnCode.UnhandledError
			' Per-call cleanup on an exception works as in GetCv2DataEntry: log out only if login
			' had succeeded, then stop the session.
			If Not _maintainConnection Then
				If [continue] Then
					clientLogin.Logout()
				End If
				session.StopClient()
			End If
		End Try

		Return returnCode

	End Function

#End Region
End Class
