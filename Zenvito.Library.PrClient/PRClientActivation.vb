''' <summary>
''' Sends a client activation request to the server over a shared session and turns the
''' one-character reply into a response code. SetClientActivationCode checks the session and then
''' has BuildPayload pack the merchant id, client id and activation code into a CSV record. It puts
''' a header packet in front, sends both through SendAndReceive and branches on the reply header's
''' packet type. Only an activation reply reaches BreakOutPayload. Each method returns 0 for success
''' or 1 for failure and stores the reason in fields read through strErrorMessage and lErrorCode.
''' Session must be assigned before the public call.
''' </summary>
Public Class PRClientActivation

	''' <summary>
	''' Holds the message of the last failure. Whichever step fails sets it, and a later success
	''' does not clear it, so read it only after a call returns 1.
	''' </summary>
	Private m_strErrorMessage As String
	Private m_lErrorCode As Integer
	''' <summary>
	''' Only BreakOutPayload sets this. Until the first successful decode it holds 0, which is the
	''' same value as SUCCESSFULLYACTIVATED, so check the return value before trusting it.
	''' </summary>
	Private m_lResponseCode As PRCLIENTACTIVATION_RESPONSECODE

    'Connection Mgr
    Private _session As PRClientSession

#Region "Packet Description Constants"

	''' <summary>
	''' The request has three CSV fields, addressed by the FLD_REQ_ indexes below. BuildPayload
	''' sizes its array from this count.
	''' </summary>
	Private Const FLD_REQ_CNT As Short = 3
	Private Const FLD_RSP_CNT As Short = 1

	Private Const FLD_REQ_MERCHANTID As Short = 0
	Private Const FLD_REQ_CLIENTID As Short = 1
	Private Const FLD_REQ_ACTIVATIONCODE As Short = 2

	Private Const FLD_RSP_RESPONSECODE As Short = 1

#End Region

#Region "Response Code Constants"

	''' <summary>
	''' BreakOutPayload compares the trimmed first character of the reply payload against these
	''' letters. Any other character is treated as an unknown code.
	''' </summary>
	Private Const RC_SUCCESSFULLYACTIVATED As String = "A"
	Private Const RC_INSUFFICIENTPRIVILEGE As String = "D"
	Private Const RC_CLIENTDOESNOTEXIST As String = "U"

#End Region

	'Response code enums
	Public Enum PRCLIENTACTIVATION_RESPONSECODE
		''' <summary>
		''' These follow the letter constants in order: A maps to 0, D to 1 and U to 2.
		''' </summary>
		PRCLIENTACTIVATION_RC_SUCCESSFULLYACTIVATED = 0
		PRCLIENTACTIVATION_RC_INSUFFICIENTPRIVILEGE = 1
		PRCLIENTACTIVATION_RC_CLIENTDOESNOTEXIST = 2
	End Enum

	Public Sub New()
		MyBase.New()
		' The error code is left at its Integer default of 0 until a failure sets it.
		m_strErrorMessage = ""
	End Sub

	''' <summary>
	''' Fills the fields in index order (merchant, client, activation code) and lets
	''' CSVRecord.BuildPacket join them into strPayload, which is ByRef so the caller reads the
	''' result from it. It returns 0 on success and 1 on failure, with the error fields set.
	''' </summary>
	Private Function BuildPayload(ByVal strMerchantId As String, ByVal strClientId As String, ByVal strActivationCode As String, ByRef strPayload As String) As Integer
		Try
			Dim lReturnValue As Integer = 1

            Dim oCSVRecord As New Zenvito.Library.Common.CSVRecord
            ' VB declares arrays by upper bound, so FLD_REQ_CNT - 1 = 2 gives the three slots 0 to
            ' 2.
            Dim astrFields(FLD_REQ_CNT - 1) As String

			astrFields(FLD_REQ_MERCHANTID) = strMerchantId
			astrFields(FLD_REQ_CLIENTID) = strClientId
			astrFields(FLD_REQ_ACTIVATIONCODE) = strActivationCode
			' Reset so the output starts empty whatever the caller's variable held.
			strPayload = ""
			' Any non-zero result from the CSV builder is treated as a build failure.
			If (oCSVRecord.BuildPacket(astrFields, FLD_REQ_CNT, strPayload) <> 0) Then
				m_strErrorMessage = "Failed building activation request payload packet"
				m_lErrorCode = ERRNO_ACTIVATION_FAILEDBUILDPACKET
			Else
				lReturnValue = 0
			End If

			Return lReturnValue
		Catch ex As Exception
			m_strErrorMessage = "PRClientActivation.BuildPayload() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			Return 1
		End Try

    End Function

	''' <summary>
	''' Only the first character of the reply payload is read; the rest is ignored. An empty payload
	''' or an unrecognised letter returns 1. A, D and U all return 0, because a refusal is still a
	''' valid answer, and the outcome is reported through lResponseCode.
	''' </summary>
	Private Function BreakOutPayload(ByVal strPayload As String) As Integer
		Try
			Dim lReturnValue As Integer = 1

            If VB6Wrapper.Len(strPayload) = 0 Then
				m_strErrorMessage = "Failed breaking out activation response payload packet"
				m_lErrorCode = ERRNO_ACTIVATION_BREAKOUTPAYLOAD
			Else
                Dim strResponseCode As String

                ' Example: the payload "D" gives "D" and INSUFFICIENTPRIVILEGE. The payload " A"
                ' gives a space, which trims to an empty string and falls to Case Else.
                strResponseCode = VB6Wrapper.Trim(VB6Wrapper.Mid(strPayload, 1, 1))

                Select Case strResponseCode
                    Case RC_SUCCESSFULLYACTIVATED
                        m_lResponseCode = PRCLIENTACTIVATION_RESPONSECODE.PRCLIENTACTIVATION_RC_SUCCESSFULLYACTIVATED
                        lReturnValue = 0

                    Case RC_INSUFFICIENTPRIVILEGE
                        m_lResponseCode = PRCLIENTACTIVATION_RESPONSECODE.PRCLIENTACTIVATION_RC_INSUFFICIENTPRIVILEGE
                        lReturnValue = 0

                    Case RC_CLIENTDOESNOTEXIST
                        m_lResponseCode = PRCLIENTACTIVATION_RESPONSECODE.PRCLIENTACTIVATION_RC_CLIENTDOESNOTEXIST
                        lReturnValue = 0

                    Case Else
                        m_strErrorMessage = "Unknown response code in activation response payload packet"
                        m_lErrorCode = ERRNO_ACTIVATION_UNKNOWNRESPONSECODE
                        lReturnValue = 1
                End Select
            End If

			Return lReturnValue
		Catch ex As Exception
			m_strErrorMessage = "PRClientActivation.BreakOutPayload() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			Return 1
		End Try
    End Function

    ''' <summary>
    ''' The preconditions are checked in order: session set, client logged in, connection intact,
    ''' not offline. The first one that fails sets the error and returns 1 without sending anything.
    ''' After a return of 0, the caller reads lResponseCode for the server's answer.
    ''' </summary>
    Public Function SetClientActivationCode(ByVal strMerchantId As String, ByVal strClientId As String, ByVal strActivationCode As String) As Integer
        Try
            Dim lReturnValue As Integer = 1
            Dim strPacket As String = ""
            Dim strPayload As String = ""
            Dim strReturnedPacket As String = ""
            Dim strReturnedPayload As String = ""

            ' One header object builds the request header and later parses the reply header.
            ' BreakOutPacket overwrites its fields, so lPacketType describes the reply after that
            ' call.
            Dim oHdrPrc As New TPRHeaderPkt(_session)

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

            ElseIf _session.IsClientLoggedIn = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

            ElseIf _session.IsConnectionIntact("") = 0 Then
                If _session.InOfflineMode Then
                    m_strErrorMessage = "Offline mode not supported for this request type"
                    m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

                Else
                    'Build up the activation request payload packet
                    If (BuildPayload(strMerchantId, strClientId, strActivationCode, strPayload) = 0) Then

                        'Build the packet header
                        oHdrPrc.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ACTIVATION
                        ' The length is taken only after the payload has been built, since header
                        ' and payload are sent together as one string.
                        oHdrPrc.lPayLoadLength = VB6Wrapper.Len(strPayload)
                        oHdrPrc.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        oHdrPrc.lAttempt = 1
                        oHdrPrc.lPktErrorCode = 0
                        oHdrPrc.strClientId = _session.GetCurrentClientID
                        oHdrPrc.strMerchantId = _session.GetCurrentMerchantID

                        If oHdrPrc.BuildPacket(strPacket, False) <> 0 Then
                            m_strErrorMessage = oHdrPrc.strErrorMessage
                            m_lErrorCode = oHdrPrc.lErrorCode

                        Else
                            ' Sends with the PUBLICKEY timeout class. The reply header and reply
                            ' payload come back in two separate strings.
                            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ACTIVATION, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PUBLICKEY, _
                                strPacket & strPayload, strReturnedPacket, strReturnedPayload, False, Nothing) <> 0 Then

                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode

                            Else
                                ' A reply header that cannot be parsed reports the header object's
                                ' own error.
                                If oHdrPrc.BreakOutPacket(strReturnedPacket) <> 0 Then
                                    m_strErrorMessage = oHdrPrc.strErrorMessage
                                    m_lErrorCode = oHdrPrc.lErrorCode

                                Else
                                    Select Case oHdrPrc.lPacketType
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                            'Got error packet from PayRouter
                                            If (_session.BreakoutErrorMessage(strReturnedPayload, m_strErrorMessage) <> 0) Then
                                                ' If the error payload itself cannot be parsed, the
                                                ' session's parse error replaces the server's
                                                ' message.
                                                m_strErrorMessage = _session.strErrorMessage
                                                m_lErrorCode = _session.lErrorCode
                                            Else
                                                ' The text came from the error payload; the numeric
                                                ' code comes from the reply header.
                                                m_lErrorCode = oHdrPrc.lPktErrorCode
                                            End If

                                            'Filter the error, replacing the generic message with a more informative one
                                            '(if applicable). Read-only filtered message goes to merchant
                                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                            'Got terminate packet from PayRouter. Client needs to logon again
                                            m_strErrorMessage = "Connection to PayRouter closed"
                                            ' A terminate packet leaves lReturnValue at 1.
                                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                        ' This is the only branch that can succeed. The result is
                                        ' whatever BreakOutPayload returns, so an unknown reply
                                        ' letter still yields 1.
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ACTIVATION
                                            'Expected packet
                                            lReturnValue = BreakOutPayload(strReturnedPayload)

                                        Case Else
                                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                    End Select
                                End If
                            End If
                        End If

                        ' This runs only when BuildPayload succeeded. A payload build failure, the
                        ' precondition failures and a broken connection return 1 without being
                        ' logged here.
                        If lReturnValue = 1 Then
                            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                        End If
                    End If
                End If

            Else
                'Connection no longer intact
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            End If

            Return lReturnValue
        Catch ex As Exception
            ' Exceptions are not rethrown. They become a return of 1 with the trapped-error code,
            ' and the exception text is appended to the message.
            m_strErrorMessage = "PRClientActivation.SetClientActivationCode() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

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

	Public ReadOnly Property lResponseCode() As PRCLIENTACTIVATION_RESPONSECODE
		Get
			Return m_lResponseCode
		End Get
	End Property


    ''' <summary>
    ''' Assign this before SetClientActivationCode, which otherwise returns 1.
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
