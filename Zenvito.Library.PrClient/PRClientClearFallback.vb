''' <summary>
''' Sends a clear-fallback request to PayRouter. Session must be set before ClearFallback is called.
''' The outcome is reported through strErrorMessage and lErrorCode.
''' </summary>
Public Class PRClientClearFallback

    '--- Locals
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer
    Private _session As PRClientSession

    ''' <summary>
    ''' Main function to send a clear fallback request to PayRouter
    ''' </summary>
    ''' <returns>0 or PR_SUCCESS on success, otherwise an error number</returns>
    Public Function ClearFallback() As Integer
        ' Returns 1 on failure and PR_SUCCESS otherwise.
        Dim returnValue As Integer

        Dim strTmpPkt As String = ""
        Dim strTmpPayload As String = ""
        Dim strRetPkt As String = ""
        Dim strRetPayload As String = ""

        Try
            '--- presume failure
            returnValue = 1

            '--- create TPRHeaderPkt object for rest of function
            Dim objHeaderPkt As New TPRHeaderPkt(_session)

            '--- check if we haven't created our communications object yet
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = PayRouter.PR_ERROR_NOINIT
                GoTo Cleanup
            ElseIf _session.IsClientLoggedIn() = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = PayRouter.PR_ERROR_NOTLOGGEDIN
                GoTo Cleanup
            ElseIf _session.IsConnectionIntact("") <> PayRouter.PR_SUCCESS Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                GoTo Cleanup
            Else
                '--- build the payload for the START_FALLBACK packet
                If BuildPacket(strTmpPayload) <> PayRouter.PR_SUCCESS Then
                    GoTo Cleanup
                End If

                '--- now build our fallback request packet header
                objHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK
                ' The length is taken after BuildPacket has filled the payload, so the header
                ' describes the payload it precedes.
                objHeaderPkt.lPayLoadLength = Len(strTmpPayload)
                objHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                objHeaderPkt.lAttempt = 1
                objHeaderPkt.lPktErrorCode = 0
                objHeaderPkt.strClientId = _session.GetCurrentClientID()
                objHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                '--- now build the header packet
                If objHeaderPkt.BuildPacket(strTmpPkt, False) <> 0 Then
                    m_strErrorMessage = objHeaderPkt.strErrorMessage
                    m_lErrorCode = objHeaderPkt.lErrorCode
                    GoTo Cleanup
                End If

                '--- everything is in place, so send the packet to PayRouter for processing
                Dim objTransInfo As PRClientTransInfo = Nothing
                ' The flag argument is True only in offline mode or with internal Smart Manager
                ' comms, and False otherwise.
                If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK, _
                                          TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, _
                                          strTmpPkt + strTmpPayload, strRetPkt, strRetPayload,
                                   Iif(_session.InOfflineMode() Or _session.Parameters.bInternalSmartManagerComms, True, False), objTransInfo) <> 0 Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode
                    GoTo Cleanup
                End If

                '--- check for intact response packet header
                If objHeaderPkt.BreakOutPacket(strRetPkt) <> 0 Then
                    m_strErrorMessage = objHeaderPkt.strErrorMessage
                    m_lErrorCode = objHeaderPkt.lErrorCode
                    GoTo Cleanup
                End If

                '--- deal with any error packets returned from PayRouter
                Select Case objHeaderPkt.lPacketType
                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                        '--- an error occured at the Payrouter
                        If _session.BreakoutErrorMessage(strRetPayload, m_strErrorMessage) <> 0 Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode
                        Else
                            m_lErrorCode = objHeaderPkt.lPktErrorCode
                        End If
                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                        GoTo Cleanup

                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                        '--- payrouter wants to kill connection
                        m_strErrorMessage = "Connection to PayRouter closed"
                        m_lErrorCode = PayRouter.PR_ERROR_CONNCLOSE
                        GoTo Cleanup

                    ' An SMFALLBACK reply is the expected answer. Its payload is not read, and
                    ' execution falls through to success.
                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK

                    Case Else
                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                        m_lErrorCode = PayRouter.PR_ERROR_INVALIDPACKET
                        GoTo Cleanup
                End Select
            End If

            '--- success
            returnValue = PayRouter.PR_SUCCESS

Cleanup:
            ' Exceptions skip this log. They are reported only through strErrorMessage and
            ' lErrorCode, with code 30000.
            If returnValue = 1 Then TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        Catch excep As Exception

            m_strErrorMessage = "PRClienClearFallback() Failed - " & excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            returnValue = 1

        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Builds the data packet 
    ''' </summary>
    ''' <param name="strPacket">The output payload packet</param>
    ''' <returns>0 on success, otherwise an error number</returns>
    Private Function BuildPacket(ByRef strPacket As String) As Integer
        ' The payload carries only the clear-fallback flag and an empty PRClientTransInfo.
        Dim returnValue As Integer

        Try
            '--- presume failure
            returnValue = 1

            '--- create packet objects for rest of function
            Dim objPayloadPacket As New TPRPayLoadPacket(_session)
            Dim objTransInfo As New PRClientTransInfo
            Dim objExtraDataPacket As New TPRExtraPacketData

            '--- build the data
            objExtraDataPacket.bClearFallback = True

            '--- build the fallback request payload packet
            If objPayloadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVFALLBACKREQUEST, _
                                            objTransInfo, _
                                            strPacket, _
                                            objExtraDataPacket) <> PayRouter.PR_SUCCESS Then
                m_strErrorMessage = objPayloadPacket.strErrorMessage
                m_lErrorCode = objPayloadPacket.lErrorCode
                GoTo Cleanup
            End If

            '--- success
            returnValue = PayRouter.PR_SUCCESS

' Nothing runs here. On the failure path returnValue stays 1 and the error fields are already
' set.
Cleanup:
        Catch excep As Exception

            m_strErrorMessage = "PRClientClearFallback.ClearFallback() Failed - " & excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            returnValue = 1

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Get the long descriptive error message relating to the last error. Refer to PR_ERROR codes in PayRouter.vb
    ''' </summary>
    ''' <value>The current value of strErrorMessage</value>
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Get the error number that relates to the last error encountered
    ''' </summary>
    ''' <value>The current value of lErrorCode</value>
    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>Gets or sets the prclient session object</summary>
    ''' <value>The new value of prclientSession</value>
    Public Property Session As PRClientSession
        Set(value As PRClientSession)
            _session = value
        End Set
        Get
            Return _session
        End Get
    End Property

End Class
