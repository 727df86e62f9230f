<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TMSForm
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
        Me.lblDesc = New System.Windows.Forms.Label()
        Me.cboTmsType = New System.Windows.Forms.ComboBox()
        Me.btnTMS = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblDesc)
        Me.GroupBox1.Controls.Add(Me.cboTmsType)
        Me.GroupBox1.Location = New System.Drawing.Point(11, 10)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(417, 159)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select TMS Type"
        '
        'lblDesc
        '
        Me.lblDesc.Location = New System.Drawing.Point(6, 53)
        Me.lblDesc.Name = "lblDesc"
        Me.lblDesc.Size = New System.Drawing.Size(407, 103)
        Me.lblDesc.TabIndex = 1
        Me.lblDesc.Text = "Label1"
        '
        'cboTmsType
        '
        Me.cboTmsType.FormattingEnabled = True
        Me.cboTmsType.Location = New System.Drawing.Point(6, 29)
        Me.cboTmsType.Name = "cboTmsType"
        Me.cboTmsType.Size = New System.Drawing.Size(407, 21)
        Me.cboTmsType.TabIndex = 0
        '
        'btnTMS
        '
        Me.btnTMS.Location = New System.Drawing.Point(12, 175)
        Me.btnTMS.Name = "btnTMS"
        Me.btnTMS.Size = New System.Drawing.Size(143, 32)
        Me.btnTMS.TabIndex = 1
        Me.btnTMS.Text = "Run TMS Call"
        Me.btnTMS.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(278, 175)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(150, 32)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'TMSForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(437, 215)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnTMS)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "TMSForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TMS Call"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblDesc As System.Windows.Forms.Label
    Friend WithEvents cboTmsType As System.Windows.Forms.ComboBox
    Friend WithEvents btnTMS As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
