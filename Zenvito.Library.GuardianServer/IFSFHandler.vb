' Serves XML card-payment requests arriving on one point-of-sale connection. After StartReading, a
' 50 ms timer polls the inbound XmlProtocol, each packet is deserialised into the shared
' _requestType and _deserializedObject fields, and ProcessRequest dispatches card, service and
' device requests. Card requests are mapped into a TransactionInfo, run through ServerTransaction,
' VoidTransaction or FullyIntegratedTransaction, and answered with a CardServiceResponse that
' PrepareCardServiceResponse builds and SendResponse sends. While a transaction runs, the
' transaction classes call ProcessDeviceRequest for terminal prompts. In integrated mode the
' prompt goes to an injected delegate; otherwise it is sent as a DeviceRequest on a separate
' outbound socket, and the call blocks until a DeviceResponse arrives or the wait times out. A
' packet read by another timer tick during a transaction goes through CheckForCancelTransaction
' and can cancel the running _process.
Imports System.Threading.Thread
Imports Zenvito.Library.Common
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Text
Imports System.Math
Imports System.Windows.Forms
Imports Zenvito.Library.Common.ApplicationLog.LogFileSeverity

Imports Zenvito.Library.Communications
Imports Zenvito.Library.IfsfPacket
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData


Public Class IFSFHandler
    ' Results of the handler's steps; TIMED_OUT is XmlProtocol.ReadPacket's timeout code.
    Private Const SUCCESS As Integer = ServerTransaction.SUCCESS
    Private Const FAILURE As Integer = ServerTransaction.FAILURE
    Private Const TIMED_OUT As Integer = 3
    ''' <summary>
    ''' Inbound protocol. SocketRead polls it for requests, and SendResponse and SendServiceResponse
    ''' write replies on it, so each answer goes back on the connection its request came in on.
    ''' </summary>
    Private _protocol As XmlProtocol
    Private _protocolParameters As XmlProtocolParameters
    Private _device As Device
    ''' <summary>
    ''' Created by StartReading. SocketRead stops it before each read so that a blocking ReadPacket
    ''' or a long ProcessRequest is not re-entered on every tick, and restarts it only under the
    ''' conditions in SocketRead.
    ''' </summary>
    Private _readTimer As Timers.Timer
    Private _readFinished As Boolean = False
    Private _ifsfParameters As IFSFParameters
    ''' <summary>
    ''' Set together with _requestType by GetObjectfromXML for every packet read. ProcessRequest and
    ''' CheckForCancelTransaction cast this object according to _requestType, so the two fields must
    ''' come from the same packet.
    ''' </summary>
    Private _deserializedObject As Object = Nothing
    Private _requestType As IFSFConstants.RequestType
    ''' <summary>
    ''' Outbound device, protocol and parameters are rebuilt by CreateDevice for each device
    ''' request, and the device is disconnected once that exchange ends.
    ''' </summary>
    Private _outputDevice As Device
    Private _outputProtocol As XmlProtocol
    Private _outputProtocolParameters As XmlProtocolParameters
    ''' <summary>
    ''' Latest DeviceRequest built by CreateDeviceRequest. SocketRead reads its
    ''' PrivateData.CardPresented flag to decide whether to pause inbound polling.
    ''' </summary>
    Private _deviceRequest As DeviceRequest
    ''' <summary>
    ''' Shared serialiser. Each CreateXMLFromObject call replaces ResponseXML, so callers read
    ''' ResponseXML straight after the call that produced it.
    ''' </summary>
    Private _ifsfUtils As New IFSFUtils
    Private _isIntegratedListener As Boolean = False
    Private _noRestartTimer As Boolean = False
    Private _closeSocket As GuardianServer.DisconnectSocket
    Public Property IsIntegratedListener() As Boolean
        Get
            Return _isIntegratedListener
        End Get
        Set(value As Boolean)
            _isIntegratedListener = value
        End Set
    End Property

    Private _tdTransInfo As TransactionData.TransactionInfo
    Private _tdTillInfo As TransactionData.TillInformation
    Private _originalCardServiceRequest As IfsfPacket.CardServiceRequest
    Private _cardServiceResponse As IfsfPacket.CardServiceResponse
    Private _guardianConfig As GuardianConfig
    ''' <summary>
    ''' Seconds to wait for a DeviceResponse, measured from _deviceResponseStartReadTime in
    ''' SocketReadResponse. The constructors take it from configuration but never let it fall below
    ''' 90.
    ''' </summary>
    Private _deviceTimeoutValue As Integer = 90
    Private _deviceResponseStartReadTime As Long
    ''' <summary>
    ''' True while CreateDeviceRequest waits for a DeviceResponse. A nested device request made
    ''' during that wait is reported as successful without being sent, so at most one outbound
    ''' exchange runs at a time.
    ''' </summary>
    Private _waitingForResponse As Boolean = False
    Private _timedOut As Boolean = False
    ''' <summary>
    ''' Set by CheckForCancelTransaction when a cancel packet arrives during a transaction.
    ''' SocketRead then calls IFSFCancelTransaction on _process.
    ''' </summary>
    Private _cancelTransaction As Boolean = False
    ''' <summary>
    ''' True while SocketRead runs ProcessRequest. A packet read by a concurrent timer tick is
    ''' therefore treated as a possible cancel rather than as a new request.
    ''' </summary>
    Private _transactionInProgress As Boolean = False
    ''' <summary>
    ''' The transaction created by the latest ProcessRequest. It is kept so that a cancel read on
    ''' another timer tick can reach it.
    ''' </summary>
    Private _process As ServerTransaction = Nothing
    ''' <summary>
    ''' Set by CheckForCancelTransaction. It is False only for a cancellable request that is not
    ''' itself a cancel, and in that case SocketRead keeps polling during the transaction.
    ''' </summary>
    Private _disableTimer As Boolean = True
    ''' <summary>
    ''' Cleared by CheckForCancelTransaction when a packet arrives during a transaction, so
    ''' SocketRead does not start a second ProcessRequest.
    ''' </summary>
    Private _continueProcess As Boolean = True

    ''Delegate for the HandleDeviceRequest
    Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest

    Public Sub New(ByVal Protocol As XmlProtocol, ByVal ProtocolParams As XmlProtocolParameters, ByVal Device As Device, ByVal config As GuardianConfig)
        ' When Protocol or Device is Nothing, no field is set and the handler has no connection to
        ' read from.
        If Not Protocol Is Nothing AndAlso Not Device Is Nothing Then
            _protocol = Protocol
            _device = Device
            If _isIntegratedListener Then
                ApplicationLog.Log(LOG_DEBUG, "New IFSFHandler created")
            End If
            If Not config Is Nothing Then
                _guardianConfig = config
                ' ReadPacketTimeout is in milliseconds; the wait is in seconds and never falls
                ' below 90. Example: a configured 60000 gives 90, a configured 120000 gives 120.
                If _guardianConfig.ServerConfig.ReadPacketTimeout \ 1000 < 90 Then
                    _deviceTimeoutValue = 90
                Else
                    _deviceTimeoutValue = _guardianConfig.ServerConfig.ReadPacketTimeout \ 1000
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds its own XmlProtocol over the device from the schema location, read timeout and OPI
    ''' flag in ifsfParams. If ifsfParams or device is Nothing, no field is set.
    ''' </summary>
    Public Sub New(ByVal ifsfParams As IFSFParameters, ByRef device As Device, ByVal config As GuardianConfig, Optional ByRef deviceHandler As GuardianServerUtils.HandleDeviceRequest = Nothing, Optional ByRef closeSocket As GuardianServer.DisconnectSocket = Nothing)
        If Not ifsfParams Is Nothing AndAlso Not device Is Nothing Then
            _ifsfParameters = ifsfParams
            _protocolParameters = New XmlProtocolParameters
            _protocolParameters.XSDLocation = ifsfParams.XSDLocation
            _protocolParameters.ReadPacketTimeout = ifsfParams.ReadPacketTimeout
            _protocolParameters.IsOPIImplementation = ifsfParams.OPIImplementation
            _protocol = New XmlProtocol(device, _protocolParameters)
            _device = device
            ' Stored at construction, but ProcessDeviceRequest uses it only once
            ' IsIntegratedListener has been set True through the property.
            If Not deviceHandler Is Nothing Then
                _deviceRequestHandler = deviceHandler
            End If
            If Not closeSocket Is Nothing Then
                _closeSocket = closeSocket
            End If
            If Not config Is Nothing Then
                _guardianConfig = config
                ' Same rule as the other constructor: configured milliseconds are divided by 1000
                ' and raised to at least 90 seconds.
                If _guardianConfig.ServerConfig.ReadPacketTimeout \ 1000 < 90 Then
                    _deviceTimeoutValue = 90
                Else
                    _deviceTimeoutValue = _guardianConfig.ServerConfig.ReadPacketTimeout \ 1000
                End If
            End If
        End If
    End Sub

    Public Sub StartReading()
        ApplicationLog.Log(LOG_DEBUG, "IFSFHandler Start Reading")
        ' System.Timers.Timer raises Elapsed on a thread-pool thread and repeats every 50 ms until
        ' SocketRead stops it.
        _readTimer = New Timers.Timer(50)
        AddHandler _readTimer.Elapsed, AddressOf SocketRead
        _deviceResponseStartReadTime = 0
        ' The same field marks the start of the device-response wait. CreateDeviceRequest resets
        ' it just before each wait, so this value only matters until the first device request is
        ' sent.
        _deviceResponseStartReadTime = DateTimeUtils.DateToUtc(Now)

        _readTimer.Start()
    End Sub

    Public Function SendResponse() As Integer
        ' Sends the response last stored by PrepareCardServiceResponse, so that must run first. An
        ' exception leaves FAILURE; in ProcessRequest that result triggers a void of an authorised
        ' transaction.
        SendResponse = FAILURE
        Try
            _ifsfUtils.CreateXMLFromObject(_cardServiceResponse, "CardResponse")
            If _ifsfUtils.ResponseXML.Trim <> "" Then
                SendResponse = _protocol.SendPacket(_ifsfUtils.ResponseXML.Trim)
            Else
                ' Empty XML counts as SUCCESS even though nothing was sent.
                SendResponse = SUCCESS
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try
    End Function

    Private Function SendServiceResponse(ByVal response As ServiceResponse) As Integer
        ' Unlike SendResponse, empty XML leaves FAILURE here. Every caller in ProcessRequest
        ' ignores the result.
        SendServiceResponse = FAILURE
        Try
            _ifsfUtils.CreateXMLFromObject(response, "ServiceResponse")
            If _ifsfUtils.ResponseXML.Trim <> "" Then
                SendServiceResponse = _protocol.SendPacket(_ifsfUtils.ResponseXML.Trim)
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try
    End Function

    Private Sub SocketRead(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Runs on each timer tick. It reads one packet, parses it into the shared fields, checks
        ' it for a cancel, and then either processes it as a new request or only passes a cancel
        ' to the running transaction.
        Dim cardPresented As Boolean = False
        Try
            If _protocol Is Nothing OrElse _device Is Nothing Then
                ApplicationLog.Log(LOG_ERROR, "Protocol or Device is nothing " & _protocol.ConnInfo)
            End If

            ' The latest outbound DeviceRequest may carry CardPresented. While it does, the Else
            ' branch stops the timer and this method does not restart it, so inbound polling
            ' pauses.
            If Not _deviceRequest Is Nothing AndAlso Not _deviceRequest.PrivateData Is Nothing Then
                cardPresented = _deviceRequest.PrivateData.CardPresented
            End If

            If Not cardPresented Then
                ' Stopping before the read keeps ticks from overlapping while ReadPacket blocks.
                _readTimer.Stop()
                _readTimer.Enabled = False
                Dim readError As Integer = 0
                Dim buffer As String = ""
                readError = _protocol.ReadPacket(buffer)

                If readError = SUCCESS Then
                    If buffer.Trim <> "" Then
                        ' GetObjectfromXML overwrites _requestType and _deserializedObject. The
                        ' second argument is not read by it, so passing buffer twice has no
                        ' effect.
                        If GetObjectfromXML(buffer, buffer) = SUCCESS Then
                            'Check for delimiter or transaction cancellation
                            If CheckForCancelTransaction() = SUCCESS Then
                                ' Restarting before ProcessRequest lets another tick read a cancel
                                ' packet while this thread is still inside the transaction.
                                If _disableTimer = False Then
                                    _readTimer.Enabled = True
                                    _readTimer.Start()
                                End If

                                ' Reached on the tick that read the cancel packet. The transaction
                                ' itself keeps running on the thread that started it and sees the
                                ' cancel through _process.
                                If _cancelTransaction Then
                                    If Not _process Is Nothing Then
                                        _process.IFSFCancelTransaction()
                                    Else
                                        ApplicationLog.Log(LOG_DEBUG, "No transaction to cancel ")
                                    End If
                                End If

                            End If
                            ' For a packet read during a transaction, CheckForCancelTransaction
                            ' has already cleared _continueProcess, so no second transaction
                            ' starts.
                            If _continueProcess Then
                                _transactionInProgress = True
                                ProcessRequest()
                                ' Once a request has been processed, polling stops, and nothing in
                                ' this method restarts it.
                                _readTimer.Stop()
                                _readTimer.Enabled = False
                                _transactionInProgress = False
                            End If
                        End If
                        _readFinished = True
                    End If
                ElseIf readError = TIMED_OUT Then
                    _readTimer.Enabled = True
                    _readTimer.Start()
                End If
            Else
                _readTimer.Stop()
                _readTimer.Enabled = False
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try
    End Sub

    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        ' Severities other than Warning and Error are ignored; both of those are logged at
        ' LOG_ERROR with the schema message.
        If e.Severity = System.Xml.Schema.XmlSeverityType.Warning Then
            ApplicationLog.Log(LOG_ERROR, "IFSFHandler ValidationWarning = [" & e.Message & "]")
        ElseIf e.Severity = System.Xml.Schema.XmlSeverityType.Error Then
            ApplicationLog.Log(LOG_ERROR, "IFSFHandler ValidationError = [" & e.Message & "]")
        End If
    End Sub

    ''' <summary>
    ''' Side effects: sets _requestType and _deserializedObject, which SocketRead, ProcessRequest
    ''' and CheckForCancelTransaction all share. Returns SUCCESS only when a
    ''' non-null object was deserialised. The second argument is not read.
    ''' </summary>
    Private Function GetObjectfromXML(ByVal buffer As String, ByVal requestType As String) As Integer
        Dim returnValue As Integer = FAILURE
        Dim packetUtils As New Zenvito.Library.IfsfPacket.IFSFUtils
        Dim msg As String = ""

        Try
            ' BreakoutPacket parses the XML and exposes both the request kind and the deserialised
            ' object on packetUtils.
            packetUtils.BreakoutPacket(buffer, msg)
            _requestType = packetUtils.TypeofRequest
            _deserializedObject = packetUtils.DeserializedObject

            ' A packet that yields no object still overwrites _requestType and
            ' _deserializedObject, but returns FAILURE, so SocketRead skips processing it.
            If Not _deserializedObject Is Nothing Then
                returnValue = SUCCESS
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Callback handed to the transaction classes for terminal prompts. In integrated mode the
    ''' handler's result is written back through the ByRef argument and returned. If no handler
    ''' was supplied, the call throws and the exception is logged.
    ''' </summary>
    Public Function ProcessDeviceRequest(ByRef requestDetails As Common.RequestDetails) As Common.RequestDetails
        ''Return variable - requestDetails
        Dim requestDetailsReturn As New Common.RequestDetails
        Try
            If _isIntegratedListener Then
                requestDetails = _deviceRequestHandler(requestDetails)
            Else
                ' Outside integrated mode, RequestSuccessfullySent reports whether the outbound
                ' exchange completed. Request types that CreateDeviceRequest does not send still
                ' count as sent.
                If CreateDeviceRequest(requestDetails) = ServerTransaction.SUCCESS Then
                    requestDetails.RequestSuccessfullySent = True
                Else
                    requestDetails.RequestSuccessfullySent = False
                End If
            End If
            ' If an exception is thrown, the function returns a new empty RequestDetails, while
            ' the ByRef requestDetails may already hold partial changes.
            requestDetailsReturn = requestDetails
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        Return requestDetailsReturn
    End Function

    Private Function ProcessRequest() As Integer
        ' Returns the card transaction's result; every non-card request type returns FAILURE. A
        ' fresh ServerTransaction, TillInformation and TransactionInfo are made per request, so no
        ' state carries over from an earlier transaction.
        ProcessRequest = FAILURE
        Dim deviceRequestDetails As New Common.RequestDetails
        Dim result As Integer = FAILURE
        Dim sendTransactionResponse As Boolean = False

        Try
            ' Needs _guardianConfig. Without it this line throws, the exception is only logged,
            ' and no response is sent.
            _process = New ServerTransaction(AddressOf ProcessDeviceRequest, _guardianConfig, _guardianConfig.CommonConfig.TillInformation)
            _tdTillInfo = New TillInformation
            _tdTransInfo = New TransactionInfo

            Select Case _requestType

                Case IFSFConstants.RequestType.CardServiceRequest
                    Dim cardRequest As New CardServiceRequest
                    ' This is a late-bound conversion from Object. A packet whose object is not a
                    ' CardServiceRequest throws here and is only logged.
                    cardRequest = _deserializedObject
                    _originalCardServiceRequest = New CardServiceRequest
                    ' The request is kept here because _deserializedObject is overwritten whenever
                    ' another packet is read during the transaction. PrepareCardServiceResponse
                    ' reads RequestID and OriginalTransaction from this copy, not from
                    ' _deserializedObject.
                    _originalCardServiceRequest = cardRequest
                    ApplicationLog.Log(LOG_DEBUG, "CardServiceRequest [Request = " & cardRequest.RequestType.ToString & "]")
                    Select Case cardRequest.RequestType

                        ' Answered at once, without the shared purchase path. _tdTransInfo takes
                        ' only the simulator's test case from the request. With fuelBalanceEnquiry set,
                        ' PrepareCardServiceResponse reports Success whenever result is SUCCESS,
                        ' whatever the authorisation state.
                        Case CardRequestType.FuelBalanceEnquiry
                            Dim fuelBalanceProcess As FullyIntegratedTransaction
                            fuelBalanceProcess = New FullyIntegratedTransaction(AddressOf ProcessDeviceRequest, Nothing, _guardianConfig, _guardianConfig.CommonConfig.TillInformation)
                            Dim fuelBalance As New FuelBalanceInfo
                            If cardRequest.PrivateData IsNot Nothing Then _tdTransInfo.TestCaseId = cardRequest.PrivateData.TestCaseId
                            result = fuelBalanceProcess.ProcessFuelBalanceEnquiry(_tdTransInfo, fuelBalance)
                            PrepareCardServiceResponse(_tdTransInfo, result, False, True, fuelBalance.CardBalance)
                            SendResponse()
                            sendTransactionResponse = False
                        ' Each remaining type only sets TransType and goes through the shared path
                        ' below. Refund and MerchandiseReturn both map to refundcomplete, so the
                        ' response reports either one as Refund.
                        Case CardRequestType.PaymentReversal
                            _tdTransInfo.TransType = TransactionInfo.TransactionType.Cancellation
                            sendTransactionResponse = True
                        Case CardRequestType.CashWithdrawal
                            _tdTransInfo.TransType = TransactionInfo.TransactionType.purchaseWithCashback
                            sendTransactionResponse = True
                        Case CardRequestType.Refund
                            _tdTransInfo.TransType = TransactionInfo.TransactionType.refundcomplete
                            sendTransactionResponse = True
                        Case CardRequestType.Purchase
                            _tdTransInfo.TransType = TransactionInfo.TransactionType.purchaseSale
                            sendTransactionResponse = True
                        Case CardRequestType.MerchandiseReturn
                            _tdTransInfo.TransType = TransactionInfo.TransactionType.refundcomplete
                            sendTransactionResponse = True
                        Case CardRequestType.PaymentVoid
                            ' A failed validation still produces a response, with Failure as its
                            ' result. PrepareCardServiceResponse is told this is a reversal, so a
                            ' void that returns SUCCESS is reported as Success.
                            If ValidateInputForPaymentReversal(cardRequest) <> SUCCESS Then
                                result = FAILURE
                            Else
                                ''Handle 2 options available for reversing card payment
                                ' One option is through transactionRefNo and another via merchantRefNo
                                _tdTransInfo.TransactionReference = TextUtils.ConvertToInt(cardRequest.PrivateData.TransactionRefNo)
                                ' Both references are copied; which one identifies the payment is
                                ' left to VoidTransaction.
                                _tdTransInfo.MerchantReferenceNumber = cardRequest.PrivateData.TransactionRRN
                                _tdTransInfo.VoidAssociatedPreauths = cardRequest.PrivateData.VoidAssociatedPreauths
                                Dim voidProcess As VoidTransaction
                                voidProcess = New VoidTransaction(AddressOf ProcessDeviceRequest, _guardianConfig, _guardianConfig.CommonConfig.TillInformation)
                                result = voidProcess.ProcessRequest(_tdTransInfo, True, False)
                            End If
                            PrepareCardServiceResponse(_tdTransInfo, result, True)
                            SendResponse()
                            sendTransactionResponse = False
                        ' Preauthorisation, and any type not listed, leaves
                        ' sendTransactionResponse False, so no response is prepared or sent.
                        Case CardRequestType.Preauthorisation
                    End Select

                    If sendTransactionResponse Then
                        Dim productStr = New StringBuilder("")
                        If Not cardRequest.SaleItem Is Nothing Then
                            ' Each sale item is logged and added as a product, with money
                            ' converted to minor units by multiplying by 100. Example: a litre
                            ' item with Amount 45.67 and Quantity 30.5 passes 4567 and 3050. A
                            ' non-litre item with Amount 3.00 and Quantity 2 passes 300, an empty
                            ' string and 2.
                            For Each saleItem As CardServiceRequestSaleItem In cardRequest.SaleItem
                                productStr.Append(saleItem.AdditionalProductCode & " " & saleItem.ProductCode & " " & saleItem.Amount & " (" & saleItem.Quantity & " @ " & saleItem.UnitPrice & ")")
                                productStr.AppendLine()
                                If saleItem.UnitMeasure = UnitOfMeasureCode.Litres Then
                                    _tdTransInfo.FuelProductInfo.AddSingleTransactionProduct(saleItem.ProductCode, TextUtils.ConvertToInt(decimal.Multiply(saleItem.Amount, 100)), decimal.Multiply(saleItem.Quantity, 100))
                                Else
                                    _tdTransInfo.FuelProductInfo.AddSingleTransactionProduct(saleItem.ProductCode, TextUtils.ConvertToInt(decimal.Multiply(saleItem.Amount, 100)), "", TextUtils.ConvertToInt(saleItem.Quantity))
                                End If
                            Next
                        End If

                        ApplicationLog.Log(LOG_DEBUG, "New Request [CardServiceRequest Type: " & cardRequest.RequestType.ToString & " Value:" & cardRequest.TotalAmount.Value & " Products: " + productStr.ToString + "]")

                        ' Abs makes the amount positive whatever its sign, so -12.34 becomes 1234.
                        ' A zero total leaves TransactionAmount at its default.
                        If Abs(Convert.ToDouble(cardRequest.TotalAmount.Value)) > 0 Then
                            _tdTransInfo.TransactionAmount = TextUtils.ConvertToInt(decimal.Multiply(Abs(cardRequest.TotalAmount.Value), 100))
                        End If
                        ' Gratuity and cash start at zero. ExtractPrivateData below may set the
                        ' cash amount from the request's cashback.
                        _tdTransInfo.GratuityAmount = "0"
                        _tdTransInfo.CashAmount = "0"


                        ' ExtractPrivateData must run after TransactionAmount is set, because it
                        ' subtracts cashback from it. Example: total 30.00 with cashback 10.00
                        ' gives TransactionAmount 3000, then CashAmount 1000 and TransactionAmount
                        ' 2000. It also fills reference, token, expiry and test-case fields.
                        If Not cardRequest.PrivateData Is Nothing Then
                            If ExtractPrivateData(_originalCardServiceRequest.PrivateData, _tdTransInfo) = SUCCESS AndAlso _originalCardServiceRequest.POSdata IsNot Nothing Then
                                _tdTransInfo.TransMode = TransactionInfo.TransactionMode.Emv
                            Else
                                _tdTransInfo.TransMode = TransactionInfo.TransactionMode.Emv
                            End If
                        Else
                            _tdTransInfo.TransMode = TransactionInfo.TransactionMode.Emv
                        End If

                        ' An explicit currency on the request overrides the merchant's configured
                        ' currency.
                        If cardRequest.TotalAmount.CurrencySpecified Then
                            _tdTransInfo.CurrencyCode = cardRequest.TotalAmount.Currency.ToString
                        Else
                            _tdTransInfo.CurrencyCode = _guardianConfig.ServerConfig.MerchantsCurrency
                        End If
                        ' Sets the final TransMode. Fully integrated always uses Emv. Otherwise
                        ' POSdata decides only when both presence flags agree; a mix leaves the
                        ' mode already set.
                        If _guardianConfig.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.FullyIntegrated Then
                            _tdTransInfo.TransMode = TransactionInfo.TransactionMode.Emv
                        Else

                            If Not cardRequest.POSdata Is Nothing Then
                                If cardRequest.POSdata.CardHolderPresent AndAlso cardRequest.POSdata.CardPresent Then
                                    _tdTransInfo.TransMode = TransactionInfo.TransactionMode.Emv
                                ElseIf cardRequest.POSdata.CardHolderPresent = False AndAlso cardRequest.POSdata.CardPresent = False Then
                                    _tdTransInfo.TransMode = TransactionInfo.TransactionMode.CardNotPresent
                                End If
                            End If
                        End If

                        ' Takes six characters from index 4 of the request ID when no POS
                        ' reference was supplied. Example: RequestID "REQ-00012345" gives
                        ' "000123". IDs shorter than 10 characters are skipped, so Substring
                        ' cannot run past the end.
                        If _tdTransInfo.ReferenceText1.Length = 0 AndAlso cardRequest.RequestID.Length >= 10 Then
                            _tdTransInfo.ReferenceText1 = cardRequest.RequestID.Substring(4, 6)
                        End If
                        ' Blocks until the transaction ends. That includes any prompts routed
                        ' through ProcessDeviceRequest and any cancel passed in from another timer
                        ' tick.
                        result = _process.ProcessTransaction(_tdTransInfo)
                        PrepareCardServiceResponse(_tdTransInfo, result)

                        ' If an authorised result cannot be delivered to the client, the
                        ' transaction is voided so it does not stand unknown to the point of sale.
                        If SendResponse() = FAILURE AndAlso _tdTransInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
                            Dim voidProcess As VoidTransaction
                            voidProcess = New VoidTransaction(AddressOf ProcessDeviceRequest, _guardianConfig, _guardianConfig.CommonConfig.TillInformation)
                            ApplicationLog.Log(LOG_ERROR, "Failed sending card service response to client - reversing transaction")
                            voidProcess.ProcessRequest(_tdTransInfo, True, True)
                        End If

                        ' E-commerce processing keeps the session open; every other transaction
                        ' logs out and disconnects here.
                        If Not _tdTransInfo.EcommProcessing Then
                            _process.LogoutAndDisconnect()
                        End If

                    End If

                Case IFSFConstants.RequestType.DeviceRequest
                    ' Inbound DeviceRequests are only logged; no branch builds or sends a reply.
                    Dim receivedDeviceRequest As New DeviceRequest
                    receivedDeviceRequest = _deserializedObject
                    ApplicationLog.Log(LOG_DEBUG, "DeviceRequest [Request =" + receivedDeviceRequest.RequestType.ToString() + "]")
                    Select Case receivedDeviceRequest.RequestType
                        Case DeviceRequestType.GetString
                        Case DeviceRequestType.GetNumber
                        Case DeviceRequestType.GetConfirmation
                        Case DeviceRequestType.Output
                        Case DeviceRequestType.Display, DeviceRequestType.Print
                            Dim processDevice As New Common.RequestDetails
                    End Select

                Case IFSFConstants.RequestType.ServiceRequest
                    ' LogOn and LogOff get no response. ConfigPush and EndOfDay are echoed back as
                    ' Success, and report requests are answered through PrepareServiceResponse.
                    Dim receivedServiceRequest As New ServiceRequest
                    receivedServiceRequest = _deserializedObject
                    ApplicationLog.Log(LOG_DEBUG, "ServiceRequest [Request =" + receivedServiceRequest.RequestType.ToString() + "]")
                    Select Case receivedServiceRequest.RequestType
                        Case ServiceRequestType.LogOn
                        Case ServiceRequestType.LogOff
                        ' The reply copies RequestID, WorkstationID and ApplicationSender from the
                        ' request so the sender can match it.
                        Case ServiceRequestType.ConfigPush
                            'Corrected config response to platform
                            Dim configResponse As New ServiceResponse

                            configResponse.OverallResult = RequestResultType.Success
                            configResponse.RequestID = receivedServiceRequest.RequestID
                            configResponse.WorkstationID = receivedServiceRequest.WorkstationID
                            configResponse.RequestType = ServiceRequestType.ConfigPush
                            configResponse.ApplicationSender = receivedServiceRequest.ApplicationSender
                            SendServiceResponse(configResponse)
                        Case ServiceRequestType.EndOfDay
                            Dim configResponse As New ServiceResponse

                            configResponse.OverallResult = RequestResultType.Success
                            configResponse.RequestID = receivedServiceRequest.RequestID
                            configResponse.WorkstationID = receivedServiceRequest.WorkstationID
                            configResponse.RequestType = ServiceRequestType.EndOfDay
                            configResponse.ApplicationSender = receivedServiceRequest.ApplicationSender
                            SendServiceResponse(configResponse)
                        Case ServiceRequestType.XReport
                            Dim reportResponse As New ServiceResponse
                            PrepareServiceResponse(receivedServiceRequest, ProcessReport.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_XREPORT, reportResponse)
                            SendServiceResponse(reportResponse)
                        ' A reconciliation request generates the same Z report, and
                        ' PrepareServiceResponse labels the response ZReport.
                        Case ServiceRequestType.ZReport, ServiceRequestType.ReconciliationReport
                            Dim reportResponse As New ServiceResponse
                            PrepareServiceResponse(receivedServiceRequest, ProcessReport.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_ZREPORT, reportResponse)
                            SendServiceResponse(reportResponse)
                    End Select
                ' Inbound DeviceResponse, HeartBeat and ServiceResponse packets cause no action.
                Case IFSFConstants.RequestType.DeviceResponse
                    Dim receivedDeviceResponse As New DeviceResponse
                    receivedDeviceResponse = _deserializedObject
                Case IFSFConstants.RequestType.HeartBeat
                Case IFSFConstants.RequestType.ServiceResponse
            End Select


        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

        Return result
    End Function

    Private Function ValidateInputForPaymentReversal(ByVal cardRequest As CardServiceRequest) As Integer
        ' Passes when PrivateData exists and either TransactionRRN is present or TransactionRefNo
        ' converts to a positive number. Example: RefNo "0" with no RRN fails; RefNo "1234" with
        ' no RRN passes; any RRN passes whatever RefNo holds.
        ValidateInputForPaymentReversal = FAILURE
        ''we just need transactionRefNo or transactionRRN
        If cardRequest.PrivateData Is Nothing Then
            ApplicationLog.Log(LOG_ERROR, "PrivateData field in card service request is nothing")
        ElseIf cardRequest.PrivateData.TransactionRefNo Is Nothing AndAlso cardRequest.PrivateData.TransactionRRN Is Nothing Then
            ApplicationLog.Log(LOG_ERROR, "PrivateData (transactionrefno/RRN) field in card service request is nothing")
        ElseIf TextUtils.ConvertToInt(cardRequest.PrivateData.TransactionRefNo) <= 0 AndAlso cardRequest.PrivateData.TransactionRRN Is Nothing Then
            ApplicationLog.Log(LOG_ERROR, "Invalid Transactionrefno/RRN  in card service request")
        Else
            'Passes initial validation
            'Further checks done in VoidTransaction
            ValidateInputForPaymentReversal = SUCCESS
        End If
    End Function

    ''for device requests
    Private Function CreateDevice(ByVal address As String, ByVal port As Integer) As Integer
        ' Opens a fresh socket to the configured device-request address for every exchange. The
        ' read limits are fixed at 30 and the OPI flag follows the integration type.
        ' _outputProtocol is replaced only after a successful connect.
        CreateDevice = FAILURE
        Dim deviceParams As New SocketDeviceParameters
        deviceParams.RemoteIpAddress = address.ToString
        deviceParams.RemotePortNumber = port
        deviceParams.MaxReadTimeout = 30
        _outputDevice = New Device(deviceParams, AddressOf CleanPacket)
        _outputDevice.Configure()

        _outputProtocolParameters = New XmlProtocolParameters

        If _guardianConfig.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.FullyIntegrated Then
            _outputProtocolParameters.IsOPIImplementation = True
        Else
            _outputProtocolParameters.IsOPIImplementation = False
        End If

        _outputProtocolParameters.ReadPacketTimeout = 30
        _outputProtocolParameters.XSDLocation = _guardianConfig.ServerConfig.XsdLocation

        Try
            If _outputDevice.Connect() = SUCCESS Then
                _outputProtocol = New XmlProtocol(_outputDevice, _outputProtocolParameters)
                ' Processes pending Windows Forms messages before the caller sends the request.
                Application.DoEvents()
                CreateDevice = SUCCESS
            Else
                ApplicationLog.Log(LOG_ERROR, "Failed connecting to for device request")
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

    End Function

    ''Keep packets as is - don't want to cleanpackets for device request / response
    Private Function CleanPacket(ByVal inPacket As String, ByRef outPacket As String) As Integer
        ' A pass-through: returns SUCCESS and leaves outPacket unassigned, so outbound device
        ' packets are not altered.
        Return SUCCESS
    End Function

    Private Function CreateDeviceRequest(ByRef details As Common.RequestDetails) As Integer
        ' Builds a DeviceRequest from the prompt details, sends it on a new outbound connection
        ' and waits for the reply. On success, InterpretDeviceResponse writes the answer back into
        ' details. Returns FAILURE on a connection failure, a send failure or a timeout.
        Dim deviceRequestXml As String = ""

        Dim returnCode As Integer = FAILURE

        Dim count = 0
        Dim connected As Boolean = False
        Try
            ' Only these seven prompt types are sent. Any other type, such as SelectionMenu or
            ' Print, is reported as successful without sending a packet.
            If details.TypeofRequest <> RequestConstants.RequestType.GetString _
            AndAlso details.TypeofRequest <> RequestConstants.RequestType.GetNumber _
            AndAlso details.TypeofRequest <> RequestConstants.RequestType.GetConfirmation _
            AndAlso details.TypeofRequest <> RequestConstants.RequestType.Receipt _
            AndAlso details.TypeofRequest <> RequestConstants.RequestType.Display _
            AndAlso details.TypeofRequest <> RequestConstants.RequestType.PinRequest _
            AndAlso details.TypeofRequest <> RequestConstants.RequestType.Confirm Then
                returnCode = SUCCESS
                details.Success = True

            ElseIf _waitingForResponse Then
                returnCode = SUCCESS
                details.Success = True
            Else
                _deviceRequest = New DeviceRequest
                ' Fixed identifiers are used; RequestID is "1" on every request.
                _deviceRequest.ApplicationSender = "GuardianServer"
                _deviceRequest.RequestID = "1"
                _deviceRequest.SequenceID = "0"
                _deviceRequest.POPID = "1"
                _deviceRequest.WorkstationID = "1"

                ' Every confirmation becomes GetData whatever GetAnswerDisplayOkOnly says. The
                ' difference between the two is carried by the input command built below.
                Select Case details.TypeofRequest
                    Case RequestConstants.RequestType.Display, RequestConstants.RequestType.Receipt
                        _deviceRequest.RequestType = DeviceRequestType.Print
                    Case RequestConstants.RequestType.GetNumber, RequestConstants.RequestType.GetString, RequestConstants.RequestType.PinRequest
                        _deviceRequest.RequestType = DeviceRequestType.GetData
                    Case RequestConstants.RequestType.GetConfirmation, RequestConstants.RequestType.Confirm
                        'Force deviceREquest to get Number  - no way is guardianserver putting the box into report mode / offline mode
                        'Will mean no input devices can supply a signature and will require remote user to swipe card 
                        If details.GetAnswerDisplayOkOnly Then
                            _deviceRequest.RequestType = DeviceRequestType.GetData
                        Else
                            _deviceRequest.RequestType = DeviceRequestType.GetData
                        End If
                    Case RequestConstants.RequestType.SelectionMenu
                End Select

                ' These helpers write the enum values of details as numeric text on
                ' _deviceRequest, so they must run after _deviceRequest is created.
                MapRequestDataEntryType(details)
                MapRequestQuestionType(details)
                MapRequestReceiptType(details)

                Dim deviceInputCommand As New DeviceRequestInputCommand
                ' Confirmations ask for integer input, or for a single-key OK when OK-only is set.
                ' GetNumber asks for currency input with DecimalPlaces as Length. GetString and
                ' PinRequest ask for string input within the given lengths. Display and Receipt
                ' get no command.
                If (details.TypeofRequest = RequestConstants.RequestType.GetConfirmation Or details.TypeofRequest = RequestConstants.RequestType.Confirm) AndAlso Not details.GetAnswerDisplayOkOnly Then
                    deviceInputCommand.Value = CommandType.GetIntegerInput
                ElseIf (details.TypeofRequest = RequestConstants.RequestType.GetConfirmation Or details.TypeofRequest = RequestConstants.RequestType.Confirm) AndAlso (details.GetAnswerDisplayOkOnly) Then
                    deviceInputCommand.Value = CommandType.GetOKOnly
                    deviceInputCommand.MinLength = "1"
                    deviceInputCommand.MaxLength = "1"
                ElseIf details.TypeofRequest = RequestConstants.RequestType.GetNumber Then
                    deviceInputCommand.Value = CommandType.GetCurrencyInput
                    deviceInputCommand.Length = details.DecimalPlaces.ToString
                    deviceInputCommand.MinLength = details.InputMinLength
                    deviceInputCommand.MaxLength = details.InputMaxLength
                ElseIf details.TypeofRequest = RequestConstants.RequestType.GetString Then
                    deviceInputCommand.Value = CommandType.GetStringInput
                    deviceInputCommand.MinLength = details.InputMinLength
                    deviceInputCommand.MaxLength = details.InputMaxLength
                ElseIf details.TypeofRequest = RequestConstants.RequestType.PinRequest Then
                    deviceInputCommand.Value = CommandType.GetStringInput
                    deviceInputCommand.MinLength = details.InputMinLength
                    deviceInputCommand.MaxLength = details.InputMaxLength
                Else
                    deviceInputCommand = Nothing
                End If

                ' A single output block is used; receipts target the printer and everything else
                ' targets the application screen.
                Dim deviceOutput(0) As DeviceRequestOutput
                deviceOutput(0) = New DeviceRequestOutput

                If details.TypeofRequest = RequestConstants.RequestType.Receipt Then
                    deviceOutput(0).OutDeviceTarget = DeviceType.Printer
                Else
                    deviceOutput(0).OutDeviceTarget = DeviceType.ApplicationScreen 'probably as an Optional parameter
                End If

                Dim outputText(0) As DeviceRequestOutputTextLine
                outputText(0) = New DeviceRequestOutputTextLine
                outputText(0).Value = details.Message

                ' Marking the request CardPresented makes SocketRead pause inbound polling for as
                ' long as this is the latest request.
                If details.CardPresented Then
                    Dim cardPresented As New DeviceRequestPrivateData
                    cardPresented.CardPresented = True
                    _deviceRequest.PrivateData = cardPresented
                End If
                If details.TypeofRequest = RequestConstants.RequestType.Receipt Then
                    ' Receipt lines follow the message. Example: 3 receipt lines resize the array
                    ' to indexes 0 to 3 and fill indexes 1 to 3.
                    ReDim Preserve outputText(details.ReceiptTextLines.Count)
                    For index As Integer = 0 To details.ReceiptTextLines.Count - 1
                        outputText(index + 1) = New DeviceRequestOutputTextLine
                        outputText(index + 1).Value = details.ReceiptTextLines(index)

                    Next
                Else
                    ' Each non-blank auth message is appended, and a PIN request adds an empty
                    ' line after each one. Example: a PIN request with messages 1 and 3 set gives
                    ' Message, message 1, blank, message 3, blank, with count ending at 4.
                    If details.AuthMessage1.Trim <> "" Then
                        count = count + 1
                        ReDim Preserve outputText(count)
                        outputText(count) = New DeviceRequestOutputTextLine
                        outputText(count).Value = details.AuthMessage1

                        If details.TypeofRequest = RequestConstants.RequestType.PinRequest Then
                            count = count + 1
                            ReDim Preserve outputText(count)
                            outputText(count) = New DeviceRequestOutputTextLine
                            outputText(count).Value = ""
                        End If

                    End If

                    If details.AuthMessage2.Trim <> "" Then
                        count = count + 1
                        ReDim Preserve outputText(count)
                        outputText(count) = New DeviceRequestOutputTextLine
                        outputText(count).Value = details.AuthMessage2
                        If details.TypeofRequest = RequestConstants.RequestType.PinRequest Then
                            count = count + 1
                            ReDim Preserve outputText(count)
                            outputText(count) = New DeviceRequestOutputTextLine
                            outputText(count).Value = ""
                        End If
                    End If
                    If details.AuthMessage3.Trim <> "" Then
                        count = count + 1
                        ReDim Preserve outputText(count)
                        outputText(count) = New DeviceRequestOutputTextLine
                        outputText(count).Value = details.AuthMessage3
                        If details.TypeofRequest = RequestConstants.RequestType.PinRequest Then
                            count = count + 1
                            ReDim Preserve outputText(count)
                            outputText(count) = New DeviceRequestOutputTextLine
                            outputText(count).Value = ""
                        End If
                    End If
                End If
                deviceOutput(0).TextLine = outputText
                _deviceRequest.Output = deviceOutput
                ' Only prompt types that expect an answer get an Input block.
                If details.TypeofRequest <> RequestConstants.RequestType.SelectionMenu AndAlso details.TypeofRequest <> RequestConstants.RequestType.Receipt AndAlso details.TypeofRequest <> RequestConstants.RequestType.Print AndAlso details.TypeofRequest <> RequestConstants.RequestType.Display Then
                    Dim deviceInput As New DeviceRequestInput
                    deviceInput.InDeviceTarget = DeviceType.PosDevice
                    deviceInput.Command = deviceInputCommand
                    _deviceRequest.Input = deviceInput
                End If

                ' Read ResponseXML immediately, because the shared serialiser is reused by
                ' SendResponse.
                _ifsfUtils.CreateXMLFromObject(_deviceRequest, "DeviceRequest")
                deviceRequestXml = _ifsfUtils.ResponseXML.Trim

                ' Returns before _waitingForResponse is set and before any connection exists, so
                ' there is nothing to reset or disconnect.
                If CreateDevice(_guardianConfig.ServerConfig.DeviceRequestIPAddress, _guardianConfig.ServerConfig.DeviceRequestPort) <> SUCCESS Then
                    'Failed connection/ reset device
                    ApplicationLog.Log(LOG_ERROR, "Device request connection failed")
                    Return FAILURE

                End If
                connected = True
                ' Replaces every occurrence, including any in message text, not only the encoding
                ' in the XML declaration.
                deviceRequestXml = deviceRequestXml.Replace("utf-8", "UTF-8")
                If _outputProtocol.SendPacket(deviceRequestXml.Trim) = SUCCESS Then

                    ' Starts the wait window that SocketReadResponse measures against
                    ' _deviceTimeoutValue.
                    _deviceResponseStartReadTime = 0
                    _deviceResponseStartReadTime = DateTimeUtils.DateToUtc(Now)
                    _waitingForResponse = True
                    Dim deviceReceiptResponse As New DeviceResponse
                    ' SocketReadResponse returns False only after setting _timedOut, so one of
                    ' these two branches always clears the wait flag.
                    If SocketReadResponse(deviceReceiptResponse) = True Then
                        InterpretDeviceResponse(details, deviceReceiptResponse)
                        _waitingForResponse = False
                        returnCode = SUCCESS
                    ElseIf _timedOut Then
                        _waitingForResponse = False
                        returnCode = FAILURE
                    End If
                Else
                    ApplicationLog.Log(LOG_ERROR, "DeviceRequest not sent")
                End If
                ' The device is disconnected after every exchange, whether it succeeded or not.
                connected = False
                _outputDevice.Disconnect()
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex)
            ' Clearing the flag here keeps the next prompt from being answered by the guard above
            ' without being sent.
            _waitingForResponse = False
            If connected Then
                _outputDevice.Disconnect()
            End If
        End Try

        Return returnCode
    End Function
    Private Function SocketReadResponse(ByRef response As DeviceResponse) As Boolean
        ' Loops on the outbound protocol until a packet parses to an object, ReadPacket returns
        ' FAILURE, or the wait window runs out. Any other read code just reads again.
        SocketReadResponse = False

        Dim readError As Integer = 0
        Dim buffer As String = ""
        Dim endRead As Boolean = False
        Dim responseTime As Long = 0

        _timedOut = False
        'Response waiting for beep - if no response timeout - force offline mode
        While endRead = False
            readError = _outputProtocol.ReadPacket(buffer)

            ' A hard read failure is treated like a timeout and ends the wait at once.
            If readError = FAILURE Then
                endRead = True
                _timedOut = True
            Else
                If readError = SUCCESS Then
                    If buffer.Trim <> "" Then
                        Dim packetUtils As New Zenvito.Library.IfsfPacket.IFSFUtils
                        Dim msg As String = ""
                        Dim parsed As Boolean = False
                        Try
                            packetUtils.BreakoutPacket(buffer, msg)
                            parsed = Not packetUtils.DeserializedObject Is Nothing
                        Catch ex As Exception
                            ApplicationLog.LogException(ex)
                        End Try
                        ' Any parsed object ends the loop. The assignment is late-bound, so an
                        ' object of another type throws here and the exception reaches
                        ' CreateDeviceRequest's Catch.
                        If parsed Then
                            Dim dr As New DeviceResponse
                            dr = packetUtils.DeserializedObject
                            response = dr
                            endRead = True
                        End If
                    End If
                End If
                ' The time is checked on every pass, even after a successful parse, so a reply at
                ' the limit still counts as timed out. Example: start 1000 and limit 90 keep
                ' reading at 1089 and stop at 1090.
                responseTime = DateTimeUtils.DateToUtc(Now)
                If (responseTime - _deviceResponseStartReadTime) >= _deviceTimeoutValue Then
                    endRead = True
                    Dim messageString = "Timed out waiting for DeviceResponse StartTime [" & DateTimeUtils.UtcToDateString(_deviceResponseStartReadTime) & "] End Time [" & DateTimeUtils.UtcToDateString(responseTime) & "]"
                    _timedOut = True
                    ApplicationLog.Log(LOG_ERROR, messageString)
                End If
            End If
        End While
        ' endRead is always True once the loop exits, so the result is simply the inverse of
        ' _timedOut.
        If endRead Then
            If _timedOut Then
                SocketReadResponse = False
            Else
                SocketReadResponse = True
            End If
        Else
            SocketReadResponse = False
        End If
    End Function

    Private Function InterpretDeviceResponse(ByRef details As Common.RequestDetails, ByRef response As DeviceResponse) As Integer
        ' CreateDeviceRequest ignores the returned value; the answer travels back through details.
        InterpretDeviceResponse = ServerTransaction.FAILURE
        Dim returnValue = New StringBuilder("")

        Try
            Dim deviceRequestResponse As New Common.RequestDetails


            ' A result other than Success leaves details untouched, including whatever Success
            ' value it already held.
            If response.OverallResult = RequestResultType1.Success Then
                If Not response.Input Is Nothing Then
                    'did not implement get password
                    If details.TypeofRequest = RequestConstants.RequestType.GetNumber Then
                        details.ReturnValue = response.Input.InputValue.InNumber
                    ElseIf details.TypeofRequest = RequestConstants.RequestType.GetConfirmation Or details.TypeofRequest = RequestConstants.RequestType.Confirm Then
                        ' The ToUpper call makes "y" and "Y" both count as Yes; any other string,
                        ' or no string with a False boolean, counts as No.
                        If response.Input.InputValue.InBoolean Or (Not response.Input.InputValue.InString Is Nothing AndAlso response.Input.InputValue.InString.ToUpper = "Y") Then
                            details.QuestionResponse = RequestConstants.SecurityAnswerResponse.Yes
                        Else
                            details.QuestionResponse = RequestConstants.SecurityAnswerResponse.No
                        End If
                    Else
                        details.ReturnValue = response.Input.InputValue.InString
                    End If

                Else
                    details.ReturnValue = ""
                End If
                details.Success = True

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try
        Return InterpretDeviceResponse
    End Function


    Private Function PrepareCardServiceResponse(ByVal transInfo As TransactionData.TransactionInfo, ByVal transResponseCode As Integer, _
                                                Optional ByVal paymentReversal As Boolean = False, Optional ByVal fuelBalanceEnquiry As Boolean = False, Optional ByVal fuelBalance As Integer = 0) As Integer
        ' Builds the CardServiceResponse into _cardServiceResponse for SendResponse to send.
        ' Callers ignore its return value.
        PrepareCardServiceResponse = FAILURE
        Try
            Dim response As New CardServiceResponse
            Dim approved As Boolean = False
            Dim cardTypeAsInt As Integer = 0

            ' The reversal and fuel-balance flags override the mapping from TransType. A TransType
            ' not listed leaves RequestType at its default.
            If paymentReversal Then
                response.RequestType = CardRequestType.PaymentVoid
            ElseIf fuelBalanceEnquiry Then
                response.RequestType = CardRequestType.FuelBalanceEnquiry
            Else
                Select Case transInfo.TransType
                    Case TransactionInfo.TransactionType.purchaseSale, TransactionInfo.TransactionType.accountVerification, TransactionInfo.TransactionType.purchaseSaleWithMerchantCategorySupplement
                        response.RequestType = CardRequestType.Purchase
                    Case TransactionInfo.TransactionType.purchaseWithCashback
                        response.RequestType = CardRequestType.CashWithdrawal
                    Case TransactionInfo.TransactionType.refundcomplete
                        response.RequestType = CardRequestType.Refund
                    Case TransactionInfo.TransactionType.Cancellation
                        response.RequestType = CardRequestType.PaymentReversal
                End Select
            End If

            response.ApplicationSender = "GuardianServer"
            response.WorkstationID = "1"
            response.POPID = "1"
            ' Needs _originalCardServiceRequest, which ProcessRequest sets before any call here.
            response.RequestID = _originalCardServiceRequest.RequestID

            ' Success needs a successful call and either an Authorised state or a reversal or
            ' fuel-balance flag. Example: a SUCCESS result with a NotApproved state still reports
            ' Failure.
            If transResponseCode = ServerTransaction.SUCCESS Then
                If transInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Or paymentReversal Or fuelBalanceEnquiry Then
                    response.OverallResult = RequestResultType.Success
                    approved = True
                Else
                    response.OverallResult = RequestResultType.Failure
                End If
            Else
                response.OverallResult = RequestResultType.Failure
            End If

            Dim terminal As New CardServiceResponseTerminal
            terminal.TerminalID = transInfo.TerminalId
            If Not _originalCardServiceRequest.OriginalTransaction Is Nothing Then
                terminal.TerminalBatch = _originalCardServiceRequest.OriginalTransaction.TerminalBatch
            End If

            ' The STAN and TransactionRefNo both come from TransactionReference.
            terminal.STAN = transInfo.TransactionReference

            Dim tender As New CardServiceResponseTender
            Dim totalAmount As New CardServiceResponseTenderTotalAmount
            Dim authorization As New CardServiceResponseTenderAuthorization

            totalAmount.Value = CurrencyUtils.FormatAmount(transInfo.TransactionAmount, 2)

            ' Fully integrated cashback adds the cash back into the total. Example:
            ' TransactionAmount 2000 and CashAmount 1000 give a total built from 3000, with 2000
            ' as the original and payment amounts. Otherwise only CashBackAmount is added.
            If transInfo.TransType = TransactionInfo.TransactionType.purchaseWithCashback AndAlso TextUtils.ConvertToInt(transInfo.CashAmount) > 0 Then
                If _guardianConfig.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.FullyIntegrated Then
                    totalAmount.Value = CurrencyUtils.FormatAmount(TextUtils.ConvertToInt(transInfo.TransactionAmount) + TextUtils.ConvertToInt(transInfo.CashAmount), 2)
                    totalAmount.CashBackAmount = CurrencyUtils.FormatAmount(transInfo.CashAmount, 2)
                    totalAmount.CashBackAmountSpecified = True
                    totalAmount.OriginalAmount = CurrencyUtils.FormatAmount(transInfo.TransactionAmount, 2)
                    totalAmount.OriginalAmountSpecified = True
                    totalAmount.PaymentAmount = CurrencyUtils.FormatAmount(transInfo.TransactionAmount, 2)
                    totalAmount.PaymentAmountSpecified = True
                Else
                    totalAmount.CashBackAmount = CurrencyUtils.FormatAmount(transInfo.CashAmount, 2)
                    totalAmount.CashBackAmountSpecified = True
                End If
            End If

            ' Any state other than the three listed maps to "E".
            Select Case transInfo.CurrentTransactionState
                Case TransactionInfo.TransactionState.Authorised
                    authorization.ResponseCode = "A"
                Case TransactionInfo.TransactionState.NotApproved
                    authorization.ResponseCode = "C"
                Case TransactionInfo.TransactionState.Cancelled
                    authorization.ResponseCode = "D"
                Case Else
                    authorization.ResponseCode = "E"
            End Select

            authorization.TimeStamp = Now

            authorization.TransactionRefNo = transInfo.TransactionReference
            authorization.TrackingToken = transInfo.TrackingToken

            authorization.DonationAmount = CurrencyUtils.FormatAmount(transInfo.DonationAmount, 2)
            authorization.GratuityAmount = CurrencyUtils.FormatAmount(transInfo.GratuityAmount, 2)

            authorization.TransRRN = transInfo.MerchantReferenceNumber

            ' Card details are filled only when approved. Example: a 16-character obscured number
            ' gives its last 4 characters as CardPAN, or the whole string when
            ' RedactedPanInIfsfCardPanField is set, and its first 6 as PanIIN. Shorter numbers
            ' skip the matching field.
            If approved Then
                authorization.ApprovalCode = transInfo.AuthorisationCode
                If transInfo.ObscuredCardNumber.Length > 4 Then
                    If _guardianConfig.ServerConfig.RedactedPanInIfsfCardPanField Then
                        authorization.CardPAN = transInfo.ObscuredCardNumber
                    Else
                        authorization.CardPAN = transInfo.ObscuredCardNumber.Substring(transInfo.ObscuredCardNumber.Length - 4)
                    End If
                End If
                If transInfo.ObscuredCardNumber.Length > 6 Then
                    authorization.PanIIN = transInfo.ObscuredCardNumber.Substring(0, 6)
                End If
                authorization.CardCircuit = transInfo.CardScheme
                authorization.Merchant = transInfo.MerchantNumber

                If transInfo.CardClassification = TransactionInfo.CardClass.Fuel Then
                    authorization.IsFuelCard = True
                    authorization.IsBunkered = transInfo.FuelBunkerCard
                    authorization.IsBunkeredSpecified = True
                    authorization.IsFuelCardSpecified = True
                    authorization.DisallowedFueldProducts = transInfo.FuelProductInfo.GetDisallowedProducts
                    authorization.CarRegistration = transInfo.RegistrationNumber
                    authorization.OdometerReading = transInfo.OdometerReading
                Else
                    authorization.IsFuelCard = False
                    authorization.IsBunkered = False
                    authorization.IsBunkeredSpecified = True
                    authorization.IsFuelCardSpecified = True
                    authorization.DisallowedFueldProducts = ""
                End If


            Else
                authorization.ApprovalCode = ""
                authorization.CardPAN = ""
                authorization.CardCircuit = ""
                authorization.IsFuelCard = False
                authorization.IsBunkered = False
                authorization.IsBunkeredSpecified = True
                authorization.IsFuelCardSpecified = True
            End If

            ' Any entry type other than Emv, Track2 or Contactless is reported as "Key".
            Select Case transInfo.DataEntry
                Case TransactionInfo.DataEntryType.Emv
                    authorization.MethodOfPay = "Chip"
                Case TransactionInfo.DataEntryType.Track2
                    authorization.MethodOfPay = "Swipe"
                Case TransactionInfo.DataEntryType.Contactless
                    authorization.MethodOfPay = "Tap"
                Case Else
                    authorization.MethodOfPay = "Key"
            End Select

            ' fuelBalance is 0 unless the call came from a fuel balance enquiry.
            authorization.CardBalance = fuelBalance

            ' The error message is added only to failed responses that carry error information.
            If response.OverallResult = RequestResultType.Failure AndAlso Not transInfo.GetErrorInformation Is Nothing Then
                authorization.ErrorMessage = transInfo.GetErrorInformation.ErrorMessage
            End If

            ' The loyalty section is sent as empty objects with LoyaltyFlag False.
            Dim loyalty As New CardServiceResponseLoyalty
            Dim loyaltyAmount As New CardServiceResponseLoyaltyLoyaltyAmount
            Dim loyaltyCard As New CardServiceResponseLoyaltyLoyaltyCard
            Dim loyaltyApprovalCode As New CardServiceResponseLoyaltyLoyaltyApprovalCode

            loyalty.LoyaltyAmount = loyaltyAmount
            loyalty.LoyaltyApprovalCode = loyaltyApprovalCode
            loyalty.LoyaltyCard = loyaltyCard
            loyalty.LoyaltyFlag = False
            loyalty.LoyaltyTimeStampSpecified = False

            Dim cardScheme$ = transInfo.CardScheme

            tender.TotalAmount = totalAmount
            tender.Authorization = authorization
            response.Tender = tender
            response.Terminal = terminal
            response.Loyalty = loyalty

            _cardServiceResponse = New CardServiceResponse
            ' Storing the response here is what SendResponse sends next.
            _cardServiceResponse = response

            Dim utils As New IFSFUtils
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try

    End Function

    Private Function PrepareServiceResponse(ByVal request As ServiceRequest, ByVal reportType As ProcessReport.REPORTHOOK_REPORTTYPE, ByRef response As ServiceResponse) As Integer
        ' Generates the report through ProcessReport, whose prompts go through
        ' ProcessDeviceRequest, using the TillInformation that ProcessRequest just created.
        ' Per-scheme sale and refund totals are then copied into the response.
        PrepareServiceResponse = FAILURE
        Try
            Dim report As New ProcessReport(AddressOf ProcessDeviceRequest, _guardianConfig, _tdTillInfo)

            If report.GenerateReport(reportType) Then
                response.OverallResult = RequestResultType.Failure
            Else
                response.OverallResult = RequestResultType.Success
            End If
            response.RequestID = request.RequestID
            response.WorkstationID = request.WorkstationID
            ' Any report type other than X is labelled ZReport, including a reconciliation
            ' request.
            If reportType = ProcessReport.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_XREPORT Then
                response.RequestType = ServiceRequestType.XReport
            Else
                response.RequestType = ServiceRequestType.ZReport
            End If


            response.ApplicationSender = request.ApplicationSender

            ' These terminal values are fixed and do not come from the request or the report.
            Dim Terminal As New ServiceResponseTerminal

            Terminal.TerminalID = "SS80321301"
            Terminal.TerminalBatch = "1019"
            Terminal.STAN = "216489"

            Dim totalAmounts As New List(Of ServiceResponseReconciliationTotalAmount)

            Dim index As Integer = 0

            ' Each scheme adds a purchase entry only when its sales are above 0 and a refund entry
            ' only when its refunds are above 0. Example: two schemes, the first with sales only
            ' and the second with both, give three entries.
            For index = 0 To report.CardSchemeCount - 1
                If report.GetSaleAmount(index) > 0 Then
                    Dim reconciliationPurchase As New ServiceResponseReconciliationTotalAmount
                    reconciliationPurchase.PaymentType = TransactionType.Purchase
                    reconciliationPurchase.NumberPayments = report.GetSaleTransactionCount(index).ToString
                    reconciliationPurchase.CardCircuit = report.GetCardScheme(index)
                    reconciliationPurchase.CardCircuitSpecified = True
                    reconciliationPurchase.Acquirer = "1"
                    reconciliationPurchase.Cashback = report.GetCashbackAmount(index)
                    reconciliationPurchase.Value = report.GetSaleAmount(index)
                    totalAmounts.Add(reconciliationPurchase)

                End If
                If report.GetRefundAmount(index) > 0 Then
                    Dim reconciliationRefund As New ServiceResponseReconciliationTotalAmount
                    reconciliationRefund.PaymentType = TransactionType.Refund
                    reconciliationRefund.NumberPayments = report.GetRefundTransactionCount(index).ToString
                    reconciliationRefund.CardCircuit = report.GetCardScheme(index)
                    reconciliationRefund.CardCircuitSpecified = True 'note sure why has 'specified' because not optional could be due to original implementation as anonymous type
                    reconciliationRefund.Acquirer = "1"
                    reconciliationRefund.Value = report.GetRefundAmount(index)
                    totalAmounts.Add(reconciliationRefund)
                End If
            Next

            Dim reconciliation As New ServiceResponseReconciliation
            ' A report with no non-zero totals sends an empty array.
            reconciliation.TotalAmount = totalAmounts.ToArray

            Dim authorisation As New ServiceResponseAuthorisation

            authorisation.TimeStamp = Now
            authorisation.AcquirerID = "1"


            response.Terminal = Terminal
            response.Reconciliation = reconciliation
            response.Authorisation = authorisation
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try


    End Function

    Public Shared Function ExtractPrivateData(ByVal privateData As IfsfPacket.CardServiceRequestPrivateData, ByRef transactionInfo As TransactionInfo) As Integer
        ' Copies private request data into transactionInfo. The result is a success code only when
        ' the token checks pass, or when there is no token, which defaults the mode to Emv.
        ExtractPrivateData = FAILURE

        If privateData Is Nothing Then
            ApplicationLog.Log(LOG_ERROR, "Null value(s) passed")
        Else

            ' A non-empty PosReference becomes ReferenceText1, which ProcessRequest then keeps
            ' instead of a reference built from the request ID.
            If Not privateData.PosReference Is Nothing AndAlso privateData.PosReference.Length > 0 Then
                transactionInfo.ReferenceText1 = privateData.PosReference
            End If

            ' A token of 36 or more characters containing a dash keeps its last 36 characters, the
            ' length of a GUID in text form. Other tokens longer than 6 characters have PKCS7
            ' padding stripped.
            If privateData.TokenID.Length >= 36 And privateData.TokenID.Contains("-") Then
                transactionInfo.Token = privateData.TokenID.Substring(privateData.TokenID.Length - 36, 36)
            ElseIf privateData.TokenID.Length > 6 Then
                Dim extractPadding As New PadExtract
                transactionInfo.Token = extractPadding.StripPadding(PadExtract.PaddingType.PKCS7, privateData.TokenID)
            End If

            Dim token As Guid
            ' A token longer than 6 characters must be numeric or a GUID. It then needs a 4-digit
            ' expiry and a mode of P, M or E before success is returned. A 4-digit expiry with a
            ' bad mode is logged; a bad expiry returns FAILURE without a log.
            If transactionInfo.Token.Length > 6 And (TextUtils.IsNumeric(transactionInfo.Token) Or Guid.TryParse(transactionInfo.Token, token)) Then
                If privateData.ExpiryDate.Length = 4 AndAlso TextUtils.IsNumeric(privateData.ExpiryDate) Then
                    transactionInfo.ExpiryDate = privateData.ExpiryDate '''validate cardexpiry date
                    transactionInfo.TestCaseId = privateData.TestCaseId
                    transactionInfo.GuardianConfigId = privateData.GuardianConfigId

                    If privateData.TransactionMode.Length = 1 AndAlso (privateData.TransactionMode = "P" Or privateData.TransactionMode = "M" Or privateData.TransactionMode = "E") Then
                        If privateData.TransactionMode = "M" Then
                            transactionInfo.TransMode = TransactionInfo.TransactionMode.CardNotPresent
                        ElseIf privateData.TransactionMode = "E" Then
                            transactionInfo.TransMode = TransactionInfo.TransactionMode.Ecommerce
                        Else
                            transactionInfo.TransMode = TransactionInfo.TransactionMode.Emv
                        End If
                        ExtractPrivateData = 0
                    Else
                        ApplicationLog.Log(LOG_ERROR, TextUtils.Concatenate("TransactionMode value in PrivateData tag is invalid [", privateData.TransactionMode, "]"))
                    End If
                End If
            ElseIf transactionInfo.Token.Length > 6 Then
                ApplicationLog.Log(LOG_ERROR, TextUtils.Concatenate("TokenId value in PrivateData tag is invalid [", transactionInfo.Token, "]"))

            Else
                ' A missing or short token is treated as a card-present EMV transaction and
                ' succeeds.
                transactionInfo.TransMode = TransactionInfo.TransactionMode.Emv
                transactionInfo.TestCaseId = privateData.TestCaseId
                transactionInfo.GuardianConfigId = privateData.GuardianConfigId
                ExtractPrivateData = SUCCESS

            End If

            ' Non-zero cashback turns the transaction into a cashback purchase whatever type the
            ' request mapped to. Example: TransactionAmount 3000 with cashback 10.00 gives
            ' CashAmount 1000 and TransactionAmount 2000.
            If Abs(Convert.ToDouble(privateData.CashbackAmount)) > 0 Then
                transactionInfo.TransType = TransactionInfo.TransactionType.purchaseWithCashback
                transactionInfo.CashAmount = TextUtils.ConvertToInt(decimal.Multiply(Abs(privateData.CashbackAmount), 100))
                transactionInfo.TransactionAmount = TextUtils.ConvertToInt(transactionInfo.TransactionAmount) - TextUtils.ConvertToInt(transactionInfo.CashAmount)
            End If
            ' The RRN is copied on every path once PrivateData is present.
            transactionInfo.MerchantReferenceNumber = privateData.TransactionRRN
        End If

    End Function

    Private Function CheckForCancelTransaction() As Integer
        ' Decides whether polling should continue and whether a packet read during a transaction
        ' is a cancel. It works from the packet just parsed into _deserializedObject.
        CheckForCancelTransaction = FAILURE
        Dim requestCardService As New CardServiceRequest
        Dim cancelTransaction As Boolean = False
        Dim canCancelTransaction As Boolean = False

        If _requestType = IFSFConstants.RequestType.CardServiceRequest Then
            requestCardService = _deserializedObject
            If Not requestCardService.PrivateData Is Nothing Then
                canCancelTransaction = requestCardService.PrivateData.CanCancelTransaction
                cancelTransaction = requestCardService.PrivateData.CancelTransaction
            End If
        End If

        ' Defaults to no polling during the transaction; only the case below re-enables it.
        _disableTimer = True


        ' Outside a transaction, a request marked cancellable but not itself a cancel enables
        ' polling, so a later cancel packet can be read.
        If Not _transactionInProgress Then
            If canCancelTransaction Then
                If Not cancelTransaction Then
                    _disableTimer = False
                End If
            End If
        Else
            ' Inside a transaction, any packet blocks a second ProcessRequest. A cancel flags the
            ' running transaction, and anything else returns FAILURE.
            _continueProcess = False
            If cancelTransaction Then
                _cancelTransaction = True
            Else
                ApplicationLog.Log(LOG_DEBUG, "Inconsistencies in cardservice request ")
                Return FAILURE
            End If
        End If

        CheckForCancelTransaction = SUCCESS
    End Function

    ''' <summary>
    ''' Sends the enum value as numeric text; for example, a member whose value is 3 becomes "3".
    ''' </summary>
    Private Sub MapRequestDataEntryType(ByVal details As Common.RequestDetails)

        Dim dataentryType As Integer = CType(details.DataEntryType, Integer)

        _deviceRequest.DataEntryType = CType(dataentryType, String)


    End Sub

    Private Sub MapRequestQuestionType(ByVal details As Common.RequestDetails)

        ' Same enum-to-numeric-text conversion as MapRequestDataEntryType, applied to
        ' QuestionType.
        Dim questionType As Integer = CType(details.QuestionType, Integer)

        _deviceRequest.QuestionType = CType(questionType, String)


    End Sub

    Private Sub MapRequestReceiptType(ByVal details As Common.RequestDetails)

        ' Same enum-to-numeric-text conversion, applied to ReceiptType.
        Dim receiptType As Integer = CType(details.ReceiptType, Integer)

        _deviceRequest.ReceiptType = CType(receiptType, String)


    End Sub

End Class
