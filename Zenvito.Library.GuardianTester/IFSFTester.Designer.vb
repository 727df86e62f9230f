<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IFSFTester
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtCashBackAmount = New System.Windows.Forms.TextBox()
        Me.chkVoidRelatedTransactions = New System.Windows.Forms.CheckBox()
        Me.txtRRN = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtPosRef = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.chkCnp = New System.Windows.Forms.CheckBox()
        Me.cmdZReport = New System.Windows.Forms.Button()
        Me.cmdXReport = New System.Windows.Forms.Button()
        Me.cmdVoidTransaction = New System.Windows.Forms.Button()
        Me.txtTransReference = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtGuardianConfigId = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtTestCaseId = New System.Windows.Forms.TextBox()
        Me.lblTestCaseId = New System.Windows.Forms.Label()
        Me.cmdCalc = New System.Windows.Forms.Button()
        Me.cmdRemoveProduct = New System.Windows.Forms.Button()
        Me.cmdAddProduct = New System.Windows.Forms.Button()
        Me.lstFuel = New System.Windows.Forms.ListBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtExpiryDate = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtToken = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmdProcess = New System.Windows.Forms.Button()
        Me.txtAmount = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboTransType = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lstResults = New System.Windows.Forms.ListBox()
        Me.lblMessage4 = New System.Windows.Forms.Label()
        Me.lblMessage3 = New System.Windows.Forms.Label()
        Me.lblMessage2 = New System.Windows.Forms.Label()
        Me.lblMessage1 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.chkDisableReceiptDisplay = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkDisableReceiptDisplay)
        Me.GroupBox1.Controls.Add(Me.Label15)
        Me.GroupBox1.Controls.Add(Me.txtCashBackAmount)
        Me.GroupBox1.Controls.Add(Me.chkVoidRelatedTransactions)
        Me.GroupBox1.Controls.Add(Me.txtRRN)
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.txtPosRef)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.chkCnp)
        Me.GroupBox1.Controls.Add(Me.cmdZReport)
        Me.GroupBox1.Controls.Add(Me.cmdXReport)
        Me.GroupBox1.Controls.Add(Me.cmdVoidTransaction)
        Me.GroupBox1.Controls.Add(Me.txtTransReference)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.txtGuardianConfigId)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.txtTestCaseId)
        Me.GroupBox1.Controls.Add(Me.lblTestCaseId)
        Me.GroupBox1.Controls.Add(Me.cmdCalc)
        Me.GroupBox1.Controls.Add(Me.cmdRemoveProduct)
        Me.GroupBox1.Controls.Add(Me.cmdAddProduct)
        Me.GroupBox1.Controls.Add(Me.lstFuel)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.txtExpiryDate)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.txtToken)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.cmdProcess)
        Me.GroupBox1.Controls.Add(Me.txtAmount)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.cboTransType)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 2)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox1.Size = New System.Drawing.Size(937, 465)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.SystemColors.Control
        Me.Label15.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label15.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label15.Location = New System.Drawing.Point(16, 90)
        Me.Label15.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(148, 21)
        Me.Label15.TabIndex = 50
        Me.Label15.Text = "Cashback Amount"
        '
        'txtCashBackAmount
        '
        Me.txtCashBackAmount.AcceptsReturn = True
        Me.txtCashBackAmount.BackColor = System.Drawing.SystemColors.Window
        Me.txtCashBackAmount.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCashBackAmount.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCashBackAmount.Location = New System.Drawing.Point(184, 89)
        Me.txtCashBackAmount.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtCashBackAmount.MaxLength = 0
        Me.txtCashBackAmount.Name = "txtCashBackAmount"
        Me.txtCashBackAmount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCashBackAmount.Size = New System.Drawing.Size(220, 22)
        Me.txtCashBackAmount.TabIndex = 49
        '
        'chkVoidRelatedTransactions
        '
        Me.chkVoidRelatedTransactions.AutoSize = True
        Me.chkVoidRelatedTransactions.Location = New System.Drawing.Point(681, 236)
        Me.chkVoidRelatedTransactions.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkVoidRelatedTransactions.Name = "chkVoidRelatedTransactions"
        Me.chkVoidRelatedTransactions.Size = New System.Drawing.Size(211, 21)
        Me.chkVoidRelatedTransactions.TabIndex = 48
        Me.chkVoidRelatedTransactions.Text = "Void associated transactions"
        Me.chkVoidRelatedTransactions.UseVisualStyleBackColor = True
        '
        'txtRRN
        '
        Me.txtRRN.Location = New System.Drawing.Point(457, 236)
        Me.txtRRN.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtRRN.Name = "txtRRN"
        Me.txtRRN.Size = New System.Drawing.Size(185, 22)
        Me.txtRRN.TabIndex = 45
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(385, 241)
        Me.Label14.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(38, 17)
        Me.Label14.TabIndex = 44
        Me.Label14.Text = "RRN"
        '
        'txtPosRef
        '
        Me.txtPosRef.Location = New System.Drawing.Point(457, 197)
        Me.txtPosRef.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtPosRef.Name = "txtPosRef"
        Me.txtPosRef.Size = New System.Drawing.Size(236, 22)
        Me.txtPosRef.TabIndex = 43
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(385, 197)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(63, 17)
        Me.Label13.TabIndex = 42
        Me.Label13.Text = "POS Ref"
        '
        'chkCnp
        '
        Me.chkCnp.AutoSize = True
        Me.chkCnp.Location = New System.Drawing.Point(430, 59)
        Me.chkCnp.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.chkCnp.Name = "chkCnp"
        Me.chkCnp.Size = New System.Drawing.Size(166, 21)
        Me.chkCnp.TabIndex = 41
        Me.chkCnp.Text = "Customer not present"
        Me.chkCnp.UseVisualStyleBackColor = True
        '
        'cmdZReport
        '
        Me.cmdZReport.Location = New System.Drawing.Point(732, 134)
        Me.cmdZReport.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdZReport.Name = "cmdZReport"
        Me.cmdZReport.Size = New System.Drawing.Size(155, 30)
        Me.cmdZReport.TabIndex = 40
        Me.cmdZReport.Text = "Z-Report"
        Me.cmdZReport.UseVisualStyleBackColor = True
        '
        'cmdXReport
        '
        Me.cmdXReport.Location = New System.Drawing.Point(729, 94)
        Me.cmdXReport.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdXReport.Name = "cmdXReport"
        Me.cmdXReport.Size = New System.Drawing.Size(163, 30)
        Me.cmdXReport.TabIndex = 39
        Me.cmdXReport.Text = "X-Report"
        Me.cmdXReport.UseVisualStyleBackColor = True
        '
        'cmdVoidTransaction
        '
        Me.cmdVoidTransaction.Location = New System.Drawing.Point(729, 62)
        Me.cmdVoidTransaction.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdVoidTransaction.Name = "cmdVoidTransaction"
        Me.cmdVoidTransaction.Size = New System.Drawing.Size(160, 26)
        Me.cmdVoidTransaction.TabIndex = 38
        Me.cmdVoidTransaction.Text = "Void Transaction"
        Me.cmdVoidTransaction.UseVisualStyleBackColor = True
        '
        'txtTransReference
        '
        Me.txtTransReference.Location = New System.Drawing.Point(185, 238)
        Me.txtTransReference.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtTransReference.Name = "txtTransReference"
        Me.txtTransReference.Size = New System.Drawing.Size(128, 22)
        Me.txtTransReference.TabIndex = 37
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(17, 243)
        Me.Label12.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(153, 17)
        Me.Label12.TabIndex = 36
        Me.Label12.Text = "Transaction Reference"
        '
        'txtGuardianConfigId
        '
        Me.txtGuardianConfigId.AcceptsReturn = True
        Me.txtGuardianConfigId.BackColor = System.Drawing.SystemColors.Window
        Me.txtGuardianConfigId.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtGuardianConfigId.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtGuardianConfigId.Location = New System.Drawing.Point(185, 198)
        Me.txtGuardianConfigId.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtGuardianConfigId.MaxLength = 64
        Me.txtGuardianConfigId.Name = "txtGuardianConfigId"
        Me.txtGuardianConfigId.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtGuardianConfigId.Size = New System.Drawing.Size(185, 22)
        Me.txtGuardianConfigId.TabIndex = 35
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.SystemColors.Control
        Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label11.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label11.Location = New System.Drawing.Point(17, 200)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.Size = New System.Drawing.Size(148, 21)
        Me.Label11.TabIndex = 34
        Me.Label11.Text = "GuardianConfig Id"
        '
        'txtTestCaseId
        '
        Me.txtTestCaseId.AcceptsReturn = True
        Me.txtTestCaseId.BackColor = System.Drawing.SystemColors.Window
        Me.txtTestCaseId.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTestCaseId.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTestCaseId.Location = New System.Drawing.Point(184, 159)
        Me.txtTestCaseId.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtTestCaseId.MaxLength = 64
        Me.txtTestCaseId.Name = "txtTestCaseId"
        Me.txtTestCaseId.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTestCaseId.Size = New System.Drawing.Size(509, 22)
        Me.txtTestCaseId.TabIndex = 33
        '
        'lblTestCaseId
        '
        Me.lblTestCaseId.BackColor = System.Drawing.SystemColors.Control
        Me.lblTestCaseId.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTestCaseId.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTestCaseId.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTestCaseId.Location = New System.Drawing.Point(12, 162)
        Me.lblTestCaseId.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTestCaseId.Name = "lblTestCaseId"
        Me.lblTestCaseId.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTestCaseId.Size = New System.Drawing.Size(148, 21)
        Me.lblTestCaseId.TabIndex = 32
        Me.lblTestCaseId.Text = "TestCase Id"
        '
        'cmdCalc
        '
        Me.cmdCalc.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCalc.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCalc.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCalc.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCalc.Location = New System.Drawing.Point(456, 416)
        Me.cmdCalc.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdCalc.Name = "cmdCalc"
        Me.cmdCalc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCalc.Size = New System.Drawing.Size(236, 30)
        Me.cmdCalc.TabIndex = 31
        Me.cmdCalc.Text = "Calculate from Fuel Products"
        Me.cmdCalc.UseVisualStyleBackColor = False
        '
        'cmdRemoveProduct
        '
        Me.cmdRemoveProduct.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemoveProduct.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemoveProduct.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemoveProduct.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemoveProduct.Location = New System.Drawing.Point(456, 378)
        Me.cmdRemoveProduct.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdRemoveProduct.Name = "cmdRemoveProduct"
        Me.cmdRemoveProduct.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemoveProduct.Size = New System.Drawing.Size(131, 30)
        Me.cmdRemoveProduct.TabIndex = 29
        Me.cmdRemoveProduct.Text = "Remove Product"
        Me.cmdRemoveProduct.UseVisualStyleBackColor = False
        '
        'cmdAddProduct
        '
        Me.cmdAddProduct.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddProduct.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddProduct.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddProduct.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddProduct.Location = New System.Drawing.Point(456, 340)
        Me.cmdAddProduct.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdAddProduct.Name = "cmdAddProduct"
        Me.cmdAddProduct.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddProduct.Size = New System.Drawing.Size(131, 30)
        Me.cmdAddProduct.TabIndex = 28
        Me.cmdAddProduct.Text = "Add Product"
        Me.cmdAddProduct.UseVisualStyleBackColor = False
        '
        'lstFuel
        '
        Me.lstFuel.BackColor = System.Drawing.SystemColors.Window
        Me.lstFuel.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstFuel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstFuel.ItemHeight = 16
        Me.lstFuel.Location = New System.Drawing.Point(16, 345)
        Me.lstFuel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.lstFuel.Name = "lstFuel"
        Me.lstFuel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstFuel.Size = New System.Drawing.Size(395, 100)
        Me.lstFuel.TabIndex = 27
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(16, 321)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(343, 21)
        Me.Label10.TabIndex = 30
        Me.Label10.Text = "Fuel Transaction Products"
        '
        'txtExpiryDate
        '
        Me.txtExpiryDate.AcceptsReturn = True
        Me.txtExpiryDate.BackColor = System.Drawing.SystemColors.Window
        Me.txtExpiryDate.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtExpiryDate.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtExpiryDate.Location = New System.Drawing.Point(593, 87)
        Me.txtExpiryDate.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtExpiryDate.MaxLength = 0
        Me.txtExpiryDate.Name = "txtExpiryDate"
        Me.txtExpiryDate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtExpiryDate.Size = New System.Drawing.Size(99, 22)
        Me.txtExpiryDate.TabIndex = 26
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(425, 90)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(119, 21)
        Me.Label9.TabIndex = 25
        Me.Label9.Text = "Expiry Date"
        '
        'txtToken
        '
        Me.txtToken.AcceptsReturn = True
        Me.txtToken.BackColor = System.Drawing.SystemColors.Window
        Me.txtToken.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtToken.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtToken.Location = New System.Drawing.Point(184, 121)
        Me.txtToken.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtToken.MaxLength = 0
        Me.txtToken.Name = "txtToken"
        Me.txtToken.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtToken.Size = New System.Drawing.Size(401, 22)
        Me.txtToken.TabIndex = 24
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(16, 123)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(148, 21)
        Me.Label8.TabIndex = 23
        Me.Label8.Text = "Token"
        '
        'cmdProcess
        '
        Me.cmdProcess.BackColor = System.Drawing.SystemColors.Control
        Me.cmdProcess.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdProcess.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdProcess.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdProcess.Location = New System.Drawing.Point(729, 23)
        Me.cmdProcess.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdProcess.Name = "cmdProcess"
        Me.cmdProcess.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdProcess.Size = New System.Drawing.Size(163, 30)
        Me.cmdProcess.TabIndex = 22
        Me.cmdProcess.Text = "&Process Transaction"
        Me.cmdProcess.UseVisualStyleBackColor = False
        '
        'txtAmount
        '
        Me.txtAmount.AcceptsReturn = True
        Me.txtAmount.BackColor = System.Drawing.SystemColors.Window
        Me.txtAmount.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtAmount.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtAmount.Location = New System.Drawing.Point(184, 57)
        Me.txtAmount.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtAmount.MaxLength = 0
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtAmount.Size = New System.Drawing.Size(220, 22)
        Me.txtAmount.TabIndex = 21
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(16, 57)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(148, 21)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Transaction Amount"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(16, 23)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(148, 21)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Transaction Type"
        '
        'cboTransType
        '
        Me.cboTransType.BackColor = System.Drawing.SystemColors.Window
        Me.cboTransType.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboTransType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTransType.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTransType.Location = New System.Drawing.Point(184, 23)
        Me.cboTransType.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cboTransType.Name = "cboTransType"
        Me.cboTransType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboTransType.Size = New System.Drawing.Size(401, 24)
        Me.cboTransType.TabIndex = 1
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.lstResults)
        Me.GroupBox2.Controls.Add(Me.lblMessage4)
        Me.GroupBox2.Controls.Add(Me.lblMessage3)
        Me.GroupBox2.Controls.Add(Me.lblMessage2)
        Me.GroupBox2.Controls.Add(Me.lblMessage1)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Location = New System.Drawing.Point(13, 475)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox2.Size = New System.Drawing.Size(940, 357)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(15, 159)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(148, 21)
        Me.Label7.TabIndex = 45
        Me.Label7.Text = "Results"
        '
        'lstResults
        '
        Me.lstResults.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstResults.FormattingEnabled = True
        Me.lstResults.ItemHeight = 19
        Me.lstResults.Location = New System.Drawing.Point(184, 159)
        Me.lstResults.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.Size = New System.Drawing.Size(555, 156)
        Me.lstResults.TabIndex = 44
        '
        'lblMessage4
        '
        Me.lblMessage4.BackColor = System.Drawing.SystemColors.Control
        Me.lblMessage4.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMessage4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMessage4.Location = New System.Drawing.Point(180, 118)
        Me.lblMessage4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMessage4.Name = "lblMessage4"
        Me.lblMessage4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMessage4.Size = New System.Drawing.Size(528, 21)
        Me.lblMessage4.TabIndex = 43
        Me.lblMessage4.Text = "d"
        '
        'lblMessage3
        '
        Me.lblMessage3.BackColor = System.Drawing.SystemColors.Control
        Me.lblMessage3.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMessage3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMessage3.Location = New System.Drawing.Point(180, 86)
        Me.lblMessage3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMessage3.Name = "lblMessage3"
        Me.lblMessage3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMessage3.Size = New System.Drawing.Size(528, 21)
        Me.lblMessage3.TabIndex = 42
        Me.lblMessage3.Text = "c"
        '
        'lblMessage2
        '
        Me.lblMessage2.BackColor = System.Drawing.SystemColors.Control
        Me.lblMessage2.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMessage2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMessage2.Location = New System.Drawing.Point(180, 54)
        Me.lblMessage2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMessage2.Name = "lblMessage2"
        Me.lblMessage2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMessage2.Size = New System.Drawing.Size(528, 21)
        Me.lblMessage2.TabIndex = 41
        Me.lblMessage2.Text = "b"
        '
        'lblMessage1
        '
        Me.lblMessage1.BackColor = System.Drawing.SystemColors.Control
        Me.lblMessage1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMessage1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMessage1.Location = New System.Drawing.Point(180, 22)
        Me.lblMessage1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMessage1.Name = "lblMessage1"
        Me.lblMessage1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMessage1.Size = New System.Drawing.Size(528, 21)
        Me.lblMessage1.TabIndex = 40
        Me.lblMessage1.Text = "a"
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(15, 128)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(148, 21)
        Me.Label6.TabIndex = 39
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(15, 96)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(148, 21)
        Me.Label5.TabIndex = 37
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(15, 64)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(148, 21)
        Me.Label4.TabIndex = 35
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(15, 22)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(148, 21)
        Me.Label3.TabIndex = 33
        Me.Label3.Text = "Message"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmdCancel)
        Me.GroupBox3.Location = New System.Drawing.Point(16, 852)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox3.Size = New System.Drawing.Size(836, 62)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(688, 23)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(140, 30)
        Me.cmdCancel.TabIndex = 26
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'chkDisableReceiptDisplay
        '
        Me.chkDisableReceiptDisplay.AutoSize = True
        Me.chkDisableReceiptDisplay.Location = New System.Drawing.Point(30, 280)
        Me.chkDisableReceiptDisplay.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkDisableReceiptDisplay.Name = "chkDisableReceiptDisplay"
        Me.chkDisableReceiptDisplay.Size = New System.Drawing.Size(179, 21)
        Me.chkDisableReceiptDisplay.TabIndex = 51
        Me.chkDisableReceiptDisplay.Text = "Disable Receipt Display"
        Me.chkDisableReceiptDisplay.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkDisableReceiptDisplay.UseVisualStyleBackColor = True
        '
        'IFSFTester
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(973, 847)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "IFSFTester"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IFSF Tester"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Public WithEvents cboTransType As System.Windows.Forms.ComboBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents txtAmount As System.Windows.Forms.TextBox
    Public WithEvents cmdProcess As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents lblMessage1 As System.Windows.Forms.Label
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents lblMessage4 As System.Windows.Forms.Label
    Public WithEvents lblMessage3 As System.Windows.Forms.Label
    Public WithEvents lblMessage2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents lstResults As System.Windows.Forms.ListBox
    Public WithEvents txtToken As System.Windows.Forms.TextBox
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents txtExpiryDate As System.Windows.Forms.TextBox
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents cmdRemoveProduct As System.Windows.Forms.Button
    Public WithEvents cmdAddProduct As System.Windows.Forms.Button
    Public WithEvents lstFuel As System.Windows.Forms.ListBox
    Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents cmdCalc As System.Windows.Forms.Button
    Public WithEvents txtTestCaseId As System.Windows.Forms.TextBox
    Public WithEvents lblTestCaseId As System.Windows.Forms.Label
    Public WithEvents txtGuardianConfigId As System.Windows.Forms.TextBox
    Public WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cmdVoidTransaction As System.Windows.Forms.Button
    Friend WithEvents txtTransReference As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cmdZReport As System.Windows.Forms.Button
    Friend WithEvents cmdXReport As System.Windows.Forms.Button
    Friend WithEvents chkCnp As System.Windows.Forms.CheckBox
    Friend WithEvents txtPosRef As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtRRN As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents chkVoidRelatedTransactions As System.Windows.Forms.CheckBox
    Public WithEvents txtCashBackAmount As System.Windows.Forms.TextBox
    Public WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents chkDisableReceiptDisplay As System.Windows.Forms.CheckBox
End Class
