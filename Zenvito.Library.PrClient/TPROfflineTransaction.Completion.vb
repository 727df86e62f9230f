Imports Zenvito.Library.Common

Partial Friend Class TPROfflineTransaction

    ''' <summary>
    ''' Finishes a keyed or swiped offline request once DoTransactionChecks passed. An authorise is
    ''' approved under the floor limit and referred above it, where the scheme allows voice
    ''' authorisation; it gets the next offline sequence number and a local auth code. A save
    ''' writes the transaction to the offline file. Returns 0 or 1 with the error set.
    ''' </summary>
    Private Function CompleteNonChippedTransaction(ByVal lRequestType As TRANSACTION_REQUESTTYPE, ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef oCardConfig As TPRCardConfiguration) As Integer
        ' Every failure inside the Try returns 1 with m_strErrorMessage and m_lErrorCode set, so
        ' callers only test for a non-zero result and read the error fields.
        Try
            ' Only an authorise decides its response code here; a save keeps whatever response
            ' code the caller already put on oTxInfo.
            If lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE Then
                ' The floor limit test wins over the voice check, so an under-limit request is
                ' approved even when the scheme rules forbid voice authorisation.
                If oExtraInfo.bUnderFloorLimit Then
                    oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                ElseIf IsVoiceAuthAllowed(oCardConfig) Then
                    oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED
                Else
                    m_strErrorMessage = ERRMSG_OFFLINETX_VOICEAUTHNOTALLOWED
                    m_lErrorCode = ERRNO_OFFLINETX_VOICEAUTHNOTALLOWED
                    Return 1
                End If
                ' Both approved and referred authorises are marked as device generated; the
                ' disallowed case has already returned, so it never reaches this line.
                oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN
            End If

            ' The keyed or swiped path shares the numbering, auth code and file-save steps with
            ' the chip path, so both paths produce records in the same form.
            Return CompleteChippedTransaction(lRequestType, oTxInfo, oExtraInfo, oCardConfig)

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.CompleteNonChippedTransaction() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Finishes an offline request whose response code is already decided (by the card for chip
    ''' and contactless). An authorise gets the next offline sequence number, the auth code and the
    ''' message. A save keeps the reference of its authorise (or takes the next number) and is
    ''' written to the offline file. Returns 0 or 1 with the error set.
    ''' </summary>
    Private Function CompleteChippedTransaction(ByVal lRequestType As TRANSACTION_REQUESTTYPE, ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef oCardConfig As TPRCardConfiguration) As Integer
        ' The sequence number lives in the config file location, not in this object, so a new
        ' instance per call still continues the same count.
        Dim oSeqNo As New TPRClientOfflineSeqNo

        Try
            ' An authorise always takes a fresh number. A save keeps the reference of the
            ' authorise it follows, and only takes a new number when that reference is 0.
            If lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE Or oTxInfo.lTransRefNo = 0 Then
                ' The number is read before the stored one is advanced, so this transaction keeps
                ' the value read and the next request sees the advanced value.
                oTxInfo.lTransRefNo = CInt(oSeqNo.GetOfflineSequenceNumber(_session.Parameters.strConfigFileLocation))
                oSeqNo.IncrementOfflineSequenceNumber(_session.Parameters.strConfigFileLocation)
            End If

            ' This runs for saves too. A save that carries an auth code keeps it, because a local
            ' code is only generated when the field is empty.
            SetAuthCodeAndAuthMessage(oTxInfo, oExtraInfo, oCardConfig)

            ' An authorise is only answered and is never written here; only a save reaches the
            ' offline file.
            If lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_SAVE Then
                Return SaveTransactionToFile(oTxInfo, oExtraInfo)
            End If
            Return 0

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.CompleteChippedTransaction() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' An authorised transaction without an auth code gets the local one. A referral gets the
    ''' acquirer's referral phone number and voice authorisation message.
    ''' </summary>
    Private Sub SetAuthCodeAndAuthMessage(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef oCardConfig As TPRCardConfiguration)
        ' Response codes other than these three, such as unconfirmed, leave strAuthCode and
        ' strMessage as they were.
        Select Case oTxInfo.lResponseCode
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                ' An auth code that is already set, for example one supplied by the card, is never
                ' replaced by a local one.
                If oTxInfo.strAuthCode = "" Then
                    oTxInfo.strAuthCode = GenerateLocalAuthCode(oTxInfo)
                End If
                oTxInfo.strMessage = "AUTHORISED"
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED
                oTxInfo.strAuthCode = ""
                oTxInfo.strMessage = "REFERRED"
                ' lAcquirerRecID counts from 1 while GetFieldValue rows count from 0, so record 1
                ' reads row 0. A value of 0 or less leaves the phone number unset and the message
                ' as "REFERRED".
                If oExtraInfo.lAcquirerRecID > 0 Then
                    oTxInfo.strRefTelNo = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_REFERRALPHONENO, oExtraInfo.lAcquirerRecID - 1)
                    Dim strVoiceMessage As String = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_ACQUIRERS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_VOICEAUTHMSG, oExtraInfo.lAcquirerRecID - 1)
                    ' An empty configured voice message keeps the plain "REFERRED" text.
                    If strVoiceMessage <> "" Then oTxInfo.strMessage = strVoiceMessage
                End If
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED
                oTxInfo.strAuthCode = ""
                oTxInfo.strMessage = "DECLINED"
        End Select
    End Sub

    Private Function IsVoiceAuthAllowed(ByRef oCardConfig As TPRCardConfiguration) As Boolean
        ' Only the first scheme rules row (index 0) is read, and it is trimmed before the tests
        ' below.
        Dim strAllowed As String = VB6Wrapper.Trim(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_VOICEAUTHALLOWED, 0))
        ' Either test can allow voice authorisation. For example, " y " passes the text test after
        ' trimming and upper-casing, and "1" passes the numeric test.
        Return VB6Wrapper.UCase(strAllowed) = "Y" Or TextUtils.ConvertToInt(strAllowed) <> 0
    End Function

    ''' <summary>
    ''' Authorises or declines (oTxInfo.lResponseCode) a stored transaction of this merchant and
    ''' oExtraInfo's client, found by oTxInfo.lTransRefNo. A referral is authorised with the voice
    ''' auth code in oTxInfo.strAuthCode; an unconfirmed transaction is confirmed without one. The
    ''' record is rewritten with the result. Returns 0 or 1 with the error set.
    ''' </summary>
    Private Function ConfirmTransaction(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData) As Integer
        Dim oTransFile As New TPRTransactionFile
        Dim oHeader As New TPRHeaderPkt(_session)
        Dim oPayload As New TPRPayLoadPacket(_session)
        ' BreakOutPacket below overwrites oTxInfo with each stored record it parses, so the
        ' requested response, voice auth code and reference are copied here first.
        Dim lRequestedResponse As PRClientTransInfo.PRTRANSINFO_RESPONSECODE = oTxInfo.lResponseCode
        Dim strVoiceAuthCode As String = oTxInfo.strAuthCode
        Dim lTransRefNo As Integer = oTxInfo.lTransRefNo
        Dim strRecord As String = ""
        Dim strRecordHeader As String = ""
        Dim strRecordPayload As String = ""
        Dim lPayloadLength As Integer
        Dim lCount As Integer
        Dim lFound As Integer = 0
        Dim i As Integer

        Try
            ' Unlike GetCumulativeOfflineAmount, a missing file is an error here, because there is
            ' no record that could be confirmed.
            If Not oTransFile.DoesTransactionFileExist(_session.Parameters.strOfflineTransFileLocation) Then
                m_strErrorMessage = ERRMSG_OFFLINETX_FILENOTFOUND
                m_lErrorCode = ERRNO_OFFLINETX_FILENOTFOUND
                Return 1
            End If
            If oTransFile.OpenTransactionFile(_session.Parameters.strOfflineTransFileLocation, True, lCount) <> 0 Then
                m_strErrorMessage = oTransFile.strErrorMessage
                m_lErrorCode = oTransFile.lErrorCode
                Return 1
            End If

            ' Records are counted from 1, and lFound keeps that position among all records,
            ' including those of other clients, for DeleteRecords later.
            For i = 1 To lCount
                ' OrElse stops at the first failing step. Any read or parse failure ends the scan
                ' with the read error set, and the file is still closed after the loop.
                If oTransFile.GetNextRecord(strRecord, _session.Parameters.bOfflineEncryptTransFile) <> 0 OrElse
                        oHeader.CheckForCSVHeader(strRecord, strRecordHeader, strRecordPayload, lPayloadLength) <> 0 OrElse
                        oHeader.BreakOutPacket(strRecordHeader) <> 0 Then
                    m_strErrorMessage = ERRMSG_OFFLINETX_READFILEFAILURE
                    m_lErrorCode = ERRNO_OFFLINETX_READFILEFAILURE
                    Exit For
                End If
                ' Records of other clients or merchants are skipped without parsing their payload.
                If oExtraInfo.strClientID = oHeader.strClientId And _session.GetCurrentMerchantID() = oHeader.strMerchantId Then
                    If oPayload.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV, oTxInfo, strRecord, oExtraInfo) <> 0 Then
                        m_strErrorMessage = oPayload.strErrorMessage
                        m_lErrorCode = oPayload.lErrorCode
                        Exit For
                    ElseIf oTxInfo.lTransRefNo = lTransRefNo Then
                        lFound = i
                        Exit For
                    End If
                End If
            Next i
            ' Every way out of the loop passes through this line, so the file is closed before the
            ' record is rewritten.
            oTransFile.CloseTransactionFile()

            ' After Exit For, i stays at or below lCount, and the error set inside the loop is
            ' kept. Only a full scan leaves i at lCount + 1, for example 1 when the file is empty,
            ' and reports the transaction as not found.
            If lFound = 0 Then
                If i > lCount Then
                    m_strErrorMessage = ERRMSG_OFFLINETX_TRANSNOTFOUND
                    m_lErrorCode = ERRNO_OFFLINETX_TRANSNOTFOUND
                End If
                Return 1
            End If

            ' oTxInfo now holds the stored transaction.
            If oTxInfo.bTransactionCancelled Then
                ' A cancelled record can be neither authorised nor declined.
                m_strErrorMessage = ERRMSG_OFFLINETX_CONFIRMNOTALLOWED
                m_lErrorCode = ERRNO_OFFLINETX_CONFIRMNOTALLOWED
                Return 1
            End If
            ' Any requested response other than authorised is treated as a decline request.
            If lRequestedResponse = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED Then
                If oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED Then
                    m_strErrorMessage = ERRMSG_OFFLINETX_ALREADYAUTHORISED
                    m_lErrorCode = ERRNO_OFFLINETX_ALREADYAUTHORISED
                    Return 1
                ElseIf strVoiceAuthCode <> "" Then
                    If oTxInfo.lResponseCode <> PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED Then
                        m_strErrorMessage = ERRMSG_OFFLINETX_NOTAREFERREDTX
                        m_lErrorCode = ERRNO_OFFLINETX_NOTAREFERREDTX
                        Return 1
                    End If
                    ' The stored auth code and source are replaced only on the voice path; an
                    ' unconfirmed record keeps its own.
                    oTxInfo.strAuthCode = strVoiceAuthCode
                    oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEVOICE
                ElseIf oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED Then
                    m_strErrorMessage = ERRMSG_OFFLINETX_EMPTYAUTHCODE
                    m_lErrorCode = ERRNO_OFFLINETX_EMPTYAUTHCODE
                    Return 1
                ElseIf oTxInfo.lResponseCode <> PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED Then
                    m_strErrorMessage = ERRMSG_OFFLINETX_NOTANUNCONFIRMTX
                    m_lErrorCode = ERRNO_OFFLINETX_NOTANUNCONFIRMTX
                    Return 1
                End If
                oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                oTxInfo.strMessage = "AUTHORISED"
            Else
                ' An authorised record cannot be declined. A referred or unconfirmed record is
                ' declined, and its auth code is cleared.
                If oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED Then
                    m_strErrorMessage = ERRMSG_OFFLINETX_CANNOTDECLINEAUTH
                    m_lErrorCode = ERRNO_OFFLINETX_CANNOTDECLINEAUTH
                    Return 1
                ElseIf oTxInfo.lResponseCode <> PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED And
                        oTxInfo.lResponseCode <> PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED Then
                    m_strErrorMessage = ERRMSG_OFFLINETX_CONFIRMNOTALLOWED
                    m_lErrorCode = ERRNO_OFFLINETX_CONFIRMNOTALLOWED
                    Return 1
                End If
                oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED
                oTxInfo.strAuthCode = ""
                oTxInfo.strMessage = "DECLINED"
            End If

            ' The record is replaced by the confirmed one.
            Dim lRecordsToDelete() As Integer = {lFound}
            ' A backup copy is used only when a backup location is configured.
            Dim bBackup As Boolean = _session.Parameters.strOfflineBackupTransFileLocation <> ""
            ' The merchant ID is set on oExtraInfo before the record is rebuilt from oTxInfo and
            ' oExtraInfo.
            oExtraInfo.strMerchantID = _session.GetCurrentMerchantID()
            ' The old record is removed by its position first, then the record is rebuilt and
            ' added. Each step runs only if the one before it succeeded.
            If oTransFile.DeleteRecords(_session.Parameters.strOfflineTransFileLocation, bBackup, _session.Parameters.strOfflineBackupTransFileLocation, lRecordsToDelete, 1) <> 0 Then
                m_strErrorMessage = oTransFile.strErrorMessage
                m_lErrorCode = oTransFile.lErrorCode
            ElseIf oPayload.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV, oTxInfo, strRecord, oExtraInfo) <> 0 Then
                m_strErrorMessage = oPayload.strErrorMessage
                m_lErrorCode = oPayload.lErrorCode
            ElseIf oTransFile.AddTransaction(_session.Parameters.strOfflineTransFileLocation, bBackup, _session.Parameters.strOfflineBackupTransFileLocation, _session.Parameters.bOfflineEncryptTransFile, strRecord) <> 0 Then
                m_strErrorMessage = oTransFile.strErrorMessage
                m_lErrorCode = oTransFile.lErrorCode
            Else
                Return 0
            End If
            ' Any of the three failures falls through to 1 with that step's error copied.
            Return 1

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.ConfirmTransaction() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Adds up the sale and cash amounts of the approved offline transactions stored for this
    ''' card (by its PAN or masked PAN), for the floor limit check. Returns 0 (totals 0 when there
    ''' is no file) or 1 when the file cannot be read.
    ''' </summary>
    Private Function GetCumulativeOfflineAmount(ByVal strPan As String, ByRef lSaleTotal As Integer, ByRef lCashTotal As Integer) As Integer
        Dim oTransFile As New TPRTransactionFile
        Dim oHeader As New TPRHeaderPkt(_session)
        Dim oPayload As New TPRPayLoadPacket(_session)
        Dim oStoredTx As PRClientTransInfo
        Dim strRecord As String = ""
        Dim strRecordHeader As String = ""
        Dim strRecordPayload As String = ""
        Dim lPayloadLength As Integer
        Dim lCount As Integer

        Try
            ' The totals are cleared first, so a missing file reports 0 and 0. A read failure
            ' part-way through leaves the sums gathered so far.
            lSaleTotal = 0
            lCashTotal = 0
            ' No offline file means no offline spend on this card yet, which is not an error.
            If Not oTransFile.DoesTransactionFileExist(_session.Parameters.strOfflineTransFileLocation) Then
                Return 0
            End If
            If oTransFile.OpenTransactionFile(_session.Parameters.strOfflineTransFileLocation, True, lCount) <> 0 Then
                m_strErrorMessage = oTransFile.strErrorMessage
                m_lErrorCode = oTransFile.lErrorCode
                Return 1
            End If

            ' A chip card's PAN is stored masked; a PAN stored encrypted cannot be matched.
            Dim strMaskedPan As String = ObscureData.ObscureCardNumber(strPan)
            For i As Integer = 1 To lCount
                ' A fresh object for each record stops fields of one record carrying over into the
                ' next.
                oStoredTx = New PRClientTransInfo
                ' Unlike ConfirmTransaction, no client or merchant filter is applied, so matching
                ' records of every client count toward the totals.
                If oTransFile.GetNextRecord(strRecord, _session.Parameters.bOfflineEncryptTransFile) <> 0 OrElse
                        oHeader.CheckForCSVHeader(strRecord, strRecordHeader, strRecordPayload, lPayloadLength) <> 0 OrElse
                        oPayload.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV, oStoredTx, strRecord, New TPRExtraPacketData) <> 0 Then
                    ' The file is closed before this early return, since the close after the loop
                    ' is not reached.
                    oTransFile.CloseTransactionFile()
                    m_strErrorMessage = ERRMSG_OFFLINETX_READFILEFAILURE
                    m_lErrorCode = ERRNO_OFFLINETX_READFILEFAILURE
                    Return 1
                End If
                ' Only authorised and unconfirmed records count. For example, a 1000 authorised
                ' sale, a 500 referred sale and a 200 unconfirmed cash amount on the same PAN give
                ' a sale total of 1000 and a cash total of 200.
                If (oStoredTx.strPan = strPan Or oStoredTx.strPan = strMaskedPan) And Not oStoredTx.bTransactionCancelled And
                        (oStoredTx.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED Or
                         oStoredTx.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED) Then
                    ' The stored amounts are strings and are added as integers in the units they
                    ' were stored in.
                    lSaleTotal += TextUtils.ConvertToInt(oStoredTx.strSaleAmount)
                    lCashTotal += TextUtils.ConvertToInt(oStoredTx.strCashAmount)
                End If
            Next
            oTransFile.CloseTransactionFile()
            Return 0

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.GetCumulativeOfflineAmount() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

End Class
