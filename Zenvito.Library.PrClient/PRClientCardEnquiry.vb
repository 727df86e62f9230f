Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Localisation


''' <summary>
''' One instance holds the result of the last enquiry, which callers read through the properties
''' below. Errors are reported through m_strErrorMessage and m_lErrorCode. An enquiry overwrites
''' fields but never clears them first, so on a reused instance any value a path does not set
''' carries over from the previous call, such as the registration or VehicleCode.
''' </summary>
Public Class PRClientCardEnquiry
    ''' <summary>
    ''' Helpers in this class, and the session, packet and fuel-check calls it makes, all report 0
    ''' for success. The code always compares results against FUNC_SUCCESS, so any nonzero value
    ''' from those calls is handled as a failure, whatever its exact number.
    ''' </summary>
    Private Const FUNC_SUCCESS As Integer = 0
    ''' <summary>
    ''' CardEnquiry starts from this value, and its remap step tests for it by equality. Only an
    ''' exact 1 can become 2 or 4. Any other nonzero value, such as one passed up from
    ''' ProcessRequest, reaches the caller without being remapped.
    ''' </summary>
    Private Const FUNC_FAILURE As Integer = 1

#Region "Module contants"
    ''' <summary>
    ''' Last-transaction letters are matched against response field 14 in BreakOutPayload. Any
    ''' letter other than A, R or D, including an empty field, ends in the NONE result through the
    ''' Case Else there.
    ''' </summary>
    Private Const LTR_NONE As String = ""
    Private Const LTR_AUTHORISED As String = "A"
    Private Const LTR_REFERRED As String = "R"
    Private Const LTR_DECLINED As String = "D"
    ''' <summary>
    ''' The empty string is the wire value for single-purpose cards in both directions. BuildPayload
    ''' sends it for any class it has no letter for, and both decoders turn an empty class field
    ''' into single purpose: BreakOutPayload through its Case Else, OfflineCardEnquiry through an
    ''' explicit case.
    ''' </summary>
    Private Const CC_SINGLEPURPOSE As String = ""
    Private Const CC_CREDIT As String = "C"
    ''' <summary>
    ''' D appears in three letter sets here: debit, dipped and declined. They never clash, because
    ''' each set is written to or read from its own CSV field (card class, data entry and last
    ''' response).
    ''' </summary>
    Private Const CC_DEBIT As String = "D"
    Private Const CC_ATM As String = "A"
    Private Const CC_PETROL As String = "P"
    Private Const CC_LOYALTY As String = "L"
    Private Const CC_GIFTCARD As String = "G"
    Private Const CC_TOPUP As String = "T"
    ''' <summary>
    ''' Data-entry letters go into request field 1 and come back in response field 16. C for tapped
    ''' is the same letter as continuous order, but that one only ever goes into request field 0.
    ''' </summary>
    Private Const DE_KEYED As String = "K"
    Private Const DE_SWIPED As String = "S"
    Private Const DE_DIPPED As String = "D"
    Private Const DE_TAPPED As String = "C"
    ''' <summary>
    ''' Transaction-mode letters are written into request field 0 only. The response has no mode
    ''' field, so no method in this class turns these letters back into the enum.
    ''' </summary>
    Private Const TM_CUSTOMERPRESENT As String = "P"
    Private Const TM_MAILORDER As String = "M"
    Private Const TM_ECOMMERCE As String = "E"
    Private Const TM_CONTINUOUSORDER As String = "C"

    ''' <summary>
    ''' The counts match the REQPKT ids: 5 fields cover ids 0 to 4 and 9 fields cover ids 0 to 8.
    ''' </summary>
    Public Enum CardEnquiryRequestCount As Integer
        ''' <summary>
        ''' BuildPayload passes this count to CSVRecord.BuildPacket below v4_6. It matches the array
        ''' sized to index REQPKT_FLDID_CARDCLASS, so BuildPacket writes exactly slots 0 to 4.
        ''' </summary>
        FieldCount_v36 = 5
        ''' <summary>
        ''' Chosen from v4_6 onward. The four extra fields are the cardholder TLV, PED
        ''' authentication data, PED serial number and PED PTID, all taken from the session at build
        ''' time.
        ''' </summary>
        FieldCount_v46 = 9
    End Enum

    Const REQPKT_FLDCNT As Short = 5
    ''' <summary>
    ''' Indices into the request array. BuildPayload sizes that array with ReDim to either
    ''' REQPKT_FLDID_CARDCLASS or REQPKT_FLDID_PEDPTID, so no id above the chosen bound may be
    ''' written.
    ''' </summary>
    Const REQPKT_FLDID_CRPRESENT As Short = 0
    Const REQPKT_FLDID_DATAENTRY As Short = 1
    Const REQPKT_FLDID_CARDNO As Short = 2
    Const REQPKT_FLDID_TRACKDATA As Short = 3
    Const REQPKT_FLDID_CARDCLASS As Short = 4
    ''' <summary>
    ''' Ids 5 to 8 are written only inside the same v4_6 test that sized the array to nine slots.
    ''' Under the older five-slot layout, a write to any of them would go past index 4 and throw.
    ''' </summary>
    Const REQPKT_FLDID_CARDHOLDERTLV As Short = 5
    Const REQPKT_FLDID_PEDAUTHDATA As Short = 6
    Const REQPKT_FLDID_PESERIALNUMBER As Short = 7
    Const REQPKT_FLDID_PEDPTID As Short = 8

    ''' <summary>
    ''' 21 fields cover ids 0 to 20, 26 fields go up to id 25, and 27 fields go up to id 26.
    ''' </summary>
    Private Enum CardEnquiryResponseCount As Integer
        ''' <summary>
        ''' Below v6_0, BreakOutPayload requires at least this many fields and reads only ids 0 to
        ''' 20.
        ''' </summary>
        FieldCount_v36 = 21
        ''' <summary>
        ''' Required from v6_0 onward. The fuel ids 21 to 23 may then be read, and a 26-field
        ''' minimum also covers ids 24 and 25.
        ''' </summary>
        FieldCount_v60 = 26
        ''' <summary>
        ''' Required from v10_1 onward. The minimum of 27 is what makes id 26, the registration,
        ''' readable for swiped cards.
        ''' </summary>
        FieldCount_v101 = 27
    End Enum

    Const RSPPKT_FLDCNT As Short = 21
    ''' <summary>
    ''' Response field ids. OfflineCardEnquiry rebuilds ids 0 to 20 in the same positions purely for
    ''' its log line, so online and offline responses log in the same layout.
    ''' </summary>
    Const RSPPKT_FLDID_ALLOWEDTRANS As Short = 0
    Const RSPPKT_FLDID_DATAFIELDS As Short = 1
    Const RSPPKT_FLDID_CARDNO As Short = 2
    Const RSPPKT_FLDID_EXPDATE As Short = 3
    Const RSPPKT_FLDID_STARTDATE As Short = 4
    Const RSPPKT_FLDID_ISSUENO As Short = 5
    Const RSPPKT_FLDID_CARDCLASS As Short = 6
    Const RSPPKT_FLDID_CARDSCHEME As Short = 7
    Const RSPPKT_FLDID_CRNAME As Short = 8
    Const RSPPKT_FLDID_CURRENCY As Short = 9
    Const RSPPKT_FLDID_DCCCURRENCY As Short = 10
    Const RSPPKT_FLDID_LASTTRANSREF As Short = 11
    Const RSPPKT_FLDID_LASTTRANSDATE As Short = 12
    Const RSPPKT_FLDID_LASTTRANSTIME As Short = 13
    Const RSPPKT_FLDID_LASTTRANSRSPCODE As Short = 14
    Const RSPPKT_FLDID_LASTDATEOFCARDUSE As Short = 15
    Const RSPPKT_FLDID_DATAENTRY As Short = 16
    Const RSPPKT_FLDID_TRACKDATA As Short = 17
    Const RSPPKT_FLDID_EMVAPPNAME As Short = 18
    Const RSPPKT_FLDID_EMVPREFERAPPNAME As Short = 19
    Const RSPPKT_FLDID_EMVAPPID As Short = 20
    ''' <summary>
    ''' Ids 21 to 23 are read only on the server-side fuel path for swiped or keyed petrol cards. Id
    ''' 21 is the fuel-check bitmap passed to SetFuelDataFieldRequirements, 22 the allowed products
    ''' and 23 the value passed to DoLocalAccountCheck.
    ''' </summary>
    Const RSPPKT_FLDID_FUELCHECKS As Short = 21
    Const RSPPKT_FLDID_FUELALLOWEDPRODUCTS As Short = 22
    Const RSPPKT_FLDID_FUELLAC As Short = 23
    Const RSPPKT_FLDID_PINBYPASSALLOWED As Short = 24
    Const RSPPKT_FLDID_ONLINEPININDEX As Short = 25
    Const RSPPKT_FLDID_REGNUMBER As Short = 26
    Const RSPPKT_FLDCNT_PETROL As Short = 23

    ''' <summary>
    ''' CardProperty tests these same bits, and FuelCardEnquiry adds the international bit as 1.
    ''' </summary>
    Const CP_BM_INTERNATIONALCARD As Short = 1
    ''' <summary>
    ''' HandleChipFuelEnquiry and SetFuelDataFieldRequirements OR the bunker bit in. FuelCardEnquiry
    ''' assigns it outright after resetting the properties to 0.
    ''' </summary>
    Const CP_BM_BUNKERCARD As Short = 2
    ''' <summary>
    ''' Set from fuel-check bit 64 on the server-side path, and from bPrintBunkerTotal on both
    ''' fuel-check paths.
    ''' </summary>
    Const CP_BM_PRINTBUNKERTOTAL As Short = 4
    ''' <summary>
    ''' Only SetFuelDataFieldRequirements sets the delivery-note bit, from fuel-check bit 131072.
    ''' The client-side FuelCardEnquiry path never sets it.
    ''' </summary>
    Const CP_BM_DELIVERYNOTE As Short = 8

    ''' <summary>
    ''' PinEncryptionMethod tests these same bits, in this order.
    ''' </summary>
    Const PEM_BM_PINENCRYPTMETHOD1 As Short = 4
    ''' <summary>
    ''' These bits live in the same m_lCardProperties that CardProperty reads, so any bit a fuel
    ''' path sets is seen by both readers.
    ''' </summary>
    Const PEM_BM_PINENCRYPTMETHOD2 As Short = 8
    Const PEM_BM_PINENCRYPTMETHOD3 As Short = 16
    Const PEM_BM_PINENCRYPTMETHOD4 As Short = 32
    Const PEM_BM_PINENCRYPTMETHODOTHER As Short = 64

#End Region

#Region "Module DLL Common Parameters"
''' <summary>
''' m_lDataFields is Int64 because the petrol requirement bits go past bit 31. Client reference is
''' 2^33 (8589934592), work order is 2^36 and long-format vehicle code is 2^38 (274877906944), and
''' an Integer would lose them.
''' </summary>
Private m_lAllowedTransactions As Integer, m_lDataFields As Int64, m_strCardNumber As String = "", m_strExpiryDate As String = "", m_strStartDate As String = ""
    ''' <summary>
    ''' m_lCardClass decides which prompt set GetDataEntryOnPed uses. Through the lCardClass
    ''' property, it also decides which bit layout the ReferenceText numeric checks read. A new
    ''' instance starts at single purpose, the enum's zero value.
    ''' </summary>
    Private m_lCardClass As PRCARDENQUIRY_CARDCLASS, m_strIssueNo As String = "", m_strSchemeName As String = "", m_strCardHolderName As String = ""
    ''' <summary>
    ''' m_lLastTransactionRefNo goes through TextUtils.ConvertToInt, while the last-transaction date
    ''' and time keep the raw response text. OfflineCardEnquiry assigns none of the last-transaction
    ''' members.
    ''' </summary>
    Private m_strCurrencies As String = "", m_strDCCCurrencies As String = "", m_lLastTransactionRefNo As Integer, m_strLastTransactionDate As String = ""
    Private m_strLastTransactionTime As String = ""
    ''' <summary>
    ''' Decoded from response field 14. The enum's zero value is NONE, so a new instance reads NONE
    ''' until an online enquiry sets it.
    ''' </summary>
    Private m_lLastTransactionResponse As PRCARDENQUIRY_LASTTRANSACTIONRESPONSE
    Private m_strLastDateOfCardUse As String = ""
    ''' <summary>
    ''' Holds the entry method that the enquiry reported. After a successful enquiry, CardEnquiry
    ''' copies it over its own argument, so FuelCardEnquiry and the caller see how the card was
    ''' actually read.
    ''' </summary>
    Private m_lDataEntry As PRCARDENQUIRY_DATAENTRY
    Private m_strEmvApplicationIdentifier As String = "", m_strEmvApplicationLabel As String = "", m_strEmvPreferredApplicationLabel As String = "", m_strTrackData As String = ""
    ''' <summary>
    ''' Error state shared by every method here. A successful call does not reset it, so callers
    ''' should test the return value before reading lErrorCode or strErrorMessage.
    ''' </summary>
    Private m_strFuelAllowedProducts As String = "", m_strErrorMessage As String = "", m_lErrorCode As Integer
    ''' <summary>
    ''' m_lCardProperties is an Integer bitmap, unlike the Int64 m_lDataFields. The CP_BM_ bits and
    ''' the bits PinEncryptionMethod tests all fit in its low byte.
    ''' </summary>
    Private m_strPetrolProductRestriction As String = "", m_lCardProperties As Integer
    Private _session As PRClientSession
    ''' <summary>
    ''' Filled only from the PED prompt. Only its length ever reaches the log.
    ''' </summary>
    Private m_strCv2 As String = ""
    Private m_strPostCode As String = ""
    Private m_strAddressDigits As String = ""
    Private m_strMileage As String = ""
    ''' <summary>
    ''' Both fuel-check paths assign the registration even when they return an empty value. An empty
    ''' value turns the registration prompt back on in GetDataEntryOnPed.
    ''' </summary>
    Private m_strRegistration As String = ""
    ''' <summary>
    ''' Set by FuelCardEnquiry from the local fuel checks and by the supplementary-id PED prompt.
    ''' That prompt does not check whether a value is already held.
    ''' </summary>
    Private m_strSupplementaryId As String = ""
    ''' <summary>
    ''' Defaults to True, so CardEnquiry prompts on the PED unless the caller turns this off.
    ''' </summary>
    Private m_bGetEntryOnPed As Boolean = True
    ''' <summary>
    ''' Written through the VehicleCode property by both vehicle-code prompts and read only by that
    ''' property.
    ''' </summary>
    Private m_strVehicleCode As String = ""
    Private m_strDriverCode As String = ""
    Private m_strClientReference As String = ""
    Private m_strAdditionalInfo As String = ""
    ''' <summary>
    ''' Assigned only on the online path of CardEnquiry, before BuildPayload. A new instance starts
    ''' False, and the offline path does not assign it, so it keeps the value from the last online
    ''' enquiry.
    ''' </summary>
    Private _isTopupFinalSale As Boolean = False
    ''' <summary>
    ''' Held only after the PED prompt for the unencrypted id, and exposed through UnEncryptedId.
    ''' </summary>
    Private m_strUnEncryptedId As String = ""
    Private m_strWorkOrder As String = ""


#End Region

    ''' <summary>
    ''' Logging must never stop an enquiry, so On Error jumps to an empty handler. Card number and
    ''' track are obscured before they reach the log. The track is obscured into the ByVal
    ''' parameter, so the caller's value is untouched.
    ''' </summary>
    Private Sub LogCardEnquiryRequest(lTransactionMode As PRCARDENQUIRY_TRANSACTIONMODE, lDataEntryType As PRCARDENQUIRY_DATAENTRY, strCardNumber As String, strTrackData As String)
        Const FUNCTION_NAME As String = "LogCardEnquiryRequest"
        On Error GoTo errorHandler
        ' The mode text and the entry text are appended to this prefix. A mode outside the four
        ' listed adds nothing, so the entry text then follows the colon directly and starts with
        ' its own comma.
        Dim strLog As String = "ABOUT TO SEND CARD ENQUIRY REQUEST: "

        Select Case lTransactionMode
            Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CUSTOMERPRESENT
                strLog &= "TransactionMode=Customer Present"
            Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_MAILORDER
                strLog &= "TransactionMode=Customer Not Present"
            Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_ECOMMERCE
                strLog &= "TransactionMode=Ecommerce"
            Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CONTINUOUSORDER
                strLog &= "TransactionMode=Continuous Order"
        End Select

        ' For keyed and swiped entry, the text depends on whether the till already holds the card
        ' data: an empty value means the PED will read the card. Dipped and tapped always log a
        ' PED action.
        Select Case lDataEntryType
            Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED
                If strCardNumber = "" Then
                    strLog &= ", DataEntry=Card will be keyed on PED"
                Else
                    ' Only the obscured card number is written to the log, never the value passed
                    ' in.
                    strLog &= ", DataEntry=Card was keyed on till. Card=" & ObscureData.ObscureCardNumber(strCardNumber)
                End If
            Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_SWIPED

                If strTrackData = "" Then
                    strLog &= ", DataEntry=Card will be swiped on PED"
                Else
                    Dim obscure As New TObscureTrackData()
                    obscure.ObscureTrackData(strTrackData, strTrackData)
                    strLog &= ", DataEntry=Card was swiped on till. Track=" & strTrackData
                End If
            Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_DIPPED
                strLog &= ", DataEntry=Card will be inserted on PED"

            Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_TAPPED
                strLog &= ", DataEntry=Card will be tapped on PED"

        End Select

        ' Writing the log is the last step. An exception anywhere above jumps to errorHandler, and
        ' the line is then simply not written.
        TPRClientLog.Logit(strLog, False)
        Exit Sub
errorHandler:

    End Sub
    ''' <summary>
    ''' Main entry point. It uses the offline rules, a local pre-check or the router, then applies
    ''' fuel checks, then PED prompts. It returns FUNC_SUCCESS, FUNC_FAILURE or one of the remapped
    ''' codes 2 or 4. The results are read back through the properties.
    ''' </summary>
    Public Function CardEnquiry(lTransactionMode As PRCARDENQUIRY_TRANSACTIONMODE, strCardNumber As String, strTrackData As String, lDataEntryType As PRCARDENQUIRY_DATAENTRY, lCardClass As PRCARDENQUIRY_CARDCLASS) As Integer
        ' strResponse receives the reply header and strPktBody the reply payload. strHeaderPacket
        ' is the built header, which is sent with strPayLoad appended.
        Dim iReturnCode As Integer, objPkt As TPRHeaderPkt, strHeaderPacket As String = "", strPayLoad As String = "", strResponse As String = "", strPktBody As String = ""

        Try
            ' Starting at failure means each guard branch below only has to record its error. None
            ' of them touches iReturnCode, so reaching any of them makes the call fail.
            iReturnCode = FUNC_FAILURE

            ' The same TRANSINFO logging bit also gates the success and failure lines at the end
            ' of this method.
            If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                LogCardEnquiryRequest(lTransactionMode, lDataEntryType, strCardNumber, strTrackData)
            End If
            ' The same header object later parses the reply. After BreakOutPacket, its lPacketType
            ' holds the reply's type rather than the request's.
            objPkt = New TPRHeaderPkt(_session)
            ' The status is reset at the start of each enquiry, and every failure path below sets
            ' it back to error.
            If Not _session Is Nothing Then _session.ClearRemoveCardStatus()

            ' The guards are checked in this order, and the first match stops the enquiry. Every
            ' guard after this one calls into _session, so the null test has to come first.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn() Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> FUNC_SUCCESS Then
                ' IsConnectionIntact records its own error on the session. That error is copied
                ' here rather than replaced with a fixed message.
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.IsTokenTransaction(strCardNumber, IIf(lDataEntryType = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED, True, False)) And _session.InOfflineMode Then
                ' This is tested before the general offline case, so a token card in offline mode
                ' gets this distinct error instead of an offline enquiry. The keyed flag passed to
                ' IsTokenTransaction is built with IIf from the data entry argument.
                m_strErrorMessage = "Token transaction not allowed in offline mode"
                m_lErrorCode = ERRNO_CARDTOKEN_OFFLINETXNNOTALLOWED
            ElseIf _session.InOfflineMode() Then
                ' Clear-text values from a previous offline enquiry are dropped here.
                ' OfflineCardEnquiry refills them only in the E2EE mode that hides the PAN.
                _session.strClearTextCardNumber = ""
                _session.strClearTextTrack2data = ""
                ' The offline result stands: nothing is sent to the router. The remap step, the
                ' fuel checks and the PED prompts below still apply to this result.
                iReturnCode = OfflineCardEnquiry(lTransactionMode, strCardNumber, strTrackData, lDataEntryType, lCardClass)
            Else
                ' This must be set before BuildPayload runs, because BuildPayload reads it to
                ' decide whether PED authentication data is sent. The PED prompting further down
                ' also reads it.
                _isTopupFinalSale = IsTopUpCompletion(strCardNumber, IIf(lDataEntryType = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED, True, False))

                'Get the limited fuel products allowed to be purchased at this Card Acceptor
                _session.SetServerFuelProducts("")
                ' A local lookup is tried before going online. It runs only in TCP/IP mode, only
                ' for keyed or swiped cards, and only when the till already holds a card number or
                ' track. If both are empty, the card is still to be read on the PED (see
                ' LogCardEnquiryRequest). A failed local lookup is logged and then falls through
                ' to the online enquiry below, which only FUNC_SUCCESS skips.
                If _session.Parameters.bOfflineCardEnquiry = True And _session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS _
                    And lDataEntryType <> PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_DIPPED _
                    And lDataEntryType <> PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_TAPPED _
                    And (strCardNumber <> "" Or strTrackData <> "") Then
                    iReturnCode = OfflineCardEnquiry(lTransactionMode, strCardNumber, strTrackData, lDataEntryType, lCardClass)
                    ' Logged now because a later online failure overwrites m_lErrorCode and
                    ' m_strErrorMessage. Otherwise only that later error would reach the final
                    ' log.
                    If iReturnCode = FUNC_FAILURE Then TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                End If
                'Call to Card Enquiry
                If iReturnCode <> FUNC_SUCCESS Then
                    ' A BuildPayload failure keeps the error BuildPayload set, and nothing is
                    ' sent.
                    If BuildPayload(lTransactionMode, strCardNumber, strTrackData, lCardClass, lDataEntryType, strPayLoad) = FUNC_SUCCESS Then
                        ' The packet type is set here in the header and is also passed as the
                        ' first argument of SendAndReceive. The two must agree.
                        objPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDENQUIRY
                        ' The payload length is a character count.
                        objPkt.lPayLoadLength = Len(strPayLoad)
                        objPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        objPkt.lAttempt = 1
                        objPkt.lPktErrorCode = 0
                        ' Client and merchant ids come from the session at send time, not from any
                        ' value held by this object.
                        objPkt.strClientId = _session.GetCurrentClientID()
                        objPkt.strMerchantId = _session.GetCurrentMerchantID()

                        ' A nonzero result copies the header object's own error, and nothing is
                        ' sent.
                        If objPkt.BuildPacket(strHeaderPacket, False) <> FUNC_SUCCESS Then
                            m_strErrorMessage = objPkt.strErrorMessage
                            m_lErrorCode = objPkt.lErrorCode
                        Else
                            ' strHeaderPacket & strPayLoad forms the whole request, sent under the
                            ' card-enquiry timeout. The reply header lands in strResponse for
                            ' BreakOutPacket. The reply payload lands in strPktBody for
                            ' BreakOutPayload or BreakoutErrorMessage.
                            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDENQUIRY, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_CARDENQUIRY, strHeaderPacket & strPayLoad, strResponse, strPktBody, False, Nothing) <> FUNC_SUCCESS Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            ElseIf objPkt.BreakOutPacket(strResponse) <> FUNC_SUCCESS Then
                                m_strErrorMessage = objPkt.strErrorMessage
                                m_lErrorCode = objPkt.lErrorCode
                            Else
                                ' Only a card-enquiry reply can succeed. Error, terminate and any
                                ' other packet type leave iReturnCode at FUNC_FAILURE.
                                Select Case objPkt.lPacketType

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                        ' The error packet body supplies the message and the
                                        ' header supplies the code. FilterPayRouterError may then
                                        ' rewrite both in place.
                                        If _session.BreakoutErrorMessage(strPktBody, m_strErrorMessage) <> FUNC_SUCCESS Then
                                            ' When the error body cannot be parsed, the session's
                                            ' own error replaces both values, and the code in the
                                            ' reply header is not used.
                                            m_strErrorMessage = _session.strErrorMessage
                                            m_lErrorCode = _session.lErrorCode
                                        Else
                                            m_lErrorCode = objPkt.lPktErrorCode
                                        End If

                                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                        m_strErrorMessage = "Connection to PayRouter closed"
                                        m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDENQUIRY
                                        ' IIf folds every nonzero BreakOutPayload result into
                                        ' FUNC_FAILURE. A payload parsing error therefore reaches
                                        ' the remap step like any other failure.
                                        iReturnCode = IIf(BreakOutPayload(strPktBody) = FUNC_SUCCESS, FUNC_SUCCESS, FUNC_FAILURE)

                                    Case Else
                                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                                        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                                End Select

                            End If
                        End If
                    End If
                End If
            End If

            ' Some failure codes become other return values so the caller can act on them. 12100
            ' gives 2, 15000 with external swipe gives 2, and 16800 gives 4. These values skip the
            ' PED prompts. Unless they equal FUNC_FAILURE, they also skip the failure log and the
            ' remove-card error below.
            If iReturnCode = FUNC_FAILURE Then
                ' Logged before remapping, so the log keeps the original error code even when the
                ' caller receives 2 or 4.
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                If m_lErrorCode = 12100 Then
                    iReturnCode = 2
                ElseIf m_lErrorCode = 16800 Then
                    iReturnCode = 4
                ElseIf m_lErrorCode = 15000 And _session.Parameters.bExternalSwipe = True Then
                    iReturnCode = 2 'do not disconnect the session we must ask for it to be swiped again
                End If
            Else
                ' From here on, the data entry reported by the enquiry replaces the argument. The
                ' parameter is ByVal, so the caller's value is unchanged.
                lDataEntryType = m_lDataEntry

                'Test the the card is allowed for a fuel purchase.
                If ((m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL And _session.Parameters.bServerSideFuelProcessingEnabled And _session.Parameters.lPrProtocolVersion.Version < ProtocolVersion.SupportedVersions.v6_0) Or (m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL And (Not _session.Parameters.bServerSideFuelProcessingEnabled) And (_session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0))) Then
                    ' A petrol card fails here when the fuel mode does not fit the protocol:
                    ' server-side processing below v6_0, or client-side processing from v6_0
                    ' onward. For example, v6_0 with server-side processing off fails with
                    ' ERRNO_FUEL_FUELMISCONFIGURATION even after a good enquiry.
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errORITHMS_MISMATCH)
                    m_lErrorCode = ERRNO_FUEL_FUELMISCONFIGURATION
                    iReturnCode = FUNC_FAILURE
                ElseIf m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL And _session.InOfflineMode() And _session.Parameters.bServerSideFuelProcessingEnabled Then
                    ' Server-side fuel processing needs the router, so a petrol card found while
                    ' offline with that mode enabled is rejected.
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errBACKGROUND_PROCESSING_FAILURE)
                    m_lErrorCode = ERRNO_FUEL_OFFLINENOTALLOWED
                    iReturnCode = FUNC_FAILURE
                ElseIf m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL And _session.Parameters.bFuelProcessingEnabled _
                    And (Not _session.Parameters.bIgnoreFuelChecks) And (Not _session.Parameters.bServerSideFuelProcessingEnabled) Then
                    ' The client-side checks replace the enquiry's success with their own result.
                    ' The card number and track passed in are the ones held from the enquiry, not
                    ' the caller's arguments, and the data entry is the reported one.
                    iReturnCode = FuelCardEnquiry(m_strCardNumber, m_strTrackData, lDataEntryType)
                End If
            End If

            ' PED prompts are skipped for a top-up completion (a keyed RRN: or PRN: reference) and
            ' when the caller has set GetEntryOnPed to False. A prompt failure fails the whole
            ' enquiry.
            If iReturnCode = FUNC_SUCCESS And m_bGetEntryOnPed And Not _isTopupFinalSale Then
                iReturnCode = GetDataEntryOnPed()
            End If

            If iReturnCode = FUNC_FAILURE Then
                If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) = True Then TPRClientLog.Logit("CARD ENQUIRY FAILED", False)
                ' The remove-card status is set to error after any failure, including fuel and
                ' PED-prompt failures that come after a successful enquiry.
                If Not (_session Is Nothing) Then _session.SetRemoveCardStatusToError()
            ElseIf iReturnCode = FUNC_SUCCESS Then
                ' The logged scheme name may be the lowercased one set by FuelCardEnquiry rather
                ' than the name in the response.
                If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) = True Then TPRClientLog.Logit("CARD ENQUIRY SUCCEEDED. Card Scheme=" & m_strSchemeName, False)
            End If
        Catch ex As Exception
            ' Any exception above lands here and returns 1. The remap step is skipped, so trapped
            ' errors never come back as 2 or 4.
            m_strErrorMessage = "PRClientCardEnquiry.CardEnquiry() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            iReturnCode = FUNC_FAILURE
            If Not (_session Is Nothing) Then _session.SetRemoveCardStatusToError()
        End Try

        CardEnquiry = iReturnCode
    End Function

    ''' <summary>
    ''' Passes the current scheme name to TPRClientChipFuelRequirement and returns its result
    ''' unchanged. No other state of this object is read or written.
    ''' </summary>
    Private Function HandleChipFuelRequirements() As Integer
        Dim fuelRequirement As New TPRClientChipFuelRequirement(_session)
        Return fuelRequirement.FuelRequirement(m_strSchemeName)
    End Function

    ''' <summary>
    ''' Prompts on the PED for each field the enquiry asked for, unless that field is set for till
    ''' entry. Steps run in a fixed order and stop at the first failure, keeping that failure's
    ''' message and code. A GetData call that returns True counts as a failure. Each success clears
    ''' the field's optional and required bits, so later requirement queries report the field as not
    ''' required and the till does not ask again. For example, expiry with m_lDataFields = 3 leaves
    ''' 0 in those bits.
    ''' </summary>
    Private Function GetDataEntryOnPed() As Integer
        ' One GetData object serves every prompt. Each successful prompt reads ReadData right
        ' after its own call, before the next prompt can replace it.
        Dim objGetData As New TPRClientGetDataFromPed(_session), bGetDataFailure As Boolean = False
        ' Petrol cards prompt for vehicle and driver fields. All other classes take the card-data
        ' branch below.
        If m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL Then
            ' Petrol prompts run in this order: expiry, registration, odometer, supplementary id,
            ' vehicle code, long vehicle code, driver code, long driver code, client reference,
            ' additional info, unencrypted id, work order. Start date, PIN entry and the other
            ' petrol bits are never prompted here.
            If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_EXIPRYDATE) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                ' A field set for till entry is skipped, but its bits stay set. lDataFields and
                ' the requirement queries therefore still tell the till to ask for it.
                If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_EXPIRYDATE) Then
                    'Request the PED to return the expiry date.
                    If objGetData.GetData(TPRClientGetDataFromPed.DataType.ExpiryDate, 4, 4, 0) Then
                        TPRClientLog.Logit("Failed getting expiry date entry on ped for fuel card", False)
                        bGetDataFailure = True
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errEXPIRYMANDATORY)
                        m_lErrorCode = ERRNO_SMGETDATA_EXIRYDATE
                    Else
                        TPRClientLog.Logit(TextUtils.Concatenate("Success getting expiry date entry on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                        m_strExpiryDate = objGetData.ReadData
                        m_lDataFields = m_lDataFields And (Not 1L)
                        m_lDataFields = m_lDataFields And (Not 2L)
                    End If
                End If
            End If
            ' The registration prompt is skipped when a registration is already held. It may come
            ' from the protocol 68 swiped response, from chip or local fuel checks, or from an
            ' earlier call on this instance.
            If String.IsNullOrEmpty(m_strRegistration) Then
                ' Here the failure test sits inside the registration check, but the effect matches
                ' the later steps: nothing runs after a failed expiry prompt.
                If Not bGetDataFailure Then
                    If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_REGNUMBER) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                        If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_REGISTRATION) Then
                            TPRClientLog.Logit("About to request reg number entry on ped for fuel card", False)
                            'Request the PED to return the vehicle registration.
                            If objGetData.GetData(TPRClientGetDataFromPed.DataType.Registration, 0, 11, 0) Then
                                TPRClientLog.Logit("Failed getting reg number entry on ped for fuel card", False)
                                bGetDataFailure = True
                                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errREGNUMBERMANDATORY)
                                m_lErrorCode = ERRNO_SMGETDATA_REGISTRATION
                            Else
                                TPRClientLog.Logit(TextUtils.Concatenate("Success getting reg number entry on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                                m_strRegistration = objGetData.ReadData
                                m_lDataFields = m_lDataFields And (Not 16L)
                                m_lDataFields = m_lDataFields And (Not 32L)
                            End If
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                ' The prompt ignores the unit. OdometerReadingUnit tells the caller whether the
                ' entered mileage is in miles or kilometres.
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_ODOMETERREADING) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_MILEAGE) Then
                        TPRClientLog.Logit("About to request mileage entry on ped for fuel card", False)
                        'Request the PED to return the vehicle mileage
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.Mileage, 0, 6, 0) Then
                            TPRClientLog.Logit("Failed getting mileage entry on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errMILEAGEMANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_MILEAGE
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting expiry mileage entry on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strMileage = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 64L)
                            m_lDataFields = m_lDataFields And (Not 128L)
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                ' Supplementary id uses 1073741824 (2^30) as its optional bit and 4294967296
                ' (2^32) as its required bit. The required bit can exist only because
                ' m_lDataFields is Int64.
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_SUPPLEMENTARYID) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_SUPPLEMENTARYID) Then
                        TPRClientLog.Logit("About to request mileage entry on ped for fuel card", False)
                        'Request the PED to return the supplementary id.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.SupplementaryId, 0, 14, 0) Then
                            TPRClientLog.Logit("Failed getting supplementary id entry on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = "Failed getting supplementary id entered"
                            m_lErrorCode = ERRNO_SMGETDATA_SUPPLEMENTARYID
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting supplementary on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strSupplementaryId = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 1073741824L)
                            m_lDataFields = m_lDataFields And (Not 4294967296L)
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                ' Vehicle code uses 65536 as its optional bit and 8388608 (2^23) as its required
                ' bit. SetFuelDataFieldRequirements sets only the optional one, which still
                ' triggers this prompt.
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_VEHICLECODE) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_VEHICLECODE) Then
                        TPRClientLog.Logit("About to request vehicle code for fuel card", False)
                        'Request the PED to return the vehicle code.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.VehicleCode, 0, 4, 0) Then
                            TPRClientLog.Logit("Failed getting vehicle code entry on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = "Failed getting vehicle code entered"
                            m_lErrorCode = ERRNO_SMGETDATA_VEHICLECODE
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting vehicle code on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            VehicleCode = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 65536L)
                            m_lDataFields = m_lDataFields And (Not 8388608L)
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_VEHICLECODELONGFORMAT) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    ' The long-format vehicle code uses the same till-entry setting and data type
                    ' as the short one. If both bits are set, both prompts run and this value
                    ' replaces VehicleCode.
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_VEHICLECODE) Then
                        TPRClientLog.Logit("About to request vehicle code for fuel card", False)
                        'Request the PED to return the vehicle code.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.VehicleCode, 0, 12, 0) Then
                            TPRClientLog.Logit("Failed getting vehicle code entry on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = "Failed getting vehicle code entered"
                            m_lErrorCode = ERRNO_SMGETDATA_VEHICLECODE
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting vehicle code on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            VehicleCode = objGetData.ReadData
                            ' Long-format fields have only a required bit, so only one bit is
                            ' cleared.
                            m_lDataFields = m_lDataFields And (Not 274877906944L)
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                ' Driver code uses 16384 as its optional bit and 16777216 (2^24) as its required
                ' bit. SetFuelDataFieldRequirements sets these from fuel-check bits 8192 and 4096.
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_DRIVERCODE) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_DRIVERCODE) Then
                        TPRClientLog.Logit("About to request driver code for fuel card", False)
                        'Request the PED to return the driver code.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.DriverCode, 0, 4, 0) Then
                            TPRClientLog.Logit("Failed getting driver code entry on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = "Failed getting vehicle code entered"
                            m_lErrorCode = 30308
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting driver code on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            DriverCode = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 16384L)
                            m_lDataFields = m_lDataFields And (Not 16777216L)
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_DRIVERCODELONGFORMAT) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    ' The long-format driver code shares the short one's till-entry setting. If
                    ' both bits are set, both prompts run and this value replaces DriverCode.
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_DRIVERCODE) Then
                        TPRClientLog.Logit("About to request driver code for fuel card", False)
                        'Request the PED to return the driver code.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.DriverCode, 0, 10, 0) Then
                            TPRClientLog.Logit("Failed getting driver code entry on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = "Failed getting vehicle code entered"
                            m_lErrorCode = 30308
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting driver code on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            DriverCode = objGetData.ReadData
                            ' 137438953472 is 2^37, the long driver code's only bit.
                            m_lDataFields = m_lDataFields And (Not 137438953472L)

                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                ' Client reference has only the required bit 8589934592 (2^33). On the server-side
                ' path this bit comes from fuel-check bit 32768.
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_CLIENTREFERENCE) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_CLIENTREFERENCE) Then
                        TPRClientLog.Logit("About to request Client reference on ped for fuel card", False)

                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.ClientReference, 6, 6, 0) Then
                            TPRClientLog.Logit("Failed getting Clientreference on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errCLIENTREFERENCEMANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_CLIENTREFERENCE
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting Clientreference on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strClientReference = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 8589934592L)
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                'CustomerId for PP byId
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_ADDITIONALINFO) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    ' Additional info has only the required bit 17179869184 (2^34). On the
                    ' server-side path this bit comes from fuel-check bit 65536.
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_ADDITIONALINFO) Then
                        TPRClientLog.Logit("About to request Additional Info on ped for fuel card", False)

                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.AdditionalInfo, 0, 18, 0) Then
                            TPRClientLog.Logit("Failed getting Addtional Info on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errADDITIONALINFOMANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_ADDITIONALINFO
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting Additional Info on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strAdditionalInfo = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 17179869184L)
                        End If
                    End If
                End If
            End If

            'UnEncryptedId for Petrol Plus byId
            If Not bGetDataFailure Then
                ' The unencrypted id's only bit is 33554432 (2^25). On a non-petrol card, that
                ' same bit is the required bit of reference text 3.
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_UNENCRYPTEDID) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_UNENCRYPTEDID) Then
                        TPRClientLog.Logit("About to request UnEncrypted Id on ped for fuel card", False)

                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.UnEncryptedID, 0, 10, 0) Then
                            TPRClientLog.Logit("Failed getting UnEncryptedId on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errUNENCRYPTEDIDMANDATORY)
                            m_lErrorCode = 30283
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting UnEncrypted Id on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strUnEncryptedId = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 33554432L)
                        End If
                    End If
                End If
            End If

            'Work Order for Petrol Plus byId
            If Not bGetDataFailure Then
                ' Work order's only bit is 68719476736 (2^36), so it is readable only in the Int64
                ' bitmap.
                If PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_WORKORDER) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_WORKORDER) Then
                        TPRClientLog.Logit("About to request Work Order on ped for fuel card", False)

                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.WorkOrder, 0, 10, 0) Then
                            TPRClientLog.Logit("Failed getting Work Order on ped for fuel card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errWORKORDERMANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_WORKORDER
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting Work Orde on ped for fuel card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strWorkOrder = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 68719476736L)
                        End If
                    End If
                End If
            End If

        Else

            ' Non-petrol cards are prompted in this order: expiry, start date, issue number, CV2,
            ' post code, address number.
            If DataFieldRequirement(PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_EXIPRYDATE) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                ' Non-petrol requirements come from DataFieldRequirement, whose bit meanings
                ' differ from the petrol ones above. Expiry is the exception and uses the same
                ' pair, 1 and 2.
                If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_EXPIRYDATE) Then
                    TPRClientLog.Logit("About to request expiry date entry on ped for credit/debit card", False)
                    'Request the PED to return the expiry date.
                    If objGetData.GetData(TPRClientGetDataFromPed.DataType.ExpiryDate, 4, 4, 0) Then
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errEXPIRYMANDATORY)
                        m_lErrorCode = ERRNO_SMGETDATA_EXIRYDATE
                        TPRClientLog.Logit("Failed getting expiry date entry on ped for credit/debit card", False)
                        bGetDataFailure = True
                    Else
                        m_lDataFields = m_lDataFields And (Not 1L)
                        m_lDataFields = m_lDataFields And (Not 2L)
                        TPRClientLog.Logit(TextUtils.Concatenate("Success getting expiry date entry on ped for credit/debit card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                        m_strExpiryDate = objGetData.ReadData
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                If DataFieldRequirement(PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_STARTDATE) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    ' Start date uses bits 4 and 8, the same pair as the petrol start date, which
                    ' the petrol branch never prompts for.
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_STARTDATE) Then
                        TPRClientLog.Logit("About to request start date entry on ped for credit/debit card", False)
                        'Request the PED to return the start date.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.StartDate, 4, 4, 0) Then
                            TPRClientLog.Logit("Failed getting start date entry on ped for credit/debit card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errSTARTDATEMANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_STARTDATE
                        Else
                            m_lDataFields = m_lDataFields And (Not 4L)
                            m_lDataFields = m_lDataFields And (Not 8L)
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting start date entry on ped for credit/debit card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strStartDate = objGetData.ReadData
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                If DataFieldRequirement(PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_ISSUENO) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    ' IssueNumberLength gives 1 or 2 from bits 64 and 128, or 0 when neither is
                    ' set. That one value is passed twice to GetData.
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_ISSUENUMBER) Then
                        TPRClientLog.Logit("About to request issue number entry on ped for credit/debit card", False)
                        'Request the PED to return the issue number.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.IssueNumber, Me.IssueNumberLength, Me.IssueNumberLength, 0) Then
                            TPRClientLog.Logit("Failed getting issue number entry on ped for credit/debit card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errISSUENUMBERMANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_ISSUENUMBER
                        Else
                            m_lDataFields = m_lDataFields And (Not 16L)
                            m_lDataFields = m_lDataFields And (Not 32L)
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting issue number entry on ped for credit/debit card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strIssueNo = objGetData.ReadData
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                If DataFieldRequirement(PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_CV2) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    ' CV2 is asked for on the PED even when it is set for till entry, if
                    ' cardholder TLV data or PED authentication data is present.
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_CV2) _
                        Or _session.GetCardHolderTlvData().Length > 0 Or _session.GetPedAuthenticationData().Length > 0 Then

                        TPRClientLog.Logit("About to request cv2 number entry on ped for credit/debit card", False)

                        ' CV2NumberLength supplies this bound. It is 0 when none of bits 1024 to
                        ' 8192 is set.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.Cv2, 0, CV2NumberLength(), 0) Then
                            TPRClientLog.Logit("Failed getting cv2 number entry on ped for credit/debit card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errCV2MANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_CV2
                        Else
                            ' Clearing 256 and 512 leaves the CV2 length bits 1024 to 8192 set, so
                            ' CV2NumberLength answers the same after the prompt.
                            m_lDataFields = m_lDataFields And (Not 256L)
                            m_lDataFields = m_lDataFields And (Not 512L)
                            ' Only the length of the CV2 is logged, never its value.
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting cv2 entry on ped for credit/debit card. Length of value entered=", CStr(objGetData.ReadData.Length), "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strCv2 = objGetData.ReadData
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                ' Post code uses bits 16384 and 32768. On a petrol card those bits mean the
                ' driver-code optional bit and the international-card bit.
                If DataFieldRequirement(PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_POSTCODE) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_POSTCODE) Then
                        TPRClientLog.Logit("About to request post code entry on ped for credit/debit card", False)
                        'Request the PED to return the post code.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.PostCode, 0, 7, 0) Then
                            TPRClientLog.Logit("Failed getting post code entry on ped for credit/debit card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errPOSTCODEMANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_POSTCODE
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting post code entry on ped for credit/debit card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strPostCode = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 16384L)
                            m_lDataFields = m_lDataFields And (Not 32768L)
                        End If
                    End If
                End If
            End If

            If Not bGetDataFailure Then
                ' Address number uses bits 65536 and 131072. On a petrol card those bits mean the
                ' vehicle-code optional bit and the card-identity bit.
                If DataFieldRequirement(PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_ADDRESSNUMBER) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED Then
                    If Not _session.Parameters.IsDataEntryOnTill(PRClientParms.GETDATA_ENTRYPLACE.PROMPTONTILL_ADDRESSDIGITS) Then
                        TPRClientLog.Logit("About to request address number entry on ped for credit/debit card", False)
                        'Request the PED to return the address number.
                        If objGetData.GetData(TPRClientGetDataFromPed.DataType.AddressDigits, 0, 6, 0) Then
                            TPRClientLog.Logit("Failed getting address number entry on ped for credit/debit card", False)
                            bGetDataFailure = True
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.errADDRESSDIGITSMANDATORY)
                            m_lErrorCode = ERRNO_SMGETDATA_ADDRESSDIGITS
                        Else
                            TPRClientLog.Logit(TextUtils.Concatenate("Success getting address digit entry on ped for credit/debit card. Entered value=", objGetData.ReadData, "", "", "", "", "", "", "", "", "", "", "", "", ""), False)
                            m_strAddressDigits = objGetData.ReadData
                            m_lDataFields = m_lDataFields And (Not 65536L)
                            m_lDataFields = m_lDataFields And (Not 131072L)
                        End If
                    End If
                End If
            End If
        End If

        ' The result depends only on the failure flag. If no field needs a prompt, or every needed
        ' field is set for till entry, the method succeeds without touching the PED.
        If bGetDataFailure Then
            GetDataEntryOnPed = FUNC_FAILURE
        Else
            GetDataEntryOnPed = FUNC_SUCCESS
        End If
    End Function

    ''' <summary>
    ''' Builds the CSV request: 9 fields (ids 0 to 8) from protocol 13 onward, 5 fields (ids 0 to 4)
    ''' before that. ReDim takes the highest index, so astrFields(8) has 9 slots. An unlisted
    ''' transaction mode is sent as mail order and an unlisted data entry as keyed. An unlisted card
    ''' class, including gift card, is sent as the empty single-purpose letter.
    ''' </summary>
    Private Function BuildPayload(lTransactionMode As PRCARDENQUIRY_TRANSACTIONMODE, strCardNumber As String, strTrackData As String, lCardClass As PRCARDENQUIRY_CARDCLASS, lDataEntryType As PRCARDENQUIRY_DATAENTRY, ByRef strPacket As String) As Integer
        ' iFieldCount is given to BuildPacket separately from the array. It must agree with the
        ' ReDim bound chosen below, and both come from the same protocol test.
        Dim clsCSV As CSVRecord, astrFields() As String, iReturnCode As Integer, iFieldCount As Integer = 0

        Try
            iReturnCode = FUNC_FAILURE
            clsCSV = New CSVRecord
            ' Cleared first, so an exception before BuildPacket leaves the caller with an empty
            ' payload rather than a previous one.
            strPacket = ""

            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                ReDim astrFields(REQPKT_FLDID_PEDPTID)
                iFieldCount = CardEnquiryRequestCount.FieldCount_v46
            Else
                ReDim astrFields(REQPKT_FLDID_CARDCLASS)
                iFieldCount = CardEnquiryRequestCount.FieldCount_v36
            End If

            ' For example, customer present with a keyed card gives field 0 = P and field 1 = K.
            Select Case lTransactionMode
                Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CUSTOMERPRESENT
                    astrFields(REQPKT_FLDID_CRPRESENT) = TM_CUSTOMERPRESENT
                Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_ECOMMERCE
                    astrFields(REQPKT_FLDID_CRPRESENT) = TM_ECOMMERCE
                Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CONTINUOUSORDER
                    astrFields(REQPKT_FLDID_CRPRESENT) = TM_CONTINUOUSORDER
                Case Else
                    astrFields(REQPKT_FLDID_CRPRESENT) = TM_MAILORDER
            End Select

            ' KEYED itself has no case and reaches K through the Case Else, just as any unlisted
            ' value does.
            Select Case lDataEntryType
                Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_DIPPED
                    astrFields(REQPKT_FLDID_DATAENTRY) = DE_DIPPED
                Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_SWIPED
                    astrFields(REQPKT_FLDID_DATAENTRY) = DE_SWIPED
                Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_TAPPED
                    astrFields(REQPKT_FLDID_DATAENTRY) = DE_TAPPED
                Case Else
                    astrFields(REQPKT_FLDID_DATAENTRY) = DE_KEYED
            End Select
            ' The values passed in are copied as given. When OfflineCardEnquiry calls this only to
            ' build a log line, it passes the obscured card number and track instead.
            astrFields(REQPKT_FLDID_CARDNO) = strCardNumber
            astrFields(REQPKT_FLDID_TRACKDATA) = strTrackData

            Select Case lCardClass
                Case PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_CREDIT
                    astrFields(REQPKT_FLDID_CARDCLASS) = CC_CREDIT
                Case PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_DEBIT
                    astrFields(REQPKT_FLDID_CARDCLASS) = CC_DEBIT
                Case PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_ATM
                    astrFields(REQPKT_FLDID_CARDCLASS) = CC_ATM
                Case PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_LOYALTY
                    astrFields(REQPKT_FLDID_CARDCLASS) = CC_LOYALTY
                Case PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL
                    astrFields(REQPKT_FLDID_CARDCLASS) = CC_PETROL
                Case PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_TOPUP
                    astrFields(REQPKT_FLDID_CARDCLASS) = CC_TOPUP
                Case Else
                    astrFields(REQPKT_FLDID_CARDCLASS) = CC_SINGLEPURPOSE
            End Select

            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                ' From v4_6 onward, cardholder TLV, serial number and PTID are always sent. Only
                ' the PED authentication data depends on the top-up flag.
                astrFields(REQPKT_FLDID_CARDHOLDERTLV) = _session.GetCardHolderTlvData()
                If Not _isTopupFinalSale Then
                    ' For a top-up completion this slot is never assigned, so it is still Nothing
                    ' when the array reaches BuildPacket.
                    astrFields(REQPKT_FLDID_PEDAUTHDATA) = _session.GetPedAuthenticationData()
                End If
                astrFields(REQPKT_FLDID_PESERIALNUMBER) = _session.GetpedSerialNumber()
                astrFields(REQPKT_FLDID_PEDPTID) = _session.GetpedPtid()
                ' When PED authentication data is present, the card number and track are blanked,
                ' so the request carries the card only through that data. A top-up completion
                ' keeps them and sends no PED authentication data.
                If Not _isTopupFinalSale Then
                    If (_session.GetPedAuthenticationData().Length > 0) Then
                        astrFields(REQPKT_FLDID_CARDNO) = ""
                        astrFields(REQPKT_FLDID_TRACKDATA) = ""
                    End If
                End If
            End If


            If clsCSV.BuildPacket(astrFields, iFieldCount, strPacket) = FUNC_SUCCESS Then
                iReturnCode = FUNC_SUCCESS
            Else
                m_strErrorMessage = "Error building card enquiry payload packet"

                m_lErrorCode = ERRNO_PRCARDENQUIRY_BUILDPAYLOAD
            End If

        Catch ex As Exception
            ' An exception here is reported as a trapped error, and CardEnquiry then skips the
            ' send.
            m_strErrorMessage = "PRClientCardEnquiry.BuildPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            iReturnCode = FUNC_FAILURE
        End Try

        BuildPayload = iReturnCode
    End Function

    ''' <summary>
    ''' The expected field count follows the protocol: 27 from 68 onward, 26 from 27 onward,
    ''' otherwise 21. Fewer fields fail with 30027, while extra fields are accepted and ignored. The
    ''' fuel fields 21 to 23 are read only from protocol 27 onward and field 26 only from 68 onward,
    ''' so reads stay within the count checked here.
    ''' </summary>
    Private Function BreakOutPayload(strPacket As String) As Integer
        ' astrFields starts with one slot and is handed to BreakOutFields together with
        ' iNoOfFields, which receives the field count. iNoOfFields is a Short and is compared
        ' against the Integer expectation below.
        Dim clsCSV As CSVRecord, astrFields(0) As String, iReturnCode As Integer, iNoOfFields As Short
        Dim iNoOfFieldsExpected As Integer = 0

        Try
            iReturnCode = FUNC_FAILURE

            ' For example, on v6_0 a 25-field reply fails the count check. A 27-field reply
            ' passes, but id 26 stays unread because the registration read needs v10_1.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v10_1 Then
                iNoOfFieldsExpected = CardEnquiryResponseCount.FieldCount_v101
            ElseIf Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0 Then
                iNoOfFieldsExpected = CardEnquiryResponseCount.FieldCount_v60
            Else
                iNoOfFieldsExpected = CardEnquiryResponseCount.FieldCount_v36
            End If

            clsCSV = New CSVRecord
            If clsCSV.BreakOutFields(astrFields, iNoOfFields, strPacket) <> FUNC_SUCCESS Then
                m_strErrorMessage = "Error breaking out card enquiry response payload packet"

                m_lErrorCode = CInt("Error breaking out card enquiry response payload packet")
            Else
                If iNoOfFields < iNoOfFieldsExpected Then
                    m_strErrorMessage = "Invalid number of fields in card enquiry response payload packet"
                    m_lErrorCode = ERRNO_PRCARDENQUIRY_INVALIDNOFIELDS
                Else
                    ' These two bitmaps drive IsTransactionTypeAllowed and the requirement
                    ' queries. On the server-side fuel path, m_lDataFields is rebuilt further
                    ' down.
                    m_lAllowedTransactions = TextUtils.ConvertToInt(astrFields(RSPPKT_FLDID_ALLOWEDTRANS))
                    m_lDataFields = TextUtils.ConvertToInt(astrFields(RSPPKT_FLDID_DATAFIELDS))
                    m_strCardNumber = astrFields(RSPPKT_FLDID_CARDNO)
                    m_strExpiryDate = astrFields(RSPPKT_FLDID_EXPDATE)
                    m_strStartDate = astrFields(RSPPKT_FLDID_STARTDATE)

                    ' An empty or unknown class letter becomes single purpose, matching what
                    ' BuildPayload sends for classes it has no letter for.
                    Select Case astrFields(RSPPKT_FLDID_CARDCLASS)
                        Case CC_CREDIT
                            m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_CREDIT
                        Case CC_DEBIT
                            m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_DEBIT
                        Case CC_ATM
                            m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_ATM
                        Case CC_PETROL
                            m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL
                        Case CC_LOYALTY
                            m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_LOYALTY
                        Case CC_GIFTCARD
                            m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_GIFTCARD
                        Case CC_TOPUP
                            m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_TOPUP
                        Case Else
                            m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_SINGLEPURPOSE

                    End Select

                    m_strIssueNo = astrFields(RSPPKT_FLDID_ISSUENO)
                    m_strSchemeName = astrFields(RSPPKT_FLDID_CARDSCHEME)
                    m_strCardHolderName = astrFields(RSPPKT_FLDID_CRNAME)
                    m_strCurrencies = astrFields(RSPPKT_FLDID_CURRENCY)
                    m_strDCCCurrencies = astrFields(RSPPKT_FLDID_DCCCURRENCY)

                    m_lLastTransactionRefNo = TextUtils.ConvertToInt(astrFields(RSPPKT_FLDID_LASTTRANSREF))
                    m_strLastTransactionDate = astrFields(RSPPKT_FLDID_LASTTRANSDATE)
                    m_strLastTransactionTime = astrFields(RSPPKT_FLDID_LASTTRANSTIME)

                    Select Case astrFields(RSPPKT_FLDID_LASTTRANSRSPCODE)
                        Case LTR_AUTHORISED
                            m_lLastTransactionResponse = PRCARDENQUIRY_LASTTRANSACTIONRESPONSE.PRCARDENQUIRY_LTR_AUTHORISED
                        Case LTR_REFERRED
                            m_lLastTransactionResponse = PRCARDENQUIRY_LASTTRANSACTIONRESPONSE.PRCARDENQUIRY_LTR_REFERRED
                        Case LTR_DECLINED
                            m_lLastTransactionResponse = PRCARDENQUIRY_LASTTRANSACTIONRESPONSE.PRCARDENQUIRY_LTR_DECLINED
                        Case Else
                            m_lLastTransactionResponse = PRCARDENQUIRY_LASTTRANSACTIONRESPONSE.PRCARDENQUIRY_LTR_NONE

                    End Select

                    m_strLastDateOfCardUse = astrFields(RSPPKT_FLDID_LASTDATEOFCARDUSE)

                    'Set the data entry type (previously as returned in the card enquiry response packet, now as returned by PED card enquiry)
                    Select Case astrFields(RSPPKT_FLDID_DATAENTRY)
                        ' Unlike the request side, an unknown or empty entry letter here becomes
                        ' DIPPED, not KEYED. D itself also reaches DIPPED, through the Case Else.
                        Case DE_KEYED
                            m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED
                        Case DE_SWIPED
                            m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_SWIPED
                        Case DE_TAPPED
                            m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_TAPPED
                        Case Else
                            m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_DIPPED
                    End Select


                    m_strEmvApplicationIdentifier = astrFields(RSPPKT_FLDID_EMVAPPID)
                    m_strEmvApplicationLabel = astrFields(RSPPKT_FLDID_EMVAPPNAME)
                    m_strEmvPreferredApplicationLabel = astrFields(RSPPKT_FLDID_EMVPREFERAPPNAME)
                    ' The track is taken from response field 17. The caller's track is not kept
                    ' anywhere in this object.
                    m_strTrackData = astrFields(RSPPKT_FLDID_TRACKDATA)

                    'Get the data entry type of the fuel requirements
                    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0 _
                        And m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL _
                        And _session.Parameters.bServerSideFuelProcessingEnabled = True Then

                        ' With server-side fuel processing, chip and contactless cards get their
                        ' requirements from local chip checks. Swiped and keyed cards take them
                        ' from the response, and SetFuelDataFieldRequirements replaces the
                        ' m_lDataFields read from field 1 above.
                        If m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_DIPPED Or m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_TAPPED Then
                            ' Chip and contactless cards are checked using the scheme name just
                            ' read from field 7 and the data fields read from field 1.
                            iReturnCode = HandleChipFuelEnquiry()
                        Else
                            ' Field 1 is read again as the source of the expiry and start-date
                            ' bits, and field 21 supplies the fuel-check bitmap. For example,
                            ' field 1 = 4 and field 21 = 2 give 8 + 128 = 136: start date and
                            ' odometer required.
                            SetFuelDataFieldRequirements(TextUtils.ConvertToInt(astrFields(RSPPKT_FLDID_DATAFIELDS)), TextUtils.ConvertToInt(astrFields(RSPPKT_FLDID_FUELCHECKS)))
                            m_strFuelAllowedProducts = astrFields(RSPPKT_FLDID_FUELALLOWEDPRODUCTS)
                            ' CardEnquiry cleared this list before sending, so the session holds
                            ' products only when this branch runs.
                            _session.SetServerFuelProducts(m_strFuelAllowedProducts)

                            ' So that we check the Account Code if we have to and this is a swiped card.
                            If (TextUtils.ConvertToInt(astrFields(RSPPKT_FLDID_FUELCHECKS)) And 128) <> 0 Then
                                ' Field 23 carries the account code for this check, which runs
                                ' only when fuel-check bit 128 is set.
                                iReturnCode = DoLocalAccountCheck(TextUtils.ConvertToInt(astrFields(RSPPKT_FLDID_FUELLAC)))
                            End If
                        End If
                    End If

                    ' The registration comes in the response only from protocol 68 onward and only
                    ' for swiped cards.
                    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v10_1 _
                      AndAlso m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_SWIPED Then

                        m_strRegistration = astrFields(RSPPKT_FLDID_REGNUMBER)
                    End If

                    iReturnCode = FUNC_SUCCESS
                End If
            End If
        Catch ex As Exception
            m_strErrorMessage = "PRClientCardEnquiry.BreakOutPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            iReturnCode = FUNC_FAILURE
        End Try

        BreakOutPayload = iReturnCode
    End Function

    ''' <summary>
    ''' Runs chip and contactless fuel checks for server-side processing. Card properties are ORed
    ''' in, not reset, so bits set earlier on this instance remain.
    ''' </summary>
    Private Function HandleChipFuelEnquiry() As Integer
        Dim iReturnCode As Integer = FUNC_FAILURE

        ' Each call builds its own TPrFuelcardChecks tied to the current session, so no check
        ' state carries between enquiries.
        Dim fuel_chk As New TPrFuelcardChecks(_session)
        Dim bBunkerCard As Boolean = False
        Dim bInternationalCard As Boolean = False
        fuel_chk.strCardSchemeName = m_strSchemeName
        If fuel_chk.ProcessFuelCardEnquiryStage(Nothing, m_lDataFields, bBunkerCard, bInternationalCard, True) <> FUNC_SUCCESS Then
            m_strErrorMessage = fuel_chk.strErrorMessage
            m_lErrorCode = fuel_chk.lErrorCode
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        Else
            ' The registration from the checks replaces any held value, even when it is empty. An
            ' empty value lets the PED prompt ask for it later.
            m_strRegistration = fuel_chk.strRegistration
            If bBunkerCard = True Then m_lCardProperties = m_lCardProperties Or CP_BM_BUNKERCARD
            If fuel_chk.bPrintBunkerTotal = True Then m_lCardProperties = m_lCardProperties Or CP_BM_PRINTBUNKERTOTAL

            iReturnCode = FUNC_SUCCESS
        End If

        Return iReturnCode
    End Function

    ''' <summary>
    ''' Turns the server's data-field and fuel-check bitmaps into the petrol layout that
    ''' PetrolDataFieldRequirement and CardProperty read. Both targets are reset first, so nothing
    ''' from an earlier lookup survives. For example, data fields 1 with fuel checks 3 give
    ''' m_lDataFields = 2 + 32 + 128 = 162 (expiry, registration and odometer required) and no card
    ''' properties.
    ''' </summary>
    Private Sub SetFuelDataFieldRequirements(lDataFieldsBitmap As Integer, lFuelCheckBitmap As Integer)
        m_lDataFields = 0
        m_lCardProperties = 0

        ' Expiry and start date become required whether the server marked them optional or
        ' required.
        If ((lDataFieldsBitmap And 2) Or (lDataFieldsBitmap And 1)) Then m_lDataFields = m_lDataFields Or 2L
        ' Start date follows the same rule: server bit 4 or 8 both become required bit 8.
        If ((lDataFieldsBitmap And 8) Or (lDataFieldsBitmap And 4)) Then m_lDataFields = m_lDataFields Or 8L
        ' Fuel-check bit 1 sets registration required (32), so the registration prompt runs unless
        ' a registration is already held.
        If (lFuelCheckBitmap And 1) Then m_lDataFields = m_lDataFields Or 32L
        ' Fuel-check bit 2 sets odometer required (128).
        If (lFuelCheckBitmap And 2) Then m_lDataFields = m_lDataFields Or 128L
        ' Fuel-check bit 4 sets card identity required (131072).
        If (lFuelCheckBitmap And 4) Then m_lDataFields = m_lDataFields Or 131072L
        ' Fuel-check bit 256 sets the international-card bit (32768), which has no optional
        ' counterpart.
        If (lFuelCheckBitmap And 256) Then m_lDataFields = m_lDataFields Or 32768L
        ' Fuel-check bits 2048, 8192 and 4096 map to vehicle code optional (65536), driver code
        ' optional (16384) and driver code required (16777216). For example, 2048 + 8192 = 10240
        ' gives 65536 + 16384 = 81920, and both prompts run.
        If (lFuelCheckBitmap And 2048) Then m_lDataFields = m_lDataFields Or 65536L
        If (lFuelCheckBitmap And 8192) Then m_lDataFields = m_lDataFields Or 16384L
        If (lFuelCheckBitmap And 4096) Then m_lDataFields = m_lDataFields Or 16777216L
        ' The targets from here on lie above bit 31, so they need Int64 literals.
        If (lFuelCheckBitmap And 32768) Then m_lDataFields = m_lDataFields Or 8589934592L

        ' Fuel-check bits 8, 64 and 131072 are card properties, not data fields. They map to the
        ' CP_BM_ bits that CardProperty reads.
        If (lFuelCheckBitmap And 8) Then m_lCardProperties = m_lCardProperties Or CP_BM_BUNKERCARD
        If (lFuelCheckBitmap And 64) Then m_lCardProperties = m_lCardProperties Or CP_BM_PRINTBUNKERTOTAL

        ' Fuel-check bit 65536 sets additional info (2^34), that field's only bit.
        If (lFuelCheckBitmap And 65536) Then m_lDataFields = m_lDataFields Or 17179869184L

        ' Fuel-check bit 131072 becomes delivery note (8), which CardProperty then reports.
        If (lFuelCheckBitmap And 131072) Then m_lCardProperties = m_lCardProperties Or CP_BM_DELIVERYNOTE

    End Sub

    ''' <summary>
    ''' The enum values are ordinals, not bit values, so each one is mapped to its own bit in
    ''' m_lAllowedTransactions; for example PAYMENT (9) tests 65536. Unlisted values and errors give
    ''' False.
    ''' </summary>
    Public Function IsTransactionTypeAllowed(lTransactionType As PRCARDENQUIRY_ALLOWEDTRANSACTIONS) As Boolean
        Try

            Select Case lTransactionType
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_SALE
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 1) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_SALEWCASH
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 2) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_CASHADV
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 4) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_PREAUTHSALE
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 8) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_FINALSALE
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 16) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_REFUND
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 32) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_PREAUTHREFUND
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 64) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_FINALREFUND
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 128) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_CHEQUEAUTH
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 256) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_PAYMENT
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 65536) <> 0)
                ' The bit order does not follow the ordinal order. PREAUTHSALEPARTIAL (10) tests
                ' 2^28, FINALSALEADVISE (11) tests 2^29, ACCOUNTVERIFCIATION (12) tests 2^18 and
                ' BALANCEENQUIRY (13) tests 2^20.
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_PREAUTHSALEPARTIAL
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 268435456) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_ACCOUNTVERIFCIATION
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 262144) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_BALANCEENQUIRY
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 1048576) <> 0)
                Case PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_AT_FINALSALEADVISE
                    IsTransactionTypeAllowed = ((m_lAllowedTransactions And 536870912) <> 0)
                ' Ordinals 14 to 19 have no case and always read False. Aliases such as
                ' TRANS_PURCHASE share their target's value and so take that target's case.
                Case Else
                    IsTransactionTypeAllowed = False
            End Select
        Catch ex As Exception
            IsTransactionTypeAllowed = False
        End Try
    End Function

    ''' <summary>
    ''' Each field has an optional bit and a required bit in m_lDataFields. The optional bit is
    ''' tested first, so a field with both bits set reads as optional. For expiry date,
    ''' m_lDataFields = 3 gives optional, 2 gives required and 0 gives not required. An unlisted
    ''' field, or any error, reads as not required, which means no prompt.
    ''' </summary>
    Public Function DataFieldRequirement(lDataField As PRCARDENQUIRY_DATAFIELDS) As PRCARDENQUIRY_REQUIREMENTTYPE
        Try

            Select Case lDataField
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_EXIPRYDATE
                    ' The And result is an Int64 used directly as a condition. Any nonzero value
                    ' counts as True, so each test only asks whether that bit is set.
                    If (m_lDataFields And 1) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 2) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_STARTDATE
                    If (m_lDataFields And 4) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 8) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_ISSUENO
                    If (m_lDataFields And 16) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 32) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_CV2
                    ' The CV2 length bits 1024 to 8192 follow this pair and are read by
                    ' CV2NumberLength, not here.
                    If (m_lDataFields And 256) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 512) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_POSTCODE
                    If (m_lDataFields And 16384) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 32768) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_ADDRESSNUMBER
                    If (m_lDataFields And 65536) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 131072) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_REFERENCETEXT1
                    ' Reference text 1 uses 262144 (2^18) and 524288 (2^19).
                    If (m_lDataFields And 262144) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 524288) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_REFERENCETEXT2
                    ' Text 2 uses 2^21 and 2^22, and its numeric flag 8388608 (2^23) follows
                    ' directly.
                    If (m_lDataFields And 2097152) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 4194304) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_REFERENCETEXT3
                    ' Text 3 uses 2^24 and 2^25, with its numeric flag at 2^26.
                    If (m_lDataFields And 16777216) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 33554432) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DF_REFERENCETEXT4
                    ' Text 4 uses 2^27 and 2^28, with its numeric flag at 2^29.
                    If (m_lDataFields And 134217728) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 268435456) Then
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If
                Case Else
                    ' Values 10 to 14 reach this branch and read as not required.
                    DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
            End Select

        Catch ex As Exception
            DataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
        End Try
    End Function

    ''' <summary>
    ''' Reads the same m_lDataFields as DataFieldRequirement, but with petrol meanings, so one bit
    ''' stands for different fields depending on card class. Bits 16/32 mean registration here but
    ''' issue number there, 16384 means driver code here but post code there, and 65536 means
    ''' vehicle code here but address number there. Use this method only for petrol cards, as
    ''' GetDataEntryOnPed does. From client reference onward, fields have only a required bit.
    ''' </summary>
    Public Function PetrolDataFieldRequirement(lDataField As PRCARDENQUIRY_PETROLDATAFIELDS) As PRCARDENQUIRY_REQUIREMENTTYPE
        Try

            Select Case lDataField

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_EXIPRYDATE
                    If (m_lDataFields And 1) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 2) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_STARTDATE
                    If (m_lDataFields And 4) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 8) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_REGNUMBER
                    If (m_lDataFields And 16) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 32) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_ODOMETERREADING
                    If (m_lDataFields And 64) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 128) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_PINENTRYBYTILL
                    ' PIN entry by till uses 1024 and 2048, the same bits CV2NumberLength reads as
                    ' lengths 3 and 4 on a non-petrol card.
                    If (m_lDataFields And 1024) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 2048) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_PRODUCTVALIDATION
                    ' Product validation uses 2^28 and 2^29.
                    If (m_lDataFields And 268435456) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 536870912) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_PRODUCTRESTRICTION
                    ' Product restriction uses 4096 and 8192.
                    If (m_lDataFields And 4096) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 8192) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_INTERNATIONALCARD
                    ' International card has only a required bit, 32768, which
                    ' SetFuelDataFieldRequirements sets from fuel-check bit 256.
                    If (m_lDataFields And 32768) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_CARDIDENTITY
                    ' Card identity has only a required bit, 131072, which is set from fuel-check
                    ' bit 4.
                    If (m_lDataFields And 131072) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_CARDIDENTITYENTRY
                    ' Card identity entry uses 2^18 and 2^19, the same bits as non-petrol
                    ' reference text 1.
                    If (m_lDataFields And 262144) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 524288) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                    '// Petrol Plus customer field 1
                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_REFERENCETEXT1
                    ' Petrol reference text 1 uses 2^20 and 2^21. ReferenceText1Numeric reads its
                    ' numeric flag from 2^22.
                    If (m_lDataFields And 1048576) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 2097152) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_HOURSENGINERUN
                    ' Hours engine run uses 2^26 and 2^27. No PED prompt in this class asks for
                    ' it.
                    If (m_lDataFields And 67108864) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 134217728) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_SUPPLEMENTARYID
                    ' 4294967296 is above the Integer range, so the compiler types that literal as
                    ' Long, and the test can reach bit 32.
                    If (m_lDataFields And 1073741824) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 4294967296) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_VEHICLECODE
                    If (m_lDataFields And 65536) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 8388608) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_DRIVERCODE
                    If (m_lDataFields And 16384) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And 16777216) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                '// Customer Reference
                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_CLIENTREFERENCE
                    If (m_lDataFields And 8589934592) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        '// Customer Reference not Required
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                    '// CustomerId for PetrolPlus byId
                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_ADDITIONALINFO
                    If (m_lDataFields And 17179869184) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                    '// UnEncryptedId for PetrolPlus byId
                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_UNENCRYPTEDID
                    If (m_lDataFields And 33554432) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                    '// Work Order for PetrolPlus byId
                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_WORKORDER
                    If (m_lDataFields And 68719476736) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_VEHICLECODELONGFORMAT
                    If (m_lDataFields And 274877906944) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED

                    End If

                Case PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_DRIVERCODELONGFORMAT
                    If (m_lDataFields And 137438953472) Then
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_REQUIRED
                    Else
                        PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
                    End If

                ' PDF_REFERENCETEXT2 (11) and the values 22 to 29 have no case here, so they read
                ' as not required.
                Case Else
                    PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
            End Select

        Catch ex As Exception
            PetrolDataFieldRequirement = PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED
        End Try
    End Function

    ''' <summary>
    ''' Bit 64 is tested before bit 128. For petrol cards these bits mean the odometer requirement;
    ''' GetDataEntryOnPed calls this method only on the non-petrol path.
    ''' </summary>
    Public Function IssueNumberLength() As Integer
        ' For example, m_lDataFields = 32 + 128 = 160 means issue number required with length 2.
        IssueNumberLength = 0
        If (m_lDataFields And 64) Then
            IssueNumberLength = 1
        ElseIf (m_lDataFields And 128) Then
            IssueNumberLength = 2
        End If
    End Function

    ''' <summary>
    ''' The lowest set bit wins: 1024 gives 3, 2048 gives 4, 4096 gives 5, 8192 gives 6, and no bit
    ''' gives 0. For example, 512 + 2048 means CV2 is required with a bound of 4.
    ''' </summary>
    Public Function CV2NumberLength() As Integer
        ' A result of 0 is passed on to GetData unchanged.
        CV2NumberLength = 0
        If (m_lDataFields And 1024) Then
            CV2NumberLength = 3
        ElseIf (m_lDataFields And 2048) Then
            CV2NumberLength = 4
        ElseIf (m_lDataFields And 4096) Then
            CV2NumberLength = 5
        ElseIf (m_lDataFields And 8192) Then
            CV2NumberLength = 6
        End If
    End Function

    ''' <summary>
    ''' For non-petrol cards, each reference text has three consecutive bits: optional, required,
    ''' then numeric. For text 1 these are 262144, 524288 and 1048576. Petrol cards read the numeric
    ''' flag for text 1 from 4194304.
    ''' </summary>
    Public Function ReferenceText1Numeric() As Boolean
        ' lCardClass returns m_lCardClass, so the bit layout used here follows the class of the
        ' last enquiry.
        If lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL Then
            '// Petrol Plus
            ReferenceText1Numeric = ((m_lDataFields And 4194304L) <> 0)
        Else
            ReferenceText1Numeric = ((m_lDataFields And 1048576L) <> 0)
        End If
    End Function

    Public Function ReferenceText3Numeric() As Boolean
        If lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL Then
            ' Nothing assigned to a Boolean is False, so petrol cards always read False here. The
            ' same holds for texts 2 and 4.
            ReferenceText3Numeric = Nothing
        Else
            ' 67108864 is 2^26.
            ReferenceText3Numeric = ((m_lDataFields And 67108864L) <> 0)
        End If
    End Function

    Public Function ReferenceText4Numeric() As Boolean
        If lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL Then
            ReferenceText4Numeric = Nothing
        Else
            ' 536870912 is 2^29.
            ReferenceText4Numeric = ((m_lDataFields And 536870912L) <> 0)
        End If
    End Function

    Public Function ReferenceText2Numeric() As Boolean
        If lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL Then
            ReferenceText2Numeric = Nothing
        Else
            ' 8388608 is 2^23.
            ReferenceText2Numeric = ((m_lDataFields And 8388608L) <> 0)
        End If
    End Function

    ''' <summary>
    ''' Answers from local rules instead of the router. CardEnquiry calls it when the session is
    ''' offline, and also as a local pre-check while online; the request type passed to
    ''' ProcessRequest tells them apart. objTransInfo receives the clear card number and track
    ''' before they are obscured for logging. Strings are immutable, so obscuring the local variable
    ''' does not change objTransInfo.
    ''' </summary>
    Private Function OfflineCardEnquiry(lTransactionMode As PRCARDENQUIRY_TRANSACTIONMODE, strCardNumber As String, strTrackData As String, lDataEntryType As PRCARDENQUIRY_DATAENTRY, lCardClass As PRCARDENQUIRY_CARDCLASS) As Integer

        Dim iReturnCode As Integer, objTransInfo As PRClientTransInfo, strPacket As String = ""
        ' astrFields(20) has 21 slots, ids 0 to 20.
        Dim clsCSV As CSVRecord, astrFields(20) As String, objObscure As TObscureTrackData, objExtraPacketData As TPRExtraPacketData
        Dim objOfflineTrans As TPROfflineTransaction, strObscuredTrack As String = "", strLogCardNumber As String = ""

        Try
            iReturnCode = FUNC_FAILURE
            ' A new PRClientTransInfo per call, so nothing from a previous enquiry reaches
            ' ProcessRequest.
            objTransInfo = New PRClientTransInfo
            objObscure = New TObscureTrackData

            objTransInfo.strPan = strCardNumber
            objTransInfo.strTrack2Data = strTrackData
            objTransInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PRDECIDE

            ' Continuous order maps to CAUTHORITY and ecommerce to ELECTRONIC. Any unlisted mode
            ' becomes mail order, as in BuildPayload.
            Select Case lTransactionMode
                Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CONTINUOUSORDER
                    objTransInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CAUTHORITY
                Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_CUSTOMERPRESENT
                    objTransInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT
                Case PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TM_ECOMMERCE
                    objTransInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_ELECTRONIC
                Case Else
                    objTransInfo.lTransactionMode = PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
            End Select

            Select Case lDataEntryType
                Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_DIPPED
                    objTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_SWIPED
                    objTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                Case PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_TAPPED
                    objTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                Case Else
                    objTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
            End Select

            objOfflineTrans = New TPROfflineTransaction(_session)
            objExtraPacketData = New TPRExtraPacketData

            ' From here on, strTrackData holds only the obscured track, and that is what the
            ' request log receives.
            objObscure.ObscureTrackData(strTrackData, strTrackData)

            ' An empty card number stays empty instead of being passed to the obscurer.
            If Len(strCardNumber) > 0 Then strLogCardNumber = ObscureData.ObscureCardNumber(strCardNumber)
            ' The request packet is built only to be logged, using the obscured card number and
            ' track, and it is never sent. BuildPayload may also blank both values when PED
            ' authentication data is present.
            If BuildPayload(lTransactionMode, strLogCardNumber, strTrackData, lCardClass, lDataEntryType, strPacket) = FUNC_SUCCESS Then
                TPRClientLog.Logit("[OFFLINE CARD ENQUIRY REQ : " & strPacket & "]", False)
            End If

            ' TRANS_RT_CARDENQUIRY is used when the session is offline, and
            ' TRANS_RT_OFFLINECARDENQUIRY for the online pre-check.
            iReturnCode = objOfflineTrans.ProcessRequest(IIf(_session.InOfflineMode, TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_CARDENQUIRY, TPROfflineTransaction.TRANSACTION_REQUESTTYPE.TRANS_RT_OFFLINECARDENQUIRY), objTransInfo, objExtraPacketData)

            ' A result other than 0 or 1 matches neither branch. No result or error fields are
            ' set, and the value goes back to CardEnquiry unchanged.
            If iReturnCode = FUNC_FAILURE Then
                m_strErrorMessage = objOfflineTrans.strErrorMessage
                m_lErrorCode = objOfflineTrans.lErrorCode
            ElseIf iReturnCode = FUNC_SUCCESS Then
                ' With E2EE set to hide the PAN offline and offline transactions not stored on the
                ' PED, the clear card number and track are kept in the session, and this object
                ' exposes only the obscured forms. In other modes, strCardNumber and strTrackData
                ' return what ProcessRequest filled in.
                If _session.Parameters.lE2EEMode = PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DONTPRINTPANINOFFLINEMODE And _session.Parameters.bStoreOfflineTxsOnPed = False Then
                    If Len(objTransInfo.strPan) > 0 Then
                        _session.strClearTextCardNumber = objTransInfo.strPan
                        objTransInfo.strPan = ObscureData.ObscureCardNumber(objTransInfo.strPan)
                    End If

                    If Len(objTransInfo.strTrack2Data) > 0 Then
                        _session.strClearTextTrack2data = objTransInfo.strTrack2Data
                        objObscure = New TObscureTrackData
                        objObscure.ObscureTrackData(objTransInfo.strTrack2Data, strObscuredTrack)
                        objTransInfo.strTrack2Data = strObscuredTrack
                    End If
                End If

                ' The bitmaps come from the extra packet data that ProcessRequest filled, and the
                ' card details from objTransInfo.
                m_lAllowedTransactions = objExtraPacketData.lAllowedTransactionsBitmap
                m_lDataFields = objExtraPacketData.lDataFieldsBitmap
                m_strCardNumber = objTransInfo.strPan
                m_strExpiryDate = objTransInfo.strExpiryDate
                m_strStartDate = objTransInfo.strStartDate

                ' There is no Case Else here, so a class letter not listed, including T, leaves
                ' m_lCardClass as it was.
                Select Case objExtraPacketData.strCardClass
                    Case CC_SINGLEPURPOSE
                        m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_SINGLEPURPOSE
                    Case CC_CREDIT
                        m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_CREDIT
                    Case CC_DEBIT
                        m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_DEBIT
                    Case CC_ATM
                        m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_ATM
                    Case CC_PETROL
                        m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_PETROL
                    Case CC_LOYALTY
                        m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_LOYALTY
                    Case CC_GIFTCARD
                        m_lCardClass = PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CC_GIFTCARD
                End Select

                m_strIssueNo = objTransInfo.strIssueNo
                m_strSchemeName = objTransInfo.strScheme
                m_strCurrencies = objExtraPacketData.strAllowedCurrencies
                ' DCC currencies and last-transaction data are not available offline, so they stay
                ' blank.
                m_strDCCCurrencies = ""
                m_strTrackData = objTransInfo.strTrack2Data
                m_strCardHolderName = objTransInfo.strCardHolderName
                m_strEmvApplicationIdentifier = objTransInfo.strEmvApplicationIdentifier
                m_strEmvApplicationLabel = objTransInfo.strEmvApplicationLabel
                m_strEmvPreferredApplicationLabel = objTransInfo.strEmvPreferredApplicationLabel

                ' An unknown entry value becomes KEYED here, whereas BreakOutPayload falls back to
                ' DIPPED.
                Select Case objTransInfo.lDataEntry
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                        m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_DIPPED
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                        m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_SWIPED
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                        m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_TAPPED
                    Case Else
                        m_lDataEntry = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED
                End Select

                clsCSV = New CSVRecord

                ' The bitmaps are stored as their decimal text. For example, a data-field value of
                ' 162 is logged as "162".
                astrFields(RSPPKT_FLDID_ALLOWEDTRANS) = m_lAllowedTransactions
                astrFields(RSPPKT_FLDID_DATAFIELDS) = m_lDataFields
                astrFields(RSPPKT_FLDID_CARDNO) = ""
                ' The logged card number is obscured, and an empty one stays empty.
                If Len(m_strCardNumber) > 0 Then astrFields(RSPPKT_FLDID_CARDNO) = ObscureData.ObscureCardNumber(m_strCardNumber)
                astrFields(RSPPKT_FLDID_EXPDATE) = m_strExpiryDate
                astrFields(RSPPKT_FLDID_STARTDATE) = m_strStartDate
                astrFields(RSPPKT_FLDID_ISSUENO) = m_strIssueNo
                ' The raw class letter is logged rather than the decoded enum, so an unlisted
                ' letter appears exactly as received.
                astrFields(RSPPKT_FLDID_CARDCLASS) = objExtraPacketData.strCardClass
                astrFields(RSPPKT_FLDID_CARDSCHEME) = m_strSchemeName
                astrFields(RSPPKT_FLDID_CRNAME) = m_strCardHolderName
                astrFields(RSPPKT_FLDID_CURRENCY) = m_strCurrencies
                astrFields(RSPPKT_FLDID_DCCCURRENCY) = ""
                astrFields(RSPPKT_FLDID_LASTTRANSREF) = ""
                astrFields(RSPPKT_FLDID_LASTTRANSDATE) = ""
                astrFields(RSPPKT_FLDID_LASTTRANSTIME) = ""
                astrFields(RSPPKT_FLDID_LASTTRANSRSPCODE) = ""
                astrFields(RSPPKT_FLDID_LASTDATEOFCARDUSE) = ""

                'Set the data entry type (previously as returned in the card enquiry response packet, now as returned by PED card enquiry)
                Select Case objTransInfo.lDataEntry
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                        astrFields(RSPPKT_FLDID_DATAENTRY) = DE_DIPPED
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                        astrFields(RSPPKT_FLDID_DATAENTRY) = DE_SWIPED
                    Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                        astrFields(RSPPKT_FLDID_DATAENTRY) = DE_TAPPED
                    Case Else
                        astrFields(RSPPKT_FLDID_DATAENTRY) = DE_KEYED
                End Select

                ' strTrackData is reused as the output, so the obscured request track is replaced
                ' by the obscured result track.
                objObscure.ObscureTrackData(m_strTrackData, strTrackData)
                astrFields(RSPPKT_FLDID_TRACKDATA) = strTrackData
                astrFields(RSPPKT_FLDID_EMVAPPNAME) = objTransInfo.strEmvApplicationLabel
                astrFields(RSPPKT_FLDID_EMVPREFERAPPNAME) = objTransInfo.strEmvPreferredApplicationLabel
                astrFields(RSPPKT_FLDID_EMVAPPID) = objTransInfo.strEmvApplicationIdentifier

                ' Builds only the first 21 fields, up to the EMV application id, to match
                ' astrFields(20). The fuel fields are not part of the offline log.
                If clsCSV.BuildPacket(astrFields, RSPPKT_FLDID_EMVAPPID + 1, strPacket) = FUNC_SUCCESS Then
                    TPRClientLog.Logit("[OFFLINE CARD ENQUIRY RSP : " & strPacket & "]", False)
                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientCardEnquiry.OfflineCardEnquiry() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            iReturnCode = FUNC_FAILURE
        End Try

        OfflineCardEnquiry = iReturnCode
    End Function

    ''' <summary>
    ''' Bit 256 means miles; anything else, including no bit at all, means kilometres. For
    ''' non-petrol cards, bit 256 is the CV2 optional bit.
    ''' </summary>
    Public Function OdometerReadingUnit() As PRCARDENQUIRY_ODOMETERREADING
        If (m_lDataFields And 256) Then
            OdometerReadingUnit = PRCARDENQUIRY_ODOMETERREADING.PRCARDENQUIRY_ODMR_MILES
        Else
            OdometerReadingUnit = PRCARDENQUIRY_ODOMETERREADING.PRCARDENQUIRY_ODMR_KILOMETERS
        End If
    End Function

    ''' <summary>
    ''' Tests card property bits 4 through 64 in order. The first set bit wins, and no set bit gives
    ''' PIN_NONE.
    ''' </summary>
    Public Function PinEncryptionMethod() As PRCARDENQUIRY_PINENCRYPTIONMETHOD
        ' m_lCardProperties is the same bitmap CardProperty reads.
        If (m_lCardProperties And 4) Then
            PinEncryptionMethod = PRCARDENQUIRY_PINENCRYPTIONMETHOD.PRCARDENQUIRY_PIN_METHOD1
        ElseIf (m_lCardProperties And 8) Then
            PinEncryptionMethod = PRCARDENQUIRY_PINENCRYPTIONMETHOD.PRCARDENQUIRY_PIN_METHOD2
        ElseIf (m_lCardProperties And 16) Then
            PinEncryptionMethod = PRCARDENQUIRY_PINENCRYPTIONMETHOD.PRCARDENQUIRY_PIN_METHOD3
        ElseIf (m_lCardProperties And 32) Then
            PinEncryptionMethod = PRCARDENQUIRY_PINENCRYPTIONMETHOD.PRCARDENQUIRY_PIN_METHOD4
        ElseIf (m_lCardProperties And 64) Then
            PinEncryptionMethod = PRCARDENQUIRY_PINENCRYPTIONMETHOD.PRCARDENQUIRY_PIN_OTHER
        Else
            PinEncryptionMethod = PRCARDENQUIRY_PINENCRYPTIONMETHOD.PRCARDENQUIRY_PIN_NONE
        End If
    End Function

    ''' <summary>
    ''' These bits match the CP_BM_ constants: 1 international, 2 bunker, 4 print bunker total, 8
    ''' delivery note. An unlisted property gives False.
    ''' </summary>
    Public Function CardProperty(ByRef lProperty As PRCARDENQUIRY_CARDPROPERTIES) As Boolean
        ' Nothing assigned to a Boolean is False. Only a matching set bit changes the result.
        CardProperty = Nothing
        Select Case lProperty
            ' The property values are ordinals 0 to 3. Each case maps its ordinal to one CP_BM_
            ' bit.
            Case PRCARDENQUIRY_CARDPROPERTIES.PRCARDENQUIRY_CP_BUNKERCARD
                If (m_lCardProperties And 2) Then CardProperty = True
            Case PRCARDENQUIRY_CARDPROPERTIES.PRCARDENQUIRY_CP_INTERNATIONALCARD
                If (m_lCardProperties And 1) Then CardProperty = True
            Case PRCARDENQUIRY_CARDPROPERTIES.PRCARDENQUIRY_CP_PRINTBUNKERTOTAL
                If (m_lCardProperties And 4) Then CardProperty = True
            Case PRCARDENQUIRY_CARDPROPERTIES.PRCARDENQUIRY_CP_DELIVERYNOTE
                If (m_lCardProperties And 8) Then CardProperty = True
        End Select
    End Function
    ''' <summary>
    ''' Returns True only for keyed input that starts with "RRN:" or "PRN:" in any case, for example
    ''' "rrn:123456". Shorter input, and any input that is not keyed, gives False.
    ''' </summary>
    Private Function IsTopUpCompletion(strCardNumber As String, bKeyed As Boolean) As Boolean
        IsTopUpCompletion = False
        If ((bKeyed) AndAlso (Len(strCardNumber) >= 4)) Then
            If (UCase(Left(strCardNumber, 4)) = "RRN:" Or UCase(Left(strCardNumber, 4)) = "PRN:") Then
                IsTopUpCompletion = True
            End If
        End If

    End Function
    ''' <summary>
    ''' Runs client-side fuel checks against local config. It replaces m_lDataFields with the
    ''' returned requirements and rebuilds the card properties from 0: bunker 2, international 1,
    ''' print bunker total 4, so all three together give 7. Tapped cards are passed as dipped, with
    ''' both card number and track.
    ''' </summary>
    Private Function FuelCardEnquiry(strCardNumber As String, strTrackData As String, lDataEntryType As PRCARDENQUIRY_DATAENTRY) As Integer
        ' iRequirements is Int64 so that the requirements returned by the checks can carry bits
        ' above 31, such as 2^33 for client reference.
        Dim iReturnCode As Integer, objTrans As TPrFuelcardChecks, objTransInfo As PRClientTransInfo, iRequirements As Int64
        Dim bBunkerCard As Boolean, bInternationalCard As Boolean
        Dim objObscure As New TObscureTrackData, strObscuredTrack As String = "", strLogCardNumber As String = ""

        Try
            iReturnCode = FUNC_FAILURE
            ' The obscured track is computed whether or not logging is enabled.
            objObscure.ObscureTrackData(strTrackData, strObscuredTrack)
            If _session.Parameters.IsLoggingTypeEnabled(PRClientParms.PRPARMS_LOGBITMAP.PRPARMS_LB_TRANSINFO) Then
                If Len(strCardNumber) > 0 Then strLogCardNumber = ObscureData.ObscureCardNumber(strCardNumber)
                ' Keyed cards log the obscured card number; all others log the obscured track.
                TPRClientLog.Logit("[FUEL CARD ENQUIRY REQ : " & IIf(lDataEntryType = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED, strLogCardNumber, strObscuredTrack) & "]", False)
            End If
            objTrans = New TPrFuelcardChecks(_session)
            objTransInfo = New PRClientTransInfo

            ' Keyed cards send only the card number, and swiped cards only the track.
            If lDataEntryType = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_KEYED Then
                objTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                objTransInfo.strPan = strCardNumber
            ElseIf lDataEntryType = PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DE_SWIPED Then
                objTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                objTransInfo.strTrack2Data = strTrackData
            Else
                objTransInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                objTransInfo.strTrack2Data = strTrackData
                objTransInfo.strPan = strCardNumber
            End If

            ' The checks read the fuel config at strFuelConfigFileLocation and return the
            ' requirement bitmap through iRequirements.
            If objTrans.CardCheckCardEnquiryStage(_session.Parameters.strFuelConfigFileLocation, objTransInfo, iRequirements, bBunkerCard, bInternationalCard) <> FUNC_SUCCESS Then
                m_strErrorMessage = objTrans.strErrorMessage
                m_lErrorCode = objTrans.lErrorCode
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            Else
                m_lDataFields = iRequirements
                m_lCardProperties = 0
                ' Assigned rather than ORed, since the properties were just reset to 0.
                If bBunkerCard = True Then m_lCardProperties = CP_BM_BUNKERCARD
                ' Adding 1 sets the international bit. No carry is possible because the value was
                ' just reset and only bit 2 can be set by now.
                If bInternationalCard = True Then m_lCardProperties = m_lCardProperties + 1
                ' Adding 4 works as an OR here, because bit 4 cannot be set yet.
                If objTrans.bPrintBunkerTotal = True Then m_lCardProperties = m_lCardProperties + CP_BM_PRINTBUNKERTOTAL
                ' The scheme name is replaced only when the checks return one, and it is
                ' lowercased.
                If Len(objTrans.strCardSchemeName) > 0 Then m_strSchemeName = LCase(objTrans.strCardSchemeName)
                ' Registration and supplementary id are overwritten even when the checks return
                ' empty values. An empty registration lets the PED prompt ask for it.
                m_strRegistration = objTrans.strRegistration
                m_strSupplementaryId = objTrans.strSupplementaryId
                ' Optional and required both log as "Required", since the test only checks for not
                ' required.
                TPRClientLog.Logit("[FUEL CARD ENQUIRY RSP : SchemeName=" & m_strSchemeName & ", DataFieldRequirements=" & m_lDataFields &
                                    ", BunkerCard=" & bBunkerCard & ", InternationalCard=" & bInternationalCard & ", PrintBunkerTotal=" & objTrans.bPrintBunkerTotal &
                                    ", RegistrationNo=" & IIf(PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_REGNUMBER) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED, "Required", "Not Required") &
                                    ", Mileage=" & IIf(PetrolDataFieldRequirement(PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PDF_ODOMETERREADING) <> PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_RT_NOTREQUIRED, "Required", "Not Required") &
                                    "]", False)
                iReturnCode = FUNC_SUCCESS
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientCardEnquiry.FuelCardEnquiry() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            iReturnCode = FUNC_FAILURE
        End Try

        FuelCardEnquiry = iReturnCode
    End Function
    ''' <summary>
    ''' Checks the account code against the local fuel config. A failure is logged and its message
    ''' and code are kept.
    ''' </summary>
    Private Function DoLocalAccountCheck(accountCode As String) As Integer
        Dim iReturnCode As Integer = FUNC_FAILURE

        Dim accountCheckObj As New TPrFuelcardChecks(_session)

        ' On failure the checks' own error is kept and also logged here.
        If accountCheckObj.CheckAccountCode(_session.Parameters.strFuelConfigFileLocation, accountCode) <> FUNC_SUCCESS Then
            m_strErrorMessage = accountCheckObj.strErrorMessage
            m_lErrorCode = accountCheckObj.lErrorCode
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        Else
            iReturnCode = FUNC_SUCCESS
        End If

        Return iReturnCode

    End Function

    Public ReadOnly Property lAllowedTransactions() As Integer
        Get
            lAllowedTransactions = m_lAllowedTransactions
        End Get
    End Property

    ''' <summary>
    ''' Reflects the bits already cleared by PED prompts. After CardEnquiry it lists only the fields
    ''' still to be entered at the till.
    ''' </summary>
    Public ReadOnly Property lDataFields() As Int64
        Get
            lDataFields = m_lDataFields
        End Get
    End Property

    ''' <summary>
    ''' With the E2EE offline setting, this holds the obscured number and the clear value is kept in
    ''' the session.
    ''' </summary>
    Public ReadOnly Property strCardNumber() As String
        Get
            strCardNumber = m_strCardNumber
        End Get
    End Property

    Public ReadOnly Property strExpiryDate() As String
        Get
            strExpiryDate = m_strExpiryDate
        End Get
    End Property

    Public ReadOnly Property strStartDate() As String
        Get
            strStartDate = m_strStartDate
        End Get
    End Property

    Public ReadOnly Property lCardClass() As PRCARDENQUIRY_CARDCLASS
        Get
            lCardClass = m_lCardClass
        End Get
    End Property

    Public ReadOnly Property strIssueNo() As String
        Get
            strIssueNo = m_strIssueNo
        End Get
    End Property

    Public ReadOnly Property strSchemeName() As String
        Get
            strSchemeName = m_strSchemeName
        End Get
    End Property

    Public ReadOnly Property strCardHolderName() As String
        Get
            strCardHolderName = m_strCardHolderName
        End Get
    End Property

    Public ReadOnly Property strCurrencies() As String
        Get
            strCurrencies = m_strCurrencies
        End Get
    End Property

    Public ReadOnly Property strDCCCurrencies() As String
        Get
            strDCCCurrencies = m_strDCCCurrencies
        End Get
    End Property

    Public ReadOnly Property lLastTransactionRefNo() As Integer
        Get
            lLastTransactionRefNo = m_lLastTransactionRefNo
        End Get
    End Property

    Public ReadOnly Property strLastTransactionDate() As String
        Get
            strLastTransactionDate = m_strLastTransactionDate
        End Get
    End Property

    Public ReadOnly Property strLastTransactionTime() As String
        Get
            strLastTransactionTime = m_strLastTransactionTime
        End Get
    End Property

    Public ReadOnly Property lLastTransactionResponse() As PRCARDENQUIRY_LASTTRANSACTIONRESPONSE
        Get
            lLastTransactionResponse = m_lLastTransactionResponse
        End Get
    End Property

    ''' <summary>
    ''' The stored message is never returned raw; every read passes it through
    ''' ObscureNumericStrings.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = ObscureData.ObscureNumericStrings(m_strErrorMessage, 13, 6, 4)
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property strLastDateOfCardUse() As String
        Get
            strLastDateOfCardUse = m_strLastDateOfCardUse
        End Get
    End Property

    Public ReadOnly Property strEmvApplicationIdentifier() As String
        Get
            strEmvApplicationIdentifier = m_strEmvApplicationIdentifier
        End Get
    End Property

    Public ReadOnly Property strEmvApplicationLabel() As String
        Get
            strEmvApplicationLabel = m_strEmvApplicationLabel
        End Get
    End Property

    Public ReadOnly Property strEmvPreferredApplicationLabel() As String
        Get
            strEmvPreferredApplicationLabel = m_strEmvPreferredApplicationLabel
        End Get
    End Property

    ''' <summary>
    ''' After a successful enquiry, this is the reported entry method, which may differ from the
    ''' argument passed to CardEnquiry.
    ''' </summary>
    Public ReadOnly Property lDataEntry() As PRCARDENQUIRY_DATAENTRY
        Get
            lDataEntry = m_lDataEntry
        End Get
    End Property

    ''' <summary>
    ''' The same E2EE offline rule as for strCardNumber applies to the track.
    ''' </summary>
    Public ReadOnly Property strTrackData() As String
        Get
            strTrackData = m_strTrackData
        End Get
    End Property

    Public ReadOnly Property strPetrolProductRestriction() As String
        Get
            strPetrolProductRestriction = m_strPetrolProductRestriction
        End Get
    End Property

    ''' <summary>
    ''' Filled only by the PED CV2 prompt.
    ''' </summary>
    Public ReadOnly Property strCv2() As String
        Get
            strCv2 = m_strCv2
        End Get
    End Property

    Public ReadOnly Property strPostCode() As String
        Get
            strPostCode = m_strPostCode
        End Get
    End Property

    Public ReadOnly Property strAddressDigits() As String
        Get
            strAddressDigits = m_strAddressDigits
        End Get
    End Property

    Public ReadOnly Property strMileage() As String
        Get
            strMileage = m_strMileage
        End Get
    End Property

    Public ReadOnly Property strRegistration() As String
        Get
            strRegistration = m_strRegistration
        End Get
    End Property

    Public ReadOnly Property strSupplementaryId() As String
        Get
            strSupplementaryId = m_strSupplementaryId
        End Get
    End Property

    Public ReadOnly Property strFuelAllowedProducts() As String
        Get
            strFuelAllowedProducts = m_strFuelAllowedProducts
        End Get
    End Property

    ''' <summary>
    ''' Must be set before CardEnquiry, because every method reads it.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this to False leaves all prompting to the caller. The requirement bits then stay as
    ''' the enquiry set them.
    ''' </summary>
    Public Property GetEntryOnPed() As Boolean
        Get
            Return m_bGetEntryOnPed
        End Get
        Set(value As Boolean)
            m_bGetEntryOnPed = value
        End Set
    End Property
    ''' <summary>
    ''' The caller can set this, and a vehicle-code prompt on the PED overwrites it.
    ''' </summary>
    Public Property VehicleCode() As String
        Get
            Return m_strVehicleCode
        End Get
        Set(value As String)
            m_strVehicleCode = value
        End Set
    End Property
    Public Property DriverCode() As String
        Get
            Return m_strDriverCode
        End Get
        Set(value As String)
            m_strDriverCode = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only by the client reference prompt.
    ''' </summary>
    Public ReadOnly Property FuelClientReference() As String
        Get
            Return m_strClientReference
        End Get
    End Property
    Public ReadOnly Property AdditionalInfo() As String
        Get
            Return m_strAdditionalInfo
        End Get
    End Property
    Public ReadOnly Property UnEncryptedId() As String
        Get
            Return m_strUnEncryptedId
        End Get
    End Property
    Public ReadOnly Property WorkOrder() As String
        Get
            Return m_strWorkOrder
        End Get
    End Property

    ''' <summary>
    ''' These are ordinals; IsTransactionTypeAllowed maps each one to its bit.
    ''' </summary>
    Public Enum PRCARDENQUIRY_ALLOWEDTRANSACTIONS As Integer
        PRCARDENQUIRY_AT_SALE = 0
        PRCARDENQUIRY_AT_SALEWCASH = 1
        PRCARDENQUIRY_AT_CASHADV = 2
        PRCARDENQUIRY_AT_PREAUTHSALE = 3
        PRCARDENQUIRY_AT_FINALSALE = 4
        PRCARDENQUIRY_AT_REFUND = 5
        PRCARDENQUIRY_AT_PREAUTHREFUND = 6
        PRCARDENQUIRY_AT_FINALREFUND = 7
        PRCARDENQUIRY_AT_CHEQUEAUTH = 8
        PRCARDENQUIRY_AT_PAYMENT = 9
        PRCARDENQUIRY_AT_PREAUTHSALEPARTIAL = 10
        PRCARDENQUIRY_AT_FINALSALEADVISE = 11
        PRCARDENQUIRY_AT_ACCOUNTVERIFCIATION = 12
        PRCARDENQUIRY_AT_BALANCEENQUIRY = 13
        ' Aliases of 028
        PRCARDENQUIRY_TRANS_PURCHASE = PRCARDENQUIRY_AT_SALE
        ''' <summary>
        ''' An alias shares its target's value, so IsTransactionTypeAllowed tests the same bit for
        ''' both.
        ''' </summary>
        PRCARDENQUIRY_TRANS_BALANCE = PRCARDENQUIRY_AT_BALANCEENQUIRY
        PRCARDENQUIRY_TRANS_REFUND = PRCARDENQUIRY_AT_REFUND
        PRCARDENQUIRY_TRANS_AUTHORISE = PRCARDENQUIRY_AT_PREAUTHSALE
        PRCARDENQUIRY_TRANS_COMPLETE = PRCARDENQUIRY_AT_FINALSALE
        ' no bit of their own in the allowed transactions
        PRCARDENQUIRY_TRANS_REFUND_VOID = 14
        PRCARDENQUIRY_TRANS_AUTH_CANCEL = 15
        PRCARDENQUIRY_TRANS_ACTIVATION = 16
        PRCARDENQUIRY_TRANS_REACTIVATE = 17
        PRCARDENQUIRY_TRANS_TOPUP = 18
        PRCARDENQUIRY_TRANS_LOADREVERSALSALE = 19
    End Enum

    ''' <summary>
    ''' The decoders only ever produce values 0 to 7.
    ''' </summary>
    Public Enum PRCARDENQUIRY_CARDCLASS As Integer
        PRCARDENQUIRY_CC_SINGLEPURPOSE = 0
        PRCARDENQUIRY_CC_CREDIT = 1
        PRCARDENQUIRY_CC_DEBIT = 2
        PRCARDENQUIRY_CC_ATM = 3
        PRCARDENQUIRY_CC_PETROL = 4
        PRCARDENQUIRY_CC_LOYALTY = 5
        PRCARDENQUIRY_CC_GIFTCARD = 6
        PRCARDENQUIRY_CC_TOPUP = 7
        ' Aliases of 028
        PRCARDENQUIRY_CARD_CREDIT = PRCARDENQUIRY_CC_CREDIT
        ' Aliases of 028
        PRCARDENQUIRY_CARD_DEBIT_CHEQUE = PRCARDENQUIRY_CC_DEBIT
        PRCARDENQUIRY_CARD_GIFT = PRCARDENQUIRY_CC_GIFTCARD
        PRCARDENQUIRY_FUEL = PRCARDENQUIRY_CC_PETROL
        ' no class of its own
        PRCARDENQUIRY_CARD_FOODSTAMP = 8
    End Enum

    Public Enum PRCARDENQUIRY_CARDPROPERTIES As Integer
        ''' <summary>
        ''' Ordinals, not bits. CardProperty maps 0 to 3 onto bits 1, 2, 4 and 8.
        ''' </summary>
        PRCARDENQUIRY_CP_INTERNATIONALCARD = 0
        PRCARDENQUIRY_CP_BUNKERCARD = 1
        PRCARDENQUIRY_CP_PRINTBUNKERTOTAL = 2
        PRCARDENQUIRY_CP_DELIVERYNOTE = 3
        ' Aliases of 028
        PRCARDENQUIRY_PROPERTY_BUNKER = PRCARDENQUIRY_CP_BUNKERCARD
        PRCARDENQUIRY_PROPERTY_PRINTBUNKER = PRCARDENQUIRY_CP_PRINTBUNKERTOTAL
        PRCARDENQUIRY_PROPERTY_DELIVERY_NOTE = PRCARDENQUIRY_CP_DELIVERYNOTE
    End Enum

    ''' <summary>
    ''' On the wire these are sent as K, S, D and C.
    ''' </summary>
    Public Enum PRCARDENQUIRY_DATAENTRY As Integer
        PRCARDENQUIRY_DE_KEYED = 0
        PRCARDENQUIRY_DE_SWIPED = 1
        PRCARDENQUIRY_DE_DIPPED = 2
        PRCARDENQUIRY_DE_TAPPED = 3
        ' Aliases of 028
        PRCARDENQUIRY_DATAENTRY_NONE = PRCARDENQUIRY_DE_KEYED
        PRCARDENQUIRY_DATAENTRY_KEYED = PRCARDENQUIRY_DE_KEYED
        PRCARDENQUIRY_DATAENTRY_SWIPED = PRCARDENQUIRY_DE_SWIPED
        PRCARDENQUIRY_DATAENTRY_CONTACTLESS = PRCARDENQUIRY_DE_TAPPED
    End Enum

    Public Enum PRCARDENQUIRY_DATAFIELDS As Integer
        ''' <summary>
        ''' Ordinals. Each field's optional and required bits are fixed in DataFieldRequirement.
        ''' </summary>
        PRCARDENQUIRY_DF_EXIPRYDATE = 0
        PRCARDENQUIRY_DF_STARTDATE = 1
        PRCARDENQUIRY_DF_ISSUENO = 2
        PRCARDENQUIRY_DF_CV2 = 3
        PRCARDENQUIRY_DF_POSTCODE = 4
        PRCARDENQUIRY_DF_ADDRESSNUMBER = 5
        PRCARDENQUIRY_DF_REFERENCETEXT1 = 6
        PRCARDENQUIRY_DF_REFERENCETEXT2 = 7
        PRCARDENQUIRY_DF_REFERENCETEXT3 = 8
        PRCARDENQUIRY_DF_REFERENCETEXT4 = 9
        ' Aliases of 028
        PRCARDENQUIRY_DATAFIELDS_EXPIRY_DATE = PRCARDENQUIRY_DF_EXIPRYDATE
        PRCARDENQUIRY_DATAFIELDS_START_DATE = PRCARDENQUIRY_DF_STARTDATE
        PRCARDENQUIRY_DATAFIELDS_ISSUE_NUMBER = PRCARDENQUIRY_DF_ISSUENO
        PRCARDENQUIRY_DATAFIELDS_CV2 = PRCARDENQUIRY_DF_CV2
        PRCARDENQUIRY_DATAFIELDS_ADDRESS_DIGITS = PRCARDENQUIRY_DF_ADDRESSNUMBER
        ' fields the card enquiry does not report
        PRCARDENQUIRY_DATAFIELDS_VRN = 10
        ''' <summary>
        ''' Values 10 to 14 read as not required in DataFieldRequirement.
        ''' </summary>
        PRCARDENQUIRY_DATAFIELDS_EAN_NUMBER = 11
        PRCARDENQUIRY_DATAFIELDS_EMPLOYEE_NUMBER = 12
        PRCARDENQUIRY_DATAFIELDS_CARDHOLDER_NAME = 13
        PRCARDENQUIRY_DATAFIELDS_ODOMETER = 14
    End Enum

    Public Enum PRCARDENQUIRY_LASTTRANSACTIONRESPONSE As Integer
        ''' <summary>
        ''' NONE is 0, so a new instance reports NONE until an online enquiry reads field 14.
        ''' </summary>
        PRCARDENQUIRY_LTR_NONE = 0
        PRCARDENQUIRY_LTR_AUTHORISED = 1
        PRCARDENQUIRY_LTR_REFERRED = 2
        PRCARDENQUIRY_LTR_DECLINED = 3
    End Enum

    Public Enum PRCARDENQUIRY_ODOMETERREADING As Integer
        ''' <summary>
        ''' MILES is 0, but OdometerReadingUnit returns KILOMETERS whenever bit 256 is clear.
        ''' </summary>
        PRCARDENQUIRY_ODMR_MILES = 0
        PRCARDENQUIRY_ODMR_KILOMETERS = 1
    End Enum

    Public Enum PRCARDENQUIRY_PETROLDATAFIELDS As Integer
        ''' <summary>
        ''' Ordinals. Their bit positions are fixed in PetrolDataFieldRequirement.
        ''' </summary>
        PRCARDENQUIRY_PDF_EXIPRYDATE = 0
        PRCARDENQUIRY_PDF_STARTDATE = 1
        PRCARDENQUIRY_PDF_REGNUMBER = 2
        PRCARDENQUIRY_PDF_ODOMETERREADING = 3
        PRCARDENQUIRY_PDF_PINENTRYBYTILL = 4
        PRCARDENQUIRY_PDF_PRODUCTVALIDATION = 5
        PRCARDENQUIRY_PDF_PRODUCTRESTRICTION = 6
        PRCARDENQUIRY_PDF_INTERNATIONALCARD = 7
        PRCARDENQUIRY_PDF_CARDIDENTITY = 8
        PRCARDENQUIRY_PDF_CARDIDENTITYENTRY = 9
        PRCARDENQUIRY_PDF_REFERENCETEXT1 = 10
        PRCARDENQUIRY_PDF_REFERENCETEXT2 = 11
        PRCARDENQUIRY_PDF_HOURSENGINERUN = 12
        PRCARDENQUIRY_PDF_SUPPLEMENTARYID = 13
        PRCARDENQUIRY_PDF_VEHICLECODE = 14
        PRCARDENQUIRY_PDF_DRIVERCODE = 15
        PRCARDENQUIRY_PDF_CLIENTREFERENCE = 16
        PRCARDENQUIRY_PDF_ADDITIONALINFO = 17
        PRCARDENQUIRY_PDF_UNENCRYPTEDID = 18
        PRCARDENQUIRY_PDF_WORKORDER = 19
        PRCARDENQUIRY_PDF_DRIVERCODELONGFORMAT = 20
        PRCARDENQUIRY_PDF_VEHICLECODELONGFORMAT = 21
        ' Aliases of 028
        PRCARDENQUIRY_PETROLDATAFIELDS_VRN = PRCARDENQUIRY_PDF_REGNUMBER
        PRCARDENQUIRY_PETROLDATAFIELDS_ODOMETER = PRCARDENQUIRY_PDF_ODOMETERREADING
        ''' <summary>
        ''' These aliases share values with PDF_ names, so MANUAL_MILEAGE tests the driver-code bits
        ''' and SUPP_ID tests the vehicle-code bits.
        ''' </summary>
        PRCARDENQUIRY_PETROLDATAFIELDS_MANUAL_MILEAGE = PRCARDENQUIRY_PDF_DRIVERCODE
        PRCARDENQUIRY_PETROLDATAFIELDS_SUPP_ID = PRCARDENQUIRY_PDF_VEHICLECODE
        PRCARDENQUIRY_PETROLDATAFIELDS_IVA_NUMBER = PRCARDENQUIRY_PDF_CLIENTREFERENCE
        PRCARDENQUIRY_PETROLDATAFIELDS_EAN_NUMBER = PRCARDENQUIRY_PDF_ADDITIONALINFO
        PRCARDENQUIRY_PETROLDATAFIELDS_EMPLOYEE_NUMBER = PRCARDENQUIRY_PDF_UNENCRYPTEDID
        PRCARDENQUIRY_PETROLDATAFIELDS_JOB_NUMBER = PRCARDENQUIRY_PDF_WORKORDER
        PRCARDENQUIRY_PETROLDATAFIELDS_FREE_TEXT1 = PRCARDENQUIRY_PDF_REFERENCETEXT1
        PRCARDENQUIRY_PETROLDATAFIELDS_FREE_TEXT2 = PRCARDENQUIRY_PDF_REFERENCETEXT2
        ' fields the card enquiry does not report
        PRCARDENQUIRY_PETROLDATAFIELDS_POSTCODE = 22
        ''' <summary>
        ''' Values 22 to 29 read as not required.
        ''' </summary>
        PRCARDENQUIRY_PETROLDATAFIELDS_VAT_RECEIPT_NO = 23
        PRCARDENQUIRY_PETROLDATAFIELDS_PERSONAL_MILEAGE = 24
        PRCARDENQUIRY_PETROLDATAFIELDS_DELIVERY_NO = 25
        PRCARDENQUIRY_PETROLDATAFIELDS_FREE_TEXT3 = 26
        PRCARDENQUIRY_PETROLDATAFIELDS_FREE_TEXT4 = 27
        PRCARDENQUIRY_PETROLDATAFIELDS_COST_CENTRE = 28
        PRCARDENQUIRY_PETROLDATAFIELDS_HUBODO = 29
    End Enum

    Public Enum PRCARDENQUIRY_PINENCRYPTIONMETHOD As Integer
        ''' <summary>
        ''' The order matches PinEncryptionMethod's tests, from METHOD1 for bit 4 through OTHER for
        ''' bit 64.
        ''' </summary>
        PRCARDENQUIRY_PIN_NONE = 0
        PRCARDENQUIRY_PIN_METHOD1 = 1
        PRCARDENQUIRY_PIN_METHOD2 = 2
        PRCARDENQUIRY_PIN_METHOD3 = 3
        PRCARDENQUIRY_PIN_METHOD4 = 4
        PRCARDENQUIRY_PIN_OTHER = 5
    End Enum

    ''' <summary>
    ''' Both REQUIRED and OPTIONAL trigger a PED prompt; only NOTREQUIRED skips one.
    ''' </summary>
    Public Enum PRCARDENQUIRY_REQUIREMENTTYPE As Integer
        PRCARDENQUIRY_RT_NOTREQUIRED = 0
        PRCARDENQUIRY_RT_REQUIRED = 1
        PRCARDENQUIRY_RT_OPTIONAL = 2
        ' Aliases of 028
        PRCARDENQUIRY_REQUIREMENT_MANDATORY = PRCARDENQUIRY_RT_REQUIRED
        PRCARDENQUIRY_REQUIREMENT_OPTIONAL = PRCARDENQUIRY_RT_OPTIONAL
    End Enum

    Public Enum PRCARDENQUIRY_TRANSACTIONMODE As Integer
        PRCARDENQUIRY_TM_CUSTOMERPRESENT = 0
        PRCARDENQUIRY_TM_MAILORDER = 1
        PRCARDENQUIRY_TM_ECOMMERCE = 2
        PRCARDENQUIRY_TM_CONTINUOUSORDER = 3
        ' Aliases of 028
        PRCARDENQUIRY_TRANSACTIONMODE_POS = PRCARDENQUIRY_TM_CUSTOMERPRESENT
        ''' <summary>
        ''' UNKNOWN equals CUSTOMERPRESENT, so an unknown mode is sent as P.
        ''' </summary>
        PRCARDENQUIRY_TRANSACTIONMODE_UNKNOWN = PRCARDENQUIRY_TM_CUSTOMERPRESENT
        PRCARDENQUIRY_TRANSACTIONMODE_MAIL_ORDER = PRCARDENQUIRY_TM_MAILORDER
        PRCARDENQUIRY_TRANSACTIONMODE_RESERVED1 = PRCARDENQUIRY_TM_ECOMMERCE
    End Enum
End Class
