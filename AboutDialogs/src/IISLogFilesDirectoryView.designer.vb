<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IisLogFilesDirectoryView
    Inherits Pelvera.Office.Application.UI.FormView

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IisLogFilesDirectoryView))
        Me.SeparatorGroupBox = New System.Windows.Forms.GroupBox
        Me.IntroLabel = New System.Windows.Forms.Label
        Me.ServerPanel = New System.Windows.Forms.Panel
        Me.LogDirectoriesLabel = New System.Windows.Forms.Label
        Me.GridRowsCountLabel = New System.Windows.Forms.Label
        Me.ServerNameLabel = New System.Windows.Forms.Label
        Me.ServerNamesComboBox = New System.Windows.Forms.ComboBox
        Me.RemoveButton = New System.Windows.Forms.Button
        Me.IisLogFilesGrid = New System.Windows.Forms.DataGridView
        Me.IisLogFilesPathTextBox = New System.Windows.Forms.TextBox
        Me.IisLogFilesPathLabel = New System.Windows.Forms.Label
        Me.BrowseButton = New System.Windows.Forms.Button
        Me.AddButton = New System.Windows.Forms.Button
        Me.LogFolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.OdbcPanel = New System.Windows.Forms.Panel
        Me.OdbcIconPictureBox = New System.Windows.Forms.PictureBox
        Me.PrerequisiteLabel = New System.Windows.Forms.Label
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ServerPanel.SuspendLayout()
        CType(Me.IisLogFilesGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.OdbcPanel.SuspendLayout()
        CType(Me.OdbcIconPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SeparatorGroupBox
        '
        Me.SeparatorGroupBox.BackColor = System.Drawing.Color.Transparent
        Me.SeparatorGroupBox.Location = New System.Drawing.Point(14, 45)
        Me.SeparatorGroupBox.Name = "GroupBox1"
        Me.SeparatorGroupBox.Size = New System.Drawing.Size(500, 3)
        Me.SeparatorGroupBox.TabIndex = 1
        Me.SeparatorGroupBox.TabStop = False
        '
        'IntroLabel
        '
        Me.IntroLabel.Location = New System.Drawing.Point(12, 11)
        Me.IntroLabel.Name = "Label1"
        Me.IntroLabel.Size = New System.Drawing.Size(499, 36)
        Me.IntroLabel.TabIndex = 0
        Me.IntroLabel.Text = "SharePoint Farm Reporter uses IIS log files for generating a few reports. Specify" & _
            " the IIS Log Files Directory for each front-end web server in the  SharePoint f" & _
            "arm to run such reports."
        '
        'ServerPanel
        '
        Me.ServerPanel.AutoScroll = True
        Me.ServerPanel.Controls.Add(Me.LogDirectoriesLabel)
        Me.ServerPanel.Controls.Add(Me.GridRowsCountLabel)
        Me.ServerPanel.Controls.Add(Me.ServerNameLabel)
        Me.ServerPanel.Controls.Add(Me.ServerNamesComboBox)
        Me.ServerPanel.Controls.Add(Me.RemoveButton)
        Me.ServerPanel.Controls.Add(Me.IisLogFilesGrid)
        Me.ServerPanel.Controls.Add(Me.IisLogFilesPathTextBox)
        Me.ServerPanel.Controls.Add(Me.IisLogFilesPathLabel)
        Me.ServerPanel.Controls.Add(Me.BrowseButton)
        Me.ServerPanel.Controls.Add(Me.AddButton)
        Me.ServerPanel.Location = New System.Drawing.Point(13, 50)
        Me.ServerPanel.Name = "Panel2"
        Me.ServerPanel.Size = New System.Drawing.Size(498, 228)
        Me.ServerPanel.TabIndex = 2
        '
        'LogDirectoriesLabel
        '
        Me.LogDirectoriesLabel.AutoSize = True
        Me.LogDirectoriesLabel.Location = New System.Drawing.Point(1, 68)
        Me.LogDirectoriesLabel.Name = "Label2"
        Me.LogDirectoriesLabel.Size = New System.Drawing.Size(132, 13)
        Me.LogDirectoriesLabel.TabIndex = 9
        Me.LogDirectoriesLabel.Text = "Log directories configured:"
        '
        'GridRowsCountLabel
        '
        Me.GridRowsCountLabel.AutoSize = True
        Me.GridRowsCountLabel.Location = New System.Drawing.Point(3, 185)
        Me.GridRowsCountLabel.Name = "lblGridRowsCount"
        Me.GridRowsCountLabel.Size = New System.Drawing.Size(0, 13)
        Me.GridRowsCountLabel.TabIndex = 16
        '
        'ServerNameLabel
        '
        Me.ServerNameLabel.AutoSize = True
        Me.ServerNameLabel.Location = New System.Drawing.Point(1, 11)
        Me.ServerNameLabel.Name = "lblServerNames"
        Me.ServerNameLabel.Size = New System.Drawing.Size(115, 13)
        Me.ServerNameLabel.TabIndex = 3
        Me.ServerNameLabel.Text = "Front-end &Web Server:"
        '
        'ServerNamesComboBox
        '
        Me.ServerNamesComboBox.FormattingEnabled = True
        Me.ServerNamesComboBox.Location = New System.Drawing.Point(123, 8)
        Me.ServerNamesComboBox.Name = "cmbServerNames"
        Me.ServerNamesComboBox.Size = New System.Drawing.Size(301, 21)
        Me.ServerNamesComboBox.TabIndex = 4
        '
        'RemoveButton
        '
        Me.RemoveButton.BackgroundImage = CType(resources.GetObject("cmdRemove.BackgroundImage"), System.Drawing.Image)
        Me.RemoveButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.RemoveButton.Location = New System.Drawing.Point(463, 197)
        Me.RemoveButton.Name = "cmdRemove"
        Me.RemoveButton.Size = New System.Drawing.Size(24, 24)
        Me.RemoveButton.TabIndex = 11
        Me.RemoveButton.UseVisualStyleBackColor = True
        '
        'IisLogFilesGrid
        '
        Me.IisLogFilesGrid.AllowUserToAddRows = False
        Me.IisLogFilesGrid.AllowUserToDeleteRows = False
        Me.IisLogFilesGrid.AllowUserToResizeRows = False
        Me.IisLogFilesGrid.BackgroundColor = System.Drawing.SystemColors.Window
        Me.IisLogFilesGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.IisLogFilesGrid.Location = New System.Drawing.Point(4, 84)
        Me.IisLogFilesGrid.MultiSelect = False
        Me.IisLogFilesGrid.Name = "IISLogFilesPathGrid"
        Me.IisLogFilesGrid.ReadOnly = True
        Me.IisLogFilesGrid.RowHeadersVisible = False
        Me.IisLogFilesGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.IisLogFilesGrid.Size = New System.Drawing.Size(453, 136)
        Me.IisLogFilesGrid.TabIndex = 10
        '
        'IisLogFilesPathTextBox
        '
        Me.IisLogFilesPathTextBox.Location = New System.Drawing.Point(123, 35)
        Me.IisLogFilesPathTextBox.Name = "txtIISLogFilesPath"
        Me.IisLogFilesPathTextBox.Size = New System.Drawing.Size(301, 20)
        Me.IisLogFilesPathTextBox.TabIndex = 6
        '
        'IisLogFilesPathLabel
        '
        Me.IisLogFilesPathLabel.AutoSize = True
        Me.IisLogFilesPathLabel.Location = New System.Drawing.Point(1, 38)
        Me.IisLogFilesPathLabel.Name = "lblIISLogFilesPath"
        Me.IisLogFilesPathLabel.Size = New System.Drawing.Size(83, 13)
        Me.IisLogFilesPathLabel.TabIndex = 5
        Me.IisLogFilesPathLabel.Text = "IIS log &directory:"
        '
        'BrowseButton
        '
        Me.BrowseButton.Location = New System.Drawing.Point(430, 34)
        Me.BrowseButton.Name = "cmdBrowse"
        Me.BrowseButton.Size = New System.Drawing.Size(27, 24)
        Me.BrowseButton.TabIndex = 7
        Me.BrowseButton.Text = "..."
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'AddButton
        '
        Me.AddButton.BackgroundImage = CType(resources.GetObject("cmdAdd.BackgroundImage"), System.Drawing.Image)
        Me.AddButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.AddButton.Location = New System.Drawing.Point(463, 34)
        Me.AddButton.Name = "cmdAdd"
        Me.AddButton.Size = New System.Drawing.Size(24, 24)
        Me.AddButton.TabIndex = 8
        Me.AddButton.UseVisualStyleBackColor = True
        '
        'LogFolderBrowserDialog
        '
        Me.LogFolderBrowserDialog.ShowNewFolderButton = False
        '
        'OdbcPanel
        '
        Me.OdbcPanel.BackColor = System.Drawing.SystemColors.Control
        Me.OdbcPanel.Controls.Add(Me.OdbcIconPictureBox)
        Me.OdbcPanel.Controls.Add(Me.PrerequisiteLabel)
        Me.OdbcPanel.Location = New System.Drawing.Point(18, 341)
        Me.OdbcPanel.Name = "pnlOdbc"
        Me.OdbcPanel.Size = New System.Drawing.Size(482, 19)
        Me.OdbcPanel.TabIndex = 37
        Me.OdbcPanel.Visible = False
        '
        'OdbcIconPictureBox
        '
        Me.OdbcIconPictureBox.Dock = System.Windows.Forms.DockStyle.Left
        Me.OdbcIconPictureBox.Image = My.Resources.Resources.image2
        Me.OdbcIconPictureBox.Location = New System.Drawing.Point(0, 0)
        Me.OdbcIconPictureBox.Name = "PictureBox1"
        Me.OdbcIconPictureBox.Size = New System.Drawing.Size(18, 19)
        Me.OdbcIconPictureBox.TabIndex = 3
        Me.OdbcIconPictureBox.TabStop = False
        '
        'PrerequisiteLabel
        '
        Me.PrerequisiteLabel.AutoSize = True
        Me.PrerequisiteLabel.BackColor = System.Drawing.SystemColors.Control
        Me.PrerequisiteLabel.Location = New System.Drawing.Point(18, 3)
        Me.PrerequisiteLabel.Name = "Label3"
        Me.PrerequisiteLabel.Size = New System.Drawing.Size(410, 13)
        Me.PrerequisiteLabel.TabIndex = 30
        Me.PrerequisiteLabel.Text = "Prerequisite: ODBC logging and Custom logging roles must be added to this compute" & _
            "r."
        '
        'IisLogFilesDirectoryView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.OdbcPanel)
        Me.Controls.Add(Me.SeparatorGroupBox)
        Me.Controls.Add(Me.IntroLabel)
        Me.Controls.Add(Me.ServerPanel)
        Me.Name = "IISLogFilesDirectoryView"
        Me.Size = New System.Drawing.Size(524, 373)
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ServerPanel.ResumeLayout(False)
        Me.ServerPanel.PerformLayout()
        CType(Me.IisLogFilesGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.OdbcPanel.ResumeLayout(False)
        Me.OdbcPanel.PerformLayout()
        CType(Me.OdbcIconPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SeparatorGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents IntroLabel As System.Windows.Forms.Label
    Friend WithEvents ServerPanel As System.Windows.Forms.Panel
    Friend WithEvents LogDirectoriesLabel As System.Windows.Forms.Label
    Friend WithEvents GridRowsCountLabel As System.Windows.Forms.Label
    Friend WithEvents ServerNameLabel As System.Windows.Forms.Label
    Friend WithEvents ServerNamesComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents RemoveButton As System.Windows.Forms.Button
    Friend WithEvents IisLogFilesGrid As System.Windows.Forms.DataGridView
    Friend WithEvents IisLogFilesPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents IisLogFilesPathLabel As System.Windows.Forms.Label
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents AddButton As System.Windows.Forms.Button
    Friend WithEvents LogFolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents OdbcPanel As System.Windows.Forms.Panel
    Friend WithEvents OdbcIconPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents PrerequisiteLabel As System.Windows.Forms.Label

End Class
