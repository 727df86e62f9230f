' Converts card transaction data between PRClientTransInfo and comma-separated payload packets for
' several exchanges: Smart Manager pre-online, close-card and fallback messages, plus petrol
' authorisation and save messages. Parsing methods pass the packet to CSVRecord.BreakOutFields,
' check the field count and copy fields by fixed index into the ByRef transaction object; building
' methods fill a fixed-size string array by index and pass it to CSVRecord.BuildPacket. Each
' packet method returns 0 on success and 1 on failure, and records the failure in the shared
' m_strErrorMessage and m_lErrorCode fields. The Smart Manager protocol version held in
' _session.Parameters decides how many fields a response must carry and how some fields are
' written. Small private mappers turn enumeration values into the one-letter codes placed in
' outgoing packets.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption


Partial Friend Class TPRPayLoadPacket

    ''' <summary>
    ''' Parses a Smart Manager pre-online response into oTxInfo. The minimum field count depends on
    ''' the session's protocol version, and every field read after the count check sits below that
    ''' minimum, so no index can run past the array. It returns 0 only once every applicable field
    ''' has been copied. Any failure returns 1 and sets the error fields.
    ''' </summary>
    Private Function BreakOutSmPreOnlineResponse(ByRef oTxInfo As PRClientTransInfo,
                                                 ByVal strPacket As String,
                                                 ByRef oExtraInfo As TPRExtraPacketData) As Integer

        ' 30000 - main failure trap

        Dim i                   As Short
        ' The one-element array and the counter i go to BreakOutFields. Afterwards i is compared
        ' against the field minimums, so it is treated as the number of fields found in the
        ' packet.
        Dim strFields(0)        As String
        Dim lMinNumFields       As Integer


        Try

            ' The result starts at 1 so that any path that does not reach the final success
            ' assignment reports failure.
            BreakOutSmPreOnlineResponse = 1

            Dim oCsv As New CSVRecord

            ' The higher versions are tested first, so the first match wins. For example, version
            ' 12 fails the ">= 13" test and matches ">= 12", so 23 fields are needed, covering
            ' indices 0 to 22. Version 3 falls to the Else branch and needs 18 fields, covering
            ' indices 0 to 17.
            If _session.Parameters.lSmProtocolVersion.Version >= 13 Then
                lMinNumFields = 24
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= 12 Then
                lMinNumFields = 23
            ElseIf _session.Parameters.lSmProtocolVersion.Version >= 5 Then
                lMinNumFields = 19
            Else
                lMinNumFields = 18
            End If

            ' A nonzero return from the CSV splitter is treated as a parse failure, and the field
            ' count is only checked when the split succeeds.
            If oCsv.BreakOutFields(strFields, i, strPacket) <> 0 Then

                m_strErrorMessage = "Error breaking out Smart Manager pre-online response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTPREONLINE

            ElseIf i < lMinNumFields Then

                m_strErrorMessage = "Invalid number of fields in Smart Manager pre-online response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_PREONLINEINVALIDNOFIELDS

            Else
                ' Customer verification comes from the six-character CVM result in field 15 when
                ' it has that length. If its last two characters (positions 5 and 6) are "01",
                ' verification is forced to none. For example, "ABCD01" gives none, while "ABCD02"
                ' or a five-character value falls back to the code in field 0.
                If VB6Wrapper.Len(strFields(15)) = 6 Then
                    If VB6Wrapper.Mid(strFields(15), 5, 2) = "01" Then
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NONE
                    Else
                        oTxInfo.lCustomerVerification = GetCvmTypeId(strFields(0))
                    End If
                Else
                    oTxInfo.lCustomerVerification = GetCvmTypeId(strFields(0))
                End If

                oTxInfo.lForceOnline = GetForceOnlineTypeID(strFields(1))       ' force online or not
                oTxInfo.lResponseCode = GetResponseCodeTypeID(strFields(2))     ' approved, not approved or refer card
                ' Fields 3 to 15 are copied as raw text without trimming or validation, so
                ' whatever format the response carries is passed through unchanged.
                oTxInfo.strEmvTerminalType = strFields(3)                       ' from EMV/online approval response - visa card
                oTxInfo.strEmvTransCryptogram = strFields(4)                    ' from EMV/online approval response - visa card
                oTxInfo.strEmvAip = strFields(5)                                ' from EMV/online approval response - visa card
                oTxInfo.strEmvAtc = strFields(6)                                ' from EMV/online approval response - visa card
                oTxInfo.strEmvUnpredictableNumber = strFields(7)                ' from EMV/online approval response - visa card
                oTxInfo.strEmvTvr = strFields(8)                                ' from EMV/online approval response - visa card
                oTxInfo.strEmvCryptogramTransType = strFields(9)                ' from EMV/online approval response - visa card
                oTxInfo.strEmvIad = strFields(10)                               ' from EMV/online approval response - visa card
                oTxInfo.strEmvApplicationIdentifier = strFields(11)             ' from EMV/online approval response - visa card
                oTxInfo.strEmvDfName = strFields(12)                            ' from EMV/online approval response - visa card
                oTxInfo.strEmvAppVersion = strFields(13)                        ' from EMV/online approval response - visa card
                oTxInfo.strEmvCid = strFields(14)                               ' from EMV/online approval response - visa card
                oTxInfo.strEmvCvmr = strFields(15)                              ' from EMV/online approval response - visa card
                ' An empty data entry field leaves the existing oTxInfo.lDataEntry as it was,
                ' instead of overwriting it with an unrecognised value.
                If strFields(16) <> "" Then
                    oTxInfo.lDataEntry = GetDataEntryTypeID(strFields(16))      ' actual data entry used to initiate EMV transaction
                End If
                oTxInfo.strTrack2Data = strFields(17)                           ' track 2 data
                ' These version gates match the thresholds used for the minimum field count. For
                ' example, a version 5 session reads index 18 and stops there, which the 19-field
                ' minimum guarantees exists.
                If _session.Parameters.lSmProtocolVersion.Version >= 5 Then
                    oTxInfo.strAvailableOfflineSpend = strFields(18)            ' available offline spend
                End If
                If _session.Parameters.lSmProtocolVersion.Version >= 12 Then
                    oTxInfo.strEmvTerminalCapabilities = strFields(19)          ' emv terminal capabilities
                    oTxInfo.strEmvFormfactor = strFields(20)                    ' emv form factor indicator (VISA)
                    oTxInfo.strEmvCustomerExclusiveData = strFields(21)         ' emv customer exclusive data (VISA)
                    oTxInfo.strEmvTransactionInfo = strFields(22)               ' EMV transaction info (MasterCard)
                End If

                ' From protocol version 13 the extra field 23 goes to the session through
                ' AddCardHolderTlvData, not to oTxInfo, so it is kept on the _session object
                ' rather than on the transaction.
                If _session.Parameters.lSmProtocolVersion.Version >= 13 Then
                    'store a string representation of a cardholder data hash table
                    _session.AddCardHolderTlvData(strFields(23), False)  'AdditionalTlvData 
                End If

                ' Success is set only after all assignments. An exception part-way through still
                ' returns 1, even though earlier fields have already been written to oTxInfo.
                BreakOutSmPreOnlineResponse = 0

            End If

        Catch ex As Exception

            ' The exception text is appended to a fixed prefix naming the method, so callers
            ' reading m_strErrorMessage can tell which parser failed.
            m_strErrorMessage = "TPRPayloadPacket.BreakOutSmPreOnlineResponse() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutSmPreOnlineResponse = 1

        End Try

    End Function


    ''' <summary>
    ''' Parses a Smart Manager close-card response, which must carry at least 26 fields (indices 0
    ''' to 25), into oTxInfo. Certain refund cases are skipped before any field is read.
    ''' </summary>
    Private Function BreakOutSmCloseCardResponse(ByRef oTxInfo As PRClientTransInfo,
                                                 ByVal strPacket As String,
                                                 ByRef oExtraInfo As TPRExtraPacketData) As Integer

        ' 30000 - main failure trap

        Dim i                               As Short
        ' Starts as one element and is filled by BreakOutFields. i is then treated as the field
        ' count.
        Dim strFields(0)                    As String

        Try

            ' Preset to 1 so that early exits and error branches report failure. The refund skip
            ' below returns 0 explicitly.
            BreakOutSmCloseCardResponse = 1

            Dim oCsv As New CSVRecord
            If oCsv.BreakOutFields(strFields, i, strPacket) <> 0 Then

                m_strErrorMessage = "Error breaking out Smart Manager close card response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTCLOSECARD

            ElseIf i < 26 Then

                m_strErrorMessage = "Invalid number of fields in Smart Manager close card response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_CLOSECARDINVALIDNOFIELDS

            Else

                ' In Visual Basic, And binds tighter than Or, so this test reads as "(dipped and
                ' one of the three refund types) or (swiped but oExtraInfo records the true entry
                ' as dipped)". Either case returns 0 straight away and leaves oTxInfo exactly as
                ' it was on entry.
                If oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED And
                    (
                        oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND Or
                        oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND Or
                        oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
                    ) Or
                    oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED And oExtraInfo.lTrueDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then

                    ' do not process close card response for external EMV refunds
                    Return 0

                End If

                ' The field order differs from the pre-online response. Here the response code is
                ' field 0 and force-online is field 23, while the pre-online packet uses field 2
                ' and field 1. Indices must not be shared between the two parsers.
                oTxInfo.lResponseCode = GetResponseCodeTypeID(strFields(0))     ' approved, not approved or refer card
                oTxInfo.strEmvResponseCode = strFields(1)                       ' from EMV/online approval response - visa card
                oTxInfo.strEmvCryptogramAmount = strFields(2)                   ' from EMV/online approval response - visa card
                oTxInfo.strEmvCryptogramTransType = strFields(3)                ' from EMV/online approval response - visa card
                oTxInfo.strEmvTerminalTransDate = strFields(4)                  ' from EMV/online approval response - visa card
                oTxInfo.strEmvTransCryptogram = strFields(5)                    ' from EMV/online approval response - visa card
                oTxInfo.strEmvAip = strFields(6)                                ' from EMV/online approval response - visa card
                oTxInfo.strEmvAtc = strFields(7)                                ' from EMV/online approval response - visa card
                oTxInfo.strEmvUnpredictableNumber = strFields(8)                ' from EMV/online approval response - visa card
                oTxInfo.strEmvTvr = strFields(9)                                ' from EMV/online approval response - visa card
                oTxInfo.strEmvIad = strFields(10)                               ' from EMV/online approval response - visa card
                oTxInfo.strEmvAuc = strFields(11)                               ' from EMV/online approval response - visa card
                oTxInfo.strEmvCid = strFields(12)                               ' from EMV/online approval response - visa card
                oTxInfo.strEmvCvmr = strFields(13)                              ' from EMV/online approval response - visa card
                oTxInfo.strEmvApplicationIdentifier = strFields(14)             ' from EMV/online approval response - visa card
                oTxInfo.strEmvDfName = strFields(15)                            ' from EMV/online approval response - visa card
                oTxInfo.strEmvAppVersion = strFields(16)                        ' from EMV/online approval response - visa card
                oTxInfo.strEmvTsi = strFields(17)                               ' transaction status information 
                oTxInfo.strEmvTerminalType = strFields(18)                      ' from EMV/online approval response - visa card
                oTxInfo.strEmvTerminalCapabilities = strFields(19)              ' from EMV/online approval response - visa card
                oTxInfo.strEmvIacDenial = strFields(20)                         ' from EMV/online approval response - visa card
                oTxInfo.strEmvIacOnline = strFields(21)                         ' from EMV/online approval response - visa card
                oTxInfo.strEmvIacDefault = strFields(22)                        ' from EMV/online approval response - visa card
                oTxInfo.lForceOnline = GetForceOnlineTypeID(strFields(23))      ' force online or not
                ' As in the pre-online parser, an empty data entry field keeps the data entry
                ' already held on oTxInfo.
                If strFields(24) <> "" Then
                    oTxInfo.lDataEntry = GetDataEntryTypeID(strFields(24))      ' actual data entry used to initiate EMV transaction
                End If
                oTxInfo.strTrack2Data = strFields(25)                           ' track 2 data

                ' Reached only when the packet has at least 26 fields and no refund skip applied.
                BreakOutSmCloseCardResponse = 0

            End If

        Catch ex As Exception

            m_strErrorMessage = "TPRPayloadPacket.BreakOutSmCloseCardResponse() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutSmCloseCardResponse = 1

        End Try

    End Function


    ''' <summary>
    ''' Builds the petrol authorisation request as a 26-field CSV packet from oTxInfo. Which card
    ''' fields are sent depends on how the card data was entered.
    ''' </summary>
    Private Function BuildPrPetrolAuthRequest(ByRef oTxInfo As PRClientTransInfo,
                                              ByRef strPacket As String) As Integer

        ' Declared with an upper bound of 26, which gives 27 slots. Only the count of 26 is passed
        ' to BuildPacket, so fields 0 to 25 make up the packet.
        Dim strFields(26) As String

        Try
            BuildPrPetrolAuthRequest = 1

            Dim oCsv As New CSVRecord

            ' 0 - transaction date
            Dim dtNow As Date = DateTime.Now
            ' The current time is read once into dtNow, so a missing date and a missing time are
            ' both taken from the same moment. For example, if only strTransactionDate is
            ' supplied, the time still comes from dtNow rather than from a second clock read.
            If oTxInfo.strTransactionDate <> "" Then
                strFields(0) = oTxInfo.strTransactionDate
            Else
                strFields(0) = VB6Wrapper.Format(dtNow, "yyyyMMdd")
            End If
            ' 1 - transaction time
            If oTxInfo.strTransactionTime <> "" Then
                strFields(1) = oTxInfo.strTransactionTime
            Else
                strFields(1) = VB6Wrapper.Format(dtNow, "HHmmss")
            End If
            ' The cancelled flag goes to GetTransTypeStr along with the type, so a cancelled
            ' transaction can produce a different type code from the same lTransactionType.
            strFields(2) = GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)     ' 2 - transaction type
            strFields(3) = GetDataEntryTypeStr(oTxInfo.lDataEntry)                                      ' 3 - data entry
            strFields(4) = GetTransModeTypeStr(oTxInfo.lTransactionMode)                                ' 4 - transaction mode
            strFields(5) = GetForceOnlineTypeStr(oTxInfo.lForceOnline)                                  ' 5 - forced online flag
            strFields(6) = oTxInfo.strISOCode                                                           ' 6 - Currency being used
            strFields(7) = oTxInfo.strSaleAmount                                                        ' 7 - Amount of sale

            ' Keyed entry sends the PAN, start date and expiry date with no track 2 data. Swiped
            ' entry sends only track 2 data.
            Select Case oTxInfo.lDataEntry

                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED

                    strFields(8) = oTxInfo.strPan           ' 8 - pan
                    strFields(9) = oTxInfo.strStartDate     ' 9 - start date
                    strFields(10) = oTxInfo.strExpiryDate   ' 10 - expiry date
                    strFields(11) = ""                      ' 11 - track 2 data

                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED

                    strFields(8) = ""                       ' 8 - pan
                    strFields(9) = ""                       ' 9 - start date
                    strFields(10) = ""                      ' 10 - expiry date
                    strFields(11) = oTxInfo.strTrack2Data   ' 11 - track 2 data

                ' All other entry methods, such as dipped, tapped or none, send all four card
                ' fields empty.
                Case Else

                    strFields(8) = ""                       ' 8 - pan
                    strFields(9) = ""                       ' 9 - start date
                    strFields(10) = ""                      ' 10 - expiry date
                    strFields(11) = ""                      ' 11 - track 2 data

            End Select

            strFields(12) = oTxInfo.strUserRef1                                                             ' 12 - user reference 1
            strFields(13) = oTxInfo.strUserRef2                                                             ' 13 - user reference 2
            ' Field 14 holds "U" only when bUnattendedDevice is True. Otherwise it is an empty
            ' string.
            strFields(14) = CStr(VB6Wrapper.Iif(oTxInfo.bUnattendedDevice = True, "U", ""))                 ' 14 - device type
            strFields(15) = GetPinEncryptionIDStr(oTxInfo.lPinEncryptionMethod)                             ' 15 - pin entry device indicator
            strFields(16) = GetPinValidationIDStr(oTxInfo.lPinValidation)                                   ' 16 - PIN validation
            strFields(17) = oTxInfo.strProductRestriction                                                   ' 17 - products allowed
            strFields(18) = GetInternationalCardIDStr(oTxInfo.lInternationalCard)                           ' 18 - caller specified international card capture
            ' The numeric readings are converted with CStr, so a zero odometer or engine-hours
            ' value is sent as "0", not as an empty field.
            strFields(19) = CStr(oTxInfo.lOdometerReading)                                                  ' 19 - odometer reading
            strFields(20) = oTxInfo.strRegistrationNo                                                       ' 20 - registration number
            strFields(21) = oTxInfo.strCardIdentityText                                                     ' 21 - card identity text
            ' Fields 22 to 24 are assigned out of order. Order does not matter because each value
            ' is written to its own index before BuildPacket runs.
            strFields(23) = oTxInfo.strPin                                                                  ' 23 - encrypted PIN block
            strFields(24) = oTxInfo.strPetrolProductInfo                                                    ' 24 - petrol product information
            strFields(22) = CStr(oTxInfo.lHoursEngineRun)                                                   ' 22 - hours engine running
            strFields(25) = ""                                                                              ' 25 - variable data

            ' BuildPacket joins fields 0 to 25 into strPacket. A nonzero return leaves the result
            ' at 1 with the petrol request error code set.
            If oCsv.BuildPacket(strFields, 26, strPacket) <> 0 Then

                m_strErrorMessage = "Error building Petrol authorisation request packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BUILDPETROLAUTHREQPKT

            Else

                BuildPrPetrolAuthRequest = 0

            End If

        Catch ex As Exception

            m_strErrorMessage = "TPRPayloadPacket.BuildPrPetrolAuthRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrPetrolAuthRequest = 1

        End Try

    End Function


    ''' <summary>
    ''' Builds the 18-field petrol authorisation response from oTxInfo. Its field positions are the
    ''' same as those read back by BreakOutPrPetrolAuthResponse.
    ''' </summary>
    Private Function BuildPrPetrolAuthResponse(ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String) As Integer
        Dim strFields(18) As String
        Dim strText As String = ""

        Try

            BuildPrPetrolAuthResponse = 1
            ' strPacket is emptied before any work, so an exception thrown before BuildPacket runs
            ' leaves the caller with an empty packet.
            strPacket = ""
            Dim oCsv As New CSVRecord

            strFields(0) = GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)     ' 0 - transaction type
            strFields(1) = CStr(oTxInfo.lTransRefNo)                                                    ' 1 - transaction reference number
            strFields(2) = oTxInfo.strSaleAmount                                                        ' 2 - transaction amount
            strFields(3) = oTxInfo.strPan                                                               ' 3 - pan
            strFields(4) = oTxInfo.strStartDate                                                         ' 4 - start date
            strFields(5) = oTxInfo.strExpiryDate                                                        ' 5 - expiry date
            strFields(6) = oTxInfo.strAuthCode                                                          ' 6 - authorisation code
            strFields(7) = oTxInfo.strMessage                                                           ' 7 - response text
            strFields(8) = GetAuthSourceTypeStr(oTxInfo.lAuthSource)                                    ' 8 - erroring source
            strFields(9) = GetResponseCodeTypeStr(oTxInfo.lResponseCode)                                ' 9 - approved, not approved or refer card
            strFields(10) = oTxInfo.strRefTelNo                                                         ' 10 - referral number
            strFields(11) = oTxInfo.strMerchantNo                                                       ' 11 - merchant number
            strFields(12) = oTxInfo.strTerminalID                                                       ' 12 - terminal Id
            strFields(13) = oTxInfo.strScheme                                                           ' 13 - scheme
            ' BuildReceiptInfoString writes the printing information into strText, which is then
            ' placed in field 14. The parser hands this same field to SetPrintingInfo.
            BuildReceiptInfoString(oTxInfo, strText)                                                    ' 14 - printing information
            strFields(14) = strText
            strFields(15) = GetDataEntryTypeStr(oTxInfo.lDataEntry)                                     ' 15 - data entry
            strFields(16) = oTxInfo.strCardHolderName                                                   ' 16 - card name
            strFields(17) = GetCvmTypeStr(oTxInfo.lCustomerVerification)                                ' 17 - cvm

            ' A count of 18 covers indices 0 to 17, which exactly fills the array declared with
            ' upper bound 18 minus its last slot.
            If oCsv.BuildPacket(strFields, 18, strPacket) <> 0 Then

                m_strErrorMessage = "Error building Petrol authorisation request packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BUILDPETROLAUTHREQPKT

            Else

                BuildPrPetrolAuthResponse = 0

            End If

        Catch ex As Exception

            m_strErrorMessage = "TPRPayloadPacket.BuildPrPetrolAuthRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrPetrolAuthResponse = 1

        End Try

    End Function


    ''' <summary>
    ''' Parses an 18-field petrol authorisation response back into oTxInfo. The final result comes
    ''' from SetPrintingInfo rather than being fixed at 0.
    ''' </summary>
    Private Function BreakOutPrPetrolAuthResponse(ByRef oTxInfo As PRClientTransInfo, ByVal strPacket As String) As Integer

        Dim i           As Short
        Dim strFields(0)        As String

        Try

            BreakOutPrPetrolAuthResponse = 1

            Dim oCsv As New CSVRecord
            If oCsv.BreakOutFields(strFields, i, strPacket) <> 0 Then

                m_strErrorMessage = "Error breaking out Petrol authorisation response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTPETROLAUTHPKT

            ElseIf i < 18 Then

                m_strErrorMessage = "Too few fields in Petrol authorisation response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_PETROLAUTHPKTTOOFEWFIELDS

            Else

                oTxInfo.lTransactionType = GetTransTypeID(strFields(0), oTxInfo.bTransactionCancelled)    ' 0 - transaction type
                ' The reference number is converted to an integer with TextUtils.ConvertToInt, and
                ' the amount is trimmed. All other text fields are copied unchanged.
                oTxInfo.lTransRefNo = TextUtils.ConvertToInt(strFields(1))                                  ' 1 - transaction reference number
                oTxInfo.strSaleAmount = VB6Wrapper.Trim(strFields(2))                                       ' 2 - transaction amount
                oTxInfo.strPan = strFields(3)                                                               ' 3 - pan
                oTxInfo.strStartDate = strFields(4)                                                         ' 4 - start date
                ' A start date of "0000" is treated as no start date and stored as an empty
                ' string. Any other value, including an empty field, is kept as received.
                If oTxInfo.strStartDate = "0000" Then
                    oTxInfo.strStartDate = ""
                End If
                oTxInfo.strExpiryDate = strFields(5)                                                        ' 5 - expiry date
                oTxInfo.strAuthCode = strFields(6)                                                          ' 6 - authorisation code
                oTxInfo.strMessage = strFields(7)                                                           ' 7 - response text
                oTxInfo.lAuthSource = GetAuthSourceTypeID(strFields(8))                                     ' 8 - erroring source
                oTxInfo.lResponseCode = GetResponseCodeTypeID(strFields(9))                                 ' 9 - approved, not approved or refer card
                oTxInfo.strRefTelNo = strFields(10)                                                         ' 10 - referral number
                oTxInfo.strMerchantNo = strFields(11)                                                       ' 11 - merchant number
                oTxInfo.strTerminalID = strFields(12)                                                       ' 12 - terminal Id
                oTxInfo.strScheme = strFields(13)                                                           ' 13 - scheme

                ' Data entry letters map as K for keyed, S for swiped, N for none and C for
                ' tapped. Any other value, including an empty field, is taken as dipped.
                Select Case strFields(15)
                    Case "K"
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED           ' 15 - data entry
                    Case "S"
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED
                    Case "N"
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
                    Case "C"
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                    Case Else
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                End Select

                ' CVM letters map as N for online PIN, F for offline PIN, S for signature and B
                ' for PIN and signature. Anything else, including empty, means no verification.
                ' These match the letters BuildPrPetrolSaveRequest writes to its field 22.
                Select Case strFields(17)                                                                   ' 17 - cvm
                    Case "N"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN
                    Case "F"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                    Case "S"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
                    Case "B"
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                    Case Else
                        oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NONE
                End Select
                oTxInfo.strCardHolderName = strFields(16)                                                   ' 16 - card name

                ' The call succeeds only if SetPrintingInfo returns 0. A nonzero result still
                ' leaves every field above already written to oTxInfo.
                BreakOutPrPetrolAuthResponse = SetPrintingInfo(oTxInfo, strFields(14))                      ' 14 - printing information

            End If

        Catch ex As Exception

            m_strErrorMessage = "TPRPayloadPacket.BreakOutPrPetrolAuthResponse() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPrPetrolAuthResponse = 1

        End Try

    End Function


    ''' <summary>
    ''' Builds the 34-field petrol save request. When bBuildingPrCsvPacket is set and the session
    ''' uses a secure connection or an encryption type above 1, the PAN in field 8 is replaced with
    ''' an RSA-encrypted form prefixed by the key index.
    ''' </summary>
    Private Function BuildPrPetrolSaveRequest(ByRef oTxInfo As PRClientTransInfo,
                                              ByRef strPacket As String,
                                              Optional ByVal bBuildingPrCsvPacket As Boolean = False) As Integer

        ' An upper bound of 33 gives exactly 34 slots, matching the count of 34 passed to
        ' BuildPacket.
        Dim strFields(33) As String

        Dim oRsa            As Rsa
        Dim oKeyFile        As TPrEncryptionKeyFile
        Dim bError          As Boolean
        Dim strEncryptedPan As String = ""

        Try
            BuildPrPetrolSaveRequest = 1

            Dim oCsv As New CSVRecord

            ' 0 - transaction date
            Dim dtNow As Date = DateTime.Now
            If oTxInfo.strTransactionDate <> "" Then
                strFields(0) = oTxInfo.strTransactionDate
            Else
                strFields(0) = VB6Wrapper.Format(dtNow, "yyyyMMdd")
            End If
            ' 1 - transaction time
            If oTxInfo.strTransactionTime <> "" Then
                strFields(1) = oTxInfo.strTransactionTime
            Else
                strFields(1) = VB6Wrapper.Format(dtNow, "HHmmss")
            End If
            strFields(2) = GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)     ' 2 - transaction type
            strFields(3) = GetDataEntryTypeStr(oTxInfo.lDataEntry)                                      ' 3 - data entry
            strFields(4) = GetTransModeTypeStr(oTxInfo.lTransactionMode)                                ' 4 - transaction mode
            strFields(5) = GetForceOnlineTypeStr(oTxInfo.lForceOnline)                                  ' 5 - forced online flag
            strFields(6) = oTxInfo.strISOCode                                                           ' 6 - Currency being used
            strFields(7) = oTxInfo.strSaleAmount                                                        ' 7 - Amount of sale
            ' Unlike the authorisation request, every entry method here sends the PAN, start date
            ' and expiry date, and track 2 data is always empty. Field 8 therefore always holds
            ' strPan when encryption is applied.
            Select Case oTxInfo.lDataEntry
                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED

                    strFields(8) = oTxInfo.strPan           ' 8 - pan
                    strFields(9) = oTxInfo.strStartDate     ' 9 - start date
                    strFields(10) = oTxInfo.strExpiryDate   ' 10 - expiry date
                    strFields(11) = ""                      ' 11 - track 2 data

                Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED

                    strFields(8) = oTxInfo.strPan           ' 8 - pan
                    strFields(9) = oTxInfo.strStartDate     ' 9 - start date
                    strFields(10) = oTxInfo.strExpiryDate   ' 10 - expiry date
                    strFields(11) = ""                      ' 11 - track 2 data

                Case Else

                    strFields(8) = oTxInfo.strPan           ' 8 - pan
                    strFields(9) = oTxInfo.strStartDate     ' 9 - start date
                    strFields(10) = oTxInfo.strExpiryDate   ' 10 - expiry date
                    strFields(11) = ""                      ' 11 - track 2 data

            End Select
            strFields(12) = oTxInfo.strUserRef1                                                         ' 12 - user reference 1
            strFields(13) = oTxInfo.strUserRef2                                                         ' 13 - user reference 2
            strFields(14) = oTxInfo.strScheme                                                           ' 14 - scheme
            strFields(17) = oTxInfo.strAuthCode                                                         ' 17 - authorisation code
            strFields(18) = oTxInfo.strMessage                                                          ' 18 - message
            strFields(19) = GetAuthSourceTypeStr(oTxInfo.lAuthSource)                                   ' 19 - erroring source
            strFields(20) = GetResponseCodeTypeStr(oTxInfo.lResponseCode)                               ' 20 - approved, not approved or refer card
            ' The cardholder name is sent only for external EMV transactions. In every other case
            ' field 21 is empty.
            strFields(21) = CStr(VB6Wrapper.Iif(oTxInfo.bExternalEmvTransaction = True, oTxInfo.strCardHolderName, "")) ' 21 - cardholder name
            strFields(15) = oTxInfo.strTerminalID                                                       ' 15 - terminal id
            strFields(16) = oTxInfo.strMerchantNo                                                       ' 16 - merchant number
            ' Only the signature, online PIN, offline PIN and PIN-and-signature values produce a
            ' letter. Every other verification value sends an empty field 22.
            Select Case oTxInfo.lCustomerVerification   ' from smart manager help 13_5_4  
                ' "S" - signature required
                ' "N" - do not print signature
                ' "F" - CVM failed
                ' "B" - PIN and Signature required
                ' "A" - PIN accepted check SH and signature
                ' "X" - cardholder ready to sign receipt
                ' "" - none
                Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
                    strFields(22) = "S"    ' 22 - cv "S" signature required
                Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN
                    strFields(22) = "N"    ' signature or pin - do not print signature
                Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                    strFields(22) = "F"    ' signature or pin - do not print signature
                Case PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                    strFields(22) = "B"    ' pin and signature required
                Case Else
                    strFields(22) = ""                                                                  ' 22 - cv
            End Select
            strFields(23) = CStr(VB6Wrapper.Iif(oTxInfo.bUnattendedDevice = True, "U", ""))            ' 23 - device type
            strFields(24) = GetPinEncryptionIDStr(oTxInfo.lPinEncryptionMethod)                         ' 24 - pin entry device indicator
            strFields(25) = GetPinValidationIDStr(oTxInfo.lPinValidation)                               ' 25 - PIN validation
            strFields(26) = oTxInfo.strProductRestriction                                               ' 26 - products allowed
            strFields(27) = GetInternationalCardIDStr(oTxInfo.lInternationalCard)                       ' 27 - caller specified international card capture
            strFields(28) = CStr(oTxInfo.lOdometerReading)                                              ' 28 - odometer reading
            strFields(29) = oTxInfo.strRegistrationNo                                                   ' 29 - registration number
            strFields(30) = oTxInfo.strCardIdentityText                                                 ' 30 - card identity text
            ' Fields 31 to 33 are written out of order, which is harmless because each goes to its
            ' own index.
            strFields(32) = oTxInfo.strPin                                                              ' 32 - encrypted PIN block
            strFields(33) = oTxInfo.strPetrolProductInfo                                                ' 33 - petrol product information
            strFields(31) = CStr(oTxInfo.lHoursEngineRun)                                               ' 31 - hours engine running

            '... take the un-encrypted Primary pan, encrypt the sensitive data and get a new enhanced pan
            If bBuildingPrCsvPacket And (_session.IsSecureConnection() Or _session.Parameters.lEncryptionType > 1) And (VB6Wrapper.Instr(oTxInfo.strPan, ":") = 0) Then

                ' Encryption happens only when all three conditions hold: the caller is building a
                ' CSV packet, the session is secure or lEncryptionType exceeds 1, and the PAN has
                ' no colon in it. The colon check stops a PAN that is already in
                ' "index:ciphertext" form from being encrypted a second time.
                oKeyFile = New TPrEncryptionKeyFile
                ' If the key file at the configured location cannot be read, its own error message
                ' and code are copied to this object and bError stops the packet from being built.
                If oKeyFile.ReadConfiguration(_session.Parameters.strEncryptionKeyFileLocation) <> 0 Then
                    m_strErrorMessage = oKeyFile.strErrorMessage
                    m_lErrorCode = oKeyFile.lErrorCode
                    bError = True
                Else

                    oRsa = New Rsa()
                    ' strFields(8), not oTxInfo.strPan, is encrypted and replaced, so the
                    ' transaction object keeps its unencrypted PAN. Only the outgoing packet
                    ' carries the encrypted form.
                    If oRsa.Encrypt(oKeyFile.strKey, strFields(8), strEncryptedPan) <> 0 Then

                        m_strErrorMessage = oRsa.ErrorInformation.ErrorMessage
                        m_lErrorCode = 30068
                        bError = True

                    Else
                        ' The field becomes the key index, a colon and the ciphertext. For
                        ' example, key index 3 gives "3:" followed by the encrypted text. This is
                        ' the form that the colon check above recognises.
                        strFields(8) = oKeyFile.lKeyIndex & ":" & strEncryptedPan
                    End If

                End If

            End If


            ' When key loading or encryption fails, no packet is built and the result stays 1,
            ' with the error already recorded.
            If Not bError Then

                If oCsv.BuildPacket(strFields, 34, strPacket) <> 0 Then

                    m_strErrorMessage = "Error building Petrol save request packet"
                    m_lErrorCode = ERRNO_PRPAYLOADPACKET_BUILDPETROLSAVEREQPKT

                Else

                    BuildPrPetrolSaveRequest = 0

                End If

            End If

        Catch ex As Exception

            m_strErrorMessage = "TPRPayloadPacket.BuildPrPetrolSaveRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrPetrolSaveRequest = 1

        End Try

    End Function


    ''' <summary>
    ''' Builds the five-field Smart Manager fallback request. It either clears fallback or sends the
    ''' amount, type and track 2 data for a fallback attempt.
    ''' </summary>
    Private Function BuildSmFallbackRequest(ByRef oTxInfo As PRClientTransInfo,
                                            ByRef strPacket As String,
                                            ByRef oExtraInfo As TPRExtraPacketData) As Integer

        Dim strFields(4) As String

        Try
            BuildSmFallbackRequest = 1

            Dim oCsv As New CSVRecord

            ' A clear-fallback request sends only the card reader index and the fixed response
            ' type "W". The amount, type and track fields are left empty.
            If oExtraInfo.bClearFallback Then

                strFields(0) = CStr(oExtraInfo.lCardReaderIndex)        ' 0 - entry method
                strFields(1) = ""                                       ' 1 - amount
                strFields(2) = ""                                       ' 2 - transaction type
                strFields(3) = ""                                       ' 3 - track 2 data
                strFields(4) = "W"                                      ' 4 - response type used to indicate that we don't want a response to this request

            Else

                strFields(0) = CStr(oExtraInfo.lCardReaderIndex)        ' 0 - entry method
                ' The amount is the integer sum of the sale, cash and gratuity amounts. For
                ' example, "1000", "200" and "50" give "1250".
                strFields(1) = CStr(TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + TextUtils.ConvertToInt(oTxInfo.strCashAmount) + TextUtils.ConvertToInt(oTxInfo.strGratuity))    ' 1 - amount
                ' The cancelled flag is always passed as False here, so the type code never
                ' reflects a cancellation.
                strFields(2) = GetTransTypeStr(oTxInfo.lTransactionType, False)       ' 2 - transaction type

                ' From protocol version 22, track 2 data goes through ObscureData.ObscureTrackData
                ' before it is sent. Earlier versions send strTrack2Data unchanged.
                If _session.Parameters.lSmProtocolVersion.Version >= 22 Then
                    strFields(3) = ObscureData.ObscureTrackData(oTxInfo.strTrack2Data)
                Else
                    strFields(3) = oTxInfo.strTrack2Data                ' 3 - track 2 data
                End If

                ' The response type comes from oExtraInfo.strPacketType, so the caller decides
                ' what kind of reply it wants.
                strFields(4) = oExtraInfo.strPacketType                 ' 4 - response type

            End If

            ' All five fields are joined. The same error code is used for both the clear and the
            ' fallback branches.
            If oCsv.BuildPacket(strFields, 5, strPacket) <> 0 Then

                m_strErrorMessage = "Error building Clear Fallback request packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BUILDSMFALLBACKREQPKT

            Else

                BuildSmFallbackRequest = 0

            End If

        Catch ex As Exception

            m_strErrorMessage = "TPRPayloadPacket.BuildSmFallbackRequest() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildSmFallbackRequest = 1

        End Try

    End Function


    ''' <summary>
    ''' The whole packet is treated as a single response code and converted with
    ''' GetResponseCodeTypeID, with no CSV split. The result is stored in
    ''' oExtraInfo.lFallbackResponse.
    ''' </summary>
    Private Function BreakOutSmFallbackResponse(ByRef strPacket As String,
                                                ByRef oExtraInfo As TPRExtraPacketData) As String

        oExtraInfo.lFallbackResponse = GetResponseCodeTypeID(strPacket)       ' 0 - response

        BreakOutSmFallbackResponse = 0

    End Function


    ''' <summary>
    ''' Maps the international card setting to "N" for national or "I" for international. Any other
    ''' value, or an exception, gives an empty string.
    ''' </summary>
    Private Function GetInternationalCardIDStr(ByVal lIntCard As PRClientTransInfo.PRTRANSINFO_INTERNATIONALCARD) As String

        Try

            GetInternationalCardIDStr = ""

            Select Case lIntCard

                Case PRClientTransInfo.PRTRANSINFO_INTERNATIONALCARD.PRTRANSINFO_IC_NATIONAL
                    GetInternationalCardIDStr = "N"
                Case PRClientTransInfo.PRTRANSINFO_INTERNATIONALCARD.PRTRANSINFO_IC_INTERNATIONAL
                    GetInternationalCardIDStr = "I"
                Case Else
                    GetInternationalCardIDStr = ""

            End Select

        Catch ex As Exception

            GetInternationalCardIDStr = ""

        End Try

    End Function


    ''' <summary>
    ''' No PIN encryption gives an empty field. Any other method is sent as its numeric enumeration
    ''' value in text, for example a value of 2 becomes "2".
    ''' </summary>
    Private Function GetPinEncryptionIDStr(ByVal lType As PRClientTransInfo.PRTRANSINFO_PINENCRYPTIONMETHOD) As String

        Try

            GetPinEncryptionIDStr = ""

            Select Case lType
                Case PRClientTransInfo.PRTRANSINFO_PINENCRYPTIONMETHOD.PRTRANSINFO_PE_NONE
                    GetPinEncryptionIDStr = ""
                Case Else
                    GetPinEncryptionIDStr = CStr(lType)
            End Select

        Catch ex As Exception

            GetPinEncryptionIDStr = ""

        End Try

    End Function


    ''' <summary>
    ''' Maps PIN validation by till to "T" and bypassed validation to "B". Every other value, or an
    ''' exception, gives an empty string.
    ''' </summary>
    Private Function GetPinValidationIDStr(ByVal lValid As PRClientTransInfo.PRTRANSINFO_PINVALIDATION) As String

        Try

            GetPinValidationIDStr = ""

            Select Case lValid
                Case PRClientTransInfo.PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYTILL
                    GetPinValidationIDStr = "T"
                Case PRClientTransInfo.PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYPASSED
                    GetPinValidationIDStr = "B"
                Case Else
                    GetPinValidationIDStr = ""
            End Select

        Catch ex As Exception

            GetPinValidationIDStr = ""

        End Try

    End Function

End Class
