<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExportSettingsView
    Inherits Pelvera.Office.Application.UI.FormView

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
        Me.ExportPanel = New System.Windows.Forms.Panel
        Me.ExportFileTypeBox = New System.Windows.Forms.ComboBox
        Me.ExportFormatLabel = New System.Windows.Forms.Label
        Me.ExportLabel = New System.Windows.Forms.Label
        Me.ExportBrowseButton = New System.Windows.Forms.Button
        Me.ExportPathBox = New System.Windows.Forms.TextBox
        Me.FolderBrowser = New System.Windows.Forms.FolderBrowserDialog
        Me.HeaderDescLabel = New System.Windows.Forms.Label
        Me.SettingsGroupBox = New System.Windows.Forms.GroupBox
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ExportPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ExportPanel
        '
        Me.ExportPanel.Controls.Add(Me.ExportFileTypeBox)
        Me.ExportPanel.Controls.Add(Me.ExportFormatLabel)
        Me.ExportPanel.Controls.Add(Me.ExportLabel)
        Me.ExportPanel.Controls.Add(Me.ExportBrowseButton)
        Me.ExportPanel.Controls.Add(Me.ExportPathBox)
        Me.ExportPanel.Location = New System.Drawing.Point(3, 62)
        Me.ExportPanel.Name = "ExportPanel"
        Me.ExportPanel.Size = New System.Drawing.Size(491, 63)
        Me.ExportPanel.TabIndex = 6
        '
        'ExportFileTypeBox
        '
        Me.ExportFileTypeBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ExportFileTypeBox.Items.AddRange(New Object() {"Web Page (*.htm, *.html)", "Microsoft Excel (*.xlsx)", "CSV (Comma Delimited) (*.csv)"})
        Me.ExportFileTypeBox.Location = New System.Drawing.Point(89, 34)
        Me.ExportFileTypeBox.Name = "cmbExportFileType"
        Me.ExportFileTypeBox.Size = New System.Drawing.Size(215, 21)
        Me.ExportFileTypeBox.TabIndex = 10
        '
        'ExportFormatLabel
        '
        Me.ExportFormatLabel.AutoSize = True
        Me.ExportFormatLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExportFormatLabel.Location = New System.Drawing.Point(9, 38)
        Me.ExportFormatLabel.Name = "lblExportFormat"
        Me.ExportFormatLabel.Size = New System.Drawing.Size(62, 13)
        Me.ExportFormatLabel.TabIndex = 9
        Me.ExportFormatLabel.Text = "&File format:"
        '
        'ExportLabel
        '
        Me.ExportLabel.AutoSize = True
        Me.ExportLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExportLabel.Location = New System.Drawing.Point(9, 12)
        Me.ExportLabel.Name = "lblExport"
        Me.ExportLabel.Size = New System.Drawing.Size(68, 13)
        Me.ExportLabel.TabIndex = 6
        Me.ExportLabel.Text = "&Export Path:"
        '
        'ExportBrowseButton
        '
        Me.ExportBrowseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExportBrowseButton.Location = New System.Drawing.Point(431, 8)
        Me.ExportBrowseButton.Name = "cmdExportBrowse"
        Me.ExportBrowseButton.Size = New System.Drawing.Size(28, 21)
        Me.ExportBrowseButton.TabIndex = 8
        Me.ExportBrowseButton.Text = "..."
        Me.ExportBrowseButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ExportPathBox
        '
        Me.ExportPathBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ExportPathBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.ExportPathBox.BackColor = System.Drawing.Color.White
        Me.ExportPathBox.Location = New System.Drawing.Point(89, 8)
        Me.ExportPathBox.Name = "txtExportPath"
        Me.ExportPathBox.Size = New System.Drawing.Size(336, 20)
        Me.ExportPathBox.TabIndex = 7
        '
        'HeaderDescLabel
        '
        Me.HeaderDescLabel.BackColor = System.Drawing.Color.Transparent
        Me.HeaderDescLabel.Location = New System.Drawing.Point(12, 11)
        Me.HeaderDescLabel.Name = "lblHeaderDesc"
        Me.HeaderDescLabel.Size = New System.Drawing.Size(496, 26)
        Me.HeaderDescLabel.TabIndex = 7
        Me.HeaderDescLabel.Text = "SharePoint Farm Reporter will use the Export Path and File format as default sett" & _
            "ings to export the reports."
        Me.HeaderDescLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SettingsGroupBox
        '
        Me.SettingsGroupBox.BackColor = System.Drawing.Color.Transparent
        Me.SettingsGroupBox.Location = New System.Drawing.Point(15, 44)
        Me.SettingsGroupBox.Name = "GroupBox7"
        Me.SettingsGroupBox.Size = New System.Drawing.Size(490, 3)
        Me.SettingsGroupBox.TabIndex = 8
        Me.SettingsGroupBox.TabStop = False
        '
        'ExportSettingsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SettingsGroupBox)
        Me.Controls.Add(Me.HeaderDescLabel)
        Me.Controls.Add(Me.ExportPanel)
        Me.Name = "ExportSettingsView"
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ExportPanel.ResumeLayout(False)
        Me.ExportPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ExportPanel As System.Windows.Forms.Panel
    Friend WithEvents ExportFileTypeBox As System.Windows.Forms.ComboBox
    Friend WithEvents ExportFormatLabel As System.Windows.Forms.Label
    Friend WithEvents ExportLabel As System.Windows.Forms.Label
    Friend WithEvents ExportBrowseButton As System.Windows.Forms.Button
    Friend WithEvents ExportPathBox As System.Windows.Forms.TextBox
    Friend WithEvents FolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents HeaderDescLabel As System.Windows.Forms.Label
    Friend WithEvents SettingsGroupBox As System.Windows.Forms.GroupBox
End Class
