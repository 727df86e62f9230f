''' <summary>
''' Sends an add-amount request for a transaction and writes the server's reply back into the same
''' transaction object. PerformAddAmountRequest fills a header and sets the currency details on both
''' the transaction and an extra-data object. TPRPayLoadPacket encodes the request payload, and the
''' header plus payload go out through the session. On a matching reply, TPRPayLoadPacket decodes
''' the response into oTxInfo. The method returns 0 only for a decoded reply and 1 otherwise,
''' leaving the reason in strErrorMessage and lErrorCode. Session must be set and logged in
''' beforehand, since the method runs no session, login or connection checks itself.
''' </summary>
Public Class PRClientAddAmount

	Private m_strErrorMessage As String
	Private m_lErrorCode As Integer
    Private _session As PRClientSession

	Public Sub New()
        MyBase.New()
		m_strErrorMessage = ""
		m_lErrorCode = 0
	End Sub

	''' <summary>
	''' oTxInfo is both input and output. The currency exponent and force-online flag are written
	''' before the send, and the reply's fields are written by the response decoder.
	''' </summary>
	Public Function PerformAddAmountRequest(ByRef oTxInfo As PRClientTransInfo) As Integer
		Try
			Dim lReturnValue As Integer = 1
			Dim strPacket As String = ""
			Dim strPayload As String = ""
			Dim strReturnedPacket As String = ""
			Dim strReturnedPayload As String = ""
			Dim oHdrPrc As TPRHeaderPkt
			Dim oPayLoadPrc As TPRPayLoadPacket
			' Carries the numeric currency code to the payload encoder and is passed again to the
			' response decoder.
			Dim oExtraInfo As New TPRExtraPacketData

			' Both packet objects are built from _session, so the session has to be assigned
			' first. Any exception from a missing session becomes a return of 1 through the Catch.
			oHdrPrc = New TPRHeaderPkt(_session)
			oPayLoadPrc = New TPRPayLoadPacket(_session)

			'Build the packet and payload packet header
			oHdrPrc.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT
			oHdrPrc.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
			oHdrPrc.lAttempt = 1
			oHdrPrc.lPktErrorCode = 0
			oHdrPrc.strClientId = _session.GetCurrentClientID
			oHdrPrc.strMerchantId = _session.GetCurrentMerchantID

			' Build B64 Payload (Includes pan etc).
			If oTxInfo.strISOCode = "EUR" Then
				oExtraInfo.strIsoCurrCodeNumeric = "978"
				oTxInfo.lCurrencyExponent = 2
			Else
				oExtraInfo.strIsoCurrCodeNumeric = "826"
				oTxInfo.lCurrencyExponent = 2
			End If
			' Overrides whatever force-online value the caller had set.
			oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_DONTFORCE

			' The payload is encoded before the header length is set, because lPayLoadLength is
			' measured from the resulting string.
			oPayLoadPrc.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVADDAMOUNTREQUEST, oTxInfo, strPayload, oExtraInfo)
			oHdrPrc.lPayLoadLength = VB6Wrapper.Len(strPayload)

			If oHdrPrc.BuildPacket(strPacket, False) <> 0 Then
				m_strErrorMessage = oHdrPrc.strErrorMessage
				m_lErrorCode = oHdrPrc.lErrorCode
			Else
                ' Uses the general SM timeout class. The reply header and reply payload are
                ' returned separately.
                If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, _
                   strPacket & strPayload, strReturnedPacket, strReturnedPayload, True, Nothing) <> 0 Then

					m_strErrorMessage = _session.strErrorMessage
					m_lErrorCode = _session.lErrorCode

				Else
					' Parses the reply header into oHdrPrc, replacing the request values.
					If oHdrPrc.BreakOutPacket(strReturnedPacket) <> 0 Then
						m_strErrorMessage = oHdrPrc.strErrorMessage
						m_lErrorCode = oHdrPrc.lErrorCode

					Else
						If oHdrPrc.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR Then
							'Got error packet from PayRouter
							If (_session.BreakoutErrorMessage(strReturnedPayload, m_strErrorMessage) <> 0) Then
								m_strErrorMessage = _session.strErrorMessage
								m_lErrorCode = _session.lErrorCode
							Else
								m_lErrorCode = oHdrPrc.lPktErrorCode
							End If
                            'Filter the error, replacing the generic message with a more informative one
                            '(if applicable). Read-only filtered message goes to merchant
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

						ElseIf oHdrPrc.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE Then
							'Got terminate packet from PayRouter. Client needs to logon again
							m_strErrorMessage = "Connection to PayRouter closed"
							m_lErrorCode = ERRNO_GENERAL_TERMINATE

						ElseIf oHdrPrc.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT Then
							'Got the expected packet
                            If oPayLoadPrc.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVADDAMOUNTRESPONSE, oTxInfo, strReturnedPayload, oExtraInfo) <> 0 Then
                                ' A reply payload that fails to decode reports the payload
                                ' decoder's error and return code.
                                m_strErrorMessage = oPayLoadPrc.strErrorMessage
                                m_lErrorCode = oPayLoadPrc.lErrorCode
                            Else
                                ' Only a reply that breaks out returns 0. Error, terminate and
                                ' unexpected packets keep the return value at 1.
                                lReturnValue = 0
                            End If

						Else
							'Got some other packet. Connection could now be out of synch
							m_strErrorMessage = "Got unexpected packet from PayRouter"
							m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
							lReturnValue = 1
						End If
					End If
				End If
			End If

			Return lReturnValue
		Catch ex As Exception
			' Exceptions are not rethrown. They become a return of 1 with the trapped-error code.
			m_strErrorMessage = "PRClientAddAmount.PerformAddAmountRequest() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			Return 1
		End Try
	End Function

    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property

    Public ReadOnly Property strErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property
    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property

End Class
