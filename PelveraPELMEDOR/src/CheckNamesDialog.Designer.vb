<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CheckNamesDialog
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
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.NameList = New System.Windows.Forms.ListBox()
        Me.optChange = New System.Windows.Forms.RadioButton()
        Me.optDelete = New System.Windows.Forms.RadioButton()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.lblOptMessage = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(391, 130)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(391, 159)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'NameList
        '
        Me.NameList.FormattingEnabled = True
        Me.NameList.Location = New System.Drawing.Point(11, 130)
        Me.NameList.Name = "NameList"
        Me.NameList.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.NameList.Size = New System.Drawing.Size(374, 95)
        Me.NameList.Sorted = True
        Me.NameList.TabIndex = 4
        '
        'optChange
        '
        Me.optChange.AutoSize = True
        Me.optChange.Checked = True
        Me.optChange.Location = New System.Drawing.Point(12, 100)
        Me.optChange.Name = "optChange"
        Me.optChange.Size = New System.Drawing.Size(74, 17)
        Me.optChange.TabIndex = 3
        Me.optChange.TabStop = True
        Me.optChange.Text = "&Change to"
        Me.optChange.UseVisualStyleBackColor = True
        '
        'optDelete
        '
        Me.optDelete.AutoSize = True
        Me.optDelete.Location = New System.Drawing.Point(12, 77)
        Me.optDelete.Name = "optDelete"
        Me.optDelete.Size = New System.Drawing.Size(174, 17)
        Me.optDelete.TabIndex = 2
        Me.optDelete.Text = "&Delete this recipient from the list"
        Me.optDelete.UseVisualStyleBackColor = True
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.Location = New System.Drawing.Point(12, 14)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(120, 13)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "information at page load"
        '
        'lblOptMessage
        '
        Me.lblOptMessage.AutoSize = True
        Me.lblOptMessage.Location = New System.Drawing.Point(12, 53)
        Me.lblOptMessage.Name = "lblOptMessage"
        Me.lblOptMessage.Size = New System.Drawing.Size(82, 13)
        Me.lblOptMessage.TabIndex = 1
        Me.lblOptMessage.Text = "Do you want to:"
        '
        'CheckNamesDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(472, 234)
        Me.Controls.Add(Me.lblOptMessage)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.optDelete)
        Me.Controls.Add(Me.optChange)
        Me.Controls.Add(Me.NameList)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CheckNamesDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Check Names"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents NameList As System.Windows.Forms.ListBox
    Friend WithEvents optChange As System.Windows.Forms.RadioButton
    Friend WithEvents optDelete As System.Windows.Forms.RadioButton
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents lblOptMessage As System.Windows.Forms.Label
End Class
