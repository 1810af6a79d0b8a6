<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HelpAbout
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HelpAbout))
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox
        Me.CopyRightLabel = New System.Windows.Forms.Label
        Me.InfoLabel = New System.Windows.Forms.Label
        Me.VersionLabel = New System.Windows.Forms.Label
        Me.ApplicationLabel = New System.Windows.Forms.Label
        Me.LicenceToLabel = New System.Windows.Forms.Label
        Me.InfoGroupBox = New System.Windows.Forms.GroupBox
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.InfoGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.LogoPictureBox.Image = CType(resources.GetObject("PbLogo.Image"), System.Drawing.Image)
        Me.LogoPictureBox.Location = New System.Drawing.Point(36, 117)
        Me.LogoPictureBox.Name = "PbLogo"
        Me.LogoPictureBox.Size = New System.Drawing.Size(73, 65)
        Me.LogoPictureBox.TabIndex = 5
        Me.LogoPictureBox.TabStop = False
        '
        'CopyRightLabel
        '
        Me.CopyRightLabel.BackColor = System.Drawing.Color.Transparent
        Me.CopyRightLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CopyRightLabel.Location = New System.Drawing.Point(8, 268)
        Me.CopyRightLabel.Name = "LblCopyRight"
        Me.CopyRightLabel.Size = New System.Drawing.Size(446, 28)
        Me.CopyRightLabel.TabIndex = 4
        Me.CopyRightLabel.Text = "Copyright © 2012-2015  Northwind Labs Inc. All rights reserved." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Email:  support@northwind.example  Web: www.northwind.example"
        '
        'InfoLabel
        '
        Me.InfoLabel.BackColor = System.Drawing.Color.Transparent
        Me.InfoLabel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InfoLabel.Location = New System.Drawing.Point(10, 233)
        Me.InfoLabel.Name = "lblinfo"
        Me.InfoLabel.Size = New System.Drawing.Size(442, 14)
        Me.InfoLabel.TabIndex = 3
        Me.InfoLabel.Text = "Loading..."
        '
        'VersionLabel
        '
        Me.VersionLabel.AutoSize = True
        Me.VersionLabel.BackColor = System.Drawing.Color.Transparent
        Me.VersionLabel.Font = New System.Drawing.Font("Arial", 12.75!, System.Drawing.FontStyle.Bold)
        Me.VersionLabel.Location = New System.Drawing.Point(112, 149)
        Me.VersionLabel.Name = "Lblversion"
        Me.VersionLabel.Size = New System.Drawing.Size(102, 19)
        Me.VersionLabel.TabIndex = 2
        Me.VersionLabel.Text = "Version: 1.2"
        '
        'ApplicationLabel
        '
        Me.ApplicationLabel.AutoSize = True
        Me.ApplicationLabel.BackColor = System.Drawing.Color.Transparent
        Me.ApplicationLabel.Font = New System.Drawing.Font("Arial", 12.75!, System.Drawing.FontStyle.Bold)
        Me.ApplicationLabel.Location = New System.Drawing.Point(112, 129)
        Me.ApplicationLabel.Name = "LblApplication"
        Me.ApplicationLabel.Size = New System.Drawing.Size(216, 19)
        Me.ApplicationLabel.TabIndex = 1
        Me.ApplicationLabel.Text = "SharePoint Farm Reporter"
        '
        'LicenceToLabel
        '
        Me.LicenceToLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LicenceToLabel.Location = New System.Drawing.Point(6, 9)
        Me.LicenceToLabel.Name = "lblLicenceTo"
        Me.LicenceToLabel.Size = New System.Drawing.Size(454, 75)
        Me.LicenceToLabel.TabIndex = 0
        '
        'InfoGroupBox
        '
        Me.InfoGroupBox.BackColor = System.Drawing.Color.Transparent
        Me.InfoGroupBox.Controls.Add(Me.LicenceToLabel)
        Me.InfoGroupBox.Controls.Add(Me.ApplicationLabel)
        Me.InfoGroupBox.Controls.Add(Me.VersionLabel)
        Me.InfoGroupBox.Controls.Add(Me.InfoLabel)
        Me.InfoGroupBox.Controls.Add(Me.CopyRightLabel)
        Me.InfoGroupBox.Controls.Add(Me.LogoPictureBox)
        Me.InfoGroupBox.Location = New System.Drawing.Point(5, 0)
        Me.InfoGroupBox.Name = "GroupBox1"
        Me.InfoGroupBox.Size = New System.Drawing.Size(463, 307)
        Me.InfoGroupBox.TabIndex = 2
        Me.InfoGroupBox.TabStop = False
        '
        'SplashScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(474, 314)
        Me.ControlBox = False
        Me.Controls.Add(Me.InfoGroupBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SplashScreen"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.InfoGroupBox.ResumeLayout(False)
        Me.InfoGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LogoPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents CopyRightLabel As System.Windows.Forms.Label
    Public WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents VersionLabel As System.Windows.Forms.Label
    Friend WithEvents ApplicationLabel As System.Windows.Forms.Label
    Friend WithEvents LicenceToLabel As System.Windows.Forms.Label
    Friend WithEvents InfoGroupBox As System.Windows.Forms.GroupBox
End Class
