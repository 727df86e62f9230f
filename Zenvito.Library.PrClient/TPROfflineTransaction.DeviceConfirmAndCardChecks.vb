Imports Zenvito.Library.Communications
Imports Zenvito.Library.Localisation

Partial Friend Class TPROfflineTransaction

    '-----------------------------------------------------------------------------------
    ' Class member variables 
    '-----------------------------------------------------------------------------------


    ''' <summary>
    ''' Returns True only for a swiped or keyed card whose first card range record has card class
    ''' "P". A failed track 2 read or card lookup also returns False, with the error left in
    ''' m_strErrorMessage and m_lErrorCode.
    ''' </summary>
    Private Function IsFuelCard(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef oCardConfig As TPRCardConfiguration) As Boolean

        Dim bRetVal As Boolean = False
        Dim oSwipeData As TPRSwipeData
        Dim bErrorOccurredWhileGettingSwipeData As Boolean = False

        If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Or (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) Then
            oSwipeData = New TPRSwipeData(_session)
            'NOTE: CardDetails is voided if a smart card was magstriped (track2 fallback)
            If _session.GetCardHolderTlvData.Length = 0 Then
                ' Keyed entry keeps the PAN already on oTxInfo. Only a swipe without cardholder
                ' TLV data is reparsed, and that overwrites strPan and strExpiryDate.
                If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                    If oSwipeData.GetTrack2Data(oTxInfo.strTrack2Data) <> 0 Then
                        m_strErrorMessage = oSwipeData.strErrorMessage
                        m_lErrorCode = oSwipeData.lErrorCode
                        bErrorOccurredWhileGettingSwipeData = True
                    Else
                        oTxInfo.strPan = oSwipeData.strCardNumber
                        oTxInfo.strExpiryDate = oSwipeData.strExpiryDate
                    End If
                End If
            End If
            If Not bErrorOccurredWhileGettingSwipeData Then
                If oCardConfig.GetCardInfo(oTxInfo.strPan, False, "", False) <> 0 Then
                    m_strErrorMessage = oCardConfig.strErrorMessage
                    m_lErrorCode = oCardConfig.lErrorCode
                Else
                    'Check if the card is a fuel card
                    'If the record count is > 0 then it's a fuel card, so we return true
                    If (oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE) > 0) Then
                        ' Only the first card range record (index 0) is tested.
                        If oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CARDCLASSID, 0) = "P" Then
                            bRetVal = True
                        End If
                    End If
                End If
            End If
        Else
            ' Dipped and other entry methods never count as fuel cards, and no configuration
            ' lookup is made for them.
            bRetVal = False
        End If
        Return bRetVal

    End Function

#Region "Save Transaction to device"

    ''' <summary>
    ''' Sends a private save packet with strOutPayload and parses the reply into oTxInfo. Returns 0
    ''' only when a PRIVATESAVE reply is received and its payload breaks out cleanly; every other
    ''' path returns 1.
    ''' </summary>
    Private Function SaveTransactionToDevice(ByVal strOutPayload As String, ByRef oTxInfo As PRClientTransInfo) As Long

        Dim lRV As Long
        Dim strError As String = ""

        Dim strHeaderPacket As String = ""
        Dim strResponsePacket As String = ""

        Try

            lRV = 1

            Dim oHeader As TPRHeaderPkt = New TPRHeaderPkt(_session)
            Dim oPayload As TPRPayLoadPacket = New TPRPayLoadPacket(_session)
            Dim oExtraData As TPRExtraPacketData
            oExtraData = New TPRExtraPacketData()



            'Build Packet
            With oHeader
                .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
                ' The header carries the payload length, so strOutPayload must be final before the
                ' header is built. The header is sent first, followed by exactly this payload.
                .lPayLoadLength = VB6Wrapper.Len(strOutPayload)
                .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                .lAttempt = 1
                .lPktErrorCode = 0
                .strClientId = _session.GetCurrentClientID
                .strMerchantId = _session.GetCurrentMerchantID

                'Build Packet
                .BuildPacket(strHeaderPacket, True)

            End With

            'Send transaction info and receive the response
            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SAVE, strHeaderPacket & strOutPayload, strError, strResponsePacket, True, Nothing) <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                Exit Try
            End If

            'Deal with the incoming data - break out header packet to obtain payload
            If oHeader.BreakOutPacket(strError) <> 0 Then
                m_strErrorMessage = oHeader.strErrorMessage
                m_lErrorCode = oHeader.lErrorCode
                Exit Try
            End If

            ' A reply of any other packet type leaves lRV at 1 and sets no error of its own.
            Select Case oHeader.lPacketType

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                    ' ---------------------------------------------------------
                    ' Error returned from PayRouter
                    ' ---------------------------------------------------------
                    If _session.BreakoutErrorMessage(strResponsePacket, m_strErrorMessage) <> 0 Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        ' The message comes from the reply payload and the code from the header,
                        ' unless breaking out the message fails. In that case both come from the
                        ' session.
                        m_lErrorCode = oHeader.lPktErrorCode
                    End If

                    ' ---------------------------------------------------------
                    ' Parse the error
                    ' ---------------------------------------------------------
                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    ' ---------------------------------------------------------
                    ' Terminate packet received from PayRouter
                    ' ---------------------------------------------------------
                    m_strErrorMessage = "Connection to PayRouter closed"
                    ' 30001 marks a closed connection, 30000 a caught exception and 30002 an
                    ' unexpected reply packet.
                    m_lErrorCode = 30001

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
                    'Break out received payload
                    If oPayload.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPKT_PRIVATESAVE, oTxInfo, strResponsePacket, Nothing) <> 0 Then
                        m_strErrorMessage = oPayload.strErrorMessage
                        m_lErrorCode = oPayload.lErrorCode
                    Else
                        lRV = 0
                    End If

            End Select


        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.SaveTransactionToDevice() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRV = 1
        End Try

        Return lRV
    End Function

    ''' <summary>
    ''' Sends a confirm for the transaction identified by oTxInfo.lTransRefNo and strAuthCode. The
    ''' reply is parsed back into oTxInfo. Returns 0 only when a CONFIRMTX or PRIVATECONFIRM reply
    ''' parses without error.
    ''' </summary>
    Private Function ConfirmTransactionOnDevice(ByVal lType As TRANSACTION_REQUESTTYPE, ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData) As Long

        Dim lRV As Long
        Dim oTempTxInfo As New PRClientTransInfo
        Dim oHeader As TPRHeaderPkt
        Dim strHeaderPacket As String = ""
        Dim strPayload As String = ""
        Dim strResponsePacket As String = ""
        Dim strResponsePayload As String = ""
        Dim lConfirmType As Long = 0

        Try
            lRV = 1
            ' Cancel is sent as 2, confirm decline as 1 and confirm authorise as 0. Any other
            ' request type keeps the initial 0 and goes as an authorise confirm.
            If lType = TRANSACTION_REQUESTTYPE.TRANS_RT_CANCEL Then
                lConfirmType = 2
            ElseIf lType = TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMDECLINE Then
                lConfirmType = 1
            ElseIf lType = TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMAUTHORISE Then
                lConfirmType = 0
            End If

            'build up confirm packet 
            oHeader = New TPRHeaderPkt(_session)

            'Create the payload section for this confirm packet
            If BuildConfirmPayload(oExtraInfo.strClientID, oTxInfo.lTransRefNo, lConfirmType, oTxInfo.strAuthCode, strPayload, True, oTempTxInfo, False) = 0 Then
                With oHeader
                    .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CONFIRMTX
                    .lPayLoadLength = VB6Wrapper.Len(strPayload)
                    .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    .lAttempt = 1
                    .lPktErrorCode = 0
                    .strClientId = _session.GetCurrentClientID
                    .strMerchantId = _session.GetCurrentMerchantID

                    'Build Packet
                    If .BuildPacket(strHeaderPacket, True) <> 0 Then
                        m_strErrorMessage = .strErrorMessage
                        m_lErrorCode = .lErrorCode
                        Exit Try
                    End If
                End With

                ' A send failure takes its error from the session. A header breakout failure takes
                ' it from the header.
                If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CONFIRMTX, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CONFIRMTRANS, strHeaderPacket & strPayload, strResponsePacket, strResponsePayload, True, Nothing) <> 0 Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                ElseIf oHeader.BreakOutPacket(strResponsePacket) <> 0 Then
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorCode = oHeader.lErrorCode

                Else
                    Select Case oHeader.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            ' ---------------------------------------------------------
                            ' Error returned from PayRouter
                            ' ---------------------------------------------------------
                            If _session.BreakoutErrorMessage(strResponsePayload, m_strErrorMessage) <> 0 Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                m_lErrorCode = oHeader.lPktErrorCode
                            End If

                            ' ---------------------------------------------------------
                            ' Parse the error
                            ' ---------------------------------------------------------
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            ' ---------------------------------------------------------
                            ' Terminate packet received from PayRouter
                            ' ---------------------------------------------------------
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CONFIRMTX, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATECONFIRM
                            ' save the response payload to the original transinfo object - send it back to the calling function.
                            lRV = VB6Wrapper.Iif((BreakOutConfirmPayload(strResponsePayload, oTxInfo) = 0), 0S, 1S)

                        Case Else ' response not handled or invalid
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.ConfirmTransactionOnDevice() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try

        Return lRV

    End Function

    ''' <summary>
    ''' Fills a TPrConfirmPacket from the arguments and writes the built request into strPacket.
    ''' Returns 0 on success and 1 with the packet's error otherwise.
    ''' </summary>
    Private Function BuildConfirmPayload(ByVal strClientId As String, ByVal lTransRefNo As Long, ByVal lConfirmType As Long, ByVal strAuthCode As String, ByRef strPacket As String, ByVal bUsingZenvitoReader As Boolean, ByRef oTxInfo As PRClientTransInfo, Optional ByVal bFuelTransaction As Boolean = False) As Long

        Try

            Dim lRV As Long = 1
            Dim oPacket As TPrConfirmPacket

            oPacket = New TPrConfirmPacket(_session)
            oPacket.Session = _session
            With oPacket
                .lConfirmType = lConfirmType
                .strClientID = strClientId
                .lTransRefNo = lTransRefNo
                .strAuthCode = strAuthCode
                .bUsingZenvitoReader = bUsingZenvitoReader
                .bFuelTransaction = bFuelTransaction
                .oTxInfo = oTxInfo

                If .BuildRequestPacket(strPacket, False, True) <> 0 Then
                    m_strErrorMessage = .strErrorMessage
                    m_lErrorCode = .lErrorCode
                Else
                    lRV = 0
                End If
            End With

            Return lRV

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.BuildConfirmPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try

    End Function

    Private Function BreakOutConfirmPayload(ByVal strPacket As String, ByRef oTxInfo As PRClientTransInfo) As Long

        Try

            Dim lRV As Long = 1
            Dim oPacket As TPrConfirmPacket

            oPacket = New TPrConfirmPacket(_session)
            ' oTxInfo is attached before the breakout. ConfirmTransactionOnDevice relies on the
            ' reply being saved into this object.
            oPacket.oTxInfo = oTxInfo
            If oPacket.BreakOutResponsePacket(strPacket) <> 0 Then
                m_strErrorMessage = oPacket.strErrorMessage
                m_lErrorCode = oPacket.lErrorCode
            Else
                lRV = 0
            End If

            Return lRV

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.BreakOutConfirmPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try

    End Function

#End Region 'Save Transaction to device

#Region "State management"

    ''' <summary>
    ''' lFromState is not read; the target state is returned for any pair of states.
    ''' </summary>
    Private Function MoveToState(ByVal lFromState As TRANSACTION_STATE, ByVal lToState As TRANSACTION_STATE) As TRANSACTION_STATE

        Return lToState

    End Function

#End Region 'State Management

#Region "Card Checks"

    ''' <summary>
    ''' Validates the card against the offline card configuration and returns 0 to allow or 1 to
    ''' stop. It can overwrite strPan, strExpiryDate, strScheme, strIssueNo, strStartDate and
    ''' lForceOnline on oTxInfo, and strCardClass on oExtraInfo.
    ''' </summary>
    Private Function DoCardChecks(ByVal lRequestType As TRANSACTION_REQUESTTYPE, ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef oCardConfig As TPRCardConfiguration) As Integer  'Updated from Long (my fault - was left from a 64-bit conversion attempt)

        Dim lRV As Integer
        Dim oSwipeData As New TPRSwipeData(_session)
        Dim oCardChecks As TPRCardChecks
        Dim bErrorOccurredWhileGettingSwipeData As Boolean
        Dim strServiceCode As String = ""
        Dim strTempPan As String = ""
        Dim bDipped, bFallback As Boolean

        Try

            lRV = 1

            'v5.1 Specific to card validation when end-points performed on card, code copied from TPROfflineTransaction.DeterminePRAuthCardHandling

            bErrorOccurredWhileGettingSwipeData = False
            If oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH Then

                'Cheque Authorisation.

                'Check if there are major issues with the configuration (No schemes, no card records)
                If oCardConfig.GetCardInfo(strTempPan, False, True, False) = 0 Then

                    If (oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE) = 0) Or (oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES) = 0) Then
                        'Some major information is missing from the card config
                        SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSNOTSUPPORTED, oTxInfo)
                        bErrorOccurredWhileGettingSwipeData = True
                    Else
                        'Get the scheme name - needed for the json payload
                        oTxInfo.strScheme = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, 0)
                        oExtraInfo.strCardClass = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CARDCLASSID, 0)

                        'CHEQUEAUTHORISATION
                        If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Then
                            If _session.GetCardHolderTlvData.Length = 0 Then
                                oSwipeData = New TPRSwipeData(_session)

                                ' PAN and expiry are copied from oSwipeData only when this
                                ' call succeeds.
                                If oSwipeData.GetTrack2Data(oTxInfo.strTrack2Data) <> 0 Then
                                    m_strErrorMessage = oSwipeData.strErrorMessage
                                    m_lErrorCode = oSwipeData.lErrorCode
                                    bErrorOccurredWhileGettingSwipeData = True
                                Else
                                    oTxInfo.strPan = oSwipeData.strCardNumber
                                    oTxInfo.strExpiryDate = oSwipeData.strExpiryDate
                                End If
                            End If
                        End If
                        If oTxInfo.lDataEntry <> PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE And Not bErrorOccurredWhileGettingSwipeData Then

                            'If we are not in a mixed scenario then do the other card checks
                            oCardChecks = New TPRCardChecks()
                            ' Card checks are skipped whenever cardholder TLV data is present.
                            If _session.GetCardHolderTlvData.Length = 0 Then
                                If oCardChecks.CardChecks(False, oTxInfo, oCardConfig, "") <> 0 Then
                                    m_strErrorMessage = oCardChecks.strErrorMessage
                                    m_lErrorCode = oCardChecks.lErrorCode
                                    bErrorOccurredWhileGettingSwipeData = True
                                End If
                            End If
                        End If 'oTxInfo.lDataEntry="NONE"

                    End If

                Else
                    m_strErrorMessage = oCardConfig.strErrorMessage
                    m_lErrorCode = oCardConfig.lErrorCode

                End If

                If Not bErrorOccurredWhileGettingSwipeData Then
                    lRV = 0
                End If
            Else

                'Everything else (except chequeauth)

                'Ensure the DataEntry condition for calling GetTrack2Data is the same in ED
                'and Offline Handler. Refunds expected to handle data from MRSwipeDevice or CtDeviceTimeout and EMV data returned from DeviceEventRecord.
                bDipped = (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND) Or _
                        (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND) Or _
                        (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND)

                ' Track 2 is parsed only when no cardholder TLV data is held. Otherwise the PAN
                ' and expiry already on oTxInfo are used unchanged.
                If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Or _
                    ((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And bDipped) Then
                    'Adding refund check to the above code
                    'NOTE: CardDetails is voided if a smart card was magstriped (track2 fallback)
                    If _session.GetCardHolderTlvData.Length = 0 Then
                        oSwipeData = New TPRSwipeData(_session)

                        If oSwipeData.GetTrack2Data(oTxInfo.strTrack2Data) <> 0 Then
                            m_strErrorMessage = oSwipeData.strErrorMessage
                            m_lErrorCode = oSwipeData.lErrorCode
                            bErrorOccurredWhileGettingSwipeData = True
                        Else
                            oTxInfo.strPan = oSwipeData.strCardNumber
                            oTxInfo.strExpiryDate = oSwipeData.strExpiryDate
                        End If
                    End If
                End If

                If Not bErrorOccurredWhileGettingSwipeData Then
                    ' Base scheme on CardRange if swiped OR
                    ' an EMV refund (EMV refunds can be swiped or keyed so need to detect if EMV refund here)
                    Dim bSmartAndMagstripe As Boolean   'Used to handle smart cards which fall back to magstripe
                    ' A dipped refund looks up the card by its PAN like a swiped card. A dipped
                    ' sale looks up by its EMV application identifier, with bSmartAndMagstripe
                    ' True. For example, a dipped refund passes strPan with False, and a dipped
                    ' authorise passes strEmvApplicationIdentifier with True.
                    If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And bDipped Then
                        strTempPan = oTxInfo.strPan
                        bSmartAndMagstripe = False
                    Else
                        strTempPan = VB6Wrapper.Iif((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED), oTxInfo.strEmvApplicationIdentifier, oTxInfo.strPan)
                        bSmartAndMagstripe = (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED)
                    End If

                    ' Any lookup failure sets the flag, so none of the table-count checks below
                    ' run on a failed lookup.
                    If oCardConfig.GetCardInfo(strTempPan, bSmartAndMagstripe, oTxInfo.strPan, False) <> 0 Then
                        'issue getting card information (may indicate a problem with initialisation data)
                        m_strErrorMessage = oCardConfig.strErrorMessage
                        m_lErrorCode = oCardConfig.lErrorCode
                        bErrorOccurredWhileGettingSwipeData = True
                    Else
                        ' Dipped sales need EMV AID records and scheme rules. All other entries
                        ' need a card range record, card types and scheme rules. Each missing
                        ' table stops the transaction before any card checks run.
                        If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And Not bDipped Then
                            ' Smart transaction (not refunds)
                            If oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_EMVAIDS) = 0 Then
                                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.EMV_NO_SUPPORTED_CARDS)
                                m_lErrorCode = 11900
                                bErrorOccurredWhileGettingSwipeData = True
                            ElseIf oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES) = 0 Then
                                'We do not have any scheme rules, so, we should not allow the transaction
                                SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSNOTSUPPORTED, oTxInfo)
                                bErrorOccurredWhileGettingSwipeData = True
                            Else
                                'Now get the scheme name - needed for the JSON payload
                                oTxInfo.strScheme = oCardConfig.CardScheme
                                oExtraInfo.strCardClass = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CARDCLASSID, 0)
                            End If
                        ElseIf oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE) = 0 Then
                            'this is returned if no records are returned (card does not exist in card range table)
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.EMV_NO_SUPPORTED_CARDS)
                            m_lErrorCode = 11900
                            bErrorOccurredWhileGettingSwipeData = True

                        ElseIf (oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE) = 0) Or (oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES) = 0) Then
                            'Some major information is missing from the card config
                            SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSNOTSUPPORTED, oTxInfo)
                            bErrorOccurredWhileGettingSwipeData = True

                        Else
                            'Now get the scheme name - needed for the json payload
                            oTxInfo.strScheme = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, 0)
                            'Also use the cardInfoLookup to get the card class
                            oExtraInfo.strCardClass = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CARDCLASSID, 0)

                            ' Issue number, start date and service code come from track 2 only for
                            ' swipes and chip refunds. strServiceCode stays empty for other
                            ' entries when CardChecks is called.
                            If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Or (((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And bDipped)) Then
                                If oSwipeData.GetTrack2Fields(oSwipeData.strTrack2Data, oCardConfig, oSwipeData.strExpiryDate) <> 0 Then
                                    m_strErrorMessage = oSwipeData.strErrorMessage
                                    m_lErrorCode = oSwipeData.lErrorCode
                                    bErrorOccurredWhileGettingSwipeData = True
                                Else
                                    oTxInfo.strIssueNo = oSwipeData.strIssueNo
                                    oTxInfo.strStartDate = oSwipeData.strStartDate
                                    strServiceCode = oSwipeData.strServiceCode
                                End If
                            End If
                        End If

                        If Not bErrorOccurredWhileGettingSwipeData Then
                            'Do card checks on data

                            oCardChecks = New TPRCardChecks()

                            ' The first CardChecks argument is True only for card enquiry and
                            ' offline card enquiry requests. Every other request type passes
                            ' False.
                            If oTxInfo.lDataEntry = 0 Then

                                'if we are not in a mixed scenario then do the other card checks
                                If oCardChecks.CardChecks(VB6Wrapper.Iif(((lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY) Or (lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_OFFLINECARDENQUIRY)), True, False), oTxInfo, oCardConfig, strServiceCode) <> 0 Then
                                    m_strErrorMessage = oCardChecks.strErrorMessage
                                    m_lErrorCode = oCardChecks.lErrorCode

                                    bErrorOccurredWhileGettingSwipeData = True
                                End If

                            ElseIf (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Or ((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And bDipped) Then

                                'CARDENQUIRY or Authorise (AUTHORISE now included to handle mixed ending in card swipe)
                                'REFUNDS prevent below code: fallback not applicable, S0092 is displayed if trying to swipe when dipped.

                                If _session.GetCardHolderTlvData.Length = 0 Then
                                    If oCardChecks.CardChecks(False, oTxInfo, oCardConfig, strServiceCode) <> 0 Then

                                        If (lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY) Or (lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE) Then
                                            ProcessFallbackRequest(lRequestType, oTxInfo, bFallback, True)
                                        End If
                                        ' The card check error is assigned after
                                        ' ProcessFallbackRequest, so it overwrites any message
                                        ' that call sets. ProcessFallbackRequest's return value is
                                        ' not used here.
                                        m_strErrorMessage = oCardChecks.strErrorMessage
                                        m_lErrorCode = oCardChecks.lErrorCode
                                        bErrorOccurredWhileGettingSwipeData = True

                                    End If
                                End If

                                If Not bErrorOccurredWhileGettingSwipeData Then
                                    'EMV Refund handling now fits with swipe handling described below.
                                    'Need to ensure that the fallback switch occurs before any data is sent to the PT
                                    'and card validation occurs before changes to txinfo.lDataEntry (ready for ED).
                                    'if the card doesn't support swipe then set  bErrorOccurredWhileGettingSwipeData flag
                                    'that way we won't send the swipe charge trans to be processed on the PT
                                    If ((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) And ((lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY) Or (lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE))) Then
                                        If ProcessFallbackRequest(lRequestType, oTxInfo, bFallback, False) <> 0 Then
                                            'Action when card does not support swipe.
                                            bErrorOccurredWhileGettingSwipeData = True
                                        End If
                                    ElseIf ((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And ((lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY) Or (lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE))) Then


                                        ' Change to original entrymethod when fallback not applicable.
                                        If Not bDipped Then
                                            oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                                            If ProcessFallbackRequest(lRequestType, oTxInfo, bFallback, False) <> 0 Then
                                                'Cannot fallback; S0101 error already set accordingly.
                                                bErrorOccurredWhileGettingSwipeData = True
                                            Else
                                                'Fall back passed, can proceed online if required
                                                If bFallback Then
                                                    oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FALLBACKTOMAGSTRIPE
                                                End If
                                            End If
                                        End If
                                    End If
                                End If 'Not bErrorOccurredWhileGettingSwipeData
                            End If 'entry method "NONE" or "SWIPED"
                        End If
                    End If 'GetCardInfo
                    ' One flag collects every failure above, so the result is 1 if any step set
                    ' it.
                    lRV = VB6Wrapper.Iif(bErrorOccurredWhileGettingSwipeData, 1, 0)

                End If 'bErrorOccurredWhileGettingSwipeData
            End If 'Cheque Auth


        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.DoCardChecks() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            ' An exception returns 1 with code 30000, ending the method without reaching the final
            ' Return lRV.
            Return 1
        End Try

        Return lRV

    End Function

#End Region 'Card checks

#Region "Card Enquiry"

    ''' <summary>
    ''' Fills the allowed transactions bitmap, the data fields bitmap and the allowed currencies on
    ''' oExtraInfo, in that order. Returns 0 only if all three succeed.
    ''' </summary>
    Private Function GetCardEnquiryResponseData(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef oCardConfig As TPRCardConfiguration) As Integer  'Updated from Long (my fault - was left from a 64-bit conversion attempt)

        Dim strAllowedCurrencies As String = ""
        Dim lDataFieldsBitmap As Integer  'Updated from Long (my fault - was left from a 64-bit conversion attempt)
        Dim lAllowedTransactionsBitmap As Integer  'Updated from Long (my fault - was left from a 64-bit conversion attempt)

        Try

            Dim lRV As Integer = 1

            'Get the allowed Bitmap.
            'Get the allowed currencies (if this returns with an error then just log it and set the default of no currencies)
            'Build the Card Enquiry response

            oExtraInfo.lDataFieldsBitmap = 0
            ' All three outputs are reset first, so a failed step leaves that output and every
            ' later one at 0 or empty. Outputs already filled stay set. For example, a currency
            ' failure returns 1 with both bitmaps filled and strAllowedCurrencies empty.
            oExtraInfo.lAllowedTransactionsBitmap = 0
            oExtraInfo.strAllowedCurrencies = ""

            If GetAllowedTransactionTypesBitmap(oTxInfo, oCardConfig, lAllowedTransactionsBitmap) = 0 Then
                oExtraInfo.lAllowedTransactionsBitmap = lAllowedTransactionsBitmap
                If GetDataFieldRequirementsBitmap(oTxInfo, oCardConfig, lDataFieldsBitmap) = 0 Then
                    oExtraInfo.lDataFieldsBitmap = lDataFieldsBitmap
                    If GetAllowedCurrencies(oTxInfo, oCardConfig, strAllowedCurrencies) = 0 Then
                        oExtraInfo.strAllowedCurrencies = strAllowedCurrencies
                        lRV = 0
                    End If
                End If
            End If

            Return lRV

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.GetCardEnquiryResponseData() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ' On an exception, outputs already written stay on oExtraInfo, and the error code is
            ' 30000.
            Return 1
        End Try

    End Function

#End Region 'Card enquiry

End Class
