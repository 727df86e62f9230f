<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelfService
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
        Me.cmdAbortTransaction = New System.Windows.Forms.Button()
        Me.lstResults = New System.Windows.Forms.ListBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdAccept = New System.Windows.Forms.Button()
        Me.cmdVoiceDecline = New System.Windows.Forms.Button()
        Me.cmdVoiceAuthorise = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtAuthCode = New System.Windows.Forms.TextBox()
        Me.txtStatusMessage = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdProcess = New System.Windows.Forms.Button()
        Me.txtAmount = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtCustomerReceipt = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtmerchantReceipt = New System.Windows.Forms.TextBox()
        Me.chkPassportTech = New System.Windows.Forms.CheckBox()
        Me.cmdAuthorise = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdAuthorise)
        Me.GroupBox1.Controls.Add(Me.chkPassportTech)
        Me.GroupBox1.Controls.Add(Me.cmdAbortTransaction)
        Me.GroupBox1.Controls.Add(Me.lstResults)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.cmdClose)
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.cmdAccept)
        Me.GroupBox1.Controls.Add(Me.cmdVoiceDecline)
        Me.GroupBox1.Controls.Add(Me.cmdVoiceAuthorise)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtAuthCode)
        Me.GroupBox1.Controls.Add(Me.txtStatusMessage)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.cmdProcess)
        Me.GroupBox1.Controls.Add(Me.txtAmount)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(410, 575)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Process Transaction"
        '
        'cmdAbortTransaction
        '
        Me.cmdAbortTransaction.Location = New System.Drawing.Point(21, 186)
        Me.cmdAbortTransaction.Name = "cmdAbortTransaction"
        Me.cmdAbortTransaction.Size = New System.Drawing.Size(188, 23)
        Me.cmdAbortTransaction.TabIndex = 25
        Me.cmdAbortTransaction.Text = "AbortTransaction"
        Me.cmdAbortTransaction.UseVisualStyleBackColor = True
        '
        'lstResults
        '
        Me.lstResults.BackColor = System.Drawing.SystemColors.Window
        Me.lstResults.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstResults.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstResults.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstResults.ItemHeight = 15
        Me.lstResults.Location = New System.Drawing.Point(18, 276)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstResults.ScrollAlwaysVisible = True
        Me.lstResults.Size = New System.Drawing.Size(370, 289)
        Me.lstResults.TabIndex = 24
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(18, 260)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(114, 104)
        Me.Label5.TabIndex = 23
        Me.Label5.Text = "Results"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(263, 199)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(125, 23)
        Me.cmdClose.TabIndex = 7
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(263, 170)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(125, 23)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "Reverse Transaction"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdAccept
        '
        Me.cmdAccept.Location = New System.Drawing.Point(263, 141)
        Me.cmdAccept.Name = "cmdAccept"
        Me.cmdAccept.Size = New System.Drawing.Size(125, 23)
        Me.cmdAccept.TabIndex = 5
        Me.cmdAccept.Text = "Accept Transaction"
        Me.cmdAccept.UseVisualStyleBackColor = True
        '
        'cmdVoiceDecline
        '
        Me.cmdVoiceDecline.Location = New System.Drawing.Point(263, 112)
        Me.cmdVoiceDecline.Name = "cmdVoiceDecline"
        Me.cmdVoiceDecline.Size = New System.Drawing.Size(125, 23)
        Me.cmdVoiceDecline.TabIndex = 4
        Me.cmdVoiceDecline.Text = "Voice AuthDecline"
        Me.cmdVoiceDecline.UseVisualStyleBackColor = True
        '
        'cmdVoiceAuthorise
        '
        Me.cmdVoiceAuthorise.Location = New System.Drawing.Point(263, 83)
        Me.cmdVoiceAuthorise.Name = "cmdVoiceAuthorise"
        Me.cmdVoiceAuthorise.Size = New System.Drawing.Size(125, 23)
        Me.cmdVoiceAuthorise.TabIndex = 3
        Me.cmdVoiceAuthorise.Text = "Voice AuthAuthorise"
        Me.cmdVoiceAuthorise.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(19, 88)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(85, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Enter Auth Code"
        '
        'txtAuthCode
        '
        Me.txtAuthCode.Location = New System.Drawing.Point(109, 88)
        Me.txtAuthCode.Name = "txtAuthCode"
        Me.txtAuthCode.Size = New System.Drawing.Size(100, 20)
        Me.txtAuthCode.TabIndex = 2
        '
        'txtStatusMessage
        '
        Me.txtStatusMessage.Location = New System.Drawing.Point(18, 228)
        Me.txtStatusMessage.Name = "txtStatusMessage"
        Me.txtStatusMessage.Size = New System.Drawing.Size(370, 20)
        Me.txtStatusMessage.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 212)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Status Message"
        '
        'cmdProcess
        '
        Me.cmdProcess.Location = New System.Drawing.Point(263, 24)
        Me.cmdProcess.Name = "cmdProcess"
        Me.cmdProcess.Size = New System.Drawing.Size(125, 23)
        Me.cmdProcess.TabIndex = 2
        Me.cmdProcess.Text = "Process Transaction"
        Me.cmdProcess.UseVisualStyleBackColor = True
        '
        'txtAmount
        '
        Me.txtAmount.Location = New System.Drawing.Point(109, 54)
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.Size = New System.Drawing.Size(100, 20)
        Me.txtAmount.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 54)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Enter Amount"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.txtCustomerReceipt)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtmerchantReceipt)
        Me.GroupBox2.Location = New System.Drawing.Point(423, 10)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(440, 569)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Receipts"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(15, 295)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(91, 13)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Customer Receipt"
        '
        'txtCustomerReceipt
        '
        Me.txtCustomerReceipt.Location = New System.Drawing.Point(14, 308)
        Me.txtCustomerReceipt.Multiline = True
        Me.txtCustomerReceipt.Name = "txtCustomerReceipt"
        Me.txtCustomerReceipt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtCustomerReceipt.Size = New System.Drawing.Size(412, 251)
        Me.txtCustomerReceipt.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(92, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Merchent Receipt"
        '
        'txtmerchantReceipt
        '
        Me.txtmerchantReceipt.Location = New System.Drawing.Point(14, 35)
        Me.txtmerchantReceipt.Multiline = True
        Me.txtmerchantReceipt.Name = "txtmerchantReceipt"
        Me.txtmerchantReceipt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtmerchantReceipt.Size = New System.Drawing.Size(412, 250)
        Me.txtmerchantReceipt.TabIndex = 0
        '
        'chkPassportTech
        '
        Me.chkPassportTech.AutoSize = True
        Me.chkPassportTech.Location = New System.Drawing.Point(22, 24)
        Me.chkPassportTech.Name = "chkPassportTech"
        Me.chkPassportTech.Size = New System.Drawing.Size(125, 17)
        Me.chkPassportTech.TabIndex = 26
        Me.chkPassportTech.Text = "Passport Tech Mode"
        Me.chkPassportTech.UseVisualStyleBackColor = True
        '
        'cmdAuthorise
        '
        Me.cmdAuthorise.Location = New System.Drawing.Point(263, 54)
        Me.cmdAuthorise.Name = "cmdAuthorise"
        Me.cmdAuthorise.Size = New System.Drawing.Size(125, 23)
        Me.cmdAuthorise.TabIndex = 3
        Me.cmdAuthorise.Text = "Authorise Transaction"
        Me.cmdAuthorise.UseVisualStyleBackColor = True
        '
        'frmSelfService
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(875, 591)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelfService"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Self Service Tester"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdAccept As System.Windows.Forms.Button
    Friend WithEvents cmdVoiceDecline As System.Windows.Forms.Button
    Friend WithEvents cmdVoiceAuthorise As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtAuthCode As System.Windows.Forms.TextBox
    Friend WithEvents txtStatusMessage As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdProcess As System.Windows.Forms.Button
    Friend WithEvents txtAmount As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents lstResults As System.Windows.Forms.ListBox
    Public WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtCustomerReceipt As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtmerchantReceipt As System.Windows.Forms.TextBox
    Friend WithEvents cmdAbortTransaction As System.Windows.Forms.Button
    Friend WithEvents cmdAuthorise As System.Windows.Forms.Button
    Friend WithEvents chkPassportTech As System.Windows.Forms.CheckBox
End Class
