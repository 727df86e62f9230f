' Sends one gift card administration request to PayRouter over a PRClientSession and keeps the
' parsed reply for the caller to read through properties. GiftcardAdmin checks the session, then
' has BuildPayLoad turn the function, card details, currency, amount and reference into a CSV
' payload whose field count depends on the session's protocol version. It adds a request header,
' sends both through the session and dispatches on the reply's packet type, handing a gift card
' admin reply to BreakOutPayLoad, which sets the response code, balance and other result fields.
' Session must be assigned first, and failures leave their code and message in the error fields.
Option Explicit On

Imports Zenvito.Library.Common

Public Class PRClientGiftCardAdmin
    Private Const SUCCEED As Integer = 0
    ''' <summary>
    ''' The eight main members take values 0 to 7 in order, and each alias below shares the value of
    ''' the member it names, so BuildPayLoad maps an alias to the same function letter. For example,
    ''' PRGIFTCARDADMINFUNCTION_DEBIT sends "S", just like PRGIFTCARD_AF_SETCARDBALANCE.
    ''' </summary>
    Public Enum PRGIFTCARD_ADMINFUNCTION
        PRGIFTCARD_AF_ISSUENEWCARD
        PRGIFTCARD_AF_TOPUPCARD
        PRGIFTCARD_AF_CANCELCARD
        PRGIFTCARD_AF_SETCARDBALANCE
        PRGIFTCARD_AF_BALANCEENQUIRY
        PRGIFTCARD_AF_BALANCETRANSFER
        PRGIFTCARD_AF_CARDREVIVAL
        PRGIFTCARD_AF_DEISSUECARD
        ' Aliases of 028
        PRGIFTCARDADMINFUNCTION_ENQUIRE = PRGIFTCARD_AF_BALANCEENQUIRY
        PRGIFTCARDADMINFUNCTION_TRANSFER = PRGIFTCARD_AF_BALANCETRANSFER
        PRGIFTCARDADMINFUNCTION_CANCEL = PRGIFTCARD_AF_CANCELCARD
        PRGIFTCARDADMINFUNCTION_ISSUE = PRGIFTCARD_AF_ISSUENEWCARD
        PRGIFTCARDADMINFUNCTION_TOPUP = PRGIFTCARD_AF_TOPUPCARD
        PRGIFTCARDADMINFUNCTION_DEBIT = PRGIFTCARD_AF_SETCARDBALANCE
        PRGIFTCARDADMINFUNCTION_DEISSUE = PRGIFTCARD_AF_DEISSUECARD
    End Enum

    ''' <summary>
    ''' Set by BreakOutPayLoad from the reply's response letter. The main members take values 0 to
    ''' 8, and the aliases share those values.
    ''' </summary>
    Public Enum PRGIFTCARD_RESPONSECODE
        'If you create additional response codes,
        'remember to extend method GiftcardProgress()
        'in applprnew
        PRGIFTCARD_RC_AUTHORISED
        PRGIFTCARD_RC_INVALIDCARDNUMBER
        PRGIFTCARD_RC_CARDEXPIRED
        PRGIFTCARD_RC_INVALIDCURRENCY
        PRGIFTCARD_RC_CARDCANCELLED
        PRGIFTCARD_RC_INSUFFICIENTFUNDS
        PRGIFTCARD_RC_CARDALREADYISSUED
        PRGIFTCARD_RC_CARDNOTISSUED
        PRGIFTCARD_RC_OTHERDECLINE
        ' Aliases of 028
        PRGIFTCARDRESPONSE_SUCCESS = PRGIFTCARD_RC_AUTHORISED
        PRGIFTCARDRESPONSE_ALREADY_ISSUED = PRGIFTCARD_RC_CARDALREADYISSUED
        PRGIFTCARDRESPONSE_CANCELLED = PRGIFTCARD_RC_CARDCANCELLED
        PRGIFTCARDRESPONSE_EXPIRED = PRGIFTCARD_RC_CARDEXPIRED
        PRGIFTCARDRESPONSE_NOT_ISSUED = PRGIFTCARD_RC_CARDNOTISSUED
        PRGIFTCARDRESPONSE_INSUFFICIENT_FUNDS = PRGIFTCARD_RC_INSUFFICIENTFUNDS
        PRGIFTCARDRESPONSE_INVALID_CURRENCY_CODE = PRGIFTCARD_RC_INVALIDCURRENCY
        PRGIFTCARDRESPONSE_INVALID_CARD_NUMBER = PRGIFTCARD_RC_INVALIDCARDNUMBER
        PRGIFTCARDRESPONSE_DECLINED = PRGIFTCARD_RC_OTHERDECLINE
    End Enum
    '--------------------------------------------------------------------------------
    'Private Variables
    '--------------------------------------------------------------------------------
    Private m_strErrorMessage As String = ""
    ''' <summary>
    ''' Set by whichever step fails first and not cleared at the start of a call, so these are only
    ''' meaningful after GiftcardAdmin returns FAIL.
    ''' </summary>
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Come only from a successfully parsed reply. A call that fails earlier keeps the values left
    ''' by the previous call.
    ''' </summary>
    Private m_lResponseCode As PRGIFTCARD_RESPONSECODE
    Private m_lCardBalance As Integer

    Private _session As PRClientSession

    ''' <summary>
    ''' Reply fields exposed through the read-only properties below. _merchantReferenceNumber is
    ''' refreshed only when the protocol is version 5.6 or later.
    ''' </summary>
    Private _saleAmount As Integer = 0
    Private _userReferenceText3 As String = ""
    Private _pinInformation As String = ""
    Private _transactionReference As Integer = 0
    Private _merchantReferenceNumber As Integer = 0
    '-------------------------------------------------------------------------------
    ' Private Enumerations
    '-------------------------------------------------------------------------------
    Private Enum GiftcardRequestFieldCount
        FieldCount_v36 = 6
        FieldCount_v55 = 9
        FieldCount_v81 = 11
    End Enum

    ''' <summary>
    ''' Minimum reply field counts. 6 covers indexes 0 to 5, and 7 adds the merchant reference
    ''' number at index 6.
    ''' </summary>
    Private Enum GiftcardResponseFieldCount
        FieldCount_v36 = 6
        FieldCount_v56 = 7
    End Enum

    '--------------------------------------------------------------------------------
    'Constants
    '--------------------------------------------------------------------------------
    '
    'Payload field counts for different protocol versions
    '
    Private Const FLDCNT_REQ As Short = 6
    Private Const FLDCNT_RSP As Short = 2


    '
    'Payload field identifiers for request payloads
    '
    Private Const FLDID_REQ_CARDDETAILS1 = 0
    Private Const FLDID_REQ_CARDDETAILS2 = 1
    Private Const FLDID_REQ_FUNCTION = 2
    Private Const FLDID_REQ_CURRENCY = 3
    Private Const FLDID_REQ_AMOUNT = 4
    Private Const FLDID_REQ_REFERENCETEXT = 5
    ''' <summary>
    ''' Indexes 6 to 8 exist only when the array is sized for protocol 5.5 or later, and indexes 9
    ''' and 10 only for 8.1 or later.
    ''' </summary>
    Private Const FLDID_REQ_CARDHOLDERTLVDATA = 6
    Private Const FLDID_REQ_SERIALNUMBER = 7
    Private Const FLDID_REQ_PTID = 8
    Private Const FLDID_REQ_EXPIRYDATE = 9
    Private Const FLDID_REQ_PININFORMATION = 10

    '
    'Payload field identifiers for response payloads
    '
    Private Const FLDID_RSP_RESPONSECODE = 0
    Private Const FLDID_RSP_BALANCE = 1
    Private Const FLDID_RSP_SALEAMOUNT = 2
    Private Const FLDID_RSP_USERREFERENCETEXT3 = 3
    Private Const FLDID_RSP_PININFORMATION = 4
    Private Const FLDID_RSP_TRANSACTIONREFERENCE = 5
    ''' <summary>
    ''' Read only for protocol 5.6 or later, when at least seven reply fields are required.
    ''' </summary>
    Private Const FLDID_RSP_MERCHANTREFERENCENUMBER = 6

    '
    'Admin function strings for request payloads
    '
    Private Const AF_ISSUENEWCARD = "N"
    Private Const AF_TOPUPCARD = "B"
    Private Const AF_CANCELCARD = "X"
    Private Const AF_SETCARDBALANCE = "S"
    Private Const AF_BALANCEENQUIRY = "Q"
    Private Const AF_BALANCETRANSFER = "T"
    Private Const AF_CARDREVIVAL = "R"
    Private Const AF_DEISSUECARD = "D"

    '
    'Response code strings for response payloads
    '
    Private Const RC_AUTHORISED = "A"
    Private Const RC_INVALIDCARDNUMBER = "I"
    Private Const RC_CARDEXPIRED = "E"
    Private Const RC_INVALIDCURRENCY = "C"
    Private Const RC_CARDCANCELLED = "X"
    Private Const RC_INSUFFICIENTFUNDS = "Z"
    ''' <summary>
    ''' RC_OTHERDECLINE has no Case of its own in BreakOutPayLoad; "D" reaches Case Else there,
    ''' which gives the same result.
    ''' </summary>
    Private Const RC_OTHERDECLINE = "D"
    Private Const RC_CARDALREADYISSUED = "L"
    Private Const RC_CARDNOTISSUED = "N"
    '--------------------------------------------------------------------------------
    'Public Methods
    '--------------------------------------------------------------------------------
    Public Function GiftcardAdmin(ByVal lAdminFunction As PRGIFTCARD_ADMINFUNCTION,
                           ByVal strCardDetails1 As String,
                           ByVal strCardDetails2 As String,
                           ByVal strCurrency As String,
                           ByVal lAmount As Integer,
                           ByVal strReferenceText As String,
                           Optional ByVal expiryDate As String = "") As Integer

        ' Returns SUCCEED only when the reply is a gift card admin packet that BreakOutPayLoad
        ' accepts; otherwise it returns FAIL with the error left in m_lErrorCode and
        ' m_strErrorMessage. expiryDate is sent only under protocol 8.1 or later.
        Dim returnValue As Integer
        Dim packet As TPRHeaderPkt
        Dim strPayload As String = ""
        Dim strHeaderPkt As String = ""
        Dim responsePacket As String = ""
        Dim responsePayload As String = ""

        ' The checks below run in this order because each later one dereferences _session.
        ' BuildPayLoad also reads _session.Parameters, so it runs last.
        Try
            returnValue = FAIL

            'Create a new packet object
            'Populate it with the supplied data
            packet = New TPRHeaderPkt(_session)

            'Check comms is up and running
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

            ElseIf _session.IsClientLoggedIn = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

            ElseIf _session.InOfflineMode = True Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

            ElseIf BuildPayLoad(lAdminFunction,
                                strCardDetails1,
                                strCardDetails2,
                                strCurrency,
                                lAmount,
                                strReferenceText,
                                strPayload,
                                expiryDate) = 0 Then
                'Build up the packet for the admin request and send it off
                '---------------------------------------------------------
                packet.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN
                ' The header records the payload length, and header and payload are then sent
                ' together as one string under the gift card admin timeout.
                packet.lPayLoadLength = Len(strPayload)
                packet.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                packet.lAttempt = 1
                packet.lPktErrorCode = 0
                packet.strClientId = _session.GetCurrentClientID
                packet.strMerchantId = _session.GetCurrentMerchantID

                If packet.BuildPacket(strHeaderPkt, False) <> 0 Then
                    m_strErrorMessage = packet.strErrorMessage
                    m_lErrorCode = packet.lErrorCode

                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN,
                                               TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GIFTCARDADMIN,
                                               strHeaderPkt & strPayload,
                                               responsePacket,
                                               responsePayload,
                                               False,
                                               Nothing) <> 0 Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                ElseIf packet.BreakOutPacket(responsePacket) <> 0 Then
                    'Check the packet type of the response
                    '-------------------------------------
                    m_strErrorMessage = packet.strErrorMessage
                    m_lErrorCode = packet.lErrorCode

                Else
                    'Check the response is a giftcard admin payload
                    '----------------------------------------------
                    Select Case packet.lPacketType
                        ' BreakOutPacket has parsed the reply header into packet, so lPacketType
                        ' here is the reply's type, not the request's.
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            ' BreakoutErrorMessage writes the reply's error text straight into
                            ' m_strErrorMessage. If it fails, the session's own error replaces it;
                            ' otherwise the header's packet error code is used.
                            ' FilterPayRouterError then rewrites both fields in place.
                            If _session.BreakoutErrorMessage(responsePayload, m_strErrorMessage) <> 0 Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                m_lErrorCode = packet.lPktErrorCode
                            End If
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage,
                                                          m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN
                            returnValue = BreakOutPayLoad(responsePayload)

                        Case Else
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            ' Every failure path except an exception leaves returnValue at FAIL and is logged
            ' here. The Catch below records the error without logging it.
            If returnValue = FAIL Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientGiftcardAdmin.GiftcardAdmin() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            returnValue = FAIL
        End Try
        Return returnValue
    End Function


    '--------------------------------------------------------------------------------
    'Private Methods
    '--------------------------------------------------------------------------------
    Private Function BuildPayLoad(ByVal lAdminFunction As PRGIFTCARD_ADMINFUNCTION,
                                  ByVal strCardDetails1 As String,
                                  ByVal strCardDetails2 As String,
                                  ByVal strCurrency As String,
                                  ByVal lAmount As Integer,
                                  ByVal strReferenceText As String,
                                  ByRef strPacket As String,
                                  ByVal expiryDate As String) As Integer
        ' Builds the CSV request payload into strPacket, returning SUCCEED, or FAIL with the error
        ' fields set. Example: on protocol 5.5 the array has 9 slots, the 5.5 block fills indexes
        ' 6 to 8, the 8.1 block is skipped, and BuildPacket receives 9 fields.
        Dim returnValue As Integer
        Dim csvRecord As CSVRecord
        Dim arrFields() As String
        Dim fieldCount As Integer = 0

        Try
            returnValue = FAIL
            csvRecord = New CSVRecord

            ' The thresholds are checked from newest down so the largest applicable count wins,
            ' since a version at or above 8.1 also passes the 5.5 test.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_1 Then
                'Extra fields to support Card Expiry Date
                fieldCount = GiftcardRequestFieldCount.FieldCount_v81
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                fieldCount = GiftcardRequestFieldCount.FieldCount_v55
            Else
                fieldCount = GiftcardRequestFieldCount.FieldCount_v36
            End If
            ' VB array bounds are inclusive, so an upper bound of fieldCount - 1 gives exactly
            ' fieldCount slots, for example indexes 0 to 10 for 11 fields.
            ReDim arrFields(fieldCount - 1)

            strPacket = ""

            arrFields(FLDID_REQ_CARDDETAILS1) = strCardDetails1

            ' Second card details are sent only for a balance transfer; every other function sends
            ' an empty field.
            If lAdminFunction = PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_BALANCETRANSFER Then
                arrFields(FLDID_REQ_CARDDETAILS2) = strCardDetails2
            Else
                arrFields(FLDID_REQ_CARDDETAILS2) = ""
            End If

            ' There is no Case Else, so a value outside the eight main functions leaves the
            ' function slot unassigned.
            Select Case lAdminFunction
                Case PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_ISSUENEWCARD : arrFields(FLDID_REQ_FUNCTION) = AF_ISSUENEWCARD
                Case PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_TOPUPCARD : arrFields(FLDID_REQ_FUNCTION) = AF_TOPUPCARD
                Case PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_CANCELCARD : arrFields(FLDID_REQ_FUNCTION) = AF_CANCELCARD
                Case PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_SETCARDBALANCE : arrFields(FLDID_REQ_FUNCTION) = AF_SETCARDBALANCE
                Case PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_BALANCEENQUIRY : arrFields(FLDID_REQ_FUNCTION) = AF_BALANCEENQUIRY
                Case PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_BALANCETRANSFER : arrFields(FLDID_REQ_FUNCTION) = AF_BALANCETRANSFER
                Case PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_CARDREVIVAL : arrFields(FLDID_REQ_FUNCTION) = AF_CARDREVIVAL
                Case PRGIFTCARD_ADMINFUNCTION.PRGIFTCARD_AF_DEISSUECARD : arrFields(FLDID_REQ_FUNCTION) = AF_DEISSUECARD
            End Select

            arrFields(FLDID_REQ_CURRENCY) = strCurrency
            ' The integer amount is stored as its decimal text, so 1250 becomes "1250".
            arrFields(FLDID_REQ_AMOUNT) = lAmount
            arrFields(FLDID_REQ_REFERENCETEXT) = strReferenceText

            ' These blocks use the same thresholds as the sizing above, so they write only to
            ' slots that exist.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then

                arrFields(FLDID_REQ_CARDHOLDERTLVDATA) = _session.GetCardHolderTlvData
                arrFields(FLDID_REQ_SERIALNUMBER) = _session.GetpedSerialNumber
                arrFields(FLDID_REQ_PTID) = _session.GetpedPtid
            End If

            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_1 Then
                arrFields(FLDID_REQ_EXPIRYDATE) = expiryDate
                ' PIN information is sent empty in every request.
                arrFields(FLDID_REQ_PININFORMATION) = ""
            End If

            If csvRecord.BuildPacket(arrFields, fieldCount, strPacket) <> 0 Then
                m_strErrorMessage = "Error building giftcard admin payload packet"
                m_lErrorCode = ERRNO_PRGIFTCARDADMIN_BUILDPAYLOAD
            Else
                returnValue = SUCCEED
            End If

            csvRecord = Nothing

        Catch ex As Exception
            m_strErrorMessage = "PRClientGiftcardAdmin.BuildPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            returnValue = FAIL
        End Try
        Return returnValue
    End Function

    Private Function BreakOutPayLoad(ByVal strPacket As String) As Integer
        Dim returnValue As Integer
        Dim csvRecord As CSVRecord
        ' Starts with one slot; arrFields and fieldCount are read back after BreakOutFields, which
        ' supplies both.
        Dim arrFields(0 To 0) As String
        Dim fieldsExpected As Integer = 0
        Dim fieldCount As Short

        Try
            returnValue = FAIL
            csvRecord = New CSVRecord

            ' Reads the version through the Session property, which returns _session. The reply
            ' threshold is 5.6, unlike the 5.5 and 8.1 request thresholds.
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                'Added Pin Information
                fieldsExpected = GiftcardResponseFieldCount.FieldCount_v56
            Else
                fieldsExpected = GiftcardResponseFieldCount.FieldCount_v36
            End If

            ' A parse failure and a short reply get separate error codes. For example, a 6-field
            ' reply under 5.6 fails the count check because 7 fields are required.
            If csvRecord.BreakOutFields(arrFields, fieldCount, strPacket) <> 0 Then
                m_strErrorMessage = "Error breaking out giftcard admin response payload packet"
                m_lErrorCode = ERRNO_PRGIFTCARDADMIN_BREAKPAYLOAD
            ElseIf fieldCount < fieldsExpected Then
                m_strErrorMessage = "Invalid number of fields in giftcard admin response payload packet"
                m_lErrorCode = ERRNO_PRGIFTCARDADMIN_INVALIDNOFIELDS
            Else
                ' The letter is uppercased before matching, so "a" counts as authorised. Any
                ' letter not listed, or an empty field, becomes PRGIFTCARD_RC_OTHERDECLINE.
                Select Case UCase(arrFields(FLDID_RSP_RESPONSECODE))
                    Case RC_AUTHORISED : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_AUTHORISED
                    Case RC_INVALIDCARDNUMBER : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_INVALIDCARDNUMBER
                    Case RC_CARDEXPIRED : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_CARDEXPIRED
                    Case RC_INVALIDCURRENCY : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_INVALIDCURRENCY
                    Case RC_CARDCANCELLED : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_CARDCANCELLED
                    Case RC_INSUFFICIENTFUNDS : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_INSUFFICIENTFUNDS
                    Case RC_CARDALREADYISSUED : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_CARDALREADYISSUED
                    Case RC_CARDNOTISSUED : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_CARDNOTISSUED
                    Case Else : m_lResponseCode = PRGIFTCARD_RESPONSECODE.PRGIFTCARD_RC_OTHERDECLINE
                End Select

                ' Indexes 1 to 5 exist whenever the count check passed, since at least six fields
                ' are required. Numeric fields go through TextUtils.ConvertToInt.
                m_lCardBalance = TextUtils.ConvertToInt(arrFields(FLDID_RSP_BALANCE))
                _saleAmount = TextUtils.ConvertToInt(arrFields(FLDID_RSP_SALEAMOUNT))
                _userReferenceText3 = arrFields(FLDID_RSP_USERREFERENCETEXT3)
                _pinInformation = arrFields(FLDID_RSP_PININFORMATION)
                _transactionReference = TextUtils.ConvertToInt(arrFields(FLDID_RSP_TRANSACTIONREFERENCE))
                ' Index 6 is read only under 5.6 or later, matching the seven-field minimum
                ' checked above.
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                    _merchantReferenceNumber = TextUtils.ConvertToInt(arrFields(FLDID_RSP_MERCHANTREFERENCENUMBER))
                End If

                returnValue = SUCCEED
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientGiftcardAdmin.BreakOutPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            returnValue = FAIL
        End Try
        Return returnValue
    End Function

    '--------------------------------------------------------------------------------
    'Class Properties
    '--------------------------------------------------------------------------------
    Public ReadOnly Property strErrorMessage As String
        Get
            Return m_strErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Read-only results of the last successfully parsed reply.
    ''' </summary>
    Public ReadOnly Property UserReferenceText3 As String
        Get
            Return _userReferenceText3
        End Get
    End Property

    Public ReadOnly Property PinInformation As String
        Get
            Return _pinInformation
        End Get

    End Property
    Public ReadOnly Property TransactionReference As Integer
        Get
            Return _transactionReference
        End Get
    End Property

    Public ReadOnly Property SaleAmount As Integer
        Get
            Return _saleAmount
        End Get
    End Property

    Public ReadOnly Property MerchantReferenceNumber As Integer
        Get
            Return _merchantReferenceNumber
        End Get
    End Property

    Public ReadOnly Property lErrorCode As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property lResponseCode As PRGIFTCARD_RESPONSECODE
        Get
            Return m_lResponseCode
        End Get
    End Property

    Public ReadOnly Property lCardBalance As Integer
        Get
            Return m_lCardBalance
        End Get
    End Property

    ''' <summary>
    ''' Until this is set, _session is Nothing and GiftcardAdmin reports that the communications
    ''' object was not created.
    ''' </summary>
    Public Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property
End Class
