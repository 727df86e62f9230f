' Sends a payment add, update, sale or delete request to PayRouter over an existing session and
' writes the reference that comes back into the caller's PaymentInfo. UpdatePayment first checks
' the session's state, then calls BuildPayload to flatten the PaymentInfo into a 13-field CSV
' record. It puts a header packet in front, sends the message and waits for the reply, then acts
' on the reply's packet type; a payment reply is passed to BreakoutPayload. Failures are stored in
' _errorInfo, and ErrorInformation hands back a copy of it, so Session must be set before
' UpdatePayment is called.
Imports Zenvito.Library.Common

Imports Zenvito.Library.TransactionData

Public Class PRClientUpdatePayment
    Private Const SUCCESS As Integer = 0
    Private Const FAILURE As Integer = 1
	Private _session As PRClientSession
	Private _errorInfo As ErrorInfo

	Public Sub New()

	End Sub

	''' <summary>
	''' Maps each enum to one letter: the operation becomes A, U or S, and anything else, delete
	''' included, becomes D; the tender becomes A or B, otherwise N; the transaction becomes A or F,
	''' otherwise empty. Returns FAILURE without setting _errorInfo when either argument is Nothing,
	''' so callers must pass a non-Nothing payload string.
	''' </summary>
	Private Function BuildPayload(ByRef paymentInfo As PaymentInfo, ByRef payload As String) As Int32
		Dim lRet As Int32
		Dim oCRec As New CSVRecord
		' Declaring the array with an upper bound of 12 gives 13 slots, indices 0 to 12, which
		' matches the field count of 13 given to BuildPacket below.
		Dim strFields(12) As String

		lRet = FAILURE

		If paymentInfo Is Nothing Or payload Is Nothing Then
			TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
			Return lRet
		End If

		strFields(0) = paymentInfo.TransactionDate
		strFields(1) = paymentInfo.TransactionTime

		Select Case paymentInfo.PaymentOperation
			Case PaymentInfo.PaymentOperationType.PAYMENT_OP_ADD
				strFields(2) = "A"
			Case PaymentInfo.PaymentOperationType.PAYMENT_OP_UPDATE
				strFields(2) = "U"
			Case PaymentInfo.PaymentOperationType.PAYMENT_OP_SALE
				strFields(2) = "S"
			Case Else
				strFields(2) = "D"
		End Select

		Select Case paymentInfo.TenderType
			Case PaymentInfo.PaymentTenderType.PAYMENT_TT_ACCOUNT
				strFields(3) = "A"
			Case PaymentInfo.PaymentTenderType.PAYMENT_TT_BANK
				strFields(3) = "B"
			Case Else
				strFields(3) = "N"
		End Select

		Select Case paymentInfo.TransactionType
			Case PaymentInfo.PaymentTransactionType.PAYMENT_TT_AUTHORISED
				strFields(4) = "A"
			Case PaymentInfo.PaymentTransactionType.PAYMENT_TT_FAILED
				strFields(4) = "F"
			Case Else
				strFields(4) = ""
		End Select

		strFields(5) = paymentInfo.CurrenyCode
		strFields(6) = paymentInfo.Amount
		strFields(7) = paymentInfo.OperatorId
		strFields(8) = paymentInfo.DepartmentId
		strFields(9) = paymentInfo.DeviceId

		' A delete sends DeletePaymentReference in slot 10, and every other operation sends
		' PaymentReference in that slot, so the receiver sees one reference column in either case.
		If paymentInfo.PaymentOperation = PaymentInfo.PaymentOperationType.PAYMENT_OP_DELETE Then
			strFields(10) = paymentInfo.DeletePaymentReference
		Else
			strFields(10) = paymentInfo.PaymentReference
		End If

		strFields(11) = paymentInfo.PosReference
		strFields(12) = paymentInfo.ReceiptData

		' The count must equal the number of filled slots; if a field is added, both the array
		' bound and this count have to change.
		oCRec.BuildPacket(strFields, 13, payload)
		lRet = SUCCESS


		Return lRet

	End Function

	''' <summary>
	''' Uses the PaymentOperation that was sent to decide where the reply goes: for a delete the
	''' reply text is stored as it is, otherwise it is converted with TextUtils.ConvertToInt into
	''' PaymentReference.
	''' </summary>
	Private Function BreakoutPayload(ByRef paymentInfo As PaymentInfo, ByVal payload As String) As Int32

		Dim lRet As Int32

		lRet = FAILURE

		If (paymentInfo Is Nothing Or payload Is Nothing) Then
			TPRClientLog.LogErrorCodeAndMsg(0, "Null value(s) passed")
			Return lRet
		End If

		If (paymentInfo.PaymentOperation = PaymentInfo.PaymentOperationType.PAYMENT_OP_DELETE) Then
			paymentInfo.DeletePaymentReference = payload
		Else
			paymentInfo.PaymentReference = TextUtils.ConvertToInt(payload)
		End If

		lRet = SUCCESS

		Return lRet

	End Function

	Public Function UpdatePayment(ByRef paymentInfo As PaymentInfo) As Int32
		Dim lRet As Int32
		Dim oHeaderPkt As TPRHeaderPkt
		Dim strHeader As String
		Dim strPayload As String
		Dim strReply As String
		Dim strErrorReply As String
		Dim strMessage As String

		lRet = FAILURE

		strHeader = ""
		strPayload = ""
		strReply = ""
		strErrorReply = ""
		strMessage = ""

		Try

			' The header object is created before the null check on _session, so it is built even
			' when the session is missing.
			oHeaderPkt = New TPRHeaderPkt(_session)

			' With no session, no GoTo is needed, because control falls through to the exit label
			' with lRet still FAILURE.
			If (_session Is Nothing) Then
				_errorInfo = New ErrorInfo
				_errorInfo.ErrorMessage = "Communications object not created. Must start client"
				_errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
			Else
				If (Not _session.IsClientLoggedIn()) Then
					_errorInfo = New ErrorInfo
					_errorInfo.ErrorMessage = "Client not currently logged into PayRouter"
					_errorInfo.ErrorNumber = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
					GoTo Exit_UpdatePayment
				End If

				If (_session.IsConnectionIntact("") <> SUCCESS) Then
					_errorInfo = New ErrorInfo
					_errorInfo.ErrorMessage = _session.strErrorMessage
					_errorInfo.ErrorNumber = _session.lErrorCode
					GoTo Exit_UpdatePayment
				End If

				If (_session.InOfflineMode()) Then
					_errorInfo = New ErrorInfo
					_errorInfo.ErrorMessage = "Offline mode not supported for this request type"
					_errorInfo.ErrorNumber = ERRNO_GENERAL_OFFLINENOTSUPPORTED
					GoTo Exit_UpdatePayment
				End If

				If (BuildPayload(paymentInfo, strPayload) <> SUCCESS) Then
					GoTo Exit_UpdatePayment
				End If

				oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYMENT
				' The header carries the payload length so the receiver can split header from body
				' in the single string sent below.
				oHeaderPkt.lPayLoadLength = VB6Wrapper.Len(strPayload)
				oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
				oHeaderPkt.lAttempt = 1
				oHeaderPkt.lPktErrorCode = 0
				oHeaderPkt.strClientId = _session.GetCurrentClientID()
				oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

				If (oHeaderPkt.BuildPacket(strHeader, False) <> SUCCESS) Then
					_errorInfo = New ErrorInfo
					_errorInfo.ErrorMessage = oHeaderPkt.strErrorMessage
					_errorInfo.ErrorNumber = oHeaderPkt.lErrorCode
					GoTo Exit_UpdatePayment
				End If

				' Header and payload go out joined as one message. The reply header comes back in
				' strReply, and the reply body comes back in strErrorReply, which carries either
				' error text or the payment reference.
				If (_session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYMENT, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PAYMENT, strHeader & strPayload, strReply, strErrorReply, False, Nothing) <> SUCCESS) Then
					_errorInfo = New ErrorInfo
					_errorInfo.ErrorMessage = _session.strErrorMessage
					_errorInfo.ErrorNumber = _session.lErrorCode
					GoTo Exit_UpdatePayment
				End If

				If (oHeaderPkt.BreakOutPacket(strReply) <> SUCCESS) Then
					_errorInfo = New ErrorInfo
					_errorInfo.ErrorMessage = oHeaderPkt.strErrorMessage
					_errorInfo.ErrorNumber = oHeaderPkt.lErrorCode
					GoTo Exit_UpdatePayment
				End If

				Select Case oHeaderPkt.lPacketType
					Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
						_errorInfo = New ErrorInfo
						If (_session.BreakoutErrorMessage(strErrorReply, strMessage) <> SUCCESS) Then
							_errorInfo.ErrorMessage = _session.strErrorMessage
							_errorInfo.ErrorNumber = _session.lErrorCode
						Else
							_errorInfo.ErrorNumber = oHeaderPkt.lPktErrorCode
							_errorInfo.ErrorMessage = strMessage
						End If
						' The same code and message fields are passed as input and output, so the
						' filtered values replace the raw PayRouter error in place.
						_session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)

					Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE

						_errorInfo = New ErrorInfo
						_errorInfo.ErrorMessage = "Connection to PayRouter closed"
						_errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE

					Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PAYMENT
						' Only this branch can set lRet to SUCCESS; every other reply type leaves
						' FAILURE.
						lRet = BreakoutPayload(paymentInfo, strErrorReply)

					Case Else
						_errorInfo = New ErrorInfo
						_errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
						_errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
				End Select
			End If

Exit_UpdatePayment:

			' The error is logged only on failure; the Catch path below records _errorInfo but
			' does not log it.
			If (lRet = FAILURE) Then
				TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
			End If

			UpdatePayment = lRet
			Exit Function

		Catch ex As Exception
			_errorInfo = New ErrorInfo
			_errorInfo.ErrorMessage = "PRClientUpdatePayment.UpdatePayment() Failed - " & ex.Message
			_errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
			UpdatePayment = FAILURE
		End Try

	End Function


	''' <summary>
	''' Returns a copy so callers cannot change the stored error, and returns a new empty ErrorInfo
	''' when no error has been recorded.
	''' </summary>
	Public ReadOnly Property ErrorInformation() As ErrorInfo
		Get
			If (_errorInfo Is Nothing) Then
				Return New ErrorInfo
			Else
				Return _errorInfo.GetCopy
			End If
		End Get
	End Property

	Public Property Session() As PRClientSession
		Get
			Return _session
		End Get
		Set(ByVal Value As PRClientSession)
			_session = Value
		End Set
	End Property
End Class
