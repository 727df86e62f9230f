<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BarcodeTester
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtConfigFile = New System.Windows.Forms.TextBox()
        Me.txtMerchantId = New System.Windows.Forms.TextBox()
        Me.txtClientId = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtSessionId = New System.Windows.Forms.TextBox()
        Me.cmdStart = New System.Windows.Forms.Button()
        Me.cmdRestart = New System.Windows.Forms.Button()
        Me.cmdStop = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.lstBarcodes = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "PrClient config file"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Merchant ID"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 67)
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Client ID"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 93)
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Password"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 119)
        Me.Label5.Name = "Label5"
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Session ID"
        '
        'txtConfigFile
        '
        Me.txtConfigFile.Location = New System.Drawing.Point(130, 12)
        Me.txtConfigFile.Name = "txtConfigFile"
        Me.txtConfigFile.Size = New System.Drawing.Size(250, 20)
        Me.txtConfigFile.TabIndex = 5
        '
        'txtMerchantId
        '
        Me.txtMerchantId.Location = New System.Drawing.Point(130, 38)
        Me.txtMerchantId.Name = "txtMerchantId"
        Me.txtMerchantId.Size = New System.Drawing.Size(130, 20)
        Me.txtMerchantId.TabIndex = 6
        '
        'txtClientId
        '
        Me.txtClientId.Location = New System.Drawing.Point(130, 64)
        Me.txtClientId.Name = "txtClientId"
        Me.txtClientId.Size = New System.Drawing.Size(130, 20)
        Me.txtClientId.TabIndex = 7
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(130, 90)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(130, 20)
        Me.txtPassword.TabIndex = 8
        '
        'txtSessionId
        '
        Me.txtSessionId.Location = New System.Drawing.Point(130, 116)
        Me.txtSessionId.Name = "txtSessionId"
        Me.txtSessionId.Size = New System.Drawing.Size(130, 20)
        Me.txtSessionId.TabIndex = 9
        '
        'cmdStart
        '
        Me.cmdStart.Location = New System.Drawing.Point(400, 12)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(110, 23)
        Me.cmdStart.TabIndex = 10
        Me.cmdStart.Text = "Start Scanner"
        Me.cmdStart.UseVisualStyleBackColor = True
        '
        'cmdRestart
        '
        Me.cmdRestart.Location = New System.Drawing.Point(400, 41)
        Me.cmdRestart.Name = "cmdRestart"
        Me.cmdRestart.Size = New System.Drawing.Size(110, 23)
        Me.cmdRestart.TabIndex = 11
        Me.cmdRestart.Text = "Restart Scanner"
        Me.cmdRestart.UseVisualStyleBackColor = True
        '
        'cmdStop
        '
        Me.cmdStop.Location = New System.Drawing.Point(400, 70)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.Size = New System.Drawing.Size(110, 23)
        Me.cmdStop.TabIndex = 12
        Me.cmdStop.Text = "Stop Scanner"
        Me.cmdStop.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(400, 116)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(110, 23)
        Me.cmdClose.TabIndex = 13
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'lstBarcodes
        '
        Me.lstBarcodes.Location = New System.Drawing.Point(12, 150)
        Me.lstBarcodes.Name = "lstBarcodes"
        Me.lstBarcodes.Size = New System.Drawing.Size(498, 160)
        Me.lstBarcodes.TabIndex = 14
        '
        'BarcodeTester
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(522, 322)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtConfigFile)
        Me.Controls.Add(Me.txtMerchantId)
        Me.Controls.Add(Me.txtClientId)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtSessionId)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.cmdRestart)
        Me.Controls.Add(Me.cmdStop)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lstBarcodes)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BarcodeTester"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Barcode Tester"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtConfigFile As System.Windows.Forms.TextBox
    Friend WithEvents txtMerchantId As System.Windows.Forms.TextBox
    Friend WithEvents txtClientId As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtSessionId As System.Windows.Forms.TextBox
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents cmdRestart As System.Windows.Forms.Button
    Friend WithEvents cmdStop As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lstBarcodes As System.Windows.Forms.ListBox
End Class
