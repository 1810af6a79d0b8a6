<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MonthSelectionDialog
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
        Me.StartMonthComboBox = New System.Windows.Forms.ComboBox
        Me.EndMonthComboBox = New System.Windows.Forms.ComboBox
        Me.OkButton = New System.Windows.Forms.Button
        Me.CancelActionButton = New System.Windows.Forms.Button
        Me.StartMonthLabel = New System.Windows.Forms.Label
        Me.EndMonthLabel = New System.Windows.Forms.Label
        Me.MonthRangeGroupBox = New System.Windows.Forms.GroupBox
        Me.SuspendLayout()
        '
        'StartMonthComboBox
        '
        Me.StartMonthComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.StartMonthComboBox.FormattingEnabled = True
        Me.StartMonthComboBox.Location = New System.Drawing.Point(90, 21)
        Me.StartMonthComboBox.Name = "ComboBox1"
        Me.StartMonthComboBox.Size = New System.Drawing.Size(94, 21)
        Me.StartMonthComboBox.TabIndex = 1
        '
        'EndMonthComboBox
        '
        Me.EndMonthComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.EndMonthComboBox.FormattingEnabled = True
        Me.EndMonthComboBox.Location = New System.Drawing.Point(90, 51)
        Me.EndMonthComboBox.Name = "ComboBox2"
        Me.EndMonthComboBox.Size = New System.Drawing.Size(94, 21)
        Me.EndMonthComboBox.TabIndex = 3
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(27, 86)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.TabIndex = 5
        Me.OkButton.Text = "&OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'CancelActionButton
        '
        Me.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelActionButton.Location = New System.Drawing.Point(109, 87)
        Me.CancelActionButton.Name = "cmdCancel"
        Me.CancelActionButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelActionButton.TabIndex = 6
        Me.CancelActionButton.Text = "&Cancel"
        Me.CancelActionButton.UseVisualStyleBackColor = True
        '
        'StartMonthLabel
        '
        Me.StartMonthLabel.AutoSize = True
        Me.StartMonthLabel.Location = New System.Drawing.Point(6, 21)
        Me.StartMonthLabel.Name = "lblStartMonth"
        Me.StartMonthLabel.Size = New System.Drawing.Size(61, 13)
        Me.StartMonthLabel.TabIndex = 0
        Me.StartMonthLabel.Text = "&Start month"
        '
        'EndMonthLabel
        '
        Me.EndMonthLabel.AutoSize = True
        Me.EndMonthLabel.Location = New System.Drawing.Point(6, 51)
        Me.EndMonthLabel.Name = "lblEndMonth"
        Me.EndMonthLabel.Size = New System.Drawing.Size(58, 13)
        Me.EndMonthLabel.TabIndex = 2
        Me.EndMonthLabel.Text = "&End month"
        '
        'MonthRangeGroupBox
        '
        Me.MonthRangeGroupBox.Location = New System.Drawing.Point(1, 74)
        Me.MonthRangeGroupBox.Name = "GroupBox2"
        Me.MonthRangeGroupBox.Size = New System.Drawing.Size(196, 7)
        Me.MonthRangeGroupBox.TabIndex = 4
        Me.MonthRangeGroupBox.TabStop = False
        '
        'STSReportMonthSelectionDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelActionButton
        Me.ClientSize = New System.Drawing.Size(193, 118)
        Me.Controls.Add(Me.StartMonthComboBox)
        Me.Controls.Add(Me.MonthRangeGroupBox)
        Me.Controls.Add(Me.EndMonthLabel)
        Me.Controls.Add(Me.StartMonthLabel)
        Me.Controls.Add(Me.CancelActionButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.EndMonthComboBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "STSReportMonthSelectionDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Month Range"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StartMonthComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents EndMonthComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelActionButton As System.Windows.Forms.Button
    Friend WithEvents StartMonthLabel As System.Windows.Forms.Label
    Friend WithEvents EndMonthLabel As System.Windows.Forms.Label
    Friend WithEvents MonthRangeGroupBox As System.Windows.Forms.GroupBox
End Class
