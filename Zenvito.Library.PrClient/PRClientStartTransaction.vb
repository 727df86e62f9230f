' Opens a card transaction on the terminal over a logged-in PayRouter session and records which
' card entry methods the reply allows. StartTransaction checks the session, then calls
' BuildPayload. BuildPayload may first prompt the terminal for a gratuity or donation, then fills
' a CSV request whose field count grows with the session's protocol version. The request goes out
' behind a header through SendAndReceive, and BreakOutPayload parses a start transaction reply
' into the response code, the entry bitmap and, from v4_6, terminal data stored back in the
' session. Any failure marks card removal status as error, and failures outside the Catch also log
' the client out. Callers then read lResponseCode, IsDataEntryTypeSupported and the error
' properties.
Option Strict Off
Option Explicit On
Imports Zenvito.Library.Communications
Public Class PrClientStartTransaction

    ''' <summary>
    ''' Set on every failure path by all methods here and never cleared on success, so read them
    ''' only after StartTransaction returns 1.
    ''' </summary>
    Private m_strErrorMessage As String
    Private m_lErrorCode As Long
    ''' <summary>
    ''' AUTHORISED is 0 and DECLINED is 1. ACCEPTED has the same value as AUTHORISED, so the two
    ''' names compare equal.
    ''' </summary>
    Public Enum PRSTARTTRANS_RESPONSECODE
        PRSTARTTRANS_RC_AUTHORISED
        PRSTARTTRANS_RC_DECLINED
        ' Aliases of 028
        PRSTARTTRANS_RESPONSECODE_ACCEPTED = PRSTARTTRANS_RC_AUTHORISED
    End Enum
    ''' <summary>
    ''' Written only by the below-v3_9 shortcut and by BreakOutPayload. Until then it holds its
    ''' default, AUTHORISED.
    ''' </summary>
    Private m_lResponseCode As PRSTARTTRANS_RESPONSECODE
    ''' <summary>
    ''' Bits follow the DE_* constants below, and IsDataEntryTypeSupported tests them.
    ''' </summary>
    Private m_lDataEntryTypeBitmap As Long

    Private _session As PRClientSession
    Private m_strPrLocaleId As String = ""
    ''' <summary>
    ''' Set only when the donation prompt runs and not reset by later calls. BuildPayload's donation
    ''' field test can therefore see a code left by an earlier call on this instance.
    ''' </summary>
    Private _donationPromptResponseCode As PRClientTransInfo.PRTRANSINFO_RESPONSECODE


    ''' <summary>
    ''' Request field counts per protocol version. BuildPayload picks the highest version not above
    ''' the session's and sizes the field array from it, so each field index must stay below the
    ''' count of every version that fills it.
    ''' </summary>
    Private Enum StartTransactionRequestFieldCount
        FieldCount_v36 = 8
        FieldCount_v40 = 9
        FieldCount_v42 = 10
        FieldCount_v45 = 12
        FieldCount_v46 = 14
        FieldCount_v60 = 16
        FieldCount_v71 = 17
        FieldCount_v74 = 18
        FieldCount_v80 = 19
        FieldCount_v91 = 20
        FieldCount_v95 = 21
    End Enum

    ''' <summary>
    ''' Reply field counts. BreakOutPayload rejects a reply with fewer fields than FLDCNT_RSP, the
    ''' v3_6 count of 2.
    ''' </summary>
    Private Enum StartTransactionResponseFieldCount
        FieldCount_v36 = 2
        FieldCount_v46 = 5
    End Enum

    Private Const FLDCNT_REQ As Short = StartTransactionRequestFieldCount.FieldCount_v40
    Private Const FLDCNT_RSP As Short = StartTransactionResponseFieldCount.FieldCount_v36

    ''' <summary>
    ''' Position of each request field. A field is written only when its index fits the array for
    ''' the session's version, and fields a version skips are left unset.
    ''' </summary>
    Private Const FLDID_REQ_CURRCODE As Short = 0
    Private Const FLDID_REQ_SALEAMOUNT As Short = 1
    Private Const FLDID_REQ_CASHAMOUNT As Short = 2
    Private Const FLDID_REQ_GRATUITYAMOUNT As Short = 3
    Private Const FLDID_REQ_TRANSTYPE As Short = 4
    Private Const FLDID_REQ_MERCHNAME As Short = 5
    Private Const FLDID_REQ_MERCHADDR As Short = 6
    Private Const FLDID_REQ_POSFEATURES As Short = 7
    Private Const FLDID_REQ_FORCEONLINE As Short = 8
    Private Const FLDID_REQ_LANGUAGE As Short = 9
    Private Const FLDID_REQ_DATAENTRYBITMAP As Short = 10
    Private Const FLDID_REQ_CHIPSWIPEMODE As Short = 11
    Private Const FLDID_REQ_PEDAUTHDATA As Short = 12
    Private Const FLDID_REQ_KEYSLOTINDEX As Short = 13
    Private Const FLDID_REQ_ONLINEPININDEX As Short = 14
    Private Const FLDID_REQ_TRANSACTIONSETTINGS As Short = 15
    Private Const FLDID_REQ_SUPPORTEDCARDSCHEMES As Short = 16
    Private Const FLDID_REQ_CARDSCHEMEPINSLOT As Short = 17
    Private Const FLDID_REQ_PRLOCALEID As Short = 18
    Private Const FLDID_REQ_DONATIONAMOUNT As Short = 19
    Private Const FLDID_REQ_SUPPORTEDDATAENTRIES As Short = 20

    ''' <summary>
    ''' Positions in the reply. Indices 2 to 4 are read only from v4_6.
    ''' </summary>
    Private Const FLDID_RSP_RESPCODE As Short = 0
    Private Const FLDID_RSP_DATAENTRYTYPE As Short = 1
    Private Const FLDID_RSP_PEDAUTHDATA As Short = 2
    Private Const FLDID_RSP_SERIALNUMBER As Short = 3
    Private Const FLDID_RSP_PTID As Short = 4

    ''' <summary>
    ''' Reply letter for authorised; any other value is taken as declined.
    ''' </summary>
    Private Const ID_RESPONSECODE As String = "A"

    ''' <summary>
    ''' Entry method flags, shared by the request bitmap and the reply bitmap: keyed 1, swiped 2,
    ''' dipped 4, tapped 8.
    ''' </summary>
    Private Const DE_KEYED As Integer = &H1
    Private Const DE_SWIPED As Integer = &H2
    Private Const DE_DIPPED As Integer = &H4
    Private Const DE_TAPPED As Integer = &H8


    ''' <summary>
    ''' Returns 0 when the terminal reply was read or the protocol is below v3_9, else 1. A declined
    ''' reply still returns 0, so callers must also check lResponseCode.
    ''' </summary>
    Public Function StartTransaction(ByVal strCurrencyCode As String, ByVal lSaleAmount As Long, ByVal lCashAmount As Long, ByVal lGratuityAmount As Long, ByVal lTransactionType As PRClientTransInfo.PRTRANSINFO_TRANSTYPES, ByVal strMerchantName As String, ByVal strMerchantAddress As String,
                                     ByVal strLanguage As String, ByVal bKeyedEntry As Boolean, ByVal bSwipeEntry As Boolean, ByVal bChipEntry As Boolean, ByVal bTapEntry As Boolean, ByVal transactionSettings As String, donationAmount As Long, charityName As String) As Long

        Dim strSendPacket As String = ""
        Dim strSendPayLoad As String = ""
        Dim strResponsePacket As String = ""
        Dim strResponsePayload As String = ""

        Try
            'Initialise
            Const FUNCTION_RETURN_FAILED As Int64 = 1
            Const FUNCTION_RETURN_SUCCESS As Int64 = 0
            ' Stays 1 unless the below-v3_9 shortcut or a parsed start transaction reply sets it.
            StartTransaction = FUNCTION_RETURN_FAILED

            'Reset inactivity timer
            If Not _session Is Nothing Then _session.ClearRemoveCardStatus()

            'Validate session
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

                'Check Pr Client is Logged into Pr
            ElseIf Not _session.IsClientLoggedIn Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

            ElseIf _session.IsConnectionIntact("") Then
                ' Reached when IsConnectionIntact returns nonzero. With Option Strict Off the
                ' numeric result is read as a Boolean, so any nonzero value counts as broken.
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

            ElseIf _session.Parameters.lSmProtocolVersion.Version < ProtocolVersion.SupportedVersions.v3_9 Then
                ' Below v3_9 no request goes to the terminal. The transaction is treated as
                ' authorised with bitmap 7, so keyed, swiped and dipped are allowed and tapped
                ' is not.
                m_lResponseCode = PRSTARTTRANS_RESPONSECODE.PRSTARTTRANS_RC_AUTHORISED
                m_lDataEntryTypeBitmap = 7
                TPRClientLog.Logit("Smartmanager protocol version < 3.9, not doing StartTransaction request to ped", False)
                StartTransaction = FUNCTION_RETURN_SUCCESS

            ElseIf BuildPayload(strSendPayLoad, strCurrencyCode, lSaleAmount, lCashAmount, lGratuityAmount, lTransactionType, strMerchantName, strMerchantAddress, strLanguage, bKeyedEntry, bSwipeEntry, bChipEntry, bTapEntry, transactionSettings, donationAmount, charityName) = FUNCTION_RETURN_SUCCESS Then

                'Create start transaction request packet
                Dim oHeaderPacket As New TPRHeaderPkt(_session)
                ' The header is built only after BuildPayload succeeded, because the payload
                ' length comes from the finished CSV text.
                oHeaderPacket.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTTRANSACTION
                oHeaderPacket.lPayLoadLength = Len(strSendPayLoad)
                oHeaderPacket.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                oHeaderPacket.lAttempt = 1
                oHeaderPacket.lPktErrorCode = 0
                ' Client and merchant come from the session's current login, not from the caller.
                oHeaderPacket.strClientId = _session.GetCurrentClientID
                oHeaderPacket.strMerchantId = _session.GetCurrentMerchantID
                ' Nonzero results from BuildPacket, SendAndReceive and BreakOutPacket are read as
                ' True and end the chain with that object's error fields. The Boolean passed to
                ' SendAndReceive is True only in the TCP/IP comms operating mode.
                If oHeaderPacket.BuildPacket(strSendPacket, False) Then
                    m_strErrorMessage = oHeaderPacket.strErrorMessage
                    m_lErrorCode = oHeaderPacket.lErrorCode

                    'Send message
                ElseIf _session.SendAndReceive(65, 21,
                                           strSendPacket & strSendPayLoad, strResponsePacket, strResponsePayload,
                                           IIf(_session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS, True, False), Nothing) Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                    'Breakout packet into its component parts
                ElseIf oHeaderPacket.BreakOutPacket(strResponsePacket) Then
                    m_strErrorMessage = oHeaderPacket.strErrorMessage
                    m_lErrorCode = oHeaderPacket.lErrorCode

                Else
                    ' The same header object now holds the parsed reply, so lPacketType is the
                    ' reply's type.
                    Select Case oHeaderPacket.lPacketType

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            'Decode error code and message
                            If _session.BreakoutErrorMessage(strResponsePayload, m_strErrorMessage) Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                ' Message comes from the payload, code from the reply header.
                                m_lErrorCode = oHeaderPacket.lPktErrorCode
                            End If

                            'Check is 'session timed out' and if so, create appropriate error info
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STARTTRANSACTION
                            'Breakout the payload and populate return values
                            StartTransaction = BreakOutPayload(strResponsePayload)

                        Case Else
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                    End Select
                End If
            End If

            'Check if error was returned
            If StartTransaction = FUNCTION_RETURN_FAILED Then
                ' Any failure outside the Catch ends the login. The error code is handed to a new
                ' PRClientLogin on the same session before Logout, then the error is logged and
                ' card removal status is set to error.
                Dim oLogin As New PRClientLogin With {.Session = _session}
                oLogin.SetStartTransactionErrorCode(m_lErrorCode)
                oLogin.Logout()

                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                ' Null-conditional, so no call is made when there is no session.
                _session?.SetRemoveCardStatusToError()
            End If

        Catch excep As Exception
            ' An exception only records the error and marks card removal status; no logout and no
            ' log line happen on this path.
            m_strErrorMessage = "PRClientStartTransaction.StartTransaction() Failed - " & excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            StartTransaction = 1
            _session?.SetRemoveCardStatusToError()

        End Try

    End Function

    ''' <summary>
    ''' Runs the optional gratuity and donation prompts on the terminal, then writes the request
    ''' fields for the session's protocol version into strOutPayload. Returns 0 or 1.
    ''' </summary>
    Private Function BuildPayload(ByRef strOutPayload As String, ByVal strCurrencyCode As String, ByVal lSaleAmount As Long, ByVal lCashAmount As Long, ByVal lGratuityAmount As Long, ByVal lTransactionType As PRClientTransInfo.PRTRANSINFO_TRANSTYPES, ByVal strMerchantName As String, ByVal strMerchantAddress As String, ByVal strLanguage As String, ByVal bKeyedEntry As Boolean, ByVal bSwipeEntry As Boolean, ByVal bChipEntry As Boolean, ByVal bTapEntry As Boolean, ByVal transactionSettings As String, donationAmount As Long, charityName As String) As Long
        Dim strFields() As String
        Dim oCSV As Common.CSVRecord
        Dim lFieldCount As Int32 = 0
        Dim lDataEntryBitmap As Int32 = 0

        Try
            'Initialise
            Const FUNCTION_RETURN_FAILED As Int64 = 1
            Const FUNCTION_RETURN_SUCCESS As Int64 = 0
            ' Fails unless every step below finishes. The gratuity and donation prompts return
            ' early with 1 after requesting card removal.
            BuildPayload = FUNCTION_RETURN_FAILED


            'Do Gratuity if enabled and transaction is a sale
            If lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE And Not Session.Parameters.GratuityPromptType = 0 Then
                ' The terminal is asked for a gratuity only from v7_3, only while
                ' GratuityRequestSent is False, and only when the caller passed no gratuity.
                ' Otherwise the passed amount is stored in the session parameters.
                If Session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_3 AndAlso Not Session.Parameters.GratuityRequestSent AndAlso lGratuityAmount = 0 Then
                    ' On this path the terminal's amount replaces lGratuityAmount and goes into
                    ' the gratuity field; Parameters.GratuityAmount is not written here.
                    Dim prClientPedGratuityRequest As New PRClientPedGratuityRequest(_session)
                    ' A nonzero result from GratuityRequest counts as failure: the error is logged
                    ' and saved, card removal is requested, and StartTransaction will then log
                    ' out.
                    If prClientPedGratuityRequest.GratuityRequest(strCurrencyCode, lSaleAmount.ToString) Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Error occurred calling _prClientPedGratuityRequest.GratuityRequest", 0, Nothing, -1)
                        m_strErrorMessage = prClientPedGratuityRequest.ErrorInformation.ErrorMessage
                        m_lErrorCode = ERRNO_GRATUITY_REQUEST_ERROR

                        Dim OfflineCardRemoval As New PRClientRemoveCard With {.Session = _session}
                        OfflineCardRemoval.RemoveCard()

                        Return FUNCTION_RETURN_FAILED
                    End If
                    ' Example: if the terminal returns 250, field 3 is sent as 250 instead of the
                    ' 0 passed in.
                    lGratuityAmount = Convert.ToInt64(prClientPedGratuityRequest.GratuityAmount)
                Else
                    ' The passed gratuity is kept in the session parameters whenever no prompt
                    ' runs, including below v7_3 and once GratuityRequestSent is True.
                    _session.Parameters.GratuityAmount = lGratuityAmount.ToString()
                End If
            End If

            'Do Donation if enabled and transaction is a sale
            If lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE And Session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_1 And donationAmount > 0 AndAlso Not Session.Parameters.DonationRequestSent Then
                ' The donation prompt runs only for a sale from v9_1, with a positive donation
                ' amount, while DonationRequestSent is False.
                Dim prClientPedDonationPrompt As New PrClientPedDonationPrompt(_session)
                ' Failure follows the gratuity path: log, save the error, request card removal and
                ' return 1.
                If prClientPedDonationPrompt.DonationPrompt(strCurrencyCode, donationAmount.ToString(), charityName) Then
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Error occurred calling prclientPedDonationPrompt.DonationPrompt", 0, Nothing, -1)
                    m_strErrorMessage = prClientPedDonationPrompt.ErrorInformation.ErrorMessage
                    m_lErrorCode = ERRNO_DONATIONPROMPT_REQUEST_ERROR

                    Dim OfflineCardRemoval As New PRClientRemoveCard With {.Session = _session}
                    OfflineCardRemoval.RemoveCard()

                    Return FUNCTION_RETURN_FAILED
                End If
                ' Saved for the donation field below and for DonationPromptResponseCode.
                _donationPromptResponseCode = prClientPedDonationPrompt.ResponseCode
            End If

            'Build fields
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_5 Then
                ' Versions are tested from newest down, so the first match wins. For example,
                ' v4_5 gives 12 fields, indices 0 to 11, which covers the data entry bitmap
                ' and chip swipe mode but not PED auth data.
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v95
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_1 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v91
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_0 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v80
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_4 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v74
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_1 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v71
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v60
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v46
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_5 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v45
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_2 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v42
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_0 Then
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v40
            Else
                lFieldCount = StartTransactionRequestFieldCount.FieldCount_v36
            End If
            ' The array has exactly lFieldCount slots, indices 0 to lFieldCount - 1. Slots not
            ' written below stay Nothing when handed to BuildPacket.
            ReDim strFields(lFieldCount - 1)
            oCSV = New Common.CSVRecord

            'Create pay load
            strFields(FLDID_REQ_CURRCODE) = strCurrencyCode
            ' With Option Strict Off the Long amounts become their decimal text, so 1250 is sent
            ' as "1250".
            strFields(FLDID_REQ_SALEAMOUNT) = lSaleAmount
            strFields(FLDID_REQ_CASHAMOUNT) = lCashAmount
            strFields(FLDID_REQ_GRATUITYAMOUNT) = lGratuityAmount
            strFields(FLDID_REQ_MERCHNAME) = strMerchantName
            strFields(FLDID_REQ_MERCHADDR) = strMerchantAddress
            ' FORCEONLINE is written only when offline; online it stays unset.
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_0 AndAlso _session.InOfflineMode Then
                strFields(FLDID_REQ_FORCEONLINE) = "N" ' Always try to go online, if offline let SM handle it
            End If
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_2 Then
                strFields(FLDID_REQ_LANGUAGE) = strLanguage
            End If
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_5 Then
                ' Example: keyed, chip and tap on a sale give 1 Or 4 Or 8 = 13. On a pre-auth sale
                ' without bContactlessPreAuthAllowed, tap is dropped and the bitmap is 5.
                lDataEntryBitmap = 0
                If bKeyedEntry Then lDataEntryBitmap = lDataEntryBitmap Or DE_KEYED
                If bSwipeEntry Then lDataEntryBitmap = lDataEntryBitmap Or DE_SWIPED
                If bChipEntry Then lDataEntryBitmap = lDataEntryBitmap Or DE_DIPPED

                If lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE Then
                    If _session.Parameters.bContactlessPreAuthAllowed Then
                        If bTapEntry Then lDataEntryBitmap = lDataEntryBitmap Or DE_TAPPED
                    End If
                Else
                    If bTapEntry Then lDataEntryBitmap = lDataEntryBitmap Or DE_TAPPED
                End If

                strFields(FLDID_REQ_DATAENTRYBITMAP) = lDataEntryBitmap
                strFields(FLDID_REQ_CHIPSWIPEMODE) = _session.Parameters.lChipSwipeMode 'this has to be sent to the last one in the pack to try a swipe, last one is the compatibility mode

            End If

            ' The refund types are PREAUTHREFUND, FINALREFUND and REFUND. Every other type sends
            ' the POS features unchanged.
            If (((lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND)) Or (lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND) Or (lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND)) Then
                'Go Online and Options to not allow contactless for refunds
                If _session.Parameters.bContactlessRefunds Then
                    strFields(FLDID_REQ_POSFEATURES) = _session.GetPosFeatures
                Else
                    ' The mask &HEFFFFFFF clears only bit 28 (value &H10000000) and keeps every
                    ' other bit.
                    strFields(FLDID_REQ_POSFEATURES) = _session.GetPosFeatures And &HEFFFFFFF
                End If
            Else
                strFields(FLDID_REQ_POSFEATURES) = _session.GetPosFeatures
            End If


            ' Once off
            Select Case lTransactionType
                ' Types not listed here, such as FINALREFUND, leave field 4 unset.
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
                    strFields(FLDID_REQ_TRANSTYPE) = "A"
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
                    strFields(FLDID_REQ_TRANSTYPE) = "B"
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
                    strFields(FLDID_REQ_TRANSTYPE) = "C"
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALEADVISE
                    strFields(FLDID_REQ_TRANSTYPE) = "E"
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHPARTIAL
                    strFields(FLDID_REQ_TRANSTYPE) = "D"
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                    strFields(FLDID_REQ_TRANSTYPE) = "N"
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
                    strFields(FLDID_REQ_TRANSTYPE) = "F"
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_ACCOUNTVERIFICATION
                    strFields(FLDID_REQ_TRANSTYPE) = "V"
            End Select

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                'Create random data 
                _session.SetPedAuthenticationData(_session.GetRandomData())
                ' The random data is stored in the session first and then read back, so the field
                ' and the session hold the same value. BreakOutPayload later overwrites it with
                ' the terminal's reply.
                strFields(FLDID_REQ_PEDAUTHDATA) = _session.GetPedAuthenticationData
                strFields(FLDID_REQ_KEYSLOTINDEX) = _session.GetKeySlotIndex()
            End If

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0) Then
                strFields(FLDID_REQ_ONLINEPININDEX) = _session.GetOnlinePinIndex()
            End If

            ' v6_9 has no count of its own and falls under the v6_0 count of 16, whose last index,
            ' 15, is this field.
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_9 Then
                strFields(FLDID_REQ_TRANSACTIONSETTINGS) = transactionSettings
            End If

            ' Each later version fills exactly the index equal to the previous count: v7_1 (17)
            ' fills 16, v7_4 (18) fills 17, v8_0 (19) fills 18, v9_1 (20) fills 19 and v9_5 (21)
            ' fills 20.
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_1 Then
                strFields(FLDID_REQ_SUPPORTEDCARDSCHEMES) = _session.SupportedCardSchemes
            End If

            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_4 Then
                strFields(FLDID_REQ_CARDSCHEMEPINSLOT) = _session.CardSchemePinSlots
            End If

            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_0 Then
                ' Taken from the session, not from this class's PrLocaleId property.
                strFields(FLDID_REQ_PRLOCALEID) = _session.PrLocaleId
            End If

            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_1 Then
                ' The amount is sent if a donation prompt on this instance was authorised or the
                ' parameters mark the donation accepted. Otherwise an empty field is sent.
                If (_donationPromptResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED) Or _session.Parameters.DonationAccepted Then
                    strFields(FLDID_REQ_DONATIONAMOUNT) = donationAmount
                Else
                    strFields(FLDID_REQ_DONATIONAMOUNT) = ""
                End If
            End If

            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_5 Then
                ' An empty or Nothing list is sent as "0".
                If Not String.IsNullOrEmpty(_session.SupportedDataEntries) Then
                    strFields(FLDID_REQ_SUPPORTEDDATAENTRIES) = _session.SupportedDataEntries
                Else
                    strFields(FLDID_REQ_SUPPORTEDDATAENTRIES) = "0"
                End If
            End If

            ' lFieldCount tells BuildPacket how many slots to pack, matching the array size.
            oCSV.BuildPacket(strFields, lFieldCount, strOutPayload)
            BuildPayload = FUNCTION_RETURN_SUCCESS

        Catch excep As Exception
            m_strErrorMessage = "PRClientStartTransaction.BuildPayload() Failed - " & excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPayload = 1

        End Try

    End Function

    ''' <summary>
    ''' Reads the reply into the response code and the data entry bitmap. From v4_6 it also
    ''' stores the terminal's PED auth data, serial number and PTID in the session. Returns "0"
    ''' or "1" as a String.
    ''' </summary>
    Private Function BreakOutPayload(ByVal strPayload As String) As String
        Dim strFields(-1) As String
        Dim lFieldCount As Int32
        Try
            BreakOutPayload = 1

            'CSV break payload into its component parts
            Dim oCSV As New Common.CSVRecord
            ' Fewer than two fields is rejected. From v4_6, indices 2 to 4 are also read, so those
            ' replies are expected to carry five fields.
            oCSV.BreakOutFields(strFields, lFieldCount, strPayload)
            If lFieldCount < FLDCNT_RSP Then
                m_strErrorMessage = "Error breaking Smart Manager start transaction packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKSTARTTRANSACTION
                Exit Function
            End If

            'Save data entry bitmap
            If strFields(FLDID_RSP_RESPCODE) = ID_RESPONSECODE Then
                m_lResponseCode = PRSTARTTRANS_RESPONSECODE.PRSTARTTRANS_RC_AUTHORISED
            Else
                m_lResponseCode = PRSTARTTRANS_RESPONSECODE.PRSTARTTRANS_RC_DECLINED
            End If
            ' The bitmap text is converted with TextUtils.ConvertToInt. For example, "7" allows
            ' keyed, swiped and dipped.
            m_lDataEntryTypeBitmap = Common.TextUtils.ConvertToInt(strFields(FLDID_RSP_DATAENTRYTYPE))
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                ' The terminal's PED auth data replaces the random data that BuildPayload set.
                _session.SetPedAuthenticationData(strFields(FLDID_RSP_PEDAUTHDATA))
                _session.SetPedSerialNumber(strFields(FLDID_RSP_SERIALNUMBER))
                _session.SetPedPtid((strFields(FLDID_RSP_PTID)))
            End If

            BreakOutPayload = 0

        Catch excep As Exception
            m_strErrorMessage = "PRClientStartTransaction.breakOutPayload() Failed - " & excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPayload = 1

        End Try

    End Function

    ''' <summary>
    ''' Each case ANDs the bitmap with one flag and converts the result to Boolean, so any set bit
    ''' gives True. Case Else covers tapped and any other entry value. Example: bitmap 7 gives True
    ''' for keyed and False for tapped.
    ''' </summary>
    Public Function IsDataEntryTypeSupported(ByVal lDataEntry As PRClientTransInfo.PRTRANSINFO_DATAENTRY) As Boolean
        Select Case lDataEntry
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                IsDataEntryTypeSupported = m_lDataEntryTypeBitmap And DE_KEYED
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                IsDataEntryTypeSupported = m_lDataEntryTypeBitmap And DE_SWIPED
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                IsDataEntryTypeSupported = m_lDataEntryTypeBitmap And DE_DIPPED
            Case Else
                IsDataEntryTypeSupported = m_lDataEntryTypeBitmap And DE_TAPPED
        End Select
    End Function

    'Property for error message and code
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Long
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property lResponseCode() As PRSTARTTRANS_RESPONSECODE
        Get
            lResponseCode = m_lResponseCode
        End Get
    End Property

    ''' <summary>
    ''' Must be set before StartTransaction. Nothing gives the "must start client" error.
    ''' </summary>
    Public Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored here; the request field takes the locale from the session instead.
    ''' </summary>
    Public Property PrLocaleId As String
        Get
            Return m_strPrLocaleId
        End Get
        Set(value As String)
            m_strPrLocaleId = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the last donation prompt result on this instance and is unchanged when no prompt ran.
    ''' </summary>
    Public ReadOnly Property DonationPromptResponseCode As PRClientTransInfo.PRTRANSINFO_RESPONSECODE
        Get
            Return _donationPromptResponseCode
        End Get
    End Property
End Class
