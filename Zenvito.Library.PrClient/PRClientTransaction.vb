' Authorises, saves and cancels card transactions, and answers PIN-entry bypass requests, for a
' logged-in client session, either by exchanging header-plus-payload packets with the server or,
' in offline mode, by recording them locally through TPROfflineTransaction. Every public entry
' point follows the same sequence: check the session, choose a route (offline, fuel, or the
' standard online exchange), build the payload and then the header, call SendAndReceive, break out
' the reply header, and switch on the reply packet type. All methods share one PRClientSession,
' set through the Session property before any call, and they share the error code and message
' fields that each failure path fills in. After an authorisation or PIN-bypass result,
' AuthTransaction and PinEntryBypass write a local confirmation record and update the offline
' totals file. AuthTransaction may first run an automatic DCC enquiry and prompt, which can change
' the amount and currency before the request is built.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Zenvito.Library.Common
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.PrClient.PRClientTransInfo

''' <summary>
''' COM-creatable class. Callers set Session, call AuthTransaction, SaveTransaction,
''' CancelTransaction or PinEntryBypass, and read strErrorMessage/lErrorCode when the result is not
''' 0. Each call creates new packet helper objects, so no packet state carries over between calls;
''' only the error fields and the session reference persist.
''' </summary>
<ComClass("197F3C81-542C-4E58-882F-08A685CE8311", "B7B1B6DD-E430-4EEE-998F-ED613B8F42ED", "2A85259D-4AC5-4244-B14A-E7093395E90B")> _
Public Class PRClientTransaction
    ''' <summary>
    ''' 0 and 1 are the base results, but AuthTransaction and the fuel authorisation helpers can
    ''' also return 2, 3, 4 or 5. Callers must therefore compare against specific values, not treat
    ''' every non-zero value as a plain failure.
    ''' </summary>
    Private Const RETURNCODE_SUCCEEDED As Integer = 0
    Private Const RETURNCODE_FAILED As Integer = 1
    ' Public Interface for managing ClientTransaction

    ' The following GUIDs define the COM identity of this class and its interfaces. 
    ' If you change them, existing clients will no longer be able to access the class.
    Public Const ClassId As String = "197F3C81-542C-4E58-882F-08A685CE8311"
    ''' <summary>
    ''' These constants repeat the GUIDs passed to the ComClass attribute above; the two sets must
    ''' stay identical.
    ''' </summary>
    Public Const InterfaceId As String = "B7B1B6DD-E430-4EEE-998F-ED613B8F42ED"
    Public Const EventsId As String = "2A85259D-4AC5-4244-B14A-E7093395E90B"

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters; otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.

    ' An error message available if error status returned
    Private m_strErrorMessage As String

    ' An error code available if error status returned
    Private m_lErrorCode As Integer

    ' E2EE Info
    Private m_oExtraInfo As TPRExtraPacketData

    ''' <summary>
    ''' Choice passed to PinEntryBypass. Online it becomes the one-character payload from
    ''' PINBYPASS_ALLOWED/PINBYPASS_NOTALLOWED. Offline it becomes
    ''' TPRExtraPacketData.bAllowPinBypass.
    ''' </summary>
    Public Enum PRTRANS_PINBYPASS
        PRTRANS_PB_ALLOWPINBYPASS
        PRTRANS_PB_DISALLOWPINBYPASS
    End Enum

    ''' <summary>
    ''' Single-character payloads for the pin-bypass response packet. Only the allow value selects
    ''' "A"; BuildPacket maps any other enum value to "D".
    ''' </summary>
    Private Const PINBYPASS_ALLOWED As String = "A"
    Private Const PINBYPASS_NOTALLOWED As String = "D"

    ''' <summary>
    ''' Shared by every operation and passed into each packet, offline, fuel and confirmation
    ''' helper. It must be assigned through Session before a public method is called. Those methods
    ''' test it for Nothing, but some of them build helpers from it before that test.
    ''' </summary>
    Private _session As PRClientSession

    ''' <summary>
    ''' Only the message is initialised. m_lErrorCode keeps the Integer default of 0 until a failure
    ''' path sets it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_strErrorMessage = ""
    End Sub

    ''' <summary>
    ''' Result values: 0 for an accepted authorisation reply, and 1 for failure, with details in
    ''' lErrorCode/strErrorMessage. The value 2 comes from error 12100, or from 15000 when external
    ''' swipe is on. The value 3 is returned when the server replies with a pin-bypass packet; the
    ''' caller is then expected to answer through PinEntryBypass. The value 4 comes from error
    ''' 16800, and 5 marks fall-forward. oTxInfo is filled in from the reply and may already have
    ''' been altered by DCC.
    ''' </summary>
    Public Function AuthTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oHeaderPkt As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayloadPacket As String = ""
        Dim strOutHeaderPacket As String = ""
        Dim strOutPayloadPacket As String = ""
        Dim lPayRouterStandin As Long
        Dim oPayLoadPacket As TPRPayLoadPacket
        Dim oOfflineStatus As TPROfflineStatus
        Dim oBatchNumber As PRClientBatchNumber = New PRClientBatchNumber

        Try
            ' Every path starts from failure; only a fully processed reply, or a helper's own
            ' result, replaces this value.
            lReturnValue = RETURNCODE_FAILED

            ' Logging of the request happens before any session check, so it reads
            ' _session.Parameters first.
            If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                LogTransactionRequest(oTxInfo)
            End If

            oHeaderPkt = New TPRHeaderPkt(_session)
            oPayLoadPacket = New TPRPayLoadPacket(_session)


            'No error has occurred but they have tried to do a transaction whilst removing the card previously
            'added because of the instant removal parameter. This should cause the complete to fail
            If Not (_session Is Nothing) Then
                ' Cleared at the start of each authorisation. The status is set to error again at
                ' the end when the result is 1, including when an exception is trapped, so a
                ' failed attempt leaves it marked.
                _session.ClearRemoveCardStatus()
            End If

            ' Check that session object is created
            If (_session Is Nothing) Then
                ' The guards run in a fixed order: session present, then logged in, then
                ' connection intact, then the token/offline check, then the fuel configuration
                ' checks. Only the first guard that fails records an error, and the transaction is
                ' then not attempted.
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

                ' Check client has logged in
            ElseIf Not (_session.IsClientLoggedIn()) Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

                ' Check that the session is connected any comms errors are stored in _session object
            ElseIf (_session.IsConnectionIntact("") <> RETURNCODE_SUCCEEDED) Then
                ' Connection failures are stored on the session object, so the code copies them
                ' from there instead of building its own message.
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

                'Check this is not a token transaction trying to be done offline
            ElseIf _session.IsTokenTransaction(oTxInfo.strPan, Iif(oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED, True, False)) And _session.InOfflineMode() Then
                ' A token PAN cannot be authorised offline. For authorisation, the second argument
                ' to IsTokenTransaction is true only for dipped entry; SaveTransaction and
                ' CancelTransaction pass true for keyed entry instead.
                m_strErrorMessage = "Token transaction not allowed in offline mode"
                m_lErrorCode = ERRNO_CARDTOKEN_OFFLINETXNNOTALLOWED

                'Check this terminal is allowed to work in Dalratix off line mode!
            ElseIf ((oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) And _session.Parameters.bServerSideFuelProcessingEnabled And _session.Parameters.lPrProtocolVersion.Version < ProtocolVersion.SupportedVersions.v6_0) Or ((oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) And Not _session.Parameters.bServerSideFuelProcessingEnabled And _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0) Then
                ' A fuel card is rejected when server-side fuel processing and the protocol
                ' version disagree. For example, server-side processing enabled with a protocol
                ' below v6_0 fails here, and so does server-side processing disabled with v6_0 or
                ' later.
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(97)
                m_lErrorCode = ERRNO_FUEL_FUELMISCONFIGURATION
                'Check this this Dalratix terminal is not dealing offline with a fuel transaction
            ElseIf ((oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) And _session.Parameters.bServerSideFuelProcessingEnabled And _session.InOfflineMode()) Then
                ' Server-side fuel authorisation is never attempted offline, which is why
                ' PetrolServerAuthTransaction has no offline branch of its own.
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(99)
                m_lErrorCode = ERRNO_FUEL_OFFLINENOTALLOWED

                'If petrol auth
            ElseIf (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) And Not _session.Parameters.bServerSideFuelProcessingEnabled Then
                'Set client batch number
                oTxInfo.ClientBatchNumber = oBatchNumber.GetClientBatchNumber(_session.Parameters.strConfigFileLocation)
                ' Client-side fuel route. The batch number is stored on oTxInfo before delegating,
                ' so the fuel packet and any offline record carry it. Each route that sends or
                ' records a transaction sets the batch number this way.
                lReturnValue = PetrolAuthTransaction(oTxInfo)

                'If petrol auth - Dalratix way
            ElseIf (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) And _session.Parameters.bServerSideFuelProcessingEnabled Then
                'Set client batch number
                oTxInfo.ClientBatchNumber = oBatchNumber.GetClientBatchNumber(_session.Parameters.strConfigFileLocation)
                ' Server-side fuel route, reached only when online because of the offline check
                ' above.
                lReturnValue = PetrolServerAuthTransaction(oTxInfo)

                ' Check if in offline mode, and do offline transaction if bypassing standin
            ElseIf (_session.InOfflineMode()) Then
                'Set client batch number
                oTxInfo.ClientBatchNumber = oBatchNumber.GetClientBatchNumber(_session.Parameters.strConfigFileLocation)
                ' Non-fuel offline route. PetrolAuthTransaction can also reach
                ' AuthOfflineTransaction for fuel cards.
                lReturnValue = AuthOfflineTransaction(oTxInfo)

            Else
                ' Do online transaction
                If _session.Parameters.bAutomaticDcc And ((oTxInfo.lTransactionType <> PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE And oTxInfo.lTransactionType <> PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE) Or (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE And String.IsNullOrEmpty(oTxInfo.MerchantReferenceNumber))) And TextUtils.ConvertToInt(oTxInfo.DonationAmount) = 0 Then
                    ' DCC runs only when automatic DCC is on and the donation amount converts to
                    ' 0. The type must be neither preauth sale nor final sale, or be a preauth
                    ' sale with no merchant reference number. It runs before the batch number is
                    ' set and before the payload is built, so any converted amount and currency go
                    ' into the request. Errors inside DoAutomaticDcc are trapped there and do not
                    ' stop the authorisation.
                    DoAutomaticDcc(oTxInfo)
                End If

                'Set client batch number
                oTxInfo.ClientBatchNumber = oBatchNumber.GetClientBatchNumber(_session.Parameters.strConfigFileLocation)

                If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHREQUEST, oTxInfo, strPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = oPayLoadPacket.strErrorMessage
                    m_lErrorCode = oPayLoadPacket.lErrorCode

                Else
                    ' Check standin status
                    lPayRouterStandin = CheckIfPayRouterInStandin(oTxInfo)

                    Select Case lPayRouterStandin
                        Case 0
                            'In-session transaction
                            If _session.InOfflineMode() Then
                                'No standin stage ready - Go offline
                                lReturnValue = AuthOfflineTransaction(oTxInfo)

                            Else

                                ' Build request header
                                oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                                ' The header length must be the length of the payload string built
                                ' above; the two strings are concatenated and sent as one message.
                                oHeaderPkt.lPayLoadLength = Len(strPayloadPacket)
                                oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                                oHeaderPkt.lAttempt = 1
                                oHeaderPkt.lPktErrorCode = 0
                                oHeaderPkt.strClientId = _session.GetCurrentClientID()
                                oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                                ' Each step runs only if the one before it returned 0. The first
                                ' failure copies that component's own error fields, so the
                                ' reported error names the failing stage.
                                If oHeaderPkt.BuildPacket(strHeaderPacket, False) <> RETURNCODE_SUCCEEDED Then
                                    m_strErrorMessage = oHeaderPkt.strErrorMessage
                                    m_lErrorCode = oHeaderPkt.lErrorCode

                                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_AUTHORISE, strHeaderPacket & strPayloadPacket, strOutHeaderPacket, strOutPayloadPacket, False, oTxInfo) <> RETURNCODE_SUCCEEDED Then
                                    m_strErrorMessage = _session.strErrorMessage
                                    m_lErrorCode = _session.lErrorCode

                                ElseIf oHeaderPkt.BreakOutPacket(strOutHeaderPacket) <> RETURNCODE_SUCCEEDED Then
                                    m_strErrorMessage = oHeaderPkt.strErrorMessage
                                    m_lErrorCode = oHeaderPkt.lErrorCode

                                Else
                                    '==============================================================================================
                                    ' Break out returned header packet and check it is what we are expecting to receive back
                                    '==============================================================================================
                                    Select Case oHeaderPkt.lPacketType
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                            ' When the error payload parses, the code comes from
                                            ' the reply header's packet error code and the message
                                            ' from the payload. FilterPayRouterError may then
                                            ' rewrite both in place. Because the error fields are
                                            ' passed as both input and output, the rewritten
                                            ' values replace the originals.
                                            If _session.BreakoutErrorMessage(strOutPayloadPacket, m_strErrorMessage) <> RETURNCODE_SUCCEEDED Then
                                                m_strErrorMessage = _session.strErrorMessage
                                                m_lErrorCode = _session.lErrorCode
                                            Else
                                                ' Error packet payload is error message
                                                m_lErrorCode = oHeaderPkt.lPktErrorCode
                                            End If

                                            'checking if PayRouter error can be changed
                                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                        ' The server closed the exchange, so nothing was
                                        ' authorised.
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                            m_strErrorMessage = "Connection to PayRouter closed"
                                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                                            ' Break out the returned payload packet and update txn params
                                            If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                                m_lErrorCode = oPayLoadPacket.lErrorCode
                                            Else
                                                lReturnValue = RETURNCODE_SUCCEEDED
                                            End If

                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
                                            ' The server asked for a pin-bypass decision. The
                                            ' value 3 skips the confirmation and totals work
                                            ' below; PinEntryBypass carries out that work when it
                                            ' is called to answer.
                                            lReturnValue = 3

                                        Case Else
                                            ' Unexpected packet returned
                                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                                            ' Any packet type other than error, terminate,
                                            ' authorise or pin-bypass is treated as a failure.
                                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                    End Select
                                End If
                            End If
                    End Select
                End If
            End If

            ' Failure post-processing. An error code may first be turned into a receipt-info
            ' decline, and the code may then be mapped to a special result value. Because this is
            ' the failure branch, none of these outcomes reach the confirmation file or the
            ' offline totals below.
            If lReturnValue = RETURNCODE_FAILED Then
                'If receipt info  - reformats SDK UI error feedback in this instance otherwise the result from the over-ride lookup goes through twice once with false once with true
                If (Not _session.InOfflineMode()) And (_session.Parameters.strReceiptInfoErrorCodes <> "") And Not (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) Then
                    ' The receipt-info lookup runs only when online, when receipt-info error codes
                    ' are configured, and for non-fuel cards. If the lookup matches, the result
                    ' becomes 0 with the response code forced to declined. The checks that follow
                    ' can still override that value.
                    lReturnValue = ReceiptInfoLookuponError(oTxInfo, CStr(m_lErrorCode))
                    TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                End If

                ' These specific error codes map to extra result values instead of 1. For example,
                ' 12100 gives 2 and 16800 gives 4; 15000 gives 2 only when external swipe is
                ' enabled.
                If (m_lErrorCode = 12100) Then
                    lReturnValue = 2

                ElseIf m_lErrorCode = 16800 Then
                    lReturnValue = 4

                ElseIf (m_lErrorCode = 15000) And _session.Parameters.bExternalSwipe Then
                    'we've got no way of knowing the result of this transaction
                    lReturnValue = 2
                ElseIf m_lErrorCode = 25600 Then
                    lReturnValue = 5
                    ' For fall-forward the response reason is reset to 0, so the caller sees a
                    ' result of 5 with no reason value left over from the failed attempt.
                    oTxInfo.ResponseReason = 0
                    TPRClientLog.Logit("Authorisation Response: Fall forward", False)
                End If

            Else
                'If payrouter declines a transaction but PayRouters approval Tx port says there is an error on the host then fall forward is permitted

                If ((oTxInfo.lDataEntry = PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED) Or ((oTxInfo.lDataEntry = PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) And ((oTxInfo.lTransactionMode = PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_ELECTRONIC) Or (oTxInfo.lTransactionMode = PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER)))) And
                    (oTxInfo.lResponseCode = PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED) And
                    ((oTxInfo.ResponseReason = 1) Or
                    (oTxInfo.ResponseReason = 3) Or
                    (oTxInfo.ResponseReason = 5) Or
                    (oTxInfo.ResponseReason = 6)) Then
                    ' Reached for a declined response with ResponseReason 1, 3, 5 or 6 on a tapped
                    ' card, or on a keyed electronic or mail-order transaction. The check runs for
                    ' any result other than 1, so it can also turn 3 into 5.
                    TPRClientLog.Logit("Transaction was declined but ResponseReason indicates that transaction must fall forward", False)
                    TPRClientLog.Logit(String.Format("oTxInfo.lDataEntry : '{0}', oTxInfo.lResponseCode : '{1}', oTxInfo.ResponseReason: '{2}' ", oTxInfo.lDataEntry, oTxInfo.lResponseCode, oTxInfo.ResponseReason), False)

                    ' A result of 5 skips the success block below, so a fall-forward decline
                    ' writes no confirmation and leaves the offline totals unchanged.
                    lReturnValue = 5
                End If

                ' If returncode is still RETURNCODE_SUCCEEDED then transaction has succeeded
                If (lReturnValue = RETURNCODE_SUCCEEDED) Then
                    'Check response code of tx, if response code equals 'None' then it came from a pre-authorisation 
                    'We cannot book off this transaction so at this stage we treat it as NO COMMS
                    If oTxInfo.lResponseCode = PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE Then
                        ' A reply that parsed but carries response code None cannot be completed,
                        ' so the result is forced back to 1 with a specific error.
                        m_strErrorMessage = "Failed processing transaction (ResponseCode=None)"
                        m_lErrorCode = ERRNO_PRAUTH_NORESPONSECODE
                        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                        'Transaction has not failed but as it is not authorised we will return this as FALSE
                        lReturnValue = RETURNCODE_FAILED
                    Else

                        ' Save txn to confirmations file if request was for a full auth
                        ' and not just an enquiry to prevent false completes being sent
                        If (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) Then
                            ' Fuel confirmations are skipped only when fuel processing is enabled
                            ' and fuel checks are ignored together; either flag alone still writes
                            ' one.
                            If Not (_session.Parameters.bFuelProcessingEnabled And _session.Parameters.bIgnoreFuelChecks) Then
                                AddConfirmationToFile(oTxInfo)
                            End If
                        Else
                            ' Confirmations also cover declines and referrals, but
                            ' AddConfirmationToFile filters those using its own parameters.
                            AddConfirmationToFile(oTxInfo)
                        End If

                        ' If not in offline mode reset offline totals. Otherwise update them
                        If Not _session.InOfflineMode() Then
                            ' A successful online authorisation resets the stored offline totals.
                            oOfflineStatus = New TPROfflineStatus(_session)
                            oOfflineStatus.ResetSettings(_session.Parameters.strOfflineConfigFileLocation)

                        Else
                            oOfflineStatus = New TPROfflineStatus(_session)
                            oOfflineStatus.GetCurrentSettings(_session.Parameters.strOfflineConfigFileLocation)
                            ' Offline successes add to the running totals. For example, stored
                            ' lValue 5000 with sale "1200" and cash "300" is saved as 6500, and
                            ' the transaction count goes up by one. The start-date argument is
                            ' today's date in yyyyMMdd form only when no start time is recorded
                            ' yet.
                            oOfflineStatus.SetSettings(_session.Parameters.strOfflineConfigFileLocation, oOfflineStatus.lValue + TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + TextUtils.ConvertToInt(oTxInfo.strCashAmount), oOfflineStatus.lNumTransactions + 1, Iif(oOfflineStatus.strStartTime = "", Format(System.DateTime.Now, "yyyyMMdd"), ""))


                        End If
                    End If

                End If
            End If

            ' This logging pass runs for every result value, but it only logs for 1 and 0; results
            ' 2 to 5 are returned without a log line here.
            If lReturnValue = RETURNCODE_FAILED Then
                If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                    TPRClientLog.Logit("AUTHORISATION FAILED", False)
                End If
            ElseIf lReturnValue = RETURNCODE_SUCCEEDED Then
                ' Set tag64 to blank if we are online as it is not used in server side mode
                If Not _session.InOfflineMode() Then
                    ' TLV data is cleared for online results and taken from the session's
                    ' card-holder TLV data for offline results, so stale request TLV data is never
                    ' returned.
                    oTxInfo.strTlvData = ""
                Else
                    ' In offline mode set to what Card Holder Activated site has set 
                    oTxInfo.strTlvData = _session.GetCardHolderTlvData()
                End If

                ' This switch only logs the outcome; it does not change the result. A declined or
                ' referred response still returns 0.
                Select Case oTxInfo.lResponseCode
                    Case PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                        If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                            TPRClientLog.Logit("TRANSACTION WAS AUTHORISED. TransactionReference=" & oTxInfo.lTransRefNo, False)
                        End If

                    Case PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED
                        If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                            TPRClientLog.Logit("TRANSACTION WAS DECLINED. TransactionReference=" & oTxInfo.lTransRefNo, False)
                        End If

                    Case PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED
                        If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                            TPRClientLog.Logit("TRANSACTION WAS REFERRED. TransactionReference=" & oTxInfo.lTransRefNo, False)
                        End If

                    Case PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED
                        If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                            TPRClientLog.Logit("TRANSACTION IS IN AN UNCONFIRMED STATE. TransactionReference=" & oTxInfo.lTransRefNo, False)
                        End If

                    ' Extra authorisation responses.
                    Case PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
                        If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                            TPRClientLog.Logit("TRANSACTION IS IN A 'NONE' STATE. TransactionReference=" & oTxInfo.lTransRefNo, False)
                        End If

                    Case PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_RECEIPTINFOERROR
                        If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                            TPRClientLog.Logit("TRANSACTION IS IN A 'RECEIPT INFO ERROR' STATE. TransactionReference=" & oTxInfo.lTransRefNo, False)
                        End If

                    Case Else
                        If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                            TPRClientLog.Logit("TRANSACTION IS IN AN UNKOWN STATE. TransactionReference=" & oTxInfo.lTransRefNo, False)
                        End If

                End Select

            End If

            ' The catch block repeats this step, because an exception skips this line.
            If (lReturnValue = RETURNCODE_FAILED) And Not (_session Is Nothing) Then
                _session.SetRemoveCardStatusToError()
            End If

        Catch NonSpecificException As Exception
            ' Any exception becomes result 1 with the exception text appended, which hides which
            ' stage threw.
            m_strErrorMessage = "PRClientTransaction.AuthTransaction() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = RETURNCODE_FAILED
            'Reset already removed status if general error occured
            If Not (_session Is Nothing) Then
                _session.SetRemoveCardStatusToError()
            End If
        End Try

        ' The value is returned only here, after the Try block, so the result from the catch block
        ' also reaches the caller.
        AuthTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Builds one summary line for the request log. Enum values not listed add nothing. The card
    ''' number and track data are logged only in obscured form, through ObscureData and
    ''' TObscureTrackData.
    ''' </summary>
    Private Sub LogTransactionRequest(ByRef oTxInfo As PRClientTransInfo)
        ' Any error while building or writing the line jumps to the label at the end, so logging
        ' can never fail the authorisation.
        On Error GoTo LocalError
        Dim strLogMessage As String

        strLogMessage = "ABOUT TO AUTHORISE TRANSACTION: "
        Select Case oTxInfo.lTransactionMode
            Case PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CAUTHORITY
                strLogMessage = strLogMessage & "TransactionMode=Continuous authority"
            Case PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT
                strLogMessage = strLogMessage & "TransactionMode=Customer present"
            Case PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_ELECTRONIC
                strLogMessage = strLogMessage & "TransactionMode=Ecommerce"
            Case PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
                strLogMessage = strLogMessage & "TransactionMode=Customer not present"
        End Select

        Select Case oTxInfo.lTransactionType
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
                strLogMessage = strLogMessage & ", TransactionType=Sale"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
                strLogMessage = strLogMessage & ", TransactionType=Sale with cash"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
                strLogMessage = strLogMessage & ", TransactionType=Cash advance"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                strLogMessage = strLogMessage & ", TransactionType=Preauth sale"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE
                strLogMessage = strLogMessage & ", TransactionType=Final sale"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
                strLogMessage = strLogMessage & ", TransactionType=Refund"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH
                strLogMessage = strLogMessage & ", TransactionType=Cheque authorisation"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                strLogMessage = strLogMessage & ", TransactionType=Preauth refund"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND
                strLogMessage = strLogMessage & ", TransactionType=Fiunal refund"
            Case PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PAYMENT
                strLogMessage = strLogMessage & ", TransactionType=Payment"
        End Select

        ' Sale amount and currency are always included; cash amount only when it is not empty.
        strLogMessage = strLogMessage & ", Amount=" & oTxInfo.strSaleAmount
        If oTxInfo.strCashAmount <> "" Then
            strLogMessage = strLogMessage & ", Cash Amount=" & oTxInfo.strCashAmount
        End If

        strLogMessage = strLogMessage & ", Currency=" & oTxInfo.strISOCode

        Select Case oTxInfo.lDataEntry
            Case PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                strLogMessage = strLogMessage & ", Data Entry=Keyed"
                If oTxInfo.strPan <> "" Then
                    ' Only keyed entry logs the card number, and swiped entry logs the track;
                    ' dipped and tapped entries log neither.
                    strLogMessage = strLogMessage & ", Card=" & ObscureData.ObscureCardNumber(oTxInfo.strPan)
                End If

            Case PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                strLogMessage = strLogMessage & ", Data Entry=Swiped"
                If oTxInfo.strTrack2Data <> "" Then
                    ' ObscureTrackData writes its result to the second argument, so the obscured
                    ' value comes from strObscuredTrack2, not from the input.
                    Dim oObscureTrackData As New TObscureTrackData
                    Dim strObscuredTrack2 As String = ""
                    oObscureTrackData.ObscureTrackData(oTxInfo.strTrack2Data, strObscuredTrack2)
                    strLogMessage = strLogMessage & ", Track=" & strObscuredTrack2
                End If

            Case PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                strLogMessage = strLogMessage & ", Data Entry=Card insertion"
            Case PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                strLogMessage = strLogMessage & ", Data Entry=Card tapped"
            Case PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
                strLogMessage = strLogMessage & ", Data Entry=None"
        End Select

        If oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL Then
            strLogMessage = strLogMessage & ", Fuel ProductInfo-" & oTxInfo.strPetrolProductInfo
        End If

        ' Written with the second argument False, the same flag used by most log calls in this
        ' class.
        TPRClientLog.Logit(strLogMessage, False)

' Target of On Error; it falls through to End Sub, so an error drops the whole log line silently.
LocalError:
    End Sub

    ''' <summary>
    ''' Decides whether a failed authorisation should become a receipt-info decline. It returns 0
    ''' only when strErrorCode matches a configured entry and the receipt info call completes;
    ''' otherwise it returns 1. Exceptions are swallowed, so the result stays at 1 and no error
    ''' fields change.
    ''' </summary>
    Private Function ReceiptInfoLookuponError(ByRef oTxInfo As PRClientTransInfo, ByVal strErrorCode As String) As Integer
        Dim lReturnValue As Integer
        Dim strErrorCodeArray(0) As String
        Dim lstrErrorCodeArraySize As Short

        Dim itemp As Short
        Dim bCodeFound As Boolean

        lReturnValue = RETURNCODE_FAILED

        Try
            Dim oCSVRecord As New CSVRecord
            ' The configured list is a CSV string. BreakOutFields fills the array and its count
            ' from that string.
            oCSVRecord.BreakOutFields(strErrorCodeArray, lstrErrorCodeArraySize, _session.Parameters.strReceiptInfoErrorCodes)

            If lstrErrorCodeArraySize > 0 Then
                itemp = 1
                bCodeFound = False

                While itemp <= lstrErrorCodeArraySize And Not bCodeFound
                    ' An entry matches when the error code is exactly two characters longer and
                    ' starts with the entry. For example, entry "121" matches code "12100" (length
                    ' 5 = 3 + 2, prefix "121"), but not "1210" or "121000".
                    If Len(strErrorCode) = Len(strErrorCodeArray(itemp - 1)) + 2 Then
                        If Left(strErrorCode, Len(strErrorCodeArray(itemp - 1))) = strErrorCodeArray(itemp - 1) Then
                            bCodeFound = True
                        End If
                    End If
                    itemp = itemp + 1
                End While
            End If

            ' The loop stops at the first match because bCodeFound ends the While condition.
            If bCodeFound = True Then
                Dim oReceiptInfo As New PRClientReceiptInfo
                oReceiptInfo.Session = _session

                'Get clientid and password from SOCKETCOMMS
                oReceiptInfo.ReceiptInfo(_session.GetCurrentClientID(), -1, "", oTxInfo, 0)
                ' After the receipt-info call, the response is forced to declined whatever the
                ' lookup returned, and the caller then treats the transaction as a processed
                ' decline.
                oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED
                lReturnValue = RETURNCODE_SUCCEEDED
            End If

        Catch NonSpecificException As Exception


        End Try

        ' The assignment names the function with different letter case; Visual Basic names are
        ' case-insensitive, so it sets the return value.
        ReceiptInfoLookupOnError = lReturnValue

    End Function

    ''' <summary>
    ''' Client-side fuel authorisation. Unless fuel checks are ignored, it validates the product
    ''' info, runs the fuel card check, and may collect a PIN. It then either authorises offline or
    ''' sends a fuel or standard authorisation packet. It returns 0, 1, 2 (error 12100) or 3
    ''' (pin-bypass reply).
    ''' </summary>
    Private Function PetrolAuthTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oHeaderPkt As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayloadPacket As String = ""
        Dim strOutHeaderPacket As String = ""
        Dim strOutPayloadPacket As String = ""
        Dim oPayLoadPacket As TPRPayLoadPacket
        Dim oFuelcardChecks As TPrFuelcardChecks
        Dim bError As Boolean
        Dim pinVerification As PRClientPinVerification
        Dim bPinOk As Boolean = False
        Dim hashedPin As String = ""
        Dim hasher As Encryption.Hash

        Try
            lReturnValue = RETURNCODE_FAILED
            ' Created before the enable check because the card scheme name and PIN rules are read
            ' from it later, even when fuel checks are skipped.
            oFuelcardChecks = New TPrFuelcardChecks(_session)

            If Not _session.Parameters.bFuelProcessingEnabled Then
                m_strErrorMessage = "Client not enabled for fuel processing"
                m_lErrorCode = ERRNO_FUELCHECK_NOFUELPROCESSING

            Else
                ' First of all send off an enquiry request if enabled on server
                ' for fuel checks until one comes back with no fuel checks enabled

                If Not _session.Parameters.bIgnoreFuelChecks Then
                    ' bError stops the send step for local failures. The methods called here
                    ' record their own error fields, and this method records its own for the PIN
                    ' cases.
                    bError = False

                    If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                        Dim strLoggedCardData As String = ""
                        If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED Then
                            If oTxInfo.strPan <> "" Then
                                strLoggedCardData = ObscureData.ObscureCardNumber(oTxInfo.strPan)
                            End If
                        ElseIf oTxInfo.strTrack2Data <> "" Then
                            Dim oObscureTrackData As New TObscureTrackData
                            oObscureTrackData.ObscureTrackData(oTxInfo.strTrack2Data, strLoggedCardData)
                        End If
                        ' The enquiry log shows the obscured PAN for keyed entry, otherwise the
                        ' obscured track 2 data when present.
                        TPRClientLog.Logit("[OFFLINE FUEL AUTH ENQUIRY REQUEST : " & strLoggedCardData & "]", False)
                    End If
                    'Clear Pin Number, so it is not sent not required at this point
                    oTxInfo.strPin = ""

                    ' Validate Fuel Product Info here
                    If ValidateFuelProductInfo(oTxInfo) <> RETURNCODE_SUCCEEDED Then
                        ' Error occurred breaking out fuel product codes
                        bError = True

                    ElseIf oFuelcardChecks.CardCheckAuthorisationStage(_session.Parameters.strFuelConfigFileLocation, oTxInfo) <> RETURNCODE_SUCCEEDED Then
                        ' The card check uses the fuel configuration file and sets bPinRequired,
                        ' bPinBypassAllowed and the keyed-bypass flag used below.
                        m_strErrorMessage = oFuelcardChecks.strErrorMessage
                        m_lErrorCode = oFuelcardChecks.lErrorCode
                        bError = True

                    ElseIf oFuelcardChecks.bPinRequired Then
                        'Having got the response back, and pinrequired is returned as true, getpin with hashed pin
                        hasher = New Encryption.Hash
                        ' The value of oTxInfo.strPin is hashed with Sha1Hash into hashedPin,
                        ' which is passed to VerifyPin.
                        hasher.GenerateHash(Encryption.Hash.HashType.Sha1Hash, oTxInfo.strPin, hashedPin)
                        'Create new class object of PRClientPinVerification
                        pinVerification = New PRClientPinVerification
                        TPRClientLog.Logit("Pin required for fuel card", False)
                        pinVerification.Session = _session
                        'Call Verify PIN
                        'The second parameter refers to minimum length of the PIN access by fuel
                        'The third parameter refers to the maximum length of the PIN access by fuel

                        If pinVerification.VerifyPin(3, 4, 4, hashedPin, Iif(oFuelcardChecks.bPinBypassAllowed = True, True, False), 30) <> RETURNCODE_SUCCEEDED Then
                            'If not succeeded
                            'Set error message and error code and return   code lResponse = COMMS FAILED
                            m_strErrorMessage = pinVerification.strErrorMessage
                            ' The PIN could not be obtained from the device. With bypass allowed,
                            ' swiped entry, or keyed entry when keyed bypass is permitted,
                            ' continues as a bypassed PIN; any other case stops the transaction.
                            m_lErrorCode = pinVerification.lErrorCode
                            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                            If oFuelcardChecks.bPinBypassAllowed Then 'if pin bypass is allowed (PR_77_FuelCheckAuth.txt saleresponse captures if bypass permitted)
                                If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Or ((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) And oFuelcardChecks.bAllowPinBypassKeyedTxn) Then
                                    TPRClientLog.Logit("Failed getting pin entry on device - allowing pin bypass", True)
                                    ' Marking the PIN as bypassed lets the authorisation go ahead.
                                    oTxInfo.lPinValidation = PRClientTransInfo.PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYPASSED
                                    oTxInfo.strPin = "" 'Printing of hashed pin prevented - do not send pin if bypassed
                                Else
                                    m_strErrorMessage = "Pin bypass not allowed for keyed entry"
                                    m_lErrorCode = ERRNO_FUELCHECK_KEYEDENTRYPINBYPASS
                                    bError = True
                                End If
                            Else
                                m_strErrorMessage = "Failed getting pin entry from device - possible problem with device"
                                m_lErrorCode = ERRNO_FUELCHECK_GETPINFAILED
                                bError = True

                            End If
                            ' The PIN field is cleared on every outcome of a failed verification,
                            ' so no PIN value reaches the packet or the receipt.
                            oTxInfo.strPin = "" ' Prevent printing of hashed pin, for eftpos receipt
                        Else 'If succeeded
                            'If successful we need to do checks on response code
                            oTxInfo.strPin = "" ' we just needed the pin in str_pin to verify the pin, The PED or the payrouter take over from here. Do not print pin
                            ' VerifyPin succeeded, but the outcome is in its response code. Only a
                            ' correct PIN, or a bypass allowed for this entry method, continues.
                            Select Case pinVerification.lResponseCode
                                Case PRClientPinVerification.PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PINBYPASSED
                                    ' The same entry-method rule as the device-failure path above:
                                    ' swiped always, keyed only when the fuel card check permits
                                    ' keyed bypass.
                                    If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Or ((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) And oFuelcardChecks.bAllowPinBypassKeyedTxn) Then
                                        'print receipt with no PIN
                                        'set the Pin Validation field to bypassed
                                        oTxInfo.lPinValidation = PRClientTransInfo.PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYPASSED

                                    Else
                                        m_strErrorMessage = "Pin bypass not allowed for keyed entry"
                                        m_lErrorCode = ERRNO_FUELCHECK_KEYEDENTRYPINBYPASS
                                        'Bypass typed in PIN - decide to cancel transaction
                                        bError = True

                                    End If

                                ' Display error messages
                                Case PRClientPinVerification.PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PININCORRECT
                                    ' Incorrect PIN, timeout and cancellation all stop the
                                    ' transaction, each with its own error code.
                                    m_strErrorMessage = "Invalid pin"
                                    m_lErrorCode = ERRNO_FUELCHECK_INVALIDPIN
                                    bError = True

                                Case PRClientPinVerification.PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PINTIMEOUT
                                    m_strErrorMessage = "Timed out waiting for pin entry"
                                    m_lErrorCode = ERRNO_FUELCHECK_PINTIMEOUT
                                    bError = True

                                Case PRClientPinVerification.PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PINCORRECT
                                    ' A correct PIN marks the validation and sets bPinOk, which is
                                    ' used later in the cardholder verification step.
                                    oTxInfo.lPinValidation = PRClientTransInfo.PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYZENVITO
                                    bPinOk = True

                                Case PRClientPinVerification.PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PINCANCELLED
                                    ' The message for a cancelled PIN comes from the localisation
                                    ' library, unlike the fixed text used for the other PIN
                                    ' errors.
                                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(112)
                                    m_lErrorCode = ERRNO_FUELCHECK_PINENTRYCANCELLED
                                    bError = True

                            End Select

                        End If

                    End If

                End If

                ' Check for errors on processing fuel card checks enquiry requests
                If Not bError Then
                    ' When fuel checks are ignored, the block above was skipped entirely, and this
                    ' log line records that the request moves straight to authorisation.
                    If _session.Parameters.bIgnoreFuelChecks Then
                        If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                            TPRClientLog.Logit("[OFFLINE FUEL AUTH ENQUIRY RESPONSE : Successful - proceeding to authorisation stage]", False)
                        End If
                    End If

                    ' For dipped fuel cards the PAN and track are cleared before building the
                    ' packet or recording offline, so neither is sent.
                    If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                        'fuel card just has issue number on the track not card number
                        'when using dip enter the track is set to?
                        oTxInfo.strPan = ""
                        oTxInfo.strTrack2Data = ""
                    End If
                    ' The offline route uses the same AuthOfflineTransaction as non-fuel cards,
                    ' and its result is returned as is.
                    If _session.InOfflineMode() Then
                        'No standin stage ready - Go offline
                        lReturnValue = AuthOfflineTransaction(oTxInfo)


                        ' The scheme name from the fuel card check overrides oTxInfo.strScheme in
                        ' lower case, whenever the name is not empty.
                        If Len(oFuelcardChecks.strCardSchemeName) > 0 Then
                            oTxInfo.strScheme = lCase(oFuelcardChecks.strCardSchemeName)
                        End If

                        ' Only a signature verification with a correct PIN is upgraded: to offline
                        ' PIN when the card allows no signature after PIN verification, otherwise
                        ' to PIN and signature.
                        If _session.Parameters.bIgnoreFuelChecks Then

                            If oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE Then
                                If bPinOk Then
                                    If oFuelcardChecks.bNoSigIfPinverified Then
                                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                                    Else
                                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                                    End If
                                End If
                            End If
                        End If

                    Else

                        ' New packet objects are created only for the online route.
                        oHeaderPkt = New TPRHeaderPkt(_session)
                        oPayLoadPacket = New TPRPayLoadPacket(_session)

                        ' If we are using server side fuel processing then we will send the standard auth request, otherwise
                        ' we will be using the web site or local dalratix transation
                        If _session.Parameters.bUseAuthPacketForFuel Then
                            ' Use auth request packet for dalratix server side fuel processing

                            ' Build the payload
                            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHREQUEST, oTxInfo, strPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                m_lErrorCode = oPayLoadPacket.lErrorCode
                                bError = True
                            End If

                        Else
                            ' Use petrol auth request packet for offline to onlineparams online authorisation stage
                            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHREQUEST, oTxInfo, strPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                m_lErrorCode = oPayLoadPacket.lErrorCode
                                bError = True
                            End If
                        End If

                        If Not (bError) Then

                            ' The header type must match the payload type chosen above: auth
                            ' packets for the standard request, petrol auth packets otherwise. The
                            ' SendAndReceive call below passes the petrol auth request type in
                            ' both cases.
                            If _session.Parameters.bUseAuthPacketForFuel Then
                                oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                            Else
                                oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTH
                            End If
                            ' Same header preparation and step chain as the standard
                            ' authorisation, except that no oTxInfo is passed to SendAndReceive.
                            oHeaderPkt.lPayLoadLength = Len(strPayloadPacket)
                            oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                            oHeaderPkt.lAttempt = 1
                            oHeaderPkt.lPktErrorCode = 0
                            oHeaderPkt.strClientId = _session.GetCurrentClientID()
                            oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                            If oHeaderPkt.BuildPacket(strHeaderPacket, False) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oHeaderPkt.strErrorMessage
                                m_lErrorCode = oHeaderPkt.lErrorCode

                            ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTHREQUEST, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_AUTHORISE, strHeaderPacket & strPayloadPacket, strOutHeaderPacket, strOutPayloadPacket, False, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode

                            ElseIf oHeaderPkt.BreakOutPacket(strOutHeaderPacket) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oHeaderPkt.strErrorMessage
                                m_lErrorCode = oHeaderPkt.lErrorCode

                            Else
                                '==============================================================================================
                                ' Break out returned header packet and check it is what we are expecting to receive back
                                '==============================================================================================
                                Select Case oHeaderPkt.lPacketType
                                    ' Error, terminate and unexpected replies are handled as in
                                    ' AuthTransaction. Both an authorise reply and a
                                    ' petrol-authorise reply are accepted, so either header type
                                    ' chosen above gets its matching response parser.
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                        If _session.BreakoutErrorMessage(strOutPayloadPacket, m_strErrorMessage) <> RETURNCODE_SUCCEEDED Then
                                            m_strErrorMessage = _session.strErrorMessage
                                            m_lErrorCode = _session.lErrorCode
                                        Else
                                            ' Error packet payload is error message
                                            m_lErrorCode = oHeaderPkt.lPktErrorCode
                                        End If

                                        'checking if PayRouter error can be changed
                                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                        m_strErrorMessage = "Connection to PayRouter closed"
                                        m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                                        ' Break out the returned payload packet and update txn params
                                        If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                            m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                            m_lErrorCode = oPayLoadPacket.lErrorCode
                                        Else
                                            lReturnValue = RETURNCODE_SUCCEEDED
                                        End If

                                    ' A petrol reply is parsed with the petrol response layout;
                                    ' this is the only difference from the authorise case above.
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTH
                                        ' Break out the returned payload packet and update txn params
                                        If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHRESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                            m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                            m_lErrorCode = oPayLoadPacket.lErrorCode
                                        Else
                                            lReturnValue = RETURNCODE_SUCCEEDED
                                        End If

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
                                        ' A pin-bypass reply returns 3 here, and AuthTransaction
                                        ' passes it on to its caller.
                                        lReturnValue = 3

                                    Case Else
                                        ' Unexpected packet returned
                                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                                        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                End Select

                            End If

                            ' Failures are logged here. Only error 12100 is remapped to 2; the
                            ' other special codes AuthTransaction handles are not used on this
                            ' route.
                            If lReturnValue = RETURNCODE_FAILED Then
                                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                                If m_lErrorCode = 12100 Then
                                    'Transaction Unconfirmed
                                    lReturnValue = 2
                                End If

                            Else

                                ' On success, the scheme override and cardholder verification
                                ' upgrade are applied, as on the offline route above.
                                If Len(oFuelcardChecks.strCardSchemeName) > 0 Then
                                    oTxInfo.strScheme = lCase(oFuelcardChecks.strCardSchemeName)
                                End If

                                If _session.Parameters.bIgnoreFuelChecks Then

                                    If oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE Then
                                        If bPinOk Then
                                            If oFuelcardChecks.bNoSigIfPinverified Then
                                                oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                                            Else
                                                oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch NonSpecificException As Exception
            ' Unlike AuthTransaction's catch block, this one also logs the trapped error.
            m_strErrorMessage = "PRClientTransaction.PetrolAuthTransaction() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = RETURNCODE_FAILED
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try

        PetrolAuthTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Server-side fuel authorisation, reached only online. Fuel checks are reduced to product
    ''' validation (unless ignored) and an extra card stage for some dipped cards. It then sends one
    ''' fuel or standard authorisation packet and returns 0, 1, 2 (error 12100) or 3 (pin-bypass
    ''' reply).
    ''' </summary>
    Private Function PetrolServerAuthTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oHeaderPkt As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayloadPacket As String = ""
        Dim strOutHeaderPacket As String = ""
        Dim strOutPayloadPacket As String = ""
        Dim oPayLoadPacket As TPRPayLoadPacket
        Dim oFuelcardChecks As TPrFuelcardChecks
        Dim bError As Boolean = False

        Try
            lReturnValue = RETURNCODE_FAILED
            oFuelcardChecks = New TPrFuelcardChecks(_session)

            ' The same fuel-processing flag gates both fuel routes.
            If (Not _session.Parameters.bFuelProcessingEnabled) Then
                m_strErrorMessage = "Client not enabled for fuel processing"
                m_lErrorCode = ERRNO_FUELCHECK_NOFUELPROCESSING

            Else
                ' Product info is validated and remapped only when fuel checks are not ignored; no
                ' PIN collection is done here.
                If Not _session.Parameters.bIgnoreFuelChecks Then
                    If ValidateFuelProductInfo(oTxInfo) <> RETURNCODE_SUCCEEDED Then
                        ' Error occurred breaking out fuel product codes
                        bError = True
                    End If
                End If


                If Not bError Then

                    If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then

                        ' Dipped cards whose scheme is shorter than three characters, or starts
                        ' with "ALLSTAR" in any letter case, go through
                        ' ProcessAllstarAuthorisationStage first. A scheme of Nothing raises an
                        ' exception, which the catch block reports as a trapped error.
                        If oTxInfo.strScheme.Length < 3 OrElse oTxInfo.strScheme.ToUpper.StartsWith("ALLSTAR") Then
                            If oFuelcardChecks.ProcessAllstarAuthorisationStage(_session.Parameters.strFuelConfigFileLocation, oTxInfo) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oFuelcardChecks.strErrorMessage
                                m_lErrorCode = oFuelcardChecks.lErrorCode
                                bError = True
                            End If

                        End If
                    End If

                    ' Check for errors on processing fuel card checks enquiry requests
                    If Not bError Then
                        ' PAN and track are cleared for dipped cards after the scheme test,
                        ' because that test needs the card data that is removed here.
                        If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                            'fuel card just has issue number on the track not card number
                            'when using dip enter the track is set to?
                            oTxInfo.strPan = ""
                            oTxInfo.strTrack2Data = ""
                        End If

                        ' From here the request and reply handling matches the online route of
                        ' PetrolAuthTransaction, without the scheme override or verification
                        ' changes after success.
                        oHeaderPkt = New TPRHeaderPkt(_session)
                        oPayLoadPacket = New TPRPayLoadPacket(_session)

                        ' If we are using server side fuel processing then we will send the standard auth request, otherwise
                        ' we will be using the web site or local dalratix transation
                        If _session.Parameters.bUseAuthPacketForFuel Then
                            ' Use auth request packet for dalratix server side fuel processing

                            ' Build the payload
                            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHREQUEST, oTxInfo, strPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                m_lErrorCode = oPayLoadPacket.lErrorCode
                                bError = True
                            End If

                        Else
                            ' Use petrol auth request packet for web site/dalratix for offline to online authorisation stage
                            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHREQUEST, oTxInfo, strPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                m_lErrorCode = oPayLoadPacket.lErrorCode
                                bError = True
                            End If
                        End If

                        If Not bError Then

                            ' The header type follows the same flag that chose the payload type.
                            If _session.Parameters.bUseAuthPacketForFuel Then
                                oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                            Else
                                oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTH
                            End If

                            oHeaderPkt.lPayLoadLength = Len(strPayloadPacket)
                            oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                            oHeaderPkt.lAttempt = 1
                            oHeaderPkt.lPktErrorCode = 0
                            oHeaderPkt.strClientId = _session.GetCurrentClientID()
                            oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                            ' A failure at any step stops the chain and records that step's error,
                            ' with the same order as the other send routes.
                            If oHeaderPkt.BuildPacket(strHeaderPacket, False) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oHeaderPkt.strErrorMessage
                                m_lErrorCode = oHeaderPkt.lErrorCode

                            ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTHREQUEST, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_AUTHORISE, strHeaderPacket & strPayloadPacket, strOutHeaderPacket, strOutPayloadPacket, False, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode

                            ElseIf oHeaderPkt.BreakOutPacket(strOutHeaderPacket) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oHeaderPkt.strErrorMessage
                                m_lErrorCode = oHeaderPkt.lErrorCode

                            Else
                                '==============================================================================================
                                ' Break out returned header packet and check it is what we are expecting to receive back
                                '==============================================================================================
                                Select Case oHeaderPkt.lPacketType
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                        If _session.BreakoutErrorMessage(strOutPayloadPacket, m_strErrorMessage) <> RETURNCODE_SUCCEEDED Then
                                            m_strErrorMessage = _session.strErrorMessage
                                            m_lErrorCode = _session.lErrorCode
                                        Else
                                            ' Error packet payload is error message
                                            m_lErrorCode = oHeaderPkt.lPktErrorCode
                                        End If

                                        'checking if PayRouter error can be changed
                                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                        m_strErrorMessage = "Connection to PayRouter closed"
                                        m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                                        ' Break out the returned payload packet and update txn params
                                        If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                            m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                            m_lErrorCode = oPayLoadPacket.lErrorCode
                                        Else
                                            lReturnValue = RETURNCODE_SUCCEEDED
                                        End If

                                    ' Either reply type is accepted; the petrol reply uses the
                                    ' petrol response parser.
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTH
                                        ' Break out the returned payload packet and update txn params
                                        If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHRESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                            m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                            m_lErrorCode = oPayLoadPacket.lErrorCode
                                        Else
                                            lReturnValue = RETURNCODE_SUCCEEDED
                                        End If

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
                                        ' A pin-bypass reply passes 3 back to AuthTransaction.
                                        lReturnValue = 3

                                    Case Else
                                        ' Unexpected packet returned
                                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                                        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                End Select

                            End If

                            ' Failures are logged here. Error 12100 maps to 2, as in the
                            ' client-side fuel route.
                            If lReturnValue = RETURNCODE_FAILED Then
                                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                                If m_lErrorCode = 12100 Then
                                    'Transaction Unconfirmed
                                    lReturnValue = 2

                                End If

                            End If
                        End If
                    End If
                End If

            End If

        Catch NonSpecificException As Exception
            ' A trapped exception is logged and returned as 1.
            m_strErrorMessage = "PRClientTransaction.PetrolServerAuthTransaction() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = RETURNCODE_FAILED
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try

        PetrolServerAuthTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Saves a transaction. Offline mode delegates to SaveOfflineTransaction, which rejects fuel
    ''' cards; online fuel cards use PetrolSaveTransaction. Other cards send a save packet. It
    ''' returns 0 only when a save reply is parsed, and 1 otherwise.
    ''' </summary>
    Public Function SaveTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oHeaderPkt As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayloadPacket As String = ""
        Dim strOutHeaderPacket As String = ""
        Dim strOutPayloadPacket As String = ""
        Dim oPayLoadPacket As TPRPayLoadPacket
        Dim oExtraInfo As TPRExtraPacketData

        Try
            ' Packet objects and extra info are created before the session check, using whatever
            ' _session holds.
            lReturnValue = RETURNCODE_FAILED

            oHeaderPkt = New TPRHeaderPkt(_session)
            oPayLoadPacket = New TPRPayLoadPacket(_session)
            oExtraInfo = New TPRExtraPacketData

            ' Check that session object is created
            If _session Is Nothing Then
                ' Same guard order as AuthTransaction. This connection check passes a caller name,
                ' and the token check treats keyed entry as the relevant entry type.
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

                ' Check client has logged in
            ElseIf Not _session.IsClientLoggedIn() Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

                ' Check that the session is connected any comms errors are stored in _session object
            ElseIf _session.IsConnectionIntact("PRClientTransaction.SaveTransaction") <> RETURNCODE_SUCCEEDED Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

                'Check this is not a token transaction trying to be done offline
            ElseIf _session.IsTokenTransaction(oTxInfo.strPan, Iif(oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED, True, False)) And _session.InOfflineMode() Then
                ' A token transaction is refused offline before the offline route below can record
                ' it.
                m_strErrorMessage = "Token transaction not allowed in offline mode"
                m_lErrorCode = ERRNO_CARDTOKEN_OFFLINETXNNOTALLOWED

            ElseIf _session.InOfflineMode() Then
                ' The offline test comes before the fuel test, so an offline fuel save ends with
                ' the offline-not-supported error, not a fuel save.
                lReturnValue = SaveOfflineTransaction(oTxInfo)

                'If petrol Transaction
            ElseIf (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) Then
                ' Online fuel saves use the petrol save packet and timeout.
                lReturnValue = PetrolSaveTransaction(oTxInfo)

            Else
                ' Build save request payload packet
                If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVEREQUEST, oTxInfo, strPayloadPacket, oExtraInfo) <> RETURNCODE_SUCCEEDED Then
                    ' The save payload is built with oExtraInfo, so the packet builder can use
                    ' extra packet data; the other request types here pass Nothing.
                    m_strErrorMessage = oPayLoadPacket.strErrorMessage
                    m_lErrorCode = oPayLoadPacket.lErrorCode

                Else
                    ' Build request header
                    oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS
                    ' The header describes the payload built above; the two are sent together
                    ' using the save timeout.
                    oHeaderPkt.lPayLoadLength = Len(strPayloadPacket)
                    oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    oHeaderPkt.lAttempt = 1
                    oHeaderPkt.lPktErrorCode = 0
                    oHeaderPkt.strClientId = _session.GetCurrentClientID()
                    oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                    ' Same step chain as the other routes: build the header, send and receive,
                    ' then break out the reply header.
                    If oHeaderPkt.BuildPacket(strHeaderPacket, False) <> RETURNCODE_SUCCEEDED Then
                        m_strErrorMessage = oHeaderPkt.strErrorMessage
                        m_lErrorCode = oHeaderPkt.lErrorCode

                    ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SAVE, strHeaderPacket & strPayloadPacket, strOutHeaderPacket, strOutPayloadPacket, False, Nothing) <> RETURNCODE_SUCCEEDED Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode

                    ElseIf oHeaderPkt.BreakOutPacket(strOutHeaderPacket) <> RETURNCODE_SUCCEEDED Then
                        m_strErrorMessage = oHeaderPkt.strErrorMessage
                        m_lErrorCode = oHeaderPkt.lErrorCode

                    Else
                        '==============================================================================================
                        ' Break out returned header packet and check it is what we are expecting to receive back
                        '==============================================================================================
                        Select Case oHeaderPkt.lPacketType
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                If _session.BreakoutErrorMessage(strOutPayloadPacket, m_strErrorMessage) <> RETURNCODE_SUCCEEDED Then
                                    m_strErrorMessage = _session.strErrorMessage
                                    m_lErrorCode = _session.lErrorCode
                                Else
                                    ' Error packet payload is error message
                                    m_lErrorCode = oHeaderPkt.lPktErrorCode
                                End If

                                'checking if PayRouter error can be changed
                                _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                m_strErrorMessage = "Connection to PayRouter closed"
                                m_lErrorCode = ERRNO_GENERAL_TERMINATE

                            ' Only a save reply is accepted here. A pin-bypass packet is not
                            ' handled on this route and falls into the unexpected-packet case.
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS
                                ' Break out the returned payload packet and update txn params
                                If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVERESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                    m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                    m_lErrorCode = oPayLoadPacket.lErrorCode
                                Else
                                    lReturnValue = RETURNCODE_SUCCEEDED
                                End If

                            ' Any other reply type counts as a failure.
                            Case Else
                                ' Unexpected packet returned
                                m_strErrorMessage = "Got unexpected packet from PayRouter"
                                m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                        End Select
                    End If
                End If
            End If

            ' Failures are logged once here, covering every failure path in the Try block; the
            ' catch block does not log.
            If lReturnValue = RETURNCODE_FAILED Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch NonSpecificException As Exception
            ' The method name in this message differs from the public name, so search logs for
            ' "Save()".
            m_strErrorMessage = "PRClientTransaction.Save() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = RETURNCODE_FAILED
        End Try

        SaveTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Sends a fuel save using the petrol save packet, the petrol save timeout and the petrol save
    ''' request type. A petrol-save reply is parsed with the standard save-response layout.
    ''' </summary>
    Private Function PetrolSaveTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oHeaderPkt As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayloadPacket As String = ""
        Dim strOutHeaderPacket As String = ""
        Dim strOutPayloadPacket As String = ""
        Dim oPayLoadPacket As TPRPayLoadPacket

        Try
            lReturnValue = RETURNCODE_FAILED

            oHeaderPkt = New TPRHeaderPkt(_session)
            oPayLoadPacket = New TPRPayLoadPacket(_session)

            ' Build save request payload packet
            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLSAVEREQUEST, oTxInfo, strPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                ' The session checks were already made by SaveTransaction, the only caller, so
                ' none are repeated here.
                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                m_lErrorCode = oPayLoadPacket.lErrorCode

            Else
                ' Build request header
                oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVE
                ' The length must be taken after the payload is built; the header and payload are
                ' concatenated for sending.
                oHeaderPkt.lPayLoadLength = Len(strPayloadPacket)
                oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                oHeaderPkt.lAttempt = 1
                oHeaderPkt.lPktErrorCode = 0
                oHeaderPkt.strClientId = _session.GetCurrentClientID()
                oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                ' A failure at any step stops the chain and records that step's error.
                If oHeaderPkt.BuildPacket(strHeaderPacket, False) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = oHeaderPkt.strErrorMessage
                    m_lErrorCode = oHeaderPkt.lErrorCode

                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVEREQUEST, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PETROLSAVE, strHeaderPacket & strPayloadPacket, strOutHeaderPacket, strOutPayloadPacket, False, Nothing) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                ElseIf oHeaderPkt.BreakOutPacket(strOutHeaderPacket) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = oHeaderPkt.strErrorMessage
                    m_lErrorCode = oHeaderPkt.lErrorCode

                Else
                    '==============================================================================================
                    ' Break out returned header packet and check it is what we are expecting to receive back
                    '==============================================================================================
                    Select Case oHeaderPkt.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            If _session.BreakoutErrorMessage(strOutPayloadPacket, m_strErrorMessage) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                ' Error packet payload is error message
                                m_lErrorCode = oHeaderPkt.lPktErrorCode
                            End If

                            'checking if PayRouter error can be changed
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        ' Only a petrol-save reply type is accepted, but it is parsed with the
                        ' standard save-response layout.
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVE
                            ' Break out the returned payload packet and update txn params
                            If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVERESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                m_lErrorCode = oPayLoadPacket.lErrorCode
                            Else
                                lReturnValue = RETURNCODE_SUCCEEDED
                            End If

                        Case Else
                            ' Unexpected packet returned
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            If lReturnValue = RETURNCODE_FAILED Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch NonSpecificException As Exception
            ' Unlike SaveTransaction, this catch block also logs the error.
            m_strErrorMessage = "PRClientTransaction.Save() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = RETURNCODE_FAILED
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try

        PetrolSaveTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Cancels a transaction. It has the same structure as SaveTransaction: checks, then the
    ''' offline route, then the fuel route, then a cancel packet with the cancel timeout. It returns
    ''' 0 only when a cancel reply is parsed.
    ''' </summary>
    Public Function CancelTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oHeaderPkt As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayloadPacket As String = ""
        Dim strOutHeaderPacket As String = ""
        Dim strOutPayloadPacket As String = ""
        Dim oPayLoadPacket As TPRPayLoadPacket

        Try
            lReturnValue = RETURNCODE_FAILED

            oHeaderPkt = New TPRHeaderPkt(_session)
            oPayLoadPacket = New TPRPayLoadPacket(_session)

            ' Check that session object is created
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

                ' Check client has logged in
            ElseIf Not _session.IsClientLoggedIn() Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

                ' Check that the session is connected any comms errors are stored in _session object
            ElseIf _session.IsConnectionIntact("PRClientTransaction.CancelTransaction") <> RETURNCODE_SUCCEEDED Then
                ' Connection errors come from the session object, with this method's name passed
                ' for the check.
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

                'Check this is not a token transaction trying to be done offline
            ElseIf Session.IsTokenTransaction(oTxInfo.strPan, Iif(oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED, True, False)) And _session.InOfflineMode() Then
                ' The Session property returns the same _session field used by the other checks.
                m_strErrorMessage = "Token transaction not allowed in offline mode"
                m_lErrorCode = ERRNO_CARDTOKEN_OFFLINETXNNOTALLOWED

            ElseIf _session.InOfflineMode() Then
                ' Offline cancels of fuel cards are rejected inside CancelOfflineTransaction with
                ' the offline-not-supported error.
                lReturnValue = CancelOfflineTransaction(oTxInfo)

            ElseIf (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) Then
                ' Online fuel cancels use a different header type but the same payload layout.
                lReturnValue = PetrolCancelTransaction(oTxInfo)

            Else
                ' Build cancel request payload packet
                If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELREQUEST, oTxInfo, strPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = oPayLoadPacket.strErrorMessage
                    m_lErrorCode = oPayLoadPacket.lErrorCode

                Else
                    ' Build request header
                    oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CANCELTRANS
                    ' The header describes the cancel payload built above.
                    oHeaderPkt.lPayLoadLength = Len(strPayloadPacket)
                    oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    oHeaderPkt.lAttempt = 1
                    oHeaderPkt.lPktErrorCode = 0
                    oHeaderPkt.strClientId = _session.GetCurrentClientID()
                    oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                    If oHeaderPkt.BuildPacket(strHeaderPacket, False) <> RETURNCODE_SUCCEEDED Then
                        m_strErrorMessage = oHeaderPkt.strErrorMessage
                        m_lErrorCode = oHeaderPkt.lErrorCode

                    ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CANCELTRANS, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CANCEL, strHeaderPacket & strPayloadPacket, strOutHeaderPacket, strOutPayloadPacket, False, Nothing) <> RETURNCODE_SUCCEEDED Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode

                    ElseIf oHeaderPkt.BreakOutPacket(strOutHeaderPacket) <> RETURNCODE_SUCCEEDED Then
                        m_strErrorMessage = oHeaderPkt.strErrorMessage
                        m_lErrorCode = oHeaderPkt.lErrorCode

                    Else
                        '==============================================================================================
                        ' Break out returned header packet and check it is what we are expecting to receive back
                        '==============================================================================================
                        Select Case oHeaderPkt.lPacketType
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                If _session.BreakoutErrorMessage(strOutPayloadPacket, m_strErrorMessage) <> RETURNCODE_SUCCEEDED Then
                                    m_strErrorMessage = _session.strErrorMessage
                                    m_lErrorCode = _session.lErrorCode
                                Else
                                    ' Error packet payload is error message
                                    m_lErrorCode = oHeaderPkt.lPktErrorCode
                                End If

                                'checking if PayRouter error can be changed
                                _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                m_strErrorMessage = "Connection to PayRouter closed"
                                m_lErrorCode = ERRNO_GENERAL_TERMINATE

                            ' Only a cancel reply is accepted; the parsed reply is copied into
                            ' oTxInfo.
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CANCELTRANS
                                ' Break out the returned payload packet and update txn params
                                If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELRESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                    m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                    m_lErrorCode = oPayLoadPacket.lErrorCode
                                Else
                                    lReturnValue = RETURNCODE_SUCCEEDED
                                End If

                            Case Else
                                ' Unexpected packet returned
                                m_strErrorMessage = "Got unexpected packet from PayRouter"
                                m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                        End Select
                    End If
                End If
            End If

            If lReturnValue = RETURNCODE_FAILED Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch NonSpecificException As Exception
            ' Any exception becomes result 1 with the exception text.
            m_strErrorMessage = "PRClientTransaction.Cancel() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = RETURNCODE_FAILED
        End Try

        CancelTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Fuel cancel: the same cancel payload and response layout as a card cancel, but a
    ''' petrol-cancel header. SendAndReceive receives the standard cancel type and timeout.
    ''' </summary>
    Private Function PetrolCancelTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oHeaderPkt As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayloadPacket As String = ""
        Dim strOutHeaderPacket As String = ""
        Dim strOutPayloadPacket As String = ""
        Dim oPayLoadPacket As TPRPayLoadPacket

        Try
            lReturnValue = RETURNCODE_FAILED

            oHeaderPkt = New TPRHeaderPkt(_session)
            oPayLoadPacket = New TPRPayLoadPacket(_session)

            ' Build cancel request payload packet
            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELREQUEST, oTxInfo, strPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                m_lErrorCode = oPayLoadPacket.lErrorCode

            Else
                ' Build request header
                oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLCANCEL
                ' The header type is petrol cancel, but the type passed to SendAndReceive below is
                ' the standard cancel type.
                oHeaderPkt.lPayLoadLength = Len(strPayloadPacket)
                oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                oHeaderPkt.lAttempt = 1
                oHeaderPkt.lPktErrorCode = 0
                oHeaderPkt.strClientId = _session.GetCurrentClientID()
                oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                ' A failure at any step stops the chain and records that step's error.
                If oHeaderPkt.BuildPacket(strHeaderPacket, False) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = oHeaderPkt.strErrorMessage
                    m_lErrorCode = oHeaderPkt.lErrorCode

                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CANCELTRANS, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CANCEL, strHeaderPacket & strPayloadPacket, strOutHeaderPacket, strOutPayloadPacket, False, Nothing) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                ElseIf oHeaderPkt.BreakOutPacket(strOutHeaderPacket) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = oHeaderPkt.strErrorMessage
                    m_lErrorCode = oHeaderPkt.lErrorCode

                Else
                    '==============================================================================================
                    ' Break out returned header packet and check it is what we are expecting to receive back
                    '==============================================================================================
                    Select Case oHeaderPkt.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            If _session.BreakoutErrorMessage(strOutPayloadPacket, m_strErrorMessage) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                ' Error packet payload is error message
                                m_lErrorCode = oHeaderPkt.lPktErrorCode
                            End If

                            'checking if PayRouter error can be changed
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)


                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        ' Only a petrol-cancel reply is accepted, parsed as a standard cancel
                        ' response.
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLCANCEL
                            ' Break out the returned payload packet and update txn params
                            If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELRESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                m_lErrorCode = oPayLoadPacket.lErrorCode
                            Else
                                lReturnValue = RETURNCODE_SUCCEEDED
                            End If

                        Case Else
                            ' Unexpected packet returned
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            If lReturnValue = RETURNCODE_FAILED Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch NonSpecificException As Exception
            m_strErrorMessage = "PRClientTransaction.Cancel() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = RETURNCODE_FAILED
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try

        PetrolCancelTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Answers a pin-bypass request from the server (AuthTransaction result 3). Online, it sends a
    ''' response-direction packet whose payload is one character. Offline, it passes the choice to
    ''' the offline processor. On a usable authorisation result it writes the confirmation and
    ''' updates the offline totals, like AuthTransaction.
    ''' </summary>
    Public Function PinEntryBypass(ByVal lPinBypass As PRTRANS_PINBYPASS, ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oHeaderPkt As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayloadPacket As String = ""
        Dim strOutHeaderPacket As String = ""
        Dim strOutPayloadPacket As String = ""
        Dim oPayLoadPacket As TPRPayLoadPacket

        Try
            lReturnValue = RETURNCODE_FAILED

            oHeaderPkt = New TPRHeaderPkt(_session)
            oPayLoadPacket = New TPRPayLoadPacket(_session)

            ' Check that session object is created
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED

                ' Check client has logged in
            ElseIf Not _session.IsClientLoggedIn() Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

                ' Check that the session is connected any comms errors are stored in _session object
            ElseIf _session.IsConnectionIntact("") <> RETURNCODE_SUCCEEDED Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

            ElseIf _session.InOfflineMode() Then
                ' Offline, this calls OfflinePinEntryBypass; the checks and bookkeeping after the
                ' Try chain still apply to its result.
                lReturnValue = OfflinePinEntryBypass(lPinBypass, oTxInfo)

            ElseIf BuildPacket(lPinBypass, strPayloadPacket) = RETURNCODE_SUCCEEDED Then
                ' Build pinentry bypass response packet
                oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
                ' The payload is the one-character string from BuildPacket, so the header length
                ' is 1.
                oHeaderPkt.lPayLoadLength = Len(strPayloadPacket)
                ' This packet is sent as a response, not a request, because it answers the
                ' server's pin-bypass packet.
                oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE
                oHeaderPkt.lAttempt = 1
                oHeaderPkt.lPktErrorCode = 0
                oHeaderPkt.strClientId = _session.GetCurrentClientID()
                oHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                ' Same step chain as the other routes. The send uses the pin-bypass type with the
                ' authorise timeout, because the reply is the authorisation result.
                If oHeaderPkt.BuildPacket(strHeaderPacket, False) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = oHeaderPkt.strErrorMessage
                    m_lErrorCode = oHeaderPkt.lErrorCode

                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_AUTHORISE, strHeaderPacket & strPayloadPacket, strOutHeaderPacket, strOutPayloadPacket, False, Nothing) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                ElseIf oHeaderPkt.BreakOutPacket(strOutHeaderPacket) <> RETURNCODE_SUCCEEDED Then
                    m_strErrorMessage = oHeaderPkt.strErrorMessage
                    m_lErrorCode = oHeaderPkt.lErrorCode

                Else
                    '==============================================================================================
                    ' Break out returned header packet and check it is what we are expecting to receive back
                    '==============================================================================================
                    Select Case oHeaderPkt.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            If _session.BreakoutErrorMessage(strOutPayloadPacket, m_strErrorMessage) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                ' Error packet payload is error message
                                m_lErrorCode = oHeaderPkt.lPktErrorCode
                            End If

                            'checking if PayRouter error can be changed
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)


                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        ' The server answers with an authorise packet, parsed exactly as in
                        ' AuthTransaction.
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                            ' Break out the returned payload packet and update txn params
                            If oPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE, oTxInfo, strOutPayloadPacket, Nothing) <> RETURNCODE_SUCCEEDED Then
                                m_strErrorMessage = oPayLoadPacket.strErrorMessage
                                m_lErrorCode = oPayLoadPacket.lErrorCode
                            Else
                                lReturnValue = RETURNCODE_SUCCEEDED
                            End If

                        Case Else
                            ' Unexpected packet returned
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

            ' Post-processing for both routes. A failure is only logged. A parsed reply with
            ' response code None becomes a failure. Any other result writes a confirmation and
            ' updates the offline totals.
            If lReturnValue = RETURNCODE_FAILED Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            ElseIf oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE Then
                ' The same rule as AuthTransaction: a reply with no response code cannot be
                ' completed.
                m_strErrorMessage = "Failed processing transaction (ResponseCode=None)"
                m_lErrorCode = ERRNO_PRAUTH_NORESPONSECODE
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                'Transaction has not failed but as it is not authorised we will return this as FALSE
                lReturnValue = RETURNCODE_FAILED
            Else

                ' Save txn to confirmations file
                If (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) Then
                    ' The same confirmation rule for fuel as in AuthTransaction.
                    If Not (_session.Parameters.bFuelProcessingEnabled And _session.Parameters.bIgnoreFuelChecks) Then
                        AddConfirmationToFile(oTxInfo)
                    End If
                Else
                    AddConfirmationToFile(oTxInfo)
                End If

                ' If not in offline mode reset offline totals. Otherwise update them
                If Not _session.InOfflineMode() Then
                    Dim oOfflineStatus As TPROfflineStatus
                    ' The totals update matches AuthTransaction: reset when online; when offline,
                    ' add the sale plus cash amount and count one more transaction.
                    oOfflineStatus = New TPROfflineStatus(_session)
                    oOfflineStatus.ResetSettings(_session.Parameters.strOfflineConfigFileLocation)
                Else
                    Dim oOfflineStatus As TPROfflineStatus
                    oOfflineStatus = New TPROfflineStatus(_session)
                    oOfflineStatus.GetCurrentSettings(_session.Parameters.strOfflineConfigFileLocation)
                    ' The sale and cash strings go through TextUtils.ConvertToInt before being
                    ' added to the stored total.
                    oOfflineStatus.SetSettings(_session.Parameters.strOfflineConfigFileLocation, oOfflineStatus.lValue + TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + TextUtils.ConvertToInt(oTxInfo.strCashAmount), oOfflineStatus.lNumTransactions + 1, Iif(oOfflineStatus.strStartTime = "", Format(System.DateTime.Now, "yyyyMMdd"), ""))
                End If

            End If

        Catch NonSpecificException As Exception
            m_strErrorMessage = "PRClientTransaction.PinEntryBypass() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = RETURNCODE_FAILED
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try

        PinEntryBypass = lReturnValue

    End Function

    ''' <summary>
    ''' Converts the pin-bypass choice into the one-character payload.
    ''' </summary>
    Private Function BuildPacket(ByVal lPinBypass As PRTRANS_PINBYPASS, ByRef strPacket As String) As Integer
        Dim lReturnValue As Integer

        ' The output is cleared first, then always set to one of the two characters, because Case
        ' Else covers every value other than allow.
        strPacket = ""

        Select Case lPinBypass
            Case PRTRANS_PINBYPASS.PRTRANS_PB_ALLOWPINBYPASS
                strPacket = PINBYPASS_ALLOWED

            Case Else
                strPacket = PINBYPASS_NOTALLOWED

        End Select

        ' lReturnValue is never assigned, so this returns the Integer default of 0
        ' (RETURNCODE_SUCCEEDED), and PinEntryBypass always goes on to send.
        BuildPacket = lReturnValue

    End Function

    ''' <summary>
    ''' Authorises locally while offline. It first checks the offline limits for the sale plus cash
    ''' amount. Token PANs (starting with "T") are recorded as locally authorised sales; other cards
    ''' go through TPROfflineTransaction.ProcessRequest. Request and response are logged as packets
    ''' with the CVV and track obscured.
    ''' </summary>
    Private Function AuthOfflineTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oOfflineTransaction As TPROfflineTransaction
        Dim oPayLoadPacket As TPRPayLoadPacket
        Dim oExtraInfo As TPRExtraPacketData
        Dim strTrack2Data As String = ""
        Dim strSaveCv2Value As String = ""
        Dim strSaveTrack2Data As String = ""
        Dim oObscureTrackData As TObscureTrackData
        Dim oOfflineStatus As TPROfflineStatus
        Dim bTokenTransaction As Boolean
        Dim strOutString As String = ""

        ' The result stays at 1 unless the limit check passes and a later step succeeds.
        lReturnValue = RETURNCODE_FAILED

        oOfflineTransaction = New TPROfflineTransaction(_session)
        oPayLoadPacket = New TPRPayLoadPacket(_session)
        oExtraInfo = New TPRExtraPacketData
        oObscureTrackData = New TObscureTrackData
        oOfflineStatus = New TPROfflineStatus(_session)

        ' Check if can do offline transactions giving current offline status
        ' i.e. time of day, start date, Elapsed time offline, currently offline
        If oOfflineStatus.IsOfflineTransactionAllowed(_session.Parameters.strOfflineConfigFileLocation, TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + TextUtils.ConvertToInt(oTxInfo.strCashAmount)) <> RETURNCODE_SUCCEEDED Then
            ' The amount checked is sale plus cash. For example, sale "1200" and cash "300" are
            ' checked as 1500 against the offline limits.
            m_strErrorMessage = oOfflineStatus.strErrorMessage
            m_lErrorCode = oOfflineStatus.lErrorcode

        Else
            ' Only a non-empty PAN whose first character is "T" counts as a token.
            bTokenTransaction = False

            If Len(oTxInfo.strPan) > 0 Then
                If Left(oTxInfo.strPan, 1) = "T" Then
                    bTokenTransaction = True
                End If
            End If

            ' The token route skips ProcessRequest and any E2EE handling. Its result is 0 only if
            ' the local save succeeds.
            If bTokenTransaction Then
                ' Record txn in TPrTransaction file as a normal transaction
                strSaveCv2Value = oTxInfo.strCVV
                strSaveTrack2Data = oTxInfo.strTrack2Data
                ' Must ensure cv2 and track 2 data is obscured for confirmation file   
                oTxInfo.strCVV = oPayLoadPacket.ObscureCv2Value(oTxInfo.strCVV)
                ' The obscured values are used only to build the log packet and are restored
                ' afterwards. strTrack2Data is first the obscured track and then becomes the
                ' packet output buffer.
                oObscureTrackData.ObscureTrackData(oTxInfo.strTrack2Data, strTrack2Data)
                oTxInfo.strTrack2Data = strTrack2Data

                ' Build the auth request payload packet ready for logging
                If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHREQUEST, oTxInfo, strTrack2Data, Nothing) = RETURNCODE_SUCCEEDED Then
                    ' The request is logged only if the packet builds; a build failure does not
                    ' stop the offline authorisation.
                    TPRClientLog.Logit("[OFFLINE AUTH REQ : " & strTrack2Data & "]", False)
                End If
                ' The real CVV and track are restored before saving, so the stored record uses the
                ' original values.
                oTxInfo.strCVV = strSaveCv2Value
                oTxInfo.strTrack2Data = strSaveTrack2Data

                ' This whole section here is substituting what would happen if the terminal is in offline mode
                ' We are recreating a local saletoken transaction 
                ' This transaction type if response type is cashin is still saved as an authorisation returned confirmation(same as cash out)
                If SaveOfflineTokenBasedTransaction(oTxInfo) = RETURNCODE_SUCCEEDED Then

                    ' Build the auth response payload packet ready for logging
                    If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE, oTxInfo, strTrack2Data, Nothing) = RETURNCODE_SUCCEEDED Then
                        TPRClientLog.Logit("[OFFLINE AUTH RSP : " & strTrack2Data & "]", False)
                    End If

                    ' The response log uses the authorised fields just set by
                    ' SaveOfflineTokenBasedTransaction.
                    lReturnValue = RETURNCODE_SUCCEEDED
                End If

            Else
                ' Record txn in TPrTransaction file
                ' If PrParms.dat file has parm E2EE non-zero, then we must zap PAN
                ' and track2 values before saving to disk or they will be replaced with
                ' clear-text versions
                If _session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DONTPRINTPANINOFFLINEMODE And Not _session.Parameters.bStoreOfflineTxsOnPed Then
                    ' This substitution of the session's clear-text values applies only to keyed
                    ' and swiped entries.
                    If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED Or oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                        oTxInfo.strPan = _session.strClearTextCardNumber
                        oTxInfo.strTrack2Data = _session.strClearTextTrack2data
                    End If
                End If

                ' The same save, obscure, log and restore sequence as the token route, so only the
                ' log sees obscured CVV and track values.
                strSaveCv2Value = oTxInfo.strCVV
                strSaveTrack2Data = oTxInfo.strTrack2Data
                ' Must ensure cv2 and track 2 data is obscured for confirmation file   
                oTxInfo.strCVV = oPayLoadPacket.ObscureCv2Value(oTxInfo.strCVV)
                oObscureTrackData.ObscureTrackData(oTxInfo.strTrack2Data, strTrack2Data)
                oTxInfo.strTrack2Data = strTrack2Data

                ' Build the auth request payload packet ready for logging
                If oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_CREDITDEBIT Then
                    If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHREQUEST, oTxInfo, strTrack2Data, Nothing) = RETURNCODE_SUCCEEDED Then
                        TPRClientLog.Logit("[OFFLINE AUTH REQ : " & strTrack2Data & "]", False)
                    End If
                Else
                    If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHREQUEST, oTxInfo, strTrack2Data, Nothing) = RETURNCODE_SUCCEEDED Then
                        TPRClientLog.Logit("[OFFLINE FUEL AUTH REQ : " & strTrack2Data & "]", False)
                    End If
                End If
                oTxInfo.strCVV = strSaveCv2Value
                oTxInfo.strTrack2Data = strSaveTrack2Data

                ' ProcessRequest's return value becomes this method's result. A value other than 0
                ' or 1 is returned as is, without the follow-up steps below.
                lReturnValue = oOfflineTransaction.ProcessRequest(TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE, oTxInfo, oExtraInfo)

                ' On failure the offline processor's error fields are copied, and the card data is
                ' left as substituted above.
                If lReturnValue = RETURNCODE_FAILED Then
                    m_strErrorMessage = oOfflineTransaction.strErrorMessage
                    m_lErrorCode = oOfflineTransaction.lErrorCode

                ElseIf lReturnValue = RETURNCODE_SUCCEEDED Then
                    ' What offline mode is client set up for?
                    If _session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DONTPRINTPANINOFFLINEMODE And Not _session.Parameters.bStoreOfflineTxsOnPed Then
                        ' FF SD available in cleartext then obscure it as offline mode
                        ' has been set to 1 and dont want to printout clear data
                        If Len(oTxInfo.strPan) > 0 Then
                            ' In the mode that does not print the PAN offline, the PAN and track
                            ' left in oTxInfo are obscured after processing, so the caller and the
                            ' receipt get obscured values.
                            oTxInfo.strPan = ObscureData.ObscureCardNumber(oTxInfo.strPan)
                        End If

                        If Len(oTxInfo.strTrack2Data) > 0 Then
                            oObscureTrackData = New TObscureTrackData
                            oObscureTrackData.ObscureTrackData(oTxInfo.strTrack2Data, strOutString)
                            oTxInfo.strTrack2Data = strOutString
                        End If
                    End If

                    ' Credit/debit cards log a standard auth response; every other card class logs
                    ' a fuel response.
                    If oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_CREDITDEBIT Then
                        ' Build the auth response payload packet ready for logging
                        If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE, oTxInfo, strTrack2Data, Nothing) = RETURNCODE_SUCCEEDED Then
                            TPRClientLog.Logit("[OFFLINE AUTH RSP : " & strTrack2Data & "]", False)
                        End If
                    Else
                        ' Build the auth response payload packet ready for logging
                        If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHRESPONSE, oTxInfo, strTrack2Data, Nothing) = RETURNCODE_SUCCEEDED Then
                            TPRClientLog.Logit("[OFFLINE FUEL AUTH RSP : " & strTrack2Data & "]", False)
                        End If
                    End If

                    ' Check if need to store false clear pan PrintoutClearTextCardNumber from PrClient pin entry transaciton!
                    If _session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_PRINTPANINOFFLINEMODE And oExtraInfo.strE2eeClearTextCardNumber <> "" Then
                        ' In the mode that prints the PAN offline, a clear-text card number
                        ' returned in the extra data replaces the PAN for the receipt.
                        oTxInfo.strPan = oExtraInfo.strE2eeClearTextCardNumber
                    End If
                End If
            End If
        End If

        ' The return value is set only here; this method has no Try block, so exceptions reach the
        ' caller's own handler.
        AuthOfflineTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Records a token transaction offline as a locally approved credit/debit sale. It writes a
    ''' file record through TPROfflineTransaction.SaveTransactionToFile and, only after that
    ''' succeeds, advances the offline sequence number.
    ''' </summary>
    Private Function SaveOfflineTokenBasedTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oOfflineSeqNo As TPRClientOfflineSeqNo
        Dim oOfflineTransaction As TPROfflineTransaction
        Dim oExtraInfo As TPRExtraPacketData

        lReturnValue = RETURNCODE_FAILED
        oOfflineSeqNo = New TPRClientOfflineSeqNo
        oOfflineTransaction = New TPROfflineTransaction(_session)
        oExtraInfo = New TPRExtraPacketData

        With oTxInfo
            ' The transaction is marked authorised before saving, so the stored record and the
            ' caller both see an approval.
            .lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
            ' The transaction reference is the current offline sequence number. It is incremented
            ' only after a successful save, so a failed save leaves the number for the next
            ' attempt.
            .lTransRefNo = oOfflineSeqNo.GetOfflineSequenceNumber(_session.Parameters.strConfigFileLocation)
            .strAuthCode = oOfflineTransaction.GenerateLocalAuthCode(oTxInfo)
            .lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN
            ' Mark transaction type as a normal sale with amount x pence
            .lCardClass = PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_CREDITDEBIT
        End With
        ' The flag is explicitly false for this record.
        oExtraInfo.bWeltaNiaGiftCardTxn = False
        ' The offline processor reports save errors, and they are copied here.
        If oOfflineTransaction.SaveTransactionToFile(oTxInfo, oExtraInfo) <> RETURNCODE_SUCCEEDED Then
            m_strErrorMessage = oOfflineTransaction.strErrorMessage
            m_lErrorCode = oOfflineTransaction.lErrorCode
        Else
            ' The sequence number is advanced only after a successful save, so no reference number
            ' is consumed by a failed write.
            oOfflineSeqNo.IncrementOfflineSequenceNumber(_session.Parameters.strConfigFileLocation)
            lReturnValue = RETURNCODE_SUCCEEDED
        End If

        SaveOfflineTokenBasedTransaction = lReturnValue
    End Function

    ''' <summary>
    ''' Records a save offline through ProcessRequest with the save request type. It logs request
    ''' and response packets with the CVV and track obscured. Fuel cards are rejected.
    ''' </summary>
    Private Function SaveOfflineTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oOfflineTransaction As TPROfflineTransaction
        Dim oPayLoadPacket As TPRPayLoadPacket
        Dim oExtraInfo As TPRExtraPacketData
        Dim strTrack2Data As String = ""
        Dim strSaveCv2Value As String = ""
        Dim strSaveTrack2Data As String = ""

        lReturnValue = RETURNCODE_FAILED

        ' The rejection happens before any object is created, so no log lines are written for an
        ' offline fuel save.
        If (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) Then
            m_strErrorMessage = "Offline mode not supported for this request type"
            m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
        Else
            ' If the system is in offline mode at the end of the day then
            ' need to save details to a local file to be processed later
            oOfflineTransaction = New TPROfflineTransaction(_session)
            oPayLoadPacket = New TPRPayLoadPacket(_session)
            oExtraInfo = New TPRExtraPacketData
            Dim oObscureTrackData As New TObscureTrackData

            ' Record txn in TPrTransaction file
            ' Must ensure cv2 and track2 data are obscured for confirmation file
            strSaveCv2Value = oTxInfo.strCVV
            strSaveTrack2Data = oTxInfo.strTrack2Data
            ' Only the log packet sees obscured values; the originals are restored before
            ' ProcessRequest.
            oTxInfo.strCVV = oPayLoadPacket.ObscureCv2Value(oTxInfo.strCVV)
            oObscureTrackData.ObscureTrackData(oTxInfo.strTrack2Data, strTrack2Data)
            oTxInfo.strTrack2Data = strTrack2Data

            ' Build the save request payload packet ready for logging
            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVEREQUEST, oTxInfo, strTrack2Data, oExtraInfo) = RETURNCODE_SUCCEEDED Then
                ' This request goes through LogPacket, while the response below uses Logit.
                TPRClientLog.LogPacket("[OFFLINE SAVE REQ : " & strTrack2Data & "]", False)
            End If
            ' The real CVV and track are restored before ProcessRequest so the offline record
            ' keeps them.
            oTxInfo.strCVV = strSaveCv2Value
            oTxInfo.strTrack2Data = strSaveTrack2Data

            ' The same extra-info object used to build the log packet is passed on to the offline
            ' processor.
            If oOfflineTransaction.ProcessRequest(TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_SAVE, oTxInfo, oExtraInfo) <> RETURNCODE_SUCCEEDED Then
                m_strErrorMessage = oOfflineTransaction.strErrorMessage
                m_lErrorCode = oOfflineTransaction.lErrorCode

            Else
                ' The result is set before the response log, so a log build failure cannot turn a
                ' recorded save into a failure.
                lReturnValue = RETURNCODE_SUCCEEDED

                ' Build the save response payload packet ready for logging
                If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVERESPONSE, oTxInfo, strTrack2Data, Nothing) = RETURNCODE_SUCCEEDED Then
                    TPRClientLog.Logit("[OFFLINE SAVE RSP : " & strTrack2Data & "]", False)
                End If
            End If
        End If

        SaveOfflineTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Records a cancel offline through ProcessRequest with the cancel request type, and logs the
    ''' request and response packets. Fuel cards are rejected.
    ''' </summary>
    Private Function CancelOfflineTransaction(ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oOfflineTransaction As TPROfflineTransaction
        Dim oPayLoadPacket As TPRPayLoadPacket
        Dim oExtraInfo As TPRExtraPacketData
        Dim strPayLoadPacket As String = ""

        lReturnValue = RETURNCODE_FAILED

        ' Offline cancels of fuel cards are not supported and are rejected with an error.
        If (oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL) Then
            m_strErrorMessage = "Offline mode not supported for this request type"
            m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
        Else
            oOfflineTransaction = New TPROfflineTransaction(_session)
            oPayLoadPacket = New TPRPayLoadPacket(_session)
            oExtraInfo = New TPRExtraPacketData

            ' Build the cancel request payload packet ready for logging
            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELREQUEST, oTxInfo, strPayLoadPacket, Nothing) = RETURNCODE_SUCCEEDED Then
                ' The request packet is logged as built from oTxInfo, with no CVV or track
                ' obscuring step, unlike the offline auth and save routes.
                TPRClientLog.Logit("[OFFLINE CANCEL REQ : " & strPayLoadPacket & "]", False)
            End If
            ' The current client ID is passed to the offline processor through the extra data.
            oExtraInfo.strClientID = _session.GetCurrentClientID()
            ' The offline processor's error fields are copied on failure.
            If oOfflineTransaction.ProcessRequest(TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_CANCEL, oTxInfo, oExtraInfo) <> RETURNCODE_SUCCEEDED Then
                m_strErrorMessage = oOfflineTransaction.strErrorMessage
                m_lErrorCode = oOfflineTransaction.lErrorCode

            Else
                lReturnValue = RETURNCODE_SUCCEEDED

                ' Build the cancel response payload packet ready for logging
                If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELRESPONSE, oTxInfo, strPayLoadPacket, Nothing) = RETURNCODE_SUCCEEDED Then
                    TPRClientLog.Logit("[OFFLINE CANCEL RSP : " & strPayLoadPacket & "]", False)
                End If
            End If
        End If

        CancelOfflineTransaction = lReturnValue

    End Function

    ''' <summary>
    ''' Offline answer to a pin-bypass request. The choice goes to ProcessRequest through the extra
    ''' data, and the updated oTxInfo is logged as an auth response.
    ''' </summary>
    Private Function OfflinePinEntryBypass(ByVal lPinBypass As PRTRANS_PINBYPASS, ByRef oTxInfo As PRClientTransInfo) As Integer
        Dim lReturnValue As Integer
        Dim oOfflineTransaction As TPROfflineTransaction
        Dim oExtraInfo As TPRExtraPacketData
        Dim strPayloadPacket As String = ""

        lReturnValue = RETURNCODE_FAILED

        ' No limit check is made here; the limits were checked when the original offline
        ' authorisation was processed.
        oOfflineTransaction = New TPROfflineTransaction(_session)
        oExtraInfo = New TPRExtraPacketData

        ' Set up E2EE++ extra info in oExtraInfo object
        oExtraInfo.bAllowPinBypass = Iif(lPinBypass = PRTRANS_PINBYPASS.PRTRANS_PB_ALLOWPINBYPASS, True, False)

        ' ProcessRequest with the pin-bypass type updates oTxInfo, which PinEntryBypass then
        ' checks for response code None.
        If oOfflineTransaction.ProcessRequest(TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_PINBYPASS, oTxInfo, oExtraInfo) <> RETURNCODE_SUCCEEDED Then
            m_strErrorMessage = oOfflineTransaction.strErrorMessage
            m_lErrorCode = oOfflineTransaction.lErrorCode

        Else
            lReturnValue = RETURNCODE_SUCCEEDED

            ' The log packet is built only after success, from the updated transaction.
            Dim oPayLoadPacket As New TPRPayLoadPacket(_session)
            ' Build the auth response payload packet ready for logging
            If oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE, oTxInfo, strPayloadPacket, Nothing) = RETURNCODE_SUCCEEDED Then
                TPRClientLog.Logit("[OFFINE AUTH RSP : " & strPayloadPacket & "]", False)
            End If
        End If

        OfflinePinEntryBypass = lReturnValue

    End Function

    ''' <summary>
    ''' Appends a confirmation record for an authorised, declined or referred transaction to the
    ''' local confirmations file. Errors are logged and stored in the error fields but are not
    ''' returned, so the caller's result does not change.
    ''' </summary>
    Private Sub AddConfirmationToFile(ByRef oTxInfo As PRClientTransInfo)
        Dim oConfirmFile As TPRConfirmFile

        Dim strConfirmationPayload As String

        strConfirmationPayload = ""

        Try
            ' Confirmations are written only when local confirms are enabled; only then is the
            ' client ID's "-TM" suffix checked, before anything is built.
            If (_session.Parameters.bLocalConfirmEnabled AndAlso (VB6Wrapper.Right(_session.GetCurrentClientID(), 3) <> "-TM")) Then
                ' Declines are written only when bSaveConfirmsForDeclines is set, and referrals
                ' only when bSaveConfirmsForReferrals is set. Every other response code passes
                ' this test.
                If (Not ((Not _session.Parameters.bSaveConfirmsForDeclines) And (oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED))) And (Not ((Not _session.Parameters.bSaveConfirmsForReferrals) And (oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED))) Then

                    ' The confirmation file object is created only after both filters pass.
                    oConfirmFile = New TPRConfirmFile(_session)

                    With New TPrConfirmPacket(_session)
                        ' The payload is built from TPrConfirmPacket with confirm type 3, an empty
                        ' auth code, and the fuel flag taken from the card class. The whole
                        ' oTxInfo is attached.
                        .lConfirmType = 3
                        .strClientID = _session.GetCurrentClientID()
                        .lTransRefNo = oTxInfo.lTransRefNo
                        .bUsingZenvitoReader = False
                        .strAuthCode = ""
                        .bFuelTransaction = Iif(oTxInfo.lCardClass = PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL, True, False)
                        .oTxInfo = oTxInfo
                        ' The build result is not checked; if it fails, strConfirmationPayload
                        ' keeps its empty initial value and that is what gets written.
                        .BuildRequestPacket(strConfirmationPayload, True, False)
                    End With

                    ' The backup location is used only when it is non-empty, so an empty backup
                    ' setting writes to the main file alone.
                    If oConfirmFile.InitTransactionFile(_session.Parameters.strConfirmFileLocation, _session.Parameters.strBackupConfirmFileLocation, Iif(Len(_session.Parameters.strBackupConfirmFileLocation) > 0, True, False)) <> RETURNCODE_SUCCEEDED Then
                        m_strErrorMessage = oConfirmFile.strErrorMessage
                        m_lErrorCode = oConfirmFile.lErrorCode
                        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                    ElseIf oConfirmFile.AddTransaction(Iif(_session.InOfflineMode(), 0, _session.GetPayRouterIndex()), _session.GetCurrentMerchantID(), _session.GetCurrentClientID(), strConfirmationPayload, oTxInfo.lTransRefNo) <> RETURNCODE_SUCCEEDED Then
                        ' The record is keyed by merchant, client and transaction reference. Its
                        ' index is 0 when offline, otherwise the session's current PayRouter
                        ' index.
                        m_strErrorMessage = oConfirmFile.strErrorMessage
                        m_lErrorCode = oConfirmFile.lErrorCode
                        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                    End If

                    ' The reference is released once the record is written or an error is logged.
                    oConfirmFile = Nothing
                End If
            End If

        Catch NonSpecificException As Exception
            ' Exceptions are reported through the error fields and the log only.
            m_strErrorMessage = "PRClientTransaction.AddConfirmationToFile() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Sub

    Private Function CheckIfPayRouterInStandin(ByRef oTxInfo As PRClientTransInfo) As Long
        Dim lReturnValue As Long
        Dim lActionResult As Long
        Dim oStandInCheck As TPRClientStandInCheck

        Try

            ' Any action result not listed in the Select Case below leaves the result at 1, with
            ' no error recorded.
            lReturnValue = RETURNCODE_FAILED

            ' Check if we are using standin for this transaction
            If _session.Parameters.bStandInCheck Then
                oStandInCheck = New TPRClientStandInCheck(_session)

                ' The check takes the transaction and two empty strings as its inputs.
                lActionResult = oStandInCheck.DoStandInCheck(oTxInfo, "", "")
                Select Case lActionResult
                    Case TPRClientStandInCheck.STANDINCHECK_RETURNCODE.STANDINCHECK_RC_ERROR
                        m_strErrorMessage = oStandInCheck.strErrorMessage
                        m_lErrorCode = oStandInCheck.lErrorCode
                        TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                    Case TPRClientStandInCheck.STANDINCHECK_RETURNCODE.STANDINCHECK_RC_INSTANDIN
                        TPRClientLog.Logit("PayRouter is in standin", False)
                        ' Reconnection is delegated to the session, and its return value becomes
                        ' the value AuthTransaction tests against 0.
                        lReturnValue = _session.StandInReConnect(oTxInfo, oStandInCheck)
                    Case TPRClientStandInCheck.STANDINCHECK_RETURNCODE.STANDINCHECK_RC_NOTINSTANDIN
                        lReturnValue = RETURNCODE_SUCCEEDED
                End Select

            Else
                ' Not checking for standin
                lReturnValue = RETURNCODE_SUCCEEDED
            End If

        Catch NonSpecificException As Exception
            ' The return value stays at 1 from the start of the Try block, so an exception counts
            ' as a failed check.
            m_strErrorMessage = "PRClientTransaction.CheckIfPayRouterInStandin() Failed - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try

        CheckIfPayRouterInStandin = lReturnValue

    End Function

    ''' <summary>
    ''' Checks the fuel product info against the sale amount and, when a product-code mapping is
    ''' configured, rewrites the codes in oTxInfo.strPetrolProductInfo. It returns 0 on success;
    ''' failures log and store their error and return 1.
    ''' </summary>
    Private Function ValidateFuelProductInfo(ByRef oTxInfo As PRClientTransInfo) As Long
        Dim lReturnValue As Long

        Try
            Dim oFuelMap As TPrFuelProductMap
            Dim oFuelProductInfo As TPrFuelProductInfo
            Dim lIndex As Long
            Dim strSubProductCode As String

            lReturnValue = RETURNCODE_FAILED

            oFuelMap = New TPrFuelProductMap
            oFuelProductInfo = New TPrFuelProductInfo

            ' Read mapping configuration
            If oFuelMap.ReadConfiguration(_session.Parameters.strConfigFileLocation) <> RETURNCODE_SUCCEEDED Then
                m_strErrorMessage = oFuelMap.strErrorMessage
                m_lErrorCode = oFuelMap.lErrorCode
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                ' Breakout the product info
            ElseIf oFuelProductInfo.BreakoutProductInfo(oTxInfo.strPetrolProductInfo) <> RETURNCODE_SUCCEEDED Then
                ' Product info that cannot be broken out stops validation before the amount check.
                m_strErrorMessage = oFuelProductInfo.strErrorMessage
                m_lErrorCode = oFuelProductInfo.lErrorCode
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                ' Check the product totals match the sale amount value
            ElseIf oFuelProductInfo.GetTotalValue() <> TextUtils.ConvertToInt(oTxInfo.strSaleAmount) Then
                ' The product values must add up exactly to the sale amount. For example, products
                ' totalling 2500 pass with strSaleAmount "2500" and fail with "2400".
                m_strErrorMessage = "Sale amount field does not equal sum of fuel product values"
                m_lErrorCode = ERRNO_FUEL_INVALIDAMOUNT
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

                ' Check if we have updated configuration to process
            ElseIf oFuelMap.lMappingCount > 0 Then
                ' Yes, so substitute product codes, if required
                For lIndex = 0 To oFuelProductInfo.lProductCount - 1
                    ' Each product code is looked up in the mapping; an empty result leaves that
                    ' code unchanged.
                    strSubProductCode = oFuelMap.GetMapping(oFuelProductInfo.GetProductCode(lIndex))

                    If strSubProductCode <> "" Then
                        ' Substitution is by index, so the product order and count stay the same.
                        oFuelProductInfo.SubstituteProductCode(lIndex, strSubProductCode)
                    End If
                Next

                ' Build new product info value into returned oTxInfo value
                oFuelProductInfo.BuildProductInfo()
                ' The product info string is rebuilt and written back only when a mapping exists;
                ' without one, oTxInfo is left as the caller supplied it.
                oTxInfo.strPetrolProductInfo = oFuelProductInfo.strProductInfo
                lReturnValue = RETURNCODE_SUCCEEDED

            Else
                ' No updated configuration to process
                lReturnValue = RETURNCODE_SUCCEEDED
            End If

        Catch NonSpecificException As Exception
            ' The return value is already 1 at this point, so an exception fails validation.
            m_strErrorMessage = "PRClientTransaction.ValidateFuelProductInfo() Failded - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try

        ValidateFuelProductInfo = lReturnValue

    End Function

    ''' <summary>
    ''' Runs a DCC enquiry and, when the enquiry allows DCC, a customer prompt. If the customer
    ''' accepts, it converts oTxInfo to the foreign currency before the authorisation packet is
    ''' built. Errors are logged and stored but not returned, so the authorisation goes ahead in the
    ''' original currency.
    ''' </summary>
    Private Sub DoAutomaticDcc(ByRef oTxInfo As PRClientTransInfo)
        Try
            ' Runs only in TCP/IP operating mode, for transactions not marked cancelled, and only
            ' for sale, preauth sale, preauth refund and refund types. Any other type returns
            ' without changes.
            If _session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS And Not oTxInfo.bTransactionCancelled And (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE OrElse oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE OrElse oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND OrElse oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND) Then 'For now until confirmation and receipts are handled properly
                Dim oDccEnquiry As New PRClientDccEnquiry()
                ' Card data and data entry are copied into the enquiry. A data entry value not
                ' listed in the Select Case below is left unset.
                oDccEnquiry.strTrackData = oTxInfo.strTrack2Data
                oDccEnquiry.strCardNumber = oTxInfo.strPan

                Select Case oTxInfo.lDataEntry
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                        oDccEnquiry.lDataEntry = PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_DIPPED
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                        oDccEnquiry.lDataEntry = PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_KEYED
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                        oDccEnquiry.lDataEntry = PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_SWIPED
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                        oDccEnquiry.lDataEntry = PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_TAPPED
                End Select

                oDccEnquiry.strDccCurrencyCode = oTxInfo.strISOCode ' Merchant currency
                ' The enquiry amount is sale plus gratuity. For example, sale "1000" with gratuity
                ' "150" gives 1150 in the merchant currency.
                oDccEnquiry.strDccAmount = TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + TextUtils.ConvertToInt(oTxInfo.strGratuity)

                Select Case oTxInfo.lTransactionType
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
                        oDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_SALE
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                        oDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_REFUND
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                        oDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TT_PREAUTHSALE
                End Select

                oDccEnquiry.Session = _session

                ' Customer presence is true only for the customer-present transaction mode.
                oDccEnquiry.bCustomerPresent = oTxInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT

                ' The enquiry may change the data entry method. Dipped and tapped results clear
                ' the track, and any unknown result sets entry to none.
                If oDccEnquiry.DccEnquiry() = RETURNCODE_SUCCEEDED Then
                    'Find out if Dcc is allowed for this transaction
                    Select Case oDccEnquiry.lDataEntry
                        Case PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_DIPPED
                            oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                            oTxInfo.strTrack2Data = ""
                        Case PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_KEYED
                            oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                        Case PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_SWIPED
                            oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                        Case PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DE_TAPPED
                            oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                            oTxInfo.strTrack2Data = ""
                        Case Else
                            oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
                    End Select

                    ' These display settings are copied whether or not DCC is allowed.
                    oTxInfo.lDccDisplayOptions = oDccEnquiry.lDccDisplayOptions
                    oTxInfo.strMarkupTrailerText = oDccEnquiry.strMarkupTrailerText
                    oTxInfo.lExchangeRateDisplayDecimals = oDccEnquiry.lExchangeRateDisplayDecimals
                    oTxInfo.strForeignSourceTimestamp = oDccEnquiry.strForeignSourceTimestamp

                    ' The prompt is shown only when the enquiry allows DCC for this card;
                    ' otherwise the DCC status is left unchanged.
                    If oDccEnquiry.bDccAllowed Then
                        'Fill in Dcc displayed Exchange details
                        Dim oTrxCurrency As New CSVRecord
                        ' Declared with upper bound -1, so the array starts empty until
                        ' BreakOutFields fills it.
                        Dim arrExtraFields(-1) As String
                        Dim iExtraFieldCount As Integer

                        Dim oDccPrompt As New PRClientDccPrompt

                        Select Case oTxInfo.lTransactionType
                            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                                oDccPrompt.lTransactionType = PRClientDccPrompt.PRDCCPROMPT_TRANSACTIONTYPE.PRDCCPROMPT_TT_PREAUTHSALE
                            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND, PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                                oDccPrompt.lTransactionType = PRClientDccPrompt.PRDCCPROMPT_TRANSACTIONTYPE.PRDCCPROMPT_TT_REFUND
                            Case Else
                                oDccPrompt.lTransactionType = PRClientDccPrompt.PRDCCPROMPT_TRANSACTIONTYPE.PRDCCPROMPT_TT_SALE
                        End Select

                        ' The prompt receives both amounts, both currency codes and the exchange
                        ' rate from the enquiry, so the customer sees both currencies.
                        oDccPrompt.dExchangeRate = TextUtils.ConvertToDouble(oDccEnquiry.strExchangeRate)
                        oDccPrompt.strBaseAmount = oDccEnquiry.strDccAmount ' Base amount (in base currency)
                        oDccPrompt.strForeignAmount = oDccEnquiry.strAmount ' Foreign amount (in foreign currency)
                        oDccPrompt.strBaseCurrencyCode = oDccEnquiry.strDccCurrencyCode ' Base currency code (ISO)
                        oDccPrompt.strForeignCurrencyCode = oDccEnquiry.strCurrencyCode ' Foreign currency code (ISO)
                        oDccPrompt.lDccDisplayOptions = oDccEnquiry.lDccDisplayOptions
                        oDccPrompt.strDccProvider = oDccEnquiry.strDccProvider
                        oDccPrompt.strMarkupTrailerText = oDccEnquiry.strMarkupTrailerText
                        oDccPrompt.lExchangeRateDisplayDecimals = oDccEnquiry.lExchangeRateDisplayDecimals
                        oDccPrompt.strForeignSourceTimestamp = oDccEnquiry.strForeignSourceTimestamp
                        ' Colons in the extra DCC info are changed to commas so the CSV parser can
                        ' split it. Example: "a:b" gives fields "a" and "b".
                        Dim strExchangeDetails As String = oDccEnquiry.strExtraDccInfo.Replace(":", ",")

                        oTrxCurrency.BreakOutFields(arrExtraFields, iExtraFieldCount, strExchangeDetails)
                        If iExtraFieldCount >= 1 Then
                            ' The first field becomes the margin and the second the rate source,
                            ' each only if present; any later fields are ignored.
                            oDccPrompt.strMargin = arrExtraFields(0)
                            oTxInfo.DccMargin = arrExtraFields(0)
                        End If
                        If iExtraFieldCount >= 2 Then
                            oDccPrompt.strRateSource = arrExtraFields(1)
                            oTxInfo.strRateSource = arrExtraFields(1)
                        End If

                        oDccPrompt.Session = _session

                        ' If the prompt call fails, nothing changes and the DCC status stays as it
                        ' was.
                        If oDccPrompt.DccPrompt() = RETURNCODE_SUCCEEDED Then
                            'Check response code to check if it is accepted/rejected
                            If oDccPrompt.lResponseCode = PRClientDccPrompt.PRDCCPROMPT_RESPONSECODE.PRDCCPROMPT_RC_ACCEPTED Then
                                ' The original merchant-currency total (sale plus gratuity) is
                                ' kept in strDccAmount before the sale amount is replaced.
                                oTxInfo.strDccAmount = TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + TextUtils.ConvertToInt(oTxInfo.strGratuity)
                                ' The sale amount becomes the foreign amount from the enquiry,
                                ' which includes any gratuity until it is split out below.
                                oTxInfo.strSaleAmount = oDccEnquiry.strAmount
                                oTxInfo.lDccStatus = PRClientTransInfo.PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_ACCEPTEDBYCUSTOMER
                                oTxInfo.strDccCurrCode = oTxInfo.strISOCode
                                ' The original currency moves to strDccCurrCode and the foreign
                                ' currency takes its place in strISOCode, along with its exponent
                                ' and rate.
                                oTxInfo.strISOCode = oDccEnquiry.strCurrencyCode
                                oTxInfo.lCurrencyExponent = oDccEnquiry.lCurrencyExponent
                                oTxInfo.strExchangeRate = oDccEnquiry.strExchangeRate
                                'Calculate Gratuity if exists
                                If Not oTxInfo.strGratuity Is Nothing AndAlso oTxInfo.strGratuity.Length > 0 Then
                                    ' The gratuity is converted separately and subtracted from the
                                    ' foreign total. For example, a foreign total of 1300 with a
                                    ' converted gratuity of 170 leaves a sale amount of 1130.
                                    oTxInfo.strGratuity = CurrencyUtils.CalculateDccAmount(TextUtils.ConvertToDouble(oTxInfo.strGratuity), 2, CDbl(oDccEnquiry.strExchangeRate), oDccEnquiry.lCurrencyExponent)
                                    ' The sale amount is the foreign total minus the converted
                                    ' gratuity.
                                    oTxInfo.strSaleAmount = TextUtils.ConvertToInt(oDccEnquiry.strAmount) - TextUtils.ConvertToInt(oTxInfo.strGratuity)
                                End If

                                oTxInfo.strDccTrailor = oDccEnquiry.strReceiptDisclaimer ' Sales Draft required text
                            Else
                                ' A declined prompt records the rejection and leaves the amounts
                                ' and currency unchanged.
                                oTxInfo.lDccStatus = PRClientTransInfo.PRTRANSINFO_DCCSTATUS.PRTRANSINFO_DCC_REJECTEDBYCUSTOMER
                            End If
                        End If
                    End If
                End If
            End If
        Catch NonSpecificException As Exception
            ' An exception leaves oTxInfo as far as it got, and AuthTransaction continues with it.
            m_strErrorMessage = "PRClientTransaction.DoAutomaticDcc() Failded - " & NonSpecificException.Message()
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the last stored error text after ObscureData.ObscureNumericStrings has processed it.
    ''' The stored field itself is not changed.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            ' Every read passes the stored message through ObscureNumericStrings again.
            strErrorMessage = ObscureData.ObscureNumericStrings(m_strErrorMessage, 13, 6, 4)
        End Get
    End Property

    ''' <summary>
    ''' Holds the code from the last failure path that ran. Successful calls do not reset it, so
    ''' read it only after a result other than 0.
    ''' </summary>
    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' The session shared by every operation. Assign it before calling any public method; the
    ''' instance keeps this reference between calls.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            ' Only the reference is stored; login and connection state are checked on the session
            ' at each call.
            _session = value
        End Set
    End Property
End Class
