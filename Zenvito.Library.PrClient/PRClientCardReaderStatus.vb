' Asks the PayRouter session for the card reader's state and decodes the reply into a reader
' status, a failed-read count and, from protocol v9.6 on, a card class. GetCardReaderStatus checks
' the session, builds a request header whose payload is the reader index plus a comma, sends it
' through the session and branches on the reply header's packet type. Card-reader-status replies
' go to BreakOutPayload, which splits the CSV body. Both methods return 0 on success and 1 on
' failure, leaving the reason in the error fields that the read-only properties expose. Without a
' Session the call fails with ERRNO_GENERAL_COMMSOBJNOTCREATED.
Imports Zenvito.Library.Common


Public Class PRClientCardReaderStatus
#Region "Memeber Vars"
    ''' <summary>
    ''' Error message and code hold the result of the latest failure; a successful call does not
    ''' reset them.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorcode As Integer
    ''' <summary>
    ''' Updated only by a decoded reply or the ComPort shortcut, so after a failed call it still
    ''' holds the previous status.
    ''' </summary>
    Private m_lCurrentStatus As PRCARDREADERSTATUS_CURRENTSTATUS
    Private m_lFailedReads As Integer
    ''' <summary>
    ''' Starts at the enum's zero value, PRCARDREADERSTATUS_CC_DEBIT, and changes only when a v9.6+
    ''' reply carries a recognised class code.
    ''' </summary>
    Private m_lCardClass As PRCARDREADERSTATUS_CARDCLASS
#End Region

#Region "Public Functions"

#Region "GetCardReaderStatus"
    '-------------------------------------------------------------------------------
    ' Name:	GetCardReaderStatus
    Public Function GetCardReaderStatus() As Integer
        Dim lReturnVal As Integer
        Dim oHeader As TPRHeaderPkt
        Dim strPacketPayload As String = ""
        Dim sPayload As String = ""
        Dim strPacket As String = ""
        Dim strRetPayload As String = ""
        Try
            ' Assume failure; only the ComPort shortcut and a successful BreakOutPayload change
            ' this to 0.
            lReturnVal = 1
            ' When the serial-mode flag file exists, no packet is sent: the reader is reported as
            ' having no card and the call succeeds at once, before logging is touched.
            If (CheckIfZontalkNeedsComPort()) Then
                m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_CARDNOTINSERTED
                lReturnVal = 0
                Return lReturnVal
            End If


            ' Mutes client logging for this polled exchange unless status packets are meant to be
            ' logged; it is switched back on further down.
            If Session IsNot Nothing AndAlso Session.Parameters.bLogCardReaderStatusPackets = False Then
                TPRClientLog.TurnOffLogging()
            End If
            'Validate that all operations associated with this object are valid
            If Session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorcode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Session.IsClientLoggedIn() = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorcode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf Session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = Session.strErrorMessage
                m_lErrorcode = Session.lErrorCode
            Else
                oHeader = New TPRHeaderPkt(Session)
                ' The payload is the reader index followed by a comma, so index 2 gives "2," and a
                ' payload length of 2.
                sPayload = CStr(Session.Parameters.lSmartManagerReaderIndex) & ","
                oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS
                ' The length must match the payload text appended to the header at send time,
                ' since BuildPacket encodes only the header.
                oHeader.lPayLoadLength = Len(sPayload)
                oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                oHeader.lAttempt = 1
                oHeader.lPktErrorCode = 0
                oHeader.strClientId = Session.GetCurrentClientID()
                oHeader.strMerchantId = Session.GetCurrentMerchantID()
                Dim oTransInfo As PRClientTransInfo = Nothing
                If (Not (oHeader.BuildPacket(strPacket, False) = 0)) Then
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorcode = oHeader.lErrorCode
                ElseIf (Not (Session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDREADERSTATUS, (strPacket + sPayload), strRetPayload, strPacketPayload, Iif(Session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS, True, False), oTransInfo) = 0)) Then
                    m_strErrorMessage = Session.strErrorMessage
                    m_lErrorcode = Session.lErrorCode
                ElseIf (Not (oHeader.BreakOutPacket(strRetPayload) = 0)) Then
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorcode = oHeader.lErrorCode
                Else
                    Select Case oHeader.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            ' For an error packet the message is taken from the body and the code
                            ' from the header; if the body cannot be parsed, the session's error
                            ' is used instead.
                            If (Not Session.BreakoutErrorMessage(strPacketPayload, m_strErrorMessage) = 0) Then
                                m_strErrorMessage = Session.strErrorMessage
                                m_lErrorcode = Session.lErrorCode
                            Else
                                m_lErrorcode = oHeader.lPktErrorCode
                            End If
                            'Filter out PR errors into something PR can work with
                            Session.FilterPayRouterError(m_lErrorcode, m_strErrorMessage, m_lErrorcode, m_strErrorMessage)
                        ' The server closed the connection instead of answering.
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorcode = ERRNO_GENERAL_TERMINATE
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDREADERSTATUS
                            ' The only branch that can return 0; the result depends on whether the
                            ' body decodes.
                            lReturnVal = BreakOutPayload(strPacketPayload)
                        Case Else
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorcode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If


            ' Turns logging back on whenever it is enabled in the parameters, whether or not it
            ' was muted above, so failures below get logged.
            If (Session IsNot Nothing AndAlso Session.Parameters.bLoggingEnabled = True) Then
                TPRClientLog.TurnOnLogging()
            End If
            ' Failures are logged only after logging has been restored, so they are recorded even
            ' when packet logging was muted.
            If (lReturnVal = 1) Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorcode, m_strErrorMessage)
            End If
        Catch exErr As Exception
            ' Any exception becomes ERRNO_GENERAL_TRAPPEDERROR with the exception text appended,
            ' and the call returns 1.
            m_strErrorMessage = "PRClientCardReaderStatus.GetCardReaderStatus() Failed - " & exErr.Message
            m_lErrorcode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnVal = 1
            ' Parameters is also checked here because the exception may have come from a missing
            ' Parameters object.
            If (Session IsNot Nothing AndAlso Session.Parameters IsNot Nothing AndAlso Session.Parameters.bLoggingEnabled = True) Then
                TPRClientLog.TurnOnLogging()
            End If
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorcode, m_strErrorMessage)
        End Try

        Return lReturnVal
    End Function
#End Region
#End Region

#Region "Private Functions"
#Region "BreakOutPayload"
    '-------------------------------------------------------------------------------
    ' Name:		BreakOutPayload
    Private Function BreakOutPayload(ByVal strPacket As String) As Integer
        Dim lReturnVal As Integer
        Dim strPayLoadArray(0) As String
        Dim lNumberOfFields As Int16
        Dim lExpectedNumberOfFields As Integer = 0

        Try
            lReturnVal = 1
            Dim oStringHandler As New CSVRecord
            ' The required field count depends on the negotiated protocol: 3 from v9.6 on,
            ' otherwise 2.
            If Session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_6 Then
                lExpectedNumberOfFields = CardReaderStatusResponseFieldCount.FieldCount_v96
            Else
                lExpectedNumberOfFields = CardReaderStatusResponseFieldCount.FieldCount_v36
            End If
            'Break the Received packet out
            If (Not (oStringHandler.BreakOutFields(strPayLoadArray, lNumberOfFields, strPacket) = 0)) Then
                m_strErrorMessage = "Error breaking out Get card reader status response packet"
                m_lErrorcode = ERRNO_CARDREADERSTSTUS_BREAKOUTPACKET
            ElseIf (lNumberOfFields < lExpectedNumberOfFields) Then
                m_strErrorMessage = "Too few fields in Get card reader status response packet"
                m_lErrorcode = ERRNO_CARDREADERSTATUS_TOOFEWFIELDS
            Else
                m_lFailedReads = TextUtils.ConvertToInt(strPayLoadArray(FLDID_RSP_FAILURECOUNT))

                ' Each known letter maps to its enum member, so "I" gives
                ' PRCARDREADERSTATUS_CS_CARDINSERTED; any other text, including an empty field, is
                ' treated as PRCARDREADERSTATUS_CS_PROCESSING.
                Select Case strPayLoadArray(FLDID_RSP_STATUS)
                    Case CS_READERUNAVAILABLE
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_READERUNAVAILABLE
                    Case CS_CARDNOTINSERTED
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_CARDNOTINSERTED
                    Case CS_CARDINSERTED
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_CARDINSERTED
                    Case CS_CARDOPENED
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_CARDOPENED
                    Case CS_ADDAMOUNTCOMPLETE
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_ADDAMOUNTCOMPLETE
                    Case CS_PREONLINECOMPLETE
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_PREONLINECOMPLETE
                    Case CS_ISSDATAPROCESSED
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_ISSDATAPROCESSED
                    Case CS_REMOVECARD
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_REMOVECARD
                    Case CS_MAGFALLBACK
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_MAGFALLBACK
                    Case CS_CARDNOTACCEPTED
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_CARDNOTACCEPTED
                    Case CS_MAGSTRIPECAPTURED
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_MAGSTRIPECAPTURED
                    Case CS_TAPPED
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_TAPPED
                    Case CS_FALLBACKINSERT
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_FALLBACKINSERT
                    Case CS_FALLBACKINSERTORSWIPE
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_FALLBACKINSERTORSWIPE
                    Case CS_CUSTOMERCANCEL
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_CUSTOMERCANCEL
                    Case CS_KEYCARD
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_KEYCARD
                    Case CS_RETAP
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_RETAP
                    Case Else
                        m_lCurrentStatus = PRCARDREADERSTATUS_CURRENTSTATUS.PRCARDREADERSTATUS_CS_PROCESSING
                End Select

                ' Card class is read only when the protocol guarantees field 2. A code with no
                ' case below leaves the previous class in place instead of resetting it.
                If Session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_6 Then
                    Select Case strPayLoadArray(FLDID_RSP_CARDCLASS)
                        Case CS_CC_DEBIT
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_DEBIT
                        Case CS_CC_CREDIT
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_CREDIT
                        Case CS_CC_PETROL
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_PETROL
                        Case CS_CC_GIFT
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_GIFTCARD
                        Case CS_CC_STORE
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_STORE
                        Case CS_CC_SPECIAL
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_SPECIAL
                        Case CS_CC_TOPUP
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_TOPUP
                        Case CS_CC_LOYALTY
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_LOYALTY
                        Case CS_CC_APM
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_APM
                        Case CS_CC_UNKNOWN
                            m_lCardClass = PRCARDREADERSTATUS_CARDCLASS.PRCARDREADERSTATUS_CC_UNKNOWN
                    End Select
                End If
                ' Reached only after the field count passed and the fields were mapped; an
                ' exception during mapping still returns 1.
                lReturnVal = 0
            End If
        Catch exErr As Exception
            m_strErrorMessage = "PRClientCardReaderStatus.BreakOutPayload() Failed - " & exErr.Message
            m_lErrorcode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnVal = 1
        End Try
        Return lReturnVal
    End Function
#End Region

    ''' <summary>
    ''' True only when the SmartManager operating mode is serial and ClaimComPort.txt exists in the
    ''' folder derived from the error-filter file path. Any exception, including a missing Session,
    ''' yields False, so the normal request path runs.
    ''' </summary>
    Private Function CheckIfZontalkNeedsComPort() As Boolean
        Try
            Dim oFS As New Zenvito.Library.Common.FileSystem
            Dim strPath As String = Zenvito.Library.Common.FileSystem.ParsePath(Session.Parameters.strFilterErrorFilePath, Zenvito.Library.Common.FileSystem.OS.WindowsApplication)
            ' Assigning to the function name sets the default result that is returned when the If
            ' below does not match.
            CheckIfZontalkNeedsComPort = False
            If Session.Parameters.lSmartManagerOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_SERIALCOMMS AndAlso oFS.DoesFileExist(strPath & "ClaimComPort.txt") Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Private Data"
    ''' <summary>
    ''' Letters expected in field 0 of the reply. Some letters are reused by the card-class list
    ''' below with other meanings; this is safe only because the two lists are matched against
    ''' different fields.
    ''' </summary>
    Private Const CS_READERUNAVAILABLE As String = "U"
    Private Const CS_CARDNOTINSERTED As String = "N"
    Private Const CS_CARDINSERTED As String = "I"
    Private Const CS_CARDOPENED As String = "O"
    Private Const CS_ADDAMOUNTCOMPLETE As String = "A"
    Private Const CS_PREONLINECOMPLETE As String = "P"
    Private Const CS_ISSDATAPROCESSED As String = "R"
    Private Const CS_REMOVECARD As String = "V"
    Private Const CS_MAGFALLBACK As String = "F"
    Private Const CS_CARDNOTACCEPTED As String = "B"
    Private Const CS_MAGSTRIPECAPTURED As String = "Q"
    Private Const CS_TAPPED As String = "W"
    Private Const CS_FALLBACKINSERT As String = "X"
    Private Const CS_FALLBACKINSERTORSWIPE As String = "Y"
    Private Const CS_CUSTOMERCANCEL As String = "K"
    Private Const CS_KEYCARD As String = "Z"
    Private Const CS_RETAP As String = "S"

    ''' <summary>
    ''' Letters expected in field 2 of a v9.6+ reply, matched in BreakOutPayload's card-class
    ''' Select.
    ''' </summary>
    Private Const CS_CC_CREDIT As String = "C"
    Private Const CS_CC_DEBIT As String = "D"
    Private Const CS_CC_ATM As String = "A"
    Private Const CS_CC_LOYALTY As String = "L"
    Private Const CS_CC_PETROL As String = "P"
    Private Const CS_CC_STORE As String = "S"
    Private Const CS_CC_SPECIAL As String = "X"
    Private Const CS_CC_TOPUP As String = "T"
    Private Const CS_CC_GIFT As String = "G"
    Private Const CS_CC_UNKNOWN As String = "U"
    Private Const CS_CC_STAFF As String = "F"
    Private Const CS_CC_APM As String = "M"

    Private Const FLDCNT_RSP As Short = 3
    ''' <summary>
    ''' Zero-based positions of the fields in the split reply array.
    ''' </summary>
    Private Const FLDID_RSP_STATUS As Short = 0
    Private Const FLDID_RSP_FAILURECOUNT As Short = 1
    Private Const FLDID_RSP_CARDCLASS As Short = 2

    ''' <summary>
    ''' Minimum field counts BreakOutPayload requires for each protocol level.
    ''' </summary>
    Private Enum CardReaderStatusResponseFieldCount As Integer
        FieldCount_v36 = 2 'ReaderStatus, FailureCount
        FieldCount_v96 = 3 '+ Last swipe card class identifier
    End Enum

#End Region

#Region "Public Properties"
    Public ReadOnly Property strErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property
    Public ReadOnly Property lErrorcode() As Integer
        Get
            Return m_lErrorcode
        End Get
    End Property
    ''' <summary>
    ''' Meaningful only after a call to GetCardReaderStatus that returned 0; otherwise it keeps an
    ''' older value.
    ''' </summary>
    Public ReadOnly Property lCurrentStatus() As PRCARDREADERSTATUS_CURRENTSTATUS
        Get
            Return m_lCurrentStatus
        End Get
    End Property
    ''' <summary>
    ''' The failed-read count from field 1 of the last decoded reply.
    ''' </summary>
    Public ReadOnly Property lFailedReads() As Integer
        Get
            Return m_lFailedReads
        End Get
    End Property
    Public ReadOnly Property lCardClass() As PRCARDREADERSTATUS_CARDCLASS
        Get
            Return m_lCardClass
        End Get
    End Property
    ''' <summary>
    ''' The session supplies the parameters, the connection, client and merchant IDs, and the error
    ''' filtering; every request goes through it.
    ''' </summary>
    Public Property Session() As PRClientSession
#End Region

#Region "Public Data"

    ''' <summary>
    ''' Reader states exposed to callers; the numbers are part of the public enum, so changing them
    ''' changes what callers compare against.
    ''' </summary>
    Public Enum PRCARDREADERSTATUS_CURRENTSTATUS
        PRCARDREADERSTATUS_CS_READERUNAVAILABLE = 0
        PRCARDREADERSTATUS_CS_CARDNOTINSERTED = 1
        PRCARDREADERSTATUS_CS_CARDINSERTED = 2
        PRCARDREADERSTATUS_CS_CARDOPENED = 3
        PRCARDREADERSTATUS_CS_ADDAMOUNTCOMPLETE = 4
        PRCARDREADERSTATUS_CS_PREONLINECOMPLETE = 5
        PRCARDREADERSTATUS_CS_ISSDATAPROCESSED = 6
        PRCARDREADERSTATUS_CS_PROCESSING = 7
        PRCARDREADERSTATUS_CS_REMOVECARD = 8
        PRCARDREADERSTATUS_CS_CARDSWIPED = 9
        PRCARDREADERSTATUS_CS_MAGFALLBACK = 10
        PRCARDREADERSTATUS_CS_CARDNOTACCEPTED = 11
        PRCARDREADERSTATUS_CS_MAGSTRIPECAPTURED = 12
        PRCARDREADERSTATUS_CS_TAPPED = 13
        PRCARDREADERSTATUS_CS_FALLBACKINSERT = 14
        PRCARDREADERSTATUS_CS_FALLBACKINSERTORSWIPE = 15
        PRCARDREADERSTATUS_CS_CUSTOMERCANCEL = 16
        PRCARDREADERSTATUS_CS_KEYCARD = 17
        PRCARDREADERSTATUS_CS_RETAP = 18
    End Enum

    ''' <summary>
    ''' Card classes exposed to callers; UNKNOWN is -1 so it stays apart from the reported classes
    ''' that start at 0.
    ''' </summary>
    Public Enum PRCARDREADERSTATUS_CARDCLASS
        PRCARDREADERSTATUS_CC_UNKNOWN = -1
        PRCARDREADERSTATUS_CC_DEBIT = 0
        PRCARDREADERSTATUS_CC_CREDIT = 1
        PRCARDREADERSTATUS_CC_PETROL = 2
        PRCARDREADERSTATUS_CC_GIFTCARD = 3
        PRCARDREADERSTATUS_CC_STORE = 4
        PRCARDREADERSTATUS_CC_SPECIAL = 5
        PRCARDREADERSTATUS_CC_LOYALTY = 6
        PRCARDREADERSTATUS_CC_TOPUP = 7
        PRCARDREADERSTATUS_CC_APM = 8
        ' Aliases of 028
        PRCARDREADERSTATUS_CARDCLASS_CREDITCARD = PRCARDREADERSTATUS_CC_CREDIT
        ''' <summary>
        ''' The alias members share the numeric values of the CC members, so a stored class compares
        ''' equal under either name.
        ''' </summary>
        PRCARDREADERSTATUS_CARDCLASS_DEBITCARD = PRCARDREADERSTATUS_CC_DEBIT
        ' classes the reader does not report
        PRCARDREADERSTATUS_CARDCLASS_TICKET = 9
        PRCARDREADERSTATUS_CARDCLASS_READERLESS_CONSUMERINPUTS = 10
        PRCARDREADERSTATUS_CARDCLASS_TOKENONLY = 11
    End Enum
#End Region
End Class
