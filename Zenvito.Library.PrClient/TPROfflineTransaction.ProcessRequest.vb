' Runs one offline card request as a state machine that starts in the initialise state and loops
' until a branch moves it to the complete or error state. Each state calls a helper of the class,
' such as card checks, transaction checks or an EMV packet exchange through
' HandleEmvRequestAndResponse. It picks the next state from that result and from the card's data
' entry mode. All states share the card configuration read at the start, the two request objects
' and the class fields m_strErrorMessage and m_lErrorCode. For card enquiry and authorise requests
' entered by key, chip or tap, a fallback request is sent first, and the loop runs only if that
' returns 0.
#Region "Imports"

Imports System.Threading.Thread
Imports System.Runtime.InteropServices

Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.TransactionData.XmlTags
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.TYPELIB
Imports Zenvito.Library.Common.VB6Wrapper
Imports Zenvito.Library.Localisation

#End Region ' Imports

''' <summary>
''' TPROfflineTransaction class
''' </summary>
Partial Friend Class TPROfflineTransaction

#Region "Public Members"

    ''' <summary>
    ''' Process the offline transaction
    ''' </summary>
    ''' <param name="lRequestType">Request type</param>
    ''' <param name="oTxInfo">Transaction info object</param>
    ''' <param name="oExtraInfo">Transaction extra info object</param>
    ''' <returns>
    ''' 0 successfully completed
    ''' 1 unsuccessful
    ''' </returns>
    Public Function ProcessRequest(ByVal lRequestType As TRANSACTION_REQUESTTYPE, _
                                   ByRef oTxInfo As PRClientTransInfo, _
                                   ByRef oExtraInfo As TPRExtraPacketData _
                                  ) As Integer

        ' Prefixes the message stored in m_strErrorMessage when an exception is caught, so the
        ' failing procedure appears in the error text.
        Const PROCEDURE_NAME As String = "TPROfflineTransaction.ProcessRequest()"

        ' Default return value
        Dim lRetValue As Integer
        ' Loaded once before the loop and passed to the limit lookup, card checks, currency
        ' lookup, transaction checks and completion helpers, so every state works against the same
        ' merchant and client configuration.
        Dim oCardConfiguration As TPRCardConfiguration
        ' Outputs of the currency lookup in the add-amount state; they are copied into oExtraInfo
        ' and oTxInfo before each add-amount packet.
        Dim strIsoCurrCodeNumeric As String = ""
        Dim lCurrencyExp As Integer

        ' Current state of the loop; every assignment goes through MoveToState, which receives the
        ' state being left and the one to enter, and its result becomes the new state.
        Dim lStateMachine As TRANSACTION_STATE
        ' Snapshot of the data entry mode taken before a helper that may change it, so the code
        ' can tell whether the card moved to chip during card checks or from chip to swipe during
        ' close card.
        Dim lOldDataEntry As PRClientTransInfo.PRTRANSINFO_DATAENTRY

        ' Used with lErrorCode only in the abort state, to carry the original error across the
        ' close-card exchange, which can overwrite the class error fields.
        Dim strErrorMessage As String = ""

        Dim lErrorCode As Integer
        Dim bAllowFallback As Boolean

        ' Result of the fallback request; it starts at 0 so request types that do not send one go
        ' straight into the state loop.
        Dim lReturn As Integer

        Try

            ' Starts as failure, so if the fallback request fails and the loop is skipped, the
            ' method reports 1 and the error filter below runs.
            lRetValue = 1

            ' by default going to use keyboard
            ' default card reader index to invalid
            If _session.Parameters.lE2EEMode = 0 Then
                ' With E2EE mode 0 reader index 0 is used, and any other mode uses -1. The EMV
                ' states set -2 only around the clear-text PAN exchange and then put -1 back.
                oExtraInfo.lCardReaderIndex = 0
            Else
                oExtraInfo.lCardReaderIndex = -1
            End If

            ' reset clear text PAN data
            oExtraInfo.strE2eeClearTextCardNumber = ""

            ' read card config
            oCardConfiguration = New TPRCardConfiguration(_session)
            ' Reads the offline card configuration from the file named in the session parameters,
            ' for the session's current merchant and client.
            oCardConfiguration.ReadConfiguration(_session.Parameters.strOfflineConfigFileLocation, False, _session.GetCurrentMerchantID(), _session.GetCurrentClientID())

            ' Called once per request before the state loop starts, whatever the request type.
            InitialiseOfflineSequenceNumber()

            ' Set initial state of transaction.
            lStateMachine = TRANSACTION_STATE.TRANS_ST_INITIALISE

            lReturn = 0

            '' send fallback transaction request for tap also here
            If (lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY Or lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE) AndAlso (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED Or oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Or oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED) Then

                ' Only card enquiry and authorise requests entered by key, chip or tap reach this
                ' call. A non-zero result skips the whole state loop, leaving lRetValue at 1.
                lReturn = ProcessFallbackRequest(lRequestType, oTxInfo, bAllowFallback, False)

            End If


            '' If the lReturn value is 0 then transaction request is sent succesfully for fallback transaction. 
            If lReturn = 0 Then

                ' Each pass handles one state and sets the next; the loop ends only when a branch
                ' moves to complete or error. Example: an authorise keyed with a PAN goes
                ' initialise, card checks, transaction checks, then complete once
                ' CompleteNonChippedTransaction returns 0.
                While (lStateMachine <> TRANSACTION_STATE.TRANS_ST_ERROR) And (lStateMachine <> TRANSACTION_STATE.TRANS_ST_COMPLETE)
                    Select Case lStateMachine
                        Case TRANSACTION_STATE.TRANS_ST_INITIALISE
                            ' A limit enquiry never touches the card: GetLimitValues fills the
                            ' request objects and the loop ends on the first pass.
                            If lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_LIMITENQUIRY Then
                                If GetLimitValues(oCardConfiguration, oTxInfo, oExtraInfo) <> 0 Then
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_ERROR)
                                    lRetValue = 1
                                Else
                                    ' The success branch also ends the loop through the error
                                    ' state; only lRetValue, 0 here against 1 above, tells the
                                    ' caller the limits were read.
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_ERROR)
                                    lRetValue = 0
                                End If
                            ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY Or lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_OFFLINECARDENQUIRY Then
                                ' If tx info contains either track 2 data or PAN then skip emv open card and go straight 
                                ' to card checks.
                                If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Or oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED Or (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED And oTxInfo.strTrack2Data = "") Or (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED And oTxInfo.strPan = "") Then
                                    ' Chip and tap entries, and swipe or keyed entries that
                                    ' arrived without track 2 data or PAN, must first read the
                                    ' card through the EMV open-card exchange.
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_EMVOPENCARD)
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                End If
                            ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CANCEL Or lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMCANCEL Then
                                ' Cancel the transaction.
                                '' Issues related to store transaction on ped after storing fuel transaction
                                '' It is observed that no cases came up where the fuel transactions came when StoreTransactionOnPed was Y, 
                                '' therefore we have put a temporary fix to cross check whether the flag is set or not for fuel transaction.
                                If Not _session.Parameters.bStoreOfflineTxsOnPed Or _session.Parameters.bStoreOfflineTxsOnPed And oExtraInfo.bFuelTransaction = True Then
                                    ' The test above is true when offline transactions are not
                                    ' stored on the PED, or when they are and this is a fuel
                                    ' transaction. Then the cancel is done locally by
                                    ' CancelTransaction; otherwise it is confirmed on the device.
                                    If (CancelTransaction(oTxInfo, oExtraInfo) <> 0) Then
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_ERROR)
                                        lRetValue = 1
                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                        lRetValue = 0
                                    End If

                                ElseIf ConfirmTransactionOnDevice(TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMCANCEL, oTxInfo, oExtraInfo) <> 0 Then
                                    ' Cancels held on the PED are always sent to the device as
                                    ' confirm-cancel, whether the request was cancel or
                                    ' confirm-cancel.
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_ERROR)
                                    lRetValue = 1
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                    lRetValue = 0
                                End If
                            ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMAUTHORISE Or lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMDECLINE Then
                                ' Has been authorised by signature. So set response code, to avoid
                                ' authorisation by checking limits, do not call DoTransactionChecks().
                                '' Issues related to store transaction on ped after storing fuel transaction
                                '' It is observed that no cases came up where the fuel transactions came when StoreTransactionOnPed was Y, 
                                '' therefore we have put a temporary fix to cross check whether the flag is set or not for fuel transaction.
                                If Not _session.Parameters.bStoreOfflineTxsOnPed Or _session.Parameters.bStoreOfflineTxsOnPed And oExtraInfo.bFuelTransaction = True Then
                                    ' The response code comes from the request type alone:
                                    ' confirm-authorise sets authorised and confirm-decline sets
                                    ' declined, before ConfirmTransaction records it.
                                    ' VB6Wrapper.Iif's result is cast back to the response-code
                                    ' enum.
                                    oTxInfo.lResponseCode = CType(VB6Wrapper.Iif(lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMAUTHORISE, PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED, PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED), PRClientTransInfo.PRTRANSINFO_RESPONSECODE)

                                    If ConfirmTransaction(oTxInfo, oExtraInfo) <> 0 Then
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_ERROR)
                                        lRetValue = 1
                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                        lRetValue = 0
                                    End If
                                Else
                                    ' Same response-code mapping as the local path, but here the
                                    ' request type itself is passed to ConfirmTransactionOnDevice,
                                    ' unlike the cancel path, which always sends confirm-cancel.
                                    oTxInfo.lResponseCode = CType(VB6Wrapper.Iif(lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CONFIRMAUTHORISE, PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED, PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED), PRClientTransInfo.PRTRANSINFO_RESPONSECODE)
                                    If ConfirmTransactionOnDevice(lRequestType, oTxInfo, oExtraInfo) <> 0 Then
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_ERROR)
                                        lRetValue = 1
                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                        lRetValue = 0
                                    End If
                                End If
                            ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE Then
                                ' Chip entry, swipe without track 2 and keyed without PAN start at
                                ' add-amount, which sends the amount and currency to the card.
                                ' Swipe with track 2 and keyed with PAN skip EMV and go to card
                                ' checks.
                                If (((oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) Or (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED And oTxInfo.strTrack2Data = "")) Or (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED And oTxInfo.strPan = "")) Then
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT)
                                ElseIf oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED Then
                                    '' in open Card tapped transactions can be both emv and non emv
                                    '' in smart mate version 25 the field to tapped can be received so checking whether the sm version is 25 or above
                                    '' if yes then setting the state to tapped else we consider them as emv transactions.
                                    If _session.Parameters.lSmProtocolVersion.Version >= 25 Then
                                        ' Tapped entries use the contactless-info exchange only
                                        ' when the session's protocol version is 25 or above. With
                                        ' version 24, for example, they take the add-amount path
                                        ' like chip cards.
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_CONTACTLESSINFO)
                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT)
                                    End If

                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                End If
                            ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_SAVE Then
                                ' Save requests never open the card; they start with card checks
                                ' and then move to transaction checks.
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)

                            ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_PINBYPASS Then
                                ' PIN bypass goes directly to its own state, which runs the card
                                ' and transaction checks itself as an authorise.
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_INITIALISE, TRANSACTION_STATE.TRANS_ST_EMVPINBYPASS)
                            End If

                        Case TRANSACTION_STATE.TRANS_ST_EMVOPENCARD

                            ' Open EMV card.
                            lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_OPENCARD, oTxInfo, oExtraInfo)

                            ' Open-card results: 0 means the card was read, 2 completes the
                            ' request as swipe fallback with 2 returned, and any other value ends
                            ' in error with that value kept in lRetValue.
                            If lRetValue = 0 Then

                                ' If e2ee is ON then get clear text card number and discard it
                                If (_session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_PRINTPANINOFFLINEMODE) Or ((_session.Parameters.lE2EEMode <> 0) And (IsFuelCard(oTxInfo, oExtraInfo, oCardConfiguration) = True)) Or ((_session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DONTPRINTPANINOFFLINEMODE) And (Not _session.Parameters.bStoreOfflineTxsOnPed)) Then

                                    ' get clear text PAN data from smart mate
                                    oExtraInfo.lCardReaderIndex = -2
                                    ' Repeats open-card with reader index -2 to get the clear-text
                                    ' PAN when any of three conditions holds: print-PAN mode, any
                                    ' non-zero E2EE mode with a fuel card, or do-not-print mode
                                    ' when transactions are not stored on the PED. Index -1 is
                                    ' restored right after, whatever the result.
                                    lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_OPENCARD, oTxInfo, oExtraInfo)

                                    oExtraInfo.lCardReaderIndex = -1

                                    ' Only a result of exactly 1 is treated as failure here; any
                                    ' other result from the clear-text call continues to card
                                    ' checks.
                                    If lRetValue = 1 Then
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVOPENCARD, TRANSACTION_STATE.TRANS_ST_ERROR)
                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVOPENCARD, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                    End If
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVOPENCARD, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)

                                End If

                            ElseIf lRetValue = 2 Then
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVOPENCARD, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                _session.SetLastTransWasSwipeFallback(True)
                            Else
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVOPENCARD, TRANSACTION_STATE.TRANS_ST_ERROR)
                            End If

                        Case TRANSACTION_STATE.TRANS_ST_CARDCHECKS
                            ' DoCardChecks can change oTxInfo.lDataEntry, so the mode is saved
                            ' first. A change from any other mode to dipped means a chip card was
                            ' presented during the checks.
                            lOldDataEntry = oTxInfo.lDataEntry
                            ' Do card checks.
                            If DoCardChecks(lRequestType, oTxInfo, oExtraInfo, oCardConfiguration) = 0 Then
                                ' Data entry changed.
                                If (lOldDataEntry <> PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) Then
                                    If lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY Or lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_OFFLINECARDENQUIRY Then
                                        ' When the card became dipped, an offline card enquiry
                                        ' always returns 4 and completes. A card enquiry does so
                                        ' only if bOfflineAutoAskForChip is set; otherwise it goes
                                        ' back to open-card to read the chip.
                                        If _session.Parameters.bOfflineAutoAskForChip Or lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_OFFLINECARDENQUIRY Then
                                            ' Treat like keyed.
                                            lRetValue = 4
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                        Else
                                            ' Reinserted card on a down key device, which requires magstripe analysis - treat like a keyed transaction
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_EMVOPENCARD)
                                        End If
                                    ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE Then
                                        ' For an authorise, the same switch to chip returns 4 only
                                        ' with bOfflineAutoAskForChip set; otherwise it resumes at
                                        ' add-amount so the amount is sent to the chip.
                                        If _session.Parameters.bOfflineAutoAskForChip Then
                                            ' Treat like keyed.
                                            lRetValue = 4
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                        Else
                                            ' Reinserted card on a down key device, which requires magstripe analysis - treat like a keyed transaction
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT)
                                        End If
                                    ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_SAVE Then
                                        ' A save keeps its original data entry mode even though
                                        ' the checks reported dipped, and continues to transaction
                                        ' checks.
                                        oTxInfo.lDataEntry = lOldDataEntry
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_TRANSCHECKS)
                                    Else
                                        ' Reached by request types other than the enquiries,
                                        ' authorise and save, for example a PIN bypass sent back
                                        ' to card checks. The error fields are set here because no
                                        ' helper set them.
                                        m_strErrorMessage = "Unknown transaction state"
                                        m_lErrorCode = ERRNO_OFFLINETX_UNKNOWNTRANSSTATE
                                        lRetValue = 1
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                                    End If
                                Else
                                    If lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY Or lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_OFFLINECARDENQUIRY Then
                                        ' Enquiries end here: GetCardEnquiryResponseData fills the
                                        ' response from the checked card and the configuration.
                                        If GetCardEnquiryResponseData(oTxInfo, oExtraInfo, oCardConfiguration) = 0 Then
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                            lRetValue = 0
                                        Else
                                            ' A failed enquiry on a card that was already dipped
                                            ' first goes through the abort state, so the chip
                                            ' session is closed before the error.
                                            If lOldDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                                            Else
                                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                                            End If

                                            lRetValue = 1
                                        End If

                                    ElseIf lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_SAVE Or lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE Then
                                        ' Save and authorise requests whose entry mode did not
                                        ' switch to chip continue to transaction checks.
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_TRANSCHECKS)
                                    Else
                                        m_strErrorMessage = "Unknown transaction state"
                                        m_lErrorCode = ERRNO_OFFLINETX_UNKNOWNTRANSSTATE
                                        lRetValue = 1
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                                    End If
                                End If
                            Else
                                ' Failed card checks on a dipped card go through the abort state,
                                ' which closes the card and sets lRetValue to 1 itself; other
                                ' modes end in error directly.
                                If lOldDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_CARDCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                                    lRetValue = 1
                                End If
                            End If

                        Case TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT

                            ' Get the currency numeric and exponent.
                            If (oCardConfiguration.GetIsoCurrencyCodeNumericAndExponent(oTxInfo.strISOCode, strIsoCurrCodeNumeric, lCurrencyExp) <> 0) Then
                                m_strErrorMessage = oCardConfiguration.strErrorMessage
                                m_lErrorCode = oCardConfiguration.lErrorCode
                                lRetValue = 1
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_ERROR)
                            Else
                                ' The two values are stored on the request objects because the
                                ' add-amount exchange is given only oTxInfo and oExtraInfo.
                                oExtraInfo.strIsoCurrCodeNumeric = strIsoCurrCodeNumeric
                                oTxInfo.lCurrencyExponent = lCurrencyExp

                                lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_ADDAMOUNT, oTxInfo, oExtraInfo)

                                ' Add-amount results: 0 continues, 2 completes as swipe fallback
                                ' with 2 returned, and any other value aborts the EMV transaction.
                                If lRetValue = 0 Then

                                    ' If e2ee is ON then get clear text card number and discard it
                                    If (_session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_PRINTPANINOFFLINEMODE) Or ((_session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DONTPRINTPANINOFFLINEMODE) And (Not _session.Parameters.bStoreOfflineTxsOnPed)) Then

                                        ' get clear text PAN data from smart mate
                                        oExtraInfo.lCardReaderIndex = -2
                                        ' The second add-amount exchange, with reader index -2,
                                        ' returns the clear-text PAN into oTxInfo.strPan. Unlike
                                        ' open-card, the fuel-card condition is not part of this
                                        ' test.
                                        oExtraInfo.strIsoCurrCodeNumeric = strIsoCurrCodeNumeric
                                        oTxInfo.lCurrencyExponent = lCurrencyExp
                                        lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_ADDAMOUNT, oTxInfo, oExtraInfo)

                                        ' save clear text PAN in extra info object
                                        ' this info would be consumed in print template
                                        oExtraInfo.strE2eeClearTextCardNumber = oTxInfo.strPan

                                        ' Restored before any further exchange. A result of 1 from
                                        ' the clear-text call aborts the EMV transaction; anything
                                        ' else moves on to card checks.
                                        oExtraInfo.lCardReaderIndex = -1

                                        If lRetValue = 1 Then
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                                        Else
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                        End If
                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                    End If

                                ElseIf lRetValue = 2 Then
                                    _session.SetLastTransWasSwipeFallback(True)
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                                End If
                            End If

                        Case TRANSACTION_STATE.TRANS_ST_EMVPREONLINE
                            ' Do EMV pre online.
                            lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_PREONLINE, oTxInfo, oExtraInfo)

                            ' A result of 0 with chip or tap entry goes on to close the card. A
                            ' result of 0 with any other entry means the mode changed during the
                            ' exchange, so the session is flagged as swipe fallback and card
                            ' checks run again on the new data.
                            If lRetValue = 0 Then
                                If (oTxInfo.lDataEntry <> PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And (oTxInfo.lDataEntry <> PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED) Then
                                    _session.SetLastTransWasSwipeFallback(True)
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPREONLINE, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPREONLINE, TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD)
                                End If
                            ElseIf lRetValue = 2 Then
                                _session.SetLastTransWasSwipeFallback(True)
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPREONLINE, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                            ElseIf lRetValue = 3 Then
                                ' Result 3 completes the request after storing oExtraInfo on the
                                ' session, and 3 is the value the caller receives.
                                _session.StoreExtraInfoObject(oExtraInfo)
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPREONLINE, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                            Else
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPREONLINE, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                            End If

                        Case TRANSACTION_STATE.TRANS_ST_EMVPINBYPASS
                            ' Do EMV Pin bypass.
                            DoCardChecks(TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE, oTxInfo, oExtraInfo, oCardConfiguration)

                            DoTransactionChecks(TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE, oTxInfo, oExtraInfo, oCardConfiguration)

                            lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_PINBYPASS, oTxInfo, oExtraInfo)

                            If lRetValue = 0 Then
                                ' Only a dipped entry continues to close card. Unlike pre-online,
                                ' a tapped entry here is flagged as swipe fallback and goes
                                ' through card checks.
                                If (oTxInfo.lDataEntry <> PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) Then
                                    _session.SetLastTransWasSwipeFallback(True)
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPINBYPASS, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPINBYPASS, TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD)
                                End If

                            ElseIf lRetValue = 2 Then
                                _session.SetLastTransWasSwipeFallback(True)
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPINBYPASS, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                            Else
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPINBYPASS, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                            End If

                        Case TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS

                            ' If an EMV chip transaction then abort the EMV transaction and return an error.
                            oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE
                            ' The response fields are set to none, with an offline
                            ' device-generated source, before the card is closed, so values set by
                            ' earlier states are not carried into the aborted result.
                            oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN

                            ' Preserve error string for close EMV terminal error string.
                            strErrorMessage = m_strErrorMessage
                            lErrorCode = m_lErrorCode

                            ' Abort transaction.
                            HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_CLOSECARD, oTxInfo, oExtraInfo)

                            ' Restore error string.
                            m_strErrorMessage = strErrorMessage
                            ' The close-card result is ignored and may overwrite the class error
                            ' fields; restoring them keeps the error from the step that caused the
                            ' abort.
                            m_lErrorCode = lErrorCode

                            ' Every abort ends as failure, whatever the close-card exchange
                            ' returned.
                            lRetValue = 1
                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS, TRANSACTION_STATE.TRANS_ST_ERROR)

                        Case TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD
                            ' PrepareTransactionObjectForCloseCard must succeed before the
                            ' close-card packet is sent; if it fails, the card is still closed,
                            ' through the abort state.
                            If PrepareTransactionObjectForCloseCard(oTxInfo, oExtraInfo) <> 0 Then
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                                lRetValue = 1
                            Else
                                ' Saved so that a switch from dipped to swiped during close card
                                ' can be detected.
                                lOldDataEntry = oTxInfo.lDataEntry
                                ' Do EMV close - authorised.
                                lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_CLOSECARD, oTxInfo, oExtraInfo)
                                ' Close-card results: 0 continues below, 5 completes with 5
                                ' returned, 2 completes as swipe fallback, and any other value
                                ' ends in error.
                                If (lRetValue = 0) Then
                                    If (lOldDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED And oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Then
                                        ' card swiped on a chip device, to utilise fallback transaction
                                        _session.SetLastTransWasSwipeFallback(True)
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                    ElseIf _session.Parameters.lSmProtocolVersion.Version >= 25 And oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED Then
                                        SetAuthCodeAndAuthMessage(oTxInfo, oExtraInfo, oCardConfiguration)
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                    Else
                                        ' A failing completion replaces the close-card success
                                        ' with 1.
                                        If CompleteChippedTransaction(lRequestType, oTxInfo, oExtraInfo, oCardConfiguration) = 0 Then
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                        Else
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD, TRANSACTION_STATE.TRANS_ST_ERROR)
                                            lRetValue = 1
                                        End If
                                    End If

                                ElseIf lRetValue = 5 Then
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD, TRANSACTION_STATE.TRANS_ST_COMPLETE)

                                ElseIf lRetValue = 2 Then
                                    _session.SetLastTransWasSwipeFallback(True)
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVPINBYPASS, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD, TRANSACTION_STATE.TRANS_ST_ERROR)
                                End If
                            End If

                        Case TRANSACTION_STATE.TRANS_ST_TRANSCHECKS
                            ' The result of DoTransactionChecks is kept in lRetValue. On success,
                            ' the completion branches below reset it; on failure, it is returned
                            ' unchanged unless the abort state sets 1.
                            lRetValue = DoTransactionChecks(lRequestType, oTxInfo, oExtraInfo, oCardConfiguration)
                            If lRetValue = 0 Then
                                ' Keyed and swiped entries finish without any EMV exchange,
                                ' through CompleteNonChippedTransaction.
                                If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED Or oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                                    If CompleteNonChippedTransaction(lRequestType, oTxInfo, oExtraInfo, oCardConfiguration) = 0 Then
                                        ' Transaction was keyed on a chip device, close EMV terminal and end transaction.

                                        If (oTxInfo.lDataEntry <> PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) And (oExtraInfo.lTrueDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED) Then
                                            HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_CLOSECARD, oTxInfo, oExtraInfo)
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                        Else
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_COMPLETE)
                                        End If

                                        lRetValue = 0

                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                                        lRetValue = 1

                                    End If
                                Else
                                    If lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE Then
                                        ' A dipped refund of the three refund types, or a tap on
                                        ' protocol version 25 or above, skips pre-online and goes
                                        ' to close card. A tap first runs
                                        ' CompleteChippedTransaction here, and its result is
                                        ' unchecked. Other dipped authorises, and taps on older
                                        ' versions, go to pre-online.
                                        If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED And ((oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND) Or (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND) Or (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND)) Or (_session.Parameters.lSmProtocolVersion.Version >= 25 And oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED) Then
                                            ' Can't do fallback for a refund transaction, so the transaction has failed.
                                            If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED Then
                                                CompleteChippedTransaction(lRequestType, oTxInfo, oExtraInfo, oCardConfiguration)
                                            End If

                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_EMVCLOSECARD)
                                        Else
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_EMVPREONLINE)
                                        End If

                                    Else
                                        ' Non-authorise requests with chip or tap entry, such as a
                                        ' save, complete directly without further EMV exchanges.
                                        If CompleteChippedTransaction(lRequestType, oTxInfo, oExtraInfo, oCardConfiguration) = 0 Then
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_COMPLETE)

                                        Else
                                            lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                                            lRetValue = 1
                                        End If
                                    End If
                                End If
                            Else
                                If lRequestType = TRANSACTION_REQUESTTYPE.TRANS_RT_AUTHORISE Then
                                    ' For an authorise, a dipped card is aborted so the card is
                                    ' closed, and lRetValue becomes 1 there. Other requests end in
                                    ' error with the non-zero value from DoTransactionChecks.
                                    If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                                    End If
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                                End If
                            End If

                        Case TRANSACTION_STATE.TRANS_ST_CONTACTLESSINFO

                            ' Do contact Less Info.
                            lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_CONTACTESSINFO, oTxInfo, oExtraInfo)

                            ' Result 0 continues; any other value ends in error with that value
                            ' kept. The clear-text PAN step below sends the add-amount packet with
                            ' reader index -2, under the same two conditions as the add-amount
                            ' state, reusing the currency values held in this method.
                            If lRetValue = 0 Then
                                ' If e2ee is ON then get clear text card number and discard it
                                If (_session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_PRINTPANINOFFLINEMODE) Or ((_session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DONTPRINTPANINOFFLINEMODE) And (Not _session.Parameters.bStoreOfflineTxsOnPed)) Then

                                    ' get clear text PAN data from smart mate
                                    oExtraInfo.lCardReaderIndex = -2
                                    oExtraInfo.strIsoCurrCodeNumeric = strIsoCurrCodeNumeric
                                    oTxInfo.lCurrencyExponent = lCurrencyExp
                                    lRetValue = HandleEmvRequestAndResponse(EMV_PACKETTYPE.EMV_PT_ADDAMOUNT, oTxInfo, oExtraInfo)

                                    ' save clear text PAN in extra info object
                                    ' this info would be consumed in print template
                                    oExtraInfo.strE2eeClearTextCardNumber = oTxInfo.strPan

                                    oExtraInfo.lCardReaderIndex = -1

                                    If lRetValue = 1 Then
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_ABORTEMVTRANS)
                                    Else
                                        lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                    End If
                                Else
                                    lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_EMVADDAMOUNT, TRANSACTION_STATE.TRANS_ST_CARDCHECKS)
                                End If
                            Else
                                lStateMachine = MoveToState(TRANSACTION_STATE.TRANS_ST_TRANSCHECKS, TRANSACTION_STATE.TRANS_ST_ERROR)
                            End If
                    End Select
                End While
            End If

            ' Map Smart Mate/generate error code.
            If lRetValue = 1 Then
                ' Runs for every failure that leaves lRetValue at 1. It passes the class error
                ' fields as both input and output, so they are replaced by the mapped code and
                ' message. Other codes, such as 2 or 4, are not filtered.
                _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
            End If

        Catch ex As Exception
            ' Set error variables.
            m_strErrorMessage = PROCEDURE_NAME & " Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetValue = 1
        End Try

        ' Codes other than 0 and 1 can reach the caller: 2 for swipe fallback, 3 after pre-online
        ' stored the extra info, 4 when card checks switched to chip, and 5 from close card.
        ProcessRequest = lRetValue

    End Function

#End Region

End Class
