' Sends a password-change request for one client to PayRouter over a PRClientSession and turns the
' reply into a PRPASSUPDATE_RETURNCODE. The caller must assign Session before calling. Both
' UpdatePassword overloads then follow the same steps: run the session checks, fill a
' TPRHeaderPkt, append a payload of the new and current passwords, send with SendAndReceive, parse
' the reply header and branch on its packet type. Failures are stored in m_strErrorMessage and
' m_lErrorCode, which strErrorMessage and lErrorCode expose, and are logged through TPRClientLog
' whenever the result is still RC_ERROR. The SecureString overload differs only in first copying
' both passwords into plain strings.
Imports System.Runtime.InteropServices

Public Class PRClientPasswordUpdate
    ''' <summary>
    ''' Result of UpdatePassword. RC_ERROR is 0, so a function result that no branch assigns reads
    ''' as an error.
    ''' </summary>
    Enum PRPASSUPDATE_RETURNCODE
        PRPASSUPDATE_RC_ERROR = 0
        PRPASSUPDATE_RC_ACCEPTED = 1
        PRPASSUPDATE_RC_REJECTSAMEASOLD = 2
        PRPASSUPDATE_RC_CURRENTPASSINVALID = 3
        ' Aliases of 028
        PRPASSUPDATE_SUCCESS = PRPASSUPDATE_RC_ACCEPTED
        ''' <summary>
        ''' Each alias takes the value of an RC_ member, so the two names compare equal; for
        ''' example, PRPASSUPDATE_SUCCESS and PRPASSUPDATE_RC_ACCEPTED are both 1.
        ''' </summary>
        PRPASSUPDATE_FAILED = PRPASSUPDATE_RC_ERROR
        PRPASSUPDATE_OLDPASSWORDINCORRECT = PRPASSUPDATE_RC_CURRENTPASSINVALID
        PRPASSUPDATE_FAILED_ALREADYUSED_OR_SIMILAR = PRPASSUPDATE_RC_REJECTSAMEASOLD
    End Enum

    ''' <summary>
    ''' Message from the last failure. It is written only on failure paths and never cleared, so it
    ''' means something only after a call returns RC_ERROR.
    ''' </summary>
    Dim m_strErrorMessage As String
    ''' <summary>
    ''' Code from the last failure. It stays 0 until the first failure because New does not set it.
    ''' </summary>
    Dim m_lErrorCode As Integer

    ''' <summary>
    ''' One-letter codes the server returns in a PASSWORD reply payload. They are compared after
    ''' Trim, so surrounding spaces do not matter.
    ''' </summary>
    Const RESP_ACCEPTED As String = "A"
    Const RESP_REJECTSAMEASOLD As String = "R"
    Const RESP_CURRENTPASSINVALID As String = "D"

    ''' <summary>
    ''' Must be assigned through Session before UpdatePassword is called. While it is Nothing, every
    ''' call returns RC_ERROR with ERRNO_GENERAL_COMMSOBJNOTCREATED.
    ''' </summary>
    Private _session As PRClientSession

    Public Sub New()
        m_strErrorMessage = ""
    End Sub

    'Request a change in Payrouter Password
    '
    'Password change is used to implement a change in the password for a single client.
    '
    Public Function UpdatePassword(ByVal strMerchantID As String, ByVal strClientID As String, ByVal strCurrentSecPass As System.Security.SecureString, ByVal strNewSecPass As System.Security.SecureString) As PRPASSUPDATE_RETURNCODE
        ' RC_REJECTSAMEASOLD and RC_CURRENTPASSINVALID come only from a server PASSWORD reply, and
        ' RC_ACCEPTED comes from that reply or from the session's auto-response. Every other path
        ' returns RC_ERROR with the reason left in strErrorMessage and lErrorCode.
        Dim strPacket As String = ""
        Dim strPasswordRequest As String = ""
        Dim strResponse As String = ""
        Dim strPayLoad As String = ""
        Dim strCurPass As String = ""
        Try
            ' Starting at RC_ERROR means the branches below only set the result on a definite
            ' answer, and anything else falls through as an error.
            UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ERROR

            Dim clsPRHdrPkt As New TPRHeaderPkt(_session)

            ' The null check must come first because every later branch calls _session. The
            ' remaining checks run in order and stop at the first that applies: a True from
            ' IsConnectionIntact counts as a failure and copies the session's error fields, then
            ' the auto-response is tried, then offline mode is rejected.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsConnectionIntact("") Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.AutoResponseChangePassword() Then
                UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ACCEPTED
            ElseIf _session.InOfflineMode() Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
            Else
                ' Convert SecureString current password into a zero indexed character array 
                Dim length As Integer = strCurrentSecPass.Length
                ' Dim takes an upper bound, so length - 1 gives exactly length characters. An
                ' empty SecureString gives an empty array, and Copy then moves nothing.
                Dim buffer(length - 1) As Char
                ' The BSTR is unmanaged memory holding the plain characters. ZeroFreeBSTR
                ' overwrites and releases it once the characters have been copied into buffer.
                Dim bstrPass As IntPtr = Marshal.SecureStringToBSTR(strCurrentSecPass)
                Marshal.Copy(bstrPass, buffer, 0, length)
                Marshal.ZeroFreeBSTR(bstrPass)

                strCurPass = New String(buffer)

                ' Convert SecureString  new password into a zero indexed character array 
                length = strNewSecPass.Length
                ' declare array
                ReDim buffer(length - 1)
                ' buffer has just been re-dimensioned to the new password's length, so
                ' Marshal.Copy fills it exactly, as it did for the current password.
                bstrPass = Marshal.SecureStringToBSTR(strNewSecPass)
                Marshal.Copy(bstrPass, buffer, 0, length)
                Marshal.ZeroFreeBSTR(bstrPass)

                ' The payload is the new password, then a comma, then the current password. For
                ' example, new "abc" and current "xyz" give "abc,xyz", whose length of 7 goes into
                ' the header.
                strPasswordRequest = New String(buffer) + "," + strCurPass

                clsPRHdrPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD
                ' The header records the payload length in characters. It must be taken from the
                ' exact string that is appended after the header when sending.
                clsPRHdrPkt.lPayLoadLength = Len(strPasswordRequest)
                clsPRHdrPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                ' A fresh request is marked as the first attempt and carries no packet error code.
                clsPRHdrPkt.lAttempt = 1
                clsPRHdrPkt.lPktErrorCode = 0
                clsPRHdrPkt.strClientId = strClientID
                clsPRHdrPkt.strMerchantId = strMerchantID

                ' A True return from BuildPacket, SendAndReceive or BreakOutPacket counts as
                ' failure, and each failure takes the error fields of the object that failed. The
                ' reply's packet type is examined only when all three return False.
                If clsPRHdrPkt.BuildPacket(strPacket, False) Then
                    m_strErrorMessage = clsPRHdrPkt.strErrorMessage
                    m_lErrorCode = clsPRHdrPkt.lErrorCode
                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CHANGEPASSWORD, strPacket & strPasswordRequest, strResponse, strPayLoad, False, Nothing) Then
                    ' A send failure is reported with the session's error fields.
                    m_strErrorMessage = _session.strErrorMessage

                    m_lErrorCode = _session.lErrorCode
                ElseIf clsPRHdrPkt.BreakOutPacket(strResponse) Then
                    'Analyse the response packet
                    m_strErrorMessage = clsPRHdrPkt.strErrorMessage
                    m_lErrorCode = clsPRHdrPkt.lErrorCode
                Else
                    ' lPacketType now holds the reply's type as set by BreakOutPacket. It replaces
                    ' the PASSWORD type that was set for the request.
                    Select Case clsPRHdrPkt.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            ' On True, the session's error fields are used. On False, the code
                            ' comes from the reply header and the message is whatever the call
                            ' left in m_strErrorMessage.
                            If _session.BreakoutErrorMessage(strPayLoad, m_strErrorMessage) Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                m_lErrorCode = clsPRHdrPkt.lPktErrorCode
                            End If

                            ' Code and message are passed as both inputs and outputs, so
                            ' FilterPayRouterError may rewrite the pair in place.
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD
                            ' check response values
                            Select Case Trim(strPayLoad)
                                ' For example, a payload of " R " trims to "R" and gives
                                ' RC_REJECTSAMEASOLD. Any other text, including an empty payload,
                                ' keeps RC_ERROR and sets ERRNO_PRPASSWORD_UNKNOWNPASSRESPCODE.
                                Case RESP_ACCEPTED
                                    UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ACCEPTED
                                Case RESP_REJECTSAMEASOLD
                                    UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_REJECTSAMEASOLD
                                Case RESP_CURRENTPASSINVALID
                                    UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_CURRENTPASSINVALID
                                Case Else
                                    m_strErrorMessage = "Unknown Password response code value in password response payload packet"
                                    m_lErrorCode = ERRNO_PRPASSWORD_UNKNOWNPASSRESPCODE
                            End Select

                        Case Else
                            'Message return is not acceptable for other call
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            ' Only results still at RC_ERROR are logged. Server rejections such as
            ' RC_CURRENTPASSINVALID are returned without logging and without touching the error
            ' fields.
            If UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ERROR Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch e As Exception
            ' Exceptions are not rethrown. They become RC_ERROR with the exception text appended,
            ' and this path writes nothing to the log.
            m_strErrorMessage = "PRClientPassword.UpdatePassword() Failed - " + e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ERROR
        End Try

    End Function

    'Request a change in Payrouter Password
    '
    'Password change is used to implement a change in the password for a single client.
    '
    Public Function UpdatePassword(ByVal strMerchantID As String, ByVal strClientID As String, ByVal strCurrentPass As String, ByVal strNewPass As String) As PRPASSUPDATE_RETURNCODE
        ' Follows the same steps as the SecureString overload but takes the passwords directly as
        ' strings. The two bodies are otherwise identical, so their results match only while both
        ' are edited together.
        Dim strPacket As String = ""
        Dim strPasswordRequest As String = ""
        Dim strResponse As String = ""
        Dim strPayLoad As String = ""

        Try
            UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ERROR

            Dim clsPRHdrPkt As New TPRHeaderPkt(_session)

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsConnectionIntact("") Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.AutoResponseChangePassword() Then
                UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ACCEPTED
            ElseIf _session.InOfflineMode() Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
            Else
                ' Same order as the other overload: new password first, then a comma, then the
                ' current password.
                strPasswordRequest = strNewPass + "," + strCurrentPass

                clsPRHdrPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD
                clsPRHdrPkt.lPayLoadLength = Len(strPasswordRequest)
                clsPRHdrPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                clsPRHdrPkt.lAttempt = 1
                clsPRHdrPkt.lPktErrorCode = 0
                clsPRHdrPkt.strClientId = strClientID
                clsPRHdrPkt.strMerchantId = strMerchantID

                If clsPRHdrPkt.BuildPacket(strPacket, False) Then
                    m_strErrorMessage = clsPRHdrPkt.strErrorMessage
                    m_lErrorCode = clsPRHdrPkt.lErrorCode
                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CHANGEPASSWORD, strPacket & strPasswordRequest, strResponse, strPayLoad, False, Nothing) Then
                    m_strErrorMessage = _session.strErrorMessage

                    m_lErrorCode = _session.lErrorCode
                ElseIf clsPRHdrPkt.BreakOutPacket(strResponse) Then
                    'Analyse the response packet
                    m_strErrorMessage = clsPRHdrPkt.strErrorMessage
                    m_lErrorCode = clsPRHdrPkt.lErrorCode
                Else
                    Select Case clsPRHdrPkt.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            If _session.BreakoutErrorMessage(strPayLoad, m_strErrorMessage) Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                m_lErrorCode = clsPRHdrPkt.lPktErrorCode
                            End If

                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD
                            ' check response values
                            Select Case Trim(strPayLoad)
                                Case RESP_ACCEPTED
                                    UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ACCEPTED
                                Case RESP_REJECTSAMEASOLD
                                    UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_REJECTSAMEASOLD
                                Case RESP_CURRENTPASSINVALID
                                    UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_CURRENTPASSINVALID
                                Case Else
                                    m_strErrorMessage = "Unknown Password response code value in password response payload packet"
                                    m_lErrorCode = ERRNO_PRPASSWORD_UNKNOWNPASSRESPCODE
                            End Select

                        Case Else
                            'Message return is not acceptable for other call
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            If UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ERROR Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch e As Exception
            m_strErrorMessage = "PRClientPassword.UpdatePassword() Failed - " + e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            UpdatePassword = PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_RC_ERROR
        End Try

    End Function


    ''' <summary>
    ''' Holds the message from the most recent failure, including trapped exceptions prefixed with
    ''' the method name. A later successful call does not reset it.
    ''' </summary>
    ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Holds the code from the most recent failure, or 0 if no call has failed yet.
    ''' </summary>
    ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Setting this to Nothing makes every later UpdatePassword call fail at the first check.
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
