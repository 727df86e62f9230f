<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaxFree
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.buttonIssue = New System.Windows.Forms.Button()
        Me.buttonRePrint = New System.Windows.Forms.Button()
        Me.buttonVoid = New System.Windows.Forms.Button()
        Me.buttonAny = New System.Windows.Forms.Button()
        Me.lstResults = New System.Windows.Forms.ListBox()
        Me.cmdRemoveProduct = New System.Windows.Forms.Button()
        Me.cmdAddProduct = New System.Windows.Forms.Button()
        Me.lstProducts = New System.Windows.Forms.ListBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtFormNumber = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.buttonClose = New System.Windows.Forms.Button()
        Me.txtAmount = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtTransRef = New System.Windows.Forms.TextBox()
        Me.cmdCalc = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'buttonIssue
        '
        Me.buttonIssue.Location = New System.Drawing.Point(490, 60)
        Me.buttonIssue.Name = "buttonIssue"
        Me.buttonIssue.Size = New System.Drawing.Size(97, 25)
        Me.buttonIssue.TabIndex = 7
        Me.buttonIssue.Text = "Issue Form"
        Me.buttonIssue.UseVisualStyleBackColor = True
        '
        'buttonRePrint
        '
        Me.buttonRePrint.Location = New System.Drawing.Point(490, 91)
        Me.buttonRePrint.Name = "buttonRePrint"
        Me.buttonRePrint.Size = New System.Drawing.Size(97, 25)
        Me.buttonRePrint.TabIndex = 8
        Me.buttonRePrint.Text = "RePrint Form"
        Me.buttonRePrint.UseVisualStyleBackColor = True
        '
        'buttonVoid
        '
        Me.buttonVoid.Location = New System.Drawing.Point(490, 122)
        Me.buttonVoid.Name = "buttonVoid"
        Me.buttonVoid.Size = New System.Drawing.Size(97, 25)
        Me.buttonVoid.TabIndex = 9
        Me.buttonVoid.Text = "Void Form"
        Me.buttonVoid.UseVisualStyleBackColor = True
        '
        'buttonAny
        '
        Me.buttonAny.Location = New System.Drawing.Point(490, 29)
        Me.buttonAny.Name = "buttonAny"
        Me.buttonAny.Size = New System.Drawing.Size(97, 25)
        Me.buttonAny.TabIndex = 6
        Me.buttonAny.Text = "Any Option"
        Me.buttonAny.UseVisualStyleBackColor = True
        '
        'lstResults
        '
        Me.lstResults.BackColor = System.Drawing.SystemColors.Window
        Me.lstResults.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstResults.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstResults.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstResults.ItemHeight = 15
        Me.lstResults.Location = New System.Drawing.Point(15, 229)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstResults.Size = New System.Drawing.Size(576, 154)
        Me.lstResults.TabIndex = 27
        '
        'cmdRemoveProduct
        '
        Me.cmdRemoveProduct.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemoveProduct.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemoveProduct.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemoveProduct.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemoveProduct.Location = New System.Drawing.Point(347, 45)
        Me.cmdRemoveProduct.Name = "cmdRemoveProduct"
        Me.cmdRemoveProduct.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemoveProduct.Size = New System.Drawing.Size(97, 25)
        Me.cmdRemoveProduct.TabIndex = 3
        Me.cmdRemoveProduct.Text = "Remove Product"
        Me.cmdRemoveProduct.UseVisualStyleBackColor = False
        '
        'cmdAddProduct
        '
        Me.cmdAddProduct.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddProduct.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddProduct.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddProduct.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddProduct.Location = New System.Drawing.Point(347, 12)
        Me.cmdAddProduct.Name = "cmdAddProduct"
        Me.cmdAddProduct.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddProduct.Size = New System.Drawing.Size(97, 25)
        Me.cmdAddProduct.TabIndex = 2
        Me.cmdAddProduct.Text = "Add Product"
        Me.cmdAddProduct.UseVisualStyleBackColor = False
        '
        'lstProducts
        '
        Me.lstProducts.BackColor = System.Drawing.SystemColors.Window
        Me.lstProducts.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstProducts.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstProducts.Location = New System.Drawing.Point(15, 29)
        Me.lstProducts.Name = "lstProducts"
        Me.lstProducts.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstProducts.Size = New System.Drawing.Size(297, 43)
        Me.lstProducts.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(15, 209)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(161, 17)
        Me.Label5.TabIndex = 26
        Me.Label5.Text = "Results"
        '
        'txtFormNumber
        '
        Me.txtFormNumber.AcceptsReturn = True
        Me.txtFormNumber.BackColor = System.Drawing.SystemColors.Window
        Me.txtFormNumber.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFormNumber.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFormNumber.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFormNumber.Location = New System.Drawing.Point(18, 164)
        Me.txtFormNumber.MaxLength = 0
        Me.txtFormNumber.Name = "txtFormNumber"
        Me.txtFormNumber.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFormNumber.Size = New System.Drawing.Size(393, 20)
        Me.txtFormNumber.TabIndex = 5
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(15, 144)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(201, 17)
        Me.Label7.TabIndex = 32
        Me.Label7.Text = "Form Number"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(12, 9)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(257, 17)
        Me.Label4.TabIndex = 34
        Me.Label4.Text = "Taxfree Products"
        '
        'buttonClose
        '
        Me.buttonClose.Location = New System.Drawing.Point(494, 389)
        Me.buttonClose.Name = "buttonClose"
        Me.buttonClose.Size = New System.Drawing.Size(97, 25)
        Me.buttonClose.TabIndex = 10
        Me.buttonClose.Text = "Close"
        Me.buttonClose.UseVisualStyleBackColor = True
        '
        'txtAmount
        '
        Me.txtAmount.AcceptsReturn = True
        Me.txtAmount.BackColor = System.Drawing.SystemColors.Window
        Me.txtAmount.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtAmount.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtAmount.Location = New System.Drawing.Point(147, 88)
        Me.txtAmount.MaxLength = 0
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtAmount.Size = New System.Drawing.Size(97, 20)
        Me.txtAmount.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(12, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(111, 17)
        Me.Label2.TabIndex = 37
        Me.Label2.Text = "Transaction Amount"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 120)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(116, 13)
        Me.Label1.TabIndex = 38
        Me.Label1.Text = "Transaction Reference"
        '
        'txtTransRef
        '
        Me.txtTransRef.Location = New System.Drawing.Point(147, 120)
        Me.txtTransRef.Name = "txtTransRef"
        Me.txtTransRef.Size = New System.Drawing.Size(100, 20)
        Me.txtTransRef.TabIndex = 39
        '
        'cmdCalc
        '
        Me.cmdCalc.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCalc.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCalc.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCalc.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCalc.Location = New System.Drawing.Point(307, 86)
        Me.cmdCalc.Name = "cmdCalc"
        Me.cmdCalc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCalc.Size = New System.Drawing.Size(137, 25)
        Me.cmdCalc.TabIndex = 41
        Me.cmdCalc.Text = "Calculate from Products"
        Me.cmdCalc.UseVisualStyleBackColor = False
        '
        'TaxFree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(599, 426)
        Me.Controls.Add(Me.cmdCalc)
        Me.Controls.Add(Me.txtTransRef)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtAmount)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.buttonClose)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtFormNumber)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lstResults)
        Me.Controls.Add(Me.cmdRemoveProduct)
        Me.Controls.Add(Me.cmdAddProduct)
        Me.Controls.Add(Me.lstProducts)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.buttonAny)
        Me.Controls.Add(Me.buttonVoid)
        Me.Controls.Add(Me.buttonRePrint)
        Me.Controls.Add(Me.buttonIssue)
        Me.Name = "TaxFree"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Taxfree Tester"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents buttonIssue As System.Windows.Forms.Button
    Friend WithEvents buttonRePrint As System.Windows.Forms.Button
    Friend WithEvents buttonVoid As System.Windows.Forms.Button
    Friend WithEvents buttonAny As System.Windows.Forms.Button
    Public WithEvents lstResults As System.Windows.Forms.ListBox
    Public WithEvents cmdRemoveProduct As System.Windows.Forms.Button
    Public WithEvents cmdAddProduct As System.Windows.Forms.Button
    Public WithEvents lstProducts As System.Windows.Forms.ListBox
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents txtFormNumber As System.Windows.Forms.TextBox
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents buttonClose As System.Windows.Forms.Button
    Public WithEvents txtAmount As System.Windows.Forms.TextBox
    Public WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtTransRef As System.Windows.Forms.TextBox
    Public WithEvents cmdCalc As System.Windows.Forms.Button
End Class
