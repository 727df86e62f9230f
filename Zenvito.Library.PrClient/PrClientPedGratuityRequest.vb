' Asks PayRouter for a gratuity amount for a sale and keeps the amount that comes back.
' GratuityRequest builds a six-field CSV payload from the currency, the sale amount and the
' session's gratuity prompt settings. It puts a header with blank client and merchant IDs in front
' and sends both through the session. A reply of the same packet type goes to BreakOutPayload,
' which keeps the reply's first field as the gratuity amount. On success the amount and a
' GratuityRequestSent flag are written into the session parameters. Failures are stored as
' ErrorInfo and logged, and methods return 0 on success and 1 on failure.
Imports Zenvito.Library.Common

Public Class PRClientPedGratuityRequest
    Private Const COMMS_STATUS_SUCCESS As Integer = 0
    Private Const COMMS_STATUS_FAIL As Integer = 1

    ''' <summary>
    ''' A new ErrorInfo replaces this on each failure, and it is never cleared on success.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _session As PRClientSession
    ''' <summary>
    ''' Starts at "0" and keeps its last value when a call fails before the reply is parsed.
    ''' </summary>
    Private _gratuityAmount As String = "0"

    ''' <summary>
    ''' The reply must hold at least this many fields. Only the first one is read.
    ''' </summary>
    Private Const RESPONSE_FIELDCOUNT_V1 As Integer = 1
    Private Enum RequestFieldCount
        FieldCount_v73 = 6
    End Enum

    ''' <summary>
    ''' Positions of each request field in the CSV record. Despite the FLDCNT prefix, these are
    ''' indices, not counts.
    ''' </summary>
    Private Const FLDCNT_CURRENCY_CODE As Int16 = 0
    Private Const FLDCNT_SALE_AMOUNT As Int16 = 1
    Private Const FLDCNT_GRATUITY_PROMPT_TYPE_OPTION As Int16 = 2
    Private Const FLDCNT_GRATUITY_PROMPT_TYPE_VALUE As Int16 = 3
    Private Const FLDCNT_GRATUITY_PROMPT_TYPE_ADDITIONAL_TEXT As Int16 = 4
    Private Const FLDCNT_MAX_GRATUITY_AMOUNT As Int16 = 5

    ''' <summary>
    ''' Index of the gratuity amount in the reply record.
    ''' </summary>
    Private Const FLDID_GRATUITYAMOUNT As Integer = 0

    Public Sub New(ByRef session As PRClientSession)

        _session = session

    End Sub

    ''' <summary>
    ''' Fills payload with the six-field CSV request. It always returns success, because
    ''' BuildPacket's result is not checked.
    ''' </summary>
    Private Function BuildPayload(ByRef payload As String, ByVal sCurrency As String, ByVal saleAmount As String) As Integer

        Dim fieldData(-1) As String
        Dim recordBuilder As New CSVRecord
        Dim requestFieldCount As Integer = CInt(PRClientPedGratuityRequest.RequestFieldCount.FieldCount_v73)
        ' ReDim takes the upper bound, so this gives indices 0 to 6. Indices 0 to 5 are filled,
        ' and 6 is passed as the field count.
        ReDim fieldData(requestFieldCount)

        payload = ""
        fieldData(FLDCNT_CURRENCY_CODE) = sCurrency
        fieldData(FLDCNT_SALE_AMOUNT) = saleAmount
        ' The prompt type, its percent values and the additional text come from the session
        ' parameters, not from the caller.
        fieldData(FLDCNT_GRATUITY_PROMPT_TYPE_OPTION) = _session.Parameters.GratuityPromptType
        fieldData(FLDCNT_GRATUITY_PROMPT_TYPE_VALUE) = _session.Parameters.GratuityPromptTypePercentValues
        fieldData(FLDCNT_GRATUITY_PROMPT_TYPE_ADDITIONAL_TEXT) = _session.Parameters.GratuityPromptTypeAdditionalText

        ' Convert the max gratuity amount and sale amount to long before adding them together.
        fieldData(FLDCNT_MAX_GRATUITY_AMOUNT) = (TextUtils.ConvertToLong(_session.Parameters.GratuityMaxAmount) + TextUtils.ConvertToLong(saleAmount)).ToString()

        ' Call the build packet method with the fieldData array and payload variables passed by reference.  The payload variable
        ' will be populted with the CSV record containing the fields stored in the fieldData array.
        recordBuilder.BuildPacket(fieldData, requestFieldCount, payload)

        Return COMMS_STATUS_SUCCESS

    End Function

    ''' <summary>
    ''' Takes the first reply field as the gratuity amount. It fails only when no field is detected.
    ''' </summary>
    Private Function BreakOutPayload(ByVal payload As String) As Integer

        Dim returnValue As Integer = COMMS_STATUS_FAIL

        Dim recordBreakOutTool As New CSVRecord
        Dim fieldData(-1) As String
        Dim numDetectedFields As Integer
        Dim numExpectedFields As Integer

        numExpectedFields = RESPONSE_FIELDCOUNT_V1

        ' BreakOutFields' own return value is ignored; only the detected field count is checked.
        recordBreakOutTool.BreakOutFields(fieldData, numDetectedFields, payload)

        ' This failure is logged here with a fixed error number, and logged again by
        ' GratuityRequest.
        If (numDetectedFields < numExpectedFields) Then
            Call TPRClientLog.LogErrorCodeAndMsg(30292, "Invalid number of fields in ped devioe info response packet")
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Invalid number of fields in ped devioe info response packet"
            _errorInfo.ErrorNumber = 30292
        Else
            ' The amount is kept as text exactly as received, with no numeric check.
            _gratuityAmount = fieldData(FLDID_GRATUITYAMOUNT)
            returnValue = COMMS_STATUS_SUCCESS
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Returns 0 only when a gratuity-amount reply arrives and its payload parses. Every other
    ''' outcome returns 1 and sets ErrorInformation.
    ''' </summary>
    Public Function GratuityRequest(ByVal sCurrency As String, ByVal saleAmount As String) As Integer

        Dim returnValue As Integer = COMMS_STATUS_FAIL

        Try
            Dim fixedHeaderPacketBuilder As New TPRHeaderPkt(_session)
            Dim strFixedHeaderPacket As String = ""
            Dim strPayloadPacket As String = ""
            Dim strReplyFixedHeaderPacket As String = ""
            Dim strReplyPayloadPacket As String = ""
            Dim strReplyErrorMessage As String = ""
            Dim respTransInfo As PRClientTransInfo = Nothing

            ' Only the session's presence and its connection are checked; login state and offline
            ' mode are not.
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
                BuildPayload(strPayloadPacket, sCurrency, saleAmount)

                fixedHeaderPacketBuilder.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITYAMOUNTREQUEST
                fixedHeaderPacketBuilder.lPayLoadLength = Len(strPayloadPacket)
                fixedHeaderPacketBuilder.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                fixedHeaderPacketBuilder.lAttempt = 1
                fixedHeaderPacketBuilder.lPktErrorCode = 0
                ' The client and merchant IDs are sent empty for this request, instead of being
                ' taken from the session.
                fixedHeaderPacketBuilder.strClientId = ""
                fixedHeaderPacketBuilder.strMerchantId = ""

                If (fixedHeaderPacketBuilder.BuildPacket(strFixedHeaderPacket, False) <> COMMS_STATUS_SUCCESS) Then
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = fixedHeaderPacketBuilder.strErrorMessage
                    _errorInfo.ErrorNumber = fixedHeaderPacketBuilder.lErrorCode
                    'Send it
                Else
                    ' The request's own packet type and the general timeout are passed in. The
                    ' reply header and payload come back in separate strings.
                    If (_session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITYAMOUNTREQUEST, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, strFixedHeaderPacket & strPayloadPacket, strReplyFixedHeaderPacket, strReplyPayloadPacket, True, respTransInfo) <> COMMS_STATUS_SUCCESS) Then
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
                        ' lPacketType is the reply's type.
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

                                _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)

                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                _errorInfo = New ErrorInfo
                                _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE

                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITYAMOUNTREQUEST
                                returnValue = BreakOutPayload(strReplyPayloadPacket)
                                If returnValue = COMMS_STATUS_SUCCESS Then
                                    ' The parsed amount is copied into the session parameters
                                    ' through the GratuityAmount property, and the request is
                                    ' flagged as sent.
                                    _session.Parameters.GratuityAmount = GratuityAmount
                                    _session.Parameters.GratuityRequestSent = True
                                End If

                            Case Else
                                _errorInfo = New ErrorInfo
                                _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                        End Select
                    End If
                End If
            End If

            ' Every failing branch above assigns _errorInfo, so it is set whenever this log call
            ' runs.
            If returnValue = COMMS_STATUS_FAIL Then
                Call TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If

            GratuityRequest = returnValue
        Catch ex As Exception
            ' An exception is recorded here but not logged, because the log call sits inside the
            ' Try.
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "PRClientPedGratuityRequest.GratuityRequest() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            GratuityRequest = COMMS_STATUS_FAIL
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
    ''' A value set by the caller is not sent in the request, and the next successful reply
    ''' overwrites it.
    ''' </summary>
    Public Property GratuityAmount() As String
        Get
            Return _gratuityAmount
        End Get
        Set(ByVal Value As String)
            _gratuityAmount = Value
        End Set
    End Property


End Class
