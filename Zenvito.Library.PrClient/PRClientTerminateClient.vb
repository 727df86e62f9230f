' Asks PayRouter to end the session of a given client ID and records how the server answered.
' TerminateClient validates the session and hashes the supplied password with SHA-1. It then sends
' a session-end request whose header carries the caller's merchant and client IDs, and dispatches
' on the reply packet type. A session-end reply goes to BreakOutPayLoad, which fills the response
' type and host name exposed through the properties. Results are 0 for success and 1 for failure,
' with the cause in strErrorMessage and lErrorCode.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Public Class PRClientTerminateClient

  '----------------------------------------------------------
  '                     MODULE CONSTANTS
  '----------------------------------------------------------

  Private Const RT_SUCCEEDED = "A"
  Private Const RT_FAILED = "D"
  Private Const RT_OTHERPAYROUTER = "O"

  ''' <summary>
  ''' These are the zero-based positions of the response type and the host name within the
  ''' comma-separated session-end payload.
  ''' </summary>
  Private Const FLDID_RSP_RSPTYPE As Short = 0
  Private Const FLDID_RSP_HOSTNAME As Short = 1
  Private Const FLDCNT_PAYLOAD As Short = 2

  '----------------------------------------------------------
  '                    MODULE DATA TYPES
  '----------------------------------------------------------

  Public Enum PRTERMINATECLIENT_RESPONSETYPE
    PRTERMINATECLIENT_RT_SUCCEEDED = 0
    PRTERMINATECLIENT_RT_FAILED = 1
    PRTERMINATECLIENT_RT_OTHERPAYROUTER = 2
  End Enum

  '----------------------------------------------------------
  '                    MODULE VARIABLES
  '----------------------------------------------------------

  Private m_lResponseType As PRTERMINATECLIENT_RESPONSETYPE
  ''' <summary>
  ''' Only BreakOutPayLoad sets this. It and m_lResponseType keep their earlier values when a later
  ''' call stops before the payload is parsed.
  ''' </summary>
  Private m_strPayRouterHostName As String = ""

  Private m_strErrorMessage As String = ""
  Private m_lErrorCode As Integer
  Private _session As PRClientSession

  '----------------------------------------------------------
  '                           CODE
  '----------------------------------------------------------

  Function TerminateClient(ByVal strMerchantID As String, _
                           ByVal strClientID As String, _
                           ByVal strPassword As String, _
                           ByVal strClientIDToLogout As String) As Integer


    Dim lFuncResult As Integer
    Dim sHeaderPkt As String = ""
    Dim sPayLoadPkt As String = ""
    Dim sPacket As String = ""
    Dim sResponsePkt As String = ""
    Dim strPassWordHash As String = ""

    Try

      lFuncResult = 1

      Dim header As New TPRHeaderPkt(_session)
      Dim hashGenerator As New Hash

      ' Guards run in order: session exists, client logged in, then the auto-response shortcut,
      ' then connection intact and not offline. The shortcut therefore applies even when the
      ' connection is broken.
      If (_session Is Nothing) Then
        m_strErrorMessage = "Communications object not created. Must start client"
        m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

      ElseIf Not _session.IsClientLoggedIn Then
        m_strErrorMessage = "Client not currently logged into PayRouter"
        m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

      ElseIf (_session.AutoResponseEndSession) Then
        ' When the session answers end-session itself, the call returns 0 without hashing or
        ' sending anything, and the response type and host name are left unchanged.
        lFuncResult = 0

      ElseIf (_session.IsConnectionIntact("") <> 0) Then
        m_strErrorMessage = _session.strErrorMessage
        m_lErrorCode = _session.lErrorCode

      ElseIf _session.InOfflineMode Then
        m_strErrorMessage = "Offline mode not supported for this request type"
        m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED  ' Offline mode not supported for this request type

        ' Generate the hash for the password
        '-----------------------------------
      ElseIf (hashGenerator.GenerateHash(Hash.HashType.HashSHA1, strPassword, strPassWordHash) <> 0) Then
        ' A hash failure reports the hash generator's message but this class's own error code.
        m_strErrorMessage = hashGenerator.ErrorInformation.ErrorMessage
        m_lErrorCode = ERRNO_PRLOGIN_PASSWORDHASH  ' Could not hash

      Else
        ' Build the payload for the end session request

        sPayLoadPkt = strPassWordHash & "," & _
                     strClientIDToLogout

        ' Build the packet to send to PayRouter
        '--------------------------------------------------------------
        header.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONEND
        ' The payload is the password hash and the client ID to log out, joined by a comma. For
        ' example, hash h and client T2 give "h,T2", and that length goes into the header.
        header.lPayLoadLength = VB6Wrapper.Len(sPayLoadPkt)
        header.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
        header.lAttempt = 1
        header.lPktErrorCode = 0
        ' The header uses the IDs passed in, not the session's current client and merchant IDs as
        ' the other request classes do.
        header.strClientId = strClientID
        header.strMerchantId = strMerchantID

        If header.BuildPacket(sHeaderPkt, False) <> 0 Then
          m_strErrorMessage = header.strErrorMessage
          m_lErrorCode = header.lErrorCode

          ' Send request and wait for the response
          '----------------------------------------
        ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONEND, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_ENDSESSION, sHeaderPkt & sPayLoadPkt, sPacket, sResponsePkt, False, Nothing) <> 0 Then
          m_strErrorMessage = _session.strErrorMessage
          m_lErrorCode = _session.lErrorCode

          ' Break out the response packet
          '------------------------------
        ElseIf header.BreakOutPacket(sPacket) <> 0 Then
          m_strErrorMessage = header.strErrorMessage
          m_lErrorCode = header.lErrorCode

        Else
          Select Case header.lPacketType
            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR   ' PayRouter error response
              ' Trace the error
              '----------------
              If _session.BreakoutErrorMessage(sResponsePkt, m_strErrorMessage) <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
              Else
                m_lErrorCode = header.lPktErrorCode
              End If
              _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
              m_strErrorMessage = "Connection to PayRouter closed"
              m_lErrorCode = ERRNO_GENERAL_TERMINATE

            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SESSIONEND
              ' Only a session-end reply can reach success, and its result is whatever
              ' BreakOutPayLoad returns.
              lFuncResult = BreakOutPayLoad(sResponsePkt)

            Case Else
              m_strErrorMessage = "Got unexpected packet from PayRouter"
              m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

          End Select
        End If
      End If

      If lFuncResult = 1 Then
        ' Failures are logged here; exceptions caught below are recorded but not logged.
        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
      End If

    Catch ex As Exception
      m_strErrorMessage = "PRClientTerminateClient.TerminateClient() Failed - " & ex.Message
      m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
      lFuncResult = 1
    End Try

    Return lFuncResult

  End Function

  ''' <summary>
  ''' Splits the reply payload as a CSV record, stores the host name, then maps the response-type
  ''' code. It returns 0 only for a recognised code, and each early Exit Try leaves lFuncResult at
  ''' 1.
  ''' </summary>
  Private Function BreakOutPayLoad(ByVal strPayLoad As String) As Integer

    Dim lFuncResult As Integer
    Dim asFields(0) As String
    Dim nFldCnt As Short

    Try

      lFuncResult = 1

      Dim csv As New CSVRecord()

      If csv.BreakOutFields(asFields, nFldCnt, strPayLoad) <> 0 Then
        m_strErrorMessage = "Error breaking out PayRouter End Session Payload Packet - " & strPayLoad
        m_lErrorCode = ERRNO_PRTERMCLIENT_BREAKOUTPACKET
        Exit Try
      End If

      ' At least two fields are required: the response type and the host name. A reply of just "A"
      ' fails with 30076.
      If nFldCnt < 2 Then
        'Else the response type field is missing
        m_strErrorMessage = "Too few fields in PayRouter End Session Payload Packet"
        m_lErrorCode = ERRNO_PRTERMCLIENT_INVALIDNOFIELDS
        Exit Try
      End If

      lFuncResult = 0
      ' The host name is stored before the type is checked, so an unknown code still updates
      ' strPayRouterHostName. For example, "O,hostB" gives host hostB, type
      ' PRTERMINATECLIENT_RT_OTHERPAYROUTER and result 0; "X,hostB" gives host hostB and result 1.
      m_strPayRouterHostName = asFields(FLDID_RSP_HOSTNAME)
      ' A "D" code still returns 0, because a refused logout is a valid reply. Callers must read
      ' lResponseType to tell it apart from success.
      Select Case asFields(FLDID_RSP_RSPTYPE)
        Case RT_SUCCEEDED
          m_lResponseType = PRTERMINATECLIENT_RESPONSETYPE.PRTERMINATECLIENT_RT_SUCCEEDED
        Case RT_FAILED
          m_lResponseType = PRTERMINATECLIENT_RESPONSETYPE.PRTERMINATECLIENT_RT_FAILED
        Case RT_OTHERPAYROUTER
          m_lResponseType = PRTERMINATECLIENT_RESPONSETYPE.PRTERMINATECLIENT_RT_OTHERPAYROUTER
        Case Else
          lFuncResult = 1
          m_strErrorMessage = "Unknown PayRouter End Session Response Type"
          m_lErrorCode = ERRNO_PRTERMCLIENT_UNKNOWNTERMCLIENTRESPCODE

      End Select

    Catch ex As Exception
      m_strErrorMessage = "PRClientTerminateClient.BreakOutPayload() Failed - " & ex.Message
      m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
      lFuncResult = 1
    End Try

    Return lFuncResult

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

  Public ReadOnly Property strPayRouterHostName() As String
    Get
      Return m_strPayRouterHostName
    End Get

  End Property

  Public ReadOnly Property lResponseType() As PRTERMINATECLIENT_RESPONSETYPE
    Get
      Return m_lResponseType
    End Get

  End Property

  ''' <summary>
  ''' This must be assigned before TerminateClient, because the header packet is constructed from
  ''' this field.
  ''' </summary>
  Public Property Session As PrClient.PRClientSession
    Get
      Return _session
    End Get
    Set(ByVal value As PrClient.PRClientSession)
      _session = value
    End Set
  End Property

End Class
