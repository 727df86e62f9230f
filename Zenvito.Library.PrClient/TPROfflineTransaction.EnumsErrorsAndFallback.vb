' Holds the error-reporting, card-fallback and secure-channel helpers of the offline transaction
' class. Failure details go into m_strErrorMessage and m_lErrorCode, which the two read-only
' properties expose to callers. SetTransactionErrorCodeAndMessage turns an error category and the
' transaction's entry mode, mode, type, currency and scheme into a localised message and a numeric
' code. ProcessFallbackRequest builds an extra packet and sends it through
' HandleEmvRequestAndResponse as the fallback packet type, then turns the reply into an allow
' flag. EstablishSecureSmChannel gets a public key, generates a session key and IV, and sends
' them, stopping at the first step that fails. The functions return 0 for success and 1 for
' failure.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Localisation

Partial Friend Class TPROfflineTransaction

    ''' <summary>
    ''' Returns whatever message the most recent failing step stored; reading it does not reset it.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Numeric partner of strErrorMessage, e.g. 14800 for an unsupported scheme or transaction, or
    ''' ERRNO_GENERAL_TRAPPEDERROR after a caught exception.
    ''' </summary>
    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Values are implicit, so TRANS_ST_INITIALISE is 0 and each later member is one higher
    ''' (TRANS_ST_COMPLETE is 8); inserting a member in the middle shifts every value after it.
    ''' </summary>
    Private Enum TRANSACTION_STATE
        TRANS_ST_INITIALISE = 0
        TRANS_ST_EMVOPENCARD
        TRANS_ST_EMVADDAMOUNT
        TRANS_ST_EMVPREONLINE
        TRANS_ST_EMVCLOSECARD
        TRANS_ST_EMVPINBYPASS
        TRANS_ST_CARDCHECKS
        TRANS_ST_TRANSCHECKS
        TRANS_ST_COMPLETE
        TRANS_ST_ABORTEMVTRANS
        TRANS_ST_ERROR
        TRANS_ST_CONTACTLESSINFO
    End Enum

    ''' <summary>
    ''' Of these request types, ProcessFallbackRequest maps only TRANS_RT_CARDENQUIRY and
    ''' TRANS_RT_AUTHORISE to a header packet type.
    ''' </summary>
    Public Enum TRANSACTION_REQUESTTYPE
        TRANS_RT_CARDENQUIRY = 0
        TRANS_RT_AUTHORISE
        TRANS_RT_SAVE
        TRANS_RT_CANCEL
        TRANS_RT_PINBYPASS
        TRANS_RT_LIMITENQUIRY
        TRANS_RT_OFFLINECARDENQUIRY
        TRANS_RT_CONFIRMAUTHORISE
        TRANS_RT_CONFIRMDECLINE
        TRANS_RT_CONFIRMCANCEL
    End Enum

    ''' <summary>
    ''' Categories accepted by SetTransactionErrorCodeAndMessage; each category selects a different
    ''' code family.
    ''' </summary>
    Private Enum TRANSACTION_ERRORTYPES
        TRANS_ET_DATAENTRYMODENOTSUPPORTED = 0
        TRANS_ET_TRANSMODENOTSUPPORTED
        TRANS_ET_TRANSNOTSUPPORTED
        TRANS_ET_DATAENTRYNOPERMITTEDLIMITS
        TRANS_ET_TRANSTYPENOPERMITTEDLIMITS
    End Enum

    ''' <summary>
    ''' Packet kinds for HandleEmvRequestAndResponse; ProcessFallbackRequest sends EMV_PT_FALLBACK,
    ''' value 5.
    ''' </summary>
    Private Enum EMV_PACKETTYPE
        EMV_PT_OPENCARD = 0
        EMV_PT_ADDAMOUNT
        EMV_PT_PREONLINE
        EMV_PT_CLOSECARD
        EMV_PT_PINBYPASS
        EMV_PT_FALLBACK
        EMV_PT_CONTACTESSINFO
    End Enum

#Region "Error message got from core"

    ''' <summary>
    ''' Overwrites the class error state. Codes are 14600 dipped, 14400 keyed, 14500 swiped or
    ''' tapped, 14700 mail order, 14800 otherwise unsupported, 13800 no entry-mode limits, 13900 no
    ''' transaction-type limits. When a nested Select matches nothing, such as an unsupported entry
    ''' mode other than the four listed, the previous message and code stay as they were.
    ''' </summary>
    Private Sub SetTransactionErrorCodeAndMessage(ByVal lErrorType As TRANSACTION_ERRORTYPES, _
                                                    ByRef oTxInfo As PRClientTransInfo)
        Dim strError As String
        strError = ""

        Select Case lErrorType
            Case TRANSACTION_ERRORTYPES.TRANS_ET_DATAENTRYMODENOTSUPPORTED
                Select Case oTxInfo.lDataEntry
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_CARDNOTIC)
                        m_lErrorCode = 14600

                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_CARDNOTKEY)
                        m_lErrorCode = 14400

                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_CARDNOTSWIPED)
                        m_lErrorCode = 14500

                    ' Tapped cards get the same code as swiped cards but a contactless-specific
                    ' message.
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_CONTACTLESSCARDNOTSWIPED)
                        m_lErrorCode = 14500
                End Select


            Case TRANSACTION_ERRORTYPES.TRANS_ET_TRANSMODENOTSUPPORTED
                If oTxInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER Then
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_EJCOMMNOPRECOMM)
                    m_lErrorCode = 14700
                Else
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_SCHEMEDOESNOTSUPPORT)
                    m_lErrorCode = 14800
                End If

            Case TRANSACTION_ERRORTYPES.TRANS_ET_TRANSNOTSUPPORTED
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_SCHEMEDOESNOTSUPPORT)
                m_lErrorCode = 14800

            Case TRANSACTION_ERRORTYPES.TRANS_ET_DATAENTRYNOPERMITTEDLIMITS
                ' The entry-mode prefix is fixed English text, not localised. Tapped or other
                ' entry adds no prefix, so the message then starts with the localised text.
                ' Example: keyed entry and scheme "visa" give "KEYED <limits message> VISA".
                Select Case oTxInfo.lDataEntry
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                        strError = "CHIPPED "
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                        strError = "KEYED "
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                        strError = "SWIPED "
                End Select
                strError = strError & LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_NODELIMITSCONFIGURED) & " " & UCase(oTxInfo.strScheme)
                m_strErrorMessage = strError
                m_lErrorCode = 13800

            Case TRANSACTION_ERRORTYPES.TRANS_ET_TRANSTYPENOPERMITTEDLIMITS
                Select Case oTxInfo.lDataEntry
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                        strError = "CHIPPED "
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                        strError = "KEYED "
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                        strError = "SWIPED "

                End Select
                ' The type text follows the entry prefix, and unmatched types add nothing.
                ' Example: a swiped refund with scheme "mc" gives "SWIPED REFUND <limits message>
                ' <ISO code> MC".
                Select Case oTxInfo.lTransactionType
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
                        strError = strError & "SALE "
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
                        strError = strError & "SALE WITH CASH "
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
                        strError = strError & "CASH ADVANCE "
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                        strError = strError & "PREAUTH SALE "
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE
                        strError = strError & "FINAL SALE "
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
                        strError = strError & "REFUND "
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH
                        strError = strError & "CHEQUE AUTH "
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                        strError = strError & "PREAUTH REFUND "
                    Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND
                        strError = strError & "FINAL REFUND "
                End Select
                strError = strError & LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSG_NODELIMITSCONFIGUREDFORCURR) & " " & oTxInfo.strISOCode & " " & UCase(oTxInfo.strScheme)
                m_strErrorMessage = strError
                m_lErrorCode = 13900
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Returns 0 when the fallback exchange succeeded, otherwise 1 or the non-zero result of
    ''' HandleEmvRequestAndResponse. bAllowFallback is written only on a 0 result, so callers should
    ''' set it before the call.
    ''' </summary>
    Private Function ProcessFallbackRequest(ByVal lRequestType As TRANSACTION_REQUESTTYPE, _
                                            ByRef oTxInfo As PRClientTransInfo, _
                                            ByRef bAllowFallback As Boolean, _
                                            ByVal bForceClearFallback As Boolean) As Integer
        Try
            ProcessFallbackRequest = 1
            ' With internal comms enabled, fallback is granted at once and no packet is sent.
            If _session.Parameters.bInternalSmartManagerComms Then
                bAllowFallback = True
                Return 0
            End If
            Dim oFallbackInfo As New TPRExtraPacketData
            ' The card reader index is 0 when E2EE is disabled and -1 when any E2EE mode is
            ' active.
            If _session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DISABLED Then
                oFallbackInfo.lCardReaderIndex = 0
            Else
                oFallbackInfo.lCardReaderIndex = -1
            End If


            ' Keyed or dipped entry, or a forced clear, sends a clear-fallback request rather than
            ' naming the packet type that triggered fallback.
            If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) Or _
                (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) Or _
                (bForceClearFallback) Then
                oFallbackInfo.bClearFallback = True
            Else
                Dim tHeader As TPRHeaderPkt = New TPRHeaderPkt(_session)
                ' Other request types leave strPacketType unset, so the packet goes without a type
                ' ID.
                Select Case lRequestType
                    Case TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY
                        oFallbackInfo.strPacketType = tHeader.GetPacketTypeIDStr(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDENQUIRY)
                    Case TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE
                        oFallbackInfo.strPacketType = tHeader.GetPacketTypeIDStr(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE)
                End Select
                tHeader = Nothing
            End If

            ProcessFallbackRequest = HandleEmvRequestAndResponse(TPROfflineTransaction.EMV_PACKETTYPE.EMV_PT_FALLBACK, oTxInfo, oFallbackInfo)

            If ProcessFallbackRequest = 0 Then
                ' Only an authorised fallback response allows fallback; a decline or any other
                ' code gives False.
                bAllowFallback = Iif(oFallbackInfo.lFallbackResponse = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED, True, False)
            End If

        Catch excp As Exception
            m_strErrorMessage = "TPROfflineTransaction.ProcessFallbackRequest() Failed - " & excp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ProcessFallbackRequest = 1
        End Try
    End Function

    ''' <summary>
    ''' Loads the offline sequence-number settings from the configured file location.
    ''' </summary>
    Private Sub InitialiseOfflineSequenceNumber()
        ' Exceptions are not rethrown; a failed sequence-number setup sets the error code and
        ' message.
        Try
            Dim oSeqNo As New TPRClientOfflineSeqNo
            oSeqNo.InitialiseOfflineSeqNoSettings(_session.Parameters.strConfigFileLocation)
            oSeqNo = Nothing
        Catch excp As Exception
            m_strErrorMessage = "TPROfflineTransaction.InitialiseOfflineSequenceNumber() Failed - " & excp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.Logit(m_strErrorMessage, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 at once when E2EE is disabled or when the session already holds both an AES
    ''' session key and an IV, so the key exchange runs only when one of them is missing.
    ''' </summary>
    Private Function EstablishSecureSmChannel() As Long
        Try
            EstablishSecureSmChannel = 1
            If _session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DISABLED Then
                Return 0
            End If

            ' Both values must be non-empty; if either is empty, a fresh key and IV are
            ' negotiated.
            If (_session.GetSmAesInitVector <> "" And _session.GetSmAesSessionKey <> "") Then
                Return 0
            End If

            Dim oCmsKey As New TPRClientPublicKey(_session)
            Dim oEncKeyFile As New TPrEncryptionKeyFile
            Dim oSessionKeyTx As New TPRClientSessionKey(_session)

            ' The three steps depend on each other in order: the public key fills oEncKeyFile,
            ' then the session key and IV are generated into the session, then both are sent under
            ' that public key. The first failure copies its source object's error and stops the
            ' chain.
            If oCmsKey.GetPublicKey(oEncKeyFile, False, _session.GetCurrentMerchantID, _session.GetCurrentClientID, True) <> 0 Then
                m_strErrorMessage = oCmsKey.strErrorMessage
                m_lErrorCode = oCmsKey.lErrorCode

                TPRClientLog.Logit("Failed getting public key from sm [" & m_strErrorMessage & "]", True)
            ElseIf _session.GenerateSessionKeyAndIv(_session.Parameters.lEncryptionType, True) <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode

                TPRClientLog.Logit("Failed generating sm session key", True)
            ElseIf oSessionKeyTx.SendSessionKey(oEncKeyFile.strKey, _session.GetSmAesSessionKey, _session.GetSmAesInitVector, oEncKeyFile.lKeyIndex, True) <> 0 Then
                m_strErrorMessage = oSessionKeyTx.strErrorMessage
                m_lErrorCode = oSessionKeyTx.lErrorCode

                TPRClientLog.Logit("Failed exchanging session key with sm [" & m_strErrorMessage & "]", True)
            Else
                EstablishSecureSmChannel = 0
            End If
            oCmsKey = Nothing
            oEncKeyFile = Nothing
            oSessionKeyTx = Nothing

        Catch excp As Exception
            ' Any exception in the chain reports failure even if some steps already succeeded,
            ' such as a session key already generated.
            m_strErrorMessage = "TPROfflineTransaction.EstablishSecureSmChannel() Failed - " & excp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            EstablishSecureSmChannel = 1
        End Try
    End Function


End Class
