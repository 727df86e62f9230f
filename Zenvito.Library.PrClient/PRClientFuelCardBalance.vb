' Queries a fuel card's balance through PayRouter by sending a balance enquiry on the gift card
' admin packet type. FuelCardBalance checks the session, gets a CSV payload from BuildPayload,
' sends it behind a header and parses the reply header. The number of payload fields depends on
' the negotiated protocol version. A gift card admin reply goes to BreakOutPayload, which maps the
' one-letter response code to PRFUELCARD_RESPONSECODE and reads the balance and the transaction
' reference. Failures return 1 or ERRNO_GENERAL_TRAPPEDERROR and leave the details in
' strErrorMessage and lErrorCode, except three specific error codes, which become a "card not
' supported" response with a return of 0.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.TransactionData

Public Class PRClientFuelCardBalance
    ''' <summary>
    ''' A return of 0 means success for every method in this class.
    ''' </summary>
    Private Const PRCLNT_NOERROR As Integer = 0
    ''' <summary>
    ''' Values 0 to 7 are implicit, and the PRFUELCARDRESPONSE_ names share those values, so either
    ''' name compares the same. BreakOutPayload never produces the value 8.
    ''' </summary>
    Public Enum PRFUELCARD_RESPONSECODE
        PRFUELCARD_RC_AUTHORISED = 0
        PRFUELCARD_RC_CARDNOTSUPPORTED
        PRFUELCARD_RC_CARDEXPIRED
        PRFUELCARD_RC_INVALIDCURRENCY
        PRFUELCARD_RC_INSUFFICIENTFUNDS
        PRFUELCARD_RC_DECLINED
        PRFUELCARD_RC_CARDNOTFOUND
        PRFUELCARD_RC_INVALID_PIN
        ' Aliases of 028
        PRFUELCARDRESPONSE_SUCCESS = PRFUELCARD_RC_AUTHORISED
        PRFUELCARDRESPONSE_EXPIRED = PRFUELCARD_RC_CARDEXPIRED
        PRFUELCARDRESPONSE_LIMIT_EXCEEDED = PRFUELCARD_RC_INSUFFICIENTFUNDS
        PRFUELCARDRESPONSE_INVALID_CARD_NO = PRFUELCARD_RC_CARDNOTFOUND
        PRFUELCARDRESPONSE_BAD_TRACK_DATA = PRFUELCARD_RC_CARDNOTSUPPORTED
        ' no code of its own
        PRFUELCARDRESPONSE_LAST_RELOAD = 8
    End Enum

#Region "Public properties"
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property
    Private m_strErrorMessage As String = "" ' Error messages

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Valid only after a reply was parsed or one of the three converted errors occurred, and it is
    ''' not reset between calls.
    ''' </summary>
    Public ReadOnly Property lResponseCode As PRFUELCARD_RESPONSECODE
        Get
            lResponseCode = m_lResponseCode
        End Get
    End Property
    Private m_lResponseCode As PRFUELCARD_RESPONSECODE

    ''' <summary>
    ''' Parsed as an integer from response field 1.
    ''' </summary>
    Public ReadOnly Property lCardBalance As Integer
        Get
            lCardBalance = m_lCardBalance
        End Get
    End Property
    Private m_lCardBalance As Integer

    ''' <summary>
    ''' Gives the number of request fields at each protocol level. BuildPayload picks the highest
    ''' level that the session's negotiated version reaches, comparing against
    ''' ProtocolVersion.SupportedVersions v8_1 and v5_5.
    ''' </summary>
    Public Enum BalanceEnquiryRequestCount
        FieldCount_v36 = 6
        FieldCount_v55 = 9
        FieldCount_v81 = 11
    End Enum

    Public Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property
    Private _session As PRClientSession

    ''' <summary>
    ''' Parsed as an integer from response field 5.
    ''' </summary>
    Public ReadOnly Property lTransactionReference As Integer
        Get
            lTransactionReference = m_lTransactionReference
        End Get
    End Property
    Private m_lTransactionReference As Integer
#End Region

#Region "Public functions"
    ''' <summary>
    ''' strCardDetails fills the first card-details field and strCurrency fills the currency field.
    ''' strExpiryDate is sent only at protocol 8.1 or later. The amount is fixed at 0 and the
    ''' reference text is empty. Returns 0 on success and also for a converted error.
    ''' </summary>
    Public Function FuelCardBalance(ByVal strCardDetails As String, ByVal strCurrency As String, ByVal strExpiryDate As String) As Integer
        Const FCT_NAME As String = "PRClientGiftcardAdmin.FuelCardBalance"

        Dim lRetVal As Integer
        Dim oHeader As TPRHeaderPkt

        Dim strHeader As String = ""
        Dim strPayLoad As String = ""
        Dim strRspPacket As String = ""
        Dim strRspPayLoad As String = ""

        Try
            lRetVal = 1
            oHeader = New TPRHeaderPkt(_session)

            ' Need to have a session object
            If (Session Is Nothing) Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

                ' Validate we are logged in to payrouter
            ElseIf (Not Session.IsClientLoggedIn()) Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

                ' Check if connection is intact
            ElseIf (Session.IsConnectionIntact("") <> 0) Then
                m_strErrorMessage = Session.strErrorMessage
                m_lErrorCode = Session.lErrorCode

                ' Offline message store not supported for this request type
            ElseIf (Session.InOfflineMode()) Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

            ElseIf (BuildPayload(strCardDetails, "", strCurrency, 0, "", strExpiryDate, strPayLoad) = 0) Then
                'Header
                With oHeader
                    ' The request travels as a gift card admin packet with the gift card admin
                    ' timeout, and a successful reply is expected to carry the same packet type.
                    .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN
                    .lPayLoadLength = VB6Wrapper.Len(strPayLoad)
                    .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    .lAttempt = 1
                    .lPktErrorCode = 0
                    .strClientId = Session.GetCurrentClientID()
                    .strMerchantId = Session.GetCurrentMerchantID()
                End With

                ' Build the header packet
                If (oHeader.BuildPacket(strHeader, False) <> 0) Then
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorCode = oHeader.lErrorCode

                ElseIf (Session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GIFTCARDADMIN, strHeader & strPayLoad,
                                       strRspPacket, strRspPayLoad, False, Nothing) <> 0) Then
                    ' Failed
                    m_strErrorMessage = Session.strErrorMessage
                    m_lErrorCode = Session.lErrorCode

                    ' Packet sent successfully among with its required response handle the response
                ElseIf (oHeader.BreakOutPacket(strRspPacket) <> 0) Then
                    ' Failed
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorCode = oHeader.lErrorCode

                Else
                    ' Process according to response type
                    Select Case oHeader.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            ' Payrouter is passing back an error condition - no payload
                            If (Session.BreakoutErrorMessage(strRspPayLoad, m_strErrorMessage) <> 0) Then
                                ' Failed - could not breakout the error message
                                ' assume generic PayRouter connection failure
                                m_strErrorMessage = Session.strErrorMessage
                                m_lErrorCode = Session.lErrorCode
                            Else
                                m_lErrorCode = oHeader.lPktErrorCode
                            End If
                            Session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            ' PayRouter is stopping operations, as is client - Not an error, informational only
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN
                            ' Connection to PayRouter seems to be Ok
                            lRetVal = BreakOutPayload(strRspPayLoad)

                        Case Else

                            ' Received something totally unexpected
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                    End Select
                End If
            End If

            ' Only a lRetVal of 1 is logged here; the exception path sets
            ' ERRNO_GENERAL_TRAPPEDERROR and returns without reaching this block.
            If lRetVal = 1 Then
                ' Logging
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                ' These three codes are logged and then reported as a card that is not supported.
                ' The caller gets a return of 0 and must check lResponseCode, and the error code
                ' and message stay set.
                If m_lErrorCode = ERRNO_OFFLINETX_INVALIDCARDNO Or
                        m_lErrorCode = ERRNO_CARDCONFIG_RANGENOTFOUND Or
                        m_lErrorCode = ERRNO_CARDCONFIG_CURRNOTFOUND Then
                    TPRClientLog.Logit("Converting error response to response of 'CARD NOT SUPPORTED'", False)
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_CARDNOTSUPPORTED
                    lRetVal = PRCLNT_NOERROR
                End If
            End If

        Catch oExcept As Exception
            m_strErrorMessage = FCT_NAME & "() Failed - " & oExcept.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ' This path returns the trapped-error number itself rather than 1, so callers should
            ' test for a nonzero return.
            lRetVal = ERRNO_GENERAL_TRAPPEDERROR
        Finally

        End Try

        Return lRetVal
    End Function
#End Region

#Region "Private functions"
    ''' <summary>
    ''' Builds the CSV request. Field 1 is always written as an empty string, whatever
    ''' strCardDetails2 holds.
    ''' </summary>
    Private Function BuildPayload(ByVal strCardDetails1 As String,
                                  ByVal strCardDetails2 As String,
                                  ByVal strCurrency As String,
                                  ByVal lAmount As Integer,
                                  ByVal strReferenceText As String,
                                  ByVal strExpiryDate As String,
                                  ByRef strPacket As String) As Integer
        Const FCT_NAME As String = "PRClientFuelCardBalance.BuildPayload"

        Dim lRetVal As Integer
        Dim oCSVBuilder As CSVRecord
        Dim strFields() As String
        Dim lRequestCount As Integer = 0

        Try
            lRetVal = 1

            oCSVBuilder = New CSVRecord
            ' Worked example: version 5.5 gives 9 fields (indexes 0 to 8), and 8.1 or later gives
            ' 11 (indexes 0 to 10). Anything older gives 6 (indexes 0 to 5), so the version-gated
            ' fields below can be written only when the array is large enough.
            If (Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_1) Then
                lRequestCount = BalanceEnquiryRequestCount.FieldCount_v81
            ElseIf (Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5) Then
                lRequestCount = BalanceEnquiryRequestCount.FieldCount_v55
            Else
                lRequestCount = BalanceEnquiryRequestCount.FieldCount_v36
            End If
            ' The count minus one is used because VB array upper bounds are inclusive, so 11
            ' becomes indexes 0 to 10.
            ReDim strFields(lRequestCount - 1)

            strPacket = ""

            strFields(FLDID_REQ_CARDDETAILS1) = strCardDetails1
            strFields(FLDID_REQ_FUNCTION) = AF_BALANCEENQUIRY
            strFields(FLDID_REQ_CURRENCY) = strCurrency
            ' The integer amount is stored as decimal text, and a balance enquiry always passes 0.
            strFields(FLDID_REQ_AMOUNT) = lAmount
            strFields(FLDID_REQ_REFERENCETEXT) = strReferenceText
            strFields(FLDID_REQ_CARDDETAILS2) = ""
            ' This uses the same version test as the sizing above, so indexes 6 to 8 always exist
            ' whenever they are written here.
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                strFields(FLDID_REQ_TLVDATA) = Session.GetCardHolderTlvData()
                strFields(FLDID_REQ_SERIALNUMBER) = Session.GetpedSerialNumber()
                strFields(FLDID_REQ_PTID) = Session.GetpedPtid()
            End If
            ' The expiry date goes to index 9 and the PIN block to index 10, the last two slots of
            ' the 11-field array.
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_1 Then
                strFields(FLDID_REQ_OPINBLOCK) = Session.GetOPINBlock()
                strFields(FLDID_REQ_EXPIRYDATE) = strExpiryDate
            End If

            ' The field count passed here matches the array size chosen above.
            If oCSVBuilder.BuildPacket(strFields, lRequestCount, strPacket) <> 0 Then
                ' Error
                m_strErrorMessage = "Failed building fuel card balance payload"
                m_lErrorCode = ERRNO_FUELBALANCE_BUILDPAYLOAD
                Exit Try
            End If

            ' Ok were cool
            lRetVal = PRCLNT_NOERROR

        Catch oExcept As Exception
            m_strErrorMessage = FCT_NAME & "() Failed - " & oExcept.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetVal = ERRNO_GENERAL_TRAPPEDERROR
        Finally

        End Try

        Return lRetVal
    End Function

    ''' <summary>
    ''' Parses the reply: field 0 holds the response letter, field 1 the balance and field 5 the
    ''' transaction reference. Returns 0 on success.
    ''' </summary>
    Private Function BreakOutPayload(ByVal strPacket As String) As Integer
        Const FCT_NAME As String = "PRClientFuelCardBalance.BreakOutPayload"

        Dim lRetVal As Integer
        Dim strFields(0) As String
        Dim lNoRecFlds As Short
        Dim oCSVBreakout As CSVRecord

        Try
            lRetVal = 1

            oCSVBreakout = New CSVRecord

            ReDim strFields(2)

            If (oCSVBreakout.BreakOutFields(strFields, lNoRecFlds, strPacket) <> 0) Then
                m_strErrorMessage = "Failed breaking out fuel card balance payload"
                m_lErrorCode = ERRNO_FUELBALANCE_BREAKOUTPACKET
                Exit Try
            End If

            ' Check no fields
            If (lNoRecFlds < FLDCNT_RSP) Then
                m_strErrorMessage = "Too few fields in fuel card balacse response payload"
                m_lErrorCode = ERRNO_FUELBALANCE_TOOFEWFIELDS
                Exit Try
            End If

            ' Convert the response code
            Select Case VB6Wrapper.UCase(strFields(FLDID_RSP_RESPONSECODE))
                Case RC_AUTHORISED
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_AUTHORISED
                Case RC_CARDNOTFOUND
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_CARDNOTFOUND
                Case RC_CARDEXPIRED
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_CARDEXPIRED
                Case RC_INVALIDCURRENCY
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_INVALIDCURRENCY
                Case RC_INSUFFICIENTFUNDS
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_INSUFFICIENTFUNDS
                Case RC_INVALID_PIN
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_INVALID_PIN
                Case RC_CARDNOTSUPPORTED
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_CARDNOTSUPPORTED
                Case Else
                    m_lResponseCode = PRFUELCARD_RESPONSECODE.PRFUELCARD_RC_DECLINED
            End Select

            ' Get the balance
            m_lCardBalance = TextUtils.ConvertToInt(strFields(FLDID_RSP_BALANCE))
            m_lTransactionReference = TextUtils.ConvertToInt(strFields(FLDID_RSP_TRANSACTIONREFERENCE))
            lRetVal = PRCLNT_NOERROR

        Catch oExcept As Exception
            m_strErrorMessage = FCT_NAME & "() Failed - " & oExcept.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetVal = ERRNO_GENERAL_TRAPPEDERROR
        Finally

        End Try

        Return lRetVal
    End Function
#End Region


#Region "Private constants and enums"
    ''' <summary>
    ''' FLDCNT_REQ equals FieldCount_v36, but BuildPayload sizes requests from
    ''' BalanceEnquiryRequestCount instead.
    ''' </summary>
    Private Const FLDCNT_REQ As Short = 6
    Private Const FLDCNT_RSP As Short = 2

    Private Const FLDID_REQ_CARDDETAILS1 As Short = 0
    Private Const FLDID_REQ_CARDDETAILS2 As Short = 1
    Private Const FLDID_REQ_FUNCTION As Short = 2
    Private Const FLDID_REQ_CURRENCY As Short = 3
    Private Const FLDID_REQ_AMOUNT As Short = 4
    Private Const FLDID_REQ_REFERENCETEXT As Short = 5
    ''' <summary>
    ''' Indexes 6 to 8 exist from protocol 5.5, and 9 and 10 from 8.1. The expiry date sits at 9,
    ''' before the PIN block at 10.
    ''' </summary>
    Private Const FLDID_REQ_TLVDATA As Short = 6
    Private Const FLDID_REQ_SERIALNUMBER As Integer = 7
    Private Const FLDID_REQ_PTID As Integer = 8
    Private Const FLDID_REQ_OPINBLOCK As Integer = 10
    Private Const FLDID_REQ_EXPIRYDATE As Integer = 9

    Private Const FLDID_RSP_RESPONSECODE As Short = 0
    Private Const FLDID_RSP_BALANCE As Short = 1
    Private Const FLDID_RSP_TRANSACTIONREFERENCE As Short = 5

    Private Const AF_BALANCEENQUIRY As String = "Q"

    ''' <summary>
    ''' These response letters are compared against the received field after it has been
    ''' upper-cased.
    ''' </summary>
    Private Const RC_AUTHORISED As String = "A"
    Private Const RC_CARDNOTFOUND As String = "I"
    Private Const RC_CARDEXPIRED As String = "E"
    Private Const RC_INVALIDCURRENCY As String = "C"
    Private Const RC_INSUFFICIENTFUNDS As String = "Z"
    Private Const RC_CARDNOTSUPPORTED As String = "D"
    Private Const RC_INVALID_PIN As String = "H"
#End Region
End Class
