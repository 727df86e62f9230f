''' <summary>
''' Reads the card reader's hardware model, release title, EMV and contactless info, and country
''' code through PayRouter. Only an intact connection is required, not a logged-in client.
''' </summary>
Public Class PrClientConfigRequest

    '--- Locals
    Private _errorInfo As Common.ErrorInfo
    Private _session As PRClientSession

    Private _hwModel As Integer
    Private _relTitle As String = ""
    Private _emvInfo As String = ""
    Private _ctlsInfo As String = ""
    Private _countryCode As Integer

    '--- Response fields
    Private Const RESPONSE_FIELDCOUNT As Integer = 5
    Private Const FLDID_RSP_HWMODEL As Integer = 0
    Private Const FLDID_RSP_RELTITLE As Integer = 1
    Private Const FLDID_RSP_EMVINFO As Integer = 2
    Private Const FLDID_RSP_CTLSINFO As Integer = 3
    Private Const FLDID_RSP_COUNTRYCODE As Integer = 4

    Public Sub New(ByRef session As PRClientSession)
        _session = session
    End Sub

    ''' <summary>
    ''' Break out the payload as sent by the Smart Manager and extract the list of fields passed
    ''' </summary>
    ''' <param name="payload">The incoming payload</param>
    ''' <returns>0 on success, otherwise an error number</returns>
    Private Function BreakOutPayload(payload As String) As Integer
        Dim rtnCode As Integer = 1

        Dim payloadFields As New Common.CSVRecord()
        Dim fieldValues(-1) As String
        Dim fieldCount As Integer = 0

        ' Break out the incoming payload into it's individual fields
        payloadFields.BreakOutFields(fieldValues, fieldCount, payload)
        If fieldCount < RESPONSE_FIELDCOUNT Then
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_CONFIGREQUEST__INVALIDFIELDCOUNT, "Invalid number of fields in EMV Config request packet")
            _errorInfo = New Common.ErrorInfo
            _errorInfo.ErrorMessage = "Invalid number of fields in EMV Config request packet"
            _errorInfo.ErrorNumber = ERRNO_CONFIGREQUEST__INVALIDFIELDCOUNT
        Else
            ' Pick up the response values
            _hwModel = CInt(fieldValues(FLDID_RSP_HWMODEL))
            _relTitle = fieldValues(FLDID_RSP_RELTITLE)
            _emvInfo = fieldValues(FLDID_RSP_EMVINFO)
            _ctlsInfo = fieldValues(FLDID_RSP_CTLSINFO)
            _countryCode = CInt(fieldValues(FLDID_RSP_COUNTRYCODE))
            rtnCode = 0
        End If

        Return rtnCode
    End Function

    Public Function ProcessConfigRequest() As Integer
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

            '--- now build the config request packet header
            headerPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGREQUEST
            ' The request has no payload, so this length is 0. The client and merchant ids are
            ' left empty.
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
            ' Sends the header alone, since the payload is empty.
            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGREQUEST, _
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

                ' The reply comes back with the same packet type as the request. Success then
                ' depends on BreakOutPayload finding all five fields and converting the numeric
                ' ones.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDCONFIGREQUEST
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
            ' Every failure path creates _errorInfo before jumping here, so it is not Nothing when
            ' rtnCode is 1.
            If rtnCode = 1 Then TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
        Catch excep As Exception
            ' A new ErrorInfo replaces any earlier one, so copies already handed out keep their
            ' old contents.
            _errorInfo = New Common.ErrorInfo
            _errorInfo.ErrorMessage = "PrClientConfigRequest.ProcessConfigRequest() Failed - " & excep.Message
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
            ' _errorInfo is Nothing until the first failure. A later successful call does not
            ' clear it.
            If _errorInfo Is Nothing Then
                Return New Common.ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get the Hardware Model value
    ''' </summary>
    ''' <value>The current value of HwModel</value>
    Public ReadOnly Property HwModel As Integer
        Get
            Return _hwModel
        End Get
    End Property

    ''' <summary>
    ''' Get the ReleaseTitle value
    ''' </summary>
    ''' <value>The current value of RelTitle</value>
    Public ReadOnly Property RelTitle As String
        Get
            Return _relTitle
        End Get
    End Property

    ''' <summary>
    ''' Get the Emv Info value
    ''' </summary>
    ''' <value>The current value of EmvInfo</value>
    Public ReadOnly Property EmvInfo As String
        Get
            Return _emvInfo
        End Get
    End Property

    ''' <summary>
    ''' Get the Contactless Info value
    ''' </summary>
    ''' <value>The current value of CtlsInfo</value>
    Public ReadOnly Property CtlsInfo As String
        Get
            Return _ctlsInfo
        End Get
    End Property

    ''' <summary>
    ''' Get the Country Code value
    ''' </summary>
    ''' <value>The current value of CountryCode</value>
    Public ReadOnly Property CountryCode As Integer
        Get
            Return _countryCode
        End Get
    End Property

End Class
