<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatabaseTablesForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DatabaseTablesForm))
        Me.HeaderPanel = New System.Windows.Forms.Panel()
        Me.HeaderDescLabel = New System.Windows.Forms.Label()
        Me.HeaderPicture = New System.Windows.Forms.PictureBox()
        Me.GridPanel = New System.Windows.Forms.Panel()
        Me.TablesGrid = New System.Windows.Forms.DataGridView()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.ExportButton = New System.Windows.Forms.Button()
        Me.PageIconPicture = New System.Windows.Forms.PictureBox()
        Me.CheckboxColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.HeaderPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GridPanel.SuspendLayout()
        CType(Me.TablesGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PageIconPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'HeaderPanel
        '
        Me.HeaderPanel.Controls.Add(Me.PageIconPicture)
        Me.HeaderPanel.Controls.Add(Me.HeaderDescLabel)
        Me.HeaderPanel.Controls.Add(Me.HeaderPicture)
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "Panel1"
        Me.HeaderPanel.Size = New System.Drawing.Size(519, 58)
        Me.HeaderPanel.TabIndex = 0
        '
        'HeaderDescLabel
        '
        Me.HeaderDescLabel.AutoSize = True
        Me.HeaderDescLabel.BackColor = System.Drawing.Color.White
        Me.HeaderDescLabel.Location = New System.Drawing.Point(53, 23)
        Me.HeaderDescLabel.Name = "lblHeaderDesc"
        Me.HeaderDescLabel.Size = New System.Drawing.Size(244, 13)
        Me.HeaderDescLabel.TabIndex = 5
        Me.HeaderDescLabel.Text = "Export or delete the task tables from the database."
        '
        'HeaderPicture
        '
        Me.HeaderPicture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderPicture.Image = CType(resources.GetObject("PicHeader.Image"), System.Drawing.Image)
        Me.HeaderPicture.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPicture.Name = "PicHeader"
        Me.HeaderPicture.Size = New System.Drawing.Size(519, 58)
        Me.HeaderPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.HeaderPicture.TabIndex = 3
        Me.HeaderPicture.TabStop = False
        '
        'GridPanel
        '
        Me.GridPanel.AutoScroll = True
        Me.GridPanel.Controls.Add(Me.TablesGrid)
        Me.GridPanel.Location = New System.Drawing.Point(0, 55)
        Me.GridPanel.Name = "pnlGrid"
        Me.GridPanel.Size = New System.Drawing.Size(519, 180)
        Me.GridPanel.TabIndex = 1
        '
        'TablesGrid
        '
        Me.TablesGrid.AllowUserToAddRows = False
        Me.TablesGrid.AllowUserToDeleteRows = False
        Me.TablesGrid.AllowUserToResizeColumns = False
        Me.TablesGrid.BackgroundColor = System.Drawing.Color.White
        Me.TablesGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.TablesGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.CheckboxColumn})
        Me.TablesGrid.Location = New System.Drawing.Point(-55, 0)
        Me.TablesGrid.Name = "TablesGridview"
        Me.TablesGrid.Size = New System.Drawing.Size(574, 180)
        Me.TablesGrid.TabIndex = 0
        '
        'DeleteButton
        '
        Me.DeleteButton.Location = New System.Drawing.Point(393, 241)
        Me.DeleteButton.Name = "btnDelete"
        Me.DeleteButton.Size = New System.Drawing.Size(55, 23)
        Me.DeleteButton.TabIndex = 2
        Me.DeleteButton.Text = "Delete"
        Me.DeleteButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(454, 241)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(55, 23)
        Me.CancelButton.TabIndex = 3
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'ExportButton
        '
        Me.ExportButton.Location = New System.Drawing.Point(332, 241)
        Me.ExportButton.Name = "btnExport"
        Me.ExportButton.Size = New System.Drawing.Size(55, 23)
        Me.ExportButton.TabIndex = 4
        Me.ExportButton.Text = "Export"
        Me.ExportButton.UseVisualStyleBackColor = True
        '
        'PageIconPicture
        '
        Me.PageIconPicture.BackColor = System.Drawing.SystemColors.Window
        Me.PageIconPicture.Image = CType(resources.GetObject("PicPageIcon.Image"), System.Drawing.Image)
        Me.PageIconPicture.Location = New System.Drawing.Point(16, 13)
        Me.PageIconPicture.Name = "PicPageIcon"
        Me.PageIconPicture.Size = New System.Drawing.Size(32, 32)
        Me.PageIconPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PageIconPicture.TabIndex = 6
        Me.PageIconPicture.TabStop = False
        '
        'CheckboxColumn
        '
        Me.CheckboxColumn.HeaderText = ""
        Me.CheckboxColumn.Name = "Checkbox"
        '
        'DatabaseTablesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(518, 270)
        Me.Controls.Add(Me.ExportButton)
        Me.Controls.Add(Me.DeleteButton)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.GridPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DatabaseTables"
        Me.Text = "DatabaseTables"
        Me.HeaderPanel.ResumeLayout(False)
        Me.HeaderPanel.PerformLayout()
        CType(Me.HeaderPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GridPanel.ResumeLayout(False)
        CType(Me.TablesGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PageIconPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents HeaderPanel As System.Windows.Forms.Panel
    Friend WithEvents GridPanel As System.Windows.Forms.Panel
    Friend WithEvents TablesGrid As System.Windows.Forms.DataGridView
    Friend WithEvents HeaderPicture As System.Windows.Forms.PictureBox
    Friend WithEvents DeleteButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ExportButton As System.Windows.Forms.Button
    Friend WithEvents HeaderDescLabel As System.Windows.Forms.Label
    Friend WithEvents PageIconPicture As System.Windows.Forms.PictureBox
    Friend WithEvents CheckboxColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
End Class
