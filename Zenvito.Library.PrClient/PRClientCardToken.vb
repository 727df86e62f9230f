' Sends a card token request to PayRouter over an existing PRClientSession and stores the token
' that comes back. TokenAction checks the session state, then has BuildPayload turn the card
' number, expiry date and action into a CSV record. The number of fields in that record depends on
' the session's protocol version. The record is wrapped in a card token header packet and sent in
' one exchange, and the reply header's type decides the outcome. A card token reply goes to
' BreakOutPayLoad, which keeps the raw payload as the token. Session must be assigned before
' calling, and results are read afterward from strToken, lErrorCode and strErrorMessage.
Imports Zenvito.Library.Common

Public Class PRClientCardToken
    ''' <summary>
    ''' Holds the last failure's message. Whichever step fails sets it, and a later successful call
    ''' does not clear it.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    ''' <summary>
    ''' Holds the token from the last successful card token reply and stays unchanged when a request
    ''' fails.
    ''' </summary>
    Private m_strToken As String = ""
    Private m_lErrorCode As Integer = 0
    Private _session As PRClientSession

    ''' <summary>
    ''' Gives the number of CSV fields in a request at each protocol level. BuildPayload sizes its
    ''' array from these values, so each one must exceed the highest field index filled at that
    ''' level (2, 5 and 8).
    ''' </summary>
    Private Enum CardtokenRequestFieldCount
        FieldCount_v36 = 3
        FieldCount_v57 = 6
        FieldCount_v84 = 9
    End Enum

    ''' <summary>
    ''' Is the action a caller asks for. BuildPayload maps values 0 to 3 to the one-letter action
    ''' codes below.
    ''' </summary>
    Public Enum PRCARDTOKEN_ACTION
        PRCARDTOKEN_ACT_ADDNEWCARD = 0
        PRCARDTOKEN_ACT_DELETECARD
        PRCARDTOKEN_ACT_LOOKUPCARD
        PRCARDTOKEN_ACT_GETMIDDLEDIGITS
        ' Aliases of 028
        PRCARDTOKEN_ACTION_GET = PRCARDTOKEN_ACT_ADDNEWCARD
        PRCARDTOKEN_ACTION_RETURN = PRCARDTOKEN_ACT_DELETECARD
        ' no action of their own on the wire
        PRCARDTOKEN_ACTION_NONE = 4
        PRCARDTOKEN_ACTION_CVV = 5
    End Enum


    Private Const FLDCNT_REQ As Integer = 3

    Private Const FLDCNT_RSP As Integer = 1


    ''' <summary>
    ''' Gives each request field's position in the CSV record. Indices 0 to 2 exist at every
    ''' protocol level, 3 to 5 from v5.7, and 6 to 8 from v8.4.
    ''' </summary>
    Private Const FLD_REQ_CARDNUMBER As Integer = 0
    Private Const FLD_REQ_EXPIRYDATE As Integer = 1
    Private Const FLD_REQ_ACTION As Integer = 2
    Private Const FLD_REQ_TLVDATA As Integer = 3
    Private Const FLD_REQ_SERIALNUMBER As Integer = 4
    Private Const FLD_REQ_PTID As Integer = 5
    Private Const FLD_REQ_DATAENTRYMETHOD As Integer = 6
    Private Const FLD_REQ_UNIQUECLIENTREFERENCE As Integer = 7
    Private Const FLD_REQ_TRANSACTIONFEATURES As Integer = 8
    Private Const FLD_RSP_TOKEN As Integer = 0

    ''' <summary>
    ''' Single-letter codes written into the request's action field.
    ''' </summary>
    Private Const ACT_ADDNEWCARD As String = "A"
    Private Const ACT_DELETECARD As String = "D"
    Private Const ACT_LOOKUPCARD As String = "L"
    Private Const ACT_GETMIDDLEDIGITS As String = "R"

#Region "IMPLEMENT"

    ''' <summary>
    ''' Returns 0 when a card token reply was parsed into strToken and 1 otherwise; on 1 the cause
    ''' is in lErrorCode and strErrorMessage. dataEntryMethod and uniqueClientReference are sent
    ''' only at protocol v8.4 and above.
    ''' </summary>
    Public Function TokenAction(ByVal strCardNumber As String, ByVal strExpiryDate As String,
                                ByVal lAction As PRCARDTOKEN_ACTION,
                                Optional ByVal dataEntryMethod As PRClientTransInfo.PRTRANSINFO_DATAENTRY = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED,
                                Optional ByVal uniqueClientReference As String = "0") As Long
        Try
            Dim oTPRHeaderPkt As TPRHeaderPkt
            Dim strHeaderPkt As String
            Dim strPayLoad As String
            Dim strRspPayload As String
            Dim strRspHeaderPkt As String

            strHeaderPkt = ""
            strPayLoad = ""
            strRspPayload = ""
            strRspHeaderPkt = ""


            ' Assume failure; only the card token branch below can replace this value, with
            ' BreakOutPayLoad's result.
            TokenAction = 1
            oTPRHeaderPkt = New TPRHeaderPkt(_session)

            ' The checks run in this order so that the first unmet precondition is the one
            ' reported: no session, not logged in, broken connection, then offline. Nothing is
            ' sent while any of them fails.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.InOfflineMode() Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
            Else
                If BuildPayload(strPayLoad, strCardNumber, strExpiryDate, lAction, dataEntryMethod, uniqueClientReference) = 0 Then
                    oTPRHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDTOKEN
                    ' The header carries the payload length, taken from the payload string built
                    ' just above.
                    oTPRHeaderPkt.lPayLoadLength = VB6Wrapper.Len(strPayLoad)
                    oTPRHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    oTPRHeaderPkt.lAttempt = 1
                    oTPRHeaderPkt.lPktErrorCode = 0
                    ' Client and merchant identities come from the session's current login, not
                    ' from the caller.
                    oTPRHeaderPkt.strClientId = _session.GetCurrentClientID
                    oTPRHeaderPkt.strMerchantId = _session.GetCurrentMerchantID

                    If oTPRHeaderPkt.BuildPacket(strHeaderPkt, False) <> 0 Then
                        m_strErrorMessage = oTPRHeaderPkt.strErrorMessage
                        m_lErrorCode = oTPRHeaderPkt.lErrorCode
                    Else
                        ' Header and payload go out as one string, and the reply comes back as
                        ' separate header and payload strings.
                        If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDTOKEN,
                                                         TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDTOKEN,
                                                         strHeaderPkt + strPayLoad,
                                                         strRspHeaderPkt,
                                                         strRspPayload,
                                                         False,
                                                         Nothing) <> 0 Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode
                        Else
                            ' Parsing the reply header into the same packet object is what the
                            ' Select below reads its packet type from.
                            If oTPRHeaderPkt.BreakOutPacket(strRspHeaderPkt) <> 0 Then
                                m_strErrorMessage = oTPRHeaderPkt.strErrorMessage
                                m_lErrorCode = oTPRHeaderPkt.lErrorCode
                            Else
                                Select Case oTPRHeaderPkt.lPacketType
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                        ' The server's error text is read into m_strErrorMessage.
                                        ' The code then comes from the reply header, unless that
                                        ' read fails and the session's error is used instead.
                                        If _session.BreakoutErrorMessage(strRspPayload, m_strErrorMessage) <> 0 Then
                                            m_strErrorMessage = _session.strErrorMessage
                                            m_lErrorCode = _session.lErrorCode
                                        Else
                                            m_lErrorCode = oTPRHeaderPkt.lPktErrorCode
                                        End If
                                        ' The stored code and message pass through the session's
                                        ' PayRouter error filter before callers see them.
                                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                        m_strErrorMessage = "Connection to PayRouter closed"
                                        m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDTOKEN
                                        TokenAction = BreakOutPayLoad(strRspPayload)

                                    Case Else
                                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                                        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                End Select
                            End If
                        End If
                    End If

                    ' Only failures after a payload was built are logged here. A BuildPayload
                    ' failure leaves its error in the fields without reaching this log call.
                    If TokenAction = 1 Then
                        ' Error code is contained in m_strErrorMessage
                        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception is logged and turned into a trapped-error result of 1, so callers get
            ' a return code rather than a thrown exception.
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
            m_strErrorMessage = "PRClientCardToken.TokenAction() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TokenAction = 1
        End Try
    End Function

    ''' <summary>
    ''' Fills strPayLoad with the CSV request and returns 0, or returns 1 with the error fields set.
    ''' For example, at v5.7 the record has six fields: card number, expiry, action letter,
    ''' cardholder TLV data, PED serial number and PED PTID.
    ''' </summary>
    Private Function BuildPayload(ByRef strPayLoad As String,
                                  ByVal strCardNumber As String, ByVal strExpiryDate As String,
                                  ByVal lAction As PRCARDTOKEN_ACTION,
                                  ByVal dataEntryMethod As PRClientTransInfo.PRTRANSINFO_DATAENTRY,
                                  ByVal uniqueClientReference As String) As Long
        Try
            Dim strFieldList() As String
            Dim oCSVRecord As CSVRecord
            Dim numberOfFields As Integer = 0
            BuildPayload = 1
            strPayLoad = ""

            oCSVRecord = New CSVRecord()

            'Select the correct field count according to the protocol 
            If _session.Parameters().lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_4 Then
                numberOfFields = CardtokenRequestFieldCount.FieldCount_v84

            ElseIf _session.Parameters().lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_7 Then
                numberOfFields = CardtokenRequestFieldCount.FieldCount_v57

            Else
                numberOfFields = CardtokenRequestFieldCount.FieldCount_v36
            End If

            ' ReDim to count minus one gives exactly numberOfFields slots, for example indices 0
            ' to 8 for the nine v8.4 fields.
            ReDim strFieldList(numberOfFields - 1)
            strFieldList(FLD_REQ_CARDNUMBER) = strCardNumber
            strFieldList(FLD_REQ_EXPIRYDATE) = strExpiryDate

            ' GET and RETURN share values with add and delete, so they send A and D. NONE and CVV
            ' match no case and leave the action field unassigned.
            Select Case lAction
                Case PRCARDTOKEN_ACTION.PRCARDTOKEN_ACT_ADDNEWCARD
                    strFieldList(FLD_REQ_ACTION) = ACT_ADDNEWCARD
                Case PRCARDTOKEN_ACTION.PRCARDTOKEN_ACT_DELETECARD
                    strFieldList(FLD_REQ_ACTION) = ACT_DELETECARD
                Case PRCARDTOKEN_ACTION.PRCARDTOKEN_ACT_LOOKUPCARD
                    strFieldList(FLD_REQ_ACTION) = ACT_LOOKUPCARD
                Case PRCARDTOKEN_ACTION.PRCARDTOKEN_ACT_GETMIDDLEDIGITS
                    strFieldList(FLD_REQ_ACTION) = ACT_GETMIDDLEDIGITS
            End Select

            If _session.Parameters().lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_7 Then
                strFieldList(FLD_REQ_TLVDATA) = _session.GetCardHolderTlvData
                strFieldList(FLD_REQ_SERIALNUMBER) = _session.GetpedSerialNumber
                strFieldList(FLD_REQ_PTID) = _session.GetpedPtid

            End If

            If _session.Parameters().lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_4 Then
                ' The enum is sent as its integer value in text; for example, a member with value
                ' 1 becomes "1".
                strFieldList(FLD_REQ_DATAENTRYMETHOD) = CStr(CInt(dataEntryMethod))
                strFieldList(FLD_REQ_UNIQUECLIENTREFERENCE) = uniqueClientReference
                ' Transaction features are always sent as "0".
                strFieldList(FLD_REQ_TRANSACTIONFEATURES) = "0"
            End If

            ' CSVRecord is given the field count explicitly, and it equals the array length set
            ' above.
            If oCSVRecord.BuildPacket(strFieldList,
                                      numberOfFields,
                                      strPayLoad) <> 0 Then
                m_lErrorCode = ERRNO_CARDTOKEN_BUILDPAYLOAD
                m_strErrorMessage = "Failed building card token payload"

            Else
                BuildPayload = 0
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientCardToken.BuildPayload() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPayload = 1
        End Try
    End Function


    ''' <summary>
    ''' The reply carries the token as its whole payload, so no CSV split is done. An empty payload
    ''' is the only rejected case and is reported as too few fields.
    ''' </summary>
    Private Function BreakOutPayLoad(ByVal strPayLoad As String) As Long

        Try
            BreakOutPayLoad = 1

            If VB6Wrapper.Len(strPayLoad) = 0 Then
                m_lErrorCode = ERRNO_CARDTOKEN_TOOFEWFIELDS
                m_strErrorMessage = "Too few fields in card token payload response"

            Else
                m_strToken = strPayLoad
                BreakOutPayLoad = 0
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientCardToken.BreakOutPayload() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPayLoad = 1
        End Try
    End Function

#End Region

#Region "PROPERTIES"
    Public ReadOnly Property strErrorMessage As String
        Get
            Return m_strErrorMessage
        End Get

    End Property


    Public ReadOnly Property lErrorCode As Integer
        Get
            Return m_lErrorCode
        End Get

    End Property


    ''' <summary>
    ''' Meaningful only after TokenAction returned 0; otherwise it still holds the previous token or
    ''' an empty string.
    ''' </summary>
    Public ReadOnly Property strToken As String
        Get
            Return m_strToken
        End Get

    End Property

    ''' <summary>
    ''' Must be set to a session before TokenAction is called; while it is Nothing, TokenAction
    ''' returns 1.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property

#End Region
End Class
