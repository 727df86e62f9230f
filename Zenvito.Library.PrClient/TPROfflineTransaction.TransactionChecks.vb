Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Localisation

Partial Friend Class TPROfflineTransaction

#Region "Internal Status Reporting"

#End Region

	' -------------------------------------------------------------------------------------------------------------------------------------
	' Private Member Variables
	' -------------------------------------------------------------------------------------------------------------------------------------

	Private Function DoTransactionChecks(ByVal lRequestType As TRANSACTION_REQUESTTYPE, ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef oCardConfig As TPRCardConfiguration) As Integer

		' Returns 0 when the transaction passes every check and 1 otherwise, including on any
		' trapped exception. On success, oExtraInfo.bUnderFloorLimit says whether the transaction
		' may be approved offline. The limit and acquirer record IDs left in oExtraInfo are
		' 1-based indexes into their tables, 0 when nothing matched, and records are read with ID
		' - 1.
		Dim lIdx As Integer
		Dim lCount As Integer
		Dim bRet As Boolean
		' lTransAmount and lCashAmount hold this card's cumulative offline sale and cash totals;
		' they are only filled when an authorisation reaches GetCumulativeOfflineAmount and
		' otherwise stay 0.
		Dim lTransAmount As Integer
		Dim lCashAmount As Integer
		' Set when an amount is above its maximum or the cumulative lookup fails; it makes the
		' method fail even though bRet stays True.
		Dim bTransAmountExceeded As Boolean
		Dim bCanDoOffline As Boolean
		Dim bIsFallback As Boolean

		Try
			' Preset to failure so any path that does not reach the success branch returns 1.
			DoTransactionChecks = 1

			' get the various limit bitmap values
			Dim lDataEntryBitmapValue As Integer = GetDataEntryBitmapValue(oTxInfo.lDataEntry)
			' Each of the three bitmap values is ANDed with a configured bitmap field; a zero
			' result means that entry method, mode or type is not enabled in that record.
			Dim lTransModeBitmapValue As Integer = GetTransModeBitmapValue(oTxInfo.lTransactionMode)
			Dim lTransTypeBitmapValue As Integer = GetTransTypeBitmapValue(oTxInfo.lTransactionType)

			' Reset before matching so a failed match leaves no record IDs, floor-limit flag or
			' floor limit from a previous call.
			oExtraInfo.lLimitRecID = 0
			oExtraInfo.lAcquirerRecID = 0
			oExtraInfo.bUnderFloorLimit = False
			oExtraInfo.lFloorLimit = 0

			bRet = False


			' Attempt to match the Scheme Table
			If (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP, 0)) And lDataEntryBitmapValue) = 0 Then
				' Only record 0 of the scheme-rules table is checked, and the tests run in order,
				' so the reported error is the first unsupported item: data entry, then
				' transaction mode, then transaction type.
				Call SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_DATAENTRYMODENOTSUPPORTED, oTxInfo)

			ElseIf (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSMODEBITMAP, 0)) And lTransModeBitmapValue) = 0 Then
				Call SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSMODENOTSUPPORTED, oTxInfo)

			ElseIf (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSTYPESBITMAP, 0)) And lTransTypeBitmapValue) = 0 Then
				Call SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSNOTSUPPORTED, oTxInfo)
			Else
				bRet = True
			End If

			If (bRet = True) Then

				bRet = False
				' First match wins: a record needs a scheme name equal ignoring case or "*",
				' exactly the same currency code, and overlapping data-entry and transaction-type
				' bits. Record order in the configuration decides priority, so a "*" row placed
				' above a scheme-specific row with the same currency and bits is chosen instead of
				' it.
				lCount = oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS)
				For lIdx = 1 To lCount
					If (VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lIdx - 1)) = VB6Wrapper.UCase(oTxInfo.strScheme) Or VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lIdx - 1)) = "*") And oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE, lIdx - 1) = oTxInfo.strISOCode And (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP, lIdx - 1)) And lDataEntryBitmapValue) <> 0 And (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSTYPESBITMAP, lIdx - 1)) And lTransTypeBitmapValue) <> 0 Then
						' found a matching set of limit parameters and data entry approach for the card scheme
						oExtraInfo.lLimitRecID = lIdx
						bRet = True
						Exit For
					End If
				Next lIdx

				' When no limits record matches, the acquirer stage and all field checks are
				' skipped.
				If bRet = False Then Call SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSTYPENOPERMITTEDLIMITS, oTxInfo)
			End If

			' Attempt to match the Acquirers Table
			If bRet = True Then
				bRet = False
				' Acquirer matching uses scheme (or "*") and currency as above but checks only the
				' transaction-mode bits, not data entry or type; the AND result itself is the
				' condition, so any non-zero overlap counts as a match.
				lCount = oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS)
				For lIdx = 1 To lCount
					If (VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lIdx - 1)) = VB6Wrapper.UCase(oTxInfo.strScheme) Or VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lIdx - 1)) = "*") And oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE, lIdx - 1) = oTxInfo.strISOCode And (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSMODEBITMAP, lIdx - 1)) And lTransModeBitmapValue) Then
						' found a matching acquirer for the card scheme being used
						oExtraInfo.lAcquirerRecID = lIdx
						bRet = True
						Exit For
					End If
				Next lIdx

				' An acquirer miss sets the general offline configuration-failure code and message
				' directly rather than through SetTransactionErrorCodeAndMessage.
				If bRet = False Then
					m_strErrorMessage = "Failure. Check offline configuration file settings"
					m_lErrorCode = ERRNO_OFFLINETX_CONFIGFAILURE
				End If
			End If

			' check fields that all transactions need
			Dim dtNow As Date = DateTime.Now
			' dtNow is read once before both defaults, so an empty date and an empty time are
			' filled from the same instant rather than a date read before midnight and a time read
			' after it.
			If (bRet) Then

				bRet = False
				' An empty date is filled in as yyyyMMdd; a supplied one must be exactly 8
				' characters and numeric.
				If (VB6Wrapper.Len(oTxInfo.strTransactionDate) = 0) Then

					oTxInfo.strTransactionDate = VB6Wrapper.Format(dtNow, "yyyyMMdd")
					bRet = True
				Else

					If Not (VB6Wrapper.Len(oTxInfo.strTransactionDate) = 8) Or Not VB6Wrapper.IsNumeric(oTxInfo.strTransactionDate) Then
						m_strErrorMessage = "Invalid date field"
						m_lErrorCode = ERRNO_OFFLINETX_INVALIDDATE
					Else
						bRet = True
					End If
				End If
			End If
			If (bRet) Then

				bRet = False
				' Same rule for time: empty becomes HHmmss from dtNow, otherwise it must be
				' exactly 6 numeric characters.
				If (VB6Wrapper.Len(oTxInfo.strTransactionTime) = 0) Then
					oTxInfo.strTransactionTime = VB6Wrapper.Format(dtNow, "HHmmss")
					bRet = True
				Else
					If Not (VB6Wrapper.Len(oTxInfo.strTransactionTime) = 6) Or Not VB6Wrapper.IsNumeric(oTxInfo.strTransactionTime) Then
						m_strErrorMessage = "Invalid time field"
						m_lErrorCode = ERRNO_OFFLINETX_INVALIDTIME
					Else
						bRet = True
					End If
				End If
			End If
			If (bRet) Then

				bRet = False
				' The range checks that follow use fixed bounds: transaction type 1 to 10, data
				' entry 0 to 4, mode 0 to 3, force online 0 to 13, CV2 status 0 to 4; the currency
				' code is checked only for a length of 3.
				If ((oTxInfo.lTransactionType < 1) Or (oTxInfo.lTransactionType > 10)) Then
					m_strErrorMessage = "Invalid transaction type field"
					m_lErrorCode = ERRNO_OFFLINETX_INVALIDTRANSTYPE
				Else
					bRet = True
				End If
			End If
			If (bRet) Then

				bRet = False
				If ((oTxInfo.lDataEntry < 0) Or (oTxInfo.lDataEntry > 4)) Then
					m_strErrorMessage = "Invalid data entry field"
					m_lErrorCode = ERRNO_OFFLINETX_INVALIDDATAENTRY
				Else
					bRet = True
				End If
			End If
			If (bRet) Then

				bRet = False
				If ((oTxInfo.lTransactionMode < 0) Or (oTxInfo.lTransactionMode > 3)) Then
					m_strErrorMessage = "Invalid transaction mode field"
					m_lErrorCode = ERRNO_OFFLINETX_INVALIDTRANSMODE
				Else
					bRet = True
				End If
			End If
			If (bRet) Then

				bRet = False
				If ((oTxInfo.lForceOnline < 0) Or (oTxInfo.lForceOnline > 13)) Then
					m_strErrorMessage = "Invalid force online field"
					m_lErrorCode = ERRNO_OFFLINETX_INVALIDFORCEONLINE
				Else
					bRet = True
				End If
			End If
			If (bRet) Then

				bRet = False
				If (VB6Wrapper.Len(oTxInfo.strISOCode) <> 3) Then
					m_strErrorMessage = "Invalid currency code field"
					m_lErrorCode = ERRNO_OFFLINETX_INVALIDCURRCODE
				Else
					bRet = True
				End If
			End If
			If (bRet) Then

				bRet = False
				' Amount rules depend on the type: sale with cash needs valid sale and cash
				' amounts, cash advance needs a sale amount converting to 0 or less plus a valid
				' cash amount, and every other type needs only a valid sale amount.
				Select Case oTxInfo.lTransactionType
					Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
						If (ValidateAmountField(oTxInfo.strSaleAmount) = False) Then
							m_strErrorMessage = "Invalid amount field value"
							m_lErrorCode = ERRNO_OFFLINETX_INVALIDSALEFIELD
						ElseIf (ValidateAmountField(oTxInfo.strCashAmount) = False) Then
							m_strErrorMessage = "Invalid cash field value"
							m_lErrorCode = ERRNO_OFFLINETX_INVALIDCASHFIELD
						Else
							bRet = True
						End If

					Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
						If (TextUtils.ConvertToInt(oTxInfo.strSaleAmount) > 0) Then
							m_strErrorMessage = "Invalid amount field value"
							m_lErrorCode = ERRNO_OFFLINETX_INVALIDSALEFIELD
						ElseIf (ValidateAmountField(oTxInfo.strCashAmount) = False) Then
							m_strErrorMessage = "Invalid cash field value"
							m_lErrorCode = ERRNO_OFFLINETX_INVALIDCASHFIELD
						Else
							bRet = True
						End If

					Case Else
						If (ValidateAmountField(oTxInfo.strSaleAmount) = False) Then
							m_strErrorMessage = "Invalid amount field value"
							m_lErrorCode = ERRNO_OFFLINETX_INVALIDSALEFIELD
						Else
							bRet = True
						End If
				End Select
			End If
			If (bRet) Then

				bRet = False
				' A CVV is required only when the status says it was provided, and then it must be
				' non-empty and numeric.
				If ((oTxInfo.lCV2Status < 0) Or (oTxInfo.lCV2Status > 4)) Then
					m_strErrorMessage = "Invalid CV2 status field"
					m_lErrorCode = ERRNO_OFFLINETX_INVALIDCV2STATUS
				ElseIf ((oTxInfo.lCV2Status = PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_PROVIDED) And ((VB6Wrapper.Len(oTxInfo.strCVV) = 0) Or (VB6Wrapper.IsNumeric(oTxInfo.strCVV) = False))) Then
					m_strErrorMessage = "Invalid CV2 field value"
					m_lErrorCode = ERRNO_OFFLINETX_INVALIDCV2VALUE
				Else
					bRet = True
				End If
			End If

			' process the floor limit scheme rules if possible
			If (bRet) Then

				' The four limits come from the limits record matched earlier, read at lLimitRecID
				' - 1 because the stored ID is 1-based.
				Dim lStandInFloorLimit As Integer = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_STANDINFLLIMIT, oExtraInfo.lLimitRecID - 1)
				Dim lMaxTransAmount As Integer = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_MAXTRANSAMOUNT, oExtraInfo.lLimitRecID - 1)
				Dim lCashStandInFloorLimit As Integer = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CASHSTANDINFLLIMIT, oExtraInfo.lLimitRecID - 1)
				Dim lMaxCashAmount As Integer = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_MAXCASHAMOUNT, oExtraInfo.lLimitRecID - 1)

				If (((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) Or (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED)) And (lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE)) Then
					oExtraInfo.lFloorLimit = lStandInFloorLimit
				End If

				bTransAmountExceeded = False
				bCanDoOffline = False

				Select Case oTxInfo.lTransactionType
					Case _
					 PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PAYMENT

						If TextUtils.ConvertToInt(oTxInfo.strSaleAmount) > lMaxTransAmount Then
							m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.mREFUND_FAILED)
							m_lErrorCode = 2600
							bTransAmountExceeded = True
						ElseIf (TextUtils.ConvertToInt(oTxInfo.strSaleAmount) <= lStandInFloorLimit) Then
							bCanDoOffline = True
						End If

					Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
						If TextUtils.ConvertToInt(oTxInfo.strSaleAmount) > lMaxTransAmount Then
							m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.mREFUND_FAILED)
							m_lErrorCode = 2600

							bTransAmountExceeded = True
						ElseIf (TextUtils.ConvertToInt(oTxInfo.strSaleAmount) <= lStandInFloorLimit) Then
							bCanDoOffline = True
						End If

						If bTransAmountExceeded = False Then
							If (TextUtils.ConvertToInt(oTxInfo.strCashAmount) > lMaxCashAmount) Then
								m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.mREFUND_FAILED)
								m_lErrorCode = 2602
								bTransAmountExceeded = True
							ElseIf (TextUtils.ConvertToInt(oTxInfo.strCashAmount) > lCashStandInFloorLimit) Then
								bCanDoOffline = False
							End If
						End If

					Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV

						If (TextUtils.ConvertToInt(oTxInfo.strCashAmount) > lMaxCashAmount) Then
							m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.mREFUND_FAILED)
							m_lErrorCode = 2602
							bTransAmountExceeded = True
						ElseIf (TextUtils.ConvertToInt(oTxInfo.strCashAmount) <= lCashStandInFloorLimit) Then
							bCanDoOffline = True
						End If
				End Select

				If (bTransAmountExceeded = False) Then
					' The cumulative check runs only for authorisations already under the floor
					' limit; other request types keep the per-transaction result.
					If ((lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE)) Then

						If (bCanDoOffline = True) Then
							' A non-zero return from GetCumulativeOfflineAmount fails the whole
							' check rather than just forcing the transaction online.
							If (GetCumulativeOfflineAmount((oTxInfo.strPan), lTransAmount, lCashAmount) = 0) Then

								Select Case oTxInfo.lTransactionType
									Case _
									 PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PAYMENT

										If ((TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + lTransAmount) > lStandInFloorLimit) Then
											bCanDoOffline = False
										End If

									Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC

										If ((TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + lTransAmount > lStandInFloorLimit) Or (TextUtils.ConvertToInt(oTxInfo.strCashAmount) + lCashAmount > lCashStandInFloorLimit)) Then
											bCanDoOffline = False
										End If

									Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV

										If ((TextUtils.ConvertToInt(oTxInfo.strCashAmount) + lCashAmount) > lCashStandInFloorLimit) Then
											bCanDoOffline = False
										End If
								End Select
							Else
								bTransAmountExceeded = True
							End If
						End If
					End If
				End If
			End If

			' Failure covers both a failed check (bRet False) and an exceeded amount; the message
			' set by whichever step failed is logged.
			If (bRet = False) Or (bTransAmountExceeded = True) Then

				' After a failure, only swiped cards on card-enquiry or authorise requests go
				' through fallback processing, and the method still returns 1.
				If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) And ((lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY) Or (lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE)) Then
					Call ProcessFallbackRequest(lRequestType, oTxInfo, bIsFallback, True)
				End If
				DoTransactionChecks = 1
				Call TPRClientLog.Logit(m_strErrorMessage, True)
			Else
				' bUnderFloorLimit is only set on success, so on failure it keeps the False set at
				' the start.
				oExtraInfo.bUnderFloorLimit = bCanDoOffline
				DoTransactionChecks = 0
			End If
		Catch ex As Exception
			' The exception text is appended to the message; unlike the failure branch above,
			' nothing is logged on this path.
			m_strErrorMessage = "TPROfflineTransaction.DoTransactionChecks() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			DoTransactionChecks = 1
		End Try
	End Function

	''' <summary>
	''' Calls GetLimitsRecord2 with the scheme, the offline config file location and the current
	''' merchant and client IDs, then finds the first limits record using the same scheme or "*",
	''' currency, data-entry and transaction-type rules as DoTransactionChecks, without the
	''' scheme-rules or acquirer checks. Returns 0 and fills all six limits in oExtraInfo when a
	''' record matches, and 1 otherwise.
	''' </summary>
	Private Function GetLimitValues(ByRef oCardConfig As TPRCardConfiguration, ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData) As Integer

		Dim lIdx As Integer

		Try
			GetLimitValues = 1
			oCardConfig.GetLimitsRecord2(oTxInfo.strScheme, _session.Parameters.strOfflineConfigFileLocation, _session.GetCurrentMerchantID(), _session.GetCurrentClientID())
			Dim lCount As Integer = oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS)
			' All limit fields are zeroed before the search, so a caller sees zeros when no record
			' matches or an exception occurs after this point.
			oExtraInfo.lLimitRecID = 0
			oExtraInfo.lFloorLimit = 0
			oExtraInfo.lStandInFloorLimit = 0
			oExtraInfo.lCashFloorLimit = 0
			oExtraInfo.lStandInCashFloorLimit = 0
			oExtraInfo.lMaxTransactionAmount = 0
			oExtraInfo.lMaxCashAmount = 0

			' get the various limit bitmap values
			Dim lDataEntryBitmapValue As Integer = GetDataEntryBitmapValue(oTxInfo.lDataEntry)
			Dim lTransTypeBitmapValue As Integer = GetTransTypeBitmapValue(oTxInfo.lTransactionType)

			For lIdx = 1 To lCount
				If (VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lIdx - 1)) = VB6Wrapper.UCase(oTxInfo.strScheme) Or VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lIdx - 1)) = "*") And oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE, lIdx - 1) = oTxInfo.strISOCode And (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP, lIdx - 1)) And lDataEntryBitmapValue) <> 0 And (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSTYPESBITMAP, lIdx - 1)) And lTransTypeBitmapValue) <> 0 Then
					' found a matching set of limit parameters and data entry approach for the card scheme
					oExtraInfo.lLimitRecID = lIdx
					Exit For
				End If
			Next lIdx


			' lLimitRecID stays 0 only when no record matched, which is how failure is detected
			' here. The six values are then converted from the matched record at index lLimitRecID
			' - 1.
			If (oExtraInfo.lLimitRecID = 0) Then
				Call SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSTYPENOPERMITTEDLIMITS, oTxInfo)
			Else

				oExtraInfo.lFloorLimit = TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_FLOORLIMIT, oExtraInfo.lLimitRecID - 1))
				oExtraInfo.lStandInFloorLimit = TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_STANDINFLLIMIT, oExtraInfo.lLimitRecID - 1))
				oExtraInfo.lCashFloorLimit = TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CASHFLOORLIMIT, oExtraInfo.lLimitRecID - 1))
				oExtraInfo.lStandInCashFloorLimit = TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CASHSTANDINFLLIMIT, oExtraInfo.lLimitRecID - 1))
				oExtraInfo.lMaxTransactionAmount = TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_MAXTRANSAMOUNT, oExtraInfo.lLimitRecID - 1))
				oExtraInfo.lMaxCashAmount = TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_MAXCASHAMOUNT, oExtraInfo.lLimitRecID - 1))
				GetLimitValues = 0
			End If

		Catch ex As Exception
			' A trapped exception returns 1 with its text in the message, and any limit fields not
			' yet copied stay 0.
			m_strErrorMessage = "TPROfflineTransaction.getLimitValues() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			GetLimitValues = 1

		End Try
	End Function

End Class
