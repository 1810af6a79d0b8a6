<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WebApplicationReportForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WebApplicationReportForm))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.PanelInput = New System.Windows.Forms.Panel()
        Me.AvailableSincePanel = New System.Windows.Forms.Panel()
        Me.AvailableSinceLabel = New System.Windows.Forms.Label()
        Me.DataSinceLabel = New System.Windows.Forms.Label()
        Me.ModifyButton = New System.Windows.Forms.Button()
        Me.DaysPanel = New System.Windows.Forms.Panel()
        Me.DateRangeLabel = New System.Windows.Forms.Label()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.GoButton = New System.Windows.Forms.Button()
        Me.LastLabel = New System.Windows.Forms.Label()
        Me.GroupByCombo = New System.Windows.Forms.ComboBox()
        Me.GroupByLabel = New System.Windows.Forms.Label()
        Me.ScopeBox = New System.Windows.Forms.TextBox()
        Me.ScopeLabel = New System.Windows.Forms.Label()
        Me.UrlBox = New System.Windows.Forms.TextBox()
        Me.ReportNameBox = New System.Windows.Forms.TextBox()
        Me.ReportNameLabel = New System.Windows.Forms.Label()
        Me.UrlLabel = New System.Windows.Forms.Label()
        Me.VsGridPanel = New System.Windows.Forms.Panel()
        Me.ServerGrid = New System.Windows.Forms.DataGridView()
        Me.PanelInput.SuspendLayout()
        Me.AvailableSincePanel.SuspendLayout()
        Me.DaysPanel.SuspendLayout()
        Me.ButtonPanel.SuspendLayout()
        Me.VsGridPanel.SuspendLayout()
        CType(Me.ServerGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel_Input
        '
        Me.PanelInput.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.PanelInput.BackColor = System.Drawing.SystemColors.Control
        Me.PanelInput.Controls.Add(Me.AvailableSincePanel)
        Me.PanelInput.Controls.Add(Me.ModifyButton)
        Me.PanelInput.Controls.Add(Me.DaysPanel)
        Me.PanelInput.Controls.Add(Me.GroupByCombo)
        Me.PanelInput.Controls.Add(Me.GroupByLabel)
        Me.PanelInput.Controls.Add(Me.ScopeBox)
        Me.PanelInput.Controls.Add(Me.ScopeLabel)
        Me.PanelInput.Controls.Add(Me.UrlBox)
        Me.PanelInput.Controls.Add(Me.ReportNameBox)
        Me.PanelInput.Controls.Add(Me.ReportNameLabel)
        Me.PanelInput.Controls.Add(Me.UrlLabel)
        Me.PanelInput.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelInput.Location = New System.Drawing.Point(0, 0)
        Me.PanelInput.Name = "Panel_Input"
        Me.PanelInput.Size = New System.Drawing.Size(1052, 59)
        Me.PanelInput.TabIndex = 0
        '
        'ReportAvailableSinceDatePanel
        '
        Me.AvailableSincePanel.Controls.Add(Me.AvailableSinceLabel)
        Me.AvailableSincePanel.Controls.Add(Me.DataSinceLabel)
        Me.AvailableSincePanel.Location = New System.Drawing.Point(543, 6)
        Me.AvailableSincePanel.Name = "ReportAvailableSinceDatePanel"
        Me.AvailableSincePanel.Size = New System.Drawing.Size(418, 21)
        Me.AvailableSincePanel.TabIndex = 35
        Me.AvailableSincePanel.Visible = False
        '
        'lblReportAvailableSinceDate
        '
        Me.AvailableSinceLabel.AutoSize = True
        Me.AvailableSinceLabel.Location = New System.Drawing.Point(127, 4)
        Me.AvailableSinceLabel.Name = "lblReportAvailableSinceDate"
        Me.AvailableSinceLabel.Size = New System.Drawing.Size(0, 13)
        Me.AvailableSinceLabel.TabIndex = 30
        '
        'lblChangeLogReportDataSince
        '
        Me.DataSinceLabel.AutoSize = True
        Me.DataSinceLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.DataSinceLabel.Location = New System.Drawing.Point(3, 4)
        Me.DataSinceLabel.Name = "lblChangeLogReportDataSince"
        Me.DataSinceLabel.Size = New System.Drawing.Size(127, 13)
        Me.DataSinceLabel.TabIndex = 29
        Me.DataSinceLabel.Text = "Data available since:"
        '
        'cmdModify
        '
        Me.ModifyButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ModifyButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ModifyButton.FlatAppearance.BorderSize = 0
        Me.ModifyButton.Image = CType(resources.GetObject("cmdModify.Image"), System.Drawing.Image)
        Me.ModifyButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ModifyButton.Location = New System.Drawing.Point(949, 6)
        Me.ModifyButton.Name = "cmdModify"
        Me.ModifyButton.Size = New System.Drawing.Size(95, 45)
        Me.ModifyButton.TabIndex = 34
        Me.ModifyButton.Text = "&Modify Report..."
        Me.ModifyButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ModifyButton.UseVisualStyleBackColor = True
        '
        'DaysPanel
        '
        Me.DaysPanel.Controls.Add(Me.DateRangeLabel)
        Me.DaysPanel.Controls.Add(Me.ButtonPanel)
        Me.DaysPanel.Controls.Add(Me.LastLabel)
        Me.DaysPanel.Location = New System.Drawing.Point(547, 32)
        Me.DaysPanel.Name = "DaysPanel"
        Me.DaysPanel.Size = New System.Drawing.Size(337, 27)
        Me.DaysPanel.TabIndex = 8
        Me.DaysPanel.Visible = False
        '
        'lblDateRange
        '
        Me.DateRangeLabel.AutoSize = True
        Me.DateRangeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DateRangeLabel.Location = New System.Drawing.Point(0, 7)
        Me.DateRangeLabel.Name = "lblDateRange"
        Me.DateRangeLabel.Size = New System.Drawing.Size(74, 13)
        Me.DateRangeLabel.TabIndex = 18
        Me.DateRangeLabel.Text = "Date range:"
        '
        'Panel1
        '
        Me.ButtonPanel.Controls.Add(Me.GoButton)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.ButtonPanel.Location = New System.Drawing.Point(299, 0)
        Me.ButtonPanel.Name = "Panel1"
        Me.ButtonPanel.Size = New System.Drawing.Size(38, 27)
        Me.ButtonPanel.TabIndex = 17
        '
        'cmdGo
        '
        Me.GoButton.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.GoButton.BackgroundImage = CType(resources.GetObject("cmdGo.BackgroundImage"), System.Drawing.Image)
        Me.GoButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.GoButton.CausesValidation = False
        Me.GoButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.GoButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.GoButton.Location = New System.Drawing.Point(11, 0)
        Me.GoButton.Name = "cmdGo"
        Me.GoButton.Size = New System.Drawing.Size(27, 27)
        Me.GoButton.TabIndex = 2
        Me.GoButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.GoButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.GoButton.UseVisualStyleBackColor = True
        Me.GoButton.Visible = False
        '
        'lblLast
        '
        Me.LastLabel.AutoSize = True
        Me.LastLabel.Location = New System.Drawing.Point(75, 7)
        Me.LastLabel.Name = "lblLast"
        Me.LastLabel.Size = New System.Drawing.Size(68, 13)
        Me.LastLabel.TabIndex = 16
        Me.LastLabel.Text = "Last 30 days"
        '
        'CmbGrpBy
        '
        Me.GroupByCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GroupByCombo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupByCombo.Location = New System.Drawing.Point(331, 34)
        Me.GroupByCombo.Name = "CmbGrpBy"
        Me.GroupByCombo.Size = New System.Drawing.Size(199, 21)
        Me.GroupByCombo.TabIndex = 7
        '
        'lblGroupBy
        '
        Me.GroupByLabel.AutoSize = True
        Me.GroupByLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupByLabel.Location = New System.Drawing.Point(268, 36)
        Me.GroupByLabel.Name = "lblGroupBy"
        Me.GroupByLabel.Size = New System.Drawing.Size(66, 13)
        Me.GroupByLabel.TabIndex = 6
        Me.GroupByLabel.Text = "&Group by: "
        '
        'txtScope
        '
        Me.ScopeBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ScopeBox.Location = New System.Drawing.Point(54, 32)
        Me.ScopeBox.Name = "txtScope"
        Me.ScopeBox.ReadOnly = True
        Me.ScopeBox.Size = New System.Drawing.Size(199, 21)
        Me.ScopeBox.TabIndex = 5
        '
        'lblScope
        '
        Me.ScopeLabel.AutoSize = True
        Me.ScopeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScopeLabel.Location = New System.Drawing.Point(3, 34)
        Me.ScopeLabel.Name = "lblScope"
        Me.ScopeLabel.Size = New System.Drawing.Size(47, 13)
        Me.ScopeLabel.TabIndex = 4
        Me.ScopeLabel.Text = "&Scope:"
        '
        'txtURL
        '
        Me.UrlBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UrlBox.Location = New System.Drawing.Point(331, 6)
        Me.UrlBox.Name = "txtURL"
        Me.UrlBox.ReadOnly = True
        Me.UrlBox.Size = New System.Drawing.Size(199, 21)
        Me.UrlBox.TabIndex = 3
        '
        'txtReportName
        '
        Me.ReportNameBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ReportNameBox.Location = New System.Drawing.Point(54, 7)
        Me.ReportNameBox.Name = "txtReportName"
        Me.ReportNameBox.ReadOnly = True
        Me.ReportNameBox.Size = New System.Drawing.Size(199, 21)
        Me.ReportNameBox.TabIndex = 1
        '
        'lblReportName
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameLabel.Location = New System.Drawing.Point(5, 9)
        Me.ReportNameLabel.Name = "lblReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(49, 13)
        Me.ReportNameLabel.TabIndex = 0
        Me.ReportNameLabel.Text = "&Report:"
        '
        'lblURL
        '
        Me.UrlLabel.AutoSize = True
        Me.UrlLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UrlLabel.Location = New System.Drawing.Point(270, 8)
        Me.UrlLabel.Name = "lblURL"
        Me.UrlLabel.Size = New System.Drawing.Size(36, 13)
        Me.UrlLabel.TabIndex = 2
        Me.UrlLabel.Text = "&URL:"
        '
        'pnlVSGrid
        '
        Me.VsGridPanel.Controls.Add(Me.ServerGrid)
        Me.VsGridPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VsGridPanel.Location = New System.Drawing.Point(0, 59)
        Me.VsGridPanel.Name = "pnlVSGrid"
        Me.VsGridPanel.Size = New System.Drawing.Size(1052, 522)
        Me.VsGridPanel.TabIndex = 26
        '
        'virtualserverGrid
        '
        Me.ServerGrid.AllowUserToAddRows = False
        Me.ServerGrid.AllowUserToDeleteRows = False
        Me.ServerGrid.AllowUserToResizeRows = False
        Me.ServerGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ServerGrid.DefaultCellStyle = DataGridViewCellStyle1
        Me.ServerGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ServerGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.ServerGrid.Location = New System.Drawing.Point(0, 0)
        Me.ServerGrid.MultiSelect = False
        Me.ServerGrid.Name = "virtualserverGrid"
        Me.ServerGrid.ReadOnly = True
        Me.ServerGrid.RowHeadersVisible = False
        Me.ServerGrid.ShowEditingIcon = False
        Me.ServerGrid.Size = New System.Drawing.Size(1052, 522)
        Me.ServerGrid.TabIndex = 0
        '
        'WebApplicationForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.ClientSize = New System.Drawing.Size(1052, 581)
        Me.Controls.Add(Me.VsGridPanel)
        Me.Controls.Add(Me.PanelInput)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "WebApplicationForm"
        Me.ShowInTaskbar = False
        Me.Text = "Web Application"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.PanelInput.ResumeLayout(False)
        Me.PanelInput.PerformLayout()
        Me.AvailableSincePanel.ResumeLayout(False)
        Me.AvailableSincePanel.PerformLayout()
        Me.DaysPanel.ResumeLayout(False)
        Me.DaysPanel.PerformLayout()
        Me.ButtonPanel.ResumeLayout(False)
        Me.VsGridPanel.ResumeLayout(False)
        CType(Me.ServerGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelInput As System.Windows.Forms.Panel
    Public WithEvents GroupByCombo As System.Windows.Forms.ComboBox
    Friend WithEvents GroupByLabel As System.Windows.Forms.Label
    Friend WithEvents ScopeLabel As System.Windows.Forms.Label
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents UrlLabel As System.Windows.Forms.Label
    Friend WithEvents VsGridPanel As System.Windows.Forms.Panel
    Public WithEvents ReportNameBox As System.Windows.Forms.TextBox
    Public WithEvents ScopeBox As System.Windows.Forms.TextBox
    Public WithEvents UrlBox As System.Windows.Forms.TextBox
    Friend WithEvents ServerGrid As System.Windows.Forms.DataGridView
    Friend WithEvents DaysPanel As System.Windows.Forms.Panel
    Friend WithEvents DateRangeLabel As System.Windows.Forms.Label
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents GoButton As System.Windows.Forms.Button
    Friend WithEvents LastLabel As System.Windows.Forms.Label
    Friend WithEvents ModifyButton As System.Windows.Forms.Button
    Friend WithEvents AvailableSincePanel As System.Windows.Forms.Panel
    Friend WithEvents AvailableSinceLabel As System.Windows.Forms.Label
    Friend WithEvents DataSinceLabel As System.Windows.Forms.Label
End Class
