' Sends one DCC enquiry for a card to PayRouter over a client session and exposes the quote that
' comes back. The caller sets Session and the card and transaction properties, then calls
' DccEnquiry. DccEnquiry checks that the session is logged in and online, and has BuildPayload
' turn the inputs into a CSV record sized for the session's protocol version. It then puts a
' request header in front, sends the packet and routes the reply. A DCC enquiry reply goes to
' BreakOutPayLoad, which fills the read-only result properties, while error and terminate replies
' fill strErrorMessage and lErrorCode instead.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Communications

''' <summary>Performs a DCC enquiry against PayRouter</summary>
Public Class PRClientDccEnquiry
    ''' <summary>
    ''' SUCCESS and FAILURE are the normal return codes of DccEnquiry, but its error remapping can
    ''' also return 2 or 4, so a caller should not assume every nonzero result is 1.
    ''' </summary>
    Private Const SUCCESS As Integer = 0
    Private Const PRERR_NOERROR As Integer = 0
    Private Const FAILURE As Integer = 1
    'Public Method List:

    '   public    int       DccEnquiry                        ()
    '
    'Public Property List:
    '
    '   public    string    strCardNumber                           [get/set]
    '   public    string    strTrackData                            [get/set]
    '   public    PRDCCENQUIRY_DATAENTRY    lDataEntry              [get/set]
    '   public    string    strDccCurrencyCode                      [get/set]
    '   public    string    strDccAmount                            [get/set]
    '   public    PRDCCENQUIRY_TRANSTYPES   lTransactionType        [get/set]
    '   public    string    strEmvApplCurrencyCode                  [get/set]
    '
    '   public    string    strCurrencyCode                         [get]
    '   public    int       lCurrencyExponent                       [get]
    '   public    string    strExchangeRate                         [get]
    '   public    string    strAmount                               [get]
    '   public    bool      bDccAllowed                             [get]
    '   public    string    strCurrencyName                         [get]
    '   public    string    strTransactionID                        [get]
    '   public    string    strErrorMessage                         [get]
    '   public    int       lErrorCode                              [get]

#Region " Private/Public Definitions "
    ''' <summary>
    ''' Card entry mode. BuildPayload sends K, S, D or C for the four base values, and
    ''' BreakOutPayLoad maps the reply's code back. The aliases share base values, so
    ''' PRDCCENQUIRY_DATAENTRY_MAGSTRIPE goes out as S just as PRDCCENQUIRY_DE_SWIPED does.
    ''' </summary>
    Public Enum PRDCCENQUIRY_DATAENTRY
        PRDCCENQUIRY_DE_KEYED
        PRDCCENQUIRY_DE_SWIPED
        PRDCCENQUIRY_DE_DIPPED
        PRDCCENQUIRY_DE_TAPPED
        ' Aliases of 028
        PRDCCENQUIRY_DATAENTRY_MANUAL = PRDCCENQUIRY_DE_KEYED
        PRDCCENQUIRY_DATAENTRY_MAGSTRIPE = PRDCCENQUIRY_DE_SWIPED
        PRDCCENQUIRY_DATAENTRY_SWIPED = PRDCCENQUIRY_DE_SWIPED
    End Enum

    ''' <summary>
    ''' Base values 0 to 11 are the only ones BuildPayload matches. Every alias equals one of them,
    ''' so it takes that member's wire code: PRDCCENQUIRY_TRANS_PURCHASE is sent as A,
    ''' PRDCCENQUIRY_TRANSTYPE_CHEQCARD as G and PRDCCENQUIRY_TRANS_COMPLETION as E.
    ''' </summary>
    Public Enum PRDCCENQUIRY_TRANSTYPES
        PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TT_SALE
        PRDCCENQUIRY_TT_SWC
        PRDCCENQUIRY_TT_CASHADV
        PRDCCENQUIRY_TT_PREAUTHSALE
        PRDCCENQUIRY_TT_FINALSALE
        PRDCCENQUIRY_TT_REFUND
        PRDCCENQUIRY_TT_CHEQUEAUTH
        PRDCCENQUIRY_TT_PREAUTHREFUND
        PRDCCENQUIRY_TT_FINALREFUND
        PRDCCENQUIRY_TT_PREAUTHSALEPARTIAL
        PRDCCENQUIRY_TT_FINALSALEADVISE
        ' Aliases of 028
        ' no wire code of their own: sent without a transaction type, as NONE is
        PRDCCENQUIRY_TRANSTYPE_CARD_BALANCE_ENQ = PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TRANSTYPE_GET_CARD_TYPE = PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TRANSTYPE_VOUCHER_PURCHASE = PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TRANSTYPE_CREDIT = PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TRANS_REFUND_VOID = PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TRANS_PREAUTH_CANCEL = PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TRANS_ACTIVATE = PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TRANS_REACTIVATE = PRDCCENQUIRY_TT_NONE
        PRDCCENQUIRY_TRANSTYPE_ECHEQUE = PRDCCENQUIRY_TT_CHEQUEAUTH
        PRDCCENQUIRY_TRANSTYPE_CHEQCARD = PRDCCENQUIRY_TT_CHEQUEAUTH
        PRDCCENQUIRY_TRANSTYPE_PURCHASE = PRDCCENQUIRY_TT_SALE
        PRDCCENQUIRY_TRANS_PURCHASE = PRDCCENQUIRY_TT_SALE
        PRDCCENQUIRY_TRANSTYPE_PREAUTH = PRDCCENQUIRY_TT_PREAUTHSALE
        PRDCCENQUIRY_TRANS_PREAUTH = PRDCCENQUIRY_TT_PREAUTHSALE
        PRDCCENQUIRY_TRANS_COMPLETION = PRDCCENQUIRY_TT_FINALSALE
        PRDCCENQUIRY_TRANS_REFUND = PRDCCENQUIRY_TT_REFUND
    End Enum

    ''' <summary>
    ''' Request field counts for each protocol version band, and BuildPayload picks the highest band
    ''' the session reaches. Each count is one past the highest index that band fills, for example
    ''' 13 for v7.3, whose last field (transaction mode) is index 12.
    ''' </summary>
    Private Enum DccEnquiryRequestFieldCount
        FieldCount_v36 = 7
        FieldCount_v43 = 8
        FieldCount_v46 = 12
        FieldCount_v73 = 13
    End Enum

    ''' <summary>
    ''' Response field counts by version. BreakOutPayLoad only enforces the v3.6 and v3.8 minimums;
    ''' fields added in later versions are read according to the session's protocol version.
    ''' </summary>
    Private Enum DccEnquiryResponseFieldCount
        FieldCount_v36 = 10
        FieldCount_v38 = 11
        FieldCount_v44 = 12
        FieldCount_v72 = 16
    End Enum


    Private Const REQPKT_FLDCNT As Short = DccEnquiryRequestFieldCount.FieldCount_v36

    Private Const RSPPKT_FLDCNT As Short = DccEnquiryResponseFieldCount.FieldCount_v36

    ''' <summary>
    ''' Request positions in the CSV record: indexes 0 to 6 are filled in every version, 7 from
    ''' v4.3, 8 to 11 from v4.6 and 12 from v7.3, which matches the request counts above.
    ''' </summary>
    Private Const FLDID_REQ_TRACKDATA As Short = 0
    Private Const FLDID_REQ_CARDNO As Short = 1
    Private Const FLDID_REQ_DATAENTRY As Short = 2
    Private Const FLDID_REQ_DCCCURRCODE As Short = 3
    Private Const FLDID_REQ_DCCAMOUNT As Short = 4
    Private Const FLDID_REQ_TRANSTYPE As Short = 5
    Private Const FLDID_REQ_APPLCURRCODE As Short = 6
    Private Const FLDID_REQ_CARDSCHEMEID As Short = 7
    Private Const REQPKT_FLDID_CARDHOLDERTLV As Short = 8
    Private Const REQPKT_FLDID_PEDAUTHDATA As Short = 9
    Private Const REQPKT_FLDID_PESERIALNUMBER As Short = 10
    Private Const REQPKT_FLDID_PEDPTID As Short = 11
    Private Const REQPKT_FLDID_TRANSACTIONMODE As Short = 12

    ''' <summary>
    ''' Response positions: 0 to 9 make up the v3.6 record, 10 is read from v3.8, 11 from v4.4, and
    ''' 12 to 15 from v7.2, each gated on the session's protocol version.
    ''' </summary>
    Private Const FLDID_RSP_CURRCODE As Short = 0
    Private Const FLDID_RSP_CURREXP As Short = 1
    Private Const FLDID_RSP_EXRATE As Short = 2
    Private Const FLDID_RSP_AMOUNT As Short = 3
    Private Const FLDID_RSP_DATAENTRY As Short = 4
    Private Const FLDID_RSP_TRACKDATA As Short = 5
    Private Const FLDID_RSP_RCPTDISCLAIM As Short = 6
    Private Const FLDID_RSP_CURRNAME As Short = 7
    Private Const FLDID_RSP_TRANSACTIONID As Short = 8
    Private Const FLDID_RSP_NARRATIVE As Short = 9
    Private Const FLDID_RSP_EXTRADCCINFO As Short = 10
    Private Const FLDID_RSP_DCCDISPLAYOPTIONS As Short = 11
    Private Const FLDID_RSP_DCCPROVIDER As Short = 12
    Private Const FLDID_RSP_MARKUPTRAILERTEXT As Short = 13
    Private Const FLDID_RSP_EXCHANGERATEDISPLAYDECIMALS As Short = 14
    Private Const FLDID_RSP_DCCSOURCETIMESTAMP As Short = 15
#End Region

#Region " Member Variables "
    ''' <summary>
    ''' Request inputs set by the caller. The strings start empty, so an unset value goes out as an
    ''' empty CSV field. BreakOutPayLoad also writes m_strTrackData and m_lDataEntry back from the
    ''' reply.
    ''' </summary>
    Private m_strCardNumber As String = ""
    Private m_strTrackData As String = ""
    Private m_lDataEntry As PRDCCENQUIRY_DATAENTRY
    Private m_strDccCurrencyCode As String = ""
    Private m_strDccAmount As String = ""
    Private m_lTransactionType As PRDCCENQUIRY_TRANSTYPES
    Private m_strReceiptDisclaimer As String = ""
    Private m_strEmvApplCurrencyCode As String = ""
    Private m_strDccNarrative As String = ""
    Private m_strExtraDccInfo As String = ""

    ''' <summary>
    ''' Supplied through the Session property. It provides the login and offline state, protocol
    ''' version, client and merchant IDs, PED data and transport, and DccEnquiry fails with an error
    ''' code when it is missing.
    ''' </summary>
    Private _session As PRClientSession

    Private m_lCardSchemeId As Integer = 0
    ''' <summary>
    ''' Defaults to customer present. BuildPayload sends it as P on v7.3 or later, or as M once
    ''' bCustomerPresent is set to False.
    ''' </summary>
    Private m_bCustomerPresent As Boolean = True

    ''' <summary>
    ''' Outcome fields, filled only by DccEnquiry and BreakOutPayLoad and never cleared, so values
    ''' from an earlier call stay when a later call fails before replacing them.
    ''' </summary>
    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer
    Private m_strCurrencyCode As String
    Private m_lCurrencyExponent As Integer
    Private m_strExchangeRate As String
    Private m_strAmount As String
    Private m_bDccAllowed As Boolean

    Private m_strCurrencyName As String
    Private m_strTransactionID As String
    Private m_lDCCDisplayOptions As Integer
    Private m_strDCCProvider As String         'Dcc Provider changes
    Private m_strMarkupTrailerText As String
    Private m_lExchangeRateDisplayDecimals As Integer
    Private m_strForeignSourceTimeStamp As String
#End Region

    ''' <summary>
    ''' Runs the whole enquiry and returns SUCCESS (0), FAILURE (1), or 2 or 4 when the error code
    ''' is 12100 or 16800. Each check sets m_strErrorMessage and m_lErrorCode and then jumps to
    ''' ExitWithError, so the return value alone decides whether anything is logged and remapped. An
    ''' offline session returns SUCCESS with bDccAllowed False, and an exception returns FAILURE
    ''' without logging.
    ''' </summary>
    Public Function DccEnquiry() As Integer
        DccEnquiry = FAILURE

        ' This could be a bit of a beast, so we're going to do the local variable
        ' declarations right here, at the top.  It makes for much easier reading.
        Dim clsPrHeaderPkt As TPRHeaderPkt
        Dim iCommsResult As Integer

        Dim strSendPayload As String
        Dim strPayload As String

        Dim strSendPacket As String
        Dim strPacket As String
        Dim strResponsePacket As String

        Try
            ' Starting here!!
            DccEnquiry = FAILURE

            strSendPayload = ""
            strPayload = ""
            strSendPacket = ""
            strPacket = ""
            strResponsePacket = ""

            ' Make sure we've got a comms object first...
            clsPrHeaderPkt = New TPRHeaderPkt(_session)

            ' Check that we've actually logged in...  Initialisation stuff is all
            ' done by the Admin object at login time...
            If (_session Is Nothing) Then
                ' This path returns FAILURE, and with the Catch block the result is an error code
                ' rather than a send whenever Session was never set.
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
                GoTo ExitWithError
            End If

            ' Is the client currently logged in
            If (Not _session.IsClientLoggedIn) Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
                GoTo ExitWithError
            End If

            ' Is it live?
            iCommsResult = _session.IsConnectionIntact("")
            ' A failed connection check passes the session's own error message and code through
            ' unchanged.
            If (iCommsResult <> SUCCESS) Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                GoTo ExitWithError

            Else
                ' Offline mode is not treated as an error. The enquiry is skipped with SUCCESS, so
                ' ExitWithError does no logging and the caller sees bDccAllowed False and carries
                ' on without DCC.
                If (_session.InOfflineMode) Then
                    m_bDccAllowed = False
                    DccEnquiry = SUCCESS
                    GoTo ExitWithError
                End If
            End If

            ' Build the payload data
            If (BuildPayload(strSendPayload) <> SUCCESS) Then
                ' BuildPayload has already set the error message and code, so nothing needs
                ' copying here.
                GoTo ExitWithError
            End If

            ' Build the DCC Enquiry packet
            With clsPrHeaderPkt
                ' The header is filled only after the payload exists, because lPayLoadLength must
                ' equal the payload's length. Attempt 1 and packet error code 0 mark a fresh
                ' request.
                .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DCCENQUIRY
                .lPayLoadLength = Len(strSendPayload)
                .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                .lAttempt = 1
                .lPktErrorCode = 0
                .strClientId = _session.GetCurrentClientID()
                .strMerchantId = _session.GetCurrentMerchantID()

                ' BuildPacket writes only the header into strSendPacket. The payload is appended
                ' afterwards, so the wire order is header then CSV payload.
                If (.BuildPacket(strSendPacket, False) <> SUCCESS) Then
                    m_strErrorMessage = .strErrorMessage
                    m_lErrorCode = .lErrorCode
                    GoTo ExitWithError
                End If
            End With

            ' SendAndReceive returns the reply in two parts, which the code below parses
            ' separately: strPacket holds the header passed to BreakOutPacket and
            ' strResponsePacket holds the payload. The wait uses the dedicated DCC enquiry
            ' timeout.
            strSendPacket = strSendPacket & strSendPayload

            ' Send and receive the DCC enquiry packet
            If (_session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DCCENQUIRY, _
                    TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_DCCENQUIRY, _
                    strSendPacket, strPacket, strResponsePacket, False, Nothing) <> SUCCESS) Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                GoTo ExitWithError
            End If

            ' Now break out the response packet
            If (clsPrHeaderPkt.BreakOutPacket(strPacket) <> SUCCESS) Then
                m_strErrorMessage = clsPrHeaderPkt.strErrorMessage
                m_lErrorCode = clsPrHeaderPkt.lErrorCode
                GoTo ExitWithError
            End If

            ' In theory, the RESPONSEPACKET type is what we want, but a terminate is not
            ' unexpected...
            Select Case clsPrHeaderPkt.lPacketType

                ' For an error reply, the payload carries the message text. When it parses, the
                ' code comes from the header's error field, and FilterPayRouterError may then
                ' replace both the code and the message, because the same variables are passed as
                ' input and output.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                    If (_session.BreakoutErrorMessage(strResponsePacket, m_strErrorMessage) <> SUCCESS) Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        m_lErrorCode = clsPrHeaderPkt.lPktErrorCode
                    End If
                    ' Check for a supplier filter.
                    Call _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                    GoTo ExitWithError

                ' A terminate reply means the connection was closed, so there is no quote and the
                ' fixed terminate code is reported.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                    GoTo ExitWithError

                ' Only a DCC enquiry reply produces a quote. Its parse result becomes the return
                ' value, so a malformed payload still ends as FAILURE and is logged at
                ' ExitWithError.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DCCENQUIRY
                    DccEnquiry = BreakOutPayLoad(strResponsePacket)
                    GoTo ExitWithError

                Case Else
                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    GoTo ExitWithError
            End Select

ExitWithError:

            ' Reached by every path except an exception. Only FAILURE is logged. The remap changes
            ' the return value but leaves m_lErrorCode as it was, so the caller can separate these
            ' two errors from other failures.
            If (DccEnquiry = FAILURE) Then

                ' If we got into trouble for whatever reason, usually log and exit.  But
                ' there are a few that are special.   For example, logged out.
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                ' Do any error code remapping if necessary
                If (m_lErrorCode = 12100) Then
                    ' Invalid Estab-logon related error code from Vista
                    DccEnquiry = 2
                ElseIf (m_lErrorCode = 16800) Then
                    ' PayRouter error 16800
                    DccEnquiry = 4
                End If
            End If

        Catch Ex As Exception
            ' Exceptions from the header object, the session or the parsers end here with the
            ' trapped-error code, and this path does not log them.
            m_strErrorMessage = "PRClientDccEnquiry.DccEnquiry() Failed - " & Ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            DccEnquiry = FAILURE
        End Try
    End Function

    ''' <summary>
    ''' Builds the CSV request into strPacket and returns SUCCESS, or FAILURE with the error fields
    ''' set. The field count follows the session's protocol version: a session at v4.6 or above but
    ''' below v7.3 sends 12 fields (indexes 0 to 11), and one below v4.3 sends 7.
    ''' </summary>
    Private Function BuildPayload(ByRef strPacket As String) As Integer
        BuildPayload = FAILURE
        Dim clsCsvRecord As CSVRecord

        Dim strFields() As String
        Dim fieldCount As Integer = 0

        ' We're building the CSV payload here
        Try
            BuildPayload = FAILURE
            clsCsvRecord = New CSVRecord

            ' Versions are tested from newest to oldest, so the highest band the session reaches
            ' sets the count.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_3 Then
                fieldCount = DccEnquiryRequestFieldCount.FieldCount_v73
            Else
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                    fieldCount = DccEnquiryRequestFieldCount.FieldCount_v46
                Else
                    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_3 Then
                        fieldCount = DccEnquiryRequestFieldCount.FieldCount_v43
                    Else
                        fieldCount = DccEnquiryRequestFieldCount.FieldCount_v36
                    End If
                End If
            End If

            ' ReDim takes an upper bound, so the array has fieldCount + 1 slots. Positions that
            ' the version or the Select cases below do not fill stay Nothing.
            ReDim strFields(fieldCount)
            strFields(FLDID_REQ_TRACKDATA) = m_strTrackData
            strFields(FLDID_REQ_CARDNO) = m_strCardNumber
            strFields(FLDID_REQ_DCCCURRCODE) = m_strDccCurrencyCode
            strFields(FLDID_REQ_DCCAMOUNT) = m_strDccAmount

            ' Because the aliases share base values, every defined member of the enum lands in one
            ' of these four cases.
            Select Case m_lDataEntry

                Case PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_KEYED
                    strFields(FLDID_REQ_DATAENTRY) = "K"

                Case PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_SWIPED
                    strFields(FLDID_REQ_DATAENTRY) = "S"

                Case PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_DIPPED
                    strFields(FLDID_REQ_DATAENTRY) = "D"

                Case PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_TAPPED
                    strFields(FLDID_REQ_DATAENTRY) = "C"

            End Select

            ' Each enum value matches at most one case. NONE and the aliases equal to it match
            ' none, which leaves the transaction type position unset.
            Select Case m_lTransactionType

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_SALE
                    strFields(FLDID_REQ_TRANSTYPE) = "A"

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_SWC
                    strFields(FLDID_REQ_TRANSTYPE) = "B"

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_CASHADV
                    strFields(FLDID_REQ_TRANSTYPE) = "C"

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_PREAUTHSALE
                    strFields(FLDID_REQ_TRANSTYPE) = "D"

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_FINALSALE
                    strFields(FLDID_REQ_TRANSTYPE) = "E"

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_REFUND
                    strFields(FLDID_REQ_TRANSTYPE) = "F"

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_CHEQUEAUTH
                    strFields(FLDID_REQ_TRANSTYPE) = "G"

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_PREAUTHREFUND
                    strFields(FLDID_REQ_TRANSTYPE) = "N"

                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_FINALREFUND
                    strFields(FLDID_REQ_TRANSTYPE) = "O"
                ' Aurora Dcc Changes
                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_PREAUTHSALEPARTIAL
                    strFields(FLDID_REQ_TRANSTYPE) = "!"
                Case PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_FINALSALEADVISE
                    strFields(FLDID_REQ_TRANSTYPE) = "$"
            End Select

            strFields(FLDID_REQ_APPLCURRCODE) = m_strEmvApplCurrencyCode

            ' The card scheme ID is sent as decimal text, and it is 0 unless strCardSchemeID was
            ' set.
            If (_session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_3) Then
                strFields(FLDID_REQ_CARDSCHEMEID) = CStr(m_lCardSchemeId)
            End If

            ' We have 3G capable card readers from October of 2016.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then

                ' The cardholder TLV and PED values come from the session, not from this object,
                ' so they reflect whatever the session holds at the moment of the call.
                strFields(REQPKT_FLDID_CARDHOLDERTLV) = _session.GetCardHolderTlvData()
                strFields(REQPKT_FLDID_PEDAUTHDATA) = _session.GetPedAuthenticationData()
                strFields(REQPKT_FLDID_PESERIALNUMBER) = _session.GetpedSerialNumber()
                strFields(REQPKT_FLDID_PEDPTID) = _session.GetpedPtid()

            End If

            ' Index 12 exists only in the 13-field v7.3 array, which is why this write sits behind
            ' the same version test as the count.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_3 Then
                strFields(REQPKT_FLDID_TRANSACTIONMODE) =
                    If(m_bCustomerPresent, "P", "M")
            End If

            ' Any nonzero result from the CSV builder counts as failure. Exit Function skips the
            ' SUCCESS assignment, so the result stays FAILURE.
            If (clsCsvRecord.BuildPacket(strFields, fieldCount, strPacket) <> PRERR_NOERROR) Then
                m_strErrorMessage = "Error build PayRouter Dcc Enquiry Payload Packet"
                m_lErrorCode = ERRNO_PRDCCENQUIRY_BUILDPAYLOAD
                Exit Function
            End If

            BuildPayload = SUCCESS

        Catch Ex As Exception
            m_strErrorMessage = "PRClientDccEnquiry.BuildPayload() Failed - " & Ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPayload = FAILURE
        End Try
    End Function

    ''' <summary>
    ''' Parses the DCC reply payload into the result fields and returns SUCCESS, or FAILURE with the
    ''' error fields set. Fields are read by fixed index, and the minimum count check protects the
    ''' ten or eleven base positions.
    ''' </summary>
    Private Function BreakOutPayLoad(ByVal strPacket As String) As Integer
        BreakOutPayLoad = FAILURE
        Dim clsCsvRecord As CSVRecord

        Dim lFieldCount As Short
        ' The one-slot array and lFieldCount are handed to BreakOutFields, which supplies the
        ' split fields and reports how many it found.
        Dim strFields(0) As String
        Dim fieldCount As Integer = 0

        ' We're breaking out the CSV payload here
        Try
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_8 Then
                fieldCount = DccEnquiryResponseFieldCount.FieldCount_v38
            Else
                fieldCount = DccEnquiryResponseFieldCount.FieldCount_v36
            End If

            BreakOutPayLoad = FAILURE
            clsCsvRecord = New CSVRecord

            If (clsCsvRecord.BreakOutFields(strFields, lFieldCount, strPacket) <> PRERR_NOERROR) Then
                m_strErrorMessage = "Error breaking out PayRouter Dcc Enquiry Payload Packet"
                m_lErrorCode = ERRNO_PRDCCENQUIRY_BREAKOUTPAYLOAD
                Exit Function
            End If

            ' Example: a v3.8 session that receives only 10 fields fails here with the
            ' too-few-fields code, while a reply with more fields than the minimum is accepted.
            If (lFieldCount < fieldCount) Then
                m_strErrorMessage = "Invalid number of fields in PayRouter Dcc Enquiry Payload Packet"
                m_lErrorCode = ERRNO_PRDCCENQUIRY_TOOFEWFIELDS
                Exit Function
            End If

            m_strCurrencyCode = strFields(FLDID_RSP_CURRCODE)
            m_lCurrencyExponent = TextUtils.ConvertToInt(strFields(FLDID_RSP_CURREXP))
            m_strExchangeRate = strFields(FLDID_RSP_EXRATE)
            m_strAmount = strFields(FLDID_RSP_AMOUNT)

            ' Writes the reply's entry mode over the caller's value. K, an empty field or any
            ' unrecognised code all become keyed.
            Select Case strFields(FLDID_RSP_DATAENTRY)
                Case "D"
                    m_lDataEntry = PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_DIPPED
                Case "S"
                    m_lDataEntry = PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_SWIPED
                Case "C"
                    m_lDataEntry = PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_TAPPED
                Case Else
                    m_lDataEntry = PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_KEYED
            End Select

            ' Overwrite the track data, if returned 
            If (strFields(FLDID_RSP_TRACKDATA) <> "") Then
                ' An empty returned track field keeps the caller's original track data.
                m_strTrackData = strFields(FLDID_RSP_TRACKDATA)
            End If

            m_strReceiptDisclaimer = strFields(FLDID_RSP_RCPTDISCLAIM)
            'Aurora Receipt Narrative is not present in PayConsole
            m_strDccNarrative = strFields(FLDID_RSP_NARRATIVE)

            ' Example: a rate field of 1.2345 sets bDccAllowed True, while one that converts to
            ' exactly 1 sets it False.
            If TextUtils.ConvertToDouble(m_strExchangeRate) = 1 Then
                ' DCC Exchange rate of 1.0 will be sent if there is no 
                ' DCC associated to the card. So if we get an Exchange rate of 1.0, we will set the 
                ' bDccAllowed flag to false, so that no DCC message is printed on the receipt.
                m_bDccAllowed = False
            Else
                m_bDccAllowed = True
            End If

            ' We have to grab this here, don't want to swamp the comms vect
            m_strCurrencyName = strFields(FLDID_RSP_CURRNAME)

            ' DCC Interchange Region Changes 
            m_strTransactionID = strFields(FLDID_RSP_TRANSACTIONID)

            ' Optional fields are gated on the session's protocol version rather than on
            ' lFieldCount, so they follow the response positions declared above.
            If (_session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_8) Then
                m_strExtraDccInfo = strFields(FLDID_RSP_EXTRADCCINFO)
            End If

            ' v11
            If (_session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_4) Then
                m_lDCCDisplayOptions = TextUtils.ConvertToInt(strFields(FLDID_RSP_DCCDISPLAYOPTIONS))
            End If

            'Dcc Provider. Exchange rate value and DCC provider will live within PayRouter
            If (_session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_2) Then
                ' The four v7.2 fields are read together, at indexes 12 to 15.
                m_strDCCProvider = strFields(FLDID_RSP_DCCPROVIDER)
                m_strMarkupTrailerText = strFields(FLDID_RSP_MARKUPTRAILERTEXT)
                m_lExchangeRateDisplayDecimals = TextUtils.ConvertToInt(strFields(FLDID_RSP_EXCHANGERATEDISPLAYDECIMALS))
                m_strForeignSourceTimeStamp = strFields(FLDID_RSP_DCCSOURCETIMESTAMP)
            End If

            BreakOutPayLoad = SUCCESS

        Catch Ex As Exception
            m_strErrorMessage = "PRClientDccEnquiry.BreakOutPayload() Failed - " & Ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPayLoad = FAILURE
        End Try
    End Function

#Region " Public Property Definitions "
    Public Property strCardNumber() As String
        Get
            strCardNumber = m_strCardNumber
        End Get
        Set(ByVal Value As String)
            m_strCardNumber = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer card scheme ID, 0 by default, sent as text in request field 7 from protocol v4.3.
    ''' </summary>
    Public Property strCardSchemeID As Integer
        Get
            strCardSchemeID = m_lCardSchemeId
        End Get
        Set(value As Integer)
            m_lCardSchemeId = value
        End Set
    End Property
    ''' <summary>
    ''' Input for the request. After a reply that returns track data, reading this gives the
    ''' returned value instead.
    ''' </summary>
    Public Property strTrackData() As String
        Get
            strTrackData = m_strTrackData
        End Get
        Set(ByVal Value As String)
            m_strTrackData = Value
        End Set
    End Property

    ''' <summary>
    ''' Once DccEnquiry has parsed a reply, this reports the entry mode the reply gave, which may
    ''' differ from the value that was set.
    ''' </summary>
    Public Property lDataEntry() As PRDCCENQUIRY_DATAENTRY
        Get
            lDataEntry = m_lDataEntry
        End Get
        Set(ByVal Value As PRDCCENQUIRY_DATAENTRY)
            m_lDataEntry = Value
        End Set
    End Property

    Public Property strDccCurrencyCode() As String
        Get
            strDccCurrencyCode = m_strDccCurrencyCode
        End Get
        Set(ByVal Value As String)
            m_strDccCurrencyCode = Value
        End Set
    End Property

    Public Property strDccAmount() As String
        Get
            strDccAmount = m_strDccAmount
        End Get
        Set(ByVal Value As String)
            m_strDccAmount = Value
        End Set
    End Property

    Public Property lTransactionType() As PRDCCENQUIRY_TRANSTYPES
        Get
            lTransactionType = m_lTransactionType
        End Get
        Set(ByVal Value As PRDCCENQUIRY_TRANSTYPES)
            m_lTransactionType = Value
        End Set
    End Property
    Public Property bCustomerPresent() As Boolean
        Get
            bCustomerPresent = m_bCustomerPresent
        End Get
        Set(ByVal Value As Boolean)
            m_bCustomerPresent = Value
        End Set
    End Property

    ''' <summary>
    ''' Result properties hold fresh values only after a parsed DCC reply. An offline SUCCESS
    ''' changes bDccAllowed alone.
    ''' </summary>
    Public ReadOnly Property strCurrencyCode() As String
        Get
            strCurrencyCode = m_strCurrencyCode
        End Get
    End Property

    Public ReadOnly Property lCurrencyExponent() As Integer
        Get
            lCurrencyExponent = m_lCurrencyExponent
        End Get
    End Property

    Public ReadOnly Property strExchangeRate() As String
        Get
            strExchangeRate = m_strExchangeRate
        End Get
    End Property

    Public ReadOnly Property strAmount() As String
        Get
            strAmount = m_strAmount
        End Get
    End Property

    ''' <summary>
    ''' False after offline mode or a rate of exactly 1; otherwise it keeps the last parsed value,
    ''' including one from an earlier call.
    ''' </summary>
    Public ReadOnly Property bDccAllowed() As Boolean
        Get
            bDccAllowed = m_bDccAllowed
        End Get
    End Property

    ''' <summary>
    ''' Masking runs on every read, and the stored message itself is left exactly as it was set.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            ' We don't really expect to be called from anywhere other than prter,
            ' and this should never be displayed on the screen, but hey...
            '
            ' Card information leak: Error displaying card info in an 
            ' unsecured way. We will obscure the Account Number or Card Number using
            ' For loops to prevent numbers being passed into the console screen functions.
            ' For all other numeric fields, we will blank out the number so that the 
            ' sensitive numbers will not be displayed.
            ' Obscure all numerics except for card identifier.
            strErrorMessage = ObscureData.ObscureNumericStrings(m_strErrorMessage, 13, 6, 4)
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Taken from response field 6 on each parsed reply.
    ''' </summary>
    Public ReadOnly Property strReceiptDisclaimer() As String
        Get
            strReceiptDisclaimer = m_strReceiptDisclaimer
        End Get
    End Property

    Public Property strEmvApplCurrencyCode() As String
        Get
            strEmvApplCurrencyCode = m_strEmvApplCurrencyCode
        End Get
        Set(ByVal Value As String)
            m_strEmvApplCurrencyCode = Value
        End Set
    End Property

    Public ReadOnly Property strCurrencyName() As String
        Get
            strCurrencyName = m_strCurrencyName
        End Get
    End Property
    ' DCC Interchange Region Changes 
    Public ReadOnly Property strTransactionID() As String
        Get
            strTransactionID = m_strTransactionID
        End Get
    End Property

    Public ReadOnly Property strDccNarrative() As String
        Get
            strDccNarrative = m_strDccNarrative
        End Get
    End Property

    ''' <summary>
    ''' Stays an empty string unless a reply parsed at v3.8 or later provides it.
    ''' </summary>
    Public ReadOnly Property strExtraDccInfo() As String
        Get
            strExtraDccInfo = m_strExtraDccInfo
        End Get
    End Property

    ''' <summary>
    ''' Stays 0 until a reply parsed at v4.4 or later provides it.
    ''' </summary>
    Public ReadOnly Property lDccDisplayOptions() As Integer
        Get
            lDccDisplayOptions = m_lDCCDisplayOptions
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until a reply parsed at v7.2 or later provides it, as do the other three v7.2
    ''' result fields.
    ''' </summary>
    Public ReadOnly Property strDccProvider() As String
        Get
            strDccProvider = m_strDCCProvider
        End Get
    End Property

    Public ReadOnly Property strMarkupTrailerText() As String
        Get
            strMarkupTrailerText = m_strMarkupTrailerText
        End Get
    End Property

    Public ReadOnly Property lExchangeRateDisplayDecimals() As Integer
        Get
            lExchangeRateDisplayDecimals = m_lExchangeRateDisplayDecimals
        End Get
    End Property

    Public ReadOnly Property strForeignSourceTimestamp As String
        Get
            strForeignSourceTimestamp = m_strForeignSourceTimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Must be set before DccEnquiry, which reads the session's login state, protocol version and
    ''' transport on every call.
    ''' </summary>
    Public Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property

#End Region

End Class
