<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class SelectProfile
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
	Public WithEvents cmdSelect As System.Windows.Forms.Button
	Public WithEvents txtTid As System.Windows.Forms.TextBox
	Public WithEvents cboAppName As System.Windows.Forms.ComboBox
	Public WithEvents lstProfile As System.Windows.Forms.ListBox
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(SelectProfile))
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdSelect = New System.Windows.Forms.Button
		Me.Frame1 = New System.Windows.Forms.GroupBox
		Me.txtTid = New System.Windows.Forms.TextBox
		Me.cboAppName = New System.Windows.Forms.ComboBox
		Me.lstProfile = New System.Windows.Forms.ListBox
		Me.Label3 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.Frame1.SuspendLayout()
		Me.SuspendLayout()
		Me.ToolTip1.Active = True
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Text = "Select Zontalk Profile"
		Me.ClientSize = New System.Drawing.Size(376, 335)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.Icon = CType(resources.GetObject("frmSelectProfile.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ControlBox = True
		Me.Enabled = True
		Me.KeyPreview = False
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.HelpButton = False
		Me.WindowState = System.Windows.Forms.FormWindowState.Normal
		Me.Name = "frmSelectProfile"
		Me.cmdCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.cmdCancel.Text = "&Cancel"
		Me.cmdCancel.Size = New System.Drawing.Size(97, 25)
		Me.cmdCancel.Location = New System.Drawing.Point(272, 304)
		Me.cmdCancel.TabIndex = 4
		Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.CausesValidation = True
		Me.cmdCancel.Enabled = True
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.TabStop = True
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdSelect.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.cmdSelect.Text = "&Run Profile"
		Me.cmdSelect.Size = New System.Drawing.Size(97, 25)
		Me.cmdSelect.Location = New System.Drawing.Point(8, 304)
		Me.cmdSelect.TabIndex = 3
		Me.cmdSelect.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdSelect.BackColor = System.Drawing.SystemColors.Control
		Me.cmdSelect.CausesValidation = True
		Me.cmdSelect.Enabled = True
		Me.cmdSelect.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdSelect.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdSelect.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdSelect.TabStop = True
		Me.cmdSelect.Name = "cmdSelect"
		Me.Frame1.Size = New System.Drawing.Size(361, 289)
		Me.Frame1.Location = New System.Drawing.Point(8, 8)
		Me.Frame1.TabIndex = 5
		Me.Frame1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Enabled = True
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Visible = True
		Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
		Me.Frame1.Name = "Frame1"
		Me.txtTid.AutoSize = False
		Me.txtTid.Size = New System.Drawing.Size(129, 19)
		Me.txtTid.Location = New System.Drawing.Point(8, 256)
		Me.txtTid.MaxLength = 32
		Me.txtTid.TabIndex = 2
		Me.txtTid.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtTid.AcceptsReturn = True
		Me.txtTid.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		Me.txtTid.BackColor = System.Drawing.SystemColors.Window
		Me.txtTid.CausesValidation = True
		Me.txtTid.Enabled = True
		Me.txtTid.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtTid.HideSelection = True
		Me.txtTid.ReadOnly = False
		Me.txtTid.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtTid.MultiLine = False
		Me.txtTid.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtTid.ScrollBars = System.Windows.Forms.ScrollBars.None
		Me.txtTid.TabStop = True
		Me.txtTid.Visible = True
		Me.txtTid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.txtTid.Name = "txtTid"
		Me.cboAppName.Size = New System.Drawing.Size(345, 21)
		Me.cboAppName.Location = New System.Drawing.Point(8, 208)
		Me.cboAppName.TabIndex = 1
		Me.cboAppName.Text = "Combo1"
		Me.cboAppName.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboAppName.BackColor = System.Drawing.SystemColors.Window
		Me.cboAppName.CausesValidation = True
		Me.cboAppName.Enabled = True
		Me.cboAppName.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboAppName.IntegralHeight = True
		Me.cboAppName.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboAppName.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboAppName.Sorted = False
		Me.cboAppName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
		Me.cboAppName.TabStop = True
		Me.cboAppName.Visible = True
		Me.cboAppName.Name = "cboAppName"
		Me.lstProfile.Size = New System.Drawing.Size(345, 150)
		Me.lstProfile.Location = New System.Drawing.Point(8, 32)
		Me.lstProfile.TabIndex = 0
		Me.lstProfile.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lstProfile.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.lstProfile.BackColor = System.Drawing.SystemColors.Window
		Me.lstProfile.CausesValidation = True
		Me.lstProfile.Enabled = True
		Me.lstProfile.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lstProfile.IntegralHeight = True
		Me.lstProfile.Cursor = System.Windows.Forms.Cursors.Default
		Me.lstProfile.SelectionMode = System.Windows.Forms.SelectionMode.One
		Me.lstProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lstProfile.Sorted = False
		Me.lstProfile.TabStop = True
		Me.lstProfile.Visible = True
		Me.lstProfile.MultiColumn = False
		Me.lstProfile.Name = "lstProfile"
		Me.Label3.Text = "Zontalk Terminal ID"
		Me.Label3.Size = New System.Drawing.Size(257, 17)
		Me.Label3.Location = New System.Drawing.Point(8, 240)
		Me.Label3.TabIndex = 8
		Me.Label3.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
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
		Me.Label2.Text = "Zontalk Application Name"
		Me.Label2.Size = New System.Drawing.Size(233, 17)
		Me.Label2.Location = New System.Drawing.Point(8, 192)
		Me.Label2.TabIndex = 7
		Me.Label2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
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
		Me.Label1.Text = "Select Profile"
		Me.Label1.Size = New System.Drawing.Size(281, 17)
		Me.Label1.Location = New System.Drawing.Point(8, 16)
		Me.Label1.TabIndex = 6
		Me.Label1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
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
		Me.Controls.Add(cmdCancel)
		Me.Controls.Add(cmdSelect)
		Me.Controls.Add(Frame1)
		Me.Frame1.Controls.Add(txtTid)
		Me.Frame1.Controls.Add(cboAppName)
		Me.Frame1.Controls.Add(lstProfile)
		Me.Frame1.Controls.Add(Label3)
		Me.Frame1.Controls.Add(Label2)
		Me.Frame1.Controls.Add(Label1)
		Me.Frame1.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region 
End Class
