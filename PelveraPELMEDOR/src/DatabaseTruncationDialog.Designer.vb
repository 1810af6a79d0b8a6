<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatabaseTruncationDialog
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
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblDaysDesc = New System.Windows.Forms.Label()
        Me.truncationDaysUpDown = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.ActionsPanel = New System.Windows.Forms.Panel()
        Me.daysLabel = New System.Windows.Forms.Label()
        Me.chkDisableTruncation = New System.Windows.Forms.CheckBox()
        CType(Me.truncationDaysUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ActionsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.SystemColors.Control
        Me.lblDescription.Location = New System.Drawing.Point(9, 3)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(342, 45)
        Me.lblDescription.TabIndex = 0
        Me.lblDescription.Text = "SharePoint Farm Reporter uses the settings below to truncate the application data" & _
            "base related files. Specify the time interval (in days) to perform the truncation" & _
            " operation."
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDaysDesc
        '
        Me.lblDaysDesc.AutoSize = True
        Me.lblDaysDesc.Location = New System.Drawing.Point(28, 86)
        Me.lblDaysDesc.Name = "lblDaysDesc"
        Me.lblDaysDesc.Size = New System.Drawing.Size(172, 13)
        Me.lblDaysDesc.TabIndex = 2
        Me.lblDaysDesc.Text = "Perform database &truncation every "
        '
        'truncationDaysUpDown
        '
        Me.truncationDaysUpDown.AutoSize = True
        Me.truncationDaysUpDown.Location = New System.Drawing.Point(202, 84)
        Me.truncationDaysUpDown.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.truncationDaysUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.truncationDaysUpDown.Name = "truncationDaysUpDown"
        Me.truncationDaysUpDown.Size = New System.Drawing.Size(65, 20)
        Me.truncationDaysUpDown.TabIndex = 3
        Me.truncationDaysUpDown.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'GroupBox3
        '
        Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox3.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(356, 3)
        Me.GroupBox3.TabIndex = 5
        Me.GroupBox3.TabStop = False
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(185, 9)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(269, 9)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'ActionsPanel
        '
        Me.ActionsPanel.Controls.Add(Me.cmdOK)
        Me.ActionsPanel.Controls.Add(Me.GroupBox3)
        Me.ActionsPanel.Controls.Add(Me.cmdCancel)
        Me.ActionsPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ActionsPanel.Location = New System.Drawing.Point(0, 117)
        Me.ActionsPanel.Name = "ActionsPanel"
        Me.ActionsPanel.Size = New System.Drawing.Size(356, 40)
        Me.ActionsPanel.TabIndex = 4
        '
        'daysLabel
        '
        Me.daysLabel.AutoSize = True
        Me.daysLabel.Location = New System.Drawing.Point(269, 86)
        Me.daysLabel.Name = "daysLabel"
        Me.daysLabel.Size = New System.Drawing.Size(29, 13)
        Me.daysLabel.TabIndex = 4
        Me.daysLabel.Text = "days"
        '
        'chkDisableTruncation
        '
        Me.chkDisableTruncation.AutoSize = True
        Me.chkDisableTruncation.Location = New System.Drawing.Point(12, 57)
        Me.chkDisableTruncation.Name = "chkDisableTruncation"
        Me.chkDisableTruncation.Size = New System.Drawing.Size(158, 17)
        Me.chkDisableTruncation.TabIndex = 1
        Me.chkDisableTruncation.Text = "&Disable database truncation"
        Me.chkDisableTruncation.UseVisualStyleBackColor = True
        '
        'DatabaseTruncationDialog
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(356, 157)
        Me.Controls.Add(Me.chkDisableTruncation)
        Me.Controls.Add(Me.daysLabel)
        Me.Controls.Add(Me.ActionsPanel)
        Me.Controls.Add(Me.truncationDaysUpDown)
        Me.Controls.Add(Me.lblDaysDesc)
        Me.Controls.Add(Me.lblDescription)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DatabaseTruncationDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Application Database Truncation Settings"
        CType(Me.truncationDaysUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ActionsPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblDaysDesc As System.Windows.Forms.Label
    Friend WithEvents truncationDaysUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents ActionsPanel As System.Windows.Forms.Panel
    Friend WithEvents daysLabel As System.Windows.Forms.Label
    Friend WithEvents chkDisableTruncation As System.Windows.Forms.CheckBox
End Class
