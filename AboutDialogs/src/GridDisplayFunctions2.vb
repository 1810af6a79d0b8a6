' Loads report query results from the report database into a Windows Forms DataGridView and builds
' the SQL filter text that those queries use. FillGridUsingLoop runs a query into the module's
' _reportTable, appends a computed Total row for Site Usage Summary, binds and sizes the grid,
' then enables or disables MainForm2's commands depending on whether rows came back.
' MakeFilterQuery, MakeFilterCommand and BuildFilterClause turn a field, an operator and a keyword
' into WHERE text, and resolve named periods such as "Last Week" into inclusive date ranges; the
' _filterField, _filterOperator, _filterValue and _reportSource fields carry the active filter
' between callers and these builders. FindTextInGrid runs when StatusUpdater raises ProcessStart
' and highlights matching cells. The three painting methods take CellPainting arguments and draw
' one column so that runs of equal values look like merged cells.
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR

Imports Pelvera.Office.Application.Logging

Module GridDisplayFunctions2


    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on OnProcessStart and OnProcessCancel attach to
    ''' this one instance. FindTextInGrid also polls its IsCancelRequested flag and reports progress
    ''' through it, so every search in the module shares it.
    ''' </summary>
    Public WithEvents StatusUpdater As Pelvera.Office.Application.UI.ProcessStatusUpdater = New Pelvera.Office.Application.UI.ProcessStatusUpdater(True)

    ''' <summary>
    ''' Holds the query most recently passed to FillGridUsingLoop, after its [Total Hits] rewrite.
    ''' For List Visits its ORDER BY text is cut out once loading ends.
    ''' </summary>
    Public _currentQuery As String
    Public _pendingReportName As String
    ''' <summary>
    ''' Set True by FillGridUsingLoop once a load without resetcolumns has finished its status and
    ''' menu updates; this module never sets it back to False.
    ''' </summary>
    Public _gridLoaded As Boolean

    ''' <summary>
    ''' Win32 LockWindowUpdate: passing a window handle suspends drawing of that window, and passing
    ''' IntPtr.Zero lifts the lock. Only one window can be locked at a time.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As IntPtr) As Integer
    ''' <summary>
    ''' Set by OnProcessCancel and cleared at the start of each FindTextInGrid; the search loops
    ''' themselves stop on StatusUpdater.IsCancelRequested.
    ''' </summary>
    Private gIsCancelClicked As Boolean

    Private gNumberOfRecordsInFilter As Integer

    Private m_FinderQueryString As String
    Public _selectedFilterValue As String
    ''' <summary>
    ''' FindTextInGrid sets this True on any hit and this module never clears it, so a caller that
    ''' needs per-search results must reset it before searching.
    ''' </summary>
    Public _matchFound As Boolean = False
    ''' <summary>
    ''' Holds the query result only while FillGridUsingLoop runs: its Finally sets this back to
    ''' Nothing, while the grid keeps its own reference through DataSource. MergeCells reads this
    ''' field, so it works only while a table is loaded here.
    ''' </summary>
    Private _reportTable As DataTable = Nothing
    Private _lastSearchText As String = ""
    ''' <summary>
    ''' Table name passed to the field data type lookups in the Site Usage Summary path of
    ''' FillGridUsingLoop and in BuildFilterClause.
    ''' </summary>
    Public _reportSource As String = ""
    Public _showAllColumns As Boolean = False
    ''' <summary>
    ''' FillGridUsingLoop and BuildFilterClause read these three fields as the active filter's
    ''' field, operator and value.
    ''' </summary>
    Public _filterField As String
    Public _filterOperator As String
    Public _filterValue As String
    ''' <summary>
    ''' Row count shown in the status bar after the last load. It is taken while AllowUserToAddRows
    ''' is still off, so no placeholder row is counted.
    ''' </summary>
    Public _displayedRowCount As Integer = 0

    ''' <summary>
    ''' Runs mquery against the report database and binds the result to sgrd. resetcolumns True
    ''' skips the status text, menu, error dialog and custom-view updates that follow loading, and
    ''' ReportFieldsSet turns on the Site Usage Summary Total row. Errors while loading are logged,
    ''' not thrown, and the grid is left as far as it got; the connection is closed and _reportTable
    ''' cleared in every case.
    ''' </summary>
    Public Sub FillGridUsingLoop(ByVal sgrd As DataGridView, ByVal mquery As String, Optional ByVal resetcolumns As Boolean = False, Optional ByVal MergeCellCount As Integer = 0, Optional ByVal CheckedRowsCount As Integer = 0, Optional ByVal AuditLogText As String = "", Optional ByVal ReportFieldsSet As Boolean = False)
        My.Forms.MainForm2.Cursor = Cursors.WaitCursor
        ' Records the selected report node as the last report shown before any query runs, so it
        ' changes even when loading then fails.
        LoadLastGeneratedReportName.lastSelectedReportName = Common.GSelectedReportNode
        Dim rowCountInGrid As Integer = 0
        Dim filterDataTable As DataTable
        Dim conn As New SqlClient.SqlConnection
        filterDataTable = Nothing
        ' Turned off so the grid's placeholder new row is not counted as data; the empty-result
        ' path below turns it back on on purpose.
        sgrd.AllowUserToAddRows = False
        Dim rptAccessPermissionTableDt As New DataTable
        ' For enhanced STS usage reports run with cancel support, the doubled column pair in the
        ' select list is reduced to [TotalHits]. The replace needs that exact text, with no
        ' spaces, to have any effect.
        If CommonFunctions.IsEnhancedSTSUsageReport(Common.GReportName) And Common.IsCancelNeeded Then
            mquery = mquery.Replace("[TotalHits],[Total Hits]", "[TotalHits]")
        End If
        Try
            ' An empty query skips loading entirely; the grid keeps its old contents, but the
            ' status, menu and dialog updates after the Try still run.
            If mquery <> "" Then
                _currentQuery = mquery
                ' OpenConnection may hand back Nothing or a connection that is not open; both skip
                ' loading without raising.
                conn = Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "FillGridUsingLoop")
                If Not conn Is Nothing Then
                    If conn.State = ConnectionState.Open Then

                        sgrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
                        sgrd.AllowUserToResizeColumns = True
                        ' For enhanced STS usage reports the query runs only when at least one of
                        ' these five monthly-usage tables exists, tried in this order, and each
                        ' branch runs the same query. With none present _reportTable stays
                        ' Nothing, since every call's Finally resets it, and the grid is not
                        ' rebound.
                        If CommonFunctions.IsEnhancedSTSUsageReport("") Then
                            If Data.DoesTableExistsInDatabase(conn, "PageHitsMonthlyUsage", "GridDisplayFunctions()") Then
                                _reportTable = Data.OpenQuery(_currentQuery, conn, "FillGridUsingLoop", False)
                            ElseIf Data.DoesTableExistsInDatabase(conn, "SiteHitsSummaryMonthlyUsage", "GridDisplayFunctions()") Then
                                _reportTable = Data.OpenQuery(_currentQuery, conn, "FillGridUsingLoop", False)
                            ElseIf Data.DoesTableExistsInDatabase(conn, "SiteVisitorsMonthlyUsage", "GridDisplayFunctions()") Then
                                _reportTable = Data.OpenQuery(_currentQuery, conn, "FillGridUsingLoop", False)
                            ElseIf Data.DoesTableExistsInDatabase(conn, "ListHitsMonthlyUsage", "GridDisplayFunctions()") Then
                                _reportTable = Data.OpenQuery(_currentQuery, conn, "FillGridUsingLoop", False)
                            ElseIf Data.DoesTableExistsInDatabase(conn, "SiteMonthlyHitsTable", "GridDisplayFunctions()") Then
                                _reportTable = Data.OpenQuery(_currentQuery, conn, "FillGridUsingLoop", False)
                            End If
                        Else
                            ' Query failures here are swallowed, leaving _reportTable Nothing so
                            ' the grid is not rebound and keeps whatever it showed before.
                            Try
                                _reportTable = Data.OpenQuery(_currentQuery, conn, "FillGridUsingLoop", False)
                            Catch exp As Exception
                            End Try

                        End If
                        If Not _reportTable Is Nothing Then
                            ' The old binding is dropped and the row and column counts set to
                            ' zero, so the grid starts from nothing before the new table is bound.
                            sgrd.DataSource = Nothing
                            sgrd.RowCount = 0
                            sgrd.ColumnCount = 0
                            ' Local copies of the active filter; the Site Usage Summary branch
                            ' builds its user query from them.
                            Dim FieldName As String = _filterField
                            Dim FilterCondition As String = _filterOperator
                            Dim FilterString As String = _filterValue

                            ' Site Usage Summary gets a computed Total row, but only when the
                            ' caller passes ReportFieldsSet. An existing Total row in the result
                            ' is removed and replaced by the new one.
                            If Common.GReportName = "Site Usage Summary" Then
                                If ReportFieldsSet Then
                                    Dim usersInUsageDetailsReportList As New List(Of String)
                                    Dim uniqueUsersList As New List(Of String)
                                    Dim reportUsers As New List(Of String)
                                    Dim dsUniqueUsers As New DataTable
                                    ' The filter field's type decides how the user query is
                                    ' filtered: DateTime fields get a range or a single date
                                    ' comparison, any other type goes through BuildFilterClause.
                                    Dim filterFieldDataType As String = DataTableOperations.GetFieldDataType(Common.GReportCategory, _reportSource, FieldName, "")
                                    Dim mQueryReturnUser As String = ""

                                    Dim DSFilters As New DataTable

                                    ' Any row in FilterTable, for any report, counts as an active
                                    ' filter here; with an empty or missing table every user in
                                    ' SiteUsagetable is counted.
                                    DSFilters = Data.OpenQuery("SELECT * FROM FilterTable", conn, "FillGridUsingLoop", False)
                                    If Not DSFilters Is Nothing AndAlso DSFilters.Rows.Count > 0 Then
                                        If filterFieldDataType = "System.DateTime" Then

                                            ' With "=", FilterString may name a period, and each
                                            ' case sets an inclusive StartDate to EndDate range.
                                            ' Example for "Last 7 days" on day 20: StartDate is
                                            ' midnight of day 14 and EndDate is now, seven
                                            ' calendar days counting today. "Last 30 days" starts
                                            ' 30 days back, so it spans 31 calendar days.
                                            If FilterCondition = "=" Then
                                                Dim StartDate As DateTime
                                                Dim EndDate As DateTime
                                                EndDate = Date.Today.Date
                                                ' If the text matches none of these names, it is
                                                ' read as a single date and the range covers that
                                                ' whole day.
                                                If FilterString = "Today" Then
                                                    ' Today runs from midnight up to the current moment.
                                                    StartDate = EndDate.AddDays(0)
                                                    EndDate = Date.Now
                                                ElseIf FilterString = "Yesterday" Then
                                                    StartDate = EndDate.AddDays(-1)
                                                    ' Yesterday ends at 23:59:59 of that day, so the
                                                    ' range holds the whole day and nothing of today.
                                                    EndDate = StartDate.Add(New TimeSpan(23, 59, 59))
                                                ElseIf FilterString = "This Week" Then
                                                    ' Steps back a day at a time until the current
                                                    ' culture's first day of the week. On a Wednesday
                                                    ' with Sunday as first day that is three steps; if
                                                    ' today is that day, no step is taken.
                                                    StartDate = Now().Date
                                                    Do While StartDate.DayOfWeek <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                                        StartDate = StartDate.AddDays(-1)
                                                    Loop
                                                    EndDate = Date.Now
                                                ElseIf FilterString = "Last Week" Then
                                                    StartDate = Now().Date
                                                    Do While StartDate.DayOfWeek <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                                        StartDate = StartDate.AddDays(-1)
                                                    Loop
                                                    ' From the start of this week, seven days back gives
                                                    ' last week's first day, and seven days after that
                                                    ' less one second gives the last second of its final
                                                    ' day.
                                                    StartDate = StartDate.AddDays(-7)
                                                    EndDate = StartDate.AddDays(7)
                                                    EndDate = EndDate.AddSeconds(-1)
                                                ElseIf FilterString = "Last 7 days" Then
                                                    StartDate = EndDate.AddDays(-6)
                                                    EndDate = Date.Now
                                                ElseIf FilterString = "Last 14 days" Then
                                                    StartDate = EndDate.AddDays(-13)
                                                    EndDate = Date.Now
                                                ElseIf FilterString = "This Month" Then
                                                    ' Going back Day-1 days lands on the 1st of the
                                                    ' month: on day 15 that is 14 days back.
                                                    StartDate = EndDate.AddDays(-(EndDate.Day - 1))
                                                    EndDate = Date.Now
                                                ElseIf FilterString = "Last 30 days" Then
                                                    StartDate = EndDate.AddDays(-30)
                                                    EndDate = Date.Now
                                                ElseIf FilterString = "Last Month" Then
                                                    ' Going back by the current day number lands on the
                                                    ' last day of the previous month, at midnight. For
                                                    ' example, on day 15, after a 30-day month, EndDate
                                                    ' becomes day 30 of that month and StartDate becomes
                                                    ' day 1. EndDate is then moved to the end of that
                                                    ' day.
                                                    EndDate = EndDate.AddDays(-EndDate.Day)
                                                    Dim totalDays As Integer = DateTime.DaysInMonth(EndDate.Year, EndDate.Month)
                                                    StartDate = EndDate.AddDays(-(totalDays - 1))
                                                    EndDate = EndDate.AddDays(1).AddSeconds(-1)
                                                Else
                                                    ' Any other text is parsed as a date in the current
                                                    ' culture. Text that is not a date raises into the
                                                    ' outer Catch, which logs it; the grid stays empty
                                                    ' because it was cleared before this point.
                                                    StartDate = DateTime.Parse(FilterString)
                                                    EndDate = StartDate.AddDays(1).AddSeconds(-1)
                                                End If

                                                ' ] in the field name is doubled so the name can sit
                                                ' inside brackets. Dates use the sortable "s" form
                                                ' (yyyy-MM-ddTHH:mm:ss), which SQL Server reads the
                                                ' same under any language setting. Both ends of the
                                                ' range are inclusive.
                                                mQueryReturnUser = "Select [User] from SiteUsagetable WHERE [" & Replace(FieldName, "]", "]]") & "] >= '" & StartDate.ToString("s") & "' And [" & Replace(FieldName, "]", "]]") & "] <= '" & EndDate.ToString("s") & "'"
                                            Else
                                                ' Other operators compare with CDate(FilterString),
                                                ' which is turned back into text in the current
                                                ' culture's date format when concatenated.
                                                mQueryReturnUser = "Select [User] from SiteUsagetable where [" & Replace(FieldName, "]", "]]") & "]" & FilterCondition & "'" & CDate(FilterString) & "'"
                                            End If
                                        Else
                                            ' BuildFilterClause returns text that starts with "]",
                                            ' closing the bracket opened here. Example: field
                                            ' User, "Starts With", Ann gives Select [User] from
                                            ' SiteUsagetable where [User] LIKE 'Ann%'.
                                            Dim filterClause As String = BuildFilterClause(FilterCondition, FilterString)
                                            mQueryReturnUser = "Select [User] from SiteUsagetable where [" & Replace(FieldName, "]", "]]") & filterClause
                                        End If
                                    Else
                                        mQueryReturnUser = "Select [User] from SiteUsagetable"
                                    End If

                                    Try
                                        ' Failures here are swallowed. The last row of the result
                                        ' is dropped before users are collected; on an empty
                                        ' result RemoveAt(-1) raises and that error is swallowed
                                        ' too.
                                        dsUniqueUsers = Data.OpenQuery(mQueryReturnUser, conn, "FillGridUsingLoop", False)
                                        dsUniqueUsers.Rows.RemoveAt(dsUniqueUsers.Rows.Count - 1)
                                    Catch ex As Exception
                                    End Try

                                    ' Builds the distinct user list case-insensitively and skips
                                    ' blank names, so "Ann" and "ANN" count once. Its count is the
                                    ' figure shown in the Total row.
                                    For Each row As DataRow In dsUniqueUsers.Rows
                                        Try
                                            If row("User").ToString <> "" Then
                                                Dim siteUser As String = row(0).ToString
                                                If Not usersInUsageDetailsReportList.Exists(Function(item) String.Equals(item, siteUser, StringComparison.InvariantCultureIgnoreCase)) Then
                                                    usersInUsageDetailsReportList.Add(row(0).ToString)
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next


                                    ' Doubles hold the sums for the Total row; the cell values are
                                    ' Object and are added late-bound.
                                    Dim TotalNumberOfSubWebCount As Double = 0
                                    Dim TotalNumberOfListsCount As Double = 0
                                    Dim TotalNumberOfListsItemsCount As Double = 0
                                    Dim TotalLastDayHitsCount As Double = 0
                                    Dim TotalStorageCount As Double = 0
                                    Dim TotalTotalHitsCount As Double = 0
                                    Dim TotalPageViewsCount As Double = 0
                                    Dim isTotalRowRemoved As Boolean = False
                                    ' Tracks Web URLs already summed, so a site that appears on
                                    ' several rows adds its counts once while each of those rows
                                    ' still adds its user.
                                    Dim totalledWebUrls As New List(Of String)
                                    If _reportTable.Rows.Count > 0 Then

                                        For Each tmpDR As DataRow In _reportTable.Rows
                                            ' The first row with a given Web URL adds its numbers;
                                            ' later rows with the same URL take the Else branch
                                            ' and only add their user. Meeting an existing Total
                                            ' row removes it and ends the loop, so rows after it
                                            ' are not summed.
                                            If Not totalledWebUrls.Contains(tmpDR("Web URL")) Then
                                                totalledWebUrls.Add(tmpDR("Web URL"))
                                                If tmpDR("Web URL") = "Total" Then
                                                    _reportTable.Rows.Remove(tmpDR)
                                                    isTotalRowRemoved = True
                                                    Exit For
                                                End If
                                                ' DBNull cells are skipped so an empty count does
                                                ' not break the sum.
                                                If Not IsDBNull(tmpDR("Number of sub-webs")) Then
                                                    TotalNumberOfSubWebCount += tmpDR("Number of sub-webs")
                                                End If
                                                ' The User cell is read inside two Try blocks, so a
                                                ' report without a User column, or a DBNull user
                                                ' that cannot become a String, does not stop the
                                                ' totals.
                                                Try
                                                    If Not tmpDR("User") Is Nothing Then
                                                        Try
                                                            Dim webUser As String = tmpDR("User")
                                                            If Not reportUsers.Exists(Function(item) String.Equals(item, webUser, StringComparison.InvariantCultureIgnoreCase)) Then
                                                                reportUsers.Add(tmpDR("User").ToString)
                                                            End If
                                                        Catch ex As Exception

                                                        End Try

                                                    End If
                                                Catch exp21 As Exception
                                                End Try
                                                If Not IsDBNull(tmpDR("Number of lists")) Then
                                                    TotalNumberOfListsCount += tmpDR("Number of lists")
                                                End If
                                                If Not IsDBNull(tmpDR("Number of list items")) Then
                                                    TotalNumberOfListsItemsCount += tmpDR("Number of list items")
                                                End If
                                                If Not IsDBNull(tmpDR("Storage (MB)")) Then
                                                    TotalStorageCount += tmpDR("Storage (MB)")
                                                End If
                                                ' These two columns are read inside a Try, so a
                                                ' report without them still gets its other totals.
                                                Try
                                                    If Not IsDBNull(tmpDR("Total Hits")) Then
                                                        TotalTotalHitsCount += tmpDR("Total Hits")
                                                    End If
                                                    If Not IsDBNull(tmpDR("Total Page Views")) Then
                                                        TotalPageViewsCount += tmpDR("Total Page Views")
                                                    End If
                                                Catch exp2 As Exception
                                                End Try
                                            Else
                                                Try
                                                    If Not tmpDR("User") Is Nothing Then
                                                        Try
                                                            Dim repeatedUser As String = tmpDR("User")
                                                            If Not reportUsers.Exists(Function(item) String.Equals(item, repeatedUser, StringComparison.InvariantCultureIgnoreCase)) Then
                                                                reportUsers.Add(tmpDR("User").ToString)
                                                            End If
                                                        Catch ex As Exception

                                                        End Try
                                                    End If
                                                Catch exp21 As Exception

                                                End Try
                                                Continue For
                                            End If
                                        Next

                                        totalledWebUrls = Nothing
                                        ' The new Total row carries the sums. Total Page Views and
                                        ' User are written only if those columns exist, while
                                        ' Total Hits is always written. It is added after the
                                        ' loop, so it is never summed into itself.
                                        Dim drTotal As DataRow = _reportTable.NewRow
                                        drTotal.Item("Web URL") = "Total"
                                        drTotal.Item("Number of sub-webs") = TotalNumberOfSubWebCount
                                        drTotal.Item("Number of lists") = TotalNumberOfListsCount
                                        drTotal.Item("Number of list items") = TotalNumberOfListsItemsCount
                                        drTotal.Item("Storage (MB)") = TotalStorageCount
                                        If _reportTable.Columns.Contains("Total Page Views") Then
                                            drTotal.Item("Total Page Views") = TotalPageViewsCount
                                        End If
                                        If _reportTable.Columns.Contains("User") Then
                                            ' Example: three distinct users gives "3 Unique
                                            ' Users".
                                            drTotal.Item("User") = "" & usersInUsageDetailsReportList.Count.ToString() & " Unique Users"
                                        End If
                                        drTotal.Item("Total Hits") = TotalTotalHitsCount
                                        _reportTable.Rows.Add(drTotal)
                                        usersInUsageDetailsReportList = Nothing
                                        reportUsers = Nothing

                                        FieldName = ""
                                        FilterCondition = ""
                                        FilterString = ""
                                    End If
                                End If

                            End If

                            ' Binding shows _reportTable, including any Total row added above.
                            sgrd.DataSource = _reportTable
                            ' For these four usage reports when built from IIS logs, the Last 31
                            ' day hits column is hidden and the remaining columns stretched to the
                            ' grid width. The column must exist, or the lookup raises into the
                            ' outer Catch.
                            If Common.GReportName = "Site Visitors" And Common.IISLogBasedUsageReport = True Then
                                sgrd.Columns("Last 31 day hits").Visible = False
                                sgrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                            ElseIf Common.GReportName = "Site Hits Summary" And Common.IISLogBasedUsageReport = True Then
                                sgrd.Columns("Last 31 day hits").Visible = False
                                sgrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                            ElseIf Common.GReportName = "Page Hits" And Common.IISLogBasedUsageReport = True Then
                                sgrd.Columns("Last 31 day hits").Visible = False
                                sgrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                            ElseIf Common.GReportName = "List Hits" And Common.IISLogBasedUsageReport = True Then
                                sgrd.Columns("Last 31 day hits").Visible = False
                                sgrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                            End If
                            ' Audit Settings Changes and List Item Metadata keep the query's row
                            ' order; every other report is sorted ascending on its first column.
                            If Common.GReportName = "Audit Settings Changes" Then
                            ElseIf Common.GReportName <> "List Item Metadata" Then
                                sgrd.Sort(sgrd.Columns.Item(0), System.ComponentModel.ListSortDirection.Ascending)
                            End If

                            ' When the columns are narrower in total than the grid, the spare
                            ' width is shared out. Example: grid 800 wide, four columns totalling
                            ' 500, gives 300 spare and 75 each, so each column grows by 80 with
                            ' the fixed 5 added. The division is floating and is rounded when
                            ' stored in an Integer.
                            Dim datagridwidth As Integer = 0
                            Dim extraAvailableGridSpace As Integer = 0
                            For Each colum As System.Windows.Forms.DataGridViewColumn In sgrd.Columns
                                datagridwidth += colum.Width
                            Next
                            If sgrd.Width > datagridwidth Then
                                sgrd.AllowUserToResizeColumns = True

                                extraAvailableGridSpace = sgrd.Width - datagridwidth
                                Dim colwidth As Integer = 0
                                colwidth = extraAvailableGridSpace / sgrd.Columns.Count
                                For Each col As System.Windows.Forms.DataGridViewColumn In sgrd.Columns
                                    col.Width = col.Width + colwidth + 5
                                Next
                            End If
                        End If
                        ' Wrapping is switched on for every column present, including the old ones
                        ' when no new table was bound.
                        For Each column As System.Windows.Forms.DataGridViewColumn In sgrd.Columns
                            column.DefaultCellStyle.WrapMode = DataGridViewTriState.True
                        Next
                    End If
                End If
            End If

            My.Forms.MainForm2.Cursor = Cursors.Default
            ' For List Visits the stored query loses this exact ORDER BY text once loading ends,
            ' so later readers of _currentQuery get it without that sort.
            If Common.GReportName = "List Visits" Then
                _currentQuery = _currentQuery.Replace("order by [Front-end Web Server], [Item URL] , [Item Visit URL]", "")
            End If
        Catch exp As Exception
            My.Forms.MainForm2.Cursor = Cursors.Default
            ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "FillGridUsingLoop()", "Display to Grid -" & exp.Message)
        Finally
            ' Only this module's reference is dropped; the grid still holds the table as its
            ' DataSource, which ModifyGridInCaseOfNoRecordsFound relies on below.
            If Not _reportTable Is Nothing Then
                _reportTable = Nothing
            End If
            ' The connection is closed and released only when it is open.
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn = Nothing
                End If
            End If
            ' Cleared on every call, loaded or not, so a changed date range is consumed by a
            ' single load attempt.
            Common.IsReportDaysDateRangeChanged = False
        End Try

        ''Display columns headers
        sgrd.ColumnHeadersVisible = True
        ' With resetcolumns True the row count, menus, error dialogs and custom-view message are
        ' left as they were.
        If Not resetcolumns Then
            My.Forms.MainForm2.Cursor = Cursors.WaitCursor
            Try
                ' Counted while AllowUserToAddRows is still off, so these are real rows only.
                rowCountInGrid = sgrd.Rows.Count
                _displayedRowCount = sgrd.RowCount


                My.Forms.MainForm2.StaMsgs2.Text = "Number of rows: " & CStr(_displayedRowCount)
                ' With no rows, the placeholder new row is switched on so there is a row to hold
                ' the message, and if that still gives none, RowCount is forced to 1.
                ' ModifyGridInCaseOfNoRecordsFound then writes the contextual message into the
                ' bound table.
                If rowCountInGrid = 0 Then
                    sgrd.AllowUserToAddRows = True
                    rowCountInGrid = sgrd.Rows.Count
                    If rowCountInGrid = 0 Then
                        sgrd.RowCount = 1
                    End If
                    ModifyGridInCaseOfNoRecordsFound(sgrd, ReportAnalyzer.GetContextualMessageForNoRecords(Common.GReportName))
                    ' A fresh connection is needed because the first one was closed in the
                    ' Finally. It checks for a saved filter on this category and report, with
                    ' quotes in both names doubled.
                    conn = Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "FillGridUsingLoop")
                    If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                        filterDataTable = Data.OpenQuery("SELECT * FROM FilterTable WHERE [Report Category]='" & Replace(Common.GReportCategory, "'", "''") & "' AND [Report Name]='" & Replace(Common.GReportName, "'", "''") & "'", conn, "FillGridUsingLoop", False)
                        If Not filterDataTable Is Nothing Then
                            ' An empty result with no saved filter disables export, e-mail, run
                            ' and open-in-Excel; with a saved filter those commands stay enabled.
                            If filterDataTable.Rows.Count <= 0 Then
                                My.Forms.MainForm2.MnuExports.Enabled = False
                                My.Forms.MainForm2.MnuExportAll.Enabled = False
                                My.Forms.MainForm2.MnuExportFiltered.Enabled = False
                                My.Forms.MainForm2.mnuEmailFiltered.Enabled = False
                                My.Forms.MainForm2.mnuEmailFiltered.Enabled = False
                                My.Forms.MainForm2.btnExecuteReport.Enabled = False
                                My.Forms.MainForm2.mnuOpenExcelFile.Enabled = False

                            Else
                                My.Forms.MainForm2.MnuExports.Enabled = True
                                My.Forms.MainForm2.MnuExportAll.Enabled = True
                                My.Forms.MainForm2.MnuExportFiltered.Enabled = True
                                My.Forms.MainForm2.mnuEmailFiltered.Enabled = True
                                My.Forms.MainForm2.btnExecuteReport.Enabled = True
                                My.Forms.MainForm2.mnuOpenExcelFile.Enabled = True
                            End If
                        End If
                    End If
                Else
                    ' Any rows at all enable every export and run command.
                    My.Forms.MainForm2.MnuExports.Enabled = True
                    My.Forms.MainForm2.MnuExportAll.Enabled = True
                    My.Forms.MainForm2.MnuExportFiltered.Enabled = True
                    My.Forms.MainForm2.mnuEmailFiltered.Enabled = True
                    My.Forms.MainForm2.btnExecuteReport.Enabled = True
                    My.Forms.MainForm2.mnuOpenExcelFile.Enabled = True
                End If

                If Not filterDataTable Is Nothing Then
                    filterDataTable = Nothing
                End If
                If Not conn Is Nothing Then
                    conn.Close()
                    conn = Nothing
                End If
                sgrd.Refresh()
                _gridLoaded = True
                ' With a permission error the error-details menu is shown, and if the only-errors
                ' option is checked the error dialog opens modally before this method returns.
                If Common.GUserPermissionError Then
                    My.Forms.MainForm2.MnuErrorDetails.Visible = True
                    If My.Forms.MainForm2.mnuOnlyError.Checked Then
                        Dim usrPermErrDlg As New ErrorMessageForm
                        usrPermErrDlg.ShowDialog()
                        usrPermErrDlg.Close()
                        usrPermErrDlg.Dispose()
                        usrPermErrDlg = Nothing
                    End If
                Else
                    My.Forms.MainForm2.MnuErrorDetails.Visible = False
                End If
                ' Reflects Common.GIsCustomView as last set by GetReportFields.
                If Common.GIsCustomView Then
                    My.Forms.MainForm2.MnuCustomViewMessage.Visible = True
                Else
                    My.Forms.MainForm2.MnuCustomViewMessage.Visible = False
                End If


                ' For Site reports, any recorded user or group access log entries show the
                ' error-details menu and, with the only-errors option, the same modal dialog.
                If Common.GReportCategory = "Site" Then
                    If AppStrings.AccessLogs.SiteURLsInsideCollectionUserAccessLog.Count > 0 Or AppStrings.AccessLogs.SiteURLsInsideCollectionGroupAccessLog.Count > 0 Then
                        My.Forms.MainForm2.MnuErrorDetails.Visible = True
                        If My.Forms.MainForm2.mnuOnlyError.Checked Then
                            Dim accessLogErrorDialog As New ErrorMessageForm
                            accessLogErrorDialog.ShowDialog()
                            accessLogErrorDialog.Close()
                            accessLogErrorDialog.Dispose()
                            accessLogErrorDialog = Nothing
                        End If
                    End If
                End If
                My.Forms.MainForm2.Cursor = Cursors.Default
            Catch exp As Exception

                My.Forms.MainForm2.Cursor = Cursors.Default
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "FillGridUsingLoop()", "If No Record- " & exp.Message)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Copies _reportTable into filterDataTable, blanking a cell when it repeats the value seen
    ''' before in its column, so grouped rows show each value once. filterDataTable must arrive
    ''' without columns of those names; every column is made nullable so blanked cells stay DBNull.
    ''' Exceptions are logged and the partly filled table is returned.
    ''' </summary>
    Private Function MergeCells(ByVal filterDataTable As DataTable) As DataTable
        ' Maps each column name to the last distinct value seen in that column; comparisons
        ' against it are case-insensitive through LCase.
        Dim usedObjects As New Hashtable
        Try
            Dim newRow As DataRow = Nothing
            Dim newCol As DataColumn = Nothing
            Try
                For Each col As DataColumn In _reportTable.Columns
                    newCol = New DataColumn(col.ColumnName, col.DataType)
                    newCol.Caption = col.Caption
                    filterDataTable.Columns.Add(newCol)
                    filterDataTable.Columns(col.ColumnName).AllowDBNull = True
                    newCol = Nothing
                Next

                Dim i As Integer
                Dim j As Integer
                ' j counts rows so that row j-1 can be compared. On the first row every column is
                ' new to usedObjects, so row j-1 is never read at j = 0.
                For Each tmpRow As DataRow In _reportTable.Rows
                    newRow = filterDataTable.NewRow
                    For k As Integer = 0 To tmpRow.ItemArray.Length - 1
                        i = k
                        Dim key As String = _reportTable.Columns(k).ColumnName
                        If usedObjects.ContainsKey(key) Then
                            If tmpRow IsNot Nothing Then
                                ' A repeat of the stored value is normally left blank, but it is
                                ' still copied when the first column differs from the previous
                                ' row, which starts a new group. Example with Item Visit URL as a
                                ' later column: rows (A, x), (A, x), (B, x) keep x on the third
                                ' row because A changed to B.
                                If LCase(usedObjects.Item(key).ToString()) = LCase(tmpRow(k).ToString()) Then
                                    If LCase(_reportTable.Rows(j).Item(0).ToString()) <> LCase(_reportTable.Rows(j - 1).Item(0).ToString()) Then
                                        newRow(key) = tmpRow(k)
                                    Else
                                        ' Inside one group, when grouped by visitor or visit date,
                                        ' Visit Count and Action are kept whenever Item URL
                                        ' changes; when grouped by item, Total Visit Count is kept
                                        ' on the same condition. These rules need an Item URL
                                        ' column.
                                        If Data.ReportGroupByField = "Visited By" Or Data.ReportGroupByField = "Visited Date" Then
                                            If key = "Visit Count" Or key = "Action" Then
                                                If _reportTable.Rows(j).Item("Item URL").ToString() <> _reportTable.Rows(j - 1).Item("Item URL").ToString() Then
                                                    newRow(key) = tmpRow(k)
                                                End If
                                            End If
                                        ElseIf Data.ReportGroupByField = "Item URL" Or Data.ReportGroupByField = "Item Title" Then
                                            If key = "Total Visit Count" Then
                                                If _reportTable.Rows(j).Item("Item URL").ToString() <> _reportTable.Rows(j - 1).Item("Item URL").ToString() Then
                                                    newRow(key) = tmpRow(k)
                                                End If
                                            End If
                                        End If
                                        ' Columns at or after Item Visit URL are kept when that
                                        ' column changes between the two rows. The table must have
                                        ' that column: if IndexOf gives -1, every column qualifies
                                        ' and reading column -1 raises into the Catch, ending the
                                        ' copy.
                                        Dim ColumnNo As Integer
                                        ColumnNo = _reportTable.Columns.IndexOf("Item Visit URL")
                                        If i >= ColumnNo Then
                                            If _reportTable.Rows(j).Item(ColumnNo).ToString() <> _reportTable.Rows(j - 1).Item(ColumnNo).ToString() Then
                                                newRow(key) = tmpRow(k)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A differing value replaces the stored one for the column and
                                    ' is copied.
                                    usedObjects.Remove(key)
                                    newRow(key) = tmpRow(k)
                                    usedObjects.Add(key, tmpRow(k))
                                End If
                            End If
                        Else
                            newRow(key) = tmpRow(k)
                            usedObjects.Add(key, tmpRow(k))
                        End If
                    Next
                    ''Add data row
                    filterDataTable.Rows.Add(newRow)
                    newRow = Nothing

                    j = j + 1
                Next
            Catch exp As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "MergeGridCells()", "By Loop, Display to Grid -" & exp.Message)
            End Try
        Finally
            usedObjects = Nothing
        End Try

        Return filterDataTable
    End Function

    ''' <summary>
    ''' Finds Text from the Grid
    ''' </summary>
    Public Sub FindTextInGrid(ByVal datagrd As DataGridView, ByVal findStr As String)
        Dim rowiterator As Integer
        Dim colIterator As Integer
        Dim findingCount As Integer

        On Error GoTo ErrHandler
        ' Leading and trailing spaces are trimmed before the asterisks are read.
        findStr = Trim(findStr)
        ' Every cell is reset to white first, clearing the previous search's highlights even if
        ' this search finds nothing.
        For rowiterator = 0 To datagrd.RowCount - 1 Step 1
            For colIterator = 0 To datagrd.ColumnCount - 1 Step 1
                datagrd.Item(colIterator, rowiterator).Style.BackColor = Color.White
            Next
        Next
        gIsCancelClicked = False
        Dim totalCount As Integer = datagrd.RowCount
        Dim completedCount As Integer = 0

        ' An asterisk at both ends means contains, a trailing one starts-with, a leading one
        ' ends-with, and none an exact match; both sides are lowercased. Example: "*report*" looks
        ' for "report" anywhere in a cell.
        If findStr.StartsWith("*") And findStr.EndsWith("*") Then
            findStr = Mid(findStr, 2, Len(findStr) - 2)
            For rowiterator = 0 To datagrd.RowCount - 1 Step 1
                ' Cancellation is checked once per row, before that row is scanned; cells already
                ' highlighted stay highlighted.
                If StatusUpdater.IsCancelRequested Then
                    StatusUpdater.CancelProcess()
                    Exit For
                End If
                completedCount += 1
                For colIterator = 0 To datagrd.ColumnCount - 1 Step 1
                    ' DBNull cells are skipped; other values are turned into text by LCase before
                    ' matching.
                    If Not IsDBNull(datagrd.Item(colIterator, rowiterator).Value) Then
                        If LCase(datagrd.Item(colIterator, rowiterator).Value).Contains(LCase(findStr)) = True Then
                            _matchFound = True
                            findingCount = findingCount + 1
                            datagrd.Item(colIterator, rowiterator).Style.BackColor = Color.LightYellow
                        End If
                    End If

                Next
                ' Progress is the share of rows done: 50 of 200 rows gives 25. With no rows the
                ' loop body never runs, so there is no division by zero.
                StatusUpdater.OnProcessStatusUpdate("Finding '" & findStr & "'", (completedCount / totalCount) * 100)
            Next
        ElseIf findStr.EndsWith("*") Then
            findStr = Mid(findStr, 1, Len(findStr) - 1)
            For rowiterator = 0 To datagrd.RowCount - 1 Step 1
                If StatusUpdater.IsCancelRequested Then
                    StatusUpdater.CancelProcess()
                    Exit For
                End If
                completedCount += 1
                StatusUpdater.OnProcessStatusUpdate("Finding '" & findStr & "'")
                For colIterator = 0 To datagrd.ColumnCount - 1 Step 1
                    If Not IsDBNull(datagrd.Item(colIterator, rowiterator).Value) Then
                        If LCase(datagrd.Item(colIterator, rowiterator).Value).StartsWith(LCase(findStr)) Then
                            _matchFound = True
                            findingCount = findingCount + 1
                            datagrd.Item(colIterator, rowiterator).Style.BackColor = Color.LightYellow
                        End If
                    End If
                Next
                StatusUpdater.OnProcessStatusUpdate("Finding '" & findStr & "'", (completedCount / totalCount) * 100)
            Next
        ElseIf findStr.StartsWith("*") Then
            ' Mid from position 2 with the full length drops only the leading asterisk; Mid stops
            ' at the end of the string when the length runs past it.
            findStr = Mid(findStr, 2, Len(findStr))
            For rowiterator = 0 To datagrd.RowCount - 1 Step 1
                If StatusUpdater.IsCancelRequested Then
                    StatusUpdater.CancelProcess()
                    Exit For
                End If
                completedCount += 1
                For colIterator = 0 To datagrd.ColumnCount - 1 Step 1
                    If Not IsDBNull(datagrd.Item(colIterator, rowiterator).Value) Then
                        If LCase(datagrd.Item(colIterator, rowiterator).Value).EndsWith(LCase(findStr)) Then
                            _matchFound = True
                            findingCount = findingCount + 1
                            datagrd.Item(colIterator, rowiterator).Style.BackColor = Color.LightYellow
                        End If
                    End If
                Next
                StatusUpdater.OnProcessStatusUpdate("Finding '" & findStr & "'", (completedCount / totalCount) * 100)
            Next
        Else
            For rowiterator = 0 To datagrd.RowCount - 1 Step 1
                If StatusUpdater.IsCancelRequested Then
                    StatusUpdater.CancelProcess()
                    Exit For
                End If
                completedCount += 1
                For colIterator = 0 To datagrd.ColumnCount - 1 Step 1
                    If Not IsDBNull(datagrd.Item(colIterator, rowiterator).Value) Then
                        If LCase(datagrd.Item(colIterator, rowiterator).Value) = LCase(findStr) Then
                            _matchFound = True
                            findingCount = findingCount + 1
                            datagrd.Item(colIterator, rowiterator).Style.BackColor = Color.LightYellow
                        End If
                    End If
                Next
                StatusUpdater.OnProcessStatusUpdate("Finding '" & findStr & "'", (completedCount / totalCount) * 100)
            Next
        End If

        ' The count is of matching cells, not rows, so a row with two matching cells adds two. The
        ' message also appears after a cancel.
        MsgBox(findingCount & " occurrences of '" & findStr & "' found.", MsgBoxStyle.Information)

        ' Errors are logged and execution resumes at the statement after the failing one, so the
        ' search carries on past a failing cell.
        Exit Sub
ErrHandler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "FindTextinGrid()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub


    ''' <summary>
    ''' Builds a full SELECT over mainTableNameStr with a literal WHERE for the operator and
    ''' keyword, and also stores that WHERE text in Common.filterString. Named periods and dates
    ''' become inclusive ranges, some reports get their report date window added, and a GROUP BY or
    ''' Total-row exclusion follows. Errors are logged and execution resumes at the next statement,
    ''' so a date that fails to parse leaves the clause from an earlier step, or none.
    ''' </summary>
    Public Function MakeFilterQuery(ByVal mainTableNameStr As String, ByVal columnsToFetchStr As String, ByVal FieldDisplayName As String, ByVal Condition As String, ByVal FilterKeyWord As String, Optional ByVal isDateTime As Boolean = False) As String
        Dim DataTypeStr As String
        Dim filterStringRecord As String = Nothing

        On Error GoTo ErrHandler
        Dim FilterKeyStr As String
        ' The unescaped name is kept for the data type lookups, which need the plain field name.
        Dim fieldLookupName As String = FieldDisplayName
        ' Doubling ] lets a field name containing ] sit inside brackets: a]b becomes [a]]b].
        FieldDisplayName = Replace(FieldDisplayName, "]", "]]")
        FilterKeyStr = FilterKeyWord
        ' In LIKE patterns [ opens a character set; writing it as [[] makes it match a literal [.
        ' Quotes are then doubled for the string literal. Example: O'Brien [x] becomes O''Brien
        ' [[]x].
        FilterKeyStr = FilterKeyStr.Replace("[", "[[]")
        If FilterKeyStr.Contains("'") Then
            FilterKeyStr = FilterKeyStr.Replace("'", "''")
        End If

        ' The six text operators map to LIKE or NOT LIKE, with % placed for contains, starts-with
        ' and ends-with. Example: Contains ab on Title gives WHERE [Title] LIKE '%ab%'.
        If Condition = "Contains" Then
            filterStringRecord = " WHERE [" & FieldDisplayName & "] LIKE '%" & FilterKeyStr & "%'"
        ElseIf Condition = "Starts With" Then
            filterStringRecord = " WHERE [" & FieldDisplayName & "] LIKE '" & FilterKeyStr & "%'"
        ElseIf Condition = "Ends With" Then
            filterStringRecord = " WHERE [" & FieldDisplayName & "] LIKE '%" & FilterKeyStr & "'"
        ElseIf Condition = "Does Not Start With" Then
            filterStringRecord = " WHERE [" & FieldDisplayName & "] NOT LIKE '" & FilterKeyStr & "%'"
        ElseIf Condition = "Does Not End With" Then
            filterStringRecord = " WHERE [" & FieldDisplayName & "] NOT LIKE '%" & FilterKeyStr & "'"
        ElseIf Condition = "Does Not Contain" Then
            filterStringRecord = " WHERE [" & FieldDisplayName & "] NOT LIKE '%" & FilterKeyStr & "%'"
        ElseIf Condition = "Is Null" Or Condition = "Is Not Null" Then
            filterStringRecord = " WHERE [" & FieldDisplayName & "] " & Condition
        Else
            ' For any other operator the field's data type decides the form of the literal;
            ' enhanced STS usage reports use their own type lookup.
            If CommonFunctions.IsEnhancedSTSUsageReport("") Then
                DataTypeStr = CommonFunctions.GetDataTypeOfSTSReportField(fieldLookupName)
            Else
                DataTypeStr = DataTableOperations.GetFieldDataType(Common.GReportCategory, mainTableNameStr, fieldLookupName, "")
            End If
            If Not DataTypeStr Is Nothing Then
                If DataTypeStr = "System.Object" Then
                    ' These comparisons use FilterKeyWord with only quotes doubled, since outside
                    ' LIKE a [ needs no escaping.
                    filterStringRecord = " WHERE [" & FieldDisplayName & "]" & Condition & "'" & Replace(FilterKeyWord, "'", "''") & "'"
                End If
                If DataTypeStr = "System.String" Then
                    filterStringRecord = " WHERE [" & FieldDisplayName & "]" & Condition & "'" & Replace(FilterKeyWord, "'", "''") & "'"
                End If
                ' Numbers are written unquoted when they parse; see FormatNumericFilterValue.
                If DataTypeStr = "System.Int32" Or DataTypeStr = "System.Double" Then
                    filterStringRecord = " WHERE [" & FieldDisplayName & "]" & Condition & FormatNumericFilterValue(FilterKeyWord)
                End If
                ' System.Object also enters this block, so for such fields the date handling
                ' replaces the string clause set above whenever its branch assigns one.
                If DataTypeStr = "System.DateTime" Or DataTypeStr = "System.Object" Then
                    Dim StartDate As DateTime
                    Dim EndDate As DateTime
                    ' Named periods resolve as in FillGridUsingLoop. For "=", any other keyword is
                    ' read as a date covering that whole day, and the GoTo then skips the shared
                    ' end-of-day step.
                    If Condition = "=" Then
                        EndDate = Date.Today.Date
                        If FilterKeyStr = "Today" Then
                            StartDate = EndDate.AddDays(0)
                            EndDate = Date.Now
                        ElseIf FilterKeyStr = "Yesterday" Then
                            StartDate = EndDate.AddDays(-1)
                            EndDate = StartDate.Add(New TimeSpan(23, 59, 59))
                        ElseIf FilterKeyStr = "This Week" Then
                            StartDate = Now().Date
                            Do While StartDate.DayOfWeek <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                StartDate = StartDate.AddDays(-1)
                            Loop
                            EndDate = Date.Now
                        ElseIf FilterKeyStr = "Last Week" Then
                            StartDate = Now().Date
                            Do While StartDate.DayOfWeek <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                StartDate = StartDate.AddDays(-1)
                            Loop
                            StartDate = StartDate.AddDays(-7)
                            EndDate = StartDate.AddDays(7)
                            EndDate = EndDate.AddSeconds(-1)
                        ElseIf FilterKeyStr = "Last 7 days" Then
                            StartDate = EndDate.AddDays(-6)
                            EndDate = Date.Now
                        ElseIf FilterKeyStr = "Last 14 days" Then
                            StartDate = EndDate.AddDays(-13)
                            EndDate = Date.Now
                        ElseIf FilterKeyStr = "This Month" Then
                            StartDate = EndDate.AddDays(-(EndDate.Day - 1))
                            EndDate = Date.Now
                        ElseIf FilterKeyStr = "Last 30 days" Then
                            StartDate = EndDate.AddDays(-30)
                            EndDate = Date.Now
                        ElseIf FilterKeyStr = "Last Month" Then
                            EndDate = EndDate.AddDays(-EndDate.Day)
                            Dim totalDays As Integer = DateTime.DaysInMonth(EndDate.Year, EndDate.Month)
                            StartDate = EndDate.AddDays(-(totalDays - 1))
                        Else
                            filterStringRecord = " WHERE [" & FieldDisplayName & "] >= '" & DateTime.Parse(FilterKeyStr).ToString("s") & "' AND [" & FieldDisplayName & "] <= '" & DateTime.Parse(FilterKeyStr).AddDays(1).AddSeconds(-1).ToString("s") & "'"
                            GoTo BuildQuery
                        End If
                        ' Each named period's end moves to 23:59:59 of its last day, so Today,
                        ' This Week and the other ranges ending now cover the rest of today, and
                        ' Last Month, left at midnight above, covers its whole last day.
                        EndDate = EndDate.Date.AddDays(1).AddSeconds(-1)

                        ' Object fields compare against the culture's short date text, with no
                        ' time; DateTime fields against the sortable "s" form with the time.
                        If DataTypeStr = "System.Object" Then
                            filterStringRecord = " WHERE [" & FieldDisplayName & "] >= '" & StartDate.ToShortDateString() & "' And [" & FieldDisplayName & "] <= '" & EndDate.ToShortDateString() & "'"
                        Else
                            filterStringRecord = " WHERE [" & FieldDisplayName & "] >= '" & StartDate.ToString("s") & "' And [" & FieldDisplayName & "] <= '" & EndDate.ToString("s") & "'"
                        End If
                    ElseIf isDateTime Then
                        filterStringRecord = " WHERE [" & FieldDisplayName & "]" & Condition & "'" & DateTime.Parse(FilterKeyStr).ToString("s") & "'"
                    Else
                        ' Otherwise <> excludes the whole day: a row matches if it is before that
                        ' day's midnight or after its 23:59:59. Other operators compare with that
                        ' midnight, so > also matches later times on the same day.
                        If Condition = "<>" Then
                            filterStringRecord = " WHERE [" & FieldDisplayName & "] < '" & DateTime.Parse(FilterKeyStr).ToString("s") & "' or [" & FieldDisplayName & "] > '" & DateTime.Parse(FilterKeyStr).AddDays(1).AddSeconds(-1).ToString("s") & "'"
                        Else
                            filterStringRecord = " WHERE [" & FieldDisplayName & "]" & Condition & "'" & DateTime.Parse(FilterKeyStr).ToString("s") & "'"
                        End If
                    End If
                End If
            End If
        End If
BuildQuery:
        ' This is reached both by falling through and by the GoTo. If no branch matched, the value
        ' is Nothing and the query has no filter condition.
        Common.filterString = filterStringRecord

        Dim finalFilterQuery As String
        ' Example: table T, columns [A],[B] and clause WHERE [A] LIKE 'x%' give SELECT [A],[B]
        ' FROM T WHERE [A] LIKE 'x%'.
        finalFilterQuery = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & filterStringRecord
        ' With no clause, WHERE 1=1 is added so the AND windows and the Total-row exclusion below
        ' can always be appended.
        If String.IsNullOrEmpty(filterStringRecord) Then
            finalFilterQuery = finalFilterQuery & " WHERE 1=1"
        End If

        ' MainForm2's cancel button is shown as the query is handed back.
        My.Forms.MainForm2.btnCancelOperation.Visible = True
        If Common.GReportName = "List Activity" Then
            ' These date windows begin with " AND", so they need the WHERE set up above. In
            ' List Activity, AND binds tighter than OR: a row matches if either its first or its
            ' last activity date falls in the report range.
            finalFilterQuery = finalFilterQuery & " AND  ([First Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [First Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "' OR [Last Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [Last Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "')"
        ElseIf Common.GReportName = "Newly Added Items" Then
            finalFilterQuery = finalFilterQuery & " AND  [Created Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [Created Date] <= '" & Common.ReportEndDate.ToString("s") & "'"
        ElseIf Common.GReportName = "Last Modified Items" Then
            finalFilterQuery = finalFilterQuery & " AND  [Modified Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [Modified Date] <= '" & Common.ReportEndDate.ToString("s") & "'"
        ElseIf Common.GReportName = "Last Deleted Items" Then
            finalFilterQuery = finalFilterQuery & " AND  [Deleted Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [Deleted Date] <= '" & Common.ReportEndDate.ToString("s") & "'"
        ElseIf Common.GReportName = "Checked Out Documents (Library only)" Then
            finalFilterQuery = finalFilterQuery & " AND  [Checked Out Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [Checked Out Date] <= '" & Common.ReportEndDate.ToString("s") & "'"
        End If

        ' An empty column list gets neither step. Otherwise the query is grouped by every fetched
        ' column, which collapses duplicate rows, while enhanced STS usage reports instead exclude
        ' the Total row and are not grouped.
        If columnsToFetchStr <> "" Then
            If Not CommonFunctions.IsEnhancedSTSUsageReport("") Then
                finalFilterQuery = finalFilterQuery & " GROUP BY " & columnsToFetchStr
            Else
                finalFilterQuery = finalFilterQuery & " and not [Web URL] = 'Total'"
            End If
        End If
        ' Returning here keeps the normal path out of the error handler below.
        Return finalFilterQuery

ErrHandler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "MakeFilterQuery()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' This function gets the sql query to execute depending on whether it is a report type or filtered type
    ''' </summary>
    Public Function MakeFilterCommand(ByVal mainTableNameStr As String, ByVal columnsToFetchStr As String, ByVal FieldDisplayName As String, ByVal Condition As String, ByVal FilterKeyWord As String, Optional ByVal isDateTime As Boolean = False) As SqlCommand
        On Error GoTo ErrHandler
        Dim DataTypeStr As String
        Dim filterStr As String = Nothing
        ' The command comes back with its text and @FilterKey parameter but no connection; the
        ' caller must attach one before running it.
        Dim seleCmd As New SqlCommand
        Dim fieldLookupName As String = FieldDisplayName
        FieldDisplayName = Replace(FieldDisplayName, "]", "]]")
        ' The keyword is passed as a parameter value, so quotes in it need no doubling, though
        ' LIKE still reads %, _ and [ in it as pattern characters. The parameter is added in every
        ' case, even when the text does not use it.
        Dim seleParam As New SqlParameter("@FilterKey", FilterKeyWord)
        seleCmd.Parameters.Add(seleParam)
        If Condition = "Contains" Then
            ' Patterns are built in SQL by joining % to @FilterKey. Example: Contains on Title
            ' gives WHERE [Title] LIKE '%'+ @FilterKey +'%'.
            filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] LIKE  '%'+ @FilterKey +'%'"
        ElseIf Condition = "Starts With" Then
            filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] LIKE @FilterKey +'%'"
        ElseIf Condition = "Ends With" Then
            filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] LIKE '%'+ @FilterKey"
        ElseIf Condition = "Does Not Start With" Then
            filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] NOT LIKE @FilterKey +'%'"
        ElseIf Condition = "Does Not End With" Then
            filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] NOT LIKE '%'+@FilterKey"
        ElseIf Condition = "Does Not Contain" Then
            filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] NOT LIKE '%'+@FilterKey+'%'"
        ElseIf Condition = "Is Null" Or Condition = "Is Not Null" Then
            filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] " & Condition
        Else
            ' The type here comes from CommonFunctions.GetDataType, not the lookups that
            ' MakeFilterQuery uses.
            DataTypeStr = CommonFunctions.GetDataType(mainTableNameStr, fieldLookupName)
            If Not DataTypeStr Is Nothing Then
                ' Object fields get a quoted literal with quotes doubled, strings compare with the
                ' parameter, and numbers go through FormatNumericFilterValue.
                If DataTypeStr = "System.Object" Then
                    filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "]" & Condition & "'" & Replace(FilterKeyWord, "'", "''") & "'"
                End If
                If DataTypeStr = "System.String" Then
                    filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "]" & Condition & "@FilterKey"
                End If
                If DataTypeStr = "System.Int32" Or DataTypeStr = "System.Double" Then
                    filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "]" & Condition & FormatNumericFilterValue(FilterKeyWord)
                End If
                ' Only System.DateTime gets date handling here, and the keyword must be a date.
                If DataTypeStr = "System.DateTime" Then
                    If isDateTime Then
                        ' CDate results are concatenated as text in the current culture's date
                        ' format.
                        filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "]" & Condition & "'" & CDate(FilterKeyWord) & "'"
                    ElseIf Condition = "=" Then
                        ' The day is bounded inclusively from midnight to 11:59:59 PM. Both bounds
                        ' are built from the keyword and written in the sortable "s" format.
                        filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] >= '" & DateTime.Parse(FilterKeyWord).Date.ToString("s") & "' AND [" & FieldDisplayName & "] <= '" & DateTime.Parse(FilterKeyWord).Date.AddDays(1).AddSeconds(-1).ToString("s") & "'"
                    ElseIf Condition = "<>" Then
                        ' <> excludes the whole day, matching rows before its midnight or after
                        ' 11:59:59 PM. The keyword must be a date without a time, since these
                        ' times are appended to it.
                        filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "] < '" & CDate(FilterKeyWord & " 12:00:00AM") & "' OR [" & FieldDisplayName & "] > '" & CDate(FilterKeyWord & " 11:59:59PM") & "'"
                    Else
                        filterStr = "SELECT " & columnsToFetchStr & " FROM " & mainTableNameStr & " WHERE [" & FieldDisplayName & "]" & Condition & "'" & CDate(FilterKeyWord) & "'"
                    End If
                End If
            End If
        End If

        ' When no branch matched, for example for an unlisted data type, the command carries no
        ' query text.
        seleCmd.CommandText = filterStr
        My.Forms.MainForm2.btnCancelOperation.Visible = True
        Return seleCmd
ErrHandler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "MakeFilterQuery()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Writes a filter value as SQL text: a value that parses as a culture-independent number comes
    ''' back in round-trip form without quotes, anything else becomes a quoted string with quotes
    ''' doubled. Examples: 1.5 gives 1.5, 1e3 gives 1000, and 1,5 fails because Float allows no
    ''' thousands separator, giving '1,5'.
    ''' </summary>
    Private Function FormatNumericFilterValue(ByVal value As String) As String
        Dim number As Double
        If Double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, number) Then
            Return number.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "'" & Replace(value, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Turns the main form's commands on or off together, as one switch for all of them.
    ''' </summary>
    Public Sub SetControlsEnabled(ByVal value As Boolean)
        My.Forms.MainForm2.mnuSettings.Enabled = value
        My.Forms.MainForm2.MnuExportAll.Enabled = value
        My.Forms.MainForm2.MnuExports.Enabled = value
        My.Forms.MainForm2.btnCancelOperation.Visible = value
        My.Forms.MainForm2.MnuCustomview.Enabled = value
        My.Forms.MainForm2.btnOpenExcel.Enabled = value
        My.Forms.MainForm2.btnExecuteReport.Enabled = value
        My.Forms.MainForm2.mnuOpenExcelFile.Enabled = value
        My.Forms.MainForm2.scheduleTreeToolStripMenuItem.Enabled = value
        My.Forms.MainForm2.MnuExportFiltered.Enabled = value
        My.Forms.MainForm2.mnuEmailFiltered.Enabled = value
        My.Forms.MainForm2.setLimitToolStripMenuItem.Enabled = value
        My.Forms.MainForm2.EditWithExcelToolStripMenuItem.Enabled = value
        My.Forms.MainForm2.AllowSitecollectionremoteAccessToolStripMenuItem.Enabled = value
        My.Forms.MainForm2.MnuCustomViewMessage.Enabled = value
        My.Forms.MainForm2.LogFileViewToolStripMenuItem.Enabled = value
        My.Forms.MainForm2.FilterButton.Enabled = value
        My.Forms.MainForm2.FindButton.Enabled = value
        My.Forms.MainForm2.PublishButton.Enabled = value
        ' These three end hidden on every call, whatever value is passed; the cancel button's
        ' earlier setting to value is overridden here.
        My.Forms.MainForm2.MnuErrorDetails.Visible = False
        My.Forms.MainForm2.btnCancelOperation.Visible = False
        My.Forms.MainForm2.MnuCustomViewMessage.Visible = False
    End Sub

    ''' <summary>
    ''' Maps both the mixed-case and the upper-case spelling of a scope to the mixed-case name. Any
    ''' other text, and the empty string, give an empty result.
    ''' </summary>
    Public Function NormalizeScope(ByVal reportCategory As String) As String
        Dim scopeName As String = ""
        If reportCategory <> "" Then
            Select Case reportCategory
                Case "Web Application", "WEBAPPLICATION"
                    scopeName = "Web Application"
                Case "Site", "SITE"
                    scopeName = "Site"
                Case "List", "LIST"
                    scopeName = "List"
                Case Else
                    scopeName = ""
            End Select
            Return scopeName
        Else
            Return scopeName
        End If
    End Function
    ''' <summary>
    ''' Returns the group a report name belongs to, or an empty string for an empty or unlisted
    ''' name. A name must match one listed entry, punctuation included.
    ''' </summary>
    Public Function GetReportGroup(ByVal reportName As String) As String
        Dim reportGroup As String = ""
        If reportName <> "" Then
            Select Case reportName
                Case "Site Collection Workflow Templates", "Web Application General Settings", "Web Application E-Mail Settings", "Data Retrieval Settings", "Alternate Access Mappings", "Alternate Access Mappings - External Resource", "Site Settings", "Site Workflows", "Site Content Types", "Site Columns", "List Templates", "Site Templates", "Web Parts", "List General Settings", "Managed Paths"
                    reportGroup = "Configuration Reports"
                Case "Site Collection Administrators", "Authentication Providers", "Site Permission Levels", "Site Permissions", "Site Group Settings", "Site Security", "List Permissions", "List Folders Security", "List Item Security", "Effective Permissions of sites", "Effective Permissions of lists", "Effective Permissions of list items"
                    reportGroup = "Security Reports"
                Case "Audit Item Actions", "Web Part Pages Security", "Newly Added Items", "Last Deleted Items", "Last Modified Items", "Checked Out Documents (Library only)", "Web Application User Permissions", "Web Application Features", "Site Collection Features", "Farm Features", "Sandboxed Solutions", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Permission Changes", "Audit Permission Level Changes", "Site Features", "Audit Visited Items", "Audit Copied Items", "Audit Renamed Items",
                     "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Restored Items", "Audit Profile Changed", "Audit Settings Changes", "Audit Custom Events", "Audit Log Trimming"
                    reportGroup = "Audit and Compliance Reports"
                Case "Web Application Summary", "Content Alerts", "Page Visits", "Site Collection Summary", "Content Databases", "Site Summary", "Page Hits", "Site Visitors", "Site Activity", "Site Usage Summary", "Site Hits Summary", "Web Pages", "Web Parts Utilization", "Recycle Bin Summary", "Invited Users - Feature Status", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", "List Summary", "List Columns", "List Views", "File Types", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "List Hits", "List Visits", "List Item Summary", "Version History", "List Activity", "List Hits - Monthly Usage", "Managed Metadata Collection", "List Item Metadata"
                    reportGroup = "Usage Reports"
                Case "Self Service Site Management", "Site Collection Quotas and Locks", "Blocked File Types", "Web Application Use Confirmation and Deletion", "Resource Throttling Settings", "SharePoint Designer Settings - Web Application Level", "SharePoint Designer Settings - Site Collection Level", "Regional Settings"
                    reportGroup = "Policy Reports"
                Case "List Inventory", "List Item Inventory", "Site Collection Inventory", "Site Inventory"
                    reportGroup = "Inventory Reports"
                Case Else
                    reportGroup = ""
            End Select
            Return reportGroup
        Else
            Return reportGroup
        End If
    End Function
    ''' <summary>
    ''' Returns the column list to fetch for the current report: the Field Name of its first
    ''' ReportCustomizeTable row if there is one, which also sets Common.GIsCustomView True;
    ''' otherwise the default fields from DataTableOperations.GetFields, or an empty string for the
    ''' group-by window. If the database cannot be opened or read, the error is logged, an empty
    ''' string is returned and GIsCustomView keeps its old value.
    ''' </summary>
    Public Function GetReportFields(Optional ByVal GroupByWindow As Boolean = False) As String
        ' Errors do not stop the function; Err.Number is checked after each database step instead,
        ' which is why Err.Clear comes before each one.
        On Error Resume Next
        Dim objTableDs As DataTable
        Dim conn As New SqlClient.SqlConnection
        objTableDs = Nothing
        Dim FieldVal As String = ""

        Err.Clear()
        conn = Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "GetReportFields()")
        If Err.Number Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "GetReportFields() - Open connection object", Err.Number & vbTab & Err.Description)
        Else
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    Err.Clear()
                    ' Quotes in the report name are doubled for the string literal.
                    objTableDs = Data.OpenQuery("SELECT * FROM ReportCustomizeTable WHERE [Report Name]='" & Replace(Common.GReportName, "'", "''") & "'", conn, "GetReportFields()", False)
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "GetReportFields() - Open Table object", Err.Number & vbTab & Err.Description)
                    Else
                        If Not objTableDs Is Nothing Then
                            If objTableDs.Rows.Count > 0 Then
                                Dim fieldRow As DataRow = objTableDs.Rows(0)
                                FieldVal = fieldRow.Item("Field Name").ToString
                                Common.GIsCustomView = True
                            Else
                                If GroupByWindow Then
                                    FieldVal = ""
                                Else
                                    FieldVal = DataTableOperations.GetFields(Common.GReportCategory, Common.GReportName, False, Common.GReportURL, Common.GReportViewName, Common.GReportMetadataFormat)
                                End If
                                Common.GIsCustomView = False
                            End If
                        End If
                    End If
                End If
            End If
        End If
        If Not objTableDs Is Nothing Then
            objTableDs = Nothing
        End If
        If Not conn Is Nothing Then
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn = Nothing
            End If
        End If
        Return FieldVal
    End Function

    ''' <summary>
    ''' Raised by StatusUpdater when the user cancels: it records the click and stops further cancel
    ''' requests.
    ''' </summary>
    Private Sub OnProcessCancel(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessCancelEventArgs) Handles StatusUpdater.ProcessCancel
        gIsCancelClicked = True
        StatusUpdater.CanCancel = False
        e.Cancel = False 'Cancelation is in progress cancel again if clicked on cancel
    End Sub

    ''' <summary>
    ''' Raised when StatusUpdater starts a process: the start info is the grid to search and the
    ''' process name is the search text, so the search runs inside this handler with cancelling
    ''' allowed.
    ''' </summary>
    Public Sub OnProcessStart(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessStartEventArgs) Handles StatusUpdater.ProcessStart
        StatusUpdater.CanCancel = True
        FindTextInGrid(e.ProcessStartInfo, e.ProcessName)
    End Sub

    ''' <summary>
    ''' Returns the part of a WHERE condition after the field name, starting with "]" to close a
    ''' bracket the caller opened before the name. The data type comes from _filterField and
    ''' _reportSource, not from a parameter, so those must name the field being filtered. Numbers
    ''' are quoted like strings; a DateTime or unlisted type gives an empty string.
    ''' </summary>
    Public Function BuildFilterClause(ByVal Condition As String, ByVal FilterKeyWord As String) As String
        Dim filterStrings As String = ""
        ' Quotes are doubled once for every branch. Example: Starts With O'B gives ] LIKE 'O''B%'.
        FilterKeyWord = Replace(FilterKeyWord, "'", "''")
        If Condition = "Contains" Then
            filterStrings = "] LIKE '%" & FilterKeyWord & "%'"
        ElseIf Condition = "Starts With" Then
            filterStrings = "] LIKE '" & FilterKeyWord & "%'"
        ElseIf Condition = "Ends With" Then
            filterStrings = "] LIKE '%" & FilterKeyWord & "'"
        ElseIf Condition = "Does Not Start With" Then
            filterStrings = "] NOT LIKE '" & FilterKeyWord & "%'"
        ElseIf Condition = "Does Not End With" Then
            filterStrings = "] NOT LIKE '%" & FilterKeyWord & "'"
        ElseIf Condition = "Does Not Contain" Then
            filterStrings = "] NOT LIKE '%" & FilterKeyWord & "%'"
        ElseIf Condition = "Is Null" Or Condition = "Is Not Null" Then  'IsNull, IsNotNull
            filterStrings = "] " & Condition
        Else ''If the condition is others
            Dim DataTypeStr As String = ""
            If CommonFunctions.IsEnhancedSTSUsageReport("") Then
                DataTypeStr = CommonFunctions.GetDataTypeOfSTSReportField(_filterField)
            Else
                DataTypeStr = DataTableOperations.GetFieldDataType(Common.GReportCategory, _reportSource, _filterField, "")
            End If
            If Not DataTypeStr Is Nothing Then
                If DataTypeStr = "System.Object" Then
                    filterStrings = "] " & Condition & "'" & FilterKeyWord & "'"
                End If
                If DataTypeStr = "System.String" Then
                    filterStrings = "] " & Condition & "'" & FilterKeyWord & "'"
                End If
                If DataTypeStr = "System.Int32" Or DataTypeStr = "System.Double" Then
                    filterStrings = "] " & Condition & "'" & FilterKeyWord & "'"
                End If

            End If
        End If
        Return filterStrings
    End Function

    ''' <summary>
    ''' Draws one column so that runs of equal values look like one merged cell: a bottom border
    ''' only where a group ends, and text only on a group's first row. Setting e.Handled stops the
    ''' default painting of the cell. Rows are compared by trimmed text, and every failure inside is
    ''' swallowed so painting never raises.
    ''' </summary>
    Public Sub PaintColumnBordersAndText(ByVal grid As DataGridView, ByVal columnIndex As Integer, ByVal e As DataGridViewCellPaintingEventArgs)
        Try
            ' Header cells (row -1) and other columns are left to default painting.
            If e.ColumnIndex = columnIndex AndAlso e.RowIndex <> -1 Then
                Dim backColor As Color = e.CellStyle.BackColor
                ' The current cell is filled light blue. With no current cell this check raises,
                ' the outer Catch absorbs it, and the cell gets default painting.
                If grid.CurrentCell.ColumnIndex = e.ColumnIndex AndAlso grid.CurrentCell.RowIndex = e.RowIndex Then
                    backColor = Color.LightBlue
                End If
                Using gridBrush As Brush = New SolidBrush(grid.GridColor), backColorBrush As Brush = New SolidBrush(backColor)
                    Using gridLinePen As Pen = New Pen(gridBrush)
                        e.Graphics.FillRectangle(backColorBrush, e.CellBounds)
                        Dim currentValue As String = ""
                        Dim nextValue As String = ""
                        Dim otherRowLeftValue As String = ""
                        Dim currentRowLeftValue As String = ""
                        Try
                            If Not IsDBNull(e.Value) Then
                                currentValue = Trim(e.Value.ToString())
                            End If
                            ' On the last row there is no next row, so this lookup raises and the
                            ' inner Catch skips the bottom border for that cell.
                            nextValue = Trim(grid.Rows(e.RowIndex + 1).Cells(columnIndex).Value.ToString())
                            ' A bottom border is drawn where the next row's value differs; when
                            ' the value continues, a change in the column to the left, or else in
                            ' the first column, still ends the group. Example: A, A, B draws a
                            ' line under the second A.
                            If e.RowIndex < grid.Rows.Count - 1 AndAlso nextValue <> currentValue Then
                                If Not IsDBNull(nextValue) OrElse Not IsDBNull(currentValue) Then
                                    e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                                End If
                            ElseIf e.ColumnIndex - 1 >= 0 AndAlso e.RowIndex + 1 <= grid.Rows.Count - 1 Then
                                If grid.Rows(e.RowIndex + 1) IsNot Nothing AndAlso grid.Rows(e.RowIndex + 1).Cells(columnIndex - 1) IsNot Nothing AndAlso Not IsDBNull(grid.Rows(e.RowIndex + 1).Cells(columnIndex - 1).Value) Then
                                    otherRowLeftValue = Trim(grid.Rows(e.RowIndex + 1).Cells(columnIndex - 1).Value.ToString())
                                End If
                                If grid.Rows(e.RowIndex).Cells(columnIndex - 1) IsNot Nothing AndAlso Not IsDBNull(grid.Rows(e.RowIndex).Cells(columnIndex - 1).Value) Then
                                    currentRowLeftValue = Trim(grid.Rows(e.RowIndex).Cells(columnIndex - 1).Value.ToString())
                                End If
                                If otherRowLeftValue <> currentRowLeftValue Then
                                    If Not (IsDBNull(otherRowLeftValue) And IsDBNull(currentRowLeftValue)) Then
                                        e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                                    End If
                                ElseIf Not (IsDBNull(grid.Rows(e.RowIndex + 1).Cells(0).Value) And IsDBNull(grid.Rows(e.RowIndex).Cells(0).Value)) AndAlso grid.Rows(e.RowIndex + 1).Cells(0).Value.ToString() <> grid.Rows(e.RowIndex).Cells(0).Value.ToString() Then
                                    e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        otherRowLeftValue = ""
                        currentRowLeftValue = ""
                        ' The right border is always drawn so the column stays separated from its
                        ' neighbour.
                        e.Graphics.DrawLine(gridLinePen, e.CellBounds.Right - 1, e.CellBounds.Top, e.CellBounds.Right - 1, e.CellBounds.Bottom)
                        Try
                            ' Text appears on a group's first row: when the value differs from the
                            ' row above, or when it repeats but the left column or the first
                            ' column changed. Example: A, A, B shows A on row 0 and B on row 2
                            ' only.
                            If Not IsDBNull(e.Value) Then
                                Dim previousValue As String = ""
                                Dim cellValue As String = ""
                                ' The row-above lookup is bounded on both sides, so on the first
                                ' row the value compares against an empty string.
                                If e.RowIndex - 1 >= 0 AndAlso e.RowIndex - 1 < grid.Rows.Count - 1 AndAlso grid.Rows(e.RowIndex - 1) IsNot Nothing AndAlso grid.Rows(e.RowIndex - 1).Cells(columnIndex) IsNot Nothing AndAlso Not IsDBNull(grid.Rows(e.RowIndex - 1).Cells(columnIndex).Value) Then
                                    previousValue = Trim(grid.Rows(e.RowIndex - 1).Cells(columnIndex).Value.ToString())
                                End If
                                cellValue = Trim(e.Value.ToString())
                                If e.RowIndex >= 0 AndAlso previousValue = cellValue Then
                                    If e.ColumnIndex - 1 >= 0 Then
                                        otherRowLeftValue = ""
                                        currentRowLeftValue = ""
                                        If e.RowIndex <= grid.Rows.Count - 1 AndAlso grid.Rows(e.RowIndex - 1) IsNot Nothing AndAlso grid.Rows(e.RowIndex - 1).Cells(columnIndex - 1) IsNot Nothing AndAlso Not IsDBNull(grid.Rows(e.RowIndex - 1).Cells(columnIndex - 1).Value) Then
                                            otherRowLeftValue = Trim(grid.Rows(e.RowIndex - 1).Cells(columnIndex - 1).Value.ToString())
                                        End If
                                        If grid.Rows(e.RowIndex).Cells(columnIndex - 1) IsNot Nothing AndAlso Not IsDBNull(grid.Rows(e.RowIndex).Cells(columnIndex - 1).Value) Then
                                            currentRowLeftValue = Trim(grid.Rows(e.RowIndex).Cells(columnIndex - 1).Value.ToString())
                                        End If
                                        If Not IsDBNull(otherRowLeftValue) OrElse Not IsDBNull(currentRowLeftValue) Then
                                            If otherRowLeftValue <> currentRowLeftValue Then
                                                e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                            ElseIf Not (IsDBNull(grid.Rows(e.RowIndex - 1).Cells(0).Value) And IsDBNull(grid.Rows(e.RowIndex).Cells(0).Value)) AndAlso grid.Rows(e.RowIndex - 1).Cells(0).Value.ToString() <> grid.Rows(e.RowIndex).Cells(0).Value.ToString() Then
                                                e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                            End If
                                        End If
                                    End If
                                ElseIf Not IsDBNull(previousValue) OrElse Not IsDBNull(cellValue) Then
                                    e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        e.Handled = True
                    End Using
                End Using
            End If
            ' The current cell's text is drawn over the light-blue fill, so it shows even on a row
            ' where the group text is suppressed.
            If grid.CurrentCell.ColumnIndex = e.ColumnIndex AndAlso grid.CurrentCell.RowIndex = e.RowIndex AndAlso Not IsDBNull(grid.CurrentCell.Value) Then
                e.Graphics.DrawString(CStr(grid.CurrentCell.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Paints one column with merged-looking groups like PaintColumnBordersAndText, but compares
    ''' untrimmed text, checks every column to the left rather than only one, and leaves DBNull
    ''' cells to default painting. Errors resume at the next statement instead of ending the paint.
    ''' </summary>
    Public Sub PaintMergedCells(ByVal grid As DataGridView, ByVal columnIndex As Integer, ByVal e As DataGridViewCellPaintingEventArgs)
        On Error Resume Next
        If e.ColumnIndex = columnIndex AndAlso e.RowIndex <> -1 Then
            If Not IsDBNull(e.Value) Then
                Dim backColor As Color = e.CellStyle.BackColor
                If grid.CurrentCell.ColumnIndex = e.ColumnIndex AndAlso grid.CurrentCell.RowIndex = e.RowIndex Then
                    backColor = Color.LightBlue
                End If
                Dim i As Integer
                Dim j As Integer
                Using gridBrush As Brush = New SolidBrush(grid.GridColor), backColorBrush As Brush = New SolidBrush(backColor), gridLinePen As Pen = New Pen(gridBrush)
                    e.Graphics.FillRectangle(backColorBrush, e.CellBounds)
                    ' The bottom border ends a group when the next row's value differs.
                    If e.RowIndex < grid.Rows.Count - 1 AndAlso grid.Rows(e.RowIndex + 1).Cells(columnIndex).Value.ToString() <> e.Value.ToString() Then
                        e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                    End If
                    ' A change in any column to the left also ends the group; the loop stops at
                    ' the first differing column.
                    If e.ColumnIndex > 0 Then
                        For i = columnIndex - 1 To 0 Step -1
                            If e.RowIndex < grid.Rows.Count - 1 AndAlso e.ColumnIndex > 0 AndAlso grid.Rows(e.RowIndex + 1).Cells(i).Value.ToString() <> grid.Rows(e.RowIndex).Cells(i).Value.ToString() Then
                                e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                                Exit For
                            End If
                        Next
                    End If
                    e.Graphics.DrawLine(gridLinePen, e.CellBounds.Right - 1, e.CellBounds.Top, e.CellBounds.Right - 1, e.CellBounds.Bottom)
                    If e.Value IsNot Nothing Then
                        ' Text is drawn on the first row or when the value differs from the row
                        ' above; the loop below draws it again when any column to the left
                        ' changed, which starts a new group even with an equal value.
                        If e.RowIndex > 0 AndAlso grid.Rows(e.RowIndex - 1).Cells(columnIndex).Value.ToString() = e.Value.ToString() Then
                        Else
                            e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                        End If
                        If e.ColumnIndex > 0 AndAlso e.RowIndex <= grid.Rows.Count - 1 Then
                            For j = columnIndex - 1 To 0 Step -1
                                If e.RowIndex > 0 AndAlso grid.Rows(e.RowIndex - 1).Cells(j).Value.ToString() = grid.Rows(e.RowIndex).Cells(j).Value.ToString() Then
                                    Continue For
                                End If
                                e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                Exit For
                            Next
                        End If
                    End If
                    e.Handled = True
                End Using
                ' Redraws the current cell's text over the light-blue fill.
                If grid.CurrentCell.ColumnIndex = e.ColumnIndex AndAlso grid.CurrentCell.RowIndex = e.RowIndex Then
                    If Not IsDBNull(grid.CurrentCell.Value) Then
                        e.Graphics.DrawString(CStr(grid.CurrentCell.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting e.Handled skips the default painting for this column, so this method fills the
    ''' background and draws text on the first row of each group. In the group-start cases other
    ''' than a left-column change it also selects the grid's current cell, not the cell being painted.
    ''' </summary>
    Public Sub SelectGroupedCells(ByVal grid As DataGridView, ByVal columnIndex As Integer, ByVal e As DataGridViewCellPaintingEventArgs)
        Try
            If e.ColumnIndex = columnIndex AndAlso e.RowIndex <> -1 Then
                Dim backColor As Color = e.CellStyle.BackColor
                If grid.CurrentCell.ColumnIndex = e.ColumnIndex AndAlso grid.CurrentCell.RowIndex = e.RowIndex Then
                    backColor = Color.LightBlue
                End If
                Using gridBrush As Brush = New SolidBrush(grid.GridColor), backColorBrush As Brush = New SolidBrush(backColor)
                    Using gridLinePen As Pen = New Pen(gridBrush)
                        e.Graphics.FillRectangle(backColorBrush, e.CellBounds)
                        Dim previousLeftValue As String = ""
                        Dim currentLeftValue As String = ""
                        Try
                            If Not IsDBNull(e.Value) Then
                                Dim previousValue As String = ""
                                Dim cellValue As String = ""
                                ' Compares the trimmed value with the row above, which counts as
                                ' empty on the first row, so row 0 starts a group unless its own
                                ' value is empty.
                                If e.RowIndex - 1 >= 0 AndAlso e.RowIndex - 1 < grid.Rows.Count - 1 AndAlso grid.Rows(e.RowIndex - 1) IsNot Nothing AndAlso grid.Rows(e.RowIndex - 1).Cells(columnIndex) IsNot Nothing AndAlso Not IsDBNull(grid.Rows(e.RowIndex - 1).Cells(columnIndex).Value) Then
                                    previousValue = Trim(grid.Rows(e.RowIndex - 1).Cells(columnIndex).Value.ToString())
                                End If
                                cellValue = Trim(e.Value.ToString())
                                If e.RowIndex >= 0 AndAlso previousValue = cellValue Then
                                    If e.ColumnIndex - 1 >= 0 Then
                                        previousLeftValue = ""
                                        currentLeftValue = ""
                                        If e.RowIndex <= grid.Rows.Count - 1 AndAlso grid.Rows(e.RowIndex - 1) IsNot Nothing AndAlso grid.Rows(e.RowIndex - 1).Cells(columnIndex - 1) IsNot Nothing AndAlso Not IsDBNull(grid.Rows(e.RowIndex - 1).Cells(columnIndex - 1).Value) Then
                                            previousLeftValue = Trim(grid.Rows(e.RowIndex - 1).Cells(columnIndex - 1).Value.ToString())
                                        End If
                                        If grid.Rows(e.RowIndex).Cells(columnIndex - 1) IsNot Nothing AndAlso Not IsDBNull(grid.Rows(e.RowIndex).Cells(columnIndex - 1).Value) Then
                                            currentLeftValue = Trim(grid.Rows(e.RowIndex).Cells(columnIndex - 1).Value.ToString())
                                        End If
                                        ' A repeated value still starts a group when the left
                                        ' column changed or, failing that, the first column
                                        ' changed.
                                        If Not IsDBNull(previousLeftValue) OrElse Not IsDBNull(currentLeftValue) Then
                                            If previousLeftValue <> currentLeftValue Then
                                                e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                            ElseIf Not (IsDBNull(grid.Rows(e.RowIndex - 1).Cells(0).Value) And IsDBNull(grid.Rows(e.RowIndex).Cells(0).Value)) AndAlso grid.Rows(e.RowIndex - 1).Cells(0).Value.ToString() <> grid.Rows(e.RowIndex).Cells(0).Value.ToString() Then
                                                e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                                grid.CurrentCell.Selected = True
                                            End If
                                        End If
                                    End If
                                ElseIf Not IsDBNull(previousValue) OrElse Not IsDBNull(cellValue) Then
                                    e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                    grid.CurrentCell.Selected = True
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        e.Handled = True
                    End Using
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the bound table's rows with one row holding message in its first column, leaving
    ''' the other columns empty. The grid must be bound to a DataTable; otherwise the cast or the
    ''' Rows access raises and the error is only logged.
    ''' </summary>
    Public Sub ModifyGridInCaseOfNoRecordsFound(ByVal sgrd As DataGridView, ByVal message As String)
        Dim ex As Exception
        ''This code allows to refresh the grid by passing the message to show
        Try
            ''Get the datasource from DataGridView
            Using dt As DataTable = CType(sgrd.DataSource, DataTable)
                ''Clear the data.
                dt.Rows.Clear()
                ''Set the DataSource to refresh the DataGridView
                dt.Rows.Add(New Object() {message})
                sgrd.DataSource = dt
            End Using

            ' This removes the placeholder new row that FillGridUsingLoop turns on before calling
            ' here. The first column is then sized to fit the message.
            sgrd.AllowUserToAddRows = False
            sgrd.AutoResizeColumn(0)
        Catch ex
            ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "ModifyGridInCaseOfNoRecordsFound", ex.Message)
        End Try

    End Sub

End Module
