<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OPITester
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
        BtnProcessOpiXml = New Windows.Forms.Button()
        Label10 = New Windows.Forms.Label()
        Label1 = New Windows.Forms.Label()
        TxtOpiEndPoint = New Windows.Forms.TextBox()
        Label2 = New Windows.Forms.Label()
        TxtResultStatus = New Windows.Forms.TextBox()
        CheckBoxSetTransTime = New Windows.Forms.CheckBox()
        RichTxtOpiXmlResult = New Windows.Forms.RichTextBox()
        RichTxtOpiXmlInput = New Windows.Forms.RichTextBox()
        BtnRichFormat = New Windows.Forms.Button()
        BackgroundProcessOpiWorker = New ComponentModel.BackgroundWorker()
        BackgroundProgresIndicatorWorker = New ComponentModel.BackgroundWorker()
        Label3 = New Windows.Forms.Label()
        TxtDuration = New Windows.Forms.TextBox()
        Label4 = New Windows.Forms.Label()
        SuspendLayout()
        ' 
        ' BtnProcessOpiXml
        ' 
        BtnProcessOpiXml.BackColor = SystemColors.Control
        BtnProcessOpiXml.Cursor = Cursors.Default
        BtnProcessOpiXml.Font = New Drawing.Font("Arial", 8F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CByte(0))
        BtnProcessOpiXml.ForeColor = SystemColors.ControlText
        BtnProcessOpiXml.Location = New Drawing.Point(1758, 20)
        BtnProcessOpiXml.Margin = New Windows.Forms.Padding(4)
        BtnProcessOpiXml.Name = "BtnProcessOpiXml"
        BtnProcessOpiXml.RightToLeft = Windows.Forms.RightToLeft.No
        BtnProcessOpiXml.Size = New Drawing.Size(153, 30)
        BtnProcessOpiXml.TabIndex = 47
        BtnProcessOpiXml.Text = "Process OPI XML"
        BtnProcessOpiXml.UseVisualStyleBackColor = False
        ' 
        ' Label10
        ' 
        Label10.BackColor = SystemColors.Control
        Label10.Cursor = Cursors.Default
        Label10.Font = New Drawing.Font("Arial", 8F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CByte(0))
        Label10.ForeColor = SystemColors.ControlText
        Label10.Location = New Drawing.Point(42, 99)
        Label10.Margin = New Windows.Forms.Padding(4, 0, 4, 0)
        Label10.Name = "Label10"
        Label10.RightToLeft = Windows.Forms.RightToLeft.No
        Label10.Size = New Drawing.Size(343, 21)
        Label10.TabIndex = 48
        Label10.Text = "OPI XML Input:"
        ' 
        ' Label1
        ' 
        Label1.BackColor = SystemColors.Control
        Label1.Cursor = Cursors.Default
        Label1.Font = New Drawing.Font("Arial", 8F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CByte(0))
        Label1.ForeColor = SystemColors.ControlText
        Label1.Location = New Drawing.Point(43, 533)
        Label1.Margin = New Windows.Forms.Padding(4, 0, 4, 0)
        Label1.Name = "Label1"
        Label1.RightToLeft = Windows.Forms.RightToLeft.No
        Label1.Size = New Drawing.Size(114, 21)
        Label1.TabIndex = 49
        Label1.Text = "OPI XML Result"
        ' 
        ' TxtOpiEndPoint
        ' 
        TxtOpiEndPoint.Location = New Drawing.Point(148, 24)
        TxtOpiEndPoint.Name = "TxtOpiEndPoint"
        TxtOpiEndPoint.Size = New Drawing.Size(685, 22)
        TxtOpiEndPoint.TabIndex = 50
        ' 
        ' Label2
        ' 
        Label2.BackColor = SystemColors.Control
        Label2.Cursor = Cursors.Default
        Label2.Font = New Drawing.Font("Arial", 8F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CByte(0))
        Label2.ForeColor = SystemColors.ControlText
        Label2.Location = New Drawing.Point(42, 27)
        Label2.Margin = New Windows.Forms.Padding(4, 0, 4, 0)
        Label2.Name = "Label2"
        Label2.RightToLeft = Windows.Forms.RightToLeft.No
        Label2.Size = New Drawing.Size(99, 30)
        Label2.TabIndex = 51
        Label2.Text = "OPI end point"
        ' 
        ' TxtResultStatus
        ' 
        TxtResultStatus.Location = New Drawing.Point(164, 530)
        TxtResultStatus.Name = "TxtResultStatus"
        TxtResultStatus.ReadOnly = True
        TxtResultStatus.Size = New Drawing.Size(94, 22)
        TxtResultStatus.TabIndex = 54
        ' 
        ' CheckBoxSetTransTime
        ' 
        CheckBoxSetTransTime.AutoSize = True
        CheckBoxSetTransTime.Checked = True
        CheckBoxSetTransTime.CheckState = CheckState.Checked
        CheckBoxSetTransTime.Location = New Drawing.Point(45, 60)
        CheckBoxSetTransTime.Name = "CheckBoxSetTransTime"
        CheckBoxSetTransTime.Size = New Drawing.Size(289, 21)
        CheckBoxSetTransTime.TabIndex = 56
        CheckBoxSetTransTime.Text = "Set current date/time as transaction time "
        CheckBoxSetTransTime.UseVisualStyleBackColor = True
        ' 
        ' RichTxtOpiXmlResult
        ' 
        RichTxtOpiXmlResult.Location = New Drawing.Point(45, 560)
        RichTxtOpiXmlResult.Name = "RichTxtOpiXmlResult"
        RichTxtOpiXmlResult.Size = New Drawing.Size(1879, 400)
        RichTxtOpiXmlResult.TabIndex = 57
        RichTxtOpiXmlResult.Text = ""
        ' 
        ' RichTxtOpiXmlInput
        ' 
        RichTxtOpiXmlInput.Location = New Drawing.Point(45, 123)
        RichTxtOpiXmlInput.Name = "RichTxtOpiXmlInput"
        RichTxtOpiXmlInput.Size = New Drawing.Size(1879, 389)
        RichTxtOpiXmlInput.TabIndex = 58
        RichTxtOpiXmlInput.Text = ""
        ' 
        ' BtnRichFormat
        ' 
        BtnRichFormat.Location = New Drawing.Point(1604, 20)
        BtnRichFormat.Name = "BtnRichFormat"
        BtnRichFormat.Size = New Drawing.Size(137, 30)
        BtnRichFormat.TabIndex = 59
        BtnRichFormat.Text = "Rich Format"
        BtnRichFormat.UseVisualStyleBackColor = True
        ' 
        ' BackgroundProcessOpiWorker
        ' 
        ' 
        ' BackgroundProgresIndicatorWorker
        ' 
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Drawing.Point(562, 533)
        Label3.Name = "Label3"
        Label3.Size = New Drawing.Size(115, 17)
        Label3.TabIndex = 63
        Label3.Text = "Process duration"
        ' 
        ' TxtDuration
        ' 
        TxtDuration.Location = New Drawing.Point(683, 530)
        TxtDuration.Name = "TxtDuration"
        TxtDuration.ReadOnly = True
        TxtDuration.Size = New Drawing.Size(56, 22)
        TxtDuration.TabIndex = 64
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Drawing.Point(745, 533)
        Label4.Name = "Label4"
        Label4.Size = New Drawing.Size(61, 17)
        Label4.TabIndex = 65
        Label4.Text = "seconds"
        ' 
        ' OPITester
        ' 
        AutoScaleDimensions = New Drawing.SizeF(8F, 16F)
        AutoScaleMode = Windows.Forms.AutoScaleMode.Font
        ClientSize = New Drawing.Size(1924, 979)
        Controls.Add(Label4)
        Controls.Add(TxtDuration)
        Controls.Add(Label3)
        Controls.Add(BtnRichFormat)
        Controls.Add(RichTxtOpiXmlInput)
        Controls.Add(RichTxtOpiXmlResult)
        Controls.Add(CheckBoxSetTransTime)
        Controls.Add(TxtResultStatus)
        Controls.Add(Label2)
        Controls.Add(TxtOpiEndPoint)
        Controls.Add(Label1)
        Controls.Add(Label10)
        Controls.Add(BtnProcessOpiXml)
        Name = "OPITester"
        Text = "OPITester"
        WindowState = Windows.Forms.FormWindowState.Maximized
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Public WithEvents BtnProcessOpiXml As System.Windows.Forms.Button
    Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtOpiEndPoint As System.Windows.Forms.TextBox
    Public WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxtResultStatus As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxSetTransTime As System.Windows.Forms.CheckBox
    Friend WithEvents RichTxtOpiXmlResult As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTxtOpiXmlInput As System.Windows.Forms.RichTextBox
    Friend WithEvents BtnRichFormat As System.Windows.Forms.Button
    Friend WithEvents BackgroundProcessOpiWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents BackgroundProgresIndicatorWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label3 As Windows.Forms.Label
    Friend WithEvents TxtDuration As Windows.Forms.TextBox
    Friend WithEvents Label4 As Windows.Forms.Label
End Class
