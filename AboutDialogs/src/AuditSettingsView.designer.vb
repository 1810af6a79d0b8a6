<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AuditSettingsView
    Inherits Pelvera.Office.Application.UI.FormView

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AuditSettingsView))
        Me.SiteGroupBox = New System.Windows.Forms.GroupBox()
        Me.UrlsTabControl = New System.Windows.Forms.TabControl()
        Me.UrlsPage = New System.Windows.Forms.TabPage()
        Me.BrowseUrlButton = New System.Windows.Forms.Button()
        Me.UrlListBox = New System.Windows.Forms.ListBox()
        Me.AddButton = New System.Windows.Forms.Button()
        Me.UrlTextBox = New System.Windows.Forms.TextBox()
        Me.UrlLabel = New System.Windows.Forms.Label()
        Me.ConfiguredUrlsPage = New System.Windows.Forms.TabPage()
        Me.ConfiguredUrlListBox = New System.Windows.Forms.ListBox()
        Me.GetAuditInfoButton = New System.Windows.Forms.Button()
        Me.RemoveButton = New System.Windows.Forms.Button()
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TrimmingOptionLabel = New System.Windows.Forms.Label()
        Me.TrimYesRadio = New System.Windows.Forms.RadioButton()
        Me.TrimNoRadio = New System.Windows.Forms.RadioButton()
        Me.RetentionLabel = New System.Windows.Forms.Label()
        Me.TrimmingPanel = New System.Windows.Forms.Panel()
        Me.BrowseReportStoreButton = New System.Windows.Forms.Button()
        Me.ReportStoreTextBox = New System.Windows.Forms.TextBox()
        Me.ReportStoreLabel = New System.Windows.Forms.Label()
        Me.RetentionTextBox = New System.Windows.Forms.TextBox()
        Me.TrimOptionsPanel = New System.Windows.Forms.Panel()
        Me.AuditEventsTabControl = New System.Windows.Forms.TabControl()
        Me.EventsToAuditPage = New System.Windows.Forms.TabPage()
        Me.OverwriteRadio = New System.Windows.Forms.RadioButton()
        Me.DoNotOverwriteRadio = New System.Windows.Forms.RadioButton()
        Me.ViewLabel = New System.Windows.Forms.Label()
        Me.EditItemsCheckBox = New System.Windows.Forms.CheckBox()
        Me.ListsLibrariesLabel = New System.Windows.Forms.Label()
        Me.PermissionsCheckBox = New System.Windows.Forms.CheckBox()
        Me.SearchCheckBox = New System.Windows.Forms.CheckBox()
        Me.EditContentTypesCheckBox = New System.Windows.Forms.CheckBox()
        Me.DeleteRestoreCheckBox = New System.Windows.Forms.CheckBox()
        Me.CopyMoveCheckBox = New System.Windows.Forms.CheckBox()
        Me.CheckInOutCheckBox = New System.Windows.Forms.CheckBox()
        Me.ViewCheckBox = New System.Windows.Forms.CheckBox()
        Me.DocumentsLabel = New System.Windows.Forms.Label()
        Me.AuditLogTrimmingPage = New System.Windows.Forms.TabPage()
        Me.SpacerLabel = New System.Windows.Forms.Label()
        Me.ApplyToAllCheckBox = New System.Windows.Forms.CheckBox()
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.UrlsTabControl.SuspendLayout()
        Me.UrlsPage.SuspendLayout()
        Me.ConfiguredUrlsPage.SuspendLayout()
        Me.TrimmingPanel.SuspendLayout()
        Me.TrimOptionsPanel.SuspendLayout()
        Me.AuditEventsTabControl.SuspendLayout()
        Me.EventsToAuditPage.SuspendLayout()
        Me.AuditLogTrimmingPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'SiteGroupBox
        '
        Me.SiteGroupBox.Location = New System.Drawing.Point(16, 54)
        Me.SiteGroupBox.Name = "GroupBox10"
        Me.SiteGroupBox.Size = New System.Drawing.Size(484, 3)
        Me.SiteGroupBox.TabIndex = 1
        Me.SiteGroupBox.TabStop = False
        '
        'UrlsTabControl
        '
        Me.UrlsTabControl.Controls.Add(Me.UrlsPage)
        Me.UrlsTabControl.Controls.Add(Me.ConfiguredUrlsPage)
        Me.UrlsTabControl.Location = New System.Drawing.Point(15, 63)
        Me.UrlsTabControl.Name = "URLsTab"
        Me.UrlsTabControl.SelectedIndex = 0
        Me.UrlsTabControl.Size = New System.Drawing.Size(449, 152)
        Me.UrlsTabControl.TabIndex = 6
        '
        'UrlsPage
        '
        Me.UrlsPage.Controls.Add(Me.BrowseUrlButton)
        Me.UrlsPage.Controls.Add(Me.UrlListBox)
        Me.UrlsPage.Controls.Add(Me.AddButton)
        Me.UrlsPage.Controls.Add(Me.UrlTextBox)
        Me.UrlsPage.Controls.Add(Me.UrlLabel)
        Me.UrlsPage.Location = New System.Drawing.Point(4, 22)
        Me.UrlsPage.Name = "TabPage1"
        Me.UrlsPage.Padding = New System.Windows.Forms.Padding(3)
        Me.UrlsPage.Size = New System.Drawing.Size(441, 126)
        Me.UrlsPage.TabIndex = 1
        Me.UrlsPage.Text = "URLs to configure"
        Me.UrlsPage.UseVisualStyleBackColor = True
        '
        'BrowseUrlButton
        '
        Me.BrowseUrlButton.Location = New System.Drawing.Point(373, 6)
        Me.BrowseUrlButton.Name = "cmdBrowse"
        Me.BrowseUrlButton.Size = New System.Drawing.Size(27, 24)
        Me.BrowseUrlButton.TabIndex = 8
        Me.BrowseUrlButton.Text = "..."
        Me.ToolTip.SetToolTip(Me.BrowseUrlButton, "Browse SharePoint Url")
        Me.BrowseUrlButton.UseVisualStyleBackColor = True
        '
        'UrlListBox
        '
        Me.UrlListBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.UrlListBox.FormattingEnabled = True
        Me.UrlListBox.HorizontalScrollbar = True
        Me.UrlListBox.Location = New System.Drawing.Point(3, 41)
        Me.UrlListBox.Name = "URLList"
        Me.UrlListBox.Size = New System.Drawing.Size(435, 82)
        Me.UrlListBox.TabIndex = 7
        '
        'AddButton
        '
        Me.AddButton.BackgroundImage = CType(resources.GetObject("cmdAdd.BackgroundImage"), System.Drawing.Image)
        Me.AddButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.AddButton.Location = New System.Drawing.Point(405, 6)
        Me.AddButton.Name = "cmdAdd"
        Me.AddButton.Size = New System.Drawing.Size(27, 24)
        Me.AddButton.TabIndex = 4
        Me.ToolTip.SetToolTip(Me.AddButton, "Add SharePoint Url")
        Me.AddButton.UseVisualStyleBackColor = True
        '
        'UrlTextBox
        '
        Me.UrlTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.UrlTextBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList
        Me.UrlTextBox.Location = New System.Drawing.Point(98, 7)
        Me.UrlTextBox.Name = "txtURL"
        Me.UrlTextBox.Size = New System.Drawing.Size(270, 20)
        Me.UrlTextBox.TabIndex = 3
        '
        'UrlLabel
        '
        Me.UrlLabel.AutoSize = True
        Me.UrlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UrlLabel.Location = New System.Drawing.Point(9, 7)
        Me.UrlLabel.Name = "lblVirtualServerURL"
        Me.UrlLabel.Size = New System.Drawing.Size(85, 13)
        Me.UrlLabel.TabIndex = 2
        Me.UrlLabel.Text = "SharePoint &URL:"
        '
        'ConfiguredUrlsPage
        '
        Me.ConfiguredUrlsPage.Controls.Add(Me.ConfiguredUrlListBox)
        Me.ConfiguredUrlsPage.Location = New System.Drawing.Point(4, 22)
        Me.ConfiguredUrlsPage.Name = "TabPage2"
        Me.ConfiguredUrlsPage.Padding = New System.Windows.Forms.Padding(3)
        Me.ConfiguredUrlsPage.Size = New System.Drawing.Size(441, 126)
        Me.ConfiguredUrlsPage.TabIndex = 0
        Me.ConfiguredUrlsPage.Text = "Configured URLs"
        Me.ConfiguredUrlsPage.UseVisualStyleBackColor = True
        '
        'ConfiguredUrlListBox
        '
        Me.ConfiguredUrlListBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ConfiguredUrlListBox.FormattingEnabled = True
        Me.ConfiguredUrlListBox.Location = New System.Drawing.Point(3, 3)
        Me.ConfiguredUrlListBox.Name = "ConfiguredURLlist"
        Me.ConfiguredUrlListBox.Size = New System.Drawing.Size(435, 120)
        Me.ConfiguredUrlListBox.TabIndex = 8
        '
        'GetAuditInfoButton
        '
        Me.GetAuditInfoButton.BackgroundImage = CType(resources.GetObject("cmdGetAuditInfo.BackgroundImage"), System.Drawing.Image)
        Me.GetAuditInfoButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.GetAuditInfoButton.Enabled = False
        Me.GetAuditInfoButton.Location = New System.Drawing.Point(470, 161)
        Me.GetAuditInfoButton.Name = "cmdGetAuditInfo"
        Me.GetAuditInfoButton.Size = New System.Drawing.Size(24, 24)
        Me.GetAuditInfoButton.TabIndex = 9
        Me.ToolTip.SetToolTip(Me.GetAuditInfoButton, "Get Audit Information")
        Me.GetAuditInfoButton.UseVisualStyleBackColor = True
        '
        'RemoveButton
        '
        Me.RemoveButton.BackgroundImage = CType(resources.GetObject("cmdRemove.BackgroundImage"), System.Drawing.Image)
        Me.RemoveButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.RemoveButton.Location = New System.Drawing.Point(470, 191)
        Me.RemoveButton.Name = "cmdRemove"
        Me.RemoveButton.Size = New System.Drawing.Size(24, 24)
        Me.RemoveButton.TabIndex = 10
        Me.ToolTip.SetToolTip(Me.RemoveButton, "Remove selected SharePoint Url from the list")
        Me.RemoveButton.UseVisualStyleBackColor = True
        '
        'HeaderLabel
        '
        Me.HeaderLabel.BackColor = System.Drawing.Color.Transparent
        Me.HeaderLabel.Location = New System.Drawing.Point(12, 10)
        Me.HeaderLabel.Name = "Label6"
        Me.HeaderLabel.Size = New System.Drawing.Size(487, 41)
        Me.HeaderLabel.TabIndex = 0
        Me.HeaderLabel.Text = resources.GetString("Label6.Text")
        '
        'TrimmingOptionLabel
        '
        Me.TrimmingOptionLabel.AutoSize = True
        Me.TrimmingOptionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TrimmingOptionLabel.Location = New System.Drawing.Point(4, 17)
        Me.TrimmingOptionLabel.Name = "lblTrimmingOption"
        Me.TrimmingOptionLabel.Size = New System.Drawing.Size(226, 13)
        Me.TrimmingOptionLabel.TabIndex = 25
        Me.TrimmingOptionLabel.Text = " Automatically trim the audit log for this site?  "
        '
        'TrimYesRadio
        '
        Me.TrimYesRadio.AutoSize = True
        Me.TrimYesRadio.Location = New System.Drawing.Point(12, 4)
        Me.TrimYesRadio.Name = "optTrim"
        Me.TrimYesRadio.Size = New System.Drawing.Size(43, 17)
        Me.TrimYesRadio.TabIndex = 26
        Me.TrimYesRadio.Text = "Yes"
        Me.TrimYesRadio.UseVisualStyleBackColor = True
        '
        'TrimNoRadio
        '
        Me.TrimNoRadio.AutoSize = True
        Me.TrimNoRadio.Checked = True
        Me.TrimNoRadio.Location = New System.Drawing.Point(73, 4)
        Me.TrimNoRadio.Name = "optDoNotTrim"
        Me.TrimNoRadio.Size = New System.Drawing.Size(39, 17)
        Me.TrimNoRadio.TabIndex = 27
        Me.TrimNoRadio.TabStop = True
        Me.TrimNoRadio.Text = "No"
        Me.TrimNoRadio.UseVisualStyleBackColor = True
        '
        'RetentionLabel
        '
        Me.RetentionLabel.Location = New System.Drawing.Point(2, 4)
        Me.RetentionLabel.Name = "lblAuditLogRetention"
        Me.RetentionLabel.Size = New System.Drawing.Size(334, 21)
        Me.RetentionLabel.TabIndex = 28
        Me.RetentionLabel.Text = "Optionally, specify the number of days of audit log data to retain: "
        '
        'TrimmingPanel
        '
        Me.TrimmingPanel.Controls.Add(Me.BrowseReportStoreButton)
        Me.TrimmingPanel.Controls.Add(Me.ReportStoreTextBox)
        Me.TrimmingPanel.Controls.Add(Me.ReportStoreLabel)
        Me.TrimmingPanel.Controls.Add(Me.RetentionTextBox)
        Me.TrimmingPanel.Controls.Add(Me.RetentionLabel)
        Me.TrimmingPanel.Enabled = False
        Me.TrimmingPanel.Location = New System.Drawing.Point(5, 41)
        Me.TrimmingPanel.Name = "AuditLogTrimmingPanel"
        Me.TrimmingPanel.Size = New System.Drawing.Size(462, 80)
        Me.TrimmingPanel.TabIndex = 30
        '
        'BrowseReportStoreButton
        '
        Me.BrowseReportStoreButton.Location = New System.Drawing.Point(413, 36)
        Me.BrowseReportStoreButton.Name = "cmdBrowseLists"
        Me.BrowseReportStoreButton.Size = New System.Drawing.Size(27, 24)
        Me.BrowseReportStoreButton.TabIndex = 32
        Me.BrowseReportStoreButton.Text = "..."
        Me.BrowseReportStoreButton.UseVisualStyleBackColor = True
        '
        'ReportStoreTextBox
        '
        Me.ReportStoreTextBox.Location = New System.Drawing.Point(223, 37)
        Me.ReportStoreTextBox.Name = "txtAuditReportStore"
        Me.ReportStoreTextBox.Size = New System.Drawing.Size(184, 20)
        Me.ReportStoreTextBox.TabIndex = 31
        '
        'ReportStoreLabel
        '
        Me.ReportStoreLabel.Location = New System.Drawing.Point(2, 33)
        Me.ReportStoreLabel.Name = "lblAuditReportStore"
        Me.ReportStoreLabel.Size = New System.Drawing.Size(215, 35)
        Me.ReportStoreLabel.TabIndex = 30
        Me.ReportStoreLabel.Text = "Optionally, specify a location to store audit reports before trimming the audit l" & _
            "og: "
        '
        'RetentionTextBox
        '
        Me.RetentionTextBox.Location = New System.Drawing.Point(328, 4)
        Me.RetentionTextBox.Name = "txtAuditLogRetention"
        Me.RetentionTextBox.Size = New System.Drawing.Size(112, 20)
        Me.RetentionTextBox.TabIndex = 29
        '
        'TrimOptionsPanel
        '
        Me.TrimOptionsPanel.Controls.Add(Me.TrimYesRadio)
        Me.TrimOptionsPanel.Controls.Add(Me.TrimNoRadio)
        Me.TrimOptionsPanel.Location = New System.Drawing.Point(230, 12)
        Me.TrimOptionsPanel.Name = "Panel2"
        Me.TrimOptionsPanel.Size = New System.Drawing.Size(132, 24)
        Me.TrimOptionsPanel.TabIndex = 31
        '
        'AuditEventsTabControl
        '
        Me.AuditEventsTabControl.Controls.Add(Me.EventsToAuditPage)
        Me.AuditEventsTabControl.Controls.Add(Me.AuditLogTrimmingPage)
        Me.AuditEventsTabControl.Location = New System.Drawing.Point(16, 234)
        Me.AuditEventsTabControl.Name = "AuditEventsTab"
        Me.AuditEventsTabControl.SelectedIndex = 0
        Me.AuditEventsTabControl.Size = New System.Drawing.Size(483, 192)
        Me.AuditEventsTabControl.TabIndex = 36
        '
        'EventsToAuditPage
        '
        Me.EventsToAuditPage.AccessibleName = ""
        Me.EventsToAuditPage.Controls.Add(Me.OverwriteRadio)
        Me.EventsToAuditPage.Controls.Add(Me.DoNotOverwriteRadio)
        Me.EventsToAuditPage.Controls.Add(Me.ViewLabel)
        Me.EventsToAuditPage.Controls.Add(Me.EditItemsCheckBox)
        Me.EventsToAuditPage.Controls.Add(Me.ListsLibrariesLabel)
        Me.EventsToAuditPage.Controls.Add(Me.PermissionsCheckBox)
        Me.EventsToAuditPage.Controls.Add(Me.SearchCheckBox)
        Me.EventsToAuditPage.Controls.Add(Me.EditContentTypesCheckBox)
        Me.EventsToAuditPage.Controls.Add(Me.DeleteRestoreCheckBox)
        Me.EventsToAuditPage.Controls.Add(Me.CopyMoveCheckBox)
        Me.EventsToAuditPage.Controls.Add(Me.CheckInOutCheckBox)
        Me.EventsToAuditPage.Controls.Add(Me.ViewCheckBox)
        Me.EventsToAuditPage.Controls.Add(Me.DocumentsLabel)
        Me.EventsToAuditPage.Location = New System.Drawing.Point(4, 22)
        Me.EventsToAuditPage.Name = "EventsToAuditTab"
        Me.EventsToAuditPage.Padding = New System.Windows.Forms.Padding(3)
        Me.EventsToAuditPage.Size = New System.Drawing.Size(475, 166)
        Me.EventsToAuditPage.TabIndex = 0
        Me.EventsToAuditPage.Text = "Events To Audit"
        Me.EventsToAuditPage.UseVisualStyleBackColor = True
        '
        'OverwriteRadio
        '
        Me.OverwriteRadio.AutoSize = True
        Me.OverwriteRadio.Location = New System.Drawing.Point(246, 10)
        Me.OverwriteRadio.Name = "optOverwrite"
        Me.OverwriteRadio.Size = New System.Drawing.Size(145, 17)
        Me.OverwriteRadio.TabIndex = 46
        Me.OverwriteRadio.Text = "O&verwrite current settings"
        Me.OverwriteRadio.UseVisualStyleBackColor = True
        '
        'DoNotOverwriteRadio
        '
        Me.DoNotOverwriteRadio.AutoSize = True
        Me.DoNotOverwriteRadio.Checked = True
        Me.DoNotOverwriteRadio.Location = New System.Drawing.Point(10, 10)
        Me.DoNotOverwriteRadio.Name = "optDoNotOverwrite"
        Me.DoNotOverwriteRadio.Size = New System.Drawing.Size(178, 17)
        Me.DoNotOverwriteRadio.TabIndex = 45
        Me.DoNotOverwriteRadio.TabStop = True
        Me.DoNotOverwriteRadio.Text = "&Do not overwrite current settings"
        Me.DoNotOverwriteRadio.UseVisualStyleBackColor = True
        '
        'ViewLabel
        '
        Me.ViewLabel.AutoSize = True
        Me.ViewLabel.Location = New System.Drawing.Point(26, 75)
        Me.ViewLabel.Name = "ChkViewLabel"
        Me.ViewLabel.Size = New System.Drawing.Size(160, 13)
        Me.ViewLabel.TabIndex = 35
        Me.ViewLabel.Text = " in lists or viewing item properties"
        '
        'EditItemsCheckBox
        '
        Me.EditItemsCheckBox.AutoSize = True
        Me.EditItemsCheckBox.Location = New System.Drawing.Point(10, 91)
        Me.EditItemsCheckBox.Name = "chkEditItem"
        Me.EditItemsCheckBox.Size = New System.Drawing.Size(88, 17)
        Me.EditItemsCheckBox.TabIndex = 37
        Me.EditItemsCheckBox.Text = "Editing items "
        Me.EditItemsCheckBox.UseVisualStyleBackColor = True
        '
        'ListsLibrariesLabel
        '
        Me.ListsLibrariesLabel.AutoSize = True
        Me.ListsLibrariesLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListsLibrariesLabel.Location = New System.Drawing.Point(280, 35)
        Me.ListsLibrariesLabel.Name = "Label4"
        Me.ListsLibrariesLabel.Size = New System.Drawing.Size(149, 13)
        Me.ListsLibrariesLabel.TabIndex = 41
        Me.ListsLibrariesLabel.Text = "Lists, Libraries, and Sites "
        '
        'PermissionsCheckBox
        '
        Me.PermissionsCheckBox.AutoSize = True
        Me.PermissionsCheckBox.Location = New System.Drawing.Point(282, 95)
        Me.PermissionsCheckBox.Name = "chkPermissions"
        Me.PermissionsCheckBox.Size = New System.Drawing.Size(167, 17)
        Me.PermissionsCheckBox.TabIndex = 44
        Me.PermissionsCheckBox.Text = "Editing users and permissions "
        Me.PermissionsCheckBox.UseVisualStyleBackColor = True
        '
        'SearchCheckBox
        '
        Me.SearchCheckBox.AutoSize = True
        Me.SearchCheckBox.Location = New System.Drawing.Point(282, 77)
        Me.SearchCheckBox.Name = "chkSearch"
        Me.SearchCheckBox.Size = New System.Drawing.Size(132, 17)
        Me.SearchCheckBox.TabIndex = 43
        Me.SearchCheckBox.Text = "Searching site content"
        Me.SearchCheckBox.UseVisualStyleBackColor = True
        '
        'EditContentTypesCheckBox
        '
        Me.EditContentTypesCheckBox.AutoSize = True
        Me.EditContentTypesCheckBox.Location = New System.Drawing.Point(282, 59)
        Me.EditContentTypesCheckBox.Name = "chkEditContentType"
        Me.EditContentTypesCheckBox.Size = New System.Drawing.Size(188, 17)
        Me.EditContentTypesCheckBox.TabIndex = 42
        Me.EditContentTypesCheckBox.Text = "Editing content types and columns"
        Me.EditContentTypesCheckBox.UseVisualStyleBackColor = True
        '
        'DeleteRestoreCheckBox
        '
        Me.DeleteRestoreCheckBox.AutoSize = True
        Me.DeleteRestoreCheckBox.Location = New System.Drawing.Point(10, 145)
        Me.DeleteRestoreCheckBox.Name = "chkDeleteandRestore"
        Me.DeleteRestoreCheckBox.Size = New System.Drawing.Size(150, 17)
        Me.DeleteRestoreCheckBox.TabIndex = 40
        Me.DeleteRestoreCheckBox.Text = "Deleting or restoring items "
        Me.DeleteRestoreCheckBox.UseVisualStyleBackColor = True
        '
        'CopyMoveCheckBox
        '
        Me.CopyMoveCheckBox.AutoSize = True
        Me.CopyMoveCheckBox.Location = New System.Drawing.Point(10, 127)
        Me.CopyMoveCheckBox.Name = "chkCopyandMove"
        Me.CopyMoveCheckBox.Size = New System.Drawing.Size(282, 17)
        Me.CopyMoveCheckBox.TabIndex = 39
        Me.CopyMoveCheckBox.Text = "Moving or copying items to another location in the site "
        Me.CopyMoveCheckBox.UseVisualStyleBackColor = True
        '
        'CheckInOutCheckBox
        '
        Me.CheckInOutCheckBox.AutoSize = True
        Me.CheckInOutCheckBox.Location = New System.Drawing.Point(10, 109)
        Me.CheckInOutCheckBox.Name = "chkCheckInandOut"
        Me.CheckInOutCheckBox.Size = New System.Drawing.Size(189, 17)
        Me.CheckInOutCheckBox.TabIndex = 38
        Me.CheckInOutCheckBox.Text = "Checking out or checking in items "
        Me.CheckInOutCheckBox.UseVisualStyleBackColor = True
        '
        'ViewCheckBox
        '
        Me.ViewCheckBox.AutoSize = True
        Me.ViewCheckBox.Location = New System.Drawing.Point(10, 57)
        Me.ViewCheckBox.Name = "chkView"
        Me.ViewCheckBox.Size = New System.Drawing.Size(265, 17)
        Me.ViewCheckBox.TabIndex = 36
        Me.ViewCheckBox.Text = "Opening or downloading documents, viewing items"
        Me.ViewCheckBox.UseVisualStyleBackColor = True
        '
        'DocumentsLabel
        '
        Me.DocumentsLabel.AutoSize = True
        Me.DocumentsLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DocumentsLabel.Location = New System.Drawing.Point(7, 35)
        Me.DocumentsLabel.Name = "Label5"
        Me.DocumentsLabel.Size = New System.Drawing.Size(135, 13)
        Me.DocumentsLabel.TabIndex = 34
        Me.DocumentsLabel.Text = "Documents and Items "
        '
        'AuditLogTrimmingPage
        '
        Me.AuditLogTrimmingPage.AccessibleName = ""
        Me.AuditLogTrimmingPage.Controls.Add(Me.TrimmingOptionLabel)
        Me.AuditLogTrimmingPage.Controls.Add(Me.TrimmingPanel)
        Me.AuditLogTrimmingPage.Controls.Add(Me.TrimOptionsPanel)
        Me.AuditLogTrimmingPage.Location = New System.Drawing.Point(4, 22)
        Me.AuditLogTrimmingPage.Name = "AuditLogTrimmingTab"
        Me.AuditLogTrimmingPage.Padding = New System.Windows.Forms.Padding(3)
        Me.AuditLogTrimmingPage.Size = New System.Drawing.Size(475, 166)
        Me.AuditLogTrimmingPage.TabIndex = 1
        Me.AuditLogTrimmingPage.Text = "Audit Log Trimming"
        Me.AuditLogTrimmingPage.UseVisualStyleBackColor = True
        '
        'SpacerLabel
        '
        Me.SpacerLabel.AutoSize = True
        Me.SpacerLabel.Location = New System.Drawing.Point(18, 427)
        Me.SpacerLabel.Name = "Label1"
        Me.SpacerLabel.Size = New System.Drawing.Size(16, 13)
        Me.SpacerLabel.TabIndex = 8
        Me.SpacerLabel.Text = "   "
        '
        'ApplyToAllCheckBox
        '
        Me.ApplyToAllCheckBox.AutoSize = True
        Me.ApplyToAllCheckBox.Enabled = False
        Me.ApplyToAllCheckBox.Location = New System.Drawing.Point(18, 216)
        Me.ApplyToAllCheckBox.Name = "configureAllURLCheckBox"
        Me.ApplyToAllCheckBox.Size = New System.Drawing.Size(77, 17)
        Me.ApplyToAllCheckBox.TabIndex = 37
        Me.ApplyToAllCheckBox.Text = "Apply to a&ll"
        Me.ApplyToAllCheckBox.UseVisualStyleBackColor = True
        '
        'AuditSettingsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.ApplyToAllCheckBox)
        Me.Controls.Add(Me.SpacerLabel)
        Me.Controls.Add(Me.AuditEventsTabControl)
        Me.Controls.Add(Me.SiteGroupBox)
        Me.Controls.Add(Me.HeaderLabel)
        Me.Controls.Add(Me.UrlsTabControl)
        Me.Controls.Add(Me.GetAuditInfoButton)
        Me.Controls.Add(Me.RemoveButton)
        Me.Name = "AuditSettingsView"
        Me.Size = New System.Drawing.Size(524, 456)
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UrlsTabControl.ResumeLayout(False)
        Me.UrlsPage.ResumeLayout(False)
        Me.UrlsPage.PerformLayout()
        Me.ConfiguredUrlsPage.ResumeLayout(False)
        Me.TrimmingPanel.ResumeLayout(False)
        Me.TrimmingPanel.PerformLayout()
        Me.TrimOptionsPanel.ResumeLayout(False)
        Me.TrimOptionsPanel.PerformLayout()
        Me.AuditEventsTabControl.ResumeLayout(False)
        Me.EventsToAuditPage.ResumeLayout(False)
        Me.EventsToAuditPage.PerformLayout()
        Me.AuditLogTrimmingPage.ResumeLayout(False)
        Me.AuditLogTrimmingPage.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SiteGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents UrlsTabControl As System.Windows.Forms.TabControl
    Friend WithEvents UrlsPage As System.Windows.Forms.TabPage
    Friend WithEvents UrlListBox As System.Windows.Forms.ListBox
    Friend WithEvents ConfiguredUrlsPage As System.Windows.Forms.TabPage
    Friend WithEvents ConfiguredUrlListBox As System.Windows.Forms.ListBox
    Friend WithEvents GetAuditInfoButton As System.Windows.Forms.Button
    Friend WithEvents RemoveButton As System.Windows.Forms.Button
    Friend WithEvents UrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents AddButton As System.Windows.Forms.Button
    Friend WithEvents UrlLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents TrimmingOptionLabel As System.Windows.Forms.Label
    Friend WithEvents TrimYesRadio As System.Windows.Forms.RadioButton
    Friend WithEvents TrimNoRadio As System.Windows.Forms.RadioButton
    Friend WithEvents RetentionLabel As System.Windows.Forms.Label
    Friend WithEvents TrimmingPanel As System.Windows.Forms.Panel
    Friend WithEvents BrowseReportStoreButton As System.Windows.Forms.Button
    Friend WithEvents ReportStoreTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ReportStoreLabel As System.Windows.Forms.Label
    Friend WithEvents RetentionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TrimOptionsPanel As System.Windows.Forms.Panel
    Friend WithEvents AuditEventsTabControl As System.Windows.Forms.TabControl
    Friend WithEvents EventsToAuditPage As System.Windows.Forms.TabPage
    Friend WithEvents AuditLogTrimmingPage As System.Windows.Forms.TabPage
    Friend WithEvents OverwriteRadio As System.Windows.Forms.RadioButton
    Friend WithEvents DoNotOverwriteRadio As System.Windows.Forms.RadioButton
    Friend WithEvents ViewLabel As System.Windows.Forms.Label
    Friend WithEvents EditItemsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ListsLibrariesLabel As System.Windows.Forms.Label
    Friend WithEvents PermissionsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SearchCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents EditContentTypesCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DeleteRestoreCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CopyMoveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CheckInOutCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ViewCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DocumentsLabel As System.Windows.Forms.Label
    Friend WithEvents SpacerLabel As System.Windows.Forms.Label
    Friend WithEvents ApplyToAllCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents BrowseUrlButton As System.Windows.Forms.Button
End Class
