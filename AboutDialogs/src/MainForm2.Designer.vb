<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm2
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm2))
        Me.FeaturesToolbar = New System.Windows.Forms.ToolStrip
        Me.QuickReportsButton = New System.Windows.Forms.ToolStripButton
        Me.PowerReportsButton = New System.Windows.Forms.ToolStripDropDownButton
        Me.TaskManagerToolButton = New System.Windows.Forms.ToolStripMenuItem
        Me.ShowActionsPaneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CustomReportsButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.FilterButton = New System.Windows.Forms.ToolStripButton
        Me.CustomizeButton = New System.Windows.Forms.ToolStripButton
        Me.FindButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.RefreshButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.PublishButton = New System.Windows.Forms.ToolStripButton
        Me.ExportButton = New System.Windows.Forms.ToolStripButton
        Me.EmailButton = New System.Windows.Forms.ToolStripButton
        Me.ImgDesc = New System.Windows.Forms.PictureBox
        Me.ImgAsc = New System.Windows.Forms.PictureBox
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.PrintMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.QuickReportsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuBar = New System.Windows.Forms.MainMenu(Me.components)
        Me.FileMenuItem = New System.Windows.Forms.MenuItem
        Me.RefreshMenuItem = New System.Windows.Forms.MenuItem
        Me.PublishMenuItem = New System.Windows.Forms.MenuItem
        Me.ExportMenuItem = New System.Windows.Forms.MenuItem
        Me.EmailMenuItem = New System.Windows.Forms.MenuItem
        Me.FindMenuItem = New System.Windows.Forms.MenuItem
        Me.FileSeparatorOne = New System.Windows.Forms.MenuItem
        Me.FileSeparatorTwo = New System.Windows.Forms.MenuItem
        Me.ExitMenuItem = New System.Windows.Forms.MenuItem
        Me.ToolsMenuItem = New System.Windows.Forms.MenuItem
        Me.QuickReportsMenuItem = New System.Windows.Forms.MenuItem
        Me.PowerReportsMenuItem = New System.Windows.Forms.MenuItem
        Me.TaskManagerMenuItem = New System.Windows.Forms.MenuItem
        Me.ShowActionsPaneMenuItem = New System.Windows.Forms.MenuItem
        Me.CustomReportsToolStripMenuItem = New System.Windows.Forms.MenuItem
        Me.CustomViewMenuItem = New System.Windows.Forms.MenuItem
        Me.FilterMenuItem = New System.Windows.Forms.MenuItem
        Me.ToolsSeparatorOne = New System.Windows.Forms.MenuItem
        Me.ErrorAlertMenuItem = New System.Windows.Forms.MenuItem
        Me.ShowTaskStatusMenu = New System.Windows.Forms.MenuItem
        Me.ToolsSeparatorThree = New System.Windows.Forms.MenuItem
        Me.PELMEDORErrorLogFileMenuItem = New System.Windows.Forms.MenuItem
        Me.ToolsSeparatorTwo = New System.Windows.Forms.MenuItem
        Me.PELMEDORSettingsMenu = New System.Windows.Forms.MenuItem
        Me.ApplicationDatabaseTruncationMenu = New System.Windows.Forms.MenuItem
        Me.ApplicationDatabaseTableMaintenanceMenu = New System.Windows.Forms.MenuItem
        Me.HelpMenuItem = New System.Windows.Forms.MenuItem
        Me.ContentsMenuItem = New System.Windows.Forms.MenuItem
        Me.HelpSeparator = New System.Windows.Forms.MenuItem
        Me.AboutMenuItem = New System.Windows.Forms.MenuItem
        Me.ErrorButton = New System.Windows.Forms.ToolStripButton
        Me.FilterStatusButton = New System.Windows.Forms.ToolStripButton
        Me.CustomViewStatusButton = New System.Windows.Forms.ToolStripButton
        Me.StatusBar = New System.Windows.Forms.StatusStrip
        Me.LblQuickReportsRowCount = New System.Windows.Forms.ToolStripStatusLabel
        Me.PbLogo = New System.Windows.Forms.PictureBox
        Me.AboutImage = New System.Windows.Forms.PictureBox
        Me.FeaturesToolbar.SuspendLayout()
        CType(Me.ImgDesc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImgAsc, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusBar.SuspendLayout()
        CType(Me.PbLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AboutImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'FeaturesToolbar
        '
        Me.FeaturesToolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.QuickReportsButton, Me.PowerReportsButton, Me.CustomReportsButton, Me.ToolStripSeparator1, Me.FilterButton, Me.CustomizeButton, Me.FindButton, Me.ToolStripSeparator6, Me.RefreshButton, Me.ToolStripSeparator2, Me.PublishButton, Me.ExportButton, Me.EmailButton})
        Me.FeaturesToolbar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.FeaturesToolbar.Location = New System.Drawing.Point(0, 0)
        Me.FeaturesToolbar.Name = "FeaturesToolbar"
        Me.FeaturesToolbar.Size = New System.Drawing.Size(704, 36)
        Me.FeaturesToolbar.TabIndex = 10
        Me.FeaturesToolbar.Text = "ToolStrip1"
        '
        'QuickReportsButton
        '
        Me.QuickReportsButton.Image = CType(resources.GetObject("QuickReportsButton.Image"), System.Drawing.Image)
        Me.QuickReportsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.QuickReportsButton.Name = "QuickReportsButton"
        Me.QuickReportsButton.Size = New System.Drawing.Size(78, 33)
        Me.QuickReportsButton.Text = "Quick Reports"
        Me.QuickReportsButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.QuickReportsButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.QuickReportsButton.ToolTipText = "Quick Reports (Ctrl+Q)"
        '
        'PowerReportsButton
        '
        Me.PowerReportsButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TaskManagerToolButton, Me.ShowActionsPaneToolStripMenuItem})
        Me.PowerReportsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PowerReportsButton.Name = "PowerReportsButton"
        Me.PowerReportsButton.Size = New System.Drawing.Size(91, 17)
        Me.PowerReportsButton.Text = "Power Reports"
        Me.PowerReportsButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.PowerReportsButton.ToolTipText = "Power Reports "
        '
        'TaskManagerToolButton
        '
        Me.TaskManagerToolButton.Name = "TaskManagerToolButton"
        Me.TaskManagerToolButton.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.M), System.Windows.Forms.Keys)
        Me.TaskManagerToolButton.Size = New System.Drawing.Size(204, 22)
        Me.TaskManagerToolButton.Text = "Task Manager"
        '
        'ShowActionsPaneToolStripMenuItem
        '
        Me.ShowActionsPaneToolStripMenuItem.Enabled = False
        Me.ShowActionsPaneToolStripMenuItem.Name = "ShowActionsPaneToolStripMenuItem"
        Me.ShowActionsPaneToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.H), System.Windows.Forms.Keys)
        Me.ShowActionsPaneToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.ShowActionsPaneToolStripMenuItem.Text = "Show Actions Pane"
        '
        'CustomReportsButton
        '
        Me.CustomReportsButton.Image = CType(resources.GetObject("CustomReportsButton.Image"), System.Drawing.Image)
        Me.CustomReportsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CustomReportsButton.Name = "CustomReportsButton"
        Me.CustomReportsButton.Size = New System.Drawing.Size(88, 33)
        Me.CustomReportsButton.Text = "Custom Reports"
        Me.CustomReportsButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.CustomReportsButton.ToolTipText = "Custom Reports (CTRL + U)"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 23)
        '
        'FilterButton
        '
        Me.FilterButton.Enabled = False
        Me.FilterButton.Image = CType(resources.GetObject("FilterButton.Image"), System.Drawing.Image)
        Me.FilterButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FilterButton.Name = "FilterButton"
        Me.FilterButton.Size = New System.Drawing.Size(64, 33)
        Me.FilterButton.Text = "Quick Filter"
        Me.FilterButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.FilterButton.ToolTipText = "Quick Filter (Ctrl+F)"
        '
        'CustomizeButton
        '
        Me.CustomizeButton.Enabled = False
        Me.CustomizeButton.Image = CType(resources.GetObject("CustomizeButton.Image"), System.Drawing.Image)
        Me.CustomizeButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CustomizeButton.Name = "CustomizeButton"
        Me.CustomizeButton.Size = New System.Drawing.Size(72, 33)
        Me.CustomizeButton.Text = "Custom View"
        Me.CustomizeButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.CustomizeButton.ToolTipText = "Custom View (Ctrl+O)"
        '
        'FindButton
        '
        Me.FindButton.Enabled = False
        Me.FindButton.Image = CType(resources.GetObject("FindButton.Image"), System.Drawing.Image)
        Me.FindButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FindButton.Name = "FindButton"
        Me.FindButton.Size = New System.Drawing.Size(31, 33)
        Me.FindButton.Text = "Find"
        Me.FindButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.FindButton.ToolTipText = "Find (F8)"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(6, 23)
        '
        'RefreshButton
        '
        Me.RefreshButton.Enabled = False
        Me.RefreshButton.Image = CType(resources.GetObject("RefreshButton.Image"), System.Drawing.Image)
        Me.RefreshButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RefreshButton.Name = "RefreshButton"
        Me.RefreshButton.Size = New System.Drawing.Size(49, 33)
        Me.RefreshButton.Text = "Refresh"
        Me.RefreshButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.RefreshButton.ToolTipText = "Refresh (F5)"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 23)
        '
        'PublishButton
        '
        Me.PublishButton.Enabled = False
        Me.PublishButton.Image = CType(resources.GetObject("PublishButton.Image"), System.Drawing.Image)
        Me.PublishButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PublishButton.Name = "PublishButton"
        Me.PublishButton.Size = New System.Drawing.Size(44, 33)
        Me.PublishButton.Text = "Publish"
        Me.PublishButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.PublishButton.ToolTipText = "Publish (F6)"
        '
        'ExportButton
        '
        Me.ExportButton.Enabled = False
        Me.ExportButton.Image = CType(resources.GetObject("ExportButton.Image"), System.Drawing.Image)
        Me.ExportButton.ImageTransparentColor = System.Drawing.Color.White
        Me.ExportButton.Name = "ExportButton"
        Me.ExportButton.Size = New System.Drawing.Size(43, 33)
        Me.ExportButton.Text = "Export"
        Me.ExportButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ExportButton.ToolTipText = "Export (F7)"
        '
        'EmailButton
        '
        Me.EmailButton.Enabled = False
        Me.EmailButton.Image = My.Resources.Resources.Send_Mail
        Me.EmailButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.EmailButton.Name = "EmailButton"
        Me.EmailButton.Size = New System.Drawing.Size(39, 33)
        Me.EmailButton.Text = "E-mail"
        Me.EmailButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.EmailButton.ToolTipText = "E-mail(F4)"
        '
        'ImgDesc
        '
        Me.ImgDesc.Image = CType(resources.GetObject("ImgDesc.Image"), System.Drawing.Image)
        Me.ImgDesc.Location = New System.Drawing.Point(346, 108)
        Me.ImgDesc.Name = "ImgDesc"
        Me.ImgDesc.Size = New System.Drawing.Size(12, 13)
        Me.ImgDesc.TabIndex = 15
        Me.ImgDesc.TabStop = False
        Me.ImgDesc.Visible = False
        '
        'ImgAsc
        '
        Me.ImgAsc.Image = CType(resources.GetObject("ImgAsc.Image"), System.Drawing.Image)
        Me.ImgAsc.Location = New System.Drawing.Point(360, 107)
        Me.ImgAsc.Name = "ImgAsc"
        Me.ImgAsc.Size = New System.Drawing.Size(12, 13)
        Me.ImgAsc.TabIndex = 14
        Me.ImgAsc.TabStop = False
        Me.ImgAsc.Visible = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Magenta
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        Me.ImageList1.Images.SetKeyName(3, "")
        Me.ImageList1.Images.SetKeyName(4, "")
        Me.ImageList1.Images.SetKeyName(5, "")
        Me.ImageList1.Images.SetKeyName(6, "")
        Me.ImageList1.Images.SetKeyName(7, "")
        Me.ImageList1.Images.SetKeyName(8, "")
        Me.ImageList1.Images.SetKeyName(9, "")
        Me.ImageList1.Images.SetKeyName(10, "")
        Me.ImageList1.Images.SetKeyName(11, "")
        Me.ImageList1.Images.SetKeyName(12, "")
        Me.ImageList1.Images.SetKeyName(13, "")
        Me.ImageList1.Images.SetKeyName(14, "")
        Me.ImageList1.Images.SetKeyName(15, "")
        Me.ImageList1.Images.SetKeyName(16, "")
        Me.ImageList1.Images.SetKeyName(17, "")
        Me.ImageList1.Images.SetKeyName(18, "")
        Me.ImageList1.Images.SetKeyName(19, "")
        Me.ImageList1.Images.SetKeyName(20, "")
        Me.ImageList1.Images.SetKeyName(21, "")
        Me.ImageList1.Images.SetKeyName(22, "")
        Me.ImageList1.Images.SetKeyName(23, "")
        Me.ImageList1.Images.SetKeyName(24, "")
        Me.ImageList1.Images.SetKeyName(25, "Ascending.bmp")
        Me.ImageList1.Images.SetKeyName(26, "Descending.bmp")
        Me.ImageList1.Images.SetKeyName(27, "pelmedor.ico")
        '
        'MenuBar
        '
        Me.MenuBar.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.FileMenuItem, Me.ToolsMenuItem, Me.HelpMenuItem})
        '
        'FileMenuItem
        '
        Me.FileMenuItem.Index = 0
        Me.FileMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.RefreshMenuItem, Me.PublishMenuItem, Me.ExportMenuItem, Me.EmailMenuItem, Me.FindMenuItem, Me.FileSeparatorOne, Me.FileSeparatorTwo, Me.ExitMenuItem})
        Me.FileMenuItem.Text = "&File"
        '
        'RefreshMenuItem
        '
        Me.RefreshMenuItem.Index = 0
        Me.RefreshMenuItem.Shortcut = System.Windows.Forms.Shortcut.F5
        Me.RefreshMenuItem.Text = "&Refresh"
        '
        'PublishMenuItem
        '
        Me.PublishMenuItem.Index = 1
        Me.PublishMenuItem.Shortcut = System.Windows.Forms.Shortcut.F6
        Me.PublishMenuItem.Text = "&Publish"
        '
        'ExportMenuItem
        '
        Me.ExportMenuItem.Index = 2
        Me.ExportMenuItem.Shortcut = System.Windows.Forms.Shortcut.F7
        Me.ExportMenuItem.Text = "&Export"
        '
        'EmailMenuItem
        '
        Me.EmailMenuItem.Index = 3
        Me.EmailMenuItem.Shortcut = System.Windows.Forms.Shortcut.F4
        Me.EmailMenuItem.Text = "E-&mail"
        '
        'FindMenuItem
        '
        Me.FindMenuItem.Index = 4
        Me.FindMenuItem.Shortcut = System.Windows.Forms.Shortcut.F8
        Me.FindMenuItem.Text = "&Find"
        '
        'FileSeparatorOne
        '
        Me.FileSeparatorOne.Index = 5
        Me.FileSeparatorOne.Text = "-"
        '
        'FileSeparatorTwo
        '
        Me.FileSeparatorTwo.Index = 6
        Me.FileSeparatorTwo.Text = "-"
        '
        'ExitMenuItem
        '
        Me.ExitMenuItem.Index = 7
        Me.ExitMenuItem.Shortcut = System.Windows.Forms.Shortcut.AltF4
        Me.ExitMenuItem.Text = "E&xit"
        '
        'ToolsMenuItem
        '
        Me.ToolsMenuItem.Index = 1
        Me.ToolsMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.QuickReportsMenuItem, Me.PowerReportsMenuItem, Me.CustomReportsToolStripMenuItem, Me.CustomViewMenuItem, Me.FilterMenuItem, Me.ToolsSeparatorOne, Me.ErrorAlertMenuItem, Me.ShowTaskStatusMenu, Me.ToolsSeparatorThree, Me.PELMEDORErrorLogFileMenuItem, Me.ToolsSeparatorTwo, Me.PELMEDORSettingsMenu, Me.ApplicationDatabaseTruncationMenu, Me.ApplicationDatabaseTableMaintenanceMenu})
        Me.ToolsMenuItem.Text = "&Tools"
        '
        'QuickReportsMenuItem
        '
        Me.QuickReportsMenuItem.Index = 0
        Me.QuickReportsMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlQ
        Me.QuickReportsMenuItem.Text = "&Quick Reports"
        '
        'PowerReportsMenuItem
        '
        Me.PowerReportsMenuItem.Index = 1
        Me.PowerReportsMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.TaskManagerMenuItem, Me.ShowActionsPaneMenuItem})
        Me.PowerReportsMenuItem.Text = "Po&wer Reports"
        '
        'TaskManagerMenuItem
        '
        Me.TaskManagerMenuItem.Index = 0
        Me.TaskManagerMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlM
        Me.TaskManagerMenuItem.Text = "Task &Manager"
        '
        'ShowActionsPaneMenuItem
        '
        Me.ShowActionsPaneMenuItem.Enabled = False
        Me.ShowActionsPaneMenuItem.Index = 1
        Me.ShowActionsPaneMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlH
        Me.ShowActionsPaneMenuItem.Text = "S&how Actions Pane"
        '
        'CustomReportsToolStripMenuItem
        '
        Me.CustomReportsToolStripMenuItem.Index = 2
        Me.CustomReportsToolStripMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlU
        Me.CustomReportsToolStripMenuItem.Text = "C&ustom Reports"
        '
        'CustomViewMenuItem
        '
        Me.CustomViewMenuItem.Index = 3
        Me.CustomViewMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlO
        Me.CustomViewMenuItem.Text = "&Custom View"
        '
        'FilterMenuItem
        '
        Me.FilterMenuItem.Index = 4
        Me.FilterMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlF
        Me.FilterMenuItem.Text = "Quick &Filter"
        '
        'ToolsSeparatorOne
        '
        Me.ToolsSeparatorOne.Index = 5
        Me.ToolsSeparatorOne.Text = "-"
        '
        'ErrorAlertMenuItem
        '
        Me.ErrorAlertMenuItem.Checked = True
        Me.ErrorAlertMenuItem.Index = 6
        Me.ErrorAlertMenuItem.Shortcut = System.Windows.Forms.Shortcut.F2
        Me.ErrorAlertMenuItem.Text = "Show &Error Alert"
        '
        'ShowTaskStatusMenu
        '
        Me.ShowTaskStatusMenu.Index = 7
        Me.ShowTaskStatusMenu.Shortcut = System.Windows.Forms.Shortcut.CtrlK
        Me.ShowTaskStatusMenu.Text = "Sh&ow Task Status"
        '
        'ToolsSeparatorThree
        '
        Me.ToolsSeparatorThree.Index = 8
        Me.ToolsSeparatorThree.Text = "-"
        '
        'PELMEDORErrorLogFileMenuItem
        '
        Me.PELMEDORErrorLogFileMenuItem.Index = 9
        Me.PELMEDORErrorLogFileMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlL
        Me.PELMEDORErrorLogFileMenuItem.Text = "View SharePoint Farm Reporter Error &Log File"
        '
        'ToolsSeparatorTwo
        '
        Me.ToolsSeparatorTwo.Index = 10
        Me.ToolsSeparatorTwo.Text = "-"
        '
        'PELMEDORSettingsMenu
        '
        Me.PELMEDORSettingsMenu.Index = 11
        Me.PELMEDORSettingsMenu.Shortcut = System.Windows.Forms.Shortcut.CtrlA
        Me.PELMEDORSettingsMenu.Text = "&SharePoint Farm Reporter Settings"
        '
        'ApplicationDatabaseTruncationMenu
        '
        Me.ApplicationDatabaseTruncationMenu.Index = 12
        Me.ApplicationDatabaseTruncationMenu.Shortcut = System.Windows.Forms.Shortcut.CtrlT
        Me.ApplicationDatabaseTruncationMenu.Text = "Application Database &Truncation Settings"
        '
        'ApplicationDatabaseTableMaintenanceMenu
        '
        Me.ApplicationDatabaseTableMaintenanceMenu.Index = 13
        Me.ApplicationDatabaseTableMaintenanceMenu.Text = "Application Database Table &Maintenance"
        '
        'HelpMenuItem
        '
        Me.HelpMenuItem.Index = 2
        Me.HelpMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.ContentsMenuItem, Me.HelpSeparator, Me.AboutMenuItem})
        Me.HelpMenuItem.Text = "&Help"
        '
        'ContentsMenuItem
        '
        Me.ContentsMenuItem.Index = 0
        Me.ContentsMenuItem.Shortcut = System.Windows.Forms.Shortcut.F1
        Me.ContentsMenuItem.Text = "&Contents"
        '
        'HelpSeparator
        '
        Me.HelpSeparator.Index = 1
        Me.HelpSeparator.Text = "-"
        '
        'AboutMenuItem
        '
        Me.AboutMenuItem.Index = 2
        Me.AboutMenuItem.Shortcut = System.Windows.Forms.Shortcut.ShiftF1
        Me.AboutMenuItem.Text = "&About ..."
        '
        'ErrorButton
        '
        Me.ErrorButton.Image = CType(resources.GetObject("ErrorButton.Image"), System.Drawing.Image)
        Me.ErrorButton.Name = "ErrorButton"
        Me.ErrorButton.Size = New System.Drawing.Size(51, 20)
        Me.ErrorButton.Text = "Error"
        Me.ErrorButton.Visible = False
        '
        'FilterStatusButton
        '
        Me.FilterStatusButton.Image = CType(resources.GetObject("FilterStatusButton.Image"), System.Drawing.Image)
        Me.FilterStatusButton.Name = "FilterStatusButton"
        Me.FilterStatusButton.Size = New System.Drawing.Size(63, 20)
        Me.FilterStatusButton.Text = "Filtered"
        Me.FilterStatusButton.Visible = False
        '
        'CustomViewStatusButton
        '
        Me.CustomViewStatusButton.Image = CType(resources.GetObject("CustomViewStatusButton.Image"), System.Drawing.Image)
        Me.CustomViewStatusButton.Name = "CustomViewStatusButton"
        Me.CustomViewStatusButton.Size = New System.Drawing.Size(82, 20)
        Me.CustomViewStatusButton.Text = "Customized"
        Me.CustomViewStatusButton.Visible = False
        '
        'StatusBar
        '
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ErrorButton, Me.FilterStatusButton, Me.CustomViewStatusButton, Me.LblQuickReportsRowCount})
        Me.StatusBar.Location = New System.Drawing.Point(0, 324)
        Me.StatusBar.Name = "StatusStrip"
        Me.StatusBar.Size = New System.Drawing.Size(704, 22)
        Me.StatusBar.TabIndex = 12
        Me.StatusBar.Text = "StatusStrip1"
        '
        'LblQuickReportsRowCount
        '
        Me.LblQuickReportsRowCount.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LblQuickReportsRowCount.Name = "lblQuickReportsRowCount"
        Me.LblQuickReportsRowCount.Size = New System.Drawing.Size(0, 17)
        '
        'PbLogo
        '
        Me.PbLogo.BackColor = System.Drawing.Color.Transparent
        Me.PbLogo.Image = CType(resources.GetObject("pbLogo.Image"), System.Drawing.Image)
        Me.PbLogo.Location = New System.Drawing.Point(322, 143)
        Me.PbLogo.Name = "pbLogo"
        Me.PbLogo.Size = New System.Drawing.Size(60, 60)
        Me.PbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PbLogo.TabIndex = 17
        Me.PbLogo.TabStop = False
        Me.PbLogo.Visible = False
        '
        'AboutImage
        '
        Me.AboutImage.BackColor = System.Drawing.Color.Transparent
        Me.AboutImage.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.AboutImage.Location = New System.Drawing.Point(185, 152)
        Me.AboutImage.Name = "PictureBox1"
        Me.AboutImage.Size = New System.Drawing.Size(60, 43)
        Me.AboutImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.AboutImage.TabIndex = 19
        Me.AboutImage.TabStop = False
        Me.AboutImage.Visible = False
        '
        'MainForm2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(704, 346)
        Me.Controls.Add(Me.AboutImage)
        Me.Controls.Add(Me.PbLogo)
        Me.Controls.Add(Me.ImgDesc)
        Me.Controls.Add(Me.ImgAsc)
        Me.Controls.Add(Me.StatusBar)
        Me.Controls.Add(Me.FeaturesToolbar)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.Menu = Me.MenuBar
        Me.Name = "ApplicationDatabaseTablesMenu"
        Me.Text = "SharePoint Farm Reporter"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.FeaturesToolbar.ResumeLayout(False)
        Me.FeaturesToolbar.PerformLayout()
        CType(Me.ImgDesc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImgAsc, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        CType(Me.PbLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AboutImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents QuickReportsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FeaturesToolbar As System.Windows.Forms.ToolStrip
    Friend WithEvents QuickReportsButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents FilterButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PublishButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents RefreshButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents FindButton As System.Windows.Forms.ToolStripButton
    Public WithEvents ImgDesc As System.Windows.Forms.PictureBox
    Public WithEvents ImgAsc As System.Windows.Forms.PictureBox
    Friend WithEvents PrintMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents MenuBar As System.Windows.Forms.MainMenu
    Friend WithEvents FileMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents RefreshMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents PublishMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents ExportMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents FindMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents FileSeparatorOne As System.Windows.Forms.MenuItem
    Friend WithEvents FileSeparatorTwo As System.Windows.Forms.MenuItem
    Friend WithEvents ExitMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents ToolsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents QuickReportsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents ToolsSeparatorOne As System.Windows.Forms.MenuItem
    Friend WithEvents FilterMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents ErrorAlertMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents HelpMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents ContentsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents HelpSeparator As System.Windows.Forms.MenuItem
    Friend WithEvents AboutMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents CustomizeButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents CustomViewMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents PowerReportsButton As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ShowActionsPaneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PowerReportsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents ShowActionsPaneMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents TaskManagerMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents TaskManagerToolButton As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowTaskStatusMenu As System.Windows.Forms.MenuItem
    Friend WithEvents CustomReportsToolStripMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents CustomReportsButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ErrorButton As System.Windows.Forms.ToolStripButton
    Public WithEvents FilterStatusButton As System.Windows.Forms.ToolStripButton
    Public WithEvents CustomViewStatusButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents LblQuickReportsRowCount As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents EmailButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolsSeparatorTwo As System.Windows.Forms.MenuItem
    Friend WithEvents PELMEDORSettingsMenu As System.Windows.Forms.MenuItem
    Friend WithEvents ToolsSeparatorThree As System.Windows.Forms.MenuItem
    Friend WithEvents PELMEDORErrorLogFileMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents ApplicationDatabaseTruncationMenu As System.Windows.Forms.MenuItem
    Friend WithEvents PbLogo As System.Windows.Forms.PictureBox
    Friend WithEvents AboutImage As System.Windows.Forms.PictureBox
    Friend WithEvents ApplicationDatabaseTableMaintenanceMenu As System.Windows.Forms.MenuItem
    Friend WithEvents EmailMenuItem As System.Windows.Forms.MenuItem

End Class
