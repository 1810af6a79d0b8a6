<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RunAsForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RunAsForm))
        Me.BannerLabel = New System.Windows.Forms.Label
        Me.SpUserNameLabel = New System.Windows.Forms.Label
        Me.SpPasswordLabel = New System.Windows.Forms.Label
        Me.SpUserNameBox = New System.Windows.Forms.TextBox
        Me.SpPasswordBox = New System.Windows.Forms.TextBox
        Me.OkButton = New System.Windows.Forms.Button
        Me.TaskNameLabel = New System.Windows.Forms.Label
        Me.CancelButton = New System.Windows.Forms.Button
        Me.SqlCredentialGroup = New System.Windows.Forms.GroupBox
        Me.SqlCredentialLabel = New System.Windows.Forms.Label
        Me.SqlUserNameBox = New System.Windows.Forms.TextBox
        Me.SqlPasswordBox = New System.Windows.Forms.TextBox
        Me.WindowsAuthRadio = New System.Windows.Forms.RadioButton
        Me.SqlUserNameLabel = New System.Windows.Forms.Label
        Me.SqlPasswordLabel = New System.Windows.Forms.Label
        Me.SharePointCredentialGroup = New System.Windows.Forms.GroupBox
        Me.SharePointCredentialLabel = New System.Windows.Forms.Label
        Me.SqlAuthHintLabel = New System.Windows.Forms.Label
        Me.SqlAuthRadio = New System.Windows.Forms.RadioButton
        Me.SqlServerNameLabel = New System.Windows.Forms.Label
        Me.SqlServerNameBox = New System.Windows.Forms.TextBox
        Me.AuthenticationModeLabel = New System.Windows.Forms.Label
        Me.DbNameLabel = New System.Windows.Forms.Label
        Me.DbNameBox = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lblBanner
        '
        Me.BannerLabel.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.BannerLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.BannerLabel.Location = New System.Drawing.Point(0, 0)
        Me.BannerLabel.Name = "lblBanner"
        Me.BannerLabel.Size = New System.Drawing.Size(431, 41)
        Me.BannerLabel.TabIndex = 0
        Me.BannerLabel.Text = " Specify the user credential to run the selected task and the SQL authentication mo" & _
            "de, " & ChrW(13) & ChrW(10) & " user context to connect to the SQL Server used by SharePoint Farm Reporter. " & ChrW(13) & ChrW(10)
        Me.BannerLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'lblSPUserName
        '
        Me.SpUserNameLabel.AutoSize = True
        Me.SpUserNameLabel.Location = New System.Drawing.Point(25, 99)
        Me.SpUserNameLabel.Name = "lblSPUserName"
        Me.SpUserNameLabel.Size = New System.Drawing.Size(63, 13)
        Me.SpUserNameLabel.TabIndex = 3
        Me.SpUserNameLabel.Text = "User Name:"
        '
        'lblSPPassword
        '
        Me.SpPasswordLabel.AutoSize = True
        Me.SpPasswordLabel.Location = New System.Drawing.Point(25, 122)
        Me.SpPasswordLabel.Name = "lblSPPassword"
        Me.SpPasswordLabel.Size = New System.Drawing.Size(56, 13)
        Me.SpPasswordLabel.TabIndex = 5
        Me.SpPasswordLabel.Text = "Password:"
        '
        'txtSPUserName
        '
        Me.SpUserNameBox.Location = New System.Drawing.Point(102, 99)
        Me.SpUserNameBox.Name = "txtSPUserName"
        Me.SpUserNameBox.Size = New System.Drawing.Size(272, 20)
        Me.SpUserNameBox.TabIndex = 4
        '
        'txtSPPassword
        '
        Me.SpPasswordBox.Location = New System.Drawing.Point(102, 122)
        Me.SpPasswordBox.Name = "txtSPPassword"
        Me.SpPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.SpPasswordBox.Size = New System.Drawing.Size(272, 20)
        Me.SpPasswordBox.TabIndex = 6
        '
        'cmdOK
        '
        Me.OkButton.Location = New System.Drawing.Point(262, 350)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.TabIndex = 16
        Me.OkButton.Text = "&OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'lblTaskName
        '
        Me.TaskNameLabel.AutoSize = True
        Me.TaskNameLabel.Location = New System.Drawing.Point(25, 70)
        Me.TaskNameLabel.Name = "lblTaskName"
        Me.TaskNameLabel.Size = New System.Drawing.Size(68, 13)
        Me.TaskNameLabel.TabIndex = 2
        Me.TaskNameLabel.Text = "Task Name: "
        '
        'cmdCancel
        '
        Me.CancelButton.Location = New System.Drawing.Point(350, 350)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 17
        Me.CancelButton.Text = "&Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.SqlCredentialGroup.BackColor = System.Drawing.SystemColors.Control
        Me.SqlCredentialGroup.Location = New System.Drawing.Point(-8, 33)
        Me.SqlCredentialGroup.Name = "GroupBox1"
        Me.SqlCredentialGroup.Size = New System.Drawing.Size(447, 8)
        Me.SqlCredentialGroup.TabIndex = 8
        Me.SqlCredentialGroup.TabStop = False
        '
        'Label1
        '
        Me.SqlCredentialLabel.AutoSize = True
        Me.SqlCredentialLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SqlCredentialLabel.Location = New System.Drawing.Point(2, 154)
        Me.SqlCredentialLabel.Name = "Label1"
        Me.SqlCredentialLabel.Size = New System.Drawing.Size(132, 13)
        Me.SqlCredentialLabel.TabIndex = 9
        Me.SqlCredentialLabel.Text = "SQL Server credential"
        '
        'txtSQLUserName
        '
        Me.SqlUserNameBox.Location = New System.Drawing.Point(222, 288)
        Me.SqlUserNameBox.Name = "txtSQLUserName"
        Me.SqlUserNameBox.Size = New System.Drawing.Size(203, 20)
        Me.SqlUserNameBox.TabIndex = 13
        '
        'txtSQLPassword
        '
        Me.SqlPasswordBox.Location = New System.Drawing.Point(222, 314)
        Me.SqlPasswordBox.Name = "txtSQLPassword"
        Me.SqlPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.SqlPasswordBox.Size = New System.Drawing.Size(203, 20)
        Me.SqlPasswordBox.TabIndex = 15
        '
        'optWindowsAuthentication
        '
        Me.WindowsAuthRadio.AutoSize = True
        Me.WindowsAuthRadio.Checked = True
        Me.WindowsAuthRadio.Location = New System.Drawing.Point(138, 240)
        Me.WindowsAuthRadio.Name = "optWindowsAuthentication"
        Me.WindowsAuthRadio.Size = New System.Drawing.Size(287, 17)
        Me.WindowsAuthRadio.TabIndex = 10
        Me.WindowsAuthRadio.TabStop = True
        Me.WindowsAuthRadio.Text = "&Windows Authentication (uses currently logged on user)"
        Me.WindowsAuthRadio.UseVisualStyleBackColor = True
        '
        'lblSQLUserName
        '
        Me.SqlUserNameLabel.AutoSize = True
        Me.SqlUserNameLabel.Location = New System.Drawing.Point(156, 288)
        Me.SqlUserNameLabel.Name = "lblSQLUserName"
        Me.SqlUserNameLabel.Size = New System.Drawing.Size(63, 13)
        Me.SqlUserNameLabel.TabIndex = 12
        Me.SqlUserNameLabel.Text = "User Name:"
        '
        'lblSQLPassword
        '
        Me.SqlPasswordLabel.AutoSize = True
        Me.SqlPasswordLabel.Location = New System.Drawing.Point(156, 314)
        Me.SqlPasswordLabel.Name = "lblSQLPassword"
        Me.SqlPasswordLabel.Size = New System.Drawing.Size(56, 13)
        Me.SqlPasswordLabel.TabIndex = 14
        Me.SqlPasswordLabel.Text = "Password:"
        '
        'GroupBox2
        '
        Me.SharePointCredentialGroup.Location = New System.Drawing.Point(-8, 336)
        Me.SharePointCredentialGroup.Name = "GroupBox2"
        Me.SharePointCredentialGroup.Size = New System.Drawing.Size(466, 8)
        Me.SharePointCredentialGroup.TabIndex = 20
        Me.SharePointCredentialGroup.TabStop = False
        '
        'Label4
        '
        Me.SharePointCredentialLabel.AutoSize = True
        Me.SharePointCredentialLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SharePointCredentialLabel.Location = New System.Drawing.Point(2, 48)
        Me.SharePointCredentialLabel.Name = "Label4"
        Me.SharePointCredentialLabel.Size = New System.Drawing.Size(129, 13)
        Me.SharePointCredentialLabel.TabIndex = 1
        Me.SharePointCredentialLabel.Text = "SharePoint credential"
        '
        'Label2
        '
        Me.SqlAuthHintLabel.AutoSize = True
        Me.SqlAuthHintLabel.Location = New System.Drawing.Point(16, 174)
        Me.SqlAuthHintLabel.Name = "Label2"
        Me.SqlAuthHintLabel.Size = New System.Drawing.Size(0, 13)
        Me.SqlAuthHintLabel.TabIndex = 22
        '
        'optSQLAuthentication
        '
        Me.SqlAuthRadio.AutoSize = True
        Me.SqlAuthRadio.Location = New System.Drawing.Point(138, 262)
        Me.SqlAuthRadio.Name = "optSQLAuthentication"
        Me.SqlAuthRadio.Size = New System.Drawing.Size(151, 17)
        Me.SqlAuthRadio.TabIndex = 11
        Me.SqlAuthRadio.Text = "S&QL Server Authentication"
        Me.SqlAuthRadio.UseVisualStyleBackColor = True
        '
        'lblSQLServerName
        '
        Me.SqlServerNameLabel.AutoSize = True
        Me.SqlServerNameLabel.Location = New System.Drawing.Point(25, 177)
        Me.SqlServerNameLabel.Name = "lblSQLServerName"
        Me.SqlServerNameLabel.Size = New System.Drawing.Size(65, 13)
        Me.SqlServerNameLabel.TabIndex = 7
        Me.SqlServerNameLabel.Text = "SQL Server:"
        '
        'txtSQLServerName
        '
        Me.SqlServerNameBox.Location = New System.Drawing.Point(118, 177)
        Me.SqlServerNameBox.Name = "txtSQLServerName"
        Me.SqlServerNameBox.ReadOnly = True
        Me.SqlServerNameBox.Size = New System.Drawing.Size(273, 20)
        Me.SqlServerNameBox.TabIndex = 8
        Me.SqlServerNameBox.TabStop = False
        '
        'lblAuthenticationMode
        '
        Me.AuthenticationModeLabel.AutoSize = True
        Me.AuthenticationModeLabel.Location = New System.Drawing.Point(25, 239)
        Me.AuthenticationModeLabel.Name = "lblAuthenticationMode"
        Me.AuthenticationModeLabel.Size = New System.Drawing.Size(107, 13)
        Me.AuthenticationModeLabel.TabIndex = 9
        Me.AuthenticationModeLabel.Text = "Authentication mode:"
        '
        'lbldbName
        '
        Me.DbNameLabel.AutoSize = True
        Me.DbNameLabel.Location = New System.Drawing.Point(25, 211)
        Me.DbNameLabel.Name = "lbldbName"
        Me.DbNameLabel.Size = New System.Drawing.Size(87, 13)
        Me.DbNameLabel.TabIndex = 23
        Me.DbNameLabel.Text = "Database Name:"
        '
        'txtdbname
        '
        Me.DbNameBox.Location = New System.Drawing.Point(118, 208)
        Me.DbNameBox.Name = "txtdbname"
        Me.DbNameBox.ReadOnly = True
        Me.DbNameBox.Size = New System.Drawing.Size(273, 20)
        Me.DbNameBox.TabIndex = 24
        '
        'PRRunAs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(431, 376)
        Me.Controls.Add(Me.DbNameBox)
        Me.Controls.Add(Me.DbNameLabel)
        Me.Controls.Add(Me.AuthenticationModeLabel)
        Me.Controls.Add(Me.SqlServerNameBox)
        Me.Controls.Add(Me.SqlServerNameLabel)
        Me.Controls.Add(Me.SqlUserNameBox)
        Me.Controls.Add(Me.SqlPasswordBox)
        Me.Controls.Add(Me.SqlAuthRadio)
        Me.Controls.Add(Me.SqlPasswordLabel)
        Me.Controls.Add(Me.SqlAuthHintLabel)
        Me.Controls.Add(Me.SqlUserNameLabel)
        Me.Controls.Add(Me.SharePointCredentialLabel)
        Me.Controls.Add(Me.SharePointCredentialGroup)
        Me.Controls.Add(Me.WindowsAuthRadio)
        Me.Controls.Add(Me.SqlCredentialLabel)
        Me.Controls.Add(Me.SqlCredentialGroup)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.TaskNameLabel)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.SpPasswordBox)
        Me.Controls.Add(Me.SpUserNameBox)
        Me.Controls.Add(Me.SpPasswordLabel)
        Me.Controls.Add(Me.SpUserNameLabel)
        Me.Controls.Add(Me.BannerLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PRRunAs"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Run Now"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BannerLabel As System.Windows.Forms.Label
    Friend WithEvents SpUserNameLabel As System.Windows.Forms.Label
    Friend WithEvents SpPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents SpUserNameBox As System.Windows.Forms.TextBox
    Friend WithEvents SpPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents TaskNameLabel As System.Windows.Forms.Label
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents SqlCredentialGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SqlCredentialLabel As System.Windows.Forms.Label
    Friend WithEvents SqlUserNameBox As System.Windows.Forms.TextBox
    Friend WithEvents SqlPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents WindowsAuthRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SqlUserNameLabel As System.Windows.Forms.Label
    Friend WithEvents SqlPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents SharePointCredentialGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SharePointCredentialLabel As System.Windows.Forms.Label
    Friend WithEvents SqlAuthHintLabel As System.Windows.Forms.Label
    Friend WithEvents SqlAuthRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SqlServerNameLabel As System.Windows.Forms.Label
    Friend WithEvents SqlServerNameBox As System.Windows.Forms.TextBox
    Friend WithEvents AuthenticationModeLabel As System.Windows.Forms.Label
    Friend WithEvents DbNameLabel As System.Windows.Forms.Label
    Friend WithEvents DbNameBox As System.Windows.Forms.TextBox
End Class
