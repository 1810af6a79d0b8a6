<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportSelectionPage3
    Inherits WizardTypes.ReportPageBase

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportSelectionPage3))
        Me.ReportTree = New System.Windows.Forms.TreeView()
        Me.TreePanel = New System.Windows.Forms.Panel()
        Me.MenuPanel = New System.Windows.Forms.Panel()
        Me.PropertiesPanel = New System.Windows.Forms.Panel()
        Me.FieldsPanel = New System.Windows.Forms.Panel()
        Me.FieldsTree = New System.Windows.Forms.TreeView()
        Me.FieldsLabel = New System.Windows.Forms.Label()
        Me.SeparatorPanel = New System.Windows.Forms.Panel()
        Me.DescriptionPanel = New System.Windows.Forms.Panel()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.ReportDescLabel = New System.Windows.Forms.Label()
        Me.ReportIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.TreePanel.SuspendLayout()
        Me.MenuPanel.SuspendLayout()
        Me.PropertiesPanel.SuspendLayout()
        Me.FieldsPanel.SuspendLayout()
        Me.DescriptionPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tvw_Reports
        '
        Me.ReportTree.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ReportTree.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ReportTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReportTree.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportTree.FullRowSelect = True
        Me.ReportTree.HideSelection = False
        Me.ReportTree.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.ReportTree.Indent = 19
        Me.ReportTree.ItemHeight = 18
        Me.ReportTree.Location = New System.Drawing.Point(1, 1)
        Me.ReportTree.Name = "Tvw_Reports"
        Me.ReportTree.ShowRootLines = False
        Me.ReportTree.Size = New System.Drawing.Size(237, 293)
        Me.ReportTree.TabIndex = 0
        '
        'PanelTv
        '
        Me.TreePanel.BackColor = System.Drawing.SystemColors.Window
        Me.TreePanel.Controls.Add(Me.ReportTree)
        Me.TreePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreePanel.Location = New System.Drawing.Point(0, 0)
        Me.TreePanel.Name = "PanelTv"
        Me.TreePanel.Padding = New System.Windows.Forms.Padding(1)
        Me.TreePanel.Size = New System.Drawing.Size(239, 295)
        Me.TreePanel.TabIndex = 0
        '
        'pnlReportMenu
        '
        Me.MenuPanel.Controls.Add(Me.TreePanel)
        Me.MenuPanel.Controls.Add(Me.PropertiesPanel)
        Me.MenuPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MenuPanel.Location = New System.Drawing.Point(0, 0)
        Me.MenuPanel.Name = "pnlReportMenu"
        Me.MenuPanel.Size = New System.Drawing.Size(497, 295)
        Me.MenuPanel.TabIndex = 4
        '
        'PanelProperties
        '
        Me.PropertiesPanel.BackColor = System.Drawing.SystemColors.Window
        Me.PropertiesPanel.Controls.Add(Me.FieldsPanel)
        Me.PropertiesPanel.Controls.Add(Me.SeparatorPanel)
        Me.PropertiesPanel.Controls.Add(Me.DescriptionPanel)
        Me.PropertiesPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.PropertiesPanel.Location = New System.Drawing.Point(239, 0)
        Me.PropertiesPanel.Name = "PanelProperties"
        Me.PropertiesPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.PropertiesPanel.Size = New System.Drawing.Size(258, 295)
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
        Me.FieldsPanel.Size = New System.Drawing.Size(256, 202)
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
        Me.FieldsTree.Size = New System.Drawing.Size(254, 185)
        Me.FieldsTree.TabIndex = 1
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
        Me.DescriptionPanel.Controls.Add(Me.DescriptionLabel)
        Me.DescriptionPanel.Controls.Add(Me.ReportDescLabel)
        Me.DescriptionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionPanel.Location = New System.Drawing.Point(1, 1)
        Me.DescriptionPanel.Name = "PanelDescription"
        Me.DescriptionPanel.Padding = New System.Windows.Forms.Padding(1)
        Me.DescriptionPanel.Size = New System.Drawing.Size(256, 85)
        Me.DescriptionPanel.TabIndex = 6
        '
        'lblDescription
        '
        Me.DescriptionLabel.BackColor = System.Drawing.SystemColors.Window
        Me.DescriptionLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DescriptionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DescriptionLabel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.DescriptionLabel.Location = New System.Drawing.Point(1, 16)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(254, 68)
        Me.DescriptionLabel.TabIndex = 0
        '
        'lblReportDesc
        '
        Me.ReportDescLabel.BackColor = System.Drawing.SystemColors.Control
        Me.ReportDescLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ReportDescLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportDescLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ReportDescLabel.Image = CType(resources.GetObject("lblReportDesc.Image"), System.Drawing.Image)
        Me.ReportDescLabel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ReportDescLabel.Location = New System.Drawing.Point(1, 1)
        Me.ReportDescLabel.Name = "lblReportDesc"
        Me.ReportDescLabel.Size = New System.Drawing.Size(254, 15)
        Me.ReportDescLabel.TabIndex = 1
        Me.ReportDescLabel.Text = "Description: "
        '
        'ImageList1
        '
        Me.ReportIcons.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ReportIcons.TransparentColor = System.Drawing.Color.Magenta
        Me.ReportIcons.Images.SetKeyName(0, "web_server.ico")
        Me.ReportIcons.Images.SetKeyName(1, "")
        Me.ReportIcons.Images.SetKeyName(2, "wi0064-48.ico")
        Me.ReportIcons.Images.SetKeyName(3, "url.ico")
        Me.ReportIcons.Images.SetKeyName(4, "files.ico")
        Me.ReportIcons.Images.SetKeyName(5, "")
        Me.ReportIcons.Images.SetKeyName(6, "Tabelle.ico")
        Me.ReportIcons.Images.SetKeyName(7, "")
        Me.ReportIcons.Images.SetKeyName(8, "0100.ico")
        Me.ReportIcons.Images.SetKeyName(9, "setting2.png")
        Me.ReportIcons.Images.SetKeyName(10, "Security.png")
        Me.ReportIcons.Images.SetKeyName(11, "Audit.png")
        Me.ReportIcons.Images.SetKeyName(12, "usage.png")
        Me.ReportIcons.Images.SetKeyName(13, "administration.png")
        Me.ReportIcons.Images.SetKeyName(14, "monitoring.png")
        Me.ReportIcons.Images.SetKeyName(15, "policy.png")
        Me.ReportIcons.Images.SetKeyName(16, "da.jpg")
        '
        'ReportSelectionPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.MenuPanel)
        Me.SetPageDescription("Select a report for which you want to collect data.")
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "ReportSelectionPage"
        Me.Size = New System.Drawing.Size(497, 295)
        Me.SetPageTitle("Select a report")
        Me.TreePanel.ResumeLayout(False)
        Me.MenuPanel.ResumeLayout(False)
        Me.PropertiesPanel.ResumeLayout(False)
        Me.FieldsPanel.ResumeLayout(False)
        Me.DescriptionPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReportTree As System.Windows.Forms.TreeView
    Friend WithEvents TreePanel As System.Windows.Forms.Panel
    Friend WithEvents MenuPanel As System.Windows.Forms.Panel
    Friend WithEvents PropertiesPanel As System.Windows.Forms.Panel
    Friend WithEvents FieldsPanel As System.Windows.Forms.Panel
    Friend WithEvents FieldsTree As System.Windows.Forms.TreeView
    Friend WithEvents FieldsLabel As System.Windows.Forms.Label
    Friend WithEvents SeparatorPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents ReportDescLabel As System.Windows.Forms.Label
    Friend WithEvents ReportIcons As System.Windows.Forms.ImageList
End Class
