''' <summary>
''' Asks PayRouter for a terminal instruction and keeps the instruction type from the reply.
''' GetTerminalInstruction validates the session and sends a header-only request. It parses the
''' reply header with the same TPRHeaderPkt it built, then dispatches on the reply's packet type.
''' Only a terminal-instruction reply that TPRPayLoadPacket parses yields 0 and updates
''' TerminalInstructionTrigger. Every other outcome returns 1 and leaves a code and message in the
''' error properties; these are also logged unless an exception was caught.
''' </summary>
Public Class PRClientTerminalInstruction
  Private m_strErrorMessage As String = ""
  Private m_lErrorCode As Integer

  Private _session As PRClientSession
  Private _terminalInstructionTrigger As String = ""

  ''' <summary>
  ''' Stores the session through the Session property; GetTerminalInstruction reads the field again
  ''' on each call.
  ''' </summary>
  Public Sub New(ByVal session As PRClientSession)
    Me.Session = session
  End Sub


  Public Function GetTerminalInstruction() As Integer

    Dim lFuncResult As Integer
    Dim sHeaderPkt As String = ""
    Dim sPayLoadPkt As String = ""
    Dim sPacket As String = ""
    Dim sResponsePkt As String = ""
    Dim oTxInfo As New PRClientTransInfo()

    Try

      lFuncResult = 1

      Dim header As New TPRHeaderPkt(_session)
      Dim payLoadPacket As New TPRPayLoadPacket(_session)

      ' Guards run in order: the session exists, the client is logged in, the connection is
      ' intact, and the client is not offline.
      If (_session Is Nothing) Then
        m_strErrorMessage = "Communications object not created. Must start client"
        m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

      ElseIf Not _session.IsClientLoggedIn Then
        m_strErrorMessage = "Client not currently logged into PayRouter"
        m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

        ' Check connection still intact
      ElseIf (_session.IsConnectionIntact("") <> 0) Then
        m_strErrorMessage = _session.strErrorMessage
        m_lErrorCode = _session.lErrorCode

      ElseIf _session.InOfflineMode Then
        m_strErrorMessage = "Offline mode not supported for this request type"
        m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED  ' Offline mode not supported for this request type

      Else
        ' Build the packet to send to PayRouter
        '--------------------------------------------------------------
        header.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINALINSTRUCTION
        ' The request carries no payload, so the length is 0 and sPayLoadPkt stays empty when it
        ' is concatenated into the send below.
        header.lPayLoadLength = 0
        header.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
        header.lAttempt = 1
        header.lPktErrorCode = 0
        ' The client and merchant IDs come from the session's current login, not from caller
        ' arguments.
        header.strClientId = _session.GetCurrentClientID
        header.strMerchantId = _session.GetCurrentMerchantID

        sResponsePkt = ""
        header.BuildPacket(sHeaderPkt, False)
        ' Send request and wait for the response
        '----------------------------------------
        If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINALINSTRUCTION, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TERMINALINSTRUCTION, sHeaderPkt & sPayLoadPkt, sPacket, sResponsePkt, False, Nothing) <> 0 Then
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

            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINALINSTRUCTION

              If payLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPYLDPKT_PT_TERMINALINSTRUCTION, oTxInfo, sResponsePkt, Nothing) <> 0 Then
                m_strErrorMessage = payLoadPacket.strErrorMessage
                m_lErrorCode = payLoadPacket.lErrorCode
              Else
                ' The trigger is only written on success, so a failed call leaves the previous
                ' value readable.
                _terminalInstructionTrigger = oTxInfo.TerminalInstructionType

                lFuncResult = 0
              End If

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
      m_strErrorMessage = "PRClientReceiptInfo.ReceiptInfo() Failed - " & ex.Message
      m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
      lFuncResult = 1
    End Try

    Return lFuncResult

  End Function


  Property strErrorMessage() As String
    Get
      ' The getter returns the message after Common.ObscureData.ObscureNumericStrings has
      ' processed it. The setter and the internal log use the raw text, so a read may differ from
      ' what was stored.
      Return Common.ObscureData.ObscureNumericStrings(m_strErrorMessage, 13, 6, 4)
    End Get
    Set(ByVal Value As String)
      m_strErrorMessage = Value
    End Set
  End Property

  Property lErrorCode() As Integer
    Get
      Return m_lErrorCode
    End Get
    Set(ByVal Value As Integer)
      m_lErrorCode = Value
    End Set
  End Property

  Public Property Session As PRClientSession
    Get
      Return _session
    End Get
    Set(ByVal value As PRClientSession)
      _session = value
    End Set
  End Property

  Public ReadOnly Property TerminalInstructionTrigger As String
    Get
      Return _terminalInstructionTrigger
    End Get

  End Property
End Class
