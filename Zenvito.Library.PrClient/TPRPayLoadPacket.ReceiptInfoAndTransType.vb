' Decodes a receipt-information response payload into a PRClientTransInfo object, and converts
' transaction types between their one-character wire codes and the PRTRANSINFO_TRANSTYPES enum.
' BreakOutPrReceiptInfoResponse splits the packet into fields with CSVRecord and checks the field
' count against a minimum that grows with the session's protocol version. It then copies each
' field by fixed position and finally hands field 36 to SetPrintingInfo, whose result becomes its
' own. Failures are reported through the class's shared m_strErrorMessage and m_lErrorCode plus a
' return value of 1. GetTransTypeStr encodes and GetTransTypeID decodes the type-code table, in
' which a cancelled transaction has its own letter.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports VB = Microsoft.VisualBasic

Imports Zenvito.Library.TransactionData
Imports Prosa = Zenvito.Library.PrClient

Partial Friend Class TPRPayLoadPacket
	'**************************************************************************
	' PRIVATE PROPERTIES / DATA
	'**************************************************************************
	
	'Error Description

    ' Receipt Details field identifiers


#Region "Receipt details "

	 ''' <summary>
	 ''' Fills oTxInfo in place from strPacket and returns 1 on a split failure, too few fields or
	 ''' any exception; otherwise it returns whatever SetPrintingInfo returns.
	 ''' </summary>
	 Private Function BreakOutPrReceiptInfoResponse(ByRef oTxInfo As Prosa.PRClientTransInfo, _
                                                         ByVal strPacket As String) As Integer

        ' strFields and lNoOfFields are passed to BreakOutFields, and the count check that follows
        ' is what guards the fixed index reads below.
        Dim strFields(0) As String
        Dim lNoOfFields As Short
        Dim iFieldsExpected As Integer

        Try
            ' Preset to 1 so that both error branches return failure without assigning again; only
            ' the success path overwrites it.
            BreakOutPrReceiptInfoResponse = 1

            ' VFF Payload fields
            Dim oCSV As New CSVRecord

            ' The minimum field count follows the protocol version, and the first test that passes
            ' wins. For version 30 the first true test is >= 24, giving 79 fields (indexes 0 to
            ' 78), which covers the token read at index 78 under the same version gate. For
            ' version 5 the count is 71, so the last unconditional read at index 70 is covered.
            If _session.Parameters.lPrProtocolVersion.Version >= 58 Then
                iFieldsExpected = 83
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= 52 Then
                iFieldsExpected = 82
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= 41 Then
                iFieldsExpected = 80
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= 24 Then
                iFieldsExpected = 79
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= 23 Then
                iFieldsExpected = 78
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= 14 Then
                iFieldsExpected = 77
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= 7 Then
                iFieldsExpected = 76
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= 6 Then
                iFieldsExpected = 72
            Else
                iFieldsExpected = 71
            End If

            ' Break out payload
            If oCSV.BreakOutFields(strFields, lNoOfFields, strPacket) <> 0 Then
                ' In both error branches oTxInfo is left unchanged and the function returns the
                ' preset 1.
                m_strErrorMessage = "Error breaking out PayRouter Save Response Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTSAVEPKT
            ElseIf lNoOfFields < iFieldsExpected Then
                m_strErrorMessage = "Too few fields in PayRouter Receipt Info Response Payload Packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_RECEIPTINFOPKTTOOFEWFIELDS
            Else

                ' Every field is taken by fixed position, so adding or removing a field in the
                ' wire layout shifts the meaning of every later index.
                oTxInfo.strTransactionDate = strFields(0)
                oTxInfo.strTransactionTime = strFields(1)

                ' Set the type and cancellation status
                oTxInfo.bTransactionCancelled = False

                ' Each cancelled letter maps to the same enum value as its uncancelled
                ' counterpart, and only bTransactionCancelled tells them apart. A code not listed
                ' here leaves lTransactionType at its previous value and the cancelled flag False.
                Select Case strFields(2)
                    Case "A" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
                    Case "B" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
                    Case "C" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
                    Case "D" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                    Case "E" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE
                    Case "F" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
                    Case "G" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH
                    Case "N" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                    Case "O" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND

                        ' Cancelled transactions
                    Case "H" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE : oTxInfo.bTransactionCancelled = True
                    Case "I" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC : oTxInfo.bTransactionCancelled = True
                    Case "J" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV : oTxInfo.bTransactionCancelled = True
                    Case "K" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH : oTxInfo.bTransactionCancelled = True
                    Case "L" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND : oTxInfo.bTransactionCancelled = True
                    Case "M" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE : oTxInfo.bTransactionCancelled = True
                    Case "P" : oTxInfo.lTransactionType = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND : oTxInfo.bTransactionCancelled = True
                End Select


                ' These coded fields are turned into numeric IDs by this class's lookup helpers,
                ' while most other fields are copied as raw text.
                oTxInfo.lDataEntry = GetDataEntryTypeID(strFields(3))
                oTxInfo.lTransactionMode = GetTransModeTypeID(strFields(4))
                oTxInfo.lForceOnline = GetForceOnlineTypeID(strFields(5))

                oTxInfo.strISOCode = strFields(6)
                ' Exponents are converted to integers with TextUtils.ConvertToInt, whereas the
                ' amounts below stay strings exactly as received.
                oTxInfo.lCurrencyExponent = TextUtils.ConvertToInt(strFields(7))


                oTxInfo.strDccCurrCode = strFields(8)
                oTxInfo.lDccCurrencyExponent = TextUtils.ConvertToInt(strFields(9))
                oTxInfo.strExchangeRate = strFields(10)

                ' The sale, cash, gratuity and DCC amounts are stored unparsed, so any formatting
                ' or scaling by exponent is left to the consumer.
                oTxInfo.strSaleAmount = strFields(11)
                oTxInfo.strCashAmount = strFields(12)
                oTxInfo.strGratuity = strFields(13)
                oTxInfo.strDccAmount = strFields(14)
                oTxInfo.lDccStatus = GetDccStatusID(strFields(15))

                oTxInfo.strPan = strFields(16)

                ' A start date of "0000" means no start date and is stored as an empty string; any
                ' other value is kept as sent.
                If strFields(17) = "0000" Then
                    oTxInfo.strStartDate = ""
                Else
                    oTxInfo.strStartDate = strFields(17)
                End If

                oTxInfo.strExpiryDate = strFields(18)
                oTxInfo.strIssueNo = strFields(19)
                oTxInfo.strAddressDigits = strFields(20)

                oTxInfo.strUserRef1 = strFields(21)
                oTxInfo.strUserRef2 = strFields(22)
                oTxInfo.strUserRef3 = strFields(23)
                oTxInfo.strUserRef4 = strFields(24)
                oTxInfo.strScheme = strFields(25)
                oTxInfo.strTerminalID = strFields(26)
                oTxInfo.strEmvApplicationIdentifier = strFields(27)
                oTxInfo.strEmvTransCryptogram = strFields(28)
                oTxInfo.strEmvTvr = strFields(29)

                oTxInfo.strAuthCode = strFields(30)
                oTxInfo.strMessage = strFields(31)
                oTxInfo.lAuthSource = GetAuthSourceTypeID(strFields(32))
                oTxInfo.lResponseCode = GetResponseCodeTypeID(strFields(33))
                oTxInfo.strRefTelNo = strFields(34)
                oTxInfo.strMerchantNo = strFields(35)
                ' Index 36 is skipped in this sequence because it is consumed last, by
                ' SetPrintingInfo.
                oTxInfo.lCV2ResponseCode = GetCV2ResponseCodeID(strFields(37))
                oTxInfo.lAVSResponseCode = GetAVSResponseCodeID(strFields(38))
                oTxInfo.strCV2AVSRespMessage = strFields(39)
                oTxInfo.strEmvApplicationLabel = strFields(40)
                oTxInfo.strEmvPreferredApplicationLabel = strFields(41)
                oTxInfo.strCardHolderName = strFields(42)
                ' This position is taken from a named constant rather than a literal index, unlike
                ' its neighbours.
                oTxInfo.lCustomerVerification = GetCvmTypeId(strFields(FLDID_AUTHRESP_CARDHOLDERAUTHVALUE))
                oTxInfo.strEmvPanSequenceNo = strFields(44)
                oTxInfo.lTransRefNo = TextUtils.ConvertToInt(strFields(45))

                oTxInfo.strEmvTsi = strFields(46)
                oTxInfo.strEmvCvmr = strFields(47)
                oTxInfo.strEmvCryptogramTransType = strFields(48)
                oTxInfo.strEmvCid = strFields(49)

                oTxInfo.strEmvResponseCode = strFields(50)
                oTxInfo.strEmvCryptogramAmount = strFields(51)
                oTxInfo.strEmvTerminalTransDate = strFields(52)
                oTxInfo.strEmvAip = strFields(53)
                oTxInfo.strEmvAtc = strFields(54)
                oTxInfo.strEmvUnpredictableNumber = strFields(55)
                oTxInfo.strEmvIad = strFields(56)
                oTxInfo.strEmvAuc = strFields(57)
                oTxInfo.strEmvAppVersion = strFields(58)
                oTxInfo.strEmvTerminalType = strFields(59)
                oTxInfo.strEmvTerminalCapabilities = strFields(60)
                oTxInfo.strEmvIacDenial = strFields(61)
                oTxInfo.strEmvIacOnline = strFields(62)
                oTxInfo.strEmvIacDefault = strFields(63)
                oTxInfo.strEmvDfName = strFields(64)

                oTxInfo.strClientSequenceNumber = strFields(65)
                oTxInfo.strReceiptCryptogram = strFields(66)
                oTxInfo.strDccTrailor = strFields(67)
                oTxInfo.strApacs30MessageNumber = strFields(68)

                oTxInfo.strEmvIssuerScriptData = strFields(69)
                oTxInfo.strEmvIssuerAuthData = strFields(70)

                ' Each version gate below mirrors a rung of the field-count ladder, so older
                ' protocol versions leave these members untouched.
                If _session.Parameters.lPrProtocolVersion.Version >= 6 Then
                    ' The value "-1" stands for no available offline spend and becomes an empty
                    ' string.
                    If strFields(71) = "-1" Then
                        oTxInfo.strAvailableOfflineSpend = ""
                    Else
                        oTxInfo.strAvailableOfflineSpend = strFields(71)
                    End If
                End If

                If _session.Parameters.lPrProtocolVersion.Version >= 7 Then
                    oTxInfo.strRegistrationNo = strFields(72)
                    oTxInfo.strCardIdentityText = strFields(73)
                    oTxInfo.strPetrolProductInfo = strFields(74)
                    oTxInfo.strExtraFuelInfo = strFields(75)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= 14 Then
                    oTxInfo.strBankNetReference = strFields(76)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= 23 Then
                    ' A merchant reference of "0" is treated as absent and stored as an empty
                    ' string.
                    If strFields(77) = "0" Then
                        oTxInfo.MerchantReferenceNumber = ""
                    Else
                        oTxInfo.MerchantReferenceNumber = strFields(77)
                    End If
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= 24 Then
                    oTxInfo.strToken = strFields(78)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= 41 Then
                    oTxInfo.DCCExtraData = strFields(79)
                    ' The raw DCC extra data is kept in DCCExtraData either way, and is only
                    ' parsed further when it is non-empty.
                    If Not String.IsNullOrEmpty(oTxInfo.DCCExtraData) Then

                        ' The sub-fields are separated by '~'. For example, "m~x~t~s~4~2~txt"
                        ' gives margin m, timestamp t, rate source s, display options 4, rate
                        ' decimals 2 and trailer txt; the second part is not read.
                        Dim DccExData() As String = oTxInfo.DCCExtraData.Split("~"c)

                        ' With fewer than seven parts, none of the parsed DCC members are set, and
                        ' only the raw string is kept.
                        If (DccExData.Length >= 7) Then
                            oTxInfo.DccMargin = DccExData(0)

                            oTxInfo.strForeignSourceTimestamp = DccExData(2)
                            oTxInfo.strRateSource = DccExData(3)
                            oTxInfo.lDccDisplayOptions = TextUtils.ConvertToInt(DccExData(4))
                            oTxInfo.lExchangeRateDisplayDecimals = TextUtils.ConvertToInt(DccExData(5))
                            oTxInfo.strMarkupTrailerText = DccExData(6)

                        End If

                    End If

                End If
                If _session.Parameters.lPrProtocolVersion.Version >= 42 Then
                    oTxInfo.TransPRN = strFields(80)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= 52 Then
                    oTxInfo.TransactionFeatures = strFields(81)
                End If
                If _session.Parameters.lPrProtocolVersion.Version >= 58 Then
                  oTxInfo.DonationAmount = strFields(82)
                End If

                ' Set the printing info field
                BreakOutPrReceiptInfoResponse = SetPrintingInfo(oTxInfo, strFields(36))
            End If

        Catch ex As Exception
            ' Any exception, including an out-of-range index, is caught here. It is recorded as a
            ' general trapped error, and oTxInfo may be partly filled when 1 is returned.
            m_strErrorMessage = "TPRPayloadPacket.BreakOutPrReceiptInfoResponse() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Encodes a transaction type and cancellation flag into the one-character wire code, the
    ''' reverse of GetTransTypeID.
    ''' </summary>
    Private Function GetTransTypeStr(ByVal lTransType As Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES, ByVal bTransCancelled As Boolean) As String
        Try
            Select Case lTransType
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "H", "A")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "I", "B")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "J", "C")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "M", "D")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE
                    ' A cancelled final sale shares "H" with a cancelled sale, so decoding "H"
                    ' gives SALE with the cancelled flag rather than FINALSALE. Cancelled final
                    ' refund ("L"), final-sale advise ("H") and partial pre-auth ("M") likewise
                    ' come back as their base types.
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "H", "E")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "L", "F")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "K", "G")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "P", "N")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "L", "O")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PAYMENT
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "Z", "Y")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALEADVISE
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "H", "$")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHPARTIAL
                    GetTransTypeStr = VB6Wrapper.Iif(bTransCancelled, "M", "!")
                Case Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_ACCOUNTVERIFICATION
                    ' Account verification has a single code, and the cancellation flag is ignored
                    ' for it.
                    GetTransTypeStr = "V"
                Case Else
                    ' A type with no mapping yields an empty string, and so does any exception.
                    GetTransTypeStr = ""
            End Select
        Catch ex As Exception
            GetTransTypeStr = ""
        End Try
    End Function

    ''' <summary>
    ''' Decodes a wire code into its enum value. bTransCancelled is only ever set to True, never
    ''' cleared, so the caller must initialise it to False before the call.
    ''' </summary>
    Private Function GetTransTypeID(ByVal strTransType As String, ByRef bTransCancelled As Boolean) As Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES
        Try
            Select Case strTransType
                Case "A" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
                Case "B" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
                Case "C" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
                Case "D" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                Case "E" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE
                Case "F" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
                Case "G" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH
                Case "N" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                Case "O" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND
                Case "Y" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PAYMENT
                Case "V" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_ACCOUNTVERIFICATION

                ' These cancelled codes assign the function's return value and then fall out of
                ' the Select, so the function returns that value with the flag set.
                Case "H" : GetTransTypeID = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE : bTransCancelled = True
                Case "I" : GetTransTypeID = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC : bTransCancelled = True
                Case "J" : GetTransTypeID = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV : bTransCancelled = True
                Case "K" : GetTransTypeID = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH : bTransCancelled = True
                Case "L" : GetTransTypeID = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND : bTransCancelled = True
                Case "M" : GetTransTypeID = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE : bTransCancelled = True
                Case "P" : GetTransTypeID = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND : bTransCancelled = True
                Case "Z" : GetTransTypeID = Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PAYMENT : bTransCancelled = True

                ' These two codes have no cancelled form in this table and return without touching
                ' the flag.
                Case "!" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHPARTIAL
                Case "$" : Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALEADVISE

                Case Else
                    ' Any unrecognised code, including an empty string, decodes to
                    ' PRTRANSINFO_TT_NONE, the same value returned on an exception.
                    Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_NONE
            End Select
        Catch ex As Exception
            Return Prosa.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_NONE
        End Try
    End Function
#End Region

End Class
