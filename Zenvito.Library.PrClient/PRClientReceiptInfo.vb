' Requests receipt details for an earlier transaction from PayRouter. ReceiptInfo checks the
' session and has BuildPacket encode a CSVRecord payload whose field count grows with the
' session's protocol version. It sends that payload under a receipt info header and decodes the
' reply into the caller's PRClientTransInfo. Results follow the 0 success, 1 failure convention,
' with the reason kept in the fields read through strErrorMessage and lErrorCode. The
' parameterless constructor leaves the session Nothing, so Session must be set before ReceiptInfo
' is called.
Option Explicit On
Option Strict On


Imports Zenvito.Library.Communications
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationLog

Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Communications.TPayRouterComms



Public Class PRClientReceiptInfo

    ' Error handling
    Private m_strErrorMessage As String = ""
    ''' <summary>
    ''' Code of the last failure, paired with m_strErrorMessage; neither is cleared by a successful
    ''' call.
    ''' </summary>
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Card classes held through lCardClass.
    ''' </summary>
    Public Enum PRRECEIPTINFO_CARDCLASS
        PRRECEIPTINFO_CC_CREDITDEBIT = 0
        PRRECEIPTINFO_CC_FUELTRANSACTIONS = 1
    End Enum

    Private m_lCardClass As PRRECEIPTINFO_CARDCLASS
    ''' <summary>
    ''' Assigned only through Session; while it is Nothing, ReceiptInfo fails with the not-created
    ''' error.
    ''' </summary>
    Private _session As PRClientSession

    ' Following are fields we send to PayRouter on a receiptinfo request
    Private Const FLDCNT_REQ As Short = 2
    ''' <summary>
    ''' Positions in the request payload array, and the protocol version decides how many leading
    ''' positions are sent. BuildPacket writes positions 0, 1 and 3 to 6, leaving position 2 as
    ''' allocated.
    ''' </summary>
    Private Const FLDID_REQ_CLIENTNAME As Short = 0
    Private Const FLDID_REQ_TRANSREFNO As Short = 1
    Private Const FLDID_REQ_CARDCLASS As Short = 2
    Private Const FLDID_REQ_UNIQUECLIENTREFERENCE As Short = 3
    Private Const FLDID_REQ_MERCHANTREFERENCENUMBER As Short = 4
    Private Const FLDID_REQ_TRANSPRN As Short = 5
    Private Const FLDID_REQ_TRANSACTIONUNIQUEID As Short = 6
    ''' <summary>
    ''' Fields sent per protocol level: 3 below 5.4, then 4, 5, 6 and 7 from 5.4, 5.6, 7.5 and 8.2
    ''' respectively.
    ''' </summary>
    Private Enum RequestFieldCount
        FieldCount_v36 = 3
        FieldCount_v54 = 4
        FieldCount_v56 = 5
        FieldCount_v75 = 6
        FieldCount_v82 = 7
    End Enum

    Sub New()
    End Sub

    ''' <summary>
    ''' Returns 0 when a receipt info reply was decoded into oTxInfo, and 1 otherwise. oTxInfo
    ''' supplies TransPRN and TransactionUniqueId for the request and also receives the decoded
    ''' reply. A Nothing oTxInfo therefore ends in the trapped-error path. strClientSequenceNumber
    ''' is sent as the unique client reference.
    ''' </summary>
    Public Function ReceiptInfo(strClientName As String, lTransRefNo As Integer, strClientSequenceNumber As String, ByRef oTxInfo As PRClientTransInfo, Optional merchantReferenceNumber As Long = 0) As Integer
        Dim nError As Integer
        Dim oPktHdr As TPRHeaderPkt
        Dim strHeader As String = ""
        Dim strBody As String = ""
        Dim strPayload As String = ""
        Dim strPacket As String = ""

        Try
            nError = 1
            oPktHdr = New TPRHeaderPkt(_session)
            Dim oPayLoad As TPRPayLoadPacket = New TPRPayLoadPacket(_session)

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

            ElseIf Not _session.IsClientLoggedIn() Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

            ' Is PayRouter in offline mode ?
            ElseIf _session.InOfflineMode Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

            ' Build the receipt info request payload
            ElseIf BuildPacket(strClientName, lTransRefNo, strClientSequenceNumber, merchantReferenceNumber, oTxInfo.TransPRN, oTxInfo.TransactionUniqueId, strPayload) <> 0 Then
                m_strErrorMessage = oPayLoad.strErrorMessage
                m_lErrorCode = oPayLoad.lErrorCode

            Else
                ' Send a receiptinfo packet to Payrouter
                oPktHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_RECEIPTINFO
                ' The header records the payload's character length, which differs by protocol
                ' version because the field count does.
                oPktHdr.lPayLoadLength = Len(strPayload)
                oPktHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                oPktHdr.lAttempt = 1
                oPktHdr.lPktErrorCode = 0
                oPktHdr.strClientId = _session.GetCurrentClientID
                oPktHdr.strMerchantId = _session.GetCurrentMerchantID

                If oPktHdr.BuildPacket(strHeader) <> 0 Then
                    m_strErrorMessage = oPktHdr.strErrorMessage
                    m_lErrorCode = oPktHdr.lErrorCode
                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_RECEIPTINFO, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_RECEIPTINFO, strHeader & strPayload, strBody, strPacket) <> 0 Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                ' Break out the response packet
                ElseIf oPktHdr.BreakOutPacket(strBody) <> 0 Then
                    m_strErrorMessage = oPktHdr.strErrorMessage
                    m_lErrorCode = oPktHdr.lErrorCode

                Else
                    ' The reply header's type selects the branch: server error packet, terminate
                    ' notice, matching receipt info reply, or an unexpected packet.
                    Select Case oPktHdr.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            ' The payload's error text is used when it parses, otherwise the
                            ' session's error. The result is then mapped through
                            ' FilterPayRouterError into this object's fields.
                            If _session.BreakoutErrorMessage(strPacket, m_strErrorMessage) <> 0 Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                m_lErrorCode = oPktHdr.lPktErrorCode
                            End If
                            _session.FilterPayRouterError(lErrorCode:=m_lErrorCode, strErrorMessage:=m_strErrorMessage, Me.m_lErrorCode, Me.m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_RECEIPTINFO
                            ' Break out the receipt information response
                            If oPayLoad.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOAD_PT_RI, oTxInfo, strPacket) <> 0 Then
                                m_strErrorMessage = oPayLoad.strErrorMessage
                                m_lErrorCode = oPayLoad.lErrorCode
                            Else
                                ' A receipt-info-error response still returns 0. Its server code
                                ' in strAuthCode is replaced by the filtered client code, so
                                ' callers must read lResponseCode to see the rejection.
                                If oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_RECEIPTINFOERROR Then
                                    Dim lPrErrorCode As Integer
                                    Dim strPrErrorMsg As String = oTxInfo.strMessage
                                    _session.FilterPayRouterError(TextUtils.ConvertToInt(oTxInfo.strAuthCode), oTxInfo.strMessage, lPrErrorCode, strPrErrorMsg)
                                    oTxInfo.strAuthCode = CStr(lPrErrorCode)
                                End If

                                ' We have received OK from PayRouter
                                nError = 0
                            End If

                        Case Else
                            ' I do not understand the reply
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            ' Log an error return
            If nError = 1 Then TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        Catch ex As Exception
            m_strErrorMessage = "PRClientReceiptInfo.ReceiptInfo() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            nError = 1
        End Try

        Return nError
    End Function


    ''' <summary>
    ''' Builds the request payload into strOutPayload. Example: at protocol 5.6, nFieldCount is 5
    ''' and the array holds indices 0 to 5. Client name, transaction reference, unique reference and
    ''' merchant reference fill 0, 1, 3 and 4, and the encoder receives the count 5.
    ''' </summary>
    Private Function BuildPacket(strClientName As String, lTransRefNo As Integer, strUniqueClientReference As String, merchantReferenceNumber As Long, transPRN As String, transactionUniqueId As String, ByRef strOutPayload As String) As Integer
        Dim nError As Integer
        Dim oPayLoad As CSVRecord
        Dim nFieldCount As Integer = 0
        Dim strPayloadFields(-1) As String

        Try
            nError = 1
            oPayLoad = New CSVRecord
            ' The number of fields we use varies according to the protocol version

            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_2 Then
                nFieldCount = RequestFieldCount.FieldCount_v82
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_5 Then
                nFieldCount = RequestFieldCount.FieldCount_v75
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                nFieldCount = RequestFieldCount.FieldCount_v56
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_4 Then
                nFieldCount = RequestFieldCount.FieldCount_v54
            Else
                nFieldCount = RequestFieldCount.FieldCount_v36
            End If

            ' ReDim to upper bound nFieldCount gives nFieldCount + 1 slots, each Nothing until
            ' filled.
            ReDim strPayloadFields(nFieldCount)

            ' Build fields array
            strPayloadFields(FLDID_REQ_CLIENTNAME) = strClientName
            strPayloadFields(FLDID_REQ_TRANSREFNO) = CStr(lTransRefNo)

            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_4 Then
                strPayloadFields(FLDID_REQ_UNIQUECLIENTREFERENCE) = strUniqueClientReference
            End If

            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                ' Zero or a negative number means no merchant reference and sends an empty field.
                If merchantReferenceNumber > 0 Then
                    strPayloadFields(FLDID_REQ_MERCHANTREFERENCENUMBER) = CStr(merchantReferenceNumber)
                Else
                    strPayloadFields(FLDID_REQ_MERCHANTREFERENCENUMBER) = ""
                End If
            End If

            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_5 Then
                ' An empty or Nothing PRN is sent as an empty field rather than left unset.
                If Not String.IsNullOrEmpty(transPRN) Then
                    strPayloadFields(FLDID_REQ_TRANSPRN) = transPRN
                Else
                    strPayloadFields(FLDID_REQ_TRANSPRN) = ""
                End If
            End If

            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_2 Then
                If Not String.IsNullOrEmpty(transactionUniqueId) Then
                    strPayloadFields(FLDID_REQ_TRANSACTIONUNIQUEID) = transactionUniqueId
                Else
                    strPayloadFields(FLDID_REQ_TRANSACTIONUNIQUEID) = ""
                End If
            End If

            strOutPayload = ""
            ' Build the payload
            oPayLoad.BuildPacket(strPayloadFields, nFieldCount, strOutPayload)

            nError = 0
        Catch ex As Exception
            m_strErrorMessage = "PRClientReceiptInfo.BuildPayload() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            nError = 1
        End Try
        Return nError
    End Function

    Public Property strErrorMessage() As String
        Get
            ' The getter passes the stored message through ObscureData.ObscureNumericStrings; the
            ' raw text stays in the field.
            strErrorMessage = ObscureData.ObscureNumericStrings(m_strErrorMessage, 13, 6, 4)
        End Get
        Set(value As String)
            m_strErrorMessage = value
        End Set
    End Property

    Public Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
        Set(value As Integer)
            m_lErrorCode = value
        End Set
    End Property

    Public Property lCardClass() As PRRECEIPTINFO_CARDCLASS
        Get
            lCardClass = m_lCardClass
        End Get
        Set(value As PRRECEIPTINFO_CARDCLASS)
            m_lCardClass = value
        End Set
    End Property

    Public Property Session As PRClientSession
        Get
            Session = _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property

End Class
