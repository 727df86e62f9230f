' Asks PayRouter, through a PRClientSession, for a donation amount and charity name for a given
' sale amount and currency code. DonationEnquiry checks the session and has BuildPayload put the
' two values into a CSVRecord payload. It sends that payload behind a TPRHeaderPkt header of type
' PRHDRPKT_PT_DONATIONENQUIRY and passes a matching reply to BreakOutPayload, which stores the two
' returned fields for DonationAmount and CharityName. Every failure is recorded in _errorInfo,
' read back through ErrorInformation, and the session must be supplied through the constructor or
' Session before DonationEnquiry is called.
Imports Zenvito.Library.Common

''' <summary>
''' Answers a text string of the name of an appropriate charity for the supplied sale request.
''' </summary>
Public Class PrClientDonationEnquiry
    Private Const RTN_OK As Integer = 0
    Private Const RTN_ERR As Integer = 1
#Region "Declarations"
    ''' <summary>
    ''' Replaced with a new object on each failure and never reset on success, so it describes the
    ''' last failure seen.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _session As PRClientSession

    Private _donationAmount As String
    Private _charityName As String

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only the reference is stored; the Session property can replace it later.
    ''' </summary>
    Public Sub New(ByRef session As PRClientSession)
        _session = session
    End Sub
#End Region

#Region "Enumerations"
#End Region

#Region "Constants"
    ' Field counts for response messages

    ' This should be set to the fieldcount for the latest version of the packet
    ' On a per version basis remember to decrement the fieldcount at the *correct* position
    ' eg if a new field is added at position 20, then older version should be
    '	FieldCount_Ver36 = 19 (or FieldCount_Ver36 = FieldCount_Ver<prevverion> - 1)
    '	FieldCount_Ver37 = 20 (or FieldCount_Ver37 = FieldCount_Ver36 + 1)
    Private Enum RequestFieldCount
        FieldCount_v91 = 2
    End Enum

    ''' <summary>
    ''' Used both to size the request field array in BuildPayload and as the minimum number of
    ''' fields a reply must carry.
    ''' </summary>
    Private Const RESPONSE_FIELDCOUNT As Int32 = 2

    ' Values for request field ids
    Private Const FLDID_REQPKT_SALEAMOUNT As Short = 0
    Private Const FLDID_REQPKT_CURRENCYCODE As Short = 1

    'Values for response field IDs 
    Private Const RSPPKT_FLDID_DONATIONAMT As Short = 0
    Private Const RSPPKT_FLDID_CHARITYNAME As Short = 1

#End Region

#Region "Methods"
    ''' <summary>
    ''' Always returns RTN_OK, and DonationEnquiry ignores the result. ReDim with bound 2 gives
    ''' three slots; only indices 0 and 1 are filled, and BuildPacket is passed the count 2.
    ''' </summary>
    Private Function BuildPayload(ByRef payload As String,
                                    ByVal saleAmount As String,
                                    ByVal currencyCode As String) As Integer

        Dim fldArr() As String = {}
        Dim csvRecord As CSVRecord = New CSVRecord()

        'Get the field count
        Dim fldCount As Int32 = RESPONSE_FIELDCOUNT

        ReDim fldArr(fldCount)
        payload = ""

        ' Assign the request fields
        fldArr(FLDID_REQPKT_SALEAMOUNT) = saleAmount
        fldArr(FLDID_REQPKT_CURRENCYCODE) = currencyCode

        csvRecord.BuildPacket(fldArr, fldCount, payload)

        Return RTN_OK
    End Function

    ''' <summary>
    ''' Needs at least two fields and reads only the first two; for example, reply fields ("0.50",
    ''' "Name") set DonationAmount to "0.50" and CharityName to "Name". Any extra fields are
    ''' ignored.
    ''' </summary>
    Private Function BreakOutPayload(ByVal payload As String) As Integer
        BreakOutPayload = RTN_ERR

        Dim csvRecord As CSVRecord = New CSVRecord()

        Dim fields() As String = {}
        Dim fieldCount As Int32 = 0

        Dim minExpectedFields = RESPONSE_FIELDCOUNT

        csvRecord.BreakOutFields(fields, fieldCount, payload)

        If fieldCount < minExpectedFields Then
            Dim errorNumber As Integer = ERRNO_DONATIONENQUIRY_INVALIDFIELDCOUNT
            Dim errorMessage As String = "Invalid number of fields in donation enquiry response packet"

            ' DonationEnquiry logs _errorInfo again when this returns RTN_ERR.
            TPRClientLog.LogErrorCodeAndMsg(errorNumber, errorMessage)
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Invalid number of fields in donation enquiry response packet"
            _errorInfo.ErrorNumber = ERRNO_DONATIONENQUIRY_INVALIDFIELDCOUNT

            Return RTN_ERR
        End If
        ' Positions 0 and 1 match RSPPKT_FLDID_DONATIONAMT and RSPPKT_FLDID_CHARITYNAME. On the
        ' error path above, both properties keep their earlier values.
        _donationAmount = fields(0)
        _charityName = fields(1)

        Return RTN_OK
    End Function
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Returns RTN_OK only when the reply has type PRHDRPKT_PT_DONATIONENQUIRY and BreakOutPayload
    ''' accepts it; every other outcome returns RTN_ERR with _errorInfo set. Unlike the DCC prompt
    ''' request, it does not check whether the client is logged in.
    ''' </summary>
    Public Function DonationEnquiry(ByVal saleAmount As String, ByVal currencyCode As String) As Integer
        Dim returnValue As Integer = RTN_ERR

        Dim payloadBuffer As String = ""
        Dim headerBuffer As String = ""
        Dim requestHeader As String = ""
        Dim responsePacket As String = ""

        Dim serverMessage As String = ""

        Try
            ' Build the transaction detail information
            Dim headerPacket As TPRHeaderPkt = New TPRHeaderPkt(_session)

            If _session Is Nothing Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED

            'Check connection is intact
            ElseIf _session.IsConnectionIntact("") <> RTN_OK Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode

            Else
                BuildPayload(payloadBuffer, saleAmount, currencyCode)

                headerPacket.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DONATIONENQUIRY
                ' Len returns the character count of the built payload.
                headerPacket.lPayLoadLength = Len(payloadBuffer)
                headerPacket.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                headerPacket.lAttempt = 1
                headerPacket.lPktErrorCode = 0

                headerPacket.strClientId = _session.GetCurrentClientID
                headerPacket.strMerchantId = _session.GetCurrentMerchantID()

                If headerPacket.BuildPacket(requestHeader, False) <> RTN_OK Then
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = headerPacket.strErrorMessage
                    _errorInfo.ErrorNumber = headerPacket.lErrorCode

                ' Send the request packet
                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DONATIONENQUIRY, _
                                    TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDENQUIRY, _
                                    requestHeader & _
                                    payloadBuffer, _
                                    headerBuffer, _
                                    responsePacket, False, Nothing) <> RTN_OK Then
                    ' SendAndReceive puts the reply header in headerBuffer and the payload in
                    ' responsePacket. This request uses the card enquiry timeout and always passes
                    ' False as the sixth argument, whatever the operating mode.
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = _session.strErrorMessage
                    _errorInfo.ErrorNumber = _session.lErrorCode

                ' Break out header and payload portions of response...
                ElseIf headerPacket.BreakOutPacket(headerBuffer) <> RTN_OK Then
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = headerPacket.strErrorMessage
                    _errorInfo.ErrorNumber = headerPacket.lErrorCode

                Else
                    Select Case headerPacket.lPacketType

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR

                            'Convert payload to error description
                            _errorInfo = New ErrorInfo
                            ' On success serverMessage receives the server's message text.
                            If _session.BreakoutErrorMessage(responsePacket, serverMessage) <> RTN_OK Then
                                ' The ErrorInfo is created before BreakoutErrorMessage so both
                                ' branches fill the same object; if the breakout fails, the
                                ' session's own error replaces the server's.
                                _errorInfo.ErrorMessage = _session.strErrorMessage
                                _errorInfo.ErrorNumber = _session.lErrorCode
                            Else
                                ' Set error code and error message number
                                _errorInfo.ErrorNumber = headerPacket.lPktErrorCode
                                _errorInfo.ErrorMessage = serverMessage
                            End If

                            'Perform any code translations (This is not v30+)
                            _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            _errorInfo = New ErrorInfo
                            _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                            _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE

                            'Take the response packet apart
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DONATIONENQUIRY
                            ' The only path that can set RTN_OK. A reply with fewer than two
                            ' fields gives RTN_ERR, with _errorInfo set by BreakOutPayload.
                            returnValue = BreakOutPayload(responsePacket)
                        Case Else
                            _errorInfo = New ErrorInfo
                            _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                            _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            ' log error code and message number
            If returnValue = RTN_ERR Then
                ' Every path that leaves returnValue at RTN_ERR has assigned _errorInfo above, so
                ' it is not Nothing here.
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If
        Catch ex As Exception
            _errorInfo = New ErrorInfo
            ' Exceptions are recorded in _errorInfo here but are not passed to TPRClientLog.
            _errorInfo.ErrorMessage = "PRClientDonationEnquiry.DonationEnquiry() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            Return RTN_ERR
        End Try

        Return returnValue
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Error information in the last operation.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo
        Get
            ' Before any failure has been recorded, _errorInfo is Nothing, so a new ErrorInfo is
            ' returned instead of Nothing.
            If _errorInfo Is Nothing Then Return New ErrorInfo
            Return _errorInfo.GetCopy()
        End Get
    End Property

    ''' <summary>
    ''' Interface back to shell DLL.
    ''' Intialised at startup of client and signs on for use.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get

        Set(Value As PRClientSession)
            _session = Value
        End Set
    End Property

    ''' <summary>
    ''' Overwritten by each reply that BreakOutPayload accepts; otherwise it keeps whatever the
    ''' caller or an earlier reply set.
    ''' </summary>
    Public Property DonationAmount() As String
        Get
            Return _donationAmount
        End Get

        Set(Value As String)
            _donationAmount = Value
        End Set
    End Property

    Public Property CharityName() As String
        Get
            Return _charityName
        End Get

        Set(Value As String)
            _charityName = Value
        End Set
    End Property
#End Region
End Class
