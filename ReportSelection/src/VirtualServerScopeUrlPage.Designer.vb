<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VirtualServerScopeUrlPage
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
        Me.ReportNameLabel = New System.Windows.Forms.Label()
        Me.ScopePanel = New System.Windows.Forms.Panel()
        Me.OverallPanel = New System.Windows.Forms.Panel()
        Me.VirtualServerCombo = New System.Windows.Forms.ComboBox()
        Me.ScopeLabel = New System.Windows.Forms.Label()
        Me.ExampleUrlLabel = New System.Windows.Forms.Label()
        Me.AllWebAppsOption = New System.Windows.Forms.RadioButton()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.UrlLabel = New System.Windows.Forms.Label()
        Me.ConnectedWebAppOption = New System.Windows.Forms.RadioButton()
        Me.DateRangePanel = New System.Windows.Forms.Panel()
        Me.DateRangeContainer = New System.Windows.Forms.Panel()
        Me.DaysPanel = New System.Windows.Forms.Panel()
        Me.DaysLabel = New System.Windows.Forms.Label()
        Me.DaysInputPanel = New System.Windows.Forms.Panel()
        Me.DaysTextBox = New System.Windows.Forms.TextBox()
        Me.CustomDatePanel = New System.Windows.Forms.Panel()
        Me.EndDatePicker = New System.Windows.Forms.DateTimePicker()
        Me.EndDateLabel = New System.Windows.Forms.Label()
        Me.StartDatePicker = New System.Windows.Forms.DateTimePicker()
        Me.StartDateLabel = New System.Windows.Forms.Label()
        Me.DateRangeCombo = New System.Windows.Forms.ComboBox()
        Me.DurationLabel = New System.Windows.Forms.Label()
        Me.ReportNameCaption = New System.Windows.Forms.Label()
        Me.ValidationErrors = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.OdbcPanel = New System.Windows.Forms.Panel()
        Me.OdbcIconPanel = New System.Windows.Forms.Panel()
        Me.OdbcIcon = New System.Windows.Forms.PictureBox()
        Me.OdbcPrerequisiteLabel = New System.Windows.Forms.Label()
        Me.ScopePanel.SuspendLayout()
        Me.OverallPanel.SuspendLayout()
        Me.DateRangePanel.SuspendLayout()
        Me.DateRangeContainer.SuspendLayout()
        Me.DaysPanel.SuspendLayout()
        Me.DaysInputPanel.SuspendLayout()
        Me.CustomDatePanel.SuspendLayout()
        CType(Me.ValidationErrors, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.OdbcPanel.SuspendLayout()
        CType(Me.OdbcIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ReportNameLabel
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameLabel.Location = New System.Drawing.Point(99, 16)
        Me.ReportNameLabel.Name = "lblVirtualServerReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(0, 13)
        Me.ReportNameLabel.TabIndex = 1
        '
        'ScopePanel
        '
        Me.ScopePanel.Controls.Add(Me.OdbcPanel)
        Me.ScopePanel.Controls.Add(Me.OverallPanel)
        Me.ScopePanel.Controls.Add(Me.DateRangePanel)
        Me.ScopePanel.Controls.Add(Me.ReportNameLabel)
        Me.ScopePanel.Controls.Add(Me.ReportNameCaption)
        Me.ScopePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ScopePanel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScopePanel.Location = New System.Drawing.Point(0, 0)
        Me.ScopePanel.Name = "pnlVirtualServerScope"
        Me.ScopePanel.Size = New System.Drawing.Size(534, 273)
        Me.ScopePanel.TabIndex = 0
        '
        'OverallPanel
        '
        Me.OverallPanel.Controls.Add(Me.VirtualServerCombo)
        Me.OverallPanel.Controls.Add(Me.ScopeLabel)
        Me.OverallPanel.Controls.Add(Me.ExampleUrlLabel)
        Me.OverallPanel.Controls.Add(Me.AllWebAppsOption)
        Me.OverallPanel.Controls.Add(Me.BrowseButton)
        Me.OverallPanel.Controls.Add(Me.UrlLabel)
        Me.OverallPanel.Controls.Add(Me.ConnectedWebAppOption)
        Me.OverallPanel.Location = New System.Drawing.Point(3, 74)
        Me.OverallPanel.Name = "pnloverall"
        Me.OverallPanel.Size = New System.Drawing.Size(528, 150)
        Me.OverallPanel.TabIndex = 1
        '
        'VirtualServerCombo
        '
        Me.VirtualServerCombo.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.VirtualServerCombo.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList
        Me.VirtualServerCombo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VirtualServerCombo.Location = New System.Drawing.Point(127, 50)
        Me.VirtualServerCombo.Name = "cmbVirtualServer"
        Me.VirtualServerCombo.Size = New System.Drawing.Size(280, 21)
        Me.VirtualServerCombo.TabIndex = 6
        '
        'ScopeLabel
        '
        Me.ScopeLabel.AutoSize = True
        Me.ScopeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScopeLabel.Location = New System.Drawing.Point(41, 5)
        Me.ScopeLabel.Name = "lblVSScope"
        Me.ScopeLabel.Size = New System.Drawing.Size(40, 13)
        Me.ScopeLabel.TabIndex = 8
        Me.ScopeLabel.Text = "Scope:"
        '
        'ExampleUrlLabel
        '
        Me.ExampleUrlLabel.AutoSize = True
        Me.ExampleUrlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExampleUrlLabel.Location = New System.Drawing.Point(127, 77)
        Me.ExampleUrlLabel.Name = "lblExVirtualServer"
        Me.ExampleUrlLabel.Size = New System.Drawing.Size(124, 13)
        Me.ExampleUrlLabel.TabIndex = 13
        Me.ExampleUrlLabel.Text = "e.g. http://Server Name"
        '
        'AllWebAppsOption
        '
        Me.AllWebAppsOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AllWebAppsOption.Location = New System.Drawing.Point(82, 97)
        Me.AllWebAppsOption.Name = "optAllWebApplications"
        Me.AllWebAppsOption.Size = New System.Drawing.Size(122, 20)
        Me.AllWebAppsOption.TabIndex = 5
        Me.AllWebAppsOption.Text = "&All web applications"
        '
        'BrowseButton
        '
        Me.BrowseButton.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BrowseButton.Location = New System.Drawing.Point(412, 49)
        Me.BrowseButton.Name = "cmdBrowseVS"
        Me.BrowseButton.Size = New System.Drawing.Size(27, 23)
        Me.BrowseButton.TabIndex = 7
        Me.BrowseButton.Text = "..."
        Me.BrowseButton.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'UrlLabel
        '
        Me.UrlLabel.AutoSize = True
        Me.UrlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UrlLabel.Location = New System.Drawing.Point(102, 33)
        Me.UrlLabel.Name = "lblVirtualServerURL"
        Me.UrlLabel.Size = New System.Drawing.Size(85, 13)
        Me.UrlLabel.TabIndex = 5
        Me.UrlLabel.Text = "SharePoint &URL:"
        '
        'ConnectedWebAppOption
        '
        Me.ConnectedWebAppOption.Checked = True
        Me.ConnectedWebAppOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConnectedWebAppOption.Location = New System.Drawing.Point(82, 5)
        Me.ConnectedWebAppOption.Name = "optConnectedWebApplication"
        Me.ConnectedWebAppOption.Size = New System.Drawing.Size(183, 20)
        Me.ConnectedWebAppOption.TabIndex = 4
        Me.ConnectedWebAppOption.TabStop = True
        Me.ConnectedWebAppOption.Text = "C&onnected web application only"
        '
        'DateRangePanel
        '
        Me.DateRangePanel.Controls.Add(Me.DateRangeContainer)
        Me.DateRangePanel.Controls.Add(Me.DateRangeCombo)
        Me.DateRangePanel.Controls.Add(Me.DurationLabel)
        Me.DateRangePanel.Location = New System.Drawing.Point(25, 33)
        Me.DateRangePanel.Name = "pnldaterange"
        Me.DateRangePanel.Size = New System.Drawing.Size(485, 38)
        Me.DateRangePanel.TabIndex = 0
        '
        'DateRangeContainer
        '
        Me.DateRangeContainer.Controls.Add(Me.DaysPanel)
        Me.DateRangeContainer.Controls.Add(Me.CustomDatePanel)
        Me.DateRangeContainer.Location = New System.Drawing.Point(170, 2)
        Me.DateRangeContainer.Name = "Panel2"
        Me.DateRangeContainer.Size = New System.Drawing.Size(305, 34)
        Me.DateRangeContainer.TabIndex = 79
        '
        'DaysPanel
        '
        Me.DaysPanel.Controls.Add(Me.DaysLabel)
        Me.DaysPanel.Controls.Add(Me.DaysInputPanel)
        Me.DaysPanel.Location = New System.Drawing.Point(8, 3)
        Me.DaysPanel.Name = "pnlDateFor"
        Me.DaysPanel.Size = New System.Drawing.Size(77, 27)
        Me.DaysPanel.TabIndex = 75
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
        'DateRangeCombo
        '
        Me.DateRangeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DateRangeCombo.FormattingEnabled = True
        Me.DateRangeCombo.Items.AddRange(New Object() {"Today", "Yesterday", "This Week", "Last Week", "Last N Days", "Custom Date"})
        Me.DateRangeCombo.Location = New System.Drawing.Point(64, 6)
        Me.DateRangeCombo.Name = "cmb_N_Days"
        Me.DateRangeCombo.Size = New System.Drawing.Size(99, 21)
        Me.DateRangeCombo.TabIndex = 1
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
        'ReportNameCaption
        '
        Me.ReportNameCaption.AutoSize = True
        Me.ReportNameCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameCaption.Location = New System.Drawing.Point(23, 15)
        Me.ReportNameCaption.Name = "lblVirtualServerReport"
        Me.ReportNameCaption.Size = New System.Drawing.Size(74, 13)
        Me.ReportNameCaption.TabIndex = 0
        Me.ReportNameCaption.Text = "Report Name:"
        '
        'ValidationErrors
        '
        Me.ValidationErrors.ContainerControl = Me
        '
        'OdbcPanel
        '
        Me.OdbcPanel.BackColor = System.Drawing.SystemColors.Control
        Me.OdbcPanel.Controls.Add(Me.OdbcIconPanel)
        Me.OdbcPanel.Controls.Add(Me.OdbcIcon)
        Me.OdbcPanel.Controls.Add(Me.OdbcPrerequisiteLabel)
        Me.OdbcPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.OdbcPanel.Location = New System.Drawing.Point(0, 254)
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
        'OdbcIcon
        '
        Me.OdbcIcon.Image = My.Resources.Resources.image2
        Me.OdbcIcon.Location = New System.Drawing.Point(18, 0)
        Me.OdbcIcon.Name = "PictureBox2"
        Me.OdbcIcon.Size = New System.Drawing.Size(19, 17)
        Me.OdbcIcon.TabIndex = 3
        Me.OdbcIcon.TabStop = False
        '
        'OdbcPrerequisiteLabel
        '
        Me.OdbcPrerequisiteLabel.AutoSize = True
        Me.OdbcPrerequisiteLabel.BackColor = System.Drawing.SystemColors.Control
        Me.OdbcPrerequisiteLabel.Location = New System.Drawing.Point(40, 3)
        Me.OdbcPrerequisiteLabel.Name = "Label3"
        Me.OdbcPrerequisiteLabel.Size = New System.Drawing.Size(418, 13)
        Me.OdbcPrerequisiteLabel.TabIndex = 30
        Me.OdbcPrerequisiteLabel.Text = "Prerequisite: ODBC logging and Custom logging roles must be added to this compute" & _
            "r."
        '
        'VirtualServerScopeUrlPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.ScopePanel)
        Me.HelpText = "Select a scope. Enter a valid URL or click '...' to choose a URL. Click 'Finish' " & _
            "button."
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "VirtualServerScopeURLPage"
        Me.Size = New System.Drawing.Size(534, 273)
        Me.Title = "Specify Scope and URL"
        Me.ScopePanel.ResumeLayout(False)
        Me.ScopePanel.PerformLayout()
        Me.OverallPanel.ResumeLayout(False)
        Me.OverallPanel.PerformLayout()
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
        Me.OdbcPanel.ResumeLayout(False)
        Me.OdbcPanel.PerformLayout()
        CType(Me.OdbcIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents ScopePanel As System.Windows.Forms.Panel
    Friend WithEvents ReportNameCaption As System.Windows.Forms.Label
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
    Friend WithEvents DateRangeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents DurationLabel As System.Windows.Forms.Label
    Friend WithEvents OverallPanel As System.Windows.Forms.Panel
    Friend WithEvents VirtualServerCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ScopeLabel As System.Windows.Forms.Label
    Friend WithEvents ExampleUrlLabel As System.Windows.Forms.Label
    Friend WithEvents AllWebAppsOption As System.Windows.Forms.RadioButton
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents UrlLabel As System.Windows.Forms.Label
    Friend WithEvents ConnectedWebAppOption As System.Windows.Forms.RadioButton
    Friend WithEvents ValidationErrors As System.Windows.Forms.ErrorProvider
    Friend WithEvents OdbcPanel As System.Windows.Forms.Panel
    Friend WithEvents OdbcIconPanel As System.Windows.Forms.Panel
    Friend WithEvents OdbcIcon As System.Windows.Forms.PictureBox
    Friend WithEvents OdbcPrerequisiteLabel As System.Windows.Forms.Label
End Class
