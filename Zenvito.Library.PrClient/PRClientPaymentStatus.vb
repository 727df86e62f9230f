' Asks PayRouter for the status of one payment, identified by its reference, and copies the reply
' fields into the caller's PaymentInfo. CheckPaymentStatus runs the session checks, sends a
' CHECKPAYMENT header followed by the payload from BuildPayload, checks the reply header, and
' passes the payload of a CHECKPAYMENT reply to BreakoutPayload. All three methods return 0 on
' success and 1 on failure. Failures replace _errorInfo, which ErrorInformation hands out, and
' Session must be assigned before use.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common.TextUtils

Public Class PRClientPaymentStatus
    Private _session As PRClientSession
    Private _errorInfo As ErrorInfo

    ''' <summary>
    ''' Minimum field counts for each reply layout. Each equals the highest field index that layout
    ''' reads plus one: 15 covers fields 0 to 14, 16 adds field 15, and 25 adds fields 16 to 24.
    ''' </summary>
    Private Enum ResponseFieldCount
        FieldCount_v36 = 15
        FieldCount_v46 = 16
        FieldCount_v58 = 25
    End Enum
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The request payload is only the payment reference. If either argument is Nothing, the method
    ''' logs with code 0, leaves _errorInfo untouched and returns 1; CheckPaymentStatus passes an
    ''' empty string, so payload is never Nothing from there.
    ''' </summary>
    Private Function BuildPayload(ByRef paymentInfo As PaymentInfo, ByRef payload As String) As Integer
        Const FUNCTIONRETURNERROR As Integer = 1

        'Check pointers
        If paymentInfo Is Nothing Or payload Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Return FUNCTIONRETURNERROR
        End If

        payload = paymentInfo.PaymentReference

        Return 0
    End Function

    ''' <summary>
    ''' Parses a reply payload in field order and stops at the first invalid code. Fields set before
    ''' the failure stay in paymentInfo; for example, an unknown tender code in field 4 returns 1
    ''' after status, reference, date and time have already been written.
    ''' </summary>
    Private Function BreakoutPayload(ByRef paymentInfo As PaymentInfo, ByVal payload As String) As Integer
        Const FUNCTIONRETURNERROR As Integer = 1

        'Check pointers
        If paymentInfo Is Nothing Or payload Is Nothing Then
            TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
            Return FUNCTIONRETURNERROR
        End If

        Dim fieldCount As Integer = 0
        Dim csvRecord As New CSVRecord()
        Dim fields() As String = {}
        Dim breakErrorOut As Boolean = False
        ' breakout a record that uses a semicolon as the delimiter
        Dim csvRecord_li As New CSVRecord(False, Convert.ToChar(59S))
        Dim fieldCount_li As Integer = 0
        Dim subFields() As String = {}
        ' count, subFields and fieldCount_li are reused for every list field, so count is reset to
        ' 0 before each loop.
        Dim count As Integer = 0

        ' fieldCount is the number of top-level fields in the payload. The threshold checks below
        ' use it to decide which layout's fields are present.
        csvRecord.BreakOutFields(fields, fieldCount, payload)

        ' Fewer than 15 fields is rejected before any field is read, so indexes 0 to 14 below
        ' always exist.
        If fieldCount < ResponseFieldCount.FieldCount_v36 Then
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_PRPAYMENTSTATUS_TOOFEWFIELDS, "Too few fields in Payment Status response packet")
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "Too few fields in Payment Status response packet"
            _errorInfo.ErrorNumber = ERRNO_PRPAYMENTSTATUS_TOOFEWFIELDS
            Return FUNCTIONRETURNERROR
        End If

        ' Field 0 is a one-letter status. An unknown letter leaves PaymentStatus unchanged and
        ' returns 1 before any other field is read.
        Select Case fields(0)   'ok response
            Case "A"
                paymentInfo.PaymentStatus = PaymentInfo.PaymentStatusType.TX_SUCCESS
            Case "D"
                paymentInfo.PaymentStatus = PaymentInfo.PaymentStatusType.DUPLICATE_ORDER_NUMBER
            Case "N"
                paymentInfo.PaymentStatus = PaymentInfo.PaymentStatusType.NOT_NEEDED
            Case "U"
                paymentInfo.PaymentStatus = PaymentInfo.PaymentStatusType.TX_UNKNOWN
            Case "X"
                paymentInfo.PaymentStatus = PaymentInfo.PaymentStatusType.TX_CANCELLED
            Case "C"
                paymentInfo.PaymentStatus = PaymentInfo.PaymentStatusType.TX_CAPTURED
            Case Else
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Invalid payment field value"
                _errorInfo.ErrorNumber = ERRNO_PRPAYMENT_INVALIDFIELDVALUE
                breakErrorOut = True
                ' exit if an invalid value found
        End Select

        If breakErrorOut = False Then
            ' payment order
            paymentInfo.PaymentReference = ConvertToInt(fields(1))
            ' transaction date
            paymentInfo.TransactionDate = fields(2)
            ' transaction time
            paymentInfo.TransactionTime = fields(3)
        Else
            Return FUNCTIONRETURNERROR
        End If

        ' Field 4 is read only after the status passed. An unknown value sets breakErrorOut, which
        ' skips field 5 and returns 1 at the next check.
        Select Case fields(4)
            Case "A"
                paymentInfo.TenderType = PaymentInfo.PaymentTenderType.AUTOMATIC
            Case "B"
                paymentInfo.TenderType = PaymentInfo.PaymentTenderType.BACS
            Case "N"
                paymentInfo.TenderType = PaymentInfo.PaymentTenderType.NOTTENDERED
            Case Else
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Invalid payment field value"
                _errorInfo.ErrorNumber = ERRNO_PRPAYMENT_INVALIDFIELDVALUE
                breakErrorOut = True
                ' exit if an invalid value found
        End Select

        If breakErrorOut = False Then
            Select Case fields(5)
                Case "A"
                    paymentInfo.TransactionType = PaymentInfo.PaymentTransactionType.AUTHANDCAPTURE
                Case "F"
                    paymentInfo.TransactionType = PaymentInfo.PaymentTransactionType.AUTHONLYFOLLOWEDBYCAPTURE
                Case Else
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = "Invalid payment field value"
                    _errorInfo.ErrorNumber = ERRNO_PRPAYMENT_INVALIDFIELDVALUE
                    breakErrorOut = True
                    ' exit if an invalid value found
            End Select
        Else
            Return FUNCTIONRETURNERROR
        End If

        ' Fields 6 to 14 are copied without checks. Only the amount goes through ConvertToInt; the
        ' others are stored as received.
        If breakErrorOut = False Then
            ' currency code
            paymentInfo.CurrenyCode = fields(6)
            ' amount
            paymentInfo.Amount = ConvertToInt(fields(7))
            ' operator
            paymentInfo.OperatorId = fields(8)
            ' department
            paymentInfo.DepartmentId = fields(9)
            ' device
            paymentInfo.DeviceId = fields(10)
            ' pos reference
            paymentInfo.PosReference = fields(11)
            ' auth code
            paymentInfo.AuthCode = fields(12)
            ' auth message
            paymentInfo.AuthMessage = fields(13)
            ' card scheme
            paymentInfo.CardScheme = fields(14)
        Else
            Return FUNCTIONRETURNERROR
        End If

        ' A reply with 16 to 24 fields gets only the token. The list fields need the full 25.
        If fieldCount >= ResponseFieldCount.FieldCount_v46 Then
            ' token
            paymentInfo.Token = fields(15)
        End If

        ' Fields 16 to 24 each hold a list that csvRecord_li splits, and each entry is appended
        ' through its AddTo method. For example, an amount list with entries 100 and 250 gives
        ' fieldCount_li 2 and two AddToAmount calls.
        If fieldCount >= ResponseFieldCount.FieldCount_v58 Then
            count = 0
            csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(16))
            While count < fieldCount_li
                paymentInfo.AddToAmount(ConvertToInt(subFields(count)))
                count += 1
            End While
            count = 0
            csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(17))
            ' The tender list stops at its first unknown code. Codes before it and all amounts are
            ' already appended, and the loops for fields 18 to 24 are then skipped.
            While count < fieldCount_li And breakErrorOut = False
                Select Case subFields(count)
                    Case "A"
                        paymentInfo.AddToTenderType(PaymentInfo.PaymentTenderType.AUTOMATIC)
                    Case "B"
                        paymentInfo.AddToTenderType(PaymentInfo.PaymentTenderType.BACS)
                    Case "N"
                        paymentInfo.AddToTenderType(PaymentInfo.PaymentTenderType.NOTTENDERED)
                    Case Else
                        _errorInfo = New ErrorInfo
                        _errorInfo.ErrorMessage = "Invalid payment field value"
                        _errorInfo.ErrorNumber = ERRNO_PRPAYMENT_INVALIDFIELDVALUE
                        breakErrorOut = True
                        ' exit if an invalid value found
                End Select
                count += 1
            End While
            If breakErrorOut = False Then
                count = 0
                csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(18))
                While count < fieldCount_li
                    paymentInfo.AddToAuthCode(subFields(count))
                    count += 1
                End While
                count = 0
                csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(19))
                While count < fieldCount_li
                    paymentInfo.AddToAuthMessage(subFields(count))
                    count += 1
                End While
                count = 0
                csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(20))
                While count < fieldCount_li
                    paymentInfo.AddToCardScheme(subFields(count))
                    count += 1
                End While
                count = 0
                csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(21))
                While count < fieldCount_li
                    paymentInfo.AddToPanIINList(subFields(count))
                    count += 1
                End While
                count = 0
                csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(22))
                While count < fieldCount_li
                    paymentInfo.AddToPanLastFourList(subFields(count))
                    count += 1
                End While
                count = 0
                csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(23))
                While count < fieldCount_li
                    paymentInfo.AddToTokenList(subFields(count))
                    count += 1
                End While
                count = 0
                csvRecord_li.BreakOutFields(subFields, fieldCount_li, fields(24))
                While count < fieldCount_li
                    paymentInfo.AddToGratuityList(ConvertToInt(subFields(count)))
                    count += 1
                End While
            End If

        End If
        ' Returns 0 only when no invalid code was met. A failure in the tender list still returns
        ' 1, leaving the appended amounts and tenders in place.
        If Not breakErrorOut Then
            Return 0
        End If
        Return FUNCTIONRETURNERROR
    End Function

    ''' <summary>
    ''' Returns 0 only when the reply is a CHECKPAYMENT packet that BreakoutPayload accepts. Every
    ''' other path keeps the starting value of 1.
    ''' </summary>
    Public Function CheckPaymentStatus(ByRef paymentInfo As PaymentInfo) As Integer
        Const FUNCTIONRETURNERROR As Integer = 1
        Dim returnValue As Integer = FUNCTIONRETURNERROR
        Dim strHeaderPacket As String = ""
        Dim strPayload As String = ""
        Dim strResponse As String = ""
        Dim strResponsePayload As String = ""
        Dim strErrorMessage As String = ""

        Try
            Dim clsTransInfo As PRClientTransInfo
            Dim clsPRHdrPkt As New TPRHeaderPkt(_session)

            ' The null check comes first because later checks call _session. This request also
            ' requires a logged-in client, which is checked before connection state and offline
            ' mode.
            If _session Is Nothing Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn() Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
            ElseIf _session.InOfflineMode() Then
                _errorInfo = New ErrorInfo
                _errorInfo.ErrorMessage = "Offline mode not supported for this request type"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_OFFLINENOTSUPPORTED
            ElseIf BuildPayload(paymentInfo, strPayload) = 0 Then
                clsPRHdrPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CHECKPAYMENT
                clsPRHdrPkt.lPayLoadLength = Len(strPayload)
                clsPRHdrPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                clsPRHdrPkt.lAttempt = 1
                clsPRHdrPkt.lPktErrorCode = 0
                ' The client and merchant IDs come from the session's current login, not from
                ' paymentInfo.
                clsPRHdrPkt.strClientId = _session.GetCurrentClientID()
                clsPRHdrPkt.strMerchantId = _session.GetCurrentMerchantID()

                ' A True from BuildPacket, SendAndReceive or BreakOutPacket counts as failure, and
                ' each failure copies the error fields of the object that failed.
                If clsPRHdrPkt.BuildPacket(strHeaderPacket, False) Then
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = clsPRHdrPkt.strErrorMessage
                    _errorInfo.ErrorNumber = clsPRHdrPkt.lErrorCode
                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CHECKPAYMENT, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PAYMENT, strHeaderPacket & strPayload, strResponse, strResponsePayload, False, clsTransInfo) Then
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = _session.strErrorMessage
                    _errorInfo.ErrorNumber = _session.lErrorCode
                ElseIf clsPRHdrPkt.BreakOutPacket(strResponse) Then
                    _errorInfo = New ErrorInfo
                    _errorInfo.ErrorMessage = clsPRHdrPkt.strErrorMessage
                    _errorInfo.ErrorNumber = clsPRHdrPkt.lErrorCode
                Else
                    Select Case clsPRHdrPkt.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            _errorInfo = New ErrorInfo
                            ' On the False branch the message comes from the local
                            ' strErrorMessage, so it is whatever BreakoutErrorMessage left there,
                            ' or empty.
                            If _session.BreakoutErrorMessage(strResponsePayload, strErrorMessage) Then
                                _errorInfo.ErrorMessage = _session.strErrorMessage
                                _errorInfo.ErrorNumber = _session.lErrorCode
                            Else
                                _errorInfo.ErrorNumber = clsPRHdrPkt.lPktErrorCode
                                _errorInfo.ErrorMessage = strErrorMessage
                            End If

                            ' ErrorNumber and ErrorMessage are passed as both inputs and outputs,
                            ' so FilterPayRouterError may rewrite them in place.
                            _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            _errorInfo = New ErrorInfo
                            _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                            _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CHECKPAYMENT
                            ' This is the only success path: the reply payload is parsed straight
                            ' into the caller's paymentInfo, and its return value becomes the
                            ' result.
                            returnValue = BreakoutPayload(paymentInfo, strResponsePayload)

                        Case Else
                            'Message return is not acceptable for other call
                            _errorInfo = New ErrorInfo
                            _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                            _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            ' Any result of 1 is logged from _errorInfo, including failures recorded inside
            ' BreakoutPayload.
            If returnValue = FUNCTIONRETURNERROR Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If
        Catch e As Exception
            ' returnValue is still 1 here, since it becomes 0 only after BreakoutPayload returns
            ' and the code after that cannot raise. The exception is recorded in _errorInfo but
            ' not logged.
            _errorInfo = New ErrorInfo
            _errorInfo.ErrorMessage = "PRClientpaymentStatus.CheckPaymentStatus() Failed - " + e.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
        End Try

        Return returnValue
    End Function


    ''' <summary>
    ''' Returns GetCopy() of the stored error, or a new empty ErrorInfo before any failure.
    ''' _errorInfo is not cleared on success, so after a successful call it can still describe an
    ''' earlier failure.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

    ''' <summary>
    ''' While this is Nothing, CheckPaymentStatus returns 1 with ERRNO_GENERAL_COMMSOBJNOTCREATED.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property
End Class
