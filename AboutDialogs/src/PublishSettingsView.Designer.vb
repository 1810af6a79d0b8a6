<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PublishSettingsView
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
        Me.PublishPanel = New System.Windows.Forms.Panel
        Me.FileTypeCombo = New System.Windows.Forms.ComboBox
        Me.PublishAsLabel = New System.Windows.Forms.Label
        Me.FilePanel = New System.Windows.Forms.Panel
        Me.OverwriteRadio = New System.Windows.Forms.RadioButton
        Me.DoNotOverwriteRadio = New System.Windows.Forms.RadioButton
        Me.QuestionLabel = New System.Windows.Forms.Label
        Me.CreateVersionRadio = New System.Windows.Forms.RadioButton
        Me.UrlBrowseButton = New System.Windows.Forms.Button
        Me.PublishUrlTextBox = New System.Windows.Forms.TextBox
        Me.PublishUrlLabel = New System.Windows.Forms.Label
        Me.HeaderDescLabel = New System.Windows.Forms.Label
        Me.SeparatorGroupBox = New System.Windows.Forms.GroupBox
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PublishPanel.SuspendLayout()
        Me.FilePanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'PublishPanel
        '
        Me.PublishPanel.Controls.Add(Me.FileTypeCombo)
        Me.PublishPanel.Controls.Add(Me.PublishAsLabel)
        Me.PublishPanel.Controls.Add(Me.FilePanel)
        Me.PublishPanel.Controls.Add(Me.UrlBrowseButton)
        Me.PublishPanel.Controls.Add(Me.PublishUrlTextBox)
        Me.PublishPanel.Controls.Add(Me.PublishUrlLabel)
        Me.PublishPanel.Location = New System.Drawing.Point(3, 62)
        Me.PublishPanel.Name = "PublishPanel"
        Me.PublishPanel.Size = New System.Drawing.Size(508, 95)
        Me.PublishPanel.TabIndex = 13
        '
        'FileTypeCombo
        '
        Me.FileTypeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FileTypeCombo.Items.AddRange(New Object() {"Web Page (*.htm, *.html)", "Microsoft Excel (*.xlsx)", "CSV (Comma Delimited) (*.csv)"})
        Me.FileTypeCombo.Location = New System.Drawing.Point(89, 34)
        Me.FileTypeCombo.Name = "cmbPublishFileType"
        Me.FileTypeCombo.Size = New System.Drawing.Size(214, 21)
        Me.FileTypeCombo.TabIndex = 17
        '
        'PublishAsLabel
        '
        Me.PublishAsLabel.AutoSize = True
        Me.PublishAsLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PublishAsLabel.Location = New System.Drawing.Point(9, 38)
        Me.PublishAsLabel.Name = "lblPublishAs"
        Me.PublishAsLabel.Size = New System.Drawing.Size(62, 13)
        Me.PublishAsLabel.TabIndex = 16
        Me.PublishAsLabel.Text = "&File format:"
        '
        'FilePanel
        '
        Me.FilePanel.Controls.Add(Me.OverwriteRadio)
        Me.FilePanel.Controls.Add(Me.DoNotOverwriteRadio)
        Me.FilePanel.Controls.Add(Me.QuestionLabel)
        Me.FilePanel.Controls.Add(Me.CreateVersionRadio)
        Me.FilePanel.Location = New System.Drawing.Point(48, 58)
        Me.FilePanel.Name = "pnlFile"
        Me.FilePanel.Size = New System.Drawing.Size(448, 32)
        Me.FilePanel.TabIndex = 18
        '
        'OverwriteRadio
        '
        Me.OverwriteRadio.Location = New System.Drawing.Point(231, 4)
        Me.OverwriteRadio.Name = "optOverwrite"
        Me.OverwriteRadio.Size = New System.Drawing.Size(80, 19)
        Me.OverwriteRadio.TabIndex = 21
        Me.OverwriteRadio.Text = "O&verwrite"
        '
        'DoNotOverwriteRadio
        '
        Me.DoNotOverwriteRadio.Checked = True
        Me.DoNotOverwriteRadio.Location = New System.Drawing.Point(123, 4)
        Me.DoNotOverwriteRadio.Name = "optDontoverwrite"
        Me.DoNotOverwriteRadio.Size = New System.Drawing.Size(108, 19)
        Me.DoNotOverwriteRadio.TabIndex = 20
        Me.DoNotOverwriteRadio.TabStop = True
        Me.DoNotOverwriteRadio.Text = "&Do not overwrite"
        '
        'QuestionLabel
        '
        Me.QuestionLabel.AutoSize = True
        Me.QuestionLabel.Location = New System.Drawing.Point(22, 6)
        Me.QuestionLabel.Name = "lblQuestion"
        Me.QuestionLabel.Size = New System.Drawing.Size(98, 13)
        Me.QuestionLabel.TabIndex = 19
        Me.QuestionLabel.Text = "If file already exists:"
        '
        'CreateVersionRadio
        '
        Me.CreateVersionRadio.Location = New System.Drawing.Point(311, 4)
        Me.CreateVersionRadio.Name = "optCreatenewversion"
        Me.CreateVersionRadio.Size = New System.Drawing.Size(130, 19)
        Me.CreateVersionRadio.TabIndex = 22
        Me.CreateVersionRadio.Text = "Crea&te a new version"
        '
        'UrlBrowseButton
        '
        Me.UrlBrowseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UrlBrowseButton.Location = New System.Drawing.Point(431, 8)
        Me.UrlBrowseButton.Name = "cmdURLBrowse"
        Me.UrlBrowseButton.Size = New System.Drawing.Size(28, 21)
        Me.UrlBrowseButton.TabIndex = 15
        Me.UrlBrowseButton.Text = "..."
        Me.UrlBrowseButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PublishUrlTextBox
        '
        Me.PublishUrlTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.PublishUrlTextBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList
        Me.PublishUrlTextBox.BackColor = System.Drawing.Color.White
        Me.PublishUrlTextBox.Location = New System.Drawing.Point(89, 8)
        Me.PublishUrlTextBox.Name = "txtPublishURL"
        Me.PublishUrlTextBox.Size = New System.Drawing.Size(336, 20)
        Me.PublishUrlTextBox.TabIndex = 14
        '
        'PublishUrlLabel
        '
        Me.PublishUrlLabel.AutoSize = True
        Me.PublishUrlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PublishUrlLabel.Location = New System.Drawing.Point(9, 12)
        Me.PublishUrlLabel.Name = "lblPublishURL"
        Me.PublishUrlLabel.Size = New System.Drawing.Size(66, 13)
        Me.PublishUrlLabel.TabIndex = 13
        Me.PublishUrlLabel.Text = "Publish &URL:"
        '
        'HeaderDescLabel
        '
        Me.HeaderDescLabel.BackColor = System.Drawing.Color.Transparent
        Me.HeaderDescLabel.Location = New System.Drawing.Point(12, 11)
        Me.HeaderDescLabel.Name = "lblHeaderDesc"
        Me.HeaderDescLabel.Size = New System.Drawing.Size(496, 26)
        Me.HeaderDescLabel.TabIndex = 14
        Me.HeaderDescLabel.Text = "SharePoint Farm Reporter will use the Publish URL, File format and File option as" & _
            " default settings to publish the report."
        Me.HeaderDescLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SeparatorGroupBox
        '
        Me.SeparatorGroupBox.BackColor = System.Drawing.Color.Transparent
        Me.SeparatorGroupBox.Location = New System.Drawing.Point(15, 44)
        Me.SeparatorGroupBox.Name = "GroupBox7"
        Me.SeparatorGroupBox.Size = New System.Drawing.Size(490, 3)
        Me.SeparatorGroupBox.TabIndex = 15
        Me.SeparatorGroupBox.TabStop = False
        '
        'PublishSettingsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SeparatorGroupBox)
        Me.Controls.Add(Me.HeaderDescLabel)
        Me.Controls.Add(Me.PublishPanel)
        Me.Name = "PublishSettingsView"
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PublishPanel.ResumeLayout(False)
        Me.PublishPanel.PerformLayout()
        Me.FilePanel.ResumeLayout(False)
        Me.FilePanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PublishPanel As System.Windows.Forms.Panel
    Friend WithEvents FileTypeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents PublishAsLabel As System.Windows.Forms.Label
    Friend WithEvents FilePanel As System.Windows.Forms.Panel
    Friend WithEvents OverwriteRadio As System.Windows.Forms.RadioButton
    Friend WithEvents DoNotOverwriteRadio As System.Windows.Forms.RadioButton
    Friend WithEvents QuestionLabel As System.Windows.Forms.Label
    Friend WithEvents CreateVersionRadio As System.Windows.Forms.RadioButton
    Friend WithEvents UrlBrowseButton As System.Windows.Forms.Button
    Friend WithEvents PublishUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PublishUrlLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderDescLabel As System.Windows.Forms.Label
    Friend WithEvents SeparatorGroupBox As System.Windows.Forms.GroupBox

End Class
