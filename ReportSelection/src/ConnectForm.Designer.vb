<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectForm
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> _
 Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents TitleOption As System.Windows.Forms.RadioButton
	Public WithEvents OkButton As System.Windows.Forms.Button
	Public Shadows WithEvents CancelButton As System.Windows.Forms.Button
	Friend WithEvents TopPanel As System.Windows.Forms.Panel
	Friend WithEvents HeaderInfoLabel As System.Windows.Forms.Label
	Friend WithEvents NameOption As System.Windows.Forms.RadioButton
	Friend WithEvents HeaderLabel As System.Windows.Forms.Label
	Friend WithEvents TargetTree As System.Windows.Forms.TreeView
	Friend WithEvents SeparatorGroup As System.Windows.Forms.GroupBox
	Friend WithEvents RefreshTimer As System.Windows.Forms.Timer
	Friend WithEvents TargetImages As System.Windows.Forms.ImageList
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
Me.components = New System.ComponentModel.Container
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConnectForm))
Me.TitleOption = New System.Windows.Forms.RadioButton
Me.OkButton = New System.Windows.Forms.Button
Me.CancelButton = New System.Windows.Forms.Button
Me.TopPanel = New System.Windows.Forms.Panel
Me.HeaderInfoLabel = New System.Windows.Forms.Label
Me.NameOption = New System.Windows.Forms.RadioButton
Me.HeaderLabel = New System.Windows.Forms.Label
Me.TargetTree = New System.Windows.Forms.TreeView
Me.TargetImages = New System.Windows.Forms.ImageList(Me.components)
Me.SeparatorGroup = New System.Windows.Forms.GroupBox
Me.RefreshTimer = New System.Windows.Forms.Timer(Me.components)
Me.TopPanel.SuspendLayout()
Me.SeparatorGroup.SuspendLayout()
Me.SuspendLayout()
'
'TitleOption
'
Me.TitleOption.AutoSize = True
Me.TitleOption.BackColor = System.Drawing.Color.WhiteSmoke
Me.TitleOption.Location = New System.Drawing.Point(89, 3)
Me.TitleOption.Name = "optTitle"
Me.TitleOption.Size = New System.Drawing.Size(45, 17)
Me.TitleOption.TabIndex = 1
Me.TitleOption.TabStop = True
Me.TitleOption.Text = "Title"
Me.TitleOption.UseVisualStyleBackColor = False
'
'OkButton
'
Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.OkButton.BackColor = System.Drawing.SystemColors.Control
Me.OkButton.Cursor = System.Windows.Forms.Cursors.Default
Me.OkButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.OkButton.ForeColor = System.Drawing.SystemColors.ControlText
Me.OkButton.Location = New System.Drawing.Point(177, 317)
Me.OkButton.Name = "cmdOk"
Me.OkButton.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.OkButton.Size = New System.Drawing.Size(64, 23)
Me.OkButton.TabIndex = 1
Me.OkButton.Text = "&OK"
Me.OkButton.UseVisualStyleBackColor = False
'
'CancelButton
'
Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.CancelButton.BackColor = System.Drawing.SystemColors.Control
Me.CancelButton.Cursor = System.Windows.Forms.Cursors.Default
Me.CancelButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.CancelButton.ForeColor = System.Drawing.SystemColors.ControlText
Me.CancelButton.Location = New System.Drawing.Point(243, 317)
Me.CancelButton.Name = "cmdCancel"
Me.CancelButton.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.CancelButton.Size = New System.Drawing.Size(64, 23)
Me.CancelButton.TabIndex = 2
Me.CancelButton.Text = "&Cancel"
Me.CancelButton.UseVisualStyleBackColor = False
'
'TopPanel
'
Me.TopPanel.BackColor = System.Drawing.Color.WhiteSmoke
Me.TopPanel.Controls.Add(Me.TitleOption)
Me.TopPanel.Controls.Add(Me.HeaderInfoLabel)
Me.TopPanel.Controls.Add(Me.NameOption)
Me.TopPanel.Controls.Add(Me.HeaderLabel)
Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
Me.TopPanel.Location = New System.Drawing.Point(0, 0)
Me.TopPanel.Name = "PanelTop"
Me.TopPanel.Size = New System.Drawing.Size(310, 36)
Me.TopPanel.TabIndex = 3
'
'HeaderInfoLabel
'
Me.HeaderInfoLabel.AutoSize = True
Me.HeaderInfoLabel.BackColor = System.Drawing.Color.WhiteSmoke
Me.HeaderInfoLabel.Location = New System.Drawing.Point(6, 20)
Me.HeaderInfoLabel.Name = "lblHeaderInfo"
Me.HeaderInfoLabel.Size = New System.Drawing.Size(263, 13)
Me.HeaderInfoLabel.TabIndex = 3
Me.HeaderInfoLabel.Text = "Move the mouse over the tree node to see the tool tip." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
'
'NameOption
'
Me.NameOption.AutoSize = True
Me.NameOption.BackColor = System.Drawing.Color.WhiteSmoke
Me.NameOption.Location = New System.Drawing.Point(135, 3)
Me.NameOption.Name = "optName"
Me.NameOption.Size = New System.Drawing.Size(53, 17)
Me.NameOption.TabIndex = 2
Me.NameOption.TabStop = True
Me.NameOption.Text = "Name"
Me.NameOption.UseVisualStyleBackColor = False
'
'HeaderLabel
'
Me.HeaderLabel.AutoSize = True
Me.HeaderLabel.BackColor = System.Drawing.Color.WhiteSmoke
Me.HeaderLabel.Location = New System.Drawing.Point(6, 3)
Me.HeaderLabel.Name = "lblHeader"
Me.HeaderLabel.Size = New System.Drawing.Size(77, 13)
Me.HeaderLabel.TabIndex = 0
Me.HeaderLabel.Text = "Show Sites by:"
'
'TargetTree
'
Me.TargetTree.HideSelection = False
Me.TargetTree.ImageIndex = 0
Me.TargetTree.ImageList = Me.TargetImages
Me.TargetTree.Indent = 19
Me.TargetTree.ItemHeight = 16
Me.TargetTree.Location = New System.Drawing.Point(4, 10)
Me.TargetTree.Name = "tvwTarget"
Me.TargetTree.SelectedImageIndex = 0
Me.TargetTree.ShowNodeToolTips = True
Me.TargetTree.Size = New System.Drawing.Size(306, 266)
Me.TargetTree.StateImageList = Me.TargetImages
Me.TargetTree.TabIndex = 0
'
'TargetImages
'
Me.TargetImages.ImageStream = CType(resources.GetObject("imgTargettv.ImageStream"), System.Windows.Forms.ImageListStreamer)
Me.TargetImages.TransparentColor = System.Drawing.Color.Transparent
Me.TargetImages.Images.SetKeyName(0, "")
Me.TargetImages.Images.SetKeyName(1, "")
Me.TargetImages.Images.SetKeyName(2, "")
Me.TargetImages.Images.SetKeyName(3, "")
Me.TargetImages.Images.SetKeyName(4, "")
Me.TargetImages.Images.SetKeyName(5, "")
Me.TargetImages.Images.SetKeyName(6, "")
Me.TargetImages.Images.SetKeyName(7, "")
Me.TargetImages.Images.SetKeyName(8, "")
Me.TargetImages.Images.SetKeyName(9, "")
Me.TargetImages.Images.SetKeyName(10, "")
Me.TargetImages.Images.SetKeyName(11, "")
Me.TargetImages.Images.SetKeyName(12, "")
Me.TargetImages.Images.SetKeyName(13, "")
Me.TargetImages.Images.SetKeyName(14, "")
Me.TargetImages.Images.SetKeyName(15, "")
Me.TargetImages.Images.SetKeyName(16, "")
Me.TargetImages.Images.SetKeyName(17, "")
Me.TargetImages.Images.SetKeyName(18, "")
Me.TargetImages.Images.SetKeyName(19, "")
Me.TargetImages.Images.SetKeyName(20, "")
Me.TargetImages.Images.SetKeyName(21, "")
Me.TargetImages.Images.SetKeyName(22, "")
Me.TargetImages.Images.SetKeyName(23, "")
Me.TargetImages.Images.SetKeyName(24, "")
Me.TargetImages.Images.SetKeyName(25, "")
Me.TargetImages.Images.SetKeyName(26, "")
Me.TargetImages.Images.SetKeyName(27, "search.ico")
Me.TargetImages.Images.SetKeyName(28, "Magnifying Glass.ico")
Me.TargetImages.Images.SetKeyName(29, "Translation.bmp")
Me.TargetImages.Images.SetKeyName(30, "Custom.bmp")
Me.TargetImages.Images.SetKeyName(31, "Slide.bmp")
'
'SeparatorGroup
'
Me.SeparatorGroup.Controls.Add(Me.TargetTree)
Me.SeparatorGroup.Location = New System.Drawing.Point(-3, 32)
Me.SeparatorGroup.Name = "grpSeperator"
Me.SeparatorGroup.Size = New System.Drawing.Size(316, 281)
Me.SeparatorGroup.TabIndex = 0
Me.SeparatorGroup.TabStop = False
'
'RefreshTimer
'
Me.RefreshTimer.Enabled = True
Me.RefreshTimer.Interval = 10
'
'ConnectForm
'
Me.AcceptButton = Me.OkButton
Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.ClientSize = New System.Drawing.Size(310, 341)
Me.Controls.Add(Me.OkButton)
Me.Controls.Add(Me.CancelButton)
Me.Controls.Add(Me.TopPanel)
Me.Controls.Add(Me.SeparatorGroup)
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
Me.MaximizeBox = False
Me.MinimizeBox = False
Me.Name = "frmConnect"
Me.ShowIcon = False
Me.ShowInTaskbar = False
Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
Me.TopPanel.ResumeLayout(False)
Me.TopPanel.PerformLayout()
Me.SeparatorGroup.ResumeLayout(False)
Me.ResumeLayout(False)

End Sub
#End Region 
End Class
