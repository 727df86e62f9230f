Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption

' CLASS:    PRClientPedReferral
' PURPOSE: A class to handle all PayRoutter server requests relating to referrals
Public Class PRClientPedReferral

    '----------------------------------------------------------
    '- Private memeber variables with default values
    '----------------------------------------------------------
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Stays Nothing until a failure is recorded. ErrorInformation then returns an empty ErrorInfo
    ''' rather than Nothing.
    ''' </summary>
    Private _session As PRClientSession
    Private _authorisationCode As String = ""
    ''' <summary>
    ''' Before a reply has been parsed, ResponseCode reads PasswordInvalid, never VoiceAuthorised.
    ''' </summary>
    Private _responseCode As VoiceResponseCode = VoiceResponseCode.PasswordInvalid

    '- Private constants

    Private Const REQUEST_FIELDCOUNT As Integer = 3

    ''' <summary>
    ''' The reply must carry at least this many CSV fields. Extra fields are ignored.
    ''' </summary>
    Private Const RESPONSE_FIELDCOUNT As Integer = 2
    ''' <summary>
    ''' Field positions in the request CSV record: hashed password, authorisation message, phone
    ''' number.
    ''' </summary>
    Private Const FLDID_REQ_PASSWORD As Integer = 0
    Private Const FLDID_REQ_AUTHMESSAGE As Integer = 1
    Private Const FLDID_REQ_PHONENUMBER As Integer = 2
    ''' <summary>
    ''' Field positions in the reply CSV record: response code first, authorisation code second.
    ''' </summary>
    Private Const FLDID_RSP_RESPONSECODE As Integer = 0
    Private Const FLDID_RSP_AUTHCODE As Integer = 1


    ''' <summary>
    ''' Only "A" and "D" are matched explicitly. Any other code, including "P", maps to
    ''' PasswordInvalid.
    ''' </summary>
    Private Const RESPONSECODE_AUTHORISED As String = "A"
    Private Const RESPONSECODE_DECLINED As String = "D"
    Private Const RESPONSECODE_INVALIDPASSWORD As String = "P"

#Region "ENUMERATIONS"
    ' ENUMERATION:  VoiceResponseCode
    ' PURPOSE:      Voice referral response codes.
    Public Enum VoiceResponseCode
        VoiceAuthorised = 0
        VoiceDeclined = 1
        PasswordInvalid = 2
        ' Aliases of 028
        Accepted = VoiceAuthorised
        ' a wrong password or an entry cancelled on the ped
        CancelledDeclined = PasswordInvalid
    End Enum
#End Region

    '----------------------------------------------------------
    '- Constructor(s)
    '----------------------------------------------------------
    '
    Public Sub New(ByRef session As PRClientSession)

        ' A Nothing session is accepted here and only rejected with 30003 when ProcessReferral
        ' runs.
        Me._session = session

    End Sub

    '----------------------------------------------------------
    '- Public functions
    '----------------------------------------------------------
    ' FUNCTION:     ProcessReferral()
    ' PURPOSE:      Send an authorisation referral payload to PayRouter
    ' INPUT:        authorisationMessage - from ped
    '               voicePhoneNumber - voice response phone number
    '               password - merchant id-terminal id
    ' RETURNS:      0 = success, 1 = failure
    Public Function ProcessReferral(ByVal authorisationMessage As String, ByVal voicePhoneNumber As String, ByVal password As String) As Integer
        ' Or evaluates all three tests. Any null input stops the call before a header is built or
        ' anything is sent.
        If authorisationMessage Is Nothing Or voicePhoneNumber Is Nothing Or password Is Nothing Then
            'Do not allow nulls values to be passed in here
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Null value(s) passed"
            _errorInfo.ErrorNumber = 30000
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, "Null value(s) passed", 0, _errorInfo, -1)
            Return 1
        End If
        ' Starts as failure. Only a reply of the referral packet type that BreakOutPayload accepts
        ' sets it to 0.
        Dim functionReturnValue As Integer = 1
        Dim pktHdrObj As TPRHeaderPkt
        Dim pktPayload As String = ""
        Dim pktReply As String = ""
        Dim pktReplyPayload As String = ""
        'will be used to store BreakOutPacket's second outputparameter.
        Dim strErrMessageDecoded As String = ""
        Dim transInfo As PRClientTransInfo = Nothing
        Try
            pktHdrObj = New TPRHeaderPkt(_session)
            ' Checks run in order: session exists, client logged in, connection intact. The first
            ' one that fails sets the error, and nothing is sent.
            If _session Is Nothing Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn() Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                _errorInfo = New ErrorInfo
                'Copy error info returned from client (low level Comms object)
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
            Else
                ' BuildPayload only returns 0, so a failure while building the payload surfaces as
                ' an exception in the Catch below.
                If BuildPayload(password, authorisationMessage, voicePhoneNumber, pktPayload) = 0 Then
                    'Set the packet type and store the payload
                    pktHdrObj.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDREFERRAL
                    ' The header records only the payload length. The payload is appended after
                    ' the header when sending.
                    pktHdrObj.lPayLoadLength = VB6Wrapper.Len(pktPayload)
                    pktHdrObj.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    pktHdrObj.lAttempt = 1
                    pktHdrObj.lPktErrorCode = 0
                    pktHdrObj.strClientId = _session.GetCurrentClientID()
                    pktHdrObj.strMerchantId = _session.GetCurrentMerchantID()
                    ' Build the full request packet including the header
                    If pktHdrObj.BuildPacket(pktReply, False) <> 0 Then
                        _errorInfo = New ErrorInfo
                        _errorInfo.ErrorMessage = pktHdrObj.strErrorMessage
                        _errorInfo.ErrorNumber = pktHdrObj.lErrorCode
                    Else
                        'Perform send and receive
                        If _session.SendAndReceive( _
                          TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDREFERRAL, _
                          TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, _
                          pktReply + pktPayload, _
                          pktReply, pktReplyPayload, True, transInfo) <> 0 Then
                            _errorInfo = New ErrorInfo
                            _errorInfo.ErrorMessage = _session.strErrorMessage
                            _errorInfo.ErrorNumber = _session.lErrorCode
                        Else
                            ' Break open the header for the reply - mainly to determine the packet type
                            If pktHdrObj.BreakOutPacket(pktReply) <> 0 Then
                                _errorInfo = New ErrorInfo
                                _errorInfo.ErrorMessage = pktHdrObj.strErrorMessage
                                _errorInfo.ErrorNumber = pktHdrObj.lErrorCode
                            Else
                                ' The reply header's packet type decides how pktReplyPayload is
                                ' read.
                                Select Case pktHdrObj.lPacketType
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                        _errorInfo = New ErrorInfo
                                        ' an error packet was sent back to the client by PayRouter - cancel the transaction locally
                                        ' Break open the ErrorMessage to get the error number and error string
                                        If _session.BreakoutErrorMessage(pktReplyPayload, strErrMessageDecoded) <> 0 Then
                                            _errorInfo.ErrorMessage = _session.strErrorMessage
                                            _errorInfo.ErrorNumber = _session.lErrorCode
                                        Else
                                            ' return the actual error that occured.
                                            _errorInfo.ErrorNumber = pktHdrObj.lPktErrorCode
                                            _errorInfo.ErrorMessage = strErrMessageDecoded
                                        End If
                                        ' The same fields are passed as both input and output, so
                                        ' whatever FilterPayRouterError returns replaces them.
                                        _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                        ' Server has requested the client disconnect
                                        _errorInfo = New ErrorInfo
                                        _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                                        _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPEDREFERRAL
                                        ' Expected type of packet
                                        functionReturnValue = BreakOutPayload(pktReplyPayload)
                                    Case Else
                                        ' Send back and error and ignore the packet
                                        _errorInfo = New ErrorInfo
                                        _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                        _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                End Select
                            End If
                        End If
                    End If
                End If
            End If

            ' Log any errors
            If functionReturnValue = 1 Then
                ' Exceptions skip this logging. The Catch only records the error info.
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If
        Catch ex As Exception
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "PRClientPedReferral.ProcessReferral() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
        End Try

        ' 0 only when the reply was a referral packet with at least two fields, otherwise 1.
        Return functionReturnValue

    End Function

    ' FUNCTION:     ErrorInformation
    ' PURPOSE:      Returns the error information
    ' RETURNS:      A copy of the error information class
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then Return New ErrorInfo
            Return _errorInfo.GetCopy()
        End Get
    End Property

    '-
    ' FUNCTION:     ResponseCode
    ' PURPOSE:      Property access for the private member _responseCode
    Public ReadOnly Property ResponseCode() As VoiceResponseCode
        Get
            Return _responseCode
        End Get
    End Property

    '-
    ' FUNCTION:     AuthorisationCode
    ' PURPOSE:      Property access for the private member _authorisationCode
    Public ReadOnly Property AuthorisationCode() As String
        Get
            Return _authorisationCode
        End Get
    End Property


    '----------------------------------------------------------
    '- Private functions
    '----------------------------------------------------------

    '-
    ' FUNCTION:     BuildPayload()
    ' PURPOSE:      Builds a packet payload ready for sending
    '               from the values passed in.
    ' INPUT:        referralPassword, authMessage, voicePhoneNumber - the request fields
    '               payload - receives the payload as a string
    Private Function BuildPayload(ByVal referralPassword As String, ByVal authMessage As String, ByVal voicePhoneNumber As String, ByRef payload As String) As Integer
        Dim csvObj As New CSVRecord
        Dim passHash As New Hash
        ' Bounds 0 to 2 give three elements, matching REQUEST_FIELDCOUNT.
        Dim pktPayloadArray(2) As String
        payload = ""
        pktPayloadArray(FLDID_REQ_PASSWORD) = ""
        'Always hash a ped referal password for distribution via the client
        passHash.GenerateHash(Hash.HashType.Sha1Hash, referralPassword, pktPayloadArray(FLDID_REQ_PASSWORD))
        pktPayloadArray(FLDID_REQ_AUTHMESSAGE) = authMessage
        pktPayloadArray(FLDID_REQ_PHONENUMBER) = voicePhoneNumber
        ' Build the packet from the array
        csvObj.BuildPacket(pktPayloadArray, REQUEST_FIELDCOUNT, payload)
        Return 0
    End Function

    ' FUNCTION:     BreakoutPayload()
    ' PURPOSE:      Break out a payload into fields and store in the members
    '               of this class.
    ' INPUT:        payload - payload as a string
    ' RETURNS:      0 = success, 1 = failure
    Private Function BreakOutPayload(ByVal payload As String) As Integer
        Dim functionReturnValue As Integer = 1             'Assume failure
        Dim csvObj As New CSVRecord
        Dim pktPayloadArray() As String = {}
        Dim iFields As Integer = 0
        csvObj.BreakOutFields(pktPayloadArray, iFields, payload)
        If iFields < RESPONSE_FIELDCOUNT Then
            'Wrong number of fields in the request packet. Log application message
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_PEDREFERRAL_INVALIDFIELDCOUNT, "Invalid number of fields in ped referral response packet")
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Invalid number of fields in ped referral response packet"
            _errorInfo.ErrorNumber = ERRNO_PEDREFERRAL_INVALIDFIELDCOUNT
        Else
            'Get the response code from the relevant packet field
            Select Case pktPayloadArray(FLDID_RSP_RESPONSECODE)
                Case RESPONSECODE_AUTHORISED
                    _responseCode = VoiceResponseCode.VoiceAuthorised
                Case RESPONSECODE_DECLINED
                    _responseCode = VoiceResponseCode.VoiceDeclined
                Case Else
                    _responseCode = VoiceResponseCode.PasswordInvalid
            End Select
            ' Get the authorisation code
            _authorisationCode = pktPayloadArray(FLDID_RSP_AUTHCODE)
            functionReturnValue = 0
        End If
        Return functionReturnValue
    End Function


End Class
