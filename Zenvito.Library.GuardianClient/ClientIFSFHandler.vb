' Reads one IFSF XML request from a device connection and, for device requests, turns it into a
' RequestDetails, hands that to a host-supplied handler and sends back a DeviceResponse.
' StartReading runs SocketRead, which loops on ReadPacket. GetObjectfromXML fills _requestType and
' _deserializedObject, ProcessRequest dispatches on them, InterpretDeviceRequest builds the
' details and calls the handler, and CreateDeviceResponse serializes and sends the reply. The
' request being answered sits in _deviceRequest between the last two steps, so the response must
' be built after InterpretDeviceRequest has stored it.
Imports System.Text
Imports Zenvito.Library
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.GuardianServer
Imports System.Windows.Forms
Imports Zenvito.Library.IfsfPacket
Imports Zenvito.Library.GuardianConfiguration

Public Class ClientIFSFHandler
    Private _protocol As XmlProtocol
    Private _protocolParameters As XmlProtocolParameters
    Private _device As Communications.Device
    ''' <summary>
    ''' Set once the read loop should stop and never reset, so after one completed read a later
    ''' StartReading on the same instance returns without reading.
    ''' </summary>
    Private _readFinished As Boolean = False
    Private _ifsfParameters As ClientIFSFParameters
    ''' <summary>
    ''' Filled together with _requestType by GetObjectfromXML, then cast by ProcessRequest to
    ''' DeviceRequest or CardServiceResponse according to that type.
    ''' </summary>
    Private _deserializedObject As Object = Nothing
    Private _requestType As IFSFConstants.RequestType
    ''' <summary>
    ''' The request InterpretDeviceRequest is handling; CreateDeviceResponse copies its RequestID so
    ''' the reply matches the request.
    ''' </summary>
    Private _deviceRequest As DeviceRequest
    ''' <summary>
    ''' Serializer for outgoing responses; CreateDeviceResponse reads its ResponseXML right after
    ''' CreateXMLFromObject, so that pair of calls must stay together.
    ''' </summary>
    Private _ifsfUtils As New IFSFUtils
    Private _isIntegratedListener As Boolean = False
    Private _noRestartTimer As Boolean = False
    Private _closeSocket As GuardianServer.GuardianServer.DisconnectSocket
    Private _guardianConfig As GuardianConfig
    ''' <summary>
    ''' Host callback given each RequestDetails built from a device request.
    ''' </summary>
    Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest
    Public Property IsIntegratedListener() As Boolean
        Get
            Return _isIntegratedListener
        End Get
        Set(value As Boolean)
            _isIntegratedListener = value
        End Set
    End Property

    ''' <summary>
    ''' Takes an already built XmlProtocol; if Protocol or Device is Nothing, the handler keeps no
    ''' protocol, device or config.
    ''' </summary>
    Public Sub New(ByVal Protocol As XmlProtocol, ByVal ProtocolParams As XmlProtocolParameters, ByVal Device As Device, ByVal config As Zenvito.Library.GuardianConfiguration.GuardianConfig)
        If Not Protocol Is Nothing AndAlso Not Device Is Nothing Then
            _protocol = Protocol
            _device = Device
            If _isIntegratedListener Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "New IFSFHandler created", 0, Nothing, -1)
            End If
            If Not config Is Nothing Then
                _guardianConfig = config
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds its own XmlProtocol over the device from the XSD location, read timeout and OPI flag
    ''' in ifsfParams. Both ifsfParams and device must be non-null, otherwise nothing is stored; the
    ''' handler and close-socket delegates are optional and stay Nothing when omitted.
    ''' </summary>
    Public Sub New(ByVal ifsfParams As ClientIFSFParameters, ByRef device As Communications.Device, Optional ByRef deviceHandler As GuardianServerUtils.HandleDeviceRequest = Nothing, Optional ByRef closeSocket As GuardianServer.GuardianServer.DisconnectSocket = Nothing)
        If Not ifsfParams Is Nothing AndAlso Not device Is Nothing Then
            _ifsfParameters = ifsfParams
            _protocolParameters = New XmlProtocolParameters
            _protocolParameters.XSDLocation = ifsfParams.XSDLocation
            _protocolParameters.ReadPacketTimeout = ifsfParams.ReadPacketTimeout
            _protocolParameters.IsOPIImplementation = ifsfParams.OPIImplementation
            _protocol = New XmlProtocol(device, _protocolParameters)
            _device = device
            If Not deviceHandler Is Nothing Then
                _deviceRequestHandler = deviceHandler
            End If
            If Not closeSocket Is Nothing Then
                _closeSocket = closeSocket
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blocks the caller until a non-blank packet has been read or a read has failed.
    ''' </summary>
    Public Sub StartReading()
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "IFSFHandler Start Reading", 0, Nothing, -1)
        SocketRead()
    End Sub

    Private Sub SocketRead()
        Dim packet As String = ""
        ' Timeouts and blank packets keep the loop going; a read error (the connection is gone)
        ' ends it. The first non-blank packet ends it whether or not it deserializes, so each
        ' StartReading handles at most one request.
        While _readFinished = False
            Dim status As Integer = _protocol.ReadPacket(packet)
            If status = ErrorCodes.OK Then
                If packet.Trim <> "" Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Received Data from " & _protocol.ConnInfo, 0, Nothing, -1)
                    If GetObjectfromXML(packet, packet) = ErrorCodes.OK Then
                        ProcessRequest()
                    End If
                    _readFinished = True
                End If
            ElseIf status = ProtocolReadPacketStatus.Error Then
                _readFinished = True
            End If
        End While
        ' Lets pending Windows Forms messages run before returning to the caller, because the loop
        ' above holds the calling thread for as long as it reads.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Splits the packet with a fresh IFSFUtils and keeps the request type and deserialized object
    ''' it yields. Returns OK only when an object came out. A parse exception is logged and gives
    ''' GenericError, and if BreakoutPacket threw, the earlier field values stay as they were.
    ''' </summary>
    Private Function GetObjectfromXML(buffer As String, requestType As String) As Integer
        Dim result As Integer = ErrorCodes.GenericError
        Dim utils As New IFSFUtils
        Dim xml As String = ""

        Try
            utils.BreakoutPacket(buffer, xml)
            _requestType = utils.TypeofRequest
            _deserializedObject = utils.DeserializedObject

            If Not _deserializedObject Is Nothing Then
                result = ErrorCodes.OK
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Dispatches on _requestType. BeginSession, EndSession, CurrentStatus and CurrentError device
    ''' requests get no action; every other device request goes to InterpretDeviceRequest, which
    ''' also sends the reply; any other request type is cast to CardServiceResponse and only logged.
    ''' An object of the wrong type makes the cast throw, which is logged. The result stays
    ''' GenericError on every path.
    ''' </summary>
    Private Function ProcessRequest() As Integer
        Dim result As Integer = ErrorCodes.GenericError
        Dim details As New RequestDetails
        Dim deserializedDeviceRequest As DeviceRequest
        Dim deserializedCardResponse As CardServiceResponse

        Try
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "ClientIFSFHandler Process Request [Request Type = " & _requestType.ToString & "]", 0, Nothing, -1)
            Select Case _requestType
                Case IFSFConstants.RequestType.DeviceRequest
                    deserializedDeviceRequest = _deserializedObject
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "ClientIFSFHandler DeviceRequest [Request =" & deserializedDeviceRequest.RequestType.ToString & "]", 0, Nothing, -1)
                    Select Case deserializedDeviceRequest.RequestType
                        Case DeviceRequestType.BeginSession

                        Case DeviceRequestType.EndSession

                        Case DeviceRequestType.CurrentStatus

                        Case DeviceRequestType.CurrentError

                        Case Else
                            details = Me.InterpretDeviceRequest(deserializedDeviceRequest)
                            If Not details Is Nothing Then

                            End If
                    End Select
                Case Else
                    deserializedCardResponse = _deserializedObject
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "ClientIFSFHandler CardServieResponse", 0, Nothing, -1)

            End Select
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Maps a device request onto RequestDetails. An AuthorisationRequest picks its type from
    ''' Input.Command: card number (with the command length going into DecimalPlaces), account
    ''' number or currency. Any other request becomes GetProductCost. Text lines are folded in next,
    ''' then the handler is called and CreateDeviceResponse answers. An exception before details is
    ''' assigned returns an empty RequestDetails; after that, the partly filled one is returned.
    ''' </summary>
    Private Function InterpretDeviceRequest(ByRef request As DeviceRequest) As RequestDetails
        Dim details As New RequestDetails
        Dim messageToDisplay As New StringBuilder("")
        ' Index 0 stays a placeholder: the very first text line goes to messageToDisplay instead,
        ' so later lines land at 1, 2, 3 and so on.
        Dim linesToPrint() As String = {""}
        Dim lineNo As Integer = -1
        Dim tmpRequestDetails As RequestDetails
        'Optdescription At the system level these could be possible response to a get a value to prompt the operator to input a value or pick an option from a proivided list.
        Try
            _deviceRequest = request
            tmpRequestDetails = New RequestDetails
            If request.RequestType = DeviceRequestType.AuthorisationRequest Then
                If Not request.Input.Command Is Nothing Then
                    If request.Input.Command.Value = CommandType.CardNumber Then
                        tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.GetFuelCard
                        tmpRequestDetails.DecimalPlaces = request.Input.Command.Length
                    ElseIf request.Input.Command.Value = CommandType.AccountNumber Then
                        tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.GetCardReaderAccount
                    ElseIf request.Input.Command.Value = CommandType.Currency Then
                        tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.GetCardReaderCurrency
                    End If
                End If
            Else
                tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.GetProductCost
            End If

            For Each output In request.Output
                For Each textline In output.TextLine
                    lineNo += 1
                    ReDim Preserve linesToPrint(lineNo)
                    If lineNo = 0 Then
                        If textline.Value Is Nothing Then
                            messageToDisplay.Append("")
                        Else
                            messageToDisplay.Append(textline.Value.Trim)
                        End If

                    Else
                        If textline.Value Is Nothing Then
                            linesToPrint(lineNo) = ""
                        Else
                            linesToPrint(lineNo) = textline.Value.Trim
                        End If

                    End If
                Next
                ' A printer target overrides any type chosen above. ReceiptTextLines takes the
                ' array as it stands now; ReDim Preserve for a later line allocates a new array,
                ' so lines from later outputs do not reach it.
                If output.OutDeviceTarget = DeviceType.CardReceiptPrinter Then
                    tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.PrintReceipt
                    tmpRequestDetails.ReceiptTextLines = linesToPrint
                End If
            Next
            If (lineNo > 0 AndAlso tmpRequestDetails.TypeofRequest <> RequestConstants.RequestType.PrintReceipt) Then
                tmpRequestDetails.TypeofRequest = RequestConstants.RequestType.DisplayMessageWithOKButton
                For j As Integer = 1 To lineNo
                    Select Case j
                        Case 1
                            tmpRequestDetails.AuthMessage1 = linesToPrint(j)
                        Case 2
                            tmpRequestDetails.AuthMessage2 = linesToPrint(j)
                        Case 3
                            tmpRequestDetails.AuthMessage3 = linesToPrint(j)
                    End Select
                Next
            End If

            tmpRequestDetails.Message = messageToDisplay.ToString
            details = tmpRequestDetails
            ' The handler runs synchronously; CreateDeviceResponse then builds the reply from
            ' whatever Success, ReturnValue and QuestionResponse it set on tmpRequestDetails.
            _deviceRequestHandler.Invoke(tmpRequestDetails)
            details = tmpRequestDetails
            CreateDeviceResponse(details)
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Exception in IFSFHandler.InterpretDeviceRequest." & ControlChars.NewLine & ex.Message, 0, Nothing, -1)
        End Try

        Return details
    End Function

    ''' <summary>
    ''' Description Create the device response object (could be partial to provide information to the OPT so it can let the customer know what's going on in TG world)
    ''' </summary>
    ''' <param name="details"></param>
    ''' <remarks></remarks>
    Private Function CreateDeviceResponse(details As RequestDetails) As DeviceResponse
        ' Builds the reply with one output element. Request types that expect operator input also
        ' get an input element. The reply is then serialized as DeviceResponse and sent over
        ' _protocol. Success drives OutResult, InResult and OverallResult together: Complete when
        ' set, SystemMalfunction otherwise. An exception before the send is logged and the partly
        ' built response is returned unsent.
        Dim responsePacket As String = ""
        Dim response As DeviceResponse = Nothing
        Dim outputValue As DeviceResponseOutput()
        Dim inputValue As DeviceResponseInput
        Try
            response = New DeviceResponse()
            response.ApplicationSender = "Guardian Client"
            response.RequestID = _deviceRequest.RequestID
            response.WorkstationID = "PCCM"

            ' Only the three authorisation types and GetProductCost set RequestType; PrintReceipt,
            ' DisplayMessageWithOKButton and the rest leave it at its default.
            Select Case details.TypeofRequest

                Case RequestConstants.RequestType.GetFuelCard, RequestConstants.RequestType.GetCardReaderAccount, RequestConstants.RequestType.GetCardReaderCurrency
                    response.RequestType = DeviceRequestType.AuthorisationRequest
                Case RequestConstants.RequestType.GetProductCost

                    response.RequestType = DeviceRequestType.CurrentActivity
            End Select
            ReDim outputValue(0)
            outputValue(0) = New DeviceResponseOutput()

            If details.TypeofRequest = RequestConstants.RequestType.PrintReceipt Then
                outputValue(0).OutDeviceTarget = DeviceType.CardReceiptPrinter
            Else
                outputValue(0).OutDeviceTarget = DeviceType.Keypad
            End If

            If details.Success Then
                outputValue(0).OutResult = RequestResultType1.Complete
            Else
                'should be invalid format?
                outputValue(0).OutResult = RequestResultType1.SystemMalfunction
            End If

            ' Info, PrintReceipt and DisplayMessage carry no input; every other type,
            ' DisplayMessageWithOKButton included, gets a keypad input with a value.
            If details.TypeofRequest <> RequestConstants.RequestType.Info AndAlso details.TypeofRequest <> RequestConstants.RequestType.PrintReceipt AndAlso details.TypeofRequest <> RequestConstants.RequestType.DisplayMessage Then
                inputValue = New DeviceResponseInput
                inputValue.InDeviceTarget = DeviceType.Keypad
                If details.Success = True Then
                    inputValue.InResult = RequestResultType1.Complete
                Else
                    'should be invalid format?
                    inputValue.InResult = RequestResultType1.SystemMalfunction
                End If
                Dim inValue As New InputValueType
                ' Currency questions answer with a letter: QuestionResponse 0 sends "Y", anything
                ' else sends "N".
                If details.TypeofRequest = RequestConstants.RequestType.GetCardReaderCurrency Then
                    If details.QuestionResponse = 0 Then
                        inValue.InString = "Y"
                    Else
                        inValue.InString = "N"
                    End If
                ElseIf details.TypeofRequest = RequestConstants.RequestType.GetFuelCard Then
                    ' An empty ReturnValue leaves InNumber unset. Any other ReturnValue that does
                    ' not convert to Decimal throws here; the catch logs it and nothing is sent.
                    If Not String.IsNullOrEmpty(details.ReturnValue) Then
                        inValue.InNumberSpecified = True
                        inValue.InNumber = CDec(details.ReturnValue)
                    End If
                Else
                    inValue.InString = details.ReturnValue
                End If

                inputValue.InputValue = inValue
                response.Input = inputValue
            End If

            If details.Success Then
                response.OverallResult = RequestResultType1.Complete
            Else
                response.OverallResult = RequestResultType1.SystemMalfunction
            End If

            response.Output = outputValue

            'interim response here 

            _ifsfUtils.CreateXMLFromObject(response, "DeviceResponse")
            responsePacket = _ifsfUtils.ResponseXML.Trim()
            ' Only an OK send status sets _noRestartTimer; a failed send is neither retried nor
            ' logged here.
            If _protocol.SendPacket(responsePacket.Trim()) = ErrorCodes.OK Then
                _noRestartTimer = True
            End If

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Exception in IFSFHandler.CreateDeviceRequest." & ControlChars.NewLine & ex.Message, 0, Nothing, -1)
        End Try

        Return response
    End Function

End Class
