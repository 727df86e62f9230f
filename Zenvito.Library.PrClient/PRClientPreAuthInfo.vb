' Asks the PayRouter server, over a client session that is already logged in, for
' pre-authorisation and currency-conversion details of a transaction, and keeps the answer in
' read-only properties. PreAuthInfo is the only public entry point. It picks the card identifier,
' checks the session state, has BuildPayLoad turn the transaction into a CSV request, puts a
' header in front, sends it, and routes the reply by packet type to BreakOutPayLoad. Each step
' records failures in the shared error message and code fields instead of throwing, and every
' function returns 0 for success and 1 for failure. Session must be assigned before the call, and
' the result properties hold response values only after a successful reply has been broken out.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData

''' <summary>
''' All state lives in instance fields that each call overwrites, so one instance can serve repeated
''' requests but not overlapping ones.
''' </summary>
Public Class PRClientPreAuthInfo

#Region "Private Member Variables"

    ''' <summary>
    ''' Holds the text of the last failure, set by whichever step failed. A later successful call
    ''' does not clear it, so read it together with lErrorCode only when PreAuthInfo returns 1.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' The fields from here to m_lpreauthDccError are written only by BreakOutPayLoad. They keep
    ''' the response strings as sent, except for the three enum fields, which are decoded.
    ''' </summary>
    Private m_strTotalPreAuthAmount As String = ""
    Private m_strExchangeRate As String = ""
    Private m_lDccStatus As PRPREAUTHINFO_DCCSTATUS
    Private m_strCurrencyCode As String = ""

    Private m_strDccTrailer As String = ""
    Private m_strDccCurrencyCode As String = ""
    Private m_strcurrencyExponent As String = ""
    Private m_strdccAmount As String = ""
    ''' <summary>
    ''' Keeps the response letter as received, alongside the decoded value in m_lDataEntry.
    ''' </summary>
    Private m_strdataEntryMethod As String
    Private m_lDataEntry As PRPREAUTHINFO_DATAENTRY
    Private m_strcurrencyDescription As String = ""
    Private m_strDccExtraData As String = ""
    Private m_lpreauthDccError As PRPREAUTHINFO_DCCERROR
    ''' <summary>
    ''' All communication, login checks and PED data go through this session. PreAuthInfo reports
    ''' Nothing here as an error code instead of failing with an exception.
    ''' </summary>
    Private _session As PRClientSession
#End Region

#Region "Enumerations"

    ' Enumeration for data entry
    Public Enum PRPREAUTHINFO_DATAENTRY As Integer
        ''' <summary>
        ''' Response letters decode as K to 0, S to 1, D to 2 and C to 3. The alias members share
        ''' those numbers, so a comparison gives the same result under either name.
        ''' </summary>
        PRPREAUTHINFO_DE_KEYED = 0
        PRPREAUTHINFO_DE_SWIPED = 1
        PRPREAUTHINFO_DE_DIPPED = 2
        PRPREAUTHINFO_DE_TAPPED = 3
        ' Aliases of 028
        PRPREAUTHINFO_DATAENTRY_KEYED = PRPREAUTHINFO_DE_KEYED
        PRPREAUTHINFO_DATAENTRY_EMV = PRPREAUTHINFO_DE_DIPPED
        PRPREAUTHINFO_DATAENTRY_CONTACTLESS = PRPREAUTHINFO_DE_TAPPED
    End Enum


    ''' <summary>
    ''' Set from the last response field through the string codes "100" to "103" defined further
    ''' down. The default value 0 is ConfigurationError, so an instance that never received a code
    ''' reports ConfigurationError.
    ''' </summary>
    Public Enum PRPREAUTHINFO_DCCERROR As Integer
        ConfigurationError = 0
        DccServerConnectionError = 1
        DccRequestError = 2
        DccNotAvailable = 3
        ' Aliases of 028
        PRPREAUTHINFO_DCCERROR_UNABLE_TO_PROCESS = DccNotAvailable
    End Enum


    ''' <summary>
    ''' Decoded by number from response field 2. For example, "3" gives
    ''' PRPREAUTHINFO_DS_RATEACCEPTED, which is the same value as the SUCCESS alias.
    ''' </summary>
    Public Enum PRPREAUTHINFO_DCCSTATUS As Integer
        PRPREAUTHINFO_DS_NODECISIONNORATE = 0
        PRPREAUTHINFO_DS_NODECISIONHAVERATE = 1
        PRPREAUTHINFO_DS_RATEREJECTED = 2
        PRPREAUTHINFO_DS_RATEACCEPTED = 3
        ' Aliases of 028
        PRPREAUTHINFO_DCCSTATUS_SUCCESS = PRPREAUTHINFO_DS_RATEACCEPTED
    End Enum

#End Region

#Region "Content"

    ' Indexes into a request packet
    Private Const FLDID_REQPKT_PAN As Short = 0
    ''' <summary>
    ''' Positions in the request array that BuildPayLoad fills. Fields are identified only by their
    ''' place in the CSV record, so the order must not change.
    ''' </summary>
    Private Const FLDID_REQPKT_CURRENCYCODE As Short = 1
    Private Const FLDID_REQPKT_DATAENTRYMETHOD As Short = 2
    Private Const FLDID_REQPKT_SALEAMOUNT As Short = 3
    Private Const FLDID_REQPKT_TRANSACTIONTYPE As Short = 4
    Private Const FLDID_REQPKT_TRANSACTIONMODE As Short = 5
    Private Const FLDID_REQPKT_TRACKDATA As Short = 6
    Private Const FLDID_REQPKT_PEDAUTHENTICATIONDATA As Short = 7
    Private Const FLDID_REQPKT_SERIALNUMBER As Short = 8
    Private Const FLDID_REQPKT_PTID As Short = 9

    ''' <summary>
    ''' Replies with fewer than 12 fields are rejected. Because 12 is one past the highest index,
    ''' 11, every field read in BreakOutPayLoad is present. Extra trailing fields are ignored.
    ''' </summary>
    Private Const RSPPKT_FLDCNT As Short = 12 ' Min number expected in response packet
    Private Const RSPPKT_FLDID_TOTALAMT As Short = 0
    Private Const RSPPKT_FLDID_EXRATE As Short = 1
    Private Const RSPPKT_FLDID_DCCSTATUS As Short = 2
    Private Const RSPPKT_FLDID_CURRENCYCODE As Short = 3
    Private Const RSPPKT_FLDID_DCCTRAILER As Short = 4
    Private Const RSPPKT_FLDID_DCCCURRENCYCODE As Short = 5
    Private Const RSPPKT_FLDID_CURRENCYEXPONENT As Short = 6
    Private Const RSPPKT_FLDID_DCCAMOUNT As Short = 7
    Private Const RSPPKT_FLDID_DATAENTRYMETHOD As Short = 8
    Private Const RSPPKT_FLDID_CURRENCYDESCRIPTION As Short = 9
    Private Const RSPPKT_FLDID_DCCEXTRADATA As Short = 10
    Private Const RSPPKT_FLDID_PREAUTHDCCERROR As Short = 11

    ' Preauth info flag
    Private Const EMVPREAUTH_YES As String = "1"
    Private Const EMVPREAUTH_NO As String = "0"

    ''' <summary>
    ''' BuildPayLoad writes the same letters as literals in its transaction mode mapping, so editing
    ''' these constants does not change the request.
    ''' </summary>
    Private Const TM_MAILORDER As String = "M"
    Private Const TM_CUSTPRESENT As String = "P"
    Private Const TM_ELECTRONIC As String = "E"
    Private Const TM_CAUTHORITY As String = "C"

    ''' <summary>
    ''' Codes carried in the last response field, matched as strings in BreakOutPayLoad. For
    ''' example, "101" becomes PRPREAUTHINFO_DCCERROR.DccServerConnectionError, value 1. Inside this
    ''' class the bare names refer to these strings, not to the enum members.
    ''' </summary>
    Const ConfigurationError As String = "100"
    Const DccServerConnectionError As String = "101"
    Const DccRequestError As String = "102"
    Const DccNotAvailable As String = "103"

#End Region

#Region "Properties"
    Public ReadOnly Property strErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property
    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property
    Public ReadOnly Property strTotalPreAuthAmount() As String
        Get
            Return m_strTotalPreAuthAmount
        End Get
    End Property
    Public ReadOnly Property DccAmount() As String
        Get
            Return m_strdccAmount
        End Get
    End Property
    Public ReadOnly Property DccCurrencyCode() As String
        Get
            Return m_strDccCurrencyCode
        End Get
    End Property
    Public ReadOnly Property CurrencyExponent() As String
        Get
            Return m_strcurrencyExponent
        End Get
    End Property

    Public ReadOnly Property strExchangeRate() As String
        Get
            Return m_strExchangeRate
        End Get
    End Property
    Public ReadOnly Property lDccStatus() As PRPREAUTHINFO_DCCSTATUS
        Get
            Return m_lDccStatus
        End Get
    End Property
    Public ReadOnly Property strCurrencyCode() As String
        Get
            Return m_strCurrencyCode
        End Get
    End Property

    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property

    ''' <summary>
    ''' A caller can set this, but BreakOutPayLoad overwrites it on every successful reply. A value
    ''' set here therefore lasts only until the next successful call.
    ''' </summary>
    Public Property DccTrailer As String
        Get
            Return m_strDccTrailer
        End Get
        Set(value As String)
            m_strDccTrailer = value
        End Set
    End Property

    ''' <summary>
    ''' Like DccTrailer, any value set here is replaced by response field 10 after the next
    ''' successful call.
    ''' </summary>
    Public Property DccExtraData As String
        Get
            Return m_strDccExtraData
        End Get
        Set(value As String)
            m_strDccExtraData = value
        End Set
    End Property
    ''' <summary>
    ''' Keeps its previous value when the response letter is not K, S, C or D, for example when it
    ''' is "N" or empty.
    ''' </summary>
    Public ReadOnly Property lDataEntry As PRPREAUTHINFO_DATAENTRY
        Get
            Return m_lDataEntry
        End Get
    End Property
    Public ReadOnly Property PreAuthDccError As PRPREAUTHINFO_DCCERROR
        Get
            Return m_lpreauthDccError
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns 0 only when a PREAUTHINFO reply arrives and BreakOutPayLoad accepts it. Every other
    ''' path leaves the result at 1 and fills the error fields. The results are read afterwards from
    ''' this object's properties.
    ''' </summary>
    Public Function PreAuthInfo(ByRef txnInfo As PRClientTransInfo) As Integer

        Dim iRetVal As Integer = 1
        Dim lStatus As Integer

        Dim strHeaderPkt As String = ""
        Dim strReqPayLoad As String = ""
        Dim strResponsePacket As String = ""
        Dim strResponsePayload As String = ""
        Dim pan As String = ""

        Try
            iRetVal = 1
            ' Build the request packet
            Dim hdr As TPRHeaderPkt = New TPRHeaderPkt(_session)

            ' Chooses what goes in the PAN slot. A non-empty PRN wins; otherwise the merchant
            ' reference is used, but only for preauth sale and final sale; in every other case the
            ' card number is sent. For example, a final sale with reference "ABC" and no PRN sends
            ' "RRN:ABC".
            If Not String.IsNullOrEmpty(txnInfo.TransPRN) Then
                pan = "PRN:" & txnInfo.TransPRN
            ElseIf (txnInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE Or txnInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE) And Not String.IsNullOrEmpty(txnInfo.MerchantReferenceNumber) Then
                pan = "RRN:" & txnInfo.MerchantReferenceNumber
            Else
                pan = txnInfo.strPan
            End If



            ' The checks run in order of dependency: the session exists, the client is logged in,
            ' the connection is intact, and the session is online. The first check that fails sets
            ' the error and skips the send, leaving iRetVal at 1.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.InOfflineMode Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED


            ElseIf BuildPayLoad(pan, txnInfo.strISOCode, txnInfo.lDataEntry, txnInfo.strSaleAmount, txnInfo.lTransactionType, txnInfo.lTransactionMode, txnInfo.strTrack2Data, strReqPayLoad) <> 0 Then
                ' Failed build payload packet
            Else
                ' Build header
                hdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PREAUTHINFO
                ' The length counts only the payload characters. This is why the header is built
                ' after the payload, since the header has to describe the payload that follows it.
                hdr.lPayLoadLength = Len(strReqPayLoad)
                hdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                hdr.lAttempt = 1
                hdr.lPktErrorCode = 0
                hdr.strClientId = _session.GetCurrentClientID
                hdr.strMerchantId = _session.GetCurrentMerchantID
                ' If building the header fails, nothing is sent and the header's own error is
                ' reported.
                If hdr.BuildPacket(strHeaderPkt, False) <> 0 Then
                    m_strErrorMessage = hdr.strErrorMessage
                    m_lErrorCode = hdr.lErrorCode
                Else
                    ' Sends the header and payload joined into one string, using the preauth-info
                    ' timeout. The reply comes back already split into a header string and a
                    ' payload string.
                    lStatus = _session.SendAndReceive(
                                TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PREAUTHINFO,
                                TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PREAUTHINFO,
                                strHeaderPkt & strReqPayLoad,
                                strResponsePacket, strResponsePayload, False, Nothing)

                    If lStatus <> 0 Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        ' The same header object parses the reply, so the lPacketType tested below
                        ' is the type of the response, not the PREAUTHINFO value set for the
                        ' request.
                        If hdr.BreakOutPacket(strResponsePacket) <> 0 Then
                            m_strErrorMessage = hdr.strErrorMessage
                            m_lErrorCode = hdr.lErrorCode
                        Else
                            Select Case hdr.lPacketType
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                    ' Breakout the error message
                                    If _session.BreakoutErrorMessage(strResponsePayload, m_strErrorMessage) <> 0 Then
                                        ' When the error payload cannot be read, the session's own
                                        ' error is reported instead of the server's.
                                        m_strErrorMessage = _session.strErrorMessage
                                        m_lErrorCode = _session.lErrorCode
                                    Else
                                        ' The server's message was read successfully, so the code
                                        ' comes from the error code in the reply header.
                                        m_lErrorCode = hdr.lPktErrorCode
                                    End If
                                    ' The same fields are passed as both input and output, so the
                                    ' filtered code and message replace the values received from
                                    ' the server.
                                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    m_strErrorMessage = "Connection to PayRouter closed"
                                    m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PREAUTHINFO
                                    ' This is the only path that can return 0; the result comes
                                    ' straight from parsing the reply payload.
                                    iRetVal = BreakOutPayLoad(strResponsePayload)
                                Case Else
                                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select
                        End If
                    End If
                End If
            End If


            ' Logs each handled failure once, including failures from BuildPayLoad and
            ' BreakOutPayLoad. Exceptions caught below skip this logging.
            If iRetVal = 1 Then
                ' Failed the function. Log the error
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch ex As Exception
            ' Any exception becomes the trapped-error code with the exception message attached, so
            ' callers always get a return value instead of an exception.
            m_strErrorMessage = "PRClientPreAuthInfo.PreAuthInfo() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            iRetVal = 1
        End Try
        Return iRetVal

    End Function

    ''' <summary>
    ''' Fills strOutPayload with the positional CSV request and returns 0, or returns 1 with the
    ''' error message set. It uses _session without checking it, relying on PreAuthInfo to have
    ''' checked it first.
    ''' </summary>
    Private Function BuildPayLoad(ByVal strCardNumber As String, ByVal strCurrencyCode As String,
                                ByVal dataEntryMethod As PRClientTransInfo.PRTRANSINFO_DATAENTRY, ByVal saleAmount As String,
                                ByVal transactionType As PRClientTransInfo.PRTRANSINFO_TRANSTYPES, ByVal transactionMode As PRClientTransInfo.PRTRANSINFO_TRANSMODE,
                                ByVal trackData As String, ByRef strOutPayload As String) As Integer

        Dim iRetVal As Integer = 1
        Dim oCSVObj As CSVRecord
        Dim strFields() As String
        Dim iMaxFields As Integer = 0

        Try
            iRetVal = 1

            ' Payrouter Protocol version 8.7 supports this packet
            If Not _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_7 Then
                ' The request is refused locally, before anything is built, when the session's
                ' protocol version parameter is below 8.7.
                m_strErrorMessage = "Preauth status request not supported for payrouter protocol version less than 8.7"
                m_lErrorCode = ERRNO_PREAUTHSTATUS_REQUEST

            Else

                oCSVObj = New CSVRecord
                strOutPayload = ""
                ' Transaction info packet
                'T PAN
                'TC Currency code
                'TD Data entry method
                'TA Sale amount
                'TT type of transaction
                'TM Mode of transaction
                'T2 track 2
                'PS PED authentication data
                'SN PED serial number
                'SX PED PTID

                iMaxFields = 10


                ' ReDim with an upper bound of 10 creates indexes 0 to 10. Slots 0 to 9 are filled
                ' below, and index 10 stays Nothing.
                ReDim strFields(iMaxFields)
                strFields(FLDID_REQPKT_PAN) = strCardNumber
                strFields(FLDID_REQPKT_CURRENCYCODE) = strCurrencyCode

                ' Maps the client's data entry enum to one-letter codes. A value not listed sends
                ' an empty field instead of failing the build.
                Select Case dataEntryMethod
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                        strFields(FLDID_REQPKT_DATAENTRYMETHOD) = "K"
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                        strFields(FLDID_REQPKT_DATAENTRYMETHOD) = "S"
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                        strFields(FLDID_REQPKT_DATAENTRYMETHOD) = "D"
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
                        strFields(FLDID_REQPKT_DATAENTRYMETHOD) = "N"
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                        strFields(FLDID_REQPKT_DATAENTRYMETHOD) = "C"
                    Case Else
                        strFields(FLDID_REQPKT_DATAENTRYMETHOD) = ""
                End Select
                strFields(FLDID_REQPKT_SALEAMOUNT) = saleAmount

                ' Only preauth sale (D) and final sale (E) have codes; any other type sends an
                ' empty field.
                Select Case transactionType
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                        strFields(FLDID_REQPKT_TRANSACTIONTYPE) = "D"
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE
                        strFields(FLDID_REQPKT_TRANSACTIONTYPE) = "E"
                    Case Else
                        strFields(FLDID_REQPKT_TRANSACTIONTYPE) = ""
                End Select

                Select Case transactionMode
                    Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT
                        strFields(FLDID_REQPKT_TRANSACTIONMODE) = "P" 'TM_CUSTPRESENT
                    Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_ELECTRONIC
                        strFields(FLDID_REQPKT_TRANSACTIONMODE) = "E" 'TM_ELECTRONIC
                    Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CAUTHORITY
                        strFields(FLDID_REQPKT_TRANSACTIONMODE) = "C" 'TM_CAUTHORITY
                    Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
                        strFields(FLDID_REQPKT_TRANSACTIONMODE) = "M" 'TM_MAILORDER
                    Case Else
                        strFields(FLDID_REQPKT_TRANSACTIONMODE) = ""
                End Select

                strFields(FLDID_REQPKT_TRACKDATA) = trackData
                ' Identifiers made by PreAuthInfo from a reference start with "RRN:" or "PRN:",
                ' and these are sent without PED authentication data. The length check stops
                ' Substring from throwing on identifiers shorter than four characters.
                If strCardNumber.Length >= 4 AndAlso (strCardNumber.Substring(0, 4) = "RRN:" Or strCardNumber.Substring(0, 4) = "PRN:") Then
                    strFields(FLDID_REQPKT_PEDAUTHENTICATIONDATA) = ""
                Else
                    strFields(FLDID_REQPKT_PEDAUTHENTICATIONDATA) = _session.GetPedAuthenticationData()
                End If

                ' The serial number and PTID come from the session for every request, whatever
                ' kind of identifier is sent.
                strFields(FLDID_REQPKT_SERIALNUMBER) = _session.GetpedSerialNumber()
                strFields(FLDID_REQPKT_PTID) = _session.GetpedPtid()

                If oCSVObj.BuildPacket(strFields, iMaxFields, strOutPayload) <> 0 Then
                    ' iRetVal stays at 1, and PreAuthInfo treats that as a failed build, so
                    ' nothing is sent.
                    m_strErrorMessage = "Failed build preauth info request packet"
                    ' Nothing to do here, fall through and return error
                Else
                    iRetVal = 0
                End If
            End If
        Catch ex As Exception
            m_strErrorMessage = "PRClientPreauthInfo.BuildPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            iRetVal = 1
        End Try
        Return iRetVal

    End Function

    ''' <summary>
    ''' Splits the CSV reply and copies its fields by position into the result fields, returning 0
    ''' on success. Nothing is copied until the field count check passes, so a short reply leaves
    ''' the earlier results unchanged.
    ''' </summary>
    Private Function BreakOutPayLoad(ByVal strPayLoad As String) As Integer

        Dim iRetVal As Integer = 1
        Dim iFldCount As Short
        Dim oCSVObj As CSVRecord
        Dim strFields(0) As String

        Try
            iRetVal = 1
            oCSVObj = New CSVRecord
            If oCSVObj.BreakOutFields(strFields, iFldCount, strPayLoad) <> 0 Then
                m_strErrorMessage = "Error breaking out preauth info response payload packet"
                m_lErrorCode = "Error breaking out preauth info response payload packet"
            ElseIf iFldCount < RSPPKT_FLDCNT Then
                ' For example, a reply with 11 fields stops here, and none of its values reach the
                ' properties.
                m_strErrorMessage = "Invalid number of fields in preauth info response payload packet"
                m_lErrorCode = ERRNO_PRPREAUTHINFO_INVALIDNOFIELDS
            Else
                ' Success
                ' Got preauth info,
                ' Extract totalPreauthamouont
                m_strTotalPreAuthAmount = strFields(RSPPKT_FLDID_TOTALAMT)
                m_strExchangeRate = strFields(RSPPKT_FLDID_EXRATE)
                ' The status is stored by its number without checking the range. For example, "1"
                ' gives PRPREAUTHINFO_DS_NODECISIONHAVERATE.
                m_lDccStatus = TextUtils.ConvertToInt(strFields(RSPPKT_FLDID_DCCSTATUS))

                m_strCurrencyCode = strFields(RSPPKT_FLDID_CURRENCYCODE)
                m_strDccTrailer = strFields(RSPPKT_FLDID_DCCTRAILER)
                m_strDccCurrencyCode = strFields(RSPPKT_FLDID_DCCCURRENCYCODE)
                m_strcurrencyExponent = strFields(RSPPKT_FLDID_CURRENCYEXPONENT)
                m_strdccAmount = strFields(RSPPKT_FLDID_DCCAMOUNT)
                m_strdataEntryMethod = strFields(RSPPKT_FLDID_DATAENTRYMETHOD)
                ' Letters with no case here leave m_lDataEntry at its previous value. This
                ' includes "N", which BuildPayLoad can send in a request.
                Select Case strFields(RSPPKT_FLDID_DATAENTRYMETHOD)
                    Case "K"
                        m_lDataEntry = PRPREAUTHINFO_DATAENTRY.PRPREAUTHINFO_DE_KEYED
                    Case "S"
                        m_lDataEntry = PRPREAUTHINFO_DATAENTRY.PRPREAUTHINFO_DE_SWIPED
                    Case "C"
                        m_lDataEntry = PRPREAUTHINFO_DATAENTRY.PRPREAUTHINFO_DE_TAPPED
                    Case "D"
                        m_lDataEntry = PRPREAUTHINFO_DATAENTRY.PRPREAUTHINFO_DE_DIPPED
                End Select
                m_strcurrencyDescription = strFields(RSPPKT_FLDID_CURRENCYDESCRIPTION)
                m_strDccExtraData = strFields(RSPPKT_FLDID_DCCEXTRADATA)

                ' Compares the field with the string constants "100" to "103". An unmatched or
                ' empty value leaves the previous error, so a fresh instance reads
                ' ConfigurationError.
                Select Case strFields(RSPPKT_FLDID_PREAUTHDCCERROR)
                    Case ConfigurationError
                        m_lpreauthDccError = PRPREAUTHINFO_DCCERROR.ConfigurationError
                    Case DccServerConnectionError
                        m_lpreauthDccError = PRPREAUTHINFO_DCCERROR.DccServerConnectionError
                    Case DccRequestError
                        m_lpreauthDccError = PRPREAUTHINFO_DCCERROR.DccRequestError
                    Case DccNotAvailable
                        m_lpreauthDccError = PRPREAUTHINFO_DCCERROR.DccNotAvailable
                End Select
                ' Success is reported only after every field has been copied from the reply.
                iRetVal = 0
            End If
        Catch ex As Exception
            m_strErrorMessage = "PRClientPreAuthInfo.BreakOutPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            iRetVal = 1
        End Try
        Return iRetVal
    End Function
End Class
