' Sends a remove-card request to PayRouter over the client session and reports whether PayRouter
' acknowledged it. RemoveCard checks that the session exists, is logged in and has an intact
' connection. It then has BuildPayload build a CSV payload from the session parameters, wraps the
' payload in a header packet, sends both with SendAndReceive and branches on the packet type of
' the reply. The call returns 0 only when the reply is a remove-card packet, and 1 otherwise. On
' failure the error code and message are kept for the strErrorMessage and lErrorCode properties.
' Session must be assigned before RemoveCard is called.
Imports Zenvito.Library.Common

Public Class PRClientRemoveCard

   ''' <summary>
   ''' These hold the error from the most recent failed RemoveCard call; a successful call leaves
   ''' them unchanged.
   ''' </summary>
   Private m_strErrorMessage As String = ""
   Private m_lErrorCode As Int32
   Private _session As PRClientSession

   Private Enum RequestFieldCount As Integer
      FieldCount_v71 = 1
      FieldCount_v72 = 2
   End Enum

   Private Const FLDCNT_SMREADERINDEX As Int16 = 0
   Private Const FLDCNT_STATUS As Int16 = 1

   Public Function RemoveCard() As Int32
      Dim payload As String = ""
      Dim pkthdr As String = ""
      Dim hdrResponse As String = ""
      Dim strResponse As String = ""

      Dim hdr As TPRHeaderPkt
      ' The result starts as failure (1) and becomes 0 only in the remove-card reply case, so
      ' every other path, including each validation branch, returns 1.
      Dim lResult As Int32 : lResult = 1
      Try

         hdr = New TPRHeaderPkt(_session)

         If _session Is Nothing Then
            m_strErrorMessage = "Communications object not created. Must start client"
            m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
         ElseIf Not _session.IsClientLoggedIn Then
            m_strErrorMessage = "Client not currently logged into PayRouter"
            m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
         ElseIf _session.IsConnectionIntact("") <> 0 Then
            m_strErrorMessage = _session.strErrorMessage
            m_lErrorCode = _session.lErrorCode
         Else
            ' The payload is built before the header so that its character length can go into
            ' lPayLoadLength.
            BuildPayload(payload)

            hdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REMOVECARD
            hdr.lPayLoadLength = Len(payload)
            hdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            hdr.lAttempt = 1
            hdr.lPktErrorCode = 0
            hdr.strClientId = _session.GetCurrentClientID
            hdr.strMerchantId = _session.GetCurrentMerchantID

            ' On success the header string is sent followed by the payload. The sixth argument to
            ' SendAndReceive is True when the session is offline or the internal SmartManager
            ' comms parameter is set.
            If hdr.BuildPacket(pkthdr, False) <> 0 Then
               m_strErrorMessage = hdr.strErrorMessage
               m_lErrorCode = hdr.lErrorCode
            Else
               ' Packet built successfully, send to PayRouter
               If _session.SendAndReceive(
                                          TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REMOVECARD,
                                          TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL,
                                          pkthdr & payload,
                                          hdrResponse, strResponse,
                                          CBool(IIf(_session.InOfflineMode Or _session.Parameters.bInternalSmartManagerComms, True, False)),
                                          Nothing) <> 0 Then
                  m_strErrorMessage = _session.strErrorMessage
                  m_lErrorCode = _session.lErrorCode
               Else
                  ' The reply header is parsed into the same hdr object and overwrites the request
                  ' values, so lPacketType below is the packet type of the reply.
                  If hdr.BreakOutPacket(hdrResponse) <> 0 Then
                     m_strErrorMessage = hdr.strErrorMessage
                     m_lErrorCode = hdr.lErrorCode
                  Else
                     Select Case hdr.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR

                           ' error packet should hold an error message to relay to the client
                           If _session.BreakoutErrorMessage(strResponse, m_strErrorMessage) <> 0 Then
                              m_strErrorMessage = _session.strErrorMessage
                              m_lErrorCode = _session.lErrorCode
                           Else
                              ' The message comes from the error payload and the code comes from
                              ' the reply header.
                              m_lErrorCode = hdr.lPktErrorCode
                           End If

                           ' The current code and message are passed as both inputs and outputs,
                           ' so the filter may replace either one in place.
                           _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                           m_strErrorMessage = "Connection to PayRouter closed"
                           m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REMOVECARD
                           lResult = 0

                        Case Else
                           m_strErrorMessage = "Got unexpected packet from PayRouter"
                           m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                     End Select
                  End If
               End If
            End If
         End If

         ' Only failures that return normally are logged; exceptions caught below set the error
         ' fields without logging.
         If lResult = 1 Then TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

      Catch ex As Exception
         m_strErrorMessage = "PRClientRemoveCard.RemoveCard() Failed - " & ex.Message
         m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
         lResult = 1
      End Try

      Return lResult

   End Function

   ''' <summary>
   ''' This builds a one-field payload for SmartManager protocols below v7_2 and a two-field payload
   ''' otherwise. ReDim takes an upper bound, so ReDim(fCount) gives fCount + 1 slots. For example,
   ''' at v7_2 the array has indices 0 to 2: field 0 holds the reader index, field 1 holds the
   ''' status text and index 2 stays empty. It always returns 0.
   ''' </summary>
   Private Function BuildPayload(ByRef payload As String) As Integer
      Dim astrFields(-1) As String
      Dim datapkt As CSVRecord
      Dim fCount As Integer

      fCount = 0
      If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_2 Then
         fCount = 2
      Else
         fCount = 1
      End If

      ReDim astrFields(fCount)
      payload = ""

      astrFields(0) = CStr(_session.Parameters.lSmartManagerReaderIndex)
      If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_2 Then
         ' When RemoveCardStatus is set, the configured transaction error message is sent as the
         ' second field; otherwise that field is sent as an empty string.
         If _session.RemoveCardStatus Then
            astrFields(1) = _session.Parameters.RemoveCardTransErrorMessage
         Else
            astrFields(1) = ""
         End If
      End If

      datapkt = New CSVRecord
      datapkt.BuildPacket(astrFields, fCount, payload)

      Return 0
   End Function

   Public ReadOnly Property strErrorMessage() As String
      Get
         Return m_strErrorMessage
      End Get
   End Property

   Public ReadOnly Property lErrorCode() As Int32
      Get
         Return m_lErrorCode
      End Get
   End Property

   ''' <summary>
   ''' This must be set before RemoveCard is called; BuildPayload reads _session.Parameters without
   ''' its own null check and relies on the check in RemoveCard.
   ''' </summary>
   Public Property Session() As PRClientSession
      Get
         Return _session
      End Get
      Set(Value As PRClientSession)
         _session = Value
      End Set
   End Property
End Class
