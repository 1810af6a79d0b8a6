<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DaysOrDateRangeDialog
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
        Me.DescriptionPanel = New System.Windows.Forms.Panel()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.DescriptionGroupBox = New System.Windows.Forms.GroupBox()
        Me.CollectDataLabel = New System.Windows.Forms.Label()
        Me.DateRangeComboBox = New System.Windows.Forms.ComboBox()
        Me.DaysPanel = New System.Windows.Forms.Panel()
        Me.DaysTextBox = New System.Windows.Forms.TextBox()
        Me.DaysLabel = New System.Windows.Forms.Label()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.SeparatorGroupBox = New System.Windows.Forms.GroupBox()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.EndDateLabel = New System.Windows.Forms.Label()
        Me.StartDateLabel = New System.Windows.Forms.Label()
        Me.StartDatePicker = New System.Windows.Forms.DateTimePicker()
        Me.EndDatePicker = New System.Windows.Forms.DateTimePicker()
        Me.DateRangePanel = New System.Windows.Forms.Panel()
        Me.DescriptionPanel.SuspendLayout()
        Me.DaysPanel.SuspendLayout()
        Me.ButtonPanel.SuspendLayout()
        Me.DateRangePanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'DescriptionPanel
        '
        Me.DescriptionPanel.Controls.Add(Me.DescriptionLabel)
        Me.DescriptionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionPanel.Location = New System.Drawing.Point(0, 0)
        Me.DescriptionPanel.Name = "DescriptionPanel"
        Me.DescriptionPanel.Size = New System.Drawing.Size(252, 27)
        Me.DescriptionPanel.TabIndex = 1
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.BackColor = System.Drawing.SystemColors.Control
        Me.DescriptionLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DescriptionLabel.Location = New System.Drawing.Point(0, 0)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(252, 27)
        Me.DescriptionLabel.TabIndex = 0
        Me.DescriptionLabel.Text = "Choose any one option to generate report."
        '
        'DescriptionGroupBox
        '
        Me.DescriptionGroupBox.Location = New System.Drawing.Point(-3, 15)
        Me.DescriptionGroupBox.Name = "DescriptionGbox"
        Me.DescriptionGroupBox.Size = New System.Drawing.Size(300, 3)
        Me.DescriptionGroupBox.TabIndex = 0
        Me.DescriptionGroupBox.TabStop = False
        '
        'CollectDataLabel
        '
        Me.CollectDataLabel.AutoSize = True
        Me.CollectDataLabel.Location = New System.Drawing.Point(2, 29)
        Me.CollectDataLabel.Name = "Label1"
        Me.CollectDataLabel.Size = New System.Drawing.Size(86, 13)
        Me.CollectDataLabel.TabIndex = 16
        Me.CollectDataLabel.Text = "Collect Data For:"
        Me.CollectDataLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'DateRangeComboBox
        '
        Me.DateRangeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DateRangeComboBox.FormattingEnabled = True
        Me.DateRangeComboBox.Items.AddRange(New Object() {"Today", "Yesterday", "This Week", "Last Week", "Last N Days", "Custom Date"})
        Me.DateRangeComboBox.Location = New System.Drawing.Point(91, 27)
        Me.DateRangeComboBox.Name = "cmbGenericDateRange"
        Me.DateRangeComboBox.Size = New System.Drawing.Size(90, 21)
        Me.DateRangeComboBox.TabIndex = 13
        '
        'DaysPanel
        '
        Me.DaysPanel.Controls.Add(Me.DaysTextBox)
        Me.DaysPanel.Controls.Add(Me.DaysLabel)
        Me.DaysPanel.Location = New System.Drawing.Point(178, 19)
        Me.DaysPanel.Name = "daysPanel"
        Me.DaysPanel.Size = New System.Drawing.Size(71, 39)
        Me.DaysPanel.TabIndex = 14
        '
        'DaysTextBox
        '
        Me.DaysTextBox.Location = New System.Drawing.Point(7, 8)
        Me.DaysTextBox.MaxLength = 6
        Me.DaysTextBox.Name = "daysUpDown"
        Me.DaysTextBox.Size = New System.Drawing.Size(31, 20)
        Me.DaysTextBox.TabIndex = 6
        '
        'DaysLabel
        '
        Me.DaysLabel.AutoSize = True
        Me.DaysLabel.Location = New System.Drawing.Point(41, 12)
        Me.DaysLabel.Name = "lblDays"
        Me.DaysLabel.Size = New System.Drawing.Size(29, 13)
        Me.DaysLabel.TabIndex = 5
        Me.DaysLabel.Text = "days"
        '
        'ButtonPanel
        '
        Me.ButtonPanel.Controls.Add(Me.SeparatorGroupBox)
        Me.ButtonPanel.Controls.Add(Me.CancelButton)
        Me.ButtonPanel.Controls.Add(Me.OkButton)
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 114)
        Me.ButtonPanel.Name = "Panel1"
        Me.ButtonPanel.Size = New System.Drawing.Size(288, 40)
        Me.ButtonPanel.TabIndex = 17
        '
        'SeparatorGroupBox
        '
        Me.SeparatorGroupBox.Location = New System.Drawing.Point(-2, 4)
        Me.SeparatorGroupBox.Name = "GroupBox2"
        Me.SeparatorGroupBox.Size = New System.Drawing.Size(254, 3)
        Me.SeparatorGroupBox.TabIndex = 20
        Me.SeparatorGroupBox.TabStop = False
        '
        'CancelButton
        '
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(182, 12)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(66, 23)
        Me.CancelButton.TabIndex = 22
        Me.CancelButton.Text = "&Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(102, 11)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(66, 23)
        Me.OkButton.TabIndex = 21
        Me.OkButton.Text = "&OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'EndDateLabel
        '
        Me.EndDateLabel.AutoSize = True
        Me.EndDateLabel.Location = New System.Drawing.Point(13, 33)
        Me.EndDateLabel.Name = "lblEndDate"
        Me.EndDateLabel.Size = New System.Drawing.Size(53, 13)
        Me.EndDateLabel.TabIndex = 10
        Me.EndDateLabel.Text = "&End date:"
        '
        'StartDateLabel
        '
        Me.StartDateLabel.AutoSize = True
        Me.StartDateLabel.Location = New System.Drawing.Point(10, 7)
        Me.StartDateLabel.Name = "lblStartDate"
        Me.StartDateLabel.Size = New System.Drawing.Size(56, 13)
        Me.StartDateLabel.TabIndex = 8
        Me.StartDateLabel.Text = "&Start date:"
        '
        'StartDatePicker
        '
        Me.StartDatePicker.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.StartDatePicker.Location = New System.Drawing.Point(72, 7)
        Me.StartDatePicker.Name = "StartDateTimePicker"
        Me.StartDatePicker.Size = New System.Drawing.Size(90, 20)
        Me.StartDatePicker.TabIndex = 9
        '
        'EndDatePicker
        '
        Me.EndDatePicker.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.EndDatePicker.Location = New System.Drawing.Point(72, 33)
        Me.EndDatePicker.Name = "EndDateTimePicker"
        Me.EndDatePicker.Size = New System.Drawing.Size(90, 20)
        Me.EndDatePicker.TabIndex = 11
        '
        'DateRangePanel
        '
        Me.DateRangePanel.Controls.Add(Me.EndDatePicker)
        Me.DateRangePanel.Controls.Add(Me.StartDatePicker)
        Me.DateRangePanel.Controls.Add(Me.StartDateLabel)
        Me.DateRangePanel.Controls.Add(Me.EndDateLabel)
        Me.DateRangePanel.Location = New System.Drawing.Point(19, 53)
        Me.DateRangePanel.Name = "dateRangePanel"
        Me.DateRangePanel.Size = New System.Drawing.Size(206, 57)
        Me.DateRangePanel.TabIndex = 15
        '
        'DaysOrDateRangeDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(252, 149)
        Me.Controls.Add(Me.ButtonPanel)
        Me.Controls.Add(Me.CollectDataLabel)
        Me.Controls.Add(Me.DateRangeComboBox)
        Me.Controls.Add(Me.DateRangePanel)
        Me.Controls.Add(Me.DaysPanel)
        Me.Controls.Add(Me.DescriptionGroupBox)
        Me.Controls.Add(Me.DescriptionPanel)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ReportDaysorDateRangeDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Report Days or Date Range picker"
        Me.DescriptionPanel.ResumeLayout(False)
        Me.DaysPanel.ResumeLayout(False)
        Me.DaysPanel.PerformLayout()
        Me.ButtonPanel.ResumeLayout(False)
        Me.DateRangePanel.ResumeLayout(False)
        Me.DateRangePanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DescriptionPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents CollectDataLabel As System.Windows.Forms.Label
    Friend WithEvents DateRangeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents DaysPanel As System.Windows.Forms.Panel
    Friend WithEvents DaysLabel As System.Windows.Forms.Label
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents SeparatorGroupBox As System.Windows.Forms.GroupBox
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents EndDateLabel As System.Windows.Forms.Label
    Friend WithEvents StartDateLabel As System.Windows.Forms.Label
    Friend WithEvents StartDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents EndDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents DateRangePanel As System.Windows.Forms.Panel
    Friend WithEvents DaysTextBox As System.Windows.Forms.TextBox
End Class
