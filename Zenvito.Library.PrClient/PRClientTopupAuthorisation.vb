' Sends a top-up authorisation request to PayRouter over a logged-in PRClientSession and exposes
' the reply's fields as read-only properties. TopupAuth checks the session state and has
' BuildPayload turn its arguments into an 11-field CSV payload. It then prefixes a header packet
' and sends both through SendAndReceive. When a top-up reply comes back, BreakOutPayload parses
' its fields into the member variables. Any failing step writes m_strErrorMessage and
' m_lErrorCode, which callers read through strErrorMessage and lErrorCode. Session must be
' assigned before TopupAuth, and the reply properties reflect a call only when it returned 0.
Imports Zenvito.Library.Common
Imports VB = Microsoft.VisualBasic

Public Class PRClientTopupAuthorisation
    ''' <summary>
    ''' The same 0-for-success, 1-for-failure convention used for the session, header and CSV helper
    ''' returns; each method here returns one of these values.
    ''' </summary>
    Private Enum PayRouterReturnCodes
        PRRTRNCD_SUCCESS = 0
        PRRTRNCD_FAILURE = 1
    End Enum

    ''' <summary>
    ''' The reply fields from here down, other than the two error fields, are written only by
    ''' Class_Initialize_Renamed and by a fully parsed reply. After a failed call they keep the
    ''' previous call's values.
    ''' </summary>
    Private m_lPRTransRefNo As Integer
    Private m_strAcquirerTransRefNo As String = ""
    Private m_strCardNumber As String = ""
    Private m_strExpiryDate As String = ""
    Private m_strAuthCode As String = ""
    Private m_strAuthMessage1 As String = ""
    Private m_strAuthMessage2 As String = ""
    Private m_lAuthSource As PRClientTransInfo.PRTRANSINFO_AUTHSOURCE
    Private m_lResponseCode As PRClientTransInfo.PRTRANSINFO_RESPONSECODE
    Private m_strPhoneNo As String = ""
    Private m_strMerchantNo As String = ""
    Private m_strTerminalID As String = ""
    Private m_strPhoneCompany As String = ""
    Private m_strSchemeName As String = ""
    Private m_strOption As String = ""
    Private m_strOptionDescription As String = ""
    Private m_strTrailer As String = ""
    Private m_strPANPrintInfo As String = ""
    Private m_lBalance1 As Integer
    Private m_lBalance2 As Integer
    ''' <summary>
    ''' Error text and code for the last failure. They are set by whichever step fails and are never
    ''' cleared by a later successful call.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer
    ''' <summary>
    ''' Not reset by Class_Initialize_Renamed, so it stays at the Integer default of 0 until a reply
    ''' is parsed.
    ''' </summary>
    Private m_lPayPointRefNo As Integer

    Private _session As PRClientSession

    ''' <summary>
    ''' Request record layout: REQPKT_FLDCNT fields indexed by the REQPKT_FLDID constants. The index
    ''' order differs from the parameter order; for example, expiry date is field 3 and track data
    ''' is field 4.
    ''' </summary>
    Private Const REQPKT_FLDCNT As Short = 11
    Private Const REQPKT_FLDID_DATAENTRY As Short = 0
    Private Const REQPKT_FLDID_TRANSTYPE As Short = 1
    Private Const REQPKT_FLDID_CARDNO As Short = 2
    Private Const REQPKT_FLDID_EXPDATE As Short = 3
    Private Const REQPKT_FLDID_TRACKDATA As Short = 4
    Private Const REQPKT_FLDID_CURRENCYCODE As Short = 5
    Private Const REQPKT_FLDID_TRANSAMOUNT As Short = 6
    Private Const REQPKT_FLDID_SCHEMEOPTIONID As Short = 7
    Private Const REQPKT_FLDID_PROVIDER As Short = 8
    Private Const REQPKT_FLDID_PAYMENTMETHOD As Short = 9
    Private Const REQPKT_FLDID_ACQTRANSREFNO As Short = 10

    ''' <summary>
    ''' Reply layout: at least 21 fields, read by fixed position through indexes 0 to 20.
    ''' </summary>
    Private Const RSPPKT_FLDCNT As Short = 21
    Private Const RSPPKT_FLDID_PRTRANSREFNO As Short = 0
    Private Const RSPPKT_FLDID_ACQTRANSREFNO As Short = 1
    Private Const RSPPKT_FLDID_CARDNO As Short = 2
    Private Const RSPPKT_FLDID_EXPDATE As Short = 3
    Private Const RSPPKT_FLDID_AUTHCODE As Short = 4
    Private Const RSPPKT_FLDID_AUTHMESSAGE1 As Short = 5
    Private Const RSPPKT_FLDID_AUTHMESSAGE2 As Short = 6
    Private Const RSPPKT_FLDID_AUTHSOURCE As Short = 7
    Private Const RSPPKT_FLDID_RESPONSECODE As Short = 8
    Private Const RSPPKT_FLDID_PHONENUMBER As Short = 9
    Private Const RSPPKT_FLDID_MERCHANTNO As Short = 10
    Private Const RSPPKT_FLDID_TERMINALID As Short = 11
    Private Const RSPPKT_FLDID_PHONECOMPANY As Short = 12
    Private Const RSPPKT_FLDID_SCHEMENAME As Short = 13
    Private Const RSPPKT_FLDID_OPTION As Short = 14
    Private Const RSPPKT_FLDID_OPTIONDESC As Short = 15
    Private Const RSPPKT_FLDID_SUCCESSTRAILER As Short = 16
    Private Const RSPPKT_FLDID_PANPRINTINFO As Short = 17
    Private Const RSPPKT_FLDID_BALANCE1 As Short = 18
    Private Const RSPPKT_FLDID_BALANCE2 As Short = 19
    Private Const RSPPKT_FLDID_PAYPOINTREFNO As Short = 20

    ''' <summary>
    ''' Wire letters for request field 8, one for each PRTOPUPAUTH_TOPUPPROVIDER member.
    ''' </summary>
    Private Const PROVIDER_PAYPOINT As String = "P"
    Private Const PROVIDER_PAYZONE As String = "Z"
    Private Const PROVIDER_ETOPUP As String = "E"

    ''' <summary>
    ''' Two-digit wire codes for request field 9, selected from PRTOPUPAUTH_PAYMENTMETHOD.
    ''' </summary>
    Private Const PM_CASH As String = "00"
    Private Const PM_EFT As String = "01"
    Private Const PM_CHEQUE As String = "02"

    ''' <summary>
    ''' Caller-facing provider choice; BuildPayload translates it into the PROVIDER_ letters.
    ''' </summary>
    Public Enum PRTOPUPAUTH_TOPUPPROVIDER
        PRTOPUPAUTH_TP_PAYPOINT = 0
        PRTOPUPAUTH_TP_PAYZONE = 1
        PRTOPUPAUTH_TP_ETOPUP = 2
    End Enum

    Public Enum PRTOPUPAUTH_PAYMENTMETHOD
        PRTOPUPAUTH_PM_CASH = 0
        PRTOPUPAUTH_PM_EFT = 1
        PRTOPUPAUTH_PM_CHEQUE = 2
    End Enum

    ''' <summary>
    ''' Resets the reply and error fields, except m_lPayPointRefNo, to empty or none values. Only
    ''' New calls it.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        m_lPRTransRefNo = 0
        m_strAcquirerTransRefNo = ""
        m_strCardNumber = ""
        m_strExpiryDate = ""
        m_strAuthCode = ""
        m_strAuthMessage1 = ""
        m_strAuthMessage2 = ""
        m_lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_NONE
        m_lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
        m_strPhoneNo = ""
        m_strMerchantNo = ""
        m_strTerminalID = ""
        m_strPhoneCompany = ""
        m_strSchemeName = ""
        m_strOption = ""
        m_strOptionDescription = ""
        m_strTrailer = ""
        m_strPANPrintInfo = ""
        m_lBalance1 = 0
        m_lBalance2 = 0
        m_strErrorMessage = ""
        m_lErrorCode = 0

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Sends one top-up authorisation and waits for the reply. The session checks run in order:
    ''' session set, logged in, connection intact, not offline. Then come BuildPayload, the header
    ''' build, SendAndReceive with the top-up timeout, the header parse and a dispatch on packet
    ''' type. It returns 0 only when a top-up reply parses into at least 21 fields. Otherwise the
    ''' first failing step's error is left in strErrorMessage and lErrorCode.
    ''' </summary>
    Public Function TopupAuth(ByVal strCardNumber As String, ByVal strTrackData As String, ByVal strExpiryDate As String, ByVal lDataEntryType As PRClientTopUpEnquiry.PRTOPUP_DATAENTRY, ByVal lTransType As PRClientTopUpEnquiry.PRTOPUP_ALLOWEDTRANSACTIONS, ByVal strCurrCode As String, ByVal lAmount As Integer, ByVal lOptionId As Integer, ByVal lProvider As PRClientTopupAuthorisation.PRTOPUPAUTH_TOPUPPROVIDER, ByVal lPaymentMethod As PRClientTopupAuthorisation.PRTOPUPAUTH_PAYMENTMETHOD, ByVal strAcquirerTransRefNo As String) As Integer

        Dim lReturnValue As Integer
        Dim pHdr As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayLoadPacket As String = ""
        Dim strRecvPacket As String = ""
        Dim strReplyPayLoad As String = ""

        Try

            ' Starts at failure, so only the top-up reply branch below can turn the result into
            ' success.
            lReturnValue = PayRouterReturnCodes.PRRTRNCD_FAILURE

            ' Constructed from _session before the session checks below run.
            pHdr = New TPRHeaderPkt(_session)

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsClientLoggedIn() = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            Else
                ' A nonzero return copies the session's error text and code as the failure reason.
                If _session.IsConnectionIntact("") <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode
                ElseIf _session.InOfflineMode() = True Then
                    m_strErrorMessage = "Offline mode not supported for this request type"
                    m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
                Else
                    ' BuildPayload sets the error fields itself on failure. This branch therefore
                    ' does nothing and falls through to the logging below.
                    If BuildPayload(strCardNumber, strTrackData, strExpiryDate, lDataEntryType, lTransType, strCurrCode, lAmount, lOptionId, strPayLoadPacket, lProvider, lPaymentMethod, strAcquirerTransRefNo) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then

                        ' Error is logged/reported in function
                    Else
                        pHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPAUTH
                        ' Set after BuildPayload because it is the payload's character length; a
                        ' 60-character payload gives 60.
                        pHdr.lPayLoadLength = VB6Wrapper.Len(strPayLoadPacket)
                        pHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        pHdr.lAttempt = 1
                        pHdr.lPktErrorCode = 0
                        ' Client and merchant IDs in the header come from the logged-in session,
                        ' not from the call's arguments.
                        pHdr.strClientId = _session.GetCurrentClientID
                        pHdr.strMerchantId = _session.GetCurrentMerchantID

                        If pHdr.BuildPacket(strHeaderPacket, False) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                            m_strErrorMessage = pHdr.strErrorMessage
                            m_lErrorCode = pHdr.lErrorCode
                        Else            ' Send the packet to PayRouter 
                            ' Header and payload are sent as one string, with the
                            ' PRCOMMS_TIMEOUT_TOPUPAUTH timeout for this request type. Afterwards
                            ' strRecvPacket is parsed as the whole reply and strReplyPayLoad as
                            ' its payload.
                            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPAUTH, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TOPUPAUTH, strHeaderPacket & strPayLoadPacket, strRecvPacket, strReplyPayLoad, False, Nothing) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                If pHdr.BreakOutPacket(strRecvPacket) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                                    m_strErrorMessage = pHdr.strErrorMessage
                                    m_lErrorCode = pHdr.lErrorCode
                                Else
                                    ' Only a top-up reply is parsed. Error, terminate and unknown
                                    ' packet types each record their own error and leave the
                                    ' return at failure.
                                    Select Case pHdr.lPacketType

                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR      ' We got an error back, so break out the error message from the packet
                                            ' When the error payload parses, its text goes
                                            ' straight into m_strErrorMessage and the code comes
                                            ' from the reply header. Otherwise the session's own
                                            ' parse error replaces both.
                                            If _session.BreakoutErrorMessage(strReplyPayLoad, m_strErrorMessage) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                                                m_strErrorMessage = _session.strErrorMessage
                                                m_lErrorCode = _session.lErrorCode
                                            Else
                                                m_lErrorCode = pHdr.lPktErrorCode
                                            End If

                                            ' Trap certain PayRouter errors
                                            Call _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                            m_strErrorMessage = "Connection to PayRouter closed"
                                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPAUTH
                                            ' BreakOutPayload returns only 0 or 1, so its result
                                            ' passes straight through. On failure its error fields
                                            ' are already set.
                                            lReturnValue = CInt(VB6Wrapper.Iif(BreakOutPayload(strReplyPayLoad) = PayRouterReturnCodes.PRRTRNCD_SUCCESS, PayRouterReturnCodes.PRRTRNCD_SUCCESS, PayRouterReturnCodes.PRRTRNCD_FAILURE))

                                        Case Else
                                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                    End Select
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Logging happens only here and only on failure. The Catch path below returns failure
            ' without logging.
            If lReturnValue = PayRouterReturnCodes.PRRTRNCD_FAILURE Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
            TopupAuth = lReturnValue
            Exit Function

        Catch ex As Exception
            ' Any exception becomes a failure return, with the method name prefixed to the message
            ' and the generic trapped-error code.
            m_strErrorMessage = "PRClientTopupAuthorisation.TopupAuth() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TopupAuth = PayRouterReturnCodes.PRRTRNCD_FAILURE
        End Try

    End Function

    ''' <summary>
    ''' Converts the caller's arguments into the 11-field request record in strPacket. Enum
    ''' arguments become single letters or two-digit codes. Amount and option ID are written as
    ''' plain decimal text, so an amount of 1500 becomes "1500". It sets the error fields and
    ''' returns 1 if BuildPacket fails or an exception is thrown.
    ''' </summary>
    Private Function BuildPayload(ByVal strCardNumber As String, ByVal strTrackData As String, ByVal strExpiryDate As String, ByVal lDataEntryType As PRClientTopUpEnquiry.PRTOPUP_DATAENTRY, ByVal lTransType As PRClientTopUpEnquiry.PRTOPUP_ALLOWEDTRANSACTIONS, ByVal strCurrCode As String, ByVal lAmount As Integer, ByVal lOptionId As Integer, ByRef strPacket As String, ByVal lProvider As PRClientTopupAuthorisation.PRTOPUPAUTH_TOPUPPROVIDER, ByVal lPaymentMethod As PRClientTopupAuthorisation.PRTOPUPAUTH_PAYMENTMETHOD, ByVal strAcquirerTransRefNo As String) As Integer

        Dim cCSVRecord As CSVRecord
        ' An upper bound of REQPKT_FLDCNT (11) gives slots 0 to 11. Only 0 to 10 are filled, and
        ' 11 is the count passed to BuildPacket.
        Dim strFieldList(REQPKT_FLDCNT) As String

        Try

            ' Set to failure first, so an exception or a failed BuildPacket returns 1 without
            ' further assignment.
            BuildPayload = PayRouterReturnCodes.PRRTRNCD_FAILURE
            cCSVRecord = New CSVRecord()

            strPacket = "" ' Initialise the output parameter

            ' Only the swiped entry type sends "S"; every other value is sent as keyed, "K".
            If lDataEntryType = PRClientTopUpEnquiry.PRTOPUP_DATAENTRY.PRTOPUP_DE_SWIPED Then
                strFieldList(REQPKT_FLDID_DATAENTRY) = "S"
            Else
                strFieldList(REQPKT_FLDID_DATAENTRY) = "K"
            End If

            ' Refund sends "F"; every other transaction type is sent as "A".
            If lTransType = PRClientTopUpEnquiry.PRTOPUP_ALLOWEDTRANSACTIONS.PRTOPUP_AT_REFUND Then
                strFieldList(REQPKT_FLDID_TRANSTYPE) = "F"
            Else
                strFieldList(REQPKT_FLDID_TRANSTYPE) = "A"
            End If

            strFieldList(REQPKT_FLDID_CARDNO) = strCardNumber
            strFieldList(REQPKT_FLDID_TRACKDATA) = strTrackData
            strFieldList(REQPKT_FLDID_EXPDATE) = strExpiryDate
            strFieldList(REQPKT_FLDID_CURRENCYCODE) = strCurrCode
            strFieldList(REQPKT_FLDID_TRANSAMOUNT) = CStr(lAmount)
            strFieldList(REQPKT_FLDID_SCHEMEOPTIONID) = CStr(lOptionId)

            ' There is no Case Else, so a provider value outside the three members leaves field 8
            ' as Nothing.
            Select Case lProvider
                Case PRClientTopupAuthorisation.PRTOPUPAUTH_TOPUPPROVIDER.PRTOPUPAUTH_TP_PAYPOINT
                    strFieldList(REQPKT_FLDID_PROVIDER) = PROVIDER_PAYPOINT

                Case PRClientTopupAuthorisation.PRTOPUPAUTH_TOPUPPROVIDER.PRTOPUPAUTH_TP_PAYZONE
                    strFieldList(REQPKT_FLDID_PROVIDER) = PROVIDER_PAYZONE

                Case PRClientTopupAuthorisation.PRTOPUPAUTH_TOPUPPROVIDER.PRTOPUPAUTH_TP_ETOPUP
                    strFieldList(REQPKT_FLDID_PROVIDER) = PROVIDER_ETOPUP

            End Select

            ' Cash and EFT map directly; any other value, not only the cheque member, sends "02".
            Select Case lPaymentMethod
                Case PRClientTopupAuthorisation.PRTOPUPAUTH_PAYMENTMETHOD.PRTOPUPAUTH_PM_CASH
                    strFieldList(REQPKT_FLDID_PAYMENTMETHOD) = PM_CASH

                Case PRClientTopupAuthorisation.PRTOPUPAUTH_PAYMENTMETHOD.PRTOPUPAUTH_PM_EFT
                    strFieldList(REQPKT_FLDID_PAYMENTMETHOD) = PM_EFT

                Case Else
                    strFieldList(REQPKT_FLDID_PAYMENTMETHOD) = PM_CHEQUE
            End Select
            ' Passed through unchanged, even when empty.
            strFieldList(REQPKT_FLDID_ACQTRANSREFNO) = strAcquirerTransRefNo

            If cCSVRecord.BuildPacket(strFieldList, REQPKT_FLDCNT, strPacket) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then

                m_strErrorMessage = "Error building topup authorisation payload packet"
                m_lErrorCode = ERRNO_PRTOPUPAUTH_BUILDPAYLOAD

            Else

                BuildPayload = PayRouterReturnCodes.PRRTRNCD_SUCCESS

            End If

        Catch ex As Exception

            m_strErrorMessage = "PRClientTopupAuthorisation.BuildPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPayload = PayRouterReturnCodes.PRRTRNCD_FAILURE

        End Try


    End Function

    ''' <summary>
    ''' Parses the top-up reply payload into the member fields by fixed position, so the field count
    ''' check must pass before any indexing. A reply with 20 or fewer fields is rejected, and the
    ''' member fields keep their old values. Numeric fields go through TextUtils.ConvertToInt. Auth
    ''' source and response code are mapped to enum values through a TPRPayLoadPacket built on the
    ''' session.
    ''' </summary>
    Private Function BreakOutPayload(ByVal strPacket As String) As Integer

        Dim cCSVRecord As CSVRecord
        Dim pPayLoadPkt As TPRPayLoadPacket
        ' Starts with one slot and is handed to BreakOutFields together with nFieldCount. Indexes
        ' above 0 are read only after nFieldCount reaches RSPPKT_FLDCNT.
        Dim strFieldList(0) As String
        Dim nFieldCount As Short

        Try

            BreakOutPayload = PayRouterReturnCodes.PRRTRNCD_FAILURE

            cCSVRecord = New CSVRecord()
            If cCSVRecord.BreakOutFields(strFieldList, nFieldCount, strPacket) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                m_strErrorMessage = "Error breaking out topup authorisation response payload packet"
                m_lErrorCode = CInt("Error breaking out topup authorisation response payload packet")

            ElseIf nFieldCount < RSPPKT_FLDCNT Then

                m_strErrorMessage = "Invalid number of fields in topup authorisation response payload packet"
                m_lErrorCode = ERRNO_PRTOPUPAUTH_INVALIDNOFIELDS

            Else

                ' Used only to translate the auth source and response code fields.
                pPayLoadPkt = New TPRPayLoadPacket(_session)

                ' Reference numbers and balances are converted from text; the other fields are
                ' kept as raw strings.
                m_lPRTransRefNo = TextUtils.ConvertToInt(strFieldList(RSPPKT_FLDID_PRTRANSREFNO))
                m_strAcquirerTransRefNo = strFieldList(RSPPKT_FLDID_ACQTRANSREFNO)
                m_strCardNumber = strFieldList(RSPPKT_FLDID_CARDNO)
                m_strExpiryDate = strFieldList(RSPPKT_FLDID_EXPDATE)
                m_strAuthCode = strFieldList(RSPPKT_FLDID_AUTHCODE)
                m_strAuthMessage1 = strFieldList(RSPPKT_FLDID_AUTHMESSAGE1)
                m_strAuthMessage2 = strFieldList(RSPPKT_FLDID_AUTHMESSAGE2)
                m_lAuthSource = pPayLoadPkt.GetAuthSourceTypeID(strFieldList(RSPPKT_FLDID_AUTHSOURCE))
                m_lResponseCode = pPayLoadPkt.GetResponseCodeTypeID(strFieldList(RSPPKT_FLDID_RESPONSECODE))
                m_strPhoneNo = strFieldList(RSPPKT_FLDID_PHONENUMBER)
                m_strMerchantNo = strFieldList(RSPPKT_FLDID_MERCHANTNO)
                m_strTerminalID = strFieldList(RSPPKT_FLDID_TERMINALID)
                m_strPhoneCompany = strFieldList(RSPPKT_FLDID_PHONECOMPANY)
                m_strSchemeName = strFieldList(RSPPKT_FLDID_SCHEMENAME)
                m_strOption = strFieldList(RSPPKT_FLDID_OPTION)
                m_strOptionDescription = strFieldList(RSPPKT_FLDID_OPTIONDESC)
                m_strTrailer = strFieldList(RSPPKT_FLDID_SUCCESSTRAILER)
                m_strPANPrintInfo = strFieldList(RSPPKT_FLDID_PANPRINTINFO)
                m_lBalance1 = TextUtils.ConvertToInt(strFieldList(RSPPKT_FLDID_BALANCE1))
                m_lBalance2 = TextUtils.ConvertToInt(strFieldList(RSPPKT_FLDID_BALANCE2))
                m_lPayPointRefNo = TextUtils.ConvertToInt(strFieldList(RSPPKT_FLDID_PAYPOINTREFNO))

                ' The reply value is stored one lower: "7" becomes 6, "1" becomes 0 and 0 becomes
                ' -1.
                If m_lPayPointRefNo = 0 Then
                    m_lPayPointRefNo = -1
                Else
                    m_lPayPointRefNo = m_lPayPointRefNo - 1
                End If

                BreakOutPayload = PayRouterReturnCodes.PRRTRNCD_SUCCESS

            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientTopupAuthorisation.BreakOutPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPayload = PayRouterReturnCodes.PRRTRNCD_FAILURE
        End Try

    End Function

    ''' <summary>
    ''' These read-only properties return the last successfully parsed reply, or the constructor's
    ''' defaults before any reply has been parsed.
    ''' </summary>
    Public ReadOnly Property lPRTransReferenceNo() As Integer
        Get
            lPRTransReferenceNo = m_lPRTransRefNo
        End Get
    End Property

	Public ReadOnly Property strAcquirerTransRefNo() As String
		Get
			strAcquirerTransRefNo = m_strAcquirerTransRefNo
		End Get
	End Property

	Public ReadOnly Property strCardNumber() As String
		Get
			strCardNumber = m_strCardNumber
		End Get
	End Property

	Public ReadOnly Property strExpiryDate() As String
		Get
			strExpiryDate = m_strExpiryDate
		End Get
	End Property

	Public ReadOnly Property strAuthCode() As String
		Get
			strAuthCode = m_strAuthCode
		End Get
	End Property

	Public ReadOnly Property strAuthMessage1() As String
		Get
			strAuthMessage1 = m_strAuthMessage1
		End Get
	End Property

	Public ReadOnly Property strAuthMessage2() As String
		Get
			strAuthMessage2 = m_strAuthMessage2
		End Get
	End Property

	Public ReadOnly Property lAuthSource() As PRClientTransInfo.PRTRANSINFO_AUTHSOURCE
		Get
			lAuthSource = m_lAuthSource
		End Get
	End Property

	Public ReadOnly Property lResponseCode() As PRClientTransInfo.PRTRANSINFO_RESPONSECODE
		Get
			lResponseCode = m_lResponseCode
		End Get
	End Property

	Public ReadOnly Property strPhoneNumber() As String
		Get
			strPhoneNumber = m_strPhoneNo
		End Get
	End Property

	Public ReadOnly Property strMerchantNo() As String
		Get
			strMerchantNo = m_strMerchantNo
		End Get
	End Property

	Public ReadOnly Property strTerminalID() As String
		Get
			strTerminalID = m_strTerminalID
		End Get
	End Property

	Public ReadOnly Property strPhoneCompany() As String
		Get
			strPhoneCompany = m_strPhoneCompany
		End Get
	End Property

	Public ReadOnly Property strSchemeName() As String
		Get
			strSchemeName = m_strSchemeName
		End Get
	End Property

	Public ReadOnly Property strOption() As String
		Get
			strOption = m_strOption
		End Get
	End Property

	Public ReadOnly Property strOptionDescription() As String
		Get
			strOptionDescription = m_strOptionDescription
		End Get
	End Property

	Public ReadOnly Property strSuccessTrailer() As String
		Get
			strSuccessTrailer = m_strTrailer
		End Get
	End Property

	Public ReadOnly Property strPANPrintingInfo() As String
		Get
			strPANPrintingInfo = m_strPANPrintInfo
		End Get
	End Property

	Public ReadOnly Property lBalance1() As Integer
		Get
			lBalance1 = m_lBalance1
		End Get
	End Property

	Public ReadOnly Property lBalance2() As Integer
		Get
			lBalance2 = m_lBalance2
		End Get
	End Property

	''' <summary>
	''' Describes the last failure from any step and is not cleared when a later call succeeds.
	''' </summary>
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

	''' <summary>
	''' Already shifted down by one in BreakOutPayload. It stays 0 until the first reply is parsed.
	''' </summary>
	Public ReadOnly Property lPayPointRefNo() As Integer
		Get
			lPayPointRefNo = m_lPayPointRefNo
		End Get
	End Property


	''' <summary>
	''' Must be set before TopupAuth, which uses it for the state checks, header IDs, sending and
	''' error parsing.
	''' </summary>
	Public Property Session() As PRClientSession
		Set(ByVal value As PRClientSession)
			_session = value
		End Set
		Get
			Return _session
		End Get
	End Property
End Class
