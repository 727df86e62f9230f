' Sends a donation prompt request for a currency, amount and charity name through the PayRouter
' session, and records whether the answer was accepted or declined. DonationPrompt has
' BuildPayload make the CSV payload, puts a fixed header in front, sends both through the session,
' and passes a matching reply to BreakOutPayload, which sets the response code. Failures are
' stored as ErrorInfo objects and read through ErrorInformation. A parsed reply also sets
' DonationRequestSent in the session parameters. Public calls return 0 on success and 1 on
' failure.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

Public Class PrClientPedDonationPrompt
    ''' <summary>
    ''' Return codes of this class. The session and header calls are compared against these same
    ''' values, since they also return 0 for success.
    ''' </summary>
    Private Const COMMS_STATUS_SUCCESS As Integer = 0
    Private Const COMMS_STATUS_FAIL As Integer = 1

    ''' <summary>
    ''' A new ErrorInfo replaces this on each failure, and it is not cleared on success, so it can
    ''' still describe an earlier failed call.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _session As PRClientSession
    ''' <summary>
    ''' Left unchanged by any call that fails before the reply payload is parsed.
    ''' </summary>
    Private _responseCode As PRClientTransInfo.PRTRANSINFO_RESPONSECODE

    ''' <summary>
    ''' The reply must hold at least this many fields. Only the first one is read.
    ''' </summary>
    Private Const RESPONSE_FIELDCOUNT As Integer = 1

    ''' <summary>
    ''' Four request fields: currency code, donation amount, charity name and prompt timeout.
    ''' </summary>
    Private Enum RequestFieldCount
        FieldCount_v91 = 4
    End Enum

    Private Const FLDID_REQ_CURRENCYCODE As Integer = 0
    Private Const FLDID_REQ_DONATIONAMOUNT As Integer = 1
    Private Const FLDID_REQ_CHARITYNAME As Integer = 2
    Private Const FLDID_REQ_PROMPTTIMEOUT As Integer = 3
    Private Const FLDID_RSP_RESPONSECODE As Integer = 0

    Private Const RC_AUTHORISED As String = "A"
    Private Const RC_DECLINED As String = "D"

    ''' <summary>
    ''' The session is only stored here. DonationPrompt checks it for Nothing before using it.
    ''' </summary>
    Public Sub New(ByRef session As PRClientSession)

        _session = session

    End Sub

    ''' <summary>
    ''' Fills payload with the CSV request record. It always returns success, because BuildPacket's
    ''' result is not checked.
    ''' </summary>
    Private Function BuildPayload(ByRef payload As String, 'OUT
                                  ByVal currencyCode As String, 'IN
                                  ByVal donationAmount As String, 'IN
                                  ByVal charityName As String 'In
                                ) As Integer

        Dim fieldData(-1) As String
        Dim recordBuilder As New CSVRecord
        Dim requestFieldCount As Integer = CInt(PrClientPedDonationPrompt.RequestFieldCount.FieldCount_v91)
        ' ReDim takes the upper bound, so this gives indices 0 to 4. Indices 0 to 3 are filled,
        ' and 4 is passed as the field count.
        ReDim fieldData(requestFieldCount)

        payload = ""
        fieldData(FLDID_REQ_CURRENCYCODE) = currencyCode
        fieldData(FLDID_REQ_DONATIONAMOUNT) = donationAmount
        fieldData(FLDID_REQ_CHARITYNAME) = charityName
        ' A zero timeout is replaced by 20. Example: DonationPromptTimeout 0 sends 20, and 45
        ' sends 45. With Option Strict Off the number is stored as its string form.
        If _session.Parameters.DonationPromptTimeout = 0 Then
            fieldData(FLDID_REQ_PROMPTTIMEOUT) = 20
        Else
            fieldData(FLDID_REQ_PROMPTTIMEOUT) = _session.Parameters.DonationPromptTimeout
        End If

        recordBuilder.BuildPacket(fieldData, requestFieldCount, payload)

        Return COMMS_STATUS_SUCCESS

    End Function

    ''' <summary>
    ''' Reads the response code from the reply payload. It fails only when fewer fields than
    ''' RESPONSE_FIELDCOUNT come back.
    ''' </summary>
    Private Function BreakOutPayload(ByVal payload As String) As Integer

        Dim returnValue As Integer = COMMS_STATUS_FAIL

        Dim recordBreakOutTool As New CSVRecord
        Dim fieldData(-1) As String
        Dim numDetectedFields As Integer
        Dim numExpectedFields As Integer

        numExpectedFields = RESPONSE_FIELDCOUNT

        ' BreakOutFields' own return value is ignored; only the detected field count decides the
        ' outcome.
        recordBreakOutTool.BreakOutFields(fieldData, numDetectedFields, payload)

        ' This failure is logged here, and logged again by DonationPrompt when it sees the fail
        ' result.
        If (numDetectedFields < numExpectedFields) Then
            Call TPRClientLog.LogErrorCodeAndMsg(ERRNO_DONATIONPROMPT_INVALIDFIELDCOUNT, "Invalid number of fields in donation prompt response packet")
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Invalid number of fields in donation prompt response packet"
            _errorInfo.ErrorNumber = ERRNO_DONATIONPROMPT_INVALIDFIELDCOUNT
        Else
            ' Only "A" and "D" are recognised. Example: "A" gives AUTHORISED, while any other text
            ' gives NONE and still counts as success.
            Select Case fieldData(FLDID_RSP_RESPONSECODE)
                Case RC_AUTHORISED : _responseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                Case RC_DECLINED : _responseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED
                Case Else : _responseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
            End Select
            returnValue = COMMS_STATUS_SUCCESS
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Returns 0 only when a donation-prompt reply arrives and its payload parses. Every other
    ''' outcome returns 1 and sets ErrorInformation.
    ''' </summary>
    Public Function DonationPrompt(ByVal currencyCode As String,
                                     ByVal donationAmount As String,
                                     ByVal charityName As String
                                   ) As Integer

        Dim returnValue As Integer = COMMS_STATUS_FAIL

        Try
            ' The builder is created before the session check, so it receives whatever _session
            ' holds, even Nothing.
            Dim fixedHeaderPacketBuilder As New TPRHeaderPkt(_session)
            Dim strFixedHeaderPacket As String = ""
            Dim strPayloadPacket As String = ""
            Dim strReplyFixedHeaderPacket As String = ""
            Dim strReplyPayloadPacket As String = ""
            Dim strReplyErrorMessage As String = ""
            Dim respTransInfo As PRClientTransInfo = Nothing

            ' Only the session's presence and its connection are checked here; login state and
            ' offline mode are not.
            If _session Is Nothing Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf (_session.IsConnectionIntact("") <> COMMS_STATUS_SUCCESS) Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
            Else
                'Build up payload, header, then send it
                BuildPayload(strPayloadPacket, currencyCode, donationAmount, charityName)

                fixedHeaderPacketBuilder.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDONATIONPROMPT
                fixedHeaderPacketBuilder.lPayLoadLength = Len(strPayloadPacket)
                fixedHeaderPacketBuilder.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                fixedHeaderPacketBuilder.lAttempt = 1
                fixedHeaderPacketBuilder.lPktErrorCode = 0
                ' The header carries the session's current client and merchant IDs.
                fixedHeaderPacketBuilder.strClientId = _session.GetCurrentClientID()
                fixedHeaderPacketBuilder.strMerchantId = _session.GetCurrentMerchantID()

                If (fixedHeaderPacketBuilder.BuildPacket(strFixedHeaderPacket, False) <> COMMS_STATUS_SUCCESS) Then
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = fixedHeaderPacketBuilder.strErrorMessage
                    _errorInfo.ErrorNumber = fixedHeaderPacketBuilder.lErrorCode
                    'Send it
                Else
                    ' The request's own packet type and the general timeout are passed in. The
                    ' reply header and payload come back in separate strings.
                    If (_session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDONATIONPROMPT, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, strFixedHeaderPacket & strPayloadPacket, strReplyFixedHeaderPacket, strReplyPayloadPacket, True, respTransInfo) <> COMMS_STATUS_SUCCESS) Then
                        _errorInfo = New ErrorInfo
                        _errorInfo.ErrorMessage = _session.strErrorMessage
                        _errorInfo.ErrorNumber = _session.lErrorCode
                    ElseIf (fixedHeaderPacketBuilder.BreakOutPacket(strReplyFixedHeaderPacket) <> COMMS_STATUS_SUCCESS) Then
                        _errorInfo = New ErrorInfo
                        _errorInfo.ErrorMessage = fixedHeaderPacketBuilder.strErrorMessage
                        _errorInfo.ErrorNumber = fixedHeaderPacketBuilder.lErrorCode
                        'Based on reply data, handle it
                    Else
                        ' BreakOutPacket has parsed the reply header into this same builder, so
                        ' lPacketType here is the reply's type.
                        Select Case fixedHeaderPacketBuilder.lPacketType
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                _errorInfo = New ErrorInfo
                                ' If the error payload cannot be parsed, the session's parse error
                                ' replaces the packet's error code and message.
                                If _session.BreakoutErrorMessage(strReplyPayloadPacket, strReplyErrorMessage) <> 0 Then
                                    _errorInfo.ErrorMessage = _session.strErrorMessage
                                    _errorInfo.ErrorNumber = _session.lErrorCode
                                Else
                                    _errorInfo.ErrorNumber = fixedHeaderPacketBuilder.lPktErrorCode
                                    _errorInfo.ErrorMessage = strReplyErrorMessage
                                End If

                                ' The filter receives the same ErrorInfo fields as both its input
                                ' and its output arguments.
                                _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                                Exit Select
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                _errorInfo = New ErrorInfo
                                _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE
                                Exit Select
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDDONATIONPROMPT
                                ' DonationRequestSent is set whenever the payload parses, so a
                                ' declined answer sets it too.
                                returnValue = BreakOutPayload(strReplyPayloadPacket)
                                If returnValue = COMMS_STATUS_SUCCESS Then
                                    _session.Parameters.DonationRequestSent = True
                                End If
                                Exit Select
                            Case Else
                                _errorInfo = New ErrorInfo
                                _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                Exit Select
                        End Select
                    End If
                End If
            End If

            ' Every failing branch above assigns _errorInfo, so it is set whenever this log call
            ' runs.
            If returnValue = COMMS_STATUS_FAIL Then
                Call TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If

            DonationPrompt = returnValue
        Catch ex As Exception
            ' An exception is recorded here but not logged, because the log call sits inside the
            ' Try.
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "PrClientPedDonationPrompt.DonationPrompt() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            DonationPrompt = COMMS_STATUS_FAIL
        End Try

    End Function

    ''' <summary>
    ''' Returns a new empty ErrorInfo when no failure has been recorded. Otherwise it returns the
    ''' result of GetCopy on the stored one.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only meaningful after DonationPrompt has returned 0.
    ''' </summary>
    Public ReadOnly Property ResponseCode() As PRClientTransInfo.PRTRANSINFO_RESPONSECODE
        Get
            Return _responseCode
        End Get
    End Property

End Class
