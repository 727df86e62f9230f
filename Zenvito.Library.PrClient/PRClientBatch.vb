' Drives batch settlement and batch enquiry requests to PayRouter for one logged-in client
' session. A caller sets the request properties and Session, then calls Batch or BatchEnquiry.
' Each call checks the session, builds a TPrBatchPacket payload from the stored request fields,
' puts a header packet in front of it, and sends both through the session's SendAndReceive. The
' reply header decides the outcome: an error or terminate packet fills the error fields, and a
' matching reply is broken out into the read-only packet properties. The client batch number is
' read from a counter file under the session's configuration location on each build, and it is
' advanced only after a successful Batch reply. Every method returns 0 for success and 1 for
' failure, with the details left in strErrorMessage and lErrorCode.
Imports System.Xml.Serialization
Imports Zenvito.Library.Localisation.Tokens
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Public Class PRClientBatch

    ''' <summary>
    ''' SetInternalBatchPacketObject copies these request fields and m_lCardClass into each outgoing
    ''' TPrBatchPacket, so they must be set before Batch or BatchEnquiry is called.
    ''' </summary>
    Private m_lBatchMode As PRBATCH_BATCHMODE
    Private m_strBatchService As String = ""
    Private m_lNumberOfFilesToBatch As PRBATCH_NUMBEROFFILESTOBATCH
    Private m_bSubmitDirectToAcquirer As Boolean
    Private m_bUploadBatchFiles As Boolean
    Private m_bSubmitOneDaysFiles As Boolean
    Private m_strEndSettlementDate As String = ""
    Private _session As PRClientSession
    ''' <summary>
    ''' Last error text and code, set by whichever step failed. They are never cleared on success,
    ''' so read them only after a call has returned 1.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Int32


    ' Properties from packet
    Private m_lBatchNumber As Int32
    Private m_lCreditRecordCount As Int32
    Private m_lDebitRecordCount As Int32
    Private m_lCreditRecordValue As Int32
    Private m_lDebitRecordValue As Int32
    Private m_strLastTransactionDate As String = ""

    ' Fuel Card Batch
    Private m_lCardClass As PRBATCH_CARDCLASS
    Private m_lShiftNumber As Long
    ''' <summary>
    ''' Held only for the BatchNumber property. The batch number sent in the packet comes from
    ''' PRClientBatchNumber, not from this field.
    ''' </summary>
    Private _batchNumber As String = ""

    ' Batch types
    Enum PRBATCH_BATCHMODE
        ''' <summary>
        ''' Members take the implicit values 0 to 3. PRBATCHMODE_STATISTICS shares the value 2 with
        ''' PRBATCH_BM_CLIENTMERCHTRANSACTIONS, so the two names are interchangeable when set or
        ''' compared, and an unset mode field holds PRBATCH_BM_ALLTRANSACTIONS.
        ''' </summary>
        PRBATCH_BM_ALLTRANSACTIONS ' Normal full batch
        PRBATCH_BM_MERCHRANSACTIONS 'Not used in this client (So that merchant can batch without affecting other merchants in the company)
        PRBATCH_BM_CLIENTMERCHTRANSACTIONS 'Normal merchant batch
        PRBATCH_BM_CLOSESHIFTFORCLIENT 'special batch curtailing request
        ' Aliases of 028
        ' the totals of the client's own merchant batch
        PRBATCHMODE_STATISTICS = PRBATCH_BM_CLIENTMERCHTRANSACTIONS
    End Enum


    ' Number of files to batch
    Enum PRBATCH_NUMBEROFFILESTOBATCH
        ''' <summary>
        ''' Implicit values make each member equal to its file count, so PRBATCH_NF_THREEFILES is 3.
        ''' The zero value is PRBATCH_NF_ALLFILES, which is also what an unset field holds.
        ''' </summary>
        PRBATCH_NF_ALLFILES
        PRBATCH_NF_ONEFILE
        PRBATCH_NF_TWOFILES
        PRBATCH_NF_THREEFILES
        PRBATCH_NF_FOURFILES
        PRBATCH_NF_FIVEFILES
        PRBATCH_NF_SIXFILES
        PRBATCH_NF_SEVENFILES
        PRBATCH_NF_EIGHTFILES
        PRBATCH_NF_NINEFILES
    End Enum

    Enum PRBATCH_CARDCLASS
        ''' <summary>
        ''' PRBATCH_CC_CREDITDEBIT is 0 and PRBATCH_CC_FUELTRANSACTION is 1. The two alias members
        ''' repeat those values, and an unset m_lCardClass holds the credit/debit value.
        ''' </summary>
        PRBATCH_CC_CREDITDEBIT

        PRBATCH_CC_FUELTRANSACTION
        ' Aliases of 028
        PRBATCHCARD_NORMAL = PRBATCH_CC_CREDITDEBIT
        PRBATCHCARD_FUELCARD = PRBATCH_CC_FUELTRANSACTION
    End Enum

    ''' <summary>
    ''' Sends a batch request and returns 0 only when the reply is a batch packet that
    ''' BreakOutBatchPayload parses. Any failure in the checks, the build, the send or the reply
    ''' leaves the result at 1, and every such failure except a trapped exception logs the stored
    ''' error code and message.
    ''' </summary>
    Public Function Batch() As Integer


        Dim pktHeader As TPRHeaderPkt
        Dim strHdrPkt As String = ""
        Dim strPayLoadPkt As String = ""
        Dim strRcvPacket As String = ""
        Dim strReturnedPayload As String = ""
        Try

            ' Defaulting to failure lets every GoTo BatchExit return 1 without setting the result
            ' again.
            Batch = 1

            ' Create the packet objects.
            pktHeader = New TPRHeaderPkt(_session)

            ' First check connection to Payrouter is OK
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
                GoTo BatchExit
            End If

            ' Check Client is logged in
            If Not _session.IsClientLoggedIn Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
                GoTo BatchExit
            End If

            ' A True result here is treated as a broken connection, and the session's own error
            ' fields are copied out.
            If (_session.IsConnectionIntact("")) Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                GoTo BatchExit
            End If

            ' Check for offline mode
            If _session.InOfflineMode() = True Then

                ' Offline mode ends the request here with its own error code, before any payload
                ' is built or sent.
                m_strErrorMessage = $"Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

                GoTo BatchExit

            End If

            ' Build up the Batch payload
            If BuildBatchPayload(strPayLoadPkt) <> 0 Then
                ' BuildBatchPayload has already stored its own error, so only the jump is needed
                ' here.
                GoTo BatchExit
            End If

            ' Build the header packet
            With pktHeader
                ' The header announces a batch request. lPayLoadLength is the character count of
                ' the payload string that follows the header, so a 40-character payload gives 40.
                .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH
                .lPayLoadLength = Len(strPayLoadPkt)
                .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                ' This is a first attempt with no packet error, and the client and merchant IDs
                ' come from the session's current values.
                .lAttempt = 1
                .lPktErrorCode = 0
                .strClientId = _session.GetCurrentClientID
                .strMerchantId = _session.GetCurrentMerchantID
                ' BuildPacket writes the header text into strHdrPkt. A non-zero result means the
                ' header object holds the error, so its fields are copied.
                If (.BuildPacket(strHdrPkt, False) <> 0) Then
                    m_strErrorMessage = .strErrorMessage
                    m_lErrorCode = .lErrorCode
                    GoTo BatchExit
                End If
            End With

            ' Send what we have, and wait for the response
            Select Case _session.SendAndReceive _
           (TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_BATCH, strHdrPkt & strPayLoadPkt, strRcvPacket, strReturnedPayload, False, Nothing)

                ' A send or receive failure is reported through the session's error fields.
                Case Is <> 0
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                    GoTo BatchExit


                Case 0
                    ' Fall through to below

            End Select

            ' Break out the Header Packet
            If pktHeader.BreakOutPacket(strRcvPacket) <> 0 Then
                m_strErrorMessage = pktHeader.strErrorMessage
                m_lErrorCode = pktHeader.lErrorCode

                GoTo BatchExit
            End If

            ' BreakOutPacket has filled pktHeader from the reply, replacing the request values set
            ' above, so lPacketType is now the type the server answered with. The header and
            ' payload were sent as one string with the batch timeout.
            Select Case pktHeader.lPacketType

                ' When the error payload parses, the server's message is already in
                ' m_strErrorMessage and the code comes from the reply header. When it does not
                ' parse, the session's parse error is used instead.
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR

                    ' Break out the error message issued by the PayRouter Server
                    If (_session.BreakoutErrorMessage(strReturnedPayload, m_strErrorMessage) <> 0) Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        m_lErrorCode = pktHeader.lPktErrorCode


                    End If

                    ' The current code and message are passed both as the input arguments and as
                    ' the output arguments of the session's filtering.
                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                    ' The result is still 1 here, so the exit block logs the filtered error.
                    GoTo BatchExit

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE

                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                    GoTo BatchExit

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH

                    ' Only this branch can change the result. It becomes 0 when the payload
                    ' parses, and the stored batch number is then advanced, with any file error
                    ' during that step ignored.
                    Batch = BreakOutBatchPayload(strReturnedPayload)




                ' Any other packet type leaves the Select with the result still 1, so it reaches
                ' the exit below and is logged.
                Case Else

                    ' Unexpected packet
                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

            End Select


' Every failure path lands here. Only a result of 1 is logged, so a successful batch writes
' nothing to the client log.
BatchExit:

            If Batch = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch ex As Exception

            ' An exception sets a trapped-error code and returns 1 without passing through the
            ' exit logging.
            m_strErrorMessage = "PRClientBatch.Batch() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Batch = 1

        End Try
    End Function

    ''' <summary>
    ''' Uses the same request flow as Batch, but with the batch enquiry packet type and timeout. The
    ''' reply fills only the number, counts and values, and the stored client batch number is read
    ''' for the request but never advanced.
    ''' </summary>
    Public Function BatchEnquiry() As Integer
        Dim pktHeader As TPRHeaderPkt
        Dim strHdrPkt As String = ""
        Dim strPayLoadPkt As String = ""
        Dim strRcvPacket As String = ""
        Dim strReturnedPayload As String = ""
        Try

            BatchEnquiry = 1

            ' Create the packet objects.
            pktHeader = New TPRHeaderPkt(_session)

            ' First check connection to Payrouter is OK
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
                GoTo BatchEnquiryExit
            End If

            ' Check Client is logged in
            If Not _session.IsClientLoggedIn Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
                GoTo BatchEnquiryExit
            End If

            If (_session.IsConnectionIntact("")) Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                GoTo BatchEnquiryExit
            End If

            ' Check for offline mode
            If _session.InOfflineMode() = True Then

                m_strErrorMessage = $"Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

                GoTo BatchEnquiryExit

            End If

            ' Build up the BatchEnquiry payload
            If BuildBatchEnquiryPayload(strPayLoadPkt) <> 0 Then
                ' BuildBatchEnquiryPayload has already stored the packet's error or the trapped
                ' exception.
                GoTo BatchEnquiryExit
            End If

            ' Build the header packet
            With pktHeader
                .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCHENQUIRY
                .lPayLoadLength = Len(strPayLoadPkt)
                .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                .lAttempt = 1
                .lPktErrorCode = 0
                .strClientId = _session.GetCurrentClientID
                .strMerchantId = _session.GetCurrentMerchantID
                If (.BuildPacket(strHdrPkt, False) <> 0) Then
                    m_strErrorMessage = .strErrorMessage
                    m_lErrorCode = .lErrorCode
                    GoTo BatchEnquiryExit
                End If
            End With

            ' Send what we have, and wait for the response
            Select Case _session.SendAndReceive _
           (TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCHENQUIRY, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_BATCHENQUIRY, strHdrPkt & strPayLoadPkt, strRcvPacket, strReturnedPayload, False, Nothing)

                ' A non-zero send result copies the session's error and skips parsing of the
                ' reply.
                Case Is <> 0
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                    GoTo BatchEnquiryExit


                Case 0
                    ' Fall through to below

            End Select

            ' Break out the Header Packet
            If pktHeader.BreakOutPacket(strRcvPacket) <> 0 Then
                m_strErrorMessage = pktHeader.strErrorMessage
                m_lErrorCode = pktHeader.lErrorCode

                GoTo BatchEnquiryExit
            End If

            Select Case pktHeader.lPacketType

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR

                    ' Break out the error message issued by the PayRouter Server
                    If (_session.BreakoutErrorMessage(strReturnedPayload, m_strErrorMessage) <> 0) Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        m_lErrorCode = pktHeader.lPktErrorCode


                    End If

                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)


                    GoTo BatchEnquiryExit

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE

                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                    GoTo BatchEnquiryExit

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCHENQUIRY

                    ' Returns 0 only when the enquiry payload parses. Unlike Batch, this path
                    ' never advances the stored batch number.
                    BatchEnquiry = BreakOutBatchEnquiryPayload(strReturnedPayload)

                Case Else

                    ' Unexpected packet
                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

            End Select


' Failures are logged here as in Batch, and a trapped exception below is not logged.
BatchEnquiryExit:

            If BatchEnquiry = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch ex As Exception

            m_strErrorMessage = "PRClientBatch.BatchEnquiry() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BatchEnquiry = 1

        End Try
    End Function

    ''' <summary>
    ''' Builds the batch payload text into strPacket from the stored request fields. On failure it
    ''' copies the packet's error, so Batch can simply exit.
    ''' </summary>
    Private Function BuildBatchPayload(ByRef strPacket As String) As Integer
        Try
            BuildBatchPayload = 1

            ' A new packet is made on each call and given the session before
            ' SetInternalBatchPacketObject fills it.
            Dim pkt As New TPrBatchPacket

            ' Set Session
            pkt.Session = _session

            ' Set up the packet
            SetInternalBatchPacketObject(pkt)

            ' Build the payload
            If pkt.BuildBatchPayload(strPacket) <> 0 Then
                m_strErrorMessage = pkt.strErrorMessage
                m_lErrorCode = pkt.lErrorCode
                GoTo BuildExit
            End If

            BuildBatchPayload = 0 ' Success



BuildExit:

        Catch ex As Exception

            m_strErrorMessage = "PRClientBatch.BuildBatchPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildBatchPayload = 1 ' Failure

        End Try
    End Function

    ''' <summary>
    ''' Copies every request field into the packet and fetches the client batch number last. On
    ''' Error jumps to the end on any exception, so a failing lookup leaves the earlier fields set
    ''' and the batch number unset, records no error, and lets the caller carry on building.
    ''' </summary>
    Private Sub SetInternalBatchPacketObject(ByRef oPkt As TPrBatchPacket)
        Dim cBN As New PRClientBatchNumber
        On Error GoTo BuildExit


        With oPkt
            .lBatchMode = m_lBatchMode
            .strBatchService = m_strBatchService
            .lNumberOfFilesToBatch = m_lNumberOfFilesToBatch
            .bSubmitDirectToAcquirer = m_bSubmitDirectToAcquirer
            .bUploadBatchFiles = m_bUploadBatchFiles
            .bSubmitOneDaysFiles = m_bSubmitOneDaysFiles
            .strEndSettlementDate = m_strEndSettlementDate
            .lCardClass = m_lCardClass
            ' GetClientBatchNumber creates the counter file at 1 when it is missing and returns 0
            ' when reading fails, so the packet can carry 0.
            .BatchNumber = cBN.GetClientBatchNumber(_session.Parameters.strConfigFileLocation)
        End With


BuildExit:

    End Sub

    ''' <summary>
    ''' Works like BuildBatchPayload but produces the enquiry payload. The packet here is filled
    ''' without a session being set on it first.
    ''' </summary>
    Private Function BuildBatchEnquiryPayload(ByRef strPacket As String) As Integer
        Try
            BuildBatchEnquiryPayload = 1

            Dim pkt As New TPrBatchPacket

            ' Set up the packet
            SetInternalBatchPacketObject(pkt)

            ' Build the payload
            If pkt.BuildBatchEnquiryPayload(strPacket) <> 0 Then
                m_strErrorMessage = pkt.strErrorMessage
                m_lErrorCode = pkt.lErrorCode
                GoTo BuildExit
            End If

            BuildBatchEnquiryPayload = 0 ' Success



BuildExit:

        Catch ex As Exception

            m_strErrorMessage = "PRClientBatch.BuildBatchEnquiryPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildBatchEnquiryPayload = 1 ' Failure

        End Try
    End Function

    ''' <summary>
    ''' Parses a batch reply into the packet properties, then advances the persisted client batch
    ''' number so the next Batch request uses the next value. A parse failure leaves both the
    ''' properties and the counter untouched.
    ''' </summary>
    Private Function BreakOutBatchPayload(ByVal strPacket As String) As Integer
        Try

            Dim pkt As TPrBatchPacket
            Dim cBN As New PRClientBatchNumber
            BreakOutBatchPayload = 1

            pkt = New TPrBatchPacket

            With pkt

                ' Breakout the payload
                If .BreakOutBatchPayload(strPacket) <> 0 Then
                    m_strErrorMessage = .strErrorMessage
                    m_lErrorCode = .lErrorCode
                    GoTo BreakOutExit
                End If

                ' The values are copied only after a successful parse, so a bad reply cannot leave
                ' a mix of old and new values.
                m_lBatchNumber = .lBatchNumber
                m_lCreditRecordCount = .lCreditRecordCount
                m_lDebitRecordCount = .lDebitRecordCount
                m_lCreditRecordValue = .lCreditRecordValue
                m_lDebitRecordValue = .lDebitRecordValue
                m_strLastTransactionDate = .strLastTransactionDate
                m_lShiftNumber = .lShiftNumber

                ' The counter is advanced only here, after the server has answered the batch. For
                ' example, a stored 41 becomes 42, while a value at the stored maximum wraps back
                ' to the start value.
                cBN.IncrementClientBatchNumber(_session.Parameters.strConfigFileLocation)

            End With

            BreakOutBatchPayload = 0

BreakOutExit:

        Catch ex As Exception

            m_strErrorMessage = "PRClientBatch.BreakOutBatchPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutBatchPayload = 1

        End Try
    End Function

    ''' <summary>
    ''' Parses an enquiry reply with the session set on the packet. On success it copies the batch
    ''' number, counts and values, and leaves the last transaction date and shift number unchanged.
    ''' </summary>
    Private Function BreakOutBatchEnquiryPayload(ByVal strPacket As String) As Integer
        Try

            BreakOutBatchEnquiryPayload = 1
            Dim pkt As New TPrBatchPacket

            ' Set session variable so that Notes field can be modified accordingly
            pkt.Session = _session

            ' Break out this payload
            If pkt.BreakOutBatchEnquiryPayload(strPacket) <> 0 Then
                m_strErrorMessage = pkt.strErrorMessage
                m_lErrorCode = pkt.lErrorCode
                GoTo BreakOutBatchEnquiryExit
            End If

            m_lBatchNumber = pkt.lBatchNumber
            m_lCreditRecordCount = pkt.lCreditRecordCount
            m_lDebitRecordCount = pkt.lDebitRecordCount
            m_lCreditRecordValue = pkt.lCreditRecordValue
            m_lDebitRecordValue = pkt.lDebitRecordValue

            BreakOutBatchEnquiryPayload = 0 ' Success
BreakOutBatchEnquiryExit:

        Catch ex As Exception

            m_strErrorMessage = "PRClientBatch.BreakOutBatchEnquiryPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutBatchEnquiryPayload = 1 ' Failure

        End Try
    End Function


    ' ==============================================
    ' ERROR PROPERTIES
    ' ==============================================
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Int32
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ' ==============================================
    ' REQUEST PROPERTIES
    ' ==============================================
    Public Property lBatchMode() As PRBATCH_BATCHMODE
        Get
            lBatchMode = m_lBatchMode
        End Get
        Set(ByVal Value As PRBATCH_BATCHMODE)
            ' Request properties are read into the packet only when Batch or BatchEnquiry builds
            ' its payload, so a change made after a call affects only the next request.
            m_lBatchMode = Value
        End Set
    End Property
    Public Property strBatchService() As String
        Get
            strBatchService = m_strBatchService
        End Get
        Set(ByVal Value As String)
            m_strBatchService = Value
        End Set
    End Property
    Public Property lNumberOfFilesToBatch() As PRBATCH_NUMBEROFFILESTOBATCH
        Get
            lNumberOfFilesToBatch = m_lNumberOfFilesToBatch
        End Get
        Set(ByVal Value As PRBATCH_NUMBEROFFILESTOBATCH)
            m_lNumberOfFilesToBatch = Value
        End Set
    End Property
    Public Property bSubmitDirectToAcquirer() As Boolean
        Get
            bSubmitDirectToAcquirer = m_bSubmitDirectToAcquirer
        End Get
        Set(ByVal Value As Boolean)
            m_bSubmitDirectToAcquirer = Value
        End Set
    End Property
    Public Property bUploadBatchFiles() As Boolean
        Get
            bUploadBatchFiles = m_bUploadBatchFiles
        End Get
        Set(ByVal Value As Boolean)
            m_bUploadBatchFiles = Value
        End Set
    End Property
    Public Property bSubmitOneDaysFiles() As Boolean
        Get
            bSubmitOneDaysFiles = m_bSubmitOneDaysFiles
        End Get
        Set(ByVal Value As Boolean)
            m_bSubmitOneDaysFiles = Value
        End Set
    End Property

    ' ==============================================
    ' PACKET PROPERTIES
    ' ==============================================

    Public ReadOnly Property lBatchNumber() As Int32
        Get
            ' These hold 0 or empty until a reply has been parsed, and they keep the last
            ' successful reply's values after a call fails.
            lBatchNumber = m_lBatchNumber
        End Get
    End Property
    Public ReadOnly Property lCreditRecordCount() As Int32
        Get
            lCreditRecordCount = m_lCreditRecordCount
        End Get
    End Property
    Public ReadOnly Property lDebitRecordCount() As Int32
        Get
            lDebitRecordCount = m_lDebitRecordCount
        End Get
    End Property
    Public ReadOnly Property lCreditRecordValue() As Int32
        Get
            lCreditRecordValue = m_lCreditRecordValue
        End Get
    End Property
    Public ReadOnly Property lDebitRecordValue() As Int32
        Get
            lDebitRecordValue = m_lDebitRecordValue
        End Get
    End Property
    Public ReadOnly Property strLastTransactionDate() As String
        Get
            strLastTransactionDate = m_strLastTransactionDate
        End Get
    End Property

    Public Property strEndSettlementDate() As String
        Get
            strEndSettlementDate = m_strEndSettlementDate
        End Get
        Set(ByVal Value As String)
            m_strEndSettlementDate = Value
        End Set
    End Property

    Public Property lCardClass() As PRBATCH_CARDCLASS
        Get
            lCardClass = m_lCardClass
        End Get
        Set(ByVal Value As PRBATCH_CARDCLASS)
            m_lCardClass = Value
        End Set
    End Property

    Public ReadOnly Property lShiftNumber() As Integer
        Get
            ' The shift number is stored as a Long, but this property returns Integer, so the
            ' value is converted on the way out.
            lShiftNumber = m_lShiftNumber
        End Get
    End Property

    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal Value As PRClientSession)
            ' Batch and BatchEnquiry check this for Nothing, and they also require it to be logged
            ' in, connected and not in offline mode.
            _session = Value
        End Set
    End Property

    ' ==============================================
    ' ADDITIONAL CLASS PROPERTIES
    ' ==============================================
    Public Property BatchNumber As String
        Get
            Return _batchNumber
        End Get
        Set(value As String)
            _batchNumber = value
        End Set
    End Property

End Class
