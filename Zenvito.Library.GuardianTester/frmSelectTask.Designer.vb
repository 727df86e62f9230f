<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmSelectTask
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
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cboTask As System.Windows.Forms.ComboBox
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSelectTask))
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.cmdOK = New System.Windows.Forms.Button()
		Me.cmdCancel = New System.Windows.Forms.Button()
		Me.Frame1 = New System.Windows.Forms.GroupBox()
		Me.cboTask = New System.Windows.Forms.ComboBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		ToolTip1.Active = True
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Text = "Select Task"
		Me.ClientSize = New System.Drawing.Size(312, 119)
		Me.Location = New System.Drawing.Point(3, 23)
		Me.Icon = CType(resources.GetObject("frmSelectTask.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ControlBox = True
		Me.Enabled = True
		Me.KeyPreview = False
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = True
		Me.HelpButton = False
		Me.WindowState = System.Windows.Forms.FormWindowState.Normal
		Me.Name = "frmSelectTask"
		cmdOK.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		cmdOK.Text = "&OK"
		cmdOK.Size = New System.Drawing.Size(113, 25)
		cmdOK.Location = New System.Drawing.Point(192, 88)
		cmdOK.TabIndex = 2
		cmdOK.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		cmdOK.BackColor = System.Drawing.SystemColors.Control
		cmdOK.CausesValidation = True
		cmdOK.Enabled = True
		cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		cmdOK.Cursor = System.Windows.Forms.Cursors.Default
		cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		cmdOK.TabStop = True
		cmdOK.Name = "cmdOK"
		cmdCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		cmdCancel.Text = "&Cancel"
		cmdCancel.Size = New System.Drawing.Size(113, 25)
		cmdCancel.Location = New System.Drawing.Point(72, 88)
		cmdCancel.TabIndex = 1
		cmdCancel.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		cmdCancel.BackColor = System.Drawing.SystemColors.Control
		cmdCancel.CausesValidation = True
		cmdCancel.Enabled = True
		cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		cmdCancel.TabStop = True
		cmdCancel.Name = "cmdCancel"
		Frame1.Size = New System.Drawing.Size(297, 81)
		Frame1.Location = New System.Drawing.Point(8, 0)
		Frame1.TabIndex = 0
		Frame1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Frame1.BackColor = System.Drawing.SystemColors.Control
		Frame1.Enabled = True
		Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Frame1.Visible = True
		Frame1.Padding = New System.Windows.Forms.Padding(0)
		Frame1.Name = "Frame1"
		cboTask.Size = New System.Drawing.Size(281, 21)
		cboTask.Location = New System.Drawing.Point(8, 40)
		cboTask.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		cboTask.TabIndex = 4
		cboTask.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		cboTask.BackColor = System.Drawing.SystemColors.Window
		cboTask.CausesValidation = True
		cboTask.Enabled = True
		cboTask.ForeColor = System.Drawing.SystemColors.WindowText
		cboTask.IntegralHeight = True
		cboTask.Cursor = System.Windows.Forms.Cursors.Default
		cboTask.RightToLeft = System.Windows.Forms.RightToLeft.No
		cboTask.Sorted = False
		cboTask.TabStop = True
		cboTask.Visible = True
		cboTask.Name = "cboTask"
		Label1.Text = "Select task to run"
		Label1.Size = New System.Drawing.Size(185, 17)
		Label1.Location = New System.Drawing.Point(8, 24)
		Label1.TabIndex = 3
		Label1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Label1.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Label1.BackColor = System.Drawing.SystemColors.Control
		Label1.Enabled = True
		Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Label1.Cursor = System.Windows.Forms.Cursors.Default
		Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Label1.UseMnemonic = True
		Label1.Visible = True
		Label1.AutoSize = False
		Label1.BorderStyle = System.Windows.Forms.BorderStyle.None
		Label1.Name = "Label1"
		Me.Controls.Add(cmdOK)
		Me.Controls.Add(cmdCancel)
		Me.Controls.Add(Frame1)
		Frame1.Controls.Add(cboTask)
		Frame1.Controls.Add(Label1)
		Frame1.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region 
End Class
