' Builds the positional, comma-separated fields of an authorisation request from a transaction
' record, and reads an authorisation response back into that same record. Both directions work on
' a flat string array in which each field's meaning is fixed by its index. The session's
' negotiated protocol version decides how many fields are sent or expected, and which higher
' indices are touched. A CSVRecord instance does the actual joining and splitting. Each builder
' and parser returns RC_SUCCESS or RC_FAILED and leaves failure details in m_strErrorMessage and
' m_lErrorCode, so callers must check the return value before using the packet or the updated
' record.
Option Strict Off
Option Explicit On

Imports System.Text
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData

Partial Friend Class TPRPayLoadPacket
    ''' <summary>
    ''' Zero is the success code that CSVRecord.BuildPacket and BreakOutFields are also compared
    ''' against, so these two values must stay in step with what those calls return.
    ''' </summary>
    Private Const RC_SUCCESS As Integer = 0
    ''' <summary>
    ''' Each function assigns this to its own result first, so a path that never reaches the success
    ''' branch still reports failure.
    ''' </summary>
    Private Const RC_FAILED As Integer = 1

    ''' <summary>
    ''' Takes the caller's transaction record and writes the finished packet into strPacket. It also
    ''' changes the record: lCV2Status becomes "provided" when a CVV is present, and
    ''' strExtraFuelInfo is rebuilt from the odometer reading. Calling it twice gives the same
    ''' packet, but the record is not left as it was passed in.
    ''' </summary>
    Private Function BuildPrAuthRequest(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String) As Integer
        ' Holds both the array length and the count handed to BuildPacket, so the two cannot
        ' disagree.
        Dim NumFields As Integer = 0


        Dim oBuffer As New StringBuilder("")
        ' Gathers the optional fleet and fuel-card tags as "X:value~" pieces, which become field
        ' 53 once the trailing separator is stripped.
        Dim vehicleBuffer As New StringBuilder("")
        Dim vehicleData As String = ""

        Try
            ' Assigned before any work, so an exception or a packet-build failure leaves RC_FAILED
            ' as the result.
            BuildPrAuthRequest = RC_FAILED

            Dim oCSVProcessor As New CSVRecord

            ' The tests run from newest to oldest and the first match wins, so a new version must
            ' go above every version it outranks.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v10_0 Then
                ' Worked example: a session at v9_2 fails the v10_0 and v9_5 tests, matches the
                ' v9_2 test, and sends 84 fields, indices 0 to 83.
                NumFields = 86
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_5 Then
                NumFields = 85
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_2 Then
                NumFields = 84
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_1 Then
                NumFields = 83
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_9 Then
                NumFields = 82
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_1 Then
                NumFields = 81
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_5 Then
                NumFields = 78
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_2 Then
                NumFields = 77
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_1 Then
                NumFields = 75
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_7 Then
                NumFields = 72
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_3 Then
                NumFields = 71
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_7 Then
                NumFields = 70
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                NumFields = 69
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_4 Then
                NumFields = 64
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_3 Then
                NumFields = 63
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_9 Then
                NumFields = 60
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_8 Then
                NumFields = 58
            Else
                ' Oldest protocol: only the fixed base fields 0 to 56 are sent.
                NumFields = 57
            End If

            ' The array length must match the version guards below: each index from 57 up is
            ' written only under a version check whose ladder entry makes the array long enough.
            ' For example, v3_8 gives 58 fields, so index 57 exists. Adding a field means raising
            ' the count here and adding its guard there. Otherwise the write throws, the catch
            ' runs, and RC_FAILED comes back.
            Dim arrFields(NumFields - 1) As String

            ' Read once so that a missing date and a missing time are both taken from the same
            ' instant, and cannot straddle midnight.
            Dim dtNow As Date = DateTime.Now
            ' A date or time supplied by the caller overrides the clock. Only an empty string
            ' falls back to now.
            If oTxInfo.strTransactionDate <> "" Then
                arrFields(0) = oTxInfo.strTransactionDate
            Else
                arrFields(0) = VB6Wrapper.Format(dtNow, "yyyyMMdd")
            End If

            If oTxInfo.strTransactionTime <> "" Then
                arrFields(1) = oTxInfo.strTransactionTime
            Else
                arrFields(1) = VB6Wrapper.Format(dtNow, "HHmmss")
            End If


            ' Transaction type and cancelled flag are packed into a single field by the helper.
            arrFields(2) = GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)
            arrFields(3) = GetDataEntryTypeStr(oTxInfo.lDataEntry)
            arrFields(4) = GetTransModeTypeStr(oTxInfo.lTransactionMode)
            arrFields(5) = GetForceOnlineTypeStr(oTxInfo.lForceOnline)
            arrFields(6) = oTxInfo.strISOCode
            arrFields(7) = oTxInfo.strDccCurrCode
            arrFields(8) = oTxInfo.strExchangeRate
            arrFields(9) = oTxInfo.strSaleAmount
            arrFields(10) = oTxInfo.strCashAmount
            arrFields(11) = oTxInfo.strGratuity
            arrFields(12) = oTxInfo.strDccAmount
            arrFields(13) = GetDccStatusStr(oTxInfo.lDccStatus)
            ' The entry method decides which card-data fields carry values. Keyed cards send PAN
            ' and dates with no track data. Swiped cards send only track 2. Other methods send
            ' track 2 plus start date and issue number.
            Select Case oTxInfo.lDataEntry
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                    arrFields(14) = oTxInfo.strPan
                    arrFields(15) = oTxInfo.strStartDate
                    arrFields(16) = oTxInfo.strExpiryDate
                    arrFields(17) = oTxInfo.strIssueNo
                    arrFields(18) = ""
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                    arrFields(14) = "" 'PRTRANSINFO_PAN Not required
                    arrFields(15) = "" 'PRTRANSINFO_STARTDATE Not required
                    arrFields(16) = "" 'PRTRANSINFO_EXPIRYDATE Not required
                    arrFields(17) = "" 'PRTRANSINFO_ISSUENO Not required
                    arrFields(18) = oTxInfo.strTrack2Data
                ' Contactless sends PAN, expiry and track 2 together.
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                    arrFields(14) = oTxInfo.strPan
                    arrFields(16) = oTxInfo.strExpiryDate
                    arrFields(18) = oTxInfo.strTrack2Data
                Case Else ' All other scenarios
                    arrFields(14) = ""  'PRTRANSINFO_PAN Not required
                    arrFields(15) = oTxInfo.strStartDate
                    arrFields(16) = ""  'PRTRANSINFO_EXPIRYDATE Not required
                    arrFields(17) = oTxInfo.strIssueNo
                    arrFields(18) = oTxInfo.strTrack2Data
            End Select
            ' A reference stored in place of card data, marked by the "RRN:" prefix, overrides the
            ' entry-method choice above. It moves into the PAN field and blanks the track field.
            ' Track 2 is checked first, so if both track 2 and PAN carry the prefix, the track-2
            ' value is sent. Example: track 2 "RRN:123" gives field 14 "RRN:123" and field 18 "".
            If (oTxInfo.strTrack2Data.Length >= 4) AndAlso (oTxInfo.strTrack2Data.Substring(0, 4) = "RRN:") Then
                arrFields(14) = oTxInfo.strTrack2Data
                arrFields(18) = ""
            ElseIf ((oTxInfo.strPan.Length >= 4) AndAlso (oTxInfo.strPan.Substring(0, 4) = "RRN:")) Then
                ' Reached only when track 2 lacks the prefix, so a PAN reference is used just in
                ' that case.
                arrFields(14) = oTxInfo.strPan
                arrFields(18) = ""
            End If
            ' A CVV that is only blanks does not count as present. When one is present, the status
            ' is forced to "provided" on the caller's record before field 19 is encoded from it,
            ' so the field and the CVV always agree.
            If VB6Wrapper.Trim(oTxInfo.strCVV) <> "" Then
                oTxInfo.lCV2Status = PRClientTransInfo.PRTRANSINFO_CV2STATUS.PRTRANSINFO_CV2STATUS_PROVIDED
            End If
            arrFields(19) = GetCv2StatusTypeStr(oTxInfo.lCV2Status)
            arrFields(20) = oTxInfo.strCVV
            arrFields(21) = oTxInfo.strPostalCode
            arrFields(22) = oTxInfo.strAddressDigits
            arrFields(23) = oTxInfo.strUserRef1
            arrFields(24) = oTxInfo.strUserRef2
            arrFields(25) = oTxInfo.strUserRef3
            arrFields(26) = oTxInfo.strUserRef4
            arrFields(27) = oTxInfo.strScheme
            arrFields(28) = oTxInfo.strTerminalID
            ' With Option Strict Off, the numeric message number is converted to text implicitly
            ' on assignment.
            arrFields(29) = oTxInfo.lApacs30MessageNumber
            arrFields(30) = oTxInfo.strEmvApplicationIdentifier
            arrFields(31) = oTxInfo.strEmvPanSequenceNo
            arrFields(32) = oTxInfo.strEmvTransCryptogram
            arrFields(33) = oTxInfo.strEmvCryptogramTransType
            arrFields(34) = oTxInfo.strEmvAip
            arrFields(35) = oTxInfo.strEmvAtc
            arrFields(36) = oTxInfo.strEmvUnpredictableNumber
            arrFields(37) = oTxInfo.strEmvTvr
            arrFields(38) = oTxInfo.strEmvIad
            arrFields(39) = oTxInfo.strEmvCid
            arrFields(40) = oTxInfo.strEmvCvmr
            arrFields(41) = oTxInfo.strEmvAppVersion
            arrFields(42) = oTxInfo.strEmvTerminalType
            arrFields(FLDID_AUTHRESP_CARDHOLDERAUTHVALUE) = oTxInfo.strClientSequenceNumber
            arrFields(44) = oTxInfo.strCardHolderAuthentication
            arrFields(45) = GetSecurityAttemptStr(oTxInfo.lSecurityAttempted)
            arrFields(46) = GetSecurityResultStr(oTxInfo.lSecurityResult)
            arrFields(47) = oTxInfo.strAuthenticationTransId
            arrFields(48) = oTxInfo.strECommerceIndicator
            arrFields(49) = GetTfsStatusStr(oTxInfo.lTfsStatus)
            arrFields(50) = oTxInfo.strEmvIssuerKeyIndex
            arrFields(51) = oTxInfo.strCardHolderName
            arrFields(52) = oTxInfo.strRegistrationNo
            ' Each tag is written only when its value is non-empty, in the fixed order V, D, S, C,
            ' A, I, W.
            If oTxInfo.VehicleCode.Length > 0 Then
                vehicleBuffer.Append("V:")
                vehicleBuffer.Append(oTxInfo.VehicleCode)
                vehicleBuffer.Append("~")
            ElseIf (oTxInfo.strScheme.Length >= 3) AndAlso (oTxInfo.strScheme.ToUpper().StartsWith("DKV")) Then
                vehicleBuffer.Append("V:")
                vehicleBuffer.Append("000000000000")
                vehicleBuffer.Append("~")
            End If
            ' Same rule as the vehicle tag: a real driver code wins, otherwise the prefixed scheme
            ' gets ten zeros.
            If oTxInfo.DriverCode.Length > 0 Then
                vehicleBuffer.Append("D:")
                vehicleBuffer.Append(oTxInfo.DriverCode)
                vehicleBuffer.Append("~")
            ElseIf (oTxInfo.strScheme.Length >= 3) AndAlso (oTxInfo.strScheme.ToUpper().StartsWith("DKV")) Then
                vehicleBuffer.Append("D:")
                vehicleBuffer.Append("0000000000")
                vehicleBuffer.Append("~")
            End If
            ' The supplementary, client-reference and additional-info tags have no zero-filled
            ' default. They are simply left out when empty.
            If oTxInfo.strSupplementaryId.Length > 0 Then
                vehicleBuffer.Append("S:")
                vehicleBuffer.Append(oTxInfo.strSupplementaryId)
                vehicleBuffer.Append("~")
            End If
            If oTxInfo.FuelClientReference.Length > 0 Then
                vehicleBuffer.Append("C:")
                vehicleBuffer.Append(oTxInfo.FuelClientReference)
                vehicleBuffer.Append("~")
            End If
            If oTxInfo.AddtionalInfo.Length > 0 Then
                vehicleBuffer.Append("A:")
                vehicleBuffer.Append(oTxInfo.AddtionalInfo)
                vehicleBuffer.Append("~")
            End If
            If oTxInfo.UnEncryptedId.Length > 0 Then
                vehicleBuffer.Append("I:")
                vehicleBuffer.Append(oTxInfo.UnEncryptedId)
                vehicleBuffer.Append("~")
            ElseIf (oTxInfo.strScheme.Length >= 3) AndAlso (oTxInfo.strScheme.ToUpper().StartsWith("DKV")) Then
                vehicleBuffer.Append("I:")
                vehicleBuffer.Append("0000000000")
                vehicleBuffer.Append("~")
            End If
            If oTxInfo.WorkOrder.Length > 0 Then
                vehicleBuffer.Append("W:")
                vehicleBuffer.Append(oTxInfo.WorkOrder)
                vehicleBuffer.Append("~")
            ElseIf (oTxInfo.strScheme.Length >= 3) AndAlso (oTxInfo.strScheme.ToUpper().StartsWith("DKV")) Then
                vehicleBuffer.Append("W:")
                vehicleBuffer.Append("0000000000")
                vehicleBuffer.Append("~")
            End If
            ' Drops the final "~" with a 1-based Mid over the length minus one. Example:
            ' "V:ABC~D:42~" becomes "V:ABC~D:42". When no tag was added, the buffer is empty and
            ' vehicleData stays "", which avoids a negative length.
            If vehicleBuffer.Length > 0 Then vehicleData = VB6Wrapper.Mid(vehicleBuffer.ToString(), 1, VB6Wrapper.Len(vehicleBuffer.ToString()) - 1)

            ' The field is rebuilt on every call from the odometer reading plus a bunker or
            ' standard marker. Example: reading 12345 on a bunker card gives "12345:B:00". Any
            ' earlier value in strExtraFuelInfo is overwritten on the caller's record.
            If oTxInfo.FuelBunkerCard Then
                oTxInfo.strExtraFuelInfo = TextUtils.Concatenate(oTxInfo.lOdometerReading, ":B:00")
            Else
                oTxInfo.strExtraFuelInfo = TextUtils.Concatenate(oTxInfo.lOdometerReading, ":S:00")
            End If
            arrFields(53) = vehicleData
            arrFields(54) = oTxInfo.strPetrolProductInfo
            arrFields(55) = oTxInfo.strExtraFuelInfo
            arrFields(56) = oTxInfo.OPINBlock
            ' From here on, each block writes only indices that the matching ladder entry above
            ' sized the array for. Several of these fields are deliberately sent empty to hold
            ' their position.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_8 Then
                arrFields(57) = ""
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_9 Then
                arrFields(58) = oTxInfo.strEmvTerminalCapabilities
                arrFields(59) = oTxInfo.strAvailableOfflineSpend
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_3 Then
                arrFields(60) = ""
                arrFields(61) = oTxInfo.strEmvFormfactor
                arrFields(62) = oTxInfo.strEmvCustomerExclusiveData
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_4 Then
                arrFields(63) = ""
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                ' The v4_6 block also pulls data from the session itself: cardholder TLV, PED
                ' authentication, serial number and PTID. So the session must be fully set up
                ' before this builder runs.
                arrFields(64) = GetDccExtraData(oTxInfo)
                arrFields(65) = _session.GetCardHolderTlvData()

                ' For pre-auth sales and final sales, the presence of a transaction PRN or a
                ' merchant reference number decides whether PED authentication data is left out.
                ' Every other transaction type always sends it.
                If (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE) Or _
                    (oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE) Then
                    If (Not String.IsNullOrEmpty(oTxInfo.TransPRN)) Or (Not String.IsNullOrEmpty(oTxInfo.MerchantReferenceNumber)) Then
                        arrFields(66) = ""  'only send PED Auth data for non-Manual Pre-Auth/Sale (i.e. where there has been no SCA as there was no PIN entry, etc.
                    Else
                        arrFields(66) = _session.GetPedAuthenticationData()
                    End If
                Else
                    arrFields(66) = _session.GetPedAuthenticationData()
                End If

                arrFields(67) = _session.GetpedSerialNumber()
                arrFields(68) = _session.GetpedPtid()
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_7 Then
                arrFields(69) = oTxInfo.strBankNetReference
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_3 Then
                arrFields(70) = oTxInfo.strEmvDfName
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_7 Then
                arrFields(71) = oTxInfo.TransactionFeatures
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_1 Then
                arrFields(72) = oTxInfo.BatchNumber
                arrFields(73) = oTxInfo.EmvVisaTTQ
                arrFields(74) = oTxInfo.ClientBatchNumber
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_2 Then
                arrFields(75) = GetRecurringPaymentStr(oTxInfo.RecurringPayment)
                arrFields(76) = oTxInfo.DigitalWallet
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_5 Then
                arrFields(77) = GetCvmTypeStr(oTxInfo.lCustomerVerification)
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_1 Then
                arrFields(78) = oTxInfo.ThreeDSProtocol
                ' Index 80 is assigned before 79. Each goes to its own slot, so the order has no
                ' effect on the packet.
                arrFields(80) = oTxInfo.ThreeDSTransactionId
                arrFields(79) = oTxInfo.ScaExemptionIndicator
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_9 Then
                arrFields(81) = GetCardOnFileTransactionInitiatedBy(oTxInfo.CardOnFileTransactionInitiatedBy)
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_1 Then
                arrFields(82) = oTxInfo.DonationAmount
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_2 Then
                arrFields(83) = oTxInfo.TokenCryptogram
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_5 Then
                arrFields(84) = ""
            End If
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v10_0 Then
                arrFields(85) = ""
            End If
            ' Build the CSV packet
            If oCSVProcessor.BuildPacket(arrFields, NumFields, strPacket) <> RC_SUCCESS Then
                ' Called only after every field has been assigned. A build failure keeps the
                ' RC_FAILED set at the top and records a packet-specific error code, whereas an
                ' exception gets the general trapped-error code instead.
                m_strErrorMessage = "Error building PayRouter Auth Request Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BUILDAUTHREQPKT
            Else
                BuildPrAuthRequest = RC_SUCCESS
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildPrAuthRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrAuthRequest = RC_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Builds a two-field confirmation packet from the response code and the authorisation code. It
    ''' uses the same RC_SUCCESS/RC_FAILED and error-field pattern as the auth builder. No return
    ''' type is declared, so the function returns the code as Object.
    ''' </summary>
    Public Function BuildSmNotifyConfirmRequest(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String)
        ' Upper bound 1 means two elements, matching the NumFields of 2 passed to BuildPacket.
        Dim arrFields(1) As String
        Try
            BuildSmNotifyConfirmRequest = RC_FAILED
            Dim oCSVProcessor As New CSVRecord
            Dim NumFields As Integer = 2
            ' The numeric response code is turned back into its wire text, the reverse of
            ' GetResponseCodeTypeID used when parsing.
            arrFields(0) = GetResponseCodeTypeStr(oTxInfo.lResponseCode)
            arrFields(1) = oTxInfo.strAuthCode


            ' Build the CSV packet
            If oCSVProcessor.BuildPacket(arrFields, NumFields, strPacket) <> RC_SUCCESS Then
                m_strErrorMessage = "Error building Smart Manager open card request packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BUILDOPENCARD
            Else
                BuildSmNotifyConfirmRequest = RC_SUCCESS
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildSmNotifyConfirmRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildSmNotifyConfirmRequest = RC_FAILED
        End Try
    End Function
    ''' <summary>
    ''' Parses a response packet into the caller's record. It checks that the packet has at least
    ''' the field count required by the session's protocol version, then copies fields by index,
    ''' with each newer index guarded by its own version check. The final result is whatever
    ''' SetPrintingInfo returns for field 16, so success also depends on that step.
    ''' </summary>
    Private Function BreakOutPrAuthResponse(ByRef oTxInfo As PRClientTransInfo, ByVal strPacket As String) As Integer
        ' Breaks apart PR payload packet response packet
        Dim arrFields(0) As String

        Try
            Dim bIsCancelled As Boolean
            Dim NumFieldsExpected As Integer = 0
            ' Filled in by BreakOutFields with the number of fields actually found in the packet.
            Dim NumFieldsReceived As Short

            BreakOutPrAuthResponse = RC_FAILED

            Dim oCSVProcessor As New CSVRecord

            ' The same first-match ladder as the request side. v3_8 is matched by equality, so only
            ' that exact version expects 43 fields.
            ' Any version not listed falls through to 41.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_8 Then
                ' Worked example: a session at v6_3 fails the v6_8, v6_7 and v6_4 tests and
                ' matches v6_3, so it needs at least 51 fields, indices 0 to 50.
                NumFieldsExpected = 54
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_7 Then
                NumFieldsExpected = 53
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_4 Then
                NumFieldsExpected = 52
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_3 Then
                NumFieldsExpected = 51
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_2 Then
                NumFieldsExpected = 50
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_1 Then
                NumFieldsExpected = 49
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                NumFieldsExpected = 48
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_0 Then
                NumFieldsExpected = 47
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_9 Then
                NumFieldsExpected = 44
            ElseIf _session.Parameters.lPrProtocolVersion.Version = ProtocolVersion.SupportedVersions.v3_8 Then
                ' The response constant is used as a count here, so changing its value would also
                ' change the minimum field count for v3_8.
                NumFieldsExpected = FLDID_AUTHRESP_CARDHOLDERAUTHVALUE ' 43
            Else
                ' Versions below v3_8 need only the base indices 0 to 40.
                NumFieldsExpected = 41
            End If

            ' Splitting failures and short packets set separate error codes and both keep
            ' RC_FAILED. Extra fields beyond the expected count are accepted, since only a
            ' shortfall is rejected.
            If oCSVProcessor.BreakOutFields(arrFields, NumFieldsReceived, strPacket) <> RC_SUCCESS Then
                m_strErrorMessage = "Error breaking out PayRouter Auth Response Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTAUTHPKT
            ElseIf NumFieldsReceived < NumFieldsExpected Then
                m_strErrorMessage = "Too few fields in PayRouter Auth Response Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_AUTHPKTTOOFEWFIELDS
            Else
                ' Reset before the call so that the cancelled flag comes only from this response,
                ' never from the record's earlier state.
                bIsCancelled = False
                oTxInfo.lTransactionType = GetTransTypeID((arrFields(0)), bIsCancelled)
                oTxInfo.bTransactionCancelled = bIsCancelled
                ' The transaction reference arrives as text and is converted to an integer. The
                ' amount fields are trimmed, but the card fields are copied as received.
                oTxInfo.lTransRefNo = TextUtils.ConvertToInt(arrFields(1))
                oTxInfo.strSaleAmount = VB6Wrapper.Trim(arrFields(2))
                oTxInfo.strCashAmount = VB6Wrapper.Trim(arrFields(3))
                oTxInfo.strPan = arrFields(4)
                oTxInfo.strStartDate = arrFields(5)
                ' A start date of "0000" means there is no start date, so it is stored as empty
                ' and the receipt shows nothing.
                If oTxInfo.strStartDate = "0000" Then
                    oTxInfo.strStartDate = ""
                End If
                oTxInfo.strExpiryDate = arrFields(6)
                oTxInfo.strIssueNo = arrFields(7)
                oTxInfo.strAuthCode = arrFields(8)
                oTxInfo.strMessage = arrFields(9)
                oTxInfo.lAuthSource = GetAuthSourceTypeID(arrFields(10))
                oTxInfo.lResponseCode = GetResponseCodeTypeID(arrFields(11))
                oTxInfo.strRefTelNo = arrFields(12)
                oTxInfo.strMerchantNo = arrFields(13)
                oTxInfo.strTerminalID = arrFields(14)
                oTxInfo.strScheme = arrFields(15)
                ' Index 16 is not read here. It is passed to SetPrintingInfo at the end.
                oTxInfo.lCV2ResponseCode = GetCV2ResponseCodeID(arrFields(17))
                oTxInfo.lAVSResponseCode = GetAVSResponseCodeID(arrFields(18))
                oTxInfo.strCV2AVSRespMessage = arrFields(19)
                oTxInfo.strEmvPanSequenceNo = arrFields(27)
                ' Maps the one-letter entry code back to the enum. Any code other than K, S, N or
                ' C, including an empty field, is treated as a chip (dipped) read.
                Dim strDataEntry As String = arrFields(20)
                Select Case strDataEntry
                    Case "K"
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                    Case "S"
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                    Case "N"
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
                    Case "C"
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                    Case Else
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                End Select
                ' Maps the one-letter verification code. Both "S" and "P" give signature, and any
                ' unrecognised value gives none.
                Dim strCvm As String = arrFields(26)
                Select Case strCvm
                    Case "N"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN
                    Case "F"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                    Case "S"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
                    Case "B"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                    Case "D"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_CARDHOLDERDEVICE
                    Case "P"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
                    Case Else
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NONE
                End Select
                ' Application labels are overwritten only when the response carries one, so labels
                ' captured locally from the card survive an empty field.
                oTxInfo.strEmvApplicationLabel = (VB6Wrapper.Iif(arrFields(21) <> "", arrFields(21), oTxInfo.strEmvApplicationLabel))
                oTxInfo.strEmvPreferredApplicationLabel = (VB6Wrapper.Iif(arrFields(22) <> "", arrFields(22), oTxInfo.strEmvPreferredApplicationLabel))
                oTxInfo.strEmvApplicationIdentifier = arrFields(23)
                oTxInfo.strEmvTransCryptogram = arrFields(24)
                oTxInfo.strCardHolderName = arrFields(25)
                oTxInfo.strEmvIssuerAuthData = arrFields(28)
                oTxInfo.strEmvIssuerScriptData = arrFields(29)
                oTxInfo.strEmvResponseCode = arrFields(30)
                oTxInfo.strEmvRespAdditionalData = arrFields(31)
                ' The same keep-if-empty rule applies to TVR, CVMR and TSI. The other EMV response
                ' fields are overwritten even when empty.
                If arrFields(32) <> "" Then oTxInfo.strEmvTvr = arrFields(32)
                If arrFields(33) <> "" Then oTxInfo.strEmvCvmr = arrFields(33)
                If arrFields(34) <> "" Then oTxInfo.strEmvTsi = arrFields(34)
                oTxInfo.strReceiptCryptogram = arrFields(35)
                oTxInfo.strApacs30MessageNumber = arrFields(36)
                oTxInfo.strPanHash = arrFields(37)
                oTxInfo.lDccStatus = GetDccStatusID(arrFields(39))
                oTxInfo.strToken = arrFields(40)

                ' Fields 41 and 42 are read only at v3_8 or later. A value of "-1" for the offline
                ' spend means none, and is stored as empty.
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_8 Then
                    oTxInfo.strBankNetReference = arrFields(41)
                    If arrFields(42) = "-1" Then
                        oTxInfo.strAvailableOfflineSpend = ""
                    Else
                        oTxInfo.strAvailableOfflineSpend = arrFields(42)
                    End If
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_9 Then
                    ' The same index constant that fixes the v3_8 minimum count is used to read
                    ' the cardholder authentication value.
                    oTxInfo.strCardHolderAuthentication = arrFields(FLDID_AUTHRESP_CARDHOLDERAUTHVALUE)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_0 Then
                    ' At v5_0 and later, indices 44 and 46 are read, and index 45 is passed over.
                    oTxInfo.strReceiptData = arrFields(44)
                    oTxInfo.strCountryCode = arrFields(46)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                    ' A merchant reference of "0" means none and is stored as empty. This matters
                    ' because BuildPrAuthRequest checks this reference for emptiness when deciding
                    ' whether to send PED authentication data on pre-auth and final sales.
                    If arrFields(47) = "0" Then
                        oTxInfo.MerchantReferenceNumber = ""
                    Else
                        oTxInfo.MerchantReferenceNumber = arrFields(47)
                    End If
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_1 Then
                    oTxInfo.AllowedFuelProducts = arrFields(48)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_2 Then
                    oTxInfo.TransactionUniqueId = arrFields(49)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_3 Then
                    oTxInfo.TrackingToken = arrFields(50)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_4 Then
                    oTxInfo.HostDateAndTime = arrFields(51)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_7 Then
                    oTxInfo.strEmvDfName = arrFields(52)
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_8 Then
                    ' The reason code is converted from text to an integer, as the transaction
                    ' reference is.
                    oTxInfo.ResponseReason = TextUtils.ConvertToInt(arrFields(53))
                End If

                ' Runs only after every other field has been copied, so the printing step sees the
                ' fully updated record, and its result becomes the function's result.
                BreakOutPrAuthResponse = SetPrintingInfo(oTxInfo, arrFields(16))

            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BreakOutPrAuthResponse() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPrAuthResponse = RC_FAILED
        End Try
    End Function

    ''' <summary>
    ''' Shared, stateless mapping from a one-letter verification code to the enum. It matches the
    ''' parser's inline mapping for N, F, S, B and D. It also maps "X" to no verification, and
    ''' anything else, including "P" or an empty string, to none.
    ''' </summary>
    Public Shared Function GetCvmTypeId(strCvm As String) As PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION
        Select Case strCvm
            Case "N"
                Return PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN
            Case "F"
                Return PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
            Case "S"
                Return PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
            Case "B"
                Return PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
            Case "D"
                Return PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_CARDHOLDERDEVICE
            Case "X"
                Return PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NOVERIFICATION
            Case Else
                Return PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NONE
        End Select
    End Function

End Class
