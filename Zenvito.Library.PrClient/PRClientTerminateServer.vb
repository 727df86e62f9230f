''' <summary>
''' Sends PayRouter a terminate request asking for either a reboot or a session end, then inspects
''' the reply. TerminateServer validates the session and encodes the requested type as a
''' one-character payload. It builds the header from the session's current client and merchant IDs,
''' sends it, parses the reply header in place and dispatches on the reply packet type. Error,
''' terminate and any other reply types each store a code and message, which are logged and exposed
''' through strErrorMessage and lErrorCode.
''' </summary>
Public Class PRClientTerminateServer

  '----------------------------------------------------------
  '                     MODULE CONSTANTS
  '----------------------------------------------------------

  Private Const TT_REBOOT = "0"
  ''' <summary>
  ''' These are the payload texts for the two terminate types; TerminateServer picks one by
  ''' comparing its enum argument.
  ''' </summary>
  Private Const TT_SESSION = "1"

  '----------------------------------------------------------
  '                    MODULE DATA TYPES
  '----------------------------------------------------------

  Public Enum PRTERMINATESERVER_TERMINATETYPE
    ''' <summary>
    ''' The values mirror TT_REBOOT and TT_SESSION, but the payload is chosen by comparison, not by
    ''' converting the enum value.
    ''' </summary>
    PRTERMINATESERVER_TT_REBOOT = 0
    PRTERMINATESERVER_TT_SESSION = 1
  End Enum

  '----------------------------------------------------------
  '                    MODULE VARIABLES
  '----------------------------------------------------------

  Private m_strErrorMessage As String = ""
  Private m_lErrorCode As Integer

  Private _session As PRClientSession

  '----------------------------------------------------------
  '                           CODE
  '----------------------------------------------------------

  Function TerminateServer(ByVal lTerminateType As PRTERMINATESERVER_TERMINATETYPE) As Integer


    Dim lFuncResult As Integer
    Dim sHeaderPkt As String = ""
    Dim sPayLoadPkt As String = ""
    Dim sPacket As String = ""
    Dim sResponsePkt As String = ""

    Try

      lFuncResult = 1

      Dim header As New TPRHeaderPkt(_session)

      ' Guards run in order: session exists, connection intact, not offline. Unlike the
      ' terminal-instruction and terminate-client requests, no logged-in check is made here.
      If (_session Is Nothing) Then
        m_strErrorMessage = "Communications object not created. Must start client"
        m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

        ' Check connection still intact
      ElseIf (_session.IsConnectionIntact("") <> 0) Then
        m_strErrorMessage = _session.strErrorMessage
        m_lErrorCode = _session.lErrorCode

      ElseIf _session.InOfflineMode Then
        m_strErrorMessage = "Offline mode not supported for this request type"
        m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED  ' Offline mode not supported for this request type

      Else
        ' Build the payload for the terminate request
        '--------------------------------------------------
        sPayLoadPkt = VB6Wrapper.Iif(lTerminateType = PRTERMINATESERVER_TERMINATETYPE.PRTERMINATESERVER_TT_REBOOT, TT_REBOOT, TT_SESSION)

        ' Build the packet to send to PayRouter
        '--------------------------------------------------------------
        header.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
        ' VB6Wrapper.Iif gives TT_REBOOT for PRTERMINATESERVER_TT_REBOOT and TT_SESSION for
        ' anything else, including values outside the enum. The payload length is therefore 1
        ' either way.
        header.lPayLoadLength = VB6Wrapper.Len(sPayLoadPkt)
        header.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
        header.lAttempt = 1
        header.lPktErrorCode = 0
        header.strClientId = _session.GetCurrentClientID
        header.strMerchantId = _session.GetCurrentMerchantID

        If header.BuildPacket(sHeaderPkt, False) <> 0 Then
          m_strErrorMessage = header.strErrorMessage
          m_lErrorCode = header.lErrorCode

          ' Send request and wait for the response
          '----------------------------------------
        ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TERMINATE, sHeaderPkt & sPayLoadPkt, sPacket, sResponsePkt, False, Nothing) <> 0 Then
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
              ' A terminate packet in reply is reported as a closed connection with
              ' ERRNO_GENERAL_TERMINATE.
              m_strErrorMessage = "Connection to PayRouter closed"
              m_lErrorCode = ERRNO_GENERAL_TERMINATE

            Case Else
              m_strErrorMessage = "Got unexpected packet from PayRouter"
              m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

          End Select
        End If
      End If

      If lFuncResult = 1 Then
        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
      End If

    Catch ex As Exception
      ' Exceptions are recorded but not logged.
      m_strErrorMessage = "PRClientTerminaetServer.TerminateServer() Failed - " & ex.Message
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

  ''' <summary>
  ''' This must be assigned before TerminateServer, because the header is constructed from this
  ''' field.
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
