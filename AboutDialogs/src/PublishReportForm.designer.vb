Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.UIManagement

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PublishReportForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(PublishReportForm))
        Me.GroupBox = New System.Windows.Forms.GroupBox
        Me.OverwriteOption = New System.Windows.Forms.RadioButton
        Me.DontOverwriteOption = New System.Windows.Forms.RadioButton
        Me.PublishToComboBox = New System.Windows.Forms.ComboBox
        Me.PanelTableName = New System.Windows.Forms.Panel
        Me.FileTypeLabel = New System.Windows.Forms.Label
        Me.FileTypeComboBox = New System.Windows.Forms.ComboBox
        Me.LibraryOnlyLabel = New System.Windows.Forms.Label
        Me.FileAlreadyExistsLabel = New System.Windows.Forms.Label
        Me.PublishToLabel = New System.Windows.Forms.Label
        Me.PublishFileNameLabel = New System.Windows.Forms.Label
        Me.ExportFileNameTextBox = New System.Windows.Forms.TextBox
        Me.CreateNewVersionOption = New System.Windows.Forms.RadioButton
        Me.BrowseButton = New System.Windows.Forms.Button
        Me.HeaderPanel = New System.Windows.Forms.Panel
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.DescriptionLabel = New System.Windows.Forms.Label
        Me.PublishButton = New System.Windows.Forms.Button
        Me.CloseButton = New System.Windows.Forms.Button
        Me.GroupBox.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox
        '
        Me.GroupBox.Controls.Add(Me.OverwriteOption)
        Me.GroupBox.Controls.Add(Me.DontOverwriteOption)
        Me.GroupBox.Controls.Add(Me.PublishToComboBox)
        Me.GroupBox.Controls.Add(Me.PanelTableName)
        Me.GroupBox.Controls.Add(Me.FileTypeLabel)
        Me.GroupBox.Controls.Add(Me.FileTypeComboBox)
        Me.GroupBox.Controls.Add(Me.LibraryOnlyLabel)
        Me.GroupBox.Controls.Add(Me.FileAlreadyExistsLabel)
        Me.GroupBox.Controls.Add(Me.PublishToLabel)
        Me.GroupBox.Controls.Add(Me.PublishFileNameLabel)
        Me.GroupBox.Controls.Add(Me.ExportFileNameTextBox)
        Me.GroupBox.Controls.Add(Me.CreateNewVersionOption)
        Me.GroupBox.Controls.Add(Me.BrowseButton)
        Me.GroupBox.Location = New System.Drawing.Point(-4, 29)
        Me.GroupBox.Name = "GroupBox"
        Me.GroupBox.Size = New System.Drawing.Size(431, 172)
        Me.GroupBox.TabIndex = 0
        Me.GroupBox.TabStop = False
        '
        'OverwriteOption
        '
        Me.OverwriteOption.AutoSize = True
        Me.OverwriteOption.Location = New System.Drawing.Point(152, 147)
        Me.OverwriteOption.Name = "optOverwrite"
        Me.OverwriteOption.Size = New System.Drawing.Size(70, 17)
        Me.OverwriteOption.TabIndex = 10
        Me.OverwriteOption.Text = "&Overwrite"
        Me.OverwriteOption.UseVisualStyleBackColor = True
        '
        'DontOverwriteOption
        '
        Me.DontOverwriteOption.AutoSize = True
        Me.DontOverwriteOption.Checked = True
        Me.DontOverwriteOption.Location = New System.Drawing.Point(16, 147)
        Me.DontOverwriteOption.Name = "optDontOverwrite"
        Me.DontOverwriteOption.Size = New System.Drawing.Size(103, 17)
        Me.DontOverwriteOption.TabIndex = 9
        Me.DontOverwriteOption.TabStop = True
        Me.DontOverwriteOption.Text = "&Do not overwrite"
        Me.DontOverwriteOption.UseVisualStyleBackColor = True
        '
        'PublishToComboBox
        '
        Me.PublishToComboBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.PublishToComboBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList
        Me.PublishToComboBox.FormattingEnabled = True
        Me.PublishToComboBox.Location = New System.Drawing.Point(68, 37)
        Me.PublishToComboBox.Name = "cmbPublishTo"
        Me.PublishToComboBox.Size = New System.Drawing.Size(314, 21)
        Me.PublishToComboBox.TabIndex = 3
        '
        'PanelTableName
        '
        Me.PanelTableName.Enabled = False
        Me.PanelTableName.Location = New System.Drawing.Point(7, 102)
        Me.PanelTableName.Name = "PanelTableName"
        Me.PanelTableName.Size = New System.Drawing.Size(407, 25)
        Me.PanelTableName.TabIndex = 0
        '
        'FileTypeLabel
        '
        Me.FileTypeLabel.AutoSize = True
        Me.FileTypeLabel.Location = New System.Drawing.Point(4, 80)
        Me.FileTypeLabel.Name = "lblFiletype"
        Me.FileTypeLabel.Size = New System.Drawing.Size(61, 13)
        Me.FileTypeLabel.TabIndex = 6
        Me.FileTypeLabel.Text = "File for&mat: "
        '
        'FileTypeComboBox
        '
        Me.FileTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FileTypeComboBox.Items.AddRange(New Object() {"HTML", "XLSX", "CSV"})
        Me.FileTypeComboBox.Location = New System.Drawing.Point(69, 78)
        Me.FileTypeComboBox.Name = "cmbFileType"
        Me.FileTypeComboBox.Size = New System.Drawing.Size(81, 21)
        Me.FileTypeComboBox.TabIndex = 7
        '
        'LibraryOnlyLabel
        '
        Me.LibraryOnlyLabel.AutoSize = True
        Me.LibraryOnlyLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LibraryOnlyLabel.Location = New System.Drawing.Point(66, 59)
        Me.LibraryOnlyLabel.Name = "lblLibraryonly"
        Me.LibraryOnlyLabel.Size = New System.Drawing.Size(249, 13)
        Me.LibraryOnlyLabel.TabIndex = 5
        Me.LibraryOnlyLabel.Text = "(e.g. http://portal.example:7777/Shared Documents/Folder1)"
        '
        'FileAlreadyExistsLabel
        '
        Me.FileAlreadyExistsLabel.AutoSize = True
        Me.FileAlreadyExistsLabel.Location = New System.Drawing.Point(7, 130)
        Me.FileAlreadyExistsLabel.Name = "lblFileAlreadyExists"
        Me.FileAlreadyExistsLabel.Size = New System.Drawing.Size(218, 13)
        Me.FileAlreadyExistsLabel.TabIndex = 8
        Me.FileAlreadyExistsLabel.Text = "If a report with the same name already exists:"
        '
        'PublishToLabel
        '
        Me.PublishToLabel.AutoSize = True
        Me.PublishToLabel.Location = New System.Drawing.Point(4, 37)
        Me.PublishToLabel.Name = "lblPublishTo"
        Me.PublishToLabel.Size = New System.Drawing.Size(56, 13)
        Me.PublishToLabel.TabIndex = 2
        Me.PublishToLabel.Text = "Publis&h to:"
        '
        'PublishFileNameLabel
        '
        Me.PublishFileNameLabel.AutoSize = True
        Me.PublishFileNameLabel.Location = New System.Drawing.Point(4, 13)
        Me.PublishFileNameLabel.Name = "lblPublishFileName"
        Me.PublishFileNameLabel.Size = New System.Drawing.Size(55, 13)
        Me.PublishFileNameLabel.TabIndex = 0
        Me.PublishFileNameLabel.Text = "&File name:"
        '
        'ExportFileNameTextBox
        '
        Me.ExportFileNameTextBox.Location = New System.Drawing.Point(68, 13)
        Me.ExportFileNameTextBox.Name = "txtExportFileName"
        Me.ExportFileNameTextBox.Size = New System.Drawing.Size(347, 20)
        Me.ExportFileNameTextBox.TabIndex = 1
        '
        'CreateNewVersionOption
        '
        Me.CreateNewVersionOption.Location = New System.Drawing.Point(266, 150)
        Me.CreateNewVersionOption.Name = "optCreateNewVersion"
        Me.CreateNewVersionOption.Size = New System.Drawing.Size(132, 17)
        Me.CreateNewVersionOption.TabIndex = 11
        Me.CreateNewVersionOption.Text = "Create a &new version"
        '
        'BrowseButton
        '
        Me.BrowseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BrowseButton.Location = New System.Drawing.Point(388, 36)
        Me.BrowseButton.Name = "cmdBrowse"
        Me.BrowseButton.Size = New System.Drawing.Size(27, 22)
        Me.BrowseButton.TabIndex = 4
        Me.BrowseButton.Text = "..."
        Me.BrowseButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackgroundImage = CType(resources.GetObject("HeaderPanel.BackgroundImage"), System.Drawing.Image)
        Me.HeaderPanel.Controls.Add(Me.PictureBox1)
        Me.HeaderPanel.Controls.Add(Me.DescriptionLabel)
        Me.HeaderPanel.Location = New System.Drawing.Point(0, -1)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(413, 35)
        Me.HeaderPanel.TabIndex = 3
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(6, 4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(28, 26)
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.BackColor = System.Drawing.Color.Transparent
        Me.DescriptionLabel.Location = New System.Drawing.Point(36, 4)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(371, 26)
        Me.DescriptionLabel.TabIndex = 0
        Me.DescriptionLabel.Text = "Specify a file name and a library URL to publish this report. Click '...' button " & _
            "to specify the library URL"
        '
        'PublishButton
        '
        Me.PublishButton.Location = New System.Drawing.Point(274, 208)
        Me.PublishButton.Name = "cmdPublish"
        Me.PublishButton.Size = New System.Drawing.Size(66, 23)
        Me.PublishButton.TabIndex = 1
        Me.PublishButton.Text = "&Publish"
        '
        'CloseButton
        '
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Location = New System.Drawing.Point(342, 208)
        Me.CloseButton.Name = "cmdClose"
        Me.CloseButton.Size = New System.Drawing.Size(66, 23)
        Me.CloseButton.TabIndex = 2
        Me.CloseButton.Text = "&Cancel"
        '
        'PublishReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(413, 235)
        Me.Controls.Add(Me.PublishButton)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.GroupBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PublishReport"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Publish"
        Me.GroupBox.ResumeLayout(False)
        Me.GroupBox.PerformLayout()
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents HeaderPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents PublishButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents FileTypeLabel As System.Windows.Forms.Label
    Friend WithEvents FileTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents LibraryOnlyLabel As System.Windows.Forms.Label
    Friend WithEvents FileAlreadyExistsLabel As System.Windows.Forms.Label
    Friend WithEvents PublishToLabel As System.Windows.Forms.Label
    Friend WithEvents PublishFileNameLabel As System.Windows.Forms.Label
    Friend WithEvents ExportFileNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CreateNewVersionOption As System.Windows.Forms.RadioButton
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PanelTableName As System.Windows.Forms.Panel
    Friend WithEvents PublishToComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents DontOverwriteOption As System.Windows.Forms.RadioButton
    Friend WithEvents OverwriteOption As System.Windows.Forms.RadioButton
End Class
