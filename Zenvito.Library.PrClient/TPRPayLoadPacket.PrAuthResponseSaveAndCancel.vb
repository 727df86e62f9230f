Partial Friend Class TPRPayLoadPacket

    ''' <summary>
    ''' Maps the verification method to its one-letter host code. Any value not listed, including a
    ''' new enum member, gives an empty string rather than an error.
    ''' </summary>
    Public Shared Function GetCvmTypeStr(lCvm As PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION) As String
        Select Case lCvm
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN
                Return "N"
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                Return "F"
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
                Return "S"
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                Return "B"
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_CARDHOLDERDEVICE
                Return "D"
            Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NOVERIFICATION
                Return "X"
            Case Else
                Return ""
        End Select
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function BuildPrAuthResponse(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String) As Integer
        ' The upper bound is 42, so the array has 43 slots (0 to 42), matching the count passed to
        ' BuildPacket. Only 0 to 35 are filled below, so slots 36 to 42 stay Nothing.
        Dim astrPayLoadFields(FLDID_AUTHRESP_CARDHOLDERAUTHVALUE - 1) As String
        Dim cCsv As Common.CSVRecord
        Dim strReceiptInfo As String = ""

        Try
            ' Returns 0 on success and 1 on failure. On failure the detail is left in
            ' m_strErrorMessage and m_lErrorCode for the caller to read.
            BuildPrAuthResponse = 1

            ' Instance of CSV handler class
            cCsv = New Common.CSVRecord

            ' Always transaction type
            astrPayLoadFields(0) = GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)
            ' Always transaction reference number
            astrPayLoadFields(1) = CStr(oTxInfo.lTransRefNo)

            astrPayLoadFields(2) = oTxInfo.strSaleAmount
            astrPayLoadFields(3) = oTxInfo.strCashAmount
            astrPayLoadFields(4) = oTxInfo.strPan
            astrPayLoadFields(5) = oTxInfo.strStartDate
            astrPayLoadFields(6) = oTxInfo.strExpiryDate
            astrPayLoadFields(7) = oTxInfo.strIssueNo
            astrPayLoadFields(8) = oTxInfo.strAuthCode
            astrPayLoadFields(9) = oTxInfo.strMessage
            astrPayLoadFields(10) = GetAuthSourceTypeStr(oTxInfo.lAuthSource)
            astrPayLoadFields(11) = GetResponseCodeTypeStr(oTxInfo.lResponseCode)
            astrPayLoadFields(12) = oTxInfo.strRefTelNo
            astrPayLoadFields(13) = oTxInfo.strMerchantNo
            astrPayLoadFields(14) = oTxInfo.strTerminalID
            astrPayLoadFields(15) = oTxInfo.strScheme
            astrPayLoadFields(17) = GetCV2ResponseCodeStr(oTxInfo.lCV2ResponseCode)
            astrPayLoadFields(18) = GetAVSResponseCodeStr(oTxInfo.lAVSResponseCode)
            astrPayLoadFields(19) = oTxInfo.strCV2AVSRespMessage
            astrPayLoadFields(27) = oTxInfo.strEmvPanSequenceNo
            ' A data entry mode not listed here, including any added later, is sent as "D".
            Select Case oTxInfo.lDataEntry
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                    astrPayLoadFields(20) = "K"
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                    astrPayLoadFields(20) = "S"
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
                    astrPayLoadFields(20) = "N"
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                    astrPayLoadFields(20) = "C"
                Case Else
                    astrPayLoadFields(20) = "D"
            End Select

            astrPayLoadFields(26) = GetCvmTypeStr(oTxInfo.lCustomerVerification)
            ' Cardholder Authentication Information
            astrPayLoadFields(21) = oTxInfo.strEmvApplicationLabel ' APPLICLABEL: Maestro Application Label
            astrPayLoadFields(22) = oTxInfo.strEmvPreferredApplicationLabel ' PREFERAPPLICLABEL: Maestro Preferred Application Label
            astrPayLoadFields(23) = oTxInfo.strEmvApplicationIdentifier ' APPLICIDENT: Maestro Application Identifier 
            ' Cardholder Cryptogram
            astrPayLoadFields(24) = oTxInfo.strEmvTransCryptogram ' CRYPTOGRAM: Maestro Transaction Cryptogram 32 hex chars, 20 binary chars
            astrPayLoadFields(25) = oTxInfo.strCardHolderName
            astrPayLoadFields(26) = GetCvmTypeStr(oTxInfo.lCustomerVerification)

            ' Card Issuer Additional EMV Information Data
            astrPayLoadFields(28) = oTxInfo.strEmvIssuerAuthData
            astrPayLoadFields(29) = oTxInfo.strEmvIssuerScriptData
            astrPayLoadFields(30) = oTxInfo.strEmvResponseCode
            astrPayLoadFields(31) = oTxInfo.strEmvRespAdditionalData
            ' Client Terminal Verification Results (Pos and Pump)\ Captured within smart pad
            astrPayLoadFields(32) = oTxInfo.strEmvTvr
            ' Customer Verification Method Results \ Captured within smart pad
            astrPayLoadFields(33) = oTxInfo.strEmvCvmr
            ' Transaction Status Information \Capture within smart pad
            astrPayLoadFields(34) = oTxInfo.strEmvTsi
            astrPayLoadFields(35) = oTxInfo.strReceiptCryptogram
            ' Field 16 is the only gap left between 15 and 17. It is filled last, from the receipt
            ' info builder.
            BuildReceiptInfoString(oTxInfo, strReceiptInfo) : astrPayLoadFields(16) = strReceiptInfo

            ' Build the Csv payload packet
            cCsv.BuildPacket(astrPayLoadFields, FLDID_AUTHRESP_CARDHOLDERAUTHVALUE, strPacket)

            '**********************************************************************************************************************
            ' Assume success
            BuildPrAuthResponse = 0
        Catch e As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildPrAuthResponse() Failed - " & e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrAuthResponse = 1
        End Try
    End Function

    Private Function BuildPrSaveRequest(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String, ByRef oExtraInfo As TPRExtraPacketData, Optional ByVal bBuildingPrCsvPacket As Boolean = False) As Integer
        Dim astrPayLoadFields() As String
        Dim cCsv As Common.CSVRecord
        Dim strReceiptInfo As String = ""
        Dim strEncPan As String = ""
        Dim oPrEncFile As TPrEncryptionKeyFile
        Dim oEncrypt As Zenvito.Library.Encryption.Rsa
        Dim bDone As Boolean
        Dim lNoOfSaveReqPayloadFlds As Integer = 0

        Try
            BuildPrSaveRequest = 1
            ' The count sets both the array bound and the number of fields sent. It must reach
            ' every index written below for this version. An index past the bound throws, and the
            ' Catch reports it as code 30000 with no packet built. A version not listed here gets
            ' 93, the largest count.
            Select Case _session.Parameters.lPrProtocolVersion.Version
                Case ProtocolVersion.SupportedVersions.v3_6
                    lNoOfSaveReqPayloadFlds = 64
                Case ProtocolVersion.SupportedVersions.v3_7
                    lNoOfSaveReqPayloadFlds = 70
                Case ProtocolVersion.SupportedVersions.v3_8
                    lNoOfSaveReqPayloadFlds = 71
                Case ProtocolVersion.SupportedVersions.v3_9
                    lNoOfSaveReqPayloadFlds = 74
                Case ProtocolVersion.SupportedVersions.v4_3
                    lNoOfSaveReqPayloadFlds = 77
                Case ProtocolVersion.SupportedVersions.v4_4
                    lNoOfSaveReqPayloadFlds = 78
                Case ProtocolVersion.SupportedVersions.v4_6
                    lNoOfSaveReqPayloadFlds = 83
                Case ProtocolVersion.SupportedVersions.v4_7
                    lNoOfSaveReqPayloadFlds = 85
                Case ProtocolVersion.SupportedVersions.v6_1
                    lNoOfSaveReqPayloadFlds = 88
                Case Else  'tidy up
                    lNoOfSaveReqPayloadFlds = 93
            End Select

            ' ReDim(n) gives n + 1 slots (0 to n), and BuildPacket is later passed n. For example,
            ' v3_6 gives 64, so indices 0 to 64 exist and fields 0 to 63 are filled.
            ReDim astrPayLoadFields(lNoOfSaveReqPayloadFlds)

            ' Instance of CSV handler class
            cCsv = New Common.CSVRecord

            ' Always transaction date
            Dim dtNow As Date = Date.Now()
            If oTxInfo.strTransactionDate <> "" Then
                astrPayLoadFields(0) = oTxInfo.strTransactionDate
            Else
                ' The current date is used only when the caller left the date empty. It is eight
                ' digits: year, month, day.
                astrPayLoadFields(0) = VB6Wrapper.Format(dtNow, "yyyyMMdd")  ' duplicates "YYYYMMDD"
            End If
            ' Always transaction time
            If oTxInfo.strTransactionTime <> "" Then
                astrPayLoadFields(1) = oTxInfo.strTransactionTime
            Else
                ' The current time is used only when the caller left the time empty. It is six
                ' digits in 24-hour form.
                astrPayLoadFields(1) = VB6Wrapper.Format(dtNow, "HHmmss")  ' duplicates "HHNNSS"
            End If
            ' Always transaction type
            astrPayLoadFields(2) = GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)
            ' Always data entry mode
            astrPayLoadFields(3) = GetDataEntryTypeStr(oTxInfo.lDataEntry)
            ' Always transaction mode
            astrPayLoadFields(4) = GetTransModeTypeStr(oTxInfo.lTransactionMode)
            ' Always force online
            If oExtraInfo.bWeltaNiaGiftCardTxn Then
                ' The gift card flag takes precedence, so lForceOnline is ignored whenever it is
                ' set.
                astrPayLoadFields(5) = "3"
            Else
                ' 0=NotSet 1=UseV3.1 HostDCCStatus 2=UseV3.20 ActualDCCStatus
                astrPayLoadFields(5) = GetForceOnlineTypeStr(oTxInfo.lForceOnline)
            End If

            ' Always ISO code
            astrPayLoadFields(6) = oTxInfo.strISOCode
            ' DccCurrCode, will be blank (all being well) if DccStatus = 3 (i.e. if user is declining DCC)
            astrPayLoadFields(7) = oTxInfo.strDccCurrCode
            ' Always NB in the case where DccStatus = 3 then ExchangeRate should be "1.00000"
            astrPayLoadFields(8) = oTxInfo.strExchangeRate
            ' If Refund then these will be signed. PR put their own checks in on the sign.
            ' Also note that for DCC transactions these amounts will now have been converted !
            astrPayLoadFields(9) = oTxInfo.strSaleAmount
            astrPayLoadFields(10) = oTxInfo.strCashAmount
            astrPayLoadFields(11) = oTxInfo.strGratuity
            ' Always DCC amount
            astrPayLoadFields(12) = oTxInfo.strDccAmount
            ' Always DCC status
            astrPayLoadFields(13) = GetDccStatusStr(oTxInfo.lDccStatus)

            ' All three branches fill fields 14 to 17 the same way, so the entry mode does not
            ' change which card fields are sent. When bBuildingPrCsvPacket is set, track 2 is
            ' always sent empty.
            Select Case oTxInfo.lDataEntry
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                    astrPayLoadFields(14) = oTxInfo.strPan
                    astrPayLoadFields(15) = oTxInfo.strStartDate
                    astrPayLoadFields(16) = oTxInfo.strExpiryDate
                    astrPayLoadFields(17) = oTxInfo.strIssueNo
                    If Not bBuildingPrCsvPacket Then
                        astrPayLoadFields(18) = oTxInfo.strTrack2Data
                    Else
                        astrPayLoadFields(18) = ""
                    End If


                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                    astrPayLoadFields(14) = oTxInfo.strPan
                    astrPayLoadFields(15) = oTxInfo.strStartDate
                    astrPayLoadFields(16) = oTxInfo.strExpiryDate
                    astrPayLoadFields(17) = oTxInfo.strIssueNo
                    If Not bBuildingPrCsvPacket Then
                        astrPayLoadFields(18) = oTxInfo.strTrack2Data
                    Else
                        astrPayLoadFields(18) = ""
                    End If

                Case Else
                    astrPayLoadFields(14) = oTxInfo.strPan
                    astrPayLoadFields(15) = oTxInfo.strStartDate
                    astrPayLoadFields(16) = oTxInfo.strExpiryDate
                    astrPayLoadFields(17) = oTxInfo.strIssueNo
                    If Not bBuildingPrCsvPacket Then
                        astrPayLoadFields(18) = oTxInfo.strTrack2Data
                    Else
                        astrPayLoadFields(18) = ""
                    End If

            End Select


            bDone = False
            ' PAN protection runs only when building the CSV packet. A PAN that already contains
            ' ":" is left alone, because both protected forms written below put a colon after the
            ' key index. Without this check, an already protected PAN would be protected again.
            If bBuildingPrCsvPacket And VB6Wrapper.Instr(oTxInfo.strPan, ":") = 0 Then
                oPrEncFile = New TPrEncryptionKeyFile

                ' If the key file cannot be read, its error is copied up and bDone stops the
                ' packet from being built. The function then returns 1 and strPacket is left
                ' unchanged.
                If oPrEncFile.ReadConfiguration(_session.Parameters.strEncryptionKeyFileLocation) <> 0 Then
                    m_strErrorMessage = oPrEncFile.strErrorMessage
                    m_lErrorCode = oPrEncFile.lErrorCode
                    bDone = True
                Else
                    ' The key file must load even on this EMV path, because it is read before the
                    ' TLV check. When cardholder TLV data is present, the PAN is masked rather
                    ' than encrypted.
                    If _session.GetCardHolderTlvData().Length > 0 Then
                        'EMV transaction
                        astrPayLoadFields(14) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(astrPayLoadFields(14))
                    Else
                        ' In this mode the card number itself is dropped from field 14. It is
                        ' replaced by a marker, the key index and the key text.
                        If _session.Parameters.bStoreOfflineTxsOnPed And _session.Parameters.lE2EEMode = Library.PrClient.PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DONTPRINTPANINOFFLINEMODE Then
                            astrPayLoadFields(14) = "SM:" & oPrEncFile.lKeyIndex & ":" & oPrEncFile.strKey
                        Else
                            oEncrypt = New Zenvito.Library.Encryption.Rsa

                            ' On failure, the encryption error text is kept and the code is set to
                            ' 30068. bDone then stops the packet from being built.
                            If oEncrypt.Encrypt(oPrEncFile.strKey, astrPayLoadFields(14), strEncPan) <> 0 Then
                                m_strErrorMessage = oEncrypt.ErrorInformation.ErrorMessage
                                m_lErrorCode = 30068
                                bDone = True
                            Else
                                ' The stored form is the key index, a colon, then the encrypted
                                ' text. For example, key index 3 gives "3:" followed by strEncPan.
                                ' That colon is what the check above relies on.
                                astrPayLoadFields(14) = oPrEncFile.lKeyIndex & ":" & strEncPan
                            End If
                        End If
                    End If
                End If
            End If

            ' Everything down to the packet build is skipped once bDone is set. In that case
            ' BuildPrSaveRequest stays 1.
            If Not bDone Then
                ' either there is already an encrypted PAN we are reading for reporting or
                ' we have just gone through the above code and encrypted it. Return fail if 
                ' there was an error
                ' **************************************************************************
                If bBuildingPrCsvPacket Then
                    ' The CSV packet always blanks CV2 status, CVV, postcode and address digits,
                    ' whatever oTxInfo holds.
                    astrPayLoadFields(19) = ""
                    astrPayLoadFields(20) = ""
                    astrPayLoadFields(21) = ""
                    astrPayLoadFields(22) = ""
                Else
                    astrPayLoadFields(19) = GetCv2StatusTypeStr(oTxInfo.lCV2Status)
                    astrPayLoadFields(20) = oTxInfo.strCVV
                    astrPayLoadFields(21) = oTxInfo.strPostalCode
                    astrPayLoadFields(22) = oTxInfo.strAddressDigits
                End If

                ' Always user reference 1
                astrPayLoadFields(23) = oTxInfo.strUserRef1
                ' Always user reference 2
                astrPayLoadFields(24) = oTxInfo.strUserRef2
                ' User reference three new for phoenix
                astrPayLoadFields(25) = oTxInfo.strUserRef3
                ' User reference four new for phoenix
                astrPayLoadFields(26) = oTxInfo.strUserRef4
                'Card Scheme from PR
                astrPayLoadFields(27) = oTxInfo.strScheme
                ' Always auth code
                astrPayLoadFields(30) = oTxInfo.strAuthCode
                ' Always message
                astrPayLoadFields(31) = oTxInfo.strMessage
                ' Always auth source
                astrPayLoadFields(32) = GetAuthSourceTypeStr(oTxInfo.lAuthSource)
                ' Always response code
                astrPayLoadFields(33) = GetResponseCodeTypeStr(oTxInfo.lResponseCode)
                ' Always updated cardholder name
                astrPayLoadFields(34) = VB6Wrapper.Iif(oTxInfo.bExternalEmvTransaction, oTxInfo.strCardHolderName, "")
                ' Always terminal ID
                astrPayLoadFields(28) = oTxInfo.strTerminalID
                ' Allways merchant number
                astrPayLoadFields(29) = oTxInfo.strMerchantNo
                ' Always which CVM was used
                Select Case oTxInfo.lCustomerVerification
                    ' This mapping covers only four methods. Cardholder device and no verification
                    ' give an empty field here, whereas GetCvmTypeStr returns "D" and "X" for
                    ' them.
                    Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
                        astrPayLoadFields(35) = "S"
                    Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN
                        astrPayLoadFields(35) = "N"
                    Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                        astrPayLoadFields(35) = "F"
                    Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                        astrPayLoadFields(35) = "B"
                    Case Else
                        astrPayLoadFields(35) = ""
                End Select

                ' Card Holder Authentication Information
                astrPayLoadFields(36) = oTxInfo.strEmvApplicationLabel       ' Maestro Application Label
                astrPayLoadFields(37) = oTxInfo.strEmvPreferredApplicationLabel   ' Maestro Preferred Application Label
                astrPayLoadFields(38) = oTxInfo.strEmvApplicationIdentifier   ' Maestro Application Identifier 
                astrPayLoadFields(40) = oTxInfo.strEmvTransCryptogram     ' Cardholder Cryptogram or (AAC for rejected) or (ARQC fro Visa at this stage)
                astrPayLoadFields(41) = oTxInfo.strEmvResponseCode     ' Base64 Response Code where High 9 bits Response code in hex and LS 3 bits are Transaction Outcome Indicator   
                astrPayLoadFields(42) = oTxInfo.strEmvCryptogramAmount     ' Cryptogram Amount 
                astrPayLoadFields(43) = oTxInfo.strEmvCryptogramTransType     ' Cryptogram Transaction Type 
                astrPayLoadFields(44) = oTxInfo.strEmvTerminalTransDate     ' Transaction Date 
                astrPayLoadFields(45) = oTxInfo.strEmvAip     ' Application Interchange Profile 
                astrPayLoadFields(46) = oTxInfo.strEmvAtc     ' Application Transaction Counter 
                astrPayLoadFields(47) = oTxInfo.strEmvUnpredictableNumber    ' Unpredictable number 
                astrPayLoadFields(48) = oTxInfo.strEmvTvr      ' Terminal Verification Result 
                astrPayLoadFields(49) = oTxInfo.strEmvIad      ' Issuer Application Data 
                astrPayLoadFields(50) = oTxInfo.strEmvAuc     ' Application Usage Control
                astrPayLoadFields(51) = oTxInfo.strEmvCid      ' Card Information Data
                astrPayLoadFields(52) = oTxInfo.strEmvCvmr      ' Cust Verif Method Result 
                astrPayLoadFields(53) = oTxInfo.strEmvAppVersion      ' App Version Number
                astrPayLoadFields(54) = oTxInfo.strEmvTsi          ' Transaction Status Information
                astrPayLoadFields(55) = oTxInfo.strEmvTerminalType        ' Terminal Type
                astrPayLoadFields(56) = oTxInfo.strEmvTerminalCapabilities    ' Terminal Capabilities
                astrPayLoadFields(57) = oTxInfo.strEmvIacDenial       'Issuer Action Code-Denial
                astrPayLoadFields(58) = oTxInfo.strEmvIacOnline       'Issuer Action Code-Online
                astrPayLoadFields(59) = oTxInfo.strEmvIacDefault      'Issuer Action Code-Default
                astrPayLoadFields(60) = oTxInfo.strEmvDfName      'Dedicated File Name
                astrPayLoadFields(39) = oTxInfo.strEmvPanSequenceNo   'Card sequence number: Field 23 from ICC data to add clarity to debugging cases where two cards share the same PAN
                'Store the Pos Device side( tender manager) siognature file number incrementing continously
                astrPayLoadFields(61) = oTxInfo.strClientSequenceNumber
                ' new for telco field, This field is set if there is a certain type of event to track eg failure or cancelled so that the transcation amoutn and 
                ' signature can be recovered for payment
                ' if we want to retry multiple payments we will also  need to know the transrefnumber so we have added it to the packet., as the push via web 
                ' method always always does a single record try only 
                astrPayLoadFields(62) = GetTfsStatusStr(oTxInfo.lTfsStatus)
                astrPayLoadFields(63) = oTxInfo.strEmvIssuerKeyIndex

                'V4.0 (Security Fields)
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_7 Then
                    ' This block writes indices 64 to 70, so the field count chosen above must be
                    ' at least 70 for any version that reaches it.
                    astrPayLoadFields(64) = "" ' Previous field #61 was disabled
                    astrPayLoadFields(65) = GetSecurityAttemptStr(oTxInfo.lSecurityAttempted)
                    astrPayLoadFields(66) = GetSecurityResultStr(oTxInfo.lSecurityResult)
                    astrPayLoadFields(67) = oTxInfo.strRegistrationNo
                    astrPayLoadFields(68) = ""
                    astrPayLoadFields(69) = oTxInfo.strPetrolProductInfo
                    astrPayLoadFields(70) = oTxInfo.strExtraFuelInfo
                End If
                'V5.0
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_8 _
	            Then astrPayLoadFields(71) = oTxInfo.strBankNetReference
                ' Maestro offline
                'V6.0
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v3_9 Then
                    astrPayLoadFields(72) = oTxInfo.strAvailableOfflineSpend
                    astrPayLoadFields(73) = oTxInfo.strCardHolderAuthentication
                End If

                ' Indices 74 to 76 are all set here, and 74 and 75 are always empty.
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_3 Then
                    astrPayLoadFields(76) = oTxInfo.strEmvFormfactor
                    astrPayLoadFields(75) = ""
                    astrPayLoadFields(74) = ""
                End If
                
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_4 Then
                    astrPayLoadFields(77) = ""
                End If


                ' Field 80 carries the same TLV data whose presence chose masking over encryption
                ' for field 14 above.
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6 Then
                    ' ApacsTransactionNumber(6), Additional Dcc Info, CardHolder TLV data, Used when there is a Continuation APDU
                    astrPayLoadFields(78) = oTxInfo.strApacs30MessageNumber
                    astrPayLoadFields(79) = oTxInfo.strExtraDccInfo
                    astrPayLoadFields(80) = _session.GetCardHolderTlvData()
                    astrPayLoadFields(81) = _session.GetpedSerialNumber()
                    astrPayLoadFields(82) = _session.GetpedPtid()
                End If

                ' Emv Cust Exc Data, Issuer Script Resuls
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_7 Then
                    astrPayLoadFields(83) = oTxInfo.strEmvCustomerExclusiveData
                    astrPayLoadFields(84) = oTxInfo.strEmvissuerScriptResult
                End If

                ' BatchNumber
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_1 Then
                    astrPayLoadFields(85) = oTxInfo.BatchNumber
                    astrPayLoadFields(86) = oTxInfo.EmvVisaTTQ
                    astrPayLoadFields(87) = oTxInfo.ClientBatchNumber
                End If

                ' Fields 88 to 92 are always sent empty. They need a count of at least 92, which
                ' only the 93 from the Case Else gives.
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v10_0 Then
                    astrPayLoadFields(88) = ""
                    astrPayLoadFields(89) = ""
                    astrPayLoadFields(90) = ""
                    astrPayLoadFields(91) = ""
                    astrPayLoadFields(92) = ""
                End If

                ' Build the Csv payload packet
                If cCsv.BuildPacket(astrPayLoadFields, lNoOfSaveReqPayloadFlds, strPacket) <> 0 Then
                    m_strErrorMessage = "Error building PayRouter Save Request Payload Packet"
                    m_lErrorCode = ERRNO_PRPAYLOADPACKET_BUILDSAVEREQPKT
                Else
                    '**********************************************************************************************************************
                    ' Assume success
                    BuildPrSaveRequest = 0
                End If
            End If

        Catch e As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildPrSaveRequest() Failed - " & e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrSaveRequest = 1
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function BreakOutPrSaveResponse(ByRef oTxInfo As PRClientTransInfo, ByVal strPacket As String) As Integer
        Dim astrPayLoadFields(0) As String
        Dim uNoOfPayLoadFields As Short
        Dim cCsv As Common.CSVRecord
        Dim lMinNoOfPayLoadFieldsInResp As Integer = 0

        Try
            BreakOutPrSaveResponse = 1

            cCsv = New Common.CSVRecord

            ' Each minimum is one more than the highest index read for that version. For example,
            ' v6_4 reads index 8 so it needs 9, and v5_6 reads indices 4 and 5 so it needs 6. A
            ' new field read for a version needs its minimum raised in step.
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_4 Then
                lMinNoOfPayLoadFieldsInResp = 9
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_3 Then
                lMinNoOfPayLoadFieldsInResp = 8
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_2 Then
                lMinNoOfPayLoadFieldsInResp = 7
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                lMinNoOfPayLoadFieldsInResp = 6
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_0 Then
                lMinNoOfPayLoadFieldsInResp = 4
            Else
                lMinNoOfPayLoadFieldsInResp = 3
            End If


            ' break out the save field and put in the transinfo object
            If cCsv.BreakOutFields(astrPayLoadFields, uNoOfPayLoadFields, strPacket) <> 0 Then
                m_strErrorMessage = "Error breaking out PayRouter Save Response Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTSAVEPKT
            ElseIf uNoOfPayLoadFields < lMinNoOfPayLoadFieldsInResp Then
                m_strErrorMessage = "Too few fields in PayRouter Save Response Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_SAVEPKTTOOFEWFIELDS
            Else
                ' Surrounding spaces are trimmed before conversion; the other fields are stored as
                ' received.
                oTxInfo.lTransRefNo = Common.TextUtils.ConvertToInt(VB6Wrapper.Trim(astrPayLoadFields(0)))
                oTxInfo.strReceiptCryptogram = astrPayLoadFields(2)

                SetPrintingInfo(oTxInfo, astrPayLoadFields(1))

                ' Transaction Instruction trigger
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_0 Then
                    oTxInfo.InstructionTrigger = astrPayLoadFields(3)
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_6 Then
                    ' Transaction Pan replacement token
                    ' Merchant Reference Number
                    oTxInfo.strToken = astrPayLoadFields(5)
                    ' A host value of "0" means no merchant reference and is stored as empty. Any
                    ' other value, including empty, is stored as it is.
                    If astrPayLoadFields(4) = "0" Then
                        oTxInfo.MerchantReferenceNumber = ""
                    Else
                        oTxInfo.MerchantReferenceNumber = astrPayLoadFields(4)
                    End If
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_2 Then
                    oTxInfo.TransactionUniqueId = astrPayLoadFields(6)
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_3 Then
                    oTxInfo.TrackingToken = astrPayLoadFields(7)
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_4 Then
                    oTxInfo.HostDateAndTime = astrPayLoadFields(8)
                End If


                ' Assume success
                BreakOutPrSaveResponse = 0
            End If


        Catch e As Exception
            m_strErrorMessage = "TPRPayloadPacket.BreakOutPrSaveResponse() Failed - " & e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPrSaveResponse = 1
        End Try
    End Function

    Private Function BuildPrSaveResponse(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String) As Integer
        Dim astrPayLoadFields(2) As String
        Dim cCsv As Common.CSVRecord
        Dim strReceiptInfo As String = ""

        Try
            BuildPrSaveResponse = 1

            cCsv = New Common.CSVRecord

            ' The layout is the reference number, the receipt info, then the receipt cryptogram.
            ' These are the same three fields BreakOutPrSaveResponse reads at indices 0 to 2.
            astrPayLoadFields(0) = CStr(oTxInfo.lTransRefNo)
            BuildReceiptInfoString(oTxInfo, strReceiptInfo)
            astrPayLoadFields(1) = strReceiptInfo
            astrPayLoadFields(2) = oTxInfo.strReceiptCryptogram
            ' The count 3 is passed for the three slots 0 to 2, as the cancel response does.
            cCsv.BuildPacket(astrPayLoadFields, 3, strPacket)

            '**********************************************************************************************************************
            ' Assume success
            BuildPrSaveResponse = 0
        Catch e As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildPrSaveResponse() Failed - " & e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrSaveResponse = 1
        End Try
    End Function

    Private Function BuildPrCancelRequest(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String) As Integer
        Try
            ' It couldn't be easier
            strPacket = CStr(oTxInfo.lTransRefNo)

            ' Assume success
            BuildPrCancelRequest = 0
        Catch e As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildPrCancelRequest() Failed - " & e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrCancelRequest = 1
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function BreakOutPrCancelResponse(ByRef oTxInfo As PRClientTransInfo, ByVal strPacket As String) As Integer
        Dim astrPayLoadFields(0) As String
        Dim uNoOfPayLoadFields As Short
        Dim cCsv As Common.CSVRecord

        Try
            BreakOutPrCancelResponse = 1

            cCsv = New Common.CSVRecord

            ' break out the cancel response fields
            If cCsv.BreakOutFields(astrPayLoadFields, uNoOfPayLoadFields, strPacket) <> 0 Then
                m_strErrorMessage = "Error breaking out PayRouter Cancel Response Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTCANCELPKT
            ElseIf uNoOfPayLoadFields < 3 Then
                m_strErrorMessage = "Too few fields in PayRouter Cancel Response Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_CANCELPKTTOOFEWFIELDS
            Else
                ' Authorisation source and response code
                Select Case VB6Wrapper.UCase(astrPayLoadFields(0))
                    Case "O"
                        oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_ONLINEAUTH
                    Case Else
                        oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH
                End Select

                ' Always reference telephone number
                oTxInfo.strRefTelNo = VB6Wrapper.Trim(astrPayLoadFields(1))

                ' Always displayed message
                oTxInfo.strMessage = VB6Wrapper.Trim(astrPayLoadFields(2))

                ' Assume success
                BreakOutPrCancelResponse = 0
            End If

        Catch e As Exception
            m_strErrorMessage = "TPRPayloadPacket.BreakOutPrCancelResponse() Failed - " & e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPrCancelResponse = 1
        End Try
    End Function

    Private Function BuildPrCancelResponse(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String) As Integer
        ' The array has three slots, 0 to 2, in the order auth source, reference telephone number,
        ' message. This matches what BreakOutPrCancelResponse reads.
        Dim astrPayLoadFields(2) As String
        Dim cCsv As Common.CSVRecord

        Try
            BuildPrCancelResponse = 1

            cCsv = New Common.CSVRecord

            ' Always authorisation source
            Select Case oTxInfo.lAuthSource
                Case PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_ONLINEAUTH : astrPayLoadFields(0) = "O"
                ' Every source other than online is written as "N". Read back by
                ' BreakOutPrCancelResponse, it becomes a device-generated authorisation.
                Case Else : astrPayLoadFields(0) = "N"
            End Select
            ' Always reference telephone number
            astrPayLoadFields(1) = oTxInfo.strRefTelNo
            ' Always displayed message
            astrPayLoadFields(2) = oTxInfo.strMessage

            ' The count 3 is passed for the three slots 0 to 2.
            cCsv.BuildPacket(astrPayLoadFields, 3, strPacket)

            '**********************************************************************************************************************
            ' Assume success
            BuildPrCancelResponse = 0
        Catch e As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildPrCancelResponse() Failed - " & e.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrCancelResponse = 1
        End Try
    End Function

End Class
