<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CriteriaPage
    Inherits WizardTypes.ReportPageBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim CriteriaGrid_csDataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CriteriaGrid_csDataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CriteriaGrid_csDataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CriteriaPage))
        Me.SiteSummaryLabel = New System.Windows.Forms.Label()
        Me.ReportNameLabel = New System.Windows.Forms.Label()
        Me.CriteriaGrid = New System.Windows.Forms.DataGridView()
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.PageIcon = New System.Windows.Forms.PictureBox()
        Me.BannerPicture = New System.Windows.Forms.PictureBox()
        Me.SeparatorGroupBox = New System.Windows.Forms.GroupBox()
        Me.EditButton = New System.Windows.Forms.Button()
        Me.ApplyToButton = New System.Windows.Forms.Button()
        Me.ResetToTaskButton = New System.Windows.Forms.Button()
        Me.ResetToCustomReportButton = New System.Windows.Forms.Button()
        CType(Me.CriteriaGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TopPanel.SuspendLayout()
        CType(Me.PageIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BannerPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SiteSummaryLabel
        '
        Me.SiteSummaryLabel.AutoSize = True
        Me.SiteSummaryLabel.Location = New System.Drawing.Point(84, 60)
        Me.SiteSummaryLabel.Name = "lblReportName"
        Me.SiteSummaryLabel.Size = New System.Drawing.Size(71, 13)
        Me.SiteSummaryLabel.TabIndex = 3
        Me.SiteSummaryLabel.Text = "Site Summary"
        '
        'ReportNameLabel
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameLabel.Location = New System.Drawing.Point(6, 60)
        Me.ReportNameLabel.Name = "lblDispReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(84, 13)
        Me.ReportNameLabel.TabIndex = 2
        Me.ReportNameLabel.Text = "Report Name:"
        '
        'CriteriaGrid
        '
        Me.CriteriaGrid.AllowUserToAddRows = False
        Me.CriteriaGrid.AllowUserToDeleteRows = False
        Me.CriteriaGrid.AllowUserToResizeColumns = False
        Me.CriteriaGrid.AllowUserToResizeRows = False
        Me.CriteriaGrid.BackgroundColor = System.Drawing.SystemColors.Window
        Me.CriteriaGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        CriteriaGrid_csDataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        CriteriaGrid_csDataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        CriteriaGrid_csDataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CriteriaGrid_csDataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        CriteriaGrid_csDataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CriteriaGrid_csDataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        CriteriaGrid_csDataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CriteriaGrid.ColumnHeadersDefaultCellStyle = CriteriaGrid_csDataGridViewCellStyle1
        Me.CriteriaGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        CriteriaGrid_csDataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        CriteriaGrid_csDataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        CriteriaGrid_csDataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CriteriaGrid_csDataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        CriteriaGrid_csDataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CriteriaGrid_csDataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        CriteriaGrid_csDataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.CriteriaGrid.DefaultCellStyle = CriteriaGrid_csDataGridViewCellStyle2
        Me.CriteriaGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.CriteriaGrid.Location = New System.Drawing.Point(9, 86)
        Me.CriteriaGrid.MultiSelect = False
        Me.CriteriaGrid.Name = "CriteriaGrid"
        Me.CriteriaGrid.ReadOnly = True
        CriteriaGrid_csDataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        CriteriaGrid_csDataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        CriteriaGrid_csDataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CriteriaGrid_csDataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        CriteriaGrid_csDataGridViewCellStyle3.NullValue = "vbnewline"
        CriteriaGrid_csDataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CriteriaGrid_csDataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        CriteriaGrid_csDataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CriteriaGrid.RowHeadersDefaultCellStyle = CriteriaGrid_csDataGridViewCellStyle3
        Me.CriteriaGrid.RowHeadersVisible = False
        Me.CriteriaGrid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.CriteriaGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.CriteriaGrid.Size = New System.Drawing.Size(618, 250)
        Me.CriteriaGrid.TabIndex = 4
        '
        'HeaderLabel
        '
        Me.HeaderLabel.AutoSize = True
        Me.HeaderLabel.BackColor = System.Drawing.Color.WhiteSmoke
        Me.HeaderLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderLabel.Location = New System.Drawing.Point(45, 11)
        Me.HeaderLabel.Name = "lblHeader"
        Me.HeaderLabel.Size = New System.Drawing.Size(135, 13)
        Me.HeaderLabel.TabIndex = 0
        Me.HeaderLabel.Text = "Specify Report Criteria"
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.BackColor = System.Drawing.Color.White
        Me.DescriptionLabel.Location = New System.Drawing.Point(56, 26)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(391, 13)
        Me.DescriptionLabel.TabIndex = 1
        Me.DescriptionLabel.Text = "Click Edit or double click a row to specify the criteria to filter report data ("& _ 
            "Optional)."
        '
        'TopPanel
        '
        Me.TopPanel.Controls.Add(Me.DescriptionLabel)
        Me.TopPanel.Controls.Add(Me.HeaderLabel)
        Me.TopPanel.Controls.Add(Me.PageIcon)
        Me.TopPanel.Controls.Add(Me.BannerPicture)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "TopPanel"
        Me.TopPanel.Size = New System.Drawing.Size(637, 47)
        Me.TopPanel.TabIndex = 0
        '
        'PageIcon
        '
        Me.PageIcon.Image = CType(resources.GetObject("PicPageIcon.Image"),System.Drawing.Image)
        Me.PageIcon.Location = New System.Drawing.Point(9, 9)
        Me.PageIcon.Name = "PicPageIcon"
        Me.PageIcon.Size = New System.Drawing.Size(31, 31)
        Me.PageIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PageIcon.TabIndex = 3
        Me.PageIcon.TabStop = false
        '
        'BannerPicture
        '
        Me.BannerPicture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BannerPicture.Image = CType(resources.GetObject("Banner.Image"),System.Drawing.Image)
        Me.BannerPicture.Location = New System.Drawing.Point(0, 0)
        Me.BannerPicture.Name = "Banner"
        Me.BannerPicture.Size = New System.Drawing.Size(637, 47)
        Me.BannerPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BannerPicture.TabIndex = 1
        Me.BannerPicture.TabStop = false
        '
        'SeparatorGroupBox
        '
        Me.SeparatorGroupBox.Location = New System.Drawing.Point(-1, 42)
        Me.SeparatorGroupBox.Name = "grpSep"
        Me.SeparatorGroupBox.Size = New System.Drawing.Size(639, 8)
        Me.SeparatorGroupBox.TabIndex = 1
        Me.SeparatorGroupBox.TabStop = false
        '
        'EditButton
        '
        Me.EditButton.Location = New System.Drawing.Point(568, 342)
        Me.EditButton.Name = "cmdEdit"
        Me.EditButton.Size = New System.Drawing.Size(59, 24)
        Me.EditButton.TabIndex = 6
        Me.EditButton.Text = "&Edit..."
        Me.EditButton.UseVisualStyleBackColor = true
        '
        'ApplyToButton
        '
        Me.ApplyToButton.Location = New System.Drawing.Point(9, 342)
        Me.ApplyToButton.Name = "cmdApplyTo"
        Me.ApplyToButton.Size = New System.Drawing.Size(75, 23)
        Me.ApplyToButton.TabIndex = 5
        Me.ApplyToButton.Text = "&Apply to..."
        '
        'ResetToTaskButton
        '
        Me.ResetToTaskButton.Location = New System.Drawing.Point(90, 342)
        Me.ResetToTaskButton.Name = "cmdLoadFromTask"
        Me.ResetToTaskButton.Size = New System.Drawing.Size(121, 23)
        Me.ResetToTaskButton.TabIndex = 10
        Me.ResetToTaskButton.Text = "Reset to &task settings"
        Me.ResetToTaskButton.UseVisualStyleBackColor = true
        '
        'ResetToCustomReportButton
        '
        Me.ResetToCustomReportButton.Location = New System.Drawing.Point(217, 342)
        Me.ResetToCustomReportButton.Name = "cmdLoadFromCustomReportMGR"
        Me.ResetToCustomReportButton.Size = New System.Drawing.Size(165, 23)
        Me.ResetToCustomReportButton.TabIndex = 9
        Me.ResetToCustomReportButton.Text = "Reset to c&ustom report settings"
        Me.ResetToCustomReportButton.UseVisualStyleBackColor = true
        '
        'CriteriaPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ResetToTaskButton)
        Me.Controls.Add(Me.ResetToCustomReportButton)
        Me.Controls.Add(Me.ApplyToButton)
        Me.Controls.Add(Me.EditButton)
        Me.Controls.Add(Me.SiteSummaryLabel)
        Me.Controls.Add(Me.ReportNameLabel)
        Me.Controls.Add(Me.CriteriaGrid)
        Me.Controls.Add(Me.TopPanel)
        Me.Controls.Add(Me.SeparatorGroupBox)
        Me.Name = "PRCriteriaPage"
        Me.Size = New System.Drawing.Size(637, 369)
        CType(Me.CriteriaGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TopPanel.ResumeLayout(false)
        Me.TopPanel.PerformLayout
        CType(Me.PageIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BannerPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents SiteSummaryLabel As System.Windows.Forms.Label
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents CriteriaGrid As System.Windows.Forms.DataGridView
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents PageIcon As System.Windows.Forms.PictureBox
    Friend WithEvents BannerPicture As System.Windows.Forms.PictureBox
    Friend WithEvents SeparatorGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents EditButton As System.Windows.Forms.Button
    Friend WithEvents ApplyToButton As System.Windows.Forms.Button
    Friend WithEvents ResetToTaskButton As System.Windows.Forms.Button
    Friend WithEvents ResetToCustomReportButton As System.Windows.Forms.Button

End Class
