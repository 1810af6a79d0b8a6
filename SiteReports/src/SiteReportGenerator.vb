' Collects the data for one named SharePoint report and writes it to database tables, with
' GetReportInformation2 as the driver. For usage reports based on IIS logs, it first starts two
' asynchronous jobs: URL population through Common.populateWebUrlsInvoker, and ReportWorker on the
' target web. It then gathers page usage for the whole web application. Next it walks either every
' site collection or only the target site, handing each root web to ProcessWebReport, which picks
' one writer by report name. Afterwards it waits on the jobs, writes initial hit rows, drops the
' per-task tables, totals the monthly columns and, for Site Usage Summary, adds a total row
' through SaveSiteSummary.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region "Variables"
    ''' <summary>
    ''' Picks every branch in GetReportInformation2 and the writer in ProcessWebReport, so its value
    ''' must match one of the report-name literals exactly or nothing is written.
    ''' </summary>
    Private _reportName As String
    ''' <summary>
    ''' Sub-web counts per key; SaveSiteSummary only adds up the values, so the keys never reach the
    ''' total row.
    ''' </summary>
    Private _subWebCounts As Dictionary(Of String, Long)
    ''' <summary>
    ''' Hit totals summed into the "Total Hits" column of the summary row.
    ''' </summary>
    Private TotalHitsByUrl As Dictionary(Of String, Long)
    Private _pageViewCounts As Dictionary(Of String, Long)
    ''' <summary>
    ''' Megabyte values, added as a Double into "Storage (MB)".
    ''' </summary>
    Private StorageMbByUrl As Dictionary(Of String, Double)
    Private VisitorCounts As Dictionary(Of String, Long)
    ''' <summary>
    ''' List and item counts below are summed the same way into "Number of lists" and "Number of
    ''' list items".
    ''' </summary>
    Private ListCounts As Dictionary(Of String, Long)
    Private ListItemCounts As Dictionary(Of String, Long)
    ''' <summary>
    ''' Its Count becomes the unique-user text; SaveSiteSummary sets it to Nothing afterwards, so it
    ''' must be filled again before another summary is built.
    ''' </summary>
    Private VisitedUsers As List(Of String)
    ''' <summary>
    ''' Cleared after the traversal for every report name.
    ''' </summary>
    Private RetainedColumns As List(Of String)

    ''' <summary>
    ''' SaveSiteSummary appends its total row here, and _reportAdapter.Update then sends that added
    ''' row to the database.
    ''' </summary>
    Private _reportTable As DataTable
    Private _reportAdapter As SqlClient.SqlDataAdapter

    ''' <summary>
    ''' Started with BeginInvoke on the target web; EndInvoke on WorkerResult blocks until it
    ''' finishes, and the initial hit rows are written only after that wait.
    ''' </summary>
    Public ReportWorker As ReportWorkerDelegate
    Public WorkerResult As IAsyncResult

    ''' <summary>
    ''' Passed with StatusUpdater to the web application usage gathering so it can report progress.
    ''' </summary>
    Private _statusUpdateSource As TaskRunnerStatusUpdateEventSource
#End Region

    ''' <summary>
    ''' On Error GoTo sends any failure to the handler at the end, which logs it and resumes at the
    ''' next statement, so later steps such as the table drops still run after an error.
    ''' </summary>
    Private Sub GetReportInformation2()
        Dim Siteurl As String = ""
        Dim webS As SPWeb = Nothing
        Dim PrimaryHitsCountForSiteDetailsFromSiteCollection As SPWebCollection
        On Error GoTo ExceptionErrorHandler

        ' The web application that holds _targetUrl supplies both the site collections walked
        ' below and the scope of the usage gathering.
        Dim webAppS As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
        Dim PerformAuditQueryLog As Boolean = False

        RaiseStatusEvent("Working on '" & _targetUrl & "'", 0)
        ' Usage settings are loaded before any branch tests Common.IISLogBasedUsageReport.
        CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)
        If PerformCancel() Then Return

        'Logic for Adding Site Report Data for Site Usage Summary,  Site Hits Summary,  Site Visitors  report
        If (_reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary") Then
            ' This block runs only when usage comes from IIS logs and the log directories are
            ' configured; otherwise it logs a message and starts no job, so WorkerResult stays
            ' Nothing.
            If (Common.IISLogBasedUsageReport = True) Then
                If Common.CheckIISLogUsageSettings() = True Then
                    Common.GReportName = Me._reportName
                    Common.GReportURL = _targetUrl
                    ' The handle is kept in Common so a later EndInvoke can wait for the job
                    ' before Common.ListOfUrlToCalculateData is used.
                    Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(webAppS, Nothing, Nothing)

                    ' webS comes from a new SPSite; both are disposed at the end of the method
                    ' through webS.Site.
                    webS = New SPSite(_targetUrl).OpenWeb
                    ' The worker runs at the same time as the synchronous usage gathering on the
                    ' next lines.
                    WorkerResult = Me.ReportWorker.BeginInvoke(webS, Nothing, Nothing)

                    Dim usageDataCollection As New WebApplicationReport
                    ' Gathers page usage for the whole web application while the two jobs run.
                    usageDataCollection.GetWebApplicationPageUsageInformation2(webAppS, StatusUpdater, _statusUpdateSource)
                    ' Only the summary group writes usage details at this point.
                    CommonFunctions.WriteUsageDetails(webAppS)
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetReportInformation()", "This report Report Name: " & Common.GReportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")
                End If
            End If
        End If

        ' Page Hits starts the same two jobs as the summary group but skips WriteUsageDetails.
        If (_reportName = "Page Hits" And Common.IISLogBasedUsageReport = True) Then
            If Common.CheckIISLogUsageSettings() = True Then
                Common.GReportName = Me._reportName
                Common.GReportURL = _targetUrl
                Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(webAppS, Nothing, Nothing)

                webS = New SPSite(_targetUrl).OpenWeb
                WorkerResult = Me.ReportWorker.BeginInvoke(webS, Nothing, Nothing)

                Dim usagePath As New WebApplicationReport
                usagePath.GetWebApplicationPageUsageInformation2(webAppS, StatusUpdater, _statusUpdateSource)
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetReportInformation()", "This report Report Name: " & Common.GReportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")
            End If
        End If

        ' The monthly reports follow the same start sequence as Page Hits.
        If (_reportName = "Page Hits - Monthly Usage" Or _reportName = "Site Hits Summary - Monthly Usage" Or _reportName = "Site Visitors - Monthly Usage") Then
            If (Common.IISLogBasedUsageReport = True) Then
                If Common.CheckIISLogUsageSettings() = True Then
                    Common.GReportName = Me._reportName
                    Common.GReportURL = _targetUrl
                    Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(webAppS, Nothing, Nothing)

                    webS = New SPSite(_targetUrl).OpenWeb
                    WorkerResult = Me.ReportWorker.BeginInvoke(webS, Nothing, Nothing)

                    Dim usagePath As New WebApplicationReport
                    usagePath.GetWebApplicationPageUsageInformation2(webAppS, StatusUpdater, _statusUpdateSource)

                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetReportInformation()", "This report Report Name: " & Common.GReportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")
                End If
            End If
        End If

        If PerformCancel() Then Return

        ' A scope of 1 walks every site collection in the web application; any other value
        ' processes only the site at _targetUrl.
        If (_reportScope = 1) Then

            If (Not (webAppS Is Nothing)) Then
                Dim siteColls As SPSiteCollection = webAppS.Sites
                ' For page-hit and monthly reports: wait for both jobs, write the initial page-hit
                ' rows, process each site collection, clear the URL list, then drop the page-hits
                ' table.
                If (Me._reportName = "Page Hits" Or Me._reportName = "Page Hits - Monthly Usage" Or Me._reportName = "Site Hits Summary - Monthly Usage" Or Me._reportName = "Site Visitors - Monthly Usage") Then
                    Me.ReportWorker.EndInvoke(WorkerResult)

                    Common.populateWebUrlsInvoker.EndInvoke(Common.populateWebUrlsResult)
                    WritePageHitsInitial(webS, Common.ListOfUrlToCalculateData)
                    If (Not (siteColls Is Nothing)) Then
                        ' Reverse enumerates the site collections from last to first.
                        For Each site As SPSite In CType(siteColls, IEnumerable(Of SPSite)).Reverse

                            ' The Using disposes each root web, and the site itself is disposed
                            ' right after.
                            Using web As SPWeb = site.RootWeb
                                ' On cancel the remaining site collections are skipped but
                                ' still disposed, and the list clear and the table drop below
                                ' still run.
                                If Not PerformCancel() Then
                                    ' Permissions are checked on each root web before its report
                                    ' rows are written.
                                    Me.CheckSitePermissions(web)
                                    Me.ProcessWebReport(web)
                                End If
                            End Using
                            site.Dispose()
                            Siteurl = ""
                            PrimaryHitsCountForSiteDetailsFromSiteCollection = Nothing
                        Next
                        ' Emptied so the next report does not start with these URLs.
                        Common.ListOfUrlToCalculateData.Clear()
                        siteColls = Nothing
                    End If
                    Using conp1 As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                        ' The table name is the prefix plus the task suffix; for example, a
                        ' TaskTableName of "_42" gives "UsagePageHitsTable_42".
                        Using cmdp1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(("Drop table UsagePageHitsTable" & Common.TaskTableName & ""), conp1)
                            cmdp1.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    ' The summary group waits only on ReportWorker before writing its initial
                    ' site-hit rows.
                    If (_reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary") And Common.IISLogBasedUsageReport = True Then
                        Me.ReportWorker.EndInvoke(WorkerResult)
                        WriteSiteHitsInitial(webS, Common.ListOfUrlToCalculateData)
                    End If

                    If (Not (siteColls Is Nothing)) Then
                        ' Site collections are visited in forward order here; on cancel, Exit For
                        ' leaves the loop and the Using still disposes the root web.
                        For Each site As SPSite In siteColls
                            Using web As SPWeb = site.RootWeb
                                If PerformCancel() Then Exit For
                                Me.CheckSitePermissions(web)
                                Me.ProcessWebReport(web)
                            End Using
                            site.Dispose()
                            Siteurl = ""
                            PrimaryHitsCountForSiteDetailsFromSiteCollection = Nothing
                        Next

                        siteColls = Nothing
                    End If

                End If
                webAppS = Nothing
            End If
        Else
            ' Both objects are disposed when the block ends, including on the early Return after a
            ' cancel.
            Using rootSite As New SPSite(_targetUrl), rootWeb As SPWeb = rootSite.OpenWeb()
                If PerformCancel() Then Return
                Me.CheckSitePermissions(rootWeb)
                ' WorkerResult is set only if a job was started above; And evaluates both sides,
                ' then the same wait, write, clear and drop sequence runs for the root web alone.
                If Not WorkerResult Is Nothing And (_reportName = "Page Hits" Or _reportName = "Page Hits - Monthly Usage" Or _reportName = "Site Hits Summary - Monthly Usage" Or _reportName = "Site Visitors - Monthly Usage") Then
                    Me.ReportWorker.EndInvoke(WorkerResult)
                    Common.populateWebUrlsInvoker.EndInvoke(Common.populateWebUrlsResult)
                    WritePageHitsInitial(rootWeb, Common.ListOfUrlToCalculateData)
                    ProcessWebReport(rootWeb)
                    Common.ListOfUrlToCalculateData.Clear()
                    Using conp1 As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                        Using cmdp1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(("Drop table UsagePageHitsTable" & Common.TaskTableName & ""), conp1)
                            cmdp1.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    If (_reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary") And Common.IISLogBasedUsageReport = True Then
                        Me.ReportWorker.EndInvoke(WorkerResult)
                        WriteSiteHitsInitial(webS, Common.ListOfUrlToCalculateData)
                    End If

                    ' For every other report name, ProcessWebReport is called once on the root
                    ' web.
                    ProcessWebReport(rootWeb)
                End If
            End Using
        End If

        If PerformCancel() Then Return

        ' The site-hits table is dropped after both scope paths, for the summary group only.
        If (_reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary") And Common.IISLogBasedUsageReport = True Then
            Using conp1 As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                Using cmdp1 As SqlClient.SqlCommand = New SqlClient.SqlCommand("Drop table UsageSiteHitsTable" & Common.TaskTableName & " ", conp1)
                    cmdp1.ExecuteNonQuery()
                End Using
            End Using
        End If
        ' The column totals run on a table named after the report; for example, "Site Visitors -
        ' Monthly Usage" with a suffix of "_42" uses "SiteVisitorsMonthlyUsage_42".
        If (_reportName = "Page Hits - Monthly Usage" Or _reportName = "Site Visitors - Monthly Usage" Or _reportName = "Site Hits Summary - Monthly Usage") Then
            If Common.CheckIISLogUsageSettings() = True Then
                If (_reportName = "Page Hits - Monthly Usage") Then
                    CommonFunctions.CalculateColumnSum("PageHitsMonthlyUsage" & Common.TaskTableName)
                ElseIf (_reportName = "Site Visitors - Monthly Usage") Then
                    CommonFunctions.CalculateColumnSum("SiteVisitorsMonthlyUsage" & Common.TaskTableName)
                ElseIf (_reportName = "Site Hits Summary - Monthly Usage") Then
                    CommonFunctions.CalculateColumnSum("SiteHitsSummaryMonthlyUsage" & Common.TaskTableName)
                End If
            End If
        End If
        RetainedColumns.Clear()
        'logic for Adding site usage summary data after calculating 
        If (_reportName = "Site Usage Summary") And Common.CheckIISLogUsageSettings() = True Then
            ' Reads the per-key dictionaries filled during the traversal, so it must run after it.
            SaveSiteSummary()
        End If
        ' webS is set only when a job was started; its SPSite is taken before the web is disposed
        ' so that both can be released.
        If webS IsNot Nothing Then
            Dim ownerSite As SPSite = webS.Site
            webS.Dispose()
            ownerSite.Dispose()
        End If
        Return
' The log entry holds Err.Number, Err.Description and the target URL, separated by tabs; Resume
' Next continues after the failing statement.
ExceptionErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSiteReportData()", Err.Number & vbTab & Err.Description & vbTab & _targetUrl)
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds up each dictionary into one row labelled "Total"; for example, sub-web counts of 2 and
    ''' 3 give 5. The row is saved through the adapter and the dictionaries are then released.
    ''' </summary>
    Private Sub SaveSiteSummary()
        Dim dr As DataRow = _reportTable.NewRow
        Dim subWebs As Long = 0
        For Each v As KeyValuePair(Of String, Long) In _subWebCounts
            subWebs += v.Value
        Next
        Dim totalHits As Long = 0
        For Each v As KeyValuePair(Of String, Long) In TotalHitsByUrl
            totalHits += v.Value
        Next
        Dim storage As Double = 0.0
        For Each v As KeyValuePair(Of String, Double) In StorageMbByUrl
            storage += v.Value
        Next
        Dim visitors As Long = 0
        For Each v As KeyValuePair(Of String, Long) In VisitorCounts
            visitors += v.Value
        Next
        Dim lists As Long = 0
        For Each v As KeyValuePair(Of String, Long) In ListCounts
            lists += v.Value
        Next
        Dim listItems As Long = 0
        For Each v As KeyValuePair(Of String, Long) In ListItemCounts
            listItems += v.Value
        Next
        Dim pageViews As Long = 0
        For Each v As KeyValuePair(Of String, Long) In _pageViewCounts
            pageViews += v.Value
        Next

        dr("Number of lists") = lists
        dr("Number of list items") = listItems
        dr("Number of sub-webs") = subWebs
        dr("Storage (MB)") = storage
        dr("Total Hits") = totalHits
        dr("Total Page Views") = pageViews
        ' Read as the number of unique users, which holds only if the list has no duplicates;
        ' three entries give "3 Unique Users".
        Dim userCount As Long = VisitedUsers.Count
        dr("User") = "" & userCount.ToString() & " Unique Users"
        ' The first column holds the row label.
        dr(0) = "Total"
        _reportTable.Rows.Add(dr)
        dr = Nothing
        ' Sends the newly added row to the database through the adapter's commands.
        _reportAdapter.Update(_reportTable)
        VisitedUsers = Nothing
        TotalHitsByUrl = Nothing
        ListItemCounts = Nothing
        ListCounts = Nothing
        StorageMbByUrl = Nothing
        _subWebCounts = Nothing
        VisitorCounts = Nothing
    End Sub

    ''' <summary>
    ''' Walks a web and its sub-webs depth first: it checks permissions, posts a status message,
    ''' writes the web's rows, then recurses into each child. Errors are logged with the web's URL
    ''' and execution resumes.
    ''' </summary>
    Private Sub GetSiteSummaryInformation2(ByVal webS As SPWeb)
        On Error GoTo ExceptionErrorHandler

        If PerformCancel() Then Return

        Me.CheckSitePermissions(webS)
        ' IIf evaluates both arguments; the message shows the title, or the URL when the title is
        ' empty.
        Me.RaiseStatusEvent("Retrieving " & Me._reportName & " information for '" & IIf(webS.Title.ToString() <> "", webS.Title, webS.Url) & "'", 0)
        ProcessWebReport(webS)
        If (webS.Webs.Count > 0) Then
            For Each subweb As SPWeb In webS.Webs
                GetSiteSummaryInformation2(subweb)
                ' Each child is disposed only after its whole subtree is processed, so it stays
                ' open while its descendants are visited.
                subweb.Dispose()
            Next
        End If


        Return

ExceptionErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteSummaryInformation()", Err.Number & vbTab & Err.Description & vbTab & webS.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Dispatches to one writer per report name; a name with no matching Case writes nothing, and
    ''' any exception from a writer ends the call here without reaching the caller.
    ''' </summary>
    Private Sub ProcessWebReport(ByVal webS As SPWeb, Optional ByRef PerformAuditQueryLog As Boolean = False)
        Try

            Select Case _reportName
                Case "Site Summary"
                    WriteSiteSummaryRow(webS)
                Case "Site Settings"
                    WriteSiteSettingsRow(webS)
                Case "Site Security"
                    WriteSiteSecurityRow(webS)
                Case "Page Hits"
                    WritePageHitsInfo(webS)
                Case "Page Hits - Monthly Usage"
                    WriteMonthlyPageHitsInfo(webS)
                Case "Site Visitors - Monthly Usage"
                    WriteMonthlySiteVisitorsToDb(webS)
                Case "Site Hits Summary - Monthly Usage"
                    WriteMonthlySummary(webS)
                Case "Site Visitors"
                    WriteSiteVisitorsInfoIntoDB2(webS)
                Case "Site Hits Summary"
                    WriteSiteHitsSummary(webS)
                Case "Site Content Types"
                    WriteContentTypeRows(webS)
                Case "Site Columns"
                    WriteSiteColumnsInfo(webS)
                Case "Site Group Settings"
                    WriteSiteGroupsAndUsers(webS)
                Case "Site Permissions"
                    ' PerformAuditQueryLog is passed ByRef only to this writer, so a change it
                    ' makes reaches the caller's variable.
                    WriteSitePermissions(webS, PerformAuditQueryLog)
                Case "Invited Users - Feature Status"
                    ProcessWebPermissions(webS)
                Case "Site Permission Levels"
                    WriteSitePermissionLevels(webS)
                Case "Content Alerts"
                    WriteSiteAlertsToDb(webS)
                Case "List Templates"
                    WriteListTemplatesToDb(webS)
                Case "Site Templates"
                    WriteSiteTemplatesToDb(webS)
                Case "Web Parts"
                    WriteSiteWebPartsInfo(webS)
                Case "Web Pages"
                    WriteWebPagesInfo(webS)
                Case "Web Parts Utilization"
                    WriteWebPartsUtilizationToDb(webS)
                Case "Recycle Bin Summary"
                    WriteRecycleBinSummaryToDb(webS)
                Case "Site Features"
                    CollectWebFeatures(webS)
                Case "Site Activity"
                    ProcessWebActivity(webS)
                Case "Site Usage Summary"
                    SaveUsageReport(webS)
                Case "Regional Settings"
                    WriteRegionalSettings(webS)
                Case "Site Workflows"
                    CollectWorkflows(webS)
                Case "Effective Permissions of sites"
                    GetSitePermissionsInformation3(webS)
                Case "Site Collection Inventory"
                    WriteSiteCollectionInventory(webS)
                Case "Site Inventory"
                    WriteSiteInventory(webS)
            End Select

        Catch ex As Exception
        End Try

    End Sub

End Class
