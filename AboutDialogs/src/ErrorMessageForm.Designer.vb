<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorMessageForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ErrorMessageForm))
        Me.InfoLabel = New System.Windows.Forms.Label
        Me.ErrorLabel = New System.Windows.Forms.Label
        Me.OptionCheckBox = New System.Windows.Forms.CheckBox
        Me.AlertPicture = New System.Windows.Forms.PictureBox
        Me.ErrorMessageLabel = New System.Windows.Forms.Label
        Me.ViewButton = New System.Windows.Forms.Button
        CType(Me.AlertPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(74, 76)
        Me.InfoLabel.Name = "LblInfo"
        Me.InfoLabel.Size = New System.Drawing.Size(432, 17)
        Me.InfoLabel.TabIndex = 12
        Me.InfoLabel.Text = "Note: To turn on/off this message, press F2 or click 'Show Error Alert' in Tools " & _
            "menu."
        '
        'ErrorLabel
        '
        Me.ErrorLabel.Location = New System.Drawing.Point(74, 22)
        Me.ErrorLabel.Name = "lblError"
        Me.ErrorLabel.Size = New System.Drawing.Size(396, 29)
        Me.ErrorLabel.TabIndex = 11
        Me.ErrorLabel.Text = "Click 'View' to show the errors or click 'Error' button in the status bar to vie" & _
            "w the errors in future."
        '
        'OptionCheckBox
        '
        Me.OptionCheckBox.Location = New System.Drawing.Point(74, 53)
        Me.OptionCheckBox.Name = "chkOption"
        Me.OptionCheckBox.Size = New System.Drawing.Size(195, 18)
        Me.OptionCheckBox.TabIndex = 10
        Me.OptionCheckBox.Text = "&Do not show this message again"
        '
        'AlertPicture
        '
        Me.AlertPicture.Image = CType(resources.GetObject("PicAlert.Image"), System.Drawing.Image)
        Me.AlertPicture.Location = New System.Drawing.Point(20, 27)
        Me.AlertPicture.Name = "PicAlert"
        Me.AlertPicture.Size = New System.Drawing.Size(34, 38)
        Me.AlertPicture.TabIndex = 9
        Me.AlertPicture.TabStop = False
        '
        'ErrorMessageLabel
        '
        Me.ErrorMessageLabel.Location = New System.Drawing.Point(74, 4)
        Me.ErrorMessageLabel.Name = "lblErrorMsg"
        Me.ErrorMessageLabel.Size = New System.Drawing.Size(407, 16)
        Me.ErrorMessageLabel.TabIndex = 8
        Me.ErrorMessageLabel.Text = "Some errors occured while generating the report information. "
        '
        'ViewButton
        '
        Me.ViewButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ViewButton.Location = New System.Drawing.Point(216, 97)
        Me.ViewButton.Name = "cmdView"
        Me.ViewButton.Size = New System.Drawing.Size(75, 23)
        Me.ViewButton.TabIndex = 7
        Me.ViewButton.Text = "&View"
        '
        'ErrorMessageForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(490, 125)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.ErrorLabel)
        Me.Controls.Add(Me.OptionCheckBox)
        Me.Controls.Add(Me.AlertPicture)
        Me.Controls.Add(Me.ErrorMessageLabel)
        Me.Controls.Add(Me.ViewButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ErrorMessage"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SharePoint Farm Reporter Error"
        CType(Me.AlertPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents ErrorLabel As System.Windows.Forms.Label
    Friend WithEvents OptionCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AlertPicture As System.Windows.Forms.PictureBox
    Friend WithEvents ErrorMessageLabel As System.Windows.Forms.Label
    Friend WithEvents ViewButton As System.Windows.Forms.Button
End Class
