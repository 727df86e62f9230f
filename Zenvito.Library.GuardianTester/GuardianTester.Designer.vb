<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class GuardianTester
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
		End If
		MyBase.Dispose(Disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents tmrReceipt As System.Windows.Forms.Timer
    Public WithEvents cmdClose As System.Windows.Forms.Button
    Public WithEvents cmdProcessNonGui As System.Windows.Forms.Button
    Public WithEvents txtCashback As System.Windows.Forms.TextBox
    Public WithEvents txtGratuity As System.Windows.Forms.TextBox
    Public WithEvents txtRefText As System.Windows.Forms.TextBox
    Public WithEvents cmdRunTask As System.Windows.Forms.Button
    Public WithEvents cboTransMode As System.Windows.Forms.ComboBox
    Public WithEvents txtExpiryDate As System.Windows.Forms.TextBox
    Public WithEvents txtToken As System.Windows.Forms.TextBox
    Public WithEvents cmdVoidTransaction As System.Windows.Forms.Button
    Public WithEvents cmdCalc As System.Windows.Forms.Button
    Public WithEvents chkCardEnquiry As System.Windows.Forms.CheckBox
    Public WithEvents chkReaderStatus As System.Windows.Forms.CheckBox
    Public WithEvents cmdAddConfig As System.Windows.Forms.Button
    Public WithEvents cmdXReport As System.Windows.Forms.Button
    Public WithEvents cmdZReport As System.Windows.Forms.Button
    Public WithEvents cmdDuplicate As System.Windows.Forms.Button
    Public WithEvents lstResults As System.Windows.Forms.ListBox
    Public WithEvents cmdRemoveProduct As System.Windows.Forms.Button
    Public WithEvents cmdAddProduct As System.Windows.Forms.Button
    Public WithEvents lstFuel As System.Windows.Forms.ListBox
    Public WithEvents cmdPayByCard As System.Windows.Forms.Button
    Public WithEvents cboTransType As System.Windows.Forms.ComboBox
    Public WithEvents txtAmount As System.Windows.Forms.TextBox
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents txtTokenExpiry As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Friend WithEvents lstReceipts As System.Windows.Forms.ListView
    Public WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents cmdCustomerValidation As System.Windows.Forms.Button
    Friend WithEvents cmdBarcodeTester As System.Windows.Forms.Button
    Friend WithEvents cmdBalanceEnquiry As System.Windows.Forms.Button
    Public WithEvents cmdIFSFTester As System.Windows.Forms.Button
    Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents BtnOpiTester As System.Windows.Forms.Button
    Public WithEvents txtRRN As System.Windows.Forms.TextBox
    Public WithEvents Label11 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GuardianTester))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tmrReceipt = New System.Windows.Forms.Timer(Me.components)
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.txtRRN = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.BtnOpiTester = New System.Windows.Forms.Button()
        Me.cmdIFSFTester = New System.Windows.Forms.Button()
        Me.cmdBalanceEnquiry = New System.Windows.Forms.Button()
        Me.cmdBarcodeTester = New System.Windows.Forms.Button()
        Me.cmdCustomerValidation = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lstReceipts = New System.Windows.Forms.ListView()
        Me.cmdProcessNonGui = New System.Windows.Forms.Button()
        Me.txtCashback = New System.Windows.Forms.TextBox()
        Me.txtGratuity = New System.Windows.Forms.TextBox()
        Me.txtRefText = New System.Windows.Forms.TextBox()
        Me.cmdRunTask = New System.Windows.Forms.Button()
        Me.cboTransMode = New System.Windows.Forms.ComboBox()
        Me.txtExpiryDate = New System.Windows.Forms.TextBox()
        Me.txtToken = New System.Windows.Forms.TextBox()
        Me.cmdVoidTransaction = New System.Windows.Forms.Button()
        Me.cmdCalc = New System.Windows.Forms.Button()
        Me.chkCardEnquiry = New System.Windows.Forms.CheckBox()
        Me.chkReaderStatus = New System.Windows.Forms.CheckBox()
        Me.cmdAddConfig = New System.Windows.Forms.Button()
        Me.cmdXReport = New System.Windows.Forms.Button()
        Me.cmdZReport = New System.Windows.Forms.Button()
        Me.cmdDuplicate = New System.Windows.Forms.Button()
        Me.lstResults = New System.Windows.Forms.ListBox()
        Me.cmdRemoveProduct = New System.Windows.Forms.Button()
        Me.cmdAddProduct = New System.Windows.Forms.Button()
        Me.lstFuel = New System.Windows.Forms.ListBox()
        Me.cmdPayByCard = New System.Windows.Forms.Button()
        Me.cboTransType = New System.Windows.Forms.ComboBox()
        Me.txtAmount = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtTokenExpiry = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tmrReceipt
        '
        Me.tmrReceipt.Interval = 250
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(520, 756)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(121, 25)
        Me.cmdClose.TabIndex = 16
        Me.cmdClose.Text = "&Close"
        Me.cmdClose.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.txtRRN)
        Me.Frame1.Controls.Add(Me.Label11)
        Me.Frame1.Controls.Add(Me.Label10)
        Me.Frame1.Controls.Add(Me.BtnOpiTester)
        Me.Frame1.Controls.Add(Me.cmdIFSFTester)
        Me.Frame1.Controls.Add(Me.cmdBalanceEnquiry)
        Me.Frame1.Controls.Add(Me.cmdBarcodeTester)
        Me.Frame1.Controls.Add(Me.cmdCustomerValidation)
        Me.Frame1.Controls.Add(Me.Button1)
        Me.Frame1.Controls.Add(Me.lstReceipts)
        Me.Frame1.Controls.Add(Me.cmdProcessNonGui)
        Me.Frame1.Controls.Add(Me.txtCashback)
        Me.Frame1.Controls.Add(Me.txtGratuity)
        Me.Frame1.Controls.Add(Me.txtRefText)
        Me.Frame1.Controls.Add(Me.cmdRunTask)
        Me.Frame1.Controls.Add(Me.cboTransMode)
        Me.Frame1.Controls.Add(Me.txtExpiryDate)
        Me.Frame1.Controls.Add(Me.txtToken)
        Me.Frame1.Controls.Add(Me.cmdVoidTransaction)
        Me.Frame1.Controls.Add(Me.cmdCalc)
        Me.Frame1.Controls.Add(Me.chkCardEnquiry)
        Me.Frame1.Controls.Add(Me.chkReaderStatus)
        Me.Frame1.Controls.Add(Me.cmdAddConfig)
        Me.Frame1.Controls.Add(Me.cmdXReport)
        Me.Frame1.Controls.Add(Me.cmdZReport)
        Me.Frame1.Controls.Add(Me.cmdDuplicate)
        Me.Frame1.Controls.Add(Me.lstResults)
        Me.Frame1.Controls.Add(Me.cmdRemoveProduct)
        Me.Frame1.Controls.Add(Me.cmdAddProduct)
        Me.Frame1.Controls.Add(Me.lstFuel)
        Me.Frame1.Controls.Add(Me.cmdPayByCard)
        Me.Frame1.Controls.Add(Me.cboTransType)
        Me.Frame1.Controls.Add(Me.txtAmount)
        Me.Frame1.Controls.Add(Me.Label9)
        Me.Frame1.Controls.Add(Me.Label8)
        Me.Frame1.Controls.Add(Me.Label7)
        Me.Frame1.Controls.Add(Me.Label6)
        Me.Frame1.Controls.Add(Me.txtTokenExpiry)
        Me.Frame1.Controls.Add(Me.Label3)
        Me.Frame1.Controls.Add(Me.Label5)
        Me.Frame1.Controls.Add(Me.Label4)
        Me.Frame1.Controls.Add(Me.Label1)
        Me.Frame1.Controls.Add(Me.Label2)
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 0)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(633, 740)
        Me.Frame1.TabIndex = 17
        Me.Frame1.TabStop = False
        '
        'txtRRN
        '
        Me.txtRRN.AcceptsReturn = True
        Me.txtRRN.BackColor = System.Drawing.SystemColors.Window
        Me.txtRRN.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtRRN.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRRN.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtRRN.Location = New System.Drawing.Point(16, 370)
        Me.txtRRN.MaxLength = 0
        Me.txtRRN.Name = "txtRRN"
        Me.txtRRN.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtRRN.Size = New System.Drawing.Size(269, 20)
        Me.txtRRN.TabIndex = 49
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.SystemColors.Control
        Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label11.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label11.Location = New System.Drawing.Point(16, 354)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.Size = New System.Drawing.Size(201, 17)
        Me.Label11.TabIndex = 48
        Me.Label11.Text = "RRN"
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(16, 582)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(161, 17)
        Me.Label10.TabIndex = 47
        Me.Label10.Text = "Receipts"
        '
        'BtnOpiTester
        '
        Me.BtnOpiTester.BackColor = System.Drawing.SystemColors.Control
        Me.BtnOpiTester.Cursor = System.Windows.Forms.Cursors.Default
        Me.BtnOpiTester.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnOpiTester.ForeColor = System.Drawing.SystemColors.ControlText
        Me.BtnOpiTester.Location = New System.Drawing.Point(459, 549)
        Me.BtnOpiTester.Name = "BtnOpiTester"
        Me.BtnOpiTester.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.BtnOpiTester.Size = New System.Drawing.Size(158, 25)
        Me.BtnOpiTester.TabIndex = 46
        Me.BtnOpiTester.Text = "OPI Tester"
        Me.BtnOpiTester.UseVisualStyleBackColor = False
        '
        'cmdIFSFTester
        '
        Me.cmdIFSFTester.BackColor = System.Drawing.SystemColors.Control
        Me.cmdIFSFTester.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdIFSFTester.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdIFSFTester.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdIFSFTester.Location = New System.Drawing.Point(459, 518)
        Me.cmdIFSFTester.Name = "cmdIFSFTester"
        Me.cmdIFSFTester.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdIFSFTester.Size = New System.Drawing.Size(158, 25)
        Me.cmdIFSFTester.TabIndex = 45
        Me.cmdIFSFTester.Text = "IFSF Tester"
        Me.cmdIFSFTester.UseVisualStyleBackColor = False
        '
        'cmdBalanceEnquiry
        '
        Me.cmdBalanceEnquiry.Location = New System.Drawing.Point(459, 487)
        Me.cmdBalanceEnquiry.Name = "cmdBalanceEnquiry"
        Me.cmdBalanceEnquiry.Size = New System.Drawing.Size(158, 25)
        Me.cmdBalanceEnquiry.TabIndex = 44
        Me.cmdBalanceEnquiry.Text = "Balance Enquiry"
        Me.cmdBalanceEnquiry.UseVisualStyleBackColor = True
        '
        'cmdBarcodeTester
        '
        Me.cmdBarcodeTester.Location = New System.Drawing.Point(459, 458)
        Me.cmdBarcodeTester.Name = "cmdBarcodeTester"
        Me.cmdBarcodeTester.Size = New System.Drawing.Size(158, 23)
        Me.cmdBarcodeTester.TabIndex = 43
        Me.cmdBarcodeTester.Text = "Barcode Tester"
        Me.cmdBarcodeTester.UseVisualStyleBackColor = True
        '
        'cmdCustomerValidation
        '
        Me.cmdCustomerValidation.Location = New System.Drawing.Point(459, 430)
        Me.cmdCustomerValidation.Name = "cmdCustomerValidation"
        Me.cmdCustomerValidation.Size = New System.Drawing.Size(158, 22)
        Me.cmdCustomerValidation.TabIndex = 42
        Me.cmdCustomerValidation.Text = "Customer Validation"
        Me.cmdCustomerValidation.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.Control
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Button1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Button1.Location = New System.Drawing.Point(459, 368)
        Me.Button1.Name = "Button1"
        Me.Button1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Button1.Size = New System.Drawing.Size(158, 25)
        Me.Button1.TabIndex = 41
        Me.Button1.Text = "Taxfree Tester"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'lstReceipts
        '
        Me.lstReceipts.HideSelection = False
        Me.lstReceipts.Location = New System.Drawing.Point(19, 602)
        Me.lstReceipts.Name = "lstReceipts"
        Me.lstReceipts.Size = New System.Drawing.Size(598, 116)
        Me.lstReceipts.TabIndex = 40
        Me.lstReceipts.UseCompatibleStateImageBehavior = False
        '
        'cmdProcessNonGui
        '
        Me.cmdProcessNonGui.BackColor = System.Drawing.SystemColors.Control
        Me.cmdProcessNonGui.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdProcessNonGui.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdProcessNonGui.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdProcessNonGui.Location = New System.Drawing.Point(459, 399)
        Me.cmdProcessNonGui.Name = "cmdProcessNonGui"
        Me.cmdProcessNonGui.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdProcessNonGui.Size = New System.Drawing.Size(158, 25)
        Me.cmdProcessNonGui.TabIndex = 34
        Me.cmdProcessNonGui.Text = "Self Service Tester"
        Me.cmdProcessNonGui.UseVisualStyleBackColor = False
        '
        'txtCashback
        '
        Me.txtCashback.AcceptsReturn = True
        Me.txtCashback.BackColor = System.Drawing.SystemColors.Window
        Me.txtCashback.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCashback.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCashback.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCashback.Location = New System.Drawing.Point(120, 208)
        Me.txtCashback.MaxLength = 0
        Me.txtCashback.Name = "txtCashback"
        Me.txtCashback.ReadOnly = True
        Me.txtCashback.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCashback.Size = New System.Drawing.Size(97, 20)
        Me.txtCashback.TabIndex = 6
        '
        'txtGratuity
        '
        Me.txtGratuity.AcceptsReturn = True
        Me.txtGratuity.AcceptsTab = True
        Me.txtGratuity.BackColor = System.Drawing.SystemColors.Window
        Me.txtGratuity.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtGratuity.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGratuity.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtGratuity.Location = New System.Drawing.Point(120, 184)
        Me.txtGratuity.MaxLength = 0
        Me.txtGratuity.Name = "txtGratuity"
        Me.txtGratuity.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtGratuity.Size = New System.Drawing.Size(97, 20)
        Me.txtGratuity.TabIndex = 5
        '
        'txtRefText
        '
        Me.txtRefText.AcceptsReturn = True
        Me.txtRefText.BackColor = System.Drawing.SystemColors.Window
        Me.txtRefText.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtRefText.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRefText.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtRefText.Location = New System.Drawing.Point(16, 328)
        Me.txtRefText.MaxLength = 0
        Me.txtRefText.Name = "txtRefText"
        Me.txtRefText.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtRefText.Size = New System.Drawing.Size(393, 20)
        Me.txtRefText.TabIndex = 31
        '
        'cmdRunTask
        '
        Me.cmdRunTask.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRunTask.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRunTask.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRunTask.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRunTask.Location = New System.Drawing.Point(456, 184)
        Me.cmdRunTask.Name = "cmdRunTask"
        Me.cmdRunTask.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRunTask.Size = New System.Drawing.Size(161, 25)
        Me.cmdRunTask.TabIndex = 29
        Me.cmdRunTask.Text = "Run Task"
        Me.cmdRunTask.UseVisualStyleBackColor = False
        '
        'cboTransMode
        '
        Me.cboTransMode.BackColor = System.Drawing.SystemColors.Window
        Me.cboTransMode.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboTransMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTransMode.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboTransMode.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTransMode.Location = New System.Drawing.Point(96, 287)
        Me.cboTransMode.Name = "cboTransMode"
        Me.cboTransMode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboTransMode.Size = New System.Drawing.Size(217, 22)
        Me.cboTransMode.TabIndex = 28
        '
        'txtExpiryDate
        '
        Me.txtExpiryDate.AcceptsReturn = True
        Me.txtExpiryDate.BackColor = System.Drawing.SystemColors.Window
        Me.txtExpiryDate.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtExpiryDate.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtExpiryDate.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtExpiryDate.Location = New System.Drawing.Point(16, 287)
        Me.txtExpiryDate.MaxLength = 0
        Me.txtExpiryDate.Name = "txtExpiryDate"
        Me.txtExpiryDate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtExpiryDate.Size = New System.Drawing.Size(73, 20)
        Me.txtExpiryDate.TabIndex = 26
        '
        'txtToken
        '
        Me.txtToken.AcceptsReturn = True
        Me.txtToken.BackColor = System.Drawing.SystemColors.Window
        Me.txtToken.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtToken.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtToken.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtToken.Location = New System.Drawing.Point(19, 248)
        Me.txtToken.MaxLength = 0
        Me.txtToken.Name = "txtToken"
        Me.txtToken.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtToken.Size = New System.Drawing.Size(294, 20)
        Me.txtToken.TabIndex = 24
        '
        'cmdVoidTransaction
        '
        Me.cmdVoidTransaction.BackColor = System.Drawing.SystemColors.Control
        Me.cmdVoidTransaction.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdVoidTransaction.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVoidTransaction.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdVoidTransaction.Location = New System.Drawing.Point(456, 56)
        Me.cmdVoidTransaction.Name = "cmdVoidTransaction"
        Me.cmdVoidTransaction.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdVoidTransaction.Size = New System.Drawing.Size(161, 25)
        Me.cmdVoidTransaction.TabIndex = 9
        Me.cmdVoidTransaction.Text = "&Void Transaction"
        Me.cmdVoidTransaction.UseVisualStyleBackColor = False
        '
        'cmdCalc
        '
        Me.cmdCalc.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCalc.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCalc.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCalc.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCalc.Location = New System.Drawing.Point(240, 208)
        Me.cmdCalc.Name = "cmdCalc"
        Me.cmdCalc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCalc.Size = New System.Drawing.Size(177, 25)
        Me.cmdCalc.TabIndex = 7
        Me.cmdCalc.Text = "Calculate from Fuel Products"
        Me.cmdCalc.UseVisualStyleBackColor = False
        '
        'chkCardEnquiry
        '
        Me.chkCardEnquiry.BackColor = System.Drawing.SystemColors.Control
        Me.chkCardEnquiry.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkCardEnquiry.Enabled = False
        Me.chkCardEnquiry.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkCardEnquiry.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkCardEnquiry.Location = New System.Drawing.Point(456, 287)
        Me.chkCardEnquiry.Name = "chkCardEnquiry"
        Me.chkCardEnquiry.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkCardEnquiry.Size = New System.Drawing.Size(129, 17)
        Me.chkCardEnquiry.TabIndex = 15
        Me.chkCardEnquiry.Text = "Card Enquiry"
        Me.chkCardEnquiry.UseVisualStyleBackColor = False
        '
        'chkReaderStatus
        '
        Me.chkReaderStatus.BackColor = System.Drawing.SystemColors.Control
        Me.chkReaderStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkReaderStatus.Enabled = False
        Me.chkReaderStatus.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkReaderStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkReaderStatus.Location = New System.Drawing.Point(456, 271)
        Me.chkReaderStatus.Name = "chkReaderStatus"
        Me.chkReaderStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkReaderStatus.Size = New System.Drawing.Size(121, 17)
        Me.chkReaderStatus.TabIndex = 14
        Me.chkReaderStatus.Text = "Card Reader Status"
        Me.chkReaderStatus.UseVisualStyleBackColor = False
        '
        'cmdAddConfig
        '
        Me.cmdAddConfig.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddConfig.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddConfig.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddConfig.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddConfig.Location = New System.Drawing.Point(456, 216)
        Me.cmdAddConfig.Name = "cmdAddConfig"
        Me.cmdAddConfig.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddConfig.Size = New System.Drawing.Size(161, 25)
        Me.cmdAddConfig.TabIndex = 13
        Me.cmdAddConfig.Text = "&Add-in Configuration"
        Me.cmdAddConfig.UseVisualStyleBackColor = False
        '
        'cmdXReport
        '
        Me.cmdXReport.BackColor = System.Drawing.SystemColors.Control
        Me.cmdXReport.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdXReport.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdXReport.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdXReport.Location = New System.Drawing.Point(456, 120)
        Me.cmdXReport.Name = "cmdXReport"
        Me.cmdXReport.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdXReport.Size = New System.Drawing.Size(161, 25)
        Me.cmdXReport.TabIndex = 11
        Me.cmdXReport.Text = "&X-Report"
        Me.cmdXReport.UseVisualStyleBackColor = False
        '
        'cmdZReport
        '
        Me.cmdZReport.BackColor = System.Drawing.SystemColors.Control
        Me.cmdZReport.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdZReport.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdZReport.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdZReport.Location = New System.Drawing.Point(456, 152)
        Me.cmdZReport.Name = "cmdZReport"
        Me.cmdZReport.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdZReport.Size = New System.Drawing.Size(161, 25)
        Me.cmdZReport.TabIndex = 12
        Me.cmdZReport.Text = "&Z-Report"
        Me.cmdZReport.UseVisualStyleBackColor = False
        '
        'cmdDuplicate
        '
        Me.cmdDuplicate.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDuplicate.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDuplicate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDuplicate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDuplicate.Location = New System.Drawing.Point(456, 88)
        Me.cmdDuplicate.Name = "cmdDuplicate"
        Me.cmdDuplicate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDuplicate.Size = New System.Drawing.Size(161, 25)
        Me.cmdDuplicate.TabIndex = 10
        Me.cmdDuplicate.Text = "&Duplicate Receipt"
        Me.cmdDuplicate.UseVisualStyleBackColor = False
        '
        'lstResults
        '
        Me.lstResults.BackColor = System.Drawing.SystemColors.Window
        Me.lstResults.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstResults.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstResults.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstResults.ItemHeight = 15
        Me.lstResults.Location = New System.Drawing.Point(16, 430)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstResults.Size = New System.Drawing.Size(417, 124)
        Me.lstResults.TabIndex = 22
        '
        'cmdRemoveProduct
        '
        Me.cmdRemoveProduct.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemoveProduct.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemoveProduct.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemoveProduct.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemoveProduct.Location = New System.Drawing.Point(319, 127)
        Me.cmdRemoveProduct.Name = "cmdRemoveProduct"
        Me.cmdRemoveProduct.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemoveProduct.Size = New System.Drawing.Size(97, 25)
        Me.cmdRemoveProduct.TabIndex = 3
        Me.cmdRemoveProduct.Text = "Remove Product"
        Me.cmdRemoveProduct.UseVisualStyleBackColor = False
        '
        'cmdAddProduct
        '
        Me.cmdAddProduct.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddProduct.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddProduct.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddProduct.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddProduct.Location = New System.Drawing.Point(320, 96)
        Me.cmdAddProduct.Name = "cmdAddProduct"
        Me.cmdAddProduct.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddProduct.Size = New System.Drawing.Size(97, 25)
        Me.cmdAddProduct.TabIndex = 2
        Me.cmdAddProduct.Text = "Add Product"
        Me.cmdAddProduct.UseVisualStyleBackColor = False
        '
        'lstFuel
        '
        Me.lstFuel.BackColor = System.Drawing.SystemColors.Window
        Me.lstFuel.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstFuel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstFuel.ItemHeight = 14
        Me.lstFuel.Location = New System.Drawing.Point(16, 96)
        Me.lstFuel.Name = "lstFuel"
        Me.lstFuel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstFuel.Size = New System.Drawing.Size(297, 32)
        Me.lstFuel.TabIndex = 1
        '
        'cmdPayByCard
        '
        Me.cmdPayByCard.BackColor = System.Drawing.SystemColors.Control
        Me.cmdPayByCard.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdPayByCard.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPayByCard.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdPayByCard.Location = New System.Drawing.Point(456, 24)
        Me.cmdPayByCard.Name = "cmdPayByCard"
        Me.cmdPayByCard.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdPayByCard.Size = New System.Drawing.Size(161, 25)
        Me.cmdPayByCard.TabIndex = 8
        Me.cmdPayByCard.Text = "&Process Transaction"
        Me.cmdPayByCard.UseVisualStyleBackColor = False
        '
        'cboTransType
        '
        Me.cboTransType.BackColor = System.Drawing.SystemColors.Window
        Me.cboTransType.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboTransType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTransType.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTransType.Location = New System.Drawing.Point(16, 40)
        Me.cboTransType.Name = "cboTransType"
        Me.cboTransType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboTransType.Size = New System.Drawing.Size(401, 22)
        Me.cboTransType.TabIndex = 0
        '
        'txtAmount
        '
        Me.txtAmount.AcceptsReturn = True
        Me.txtAmount.BackColor = System.Drawing.SystemColors.Window
        Me.txtAmount.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtAmount.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtAmount.Location = New System.Drawing.Point(120, 160)
        Me.txtAmount.MaxLength = 0
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtAmount.Size = New System.Drawing.Size(97, 20)
        Me.txtAmount.TabIndex = 4
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(16, 208)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(105, 17)
        Me.Label9.TabIndex = 33
        Me.Label9.Text = "Cashback Amount"
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(16, 184)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(121, 17)
        Me.Label8.TabIndex = 32
        Me.Label8.Text = "Gratuity Amount"
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(16, 312)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(201, 17)
        Me.Label7.TabIndex = 30
        Me.Label7.Text = "Reference Text"
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(96, 271)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(161, 17)
        Me.Label6.TabIndex = 27
        Me.Label6.Text = "Transaction Mode"
        '
        'txtTokenExpiry
        '
        Me.txtTokenExpiry.BackColor = System.Drawing.SystemColors.Control
        Me.txtTokenExpiry.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtTokenExpiry.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTokenExpiry.ForeColor = System.Drawing.SystemColors.ControlText
        Me.txtTokenExpiry.Location = New System.Drawing.Point(16, 271)
        Me.txtTokenExpiry.Name = "txtTokenExpiry"
        Me.txtTokenExpiry.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTokenExpiry.Size = New System.Drawing.Size(137, 17)
        Me.txtTokenExpiry.TabIndex = 25
        Me.txtTokenExpiry.Text = "Expiry Date"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(19, 232)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(129, 17)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "Token"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(16, 414)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(161, 17)
        Me.Label5.TabIndex = 21
        Me.Label5.Text = "Results"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(16, 80)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(257, 17)
        Me.Label4.TabIndex = 20
        Me.Label4.Text = "Fuel Transaction Products"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(16, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(193, 17)
        Me.Label1.TabIndex = 19
        Me.Label1.Text = "Select Transaction Type"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(16, 160)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(161, 17)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Transaction Amount"
        '
        'GuardianTester
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(650, 793)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.Frame1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 30)
        Me.MaximizeBox = False
        Me.Name = "GuardianTester"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PayRouter Guardian Tester"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
