<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ListScopeUrlPage
    Inherits WizardTypes.ReportPageBase

    'UserControl overrides dispose to clean up the component list.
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
        Me.LibraryPanel = New System.Windows.Forms.Panel
        Me.OdbcPanel = New System.Windows.Forms.Panel
        Me.OdbcIconPanel = New System.Windows.Forms.Panel
        Me.OdbcPictureBox = New System.Windows.Forms.PictureBox
        Me.OdbcPrerequisiteLabel = New System.Windows.Forms.Label
        Me.OverallPanel = New System.Windows.Forms.Panel
        Me.UserSelectionPanel = New System.Windows.Forms.Panel
        Me.RemoveUserButton = New System.Windows.Forms.Button
        Me.SelectionBackgroundPicture = New System.Windows.Forms.PictureBox
        Me.UsersListBox = New System.Windows.Forms.ListBox
        Me.SelectedUsersRadioButton = New System.Windows.Forms.RadioButton
        Me.AllUsersRadioButton = New System.Windows.Forms.RadioButton
        Me.UsersGroupsLabel = New System.Windows.Forms.Label
        Me.LoadUsersButton = New System.Windows.Forms.Button
        Me.MetadataPanel = New System.Windows.Forms.Panel
        Me.ViewNameLabel = New System.Windows.Forms.Label
        Me.MetadataNameComboBox = New System.Windows.Forms.ComboBox
        Me.MetadataFormatComboBox = New System.Windows.Forms.ComboBox
        Me.MetadataLabel = New System.Windows.Forms.Label
        Me.ReloadMetadataButton = New System.Windows.Forms.Button
        Me.AllListsSubSitesRadioButton = New System.Windows.Forms.RadioButton
        Me.AllListsConnectedSiteRadioButton = New System.Windows.Forms.RadioButton
        Me.ListTypePanel = New System.Windows.Forms.Panel
        Me.GetListTypesButton = New System.Windows.Forms.Button
        Me.ListTypeComboBox = New System.Windows.Forms.ComboBox
        Me.ListTypeLabel = New System.Windows.Forms.Label
        Me.ListUrlComboBox = New System.Windows.Forms.ComboBox
        Me.ScopeLabel = New System.Windows.Forms.Label
        Me.ListUrlExampleLabel = New System.Windows.Forms.Label
        Me.ConnectedListOnlyRadioButton = New System.Windows.Forms.RadioButton
        Me.BrowseListButton = New System.Windows.Forms.Button
        Me.SharePointUrlLabel = New System.Windows.Forms.Label
        Me.DateRangePanel = New System.Windows.Forms.Panel
        Me.DateRangeInnerPanel = New System.Windows.Forms.Panel
        Me.DateForPanel = New System.Windows.Forms.Panel
        Me.DaysLabel = New System.Windows.Forms.Label
        Me.DaysPanel = New System.Windows.Forms.Panel
        Me.NumberOfDaysTextBox = New System.Windows.Forms.TextBox
        Me.CustomDatePanel = New System.Windows.Forms.Panel
        Me.EndDatePicker = New System.Windows.Forms.DateTimePicker
        Me.EndDateLabel = New System.Windows.Forms.Label
        Me.StartDatePicker = New System.Windows.Forms.DateTimePicker
        Me.StartDateLabel = New System.Windows.Forms.Label
        Me.DateRangeComboBox = New System.Windows.Forms.ComboBox
        Me.DurationLabel = New System.Windows.Forms.Label
        Me.ListReportNameLabel = New System.Windows.Forms.Label
        Me.ReportNameCaptionLabel = New System.Windows.Forms.Label
        Me.ValidationErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.LibraryPanel.SuspendLayout()
        Me.OdbcPanel.SuspendLayout()
        CType(Me.OdbcPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.OverallPanel.SuspendLayout()
        Me.UserSelectionPanel.SuspendLayout()
        CType(Me.SelectionBackgroundPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MetadataPanel.SuspendLayout()
        Me.ListTypePanel.SuspendLayout()
        Me.DateRangePanel.SuspendLayout()
        Me.DateRangeInnerPanel.SuspendLayout()
        Me.DateForPanel.SuspendLayout()
        Me.DaysPanel.SuspendLayout()
        Me.CustomDatePanel.SuspendLayout()
        CType(Me.ValidationErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LibraryPanel
        '
        Me.LibraryPanel.Controls.Add(Me.OdbcPanel)
        Me.LibraryPanel.Controls.Add(Me.OverallPanel)
        Me.LibraryPanel.Controls.Add(Me.DateRangePanel)
        Me.LibraryPanel.Controls.Add(Me.ListReportNameLabel)
        Me.LibraryPanel.Controls.Add(Me.ReportNameCaptionLabel)
        Me.LibraryPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LibraryPanel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LibraryPanel.Location = New System.Drawing.Point(0, 0)
        Me.LibraryPanel.Name = "pnlLibrary"
        Me.LibraryPanel.Size = New System.Drawing.Size(534, 406)
        Me.LibraryPanel.TabIndex = 0
        '
        'OdbcPanel
        '
        Me.OdbcPanel.BackColor = System.Drawing.SystemColors.Control
        Me.OdbcPanel.Controls.Add(Me.OdbcIconPanel)
        Me.OdbcPanel.Controls.Add(Me.OdbcPictureBox)
        Me.OdbcPanel.Controls.Add(Me.OdbcPrerequisiteLabel)
        Me.OdbcPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.OdbcPanel.Location = New System.Drawing.Point(0, 387)
        Me.OdbcPanel.Name = "pnlOdbc"
        Me.OdbcPanel.Size = New System.Drawing.Size(534, 19)
        Me.OdbcPanel.TabIndex = 43
        Me.OdbcPanel.Visible = False
        '
        'OdbcIconPanel
        '
        Me.OdbcIconPanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.OdbcIconPanel.Location = New System.Drawing.Point(0, 0)
        Me.OdbcIconPanel.Name = "Panel1"
        Me.OdbcIconPanel.Size = New System.Drawing.Size(17, 19)
        Me.OdbcIconPanel.TabIndex = 42
        '
        'OdbcPictureBox
        '
        Me.OdbcPictureBox.Image = My.Resources.Resources.image2
        Me.OdbcPictureBox.Location = New System.Drawing.Point(18, 0)
        Me.OdbcPictureBox.Name = "PictureBox2"
        Me.OdbcPictureBox.Size = New System.Drawing.Size(19, 17)
        Me.OdbcPictureBox.TabIndex = 3
        Me.OdbcPictureBox.TabStop = False
        '
        'OdbcPrerequisiteLabel
        '
        Me.OdbcPrerequisiteLabel.AutoSize = True
        Me.OdbcPrerequisiteLabel.BackColor = System.Drawing.SystemColors.Control
        Me.OdbcPrerequisiteLabel.Location = New System.Drawing.Point(40, 3)
        Me.OdbcPrerequisiteLabel.Name = "Label3"
        Me.OdbcPrerequisiteLabel.Size = New System.Drawing.Size(418, 13)
        Me.OdbcPrerequisiteLabel.TabIndex = 30
        Me.OdbcPrerequisiteLabel.Text = "Prerequisite: ODBC logging and Custom logging roles must be added to this comput" & _
            "er."
        '
        'OverallPanel
        '
        Me.OverallPanel.Controls.Add(Me.UserSelectionPanel)
        Me.OverallPanel.Controls.Add(Me.MetadataPanel)
        Me.OverallPanel.Controls.Add(Me.AllListsSubSitesRadioButton)
        Me.OverallPanel.Controls.Add(Me.AllListsConnectedSiteRadioButton)
        Me.OverallPanel.Controls.Add(Me.ListTypePanel)
        Me.OverallPanel.Controls.Add(Me.ListUrlComboBox)
        Me.OverallPanel.Controls.Add(Me.ScopeLabel)
        Me.OverallPanel.Controls.Add(Me.ListUrlExampleLabel)
        Me.OverallPanel.Controls.Add(Me.ConnectedListOnlyRadioButton)
        Me.OverallPanel.Controls.Add(Me.BrowseListButton)
        Me.OverallPanel.Controls.Add(Me.SharePointUrlLabel)
        Me.OverallPanel.Location = New System.Drawing.Point(1, 72)
        Me.OverallPanel.Name = "pnloverall"
        Me.OverallPanel.Size = New System.Drawing.Size(531, 309)
        Me.OverallPanel.TabIndex = 2
        '
        'UserSelectionPanel
        '
        Me.UserSelectionPanel.Controls.Add(Me.RemoveUserButton)
        Me.UserSelectionPanel.Controls.Add(Me.SelectionBackgroundPicture)
        Me.UserSelectionPanel.Controls.Add(Me.UsersListBox)
        Me.UserSelectionPanel.Controls.Add(Me.SelectedUsersRadioButton)
        Me.UserSelectionPanel.Controls.Add(Me.AllUsersRadioButton)
        Me.UserSelectionPanel.Controls.Add(Me.UsersGroupsLabel)
        Me.UserSelectionPanel.Controls.Add(Me.LoadUsersButton)
        Me.UserSelectionPanel.Location = New System.Drawing.Point(3, 132)
        Me.UserSelectionPanel.Name = "UserSelectionPanel"
        Me.UserSelectionPanel.Size = New System.Drawing.Size(520, 173)
        Me.UserSelectionPanel.TabIndex = 9
        Me.UserSelectionPanel.Visible = False
        '
        'RemoveUserButton
        '
        Me.RemoveUserButton.Enabled = False
        Me.RemoveUserButton.Location = New System.Drawing.Point(444, 63)
        Me.RemoveUserButton.Name = "RemoveButton"
        Me.RemoveUserButton.Size = New System.Drawing.Size(75, 23)
        Me.RemoveUserButton.TabIndex = 4
        Me.RemoveUserButton.Text = "&Remove"
        Me.RemoveUserButton.UseVisualStyleBackColor = True
        '
        'SelectionBackgroundPicture
        '
        Me.SelectionBackgroundPicture.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.SelectionBackgroundPicture.Location = New System.Drawing.Point(124, 61)
        Me.SelectionBackgroundPicture.Name = "PictureBox1"
        Me.SelectionBackgroundPicture.Size = New System.Drawing.Size(315, 108)
        Me.SelectionBackgroundPicture.TabIndex = 16
        Me.SelectionBackgroundPicture.TabStop = False
        '
        'UsersListBox
        '
        Me.UsersListBox.Enabled = False
        Me.UsersListBox.FormattingEnabled = True
        Me.UsersListBox.Location = New System.Drawing.Point(126, 61)
        Me.UsersListBox.Name = "UsersListBox"
        Me.UsersListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.UsersListBox.Size = New System.Drawing.Size(312, 108)
        Me.UsersListBox.TabIndex = 4
        '
        'SelectedUsersRadioButton
        '
        Me.SelectedUsersRadioButton.AutoSize = True
        Me.SelectedUsersRadioButton.Location = New System.Drawing.Point(100, 35)
        Me.SelectedUsersRadioButton.Name = "SelectedUsers"
        Me.SelectedUsersRadioButton.Size = New System.Drawing.Size(132, 17)
        Me.SelectedUsersRadioButton.TabIndex = 2
        Me.SelectedUsersRadioButton.Text = "Selected users/groups"
        Me.SelectedUsersRadioButton.UseVisualStyleBackColor = True
        '
        'AllUsersRadioButton
        '
        Me.AllUsersRadioButton.AutoSize = True
        Me.AllUsersRadioButton.Checked = True
        Me.AllUsersRadioButton.Location = New System.Drawing.Point(99, 10)
        Me.AllUsersRadioButton.Name = "AllUsersRadioButton"
        Me.AllUsersRadioButton.Size = New System.Drawing.Size(102, 17)
        Me.AllUsersRadioButton.TabIndex = 1
        Me.AllUsersRadioButton.TabStop = True
        Me.AllUsersRadioButton.Text = "All users/groups"
        Me.AllUsersRadioButton.UseVisualStyleBackColor = True
        '
        'UsersGroupsLabel
        '
        Me.UsersGroupsLabel.AutoSize = True
        Me.UsersGroupsLabel.Location = New System.Drawing.Point(19, 10)
        Me.UsersGroupsLabel.Name = "Label1"
        Me.UsersGroupsLabel.Size = New System.Drawing.Size(76, 13)
        Me.UsersGroupsLabel.TabIndex = 0
        Me.UsersGroupsLabel.Text = "U&sers/Groups:"
        '
        'LoadUsersButton
        '
        Me.LoadUsersButton.Location = New System.Drawing.Point(235, 31)
        Me.LoadUsersButton.Name = "LoadUsersButton"
        Me.LoadUsersButton.Size = New System.Drawing.Size(131, 25)
        Me.LoadUsersButton.TabIndex = 3
        Me.LoadUsersButton.Text = "&Load users/groups..."
        Me.LoadUsersButton.UseVisualStyleBackColor = True
        '
        'MetadataPanel
        '
        Me.MetadataPanel.Controls.Add(Me.ViewNameLabel)
        Me.MetadataPanel.Controls.Add(Me.MetadataNameComboBox)
        Me.MetadataPanel.Controls.Add(Me.MetadataFormatComboBox)
        Me.MetadataPanel.Controls.Add(Me.MetadataLabel)
        Me.MetadataPanel.Controls.Add(Me.ReloadMetadataButton)
        Me.MetadataPanel.Location = New System.Drawing.Point(0, 184)
        Me.MetadataPanel.Name = "MetadataPanel"
        Me.MetadataPanel.Size = New System.Drawing.Size(507, 58)
        Me.MetadataPanel.TabIndex = 8
        '
        'ViewNameLabel
        '
        Me.ViewNameLabel.AutoSize = True
        Me.ViewNameLabel.Location = New System.Drawing.Point(66, 35)
        Me.ViewNameLabel.Name = "ViewNameLabel"
        Me.ViewNameLabel.Size = New System.Drawing.Size(38, 13)
        Me.ViewNameLabel.TabIndex = 2
        Me.ViewNameLabel.Text = "Nam&e:"
        '
        'MetadataNameComboBox
        '
        Me.MetadataNameComboBox.FormattingEnabled = True
        Me.MetadataNameComboBox.Location = New System.Drawing.Point(110, 32)
        Me.MetadataNameComboBox.Name = "GetViewOrTypesComboBox"
        Me.MetadataNameComboBox.Size = New System.Drawing.Size(204, 21)
        Me.MetadataNameComboBox.TabIndex = 3
        '
        'MetadataFormatComboBox
        '
        Me.MetadataFormatComboBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MetadataFormatComboBox.Items.AddRange(New Object() {"View", "Content Type"})
        Me.MetadataFormatComboBox.Location = New System.Drawing.Point(110, 5)
        Me.MetadataFormatComboBox.Name = "MetadataFormatCmbBox"
        Me.MetadataFormatComboBox.Size = New System.Drawing.Size(204, 21)
        Me.MetadataFormatComboBox.TabIndex = 1
        '
        'MetadataLabel
        '
        Me.MetadataLabel.AutoSize = True
        Me.MetadataLabel.Location = New System.Drawing.Point(5, 9)
        Me.MetadataLabel.Name = "MetadataLabel"
        Me.MetadataLabel.Size = New System.Drawing.Size(99, 13)
        Me.MetadataLabel.TabIndex = 0
        Me.MetadataLabel.Text = "&Metadata Settings:"
        '
        'ReloadMetadataButton
        '
        Me.ReloadMetadataButton.Location = New System.Drawing.Point(324, 32)
        Me.ReloadMetadataButton.Name = "GetMetadataViewOrContenetTypeButton"
        Me.ReloadMetadataButton.Size = New System.Drawing.Size(58, 21)
        Me.ReloadMetadataButton.TabIndex = 4
        Me.ReloadMetadataButton.Text = "&Reload"
        Me.ReloadMetadataButton.UseVisualStyleBackColor = True
        Me.ReloadMetadataButton.Visible = False
        '
        'AllListsSubSitesRadioButton
        '
        Me.AllListsSubSitesRadioButton.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AllListsSubSitesRadioButton.Location = New System.Drawing.Point(108, 58)
        Me.AllListsSubSitesRadioButton.Name = "optAllListsinConnectedandSubSites"
        Me.AllListsSubSitesRadioButton.Size = New System.Drawing.Size(260, 17)
        Me.AllListsSubSitesRadioButton.TabIndex = 3
        Me.AllListsSubSitesRadioButton.Text = "&All lists in the connected site and its sub-sites"
        '
        'AllListsConnectedSiteRadioButton
        '
        Me.AllListsConnectedSiteRadioButton.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AllListsConnectedSiteRadioButton.Location = New System.Drawing.Point(108, 31)
        Me.AllListsConnectedSiteRadioButton.Name = "optAllListsintheConnectedSite"
        Me.AllListsConnectedSiteRadioButton.Size = New System.Drawing.Size(174, 17)
        Me.AllListsConnectedSiteRadioButton.TabIndex = 2
        Me.AllListsConnectedSiteRadioButton.Text = "All lists in the co&nnected site"
        '
        'ListTypePanel
        '
        Me.ListTypePanel.Controls.Add(Me.GetListTypesButton)
        Me.ListTypePanel.Controls.Add(Me.ListTypeComboBox)
        Me.ListTypePanel.Controls.Add(Me.ListTypeLabel)
        Me.ListTypePanel.Location = New System.Drawing.Point(50, 148)
        Me.ListTypePanel.Name = "ListTypePanel"
        Me.ListTypePanel.Size = New System.Drawing.Size(401, 30)
        Me.ListTypePanel.TabIndex = 7
        '
        'GetListTypesButton
        '
        Me.GetListTypesButton.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GetListTypesButton.Location = New System.Drawing.Point(268, 3)
        Me.GetListTypesButton.Name = "cmdListTypes"
        Me.GetListTypesButton.Size = New System.Drawing.Size(110, 24)
        Me.GetListTypesButton.TabIndex = 2
        Me.GetListTypesButton.Text = "&Get List Types"
        '
        'ListTypeComboBox
        '
        Me.ListTypeComboBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListTypeComboBox.Items.AddRange(New Object() {"All"})
        Me.ListTypeComboBox.Location = New System.Drawing.Point(58, 3)
        Me.ListTypeComboBox.Name = "cmbListTypes"
        Me.ListTypeComboBox.Size = New System.Drawing.Size(204, 21)
        Me.ListTypeComboBox.TabIndex = 1
        Me.ListTypeComboBox.Text = "dfh"
        '
        'ListTypeLabel
        '
        Me.ListTypeLabel.AutoSize = True
        Me.ListTypeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListTypeLabel.Location = New System.Drawing.Point(7, 5)
        Me.ListTypeLabel.Name = "lblListType"
        Me.ListTypeLabel.Size = New System.Drawing.Size(52, 13)
        Me.ListTypeLabel.TabIndex = 0
        Me.ListTypeLabel.Text = "&List type:"
        '
        'ListUrlComboBox
        '
        Me.ListUrlComboBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.ListUrlComboBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList
        Me.ListUrlComboBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListUrlComboBox.Location = New System.Drawing.Point(108, 92)
        Me.ListUrlComboBox.Name = "cmbListURL"
        Me.ListUrlComboBox.Size = New System.Drawing.Size(341, 21)
        Me.ListUrlComboBox.TabIndex = 5
        '
        'ScopeLabel
        '
        Me.ScopeLabel.AutoSize = True
        Me.ScopeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScopeLabel.Location = New System.Drawing.Point(66, 4)
        Me.ScopeLabel.Name = "lblListScope"
        Me.ScopeLabel.Size = New System.Drawing.Size(40, 13)
        Me.ScopeLabel.TabIndex = 20
        Me.ScopeLabel.Text = "Scope:"
        '
        'ListUrlExampleLabel
        '
        Me.ListUrlExampleLabel.AutoSize = True
        Me.ListUrlExampleLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListUrlExampleLabel.Location = New System.Drawing.Point(107, 116)
        Me.ListUrlExampleLabel.Name = "lblListEx"
        Me.ListUrlExampleLabel.Size = New System.Drawing.Size(226, 13)
        Me.ListUrlExampleLabel.TabIndex = 28
        Me.ListUrlExampleLabel.Text = "e.g. http://Server Name/Site Name/List Name"
        '
        'ConnectedListOnlyRadioButton
        '
        Me.ConnectedListOnlyRadioButton.Checked = True
        Me.ConnectedListOnlyRadioButton.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConnectedListOnlyRadioButton.Location = New System.Drawing.Point(108, 4)
        Me.ConnectedListOnlyRadioButton.Name = "optConnectedListOnly"
        Me.ConnectedListOnlyRadioButton.Size = New System.Drawing.Size(118, 18)
        Me.ConnectedListOnlyRadioButton.TabIndex = 1
        Me.ConnectedListOnlyRadioButton.TabStop = True
        Me.ConnectedListOnlyRadioButton.Text = "Connected list &only"
        '
        'BrowseListButton
        '
        Me.BrowseListButton.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BrowseListButton.Location = New System.Drawing.Point(455, 92)
        Me.BrowseListButton.Name = "cmdBrowseList"
        Me.BrowseListButton.Size = New System.Drawing.Size(27, 22)
        Me.BrowseListButton.TabIndex = 6
        Me.BrowseListButton.Text = "..."
        Me.BrowseListButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SharePointUrlLabel
        '
        Me.SharePointUrlLabel.AutoSize = True
        Me.SharePointUrlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SharePointUrlLabel.Location = New System.Drawing.Point(23, 95)
        Me.SharePointUrlLabel.Name = "lblListURL"
        Me.SharePointUrlLabel.Size = New System.Drawing.Size(85, 13)
        Me.SharePointUrlLabel.TabIndex = 4
        Me.SharePointUrlLabel.Text = "SharePoint &URL:"
        '
        'DateRangePanel
        '
        Me.DateRangePanel.Controls.Add(Me.DateRangeInnerPanel)
        Me.DateRangePanel.Controls.Add(Me.DateRangeComboBox)
        Me.DateRangePanel.Controls.Add(Me.DurationLabel)
        Me.DateRangePanel.Location = New System.Drawing.Point(49, 31)
        Me.DateRangePanel.Name = "pnldaterange"
        Me.DateRangePanel.Size = New System.Drawing.Size(504, 38)
        Me.DateRangePanel.TabIndex = 1
        '
        'DateRangeInnerPanel
        '
        Me.DateRangeInnerPanel.Controls.Add(Me.DateForPanel)
        Me.DateRangeInnerPanel.Controls.Add(Me.CustomDatePanel)
        Me.DateRangeInnerPanel.Location = New System.Drawing.Point(170, 2)
        Me.DateRangeInnerPanel.Name = "Panel2"
        Me.DateRangeInnerPanel.Size = New System.Drawing.Size(304, 34)
        Me.DateRangeInnerPanel.TabIndex = 79
        '
        'DateForPanel
        '
        Me.DateForPanel.Controls.Add(Me.DaysLabel)
        Me.DateForPanel.Controls.Add(Me.DaysPanel)
        Me.DateForPanel.Location = New System.Drawing.Point(8, 4)
        Me.DateForPanel.Name = "pnlDateFor"
        Me.DateForPanel.Size = New System.Drawing.Size(77, 27)
        Me.DateForPanel.TabIndex = 75
        '
        'DaysLabel
        '
        Me.DaysLabel.AutoSize = True
        Me.DaysLabel.Location = New System.Drawing.Point(48, 6)
        Me.DaysLabel.Name = "lblDays"
        Me.DaysLabel.Size = New System.Drawing.Size(30, 13)
        Me.DaysLabel.TabIndex = 79
        Me.DaysLabel.Text = "days"
        '
        'DaysPanel
        '
        Me.DaysPanel.Controls.Add(Me.NumberOfDaysTextBox)
        Me.DaysPanel.Location = New System.Drawing.Point(2, 2)
        Me.DaysPanel.Name = "Panelfor"
        Me.DaysPanel.Size = New System.Drawing.Size(43, 22)
        Me.DaysPanel.TabIndex = 78
        '
        'NumberOfDaysTextBox
        '
        Me.NumberOfDaysTextBox.Location = New System.Drawing.Point(4, 1)
        Me.NumberOfDaysTextBox.MaxLength = 6
        Me.NumberOfDaysTextBox.Name = "txt_N_Days"
        Me.NumberOfDaysTextBox.Size = New System.Drawing.Size(31, 21)
        Me.NumberOfDaysTextBox.TabIndex = 1
        Me.NumberOfDaysTextBox.Text = "30"
        '
        'CustomDatePanel
        '
        Me.CustomDatePanel.Controls.Add(Me.EndDatePicker)
        Me.CustomDatePanel.Controls.Add(Me.EndDateLabel)
        Me.CustomDatePanel.Controls.Add(Me.StartDatePicker)
        Me.CustomDatePanel.Controls.Add(Me.StartDateLabel)
        Me.CustomDatePanel.Location = New System.Drawing.Point(100, 1)
        Me.CustomDatePanel.Name = "pnlcustomdate"
        Me.CustomDatePanel.Size = New System.Drawing.Size(25, 30)
        Me.CustomDatePanel.TabIndex = 72
        '
        'EndDatePicker
        '
        Me.EndDatePicker.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.EndDatePicker.Location = New System.Drawing.Point(202, 7)
        Me.EndDatePicker.Name = "EndDatePicker"
        Me.EndDatePicker.Size = New System.Drawing.Size(79, 21)
        Me.EndDatePicker.TabIndex = 4
        '
        'EndDateLabel
        '
        Me.EndDateLabel.AutoSize = True
        Me.EndDateLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EndDateLabel.Location = New System.Drawing.Point(145, 11)
        Me.EndDateLabel.Name = "lblenddate"
        Me.EndDateLabel.Size = New System.Drawing.Size(55, 13)
        Me.EndDateLabel.TabIndex = 3
        Me.EndDateLabel.Text = "&End Date:"
        '
        'StartDatePicker
        '
        Me.StartDatePicker.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.StartDatePicker.Location = New System.Drawing.Point(64, 6)
        Me.StartDatePicker.Name = "StartDatePicker"
        Me.StartDatePicker.Size = New System.Drawing.Size(79, 21)
        Me.StartDatePicker.TabIndex = 2
        Me.StartDatePicker.Value = New Date(2014, 3, 31, 0, 0, 0, 0)
        '
        'StartDateLabel
        '
        Me.StartDateLabel.AutoSize = True
        Me.StartDateLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StartDateLabel.Location = New System.Drawing.Point(3, 11)
        Me.StartDateLabel.Name = "lblstartdate"
        Me.StartDateLabel.Size = New System.Drawing.Size(61, 13)
        Me.StartDateLabel.TabIndex = 0
        Me.StartDateLabel.Text = "S&tart Date:"
        '
        'DateRangeComboBox
        '
        Me.DateRangeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DateRangeComboBox.FormattingEnabled = True
        Me.DateRangeComboBox.Items.AddRange(New Object() {"Today", "Yesterday", "This Week", "Last Week", "Last N Days", "Custom Date"})
        Me.DateRangeComboBox.Location = New System.Drawing.Point(64, 6)
        Me.DateRangeComboBox.Name = "cmb_N_Days"
        Me.DateRangeComboBox.Size = New System.Drawing.Size(99, 21)
        Me.DateRangeComboBox.TabIndex = 1
        '
        'DurationLabel
        '
        Me.DurationLabel.AutoSize = True
        Me.DurationLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DurationLabel.Location = New System.Drawing.Point(7, 11)
        Me.DurationLabel.Name = "lblduration"
        Me.DurationLabel.Size = New System.Drawing.Size(52, 13)
        Me.DurationLabel.TabIndex = 0
        Me.DurationLabel.Text = "&Duration:"
        '
        'ListReportNameLabel
        '
        Me.ListReportNameLabel.AutoSize = True
        Me.ListReportNameLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListReportNameLabel.Location = New System.Drawing.Point(109, 15)
        Me.ListReportNameLabel.Name = "lblListReportName"
        Me.ListReportNameLabel.Size = New System.Drawing.Size(0, 13)
        Me.ListReportNameLabel.TabIndex = 1
        '
        'ReportNameCaptionLabel
        '
        Me.ReportNameCaptionLabel.AutoSize = True
        Me.ReportNameCaptionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameCaptionLabel.Location = New System.Drawing.Point(37, 15)
        Me.ReportNameCaptionLabel.Name = "lblListReport"
        Me.ReportNameCaptionLabel.Size = New System.Drawing.Size(74, 13)
        Me.ReportNameCaptionLabel.TabIndex = 0
        Me.ReportNameCaptionLabel.Text = "Report Name:"
        '
        'ValidationErrorProvider
        '
        Me.ValidationErrorProvider.ContainerControl = Me
        '
        'ListScopeUrlPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.LibraryPanel)
        Me.Description = "Select a scope. Enter a valid URL or click '...' to choose a URL. Click 'Finish' " & _
            "button."
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "ListScopeURLPage"
        Me.Size = New System.Drawing.Size(534, 406)
        Me.Title = "Specify Scope and URL"
        Me.LibraryPanel.ResumeLayout(False)
        Me.LibraryPanel.PerformLayout()
        Me.OdbcPanel.ResumeLayout(False)
        Me.OdbcPanel.PerformLayout()
        CType(Me.OdbcPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.OverallPanel.ResumeLayout(False)
        Me.OverallPanel.PerformLayout()
        Me.UserSelectionPanel.ResumeLayout(False)
        Me.UserSelectionPanel.PerformLayout()
        CType(Me.SelectionBackgroundPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MetadataPanel.ResumeLayout(False)
        Me.MetadataPanel.PerformLayout()
        Me.ListTypePanel.ResumeLayout(False)
        Me.ListTypePanel.PerformLayout()
        Me.DateRangePanel.ResumeLayout(False)
        Me.DateRangePanel.PerformLayout()
        Me.DateRangeInnerPanel.ResumeLayout(False)
        Me.DateForPanel.ResumeLayout(False)
        Me.DateForPanel.PerformLayout()
        Me.DaysPanel.ResumeLayout(False)
        Me.DaysPanel.PerformLayout()
        Me.CustomDatePanel.ResumeLayout(False)
        Me.CustomDatePanel.PerformLayout()
        CType(Me.ValidationErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LibraryPanel As System.Windows.Forms.Panel
    Friend WithEvents ListReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents ReportNameCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents DateRangePanel As System.Windows.Forms.Panel
    Friend WithEvents DateRangeInnerPanel As System.Windows.Forms.Panel
    Friend WithEvents DateForPanel As System.Windows.Forms.Panel
    Friend WithEvents DaysLabel As System.Windows.Forms.Label
    Friend WithEvents DaysPanel As System.Windows.Forms.Panel
    Friend WithEvents NumberOfDaysTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CustomDatePanel As System.Windows.Forms.Panel
    Friend WithEvents EndDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents EndDateLabel As System.Windows.Forms.Label
    Friend WithEvents StartDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents StartDateLabel As System.Windows.Forms.Label
    Friend WithEvents DateRangeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents DurationLabel As System.Windows.Forms.Label
    Friend WithEvents OverallPanel As System.Windows.Forms.Panel
    Friend WithEvents UserSelectionPanel As System.Windows.Forms.Panel
    Friend WithEvents RemoveUserButton As System.Windows.Forms.Button
    Friend WithEvents SelectionBackgroundPicture As System.Windows.Forms.PictureBox
    Friend WithEvents UsersListBox As System.Windows.Forms.ListBox
    Friend WithEvents SelectedUsersRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents AllUsersRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents UsersGroupsLabel As System.Windows.Forms.Label
    Friend WithEvents LoadUsersButton As System.Windows.Forms.Button
    Friend WithEvents MetadataPanel As System.Windows.Forms.Panel
    Friend WithEvents ViewNameLabel As System.Windows.Forms.Label
    Friend WithEvents MetadataNameComboBox As System.Windows.Forms.ComboBox
    Public WithEvents MetadataFormatComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents MetadataLabel As System.Windows.Forms.Label
    Friend WithEvents ReloadMetadataButton As System.Windows.Forms.Button
    Friend WithEvents AllListsSubSitesRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents AllListsConnectedSiteRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents ListTypePanel As System.Windows.Forms.Panel
    Friend WithEvents GetListTypesButton As System.Windows.Forms.Button
    Public WithEvents ListTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents ListTypeLabel As System.Windows.Forms.Label
    Friend WithEvents ListUrlComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents ScopeLabel As System.Windows.Forms.Label
    Friend WithEvents ListUrlExampleLabel As System.Windows.Forms.Label
    Friend WithEvents ConnectedListOnlyRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents BrowseListButton As System.Windows.Forms.Button
    Friend WithEvents SharePointUrlLabel As System.Windows.Forms.Label
    Friend WithEvents OdbcPanel As System.Windows.Forms.Panel
    Friend WithEvents OdbcIconPanel As System.Windows.Forms.Panel
    Friend WithEvents OdbcPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents OdbcPrerequisiteLabel As System.Windows.Forms.Label
    Friend WithEvents ValidationErrorProvider As System.Windows.Forms.ErrorProvider
End Class
