' Sends a tax-free confirmation request (authorise or cancel) to PayRouter over a caller-supplied
' PRClientSession and reads back a transaction reference. The caller sets Session and the request
' properties, then calls ConfirmTransaction. ConfirmTransaction checks the session state, has
' BuildPayLoad turn the properties into a CSV record, prefixes a TPRHeaderPkt header, sends both
' through SendAndReceive and passes a matching reply to BreakOutPayload. Every method returns 0
' for success and 1 for failure. Failure details go into strErrorMessage and lErrorCode, which are
' written only on failure, so text from an earlier call can remain after a later success.
Imports Zenvito.Library.Common
Imports VB = Microsoft.VisualBasic


Public Class PRClientTfsConfirm
    ''' <summary>
    ''' Return codes shared by all methods here: 0 means success and 1 means failure. CONNECTION_OK
    ''' is the IsConnectionIntact result that allows a request to proceed.
    ''' </summary>
    Private Const COMMS_SUCCESS As Integer = 0
    Private Const CONNECTION_OK As Integer = 0
    Private Const COMMS_FAILURE As Integer = 1

#Region "Support Enumerations"


    ''' <summary>
    ''' PRTFSCONFIRM_CT_AUTHORISE is 0 and PRTFSCONFIRM_CT_CANCEL is 1.
    ''' </summary>
    Public Enum PRTFSCONFIRM_CONFIRMTYPE
        PRTFSCONFIRM_CT_AUTHORISE
        PRTFSCONFIRM_CT_CANCEL
        ' Aliases of 028
        PRTFSCONFIRM_CONFIRMTYPE_CANCEL = PRTFSCONFIRM_CT_CANCEL
        PRTFSCONFIRM_CONFIRMTYPE_REFUND = PRTFSCONFIRM_CT_AUTHORISE
    End Enum

#End Region

#Region "Private Members"

    ''' <summary>
    ''' Defaults to cancel, so a request sent without setting lConfirmType goes out with "C".
    ''' </summary>
    Private m_lConfirmType As PRTFSCONFIRM_CONFIRMTYPE = PRTFSCONFIRM_CONFIRMTYPE.PRTFSCONFIRM_CT_CANCEL
    Private m_strClientName As String = ""
    Private m_strFormNumber As String = ""
    ''' <summary>
    ''' Supplies the reference for protocol 4.9+ requests and is overwritten with the reference
    ''' parsed from a successful reply.
    ''' </summary>
    Private m_lTransactionReference As Integer = 0
    Private m_lService As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER
    Private m_strTfMerchantName As String = ""
    Private m_strTfClientName As String = ""


    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer

    Private _session As PRClientSession

#End Region

#Region "API Constants"
    Private Const FLDCNT_REQ As Short = 3
    ''' <summary>
    ''' Minimum number of fields a reply must carry before field 2 is read.
    ''' </summary>
    Private Const FLDCNT_RSP As Short = 3

    ''' <summary>
    ''' Request field positions: 0 to 2 are sent at every protocol version, and 3 to 7 are filled
    ''' only from protocol 4.9 on.
    ''' </summary>
    Private Const FLDID_REQ_FORMNUMBER As Short = 0
    Private Const FLDID_REQ_CLIENTID As Short = 1
    Private Const FLDID_REQ_CONFIRMTYPE As Short = 2

    Private Const FLDID_REQ_TRANSACTIONREFERENCE As Short = 3
    Private Const FLDID_REQ_SERVERPROVIDER As Short = 4
    Private Const FLDID_REQ_TFMERCHANTNAME As Short = 5
    Private Const FLDID_REQ_TFCLIENTNAME As Short = 6
    Private Const FLDID_REQ_TFTRANSACTIONDATA As Short = 7

    Private Const FLDID_RSP_TRANSREF As Short = 2

    ''' <summary>
    ''' Wire codes written into the confirm type field.
    ''' </summary>
    Private Const RC_AUTHORISE As String = "A"
    Private Const RC_CANCEL As String = "C"


#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Request field counts by protocol: 3 fields before 4.9, and 8 fields (indices 0 to 7) from
    ''' 4.9.
    ''' </summary>
    Private Enum RequestFieldCount
        FieldCount_v48 = 3
        FieldCount_v49 = 8
    End Enum

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Runs one confirmation round trip. It returns 0 only when the reply is a TFS confirm packet
    ''' whose payload BreakOutPayload accepts. Every other path, including an exception, returns 1
    ''' with the error fields set.
    ''' </summary>
    Public Function ConfirmTransaction() As Integer
        Dim lReturnCode As Integer
        Dim pktHeader As TPRHeaderPkt
        Dim strHdrPacket, strPayLoad As String
        Dim strReturnPacket, strReturnPayLoad As String

        strHdrPacket = ""
        strPayLoad = ""
        strReturnPacket = ""
        strReturnPayLoad = ""

        Try

            ' Starts as failure so that each Exit Try below falls through to the Return with 1.
            lReturnCode = COMMS_FAILURE
            pktHeader = New TPRHeaderPkt(_session)

            ' The missing-session check must come first, because every later check calls members
            ' of the session.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

                Exit Try
            End If

            If _session.IsClientLoggedIn = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

                Exit Try

            End If

            ' A broken connection reports the session's own message and code unchanged.
            If _session.IsConnectionIntact <> CONNECTION_OK Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

                Exit Try
            End If
            If _session.InOfflineMode Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
                Exit Try
            End If


            'Build up the transaction packet
            If Me.BuildPayLoad(strPayLoad) <> COMMS_SUCCESS Then Exit Try

            'Build up the header
            pktHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSCONFIRM
            ' The payload is built before the header because the header records its length.
            ' BuildPayLoad sets its own error fields when it fails.
            pktHeader.lPayLoadLength = VB6Wrapper.Len(strPayLoad)
            pktHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            ' A first attempt carrying no packet error. The client and merchant ids come from the
            ' logged-in session.
            pktHeader.lAttempt = 1
            pktHeader.lPktErrorCode = 0
            pktHeader.strClientId = _session.GetCurrentClientID
            pktHeader.strMerchantId = _session.GetCurrentMerchantID

            'Build the header packet
            If pktHeader.BuildPacket(strHdrPacket) <> COMMS_SUCCESS Then
                m_strErrorMessage = pktHeader.strErrorMessage
                m_lErrorCode = pktHeader.lErrorCode
                Exit Try
            End If

            'Now send and receive the message into the PayRouter
            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSCONFIRM, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TFS, strHdrPacket & strPayLoad, strReturnPacket, strReturnPayLoad) <> COMMS_SUCCESS Then
                ' Header and payload were sent as one concatenated string. The reply comes back
                ' already split into a header and a payload.
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                Exit Try
            End If

            'Break out the returned packet so we know the type
            If pktHeader.BreakOutPacket(strReturnPacket) <> COMMS_SUCCESS Then
                ' The reply header is parsed into the same object, so lPacketType now describes
                ' the reply rather than the request.
                m_strErrorMessage = pktHeader.strErrorMessage
                m_lErrorCode = pktHeader.lErrorCode
                Exit Try
            End If

            'Read response code
            Select Case pktHeader.lPacketType
                ' For an error packet, BreakoutErrorMessage writes the text straight into
                ' m_strErrorMessage. If that parse fails, the session's error replaces it;
                ' otherwise the code comes from the reply header. FilterPayRouterError receives
                ' the same two fields as both its input and its output arguments.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                    'Break out error information
                    If _session.BreakoutErrorMessage(strReturnPayLoad, m_strErrorMessage) <> COMMS_SUCCESS Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        m_lErrorCode = pktHeader.lPktErrorCode
                    End If
                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE

                ' Only a reply of the request's own type can succeed, and then only if its payload
                ' parses.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSCONFIRM
                    lReturnCode = Me.BreakOutPayload(strReturnPayLoad)

                Case Else
                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
            End Select

        Catch ex As Exception

            ' Exceptions are turned into a return code, so callers see 1 with
            ' ERRNO_GENERAL_TRAPPEDERROR rather than a thrown error.
            m_strErrorMessage = "PRClientTfsConfirm.ConfirmTransaction() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnCode = COMMS_FAILURE

        End Try

        Return lReturnCode
    End Function

    ''' <summary>
    ''' Fills strRecord with the CSV request record built from the properties, shaped by the
    ''' session's protocol version. Returns 0, or 1 with the error fields set. It reads
    ''' _session.Parameters without a null check, so it relies on ConfirmTransaction having
    ''' validated the session first.
    ''' </summary>
    Private Function BuildPayLoad(ByRef strRecord As String) As Integer
        Dim lReturnCode As Integer
        Dim fieldArray() As String = {}
        Dim iFieldCount As Integer = 0

        Try

            lReturnCode = COMMS_FAILURE
            Dim oCsvRecord As New CSVRecord

            ' Example: at protocol 4.9 or later iFieldCount is 8 and fields 0 to 7 are filled.
            ' Earlier versions send 3 fields: form number, client name and confirm type.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_9 Then
                iFieldCount = RequestFieldCount.FieldCount_v49
            Else
                iFieldCount = RequestFieldCount.FieldCount_v48
            End If

            ReDim fieldArray(iFieldCount)

            fieldArray(FLDID_REQ_FORMNUMBER) = m_strFormNumber
            fieldArray(FLDID_REQ_CLIENTID) = m_strClientName
            ' Any value other than authorise, including the cancel alias, is sent as "C".
            If m_lConfirmType = PRTFSCONFIRM_CONFIRMTYPE.PRTFSCONFIRM_CT_AUTHORISE Then
                fieldArray(FLDID_REQ_CONFIRMTYPE) = RC_AUTHORISE
            Else
                fieldArray(FLDID_REQ_CONFIRMTYPE) = RC_CANCEL
            End If

            If (_session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_9) Then
                ' Numbers are stored as text, and the service provider goes out as its integer
                ' enum value. The transaction data field is always sent empty.
                fieldArray(FLDID_REQ_TRANSACTIONREFERENCE) = m_lTransactionReference
                fieldArray(FLDID_REQ_SERVERPROVIDER) = CInt(m_lService)
                fieldArray(FLDID_REQ_TFMERCHANTNAME) = m_strTfMerchantName
                fieldArray(FLDID_REQ_TFCLIENTNAME) = m_strTfClientName
                fieldArray(FLDID_REQ_TFTRANSACTIONDATA) = ""
            End If

            strRecord = ""
            ' BuildPacket is given iFieldCount as the field count, and any nonzero return is
            ' treated as failure.
            If oCsvRecord.BuildPacket(fieldArray, iFieldCount, strRecord) <> 0 Then
                m_strErrorMessage = "Failed building tfs confirm packet"
                m_lErrorCode = ERRNO_TFSCONFIRM_BUILDPACKET

            Else
                lReturnCode = COMMS_SUCCESS
            End If

        Catch ex As Exception

            m_strErrorMessage = "PRClientTfsConfirm.BuildPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnCode = COMMS_FAILURE
        End Try

        Return lReturnCode
    End Function

    ''' <summary>
    ''' Splits the reply payload into fields and stores field 2 as the new transaction reference. It
    ''' fails with 1 if the record cannot be split or has fewer than FLDCNT_RSP fields. For example,
    ''' a two-field reply sets ERRNO_TFSCONFIRM_TOOFEWFIELDS and leaves m_lTransactionReference
    ''' unchanged.
    ''' </summary>
    Private Function BreakOutPayload(ByVal strRecord As String) As Integer
        Dim lReturnCode As Integer
        Dim strFields(0) As String
        Dim iFieldCount As Short
        Dim oCsvRecord As CSVRecord

        Try

            lReturnCode = COMMS_FAILURE
            oCsvRecord = New CSVRecord()
            If oCsvRecord.BreakOutFields(strFields, iFieldCount, strRecord) <> 0 Then
                m_strErrorMessage = "Failed breaing out tfs confrim packet"
                m_lErrorCode = ERRNO_TFSCONFIRM_BREAKOUTPACKET

            ElseIf iFieldCount < FLDCNT_RSP Then
                m_strErrorMessage = "Too few fields in tfs confirm response packet"
                m_lErrorCode = ERRNO_TFSCONFIRM_TOOFEWFIELDS

            Else
                ' The reference text is turned into an integer by TextUtils.ConvertToInt.
                m_lTransactionReference = Zenvito.Library.Common.TextUtils.ConvertToInt(strFields(FLDID_RSP_TRANSREF))
                lReturnCode = COMMS_SUCCESS
            End If

        Catch ex As Exception

            m_strErrorMessage = "PRClientTfsConfirm.BreakOutPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnCode = COMMS_FAILURE
        End Try

        Return lReturnCode

    End Function

#End Region

#Region "Public Properties"


    ''' <summary>
    ''' Holds the last failure's text; a successful call does not clear it.
    ''' </summary>
    ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property
    ''' <summary>
    ''' Set before ConfirmTransaction to supply the reference in v4.9+ requests, and read after
    ''' success to get the reference PayRouter returned.
    ''' </summary>
    Property lTransactionReference() As Integer
        Get
            lTransactionReference = m_lTransactionReference
        End Get
        Set(ByVal Value As Integer)
            m_lTransactionReference = Value
        End Set
    End Property


    ''' <summary>
    ''' Must be set before ConfirmTransaction; otherwise the call fails with
    ''' ERRNO_GENERAL_COMMSOBJNOTCREATED.
    ''' </summary>
    Property Session() As PRClientSession
        Get
            Session = _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property

    ''' <summary>
    ''' Sent only in v4.9+ requests, as its integer value.
    ''' </summary>
    Property lServiceProvider() As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER
        Get
            lServiceProvider = m_lService
        End Get
        Set(ByVal Value As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER)
            m_lService = Value
        End Set
    End Property

    Property strTfMerchantName() As String
        Get
            Return m_strTfMerchantName
        End Get
        Set(value As String)
            m_strTfMerchantName = value
        End Set
    End Property

    Property strTfClientName() As String
        Get
            Return m_strTfClientName
        End Get
        Set(value As String)
            m_strTfClientName = value
        End Set
    End Property

    Property strFormNumber() As String
        Get
            strFormNumber = m_strFormNumber
        End Get
        Set(ByVal Value As String)
            m_strFormNumber = Value
        End Set
    End Property


    Property strClientName() As String
        Get
            strClientName = m_strClientName
        End Get
        Set(ByVal Value As String)
            m_strClientName = Value
        End Set
    End Property

    ''' <summary>
    ''' Authorise (or the refund alias) sends "A"; every other value sends "C".
    ''' </summary>
    Property lConfirmType() As PRTFSCONFIRM_CONFIRMTYPE
        Get
            lConfirmType = m_lConfirmType
        End Get
        Set(ByVal Value As PRTFSCONFIRM_CONFIRMTYPE)
            m_lConfirmType = Value
        End Set
    End Property

#End Region

End Class
