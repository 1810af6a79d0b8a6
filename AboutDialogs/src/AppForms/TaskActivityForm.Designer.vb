Imports AboutDialogs
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.AppForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskActivityForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TaskActivityForm))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.HeaderPanel = New System.Windows.Forms.Panel()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.PageIconBox = New System.Windows.Forms.PictureBox()
        Me.BannerBox = New System.Windows.Forms.PictureBox()
        Me.SeparatorGroup = New System.Windows.Forms.GroupBox()
        Me.StatusInfoPanel = New System.Windows.Forms.Panel()
        Me.ElapsedTimeBox = New System.Windows.Forms.TextBox()
        Me.ElapsedTimeLabel = New System.Windows.Forms.Label()
        Me.EndTimeBox = New System.Windows.Forms.TextBox()
        Me.EndTimeLabel = New System.Windows.Forms.Label()
        Me.StartTimeBox = New System.Windows.Forms.TextBox()
        Me.TaskNameBox = New System.Windows.Forms.TextBox()
        Me.StartTimeLabel = New System.Windows.Forms.Label()
        Me.TaskNameLabel = New System.Windows.Forms.Label()
        Me.ButtonSeparatorGroup = New System.Windows.Forms.GroupBox()
        Me.UpButton = New System.Windows.Forms.Button()
        Me.DownButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.MainTabs = New System.Windows.Forms.TabControl()
        Me.FilesTab = New System.Windows.Forms.TabPage()
        Me.ResultsGrid = New System.Windows.Forms.DataGridView()
        Me.SettingsTab = New System.Windows.Forms.TabPage()
        Me.SettingsGrid = New System.Windows.Forms.DataGridView()
        Me.ExportButton = New System.Windows.Forms.Button()
        Me.PartialReportButton = New System.Windows.Forms.Button()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PageIconBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BannerBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusInfoPanel.SuspendLayout()
        Me.MainTabs.SuspendLayout()
        Me.FilesTab.SuspendLayout()
        CType(Me.ResultsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SettingsTab.SuspendLayout()
        CType(Me.SettingsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TopPanel
        '
        Me.HeaderPanel.Controls.Add(Me.DescriptionLabel)
        Me.HeaderPanel.Controls.Add(Me.PageIconBox)
        Me.HeaderPanel.Controls.Add(Me.BannerBox)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "TopPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(671, 47)
        Me.HeaderPanel.TabIndex = 0
        '
        'lblDescription
        '
        Me.DescriptionLabel.BackColor = System.Drawing.Color.White
        Me.DescriptionLabel.Location = New System.Drawing.Point(47, 9)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(517, 30)
        Me.DescriptionLabel.TabIndex = 0
        Me.DescriptionLabel.Text = "The exported files details for all or a selected history event is shown below. Se" & _
            "lect a task from the top grid to view the reports and its corresponding settings" & _
            " in the bottom grid."
        '
        'PageIcon
        '
        Me.PageIconBox.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.PageIconBox.Image = CType(resources.GetObject("PageIcon.Image"), System.Drawing.Image)
        Me.PageIconBox.Location = New System.Drawing.Point(9, 9)
        Me.PageIconBox.Name = "PageIcon"
        Me.PageIconBox.Size = New System.Drawing.Size(32, 32)
        Me.PageIconBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PageIconBox.TabIndex = 3
        Me.PageIconBox.TabStop = False
        '
        'Banner
        '
        Me.BannerBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BannerBox.Image = CType(resources.GetObject("Banner.Image"), System.Drawing.Image)
        Me.BannerBox.Location = New System.Drawing.Point(0, 0)
        Me.BannerBox.Name = "Banner"
        Me.BannerBox.Size = New System.Drawing.Size(671, 47)
        Me.BannerBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BannerBox.TabIndex = 1
        Me.BannerBox.TabStop = False
        '
        'grpSep
        '
        Me.SeparatorGroup.Location = New System.Drawing.Point(0, 42)
        Me.SeparatorGroup.Name = "grpSep"
        Me.SeparatorGroup.Size = New System.Drawing.Size(746, 9)
        Me.SeparatorGroup.TabIndex = 1
        Me.SeparatorGroup.TabStop = False
        '
        'StatusInfoPanel
        '
        Me.StatusInfoPanel.Controls.Add(Me.ElapsedTimeBox)
        Me.StatusInfoPanel.Controls.Add(Me.ElapsedTimeLabel)
        Me.StatusInfoPanel.Controls.Add(Me.EndTimeBox)
        Me.StatusInfoPanel.Controls.Add(Me.EndTimeLabel)
        Me.StatusInfoPanel.Controls.Add(Me.StartTimeBox)
        Me.StatusInfoPanel.Controls.Add(Me.TaskNameBox)
        Me.StatusInfoPanel.Controls.Add(Me.StartTimeLabel)
        Me.StatusInfoPanel.Controls.Add(Me.TaskNameLabel)
        Me.StatusInfoPanel.Location = New System.Drawing.Point(5, 56)
        Me.StatusInfoPanel.Name = "StatusInfoPanel"
        Me.StatusInfoPanel.Size = New System.Drawing.Size(614, 66)
        Me.StatusInfoPanel.TabIndex = 2
        '
        'txtElapsedTime
        '
        Me.ElapsedTimeBox.Location = New System.Drawing.Point(513, 39)
        Me.ElapsedTimeBox.Name = "txtElapsedTime"
        Me.ElapsedTimeBox.ReadOnly = True
        Me.ElapsedTimeBox.Size = New System.Drawing.Size(85, 21)
        Me.ElapsedTimeBox.TabIndex = 0
        Me.ElapsedTimeBox.TabStop = False
        Me.ElapsedTimeBox.Text = "00:05:00"
        '
        'lblElapsedTime
        '
        Me.ElapsedTimeLabel.AutoSize = True
        Me.ElapsedTimeLabel.Location = New System.Drawing.Point(434, 42)
        Me.ElapsedTimeLabel.Name = "lblElapsedTime"
        Me.ElapsedTimeLabel.Size = New System.Drawing.Size(73, 13)
        Me.ElapsedTimeLabel.TabIndex = 0
        Me.ElapsedTimeLabel.Text = "Elapsed Time:"
        '
        'txtEndTime
        '
        Me.EndTimeBox.Location = New System.Drawing.Point(285, 39)
        Me.EndTimeBox.Name = "txtEndTime"
        Me.EndTimeBox.ReadOnly = True
        Me.EndTimeBox.Size = New System.Drawing.Size(143, 21)
        Me.EndTimeBox.TabIndex = 0
        Me.EndTimeBox.TabStop = False
        Me.EndTimeBox.Text = "10-07-2007 10:07:00 AM"
        '
        'lblEndTime
        '
        Me.EndTimeLabel.AutoSize = True
        Me.EndTimeLabel.Location = New System.Drawing.Point(225, 42)
        Me.EndTimeLabel.Name = "lblEndTime"
        Me.EndTimeLabel.Size = New System.Drawing.Size(54, 13)
        Me.EndTimeLabel.TabIndex = 0
        Me.EndTimeLabel.Text = "End Time:"
        '
        'txtStartTime
        '
        Me.StartTimeBox.Location = New System.Drawing.Point(76, 39)
        Me.StartTimeBox.Name = "txtStartTime"
        Me.StartTimeBox.ReadOnly = True
        Me.StartTimeBox.Size = New System.Drawing.Size(143, 21)
        Me.StartTimeBox.TabIndex = 0
        Me.StartTimeBox.TabStop = False
        Me.StartTimeBox.Text = "10-07-2007 10:02:00 AM"
        '
        'txtTaskName
        '
        Me.TaskNameBox.Location = New System.Drawing.Point(76, 8)
        Me.TaskNameBox.Name = "txtTaskName"
        Me.TaskNameBox.ReadOnly = True
        Me.TaskNameBox.Size = New System.Drawing.Size(522, 21)
        Me.TaskNameBox.TabIndex = 0
        Me.TaskNameBox.Text = "Task 1"
        '
        'lblStartTime
        '
        Me.StartTimeLabel.AutoSize = True
        Me.StartTimeLabel.Location = New System.Drawing.Point(16, 42)
        Me.StartTimeLabel.Name = "lblStartTime"
        Me.StartTimeLabel.Size = New System.Drawing.Size(60, 13)
        Me.StartTimeLabel.TabIndex = 0
        Me.StartTimeLabel.Text = "Start Time:"
        '
        'lblTaskName
        '
        Me.TaskNameLabel.AutoSize = True
        Me.TaskNameLabel.Location = New System.Drawing.Point(13, 11)
        Me.TaskNameLabel.Name = "lblTaskName"
        Me.TaskNameLabel.Size = New System.Drawing.Size(63, 13)
        Me.TaskNameLabel.TabIndex = 0
        Me.TaskNameLabel.Text = "Task Name:"
        '
        'grpSep1
        '
        Me.ButtonSeparatorGroup.Location = New System.Drawing.Point(-11, 408)
        Me.ButtonSeparatorGroup.Name = "grpSep1"
        Me.ButtonSeparatorGroup.Size = New System.Drawing.Size(688, 9)
        Me.ButtonSeparatorGroup.TabIndex = 6
        Me.ButtonSeparatorGroup.TabStop = False
        '
        'UPButton
        '
        Me.UpButton.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.UpButton.Enabled = False
        Me.UpButton.Image = CType(resources.GetObject("UPButton.Image"), System.Drawing.Image)
        Me.UpButton.Location = New System.Drawing.Point(609, 62)
        Me.UpButton.Name = "UPButton"
        Me.UpButton.Size = New System.Drawing.Size(27, 24)
        Me.UpButton.TabIndex = 1
        Me.UpButton.UseVisualStyleBackColor = False
        '
        'DownButton
        '
        Me.DownButton.Image = CType(resources.GetObject("DownButton.Image"), System.Drawing.Image)
        Me.DownButton.Location = New System.Drawing.Point(609, 96)
        Me.DownButton.Name = "DownButton"
        Me.DownButton.Size = New System.Drawing.Size(27, 24)
        Me.DownButton.TabIndex = 2
        Me.DownButton.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Location = New System.Drawing.Point(592, 423)
        Me.CloseButton.Name = "cmdClose"
        Me.CloseButton.Size = New System.Drawing.Size(74, 24)
        Me.CloseButton.TabIndex = 7
        Me.CloseButton.Text = "&Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'TabControl
        '
        Me.MainTabs.Controls.Add(Me.FilesTab)
        Me.MainTabs.Controls.Add(Me.SettingsTab)
        Me.MainTabs.Location = New System.Drawing.Point(5, 122)
        Me.MainTabs.Name = "TabControl"
        Me.MainTabs.SelectedIndex = 0
        Me.MainTabs.Size = New System.Drawing.Size(661, 288)
        Me.MainTabs.TabIndex = 3
        '
        'TabPage1
        '
        Me.FilesTab.Controls.Add(Me.ResultsGrid)
        Me.FilesTab.Location = New System.Drawing.Point(4, 22)
        Me.FilesTab.Name = "TabPage1"
        Me.FilesTab.Padding = New System.Windows.Forms.Padding(3)
        Me.FilesTab.Size = New System.Drawing.Size(653, 262)
        Me.FilesTab.TabIndex = 0
        Me.FilesTab.Text = "Files List"
        Me.FilesTab.UseVisualStyleBackColor = True
        '
        'Grid
        '
        Me.ResultsGrid.AllowUserToAddRows = False
        Me.ResultsGrid.AllowUserToDeleteRows = False
        Me.ResultsGrid.AllowUserToOrderColumns = True
        Me.ResultsGrid.AllowUserToResizeColumns = False
        Me.ResultsGrid.AllowUserToResizeRows = False
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        Me.ResultsGrid.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.ResultsGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ResultsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ResultsGrid.DefaultCellStyle = DataGridViewCellStyle2
        Me.ResultsGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResultsGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.ResultsGrid.Location = New System.Drawing.Point(3, 3)
        Me.ResultsGrid.MultiSelect = False
        Me.ResultsGrid.Name = "Grid"
        Me.ResultsGrid.RowHeadersVisible = False
        Me.ResultsGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.ResultsGrid.ShowCellErrors = False
        Me.ResultsGrid.ShowRowErrors = False
        Me.ResultsGrid.Size = New System.Drawing.Size(647, 256)
        Me.ResultsGrid.TabIndex = 4
        '
        'TabPage2
        '
        Me.SettingsTab.Controls.Add(Me.SettingsGrid)
        Me.SettingsTab.Location = New System.Drawing.Point(4, 22)
        Me.SettingsTab.Name = "TabPage2"
        Me.SettingsTab.Padding = New System.Windows.Forms.Padding(3)
        Me.SettingsTab.Size = New System.Drawing.Size(653, 262)
        Me.SettingsTab.TabIndex = 1
        Me.SettingsTab.Text = "Settings"
        Me.SettingsTab.UseVisualStyleBackColor = True
        '
        'SettingsGrid
        '
        Me.SettingsGrid.AllowUserToAddRows = False
        Me.SettingsGrid.AllowUserToDeleteRows = False
        Me.SettingsGrid.AllowUserToOrderColumns = True
        Me.SettingsGrid.AllowUserToResizeColumns = False
        Me.SettingsGrid.AllowUserToResizeRows = False
        Me.SettingsGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SettingsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.SettingsGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SettingsGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.SettingsGrid.Location = New System.Drawing.Point(3, 3)
        Me.SettingsGrid.Name = "SettingsGrid"
        Me.SettingsGrid.RowHeadersVisible = False
        Me.SettingsGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.SettingsGrid.ShowCellErrors = False
        Me.SettingsGrid.ShowRowErrors = False
        Me.SettingsGrid.Size = New System.Drawing.Size(647, 256)
        Me.SettingsGrid.TabIndex = 5
        '
        'cmdExport
        '
        Me.ExportButton.Location = New System.Drawing.Point(5, 424)
        Me.ExportButton.Name = "cmdExport"
        Me.ExportButton.Size = New System.Drawing.Size(75, 23)
        Me.ExportButton.TabIndex = 6
        Me.ExportButton.Text = "&Export"
        Me.ExportButton.UseVisualStyleBackColor = True
        '
        'btnPartialReport
        '
        Me.PartialReportButton.Location = New System.Drawing.Point(86, 424)
        Me.PartialReportButton.Name = "btnPartialReport"
        Me.PartialReportButton.Size = New System.Drawing.Size(138, 23)
        Me.PartialReportButton.TabIndex = 8
        Me.PartialReportButton.Text = "Generate Partial Report"
        Me.PartialReportButton.UseVisualStyleBackColor = True
        '
        'PRTaskActivityViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(671, 454)
        Me.Controls.Add(Me.PartialReportButton)
        Me.Controls.Add(Me.ExportButton)
        Me.Controls.Add(Me.MainTabs)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.DownButton)
        Me.Controls.Add(Me.UpButton)
        Me.Controls.Add(Me.ButtonSeparatorGroup)
        Me.Controls.Add(Me.StatusInfoPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.SeparatorGroup)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PRTaskActivityViewer"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Task Activity View"
        Me.HeaderPanel.ResumeLayout(False)
        Me.HeaderPanel.PerformLayout()
        CType(Me.PageIconBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BannerBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusInfoPanel.ResumeLayout(False)
        Me.StatusInfoPanel.PerformLayout()
        Me.MainTabs.ResumeLayout(False)
        Me.FilesTab.ResumeLayout(False)
        CType(Me.ResultsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SettingsTab.ResumeLayout(False)
        CType(Me.SettingsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents HeaderPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents PageIconBox As System.Windows.Forms.PictureBox
    Friend WithEvents BannerBox As System.Windows.Forms.PictureBox
    Friend WithEvents SeparatorGroup As System.Windows.Forms.GroupBox
    Friend WithEvents StatusInfoPanel As System.Windows.Forms.Panel
    Friend WithEvents EndTimeBox As System.Windows.Forms.TextBox
    Friend WithEvents EndTimeLabel As System.Windows.Forms.Label
    Friend WithEvents StartTimeBox As System.Windows.Forms.TextBox
    Friend WithEvents TaskNameBox As System.Windows.Forms.TextBox
    Friend WithEvents StartTimeLabel As System.Windows.Forms.Label
    Friend WithEvents TaskNameLabel As System.Windows.Forms.Label
    Friend WithEvents ElapsedTimeBox As System.Windows.Forms.TextBox
    Friend WithEvents ElapsedTimeLabel As System.Windows.Forms.Label
    Friend WithEvents ButtonSeparatorGroup As System.Windows.Forms.GroupBox
    Friend WithEvents UpButton As System.Windows.Forms.Button
    Friend WithEvents DownButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents MainTabs As System.Windows.Forms.TabControl
    Friend WithEvents FilesTab As System.Windows.Forms.TabPage
    Friend WithEvents ResultsGrid As System.Windows.Forms.DataGridView
    Friend WithEvents SettingsTab As System.Windows.Forms.TabPage
    Friend WithEvents SettingsGrid As System.Windows.Forms.DataGridView
    Friend WithEvents ExportButton As System.Windows.Forms.Button
    Friend WithEvents PartialReportButton As Button
End Class
End Namespace
