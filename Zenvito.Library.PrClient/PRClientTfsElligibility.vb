' Asks PayRouter whether a customer qualifies for tax-free handling and records the answer.
' CustomerElligibility checks the session held in Session, builds a four-field CSV body with
' BuildPayload, sends it behind a TPRHeaderPkt header through SendAndReceive, and passes a
' matching reply to BreakoutPayload, which sets CustomerElligible. It returns 0 on success and 1
' on failure. Failures are logged through TPRClientLog and described by ErrorInformation.
' CustomerElligible is written only when a reply body is parsed, so after a failed call it keeps
' the previous answer.
Imports Zenvito.Library.Common
Imports VB = Microsoft.VisualBasic

Public Class PRClientTfsElligibility
    Private Const COMMS_SUCCESS As Integer = 0
    Private Const CONNECTION_OK As Integer = 0
    Private Const COMMS_FAILURE As Integer = 1

#Region "API Constants"
    ''' <summary>
    ''' The only reply text that means eligible; any other text means not eligible.
    ''' </summary>
    Private Const RC_CUSTOMER_IS_ELLIGIBLE = "A"

#End Region

#Region "Private Members"

    Private _session As PRClientSession
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Starts as not eligible, so reading CustomerElligible before any successful call gives that
    ''' answer.
    ''' </summary>
    Private _customerElligible As Elligibility = Elligibility.CustomerIsNotElligible

#End Region

#Region "Support Enumerations"

    ''' <summary>
    ''' CustomerIsElligible is 0 and CustomerIsNotElligible is 1. Eligibilty_Ok shares the value 0.
    ''' </summary>
    Public Enum Elligibility
        CustomerIsElligible
        CustomerIsNotElligible
        ' Aliases of 028
        Eligibilty_Ok = CustomerIsElligible
    End Enum

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds the request body from the four arguments in the order card number, country code,
    ''' merchant name, client name. If any argument is Nothing, it logs code 0 and returns 1 without
    ''' setting _errorInfo. Otherwise it returns 0 whatever BuildPacket returns.
    ''' </summary>
    Private Function BuildPayload(ByVal cardNumber As String, ByVal customerCountryCode As String,
                                  ByVal tfMerchantName As String, ByVal tfClientName As String, ByRef payLoad As String) As Integer

        Dim lResult As Integer = COMMS_FAILURE
        Dim payLoadFields() As String = {}

        If cardNumber Is Nothing Or customerCountryCode Is Nothing Or tfMerchantName Is Nothing Or tfClientName Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Return lResult
        End If

        ' An upper bound of 3 gives exactly the four slots handed to BuildPacket.
        ReDim payLoadFields(3)

        Dim oCsvRecord As New CSVRecord()

        payLoadFields(0) = cardNumber
        payLoadFields(1) = customerCountryCode
        payLoadFields(2) = tfMerchantName
        payLoadFields(3) = tfClientName

        oCsvRecord.BuildPacket(payLoadFields, 4, payLoad)

        lResult = COMMS_SUCCESS


        Return lResult

    End Function

    ''' <summary>
    ''' The whole payload is compared with "A" and is not split into fields. So "A" sets eligible,
    ''' while "" or "A,1" sets not eligible. Only Nothing fails, and it leaves the previous answer
    ''' in place.
    ''' </summary>
    Private Function BreakoutPayload(ByVal payload As String) As Integer

        Dim lResult As Integer = COMMS_FAILURE

        If payload Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Return lResult
        End If

        Select Case payload
            Case RC_CUSTOMER_IS_ELLIGIBLE
                _customerElligible = Elligibility.CustomerIsElligible
            Case Else
                _customerElligible = Elligibility.CustomerIsNotElligible
        End Select

        lResult = COMMS_SUCCESS

        Return lResult
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Performs one eligibility request. The guards run in order (no session, not logged in, broken
    ''' connection, offline mode) and stop at the first that applies. After the send, the reply
    ''' header's type decides the outcome. Only an eligibility-type reply can return 0, and it does
    ''' so for either answer, so CustomerElligible holds the actual result.
    ''' </summary>
    Public Function CustomerElligibility(ByVal cardNumber As String, ByVal customerCountryCode As String,
                                         ByVal tfMerchantName As String, ByVal tfClientName As String) As Integer

        Dim lResult As Integer = COMMS_FAILURE

        Try

            Dim pktHeader As New TPRHeaderPkt(_session)
            Dim header As String = ""
            Dim body As String = ""
            Dim returnHeader As String = ""
            Dim returnBody As String = ""
            Dim returnPayload = ""

            ' The session is checked first because each later branch calls its members.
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

            ElseIf BuildPayload(cardNumber, customerCountryCode, tfMerchantName, tfClientName, body) <> COMMS_SUCCESS Then

            Else

                'Build up the header
                pktHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFELLIGIBILITY
                ' The body must already be built because its length goes into the header. The
                ' header is later sent in front of the body as one string.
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

                    'Now send and receive the message into the PayRouter
                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSCONFIRM, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TFS, header & body, returnHeader, returnBody) <> COMMS_SUCCESS Then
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
                                ' session's own error is used instead. FilterPayRouterError then
                                ' receives both values as input and output arguments.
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

                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFELLIGIBILITY
                                lResult = BreakoutPayload(returnBody)

                            Case Else
                                _errorInfo = New ErrorInfo()
                                _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                        End Select
                    End If
                End If
            End If

            ' Every path that leaves lResult at 1 is logged here, using whatever error information
            ' is currently held.
            If lResult = COMMS_FAILURE Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If

            Return lResult

        Catch ex As Exception
            ' Exceptions become return code 1 with ERRNO_GENERAL_TRAPPEDERROR, so callers never
            ' see a thrown error.
            _errorInfo = New ErrorInfo()
            _errorInfo.ErrorMessage = "PRClientUpdatePayment.UpdatePayment() Failed - " & ex.Message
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
    ''' Reflects this request only after CustomerElligibility has returned 0.
    ''' </summary>
    Public ReadOnly Property CustomerElligible() As Elligibility
        Get
            Return _customerElligible
        End Get
    End Property

#End Region

End Class
