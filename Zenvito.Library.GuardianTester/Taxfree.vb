' Provides a Windows Forms screen for trying out tax-free operations against the Guardian
' libraries. The user first builds a product list with the fuel product dialog, and can then run
' an issue, reprint, void or "any" operation. Each of those buttons follows the same sequence: it
' loads the Guardian configuration from C:\, creates a new TaxfreeHook, calls
' InitialiseProductInfo, and feeds in every product that is not deleted. It then copies the till
' details from the configuration and calls Process. The boolean result and the fields of the
' returned TaxfreeInfo are shown in lstResults, and the product array and its count are the only
' state shared between clicks.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianClient
Imports Zenvito.Library.GuardianConfiguration


Public Class TaxFree

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private _taxfreeProduct() As Zenvito.Library.TransactionData.TaxfreeProductInfo

    ''' <summary>
    ''' Holds the array handed back by frmFuelProduct. Removed products stay in it with Deleted set
    ''' to True, so every loop must skip deleted entries.
    ''' </summary>
    Private _fuelProductInfo() As FuelProductInformation
    ''' <summary>
    ''' Counts the array slots in use, including deleted ones, so it is never lowered by
    ''' cmdRemoveProduct_Click.
    ''' </summary>
    Private _fuelProductInfoCount As Integer = 0

    Private Sub buttonIssue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonIssue.Click
        Dim taxfreeHook As TaxfreeHook = Nothing
        Dim guardianConfig As New GuardianConfig
        Dim result As String = ""
        Dim padExtract As New PadExtract

        ' A zero amount stops the click before any configuration is loaded or a hook is created.
        If ConvertToInt(txtAmount.Text) = 0 Then
            System.Windows.Forms.MessageBox.Show("Amount not specified", "GuardianTester", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            Return
        End If

        ' This checks slot usage rather than visible products. If every product has been removed,
        ' the count is still above zero and the click carries on.
        If _fuelProductInfoCount = 0 Then
            System.Windows.Forms.MessageBox.Show("No products specified", "GuardianTester", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            Return
        End If

        Dim taxfreeInfo As New TaxfreeInfo

        taxfreeInfo.SaleAmount = ConvertToInt(txtAmount.Text)
        ' The same C:\ path is passed both here and to the TaxfreeHook constructor. If the
        ' location changes, all four handlers must change together.
        GuardianConfigConstants.LoadGuardianConfig(guardianConfig, "C:\")
        taxfreeHook = New TaxfreeHook("C:\", guardianConfig)
        ' InitialiseProductInfo is called on the new hook before MapFueltoTaxfreeProducts adds
        ' products to it. A fresh hook is built on every click, so the products are added again
        ' each time.
        taxfreeHook.InitialiseProductInfo()
        MapFueltoTaxfreeProducts(taxfreeHook)

        ' The till details are copied field by field from the loaded configuration. The same block
        ' appears in all four handlers, so a new till field has to be added to each one.
        Dim tillInfo As New TillInformation
        tillInfo.Address1 = guardianConfig.CommonConfig.TillInformation.Address1
        tillInfo.Address2 = guardianConfig.CommonConfig.TillInformation.Address2
        tillInfo.Address3 = guardianConfig.CommonConfig.TillInformation.Address3
        tillInfo.Address4 = guardianConfig.CommonConfig.TillInformation.Address4
        tillInfo.MerchantName = guardianConfig.CommonConfig.TillInformation.MerchantName
        tillInfo.OperatorId = guardianConfig.CommonConfig.TillInformation.OperatorId
        tillInfo.PhoneNumber = guardianConfig.CommonConfig.TillInformation.PhoneNumber
        tillInfo.ReceiptNumber = guardianConfig.CommonConfig.TillInformation.ReceiptNumber


        ' The TaxfreeInfo instance is passed in so that Process can fill it; FillList then reads
        ' its fields. On success the form number is copied back into txtFormNumber, which is where
        ' the reprint and void buttons read it from.
        If taxfreeHook.Process(TaxfreeHook.TAXFREEHOOK_OPERATION.TAXFREEHOOK_OPERATION_ISSUE, ConvertToInt(txtAmount.Text), txtFormNumber.Text, ConvertToInt(txtTransRef.Text), tillInfo, taxfreeInfo, False) Then
            result = "TRUE"
            txtFormNumber.Text = taxfreeInfo.FormNumber
        Else
            result = "FALSE"
        End If

        lstResults.Items.Clear()
        ' Pads the label to 23 characters so the "=" signs line up with the rows added by
        ' FillList.
        lstResults.Items.Add(padExtract.PadString("TaxfreeTester Return Value", PadExtract.PaddingType.RightPadded, 23) & "=" & result)

        FillList(taxfreeInfo)
    End Sub

    ''' <summary>
    ''' Reprint does not validate the amount and does not require any products. It sends 0 for both
    ''' the amount and the transaction reference, and identifies the form only by the trimmed text
    ''' in txtFormNumber.
    ''' </summary>
    Private Sub buttonRePrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonRePrint.Click
        Dim taxfreeHook As TaxfreeHook = Nothing
        Dim guardianConfig As New GuardianConfig
        Dim result As String = ""
        Dim formNumber As String = ""
        Dim padExtract As New PadExtract

        Dim taxfreeInfo As New TaxfreeInfo

        ' Seeds SaleAmount as "0" so the SaleAmount row has a value even when the operation uses
        ' no amount.
        taxfreeInfo.SaleAmount = "0"
        formNumber = txtFormNumber.Text.Trim()
        GuardianConfigConstants.LoadGuardianConfig(guardianConfig, "C:\")

        taxfreeHook = New TaxfreeHook("C:\", guardianConfig)
        taxfreeHook.InitialiseProductInfo()
        MapFueltoTaxfreeProducts(taxfreeHook)

        Dim tillInfo As New TillInformation
        tillInfo.Address1 = guardianConfig.CommonConfig.TillInformation.Address1
        tillInfo.Address2 = guardianConfig.CommonConfig.TillInformation.Address2
        tillInfo.Address3 = guardianConfig.CommonConfig.TillInformation.Address3
        tillInfo.Address4 = guardianConfig.CommonConfig.TillInformation.Address4
        tillInfo.MerchantName = guardianConfig.CommonConfig.TillInformation.MerchantName
        tillInfo.OperatorId = guardianConfig.CommonConfig.TillInformation.OperatorId
        tillInfo.PhoneNumber = guardianConfig.CommonConfig.TillInformation.PhoneNumber
        tillInfo.ReceiptNumber = guardianConfig.CommonConfig.TillInformation.ReceiptNumber


        If taxfreeHook.Process(TaxfreeHook.TAXFREEHOOK_OPERATION.TAXFREEHOOK_OPERATION_REPRINT, 0, formNumber, 0, tillInfo, taxfreeInfo, False) Then
            result = "TRUE"
        Else
            result = "FALSE"
        End If

        lstResults.Items.Clear()
        lstResults.Items.Add(padExtract.PadString("Addin Return Value", PadExtract.PaddingType.RightPadded, 23) & "=" & result)

        FillList(taxfreeInfo)
    End Sub

    ''' <summary>
    ''' Void follows the reprint path exactly: a zero amount, a zero reference and the trimmed form
    ''' number. The only difference is the operation passed to Process.
    ''' </summary>
    Private Sub buttonVoid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonVoid.Click
        Dim taxfreeHook As TaxfreeHook = Nothing
        Dim guardianConfig As New GuardianConfig
        Dim result As String = ""
        Dim formNumber As String = ""
        Dim padExtract As New PadExtract

        Dim taxfreeInfo As New TaxfreeInfo

        taxfreeInfo.SaleAmount = "0"
        formNumber = txtFormNumber.Text.Trim()
        GuardianConfigConstants.LoadGuardianConfig(guardianConfig, "C:\")
        taxfreeHook = New TaxfreeHook("C:\", guardianConfig)
        taxfreeHook.InitialiseProductInfo()
        MapFueltoTaxfreeProducts(taxfreeHook)

        Dim tillInfo As New TillInformation
        tillInfo.Address1 = guardianConfig.CommonConfig.TillInformation.Address1
        tillInfo.Address2 = guardianConfig.CommonConfig.TillInformation.Address2
        tillInfo.Address3 = guardianConfig.CommonConfig.TillInformation.Address3
        tillInfo.Address4 = guardianConfig.CommonConfig.TillInformation.Address4
        tillInfo.MerchantName = guardianConfig.CommonConfig.TillInformation.MerchantName
        tillInfo.OperatorId = guardianConfig.CommonConfig.TillInformation.OperatorId
        tillInfo.PhoneNumber = guardianConfig.CommonConfig.TillInformation.PhoneNumber
        tillInfo.ReceiptNumber = guardianConfig.CommonConfig.TillInformation.ReceiptNumber

        If taxfreeHook.Process(TaxfreeHook.TAXFREEHOOK_OPERATION.TAXFREEHOOK_OPERATION_VOID, 0, formNumber, 0, tillInfo, taxfreeInfo, False) Then
            result = "TRUE"
        Else
            result = "FALSE"
        End If

        lstResults.Items.Clear()
        lstResults.Items.Add(padExtract.PadString("Addin Return Value", PadExtract.PaddingType.RightPadded, 23) & "=" & result)

        FillList(taxfreeInfo)
    End Sub

    ''' <summary>
    ''' Unlike Issue, this handler checks only for a non-zero amount. It still calls
    ''' MapFueltoTaxfreeProducts, which adds nothing when no product has been entered.
    ''' </summary>
    Private Sub buttonAny_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonAny.Click
        Dim taxfreeHook As TaxfreeHook = Nothing
        Dim guardianConfig As New GuardianConfig
        Dim result As String = ""
        Dim padExtract As New PadExtract

        If ConvertToInt(txtAmount.Text) = 0 Then
            System.Windows.Forms.MessageBox.Show("Amount not specified", "GuardianTester", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            Return
        End If

        Dim taxfreeInfo As New TaxfreeInfo
        taxfreeInfo.SaleAmount = ConvertToInt(txtAmount.Text)
        GuardianConfigConstants.LoadGuardianConfig(guardianConfig, "C:\")
        taxfreeHook = New TaxfreeHook("C:\", guardianConfig)
        taxfreeHook.InitialiseProductInfo()

        MapFueltoTaxfreeProducts(taxfreeHook)

        Dim tillInfo As New TillInformation
        tillInfo.Address1 = guardianConfig.CommonConfig.TillInformation.Address1
        tillInfo.Address2 = guardianConfig.CommonConfig.TillInformation.Address2
        tillInfo.Address3 = guardianConfig.CommonConfig.TillInformation.Address3
        tillInfo.Address4 = guardianConfig.CommonConfig.TillInformation.Address4
        tillInfo.MerchantName = guardianConfig.CommonConfig.TillInformation.MerchantName
        tillInfo.OperatorId = guardianConfig.CommonConfig.TillInformation.OperatorId
        tillInfo.PhoneNumber = guardianConfig.CommonConfig.TillInformation.PhoneNumber
        tillInfo.ReceiptNumber = guardianConfig.CommonConfig.TillInformation.ReceiptNumber

        ' The form number is passed untrimmed here, as it is in Issue, whereas reprint and void
        ' trim it.
        If taxfreeHook.Process(TaxfreeHook.TAXFREEHOOK_OPERATION.TAXFREEHOOK_OPERATION_ANY, ConvertToInt(txtAmount.Text), txtFormNumber.Text, ConvertToInt(txtTransRef.Text), tillInfo, taxfreeInfo, False) Then
            result = "TRUE"
        Else
            result = "FALSE"
        End If

        lstResults.Items.Clear()
        lstResults.Items.Add(padExtract.PadString("Addin Return Value", PadExtract.PaddingType.RightPadded, 23) & "=" & result)

        FillList(taxfreeInfo)
    End Sub

    ''' <summary>
    ''' The dialog receives the current array and count. Only when it is not cancelled are both
    ''' replaced with the dialog's values and the list redrawn, so a cancel leaves the previous
    ''' products untouched.
    ''' </summary>
    Private Sub cmdAddProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddProduct.Click
        Dim frmFuelProduct As New frmFuelProduct(_fuelProductInfo, _fuelProductInfoCount, True)

        frmFuelProduct.ShowDialog()

        If Not frmFuelProduct.FormCancelled Then
            _fuelProductInfo = frmFuelProduct.FuelProductInfo
            _fuelProductInfoCount = frmFuelProduct.FuelProductInfoCount
            FillFuelProducts()
        End If

        frmFuelProduct = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds lstProducts with one row per entry that is not deleted. The row shows PROD= and the
    ''' code padded to 5 characters, AMT= and the amount padded to 8, then LTR= when the litres
    ''' value converts to more than zero, otherwise QTY= and the quantity.
    ''' </summary>
    Private Sub FillFuelProducts()
        Dim fuelProductDetails As String = ""
        Dim fuelProductInfoText As String = ""
        Dim count As Integer
        Dim padExtract As New PadExtract

        lstProducts.Items.Clear()

        For count = 0 To _fuelProductInfoCount - 1
            If Not _fuelProductInfo(count).Deleted Then
                If ConvertToInt(_fuelProductInfo(count).Litres) > 0 Then
                    fuelProductInfoText = Concatenate("LTR=", _fuelProductInfo(count).Litres)
                Else
                    fuelProductInfoText = Concatenate("QTY=", _fuelProductInfo(count).Quantity)
                End If
                fuelProductDetails = Concatenate("PROD=", padExtract.PadString(_fuelProductInfo(count).ProductCode, PadExtract.PaddingType.RightPadded, 5), " ", "AMT=" & padExtract.PadString(_fuelProductInfo(count).Amount, PadExtract.PaddingType.RightPadded, 8), " ", fuelProductInfoText)
                lstProducts.Items.Add(fuelProductDetails)
            End If

            ' This check runs on every pass of the loop, but its net effect is to select the first
            ' row whenever the list has at least one. An empty list is left with no selection.
            If lstProducts.Items.Count > 0 Then
                lstProducts.SelectedIndex = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Passes only the entries that are not deleted to the hook. The quantity is converted to an
    ''' integer, while the amount and VAT rate are passed as stored. Litres are not passed.
    ''' </summary>
    Private Sub MapFueltoTaxfreeProducts(ByVal taxfreeHook As TaxfreeHook)
        Dim count As Integer

        For count = 0 To _fuelProductInfoCount - 1
            If Not _fuelProductInfo(count).Deleted Then
                taxfreeHook.AddProductInfo(_fuelProductInfo(count).ProductCode, _fuelProductInfo(count).Description, _fuelProductInfo(count).Amount, ConvertToInt(_fuelProductInfo(count).Quantity), _fuelProductInfo(count).VatRate)
            End If
        Next
    End Sub

    ''' <summary>
    ''' List rows correspond only to entries that are not deleted, so the selected row index has to
    ''' be mapped back to an array slot. For example, with entries A, B (deleted) and C, selecting
    ''' row 1 makes visibleIndex reach 1 at slot 2, so C is the entry marked as deleted.
    ''' </summary>
    Private Sub cmdRemoveProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveProduct.Click
        If _fuelProductInfoCount > 0 AndAlso lstProducts.SelectedIndex >= 0 Then
            Dim visibleIndex As Integer = -1
            For count As Integer = 0 To _fuelProductInfoCount - 1
                If Not _fuelProductInfo(count).Deleted Then
                    visibleIndex += 1
                    If visibleIndex = lstProducts.SelectedIndex Then
                        _fuelProductInfo(count).Deleted = True
                        Exit For
                    End If
                End If
            Next
            FillFuelProducts()
        End If
    End Sub

    Private Sub buttonClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonClose.Click
        Me.Close()
    End Sub
    Private Sub txtAmount_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtAmount.KeyPress
        ' The typed character is turned into its code and run through NumericBox.
        Dim KeyAscii As Short = CShort(GetAsciiCode(CStr(e.KeyChar)))
        KeyAscii = Zenvito.Library.Common.TextBox.NumericBox((KeyAscii))
        e.KeyChar = System.Convert.ToChar(KeyAscii)
        ' When NumericBox returns 0, the key is marked as handled so nothing reaches the box. Any
        ' other return value replaces the typed character.
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Appends six rows to lstResults after the return-value row added by the caller. Each label is
    ''' padded to 23 characters; for example, "FormNumber" (10 characters) gets 13 spaces, which
    ''' places "=" in column 24. The 0 it returns is ignored by every caller.
    ''' </summary>
    Private Function FillList(ByRef taxfreeInfo As TaxfreeInfo) As Integer
        Dim padExtract As New PadExtract

        lstResults.Items.Add(padExtract.PadString("FormNumber", PadExtract.PaddingType.RightPadded, 23) & "=" & taxfreeInfo.FormNumber)
        lstResults.Items.Add(padExtract.PadString("AdministrationFee", PadExtract.PaddingType.RightPadded, 23) & "=" & taxfreeInfo.AdministrationFee)
        lstResults.Items.Add(padExtract.PadString("RefundAmount", PadExtract.PaddingType.RightPadded, 23) & "=" & taxfreeInfo.RefundAmount)
        lstResults.Items.Add(padExtract.PadString("SaleAmount", PadExtract.PaddingType.RightPadded, 23) & "=" & taxfreeInfo.SaleAmount)
        lstResults.Items.Add(padExtract.PadString("VatRate", PadExtract.PaddingType.RightPadded, 23) & "=" & taxfreeInfo.VatRate)
        lstResults.Items.Add(padExtract.PadString("TaxfreeForm", PadExtract.PaddingType.RightPadded, 23) & "=" & taxfreeInfo.TaxfreeReceipt)

        Return 0
    End Function

    Private Sub txtAmount_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAmount.TextChanged

    End Sub

    ''' <summary>
    ''' Adds up the Amount of every entry that is not deleted and writes the total into txtAmount.
    ''' For example, amounts 500 and 250 give 750. Nothing happens when lstProducts is empty, so any
    ''' existing amount is left as it is.
    ''' </summary>
    Private Sub cmdCalc_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCalc.Click
        Dim count As Integer
        Dim amount As Integer

        If lstProducts.Items.Count > 0 Then
            amount = 0

            For count = 0 To _fuelProductInfoCount - 1
                If Not _fuelProductInfo(count).Deleted Then
                    amount += ConvertToInt(_fuelProductInfo(count).Amount)
                End If
            Next
            ' The integer total is converted implicitly to text when it is assigned.
            txtAmount.Text = amount
        End If
    End Sub
End Class
