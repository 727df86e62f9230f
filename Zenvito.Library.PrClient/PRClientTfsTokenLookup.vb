''' <summary>
''' Provides validation of PaySwitch tokens in an offline situation
''' </summary>
''' <remarks>This class is DISABLED (not thread safe).  Do not enable.  Should not be required anyway since this is obsolete functionality</remarks>
Public Class PRClientTfsTokenLookup
    ''' <summary>
    ''' Mirrors the 0-for-success, 1-for-failure convention that the session and header helpers are
    ''' compared against. Each method in this class returns one of these two values as an Integer.
    ''' </summary>
    Private Enum PayRouterReturnCodes
        PRRTRNCD_SUCCESS = 0
        PRRTRNCD_FAILURE = 1
    End Enum
    ''' <summary>
    ''' Must be assigned through Session before ValidateToken is called. When it is Nothing,
    ''' ValidateToken stops at its first check with the comms-object error.
    ''' </summary>
    Private _session As PRClientSession
    ''' <summary>
    ''' Holds the last failure only. Most failing paths replace it with a new ErrorInfo, while
    ''' BreakoutPayload reuses an existing one. Nothing clears it on success, so after a successful
    ''' call it may still describe an earlier failure.
    ''' </summary>
    Private _errorInfo As Zenvito.Library.Common.ErrorInfo
    ''' <summary>
    ''' This name and the client name below go out as fields 4 and 5 of the request record. Both are
    ''' empty by default, in which case empty fields are sent.
    ''' </summary>
    Private _tfMerchantName As String = ""          ' FinServ merchant name
    Private _tfClientName As String = ""            ' FinServ client name
    ''' <summary>
    ''' Chooses the one-letter code placed in field 2 of the request; BuildPayload holds the
    ''' mapping.
    ''' </summary>
    Private _tokenType As PRClientTfsSave.PRTFSSAVE_TOKENTYPE
    ''' <summary>
    ''' Sent unchanged as field 3 of the request.
    ''' </summary>
    Private _tokenValue As String = ""              ' Token to be validated
    ''' <summary>
    ''' Cleared by each ValidateToken call and set only by BreakoutPayload, when field 0 of the
    ''' reply is "A".
    ''' </summary>
    Private _successfulValidation As Boolean = False

    ''' <summary>
    ''' Fills payload with a seven-field CSV record: date, time, token type letter, token value,
    ''' merchant name, client name and an empty last field. It reads only the fields set through
    ''' properties and the local clock, and it returns success on every path.
    ''' </summary>
    Private Function BuildPayload(ByRef payload As String) As Integer
        ' An upper bound of 6 gives seven slots, 0 to 6, which matches the count of 7 passed to
        ' BuildPacket.
        Dim recordToSave(6) As String
        Dim csvRecord As New Zenvito.Library.Common.CSVRecord
        payload = ""                ' Initialise the output parameter
        ' Read once so that the date and time fields agree. Reading Now twice could straddle
        ' midnight and pair a new date with an old time.
        Dim dtNow As DateTime = System.DateTime.Now
        recordToSave(0) = dtNow.ToString("yyyyMMdd")
        ' Local time on a 24-hour clock, so 14:05:09 becomes "140509".
        recordToSave(1) = dtNow.ToString("HHmmss")
        ' Four token types get their own letters. Any other value falls to "M".
        Select Case _tokenType
            Case PRClientTfsSave.PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_GLOBALBLUECARD
                recordToSave(2) = "G"
            Case PRClientTfsSave.PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_NOTOKENLOOKUP
                recordToSave(2) = "X"
            Case PRClientTfsSave.PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_OTHERCARD
                recordToSave(2) = "O"
            Case PRClientTfsSave.PRTFSSAVE_TOKENTYPE.PRTFSSAVE_TOKENTYPE_PASSPORT
                recordToSave(2) = "I"
            Case Else
                recordToSave(2) = "M"                           ' ie MasterCard
        End Select
        recordToSave(3) = _tokenValue
        recordToSave(4) = _tfMerchantName
        recordToSave(5) = _tfClientName
        ' Always sent empty, so the record keeps seven fields.
        recordToSave(6) = ""
        ' The return of BuildPacket is not checked; payload holds whatever BuildPacket wrote into
        ' it.
        csvRecord.BuildPacket(recordToSave, 7, payload)
        Return PayRouterReturnCodes.PRRTRNCD_SUCCESS
    End Function

    ''' <summary>
    ''' Interprets the token lookup reply payload. A success return only means the reply split into
    ''' at least two fields. Whether the token was accepted is reported separately through
    ''' _successfulValidation, so callers must check SuccessfulValidation as well as the return
    ''' code.
    ''' </summary>
    Private Function BreakoutPayload(ByVal payload As String) As Integer
        Dim returnValue As Integer = PayRouterReturnCodes.PRRTRNCD_FAILURE
        ' A Nothing payload is logged here and returns failure without recording anything in
        ' _errorInfo.
        If payload Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(False, "Null value(s) passed")
        Else
            Dim csvRecord As New Zenvito.Library.Common.CSVRecord
            Dim fieldList() As String = {}
            Dim fieldCount As Integer = 0
            Call csvRecord.BreakOutFields(fieldList, fieldCount, payload)
            ' A reply that splits into fewer than two fields is rejected. For example, a bare "A"
            ' gives one field and fails, even though that first field would otherwise mean
            ' acceptance.
            If fieldCount < 2 Then
                ' Reuses an existing ErrorInfo rather than replacing it, unlike the failure paths
                ' in ValidateToken.
                If _errorInfo Is Nothing Then
                    _errorInfo = New Zenvito.Library.Common.ErrorInfo
                End If
                _errorInfo.ErrorMessage = "Invalid number of fields in tf token lookup response packet"
                _errorInfo.ErrorNumber = ERRNO_TFTOKENLOOKUP_INVALIDFIELDCOUNT
            Else
                ' Only field 0 is examined. Any value other than "A" leaves the flag False.
                If fieldList(0) = "A" Then
                    _successfulValidation = True
                End If
                returnValue = PayRouterReturnCodes.PRRTRNCD_SUCCESS
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Runs the lookup round trip. It checks session state in a fixed order: session present,
    ''' logged in, connection intact, not offline. It then builds the payload, builds a header
    ''' describing it, sends both as one string and dispatches on the reply's packet type. It
    ''' returns 0 only when a token lookup reply with at least two fields comes back. Otherwise the
    ''' first failing step records its error in _errorInfo and later steps are skipped.
    ''' </summary>
    Public Function ValidateToken() As Integer
        Dim returnValue As Integer = PayRouterReturnCodes.PRRTRNCD_FAILURE
        Dim pHdr As TPRHeaderPkt
        Dim headerPktBuf As String = ""
        Dim payloadPktBuf As String = ""
        Dim recvPktBuf As String = ""
        Dim strReplyPayload As String = ""
        Dim strErrorMsg As String = ""
        _successfulValidation = False
        Try
            ' Constructed from _session before the session checks below run.
            pHdr = New TPRHeaderPkt(_session)
            If _session Is Nothing Then
                _errorInfo = New Zenvito.Library.Common.ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn() Then
                _errorInfo = New Zenvito.Library.Common.ErrorInfo
                _errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            Else
                ' IsConnectionIntact is called with an empty string. A nonzero return copies the
                ' session's own error text and code as the failure reason.
                If _session.IsConnectionIntact("") <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                    _errorInfo = New Zenvito.Library.Common.ErrorInfo
                    _errorInfo.ErrorMessage = _session.strErrorMessage
                    _errorInfo.ErrorNumber = _session.lErrorCode
                ElseIf _session.InOfflineMode() Then
                    _errorInfo = New Zenvito.Library.Common.ErrorInfo
                    _errorInfo.ErrorMessage = "Offline mode not supported for this request type"
                    _errorInfo.ErrorNumber = ERRNO_GENERAL_OFFLINENOTSUPPORTED
                Else                            ' Get the PayRouter Lookup token to make sure the token is valid
                    If BuildPayload(payloadPktBuf) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                    Else
                        ' Header fields are set only after the payload exists, because
                        ' lPayLoadLength is the payload's character length; a 40-character payload
                        ' gives 40.
                        pHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFTOKENLOOKUP
                        pHdr.lPayLoadLength = VB6Wrapper.Len(payloadPktBuf)
                        pHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        pHdr.lAttempt = 1
                        pHdr.lPktErrorCode = 0
                        ' Client and merchant IDs come from the logged-in session, not from the
                        ' TfClientName and TfMerchantName values sent inside the payload.
                        pHdr.strClientId = _session.GetCurrentClientID()
                        pHdr.strMerchantId = _session.GetCurrentMerchantID()
                        If pHdr.BuildPacket(headerPktBuf, False) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                            _errorInfo = New Zenvito.Library.Common.ErrorInfo
                            _errorInfo.ErrorMessage = pHdr.strErrorMessage
                            _errorInfo.ErrorNumber = pHdr.lErrorCode
                        Else                        ' Send the packet to PayRouter 
                            ' Header and payload go out concatenated in that order. Afterwards
                            ' recvPktBuf is parsed as the whole reply packet and strReplyPayload
                            ' as its payload.
                            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFTOKENLOOKUP, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TFS, headerPktBuf & payloadPktBuf, recvPktBuf, strReplyPayload, False, Nothing) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                                _errorInfo = New Zenvito.Library.Common.ErrorInfo
                                _errorInfo.ErrorMessage = _session.strErrorMessage
                                _errorInfo.ErrorNumber = _session.lErrorCode
                            Else
                                If pHdr.BreakOutPacket(recvPktBuf) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                                    _errorInfo = New Zenvito.Library.Common.ErrorInfo
                                    _errorInfo.ErrorMessage = pHdr.strErrorMessage
                                    _errorInfo.ErrorNumber = pHdr.lErrorCode
                                Else
                                    ' Only a token lookup reply reaches BreakoutPayload. Error,
                                    ' terminate and any other packet type each record their own
                                    ' error and leave the return at failure.
                                    Select Case pHdr.lPacketType
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR              ' We got an error back, so break out the error message from the packet
                                            _errorInfo = New Zenvito.Library.Common.ErrorInfo
                                            If _session.BreakoutErrorMessage(strReplyPayload, strErrorMsg) <> PayRouterReturnCodes.PRRTRNCD_SUCCESS Then
                                                _errorInfo.ErrorMessage = _session.strErrorMessage
                                                _errorInfo.ErrorNumber = _session.lErrorCode
                                            Else
                                                ' When the error payload parses, the code comes from
                                                ' the reply header and the text from the payload.
                                                _errorInfo.ErrorNumber = pHdr.lPktErrorCode
                                                _errorInfo.ErrorMessage = strErrorMsg
                                            End If
                                            ' Trap certain PayRouter errors
                                            Call _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                            _errorInfo = New Zenvito.Library.Common.ErrorInfo
                                            _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                                            _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFTOKENLOOKUP
                                            returnValue = BreakoutPayload(strReplyPayload)
                                        Case Else
                                            _errorInfo = New Zenvito.Library.Common.ErrorInfo
                                            _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                                            _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                    End Select
                                End If 'If pHdr.BreakOutPacket(recvPktBuf) <> ...
                            End If
                        End If
                    End If
                End If
            End If
            ' Only failures are logged, using whatever _errorInfo holds at this point.
            If returnValue = PayRouterReturnCodes.PRRTRNCD_FAILURE Then
                Call TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If
            Return returnValue
        Catch ex As Exception
            _errorInfo = New Zenvito.Library.Common.ErrorInfo
            _errorInfo.ErrorMessage = "PRClientTfsTokenLookup.ValidateToken() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            Return PayRouterReturnCodes.PRRTRNCD_FAILURE
        End Try
    End Function

    ''' <summary>
    ''' Never returns Nothing. Before any failure it returns a new, empty ErrorInfo; otherwise it
    ''' returns the result of GetCopy on the stored one.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As Zenvito.Library.Common.ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New Zenvito.Library.Common.ErrorInfo
            End If
            Return _errorInfo.GetCopy
        End Get
    End Property

    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property

    Public Property TfClientName() As String
        Get
            Return _tfClientName
        End Get
        Set(ByVal value As String)
            _tfClientName = value
        End Set
    End Property

    Public Property TfMerchantName() As String
        Get
            Return _tfMerchantName
        End Get
        Set(ByVal value As String)
            _tfMerchantName = value
        End Set
    End Property

    Public Property TokenType() As PRClientTfsSave.PRTFSSAVE_TOKENTYPE
        Get
            Return _tokenType
        End Get
        Set(ByVal value As PRClientTfsSave.PRTFSSAVE_TOKENTYPE)
            _tokenType = value
        End Set
    End Property

    Public Property TokenValue() As String
        Get
            Return _tokenValue
        End Get
        Set(ByVal value As String)
            _tokenValue = value
        End Set
    End Property

    ''' <summary>
    ''' Meaningful only together with a 0 return from ValidateToken. It stays False when the call
    ''' fails before a reply is parsed.
    ''' </summary>
    Public ReadOnly Property SuccessfulValidation() As Boolean
        Get
            Return _successfulValidation
        End Get
    End Property
End Class
