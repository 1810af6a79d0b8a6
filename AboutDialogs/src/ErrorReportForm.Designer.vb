<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorReportForm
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
        Me.ReportCategoryLabel = New System.Windows.Forms.Label
        Me.ReportLabel = New System.Windows.Forms.Label
        Me.DescriptionLabel = New System.Windows.Forms.Label
        Me.GridPanel = New System.Windows.Forms.Panel
        Me.ErrorReportsGrid = New System.Windows.Forms.DataGridView
        Me.ButtonPanel = New System.Windows.Forms.Panel
        Me.CloseButton = New System.Windows.Forms.Button
        Me.LabelPanel = New System.Windows.Forms.Panel
        Me.GridPanel.SuspendLayout()
        CType(Me.ErrorReportsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ButtonPanel.SuspendLayout()
        Me.LabelPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ReportCategoryLabel
        '
        Me.ReportCategoryLabel.AutoSize = True
        Me.ReportCategoryLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportCategoryLabel.Location = New System.Drawing.Point(53, 19)
        Me.ReportCategoryLabel.Name = "lblRepCategory"
        Me.ReportCategoryLabel.Size = New System.Drawing.Size(0, 13)
        Me.ReportCategoryLabel.TabIndex = 1
        '
        'ReportLabel
        '
        Me.ReportLabel.AutoSize = True
        Me.ReportLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportLabel.Location = New System.Drawing.Point(2, 19)
        Me.ReportLabel.Name = "lblReport"
        Me.ReportLabel.Size = New System.Drawing.Size(49, 13)
        Me.ReportLabel.TabIndex = 0
        Me.ReportLabel.Text = "Report:"
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.Location = New System.Drawing.Point(2, 4)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(281, 13)
        Me.DescriptionLabel.TabIndex = 10
        Me.DescriptionLabel.Text = "Unable to retrieve some informations for the specified URL"
        '
        'GridPanel
        '
        Me.GridPanel.Controls.Add(Me.ErrorReportsGrid)
        Me.GridPanel.Cursor = System.Windows.Forms.Cursors.Default
        Me.GridPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridPanel.Location = New System.Drawing.Point(0, 37)
        Me.GridPanel.Name = "Panel2"
        Me.GridPanel.Size = New System.Drawing.Size(520, 267)
        Me.GridPanel.TabIndex = 9
        '
        'ErrorReportsGrid
        '
        Me.ErrorReportsGrid.AllowUserToAddRows = False
        Me.ErrorReportsGrid.AllowUserToDeleteRows = False
        Me.ErrorReportsGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.ErrorReportsGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.ErrorReportsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ErrorReportsGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ErrorReportsGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.ErrorReportsGrid.Location = New System.Drawing.Point(0, 0)
        Me.ErrorReportsGrid.Name = "grdErrorReports"
        Me.ErrorReportsGrid.RowHeadersVisible = False
        Me.ErrorReportsGrid.Size = New System.Drawing.Size(520, 267)
        Me.ErrorReportsGrid.TabIndex = 0
        '
        'ButtonPanel
        '
        Me.ButtonPanel.Controls.Add(Me.CloseButton)
        Me.ButtonPanel.Cursor = System.Windows.Forms.Cursors.Default
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 304)
        Me.ButtonPanel.Name = "pnlButton"
        Me.ButtonPanel.Size = New System.Drawing.Size(520, 29)
        Me.ButtonPanel.TabIndex = 7
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CloseButton.Location = New System.Drawing.Point(442, 4)
        Me.CloseButton.Name = "cmdClose"
        Me.CloseButton.Size = New System.Drawing.Size(75, 23)
        Me.CloseButton.TabIndex = 0
        Me.CloseButton.Text = "&Close"
        '
        'LabelPanel
        '
        Me.LabelPanel.Controls.Add(Me.ReportLabel)
        Me.LabelPanel.Controls.Add(Me.ReportCategoryLabel)
        Me.LabelPanel.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.LabelPanel.Location = New System.Drawing.Point(0, 0)
        Me.LabelPanel.Name = "pnlLabel"
        Me.LabelPanel.Size = New System.Drawing.Size(520, 37)
        Me.LabelPanel.TabIndex = 8
        '
        'ErrorReportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(520, 333)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Controls.Add(Me.GridPanel)
        Me.Controls.Add(Me.ButtonPanel)
        Me.Controls.Add(Me.LabelPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ErrorReport"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SharePoint Farm Reporter Error Report"
        Me.GridPanel.ResumeLayout(False)
        CType(Me.ErrorReportsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ButtonPanel.ResumeLayout(False)
        Me.LabelPanel.ResumeLayout(False)
        Me.LabelPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ReportCategoryLabel As System.Windows.Forms.Label
    Friend WithEvents ReportLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents GridPanel As System.Windows.Forms.Panel
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents LabelPanel As System.Windows.Forms.Panel
    Friend WithEvents ErrorReportsGrid As System.Windows.Forms.DataGridView
End Class
