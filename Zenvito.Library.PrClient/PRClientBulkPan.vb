' Sends a list of tokens to PayRouter in one bulk PAN request and keeps the values returned for
' them. GetBulkPan checks the session, joins the tokens into a colon-separated payload, puts a
' bulk PAN header in front of it, and sends both through SendAndReceive with the card token
' timeout. A bulk PAN reply is split back into fields and is accepted only when it has exactly one
' field per token, in which case the fields become Pans. Error, terminate and unexpected replies
' fill the error information instead. Results are 0 for success and 1 for failure, with the
' details read through ErrorInformation.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Common.ApplicationLog

Public Class PRClientBulkPan
    ''' <summary>
    ''' Replaced with a new ErrorInfo on each failure and never cleared on success.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _session As PRClientSession
    ''' <summary>
    ''' Set only by a successful breakout. It stays Nothing until then and keeps the previous list
    ''' after a failed call.
    ''' </summary>
    Private _panList As String()


#Region "Constructor"

    Public Sub New(ByRef session As PRClientSession)
        _session = session
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Joins the fields with ':' through CSVRecord into payload after resetting it, and always
    ''' returns 0.
    ''' </summary>
    Private Function BuildPayload(fields() As String, ByRef payload As String) As Integer
        Dim parser As New CSVRecord(False, ":")
        Dim hash As New Hash

        payload = ""

        parser.BuildPacket(fields, fields.Length, payload)

        Return 0
    End Function

    ''' <summary>
    ''' Splits payload on ':' and requires the field count to equal the request's token count, so
    ''' three tokens need three returned fields. A mismatch logs the problem, records the error and
    ''' returns 1 without touching _panList.
    ''' </summary>
    Private Function BreakOutPayload(payload As String, panList As String()) As Integer

        Dim retVal As Integer = 1

        Dim reader As New CSVRecord(False, ":")

        Dim list(-1) As String
        Dim count As Integer = 0
        reader.BreakOutFields(list, count, payload)

        If count <> panList.Length Then
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_BULKPAN_INVALIDFIELDCOUNT, "Field count of Get Bulk Pan response packet does not match with field count of request packet")
            _errorInfo = New ErrorInfo With {.ErrorMessage = "Field count of Get Bulk Pan response packet does not match with field count of request packet",
                .ErrorNumber = ERRNO_BULKPAN_INVALIDFIELDCOUNT}
            Return retVal
        End If
        _panList = list

        Return 0
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns 1 on any failure. An empty token list is rejected before anything is sent, with only
    ''' a warning logged and the error information left as it was.
    ''' </summary>
    Public Function GetBulkPan(tokenList() As String) As Integer

        Dim retVal As Integer = 1

        'validate tokens
        If tokenList.Length = 0 Then
            ApplicationLog.Log(LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
            Return retVal
        End If

        Dim pktHeader As TPRHeaderPkt
        Dim hdrPkt As String = ""
        Dim payloadPkt As String = ""
        Dim receivedPkt As String = ""
        Dim returnedPayload As String = ""
        Dim errorMessage As String = ""
        Try

            pktHeader = New TPRHeaderPkt(_session)

            'check session
            If _session Is Nothing Then
                _errorInfo = New ErrorInfo With {.ErrorMessage = "Communications object not created. Must start client", .ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED}
                GoTo GetBulkPanExit
            End If

            'check login
            If Not _session.IsClientLoggedIn Then
                _errorInfo = New ErrorInfo With {.ErrorMessage = "Client not currently logged into PayRouter", .ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN}
                GoTo GetBulkPanExit
            End If

            'check connection
            If (_session.IsConnectionIntact("")) Then
                _errorInfo = New ErrorInfo With {.ErrorMessage = _session.strErrorMessage, .ErrorNumber = _session.lErrorCode}
                GoTo GetBulkPanExit
            End If

            'build up payload
            If BuildPayload(tokenList, payloadPkt) <> 0 Then
                GoTo GetBulkPanExit
            End If

            'build up packet

            With pktHeader
                .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKPAN
                .lPayLoadLength = Len(payloadPkt)
                .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                .lAttempt = 1
                .lPktErrorCode = 0
                .strClientId = _session.GetCurrentClientID
                .strMerchantId = _session.GetCurrentMerchantID

                If (.BuildPacket(hdrPkt, False) <> 0) Then
                    _errorInfo = New ErrorInfo With {.ErrorMessage = pktHeader.strErrorMessage, .ErrorNumber = pktHeader.lErrorCode}
                    GoTo GetBulkPanExit
                End If
            End With


            ' Send what we have, and wait for the response
            Select Case _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKPAN,
                                                TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDTOKEN,
                                                hdrPkt & payloadPkt,
                                                receivedPkt,
                                                returnedPayload,
                                                False,
                                                Nothing)
                ' A non-zero send result means the session holds the send or receive error.
                Case Is <> 0
                    _errorInfo = New ErrorInfo With {.ErrorMessage = _session.strErrorMessage, .ErrorNumber = _session.lErrorCode}
                    GoTo GetBulkPanExit

                Case 0
                    ' Fall through to below

            End Select

            'breakout Header Packet
            If pktHeader.BreakOutPacket(receivedPkt) <> 0 Then
                _errorInfo = New ErrorInfo With {.ErrorMessage = pktHeader.strErrorMessage, .ErrorNumber = pktHeader.lErrorCode}
                GoTo GetBulkPanExit
            End If

            'breakout returned info
            Select Case pktHeader.lPacketType

                ' The parsed server message goes into a local string first and is copied into the
                ' new ErrorInfo only when parsing succeeds.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR

                    ''breakout error message
                    _errorInfo = New ErrorInfo

                    If (_session.BreakoutErrorMessage(returnedPayload, errorMessage) <> 0) Then
                        _errorInfo.ErrorMessage = _session.strErrorMessage
                        _errorInfo.ErrorNumber = _session.lErrorCode
                    Else
                        _errorInfo.ErrorNumber = pktHeader.lPktErrorCode
                        _errorInfo.ErrorMessage = errorMessage
                    End If

                    ' The current number and message are passed both as the input arguments and as
                    ' the output arguments of the session's filtering.
                    _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)


                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE

                    _errorInfo = New ErrorInfo With {.ErrorMessage = "Connection to PayRouter closed", .ErrorNumber = ERRNO_GENERAL_TERMINATE}

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BULKPAN

                    ' retVal becomes 0 only when the reply has one field per requested token.
                    retVal = BreakOutPayload(returnedPayload, tokenList)

                ' The error, terminate and unexpected cases leave retVal at 1 and reach the exit
                ' below without a jump.
                Case Else
                    _errorInfo = New ErrorInfo With {.ErrorMessage = "Got unexpected packet from PayRouter", .ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT}

            End Select

' Failures are logged here from _errorInfo, while a trapped exception returns 1 without logging.
GetBulkPanExit:

            If retVal = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If

            Return retVal
        Catch ex As Exception
            _errorInfo = New ErrorInfo With {.ErrorMessage = $"PRClientBulkPan.GetBulkPan() Failed - {ex.Message}", .ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR}
            Return retVal
        End Try

    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property ErrorInformation As ErrorInfo
        Get
            ' Hands back a copy, or an empty ErrorInfo before any failure, so callers cannot
            ' change the stored error.
            If _errorInfo Is Nothing Then Return New ErrorInfo Else Return _errorInfo.GetCopy
        End Get
    End Property

    Public ReadOnly Property Pans As String()
        Get
            ' Returns the stored array itself rather than a copy, so a caller's changes are seen
            ' by later reads.
            Return _panList
        End Get
    End Property

#End Region

End Class
