<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskStatusForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TaskStatusForm))
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.HeaderLabel = New System.Windows.Forms.Label
        Me.TaskToolStrip = New System.Windows.Forms.ToolStrip
        Me.ShowStatusLabel = New System.Windows.Forms.ToolStripLabel
        Me.DaysTextBox = New System.Windows.Forms.ToolStripTextBox
        Me.DaysUnitLabel = New System.Windows.Forms.ToolStripLabel
        Me.GoButton = New System.Windows.Forms.ToolStripButton
        Me.Separator = New System.Windows.Forms.ToolStripSeparator
        Me.RefreshButton = New System.Windows.Forms.ToolStripButton
        Me.ViewLogButton = New System.Windows.Forms.ToolStripButton
        Me.RemoveButton = New System.Windows.Forms.ToolStripButton
        Me.RemoveAllButton = New System.Windows.Forms.ToolStripButton
        Me.TaskGrid = New System.Windows.Forms.DataGridView
        Me.TaskNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.StartTimeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.EndTimeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ElapsedTimeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.StatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.LogFileColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ShowAtLaunchCheckBox = New System.Windows.Forms.CheckBox
        Me.CloseButton = New System.Windows.Forms.Button
        Me.RecordsLabel = New System.Windows.Forms.Label
        Me.TaskToolStrip.SuspendLayout()
        CType(Me.TaskGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'HeaderLabel
        '
        Me.HeaderLabel.BackColor = System.Drawing.SystemColors.Control
        Me.HeaderLabel.Location = New System.Drawing.Point(5, 1)
        Me.HeaderLabel.Name = "Label1"
        Me.HeaderLabel.Size = New System.Drawing.Size(747, 18)
        Me.HeaderLabel.TabIndex = 0
        Me.HeaderLabel.Text = "    View task status for specified number of days."
        '
        'TaskToolStrip
        '
        Me.TaskToolStrip.AutoSize = False
        Me.TaskToolStrip.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TaskToolStrip.BackgroundImage = CType(resources.GetObject("taskStatusToolStrip.BackgroundImage"), System.Drawing.Image)
        Me.TaskToolStrip.Dock = System.Windows.Forms.DockStyle.None
        Me.TaskToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TaskToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowStatusLabel, Me.DaysTextBox, Me.DaysUnitLabel, Me.GoButton, Me.Separator, Me.RefreshButton, Me.ViewLogButton, Me.RemoveButton, Me.RemoveAllButton})
        Me.TaskToolStrip.Location = New System.Drawing.Point(0, 19)
        Me.TaskToolStrip.Name = "taskStatusToolStrip"
        Me.TaskToolStrip.Size = New System.Drawing.Size(761, 25)
        Me.TaskToolStrip.TabIndex = 1
        Me.TaskToolStrip.TabStop = True
        '
        'ShowStatusLabel
        '
        Me.ShowStatusLabel.ForeColor = System.Drawing.Color.Black
        Me.ShowStatusLabel.Name = "lable1"
        Me.ShowStatusLabel.Size = New System.Drawing.Size(83, 22)
        Me.ShowStatusLabel.Text = "&Show status for"
        '
        'DaysTextBox
        '
        Me.DaysTextBox.BackColor = System.Drawing.SystemColors.Control
        Me.DaysTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DaysTextBox.ForeColor = System.Drawing.Color.Black
        Me.DaysTextBox.Name = "NDays"
        Me.DaysTextBox.Size = New System.Drawing.Size(40, 25)
        '
        'DaysUnitLabel
        '
        Me.DaysUnitLabel.ForeColor = System.Drawing.Color.Black
        Me.DaysUnitLabel.Name = "ToolStripLabel1"
        Me.DaysUnitLabel.Size = New System.Drawing.Size(30, 22)
        Me.DaysUnitLabel.Text = "days"
        '
        'GoButton
        '
        Me.GoButton.ForeColor = System.Drawing.Color.Black
        Me.GoButton.Image = CType(resources.GetObject("cmdGo.Image"), System.Drawing.Image)
        Me.GoButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GoButton.Name = "cmdGo"
        Me.GoButton.Size = New System.Drawing.Size(40, 22)
        Me.GoButton.Text = "&Go"
        Me.GoButton.ToolTipText = "Go"
        '
        'Separator
        '
        Me.Separator.ForeColor = System.Drawing.Color.Black
        Me.Separator.Name = "ToolStripSeparator1"
        Me.Separator.Size = New System.Drawing.Size(6, 25)
        '
        'RefreshButton
        '
        Me.RefreshButton.ForeColor = System.Drawing.Color.Black
        Me.RefreshButton.Image = CType(resources.GetObject("cmdRefresh.Image"), System.Drawing.Image)
        Me.RefreshButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RefreshButton.Name = "cmdRefresh"
        Me.RefreshButton.Size = New System.Drawing.Size(65, 22)
        Me.RefreshButton.Text = "&Refresh"
        '
        'ViewLogButton
        '
        Me.ViewLogButton.ForeColor = System.Drawing.Color.Black
        Me.ViewLogButton.Image = CType(resources.GetObject("cmdViewLog.Image"), System.Drawing.Image)
        Me.ViewLogButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ViewLogButton.Name = "cmdViewLog"
        Me.ViewLogButton.Size = New System.Drawing.Size(88, 22)
        Me.ViewLogButton.Text = "&View Log File"
        '
        'RemoveButton
        '
        Me.RemoveButton.ForeColor = System.Drawing.Color.Black
        Me.RemoveButton.Image = CType(resources.GetObject("cmdRemove.Image"), System.Drawing.Image)
        Me.RemoveButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RemoveButton.Name = "cmdRemove"
        Me.RemoveButton.Size = New System.Drawing.Size(66, 22)
        Me.RemoveButton.Text = "R&emove"
        '
        'RemoveAllButton
        '
        Me.RemoveAllButton.ForeColor = System.Drawing.Color.Black
        Me.RemoveAllButton.Image = CType(resources.GetObject("cmdRemoveAll.Image"), System.Drawing.Image)
        Me.RemoveAllButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RemoveAllButton.Name = "cmdRemoveAll"
        Me.RemoveAllButton.Size = New System.Drawing.Size(80, 22)
        Me.RemoveAllButton.Text = "Remove &All"
        '
        'TaskGrid
        '
        Me.TaskGrid.AllowUserToAddRows = False
        Me.TaskGrid.AllowUserToDeleteRows = False
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.TaskGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.TaskGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.TaskGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.TaskNameColumn, Me.StartTimeColumn, Me.EndTimeColumn, Me.ElapsedTimeColumn, Me.StatusColumn, Me.LogFileColumn})
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.TaskGrid.DefaultCellStyle = DataGridViewCellStyle5
        Me.TaskGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        ' Read-only as well: Mono's grid otherwise edits the cell on a double-click and raises no CellDoubleClick.
        Me.TaskGrid.ReadOnly = True
        Me.TaskGrid.Location = New System.Drawing.Point(8, 44)
        Me.TaskGrid.MultiSelect = False
        Me.TaskGrid.Name = "TaskStatusGrid"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.TaskGrid.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.TaskGrid.RowHeadersVisible = False
        Me.TaskGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.TaskGrid.Size = New System.Drawing.Size(744, 379)
        Me.TaskGrid.TabIndex = 2
        '
        'TaskNameColumn
        '
        Me.TaskNameColumn.HeaderText = "Task Name"
        Me.TaskNameColumn.Name = "TaskNameColumn"
        '
        'StartTimeColumn
        '
        Me.StartTimeColumn.HeaderText = "Start time"
        Me.StartTimeColumn.Name = "StartTimeColumn"
        '
        'EndTimeColumn
        '
        Me.EndTimeColumn.HeaderText = "End Time"
        Me.EndTimeColumn.Name = "EndTimeColumn"
        '
        'ElapsedTimeColumn
        '
        Me.ElapsedTimeColumn.HeaderText = "Elapsed Time"
        Me.ElapsedTimeColumn.Name = "ElapsedTimeColumn"
        '
        'StatusColumn
        '
        Me.StatusColumn.HeaderText = "Status"
        Me.StatusColumn.Name = "StatusColumn"
        '
        'LogFileColumn
        '
        Me.LogFileColumn.HeaderText = "Log File"
        Me.LogFileColumn.Name = "LogFile"
        Me.LogFileColumn.Visible = False
        '
        'ShowAtLaunchCheckBox
        '
        Me.ShowAtLaunchCheckBox.AutoSize = True
        Me.ShowAtLaunchCheckBox.Location = New System.Drawing.Point(570, 433)
        Me.ShowAtLaunchCheckBox.Name = "chkShowAtLaunch"
        Me.ShowAtLaunchCheckBox.Size = New System.Drawing.Size(103, 17)
        Me.ShowAtLaunchCheckBox.TabIndex = 3
        Me.ShowAtLaunchCheckBox.Text = "S&how at start up"
        Me.ShowAtLaunchCheckBox.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.Location = New System.Drawing.Point(677, 432)
        Me.CloseButton.Name = "cmdClose"
        Me.CloseButton.Size = New System.Drawing.Size(75, 23)
        Me.CloseButton.TabIndex = 4
        Me.CloseButton.Text = "&Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'RecordsLabel
        '
        Me.RecordsLabel.AutoSize = True
        Me.RecordsLabel.Location = New System.Drawing.Point(5, 437)
        Me.RecordsLabel.Name = "lblRecords"
        Me.RecordsLabel.Size = New System.Drawing.Size(39, 13)
        Me.RecordsLabel.TabIndex = 5
        Me.RecordsLabel.Text = "Label2"
        '
        'TaskStatusForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(760, 462)
        Me.Controls.Add(Me.RecordsLabel)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.ShowAtLaunchCheckBox)
        Me.Controls.Add(Me.TaskGrid)
        Me.Controls.Add(Me.TaskToolStrip)
        Me.Controls.Add(Me.HeaderLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PRTaskStatus"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Task Status"
        Me.TaskToolStrip.ResumeLayout(False)
        Me.TaskToolStrip.PerformLayout()
        CType(Me.TaskGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents TaskToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents TaskGrid As System.Windows.Forms.DataGridView
    Friend WithEvents ShowStatusLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents DaysTextBox As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents DaysUnitLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents GoButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents Separator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RefreshButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ViewLogButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents RemoveButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents RemoveAllButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ShowAtLaunchCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents RecordsLabel As System.Windows.Forms.Label
    Friend WithEvents TaskNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StartTimeColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents EndTimeColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ElapsedTimeColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LogFileColumn As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
