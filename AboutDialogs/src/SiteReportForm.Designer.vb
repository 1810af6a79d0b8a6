<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SiteReportForm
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
        Me.components = New System.ComponentModel.Container()
        Dim dataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SiteReportForm))
        Me.ReportNameBox = New System.Windows.Forms.TextBox()
        Me.ReportNameLabel = New System.Windows.Forms.Label()
        Me.UrlLabel = New System.Windows.Forms.Label()
        Me.GridPanel = New System.Windows.Forms.Panel()
        Me.LastDaysPanel = New System.Windows.Forms.Panel()
        Me.LastDaysGoButton = New System.Windows.Forms.Button()
        Me.DaysLabel = New System.Windows.Forms.Label()
        Me.DaysUpDown = New System.Windows.Forms.NumericUpDown()
        Me.LastDaysLabel = New System.Windows.Forms.Label()
        Me.SiteGrid = New System.Windows.Forms.DataGridView()
        Me.DateRangePanel = New System.Windows.Forms.Panel()
        Me.DateRangeLabel = New System.Windows.Forms.Label()
        Me.GoPanel = New System.Windows.Forms.Panel()
        Me.GoButton = New System.Windows.Forms.Button()
        Me.LastLabel = New System.Windows.Forms.Label()
        Me.UrlBox = New System.Windows.Forms.TextBox()
        Me.InputPanel = New System.Windows.Forms.Panel()
        Me.ModifyButton = New System.Windows.Forms.Button()
        Me.AvailableSincePanel = New System.Windows.Forms.Panel()
        Me.AvailableSinceLabel = New System.Windows.Forms.Label()
        Me.ChangeLogSinceLabel = New System.Windows.Forms.Label()
        Me.GroupByPanel = New System.Windows.Forms.Panel()
        Me.GroupByCombo = New System.Windows.Forms.ComboBox()
        Me.GroupByLabel = New System.Windows.Forms.Label()
        Me.ScopeBox = New System.Windows.Forms.TextBox()
        Me.ScopeLabel = New System.Windows.Forms.Label()
        Me.TipProvider = New System.Windows.Forms.ToolTip(Me.components)
        Me.GridPanel.SuspendLayout()
        Me.LastDaysPanel.SuspendLayout()
        CType(Me.DaysUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SiteGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DateRangePanel.SuspendLayout()
        Me.GoPanel.SuspendLayout()
        Me.InputPanel.SuspendLayout()
        Me.AvailableSincePanel.SuspendLayout()
        Me.GroupByPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ReportNameBox
        '
        Me.ReportNameBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ReportNameBox.Location = New System.Drawing.Point(57, 7)
        Me.ReportNameBox.Name = "txtReportName"
        Me.ReportNameBox.ReadOnly = True
        Me.ReportNameBox.Size = New System.Drawing.Size(199, 21)
        Me.ReportNameBox.TabIndex = 1
        '
        'ReportNameLabel
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameLabel.Location = New System.Drawing.Point(4, 9)
        Me.ReportNameLabel.Name = "lblReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(49, 13)
        Me.ReportNameLabel.TabIndex = 0
        Me.ReportNameLabel.Text = "&Report:"
        '
        'UrlLabel
        '
        Me.UrlLabel.AutoSize = True
        Me.UrlLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UrlLabel.Location = New System.Drawing.Point(269, 9)
        Me.UrlLabel.Name = "lblURL"
        Me.UrlLabel.Size = New System.Drawing.Size(36, 13)
        Me.UrlLabel.TabIndex = 2
        Me.UrlLabel.Text = "&URL:"
        '
        'GridPanel
        '
        Me.GridPanel.Controls.Add(Me.LastDaysPanel)
        Me.GridPanel.Controls.Add(Me.SiteGrid)
        Me.GridPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridPanel.Location = New System.Drawing.Point(0, 60)
        Me.GridPanel.Name = "pnlVSGrid"
        Me.GridPanel.Size = New System.Drawing.Size(1155, 521)
        Me.GridPanel.TabIndex = 28
        '
        'LastDaysPanel
        '
        Me.LastDaysPanel.Controls.Add(Me.LastDaysGoButton)
        Me.LastDaysPanel.Controls.Add(Me.DaysLabel)
        Me.LastDaysPanel.Controls.Add(Me.DaysUpDown)
        Me.LastDaysPanel.Controls.Add(Me.LastDaysLabel)
        Me.LastDaysPanel.Location = New System.Drawing.Point(227, 173)
        Me.LastDaysPanel.Name = "DaysPanel1"
        Me.LastDaysPanel.Size = New System.Drawing.Size(152, 27)
        Me.LastDaysPanel.TabIndex = 30
        Me.LastDaysPanel.Visible = False
        '
        'LastDaysGoButton
        '
        Me.LastDaysGoButton.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.LastDaysGoButton.BackgroundImage = CType(resources.GetObject("cmdGo1.BackgroundImage"), System.Drawing.Image)
        Me.LastDaysGoButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.LastDaysGoButton.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.LastDaysGoButton.Location = New System.Drawing.Point(108, 1)
        Me.LastDaysGoButton.Name = "cmdGo1"
        Me.LastDaysGoButton.Size = New System.Drawing.Size(26, 24)
        Me.LastDaysGoButton.TabIndex = 2
        Me.LastDaysGoButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.LastDaysGoButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.LastDaysGoButton.UseVisualStyleBackColor = True
        '
        'DaysLabel
        '
        Me.DaysLabel.AutoSize = True
        Me.DaysLabel.Location = New System.Drawing.Point(77, 8)
        Me.DaysLabel.Name = "lblDays1"
        Me.DaysLabel.Size = New System.Drawing.Size(31, 13)
        Me.DaysLabel.TabIndex = 1
        Me.DaysLabel.Text = "Days"
        '
        'DaysUpDown
        '
        Me.DaysUpDown.Location = New System.Drawing.Point(34, 4)
        Me.DaysUpDown.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        Me.DaysUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.DaysUpDown.Name = "DaysUpDown1"
        Me.DaysUpDown.Size = New System.Drawing.Size(38, 21)
        Me.DaysUpDown.TabIndex = 0
        Me.DaysUpDown.Value = New Decimal(New Integer() {7, 0, 0, 0})
        '
        'LastDaysLabel
        '
        Me.LastDaysLabel.AutoSize = True
        Me.LastDaysLabel.Location = New System.Drawing.Point(1, 8)
        Me.LastDaysLabel.Name = "lblLast1"
        Me.LastDaysLabel.Size = New System.Drawing.Size(27, 13)
        Me.LastDaysLabel.TabIndex = 16
        Me.LastDaysLabel.Text = "&Last"
        '
        'SiteGrid
        '
        Me.SiteGrid.AllowUserToAddRows = False
        Me.SiteGrid.AllowUserToDeleteRows = False
        Me.SiteGrid.AllowUserToResizeRows = False
        Me.SiteGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        dataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        dataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.LightBlue
        dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText
        dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.SiteGrid.DefaultCellStyle = dataGridViewCellStyle2
        Me.SiteGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SiteGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.SiteGrid.Location = New System.Drawing.Point(0, 0)
        Me.SiteGrid.MultiSelect = False
        Me.SiteGrid.Name = "siteGrid"
        Me.SiteGrid.ReadOnly = True
        Me.SiteGrid.RowHeadersVisible = False
        Me.SiteGrid.ShowEditingIcon = False
        Me.SiteGrid.Size = New System.Drawing.Size(1155, 521)
        Me.SiteGrid.TabIndex = 0
        '
        'DateRangePanel
        '
        Me.DateRangePanel.Controls.Add(Me.DateRangeLabel)
        Me.DateRangePanel.Controls.Add(Me.GoPanel)
        Me.DateRangePanel.Controls.Add(Me.LastLabel)
        Me.DateRangePanel.Location = New System.Drawing.Point(598, 31)
        Me.DateRangePanel.Name = "DaysPanel"
        Me.DateRangePanel.Size = New System.Drawing.Size(410, 27)
        Me.DateRangePanel.TabIndex = 8
        Me.DateRangePanel.Visible = False
        '
        'DateRangeLabel
        '
        Me.DateRangeLabel.AutoSize = True
        Me.DateRangeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DateRangeLabel.Location = New System.Drawing.Point(1, 7)
        Me.DateRangeLabel.Name = "lblDateRange"
        Me.DateRangeLabel.Size = New System.Drawing.Size(74, 13)
        Me.DateRangeLabel.TabIndex = 19
        Me.DateRangeLabel.Text = "Date range:"
        '
        'GoPanel
        '
        Me.GoPanel.Controls.Add(Me.GoButton)
        Me.GoPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.GoPanel.Location = New System.Drawing.Point(367, 0)
        Me.GoPanel.Name = "Panel2"
        Me.GoPanel.Size = New System.Drawing.Size(43, 27)
        Me.GoPanel.TabIndex = 17
        '
        'GoButton
        '
        Me.GoButton.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.GoButton.BackgroundImage = My.Resources.Resources.Go
        Me.GoButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.GoButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.GoButton.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.GoButton.Location = New System.Drawing.Point(17, 0)
        Me.GoButton.Name = "cmdGo"
        Me.GoButton.Size = New System.Drawing.Size(26, 27)
        Me.GoButton.TabIndex = 2
        Me.GoButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.GoButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.TipProvider.SetToolTip(Me.GoButton, "Go")
        Me.GoButton.UseVisualStyleBackColor = True
        Me.GoButton.Visible = False
        '
        'LastLabel
        '
        Me.LastLabel.AutoSize = True
        Me.LastLabel.Location = New System.Drawing.Point(81, 7)
        Me.LastLabel.Name = "lblLast"
        Me.LastLabel.Size = New System.Drawing.Size(68, 13)
        Me.LastLabel.TabIndex = 16
        Me.LastLabel.Text = "Last 30 days"
        '
        'UrlBox
        '
        Me.UrlBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UrlBox.Location = New System.Drawing.Point(331, 7)
        Me.UrlBox.Name = "txtURL"
        Me.UrlBox.ReadOnly = True
        Me.UrlBox.Size = New System.Drawing.Size(250, 21)
        Me.UrlBox.TabIndex = 3
        '
        'InputPanel
        '
        Me.InputPanel.BackColor = System.Drawing.SystemColors.Control
        Me.InputPanel.Controls.Add(Me.ModifyButton)
        Me.InputPanel.Controls.Add(Me.AvailableSincePanel)
        Me.InputPanel.Controls.Add(Me.GroupByPanel)
        Me.InputPanel.Controls.Add(Me.DateRangePanel)
        Me.InputPanel.Controls.Add(Me.ScopeBox)
        Me.InputPanel.Controls.Add(Me.ScopeLabel)
        Me.InputPanel.Controls.Add(Me.UrlBox)
        Me.InputPanel.Controls.Add(Me.ReportNameBox)
        Me.InputPanel.Controls.Add(Me.ReportNameLabel)
        Me.InputPanel.Controls.Add(Me.UrlLabel)
        Me.InputPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.InputPanel.Location = New System.Drawing.Point(0, 0)
        Me.InputPanel.Name = "Panel_Input"
        Me.InputPanel.Size = New System.Drawing.Size(1155, 60)
        Me.InputPanel.TabIndex = 0
        '
        'ModifyButton
        '
        Me.ModifyButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ModifyButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ModifyButton.FlatAppearance.BorderSize = 0
        Me.ModifyButton.Image = CType(resources.GetObject("cmdModify.Image"), System.Drawing.Image)
        Me.ModifyButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ModifyButton.Location = New System.Drawing.Point(1053, 6)
        Me.ModifyButton.Name = "cmdModify"
        Me.ModifyButton.Size = New System.Drawing.Size(95, 45)
        Me.ModifyButton.TabIndex = 33
        Me.ModifyButton.Text = "&Modify Report..."
        Me.ModifyButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.TipProvider.SetToolTip(Me.ModifyButton, "Regenerate quick report...")
        Me.ModifyButton.UseVisualStyleBackColor = True
        '
        'AvailableSincePanel
        '
        Me.AvailableSincePanel.Controls.Add(Me.AvailableSinceLabel)
        Me.AvailableSincePanel.Controls.Add(Me.ChangeLogSinceLabel)
        Me.AvailableSincePanel.Location = New System.Drawing.Point(598, 7)
        Me.AvailableSincePanel.Name = "ReportAvailableSinceDatePanel"
        Me.AvailableSincePanel.Size = New System.Drawing.Size(410, 21)
        Me.AvailableSincePanel.TabIndex = 30
        Me.AvailableSincePanel.Visible = False
        '
        'AvailableSinceLabel
        '
        Me.AvailableSinceLabel.AutoSize = True
        Me.AvailableSinceLabel.Location = New System.Drawing.Point(127, 4)
        Me.AvailableSinceLabel.Name = "lblReportAvailableSinceDate"
        Me.AvailableSinceLabel.Size = New System.Drawing.Size(0, 13)
        Me.AvailableSinceLabel.TabIndex = 30
        '
        'ChangeLogSinceLabel
        '
        Me.ChangeLogSinceLabel.AutoSize = True
        Me.ChangeLogSinceLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.ChangeLogSinceLabel.Location = New System.Drawing.Point(-1, 4)
        Me.ChangeLogSinceLabel.Name = "lblChangeLogReportDataSince"
        Me.ChangeLogSinceLabel.Size = New System.Drawing.Size(127, 13)
        Me.ChangeLogSinceLabel.TabIndex = 29
        Me.ChangeLogSinceLabel.Text = "Data available since:"
        '
        'GroupByPanel
        '
        Me.GroupByPanel.Controls.Add(Me.GroupByCombo)
        Me.GroupByPanel.Controls.Add(Me.GroupByLabel)
        Me.GroupByPanel.Location = New System.Drawing.Point(259, 31)
        Me.GroupByPanel.Name = "PanelGroupBy"
        Me.GroupByPanel.Size = New System.Drawing.Size(325, 27)
        Me.GroupByPanel.TabIndex = 6
        Me.GroupByPanel.Visible = False
        '
        'GroupByCombo
        '
        Me.GroupByCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GroupByCombo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupByCombo.Location = New System.Drawing.Point(72, 3)
        Me.GroupByCombo.Name = "CmbGrpBy"
        Me.GroupByCombo.Size = New System.Drawing.Size(250, 21)
        Me.GroupByCombo.TabIndex = 1
        '
        'GroupByLabel
        '
        Me.GroupByLabel.AutoSize = True
        Me.GroupByLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupByLabel.Location = New System.Drawing.Point(8, 5)
        Me.GroupByLabel.Name = "lblGroupBy"
        Me.GroupByLabel.Size = New System.Drawing.Size(66, 13)
        Me.GroupByLabel.TabIndex = 0
        Me.GroupByLabel.Text = "&Group by: "
        '
        'ScopeBox
        '
        Me.ScopeBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ScopeBox.Location = New System.Drawing.Point(57, 33)
        Me.ScopeBox.Name = "txtScope"
        Me.ScopeBox.ReadOnly = True
        Me.ScopeBox.Size = New System.Drawing.Size(199, 21)
        Me.ScopeBox.TabIndex = 5
        '
        'ScopeLabel
        '
        Me.ScopeLabel.AutoSize = True
        Me.ScopeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScopeLabel.Location = New System.Drawing.Point(4, 35)
        Me.ScopeLabel.Name = "lblScope"
        Me.ScopeLabel.Size = New System.Drawing.Size(47, 13)
        Me.ScopeLabel.TabIndex = 4
        Me.ScopeLabel.Text = "&Scope:"
        '
        'SiteReportForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(1155, 581)
        Me.Controls.Add(Me.GridPanel)
        Me.Controls.Add(Me.InputPanel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "SiteForm"
        Me.ShowInTaskbar = False
        Me.Text = "Site"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.GridPanel.ResumeLayout(False)
        Me.LastDaysPanel.ResumeLayout(False)
        Me.LastDaysPanel.PerformLayout()
        CType(Me.DaysUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SiteGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DateRangePanel.ResumeLayout(False)
        Me.DateRangePanel.PerformLayout()
        Me.GoPanel.ResumeLayout(False)
        Me.InputPanel.ResumeLayout(False)
        Me.InputPanel.PerformLayout()
        Me.AvailableSincePanel.ResumeLayout(False)
        Me.AvailableSincePanel.PerformLayout()
        Me.GroupByPanel.ResumeLayout(False)
        Me.GroupByPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReportNameBox As System.Windows.Forms.TextBox
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents UrlLabel As System.Windows.Forms.Label
    Friend WithEvents GridPanel As System.Windows.Forms.Panel
    Friend WithEvents InputPanel As System.Windows.Forms.Panel
    Friend WithEvents ScopeLabel As System.Windows.Forms.Label
    Friend WithEvents GroupByPanel As System.Windows.Forms.Panel
    Public WithEvents GroupByCombo As System.Windows.Forms.ComboBox
    Friend WithEvents GroupByLabel As System.Windows.Forms.Label
    Public WithEvents UrlBox As System.Windows.Forms.TextBox
    Public WithEvents ScopeBox As System.Windows.Forms.TextBox
    Friend WithEvents LastDaysPanel As System.Windows.Forms.Panel
    Friend WithEvents LastDaysGoButton As System.Windows.Forms.Button
    Friend WithEvents DaysLabel As System.Windows.Forms.Label
    Friend WithEvents DaysUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents LastDaysLabel As System.Windows.Forms.Label
    Friend WithEvents SiteGrid As System.Windows.Forms.DataGridView
    Friend WithEvents DateRangePanel As System.Windows.Forms.Panel
    Friend WithEvents GoPanel As System.Windows.Forms.Panel
    Friend WithEvents GoButton As System.Windows.Forms.Button
    Friend WithEvents LastLabel As System.Windows.Forms.Label
    Friend WithEvents DateRangeLabel As System.Windows.Forms.Label
    Friend WithEvents TipProvider As System.Windows.Forms.ToolTip
    Friend WithEvents AvailableSincePanel As System.Windows.Forms.Panel
    Friend WithEvents AvailableSinceLabel As System.Windows.Forms.Label
    Friend WithEvents ChangeLogSinceLabel As System.Windows.Forms.Label
    Friend WithEvents ModifyButton As System.Windows.Forms.Button
End Class
