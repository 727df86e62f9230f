Option Explicit On
Option Strict On

Imports Zenvito.Library.Common

''' <summary>
''' Transaction limits enquiry for one card entry method, scheme, currency and transaction type. The
''' online path uses the router and the offline path uses local offline processing. Set the request
''' properties and Session, call LimitsEnquiry, then read the limit properties.
''' </summary>
Public Class PRClientTransactionLimits
    Private Const FUNCTION_RETURN_SUCCESS As Integer = 0
    Private Const FUNCTION_RETURN_FAILED As Integer = 1
    Private Const OFFLINE_AVAILABLE As Integer = 2

	Private m_strScheme As String = ""
	Private m_lDataEntry As PRTRANSLIMITS_DATAENTRY
	Private m_strCurrencyCode As String = ""
	Private m_lTransactionType As PRTRANSLIMITS_TRANSTYPES
	''' <summary>
	''' Must be set through Session before LimitsEnquiry.
	''' </summary>
	Private _session As PRClientSession ' Local copy
	Private m_strErrorMessage As String
	Private m_lErrorCode As Integer
	Private m_lFloorLimit As Integer
	Private m_lStandInFloorLimit As Integer
	Private m_lCashFloorLimit As Integer
	Private m_lStandInCashFloorLimit As Integer
	Private m_lMaxTransactionAmount As Integer
	Private m_lMaxCashAmount As Integer
	Private m_bReversalsAllowed As Boolean
	Private m_lOnlinePolicy As PRTRANSLIMITS_ONLINEPOLICY

	' Limit enquiry packet:
	'		Request
	'			0 - Data entry	(K/S/D/C)
	'			1 - Scheme
	'			2 - Currency code
	'			3 - Transaction type
	'
	'		Response
	'			0 - Floor Limit
	'			1 - Standin Floor Limit
	'			2 - Cash floor Limit
	'			3 - Cash standin Floor Limit
	'			4 - Max transaction amount
	'			5 - Max cash amount
	'			6 - Reversals ('R' - yes, 'N' - No)
	'			7 - Online Policy ('0' - always online, '1' - never online, '2' - Floor limit)
	'
	Private Const FLDCNT_REQ As Short = 4
	''' <summary>
	''' The response must have at least this many fields.
	''' </summary>
	Private Const FLDCNT_RSP As Short = 8

	Private Const FLDID_REQ_DATAENTRY As Short = 0
	Private Const FLDID_REQ_SCHEME As Short = 1
	Private Const FLDID_REQ_CURRCODE As Short = 2
	Private Const FLDID_REQ_TRANSTYPE As Short = 3

	Private Const FLDID_RSP_FLOORLIMIT As Short = 0
	Private Const FLDID_RSP_STANDINFLLIMIT As Short = 1
	Private Const FLDID_RSP_CASHFLOORLIMIT As Short = 2
	Private Const FLDID_RSP_STANDINCASHFLLIMIT As Short = 3
	Private Const FLDID_RSP_MAXTRANSAMOUNT As Short = 4
	Private Const FLDID_RSP_MAXCASHAMOUNT As Short = 5
	Private Const FLDID_RSP_REVALLOWED As Short = 6
	Private Const FLDID_RSP_ONLINEPOLICY As Short = 7

	Private Const REVALLOW_ALLOWED As String = "R"
	Private Const OP_AlWAYSONLINE As String = "0"
	Private Const OP_NEVERONLINE As String = "1"

	Public Enum PRTRANSLIMITS_TRANSTYPES
		PRTRANSLIMITS_TT_NONE = 0
		PRTRANSLIMITS_TT_SALE
		PRTRANSLIMITS_TT_SWC
		PRTRANSLIMITS_TT_CASHADV
		PRTRANSLIMITS_TT_PREAUTHSALE
		PRTRANSLIMITS_TT_FINALSALE
		PRTRANSLIMITS_TT_REFUND
		PRTRANSLIMITS_TT_CHEQUEAUTH
		PRTRANSLIMITS_TT_PREAUTHREFUND
		PRTRANSLIMITS_TT_FINALREFUND
	End Enum

	Public Enum PRTRANSLIMITS_DATAENTRY
		PRTRANSLIMITS_DE_KEYED = 0
		PRTRANSLIMITS_DE_SWIPED
		PRTRANSLIMITS_DE_DIPPED
		PRTRANSLIMITS_DE_TAPPED
	End Enum

	Public Enum PRTRANSLIMITS_ONLINEPOLICY
		PRTRANSLIMITS_OP_ALWAYSONLINE = 0
		PRTRANSLIMITS_OP_NEVERONLINE
		PRTRANSLIMITS_OP_USEFLOORLIMIT
	End Enum

	''' <summary>
	''' Asks the router for the limits that match the current data entry, scheme, currency and
	''' transaction type, and stores them in this object's fields. Session must be set, logged in
	''' and connected, or the call fails without sending. Returns FUNCTION_RETURN_SUCCESS,
	''' FUNCTION_RETURN_FAILED, OFFLINE_AVAILABLE, or whatever OfflineLimitEnquiry returns. On
	''' failure, details are in strErrorMessage and lErrorCode.
	''' </summary>
	Public Function LimitsEnquiry() As Integer
		'----------------------------- 
		'Function  : LimitsEnquiry
		'Description :	Request Pin Transaction limits.
		'Inputs		:	
		'Returns	:	0 - success
		'				1 - fail
		'				2 - Offline available
		'Globals	:	
		'Date		:   23/03/2011
		'Modification history :	
		'----------------------------- 
		Dim lRetCode As Integer
		Dim objHeader As TPRHeaderPkt
		Dim strHeader As String = ""
		Dim strPayload As String = ""
		Dim strRecvData As String = ""
		Dim strRecvPayLoad As String = ""

		Try

			' Default function return
			lRetCode = FUNCTION_RETURN_FAILED
			objHeader = New TPRHeaderPkt(_session)
			If _session Is Nothing Then
				' No session set
				m_strErrorMessage = "Communications object not created. Must start client"
				m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
			ElseIf _session.IsClientLoggedIn() = False Then
				' Not logged into PR
				m_strErrorMessage = "Client not currently logged into PayRouter"
				m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
			ElseIf _session.IsConnectionIntact("") <> FUNCTION_RETURN_SUCCESS Then
				' Connection down
				m_strErrorMessage = _session.strErrorMessage
				m_lErrorCode = _session.lErrorCode
			Else
				' In offline mode nothing is sent to the router. The offline result is returned as
				' it is.
				If _session.InOfflineMode() Then
					lRetCode = OfflineLimitEnquiry()


					' Build  limit enquiry request payload
				ElseIf BuildPayload(strPayload) = FUNCTION_RETURN_SUCCESS Then
					' Build and send limit enquiry request as normal
					objHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LIMITSENQUIRY
					' The header carries the payload length in characters.
					objHeader.lPayLoadLength = Len(strPayload)
					objHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
					objHeader.lAttempt = 1
					objHeader.lPktErrorCode = 0
					objHeader.strClientId = _session.GetCurrentClientID()
					objHeader.strMerchantId = _session.GetCurrentMerchantID()
					' Build the header as a string to send to PayRouter
					If objHeader.BuildPacket(strHeader, False) <> FUNCTION_RETURN_SUCCESS Then
						m_strErrorMessage = objHeader.strErrorMessage
						m_lErrorCode = objHeader.lErrorCode
					Else
						' PayRouter communications object created - send out request
						If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LIMITSENQUIRY, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_LIMITSENQUIRY, strHeader & strPayload, strRecvData, strRecvPayLoad, False, Nothing) <> FUNCTION_RETURN_SUCCESS Then
							' Problem communicating with PayRouter
							m_strErrorMessage = _session.strErrorMessage
							m_lErrorCode = _session.lErrorCode
						Else
							If objHeader.BreakOutPacket(strRecvData) <> FUNCTION_RETURN_SUCCESS Then
								' Bog standard response packet was not that good
								m_strErrorMessage = objHeader.strErrorMessage
								m_lErrorCode = objHeader.lErrorCode
							Else
								' Have the contents of the response packet - determine what to do with it
								Select Case objHeader.lPacketType
									' The error text comes from the payload and the code from the
									' header's packet error code.
									Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
										' All went pear shaped!  Get out as quick as possible!
										' Check for password expiry first
										If _session.BreakoutErrorMessage(strRecvPayLoad, m_strErrorMessage) <> FUNCTION_RETURN_SUCCESS Then
											' Bog standard response packet was not that good
											m_strErrorMessage = _session.strErrorMessage
											m_lErrorCode = _session.lErrorCode
										Else
											' Contents of response packet is valid
											' Munge any but error code and add packet extra description
											m_lErrorCode = objHeader.lPktErrorCode
										End If
										' This runs whether or not the error payload could be
										' broken out. It rewrites the code and message in place.
										_session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
									Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
										' PayRouter session going down - no point hanging around!
										m_strErrorMessage = "Connection to PayRouter closed"
										m_lErrorCode = ERRNO_GENERAL_TERMINATE
									Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_LIMITSENQUIRY
										' Expected packet so break it out and see what was sent back
										lRetCode = BreakOutPayload(strRecvPayLoad)
									Case Else
										' Got a packet other than that  expected
										m_strErrorMessage = "Got unexpected packet from PayRouter"
										m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
								End Select
							End If
						End If
					End If
				End If
			End If

			' Logging
			If lRetCode = FUNCTION_RETURN_FAILED Then
				TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
				' Only error code 12100 turns a failure into OFFLINE_AVAILABLE. The error has
				' already been logged, and the message and code stay set for the caller.
				If m_lErrorCode = 12100 Then
					lRetCode = OFFLINE_AVAILABLE
				End If
			End If


		Catch ExcError As Exception

			' An exception skips the logging and the 12100 check above, so it always returns
			' FUNCTION_RETURN_FAILED with code 30000.
			m_strErrorMessage = "PRClientTransactionLimits.LimitsEnquiry() Failed - " & ExcError.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			lRetCode = FUNCTION_RETURN_FAILED

		End Try

		Return lRetCode

	End Function

	Private Function BuildPayload(ByRef strPacket As String) As Integer
		Dim lRetCode As Integer
		' FLDCNT_REQ - 1 gives indexes 0 to 3, one per request field.
		Dim strFields(FLDCNT_REQ - 1) As String
		Dim objCSVRecord As CSVRecord

		Try

			' Set default return code.
			lRetCode = FUNCTION_RETURN_FAILED
			objCSVRecord = New CSVRecord

			' Build array of field data.
			strFields(FLDID_REQ_SCHEME) = m_strScheme
			strFields(FLDID_REQ_CURRCODE) = m_strCurrencyCode

			' The letters must match the codes the router expects for request field 0. A value not
			' listed leaves field 0 as Nothing.
			Select Case m_lDataEntry
				Case PRTRANSLIMITS_DATAENTRY.PRTRANSLIMITS_DE_KEYED
					strFields(0) = "K"
				Case PRTRANSLIMITS_DATAENTRY.PRTRANSLIMITS_DE_SWIPED
					strFields(0) = "S"
				Case PRTRANSLIMITS_DATAENTRY.PRTRANSLIMITS_DE_DIPPED
					strFields(0) = "D"
				Case PRTRANSLIMITS_DATAENTRY.PRTRANSLIMITS_DE_TAPPED
					strFields(0) = "C"
			End Select

			' A type with no case here, such as TT_NONE, leaves field 3 as Nothing. How that
			' appears in the packet depends on CSVRecord.
			Select Case m_lTransactionType
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_SALE
					' Pre-auth sale and final sale both send "E".
					strFields(3) = "A"
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_SWC
					strFields(3) = "B"
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_CASHADV
					strFields(3) = "C"
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_PREAUTHSALE
					strFields(3) = "E"
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_FINALSALE
					strFields(3) = "E"
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_REFUND
					strFields(3) = "F"
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_CHEQUEAUTH
					strFields(3) = "G"
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_PREAUTHREFUND
					strFields(3) = "N"
				Case PRTRANSLIMITS_TRANSTYPES.PRTRANSLIMITS_TT_FINALREFUND
					strFields(3) = "O"
			End Select

			' Build up the actual payload.
			If objCSVRecord.BuildPacket(strFields, FLDCNT_REQ, strPacket) <> FUNCTION_RETURN_SUCCESS Then
				m_strErrorMessage = "Error building Transaction limits request packet"
				m_lErrorCode = ERRNO_PRTRANSLIMITS_BUILDPACKET
			Else
				lRetCode = FUNCTION_RETURN_SUCCESS
			End If

		Catch ExcError As Exception

			m_strErrorMessage = "PRClientTransactionLimits.BuildPayload() Failed - " & ExcError.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			lRetCode = FUNCTION_RETURN_FAILED

		End Try

		Return lRetCode

	End Function

	Private Function BreakOutPayload(ByVal strPacket As String) As Integer
		'----------------------------- 
		'Function  : BreakOutPayload
		'Description : Takes the packet contents of a Limit enquiry response packet
		'				and breaks out all the parts.
		'Inputs		:	ByVal strPacket As String - data received from PayRouter.
		'Returns	:	0 - success
		'				1 - fail
		'Globals	:	m_strErrorMessage - Set to empty string if successful otherwise the
		'								error message is set (use the Get method to access the message).
		'				m_lErrorCode - Set to zero if successful otherwise the error code
		'								is set (use the Get method to access the code).
		'				m_lFloorLimit - Floor limit.
		'               m_lStandInFloorLimit - Stand-in floor limit.
		'               m_lCashFloorLimit - Cash floor limit.
		'               m_lStandInCashFloorLimit - Stand-in cash floor limit.
		'               m_lMaxTransactionAmount - Max transaction limit.
		'               m_lMaxCashAmount - Max cash limit.
		'               m_bReversalsAllowed - Allow reversals?
		'               m_lOnlinePolicy - Online policy
		'Date		:   23/03/2011
		'Modification history :	
		'----------------------------- 
		Dim lRetCode As Integer
		Dim strFields(0) As String
		Dim objCSVRecord As CSVRecord
		Dim intFieldsCounted As Integer

		Try

			' Set default return code.
			lRetCode = FUNCTION_RETURN_FAILED
			objCSVRecord = New CSVRecord

			' Build array of field data.
			If objCSVRecord.BreakOutFields(strFields, intFieldsCounted, strPacket) <> FUNCTION_RETURN_SUCCESS Then
				m_strErrorMessage = "Error breaking out Transaction limits response packet"
				m_lErrorCode = ERRNO_PRTRANSLIMITS_BREAKOUTDATA
			ElseIf intFieldsCounted < FLDCNT_RSP Then
				' Not even close to the expected number of fields
				m_strErrorMessage = "too few fields in Transaction limits response packet"
				m_lErrorCode = ERRNO_PRTRANSLIMITS_TOOFEWFIELDS
			Else
				m_lFloorLimit = TextUtils.ConvertToInt(strFields(FLDID_RSP_FLOORLIMIT))
				m_lStandInFloorLimit = TextUtils.ConvertToInt(strFields(FLDID_RSP_STANDINFLLIMIT))
				m_lCashFloorLimit = TextUtils.ConvertToInt(strFields(FLDID_RSP_CASHFLOORLIMIT))
				m_lStandInCashFloorLimit = TextUtils.ConvertToInt(strFields(FLDID_RSP_STANDINCASHFLLIMIT))
				m_lMaxTransactionAmount = TextUtils.ConvertToInt(strFields(FLDID_RSP_MAXTRANSAMOUNT))
				m_lMaxCashAmount = TextUtils.ConvertToInt(strFields(FLDID_RSP_MAXCASHAMOUNT))

				' Only an exact "R" means reversals are allowed. Anything else, including "N",
				' lowercase or empty, means not allowed.
				If strFields(FLDID_RSP_REVALLOWED) = REVALLOW_ALLOWED Then
					m_bReversalsAllowed = True
				Else
					m_bReversalsAllowed = False
				End If

				' Any value other than "0" or "1", including "2" or empty, falls back to using the
				' floor limit.
				Select Case strFields(FLDID_RSP_ONLINEPOLICY)
					Case OP_AlWAYSONLINE
						m_lOnlinePolicy = PRTRANSLIMITS_ONLINEPOLICY.PRTRANSLIMITS_OP_ALWAYSONLINE
					Case OP_NEVERONLINE
						m_lOnlinePolicy = PRTRANSLIMITS_ONLINEPOLICY.PRTRANSLIMITS_OP_NEVERONLINE
					Case Else
						m_lOnlinePolicy = PRTRANSLIMITS_ONLINEPOLICY.PRTRANSLIMITS_OP_USEFLOORLIMIT
				End Select

				lRetCode = FUNCTION_RETURN_SUCCESS

			End If

		Catch ExcError As Exception

			m_strErrorMessage = "PRClientTransactionLimits.BreakOutPayload() Failed - " & ExcError.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			lRetCode = FUNCTION_RETURN_FAILED

		End Try

		' Assigning to the function name returns this value, the same as Return.
		BreakOutPayload = lRetCode

	End Function

	Private Function OfflineLimitEnquiry() As Integer
		Dim lRetCode As Integer
		Dim objTransInfo As PRClientTransInfo
		Dim objExtraData As TPRExtraPacketData
		Dim objOfflineTransaction As TPROfflineTransaction
		Dim strHeader As String = ""
		' Upper bound 7 gives eight entries, matching FLDCNT_RSP.
		Dim astrFields(7) As String

		Try

			' Defaullt function return
			lRetCode = FUNCTION_RETURN_FAILED

			objTransInfo = New PRClientTransInfo
			objExtraData = New TPRExtraPacketData
			objOfflineTransaction = New TPROfflineTransaction(_session)

			' These CType casts convert by underlying value. They are only right while both enums
			' in each pair keep the same numeric order.
			objTransInfo.lDataEntry = CType(m_lDataEntry, PRClientTransInfo.PRTRANSINFO_DATAENTRY)
			objTransInfo.lTransactionType = CType(m_lTransactionType, PRClientTransInfo.PRTRANSINFO_TRANSTYPES)
			objTransInfo.strScheme = m_strScheme
			objTransInfo.strISOCode = m_strCurrencyCode

			' Log the request 
			If BuildPayload(strHeader) <> FUNCTION_RETURN_SUCCESS Then
				TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
			Else
				TPRClientLog.Logit("[OFFLINE LIMIT ENQUIRY REQ : " & strHeader & "]", False)
			End If

			' Do the limit enquiry 
			lRetCode = objOfflineTransaction.ProcessRequest(TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_LIMITENQUIRY, objTransInfo, objExtraData)
			' ProcessRequest may return values other than FAILED and SUCCESS. Those leave the
			' limits and error fields untouched and are passed back as they are.
			If lRetCode = FUNCTION_RETURN_FAILED Then

				' Save the error
				m_strErrorMessage = objOfflineTransaction.strErrorMessage
				m_lErrorCode = objOfflineTransaction.lErrorCode

			ElseIf lRetCode = FUNCTION_RETURN_SUCCESS Then

				' Transfer limits across
				m_lFloorLimit = objExtraData.lFloorLimit
				m_lStandInFloorLimit = objExtraData.lStandInFloorLimit
				m_lCashFloorLimit = objExtraData.lCashFloorLimit
				m_lStandInCashFloorLimit = objExtraData.lStandInCashFloorLimit
				m_lMaxTransactionAmount = objExtraData.lMaxTransactionAmount
				m_lMaxCashAmount = objExtraData.lMaxCashAmount
				' Offline limits always disallow reversals and never go online, whatever the
				' offline data holds.
				m_bReversalsAllowed = False
				m_lOnlinePolicy = PRTRANSLIMITS_ONLINEPOLICY.PRTRANSLIMITS_OP_NEVERONLINE

				' Log the response
				Dim objCSVRec As CSVRecord
				objCSVRec = New CSVRecord
				astrFields(FLDID_RSP_FLOORLIMIT) = CStr(m_lFloorLimit)
				astrFields(FLDID_RSP_STANDINFLLIMIT) = CStr(m_lStandInFloorLimit)
				astrFields(FLDID_RSP_CASHFLOORLIMIT) = CStr(m_lCashFloorLimit)
				astrFields(FLDID_RSP_STANDINCASHFLLIMIT) = CStr(m_lStandInCashFloorLimit)
				astrFields(FLDID_RSP_MAXTRANSAMOUNT) = CStr(m_lMaxTransactionAmount)
				astrFields(FLDID_RSP_MAXCASHAMOUNT) = CStr(m_lMaxCashAmount)
				' The log uses "1"/"0" for reversals, not the "R"/"N" of the router response, so
				' offline and online log lines differ in this field.
				astrFields(FLDID_RSP_REVALLOWED) = CStr(IIf(m_bReversalsAllowed, "1", "0"))
				astrFields(FLDID_RSP_ONLINEPOLICY) = CStr(1) ' Never Online
				' The built string is only used for the log line below.
				objCSVRec.BuildPacket(astrFields, FLDCNT_RSP, strHeader)
				TPRClientLog.Logit("[OFFLINE LIMIT ENQUIRY RSP : " & strHeader & "]", False)

			End If

			objTransInfo = Nothing
			objExtraData = Nothing
			objOfflineTransaction = Nothing

		Catch ExcError As Exception

			m_strErrorMessage = "PRClientTransactionLimits.OfflineLimitEnquiry() Failed - " & ExcError.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			lRetCode = FUNCTION_RETURN_FAILED

		End Try

		Return lRetCode

	End Function

	Public Property lDataEntry() As PRTRANSLIMITS_DATAENTRY
		Get
			lDataEntry = m_lDataEntry
		End Get
		Set(ByVal Value As PRTRANSLIMITS_DATAENTRY)
			m_lDataEntry = Value
		End Set
	End Property

	Public Property strCurrencyCode() As String
		Get
			strCurrencyCode = m_strCurrencyCode
		End Get
		Set(ByVal Value As String)
			m_strCurrencyCode = Value
		End Set
	End Property

	Public Property lTransactionType() As PRTRANSLIMITS_TRANSTYPES
		Get
			lTransactionType = m_lTransactionType
		End Get
		Set(ByVal Value As PRTRANSLIMITS_TRANSTYPES)
			m_lTransactionType = Value
		End Set
	End Property

	Public ReadOnly Property strErrorMessage() As String
		Get
			strErrorMessage = m_strErrorMessage
		End Get
	End Property

	Public ReadOnly Property lErrorCode() As Integer
		Get
			lErrorCode = m_lErrorCode
		End Get
	End Property

	Public ReadOnly Property lFloorLimit() As Integer
		Get
			lFloorLimit = m_lFloorLimit
		End Get
	End Property

	Public ReadOnly Property lStandInFloorLimit() As Integer
		Get
			lStandInFloorLimit = m_lStandInFloorLimit
		End Get
	End Property

	Public ReadOnly Property lCashFloorLimit() As Integer
		Get
			lCashFloorLimit = m_lCashFloorLimit
		End Get
	End Property

	Public ReadOnly Property lStandInCashFloorLimit() As Integer
		Get
			lStandInCashFloorLimit = m_lStandInCashFloorLimit
		End Get
	End Property

	Public ReadOnly Property lMaxTransactionAmount() As Integer
		Get
			lMaxTransactionAmount = m_lMaxTransactionAmount
		End Get
	End Property

	Public ReadOnly Property lMaxCashAmount() As Integer
		Get
			lMaxCashAmount = m_lMaxCashAmount
		End Get
	End Property

	Public ReadOnly Property bReversalsAllowed() As Boolean
		Get
			bReversalsAllowed = m_bReversalsAllowed
		End Get
	End Property

	Public ReadOnly Property lOnlinePolicy() As PRTRANSLIMITS_ONLINEPOLICY
		Get
			lOnlinePolicy = m_lOnlinePolicy
		End Get
	End Property

	Public Property strScheme() As String
		Get
			strScheme = m_strScheme
		End Get
		Set(ByVal Value As String)
			m_strScheme = Value
		End Set
	End Property

	Public Property Session() As PRClientSession
		Get
			Return _session
		End Get
		Set(ByVal value As PRClientSession)
			_session = value
		End Set
	End Property

End Class
