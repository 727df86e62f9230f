' Sends a gratuity request for an earlier transaction to PayRouter through a session and records
' the authorisation reply. Callers set the transaction properties and Session, then call Gratuity.
' Gratuity checks the session, has BuildPayLoad turn the fields into a CSV payload, puts a fixed
' header in front, sends both, and passes a gratuity reply to BreakOutPayLoad. Every method
' returns 0 on success and 1 on failure, and leaves the reason in the error fields that
' strErrorMessage and lErrorCode expose. Results are kept in instance fields, so an object carries
' the outcome of its latest call.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common


Public Class PRClientGratuity

       ''' <summary>
       ''' These inputs are copied into the request payload. The client ID is read back through its
       ''' property when the payload is built.
       ''' </summary>
       Private m_strTransactionClientID As String = ""
       Private m_lTransactionRefNo As Integer
       Private m_strGratuityAmount As String
       Private m_strTransactionAmount As String = ""
       Private m_strAuthCode As String = ""
       ''' <summary>
       ''' This is sent only when the session's protocol version is v5_6 or later; on earlier
       ''' versions it can be set but is never transmitted.
       ''' </summary>
       Private _merchantReferenceNumber As Integer = 0

       ''' <summary>
       ''' This is set only when a reply payload is parsed. It keeps its previous value when a later
       ''' call fails before that point.
       ''' </summary>
       Private m_lResponseCode As PRGRATUITY_RESPONSECODE
       Private _session As PRClientSession
       ''' <summary>
       ''' The error fields are written on each failure path and never cleared when a call starts,
       ''' so read them only after a call has returned 1.
       ''' </summary>
       Private m_strErrorMessage As String
       Private m_lErrorCode As Integer
       Private m_strAuthMessage As String

       Private Const REQPKT_FLDCNT As Short = 5
       Private Const RSPPKT_FLDCNT As Short = 2

       ''' <summary>
       ''' Request field counts by protocol version. The v5_6 count adds the merchant reference
       ''' number at index 5.
       ''' </summary>
       Private Enum GratuityRequestFieldCount
           FieldCount_v36 = 5
           FieldCount_v56 = 6
       End Enum

       ''' <summary>
       ''' Positions of each value within the CSV request and response records. Request indices 0 to
       ''' 4 are used in every protocol version.
       ''' </summary>
       Private Const FLDID_REQ_CLIENTID As Short = 0
       Private Const FLDID_REQ_TRANSREFNO As Short = 1
       Private Const FLDID_REQ_GRATUITYAMT As Short = 2
       Private Const FLDID_REQ_TRANAMT As Short = 3
       Private Const FLDID_REQ_AUTHCODE As Short = 4
       Private Const FLDID_REQ_MERCHANTREFERENCENUMBER As Short = 5
       Private Const FLDID_RSP_AUTHMESSAGE As Short = 0
       Private Const FLDID_RSP_RESPONSECODE As Short = 1

       ''' <summary>
       ''' The reply's response code field is compared with these letters exactly, with case
       ''' counting, to pick a PRGRATUITY_RESPONSECODE.
       ''' </summary>
       Private Const RC_AUTHORISED As String = "A"
       Private Const RC_REFERRED As String = "R"
       Private Const RC_DECLINED As String = "D"

       ''' <summary>
       ''' NONE is used both before any reply and for any reply code that is not recognised.
       ''' </summary>
       Public Enum PRGRATUITY_RESPONSECODE
           PRGRATUITY_RC_NONE
           PRGRATUITY_RC_AUTHORISED
           PRGRATUITY_RC_REFERRED
           PRGRATUITY_RC_DECLINED
       End Enum

       ''' <summary>
       ''' Returns 0 when a gratuity reply was received and parsed, and 1 otherwise. The first check
       ''' or step that fails sets the error fields, and nothing after it runs.
       ''' </summary>
       Public Function Gratuity() As Integer

           Dim nReturnValue As Integer
           Dim oFixedHeaderPacket As TPRHeaderPkt
           Dim strFixedHeaderPacket As String = ""
           Dim strPayLoadPacket As String = ""
           Dim strReplyData As String = ""
           Dim strReplyPayLoad As String = ""

           Try

               ' Failure is assumed at the start. Only the gratuity-reply branch can change it, by
               ' taking BreakOutPayLoad's result.
               nReturnValue = 1

               oFixedHeaderPacket = New TPRHeaderPkt(_session)

               ' Preconditions are checked in this order: the session exists, it is logged in, its
               ' connection is intact, and it is not offline. The first one that fails supplies
               ' the error.
               If (_session Is Nothing) Then
                   m_strErrorMessage = "Communications object not created. Must start client"
                   m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

               ElseIf (Not _session.IsClientLoggedIn()) Then
                   m_strErrorMessage = "Client not currently logged into PayRouter"
                   m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

               ElseIf (_session.IsConnectionIntact("") <> 0) Then
                   m_strErrorMessage = _session.strErrorMessage
                   m_lErrorCode = _session.lErrorCode

               ElseIf (_session.InOfflineMode()) Then
                   m_strErrorMessage = "Offline mode not supported for this request type"
                   m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

                   'Build the Gratuity Payload
               ElseIf (BuildPayLoad(strPayLoadPacket) = 0) Then

                   ' The header describes the payload that follows it. lPayLoadLength is measured
                   ' from the finished payload string, which is why the payload is built first.
                   oFixedHeaderPacket.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITY
                   oFixedHeaderPacket.lPayLoadLength = Len(strPayLoadPacket)
                   oFixedHeaderPacket.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                   oFixedHeaderPacket.lAttempt = 1
                   oFixedHeaderPacket.lPktErrorCode = 0

                   oFixedHeaderPacket.strClientId = _session.GetCurrentClientID()
                   oFixedHeaderPacket.strMerchantId = _session.GetCurrentMerchantID()

                   ' A nonzero result from BuildPacket means the header text could not be
                   ' produced. Its error fields are copied so the caller sees the builder's
                   ' reason.
                   If (oFixedHeaderPacket.BuildPacket(strFixedHeaderPacket, False) <> 0) Then
                       m_strErrorMessage = oFixedHeaderPacket.strErrorMessage
                       m_lErrorCode = oFixedHeaderPacket.lErrorCode

                       'Send it
                   Else

                       ' The header and payload go out as one string. The reply comes back split
                       ' into header text in strReplyData and payload text in strReplyPayLoad.
                       If (_session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SEPPACKETSTYPEMIN, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GRATUITY, strFixedHeaderPacket & strPayLoadPacket, strReplyData, strReplyPayLoad, False, Nothing) <> 0) Then

                           m_strErrorMessage = _session.strErrorMessage
                           m_lErrorCode = _session.lErrorCode

                       ElseIf (oFixedHeaderPacket.BreakOutPacket(strReplyData) <> 0) Then
                           m_strErrorMessage = oFixedHeaderPacket.strErrorMessage
                           m_lErrorCode = oFixedHeaderPacket.lErrorCode

                           'Based on reply data, handle it
                       Else
                           Select Case oFixedHeaderPacket.lPacketType
                               ' An error packet carries its message in the payload. If that
                               ' payload cannot be parsed, the session's parse error is reported
                               ' instead of the packet's error code.
                               Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                   If (_session.BreakoutErrorMessage(strReplyPayLoad, m_strErrorMessage) <> 0) Then
                                       m_strErrorMessage = _session.strErrorMessage
                                       m_lErrorCode = _session.lErrorCode
                                   Else
                                       m_lErrorCode = oFixedHeaderPacket.lPktErrorCode
                                   End If

                                   ' The session filter receives the same code and message fields
                                   ' as both its input and its output arguments.
                                   _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                               Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                   m_strErrorMessage = "Connection to PayRouter closed"
                                   m_lErrorCode = ERRNO_GENERAL_TERMINATE

                               ' Only a reply of the gratuity packet type counts as an answer, and
                               ' its payload decides the return value.
                               Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GRATUITY
                                   nReturnValue = BreakOutPayLoad(strReplyPayLoad)

                               Case Else
                                   m_strErrorMessage = "Got unexpected packet from PayRouter"
                                   m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                           End Select
                       End If

                   End If

               End If

               'If error, log it
               If (nReturnValue = 1) Then

                   TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

               End If

           Catch ex As Exception
               m_strErrorMessage = "PRClientFetchFile.Gratuity() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               nReturnValue = 1

           End Try

           Return nReturnValue

       End Function

       ''' <summary>
       ''' Fills strPacket with the CSV request payload and returns 0. Returns 1 with the error
       ''' fields set when CSVRecord cannot build it or an exception occurs.
       ''' </summary>
       Private Function BuildPayLoad(ByRef strPacket As String) As Integer

           Dim nReturnValue As Integer
           Dim strFieldData As String()
           Dim nFieldCount As Integer = 0

           Try
               nReturnValue = 1

               Dim oCSVRecord As CSVRecord = New CSVRecord

               ' Example: a session on v5_6 or later gets 6 fields, indices 0 to 5. An earlier
               ' version gets 5 fields, indices 0 to 4, with no merchant reference number.
               If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                   nFieldCount = GratuityRequestFieldCount.FieldCount_v56
               Else
                   nFieldCount = GratuityRequestFieldCount.FieldCount_v36
               End If

               ' The count minus one is used because a VB array bound is the highest index, not
               ' the length.
               ReDim strFieldData(nFieldCount - 1)

               'Populate fields to be sent
               strFieldData(FLDID_REQ_CLIENTID) = strTransactionClientID
               strFieldData(FLDID_REQ_TRANSREFNO) = CStr(m_lTransactionRefNo)
               strFieldData(FLDID_REQ_GRATUITYAMT) = m_strGratuityAmount
               strFieldData(FLDID_REQ_TRANAMT) = m_strTransactionAmount
               strFieldData(FLDID_REQ_AUTHCODE) = m_strAuthCode
               ' This is the same version test as above, so index 5 is written only when the array
               ' was sized to hold it.
               If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                   ' With Option Strict Off, the Integer is converted to a string implicitly here.
                   strFieldData(FLDID_REQ_MERCHANTREFERENCENUMBER) = _merchantReferenceNumber
               End If

               'Create the packet fields to be sent in the payload
               If (oCSVRecord.BuildPacket(strFieldData, nFieldCount, strPacket) <> 0) Then
                   m_strErrorMessage = "Error building PayRouter Gratuity Payload Packet"
                   m_lErrorCode = ERRNO_PRGRATUITY_BUILDPAYLOAD
               Else
                   nReturnValue = 0
               End If

           Catch ex As Exception
               m_strErrorMessage = "PRClientGratuity.BuildPayload() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               nReturnValue = 1

           End Try

           Return nReturnValue

       End Function

       ''' <summary>
       ''' Parses the reply payload into the auth message and response code. Returns 1 if the record
       ''' cannot be split or has fewer than two fields.
       ''' </summary>
       Private Function BreakOutPayLoad(ByVal strPacket As String) As Integer

           Dim nReturnValue As Integer

           Try

               nReturnValue = 1
               Dim oCSVRecord As CSVRecord = New CSVRecord
               ' The array starts with one element. BreakOutFields receives the array and count
               ' and fills them from the payload.
               Dim strFieldData(0) As String
               Dim nFieldCount As Short

               'Break out the CSV record payload into its composit fields
               If (oCSVRecord.BreakOutFields(strFieldData, nFieldCount, strPacket) <> 0) Then
                   m_strErrorMessage = "Error breaking out PayRouter Gratuity Payload Packet"
                   m_lErrorCode = ERRNO_PRGRATUITY_BREAKOUTPAYLOAD

               ElseIf (nFieldCount < RSPPKT_FLDCNT) Then
                   m_strErrorMessage = "Invalid number of fields in PayRouter Gratuity Payload Packet"
                   m_lErrorCode = ERRNO_PRGRATUITY_TOOFEWFIELDS

               Else
                   'Use each field as required
                   m_strAuthMessage = strFieldData(FLDID_RSP_AUTHMESSAGE)

                   ' Example: a reply whose second field is "D" gives DECLINED. "d", an empty
                   ' field or any other text gives NONE, and the method still returns 0.
                   Select Case strFieldData(FLDID_RSP_RESPONSECODE)
                       Case RC_AUTHORISED : m_lResponseCode = PRGRATUITY_RESPONSECODE.PRGRATUITY_RC_AUTHORISED
                       Case RC_DECLINED : m_lResponseCode = PRGRATUITY_RESPONSECODE.PRGRATUITY_RC_DECLINED
                       Case RC_REFERRED : m_lResponseCode = PRGRATUITY_RESPONSECODE.PRGRATUITY_RC_REFERRED
                       Case Else : m_lResponseCode = PRGRATUITY_RESPONSECODE.PRGRATUITY_RC_NONE
                   End Select

                   nReturnValue = 0
               End If

           Catch ex As Exception
               m_strErrorMessage = "PRClientGratuity.BreakOutPayload() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               nReturnValue = 1

           End Try

           Return nReturnValue

       End Function

#Region "Properties"
	Public Property strTransactionClientID() As String
		Get
               strTransactionClientID = m_strTransactionClientID
		End Get
		Set(ByVal Value As String)
               m_strTransactionClientID = Value
		End Set
	End Property

	Public Property lTransactionRefNo() As Integer
		Get
               lTransactionRefNo = m_lTransactionRefNo
		End Get
		Set(ByVal Value As Integer)
               m_lTransactionRefNo = Value
		End Set
	End Property

       Public Property strGratuityAmount() As String
           Get
               strGratuityAmount = m_strGratuityAmount
           End Get
           Set(ByVal Value As String)
               m_strGratuityAmount = Value
           End Set
       End Property

       Public Property strTransactionAmount() As String
           Get
               strTransactionAmount = m_strTransactionAmount
           End Get
           Set(Value As String)
               m_strTransactionAmount = Value
           End Set
       End Property

	Public Property strAuthCode() As String
		Get
               strAuthCode = m_strAuthCode
		End Get
		Set(ByVal Value As String)
               m_strAuthCode = Value
		End Set
       End Property

       Public Property MerchantReferenceNumber() As Integer
           Get
               MerchantReferenceNumber = _merchantReferenceNumber
           End Get
           Set(ByVal value As Integer)
               _merchantReferenceNumber = value
           End Set
       End Property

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

	Public ReadOnly Property strAuthMessage() As String
		Get
               strAuthMessage = m_strAuthMessage
		End Get
	End Property

	''' <summary>
	''' Only meaningful after Gratuity has returned 0.
	''' </summary>
	Public ReadOnly Property lResponseCode() As PRGRATUITY_RESPONSECODE
		Get
               lResponseCode = m_lResponseCode
		End Get
       End Property

       ''' <summary>
       ''' Must be set before Gratuity is called; with no session, Gratuity returns 1.
       ''' </summary>
       Public Property Session() As PRClientSession
           Get
               Return _session
           End Get
           Set(value As PRClientSession)
               _session = value
           End Set
       End Property

#End Region

End Class
