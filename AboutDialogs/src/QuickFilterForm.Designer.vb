<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QuickFilterForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(QuickFilterForm))
        Me.OkButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.TopPanel = New System.Windows.Forms.Panel
        Me.DescriptionLabel = New System.Windows.Forms.Label
        Me.IconPictureBox = New System.Windows.Forms.PictureBox
        Me.SeparatorGroup = New System.Windows.Forms.GroupBox
        Me.FilterTextBox = New System.Windows.Forms.TextBox
        Me.ValueLabel = New System.Windows.Forms.Label
        Me.OperatorLabel = New System.Windows.Forms.Label
        Me.OperatorComboBox = New System.Windows.Forms.ComboBox
        Me.FieldNameLabel = New System.Windows.Forms.Label
        Me.FieldNameComboBox = New System.Windows.Forms.ComboBox
        Me.ClearButton = New System.Windows.Forms.Button
        Me.MainPanel = New System.Windows.Forms.Panel
        Me.SubPanel2 = New System.Windows.Forms.Panel
        Me.PresetComboBox = New System.Windows.Forms.ComboBox
        Me.SubPanel1 = New System.Windows.Forms.Panel
        Me.TopPanel.SuspendLayout()
        CType(Me.IconPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainPanel.SuspendLayout()
        Me.SubPanel2.SuspendLayout()
        Me.SubPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.OkButton.Location = New System.Drawing.Point(446, 81)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(55, 23)
        Me.OkButton.TabIndex = 10
        Me.OkButton.Text = "&OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.CancelButton.Location = New System.Drawing.Point(504, 81)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(55, 23)
        Me.CancelButton.TabIndex = 11
        Me.CancelButton.Text = "&Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'PanelTop
        '
        Me.TopPanel.BackColor = System.Drawing.Color.WhiteSmoke
        Me.TopPanel.Controls.Add(Me.DescriptionLabel)
        Me.TopPanel.Controls.Add(Me.IconPictureBox)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "PanelTop"
        Me.TopPanel.Size = New System.Drawing.Size(564, 32)
        Me.TopPanel.TabIndex = 10
        '
        'lblDescription
        '
        Me.DescriptionLabel.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DescriptionLabel.Location = New System.Drawing.Point(48, 2)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(464, 34)
        Me.DescriptionLabel.TabIndex = 0
        Me.DescriptionLabel.Text = "Specify condition for filtering the report data. Choose a field name from the dr" & _
            "opdown, select an operator and specify a value in the value field. "
        '
        'PictureBox1
        '
        Me.IconPictureBox.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.IconPictureBox.InitialImage = Nothing
        Me.IconPictureBox.Location = New System.Drawing.Point(12, 3)
        Me.IconPictureBox.Name = "PictureBox1"
        Me.IconPictureBox.Size = New System.Drawing.Size(30, 29)
        Me.IconPictureBox.TabIndex = 21
        Me.IconPictureBox.TabStop = False
        '
        'GrpSep
        '
        Me.SeparatorGroup.Location = New System.Drawing.Point(-4, 26)
        Me.SeparatorGroup.Name = "GrpSep"
        Me.SeparatorGroup.Size = New System.Drawing.Size(572, 8)
        Me.SeparatorGroup.TabIndex = 9
        Me.SeparatorGroup.TabStop = False
        '
        'txtFilter
        '
        Me.FilterTextBox.Location = New System.Drawing.Point(3, 3)
        Me.FilterTextBox.Name = "txtFilter"
        Me.FilterTextBox.Size = New System.Drawing.Size(13, 21)
        Me.FilterTextBox.TabIndex = 7
        '
        'lblValue
        '
        Me.ValueLabel.AutoSize = True
        Me.ValueLabel.Location = New System.Drawing.Point(391, 38)
        Me.ValueLabel.Name = "lblValue"
        Me.ValueLabel.Size = New System.Drawing.Size(33, 13)
        Me.ValueLabel.TabIndex = 4
        Me.ValueLabel.Text = "Value"
        '
        'lblOperator
        '
        Me.OperatorLabel.AutoSize = True
        Me.OperatorLabel.Location = New System.Drawing.Point(260, 38)
        Me.OperatorLabel.Name = "lblOperator"
        Me.OperatorLabel.Size = New System.Drawing.Size(51, 13)
        Me.OperatorLabel.TabIndex = 2
        Me.OperatorLabel.Text = "Operator"
        '
        'cmbOperator
        '
        Me.OperatorComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.OperatorComboBox.FormattingEnabled = True
        Me.OperatorComboBox.Location = New System.Drawing.Point(263, 54)
        Me.OperatorComboBox.Name = "cmbOperator"
        Me.OperatorComboBox.Size = New System.Drawing.Size(125, 21)
        Me.OperatorComboBox.TabIndex = 3
        '
        'lblFieldName
        '
        Me.FieldNameLabel.AutoSize = True
        Me.FieldNameLabel.Location = New System.Drawing.Point(2, 38)
        Me.FieldNameLabel.Name = "lblFieldName"
        Me.FieldNameLabel.Size = New System.Drawing.Size(59, 13)
        Me.FieldNameLabel.TabIndex = 0
        Me.FieldNameLabel.Text = "Field Name"
        '
        'cmbFieldName
        '
        Me.FieldNameComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FieldNameComboBox.FormattingEnabled = True
        Me.FieldNameComboBox.Location = New System.Drawing.Point(5, 54)
        Me.FieldNameComboBox.Name = "cmbFieldName"
        Me.FieldNameComboBox.Size = New System.Drawing.Size(254, 21)
        Me.FieldNameComboBox.TabIndex = 1
        '
        'ClearButton
        '
        Me.ClearButton.Enabled = False
        Me.ClearButton.Location = New System.Drawing.Point(5, 80)
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Size = New System.Drawing.Size(75, 23)
        Me.ClearButton.TabIndex = 12
        Me.ClearButton.Text = "C&lear Filter"
        Me.ClearButton.UseVisualStyleBackColor = True
        '
        'pnlmain
        '
        Me.MainPanel.Controls.Add(Me.SubPanel2)
        Me.MainPanel.Controls.Add(Me.SubPanel1)
        Me.MainPanel.Location = New System.Drawing.Point(394, 54)
        Me.MainPanel.Name = "pnlmain"
        Me.MainPanel.Size = New System.Drawing.Size(165, 24)
        Me.MainPanel.TabIndex = 5
        '
        'pnlsub2
        '
        Me.SubPanel2.Controls.Add(Me.PresetComboBox)
        Me.SubPanel2.Location = New System.Drawing.Point(25, 4)
        Me.SubPanel2.Name = "pnlsub2"
        Me.SubPanel2.Size = New System.Drawing.Size(32, 20)
        Me.SubPanel2.TabIndex = 8
        '
        'cmblist
        '
        Me.PresetComboBox.FormattingEnabled = True
        Me.PresetComboBox.Items.AddRange(New Object() {"Today", "Yesterday", "This Week", "Last Week", "This Month", "Last Month", "Last 7 days", "Last 14 days", "Last 30 days"})
        Me.PresetComboBox.Location = New System.Drawing.Point(3, 3)
        Me.PresetComboBox.Name = "cmblist"
        Me.PresetComboBox.Size = New System.Drawing.Size(17, 21)
        Me.PresetComboBox.TabIndex = 9
        '
        'pnlsub1
        '
        Me.SubPanel1.Controls.Add(Me.FilterTextBox)
        Me.SubPanel1.Location = New System.Drawing.Point(3, 4)
        Me.SubPanel1.Name = "pnlsub1"
        Me.SubPanel1.Size = New System.Drawing.Size(22, 27)
        Me.SubPanel1.TabIndex = 6
        '
        'Filter
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(564, 111)
        Me.Controls.Add(Me.MainPanel)
        Me.Controls.Add(Me.ClearButton)
        Me.Controls.Add(Me.ValueLabel)
        Me.Controls.Add(Me.OperatorLabel)
        Me.Controls.Add(Me.OperatorComboBox)
        Me.Controls.Add(Me.FieldNameLabel)
        Me.Controls.Add(Me.FieldNameComboBox)
        Me.Controls.Add(Me.TopPanel)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.SeparatorGroup)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Filter"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Quick Filter"
        Me.TopPanel.ResumeLayout(False)
        CType(Me.IconPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainPanel.ResumeLayout(False)
        Me.SubPanel2.ResumeLayout(False)
        Me.SubPanel1.ResumeLayout(False)
        Me.SubPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents SeparatorGroup As System.Windows.Forms.GroupBox
    Friend WithEvents FilterTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ValueLabel As System.Windows.Forms.Label
    Friend WithEvents OperatorLabel As System.Windows.Forms.Label
    Friend WithEvents OperatorComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents FieldNameLabel As System.Windows.Forms.Label
    Friend WithEvents FieldNameComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents IconPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Friend WithEvents SubPanel2 As System.Windows.Forms.Panel
    Friend WithEvents PresetComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents SubPanel1 As System.Windows.Forms.Panel
End Class
