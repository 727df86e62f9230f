' Runs a card payment or a void on an Android payment terminal over an XML socket exchange, and at
' the same time serves the requests the terminal sends back. ProcessTransaction and
' VoidTransaction first start a socket listener on its own thread. They then build a card request
' as XML, connect to the terminal, send the request, and wait for the card service response, which
' is copied into a TransactionInfo. While that wait runs, HandleDeviceRequest reads each
' connection the terminal opens to the listener; input and output requests become a client
' instruction that is shown, printed or asked through the till's request handler, then answered
' with a device response on the same connection. The terminal connection, the serialized request
' text and the last deserialized device request live in fields shared by these steps, so connect
' must come before send and read, and the listener must be running before the terminal's requests
' can be answered.
#Region " Imports "

Imports System
Imports System.Drawing.Printing
Imports System.Windows.Forms

Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianSimulator
Imports Zenvito.Library.Communications

#End Region


''' <summary>
''' Holds the context of one transaction. The constructor stores the transaction, configuration,
''' till details and request handler, and every later step reads them.
''' </summary>
Public Class AndroidIFSFProcessor

#Region " Member Variables "
	Private _errorInfo As ErrorInfo
	Private _transactionInfo As TransactionInfo
	Private _configuration As GuardianConfig = Nothing

	Private _deviceRequestListener As Threading.Thread
	''' <summary>
	''' Set by the listener thread once its start attempt has finished, whether it succeeded or not.
	''' StartDeviceRequestListener blocks on it.
	''' </summary>
	Private _listenerAssigned As New Threading.ManualResetEvent(False)

	Private _socketListenerParams As SocketListenerParameters
	Private _deviceRequestListenerPort As Integer = 0
	Private _xsdLocation As String = ""


	Private _socketListener As SocketListener

	Private _protocol As XmlProtocol
	Private _protocolParameters As XmlProtocolParameters
	''' <summary>
	''' GetObjectfromXML fills this and _requestType from the last packet read on the listener.
	''' ProcessRequest then casts the object according to that request type.
	''' </summary>
	Private _deserializedObject As Object = Nothing
	Private _requestType As IfsfPacket.IFSFConstants.RequestType
	''' <summary>
	''' The outgoing connection to the terminal, created by ConnectToAndroidPed. _protocol wraps it
	''' for packet reads and writes, and DisconnectFromAndroidPed closes it.
	''' </summary>
	Private _device As Communications.Device
	''' <summary>
	''' One serializer shared by several steps: building the card request, parsing the card
	''' response, and building device responses. Each caller reads ResponseXML or DeserializedObject
	''' straight after its own call, before the next use replaces them.
	''' </summary>
	Private _ifsfUtils As New IfsfPacket.IFSFUtils
	''' <summary>
	''' Holds the serialized outgoing card request. BuildCardServiceRequest or VoidTransaction fill
	''' it, and SendRequest will not send while it is empty.
	''' </summary>
	Private _deserializedXML As String = ""

	''' <summary>
	''' The first pair is copied into the card request's private data as CanCancelTransaction and
	''' CancelTransaction. Nothing shown here changes any of these four from False.
	''' </summary>
	Dim _canCancelTransactionFirst As Boolean = False
	Dim _cancelTransactionFirst As Boolean = False
	Dim _canCancelTransactionSecond As Boolean = False
	Dim _cancelTransactionSecond As Boolean = False

	'support for device requests
	Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest
	Private _receiptHandler As GuardianServerUtils.HandleReceiptData = Nothing
	Private _tillInformation As TillInformation = Nothing

#End Region


	Sub New(ByVal transactionInfo As TransactionInfo, ByVal configuration As GuardianConfig, ByRef requestHandler As GuardianServerUtils.HandleDeviceRequest, ByRef tillInformation As TillInformation)
		' If any argument is missing, the constructor logs it and returns with every field left at
		' its default.
		If transactionInfo Is Nothing Or requestHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null Values passed")
			Return
		End If

		_transactionInfo = transactionInfo
		_configuration = configuration
		_deviceRequestHandler = requestHandler
		_tillInformation = tillInformation
	End Sub

#Region " Process / Void Function"
	''' <summary>
	''' Sends the current transaction to the Android Ped and reads the card service response.
	''' </summary>
	''' <returns>0 = SUCCESS
	''' 1 = FAILURE</returns>
	''' <remarks></remarks>
	Public Function ProcessTransaction() As Integer
		' Starts as failure and becomes 0 only after the send and the response read both succeed.
		Dim returnValue As Integer = 1
		Dim _transactionRequest As New IfsfPacket.CardServiceRequest

		'start the device request listener
		If StartDeviceRequestListener() <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed creating device request listener", 0, _errorInfo)
			Return (returnValue)
		End If

		'set the request to the CardServiceRequest Object
		If BuildCardServiceRequest(_transactionInfo, _transactionRequest) <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building card service request", 0, _errorInfo)

			'connect the device
		ElseIf ConnectToAndroidPed() <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to Android Ped", 0, _errorInfo)
		Else
			'send transaction request
			If SendRequest() <> 0 Then
				ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Send Card service request ", 0, _errorInfo)

				'wait for transaction response
			ElseIf ReadCardServiceResponse(_transactionInfo) <> 0 Then
				ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading Card service response ", 0, _errorInfo)
			Else
				returnValue = 0
			End If

			' Runs only when the connect succeeded, whether the send or the read then failed or
			' not.
			DisconnectFromAndroidPed()
		End If

		' Reached on every path once the listener has been started, so the listening port is
		' released after each attempt.
		StopDeviceRequestListener()

		Return (returnValue)
	End Function

	''' <summary>
	''' Cancels an earlier transaction named by the reference and merchant reference number held in
	''' transactionInfo. The terminal's reply is written back into that same object, not into the
	''' one given to the constructor.
	''' </summary>
	Public Function VoidTransaction(ByRef transactionInfo As TransactionInfo) As Integer
		Dim _transactionRequest As New IfsfPacket.CardServiceRequest

		Dim returnValue As Integer = 1

		If transactionInfo Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo)
			Return (returnValue)
		End If


		'start the device request listener
		If StartDeviceRequestListener() <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed creating device request listener", 0, _errorInfo)
		Else
			' The cancel uses a fixed sender name and request ID "1", like the purchase path.
			_transactionRequest.RequestType = IfsfPacket.CardRequestType.CancelTransaction
			_transactionRequest.ApplicationSender = "Guardian Client"
			_transactionRequest.RequestID = "1"
			_transactionRequest.PrivateData = New IfsfPacket.CardServiceRequestPrivateData
			_transactionRequest.PrivateData.TransactionRefNo = CType(transactionInfo.TransactionReference, String)
			_transactionRequest.PrivateData.TransactionRRN = transactionInfo.MerchantReferenceNumber
			_transactionRequest.PrivateData.VoidAssociatedPreauths = transactionInfo.VoidAssociatedPreauths

			' Serialized under the same root name as a purchase request, so SendRequest and
			' ReadCardServiceResponse handle it the same way.
			_ifsfUtils.CreateXMLFromObject(_transactionRequest, "CardRequest")
			_deserializedXML = _ifsfUtils.ResponseXML.Trim

			If ConnectToAndroidPed() <> 0 Then
				ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to Guardian service", 0, _errorInfo)
			Else
				If SendRequest() <> 0 Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed Send Card service request ", 0, _errorInfo)
				ElseIf ReadCardServiceResponse(transactionInfo) <> 0 Then
					ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading Card service response ", 0, _errorInfo)
				Else
					returnValue = 0
				End If

				DisconnectFromAndroidPed()

			End If
		End If

		StopDeviceRequestListener()

		Return (returnValue)
	End Function

#End Region

#Region " Device Request Listener "
	Private Function StartDeviceRequestListener() As Integer
		' The listener starts on its own thread. This waits only until the listener has been
		' started (or starting it failed), then returns 0. A failure to start is only logged on
		' that thread.
		_listenerAssigned.Reset()
		' The Reset just above clears any signal left by an earlier call. That way WaitOne below
		' waits for this new thread's start attempt only.
		_deviceRequestListener = New Threading.Thread(AddressOf OnStartDeviceRequesterListener)
		_deviceRequestListener.Start()
		_listenerAssigned.WaitOne()
		Return (0)
	End Function


	''' <summary>
	''' Runs on the listener thread. It reads the port and XSD folder from configuration and starts
	''' a SocketListener that calls HandleDeviceRequest for each incoming connection.
	''' _listenerAssigned is set on both the success path and the exception path, so the waiting
	''' caller is always released. _xsdLocation is only set here and is later read by
	''' HandleDeviceRequest.
	''' </summary>
	Private Sub OnStartDeviceRequesterListener()
		Try
			_socketListenerParams = New SocketListenerParameters

			' A port value that cannot be converted to Integer throws here and ends in the Catch
			' below, leaving no listener.
			_deviceRequestListenerPort = CType(_configuration.ServerConfig.GuardianListenerPort, Integer)
			_socketListenerParams.PortNumber = _deviceRequestListenerPort

			_xsdLocation = _configuration.ClientConfig.XsdLocation
			_socketListenerParams.XSDLocation = _xsdLocation

			_socketListener = New SocketListener(_socketListenerParams, AddressOf HandleDeviceRequest)
			_socketListener.StartServer()
			_listenerAssigned.Set()
		Catch ex As Exception
			ApplicationLog.LogException(ex)
			_listenerAssigned.Set()
		End Try
	End Sub

	''' <summary>
	''' Handles one connection from the terminal. It reads one request packet, deserializes it into
	''' the shared fields and, for input or output requests, answers on the same socket. After the
	''' socket is disconnected it returns 0, whatever the read or processing gave; only an exception
	''' raised before that point leaves 1.
	''' </summary>
	Private Function HandleDeviceRequest(ByRef socket As Device) As Integer
		Dim returnValue As Integer = 1
		Dim buff As String = ""
		Dim _socketProtocolParameters As New XmlProtocolParameters
		Try
			' Each connection gets its own protocol parameters. The schema folder comes from the
			' value stored when the listener started.
			_socketProtocolParameters.XSDLocation = _xsdLocation
			_socketProtocolParameters.ReadPacketTimeout = _configuration.ClientConfig.ReadPacketTimeout
			' The OPI flag is True only when the configured integration type is IFSF.
			If _configuration.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.IFSF Then
				_socketProtocolParameters.IsOPIImplementation = True
			Else
				_socketProtocolParameters.IsOPIImplementation = False
			End If
			Dim deviceRequestProtocol As New XmlProtocol(socket, _socketProtocolParameters)

			'wait for request
			If SocketRead(buff, deviceRequestProtocol) = 0 Then
				returnValue = GetObjectfromXML(buff)
				If returnValue = 0 Then
					returnValue = ProcessRequest(deviceRequestProtocol)
				End If
			End If

			socket.Disconnect()
			returnValue = 0
		Catch ex As Exception
			ApplicationLog.LogException(ex)
		End Try

		Return (returnValue)
	End Function

	''' <summary>
	''' Calls ReadPacket again and again. Result 0 means ReadPacket returned 0 with non-blank text
	''' in bytesSent. Result 1 means it returned 1 or 2, which is logged as error or cancel. A 0
	''' with blank text, or any other code, triggers another read, so any time limit lies inside
	''' ReadPacket.
	''' </summary>
	Private Function SocketRead(ByRef bytesSent As String, ByRef protocol As XmlProtocol) As Integer
		Dim returnValue As Integer = 1
		Dim readPacketResponse As Integer = 0
		Dim readSuccess As Boolean = False
		While readSuccess = False
			readPacketResponse = protocol.ReadPacket(bytesSent)
			If readPacketResponse = 0 AndAlso bytesSent.Trim <> "" Then 'success
				returnValue = 0
				readSuccess = True
			ElseIf readPacketResponse = 1 Or readPacketResponse = 2 Then
				' IIf labels code 1 as "error" and code 2 as "cancel" in the log entry.
				ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, String.Format("protocol.ReadPacket returned 'Return : {0} on {1}'", readPacketResponse, IIf(readPacketResponse = 1, "error", "cancel")))
				readSuccess = True
			End If
		End While
		' Lets the Windows Forms message queue run once the read loop has ended.
		Application.DoEvents()
		Return returnValue
	End Function

	''' <summary>
	''' Compares device request object with pre-defined Request types.
	'''	These types are defined in IFSFConstants
	''' </summary>
	''' <param name="buffer"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetObjectfromXML(ByVal buffer As String) As Integer
		Dim returnValue As Integer = 1
		Dim packetUtils As New IfsfPacket.IFSFUtils
		Dim responseXML As String = ""

		Try
			' The helper works out the request type and deserialized object. On success both
			' shared fields hold the new request, ready for ProcessRequest.
			packetUtils.BreakoutPacket(buffer, responseXML)
			_requestType = packetUtils.TypeofRequest
			_deserializedObject = packetUtils.DeserializedObject

			'if _deserializedobject is nothing, then return 1 otherwise 0
			If _deserializedObject IsNot Nothing Then
				returnValue = 0
			End If

		Catch ex As Exception
			ApplicationLog.LogException(ex)
		End Try

		Return (returnValue)

	End Function

	''' <summary>
	''' If the deserialised object is a DeviceRequest (ie requested by the device)
	'''	and it asks for input or output, it is passed to InterpretDeviceRequest,
	'''	which handles the request and writes the device response back to the socket.
	''' </summary>
	''' <param name="protocol"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function ProcessRequest(ByRef protocol As XmlProtocol) As Integer

		' This stays 1 on every path. HandleDeviceRequest replaces the value with 0 after
		' disconnecting.
		Dim returnValue As Integer = 1

		Dim clientInstruction As New AndroidIFSFClientInstruction

		Try
			Select Case _requestType
				Case IfsfPacket.IFSFConstants.RequestType.DeviceRequest
					Dim _deviceRequest As New IfsfPacket.DeviceRequest
					' The cast relies on _requestType matching the object that was deserialized. A
					' mismatch throws and is only logged below.
					_deviceRequest = _deserializedObject
					Select Case _deviceRequest.RequestType
						' Receipt and message display requests get no device response from this
						' method.
						Case IfsfPacket.DeviceRequestType.DeviceDisplayMerchantReceipt
							'nothing to do here
						Case IfsfPacket.DeviceRequestType.DeviceDisplayCustomerReceipt
							'nothing to do here
						Case IfsfPacket.DeviceRequestType.DeviceDisplayErrorReceipt
							'nothing to do here
						Case IfsfPacket.DeviceRequestType.DeviceDisplayMessage
							'nothing to do here
						Case IfsfPacket.DeviceRequestType.DeviceInput, IfsfPacket.DeviceRequestType.DeviceOutput
							Dim clientConfigInstruction As New AndroidIFSFClientInstruction
							' Only input and output requests reach InterpretDeviceRequest, which
							' both acts on the request and sends the device response.
							clientInstruction = InterpretDeviceRequest(_deviceRequest, protocol)
					End Select
				' A card service packet arriving on the listener is cast but not used any further.
				Case IfsfPacket.IFSFConstants.RequestType.CardService
					'nothing to do here
					Dim _transactionResponse As New IfsfPacket.CardServiceResponse
					_transactionResponse = _deserializedObject
			End Select

		Catch ex As Exception
			ApplicationLog.LogException(ex)
		End Try

		Return (returnValue)
	End Function

#End Region

#Region " Transaction Functions "

	''' <summary>
	''' Fills cardRequest from transInfo and serializes it into _deserializedXML for SendRequest.
	''' Returns 0 once the XML is built. Any exception, such as a non-numeric amount or an unknown
	''' currency name, is logged and returns 1.
	''' </summary>
	Private Function BuildCardServiceRequest(ByRef transInfo As Zenvito.Library.TransactionData.TransactionInfo, ByVal cardRequest As Zenvito.Library.IfsfPacket.CardServiceRequest) As Integer

		Dim returnValue As Integer = 1

		Try

			'determine request type
			If transInfo.TransType = TransactionInfo.TransactionType.Purchase Then
				cardRequest.RequestType = IfsfPacket.CardRequestType.Purchase
			ElseIf transInfo.TransType = TransactionInfo.TransactionType.PreAuth Then
				cardRequest.RequestType = IfsfPacket.CardRequestType.PreAuth
			ElseIf transInfo.TransType = TransactionInfo.TransactionType.PreAuthCompletion Then
				cardRequest.RequestType = IfsfPacket.CardRequestType.PreauthComplete
			Else
				cardRequest.RequestType = IfsfPacket.CardRequestType.Refund
			End If
			cardRequest.ApplicationSender = "Guardian "
			cardRequest.RequestID = "1"

			'set the transactions total amount
			Dim TotalAmount As New IfsfPacket.CardServiceRequestTotalAmount
			' Amounts arrive in minor units. VB's / gives a fractional result, so 1250 becomes
			' 12.5, and a refund sends -12.5.
			If cardRequest.RequestType = IfsfPacket.CardRequestType.Refund Then
				TotalAmount.Value = (CType(transInfo.TransactionAmount, Integer) / 100) * -1
			Else
				TotalAmount.Value = CType(transInfo.TransactionAmount, Integer) / 100
			End If

			TotalAmount.CurrencySpecified = True
			' The configured currency text is parsed as an enum member name. A name that is not a
			' member throws, and the method returns 1.
			TotalAmount.Currency = [Enum].Parse(GetType(IfsfPacket.CurrencyCode), Me._configuration.ServerConfig.MerchantsCurrency)

			cardRequest.TotalAmount = TotalAmount

			Dim _origTrans As New IfsfPacket.CardServiceRequestOriginalTransaction
			_origTrans.TimeStamp = Now()
			cardRequest.OriginalTransaction = _origTrans

			If transInfo.FuelProductInfo.TransactionProductCount > 0 Then

				Dim saleItem As New IfsfPacket.CardServiceRequestSaleItem
				' Products are split on character 30 into entries, then each entry on character 28
				' into code, amount and quantity. For example, "P1", "4000", "2000" becomes code
				' P1 with amount 40.
				Dim products As String = transInfo.FuelProductInfo.BuildTransactionProductString
				Dim arrProducts() As String = New String() {}
				Dim arrProductSub() As String = New String() {}

				'Just in case products passed from default int without delimiter(s) as last delimiter was removed
				products = products.Trim

				arrProducts = products.Split(ChrW(30))

				' The loop runs over the product count, not over the number of split entries.
				' SaleItem grows by one slot on each pass, and each slot starts as a new item.
				For i As Integer = 0 To transInfo.FuelProductInfo.TransactionProductCount - 1
					ReDim Preserve cardRequest.SaleItem(i)
					cardRequest.SaleItem(i) = New IfsfPacket.CardServiceRequestSaleItem

					'amount to be converted to dec
					'quantity to be converted to dec
					arrProductSub = arrProducts(i).Split(ChrW(28))
					' An entry with only one field leaves its sale item with no code, amount or
					' quantity.
					If arrProductSub.Count > 1 Then
						cardRequest.SaleItem(i).ProductCode = arrProductSub(0)
						cardRequest.SaleItem(i).Amount = CType(arrProductSub(1), Integer) / 100
						' When the product's volume field is above zero, the quantity is scaled
						' like the amount (2000 becomes 20 litres). Otherwise the raw integer 2000
						' is sent with no unit.
						If TextUtils.ConvertToDouble(transInfo.FuelProductInfo.GetTransactionProductField(i, Zenvito.Library.TransactionData.FuelProductInfo.FuelTransactionProductFields.volumeString)) > 0 Then
							cardRequest.SaleItem(i).Quantity = CType(arrProductSub(2), Integer) / 100
							cardRequest.SaleItem(i).UnitMeasure = IfsfPacket.UnitOfMeasureCode.litres
							cardRequest.SaleItem(i).UnitMeasureSpecified = True
						Else
							cardRequest.SaleItem(i).Quantity = CType(arrProductSub(2), Integer)
						End If
						cardRequest.SaleItem(i).QuantitySpecified = True
					End If
				Next
			End If

			cardRequest.PrivateData = New IfsfPacket.CardServiceRequestPrivateData
			cardRequest.PrivateData.TokenID = transInfo.Token
			cardRequest.PrivateData.ExpiryDate = transInfo.ExpiryDate
			' Only contactless sets a transaction mode. Every other mode leaves the field unset.
			If transInfo.TransMode = TransactionInfo.TransactionMode.Contactless Then
				cardRequest.PrivateData.TransactionMode = "E" 'contactless
			End If
			cardRequest.PrivateData.TestCaseId = transInfo.TestCaseId
			cardRequest.PrivateData.GuardianConfigId = transInfo.GuardianConfigId
			cardRequest.PrivateData.PosReference = transInfo.ReferenceText1
			cardRequest.PrivateData.CanCancelTransaction = _canCancelTransactionFirst
			cardRequest.PrivateData.CancelTransaction = _cancelTransactionFirst

			cardRequest.PrivateData.TransactionRRN = transInfo.MerchantReferenceNumber



			' The request is serialized under the root name "CardRequest", and the trimmed XML is
			' kept for SendRequest.
			_ifsfUtils.CreateXMLFromObject(cardRequest, "CardRequest")
			_deserializedXML = _ifsfUtils.ResponseXML.Trim

			returnValue = 0

		Catch ex As Exception
			ApplicationLog.LogException(ex)
		End Try

		Return returnValue
	End Function

	''' <summary>
	''' Creates the terminal socket device and its XML protocol from configuration. _protocol is
	''' replaced only after Connect succeeds. A connect failure is logged and returns 1, and
	''' SendRequest then finds the device not connected.
	''' </summary>
	Private Function ConnectToAndroidPed() As Integer
		Dim returnValue As Integer = 1
		Dim _socketDeviceParameters As New Zenvito.Library.Communications.SocketDeviceParameters

		_socketDeviceParameters.RemoteIpAddress = _configuration.ServerConfig.ChipAndPinIPAddress
		_socketDeviceParameters.RemotePortNumber = CType(_configuration.ServerConfig.ChipAndPinPort, Integer)
		_socketDeviceParameters.MaxReadTimeout = 30

		ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Connecting to Android Ped (Card Request Socket)")

		' CleanPacket is handed to the device as its packet-cleaning callback.
		_device = New Zenvito.Library.Communications.Device(_socketDeviceParameters, AddressOf Me.CleanPacket)
		_device.Configure()

		_protocolParameters = New XmlProtocolParameters
		_protocolParameters.XSDLocation = _configuration.ClientConfig.XsdLocation
		_protocolParameters.ReadPacketTimeout = _configuration.ClientConfig.ReadPacketTimeout
		' Same OPI rule as the listener: True only for the IFSF integration type.
		If _configuration.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.IFSF Then
			_protocolParameters.IsOPIImplementation = True
		Else
			_protocolParameters.IsOPIImplementation = False
		End If
		Try
			'connect device
			_device.Connect()

			_protocol = New XmlProtocol(_device, _protocolParameters)

			returnValue = 0

		Catch ex As Exception
			ApplicationLog.LogException(ex)
			returnValue = 1
		End Try

		Return (returnValue)
	End Function

	''' <summary>
	''' Reports success without writing outPacket.
	''' </summary>
	Private Function CleanPacket(ByVal inPacket As String, ByRef outPacket As String) As Integer
		Return 0
	End Function

	''' <summary>
	''' Sends only when a device exists, is connected, and serialized request text is waiting. If
	''' any of these fails it returns 1 without logging.
	''' </summary>
	Private Function SendRequest() As Integer
		Dim returnValue As Integer = 1

		'send request
		If _device IsNot Nothing Then
			If _device.Connected Then
				If _deserializedXML <> "" Then
					Try
						_protocol.SendPacket(_deserializedXML)
						returnValue = 0
					Catch ex As Exception
						ApplicationLog.LogException(ex)
					End Try
				End If
			Else
			End If
		Else
			'should never get here
		End If
		Return (returnValue)
	End Function

	''' <summary>
	''' Waits for the terminal's card service response and copies it into transactionInfo. Returns 0
	''' only when a non-blank packet was read and broken out without error.
	''' </summary>
	Private Function ReadCardServiceResponse(ByRef transactionInfo As Zenvito.Library.TransactionData.TransactionInfo) As Integer
		Dim returnValue As Integer = 1
		Dim readPacketResponse As Integer = 0
		Dim readBuffer As String = ""
		Dim readSuccess As Boolean = False
		Dim readFailure As Boolean = False
		Dim timeoutTime As DateTime

		Try
			' The whole wait is bounded to 300 seconds, however many reads it takes.
			timeoutTime = DateTime.Now.AddSeconds(300)

			While (timeoutTime > DateTime.Now) And readSuccess = False And readFailure = False
				readPacketResponse = _protocol.ReadPacket(readBuffer)

				Select Case readPacketResponse
					Case 1 'error
						ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading reponse from Android Ped")
						readFailure = True
					Case 0
						' A successful read with blank text is not an answer, so the loop reads
						' again.
						If readBuffer.Trim <> "" Then
							If BreakOutCardServiceResponse(readBuffer, transactionInfo) = 1 Then
								ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed to break card service response packet", 0, _errorInfo)
								readFailure = True
							Else
								readSuccess = True
								returnValue = 0
							End If
						End If
					' Cancel and timeout codes from the terminal do not end the wait. The loop
					' keeps reading until the 300-second deadline.
					Case 2   'cancelling from ped
					Case 3   'timeout from ped
				End Select
			End While

			' The listener is stopped as soon as reading ends. Both public methods call
			' StopDeviceRequestListener afterwards as well.
			_socketListener.StopServer()
		Catch ex As Exception
			ApplicationLog.LogException(ex)
		End Try
		Return (returnValue)
	End Function

	''' <summary>
	''' Deserializes the card service response and copies its fields into transInfo, turning
	''' major-unit amounts back into minor units (12.5 becomes 1250). Returns 1 only when
	''' deserialization fails. A missing element in the response throws, and
	''' ReadCardServiceResponse's Catch handles it.
	''' </summary>
	Private Function BreakOutCardServiceResponse(ByVal packet As String, ByRef transInfo As Zenvito.Library.TransactionData.TransactionInfo) As Integer
		Dim returnValue As Integer = 1

		Dim qual As String = ""

		If _ifsfUtils.BreakoutPacket(packet) = 1 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed to deserialize card service response ")
		Else
			Dim _response As IfsfPacket.CardServiceResponse
			_response = _ifsfUtils.DeserializedObject

			transInfo.TransactionAmount = TextUtils.ConvertToDouble(_response.Tender.TotalAmount.Value) * 100
			If _response.Tender.TotalAmount.CashBackAmountSpecified = True Then
				' With cashback present, the transaction type becomes the sum of the CashBack and
				' Purchase values, and the cashback amount is stored in minor units.
				transInfo.TransType = CType(CType(TransactionInfo.TransactionType.CashBack, Integer) + CType(TransactionInfo.TransactionType.Purchase, Integer), TransactionInfo.TransactionType)
				transInfo.CashAmount = TextUtils.ConvertToDouble(_response.Tender.TotalAmount.CashBackAmount) * 100
			End If

			transInfo.CardScheme = _response.Tender.Authorization.CardCircuit
			' CInt throws if the terminal's reference number is not numeric.
			transInfo.TransactionReference = CInt(_response.Tender.Authorization.TransactionRefNo)
			transInfo.FuelProductInfo.DisallowedProducts = _response.Tender.Authorization.DisallowedFueldProducts()
			transInfo.TerminalId = _response.Terminal.TerminalID
			transInfo.MerchantNumber = _response.Tender.Authorization.Merchant
			transInfo.AuthorisationCode = _response.Tender.Authorization.ApprovalCode
			' The card number is rebuilt to 16 characters from the IIN and the terminal's PAN
			' value when the IIN has exactly six characters. A missing IIN uses a fixed
			' six-character prefix. An IIN of any other length leaves the card number unchanged.
			If _response.Tender.Authorization.PanIIN IsNot Nothing Then
				If _response.Tender.Authorization.PanIIN.Length = 6 Then
					transInfo.CardNumber = ObscureData.ConstructCardNumber(_response.Tender.Authorization.PanIIN, _response.Tender.Authorization.CardPAN, 16)
				End If
			Else
				transInfo.CardNumber = ObscureData.ConstructCardNumber("000000", _response.Tender.Authorization.CardPAN, 16)
			End If

			If _response.Tender.Authorization.IsFuelCard = True Then
				transInfo.CardClassification = TransactionInfo.CardClass.Fuel
				transInfo.FuelBunkerCard = _response.Tender.Authorization.IsBunkered
				transInfo.OdometerReading = _response.Tender.Authorization.OdometerReading
				transInfo.RegistrationNumber = _response.Tender.Authorization.CarRegistration
			Else
				transInfo.CardClassification = TransactionInfo.CardClass.NonFuel
			End If
			' The pay method is compared in upper case, so "chip" and "Chip" both map to chip and
			' PIN. Anything unrecognised gives Unknown.
			Select Case _response.Tender.Authorization.MethodOfPay.ToUpper
				Case "CHIP"
					transInfo.DataEntry = Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.ChipPin
				Case "SWIPE"
					transInfo.DataEntry = Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.Swipe
				Case "TAP"
					transInfo.DataEntry = Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.Contactless
				Case Else
					transInfo.DataEntry = Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.Unknown
			End Select
			transInfo.TrackingToken = _response.Tender.Authorization.TrackingToken
			transInfo.DonationAmount = CType(TextUtils.ConvertToDouble(_response.Tender.Authorization.DonationAmount) * 100, String)
			transInfo.GratuityAmount = CType(TextUtils.ConvertToDouble(_response.Tender.Authorization.GratuityAmount) * 100, String)
			transInfo.MerchantReferenceNumber = _response.Tender.Authorization.TransRRN

			' Resolved means success. Otherwise response code D means declined, C means cancelled,
			' and any other code, including none, is recorded as no connection.
			If _response.OverallResult = IfsfPacket.RequestResultType.Resolved Then
				transInfo.CurrentTransactionState = TransactionInfo.TransactionState.TransactionSuccessful
			Else
				Select Case _response.Tender.Authorization.ResponseCode
					Case "D"
						transInfo.CurrentTransactionState = TransactionInfo.TransactionState.TransactionDeclined
					Case "C"
						transInfo.CurrentTransactionState = TransactionInfo.TransactionState.TransactionCancelled
					Case Else
						transInfo.CurrentTransactionState = TransactionInfo.TransactionState.TransactionNoConnection
				End Select
			End If

			returnValue = 0
		End If

		Return (returnValue)
	End Function

	Private Function DisconnectFromAndroidPed() As Integer
		' Relies on _device created by ConnectToAndroidPed. Both public methods call this only
		' after a successful connect.
		Return (_device.Disconnect())
	End Function

	Private Function StopDeviceRequestListener() As Integer
		Dim returnValue As Integer = 0
		' Does nothing when no listener was created.
		If _socketListener IsNot Nothing Then
			_socketListener.StopServer()
		End If
		Return (returnValue)
	End Function

#End Region


#Region " DeviceEmulation "

	''' <summary>
	''' Builds a client instruction from the device request (input, question,
	'''	message or receipt data), processes it and writes the device response
	'''	back to the socket.
	''' </summary>
	''' <param name="deviceRequest"></param>
	''' <param name="protocol"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function InterpretDeviceRequest(ByRef deviceRequest As Zenvito.Library.IfsfPacket.DeviceRequest, ByRef protocol As XmlProtocol) As AndroidIFSFClientInstruction
		Dim clientInstruction As New AndroidIFSFClientInstruction
		Dim outputString As New Text.StringBuilder("")
		Dim simpleClientInstruction As AndroidIFSFClientInstruction
		' The array starts with one empty slot and count starts at -1, so the first text line
		' lands at index 0. With no lines, count stays -1 and no message field is set.
		Dim outputStringArray() As String = New String() {""}
		Dim count As Integer = -1

		Try
			'set the default return object
			simpleClientInstruction = New AndroidIFSFClientInstruction

			If deviceRequest.RequestType = IfsfPacket.DeviceRequestType.DeviceInput Then
				If deviceRequest.Input.Command IsNot Nothing Then
					' A display request only needs an OK button, so it gets no question or
					' data-entry mapping.
					If deviceRequest.Input.Command.Value = IfsfPacket.CommandType.GetDisplay Then
						simpleClientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.DisplayMessageWithOkButton
					Else
						simpleClientInstruction.QuestionType = MapQuestionTypeEnum(deviceRequest.QuestionType)
						' Only a question type that maps to a defined member turns the instruction
						' into a question.
						If simpleClientInstruction.QuestionType <> AndroidIFSFClientInstruction.IFSFQuestionType.NotaQuestion Then
							simpleClientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.AskQuestion
						End If
						simpleClientInstruction.IFSFEntryType = MapDataEntryTypeEnum(deviceRequest.DataEntryType)
						If simpleClientInstruction.IFSFEntryType <> AndroidIFSFClientInstruction.IFSFDataEntryType.NotaDataEntry Then

							If deviceRequest.Input.Command.Value = IfsfPacket.CommandType.GetNumber Then 'numeric or currency
								simpleClientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.GetValue
								' The command's Length gives the decimal places. Length 0 asks for
								' a whole number, and Length 2 asks for a currency value with two
								' decimals.
								If deviceRequest.Input.Command.Length = 0 Then  'no decimal place = numeric
									simpleClientInstruction.ValueType = AndroidIFSFClientInstruction.GetValueType.Numeric
								Else
									simpleClientInstruction.ValueType = AndroidIFSFClientInstruction.GetValueType.Currency
								End If
							ElseIf deviceRequest.Input.Command.Value = IfsfPacket.CommandType.GetString Then    'alphanumeric
								simpleClientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.GetValue
								simpleClientInstruction.ValueType = AndroidIFSFClientInstruction.GetValueType.AlphaNumeric
							End If
							' Length limits and decimal places are copied whenever there is a data
							' entry type, whether it is a number or a string.
							simpleClientInstruction.MinValueLength = CType(deviceRequest.Input.Command.MinLength, Integer)
							simpleClientInstruction.MaxValueLength = CType(deviceRequest.Input.Command.MaxLength, Integer)
							simpleClientInstruction.DecimalPlaces = CType(deviceRequest.Input.Command.Length, Integer)
						End If
					End If
				End If
			Else
				' Output requests are shown as a message. Their receipt type decides later which
				' receipt gets printed.
				simpleClientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.DisplayMessage
				simpleClientInstruction.ReceiptType = MapReceiptTypeEnum(deviceRequest.ReceiptType)
			End If

			' Text lines from every output element are gathered into one array, in order.
			For Each prop As IfsfPacket.DeviceRequestOutput In deviceRequest.Output
				For Each ipBuf As IfsfPacket.DeviceRequestOutputTextLine In prop.TextLine
					count += 1
					ReDim Preserve outputStringArray(count)
					If ipBuf.Value Is Nothing Then
						outputStringArray(count) = ""
					Else
						outputStringArray(count) = ipBuf.Value.Trim
						If simpleClientInstruction.CustomerReceiptData = False Then
							' The check ignores case. Once one line contains CUSTOMER COPY, the
							' flag stays set for the rest of the request.
							If outputStringArray(count).ToUpper.Contains("CUSTOMER COPY") Then
								simpleClientInstruction.CustomerReceiptData = True
							End If
						End If
					End If
				Next

				'Only send to printer if device target is docket
				If prop.OutDeviceTarget = IfsfPacket.DeviceType.Docket Then
					' A docket target replaces whatever instruction was set, even on an input
					' request. The print text holds every line gathered so far, including lines
					' from earlier output elements.
					simpleClientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.PrintData
					simpleClientInstruction.PrintData = TextUtils.StringArrayToCrLfString(outputStringArray)
				End If

			Next
			' Only the first four lines become message lines. Later lines appear only in the print
			' text.
			For i As Integer = 0 To count
				Select Case i
					Case 0
						simpleClientInstruction.Message1 = outputStringArray(i)
					Case 1
						simpleClientInstruction.Message2 = outputStringArray(i)
					Case 2
						simpleClientInstruction.Message3 = outputStringArray(i)
					Case 3
						simpleClientInstruction.Message4 = outputStringArray(i)
				End Select
			Next

			clientInstruction = simpleClientInstruction


			'call deviceinterpreter
			Me.ProcessClientInstruction(simpleClientInstruction)

			' ProcessClientInstruction has stored any answer or entered value in this instruction,
			' and CreateDeviceResponse reads them from it.
			clientInstruction = simpleClientInstruction

			' The response carries the device request's own ID, so the terminal can match it to
			' its request.
			CreateDeviceResponse(clientInstruction, protocol, deviceRequest.RequestID)

		Catch ex As Exception
			' The caller gets the instruction as far as it was built. If the exception came before
			' the response was sent, the terminal receives no reply.
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Exception in AndroidIFSFProcessor.InterpretDeviceRequest." + vbCrLf + ex.Message)
		End Try

		Return (clientInstruction)
	End Function


	''' <summary>
	''' Displays the instruction's message, prints receipt data and asks questions or values as required
	''' </summary>
	''' <remarks></remarks>
	Private Sub ProcessClientInstruction(ByRef clientInstruction As AndroidIFSFClientInstruction)
		' Builds one message from the non-empty message lines, each followed by line-feed and
		' carriage-return characters. It then shows or prints as the instruction says, asks any
		' question, and collects any value, storing the answers in the instruction passed in.
		Dim message As New Text.StringBuilder("")
		Dim details As New Common.RequestDetails

		'Build the message text from the instruction's message lines
		If clientInstruction.Message1 <> "" Then
			message.Append(clientInstruction.Message1)
			message.Append(AsciiCharacter.LfCr)
		End If
		If clientInstruction.Message2 <> "" Then
			message.Append(clientInstruction.Message2)
			message.Append(AsciiCharacter.LfCr)
		End If
		If clientInstruction.Message3 <> "" Then
			message.Append(clientInstruction.Message3)
			message.Append(AsciiCharacter.LfCr)
		End If
		If clientInstruction.Message4 <> "" Then
			message.Append(clientInstruction.Message4)
			message.Append(AsciiCharacter.LfCr)
		End If


		'Display the message or print the receipt data depending on the instruction
		Select Case clientInstruction.Instruction
			Case AndroidIFSFClientInstruction.InstructionType.DisplayMessage
				' A plain message is shown without waiting for input.
				GuardianServerUtils.DisplayMessage(_deviceRequestHandler, GuardianServerUtils.Message.msgConnectToServer, message.ToString, False)

			Case AndroidIFSFClientInstruction.InstructionType.DisplayMessageWithOkButton
				details.TypeofRequest = Common.RequestConstants.RequestType.GetAnswer
				details.GetAnswerDisplayOkOnly = True
				details.OverrideYesCaption = Localisation.LocalisationLibrary.GetLocalisedString(Localisation.LocalisationLibrary.MessageStrings.c_Ok)
				details.Message = message.ToString
				' The OK-only prompt goes through the till's request handler. The details it
				' returns are not read any further.
				details = _deviceRequestHandler(details)

			Case AndroidIFSFClientInstruction.InstructionType.PrintData
				' A customer receipt prints the customer copy only. Type Other prints a customer
				' copy and then a merchant copy. Any other receipt type except NotaReceipt prints
				' the merchant copy. Receipt rules are set just before each print.
				If clientInstruction.ReceiptType = AndroidIFSFClientInstruction.IFSFReceiptType.CustomerReceipt Then
					_transactionInfo.CustomerRenderedReceipt = clientInstruction.PrintData
					SetReceiptRules(False)
					GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, _transactionInfo, False, Now, False, False, False)
				ElseIf clientInstruction.ReceiptType = AndroidIFSFClientInstruction.IFSFReceiptType.Other Then
					_transactionInfo.CustomerRenderedReceipt = clientInstruction.PrintData
					SetReceiptRules(False)
					GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, _transactionInfo, False, Now, False, False, False)
					_transactionInfo.MerchantRenderedReceipt = clientInstruction.PrintData
					SetReceiptRules(True)
					GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, _transactionInfo, True, Now, False, False, False)
				ElseIf clientInstruction.ReceiptType <> AndroidIFSFClientInstruction.IFSFReceiptType.NotaReceipt Then
					_transactionInfo.MerchantRenderedReceipt = clientInstruction.PrintData
					SetReceiptRules(True)
					GuardianServerUtils.PrintReceipt(_configuration, _tillInformation, _deviceRequestHandler, _receiptHandler, _transactionInfo, True, Now, False, False, False)
				End If
			Case Else

		End Select

		'Ask the question, if any, and store the answer in the instruction
		Select Case clientInstruction.QuestionType
			Case AndroidIFSFClientInstruction.IFSFQuestionType.NotaQuestion
				'Do nothing
			Case AndroidIFSFClientInstruction.IFSFQuestionType.QuestionSaleAccept, AndroidIFSFClientInstruction.IFSFQuestionType.QuestionPreAuthAccept
				' Sale and pre-auth acceptance questions are answered through the till's accept or
				' reject prompt, and the answer is stored for the Y or N response.
				clientInstruction.QuestionResponse = GuardianServerUtils.AcceptRejectForIFSFTransaction(_deviceRequestHandler, clientInstruction)
			Case AndroidIFSFClientInstruction.IFSFQuestionType.QuestionVehicleReg, AndroidIFSFClientInstruction.IFSFQuestionType.QuestionFleetNumber, AndroidIFSFClientInstruction.IFSFQuestionType.QuestionDriverId, AndroidIFSFClientInstruction.IFSFQuestionType.QuestionGarageReg, AndroidIFSFClientInstruction.IFSFQuestionType.QuestionOdometerReading, AndroidIFSFClientInstruction.IFSFQuestionType.QuestionCustomerReference
				' Vehicle, fleet, driver, garage, odometer and reference questions are asked with
				' the joined message text.
				clientInstruction.QuestionResponse = GuardianServerUtils.AskQuestion(_deviceRequestHandler, message.ToString)
			Case Else

		End Select

		' Value entry is handled separately from any question. CreateDeviceResponse reads the
		' value later from EnterdValue.
		If clientInstruction.IFSFEntryType <> AndroidIFSFClientInstruction.IFSFDataEntryType.NotaDataEntry Then
			GuardianServerUtils.GetValueForIFSFTransaction(_deviceRequestHandler, clientInstruction)
		End If

	End Sub

	''' <summary>
	''' Builds the device response for one instruction, serializes it, and sends it on the listener
	''' connection's protocol. Returns the response object, or Nothing if creating it threw.
	''' </summary>
	Private Function CreateDeviceResponse(ByVal clientInstruction As AndroidIFSFClientInstruction, ByRef protocol As XmlProtocol, ByVal requestId As String) As IfsfPacket.DeviceResponse
		Dim deviceResponseXML As String = ""
		Dim deviceResponse As IfsfPacket.DeviceResponse = Nothing

		Try
			deviceResponse = New IfsfPacket.DeviceResponse
			deviceResponse.ApplicationSender = "Guardian "
			deviceResponse.RequestID = requestId
			deviceResponse.WorkstationID = "PCCM"
			' DisplayMessageWithOkButton and PrintData leave the response's request type at its
			' default.
			Select Case clientInstruction.Instruction
				Case AndroidIFSFClientInstruction.InstructionType.DisplayMessage
					deviceResponse.RequestType = IfsfPacket.DeviceRequestType.DeviceOutput
				Case AndroidIFSFClientInstruction.InstructionType.AskQuestion, AndroidIFSFClientInstruction.InstructionType.GetValue
					deviceResponse.RequestType = IfsfPacket.DeviceRequestType.DeviceInput
			End Select

			' The response always has exactly one output element. Its target is the docket for
			' print data and none otherwise.
			Dim output(0) As IfsfPacket.DeviceResponseOutput

			output(0) = New IfsfPacket.DeviceResponseOutput
			If clientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.PrintData Then
				output(0).OutDeviceTarget = IfsfPacket.DeviceType.Docket
			Else
				output(0).OutDeviceTarget = IfsfPacket.DeviceType.None
			End If

			' Every instruction except PrintData gets an input section, including plain messages,
			' which send EnterdValue as a string.
			If clientInstruction.Instruction <> AndroidIFSFClientInstruction.InstructionType.PrintData Then
				'old code assumed that all input sources where keypad (this is no longer the case)
				Dim input As New IfsfPacket.DeviceResponseInput
				input.InDeviceTarget = IfsfPacket.DeviceType.None
				Dim inputValue As New IfsfPacket.InputValueType
				If clientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.AskQuestion Then
					' A question's yes or no answer is sent as "Y" or "N".
					If clientInstruction.QuestionResponse = True Then
						inputValue.InString = "Y"
					Else
						inputValue.InString = "N"
					End If
				ElseIf clientInstruction.Instruction = AndroidIFSFClientInstruction.InstructionType.GetValue And (clientInstruction.ValueType = AndroidIFSFClientInstruction.GetValueType.Numeric Or clientInstruction.ValueType = AndroidIFSFClientInstruction.GetValueType.Currency) Then
					' An empty numeric or currency entry is sent as "0", so InNumber always
					' carries a value.
					If clientInstruction.EnterdValue.Length = 0 Then
						clientInstruction.EnterdValue = "0"
					End If
					inputValue.InNumberSpecified = True
					inputValue.InNumber = clientInstruction.EnterdValue
				Else
					inputValue.InString = clientInstruction.EnterdValue
				End If
				input.InputValue = inputValue
				deviceResponse.Input = input
			End If


			deviceResponse.Output = output

			' Serialized under the root name "DeviceResponse" through the shared serializer, then
			' sent trimmed.
			_ifsfUtils.CreateXMLFromObject(deviceResponse, "DeviceResponse")
			deviceResponseXML = _ifsfUtils.ResponseXML.Trim
			protocol.SendPacket(deviceResponseXML.Trim)
		Catch ex As Exception
			ApplicationLog.LogException(ex)
		End Try
		Return (deviceResponse)
	End Function

	''' <summary>
	''' The customer copy and the merchant copy both obscure four digits of the card number and
	''' print the signature line and CVM. Only the merchant copy also prints the expiry date, start
	''' date and issue number.
	''' </summary>
	Private Sub SetReceiptRules(ByVal merchantRules As Boolean)
		Dim receiptRules As New ReceiptRules

		receiptRules.ObscureDigits = True
		receiptRules.ObscureDigitsLeft = True
		receiptRules.ObscureDigitCount = 4
		receiptRules.PrintCardNumber = True
		If merchantRules = True Then
			receiptRules.PrintExpiryDate = True
			receiptRules.PrintStartDate = True
			receiptRules.PrintIssueNumber = True
		Else
			receiptRules.PrintExpiryDate = False
			receiptRules.PrintStartDate = False
			receiptRules.PrintIssueNumber = False
		End If
		receiptRules.PrintSignatureLine = True
		receiptRules.PrintCvm = True
		_transactionInfo.SetReceiptRules(merchantRules, receiptRules)
	End Sub

	''' <summary>
	''' Parses the text as an integer and keeps it only if it is a defined member of the enum. Text
	''' such as "abc", or a number with no member, gives NotaQuestion.
	''' </summary>
	Private Function MapQuestionTypeEnum(ByVal input As String) As AndroidIFSFClientInstruction.IFSFQuestionType
		Dim result As AndroidIFSFClientInstruction.IFSFQuestionType
		Dim defaultValue As AndroidIFSFClientInstruction.IFSFQuestionType = AndroidIFSFClientInstruction.IFSFQuestionType.NotaQuestion
		Dim valueNum As Integer

		If Integer.TryParse(input, valueNum) Then
			If [Enum].IsDefined(GetType(AndroidIFSFClientInstruction.IFSFQuestionType), valueNum) Then
				result = CType(valueNum, AndroidIFSFClientInstruction.IFSFQuestionType)
			Else
				result = defaultValue
			End If
		Else
			result = defaultValue
		End If

		Return (result)
	End Function

	''' <summary>
	''' Same rule as MapQuestionTypeEnum. Text that is not a number, or a number with no member,
	''' gives NotaDataEntry.
	''' </summary>
	Private Function MapDataEntryTypeEnum(ByVal input As String) As AndroidIFSFClientInstruction.IFSFDataEntryType
		Dim result As AndroidIFSFClientInstruction.IFSFDataEntryType
		Dim defaultValue As AndroidIFSFClientInstruction.IFSFDataEntryType = AndroidIFSFClientInstruction.IFSFDataEntryType.NotaDataEntry
		Dim valueNum As Integer

		If Integer.TryParse(input, valueNum) Then
			If [Enum].IsDefined(GetType(AndroidIFSFClientInstruction.IFSFDataEntryType), valueNum) Then
				result = CType(valueNum, AndroidIFSFClientInstruction.IFSFDataEntryType)
			Else
				result = defaultValue
			End If
		Else
			result = defaultValue
		End If

		Return (result)
	End Function

	''' <summary>
	''' Same rule as MapQuestionTypeEnum. Text that is not a number, or a number with no member,
	''' gives NotaReceipt.
	''' </summary>
	Private Function MapReceiptTypeEnum(ByVal input As String) As AndroidIFSFClientInstruction.IFSFReceiptType
		Dim result As AndroidIFSFClientInstruction.IFSFReceiptType
		Dim defaultValue As AndroidIFSFClientInstruction.IFSFReceiptType = AndroidIFSFClientInstruction.IFSFReceiptType.NotaReceipt
		Dim valueNum As Integer

		If Integer.TryParse(input, valueNum) Then
			If [Enum].IsDefined(GetType(AndroidIFSFClientInstruction.IFSFReceiptType), valueNum) Then
				result = CType(valueNum, AndroidIFSFClientInstruction.IFSFReceiptType)
			Else
				result = defaultValue
			End If
		Else
			result = defaultValue
		End If

		Return (result)
	End Function

#End Region

End Class
