''' <summary>
''' Asks the server to archive stored transactions. The caller chooses a batch scope and a number of
''' days, and can limit the request to the fuel card class. ArchiveTransactions checks session,
''' login, connection and offline state in turn, then writes a short comma-separated payload. It
''' puts a header in front and sends both through the session. Only a reply header of the archive
''' type counts as success, and that reply's payload is not read. The method returns 0 or 1 and
''' leaves the failure reason in strErrorMessage and lErrorCode.
''' </summary>
Public Class PRClientArchive

    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer
    Private _session As PRClientSession

#Region "Batch Mode Constants"

    ''' <summary>
    ''' ArchiveTransactions maps the batch-mode enum to these letters. Enum values 0 and 1 map to A
    ''' and M, and anything else maps to O.
    ''' </summary>
    Private Const BM_ALLTRANSACTIONS As String = "A"
    Private Const BM_MERCHTRANSACTIONS As String = "M"
    Private Const BM_CLIENTMERCHTRANS As String = "O"

#End Region

#Region "Card Class Constants"

    ''' <summary>
    ''' Fuel is the only card class with a letter. Credit/debit sends an empty third field.
    ''' </summary>
    Private Const CC_FUELTRANSACTION As String = "P"

#End Region

    Public Enum PRARCHIVE_BATCHMODE
        PRARCHIVE_BM_ALLTRANSACTIONS = 0
        PRARCHIVE_BM_MERCHRANSACTIONS = 1
        PRARCHIVE_BM_CLIENTMERCHTRANSACTIONS = 2
    End Enum

    Public Enum PRARCHIVE_CARDCLASS
        PRARCHIVE_CC_CREDTIDEBIT = 0
        PRARCHIVE_CC_FUELTRANSACTION = 1
    End Enum

    Public Sub New()
        MyBase.New()
        m_strErrorMessage = ""
    End Sub

    ''' <summary>
    ''' lArchiveDays is sent as its decimal text with no range check, so zero or negative values
    ''' pass through unchanged.
    ''' </summary>
    Public Function ArchiveTransactions(ByVal lBatchMode As PRARCHIVE_BATCHMODE, ByVal lArchiveDays As Integer, ByVal lCardClass As PRARCHIVE_CARDCLASS) As Integer
        Try
            Dim lReturnValue As Integer = 1
            Dim strPacket As String = ""
            Dim strPayload As String = ""
            Dim strReturnedPacket As String = ""
            Dim strReturnedPayload As String = ""

            Dim oHdrPrc As New TPRHeaderPkt(_session)

            ' A missing session returns 1 before anything is sent.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

            ElseIf _session.IsClientLoggedIn = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

            ElseIf _session.IsConnectionIntact("") = 0 Then
                If _session.InOfflineMode Then
                    m_strErrorMessage = "Offline mode not supported for this request type"
                    m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

                Else
                    ' Case Else catches CLIENTMERCHTRANSACTIONS and also any other integer cast to
                    ' the enum.
                    Select Case lBatchMode
                        Case PRARCHIVE_BATCHMODE.PRARCHIVE_BM_ALLTRANSACTIONS
                            strPayload = BM_ALLTRANSACTIONS
                        Case PRARCHIVE_BATCHMODE.PRARCHIVE_BM_MERCHRANSACTIONS
                            strPayload = BM_MERCHTRANSACTIONS
                        Case Else
                            strPayload = BM_CLIENTMERCHTRANS
                    End Select
                    ' Example: merchant mode, 30 days and fuel give "M,30,P". All transactions, 7
                    ' days and credit/debit give "A,7," with a trailing comma for the empty card
                    ' class.
                    strPayload &= "," & lArchiveDays & "," & VB6Wrapper.Iif((lCardClass = PRARCHIVE_CARDCLASS.PRARCHIVE_CC_FUELTRANSACTION), CC_FUELTRANSACTION, "")
                    oHdrPrc.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ARCHIVE
                    ' The length is taken after the payload is complete, since header and payload
                    ' are sent as one string.
                    oHdrPrc.lPayLoadLength = VB6Wrapper.Len(strPayload)
                    oHdrPrc.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    oHdrPrc.lAttempt = 1
                    oHdrPrc.lPktErrorCode = 0
                    oHdrPrc.strClientId = _session.GetCurrentClientID
                    oHdrPrc.strMerchantId = _session.GetCurrentMerchantID

                    If oHdrPrc.BuildPacket(strPacket, False) <> 0 Then
                        m_strErrorMessage = oHdrPrc.strErrorMessage
                        m_lErrorCode = oHdrPrc.lErrorCode

                    Else
                        ' Sends with the ARCHIVE timeout class. The reply header and reply payload
                        ' come back separately.
                        If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ARCHIVE, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_ARCHIVE, _
                            strPacket & strPayload, strReturnedPacket, strReturnedPayload, False, Nothing) <> 0 Then

                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode

                        Else
                            ' Parses the reply header into oHdrPrc, so lPacketType now describes
                            ' the reply rather than the request.
                            If oHdrPrc.BreakOutPacket(strReturnedPacket) <> 0 Then
                                m_strErrorMessage = oHdrPrc.strErrorMessage
                                m_lErrorCode = oHdrPrc.lErrorCode

                            Else
                                Select Case oHdrPrc.lPacketType
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                        'Got error packet from PayRouter
                                        If (_session.BreakoutErrorMessage(strReturnedPayload, m_strErrorMessage) <> 0) Then
                                            ' If the error payload cannot be parsed, the session's
                                            ' parse error replaces the server's message.
                                            m_strErrorMessage = _session.strErrorMessage
                                            m_lErrorCode = _session.lErrorCode
                                        Else
                                            ' The text came from the error payload; the numeric
                                            ' code comes from the reply header.
                                            m_lErrorCode = oHdrPrc.lPktErrorCode
                                        End If

                                        'Filter the error, replacing the generic message with a more informative one
                                        '(if applicable). Read-only filtered message goes to merchant
                                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                        'Got terminate packet from PayRouter. Client needs to logon again
                                        m_strErrorMessage = "Connection to PayRouter closed"
                                        ' A terminate packet leaves lReturnValue at 1.
                                        m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                    ' Success depends only on the reply type. The archive reply
                                    ' payload is never examined.
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ARCHIVE
                                        'Expected packet
                                        lReturnValue = 0

                                    Case Else
                                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                                        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                End Select
                            End If
                        End If
                    End If

                    ' Logging happens only on the online path. The precondition failures, a broken
                    ' connection and exceptions return 1 without being logged here.
                    If lReturnValue = 1 Then
                        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                    End If
                End If

            Else
                'Connection no longer intact
                m_strErrorMessage = _session.strErrorMessage
                ' The connection check failed, so the session's own error is passed through.
                m_lErrorCode = _session.lErrorCode
            End If

            Return lReturnValue
        Catch ex As Exception
            ' Exceptions are not rethrown. They become a return of 1 with the trapped-error code.
            m_strErrorMessage = "PRClientArchive.ArchiveTransactions() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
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

    ''' <summary>
    ''' Assign this before ArchiveTransactions, which otherwise returns 1.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property
End Class
