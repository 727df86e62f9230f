<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PTSerialConfig
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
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
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents chkAutobaud As System.Windows.Forms.CheckBox
	Public WithEvents cboFlowControl As System.Windows.Forms.ComboBox
	Public WithEvents cboStopbit As System.Windows.Forms.ComboBox
	Public WithEvents cboDatabits As System.Windows.Forms.ComboBox
	Public WithEvents cboParity As System.Windows.Forms.ComboBox
	Public WithEvents cboBaudRate As System.Windows.Forms.ComboBox
	Public WithEvents cboPort As System.Windows.Forms.ComboBox
	Public WithEvents Label6 As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PTSerialConfig))
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.chkAutobaud = New System.Windows.Forms.CheckBox()
        Me.cboFlowControl = New System.Windows.Forms.ComboBox()
        Me.cboStopbit = New System.Windows.Forms.ComboBox()
        Me.cboDatabits = New System.Windows.Forms.ComboBox()
        Me.cboParity = New System.Windows.Forms.ComboBox()
        Me.cboBaudRate = New System.Windows.Forms.ComboBox()
        Me.cboPort = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.Active = True
        '
        'frmPTSerialConfig
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Text = "Serial Settings"
        Me.ClientSize = New System.Drawing.Size(296, 240)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Icon = CType(resources.GetObject("frmPTSerialConfig.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ControlBox = True
        Me.Enabled = True
        Me.KeyPreview = False
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.HelpButton = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me.Name = "frmPTSerialConfig"
        '
        'cmdCancel
        '
        Me.cmdCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.Size = New System.Drawing.Size(89, 25)
        Me.cmdCancel.Location = New System.Drawing.Point(200, 208)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.CausesValidation = True
        Me.cmdCancel.Enabled = True
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.TabStop = True
        Me.cmdCancel.Name = "cmdCancel"
        '
        'cmdOK
        '
        Me.cmdOK.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.Size = New System.Drawing.Size(89, 25)
        Me.cmdOK.Location = New System.Drawing.Point(104, 208)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.CausesValidation = True
        Me.cmdOK.Enabled = True
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.TabStop = True
        Me.cmdOK.Name = "cmdOK"
        '
        'Frame1
        '
        Me.Frame1.Size = New System.Drawing.Size(281, 201)
        Me.Frame1.Location = New System.Drawing.Point(8, 0)
        Me.Frame1.TabIndex = 8
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Enabled = True
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Visible = True
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.Name = "Frame1"
        '
        'chkAutobaud
        '
        Me.chkAutobaud.Text = "Auto baud"
        Me.chkAutobaud.Size = New System.Drawing.Size(257, 17)
        Me.chkAutobaud.Location = New System.Drawing.Point(8, 176)
        Me.chkAutobaud.TabIndex = 15
        Me.chkAutobaud.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAutobaud.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkAutobaud.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.chkAutobaud.BackColor = System.Drawing.SystemColors.Control
        Me.chkAutobaud.CausesValidation = True
        Me.chkAutobaud.Enabled = True
        Me.chkAutobaud.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAutobaud.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAutobaud.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAutobaud.Appearance = System.Windows.Forms.Appearance.Normal
        Me.chkAutobaud.TabStop = True
        Me.chkAutobaud.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.chkAutobaud.Visible = True
        Me.chkAutobaud.Name = "chkAutobaud"
        '
        'cboFlowControl
        '
        Me.cboFlowControl.Size = New System.Drawing.Size(105, 21)
        Me.cboFlowControl.Location = New System.Drawing.Point(104, 144)
        Me.cboFlowControl.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFlowControl.TabIndex = 5
        Me.cboFlowControl.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboFlowControl.BackColor = System.Drawing.SystemColors.Window
        Me.cboFlowControl.CausesValidation = True
        Me.cboFlowControl.Enabled = True
        Me.cboFlowControl.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboFlowControl.IntegralHeight = True
        Me.cboFlowControl.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboFlowControl.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboFlowControl.Sorted = False
        Me.cboFlowControl.TabStop = True
        Me.cboFlowControl.Visible = True
        Me.cboFlowControl.Name = "cboFlowControl"
        '
        'cboStopbit
        '
        Me.cboStopbit.Size = New System.Drawing.Size(105, 21)
        Me.cboStopbit.Location = New System.Drawing.Point(104, 120)
        Me.cboStopbit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStopbit.TabIndex = 4
        Me.cboStopbit.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboStopbit.BackColor = System.Drawing.SystemColors.Window
        Me.cboStopbit.CausesValidation = True
        Me.cboStopbit.Enabled = True
        Me.cboStopbit.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboStopbit.IntegralHeight = True
        Me.cboStopbit.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboStopbit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboStopbit.Sorted = False
        Me.cboStopbit.TabStop = True
        Me.cboStopbit.Visible = True
        Me.cboStopbit.Name = "cboStopbit"
        '
        'cboDatabits
        '
        Me.cboDatabits.Size = New System.Drawing.Size(105, 21)
        Me.cboDatabits.Location = New System.Drawing.Point(104, 96)
        Me.cboDatabits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDatabits.TabIndex = 3
        Me.cboDatabits.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDatabits.BackColor = System.Drawing.SystemColors.Window
        Me.cboDatabits.CausesValidation = True
        Me.cboDatabits.Enabled = True
        Me.cboDatabits.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboDatabits.IntegralHeight = True
        Me.cboDatabits.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboDatabits.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboDatabits.Sorted = False
        Me.cboDatabits.TabStop = True
        Me.cboDatabits.Visible = True
        Me.cboDatabits.Name = "cboDatabits"
        '
        'cboParity
        '
        Me.cboParity.Size = New System.Drawing.Size(105, 21)
        Me.cboParity.Location = New System.Drawing.Point(104, 72)
        Me.cboParity.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboParity.TabIndex = 2
        Me.cboParity.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboParity.BackColor = System.Drawing.SystemColors.Window
        Me.cboParity.CausesValidation = True
        Me.cboParity.Enabled = True
        Me.cboParity.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboParity.IntegralHeight = True
        Me.cboParity.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboParity.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboParity.Sorted = False
        Me.cboParity.TabStop = True
        Me.cboParity.Visible = True
        Me.cboParity.Name = "cboParity"
        '
        'cboBaudRate
        '
        Me.cboBaudRate.Size = New System.Drawing.Size(105, 21)
        Me.cboBaudRate.Location = New System.Drawing.Point(104, 48)
        Me.cboBaudRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBaudRate.TabIndex = 1
        Me.cboBaudRate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboBaudRate.BackColor = System.Drawing.SystemColors.Window
        Me.cboBaudRate.CausesValidation = True
        Me.cboBaudRate.Enabled = True
        Me.cboBaudRate.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboBaudRate.IntegralHeight = True
        Me.cboBaudRate.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboBaudRate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboBaudRate.Sorted = False
        Me.cboBaudRate.TabStop = True
        Me.cboBaudRate.Visible = True
        Me.cboBaudRate.Name = "cboBaudRate"
        '
        'cboPort
        '
        Me.cboPort.Size = New System.Drawing.Size(105, 21)
        Me.cboPort.Location = New System.Drawing.Point(104, 24)
        Me.cboPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPort.TabIndex = 0
        Me.cboPort.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPort.BackColor = System.Drawing.SystemColors.Window
        Me.cboPort.CausesValidation = True
        Me.cboPort.Enabled = True
        Me.cboPort.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboPort.IntegralHeight = True
        Me.cboPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboPort.Sorted = False
        Me.cboPort.TabStop = True
        Me.cboPort.Visible = True
        Me.cboPort.Name = "cboPort"
        '
        'Label6
        '
        Me.Label6.Text = "Flow Control"
        Me.Label6.Size = New System.Drawing.Size(89, 17)
        Me.Label6.Location = New System.Drawing.Point(8, 144)
        Me.Label6.TabIndex = 14
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Enabled = True
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.UseMnemonic = True
        Me.Label6.Visible = True
        Me.Label6.AutoSize = False
        Me.Label6.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label6.Name = "Label6"
        '
        'Label5
        '
        Me.Label5.Text = "Stopbit"
        Me.Label5.Size = New System.Drawing.Size(73, 17)
        Me.Label5.Location = New System.Drawing.Point(8, 120)
        Me.Label5.TabIndex = 13
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Enabled = True
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.UseMnemonic = True
        Me.Label5.Visible = True
        Me.Label5.AutoSize = False
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label5.Name = "Label5"
        '
        'Label4
        '
        Me.Label4.Text = "Databits"
        Me.Label4.Size = New System.Drawing.Size(73, 17)
        Me.Label4.Location = New System.Drawing.Point(8, 96)
        Me.Label4.TabIndex = 12
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Enabled = True
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.UseMnemonic = True
        Me.Label4.Visible = True
        Me.Label4.AutoSize = False
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label4.Name = "Label4"
        '
        'Label3
        '
        Me.Label3.Text = "Parity"
        Me.Label3.Size = New System.Drawing.Size(73, 17)
        Me.Label3.Location = New System.Drawing.Point(8, 72)
        Me.Label3.TabIndex = 11
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Enabled = True
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.UseMnemonic = True
        Me.Label3.Visible = True
        Me.Label3.AutoSize = False
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label3.Name = "Label3"
        '
        'Label2
        '
        Me.Label2.Text = "Baud Rate"
        Me.Label2.Size = New System.Drawing.Size(81, 17)
        Me.Label2.Location = New System.Drawing.Point(8, 48)
        Me.Label2.TabIndex = 10
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Enabled = True
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.UseMnemonic = True
        Me.Label2.Visible = True
        Me.Label2.AutoSize = False
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label2.Name = "Label2"
        '
        'Label1
        '
        Me.Label1.Text = "COM Port "
        Me.Label1.Size = New System.Drawing.Size(105, 17)
        Me.Label1.Location = New System.Drawing.Point(8, 24)
        Me.Label1.TabIndex = 9
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Enabled = True
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.UseMnemonic = True
        Me.Label1.Visible = True
        Me.Label1.AutoSize = False
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label1.Name = "Label1"
        '
        'PTSerialConfig
        '
        Me.Controls.Add(cmdCancel)
        Me.Controls.Add(cmdOK)
        Me.Controls.Add(Frame1)
        Me.Frame1.Controls.Add(chkAutobaud)
        Me.Frame1.Controls.Add(cboFlowControl)
        Me.Frame1.Controls.Add(cboStopbit)
        Me.Frame1.Controls.Add(cboDatabits)
        Me.Frame1.Controls.Add(cboParity)
        Me.Frame1.Controls.Add(cboBaudRate)
        Me.Frame1.Controls.Add(cboPort)
        Me.Frame1.Controls.Add(Label6)
        Me.Frame1.Controls.Add(Label5)
        Me.Frame1.Controls.Add(Label4)
        Me.Frame1.Controls.Add(Label3)
        Me.Frame1.Controls.Add(Label2)
        Me.Frame1.Controls.Add(Label1)
        Me.Frame1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
#End Region
End Class
