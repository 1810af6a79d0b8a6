<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AboutForm))
        Me.ProductLabel = New System.Windows.Forms.Label
        Me.SeparatorOne = New System.Windows.Forms.GroupBox
        Me.CommandButtonsPanel = New System.Windows.Forms.Panel
        Me.StartButton = New System.Windows.Forms.Button
        Me.RegisterButton = New System.Windows.Forms.Button
        Me.CloseButton = New System.Windows.Forms.Button
        Me.SeparatorTwo = New System.Windows.Forms.GroupBox
        Me.UpgradeButton = New System.Windows.Forms.Button
        Me.ImagePanel = New System.Windows.Forms.Panel
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox
        Me.LicensePanel = New System.Windows.Forms.Panel
        Me.LicenseTextBox = New System.Windows.Forms.RichTextBox
        Me.CopyrightPanel = New System.Windows.Forms.Panel
        Me.CopyrightLabel = New System.Windows.Forms.Label
        Me.LicenseAgreementPanel = New System.Windows.Forms.Panel
        Me.LicenceButton = New System.Windows.Forms.Button
        Me.PathsPanel = New System.Windows.Forms.Panel
        Me.ProgramFolderLabel = New System.Windows.Forms.Label
        Me.ApplicationDataLabel = New System.Windows.Forms.Label
        Me.ProgramDataTextBox = New System.Windows.Forms.TextBox
        Me.ProgramFilesTextBox = New System.Windows.Forms.TextBox
        Me.CommandButtonsPanel.SuspendLayout()
        Me.ImagePanel.SuspendLayout()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LicensePanel.SuspendLayout()
        Me.CopyrightPanel.SuspendLayout()
        Me.LicenseAgreementPanel.SuspendLayout()
        Me.PathsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProductLabel
        '
        Me.ProductLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ProductLabel.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProductLabel.Location = New System.Drawing.Point(0, 0)
        Me.ProductLabel.Name = "LblProduct"
        Me.ProductLabel.Size = New System.Drawing.Size(473, 44)
        Me.ProductLabel.TabIndex = 1
        Me.ProductLabel.Text = "SharePoint Farm Reporter" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.ProductLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SeparatorOne
        '
        Me.SeparatorOne.Dock = System.Windows.Forms.DockStyle.Top
        Me.SeparatorOne.Location = New System.Drawing.Point(0, 44)
        Me.SeparatorOne.Name = "Sep1"
        Me.SeparatorOne.Size = New System.Drawing.Size(473, 3)
        Me.SeparatorOne.TabIndex = 2
        Me.SeparatorOne.TabStop = False
        '
        'CommandButtonsPanel
        '
        Me.CommandButtonsPanel.Controls.Add(Me.StartButton)
        Me.CommandButtonsPanel.Controls.Add(Me.RegisterButton)
        Me.CommandButtonsPanel.Controls.Add(Me.CloseButton)
        Me.CommandButtonsPanel.Controls.Add(Me.SeparatorTwo)
        Me.CommandButtonsPanel.Controls.Add(Me.UpgradeButton)
        Me.CommandButtonsPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CommandButtonsPanel.Location = New System.Drawing.Point(0, 282)
        Me.CommandButtonsPanel.Name = "PanCmdButtons"
        Me.CommandButtonsPanel.Size = New System.Drawing.Size(473, 34)
        Me.CommandButtonsPanel.TabIndex = 5
        '
        'StartButton
        '
        Me.StartButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StartButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.StartButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StartButton.Location = New System.Drawing.Point(391, 7)
        Me.StartButton.Name = "cmdStart"
        Me.StartButton.Size = New System.Drawing.Size(75, 23)
        Me.StartButton.TabIndex = 1
        Me.StartButton.Text = "&Start"
        '
        'RegisterButton
        '
        Me.RegisterButton.Location = New System.Drawing.Point(79, 8)
        Me.RegisterButton.Name = "CmdRegister"
        Me.RegisterButton.Size = New System.Drawing.Size(75, 23)
        Me.RegisterButton.TabIndex = 2
        Me.RegisterButton.Tag = "http://www.productsite.example"
        Me.RegisterButton.Text = "&Activate..."
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CloseButton.Location = New System.Drawing.Point(391, 8)
        Me.CloseButton.Name = "CmdClose"
        Me.CloseButton.Size = New System.Drawing.Size(75, 23)
        Me.CloseButton.TabIndex = 3
        Me.CloseButton.Text = "&Close"
        '
        'SeparatorTwo
        '
        Me.SeparatorTwo.Dock = System.Windows.Forms.DockStyle.Top
        Me.SeparatorTwo.Location = New System.Drawing.Point(0, 0)
        Me.SeparatorTwo.Name = "Sep2"
        Me.SeparatorTwo.Size = New System.Drawing.Size(473, 3)
        Me.SeparatorTwo.TabIndex = 0
        Me.SeparatorTwo.TabStop = False
        '
        'UpgradeButton
        '
        Me.UpgradeButton.Location = New System.Drawing.Point(2, 8)
        Me.UpgradeButton.Name = "CmdUpgrade"
        Me.UpgradeButton.Size = New System.Drawing.Size(75, 23)
        Me.UpgradeButton.TabIndex = 3
        Me.UpgradeButton.Tag = "http://www.productsite.example"
        Me.UpgradeButton.Text = "&Upgrade..."
        '
        'ImagePanel
        '
        Me.ImagePanel.Controls.Add(Me.LogoPictureBox)
        Me.ImagePanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.ImagePanel.Location = New System.Drawing.Point(3, 3)
        Me.ImagePanel.Name = "PanImg"
        Me.ImagePanel.Size = New System.Drawing.Size(70, 181)
        Me.ImagePanel.TabIndex = 8
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.BackColor = System.Drawing.Color.WhiteSmoke
        Me.LogoPictureBox.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.LogoPictureBox.Location = New System.Drawing.Point(4, 2)
        Me.LogoPictureBox.Name = "PictureBox1"
        Me.LogoPictureBox.Size = New System.Drawing.Size(60, 60)
        Me.LogoPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LogoPictureBox.TabIndex = 0
        Me.LogoPictureBox.TabStop = False
        '
        'LicensePanel
        '
        Me.LicensePanel.Controls.Add(Me.ImagePanel)
        Me.LicensePanel.Controls.Add(Me.LicenseTextBox)
        Me.LicensePanel.Controls.Add(Me.CopyrightPanel)
        Me.LicensePanel.Controls.Add(Me.LicenseAgreementPanel)
        Me.LicensePanel.Location = New System.Drawing.Point(3, 99)
        Me.LicensePanel.Name = "PanLicense"
        Me.LicensePanel.Padding = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.LicensePanel.Size = New System.Drawing.Size(470, 184)
        Me.LicensePanel.TabIndex = 6
        '
        'LicenseTextBox
        '
        Me.LicenseTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.LicenseTextBox.Location = New System.Drawing.Point(79, 49)
        Me.LicenseTextBox.Name = "txtLicense"
        Me.LicenseTextBox.ReadOnly = True
        Me.LicenseTextBox.Size = New System.Drawing.Size(385, 100)
        Me.LicenseTextBox.TabIndex = 3
        Me.LicenseTextBox.Text = ""
        '
        'CopyrightPanel
        '
        Me.CopyrightPanel.Controls.Add(Me.CopyrightLabel)
        Me.CopyrightPanel.Location = New System.Drawing.Point(74, 6)
        Me.CopyrightPanel.Name = "PanCopyRight"
        Me.CopyrightPanel.Size = New System.Drawing.Size(381, 37)
        Me.CopyrightPanel.TabIndex = 0
        '
        'CopyrightLabel
        '
        Me.CopyrightLabel.Location = New System.Drawing.Point(5, 3)
        Me.CopyrightLabel.Name = "LblCopyRight"
        Me.CopyrightLabel.Size = New System.Drawing.Size(385, 37)
        Me.CopyrightLabel.TabIndex = 0
        Me.CopyrightLabel.Text = "Copyright © 2010  Northwind Labs. All rights reserved."
        '
        'LicenseAgreementPanel
        '
        Me.LicenseAgreementPanel.Controls.Add(Me.LicenceButton)
        Me.LicenseAgreementPanel.Location = New System.Drawing.Point(82, 150)
        Me.LicenseAgreementPanel.Name = "PanLicenseAgreement"
        Me.LicenseAgreementPanel.Size = New System.Drawing.Size(385, 31)
        Me.LicenseAgreementPanel.TabIndex = 2
        '
        'LicenceButton
        '
        Me.LicenceButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LicenceButton.Location = New System.Drawing.Point(260, 4)
        Me.LicenceButton.Name = "CmdLicence"
        Me.LicenceButton.Size = New System.Drawing.Size(124, 23)
        Me.LicenceButton.TabIndex = 0
        Me.LicenceButton.Text = "&License Agreement..."
        '
        'PathsPanel
        '
        Me.PathsPanel.Controls.Add(Me.ProgramFolderLabel)
        Me.PathsPanel.Controls.Add(Me.ApplicationDataLabel)
        Me.PathsPanel.Controls.Add(Me.ProgramDataTextBox)
        Me.PathsPanel.Controls.Add(Me.ProgramFilesTextBox)
        Me.PathsPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.PathsPanel.Location = New System.Drawing.Point(0, 47)
        Me.PathsPanel.Name = "Panel1"
        Me.PathsPanel.Size = New System.Drawing.Size(473, 53)
        Me.PathsPanel.TabIndex = 9
        '
        'ProgramFolderLabel
        '
        Me.ProgramFolderLabel.AutoSize = True
        Me.ProgramFolderLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProgramFolderLabel.Location = New System.Drawing.Point(4, 8)
        Me.ProgramFolderLabel.Name = "Label1"
        Me.ProgramFolderLabel.Size = New System.Drawing.Size(97, 13)
        Me.ProgramFolderLabel.TabIndex = 26
        Me.ProgramFolderLabel.Text = "Program Folder:"
        '
        'ApplicationDataLabel
        '
        Me.ApplicationDataLabel.AutoSize = True
        Me.ApplicationDataLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ApplicationDataLabel.Location = New System.Drawing.Point(4, 28)
        Me.ApplicationDataLabel.Name = "Label2"
        Me.ApplicationDataLabel.Size = New System.Drawing.Size(103, 13)
        Me.ApplicationDataLabel.TabIndex = 25
        Me.ApplicationDataLabel.Text = "Application Data:"
        '
        'ProgramDataTextBox
        '
        Me.ProgramDataTextBox.Location = New System.Drawing.Point(113, 28)
        Me.ProgramDataTextBox.Name = "ProgramDataTextBox"
        Me.ProgramDataTextBox.ReadOnly = True
        Me.ProgramDataTextBox.Size = New System.Drawing.Size(342, 20)
        Me.ProgramDataTextBox.TabIndex = 3
        '
        'ProgramFilesTextBox
        '
        Me.ProgramFilesTextBox.Location = New System.Drawing.Point(113, 8)
        Me.ProgramFilesTextBox.Name = "ProgramFilesTextBox"
        Me.ProgramFilesTextBox.ReadOnly = True
        Me.ProgramFilesTextBox.Size = New System.Drawing.Size(342, 20)
        Me.ProgramFilesTextBox.TabIndex = 2
        '
        'AboutForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(473, 316)
        Me.Controls.Add(Me.PathsPanel)
        Me.Controls.Add(Me.LicensePanel)
        Me.Controls.Add(Me.CommandButtonsPanel)
        Me.Controls.Add(Me.SeparatorOne)
        Me.Controls.Add(Me.ProductLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About SharePoint Farm Reporter"
        Me.CommandButtonsPanel.ResumeLayout(False)
        Me.ImagePanel.ResumeLayout(False)
        Me.ImagePanel.PerformLayout()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LicensePanel.ResumeLayout(False)
        Me.CopyrightPanel.ResumeLayout(False)
        Me.LicenseAgreementPanel.ResumeLayout(False)
        Me.PathsPanel.ResumeLayout(False)
        Me.PathsPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ProductLabel As System.Windows.Forms.Label
    Friend WithEvents SeparatorOne As System.Windows.Forms.GroupBox
    Friend WithEvents CommandButtonsPanel As System.Windows.Forms.Panel
    Friend WithEvents RegisterButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents SeparatorTwo As System.Windows.Forms.GroupBox
    Friend WithEvents UpgradeButton As System.Windows.Forms.Button
    Friend WithEvents LicensePanel As System.Windows.Forms.Panel
    Friend WithEvents LicenseTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents CopyrightPanel As System.Windows.Forms.Panel
    Friend WithEvents CopyrightLabel As System.Windows.Forms.Label
    Friend WithEvents LicenseAgreementPanel As System.Windows.Forms.Panel
    Friend WithEvents LicenceButton As System.Windows.Forms.Button
    Friend WithEvents ImagePanel As System.Windows.Forms.Panel
    Friend WithEvents LogoPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents StartButton As System.Windows.Forms.Button
    Friend WithEvents PathsPanel As System.Windows.Forms.Panel
    Friend WithEvents ProgramDataTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProgramFilesTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ApplicationDataLabel As System.Windows.Forms.Label
    Friend WithEvents ProgramFolderLabel As System.Windows.Forms.Label
End Class
