Imports System.IO
Imports System.Reflection
Imports Ionic.Zlib
Imports Xunit
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.TransactionData

''' <summary>
''' Each test gets a new instance, so the constructor runs before every Fact and Dispose after it;
''' tests that switch culture (fr-FR below) therefore cannot leak their separator into the next
''' test.
''' </summary>
Public Class TransactionDataTests
    Implements IDisposable

    Public Sub New()
        LocalisationLibrary.IntialiseLibrary("en-IE")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The library is set back to en-IE before ResetCulture, so whatever a test switched to is
        ' undone even if the test failed partway.
        LocalisationLibrary.IntialiseLibrary("en-IE")
        LocalisationLibrary.ResetCulture()
    End Sub

    ''' <summary>
    ''' Builds an authorised, customer-present, swiped Visa sale in the given currency. The amount
    ''' is a string in minor units and the exponent sets its decimals: "1250" with exponent 2 prints
    ''' as EUR12.50, and with exponent 0 as JPY1250.
    ''' </summary>
    Private Shared Function NewSale(currency As String, exponent As Integer, amount As String) As TransactionInfo
        Dim txn As New TransactionInfo
        txn.AddAllowedCurrency(currency, currency, exponent)
        txn.CurrencyCode = currency
        txn.TransactionAmount = amount
        txn.TransType = TransactionInfo.TransactionType.Sale
        txn.TransMode = TransactionInfo.TransactionMode.CustomerPresent
        txn.DataEntry = TransactionInfo.DataEntryType.Swiped
        txn.CardNumber = "4111111111111111"
        txn.CardScheme = "VISA"
        ' The test below expects this to print as "26/12".
        txn.ExpiryDate = "2612"
        txn.MerchantNumber = "12345678"
        txn.TerminalId = "87654321"
        txn.CurrentTransactionState = TransactionInfo.TransactionState.Authorised
        txn.AuthorisationCode = "A1B2C3"
        ' The merchant copy (True) shows the card number and expiry date, while the customer copy
        ' (False) shows the card number only; ReceiptRulesShowTheExpiryDateOnTheMerchantCopyOnly
        ' depends on this split.
        txn.SetReceiptRules(True, New ReceiptRules With {.PrintCardNumber = True, .PrintExpiryDate = True})
        txn.SetReceiptRules(False, New ReceiptRules With {.PrintCardNumber = True})
        Return txn
    End Function

    ''' <summary>
    ''' The fixed date keeps every receipt identical from run to run. A nonzero result from
    ''' BuildReceipt fails the test before any text is checked.
    ''' </summary>
    Private Shared Function Build(format As ReceiptGenerator.ReceiptFormat, txn As TransactionInfo, merchantCopy As Boolean) As String
        Dim till As New TillInformation With {.MerchantName = "Corner Shop", .TillNumber = "3", .ReceiptNumber = "77"}
        Dim generator As New ReceiptGenerator(format, New Date(2024, 5, 6, 14, 30, 0), False, 0, False, True)
        Assert.Equal(0, generator.BuildReceipt(till, txn, merchantCopy, False, 40))
        Return generator.ReceiptString
    End Function

    <Fact>
    Public Sub TextAndHtmlReceiptsOfAFuelSaleWithTwoProducts()
        Dim txn = NewSale("EUR", 2, "5450")
        txn.CardClassification = TransactionInfo.CardClass.FuelCard
        Dim fs As String = ChrW(28), rs As String = ChrW(30)
        ' The allowed-products table holds one record per product, ended by RS (ChrW(30)), with
        ' fields split by FS (ChrW(28)): a product code, a name, three further fields and a
        ' trailing empty one.
        Assert.Equal(0, txn.FuelProductInfo.SetAllowedProducts("01" & fs & "UNLEADED" & fs & "150" & fs & "1" & fs & "" & rs & "07" & fs & "CAR WASH" & fs & "750" & fs & "2" & fs & "" & rs))
        ' The two product values add up to the sale amount: 3950 + 1500 = 5450, which prints as
        ' "EUR 54.50". Product 01's "2633" appears as 26.33 and product 07's last argument 2 as
        ' "2".
        txn.FuelProductInfo.AddSingleTransactionProduct("01", 3950, "2633", 0)
        txn.FuelProductInfo.AddSingleTransactionProduct("07", 1500, "", 2)

        Dim text As String = Build(ReceiptGenerator.ReceiptFormat.TextFormat, txn, False)
        ' Only the last four digits of the card number survive; the rest are masked in groups.
        Assert.Contains("VISA" & vbCrLf & "**** **** **** 1111", text)
        Assert.Contains("01   UNLEADED              26.33   39.50", text)
        Assert.Contains("07   CAR WASH                  2   15.00", text)
        Assert.Contains("TOTAL                          EUR 54.50", text)
        Assert.Contains("CUSTOMER COPY", text)

        Dim html As String = Build(ReceiptGenerator.ReceiptFormat.HtmlFormat, txn, False)
        Assert.Contains("<b>&nbsp;VISA</b>", html)
        Assert.Contains("<b>EUR54.50&nbsp;</b>", html)
        Assert.Contains("<b>CUSTOMER COPY</b>", html)
    End Sub

    <Fact>
    Public Sub FuelProductsSetAfterTheAllowedTableAreAllowed()
        Dim fuel As New FuelProductInfo
        Dim fs As String = ChrW(28), rs As String = ChrW(30)
        ' The allowed table is set before the transaction products, and the transaction product is
        ' then checked against it.
        Assert.Equal(0, fuel.SetAllowedProducts("01" & fs & "UNLEADED" & fs & "150" & fs & "1" & fs & "" & rs))
        Assert.Equal(0, fuel.SetTransactionProducts("01" & fs & "3950" & fs & "2633" & fs & "0" & rs))
        Assert.True(fuel.AreAllTransactionProductsAllowed(False))
        Assert.Equal(3950, fuel.GetTransactionProductValue())
    End Sub

    <Fact>
    Public Sub FieldFlagsSetTwiceKeepTheirOwnBitOnly()
        Dim txn As New TransactionInfo
        ' Each field is added twice. The later checks on StartDate and RegistrationNumber confirm
        ' that a repeated flag stays on its own bit and does not spill into another field's
        ' requirement.
        For Each field As TransactionInfo.DataFields In {TransactionInfo.DataFields.ExpiryDate, TransactionInfo.DataFields.ExpiryDate, TransactionInfo.DataFields.ProductRestriction, TransactionInfo.DataFields.ProductRestriction}
            txn.AddDataFieldRequirement(field, TransactionInfo.DataFieldRequirement.Optional)
        Next
        txn.SetReferenceTextAsNumeric(4)
        txn.SetReferenceTextAsNumeric(4)
        Assert.Equal(TransactionInfo.DataFieldRequirement.Optional, txn.GetDataFieldRequirement(TransactionInfo.DataFields.ExpiryDate))
        Assert.Equal(TransactionInfo.DataFieldRequirement.NotUsed, txn.GetDataFieldRequirement(TransactionInfo.DataFields.StartDate))
        Assert.Equal(TransactionInfo.DataFieldRequirement.Optional, txn.GetDataFieldRequirement(TransactionInfo.DataFields.ProductRestriction))
        Assert.True(txn.IsReferenceTextFieldNumericOnly(4))
        Assert.Equal(TransactionInfo.DataFieldRequirement.NotUsed, txn.GetDataFieldRequirement(TransactionInfo.DataFields.RegistrationNumber))
    End Sub

    <Fact>
    Public Sub ReceiptRulesShowTheExpiryDateOnTheMerchantCopyOnly()
        Dim txn = NewSale("EUR", 2, "1250")
        ' Only on the merchant copy does the expiry date follow the masked number on the same
        ' line.
        Assert.Contains("**** **** **** 1111                26/12", Build(ReceiptGenerator.ReceiptFormat.TextFormat, txn, True))
        Assert.DoesNotContain("26/12", Build(ReceiptGenerator.ReceiptFormat.TextFormat, txn, False))
    End Sub

    <Fact>
    Public Sub AmountsPrintWithTheExponentOfTheirCurrencyAndTheMerchantsSeparator()
        Assert.Contains("TOTAL                           EUR12.50", Build(ReceiptGenerator.ReceiptFormat.TextFormat, NewSale("EUR", 2, "1250"), False))
        Assert.Contains("TOTAL                            JPY1250", Build(ReceiptGenerator.ReceiptFormat.TextFormat, NewSale("JPY", 0, "1250"), False))
        ' Under fr-FR the same amount prints with a comma; Dispose restores en-IE afterwards.
        LocalisationLibrary.IntialiseLibrary("fr-FR")
        Assert.Contains("EUR12,50", Build(ReceiptGenerator.ReceiptFormat.TextFormat, NewSale("EUR", 2, "1250"), False))
    End Sub

    <Fact>
    Public Sub TaxfreeReceiptsDecodeFromCompressedAndPlainData()
        Dim packed As New MemoryStream()
        ' The receipt is zlib-compressed ASCII, stored as Base64, with '#' marking line breaks
        ' that decode to CRLF.
        Using zlib As New ZlibStream(packed, CompressionMode.Compress)
            Dim plain As Byte() = Text.Encoding.ASCII.GetBytes("TAX FREE FORM#AMOUNT 12.50")
            zlib.Write(plain, 0, plain.Length)
        End Using
        Dim txn As New TransactionInfo With {.IsReceiptDataCompressed = True}
        txn.TaxfreeRenderedReceipt = Convert.ToBase64String(packed.ToArray())
        Assert.Equal("TAX FREE FORM" & vbCrLf & "AMOUNT 12.50", txn.GetDecodedTaxfreeReceipt())
        ' IsReceiptDataCompressed is still True here, yet data starting with ".." is read as plain
        ' Base64, and '#' still becomes CRLF.
        txn.TaxfreeRenderedReceipt = ".." & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("PLAIN#TEXT"))
        Assert.Equal("PLAIN" & vbCrLf & "TEXT", txn.GetDecodedTaxfreeReceipt())
    End Sub

    <Fact>
    Public Sub TransactionFileFieldPositionsAreDistinctAndFitTheRecord()
        ' Every public Integer constant of TransactionInfo is taken as a position in the
        ' transaction file record. The test expects 90 of them, all distinct and within 0 to 102,
        ' with 2, 30 and 95 left unused.
        Dim positions = GetType(TransactionInfo).GetFields(BindingFlags.Public Or BindingFlags.Static).
            Where(Function(f) f.IsLiteral AndAlso f.FieldType Is GetType(Integer)).Select(Function(f) CInt(f.GetValue(Nothing))).ToList()
        Assert.Equal(90, positions.Count)
        Assert.Equal(positions.Count, positions.Distinct().Count())
        Assert.All(positions, Sub(p) Assert.InRange(p, 0, 102))
        Assert.DoesNotContain(2, positions)
        Assert.DoesNotContain(30, positions)
        Assert.DoesNotContain(95, positions)
    End Sub

    <Fact>
    Public Sub HtmlHeaderClosesTheEmptyOperatorCellAndDatesTheTransactionWithSlashes()
        Dim txn = NewSale("EUR", 2, "1250")
        ' A yyyyMMdd date of "20261214" is printed in the HTML header as 14/12/26.
        txn.TransactionDate = "20261214"
        Dim html As String = Build(ReceiptGenerator.ReceiptFormat.HtmlFormat, txn, True)
        Assert.Contains("<td align=left class=receipt colspan=1></td>", html)
        Assert.Contains("&nbsp;14/12/26</td>", html)
    End Sub

    <Fact>
    Public Sub AnAcceptedDccSaleWithNoDccValuesFailsValidation()
        Dim txn = NewSale("EUR", 2, "1250")
        ' With Sale registered as an allowed type the sale validates (0); accepting DCC with no
        ' DCC values then makes validation return 1.
        txn.AddTransactionType(TransactionInfo.TransactionType.Sale)
        Assert.Equal(0, txn.ValidateObject(True))
        txn.DccAccepted = True
        Assert.Equal(1, txn.ValidateObject(True))
    End Sub

    <Fact>
    Public Sub APercentageTaxfreeRefundOnALargeAmountGivesTheRefundAndAdminFee()
        ' Amounts and rates are in hundredths. A VAT rate of 20.00% on 5,000,000 gives 1,000,000.
        ' A 15.00% refund gives 750,000, and the admin fee is the remainder: 1,000,000 − 750,000 =
        ' 250,000.
        Dim txn = NewSale("EUR", 2, "5000000")
        txn.TaxFreeVatRate = "2000"
        txn.TaxFreeRefundCalculationType = TransactionInfo.TaxFreeRefundCalcType.CalcTypeRefundAmoutPercentage
        txn.TaxFreeRefundAmount = "1500"
        txn.CalculateTaxFreeAmounts()
        Assert.Equal("1000000", txn.TaxFreeVatAmount)
        Assert.Equal("750000", txn.TaxFreeRefundAmount)
        Assert.Equal("250000", txn.TaxFreeAdminFee)
    End Sub

End Class
