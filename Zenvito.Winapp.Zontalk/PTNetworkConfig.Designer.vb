<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class PTNetworkConfig
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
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
    Public WithEvents txtConnTimeout As System.Windows.Forms.TextBox
    Public WithEvents chkNonBlock As System.Windows.Forms.CheckBox
    Public WithEvents Label29 As System.Windows.Forms.Label
    Public WithEvents Label28 As System.Windows.Forms.Label
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
#End Region 
#Region "Windows Form Designer generated code "
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PTNetworkConfig))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.fraConnection = New System.Windows.Forms.GroupBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.txtConnTimeout = New System.Windows.Forms.TextBox
        Me.chkNonBlock = New System.Windows.Forms.CheckBox
        Me.Label29 = New System.Windows.Forms.Label
        Me.Label28 = New System.Windows.Forms.Label
        Me.txtIP1 = New System.Windows.Forms.TextBox
        Me.txtIP2 = New System.Windows.Forms.TextBox
        Me.txtIP3 = New System.Windows.Forms.TextBox
        Me.txtPort1 = New System.Windows.Forms.TextBox
        Me.txtPort2 = New System.Windows.Forms.TextBox
        Me.txtPort3 = New System.Windows.Forms.TextBox
        Me.Label21 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.Label24 = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me.fraConnection.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(200, 208)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(89, 25)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(104, 208)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(89, 25)
        Me.cmdOK.TabIndex = 8
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'fraConnection
        '
        Me.fraConnection.BackColor = System.Drawing.SystemColors.Control
        Me.fraConnection.Controls.Add(Me.Frame1)
        Me.fraConnection.Controls.Add(Me.txtIP1)
        Me.fraConnection.Controls.Add(Me.txtIP2)
        Me.fraConnection.Controls.Add(Me.txtIP3)
        Me.fraConnection.Controls.Add(Me.txtPort1)
        Me.fraConnection.Controls.Add(Me.txtPort2)
        Me.fraConnection.Controls.Add(Me.txtPort3)
        Me.fraConnection.Controls.Add(Me.Label21)
        Me.fraConnection.Controls.Add(Me.Label22)
        Me.fraConnection.Controls.Add(Me.Label23)
        Me.fraConnection.Controls.Add(Me.Label24)
        Me.fraConnection.Controls.Add(Me.Label25)
        Me.fraConnection.Controls.Add(Me.Label26)
        Me.fraConnection.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraConnection.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraConnection.Location = New System.Drawing.Point(8, 0)
        Me.fraConnection.Name = "fraConnection"
        Me.fraConnection.Padding = New System.Windows.Forms.Padding(0)
        Me.fraConnection.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraConnection.Size = New System.Drawing.Size(281, 201)
        Me.fraConnection.TabIndex = 10
        Me.fraConnection.TabStop = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.txtConnTimeout)
        Me.Frame1.Controls.Add(Me.chkNonBlock)
        Me.Frame1.Controls.Add(Me.Label29)
        Me.Frame1.Controls.Add(Me.Label28)
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 112)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(257, 57)
        Me.Frame1.TabIndex = 17
        Me.Frame1.TabStop = False
        '
        'txtConnTimeout
        '
        Me.txtConnTimeout.AcceptsReturn = True
        Me.txtConnTimeout.BackColor = System.Drawing.SystemColors.Window
        Me.txtConnTimeout.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtConnTimeout.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtConnTimeout.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtConnTimeout.Location = New System.Drawing.Point(134, 24)
        Me.txtConnTimeout.MaxLength = 2
        Me.txtConnTimeout.Name = "txtConnTimeout"
        Me.txtConnTimeout.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtConnTimeout.ShortcutsEnabled = False
        Me.txtConnTimeout.Size = New System.Drawing.Size(49, 20)
        Me.txtConnTimeout.TabIndex = 7
        '
        'chkNonBlock
        '
        Me.chkNonBlock.BackColor = System.Drawing.SystemColors.Control
        Me.chkNonBlock.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkNonBlock.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNonBlock.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkNonBlock.Location = New System.Drawing.Point(16, 0)
        Me.chkNonBlock.Name = "chkNonBlock"
        Me.chkNonBlock.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkNonBlock.Size = New System.Drawing.Size(185, 17)
        Me.chkNonBlock.TabIndex = 6
        Me.chkNonBlock.Text = "Use non-blocking socket creation"
        Me.chkNonBlock.UseVisualStyleBackColor = False
        '
        'Label29
        '
        Me.Label29.BackColor = System.Drawing.SystemColors.Control
        Me.Label29.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label29.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label29.Location = New System.Drawing.Point(189, 24)
        Me.Label29.Name = "Label29"
        Me.Label29.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label29.Size = New System.Drawing.Size(65, 17)
        Me.Label29.TabIndex = 19
        Me.Label29.Text = "(Seconds)"
        '
        'Label28
        '
        Me.Label28.BackColor = System.Drawing.SystemColors.Control
        Me.Label28.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label28.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label28.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label28.Location = New System.Drawing.Point(8, 24)
        Me.Label28.Name = "Label28"
        Me.Label28.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label28.Size = New System.Drawing.Size(120, 17)
        Me.Label28.TabIndex = 18
        Me.Label28.Text = "Connection Timeout"
        '
        'txtIP1
        '
        Me.txtIP1.AcceptsReturn = True
        Me.txtIP1.BackColor = System.Drawing.SystemColors.Window
        Me.txtIP1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtIP1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIP1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtIP1.Location = New System.Drawing.Point(80, 24)
        Me.txtIP1.MaxLength = 100
        Me.txtIP1.Name = "txtIP1"
        Me.txtIP1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtIP1.Size = New System.Drawing.Size(89, 20)
        Me.txtIP1.TabIndex = 0
        '
        'txtIP2
        '
        Me.txtIP2.AcceptsReturn = True
        Me.txtIP2.BackColor = System.Drawing.SystemColors.Window
        Me.txtIP2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtIP2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIP2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtIP2.Location = New System.Drawing.Point(80, 48)
        Me.txtIP2.MaxLength = 100
        Me.txtIP2.Name = "txtIP2"
        Me.txtIP2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtIP2.Size = New System.Drawing.Size(89, 20)
        Me.txtIP2.TabIndex = 1
        '
        'txtIP3
        '
        Me.txtIP3.AcceptsReturn = True
        Me.txtIP3.BackColor = System.Drawing.SystemColors.Window
        Me.txtIP3.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtIP3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIP3.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtIP3.Location = New System.Drawing.Point(80, 72)
        Me.txtIP3.MaxLength = 100
        Me.txtIP3.Name = "txtIP3"
        Me.txtIP3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtIP3.Size = New System.Drawing.Size(89, 20)
        Me.txtIP3.TabIndex = 2
        '
        'txtPort1
        '
        Me.txtPort1.AcceptsReturn = True
        Me.txtPort1.BackColor = System.Drawing.SystemColors.Window
        Me.txtPort1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPort1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPort1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPort1.Location = New System.Drawing.Point(216, 24)
        Me.txtPort1.MaxLength = 6
        Me.txtPort1.Name = "txtPort1"
        Me.txtPort1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPort1.ShortcutsEnabled = False
        Me.txtPort1.Size = New System.Drawing.Size(49, 20)
        Me.txtPort1.TabIndex = 3
        '
        'txtPort2
        '
        Me.txtPort2.AcceptsReturn = True
        Me.txtPort2.BackColor = System.Drawing.SystemColors.Window
        Me.txtPort2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPort2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPort2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPort2.Location = New System.Drawing.Point(216, 48)
        Me.txtPort2.MaxLength = 6
        Me.txtPort2.Name = "txtPort2"
        Me.txtPort2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPort2.ShortcutsEnabled = False
        Me.txtPort2.Size = New System.Drawing.Size(49, 20)
        Me.txtPort2.TabIndex = 4
        '
        'txtPort3
        '
        Me.txtPort3.AcceptsReturn = True
        Me.txtPort3.BackColor = System.Drawing.SystemColors.Window
        Me.txtPort3.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPort3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPort3.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPort3.Location = New System.Drawing.Point(216, 72)
        Me.txtPort3.MaxLength = 6
        Me.txtPort3.Name = "txtPort3"
        Me.txtPort3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPort3.ShortcutsEnabled = False
        Me.txtPort3.Size = New System.Drawing.Size(49, 20)
        Me.txtPort3.TabIndex = 5
        '
        'Label21
        '
        Me.Label21.BackColor = System.Drawing.SystemColors.Control
        Me.Label21.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label21.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label21.Location = New System.Drawing.Point(8, 24)
        Me.Label21.Name = "Label21"
        Me.Label21.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label21.Size = New System.Drawing.Size(121, 17)
        Me.Label21.TabIndex = 16
        Me.Label21.Text = "IP Address 1"
        '
        'Label22
        '
        Me.Label22.BackColor = System.Drawing.SystemColors.Control
        Me.Label22.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label22.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label22.Location = New System.Drawing.Point(8, 48)
        Me.Label22.Name = "Label22"
        Me.Label22.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label22.Size = New System.Drawing.Size(113, 17)
        Me.Label22.TabIndex = 15
        Me.Label22.Text = "IP Address 2"
        '
        'Label23
        '
        Me.Label23.BackColor = System.Drawing.SystemColors.Control
        Me.Label23.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label23.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label23.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label23.Location = New System.Drawing.Point(8, 72)
        Me.Label23.Name = "Label23"
        Me.Label23.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label23.Size = New System.Drawing.Size(113, 17)
        Me.Label23.TabIndex = 14
        Me.Label23.Text = "IP Address 3"
        '
        'Label24
        '
        Me.Label24.BackColor = System.Drawing.SystemColors.Control
        Me.Label24.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label24.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label24.Location = New System.Drawing.Point(176, 24)
        Me.Label24.Name = "Label24"
        Me.Label24.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label24.Size = New System.Drawing.Size(73, 17)
        Me.Label24.TabIndex = 13
        Me.Label24.Text = "Port 1"
        '
        'Label25
        '
        Me.Label25.BackColor = System.Drawing.SystemColors.Control
        Me.Label25.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label25.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label25.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label25.Location = New System.Drawing.Point(176, 48)
        Me.Label25.Name = "Label25"
        Me.Label25.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label25.Size = New System.Drawing.Size(41, 17)
        Me.Label25.TabIndex = 12
        Me.Label25.Text = "Port 2"
        '
        'Label26
        '
        Me.Label26.BackColor = System.Drawing.SystemColors.Control
        Me.Label26.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label26.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label26.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label26.Location = New System.Drawing.Point(176, 72)
        Me.Label26.Name = "Label26"
        Me.Label26.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label26.Size = New System.Drawing.Size(73, 17)
        Me.Label26.TabIndex = 11
        Me.Label26.Text = "Port 3"
        '
        'PTNetworkConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(296, 240)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.fraConnection)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PTNetworkConfig"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Network Settings"
        Me.fraConnection.ResumeLayout(False)
        Me.fraConnection.PerformLayout()
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents txtIP1 As System.Windows.Forms.TextBox
    Public WithEvents txtIP2 As System.Windows.Forms.TextBox
    Public WithEvents txtIP3 As System.Windows.Forms.TextBox
    Public WithEvents txtPort1 As System.Windows.Forms.TextBox
    Public WithEvents txtPort2 As System.Windows.Forms.TextBox
    Public WithEvents txtPort3 As System.Windows.Forms.TextBox
    Public WithEvents Label21 As System.Windows.Forms.Label
    Public WithEvents Label22 As System.Windows.Forms.Label
    Public WithEvents Label23 As System.Windows.Forms.Label
    Public WithEvents Label24 As System.Windows.Forms.Label
    Public WithEvents Label25 As System.Windows.Forms.Label
    Public WithEvents Label26 As System.Windows.Forms.Label
    Public WithEvents fraConnection As System.Windows.Forms.GroupBox
#End Region
End Class
