' Drives a client's payment work by exchanging IFSF XML messages with a Guardian server over
' sockets. Each public operation (ProcessTransaction, VoidTransaction, GenerateReport) first
' starts a local listener for device requests. It then serializes a card or service request into
' _deserializedXML, connects, sends, waits up to 300 seconds for the reply, disconnects and stops
' the listener. While it waits, the server can connect to the listener: each incoming message is
' deserialized into shared fields, turned into a ClientInstruction for the caller's delegate, and
' answered with a DeviceResponse on that same connection. Card responses are mapped back into
' TransactionInfo, converting decimal amounts to and from whole cents.
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Communications
Imports Zenvito.Library.IfsfPacket
Imports System.Threading
Imports System.Text
Imports Zenvito.Library.Common.TextUtils
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports Zenvito.Library.Common.FileSystem

''' <summary>
''' State for an operation lives in fields that the next operation or incoming connection
''' overwrites: the outgoing request text, the outgoing device and protocol, and the last
''' deserialized device request.
''' </summary>
Friend Class IfsfGuardianProcessor
  'The addin used communicates to the guardian service via the send/read pattern
  'The GuardianService raises an event to display messages on screen.
  'When pinpad keys are pressed, this processor loads the response to the xml file read by GuardianService


  Dim _processClientInstruction As GuardianClientUtils.ProcessClientInstruction
  Dim _errorInfo As ErrorInfo
  Dim _configuration As GuardianConfig

  Dim _deviceRequestListener As System.Threading.Thread
  Dim _socketListenerParams As SocketListenerParameters
  Dim _deviceRequestListenerPort As Integer = 0
  Dim _xsdLocation As String = ""
  Dim _socketListener As SocketListener
  Dim _protocol As XmlProtocol
  Dim _protocolParameters As XmlProtocolParameters
  ''' <summary>
  ''' GetObjectfromXML sets this from an incoming listener message and ProcessRequest reads it,
  ''' casting it by _requestType; the two are written together and must both be set before
  ''' ProcessRequest runs.
  ''' </summary>
  Dim _deserializedObject As Object = Nothing
  Dim _requestType As IFSFConstants.RequestType
  Dim _device As Device
  ''' <summary>
  ''' One serializer serves outgoing CardRequest, ServiceRequest and DeviceResponse documents and
  ''' the service response parse; ResponseXML is read right after each CreateXMLFromObject call,
  ''' before another call can replace it.
  ''' </summary>
  Dim _ifsfUtils As New IFSFUtils
  ''' <summary>
  ''' Holds the serialized outgoing request XML. BuildCardServiceRequest, VoidTransaction and
  ''' GenerateReport fill it, and SendRequest sends it, refusing when it is empty.
  ''' </summary>
  Dim _deserializedXML As String = ""
  ''' <summary>
  ''' BuildCardServiceRequest copies the two "First" cancel flags into the card request's private
  ''' data, so callers set them through the properties before ProcessTransaction.
  ''' </summary>
  Dim _canCancelTransactionFirst As Boolean = False
  Dim _cancelTransactionFirst As Boolean = False
  Dim _canCancelTransactionSecond As Boolean = False
  Dim _cancelTransactionSecond As Boolean = False


  ''' <summary>
  ''' If either argument is Nothing, the error is logged and the instance keeps no delegate or
  ''' configuration, and logging is not initialised.
  ''' </summary>
  Public Sub New(ByVal processClientInstruction As GuardianClientUtils.ProcessClientInstruction, ByRef configuration As GuardianConfig)
    If processClientInstruction Is Nothing Or configuration Is Nothing Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
      Return
    End If

    _processClientInstruction = processClientInstruction
    _configuration = configuration

    ' The log path is the configured folder passed through ParsePath, followed directly by the
    ' file name; no separator is added here.
    ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, ParsePath(_configuration.ClientConfig.LogFileLocation) & _configuration.ClientConfig.LogFileName)

  End Sub

  Private Function StartDeviceRequestListener() As Integer
    'starts a thread to listen for devicerequest messages from the server
    _deviceRequestListener = New System.Threading.Thread(AddressOf OnStartDeviceRequesterListener)
    ' The listener is created and started on the new thread, which is waited for, so the server's
    ' device requests find it and the read that follows can stop it. This always returns 0.
    _deviceRequestListener.Start()
    _deviceRequestListener.Join()

    Return 0
  End Function

  Private Function StopDeviceRequestListener() As Integer
    Dim retVal As Integer = 0

    ' The listener is created on its own thread in OnStartDeviceRequesterListener. It can still
    ' be Nothing here if that thread threw before creating it.
    If Not _socketListener Is Nothing Then
      _socketListener.StopServer()
    End If

    Return retVal
  End Function

  ''' <summary>
  ''' Returns 0 on success and 1 if Connect throws. _device is assigned before the connect attempt,
  ''' so after a failure it exists but is unconnected, which SendRequest detects through Connected.
  ''' </summary>
  Private Function ConnectToGuardianService() As Integer
    Dim retVal As Integer = 1
    Dim params As New SocketDeviceParameters

    params.RemoteIpAddress = _configuration.ClientConfig.ServerIPAddress
    params.RemotePortNumber = _configuration.ClientConfig.ServerPort
    params.MaxReadTimeout = 30

    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Connecting to GuardianServer (Card Request Socket)")

    ' CleanPacket is handed to the Device as its packet hook; it returns 0 without setting the
    ' output.
    _device = New Device(params, AddressOf CleanPacket)
    _device.Configure()

    _protocolParameters = New XmlProtocolParameters
    _protocolParameters.XSDLocation = _configuration.ClientConfig.XsdLocation
    _protocolParameters.ReadPacketTimeout = _configuration.ClientConfig.ReadPacketTimeout

    ' OPIM integration switches the protocol into its OPI mode; HandleDeviceRequest applies the
    ' same rule to listener connections.
    If _configuration.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.OPIM Then
      _protocolParameters.IsOPIImplementation = True
    Else
      _protocolParameters.IsOPIImplementation = False
    End If

    Try
      _device.Connect()
      _protocol = New XmlProtocol(_device, _protocolParameters)
      retVal = 0
    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
      retVal = 1
    End Try

    Return retVal

  End Function

  ''' <summary>
  ''' Returns whatever Device.Disconnect reports; every caller ignores the value.
  ''' </summary>
  Private Function DisconnectFromGuardianService() As Integer
    Return _device.Disconnect()
  End Function

  ''' <summary>
  ''' Returns 0 once the request is filled and serialized into _deserializedXML, and 1 if any step
  ''' throws, which includes a bad currency name or a malformed product string.
  ''' </summary>
  Private Function BuildCardServiceRequest(ByRef transInfo As TransactionData.TransactionInfo, ByVal cardRequest As CardServiceRequest) As Integer
    'Goes through the loaded data and populates as many fields as possible according to
    'the IFSF spec. This will be used as a guide but it shouldn't be assumed that
    'every field is used


    Dim retVal As Integer = 1

    Try
      ' Purchase sends authorisation with completion, Refund a refund, Preauth authorisation only,
      ' and Preauth_Complete a completion. Any other type is sent as Other.
      If transInfo.TransType = TransactionData.TransactionInfo.TransactionType.Purchase Then
        cardRequest.RequestType = CardRequestType.AuthorisationRequestAndCompletion
      ElseIf transInfo.TransType = TransactionData.TransactionInfo.TransactionType.Refund Then
        cardRequest.RequestType = CardRequestType.Refund
      ElseIf transInfo.TransType = TransactionData.TransactionInfo.TransactionType.Preauth Then
        cardRequest.RequestType = CardRequestType.AuthorisationRequest
      ElseIf transInfo.TransType = TransactionData.TransactionInfo.TransactionType.Preauth_Complete Then
        cardRequest.RequestType = CardRequestType.AuthorisationCompletionRequest
      Else
        cardRequest.RequestType = CardRequestType.Other
      End If

      cardRequest.ApplicationSender = "Guardian Client" 'Client Name
      ' RequestID "1" is the same value CreateDeviceResponse puts on its replies.
      cardRequest.RequestID = "1"

      Dim requestedTotalAmount As New CardServiceRequestTotalAmount
      Dim cashAmount As Decimal = 0.0

      If Not transInfo.CashAmount Is Nothing Then
        ' CashAmount is in cents, so "500" becomes 5.00; the same value is added to TotalAmount
        ' and is also sent on its own as CashbackAmount.
        cashAmount = CDec(ConvertToInt(transInfo.CashAmount) / 100)
      End If
      ' TransactionAmount is in cents: 1250 with cash "500" gives 12.50 + 5.00 = 17.50 as
      ' TotalAmount.
      requestedTotalAmount.Value = CDec(CInt(transInfo.TransactionAmount) / 100) + cashAmount
      requestedTotalAmount.CurrencySpecified = True
      ' MerchantsCurrency must be the name of a CurrencyCode member; Enum.Parse throws otherwise,
      ' and the method then returns 1.
      requestedTotalAmount.Currency = [Enum].Parse(GetType(CurrencyCode), _configuration.ServerConfig.MerchantsCurrency)
      cardRequest.TotalAmount = requestedTotalAmount


      'Only options are Sale, Preauth and Void (Preauth requires additional TxnReference)
      'The merchant may provide additional information in the ReferenceText fields.
      'This will be ignored except for the purpose of cross-referencing the TransactionIdentifier's
      Dim cardServiceOriginalTransaction As New CardServiceRequestOriginalTransaction
      cardServiceOriginalTransaction.TimeStamp = Now
      cardRequest.OriginalTransaction = cardServiceOriginalTransaction

      If transInfo.FuelProductInfo.TransactionProductCount > 0 Then
        Dim saleItem As New CardServiceRequestSaleItem
        Dim strItems As String = transInfo.FuelProductInfo.BuildTransactionProductString().Trim
        Dim strProducts() As String = New String() {}
        Dim strItemFields() As String = New String() {}

        ' Products are separated by ASCII 30 (record separator), and the fields within each
        ' product are split on ASCII 28 (file separator) below.
        strProducts = strItems.Split(Convert.ToChar(CShort(30)))


        'Ref ApplicationSpecification.pdf 8.9.3.1 (SaleItem)
        'Price/Quantity/amount (omit or transmit all 3 = all 3 must add up)
        'Ements: Amount, TaxAmount

        ' Original:
        ' .Amount = get Price * rounded quantity (to nearest 0.1 litre if units in litres)
        ' .Quantity = unrounded actual quantity from pump
        ' .validatedAmount = Amount - Fleetcard discount applied (per unit or per transaction)

        ' Here, just echo back .Amount and .Quantity from original request
        ' Rounding should have been done by caller, before filling in TransInfo2 - not here
        For i As Integer = 0 To transInfo.FuelProductInfo.TransactionProductCount - 1
          ' SaleItem grows by one on each pass. The loop bound comes from TransactionProductCount,
          ' so the product string must hold at least that many records, or strProducts(i) throws
          ' and the build returns 1.
          ReDim Preserve cardRequest.SaleItem(i)
          cardRequest.SaleItem(i) = New CardServiceRequestSaleItem
          strItemFields = strProducts(i).Split(Convert.ToChar(CShort(28)))

          ' A product with fewer than three fields is left as an empty SaleItem.
          If strItemFields.Count > 2 Then
            cardRequest.SaleItem(i).ProductCode = strItemFields(0)
            ' Field 1 is the amount in cents and field 2 the quantity: "P1<28>4500<28>3000" gives
            ' Amount 45.00, and with a volume above zero it gives Quantity 30.00 litres; without a
            ' volume the quantity stays a whole 3000 with no unit.
            cardRequest.SaleItem(i).Amount = CDec(CInt(strItemFields(1)) / 100)


            ' The volume test reads FuelProductInfo directly rather than the split string, and it
            ' alone decides between litres in hundredths and a plain count.
            If ConvertToDouble(transInfo.FuelProductInfo.GetTransactionProductField(i, FuelProductInfo.FuelTransactionProductFields.ProductVolume)) > 0 Then
              cardRequest.SaleItem(i).Quantity = CDec(CInt(strItemFields(2)) / 100)
              cardRequest.SaleItem(i).UnitMeasure = UnitOfMeasureCode.Litre
              cardRequest.SaleItem(i).UnitMeasureSpecified = True
            Else
              cardRequest.SaleItem(i).Quantity = CDec(CInt(strItemFields(2)))
            End If

            cardRequest.SaleItem(i).QuantitySpecified = True 'true only if quantity present in package
          End If
        Next
      End If


      cardRequest.PrivateData = New CardServiceRequestPrivateData
      cardRequest.PrivateData.TokenID = transInfo.Token
      cardRequest.PrivateData.ExpiryDate = transInfo.ExpiryDate

      ' Only ECR-originated sales or refunds set mode "E"; every other mode leaves TransactionMode
      ' unset.
      If transInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.SaleOrRefundFromECR Then
        cardRequest.PrivateData.TransactionMode = "E"
      End If

      cardRequest.PrivateData.TestCaseId = transInfo.TestCaseId
      cardRequest.PrivateData.GuardianConfigId = transInfo.GuardianConfigId
      cardRequest.PrivateData.PosReference = transInfo.ReferenceText1

      ' Only the "First" cancel flags are sent on the card request.
      cardRequest.PrivateData.CanCancelTransaction = _canCancelTransactionFirst
      cardRequest.PrivateData.CancelTransaction = _cancelTransactionFirst
      cardRequest.PrivateData.TransactionRRN = transInfo.MerchantReferenceNumber

      cardRequest.PrivateData.CashbackAmount = cashAmount

      _ifsfUtils.CreateXMLFromObject(cardRequest, "CardRequest")
      _deserializedXML = _ifsfUtils.ResponseXML.Trim

      retVal = 0

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
    End Try

    Return retVal

  End Function

  ''' <summary>
  ''' Shared, so that SocketGuardianProcessor reads the server's card service responses the same way.
  ''' </summary>
  Friend Shared Function BreakOutCardServiceResponse(ByVal packet As String, ByRef transInfo As TransactionData.TransactionInfo) As Integer
    ' Returns 1 when BreakoutPacket reports 1, else 0. Exceptions from absent response parts are
    ' not caught here; in ReadCardServiceResponse they are logged by its Try, and fields assigned
    ' before the failure keep their new values.
    Dim retVal As Integer = 1
    Dim cardResponse As CardServiceResponse
    Dim utils As New IFSFUtils

    If utils.BreakoutPacket(packet) = 1 Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed to deserialize card service response ", 0, New ErrorInfo)
      Return retVal
    End If

    cardResponse = CType(utils.DeserializedObject, CardServiceResponse)

    ' Converts back to cents: a total of 17.50 becomes 1750.
    transInfo.TransactionAmount = ConvertToDouble(cardResponse.Tender.TotalAmount.Value) * 100

    ' TransType becomes Cashback only when the response flags a cashback amount; otherwise the
    ' caller's type is kept.
    If cardResponse.Tender.TotalAmount.CashBackAmountSpecified = True Then
      transInfo.TransType = TransactionData.TransactionInfo.TransactionType.Cashback
      transInfo.CashAmount = ConvertToDouble(cardResponse.Tender.TotalAmount.CashBackAmount) * 100
    End If

    transInfo.CardScheme = cardResponse.Tender.Authorization.CardCircuit
    ' CInt throws on a non-numeric reference, which stops the mapping with earlier fields already
    ' written.
    transInfo.TransactionReference = CInt(cardResponse.Tender.Authorization.TransactionRefNo)

    'Assign Loyalty information
    transInfo.FuelProductInfo.DisallowedProducts = cardResponse.Tender.Authorization.DisallowedFueldProducts

    transInfo.TerminalId = cardResponse.Terminal.TerminalID
    transInfo.MerchantNumber = cardResponse.Tender.Authorization.Merchant
    transInfo.AuthorisationCode = cardResponse.Tender.Authorization.ApprovalCode

    ' A six-character IIN is combined with the PAN into a 16-character card number. An IIN of any
    ' other length leaves CardNumber as it was, and a missing IIN uses a fixed prefix instead.
    If cardResponse.Tender.Authorization.PanIIN IsNot Nothing Then
      If cardResponse.Tender.Authorization.PanIIN.Length = 6 Then
        transInfo.CardNumber = ObscureData.ConstructCardNumber(cardResponse.Tender.Authorization.PanIIN, cardResponse.Tender.Authorization.CardPAN, 16)
      End If
    Else
      transInfo.CardNumber = ObscureData.ConstructCardNumber("000000", cardResponse.Tender.Authorization.CardPAN, 16)
    End If


    ' Non-fuel cards are classed Taxonly, and their bunker, odometer and registration fields are
    ' left untouched.
    If cardResponse.Tender.Authorization.IsFuelCard = True Then
      transInfo.CardClassification = TransactionData.TransactionInfo.CardClass.FuelCard
      transInfo.FuelBunkerCard = cardResponse.Tender.Authorization.IsBunkered
      transInfo.OdometerReading = CInt(cardResponse.Tender.Authorization.OdometerReading)
      transInfo.RegistrationNumber = cardResponse.Tender.Authorization.CarRegistration
    Else
      transInfo.CardClassification = TransactionData.TransactionInfo.CardClass.Taxonly
    End If

    ' The method of pay is compared upper-cased, so "tap" and "TAP" both mean contactless; any
    ' unlisted value, including an empty one, counts as manual entry.
    Dim strMoP As String = cardResponse.Tender.Authorization.MethodOfPay.ToUpper

    Select Case strMoP
      Case "CHIP"
        transInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.InsertedChip
      Case "SWIPE"
        transInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.MagStripe
      Case "TAP"
        transInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.ContactlessOrRFID
      Case Else
        transInfo.DataEntry = TransactionData.TransactionInfo.DataEntryType.Manual
    End Select

    transInfo.TrackingToken = cardResponse.Tender.Authorization.TrackingToken
    transInfo.DonationAmount = ConvertToDouble(cardResponse.Tender.Authorization.DonationAmount) * 100
    transInfo.GratuityAmount = ConvertToDouble(cardResponse.Tender.Authorization.GratuityAmount) * 100
    transInfo.MerchantReferenceNumber = cardResponse.Tender.Authorization.TransRRN

    ' Any result other than Approved is refined by the response code: "D" gives Unknown, "C" gives
    ' AwaitingVoid, and anything else gives Declined.
    Select Case cardResponse.OverallResult
      Case RequestResultType.Approved
        transInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.Approved
      Case Else
        Select Case cardResponse.Tender.Authorization.ResponseCode
          Case "D"
            transInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.Unknown
          Case "C"
            transInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.AwaitingVoid
          Case Else
            transInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.Declined
        End Select

    End Select

    retVal = 0

    Return retVal

  End Function

  ''' <summary>
  ''' Returns 0 only when the outgoing device exists and is connected, _deserializedXML is not
  ''' empty, and SendPacket does not throw.
  ''' </summary>
  Private Function SendRequest() As Integer
    Dim retVal As Integer = 1

    If Not _device Is Nothing Then
      If _device.Connected = True Then
        If _deserializedXML = "" Then
          Return retVal
        End If
      Else
        Return retVal
      End If

      Try
        _protocol.SendPacket(_deserializedXML)
        retVal = 0
      Catch ex As Exception
        ApplicationLog.LogException(ex, 0, New ErrorInfo)
      End Try
    Else
      Return retVal
    End If

    Return retVal
  End Function

  ''' <summary>
  ''' Polls for up to 300 seconds: Cancel, Retry and empty Success packets loop again, an Error
  ''' status ends the wait, and the first non-empty packet is parsed into transInfo and ends it
  ''' either way. Returns 0 only after a successful parse.
  ''' </summary>
  Private Function ReadCardServiceResponse(ByRef transInfo As TransactionData.TransactionInfo) As Integer
    Dim retVal As Integer = 1
    Dim packet As String = ""
    Dim success As Boolean = False
    Dim failure As Boolean = False

    Try
      Dim readDeadline As DateTime = DateTime.Now.AddSeconds(300)

      While readDeadline > DateTime.Now And Not success And Not failure
        Select Case _protocol.ReadPacket(packet)
          Case ProtocolReadPacketStatus.Error
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading reponse from server", 0, New ErrorInfo)
            failure = True
          Case ProtocolReadPacketStatus.Success
            If packet.Trim <> "" Then
              If BreakOutCardServiceResponse(packet, transInfo) = 1 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed to break card service response packet", 0, _errorInfo)
                failure = True
              Else
                success = True
                retVal = 0
              End If
            End If
          Case ProtocolReadPacketStatus.Cancel
          Case ProtocolReadPacketStatus.Retry
        End Select
      End While
      ' The listener is stopped as soon as the reply arrives or the wait ends. If _socketListener
      ' is Nothing, the exception is logged and retVal keeps its value.
      _socketListener.StopServer()
    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
    End Try

    Return retVal
  End Function

  ''' <summary>
  ''' Uses the same wait loop as ReadCardServiceResponse but hands back the raw packet unparsed, for
  ''' GenerateReport to deserialize.
  ''' </summary>
  Private Function ReadServiceResponse(ByRef packet As String) As Integer
    Dim retVal As Integer = 1
    Dim success As Boolean = False
    Dim failure As Boolean = False

    Try
      Dim readDeadline As DateTime = DateTime.Now.AddSeconds(300)

      While readDeadline > DateTime.Now And Not success And Not failure
        Select Case _protocol.ReadPacket(packet)
          Case ProtocolReadPacketStatus.Error
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading reponse from server", 0, New ErrorInfo)
            failure = True
          Case ProtocolReadPacketStatus.Success
            If packet.Trim <> "" Then
              success = True
              retVal = 0
            End If
          Case ProtocolReadPacketStatus.Cancel
          Case ProtocolReadPacketStatus.Retry
        End Select
      End While
      _socketListener.StopServer()
    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
    End Try

    Return retVal
  End Function

  ''' <summary>
  ''' Reads the port and XSD path from configuration and stores _xsdLocation, which
  ''' HandleDeviceRequest later uses for each connection; any failure is logged and leaves
  ''' _socketListener unset.
  ''' </summary>
  Private Sub OnStartDeviceRequesterListener()
    'waits for devicerequest transactions
    'if a device request is received, enter
    'into an interactive state with the client user

    Try


      _socketListenerParams = New SocketListenerParameters
      _deviceRequestListenerPort = _configuration.ClientConfig.ListenerPort
      _socketListenerParams.PortNumber = _deviceRequestListenerPort
      _xsdLocation = _configuration.ClientConfig.XsdLocation

      _socketListenerParams.XSDLocation = _xsdLocation

      _socketListener = New SocketListener(_socketListenerParams, AddressOf HandleDeviceRequest)
      _socketListener.StartServer()

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
    End Try

  End Sub

  ''' <summary>
  ''' SocketListener calls this for each incoming connection. It builds a protocol for that socket,
  ''' reads one packet, deserializes it into the shared fields, processes it and disconnects. It
  ''' returns 0 whenever the disconnect completes without an exception, whatever the read or
  ''' processing gave, and 1 only if something throws.
  ''' </summary>
  Private Function HandleDeviceRequest(ByRef socket As Device) As Integer

    Dim retVal As Integer = 1
    Dim socketString As String = ""

    Dim protocolParams As New XmlProtocolParameters


    ' Local copy of _device for instance handling this DeviceRequest
    Try
      protocolParams.XSDLocation = _xsdLocation
      protocolParams.ReadPacketTimeout = _configuration.ClientConfig.ReadPacketTimeout

      If _configuration.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.OPIM Then
        protocolParams.IsOPIImplementation = True
      Else
        protocolParams.IsOPIImplementation = False
      End If

      Dim protocol As XmlProtocol = New XmlProtocol(socket, protocolParams)

      If SocketRead(socketString, protocol) = 0 Then
        retVal = GetObjectfromXML(socketString)
        If retVal = 0 Then
          retVal = ProcessRequest(protocol)
        End If
      End If
      socket.Disconnect()
      retVal = 0
    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
    End Try

    Return retVal

  End Function

  ''' <summary>
  ''' Loops with no time limit until ReadPacket gives a non-empty Success (returns 0) or Error or
  ''' Cancel (logged, returns 1); Retry and empty Success packets are read again.
  ''' </summary>
  Private Function SocketRead(ByRef packet As String, ByRef protocol As XmlProtocol) As Integer
    Dim retVal As Integer = 1
    Dim resp As Integer = 0
    Dim success As Boolean = False

    While success = False
      resp = protocol.ReadPacket(packet)

      If resp = ProtocolReadPacketStatus.Success AndAlso packet.Trim() <> "" Then
        retVal = 0
        success = True
      ElseIf resp = ProtocolReadPacketStatus.Error Or resp = ProtocolReadPacketStatus.Cancel Then
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, String.Format("protocol.ReadPacket returned 'Return : {0} on {1}'", resp, IIf(resp = ProtocolReadPacketStatus.Error, "error", "cancel")))
        success = True
      End If
    End While

    ' DoEvents processes pending Windows messages before returning.
    Application.DoEvents()

    Return retVal
  End Function

  ''' <summary>
  ''' Returns 0 when a deserialized object was produced; the status BreakoutPacket itself returns is
  ''' not checked.
  ''' </summary>
  Private Function GetObjectfromXML(ByVal buffer As String) As Integer
    Dim retVal As Integer = 1
    Dim deserializer As New IFSFUtils

    Try
      deserializer.BreakoutPacket(buffer)

      _requestType = deserializer.TypeofRequest
      _deserializedObject = deserializer.DeserializedObject

      If _deserializedObject IsNot Nothing Then
        retVal = 0
      End If
    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
    End Try

    Return retVal
  End Function

  ''' <summary>
  ''' Only Input and Output device requests go on to InterpretDeviceRequest, which also sends the
  ''' reply; status, abort and card messages get no reply from this class.
  ''' </summary>
  Private Function ProcessRequest(ByRef protocol As XmlProtocol) As Integer
    Dim retVal As Integer = 1
    Dim request As DeviceRequest
    Dim cardResponse As CardServiceResponse

    Try
      Select Case _requestType
        Case IFSFConstants.RequestType.DeviceRequest
          request = CType(_deserializedObject, DeviceRequest)

          Select Case request.RequestType

            Case DeviceRequestType.Status
            Case DeviceRequestType.StatusRequestSupport
            Case DeviceRequestType.StatusReport
            Case DeviceRequestType.DeviceAbort
            Case DeviceRequestType.Input, DeviceRequestType.Output

              InterpretDeviceRequest(request, protocol)

          End Select
        Case IFSFConstants.RequestType.CardRequest
        Case IFSFConstants.RequestType.CardResponse
          cardResponse = CType(_deserializedObject, CardServiceResponse)
      End Select

    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
    End Try

    Return retVal
  End Function

  Private Function InterpretDeviceRequest(ByRef request As DeviceRequest, ByRef protocol As XmlProtocol) As ClientInstruction
    Dim retVal As New ClientInstruction
    Dim instruction As ClientInstruction
    Dim returnStrings() As String = New String() {""}

    ' idx counts collected lines starting from -1, and returnStrings starts with one empty entry;
    ' when no lines arrive, idx stays -1 and no message is set.
    Dim idx As Integer = -1

    Try
      instruction = New ClientInstruction
      instruction.QuestionType = request.QuestionType
      instruction.DataEntryType = request.DataEntryType
      instruction.ReceiptType = request.ReceiptType

      If request.RequestType = DeviceRequestType.Input Then
        If Not request.Input.Command Is Nothing Then

          ' Numeric with Length 0 is a plain number, and any other Length makes it a currency
          ' entry; both keep the command's minimum and maximum lengths.
          If request.Input.Command.Value = CommandType.Numeric Then  'Numeric and Transparent are the same thing
            instruction.Instruction = ClientInstruction.InstructionType.GetValue
            If request.Input.Command.Length = 0 Then
              instruction.ValueType = ClientInstruction.GetValueType.Numeric
            Else
              instruction.ValueType = ClientInstruction.GetValueType.Currency
            End If
            instruction.MinValueLength = request.Input.Command.MinLength
            instruction.MaxValueLength = request.Input.Command.MaxLength

          ElseIf request.Input.Command.Value = CommandType.Alphanumeric Then
            instruction.Instruction = ClientInstruction.InstructionType.GetValue
            instruction.ValueType = ClientInstruction.GetValueType.AlphaNumeric
            instruction.MinValueLength = request.Input.Command.MinLength
            instruction.MaxValueLength = request.Input.Command.MaxLength
          ElseIf request.Input.Command.Value = CommandType.Question Then
            instruction.Instruction = ClientInstruction.InstructionType.AskQuestion
          ElseIf request.Input.Command.Value = CommandType.MsgOk Then
            instruction.Instruction = ClientInstruction.InstructionType.DisplayMessageWithOkButton
          End If
        End If
      Else
        ' Output requests default to DisplayMessage. An Input request with no command, or with an
        ' unlisted command, leaves Instruction at its default.
        instruction.Instruction = ClientInstruction.InstructionType.DisplayMessage
      End If


      ' Lines are gathered across all outputs in order and trimmed; null lines are kept as empty
      ' strings so that positions stay aligned.
      For Each devResp As DeviceRequestOutput In request.Output

        For Each line As DeviceRequestOutputTextLine In devResp.TextLine

          idx += 1
          ReDim Preserve returnStrings(idx)
          If line.Value Is Nothing Then
            returnStrings(idx) = ""
          Else
            returnStrings(idx) = line.Value.Trim
            ' A line containing "customer copy" in any case marks the instruction as customer
            ' receipt data, and the mark is never cleared within the request.
            If instruction.CustomerReceiptData = False AndAlso
               returnStrings(idx).ToUpper.Contains("CUSTOMER COPY") Then
              instruction.CustomerReceiptData = True
            End If
          End If

        Next

        ' A printer output switches the instruction to PrintData, using every line collected so
        ' far, including lines from earlier outputs in the same request.
        If devResp.OutDeviceTarget = IfsfPacket.DeviceType.Printer Then
          instruction.Instruction = ClientInstruction.InstructionType.PrintData
          instruction.PrintData = StringArrayToCrLfString(returnStrings)
        End If

      Next

      ' The SmartPump (Gilbarco) implementation of OPI transisions through a number of screens,
      ' (most likely depending on which 'language pack', i.e. , Fuel, Convenience or General, that 
      ' is enabled on the pump). These screens are quite specific and don't really lend themselves
      ' to the standard 4-line client display unless we can have x screens in a single DeviceRequest.
      ' DeviceRequest.Output.TextLine() being an array, this should be possible. At least we won't
      ' have to expand even further (i.e. implement a Display.Repeat function).
      '
      ' We'll start by limiting the amount of messages passed and implement a mechanism to safely
      ' skip to the next screen. The following is just a Proof of Concept implementation to get us
      ' started, eventually this will all be evaluated based on language pack specific requirements.

      For lineIdx As Integer = 0 To idx
        Select Case lineIdx
          Case 0
            instruction.Message1 = returnStrings(lineIdx)
          Case 1
            instruction.Message2 = returnStrings(lineIdx)
          Case 2
            instruction.Message3 = returnStrings(lineIdx)
          Case 3
            instruction.Message4 = returnStrings(lineIdx)
        End Select
      Next

      retVal = instruction


      ' CreateDeviceResponse reads QuestionResponse and EnterdValue from the instruction after
      ' this call, so the delegate's answer must be in place when it returns.
      _processClientInstruction(instruction)
      retVal = instruction 'Return response back

      CreateDeviceResponse(retVal, protocol)

    Catch ex As Exception
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Exception in IFSFHandler.InterpretDeviceRequest." & vbCrLf & ex.Message)
    End Try

    Return retVal
  End Function

  ''' <summary>
  ''' Returns 0 and leaves outPacket unset.
  ''' </summary>
  Private Function CleanPacket(ByVal inPacket As String, ByRef outPacket As String) As Integer
    Dim retVal As Integer = 0

    Return retVal
  End Function

  ''' <summary>
  ''' RequestType is set for DisplayMessage (Output) and for AskQuestion and GetValue (Input);
  ''' PrintData and DisplayMessageWithOkButton leave it at its default.
  ''' </summary>
  Private Function CreateDeviceResponse(ByVal instruction As ClientInstruction, ByRef protocol As XmlProtocol) As DeviceResponse
    '(Responses to client) >
    '    > Appears to be used to input responses
    '        Question    True | False
    '        Value       User input
    '        Empty       Escape?

    Dim strReturn As String = ""
    Dim devResp As DeviceResponse = Nothing

    Try
      devResp = New DeviceResponse
      devResp.ApplicationSender = "Guardian Client"
      devResp.RequestID = "1" 'Must match the cardrequest id so that the server knows who to send back to
      devResp.WorkstationID = "PCCM" 'Must match cardrequest workstation id

      Dim responseOutput() As DeviceResponseOutput

      Select Case instruction.Instruction
        Case ClientInstruction.InstructionType.DisplayMessage
          devResp.RequestType = DeviceRequestType.Output
        Case ClientInstruction.InstructionType.AskQuestion, _
             ClientInstruction.InstructionType.GetValue
          devResp.RequestType = DeviceRequestType.Input
      End Select

      ReDim responseOutput(0)
      responseOutput(0) = New DeviceResponseOutput

      ' The output target is the printer for print data and the terminal for everything else.
      If instruction.Instruction = ClientInstruction.InstructionType.PrintData Then
        responseOutput(0).OutDeviceTarget = DeviceType.Printer
      Else
        responseOutput(0).OutDeviceTarget = DeviceType.Terminal
      End If

      ' Every instruction except print data carries an input value, plain display messages
      ' included.
      If instruction.Instruction <> ClientInstruction.InstructionType.PrintData Then
        Dim responseInput As New DeviceResponseInput

        responseInput.InDeviceTarget = DeviceType.Terminal

        Dim iv As New InputValueType

        ' Questions answer "Y" or "N". Numeric and currency entries go as InNumber, with an empty
        ' entry sent as "0", and every other kind sends the entered text as InString.
        If instruction.Instruction = ClientInstruction.InstructionType.AskQuestion Then
          If instruction.QuestionResponse = True Then
            iv.InString = "Y"
          Else
            iv.InString = "N"
          End If
        ElseIf instruction.Instruction = ClientInstruction.InstructionType.GetValue And
            (instruction.ValueType = ClientInstruction.GetValueType.Numeric Or instruction.ValueType = ClientInstruction.GetValueType.Currency) Then
          If instruction.EnterdValue.Length = 0 Then
            instruction.EnterdValue = "0"
          End If
          iv.InNumberSpecified = True
          iv.InNumber = instruction.EnterdValue
        Else
          iv.InString = instruction.EnterdValue
        End If

        responseInput.InputValue = iv
        devResp.Input = responseInput

      End If

      devResp.Output = responseOutput

      _ifsfUtils.CreateXMLFromObject(devResp, "DeviceResponse")
      strReturn = _ifsfUtils.ResponseXML.Trim

      ' The reply goes out on the protocol of the incoming device-request connection, not the
      ' outgoing request connection. devResp is returned even if sending throws, and is Nothing
      ' only if its construction failed.
      protocol.SendPacket(strReturn.Trim)
    Catch ex As Exception
      ApplicationLog.LogException(ex, 0, New ErrorInfo)
    End Try

    Return devResp
  End Function

  ''' <summary>
  ''' Returns 0 only when the void response is read and parsed; whether the void succeeded is in
  ''' transactionInfo.CurrentTransactionState. The steps run in order: listener up, request
  ''' serialized, connect, send, read, disconnect, listener stopped.
  ''' </summary>
  Public Function VoidTransaction(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer
    Dim retVal As Integer = 1

    If transactionInfo Is Nothing Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
    Else
      Dim thisLog As New AddinLog
      thisLog.StartLog()

      thisLog.LogVoidTransaction(transactionInfo.TransactionReference)

      Dim cardRequest As New CardServiceRequest

      If StartDeviceRequestListener() <> 0 Then
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed creating device request listener", 0, _errorInfo)
      Else
        ' The sale is identified by its reference number and RRN in the private data; no amount is
        ' sent.
        cardRequest.RequestType = CardRequestType.VoidOfLastSale
        cardRequest.ApplicationSender = "Guardian Client" 'Client Name
        cardRequest.RequestID = "1"

        cardRequest.PrivateData = New CardServiceRequestPrivateData
        cardRequest.PrivateData.TransactionRefNo = CStr(transactionInfo.TransactionReference)
        cardRequest.PrivateData.TransactionRRN = transactionInfo.MerchantReferenceNumber
        'Add VoidAssociatedPreauths flag to XML void request
        cardRequest.PrivateData.VoidAssociatedPreauths = transactionInfo.VoidAssociatedPreauths

        _ifsfUtils.CreateXMLFromObject(cardRequest, "CardRequest")
        _deserializedXML = _ifsfUtils.ResponseXML.Trim

        If ConnectToGuardianService() <> 0 Then
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to Guardian service", 0, _errorInfo)
        Else
          If SendRequest() <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Send Card service request ", 0, _errorInfo)
          ElseIf ReadCardServiceResponse(transactionInfo) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading Card service response ", 0, _errorInfo)
          Else
            retVal = 0
          End If

          DisconnectFromGuardianService()
        End If
      End If

      ' This runs whether or not the listener started or the exchange succeeded.
      StopDeviceRequestListener()

      thisLog.EndLog()
    End If

    Return retVal

  End Function

  Public Function GenerateReport(ByVal reportType As ReportHook.REPORTHOOK_REPORTTYPE) As Integer

    Dim retVal As Integer = 1
    Dim thisLog As New AddinLog
    Dim request As New ServiceRequest
    Dim response As New ServiceResponse
    Dim strPacket As String = ""

    'First, we want to log the X/Z
    thisLog.StartLog()
    ' An X report is logged with False; every other report type passes the configured CloseBatch
    ' setting.
    If reportType = ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_XREPORT Then
      thisLog.LogReport(reportType, False)
    Else
      If _configuration.ServerConfig.CloseBatch Then
        thisLog.LogReport(reportType, True)
      Else
        thisLog.LogReport(reportType, False)
      End If
    End If

    If StartDeviceRequestListener() <> 0 Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed creating device request listener", 0, _errorInfo)
    Else
      ' X maps to InterimReportRequest, and every other report type maps to PeriodEndRequest.
      If reportType = ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_XREPORT Then
        request.RequestType = ServiceRequestType.InterimReportRequest
      Else
        request.RequestType = ServiceRequestType.PeriodEndRequest
      End If

      request.ApplicationSender = "Guardian Client" 'Client Name
      request.RequestID = "1"

      'We know have the object containing all of our service request. We now need to serialize the data
      'and send the xml string
      _ifsfUtils.CreateXMLFromObject(request, "ServiceRequest")
      _deserializedXML = _ifsfUtils.ResponseXML.Trim

      If ConnectToGuardianService() <> 0 Then
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to Guardian service", 0, _errorInfo)
      Else
        If SendRequest() <> 0 Then
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed send service request ", 0, _errorInfo)
        ElseIf ReadServiceResponse(strPacket) <> 0 Then
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading service response ", 0, _errorInfo)
        Else
          Dim strDeserializedXML As String = ""

          ' The raw packet is parsed here by the shared serializer; a return of 1 leaves retVal at
          ' 1.
          If _ifsfUtils.BreakoutPacket(strPacket, strDeserializedXML) = 1 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed to deserialize service response ", 0, _errorInfo)
          Else
            Dim thisServiceResponse As ServiceResponse = CType(_ifsfUtils.DeserializedObject, ServiceResponse)

            ' Only an Approved overall result returns 0.
            If thisServiceResponse.OverallResult <> RequestResultType.Approved Then
              'Something failed during the period end. We could retry, but for now, we'll just return an error
            Else
              retVal = 0
            End If

          End If
        End If

        DisconnectFromGuardianService()

      End If
    End If

    StopDeviceRequestListener()
    thisLog.EndLog()

    Return retVal

  End Function

  ''' <summary>
  ''' Returns 0 whenever a response was read and mapped, even a declined one, so callers must check
  ''' CurrentTransactionState for the outcome.
  ''' </summary>
  Public Function ProcessTransaction(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer
    Dim retVal As Integer = 1

    If transactionInfo Is Nothing Then
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
    Else
      Dim thisLog As New AddinLog
      thisLog.StartLog()
      ' A Cancelled transaction passes False to LogStartTransaction, and every other type passes
      ' True.
      If transactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.Cancelled Then
        thisLog.LogStartTransaction(transactionInfo, False)
      Else
        thisLog.LogStartTransaction(transactionInfo, True)
      End If

      Dim cardRequest As New CardServiceRequest

      'Set up a device request listener
      If StartDeviceRequestListener() <> 0 Then
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed creating device request listener", 0, _errorInfo)
      Else
        ' The request is built only after the listener is up, so device requests that the server
        ' sends during the exchange have somewhere to land.
        If BuildCardServiceRequest(transactionInfo, cardRequest) <> 0 Then
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building card service request", 0, _errorInfo)
        ElseIf ConnectToGuardianService() <> 0 Then
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to Guardian service", 0, _errorInfo)
        Else
          If SendRequest() <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Send Card service request ", 0, _errorInfo)
          ElseIf ReadCardServiceResponse(transactionInfo) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading Card service response ", 0, _errorInfo)
          Else
            retVal = 0
          End If

          DisconnectFromGuardianService()
        End If

        ' Here the stop sits inside the Else, so it runs only when the start returned 0, which
        ' StartDeviceRequestListener always returns.
        StopDeviceRequestListener()
      End If
      thisLog.EndLog()
    End If

    Return retVal
  End Function

#Region "Property Procedures"
  ''' <summary>
  ''' Copied into PrivateData.CancelTransaction by the next BuildCardServiceRequest.
  ''' </summary>
  Property CancelTransactionFirst() As Boolean
    Set(ByVal value As Boolean)
      _cancelTransactionFirst = value
    End Set
    Get
      Return _cancelTransactionFirst
    End Get
  End Property

  ''' <summary>
  ''' Copied into PrivateData.CanCancelTransaction by the next BuildCardServiceRequest.
  ''' </summary>
  Property CanCancelTransactionFirst() As Boolean
    Set(ByVal value As Boolean)
      _canCancelTransactionFirst = value
    End Set
    Get
      Return _canCancelTransactionFirst
    End Get
  End Property

  Property CancelTransactionSecond() As Boolean
    Set(value As Boolean)
      _cancelTransactionSecond = value
    End Set
    Get
      Return _cancelTransactionSecond
    End Get
  End Property

  Property CanCancelTransactionSecond() As Boolean
    Set(value As Boolean)
      _canCancelTransactionSecond = value
    End Set
    Get
      Return _canCancelTransactionSecond
    End Get
  End Property


#End Region
End Class
