' Sends a start request for PayRouter over an already open client session and turns the one-letter
' reply into a response type. StartPayRouter first checks the session. It then has
' GenerateSessionKeyAndIv make a fresh AES key and IV, packs them with the credentials into a CSV
' payload behind a request header, and sends both through SendAndReceive. The reply header's
' packet type picks the path: error and terminate replies fill the error fields, and a matching
' start reply goes to BreakOutPayLoad. The Session property must be set before the call, and
' results are read afterwards through lResponseType, strErrorMessage and lErrorCode, which all
' three methods write to.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Encryption

Public Class PRClientStartPayRouter
    ''' <summary>
    ''' Outcomes PayRouter reports in a reply that was read. BreakOutPayLoad maps each one from a
    ''' single RT_* letter below, and a return of 0 can carry any of them, not just success.
    ''' </summary>
    Public Enum PRSTARTPAYROUTER_RESPONSETYPE
        PRSTARTPAYROUTER_RT_SUCCEEDED
        PRSTARTPAYROUTER_RT_DBCONNECTIONFAILED
        PRSTARTPAYROUTER_RT_PASSWORDEXPIRED
        PRSTARTPAYROUTER_RT_ALREADYLOGGEDIN
    End Enum

    ''' <summary>
    ''' Holds its default, the first member SUCCEEDED, until a reply is read, so lResponseType has
    ''' meaning only after StartPayRouter returned 0.
    ''' </summary>
    Private m_lResponseType As PRSTARTPAYROUTER_RESPONSETYPE 'property
    ''' <summary>
    ''' Error message and code are set on failure paths by all three methods and are not cleared
    ''' when a call succeeds, so read them only after a return of 1.
    ''' </summary>
    Private m_strErrorMessage As String = "" 'property
    Private m_lErrorCode As Integer 'property

    ''' <summary>
    ''' Reply letters that BreakOutPayLoad matches after commas and outer spaces are stripped.
    ''' </summary>
    Private Const RT_SUCCEEDED As String = "A"
    Private Const RT_DBCONNCETIONFAILED As String = "D"
    Private Const RT_PASSWORDEXPIRED As String = "P"
    Private Const RT_ALREADYLOGGEDIN As String = "M"


    Private _session As PRClientSession
    Private Const FLDID_RSP_RSPTYPE As Short = 0
    Private Const FLDCNT_PAYLOAD As Short = 1

    ''' <summary>
    ''' Asks PayRouter to start, over the started session (no login: PayRouter has no database
    ''' yet). The payload is merchant, client and password of the client asking, the database user
    ''' and password, the pass phrase, and a fresh session key and IV. Returns 0 when the reply was
    ''' read into lResponseType, else 1 with the reason in strErrorMessage and lErrorCode. oParms is
    ''' not read: the session's own parameters choose the key size.
    ''' </summary>
    Public Function StartPayRouter(ByVal oParms As PRClientParms, ByVal strMerchantID As String, ByVal strClientID As String, ByVal strPassword As String, ByVal strDbUserID As String, ByVal strDbPassword As String, ByVal strPassPhrase As String) As Integer
        Dim strSessionKey As String = "", strIV As String = "", strPayLoad As String = ""
        Dim strHeader As String = "", strReplyHeader As String = "", strReplyPayLoad As String = ""
        Try
            ' Assume failure. Only the START PAYROUTER reply branch can set 0, so every other path
            ' ends with 1 and is logged below.
            StartPayRouter = 1
            Dim oHeader As New TPRHeaderPkt(_session)

            ' Guards run in order and stop at the first hit: no session, a broken connection,
            ' offline mode, then key generation. A key or IV failure leaves the helper's own
            ' message and code and skips the send.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.InOfflineMode() Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
            ElseIf GenerateSessionKeyAndIv(strSessionKey, strIV) = 0 Then
                ' Field order is the order the server reads: merchant, client, password, database
                ' user and password, pass phrase, then the new session key and IV.
                Dim astrFields() As String = {strMerchantID, strClientID, strPassword, strDbUserID, strDbPassword, strPassPhrase, strSessionKey, strIV}
                Call New CSVRecord().BuildPacket(astrFields, astrFields.Length, strPayLoad)

                oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTPAYROUTER
                ' Payload length is taken from the finished CSV text, so the payload must be built
                ' before the header; header text and payload are then sent as one string.
                oHeader.lPayLoadLength = Len(strPayLoad)
                oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                oHeader.lAttempt = 1
                oHeader.lPktErrorCode = 0
                oHeader.strClientId = strClientID
                oHeader.strMerchantId = strMerchantID

                ' Header build, send and reply parse each end the chain on a nonzero result and
                ' copy that object's error fields.
                If oHeader.BuildPacket(strHeader, False) <> 0 Then
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorCode = oHeader.lErrorCode
                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTPAYROUTER, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_STARTPAYROUTER,
                                               strHeader & strPayLoad, strReplyHeader, strReplyPayLoad, False, Nothing) <> 0 Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode
                ElseIf oHeader.BreakOutPacket(strReplyHeader) <> 0 Then
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorCode = oHeader.lErrorCode
                Else
                    ' The reply header was parsed into the same object, so lPacketType now holds
                    ' the reply's type, not the request's.
                    Select Case oHeader.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            ' On an error reply the message comes from the payload and the code
                            ' from the header. If the payload can't be parsed, the session's own
                            ' error is used instead.
                            If _session.BreakoutErrorMessage(strReplyPayLoad, m_strErrorMessage) <> 0 Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                m_lErrorCode = oHeader.lPktErrorCode
                            End If
                            ' Code and message are passed as both inputs and outputs, so the
                            ' session may replace them in place before they are logged.
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTPAYROUTER
                            ' BreakOutPayLoad's result becomes the call's result, which makes this
                            ' the one branch that can return 0.
                            StartPayRouter = BreakOutPayLoad(strReplyPayLoad)
                        Case Else
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            ' Only failures are logged here. The Catch path below sets its error but writes no log
            ' line.
            If StartPayRouter = 1 Then TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        Catch excep As Exception
            m_strErrorMessage = "PRClientStartPayRouter.StartPayRouter() Failed - " & excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            StartPayRouter = 1
        End Try
    End Function
    Private Function BreakOutPayLoad(ByVal strPayLoad As String) As Integer
        Try
            Const FUNCTION_RETURN_FAILED As Integer = 1
            Const FUNCTION_RETURN_SUCCESS As Integer = 0

            BreakOutPayLoad = FUNCTION_RETURN_FAILED
            ' All commas are removed, not only a trailing one. A reply of "A," becomes "A" and
            ' maps to SUCCEEDED, while "A,X" becomes "AX" and falls to Case Else.
            strPayLoad = Trim(Replace(strPayLoad, ",", ""))

            If Len(strPayLoad) = 0 Then
                m_strErrorMessage = "Invalid PayRouter Initialisation Response Payload"
                m_lErrorCode = ERRNO_PRSTARTPAYROUTER_INVALIDPAYLOAD
                Exit Function
            End If
            ' Set to 0 before the letter is matched, and only an unknown letter turns it back to
            ' 1. So DB connection failed, password expired and already logged in all return 0.
            BreakOutPayLoad = FUNCTION_RETURN_SUCCESS

            Select Case strPayLoad
                Case RT_SUCCEEDED
                    m_lResponseType = PRSTARTPAYROUTER_RESPONSETYPE.PRSTARTPAYROUTER_RT_SUCCEEDED
                Case RT_DBCONNCETIONFAILED
                    m_lResponseType = PRSTARTPAYROUTER_RESPONSETYPE.PRSTARTPAYROUTER_RT_DBCONNECTIONFAILED
                Case RT_PASSWORDEXPIRED
                    m_lResponseType = PRSTARTPAYROUTER_RESPONSETYPE.PRSTARTPAYROUTER_RT_PASSWORDEXPIRED
                Case RT_ALREADYLOGGEDIN
                    m_lResponseType = PRSTARTPAYROUTER_RESPONSETYPE.PRSTARTPAYROUTER_RT_ALREADYLOGGEDIN
                Case Else
                    ' lResponseType keeps whatever it held before this call.
                    BreakOutPayLoad = FUNCTION_RETURN_FAILED
            End Select

        Catch excep As Exception
            m_strErrorMessage = "PRClientStartPayRouter.StartPayRouter() Failed - " & excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPayLoad = 1
        End Try
    End Function

    Private Function GenerateSessionKeyAndIv(ByRef strSessionKey As String, ByRef strIV As String) As Integer
        Try
            Dim aesCpt As New Aes
            GenerateSessionKeyAndIv = 1

            ' Key size comes from the session's parameters: 0 is passed for EC_LEVEL2 and 1 for
            ' any other encryption type. The ByRef strings receive the generated values.
            If aesCpt.GenerateKey(IIf(_session.Parameters.lEncryptionType = PRClientParms.PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL2, 0, 1), strSessionKey) <> 0 Then
                m_strErrorMessage = aesCpt.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRSESSION_GENSESSIONKEY
                Exit Function
            End If

            ' The IV is made only after the key succeeds, and each step has its own error code so
            ' the caller can tell which one failed.
            If aesCpt.GenerateInitialisationVector(strIV) <> 0 Then
                m_strErrorMessage = aesCpt.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_PRSESSION_GENSESSIONIV
                Exit Function
            End If
            GenerateSessionKeyAndIv = 0

        Catch excep As Exception
            m_strErrorMessage = "PRClientStartPayRouter.GenerateSessionKeyAndIv() Failed - " + excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GenerateSessionKeyAndIv = 1
            Exit Function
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

    Public ReadOnly Property lResponseType() As PRSTARTPAYROUTER_RESPONSETYPE
        Get
            lResponseType = m_lResponseType
        End Get
    End Property

    ''' <summary>
    ''' Must be set before StartPayRouter. Nothing gives the "must start client" error without any
    ''' send.
    ''' </summary>
    Public Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property
End Class
