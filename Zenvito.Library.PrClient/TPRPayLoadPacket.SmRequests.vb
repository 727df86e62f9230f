' Turns single-character codes into display text, builds comma-separated request packets for the
' Smart Manager open card, add amount, pre-online and close card steps, and parses the open card
' and add amount responses back into the transaction. Packet builders read fields from a
' PRClientTransInfo and a TPRExtraPacketData and choose how many fields to send from the session's
' Smart Manager protocol version. Response parsers write the parsed values back into those same
' objects and pass cardholder TLV data on to the session. Every builder and parser returns 0 on
' success and 1 on failure, and on failure it records the reason in the shared m_strErrorMessage
' and m_lErrorCode fields.
Imports Zenvito.Library.Common
Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Zenvito.Library.Communications
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Encryption

Partial Friend Class TPRPayLoadPacket

    ''' <summary>
    ''' Maps a code to readable text for the chosen field. The result is preset to strID, so an
    ''' unknown field or unlisted code comes back unchanged: transaction type "F" gives "Refund",
    ''' and transaction type "X" gives "X". The same letter means different things in different
    ''' fields ("A" is "Sale" as a transaction type but "Authorised" as a response code), so lField
    ''' decides the meaning.
    ''' </summary>
    Public Function ConvertFieldIdToVerbose(ByVal lField As PRPAYLOADPACKET_FIELDIDTOVERBOSE, ByVal strID As String) As String

        Try

            ' Preset the raw code so that every path that matches nothing still returns a value.
            ConvertFieldIdToVerbose = strID

            Select Case lField
                Case PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_TRANSTYPE
                    ' Codes H to M, P and Z are the cancelled counterparts of the other
                    ' transaction types.
                    Select Case strID
                        Case "A"
                            ConvertFieldIdToVerbose = "Sale"
                        Case "B"
                            ConvertFieldIdToVerbose = "Sale With Cash"
                        Case "C"
                            ConvertFieldIdToVerbose = "Cash Advance"
                        Case "D"
                            ConvertFieldIdToVerbose = "Pre-Auth Sale"
                        Case "E"
                            ConvertFieldIdToVerbose = "Final Sale"
                        Case "F"
                            ConvertFieldIdToVerbose = "Refund"
                        Case "G"
                            ConvertFieldIdToVerbose = "Cheque Auth"
                        Case "N"
                            ConvertFieldIdToVerbose = "Pre-Auth Refund"
                        Case "O"
                            ConvertFieldIdToVerbose = "Final Refund"
                        Case "Q"
                            ConvertFieldIdToVerbose = "Gratuity"
                        Case "H"
                            ConvertFieldIdToVerbose = "Cancelled Sale"
                        Case "I"
                            ConvertFieldIdToVerbose = "Cancelled Sale With Cash"
                        Case "J"
                            ConvertFieldIdToVerbose = "Cancelled Cash Advance"
                        Case "K"
                            ConvertFieldIdToVerbose = "Cancelled Cheque Auth"
                        Case "L"
                            ConvertFieldIdToVerbose = "Cancelled Refund"
                        Case "M"
                            ConvertFieldIdToVerbose = "Cancelled Pre-Auth Sale"
                        Case "P"
                            ConvertFieldIdToVerbose = "Cancelled Pre-Auth Refund"
                        Case "Y"
                            ConvertFieldIdToVerbose = "Payment"
                        Case "Z"
                            ConvertFieldIdToVerbose = "Cancelled Payment"
                    End Select
                Case PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_DATAENTRY
                    Select Case strID
                        Case "K"
                            ConvertFieldIdToVerbose = "Keyed"
                        Case "S"
                            ConvertFieldIdToVerbose = "Swiped"
                        Case "D"
                            ConvertFieldIdToVerbose = "Dipped"
                        Case "N"
                            ConvertFieldIdToVerbose = "None"
                    End Select
                Case PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_TRANSMODE
                    Select Case strID
                        Case "M"
                            ConvertFieldIdToVerbose = "Mail Order"
                        Case "P"
                            ConvertFieldIdToVerbose = "Customer Present"
                        Case "E"
                            ConvertFieldIdToVerbose = "Electronic"
                        Case "C"
                            ConvertFieldIdToVerbose = "Continuous Authority"
                    End Select
                Case PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_AUTHSRC
                    Select Case strID
                        Case "0"
                            ConvertFieldIdToVerbose = "Locally Generated"
                        Case "1"
                            ConvertFieldIdToVerbose = "Online to Acquirer"
                        Case "2"
                            ConvertFieldIdToVerbose = "Voice to Acquirer"
                        Case "3"
                            ConvertFieldIdToVerbose = "Stand-in Floor limit"
                        Case "4"
                            ConvertFieldIdToVerbose = "Pre-authorised"
                    End Select
                Case PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_RESPCODE
                    Select Case strID
                        Case "A"
                            ConvertFieldIdToVerbose = "Authorised"
                        Case "R"
                            ConvertFieldIdToVerbose = "Referred"
                        Case "D"
                            ConvertFieldIdToVerbose = "Declined"
                        Case "U"
                            ConvertFieldIdToVerbose = "Unconfirmed"
                    End Select
            End Select

        Catch ex As Exception
            ' Any exception falls back to the raw code rather than failing the caller.
            ConvertFieldIdToVerbose = strID
        End Try

    End Function

    ''' <summary>
    ''' Copies the merchant (MC) and customer (CC) receipt print options from the transaction into a
    ''' TPRClientReceiptInfo, which writes the serialised form into strReceiptInfo. Returns 0 on
    ''' success and 1 on an exception.
    ''' </summary>
    Private Function BuildReceiptInfoString(ByRef oTxInfo As PRClientTransInfo, ByRef strReceiptInfo As String) As Integer

        Try

            Dim oRInfo As New TPRClientReceiptInfo

            oRInfo.bMerchantReceipt = oTxInfo.bPrintMerchantReceipt
            ' PAN printing is turned on only for a positive character count. For example,
            ' iMCPANChars = 4 gives bMerchPan True with length 4, while 0 turns PAN printing off.
            oRInfo.bMerchPan = VB6Wrapper.Iif(oTxInfo.iMCPANChars > 0, True, False)
            oRInfo.lMerchPanLength = oTxInfo.iMCPANChars
            ' The flag is inverted: a right-justify setting of True becomes a left flag of False.
            oRInfo.bMerchPanLeft = (Not oTxInfo.bMCRJustify)
            oRInfo.bMerchIssueNo = oTxInfo.bMCPrintIssueNo
            oRInfo.bMerchExpiryDate = oTxInfo.bMCPrintExpDate
            oRInfo.bMerchStartDate = oTxInfo.bMCPrintStartDate
            oRInfo.bMerchGratuity = oTxInfo.bMCPrintGratuityLine
            oRInfo.bMerchSignature = oTxInfo.bMCPrintSignatureLine
            oRInfo.bMerchCustName = oTxInfo.bMCPrintCustomerName

            oRInfo.bCustomerReceipt = oTxInfo.bPrintCustomerReceipt
            oRInfo.bCustPan = VB6Wrapper.Iif(oTxInfo.iCCPANChars > 0, True, False)
            oRInfo.lCustPanLength = oTxInfo.iCCPANChars
            oRInfo.bCustPanLeft = (Not oTxInfo.bCCRJustify)
            oRInfo.bCustIssueNo = oTxInfo.bCCPrintIssueNo
            oRInfo.bCustExpiryDate = oTxInfo.bCCPrintExpDate
            oRInfo.bCustStartDate = oTxInfo.bCCPrintStartDate
            oRInfo.bCustGratuity = oTxInfo.bCCPrintGratuityLine
            oRInfo.bCustSignature = oTxInfo.bCCPrintSignatureLine
            oRInfo.bCustCustName = oTxInfo.bCCPrintCustomerName

            oRInfo.BuildReceiptInfo(strReceiptInfo)

            BuildReceiptInfoString = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildReceiptInfoString() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildReceiptInfoString = 1
        End Try

    End Function

    ''' <summary>
    ''' Builds the open card request. The field count depends on the protocol version: 4.6 and later
    ''' sends 9 fields, 4.0 to below 4.6 sends 8, and older versions send 7. Fields 0 to 6 are
    ''' always the reader index, data entry, transaction type, alphabetic and numeric currency
    ''' codes, currency exponent and total amount. For example, at version 4.0 the record has 8
    ''' fields, with force-online as field 7 and no random data.
    ''' </summary>
    Private Function BuildSmOpenCardRequest(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef strPacket As String) As Integer

        Dim lNumFields As Integer = 0
        Dim vArray() As String

        Try

            ' The result is preset to failure so that the early Exit Function on a packet error
            ' returns 1.
            BuildSmOpenCardRequest = 1

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                lNumFields = 9
            Else
                If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_0) Then
                    lNumFields = 8
                Else
                    lNumFields = 7
                End If
            End If

            ' Field positions are fixed by the version, so the array is sized to exactly
            ' lNumFields entries (indexes 0 to lNumFields - 1).
            ReDim vArray((lNumFields - 1))

            vArray(0) = CStr(oExtraInfo.lCardReaderIndex)
            vArray(1) = GetDataEntryTypeStr(oTxInfo.lDataEntry)

            vArray(2) = GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)

            vArray(3) = oTxInfo.strISOCode
            vArray(4) = oExtraInfo.strIsoCurrCodeNumeric
            vArray(5) = CStr(oTxInfo.lCurrencyExponent)

            ' The total is the integer sum of the three amount strings. For example, sale "1000",
            ' cash "500" and gratuity "0" give "1500".
            vArray(6) = CStr(Zenvito.Library.Common.TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + Zenvito.Library.Common.TextUtils.ConvertToInt(oTxInfo.strCashAmount) + Zenvito.Library.Common.TextUtils.ConvertToInt(oTxInfo.strGratuity)) ' sale+cash+gratuity

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_0) Then
                vArray(7) = GetForceOnlineTypeStr(oTxInfo.lForceOnline)
            End If

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                vArray(8) = oTxInfo.strRandomData2
            End If

            ' BuildPacket returns a true value on failure, and strPacket is then not treated as a
            ' result.
            If (New CSVRecord().BuildPacket(vArray, lNumFields, strPacket)) Then
                m_strErrorMessage = "Error building Smart Manager open card request packet"
                m_lErrorCode = 30096 ' maintain this value with PR_ErrorCode
                Exit Function
            End If

            BuildSmOpenCardRequest = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildSmOpenCardRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildSmOpenCardRequest = 1
        End Try

    End Function

    ''' <summary>
    ''' Builds the add amount request. Version 9.1 and later sends 13 fields, 4.6 to below 9.1 sends
    ''' 12, and older versions send 11. The fields are assigned out of index order, and only the
    ''' index decides where each value lands in the packet. Unlike the open card request, the
    ''' alphabetic currency code sits at index 7 and the numeric code at index 8, and the amounts go
    ''' as three separate strings rather than one total.
    ''' </summary>
    Private Function BuildSmAddAmountRequest(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef strPacket As String) As Integer

        Dim lNumFields As Integer = 0
        Dim vArray() As String

        Try

            BuildSmAddAmountRequest = 1

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_1) Then
                lNumFields = 13
            Else
                If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                    lNumFields = 12
                Else
                    lNumFields = 11
                End If
            End If

            ReDim vArray((lNumFields - 1))

            vArray(2) = GetForceOnlineTypeStr(oTxInfo.lForceOnline)

            vArray(4) = oTxInfo.strSaleAmount
            vArray(5) = oTxInfo.strCashAmount
            vArray(6) = oTxInfo.strGratuity

            vArray(0) = CStr(oExtraInfo.lCardReaderIndex)
            vArray(1) = GetDataEntryTypeStr(oTxInfo.lDataEntry)

            vArray(3) = GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)

            vArray(8) = oExtraInfo.strIsoCurrCodeNumeric
            vArray(7) = oTxInfo.strISOCode
            vArray(9) = CStr(oTxInfo.lCurrencyExponent)
            ' Now is read once so that the date half and time half of the timestamp come from the
            ' same instant. Two separate reads could straddle midnight and pair one day's date
            ' with the next day's time.
            Dim dtNow As Date = DateTime.Now
            ' Produces a 14-character local timestamp, from a four-digit year down to seconds,
            ' with no separator.
            vArray(10) = VB6Wrapper.Format(dtNow, "yyyyMMdd") & VB6Wrapper.Format(dtNow, "HHmmss")

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                vArray(11) = oTxInfo.strRandomData2
            End If

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_1) Then
                ' At version 9.1 and later the last field is sent empty.
                vArray(12) = ""
            End If

            If (New CSVRecord().BuildPacket(vArray, lNumFields, strPacket)) Then
                m_strErrorMessage = "Error building Smart Manager add amount request packet"
                m_lErrorCode = 30099 ' maintain this value with PR_ErrorCode
                Exit Function
            End If

            BuildSmAddAmountRequest = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildSmAddAmountRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildSmAddAmountRequest = 1
        End Try

    End Function

    ''' <summary>
    ''' Builds the three-field pre-online request: reader index, floor limit, and a flag that is "0"
    ''' for the three refund transaction types and "1" for every other type. The field count does
    ''' not depend on the protocol version.
    ''' </summary>
    Private Function BuildSmPreOnlineRequest(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef strPacket As String) As Integer

        Dim vArray(0 To 2) As String

        Try

            BuildSmPreOnlineRequest = 1

            vArray(0) = CStr(oExtraInfo.lCardReaderIndex)

            vArray(1) = CStr(oExtraInfo.lFloorLimit)
            Select Case oTxInfo.lTransactionType
                Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND, _
                    PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTH_REFUND, _
                    PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINAL_REFUND
                    vArray(2) = "0"
                Case Else
                    vArray(2) = "1"
            End Select

            If (New CSVRecord().BuildPacket(vArray, 3, strPacket)) Then
                m_strErrorMessage = "Error building Smart Manager pre-online request packet"
                m_lErrorCode = 30102 ' maintain this value with PR_ErrorCode
                Exit Function
            End If

            BuildSmPreOnlineRequest = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildSmPreOnlineRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildSmPreOnlineRequest = 1
        End Try

    End Function

    Private Function BuildSmAuthResponseRequest(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef strPacket As String) As Integer

        Dim vArray(0 To 4) As String

        Try

            BuildSmAuthResponseRequest = 1

            BuildSmAuthResponseRequest = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildSmAuthResponseRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildSmAuthResponseRequest = 1
        End Try

    End Function

    ''' <summary>
    ''' Builds the close card request. Version 7.1 and later sends 10 fields, 5.8 to below 7.1 sends
    ''' 9, 4.6 to below 5.8 sends 4, and older versions send 3. For example, at 5.8 the record is
    ''' reader index, response code, auth source, fuel validation results, EMV issuer auth data,
    ''' issuer script data, auth code, EMV response code and message.
    ''' </summary>
    Private Function BuildSmCloseCardRequest(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef strPacket As String) As Integer

        Dim lNumFields As Integer = 0
        Dim vArray() As String

        Try

            BuildSmCloseCardRequest = 1

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_1) Then
                lNumFields = 10
            Else
                If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_8) Then
                    lNumFields = 9
                Else
                    If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                        lNumFields = 4
                    Else
                        lNumFields = 3
                    End If
                End If
            End If

            ReDim vArray((lNumFields - 1))

            vArray(0) = CStr(oExtraInfo.lCardReaderIndex)
            vArray(1) = GetResponseCodeTypeStr(oTxInfo.lResponseCode)
            vArray(2) = GetAuthSourceTypeStr(oTxInfo.lAuthSource)
            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                vArray(3) = oTxInfo.strFuelValidationResults
            End If

            ' Version 5.8 adds five fields at once, which is why the count jumps from 4 to 9.
            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_8) Then
                vArray(4) = oTxInfo.strEmvIssuerAuthData
                vArray(5) = oTxInfo.strEmvIssuerScriptData
                vArray(6) = oTxInfo.strAuthCode
                vArray(7) = oTxInfo.strEmvResponseCode
                vArray(8) = oTxInfo.strMessage
            End If

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_1) Then
                ' At version 7.1 and later the tenth field is sent empty.
                vArray(9) = ""
            End If

            If (New CSVRecord().BuildPacket(vArray, lNumFields, strPacket)) Then
                m_strErrorMessage = "Error building Smart Manager close card request packet"
                m_lErrorCode = 30105 ' maintain this value with PR_ErrorCode
                Exit Function
            End If

            BuildSmCloseCardRequest = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildSmCloseCardRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildSmCloseCardRequest = 1
        End Try

    End Function

    ''' <summary>
    ''' Answers a PIN bypass query with a bare response code string, not a CSV record. It also
    ''' writes the chosen code back into oTxInfo.lResponseCode, so the transaction itself records
    ''' authorised when bypass is allowed and declined otherwise. The parameter order differs from
    ''' the other builders, with strPacket before oExtraInfo.
    ''' </summary>
    Private Function BuildSmPinBypassResponse(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String, ByRef oExtraInfo As TPRExtraPacketData) As Integer

        Try

            BuildSmPinBypassResponse = 1

            oTxInfo.lResponseCode = (VB6Wrapper.Iif(oExtraInfo.bAllowPinBypass, PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED, PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED))

            strPacket = GetResponseCodeTypeStr(oTxInfo.lResponseCode)

            BuildSmPinBypassResponse = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BuildSmPinBypassResponse() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildSmPinBypassResponse = 1
        End Try

    End Function

    ''' <summary>
    ''' Splits the open card response into fields and copies them into the transaction. At least 7
    ''' fields are required. Field 6 sets force-online, and at version 4.6 and later field 7 is
    ''' handed to the session as cardholder TLV data.
    ''' </summary>
    Private Function BreakOutSmOpenCardResponse(ByRef oTxInfo As PRClientTransInfo, ByVal strPacket As String) As Integer

        Dim lNumFields As Short
        Dim vArray(0) As String

        Try

            BreakOutSmOpenCardResponse = 1

            ' BreakOutFields returns a true value on failure, and lNumFields then is not checked.
            If (New CSVRecord().BreakOutFields(vArray, lNumFields, strPacket)) Then
                m_strErrorMessage = "Error breaking out Smart Manager open card response packet"
                m_lErrorCode = 30097 ' maintain this value with PR_ErrorCode
                Exit Function
            End If
            If (lNumFields < 7) Then
                m_strErrorMessage = "Invalid number of fields in Smart Manager open card response packet"
                m_lErrorCode = 30098 ' maintain this value with PR_ErrorCode
                Exit Function
            End If

            ' An empty data entry field leaves the transaction's existing lDataEntry in place
            ' instead of converting an empty code.
            If (vArray(0) <> "") Then
                oTxInfo.lDataEntry = GetDataEntryTypeID(vArray(0))
            End If
            oTxInfo.strPan = vArray(1)
            oTxInfo.strTrack2Data = vArray(2)
            oTxInfo.strEmvApplicationIdentifier = vArray(3)
            oTxInfo.strEmvApplicationLabel = vArray(4)
            oTxInfo.strEmvPreferredApplicationLabel = vArray(5)
            oTxInfo.lForceOnline = GetForceOnlineTypeID(vArray(6))

            If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                _session.AddCardHolderTlvData(vArray(7), False)
            End If

            BreakOutSmOpenCardResponse = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BreakOutSmOpenCardResponse() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutSmOpenCardResponse = 1
        End Try

    End Function

    ''' <summary>
    ''' Splits the add amount response into the transaction and extra data. The two branches differ
    ''' only in the minimum field count they accept: 14 when E2EE mode is not disabled, and 12 when
    ''' it is disabled. Both map fields the same way: 0 data entry, 1 true data entry, 2 PAN, 3
    ''' track 2, 4 to 6 EMV application data, 7 cardholder name, 8 PAN sequence number, 10 expiry,
    ''' 12 force-online and 13 numeric currency code. Fields 9, 11 and 14 are not read.
    ''' </summary>
    Private Function BreakOutSmAddAmountResponse(ByRef oTxInfo As PRClientTransInfo, _
                                                 ByRef oExtraInfo As TPRExtraPacketData, _
                                                 ByVal strPacket As String) As Integer

        Dim lNumFields As Short
        Dim vArray(0) As String

        Try

            ' The E2EE setting comes from the session parameters, not from the packet.
            If (_session.Parameters.lE2EEMode <> PRClientParms.PRPARMS_E2EEMODE.PRPARMS_E2EE_DISABLED) Then

                BreakOutSmAddAmountResponse = 1

                If (New CSVRecord().BreakOutFields(vArray, lNumFields, strPacket)) Then
                    m_strErrorMessage = "Error breaking out Smart Manager add amount response packet"
                    m_lErrorCode = 30100 ' maintain this value with PR_ErrorCode
                    Exit Function
                End If
                If (lNumFields < 14) Then
                    m_strErrorMessage = "Invalid number of fields in Smart Manager add amount response packet"
                    m_lErrorCode = 30101 ' maintain this value with PR_ErrorCode
                    Exit Function
                End If

                ' The true data entry goes into oExtraInfo, separate from the data entry at field
                ' 0 that goes into the transaction. Either one is left unchanged when its field is
                ' empty.
                If (vArray(1) <> "") Then
                    oExtraInfo.lTrueDataEntry = GetDataEntryTypeID(vArray(1))
                End If

                If (vArray(0) <> "") Then
                    oTxInfo.lDataEntry = GetDataEntryTypeID(vArray(0))
                End If
                oTxInfo.strPan = vArray(2)
                oTxInfo.strTrack2Data = vArray(3)
                oTxInfo.strEmvApplicationIdentifier = vArray(4)
                oTxInfo.strEmvApplicationLabel = vArray(5)
                oTxInfo.strEmvPreferredApplicationLabel = vArray(6)

                oTxInfo.strExpiryDate = vArray(10)
                oTxInfo.lForceOnline = GetForceOnlineTypeID(vArray(12))

                oTxInfo.strCardHolderName = vArray(7)
                oTxInfo.strEmvPanSequenceNo = vArray(8)

                ' Replaces the numeric currency code in oExtraInfo, which is the value the open
                ' card and add amount builders send.
                oExtraInfo.strIsoCurrCodeNumeric = vArray(13)

                ' Version 4.6 and later adds the issuer key index, hardware info and cardholder
                ' TLV data at fields 15 to 17, and 5.0 and later adds the country code at field
                ' 18.
                If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                    oTxInfo.strEmvIssuerKeyIndex = vArray(15)
                    oTxInfo.strHardwareInfo = vArray(16)
                    _session.AddCardHolderTlvData(vArray(17), False)
                End If

                If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_0) Then
                    oTxInfo.strCountryCode = vArray(18)
                End If

                BreakOutSmAddAmountResponse = 0
                Exit Function

            Else

                ' The branch for disabled E2EE mode accepts a shorter response but parses the same
                ' field positions.
                BreakOutSmAddAmountResponse = 1

                If (New CSVRecord().BreakOutFields(vArray, lNumFields, strPacket)) Then
                    m_strErrorMessage = "Error breaking out Smart Manager add amount response packet"
                    m_lErrorCode = 30100 ' maintain this value with PR_ErrorCode
                    Exit Function
                End If
                ' Fewer than 12 fields is rejected with the same error code used in the E2EE
                ' branch.
                If (lNumFields < 12) Then
                    m_strErrorMessage = "Invalid number of fields in Smart Manager add amount response packet"
                    m_lErrorCode = 30101 ' maintain this value with PR_ErrorCode
                    Exit Function
                End If

                If (vArray(1) <> "") Then
                    oExtraInfo.lTrueDataEntry = GetDataEntryTypeID(vArray(1))
                End If

                If (vArray(0) <> "") Then
                    oTxInfo.lDataEntry = GetDataEntryTypeID(vArray(0))
                End If
                oTxInfo.strPan = vArray(2)
                oTxInfo.strTrack2Data = vArray(3)
                oTxInfo.strEmvApplicationIdentifier = vArray(4)
                oTxInfo.strEmvApplicationLabel = vArray(5)
                oTxInfo.strEmvPreferredApplicationLabel = vArray(6)

                oTxInfo.strExpiryDate = vArray(10)
                oTxInfo.lForceOnline = GetForceOnlineTypeID(vArray(12))

                oTxInfo.strCardHolderName = vArray(7)
                oTxInfo.strEmvPanSequenceNo = vArray(8)

                oExtraInfo.strIsoCurrCodeNumeric = vArray(13)

                If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_6) Then
                    oTxInfo.strEmvIssuerKeyIndex = vArray(15)
                    oTxInfo.strHardwareInfo = vArray(16)
                    _session.AddCardHolderTlvData(vArray(17), False)
                End If

                If (_session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_0) Then
                    oTxInfo.strCountryCode = vArray(18)
                End If

                BreakOutSmAddAmountResponse = 0
                Exit Function

            End If

        Catch ex As Exception
            ' Any exception in either branch, including one raised while reading fields, is
            ' reported as a trapped error with result 1.
            m_strErrorMessage = "TPRPayloadPacket.BreakOutSmAddAmountResponse() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            BreakOutSmAddAmountResponse = 1
        End Try

    End Function

End Class
