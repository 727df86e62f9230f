' Asks the PIN entry device, through the session, for one typed value such as an expiry date or
' CV2, and returns the value together with the device details sent back with it. GetData builds a
' header and a CSV request from BuildPayload, whose field count depends on the session's protocol
' version. It then calls the session's SendAndReceive, checks the reply's packet type, and passes
' normal replies to BreakPayload. BreakPayload stores the value in _readData and pushes the serial
' number, PTID and TLV data into the session. Failures are kept in _errorInfo, which callers read
' as a copy.
Imports Zenvito.Library.Common

Friend Class TPRClientGetDataFromPed
    Private Const RTN_SUCCESS As Integer = 0
    Private _session As PRClientSession
    Private _readData As String = ""
    Private _errorInfo As New ErrorInfo
	Private Const FieldCountRequest As Short = 5
    Private Const FieldCountResponse As Short = 4

    ''' <summary>
    ''' These are request field counts. Version 48 or above adds a maximum-value field to the three
    ''' base fields.
    ''' </summary>
    Private Enum GetDataRequestFieldCount
        FieldCount_v36 = 3
        FieldCount_v81 = 4
    End Enum
    Enum DataType
        ExpiryDate = 1
        StartDate = 2
        IssueNumber = 3
        Cv2 = 4
        PostCode = 5
        AddressDigits = 6
        Mileage = 7
        Registration = 8
        SupplementaryId = 9
        VehicleCode = 10
        DriverCode = 11
        CashbackAmount = 12
        ClientReference = 13
        AdditionalInfo = 14
        UnEncryptedID = 15
        WorkOrder = 16
    End Enum
    ''' <summary>
    ''' Request and response positions within the CSV records; the response field count is
    ''' FieldCountResponse (4).
    ''' </summary>
    Const RequestFieldEntryType As Short = 0
    Const RequestFieldMinLength As Short = 1
    Const RequestFieldMaxLength As Short = 2
    Const RequestFieldMaxValue As Short = 3
    Const ResponseFieldData As Short = 0
    Const ResponseFieldTlvData As Short = 1
    Const ResponseFieldSerialNumber As Short = 2
    Const ResponseFieldPTid As Short = 3

    Sub New(ByRef session As PRClientSession)
        _session = session
    End Sub

    ''' <summary>
    ''' Returns 1 with only _errorInfo set, and payload left untouched, when a cashback prompt is
    ''' requested below protocol version 48. Otherwise it returns RTN_SUCCESS with payload set.
    ''' </summary>
    Private Function BuildPayload(ByVal type As DataType, ByVal minimumLength As Integer, ByVal maximumLength As Integer, ByVal maximumValue As Integer, ByRef payload As String) As Integer
        Dim rtn As Integer = 1
        Const sourceFunction = "TPRClientGetDataFromPed.BuildPayload"
        Dim dataArray() As String
        Dim numberOfFields As Integer = 0
        Dim csv As New CSVRecord()
        If type = DataType.CashbackAmount And CInt(_session.Parameters.lSmProtocolVersion.Version) < 48 Then
            _errorInfo.ErrorMessage = "Cashback prompt not supported for SmartManager protocol version less than 8.1"
            _errorInfo.ErrorNumber = ERRNO_GETDATAREQUEST_CASHBACKPROMPT
            Return rtn
        End If

        payload = ""
        If CInt(_session.Parameters.lSmProtocolVersion.Version) >= 48 Then
            numberOfFields = GetDataRequestFieldCount.FieldCount_v81
        Else
            numberOfFields = GetDataRequestFieldCount.FieldCount_v36
        End If
        ' ReDim takes an upper bound, so the array has one more slot than numberOfFields;
        ' csv.BuildPacket is told to use numberOfFields.
        ReDim dataArray(numberOfFields)

        ' CType on the enum yields its numeric value as text, so Cv2 is sent as "4".
        dataArray(RequestFieldEntryType) = CType(type, String)
        ' Str puts a leading space in front of non-negative numbers, so a minimum length of 3 is
        ' written as " 3".
        dataArray(RequestFieldMinLength) = Str(minimumLength)
        dataArray(RequestFieldMaxLength) = Str(maximumLength)

        If CInt(_session.Parameters.lSmProtocolVersion.Version) >= 48 Then
            dataArray(RequestFieldMaxValue) = Str(maximumValue)
        End If
        csv.BuildPacket(dataArray, numberOfFields, payload)

		rtn = RTN_SUCCESS
		Return rtn
	End Function

	''' <summary>
	''' Returns RTN_SUCCESS only when the reply has at least four fields. Any fields beyond the
	''' fourth are ignored.
	''' </summary>
	Private Function BreakPayload(ByVal payload As String) As Integer
        Const sourceFunction As String = "TPRClientGetDataFromPed.BreakPayload"
        Dim returnCode As Integer = 1
		Dim propResponses(-1) As String
		Dim cCSVRecord As New CSVRecord
        Dim numberOfFields As Integer = 0

        payload = TextUtils.ConvertNothingToString(payload)
		cCSVRecord.BreakOutFields(propResponses, numberOfFields, payload)

        If numberOfFields < FieldCountResponse Then
            _errorInfo.ErrorMessage = "Invalid number of fields in get data response packet"
            _errorInfo.ErrorNumber = ERRNO_SMGETDATA_INVALIDFIELDSCOUNTRESPONSE
        Else
            ' The session is updated only on this path, so a short reply changes neither _readData
            ' nor the device details.
            _readData = propResponses(ResponseFieldData)
			_session.SetPedSerialNumber(propResponses(ResponseFieldSerialNumber))
			_session.SetPedPtid(propResponses(ResponseFieldPTid))
			_session.AddCardHolderTlvData(propResponses(ResponseFieldTlvData), False)
			returnCode = RTN_SUCCESS
		End If

        Return returnCode
    End Function

    ''' <summary>
    ''' Returns RTN_SUCCESS (0) only when a normal reply is parsed. Every failure leaves a code and
    ''' message in _errorInfo and logs them. ReadData is cleared first, so it is empty after any
    ''' failed call.
    ''' </summary>
    Public Function GetData(ByVal type As DataType, ByVal minimumLength As Integer, ByVal maximumLength As Integer, Optional maximumValue As Integer = 0) As Integer
        Dim rtn As Integer = 1
		Dim cHead As TPRHeaderPkt
        Dim payload As String = ""
        Dim headerResponse As String = ""
        Dim pktResponse As String = ""
        Const sourceFunction As String = "TPRClientGetDataFromPed.GetData"
        Dim cPayLoad As TPRPayLoadPacket
        Dim outStringHex As String = ""

		cHead = New TPRHeaderPkt(_session)
		cPayLoad = New TPRPayLoadPacket(_session)
		_readData = ""

        cHead.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
		cHead.lAttempt = 1
		cHead.lPktErrorCode = 0
		cHead.strClientId = _session.GetCurrentClientID()
		cHead.strMerchantId = _session.GetCurrentMerchantID()
		cHead.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA

        ' If BuildPayload fails, nothing is sent and its error is the one logged.
        If BuildPayload(type, minimumLength, maximumLength, maximumValue, payload) = RTN_SUCCESS Then
            cHead.lPayLoadLength = payload.Length
			cHead.BuildPacket(headerResponse, False)
            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA, _
                                 TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, _
                                  TextUtils.Concatenate(headerResponse, payload), _
                                  outStringHex, _
                                  pktResponse, _
                                  True, _
                                  Nothing) <> RTN_SUCCESS Then
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
			Else
                ' The header is read from outStringHex, and its packet type then decides how
                ' pktResponse is handled: as an error, a terminate, or a data reply.
                If cHead.BreakOutPacket(outStringHex) <> RTN_SUCCESS Then
                    _errorInfo.ErrorMessage = cHead.strErrorMessage
                    _errorInfo.ErrorNumber = cHead.lErrorCode
                ElseIf cHead.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR Then

					' For an error packet, the header's packet error code is used along with the
					' message taken from the payload. FilterPayRouterError may then rewrite both
					' in place.
					Dim strErrMsg As String = ""

					'Break out the error message
                    If _session.BreakoutErrorMessage(pktResponse, strErrMsg) <> RTN_SUCCESS Then
                        _errorInfo.ErrorMessage = _session.strErrorMessage
                        _errorInfo.ErrorNumber = _session.lErrorCode
					Else
                        _errorInfo.ErrorNumber = cHead.lPktErrorCode
                        _errorInfo.ErrorMessage = strErrMsg
					End If

                    _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
				ElseIf cHead.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE Then
                    _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                    _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE
				Else
                    If BreakPayload(pktResponse) = RTN_SUCCESS Then
                        rtn = RTN_SUCCESS
                    End If
                End If
			End If
		End If

        ' This one check logs every failure path above, including the cashback rejection in
        ' BuildPayload.
        If rtn <> RTN_SUCCESS Then
            TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
        End If

        Return rtn
	End Function

    ''' <summary>
    ''' Returns a copy, so callers cannot change the stored error. It returns a new empty ErrorInfo
    ''' if none is held.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                ErrorInformation = New ErrorInfo
            Else
                ErrorInformation = _errorInfo.GetCopy()
            End If
        End Get
    End Property

    Public ReadOnly Property ReadData() As String
        Get
            ReadData = _readData
        End Get
    End Property
End Class
