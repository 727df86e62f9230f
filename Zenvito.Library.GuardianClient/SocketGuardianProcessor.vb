Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.IfsfPacket
Imports Zenvito.Library.Printer
Imports Zenvito.Library.Communications
Imports Zenvito.Library.GuardianServer.GuardianServerUtils
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianServer

Friend Class SocketGuardianProcessor
    Implements IGuardianProcessor

#Region "Private Members"
    '*************************************************************************

#Region "INITIALISED VARIABLES"
    '*************************************************************************
    Private _transInfo As TransactionData.TransactionInfo = Nothing
    Private _currencyCode As String = ""
    Private _saleAmount As Long = 0
    Private _cardRequest As CardServiceRequest
    Private _tillInfo As TransactionData.TillInformation
    Private _device As Device
    Private _ifsfUtils As New IFSFUtils
    Private _deserializedXML As String = ""
    Private _protocol As XmlProtocol
    Private _protocolParameters As XmlProtocolParameters
    Private _listenerThread As Threading.Thread
    Private _ipAddress As String = ""
    Private _portNumber As Integer = 0
    Private _deviceHandler As GuardianServerUtils.HandleDeviceRequest
    Private _listenerPort As Integer = 0
    Private _socketListenerParams As SocketListenerParameters
    Private _socketListener As SocketListener
    Private _ifsfParameters As ClientIFSFParameters
    Private _xsdLocation As String = ""
    Private _readPacketTimeout As Integer = 0
    Private _ifsfhandler As ClientIFSFHandler
    Private _guardianConfig As GuardianConfig
    Private _requestType As IFSFConstants.RequestType
#End Region

#End Region

#Region "Methods and Functions"
    '*************************************************************************

    Public Function ProcessTransaction(ByRef transInfo As TransactionData.TransactionInfo, customerReceiptDisabled As Boolean) As Integer Implements IGuardianProcessor.ProcessTransaction
        Dim packet As String = ""

        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Processing IntegratedIFSF Transaction", 0)

        'Initialise Local Members
        _transInfo = New TransactionData.TransactionInfo

        'Create a Card Service Request
        If PrepareCardServiceRequest(_tillInfo, transInfo, customerReceiptDisabled) <> 0 Then Return 1

        ' Send it and read the server's card service response into transInfo, as
        ' IfsfGuardianProcessor does; the caller reads the result from its state.
        If SendRequest(packet) <> 0 Then Return 1
        Return IfsfGuardianProcessor.BreakOutCardServiceResponse(packet, transInfo)

    End Function

    ''' <summary>
    ''' A void of the transaction's reference or RRN, sent and judged as IfsfGuardianProcessor and
    ''' VoidTransactionHook do: 0 when the server committed it.
    ''' </summary>
    Public Function VoidTransaction(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer Implements IGuardianProcessor.VoidTransaction
        Dim packet As String = ""
        Dim voidRequest As New CardServiceRequest With {.RequestType = CardRequestType.VoidOfLastSale, .ApplicationSender = "GuardianClient", .RequestID = "1"}
        voidRequest.PrivateData = New CardServiceRequestPrivateData With {.TransactionRefNo = CStr(transactionInfo.TransactionReference),
            .TransactionRRN = transactionInfo.MerchantReferenceNumber, .VoidAssociatedPreauths = transactionInfo.VoidAssociatedPreauths}
        _ifsfUtils.CreateXMLFromObject(voidRequest, "CardRequest")

        If SendRequest(packet) <> 0 OrElse IfsfGuardianProcessor.BreakOutCardServiceResponse(packet, transactionInfo) <> 0 Then Return 1
        Return If(transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.CommittedToHostStatus, 0, 1)
    End Function

    ''' <summary>
    ''' The server's IFSF handler takes no reprint request, so there is nothing to send.
    ''' </summary>
    Public Function DuplicateReceipt(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer Implements IGuardianProcessor.DuplicateReceipt
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Method not implemented", 0)
        Return 1
    End Function

    ''' <summary>
    ''' A card balance enquiry; the server answers with the balance on an approved response.
    ''' </summary>
    Public Function FuelBalanceEnquiry(ByRef balanceInfo As FuelBalanceInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Integer Implements IGuardianProcessor.FuelBalanceEnquiry
        Dim packet As String = ""
        _ifsfUtils.CreateXMLFromObject(New CardServiceRequest With {.RequestType = CardRequestType.FuelBalanceEnquiry, .ApplicationSender = "GuardianClient", .RequestID = "1"}, "CardRequest")

        If SendRequest(packet) <> 0 OrElse IfsfGuardianProcessor.BreakOutCardServiceResponse(packet, transactionInfo) <> 0 OrElse _ifsfUtils.BreakoutPacket(packet) <> 0 Then Return 1
        balanceInfo.CardBalance = CType(_ifsfUtils.DeserializedObject, CardServiceResponse).Tender.Authorization.CardBalance
        balanceInfo.ResponseCode = If(transactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.Approved, FuelBalanceInfo.FuelBalanceResponseCode.Authorised, FuelBalanceInfo.FuelBalanceResponseCode.Declined)
        Return 0
    End Function

    ''' <summary>
    ''' An X (interim) or Z (period end) report request, as IfsfGuardianProcessor sends it: 0 when the
    ''' server approved it. The response carries totals, not report text, so reportAsString stays.
    ''' </summary>
    Public Function GenerateReport(ByVal reportType As ReportHook.REPORTHOOK_REPORTTYPE, ByRef reportAsString As String) As Integer Implements IGuardianProcessor.GenerateReport
        Dim packet As String = ""
        Dim request As New ServiceRequest With {.ApplicationSender = "GuardianClient", .RequestID = "1",
            .RequestType = If(reportType = ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_XREPORT, ServiceRequestType.InterimReportRequest, ServiceRequestType.PeriodEndRequest)}
        _ifsfUtils.CreateXMLFromObject(request, "ServiceRequest")

        If SendRequest(packet) <> 0 OrElse _ifsfUtils.BreakoutPacket(packet) <> 0 Then Return 1
        Return If(CType(_ifsfUtils.DeserializedObject, ServiceResponse).OverallResult = RequestResultType.Approved, 0, 1)
    End Function

    ''' <summary>
    ''' Sends the request _ifsfUtils serialised last on a new connection, with the listener up for the
    ''' server's prompts, and returns the reply in packet: 0 when one came. The read timeout is stored
    ''' before the listener starts because AcceptIncomingConnections copies it.
    ''' </summary>
    Private Function SendRequest(ByRef packet As String) As Integer
        _readPacketTimeout = _guardianConfig.ClientConfig.ReadPacketTimeout
        CreateListener()

        _ipAddress = _guardianConfig.ClientConfig.ServerIPAddress
        ' The listener and the card-request socket are separate; the server's device prompts come
        ' in on the listener port, not on this connection.
        _portNumber = _guardianConfig.ClientConfig.ServerPort
        CreateDevice(_ipAddress, _portNumber)

        ' CreateDevice's return value is not checked; Connected is checked instead, because
        ' _protocol is only created when Connect succeeds.
        If Not _device.Connected Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Could not connect to [IP " & _ipAddress & ": Port Number " & _portNumber & "]", 0)
            'Stop the Listener
            _socketListener.StopServer()
            Return 1
        End If

        _deserializedXML = _ifsfUtils.ResponseXML.Trim
        SendData()

        'Start reading (Gets Responses back from Integrator)
        Return StartReading(packet)
    End Function

    ''' <summary>
    ''' Keeps the request only when it is a CardService request; other request types leave
    ''' _cardRequest, _currencyCode and _saleAmount unchanged. Exceptions are swallowed and the
    ''' result is 1 on every path.
    ''' </summary>
    Public Function CreateTransInfoObject(ByVal xmlRequest As CardServiceRequest, ByRef transInfo As TransactionData.TransactionInfo) As Integer
        Dim retVal As Integer = 1

        Try
            '   Create a new TI object.
            _transInfo = New TransactionData.TransactionInfo
            If xmlRequest.RequestType = CardRequestType.CardService Then
                _cardRequest = New CardServiceRequest
                '   If the request is of type Card Service, create a CardService object.
                _cardRequest = xmlRequest
                _currencyCode = xmlRequest.TotalAmount.Currency.ToString
                ' TotalAmount.Value is converted with Convert.ToInt64, which rounds to the nearest
                ' whole number rather than scaling back to minor units.
                _saleAmount = Convert.ToInt64(xmlRequest.TotalAmount.Value)
            End If

        Catch ex As Exception

        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Builds a display request from requestDetails.
    ''' </summary>
    Public Function CreateDeviceRequest(ByRef requestDetails As RequestDetails) As Integer
        Dim retVal As Integer = 1

        Try
            '   Create a new Device Request.
            Dim deviceRequest As New DeviceRequest
            '   If the request type is to clear the display set request type to clear.
            If requestDetails.TypeofRequest = RequestConstants.RequestType.ClearDisplay Then
                deviceRequest.RequestType = DeviceRequestType.printOutputText
            Else
                deviceRequest.RequestType = DeviceRequestType.customOutputText
            End If
            '   Create a new Device Request Input.
            Dim deviceRequestInput As New DeviceRequestInput
            deviceRequestInput.InDeviceTarget = DeviceType.Display

            Dim command As New DeviceRequestInputCommand
            '   If Request type is Confirmation Processing set command value.
            If requestDetails.TypeofRequest = RequestConstants.RequestType.ConfirmationProcessing Then
                command.Value = CommandType.displayWarningTonePatternSelection4
                '   If request type is single key press set command value and length
            ElseIf requestDetails.TypeofRequest = RequestConstants.RequestType.SingleKeyPress Then
                command.Value = CommandType.displayWarningTonePatternSelection0
                command.Length = "2"
                '   If request type is multiline message display set command value.
            ElseIf requestDetails.TypeofRequest = RequestConstants.RequestType.MultiLineMessageDisplay Then
                command.Value = CommandType.displayWarningTonePatternSelection1
            Else
                ' Request types other than the three above carry no command at all.
                command = Nothing
            End If

            '   Create new Output Text Line.
            Dim deviceRequestOutputTextLine As New DeviceRequestOutputTextLine
            deviceRequestOutputTextLine.Value = requestDetails.Message
            deviceRequest.Input.Command = command

        Catch ex As Exception

        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Sends a login ServiceRequest and blocks until a non-empty reply is read or a read fails.
    ''' Returns 0 if a reply arrived, 1 otherwise. Needs _protocol, so it must only run after a
    ''' successful connect.
    ''' </summary>
    Private Function VerifyConnection() As Integer
        Dim request As New ServiceRequest
        request.RequestType = ServiceRequestType.request
        request.WorkstationID = "PCCM"
        request.ApplicationSender = "GuardianClient"
        request.RequestID = "1"

        Dim posData As New ServiceRequestPOSdata
        posData.ClerkID = "1"

        request.POSdata = posData
        ' POSdata was assigned just above, so this stamps the same object.
        request.POSdata.POSTimeStamp = Now

        '   Create the Request as an XML string.
        _ifsfUtils.CreateXMLFromObject(request, "ServiceRequest")

        _deserializedXML = _ifsfUtils.ResponseXML.Trim

        _protocol.SendPacket(_deserializedXML)

        Return ReadServiceResponse()
    End Function

    ''' <summary>
    ''' Serialises a CardServiceRequest into _deserializedXML for SendData: 0 once it is serialised.
    ''' The amounts arrive in minor units and are sent in major units.
    ''' </summary>
    Private Function PrepareCardServiceRequest(ByRef tillInfo As TransactionData.TillInformation, ByRef transInfo As TransactionData.TransactionInfo, customerReceiptDisabled As Boolean) As Integer
        Dim retVal As Integer = 1
        Dim productString As String

        Try
            _cardRequest = New CardServiceRequest
            _cardRequest.RequestType = CardRequestType.CardService
            _cardRequest.ApplicationSender = "GuardianClient"
            _cardRequest.RequestID = "1"

            Dim amount As New CardServiceRequestTotalAmount
            ' The "/" operator yields a Double, so cents survive, e.g. 1250 becomes 12.5.
            amount.Value = CInt(transInfo.TransactionAmount) / 100
            amount.CurrencySpecified = True
            amount.Currency = [Enum].Parse(GetType(CurrencyCode), _guardianConfig.ServerConfig.MerchantsCurrency)
            _cardRequest.TotalAmount = amount
            Dim originalTfr As New CardServiceRequestOriginalTransaction
            originalTfr.TimeStamp = Now
            _cardRequest.OriginalTransaction = originalTfr
            'Populate the SOH, and fuel-product Information

            If transInfo.FuelProductInfo.TransactionProductCount > 0 Then

                Dim SaleItem As New CardServiceRequestSaleItem

                'Get Product String from TI
                productString = transInfo.FuelProductInfo.BuildTransactionProductString.Trim
                'Populate Products Info
                Dim productArray As String() = {}
                Dim outputData As String() = {}

                ' Products are separated by ASCII record separators (30), and their fields by
                ' ASCII file separators (28): code, amount and quantity, the last two in
                ' hundredths. For example, "A",1250,4000 gives code A, amount 12.5 and quantity
                ' 40.
                productArray = productString.Split(Convert.ToChar(30S))
                For count As Integer = 0 To productArray.Count - 1
                    ' The array grows by one slot on each pass, and earlier items are kept.
                    ReDim Preserve _cardRequest.SaleItem(count)
                    _cardRequest.SaleItem(count) = New CardServiceRequestSaleItem
                    outputData = productArray(count).Split(Convert.ToChar(28S))
                    ' A product with a single field is still added, as an empty sale item.
                    If outputData.Count > 1 Then
                        _cardRequest.SaleItem(count).ProductCode = outputData(0)
                        _cardRequest.SaleItem(count).Amount = CInt(outputData(1)) / 100
                        _cardRequest.SaleItem(count).Quantity = CInt(outputData(2)) / 100
                    End If
                Next

            End If

            'Serialise the object as an XML string
            retVal = _ifsfUtils.CreateXMLFromObject(_cardRequest, "CardRequest")

            _deserializedXML = _ifsfUtils.ResponseXML.Trim

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Sends whatever _ifsfUtils serialised last. PrepareCardServiceRequest must therefore run
    ''' immediately before this call, or the login request would be sent again.
    ''' </summary>
    Private Sub SendData()

        If _device Is Nothing Then
            Exit Sub
        End If

        'Send String to Socket (Through Protocol Object)
        If _device.Connected AndAlso _deserializedXML <> "" Then

            Try

                _protocol.SendPacket(_ifsfUtils.ResponseXML.Trim)

            Catch ex As Exception

                ApplicationLog.LogException(ex, 0)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 once connected and the protocol is built. On failure it returns 1, logs the
    ''' exception and leaves _protocol as it was.
    ''' </summary>
    Private Function CreateDevice(ByVal address As String, ByVal port As Integer) As Integer

        Dim returnValue As Integer = 1
        Dim deviceParams As New SocketDeviceParameters

        deviceParams.RemoteIpAddress = address.ToString()

        deviceParams.RemotePortNumber = port

        deviceParams.MaxReadTimeout = 30


        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Connecting to GuardianServer (Card Request Socket)", 0)
        ' CleanPacket is passed as the device's packet sanitiser.
        _device = New Device(deviceParams, AddressOf CleanPacket)
        _device.Configure()

        'Create Protocol Parameters
        _protocolParameters = New XmlProtocolParameters
        _protocolParameters.XSDLocation = _guardianConfig.ClientConfig.XsdLocation
        _protocolParameters.ReadPacketTimeout = _guardianConfig.ClientConfig.ReadPacketTimeout
        If _guardianConfig.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.IFSFOPI Then
            _protocolParameters.IsOPIImplementation = True
        Else
            _protocolParameters.IsOPIImplementation = False
        End If

        Try

            _device.Connect()

            _protocol = New XmlProtocol(_device, _protocolParameters)

            returnValue = 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
            returnValue = 1
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Blocks until a non-empty packet arrives; any non-empty packet ends the transaction. A packet
    ''' or a failed read (the connection is gone) ends the loop, and so does an exception.
    ''' </summary>
    Private Function StartReading(ByRef inData As String) As Integer
        Dim retValue As Integer = 1

        Dim receivedEOT As Boolean = False

        Try

            While receivedEOT = False

                Dim status As Integer = _protocol.ReadPacket(inData)
                If status = 0 OrElse status = ProtocolReadPacketStatus.Error Then

                    If status <> 0 OrElse inData.Trim <> "" Then
                        receivedEOT = True
                        retValue = status
                        ' The server connection and the prompt listener both close once the final
                        ' response is in or the read has failed.
                        _device.Disconnect()
                        'Stop the Listener
                        _socketListener.StopServer()
                    End If

                End If

            End While

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        ' The GUI is unloaded after the loop on every path, including after an exception.
        Dim reqDetails As New Common.RequestDetails
        reqDetails.TypeofRequest = RequestConstants.RequestType.UnloadGUI
        reqDetails.Message = "Unload Gui"
        _deviceHandler.Invoke(reqDetails)

        Return retValue

    End Function

    ''' <summary>
    ''' Runs on the thread started by CreateListener. Exceptions are logged here and not passed on,
    ''' so a failed start leaves no listener running.
    ''' </summary>
    Public Sub StartTCPListener()

        Try
            '************************************************
            'Set the Parameters used by Guardian Server to receive the card Response from Guardian Client to the Protocol
            '************************************************
            _socketListenerParams = New SocketListenerParameters()

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Starting GuardianClient Listener v" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(), 0)
            _listenerPort = _guardianConfig.ClientConfig.ListenerPort
            _socketListenerParams.PortNumber = _listenerPort
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Listening on Port " & _listenerPort, 0)

            'Protocol Parameters
            _xsdLocation = _guardianConfig.ClientConfig.XsdLocation
            _socketListenerParams.XSDLocation = _xsdLocation
            ' AcceptIncomingConnections is called for each connection from the server.
            _socketListener = New SocketListener(_socketListenerParams, AddressOf Me.AcceptIncomingConnections)

            _socketListener.StartServer()
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Exception Occurred in StartTCPListener." & ex.Message, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Handles one server connection. StartReading blocks while the handler relays prompts to
    ''' _deviceHandler, and the socket is closed when it returns.
    ''' </summary>
    Private Function AcceptIncomingConnections(ByRef socket As Device) As Integer
        Dim returnValue As Integer = 1
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Incoming Connection Received", 0)
        Try

            'Initialise the Parameters
            _ifsfParameters = New ClientIFSFParameters
            _ifsfParameters.PortNumber = _listenerPort
            _ifsfParameters.XSDLocation = _xsdLocation
            ' _readPacketTimeout is set by ProcessTransaction before the listener thread starts.
            _ifsfParameters.ReadPacketTimeout = _readPacketTimeout
            If _guardianConfig.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.IFSFOPI Then
                _ifsfParameters.OPIImplementation = True
            Else
                _ifsfParameters.OPIImplementation = False
            End If

            'CAll the client IFSF Handler.
            _ifsfhandler = New ClientIFSFHandler(_ifsfParameters, socket, _deviceHandler, AddressOf Me.HandleDisconnect)
            _ifsfhandler.StartReading()

            socket.Disconnect()
            _ifsfhandler = Nothing

            returnValue = 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Called by the IFSF handler when its connection drops. Always returns 0.
    ''' </summary>
    Private Function HandleDisconnect(ByRef socket As Device) As Integer
        Dim retVal = 0

        'Disconnect the device
        socket.Disconnect()

        'Set the socket handler to Nothing
        _ifsfhandler = Nothing

        Return retVal

    End Function

    ''' <summary>
    ''' Any non-empty packet counts as a successful reply; its content is not inspected. A failed
    ''' read (the connection is gone) ends the wait with 1.
    ''' </summary>
    Private Function ReadServiceResponse() As Integer
        Dim retValue As Integer = 1
        Dim inmsg As String = ""

        Dim receivedEOT As Boolean = False
        Try

            While receivedEOT = False

                Dim status As Integer = _protocol.ReadPacket(inmsg)
                If status = 0 OrElse status = ProtocolReadPacketStatus.Error Then

                    If status <> 0 OrElse inmsg.Trim <> "" Then
                        receivedEOT = True

                        retValue = status
                    End If

                End If

            End While

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Does no work, leaves outPacket unassigned and always returns 0.
    ''' </summary>
    Private Function CleanPacket(ByVal inPacket As String, ByRef outPacket As String) As Integer
        Return 0
    End Function

    Private Delegate Sub GetInput(ByVal requestDetails As Common.RequestDetails)

    Private Function CreateListener() As Integer
        Dim retVal As Integer = 1

        'Start the client Listener
        _listenerThread = New Threading.Thread(AddressOf StartTCPListener)
        _listenerThread.Start()
        ' The listener is up before the request goes out: the server's prompts come in on it, and
        ' StartReading, or SendRequest when the connect fails, stops it.
        _listenerThread.Join()

        Return retVal
    End Function

    ''' <summary>
    ''' Matches the signature of CleanPacket.
    ''' </summary>
    Public Delegate Function SanitisePacket(ByVal inputPacket As String, ByRef outputPacket As String) As Integer

#End Region

#Region "Properties"
    '*************************************************************************
    Public Property TransInfo() As TransactionData.TransactionInfo
        Get
            ' Replaced with a new object by ProcessTransaction and CreateTransInfoObject.
            Return _transInfo
        End Get
        Set(value As TransactionData.TransactionInfo)
            _transInfo = value
        End Set
    End Property

    Public Property CardRequest() As CardServiceRequest
        Get
            Return _cardRequest
        End Get
        Set(value As CardServiceRequest)
            _cardRequest = value
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The configuration must not be Nothing; connecting, the listener and the protocol all read
    ''' it.
    ''' </summary>
    Public Sub New(ByRef deviceHandler As GuardianServerUtils.HandleDeviceRequest, ByRef tillInformation As TransactionData.TillInformation, ByRef configuration As GuardianConfig)
        _deviceHandler = deviceHandler
        _guardianConfig = configuration
        _tillInfo = tillInformation
    End Sub

#End Region

End Class
