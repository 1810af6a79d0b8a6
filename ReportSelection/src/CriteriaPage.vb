' Wizard page that shows the current report's criteria in a grid, one row per row of the report's
' criteria table, and lets the user edit the filter, grouping and date range of a row through a
' dialog. Entering the page rebuilds the columns, copies the criteria table into the grid by
' column position, and may overwrite filters with criteria from the DatabaseManager; leaving the
' page writes the grid back through ReportManager.UpdateValuesToReportTable. Task filters are
' captured on first entry into DatabaseManager.TaskFilters so the reset buttons can restore either
' those or the DatabaseManager criteria. ResizeColumns sizes columns from the longest text in
' each, and both BeforeEnter and ShowCriteriaDialog call it after changing cell values.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Public Class CriteriaPage
    Inherits WizardTypes.ReportPageBase

    ''' <summary>
    ''' Set once by the constructor: True when the page was opened for a task, which marks the
    ''' report as loaded on entry and turns on task filter capture.
    ''' </summary>
    Private mLoadedFromTask As Boolean
    ''' <summary>
    ''' Set once by the constructor; the reset buttons appear only when this is True and the other
    ''' two conditions on entry also hold.
    ''' </summary>
    Private mShowResetButtons As Boolean
    ''' <summary>
    ''' Runs on each navigation to the page and rebuilds the grid from ReportManager.CurrentReport,
    ''' so edits not yet written back by BeforeExit or DoesPageContainValidData2 are replaced by the
    ''' table's contents.
    ''' </summary>
    Private Sub CriteriaPage_BeforeEnter(ByVal sender As WizardTypes.ReportPageBase) Handles Me.NavigatingToPage
        ' A task-loaded page counts as a loaded report, so the reset button check below sees
        ' IsLoaded as True.
        If mLoadedFromTask = True Then
            ReportManager.IsLoaded = True
        End If
        ' Or does not short-circuit here; the buttons are hidden unless the report came from a
        ' file, reset buttons were requested and a report is loaded.
        If DatabaseManager.ReportLoadedFromFile = False Or mShowResetButtons = False Or ReportManager.IsLoaded = False Then
            ResetToCustomReportButton.Visible = False
            ResetToTaskButton.Visible = False
        Else
            ResetToCustomReportButton.Visible = True
            ResetToTaskButton.Visible = True
        End If
        ' InitializeColumns hides the optional columns again on every entry, so the visibility
        ' chosen below depends only on the current report.
        InitializeColumns()
        If Not (ReportManager.CurrentReport Is Nothing) Then
            ' Rows are cleared first so the loop below can address new rows from index 0 upward.
            CriteriaGrid.Rows.Clear()
            ' The label shows the internal report name for reports not loaded from a file and the
            ' display name for file-loaded ones, the same choice ShowCriteriaDialog makes.
            If DatabaseManager.ReportLoadedFromFile = False Then
                SiteSummaryLabel.Text = ReportManager.CurrentReport.ReportName
            Else
                SiteSummaryLabel.Text = ReportManager.CurrentReport.DisplayName
            End If
            Try
                If ((CriteriaGrid.Columns.Count > 0)) Then
                    ' The Group By column is shown only when the report has group-by fields,
                    ' judged by a non-empty string result.
                    If CommonFunctions.GetReportGroupByFields(ReportManager.CurrentReport.ReportName, True) <> "" Then
                        CriteriaGrid.Columns("GroupBy").Visible = True
                    Else
                        CriteriaGrid.Columns("GroupBy").Visible = False
                    End If
                    ' Reports with an N-days option show all four date-related columns together;
                    ' the others hide all four.
                    If CommonFunctions.DoesReportHaveNDaysOption(ReportManager.CurrentReport.ReportName) Then
                        CriteriaGrid.Columns("Days").Visible = True
                        CriteriaGrid.Columns("CollectDataFor").Visible = True
                        CriteriaGrid.Columns("StartDate").Visible = True
                        CriteriaGrid.Columns("EndDate").Visible = True
                    Else
                        CriteriaGrid.Columns("Days").Visible = False
                        CriteriaGrid.Columns("CollectDataFor").Visible = False
                        CriteriaGrid.Columns("StartDate").Visible = False
                        CriteriaGrid.Columns("EndDate").Visible = False
                    End If
                End If
            Catch ex As Exception
                ' A failure while setting column visibility is logged and loading of the rows
                ' still goes ahead.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteriaPage", "CriteriaPage_BeforeEnter() - disabling columns", ex.Message)
            End Try
            If Not (ReportManager.CurrentReport.CriteriaTable.Rows.Count <= 0) Then
                Try
                    Dim rowIndex As Integer = 0
                    ' Each criteria table row becomes one grid row, and table item k is copied
                    ' into grid column k, so the table's column order has to match the order
                    ' InitializeColumns adds columns: Scope, URL, List Template, Group By, Collect
                    ' Data For, Days, Filter, Name, Metadata Settings, Accounts, Start Date, End
                    ' Date.
                    While rowIndex <= (ReportManager.CurrentReport.CriteriaTable.Rows.Count - 1)
                        CriteriaGrid.Rows.Add()
                        ' ToString stores every value as a String, which ResizeColumns later reads
                        ' through a late-bound length.
                        CriteriaGrid.Item(0, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(0).ToString
                        CriteriaGrid.Item(1, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(1).ToString
                        CriteriaGrid.Item(2, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(2).ToString
                        CriteriaGrid.Item(3, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(3).ToString
                        CriteriaGrid.Item(4, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(4).ToString
                        CriteriaGrid.Item(5, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(5).ToString
                        CriteriaGrid.Item(6, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(6).ToString
                        CriteriaGrid.Item(7, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(7).ToString
                        CriteriaGrid.Item(8, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(8).ToString
                        CriteriaGrid.Item(9, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(9).ToString
                        CriteriaGrid.Item(10, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(10).ToString
                        CriteriaGrid.Item(11, rowIndex).Value = ReportManager.CurrentReport.CriteriaTable.Rows(rowIndex).Item(11).ToString
                        ' For a file-loaded report opened outside a task, a row with a blank or
                        ' whitespace-only filter takes the criteria held by DatabaseManager.
                        If mLoadedFromTask = False And Trim(CStr(CriteriaGrid.Item("FilterColumn", rowIndex).Value)) = "" AndAlso DatabaseManager.ReportLoadedFromFile = True Then
                            CriteriaGrid.Item("FilterColumn", rowIndex).Value = DatabaseManager.Criteria
                            Dim fieldList As String = DatabaseManager.SelectedFields.Replace(Microsoft.VisualBasic.vbNewLine, "|")
                            Dim fields() As String = fieldList.Split("|")
                        End If
                        ' The last PendingCount rows of a file-loaded report always take
                        ' DatabaseManager.Criteria; with 5 table rows and PendingCount 2, the test
                        ' is rowIndex >= 3, so rows 3 and 4 are overwritten.
                        If rowIndex >= ReportManager.CurrentReport.CriteriaTable.Rows.Count - ReportManager.PendingCount AndAlso DatabaseManager.ReportLoadedFromFile = True Then
                            CriteriaGrid.Item("FilterColumn", rowIndex).Value = DatabaseManager.Criteria
                            Dim fieldList As String = DatabaseManager.SelectedFields.Replace(Microsoft.VisualBasic.vbNewLine, "|")
                            Dim fields() As String = fieldList.Split("|")
                        End If
                        rowIndex = rowIndex + 1
                    End While
                    ' Filters can be long, so the Filter column wraps and AutoResizeRows below can
                    ' grow row heights to fit them.
                    CriteriaGrid.Columns("FilterColumn").DefaultCellStyle.WrapMode = DataGridViewTriState.True
                    If mLoadedFromTask = True Then
                        ' Task filters are captured only on the first entry, while TaskFilters is
                        ' still empty, one entry per grid row in row order.
                        ' ResetToTaskButton_Click writes them back by that same index.
                        If DatabaseManager.TaskFilters.Count = 0 Then
                            Dim i As Integer
                            For i = 0 To CriteriaGrid.Rows.Count - 1
                                DatabaseManager.TaskFilters.Add(Trim(CStr(CriteriaGrid.Item("FilterColumn", i).Value)))
                            Next
                        End If
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteriaPage", "CriteriaPage_BeforeEnter()- Report Contains URLS", ex.Message)
                End Try
            ElseIf (ReportManager.ScopeUrlPageEnabled = True And mLoadedFromTask = False) Then
                Try
                    ' The grid was cleared above, so the row added here is row 0, which the next
                    ' two lines fill.
                    CriteriaGrid.RowCount = CriteriaGrid.RowCount + 1
                    CriteriaGrid.Item("ScopeColumn", 0).Value = "All web applications"
                    CriteriaGrid.Item("URLColumn", 0).Value = "Not applicable"
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteriaPage", "CriteriaPage_BeforeEnter()- Report does not Contains URLS", ex.Message)
                End Try
            End If
            ' The grid control is assigned by reference, so ReportManager sees this same
            ' DataGridView and later edits on the page.
            ReportManager.SnapshotGrid = CriteriaGrid
            ResizeColumns()
            CriteriaGrid.AutoResizeColumns()
            CriteriaGrid.AutoResizeRows()
        End If
    End Sub

    ''' <summary>
    ''' The grid is first written back to the report table, and the Apply To dialog opens only if
    ''' that step reports success.
    ''' </summary>
    Private Sub ApplyToButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ApplyToButton.Click
        If DoesPageContainValidData2() = True Then
            Using applyDialog As ApplyToDialog = New ApplyToDialog(ReportManager.CurrentReport.ReportType, "CriteriaPage")
                Try
                    applyDialog.ShowDialog()
                    ' The report is marked dirty only when the dialog closes with OK; a cancelled
                    ' dialog leaves IsDirty as it was.
                    If applyDialog.DialogResult = DialogResult.OK Then
                        ReportManager.IsDirty = True
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("cmdApplyTo_Click()", ex.Message)
                End Try
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Runs on navigating away and saves the grid into the current report's table; a failure is
    ''' logged and navigation is not stopped.
    ''' </summary>
    Private Sub CriteriaPage_BeforeExit(ByVal sender As WizardTypes.ReportPageBase) Handles Me.NavigatedFromPage
        Try
            ReportManager.UpdateValuesToReportTable(ReportManager.CurrentReport, CriteriaGrid)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteriaPage", "CriteriaPage_BeforeExit()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The two flags are fixed for the page's lifetime and are read on each entry to the page.
    ''' </summary>
    Public Sub New(ByVal loadedFromTask As Boolean, ByVal showResetButtons As Boolean)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        mLoadedFromTask = loadedFromTask
        mShowResetButtons = showResetButtons

    End Sub
    ''' <summary>
    ''' Validity means only that the grid could be written back to the report table; on an exception
    ''' the function leaves the Try without a Return and so yields the Boolean default False.
    ''' </summary>
    Public Overrides Function DoesPageContainValidData2() As Boolean
        Try
            ReportManager.UpdateValuesToReportTable(ReportManager.CurrentReport, CriteriaGrid)
            Return True
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteriaPage", "DoesPageContainValidData()", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Opens the criteria editor for the current row, passing its URL (cell 1), its filter (cell 6)
    ''' and the grid itself, and copies the results back into the row by fixed column index only
    ''' when the dialog closes with OK.
    ''' </summary>
    Private Sub ShowCriteriaDialog()
        Dim reportName As String
        If DatabaseManager.ReportLoadedFromFile = False Then
            reportName = ReportManager.CurrentReport.ReportName
        Else
            reportName = ReportManager.CurrentReport.DisplayName
        End If
        Using criteriaForm As CriteriaForm2 = New CriteriaForm2(ReportManager.CurrentReport.ReportType, reportName, CStr(CriteriaGrid.CurrentRow.Cells(1).Value), CriteriaGrid, CStr(CriteriaGrid.CurrentRow.Cells(6).Value))
            Try
                criteriaForm.ShowDialog()
                If criteriaForm.DialogResult = DialogResult.OK Then
                    ' Cell indexes follow InitializeColumns: 6 is Filter, 3 Group By, 4 Collect
                    ' Data For, 5 Days, 10 Start Date, 11 End Date.
                    CriteriaGrid.CurrentRow.Cells(6).Value = criteriaForm.CriteriaText
                    CriteriaGrid.CurrentRow.Cells(6).Style.WrapMode = DataGridViewTriState.True
                    CriteriaGrid.CurrentRow.Cells(3).Value = criteriaForm.GroupByField
                    CriteriaGrid.CurrentRow.Cells(4).Value = criteriaForm.DateRangeValue
                    CriteriaGrid.CurrentRow.Cells(5).Value = criteriaForm.DaysValue
                    ' Only a Custom date range stores explicit dates.
                    If criteriaForm.DateRangeValue = "Custom" Then
                        Dim calstartdate As Date = criteriaForm.StartDatePicker.Value
                        Dim calenddate As Date = criteriaForm.EndDatePicker.Value.Date
                        ' The end date is moved to the last second of the chosen day, so a day
                        ' picked at any time of day becomes 23:59:59 of that day and the range
                        ' includes the whole day.
                        calenddate = calenddate.AddDays(1).AddSeconds(-1)
                        ' These cells get Date values rather than strings, which is why
                        ' ResizeColumns measures Start Date and End Date through ToString.
                        CriteriaGrid.CurrentRow.Cells(10).Value = calstartdate
                        CriteriaGrid.CurrentRow.Cells(11).Value = calenddate
                    End If
                    ' The dates are blanked whenever the shared Common.CollectDataFor setting is
                    ' not Custom Date, and this check runs after the Custom branch above.
                    If Common.CollectDataFor <> "Custom Date" Then
                        CriteriaGrid.CurrentRow.Cells(10).Value = ""
                        CriteriaGrid.CurrentRow.Cells(11).Value = ""
                    End If
                End If
                ' Widths are recomputed after every dialog close, OK or not, so a longer filter or
                ' group-by value widens its column.
                ResizeColumns()
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteriaPage", "ShowCriteriaDialog()", ex.Message)
            End Try
        End Using
    End Sub
    Private Sub EditButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditButton.Click
        ShowCriteriaDialog()
    End Sub
    ''' <summary>
    ''' A double click on the header row gives a RowIndex of -1 and opens nothing.
    ''' </summary>
    Private Sub CriteriaGrid_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles CriteriaGrid.CellDoubleClick
        If e.RowIndex < 0 Then
            Exit Sub
        Else
            ShowCriteriaDialog()
        End If
    End Sub
    ''' <summary>
    ''' Adds the twelve columns only when the grid has none, so repeated entries reuse them, then
    ''' hides the optional columns each time; the names added here are the keys the rest of the page
    ''' looks up.
    ''' </summary>
    Private Sub InitializeColumns()
        With CriteriaGrid.Columns
            If .Count = 0 Then
                .Add("ScopeColumn", "Scope")
                .Add("URLColumn", "URL")
                .Add("ListTemplate", "List Template")
                .Add("GroupBy", "Group By")
                .Add("CollectDataFor", "Collect Data For")
                .Add("Days", "Days")
                .Add("FilterColumn", "Filter")
                .Add("Name", "Name")
                .Add("Metadata Settings", "Metadata Settings")
                .Add("Accounts", "Accounts")
                .Add("StartDate", "Start Date")
                .Add("EndDate", "End Date")
            End If
        End With
        ' Cells cannot be typed into, so changes to a row go only through ShowCriteriaDialog or
        ' the reset buttons.
        CriteriaGrid.EditMode = DataGridViewEditMode.EditProgrammatically
        CriteriaGrid.AllowUserToResizeColumns = True
        CriteriaGrid.Columns("Name").Visible = False
        CriteriaGrid.Columns("Metadata Settings").Visible = False
        CriteriaGrid.Columns("Accounts").Visible = False
        CriteriaGrid.Columns("ListTemplate").Visible = False
        CriteriaGrid.Columns("GroupBy").Visible = False
        CriteriaGrid.Columns("CollectDataFor").Visible = False
        CriteriaGrid.Columns("Days").Visible = False
        CriteriaGrid.Columns("StartDate").Visible = False
        CriteriaGrid.Columns("EndDate").Visible = False
    End Sub
    ''' <summary>
    ''' Sets each column's width to 6 times the longest text found, counting the header text and the
    ''' cells of every row, with a floor of 10 characters; for example Scope has a 5-character
    ''' header and an "All web applications" cell of 20 characters, which gives a width of 120.
    ''' </summary>
    Private Sub ResizeColumns()
        Dim collectDataForLength As Integer = 0
        Dim filterLength As Integer = 0
        Dim urlLength As Integer = 0
        Dim scopeLength As Integer = 0
        Dim daysLength As Integer = 0
        Dim groupByLength As Integer = 0
        Dim endDateLength, startDateLength, metadataLength, nameLength, listTemplateLength, accountsLength As Integer
        Try
            ' Starting from the header length keeps a column at least as wide as its header even
            ' when all its cells are shorter.
            scopeLength = CriteriaGrid.Columns("ScopeColumn").HeaderText.Length
            listTemplateLength = CriteriaGrid.Columns("ListTemplate").HeaderText.Length
            urlLength = CriteriaGrid.Columns("URLColumn").HeaderText.Length
            groupByLength = CriteriaGrid.Columns("GroupBy").HeaderText.Length
            daysLength = CriteriaGrid.Columns("Days").HeaderText.Length
            filterLength = CriteriaGrid.Columns("FilterColumn").HeaderText.Length
            collectDataForLength = CriteriaGrid.Columns("CollectDataFor").HeaderText.Length
            startDateLength = CriteriaGrid.Columns("StartDate").HeaderText.Length
            endDateLength = CriteriaGrid.Columns("EndDate").HeaderText.Length
            nameLength = CriteriaGrid.Columns("Name").HeaderText.Length
            metadataLength = CriteriaGrid.Columns("Metadata Settings").HeaderText.Length
            accountsLength = CriteriaGrid.Columns("Accounts").HeaderText.Length
            Dim rowIndex As Integer = 0
            While rowIndex <= (CriteriaGrid.Rows.Count - 1)
                ' Scope, URL and Filter are always measured; the other columns are measured only
                ' while visible, which keeps hidden columns at their header length.
                If scopeLength < CriteriaGrid.Item("ScopeColumn", rowIndex).Value.length Then
                    scopeLength = CriteriaGrid.Item("ScopeColumn", rowIndex).Value.length
                End If
                If CriteriaGrid.Columns("ListTemplate").Visible = True Then
                    If listTemplateLength < CriteriaGrid.Item("ListTemplate", rowIndex).Value.length Then
                        listTemplateLength = CriteriaGrid.Item("ListTemplate", rowIndex).Value.length
                    End If
                End If
                If CriteriaGrid.Columns("Name").Visible = True Then
                    If nameLength < CriteriaGrid.Item("Name", rowIndex).Value.length Then
                        nameLength = CriteriaGrid.Item("Name", rowIndex).Value.length
                    End If
                End If
                If CriteriaGrid.Columns("Metadata Settings").Visible = True Then
                    If metadataLength < CriteriaGrid.Item("Metadata Settings", rowIndex).Value.length Then
                        metadataLength = CriteriaGrid.Item("Metadata Settings", rowIndex).Value.length
                    End If
                End If
                If CriteriaGrid.Columns("Accounts").Visible = True Then
                    If accountsLength < CriteriaGrid.Item("Accounts", rowIndex).Value.length Then
                        accountsLength = CriteriaGrid.Item("Accounts", rowIndex).Value.length
                    End If
                End If
                If urlLength < CriteriaGrid.Item("URLColumn", rowIndex).Value.length Then
                    urlLength = CriteriaGrid.Item("URLColumn", rowIndex).Value.length
                End If
                If CriteriaGrid.Columns("GroupBy").Visible = True Then
                    If groupByLength < CriteriaGrid.Item("GroupBy", rowIndex).Value.length Then
                        groupByLength = CriteriaGrid.Item("GroupBy", rowIndex).Value.length
                    End If
                End If
                If CriteriaGrid.Columns("CollectDataFor").Visible = True Then
                    If collectDataForLength < CriteriaGrid.Item("CollectDataFor", rowIndex).Value.length Then
                        collectDataForLength = Len(CStr(CriteriaGrid.Item("CollectDataFor", rowIndex).Value))
                    End If
                End If
                If CriteriaGrid.Columns("StartDate").Visible = True Then
                    If startDateLength < CriteriaGrid.Item("StartDate", rowIndex).Value.ToString.Length Then
                        startDateLength = Len(CStr(CriteriaGrid.Item("StartDate", rowIndex).Value))
                    End If
                End If
                If CriteriaGrid.Columns("EndDate").Visible = True Then
                    If endDateLength < CriteriaGrid.Item("EndDate", rowIndex).Value.ToString.Length Then
                        endDateLength = Len(CStr(CriteriaGrid.Item("EndDate", rowIndex).Value))
                    End If
                End If
                If CriteriaGrid.Columns("Days").Visible = True Then
                    If daysLength < CriteriaGrid.Item("Days", rowIndex).Value.length Then
                        daysLength = Len(CStr(CriteriaGrid.Item("Days", rowIndex).Value))
                    End If
                End If
                If filterLength < CriteriaGrid.Item("FilterColumn", rowIndex).Value.length Then
                    filterLength = CriteriaGrid.Item("FilterColumn", rowIndex).Value.length
                End If

                rowIndex += 1
            End While
            ' IIf applies the 10-character floor, for example a longest scope of 5 characters
            ' becomes 10 and gives a width of 60.
            scopeLength = IIf(scopeLength < 10, 10, scopeLength)
            urlLength = IIf(urlLength < 10, 10, urlLength)
            CriteriaGrid.Columns("ScopeColumn").Width = 6 * scopeLength
            If listTemplateLength > 0 Then
                listTemplateLength = IIf(listTemplateLength < 10, 10, listTemplateLength)
                CriteriaGrid.Columns("ListTemplate").Width = 6 * listTemplateLength
            End If
            If nameLength > 0 Then
                nameLength = IIf(nameLength < 10, 10, nameLength)
                CriteriaGrid.Columns("Name").Width = 6 * nameLength
            End If
            If metadataLength > 0 Then
                metadataLength = IIf(metadataLength < 10, 10, metadataLength)
                CriteriaGrid.Columns("Metadata Settings").Width = 6 * metadataLength
            End If
            If accountsLength > 0 Then
                accountsLength = IIf(accountsLength < 10, 10, accountsLength)
                CriteriaGrid.Columns("Accounts").Width = 6 * accountsLength
            End If
            CriteriaGrid.Columns("URLColumn").Width = 6 * urlLength
            If CriteriaGrid.Columns("GroupBy").Visible = True Then
                groupByLength = IIf(groupByLength < 10, 10, groupByLength)
                CriteriaGrid.Columns("GroupBy").Width = 6 * groupByLength
            End If
            ' The shared Common.changelocation flag ends up True only when the Collect Data For
            ' column is visible.
            Common.changelocation = True
            If CriteriaGrid.Columns("CollectDataFor").Visible = True Then
                collectDataForLength = IIf(collectDataForLength < 10, 10, collectDataForLength)
                CriteriaGrid.Columns("CollectDataFor").Width = 6 * collectDataForLength
            Else
                Common.changelocation = False
            End If
            If CriteriaGrid.Columns("StartDate").Visible = True Then
                startDateLength = IIf(startDateLength < 10, 10, startDateLength)
                CriteriaGrid.Columns("StartDate").Width = 6 * startDateLength
            End If
            If CriteriaGrid.Columns("EndDate").Visible = True Then
                endDateLength = IIf(endDateLength < 10, 10, endDateLength)
                CriteriaGrid.Columns("EndDate").Width = 6 * endDateLength
            End If
            If CriteriaGrid.Columns("Days").Visible = True Then
                daysLength = IIf(daysLength < 10, 10, daysLength)
                CriteriaGrid.Columns("Days").Width = 6 * daysLength
            End If
            filterLength = IIf(filterLength < 10, 10, filterLength)
            CriteriaGrid.Columns("FilterColumn").Width = 6 * filterLength
        Catch ex As Exception
        End Try

        ' These two settings sit outside the Try, so the user can still resize columns and rows
        ' when measuring fails.
        CriteriaGrid.AllowUserToResizeColumns = True
        CriteriaGrid.AllowUserToResizeRows = True
    End Sub

    ''' <summary>
    ''' Puts DatabaseManager.Criteria into the filter of every row, one per criteria table row,
    ''' which requires the grid to have at least that many rows as BeforeEnter builds them.
    ''' </summary>
    Private Sub ResetToCustomReportButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetToCustomReportButton.Click
        Try
            If ReportManager.CurrentReport.CriteriaTable.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To ReportManager.CurrentReport.CriteriaTable.Rows.Count - 1
                    CriteriaGrid.Item("FilterColumn", i).Value = DatabaseManager.Criteria
                Next
            End If
            ' Resizing again lets the Filter column and row heights follow the new filter text.
            CriteriaGrid.AutoResizeColumns()
            CriteriaGrid.AutoResizeRows()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteriaPage", "cmdLoadFromCustomReportMGR_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the filters captured on first entry, by index; if TaskFilters holds more entries
    ''' than the grid has rows, the Item lookup throws and the Catch logs it after the earlier rows
    ''' were already reset.
    ''' </summary>
    Private Sub ResetToTaskButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetToTaskButton.Click
        Try
            If DatabaseManager.TaskFilters.Count > 0 Then
                Dim i As Integer
                For i = 0 To DatabaseManager.TaskFilters.Count - 1
                    CriteriaGrid.Item("FilterColumn", i).Value = DatabaseManager.TaskFilters(i).ToString()
                Next
            End If
            CriteriaGrid.AutoResizeColumns()
            CriteriaGrid.AutoResizeRows()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRCriteriaPage", "cmdLoadFromTask_Click()", ex.Message)
        End Try
    End Sub
End Class
