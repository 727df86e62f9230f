Partial Class ZontalkConfig
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ZontalkConfig))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraGeneral = New System.Windows.Forms.GroupBox
        Me.chkPedDownload = New System.Windows.Forms.CheckBox
        Me.chkUploadTransactionFile = New System.Windows.Forms.CheckBox
        Me.chkUploadLogFiles = New System.Windows.Forms.CheckBox
        Me.chkUploadAllFiles = New System.Windows.Forms.CheckBox
        Me.cboPassThruType = New System.Windows.Forms.ComboBox
        Me.cboOperatingMode = New System.Windows.Forms.ComboBox
        Me.txtProfileName = New System.Windows.Forms.TextBox
        Me.Label23 = New System.Windows.Forms.Label
        Me.capDescription = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.fraClient = New System.Windows.Forms.GroupBox
        Me.txtSerialNumber = New System.Windows.Forms.TextBox
        Me.Label24 = New System.Windows.Forms.Label
        Me.cboDlType = New System.Windows.Forms.ComboBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.txtCurrencyCode = New System.Windows.Forms.TextBox
        Me.Label22 = New System.Windows.Forms.Label
        Me.txtCountryCode = New System.Windows.Forms.TextBox
        Me.Label19 = New System.Windows.Forms.Label
        Me.cboLocale = New System.Windows.Forms.ComboBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.cboPlatformType = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtComponentFile = New System.Windows.Forms.TextBox
        Me.lblComponentFileName = New System.Windows.Forms.Label
        Me.txtComponentFolder = New System.Windows.Forms.TextBox
        Me.lblComponentFolder = New System.Windows.Forms.Label
        Me.chkIncludeToolsVersion = New System.Windows.Forms.CheckBox
        Me.cmdComponentFolder = New System.Windows.Forms.Button
        Me.txtFileName = New System.Windows.Forms.TextBox
        Me.lblFileName = New System.Windows.Forms.Label
        Me.cmdFolderBrowse = New System.Windows.Forms.Button
        Me.txtFolder = New System.Windows.Forms.TextBox
        Me.lblFolder = New System.Windows.Forms.Label
        Me.chkInjectPublicKey = New System.Windows.Forms.CheckBox
        Me.fraPublicKey = New System.Windows.Forms.GroupBox
        Me.cmdKeyFileLoc = New System.Windows.Forms.Button
        Me.txtKeyFileLoc = New System.Windows.Forms.TextBox
        Me.lblPublicKeyFile = New System.Windows.Forms.Label
        Me.txtReleaseTitle = New System.Windows.Forms.TextBox
        Me.txtConfigTitle = New System.Windows.Forms.TextBox
        Me.chkDeleteFolder = New System.Windows.Forms.CheckBox
        Me.cmdBrowse = New System.Windows.Forms.Button
        Me.txtMemory = New System.Windows.Forms.TextBox
        Me.cboApp = New System.Windows.Forms.ComboBox
        Me.cboEprom = New System.Windows.Forms.ComboBox
        Me.cboPlatForm = New System.Windows.Forms.ComboBox
        Me.txtBaseFolder = New System.Windows.Forms.TextBox
        Me.txtTid = New System.Windows.Forms.TextBox
        Me.txtBlockSize = New System.Windows.Forms.TextBox
        Me.chkNewFolder = New System.Windows.Forms.CheckBox
        Me.txtPTID = New System.Windows.Forms.TextBox
        Me.txtScriptFileName = New System.Windows.Forms.TextBox
        Me.chkExecuteScript = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.lblBaseFolder = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.lblScriptFileName = New System.Windows.Forms.Label
        Me.cmdClose = New System.Windows.Forms.Button
        Me.cmdApply = New System.Windows.Forms.Button
        Me.fraLogging = New System.Windows.Forms.GroupBox
        Me.fraLog = New System.Windows.Forms.GroupBox
        Me.chkLogging = New System.Windows.Forms.CheckBox
        Me.txtLogPath = New System.Windows.Forms.TextBox
        Me.cmdLogBrowse = New System.Windows.Forms.Button
        Me.txtLogFileName = New System.Windows.Forms.TextBox
        Me.chkLogControlPkt = New System.Windows.Forms.CheckBox
        Me.chkLogProcessPkt = New System.Windows.Forms.CheckBox
        Me.Label30 = New System.Windows.Forms.Label
        Me.Label31 = New System.Windows.Forms.Label
        Me.fraComms = New System.Windows.Forms.GroupBox
        Me.cmdClientComms = New System.Windows.Forms.Button
        Me.cmdComms = New System.Windows.Forms.Button
        Me.Frame2 = New System.Windows.Forms.GroupBox
        Me._txtComms_2 = New System.Windows.Forms.TextBox
        Me._txtComms_4 = New System.Windows.Forms.TextBox
        Me._txtComms_3 = New System.Windows.Forms.TextBox
        Me._txtComms_1 = New System.Windows.Forms.TextBox
        Me._txtComms_0 = New System.Windows.Forms.TextBox
        Me.Label20 = New System.Windows.Forms.Label
        Me._Label19_0 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.TabStrip1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me._Label19_1 = New System.Windows.Forms.Label
        Me.fraGeneral.SuspendLayout()
        Me.fraClient.SuspendLayout()
        Me.fraPublicKey.SuspendLayout()
        Me.fraLogging.SuspendLayout()
        Me.fraLog.SuspendLayout()
        Me.fraComms.SuspendLayout()
        Me.Frame2.SuspendLayout()
        Me.TabStrip1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraGeneral
        '
        Me.fraGeneral.BackColor = System.Drawing.SystemColors.Control
        Me.fraGeneral.Controls.Add(Me.chkPedDownload)
        Me.fraGeneral.Controls.Add(Me.chkUploadTransactionFile)
        Me.fraGeneral.Controls.Add(Me.chkUploadLogFiles)
        Me.fraGeneral.Controls.Add(Me.chkUploadAllFiles)
        Me.fraGeneral.Controls.Add(Me.cboPassThruType)
        Me.fraGeneral.Controls.Add(Me.cboOperatingMode)
        Me.fraGeneral.Controls.Add(Me.txtProfileName)
        Me.fraGeneral.Controls.Add(Me.Label23)
        Me.fraGeneral.Controls.Add(Me.capDescription)
        Me.fraGeneral.Controls.Add(Me.Label21)
        Me.fraGeneral.Controls.Add(Me.Label13)
        Me.fraGeneral.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraGeneral.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraGeneral.Location = New System.Drawing.Point(5, 3)
        Me.fraGeneral.Name = "fraGeneral"
        Me.fraGeneral.Padding = New System.Windows.Forms.Padding(0)
        Me.fraGeneral.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraGeneral.Size = New System.Drawing.Size(473, 458)
        Me.fraGeneral.TabIndex = 55
        Me.fraGeneral.TabStop = False
        Me.fraGeneral.Text = "General Settings"
        '
        'chkPedDownload
        '
        Me.chkPedDownload.BackColor = System.Drawing.SystemColors.Control
        Me.chkPedDownload.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkPedDownload.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPedDownload.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkPedDownload.Location = New System.Drawing.Point(8, 360)
        Me.chkPedDownload.Name = "chkPedDownload"
        Me.chkPedDownload.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkPedDownload.Size = New System.Drawing.Size(265, 17)
        Me.chkPedDownload.TabIndex = 75
        Me.chkPedDownload.Text = "This profile is used for downloading peds"
        Me.chkPedDownload.UseVisualStyleBackColor = False
        '
        'chkUploadTransactionFile
        '
        Me.chkUploadTransactionFile.BackColor = System.Drawing.SystemColors.Control
        Me.chkUploadTransactionFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUploadTransactionFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUploadTransactionFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUploadTransactionFile.Location = New System.Drawing.Point(23, 328)
        Me.chkUploadTransactionFile.Name = "chkUploadTransactionFile"
        Me.chkUploadTransactionFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUploadTransactionFile.Size = New System.Drawing.Size(425, 17)
        Me.chkUploadTransactionFile.TabIndex = 74
        Me.chkUploadTransactionFile.Text = "Upload offline transaction file from the device"
        Me.chkUploadTransactionFile.UseVisualStyleBackColor = False
        Me.chkUploadTransactionFile.Visible = False
        '
        'chkUploadLogFiles
        '
        Me.chkUploadLogFiles.BackColor = System.Drawing.SystemColors.Control
        Me.chkUploadLogFiles.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUploadLogFiles.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUploadLogFiles.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUploadLogFiles.Location = New System.Drawing.Point(8, 303)
        Me.chkUploadLogFiles.Name = "chkUploadLogFiles"
        Me.chkUploadLogFiles.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUploadLogFiles.Size = New System.Drawing.Size(401, 29)
        Me.chkUploadLogFiles.TabIndex = 73
        Me.chkUploadLogFiles.Text = "Upload log files from the device"
        Me.chkUploadLogFiles.UseVisualStyleBackColor = False
        '
        'chkUploadAllFiles
        '
        Me.chkUploadAllFiles.BackColor = System.Drawing.SystemColors.Control
        Me.chkUploadAllFiles.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUploadAllFiles.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUploadAllFiles.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUploadAllFiles.Location = New System.Drawing.Point(8, 280)
        Me.chkUploadAllFiles.Name = "chkUploadAllFiles"
        Me.chkUploadAllFiles.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUploadAllFiles.Size = New System.Drawing.Size(361, 17)
        Me.chkUploadAllFiles.TabIndex = 72
        Me.chkUploadAllFiles.Text = "Upload all files from the device"
        Me.chkUploadAllFiles.UseVisualStyleBackColor = False
        '
        'cboPassThruType
        '
        Me.cboPassThruType.BackColor = System.Drawing.SystemColors.Window
        Me.cboPassThruType.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboPassThruType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPassThruType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPassThruType.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboPassThruType.Location = New System.Drawing.Point(8, 240)
        Me.cboPassThruType.Name = "cboPassThruType"
        Me.cboPassThruType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboPassThruType.Size = New System.Drawing.Size(457, 22)
        Me.cboPassThruType.TabIndex = 71
        '
        'cboOperatingMode
        '
        Me.cboOperatingMode.BackColor = System.Drawing.SystemColors.Window
        Me.cboOperatingMode.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboOperatingMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOperatingMode.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboOperatingMode.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboOperatingMode.Location = New System.Drawing.Point(8, 96)
        Me.cboOperatingMode.Name = "cboOperatingMode"
        Me.cboOperatingMode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboOperatingMode.Size = New System.Drawing.Size(457, 22)
        Me.cboOperatingMode.TabIndex = 59
        '
        'txtProfileName
        '
        Me.txtProfileName.AcceptsReturn = True
        Me.txtProfileName.BackColor = System.Drawing.SystemColors.Window
        Me.txtProfileName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtProfileName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtProfileName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtProfileName.Location = New System.Drawing.Point(8, 48)
        Me.txtProfileName.MaxLength = 0
        Me.txtProfileName.Name = "txtProfileName"
        Me.txtProfileName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtProfileName.Size = New System.Drawing.Size(457, 20)
        Me.txtProfileName.TabIndex = 57
        Me.txtProfileName.Text = "Text1"
        '
        'Label23
        '
        Me.Label23.BackColor = System.Drawing.SystemColors.Control
        Me.Label23.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label23.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label23.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label23.Location = New System.Drawing.Point(8, 224)
        Me.Label23.Name = "Label23"
        Me.Label23.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label23.Size = New System.Drawing.Size(145, 17)
        Me.Label23.TabIndex = 70
        Me.Label23.Text = "Pass-Thru Type"
        '
        'capDescription
        '
        Me.capDescription.BackColor = System.Drawing.SystemColors.Control
        Me.capDescription.Cursor = System.Windows.Forms.Cursors.Default
        Me.capDescription.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.capDescription.ForeColor = System.Drawing.SystemColors.ControlText
        Me.capDescription.Location = New System.Drawing.Point(8, 136)
        Me.capDescription.Name = "capDescription"
        Me.capDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.capDescription.Size = New System.Drawing.Size(457, 73)
        Me.capDescription.TabIndex = 60
        '
        'Label21
        '
        Me.Label21.BackColor = System.Drawing.SystemColors.Control
        Me.Label21.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label21.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label21.Location = New System.Drawing.Point(8, 80)
        Me.Label21.Name = "Label21"
        Me.Label21.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label21.Size = New System.Drawing.Size(217, 17)
        Me.Label21.TabIndex = 58
        Me.Label21.Text = "Operating Mode"
        '
        'Label13
        '
        Me.Label13.BackColor = System.Drawing.SystemColors.Control
        Me.Label13.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label13.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label13.Location = New System.Drawing.Point(8, 32)
        Me.Label13.Name = "Label13"
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.Size = New System.Drawing.Size(305, 17)
        Me.Label13.TabIndex = 56
        Me.Label13.Text = "Zontalk Profile Name"
        '
        'fraClient
        '
        Me.fraClient.BackColor = System.Drawing.SystemColors.Control
        Me.fraClient.Controls.Add(Me.txtSerialNumber)
        Me.fraClient.Controls.Add(Me.Label24)
        Me.fraClient.Controls.Add(Me.cboDlType)
        Me.fraClient.Controls.Add(Me.Label10)
        Me.fraClient.Controls.Add(Me.txtCurrencyCode)
        Me.fraClient.Controls.Add(Me.Label22)
        Me.fraClient.Controls.Add(Me.txtCountryCode)
        Me.fraClient.Controls.Add(Me.Label19)
        Me.fraClient.Controls.Add(Me.cboLocale)
        Me.fraClient.Controls.Add(Me.Label11)
        Me.fraClient.Controls.Add(Me.cboPlatformType)
        Me.fraClient.Controls.Add(Me.Label3)
        Me.fraClient.Controls.Add(Me.txtComponentFile)
        Me.fraClient.Controls.Add(Me.lblComponentFileName)
        Me.fraClient.Controls.Add(Me.txtComponentFolder)
        Me.fraClient.Controls.Add(Me.lblComponentFolder)
        Me.fraClient.Controls.Add(Me.chkIncludeToolsVersion)
        Me.fraClient.Controls.Add(Me.cmdComponentFolder)
        Me.fraClient.Controls.Add(Me.txtFileName)
        Me.fraClient.Controls.Add(Me.lblFileName)
        Me.fraClient.Controls.Add(Me.cmdFolderBrowse)
        Me.fraClient.Controls.Add(Me.txtFolder)
        Me.fraClient.Controls.Add(Me.lblFolder)
        Me.fraClient.Controls.Add(Me.chkInjectPublicKey)
        Me.fraClient.Controls.Add(Me.fraPublicKey)
        Me.fraClient.Controls.Add(Me.txtReleaseTitle)
        Me.fraClient.Controls.Add(Me.txtConfigTitle)
        Me.fraClient.Controls.Add(Me.chkDeleteFolder)
        Me.fraClient.Controls.Add(Me.cmdBrowse)
        Me.fraClient.Controls.Add(Me.txtMemory)
        Me.fraClient.Controls.Add(Me.cboApp)
        Me.fraClient.Controls.Add(Me.cboEprom)
        Me.fraClient.Controls.Add(Me.cboPlatForm)
        Me.fraClient.Controls.Add(Me.txtBaseFolder)
        Me.fraClient.Controls.Add(Me.txtTid)
        Me.fraClient.Controls.Add(Me.txtBlockSize)
        Me.fraClient.Controls.Add(Me.chkNewFolder)
        Me.fraClient.Controls.Add(Me.txtPTID)
        Me.fraClient.Controls.Add(Me.txtScriptFileName)
        Me.fraClient.Controls.Add(Me.chkExecuteScript)
        Me.fraClient.Controls.Add(Me.Label2)
        Me.fraClient.Controls.Add(Me.Label1)
        Me.fraClient.Controls.Add(Me.Label14)
        Me.fraClient.Controls.Add(Me.lblBaseFolder)
        Me.fraClient.Controls.Add(Me.Label4)
        Me.fraClient.Controls.Add(Me.Label5)
        Me.fraClient.Controls.Add(Me.Label6)
        Me.fraClient.Controls.Add(Me.Label7)
        Me.fraClient.Controls.Add(Me.Label8)
        Me.fraClient.Controls.Add(Me.Label9)
        Me.fraClient.Controls.Add(Me.lblScriptFileName)
        Me.fraClient.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraClient.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraClient.Location = New System.Drawing.Point(5, 3)
        Me.fraClient.Name = "fraClient"
        Me.fraClient.Padding = New System.Windows.Forms.Padding(0)
        Me.fraClient.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraClient.Size = New System.Drawing.Size(473, 505)
        Me.fraClient.TabIndex = 26
        Me.fraClient.TabStop = False
        Me.fraClient.Text = "Client Settings"
        '
        'txtSerialNumber
        '
        Me.txtSerialNumber.AcceptsReturn = True
        Me.txtSerialNumber.BackColor = System.Drawing.SystemColors.Window
        Me.txtSerialNumber.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSerialNumber.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSerialNumber.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSerialNumber.Location = New System.Drawing.Point(320, 106)
        Me.txtSerialNumber.MaxLength = 32
        Me.txtSerialNumber.Name = "txtSerialNumber"
        Me.txtSerialNumber.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSerialNumber.Size = New System.Drawing.Size(145, 20)
        Me.txtSerialNumber.TabIndex = 115
        '
        'Label24
        '
        Me.Label24.BackColor = System.Drawing.SystemColors.Control
        Me.Label24.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label24.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label24.Location = New System.Drawing.Point(248, 103)
        Me.Label24.Name = "Label24"
        Me.Label24.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label24.Size = New System.Drawing.Size(65, 20)
        Me.Label24.TabIndex = 116
        Me.Label24.Text = "Serial No."
        '
        'cboDlType
        '
        Me.cboDlType.BackColor = System.Drawing.SystemColors.Window
        Me.cboDlType.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboDlType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDlType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDlType.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboDlType.Location = New System.Drawing.Point(96, 208)
        Me.cboDlType.Name = "cboDlType"
        Me.cboDlType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboDlType.Size = New System.Drawing.Size(145, 22)
        Me.cboDlType.TabIndex = 113
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(9, 208)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(67, 17)
        Me.Label10.TabIndex = 114
        Me.Label10.Text = "Dnld Type"
        '
        'txtCurrencyCode
        '
        Me.txtCurrencyCode.AcceptsReturn = True
        Me.txtCurrencyCode.BackColor = System.Drawing.SystemColors.Window
        Me.txtCurrencyCode.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCurrencyCode.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCurrencyCode.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCurrencyCode.Location = New System.Drawing.Point(320, 182)
        Me.txtCurrencyCode.MaxLength = 3
        Me.txtCurrencyCode.Name = "txtCurrencyCode"
        Me.txtCurrencyCode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCurrencyCode.Size = New System.Drawing.Size(81, 20)
        Me.txtCurrencyCode.TabIndex = 111
        '
        'Label22
        '
        Me.Label22.BackColor = System.Drawing.SystemColors.Control
        Me.Label22.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label22.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label22.Location = New System.Drawing.Point(247, 182)
        Me.Label22.Name = "Label22"
        Me.Label22.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label22.Size = New System.Drawing.Size(58, 31)
        Me.Label22.TabIndex = 112
        Me.Label22.Text = "Currency Code"
        '
        'txtCountryCode
        '
        Me.txtCountryCode.AcceptsReturn = True
        Me.txtCountryCode.BackColor = System.Drawing.SystemColors.Window
        Me.txtCountryCode.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCountryCode.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCountryCode.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCountryCode.Location = New System.Drawing.Point(94, 182)
        Me.txtCountryCode.MaxLength = 3
        Me.txtCountryCode.Name = "txtCountryCode"
        Me.txtCountryCode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCountryCode.Size = New System.Drawing.Size(81, 20)
        Me.txtCountryCode.TabIndex = 109
        '
        'Label19
        '
        Me.Label19.BackColor = System.Drawing.SystemColors.Control
        Me.Label19.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label19.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label19.Location = New System.Drawing.Point(8, 182)
        Me.Label19.Name = "Label19"
        Me.Label19.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label19.Size = New System.Drawing.Size(80, 17)
        Me.Label19.TabIndex = 110
        Me.Label19.Text = "Country Code"
        '
        'cboLocale
        '
        Me.cboLocale.BackColor = System.Drawing.SystemColors.Window
        Me.cboLocale.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboLocale.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboLocale.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboLocale.Location = New System.Drawing.Point(96, 154)
        Me.cboLocale.Name = "cboLocale"
        Me.cboLocale.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboLocale.Size = New System.Drawing.Size(145, 22)
        Me.cboLocale.TabIndex = 107
        Me.cboLocale.Text = "ComboBox1"
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.SystemColors.Control
        Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label11.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label11.Location = New System.Drawing.Point(8, 153)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.Size = New System.Drawing.Size(89, 24)
        Me.Label11.TabIndex = 108
        Me.Label11.Text = "Locale Id"
        '
        'cboPlatformType
        '
        Me.cboPlatformType.BackColor = System.Drawing.SystemColors.Window
        Me.cboPlatformType.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboPlatformType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPlatformType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPlatformType.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboPlatformType.Location = New System.Drawing.Point(320, 155)
        Me.cboPlatformType.Name = "cboPlatformType"
        Me.cboPlatformType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboPlatformType.Size = New System.Drawing.Size(145, 22)
        Me.cboPlatformType.TabIndex = 105
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(248, 155)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(65, 32)
        Me.Label3.TabIndex = 106
        Me.Label3.Text = "Platform Type"
        '
        'txtComponentFile
        '
        Me.txtComponentFile.AcceptsReturn = True
        Me.txtComponentFile.BackColor = System.Drawing.SystemColors.Window
        Me.txtComponentFile.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtComponentFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtComponentFile.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtComponentFile.Location = New System.Drawing.Point(92, 311)
        Me.txtComponentFile.MaxLength = 0
        Me.txtComponentFile.Name = "txtComponentFile"
        Me.txtComponentFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtComponentFile.Size = New System.Drawing.Size(333, 20)
        Me.txtComponentFile.TabIndex = 103
        Me.txtComponentFile.Visible = False
        '
        'lblComponentFileName
        '
        Me.lblComponentFileName.BackColor = System.Drawing.SystemColors.Control
        Me.lblComponentFileName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblComponentFileName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblComponentFileName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblComponentFileName.Location = New System.Drawing.Point(2, 314)
        Me.lblComponentFileName.Name = "lblComponentFileName"
        Me.lblComponentFileName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblComponentFileName.Size = New System.Drawing.Size(84, 30)
        Me.lblComponentFileName.TabIndex = 104
        Me.lblComponentFileName.Text = "Component File Name"
        Me.lblComponentFileName.Visible = False
        '
        'txtComponentFolder
        '
        Me.txtComponentFolder.AcceptsReturn = True
        Me.txtComponentFolder.BackColor = System.Drawing.SystemColors.Window
        Me.txtComponentFolder.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtComponentFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtComponentFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtComponentFolder.Location = New System.Drawing.Point(93, 275)
        Me.txtComponentFolder.MaxLength = 0
        Me.txtComponentFolder.Name = "txtComponentFolder"
        Me.txtComponentFolder.ReadOnly = True
        Me.txtComponentFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtComponentFolder.Size = New System.Drawing.Size(337, 20)
        Me.txtComponentFolder.TabIndex = 102
        Me.txtComponentFolder.Visible = False
        '
        'lblComponentFolder
        '
        Me.lblComponentFolder.BackColor = System.Drawing.SystemColors.Control
        Me.lblComponentFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblComponentFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblComponentFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblComponentFolder.Location = New System.Drawing.Point(2, 272)
        Me.lblComponentFolder.Name = "lblComponentFolder"
        Me.lblComponentFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblComponentFolder.Size = New System.Drawing.Size(84, 35)
        Me.lblComponentFolder.TabIndex = 101
        Me.lblComponentFolder.Text = "Component Folder"
        Me.lblComponentFolder.Visible = False
        '
        'chkIncludeToolsVersion
        '
        Me.chkIncludeToolsVersion.BackColor = System.Drawing.SystemColors.Control
        Me.chkIncludeToolsVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIncludeToolsVersion.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIncludeToolsVersion.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIncludeToolsVersion.Location = New System.Drawing.Point(92, 392)
        Me.chkIncludeToolsVersion.Name = "chkIncludeToolsVersion"
        Me.chkIncludeToolsVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIncludeToolsVersion.Size = New System.Drawing.Size(305, 26)
        Me.chkIncludeToolsVersion.TabIndex = 100
        Me.chkIncludeToolsVersion.Text = "Include Tools Version"
        Me.chkIncludeToolsVersion.UseVisualStyleBackColor = False
        Me.chkIncludeToolsVersion.Visible = False
        '
        'cmdComponentFolder
        '
        Me.cmdComponentFolder.BackColor = System.Drawing.SystemColors.Control
        Me.cmdComponentFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdComponentFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdComponentFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdComponentFolder.Location = New System.Drawing.Point(430, 275)
        Me.cmdComponentFolder.Name = "cmdComponentFolder"
        Me.cmdComponentFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdComponentFolder.Size = New System.Drawing.Size(25, 21)
        Me.cmdComponentFolder.TabIndex = 97
        Me.cmdComponentFolder.Text = "..."
        Me.cmdComponentFolder.UseVisualStyleBackColor = False
        Me.cmdComponentFolder.Visible = False
        '
        'txtFileName
        '
        Me.txtFileName.AcceptsReturn = True
        Me.txtFileName.BackColor = System.Drawing.SystemColors.Window
        Me.txtFileName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFileName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFileName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFileName.Location = New System.Drawing.Point(94, 285)
        Me.txtFileName.MaxLength = 0
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFileName.Size = New System.Drawing.Size(333, 20)
        Me.txtFileName.TabIndex = 93
        Me.txtFileName.Visible = False
        '
        'lblFileName
        '
        Me.lblFileName.BackColor = System.Drawing.SystemColors.Control
        Me.lblFileName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFileName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFileName.Location = New System.Drawing.Point(1, 282)
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFileName.Size = New System.Drawing.Size(86, 34)
        Me.lblFileName.TabIndex = 94
        Me.lblFileName.Text = "File Name/Pattern"
        Me.lblFileName.Visible = False
        '
        'cmdFolderBrowse
        '
        Me.cmdFolderBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFolderBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFolderBrowse.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFolderBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFolderBrowse.Location = New System.Drawing.Point(430, 237)
        Me.cmdFolderBrowse.Name = "cmdFolderBrowse"
        Me.cmdFolderBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFolderBrowse.Size = New System.Drawing.Size(25, 21)
        Me.cmdFolderBrowse.TabIndex = 92
        Me.cmdFolderBrowse.Text = "..."
        Me.cmdFolderBrowse.UseVisualStyleBackColor = False
        Me.cmdFolderBrowse.Visible = False
        '
        'txtFolder
        '
        Me.txtFolder.AcceptsReturn = True
        Me.txtFolder.BackColor = System.Drawing.SystemColors.Window
        Me.txtFolder.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFolder.Location = New System.Drawing.Point(94, 239)
        Me.txtFolder.MaxLength = 0
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.ReadOnly = True
        Me.txtFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFolder.Size = New System.Drawing.Size(337, 20)
        Me.txtFolder.TabIndex = 91
        Me.txtFolder.Visible = False
        '
        'lblFolder
        '
        Me.lblFolder.BackColor = System.Drawing.SystemColors.Control
        Me.lblFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFolder.Location = New System.Drawing.Point(3, 242)
        Me.lblFolder.Name = "lblFolder"
        Me.lblFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFolder.Size = New System.Drawing.Size(73, 17)
        Me.lblFolder.TabIndex = 90
        Me.lblFolder.Text = "Folder"
        Me.lblFolder.Visible = False
        '
        'chkInjectPublicKey
        '
        Me.chkInjectPublicKey.BackColor = System.Drawing.SystemColors.Control
        Me.chkInjectPublicKey.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkInjectPublicKey.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkInjectPublicKey.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkInjectPublicKey.Location = New System.Drawing.Point(11, 417)
        Me.chkInjectPublicKey.Name = "chkInjectPublicKey"
        Me.chkInjectPublicKey.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkInjectPublicKey.Size = New System.Drawing.Size(121, 17)
        Me.chkInjectPublicKey.TabIndex = 66
        Me.chkInjectPublicKey.Text = "Inject Public Keyfile"
        Me.chkInjectPublicKey.UseVisualStyleBackColor = False
        '
        'fraPublicKey
        '
        Me.fraPublicKey.BackColor = System.Drawing.SystemColors.Control
        Me.fraPublicKey.Controls.Add(Me.cmdKeyFileLoc)
        Me.fraPublicKey.Controls.Add(Me.txtKeyFileLoc)
        Me.fraPublicKey.Controls.Add(Me.lblPublicKeyFile)
        Me.fraPublicKey.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraPublicKey.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraPublicKey.Location = New System.Drawing.Point(8, 417)
        Me.fraPublicKey.Name = "fraPublicKey"
        Me.fraPublicKey.Padding = New System.Windows.Forms.Padding(0)
        Me.fraPublicKey.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraPublicKey.Size = New System.Drawing.Size(449, 81)
        Me.fraPublicKey.TabIndex = 65
        Me.fraPublicKey.TabStop = False
        '
        'cmdKeyFileLoc
        '
        Me.cmdKeyFileLoc.BackColor = System.Drawing.SystemColors.Control
        Me.cmdKeyFileLoc.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdKeyFileLoc.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdKeyFileLoc.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdKeyFileLoc.Location = New System.Drawing.Point(400, 48)
        Me.cmdKeyFileLoc.Name = "cmdKeyFileLoc"
        Me.cmdKeyFileLoc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdKeyFileLoc.Size = New System.Drawing.Size(33, 25)
        Me.cmdKeyFileLoc.TabIndex = 69
        Me.cmdKeyFileLoc.Text = "..."
        Me.cmdKeyFileLoc.UseVisualStyleBackColor = False
        '
        'txtKeyFileLoc
        '
        Me.txtKeyFileLoc.AcceptsReturn = True
        Me.txtKeyFileLoc.BackColor = System.Drawing.SystemColors.Window
        Me.txtKeyFileLoc.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtKeyFileLoc.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtKeyFileLoc.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtKeyFileLoc.Location = New System.Drawing.Point(16, 48)
        Me.txtKeyFileLoc.MaxLength = 0
        Me.txtKeyFileLoc.Name = "txtKeyFileLoc"
        Me.txtKeyFileLoc.ReadOnly = True
        Me.txtKeyFileLoc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtKeyFileLoc.Size = New System.Drawing.Size(385, 20)
        Me.txtKeyFileLoc.TabIndex = 68
        '
        'lblPublicKeyFile
        '
        Me.lblPublicKeyFile.BackColor = System.Drawing.SystemColors.Control
        Me.lblPublicKeyFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPublicKeyFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPublicKeyFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPublicKeyFile.Location = New System.Drawing.Point(16, 32)
        Me.lblPublicKeyFile.Name = "lblPublicKeyFile"
        Me.lblPublicKeyFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPublicKeyFile.Size = New System.Drawing.Size(129, 17)
        Me.lblPublicKeyFile.TabIndex = 67
        Me.lblPublicKeyFile.Text = "Public key file location"
        '
        'txtReleaseTitle
        '
        Me.txtReleaseTitle.AcceptsReturn = True
        Me.txtReleaseTitle.BackColor = System.Drawing.SystemColors.Window
        Me.txtReleaseTitle.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtReleaseTitle.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtReleaseTitle.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtReleaseTitle.Location = New System.Drawing.Point(320, 130)
        Me.txtReleaseTitle.MaxLength = 16
        Me.txtReleaseTitle.Name = "txtReleaseTitle"
        Me.txtReleaseTitle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtReleaseTitle.Size = New System.Drawing.Size(145, 20)
        Me.txtReleaseTitle.TabIndex = 15
        '
        'txtConfigTitle
        '
        Me.txtConfigTitle.AcceptsReturn = True
        Me.txtConfigTitle.BackColor = System.Drawing.SystemColors.Window
        Me.txtConfigTitle.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtConfigTitle.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtConfigTitle.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtConfigTitle.Location = New System.Drawing.Point(96, 130)
        Me.txtConfigTitle.MaxLength = 16
        Me.txtConfigTitle.Name = "txtConfigTitle"
        Me.txtConfigTitle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtConfigTitle.Size = New System.Drawing.Size(145, 20)
        Me.txtConfigTitle.TabIndex = 10
        '
        'chkDeleteFolder
        '
        Me.chkDeleteFolder.BackColor = System.Drawing.SystemColors.Control
        Me.chkDeleteFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDeleteFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDeleteFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDeleteFolder.Location = New System.Drawing.Point(94, 278)
        Me.chkDeleteFolder.Name = "chkDeleteFolder"
        Me.chkDeleteFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDeleteFolder.Size = New System.Drawing.Size(361, 17)
        Me.chkDeleteFolder.TabIndex = 19
        Me.chkDeleteFolder.Text = "Delete new folders at startup "
        Me.chkDeleteFolder.UseVisualStyleBackColor = False
        '
        'cmdBrowse
        '
        Me.cmdBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBrowse.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBrowse.Location = New System.Drawing.Point(430, 238)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBrowse.Size = New System.Drawing.Size(25, 21)
        Me.cmdBrowse.TabIndex = 17
        Me.cmdBrowse.Text = "..."
        Me.cmdBrowse.UseVisualStyleBackColor = False
        '
        'txtMemory
        '
        Me.txtMemory.AcceptsReturn = True
        Me.txtMemory.BackColor = System.Drawing.SystemColors.Window
        Me.txtMemory.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMemory.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMemory.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMemory.Location = New System.Drawing.Point(320, 53)
        Me.txtMemory.MaxLength = 8
        Me.txtMemory.Name = "txtMemory"
        Me.txtMemory.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMemory.Size = New System.Drawing.Size(81, 20)
        Me.txtMemory.TabIndex = 12
        '
        'cboApp
        '
        Me.cboApp.BackColor = System.Drawing.SystemColors.Window
        Me.cboApp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboApp.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboApp.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboApp.Location = New System.Drawing.Point(96, 80)
        Me.cboApp.Name = "cboApp"
        Me.cboApp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboApp.Size = New System.Drawing.Size(145, 22)
        Me.cboApp.TabIndex = 8
        Me.cboApp.Text = "cboApp"
        '
        'cboEprom
        '
        Me.cboEprom.BackColor = System.Drawing.SystemColors.Window
        Me.cboEprom.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboEprom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEprom.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboEprom.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboEprom.Location = New System.Drawing.Point(96, 54)
        Me.cboEprom.Name = "cboEprom"
        Me.cboEprom.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboEprom.Size = New System.Drawing.Size(145, 22)
        Me.cboEprom.TabIndex = 7
        '
        'cboPlatForm
        '
        Me.cboPlatForm.BackColor = System.Drawing.SystemColors.Window
        Me.cboPlatForm.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboPlatForm.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPlatForm.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPlatForm.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboPlatForm.Location = New System.Drawing.Point(96, 28)
        Me.cboPlatForm.Name = "cboPlatForm"
        Me.cboPlatForm.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboPlatForm.Size = New System.Drawing.Size(145, 22)
        Me.cboPlatForm.TabIndex = 6
        '
        'txtBaseFolder
        '
        Me.txtBaseFolder.AcceptsReturn = True
        Me.txtBaseFolder.BackColor = System.Drawing.SystemColors.Window
        Me.txtBaseFolder.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtBaseFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBaseFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtBaseFolder.Location = New System.Drawing.Point(94, 238)
        Me.txtBaseFolder.MaxLength = 0
        Me.txtBaseFolder.Name = "txtBaseFolder"
        Me.txtBaseFolder.ReadOnly = True
        Me.txtBaseFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtBaseFolder.Size = New System.Drawing.Size(337, 20)
        Me.txtBaseFolder.TabIndex = 16
        '
        'txtTid
        '
        Me.txtTid.AcceptsReturn = True
        Me.txtTid.BackColor = System.Drawing.SystemColors.Window
        Me.txtTid.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTid.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTid.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTid.Location = New System.Drawing.Point(320, 28)
        Me.txtTid.MaxLength = 32
        Me.txtTid.Name = "txtTid"
        Me.txtTid.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTid.Size = New System.Drawing.Size(145, 20)
        Me.txtTid.TabIndex = 11
        '
        'txtBlockSize
        '
        Me.txtBlockSize.AcceptsReturn = True
        Me.txtBlockSize.BackColor = System.Drawing.SystemColors.Window
        Me.txtBlockSize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtBlockSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBlockSize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtBlockSize.Location = New System.Drawing.Point(320, 78)
        Me.txtBlockSize.MaxLength = 8
        Me.txtBlockSize.Name = "txtBlockSize"
        Me.txtBlockSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtBlockSize.Size = New System.Drawing.Size(81, 20)
        Me.txtBlockSize.TabIndex = 13
        '
        'chkNewFolder
        '
        Me.chkNewFolder.BackColor = System.Drawing.SystemColors.Control
        Me.chkNewFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkNewFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNewFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkNewFolder.Location = New System.Drawing.Point(94, 262)
        Me.chkNewFolder.Name = "chkNewFolder"
        Me.chkNewFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkNewFolder.Size = New System.Drawing.Size(265, 17)
        Me.chkNewFolder.TabIndex = 18
        Me.chkNewFolder.Text = "Generate a new folder for every download attempt"
        Me.chkNewFolder.UseVisualStyleBackColor = False
        '
        'txtPTID
        '
        Me.txtPTID.AcceptsReturn = True
        Me.txtPTID.BackColor = System.Drawing.SystemColors.Window
        Me.txtPTID.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPTID.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPTID.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPTID.Location = New System.Drawing.Point(96, 106)
        Me.txtPTID.MaxLength = 15
        Me.txtPTID.Name = "txtPTID"
        Me.txtPTID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPTID.Size = New System.Drawing.Size(145, 20)
        Me.txtPTID.TabIndex = 9
        '
        'txtScriptFileName
        '
        Me.txtScriptFileName.AcceptsReturn = True
        Me.txtScriptFileName.BackColor = System.Drawing.SystemColors.Window
        Me.txtScriptFileName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtScriptFileName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtScriptFileName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtScriptFileName.Location = New System.Drawing.Point(92, 344)
        Me.txtScriptFileName.MaxLength = 0
        Me.txtScriptFileName.Name = "txtScriptFileName"
        Me.txtScriptFileName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtScriptFileName.Size = New System.Drawing.Size(333, 20)
        Me.txtScriptFileName.TabIndex = 20
        '
        'chkExecuteScript
        '
        Me.chkExecuteScript.BackColor = System.Drawing.SystemColors.Control
        Me.chkExecuteScript.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkExecuteScript.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkExecuteScript.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkExecuteScript.Location = New System.Drawing.Point(92, 369)
        Me.chkExecuteScript.Name = "chkExecuteScript"
        Me.chkExecuteScript.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkExecuteScript.Size = New System.Drawing.Size(305, 26)
        Me.chkExecuteScript.TabIndex = 21
        Me.chkExecuteScript.Text = "Execute script file after successful download"
        Me.chkExecuteScript.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(248, 126)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(65, 29)
        Me.Label2.TabIndex = 64
        Me.Label2.Text = "Release Title"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 128)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(89, 17)
        Me.Label1.TabIndex = 63
        Me.Label1.Text = "Config Title"
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.SystemColors.Control
        Me.Label14.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label14.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label14.Location = New System.Drawing.Point(248, 50)
        Me.Label14.Name = "Label14"
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.Size = New System.Drawing.Size(57, 17)
        Me.Label14.TabIndex = 36
        Me.Label14.Text = "Memory"
        '
        'lblBaseFolder
        '
        Me.lblBaseFolder.BackColor = System.Drawing.SystemColors.Control
        Me.lblBaseFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblBaseFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBaseFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBaseFolder.Location = New System.Drawing.Point(6, 238)
        Me.lblBaseFolder.Name = "lblBaseFolder"
        Me.lblBaseFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblBaseFolder.Size = New System.Drawing.Size(73, 17)
        Me.lblBaseFolder.TabIndex = 35
        Me.lblBaseFolder.Text = "Base Folder"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(8, 28)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(89, 17)
        Me.Label4.TabIndex = 34
        Me.Label4.Text = "Hardware Type"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(8, 53)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(73, 17)
        Me.Label5.TabIndex = 33
        Me.Label5.Text = "Eprom ID"
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(8, 78)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(89, 17)
        Me.Label6.TabIndex = 32
        Me.Label6.Text = "Application"
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(248, 28)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(65, 17)
        Me.Label7.TabIndex = 31
        Me.Label7.Text = "Terminal ID"
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(8, 103)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(33, 17)
        Me.Label8.TabIndex = 30
        Me.Label8.Text = "PTID"
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(248, 78)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(57, 17)
        Me.Label9.TabIndex = 29
        Me.Label9.Text = "Block Size"
        '
        'lblScriptFileName
        '
        Me.lblScriptFileName.BackColor = System.Drawing.SystemColors.Control
        Me.lblScriptFileName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblScriptFileName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScriptFileName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblScriptFileName.Location = New System.Drawing.Point(1, 347)
        Me.lblScriptFileName.Name = "lblScriptFileName"
        Me.lblScriptFileName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblScriptFileName.Size = New System.Drawing.Size(81, 34)
        Me.lblScriptFileName.TabIndex = 27
        Me.lblScriptFileName.Text = "Script File Name"
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(400, 554)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(97, 25)
        Me.cmdClose.TabIndex = 25
        Me.cmdClose.Text = "&Close"
        Me.cmdClose.UseVisualStyleBackColor = False
        '
        'cmdApply
        '
        Me.cmdApply.BackColor = System.Drawing.SystemColors.Control
        Me.cmdApply.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdApply.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdApply.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdApply.Location = New System.Drawing.Point(296, 554)
        Me.cmdApply.Name = "cmdApply"
        Me.cmdApply.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdApply.Size = New System.Drawing.Size(97, 25)
        Me.cmdApply.TabIndex = 24
        Me.cmdApply.Text = "&Apply"
        Me.cmdApply.UseVisualStyleBackColor = False
        '
        'fraLogging
        '
        Me.fraLogging.BackColor = System.Drawing.SystemColors.Control
        Me.fraLogging.Controls.Add(Me.fraLog)
        Me.fraLogging.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraLogging.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraLogging.Location = New System.Drawing.Point(3, 0)
        Me.fraLogging.Name = "fraLogging"
        Me.fraLogging.Padding = New System.Windows.Forms.Padding(0)
        Me.fraLogging.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraLogging.Size = New System.Drawing.Size(473, 457)
        Me.fraLogging.TabIndex = 23
        Me.fraLogging.TabStop = False
        Me.fraLogging.Text = "Logging"
        '
        'fraLog
        '
        Me.fraLog.BackColor = System.Drawing.SystemColors.Control
        Me.fraLog.Controls.Add(Me.chkLogging)
        Me.fraLog.Controls.Add(Me.txtLogPath)
        Me.fraLog.Controls.Add(Me.cmdLogBrowse)
        Me.fraLog.Controls.Add(Me.txtLogFileName)
        Me.fraLog.Controls.Add(Me.chkLogControlPkt)
        Me.fraLog.Controls.Add(Me.chkLogProcessPkt)
        Me.fraLog.Controls.Add(Me.Label30)
        Me.fraLog.Controls.Add(Me.Label31)
        Me.fraLog.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraLog.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraLog.Location = New System.Drawing.Point(16, 24)
        Me.fraLog.Name = "fraLog"
        Me.fraLog.Padding = New System.Windows.Forms.Padding(0)
        Me.fraLog.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraLog.Size = New System.Drawing.Size(369, 197)
        Me.fraLog.TabIndex = 46
        Me.fraLog.TabStop = False
        '
        'chkLogging
        '
        Me.chkLogging.BackColor = System.Drawing.SystemColors.Control
        Me.chkLogging.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkLogging.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLogging.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLogging.Location = New System.Drawing.Point(8, 0)
        Me.chkLogging.Name = "chkLogging"
        Me.chkLogging.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkLogging.Size = New System.Drawing.Size(137, 17)
        Me.chkLogging.TabIndex = 52
        Me.chkLogging.Text = "Client Logging Enabled"
        Me.chkLogging.UseVisualStyleBackColor = False
        '
        'txtLogPath
        '
        Me.txtLogPath.AcceptsReturn = True
        Me.txtLogPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtLogPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtLogPath.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLogPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtLogPath.Location = New System.Drawing.Point(8, 40)
        Me.txtLogPath.MaxLength = 0
        Me.txtLogPath.Name = "txtLogPath"
        Me.txtLogPath.ReadOnly = True
        Me.txtLogPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtLogPath.Size = New System.Drawing.Size(321, 20)
        Me.txtLogPath.TabIndex = 51
        '
        'cmdLogBrowse
        '
        Me.cmdLogBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.cmdLogBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdLogBrowse.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdLogBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdLogBrowse.Location = New System.Drawing.Point(328, 40)
        Me.cmdLogBrowse.Name = "cmdLogBrowse"
        Me.cmdLogBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdLogBrowse.Size = New System.Drawing.Size(25, 21)
        Me.cmdLogBrowse.TabIndex = 50
        Me.cmdLogBrowse.Text = "..."
        Me.cmdLogBrowse.UseVisualStyleBackColor = False
        '
        'txtLogFileName
        '
        Me.txtLogFileName.AcceptsReturn = True
        Me.txtLogFileName.BackColor = System.Drawing.SystemColors.Window
        Me.txtLogFileName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtLogFileName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLogFileName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtLogFileName.Location = New System.Drawing.Point(8, 88)
        Me.txtLogFileName.MaxLength = 0
        Me.txtLogFileName.Name = "txtLogFileName"
        Me.txtLogFileName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtLogFileName.Size = New System.Drawing.Size(169, 20)
        Me.txtLogFileName.TabIndex = 49
        '
        'chkLogControlPkt
        '
        Me.chkLogControlPkt.BackColor = System.Drawing.SystemColors.Control
        Me.chkLogControlPkt.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkLogControlPkt.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLogControlPkt.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLogControlPkt.Location = New System.Drawing.Point(8, 120)
        Me.chkLogControlPkt.Name = "chkLogControlPkt"
        Me.chkLogControlPkt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkLogControlPkt.Size = New System.Drawing.Size(281, 17)
        Me.chkLogControlPkt.TabIndex = 48
        Me.chkLogControlPkt.Text = "Log control characters "
        Me.chkLogControlPkt.UseVisualStyleBackColor = False
        '
        'chkLogProcessPkt
        '
        Me.chkLogProcessPkt.BackColor = System.Drawing.SystemColors.Control
        Me.chkLogProcessPkt.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkLogProcessPkt.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLogProcessPkt.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLogProcessPkt.Location = New System.Drawing.Point(8, 136)
        Me.chkLogProcessPkt.Name = "chkLogProcessPkt"
        Me.chkLogProcessPkt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkLogProcessPkt.Size = New System.Drawing.Size(241, 17)
        Me.chkLogProcessPkt.TabIndex = 47
        Me.chkLogProcessPkt.Text = "Log Zontalk packets"
        Me.chkLogProcessPkt.UseVisualStyleBackColor = False
        '
        'Label30
        '
        Me.Label30.BackColor = System.Drawing.SystemColors.Control
        Me.Label30.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label30.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label30.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label30.Location = New System.Drawing.Point(8, 24)
        Me.Label30.Name = "Label30"
        Me.Label30.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label30.Size = New System.Drawing.Size(121, 17)
        Me.Label30.TabIndex = 54
        Me.Label30.Text = "Select log file folder"
        '
        'Label31
        '
        Me.Label31.BackColor = System.Drawing.SystemColors.Control
        Me.Label31.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label31.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label31.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label31.Location = New System.Drawing.Point(8, 72)
        Me.Label31.Name = "Label31"
        Me.Label31.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label31.Size = New System.Drawing.Size(129, 17)
        Me.Label31.TabIndex = 53
        Me.Label31.Text = "Log file name"
        '
        'fraComms
        '
        Me.fraComms.BackColor = System.Drawing.SystemColors.Control
        Me.fraComms.Controls.Add(Me.cmdClientComms)
        Me.fraComms.Controls.Add(Me.cmdComms)
        Me.fraComms.Controls.Add(Me.Frame2)
        Me.fraComms.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraComms.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraComms.Location = New System.Drawing.Point(5, 3)
        Me.fraComms.Name = "fraComms"
        Me.fraComms.Padding = New System.Windows.Forms.Padding(0)
        Me.fraComms.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraComms.Size = New System.Drawing.Size(473, 456)
        Me.fraComms.TabIndex = 22
        Me.fraComms.TabStop = False
        Me.fraComms.Text = "Communication Settings"
        '
        'cmdClientComms
        '
        Me.cmdClientComms.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClientComms.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClientComms.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClientComms.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClientComms.Location = New System.Drawing.Point(264, 40)
        Me.cmdClientComms.Name = "cmdClientComms"
        Me.cmdClientComms.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClientComms.Size = New System.Drawing.Size(185, 29)
        Me.cmdClientComms.TabIndex = 62
        Me.cmdClientComms.Text = "Configure Client Communications"
        Me.cmdClientComms.UseVisualStyleBackColor = False
        '
        'cmdComms
        '
        Me.cmdComms.BackColor = System.Drawing.SystemColors.Control
        Me.cmdComms.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdComms.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdComms.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdComms.Location = New System.Drawing.Point(24, 40)
        Me.cmdComms.Name = "cmdComms"
        Me.cmdComms.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdComms.Size = New System.Drawing.Size(185, 29)
        Me.cmdComms.TabIndex = 61
        Me.cmdComms.Text = "C&onfigure Server Communications"
        Me.cmdComms.UseVisualStyleBackColor = False
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me._txtComms_2)
        Me.Frame2.Controls.Add(Me._txtComms_4)
        Me.Frame2.Controls.Add(Me._txtComms_3)
        Me.Frame2.Controls.Add(Me._txtComms_1)
        Me.Frame2.Controls.Add(Me._txtComms_0)
        Me.Frame2.Controls.Add(Me.Label20)
        Me.Frame2.Controls.Add(Me._Label19_0)
        Me.Frame2.Controls.Add(Me.Label18)
        Me.Frame2.Controls.Add(Me.Label12)
        Me.Frame2.Controls.Add(Me.Label15)
        Me.Frame2.Controls.Add(Me.Label17)
        Me.Frame2.Controls.Add(Me.Label16)
        Me.Frame2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(16, 104)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(449, 153)
        Me.Frame2.TabIndex = 37
        Me.Frame2.TabStop = False
        Me.Frame2.Text = "Timeouts / Attempts"
        '
        '_txtComms_2
        '
        Me._txtComms_2.AcceptsReturn = True
        Me._txtComms_2.BackColor = System.Drawing.SystemColors.Window
        Me._txtComms_2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me._txtComms_2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._txtComms_2.ForeColor = System.Drawing.SystemColors.WindowText
        Me._txtComms_2.Location = New System.Drawing.Point(160, 72)
        Me._txtComms_2.MaxLength = 3
        Me._txtComms_2.Name = "_txtComms_2"
        Me._txtComms_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._txtComms_2.Size = New System.Drawing.Size(49, 20)
        Me._txtComms_2.TabIndex = 3
        '
        '_txtComms_4
        '
        Me._txtComms_4.AcceptsReturn = True
        Me._txtComms_4.BackColor = System.Drawing.SystemColors.Window
        Me._txtComms_4.Cursor = System.Windows.Forms.Cursors.IBeam
        Me._txtComms_4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._txtComms_4.ForeColor = System.Drawing.SystemColors.WindowText
        Me._txtComms_4.Location = New System.Drawing.Point(160, 120)
        Me._txtComms_4.MaxLength = 3
        Me._txtComms_4.Name = "_txtComms_4"
        Me._txtComms_4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._txtComms_4.Size = New System.Drawing.Size(49, 20)
        Me._txtComms_4.TabIndex = 5
        '
        '_txtComms_3
        '
        Me._txtComms_3.AcceptsReturn = True
        Me._txtComms_3.BackColor = System.Drawing.SystemColors.Window
        Me._txtComms_3.Cursor = System.Windows.Forms.Cursors.IBeam
        Me._txtComms_3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._txtComms_3.ForeColor = System.Drawing.SystemColors.WindowText
        Me._txtComms_3.Location = New System.Drawing.Point(160, 96)
        Me._txtComms_3.MaxLength = 3
        Me._txtComms_3.Name = "_txtComms_3"
        Me._txtComms_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._txtComms_3.Size = New System.Drawing.Size(49, 20)
        Me._txtComms_3.TabIndex = 4
        '
        '_txtComms_1
        '
        Me._txtComms_1.AcceptsReturn = True
        Me._txtComms_1.BackColor = System.Drawing.SystemColors.Window
        Me._txtComms_1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me._txtComms_1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._txtComms_1.ForeColor = System.Drawing.SystemColors.WindowText
        Me._txtComms_1.Location = New System.Drawing.Point(160, 48)
        Me._txtComms_1.MaxLength = 3
        Me._txtComms_1.Name = "_txtComms_1"
        Me._txtComms_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._txtComms_1.Size = New System.Drawing.Size(49, 20)
        Me._txtComms_1.TabIndex = 2
        '
        '_txtComms_0
        '
        Me._txtComms_0.AcceptsReturn = True
        Me._txtComms_0.BackColor = System.Drawing.SystemColors.Window
        Me._txtComms_0.Cursor = System.Windows.Forms.Cursors.IBeam
        Me._txtComms_0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._txtComms_0.ForeColor = System.Drawing.SystemColors.WindowText
        Me._txtComms_0.Location = New System.Drawing.Point(160, 24)
        Me._txtComms_0.MaxLength = 3
        Me._txtComms_0.Name = "_txtComms_0"
        Me._txtComms_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._txtComms_0.Size = New System.Drawing.Size(49, 20)
        Me._txtComms_0.TabIndex = 1
        '
        'Label20
        '
        Me.Label20.BackColor = System.Drawing.SystemColors.Control
        Me.Label20.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label20.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label20.Location = New System.Drawing.Point(216, 54)
        Me.Label20.Name = "Label20"
        Me.Label20.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label20.Size = New System.Drawing.Size(89, 17)
        Me.Label20.TabIndex = 45
        Me.Label20.Text = "(Seconds)"
        '
        '_Label19_0
        '
        Me._Label19_0.BackColor = System.Drawing.SystemColors.Control
        Me._Label19_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label19_0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Label19_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label19_0.Location = New System.Drawing.Point(216, 27)
        Me._Label19_0.Name = "_Label19_0"
        Me._Label19_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label19_0.Size = New System.Drawing.Size(97, 20)
        Me._Label19_0.TabIndex = 43
        Me._Label19_0.Text = "(Seconds)"
        '
        'Label18
        '
        Me.Label18.BackColor = System.Drawing.SystemColors.Control
        Me.Label18.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label18.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label18.Location = New System.Drawing.Point(8, 72)
        Me.Label18.Name = "Label18"
        Me.Label18.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label18.Size = New System.Drawing.Size(145, 17)
        Me.Label18.TabIndex = 42
        Me.Label18.Text = "Connection Attempts"
        '
        'Label12
        '
        Me.Label12.BackColor = System.Drawing.SystemColors.Control
        Me.Label12.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label12.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label12.Location = New System.Drawing.Point(8, 48)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.Size = New System.Drawing.Size(145, 17)
        Me.Label12.TabIndex = 41
        Me.Label12.Text = "Read Packet Timeout"
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.SystemColors.Control
        Me.Label15.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label15.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label15.Location = New System.Drawing.Point(8, 24)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(193, 17)
        Me.Label15.TabIndex = 40
        Me.Label15.Text = "Single Character Timeout"
        '
        'Label17
        '
        Me.Label17.BackColor = System.Drawing.SystemColors.Control
        Me.Label17.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label17.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label17.Location = New System.Drawing.Point(8, 96)
        Me.Label17.Name = "Label17"
        Me.Label17.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label17.Size = New System.Drawing.Size(129, 17)
        Me.Label17.TabIndex = 39
        Me.Label17.Text = "Send Packet Attempts"
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.SystemColors.Control
        Me.Label16.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label16.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label16.Location = New System.Drawing.Point(8, 120)
        Me.Label16.Name = "Label16"
        Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label16.Size = New System.Drawing.Size(113, 17)
        Me.Label16.TabIndex = 38
        Me.Label16.Text = "Read Packet Attempts"
        '
        'TabStrip1
        '
        Me.TabStrip1.Controls.Add(Me.TabPage1)
        Me.TabStrip1.Controls.Add(Me.TabPage2)
        Me.TabStrip1.Controls.Add(Me.TabPage3)
        Me.TabStrip1.Controls.Add(Me.TabPage4)
        Me.TabStrip1.Location = New System.Drawing.Point(8, 8)
        Me.TabStrip1.Name = "TabStrip1"
        Me.TabStrip1.SelectedIndex = 0
        Me.TabStrip1.Size = New System.Drawing.Size(489, 538)
        Me.TabStrip1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.fraGeneral)
        Me.TabPage1.Location = New System.Drawing.Point(4, 23)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(481, 511)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.fraComms)
        Me.TabPage2.Location = New System.Drawing.Point(4, 23)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(481, 511)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Communications"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.fraClient)
        Me.TabPage3.Location = New System.Drawing.Point(4, 23)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(481, 511)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Client"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.fraLogging)
        Me.TabPage4.Location = New System.Drawing.Point(4, 23)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(481, 511)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Logging"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        '_Label19_1
        '
        Me._Label19_1.BackColor = System.Drawing.SystemColors.Control
        Me._Label19_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label19_1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Label19_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label19_1.Location = New System.Drawing.Point(248, 176)
        Me._Label19_1.Name = "_Label19_1"
        Me._Label19_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label19_1.Size = New System.Drawing.Size(97, 20)
        Me._Label19_1.TabIndex = 44
        Me._Label19_1.Text = "(Seconds)"
        '
        'ZontalkConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(505, 581)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdApply)
        Me.Controls.Add(Me.TabStrip1)
        Me.Controls.Add(Me._Label19_1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ZontalkConfig"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Zenvito Zontalk Client Configuration"
        Me.fraGeneral.ResumeLayout(False)
        Me.fraGeneral.PerformLayout()
        Me.fraClient.ResumeLayout(False)
        Me.fraClient.PerformLayout()
        Me.fraPublicKey.ResumeLayout(False)
        Me.fraPublicKey.PerformLayout()
        Me.fraLogging.ResumeLayout(False)
        Me.fraLog.ResumeLayout(False)
        Me.fraLog.PerformLayout()
        Me.fraComms.ResumeLayout(False)
        Me.Frame2.ResumeLayout(False)
        Me.Frame2.PerformLayout()
        Me.TabStrip1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
