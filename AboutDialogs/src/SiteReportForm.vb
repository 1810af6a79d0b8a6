' Shows one site report in SiteGrid. LoadReport fills the header boxes and panels from Settings
' and calls LoadReportData. LoadReportData starts collection, builds the SQL with BuildQuery,
' which draws on MakeSiteGroupByFields and, for monthly usage reports,
' GetDefaultMonthRangeForSTSReports and GetSelectedMonths, then binds it through BindGrid. Loading
' begins in Shown, after Load has reset the date-range label, and it is repeated by ModifyButton
' (new settings), GoButton (fresh collection) and GroupByCombo (new grouping). Much state lives
' outside the instance: the filter value and increment state are Shared, the active grid is
' published through _sharedSiteGrid, and report name, dates, scope and custom-view flags come from
' the shared Common settings. Activated and Deactivate turn the same main-form menu items on and
' off, so they follow whichever report window has focus.
Imports System.Data.SqlClient


Public Class SiteReportForm

    ''' <summary>
    ''' Shared by every SiteReportForm. It starts as an unattached grid, and each Activated event
    ''' replaces it with that window's SiteGrid, so outside code reading it sees the grid of the
    ''' window activated most recently.
    ''' </summary>
    Public Shared _sharedSiteGrid As New DataGridView
    ''' <summary>
    ''' Set from DataTableOperations.GetTableName in LoadReportData and GoButton_Click. BuildQuery
    ''' and MakeMonthRangeQuery put it after FROM, so one of those two must run first.
    ''' </summary>
    Private _tableName As String
    Private _settings As New TreeNodeData
    ''' <summary>
    ''' Last SQL built for the grid. BuildQuery both writes this field and returns it, so after an
    ''' error inside BuildQuery the field can still hold the previous report's text.
    ''' </summary>
    Public Query As String
    Public ReportNote As String

    ''' <summary>
    ''' An instance property over a Shared field, so all open report windows read and write one
    ''' value. It is cleared on load, when the report name text changes, and on closing.
    ''' </summary>
    Public Property SharedFilterValue() As String
        Get
            Return _sharedFilterValue
        End Get
        Set(ByVal value As String)
            _sharedFilterValue = value
        End Set
    End Property
    Public Shared _sharedFilterValue As String

    ''' <summary>
    ''' Same shared storage pattern as SharedFilterValue. LoadReportData sets it to "Incremented"
    ''' after the first bind, and MakeSiteGroupByFields tests the backing field for an empty value.
    ''' </summary>
    Public Property IncrementState() As String
        Get
            Return _incrementState
        End Get
        Set(ByVal value As String)
            _incrementState = value
        End Set
    End Property
    Public Shared _incrementState As String
    Dim _defaultDays As Integer = 30
    Dim _isMonthRangeSelected As Boolean = False
    ''' <summary>
    ''' Filled by MakeMonthRangeQuery. GoButton_Click binds this text instead of calling BuildQuery
    ''' while _isMonthRangeSelected is True.
    ''' </summary>
    Dim _monthRangeQuery As String = ""
    ''' <summary>
    ''' The month pair last chosen in MonthSelectionDialog, passed back to the dialog as its
    ''' starting values the next time it opens.
    ''' </summary>
    Dim _startMonth As String = ""
    Dim _endMonth As String = ""

    Public Sub New()

        InitializeComponent()
        ' ResetDisplayOptions maximizes the window again on Load, so later settings changes that
        ' reach LoadReport keep it maximized.
        Me.WindowState = FormWindowState.Maximized
    End Sub

    Public Property Settings() As TreeNodeData
        Get
            Return _settings
        End Get
        Set(ByVal value As TreeNodeData)
            _settings = value
        End Set
    End Property

    Private Sub SiteForm_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        ' Publishes this window's grid through the Shared field so code that only knows the class
        ' can reach the focused report's grid.
        _sharedSiteGrid = SiteGrid
        My.Forms.MainForm2.SheetAddMenuItem.Enabled = True
        My.Forms.MainForm2.ChangeLogSheetDeleteMenuItem.Enabled = True
        My.Forms.MainForm2.MoreActionsDeleteSheetMenuItem.Enabled = True
        My.Forms.MainForm2.MoreActionsRenameSheetMenuItem.Enabled = True
        My.Forms.MainForm2.SheetRightClickRenameMenuItem.Enabled = True
        My.Forms.MainForm2.ChangeLogSheetSendMailMenuItem.Enabled = True
        My.Forms.MainForm2.FilterCriteriaMenuItem.Enabled = True
        ' The count comes from GridDisplayFunctions2._displayedRowCount, a shared value set while
        ' filling, not from SiteGrid.RowCount.
        My.Forms.MainForm2.ToolStripLabelNumRows.Text = "Number of rows: " & GridDisplayFunctions2._displayedRowCount
    End Sub

    Private Sub SiteForm_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        ' Disables exactly the seven items that Activated enables and blanks the row label, so the
        ' main form never shows sheet commands for a window that lost focus.
        My.Forms.MainForm2.SheetAddMenuItem.Enabled = False
        My.Forms.MainForm2.ChangeLogSheetDeleteMenuItem.Enabled = False
        My.Forms.MainForm2.MoreActionsDeleteSheetMenuItem.Enabled = False
        My.Forms.MainForm2.MoreActionsRenameSheetMenuItem.Enabled = False
        My.Forms.MainForm2.SheetRightClickRenameMenuItem.Enabled = False
        My.Forms.MainForm2.ChangeLogSheetSendMailMenuItem.Enabled = False
        My.Forms.MainForm2.FilterCriteriaMenuItem.Enabled = False

        My.Forms.MainForm2.ToolStripLabelNumRows.Text = ""

    End Sub

    Private Sub SiteForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The closing window disables the shared grid controls before its state goes away.
        GridDisplayFunctions2.SetControlsEnabled(False)
        ' Because the backing fields are Shared, clearing them here also clears them for any other
        ' open report window.
        Me.SharedFilterValue = Nothing
        Me.IncrementState = Nothing

    End Sub

    Private Sub SiteForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Runs at Load so the date-range label and panel width are set before Shown starts the
        ' data load.
        ResetDisplayOptions()

    End Sub

    ''' <summary>Posts SiteForm_Shown, as Windows raises Shown only after Show has returned.</summary>
    Private Sub SiteForm_ShownPosted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        BeginInvoke(New EventHandler(AddressOf SiteForm_Shown), sender, e)
    End Sub

    Private Sub SiteForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Loading happens here rather than in Load, so the window is already on screen while
        ' LoadReport runs.
        LoadReport()

        ' Only the four non-monthly usage reports built from IIS logs get the available-data label
        ' refreshed here. LoadReportData already set it for the wider set of names, and this pass
        ' recomputes it after loading.
        If (Pelvera.PELMEDOR.Common.GReportName = "Site Usage Summary" Or _
        Pelvera.PELMEDOR.Common.GReportName = "Page Hits" Or _
        Pelvera.PELMEDOR.Common.GReportName = "Site Visitors" Or _
        Pelvera.PELMEDOR.Common.GReportName = "Site Hits Summary") And _
        Pelvera.PELMEDOR.Common.IISLogBasedUsageReport = True Then
            ' The lower bound starts at the web's creation date and drops to any earlier entry in
            ' ListFromDate, so the label shows the earliest date known from either source.
            Dim webCreatedDate As Date
            webCreatedDate = Pelvera.PELMEDOR.CommonFunctions.GetWebCreatedDate(Pelvera.PELMEDOR.Common.GReportURL)

            ' Starts as Nothing, which for a Date is Date.MinValue. If ListToDate is empty it
            ' stays that way and the test below hides the panel, unlike LoadReportData, which
            ' defaults to Now.
            Dim dtmMaxDate As Date = Nothing
            For Each objDate As Date In Pelvera.PELMEDOR.Common.ListFromDate
                If objDate < webCreatedDate Then
                    webCreatedDate = objDate
                End If
            Next

            If Pelvera.PELMEDOR.Common.ListToDate.Count > 0 Then
                dtmMaxDate = Pelvera.PELMEDOR.Common.ListToDate(0)
                For Each objDate As Date In Pelvera.PELMEDOR.Common.ListToDate
                    If objDate > dtmMaxDate Then
                        dtmMaxDate = objDate
                    End If
                Next
            End If


            ' In VB, comparing a Date with Nothing compares it with Date.MinValue. Either bound
            ' left at its default therefore hides the panel instead of showing an empty range.
            If (webCreatedDate = Nothing Or dtmMaxDate = Nothing) Then
                Me.AvailableSincePanel.Visible = False
            Else
                Me.AvailableSinceLabel.Visible = True
                Me.AvailableSinceLabel.Text = " " & webCreatedDate.ToString & " - " & dtmMaxDate.ToString & " "
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the query for the current report. It first computes the date window. If FilterTable
    ''' holds a saved filter for this category and name, the query comes from MakeFilterQuery.
    ''' Otherwise it is a plain SELECT over _tableName. For the three monthly usage reports the
    ''' result is then replaced outright unless a custom view is active. With On Error GoTo plus
    ''' Resume Next, a failing statement is logged and execution continues with the statement after
    ''' it, so Query can keep its previous value.
    ''' </summary>
    Public Function BuildQuery(Optional ByVal isModifyClick As Boolean = True) As String
        On Error GoTo err_Handler
        Dim dtTable As DataTable
        Dim cnn As SqlConnection
        Dim drTable As DataRow
        Dim strFieldsList As String
        Dim strFilter As String
        Dim dtmCurrentdate As Date

        ' Worked example: with ReportDays = 30 on day D, start becomes D minus 30 days at 00:00
        ' and end becomes D at 23:59:59. The window covers 31 calendar days.
        If Pelvera.PELMEDOR.Common.ReportDaysOptionSelected Then

            dtmCurrentdate = DateTime.Now()
            Pelvera.PELMEDOR.Common.ReportEndDate = dtmCurrentdate.Date
            Pelvera.PELMEDOR.Common.ReportStartDate = Pelvera.PELMEDOR.Common.ReportEndDate.AddDays(-Pelvera.PELMEDOR.Common.ReportDays)
            ' Pushing the end to 23:59:59 makes the last day inclusive for the datetime
            ' comparisons, such as the Site Activity WHERE clause.
            Pelvera.PELMEDOR.Common.ReportEndDate = Pelvera.PELMEDOR.Common.ReportEndDate.Add(New TimeSpan(23, 59, 59))

        Else

            ' For a custom range only the end is normalised to end-of-day. The start date keeps
            ' whatever value was stored before.
            Pelvera.PELMEDOR.Common.ReportEndDate = Pelvera.PELMEDOR.Common.ReportEndDate.Date
            Pelvera.PELMEDOR.Common.ReportEndDate = Pelvera.PELMEDOR.Common.ReportEndDate.Add(New TimeSpan(23, 59, 59))

        End If

        cnn = New SqlConnection
        dtTable = Nothing
        strFieldsList = Nothing
        With Pelvera.PELMEDOR.Common.Application
            ' If the connection is Nothing or not open, the whole filter lookup is skipped and
            ' Query keeps its earlier value, apart from the monthly-report override further down.
            cnn = Pelvera.PELMEDOR.Data.OpenConnection(._reportDatabasePath, False, "", "")
        End With

        If Not (cnn Is Nothing) Then
            If cnn.State = ConnectionState.Open Then
                ' Single quotes in the category and report name are doubled so such names stay
                ' inside their SQL string literals.
                Dim strQuery As String = "SELECT * FROM FilterTable WHERE [Report Category]='" & Replace(Settings.ReportCategory(), "'", "''") & "' AND [Report Name]='" & Replace(Settings.ReportName(), "'", "''") & "'"
                dtTable = Pelvera.PELMEDOR.Data.OpenQuery(strQuery, cnn, "", False)
                If Not dtTable Is Nothing Then
                    If dtTable.Rows.Count > 0 Then
                        strFilter = ""
                        ' strFilter is passed ByRef and comes back holding the " (Select ... as
                        ' [Total Hits]) " sum built by MakeSiteGroupByFields or GetSelectedMonths.
                        strFieldsList = MakeSiteGroupByFields(True, strFilter)

                        If isModifyClick Then
                            ' Trace: " (Select [a]+[b] as [Total Hits]) " loses "as [Total Hits]",
                            ' and then "(Select" becomes the UPDATE prefix, giving " Update
                            ' SiteMonthlyHitsTable Set [Total Hits]=( [a]+[b] ) ". Every caller in
                            ' this class uses the default True, so this runs whenever a saved
                            ' filter row exists.
                            strFilter = strFilter.Replace("as [Total Hits]", "")
                            strFilter = strFilter.Replace("(Select", "Update SiteMonthlyHitsTable Set [Total Hits]=(")
                            Pelvera.PELMEDOR.Data.ExecuteQuery(strFilter, cnn, "makequery -STS filter")
                        End If
                        ' The shared column list that MakeFilterQuery and the grid code read. Both
                        ' branches set it, so it always matches the current query's columns.
                        GridDisplayFunctions2._selectedFilterValue = strFieldsList
                        drTable = dtTable.Rows(0)
                        ' An empty saved value or the literal "Today" is replaced by the shared
                        ' _filterValue. The change is made only on the in-memory row that is
                        ' handed to MakeFilterQuery.
                        If drTable("Value").ToString = "" Or drTable("Value").ToString = "Today" Then
                            drTable("Value") = GridDisplayFunctions2._filterValue

                        End If


                        ' Only the first FilterTable row for this report is used to build the
                        ' filtered query.
                        Query = GridDisplayFunctions2.MakeFilterQuery(_tableName, GridDisplayFunctions2._selectedFilterValue, drTable("Field Name").ToString, drTable("Operator").ToString, drTable("Value").ToString, False)
                        drTable = Nothing
                        My.Forms.MainForm2.GetFilterString.Visible = True
                    Else

                        ' With no saved filter, the query is a plain SELECT of the generated
                        ' column list over the report table.
                        strFieldsList = MakeSiteGroupByFields(False)
                        Query = "SELECT " & strFieldsList & "FROM " & _tableName
                        If Settings.ReportName() = "Site Activity" Then
                            ' SQL gives AND precedence over OR, so a row is kept when either its
                            ' first or its last activity date falls inside the start and end
                            ' window.
                            Query = Query & " WHERE [First Activity Date] >= '" & Pelvera.PELMEDOR.Common.ReportStartDate.ToString("s") & _
                                "' AND [First Activity Date] <= '" & Pelvera.PELMEDOR.Common.ReportEndDate.ToString("s") & _
                                "' OR [Last Activity Date] >= '" & Pelvera.PELMEDOR.Common.ReportStartDate.ToString("s") & _
                                "' AND [Last Activity Date] <= '" & Pelvera.PELMEDOR.Common.ReportEndDate.ToString("s") & "'"
                        End If
                        ' For reports other than the enhanced usage ones, the same column list is
                        ' grouped on. With no aggregates this collapses duplicate rows.
                        If Not Pelvera.PELMEDOR.CommonFunctions.IsEnhancedSTSUsageReport("") Then
                            If strFieldsList <> "" Then
                                Query = Query & " GROUP BY " & strFieldsList
                            End If
                        End If
                        GridDisplayFunctions2._selectedFilterValue = strFieldsList
                        My.Forms.MainForm2.GetFilterString.Visible = False
                    End If
                End If
            End If
        End If
        If Not dtTable Is Nothing Then
            dtTable = Nothing
        End If

        If Not cnn Is Nothing Then
            ' The connection is closed on every path that opened one, before the monthly override,
            ' which needs no connection here.
            cnn.Close()
            cnn = Nothing
        End If

        ' Unless a custom view is active, the three monthly usage reports discard everything built
        ' above and take MakeQueryForMonthlyReports' query instead.
        If Not Pelvera.PELMEDOR.Common.GIsCustomView Then


            If Pelvera.PELMEDOR.Common.GReportName = "Page Hits - Monthly Usage" Then
                Query = Pelvera.PELMEDOR.CommonFunctions.MakeQueryForMonthlyReports("PageHitsMonthlyUsage")
            ElseIf Pelvera.PELMEDOR.Common.GReportName = "Site Hits Summary - Monthly Usage" Then
                Query = Pelvera.PELMEDOR.CommonFunctions.MakeQueryForMonthlyReports("SiteHitsSummaryMonthlyUsage")
            ElseIf Pelvera.PELMEDOR.Common.GReportName = "Site Visitors - Monthly Usage" Then
                Query = Pelvera.PELMEDOR.CommonFunctions.MakeQueryForMonthlyReports("SiteVisitorsMonthlyUsage")
            End If


        End If
        Return Query
' Reached only on error, because Return Query comes first. Resume Next goes back to the statement
' after the failing one, so the function carries on and still returns Query.
err_Handler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteForm", "MakeQuery()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Function

    Public Sub LoadReportData()

        Dim objGenInfo As IPermissionReporter = Nothing
        Try
            ' Resetting the all-fields flag and the month range makes
            ' GetDefaultMonthRangeForSTSReports choose the default window again, because it only
            ' fills StartMonth and EndMonth when they are empty.
            Pelvera.PELMEDOR.Common.GIsAllFieldsSelectedInCustomView = False
            ' Unbinding first means a failure later in this method leaves an empty grid rather
            ' than the previous report's rows.
            SiteGrid.DataSource = Nothing
            ReportContext.UsageMonths.StartMonth = ""
            ReportContext.UsageMonths.EndMonth = ""
            With Pelvera.PELMEDOR.Common.Application

                ' The reporter is built from the current Settings plus the shared day count and
                ' CollectDataFor mode, the same arguments GoButton_Click passes.
                objGenInfo = ReportFactory.CreateReportCategory(._reportDatabasePath, _
                    Settings.ReportCategory(), Settings.ReportScope(), _
                            Settings.ReportUrl(), "", Pelvera.PELMEDOR.Common.ReportDays, _
                            Pelvera.PELMEDOR.Common.CollectDataFor, "", "", False, False, "", "", "", Settings.ReportUserName())
            End With
            objGenInfo.SetReportName(ReportNameBox.Text)
            ' Collection is started before the table name is looked up and the query is built and
            ' bound. The grid reads the table only after this call returns.
            objGenInfo.StartDataCollection(Nothing, False)

            _tableName = Pelvera.PELMEDOR.DataTableOperations.GetTableName(Settings.ReportCategory(), Settings.ReportName())
            Query = BuildQuery()
            BindGrid(Query)
            ' Both lines write the same Shared field. The non-empty value is what
            ' MakeSiteGroupByFields tests on later rebuilds.
            _incrementState = "Incremented"
            IncrementState = "Incremented"

            ' Covers the four usage reports and their three monthly variants, but only when they
            ' are IIS-log based. The other branches then handle change-log, plain usage and audit
            ' reports in that order.
            If (Pelvera.PELMEDOR.Common.GReportName = "Site Usage Summary" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Page Hits" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Site Visitors" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Site Hits Summary" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Page Hits - Monthly Usage" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Site Visitors - Monthly Usage" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Site Hits Summary - Monthly Usage") And _
            Pelvera.PELMEDOR.Common.IISLogBasedUsageReport = True Then
                Dim webCreatedDate As Date
                webCreatedDate = Pelvera.PELMEDOR.CommonFunctions.GetWebCreatedDate(Pelvera.PELMEDOR.Common.GReportURL)

                ' Defaults to Now, unlike SiteForm_Shown, so an empty ListToDate gives a range
                ' that ends today instead of hiding the panel.
                Dim dtmMaxDate As Date = DateTime.Now
                For Each objDate As Date In Pelvera.PELMEDOR.Common.ListFromDate
                    If objDate < webCreatedDate Then
                        webCreatedDate = objDate
                    End If
                Next

                If Pelvera.PELMEDOR.Common.ListToDate.Count > 0 Then
                    dtmMaxDate = Pelvera.PELMEDOR.Common.ListToDate(0)
                    For Each objDate As Date In Pelvera.PELMEDOR.Common.ListToDate
                        If objDate > dtmMaxDate Then
                            dtmMaxDate = objDate
                        End If
                    Next
                End If


                If (webCreatedDate = Nothing Or dtmMaxDate = Nothing) Then
                    Me.AvailableSincePanel.Visible = False
                    ' Return inside Try still runs the Finally block, so Me.Refresh happens on
                    ' this early exit too.
                    Return
                Else
                    Me.AvailableSincePanel.Visible = True
                    Me.DateRangePanel.Visible = True
                    Me.AvailableSinceLabel.Visible = True
                    Me.AvailableSinceLabel.Text = " " & webCreatedDate.ToString & " - " & dtmMaxDate.ToString & " "
                End If

            ElseIf Pelvera.PELMEDOR.CommonFunctions.IsChangeLogBasedReport(Settings.ReportName()) Then
                ' Change-log reports show the shared since-date up to the current time.
                ' GoButton_Click later swaps the end for the site's maximum allowed limit.
                Me.AvailableSinceLabel.Text = " " & Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate & " - " & DateTime.Now & " "
            ElseIf (Pelvera.PELMEDOR.Common.GReportName = "Site Usage Summary" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Page Hits" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Site Visitors" Or _
            Pelvera.PELMEDOR.Common.GReportName = "Site Hits Summary") Then
                ' The four usage names reach this branch only when they are not IIS-log based, and
                ' then neither date panel applies.
                Me.AvailableSincePanel.Visible = False
                Me.DateRangePanel.Visible = False
                Return


            ElseIf Pelvera.PELMEDOR.Common.GReportName.Contains("Audit") Then
                Me.AvailableSincePanel.Visible = True
                Me.AvailableSinceLabel.Visible = True
                If Pelvera.PELMEDOR.Common.auditDataAvailableSince <> Nothing Then
                    Me.AvailableSinceLabel.Text = " " & Pelvera.PELMEDOR.Common.auditDataAvailableSince.ToString & " - " & DateTime.Now.ToString & " "
                Else
                    Me.AvailableSinceLabel.Text = "Nil"
                End If

            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so callers such as LoadReport carry on with
            ' whatever the grid holds.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteForm", "GetSiteReportData()", ex.Message)
        Finally
            objGenInfo = Nothing
            Me.Refresh()
        End Try
    End Sub

    Public Sub BindGrid(ByVal strQuery As String, Optional ByVal isRefreshCachedTable As Boolean = False)
        ' All filling, caching and "No records found" handling is done by FillGridUsingLoop.
        ' isRefreshCachedTable is passed through unchanged.
        GridDisplayFunctions2.FillGridUsingLoop(SiteGrid, strQuery, False, 0, 0, "", isRefreshCachedTable)
        If SiteGrid.RowCount = 1 Then

            If SiteGrid.Item(0, 0).Value = "No records found" Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the comma-separated SELECT column list. For monthly totals it also returns the Total
    ''' Hits sum through the ByRef strTotalHits. On any error it logs and reaches End Function
    ''' without Resume, so the result is Nothing rather than a partial list.
    ''' </summary>
    Private Function MakeSiteGroupByFields(Optional ByVal isModifyClick As Boolean = False, Optional ByRef strTotalHits As String = "") As String
        On Error GoTo err_Handler
        Dim strGroupByFlds As String = ""
        Dim strFlds(0) As String
        Dim intIndex As Integer
        Dim strCalculateTotalHitsFlds As String = ""
        Dim isTotalHitsMonthlyReports As Boolean = False
        strFlds = Nothing
        Dim strFieldName As String = ""
        Dim isEnhancedUsageReport As Boolean = False
        Dim strFields As String = ""
        ' The enhanced monthly usage reports take their columns from GetReportFields(True). Every
        ' other report uses the pipe-separated list from GetReportFields(False).
        isEnhancedUsageReport = Pelvera.PELMEDOR.CommonFunctions.IsEnhancedSTSUsageReport(Settings.ReportName())
        If isEnhancedUsageReport Then
            strFields = GridDisplayFunctions2.GetReportFields(True)
            ' No stored field list means the default month columns are used. All months are taken
            ' when the custom view selected all fields. Otherwise the first twelve are taken,
            ' capped by the list size: with 20 months Last is 11, and with 5 months Last is 4.
            If String.IsNullOrEmpty(strFields) Then
                If (Pelvera.PELMEDOR.Common.GIsAllFieldsSelectedInCustomView) Then
                    strFields = GetDefaultMonthRangeForSTSReports(First:=0, Last:=ReportContext.UsageMonths.MonthList.Count - 1, strCalculateTotalHitsFlds:=strTotalHits, isModifyClick:=isModifyClick)
                Else
                    strFields = GetDefaultMonthRangeForSTSReports(First:=0, Last:=If(ReportContext.UsageMonths.MonthList Is Nothing, 11, Math.Min(11, ReportContext.UsageMonths.MonthList.Count - 1)), strCalculateTotalHitsFlds:=strTotalHits, isModifyClick:=isModifyClick)
                End If
            End If
            ' A pipe-separated list, or any list while a custom view is active, is split into
            ' fields. Month columns are summed into Total Hits only if the list names Total Hits
            ' and contains a dash.
            If strFields.Contains("|") Or Pelvera.PELMEDOR.Common.GIsCustomView = True Then
                strFlds = Split(strFields, "|")
                If strFields.Contains("Total Hits") AndAlso strFields.Contains("-") Then
                    isTotalHitsMonthlyReports = True
                Else
                    isTotalHitsMonthlyReports = False
                End If

            Else
                ' The comma-joined list from GetDefaultMonthRangeForSTSReports is already
                ' SELECT-ready and is returned as it is.
                strGroupByFlds = strFields

            End If

        Else
            strFields = GridDisplayFunctions2.GetReportFields(False)
            If strFields <> "" Then
                strFlds = Split(strFields, "|")


                'Ignore user defined group by fields from displaying them while adding fields to query.
                Select Case Settings.ReportName()
                    Case "Site Security", "Site Permission Levels", "Content Alerts", "Site Features", _
                    "Site Users", "Site Permissions", "Web Pages", "Site Visitors", "List Templates", _
                    "Site Templates", "Site Summary", "Site Group Settings", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Site Activity", _
                    "Invited Users - Feature Status", "Site Content Types", "Site Columns", _
                    "Audit Permission Level Changes", "Audit Permission Changes", "Recycle Bin Summary", _
                    "Audit Settings Changes", "Audit Log Trimming", "Site Workflows", "Audit Group Created", "Audit Group Deleted", _
                    "Audit Group Member Changes", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted", _
                    "Audit Permission Level Modified", "Audit Permissions Changed", "Effective Permissions of sites"
                        ' For these reports the chosen group-by column goes first. The loop below
                        ' skips it, so it is not listed twice.
                        strGroupByFlds = "[" & GroupByCombo.Text & "], "
                    Case Else
                        strGroupByFlds = ""
                End Select
            End If
        End If

        If Not strFlds Is Nothing Then
            For intIndex = 0 To UBound(strFlds)

                strFieldName = ""
                strFieldName = strFlds(intIndex).ToString


                If Not Pelvera.PELMEDOR.Common.GReportName = "Site Usage Summary" Then 'Ignore STS12 for adding into query and for displaying in pivot.
                    ' Example: with GroupByCombo.Text "B" and fields "A|B|C", the result is "[B],
                    ' [A], [C]" for listed reports and "[A], [C]" for unlisted ones.
                    If Not strFieldName = GroupByCombo.Text Then

                        ' Month columns are recognised by a dash in their name. Each is appended
                        ' with a trailing plus, for example "[P-1]+[P-2]+".
                        If isTotalHitsMonthlyReports = True AndAlso strFieldName.Contains("-") Then
                            strTotalHits = strTotalHits & "[" & strFieldName & "]+"
                        End If

                        strGroupByFlds = strGroupByFlds & "[" & strFieldName & "], "
                    End If
                Else
                    'if Hits related report is selected then include the Total column by default.
                    If _incrementState = "" Then
                        If isTotalHitsMonthlyReports = True AndAlso strFieldName.Contains("-") Then
                            strTotalHits = strTotalHits & "[" & strFieldName & "]+"
                        End If
                        strGroupByFlds = strGroupByFlds & "[" & strFieldName & "], "
                    Else
                        If isTotalHitsMonthlyReports = True AndAlso strFieldName.Contains("-") Then
                            strTotalHits = strTotalHits & "[" & strFieldName & "]+"
                        End If
                        strGroupByFlds = strGroupByFlds & "[" & strFieldName & "], "
                    End If
                End If
            Next intIndex
            ' The trailing plus is removed and the sum wrapped, so "[P-1]+[P-2]+" becomes "
            ' (Select [P-1]+[P-2] as [Total Hits]) ". That expression is then assigned to the
            ' [Total Hits] column in the list.
            If isTotalHitsMonthlyReports = True Then
                If strTotalHits.EndsWith("+") Then
                    strTotalHits = strTotalHits.Remove(strTotalHits.Length - 1)
                End If
                strTotalHits = " (Select " & strTotalHits & " as [Total Hits]) "
                strGroupByFlds = strGroupByFlds.Replace("[Total Hits]", "[Total Hits]=" & strTotalHits)
            End If

            ' Removes the ", " left after the last field. An empty list stays empty.
            If strGroupByFlds.EndsWith(", ") Then
                strGroupByFlds = Mid(strGroupByFlds, 1, Len(strGroupByFlds) - 2)
            End If
        End If

        Return strGroupByFlds
err_Handler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteForm", "MakeSiteGroupByFields()", Err.Number & vbTab & Err.Description)
    End Function


    Private Sub GroupByCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupByCombo.SelectedIndexChanged
        On Error GoTo err_Handler

        Dim strQuery As String = Nothing

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        ' Tag holds the grouping last applied, so re-selecting the same item does not rebuild or
        ' rebind the grid.
        If GroupByCombo.Tag <> GroupByCombo.Text Then
            GroupByCombo.Tag = GroupByCombo.Text

            strQuery = BuildQuery()
            BindGrid(strQuery)

        End If
        If String.Equals(ReportNameBox.Text, "Recycle Bin Summary") Then
            ' VB's = treats Nothing and "" as equal, so the columns are hidden whether the shared
            ' filter value was cleared to Nothing or to an empty string.
            If (_sharedFilterValue = "") Then
                ' Each column is checked before hiding because the bound column set depends on the
                ' fields chosen for the report.
                If SiteGrid.Columns("ID") IsNot Nothing Then
                    SiteGrid.Columns("ID").Visible = False
                End If

                If SiteGrid.Columns("Deleted By ID") IsNot Nothing Then
                    SiteGrid.Columns("Deleted By ID").Visible = False
                End If

                If SiteGrid.Columns("Deleted By Email") IsNot Nothing Then
                    SiteGrid.Columns("Deleted By Email").Visible = False
                End If
                If SiteGrid.Columns("Created By ID") IsNot Nothing Then
                    SiteGrid.Columns("Created By ID").Visible = False

                End If

                If SiteGrid.Columns("Created By Email") IsNot Nothing Then
                    SiteGrid.Columns("Created By Email").Visible = False
                End If
                SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                If SiteGrid.Rows.Count = 1 Then
                    If SiteGrid.Rows(0).Cells(0).Value = "No records found" Then
                        SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                    End If
                End If
            End If

        End If
        ' Resume Next in the handler lets execution reach this line after an error, so the wait
        ' cursor is always restored.
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Exit Sub
err_Handler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteForm", "CmbGrpBy_SelectedIndexChanged()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Fills the group-by choices for the current report from GetReportGroupByFields. At least one
    ''' field must come back, because Items(0) is read afterwards.
    ''' </summary>
    Private Sub FillGroupByCombo()

        GroupByCombo.Items.Clear()

        Dim strGrpBy As String = ""
        Dim strFields() As String = Nothing
        Dim intIndex As Integer = Nothing
        Dim strGrpField As String = ""
        strGrpBy = Pelvera.PELMEDOR.CommonFunctions.GetReportGroupByFields(Settings.ReportName(), False)
        If strGrpBy <> "" Then
            strFields = Split(strGrpBy, "|")
            If Not strFields Is Nothing Then
                For intIndex = 0 To UBound(strFields)
                    GroupByCombo.Items.Add(strFields(intIndex).ToString)
                Next intIndex

            End If


        End If
        ' Setting Tag to the first item before selecting it means the SelectedIndexChanged it
        ' raises sees Tag equal to Text and skips the query. LoadReportData does the loading
        ' instead.
        GroupByCombo.Tag = GroupByCombo.Items(0).ToString
        GroupByCombo.SelectedIndex = 0
    End Sub

    Private Sub ModifyButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ModifyButton.Click
        Using objReport As New ReportWizardForm
            ' The wizard works on a clone, so cancelling leaves this form's Settings untouched.
            objReport.LoadSettings(Settings.Clone())

            Dim currentReportName As String = Settings.ReportName()

            Dim formResult = objReport.ShowDialog
            If formResult = Windows.Forms.DialogResult.OK Then
                Settings = objReport.GetSettings()

                ' With the same report name the window reloads itself. A different name is handed
                ' to the main form's SurroundCellsWithBorders with the new settings.
                If String.Equals(currentReportName, Settings.ReportName()) Then
                    ResetDisplayOptions()
                    LoadReport()
                Else
                    My.Forms.MainForm2.SurroundCellsWithBorders(Me, Settings)
                End If

            End If
            ' The available-data label is recomputed whether or not the wizard returned OK, and
            ' only for the IIS-log based usage reports.
            If (Pelvera.PELMEDOR.Common.GReportName = "Site Usage Summary" Or _
                Pelvera.PELMEDOR.Common.GReportName = "Page Hits" Or _
                Pelvera.PELMEDOR.Common.GReportName = "Site Visitors" Or _
                Pelvera.PELMEDOR.Common.GReportName = "Site Hits Summary" Or _
                 Pelvera.PELMEDOR.Common.GReportName = "Page Hits - Monthly Usage" Or _
                Pelvera.PELMEDOR.Common.GReportName = "Site Hits Summary - Monthly Usage" Or _
                Pelvera.PELMEDOR.Common.GReportName = "Site Visitors - Monthly Usage") And _
                   Pelvera.PELMEDOR.Common.IISLogBasedUsageReport = True Then
                Dim webCreatedDate As Date
                webCreatedDate = Pelvera.PELMEDOR.CommonFunctions.GetWebCreatedDate(Pelvera.PELMEDOR.Common.GReportURL)

                ' An empty ListToDate leaves the label as it was. Otherwise the range runs from
                ' the earliest of the created date and ListFromDate to the latest ListToDate.
                If Pelvera.PELMEDOR.Common.ListToDate.Count > 0 Then
                    Dim dtmMaxDate As Date = Pelvera.PELMEDOR.Common.ListToDate(0)
                    For Each objDate As Date In Pelvera.PELMEDOR.Common.ListFromDate
                        If objDate < webCreatedDate Then
                            webCreatedDate = objDate
                        End If
                    Next
                    For Each objDate As Date In Pelvera.PELMEDOR.Common.ListToDate
                        If objDate > dtmMaxDate Then
                            dtmMaxDate = objDate
                        End If
                    Next


                    If (webCreatedDate = Nothing Or dtmMaxDate = Nothing) Then
                        Me.AvailableSincePanel.Visible = False

                    Else
                        Me.AvailableSinceLabel.Visible = True

                        Me.AvailableSinceLabel.Text = " " & webCreatedDate.ToString & " - " & dtmMaxDate.ToString & " "


                    End If
                End If
            End If
        End Using
    End Sub

    Private Sub GoButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GoButton.Click
        SiteGrid.DataSource = Nothing
        If Pelvera.PELMEDOR.CommonFunctions.IsEnhancedSTSUsageReport(Settings.ReportName()) Then

            Try
                ' Without an explicit month range, an enhanced usage report needs a non-empty
                ' month list. The message lists the account's required rights and the click ends
                ' without collecting.
                If _isMonthRangeSelected = False Then
                    If ReportContext.UsageMonths.MonthList Is Nothing OrElse ReportContext.UsageMonths.MonthList.Count <= 0 Then

                        MsgBox("Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' " & "has the following rights at web application level: " & vbNewLine & "- Browse Directories" & vbNewLine & "- View Pages" & vbNewLine & "- Manage Web Site" & vbNewLine & "- View Usage Data", vbExclamation + vbOKOnly, Pelvera.PELMEDOR.Common.Product._shortName)
                        Exit Sub
                    End If
                End If
            Catch ex As Exception

            End Try
        End If

        Dim objGeneral As IPermissionReporter
        ' Built the same way as in LoadReportData, so a Go click re-runs collection with the
        ' current Settings before rebinding.
        objGeneral = ReportFactory.CreateReportCategory(Pelvera.PELMEDOR.Common.Application._reportDatabasePath, _
                Settings.ReportCategory(), Settings.ReportScope(), _
                                    Settings.ReportUrl(), "", Pelvera.PELMEDOR.Common.ReportDays, _
                                    Pelvera.PELMEDOR.Common.CollectDataFor, "", "", False, False, "", "", "", Settings.ReportUserName())

        With objGeneral
            .SetReportName(ReportNameBox.Text)
            .StartDataCollection(Nothing, False)

            _tableName = Pelvera.PELMEDOR.DataTableOperations.GetTableName(Settings.ReportCategory(), Settings.ReportName())


            ' A chosen month range takes priority over the normal query. The report's
            ' ReportCustomizeTable rows are deleted and GIsCustomView is cleared, so the custom
            ' view no longer applies to this report.
            If Pelvera.PELMEDOR.CommonFunctions.IsEnhancedSTSUsageReport("") Then
                If _isMonthRangeSelected Then
                    Dim cnn As SqlConnection = Nothing
                    Try

                        cnn = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.Application._reportDatabasePath, False, "", "")

                        If ((Not cnn Is Nothing) AndAlso (cnn.State = ConnectionState.Open)) Then
                            Pelvera.PELMEDOR.Data.ExecuteQuery("Delete from ReportCustomizeTable WHERE [Report Name]='" & Replace(Settings.ReportName(), "'", "''") & "'", cnn, "")
                            Pelvera.PELMEDOR.Common.GIsCustomView = False
                        End If
                    Catch ex As Exception

                    Finally
                        If Not cnn Is Nothing Then
                            cnn.Close()
                            cnn = Nothing
                        End If
                    End Try
                    ' Uses the query that MakeMonthRangeQuery built when the range was picked, not
                    ' one rebuilt here.
                    Query = _monthRangeQuery
                Else
                    Query = BuildQuery()
                End If
            Else
                Query = BuildQuery()
            End If
            BindGrid(Query)
            If Pelvera.PELMEDOR.CommonFunctions.IsChangeLogBasedReport(Settings.ReportName()) Then
                ' For change-log reports the range ends at the site's maximum allowed limit rather
                ' than the current time shown by LoadReportData.
                Me.AvailableSinceLabel.Text = " " & Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate & " - " & Pelvera.PELMEDOR.Common.changelogmaximumallowedlimitforsite & " "
            End If
            objGeneral = Nothing
            Me.Refresh()
        End With
    End Sub
    Private Sub SiteGrid_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles SiteGrid.CellPainting
        ' Runs for every painted cell and calls PaintMergedCells once per column, so the work
        ' grows with the column count times the visible cells.
        If Not Pelvera.PELMEDOR.CommonFunctions.IsEnhancedSTSUsageReport("") Then
            For intIndex As Integer = 0 To SiteGrid.Columns.Count - 1
                GridDisplayFunctions2.PaintMergedCells(sender, intIndex, e)
            Next
        End If
    End Sub

    Private Sub GetSTSReportMonthRange()
        ' The dialog opens on the previous pair. The fields are blanked right after, so cancelling
        ' leaves both months empty.
        Dim monthDialog As New MonthSelectionDialog(_startMonth, _endMonth)

        Try
            _startMonth = ""
            _endMonth = ""
            If monthDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

                _startMonth = monthDialog.StartMonthComboBox.Text
                _endMonth = monthDialog.EndMonthComboBox.Text

                If String.IsNullOrEmpty(_startMonth) Then
                    ' Empty picks default to MonthList(0) and MonthList(11). The end default needs
                    ' at least twelve months in the list.
                    _startMonth = ReportContext.UsageMonths.MonthList(0)
                End If
                If String.IsNullOrEmpty(_endMonth) Then
                    _endMonth = ReportContext.UsageMonths.MonthList(11)
                End If
                DateRangePanel.Width = 324
                LastLabel.Text = " Between " & _endMonth & " and " & _startMonth

                ' Start and end must be stored before MakeMonthRangeQuery, which looks both up in
                ' MonthList. The flag is set last, so a failure in between leaves GoButton on
                ' BuildQuery.
                ReportContext.UsageMonths.StartMonth = _startMonth
                ReportContext.UsageMonths.EndMonth = _endMonth
                MakeMonthRangeQuery()
                _isMonthRangeSelected = True

            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteForm", "GetSTSReportMonthRange()", ex.Message)
        Finally
            monthDialog.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Returns the SELECT column list for a monthly usage report covering MonthList indexes First
    ''' to Last. The Total Hits sum comes back through strCalculateTotalHitsFlds. When MonthList is
    ''' Nothing it returns "".
    ''' </summary>
    Private Function GetDefaultMonthRangeForSTSReports(ByVal First As Integer, ByVal Last As Integer, Optional ByRef strCalculateTotalHitsFlds As String = "", Optional ByVal isModifyClick As Boolean = False) As String
        Dim strTotalHitsFields As String = ""
        Dim TotalFields As String = ""
        Try
            If Not ReportContext.UsageMonths.MonthList Is Nothing Then
                If ReportContext.UsageMonths.MonthList.Count > 0 Then
                    TotalFields = GetSelectedMonths(First, Last, strCalculateTotalHitsFlds)
                End If

                DateRangePanel.Width = 320
                DateRangeLabel.Refresh()
                DateRangeLabel.Text = "Date range:"
                LastLabel.Refresh()
                Try
                    ' A range that reaches the last month always resets Start and End to it. A
                    ' shorter range sets them only when they are empty, so a stored pick survives
                    ' rebuilds. Example: 5 months with Last = 4 takes the first path.
                    If Last = ReportContext.UsageMonths.MonthList.Count - 1 Then
                        ReportContext.UsageMonths.StartMonth = ReportContext.UsageMonths.MonthList(First)
                        ReportContext.UsageMonths.EndMonth = ReportContext.UsageMonths.MonthList(Last)
                        DisplayStartAndEndMonthsForSTSReports()


                    Else
                        If (String.IsNullOrEmpty(ReportContext.UsageMonths.StartMonth) Or String.IsNullOrEmpty(ReportContext.UsageMonths.EndMonth)) Then
                            ReportContext.UsageMonths.StartMonth = ReportContext.UsageMonths.MonthList(First)
                            ReportContext.UsageMonths.EndMonth = ReportContext.UsageMonths.MonthList(Last)
                            DisplayStartAndEndMonthsForSTSReports()
                        Else
                            DisplayStartAndEndMonthsForSTSReports()
                        End If
                    End If
                Catch ex As Exception

                End Try

                If Settings.ReportName() = "Site Hits Summary - Monthly Usage" Then
                    ' Site Hits Summary has no user or page column. The other two reports add
                    ' [Page URL] or [User] and [Last Accessed Date] before Total Hits and the
                    ' month columns.
                    strTotalHitsFields = " [Web URL],[Web Title],[Total Hits]=" & strCalculateTotalHitsFlds & ", " & TotalFields

                Else
                    Dim strUserField As String = "[Page URL]"
                    If Settings.ReportName() = "Page Hits - Monthly Usage" Then

                        strUserField = "[Page URL]"
                    ElseIf Settings.ReportName() = "Site Visitors - Monthly Usage" Then
                        strUserField = "[User]"

                    End If

                    strTotalHitsFields = " [Web URL],[Web Title]," & strUserField & ",[Last Accessed Date],[Total Hits]=" & strCalculateTotalHitsFlds & ", " & TotalFields
                End If

            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteForm", "GetDefaultMonthRangeForSTSReports()", ex.Message)
        End Try
        Return strTotalHitsFields
    End Function

    Private Sub MakeMonthRangeQuery()

        Dim startMonth As Integer = 0
        Dim endMonth As Integer = 0
        Dim strSelectedItems As String = ""
        Dim TotalFields As String = ""
        Dim strFields As String
        Dim intIndex As Integer
        Dim intMonth As Integer

        Try
            strSelectedItems = ""
            _monthRangeQuery = ""
            ' Example: if StartMonth is at index 2 and EndMonth at index 5, the swap gives 5 and
            ' 2. The loop covers indexes 2 to 5, and TotalFields becomes " (Select
            ' [m2]+[m3]+[m4]+[m5] as [Total Hits]) ".
            startMonth = ReportContext.UsageMonths.MonthList.IndexOf(ReportContext.UsageMonths.StartMonth)

            endMonth = ReportContext.UsageMonths.MonthList.IndexOf(ReportContext.UsageMonths.EndMonth)
            ' After the swap startMonth is never below endMonth, so the loop always runs from the
            ' lower index to the higher one whichever order the dialog returned.
            If endMonth > startMonth Then
                intMonth = startMonth
                startMonth = endMonth
                endMonth = intMonth
            End If
            If startMonth = endMonth Or startMonth > endMonth Then
                For intIndex = endMonth To startMonth
                    strFields = ""
                    strFields = "[" & ReportContext.UsageMonths.MonthList.Item(intIndex) & "]"
                    TotalFields = TotalFields & strFields & "+"
                    strSelectedItems = strSelectedItems & "[" & ReportContext.UsageMonths.MonthList.Item(intIndex) & "],"
                Next
            End If

            If TotalFields.EndsWith("+") Then
                TotalFields = TotalFields.Remove(TotalFields.Length - 1)
            End If
            ' The sum is wrapped as a subselect aliased [Total Hits], the same shape
            ' GetSelectedMonths produces.
            TotalFields = " (Select " & TotalFields & " as [Total Hits]) "
            If TotalFields.EndsWith("+") Then
                TotalFields = TotalFields.Remove(TotalFields.Length - 1)
            End If
            If strSelectedItems.EndsWith(",") Then
                strSelectedItems = strSelectedItems.Remove(strSelectedItems.Length - 1)
            End If

            ' Column order matches GetDefaultMonthRangeForSTSReports, so a month-range query and a
            ' default query bind to the same grid layout.
            If Settings.ReportName() = "Site Hits Summary - Monthly Usage" Then
                _monthRangeQuery = " SELECT [Web URL],[Web Title],[Total Hits]=" & TotalFields & " , " & strSelectedItems & " FROM " & _tableName
            Else
                Dim strUserField As String = "[Page URL]"
                If Settings.ReportName() = "Page Hits - Monthly Usage" Then

                    strUserField = "[Page URL]"
                ElseIf Settings.ReportName() = "Site Visitors - Monthly Usage" Then
                    strUserField = "[User]"

                End If

                _monthRangeQuery = " SELECT [Web URL],[Web Title]," & strUserField & ",[Last Accessed Date],[Total Hits]=" & TotalFields & " , " & strSelectedItems & " FROM " & _tableName
            End If


        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteForm", "GetSelectedMonths()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks indexes First to Last inclusive. Each month goes into the comma list and into the
    ''' plus-joined sum, which is appended to whatever the ByRef argument already holds. Example:
    ''' three months give "[a],[b],[c]" and " (Select [a]+[b]+[c] as [Total Hits]) ".
    ''' </summary>
    Private Function GetSelectedMonths(ByVal First As Integer, ByVal Last As Integer, ByRef strCalculateTotalHitsFlds As String) As String
        Dim strMonthFields As String = ""
        Try
            If Not ReportContext.UsageMonths.MonthList Is Nothing AndAlso ReportContext.UsageMonths.MonthList.Count > 0 Then
                For intIndex As Integer = First To Last
                    Dim strFields As String = ""
                    strFields = "[" & ReportContext.UsageMonths.MonthList.Item(intIndex) & "]"
                    strCalculateTotalHitsFlds = strCalculateTotalHitsFlds & strFields & "+"
                    strMonthFields = strMonthFields & strFields & ","
                Next

                If strCalculateTotalHitsFlds.EndsWith("+") Then
                    strCalculateTotalHitsFlds = strCalculateTotalHitsFlds.Remove(strCalculateTotalHitsFlds.Length - 1)
                End If

                strCalculateTotalHitsFlds = " (Select " & strCalculateTotalHitsFlds & " as [Total Hits]) "

                If strMonthFields.EndsWith(",") Then
                    strMonthFields = strMonthFields.Remove(strMonthFields.Length - 1)
                End If

            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteForm", "GetSelectedMonths()", ex.Message)
        End Try
        Return strMonthFields
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Displays the User Selected Start And End Months for STS11, STS13,STS14,STS15 STS16 Reports
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Private Sub DisplayStartAndEndMonthsForSTSReports()
        Try

            Dim startMonthName As String = ""
            Dim endMonthName As String = ""

            Dim startMonthNumber As Integer
            Dim endMonthNumber As Integer

            ' Month strings are read as a three-letter abbreviation followed by the year from the
            ' fifth character, for example "Mar YYYY". Other shapes throw here and are only
            ' logged.
            Dim startYear As Integer = CInt(ReportContext.UsageMonths.StartMonth.Substring(4))
            Dim endYear As Integer = CInt(ReportContext.UsageMonths.EndMonth.Substring(4))
            ' Across all three cases the later of the two months is named first: a later year
            ' wins, and within one year the higher month number wins.
            If startYear > endYear Then
                LastLabel.Text = " Between " & ReportContext.UsageMonths.StartMonth & " and " & ReportContext.UsageMonths.EndMonth

            ElseIf startYear = endYear Then
                startMonthName = ReportContext.UsageMonths.StartMonth.Substring(0, 3)
                endMonthName = ReportContext.UsageMonths.EndMonth.Substring(0, 3)
                startMonthNumber = GetMonthNumber(startMonthName)
                endMonthNumber = GetMonthNumber(endMonthName)
                If (startMonthNumber > endMonthNumber) Then
                    LastLabel.Text = " Between " & ReportContext.UsageMonths.StartMonth & " and " & ReportContext.UsageMonths.EndMonth
                Else
                    LastLabel.Text = " Between " & ReportContext.UsageMonths.EndMonth & " and " & ReportContext.UsageMonths.StartMonth
                End If
            Else
                LastLabel.Text = " Between " & ReportContext.UsageMonths.EndMonth & " and " & ReportContext.UsageMonths.StartMonth
            End If

        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "DisplayStartAndEndMonthsForSTSReports()", ex.Message)
        End Try
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Returns the Month Number
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Private Function GetMonthNumber(ByVal monthname As String) As Integer

        Dim LintMonth As Integer = 0


        Try
            ' Matches exact three-letter English abbreviations. Any other text leaves the result
            ' at 0, which the caller compares as earlier than every month.
            Select Case monthname


                Case "Jan"
                    LintMonth = 1


                Case "Feb"
                    LintMonth = 2

                Case "Mar"
                    LintMonth = 3
                Case "Apr"
                    LintMonth = 4
                Case "May"
                    LintMonth = 5
                Case "Jun"
                    LintMonth = 6
                Case "Jul"
                    LintMonth = 7
                Case "Aug"
                    LintMonth = 8
                Case "Sep"
                    LintMonth = 9
                Case "Oct"
                    LintMonth = 10
                Case "Nov"
                    LintMonth = 11
                Case "Dec"
                    LintMonth = 12


            End Select

        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetMonthName()", ex.Message)
        End Try
        Return LintMonth

    End Function


    Private Sub ReportNameBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ReportNameBox.TextChanged
        ' LoadReport sets ReportNameBox.Text, so loading a report with a different name clears
        ' both shared values to Nothing.
        SharedFilterValue = Nothing
        IncrementState = Nothing

    End Sub
    Private Sub ResetDisplayOptions()
        Pelvera.PELMEDOR.Common.GUserPermissionError = False
        Me.WindowState = FormWindowState.Maximized
        My.Forms.MainForm2.ToolStripLabelNumRows.Text = ""
        ' The properties and the fields share the same Shared storage, so both pairs of lines
        ' clear the same two values.
        SharedFilterValue = ""
        IncrementState = ""
        _sharedFilterValue = ""
        _incrementState = ""

        ' The label reflects the shared CollectDataFor mode. The custom range gets a wider panel
        ' for its two dates, and an unrecognised mode is shown as its raw text.
        If Pelvera.PELMEDOR.Common.CollectDataFor = "Last N Days" Then
            LastLabel.Text = "Last " & Pelvera.PELMEDOR.Common.ReportDays & " days"
            DateRangePanel.Width = 212
        ElseIf Pelvera.PELMEDOR.Common.CollectDataFor = "Last N Weeks" Then

            LastLabel.Text = "Last " & Pelvera.PELMEDOR.Common.ReportDays & " Weeks"
            DateRangePanel.Width = 212
        ElseIf Pelvera.PELMEDOR.Common.CollectDataFor = "Last N Months" Then

            LastLabel.Text = "Last " & Pelvera.PELMEDOR.Common.ReportDays & " Months"
            DateRangePanel.Width = 212
        ElseIf Pelvera.PELMEDOR.Common.CollectDataFor = "Custom Date" Then

            LastLabel.Text = " Between " & Pelvera.PELMEDOR.Common.ReportStartDate.Date & " and " & Pelvera.PELMEDOR.Common.ReportEndDate.Date
            DateRangePanel.Width = 350
        Else
            LastLabel.Text = Pelvera.PELMEDOR.Common.CollectDataFor

            DateRangePanel.Width = 212
        End If
    End Sub

    Private Sub LoadReport()
        ' Any failing statement is skipped and loading continues, so the panels and grid are still
        ' set up even if one step throws.
        On Error Resume Next

        SharedFilterValue = ""
        IncrementState = ""
        GridDisplayFunctions2._filterValue = ""
        Pelvera.PELMEDOR.Common.filterString = ""
        Me.Refresh()
        ' Changing this text raises ReportNameBox_TextChanged, which clears the shared filter and
        ' increment state just set above.
        ReportNameBox.Text = Settings.ReportName()

        Me.Text = Settings.ReportName() & " - [" & Settings.ReportUrl() & "]"
        ' Scope codes 1, 2 and 3 map to descriptive text. Any other value leaves the box empty,
        ' and the text is copied to GReportScope.
        If Settings.ReportScope() = 1 Then

            ScopeBox.Text = "All sites in web application"
        ElseIf Settings.ReportScope() = 2 Then
            ScopeBox.Text = "Connected site and its sub-sites"
        ElseIf Settings.ReportScope() = 3 Then
            ScopeBox.Text = "Connected site only"
        Else
            ScopeBox.Text = ""
        End If
        Pelvera.PELMEDOR.Common.GReportScope = ScopeBox.Text
        ' Columns are cleared before panels and data are set up, so no column from the previous
        ' report survives into the new binding.
        SiteGrid.Columns.Clear()
        Select Case ReportNameBox.Text
            Case "Site Workflows", "Site Columns", "Site Content Types", "Site Security", "Site Permission Levels", _
            "Content Alerts", "Site Users", "Site Permissions", _
            "Web Pages", "List Templates", "Site Templates", "Site Summary", "Site Group Settings", "Site Features", _
            "Invited Users - Feature Status", "Effective Permissions", "Recycle Bin Summary", "Effective Permissions of sites"
                ' The combo is filled before LoadReportData, because MakeSiteGroupByFields reads
                ' GroupByCombo.Text while the first query is built.
                FillGroupByCombo()

                GroupByPanel.Visible = True
                DateRangePanel.Visible = False


            Case "Site User Logon", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Permission Level Changes", _
                    "Audit Permission Changes", "Audit Settings Changes", "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", _
                    "Audit Group Member Changes", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted", _
                    "Audit Permission Level Modified", "Audit Permissions Changed"
                FillGroupByCombo()
                GroupByPanel.Visible = True
                DateRangePanel.Visible = True
            Case "Site Activity"
                FillGroupByCombo()

                GroupByPanel.Visible = True
                DateRangePanel.Visible = True
                AvailableSincePanel.Visible = True

            ' Monthly usage reports have no grouping choice but always show the date range and
            ' available-data panels.
            Case "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage"
                GroupByPanel.Visible = False
                DateRangePanel.Visible = True
                AvailableSincePanel.Visible = True

            Case "Site Usage Summary", "Page Hits", "Site Visitors", "Site Hits Summary"

                ' Only Site Visitors among the four usage reports offers grouping. The date panels
                ' appear only for the IIS-log based variants.
                If ReportNameBox.Text = "Site Visitors" Then
                    FillGroupByCombo()
                    GroupByPanel.Visible = True
                End If

                If Pelvera.PELMEDOR.Common.IISLogBasedUsageReport = True Then
                    DateRangePanel.Visible = True

                    AvailableSincePanel.Visible = True
                End If

            Case Else
                GroupByPanel.Visible = False
                DateRangePanel.Visible = False

        End Select

        UrlBox.Text = Settings.ReportUrl()
        Pelvera.PELMEDOR.Common.GReportURL = UrlBox.Text
        ' Lets pending UI messages run so the updated header boxes paint before the long
        ' collection in LoadReportData.
        System.Windows.Forms.Application.DoEvents()
        LoadReportData()



        ' Repeats the column hiding from GroupByCombo_SelectedIndexChanged, because the first bind
        ' does not pass through that handler. It also clears the shared filter value and allows
        ' column resizing.
        If String.Equals(ReportNameBox.Text, "Recycle Bin Summary") Then
            If SiteGrid.Columns("ID") IsNot Nothing Then
                SiteGrid.Columns("ID").Visible = False
            End If

            If SiteGrid.Columns("Deleted By ID") IsNot Nothing Then
                SiteGrid.Columns("Deleted By ID").Visible = False
            End If

            If SiteGrid.Columns("Deleted By Email") IsNot Nothing Then
                SiteGrid.Columns("Deleted By Email").Visible = False
            End If
            If SiteGrid.Columns("Created By ID") IsNot Nothing Then
                SiteGrid.Columns("Created By ID").Visible = False

            End If

            If SiteGrid.Columns("Created By Email") IsNot Nothing Then
                SiteGrid.Columns("Created By Email").Visible = False
            End If
            SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            SiteGrid.AllowUserToResizeColumns = True
            _sharedFilterValue = ""
            If SiteGrid.Rows.Count = 1 Then
                If SiteGrid.Rows(0).Cells(0).Value = "No records found" Then
                    SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                End If
            End If
        End If
        ' Published last, after loading, so other code sees the user name of the report now
        ' displayed.
        Pelvera.PELMEDOR.Common.GReportUserName = Settings.ReportUserName()
    End Sub

End Class
