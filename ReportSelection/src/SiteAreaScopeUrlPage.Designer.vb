<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SiteAreaScopeUrlPage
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
        Me.components = New System.ComponentModel.Container
        Me.ScopePanel = New System.Windows.Forms.Panel
        Me.OverallPanel = New System.Windows.Forms.Panel
        Me.UserPanel = New System.Windows.Forms.Panel
        Me.RemoveButton = New System.Windows.Forms.Button
        Me.SelectedUsersOption = New System.Windows.Forms.RadioButton
        Me.AllUsersOption = New System.Windows.Forms.RadioButton
        Me.UserNameLabel = New System.Windows.Forms.Label
        Me.GetUsersButton = New System.Windows.Forms.Button
        Me.UsersList = New System.Windows.Forms.ListBox
        Me.SiteUrlBox = New System.Windows.Forms.ComboBox
        Me.ConnectedAndSubSitesOption = New System.Windows.Forms.RadioButton
        Me.ConnectedSiteOnlyOption = New System.Windows.Forms.RadioButton
        Me.ScopeLabel = New System.Windows.Forms.Label
        Me.ExampleLabel = New System.Windows.Forms.Label
        Me.AllSitesOption = New System.Windows.Forms.RadioButton
        Me.BrowseSiteButton = New System.Windows.Forms.Button
        Me.SiteUrlLabel = New System.Windows.Forms.Label
        Me.DateRangePanel = New System.Windows.Forms.Panel
        Me.DateRangeContainer = New System.Windows.Forms.Panel
        Me.DaysPanel = New System.Windows.Forms.Panel
        Me.DaysLabel = New System.Windows.Forms.Label
        Me.DaysInputPanel = New System.Windows.Forms.Panel
        Me.DaysTextBox = New System.Windows.Forms.TextBox
        Me.CustomDatePanel = New System.Windows.Forms.Panel
        Me.EndDatePicker = New System.Windows.Forms.DateTimePicker
        Me.EndDateLabel = New System.Windows.Forms.Label
        Me.StartDatePicker = New System.Windows.Forms.DateTimePicker
        Me.StartDateLabel = New System.Windows.Forms.Label
        Me.DateRangeSelector = New System.Windows.Forms.ComboBox
        Me.DurationLabel = New System.Windows.Forms.Label
        Me.ReportNameLabel = New System.Windows.Forms.Label
        Me.ReportLabel = New System.Windows.Forms.Label
        Me.ValidationErrors = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.UsersOverlayPicture = New System.Windows.Forms.PictureBox
        Me.OdbcPanel = New System.Windows.Forms.Panel
        Me.OdbcIconPanel = New System.Windows.Forms.Panel
        Me.OdbcIconPicture = New System.Windows.Forms.PictureBox
        Me.OdbcPrerequisiteLabel = New System.Windows.Forms.Label
        Me.ScopePanel.SuspendLayout()
        Me.OverallPanel.SuspendLayout()
        Me.UserPanel.SuspendLayout()
        Me.DateRangePanel.SuspendLayout()
        Me.DateRangeContainer.SuspendLayout()
        Me.DaysPanel.SuspendLayout()
        Me.DaysInputPanel.SuspendLayout()
        Me.CustomDatePanel.SuspendLayout()
        CType(Me.ValidationErrors, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UsersOverlayPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.OdbcPanel.SuspendLayout()
        CType(Me.OdbcIconPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ScopePanel
        '
        Me.ScopePanel.Controls.Add(Me.OdbcPanel)
        Me.ScopePanel.Controls.Add(Me.OverallPanel)
        Me.ScopePanel.Controls.Add(Me.DateRangePanel)
        Me.ScopePanel.Controls.Add(Me.ReportNameLabel)
        Me.ScopePanel.Controls.Add(Me.ReportLabel)
        Me.ScopePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ScopePanel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScopePanel.Location = New System.Drawing.Point(0, 0)
        Me.ScopePanel.Name = "pnlSiteScope"
        Me.ScopePanel.Size = New System.Drawing.Size(671, 402)
        Me.ScopePanel.TabIndex = 0
        '
        'OverallPanel
        '
        Me.OverallPanel.Controls.Add(Me.UserPanel)
        Me.OverallPanel.Controls.Add(Me.SiteUrlBox)
        Me.OverallPanel.Controls.Add(Me.ConnectedAndSubSitesOption)
        Me.OverallPanel.Controls.Add(Me.ConnectedSiteOnlyOption)
        Me.OverallPanel.Controls.Add(Me.ScopeLabel)
        Me.OverallPanel.Controls.Add(Me.ExampleLabel)
        Me.OverallPanel.Controls.Add(Me.AllSitesOption)
        Me.OverallPanel.Controls.Add(Me.BrowseSiteButton)
        Me.OverallPanel.Controls.Add(Me.SiteUrlLabel)
        Me.OverallPanel.Location = New System.Drawing.Point(1, 79)
        Me.OverallPanel.Name = "pnloverall"
        Me.OverallPanel.Size = New System.Drawing.Size(668, 296)
        Me.OverallPanel.TabIndex = 1
        '
        'UserPanel
        '
        Me.UserPanel.Controls.Add(Me.RemoveButton)
        Me.UserPanel.Controls.Add(Me.UsersOverlayPicture)
        Me.UserPanel.Controls.Add(Me.SelectedUsersOption)
        Me.UserPanel.Controls.Add(Me.AllUsersOption)
        Me.UserPanel.Controls.Add(Me.UserNameLabel)
        Me.UserPanel.Controls.Add(Me.GetUsersButton)
        Me.UserPanel.Controls.Add(Me.UsersList)
        Me.UserPanel.Location = New System.Drawing.Point(15, 118)
        Me.UserPanel.Name = "UserPanel"
        Me.UserPanel.Size = New System.Drawing.Size(620, 174)
        Me.UserPanel.TabIndex = 7
        Me.UserPanel.Visible = False
        '
        'RemoveButton
        '
        Me.RemoveButton.Enabled = False
        Me.RemoveButton.Location = New System.Drawing.Point(434, 63)
        Me.RemoveButton.Name = "RemoveButton"
        Me.RemoveButton.Size = New System.Drawing.Size(75, 23)
        Me.RemoveButton.TabIndex = 4
        Me.RemoveButton.Text = "&Remove"
        Me.RemoveButton.UseVisualStyleBackColor = True
        '
        'SelectedUsersOption
        '
        Me.SelectedUsersOption.AutoSize = True
        Me.SelectedUsersOption.Location = New System.Drawing.Point(90, 35)
        Me.SelectedUsersOption.Name = "SelectedUsers"
        Me.SelectedUsersOption.Size = New System.Drawing.Size(132, 17)
        Me.SelectedUsersOption.TabIndex = 2
        Me.SelectedUsersOption.Text = "Selected users/groups"
        Me.SelectedUsersOption.UseVisualStyleBackColor = True
        '
        'AllUsersOption
        '
        Me.AllUsersOption.AutoSize = True
        Me.AllUsersOption.Checked = True
        Me.AllUsersOption.Location = New System.Drawing.Point(89, 10)
        Me.AllUsersOption.Name = "AllUsersRadioButton"
        Me.AllUsersOption.Size = New System.Drawing.Size(102, 17)
        Me.AllUsersOption.TabIndex = 1
        Me.AllUsersOption.TabStop = True
        Me.AllUsersOption.Text = "All users/groups"
        Me.AllUsersOption.UseVisualStyleBackColor = True
        '
        'UserNameLabel
        '
        Me.UserNameLabel.AutoSize = True
        Me.UserNameLabel.Location = New System.Drawing.Point(9, 10)
        Me.UserNameLabel.Name = "UserNameLabel"
        Me.UserNameLabel.Size = New System.Drawing.Size(76, 13)
        Me.UserNameLabel.TabIndex = 0
        Me.UserNameLabel.Text = "U&sers/Groups:"
        '
        'GetUsersButton
        '
        Me.GetUsersButton.Location = New System.Drawing.Point(225, 32)
        Me.GetUsersButton.Name = "GetUsersButton"
        Me.GetUsersButton.Size = New System.Drawing.Size(131, 25)
        Me.GetUsersButton.TabIndex = 3
        Me.GetUsersButton.Text = "&Load users/groups..."
        Me.GetUsersButton.UseVisualStyleBackColor = True
        '
        'UsersList
        '
        Me.UsersList.Enabled = False
        Me.UsersList.FormattingEnabled = True
        Me.UsersList.Location = New System.Drawing.Point(113, 63)
        Me.UsersList.Name = "UsersListBox"
        Me.UsersList.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.UsersList.Size = New System.Drawing.Size(315, 108)
        Me.UsersList.TabIndex = 15
        '
        'SiteUrlBox
        '
        Me.SiteUrlBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.SiteUrlBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList
        Me.SiteUrlBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SiteUrlBox.Location = New System.Drawing.Point(95, 78)
        Me.SiteUrlBox.Name = "cmbSiteURL"
        Me.SiteUrlBox.Size = New System.Drawing.Size(362, 21)
        Me.SiteUrlBox.TabIndex = 5
        '
        'ConnectedAndSubSitesOption
        '
        Me.ConnectedAndSubSitesOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConnectedAndSubSitesOption.Location = New System.Drawing.Point(95, 26)
        Me.ConnectedAndSubSitesOption.Name = "optConnectedandSubSites"
        Me.ConnectedAndSubSitesOption.Size = New System.Drawing.Size(188, 17)
        Me.ConnectedAndSubSitesOption.TabIndex = 1
        Me.ConnectedAndSubSitesOption.Text = "Co&nnected site and its sub-sites"
        '
        'ConnectedSiteOnlyOption
        '
        Me.ConnectedSiteOnlyOption.Checked = True
        Me.ConnectedSiteOnlyOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConnectedSiteOnlyOption.Location = New System.Drawing.Point(95, 1)
        Me.ConnectedSiteOnlyOption.Name = "optConnectedSiteOnly"
        Me.ConnectedSiteOnlyOption.Size = New System.Drawing.Size(123, 17)
        Me.ConnectedSiteOnlyOption.TabIndex = 0
        Me.ConnectedSiteOnlyOption.TabStop = True
        Me.ConnectedSiteOnlyOption.Text = "Connected site &only"
        '
        'ScopeLabel
        '
        Me.ScopeLabel.AutoSize = True
        Me.ScopeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScopeLabel.Location = New System.Drawing.Point(55, 1)
        Me.ScopeLabel.Name = "lblSiteScope"
        Me.ScopeLabel.Size = New System.Drawing.Size(40, 13)
        Me.ScopeLabel.TabIndex = 16
        Me.ScopeLabel.Text = "Scope:"
        '
        'ExampleLabel
        '
        Me.ExampleLabel.AutoSize = True
        Me.ExampleLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExampleLabel.Location = New System.Drawing.Point(96, 102)
        Me.ExampleLabel.Name = "lblSiteEx"
        Me.ExampleLabel.Size = New System.Drawing.Size(176, 13)
        Me.ExampleLabel.TabIndex = 15
        Me.ExampleLabel.Text = "e.g. http://Server Name/Site Name"
        '
        'AllSitesOption
        '
        Me.AllSitesOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AllSitesOption.Location = New System.Drawing.Point(95, 49)
        Me.AllSitesOption.Name = "optAllSitesinWebApplication"
        Me.AllSitesOption.Size = New System.Drawing.Size(151, 18)
        Me.AllSitesOption.TabIndex = 2
        Me.AllSitesOption.Text = "&All sites in web application"
        '
        'BrowseSiteButton
        '
        Me.BrowseSiteButton.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BrowseSiteButton.Location = New System.Drawing.Point(463, 78)
        Me.BrowseSiteButton.Name = "cmdBrowseSite"
        Me.BrowseSiteButton.Size = New System.Drawing.Size(27, 22)
        Me.BrowseSiteButton.TabIndex = 6
        Me.BrowseSiteButton.Text = "..."
        Me.BrowseSiteButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SiteUrlLabel
        '
        Me.SiteUrlLabel.AutoSize = True
        Me.SiteUrlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SiteUrlLabel.Location = New System.Drawing.Point(12, 81)
        Me.SiteUrlLabel.Name = "lblSiteURL"
        Me.SiteUrlLabel.Size = New System.Drawing.Size(85, 13)
        Me.SiteUrlLabel.TabIndex = 4
        Me.SiteUrlLabel.Text = "SharePoint &URL:"
        '
        'DateRangePanel
        '
        Me.DateRangePanel.Controls.Add(Me.DateRangeContainer)
        Me.DateRangePanel.Controls.Add(Me.DateRangeSelector)
        Me.DateRangePanel.Controls.Add(Me.DurationLabel)
        Me.DateRangePanel.Location = New System.Drawing.Point(30, 33)
        Me.DateRangePanel.Name = "pnldaterange"
        Me.DateRangePanel.Size = New System.Drawing.Size(612, 42)
        Me.DateRangePanel.TabIndex = 0
        '
        'DateRangeContainer
        '
        Me.DateRangeContainer.Controls.Add(Me.DaysPanel)
        Me.DateRangeContainer.Controls.Add(Me.CustomDatePanel)
        Me.DateRangeContainer.Location = New System.Drawing.Point(177, 6)
        Me.DateRangeContainer.Name = "Panel2"
        Me.DateRangeContainer.Size = New System.Drawing.Size(338, 34)
        Me.DateRangeContainer.TabIndex = 82
        '
        'DaysPanel
        '
        Me.DaysPanel.Controls.Add(Me.DaysLabel)
        Me.DaysPanel.Controls.Add(Me.DaysInputPanel)
        Me.DaysPanel.Location = New System.Drawing.Point(8, 3)
        Me.DaysPanel.Name = "pnlDateFor"
        Me.DaysPanel.Size = New System.Drawing.Size(77, 27)
        Me.DaysPanel.TabIndex = 1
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
        'DaysInputPanel
        '
        Me.DaysInputPanel.Controls.Add(Me.DaysTextBox)
        Me.DaysInputPanel.Location = New System.Drawing.Point(2, 2)
        Me.DaysInputPanel.Name = "Panelfor"
        Me.DaysInputPanel.Size = New System.Drawing.Size(43, 22)
        Me.DaysInputPanel.TabIndex = 78
        '
        'DaysTextBox
        '
        Me.DaysTextBox.Location = New System.Drawing.Point(4, 1)
        Me.DaysTextBox.MaxLength = 6
        Me.DaysTextBox.Name = "txt_N_Days"
        Me.DaysTextBox.Size = New System.Drawing.Size(31, 21)
        Me.DaysTextBox.TabIndex = 1
        Me.DaysTextBox.Text = "30"
        '
        'CustomDatePanel
        '
        Me.CustomDatePanel.Controls.Add(Me.EndDatePicker)
        Me.CustomDatePanel.Controls.Add(Me.EndDateLabel)
        Me.CustomDatePanel.Controls.Add(Me.StartDatePicker)
        Me.CustomDatePanel.Controls.Add(Me.StartDateLabel)
        Me.CustomDatePanel.Location = New System.Drawing.Point(127, 2)
        Me.CustomDatePanel.Name = "pnlcustomdate"
        Me.CustomDatePanel.Size = New System.Drawing.Size(27, 30)
        Me.CustomDatePanel.TabIndex = 72
        '
        'EndDatePicker
        '
        Me.EndDatePicker.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.EndDatePicker.Location = New System.Drawing.Point(202, 7)
        Me.EndDatePicker.Name = "EndDatePicker"
        Me.EndDatePicker.Size = New System.Drawing.Size(79, 21)
        Me.EndDatePicker.TabIndex = 7
        '
        'EndDateLabel
        '
        Me.EndDateLabel.AutoSize = True
        Me.EndDateLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EndDateLabel.Location = New System.Drawing.Point(145, 11)
        Me.EndDateLabel.Name = "lblenddate"
        Me.EndDateLabel.Size = New System.Drawing.Size(55, 13)
        Me.EndDateLabel.TabIndex = 6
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
        'DateRangeSelector
        '
        Me.DateRangeSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DateRangeSelector.FormattingEnabled = True
        Me.DateRangeSelector.Items.AddRange(New Object() {"Today", "Yesterday", "This Week", "Last Week", "Last N Days", "Custom Date"})
        Me.DateRangeSelector.Location = New System.Drawing.Point(71, 11)
        Me.DateRangeSelector.Name = "cmb_N_Days"
        Me.DateRangeSelector.Size = New System.Drawing.Size(99, 21)
        Me.DateRangeSelector.TabIndex = 1
        '
        'DurationLabel
        '
        Me.DurationLabel.AutoSize = True
        Me.DurationLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DurationLabel.Location = New System.Drawing.Point(14, 16)
        Me.DurationLabel.Name = "lblduration"
        Me.DurationLabel.Size = New System.Drawing.Size(52, 13)
        Me.DurationLabel.TabIndex = 0
        Me.DurationLabel.Text = "&Duration:"
        '
        'ReportNameLabel
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameLabel.Location = New System.Drawing.Point(97, 15)
        Me.ReportNameLabel.Name = "lblSiteReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(0, 13)
        Me.ReportNameLabel.TabIndex = 2
        '
        'ReportLabel
        '
        Me.ReportLabel.AutoSize = True
        Me.ReportLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportLabel.Location = New System.Drawing.Point(23, 15)
        Me.ReportLabel.Name = "lblSiteReport"
        Me.ReportLabel.Size = New System.Drawing.Size(74, 13)
        Me.ReportLabel.TabIndex = 1
        Me.ReportLabel.Text = "Report Name:"
        '
        'ValidationErrors
        '
        Me.ValidationErrors.ContainerControl = Me
        '
        'UsersOverlayPicture
        '
        Me.UsersOverlayPicture.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.UsersOverlayPicture.Location = New System.Drawing.Point(113, 63)
        Me.UsersOverlayPicture.Name = "PictureBox1"
        Me.UsersOverlayPicture.Size = New System.Drawing.Size(315, 108)
        Me.UsersOverlayPicture.TabIndex = 18
        Me.UsersOverlayPicture.TabStop = False
        '
        'OdbcPanel
        '
        Me.OdbcPanel.BackColor = System.Drawing.SystemColors.Control
        Me.OdbcPanel.Controls.Add(Me.OdbcIconPanel)
        Me.OdbcPanel.Controls.Add(Me.OdbcIconPicture)
        Me.OdbcPanel.Controls.Add(Me.OdbcPrerequisiteLabel)
        Me.OdbcPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.OdbcPanel.Location = New System.Drawing.Point(0, 383)
        Me.OdbcPanel.Name = "pnlOdbc"
        Me.OdbcPanel.Size = New System.Drawing.Size(671, 19)
        Me.OdbcPanel.TabIndex = 42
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
        'OdbcIconPicture
        '
        Me.OdbcIconPicture.Image = My.Resources.Resources.image2
        Me.OdbcIconPicture.Location = New System.Drawing.Point(18, 0)
        Me.OdbcIconPicture.Name = "PictureBox2"
        Me.OdbcIconPicture.Size = New System.Drawing.Size(19, 17)
        Me.OdbcIconPicture.TabIndex = 3
        Me.OdbcIconPicture.TabStop = False
        '
        'OdbcPrerequisiteLabel
        '
        Me.OdbcPrerequisiteLabel.AutoSize = True
        Me.OdbcPrerequisiteLabel.BackColor = System.Drawing.SystemColors.Control
        Me.OdbcPrerequisiteLabel.Location = New System.Drawing.Point(40, 3)
        Me.OdbcPrerequisiteLabel.Name = "Label3"
        Me.OdbcPrerequisiteLabel.Size = New System.Drawing.Size(418, 13)
        Me.OdbcPrerequisiteLabel.TabIndex = 30
        Me.OdbcPrerequisiteLabel.Text = "Prerequisite: ODBC logging and Custom logging roles must be added to this computer."
        '
        'SiteAreaScopeURLPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.ScopePanel)
        Me.SetPageDescription("Select a scope. Enter a valid URL or click '...' to choose a URL. Click 'Finish' button.")
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "SiteAreaScopeURLPage"
        Me.Size = New System.Drawing.Size(671, 402)
        Me.SetPageTitle("Specify Scope and URL")
        Me.ScopePanel.ResumeLayout(False)
        Me.ScopePanel.PerformLayout()
        Me.OverallPanel.ResumeLayout(False)
        Me.OverallPanel.PerformLayout()
        Me.UserPanel.ResumeLayout(False)
        Me.UserPanel.PerformLayout()
        Me.DateRangePanel.ResumeLayout(False)
        Me.DateRangePanel.PerformLayout()
        Me.DateRangeContainer.ResumeLayout(False)
        Me.DaysPanel.ResumeLayout(False)
        Me.DaysPanel.PerformLayout()
        Me.DaysInputPanel.ResumeLayout(False)
        Me.DaysInputPanel.PerformLayout()
        Me.CustomDatePanel.ResumeLayout(False)
        Me.CustomDatePanel.PerformLayout()
        CType(Me.ValidationErrors, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UsersOverlayPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.OdbcPanel.ResumeLayout(False)
        Me.OdbcPanel.PerformLayout()
        CType(Me.OdbcIconPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ScopePanel As System.Windows.Forms.Panel
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents ReportLabel As System.Windows.Forms.Label
    Friend WithEvents ValidationErrors As System.Windows.Forms.ErrorProvider
    Friend WithEvents DateRangePanel As System.Windows.Forms.Panel
    Friend WithEvents DateRangeContainer As System.Windows.Forms.Panel
    Friend WithEvents DaysPanel As System.Windows.Forms.Panel
    Friend WithEvents DaysLabel As System.Windows.Forms.Label
    Friend WithEvents DaysInputPanel As System.Windows.Forms.Panel
    Friend WithEvents DaysTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CustomDatePanel As System.Windows.Forms.Panel
    Friend WithEvents EndDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents EndDateLabel As System.Windows.Forms.Label
    Friend WithEvents StartDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents StartDateLabel As System.Windows.Forms.Label
    Friend WithEvents DateRangeSelector As System.Windows.Forms.ComboBox
    Friend WithEvents DurationLabel As System.Windows.Forms.Label
    Friend WithEvents OverallPanel As System.Windows.Forms.Panel
    Friend WithEvents UserPanel As System.Windows.Forms.Panel
    Friend WithEvents RemoveButton As System.Windows.Forms.Button
    Friend WithEvents UsersOverlayPicture As System.Windows.Forms.PictureBox
    Friend WithEvents SelectedUsersOption As System.Windows.Forms.RadioButton
    Friend WithEvents AllUsersOption As System.Windows.Forms.RadioButton
    Friend WithEvents UserNameLabel As System.Windows.Forms.Label
    Friend WithEvents GetUsersButton As System.Windows.Forms.Button
    Friend WithEvents UsersList As System.Windows.Forms.ListBox
    Friend WithEvents SiteUrlBox As System.Windows.Forms.ComboBox
    Friend WithEvents ConnectedAndSubSitesOption As System.Windows.Forms.RadioButton
    Friend WithEvents ConnectedSiteOnlyOption As System.Windows.Forms.RadioButton
    Friend WithEvents ScopeLabel As System.Windows.Forms.Label
    Friend WithEvents ExampleLabel As System.Windows.Forms.Label
    Friend WithEvents AllSitesOption As System.Windows.Forms.RadioButton
    Friend WithEvents BrowseSiteButton As System.Windows.Forms.Button
    Friend WithEvents SiteUrlLabel As System.Windows.Forms.Label
    Friend WithEvents OdbcPanel As System.Windows.Forms.Panel
    Friend WithEvents OdbcIconPanel As System.Windows.Forms.Panel
    Friend WithEvents OdbcIconPicture As System.Windows.Forms.PictureBox
    Friend WithEvents OdbcPrerequisiteLabel As System.Windows.Forms.Label

End Class
