' Builds the text sections of a tax free form receipt, each laid out in a fixed 40-character
' width. Every Build method checks its three reference arguments, writes lines into a local
' StringBuilder through AddLine, and hands the text back through the ByRef section argument along
' with an ErrorCodes value. AddLine also appends each line to an array held by the instance. That
' array therefore collects the output of every section built on this object, in call order, and
' GetReceiptLines returns it. Failures are logged against _errorInfo, which ErrorInformation
' exposes as a copy.
#Region "Imports"

Imports System.Text
Imports Zenvito.Library.Common

#End Region

''' <summary>
''' FormatDccTrailor and SetPrintWidth satisfy IReceipt without doing anything, so every section
''' here stays at PrintWidth whatever width a caller sets.
''' </summary>
Friend Class TaxfreeTextReceipt
    Implements IReceipt

    ''' <summary>
    ''' Passed to ApplicationLog.Log with each logged error; ErrorInformation returns a fresh
    ''' ErrorInfo while this is still Nothing, and a copy of it otherwise.
    ''' </summary>
    Private _errorInfo As ErrorInfo

#Region "Private constants"

    Private Const PRNMSG_TFFORMRECEIPT As String = "TAX FREE FORM RECEIPT"

    Private Const PRNMSG_REGISTER As String = "TILL : "
    Private Const PRNMSG_FORMNUMBER As String = "FORM NUMBER : "
    Private Const PRNMSG_SHOPID As String = "SHOP ID     : "
    Private Const PRNMSG_DATE As String = "DATE/TIME   : "
    Private Const PRNMSG_DESCRIPTION As String = "DESCRIPTION"
    Private Const PRNMSG_QUANTITY As String = "QUANTITY"
    Private Const PRNMSG_PRICEINCVAT As String = "PRICE INC VAT :"
    Private Const PRNMSG_PRICEEXCVAT As String = "PRICE EXC VAT :"
    Private Const PRNMSG_VATRATE As String = "VAT RATE      :"
    Private Const PRNMSG_ADMINFEE As String = "ADMIN FEE     :"
    Private Const PRNMSG_REFUNDDUE As String = "REFUND DUE    :"
    Private Const PRNMSG_MERCHANTCOPY As String = "MERCHANT COPY"
    Private Const PRNMSG_CUSTOMERCOPY As String = "CUSTOMER COPY"
    Private Const PRNMSG_DUPLICATE As String = "DUPLICATE"
    Private Const PRNMSG_VOID As String = "VOID"
    Private Const DashedLine As String = "----------------------------------------"
    ''' <summary>
    ''' Width given to every LeftRightJustifyData and CentreText call in this class; DashedLine is
    ''' printed as written and is not fitted to it.
    ''' </summary>
    Private Const PrintWidth As Integer = 40

#End Region

    Private _receiptDate As Date
    ''' <summary>
    ''' Holds the lines without terminators and grows by one element per AddLine call; it stays
    ''' Nothing until the first line is added, and _receiptLineCount always equals its length.
    ''' </summary>
    Private _receiptLines() As String = Nothing
    Private _receiptLineCount As Integer = 0
    ''' <summary>
    ''' Only the two-argument constructor changes this, so the default constructor leaves merchant
    ''' copies with an obscured card number.
    ''' </summary>
    Private _obscurePanMerchantCopy As Boolean = True

    Public Sub New(receiptDate As Date, obscurePanMerchantCopy As Boolean)
        _receiptDate = receiptDate
        _obscurePanMerchantCopy = obscurePanMerchantCopy
    End Sub

    ''' <summary>
    ''' Stamps the receipt with the current time; SetReceiptDate can replace it before
    ''' BuildCardDetailsSection prints the date line.
    ''' </summary>
    Public Sub New()
        _receiptDate = Date.Now
    End Sub

    ''' <summary>
    ''' Appends the line plus AsciiCharacter.LfCr to the section buffer and also records the bare
    ''' line in _receiptLines; if either argument is Nothing, only a log entry is written and
    ''' neither the buffer nor the array changes.
    ''' </summary>
    Private Sub AddLine(ByRef buffer As StringBuilder, ByVal line As String)

        If buffer Is Nothing Or line Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, "Null value(s) passed", 0, _errorInfo)
        Else
            buffer.Append(line)
            buffer.Append(AsciiCharacter.LfCr)

            ReDim Preserve _receiptLines(0 To _receiptLineCount)
            _receiptLines(_receiptLineCount) = line
            _receiptLineCount += 1
        End If

    End Sub

    ''' <summary>
    ''' Requires a non-Nothing section (pass "" rather than Nothing), or it only logs and returns
    ''' errorFAIL with section untouched. Writes the VAT rate, which is always formatted with
    ''' exponent 2, then the price including VAT, the price excluding VAT, the admin fee, a dashed
    ''' rule, the refund due and a blank line. All money amounts use the base currency exponent.
    ''' </summary>
    Public Function BuildAmountSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildAmountSection

        Dim funcResult As Integer = ErrorCodes.errorFAIL
        Dim msgBuf As New StringBuilder("")
        Dim strPadString As String = ""
        Dim tempAmount As String = ""
        Dim currencyCode As String = ""

        If tillInformation Is Nothing Or transactionInfo Is Nothing Or section Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, "Null value(s) passed", 0, _errorInfo)
        Else
            Dim pad As New PadExtract

            section = ""

            ' Make sure that all the currency symbols are aligned. 
            ' Find pad string for vat rate amount
            AddLine(msgBuf, TextUtils.LeftRightJustifyData(PRNMSG_VATRATE, CurrencyUtils.FormatAmount(transactionInfo.TaxFreeVatRate, 2), PrintWidth))

            ' Find pad string for price including vat
            tempAmount = CurrencyUtils.FormatAmount(transactionInfo.TransactionAmount, transactionInfo.GetBaseCurrencyExponent)
            currencyCode = transactionInfo.CurrencyCode
            strPadString = ""
            ReceiptUtils.PadAmounts(currencyCode, tempAmount, strPadString)
            AddLine(msgBuf, TextUtils.LeftRightJustifyData(PRNMSG_PRICEINCVAT, tempAmount, PrintWidth))

            ' Find pad string for price excluding vat
            tempAmount = CStr(TextUtils.ConvertToInt(transactionInfo.TransactionAmount) - TextUtils.ConvertToInt(transactionInfo.TaxFreeVatAmount))
            ' The line above subtracts the integer VAT amount from the integer transaction amount,
            ' so "1200" and "200" give "1000"; only that difference is then formatted like the
            ' other amounts.
            tempAmount = CurrencyUtils.FormatAmount(tempAmount, transactionInfo.GetBaseCurrencyExponent)
            currencyCode = transactionInfo.CurrencyCode
            strPadString = ""
            ReceiptUtils.PadAmounts(currencyCode, tempAmount, strPadString)
            AddLine(msgBuf, TextUtils.LeftRightJustifyData(PRNMSG_PRICEEXCVAT, tempAmount, PrintWidth))

            ' Find pad string for administration fee
            tempAmount = CurrencyUtils.FormatAmount(transactionInfo.TaxFreeAdminFee, transactionInfo.GetBaseCurrencyExponent)
            currencyCode = transactionInfo.CurrencyCode
            strPadString = ""
            ReceiptUtils.PadAmounts(currencyCode, tempAmount, strPadString)
            AddLine(msgBuf, TextUtils.LeftRightJustifyData(PRNMSG_ADMINFEE, tempAmount, PrintWidth))

            'add in the dividing line
            AddLine(msgBuf, DashedLine)

            ' Find pad string for refund due
            tempAmount = CurrencyUtils.FormatAmount(transactionInfo.TaxFreeRefundAmount, transactionInfo.GetBaseCurrencyExponent)
            currencyCode = transactionInfo.CurrencyCode
            strPadString = ""
            ReceiptUtils.PadAmounts(currencyCode, tempAmount, strPadString)
            AddLine(msgBuf, TextUtils.LeftRightJustifyData(PRNMSG_REFUNDDUE, tempAmount, PrintWidth))

            ' Line feed
            AddLine(msgBuf, "")

            ' Every line in the returned text ends with LfCr, including the trailing empty one.
            section = msgBuf.ToString
            funcResult = ErrorCodes.errorNONE
        End If

        Return (funcResult)

    End Function

    ''' <summary>
    ''' Same preconditions and return codes as BuildAmountSection. Writes the form number, shop ID
    ''' and date, then a DESCRIPTION/QUANTITY heading with one justified row per product. A card
    ''' number block follows only when the refund type is RefundTypeCard.
    ''' </summary>
    Public Function BuildCardDetailsSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildCardDetailsSection

        Dim funcResult As Integer = ErrorCodes.errorFAIL
        Dim msgBuf As New StringBuilder("")
        Dim j As Integer = 0

        If tillInformation Is Nothing Or transactionInfo Is Nothing Or section Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, "Null value(s) passed", 0, _errorInfo)
        Else
            Dim pad As New PadExtract

            section = ""

            AddLine(msgBuf, TextUtils.Concatenate(PRNMSG_FORMNUMBER, transactionInfo.TaxFreeFormNumber, "", "", "", "", "", "", "", "", "", "", "", "", ""))
            AddLine(msgBuf, TextUtils.Concatenate(PRNMSG_SHOPID, transactionInfo.TaxfreeClientId, "", "", "", "", "", "", "", "", "", "", "", "", ""))
            ' Uses a fixed day-first, 24-hour format regardless of culture settings.
            AddLine(msgBuf, TextUtils.Concatenate(PRNMSG_DATE, _receiptDate.ToString("dd/MM/yyyy HH:mm:ss"), "", "", "", "", "", "", "", "", "", "", "", "", ""))
            AddLine(msgBuf, "")

            AddLine(msgBuf, TextUtils.LeftRightJustifyData(PRNMSG_DESCRIPTION, PRNMSG_QUANTITY, PrintWidth))

            ' With a ProductCount of 0 the range is 0 To -1, so no product rows are written and
            ' the heading is followed directly by the blank line.
            For j = 0 To (transactionInfo.TaxFreeProductInfo.ProductCount - 1)
                AddLine(msgBuf, TextUtils.LeftRightJustifyData(transactionInfo.TaxFreeProductInfo.GetProductDescription(j), CStr(transactionInfo.TaxFreeProductInfo.GetProductQuantity(j)), PrintWidth))
            Next

            AddLine(msgBuf, "")

            If transactionInfo.TaxFreeTypeOfRefund = TransactionInfo.TaxFreeRefundType.RefundTypeCard Then
                ' The full number prints only on a merchant copy when _obscurePanMerchantCopy is
                ' False; the customer copy is always obscured.
                If Not (merchantCopy) Or (merchantCopy AndAlso _obscurePanMerchantCopy) Then
                    ' An empty or Nothing card number adds no line here, but the blank line after
                    ' this block is still written for card refunds.
                    If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then AddLine(msgBuf, TextUtils.InsertSpaceCharacters(ObscureData.ObscureCardNumber(transactionInfo.CardNumber, 4), 4))
                Else
                    If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then AddLine(msgBuf, TextUtils.InsertSpaceCharacters(transactionInfo.CardNumber, 4))
                End If

                AddLine(msgBuf, "")
            End If

            section = msgBuf.ToString
            funcResult = ErrorCodes.errorNONE
        End If

        Return (funcResult)

    End Function

    ''' <summary>
    ''' Same preconditions and return codes as BuildAmountSection. Writes the merchant name and
    ''' address block when that copy type's TillInformation flag allows it, each line skipped when
    ''' empty, then the till line, a blank line and the centred form title.
    ''' </summary>
    Public Function BuildHeaderSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildHeaderSection

        Dim funcResult As Integer = ErrorCodes.errorFAIL
        Dim msgBuf As New StringBuilder("")
        Dim leftTillInfo As String = ""
        Dim rightTillInfo As String = ""

        If tillInformation Is Nothing Or transactionInfo Is Nothing Or section Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, "Null value(s) passed", 0, _errorInfo)
        Else
            Dim pad As New PadExtract

            section = ""

            ' Print site/address information depending on copy type
            If (merchantCopy And tillInformation.PrintHeaderInfoOnMerchantReceipt) Or _
               (Not merchantCopy And tillInformation.PrintHeaderInfoOnCustomerReceipt) Then
                If (tillInformation.MerchantName.Length > 0) Then AddLine(msgBuf, tillInformation.MerchantName)
                If (tillInformation.Address1.Length > 0) Then AddLine(msgBuf, tillInformation.Address1)
                If (tillInformation.Address2.Length > 0) Then AddLine(msgBuf, tillInformation.Address2)
                If (tillInformation.Address3.Length > 0) Then AddLine(msgBuf, tillInformation.Address3)
                If (tillInformation.Address4.Length > 0) Then AddLine(msgBuf, tillInformation.Address4)
                If (tillInformation.PhoneNumber.Length > 0) Then AddLine(msgBuf, tillInformation.PhoneNumber)
                If (tillInformation.WebAddress.Length > 0) Then AddLine(msgBuf, tillInformation.WebAddress)
            End If

            ' Print till number on the left
            If (tillInformation.TillNumber.Length > 0) Then
                If tillInformation.TillNumber.Length > 0 Then leftTillInfo = TextUtils.Concatenate(PRNMSG_REGISTER, tillInformation.TillNumber, "", "", "", "", "", "", "", "", "", "", "", "", "")
                ' rightTillInfo is never set, so the till text is left-justified on a 40-character
                ' line with nothing on the right.
                AddLine(msgBuf, TextUtils.LeftRightJustifyData(leftTillInfo, rightTillInfo, PrintWidth))
            End If

            ' Line feed
            AddLine(msgBuf, "")

            ' Print receipt name
            AddLine(msgBuf, TextUtils.CentreText(PRNMSG_TFFORMRECEIPT, PrintWidth))
            AddLine(msgBuf, "")

            section = msgBuf.ToString
            funcResult = ErrorCodes.errorNONE
        End If

        Return (funcResult)

    End Function

    ''' <summary>
    ''' Writes MERCHANT COPY or CUSTOMER COPY, then VOID when the transaction state is Cancelled,
    ''' then DUPLICATE when requested, each centred and followed by a blank line.
    ''' </summary>
    Public Function BuildTrailorSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean, ByVal duplicateReceipt As Boolean) As Integer Implements IReceipt.BuildTrailorSection

        Dim funcResult As Integer = ErrorCodes.errorFAIL
        Dim msgBuf As New StringBuilder("")

        If tillInformation Is Nothing Or transactionInfo Is Nothing Or section Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.errorSeverity, "Null value(s) passed", 0, _errorInfo)
        Else
            section = ""

            If merchantCopy Then
                AddLine(msgBuf, TextUtils.CentreText(PRNMSG_MERCHANTCOPY, PrintWidth))
            Else
                AddLine(msgBuf, TextUtils.CentreText(PRNMSG_CUSTOMERCOPY, PrintWidth))
            End If

            AddLine(msgBuf, "")

            If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                AddLine(msgBuf, TextUtils.CentreText(PRNMSG_VOID, PrintWidth))
                AddLine(msgBuf, "")
            End If

            If duplicateReceipt Then
                AddLine(msgBuf, TextUtils.CentreText(PRNMSG_DUPLICATE, PrintWidth))
                AddLine(msgBuf, "")
            End If


            section = msgBuf.ToString
            funcResult = ErrorCodes.errorNONE
        End If

        Return (funcResult)

    End Function

    ''' <summary>
    ''' Returns the instance's array itself, holding the lines from every section built so far, or
    ''' Nothing if none has been built. AddLine reallocates the array with ReDim Preserve, so an
    ''' array already returned does not show lines added later.
    ''' </summary>
    Public Function GetReceiptLines() As String() Implements IReceipt.GetReceiptLines
        Return _receiptLines
    End Function

    ''' <summary>
    ''' Only changes the date line of sections built after this call.
    ''' </summary>
    Public Sub SetReceiptDate(ByVal receiptDate As Date) Implements IReceipt.SetReceiptDate
        _receiptDate = receiptDate
    End Sub

    Public Function FormatDccTrailor(ByVal dccReceiptTrailor As String, ByVal maximumWidth As Integer, ByRef section As String) As Integer Implements IReceipt.FormatDccTrailor
        ' not applicable for tax free
        Return (ErrorCodes.errorNONE)
    End Function

    Public Sub SetPrintWidth(ByVal printWidth As Integer) Implements IReceipt.SetPrintWidth
        ' not applicable for tax free
    End Sub

    ''' <summary>
    ''' Callers get a copy, so changing the returned object does not alter the instance's own error
    ''' state.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo Implements IReceipt.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return (New ErrorInfo())
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

End Class
