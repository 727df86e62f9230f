Imports Zenvito.Library.Common

''' <summary>
''' Confirms (authorises, declines or cancels) an earlier transaction. Online it sends a confirm
''' packet and reads the reply into oTxInfo; offline it confirms the transaction stored in the
''' offline file. Returns 0 on success and 1 with strErrorMessage and lErrorCode set.
''' </summary>
Friend Class TPRInternalConfirmTransaction

    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer
    Private _session As PRClientSession

    Public Sub New(ByRef session As PRClientSession)
        _session = session
    End Sub

    ''' <summary>
    ''' lConfirmType is a TPrConfirmPacket.PRPACKET_CONFIRMTYPE_* value. bPrivateConfirm sends
    ''' the client's own (private) confirm packet type. strMerchantId and strOwnerClientId, when
    ''' given, go into the header instead of the session's.
    ''' </summary>
    Public Function ConfirmTransaction(ByVal strClientID As String, ByVal lTransRefNo As Integer, ByVal lConfirmType As Integer,
                                       ByVal strAuthCode As String, ByVal bUsingZenvitoReader As Boolean, ByRef oTxInfo As PRClientTransInfo,
                                       ByVal bPrivateConfirm As Boolean, Optional ByVal strMerchantId As String = "",
                                       Optional ByVal strOwnerClientId As String = "", Optional ByVal bFuelTransaction As Boolean = False,
                                       Optional ByVal bCommercialCard As Boolean = False) As Integer
        Dim strPayload As String = ""
        Dim strHeaderPacket As String = ""
        Dim strResponseHeader As String = ""
        Dim strResponsePayload As String = ""

        Try
            If oTxInfo Is Nothing Then oTxInfo = New PRClientTransInfo

            If _session.InOfflineMode() Then
                Return ConfirmOfflineTransaction(strClientID, lTransRefNo, lConfirmType, strAuthCode, oTxInfo, bFuelTransaction)
            End If

            Dim oConfirm As New TPrConfirmPacket(_session)
            With oConfirm
                .lConfirmType = lConfirmType
                .strClientID = strClientID
                .lTransRefNo = lTransRefNo
                .strAuthCode = strAuthCode
                .bUsingZenvitoReader = bUsingZenvitoReader
                .bFuelTransaction = bFuelTransaction
                .bCommercialCard = bCommercialCard
                .oTxInfo = oTxInfo
                If .BuildRequestPacket(strPayload) <> 0 Then
                    m_strErrorMessage = .strErrorMessage
                    m_lErrorCode = .lErrorCode
                    Return 1
                End If
            End With

            Dim lPacketType As TPRHeaderPkt.PRHEADERPKT_PACKETTYPE = If(bPrivateConfirm, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATECONFIRM, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CONFIRMTX)
            Dim oHeader As New TPRHeaderPkt(_session)
            With oHeader
                .lPacketType = lPacketType
                .lPayLoadLength = VB6Wrapper.Len(strPayload)
                .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                .lAttempt = 1
                .lPktErrorCode = 0
                .strClientId = If(strOwnerClientId <> "", strOwnerClientId, _session.GetCurrentClientID())
                .strMerchantId = If(strMerchantId <> "", strMerchantId, _session.GetCurrentMerchantID())
                If .BuildPacket(strHeaderPacket) <> 0 Then
                    m_strErrorMessage = .strErrorMessage
                    m_lErrorCode = .lErrorCode
                    Return 1
                End If
            End With

            If _session.SendAndReceive(lPacketType, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CONFIRMTRANS, strHeaderPacket & strPayload, strResponseHeader, strResponsePayload, False, Nothing) <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                Return 1
            End If
            If oHeader.BreakOutPacket(strResponseHeader) <> 0 Then
                m_strErrorMessage = oHeader.strErrorMessage
                m_lErrorCode = oHeader.lErrorCode
                Return 1
            End If

            Select Case oHeader.lPacketType
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                    If _session.BreakoutErrorMessage(strResponsePayload, m_strErrorMessage) <> 0 Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        m_lErrorCode = oHeader.lPktErrorCode
                    End If
                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    m_strErrorMessage = ERRMSG_GENERAL_TERMINATE
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CONFIRMTX, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATECONFIRM
                    If oConfirm.BreakOutResponsePacket(strResponsePayload) <> 0 Then
                        m_strErrorMessage = oConfirm.strErrorMessage
                        m_lErrorCode = oConfirm.lErrorCode
                    Else
                        Return 0
                    End If
                Case Else
                    m_strErrorMessage = ERRMSG_GENERAL_GOTUNEXPECTEDPKT
                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
            End Select

        Catch ex As Exception
            m_strErrorMessage = "TPRInternalConfirmTransaction.ConfirmTransaction() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        End Try

        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        Return 1
    End Function

    Private Function ConfirmOfflineTransaction(ByVal strClientID As String, ByVal lTransRefNo As Integer, ByVal lConfirmType As Integer,
                                               ByVal strAuthCode As String, ByRef oTxInfo As PRClientTransInfo, ByVal bFuelTransaction As Boolean) As Integer
        Dim oOffline As New TPROfflineTransaction(_session)
        Dim oExtraInfo As New TPRExtraPacketData
        Dim lRequestType As TPROfflineTransaction.TRANSACTION_REQUESTTYPE

        Select Case lConfirmType
            Case TPrConfirmPacket.PRPACKET_CONFIRMTYPE_AUTHORISE
                lRequestType = TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMAUTHORISE
            Case TPrConfirmPacket.PRPACKET_CONFIRMTYPE_DECLINE
                lRequestType = TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMDECLINE
            Case Else
                lRequestType = TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMCANCEL
        End Select

        oExtraInfo.strClientID = strClientID
        oExtraInfo.bFuelTransaction = bFuelTransaction
        oTxInfo.lTransRefNo = lTransRefNo
        oTxInfo.strAuthCode = strAuthCode

        If oOffline.ProcessRequest(lRequestType, oTxInfo, oExtraInfo) <> 0 Then
            m_strErrorMessage = oOffline.strErrorMessage
            m_lErrorCode = oOffline.lErrorCode
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            Return 1
        End If
        Return 0
    End Function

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

End Class
