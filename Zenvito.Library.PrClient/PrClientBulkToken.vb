' Requests tokens for a list of card numbers from PayRouter in one exchange over an existing
' client session. GetBulkTokens checks that the session is present, logged in and connected, then
' joins the numbers into a delimited payload with BuildPayload and prefixes a bulk-token request
' header. It sends the packet, parses the reply header and, for a bulk-token reply, hands the body
' to BreakOutPayload, which stores the tokens for the Tokens property only when the field count
' matches the request. Failures record a number and message in the shared _errorInfo, which
' ErrorInformation exposes.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Encryption

Public Class PrClientBulkToken

    ''' <summary>
    ''' Keeps the session for every later request; it is not checked here, so a missing session is
    ''' only reported when GetBulkTokens runs.
    ''' </summary>
    Public Sub New(ByRef session As PRClientSession)

        '
        'set up session
        '
        _session = session


    End Sub


    ''' <summary>
    ''' Joins all fields, in order, into one delimited record written to payload, which is reset to
    ''' empty first; there is no failure return, only 0.
    ''' </summary>
    Private Function BuildPayload(ByVal fields() As String, ByRef payload As String) As Integer

        Dim csvRec As CSVRecord
        Dim hash As Hash = New Hash

        payload = ""
        ' The delimiter must match the one BreakOutPayload splits on, since the reply fields are
        ' read back the same way.
        csvRec = New CSVRecord(False, Convert.ToChar(CShort(58)))
        csvRec.BuildPacket(fields, fields.Length, payload)

        Return 0

    End Function

    ''' <summary>
    ''' Splits the reply into fields and accepts them only when their count equals the number of
    ''' card numbers sent; for example, three sent and two back gives 1, logs the mismatch and
    ''' leaves Tokens unchanged, while three back gives 0 and stores them.
    ''' </summary>
    Private Function BreakOutPayload(ByVal payload As String, ByVal panList() As String) As Integer

        Dim iNrFieldsRequested As Integer
        Dim iNrFieldsRetrieved As Integer
        Dim csvRec As CSVRecord
        Dim fieldList() As String = New String() {}

        BreakOutPayload = 1

        csvRec = New Zenvito.Library.Common.CSVRecord(False, Convert.ToChar(CShort(58)))

        iNrFieldsRequested = panList.Length
        iNrFieldsRetrieved = 0
        csvRec.BreakOutFields(fieldList, iNrFieldsRetrieved, payload)
        If iNrFieldsRetrieved <> iNrFieldsRequested Then
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_BULKTOKEN_INVALIDFIELDCOUNT, "Field count of Get Bulk Token response packet does not match with field count of request packet")
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Field count of Get Bulk Token response packet does not match with field count of request packet"
            _errorInfo.ErrorNumber = ERRNO_BULKTOKEN_INVALIDFIELDCOUNT
        Else
            _tokensList = fieldList
            BreakOutPayload = 0
        End If

        Return BreakOutPayload

    End Function

    ''' <summary>
    ''' Returns 0 only when a bulk-token reply with a matching field count was parsed, and 1 on any
    ''' other outcome. _errorInfo is not reset at the start, so after a success it can still
    ''' describe an earlier failure.
    ''' </summary>
    Public Function GetBulkTokens(ByVal panList() As String) As Integer

        Dim lStatus As Integer
        Dim header As TPRHeaderPkt
        Dim strBuiltPayload As String = ""

        Dim strBuilt As String = ""
        Dim strReceived As String = ""
        Dim strErrMessage As String = ""

        Dim sTemp As String = ""

        lStatus = 1

        ' An empty list is rejected before any traffic and without recording a new error.
        If panList.Length = 0 Then
            '
            'Log critical error
            '
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Severe_Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return lStatus
        End If

        ' Each check below leaves by Exit Try, so lStatus stays 1 and the shared logging after the
        ' block runs.
        Try

            header = New TPRHeaderPkt(_session)

            '
            'validate configuration
            '
            If _session Is Nothing Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
                Exit Try
            End If

            If _session.IsClientLoggedIn() = False Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
                Exit Try
            End If

            '
            'if we are already connected then make sure that the connection is still OK
            '
            If _session.IsConnectionIntact("") <> 0 Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
                Exit Try
            End If

            '
            'build the bulk token payload
            '
            If BuildPayload(panList, strBuiltPayload) <> 0 Then
                Exit Try
            End If

            '
            'build the header packet
            '
            header.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKTOKEN
            ' This must be the length of the exact payload string appended after the header when
            ' sending.
            header.lPayLoadLength = VB6Wrapper.Len(strBuiltPayload)
            header.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            header.lAttempt = 1
            header.lPktErrorCode = 0
            header.strClientId = _session.GetCurrentClientID()
            header.strMerchantId = _session.GetCurrentMerchantID()
            If header.BuildPacket(strBuilt, False) <> 0 Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = header.strErrorMessage
                _errorInfo.ErrorNumber = header.lErrorCode
                Exit Try
            End If

            '
            'SEND / RECEIVE
            '
            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKTOKEN, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDTOKEN, strBuilt & strBuiltPayload, strReceived, strErrMessage, False, Nothing) <> 0 Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
                Exit Try
            End If

            '
            'break out response packet
            '
            If header.BreakOutPacket(strReceived) <> 0 Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = header.strErrorMessage
                _errorInfo.ErrorNumber = header.lErrorCode
                Exit Try
            End If

            '
            'check response packet is as expected
            '
            Select Case header.lPacketType
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR

                    '
                    'if we get an error packet then log the error and
                    'return to user
                    '
                    _errorInfo = New ErrorInfo
                    ' If the error text cannot be parsed, the session's own error is reported
                    ' instead of the packet's error code.
                    If _session.BreakoutErrorMessage(strErrMessage, sTemp) <> 0 Then
                        _errorInfo.ErrorMessage = _session.strErrorMessage
                        _errorInfo.ErrorNumber = _session.lErrorCode
                    Else
                        _errorInfo.ErrorNumber = header.lPktErrorCode
                        _errorInfo.ErrorMessage = sTemp
                    End If
                    ' The filtered number and message are written back over the ones just set.
                    _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                    Exit Try

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE

                    '
                    'got a termination packet - sender has closed 
                    'connection - return to user
                    '
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                    _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE
                    Exit Try

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKTOKEN

                    ' Only this branch can set lStatus to 0; the text passed is what
                    ' SendAndReceive returned in strErrMessage, the same output the error branch
                    ' parses.
                    lStatus = BreakOutPayload(strErrMessage, panList)
                    Exit Try

                Case Else

                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                    _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    Exit Try

            End Select


        Catch ex As Exception

            ' Any exception, including one from BuildPayload or the header, ends with status 1 and
            ' the exception text.
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "PRClientBulkToken.GetBulkTokens() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR

        End Try

        '
        'log any error recorded
        '
        If lStatus = 1 Then
            TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
        End If

        GetBulkTokens = lStatus

    End Function

    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' Callers always get an object, an empty one when no error has been recorded.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    Public ReadOnly Property Tokens() As String()
        Get
            ' Stays Nothing until a call succeeds, and keeps the last successful list when a later
            ' call fails.
            Return _tokensList
        End Get
    End Property

    Private _errorInfo As ErrorInfo
    Private _session As PRClientSession
    Private _tokensList As String()

End Class
