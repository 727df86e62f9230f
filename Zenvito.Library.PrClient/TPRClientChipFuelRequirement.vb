''' <summary>
''' Asks PayRouter for the fuel restrictions of a card scheme and keeps the parsed fields for the
''' read-only properties. A call whose response fails the field-count check leaves the values from
''' any earlier call in place.
''' </summary>
Friend Class TPRClientChipFuelRequirement
    Private _session As PRClientSession

    Private _validationData As String = ""
    Private _commercialFuel As Boolean = False
    Private _registration As String = ""
    Private _supplementaryId As String = ""
    Private _dateTimeRestriction As String = ""
    Private _allowedProducts As String = ""
    Private _maxFillVolume As Integer = 0
    Private _countries As String = ""
    Private _requiredPrompts As String = ""

    Private _errorInfo As New Common.ErrorInfo

    ''' <summary>
    ''' This is the highest request field index, so the request carries FieldCountRequest + 1 = 1
    ''' field.
    ''' </summary>
    Private Const FieldCountRequest As Short = 0
    Private Const FieldCountResponse As Short = 7
    Private Enum ResponseFieldCount
        FieldCount_vOther = 7
        FieldCount_v71 = 8
        FieldCount_v95 = 9
    End Enum
    ''' <summary>
    ''' Indexes into the response fields. Indexes 0 to 6 are read from every version. Countries (7)
    ''' is read only from version 38 and required prompts (8) only from version 62, and each only
    ''' when the response holds that many fields.
    ''' </summary>
    Private Const ResponseFieldValidData As Short = 0
    Private Const ResponseFieldCommercialFuel As Short = 1
    Private Const ResponseFieldRegistration As Short = 2
    Private Const ResponseFieldSupplementaryId As Short = 3
    Private Const ResponseFieldDateTimeRestrict As Short = 4
    Private Const ResponseFieldAllowedProducts As Short = 5
    Private Const ResponseFieldMaxFillVolume As Short = 6
    Private Const ResponseFieldCountries As Short = 7
    Private Const ResponseFieldRequiredPrompts As Short = 8

    Public Sub New(ByRef session As PRClientSession)
        _session = session
    End Sub

    ''' <summary>
    ''' From protocol version 62 the payload is one CSV field holding the card scheme. Below 62 the
    ''' payload stays empty and the header alone makes the request. Both paths return 0.
    ''' </summary>
    Private Function BuildPayload(cardScheme As String, ByRef payload As String) As Integer
        Dim rtnCode As Integer = 1

        Dim fieldValues(0) As String
        Dim fieldCount As Integer = FieldCountRequest + 1
        Dim packet As New Common.CSVRecord()

        payload = ""
        If _session.Parameters.lSmProtocolVersion.Version >= 62 Then
            fieldValues(0) = cardScheme
            packet.BuildPacket(fieldValues, fieldCount, payload)
            rtnCode = 0
        Else
            rtnCode = 0
        End If

        Return rtnCode
    End Function

    ''' <summary>
    ''' Stores the response fields and returns 0, or sets error 30283 and returns 1 when too few
    ''' fields arrive.
    ''' </summary>
    Private Function BreakPayload(payload As String) As Integer
        Dim rtnCode As Integer = 1

        Dim fieldValues(-1) As String
        Dim packet As New Common.CSVRecord()
        Dim fieldCount As Integer = 0
        Dim minFields As Integer = 0

        ' Determine minimum number of fields in request based on version
        If _session.Parameters.lSmProtocolVersion.Version >= 38 Then
            minFields = ResponseFieldCount.FieldCount_v71 ' at least 8
        Else
            minFields = ResponseFieldCount.FieldCount_vOther ' at least 7
        End If

        ' Break out packet into separate fields
        payload = Common.TextUtils.ConvertNothingToString(payload)
        ' The payload was turned from Nothing into a string above, so BreakOutFields always gets a
        ' string.
        packet.BreakOutFields(fieldValues, fieldCount, payload)
        ' Only a minimum is enforced. Fields beyond minFields are optional and read only when
        ' present.
        If fieldCount < minFields Then
            _errorInfo.ErrorMessage = "Invalid number of fields in chip fuel requirement response packet"
            _errorInfo.ErrorNumber = ERRNO_SMCHIPFUELREQ_INVALIDFIELDSCOUNTRESPONSE
        Else
            ' Extract fields from the packet
            _validationData = fieldValues(ResponseFieldValidData)
            _commercialFuel = (fieldValues(ResponseFieldCommercialFuel) = "C")
            _registration = fieldValues(ResponseFieldRegistration)
            _supplementaryId = fieldValues(ResponseFieldSupplementaryId)
            _dateTimeRestriction = fieldValues(ResponseFieldDateTimeRestrict)
            _allowedProducts = fieldValues(ResponseFieldAllowedProducts)
            _maxFillVolume = Common.TextUtils.ConvertToInt(fieldValues(ResponseFieldMaxFillVolume))
            ' Product codes are logged in three-character steps. For example, "001002" logs
            ' PRODUCT=001 and PRODUCT=002. A length that is not a multiple of 3 skips the logging,
            ' but the string is still stored unchanged.
            If _allowedProducts.Length > 0 AndAlso AllowedProducts.Length Mod 3 = 0 Then
                'Allowed products are (and should) always be three digits.
                For index As Integer = 0 To _allowedProducts.Length - 1 Step 3
                    Dim productCode As String = Me._allowedProducts.Substring(index, 3)
                    TPRClientLog.Logit("PRODUCT=" & productCode, False)
                Next
            End If

            ' For version 38 and above, minFields already guarantees index 7. The fieldCount test
            ' also keeps the index inside the array.
            If _session.Parameters.lSmProtocolVersion.Version >= 38 AndAlso fieldCount > ResponseFieldCountries Then
                _countries = fieldValues(ResponseFieldCountries)
            End If

            ' minFields stays at 8 for version 62, so the ninth field can be absent. In that case
            ' _requiredPrompts keeps its earlier value, which is empty on a new instance.
            If _session.Parameters.lSmProtocolVersion.Version >= 62 AndAlso fieldCount > ResponseFieldRequiredPrompts Then
                _requiredPrompts = fieldValues(ResponseFieldRequiredPrompts)
            End If

            ' Return success
            rtnCode = 0
        End If

        Return rtnCode
    End Function

    ''' <summary>
    ''' Returns 0 on success and 1 on any failure, with details in ErrorInformation. Error and
    ''' terminate replies are checked before the payload is parsed. Any other packet type is treated
    ''' as the fuel-requirement reply.
    ''' </summary>
    Public Function FuelRequirement(cardScheme As String) As Integer
        Dim rtnCode As Integer = 1

        Dim strPayload As String = ""
        Dim strGoPacket As String = ""
        Dim strRespPacket As String = ""
        Dim strRespPayload As String = ""
        Dim strTemp As String = ""
        Dim transInfo As PRClientTransInfo = Nothing

        Dim header As New TPRHeaderPkt(_session)
        Dim payload As New TPRPayLoadPacket(_session)

        ' Build the request packet
        header.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
        header.lAttempt = 1
        header.lPktErrorCode = 0
        header.strClientId = _session.GetCurrentClientID
        header.strMerchantId = _session.GetCurrentMerchantID
        header.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCHIPFUELREQUIREMENT

        ' Build payload
        If BuildPayload(cardScheme, strPayload) <> 0 Then
            GoTo Cleanup
        End If
        ' The header length must match the payload appended after it. The length is 0 when the
        ' protocol is below 62.
        header.lPayLoadLength = strPayload.Length


        ' Build the packet, add the payload and send to PayRouter for processing
        header.BuildPacket(strGoPacket, False)
        transInfo = Nothing
        If _session.SendAndReceive(0,
                                   TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL,
                                   Common.TextUtils.Concatenate(strGoPacket, strPayload, "", "", "", "", "", "", "", "", "", "", "", "", ""),
                                   strRespPacket, strRespPayload, True, transInfo) <> 0 Then
            _errorInfo.ErrorMessage = _session.strErrorMessage
            _errorInfo.ErrorNumber = _session.lErrorCode
            GoTo Cleanup
        End If

        ' Break out the response packet header
        If header.BreakOutPacket(strRespPacket) <> 0 Then
            _errorInfo.ErrorMessage = header.strErrorMessage
            _errorInfo.ErrorNumber = header.lErrorCode
            GoTo Cleanup
        End If

        ' Check for an error packet returned from PayRouter
        If header.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR Then
            'An error occurred at the Payrouter
            If _session.BreakoutErrorMessage(strRespPayload, strTemp) <> 0 Then
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
            Else
                _errorInfo.ErrorNumber = header.lPktErrorCode
                _errorInfo.ErrorMessage = strTemp
            End If
            ' The code and message are passed both as the inputs and as the outputs, so the
            ' filtered values replace the raw ones.
            _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            GoTo Cleanup
        End If

        ' Check for a terminate request
        If header.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE Then
            'Payrouter wants to kill connection
            _errorInfo.ErrorMessage = "Connection to PayRouter closed"
            _errorInfo.ErrorNumber = PayRouter.PR_ERROR_CONNCLOSE
            GoTo Cleanup
        End If

        ' Continue to process response payload
        If BreakPayload(strRespPayload) <> 0 Then
            GoTo Cleanup
        End If

        ' Success
        rtnCode = 0

Cleanup:
        ' Only failures are logged. rtnCode is still 1 on every GoTo path.
        If rtnCode <> 0 Then TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)

        Return rtnCode
    End Function

    ''' <summary>
    ''' Get a copy of the error information
    ''' </summary>
    ''' <value>The current value of ErrorInformation</value>
    Public ReadOnly Property ErrorInformation As Common.ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New Common.ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get the validation data returned by the host
    ''' </summary>
    ''' <value>The current value of ValidationData</value>
    Public ReadOnly Property ValidationData As String
        Get
            Return _validationData
        End Get
    End Property

    ''' <summary>
    ''' Get whether this is commercial fuel
    ''' </summary>
    ''' <value>The current value of CommercialFuel</value>
    Public ReadOnly Property CommercialFuel As Boolean
        Get
            Return _commercialFuel
        End Get
    End Property

    ''' <summary>
    ''' Get the vehicle registration number
    ''' </summary>
    ''' <value>The current value of Registration</value>
    Public ReadOnly Property Registration As String
        Get
            Return _registration
        End Get
    End Property

    ''' <summary>
    ''' Get the supplementary ID. e.g. fleet number - optional
    ''' </summary>
    ''' <value>The current value of SupplementaryId</value>
    Public ReadOnly Property SupplementaryId As String
        Get
            Return _supplementaryId
        End Get
    End Property

    ''' <summary>
    ''' Get the last date and time the vehicle can refuel
    ''' </summary>
    ''' <value>The current value of DateTimeRestriction</value>
    Public ReadOnly Property DateTimeRestriction As String
        Get
            Return _dateTimeRestriction
        End Get
    End Property

    ''' <summary>
    ''' Get the _allowedProducts value
    ''' </summary>
    ''' <value>The current value of AllowedProducts</value>
    Public ReadOnly Property AllowedProducts As String
        Get
            Return _allowedProducts
        End Get
    End Property

    ''' <summary>
    ''' Get the maximum fill volulme
    ''' </summary>
    ''' <value>The current value of MaxFillVolume</value>
    Public ReadOnly Property MaxFillVolume As Integer
        Get
            Return _maxFillVolume
        End Get
    End Property

    ''' <summary>
    ''' Get the countries for which the details are valid
    ''' </summary>
    ''' <value>The current value of Countries</value>
    Public ReadOnly Property Countries As String
        Get
            Return _countries
        End Get
    End Property

    ''' <summary>
    ''' Get the colon seperated list of required prompts for customer entry
    ''' </summary>
    ''' <value>The current value of RequiredPrompt</value>
    Public ReadOnly Property RequiredPrompts As String
        Get
            Return _requiredPrompts
        End Get
    End Property

    ''' <summary>
    ''' RequiredPrompts is a colon-separated list of numeric DataType values. For example, "3:7"
    ''' requires entry for the prompts whose enum values are 3 and 7. An empty list splits into one
    ''' empty entry, which matches no number, so the result is False.
    ''' </summary>
    Public Function IsDataEntryRequired(prompt As TPRClientGetDataFromPed.DataType) As Boolean
        Dim entryRequired As Boolean = False

        Dim promptList As List(Of String) = _requiredPrompts.Split(":"c).ToList

        If (Not promptList Is Nothing) AndAlso promptList.Contains(Convert.ToString(CInt(prompt))) Then
            entryRequired = True
        End If

        Return entryRequired
    End Function
End Class
