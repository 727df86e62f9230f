' Sends a bulk cloud payments status request to PayRouter over a PRClientSession and copies the
' reply's record count and payment data back into the caller's PaymentInfo.
' BulkCloudPaymentsStatus first checks the session. BuildPayload then packs five PaymentInfo
' values into a CSV payload, and BulkCloudPaymentsStatus adds a request header, sends both through
' the session and hands a matching reply to BreakoutPayload. Session must be assigned before the
' call. Each method returns 0 on success and 1 on failure, and failures leave their code and
' message in _errorInfo for ErrorInformation.
Option Explicit On

Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications

Public Class PRClientBulkCloudPaymentsStatus
    ''' <summary>
    ''' Assigned only through the Session property. Until then it is Nothing, and
    ''' BulkCloudPaymentsStatus reports that the communications object was not created.
    ''' </summary>
    Private _session As PRClientSession
    ''' <summary>
    ''' Replaced with a new ErrorInfo whenever a failure is recorded and not cleared on success, so
    ''' after a successful call ErrorInformation still reports the last failure, if any.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Minimum number of fields a reply payload must hold. Field 0 is the record count and field 1
    ''' the payment data; any fields past these two are ignored.
    ''' </summary>
    Const FIELD_COUNT As Integer = 2

    ''' <summary>
    ''' Packs owner client id, start time, end time and the two bitmaps, in that order, into one CSV
    ''' record written to payload. Returns 1 only when either argument is Nothing.
    ''' </summary>
    Private Function BuildPayload(ByRef paymentInfo As PaymentInfo,
                                  ByRef payload As String) As Integer
        Dim returnValue = 1
        Dim fields() As String
        Dim csvRec As CSVRecord

        If paymentInfo Is Nothing Or payload Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Return returnValue
        End If

        ReDim fields(4)
        csvRec = New CSVRecord

        fields(0) = paymentInfo.OwnerClientId
        fields(1) = paymentInfo.StartTime
        fields(2) = paymentInfo.EndTime
        fields(3) = paymentInfo.PaymentStatusBitmap
        fields(4) = paymentInfo.ReportFieldsBitmap

        csvRec.BuildPacket(fields, 5, payload)

        returnValue = 0
        Return returnValue
    End Function

    ''' <summary>
    ''' Splits a reply payload into CSV fields, storing field 0 as an integer in RecordCount and
    ''' field 1 in CloudPaymentData. Returns 1 when fewer than FIELD_COUNT fields arrive. For
    ''' example, a one-field payload fails here, while a three-field payload succeeds and its third
    ''' field is dropped.
    ''' </summary>
    Private Function BreakoutPayload(ByRef paymentInfo As PaymentInfo,
                                     ByVal payload As String) As Integer
        Dim returnValue = 1
        Dim fields() As String
        Dim fieldCount As Integer
        Dim csvRec As CSVRecord

        ' Check haven't been passed junk
        ' ------------------------------
        If paymentInfo Is Nothing Or payload Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Return returnValue
        End If

        fieldCount = 0

        csvRec = New CSVRecord
        ' Starts as an empty array; both fields and fieldCount are read back after BreakOutFields,
        ' which supplies them.
        ReDim fields(-1)
        csvRec.BreakOutFields(fields, fieldCount, payload)

        If fieldCount < FIELD_COUNT Then
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_PRPAYMENTSTATUS_TOOFEWFIELDS, "Too few fields in Payment Status response packet")
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Too few fields in Payment Status response packet"
            _errorInfo.ErrorNumber = ERRNO_PRPAYMENTSTATUS_TOOFEWFIELDS
            Return returnValue
        End If

        paymentInfo.RecordCount = TextUtils.ConvertToInt(fields(0))
        paymentInfo.CloudPaymentData = fields(1)

        returnValue = 0
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns 0 only when the reply is a bulk cloud payments packet whose payload BreakoutPayload
    ''' accepts. Every other path leaves returnValue at 1 and logs the error recorded in _errorInfo.
    ''' </summary>
    Public Function BulkCloudPaymentsStatus(ByRef paymentInfo As PaymentInfo) As Integer
        Dim returnValue = 1
        Dim packet As TPRHeaderPkt
        Dim headerPacket As String = ""
        Dim paymentStatusPayload As String = ""
        Dim responsePacket As String = ""
        Dim responsePayload As String = ""
        Dim errString As String = ""

        ' The session checks run in this order because each later one dereferences _session. The
        ' first failing check decides the recorded error, and no payload is built until all four
        ' pass.
        Try
            ' Create transaction packet object
            ' --------------------------------
            packet = New TPRHeaderPkt(_session)

            ' Check comms is up and running and build packet
            ' ----------------------------------------------
            If _session Is Nothing Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
            ElseIf _session.InOfflineMode Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Offline mode not supported for this request type"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_OFFLINENOTSUPPORTED
            ElseIf BuildPayload(paymentInfo, paymentStatusPayload) = 0 Then
                ' Build PRCLIENT_PT_GETBULKCLOUDPAYMENTS packet & payload and send to Payrouter
                ' ------------------------------------------------------------------
                packet.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GETBULKCLOUDPAYMENTS
                ' The header records the payload's length, and the header text and the payload are
                ' sent together as one string below. This is a first attempt with no packet error
                ' code.
                packet.lPayLoadLength = Len(paymentStatusPayload)
                packet.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                packet.lAttempt = 1
                packet.lPktErrorCode = 0
                packet.strClientId = _session.GetCurrentClientID
                packet.strMerchantId = _session.GetCurrentMerchantID

                ' BuildPacket writes the header text into headerPacket. A non-zero result is a
                ' failure, and the packet's own error code and message are recorded.
                If packet.BuildPacket(headerPacket, False) <> 0 Then
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = packet.strErrorMessage
                    _errorInfo.ErrorNumber = packet.lErrorCode
                Else ' Send encrypted data
                    ' Sends header and payload under the payment timeout and gets the reply header
                    ' and reply payload back separately in responsePacket and responsePayload.
                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GETBULKCLOUDPAYMENTS,
                                               TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PAYMENT,
                                               headerPacket & paymentStatusPayload,
                                               responsePacket,
                                               responsePayload,
                                               False,
                                               Nothing) <> 0 Then
                        _errorInfo = New ErrorInfo
                        _errorInfo.ErrorMessage = _session.strErrorMessage
                        _errorInfo.ErrorNumber = _session.lErrorCode
                    Else ' Break apart encrypted packet
                        ' Parses the reply header into the same packet object, so the Select below
                        ' reads the reply's packet type rather than the one set for the request.
                        If packet.BreakOutPacket(responsePacket) <> 0 Then
                            _errorInfo = New ErrorInfo
                            _errorInfo.ErrorMessage = packet.strErrorMessage
                            _errorInfo.ErrorNumber = packet.lErrorCode
                        Else
                            ' Check packet type received
                            ' ---------------------------
                            Select Case packet.lPacketType
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                    _errorInfo = New ErrorInfo
                                    ' Extracts the error text from the error payload. If that
                                    ' extraction fails, the session's own error is used instead;
                                    ' otherwise the header's packet error code is paired with the
                                    ' extracted text.
                                    If _session.BreakoutErrorMessage(responsePayload, errString) <> 0 Then
                                        _errorInfo.ErrorMessage = _session.strErrorMessage
                                        _errorInfo.ErrorNumber = _session.lErrorCode
                                    Else
                                        _errorInfo.ErrorNumber = packet.lPktErrorCode
                                        _errorInfo.ErrorMessage = errString
                                    End If

                                    ' Passes the number and message in and takes the filtered pair
                                    ' back into the same two fields.
                                    _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage,
                                                                  _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)

                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    _errorInfo = New ErrorInfo
                                    _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                                    _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE

                                ' This is the only branch that can succeed. returnValue takes the
                                ' result of BreakoutPayload.
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GETBULKCLOUDPAYMENTS
                                    ' Break out the response payload containing the
                                    ' responses
                                    returnValue = BreakoutPayload(paymentInfo, responsePayload)

                                Case Else
                                    _errorInfo = New ErrorInfo
                                    _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                    _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select
                        End If
                    End If
                End If
            End If

            ' Still 1 on every failure branch above, including a BreakoutPayload failure, so each
            ' failed call is logged once here.
            If returnValue = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If

            BulkCloudPaymentsStatus = returnValue

        Catch ex As Exception
            ' Any exception, including one raised by the calls above, is recorded and logged, and
            ' the method returns 1.
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "PRClientUpdatePayment.UpdatePayment() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            BulkCloudPaymentsStatus = 1
        End Try
    End Function

    ''' <summary>
    ''' Returns the recorded error through GetCopy, or a new ErrorInfo rather than Nothing when no
    ''' error has been recorded.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property
End Class
