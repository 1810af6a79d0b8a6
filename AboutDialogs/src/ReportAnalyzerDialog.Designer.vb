<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportAnalyzerDialog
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.MainSplit = New System.Windows.Forms.SplitContainer()
        Me.GridPanel = New System.Windows.Forms.Panel()
        Me.EventGrid = New System.Windows.Forms.DataGridView()
        Me.EventIdColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CauseColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.NameLabel = New System.Windows.Forms.Label()
        Me.SubGridPanel = New System.Windows.Forms.Panel()
        Me.SubGrid = New System.Windows.Forms.DataGridView()
        Me.DetailsPanel = New System.Windows.Forms.Panel()
        Me.EventIdLabel = New System.Windows.Forms.Label()
        Me.DetailsDescriptionLabel = New System.Windows.Forms.Label()
        Me.DetailsLabel = New System.Windows.Forms.Label()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.EventCountLabel = New System.Windows.Forms.Label()
        Me.MainSplit.Panel1.SuspendLayout()
        Me.MainSplit.Panel2.SuspendLayout()
        Me.MainSplit.SuspendLayout()
        Me.GridPanel.SuspendLayout()
        CType(Me.EventGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TopPanel.SuspendLayout()
        Me.SubGridPanel.SuspendLayout()
        CType(Me.SubGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DetailsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'scPnl
        '
        Me.MainSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainSplit.Location = New System.Drawing.Point(0, 0)
        Me.MainSplit.Name = "scPnl"
        Me.MainSplit.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scPnl.Panel1
        '
        Me.MainSplit.Panel1.Controls.Add(Me.GridPanel)
        Me.MainSplit.Panel1.Controls.Add(Me.TopPanel)
        '
        'scPnl.Panel2
        '
        Me.MainSplit.Panel2.Controls.Add(Me.SubGridPanel)
        Me.MainSplit.Panel2.Controls.Add(Me.DetailsPanel)
        Me.MainSplit.Size = New System.Drawing.Size(878, 485)
        Me.MainSplit.SplitterDistance = 228
        Me.MainSplit.TabIndex = 0
        '
        'pnlGrid
        '
        Me.GridPanel.Controls.Add(Me.EventGrid)
        Me.GridPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridPanel.Location = New System.Drawing.Point(0, 28)
        Me.GridPanel.Name = "pnlGrid"
        Me.GridPanel.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.GridPanel.Size = New System.Drawing.Size(878, 200)
        Me.GridPanel.TabIndex = 9
        '
        'dGridView
        '
        Me.EventGrid.AllowUserToAddRows = False
        Me.EventGrid.AllowUserToDeleteRows = False
        Me.EventGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.ColumnHeader
        Me.EventGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        Me.EventGrid.BackgroundColor = System.Drawing.SystemColors.Window
        Me.EventGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.EventGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.EventIdColumn, Me.CauseColumn})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.EventGrid.DefaultCellStyle = DataGridViewCellStyle1
        Me.EventGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EventGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.EventGrid.GridColor = System.Drawing.SystemColors.Control
        Me.EventGrid.Location = New System.Drawing.Point(10, 0)
        Me.EventGrid.MultiSelect = False
        Me.EventGrid.Name = "dGridView"
        Me.EventGrid.ReadOnly = True
        Me.EventGrid.RowHeadersVisible = False
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.EventGrid.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.EventGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.EventGrid.Size = New System.Drawing.Size(858, 200)
        Me.EventGrid.StandardTab = True
        Me.EventGrid.TabIndex = 0
        '
        'EventID
        '
        Me.EventIdColumn.HeaderText = "Event ID"
        Me.EventIdColumn.Name = "EventID"
        Me.EventIdColumn.ReadOnly = True
        Me.EventIdColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.EventIdColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.EventIdColumn.Width = 61
        '
        'Cause
        '
        Me.CauseColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CauseColumn.HeaderText = "Cause"
        Me.CauseColumn.Name = "Cause"
        Me.CauseColumn.ReadOnly = True
        '
        'pnltop
        '
        Me.TopPanel.Controls.Add(Me.NameLabel)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "pnltop"
        Me.TopPanel.Size = New System.Drawing.Size(878, 28)
        Me.TopPanel.TabIndex = 7
        '
        'lblRName
        '
        Me.NameLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NameLabel.Location = New System.Drawing.Point(10, 4)
        Me.NameLabel.Name = "lblRName"
        Me.NameLabel.Size = New System.Drawing.Size(855, 18)
        Me.NameLabel.TabIndex = 0
        Me.NameLabel.Text = "Review the issues occurred during data collection process of the report. Each iss" & _
            "ue is identified by its corresponding Event ID along with the possible cause of " & _
            "it. "
        Me.NameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlSubGrid
        '
        Me.SubGridPanel.Controls.Add(Me.SubGrid)
        Me.SubGridPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SubGridPanel.Location = New System.Drawing.Point(0, 46)
        Me.SubGridPanel.Name = "pnlSubGrid"
        Me.SubGridPanel.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.SubGridPanel.Size = New System.Drawing.Size(878, 207)
        Me.SubGridPanel.TabIndex = 11
        '
        'SubGrid
        '
        Me.SubGrid.AllowUserToAddRows = False
        Me.SubGrid.AllowUserToDeleteRows = False
        Me.SubGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.ColumnHeader
        Me.SubGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        Me.SubGrid.BackgroundColor = System.Drawing.SystemColors.Window
        Me.SubGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.SubGrid.DefaultCellStyle = DataGridViewCellStyle3
        Me.SubGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SubGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.SubGrid.GridColor = System.Drawing.SystemColors.Control
        Me.SubGrid.Location = New System.Drawing.Point(10, 0)
        Me.SubGrid.MultiSelect = False
        Me.SubGrid.Name = "SubGrid"
        Me.SubGrid.ReadOnly = True
        Me.SubGrid.RowHeadersVisible = False
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.SubGrid.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.SubGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.SubGrid.Size = New System.Drawing.Size(858, 207)
        Me.SubGrid.StandardTab = True
        Me.SubGrid.TabIndex = 0
        '
        'pnldetails
        '
        Me.DetailsPanel.Controls.Add(Me.EventIdLabel)
        Me.DetailsPanel.Controls.Add(Me.DetailsDescriptionLabel)
        Me.DetailsPanel.Controls.Add(Me.DetailsLabel)
        Me.DetailsPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DetailsPanel.Location = New System.Drawing.Point(0, 0)
        Me.DetailsPanel.Name = "pnldetails"
        Me.DetailsPanel.Size = New System.Drawing.Size(878, 46)
        Me.DetailsPanel.TabIndex = 10
        '
        'lblEventId
        '
        Me.EventIdLabel.AutoSize = True
        Me.EventIdLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EventIdLabel.Location = New System.Drawing.Point(83, 4)
        Me.EventIdLabel.Name = "lblEventId"
        Me.EventIdLabel.Size = New System.Drawing.Size(0, 13)
        Me.EventIdLabel.TabIndex = 7
        '
        'lblDetailsDestription
        '
        Me.DetailsDescriptionLabel.AutoSize = True
        Me.DetailsDescriptionLabel.Location = New System.Drawing.Point(6, 24)
        Me.DetailsDescriptionLabel.Name = "lblDetailsDestription"
        Me.DetailsDescriptionLabel.Size = New System.Drawing.Size(662, 13)
        Me.DetailsDescriptionLabel.TabIndex = 6
        Me.DetailsDescriptionLabel.Text = "The below table illustrates about what are the SharePoint sites / objects encount" & _
            "ered the selected event during data collection process. "
        '
        'lblDetails
        '
        Me.DetailsLabel.AutoSize = True
        Me.DetailsLabel.Location = New System.Drawing.Point(7, 4)
        Me.DetailsLabel.Name = "lblDetails"
        Me.DetailsLabel.Size = New System.Drawing.Size(74, 13)
        Me.DetailsLabel.TabIndex = 5
        Me.DetailsLabel.Text = "Event Details:"
        '
        'cmdClose
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CloseButton.Location = New System.Drawing.Point(793, 491)
        Me.CloseButton.Name = "cmdClose"
        Me.CloseButton.Size = New System.Drawing.Size(75, 25)
        Me.CloseButton.TabIndex = 4
        Me.CloseButton.Text = "&Close"
        '
        'lblEventCount
        '
        Me.EventCountLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.EventCountLabel.AutoSize = True
        Me.EventCountLabel.Location = New System.Drawing.Point(10, 497)
        Me.EventCountLabel.Name = "lblEventCount"
        Me.EventCountLabel.Size = New System.Drawing.Size(0, 13)
        Me.EventCountLabel.TabIndex = 5
        '
        'ReportAnalyzerDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(878, 525)
        Me.Controls.Add(Me.EventCountLabel)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.MainSplit)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(640, 480)
        Me.Name = "ReportAnalyzerDialog"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 40)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Error Report"
        Me.MainSplit.Panel1.ResumeLayout(False)
        Me.MainSplit.Panel2.ResumeLayout(False)
        Me.MainSplit.ResumeLayout(False)
        Me.GridPanel.ResumeLayout(False)
        CType(Me.EventGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TopPanel.ResumeLayout(False)
        Me.SubGridPanel.ResumeLayout(False)
        CType(Me.SubGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DetailsPanel.ResumeLayout(False)
        Me.DetailsPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MainSplit As System.Windows.Forms.SplitContainer
    Friend WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents NameLabel As System.Windows.Forms.Label
    Friend WithEvents GridPanel As System.Windows.Forms.Panel
    Friend WithEvents EventGrid As System.Windows.Forms.DataGridView
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents DetailsPanel As System.Windows.Forms.Panel
    Friend WithEvents DetailsLabel As System.Windows.Forms.Label
    Friend WithEvents SubGridPanel As System.Windows.Forms.Panel
    Friend WithEvents SubGrid As System.Windows.Forms.DataGridView
    Friend WithEvents EventIdColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CauseColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents EventCountLabel As System.Windows.Forms.Label
    Friend WithEvents DetailsDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents EventIdLabel As System.Windows.Forms.Label
End Class
