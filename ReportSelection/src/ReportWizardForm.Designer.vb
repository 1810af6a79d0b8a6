<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportWizardForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportWizardForm))
        Me.BannerSeperatorGroupBox = New System.Windows.Forms.GroupBox
        Me.BannerDescriptionLabel = New System.Windows.Forms.Label
        Me.Back_Button = New System.Windows.Forms.Button
        Me.NavigatorSeperatorGroupBox = New System.Windows.Forms.GroupBox
        Me.BannerTitleLabel = New System.Windows.Forms.Label
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.FinishButton = New System.Windows.Forms.Button
        Me.WizardContainerPanel = New System.Windows.Forms.Panel
        Me.NavigationPanel = New System.Windows.Forms.Panel
        Me.NextButton = New System.Windows.Forms.Button
        Me.BannerPanel = New System.Windows.Forms.Panel
        Me.NavigationPanel.SuspendLayout()
        Me.BannerPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'BannerSeperatorGroupBox
        '
        Me.BannerSeperatorGroupBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BannerSeperatorGroupBox.Location = New System.Drawing.Point(0, 46)
        Me.BannerSeperatorGroupBox.Name = "BannerSeperatorGroupBox"
        Me.BannerSeperatorGroupBox.Size = New System.Drawing.Size(674, 3)
        Me.BannerSeperatorGroupBox.TabIndex = 2
        Me.BannerSeperatorGroupBox.TabStop = False
        '
        'BannerDescriptionLabel
        '
        Me.BannerDescriptionLabel.BackColor = System.Drawing.Color.Transparent
        Me.BannerDescriptionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BannerDescriptionLabel.Location = New System.Drawing.Point(59, 25)
        Me.BannerDescriptionLabel.Name = "BannerDescriptionLabel"
        Me.BannerDescriptionLabel.Size = New System.Drawing.Size(469, 22)
        Me.BannerDescriptionLabel.TabIndex = 1
        Me.BannerDescriptionLabel.Text = "Select a report for which you want to collect data."
        '
        'Back_Button
        '
        Me.Back_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Back_Button.Enabled = False
        Me.Back_Button.Location = New System.Drawing.Point(354, 9)
        Me.Back_Button.Name = "Back_Button"
        Me.Back_Button.Size = New System.Drawing.Size(75, 23)
        Me.Back_Button.TabIndex = 1
        Me.Back_Button.Text = "< &Back"
        Me.Back_Button.UseVisualStyleBackColor = True
        '
        'NavigatorSeperatorGroupBox
        '
        Me.NavigatorSeperatorGroupBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.NavigatorSeperatorGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.NavigatorSeperatorGroupBox.Name = "NavigatorSeperatorGroupBox"
        Me.NavigatorSeperatorGroupBox.Size = New System.Drawing.Size(674, 3)
        Me.NavigatorSeperatorGroupBox.TabIndex = 0
        Me.NavigatorSeperatorGroupBox.TabStop = False
        '
        'BannerTitleLabel
        '
        Me.BannerTitleLabel.AutoSize = True
        Me.BannerTitleLabel.BackColor = System.Drawing.Color.Transparent
        Me.BannerTitleLabel.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BannerTitleLabel.Location = New System.Drawing.Point(59, 6)
        Me.BannerTitleLabel.Name = "BannerTitleLabel"
        Me.BannerTitleLabel.Size = New System.Drawing.Size(109, 17)
        Me.BannerTitleLabel.TabIndex = 0
        Me.BannerTitleLabel.Text = "Select a report"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(587, 9)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.TabIndex = 4
        Me.Cancel_Button.Text = "&Cancel"
        Me.Cancel_Button.UseVisualStyleBackColor = True
        '
        'FinishButton
        '
        Me.FinishButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FinishButton.Enabled = False
        Me.FinishButton.Location = New System.Drawing.Point(508, 9)
        Me.FinishButton.Name = "Finish_Button"
        Me.FinishButton.Size = New System.Drawing.Size(75, 23)
        Me.FinishButton.TabIndex = 3
        Me.FinishButton.Text = "&Finish"
        Me.FinishButton.UseVisualStyleBackColor = True
        '
        'WizardContainerPanel
        '
        Me.WizardContainerPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WizardContainerPanel.Location = New System.Drawing.Point(0, 49)
        Me.WizardContainerPanel.Name = "WizardContainerPanel"
        Me.WizardContainerPanel.Size = New System.Drawing.Size(674, 373)
        Me.WizardContainerPanel.TabIndex = 2
        '
        'NavigationPanel
        '
        Me.NavigationPanel.Controls.Add(Me.Cancel_Button)
        Me.NavigationPanel.Controls.Add(Me.FinishButton)
        Me.NavigationPanel.Controls.Add(Me.NextButton)
        Me.NavigationPanel.Controls.Add(Me.Back_Button)
        Me.NavigationPanel.Controls.Add(Me.NavigatorSeperatorGroupBox)
        Me.NavigationPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.NavigationPanel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NavigationPanel.Location = New System.Drawing.Point(0, 422)
        Me.NavigationPanel.Name = "NavigationPanel"
        Me.NavigationPanel.Size = New System.Drawing.Size(674, 40)
        Me.NavigationPanel.TabIndex = 1
        '
        'NextButton
        '
        Me.NextButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NextButton.Location = New System.Drawing.Point(429, 9)
        Me.NextButton.Name = "Next_Button"
        Me.NextButton.Size = New System.Drawing.Size(75, 23)
        Me.NextButton.TabIndex = 2
        Me.NextButton.Text = "&Next >"
        Me.NextButton.UseVisualStyleBackColor = True
        '
        'BannerPanel
        '
        Me.BannerPanel.BackColor = System.Drawing.SystemColors.Window
        Me.BannerPanel.BackgroundImage = CType(resources.GetObject("BannerPanel.BackgroundImage"), System.Drawing.Image)
        Me.BannerPanel.Controls.Add(Me.BannerSeperatorGroupBox)
        Me.BannerPanel.Controls.Add(Me.BannerDescriptionLabel)
        Me.BannerPanel.Controls.Add(Me.BannerTitleLabel)
        Me.BannerPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.BannerPanel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BannerPanel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.BannerPanel.Location = New System.Drawing.Point(0, 0)
        Me.BannerPanel.Name = "BannerPanel"
        Me.BannerPanel.Size = New System.Drawing.Size(674, 49)
        Me.BannerPanel.TabIndex = 0
        '
        'ReportWizardForm
        '
        Me.AcceptButton = Me.FinishButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(674, 462)
        Me.Controls.Add(Me.WizardContainerPanel)
        Me.Controls.Add(Me.NavigationPanel)
        Me.Controls.Add(Me.BannerPanel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "QuickReportsWizard"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Quick Reports Wizard"
        Me.NavigationPanel.ResumeLayout(False)
        Me.BannerPanel.ResumeLayout(False)
        Me.BannerPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents BannerSeperatorGroupBox As System.Windows.Forms.GroupBox
    Private WithEvents BannerDescriptionLabel As System.Windows.Forms.Label
    Private WithEvents Back_Button As System.Windows.Forms.Button
    Private WithEvents NavigatorSeperatorGroupBox As System.Windows.Forms.GroupBox
    Private WithEvents BannerTitleLabel As System.Windows.Forms.Label
    Private WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents WizardContainerPanel As System.Windows.Forms.Panel
    Private WithEvents NavigationPanel As System.Windows.Forms.Panel
    Public WithEvents FinishButton As System.Windows.Forms.Button
    Public WithEvents NextButton As System.Windows.Forms.Button
    Private WithEvents BannerPanel As System.Windows.Forms.Panel
End Class
