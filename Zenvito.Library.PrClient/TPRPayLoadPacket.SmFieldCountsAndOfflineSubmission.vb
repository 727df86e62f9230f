' Holds version-keyed field-count enums for the payload packet class and a class that uploads
' stored offline transactions through a PRClientSession. SubmitTransactions walks a till
' transaction file one record at a time and passes each record to SubmitSingleTransaction. A
' record is deleted from the file only when that call returns success; records judged malformed or
' not to be sent are left in place and skipped. SubmitSingleTransaction parses the stored CSV
' record, rebuilds it as a save or petrol-save payload behind a header, sends it through the
' session and reads the reply header to decide the outcome, with gift-card saves then confirmed by
' ConfirmGiftCardTransaction. When the session parameter bStoreOfflineTxsOnPed is set,
' SubmitOfflinePedTransactions then runs a batch exchange that keeps forwarding each received save
' packet and its reply until a batch packet ends it. Errors from every step land in two shared
' fields read through ErrorCode and ErrorMessage.
Imports Zenvito.Library.Common

Partial Friend Class TPRPayLoadPacket
    ''' <summary>
    ''' Each Sm enum pairs a version-suffixed member with a field count. Within every enum that has
    ''' more than one member, the count rises as the suffix number rises; SmCloseCardRequestCount,
    ''' for example, runs 3, 4, 9, 10.
    ''' </summary>
    Private Enum SmOpenCardResponseCount
        FieldCount_v36 = 7
        FieldCount_v46 = 8
    End Enum

    ''' <summary>
    ''' The counts match SmOpenCardResponseCount for v36 (7) but gain an extra v40 step, so v46 here
    ''' is 9 rather than 8.
    ''' </summary>
    Private Enum SmOpenCardFieldCount
        FieldCount_v36 = 7
        FieldCount_v40 = 8
        FieldCount_v46 = 9
    End Enum

    Private Enum SmCloseCardRequestCount
        FieldCount_v36 = 3
        FieldCount_v46 = 4
        FieldCount_v58 = 9
        FieldCount_v71 = 10
    End Enum

    Private Enum SmAddAmountRequestCount
        FieldCount_v36 = 11
        FieldCount_v46 = 12
        FieldCount_v91 = 13
    End Enum

    ''' <summary>
    ''' The jump from 19 to 23 between the v38 and v45 members is the largest single step in these
    ''' enums.
    ''' </summary>
    Private Enum SmPreOnlineResponseCount
        FieldCount_v36 = 18
        FieldCount_v38 = 19
        FieldCount_v45 = 23
        FieldCount_v46 = 24
    End Enum

    ''' <summary>
    ''' Has only one member, so there is no earlier count to fall back to for this request.
    ''' </summary>
    Private Enum SmContactlessInfoRequestCount
        FieldCount_v58 = 2
    End Enum

    Private Enum SmContactlessInfoResponseCount
        FieldCount_v58 = 35
        FieldCount_v61 = 36
    End Enum

End Class

''' <summary>
''' Each instance is bound to one session and keeps the last error and the last private-save
''' transaction reference across calls.
''' </summary>
Friend Class TPRSubmitOfflineTransactions
    ''' <summary>
    ''' Return values of SubmitOfflinePedTransactions; every path that does not reach a batch packet
    ''' leaves the failed value 1.
    ''' </summary>
    Private Const PR_BATCH_FINISHED As Long = 0
    Private Const PR_CONNECTIONS_FAILED As Long = 1
    ''' <summary>
    ''' SubmitTransactions acts on these values: SUCCESS deletes the record, ERRORFORMAT and
    ''' NOSUBMIT keep it and move past it, and FAILED or any other value stops the whole loop.
    ''' </summary>
    Friend Enum TPRSUBMITTRANS_RESULT
        TPRSUBMITTRANS_RESULT_SUCCESS = 0
        TPRSUBMITTRANS_RESULT_FAILED = 1
        TPRSUBMITTRANS_RESULT_ERRORFORMAT = 2
        TPRSUBMITTRANS_RESULT_NOSUBMIT = 3
    End Enum
    ''' <summary>
    ''' These two fields are written only on failure paths and are never cleared at the start of a
    ''' call, so they can still hold an earlier record's error after a later call succeeds.
    ''' </summary>
    Dim m_strErrorMessage As String = ""
    Dim m_lErrorCode As Integer
    Private _session As PRClientSession
    ''' <summary>
    ''' Set only on the private-save path of SubmitSingleTransaction; petrol saves and PED batches
    ''' leave it unchanged.
    ''' </summary>
    Private _transactionReference As Integer = 0

    ''' <summary>
    ''' On a null session the call is logged and _session stays Nothing, so any later method that
    ''' reaches _session throws and falls into its own Catch, reporting failure.
    ''' </summary>
    Public Sub New(ByRef session As PRClientSession)
        If session Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Return
        End If
        _session = session
    End Sub

    ''' <summary>
    ''' Returns 0 only when the file exists, opens, and the record loop finishes without an error; a
    ''' missing file or a failed first open also return 1.
    ''' </summary>
    Public Function SubmitTransactions(strTransactionFileLoc As String, bEncryptedTransFile As Boolean, bBackupTransFile As Boolean, strBackupTransFileLoc As String, bUploadReferrals As Boolean) As Integer

        ' Stays 1 unless the record loop completes, and the Catch forces it back to 1.
        Dim lResult As Integer = 1

        Try

            TPRClientLog.Logit("Checking for offline transactions on till to submit to server...", False)

            Dim oTxnFile As New TPRTransactionFile
            Dim lNoRecords As Integer
            Dim lTempNoRecords As Integer
            Dim strTransRecord As String = ""

            If oTxnFile.DoesTransactionFileExist(strTransactionFileLoc) Then
                'No need to check the evtd here.


                'Count the records in the file
                If oTxnFile.OpenTransactionFile(strTransactionFileLoc, True, lNoRecords) <> 0 Then
                    m_strErrorMessage = oTxnFile.strErrorMessage
                    m_lErrorCode = oTxnFile.lErrorCode
                    TPRClientLog.LogErrorCodeAndMsg(oTxnFile.lErrorCode, oTxnFile.strErrorMessage)
                    oTxnFile.CloseTransactionFile()
                Else

                    ' A one-element array, since Dim x(0) gives index 0 only. It is reused for
                    ' each delete to pass the single record position with a count of 1.
                    Dim alDeletedRecords(0) As Integer

                    oTxnFile.CloseTransactionFile()

                    ' lRecNo counts passes, one per original record. lRecIdx is the 1-based
                    ' position in the current file of the next record to try. It advances only
                    ' when a record is kept, because a deleted record lets the following one take
                    ' its position.
                    Dim lRecNo As Integer = 1
                    Dim bErrorOccurred As Boolean = False
                    Dim lRecIdx As Integer = 1

                    ' Example with three records where the second is a referral and referrals are
                    ' not uploaded. Pass 1 reads position 1, which succeeds and is deleted. Pass 2
                    ' reads position 1, now the old second record; it returns NOSUBMIT and lRecIdx
                    ' becomes 2. Pass 3 reads position 2, the old third record, which succeeds and
                    ' is deleted.
                    While (lRecNo <= lNoRecords) And Not bErrorOccurred

                        ' The file is reopened on every pass because a successful pass has just
                        ' rewritten it through DeleteRecords. The count returned here is ignored.
                        If (oTxnFile.OpenTransactionFile(strTransactionFileLoc, True, lTempNoRecords) <> 0) Then
                            m_strErrorMessage = oTxnFile.strErrorMessage
                            m_lErrorCode = oTxnFile.lErrorCode
                            TPRClientLog.LogErrorCodeAndMsg(oTxnFile.lErrorCode, oTxnFile.strErrorMessage)
                            oTxnFile.CloseTransactionFile()
                            bErrorOccurred = True
                        Else
                            'Read in a record
                            Dim i As Integer = 1
                            ' The file offers only sequential reads, so it reads records 1 through
                            ' lRecIdx and keeps the last one. Later positions therefore cost more
                            ' reads per pass.
                            While (i <= lRecIdx) And Not bErrorOccurred
                                strTransRecord = ""
                                If (oTxnFile.GetNextRecord(strTransRecord, bEncryptedTransFile) <> 0) Then
                                    m_strErrorMessage = oTxnFile.strErrorMessage
                                    m_lErrorCode = oTxnFile.lErrorCode
                                    TPRClientLog.LogErrorCodeAndMsg(oTxnFile.lErrorCode, oTxnFile.strErrorMessage)
                                    oTxnFile.CloseTransactionFile()
                                    bErrorOccurred = True
                                End If
                                i += 1
                            End While
                        End If

                        ' Closes after the read whether or not an error path already closed it, so
                        ' the file is never left open across the submit and delete below.
                        oTxnFile.CloseTransactionFile()

                        'Submit the record
                        If Not bErrorOccurred Then
                            Select Case SubmitSingleTransaction(strTransRecord, bUploadReferrals)
                                Case TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_SUCCESS
                                    alDeletedRecords(0) = lRecIdx

                                    ' Only a successful submit removes the record. The backup flag
                                    ' and location are passed through so DeleteRecords can keep a
                                    ' copy. A delete failure stops the loop, because the positions
                                    ' of later records could no longer be relied on.
                                    If (oTxnFile.DeleteRecords(strTransactionFileLoc, bBackupTransFile, strBackupTransFileLoc, alDeletedRecords, 1) <> 0) Then
                                        m_strErrorMessage = oTxnFile.strErrorMessage
                                        m_lErrorCode = oTxnFile.lErrorCode
                                        TPRClientLog.LogErrorCodeAndMsg(oTxnFile.lErrorCode, oTxnFile.strErrorMessage)
                                        bErrorOccurred = True
                                    End If

                                ' Malformed records stay in the file; stepping lRecIdx past them
                                ' keeps the next pass from rereading the same record.
                                Case TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_ERRORFORMAT

                                    lRecIdx += 1

                                Case TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_NOSUBMIT

                                    lRecIdx += 1

                                ' Covers FAILED, which includes send errors, error or terminate
                                ' replies and unexpected packets, so one communication failure
                                ' ends the run with the remaining records kept.
                                Case Else
                                    bErrorOccurred = True
                            End Select
                        End If

                        lRecNo += 1
                    End While

                    ' bErrorOccurred maps to 1 and a clean run to 0, matching the 0-for-success
                    ' convention used by the other calls here.
                    lResult = VB6Wrapper.Iif(bErrorOccurred, 1, 0)

                End If
            Else
                TPRClientLog.Logit("No offline transactions on till to submit.", False)
            End If
            ' Runs after the till file is handled, whether or not its records failed. Its result
            ' does not change lResult, and its errors show only through the shared error fields.
            If _session.Parameters.bStoreOfflineTxsOnPed Then
                TPRClientLog.Logit("Checking for offline transactions on ped to submit to server...", False)
                SubmitOfflinePedTransactions()
            End If
            TPRClientLog.Logit("Offline transaction submission process finished.", False)
        Catch ex As Exception
            m_strErrorMessage = "TPRSubmitOfflineTransactions.SubmitTransactions() Failed - " + ex.Message
            m_lErrorCode = CInt(ERRNO_GENERAL_TRAPPEDERROR)
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            TPRClientLog.Logit("Offline transaction submission process finished", False)
            lResult = 1
        End Try

        Return (lResult)
    End Function

    ''' <summary>
    ''' Result is one of the TPRSUBMITTRANS_RESULT values. ERRORFORMAT comes only from parse or
    ''' build failures, and NOSUBMIT only from the referral filter. Every failure after a packet is
    ''' built leaves FAILED.
    ''' </summary>
    Public Function SubmitSingleTransaction(strTransRecord As String, bUploadReferrals As Boolean) As Integer
        Dim lResult As Integer = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_FAILED

        Try
            Dim oPayLoadPack As New TPRPayLoadPacket(_session)
            Dim oTxInfo As New PRClientTransInfo
            Dim strOldPacket As String = ""
            Dim strNewPacket As String = ""
            Dim strExtraPacketData As New TPRExtraPacketData
            Dim strPayRouterResponse As String = ""
            Dim strPayRouterError As String = ""

            ' The stored record is parsed as the CSV packet type into oTxInfo and
            ' strExtraPacketData, which later supply the client and merchant IDs for the header.
            If (oPayLoadPack.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV, oTxInfo, strTransRecord, strExtraPacketData) <> 0) Then
                m_strErrorMessage = oPayLoadPack.strErrorMessage
                m_lErrorCode = oPayLoadPack.lErrorCode
                TPRClientLog.LogErrorCodeAndMsg(oPayLoadPack.lErrorCode, oPayLoadPack.strErrorMessage)
                lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_ERRORFORMAT
            ElseIf (Not (bUploadReferrals) And (oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED)) Or (Not (bUploadReferrals) And (oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED)) Then
                'Don't submit unconfirmed transactions.
                'Don't submit referred transactions
                lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_NOSUBMIT
            Else
                'Need to check if a gift card txn.
                If (VB6Wrapper.Instr(VB6Wrapper.UCase(oTxInfo.strScheme), "GIFT") > 0) Then
                    'Mark as a gift card txnn
                    strExtraPacketData.bWeltaNiaGiftCardTxn = True
                    'It always fails with unconfirmed responsecode
                    oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED
                Else
                    'Need to put the original trans ref no in the right field so that we can check for it as an 
                    'accidental double tx.
                    If (oTxInfo.lCardClass = 0) Then
                        'The original trans ref no goes in the user ref 4 field
                        oTxInfo.strUserRef4 = oTxInfo.lTransRefNo
                    Else
                        'The original trans ref no goes in the user ref 2 field
                        oTxInfo.strUserRef2 = oTxInfo.lTransRefNo
                    End If
                End If

                ' Card class 0 chooses the save request with a private-save header, sent under the
                ' save packet type and save timeout. Any other class takes the petrol-save branch
                ' below, with its own packet type and timeout.
                If (oTxInfo.lCardClass = 0) Then
                    If (oPayLoadPack.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVEREQUEST, oTxInfo, strNewPacket, strExtraPacketData) <> 0) Then
                        m_strErrorMessage = oPayLoadPack.strErrorMessage
                        m_lErrorCode = oPayLoadPack.lErrorCode
                        TPRClientLog.LogErrorCodeAndMsg(oPayLoadPack.lErrorCode, oPayLoadPack.strErrorMessage)
                        lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_ERRORFORMAT
                    Else
                        'Build the header
                        Dim oHeader As New TPRHeaderPkt(_session)

                        oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
                        ' The header carries the payload length, so the payload must be fully
                        ' built before the header is built.
                        oHeader.lPayLoadLength = VB6Wrapper.Len(strNewPacket)
                        oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        oHeader.lAttempt = 1 '   Use default value
                        oHeader.lPktErrorCode = 0 ' Use default value
                        oHeader.strClientId = strExtraPacketData.strClientID
                        oHeader.strMerchantId = strExtraPacketData.strMerchantID

                        'Send packet to pay-router
                        If (oHeader.BuildPacket(strOldPacket, False) <> 0) Then
                            m_strErrorMessage = oHeader.strErrorMessage
                            m_lErrorCode = oHeader.lErrorCode
                        Else
                            ' Send packet and receive packet

                            If (_session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SAVE, strOldPacket & strNewPacket, strPayRouterResponse, strPayRouterError, False, Nothing) <> 0) Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                ' Check packet type
                                If (oHeader.BreakOutPacket(strPayRouterResponse) <> 0) Then
                                    m_strErrorMessage = oHeader.strErrorMessage
                                    m_lErrorCode = oHeader.lErrorCode
                                Else
                                    ' The reply header's packet type decides the outcome. Only a
                                    ' reply of the same private-save type counts as success;
                                    ' error, terminate and any other type leave lResult at FAILED.
                                    Select Case oHeader.lPacketType
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                            ' Error in communication
                                            ' Try to find out information on error - locate error message if it exists
                                            If (_session.BreakoutErrorMessage(strPayRouterError, m_strErrorMessage) <> 0) Then
                                                m_strErrorMessage = _session.strErrorMessage
                                                m_lErrorCode = _session.lErrorCode
                                            Else
                                                m_lErrorCode = oHeader.lPktErrorCode
                                            End If
                                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                            m_strErrorMessage = "Connection to PayRouter closed"
                                            m_lErrorCode = CInt(ERRNO_GENERAL_TERMINATE)
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE

                                            'Check if a gift card txn.
                                            If (VB6Wrapper.Instr(VB6Wrapper.UCase(oTxInfo.strScheme), "GIFT") > 0) Then
                                                'If a gift card txn, need to do an extra sting of actions.
                                                'and skip around the rest of the back end code.

                                                'Need to break out the payload
                                                If (oPayLoadPack.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVERESPONSE, oTxInfo, strPayRouterError, Nothing) <> 0) Then
                                                    m_strErrorMessage = oPayLoadPack.strErrorMessage
                                                    m_lErrorCode = oPayLoadPack.lErrorCode
                                                    TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                                                Else
                                                    'Need to confirm it
                                                    lResult = ConfirmGiftCardTransaction(oTxInfo, strExtraPacketData)
                                                    'Return the trans ref number
                                                    _transactionReference = oTxInfo.lTransRefNo
                                                    lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_SUCCESS
                                                End If
                                            Else
                                                'Normal non gift card txn , so just break out the response packet
                                                oPayLoadPack.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVERESPONSE, oTxInfo, strPayRouterError, Nothing)
                                                _transactionReference = oTxInfo.lTransRefNo
                                                lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_SUCCESS
                                            End If
                                        Case Else
                                            ' Something else
                                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                                            m_lErrorCode = CInt(ERRNO_GENERAL_GOTUNEXPECTEDPKT)
                                    End Select
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Same steps as the private-save branch, but with the petrol-save payload,
                    ' header type and timeout. Success here also needs the response to parse, and
                    ' _transactionReference is not updated.
                    If (oPayLoadPack.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLSAVEREQUEST, oTxInfo, strNewPacket, strExtraPacketData) <> 0) Then
                        m_strErrorMessage = oPayLoadPack.strErrorMessage
                        m_lErrorCode = oPayLoadPack.lErrorCode
                        TPRClientLog.LogErrorCodeAndMsg(oPayLoadPack.lErrorCode, oPayLoadPack.strErrorMessage)
                        lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_ERRORFORMAT
                    Else
                        'Build the header
                        Dim oHeader As New TPRHeaderPkt(_session)

                        oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVE
                        oHeader.lPayLoadLength = VB6Wrapper.Len(strNewPacket)
                        oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        oHeader.lAttempt = 1 '   Use default value
                        oHeader.lPktErrorCode = 0 ' Use default value
                        oHeader.strClientId = strExtraPacketData.strClientID
                        oHeader.strMerchantId = strExtraPacketData.strMerchantID

                        'Send packet to pay-router
                        If (oHeader.BuildPacket(strOldPacket, False) <> 0) Then
                            m_strErrorMessage = oHeader.strErrorMessage
                            m_lErrorCode = oHeader.lErrorCode
                        Else
                            ' Send packet and receive packet
                            If (_session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVE, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PETROLSAVE, strOldPacket & strNewPacket, strPayRouterResponse, strPayRouterError, False, Nothing) <> 0) Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                ' Check packet type
                                If (oHeader.BreakOutPacket(strPayRouterResponse) <> 0) Then
                                    m_strErrorMessage = oHeader.strErrorMessage
                                    m_lErrorCode = oHeader.lErrorCode
                                Else

                                    Select Case oHeader.lPacketType
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                            ' Error in communication
                                            ' Try to find out information on error - locate error message if it exists
                                            If (_session.BreakoutErrorMessage(strPayRouterError, m_strErrorMessage) <> 0) Then
                                                m_strErrorMessage = _session.strErrorMessage
                                                m_lErrorCode = _session.lErrorCode
                                            Else
                                                m_lErrorCode = oHeader.lPktErrorCode
                                            End If
                                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                            m_strErrorMessage = "Connection to PayRouter closed"
                                            m_lErrorCode = CInt(ERRNO_GENERAL_TERMINATE)
                                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVE

                                            'Normal non gift card txn , so just break out the response packet
                                            If (oPayLoadPack.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVERESPONSE, oTxInfo, strPayRouterError, Nothing) <> 0) Then
                                                m_strErrorMessage = oPayLoadPack.strErrorMessage
                                                m_lErrorCode = oPayLoadPack.lErrorCode
                                                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                                            Else

                                                lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_SUCCESS
                                            End If

                                        Case Else
                                            ' Something else
                                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                                            m_lErrorCode = CInt(ERRNO_GENERAL_GOTUNEXPECTEDPKT)
                                    End Select
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRSubmitOfflineTransactions.SubmitSingleTransactions() Failed - " + ex.Message
            m_lErrorCode = CInt(ERRNO_GENERAL_TRAPPEDERROR)
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_FAILED
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Returns SUCCESS (0) when the confirm call succeeds and 1 otherwise, with the failure reason
    ''' in the shared error fields.
    ''' </summary>
    Private Function ConfirmGiftCardTransaction(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData) As Integer
        Dim lResult As Integer = 1

        Try

            Dim oConfirmTx As New TPRInternalConfirmTransaction(_session)
            Dim lConfirmResult As Integer

            ' Cancellation is tested first, so a transaction that is both cancelled and declined
            ' is confirmed with 2. Declined gives 1, and anything else gives 0.
            If (oTxInfo.bTransactionCancelled) Then
                lConfirmResult = 2
            ElseIf oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED Then
                lConfirmResult = 1
            Else
                lConfirmResult = 0
            End If

            ' The auth code is passed only for the 0 result; 1 and 2 send an empty string. The
            ' client ID is passed twice, once as the first argument and again alongside the
            ' merchant ID.
            If oConfirmTx.ConfirmTransaction(oExtraInfo.strClientID, oTxInfo.lTransRefNo, lConfirmResult, VB6Wrapper.Iif(lConfirmResult = 0, oTxInfo.strAuthCode, ""), True, oTxInfo, True, oExtraInfo.strMerchantID, oExtraInfo.strClientID, False) <> 0 Then
                m_strErrorMessage = oConfirmTx.strErrorMessage
                m_lErrorCode = oConfirmTx.lErrorCode
            Else
                lResult = TPRSUBMITTRANS_RESULT.TPRSUBMITTRANS_RESULT_SUCCESS
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRSubmitOfflineTransactions.ConfirmGiftCardTransaction() Failed - " + ex.Message
            m_lErrorCode = CInt(ERRNO_GENERAL_TRAPPEDERROR)
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            lResult = 1
        End Try

        Return (lResult)
    End Function

    ''' <summary>
    ''' Returns PR_BATCH_FINISHED only when a batch packet arrives, either straight away or at the
    ''' end of the relay loop. Every other outcome returns PR_CONNECTIONS_FAILED with the reason in
    ''' the shared fields.
    ''' </summary>
    Private Function SubmitOfflinePedTransactions() As Long
        Const FUNC_NAME As String = "TPrSubmitOfflineTransactions.SubmitOfflinePedTransactions"

        Dim lResult As Long = PR_CONNECTIONS_FAILED

        Try
            Dim oHeader As New TPRHeaderPkt(_session)
            Dim strHeaderPkt As String = ""
            Dim strBatchPkt As String = ""
            Dim strReceivedPkt As String = ""
            Dim strReceivedErr As String = ""
            Dim strResponse As String = ""
            Dim strError As String = ""
            Dim bEndLoop As Boolean = False

            'Build the batch packet
            Dim oBatchPkt As New TPrBatchPacket()
            ' The all-transactions mode is set before BuildBatchPayload, which writes the batch
            ' payload into strBatchPkt.
            oBatchPkt.lBatchMode = TPrBatchPacket.INTPRBATCH_BATCHMODE.INTPRBATCH_BM_ALLTRANSACTIONS
            oBatchPkt.BuildBatchPayload(strBatchPkt)


            'Build the header.
            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH
            oHeader.lPayLoadLength = VB6Wrapper.Len(strBatchPkt)
            oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            oHeader.lAttempt = 1
            oHeader.lPktErrorCode = 0
            ' Unlike the single-transaction path, the IDs come from the session's current client
            ' and merchant rather than from a stored record.
            oHeader.strClientId = _session.GetCurrentClientID
            oHeader.strMerchantId = _session.GetCurrentMerchantID

            'Put the header and the payload togther and send it off
            oHeader.BuildPacket(strHeaderPkt, True)
            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BTRANSBATCH, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_BATCH, strHeaderPkt & strBatchPkt, strReceivedPkt, strReceivedErr, True, Nothing) <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                Return lResult
            End If

            'Check the received packet type
            If oHeader.BreakOutPacket(strReceivedPkt) <> 0 Then
                m_strErrorMessage = oHeader.strErrorMessage
                m_lErrorCode = oHeader.lErrorCode
                Return lResult
            End If

            ' A batch reply means the exchange is already complete. A save or private-save reply
            ' starts the relay loop, and any other type ends with an unexpected-packet error.
            Select Case oHeader.lPacketType

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                    ' Error in communication
                    ' Try to find out information on error - locate error message if it exists
                    If (_session.BreakoutErrorMessage(strReceivedErr, m_strErrorMessage) <> 0) Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        m_lErrorCode = oHeader.lPktErrorCode
                    End If

                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                    Return lResult

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = CInt(ERRNO_GENERAL_TERMINATE)
                    Return lResult

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH

                    Return PR_BATCH_FINISHED

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
                    ' Build response packet and send

                    bEndLoop = False
                    ' Each pass forwards the last received packet and its error text under the
                    ' save type with the False flag, then sends that reply back under the batch
                    ' type with the True flag. The loop repeats while save-type packets keep
                    ' arriving.
                    Do While Not bEndLoop
                        ' Check if packet with pass key
                        strResponse = ""
                        strError = ""
                        ' strReceivedPkt and strReceivedErr are joined and forwarded as one
                        ' string, and the reply lands in strResponse and strError.
                        If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SAVE, strReceivedPkt & strReceivedErr, strResponse, strError, False, Nothing) <> 0 Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode
                            bEndLoop = True
                        ElseIf oHeader.BreakOutPacket(strResponse) <> 0 Then
                            m_strErrorMessage = oHeader.strErrorMessage
                            m_lErrorCode = oHeader.lErrorCode
                            bEndLoop = True
                        Else
                            Select Case oHeader.lPacketType
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    m_strErrorMessage = "Connection to PayRouter closed"
                                    m_lErrorCode = CInt(ERRNO_GENERAL_TERMINATE)
                                    bEndLoop = True


                                ' An error reply here does not end the loop. It is logged with
                                ' strError and then forwarded on like a save packet.
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
                                    'build packet with head and pass key
                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR Then
                                        TPRClientLog.LogErrorCodeAndMsg(oHeader.lPktErrorCode, strError)
                                    End If
                                    ' Both strings are cleared so that the next pass forwards only
                                    ' what this send returns.
                                    strReceivedPkt = ""
                                    strReceivedErr = ""
                                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BTRANSBATCH, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_BATCH, strResponse & strError, strReceivedPkt, strReceivedErr, True, Nothing) <> 0 Then
                                        m_strErrorMessage = _session.strErrorMessage
                                        m_lErrorCode = _session.lErrorCode
                                        bEndLoop = True
                                    ElseIf oHeader.BreakOutPacket(strReceivedPkt) <> 0 Then
                                        m_strErrorMessage = oHeader.strErrorMessage
                                        m_lErrorCode = oHeader.lErrorCode
                                        bEndLoop = True
                                    Else

                                        Select Case oHeader.lPacketType
                                            ' A further save-type packet leaves bEndLoop False,
                                            ' and the next pass forwards it.
                                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
                                                'Do nothing



                                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                                ' Error in communication
                                                ' Try to find out information on error - locate error message if it exists
                                                If (_session.BreakoutErrorMessage(strReceivedErr, m_strErrorMessage) <> 0) Then
                                                    m_strErrorMessage = _session.strErrorMessage
                                                    m_lErrorCode = _session.lErrorCode
                                                Else
                                                    m_lErrorCode = oHeader.lPktErrorCode
                                                End If
                                                _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                                bEndLoop = True


                                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                                m_strErrorMessage = "Connection to PayRouter closed"
                                                m_lErrorCode = CInt(ERRNO_GENERAL_TERMINATE)
                                                bEndLoop = True


                                            ' The only way out of the loop that returns
                                            ' PR_BATCH_FINISHED.
                                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_BATCH
                                                lResult = PR_BATCH_FINISHED
                                                bEndLoop = True

                                            Case Else
                                                ' Something else
                                                m_strErrorMessage = "Got unexpected packet from PayRouter"
                                                m_lErrorCode = CInt(ERRNO_GENERAL_GOTUNEXPECTEDPKT)
                                                bEndLoop = True

                                        End Select
                                    End If

                                Case Else
                                    ' Something else
                                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                                    m_lErrorCode = CInt(ERRNO_GENERAL_GOTUNEXPECTEDPKT)
                                    bEndLoop = True

                            End Select
                        End If
                    Loop


                ' Leaves lResult at PR_CONNECTIONS_FAILED.
                Case Else
                    ' Critical error. Stop here
                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                    m_lErrorCode = CInt(ERRNO_GENERAL_GOTUNEXPECTEDPKT)
            End Select

        Catch ex As Exception
            m_strErrorMessage = FUNC_NAME & "() Failed - " + ex.Message
            m_lErrorCode = CInt(ERRNO_GENERAL_TRAPPEDERROR)
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            lResult = PR_CONNECTIONS_FAILED
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Holds the transaction reference from the most recent successful private-save parse; it is 0
    ''' until one occurs.
    ''' </summary>
    Public ReadOnly Property TransactionReference() As Integer
        Get
            Return _transactionReference
        End Get
    End Property

    ''' <summary>
    ''' Read together with ErrorMessage after a non-zero result, since neither is reset between
    ''' calls.
    ''' </summary>
    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property


End Class
