<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmZontalkStatus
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
    Public WithEvents Command1 As System.Windows.Forms.Button
    Public WithEvents tmrStart As System.Windows.Forms.Timer
    Public WithEvents tmrUpdate As System.Windows.Forms.Timer
    Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Public WithEvents _txtZontalk_3 As System.Windows.Forms.TextBox
    Public WithEvents _txtZontalk_2 As System.Windows.Forms.TextBox
    Public WithEvents _txtZontalk_0 As System.Windows.Forms.TextBox
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmZontalkStatus))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Command1 = New System.Windows.Forms.Button()
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me._txtZontalk_3 = New System.Windows.Forms.TextBox()
        Me._txtZontalk_2 = New System.Windows.Forms.TextBox()
        Me._txtZontalk_0 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Command1
        '
        Me.Command1.BackColor = System.Drawing.SystemColors.Control
        Me.Command1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Command1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Command1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Command1.Location = New System.Drawing.Point(8, 113)
        Me.Command1.Name = "Command1"
        Me.Command1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Command1.Size = New System.Drawing.Size(137, 25)
        Me.Command1.TabIndex = 10
        Me.Command1.Text = "Cancel"
        Me.Command1.UseVisualStyleBackColor = False
        '
        'tmrStart
        '
        Me.tmrStart.Interval = 300
        '
        'tmrUpdate
        '
        Me.tmrUpdate.Interval = 1
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.ProgressBar1)
        Me.Frame1.Controls.Add(Me._txtZontalk_3)
        Me.Frame1.Controls.Add(Me._txtZontalk_2)
        Me.Frame1.Controls.Add(Me._txtZontalk_0)
        Me.Frame1.Controls.Add(Me.Label5)
        Me.Frame1.Controls.Add(Me.Label4)
        Me.Frame1.Controls.Add(Me.Label3)
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 0)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(427, 107)
        Me.Frame1.TabIndex = 0
        Me.Frame1.TabStop = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 78)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(409, 17)
        Me.ProgressBar1.TabIndex = 9
        '
        '_txtZontalk_3
        '
        Me._txtZontalk_3.AcceptsReturn = True
        Me._txtZontalk_3.BackColor = System.Drawing.SystemColors.Window
        Me._txtZontalk_3.Cursor = System.Windows.Forms.Cursors.IBeam
        Me._txtZontalk_3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._txtZontalk_3.ForeColor = System.Drawing.SystemColors.WindowText
        Me._txtZontalk_3.Location = New System.Drawing.Point(104, 42)
        Me._txtZontalk_3.MaxLength = 0
        Me._txtZontalk_3.Name = "_txtZontalk_3"
        Me._txtZontalk_3.ReadOnly = True
        Me._txtZontalk_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._txtZontalk_3.Size = New System.Drawing.Size(105, 20)
        Me._txtZontalk_3.TabIndex = 8
        '
        '_txtZontalk_2
        '
        Me._txtZontalk_2.AcceptsReturn = True
        Me._txtZontalk_2.BackColor = System.Drawing.SystemColors.Window
        Me._txtZontalk_2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me._txtZontalk_2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._txtZontalk_2.ForeColor = System.Drawing.SystemColors.WindowText
        Me._txtZontalk_2.Location = New System.Drawing.Point(104, 16)
        Me._txtZontalk_2.MaxLength = 0
        Me._txtZontalk_2.Name = "_txtZontalk_2"
        Me._txtZontalk_2.ReadOnly = True
        Me._txtZontalk_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._txtZontalk_2.Size = New System.Drawing.Size(313, 20)
        Me._txtZontalk_2.TabIndex = 6
        '
        '_txtZontalk_0
        '
        Me._txtZontalk_0.AcceptsReturn = True
        Me._txtZontalk_0.BackColor = System.Drawing.SystemColors.Window
        Me._txtZontalk_0.Cursor = System.Windows.Forms.Cursors.IBeam
        Me._txtZontalk_0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._txtZontalk_0.ForeColor = System.Drawing.SystemColors.WindowText
        Me._txtZontalk_0.Location = New System.Drawing.Point(104, 16)
        Me._txtZontalk_0.MaxLength = 0
        Me._txtZontalk_0.Name = "_txtZontalk_0"
        Me._txtZontalk_0.ReadOnly = True
        Me._txtZontalk_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._txtZontalk_0.Size = New System.Drawing.Size(313, 20)
        Me._txtZontalk_0.TabIndex = 4
        Me._txtZontalk_0.Visible = False
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(8, 39)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(90, 23)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Filesize (bytes)"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(8, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(49, 17)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Filename"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(8, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(73, 17)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Status"
        Me.Label3.Visible = False
        '
        'frmZontalkStatus
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(440, 148)
        Me.Controls.Add(Me.Command1)
        Me.Controls.Add(Me.Frame1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmZontalkStatus"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Download Status"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
