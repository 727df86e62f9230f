' Sends a session key to the PayRouter: the key is RSA-encrypted with a supplied public key,
' joined with the IV and key index into a payload, sent behind a session-key request header over
' the owning PRClientSession, and the reply is parsed and checked. SendSessionKey returns 0 only
' for an accepted key and 1 otherwise, with the reason left in strErrorMessage and lErrorCode.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption

Friend Class TPRClientSessionKey
    ''' <summary>
    ''' Neither error field is cleared when a call starts, so after a success they can still hold an
    ''' earlier failure; check the return value first.
    ''' </summary>
    Dim m_strErrorMessage As String
    Dim m_lErrorCode As Integer
    Dim _session As PRClientSession

    Const SESSKEY_ACCEPTED As String = "A"

    Public Sub New(ByRef session As PRClientSession)

        m_strErrorMessage = ""

        '-- Check that valid object has been passed
        If session Is Nothing Then
            ' A null session is only logged: _session stays Nothing and no error is recorded.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Exit Sub
        End If

        _session = session

    End Sub

    Public Function SendSessionKey(ByVal strPublicKey As String, ByVal strSessionKey As String, ByVal strIV As String, ByVal lPublicRsaKeyIndex As Integer, Optional ByVal bSmRequest As Boolean = False) As Integer
        Dim strPayLoad As String
        Dim strHeaderPkt As String
        Dim strResponse As String
        Dim strEncryptedKey As String
        Dim strRawResponse As String

        Dim tRsa As Rsa
        Dim tPRHeaderPkt As TPRHeaderPkt

        strPayLoad = ""
        strHeaderPkt = ""
        strResponse = ""
        strEncryptedKey = ""
        strRawResponse = ""

        Try
            ' Defaults the result to failure so every early exit returns 1; only the accepted-key
            ' branch sets 0.
            SendSessionKey = 1
            tRsa = New Rsa
            tPRHeaderPkt = New TPRHeaderPkt(_session)

            'encrypt the session key with the public key
            If (tRsa.Encrypt(strPublicKey, strSessionKey, strEncryptedKey) <> 0) Then
                m_strErrorMessage = tRsa.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRSESSION_ENCRYPTKEY
                Exit Function
            End If

            'Calc Payload
            strPayLoad = strIV & "," & strEncryptedKey & "," & lPublicRsaKeyIndex
            'Build Header Packet
            tPRHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONKEY
            ' The header carries the payload length in characters, so it is set once the payload
            ' text is final: IV abcd, key xyz123 and index 3 give abcd,xyz123,3, length 13.
            tPRHeaderPkt.lPayLoadLength = VB6Wrapper.Len(strPayLoad)
            tPRHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            tPRHeaderPkt.lAttempt = 1
            tPRHeaderPkt.lPktErrorCode = 0
            tPRHeaderPkt.strClientId = ""
            tPRHeaderPkt.strMerchantId = ""

            If (tPRHeaderPkt.BuildPacket(strHeaderPkt, bSmRequest) <> 0) Then
                m_lErrorCode = tPRHeaderPkt.lErrorCode
                m_strErrorMessage = tPRHeaderPkt.strErrorMessage
                Return SendSessionKey
            End If

            'Send to the PayRouter
            If (_session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONKEY, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SESSIONKEY, strHeaderPkt & strPayLoad, strRawResponse, strResponse, bSmRequest, Nothing) <> 0) Then
                ' The request is header text followed directly by the payload; a transport failure
                ' copies the session's error.
                m_lErrorCode = _session.lErrorCode
                m_strErrorMessage = _session.strErrorMessage
                Exit Function
            End If

            'Breakout the packet received
            If (tPRHeaderPkt.BreakOutPacket(strRawResponse) <> 0) Then
                ' The reply header is parsed into tPRHeaderPkt, so lPacketType and lPktErrorCode
                ' below describe the reply, not the request.
                m_lErrorCode = tPRHeaderPkt.lErrorCode
                m_strErrorMessage = tPRHeaderPkt.strErrorMessage
                Return SendSessionKey
            End If

            'What Type is it
            Select Case tPRHeaderPkt.lPacketType
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                    'Breakout message from payload
                    If (_session.BreakoutErrorMessage(strResponse, m_strErrorMessage) <> 0) Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        ' The code comes from the reply header only when the message was
                        ' extracted; either way FilterPayRouterError may then replace both, and
                        ' the result stays 1.
                        m_lErrorCode = tPRHeaderPkt.lPktErrorCode
                    End If

                    'Is this to be filtered for the client?
                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONKEY
                    ' Leading and trailing spaces are ignored, so " A " is accepted; any other
                    ' payload, including an empty one, is a rejection.
                    If VB6Wrapper.Trim(strResponse) = SESSKEY_ACCEPTED Then
                        SendSessionKey = 0
                    Else
                        m_strErrorMessage = "Session key rejected by PayRouter"
                        m_lErrorCode = ERRNO_PRSESSION_REJECTEDKEY
                    End If

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                Case Else
                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

            End Select

        Catch eExcept As System.Exception
            ' Any exception returns 1 with its message appended to a fixed prefix.
            m_strErrorMessage = "TPRClientSessionKey.SendSessionKey() Failed - " & eExcept.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

End Class
