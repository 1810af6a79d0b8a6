' Shows one list-level report in a grid and keeps three things in step with it: the main window's
' toolbar, the shared Common and GridDisplayFunctions2 values, and ReportContext. Load lays out
' the panels and the period label. The posted Shown handler then sets the caption, panels and
' group-by choices, ending in LoadReportData, which starts data collection, resolves the table,
' calls BuildQuery and FillGrid, and fills the data-available label. BuildQuery uses a FilterTable
' row when one exists; otherwise it builds SQL with date windows and GROUP BY, or month columns
' from UsageMonths. Group-by changes go through ProcessUpdater to GroupBySelectedChanged, which
' rebuilds _groupByQuery.
Option Explicit On

Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.Reporting

Imports Pelvera.Office.Application.UI


Partial Public Class ListReportForm

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Report definition the form displays. Its report name, category, scope, URL, path, view,
    ''' metadata format and user name drive the queries, the panel choices and the caption below.
    ''' </summary>
    Private _definition As New TreeNodeData
    Private _pendingDefinition As ReportWizardForm
#Region "Properties - Public"


    ''' <summary>
    ''' Setting the definition does not reload anything by itself; ModifyButton_Click follows the
    ''' assignment with ListFormShowEvent and SetFormCaptionAndTaskBarInfo to refresh the form.
    ''' </summary>
    Public Property Definition() As TreeNodeData
        Get
            Definition = _definition
        End Get
        Set(ByVal value As TreeNodeData)
            _definition = value
        End Set
    End Property

    Public Property PendingDefinition() As ReportWizardForm
        Get
            PendingDefinition = _pendingDefinition
        End Get
        Set(ByVal value As ReportWizardForm)
            _pendingDefinition = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' End of the period shown in the available-since label for change-log reports, copied from
    ''' Common.ReportEndDate after GoButton_Click has run a query.
    ''' </summary>
    Private _dataAvailableTo As Date
    ''' <summary>
    ''' Database table for the current report. It is looked up from category and name before the
    ''' queries in LoadReportData and GoButton_Click, and the query builders splice it into their
    ''' FROM clauses.
    ''' </summary>
    Private _tableName As String
    ''' <summary>
    ''' SQL last built for the grid. BuildQuery both assigns and returns it; when no branch assigns
    ''' it, for example because no connection opened, the previous text is kept and returned again.
    ''' </summary>
    Public Query As String
    Public Caption As String
    ''' <summary>
    ''' Set to 30 or 90 by SetFormCaptionAndTaskBarInfo, depending on the report family.
    ''' </summary>
    Private _defaultDays As Integer

    ''' <summary>
    ''' Progress updater used for group-by changes. Its ProcessStart event is handled by
    ''' OnProcessStart, which does the regrouping work.
    ''' </summary>
    Public WithEvents ProcessUpdater As New ProcessStatusUpdater(True)

    Private _dataAvailableFrom As Date
    ''' <summary>
    ''' Query used when regrouping or re-sorting the grid. GroupBySelectedChanged and the column
    ''' header click build it, and FillGridUsingLoop receives it.
    ''' </summary>
    Private _groupByQuery As String = ""
    Private _reportDays As Integer = 30
    ''' <summary>
    ''' Becomes True once a month range is accepted in SelectStsMonthRange. From then on,
    ''' GoButton_Click runs _stsQuery instead of calling BuildQuery for reports that
    ''' IsEnhancedSTSUsageReport accepts.
    ''' </summary>
    Private _monthRangeSelected As Boolean = False
    ''' <summary>
    ''' SELECT built by BuildSelectedMonthsQuery from the chosen month columns, with their sum as
    ''' [Total Hits].
    ''' </summary>
    Private _stsQuery As String = ""
    ''' <summary>
    ''' Last months chosen in the month dialog, passed back to it as initial values the next time it
    ''' opens.
    ''' </summary>
    Private _startMonth As String = ""
    Private _endMonth As String = ""

    ''' <summary>
    ''' Decided from the report name by CommonFunctions. It switches the available-since label to
    ''' change-log dates in LoadReportData and GoButton_Click.
    ''' </summary>
    Public ReadOnly Property IsChangeLogReport() As Boolean
        Get
            Return CommonFunctions.IsChangeLogBasedReport(Definition.ReportName())
        End Get
    End Property

    ''' <summary>
    ''' Toolbar actions on the main window work on this grid, so they are switched on while this
    ''' form is active and off again in ListForm_Deactivate. The row count comes from the figure
    ''' GridDisplayFunctions2 kept when it last filled a grid.
    ''' </summary>
    Private Sub ListForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        My.Forms.MainForm2.ExportButton.Enabled = True
        My.Forms.MainForm2.PrintButton.Enabled = True
        My.Forms.MainForm2.PrintPreviewButton.Enabled = True
        My.Forms.MainForm2.CopyButton.Enabled = True
        My.Forms.MainForm2.FindButton.Enabled = True
        My.Forms.MainForm2.SaveButton.Enabled = True
        My.Forms.MainForm2.EmailButton.Enabled = True
        My.Forms.MainForm2.RowCountLabel.Text = "Number of rows: " & GridDisplayFunctions2._displayedRowCount
    End Sub

    Private Sub ListForm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click

    End Sub

    ''' <summary>
    ''' Counterpart of ListForm_Activated. It also clears the row count so the figure does not stay
    ''' on screen after focus moves elsewhere.
    ''' </summary>
    Private Sub ListForm_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        My.Forms.MainForm2.ExportButton.Enabled = False
        My.Forms.MainForm2.PrintButton.Enabled = False
        My.Forms.MainForm2.PrintPreviewButton.Enabled = False
        My.Forms.MainForm2.CopyButton.Enabled = False
        My.Forms.MainForm2.FindButton.Enabled = False
        My.Forms.MainForm2.SaveButton.Enabled = False
        My.Forms.MainForm2.EmailButton.Enabled = False
        My.Forms.MainForm2.RowCountLabel.Text = ""
    End Sub

    Private Sub ListForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        GridDisplayFunctions2.SetControlsEnabled(False)
    End Sub

    ''' <summary>
    ''' Only layout and the period label are set here. The data itself loads later, from
    ''' ListForm_Shown through SetFormCaptionAndTaskBarInfo, once the form is on screen.
    ''' </summary>
    Private Sub ListForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ErrorPanel.Height = 0
        TopPanel.Height = 60
        ListFormShowEvent()
    End Sub

    ''' <summary>Posts ListForm_Shown, as Windows raises Shown only after Show has returned.</summary>
    Private Sub ListForm_ShownPosted(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        BeginInvoke(New EventHandler(AddressOf ListForm_Shown), sender, e)
    End Sub

    ''' <summary>
    ''' SetFormCaptionAndTaskBarInfo loads the whole report, ending in LoadReportData. The date-span
    ''' lines after it therefore read whatever ListFromDate and ListToDate hold once that load has
    ''' finished.
    ''' </summary>
    Private Sub ListForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs)

        SetFormCaptionAndTaskBarInfo()

        ' Same date-span rule as in LoadReportData, but only the label is switched on here. For
        ' IIS-based List Hits the panel itself was made visible by SetFormCaptionAndTaskBarInfo,
        ' and it is hidden when either end of the span is still Date.MinValue.
        If Common.GReportName = "List Hits" And Common.IISLogBasedUsageReport = True Then
            Dim webCreatedDate As Date
            webCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
            Dim lastlistmodifedDate As Date = Date.MinValue
            If Common.ListToDate.Count > 0 Then
                lastlistmodifedDate = Common.ListToDate.Item(0)
                ' Find web created date to collect All Iis log files
                For Each dtItem As Date In Common.ListFromDate
                    If dtItem < webCreatedDate Then webCreatedDate = dtItem
                Next
                ' Find Between which  date changed to collect last iis log files
                For Each dtItem As Date In Common.ListToDate
                    If dtItem > lastlistmodifedDate Then lastlistmodifedDate = dtItem
                Next
            End If

            If webCreatedDate = Date.MinValue Or lastlistmodifedDate = Date.MinValue Then
                AvailableSincePanel.Visible = False
            Else
                AvailableSinceLabel.Visible = True
                AvailableSinceLabel.Text = "" & webCreatedDate.ToString & " - " & lastlistmodifedDate.ToString & ""
            End If


        End If

    End Sub
    ''' <summary>
    ''' Builds the grid SQL for the current definition and also stores it in Query. isSorting goes
    ''' to ConstructSelectQueryWithGroupByFields, where it stops the List Visits query from being
    ''' rebuilt. updateHits decides whether the hits-summing UPDATE runs on the filtered path.
    ''' Errors are logged and execution resumes at the following statement, so one failed step does
    ''' not stop the rest.
    ''' </summary>
    Public Function BuildQuery(Optional ByVal isSorting As Boolean = False, Optional ByVal updateHits As Boolean = True) As String
        On Error GoTo CommonErrHandler
        Dim dsAppFilterInfo As DataTable
        Dim listgroupbyfield As String
        Dim cnADO As SqlConnection = New SqlConnection
        Dim dr As DataRow
        dsAppFilterInfo = Nothing
        listgroupbyfield = Nothing

        Dim groupbyfieldandcount As String = ""
        Dim groupbyfield As String = ""

        ' Every database step below needs this connection open. It is closed and disposed after
        ' them whichever branch ran, including when a step failed and execution resumed.
        cnADO = Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "ListForm-MakeQuery()")

        ' Recorded before querying so that code reading Data.ReportGroupByField later, such as
        ' UpdateVisitCounts, sees the current combo choice.
        Data.ReportGroupByField = GroupByCombo.Text
        If Not cnADO Is Nothing Then
            If cnADO.State = ConnectionState.Open Then

                ' A FilterTable row for this category and name selects the filtered path. Single
                ' quotes in the names are doubled so each name stays inside its SQL string
                ' literal.
                dsAppFilterInfo = Data.OpenQuery("SELECT * FROM FilterTable WHERE [Report Category]='" & Replace(Definition.ReportCategory(), "'", "''") & "' AND [Report Name]='" & Replace(Definition.ReportName(), "'", "''") & "'", cnADO, "ListForm-MakeQuery()", False)
                If Not dsAppFilterInfo Is Nothing Then
                    If dsAppFilterInfo.Rows.Count > 0 Then

                        Dim grpbyfields As String = ""

                        ' The third argument comes back holding the summed [Total Hits]
                        ' expression, when MakeListGroupByFields builds one from month columns.
                        listgroupbyfield = MakeListGroupByFields(, True, grpbyfields)
                        ' With the expression ' (Select [A]+[B] as [Total Hits]) ', the two
                        ' replacements give ' Update SiteMonthlyHitsTable Set [Total Hits]=(
                        ' [A]+[B] ) '. That statement writes the sum of the chosen month columns
                        ' into [Total Hits] before the filter query reads the table.
                        If updateHits Then
                            grpbyfields = grpbyfields.Replace("as [Total Hits]", "")
                            grpbyfields = grpbyfields.Replace("(Select", "Update SiteMonthlyHitsTable Set [Total Hits]=(")
                            Data.ExecuteQuery(grpbyfields, cnADO, "makequery -STS filter")

                        End If
                        GridDisplayFunctions2._selectedFilterValue = listgroupbyfield
                        dr = dsAppFilterInfo.Rows(0)
                        ' An empty or 'Today' value is replaced by
                        ' GridDisplayFunctions2._filterValue only in the in-memory row; this
                        ' method does not write the row back to FilterTable.
                        If dr("Value").ToString = "" Or dr("Value").ToString = "Today" Then
                            dr("Value") = GridDisplayFunctions2._filterValue
                        End If

                        ' On the filtered path the SQL comes entirely from MakeFilterQuery, with
                        ' the group-by column list as the selection, and the main window's filter
                        ' indicator is switched on.
                        Query = GridDisplayFunctions2.MakeFilterQuery(_tableName, GridDisplayFunctions2._selectedFilterValue, dr("Field Name").ToString, dr("Operator").ToString, dr("Value").ToString, False)
                        My.Forms.MainForm2.FilterIndicator.Visible = True
                    Else
                        ' On the unfiltered path [Item URL] is the count field. For List Visits
                        ' this selects the [Item URL] ordering branch in
                        ' ConstructSelectQueryWithGroupByFields.
                        Dim countfield As String
                        countfield = "[Item URL]"
                        listgroupbyfield = MakeListGroupByFields()

                        ConstructSelectQueryWithGroupByFields(isSorting, countfield, listgroupbyfield)
                        GridDisplayFunctions2._selectedFilterValue = listgroupbyfield
                        My.Forms.MainForm2.FilterIndicator.Visible = False
                    End If

                    If Not CommonFunctions.IsEnhancedSTSUsageReport(Definition.ReportName()) Then

                        If Not Definition.ReportName() = "List Visits" Then

                            If groupbyfieldandcount IsNot String.Empty Then
                                If groupbyfieldandcount.Contains("[Total Hits]=") Then
                                    groupbyfield = groupbyfield.Replace(groupbyfieldandcount, "[Total Hits]")
                                Else
                                    groupbyfield = groupbyfield.Replace(groupbyfieldandcount, "")
                                    groupbyfield = groupbyfield.Replace("=", "")
                                End If
                            End If

                            If Definition.ReportName() <> "" Then

                                If Not Query Is Nothing Then

                                    If Query <> "" Then
                                        If Not groupbyfield Is Nothing Then

                                            If groupbyfield <> "" Then
                                                Query = Query & " GROUP BY " & groupbyfield
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        End If

                    End If

                End If
            End If
        End If


        If Not dsAppFilterInfo Is Nothing Then
            dsAppFilterInfo.Dispose()
            dsAppFilterInfo = Nothing

        End If

        If Not cnADO Is Nothing Then
            cnADO.Close()
            cnADO.Dispose()
            cnADO = Nothing
        End If

        ' Outside a custom view, the monthly usage report discards the query built above and uses
        ' the one CommonFunctions builds for it. This runs even when no connection could be
        ' opened.
        If Not Common.GIsCustomView Then
            If Common.GReportName = "List Hits - Monthly Usage" Then
                Query = CommonFunctions.MakeQueryForMonthlyReports("ListHitsMonthlyUsage")
            End If
        End If

        BuildQuery = Query
        Exit Function
' The failure is logged and execution resumes after the failing statement, so callers still
' receive whatever Query holds at the end.
CommonErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "MakeQuery()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Sets the report period in Common and writes a plain SELECT into Query. With
    ''' ReportDaysOptionSelected, ReportDays 7 and today as day D, the start is day D-7 at midnight
    ''' and the end is day D at 23:59:59, eight calendar days in all. Otherwise only the end is
    ''' stretched to the last second of its day, and the start already in Common is kept.
    ''' </summary>
    Private Sub ConstructSelectQueryWithGroupByFields(ByVal isSorting As Boolean, ByVal countfield As String, ByVal groupbyField As String)
        Try

            If Common.ReportDaysOptionSelected Then
                Common.ReportEndDate = Date.Now.Date
                Common.ReportStartDate = Common.ReportEndDate.AddDays(-Common.ReportDays)
                Common.ReportEndDate = Common.ReportEndDate.Add(New TimeSpan(23, 59, 59))
            Else
                Common.ReportEndDate = Common.ReportEndDate.Date
                Common.ReportEndDate = Common.ReportEndDate.Add(New TimeSpan(23, 59, 59))
            End If

            If Definition.ReportName() = "Checked Out Documents (Library only)" Then
                CommonFunctions.FindStartAndEndDate(Common.ReportStartDate, Common.ReportEndDate)
            End If

            ' List Visits is only ordered here, never filtered by date or grouped. Rows are sorted
            ' by web server, then the count field, then the columns that tell visits apart. When
            ' isSorting is True, Query is left exactly as it was.
            If Definition.ReportName() = "List Visits" Then
                If isSorting = False Then
                    If countfield = "[Visited Date]" Or countfield = "[Visited By]" Then
                        'Query for grid grouping
                        Query = "SELECT " & groupbyField & " FROM " & _tableName & " order by [Front-end Web Server], " & countfield & ", [Item URL]"
                    ElseIf countfield = "[Item URL]" Then
                        Query = "SELECT " & groupbyField & " FROM " & _tableName & " order by [Front-end Web Server], " & countfield & " , [Item Visit URL]"
                    ElseIf countfield = "[Item Name]" Then
                        Query = "SELECT " & groupbyField & " FROM " & _tableName & " order by [Front-end Web Server], " & countfield & " , [Item ID],[Item URL],[Item Visit URL]"
                    End If
                End If

            Else

                Query = "SELECT " & groupbyField & " FROM " & _tableName

                If Definition.ReportName() = "List Activity" Then
                    ' The 's' format gives sortable ISO 8601 text (yyyy-MM-ddTHH:mm:ss) for the
                    ' SQL comparison. AND binds tighter than OR, so a row matches when either its
                    ' first or its last activity date falls inside the window.
                    Query = Query + " WHERE [First Activity Date] >= '" + Common.ReportStartDate.ToString("s") + "' AND [First Activity Date] <= '" + Common.ReportEndDate.ToString("s") + "' OR [Last Activity Date] >= '" + Common.ReportStartDate.ToString("s") + "' AND [Last Activity Date] <= '" + Common.ReportEndDate.ToString("s") + "'"
                ElseIf Definition.ReportName() = "Newly Added Items" Then
                    Query = Query + " WHERE [Created Date] >= '" + Common.ReportStartDate.ToString("s") + "' AND [Created Date] <= '" + Common.ReportEndDate.ToString("s") + "'"
                ElseIf Definition.ReportName() = "Last Modified Items" Then
                    Query = Query + " WHERE [Modified Date] >= '" + Common.ReportStartDate.ToString("s") + "' AND [Modified Date] <= '" + Common.ReportEndDate.ToString("s") + "'"
                ElseIf Definition.ReportName() = "Last Deleted Items" Then
                    Query = Query + " WHERE [Deleted Date] >= '" + Common.ReportStartDate.ToString("s") + "' AND [Deleted Date] <= '" + Common.ReportEndDate.ToString("s") + "'"
                ElseIf Definition.ReportName() = "Checked Out Documents (Library only)" Then
                    Query = Query + " WHERE [Checked Out Date] >= '" + Common.ReportStartDate.ToString("s") + "' AND [Checked Out Date] <= '" + Common.ReportEndDate.ToString("s") + "'"
                End If

                ' The same column list is used in SELECT and GROUP BY, so each distinct
                ' combination of those columns becomes one grid row. An empty list adds no GROUP
                ' BY.
                If Not CommonFunctions.IsEnhancedSTSUsageReport(Definition.ReportName()) Then
                    If groupbyField <> "" Then
                        Query = Query & " GROUP BY " & groupbyField
                    End If

                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "ConstructSelectQueryWithGroupByFields()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Full report refresh. It clears the month range and the grid, creates and runs the collector
    ''' for the definition, then queries, fills the grid and sets the data-available label according
    ''' to the report name. Errors are logged and the following statement runs, so a failed
    ''' collection still tries to show what the table holds.
    ''' </summary>
    Public Sub LoadReportData()

        On Error GoTo CommonErrHandler
        ErrorPanel.Height = 0
        TopPanel.Height = 60
        ' With StartMonth and EndMonth cleared, GetSTSReportFields stores a fresh month range on
        ' its next call instead of keeping the one from an earlier run or month dialog.
        ReportContext.UsageMonths.StartMonth = ""
        ReportContext.UsageMonths.EndMonth = ""
        Common.GIsAllFieldsSelectedInCustomView = False
        ListGrid.DataSource = Nothing

        If IsChangeLogReport Then
            AvailableSinceLabel.Text = ""
        End If

        Dim varReportData As IPermissionReporter
        ' ReportFactory picks the collector from the definition and the shared period settings.
        ' Here the result is used only through SetReportName and StartDataCollection.
        varReportData = ReportFactory.CreateReportCategory(Common.Application._reportDatabasePath, Definition.ReportCategory(), Definition.ReportScope(), Definition.ReportUrl(), Definition.ReportPath(), Common.ReportDays, Common.CollectDataFor, "", "", False, False, "", Definition.ViewName(), Definition.MetadataFormat(), Definition.UserName())

        varReportData.SetReportName(ReportNameTextBox.Text)
        varReportData.StartDataCollection(False, False)

        ' The table name must be resolved before BuildQuery, because the SELECT text it builds,
        ' and the filter query, use _tableName.
        _tableName = CStr(DataTableOperations.GetTableName(Definition.ReportCategory(), Definition.ReportName()))

        Query = BuildQuery()
        FillGrid(Query)

        ' Usage reports show the span of collected log data. The start is the earliest of the web
        ' created date and every ListFromDate; the end is the latest ListToDate, seeded from its
        ' first entry. Example: created day 10, from-dates day 5 and day 12, to-dates day 20 and
        ' day 25 give 'day 5 - day 25'. An empty ListToDate leaves the end at Date.MinValue, which
        ' hides the panel.
        If (Common.GReportName = "List Hits" And Common.IISLogBasedUsageReport = True) Or Common.GReportName = "List Visits" Or Common.GReportName = "List Hits - Monthly Usage" Then

            Dim webCreatedDate As Date
            webCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
            Dim lastlistmodifedDate As Date = Date.MinValue
            If Common.ListToDate.Count > 0 Then
                lastlistmodifedDate = Common.ListToDate.Item(0)
                ' Find web created date to collect All Iis log files
                For Each dtItem As Date In Common.ListFromDate
                    If dtItem < webCreatedDate Then webCreatedDate = dtItem
                Next
                ' Find Between which  date changed to collect last iis log files
                For Each dtItem As Date In Common.ListToDate
                    If dtItem > lastlistmodifedDate Then lastlistmodifedDate = dtItem
                Next
            End If

            If webCreatedDate = Date.MinValue Or lastlistmodifedDate = Date.MinValue Then
                AvailableSincePanel.Visible = False
            Else
                AvailableSincePanel.Visible = True
                AvailableSinceLabel.Visible = True
                AvailableSinceLabel.Text = "" & webCreatedDate.ToString & " - " & lastlistmodifedDate.ToString & ""
            End If

        ElseIf Common.GReportName = "List Hits" Then
            AvailableSincePanel.Visible = False
            AvailableSinceLabel.Visible = False
        ElseIf IsChangeLogReport Then
            AvailableSinceLabel.Text = "" & Common.ChangeLogReportsDataAvailableSinceDate & " - " & DateTime.Now & ""
        Else
            Dim webCreatedDate As Date
            ' Checked-out documents span from the web's creation to now. Audit reports span from
            ' Common.auditDataAvailableSince to now and show 'Nil' while that date is still
            ' Date.MinValue. Report names matching no branch leave the label as it was.
            If Common.GReportName = "Checked Out Documents (Library only)" Then
                AvailableSincePanel.Visible = True
                AvailableSinceLabel.Visible = True
                webCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                AvailableSinceLabel.Text = "" & webCreatedDate.ToString & " - " & DateTime.Now.ToString & ""

            ElseIf Common.GReportName.Contains("Audit") Then
                AvailableSincePanel.Visible = True
                AvailableSinceLabel.Visible = True
                If Common.auditDataAvailableSince <> Date.MinValue Then
                    AvailableSinceLabel.Text = "" & Common.auditDataAvailableSince.ToString & " - " & DateTime.Now.ToString & ""
                Else
                    AvailableSinceLabel.Text = "Nil"
                End If
            End If
        End If
        varReportData = Nothing
        Refresh()
        Exit Sub
CommonErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListReportData()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub


    ''' <summary>
    ''' Start of the change-log period shown after GoButton_Click, taken from
    ''' Common.ReportStartDate.
    ''' </summary>
    Public Property DataAvailableFrom() As Date
        Get
            DataAvailableFrom = _dataAvailableFrom
        End Get
        Set(ByVal value As Date)
            _dataAvailableFrom = value
        End Set
    End Property

    ''' <summary>
    ''' Re-runs the report with the period now chosen. For reports IsEnhancedSTSUsageReport accepts
    ''' by name, a non-empty month list is required first. Without one, the user sees the rights the
    ''' current Windows account needs and the method stops. An exception during that check is
    ''' discarded.
    ''' </summary>
    Private Sub GoButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles GoButton.Click

        Dim varReportData As IPermissionReporter

        ListGrid.DataSource = Nothing
        If CommonFunctions.IsEnhancedSTSUsageReport(Definition.ReportName()) Then
            Try

                ' Without an explicit month range, _stsQuery is still rebuilt from the stored
                ' months. The query run further down, however, comes from BuildQuery, because
                ' _monthRangeSelected is False.
                If _monthRangeSelected = False Then
                    If ReportContext.UsageMonths.MonthList IsNot Nothing AndAlso ReportContext.UsageMonths.MonthList.Count > 0 Then
                        BuildSelectedMonthsQuery()
                    Else
                        MsgBox("Ensure '" + System.Environment.UserDomainName + "\" + System.Environment.UserName + "' has the following rights at Site level and List level: " + vbCrLf + "- Manage Lists" + vbCrLf + "- View Items" + vbCrLf + "- Browse Directories" + vbCrLf + "- View Pages" + vbCrLf + "- View Usage Data", MsgBoxStyle.Exclamation, Common.Product._shortName)
                        Exit Sub
                    End If
                End If

            Catch ex1 As Exception
            End Try
        End If

        If IsChangeLogReport Then
            AvailableSinceLabel.Text = ""
        End If

        Try
            varReportData = ReportFactory.CreateReportCategory(Common.Application._reportDatabasePath, Definition.ReportCategory(), Definition.ReportScope(), Definition.ReportUrl(), Definition.ReportPath(), Common.ReportDays, Common.CollectDataFor, "", "", False, False, "", Definition.ViewName(), Definition.MetadataFormat(), Definition.UserName())

            varReportData.SetReportName(ReportNameTextBox.Text)
            varReportData.StartDataCollection(False, False)

            _tableName = CStr(DataTableOperations.GetTableName(Definition.ReportCategory(), Definition.ReportName()))

            ' When a month range is picked, this report's row in ReportCustomizeTable is deleted
            ' and custom view mode is switched off before the month query in _stsQuery runs.
            ' Failures in that step are discarded, and the connection is closed in every case.
            If CommonFunctions.IsEnhancedSTSUsageReport("") Then

                If _monthRangeSelected Then

                    Dim cnADO As SqlConnection = Nothing
                    Try
                        cnADO = Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "")
                        If Not cnADO Is Nothing Then
                            If cnADO.State = ConnectionState.Open Then
                                Data.ExecuteQuery("Delete from ReportCustomizeTable WHERE [Report Name]='" & Replace(Me.Definition.ReportName(), "'", "''") & "'", cnADO, "")
                                Common.GIsCustomView = False
                            End If
                        End If
                    Catch ex1 As Exception

                    Finally
                        If Not cnADO Is Nothing Then
                            cnADO.Close()
                            cnADO = Nothing
                        End If
                    End Try

                    Query = _stsQuery
                Else
                    Query = BuildQuery()
                End If
            Else
                Query = BuildQuery()
            End If

            FillGrid(Query)
            ' When the unfiltered path ran, ConstructSelectQueryWithGroupByFields set
            ' Common.ReportStartDate and ReportEndDate while building the query, so the label
            ' shows the window just queried.
            If IsChangeLogReport Then
                DataAvailableFrom = Common.ReportStartDate
                _dataAvailableTo = Common.ReportEndDate
                AvailableSinceLabel.Text = "" & DataAvailableFrom & " - " & _dataAvailableTo & ""
            End If

        Catch ex As Exception
        Finally
            ' Runs whether or not the query succeeded. Exceptions from the block above are
            ' discarded by the empty Catch.
            varReportData = Nothing
            Refresh()
        End Try

    End Sub

    ''' <summary>
    ''' Fills the group-by combo from the pipe-separated list CommonFunctions returns for the report
    ''' name; for example, 'Item Name|Item URL' adds two entries. Items(0) is read afterwards, so
    ''' the list must yield at least one field.
    ''' </summary>
    Private Sub LoadGroupByFields()
        Dim grpbyfieldsarray() As String = Nothing

        GroupByCombo.Items.Clear()
        Dim grpbyfields As String = ""
        Dim x As Integer
        Dim count As String

        count = CommonFunctions.GetReportGroupByFields(Definition.ReportName(), False)

        If count <> "" Then
            grpbyfieldsarray = Split(count, "|")
            If Not grpbyfieldsarray Is Nothing Then
                For x = 0 To UBound(grpbyfieldsarray)
                    GroupByCombo.Items.Add(grpbyfieldsarray(x).ToString)
                Next
            End If

        End If

        ' Tag is set to the first entry before that entry is selected.
        ' GroupByCombo_SelectedIndexChanged then finds Tag equal to Text and does not start a
        ' regroup for this programmatic selection.
        GroupByCombo.Tag = GroupByCombo.Items.Item(0).ToString
        GroupByCombo.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Returns the bracketed, comma-separated column list for the grid query. istransgroup is
    ''' passed on so List Visits can return its grouping column. countfield comes back with the
    ''' summed [Total Hits] expression when month columns are involved. Errors are logged and
    ''' execution resumes at the following statement.
    ''' </summary>
    Private Function MakeListGroupByFields(Optional ByRef istransgroup As String = "", Optional ByVal isSingle As Boolean = False, Optional ByRef countfield As String = "") As String
        On Error GoTo CommonErrHandler
        Dim x As Integer
        Dim grpbyfieldsarray() As String
        Dim grpbyfields As String = ""
        Dim isEnhancedUsageReport As Boolean
        Dim sumMonthsIntoTotalHits As Boolean
        Dim reportfields As String = ""

        grpbyfieldsarray = Nothing
        isEnhancedUsageReport = False
        sumMonthsIntoTotalHits = False

        isEnhancedUsageReport = CommonFunctions.IsEnhancedSTSUsageReport("")

        ' List Visits outside a custom view uses a fixed column order chosen by the combo.
        ' grpbyfieldsarray stays Nothing on this path, so the loop and trimming below are skipped.
        If Common.GReportName = "List Visits" And Not Common.GIsCustomView Then
            grpbyfields = MakeGroupByFieldsForListVisitsReport(istransgroup)
        ElseIf isEnhancedUsageReport Then
            reportfields = GridDisplayFunctions2.GetReportFields(True)

            ' Without saved report fields, the columns come from the month list. A custom view
            ' with all fields selected uses every month; otherwise indices 0 to 11 are used, or
            ' fewer when MonthList holds fewer months.
            If String.IsNullOrEmpty(reportfields) Then
                If Common.GIsAllFieldsSelectedInCustomView Then
                    reportfields = GetSTSReportFields(0, ReportContext.UsageMonths.MonthList.Count - 1, countfield, isSingle)
                Else
                    reportfields = GetSTSReportFields(0, If(ReportContext.UsageMonths.MonthList Is Nothing, 11, Math.Min(11, ReportContext.UsageMonths.MonthList.Count - 1)), countfield, isSingle)
                End If

            End If

            ' A pipe-separated list, or any list in custom view, is split and passed through the
            ' loop below. A plain string, such as the comma list GetSTSReportFields returns, is
            ' used as it stands. Summing turns on only when 'Total Hits' and a hyphen both appear
            ' in the field text.
            If reportfields.Contains("|") Or Common.GIsCustomView Then

                grpbyfieldsarray = Split(reportfields, "|")

                If reportfields.Contains("Total Hits") AndAlso reportfields.Contains("-") Then
                    sumMonthsIntoTotalHits = True
                Else
                    sumMonthsIntoTotalHits = False
                End If
            Else
                grpbyfields = reportfields
                If reportfields.Contains("Total Hits") AndAlso reportfields.Contains("-") Then
                    sumMonthsIntoTotalHits = True
                Else
                    sumMonthsIntoTotalHits = False
                End If
            End If
        Else
            reportfields = GridDisplayFunctions2.GetReportFields(False)

            ' For the listed report names the current combo column goes first. The loop below then
            ' adds every other field, skipping the one equal to the combo text, so it appears
            ' once. Example: combo 'Item URL' with fields 'Item Name|Item URL|Created By' gives
            ' '[Item URL], [Item Name], [Created By]'. Other names get the remaining fields
            ' without the combo column.
            If Not reportfields = "" Then
                grpbyfieldsarray = Split(reportfields, "|")
                Select Case Definition.ReportName()
                    Case "Last Deleted Items", "List Summary", "List General Settings", "List Columns", "List Views", "File Types", "List Permissions", "List Hits", "List Item Summary", "List Folders Security", "List Item Security", "Version History", "Newly Added Items", "Last Modified Items", "Checked Out Documents (Library only)", "List Visits", "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", "List Activity", "List Transaction", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "Audit Item Actions", "List Workflow Status", "Audit Custom Events", "List Workflow Settings", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "Effective Permissions of lists", "Effective Permissions of list items"
                        grpbyfields = "[" & GroupByCombo.Text & "], "
                    Case Else
                        grpbyfields = ""
                End Select

            End If
        End If


        If Not grpbyfieldsarray Is Nothing Then
            For x = 0 To UBound(grpbyfieldsarray)
                Dim comboboxvalues As String = ""
                comboboxvalues = grpbyfieldsarray(x).ToString

                If Not comboboxvalues = Me.GroupByCombo.Text Then
                    ' While summing is on, each field whose name contains a hyphen becomes one '+'
                    ' term of countfield. The extra trailing '+' is removed after the loop.
                    If sumMonthsIntoTotalHits Then
                        If comboboxvalues.Contains("-") Then
                            countfield = countfield & "[" & comboboxvalues & "]" & "+"
                        End If
                    End If

                    grpbyfields = grpbyfields & "[" & comboboxvalues & "]" & ", "
                End If

            Next
            ' Build the total hits expression for the rights report
            If sumMonthsIntoTotalHits Then

                ' Fields "Total Hits|A-1|A-2" give countfield "[A-1]+[A-2]", then " (Select
                ' [A-1]+[A-2] as [Total Hits]) ". "[Total Hits]=" and that text replace the plain
                ' [Total Hits] column in the list.
                If countfield.EndsWith("+") Then
                    countfield = countfield.Remove((countfield.Length - 1))
                End If
                countfield = " (Select " & countfield & " as [Total Hits]) "
                grpbyfields = grpbyfields.Replace("[Total Hits]", "[Total Hits]=" & countfield)
            End If

            ' Removes the ', ' the loop leaves after the last field, so the list can go straight
            ' into SELECT and GROUP BY.
            If (grpbyfields.EndsWith(", ")) Then
                grpbyfields = Mid(grpbyfields, 1, Len(grpbyfields) - 2)
            End If
        End If
        MakeListGroupByFields = grpbyfields
        Exit Function
CommonErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "MakeListGroupByFields()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Function

    ''' <summary>
    ''' Builds the fixed List Visits column list: web server first, then the combo's column, then
    ''' the rest. A combo value other than the four handled returns an empty list, although
    ''' groupByColumn is still set to the bracketed combo text.
    ''' </summary>
    Private Function MakeGroupByFieldsForListVisitsReport(ByRef groupByColumn As String) As String
        Dim grpbyquery As String = ""
        Try
            If Me.GroupByCombo.Text = "Item Name" Then
                grpbyquery = "[Front-end Web Server],[Item Name],[Item ID],[Total Visit Count],[Item URL],[Item Visit URL],[Visit Count],[Action],[Visited By],[Visited Date],[Visited Time]"
            ElseIf Me.GroupByCombo.Text = "Item URL" Then
                grpbyquery = "[Front-end Web Server],[Item URL],[Item ID],[Total Visit Count],[Item Name],[Item Visit URL],[Visit Count],[Action],[Visited By],[Visited Date],[Visited Time]"
            ElseIf Me.GroupByCombo.Text = "Visited By" Then
                grpbyquery = "[Front-end Web Server],[Visited By],[Total Visit Count],[Item URL],[Item Name],[Item ID],[Visit Count],[Action],[Item Visit URL],[Visited Date],[Visited Time]"
            ElseIf Me.GroupByCombo.Text = "Visited Date" Then
                grpbyquery = "[Front-end Web Server],[Visited Date],[Total Visit Count],[Item URL],[Item Name],[Item ID],[Visit Count],[Action],[Item Visit URL],[Visited By],[Visited Time]"
            End If

            groupByColumn = "[" & Me.GroupByCombo.Text & "]"
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetGroupByFieldsForListVisitsReoprt()", ex.Message)
        End Try
        Return (grpbyquery)
    End Function

    ''' <summary>
    ''' Fills ListGrid through GridDisplayFunctions2 with the given SQL. Failures are logged, not
    ''' raised, so callers carry on with whatever the grid shows.
    ''' </summary>
    Public Sub FillGrid(reportQuery As String)
        Try
            GridDisplayFunctions2.FillGridUsingLoop(ListGrid, reportQuery, False, 0, 0, "", False)

            If ListGrid.RowCount = 1 Then
                If ListGrid(0, 0).Value = "No records found" Then
                End If
            End If
            ' When the fill produced no columns at all, one blank column is added and its first
            ' cell says 'No records found' instead of the grid being left empty.
            If ListGrid.Columns.Count = 0 Then
                ListGrid.Columns.Add("", "")
                ListGrid(0, 0).Value = "No records found"
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "FillGrid()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only to changes made by the user, since LoadGroupByFields and GroupBySelectedChanged
    ''' keep Tag equal to Text. ProcessUpdater's ProcessStart event is handled by OnProcessStart,
    ''' which calls GroupBySelectedChanged to rebuild _groupByQuery. The grid is then refilled from
    ''' that query, with grouped display for List Visits and the combo text as the grouping column.
    ''' </summary>
    Private Sub GroupByCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupByCombo.SelectedIndexChanged
        On Error GoTo CommonErrHandler

        If Me.GroupByCombo.Tag <> Me.GroupByCombo.Text Then

            ProcessUpdater.StartProcess(Me, Nothing, Nothing)

            GridDisplayFunctions2.FillGridUsingLoop(Me.ListGrid, _groupByQuery, IIf(Me.Definition.ReportName() = "List Visits", True, False), 0, 0, Me.GroupByCombo.Text, False)


        End If
        Exit Sub
CommonErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "CmbGrpBy_SelectedIndexChanged()", Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub
    ''' <summary>
    ''' Marks the new combo value as handled in Tag, rebuilds the query into _groupByQuery with
    ''' updateHits left True, and for List Visits recomputes the visit-count columns for the new
    ''' grouping. The marquee is switched off only in the List Visits branch.
    ''' </summary>
    Public Sub GroupBySelectedChanged()
        On Error GoTo CommonErrHandler

        Dim str As String = ""
        ProcessUpdater.MarqueeStyle = True
        ProcessUpdater.OnProcessStatusUpdate(Definition.ReportName() & " Report Group by - " & Me.GroupByCombo.Text)
        Me.GroupByCombo.Tag = Me.GroupByCombo.Text
        _groupByQuery = BuildQuery(False)
        str = Me.GroupByCombo.Text

        If Definition.ReportName() = "List Visits" Then

            ' UpdateVisitCounts chooses how to count from Data.ReportGroupByField, so that field
            ' is set to the combo value first.
            Data.ReportGroupByField = GroupByCombo.Text
            UpdateVisitCounts()
            ProcessUpdater.MarqueeStyle = False
        End If


        Exit Sub
CommonErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GroupBySelectedChangedEvent()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Recomputes the stored [Total Visit Count] and [Visit Count] columns of the List Visits table
    ''' for the current grouping. Both are nulled first. Each group value then gets a total, and
    ''' each group value paired with an item or visit URL gets a per-item count. Example, grouped by
    ''' Visited By: a user with two visits to item X and one to item Y gets Total Visit Count 3 on
    ''' all three rows, Visit Count 2 on the X rows and 1 on the Y row.
    ''' </summary>
    Public Sub UpdateVisitCounts()

        ' Errors never stop the method. Err is cleared before each UPDATE and checked after it,
        ' and failures go to the log together with the SQL that failed.
        On Error Resume Next

        Dim cnADO As SqlConnection
        Dim strsql As String = ""
        Dim strQuery As String = ""

        Err.Clear()
        cnADO = Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "")

        Dim lvtablename As String
        lvtablename = CStr(DataTableOperations.GetTableName(Definition.ReportCategory(), Definition.ReportName()))
        ' Because both columns are nulled first, rows whose group value is skipped below, such as
        ' an empty name or URL, end up with no count instead of an old one.
        strsql = "UPDATE " & lvtablename & " SET [Visit Count] = null"
        Data.ExecuteQuery(strsql, cnADO, "1GetListItemsVisitsCount()")
        Err.Clear()
        strsql = "UPDATE " & lvtablename & " SET [Total Visit Count] = null"
        Data.ExecuteQuery(strsql, cnADO, "2GetListItemsVisitsCount()")

        strQuery = ""

        Select Case Data.ReportGroupByField
            ' Visited Date: total visits per date, then visits per date and item URL. The date is
            ' written into the SQL in its default text form.
            Case "Visited Date"
                Dim dt As DataTable
                strsql = "Select [Visited Date], count([Visited Date]) as DatewiseHits from " & lvtablename & " Group By [Visited Date]"
                dt = Data.OpenQuery(strsql, cnADO, "", False)
                If Not Err.Number = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim rows As DataRowCollection
                            rows = dt.Rows
                            For Each row As DataRow In rows
                                If Not IsDBNull(row("Visited Date").ToString) Then
                                    strQuery = "UPDATE " & lvtablename & " SET [Total Visit Count] = " & row("DatewiseHits") & " WHERE [Visited Date] = '" & row("Visited Date") & "'"
                                    Err.Clear()
                                    Data.ExecuteQuery(strQuery, cnADO, "GetListItemsVisitsCount(Visited Date1)")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strQuery)
                                    End If
                                End If
                                strQuery = ""
                            Next
                        End If
                    End If
                End If

                If Not dt Is Nothing Then
                    dt = Nothing

                End If
                strsql = "Select [Item URL],[Visited Date], count([Visited Date]) as DatewiseHits from " & lvtablename & " Group By [Visited Date],[Item URL]"
                dt = Data.OpenQuery(strsql, cnADO, "", False)
                If Not Err.Number = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim rows As DataRowCollection
                            rows = dt.Rows
                            For Each row As DataRow In rows
                                If Not IsDBNull(row("Visited Date").ToString) Then
                                    strQuery = "UPDATE " & lvtablename & " SET [Visit Count] = " & row("DatewiseHits") & " WHERE [Visited Date] = '" & row("Visited Date") & "' and [Item URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item URL"))
                                    Err.Clear()
                                    Data.ExecuteQuery(strQuery, cnADO, "GetListItemsVisitsCount(Visited Date2)")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strQuery)
                                    End If
                                End If
                                strQuery = ""
                            Next
                        End If
                    End If
                End If
                If Not dt Is Nothing Then
                    dt = Nothing

                End If
            Case "Visited By"
                Dim dt As DataTable
                strsql = "Select [Visited By], count([Visited By]) as UserwiseHits from " & lvtablename & " Group By [Visited By]"
                dt = Data.OpenQuery(strsql, cnADO, "", False)
                If Not Err.Number = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim rows As DataRowCollection
                            rows = dt.Rows
                            For Each row As DataRow In rows
                                If Not IsDBNull(row("Visited By").ToString) Then
                                    strQuery = "UPDATE " & lvtablename & " SET [Total Visit Count] = " & row("UserwiseHits") & " WHERE [Visited By] = '" & row("Visited By").ToString.Replace("'", "''") & "'"
                                    Err.Clear()
                                    Data.ExecuteQuery(strQuery, cnADO, "GetListItemsVisitsCount(Visited By1)")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strQuery)
                                    End If
                                End If
                                strQuery = ""
                            Next
                        End If
                    End If
                End If

                If Not dt Is Nothing Then
                    dt = Nothing

                End If
                strsql = "Select [Item URL],[Visited By], count([Visited By]) as UserwiseHits from " & lvtablename & " Group By [Visited By],[Item URL]"
                dt = Data.OpenQuery(strsql, cnADO, "", False)
                If Not Err.Number = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim rows As DataRowCollection
                            rows = dt.Rows
                            For Each row As DataRow In rows
                                If Not IsDBNull(row("Visited By").ToString) Then
                                    strQuery = "UPDATE " & lvtablename & " SET [Visit Count] = " & row("UserwiseHits") & " WHERE [Visited By] = '" & row("Visited By").ToString.Replace("'", "''") & "' and [Item URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item URL"))
                                    Err.Clear()
                                    Data.ExecuteQuery(strQuery, cnADO, "GetListItemsVisitsCount(Visited By2)")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strQuery)
                                    End If
                                End If
                                strQuery = ""
                            Next
                        End If
                    End If
                End If
                If Not dt Is Nothing Then
                    dt = Nothing
                End If
            ' Item Name: totals are counted per name and item URL, and per-item counts per name
            ' and visit URL. Rows with an empty name are left null.
            Case "Item Name"
                Dim dt As DataTable
                strsql = "Select [Item URL],[Item Name], count([Item Name]) as TitleHits from " & lvtablename & " Group By [Item Name],[Item URL]"
                dt = Data.OpenQuery(strsql, cnADO, "", False)
                If Not Err.Number = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim rows As DataRowCollection
                            rows = dt.Rows
                            For Each row As DataRow In rows
                                If Not row("Item Name").ToString = "" Then
                                    strQuery = "UPDATE " & lvtablename & " SET [Total Visit Count] = " & row("TitleHits") & " WHERE [Item Name] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item Name")) & " and [Item URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item URL"))
                                    Err.Clear()
                                    Data.ExecuteQuery(strQuery, cnADO, "GetListItemsVisitsCount(Item Title1)")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strQuery)
                                    End If
                                End If

                            Next
                        End If
                    End If
                End If

                If Not dt Is Nothing Then
                    dt = Nothing
                End If
                strsql = "Select [Item Name],[Item Visit URL], count([Item Visit URL]) as TitleHits from " & lvtablename & " Group By [Item Name],[Item Visit URL]"
                dt = Data.OpenQuery(strsql, cnADO, "", False)
                If Not Err.Number = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim rows As DataRowCollection
                            rows = dt.Rows
                            For Each row As DataRow In rows
                                If Not row("Item Name").ToString = "" Then
                                    strQuery = "UPDATE " & lvtablename & " SET [Visit Count] = " & row("TitleHits") & " WHERE [Item Name] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item Name")) & " and [Item Visit URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item Visit URL"))
                                    Err.Clear()
                                    Data.ExecuteQuery(strQuery, cnADO, "GetListItemsVisitsCount(Item Title2)")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strQuery)
                                    End If
                                End If
                                strQuery = ""

                            Next
                        End If
                    End If
                End If

                If Not dt Is Nothing Then
                    dt = Nothing

                End If
            ' Every other grouping, including Item URL, counts by item URL first and then by item
            ' URL together with visit URL.
            Case Else
                Dim dt As DataTable
                strsql = "Select [Item URL], count([Item URL]) as Hits from " & lvtablename & " Group By [Item URL]"
                dt = Data.OpenQuery(strsql, cnADO, "", False)
                If Not Err.Number = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim rows As DataRowCollection
                            rows = dt.Rows
                            For Each row As DataRow In rows
                                If Not row("Item URL").ToString = "" Then
                                    strQuery = "UPDATE " & lvtablename & " SET [Total Visit Count] = " & row("Hits") & " WHERE [Item URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item URL"))
                                    Err.Clear()
                                    Data.ExecuteQuery(strQuery, cnADO, "GetListItemsVisitsCount(Item URL1)")
                                    strQuery = ""
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strQuery)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

                If Not dt Is Nothing Then
                    dt = Nothing

                End If
                strsql = "Select [Item URL],[Item Visit URL], count([Item Visit URL]) as Hits from " & lvtablename & " Group By [Item URL],[Item Visit URL]"
                dt = Data.OpenQuery(strsql, cnADO, "", False)
                If Not Err.Number = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
                Else
                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim rows As DataRowCollection
                            rows = dt.Rows
                            For Each row As DataRow In rows
                                If Not row("Item URL").ToString = "" Then
                                    strQuery = "UPDATE " & lvtablename & " SET [Visit Count] = " & row("Hits") & " WHERE [Item Visit URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item Visit URL")) & " and [Item URL] = " & Pelvera.Office.Application.Text.StringFormat.Quotes(row("Item URL"))
                                    Err.Clear()
                                    Data.ExecuteQuery(strQuery, cnADO, "GetListItemsVisitsCount(Item URL2)")
                                    If Not Err.Number = 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & strQuery)
                                    End If
                                End If
                                strQuery = ""

                            Next
                        End If
                    End If
                End If

                If Not dt Is Nothing Then
                    dt = Nothing
                End If
        End Select

        If Not cnADO Is Nothing Then
            cnADO.Close()
            cnADO = Nothing

        End If
    End Sub


    ''' <summary>
    ''' When CommonFunctions.IsEnhancedSTSUsageReport returns False, each column index is passed to
    ''' PaintMergedCells for every cell the grid paints.
    ''' </summary>
    Private Sub ListGrid_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles ListGrid.CellPainting
        If Not CommonFunctions.IsEnhancedSTSUsageReport("") Then

            Dim i As Integer
            For i = 0 To ListGrid.Columns.Count - 1
                GridDisplayFunctions2.PaintMergedCells(sender, i, e)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Paints column edj so that a run of equal values, compared after Trim, looks like one merged
    ''' cell. The bottom border is drawn only where the next row differs, the right border always,
    ''' and the text only on the first row of a run. Example: values A, A, B give text on rows 0 and
    ''' 2 and a bottom line under row 1 only. Setting Handled stops the grid's own painting for that
    ''' cell.
    ''' </summary>
    Public Sub DrawGroupedCell(ByVal vg As DataGridView, ByVal edj As Integer, ByVal e As DataGridViewCellPaintingEventArgs)
        On Error Resume Next

        ' Other columns and the header row (RowIndex -1) keep the grid's default painting.
        If e.ColumnIndex <> edj OrElse e.RowIndex = -1 Then Return

        Using gridBrush As Brush = New SolidBrush(vg.GridColor), _
            backColorBrush As Brush = New SolidBrush(e.CellStyle.BackColor)
            Using gridLinePen As Pen = New Pen(gridBrush)

                ' Erase the cell.
                e.Graphics.FillRectangle(backColorBrush, e.CellBounds)

                ' Draw the grid lines (only the right and bottom lines;
                ' DataGridView takes care of the others).
                If e.RowIndex < vg.Rows.Count - 1 AndAlso _
                    Trim(vg.Rows(e.RowIndex + 1).Cells(edj).Value.ToString()) <> _
                    Trim(e.Value.ToString()) Then

                    ' Draw a bottom border unless we're painting between two
                    ' the same state.
                    e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                End If
                'Draw Border Between GridCell
                e.Graphics.DrawLine(gridLinePen, e.CellBounds.Right - 1, e.CellBounds.Top, e.CellBounds.Right - 1, e.CellBounds.Bottom)

                ' Draw the text content if it's not a duplicate state.
                If Not e.Value Is Nothing Then
                    If e.RowIndex > 0 AndAlso _
                        Trim(vg.Rows(e.RowIndex - 1).Cells(edj).Value.ToString()) = _
                        Trim(e.Value.ToString()) Then

                        ' It's a duplicate state.
                    Else
                        e.Graphics.DrawString(CStr(e.Value), e.CellStyle.Font, _
                            Brushes.Black, e.CellBounds.X + 2, _
                            e.CellBounds.Y + 5, StringFormat.GenericDefault)
                    End If
                End If
                e.Handled = True
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' For List Visits outside a custom view, the grid is refilled sorted by the clicked column.
    ''' The sort code is 1 when the grid had no sort order and 2 otherwise. On the unfiltered path
    ''' BuildQuery(True) leaves the last List Visits SELECT in place, so only the ordering given to
    ''' FillGridUsingLoop changes.
    ''' </summary>
    Private Sub ListGrid_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs)
        If Me.Definition.ReportName() = "List Visits" AndAlso Not Common.GIsCustomView Then
            _groupByQuery = BuildQuery(True)
            Dim listgridSortOrder As Integer = 0
            If Me.ListGrid.SortOrder = System.Windows.Forms.SortOrder.None Then
                listgridSortOrder = 1
            Else
                listgridSortOrder = 2
            End If

            GridDisplayFunctions2.FillGridUsingLoop(Me.ListGrid, _groupByQuery, True, e.ColumnIndex, listgridSortOrder, "", False)
        End If
    End Sub

    ''' <summary>
    ''' Handler of ProcessUpdater's ProcessStart event. It allows cancelling, then does the
    ''' regrouping work through GroupBySelectedChanged.
    ''' </summary>
    Public Sub OnProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles ProcessUpdater.ProcessStart
        ProcessUpdater.CanCancel = True
        GroupBySelectedChanged()
    End Sub

    ''' <summary>
    ''' Opens the report wizard on a clone of the definition, so cancelling leaves this form's
    ''' definition untouched. After OK, a report with the same name is reloaded in this form: period
    ''' label, panels and data. A renamed report goes to MainForm2.ShowReportForm instead.
    ''' </summary>
    Private Sub ModifyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModifyButton.Click

        Dim oldreportname As String

        Using frmListForm As New ReportWizardForm
            frmListForm.SetDefinition(Definition.Clone())

            oldreportname = Definition.ReportName()

            If frmListForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Definition = frmListForm.GetDefinition()
                If String.Equals(oldreportname, Definition.ReportName()) Then
                    ListFormShowEvent()
                    SetFormCaptionAndTaskBarInfo()
                Else
                    My.Forms.MainForm2.ShowReportForm(Me, Definition)
                End If
            End If

            ' Runs whether or not the wizard was accepted. Unlike the other copies of this span
            ' rule, it also covers the monthly usage report and changes the label only when
            ' ListToDate has entries.
            If (Common.GReportName = "List Hits" Or Common.GReportName = "List Hits - Monthly Usage") And Common.IISLogBasedUsageReport Then
                Dim webCreatedDate As Date
                webCreatedDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                If Common.ListToDate.Count > 0 Then
                    Dim lastlistmodifedDate As Date = Common.ListToDate.Item(0)
                    ' Find web created date to collect All Iis log files
                    For Each dtItem As Date In Common.ListFromDate
                        If dtItem < webCreatedDate Then webCreatedDate = dtItem
                    Next
                    ' Find Between which  date changed to collect last iis log files
                    For Each dtItem As Date In Common.ListToDate
                        If dtItem > lastlistmodifedDate Then lastlistmodifedDate = dtItem
                    Next
                    If webCreatedDate = Date.MinValue Or lastlistmodifedDate = Date.MinValue Then
                        AvailableSincePanel.Visible = False
                    Else
                        AvailableSinceLabel.Visible = True
                        AvailableSinceLabel.Text = "" & webCreatedDate.ToString & " - " & lastlistmodifedDate.ToString & ""
                    End If
                End If
            End If
        End Using

    End Sub


    ''' <summary>
    ''' Asks for a month range, starting from the previous choice. The stored months are cleared
    ''' before the dialog shows, so cancelling leaves both empty. On OK, blank choices fall back to
    ''' MonthList entries 0 and 11. The range is then stored in ReportContext, _stsQuery is rebuilt,
    ''' and _monthRangeSelected is set so the next Go runs it.
    ''' </summary>
    Private Sub SelectStsMonthRange()
        Dim monthDialog As New MonthSelectionDialog(_startMonth, _endMonth)
        Try
            _startMonth = ""
            _endMonth = ""
            If monthDialog.ShowDialog = Windows.Forms.DialogResult.OK Then

                _startMonth = monthDialog.StartMonthComboBox.Text
                _endMonth = monthDialog.EndMonthComboBox.Text
                If String.IsNullOrEmpty(_startMonth) Then
                    _startMonth = CStr(ReportContext.UsageMonths.MonthList(0))
                End If
                If String.IsNullOrEmpty(_endMonth) Then
                    _endMonth = CStr(ReportContext.UsageMonths.MonthList(11))
                End If

                DaysPanel.Width = 320
                ' The label names the end month first, the same order
                ' DisplayStartAndEndMonthsForSTSReports uses when the start month is not the later
                ' one.
                LastLabel.Text = " Between " + _endMonth + " and " + _startMonth
                ReportContext.UsageMonths.StartMonth = _startMonth
                ReportContext.UsageMonths.EndMonth = _endMonth
                BuildSelectedMonthsQuery()
                _monthRangeSelected = True
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetSTSReportMonthRange()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the column list ' [Web URL],[Web Title],[List Name],[Total Hits]=&lt;sum&gt;,
    ''' &lt;months&gt;' from MonthList indices Startindex to endindex, and countfield receives the
    ''' sum from GetGroupByCode. Example: months A and B at indices 0 and 1 give '... [Total Hits]=
    ''' (Select [A]+[B] as [Total Hits]) , [A],[B]'. An empty string is returned when MonthList is
    ''' Nothing.
    ''' </summary>
    Private Function GetSTSReportFields(ByVal Startindex As Integer, ByVal endindex As Integer, Optional ByRef countfield As String = "", Optional ByVal isSingle As Boolean = False) As String
        Dim regfields As String
        Dim groupbyfield As String = ""
        regfields = ""
        Try

            If ReportContext.UsageMonths.MonthList IsNot Nothing Then
                If ReportContext.UsageMonths.MonthList.Count > 0 Then
                    regfields = GetGroupByCode(Startindex, endindex, countfield)
                End If
                ' Widened to 320, the same width SelectStsMonthRange sets when it shows a month
                ' range in LastLabel.
                DaysPanel.Width = 320
                LastLabel.Refresh()
                Try


                    ' When the range reaches the last month in the list, the stored start and end
                    ' are overwritten with it. Otherwise a range already stored, such as one from
                    ' the month dialog, is kept and only displayed.
                    If endindex = ReportContext.UsageMonths.MonthList.Count - 1 Then

                        ReportContext.UsageMonths.StartMonth = CStr(ReportContext.UsageMonths.MonthList(Startindex))
                        ReportContext.UsageMonths.EndMonth = CStr(ReportContext.UsageMonths.MonthList(endindex))

                        DisplayStartAndEndMonthsForSTSReports()
                    Else

                        If String.IsNullOrEmpty(ReportContext.UsageMonths.StartMonth) Or String.IsNullOrEmpty(ReportContext.UsageMonths.EndMonth) Then

                            ReportContext.UsageMonths.StartMonth = CStr(ReportContext.UsageMonths.MonthList(Startindex))
                            ReportContext.UsageMonths.EndMonth = CStr(ReportContext.UsageMonths.MonthList(endindex))
                            DisplayStartAndEndMonthsForSTSReports()
                        Else
                            DisplayStartAndEndMonthsForSTSReports()
                        End If
                    End If
                Catch ex As Exception

                End Try


                groupbyfield = " [Web URL],[Web Title],[List Name],[Total Hits]=" & countfield & ", " & regfields

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetSTSReportFields()", ex.Message)
        End Try
        Return groupbyfield
    End Function
    ''' <summary>
    ''' Turns the stored start and end months into _stsQuery. The two MonthList positions are put in
    ''' order so the loop runs from the smaller to the larger, whichever way round they were picked.
    ''' Example: start at index 2 and end at index 0, with months A, B, C, gives ' SELECT [Web
    ''' URL],[Web Title],[List Name],[Total Hits]= (Select [A]+[B]+[C] as [Total Hits])  ,
    ''' [A],[B],[C] FROM &lt;table&gt;'.
    ''' </summary>
    Private Sub BuildSelectedMonthsQuery()
        Dim x As Integer = 0
        Dim y As Integer
        Dim groupbyfields As String
        y = 0
        groupbyfields = ""
        Dim groupbyseleted As String = ""

        Try
            groupbyfields = ""
            _stsQuery = ""
            x = ReportContext.UsageMonths.MonthList.IndexOf(ReportContext.UsageMonths.StartMonth)
            y = ReportContext.UsageMonths.MonthList.IndexOf(ReportContext.UsageMonths.EndMonth)
            If y > x Then
                Dim temp As Integer
                temp = x
                x = y
                y = temp
            End If


            If x = y Or x > y Then
                Dim monthColumn As String
                For a As Integer = y To x
                    monthColumn = ""
                    monthColumn = "[" & ReportContext.UsageMonths.MonthList(a) & "]"
                    groupbyseleted = groupbyseleted & monthColumn & "+"
                    groupbyfields = groupbyfields & "[" & ReportContext.UsageMonths.MonthList(a) & "],"
                Next

            End If
            If groupbyseleted.EndsWith("+") Then
                groupbyseleted = groupbyseleted.Remove((groupbyseleted.Length - 1))
            End If

            groupbyseleted = " (Select " & groupbyseleted & " as [Total Hits]) "

            If groupbyseleted.EndsWith("+") Then
                groupbyseleted = groupbyseleted.Remove((groupbyseleted.Length - 1))
            End If

            If groupbyfields.EndsWith(",") Then
                groupbyfields = groupbyfields.Remove((groupbyfields.Length - 1))
            End If

            _stsQuery = " SELECT [Web URL],[Web Title],[List Name],[Total Hits]=" & groupbyseleted & " , " & groupbyfields & " FROM " & _tableName
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetSelectedMonths()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds two texts from the month columns Startindex to endindex. The return value lists them
    ''' separated by commas. countfield is appended to, not replaced, and becomes ' (Select
    ''' [m1]+...+[mn] as [Total Hits]) '. When MonthList is Nothing or empty, countfield is
    ''' untouched and an empty list is returned.
    ''' </summary>
    Private Function GetGroupByCode(ByVal Startindex As Integer, ByVal endindex As Integer, ByRef countfield As String) As String
        Dim groupbyfields As String = ""

        Try

            If ReportContext.UsageMonths.MonthList IsNot Nothing AndAlso ReportContext.UsageMonths.MonthList.Count > 0 Then
                For n As Integer = Startindex To endindex
                    Dim monthColumn As String
                    monthColumn = ""
                    monthColumn = "[" & ReportContext.UsageMonths.MonthList(n) & "]"
                    countfield = countfield & monthColumn & "+"
                    groupbyfields = groupbyfields & monthColumn & ","
                Next
                If countfield.EndsWith("+") Then
                    countfield = countfield.Remove((countfield.Length - 1))
                End If
                countfield = " (Select " & countfield & " as [Total Hits]) "

                If groupbyfields.EndsWith(",") Then
                    groupbyfields = groupbyfields.Remove((groupbyfields.Length - 1))
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "GetSelectedMonths()", ex.Message)
        End Try
        Return groupbyfields
    End Function

    ''' <summary>
    ''' Writes the range label from StartMonth and EndMonth. Each is read as a three-letter month
    ''' abbreviation at positions 0 to 2 and a year from position 4 on. The later of the two months
    ''' is written first, and equal months give 'Between EndMonth and StartMonth'. Text in another
    ''' shape fails in Substring or CInt, and the failure is only logged.
    ''' </summary>
    Private Sub DisplayStartAndEndMonthsForSTSReports()
        Try
            Dim startmonthnumber As Integer
            Dim endmonthnumber As Integer
            Dim startmonthname As String = ""
            Dim endmonthname As String = ""
            Dim startyear As Integer = CInt(ReportContext.UsageMonths.StartMonth.Substring(4))
            Dim endyear As Integer = CInt(ReportContext.UsageMonths.EndMonth.Substring(4))
            If startyear > endyear Then
                LastLabel.Text = " Between " + ReportContext.UsageMonths.StartMonth + " and " + ReportContext.UsageMonths.EndMonth
            ElseIf startyear = endyear Then
                startmonthname = ReportContext.UsageMonths.StartMonth.Substring(0, 3)
                endmonthname = ReportContext.UsageMonths.EndMonth.Substring(0, 3)
                startmonthnumber = GetMonthNumber(startmonthname)
                endmonthnumber = GetMonthNumber(endmonthname)
                If startmonthnumber > endmonthnumber Then
                    LastLabel.Text = " Between " + ReportContext.UsageMonths.StartMonth + " and " + ReportContext.UsageMonths.EndMonth
                Else
                    LastLabel.Text = " Between " + ReportContext.UsageMonths.EndMonth + " and " + ReportContext.UsageMonths.StartMonth
                End If
            Else
                LastLabel.Text = " Between " + ReportContext.UsageMonths.EndMonth + " and " + ReportContext.UsageMonths.StartMonth
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "DisplayStartAndEndMonthsForSTSReports()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a three-letter month abbreviation to 1 to 12. Any other text gives 0, which
    ''' DisplayStartAndEndMonthsForSTSReports then compares like any other month number.
    ''' </summary>
    Private Function GetMonthNumber(ByVal monthName As String) As Integer
        Dim Result As Integer = 0
        Try
            Select Case monthName

                Case "Jan"

                    Result = 1

                Case "Feb"

                    Result = 2

                Case "Mar"

                    Result = 3

                Case "Apr"

                    Result = 4

                Case "May"

                    Result = 5

                Case "Jun"

                    Result = 6

                Case "Jul"

                    Result = 7

                Case "Aug"

                    Result = 8

                Case "Sep"

                    Result = 9

                Case "Oct"

                    Result = 10

                Case "Nov"

                    Result = 11

                Case "Dec"

                    Result = 12


            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetMonthName()", ex.Message)

        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Resets the permission-error flag and the row count, maximises the form, and writes the
    ''' period label from Common.CollectDataFor. 'Last N' modes show ReportDays with their unit.
    ''' Custom dates show both dates on a panel 350 wide instead of 212. Any other mode shows its
    ''' own text.
    ''' </summary>
    Private Sub ListFormShowEvent()
        Common.GUserPermissionError = False
        Me.WindowState = FormWindowState.Maximized
        My.Forms.MainForm2.RowCountLabel.Text = ""
        If Common.CollectDataFor = "Last N Days" Then
            LastLabel.Text = "Last " & Common.ReportDays & " days"
            Me.DaysPanel.Width = 212
        ElseIf Common.CollectDataFor = "Last N Weeks" Then
            LastLabel.Text = "Last " & Common.ReportDays & " Weeks"
            Me.DaysPanel.Width = 212
        ElseIf Common.CollectDataFor = "Last N Months" Then
            LastLabel.Text = "Last " & Common.ReportDays & " Months"
            Me.DaysPanel.Width = 212
        ElseIf Common.CollectDataFor = "Custom Date" Then

            LastLabel.Text = " Between " & Common.ReportStartDate.Date & " and " & Common.ReportEndDate.Date

            Me.DaysPanel.Width = 350
        Else
            LastLabel.Text = Common.CollectDataFor
            Me.DaysPanel.Width = 212
        End If

    End Sub

    ''' <summary>
    ''' Sets up the form for the definition and then loads the data. It sets the caption and name
    ''' box, the visible panels and the group-by fields for each report family, and the scope text.
    ''' It also copies the report URL, view, metadata format and user name into Common.
    ''' LockWindowUpdate holds back redrawing while the panels change; it is released before
    ''' DoEvents and LoadReportData, and again in Catch so an error does not leave the window
    ''' frozen.
    ''' </summary>
    Private Sub SetFormCaptionAndTaskBarInfo()
        Try

            Me.Refresh()
            GridDisplayFunctions2.LockWindowUpdate(Me.Handle.ToInt32)
            ReportNameTextBox.Text = Definition.ReportName()
            Me.Text = Definition.ReportName() & " - [" & Definition.ReportUrl() & "]"
            Select Case Definition.ReportName()
                Case "List Summary", "List General Settings", "List Columns", "List Views", "File Types", "List Permissions", "List Item Summary", "List Folders Security", "List Item Security", "Version History"
                    GroupByPanel.Visible = True

                    LoadGroupByFields()

                Case "Checked Out Documents (Library only)", "List Hits", "List Visits"
                    GroupByPanel.Visible = True
                    DaysPanel.Visible = True

                    ' _defaultDays is 30 for this family and 90 for the audit reports below.
                    _defaultDays = 30
                    LoadGroupByFields()

                    ' IIS-based List Hits also shows the available-since panel; ListForm_Shown and
                    ' LoadReportData then fill the panel's label or hide the panel.
                    If Common.IISLogBasedUsageReport = True And Definition.ReportName() = "List Hits" Then
                        DaysPanel.Visible = True
                        AvailableSincePanel.Visible = True
                    End If

                Case "Newly Added Items", "Last Modified Items", "Last Deleted Items", "List Activity", "List Transaction"
                    GroupByPanel.Visible = True
                    DaysPanel.Visible = True
                    AvailableSincePanel.Visible = True
                    LoadGroupByFields()
                Case "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", "Audit Item Actions", "Audit Custom Events"
                    GroupByPanel.Visible = True
                    DaysPanel.Visible = True
                    _defaultDays = 90
                    LoadGroupByFields()
                Case "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "Effective Permissions of lists", "Effective Permissions of list items"
                    GroupByPanel.Visible = True
                    LoadGroupByFields()
                    DaysPanel.Visible = False
                ' The monthly usage report has no group-by panel, so LoadGroupByFields is not
                ' called and the combo keeps any items it already had.
                Case "List Hits - Monthly Usage"
                    GroupByPanel.Visible = False
                    DaysPanel.Visible = True
                    AvailableSincePanel.Visible = True


            End Select


            'Load a scope..
            If Definition.ReportScope() = 1 Then
                ScopeTextBox.Text = "All lists in the connected site and its sub-sites"
            ElseIf Definition.ReportScope() = 2 Then
                ScopeTextBox.Text = "All lists in the connected site"
            ElseIf Definition.ReportScope() = 3 Then
                ScopeTextBox.Text = "Connected list only"
            Else
                ScopeTextBox.Text = ""
            End If

            ' The scope text chosen above is also kept in Common.GReportScope; it is empty for
            ' codes other than 1 to 3.
            Common.GReportScope = ScopeTextBox.Text

            With Definition
                UrlTextBox.Text = .ReportUrl()
                ' LoadReportData and the date-span code in this form read Common.GReportURL for
                ' GetWebCreatedDate, so the URL must be copied before LoadReportData runs below.
                Common.GReportURL = UrlTextBox.Text
                Common.GReportViewName = .ViewName()
                Common.GReportMetadataFormat = .MetadataFormat()
                Common.GReportUserName = .UserName()

            End With

            GridDisplayFunctions2.LockWindowUpdate(0)
            System.Windows.Forms.Application.DoEvents()

            LoadReportData()

        Catch ex As Exception
            GridDisplayFunctions2.LockWindowUpdate(0)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "ListFormShowEvent()", Err.Number & vbTab & Err.Description)
        End Try

    End Sub

    Private Sub ErrorLink_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles ErrorLink.LinkClicked
        Try
            Dim viewerror As ReportAnalyzerDialog
            viewerror = New ReportAnalyzerDialog
            viewerror.ShowDialog()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "LinkLabel1_LinkClicked()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Collapses the error panel to height 0 and puts the top panel back at 60, the same layout
    ''' ListForm_Load and LoadReportData set.
    ''' </summary>
    Private Sub CloseImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseImage.Click
        ErrorPanel.Height = 0
        TopPanel.Height = 60
    End Sub

End Class
