' Builds the text of a card-payment receipt in four sections: header, card details, amounts and
' trailer. Each section is returned through a ByRef string, and each of its lines is also recorded
' in a shared line array. Every Build method checks its inputs and returns 1 on a null argument or
' 0 on success. All output goes through AddLine, which cuts a line to the current print width and
' appends it to both the section buffer and _receiptLines. BuildHeaderSection is the only method
' that clears _receiptLines, so building the header first and the trailer last gives
' GetReceiptLines one receipt's lines in print order. Content depends on TransactionInfo state,
' entry method, per-copy receipt rules, DCC fields and the constructor flags for EMV dumping, card
' number obscuring and refund signatures.
Imports System.Text
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Common.TextUtils
Imports Zenvito.Library.Common.CurrencyUtils
Imports Zenvito.Library.Common.AsciiCharacter
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.Localisation.LocalisationLibrary
Imports System.Globalization

''' <summary>
''' Implements IReceipt for plain-text output. One instance holds the print width, the receipt date
''' and the accumulated lines, so building two receipts on the same instance at the same time would
''' mix their lines in _receiptLines.
''' </summary>
Friend Class TextReceipt
    Implements IReceipt

    ' internal store of error information
    Private _errorInfo As ErrorInfo
    ' Receipt date
    Private _receiptDate As DateTime
    ' Dumps the EMV data to the receipt
    Private _dumpEmvData As Boolean = False
    ' EMV dump bitmap controls which EMV data is printed on the receipt
    Private _emvDataBitmap As Integer = &H0
    ' Prints the customer receipt on signature refunds
    Private _refundSignatureCustomerReceipt As Boolean = False
    ' Receipt lines
    Private _receiptLines() As String = Nothing
    ' Receipt line count
    Private _receiptLineCount As Integer = 0
    ' Receipt pan obscuration
    Private _obscurePanMerchantCopy As Boolean = True
    'receipt print width
    Private _printWidth As Integer = 40

    ''' <summary>
    ''' Fixed captions. Printed text is fetched from LocalisationLibrary by MessageStrings keys with
    ''' the same names, except PRNMSG_SIGN, which is written exactly as declared here.
    ''' </summary>
    Private Const PRNMSG_KEEPCOPY As String = "KEEP THIS COPY FOR YOUR RECORDS"
    Private Const PRNMSG_TERMINAL As String = "TID:"
    Private Const PRNMSG_MERCHNO As String = "MID:"
    Private Const PRNMSG_REGISTER As String = "TILL : "
    Private Const PRNMSG_PRCLIENTID As String = "PAYROUTER CLIENTID   : "
    Private Const PRNMSG_PRMERCHID As String = "PAYROUTER MERCHANTID : "
    Private Const PRNMSG_RATE As String = "EX RATE : "
    Private Const PRNMSG_TOTAL As String = "TOTAL"
    Private Const PRNMSG_DEBIT As String = "YOUR ACCOUNT WILL BE DEBITED"
    Private Const PRNMSG_CREDIT As String = "YOUR ACCOUNT WILL BE CREDITED"
    Private Const PRNMSG_DEBITCREDIT As String = "WITH THE ABOVE AMOUNT"
    Private Const PRNMSG_CURRCHOSEN As String = "YOU HAVE CHOSEN TO PAY IN "
    Private Const PRNMSG_CUSTCOPY As String = "CUSTOMER COPY"
    Private Const PRNMSG_MERCHCOPY As String = "MERCHANT COPY"
    Private Const PRNMSG_THANKYOU As String = "************** THANK YOU ***************"
    ''' <summary>
    ''' Written without localisation above the signature caption; on a print width narrower than
    ''' this text, AddLine shortens it.
    ''' </summary>
    Private Const PRNMSG_SIGN As String = "........................................"
    Private Const PRNMSG_CUSTSIGN As String = "(Cardholder Signature)"
    Private Const PRNMSG_MERCHSIGN As String = "(Merchant Signature)"
    Private Const PRNMSG_TRANSCONFIRMED As String = "TRANSACTION CONFIRMED"
    Private Const PRNMSG_CARDTYPE As String = "CARD TYPE : "
    Private Const PRNMSG_CARDNO As String = "CARD NUMBER : "
    Private Const PRNMSG_EXPDATE As String = "EXPIRY DATE : "
    Private Const PRNMSG_STARTDATE As String = "START DATE : "
    Private Const PRNMSG_ISSUENO As String = "ISSUE NO : "
    Private Const PRNMSG_CUSTPRESENT As String = "CP"
    Private Const PRNMSG_CUSTNOTPRES As String = "CNP"
    Private Const PRNMSG_DUPLICATE As String = "DUPLICATE RECEIPT"
    Private Const PRNMSG_AUTHSRC As String = "AUTH SOURCE : "
    Private Const PRNMSG_FORACK1 As String = "I ACKNOWLEDGE I CAN PAY IN "
    Private Const PRNMSG_REFTEXT As String = "REF : "
    Private Const PRNMSG_REFTEXT2 As String = "REFERENCE2 : "
    Private Const PRNMSG_AID As String = "APP ID: "
    Private Const PRNMSG_APPEXPDATE As String = "EXPIRY: "
    Private Const PRNMSG_APPSTARTDATE As String = "START: "
    Private Const PRNMSG_PANSEQNO As String = "PAN SEQ: "
    Private Const PRNMSG_TVR As String = "TVR: "
    Private Const PRNMSG_TRANSCRYPTOGRAM As String = "TC: "
    Private Const PRNMSG_TRANSCRYPTOGRAMDECL As String = "AAC: "
    Private Const PRNMSG_RECEIPTCRYPTOGRAM As String = "RC  : "
    Private Const PRNMSG_DIPTRANSTYPE As String = "TT  : "
    Private Const PRNMSG_CUSTVERIFY As String = "CUST VERIFY : "
    Private Const PRNMSG_ERRORRECEIPT As String = "ERROR RECEIPT"
    Private Const PRNMSG_ERRNO As String = "ERROR NO: "
    Private Const PRNMSG_ERRMSG As String = "ERROR MSG:"
    Private Const PRNMSG_CURRCODE As String = "CURRENCY CODE: "
    Private Const PRNMSG_TRANSTYPE As String = "TT: "
    Private Const PRNMSG_AMOUNT As String = "AMOUNT: "
    Private Const PRNMSG_CASHBACK As String = "CASHBACK: "
    Private Const PRNMSG_RECPTNO As String = "RCPT NO: "
    Private Const PRNMSG_MILEAGE As String = "MILEAGE: "
    Private Const PRNMSG_SUPPID As String = "SUPPID: "
    Private Const PRNMSG_REG As String = "REG: "
    Private Const PRNMSG_AVAILABLESPEND As String = "AVAILABLE SPEND: "
    Private Const PRNMSG_DRIVERCODE As String = "DRV CODE:"
    Private Const PRNMSG_VEHICLECODE As String = "VEC CODE:"

    ''' <summary>
    ''' Compared with the contactless application identifier in BuildCardDetailsSection; when the
    ''' two are equal, the identifier is printed even if the DF name is longer.
    ''' </summary>
    Private Const PRNMSG_VISAAID As String = "A0000000031010"

    'Bitmask to control which EMV data is dumped to the receipt
    Private Const BM_EMV_APPLABEL As Integer = &H1
    Private Const BM_EMV_PREFAPPLABEL As Integer = &H2
    Private Const BM_EMV_CRYPTOGRAM As Integer = &H4
    Private Const BM_EMV_TVR As Integer = &H8
    Private Const BM_EMV_RESPONSECODE As Integer = &H10
    Private Const BM_EMV_CRYPTOAMOUNT As Integer = &H20
    Private Const BM_EMV_CRYPTOTYPE As Integer = &H40
    Private Const BM_EMV_TERMTRANSDATE As Integer = &H80
    Private Const BM_EMV_UNPREDNUMBER As Integer = &H100
    Private Const BM_EMV_IAD As Integer = &H200
    Private Const BM_EMV_AUC As Integer = &H400
    Private Const BM_EMV_CID As Integer = &H800
    Private Const BM_EMV_CVMR As Integer = &H1000
    Private Const BM_EMV_APPVERSION As Integer = &H2000
    Private Const BM_EMV_TSI As Integer = &H4000
    Private Const BM_EMV_TERMTYPE As Integer = &H8000
    Private Const BM_EMV_TERMCAPS As Integer = &H10000
    Private Const BM_EMV_IACDENIAL As Integer = &H20000
    Private Const BM_EMV_IACONLINE As Integer = &H40000
    Private Const BM_EMV_IACDEFAULT As Integer = &H80000
    Private Const BM_EMV_DFNAME As Integer = &H100000
    Private Const BM_EMV_PANSEQNO As Integer = &H200000
    ''' <summary>
    ''' This is the highest bit, yet DumpEmvData prints its line first, ahead of the application
    ''' label, so print order follows DumpEmvData and not bit order.
    ''' </summary>
    Private Const BM_EMV_APPID As Integer = &H400000

    ''' <summary>
    ''' Constructor that sets every receipt option; the print width stays at 40 until SetPrintWidth
    ''' is called.
    ''' </summary>
    Public Sub New(ByVal receiptDate As DateTime, ByVal dumpEmvData As Boolean, ByVal emvDataBitmap As Integer, ByVal refundSignatureCustomerReceipt As Boolean, ByVal obscurePanMerchantCopy As Boolean)
        _receiptDate = receiptDate
        _dumpEmvData = dumpEmvData
        _emvDataBitmap = emvDataBitmap
        _refundSignatureCustomerReceipt = refundSignatureCustomerReceipt
        _obscurePanMerchantCopy = obscurePanMerchantCopy
    End Sub

    ''' <summary>
    ''' Uses the current local time as the receipt date. The other options keep their field
    ''' defaults: no EMV dump, bitmap 0, merchant-copy card number obscured and no refund customer
    ''' signature.
    ''' </summary>
    Public Sub New()
        _receiptDate = DateTime.Now
        _dumpEmvData = False
    End Sub
    'add line to buffer and receipt line array
    Private Sub AddLine(ByRef buffer As StringBuilder, ByVal line As String)
        If buffer Is Nothing Or line Is Nothing Then
            Log(LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If
        If line.Length > _printWidth Then
            line = line.Substring(0, _printWidth)
        End If
        buffer.Append(line)
        buffer.Append(LfCr)
        ' ReDim Preserve allocates a new array of _receiptLineCount + 1 elements and copies the
        ' old ones into it, so an array returned earlier by GetReceiptLines does not receive this
        ' line.
        ReDim Preserve _receiptLines(_receiptLineCount)
        _receiptLines(_receiptLineCount) = line
        _receiptLineCount += 1
    End Sub

    ''' <summary>
    ''' Word-wraps the DCC trailer text into trailer lines. Returns 1 and adds nothing for null or
    ''' empty text; otherwise returns 0.
    ''' </summary>
    Private Function InternalFormatDccTrailor(ByRef buffer As StringBuilder, ByVal dccReceiptTrailor As String) As Integer
        If dccReceiptTrailor Is Nothing Then
            Log(LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo, -1)
            Return 1
        End If
        If dccReceiptTrailor.Length = 0 Then
            Log(LogFileSeverity.Errors, "Zero length value(s) passed", 0, _errorInfo, -1)
            Return 1
        End If
        Dim tempStringBuilder As New StringBuilder(EMPTY_STRING)
        Dim lineNumber As Integer = 0
        ' Words come from ConvertToWordArray, and each word is placed whole, never split across
        ' lines.
        Dim lines() As String = ConvertToWordArray(dccReceiptTrailor)
        Dim numberOfLines As Integer = lines.Length
        Dim dccReceiptString As New StringBuilder(EMPTY_STRING)
        For lineNumber = 1 To numberOfLines
            ' A word joins the current line, with a leading space, only if the result stays below
            ' _printWidth - 1. At width 40, a 30-character line plus a space plus a 7-letter word
            ' is 38, which is below 39, so the word joins. An 8-letter word gives 39, so the
            ' 30-character line is emitted and the word starts a new line. The first line
            ' therefore begins with a space, while wrapped lines do not.
            If dccReceiptString.Length + 1 + lines(lineNumber - 1).Length < _printWidth - 1 Then
                dccReceiptString.Append(Concatenate(SPACE, lines(lineNumber - 1)))
            Else
                AddLine(buffer, dccReceiptString.ToString)
                ' A word longer than the width still starts a line of its own, and AddLine then
                ' cuts it to _printWidth.
                dccReceiptString = New StringBuilder(lines(lineNumber - 1))
            End If
        Next
        ' Emits the last partial line, since the loop only emits a line when the next word
        ' overflows it.
        If dccReceiptString.Length > 0 Then
            AddLine(buffer, dccReceiptString.ToString)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Writes the EMV fields chosen by _emvDataBitmap as label-left, value-right lines framed by
    ''' blank lines. For example, bitmap &amp;H9 sets BM_EMV_APPLABEL and BM_EMV_TVR, which gives
    ''' blank, AppLabel, Tvr, blank. Null input logs an error and writes nothing, not even the
    ''' framing lines.
    ''' </summary>
    Private Sub DumpEmvData(ByRef transactionInfo As TransactionInfo, ByRef buffer As StringBuilder)
        If transactionInfo Is Nothing Or buffer Is Nothing Then
            Log(LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If
        AddLine(buffer, EMPTY_STRING)
        ' Each test is a bitwise And with a single mask, so any combination of bits works
        ' independently, and bits outside the defined masks are ignored.
        If (_emvDataBitmap And BM_EMV_APPID) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("APPID:", transactionInfo.EmvApplicationIdentifier, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_APPLABEL) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("AppLabel:", transactionInfo.EmvApplicationLabel, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_PREFAPPLABEL) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("PrefAppLabel:", transactionInfo.EmvPreferredApplicationLabel, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_CRYPTOGRAM) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("TransCryptoGram:", transactionInfo.EmvTransactionCryptogram, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_TVR) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("Tvr:", transactionInfo.EmvTvr, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_RESPONSECODE) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("ResponseCode:", transactionInfo.EmvResponseCode, _printWidth))
        End If
        ' CryptoType is tested before CryptoAmt even though its bit is higher, so these two lines
        ' print in this order.
        If (_emvDataBitmap And BM_EMV_CRYPTOTYPE) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("CryptoType:", transactionInfo.EmvTransactionType, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_CRYPTOAMOUNT) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("CryptoAmt:", transactionInfo.EmvCryptogramAmount, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_TERMTRANSDATE) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("TermTransDate:", transactionInfo.EmvTerminalTransactionDate, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_UNPREDNUMBER) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("UnpredictableNo:", transactionInfo.EmvUnpredictableNumber, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_IAD) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("Iad:", transactionInfo.EmvIad, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_AUC) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("Auc:", transactionInfo.EmvAuc, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_CID) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("Cid:", transactionInfo.EmvCid, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_CVMR) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("Cvnr:", transactionInfo.EmvCvmr, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_APPVERSION) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("AppVersion:", transactionInfo.EmvAppVersion, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_TSI) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("Tsi:", transactionInfo.EmvTsi, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_TERMTYPE) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("TermType:", transactionInfo.EmvTerminalType, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_TERMCAPS) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("TermCaps:", transactionInfo.EmvTerminalCapabilities, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_IACDENIAL) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("IacDenial:", transactionInfo.EmvIacDenial, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_IACONLINE) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("IacOnline:", transactionInfo.EmvIacOnline, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_IACDEFAULT) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("IacDefault:", transactionInfo.EmvIacDefault, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_DFNAME) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("DfName:", transactionInfo.EmvDfName, _printWidth))
        End If
        If (_emvDataBitmap And BM_EMV_PANSEQNO) <> 0 Then
            AddLine(buffer, LeftRightJustifyData("PanSeqNo:", transactionInfo.EmvPanSequenceNumber, _printWidth))
        End If
        AddLine(buffer, EMPTY_STRING)
    End Sub

    ''' <summary>
    ''' Affects only sections built after this call; the date is printed by BuildHeaderSection.
    ''' </summary>
    Public Sub SetReceiptDate(ByVal receiptDate As DateTime) Implements IReceipt.SetReceiptDate
        _receiptDate = receiptDate
    End Sub
    ''' <summary>
    ''' A value outside 32 to 60 inclusive is ignored without error, and the previous width (40 by
    ''' default) remains. Sections already built keep their old width.
    ''' </summary>
    Public Sub SetPrintWidth(ByVal printWidth As Integer) Implements IReceipt.SetPrintWidth
        If printWidth >= 32 And printWidth <= 60 Then _printWidth = printWidth
    End Sub

    ''' <summary>
    ''' Builds the transaction-type caption, the amount lines and the debit or credit message. For
    ''' fuel cards, fuel product lines and vehicle details replace the amount lines. Returns 1 and
    ''' leaves section untouched if any argument is null; otherwise returns 0 with section set to
    ''' the text.
    ''' </summary>
    Public Function BuildAmountSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildAmountSection
        Dim returnCode As Integer = 1
        If tillInformation Is Nothing Or transactionInfo Is Nothing Or section Is Nothing Then
            Log(LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo, -1)
            Return 1
        End If
        Dim transactionType As String = EMPTY_STRING
        Dim complexStateOrType As String = EMPTY_STRING
        Dim amountSection As New StringBuilder(EMPTY_STRING)
        Dim amountString As String = EMPTY_STRING
        Dim cashString As String = EMPTY_STRING
        Dim gratuityString As String = EMPTY_STRING
        Dim lineNumber As Integer = 0
        Dim donationString As String = EMPTY_STRING
        Dim decimalSeparator As String = GetDecimalSeparator()
        ' Only the listed types get a caption; any other type, such as FinalRefund, leaves
        ' transactionType empty, and the section then starts with a blank line.
        Select Case transactionInfo.TransType
            Case TransactionInfo.TransactionType.Sale
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    transactionType = "SALE (CANCELLED)"
                    ' DeliveryNote relabels a Sale only; the other types ignore it.
                    If transactionInfo.DeliveryNote Then
                        transactionType = "DELIVERY NOTE (CANCELLED)"
                    End If
                    Exit Select
                End If
                transactionType = "SALE"
                If transactionInfo.DeliveryNote Then
                    transactionType = "DELIVERY NOTE"
                End If
            Case TransactionInfo.TransactionType.SaleWithCash
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    ' A cancelled sale with cash prints its caption and (CANCELLED) on two
                    ' separate lines, through complexStateOrType.
                    transactionType = "SALE WITH CASH"
                    complexStateOrType = "(CANCELLED)"
                    Exit Select
                End If
                transactionType = "SALE WITH CASH"
            Case TransactionInfo.TransactionType.CashAdvance
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    transactionType = "CASH ADV (CANCELLED)"
                Else
                    transactionType = "CASH ADVANCE"
                End If
            Case TransactionInfo.TransactionType.PreauthSale
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    transactionType = "PRE AUTH (CANCELLED)"
                Else
                    transactionType = "PRE AUTH"
                End If
            Case TransactionInfo.TransactionType.FinalSale
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    transactionType = "FINAL SALE (CANCELLED)"
                Else
                    transactionType = "FINAL SALE"
                End If
            Case TransactionInfo.TransactionType.PreauthRefund
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    transactionType = "PREAUTH REFUND (CANCELLED)"
                Else
                    transactionType = "PREAUTH REFUND"
                End If
            Case TransactionInfo.TransactionType.Refund
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    transactionType = "REFUND (CANCELLED)"
                Else
                    transactionType = "REFUND"
                End If
            Case TransactionInfo.TransactionType.AccountVerification
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    transactionType = "ACCOUNT VERIFICATION (CANCELLED)"
                Else
                    transactionType = "ACCOUNT VERIFICATION"
                End If
        End Select
        AddLine(amountSection, transactionType)
        If complexStateOrType.Length > 0 Then
            AddLine(amountSection, complexStateOrType)
        End If
        If (transactionInfo.CardClassification <> TransactionInfo.CardClass.FuelCard) Then
            ' Amounts are held as strings of minor units and formatted with the base currency
            ' exponent and the separator fetched above. All four are formatted even when the
            ' chosen layout does not print them.
            amountString = FormatAmount(transactionInfo.TransactionAmount, transactionInfo.GetBaseCurrencyExponent, decimalSeparator)
            cashString = FormatAmount(transactionInfo.CashAmount, transactionInfo.GetBaseCurrencyExponent, decimalSeparator)
            gratuityString = FormatAmount(transactionInfo.GratuityAmount, transactionInfo.GetBaseCurrencyExponent, decimalSeparator)
            donationString = FormatAmount(transactionInfo.DonationAmount, transactionInfo.GetBaseCurrencyExponent, decimalSeparator)

            ' Each formatted string is passed to PadAmounts with the currency code before use in
            ' the labelled lines, whereas the TOTAL line prefixes the code itself through
            ' Concatenate.
            PadAmounts(transactionInfo.CurrencyCode, amountString, EMPTY_STRING)
            PadAmounts(transactionInfo.CurrencyCode, cashString, EMPTY_STRING)
            PadAmounts(transactionInfo.CurrencyCode, gratuityString, EMPTY_STRING)
            PadAmounts(transactionInfo.CurrencyCode, donationString, EMPTY_STRING)

            ' Sale with cash shows AMOUNT and CASH, cash advance shows only CASH, and every other
            ' type shows AMOUNT. Donation appears whenever it is above zero, except on cash
            ' advances.
            If transactionInfo.TransType = TransactionInfo.TransactionType.SaleWithCash Then
                AddLine(amountSection, LeftRightJustifyData("AMOUNT", amountString, _printWidth))
                AddLine(amountSection, LeftRightJustifyData("CASH", cashString, _printWidth))
                If ConvertToInt(transactionInfo.DonationAmount) > 0 Then
                    AddLine(amountSection, LeftRightJustifyData("DONATION", donationString, _printWidth))
                End If
            ElseIf transactionInfo.TransType = TransactionInfo.TransactionType.CashAdvance Then
                AddLine(amountSection, LeftRightJustifyData("CASH", cashString, _printWidth))
            Else
                AddLine(amountSection, LeftRightJustifyData("AMOUNT", amountString, _printWidth))
                If ConvertToInt(transactionInfo.DonationAmount) > 0 Then
                    AddLine(amountSection, LeftRightJustifyData("DONATION", donationString, _printWidth))
                End If
            End If
            ' Gratuity is shown in any layout when it is above zero.
            If ConvertToInt(transactionInfo.GratuityAmount) > 0 Then
                AddLine(amountSection, LeftRightJustifyData("GRATUITY", gratuityString, _printWidth))
            End If

            ' The parts are summed as integers before a single formatting. For example, amount
            ' 1000, cash 2000, gratuity 150 and donation 50 give 3200 minor units; with donation 0
            ' the else branch sums 3150. Cash and gratuity count toward the total even on layouts
            ' that do not print their own line.
            If ConvertToInt(transactionInfo.DonationAmount) > 0 Then
                AddLine(amountSection, LeftRightJustifyData("TOTAL ", Concatenate(transactionInfo.CurrencyCode, FormatAmount(CStr(ConvertToInt(transactionInfo.TransactionAmount) + ConvertToInt(transactionInfo.CashAmount) + ConvertToInt(transactionInfo.GratuityAmount) + ConvertToInt(transactionInfo.DonationAmount)), transactionInfo.GetBaseCurrencyExponent, decimalSeparator)), _printWidth))
            Else
                AddLine(amountSection, LeftRightJustifyData("TOTAL ", Concatenate(transactionInfo.CurrencyCode, FormatAmount(CStr(ConvertToInt(transactionInfo.TransactionAmount) + ConvertToInt(transactionInfo.CashAmount) + ConvertToInt(transactionInfo.GratuityAmount)), transactionInfo.GetBaseCurrencyExponent, decimalSeparator)), _printWidth))
            End If
            ' DCC lines follow the base-currency total only when DCC was accepted, and only on the
            ' non-fuel path.
            If transactionInfo.DccAccepted Then
                ' Builds a .NET numeric format from the DCC display-decimals field. A value of 4
                ' gives {0:N4}, so a rate of 1.23456 prints as 1.2346 with the receipt culture's
                ' separators.
                Dim rateFormat As String = Concatenate("{0:N", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateDisplayDecimals), "}")
                ' A CultureInfo built from the localisation culture's name formats the rate and
                ' the markup.
                Dim receiptCulture As New CultureInfo(LocalisationLibrary.GetCultureInfo.Name)
                AddLine(amountSection, Concatenate("EX RATE: 1", transactionInfo.CurrencyCode, " = ", String.Format(receiptCulture, rateFormat, ConvertToDouble(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.ExchangeRate))), SPACE, transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurencyCode)))
                ' Markup prints only when the display option is on and the margin field is
                ' non-empty; a margin of 3.5 prints as MARK-UP : 3.50% through the N2 format.
                If transactionInfo.IsDCCDisplayOptionsEnabled(TransactionInfo.DCCDisplayOptions.PrintMarkup) Then
                    If transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMargin).Length > 0 Then
                        AddLine(amountSection, Concatenate("MARK-UP : ", String.Format(receiptCulture, "{0:N2}", ConvertToDouble(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMargin))), "%"))
                    End If
                End If
                ' The markup trailer text and the rate source each need a non-empty field and
                ' their own display option to be printed.
                If transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMarkuptrailerText) <> String.Empty Then
                    If transactionInfo.IsDCCDisplayOptionsEnabled(TransactionInfo.DCCDisplayOptions.PrintEcbMessage) Then
                        If transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMarkuptrailerText).Length > 0 Then
                            AddLine(amountSection, CentreText(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMarkuptrailerText), _printWidth))
                        End If
                    End If
                End If
                If transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateSource) <> String.Empty Then
                    If transactionInfo.IsDCCDisplayOptionsEnabled(TransactionInfo.DCCDisplayOptions.PrintRateSource) Then
                        If transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateSource).Length > 0 Then
                            AddLine(amountSection, Concatenate("RATE SOURCE: ", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateSource)))
                        End If
                    End If
                End If
                ' The DCC amount is formatted with the DCC currency's own exponent rather than the
                ' base exponent. It is printed twice: right-aligned above the TRANSACTION CURRENCY
                ' caption, and again on the FINAL AMOUNT line.
                AddLine(amountSection, RightJustifyData(Concatenate(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurencyCode), FormatAmount(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccAmount), ConvertToInt(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyExponent)), decimalSeparator)), _printWidth))
                AddLine(amountSection, RightJustifyData("TRANSACTION CURRENCY", _printWidth))
                AddLine(amountSection, LeftRightJustifyData("FINAL AMOUNT ", Concatenate(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurencyCode), FormatAmount(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccAmount), ConvertToInt(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyExponent)), decimalSeparator)), _printWidth))
            End If
        Else ' has fuel info
            ' BuildReceiptLines runs first because ReceiptLineCount and GetReceiptLine read what
            ' it produced; the merchantCopy flag is passed to GetReceiptLine for each line.
            transactionInfo.FuelProductInfo.BuildReceiptLines(transactionInfo.FuelBunkerCard, transactionInfo.FuelPrintBunkerTotal, transactionInfo.CurrencyCode)
            For lineNumber = 0 To transactionInfo.FuelProductInfo.ReceiptLineCount - 1
                AddLine(amountSection, transactionInfo.FuelProductInfo.GetReceiptLine(merchantCopy, lineNumber))
            Next
            ' The registration text is built first so it can share the mileage line at the right
            ' edge.
            Dim vehicleAndDriverString As String = EMPTY_STRING
            If transactionInfo.RegistrationNumber.Length > 0 Then
                vehicleAndDriverString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_REG), transactionInfo.RegistrationNumber)
            End If
            AddLine(amountSection, EMPTY_STRING)
            ' With an odometer reading above zero, mileage goes on the left and registration on
            ' the right. Otherwise the registration is printed alone, and an empty registration
            ' then yields a blank line.
            If transactionInfo.OdometerReading > 0 Then
                AddLine(amountSection, LeftRightJustifyData(Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_MILEAGE), CStr(transactionInfo.OdometerReading)), vehicleAndDriverString, _printWidth))
            Else
                AddLine(amountSection, vehicleAndDriverString)
            End If
            ' Each remaining fuel detail prints with its localised caption, and only when its
            ' field is non-empty.
            If transactionInfo.DriverCode.Length > 0 Then
                AddLine(amountSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_DRIVERCODE), transactionInfo.DriverCode))
            End If
            If transactionInfo.VehicleCode.Length > 0 Then
                AddLine(amountSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_VEHICLECODE), transactionInfo.VehicleCode))
            End If
            If transactionInfo.SupplemntaryId.Length > 0 Then
                AddLine(amountSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_SUPPID), transactionInfo.SupplemntaryId))
            End If
            If transactionInfo.FuelClientReference.Length > 0 Then
                AddLine(amountSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_FUELCLIENTREF), transactionInfo.FuelClientReference))
            End If
            If transactionInfo.AdditionalInfo.Length > 0 Then
                AddLine(amountSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_ADDITIONALINFO), transactionInfo.AdditionalInfo))
            End If

            If transactionInfo.UnEncryptedId.Length > 0 Then
                AddLine(amountSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_UNENCRYPTEDID), transactionInfo.UnEncryptedId))
            End If
            If transactionInfo.WorkOrder.Length > 0 Then
                AddLine(amountSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_WORKORDER), transactionInfo.WorkOrder))
            End If
        End If
        ' The debit or credit footer is written only for Authorised and NoTransactionState; for
        ' any other state the section ends after the amount or fuel lines.
        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Or transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.NoTransactionState Then
            If Not transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                AddLine(amountSection, EMPTY_STRING)
                ' Sale-like and cash types say the account will be debited, and every other type,
                ' including refunds and account verification, says it will be credited.
                ' TRANSACTION CONFIRMED is added only when Authorised, so NoTransactionState gets
                ' the message without the confirmation.
                Select Case transactionInfo.TransType
                    Case TransactionInfo.TransactionType.Sale, TransactionInfo.TransactionType.PreauthSale, TransactionInfo.TransactionType.FinalSale, TransactionInfo.TransactionType.SaleWithCash, TransactionInfo.TransactionType.CashAdvance
                        AddLine(amountSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_DEBIT), _printWidth))
                        AddLine(amountSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_DEBITCREDIT), _printWidth))
                        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
                            AddLine(amountSection, EMPTY_STRING)
                            AddLine(amountSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_TRANSCONFIRMED), _printWidth))
                        End If
                    Case Else
                        AddLine(amountSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_CREDIT), _printWidth))
                        AddLine(amountSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_DEBITCREDIT), _printWidth))
                        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
                            AddLine(amountSection, EMPTY_STRING)
                            AddLine(amountSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_TRANSCONFIRMED), _printWidth))
                        End If
                End Select
            End If
        End If
        section = amountSection.ToString
        returnCode = 0
        Return returnCode
    End Function

    ''' <summary>
    ''' Builds the card name, application identifier, dates, cryptogram and card number lines. The
    ''' layout depends on DataEntry: chip, contactless, or any other method such as swiped or keyed.
    ''' Returns 1 if any argument is null; otherwise returns 0.
    ''' </summary>
    Public Function BuildCardDetailsSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildCardDetailsSection
        Dim returnCode As Integer = 1
        If tillInformation Is Nothing Or transactionInfo Is Nothing Or section Is Nothing Then
            Log(LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo, -1)
            Return 1
        End If
        Dim cardDetailsSection As New StringBuilder(EMPTY_STRING)
        ' Receipt rules are fetched for the copy being built, so the merchant and customer copies
        ' can differ in which dates and issue number appear.
        Dim expiryDatePrintingEnabled As Boolean = transactionInfo.GetReceiptRules(merchantCopy).PrintExpiryDate
        Dim startDatePrintingEnabled As Boolean = transactionInfo.GetReceiptRules(merchantCopy).PrintStartDate
        Dim issueNumberPrintingEnabled As Boolean = transactionInfo.GetReceiptRules(merchantCopy).PrintIssueNumber
        Dim appLabel As String = EMPTY_STRING
        Dim startDateString As String = EMPTY_STRING
        Dim expiryDateString As String = EMPTY_STRING
        Dim issueNumberString As String = EMPTY_STRING
        ' section is cleared only after validation, so an early return leaves the caller's value,
        ' while a successful call always replaces it.
        section = EMPTY_STRING
        ' For chip reads, the label is the preferred label, else the application label, else the
        ' card name. When the chosen label differs from the card name, one line shows the
        ' upper-cased card name on the left and the label in parentheses on the right; otherwise
        ' the card name is printed alone.
        If transactionInfo.DataEntry = TransactionInfo.DataEntryType.Chipped Then
            If transactionInfo.EmvPreferredApplicationLabel.Length > 0 Then
                appLabel = transactionInfo.EmvPreferredApplicationLabel
            Else
                If transactionInfo.EmvApplicationLabel.Length > 0 Then
                    appLabel = transactionInfo.EmvApplicationLabel
                Else
                    appLabel = transactionInfo.CardName
                End If
            End If
            If transactionInfo.CardName <> appLabel Then
                AddLine(cardDetailsSection, LeftRightJustifyData(transactionInfo.CardName.ToUpper, Concatenate(OPEN_PARENTHESIS, appLabel, CLOSE_PARENTHESIS), _printWidth))
            Else
                AddLine(cardDetailsSection, transactionInfo.CardName)
            End If
        ElseIf transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped Then
            If transactionInfo.EmvPreferredApplicationLabel.Length > 0 Then
                appLabel = transactionInfo.EmvPreferredApplicationLabel
            Else
                If transactionInfo.EmvApplicationLabel.Length > 0 Then
                    appLabel = transactionInfo.EmvApplicationLabel
                Else
                    appLabel = transactionInfo.CardName
                End If
            End If
            AddLine(cardDetailsSection, Concatenate(transactionInfo.CardName, " CONTACTLESS"))
            If appLabel.Length > 0 Then
                If appLabel.ToUpper <> transactionInfo.CardName.ToUpper Then
                    AddLine(cardDetailsSection, appLabel)
                End If
            End If

        Else
            ' Swiped, keyed and unknown entry print the card name unchanged.
            AddLine(cardDetailsSection, transactionInfo.CardName)
        End If

        If transactionInfo.DataEntry = TransactionInfo.DataEntryType.Chipped Then
            If transactionInfo.EmvApplicationIdentifier.Length > 0 Then
                AddLine(cardDetailsSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AID), transactionInfo.EmvApplicationIdentifier))
            End If
            ' The expiry and start dates depend on the copy's rules, but the PAN sequence number
            ' does not. Expiry (with start appended), or start alone, goes on the left and the
            ' sequence number on the right. Without either date the sequence number prints alone,
            ' and with none of the three no line is added.
            If expiryDatePrintingEnabled Then
                If transactionInfo.ExpiryDate.Length > 0 Then
                    expiryDateString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_APPEXPDATE), FormatDate(transactionInfo.ExpiryDate))
                End If
            End If
            If startDatePrintingEnabled Then
                If transactionInfo.StartDate.Length > 0 Then
                    startDateString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_APPSTARTDATE), FormatDate(transactionInfo.StartDate))
                End If
            End If
            If transactionInfo.EmvPanSequenceNumber.Length > 0 Then
                issueNumberString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_PANSEQNO), transactionInfo.EmvPanSequenceNumber)
            End If
            If Not expiryDateString = EMPTY_STRING Then
                AddLine(cardDetailsSection, LeftRightJustifyData(Concatenate(expiryDateString, SPACE, startDateString), issueNumberString, _printWidth))
            ElseIf Not startDateString = EMPTY_STRING Then
                AddLine(cardDetailsSection, LeftRightJustifyData(startDateString, issueNumberString, _printWidth))
            ElseIf Not issueNumberString = EMPTY_STRING Then
                AddLine(cardDetailsSection, issueNumberString)
            End If
            ' The three strings are reused below: expiryDateString holds the cryptogram text, and
            ' startDateString stays empty.
            expiryDateString = EMPTY_STRING
            startDateString = EMPTY_STRING
            issueNumberString = EMPTY_STRING
            ' The cryptogram uses the TRANSCRYPTOGRAM caption unless the state is Declined, which
            ' uses TRANSCRYPTOGRAMDECL. Without a cryptogram, the else branch below adds an empty
            ' line.
            If transactionInfo.EmvTransactionCryptogram.Length > 0 Then
                If Not transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Declined Then
                    expiryDateString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_TRANSCRYPTOGRAM), transactionInfo.EmvTransactionCryptogram)
                Else
                    expiryDateString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_TRANSCRYPTOGRAMDECL), transactionInfo.EmvTransactionCryptogram)
                End If
            End If
            If Not expiryDateString = EMPTY_STRING Then
                AddLine(cardDetailsSection, LeftRightJustifyData(expiryDateString, startDateString, _printWidth))
            Else
                AddLine(cardDetailsSection, startDateString)
            End If

            ' The customer copy always gets the obscured number, and so does the merchant copy
            ' unless _obscurePanMerchantCopy is False. A null or empty card number adds no line.
            If Not merchantCopy Or (merchantCopy AndAlso _obscurePanMerchantCopy = True) Then
                If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                    AddLine(cardDetailsSection, InsertSpaceCharacters(ObscureData.ObscureCardNumber(transactionInfo.CardNumber, 4), 4))
                End If
            Else
                If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                    AddLine(cardDetailsSection, InsertSpaceCharacters(transactionInfo.CardNumber, 4))
                End If
            End If

            ' The EMV dump follows the card number and is written for chip reads only.
            If _dumpEmvData Then
                DumpEmvData(transactionInfo, cardDetailsSection)
            End If
        ElseIf transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped Then
            ' For contactless, prints the application identifier if it is non-empty and at least
            ' as long as the DF name, or if it equals PRNMSG_VISAAID; otherwise prints the DF name
            ' if there is one. For example, a 14-character identifier with a 16-character DF name
            ' prints the DF name.
            If (transactionInfo.EmvApplicationIdentifier.Length > 0 AndAlso transactionInfo.EmvApplicationIdentifier.Length >= transactionInfo.EmvDfName.Length) OrElse transactionInfo.EmvApplicationIdentifier = PRNMSG_VISAAID Then
                ' On printers narrower than 40 columns, a caption plus value longer than the width
                ' is split over two lines instead of being cut by AddLine; 35 characters at width
                ' 32 become two lines. At width 40 or more the pair stays on one line and may be
                ' truncated.
                If _printWidth < 40 And Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AID), transactionInfo.EmvApplicationIdentifier).Length > _printWidth Then
                    AddLine(cardDetailsSection, LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AID))
                    AddLine(cardDetailsSection, transactionInfo.EmvApplicationIdentifier)
                Else
                    AddLine(cardDetailsSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AID), transactionInfo.EmvApplicationIdentifier))
                End If
            Else
                If transactionInfo.EmvDfName.Length > 0 Then
                    If _printWidth < 40 And Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AID), transactionInfo.EmvDfName).Length > _printWidth Then
                        AddLine(cardDetailsSection, LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AID))
                        AddLine(cardDetailsSection, transactionInfo.EmvDfName)
                    Else
                        AddLine(cardDetailsSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AID), transactionInfo.EmvDfName))
                    End If
                End If

            End If
            ' Uses the same date and sequence-number layout as the chip path; contactless adds no
            ' cryptogram line and no EMV dump.
            If expiryDatePrintingEnabled Then
                If transactionInfo.ExpiryDate.Length > 0 Then
                    expiryDateString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_APPEXPDATE), FormatDate(transactionInfo.ExpiryDate))
                End If
            End If
            If startDatePrintingEnabled Then
                If transactionInfo.StartDate.Length > 0 Then
                    startDateString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_APPSTARTDATE), FormatDate(transactionInfo.StartDate))
                End If
            End If
            If transactionInfo.EmvPanSequenceNumber.Length > 0 Then
                issueNumberString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_PANSEQNO), transactionInfo.EmvPanSequenceNumber)
            End If
            If Not expiryDateString = EMPTY_STRING Then
                AddLine(cardDetailsSection, LeftRightJustifyData(Concatenate(expiryDateString, SPACE, startDateString), issueNumberString, _printWidth))
            ElseIf Not startDateString = EMPTY_STRING Then
                AddLine(cardDetailsSection, LeftRightJustifyData(startDateString, issueNumberString, _printWidth))
            ElseIf Not issueNumberString = EMPTY_STRING Then
                AddLine(cardDetailsSection, issueNumberString)
            End If
            expiryDateString = EMPTY_STRING
            startDateString = EMPTY_STRING
            issueNumberString = EMPTY_STRING

            ' Follows the same obscuring rule as the chip path.
            If Not merchantCopy Or (merchantCopy AndAlso _obscurePanMerchantCopy = True) Then
                If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                    AddLine(cardDetailsSection, InsertSpaceCharacters(ObscureData.ObscureCardNumber(transactionInfo.CardNumber, 4), 4))
                End If
            Else
                If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                    AddLine(cardDetailsSection, InsertSpaceCharacters(transactionInfo.CardNumber, 4))
                End If
            End If
        End If

        ' Other entry methods print the card number first, with the formatted expiry date on the
        ' right when the copy's rules allow it.
        If Not transactionInfo.DataEntry = TransactionInfo.DataEntryType.Chipped And Not transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped Then
            If expiryDatePrintingEnabled Then
                If Not merchantCopy Or (merchantCopy AndAlso _obscurePanMerchantCopy = True) Then
                    If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                        AddLine(cardDetailsSection, LeftRightJustifyData(InsertSpaceCharacters(ObscureData.ObscureCardNumber(transactionInfo.CardNumber, 4), 4), FormatDate(transactionInfo.ExpiryDate), _printWidth))
                    End If
                Else
                    If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                        AddLine(cardDetailsSection, LeftRightJustifyData(InsertSpaceCharacters(transactionInfo.CardNumber, 4), FormatDate(transactionInfo.ExpiryDate), _printWidth))
                    End If
                End If
            Else
                If Not merchantCopy Or (merchantCopy AndAlso _obscurePanMerchantCopy = True) Then
                    If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                        AddLine(cardDetailsSection, InsertSpaceCharacters(ObscureData.ObscureCardNumber(transactionInfo.CardNumber, 4), 4))
                    End If
                Else
                    If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                        AddLine(cardDetailsSection, InsertSpaceCharacters(transactionInfo.CardNumber, 4))
                    End If
                End If
            End If
            ' The variables are reused with other meanings: expiryDateString carries the start
            ' date and startDateString carries the issue number. Start date goes on the left and
            ' issue number on the right; without a start date the issue number prints alone, and a
            ' blank line is added when both are absent.
            If startDatePrintingEnabled Then
                If transactionInfo.StartDate.Length > 0 Then
                    expiryDateString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_STARTDATE), FormatDate(transactionInfo.StartDate.Trim))
                End If
            End If
            If issueNumberPrintingEnabled Then
                If transactionInfo.IssueNumber.Length > 0 Then
                    startDateString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_ISSUENO), FormatDate(transactionInfo.IssueNumber))
                End If
            End If
            If expiryDateString.Length > 0 Then
                AddLine(cardDetailsSection, LeftRightJustifyData(expiryDateString, startDateString, _printWidth))
            Else
                AddLine(cardDetailsSection, startDateString)
            End If
        End If
        section = cardDetailsSection.ToString

        returnCode = 0
        Return returnCode
    End Function

    ''' <summary>
    ''' Builds the merchant address, till and receipt numbers, merchant and terminal ids, keep-copy
    ''' message, date and time with the transaction reference, and optional references. It also
    ''' clears the shared line array to start a new receipt, so it has to be the first section
    ''' built. Returns 1 if any argument is null; otherwise returns 0.
    ''' </summary>
    Public Function BuildHeaderSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildHeaderSection
        Dim returnCode As Integer = 1
        If tillInformation Is Nothing Or transactionInfo Is Nothing Or section Is Nothing Then
            Log(LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo, -1)
            Return 1
        End If
        Dim padExtractor As New PadExtract
        Dim headerSection As New StringBuilder(EMPTY_STRING)
        ' Resetting here drops lines from any earlier receipt on this instance from
        ' GetReceiptLines. The array briefly holds one Nothing slot, which the first AddLine
        ' overwrites.
        _receiptLineCount = 0
        ReDim _receiptLines(_receiptLineCount)
        section = EMPTY_STRING
        ' The address block prints only when the till's flag for this copy is set, and each of its
        ' lines is skipped when empty.
        If (merchantCopy And tillInformation.PrintHeaderInfoOnMerchantReceipt) Or (Not merchantCopy And tillInformation.PrintHeaderInfoOnCustomerReceipt) Then
            If tillInformation.MerchantName.Length > 0 Then
                AddLine(headerSection, tillInformation.MerchantName)
            End If
            If tillInformation.Address1.Length > 0 Then
                AddLine(headerSection, tillInformation.Address1)
            End If
            If tillInformation.Address2.Length > 0 Then
                AddLine(headerSection, tillInformation.Address2)
            End If
            If tillInformation.Address3.Length > 0 Then
                AddLine(headerSection, tillInformation.Address3)
            End If
            If tillInformation.Address4.Length > 0 Then
                AddLine(headerSection, tillInformation.Address4)
            End If
            If tillInformation.PhoneNumber.Length > 0 Then
                AddLine(headerSection, tillInformation.PhoneNumber)
            End If
        End If
        ' This blank separator and the lines below print on both copies, whatever the address
        ' setting.
        AddLine(headerSection, EMPTY_STRING)
        ' The till and receipt line appears when either value exists; a missing value leaves its
        ' side of the line empty.
        If tillInformation.TillNumber.Length > 0 Or tillInformation.ReceiptNumber.Length > 0 Then
            Dim tillNumberString As String = EMPTY_STRING
            Dim receiptNumberString As String = EMPTY_STRING
            If tillInformation.TillNumber.Length > 0 Then
                tillNumberString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_REGISTER), tillInformation.TillNumber)
            End If
            If tillInformation.ReceiptNumber.Length > 0 Then
                receiptNumberString = Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_RECPTNO), tillInformation.ReceiptNumber)
            End If
            AddLine(headerSection, LeftRightJustifyData(tillNumberString, receiptNumberString, _printWidth))
        End If
        ' The merchant and terminal numbers pass through ObscurePortionOfString, with arguments 0,
        ' 5 and 0, 4 respectively, before printing.
        AddLine(headerSection, LeftRightJustifyData(Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_MERCHNO), ObscureData.ObscurePortionOfString(transactionInfo.MerchantNumber, 0, 5)), Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_TERMINAL), ObscureData.ObscurePortionOfString(transactionInfo.TerminalId, 0, 4)), _printWidth))
        AddLine(headerSection, EMPTY_STRING)
        ' The keep-copy message is centred within the print width on both copies.
        AddLine(headerSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_KEEPCOPY), _printWidth))
        AddLine(headerSection, EMPTY_STRING)
        ' Date and time use the short date and short time patterns ("d" and "t") of the
        ' localisation culture. The transaction reference, padded to 8 characters by PadExtract,
        ' sits on the right.
        AddLine(headerSection, LeftRightJustifyData(Concatenate(_receiptDate.ToString("d", LocalisationLibrary.GetCultureInfo), SPACE, _receiptDate.ToString("t", LocalisationLibrary.GetCultureInfo)), padExtractor.PadString(CStr(transactionInfo.TransactionReference), PadExtract.PaddingType.paddingLeft, 8), _printWidth))
        ' ReferenceText1 prints, caption on the left and value on the right, only when it is
        ' non-empty.
        If transactionInfo.ReferenceText1.Length > 0 Then
            AddLine(headerSection, LeftRightJustifyData(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_REFTEXT), transactionInfo.ReferenceText1, _printWidth))
        End If
        ' The RRN caption is fixed text, unlike the localised REF caption above.
        If transactionInfo.MerchantReferenceNumber.Length > 0 Then
            AddLine(headerSection, LeftRightJustifyData("RRN:", transactionInfo.MerchantReferenceNumber, _printWidth))
        End If
        section = headerSection.ToString
        returnCode = 0
        Return returnCode
    End Function

    ''' <summary>
    ''' Builds the closing lines: DCC trailer, signature lines, authorisation result, entry and
    ''' verification method, available offline spend, state banner, duplicate banner and copy
    ''' banner. Returns 1 if any argument is null; otherwise returns 0.
    ''' </summary>
    Public Function BuildTrailorSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean, ByVal duplicateReceipt As Boolean) As Integer Implements IReceipt.BuildTrailorSection
        Dim returnCode As Integer = 1
        If tillInformation Is Nothing Or transactionInfo Is Nothing Or section Is Nothing Then
            Log(LogFileSeverity.Errors, "Null value(s) passed", 0, _errorInfo, -1)
            Return 1
        End If
        Dim trailorSection As New StringBuilder(EMPTY_STRING)
        Dim pinEntryString As String = EMPTY_STRING
        Dim authString As String = EMPTY_STRING
        Dim customerVerificationString As String = EMPTY_STRING
        Dim refundSignature As Boolean = False
        AddLine(trailorSection, EMPTY_STRING)
        ' An unlisted source leaves authString empty, so the auth-source line then shows only its
        ' caption.
        Select Case transactionInfo.AuthSource
            Case TransactionInfo.AuthorisationSource.LocalAuthorised
                authString = "DEVICE GENERATED"
            Case TransactionInfo.AuthorisationSource.StandinAuthorised
                authString = "PRE-AUTHORISED"
            Case TransactionInfo.AuthorisationSource.OnlineAuthorised
                authString = "ONLINE"
            Case TransactionInfo.AuthorisationSource.VoiceAuthorised
                authString = "VOICE AUTH"
        End Select
        'need to check the dataentry type
        Select Case transactionInfo.DataEntry
            Case TransactionInfo.DataEntryType.Swiped
                pinEntryString = "SWIPED"
            Case TransactionInfo.DataEntryType.Keyed
                pinEntryString = "KEYED"
            Case TransactionInfo.DataEntryType.Chipped
                pinEntryString = "ICC"
            Case TransactionInfo.DataEntryType.Tapped
                pinEntryString = "CONTACTLESS"
            ' Unknown, like any unlisted method, leaves the string empty, so the entry line then
            ' begins with the space before CP or CNP.
            Case TransactionInfo.DataEntryType.Unknown
        End Select
        'check transactionMode
        If transactionInfo.TransMode = TransactionInfo.TransactionMode.CustomerPresent Then
            pinEntryString = Concatenate(pinEntryString, SPACE, LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_CUSTPRESENT))
        Else
            pinEntryString = Concatenate(pinEntryString, SPACE, LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_CUSTNOTPRES))
        End If
        ' This amounts to testing PrintCvm in the rules for this copy. When it is off, no
        ' verification text is printed, and the entry line ends in a trailing space.
        If (merchantCopy And Not transactionInfo.GetReceiptRules(True).PrintCvm) Or (Not merchantCopy And Not transactionInfo.GetReceiptRules(False).PrintCvm) Then
            customerVerificationString = EMPTY_STRING
        Else
            Select Case transactionInfo.CustomerVerificationMethod
                Case TransactionInfo.CustomerVerification.PinVerification
                    customerVerificationString = "PIN VERIFIED"
                ' Signature is left out on declined transactions, and any unlisted method prints
                ' NO VERIFICATION.
                Case TransactionInfo.CustomerVerification.SignatureVerification
                    If Not transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Declined Then
                        customerVerificationString = "SIGNATURE"
                    Else
                        customerVerificationString = EMPTY_STRING
                    End If
                Case TransactionInfo.CustomerVerification.PinAndSignature
                    customerVerificationString = "PIN AND SIGNATURE"
                Case TransactionInfo.CustomerVerification.CardHolderDevice
                    customerVerificationString = "CARDHOLDER DEVICE"
                Case Else
                    customerVerificationString = "NO VERIFICATION"
            End Select
        End If
        ' The DCC trailer is wrapped ahead of all state-specific lines; empty or null trailer text
        ' adds nothing except the blank line that follows.
        If transactionInfo.DccAccepted Then
            InternalFormatDccTrailor(trailorSection, transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccReceiptTrailor))
            AddLine(trailorSection, EMPTY_STRING)
        End If

        Select Case transactionInfo.CurrentTransactionState
            ' Cancelled shares this case with the authorised states but takes its own branch
            ' below, which never prints signature or auth-code lines.
            Case TransactionInfo.TransactionState.NoTransactionState, TransactionInfo.TransactionState.Authorised, TransactionInfo.TransactionState.Cancelled
                ' Cancelled prints the entry method, the optional auth source and the available
                ' spend, then the TRANSACTION CANCELLED banner.
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    AddLine(trailorSection, Concatenate(pinEntryString, SPACE, customerVerificationString))
                    If transactionInfo.GetReceiptRules(merchantCopy).PrintAuthSource Then
                        AddLine(trailorSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AUTHSRC), authString))
                    End If

                    If Not merchantCopy And (transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped) And (transactionInfo.ContactlessAvailableOfflineSpend.Length > 0) Then
                        AddLine(trailorSection, LeftRightJustifyData(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AVAILABLESPEND), Concatenate(transactionInfo.CurrencyCode, FormatAmount(transactionInfo.ContactlessAvailableOfflineSpend, transactionInfo.GetBaseCurrencyExponent)), _printWidth))
                    End If

                    AddLine(trailorSection, EMPTY_STRING)
                    AddLine(trailorSection, CentreText("TRANSACTION CANCELLED", _printWidth))
                Else
                    ' FinalRefund, Refund and PreauthRefund count as refunds for the signature
                    ' rules below.
                    If transactionInfo.TransType = TransactionInfo.TransactionType.FinalRefund Or _
                        transactionInfo.TransType = TransactionInfo.TransactionType.Refund Or _
                        transactionInfo.TransType = TransactionInfo.TransactionType.PreauthRefund Then
                        refundSignature = True
                    End If
                    ' With the refund option on, a customer-present refund puts a merchant
                    ' signature line on the customer copy. The merchant copy then gets a
                    ' cardholder signature line only for signature or PIN-and-signature
                    ' verification on customer-present non-refunds. With the option off, the
                    ' merchant copy gets that line for those methods on any customer-present
                    ' transaction, refunds included.
                    If _refundSignatureCustomerReceipt Then
                        If Not merchantCopy And (refundSignature And transactionInfo.TransMode = TransactionInfo.TransactionMode.CustomerPresent) Then
                            ' PRNMSG_SIGN is printed exactly as declared, while the caption
                            ' beneath it is localised.
                            AddLine(trailorSection, PRNMSG_SIGN)
                            AddLine(trailorSection, LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_MERCHSIGN))
                        ElseIf merchantCopy And ((transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.SignatureVerification Or transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.PinAndSignature) And (Not refundSignature And transactionInfo.TransMode = TransactionInfo.TransactionMode.CustomerPresent)) Then
                            AddLine(trailorSection, PRNMSG_SIGN)
                            AddLine(trailorSection, LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_CUSTSIGN))
                        End If
                    Else
                        If merchantCopy And ((transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.SignatureVerification Or transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.PinAndSignature) And (transactionInfo.TransMode = TransactionInfo.TransactionMode.CustomerPresent)) Then
                            AddLine(trailorSection, PRNMSG_SIGN)
                            AddLine(trailorSection, LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_CUSTSIGN))
                        End If
                    End If
                    ' When the authorisation message contains BAL in any case, or the code is
                    ' blank, the upper-cased message replaces the AUTH CODE line. For example,
                    ' code 123456 with message APPROVED prints AUTH CODE:123456.
                    If transactionInfo.AuthorisationMessage.ToUpper.Contains("BAL") Or transactionInfo.AuthorisationCode.Trim = String.Empty Then
                        AddLine(trailorSection, transactionInfo.AuthorisationMessage.ToUpper)
                    Else
                        AddLine(trailorSection, Concatenate("AUTH CODE:", transactionInfo.AuthorisationCode))
                    End If
                    AddLine(trailorSection, Concatenate(pinEntryString, SPACE, customerVerificationString))
                    ' NoTransactionState prints a blank line in place of the auth-source line.
                    If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.NoTransactionState Then
                        AddLine(trailorSection, EMPTY_STRING)
                    Else
                        If transactionInfo.GetReceiptRules(merchantCopy).PrintAuthSource = True Then
                            AddLine(trailorSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AUTHSRC), authString))
                        End If
                    End If
                    ' Available offline spend appears only on customer copies of contactless
                    ' transactions that have a non-empty value, formatted with the base currency
                    ' exponent.
                    If Not merchantCopy And (transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped) And (transactionInfo.ContactlessAvailableOfflineSpend <> String.Empty) Then
                        AddLine(trailorSection, LeftRightJustifyData(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AVAILABLESPEND), Concatenate(transactionInfo.CurrencyCode, FormatAmount(transactionInfo.ContactlessAvailableOfflineSpend, transactionInfo.GetBaseCurrencyExponent)), _printWidth))
                    End If
                End If
            ' Declined and Referred differ only in their final banner, and neither prints the auth
            ' code or signature lines. States not listed here add nothing at this point.
            Case TransactionInfo.TransactionState.Declined
                AddLine(trailorSection, Concatenate(pinEntryString, SPACE, customerVerificationString))
                If transactionInfo.GetReceiptRules(merchantCopy).PrintAuthSource Then
                    AddLine(trailorSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AUTHSRC), authString))
                End If

                If Not merchantCopy And (transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped) And (transactionInfo.ContactlessAvailableOfflineSpend <> String.Empty) Then
                    AddLine(trailorSection, LeftRightJustifyData(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AVAILABLESPEND), Concatenate(transactionInfo.CurrencyCode, FormatAmount(transactionInfo.ContactlessAvailableOfflineSpend, transactionInfo.GetBaseCurrencyExponent)), _printWidth))
                End If

                AddLine(trailorSection, EMPTY_STRING)
                AddLine(trailorSection, CentreText("TRANSACTION DECLINED", _printWidth))
            Case TransactionInfo.TransactionState.Referred
                AddLine(trailorSection, Concatenate(pinEntryString, SPACE, customerVerificationString))
                If transactionInfo.GetReceiptRules(merchantCopy).PrintAuthSource Then
                    AddLine(trailorSection, Concatenate(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AUTHSRC), authString))
                End If

                If Not merchantCopy And (transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped) And (transactionInfo.ContactlessAvailableOfflineSpend <> String.Empty) Then
                    AddLine(trailorSection, LeftRightJustifyData(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_AVAILABLESPEND), Concatenate(transactionInfo.CurrencyCode, FormatAmount(transactionInfo.ContactlessAvailableOfflineSpend, transactionInfo.GetBaseCurrencyExponent)), _printWidth))
                End If

                AddLine(trailorSection, EMPTY_STRING)
                AddLine(trailorSection, CentreText("TRANSACTION REFERRED", _printWidth))
        End Select
        ' The duplicate banner comes before the copy banner, and the section always ends with a
        ' blank line.
        If duplicateReceipt Then
            AddLine(trailorSection, EMPTY_STRING)
            AddLine(trailorSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_DUPLICATE), _printWidth))
        End If
        ' Exactly one of the two copy banners is printed, chosen by merchantCopy.
        If merchantCopy Then
            AddLine(trailorSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_MERCHCOPY), _printWidth))
        Else
            AddLine(trailorSection, CentreText(LocalisationLibrary.GetLocalisedString(MessageStrings.PRNMSG_CUSTCOPY), _printWidth))
        End If

        AddLine(trailorSection, EMPTY_STRING)
        section = trailorSection.ToString
        returnCode = 0
        Return returnCode
    End Function

    Public Function FormatDccTrailor(ByVal dccReceiptTrailor As String, ByVal maximumWidth As Integer, ByRef section As String) As Integer Implements IReceipt.FormatDccTrailor

    End Function

    ''' <summary>
    ''' Returns the field itself: Nothing before any line has been added, otherwise the lines added
    ''' since the last BuildHeaderSection. Each later AddLine replaces the array, so an array
    ''' returned earlier does not grow.
    ''' </summary>
    Public Function GetReceiptLines() As String() Implements IReceipt.GetReceiptLines
        Return _receiptLines
    End Function

    ''' <summary>
    ''' Returns a new ErrorInfo when none has been stored; otherwise returns the result of GetCopy
    ''' on the stored one.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IReceipt.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property
End Class
