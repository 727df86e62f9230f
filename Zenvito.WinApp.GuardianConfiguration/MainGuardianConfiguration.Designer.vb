Imports Zenvito.Library.GuardianConfiguration.GuardianConfigConstants

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainGuardianConfiguration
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainGuardianConfiguration))
        Me.btnOk = New System.Windows.Forms.Button()
        Me.tabConfig = New System.Windows.Forms.TabControl()
        Me.tabGeneral = New System.Windows.Forms.TabPage()
        Me.GeneralConfig = New System.Windows.Forms.PropertyGrid()
        Me.tabAdmin = New System.Windows.Forms.TabPage()
        Me.AdminConfig = New System.Windows.Forms.PropertyGrid()
        Me.tabServer = New System.Windows.Forms.TabPage()
        Me.ServerConfig = New System.Windows.Forms.PropertyGrid()
        Me.tabClient = New System.Windows.Forms.TabPage()
        Me.ClientConfig = New System.Windows.Forms.PropertyGrid()
        Me.tabTMS = New System.Windows.Forms.TabPage()
        Me.btnRunTMS = New System.Windows.Forms.Button()
        Me.TMSConfig = New System.Windows.Forms.PropertyGrid()
        Me.tabAbout = New System.Windows.Forms.TabPage()
        Me.AppDetailsLabel = New System.Windows.Forms.Label()
        Me.AboutLabel = New System.Windows.Forms.Label()
        Me.pictureAbout = New System.Windows.Forms.PictureBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.ConfigPicture = New System.Windows.Forms.PictureBox()
        Me.tabConfig.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        Me.tabAdmin.SuspendLayout()
        Me.tabServer.SuspendLayout()
        Me.tabClient.SuspendLayout()
        Me.tabTMS.SuspendLayout()
        Me.tabAbout.SuspendLayout()
        CType(Me.pictureAbout, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ConfigPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(530, 460)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(89, 35)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = "Finish"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'tabConfig
        '
        Me.tabConfig.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabConfig.Controls.Add(Me.tabGeneral)
        Me.tabConfig.Controls.Add(Me.tabAdmin)
        Me.tabConfig.Controls.Add(Me.tabServer)
        Me.tabConfig.Controls.Add(Me.tabClient)
        Me.tabConfig.Controls.Add(Me.tabTMS)
        Me.tabConfig.Controls.Add(Me.tabAbout)
        Me.tabConfig.Location = New System.Drawing.Point(0, 0)
        Me.tabConfig.Name = "tabConfig"
        Me.tabConfig.SelectedIndex = 0
        Me.tabConfig.Size = New System.Drawing.Size(623, 414)
        Me.tabConfig.TabIndex = 2
        '
        'tabGeneral
        '
        Me.tabGeneral.Controls.Add(Me.GeneralConfig)
        Me.tabGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Size = New System.Drawing.Size(615, 388)
        Me.tabGeneral.TabIndex = 2
        Me.tabGeneral.Text = "General Configuration"
        Me.tabGeneral.UseVisualStyleBackColor = True
        '
        'GeneralConfig
        '
        Me.GeneralConfig.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GeneralConfig.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GeneralConfig.Location = New System.Drawing.Point(3, 3)
        Me.GeneralConfig.Name = "GeneralConfig"
        Me.GeneralConfig.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.GeneralConfig.Size = New System.Drawing.Size(609, 382)
        Me.GeneralConfig.TabIndex = 2
        '
        'tabAdmin
        '
        Me.tabAdmin.Controls.Add(Me.AdminConfig)
        Me.tabAdmin.Location = New System.Drawing.Point(4, 22)
        Me.tabAdmin.Name = "tabAdmin"
        Me.tabAdmin.Size = New System.Drawing.Size(615, 388)
        Me.tabAdmin.TabIndex = 5
        Me.tabAdmin.Text = "Admin Configuration"
        Me.tabAdmin.UseVisualStyleBackColor = True
        '
        'AdminConfig
        '
        Me.AdminConfig.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AdminConfig.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AdminConfig.Location = New System.Drawing.Point(3, 3)
        Me.AdminConfig.Name = "AdminConfig"
        Me.AdminConfig.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.AdminConfig.Size = New System.Drawing.Size(609, 382)
        Me.AdminConfig.TabIndex = 3
        '
        'tabServer
        '
        Me.tabServer.Controls.Add(Me.ServerConfig)
        Me.tabServer.Location = New System.Drawing.Point(4, 22)
        Me.tabServer.Name = "tabServer"
        Me.tabServer.Padding = New System.Windows.Forms.Padding(3)
        Me.tabServer.Size = New System.Drawing.Size(615, 388)
        Me.tabServer.TabIndex = 0
        Me.tabServer.Text = "Server Configuration"
        Me.tabServer.UseVisualStyleBackColor = True
        '
        'ServerConfig
        '
        Me.ServerConfig.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ServerConfig.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServerConfig.Location = New System.Drawing.Point(3, 3)
        Me.ServerConfig.Name = "ServerConfig"
        Me.ServerConfig.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.ServerConfig.Size = New System.Drawing.Size(609, 383)
        Me.ServerConfig.TabIndex = 1
        '
        'tabClient
        '
        Me.tabClient.Controls.Add(Me.ClientConfig)
        Me.tabClient.Location = New System.Drawing.Point(4, 22)
        Me.tabClient.Name = "tabClient"
        Me.tabClient.Padding = New System.Windows.Forms.Padding(3)
        Me.tabClient.Size = New System.Drawing.Size(615, 388)
        Me.tabClient.TabIndex = 1
        Me.tabClient.Text = "Client Configuration"
        Me.tabClient.UseVisualStyleBackColor = True
        '
        'ClientConfig
        '
        Me.ClientConfig.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ClientConfig.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ClientConfig.Location = New System.Drawing.Point(2, 3)
        Me.ClientConfig.Name = "ClientConfig"
        Me.ClientConfig.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.ClientConfig.Size = New System.Drawing.Size(610, 382)
        Me.ClientConfig.TabIndex = 1
        '
        'tabTMS
        '
        Me.tabTMS.Controls.Add(Me.btnRunTMS)
        Me.tabTMS.Controls.Add(Me.TMSConfig)
        Me.tabTMS.Location = New System.Drawing.Point(4, 22)
        Me.tabTMS.Name = "tabTMS"
        Me.tabTMS.Size = New System.Drawing.Size(615, 388)
        Me.tabTMS.TabIndex = 3
        Me.tabTMS.Text = "TMS Settings"
        Me.tabTMS.UseVisualStyleBackColor = True
        '
        'btnRunTMS
        '
        Me.btnRunTMS.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRunTMS.Location = New System.Drawing.Point(449, 330)
        Me.btnRunTMS.Name = "btnRunTMS"
        Me.btnRunTMS.Size = New System.Drawing.Size(160, 46)
        Me.btnRunTMS.TabIndex = 3
        Me.btnRunTMS.Text = "Run TMS Call Now"
        Me.btnRunTMS.UseVisualStyleBackColor = True
        '
        'TMSConfig
        '
        Me.TMSConfig.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TMSConfig.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TMSConfig.Location = New System.Drawing.Point(2, 3)
        Me.TMSConfig.Name = "TMSConfig"
        Me.TMSConfig.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.TMSConfig.Size = New System.Drawing.Size(610, 382)
        Me.TMSConfig.TabIndex = 2
        '
        'tabAbout
        '
        Me.tabAbout.BackColor = System.Drawing.SystemColors.Control
        Me.tabAbout.Controls.Add(Me.AppDetailsLabel)
        Me.tabAbout.Controls.Add(Me.AboutLabel)
        Me.tabAbout.Controls.Add(Me.pictureAbout)
        Me.tabAbout.Location = New System.Drawing.Point(4, 22)
        Me.tabAbout.Name = "tabAbout"
        Me.tabAbout.Size = New System.Drawing.Size(615, 388)
        Me.tabAbout.TabIndex = 4
        Me.tabAbout.Text = "About"
        '
        'AppDetailsLabel
        '
        Me.AppDetailsLabel.BackColor = System.Drawing.SystemColors.Control
        Me.AppDetailsLabel.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AppDetailsLabel.Location = New System.Drawing.Point(8, 48)
        Me.AppDetailsLabel.Name = "AppDetailsLabel"
        Me.AppDetailsLabel.Size = New System.Drawing.Size(601, 86)
        Me.AppDetailsLabel.TabIndex = 4
        Me.AppDetailsLabel.Text = "AppDetailsLabel"
        Me.AppDetailsLabel.Visible = False
        '
        'AboutLabel
        '
        Me.AboutLabel.BackColor = System.Drawing.SystemColors.Control
        Me.AboutLabel.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AboutLabel.Location = New System.Drawing.Point(8, 11)
        Me.AboutLabel.Name = "AboutLabel"
        Me.AboutLabel.Size = New System.Drawing.Size(548, 37)
        Me.AboutLabel.TabIndex = 2
        Me.AboutLabel.Text = "SplashLabel"
        '
        'pictureAbout
        '
        Me.pictureAbout.BackColor = System.Drawing.Color.White
        Me.pictureAbout.Location = New System.Drawing.Point(11, 155)
        Me.pictureAbout.Name = "pictureAbout"
        Me.pictureAbout.Size = New System.Drawing.Size(591, 158)
        Me.pictureAbout.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pictureAbout.TabIndex = 3
        Me.pictureAbout.TabStop = False
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(435, 460)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(89, 35)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'ConfigPicture
        '
        Me.ConfigPicture.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ConfigPicture.Location = New System.Drawing.Point(4, 420)
        Me.ConfigPicture.Name = "ConfigPicture"
        Me.ConfigPicture.Size = New System.Drawing.Size(241, 75)
        Me.ConfigPicture.TabIndex = 4
        Me.ConfigPicture.TabStop = False
        '
        'MainGuardianConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(625, 520)
        Me.ControlBox = False
        Me.Controls.Add(Me.ConfigPicture)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.tabConfig)
        Me.Controls.Add(Me.btnOk)
        Me.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(633, 528)
        Me.Name = "MainGuardianConfiguration"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Guardian Configuration"
        Me.TopMost = True
        Me.tabConfig.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.tabAdmin.ResumeLayout(False)
        Me.tabServer.ResumeLayout(False)
        Me.tabClient.ResumeLayout(False)
        Me.tabTMS.ResumeLayout(False)
        Me.tabAbout.ResumeLayout(False)
        CType(Me.pictureAbout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ConfigPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents tabConfig As System.Windows.Forms.TabControl
    Friend WithEvents tabServer As System.Windows.Forms.TabPage
    Friend WithEvents ServerConfig As System.Windows.Forms.PropertyGrid
    Friend WithEvents tabClient As System.Windows.Forms.TabPage
    Friend WithEvents ClientConfig As System.Windows.Forms.PropertyGrid
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents GeneralConfig As System.Windows.Forms.PropertyGrid
    Friend WithEvents tabTMS As System.Windows.Forms.TabPage
    Friend WithEvents tabAbout As System.Windows.Forms.TabPage
    Friend WithEvents TMSConfig As System.Windows.Forms.PropertyGrid
    Friend WithEvents pictureAbout As System.Windows.Forms.PictureBox
    Friend WithEvents AboutLabel As System.Windows.Forms.Label
    Friend WithEvents ConfigPicture As System.Windows.Forms.PictureBox
    Friend WithEvents AppDetailsLabel As System.Windows.Forms.Label
    Friend WithEvents btnRunTMS As System.Windows.Forms.Button
    Friend WithEvents tabAdmin As System.Windows.Forms.TabPage
    Friend WithEvents AdminConfig As System.Windows.Forms.PropertyGrid

End Class
