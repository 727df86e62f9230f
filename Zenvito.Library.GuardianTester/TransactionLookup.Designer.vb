<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TransactionLookup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblCardClass = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblAvsResult = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblCashback = New System.Windows.Forms.Label()
        Me.lblCurrencyCode = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblCustomerVerification = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblCVVResult = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblDataEntry = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblDccAmount = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lblDccCurrencyCode = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.lblDisallowedFuelProducts = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.lblEmvApplicationId = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.lblEmvApplicationLabel = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.LblExchangeRate = New System.Windows.Forms.Label()
        Me.lblMerchantNo = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.lblPanFirst6 = New System.Windows.Forms.Label()
        Me.lblPanLast4 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.lblResponseCode = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.lblSchemeName = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.lblTerminalId = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.lblToken = New System.Windows.Forms.Label()
        Me.lblTransactionAmount = New System.Windows.Forms.Label()
        Me.lblTransactionReference = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(141, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Card Class"
        '
        'lblCardClass
        '
        Me.lblCardClass.AutoSize = True
        Me.lblCardClass.Location = New System.Drawing.Point(282, 30)
        Me.lblCardClass.Name = "lblCardClass"
        Me.lblCardClass.Size = New System.Drawing.Size(0, 13)
        Me.lblCardClass.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(141, 53)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "AVS Result"
        '
        'lblAvsResult
        '
        Me.lblAvsResult.AutoSize = True
        Me.lblAvsResult.Location = New System.Drawing.Point(282, 53)
        Me.lblAvsResult.Name = "lblAvsResult"
        Me.lblAvsResult.Size = New System.Drawing.Size(0, 13)
        Me.lblAvsResult.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(141, 78)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(94, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Cashback Amount"
        '
        'lblCashback
        '
        Me.lblCashback.AutoSize = True
        Me.lblCashback.Location = New System.Drawing.Point(282, 78)
        Me.lblCashback.Name = "lblCashback"
        Me.lblCashback.Size = New System.Drawing.Size(0, 13)
        Me.lblCashback.TabIndex = 5
        '
        'lblCurrencyCode
        '
        Me.lblCurrencyCode.AutoSize = True
        Me.lblCurrencyCode.Location = New System.Drawing.Point(282, 103)
        Me.lblCurrencyCode.Name = "lblCurrencyCode"
        Me.lblCurrencyCode.Size = New System.Drawing.Size(0, 13)
        Me.lblCurrencyCode.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(141, 103)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(77, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Currency Code"
        '
        'lblCustomerVerification
        '
        Me.lblCustomerVerification.AutoSize = True
        Me.lblCustomerVerification.Location = New System.Drawing.Point(282, 129)
        Me.lblCustomerVerification.Name = "lblCustomerVerification"
        Me.lblCustomerVerification.Size = New System.Drawing.Size(0, 13)
        Me.lblCustomerVerification.TabIndex = 8
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(141, 129)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(106, 13)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Customer Verification"
        '
        'lblCVVResult
        '
        Me.lblCVVResult.AutoSize = True
        Me.lblCVVResult.Location = New System.Drawing.Point(282, 154)
        Me.lblCVVResult.Name = "lblCVVResult"
        Me.lblCVVResult.Size = New System.Drawing.Size(0, 13)
        Me.lblCVVResult.TabIndex = 10
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(141, 154)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(61, 13)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "CVV Result"
        '
        'lblDataEntry
        '
        Me.lblDataEntry.AutoSize = True
        Me.lblDataEntry.Location = New System.Drawing.Point(282, 178)
        Me.lblDataEntry.Name = "lblDataEntry"
        Me.lblDataEntry.Size = New System.Drawing.Size(0, 13)
        Me.lblDataEntry.TabIndex = 12
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(141, 178)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(57, 13)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "Data Entry"
        '
        'lblDccAmount
        '
        Me.lblDccAmount.AutoSize = True
        Me.lblDccAmount.Location = New System.Drawing.Point(282, 205)
        Me.lblDccAmount.Name = "lblDccAmount"
        Me.lblDccAmount.Size = New System.Drawing.Size(0, 13)
        Me.lblDccAmount.TabIndex = 14
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(141, 205)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(68, 13)
        Me.Label9.TabIndex = 15
        Me.Label9.Text = "DCC Amount"
        '
        'lblDccCurrencyCode
        '
        Me.lblDccCurrencyCode.AutoSize = True
        Me.lblDccCurrencyCode.Location = New System.Drawing.Point(282, 230)
        Me.lblDccCurrencyCode.Name = "lblDccCurrencyCode"
        Me.lblDccCurrencyCode.Size = New System.Drawing.Size(0, 13)
        Me.lblDccCurrencyCode.TabIndex = 16
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(141, 230)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(102, 13)
        Me.Label10.TabIndex = 17
        Me.Label10.Text = "DCC Currency Code"
        '
        'lblDisallowedFuelProducts
        '
        Me.lblDisallowedFuelProducts.AutoSize = True
        Me.lblDisallowedFuelProducts.Location = New System.Drawing.Point(282, 254)
        Me.lblDisallowedFuelProducts.Name = "lblDisallowedFuelProducts"
        Me.lblDisallowedFuelProducts.Size = New System.Drawing.Size(0, 13)
        Me.lblDisallowedFuelProducts.TabIndex = 18
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(141, 254)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(126, 13)
        Me.Label11.TabIndex = 19
        Me.Label11.Text = "Disallowed Fuel Products"
        '
        'lblEmvApplicationId
        '
        Me.lblEmvApplicationId.AutoSize = True
        Me.lblEmvApplicationId.Location = New System.Drawing.Point(282, 281)
        Me.lblEmvApplicationId.Name = "lblEmvApplicationId"
        Me.lblEmvApplicationId.Size = New System.Drawing.Size(0, 13)
        Me.lblEmvApplicationId.TabIndex = 20
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(141, 281)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(97, 13)
        Me.Label12.TabIndex = 21
        Me.Label12.Text = "EMV Application Id"
        '
        'lblEmvApplicationLabel
        '
        Me.lblEmvApplicationLabel.AutoSize = True
        Me.lblEmvApplicationLabel.Location = New System.Drawing.Point(282, 310)
        Me.lblEmvApplicationLabel.Name = "lblEmvApplicationLabel"
        Me.lblEmvApplicationLabel.Size = New System.Drawing.Size(0, 13)
        Me.lblEmvApplicationLabel.TabIndex = 22
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(141, 310)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(114, 13)
        Me.Label13.TabIndex = 23
        Me.Label13.Text = "EMV Application Label"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(141, 362)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(69, 13)
        Me.Label14.TabIndex = 24
        Me.Label14.Text = "Merchant No"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(141, 334)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(81, 13)
        Me.Label15.TabIndex = 25
        Me.Label15.Text = "Exchange Rate"
        '
        'LblExchangeRate
        '
        Me.LblExchangeRate.AutoSize = True
        Me.LblExchangeRate.Location = New System.Drawing.Point(282, 334)
        Me.LblExchangeRate.Name = "LblExchangeRate"
        Me.LblExchangeRate.Size = New System.Drawing.Size(0, 13)
        Me.LblExchangeRate.TabIndex = 26
        '
        'lblMerchantNo
        '
        Me.lblMerchantNo.AutoSize = True
        Me.lblMerchantNo.Location = New System.Drawing.Point(282, 362)
        Me.lblMerchantNo.Name = "lblMerchantNo"
        Me.lblMerchantNo.Size = New System.Drawing.Size(0, 13)
        Me.lblMerchantNo.TabIndex = 27
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(141, 385)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(54, 13)
        Me.Label4.TabIndex = 28
        Me.Label4.Text = "Pan First6"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(141, 407)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(55, 13)
        Me.Label16.TabIndex = 29
        Me.Label16.Text = "Pan Last4"
        '
        'lblPanFirst6
        '
        Me.lblPanFirst6.AutoSize = True
        Me.lblPanFirst6.Location = New System.Drawing.Point(282, 385)
        Me.lblPanFirst6.Name = "lblPanFirst6"
        Me.lblPanFirst6.Size = New System.Drawing.Size(0, 13)
        Me.lblPanFirst6.TabIndex = 30
        '
        'lblPanLast4
        '
        Me.lblPanLast4.AutoSize = True
        Me.lblPanLast4.Location = New System.Drawing.Point(282, 407)
        Me.lblPanLast4.Name = "lblPanLast4"
        Me.lblPanLast4.Size = New System.Drawing.Size(0, 13)
        Me.lblPanLast4.TabIndex = 31
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(141, 429)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(83, 13)
        Me.Label17.TabIndex = 32
        Me.Label17.Text = "Response Code"
        '
        'lblResponseCode
        '
        Me.lblResponseCode.AutoSize = True
        Me.lblResponseCode.Location = New System.Drawing.Point(282, 429)
        Me.lblResponseCode.Name = "lblResponseCode"
        Me.lblResponseCode.Size = New System.Drawing.Size(0, 13)
        Me.lblResponseCode.TabIndex = 33
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(141, 451)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(77, 13)
        Me.Label18.TabIndex = 34
        Me.Label18.Text = "Scheme Name"
        '
        'lblSchemeName
        '
        Me.lblSchemeName.AutoSize = True
        Me.lblSchemeName.Location = New System.Drawing.Point(282, 451)
        Me.lblSchemeName.Name = "lblSchemeName"
        Me.lblSchemeName.Size = New System.Drawing.Size(0, 13)
        Me.lblSchemeName.TabIndex = 35
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(141, 474)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(59, 13)
        Me.Label19.TabIndex = 36
        Me.Label19.Text = "Terminal Id"
        '
        'lblTerminalId
        '
        Me.lblTerminalId.AutoSize = True
        Me.lblTerminalId.Location = New System.Drawing.Point(282, 474)
        Me.lblTerminalId.Name = "lblTerminalId"
        Me.lblTerminalId.Size = New System.Drawing.Size(0, 13)
        Me.lblTerminalId.TabIndex = 37
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(141, 497)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(38, 13)
        Me.Label20.TabIndex = 38
        Me.Label20.Text = "Token"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(141, 521)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(102, 13)
        Me.Label21.TabIndex = 39
        Me.Label21.Text = "Transaction Amount"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(141, 546)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(116, 13)
        Me.Label22.TabIndex = 40
        Me.Label22.Text = "Transaction Reference"
        '
        'lblToken
        '
        Me.lblToken.AutoSize = True
        Me.lblToken.Location = New System.Drawing.Point(282, 497)
        Me.lblToken.Name = "lblToken"
        Me.lblToken.Size = New System.Drawing.Size(0, 13)
        Me.lblToken.TabIndex = 41
        '
        'lblTransactionAmount
        '
        Me.lblTransactionAmount.AutoSize = True
        Me.lblTransactionAmount.Location = New System.Drawing.Point(282, 521)
        Me.lblTransactionAmount.Name = "lblTransactionAmount"
        Me.lblTransactionAmount.Size = New System.Drawing.Size(0, 13)
        Me.lblTransactionAmount.TabIndex = 42
        '
        'lblTransactionReference
        '
        Me.lblTransactionReference.AutoSize = True
        Me.lblTransactionReference.Location = New System.Drawing.Point(282, 546)
        Me.lblTransactionReference.Name = "lblTransactionReference"
        Me.lblTransactionReference.Size = New System.Drawing.Size(0, 13)
        Me.lblTransactionReference.TabIndex = 43
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(285, 591)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(121, 25)
        Me.cmdClose.TabIndex = 44
        Me.cmdClose.Text = "&Close"
        Me.cmdClose.UseVisualStyleBackColor = False
        '
        'TransactionLookup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(574, 628)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblTransactionReference)
        Me.Controls.Add(Me.lblTransactionAmount)
        Me.Controls.Add(Me.lblToken)
        Me.Controls.Add(Me.Label22)
        Me.Controls.Add(Me.Label21)
        Me.Controls.Add(Me.Label20)
        Me.Controls.Add(Me.lblTerminalId)
        Me.Controls.Add(Me.Label19)
        Me.Controls.Add(Me.lblSchemeName)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.lblResponseCode)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.lblPanLast4)
        Me.Controls.Add(Me.lblPanFirst6)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblMerchantNo)
        Me.Controls.Add(Me.LblExchangeRate)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.lblEmvApplicationLabel)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.lblEmvApplicationId)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.lblDisallowedFuelProducts)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.lblDccCurrencyCode)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.lblDccAmount)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.lblDataEntry)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lblCVVResult)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lblCustomerVerification)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lblCurrencyCode)
        Me.Controls.Add(Me.lblCashback)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblAvsResult)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblCardClass)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TransactionLookup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Transaction Lookup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblCardClass As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblAvsResult As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblCashback As System.Windows.Forms.Label
    Friend WithEvents lblCurrencyCode As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblCustomerVerification As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblCVVResult As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblDataEntry As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblDccAmount As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblDccCurrencyCode As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lblDisallowedFuelProducts As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents lblEmvApplicationId As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lblEmvApplicationLabel As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents LblExchangeRate As System.Windows.Forms.Label
    Friend WithEvents lblMerchantNo As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents lblPanFirst6 As System.Windows.Forms.Label
    Friend WithEvents lblPanLast4 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents lblResponseCode As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents lblSchemeName As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents lblTerminalId As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents lblToken As System.Windows.Forms.Label
    Friend WithEvents lblTransactionAmount As System.Windows.Forms.Label
    Friend WithEvents lblTransactionReference As System.Windows.Forms.Label
    Public WithEvents cmdClose As System.Windows.Forms.Button
End Class
