<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomerValidation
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
        Me.chkCustomerPresent = New System.Windows.Forms.CheckBox()
        Me.chkCvv = New System.Windows.Forms.CheckBox()
        Me.txtPostCode = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdValidate = New System.Windows.Forms.Button()
        Me.lstResults = New System.Windows.Forms.ListBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtStatusMessage = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkCustomerPresent)
        Me.GroupBox1.Controls.Add(Me.chkCvv)
        Me.GroupBox1.Controls.Add(Me.txtPostCode)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.cmdValidate)
        Me.GroupBox1.Controls.Add(Me.lstResults)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.txtStatusMessage)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(555, 385)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'chkCustomerPresent
        '
        Me.chkCustomerPresent.AutoSize = True
        Me.chkCustomerPresent.Location = New System.Drawing.Point(406, 84)
        Me.chkCustomerPresent.Name = "chkCustomerPresent"
        Me.chkCustomerPresent.Size = New System.Drawing.Size(109, 17)
        Me.chkCustomerPresent.TabIndex = 33
        Me.chkCustomerPresent.Text = "Customer Present"
        Me.chkCustomerPresent.UseVisualStyleBackColor = True
        '
        'chkCvv
        '
        Me.chkCvv.AutoSize = True
        Me.chkCvv.Location = New System.Drawing.Point(405, 61)
        Me.chkCvv.Name = "chkCvv"
        Me.chkCvv.Size = New System.Drawing.Size(98, 17)
        Me.chkCvv.TabIndex = 32
        Me.chkCvv.Text = "Prompt for CVV"
        Me.chkCvv.UseVisualStyleBackColor = True
        '
        'txtPostCode
        '
        Me.txtPostCode.Location = New System.Drawing.Point(405, 34)
        Me.txtPostCode.Name = "txtPostCode"
        Me.txtPostCode.Size = New System.Drawing.Size(129, 20)
        Me.txtPostCode.TabIndex = 31
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(400, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 13)
        Me.Label1.TabIndex = 30
        Me.Label1.Text = "Post Code"
        '
        'cmdValidate
        '
        Me.cmdValidate.Location = New System.Drawing.Point(405, 123)
        Me.cmdValidate.Name = "cmdValidate"
        Me.cmdValidate.Size = New System.Drawing.Size(129, 23)
        Me.cmdValidate.TabIndex = 29
        Me.cmdValidate.Text = "Validate Customer"
        Me.cmdValidate.UseVisualStyleBackColor = True
        '
        'lstResults
        '
        Me.lstResults.BackColor = System.Drawing.SystemColors.Window
        Me.lstResults.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstResults.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstResults.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstResults.ItemHeight = 15
        Me.lstResults.Location = New System.Drawing.Point(18, 70)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstResults.ScrollAlwaysVisible = True
        Me.lstResults.Size = New System.Drawing.Size(370, 289)
        Me.lstResults.TabIndex = 28
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(15, 55)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(114, 104)
        Me.Label5.TabIndex = 27
        Me.Label5.Text = "Results"
        '
        'txtStatusMessage
        '
        Me.txtStatusMessage.Location = New System.Drawing.Point(18, 32)
        Me.txtStatusMessage.Name = "txtStatusMessage"
        Me.txtStatusMessage.Size = New System.Drawing.Size(370, 20)
        Me.txtStatusMessage.TabIndex = 26
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 13)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Status Message"
        '
        'CustomerValidation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(573, 392)
        Me.Controls.Add(Me.GroupBox1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CustomerValidation"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CustomerValidation"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdValidate As System.Windows.Forms.Button
    Public WithEvents lstResults As System.Windows.Forms.ListBox
    Public WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtStatusMessage As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkCvv As System.Windows.Forms.CheckBox
    Friend WithEvents txtPostCode As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkCustomerPresent As System.Windows.Forms.CheckBox
End Class
