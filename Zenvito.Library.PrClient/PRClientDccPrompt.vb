''' <summary>
''' Sends a DCC prompt request to PayRouter through a PRClientSession and records whether the reply
''' authorised or declined it. The caller sets Session and the request properties, then calls
''' DccPrompt. DccPrompt checks the session state, has BuildPayload turn the stored fields into a
''' version-dependent field list, puts a TPRHeaderPkt request header in front of it and sends it
''' with SendAndReceive. A reply of the matching packet type goes to BreakOutPayLoad, which sets
''' lResponseCode; error, terminate or other replies fill the error fields instead.
''' m_strErrorMessage and m_lErrorCode are shared state written by all three methods and read back
''' through strErrorMessage and lErrorCode.
''' </summary>
Public Class PRClientDccPrompt
    ''' <summary>
    ''' Return codes used by every method here: 0 means success and 1 means failure, and callers
    ''' compare results against RTN_OK.
    ''' </summary>
    Private Const RTN_OK As Integer = 0
    Private Const RTN_ERR As Integer = 1

#Region "Declarations"
	' These fields are *NOT* to be ereased - used in other version of DLL
    Private m_strErrorMessage As String = ""
    ''' <summary>
    ''' Set by whichever step failed last. No method resets this or m_strErrorMessage at the start
    ''' of a call, so after a success both still hold the previous failure.
    ''' </summary>
    Private m_lErrorCode As Integer = 0
    ''' <summary>
    ''' Written only when BreakOutPayLoad decodes a reply, so it keeps its earlier value (initially
    ''' 0, PRDCCPROMPT_RC_AUTHORISED) whenever DccPrompt fails.
    ''' </summary>
    Private m_lResponseCode As PRDCCPROMPT_RESPONSECODE
    ''' <summary>
    ''' Mapped to a one-letter code in BuildPayload; its default of 0 is PRDCCPROMPT_TT_SALE, which
    ''' is sent as "A".
    ''' </summary>
    Private m_lTransactionType As PRDCCPROMPT_TRANSACTIONTYPE
    Private m_strBaseCurrencyCode As String = ""
    Private m_strForeignCurrencyCode As String = ""
    ''' <summary>
    ''' The only request value formatted before sending: it is converted to invariant-culture text,
    ''' while the amounts are sent exactly as the caller supplied them.
    ''' </summary>
    Private m_dExchangeRate As Double = 0
    Private m_strBaseAmount As String = ""
    Private m_strForeignAmount As String = ""
    Private m_strRateSource As String = ""
    Private m_strMargin As String = ""
    ' Ver >= 37
    Private m_lDCCDisplayOptions As Integer
    Private m_strDCCProvider As String
    Private m_strMarkupTrailerText As String
    Private m_lExchangeRateDisplayDecimals As Integer
    Private m_strForeignSourceTimeStamp As String

    Private _session As PRClientSession
#End Region


#Region "Constructors"
	' Use the default constructor
#End Region


#Region "Enumerations"
	' This should be set to the fieldcount for the latest version of the packet
    ' On a per version basis remember to decrement the fieldcount at the *correct* position
	' eg if a new field is added at position 20, then older version should be
	'	FieldCount_Ver36 = 19 (or FieldCount_Ver36 = FieldCount_Ver<prevverion> - 1)
	'	FieldCount_Ver37 = 20 (or FieldCount_Ver37 = FieldCount_Ver36 + 1)

	' REMEMBER TO DECREMENT THE FIELDCOUNT AT THE CORRECT POS (you'll thank yourself later!!)
    Private Enum DccPromptRequestFieldCount As Integer
        ''' <summary>
        ''' Eight fields, ids 0 to 7, for sessions below v7_0.
        ''' </summary>
        FieldCount_v36 = 8
        ''' <summary>
        ''' Thirteen fields, ids 0 to 12; the extra five are FLDID_REQ_DCCOPTIONS through
        ''' FLDID_REQ_DCCSOURCETIMESTAMP.
        ''' </summary>
        FieldCount_v70 = 13
    End Enum

	' Values for request field ids
    Private Const FLDCNT_REQ As Short = 8
    ''' <summary>
    ''' BreakOutPayLoad rejects a reply carrying fewer fields than this; only the response code
    ''' field is read.
    ''' </summary>
    Private Const FLDCNT_RSP As Short = 1

    ''' <summary>
    ''' Each id is the array index that BuildPayload writes the matching value to.
    ''' </summary>
    Private Const FLDID_REQ_TRANSTYPE As Short = 0
    Private Const FLDID_REQ_BASECURRCODE As Short = 1
    Private Const FLDID_REQ_FOREIGNCURRCODE As Short = 2
    Private Const FLDID_REQ_EXCHANGERATE As Short = 3
    Private Const FLDID_REQ_BASEAMOUNT As Short = 4
    Private Const FLDID_REQ_FOREIGNAMOUNT As Short = 5
    Private Const FLDID_REQ_RATESOURCE As Short = 6
    Private Const FLDID_REQ_MARGIN As Short = 7
    'Ver >= 37
    Private Const FLDID_REQ_DCCOPTIONS As Short = 8
    Private Const FLDID_REQ_DCCPROVIDER As Short = 9
    Private Const FLDID_REQ_MARKUPTRAILERTEXT As Short = 10
    Private Const FLDID_REQ_EXCHANGERATEDISPLAYDECIMALS As Short = 11
    Private Const FLDID_REQ_DCCSOURCETIMESTAMP As Short = 12

	'Values for response field IDs 
    Private Const FLDID_RSP_RESPCODE As Short = 0

	' Values for response code
    Private Const RC_AUTHORISED As String = "A"
    Private Const RC_DECLINED As String = "D"

	' Response field values
    Public Enum PRDCCPROMPT_RESPONSECODE
        PRDCCPROMPT_RC_AUTHORISED = 0
        PRDCCPROMPT_RC_DECLINED = 1
        ''' <summary>
        ''' An alias with the same value 0 as PRDCCPROMPT_RC_AUTHORISED, so no comparison can tell
        ''' the two apart.
        ''' </summary>
        PRDCCPROMPT_RC_ACCEPTED = PRDCCPROMPT_RC_AUTHORISED
    End Enum

    ' Prompt Options values
    Private Const DE_KEYED As Short = 1
    Private Const DE_SWIPED As Short = 2
    Private Const DE_DIPPED As Short = 4
    Private Const DE_TAPPED As Short = 8


    ' These enumerations are *specific* for this version of DLL
    Public Enum PRDCCPROMPT_TRANSACTIONTYPE
        ''' <summary>
        ''' BuildPayload sends PRDCCPROMPT_TT_SALE as "A", PRDCCPROMPT_TT_PREAUTHSALE as "D",
        ''' PRDCCPROMPT_TT_REFUND as "F" and PRDCCPROMOT_TT_PREAUTHFEFUND as "N".
        ''' </summary>
        PRDCCPROMPT_TT_SALE = 0
        PRDCCPROMPT_TT_PREAUTHSALE = 1
        PRDCCPROMPT_TT_REFUND = 2
        PRDCCPROMOT_TT_PREAUTHFEFUND = 3
    End Enum

#End Region

    ''' <summary>
    ''' Interface back to shell DLL.
    ''' Intialised at startup of client and signs on for use.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal Value As PRClientSession)
            _session = Value
        End Set
    End Property

#Region "Public Interface"
    ''' <summary>
    ''' Runs one request and response exchange. It returns RTN_OK only when a reply of type
    ''' PRHDRPKT_PT_SMDCCPROMPT arrives and BreakOutPayLoad decodes it; every other outcome returns
    ''' RTN_ERR with the error fields set. Each ElseIf branch is reached only if all earlier steps
    ''' succeeded, so the error reported is that of the first failing step.
    ''' </summary>
    Public Function DccPrompt() As Long
        Dim strHdrData As String = ""
        Dim strPayload As String = ""
        Dim strOutHdrData As String = ""
        Dim strTechnicalDetails As String = ""

        Try

            ' assert
            Debug.Assert(Me.Session Is Nothing = False)

            'assume failure
            DccPrompt = RTN_ERR

            ' Debug.Assert does nothing in release builds, so this test is what stops a Nothing
            ' session from being used there.
            If Me.Session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

            ElseIf Me.Session.IsClientLoggedIn() = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

            'check connection is intact
            ElseIf Me.Session.IsConnectionIntact("") <> RTN_OK Then
                ' IsConnectionIntact leaves its reason on the session, so the reason is copied
                ' from there.
                m_strErrorMessage = Me.Session.strErrorMessage
                m_lErrorCode = Me.Session.lErrorCode

            'build a prompt payload
            ElseIf BuildPayload(strPayload) = RTN_OK Then

                'bung it in a header packet and send it
                Dim hdr As TPRHeaderPkt = New TPRHeaderPkt(_session)
                ' The request header carries the same packet type that is passed to
                ' SendAndReceive.
                hdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT
                ' Length counts characters; for example, a 40-character payload sets
                ' lPayLoadLength to 40.
                hdr.lPayLoadLength = strPayload.Length
                hdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                hdr.lAttempt = 1 'Retries managed further down
                hdr.lPktErrorCode = 0
                hdr.strClientId = Me.Session.GetCurrentClientID()
                hdr.strMerchantId = Me.Session.GetCurrentMerchantID()
                ' BuildPacket writes the header text into strOutHdrData, and the request sent is
                ' that text followed directly by strPayload.
                If hdr.BuildPacket(strOutHdrData, False) <> RTN_OK Then
                    m_strErrorMessage = hdr.strErrorMessage
                    m_lErrorCode = hdr.lErrorCode

                'send buffer to PayRouter and wait for response
                ElseIf Me.Session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, strOutHdrData & strPayload, _
                            strHdrData, strTechnicalDetails, (Me.Session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS), Nothing) <> RTN_OK Then
                    ' SendAndReceive returns the reply header in strHdrData and the reply payload
                    ' in strTechnicalDetails. Its sixth argument is True only when the operating
                    ' mode is PRPARMS_OM_TCPIPCOMMS, and on failure the session holds the reason.
                    m_strErrorMessage = Me.Session.strErrorMessage
                    m_lErrorCode = Me.Session.lErrorCode

                'break out header data string
                ElseIf hdr.BreakOutPacket(strHdrData) <> RTN_OK Then
                    m_strErrorMessage = hdr.strErrorMessage
                    m_lErrorCode = hdr.lErrorCode

                Else
                    ' hdr now holds the reply header broken out above, so lPacketType is the type
                    ' of the reply, not the PRHDRPKT_PT_SMDCCPROMPT set for the request.
                    Select Case hdr.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR

                            'convert payload to error description
                            If Me.Session.BreakoutErrorMessage(strTechnicalDetails, m_strErrorMessage) <> RTN_OK Then
                                m_strErrorMessage = Me.Session.strErrorMessage
                                m_lErrorCode = Me.Session.lErrorCode
                            Else
                                ' BreakoutErrorMessage has already written the server's text into
                                ' m_strErrorMessage, so only the code is taken from the reply
                                ' header.
                                m_lErrorCode = hdr.lPktErrorCode
                            End If

                            'Perform any code translations (This is not supported in v30+)
                            Me.Session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                            'Take the response packet apart
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMDCCPROMPT
                            ' This is the only branch that can turn the result into RTN_OK. When
                            ' BreakOutPayLoad fails, the error fields it set are kept and logged
                            ' below.
                            DccPrompt = BreakOutPayLoad(strTechnicalDetails)

                        Case Else

                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                    End Select
                End If
            End If

            ' When BuildPayload fails, no branch above sets an error, so the fields set in its
            ' Catch are the ones logged here.
            If DccPrompt = RTN_ERR Then
                'log error code and message number
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch exp As System.Exception
            ' Any exception from the steps above ends here. It is logged at once because the
            ' logging check above is skipped.
            m_strErrorMessage = "PRClientDccPrompt.DccPrompt() Failed - " & exp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            DccPrompt = RTN_ERR

        End Try

    End Function

#End Region

#Region "Private Functions"
	''' <summary>
	''' Assemble a DCC prompt packet payload
	''' </summary>
	''' <param name="strOutPayload">The payload built here</param>
	''' <returns>0 if OK
	''' >0 if error</returns>
    Private Function BuildPayload(ByRef strOutPayload As String) As Long
        Dim strFields() As String
        Dim lFieldCount As Integer = 0

        Try

            'assume failure
            BuildPayload = RTN_ERR

            Dim clsOutPayload As New Zenvito.Library.Common.CSVRecord()

            'get the correct field count Version specific
            If Me.Session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_0 Then

                ' For example, a session at v7_0 or later sends 13 fields, and any earlier version
                ' sends 8, which leaves out the five newer fields entirely.
                lFieldCount = DccPromptRequestFieldCount.FieldCount_v70
            Else

                lFieldCount = DccPromptRequestFieldCount.FieldCount_v36
            End If

            ' ReDim takes an upper bound, so the array has lFieldCount + 1 slots (9 or 14). The
            ' last slot is never filled, and BuildPacket is passed lFieldCount.
            ReDim strFields(lFieldCount)

            ' load the array of fields to send
            Select Case m_lTransactionType

                Case PRDCCPROMPT_TRANSACTIONTYPE.PRDCCPROMPT_TT_PREAUTHSALE

                    ' Unusual, but PayRouter uses D for PreAuthSale, not Pre-auth

                    strFields(FLDID_REQ_TRANSTYPE) = "D"
                Case PRDCCPROMPT_TRANSACTIONTYPE.PRDCCPROMPT_TT_REFUND
                    strFields(FLDID_REQ_TRANSTYPE) = "F"

                ' Pre-Auth Refund
                Case PRDCCPROMPT_TRANSACTIONTYPE.PRDCCPROMOT_TT_PREAUTHFEFUND
                    strFields(FLDID_REQ_TRANSTYPE) = "N"
                Case Else
                    ' Covers PRDCCPROMPT_TT_SALE and any value outside the enum, and both are sent
                    ' as "A".
                    strFields(FLDID_REQ_TRANSTYPE) = "A"
            End Select
            strFields(FLDID_REQ_BASECURRCODE) = m_strBaseCurrencyCode
            strFields(FLDID_REQ_FOREIGNCURRCODE) = m_strForeignCurrencyCode
            ' The Double is turned into text in the invariant number format, so the decimal
            ' separator is always a point.
            strFields(FLDID_REQ_EXCHANGERATE) = m_dExchangeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' Amounts, currency codes, rate source and margin are sent as the caller's text, with
            ' no formatting or checks here.
            strFields(FLDID_REQ_BASEAMOUNT) = m_strBaseAmount
            strFields(FLDID_REQ_FOREIGNAMOUNT) = m_strForeignAmount
            strFields(FLDID_REQ_RATESOURCE) = m_strRateSource
            strFields(FLDID_REQ_MARGIN) = m_strMargin

            ' The Version >= 37 fields are not present in Version < 37
            If Me.Session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_0 Then

                ' The Integer is converted implicitly to its decimal text; for example, 3 becomes
                ' "3". The display decimals below are converted the same way.
                strFields(FLDID_REQ_DCCOPTIONS) = m_lDCCDisplayOptions
                ' These three strings may still be Nothing if the caller never set them, and the
                ' array slot then holds Nothing.
                strFields(FLDID_REQ_DCCPROVIDER) = m_strDCCProvider
                strFields(FLDID_REQ_MARKUPTRAILERTEXT) = m_strMarkupTrailerText

                strFields(FLDID_REQ_EXCHANGERATEDISPLAYDECIMALS) = m_lExchangeRateDisplayDecimals
                strFields(FLDID_REQ_DCCSOURCETIMESTAMP) = m_strForeignSourceTimeStamp
            End If

            ' build the message
            clsOutPayload.BuildPacket(strFields, lFieldCount, strOutPayload)

            'return success
            BuildPayload = RTN_OK

        Catch exp As Exception
            ' Any exception from the steps above lands here and is reported as a trapped error; it
            ' is not logged here, but DccPrompt logs it.
            m_strErrorMessage = "PRClientDccPrompt.BuildPayload() Failed - " & exp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPayload = RTN_ERR
        End Try
    End Function

	''' <summary>
	''' Break out the response packet payload
	''' </summary>
	''' <param name="strPayload">The payload of a DCC prompt response packet to the client</param>
	''' <returns>0 if OK
	''' 1 if error</returns>
    Private Function BreakOutPayLoad(ByVal strPayload As String) As Integer
        Dim iFieldCount As Integer
        Dim strFields() As String = {}

        Try

            'assume failure
            BreakOutPayLoad = RTN_ERR

            Dim clsInPayload As New Zenvito.Library.Common.CSVRecord()

            'load the fields from the request payload
            clsInPayload.BreakOutFields(strFields, iFieldCount, strPayload)

            'check number of expected fields
            If iFieldCount < FLDCNT_RSP Then
                ' A reply with zero fields fails here and leaves m_lResponseCode unchanged.
                m_strErrorMessage = "Error breaking dcc prompt packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKDCCPROMPT
                Exit Function
            End If

            'decode the response
            If strFields(FLDID_RSP_RESPCODE) = RC_AUTHORISED Then
                m_lResponseCode = PRDCCPROMPT_RESPONSECODE.PRDCCPROMPT_RC_AUTHORISED
            Else
                m_lResponseCode = PRDCCPROMPT_RESPONSECODE.PRDCCPROMPT_RC_DECLINED
            End If

            'return success
            BreakOutPayLoad = RTN_OK

        Catch exp As Exception
            m_strErrorMessage = "PRClientDccPrompt.BreakOutPayload() Failed - " & exp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPayLoad = RTN_ERR
        End Try
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Holds the most recent failure. A later successful DccPrompt does not clear it, so check the
    ''' return value first.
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
    ''' Meaningful only after DccPrompt returned RTN_OK. Otherwise it holds the decision from an
    ''' earlier reply, or the default PRDCCPROMPT_RC_AUTHORISED.
    ''' </summary>
    Public ReadOnly Property lResponseCode() As PRDCCPROMPT_RESPONSECODE
        Get
            lResponseCode = m_lResponseCode
        End Get
    End Property

    Public Property lTransactionType() As PRDCCPROMPT_TRANSACTIONTYPE
        Get
            lTransactionType = m_lTransactionType
        End Get
        Set(ByVal Value As PRDCCPROMPT_TRANSACTIONTYPE)
            m_lTransactionType = Value
        End Set
    End Property

    Public Property strBaseCurrencyCode() As String
        Get
            strBaseCurrencyCode = m_strBaseCurrencyCode
        End Get
        Set(ByVal Value As String)
            ' The older string properties pass Value through TextUtils.ConvertNothingToString
            ' before storing it; the newer string properties further down store Value unchanged.
            m_strBaseCurrencyCode = Library.Common.TextUtils.ConvertNothingToString(Value)
        End Set
	End Property

    Public Property strForeignCurrencyCode() As String
        Get
            strForeignCurrencyCode = m_strForeignCurrencyCode
        End Get
        Set(ByVal Value As String)
            m_strForeignCurrencyCode = Library.Common.TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    Public Property strBaseAmount() As String
        Get
            strBaseAmount = m_strBaseAmount
        End Get
        Set(ByVal Value As String)
            m_strBaseAmount = Library.Common.TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    Public Property strForeignAmount() As String
        Get
            strForeignAmount = m_strForeignAmount
        End Get
        Set(ByVal Value As String)
            m_strForeignAmount = Library.Common.TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    Public Property strRateSource() As String
        Get
            strRateSource = m_strRateSource
        End Get
        Set(ByVal Value As String)
            m_strRateSource = Library.Common.TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    Public Property strMargin() As String
        Get
            strMargin = m_strMargin
        End Get
        Set(ByVal Value As String)
            m_strMargin = Library.Common.TextUtils.ConvertNothingToString(Value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; it is formatted to text only when BuildPayload sends it.
    ''' </summary>
    Public Property dExchangeRate() As Double
        Get
            dExchangeRate = m_dExchangeRate
        End Get
        Set(ByVal Value As Double)
            m_dExchangeRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent only for protocol v7_0 and later, so for older sessions setting it has no effect on the
    ''' request.
    ''' </summary>
    Public Property lDccDisplayOptions() As Integer
        Get
            lDccDisplayOptions = m_lDCCDisplayOptions
        End Get
        Set(ByVal Value As Integer)
            m_lDCCDisplayOptions = Value
        End Set
    End Property

    Public Property strDccProvider() As String
        Get
            strDccProvider = m_strDCCProvider
        End Get
        Set(ByVal Value As String)
            ' Stored without the ConvertNothingToString step, so a Nothing value stays Nothing and
            ' is placed in the field array as it is.
            m_strDCCProvider = Value
        End Set

    End Property

    Public Property strMarkupTrailerText() As String
        Get
            strMarkupTrailerText = m_strMarkupTrailerText
        End Get
        Set(ByVal Value As String)
            m_strMarkupTrailerText = Value
        End Set

    End Property

    ''' <summary>
    ''' Sent as decimal text, and only for v7_0 and later.
    ''' </summary>
    Public Property lExchangeRateDisplayDecimals() As Integer
        Get
            lExchangeRateDisplayDecimals = m_lExchangeRateDisplayDecimals
        End Get
        Set(ByVal Value As Integer)
            m_lExchangeRateDisplayDecimals = Value
        End Set

    End Property

    Public Property strForeignSourceTimestamp() As String
        Get
            strForeignSourceTimestamp = m_strForeignSourceTimeStamp
        End Get
        Set(ByVal Value As String)
            m_strForeignSourceTimeStamp = Value
        End Set
    End Property

#End Region

End Class
