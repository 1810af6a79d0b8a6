<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportSelectionPage
    Inherits WizardTypes.ReportPageBase

    'Component overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportSelectionPage))
        Me.PageIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.HeaderPanel = New System.Windows.Forms.Panel
        Me.HeaderDescriptionLabel = New System.Windows.Forms.Label
        Me.HeaderTitleLabel = New System.Windows.Forms.Label
        Me.HeaderIcon = New System.Windows.Forms.PictureBox
        Me.HeaderPicture = New System.Windows.Forms.PictureBox
        Me.MainPanel = New System.Windows.Forms.Panel
        Me.MenuPanel = New System.Windows.Forms.Panel
        Me.TreePanel = New System.Windows.Forms.Panel
        Me.ReportTree = New System.Windows.Forms.TreeView
        Me.PropertiesPanel = New System.Windows.Forms.Panel
        Me.FieldsPanel = New System.Windows.Forms.Panel
        Me.FieldsTree = New System.Windows.Forms.TreeView
        Me.FieldsLabel = New System.Windows.Forms.Label
        Me.SeparatorPanel = New System.Windows.Forms.Panel
        Me.DescriptionPanel = New System.Windows.Forms.Panel
        Me.DescriptionBox = New System.Windows.Forms.TextBox
        Me.DescriptionLabel = New System.Windows.Forms.Label
        Me.SeparatorGroup = New System.Windows.Forms.GroupBox
        Me.HeaderPanel.SuspendLayout()
        CType(Me.HeaderIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HeaderPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainPanel.SuspendLayout()
        Me.MenuPanel.SuspendLayout()
        Me.TreePanel.SuspendLayout()
        Me.PropertiesPanel.SuspendLayout()
        Me.FieldsPanel.SuspendLayout()
        Me.DescriptionPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList
        '
        Me.PageIcons.ImageStream = CType(resources.GetObject("ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.PageIcons.TransparentColor = System.Drawing.Color.Magenta
        Me.PageIcons.Images.SetKeyName(0, "web_server.ico")
        Me.PageIcons.Images.SetKeyName(1, "")
        Me.PageIcons.Images.SetKeyName(2, "wi0064-48.ico")
        Me.PageIcons.Images.SetKeyName(3, "url.ico")
        Me.PageIcons.Images.SetKeyName(4, "files.ico")
        Me.PageIcons.Images.SetKeyName(5, "")
        Me.PageIcons.Images.SetKeyName(6, "Tabelle.ico")
        Me.PageIcons.Images.SetKeyName(7, "")
        Me.PageIcons.Images.SetKeyName(8, "0100.ico")
        Me.PageIcons.Images.SetKeyName(9, "setting2.png")
        Me.PageIcons.Images.SetKeyName(10, "Security.png")
        Me.PageIcons.Images.SetKeyName(11, "Audit.png")
        Me.PageIcons.Images.SetKeyName(12, "usage.png")
        Me.PageIcons.Images.SetKeyName(13, "administration.png")
        Me.PageIcons.Images.SetKeyName(14, "monitoring.png")
        Me.PageIcons.Images.SetKeyName(15, "policy.png")
        Me.PageIcons.Images.SetKeyName(16, "inventory.png")
        '
        'TopPanel
        '
        Me.HeaderPanel.Controls.Add(Me.HeaderDescriptionLabel)
        Me.HeaderPanel.Controls.Add(Me.HeaderTitleLabel)
        Me.HeaderPanel.Controls.Add(Me.HeaderIcon)
        Me.HeaderPanel.Controls.Add(Me.HeaderPicture)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "TopPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(637, 47)
        Me.HeaderPanel.TabIndex = 1
        '
        'lblHeaderDescription
        '
        Me.HeaderDescriptionLabel.AutoSize = True
        Me.HeaderDescriptionLabel.BackColor = System.Drawing.Color.White
        Me.HeaderDescriptionLabel.Location = New System.Drawing.Point(74, 26)
        Me.HeaderDescriptionLabel.Name = "lblHeaderDescription"
        Me.HeaderDescriptionLabel.Size = New System.Drawing.Size(409, 13)
        Me.HeaderDescriptionLabel.TabIndex = 5
        Me.HeaderDescriptionLabel.Text = "Select a report to be used as template to create custom report. Click Next to pro" & _
            "ceed."
        '
        'lblHeader
        '
        Me.HeaderTitleLabel.AutoSize = True
        Me.HeaderTitleLabel.BackColor = System.Drawing.Color.WhiteSmoke
        Me.HeaderTitleLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderTitleLabel.Location = New System.Drawing.Point(42, 8)
        Me.HeaderTitleLabel.Name = "lblHeader"
        Me.HeaderTitleLabel.Size = New System.Drawing.Size(84, 13)
        Me.HeaderTitleLabel.TabIndex = 4
        Me.HeaderTitleLabel.Text = "Select Report"
        '
        'picHeaderIcon
        '
        Me.HeaderIcon.Image = CType(resources.GetObject("picHeaderIcon.Image"), System.Drawing.Image)
        Me.HeaderIcon.Location = New System.Drawing.Point(8, 10)
        Me.HeaderIcon.Name = "picHeaderIcon"
        Me.HeaderIcon.Size = New System.Drawing.Size(28, 31)
        Me.HeaderIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.HeaderIcon.TabIndex = 3
        Me.HeaderIcon.TabStop = False
        '
        'PicHeader
        '
        Me.HeaderPicture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderPicture.Image = CType(resources.GetObject("PicHeader.Image"), System.Drawing.Image)
        Me.HeaderPicture.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPicture.Name = "PicHeader"
        Me.HeaderPicture.Size = New System.Drawing.Size(637, 47)
        Me.HeaderPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.HeaderPicture.TabIndex = 1
        Me.HeaderPicture.TabStop = False
        '
        'MainPanel
        '
        Me.MainPanel.Controls.Add(Me.MenuPanel)
        Me.MainPanel.Location = New System.Drawing.Point(0, 52)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Size = New System.Drawing.Size(637, 314)
        Me.MainPanel.TabIndex = 3
        '
        'pnlReportMenu
        '
        Me.MenuPanel.Controls.Add(Me.TreePanel)
        Me.MenuPanel.Controls.Add(Me.PropertiesPanel)
        Me.MenuPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MenuPanel.Location = New System.Drawing.Point(0, 0)
        Me.MenuPanel.Name = "pnlReportMenu"
        Me.MenuPanel.Size = New System.Drawing.Size(637, 314)
        Me.MenuPanel.TabIndex = 5
        '
        'PanelTv
        '
        Me.TreePanel.BackColor = System.Drawing.SystemColors.Window
        Me.TreePanel.Controls.Add(Me.ReportTree)
        Me.TreePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreePanel.Location = New System.Drawing.Point(0, 0)
        Me.TreePanel.Name = "PanelTv"
        Me.TreePanel.Padding = New System.Windows.Forms.Padding(1)
        Me.TreePanel.Size = New System.Drawing.Size(379, 314)
        Me.TreePanel.TabIndex = 0
        '
        'tvwReports
        '
        Me.ReportTree.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ReportTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReportTree.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportTree.FullRowSelect = True
        Me.ReportTree.HideSelection = False
        Me.ReportTree.ImageIndex = 16
        Me.ReportTree.ImageList = Me.PageIcons
        Me.ReportTree.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.ReportTree.Indent = 19
        Me.ReportTree.ItemHeight = 18
        Me.ReportTree.Location = New System.Drawing.Point(1, 1)
        Me.ReportTree.Name = "tvwReports"
        Me.ReportTree.SelectedImageIndex = 0
        Me.ReportTree.Size = New System.Drawing.Size(377, 312)
        Me.ReportTree.TabIndex = 1
        '
        'PanelProperties
        '
        Me.PropertiesPanel.BackColor = System.Drawing.SystemColors.Window
        Me.PropertiesPanel.Controls.Add(Me.FieldsPanel)
        Me.PropertiesPanel.Controls.Add(Me.SeparatorPanel)
        Me.PropertiesPanel.Controls.Add(Me.DescriptionPanel)
        Me.PropertiesPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.PropertiesPanel.Location = New System.Drawing.Point(379, 0)
        Me.PropertiesPanel.Name = "PanelProperties"
        Me.PropertiesPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.PropertiesPanel.Size = New System.Drawing.Size(258, 314)
        Me.PropertiesPanel.TabIndex = 2
        '
        'PanelFields
        '
        Me.FieldsPanel.BackColor = System.Drawing.SystemColors.Control
        Me.FieldsPanel.Controls.Add(Me.FieldsTree)
        Me.FieldsPanel.Controls.Add(Me.FieldsLabel)
        Me.FieldsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FieldsPanel.Location = New System.Drawing.Point(1, 92)
        Me.FieldsPanel.Name = "PanelFields"
        Me.FieldsPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.FieldsPanel.Size = New System.Drawing.Size(256, 221)
        Me.FieldsPanel.TabIndex = 7
        '
        'TvFields
        '
        Me.FieldsTree.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FieldsTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FieldsTree.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FieldsTree.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FieldsTree.FullRowSelect = True
        Me.FieldsTree.Indent = 19
        Me.FieldsTree.ItemHeight = 16
        Me.FieldsTree.Location = New System.Drawing.Point(1, 16)
        Me.FieldsTree.Name = "TvFields"
        Me.FieldsTree.ShowLines = False
        Me.FieldsTree.ShowPlusMinus = False
        Me.FieldsTree.ShowRootLines = False
        Me.FieldsTree.Size = New System.Drawing.Size(254, 204)
        Me.FieldsTree.TabIndex = 3
        Me.FieldsTree.TabStop = False
        '
        'lblField
        '
        Me.FieldsLabel.BackColor = System.Drawing.SystemColors.Control
        Me.FieldsLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.FieldsLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FieldsLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FieldsLabel.Image = CType(resources.GetObject("lblField.Image"), System.Drawing.Image)
        Me.FieldsLabel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.FieldsLabel.Location = New System.Drawing.Point(1, 1)
        Me.FieldsLabel.Name = "lblField"
        Me.FieldsLabel.Size = New System.Drawing.Size(254, 15)
        Me.FieldsLabel.TabIndex = 0
        Me.FieldsLabel.Text = "Fields: "
        '
        'PanelSeperater
        '
        Me.SeparatorPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.SeparatorPanel.Location = New System.Drawing.Point(1, 86)
        Me.SeparatorPanel.Name = "PanelSeperater"
        Me.SeparatorPanel.Size = New System.Drawing.Size(256, 6)
        Me.SeparatorPanel.TabIndex = 10
        '
        'PanelDescription
        '
        Me.DescriptionPanel.BackColor = System.Drawing.SystemColors.Control
        Me.DescriptionPanel.Controls.Add(Me.DescriptionBox)
        Me.DescriptionPanel.Controls.Add(Me.DescriptionLabel)
        Me.DescriptionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionPanel.Location = New System.Drawing.Point(1, 1)
        Me.DescriptionPanel.Name = "PanelDescription"
        Me.DescriptionPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.DescriptionPanel.Size = New System.Drawing.Size(256, 85)
        Me.DescriptionPanel.TabIndex = 6
        '
        'txtDescription
        '
        Me.DescriptionBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DescriptionBox.Location = New System.Drawing.Point(1, 19)
        Me.DescriptionBox.Multiline = True
        Me.DescriptionBox.Name = "txtDescription"
        Me.DescriptionBox.ReadOnly = True
        Me.DescriptionBox.Size = New System.Drawing.Size(253, 66)
        Me.DescriptionBox.TabIndex = 2
        '
        'lblReportDesc
        '
        Me.DescriptionLabel.BackColor = System.Drawing.SystemColors.Control
        Me.DescriptionLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DescriptionLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.DescriptionLabel.Image = CType(resources.GetObject("lblReportDesc.Image"), System.Drawing.Image)
        Me.DescriptionLabel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.DescriptionLabel.Location = New System.Drawing.Point(1, 1)
        Me.DescriptionLabel.Name = "lblReportDesc"
        Me.DescriptionLabel.Size = New System.Drawing.Size(254, 15)
        Me.DescriptionLabel.TabIndex = 1
        Me.DescriptionLabel.Text = "Description: "
        '
        'grpSep
        '
        Me.SeparatorGroup.Location = New System.Drawing.Point(0, 43)
        Me.SeparatorGroup.Name = "grpSep"
        Me.SeparatorGroup.Size = New System.Drawing.Size(640, 8)
        Me.SeparatorGroup.TabIndex = 3
        Me.SeparatorGroup.TabStop = False
        '
        'CRReportSelectionPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.MainPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.SeparatorGroup)
        Me.Name = "CRReportSelectionPage"
        Me.Size = New System.Drawing.Size(637, 369)
        Me.HeaderPanel.ResumeLayout(False)
        Me.HeaderPanel.PerformLayout()
        CType(Me.HeaderIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HeaderPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainPanel.ResumeLayout(False)
        Me.MenuPanel.ResumeLayout(False)
        Me.TreePanel.ResumeLayout(False)
        Me.PropertiesPanel.ResumeLayout(False)
        Me.FieldsPanel.ResumeLayout(False)
        Me.DescriptionPanel.ResumeLayout(False)
        Me.DescriptionPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PageIcons As System.Windows.Forms.ImageList
    Friend WithEvents HeaderPanel As System.Windows.Forms.Panel
    Friend WithEvents HeaderPicture As System.Windows.Forms.PictureBox
    Friend WithEvents HeaderIcon As System.Windows.Forms.PictureBox
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Friend WithEvents HeaderDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderTitleLabel As System.Windows.Forms.Label
    Friend WithEvents SeparatorGroup As System.Windows.Forms.GroupBox
    Friend WithEvents MenuPanel As System.Windows.Forms.Panel
    Friend WithEvents TreePanel As System.Windows.Forms.Panel
    Friend WithEvents ReportTree As System.Windows.Forms.TreeView
    Friend WithEvents PropertiesPanel As System.Windows.Forms.Panel
    Friend WithEvents FieldsPanel As System.Windows.Forms.Panel
    Friend WithEvents FieldsTree As System.Windows.Forms.TreeView
    Friend WithEvents FieldsLabel As System.Windows.Forms.Label
    Friend WithEvents SeparatorPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionBox As System.Windows.Forms.TextBox

End Class
