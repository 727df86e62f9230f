' Saves finished offline transactions, either as a CSV payload appended to a local transactions
' file or as a save request handed to the device, and provides helpers that read the offline card
' configuration tables for a transaction. The configuration helpers turn the transaction's entry
' mode, transaction mode and type into single-bit values through the three Get...BitmapValue
' functions. They then AND those bits against bitmap fields read from the scheme rules, limits,
' extra fields, card type and currency tables. Records match on a scheme name compared
' case-insensitively or on a "*" wildcard. The 0/1-returning functions record failures in
' m_strErrorMessage and m_lErrorCode or through SetTransactionErrorCodeAndMessage, and turn
' exceptions into ERRNO_GENERAL_TRAPPEDERROR.
Option Strict Off
Option Explicit On
Imports System.IO
Imports Zenvito.Library.Common
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Communications
Imports Zenvito.Library.TransactionData

Partial Friend Class TPROfflineTransaction
    Inherits Object

    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction.SaveTransactionToFile
    ''' <summary>
    ''' Save an approved, referred or declined transaction to the offline transactions file
    ''' or to the device
    ''' </summary>
    ''' <param name="oTxInfo">Transaction object to be saved</param>
    ''' <param name="oExtraInfo">Additional data (eg reversal data) to be saved</param>
    ''' <returns> 0 = success
    '''           1 = failure
    ''' </returns>
    ''' ----------------------------------------------------------------------------------------
    Public Function SaveTransactionToFile(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData) As Integer

        Dim lReturnValue As Integer
        Dim strPayLoadData As String
        Dim oTransFile As TPRTransactionFile
        Dim oPayLoadPacket As TPRPayLoadPacket
        Dim bSaveOnTerminal As Boolean
        Dim lOriginalResponseCode As PRClientTransInfo.PRTRANSINFO_RESPONSECODE
        Dim strDecryptedPan As String

        Try

            ' Defaults to failure and becomes 0 only after a successful save or when saving is
            ' skipped for a "-TM" client. A response code other than authorised, referred or
            ' declined therefore returns 1 without any error fields being set.
            lReturnValue = 1
            strPayLoadData = ""
            strDecryptedPan = ""
            bSaveOnTerminal = True

            ' Compares the last three characters of the current client ID with "-TM", and the
            ' length check keeps the start position at 1 or more. For such clients nothing is
            ' stored and the call reports success.
            If VB6Wrapper.Len(_session.GetCurrentClientID) >= 3 AndAlso VB6Wrapper.Mid(_session.GetCurrentClientID, VB6Wrapper.Len(_session.GetCurrentClientID()) - 2, -1) = "-TM" Then
                bSaveOnTerminal = False
                lReturnValue = 0
            End If

            If bSaveOnTerminal Then
                ' Kept so the real code can be put back after the packet is built with
                ' UNCONFIRMED. It is restored only on the success paths, so after a failure or
                ' exception oTxInfo may still carry UNCONFIRMED.
                lOriginalResponseCode = oTxInfo.lResponseCode

                ' save approved, referred and declined transactions

                If ((oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED Or
                     oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED Or
                     oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED)) Then

                    ' The session setting picks the storage target. False builds a PAYROUTERCSV
                    ' packet and appends it to the offline transactions file; True builds an E2EE
                    ' save request and passes it to SaveTransactionToDevice.
                    If _session.Parameters.bStoreOfflineTxsOnPed = False Then

                        oPayLoadPacket = New TPRPayLoadPacket(_session)
                        oTransFile = New TPRTransactionFile

                        ' The merchant and client IDs are set on oExtraInfo before BuildPacket,
                        ' which receives oExtraInfo along with the transaction.
                        oExtraInfo.strMerchantID = _session.GetCurrentMerchantID
                        oExtraInfo.strClientID = _session.GetCurrentClientID()

                        ' Set Transaction ResponseCode to UNCONFIRMED if AUTHORISED
                        If (_session.Parameters.bOfflineConfirmTransaction And oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED) Then
                            oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED
                        End If

                        ' BuildPacket fills strPayLoadData through its ByRef argument. A nonzero
                        ' result copies the packet's error into this object and skips the file
                        ' write.
                        If (oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV, oTxInfo, strPayLoadData, oExtraInfo) <> 0) Then
                            m_strErrorMessage = oPayLoadPacket.strErrorMessage
                            m_lErrorCode = oPayLoadPacket.lErrorCode
                        ElseIf (oTransFile.AddTransaction(_session.Parameters.strOfflineTransFileLocation, VB6Wrapper.Iif(_session.Parameters.strOfflineBackupTransFileLocation = "", False, True), _session.Parameters.strOfflineBackupTransFileLocation, _session.Parameters.bOfflineEncryptTransFile, strPayLoadData) <> 0) Then
                            m_strErrorMessage = oTransFile.strErrorMessage
                            m_lErrorCode = oTransFile.lErrorCode
                        Else
                            If strDecryptedPan.Length > 0 Then
                                oTxInfo.strPan = strDecryptedPan
                            End If
                            ' Puts back the response code captured before the UNCONFIRMED change,
                            ' so the caller sees the real outcome.
                            oTxInfo.lResponseCode = lOriginalResponseCode
                            lReturnValue = 0
                        End If

                    Else

                        oPayLoadPacket = New TPRPayLoadPacket(_session)

                        oExtraInfo.strMerchantID = _session.GetCurrentMerchantID
                        oExtraInfo.strClientID = _session.GetCurrentClientID()

                        ' Set Transaction ResponseCode to UNCONFIRMED if AUTHORISED
                        If (_session.Parameters.bOfflineConfirmTransaction And oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED) Then
                            oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED
                        End If

                        ' Follows the same flow as the file path but uses the E2EE save request
                        ' packet type. The ID and UNCONFIRMED steps are repeated above because
                        ' this branch does not pass through the earlier ones.
                        If (oPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_E2EESAVEREQUEST, oTxInfo, strPayLoadData, oExtraInfo) <> 0) Then
                            m_strErrorMessage = oPayLoadPacket.strErrorMessage
                            m_lErrorCode = oPayLoadPacket.lErrorCode
                        ElseIf (SaveTransactionToDevice(strPayLoadData, oTxInfo) = 0) Then
                            oTxInfo.lResponseCode = lOriginalResponseCode
                            lReturnValue = 0
                        End If

                    End If

                End If
            End If
        Catch ex As Exception
            ' Any exception, including one raised inside the packet or file objects, ends as
            ' failure with the message prefixed by this method's name.
            m_strErrorMessage = "TPROfflineTransaction.SaveTransactionToFile() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturnValue = 1
        End Try

        Return lReturnValue


    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction.GenerateLocalAuthCode
    ''' <summary>
    '''  Generates the authcode for an offline transaction
    ''' </summary>
    ''' <param name="oTxInfo">Transaction object</param>
    ''' <returns> An authcode made of four digits taken from the transaction amounts and
    '''   reference number, followed by a check digit </returns>
    ''' ----------------------------------------------------------------------------------------
    Function GenerateLocalAuthCode(ByRef oTxInfo As PRClientTransInfo) As String

        Dim strAuthCode As String
        Dim strTempAuthCode As String
        strAuthCode = ""
        Dim iLoop As Short
        Dim NumberToAdd As Long

        ' Adds the sale, cash and gratuity amounts, converted with TextUtils.ConvertToInt, to the
        ' reference number, then works on the decimal text of that total. Example: sale 1234, cash
        ' 0, gratuity 0 and reference 56 give "1290".
        strTempAuthCode = CStr(TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + TextUtils.ConvertToInt(oTxInfo.strCashAmount) + TextUtils.ConvertToInt(oTxInfo.strGratuity) + oTxInfo.lTransRefNo)
        NumberToAdd = VB6Wrapper.Len(strTempAuthCode)

        ' Normalises the text to four digits. Longer totals keep the characters from position
        ' Len-3 onward, which are the last four. Shorter ones are left-padded with zeros, so 7
        ' becomes "0007", and a four-digit total passes through unchanged.
        If NumberToAdd > 4 Then
            strTempAuthCode = VB6Wrapper.Mid(strTempAuthCode, VB6Wrapper.Len(strTempAuthCode) - 3, -1)
        ElseIf NumberToAdd = 3 Then
            strTempAuthCode = "0" & strTempAuthCode
        ElseIf NumberToAdd = 2 Then
            strTempAuthCode = "00" & strTempAuthCode
        ElseIf NumberToAdd = 1 Then
            strTempAuthCode = "000" & strTempAuthCode
        End If

        strAuthCode = ""

        ' Walks the four digits from right to left, doubling those in positions 4 and 2 and
        ' concatenating the products as text, so a doubled 9 adds "18". For "1290" the steps give
        ' "0", "9", "4" and "1", which makes "0941".
        For iLoop = 4 To 1 Step -1
            strAuthCode = strAuthCode & CStr(CShort(VB6Wrapper.Mid(strTempAuthCode, iLoop, 1)) * VB6Wrapper.Iif(iLoop Mod 2 = 0, 2, 1))
        Next

        Dim numMultiplyAdd As Short = 0
        ' Adds every character of the product string, so a two-digit product contributes both of
        ' its digits, as in the Luhn check. For "0941" the sum is 14.
        For iLoop = 1 To CShort(VB6Wrapper.Len(strAuthCode))
            numMultiplyAdd = numMultiplyAdd + CShort(VB6Wrapper.Mid(strAuthCode, iLoop, 1))
        Next

        ' The check digit lifts the sum to the next multiple of ten: 14 gives 10 - 4 = 6. A sum
        ' already ending in 0 gives 0, so the result is always a single digit.
        If numMultiplyAdd Mod 10 = 0 Then
            numMultiplyAdd = 0
        Else
            numMultiplyAdd = 10 - numMultiplyAdd Mod 10
        End If

        ' The code is the four digits followed by the check digit, so the example returns "12906".
        GenerateLocalAuthCode = strTempAuthCode & numMultiplyAdd

    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction ValidateAmountField
    ''' <summary>
    ''' Checks if the supplied parameter is a valid monetary amount
    ''' </summary>
    ''' <param name="strAmount">Value to be checked</param>
    ''' <returns> True - valid amount
    '''           False - invalid amount </returns>
    ''' ----------------------------------------------------------------------------------------
    Private Function ValidateAmountField(ByVal strAmount As Integer) As Boolean

        ' Starts as invalid, and every check below must pass to set True. Because the parameter is
        ' an Integer, CStr yields digits with at most a leading minus, so only negative values
        ' return False.
        ValidateAmountField = False

        If VB6Wrapper.Len(CStr(strAmount)) > 0 Then
            If (VB6Wrapper.IsNumeric(CStr(strAmount))) Then
                If VB6Wrapper.Instr(CStr(strAmount), "-") = 0 And VB6Wrapper.Instr(CStr(strAmount), "+") = 0 And VB6Wrapper.Instr(CStr(strAmount), ".") = 0 Then
                    ' not a SIGNED amount - cool
                    ValidateAmountField = True
                End If
            End If
        End If

    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction GetDataFieldRequirementsBitmap
    ''' <summary>
    ''' Creates a bitmap of the various transaction fields configured for this scheme, like
    '''   PAN, expiry date...
    ''' </summary>
    ''' <param name="oTxInfo">Transaction object</param>
    ''' <param name="oCardConfig">Card scheme configuration object</param>
    ''' <param name="lDataFieldsBitmap">Returns a bitmap of the requied fields</param>
    ''' <returns> 0 - success
    '''           1 - failure </returns>
    ''' ----------------------------------------------------------------------------------------
    Private Function GetDataFieldRequirementsBitmap(ByRef oTxInfo As PRClientTransInfo,
                                                    ByRef oCardConfig As TPRCardConfiguration,
                                                    ByRef lDataFieldsBitmap As Integer) As Integer

        Dim lCount As Integer
        Dim lCounter As Integer
        Dim lConfigBitmap As Integer
        Dim lEntryMode As Integer
        Dim lTransMode As Integer
        Dim bFound As Boolean

        Try

            ' set default return value to indicate error
            GetDataFieldRequirementsBitmap = 1

            ' Cleared first so the caller's variable keeps no bits from before this call.
            lDataFieldsBitmap = 0

            ' Card-type checks are read only when lDataEntry is 0, and only from record 0 of the
            ' card-type table. Config bits are remapped, not copied: 2 stays 2, 4 becomes 32 and
            ' 16 becomes 8, so a config of 22 (2+4+16) yields 42. A non-numeric field makes CInt
            ' throw, and the Catch turns that into a return of 1.
            If oTxInfo.lDataEntry = 0 Then
                lConfigBitmap = CInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CHECKSBITMAP, 0))
                If (lConfigBitmap And 2) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 2
                End If
                If (lConfigBitmap And 4) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 32
                End If
                If (lConfigBitmap And 16) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 8
                End If

                ' An issue-number length of 1 sets bit 64 and a length of 2 sets bit 128. Any
                ' other value adds neither bit.
                If TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ISSUENOLENGTH, 0)) = 1 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 64
                ElseIf TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ISSUENOLENGTH, 0)) = 2 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 128
                End If

            End If

            ' find the first scheme-entrymode-transmode combination that matches
            bFound = False
            ' Only the first matching extra-fields record is used, so record order decides
            ' precedence. A "*" record placed ahead of a scheme-specific one shadows it.
            lCounter = 0
            lCount = oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_EXTRAFIELDS)
            lEntryMode = GetDataEntryBitmapValue(oTxInfo.lDataEntry)
            lTransMode = GetTransModeBitmapValue(oTxInfo.lTransactionMode)
            ' A record matches when its scheme name equals the transaction's scheme ignoring case,
            ' or is "*", and its entry-mode and trans-mode bitmaps each share a bit with this
            ' transaction's single-bit values. The loop stops with lCounter on the match, and that
            ' index is reused to read the record.
            While (Not bFound And lCounter < lCount)

                If (VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_EXTRAFIELDS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lCounter)) = VB6Wrapper.UCase(oTxInfo.strScheme) Or
                    oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_EXTRAFIELDS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lCounter) = "*") And
                   (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_EXTRAFIELDS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP, lCounter)) And lEntryMode) <> 0 And
                   (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_EXTRAFIELDS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSMODEBITMAP, lCounter)) And lTransMode) <> 0 Then

                    bFound = True
                Else
                    lCounter = lCounter + 1
                End If

            End While

            ' If no record matches, only the card-type bits are returned and the method still
            ' reports success.
            If bFound Then

                lConfigBitmap = CInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_EXTRAFIELDS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_EXTRAFIELDS, lCounter))

                ' Each If/ElseIf group treats its config bits as alternatives, so the lowest set
                ' bit in a group wins. Example: a value of 11 (1+2+8) sets 256 for bit 1, ignores
                ' bit 2, and sets 2048 for bit 8, giving 2304 on top of any card-type bits.
                If (lConfigBitmap And 1) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 256
                ElseIf (lConfigBitmap And 2) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 512
                End If

                If (lConfigBitmap And 4) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 1024
                ElseIf (lConfigBitmap And 8) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 2048
                ElseIf (lConfigBitmap And 16) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 4096
                ElseIf (lConfigBitmap And 32) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 8192
                End If

                If (lConfigBitmap And 256) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 16384
                ElseIf (lConfigBitmap And 512) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 32768
                End If

                If (lConfigBitmap And 1024) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 65536
                ElseIf (lConfigBitmap And 2048) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 131072
                End If

                If (lConfigBitmap And 4096) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 262144
                ElseIf (lConfigBitmap And 8192) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 524288
                End If

                ' This last pair maps config bit 32768 to 2097152 and, failing that, 65536 to
                ' 4194304.
                If (lConfigBitmap And 32768) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 2097152
                ElseIf (lConfigBitmap And 65536) <> 0 Then
                    lDataFieldsBitmap = lDataFieldsBitmap Or 4194304
                End If

            End If

            ' return successful
            GetDataFieldRequirementsBitmap = 0

        Catch ex As Exception
            ' Reached, for example, when CInt meets a non-numeric extra-fields value. The output
            ' bitmap may then hold bits set before the exception.
            m_strErrorMessage = "TPROfflineTransaction.GetDataFieldRequirementsBitmap() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetDataFieldRequirementsBitmap = 1
        End Try

    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction.GetAllowedTransactionTypesBitmap
    ''' <summary>
    ''' Creates a bitmap of allowed transaction types based on the scheme, entry mode and
    '''   transaction mode of the transaction
    ''' </summary>
    ''' <param name="oTxInfo">Transaction object</param>
    ''' <param name="oCardConfig">Card scheme configuration object</param>
    ''' <param name="lAllowedTransactionsBitmap">Return value - bitmap of allowed transaction
    '''        types</param>
    ''' <returns> 0 - success
    '''           1 - failure
    ''' </returns>
    ''' ----------------------------------------------------------------------------------------
    Private Function GetAllowedTransactionTypesBitmap(ByRef oTxInfo As PRClientTransInfo,
                                                    ByRef oCardConfig As TPRCardConfiguration,
                                                    ByRef lAllowedTransactionsBitmap As Integer) As Integer

        Dim lCounter As Integer
        Dim lCount As Integer
        Dim lAllowedTransTypes As Integer
        Dim lSchemeAllowedTransTypes As Integer
        Dim lEntryMode As Integer
        Dim lTransMode As Integer

        Try

            ' set default return value to indicate error
            GetAllowedTransactionTypesBitmap = 1

            ' Cleared first so the early error returns below leave it at 0 alongside the result of
            ' 1.
            lAllowedTransactionsBitmap = 0

            ' Single-bit values for this transaction's entry and transaction modes, which are
            ' ANDed against the configuration bitmaps below.
            lEntryMode = GetDataEntryBitmapValue(oTxInfo.lDataEntry)
            lTransMode = GetTransModeBitmapValue(oTxInfo.lTransactionMode)

            ' check that the card entry type is allowed
            If (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP, 0)) And lEntryMode) = 0 Then
                SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_DATAENTRYMODENOTSUPPORTED, oTxInfo)
            Else
                ' check that the transaction mode is allowed
                If (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSMODEBITMAP, 0)) And lTransMode) = 0 Then
                    SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSMODENOTSUPPORTED, oTxInfo)
                Else
                    ' get allowed transaction types for this scheme type
                    lSchemeAllowedTransTypes = TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_SCHEMERULES, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSTYPESBITMAP, 0))

                    ' combine the transaction types of every matching scheme-entrymode record
                    lCounter = 0
                    ' Every limits record for this scheme, or "*", whose entry-mode bitmap
                    ' overlaps contributes its transaction types by OR. Transaction mode is not
                    ' checked here, and with no matching record the union stays 0.
                    lCount = oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS)
                    lAllowedTransTypes = 0
                    While (lCounter < lCount)

                        If (VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lCounter)) = VB6Wrapper.UCase(oTxInfo.strScheme) Or
                            oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lCounter) = "*") And
                           (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP, lCounter)) And lEntryMode) <> 0 Then

                            lAllowedTransTypes = lAllowedTransTypes Or TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_TRANSTYPESBITMAP, lCounter))
                        End If

                        lCounter = lCounter + 1

                    End While

                    ' a transaction type is allowed when both the limits records and the scheme rules allow it

                    If ((lAllowedTransTypes And 1) <> 0 And
                        (lSchemeAllowedTransTypes And 1) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 1
                    End If

                    If ((lAllowedTransTypes And 2) <> 0 And
                        (lSchemeAllowedTransTypes And 2) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 2
                    End If

                    If ((lAllowedTransTypes And 4) <> 0 And
                        (lSchemeAllowedTransTypes And 4) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 4
                    End If

                    If ((lAllowedTransTypes And 8) <> 0 And
                        (lSchemeAllowedTransTypes And 8) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 8
                    End If

                    If ((lAllowedTransTypes And 16) <> 0 And
                        (lSchemeAllowedTransTypes And 16) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 16
                    End If

                    If ((lAllowedTransTypes And 32) <> 0 And
                        (lSchemeAllowedTransTypes And 32) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 32
                    End If

                    If ((lAllowedTransTypes And 64) <> 0 And
                        (lSchemeAllowedTransTypes And 64) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 64
                    End If

                    If ((lAllowedTransTypes And 128) <> 0 And
                        (lSchemeAllowedTransTypes And 128) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 128
                    End If

                    If ((lAllowedTransTypes And 256) <> 0 And
                        (lSchemeAllowedTransTypes And 256) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 256
                    End If

                    If ((lAllowedTransTypes And 65536) <> 0 And
                        (lSchemeAllowedTransTypes And 65536) <> 0) Then

                        lAllowedTransactionsBitmap = lAllowedTransactionsBitmap Or 65536
                    End If

                    ' An empty intersection is reported as TRANSNOTSUPPORTED and returns 1.
                    ' Success needs at least one type allowed by both sources.
                    If lAllowedTransactionsBitmap = 0 Then
                        SetTransactionErrorCodeAndMessage(TRANSACTION_ERRORTYPES.TRANS_ET_TRANSNOTSUPPORTED, oTxInfo)

                    Else
                        ' return successful
                        GetAllowedTransactionTypesBitmap = 0
                    End If

                End If

            End If

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.GetAllowedTransactionTypesBitmap() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetAllowedTransactionTypesBitmap = 1
        End Try

    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction.GetAllowedCurrencies
    ''' <summary>
    ''' Returns a string of allowed currency codes based on the scheme and entry mode
    ''' of the transaction
    ''' </summary>
    ''' <param name="oTxInfo">Transaction object</param>
    ''' <param name="oCardConfig">Card scheme configuration object</param>
    ''' <param name="strAllowedCurrencies">Returns the string of allowed codes</param>
    ''' <returns> 0 - success
    '''           1 - failure </returns>
    ''' ----------------------------------------------------------------------------------------
    Private Function GetAllowedCurrencies(ByRef oTxInfo As PRClientTransInfo,
                                          ByRef oCardConfig As TPRCardConfiguration,
                                          ByRef strAllowedCurrencies As String) As Integer

        Dim lCounter As Integer
        Dim lCount As Integer
        Dim lCurrencyPos As Integer
        Dim lLen As Integer
        Dim strTempCurrencies As String
        Dim strCurrency As String

        Try

            ' strAllowedCurrencies is only appended to and never cleared here, so the caller must
            ' pass it in empty.
            GetAllowedCurrencies = 1

            ' Only the entry mode takes part in the matching below.
            Dim lEntryMode As Integer = GetDataEntryBitmapValue(oTxInfo.lDataEntry)
            Dim lTransMode As Integer = GetTransModeBitmapValue(oTxInfo.lTransactionMode)

            ' Get allowed currencies based on scheme and entry mode. Ignore trans mode and trans type
            ' restrictions for now.
            lCounter = 0
            lCount = oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS)
            strTempCurrencies = ""
            ' Collects the currency code from every limits record that matches the scheme (or "*")
            ' and the entry mode into one concatenated string. A code already found anywhere in
            ' that string is not added again, so records with 826, 978 and 826 give "826978".
            While (lCounter < lCount)

                If (VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lCounter)) = VB6Wrapper.UCase(oTxInfo.strScheme) Or
                    oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, lCounter) = "*") And
                            (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_DATAENTRYBITMAP, lCounter)) And lEntryMode) <> 0 Then

                    ' append this currency onto the list
                    strCurrency = oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_LIMITS, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE, lCounter)
                    If VB6Wrapper.Instr(strTempCurrencies, strCurrency) = 0 Then
                        strTempCurrencies = strTempCurrencies & strCurrency
                    End If

                End If

                lCounter = lCounter + 1

            End While

            ' No matching limits record means no currency at all, reported as
            ' ERRNO_OFFLINETX_NOCURRENCIES with a return of 1.
            If VB6Wrapper.Len(strTempCurrencies) = 0 Then
                m_strErrorMessage = "No currencies configured for this card scheme"
                m_lErrorCode = ERRNO_OFFLINETX_NOCURRENCIES
            Else
                ' For each currency in the list of allowed currencies, build up a string containing the
                ' ISO code and exponent pairs listed in the allowed currencies table
                lCounter = 0
                lCount = oCardConfig.GetRecordCount(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CURRENCY)
                lCurrencyPos = 1
                lLen = VB6Wrapper.Len(strTempCurrencies)
                ' Steps through the list three characters at a time, so each code is taken to be
                ' three characters long. For "826978" the positions are 1 and 4, and the loop ends
                ' once lCurrencyPos reaches the string length.
                While (lCurrencyPos < lLen)

                    For lCounter = 0 To lCount - 1
                        ' Uses the first currency-table record with the same code and appends that
                        ' code followed by its exponent. With single-digit exponents of 2 the
                        ' example yields "82629782", and codes absent from the currency table are
                        ' skipped without error.
                        If oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CURRENCY, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE, lCounter) = VB6Wrapper.Mid(strTempCurrencies, lCurrencyPos, 3) Then
                            strAllowedCurrencies = strAllowedCurrencies & oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CURRENCY, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURRISOCODE, lCounter) & oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CURRENCY, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CURREXPONENT, lCounter)
                            Exit For
                        End If
                    Next lCounter

                    lCurrencyPos = lCurrencyPos + 3

                End While

                ' check that there are allowed currencies for this scheme
                If VB6Wrapper.Len(strAllowedCurrencies) = 0 Then
                    ' This second check covers limits codes that exist but none of which appears
                    ' in the currency table.
                    m_strErrorMessage = "No currencies configured for this card scheme"
                    m_lErrorCode = ERRNO_OFFLINETX_NOCURRENCIES
                Else
                    ' return successful
                    GetAllowedCurrencies = 0
                End If

            End If

        Catch ex As Exception
            m_strErrorMessage = "TPROfflineTransaction.GetAllowedCurrencies() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetAllowedCurrencies = 1
        End Try

    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction.GetDataEntryBitmapValue
    ''' <summary>
    ''' Returns the bitmap value for a specified entry mode - entry modes in the offline card config are
    ''' stored as bitmaps not as simple enums
    ''' </summary>
    ''' <param name="lDataEntry"></param>
    ''' <returns> a bitmap value </returns>
    ''' ----------------------------------------------------------------------------------------
    Private Function GetDataEntryBitmapValue(ByVal lDataEntry As PRClientTransInfo.PRTRANSINFO_DATAENTRY) As Integer

        ' Each entry mode maps to a distinct power of two so it can be ANDed against the
        ' DATAENTRYBITMAP fields: keyed 1, dipped 4, none 8, tapped 16, and any other value 2.
        Select Case lDataEntry
            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED
                GetDataEntryBitmapValue = 4

            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED
                GetDataEntryBitmapValue = 1

            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_NONE
                GetDataEntryBitmapValue = 8

            Case PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED
                GetDataEntryBitmapValue = 16

            Case Else
                GetDataEntryBitmapValue = 2 'swiped
        End Select

    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction.GetTransModeBitmapValue
    ''' <summary>
    ''' Returns the bitmap value for a specified transaction mode - transaction modes in the offline
    ''' card config are stored as bitmaps not as simple enums
    ''' </summary>
    ''' <param name="lTransMode"></param>
    ''' <returns> a bitmap value </returns>
    ''' ----------------------------------------------------------------------------------------
    Private Function GetTransModeBitmapValue(ByVal lTransMode As PRClientTransInfo.PRTRANSINFO_TRANSMODE) As Integer

        ' Customer present maps to 1, mail order to 2 and electronic to 4. Any other mode falls to
        ' 8, so it matches only config bitmaps that include bit 8.
        Select Case lTransMode
            Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_MAILORDER
                GetTransModeBitmapValue = 2

            Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_CUSTPRESENT
                GetTransModeBitmapValue = 1

            Case PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TM_ELECTRONIC
                GetTransModeBitmapValue = 4

            Case Else
                GetTransModeBitmapValue = 8
        End Select

    End Function


    ''' ----------------------------------------------------------------------------------------
    ''' Method: TPROfflineTransaction.GetTransTypeBitmapValue
    ''' <summary>
    ''' Returns the bitmap value for a specified transaction type - transaction types in the offline
    ''' card config are stored as bitmaps not as simple enums
    ''' </summary>
    ''' <param name="lTransType"></param>
    ''' <returns> 0 or a bitmap value </returns>
    ''' ----------------------------------------------------------------------------------------
    Private Function GetTransTypeBitmapValue(ByVal lTransType As PRClientTransInfo.PRTRANSINFO_TRANSTYPES) As Integer

        ' These values line up with the bits intersected in GetAllowedTransactionTypesBitmap.
        ' Cheque authorisation takes 256, while pre-auth refund and final refund take 64 and 128.
        ' A type not listed leaves the function at its default of 0, which ANDs to 0 with any
        ' bitmap.
        Select Case lTransType
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SALE
                GetTransTypeBitmapValue = 1
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC
                GetTransTypeBitmapValue = 2
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV
                GetTransTypeBitmapValue = 4
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHSALE
                GetTransTypeBitmapValue = 8
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALSALE
                GetTransTypeBitmapValue = 16
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_REFUND
                GetTransTypeBitmapValue = 32
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CHEQUEAUTH
                GetTransTypeBitmapValue = 256
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PREAUTHREFUND
                GetTransTypeBitmapValue = 64
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_FINALREFUND
                GetTransTypeBitmapValue = 128
            Case PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_PAYMENT
                GetTransTypeBitmapValue = 65536
        End Select

    End Function


End Class
