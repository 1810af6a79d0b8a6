<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ListReportForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ListReportForm))
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.HelpTips = New System.Windows.Forms.ToolTip(Me.components)
        Me.ModifyButton = New System.Windows.Forms.Button()
        Me.GoButton = New System.Windows.Forms.Button()
        Me.CloseImage = New System.Windows.Forms.PictureBox()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.InputPanel = New System.Windows.Forms.Panel()
        Me.AvailableSincePanel = New System.Windows.Forms.Panel()
        Me.AvailableSinceLabel = New System.Windows.Forms.Label()
        Me.ChangeLogSinceLabel = New System.Windows.Forms.Label()
        Me.DaysPanel = New System.Windows.Forms.Panel()
        Me.DateRangeLabel = New System.Windows.Forms.Label()
        Me.LastPanel = New System.Windows.Forms.Panel()
        Me.LastLabel = New System.Windows.Forms.Label()
        Me.GroupByPanel = New System.Windows.Forms.Panel()
        Me.GroupByCombo = New System.Windows.Forms.ComboBox()
        Me.GroupByLabel = New System.Windows.Forms.Label()
        Me.ScopeTextBox = New System.Windows.Forms.TextBox()
        Me.ScopeLabel = New System.Windows.Forms.Label()
        Me.UrlTextBox = New System.Windows.Forms.TextBox()
        Me.ReportNameTextBox = New System.Windows.Forms.TextBox()
        Me.ReportNameLabel = New System.Windows.Forms.Label()
        Me.UrlLabel = New System.Windows.Forms.Label()
        Me.ErrorPanel = New System.Windows.Forms.Panel()
        Me.ErrorLink = New System.Windows.Forms.LinkLabel()
        Me.IssueLabel = New System.Windows.Forms.Label()
        Me.GridPanel = New System.Windows.Forms.Panel()
        Me.ListGrid = New System.Windows.Forms.DataGridView()
        CType(Me.CloseImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TopPanel.SuspendLayout()
        Me.InputPanel.SuspendLayout()
        Me.AvailableSincePanel.SuspendLayout()
        Me.DaysPanel.SuspendLayout()
        Me.LastPanel.SuspendLayout()
        Me.GroupByPanel.SuspendLayout()
        Me.ErrorPanel.SuspendLayout()
        Me.GridPanel.SuspendLayout()
        CType(Me.ListGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ModifyButton
        '
        Me.ModifyButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ModifyButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ModifyButton.FlatAppearance.BorderSize = 0
        Me.ModifyButton.Image = CType(resources.GetObject("cmdModify.Image"), System.Drawing.Image)
        Me.ModifyButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ModifyButton.Location = New System.Drawing.Point(1022, 10)
        Me.ModifyButton.Name = "cmdModify"
        Me.ModifyButton.Size = New System.Drawing.Size(95, 45)
        Me.ModifyButton.TabIndex = 32
        Me.ModifyButton.Text = "&Modify Report..."
        Me.ModifyButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.HelpTips.SetToolTip(Me.ModifyButton, "Regenerate quick report...")
        Me.ModifyButton.UseVisualStyleBackColor = True
        '
        'GoButton
        '
        Me.GoButton.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.GoButton.BackgroundImage = CType(resources.GetObject("cmdGo.BackgroundImage"), System.Drawing.Image)
        Me.GoButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.GoButton.CausesValidation = False
        Me.GoButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.GoButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.GoButton.Location = New System.Drawing.Point(9, 0)
        Me.GoButton.Name = "cmdGo"
        Me.GoButton.Size = New System.Drawing.Size(27, 27)
        Me.GoButton.TabIndex = 2
        Me.GoButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.GoButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.HelpTips.SetToolTip(Me.GoButton, "Go")
        Me.GoButton.UseVisualStyleBackColor = True
        Me.GoButton.Visible = False
        '
        'CloseImage
        '
        Me.CloseImage.Dock = System.Windows.Forms.DockStyle.Left
        Me.CloseImage.Image = My.Resources.Resources.closebutton1
        Me.CloseImage.Location = New System.Drawing.Point(0, 0)
        Me.CloseImage.Name = "closeimage"
        Me.CloseImage.Size = New System.Drawing.Size(20, 20)
        Me.CloseImage.TabIndex = 3
        Me.CloseImage.TabStop = False
        Me.HelpTips.SetToolTip(Me.CloseImage, "Close")
        '
        'TopPanel
        '
        Me.TopPanel.Controls.Add(Me.InputPanel)
        Me.TopPanel.Controls.Add(Me.ErrorPanel)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "Panel1"
        Me.TopPanel.Size = New System.Drawing.Size(1120, 80)
        Me.TopPanel.TabIndex = 29
        '
        'InputPanel
        '
        Me.InputPanel.BackColor = System.Drawing.SystemColors.Control
        Me.InputPanel.Controls.Add(Me.ModifyButton)
        Me.InputPanel.Controls.Add(Me.AvailableSincePanel)
        Me.InputPanel.Controls.Add(Me.DaysPanel)
        Me.InputPanel.Controls.Add(Me.GroupByPanel)
        Me.InputPanel.Controls.Add(Me.ScopeTextBox)
        Me.InputPanel.Controls.Add(Me.ScopeLabel)
        Me.InputPanel.Controls.Add(Me.UrlTextBox)
        Me.InputPanel.Controls.Add(Me.ReportNameTextBox)
        Me.InputPanel.Controls.Add(Me.ReportNameLabel)
        Me.InputPanel.Controls.Add(Me.UrlLabel)
        Me.InputPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.InputPanel.Location = New System.Drawing.Point(0, 0)
        Me.InputPanel.Name = "Panel_Input"
        Me.InputPanel.Size = New System.Drawing.Size(1120, 60)
        Me.InputPanel.TabIndex = 1
        '
        'AvailableSincePanel
        '
        Me.AvailableSincePanel.Controls.Add(Me.AvailableSinceLabel)
        Me.AvailableSincePanel.Controls.Add(Me.ChangeLogSinceLabel)
        Me.AvailableSincePanel.Location = New System.Drawing.Point(585, 7)
        Me.AvailableSincePanel.Name = "ReportAvailableSinceDatePanel"
        Me.AvailableSincePanel.Size = New System.Drawing.Size(418, 21)
        Me.AvailableSincePanel.TabIndex = 29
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
        Me.ChangeLogSinceLabel.Location = New System.Drawing.Point(3, 4)
        Me.ChangeLogSinceLabel.Name = "lblChangeLogReportDataSince"
        Me.ChangeLogSinceLabel.Size = New System.Drawing.Size(127, 13)
        Me.ChangeLogSinceLabel.TabIndex = 29
        Me.ChangeLogSinceLabel.Text = "Data available since:"
        '
        'DaysPanel
        '
        Me.DaysPanel.Controls.Add(Me.DateRangeLabel)
        Me.DaysPanel.Controls.Add(Me.LastPanel)
        Me.DaysPanel.Controls.Add(Me.LastLabel)
        Me.DaysPanel.Location = New System.Drawing.Point(587, 30)
        Me.DaysPanel.Name = "DaysPanel"
        Me.DaysPanel.Size = New System.Drawing.Size(352, 27)
        Me.DaysPanel.TabIndex = 7
        Me.DaysPanel.Visible = False
        '
        'DateRangeLabel
        '
        Me.DateRangeLabel.AutoSize = True
        Me.DateRangeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DateRangeLabel.Location = New System.Drawing.Point(1, 7)
        Me.DateRangeLabel.Name = "lblDateRange"
        Me.DateRangeLabel.Size = New System.Drawing.Size(74, 13)
        Me.DateRangeLabel.TabIndex = 18
        Me.DateRangeLabel.Text = "Date range:"
        '
        'LastPanel
        '
        Me.LastPanel.Controls.Add(Me.GoButton)
        Me.LastPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.LastPanel.Location = New System.Drawing.Point(316, 0)
        Me.LastPanel.Name = "Panel2"
        Me.LastPanel.Size = New System.Drawing.Size(36, 27)
        Me.LastPanel.TabIndex = 17
        '
        'LastLabel
        '
        Me.LastLabel.AutoSize = True
        Me.LastLabel.Location = New System.Drawing.Point(79, 7)
        Me.LastLabel.Name = "lblLast"
        Me.LastLabel.Size = New System.Drawing.Size(68, 13)
        Me.LastLabel.TabIndex = 16
        Me.LastLabel.Text = "Last 30 days"
        '
        'GroupByPanel
        '
        Me.GroupByPanel.Controls.Add(Me.GroupByCombo)
        Me.GroupByPanel.Controls.Add(Me.GroupByLabel)
        Me.GroupByPanel.Location = New System.Drawing.Point(303, 31)
        Me.GroupByPanel.Name = "GroupByPanel"
        Me.GroupByPanel.Size = New System.Drawing.Size(277, 26)
        Me.GroupByPanel.TabIndex = 6
        Me.GroupByPanel.Visible = False
        '
        'GroupByCombo
        '
        Me.GroupByCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GroupByCombo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupByCombo.Items.AddRange(New Object() {"Virtual Server", "Page URL", "User", "Visited Date"})
        Me.GroupByCombo.Location = New System.Drawing.Point(67, 3)
        Me.GroupByCombo.Name = "CmbGrpBy"
        Me.GroupByCombo.Size = New System.Drawing.Size(209, 21)
        Me.GroupByCombo.TabIndex = 1
        '
        'GroupByLabel
        '
        Me.GroupByLabel.AutoSize = True
        Me.GroupByLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupByLabel.Location = New System.Drawing.Point(2, 7)
        Me.GroupByLabel.Name = "lblGroupBy"
        Me.GroupByLabel.Size = New System.Drawing.Size(66, 13)
        Me.GroupByLabel.TabIndex = 0
        Me.GroupByLabel.Text = "&Group by: "
        '
        'ScopeTextBox
        '
        Me.ScopeTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ScopeTextBox.Location = New System.Drawing.Point(57, 33)
        Me.ScopeTextBox.Name = "txtScope"
        Me.ScopeTextBox.ReadOnly = True
        Me.ScopeTextBox.Size = New System.Drawing.Size(240, 21)
        Me.ScopeTextBox.TabIndex = 5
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
        'UrlTextBox
        '
        Me.UrlTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UrlTextBox.Location = New System.Drawing.Point(371, 7)
        Me.UrlTextBox.Name = "txtURL"
        Me.UrlTextBox.ReadOnly = True
        Me.UrlTextBox.Size = New System.Drawing.Size(208, 21)
        Me.UrlTextBox.TabIndex = 3
        '
        'ReportNameTextBox
        '
        Me.ReportNameTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ReportNameTextBox.Location = New System.Drawing.Point(57, 7)
        Me.ReportNameTextBox.Name = "txtReportName"
        Me.ReportNameTextBox.ReadOnly = True
        Me.ReportNameTextBox.Size = New System.Drawing.Size(240, 21)
        Me.ReportNameTextBox.TabIndex = 1
        '
        'ReportNameLabel
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameLabel.Location = New System.Drawing.Point(4, 12)
        Me.ReportNameLabel.Name = "lblReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(49, 13)
        Me.ReportNameLabel.TabIndex = 0
        Me.ReportNameLabel.Text = "&Report:"
        '
        'UrlLabel
        '
        Me.UrlLabel.AutoSize = True
        Me.UrlLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UrlLabel.Location = New System.Drawing.Point(305, 9)
        Me.UrlLabel.Name = "lblURL"
        Me.UrlLabel.Size = New System.Drawing.Size(36, 13)
        Me.UrlLabel.TabIndex = 2
        Me.UrlLabel.Text = "&URL:"
        '
        'ErrorPanel
        '
        Me.ErrorPanel.BackColor = System.Drawing.Color.Khaki
        Me.ErrorPanel.Controls.Add(Me.CloseImage)
        Me.ErrorPanel.Controls.Add(Me.ErrorLink)
        Me.ErrorPanel.Controls.Add(Me.IssueLabel)
        Me.ErrorPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ErrorPanel.Location = New System.Drawing.Point(0, 60)
        Me.ErrorPanel.Name = "pnlerror"
        Me.ErrorPanel.Size = New System.Drawing.Size(1120, 20)
        Me.ErrorPanel.TabIndex = 35
        Me.ErrorPanel.Visible = False
        '
        'ErrorLink
        '
        Me.ErrorLink.AutoSize = True
        Me.ErrorLink.BackColor = System.Drawing.Color.Khaki
        Me.ErrorLink.Location = New System.Drawing.Point(543, 3)
        Me.ErrorLink.Name = "LinkLabel1"
        Me.ErrorLink.Size = New System.Drawing.Size(246, 13)
        Me.ErrorLink.TabIndex = 31
        Me.ErrorLink.TabStop = True
        Me.ErrorLink.Text = "Click here to review the problems and resolutions."
        '
        'IssueLabel
        '
        Me.IssueLabel.AutoSize = True
        Me.IssueLabel.BackColor = System.Drawing.Color.Khaki
        Me.IssueLabel.Location = New System.Drawing.Point(21, 3)
        Me.IssueLabel.Name = "lblissue"
        Me.IssueLabel.Size = New System.Drawing.Size(522, 13)
        Me.IssueLabel.TabIndex = 30
        Me.IssueLabel.Text = "SharePoint Farm Reporter has detected some issues during data collection that may require your attention."
        '
        'GridPanel
        '
        Me.GridPanel.Controls.Add(Me.ListGrid)
        Me.GridPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridPanel.Location = New System.Drawing.Point(0, 80)
        Me.GridPanel.Name = "pnlVSGrid"
        Me.GridPanel.Size = New System.Drawing.Size(1120, 503)
        Me.GridPanel.TabIndex = 30
        '
        'ListGrid
        '
        Me.ListGrid.AllowUserToAddRows = False
        Me.ListGrid.AllowUserToDeleteRows = False
        Me.ListGrid.AllowUserToResizeRows = False
        Me.ListGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ListGrid.DefaultCellStyle = DataGridViewCellStyle4
        Me.ListGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.ListGrid.Location = New System.Drawing.Point(0, 0)
        Me.ListGrid.MultiSelect = False
        Me.ListGrid.Name = "ListGrid"
        Me.ListGrid.ReadOnly = True
        Me.ListGrid.RowHeadersVisible = False
        Me.ListGrid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.ListGrid.ShowEditingIcon = False
        Me.ListGrid.Size = New System.Drawing.Size(1120, 503)
        Me.ListGrid.TabIndex = 1
        '
        'ListReportForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.ClientSize = New System.Drawing.Size(1120, 583)
        Me.Controls.Add(Me.GridPanel)
        Me.Controls.Add(Me.TopPanel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ListForm"
        Me.ShowInTaskbar = False
        Me.Text = "List"
        Me.TransparencyKey = System.Drawing.Color.White
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.CloseImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TopPanel.ResumeLayout(False)
        Me.InputPanel.ResumeLayout(False)
        Me.InputPanel.PerformLayout()
        Me.AvailableSincePanel.ResumeLayout(False)
        Me.AvailableSincePanel.PerformLayout()
        Me.DaysPanel.ResumeLayout(False)
        Me.DaysPanel.PerformLayout()
        Me.LastPanel.ResumeLayout(False)
        Me.GroupByPanel.ResumeLayout(False)
        Me.GroupByPanel.PerformLayout()
        Me.ErrorPanel.ResumeLayout(False)
        Me.ErrorPanel.PerformLayout()
        Me.GridPanel.ResumeLayout(False)
        CType(Me.ListGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents HelpTips As System.Windows.Forms.ToolTip
    Friend WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents ErrorPanel As System.Windows.Forms.Panel
    Friend WithEvents ErrorLink As System.Windows.Forms.LinkLabel
    Friend WithEvents IssueLabel As System.Windows.Forms.Label
    Friend WithEvents InputPanel As System.Windows.Forms.Panel
    Friend WithEvents ModifyButton As System.Windows.Forms.Button
    Friend WithEvents AvailableSincePanel As System.Windows.Forms.Panel
    Friend WithEvents AvailableSinceLabel As System.Windows.Forms.Label
    Friend WithEvents ChangeLogSinceLabel As System.Windows.Forms.Label
    Friend WithEvents DaysPanel As System.Windows.Forms.Panel
    Friend WithEvents DateRangeLabel As System.Windows.Forms.Label
    Friend WithEvents LastPanel As System.Windows.Forms.Panel
    Friend WithEvents GoButton As System.Windows.Forms.Button
    Friend WithEvents LastLabel As System.Windows.Forms.Label
    Friend WithEvents GroupByPanel As System.Windows.Forms.Panel
    Public WithEvents GroupByCombo As System.Windows.Forms.ComboBox
    Friend WithEvents GroupByLabel As System.Windows.Forms.Label
    Public WithEvents ScopeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ScopeLabel As System.Windows.Forms.Label
    Public WithEvents UrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ReportNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents UrlLabel As System.Windows.Forms.Label
    Friend WithEvents GridPanel As System.Windows.Forms.Panel
    Public WithEvents ListGrid As System.Windows.Forms.DataGridView
    Friend WithEvents CloseImage As System.Windows.Forms.PictureBox
End Class
