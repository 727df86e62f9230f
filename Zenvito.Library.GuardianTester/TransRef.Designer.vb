<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class TransRef
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Public WithEvents cmdOk As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents optAddinEnter As System.Windows.Forms.RadioButton
    Public WithEvents optEnterTransRef As System.Windows.Forms.RadioButton
    Public WithEvents optLastTransRef As System.Windows.Forms.RadioButton
    Public WithEvents txtTransRef As System.Windows.Forms.TextBox

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TransRef))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.optClientTransactionReference = New System.Windows.Forms.RadioButton()
        Me.txtClientTransactionReference = New System.Windows.Forms.TextBox()
        Me.optTransactionRRN = New System.Windows.Forms.RadioButton()
        Me.txtTransactionRRN = New System.Windows.Forms.TextBox()
        Me.chkTransactionLookup = New System.Windows.Forms.CheckBox()
        Me.optAddinEnter = New System.Windows.Forms.RadioButton()
        Me.optEnterTransRef = New System.Windows.Forms.RadioButton()
        Me.optLastTransRef = New System.Windows.Forms.RadioButton()
        Me.txtTransRef = New System.Windows.Forms.TextBox()
        Me.chkVoidRelatedTransactions = New System.Windows.Forms.CheckBox()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(277, 252)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(105, 25)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Text = "&OK"
        Me.cmdOk.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(166, 252)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(105, 25)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.chkVoidRelatedTransactions)
        Me.Frame1.Controls.Add(Me.optClientTransactionReference)
        Me.Frame1.Controls.Add(Me.txtClientTransactionReference)
        Me.Frame1.Controls.Add(Me.optTransactionRRN)
        Me.Frame1.Controls.Add(Me.txtTransactionRRN)
        Me.Frame1.Controls.Add(Me.chkTransactionLookup)
        Me.Frame1.Controls.Add(Me.optAddinEnter)
        Me.Frame1.Controls.Add(Me.optEnterTransRef)
        Me.Frame1.Controls.Add(Me.optLastTransRef)
        Me.Frame1.Controls.Add(Me.txtTransRef)
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 0)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(392, 246)
        Me.Frame1.TabIndex = 3
        Me.Frame1.TabStop = False
        '
        'optClientTransactionReference
        '
        Me.optClientTransactionReference.AutoSize = True
        Me.optClientTransactionReference.BackColor = System.Drawing.SystemColors.Control
        Me.optClientTransactionReference.Cursor = System.Windows.Forms.Cursors.Default
        Me.optClientTransactionReference.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optClientTransactionReference.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optClientTransactionReference.Location = New System.Drawing.Point(16, 143)
        Me.optClientTransactionReference.Name = "optClientTransactionReference"
        Me.optClientTransactionReference.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optClientTransactionReference.Size = New System.Drawing.Size(214, 20)
        Me.optClientTransactionReference.TabIndex = 12
        Me.optClientTransactionReference.TabStop = True
        Me.optClientTransactionReference.Text = "Cloud Client Transaction Ref:"
        Me.optClientTransactionReference.UseVisualStyleBackColor = False
        '
        'txtClientTransactionReference
        '
        Me.txtClientTransactionReference.AcceptsReturn = True
        Me.txtClientTransactionReference.BackColor = System.Drawing.SystemColors.Window
        Me.txtClientTransactionReference.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtClientTransactionReference.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtClientTransactionReference.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtClientTransactionReference.Location = New System.Drawing.Point(210, 143)
        Me.txtClientTransactionReference.MaxLength = 0
        Me.txtClientTransactionReference.Name = "txtClientTransactionReference"
        Me.txtClientTransactionReference.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtClientTransactionReference.Size = New System.Drawing.Size(163, 23)
        Me.txtClientTransactionReference.TabIndex = 11
        '
        'optTransactionRRN
        '
        Me.optTransactionRRN.AutoSize = True
        Me.optTransactionRRN.BackColor = System.Drawing.SystemColors.Control
        Me.optTransactionRRN.Cursor = System.Windows.Forms.Cursors.Default
        Me.optTransactionRRN.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optTransactionRRN.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optTransactionRRN.Location = New System.Drawing.Point(16, 112)
        Me.optTransactionRRN.Name = "optTransactionRRN"
        Me.optTransactionRRN.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optTransactionRRN.Size = New System.Drawing.Size(136, 20)
        Me.optTransactionRRN.TabIndex = 10
        Me.optTransactionRRN.TabStop = True
        Me.optTransactionRRN.Text = "Transaction RRN"
        Me.optTransactionRRN.UseVisualStyleBackColor = False
        '
        'txtTransactionRRN
        '
        Me.txtTransactionRRN.AcceptsReturn = True
        Me.txtTransactionRRN.BackColor = System.Drawing.SystemColors.Window
        Me.txtTransactionRRN.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTransactionRRN.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTransactionRRN.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTransactionRRN.Location = New System.Drawing.Point(211, 111)
        Me.txtTransactionRRN.MaxLength = 0
        Me.txtTransactionRRN.Name = "txtTransactionRRN"
        Me.txtTransactionRRN.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTransactionRRN.Size = New System.Drawing.Size(163, 23)
        Me.txtTransactionRRN.TabIndex = 9
        '
        'chkTransactionLookup
        '
        Me.chkTransactionLookup.AutoSize = True
        Me.chkTransactionLookup.Location = New System.Drawing.Point(16, 180)
        Me.chkTransactionLookup.Name = "chkTransactionLookup"
        Me.chkTransactionLookup.Size = New System.Drawing.Size(155, 20)
        Me.chkTransactionLookup.TabIndex = 8
        Me.chkTransactionLookup.Text = "Transaction Lookup"
        Me.chkTransactionLookup.UseVisualStyleBackColor = True
        '
        'optAddinEnter
        '
        Me.optAddinEnter.AutoSize = True
        Me.optAddinEnter.BackColor = System.Drawing.SystemColors.Control
        Me.optAddinEnter.Cursor = System.Windows.Forms.Cursors.Default
        Me.optAddinEnter.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optAddinEnter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optAddinEnter.Location = New System.Drawing.Point(16, 48)
        Me.optAddinEnter.Name = "optAddinEnter"
        Me.optAddinEnter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optAddinEnter.Size = New System.Drawing.Size(323, 20)
        Me.optAddinEnter.TabIndex = 7
        Me.optAddinEnter.TabStop = True
        Me.optAddinEnter.Text = "Enter transaction reference on addin front-end"
        Me.optAddinEnter.UseVisualStyleBackColor = False
        '
        'optEnterTransRef
        '
        Me.optEnterTransRef.AutoSize = True
        Me.optEnterTransRef.BackColor = System.Drawing.SystemColors.Control
        Me.optEnterTransRef.Cursor = System.Windows.Forms.Cursors.Default
        Me.optEnterTransRef.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optEnterTransRef.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optEnterTransRef.Location = New System.Drawing.Point(16, 80)
        Me.optEnterTransRef.Name = "optEnterTransRef"
        Me.optEnterTransRef.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optEnterTransRef.Size = New System.Drawing.Size(202, 20)
        Me.optEnterTransRef.TabIndex = 6
        Me.optEnterTransRef.TabStop = True
        Me.optEnterTransRef.Text = "Enter transaction reference"
        Me.optEnterTransRef.UseVisualStyleBackColor = False
        '
        'optLastTransRef
        '
        Me.optLastTransRef.AutoSize = True
        Me.optLastTransRef.BackColor = System.Drawing.SystemColors.Control
        Me.optLastTransRef.Cursor = System.Windows.Forms.Cursors.Default
        Me.optLastTransRef.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optLastTransRef.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optLastTransRef.Location = New System.Drawing.Point(16, 16)
        Me.optLastTransRef.Name = "optLastTransRef"
        Me.optLastTransRef.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optLastTransRef.Size = New System.Drawing.Size(195, 20)
        Me.optLastTransRef.TabIndex = 5
        Me.optLastTransRef.TabStop = True
        Me.optLastTransRef.Text = "Last transaction reference"
        Me.optLastTransRef.UseVisualStyleBackColor = False
        '
        'txtTransRef
        '
        Me.txtTransRef.AcceptsReturn = True
        Me.txtTransRef.BackColor = System.Drawing.SystemColors.Window
        Me.txtTransRef.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTransRef.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTransRef.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTransRef.Location = New System.Drawing.Point(211, 77)
        Me.txtTransRef.MaxLength = 0
        Me.txtTransRef.Name = "txtTransRef"
        Me.txtTransRef.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTransRef.Size = New System.Drawing.Size(163, 23)
        Me.txtTransRef.TabIndex = 0
        '
        'chkVoidRelatedTransactions
        '
        Me.chkVoidRelatedTransactions.AutoSize = True
        Me.chkVoidRelatedTransactions.Location = New System.Drawing.Point(16, 206)
        Me.chkVoidRelatedTransactions.Name = "chkVoidRelatedTransactions"
        Me.chkVoidRelatedTransactions.Size = New System.Drawing.Size(190, 20)
        Me.chkVoidRelatedTransactions.TabIndex = 13
        Me.chkVoidRelatedTransactions.Text = "Void associated Preauths"
        Me.chkVoidRelatedTransactions.UseVisualStyleBackColor = True
        '
        'TransRef
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(412, 289)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.Frame1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 23)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TransRef"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Transaction Reference"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkTransactionLookup As System.Windows.Forms.CheckBox
    Public WithEvents optClientTransactionReference As System.Windows.Forms.RadioButton
    Public WithEvents txtClientTransactionReference As System.Windows.Forms.TextBox
    Public WithEvents optTransactionRRN As System.Windows.Forms.RadioButton
    Public WithEvents txtTransactionRRN As System.Windows.Forms.TextBox
    Friend WithEvents chkVoidRelatedTransactions As System.Windows.Forms.CheckBox
End Class
