<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ZontalkClient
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
	Public WithEvents mnuActionItem_Configuration As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _mnuActionItem_RunZontalkProfile As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _mnuActionItem_ClearItemsInList As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _mnuActionItem_Quit As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuAction As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
	Public WithEvents _lstFiles_ColumnHeader_1 As System.Windows.Forms.ColumnHeader
	Public WithEvents _lstFiles_ColumnHeader_2 As System.Windows.Forms.ColumnHeader
	Public WithEvents _lstFiles_ColumnHeader_3 As System.Windows.Forms.ColumnHeader
    Public WithEvents lstFiles As System.Windows.Forms.ListView
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ZontalkClient))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        Me.mnuAction = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuActionItem_Configuration = New System.Windows.Forms.ToolStripMenuItem()
        Me._mnuActionItem_RunZontalkProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me._mnuActionItem_ClearItemsInList = New System.Windows.Forms.ToolStripMenuItem()
        Me._mnuActionItem_Quit = New System.Windows.Forms.ToolStripMenuItem()
        Me.lstFiles = New System.Windows.Forms.ListView()
        Me._lstFiles_ColumnHeader_1 = New System.Windows.Forms.ColumnHeader()
        Me._lstFiles_ColumnHeader_2 = New System.Windows.Forms.ColumnHeader()
        Me._lstFiles_ColumnHeader_3 = New System.Windows.Forms.ColumnHeader()
        Me.MainMenu1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.GripMargin = New System.Windows.Forms.Padding(2, 2, 0, 2)
        Me.MainMenu1.ImageScalingSize = New System.Drawing.Size(40, 40)
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAction})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(585, 49)
        Me.MainMenu1.TabIndex = 1
        '
        'mnuAction
        '
        Me.mnuAction.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuActionItem_Configuration, Me._mnuActionItem_RunZontalkProfile, Me._mnuActionItem_ClearItemsInList, Me._mnuActionItem_Quit})
        Me.mnuAction.Name = "mnuAction"
        Me.mnuAction.Size = New System.Drawing.Size(127, 45)
        Me.mnuAction.Text = "&Action"
        '
        'mnuActionItem_Configuration
        '
        Me.mnuActionItem_Configuration.Name = "mnuActionItem_Configuration"
        Me.mnuActionItem_Configuration.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.mnuActionItem_Configuration.Size = New System.Drawing.Size(541, 54)
        Me.mnuActionItem_Configuration.Text = "&Configuration"
        '
        '_mnuActionItem_RunZontalkProfile
        '
        Me._mnuActionItem_RunZontalkProfile.Name = "_mnuActionItem_RunZontalkProfile"
        Me._mnuActionItem_RunZontalkProfile.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D), System.Windows.Forms.Keys)
        Me._mnuActionItem_RunZontalkProfile.Size = New System.Drawing.Size(541, 54)
        Me._mnuActionItem_RunZontalkProfile.Text = "&Run Zontalk Profile"
        '
        '_mnuActionItem_ClearItemsInList
        '
        Me._mnuActionItem_ClearItemsInList.Name = "_mnuActionItem_ClearItemsInList"
        Me._mnuActionItem_ClearItemsInList.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.L), System.Windows.Forms.Keys)
        Me._mnuActionItem_ClearItemsInList.Size = New System.Drawing.Size(541, 54)
        Me._mnuActionItem_ClearItemsInList.Text = "Clear Items in &List"
        '
        '_mnuActionItem_Quit
        '
        Me._mnuActionItem_Quit.Name = "_mnuActionItem_Quit"
        Me._mnuActionItem_Quit.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me._mnuActionItem_Quit.Size = New System.Drawing.Size(541, 54)
        Me._mnuActionItem_Quit.Text = "&Quit"
        '
        'lstFiles
        '
        Me.lstFiles.BackColor = System.Drawing.SystemColors.Window
        Me.lstFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me._lstFiles_ColumnHeader_1, Me._lstFiles_ColumnHeader_2, Me._lstFiles_ColumnHeader_3})
        Me.lstFiles.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstFiles.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstFiles.FullRowSelect = True
        Me.lstFiles.HideSelection = False
        Me.lstFiles.LabelEdit = True
        Me.lstFiles.Location = New System.Drawing.Point(0, 24)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(585, 409)
        Me.lstFiles.TabIndex = 0
        Me.lstFiles.UseCompatibleStateImageBehavior = False
        Me.lstFiles.View = System.Windows.Forms.View.Details
        '
        '_lstFiles_ColumnHeader_1
        '
        Me._lstFiles_ColumnHeader_1.Text = "Date"
        Me._lstFiles_ColumnHeader_1.Width = 287
        '
        '_lstFiles_ColumnHeader_2
        '
        Me._lstFiles_ColumnHeader_2.Text = "Download Folder"
        Me._lstFiles_ColumnHeader_2.Width = 523
        '
        '_lstFiles_ColumnHeader_3
        '
        Me._lstFiles_ColumnHeader_3.Text = "File Name"
        Me._lstFiles_ColumnHeader_3.Width = 212
        '
        'ZontalkClient
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(585, 435)
        Me.Controls.Add(Me.lstFiles)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(11, 51)
        Me.Name = "ZontalkClient"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Zenvito Zontalk Client"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
