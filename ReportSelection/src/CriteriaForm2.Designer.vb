<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CriteriaForm2
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CriteriaForm2))
        Me.GroupByPanel = New System.Windows.Forms.Panel
        Me.GroupByLabel = New System.Windows.Forms.Label
        Me.GroupByCombo = New System.Windows.Forms.ComboBox
        Me.ListPanel = New System.Windows.Forms.Panel
        Me.DateRangeGroupPanel = New System.Windows.Forms.Panel
        Me.DateRangePanel = New System.Windows.Forms.Panel
        Me.DateForPanel = New System.Windows.Forms.Panel
        Me.DaysLabel = New System.Windows.Forms.Label
        Me.DateValuePanel = New System.Windows.Forms.Panel
        Me.DaysTextBox = New System.Windows.Forms.TextBox
        Me.CustomDatePanel = New System.Windows.Forms.Panel
        Me.EndDatePicker = New System.Windows.Forms.DateTimePicker
        Me.EndDateLabel = New System.Windows.Forms.Label
        Me.StartDatePicker = New System.Windows.Forms.DateTimePicker
        Me.StartDateLabel = New System.Windows.Forms.Label
        Me.DateRangeCombo = New System.Windows.Forms.ComboBox
        Me.CollectDataForLabel = New System.Windows.Forms.Label
        Me.CriteriaPanel = New System.Windows.Forms.Panel
        Me.ValuePanel = New System.Windows.Forms.Panel
        Me.SubListPanel = New System.Windows.Forms.Panel
        Me.ListFilterValueCombo = New System.Windows.Forms.ComboBox
        Me.SubTextPanel = New System.Windows.Forms.Panel
        Me.FilterValueTextBox = New System.Windows.Forms.TextBox
        Me.FilterGroupBox = New System.Windows.Forms.GroupBox
        Me.OrButton = New System.Windows.Forms.Button
        Me.AndButton = New System.Windows.Forms.Button
        Me.OpenButton = New System.Windows.Forms.Button
        Me.CloseFilterButton = New System.Windows.Forms.Button
        Me.ButtonsPanel = New System.Windows.Forms.Panel
        Me.ApplyToButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.OkButton = New System.Windows.Forms.Button
        Me.OpenDeleteButton = New System.Windows.Forms.Button
        Me.CloseDeleteButton = New System.Windows.Forms.Button
        Me.DeleteButton = New System.Windows.Forms.Button
        Me.ClearAllButton = New System.Windows.Forms.Button
        Me.ValueLabel = New System.Windows.Forms.Label
        Me.OperatorLabel = New System.Windows.Forms.Label
        Me.FieldLabel = New System.Windows.Forms.Label
        Me.OperatorCombo = New System.Windows.Forms.ComboBox
        Me.FieldCombo = New System.Windows.Forms.ComboBox
        Me.CriteriaList = New System.Windows.Forms.ListBox
        Me.OperatorsAndValuesPanel = New System.Windows.Forms.Panel
        Me.UrlTextBox = New System.Windows.Forms.TextBox
        Me.OtherOptionsPanel = New System.Windows.Forms.Panel
        Me.NameAndUrlPanel = New System.Windows.Forms.Panel
        Me.NameUrlGroupBox = New System.Windows.Forms.GroupBox
        Me.ReportNameLabel = New System.Windows.Forms.Label
        Me.TabLabel = New System.Windows.Forms.Label
        Me.UrlLabel = New System.Windows.Forms.Label
        Me.TabNameLabel = New System.Windows.Forms.Label
        Me.DescriptionPanel = New System.Windows.Forms.Panel
        Me.PageIconBox = New System.Windows.Forms.PictureBox
        Me.DescriptionLabel = New System.Windows.Forms.Label
        Me.GroupByPanel.SuspendLayout()
        Me.ListPanel.SuspendLayout()
        Me.DateRangeGroupPanel.SuspendLayout()
        Me.DateRangePanel.SuspendLayout()
        Me.DateForPanel.SuspendLayout()
        Me.DateValuePanel.SuspendLayout()
        Me.CustomDatePanel.SuspendLayout()
        Me.CriteriaPanel.SuspendLayout()
        Me.ValuePanel.SuspendLayout()
        Me.SubListPanel.SuspendLayout()
        Me.SubTextPanel.SuspendLayout()
        Me.ButtonsPanel.SuspendLayout()
        Me.OtherOptionsPanel.SuspendLayout()
        Me.NameAndUrlPanel.SuspendLayout()
        Me.DescriptionPanel.SuspendLayout()
        CType(Me.PageIconBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupByPanel
        '
        Me.GroupByPanel.Controls.Add(Me.GroupByLabel)
        Me.GroupByPanel.Controls.Add(Me.GroupByCombo)
        Me.GroupByPanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.GroupByPanel.Location = New System.Drawing.Point(0, 0)
        Me.GroupByPanel.Name = "pnlGroupBy"
        Me.GroupByPanel.Size = New System.Drawing.Size(289, 35)
        Me.GroupByPanel.TabIndex = 0
        '
        'GroupByLabel
        '
        Me.GroupByLabel.AutoSize = True
        Me.GroupByLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupByLabel.Location = New System.Drawing.Point(4, 10)
        Me.GroupByLabel.Name = "lblGroupBy"
        Me.GroupByLabel.Size = New System.Drawing.Size(61, 13)
        Me.GroupByLabel.TabIndex = 6
        Me.GroupByLabel.Text = "&Group By:"
        '
        'GroupByCombo
        '
        Me.GroupByCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GroupByCombo.Location = New System.Drawing.Point(107, 7)
        Me.GroupByCombo.Name = "cmbGrpBy"
        Me.GroupByCombo.Size = New System.Drawing.Size(177, 21)
        Me.GroupByCombo.TabIndex = 7
        '
        'ListPanel
        '
        Me.ListPanel.Controls.Add(Me.DateRangeGroupPanel)
        Me.ListPanel.Controls.Add(Me.CriteriaPanel)
        Me.ListPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListPanel.Location = New System.Drawing.Point(0, 139)
        Me.ListPanel.Name = "pnlList"
        Me.ListPanel.Padding = New System.Windows.Forms.Padding(3, 0, 3, 4)
        Me.ListPanel.Size = New System.Drawing.Size(485, 275)
        Me.ListPanel.TabIndex = 3
        '
        'DateRangeGroupPanel
        '
        Me.DateRangeGroupPanel.Controls.Add(Me.DateRangePanel)
        Me.DateRangeGroupPanel.Controls.Add(Me.DateRangeCombo)
        Me.DateRangeGroupPanel.Controls.Add(Me.CollectDataForLabel)
        Me.DateRangeGroupPanel.Location = New System.Drawing.Point(2, 0)
        Me.DateRangeGroupPanel.Name = "pnlLast_N_Days"
        Me.DateRangeGroupPanel.Size = New System.Drawing.Size(485, 37)
        Me.DateRangeGroupPanel.TabIndex = 1
        Me.DateRangeGroupPanel.Visible = False
        '
        'DateRangePanel
        '
        Me.DateRangePanel.Controls.Add(Me.DateForPanel)
        Me.DateRangePanel.Controls.Add(Me.CustomDatePanel)
        Me.DateRangePanel.Location = New System.Drawing.Point(197, 2)
        Me.DateRangePanel.Name = "Panel2"
        Me.DateRangePanel.Size = New System.Drawing.Size(284, 34)
        Me.DateRangePanel.TabIndex = 6
        '
        'DateForPanel
        '
        Me.DateForPanel.Controls.Add(Me.DaysLabel)
        Me.DateForPanel.Controls.Add(Me.DateValuePanel)
        Me.DateForPanel.Location = New System.Drawing.Point(8, 3)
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
        'DateValuePanel
        '
        Me.DateValuePanel.Controls.Add(Me.DaysTextBox)
        Me.DateValuePanel.Location = New System.Drawing.Point(2, 2)
        Me.DateValuePanel.Name = "Panelfor"
        Me.DateValuePanel.Size = New System.Drawing.Size(43, 22)
        Me.DateValuePanel.TabIndex = 78
        '
        'DaysTextBox
        '
        Me.DaysTextBox.Location = New System.Drawing.Point(4, 1)
        Me.DaysTextBox.MaxLength = 6
        Me.DaysTextBox.Name = "txt_N_Days"
        Me.DaysTextBox.Size = New System.Drawing.Size(31, 21)
        Me.DaysTextBox.TabIndex = 77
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
        Me.EndDateLabel.Text = "End Date:"
        '
        'StartDatePicker
        '
        Me.StartDatePicker.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.StartDatePicker.Location = New System.Drawing.Point(64, 6)
        Me.StartDatePicker.Name = "StartDatePicker"
        Me.StartDatePicker.Size = New System.Drawing.Size(79, 21)
        Me.StartDatePicker.TabIndex = 1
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
        Me.StartDateLabel.Text = "Start Date:"
        '
        'DateRangeCombo
        '
        Me.DateRangeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DateRangeCombo.FormattingEnabled = True
        Me.DateRangeCombo.Items.AddRange(New Object() {"Today", "Yesterday", "This Week", "Last Week", "Last N Days", "Custom Date"})
        Me.DateRangeCombo.Location = New System.Drawing.Point(106, 6)
        Me.DateRangeCombo.Name = "cmb_N_Days"
        Me.DateRangeCombo.Size = New System.Drawing.Size(91, 21)
        Me.DateRangeCombo.TabIndex = 75
        '
        'CollectDataForLabel
        '
        Me.CollectDataForLabel.AutoSize = True
        Me.CollectDataForLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CollectDataForLabel.Location = New System.Drawing.Point(2, 11)
        Me.CollectDataForLabel.Name = "lblcollectdatafor"
        Me.CollectDataForLabel.Size = New System.Drawing.Size(102, 13)
        Me.CollectDataForLabel.TabIndex = 65
        Me.CollectDataForLabel.Text = "Collect Data For :"
        '
        'CriteriaPanel
        '
        Me.CriteriaPanel.Controls.Add(Me.ValuePanel)
        Me.CriteriaPanel.Controls.Add(Me.FilterGroupBox)
        Me.CriteriaPanel.Controls.Add(Me.OrButton)
        Me.CriteriaPanel.Controls.Add(Me.AndButton)
        Me.CriteriaPanel.Controls.Add(Me.OpenButton)
        Me.CriteriaPanel.Controls.Add(Me.CloseFilterButton)
        Me.CriteriaPanel.Controls.Add(Me.ButtonsPanel)
        Me.CriteriaPanel.Controls.Add(Me.OpenDeleteButton)
        Me.CriteriaPanel.Controls.Add(Me.CloseDeleteButton)
        Me.CriteriaPanel.Controls.Add(Me.DeleteButton)
        Me.CriteriaPanel.Controls.Add(Me.ClearAllButton)
        Me.CriteriaPanel.Controls.Add(Me.ValueLabel)
        Me.CriteriaPanel.Controls.Add(Me.OperatorLabel)
        Me.CriteriaPanel.Controls.Add(Me.FieldLabel)
        Me.CriteriaPanel.Controls.Add(Me.OperatorCombo)
        Me.CriteriaPanel.Controls.Add(Me.FieldCombo)
        Me.CriteriaPanel.Controls.Add(Me.CriteriaList)
        Me.CriteriaPanel.Location = New System.Drawing.Point(2, 39)
        Me.CriteriaPanel.Name = "Panel1"
        Me.CriteriaPanel.Size = New System.Drawing.Size(485, 240)
        Me.CriteriaPanel.TabIndex = 0
        '
        'ValuePanel
        '
        Me.ValuePanel.Controls.Add(Me.SubListPanel)
        Me.ValuePanel.Controls.Add(Me.SubTextPanel)
        Me.ValuePanel.Location = New System.Drawing.Point(326, 21)
        Me.ValuePanel.Name = "pnlMain"
        Me.ValuePanel.Size = New System.Drawing.Size(150, 33)
        Me.ValuePanel.TabIndex = 83
        '
        'SubListPanel
        '
        Me.SubListPanel.Controls.Add(Me.ListFilterValueCombo)
        Me.SubListPanel.Location = New System.Drawing.Point(39, 6)
        Me.SubListPanel.Name = "pnlSubList"
        Me.SubListPanel.Size = New System.Drawing.Size(24, 28)
        Me.SubListPanel.TabIndex = 18
        '
        'ListFilterValueCombo
        '
        Me.ListFilterValueCombo.FormattingEnabled = True
        Me.ListFilterValueCombo.Items.AddRange(New Object() {"Today", "Yesterday", "This Week", "Last Week", "This Month", "Last Month", "Last 7 days", "Last 14 days", "Last 30 days"})
        Me.ListFilterValueCombo.Location = New System.Drawing.Point(3, 9)
        Me.ListFilterValueCombo.Name = "cmblistfiltervalue"
        Me.ListFilterValueCombo.Size = New System.Drawing.Size(14, 21)
        Me.ListFilterValueCombo.TabIndex = 0
        '
        'SubTextPanel
        '
        Me.SubTextPanel.Controls.Add(Me.FilterValueTextBox)
        Me.SubTextPanel.Location = New System.Drawing.Point(2, 6)
        Me.SubTextPanel.Name = "pnlSubText"
        Me.SubTextPanel.Size = New System.Drawing.Size(31, 27)
        Me.SubTextPanel.TabIndex = 17
        '
        'FilterValueTextBox
        '
        Me.FilterValueTextBox.Location = New System.Drawing.Point(13, 10)
        Me.FilterValueTextBox.Name = "txtFilterValue"
        Me.FilterValueTextBox.Size = New System.Drawing.Size(10, 21)
        Me.FilterValueTextBox.TabIndex = 16
        '
        'FilterGroupBox
        '
        Me.FilterGroupBox.Location = New System.Drawing.Point(1, -5)
        Me.FilterGroupBox.Name = "GroupBox1"
        Me.FilterGroupBox.Size = New System.Drawing.Size(496, 10)
        Me.FilterGroupBox.TabIndex = 52
        Me.FilterGroupBox.TabStop = False
        '
        'OrButton
        '
        Me.OrButton.Location = New System.Drawing.Point(172, 56)
        Me.OrButton.Name = "cmdOR"
        Me.OrButton.Size = New System.Drawing.Size(128, 23)
        Me.OrButton.TabIndex = 76
        Me.OrButton.Text = " 'O&R' to Filter"
        '
        'AndButton
        '
        Me.AndButton.Location = New System.Drawing.Point(9, 56)
        Me.AndButton.Name = "cmdAND"
        Me.AndButton.Size = New System.Drawing.Size(139, 23)
        Me.AndButton.TabIndex = 75
        Me.AndButton.Text = " &Add to Filter"
        '
        'OpenButton
        '
        Me.OpenButton.Image = CType(resources.GetObject("cmdOpen.Image"), System.Drawing.Image)
        Me.OpenButton.Location = New System.Drawing.Point(327, 57)
        Me.OpenButton.Name = "cmdOpen"
        Me.OpenButton.Size = New System.Drawing.Size(24, 21)
        Me.OpenButton.TabIndex = 77
        '
        'CloseFilterButton
        '
        Me.CloseFilterButton.Image = CType(resources.GetObject("cmdCls.Image"), System.Drawing.Image)
        Me.CloseFilterButton.Location = New System.Drawing.Point(351, 57)
        Me.CloseFilterButton.Name = "cmdCls"
        Me.CloseFilterButton.Size = New System.Drawing.Size(24, 21)
        Me.CloseFilterButton.TabIndex = 78
        '
        'ButtonsPanel
        '
        Me.ButtonsPanel.Controls.Add(Me.ApplyToButton)
        Me.ButtonsPanel.Controls.Add(Me.CancelButton)
        Me.ButtonsPanel.Controls.Add(Me.OkButton)
        Me.ButtonsPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonsPanel.Location = New System.Drawing.Point(0, 211)
        Me.ButtonsPanel.Name = "pnlbuttons"
        Me.ButtonsPanel.Size = New System.Drawing.Size(485, 29)
        Me.ButtonsPanel.TabIndex = 68
        Me.ButtonsPanel.TabStop = True
        '
        'ApplyToButton
        '
        Me.ApplyToButton.Location = New System.Drawing.Point(4, 0)
        Me.ApplyToButton.Name = "cmdApplyTo"
        Me.ApplyToButton.Size = New System.Drawing.Size(70, 23)
        Me.ApplyToButton.TabIndex = 25
        Me.ApplyToButton.Text = "Apply &to..."
        '
        'CancelButton
        '
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(412, 2)
        Me.CancelButton.Name = "cmdClose"
        Me.CancelButton.Size = New System.Drawing.Size(70, 23)
        Me.CancelButton.TabIndex = 27
        Me.CancelButton.Text = "&Cancel"
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(339, 2)
        Me.OkButton.Name = "cmdOk"
        Me.OkButton.Size = New System.Drawing.Size(70, 23)
        Me.OkButton.TabIndex = 26
        Me.OkButton.Text = "&OK"
        '
        'OpenDeleteButton
        '
        Me.OpenDeleteButton.Image = CType(resources.GetObject("cmdOpenDel.Image"), System.Drawing.Image)
        Me.OpenDeleteButton.Location = New System.Drawing.Point(375, 57)
        Me.OpenDeleteButton.Name = "cmdOpenDel"
        Me.OpenDeleteButton.Size = New System.Drawing.Size(24, 21)
        Me.OpenDeleteButton.TabIndex = 79
        '
        'CloseDeleteButton
        '
        Me.CloseDeleteButton.Image = CType(resources.GetObject("cmdclsDel.Image"), System.Drawing.Image)
        Me.CloseDeleteButton.Location = New System.Drawing.Point(399, 57)
        Me.CloseDeleteButton.Name = "cmdclsDel"
        Me.CloseDeleteButton.Size = New System.Drawing.Size(24, 21)
        Me.CloseDeleteButton.TabIndex = 80
        '
        'DeleteButton
        '
        Me.DeleteButton.Image = CType(resources.GetObject("cmdDel.Image"), System.Drawing.Image)
        Me.DeleteButton.Location = New System.Drawing.Point(423, 57)
        Me.DeleteButton.Name = "cmdDel"
        Me.DeleteButton.Size = New System.Drawing.Size(24, 21)
        Me.DeleteButton.TabIndex = 81
        '
        'ClearAllButton
        '
        Me.ClearAllButton.Image = CType(resources.GetObject("cmdClr.Image"), System.Drawing.Image)
        Me.ClearAllButton.Location = New System.Drawing.Point(447, 57)
        Me.ClearAllButton.Name = "cmdClr"
        Me.ClearAllButton.Size = New System.Drawing.Size(24, 21)
        Me.ClearAllButton.TabIndex = 82
        '
        'ValueLabel
        '
        Me.ValueLabel.AutoSize = True
        Me.ValueLabel.Location = New System.Drawing.Point(323, 5)
        Me.ValueLabel.Name = "LblValue"
        Me.ValueLabel.Size = New System.Drawing.Size(36, 13)
        Me.ValueLabel.TabIndex = 74
        Me.ValueLabel.Text = "&Value "
        '
        'OperatorLabel
        '
        Me.OperatorLabel.AutoSize = True
        Me.OperatorLabel.Location = New System.Drawing.Point(170, 5)
        Me.OperatorLabel.Name = "lblOperator"
        Me.OperatorLabel.Size = New System.Drawing.Size(54, 13)
        Me.OperatorLabel.TabIndex = 72
        Me.OperatorLabel.Text = "O&perator "
        '
        'FieldLabel
        '
        Me.FieldLabel.AutoSize = True
        Me.FieldLabel.Location = New System.Drawing.Point(11, 5)
        Me.FieldLabel.Name = "lblField"
        Me.FieldLabel.Size = New System.Drawing.Size(32, 13)
        Me.FieldLabel.TabIndex = 70
        Me.FieldLabel.Text = "&Field "
        '
        'OperatorCombo
        '
        Me.OperatorCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.OperatorCombo.DropDownWidth = 120
        Me.OperatorCombo.ItemHeight = 13
        Me.OperatorCombo.Location = New System.Drawing.Point(170, 21)
        Me.OperatorCombo.Name = "cmbOperator"
        Me.OperatorCombo.Size = New System.Drawing.Size(130, 21)
        Me.OperatorCombo.TabIndex = 73
        '
        'FieldCombo
        '
        Me.FieldCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FieldCombo.DropDownWidth = 140
        Me.FieldCombo.ItemHeight = 13
        Me.FieldCombo.Location = New System.Drawing.Point(12, 21)
        Me.FieldCombo.Name = "cmbField"
        Me.FieldCombo.Size = New System.Drawing.Size(136, 21)
        Me.FieldCombo.TabIndex = 71
        '
        'CriteriaList
        '
        Me.CriteriaList.HorizontalExtent = 2
        Me.CriteriaList.IntegralHeight = False
        Me.CriteriaList.Location = New System.Drawing.Point(3, 85)
        Me.CriteriaList.Name = "lstCriteria"
        Me.CriteriaList.Size = New System.Drawing.Size(479, 123)
        Me.CriteriaList.TabIndex = 69
        '
        'OperatorsAndValuesPanel
        '
        Me.OperatorsAndValuesPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.OperatorsAndValuesPanel.Location = New System.Drawing.Point(0, 135)
        Me.OperatorsAndValuesPanel.Name = "pnlOperatorsAndValues"
        Me.OperatorsAndValuesPanel.Size = New System.Drawing.Size(485, 4)
        Me.OperatorsAndValuesPanel.TabIndex = 2
        '
        'UrlTextBox
        '
        Me.UrlTextBox.Location = New System.Drawing.Point(107, 28)
        Me.UrlTextBox.MaxLength = 255
        Me.UrlTextBox.Name = "txtURL"
        Me.UrlTextBox.ReadOnly = True
        Me.UrlTextBox.Size = New System.Drawing.Size(366, 21)
        Me.UrlTextBox.TabIndex = 5
        Me.UrlTextBox.Text = "http://devserver.example:7777"
        '
        'OtherOptionsPanel
        '
        Me.OtherOptionsPanel.Controls.Add(Me.GroupByPanel)
        Me.OtherOptionsPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.OtherOptionsPanel.Location = New System.Drawing.Point(0, 100)
        Me.OtherOptionsPanel.Name = "pnlOtherOptions"
        Me.OtherOptionsPanel.Size = New System.Drawing.Size(485, 35)
        Me.OtherOptionsPanel.TabIndex = 49
        Me.OtherOptionsPanel.Visible = False
        '
        'NameAndUrlPanel
        '
        Me.NameAndUrlPanel.Controls.Add(Me.NameUrlGroupBox)
        Me.NameAndUrlPanel.Controls.Add(Me.ReportNameLabel)
        Me.NameAndUrlPanel.Controls.Add(Me.UrlTextBox)
        Me.NameAndUrlPanel.Controls.Add(Me.TabLabel)
        Me.NameAndUrlPanel.Controls.Add(Me.UrlLabel)
        Me.NameAndUrlPanel.Controls.Add(Me.TabNameLabel)
        Me.NameAndUrlPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.NameAndUrlPanel.Location = New System.Drawing.Point(0, 48)
        Me.NameAndUrlPanel.Name = "pnlNameAndURL"
        Me.NameAndUrlPanel.Size = New System.Drawing.Size(485, 52)
        Me.NameAndUrlPanel.TabIndex = 1
        '
        'NameUrlGroupBox
        '
        Me.NameUrlGroupBox.Location = New System.Drawing.Point(0, -5)
        Me.NameUrlGroupBox.Name = "GroupBox2"
        Me.NameUrlGroupBox.Size = New System.Drawing.Size(657, 9)
        Me.NameUrlGroupBox.TabIndex = 1
        Me.NameUrlGroupBox.TabStop = False
        '
        'ReportNameLabel
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Location = New System.Drawing.Point(104, 6)
        Me.ReportNameLabel.Name = "lblReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(72, 13)
        Me.ReportNameLabel.TabIndex = 3
        Me.ReportNameLabel.Text = "Site Summary"
        '
        'TabLabel
        '
        Me.TabLabel.AutoSize = True
        Me.TabLabel.Location = New System.Drawing.Point(96, 6)
        Me.TabLabel.Name = "LblTab"
        Me.TabLabel.Size = New System.Drawing.Size(0, 13)
        Me.TabLabel.TabIndex = 3
        '
        'UrlLabel
        '
        Me.UrlLabel.AutoSize = True
        Me.UrlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UrlLabel.Location = New System.Drawing.Point(5, 31)
        Me.UrlLabel.Name = "lblURL"
        Me.UrlLabel.Size = New System.Drawing.Size(38, 13)
        Me.UrlLabel.TabIndex = 4
        Me.UrlLabel.Text = "URL : "
        '
        'TabNameLabel
        '
        Me.TabNameLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabNameLabel.Location = New System.Drawing.Point(4, 6)
        Me.TabNameLabel.Name = "lblTabname"
        Me.TabNameLabel.Size = New System.Drawing.Size(84, 15)
        Me.TabNameLabel.TabIndex = 2
        Me.TabNameLabel.Text = "Report Name:"
        '
        'DescriptionPanel
        '
        Me.DescriptionPanel.BackColor = System.Drawing.Color.White
        Me.DescriptionPanel.BackgroundImage = CType(resources.GetObject("pnlDescription.BackgroundImage"), System.Drawing.Image)
        Me.DescriptionPanel.Controls.Add(Me.PageIconBox)
        Me.DescriptionPanel.Controls.Add(Me.DescriptionLabel)
        Me.DescriptionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionPanel.Location = New System.Drawing.Point(0, 0)
        Me.DescriptionPanel.Name = "pnlDescription"
        Me.DescriptionPanel.Size = New System.Drawing.Size(485, 48)
        Me.DescriptionPanel.TabIndex = 0
        '
        'PageIconBox
        '
        Me.PageIconBox.Image = CType(resources.GetObject("PicPageIcon.Image"), System.Drawing.Image)
        Me.PageIconBox.Location = New System.Drawing.Point(11, 10)
        Me.PageIconBox.Name = "PicPageIcon"
        Me.PageIconBox.Size = New System.Drawing.Size(30, 27)
        Me.PageIconBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PageIconBox.TabIndex = 50
        Me.PageIconBox.TabStop = False
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.BackColor = System.Drawing.Color.White
        Me.DescriptionLabel.Location = New System.Drawing.Point(48, 4)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(431, 40)
        Me.DescriptionLabel.TabIndex = 0
        Me.DescriptionLabel.Text = resources.GetString("lblDescription.Text")
        '
        'CriteriaForm2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(485, 414)
        Me.Controls.Add(Me.ListPanel)
        Me.Controls.Add(Me.OperatorsAndValuesPanel)
        Me.Controls.Add(Me.OtherOptionsPanel)
        Me.Controls.Add(Me.NameAndUrlPanel)
        Me.Controls.Add(Me.DescriptionPanel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PRCriteria"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Criteria"
        Me.GroupByPanel.ResumeLayout(False)
        Me.GroupByPanel.PerformLayout()
        Me.ListPanel.ResumeLayout(False)
        Me.DateRangeGroupPanel.ResumeLayout(False)
        Me.DateRangeGroupPanel.PerformLayout()
        Me.DateRangePanel.ResumeLayout(False)
        Me.DateForPanel.ResumeLayout(False)
        Me.DateForPanel.PerformLayout()
        Me.DateValuePanel.ResumeLayout(False)
        Me.DateValuePanel.PerformLayout()
        Me.CustomDatePanel.ResumeLayout(False)
        Me.CustomDatePanel.PerformLayout()
        Me.CriteriaPanel.ResumeLayout(False)
        Me.CriteriaPanel.PerformLayout()
        Me.ValuePanel.ResumeLayout(False)
        Me.SubListPanel.ResumeLayout(False)
        Me.SubTextPanel.ResumeLayout(False)
        Me.SubTextPanel.PerformLayout()
        Me.ButtonsPanel.ResumeLayout(False)
        Me.OtherOptionsPanel.ResumeLayout(False)
        Me.NameAndUrlPanel.ResumeLayout(False)
        Me.NameAndUrlPanel.PerformLayout()
        Me.DescriptionPanel.ResumeLayout(False)
        Me.DescriptionPanel.PerformLayout()
        CType(Me.PageIconBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupByPanel As System.Windows.Forms.Panel
    Friend WithEvents GroupByLabel As System.Windows.Forms.Label
    Friend WithEvents GroupByCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ListPanel As System.Windows.Forms.Panel
    Friend WithEvents OperatorsAndValuesPanel As System.Windows.Forms.Panel
    Friend WithEvents UrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OtherOptionsPanel As System.Windows.Forms.Panel
    Friend WithEvents NameAndUrlPanel As System.Windows.Forms.Panel
    Friend WithEvents TabLabel As System.Windows.Forms.Label
    Friend WithEvents UrlLabel As System.Windows.Forms.Label
    Friend WithEvents TabNameLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents PageIconBox As System.Windows.Forms.PictureBox
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents NameUrlGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents DateRangeGroupPanel As System.Windows.Forms.Panel
    Friend WithEvents CollectDataForLabel As System.Windows.Forms.Label
    Friend WithEvents CustomDatePanel As System.Windows.Forms.Panel
    Friend WithEvents StartDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents StartDateLabel As System.Windows.Forms.Label
    Friend WithEvents DateForPanel As System.Windows.Forms.Panel
    Friend WithEvents DateRangeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents DateValuePanel As System.Windows.Forms.Panel
    Friend WithEvents DaysTextBox As System.Windows.Forms.TextBox
    Friend WithEvents EndDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents EndDateLabel As System.Windows.Forms.Label
    Friend WithEvents CriteriaPanel As System.Windows.Forms.Panel
    Friend WithEvents ValuePanel As System.Windows.Forms.Panel
    Friend WithEvents SubListPanel As System.Windows.Forms.Panel
    Friend WithEvents ListFilterValueCombo As System.Windows.Forms.ComboBox
    Friend WithEvents SubTextPanel As System.Windows.Forms.Panel
    Friend WithEvents FilterValueTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OrButton As System.Windows.Forms.Button
    Friend WithEvents AndButton As System.Windows.Forms.Button
    Friend WithEvents OpenButton As System.Windows.Forms.Button
    Friend WithEvents CloseFilterButton As System.Windows.Forms.Button
    Friend WithEvents ButtonsPanel As System.Windows.Forms.Panel
    Friend WithEvents ApplyToButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents OpenDeleteButton As System.Windows.Forms.Button
    Friend WithEvents CloseDeleteButton As System.Windows.Forms.Button
    Friend WithEvents DeleteButton As System.Windows.Forms.Button
    Friend WithEvents ClearAllButton As System.Windows.Forms.Button
    Friend WithEvents ValueLabel As System.Windows.Forms.Label
    Friend WithEvents OperatorLabel As System.Windows.Forms.Label
    Friend WithEvents FieldLabel As System.Windows.Forms.Label
    Friend WithEvents OperatorCombo As System.Windows.Forms.ComboBox
    Friend WithEvents FieldCombo As System.Windows.Forms.ComboBox
    Friend WithEvents CriteriaList As System.Windows.Forms.ListBox
    Friend WithEvents FilterGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents DaysLabel As System.Windows.Forms.Label
    Friend WithEvents DateRangePanel As System.Windows.Forms.Panel

End Class
