' Requests files from PayRouter over an existing client session and records how many files and
' records were processed. A caller sets the file format, file type and Session properties, then
' calls FetchFile. FetchFile checks the session state, builds a two-field CSV payload through
' BuildPayLoad, puts a fetch-file header in front of it, sends it and parses the reply header.
' Only a fetch-file reply reaches BreakOutPayLoad, which fills the file and record counts; error,
' terminate and unexpected replies set the error code and message instead. Every method returns 0
' on success and 1 on failure, with the details left in strErrorMessage and lErrorCode.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.PrClient.PRClientFetchFile
Imports Zenvito.Library.TransactionData

Public Class PRClientFetchFile

#Region "Public Enums, Constants, Properties and Variables"
    ''' <summary>
    ''' Values are numbered implicitly from 0, so FEXCOEXRATE is 5. BuildPayLoad sends the numeric
    ''' value, and it sends 0, or any value outside 0 to 5, as ALLFILES.
    ''' </summary>
    Public Enum PRFETCHFILE_FILEFORMAT
        PRFETCHFILE_FF_ALLFILES = 0
        PRFETCHFILE_FF_NATWESTSTDHCF
        PRFETCHFILE_FF_BARCLAYSAP29HCF
        PRFETCHFILE_FF_HSBCAP29HCF
        PRFETCHFILE_FF_NATWESTAP29HCF
        PRFETCHFILE_FF_FEXCOEXRATE
    End Enum

    ''' <summary>
    ''' Values are numbered implicitly from 0 to 3, and BuildPayLoad sends any value outside that
    ''' range as ALLTYPES (0).
    ''' </summary>
    Public Enum PRFETCHFILE_FILETYPE
        PRFETCHFILE_FT_ALLTYPES = 0
        PRFETCHFILE_FT_HOTCARDREFRESH
        PRFETCHFILE_FT_HOTCARDUPDATE
        PRFETCHFILE_FT_EXCHANGERATE
    End Enum

    Public Property lFileFormat() As PRFETCHFILE_FILEFORMAT
        Get
            lFileFormat = m_lFileFormat
        End Get
        Set(value As PRFETCHFILE_FILEFORMAT)
            m_lFileFormat = value
        End Set
    End Property
    Private m_lFileFormat As PRFETCHFILE_FILEFORMAT

    Public Property lFileType() As PRFETCHFILE_FILETYPE
        Get
            lFileType = m_lFileType
        End Get
        Set(value As PRFETCHFILE_FILETYPE)
            m_lFileType = value
        End Set
    End Property
    Private m_lFileType As PRFETCHFILE_FILETYPE

    ''' <summary>
    ''' FetchFile does not reset this at the start of a call, so read it only when the call returned
    ''' 1.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property
    Private m_strErrorMessage As String = "" ' Error messages


    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property
    Private m_lErrorCode As Integer


    ''' <summary>
    ''' Only BreakOutPayLoad sets this, from a fetch-file reply that parsed correctly; every other
    ''' outcome leaves the previous value in place.
    ''' </summary>
    Public ReadOnly Property lNoFilesProcessed() As Integer
        Get
            lNoFilesProcessed = m_lNoFilesProcessed
        End Get
    End Property
    Private m_lNoFilesProcessed As Integer


    Public ReadOnly Property lNoRecordsProcessed() As Integer
        Get
            lNoRecordsProcessed = m_lNoRecordsProcessed
        End Get
    End Property
    Private m_lNoRecordsProcessed As Integer

    ''' <summary>
    ''' Must be set and logged in before FetchFile is called. It also supplies the client and
    ''' merchant IDs for the header and does the sending and receiving.
    ''' </summary>
    Public Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property
    Private _session As PRClientSession

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns 0 only when a fetch-file reply was parsed; every other path leaves lRetVal at 1 and
    ''' logs the error code and message. The ElseIf chain stops at the first check that fails, so
    ''' only one error is recorded.
    ''' </summary>
    Public Function FetchFile() As Integer
        Const FCT_NAME As String = "PRClientFetchFile.FetchFile"

        Dim lRetVal As Integer
        Dim oHeader As TPRHeaderPkt

        Dim strHeader As String = ""
        Dim strPayLoad As String = ""
        Dim strRspPacket As String = ""
        Dim strRspPayLoad As String = ""

        Try
            lRetVal = 1
            oHeader = New TPRHeaderPkt(_session)

            ' Need to have a session object
            If (Session Is Nothing) Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

                ' Validate we are logged in to payrouter
            ElseIf (Not Session.IsClientLoggedIn()) Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

                ' Check if connection is intact
            ElseIf (Session.IsConnectionIntact("") <> 0) Then
                m_strErrorMessage = Session.strErrorMessage
                m_lErrorCode = Session.lErrorCode

                ' Offline message store not supported for this request type
            ElseIf (Session.InOfflineMode()) Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

                ' Build the Request payload
            ElseIf BuildPayLoad(strPayLoad) = 0 Then
                With oHeader
                    .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_FETCHFILE
                    ' The header carries the payload length so that the header and the payload can
                    ' be sent below as one joined string.
                    .lPayLoadLength = VB6Wrapper.Len(strPayLoad)
                    .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    .lAttempt = 1
                    .lPktErrorCode = 0
                    .strClientId = Session.GetCurrentClientID()
                    .strMerchantId = Session.GetCurrentMerchantID()
                End With

                ' Build the header packet
                If (oHeader.BuildPacket(strHeader, False) <> 0) Then
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorCode = oHeader.lErrorCode

                ElseIf (Session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_FETCHFILE, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_FETCHFILE, strHeader & strPayLoad,
                                       strRspPacket, strRspPayLoad, False, Nothing) <> 0) Then
                    ' Failed
                    m_strErrorMessage = Session.strErrorMessage
                    m_lErrorCode = Session.lErrorCode

                    ' Packet sent successfully among with its required response handle the response
                ElseIf (oHeader.BreakOutPacket(strRspPacket) <> 0) Then
                    ' Failed
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorCode = oHeader.lErrorCode

                Else
                    ' Process according to response type
                    Select Case oHeader.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            ' Payrouter is passing back an error condition - no payload
                            If (Session.BreakoutErrorMessage(strRspPayLoad, m_strErrorMessage) <> 0) Then
                                ' Failed - could not breakout the error message
                                ' assume generic PayRouter connection failure
                                m_strErrorMessage = Session.strErrorMessage
                                m_lErrorCode = Session.lErrorCode
                            Else
                                ' The message text comes from the reply payload, and the code
                                ' comes from the reply header.
                                m_lErrorCode = oHeader.lPktErrorCode
                            End If
                            ' The filtered code and message are written back over the same two
                            ' fields.
                            Session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            ' PayRouter is stopping operations, as is client - Not an error, informational only
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_FETCHFILE
                            ' Connection to PayRouter seems to be Ok
                            lRetVal = BreakOutPayLoad(strRspPayLoad)

                        Case Else

                            ' Received something totally unexpected
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                    End Select
                End If

            End If

            ' Logging happens only on failure, including when BreakOutPayLoad failed, because its
            ' 1 is kept in lRetVal.
            If lRetVal = 1 Then
                ' Logging
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch oExcept As Exception
            ' Any exception, including one raised by the session or the header object, is reported
            ' with the method name, and the method returns 1.
            m_strErrorMessage = FCT_NAME & "() Failed - " & oExcept.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetVal = 1
        Finally

        End Try

        Return lRetVal

    End Function

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Fills strPacket with a CSV record that holds the file format and the file type as decimal
    ''' text. Returns 0 on success and 1 on failure.
    ''' </summary>
    Private Function BuildPayLoad(ByRef strPacket As String) As Integer

        Const FCT_NAME As String = "PRClientFetchFile.BuildPayload"

        Dim lRetVal As Integer = 0
        Dim oCSVBuilder As CSVRecord
        ' Indexes 0 and 1 are filled, and BuildPacket is told REQPKT_FLDCNT (2) fields.
        Dim strFields(2) As String

        Try
            lRetVal = 1

            oCSVBuilder = New CSVRecord

            ' For example, a format of 7 or -1 fails the range check and is sent as "0", while a
            ' format of 2 is sent as "2".
            If m_lFileFormat < 0 Or m_lFileFormat > PRFETCHFILE_FILEFORMAT.PRFETCHFILE_FF_FEXCOEXRATE Or m_lFileFormat = PRFETCHFILE_FILEFORMAT.PRFETCHFILE_FF_ALLFILES Then
                strFields(FLDID_REQ_FILEFORMAT) = CInt(PRFETCHFILE_FILEFORMAT.PRFETCHFILE_FF_ALLFILES)
            Else
                strFields(FLDID_REQ_FILEFORMAT) = CInt(m_lFileFormat)
            End If

            If m_lFileType < 0 Or m_lFileType > PRFETCHFILE_FILETYPE.PRFETCHFILE_FT_EXCHANGERATE Or m_lFileType = PRFETCHFILE_FILETYPE.PRFETCHFILE_FT_ALLTYPES Then
                strFields(FLDID_REQ_FILETYPE) = CInt(PRFETCHFILE_FILETYPE.PRFETCHFILE_FT_ALLTYPES)
            Else
                strFields(FLDID_REQ_FILETYPE) = CInt(m_lFileType)
            End If

            If oCSVBuilder.BuildPacket(strFields, REQPKT_FLDCNT, strPacket) <> 0 Then
                m_strErrorMessage = "Error building PayRouter Fetch File Payload Packet"
                m_lErrorCode = ERRNO_PRFETCHFILE_BUILDPAYLOAD
                Exit Try
            End If

            ' Ok were cooking.
            lRetVal = 0

        Catch oExcept As Exception
            m_strErrorMessage = FCT_NAME & "() Failed - " & oExcept.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetVal = 1
        Finally

        End Try

        Return lRetVal

    End Function

    ''' <summary>
    ''' Splits the reply payload into fields, then reads the file count from field 0 and the record
    ''' count from field 1. Returns 0 on success and 1 on failure.
    ''' </summary>
    Private Function BreakOutPayLoad(strPacket As String) As Integer

        Const FCT_NAME As String = "PRClientFetchFile.BreakOutPayload"

        Dim lRetVal As Integer
        Dim oCSVBreakout As CSVRecord
        Dim strFields(0) As String
        Dim lNoRecFlds As Short

        Try
            lRetVal = 1

            ' Create the helper object
            oCSVBreakout = New CSVRecord

            ' Break out the fields
            If oCSVBreakout.BreakOutFields(strFields, lNoRecFlds, strPacket) <> 0 Then
                m_strErrorMessage = "Error breaking out PayRouter Fetch File Payload Packet"
                m_lErrorCode = ERRNO_PRFETCHFILE_BREAKOUTPAYLOAD

                Exit Try
            End If

            ' Check no fields
            If lNoRecFlds < RSPPKT_FLDCNT Then
                m_strErrorMessage = "Invalid number of fields in PayRouter Fetch File Payload Packet"
                m_lErrorCode = ERRNO_PRFETCHFILE_TOOFEWFIELDS

                Exit Try
            End If

            ' Convert each field into a useful variable
            m_lNoFilesProcessed = TextUtils.ConvertToInt(strFields(FLDID_RSP_NOFILES))
            m_lNoRecordsProcessed = TextUtils.ConvertToInt(strFields(FLDID_RSP_NORECORDS))

            ' Let's leave now.
            lRetVal = 0

        Catch oExcept As Exception
            m_strErrorMessage = FCT_NAME & "() Failed - " & oExcept.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetVal = 1
        Finally

        End Try

        Return lRetVal

    End Function

#End Region

#Region "Private Enums, Constants and Common Variables"

    ''' <summary>
    ''' The request and the response both carry two fields, and the FLDID constants below are
    ''' zero-based indexes into those field arrays.
    ''' </summary>
    Private Const REQPKT_FLDCNT As Short = 2

    Private Const RSPPKT_FLDCNT As Short = 2

    Private Const FLDID_REQ_FILEFORMAT As Short = 0
    Private Const FLDID_REQ_FILETYPE As Short = 1

    Private Const FLDID_RSP_NOFILES As Short = 0
    Private Const FLDID_RSP_NORECORDS As Short = 1

#End Region

End Class
