Imports Zenvito.Library.Common

''' <summary>Class to handle admin requests to PayRouter.</summary>
Public Class PRClientPayRouterAdmin

#Region "MEMBER VARIABLES"

    '----------------------------------------------------------
    '- Private memeber variables 
    '----------------------------------------------------------
    Private _session As PRClientSession
    ''' <summary>
    ''' One instance is reused and its fields are overwritten. It is not cleared on success, so
    ''' ErrorInformation still shows the last failure after a later success.
    ''' </summary>
    Private _errorInfo As New ErrorInfo()

    '- Private constants
    Private Const RequestFieldCount As Short = 1
    ''' <summary>
    ''' The request and reply each hold a single field at index 0.
    ''' </summary>
    Private Const RequestFieldOperation As Short = 0
    Private Const ResponseFieldCount As Short = 1
    Private Const ResponseFieldResponseCode As Short = 0

    ''' <summary>
    ''' Two-letter operation codes sent as the first payload field.
    ''' </summary>
    Private Const OperationStopSessions As String = "SS"
    Private Const OperationDumpSessions As String = "SD"
    Private Const OperationDumpThreads As String = "TD"
    Private Const OperationReloadLookupTable As String = "LR"

#End Region

#Region "FUNCTIONS"

    ' FUNCTION:     BuildPayload()
    ' PURPOSE:      Builds a packet ready for sending
    '               from the variables passed in.
    ' INPUT:        adminOperation - the operation to request
    '               payRouterService - the PayRouter service name
    ' RETURN:       0 = success, 1 = failure
    Private Function BuildPayload(ByVal adminOperation As PayRouterAdminOperation, ByVal payRouterService As String, ByRef packet As String) As Integer

        Dim functionReturnValue As Integer

        ' ReloadLookupTable and any undefined value, e.g. 7, both fall to the reload code.
        Select Case adminOperation
            Case PayRouterAdminOperation.DumpSessions
                packet = OperationDumpSessions
            Case PayRouterAdminOperation.StopSessions
                packet = OperationStopSessions
            Case PayRouterAdminOperation.DumpThreads
                packet = OperationDumpThreads
            Case Else
                packet = OperationReloadLookupTable
        End Select

        ' The payload is the operation code, a comma, then the service name.
        packet = TextUtils.Concatenate(packet, ",", payRouterService, "", "", "", "", "", "", "", "", "", "", "", "")

        ' Never assigned, so this returns 0 in every case.
        Return functionReturnValue

    End Function

    ' FUNCTION:     BreakoutPayload()
    ' PURPOSE:      The function is required to break out the fields from the returned message.
    ' INPUT:        packet - the response payload
    ' RETURN:       0 = success, 1 = failure
    Private Function BreakoutPayload(ByVal packet As String) As Integer

        Dim functionReturnValue As Integer

        ' The whole payload must equal "A" exactly. "a" or "A,x" is treated as not authorised.
        If packet = "A" Then
            functionReturnValue = 0
        Else
            _errorInfo.ErrorMessage = "Payrouter admin function not authorised"
            _errorInfo.ErrorNumber = ERRNO_PAYROUTERADMIN_INVALIDRESPONSECODE
            functionReturnValue = 1
        End If

        Return functionReturnValue

    End Function

    ' FUNCTION:     ProcessAdminOperation()
    ' PURPOSE:      The function is required to process the admin operation passed into it.
    '               It handles the sending of the packet, the reception of the response
    '               and the breakout of the response packet.
    '               If it fails it sets appropriate error codes and error messages.
    ' INPUT:        adminOperation - the operation to request
    '               payRouterService - the PayRouter service name
    ' RETURNS:      0 = success, 1 = failure
    Public Function ProcessAdminOperation(ByVal adminOperation As PayRouterAdminOperation, ByVal payRouterService As String) As Integer

        Dim functionReturnValue As Integer
        Dim pktHdrObj As TPRHeaderPkt
        Dim pktPayload As String = ""
        Dim pktReply As String = ""
        Dim pktReplyPayload As String = ""
        Dim strErrMessageDecoded As String = ""
        Dim adminResponse As PRClientTransInfo = Nothing

        Try
            ' Assume failure until an admin reply has been parsed.
            functionReturnValue = 1
            pktHdrObj = New TPRHeaderPkt(_session)

            ' The session comes only from the Session property, so it must be set before calling.
            ' If it is not, the call fails with 30003.
            If _session Is Nothing Then
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED

            ElseIf Not _session.IsClientLoggedIn() Then
                _errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

            ElseIf _session.IsConnectionIntact("") <> 0 Then
                'Copy error info returned from client (low level Comms object)
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode

            ElseIf _session.InOfflineMode() Then
                ' This connection type is not supported in OFFLINE mode
                _errorInfo.ErrorMessage = "Offline mode not supported for this request type"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_OFFLINENOTSUPPORTED

            ElseIf BuildPayload(adminOperation, payRouterService, pktPayload) = 0 Then
                'Set the packet type and store the payload
                pktHdrObj.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYROUTERADMIN
                pktHdrObj.lPayLoadLength = pktPayload.Length
                pktHdrObj.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                pktHdrObj.lAttempt = 1
                pktHdrObj.lPktErrorCode = 0
                pktHdrObj.strClientId = _session.GetCurrentClientID()
                pktHdrObj.strMerchantId = _session.GetCurrentMerchantID()

                ' Build the full request packet including the header
                If pktHdrObj.BuildPacket(pktReply, False) <> 0 Then
                    _errorInfo.ErrorMessage = pktHdrObj.strErrorMessage
                    _errorInfo.ErrorNumber = pktHdrObj.lErrorCode

                Else
                    ' Perform send and receive
                    adminResponse = Nothing
                    ' Uses the single-record timeout and passes False where the referral and
                    ' device-info requests pass True.
                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYROUTERADMIN, _
                      TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_STARTPAYROUTER, _
                      pktReply + pktPayload, _
                      pktReply, pktReplyPayload, False, adminResponse) <> 0 Then
                        ' error processing data - copy error code and message from the session for return
                        _errorInfo.ErrorMessage = _session.strErrorMessage
                        _errorInfo.ErrorNumber = _session.lErrorCode

                    Else
                        ' Break open the header for the reply - mainly to determine the packet type
                        If pktHdrObj.BreakOutPacket(pktReply) <> 0 Then
                            _errorInfo.ErrorMessage = pktHdrObj.strErrorMessage
                            _errorInfo.ErrorNumber = pktHdrObj.lErrorCode

                        Else
                            Select Case pktHdrObj.lPacketType

                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                    ' an error packet was sent back to the client by PayRouter - cancel the transaction locally
                                    ' Break open the ErrorMessage to get the error number and error string
                                    If _session.BreakoutErrorMessage(pktReplyPayload, strErrMessageDecoded) <> 0 Then
                                        _errorInfo.ErrorMessage = _session.strErrorMessage
                                        _errorInfo.ErrorNumber = _session.lErrorCode
                                    Else
                                        ' return the actual error that occured.
                                        _errorInfo.ErrorNumber = pktHdrObj.lPktErrorCode
                                        _errorInfo.ErrorMessage = strErrMessageDecoded
                                    End If
                                    _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    ' Server has requested the client disconnect
                                    _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                                    _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE

                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYROUTERADMIN
                                    ' Expected type of packet
                                    functionReturnValue = BreakoutPayload(pktReplyPayload)

                                Case Else
                                    ' Send back and error and ignore the packet
                                    _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                    _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select
                        End If
                    End If
                End If
            End If

            ' Log any errors
            If functionReturnValue = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If

        Catch ex As Exception
            _errorInfo.ErrorMessage = "PRClientDccEnquiry.DccEnquiry() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR

            'Log error message if there is one
            TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
        End Try

        ' Returns 1 if an exception is thrown before the reply is parsed.
        Return functionReturnValue

    End Function

#End Region

#Region "PROPERTIES"

    ' FUNCTION:     ErrorInformation
    ' PURPOSE:      Returns the error information
    ' RETURNS:      A copy of the error information class
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then Return New ErrorInfo
            Return _errorInfo.GetCopy()
        End Get
    End Property

    ''' <summary>Property to set or get the current client session associated with this login.</summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            ' Replacing the session affects only later calls, and the error info is not reset.
            _session = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' BuildPayload maps these by name to the operation codes. The numeric values are not sent.
    ''' </summary>
    Public Enum PayRouterAdminOperation
        StopSessions = 0
        DumpSessions = 1
        DumpThreads = 2
        ReloadLookupTable = 3
    End Enum

End Class
