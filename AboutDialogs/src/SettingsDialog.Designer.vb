<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SettingsDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SettingsDialog))
        Dim TreeNode25 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("SQL Server Settings")
        Dim TreeNode45 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Directory Server Settings")
        Dim TreeNode46 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Email Settings")
        Dim TreeNode47 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("IIS Log Files Directory")
        Dim TreeNode48 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Audit Settings")
        Dim TreeNode49 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Profile Manager")
        Dim TreeNode50 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Export Settings")
        Dim TreeNode51 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Publish Settings")
        Me.DescriptionPanel = New System.Windows.Forms.Panel()
        Me.DescriptionGroupBox = New System.Windows.Forms.GroupBox()
        Me.PictureBox = New System.Windows.Forms.PictureBox()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.ContainerPanel = New System.Windows.Forms.Panel()
        Me.SettingsTree = New System.Windows.Forms.TreeView()
        Me.ContainerView = New System.Windows.Forms.Panel()
        Me.ActionPanel = New System.Windows.Forms.Panel()
        Me.ActionGroupBox = New System.Windows.Forms.GroupBox()
        Me.ApplyButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.DescriptionPanel.SuspendLayout()
        CType(Me.PictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContainerPanel.SuspendLayout()
        Me.ActionPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'DescriptionPanel
        '
        Me.DescriptionPanel.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DescriptionPanel.Controls.Add(Me.DescriptionGroupBox)
        Me.DescriptionPanel.Controls.Add(Me.PictureBox)
        Me.DescriptionPanel.Controls.Add(Me.DescriptionLabel)
        Me.DescriptionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionPanel.Location = New System.Drawing.Point(0, 0)
        Me.DescriptionPanel.Name = "DescriptionPanel"
        Me.DescriptionPanel.Size = New System.Drawing.Size(685, 53)
        Me.DescriptionPanel.TabIndex = 0
        '
        'GroupBox1
        '
        Me.DescriptionGroupBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.DescriptionGroupBox.Location = New System.Drawing.Point(0, 50)
        Me.DescriptionGroupBox.Name = "GroupBox1"
        Me.DescriptionGroupBox.Size = New System.Drawing.Size(685, 3)
        Me.DescriptionGroupBox.TabIndex = 2
        Me.DescriptionGroupBox.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox.Location = New System.Drawing.Point(10, 9)
        Me.PictureBox.Name = "PictureBox1"
        Me.PictureBox.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox.TabIndex = 58
        Me.PictureBox.TabStop = False
        '
        'lblPELMEDORSettingsDescription
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DescriptionLabel.Location = New System.Drawing.Point(43, 19)
        Me.DescriptionLabel.Name = "lblPELMEDORSettingsDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(389, 13)
        Me.DescriptionLabel.TabIndex = 1
        Me.DescriptionLabel.Text = "Configure the following settings to generate SharePoint Farm Reporter reports." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'ContainerPanel
        '
        Me.ContainerPanel.Controls.Add(Me.SettingsTree)
        Me.ContainerPanel.Controls.Add(Me.ContainerView)
        Me.ContainerPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContainerPanel.Location = New System.Drawing.Point(0, 53)
        Me.ContainerPanel.Name = "ContainerPanel"
        Me.ContainerPanel.Size = New System.Drawing.Size(685, 376)
        Me.ContainerPanel.TabIndex = 0
        '
        'SettingsTree
        '
        Me.SettingsTree.BackColor = System.Drawing.Color.WhiteSmoke
        Me.SettingsTree.Dock = System.Windows.Forms.DockStyle.Left
        Me.SettingsTree.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsTree.HideSelection = False
        Me.SettingsTree.Indent = 20
        Me.SettingsTree.ItemHeight = 25
        Me.SettingsTree.Location = New System.Drawing.Point(0, 0)
        Me.SettingsTree.Name = "SettingsTree"
        TreeNode25.Name = "viewSQLServerSettings"
        TreeNode25.Text = "SQL Server Settings"
        TreeNode45.Name = "viewDirectoryServerSettings"
        TreeNode45.Text = "Directory Server Settings"
        TreeNode46.Name = "viewEmailSettings"
        TreeNode46.Text = "Email Settings"
        TreeNode47.Name = "viewIISLogFileDirectory"
        TreeNode47.Text = "IIS Log Files Directory"
        TreeNode48.Name = "viewAuditManager"
        TreeNode48.Text = "Audit Settings"
        TreeNode49.Name = "viewProfileManager"
        TreeNode49.Text = "Profile Manager"
        TreeNode50.Name = "viewExportSettings"
        TreeNode50.Text = "Export Settings"
        TreeNode51.Name = "viewPublishSettings"
        TreeNode51.Text = "Publish Settings"
        Me.SettingsTree.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode25, TreeNode45, TreeNode46, TreeNode47, TreeNode48, TreeNode49, TreeNode50, TreeNode51})
        Me.SettingsTree.ShowLines = False
        Me.SettingsTree.ShowPlusMinus = False
        Me.SettingsTree.ShowRootLines = False
        Me.SettingsTree.Size = New System.Drawing.Size(158, 376)
        Me.SettingsTree.TabIndex = 3
        '
        'containerView
        '
        Me.ContainerView.Location = New System.Drawing.Point(161, 0)
        Me.ContainerView.Name = "containerView"
        Me.ContainerView.Size = New System.Drawing.Size(524, 373)
        Me.ContainerView.TabIndex = 4
        '
        'ActionPanel
        '
        Me.ActionPanel.Controls.Add(Me.ActionGroupBox)
        Me.ActionPanel.Controls.Add(Me.ApplyButton)
        Me.ActionPanel.Controls.Add(Me.CancelButton)
        Me.ActionPanel.Controls.Add(Me.OkButton)
        Me.ActionPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ActionPanel.Location = New System.Drawing.Point(0, 429)
        Me.ActionPanel.Name = "ActionPanel"
        Me.ActionPanel.Size = New System.Drawing.Size(685, 39)
        Me.ActionPanel.TabIndex = 0
        '
        'ActionPanelGBox
        '
        Me.ActionGroupBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.ActionGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.ActionGroupBox.Name = "ActionPanelGBox"
        Me.ActionGroupBox.Size = New System.Drawing.Size(685, 3)
        Me.ActionGroupBox.TabIndex = 0
        Me.ActionGroupBox.TabStop = False
        '
        'cmdApply
        '
        Me.ApplyButton.Enabled = False
        Me.ApplyButton.Location = New System.Drawing.Point(598, 9)
        Me.ApplyButton.Name = "cmdApply"
        Me.ApplyButton.Size = New System.Drawing.Size(75, 23)
        Me.ApplyButton.TabIndex = 7
        Me.ApplyButton.Text = "&Apply"
        Me.ApplyButton.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.CancelButton.Location = New System.Drawing.Point(517, 9)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 6
        Me.CancelButton.Text = "&Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.OkButton.Location = New System.Drawing.Point(436, 9)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.TabIndex = 5
        Me.OkButton.Text = "&OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'PELMEDORSettingsDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(685, 468)
        Me.Controls.Add(Me.ContainerPanel)
        Me.Controls.Add(Me.ActionPanel)
        Me.Controls.Add(Me.DescriptionPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.IsMdiContainer = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PELMEDORSettingsDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SharePoint Farm Reporter Settings "
        Me.DescriptionPanel.ResumeLayout(False)
        Me.DescriptionPanel.PerformLayout()
        CType(Me.PictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContainerPanel.ResumeLayout(False)
        Me.ActionPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DescriptionPanel As System.Windows.Forms.Panel
    Friend WithEvents ContainerPanel As System.Windows.Forms.Panel
    Friend WithEvents SettingsTree As System.Windows.Forms.TreeView
    Friend WithEvents ContainerView As System.Windows.Forms.Panel
    Friend WithEvents PictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents ActionPanel As System.Windows.Forms.Panel
    Friend WithEvents ApplyButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents ActionGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents DescriptionGroupBox As System.Windows.Forms.GroupBox
End Class
