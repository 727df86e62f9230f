' Converts a TransactionInfo to and from one delimited record of positional string fields. The
' index constants on TransactionInfo decide where each value goes, and CSVRecord joins or splits
' the fields. SerialiseObject masks the card number, blanks the track data and several other
' slots, and encodes the merchant and customer receipt rules as "1"/"0" flags. DeSerialiseObject
' reads the same positions back and rebuilds both ReceiptRules objects, so the two methods must
' agree on every index and every flag encoding. Some written slots are never read back, such as
' the receipt-terminal flags, the EMV transaction type and the completion flag.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData

Friend Class SerialiseTransInfo

    ''' <summary>
    ''' Returns the joined record, or an empty string after a critical log entry when
    ''' transactionInfo is Nothing. Each slot is chosen by a TransactionInfo index constant, so the
    ''' layout comes from those constants and not from the order of these assignments.
    ''' </summary>
    Public Function SerialiseObject(ByRef transactionInfo As TransactionInfo) As String

        Dim objectToSerialise As String = ""

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, New ErrorInfo())
            Return objectToSerialise
        End If

        ' An upper bound of 103 gives 104 elements, indices 0 to 103, so an index constant above
        ' 103 would raise IndexOutOfRangeException on assignment.
        Dim csvFields(103) As String
        Dim record As String = ""

        record = ""
        ' Enum values are written as their numeric text through CType to String, and
        ' DeSerialiseObject turns that text back into numbers.
        csvFields(TransactionInfo.DataEntryIndex) = CType(transactionInfo.DataEntry, String)
        csvFields(TransactionInfo.TransModeIndex) = CType(transactionInfo.TransMode, String)
        ' Positions 2, 30 and 95 have no named index here and are always written empty.
        csvFields(2) = ""
        ' Only the masked form of the card number goes into the record. DeSerialiseObject copies
        ' that masked text into CardNumber, so the full number does not survive a round trip.
        ' Track one and track two data are always blank.
        csvFields(TransactionInfo.MaskedCardNumberIndex) = ObscureData.ObscureCardNumber(transactionInfo.CardNumber)
        csvFields(TransactionInfo.TrackTwoDataIndex) = ""
        csvFields(TransactionInfo.TrackOneDataIndex) = ""
        ' The expiry-date slot carries StartDate, and DeSerialiseObject reads this slot back into
        ' StartDate, so the pairing holds across a round trip.
        csvFields(TransactionInfo.ExpiryDateIndex) = transactionInfo.StartDate
        csvFields(TransactionInfo.IssueNoIndex) = transactionInfo.IssueNumber
        csvFields(TransactionInfo.TransTypeIndex) = CType(transactionInfo.TransType, String)
        csvFields(TransactionInfo.TransAmountIndex) = transactionInfo.TransactionAmount
        csvFields(TransactionInfo.CashAmountIndex) = transactionInfo.CashAmount
        csvFields(TransactionInfo.TransStateIndex) = CType(transactionInfo.CurrentTransactionState, String)
        csvFields(TransactionInfo.AuthCodeIndex) = transactionInfo.AuthorisationCode
        csvFields(TransactionInfo.AuthMessageIndex) = transactionInfo.AuthorisationMessage
        csvFields(TransactionInfo.TransRefIndex) = CType(transactionInfo.TransactionReference, String)
        csvFields(TransactionInfo.ReferralPhoneNumIndex) = transactionInfo.ReferralPhoneNumber
        csvFields(TransactionInfo.AuthSourceIndex) = CType(transactionInfo.AuthSource, String)
        csvFields(TransactionInfo.TerminalIdIndex) = transactionInfo.TerminalId
        csvFields(TransactionInfo.MerchantNumIndex) = transactionInfo.MerchantNumber
        csvFields(TransactionInfo.CardSchemeIndex) = transactionInfo.CardScheme
        csvFields(TransactionInfo.CurrencyCodeIndex) = transactionInfo.CurrencyCode
        ' The exchange rate, converted amount, margin rate and provider script slots are always
        ' empty. The DCC values that follow come from GetDccFieldValue instead.
        csvFields(TransactionInfo.ExchangeRateIndex) = ""
        csvFields(TransactionInfo.ConvertedAmountIndex) = ""
        csvFields(TransactionInfo.MarginRateIndex) = ""
        csvFields(TransactionInfo.ProviderScriptIndex) = ""
        ' The DCC slots are restored together by a single SetDccValues call on the read side.
        csvFields(TransactionInfo.DccCurrencyCodeIndex) = transactionInfo.GetDccFieldValue(Zenvito.Library.TransactionData.TransactionInfo.DccFields.DCCCurrencyCode)
        csvFields(TransactionInfo.DccConversionRateIndex) = transactionInfo.GetDccFieldValue(Zenvito.Library.TransactionData.TransactionInfo.DccFields.DCCConversionRate)
        csvFields(TransactionInfo.DccMarkupIndex) = transactionInfo.GetDccFieldValue(Zenvito.Library.TransactionData.TransactionInfo.DccFields.DCCMarkup)
        csvFields(TransactionInfo.ReferenceText1Index) = transactionInfo.ReferenceText1
        csvFields(TransactionInfo.ReferenceText2Index) = transactionInfo.ReferenceText2
        csvFields(30) = ""
        ' Both receipt-this-terminal flags are fixed at "1", and DeSerialiseObject does not read
        ' them.
        csvFields(TransactionInfo.ReceiptThisTerminalMerchIndex) = "1"
        csvFields(TransactionInfo.ReceiptThisTerminalCustIndex) = "1"
        ' GetReceiptRules(False) supplies the merchant rules and GetReceiptRules(True) the
        ' customer rules. ObscureDigitsLeft is stored inverted: False writes "1" and True writes
        ' "0", and the read side sets it to True only on "0".
        csvFields(TransactionInfo.ReceiptThisTerminalMerchObscureDigitsLeftIndex) = Iif(transactionInfo.GetReceiptRules(False).ObscureDigitsLeft = False, "1", "0")
        ' Only whether the count is positive is kept. On read, "1" becomes a count of 4, so a
        ' count of 6 is written as "1" and comes back as 4. A count of 0 is written as "0" and
        ' leaves the ReceiptRules default in place.
        csvFields(TransactionInfo.ReceiptThisTerminalMerchObscureDigitCountIndex) = Iif(transactionInfo.GetReceiptRules(False).ObscureDigitCount > 0, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintExpiryDateIndex) = Iif(transactionInfo.GetReceiptRules(False).PrintExpiryDate, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintStartDateIndex) = Iif(transactionInfo.GetReceiptRules(False).PrintStartDate, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintIssueNumberIndex) = Iif(transactionInfo.GetReceiptRules(False).PrintIssueNumber, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintSignatureLineIndex) = Iif(transactionInfo.GetReceiptRules(False).PrintSignatureLine, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintGratuityIndex) = Iif(transactionInfo.GetReceiptRules(False).PrintGratuityLine, "1", "0")
        ' The suppress-customer-number flag is always "1" for both receipts and is not restored.
        csvFields(TransactionInfo.ReceiptThisTerminalMerchSuppressCustNumIndex) = "1"
        csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintAuthSourceIndex) = Iif(transactionInfo.GetReceiptRules(False).PrintAuthSource, "1", "0")
        ' The customer flags use the same encodings as the merchant block above, including the
        ' inverted ObscureDigitsLeft flag and the count reduced to a 0/1 flag.
        csvFields(TransactionInfo.ReceiptThisTerminalCustObscureDigitsLeftIndex) = Iif(transactionInfo.GetReceiptRules(True).ObscureDigitsLeft = False, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalCustObscureDigitCountIndex) = Iif(transactionInfo.GetReceiptRules(True).ObscureDigitCount > 0, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalCustPrintExpiryDateIndex) = Iif(transactionInfo.GetReceiptRules(True).PrintExpiryDate, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalCustPrintStartDateIndex) = Iif(transactionInfo.GetReceiptRules(True).PrintStartDate, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalCustPrintIssueNumberIndex) = Iif(transactionInfo.GetReceiptRules(True).PrintIssueNumber, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalCustPrintSignatureLineIndex) = Iif(transactionInfo.GetReceiptRules(True).PrintSignatureLine, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalCustPrintGratuityIndex) = Iif(transactionInfo.GetReceiptRules(True).PrintGratuityLine, "1", "0")
        csvFields(TransactionInfo.ReceiptThisTerminalCustSuppressCustNumIndex) = "1"
        csvFields(TransactionInfo.ReceiptThisTerminalCustPrintAuthSourceIndex) = Iif(transactionInfo.GetReceiptRules(True).PrintAuthSource, "1", "0")
        csvFields(TransactionInfo.GreaterReportNameIndex) = ""
        csvFields(TransactionInfo.GreaterReportIdIndex) = ""
        csvFields(TransactionInfo.ReportInfoDisplayModeIndex) = ""
        csvFields(TransactionInfo.ReferenceText3Index) = transactionInfo.ReferenceText3
        csvFields(TransactionInfo.ReferenceText4Index) = transactionInfo.ReferenceText4
        csvFields(TransactionInfo.OdometerMandatoryIndex) = ""
        csvFields(TransactionInfo.CustomerVerificationMethodIndex) = CType(transactionInfo.CustomerVerificationMethod, String)
        'EMV START 
        csvFields(TransactionInfo.ApplicationLabelIndex) = transactionInfo.EmvApplicationIdentifier
        ' The EMV values are copied as text and read back from the same indices.
        ' EmvTransactionType, a few lines further down, is written but not restored.
        csvFields(TransactionInfo.ApplicationPreferredNameIndex) = transactionInfo.EmvApplicationLabel
        csvFields(TransactionInfo.ApplicationLabelIndexIndex) = transactionInfo.EmvPreferredApplicationLabel
        csvFields(TransactionInfo.TransactionCryptogramValueIndex) = transactionInfo.EmvTransactionCryptogram
        csvFields(TransactionInfo.TerminalVerificationResultsIndex) = transactionInfo.EmvTvr
        csvFields(TransactionInfo.TransactionResponseCodeIndex) = transactionInfo.EmvResponseCode
        'EmvTerminalSerialNumber
        csvFields(TransactionInfo.EmvTransactionTypeIndex) = transactionInfo.EmvTransactionType
        'EMVTransactionCurrencyCode
        csvFields(TransactionInfo.Emv_Aip) = transactionInfo.EmvAip
        csvFields(TransactionInfo.Emv_Atc) = transactionInfo.EmvAtc
        csvFields(TransactionInfo.Emv_UnpredictableNumber) = transactionInfo.EmvUnpredictableNumber
        csvFields(TransactionInfo.Emv_Iad) = transactionInfo.EmvIad
        csvFields(TransactionInfo.Emv_Auc) = transactionInfo.EmvAuc
        csvFields(TransactionInfo.Emv_Cid) = transactionInfo.EmvCid
        csvFields(TransactionInfo.Emv_Cvmr) = transactionInfo.EmvCvmr
        csvFields(TransactionInfo.Emv_AppVersion) = transactionInfo.EmvAppVersion
        csvFields(TransactionInfo.Emv_Tsi) = transactionInfo.EmvTsi
        csvFields(TransactionInfo.Emv_TerminalType) = transactionInfo.EmvTerminalType
        csvFields(TransactionInfo.Emv_TerminalCapabilities) = transactionInfo.EmvTerminalCapabilities
        csvFields(TransactionInfo.Emv_IacDenial) = transactionInfo.EmvIacDenial
        csvFields(TransactionInfo.Emv_IacOnline) = transactionInfo.EmvIacOnline
        csvFields(TransactionInfo.Emv_IacDefault) = transactionInfo.EmvIacDefault
        csvFields(TransactionInfo.Emv_DfName) = transactionInfo.EmvDfName
        csvFields(TransactionInfo.Emv_PanSequenceNumber) = transactionInfo.EmvPanSequenceNumber
        ' ObjectVersionNumberIndex receives the DccAccepted value as text, and DeSerialiseObject
        ' does not read this slot.
        csvFields(TransactionInfo.ObjectVersionNumberIndex) = CType(transactionInfo.DccAccepted, String)
        csvFields(TransactionInfo.CvmStringIndex) = ""
        csvFields(TransactionInfo.InputModeIndex) = ""
        csvFields(TransactionInfo.CreditAmountIndex) = ""
        ' The read side passes this base currency exponent to AddAllowedCurrency.
        csvFields(TransactionInfo.BaseCurrencyExponentIndex) = CType(transactionInfo.GetBaseCurrencyExponent, String)
        csvFields(TransactionInfo.DccCurrencyExponentIndex) = transactionInfo.GetDccFieldValue(Zenvito.Library.TransactionData.TransactionInfo.DccFields.DCCCurrencyExponent)
        ' The flag is "1" only when the state is NotProcessed and "0" for every other state. It is
        ' not read back.
        csvFields(TransactionInfo.TransComplete) = Iif(transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.NotProcessed, "1", "0")
        csvFields(TransactionInfo.Odometer) = CType(transactionInfo.OdometerReading, String)
        csvFields(TransactionInfo.RegistrationNumberIndex) = transactionInfo.RegistrationNumber
        csvFields(95) = ""
        ' The card classification is restored with CInt, so this slot must hold digits.
        csvFields(TransactionInfo.ClassificationIndex) = CType(transactionInfo.CardClassification, String)
        csvFields(TransactionInfo.DccMarkupIndicatorIndex) = transactionInfo.GetDccFieldValue(Zenvito.Library.TransactionData.TransactionInfo.DccFields.MarkupIndicator)


        Dim csvrecord As New CSVRecord

        ' BuildPacket receives the field array and the count 103, and leaves the joined text in
        ' record, which becomes the return value.
        csvrecord.BuildPacket(csvFields, 103, record)

        objectToSerialise = record

        Return objectToSerialise

    End Function

    ''' <summary>
    ''' Fills the supplied TransactionInfo in place from a record laid out as SerialiseObject writes
    ''' it. A Nothing record or a Nothing object is logged as critical and otherwise ignored.
    ''' </summary>
    Public Sub DeSerialiseObject(ByVal record As String, ByRef transactionInfo As TransactionInfo)

        If record Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, New ErrorInfo())
            Return
        End If

        Dim csvrecord As New CSVRecord
        ' Starts empty; BreakOutFields fills it and sets numFields.
        Dim csvFields(-1) As String
        Dim numFields As Integer
        Dim receiptRules As ReceiptRules = Nothing

        csvrecord.BreakOutFields(csvFields, numFields, record)

        ' The count check guards the fixed indices used below. A record with fewer than 103 fields
        ' leaves transactionInfo untouched and logs nothing.
        If numFields >= 103 Then

            transactionInfo.DataEntry = CType(TextUtils.ConvertToInt(csvFields(TransactionInfo.DataEntryIndex)), TransactionInfo.DataEntryType)
            transactionInfo.TransMode = CType(TextUtils.ConvertToInt(csvFields(TransactionInfo.TransModeIndex)), TransactionInfo.TransactionMode)
            ' The card number restored here is the masked text that SerialiseObject wrote.
            transactionInfo.CardNumber = csvFields(TransactionInfo.MaskedCardNumberIndex)
            transactionInfo.StartDate = csvFields(TransactionInfo.ExpiryDateIndex)
            transactionInfo.IssueNumber = csvFields(TransactionInfo.IssueNoIndex)
            ' CInt raises an exception on empty or non-numeric text. TransType, the DCC exponent,
            ' CustomerVerificationMethod and CardClassification therefore need digits in their
            ' slots, whereas the other numeric fields go through TextUtils.ConvertToInt.
            transactionInfo.TransType = CType(CInt(csvFields(TransactionInfo.TransTypeIndex)), TransactionInfo.TransactionType)
            transactionInfo.TransactionAmount = csvFields(TransactionInfo.TransAmountIndex)
            transactionInfo.CashAmount = csvFields(TransactionInfo.CashAmountIndex)
            transactionInfo.CurrentTransactionState = CType(TextUtils.ConvertToInt(csvFields(TransactionInfo.TransStateIndex)), TransactionInfo.TransactionState)
            transactionInfo.AuthorisationCode = csvFields(TransactionInfo.AuthCodeIndex)
            transactionInfo.AuthorisationMessage = csvFields(TransactionInfo.AuthMessageIndex)
            transactionInfo.TransactionReference = TextUtils.ConvertToInt(csvFields(TransactionInfo.TransRefIndex))
            transactionInfo.ReferralPhoneNumber = csvFields(TransactionInfo.ReferralPhoneNumIndex)
            transactionInfo.AuthSource = CType(TextUtils.ConvertToInt(csvFields(TransactionInfo.AuthSourceIndex)), TransactionInfo.AuthorisationSource)
            transactionInfo.TerminalId = csvFields(TransactionInfo.TerminalIdIndex)
            transactionInfo.MerchantNumber = csvFields(TransactionInfo.MerchantNumIndex)
            transactionInfo.CardScheme = csvFields(TransactionInfo.CardSchemeIndex)
            transactionInfo.CurrencyCode = csvFields(TransactionInfo.CurrencyCodeIndex)
            ' The currency is registered as allowed under the name "unknown", with the exponent
            ' taken from the base-exponent slot.
            transactionInfo.AddAllowedCurrency(csvFields(TransactionInfo.CurrencyCodeIndex), "unknown", TextUtils.ConvertToInt(csvFields(TransactionInfo.BaseCurrencyExponentIndex)))
            ' The arguments run code, markup, conversion rate, exponent, markup indicator, which
            ' is not the order the slots were written in. The two trailing values are passed
            ' empty.
            transactionInfo.SetDccValues(csvFields(TransactionInfo.DccCurrencyCodeIndex), csvFields(TransactionInfo.DccMarkupIndex), csvFields(TransactionInfo.DccConversionRateIndex), CInt(csvFields(TransactionInfo.DccCurrencyExponentIndex)), csvFields(TransactionInfo.DccMarkupIndicatorIndex), "", "")
            transactionInfo.ReferenceText1 = csvFields(TransactionInfo.ReferenceText1Index)
            transactionInfo.ReferenceText2 = csvFields(TransactionInfo.ReferenceText2Index)
            ' Each ReceiptRules starts new, and a property is set only when its flag matches. Any
            ' other flag value leaves the ReceiptRules default for that property.
            receiptRules = New ReceiptRules
            If csvFields(TransactionInfo.ReceiptThisTerminalMerchObscureDigitsLeftIndex) = "0" Then receiptRules.ObscureDigitsLeft = True
            If csvFields(TransactionInfo.ReceiptThisTerminalMerchObscureDigitCountIndex) = "1" Then receiptRules.ObscureDigitCount = 4
            If csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintExpiryDateIndex) = "1" Then receiptRules.PrintExpiryDate = True
            If csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintStartDateIndex) = "1" Then receiptRules.PrintStartDate = True
            If csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintIssueNumberIndex) = "1" Then receiptRules.PrintIssueNumber = True
            If csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintSignatureLineIndex) = "1" Then receiptRules.PrintSignatureLine = True
            If csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintGratuityIndex) = "1" Then receiptRules.PrintGratuityLine = True
            If csvFields(TransactionInfo.ReceiptThisTerminalMerchPrintAuthSourceIndex) = "1" Then receiptRules.PrintAuthSource = True
            ' False stores the merchant rules, matching GetReceiptRules(False) on the write side;
            ' the True call below stores the customer rules.
            transactionInfo.SetReceiptRules(False, receiptRules)

            receiptRules = New ReceiptRules
            If csvFields(TransactionInfo.ReceiptThisTerminalCustObscureDigitsLeftIndex) = "0" Then receiptRules.ObscureDigitsLeft = True
            If csvFields(TransactionInfo.ReceiptThisTerminalCustObscureDigitCountIndex) = "1" Then receiptRules.ObscureDigitCount = 4
            If csvFields(TransactionInfo.ReceiptThisTerminalCustPrintExpiryDateIndex) = "1" Then receiptRules.PrintExpiryDate = True
            If csvFields(TransactionInfo.ReceiptThisTerminalCustPrintStartDateIndex) = "1" Then receiptRules.PrintStartDate = True
            If csvFields(TransactionInfo.ReceiptThisTerminalCustPrintIssueNumberIndex) = "1" Then receiptRules.PrintIssueNumber = True
            If csvFields(TransactionInfo.ReceiptThisTerminalCustPrintSignatureLineIndex) = "1" Then receiptRules.PrintSignatureLine = True
            If csvFields(TransactionInfo.ReceiptThisTerminalCustPrintGratuityIndex) = "1" Then receiptRules.PrintGratuityLine = True
            If csvFields(TransactionInfo.ReceiptThisTerminalCustPrintAuthSourceIndex) = "1" Then receiptRules.PrintAuthSource = True
            transactionInfo.SetReceiptRules(True, receiptRules)

            transactionInfo.ReferenceText3 = csvFields(TransactionInfo.ReferenceText3Index)
            transactionInfo.ReferenceText4 = csvFields(TransactionInfo.ReferenceText4Index)
            transactionInfo.CustomerVerificationMethod = CType(CInt(csvFields(TransactionInfo.CustomerVerificationMethodIndex)), TransactionInfo.CustomerVerification)
            'EMV START
            transactionInfo.EmvApplicationIdentifier = csvFields(TransactionInfo.ApplicationLabelIndex)
            transactionInfo.EmvApplicationLabel = csvFields(TransactionInfo.ApplicationPreferredNameIndex)
            transactionInfo.EmvPreferredApplicationLabel = csvFields(TransactionInfo.ApplicationLabelIndexIndex)
            transactionInfo.EmvTransactionCryptogram = csvFields(TransactionInfo.TransactionCryptogramValueIndex)
            transactionInfo.EmvTvr = csvFields(TransactionInfo.TerminalVerificationResultsIndex)
            transactionInfo.EmvResponseCode = csvFields(TransactionInfo.TransactionResponseCodeIndex)
            'EmvTerminalSerialNumber
            'EmvTransactionType
            transactionInfo.EmvAip = csvFields(TransactionInfo.Emv_Aip)
            transactionInfo.EmvAtc = csvFields(TransactionInfo.Emv_Atc)
            transactionInfo.EmvUnpredictableNumber = csvFields(TransactionInfo.Emv_UnpredictableNumber)
            transactionInfo.EmvIad = csvFields(TransactionInfo.Emv_Iad)
            transactionInfo.EmvAuc = csvFields(TransactionInfo.Emv_Auc)
            transactionInfo.EmvCid = csvFields(TransactionInfo.Emv_Cid)
            transactionInfo.EmvCvmr = csvFields(TransactionInfo.Emv_Cvmr)
            transactionInfo.EmvAppVersion = csvFields(TransactionInfo.Emv_AppVersion)
            transactionInfo.EmvTsi = csvFields(TransactionInfo.Emv_Tsi)
            transactionInfo.EmvTerminalType = csvFields(TransactionInfo.Emv_TerminalType)
            transactionInfo.EmvTerminalCapabilities = csvFields(TransactionInfo.Emv_TerminalCapabilities)
            transactionInfo.EmvIacDenial = csvFields(TransactionInfo.Emv_IacDenial)
            transactionInfo.EmvIacOnline = csvFields(TransactionInfo.Emv_IacOnline)
            transactionInfo.EmvIacDefault = csvFields(TransactionInfo.Emv_IacDefault)
            transactionInfo.EmvDfName = csvFields(TransactionInfo.Emv_DfName)
            transactionInfo.EmvPanSequenceNumber = csvFields(TransactionInfo.Emv_PanSequenceNumber)
            transactionInfo.OdometerReading = TextUtils.ConvertToInt(csvFields(TransactionInfo.Odometer))
            transactionInfo.RegistrationNumber = csvFields(TransactionInfo.RegistrationNumberIndex)
            transactionInfo.CardClassification = CType(CInt(csvFields(TransactionInfo.ClassificationIndex)), TransactionInfo.CardClass)

        End If

    End Sub

End Class
