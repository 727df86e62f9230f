' Fetches tax-free product information from PayRouter for a service provider, merchant and client,
' and exposes the answer as strings. The caller sets Session, Service, TfMerchantName and
' TfClientName, then calls GetProductInfo. GetProductInfo checks the session, builds a three-field
' CSV body, sends it behind a TPRHeaderPkt header through SendAndReceive, and passes a matching
' reply to BreakoutPayload. BreakoutPayload fills ProductCategory, ProductList, vatRateList and,
' from protocol 7.3, ProductCategoryList. Results are 0 for success and 1 for failure; failures
' are logged through TPRClientLog and described by ErrorInformation.
Imports Zenvito.Library.Common
Imports VB = Microsoft.VisualBasic

Public Class PRClientTfsProductInfo
    Private Const COMMS_SUCCESS As Integer = 0
    Private Const CONNECTION_OK As Integer = 0
    Private Const COMMS_FAILURE As Integer = 1

#Region "API Constants"
    ''' <summary>
    ''' Reply field counts by protocol: 3 fields from 4.2, plus a fourth field (the category list)
    ''' from 7.3.
    ''' </summary>
    Private Enum ResponseFieldCount
        FieldCount_v42 = 3
        FieldCount_v73 = 4
    End Enum
#End Region

#Region "Private Members"

    Private _session As PRClientSession
    Private _errorInfo As ErrorInfo

    ''' <summary>
    ''' Sent in the first request field as its integer enum value.
    ''' </summary>
    Private _service As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER

    Private _tfMerchantName As String = ""
    Private _tfClientName As String = ""
    ''' <summary>
    ''' Result fields keep their values until a later reply is parsed, so a failed call leaves the
    ''' previous answer readable.
    ''' </summary>
    Private _productCategory As String = ""

    Private _productList As String = ""
    Private _vatRateList As String = ""
    Private _productCategoryList As String = ""

#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Builds the request body. Field 0 is the service provider as integer text (an enum value of 2
    ''' becomes "2"), followed by the merchant name and the client name. It clears payLoad first and
    ''' returns 0 whatever BuildPacket returns.
    ''' </summary>
    Private Function BuildPayload(ByRef payLoad As String) As Integer

        Dim payLoadFields(2) As String
        Dim recordFormatter As New CSVRecord()

        payLoad = ""

        payLoadFields(0) = CInt(_service)
        payLoadFields(1) = _tfMerchantName
        payLoadFields(2) = _tfClientName

        recordFormatter.BuildPacket(payLoadFields, 3, payLoad)

        Return COMMS_SUCCESS

    End Function

    ''' <summary>
    ''' Splits the reply into fields and maps them by position: 0 category, 1 product list, 2 VAT
    ''' rate list, and 3 category list at protocol 7.3 or later. Fewer than 3 fields gives
    ''' ERRNO_TFPRODUCTINFO_INVALIDFIELDCOUNT and a return of 1. A Nothing payload is logged with
    ''' code 0 and returns 1 without setting _errorInfo.
    ''' </summary>
    Private Function BreakoutPayload(ByVal payload As String) As Integer

        Dim lResult As Integer = COMMS_FAILURE

        If payload Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Return lResult
        End If

        Dim recordParser As New CSVRecord()
        Dim payLoadFields() As String = {}
        Dim fieldCount As Integer = 0
        recordParser.BreakOutFields(payLoadFields, fieldCount, payload)

        ' Only the 4.2 minimum of 3 is compared here; whether field 3 is read depends on the
        ' protocol version, not on the field count.
        If fieldCount < ResponseFieldCount.FieldCount_v42 Then
                _errorInfo = New ErrorInfo()
                _errorInfo.ErrorNumber = ERRNO_TFPRODUCTINFO_INVALIDFIELDCOUNT
                _errorInfo.ErrorMessage = "Invalid number of fields in tf product info response packet"
        Else
            _productCategory = payLoadFields(0)
            _productList = payLoadFields(1)
            _vatRateList = payLoadFields(2)
            ' Below 7.3 the category list is left alone, so it keeps "" or a value from an earlier
            ' call.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_3 Then
                _productCategoryList = payLoadFields(3)
            End If


            lResult = COMMS_SUCCESS
        End If

        Return lResult
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Runs one product-info round trip. The guards run in order (no session, not logged in, broken
    ''' connection, offline mode) and stop at the first that applies, each storing an ErrorInfo.
    ''' Only a reply of the product-info type can return 0, and only if BreakoutPayload accepts its
    ''' body.
    ''' </summary>
    Public Function GetProductInfo() As Integer

        Dim lResult As Integer = COMMS_FAILURE

        Try

            Dim pktHeader As New TPRHeaderPkt(_session)
            Dim header As String = ""
            Dim body As String = ""
            Dim returnHeader As String = ""
            Dim returnBody As String = ""
            Dim returnPayload = ""

            If _session Is Nothing Then
                _errorInfo = New ErrorInfo()
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED

            ElseIf _session.IsClientLoggedIn = False Then
                _errorInfo = New ErrorInfo()
                _errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

            ElseIf _session.IsConnectionIntact <> CONNECTION_OK Then
                _errorInfo = New ErrorInfo()
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
            ElseIf _session.InOfflineMode Then
                _errorInfo = New ErrorInfo()
                _errorInfo.ErrorMessage = "Offline mode not supported for this request type"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_OFFLINENOTSUPPORTED

            ElseIf BuildPayload(body) <> COMMS_SUCCESS Then

            Else

                'Build up the header
                pktHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFPRODUCTINFO
                ' The body is built first because its length goes into the header. The header is
                ' sent in front of the body as one string.
                pktHeader.lPayLoadLength = VB6Wrapper.Len(body)
                pktHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                pktHeader.lAttempt = 1
                pktHeader.lPktErrorCode = 0
                pktHeader.strClientId = _session.GetCurrentClientID
                pktHeader.strMerchantId = _session.GetCurrentMerchantID

                ' Build the header packet
                If pktHeader.BuildPacket(header) <> COMMS_SUCCESS Then
                    _errorInfo = New ErrorInfo()
                    _errorInfo.ErrorMessage = pktHeader.strErrorMessage
                    _errorInfo.ErrorNumber = pktHeader.lErrorCode
                Else

                    ' Now send and receive the message into the PayRouter
                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFPRODUCTINFO, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TFS, header & body, returnHeader, returnBody) <> COMMS_SUCCESS Then
                        _errorInfo = New ErrorInfo()
                        _errorInfo.ErrorMessage = _session.strErrorMessage
                        _errorInfo.ErrorNumber = _session.lErrorCode

                    ElseIf pktHeader.BreakOutPacket(returnHeader) <> COMMS_SUCCESS Then
                        _errorInfo = New ErrorInfo()
                        _errorInfo.ErrorMessage = pktHeader.strErrorMessage
                        _errorInfo.ErrorNumber = pktHeader.lErrorCode
                    Else

                        ' The reply header has been parsed into the same object, so lPacketType
                        ' now describes the reply.
                        Select Case pktHeader.lPacketType
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                _errorInfo = New ErrorInfo()
                                ' For an error packet, the text comes from the reply body and the
                                ' code from the reply header. If the body cannot be parsed, the
                                ' session's own error is used. FilterPayRouterError receives both
                                ' values as input and output arguments.
                                If _session.BreakoutErrorMessage(returnBody, returnPayload) <> COMMS_SUCCESS Then
                                    _errorInfo.ErrorMessage = _session.strErrorMessage
                                    _errorInfo.ErrorNumber = _session.lErrorCode
                                Else
                                    _errorInfo.ErrorNumber = pktHeader.lPktErrorCode
                                    _errorInfo.ErrorMessage = returnPayload
                                End If
                                _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _
                                                              _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)

                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                _errorInfo = New ErrorInfo()
                                _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE

                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFPRODUCTINFO
                                lResult = BreakoutPayload(returnBody)

                            Case Else
                                _errorInfo = New ErrorInfo()
                                _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                        End Select
                    End If
                End If
            End If

            ' Every path that leaves lResult at 1 is logged once here, using the error information
            ' currently held.
            If lResult = COMMS_FAILURE Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If

            Return lResult

        Catch ex As Exception
            ' Exceptions, including any raised while reading reply fields, become return code 1
            ' with ERRNO_GENERAL_TRAPPEDERROR.
            _errorInfo = New ErrorInfo()
            _errorInfo.ErrorMessage = "PRClientTfsProductInfo.GetProductInfo() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            Return COMMS_FAILURE
        End Try

    End Function

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Never returns Nothing. With no error recorded it builds a new ErrorInfo; otherwise it
    ''' returns GetCopy of the stored one.
    ''' </summary>
    ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo()
            End If
            Return _errorInfo.GetCopy()
        End Get
    End Property

    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before GetProductInfo, because BuildPayload reads it for request field 0.
    ''' </summary>
    Public Property Service() As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER
        Get
            Return _service
        End Get
        Set(value As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER)
            _service = value
        End Set
    End Property

    Public Property TfClientName() As String
        Get
            Return _tfClientName
        End Get
        Set(value As String)
            _tfClientName = value
        End Set
    End Property

    Public Property TfMerchantName() As String
        Get
            Return _tfMerchantName
        End Get
        Set(value As String)
            _tfMerchantName = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from reply field 0 only when a reply is parsed successfully.
    ''' </summary>
    Public ReadOnly Property ProductCategory() As String
        Get
            Return _productCategory
        End Get
    End Property

    Public ReadOnly Property vatRateList() As String
        Get
            Return _vatRateList
        End Get
    End Property

    Public ReadOnly Property ProductList() As String
        Get
            Return _productList
        End Get
    End Property

    ''' <summary>
    ''' Updated only when the session protocol is 7.3 or later; otherwise it stays "" or holds an
    ''' earlier value.
    ''' </summary>
    Public ReadOnly Property ProductCategoryList() As String
        Get
            Return _productCategoryList
        End Get
    End Property

#End Region

End Class
