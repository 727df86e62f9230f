''' <summary>
''' Asks the card reader to update its chip and contactless config for one application id. An empty
''' reply payload signals success.
''' </summary>
Public Class PrClientConfigUpdate

    '--- Locals
    Private _errorInfo As Common.ErrorInfo
    Private _session As PRClientSession

    Private _hwModel As Integer
    Private _relTitle As String = ""
    Private _emvInfo As String = ""
    Private _ctlsInfo As String = ""

    '--- Request fields
    Private Const REQUEST_FIELDCOUNT As Integer = 1
    Private Const FLDID_REQ_AID As Integer = 0

    '--- Response fields
    Private Const RESPONSE_FIELDCOUNT As Integer = 4

    Public Sub New(ByRef session As PRClientSession)
        _session = session
    End Sub

    ''' <summary>
    ''' Build the outgoing payload to be sent to the Smart Manager
    ''' </summary>
    ''' <param name="aid">The terminal application id</param>
    ''' <param name="payload">The resulting payload</param>
    ''' <returns>0 on success, otherwise an error number</returns>
    Private Function BuildPayload(aid As Integer, ByRef payload As String) As Integer
        ' The request is one field holding aid as decimal text. For example, aid 42 becomes "42".
        Dim fieldValues(REQUEST_FIELDCOUNT - 1) As String

        Dim packet As New Common.CSVRecord()

        ' Build outgoing payload
        fieldValues(FLDID_REQ_AID) = CStr(aid)
        packet.BuildPacket(fieldValues, fieldValues.Length, payload)

        Return 0
    End Function

    ''' <summary>
    ''' Check the payload returned by the Smart Manager; a non-empty payload means the update failed
    ''' </summary>
    ''' <param name="payload">The incoming payload</param>
    ''' <returns>0 on success, otherwise an error number</returns>
    Private Function BreakOutPayload(payload As String) As Integer
        Dim rtnCode As Integer = 1

        ' Any content in the reply counts as failure 30299. The reply text itself is not kept.
        If payload.Length > 0 Then
            _errorInfo = New Common.ErrorInfo
            _errorInfo.ErrorMessage = "Failed updating EMV Config"
            _errorInfo.ErrorNumber = ERRNO_EMV_CONFIGUPDATE
        Else
            rtnCode = 0
        End If

        Return rtnCode
    End Function

    Public Function ProcessConfigUpdate(aid As Integer) As Integer
        Dim rtnCode As Integer = 1
        Dim strPacket As String = ""

        Dim strTmpPayload As String = ""
        Dim strRetPkt As String = ""
        Dim strRetPayload As String = ""
        Dim strTmp As String = ""

        Try
            ' Create the Request packet object
            Dim headerPkt As New TPRHeaderPkt(_session)
            Dim transInfo As PRClientTransInfo

            ' Check if we haven't created our communications object yet
            If _session Is Nothing Then
                _errorInfo = New Common.ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = PayRouter.PR_ERROR_NOINIT
                GoTo Cleanup
            End If

            ' Check there is an active connection
            If _session.IsConnectionIntact("") <> PayRouter.PR_SUCCESS Then
                _errorInfo = New Common.ErrorInfo
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
                GoTo Cleanup
            End If

            ' Build the outgoing packet payload
            If BuildPayload(aid, strTmpPayload) <> 0 Then GoTo Cleanup

            '--- now build the config update packet header
            headerPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGUPDATE
            ' The length is measured after BuildPayload, so it matches the payload sent after the
            ' header.
            headerPkt.lPayLoadLength = Len(strTmpPayload)
            headerPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            headerPkt.lAttempt = 1
            headerPkt.lPktErrorCode = 0
            headerPkt.strClientId = ""
            headerPkt.strMerchantId = ""

            ' Build the request packet
            If headerPkt.BuildPacket(strPacket, False) <> 0 Then
                _errorInfo = New Common.ErrorInfo
                _errorInfo.ErrorMessage = headerPkt.strErrorMessage
                _errorInfo.ErrorNumber = headerPkt.lErrorCode
                GoTo Cleanup
            End If

            '--- everything is in place, so send the packet to PayRouter for processing
            transInfo = Nothing
            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGUPDATE, _
                                       TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, _
                                       strPacket + strTmpPayload, strRetPkt, strRetPayload, True, transInfo) <> 0 Then
                _errorInfo = New Common.ErrorInfo
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
                GoTo Cleanup
            End If

            ' Check the response header is in correct format
            If headerPkt.BreakOutPacket(strRetPkt) <> 0 Then
                _errorInfo = New Common.ErrorInfo
                _errorInfo.ErrorMessage = headerPkt.strErrorMessage
                _errorInfo.ErrorNumber = headerPkt.lErrorCode
                GoTo Cleanup
            End If

            '--- deal with any error packets returned from PayRouter
            Select Case headerPkt.lPacketType
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                    ' An error occured at the Payrouter
                    _errorInfo = New Common.ErrorInfo
                    If _session.BreakoutErrorMessage(strRetPayload, strTmp) <> 0 Then
                        _errorInfo.ErrorMessage = _session.strErrorMessage
                        _errorInfo.ErrorNumber = _session.lErrorCode
                    Else
                        _errorInfo.ErrorNumber = headerPkt.lPktErrorCode
                        _errorInfo.ErrorMessage = strTmp
                    End If
                    _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                    GoTo Cleanup

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    ' Payrouter wants to kill connection
                    _errorInfo = New Common.ErrorInfo
                    _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                    _errorInfo.ErrorNumber = PayRouter.PR_ERROR_CONNCLOSE
                    GoTo Cleanup

                ' The reply echoes the update packet type. Success depends only on its payload
                ' being empty.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGUPDATE
                    ' Break out the payload
                    rtnCode = BreakOutPayload(strRetPayload)
                    GoTo Cleanup

                Case Else
                    _errorInfo = New Common.ErrorInfo
                    _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                    _errorInfo.ErrorNumber = PayRouter.PR_ERROR_INVALIDPACKET
                    GoTo Cleanup
            End Select

Cleanup:
            ' Every failure path creates _errorInfo before jumping here, so it is set whenever
            ' rtnCode is 1.
            If rtnCode = 1 Then TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
        Catch excep As Exception
            _errorInfo = New Common.ErrorInfo
            _errorInfo.ErrorMessage = "PrClientConfigUpdate.ProcessConfigUpdate() Failed - " & excep.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            rtnCode = 1
        End Try

        Return rtnCode
    End Function

    ''' <summary>
    ''' Get a copy of the error information
    ''' </summary>
    ''' <value>The current value of ErrorInformation</value>
    Public ReadOnly Property ErrorInformation As Common.ErrorInfo
        Get
            ' _errorInfo is Nothing until the first failure, and a later successful update does
            ' not clear it.
            If _errorInfo Is Nothing Then
                Return New Common.ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property


End Class
