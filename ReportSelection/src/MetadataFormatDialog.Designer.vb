<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MetadataFormatDialog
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
        Me.DescriptionPanel = New System.Windows.Forms.Panel
        Me.DescriptionLabel = New System.Windows.Forms.Label
        Me.ButtonsPanel = New System.Windows.Forms.Panel
        Me.OptionsGroupBox = New System.Windows.Forms.GroupBox
        Me.OkButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.MetadataFormatLabel = New System.Windows.Forms.Label
        Me.ViewOrContentLabel = New System.Windows.Forms.Label
        Me.MetadataFormatComboBox = New System.Windows.Forms.ComboBox
        Me.ViewOrContentComboBox = New System.Windows.Forms.ComboBox
        Me.DescriptionPanel.SuspendLayout()
        Me.ButtonsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'DescriptionPanel
        '
        Me.DescriptionPanel.Controls.Add(Me.DescriptionLabel)
        Me.DescriptionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionPanel.Location = New System.Drawing.Point(0, 0)
        Me.DescriptionPanel.Name = "pnlDescription"
        Me.DescriptionPanel.Size = New System.Drawing.Size(317, 28)
        Me.DescriptionPanel.TabIndex = 6
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionLabel.Location = New System.Drawing.Point(0, 0)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(317, 28)
        Me.DescriptionLabel.TabIndex = 2
        Me.DescriptionLabel.Text = "Select a Metadata Settings (View / Content Type) for which you want to retrieve " & _
            "list item metadata."
        Me.DescriptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ButtonsPanel
        '
        Me.ButtonsPanel.Controls.Add(Me.OptionsGroupBox)
        Me.ButtonsPanel.Controls.Add(Me.OkButton)
        Me.ButtonsPanel.Controls.Add(Me.CancelButton)
        Me.ButtonsPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonsPanel.Location = New System.Drawing.Point(0, 115)
        Me.ButtonsPanel.Name = "pnlButtons"
        Me.ButtonsPanel.Size = New System.Drawing.Size(317, 36)
        Me.ButtonsPanel.TabIndex = 7
        '
        'OptionsGroupBox
        '
        Me.OptionsGroupBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.OptionsGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.OptionsGroupBox.Name = "GroupBox1"
        Me.OptionsGroupBox.Size = New System.Drawing.Size(317, 3)
        Me.OptionsGroupBox.TabIndex = 4
        Me.OptionsGroupBox.TabStop = False
        '
        'OkButton
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkButton.Location = New System.Drawing.Point(152, 9)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.TabIndex = 2
        Me.OkButton.Text = "&OK"
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(233, 9)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 3
        Me.CancelButton.Text = "Cancel"
        '
        'MetadataFormatLabel
        '
        Me.MetadataFormatLabel.AutoSize = True
        Me.MetadataFormatLabel.Location = New System.Drawing.Point(12, 55)
        Me.MetadataFormatLabel.Name = "MetadataFormatLabel"
        Me.MetadataFormatLabel.Size = New System.Drawing.Size(96, 13)
        Me.MetadataFormatLabel.TabIndex = 8
        Me.MetadataFormatLabel.Text = "Metadata Settings:"
        '
        'ViewOrContentLabel
        '
        Me.ViewOrContentLabel.AutoSize = True
        Me.ViewOrContentLabel.Location = New System.Drawing.Point(70, 86)
        Me.ViewOrContentLabel.Name = "ViewOrContentLabel"
        Me.ViewOrContentLabel.Size = New System.Drawing.Size(38, 13)
        Me.ViewOrContentLabel.TabIndex = 9
        Me.ViewOrContentLabel.Text = "Name:"
        '
        'MetadataFormatComboBox
        '
        Me.MetadataFormatComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.MetadataFormatComboBox.FormattingEnabled = True
        Me.MetadataFormatComboBox.Items.AddRange(New Object() {"View", "Content Type"})
        Me.MetadataFormatComboBox.Location = New System.Drawing.Point(114, 52)
        Me.MetadataFormatComboBox.Name = "MetadataFormatComboBox"
        Me.MetadataFormatComboBox.Size = New System.Drawing.Size(191, 21)
        Me.MetadataFormatComboBox.TabIndex = 10
        '
        'ViewOrContentComboBox
        '
        Me.ViewOrContentComboBox.FormattingEnabled = True
        Me.ViewOrContentComboBox.Items.AddRange(New Object() {"View", "Content Type"})
        Me.ViewOrContentComboBox.Location = New System.Drawing.Point(114, 81)
        Me.ViewOrContentComboBox.Name = "ViewOrContentTextBox"
        Me.ViewOrContentComboBox.Size = New System.Drawing.Size(191, 21)
        Me.ViewOrContentComboBox.TabIndex = 11
        '
        'MetadataFormatDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(317, 151)
        Me.Controls.Add(Me.ViewOrContentComboBox)
        Me.Controls.Add(Me.MetadataFormatComboBox)
        Me.Controls.Add(Me.ViewOrContentLabel)
        Me.Controls.Add(Me.MetadataFormatLabel)
        Me.Controls.Add(Me.ButtonsPanel)
        Me.Controls.Add(Me.DescriptionPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PRMetadataFormat"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Metadata Settings"
        Me.DescriptionPanel.ResumeLayout(False)
        Me.ButtonsPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DescriptionPanel As System.Windows.Forms.Panel
    Friend WithEvents ButtonsPanel As System.Windows.Forms.Panel
    Friend WithEvents OptionsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents MetadataFormatLabel As System.Windows.Forms.Label
    Friend WithEvents ViewOrContentLabel As System.Windows.Forms.Label
    Friend WithEvents MetadataFormatComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents ViewOrContentComboBox As System.Windows.Forms.ComboBox
End Class
