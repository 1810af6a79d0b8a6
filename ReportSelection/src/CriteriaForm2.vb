' Lets the user build a line-based filter for one report, choose a group-by field and a date
' range, and hands the results back through public fields and shared settings. The constructor
' stores the report name, the URLs, the caller's grid and any existing filter text. Load then
' fills the field, operator and group-by lists and restores the range and dates from the grid's
' current row. Each AND or OR click checks the value, formats one criteria line and appends it to
' CriteriaList, and the bracket buttons edit the selected line. OK checks the date range and
' bracket balance, joins the lines into CriteriaText and, if Apply To was confirmed, copies the
' result into the matching snapshot grid rows.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

''' <summary>
''' The form keeps its state in the fields below and in the list, combo and panel controls.
''' Validation reads the current combo text rather than any cached copy, so the checks always use
''' what is on screen at the moment the button is pressed.
''' </summary>
Public Class CriteriaForm2
    ''' <summary>
    ''' Filter text read by the caller after OK. IsValidCriteria sets it to empty at the start of
    ''' each run and fills it only when the brackets balance, joining the CriteriaList lines with
    ''' CRLF.
    ''' </summary>
    Public CriteriaText As String
    ''' <summary>
    ''' The caller's grid. Its current row supplies the saved CollectDataFor, Days, StartDate,
    ''' EndDate and GroupBy cells on load, and its row count bounds the loop in ApplyToAll.
    ''' </summary>
    Public ReportGrid As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' Tree returned by the Apply To dialog. ApplyToAll reads only its top-level nodes and applies
    ''' only the checked ones.
    ''' </summary>
    Private m_MyTree As TreeView
    Private m_strReportName, m_strSiteURL, m_strReportURL As String
    ''' <summary>
    ''' Upper bound for the N value and for how far back a custom start may go. It holds days, weeks
    ''' or months depending on the chosen range. It is recomputed before each check, and for report
    ''' names that GetReportMaximumDays does not list it keeps its previous value, which starts at
    ''' zero.
    ''' </summary>
    Private n_CngLogMaxDays As Integer
    ''' <summary>
    ''' Trimmed incoming filter. When it is non-empty, Load splits it into CriteriaList lines.
    ''' </summary>
    Private m_strFilter As String = ""
    Private applyToConfirmed As Boolean = False
    ''' <summary>
    ''' Type name of the selected field, such as System.String. LoadOperators sets it, and
    ''' OperatorCombo_SelectedIndexChanged reads it to choose between the date list and the text
    ''' box.
    ''' </summary>
    Private m_fldDataType As String
    ''' <summary>
    ''' Set by Load when at least one group-by field was loaded.
    ''' </summary>
    Public HasGroupBy As Boolean = False
    ''' <summary>
    ''' Copied from GroupByCombo when OK succeeds. ApplyToAll writes it into the GroupBy column.
    ''' </summary>
    Public GroupByField As String
    ''' <summary>
    ''' Set by Load when the report offers the N days option.
    ''' </summary>
    Public UsesNDays As Boolean = False
    Private CancelFlg As Boolean = False
    ''' <summary>
    ''' Count taken from the text box on a successful OK for the three N ranges. ApplyToAll copies
    ''' it into the Days column.
    ''' </summary>
    Public DaysValue As Integer = 0
    ''' <summary>
    ''' Range saved on OK: the combo text, or Custom for a custom date range. It is also stored in
    ''' Common.gdaterange.
    ''' </summary>
    Public DateRangeValue As String
    Private Const tblUDViews As String = "PRCriteria"
    ''' <summary>
    ''' Set when the report is an enhanced usage report. LoadOperators then skips the table type
    ''' lookup and treats only Total Hits as a number.
    ''' </summary>
    Private Enhanced As Boolean

    ''' <summary>
    ''' Only stores its arguments; every list is filled later in Load. Load reads
    ''' ReportGrid.CurrentRow, so the grid passed in should have a selected row, otherwise the error
    ''' is logged and the rest of Load is skipped.
    ''' </summary>
    Public Sub New(ByVal strSiteURL As String, ByVal strReportName As String, ByVal strReportURL As String, ByVal myDataGridView As DataGridView, ByVal strFilter As String)
        InitializeComponent()
        m_strReportName = strReportName
        m_strSiteURL = strSiteURL
        m_strReportURL = strReportURL
        ' Trimming makes a filter of blanks count as empty in Load.
        m_strFilter = Trim(strFilter)
        ReportGrid = myDataGridView

    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: default dates, range list, saved range, visibility, field and
    ''' group-by lists, form size, values from the grid row, and finally the stored filter. Any
    ''' exception outside the inner Try is logged and ends the load with the form only partly
    ''' filled.
    ''' </summary>
    Private Sub CriteriaForm2_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim hasNDaysOption As Boolean
        Dim strSortedList As String
        Try
            ' The default custom range is the 30 days ending today. It stays in place unless the
            ' grid row supplies its own start and end dates.
            StartDatePicker.Value = DateAdd(DateInterval.Day, -30, System.DateTime.Today)
            EndDatePicker.Value = System.DateTime.Today

            hasNDaysOption = False
            DaysLabel.Visible = False

            ReportNameLabel.Text = m_strReportName
            UrlTextBox.Text = m_strReportURL

            SubTextPanel.Visible = True
            SubTextPanel.Dock = DockStyle.Fill
            FilterValueTextBox.Dock = DockStyle.Fill
            ' The four monthly usage reports replace the combo's list with week, day and month
            ' choices. Every other report keeps whatever list the combo already holds. Index 3 of
            ' the new list is Last N Days.
            If m_strReportName = "Page Hits - Monthly Usage" Or _
                       m_strReportName = "Site Visitors - Monthly Usage" Or _
                       m_strReportName = "Site Hits Summary - Monthly Usage" Or _
                       m_strReportName = "List Hits - Monthly Usage" Then
                DateRangeCombo.Items.Clear()
                DateRangeCombo.Items.Add("This Week")
                DateRangeCombo.Items.Add("Last Week")
                DateRangeCombo.Items.Add("Last N Weeks")
                DateRangeCombo.Items.Add("Last N Days")
                DateRangeCombo.Items.Add("This Month")
                DateRangeCombo.Items.Add("Last Month")
                DateRangeCombo.Items.Add("Last N Months")
                DateRangeCombo.Items.Add("Custom Date")
                DateRangeCombo.SelectedIndex = 3
            End If
            ' Restore the last saved date range
            If Common.gdaterange = "" Then
                DateRangeCombo.Text = "Last N Days"
            ElseIf Common.gdaterange = "Custom" Then
                DateRangeCombo.Text = "Custom Date"
            Else
                DateRangeCombo.Text = Common.gdaterange
            End If

            ' The unit label and the count box appear only for the three N ranges.
            ' DateRangeCombo_SelectedIndexChanged keeps them in step afterwards.
            If DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks" Then
                DaysLabel.Visible = True
            Else
                DaysLabel.Visible = False
            End If

            If DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks" Then
                DaysTextBox.Visible = True
            Else
                DaysTextBox.Visible = False
            End If

            CustomDatePanel.Visible = DateRangeCombo.Text = "Custom Date"
            ' Runs before LoadCriteria adds the stored lines. It disables the bracket and delete
            ' buttons and sets the AND/OR buttons for whatever CriteriaList holds at this point.
            ResetTmpFields()
            ' Fills FieldCombo and selects the first field, which fires LoadOperators. LoadFields
            ' also sets Enhanced, so the operator types match the report kind.
            LoadFields()
            ' A fresh report is looked up by the constructor's name, and a report loaded from file
            ' by the current report's name. A fresh enhanced usage report gets no group-by list,
            ' while a loaded one gets its field list. Other loaded reports use the selected
            ' fields, with CRLF turned into the pipe separator.
            If Not DatabaseManager.ReportLoadedFromFile Then
                If CommonFunctions.IsEnhancedSTSUsageReport(m_strReportName) Then
                    Enhanced = True
                    strSortedList = ""
                Else
                    strSortedList = CommonFunctions.GetReportGroupByFields(m_strReportName, True)
                End If
            Else
                If CommonFunctions.IsEnhancedSTSUsageReport(ReportManager.CurrentReport.ReportName) Then
                    Enhanced = True
                    strSortedList = CommonFunctions.GetFieldsForSTSUsageReport(ReportManager.CurrentReport.ReportName)
                Else
                    strSortedList = DatabaseManager.SelectedFields.Replace(vbCrLf, "|")
                End If
            End If


            ' Every branch above assigns strSortedList, so any non-empty list shows the group-by
            ' panel.
            If strSortedList.Length > 0 Then
                LoadGroupByFields(strSortedList)
                OtherOptionsPanel.Visible = True
                HasGroupBy = True
            End If


            ' With the group-by panel the form is 30 pixels taller. Common.changelocation moves
            ' the criteria panel down 40 pixels and adds 40 to the height, so both flags together
            ' give 445.
            If OtherOptionsPanel.Visible = True Then
                If Common.changelocation = True Then
                    Me.Height = 445
                    CriteriaPanel.Location = New Point(0, 40)
                Else
                    Me.Height = 405
                    CriteriaPanel.Location = New Point(0, 0)
                End If
            Else
                If Common.changelocation = True Then
                    Me.Height = 415           'without group by
                    CriteriaPanel.Location = New Point(0, 40)
                Else
                    Me.Height = 375
                    CriteriaPanel.Location = New Point(0, 0)
                End If
            End If
            ' The N days option is looked up by the same name rule as the field lists above.
            If Not DatabaseManager.ReportLoadedFromFile Then
                hasNDaysOption = CommonFunctions.DoesReportHaveNDaysOption(m_strReportName)
            Else
                hasNDaysOption = CommonFunctions.DoesReportHaveNDaysOption(ReportManager.CurrentReport.ReportName)
            End If

            Dim isCustomRange As Boolean
            If ReportGrid.CurrentRow.Cells("CollectDataFor").Value = "Custom" Then
                isCustomRange = True
            Else
                isCustomRange = False
            End If
            ' Errors while reading the row's cells are logged here, so the stored filter below is
            ' still loaded.
            Try
                ' For reports with the N option, the range panel is shown and the row's Days value
                ' fills the box. Setting DateRangeCombo.Text from the row replaces the range
                ' restored from Common.gdaterange above.
                If hasNDaysOption = True Then
                    DateRangeGroupPanel.Visible = True
                    UsesNDays = True
                    DaysTextBox.Text = ReportGrid.CurrentRow.Cells("Days").Value.ToString
                    DateRangeCombo.Text = ReportGrid.CurrentRow.Cells("CollectDataFor").Value
                    ' Dates are copied only when the row holds a start date. The end date is taken
                    ' from the same row without a separate check.
                    If Not ReportGrid.CurrentRow.Cells("StartDate").Value.ToString Is Nothing And Not ReportGrid.CurrentRow.Cells("StartDate").Value.ToString = "" Then
                        StartDatePicker.Value = ReportGrid.CurrentRow.Cells("StartDate").Value
                        EndDatePicker.Value = ReportGrid.CurrentRow.Cells("EndDate").Value
                    End If
                Else

                    ' Reports without the N option get a count of zero, but still take their range
                    ' and dates from the row.
                    DaysTextBox.Text = "0"
                    DateRangeCombo.Text = ReportGrid.CurrentRow.Cells("CollectDataFor").Value
                    If ReportGrid.CurrentRow.Cells("StartDate").Value IsNot Nothing And ReportGrid.CurrentRow.Cells("StartDate").Value <> "" Then
                        StartDatePicker.Value = ReportGrid.CurrentRow.Cells("StartDate").Value
                        EndDatePicker.Value = ReportGrid.CurrentRow.Cells("EndDate").Value
                    End If
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteria", "Load()", ex.Message)
            End Try

            ' A stored filter puts the form in the same state as after adding lines by hand: AND
            ' mode, with OR, Clear All and OK enabled. Selecting the last line enables the bracket
            ' and delete buttons through CriteriaList_SelectedIndexChanged.
            If Not m_strFilter = "" Then
                LoadCriteria(m_strFilter)

                AndButton.Text = "'&AND' to Filter"
                OrButton.Enabled = True
                ClearAllButton.Enabled = True
                OkButton.Enabled = True
                CriteriaList.SelectedIndex = CriteriaList.Items.Count - 1
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteria", "Load()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order: for the N ranges the count must be a number, above zero and within the
    ''' limit; custom dates must not be in the future and must be in order. Then IsValidCriteria
    ''' runs, which checks the dates against the limit and checks the brackets. Any failure shows a
    ''' message and leaves the form open, and only a full pass sets DialogResult to OK.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        ' Written before any check, so the shared value changes even when OK is rejected.
        ' IsValidCriteria overwrites it with Custom Date for custom ranges.
        Common.CollectDataFor = DateRangeCombo.Text
        If DateRangeGroupPanel.Visible = True Then
            If DateRangeCombo.Text = "Last N Months" Then
                ' For months and weeks the limit is a count of months or weeks, so n_CngLogMaxDays
                ' and maximumCount are in the unit shown next to the text box.
                n_CngLogMaxDays = CommonFunctions.GetReportMaximumMonths(m_strReportName, m_strReportURL)
            ElseIf DateRangeCombo.Text = "Last N Weeks" Then
                n_CngLogMaxDays = CommonFunctions.GetReportMaximumWeeks(m_strReportName, m_strReportURL)
            Else
                ' The day limit, based on the site's age, also serves Custom Date and the fixed
                ' ranges such as This Week.
                GetReportMaximumDays()
            End If
            Dim maximumCount As Integer = n_CngLogMaxDays
            Dim i As Integer
            ' Text that is not a number blocks OK only for the N ranges. For other ranges the box
            ' is ignored.
            If Integer.TryParse(DaysTextBox.Text, i) = False Then
                If DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks" Then
                    MessageBox.Show("Enter a valid number in 'days' field", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    DaysTextBox.Text = ""
                    Exit Sub
                End If
            End If
            If DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks" Then
                ' TryParse above has already accepted the text for these ranges, so the conversion
                ' succeeds here. A count of zero or below is replaced with 30 and the user must
                ' press OK again.
                If Convert.ToInt32(DaysTextBox.Text) <= 0 Then
                    MessageBox.Show("Please enter a value greater than 0 ", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    DaysTextBox.Text = "30"
                    DaysTextBox.Focus()
                    Exit Sub
                End If
                ' Example: Last N Weeks with a weekly maximum of 12 and 20 typed shows the limit,
                ' puts 12 in the box and keeps the form open.
                If Val(DaysTextBox.Text) > maximumCount Then
                    MessageBox.Show("Please enter a value less than or equal to " & maximumCount & ".", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    DaysTextBox.Text = CStr(maximumCount)
                    DaysTextBox.Focus()
                    Exit Sub
                End If
            End If
            ' The three custom checks compare only the date parts, so the time of day on the
            ' pickers does not matter.
            If EndDatePicker.Value.Date > System.DateTime.Today And DateRangeCombo.Text = "Custom Date" Then
                MessageBox.Show("End date should not exceed today's date.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            If StartDatePicker.Value.Date > System.DateTime.Today And DateRangeCombo.Text = "Custom Date" Then
                MessageBox.Show("Start date should not exceed today's date.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If


            If EndDatePicker.Value.Date < StartDatePicker.Value.Date And DateRangeCombo.Text = "Custom Date" Then
                MessageBox.Show("End date should be greater than or equal to start date.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

        End If

        ' IsValidCriteria also rebuilds CriteriaText, which ApplyToAll and the caller read.
        If IsValidCriteria() Then
            GroupByField = GroupByCombo.Text
            If DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks" Then
                ' If the count box is hidden, DateRangeValue and DaysValue keep their earlier
                ' values, and that DateRangeValue is what gets stored in Common.gdaterange.
                If DaysTextBox.Visible = True Then
                    DateRangeValue = DateRangeCombo.Text
                    DaysValue = CInt(DaysTextBox.Text)
                End If
            ElseIf DateRangeCombo.Text = "Custom Date" Then
                DateRangeValue = "Custom"
            Else
                DateRangeValue = DateRangeCombo.Text
            End If
            ' Saved so that the next Load of this form restores the same range.
            Common.gdaterange = DateRangeValue
            ' applyToConfirmed is set only when Apply To closes with OK, which is also when m_MyTree
            ' is filled, so ApplyToAll always has a tree to read.
            If applyToConfirmed = True Then
                ApplyToAll()
            End If
            DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub

    ''' <summary>
    ''' A new field can have a different type, so the operator list and value label are rebuilt.
    ''' </summary>
    Private Sub FieldCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FieldCombo.SelectedIndexChanged
        LoadOperators()
    End Sub

    ''' <summary>
    ''' Turns on the line-editing buttons once any line is selected. Only ResetTmpFields,
    ''' DeleteButton_Click when the list empties, and ClearAllButton_Click turn them off again.
    ''' </summary>
    Private Sub CriteriaList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CriteriaList.SelectedIndexChanged
        If CriteriaList.SelectedIndex >= 0 Then
            OpenDeleteButton.Enabled = True
            CloseDeleteButton.Enabled = True
            OpenButton.Enabled = True
            CloseFilterButton.Enabled = True
            DeleteButton.Enabled = True
            ClearAllButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens only when the current dates and brackets pass IsValidCriteria, which also
    ''' refreshes CriteriaText. Cancelling it leaves any earlier tree and confirmation as they were.
    ''' </summary>
    Private Sub ApplyToButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplyToButton.Click
        Using myfrmApplyTo As New CriteriaDialog("Criteria", m_strReportURL)
            With myfrmApplyTo
                If IsValidCriteria() Then
                    .ShowDialog()
                    If .DialogResult = Windows.Forms.DialogResult.OK Then
                        m_MyTree = .TNodes
                        applyToConfirmed = True
                    End If
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Passes digits and control keys such as Backspace, and marks every other typed character as
    ''' handled so it is dropped.
    ''' </summary>
    Private Sub HandleKeyPress(ByVal s As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not Char.IsDigit(e.KeyChar) And Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Puts focus on the field list and disables the buttons that need a selected line.
    ''' </summary>
    Private Sub ResetTmpFields()
        Me.ActiveControl = FieldCombo
        CloseFilterButton.Enabled = False
        DeleteButton.Enabled = False
        OpenButton.Enabled = False
        CloseDeleteButton.Enabled = False
        OpenDeleteButton.Enabled = False

        ' When lines exist, the first is selected and the first button is labelled for AND
        ' joining.
        If CriteriaList.Items.Count = 0 Then
            ClearAllButton.Enabled = False
            OrButton.Enabled = False
        ElseIf CriteriaList.Items.Count > 0 Then
            CriteriaList.SelectedIndex = 0
            AndButton.Text = "'&AND' to Filter"
            OrButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Splits the pipe-separated names into GroupByCombo, for example Site|List|User gives three
    ''' items, then selects the grid row's saved GroupBy value. A missing row or cell is logged.
    ''' </summary>
    Private Sub LoadGroupByFields(ByVal strfieldstoshow As String)
        Dim i As Integer
        Dim strFields() As String
        Try
            If Not strfieldstoshow = "" Then
                strFields = Split(strfieldstoshow, "|")
                If Not strFields Is Nothing Then
                    For i = 0 To UBound(strFields)
                        GroupByCombo.Items.Add(strFields(i).ToString)
                    Next
                End If
            End If
            GroupByCombo.SelectedItem = ReportGrid.CurrentRow.Cells("GroupBy").Value.ToString
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteria", "LoadGroupByFields()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets a failed lookup leave strFieldList unset and carry on. The combo
    ''' then stays empty, the failing selection is skipped, and the cursor is still restored at the
    ''' end.
    ''' </summary>
    Private Sub LoadFields()
        On Error Resume Next
        Me.Cursor = Cursors.WaitCursor
        Dim intFields As Integer
        Dim strFieldList As String
        ' There are three sources of fields: enhanced usage reports, the two metadata reports with
        ' dynamic fields, and the general table lookup, which is given the site URL.
        If Not DatabaseManager.ReportLoadedFromFile Then
            If CommonFunctions.IsEnhancedSTSUsageReport(m_strReportName) Then
                Enhanced = True
                strFieldList = CommonFunctions.GetFieldsForSTSUsageReport(m_strReportName)
            Else
                If String.Equals(m_strReportName, "List Item Metadata") Or String.Equals(m_strReportName, "Managed Metadata Collection") Then
                    strFieldList = DataTableOperations.GetDynamicReportsFields(m_strReportName)
                Else
                    strFieldList = DataTableOperations.GetFields(m_strSiteURL, m_strReportName, True, "", "", "")
                End If
            End If
        Else
            If CommonFunctions.IsEnhancedSTSUsageReport(ReportManager.CurrentReport.ReportName) Then
                Enhanced = True
                strFieldList = CommonFunctions.GetFieldsForSTSUsageReport(ReportManager.CurrentReport.ReportName)
            Else
                If String.Equals(ReportManager.CurrentReport.ReportName, "List Item Metadata") Or String.Equals(ReportManager.CurrentReport.ReportName, "Managed Metadata Collection") Then
                    strFieldList = DataTableOperations.GetDynamicReportsFields(ReportManager.CurrentReport.ReportName)
                Else
                    strFieldList = DataTableOperations.GetFields(m_strSiteURL, ReportManager.CurrentReport.ReportName, True, "", "", "")
                End If
            End If
        End If

        ' Visited Time is dropped from the List Visits fields. The match includes the leading
        ' pipe, so it is removed only when it is not the first field. This test uses the current
        ' report's name even for a fresh report.
        If ReportManager.CurrentReport.ReportName = "List Visits" Then
            strFieldList = strFieldList.Replace("|Visited Time", "")
        End If

        If Not strFieldList = "" Then
            Dim strFields() As String = Split(strFieldList, "|")
            If Not strFields Is Nothing Then
                For intFields = 0 To UBound(strFields)
                    FieldCombo.Items.Add(strFields(intFields))
                Next
            End If
        End If
        ' Selecting the first field fires FieldCombo_SelectedIndexChanged, which fills the
        ' operators.
        FieldCombo.SelectedIndex = 0
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Works out the field's type name, then the operator list and value label from it. The label
    ''' text set at the end is what Build_Criteria reads to choose the literal format, so both must
    ''' use the same strings.
    ''' </summary>
    Private Sub LoadOperators()
        OperatorCombo.Items.Clear()

        If Not DatabaseManager.ReportLoadedFromFile Then
            If Enhanced = True Then
                If FieldCombo.Text = "Total Hits" Then
                    m_fldDataType = "System.Int32"
                Else
                    m_fldDataType = "System.String"
                End If
            Else
                ' These three reports return their date and time columns as System.Object. They
                ' are treated as dates so the comparison operators appear, and the metadata
                ' reports treat every field as text.
                m_fldDataType = DataTableOperations.GetFieldDataType(m_strSiteURL, DataTableOperations.GetTableName(m_strSiteURL, m_strReportName), FieldCombo.Text, "")
                If m_strReportName = "List Visits" Or m_strReportName = "Content Alerts" Or m_strReportName = "Site User Logon" Then
                    If m_fldDataType = "System.Object" Then
                        m_fldDataType = "System.DateTime"
                    End If
                End If
                If m_strReportName = "List Item Metadata" Or m_strReportName = "Managed Metadata Collection" Then
                    m_fldDataType = "System.String"
                End If
            End If
        Else
            If Enhanced = True Then
                If FieldCombo.Text = "Total Hits" Then
                    m_fldDataType = "System.Int32"
                Else
                    m_fldDataType = "System.String"
                End If
            Else
                m_fldDataType = DataTableOperations.GetFieldDataType(m_strSiteURL, DataTableOperations.GetTableName(m_strSiteURL, ReportManager.CurrentReport.ReportName), FieldCombo.Text, "")
                If ReportManager.CurrentReport.ReportName = "List Visits" Or ReportManager.CurrentReport.ReportName = "Content Alerts" Or ReportManager.CurrentReport.ReportName = "Site User Logon" Then
                    If m_fldDataType = "System.Object" Then
                        m_fldDataType = "System.DateTime"
                    End If
                End If

                If ReportManager.CurrentReport.ReportName = "List Item Metadata" Or ReportManager.CurrentReport.ReportName = "Managed Metadata Collection" Then
                    m_fldDataType = "System.String"
                End If
            End If
        End If
        ' Numbers and dates share the comparison list. Any other type, including an unmapped
        ' System.Object, gets the text operators.
        If m_fldDataType = "System.Int32" Or m_fldDataType = "System.Double" Then
            OperatorCombo.Items.Add("=")
            OperatorCombo.Items.Add("<>")
            OperatorCombo.Items.Add(">")
            OperatorCombo.Items.Add(">=")
            OperatorCombo.Items.Add("<")
            OperatorCombo.Items.Add("<=")
            OperatorCombo.Items.Add("Is Null")
            OperatorCombo.Items.Add("Is Not Null")
        ElseIf m_fldDataType = "System.DateTime" Then
            OperatorCombo.Items.Add("=")
            OperatorCombo.Items.Add("<>")
            OperatorCombo.Items.Add(">")
            OperatorCombo.Items.Add(">=")
            OperatorCombo.Items.Add("<")
            OperatorCombo.Items.Add("<=")
            OperatorCombo.Items.Add("Is Null")
            OperatorCombo.Items.Add("Is Not Null")
        Else
            OperatorCombo.Items.Add("=")
            OperatorCombo.Items.Add("<>")
            OperatorCombo.Items.Add("Starts With")
            OperatorCombo.Items.Add("Does Not Start With")
            OperatorCombo.Items.Add("Ends With")
            OperatorCombo.Items.Add("Does Not End With")
            OperatorCombo.Items.Add("Contains")
            OperatorCombo.Items.Add("Does Not Contain")
            OperatorCombo.Items.Add("Is Null")
            OperatorCombo.Items.Add("Is Not Null")
        End If
        ' After Clear the index is -1, so selecting the first operator always fires
        ' OperatorCombo_SelectedIndexChanged, which shows the matching value panel.
        OperatorCombo.SelectedIndex = 0

        ' A type not listed here, or a date field of the three reports with a name not listed
        ' below, leaves ValueLabel's text unchanged.
        Select Case m_fldDataType
            Case "System.String"
                ValueLabel.Text = "Value (String Format)"
                ValueLabel.Refresh()
            Case "System.Int32", "System.Double"
                ValueLabel.Text = "Value (Number Format)"
                ValueLabel.Refresh()
            Case "System.DateTime"
                ' For these reports the label shows the expected input format. Build_Criteria
                ' matches these exact strings to pick Date, ToLongTimeString or ToShortTimeString.
                If m_strReportName = "List Visits" Or m_strReportName = "Content Alerts" Or m_strReportName = "Site User Logon" Then
                    If FieldCombo.Text = "Visited Date" Or FieldCombo.Text = "Logon Date" Then
                        ValueLabel.Text = "Value (MM/DD/YY)"
                    ElseIf FieldCombo.Text = "Visited Time" Or FieldCombo.Text = "Logon Time" Then
                        ValueLabel.Text = "Value (hh:mm:ss AM)"
                    ElseIf FieldCombo.Text = "Alert Time" Then
                        ValueLabel.Text = "Value (hh:mm AM)"
                    End If
                Else
                    ValueLabel.Text = "Value"
                End If
                ValueLabel.Refresh()
        End Select
    End Sub

    ''' <summary>
    ''' Splits the stored filter at CRLF, the separator IsValidCriteria uses when joining, so a
    ''' saved filter comes back as the same lines.
    ''' </summary>
    Private Sub LoadCriteria(ByVal pstrCriteria As String)
        Dim i As Integer
        Dim strCriteria() As String
        If Not pstrCriteria = "" Then
            strCriteria = Split(pstrCriteria, vbCrLf)
            If Not strCriteria Is Nothing Then
                For i = 0 To UBound(strCriteria)
                    CriteriaList.Items.Add(strCriteria(i).ToString)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' prefix is AND, OR or empty, padded to four characters so lines align and the bracket code
    ''' can expect the first bracket at position 5. Example: prefix OR, field Title, operator
    ''' Contains and value abc give OR  [Title] Contains 'abc'.
    ''' </summary>
    Private Sub Build_Criteria(ByVal prefix As String)
        Dim strCriteria As String = ""
        AndButton.Text = "'&AND' to Filter"
        If Not prefix = "" Then
            prefix = prefix.PadRight(4, " "c)
        End If

        If Not OperatorCombo.Text = "Is Null" And Not OperatorCombo.Text = "Is Not Null" Then
            If ValueLabel.Text = "Value (String Format)" Then
                strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text & " '" & FilterValueTextBox.Text & "'"
            ElseIf ValueLabel.Text = "Value (Number Format)" Then
                ' Number values follow the operator with no space, for example [Total Hits] >=10.
                strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text & FilterValueTextBox.Text
            ElseIf ValueLabel.Text = "Value" Then
                If FilterValueTextBox.Visible = True Then
                    If InStr(FilterValueTextBox.Text, " ") = 0 Then
                        ' A date with no space has no time part, so the end of the day (for > and <=)
                        ' or midnight is appended to form a full date-time literal between # signs.
                        strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text & " #" & FilterValueTextBox.Text & If(OperatorCombo.Text = ">" Or OperatorCombo.Text = "<=", " 11:59:59 PM#", " 12:00:00 AM#")
                    Else
                        strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text & " #" & FilterValueTextBox.Text & "#"
                    End If
                Else
                    ' When the date list is shown in place of the text box (the = operator on a
                    ' date field), the chosen list entry is written inside square brackets.
                    strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text & " [" & ListFilterValueCombo.Text & "] "
                End If

            ElseIf ValueLabel.Text = "Value (MM/DD/YY)" Then
                ' These three convert the typed text with Common.FormatDateTime and keep only the
                ' date, the long time or the short time, written inside quotes.
                strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text & " '" & Common.FormatDateTime(FilterValueTextBox.Text).Date & "'"

            ElseIf ValueLabel.Text = "Value (hh:mm:ss AM)" Then
                strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text & " '" & Common.FormatDateTime(FilterValueTextBox.Text).ToLongTimeString & "'"
            ElseIf ValueLabel.Text = "Value (hh:mm AM)" Then
                strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text & " '" & Common.FormatDateTime(FilterValueTextBox.Text).ToShortTimeString & "'"
            End If
        Else
            ' Null tests take no value, for example [Title] Is Null.
            strCriteria = prefix & "[" & FieldCombo.Text & "] " & OperatorCombo.Text
        End If

        ' The new line is selected, which enables the bracket and delete buttons.
        CriteriaList.Items.Add(strCriteria)
        OrButton.Enabled = True
        ClearAllButton.Enabled = True
        CriteriaList.SelectedIndex = CriteriaList.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Measures one line's brackets by position arithmetic. For an opening bracket it returns the
    ''' distance from the expected start to the first square bracket, so AND (([Title] gives 7 minus
    ''' 5, which is 2. For a closing bracket it returns 0 unless the line ends with one, otherwise
    ''' it counts the characters after the last quote, or after the text with closing brackets
    ''' trimmed off when there is no quote.
    ''' </summary>
    Private Function GetStrPos(ByVal str As String, ByVal delimiter As String) As Integer
        Dim start, length As Integer
        If delimiter = "(" Then
            If str.StartsWith("AND ") Or str.StartsWith("OR  ") Then
                start = 5
            Else
                start = 1
            End If
            length = InStr(str, "[")
        Else
            If Not str.EndsWith(")") Then
                Return 0
            End If
            length = Len(str)
            start = InStrRev(str, "'")
            If start = 0 Then
                start = Len(str.TrimEnd(")"c))
            End If
        End If
        GetStrPos = length - start
    End Function

    ''' <summary>
    ''' Has two stages. When the range panel is visible, the range is checked against a freshly
    ''' computed limit. Then the brackets are counted over all lines. Every failure path shows a
    ''' message and returns False. On success, CriteriaText holds the lines joined by CRLF.
    ''' </summary>
    Private Function IsValidCriteria() As Boolean
        Dim intCount, intClose, intOpen As Integer
        Dim blnValid As Boolean = False
        Dim dtEnd, dtStart As Date
        Dim strMessage() As String
        If DateRangeGroupPanel.Visible Then
            If DateRangeCombo.Text = "Last N Months" Then
                n_CngLogMaxDays = CommonFunctions.GetReportMaximumMonths(m_strReportName, m_strReportURL)
            ElseIf DateRangeCombo.Text = "Last N Weeks" Then
                n_CngLogMaxDays = CommonFunctions.GetReportMaximumWeeks(m_strReportName, m_strReportURL)
            Else
                GetReportMaximumDays()
            End If
            If DateRangeCombo.Text = "Custom Date" Then
                dtStart = StartDatePicker.Value
                dtEnd = EndDatePicker.Value
                ' An end date of today is cut to midnight, so the later comparison with today's
                ' midnight does not reject it because of its time of day.
                If dtEnd.Date = Date.Now.Date Then
                    dtEnd = Date.Now.Date
                End If
                ' Example: with a limit of 90 days, the earliest accepted start is 90 days before
                ' today. The five change log reports get a message naming that earliest date
                ' instead of the general one.
                If dtStart < DateAdd(DateInterval.Day, -n_CngLogMaxDays, System.DateTime.Today) Then
                    If m_strReportName = "Newly Added Items" Or m_strReportName = "Last Modified Items" Or m_strReportName = "Last Deleted Items" Or m_strReportName = "List Activity" Or m_strReportName = "Site Activity" Then
                        strMessage = New String() {"As per the change log configuration, ", m_strReportName, " report can be generated from ", CStr(Now.AddDays(-n_CngLogMaxDays).Date), " only. Refer change log reports help section for more information."}
                        MessageBox.Show(String.Concat(strMessage), Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Function
                    End If
                    MessageBox.Show("Start date should be greater than " & DateAdd(DateInterval.Day, -n_CngLogMaxDays, System.DateTime.Today), Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Function
                End If
                If dtStart.Date > System.DateTime.Today Then
                    MessageBox.Show("Start date should not exceed today's date.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Function
                End If
                If dtEnd < DateAdd(DateInterval.Day, -n_CngLogMaxDays, System.DateTime.Today) Then
                    MessageBox.Show("End date should be greater than " & DateAdd(DateInterval.Day, -n_CngLogMaxDays, System.DateTime.Today), Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Function
                End If
                If dtEnd > System.DateTime.Today Then
                    MessageBox.Show("End date should not exceed today's date.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Function
                End If
                ' Overrides the CollectDataFor value that OK stored from the combo.
                Common.CollectDataFor = "Custom Date"
            ElseIf DateRangeCombo.Text = "Last N Days" AndAlso DaysTextBox.Visible Then
                ' IsValidNumber also rejects zero. Audit reports are held to the limit, change log
                ' based reports are not limited here, and every other report is.
                If DaysTextBox.Text.Length = 0 Or Not IsValidNumber(DaysTextBox.Text) Then
                    MessageBox.Show("Enter a valid number in 'days' field", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    DaysTextBox.Text = ""
                    Return False
                End If
                If Not DatabaseManager.ReportLoadedFromFile Then
                    If m_strReportName.Contains("Audit") Then
                        If CDbl(DaysTextBox.Text) > n_CngLogMaxDays Then
                            MessageBox.Show("Value should be less than or equal to " & n_CngLogMaxDays.ToString & " in 'days' field.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return False
                        End If
                    ElseIf Not CommonFunctions.IsChangeLogBasedReport(m_strReportName) AndAlso CDbl(DaysTextBox.Text) > n_CngLogMaxDays Then
                        MessageBox.Show("Value should be less than or equal to " & n_CngLogMaxDays.ToString & " in 'days' field.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
                ElseIf ReportManager.CurrentReport.ReportName.Contains("Audit") Then
                    If CDbl(DaysTextBox.Text) > n_CngLogMaxDays Then
                        MessageBox.Show("Value should be less than or equal to " & n_CngLogMaxDays.ToString & " in 'days' field.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
                ElseIf Not CommonFunctions.IsChangeLogBasedReport(ReportManager.CurrentReport.ReportName) AndAlso CDbl(DaysTextBox.Text) > n_CngLogMaxDays Then
                    MessageBox.Show("Value should be less than or equal to " & n_CngLogMaxDays.ToString & " in 'days' field.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End If
            End If
        End If
        Me.Cursor = Cursors.WaitCursor
        intOpen = 0
        intClose = 0
        CriteriaText = ""
        ' Running totals. Leaving the loop as soon as closings pass openings means a ) on an early
        ' line fails even if a later line adds a (.
        For intCount = 0 To CriteriaList.Items.Count - 1
            intOpen = intOpen + GetStrPos(CStr(CriteriaList.Items(intCount)), "(")
            intClose = intClose + GetStrPos(CStr(CriteriaList.Items(intCount)), ")")
            If intClose > intOpen Then
                Exit For
            End If
        Next
        If intOpen <> intClose Then
            MessageBox.Show("Paranthesis Mismatch", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Cursor = Cursors.Default
            Return False
        End If
        blnValid = True
        For intCount = 0 To CriteriaList.Items.Count - 1
            ' The first line goes in alone, and each later line is added after CRLF.
            CriteriaText = IIf(CriteriaText = "", CriteriaList.Items(intCount), CriteriaText & vbCrLf & CriteriaList.Items(intCount))
        Next
        Me.Cursor = Cursors.Default
        Return blnValid
    End Function

    ''' <summary>
    ''' Returns True for any text CInt accepts other than zero, so negatives pass. CInt rounds, so
    ''' 2.5 becomes 2 and passes, while 0.4 becomes 0 and fails. A conversion error gives False.
    ''' </summary>
    Private Function IsValidNumber(ByVal strValue As String) As Boolean
        Dim intValue As Integer
        Dim blnValid As Boolean = False
        Try
            intValue = CInt(strValue)
            If intValue <> 0 Then
                blnValid = True
            End If
        Catch ex As Exception
            blnValid = False
        End Try
        Return blnValid
    End Function

    ''' <summary>
    ''' For each checked top-level report in the Apply To tree, every snapshot row whose column 1
    ''' matches the node text gets the criteria in column 5, the group-by field and the day count.
    ''' The row count comes from ReportGrid while the rows are read from ReportManager.SnapshotGrid,
    ''' so both need the same rows.
    ''' </summary>
    Private Sub ApplyToAll()
        Dim objNode As TreeNode
        Dim intRow As Integer
        For Each objNode In m_MyTree.Nodes
            If objNode.Checked Then
                For intRow = 0 To ReportGrid.RowCount - 1
                    If objNode.Text = ReportManager.SnapshotGrid(1, intRow).Value Then
                        ReportManager.SnapshotGrid(5, intRow).Value = CriteriaText
                        ReportManager.SnapshotGrid("GroupBy", intRow).Value = GroupByField
                        ReportManager.SnapshotGrid("Days", intRow).Value = DaysValue
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Both buttons share this handler. AddCriteria uses the sender to pick the prefix, and the
    ''' value box is cleared only after a line has been added.
    ''' </summary>
    Private Sub AndOr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OrButton.Click, AndButton.Click
        If IsValidData() Then
            AddCriteria(sender)
            FilterValueTextBox.Text = ""
            OkButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Adds an opening bracket after the AND or OR prefix, or at the front of a line without one.
    ''' Example: AND [Title] = 'x' becomes AND ([Title] = 'x', and pressing again gives AND ((.
    ''' </summary>
    Private Sub OpenButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenButton.Click
        Dim strItem As String
        If InStr(CStr(CriteriaList.SelectedItem), "OR  ") > 0 Then
            strItem = Replace(CStr(CriteriaList.SelectedItem), "OR  ", "OR  (")
        ElseIf InStr(CStr(CriteriaList.SelectedItem), "AND ") > 0 Then
            strItem = Replace(CStr(CriteriaList.SelectedItem), "AND ", "AND (")
        Else
            strItem = "(" & CriteriaList.SelectedItem
        End If
        CriteriaList.Items(CriteriaList.SelectedIndex) = strItem
    End Sub

    Private Sub CloseFilterButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseFilterButton.Click
        ' Appends one closing bracket. Repeated presses add more, and GetStrPos counts them all.
        CriteriaList.Items(CriteriaList.SelectedIndex) = CriteriaList.SelectedItem & ")"
    End Sub

    ''' <summary>
    ''' Removes one opening bracket: the character at position 5 after a four-character prefix, or
    ''' the first character of a line without a prefix. A prefixed line whose position 5 is not ( is
    ''' left as it is.
    ''' </summary>
    Private Sub OpenDeleteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenDeleteButton.Click
        If InStr(CStr(CriteriaList.SelectedItem), "(") = 0 Then
            Exit Sub
        End If
        Dim strItem As String
        If CriteriaList.SelectedItem.ToString.StartsWith("OR  ") Or CriteriaList.SelectedItem.ToString.StartsWith("AND ") Then
            If Mid(CStr(CriteriaList.SelectedItem), 5, 1) <> "(" Then
                Exit Sub
            End If
            strItem = Mid(CStr(CriteriaList.SelectedItem), 1, 4)
            strItem &= Mid(CStr(CriteriaList.SelectedItem), 6)
        Else
            strItem = Mid(CStr(CriteriaList.SelectedItem), 2)
        End If
        CriteriaList.Items(CriteriaList.SelectedIndex) = strItem
    End Sub

    ''' <summary>
    ''' Removes one trailing closing bracket and leaves a line without one unchanged.
    ''' </summary>
    Private Sub CloseDeleteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseDeleteButton.Click
        If CriteriaList.SelectedItem.ToString.EndsWith(")") Then
            CriteriaList.Items(CriteriaList.SelectedIndex) = Mid(CStr(CriteriaList.SelectedItem), 1, Len(CriteriaList.SelectedItem) - 1)
        End If
    End Sub

    ''' <summary>
    ''' Selects the line above the deleted one, or the first line when the first was deleted. If the
    ''' new first line carries an AND or OR prefix, that text is removed so the filter does not
    ''' begin with a join word. An empty list returns the buttons to their starting state.
    ''' </summary>
    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeleteButton.Click
        Dim intIndex As Integer = CriteriaList.SelectedIndex
        CriteriaList.Items.RemoveAt(CriteriaList.SelectedIndex)
        If CriteriaList.Items.Count = 0 Then
            AndButton.Text = "&Add to Filter"
            OrButton.Enabled = False
            OpenButton.Enabled = False
            CloseFilterButton.Enabled = False
            OpenDeleteButton.Enabled = False
            CloseDeleteButton.Enabled = False
            DeleteButton.Enabled = False
            ClearAllButton.Enabled = False
            Me.ActiveControl = FieldCombo
            Exit Sub
        End If
        CriteriaList.SelectedIndex = IIf(intIndex = 0, 0, intIndex - 1)
        If InStr(CStr(CriteriaList.Items(0)), "AND ") <= 0 And InStr(CStr(CriteriaList.Items(0)), "OR  ") <= 0 Then
            Exit Sub
        End If
        If InStr(CStr(CriteriaList.Items(0)), "AND ") > 0 Then
            CriteriaList.Items(0) = Replace(CStr(CriteriaList.Items(0)), "AND ", "")
        End If
        If InStr(CStr(CriteriaList.Items(0)), "OR  ") > 0 Then
            CriteriaList.Items(0) = Replace(CStr(CriteriaList.Items(0)), "OR  ", "")
        End If
    End Sub

    ''' <summary>
    ''' Returns the form to its empty-filter state: the first button reads Add, and every line
    ''' button is off.
    ''' </summary>
    Private Sub ClearAllButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearAllButton.Click
        CriteriaList.Items.Clear()
        AndButton.Text = "&Add to Filter"
        OrButton.Enabled = False
        OpenButton.Enabled = False
        CloseFilterButton.Enabled = False
        OpenDeleteButton.Enabled = False
        CloseDeleteButton.Enabled = False
        DeleteButton.Enabled = False
        ClearAllButton.Enabled = False
        Me.ActiveControl = FieldCombo
    End Sub

    ''' <summary>
    ''' Enter calls AddCriteria with AndButton as the sender, so the line gets AND, or no prefix
    ''' when it is the first. IsValidData is not run on this path and the box keeps its text.
    ''' </summary>
    Private Sub FilterValue_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyValue = Keys.Enter Then
            AddCriteria(AndButton)
        End If
    End Sub

    ''' <summary>
    ''' The AND button adds no prefix to the first line, while OR always adds one, even on the first
    ''' line.
    ''' </summary>
    Private Sub AddCriteria(ByVal sender As Object)
        Build_Criteria(IIf(sender Is AndButton, IIf(CriteriaList.Items.Count > 0, "AND", ""), "OR"))
        OkButton.Enabled = True
    End Sub

    ''' <summary>
    ''' Shows exactly one value panel: the date list for = on a date field, otherwise the text box,
    ''' which is disabled for null tests. Build_Criteria checks FilterValueTextBox.Visible to decide
    ''' which value to use.
    ''' </summary>
    Private Sub OperatorCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OperatorCombo.SelectedIndexChanged
        SubListPanel.Visible = False
        SubTextPanel.Visible = False
        If OperatorCombo.Text = "Is Null" Or OperatorCombo.Text = "Is Not Null" Then
            FilterValueTextBox.Enabled = False
            SubTextPanel.Visible = True
            SubTextPanel.Dock = DockStyle.Fill
            FilterValueTextBox.Dock = DockStyle.Fill
        ElseIf OperatorCombo.Text = "=" And m_fldDataType = "System.DateTime" Then
            SubListPanel.Visible = True
            SubListPanel.Dock = DockStyle.Fill
            ListFilterValueCombo.Dock = DockStyle.Fill
            ListFilterValueCombo.SelectedIndex = 0
        Else
            SubTextPanel.Visible = True
            SubTextPanel.Dock = DockStyle.Fill
            FilterValueTextBox.Dock = DockStyle.Fill
            FilterValueTextBox.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Checks the value against the type from the table lookup, not the m_fldDataType that
    ''' LoadOperators may have adjusted. It returns True only by reaching the end; each failed check
    ''' shows a message and exits with the default False.
    ''' </summary>
    Private Function IsValidData() As Boolean
        Dim strDataType As String
        Dim strCriteriaAppend As String = ""

        If Not DatabaseManager.ReportLoadedFromFile Then
            strDataType = DataTableOperations.GetFieldDataType(m_strSiteURL, DataTableOperations.GetTableName(m_strSiteURL, m_strReportName), FieldCombo.Text, "")
        Else
            strDataType = DataTableOperations.GetFieldDataType(m_strSiteURL, DataTableOperations.GetTableName(m_strSiteURL, ReportManager.CurrentReport.ReportName), FieldCombo.Text, "")
        End If
        Dim valFlg As Boolean = False
        Select Case strDataType
            Case "System.String"
                ' Text fields need a non-blank value except with =, <>, Is Null and Is Not Null,
                ' so an empty value can be matched with = or <>.
                If Not OperatorCombo.Text = "<>" Then
                    If Not OperatorCombo.Text = "=" Then
                        If Not OperatorCombo.Text = "Is Null" Then
                            If Not OperatorCombo.Text = "Is Not Null" Then
                                If Trim(FilterValueTextBox.Text) = "" Then
                                    MsgBox("Please enter the value to filter the report data.", vbExclamation, DatabaseManager.ProductName)
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                End If
                strCriteriaAppend = FilterValueTextBox.Text
            Case "System.Int32", "System.Double"
                If OperatorCombo.Text = "Is Null" Or OperatorCombo.Text = "Is Not Null" Then
                    strCriteriaAppend = FilterValueTextBox.Text
                Else
                    If Not IsNumeric(FilterValueTextBox.Text) Then
                        MsgBox("Invalid Number.", vbExclamation, DatabaseManager.ProductName)
                        Exit Function
                    Else
                        strCriteriaAppend = FilterValueTextBox.Text
                    End If
                End If
            Case "System.DateTime"
                If OperatorCombo.Text = "Is Null" Or OperatorCombo.Text = "Is Not Null" Then
                    strCriteriaAppend = FilterValueTextBox.Text
                Else
                    ' = on a date takes the list value, so the text box is not checked.
                    If OperatorCombo.Text = "=" Then
                        strCriteriaAppend = ListFilterValueCombo.Text
                    Else
                        If IsDate(FilterValueTextBox.Text) Then
                            Dim strTimeSplit() As String
                            strTimeSplit = Split(FilterValueTextBox.Text, " ")
                            ' A value without a space is a date alone. The end of the day or
                            ' midnight is chosen by operator, as Build_Criteria also does, and
                            ' valFlg records whether a time was typed.
                            If UBound(strTimeSplit) < 1 Then
                                valFlg = False
                                Select Case OperatorCombo.Text
                                    Case "<>"
                                        strCriteriaAppend = FilterValueTextBox.Text
                                    Case ">"
                                        strCriteriaAppend = FilterValueTextBox.Text & " 11:59:59PM"
                                    Case ">="
                                        strCriteriaAppend = FilterValueTextBox.Text & " 12:00:00AM"
                                    Case "<"
                                        strCriteriaAppend = FilterValueTextBox.Text & " 12:00:00AM"
                                    Case "<="
                                        strCriteriaAppend = FilterValueTextBox.Text & " 11:59:59PM"
                                End Select
                            Else
                                valFlg = True
                                strCriteriaAppend = FilterValueTextBox.Text
                            End If
                        Else
                            MsgBox("Invalid Date and Time.", vbExclamation, DatabaseManager.ProductName)
                            Exit Function
                        End If

                    End If
                End If
            ' The raw type of the date and time columns of the three reports mapped in
            ' LoadOperators. Comparing with the time-only text uses the first day of year 1 as its
            ' date, so a Date field fails when the value has no date part, and a Time field fails
            ' when it has one.
            Case "System.Object"
                If OperatorCombo.Text = "Is Null" Or OperatorCombo.Text = "Is Not Null" Then
                    strCriteriaAppend = FilterValueTextBox.Text
                Else
                    Dim time As Date
                    If FieldCombo.Text = "Visited Date" Or FieldCombo.Text = "Logon Date" Then
                        If IsDate(FilterValueTextBox.Text) Then
                            time = Common.FormatDateTime(FilterValueTextBox.Text)
                            If time.Date = "12:00:00 AM" Then
                                MsgBox("Invalid Date.", vbExclamation, DatabaseManager.ProductName)
                                Exit Function
                            Else
                                time = Common.FormatDateTime(FilterValueTextBox.Text)
                                strCriteriaAppend = time.Date
                            End If
                        Else
                            ' A value that does not parse as a date is let through only for =.
                            If OperatorCombo.Text <> "=" Then
                                MsgBox("Invalid Date.", vbExclamation, DatabaseManager.ProductName)
                                Exit Function
                            End If
                        End If
                    ElseIf FieldCombo.Text = "Visited Time" Or FieldCombo.Text = "Alert Time" Or FieldCombo.Text = "Logon Time" Then
                        If IsDate(FilterValueTextBox.Text) Then
                            time = Common.FormatDateTime(FilterValueTextBox.Text)
                            If Not time.Date = "12:00:00 AM" Then
                                MsgBox("Invalid Time.", vbExclamation, DatabaseManager.ProductName)
                                Exit Function
                            Else
                                strCriteriaAppend = FilterValueTextBox.Text
                            End If
                        Else
                            MsgBox("Invalid Time.", vbExclamation, DatabaseManager.ProductName)
                            Exit Function
                        End If
                    End If
                End If

        End Select

        IsValidData = True
        Exit Function
        ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteria", "IsValidData()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Sets n_CngLogMaxDays to the site's age in whole days, from its creation date to today, for
    ''' the listed reports; any other name leaves it unchanged. A site created today gives 1 instead
    ''' of 0, so a one-day range is still allowed. Example: a site created 45 days ago allows up to
    ''' 45.
    ''' </summary>
    Private Sub GetReportMaximumDays()
        Dim strReportName As String
        Try
            strReportName = m_strReportName
            If DatabaseManager.ReportLoadedFromFile Then
                strReportName = ReportManager.CurrentReport.ReportName
            End If
            ' GReportName comes from ReportManager.CurrentReport even when strReportName uses the
            ' constructor's name.
            Common.GReportName = ReportManager.CurrentReport.ReportName
            Common.GReportURL = m_strReportURL

            Select Case strReportName
                Case "Site User Logon", "Checked Out Documents (Library only)", "List Hits", "List Visits"
                    Dim dtCreatedDate As Date
                    dtCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    n_CngLogMaxDays = (Date.Now.Date - dtCreatedDate.Date).Days
                    If n_CngLogMaxDays = 0 And dtCreatedDate.Date = Date.Now.Date Then
                        n_CngLogMaxDays = 1
                    End If
                    Exit Sub
                Case "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Audit Copied Items", _
                "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", _
                "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", _
                "Audit Item Actions", "Audit Custom Events"
                    Dim dtCreatedDate As Date
                    dtCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    n_CngLogMaxDays = (Date.Now.Date - dtCreatedDate.Date).Days
                    If n_CngLogMaxDays = 0 And dtCreatedDate.Date = Date.Now.Date Then
                        n_CngLogMaxDays = 1
                    End If
                    Exit Sub
                Case "List Hits - Monthly Usage", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", _
                "Site Hits Summary", "Site Visitors", "Page Hits", "Site Usage Summary", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", _
                "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", _
                "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                    Dim dtCreatedDate As Date
                    dtCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    n_CngLogMaxDays = (Date.Now.Date - dtCreatedDate.Date).Days
                    If n_CngLogMaxDays = 0 And dtCreatedDate.Date = Date.Now.Date Then
                        n_CngLogMaxDays = 1
                    End If
                    Exit Sub
                Case "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", _
                "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes", _
                "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", _
                "Audit Group Member Deleted", "Audit Permission Inheritance Changed", "Audit Permission Level Added", _
                "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed"
                    Dim dtCreatedDate As Date
                    dtCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    n_CngLogMaxDays = (Date.Now.Date - dtCreatedDate.Date).Days
                    If n_CngLogMaxDays = 0 And dtCreatedDate.Date = Date.Now.Date Then
                        n_CngLogMaxDays = 1
                    End If
                    Exit Sub
                Case "Page Visits"
                    Dim dtCreatedDate As Date
                    ' For All, an empty permission result means the site is read directly. Any
                    ' other result gives the fixed limit 1000.
                    If Common.GReportURL = "All" Then
                        Dim permissionString As String = ""
                        permissionString = Common.CheckUserPermissionInSharePoint()
                        If permissionString = "" Then
                            ' Opens the site at the default-zone URL of the local administration
                            ' web application and reads its root web's creation date. The Using
                            ' blocks dispose both objects.
                            Using SiteCollection As SPSite = New SPSite(SPAdministrationWebApplication.Local.GetResponseUri(SPUrlZone.Default).ToString)
                                Using SiteObject As SPWeb = SiteCollection.OpenWeb()
                                    dtCreatedDate = SiteObject.Created
                                End Using
                            End Using
                            n_CngLogMaxDays = (Date.Now.Date - dtCreatedDate.Date).Days
                        Else
                            n_CngLogMaxDays = 1000
                        End If
                    Else
                        dtCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                        n_CngLogMaxDays = (Date.Now.Date - dtCreatedDate.Date).Days
                    End If
                    If n_CngLogMaxDays = 0 And dtCreatedDate.Date = Date.Now.Date Then
                        n_CngLogMaxDays = 1
                    End If
                    Exit Sub
                Case "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"
                    Dim dtCreatedDate As Date
                    dtCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    n_CngLogMaxDays = (Date.Now.Date - dtCreatedDate.Date).Days
                    If n_CngLogMaxDays = 0 And dtCreatedDate.Date = Date.Now.Date Then
                        n_CngLogMaxDays = 1
                    End If

            End Select

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteria", "GetReportMaximumDays()", Err.Number & vbTab & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the count box, its unit label and the value panel for the three N ranges, and the date
    ''' pickers for Custom Date. Fixed ranges such as This Week show neither.
    ''' </summary>
    Private Sub DateRangeCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DateRangeCombo.SelectedIndexChanged
        DateValuePanel.Visible = DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks"
        DaysLabel.Visible = DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks"
        DaysTextBox.Visible = DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks"
        CustomDatePanel.Visible = DateRangeCombo.Text = "Custom Date"


        ' Both panels are hidden first, then only the one matching the range is shown and docked
        ' to fill.
        DateForPanel.Visible = False
        CustomDatePanel.Visible = False
        ' The same box holds days, weeks or months. Only the unit word changes, and OK picks the
        ' matching limit.
        If DateRangeCombo.Text = "Last N Weeks" Then
            DaysLabel.Text = "weeks"
        ElseIf DateRangeCombo.Text = "Last N Months" Then
            DaysLabel.Text = "months"
        ElseIf DateRangeCombo.Text = "Last N Days" Then
            DaysLabel.Text = "days"
        End If

        If DateRangeCombo.Text = "Last N Days" Or DateRangeCombo.Text = "Last N Months" Or DateRangeCombo.Text = "Last N Weeks" Then
            DateForPanel.Visible = True
            DateForPanel.Dock = DockStyle.Fill
        ElseIf DateRangeCombo.Text = "Custom Date" Then
            CustomDatePanel.Visible = True
            CustomDatePanel.Dock = DockStyle.Fill
        End If
    End Sub
End Class
