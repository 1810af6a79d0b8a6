' Gathers the data for one site-usage report run and sends the per-site work to the report
' writers. CollectSiteReportData3 reads the usage settings. For IIS-log-based usage reports it
' starts two background delegate calls and collects page usage. It then walks every site
' collection of the web application (scope 1) or processes only the site at _siteUrl, waits on the
' background calls, and drops the per-task scratch tables afterward. ProcessSiteReport maps the
' report name to one writer for each SPWeb, and SaveSummaryRow appends a totals row for Site Usage
' Summary. Cancellation is polled between steps and jumps to ReleaseWeb, which disposes the web
' opened for the background collection.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

#Region "Declaration"

#End Region

#Region "CollectSiteReportData"

    ''' <summary>
    ''' Runs under On Error GoTo, so any runtime error is logged with the site URL by ErrorHandler.
    ''' Execution then resumes at the statement after the failing one, so one failing step does not
    ''' stop the rest of the collection.
    ''' </summary>
    Private Sub CollectSiteReportData3()
        Dim currentWebUrl As String = ""
        Dim currentWeb As SPWeb = Nothing
        Dim currentWebApp As SPWebApplication
        Dim currentSPWeb As SPWebCollection
        Dim issuspendUsage As Boolean
        On Error GoTo ErrorHandler
        issuspendUsage = False
        UpdateProgressStatus2("Working on '" & _siteUrl & "'", 0)
        ' Called before any branch below tests Common.IISLogBasedUsageReport.
        CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)

        If NeedToCancelReportDataCollection2() Then Exit Sub
        currentWebApp = SPWebApplication.Lookup(New System.Uri(_siteUrl))
        ' The site-level usage reports (Site Usage Summary, Site Visitors, Site Hits Summary) take
        ' this path only when IIS-log-based usage reporting is on. If
        ' Common.CheckIISLogUsageSettings fails, the run is only logged. The next two If blocks
        ' use the same start sequence; they differ in which report names they accept, and only
        ' this block calls CommonFunctions.WriteUsageDetails.
        If (_reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary") And Common.IISLogBasedUsageReport Then
            If Common.CheckIISLogUsageSettings() Then
                ' The later scope branches choose their path from Common.GReportName, not
                ' _reportName, so these shared values are set before the background work starts.
                Common.GReportName = _reportName
                Common.GReportURL = _siteUrl
                ' Both background calls are started with BeginInvoke. Their IAsyncResult handles
                ' are kept in Common.populateWebUrlsResult and CollectResult so that EndInvoke
                ' further down can wait for them.
                Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(currentWebApp, Nothing, Nothing)
                ' The SPSite created here is reachable only through currentWeb.Site, so ReleaseWeb
                ' disposes both the web and this site.
                currentWeb = (New SPSite(_siteUrl)).OpenWeb()
                CollectResult = CollectCallback.BeginInvoke(currentWeb, Nothing, Nothing)
                Dim pageUsageReport As New WebApplicationReportCategory2
                ' Page usage is collected on this thread while the background calls run, with
                ' progress reported through ProcessStatus and _statusUpdateSource.
                pageUsageReport.GetPageUsageInformation(currentWebApp, ProcessStatus, _statusUpdateSource)
                CommonFunctions.WriteUsageDetails(currentWebApp)
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetReportInformation()", "This report Report Name: " & _reportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")
            End If
        End If
        ' Page Hits uses the same start sequence as above but does not call WriteUsageDetails.
        If _reportName = "Page Hits" And Common.IISLogBasedUsageReport Then
            If Common.CheckIISLogUsageSettings() Then
                Common.GReportName = _reportName
                Common.GReportURL = _siteUrl
                Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(currentWebApp, Nothing, Nothing)
                currentWeb = (New SPSite(_siteUrl)).OpenWeb()
                CollectResult = CollectCallback.BeginInvoke(currentWeb, Nothing, Nothing)
                Dim pageUsageReport As New WebApplicationReportCategory2
                pageUsageReport.GetPageUsageInformation(currentWebApp, ProcessStatus, _statusUpdateSource)
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetReportInformation()", "This report Report Name: " & _reportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")
            End If
        End If
        ' The three monthly reports start the same way; their column totals are computed near the
        ' end of the method.
        If (_reportName = "Page Hits - Monthly Usage" Or _reportName = "Site Hits Summary - Monthly Usage" Or _reportName = "Site Visitors - Monthly Usage") And Common.IISLogBasedUsageReport Then
            If Common.CheckIISLogUsageSettings() Then
                Common.GReportName = _reportName
                Common.GReportURL = _siteUrl
                Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(currentWebApp, Nothing, Nothing)
                currentWeb = (New SPSite(_siteUrl)).OpenWeb()
                CollectResult = CollectCallback.BeginInvoke(currentWeb, Nothing, Nothing)
                Dim pageUsageReport As New WebApplicationReportCategory2
                pageUsageReport.GetPageUsageInformation(currentWebApp, ProcessStatus, _statusUpdateSource)
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetReportInformation()", "This report Report Name: " & _reportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")
            End If
        End If
        ' A cancel after the background calls were started must still wait for them and remove the
        ' scratch table before leaving.
        If NeedToCancelReportDataCollection2() Then
            ' currentWeb is set only when the asynchronous collection was started above.
            If currentWeb IsNot Nothing Then
                ' EndInvoke blocks until each background call has finished, so the table is
                ' dropped only after both are done.
                CollectCallback.EndInvoke(CollectResult)
                Common.populateWebUrlsInvoker.EndInvoke(Common.populateWebUrlsResult)
                Using sqlCn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    Dim scratchTableName As String = "UsagePageHitsTable"
                    ' The table name is a base name plus Common.TaskTableName. For example, Site
                    ' Visitors gives UsageSiteHitsTable followed by that suffix, and Page Hits or
                    ' any monthly report gives UsagePageHitsTable followed by it.
                    If _reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary" Then scratchTableName = "UsageSiteHitsTable"
                    Using sqlCmdDropTable As SqlClient.SqlCommand = New SqlCommand("Drop table " & scratchTableName & Common.TaskTableName & "", sqlCn)
                        sqlCmdDropTable.ExecuteNonQuery()
                    End Using
                End Using
            End If
            ' Skips the rest of the run, but ReleaseWeb still disposes the web opened above.
            GoTo ReleaseWeb
        End If

        ' Scope 1 covers every site collection of the web application; any other scope processes
        ' only the site at _siteUrl.
        If _reportScope = 1 Then
            If (Not currentWebApp Is Nothing) Then
                Dim siteCollection As SPSiteCollection = currentWebApp.Sites

                If Common.GReportName = "Page Hits" Or Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Then
                    ' Both background calls are awaited before MovePageHitsToUsageTable reads
                    ' Common.ListOfUrlToCalculateData. That list is cleared once all sites are
                    ' processed.
                    CollectCallback.EndInvoke(CollectResult)
                    Common.populateWebUrlsInvoker.EndInvoke(Common.populateWebUrlsResult)
                    MovePageHitsToUsageTable(currentWeb, Common.ListOfUrlToCalculateData)
                    If Not (siteCollection Is Nothing) Then
                        ' Visits site collections from the last index down to 0. Each SPSite taken
                        ' from the collection is disposed after its root web is handled, including
                        ' when cancellation exits the loop early.
                        For index As Integer = siteCollection.Count - 1 To 0 Step -1
                            Dim indexedSite As SPSite = siteCollection(index)
                            Using spWeb As SPWeb = indexedSite.RootWeb
                                If NeedToCancelReportDataCollection2() Then
                                    indexedSite.Dispose()
                                    Exit For
                                End If

                                ' The permission check runs on each root web before its report
                                ' data is written.
                                CheckSitePermission2(spWeb)
                                ProcessSiteReport(spWeb, False)
                            End Using

                            indexedSite.Dispose()
                            currentWebUrl = ""
                            currentSPWeb = Nothing
                        Next
                        Common.ListOfUrlToCalculateData.Clear()
                        siteCollection = Nothing
                    End If
                    ' The page-hit scratch table is dropped after the loop, whether the loop
                    ' finished or was cancelled.
                    Using sqlCn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                        Using sqlCmdDropTable As SqlClient.SqlCommand = New SqlCommand("Drop table UsagePageHitsTable" & Common.TaskTableName & "", sqlCn)
                            sqlCmdDropTable.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    ' The site-level IIS reports wait only for the collection call here before
                    ' moving site hits. The URL-population call is not awaited on this path.
                    If (_reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary") And Common.IISLogBasedUsageReport Then
                        CollectCallback.EndInvoke(CollectResult)
                        MoveSiteHitsToUsageTable(currentWeb, Common.ListOfUrlToCalculateData)
                    End If

                    If Not (siteCollection Is Nothing) Then
                        ' Same per-site processing as the indexed loop above, but it enumerates
                        ' the collection in its own order.
                        For Each spSite As SPSite In siteCollection
                            Using spWeb As SPWeb = spSite.RootWeb
                                If NeedToCancelReportDataCollection2() Then
                                    spSite.Dispose()
                                    Exit For
                                End If

                                CheckSitePermission2(spWeb)
                                ProcessSiteReport(spWeb, False)
                            End Using

                            spSite.Dispose()
                            currentWebUrl = ""
                            currentSPWeb = Nothing
                        Next

                        siteCollection = Nothing
                    End If
                End If
                currentWebApp = Nothing
            End If

        Else
            ' The site and web opened here are disposed when the Using block ends. This is
            ' separate from currentWeb, which was opened from the same URL for the background
            ' collection.
            Using singleSite As SPSite = New SPSite(_siteUrl), spWeb As SPWeb = singleSite.OpenWeb()
                If Common.GReportName = "Page Hits" Or Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Then
                    CollectCallback.EndInvoke(CollectResult)
                    Common.populateWebUrlsInvoker.EndInvoke(Common.populateWebUrlsResult)
                    ' Jumping out of the Using block still disposes singleSite and spWeb before
                    ' ReleaseWeb runs.
                    If NeedToCancelReportDataCollection2() Then GoTo ReleaseWeb
                    MovePageHitsToUsageTable(spWeb, Common.ListOfUrlToCalculateData)
                    ProcessSiteReport(spWeb, False)
                    Common.ListOfUrlToCalculateData.Clear()
                    Using sqlCn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                        Using sqlCmdDropTable As SqlClient.SqlCommand = New SqlCommand("Drop table UsagePageHitsTable" & Common.TaskTableName & "", sqlCn)
                            sqlCmdDropTable.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    If (_reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary") And Common.IISLogBasedUsageReport Then
                        CollectCallback.EndInvoke(CollectResult)
                        ' Passes currentWeb, the web handed to the background collection, not the
                        ' spWeb of this Using block.
                        MoveSiteHitsToUsageTable(currentWeb, Common.ListOfUrlToCalculateData)
                    End If
                    If NeedToCancelReportDataCollection2() Then GoTo ReleaseWeb
                    ' issuspendUsage starts as False and is passed ByRef; only the permissions and
                    ' invited-users writers receive it.
                    ProcessSiteReport(spWeb, issuspendUsage)
                End If
            End Using
        End If
        If NeedToCancelReportDataCollection2() Then GoTo ReleaseWeb
        ' The site-hits scratch table used by the site-level IIS reports is dropped here, after
        ' either scope has finished.
        If (_reportName = "Site Usage Summary" Or _reportName = "Site Visitors" Or _reportName = "Site Hits Summary") And Common.IISLogBasedUsageReport Then
            Using sqlCn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                Using sqlCmdCreateTable As SqlClient.SqlCommand = New SqlCommand("Drop table UsageSiteHitsTable" & Common.TaskTableName & " ", sqlCn)
                    sqlCmdCreateTable.ExecuteNonQuery()
                End Using
            End Using
        End If

        ' Monthly reports get column totals on their task-specific table. For example, Page Hits -
        ' Monthly Usage sums the columns of PageHitsMonthlyUsage followed by Common.TaskTableName.
        If _reportName = "Page Hits - Monthly Usage" Or _reportName = "Site Visitors - Monthly Usage" Or _reportName = "Site Hits Summary - Monthly Usage" Then
            If _reportName = "Page Hits - Monthly Usage" Then
                CommonFunctions.CalculateColumnSum("PageHitsMonthlyUsage" & Common.TaskTableName)
            ElseIf _reportName = "Site Visitors - Monthly Usage" Then
                CommonFunctions.CalculateColumnSum("SiteVisitorsMonthlyUsage" & Common.TaskTableName)
            ElseIf _reportName = "Site Hits Summary - Monthly Usage" Then
                CommonFunctions.CalculateColumnSum("SiteHitsSummaryMonthlyUsage" & Common.TaskTableName)
            End If
        End If
        ' Cleared at the end of each run so its entries do not carry into the next collection.
        _knownColumns.Clear()

        If _reportName = "Site Usage Summary" Then
            ' The totals row is added only for Site Usage Summary, after all sites have been
            ' processed.
            SaveSummaryRow()

        End If
ReleaseWeb:
        ' Reached on normal completion and on every cancellation jump. The site is read from the
        ' web before the web is disposed, because that SPSite was never stored anywhere else.
        If currentWeb IsNot Nothing Then
            Dim openedSite As SPSite = currentWeb.Site
            currentWeb.Dispose()
            openedSite.Dispose()
            currentWeb = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' Logs the error number, description and site URL, then resumes at the statement after the
        ' one that failed.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSiteReportData()", Err.Number & vbTab & Err.Description & vbTab & _siteUrl)
        Resume Next

    End Sub
#End Region

    ''' <summary>
    ''' Builds one row labelled Total by summing the values of each per-site dictionary; for
    ''' example, SubwebCounts entries of 3 and 2 give 5 sub-webs. It then adds the row to
    ''' _reportTable and saves the table through _reportAdapter.Update. Empty dictionaries give
    ''' totals of 0.
    ''' </summary>
    Private Sub SaveSummaryRow()
        Dim row As DataRow = _reportTable.NewRow
        Dim totalSubWebCount As Long
        totalSubWebCount = 0
        For Each WebUrlCount As KeyValuePair(Of String, Long) In SubwebCounts
            totalSubWebCount += WebUrlCount.Value
        Next
        Dim totalSiteHit As Long
        totalSiteHit = 0
        For Each siteHitCount As KeyValuePair(Of String, Long) In TotalHitCounts
            totalSiteHit += siteHitCount.Value
        Next
        Dim totalPageViews As Long
        totalPageViews = 0
        For Each siteHitCount As KeyValuePair(Of String, Long) In PageViewCounts
            totalPageViews += siteHitCount.Value
        Next
        ' Storage is summed as Double, so fractional megabyte values are kept.
        Dim totalStorageSpace As Double
        totalStorageSpace = 0
        For Each storageSpaceCount As KeyValuePair(Of String, Double) In StorageSizes
            totalStorageSpace += storageSpaceCount.Value
        Next
        Dim totalItemCount As Long
        totalItemCount = 0
        For Each listItemCount As KeyValuePair(Of String, Long) In ListItemCounts
            totalItemCount += listItemCount.Value
        Next
        Dim totalListCount As Long
        totalListCount = 0
        For Each listCount As KeyValuePair(Of String, Long) In ListCounts
            totalListCount += listCount.Value
        Next
        Dim totalVisitedUser As Long
        totalVisitedUser = 0
        For Each taotalVistedUser As KeyValuePair(Of String, Long) In VisitedUserCounts
            totalVisitedUser += taotalVistedUser.Value
        Next
        row("Number of lists") = totalListCount
        row("Number of list items") = totalItemCount
        row("Number of sub-webs") = totalSubWebCount
        row("Storage (MB)") = totalStorageSpace
        row("Total Hits") = totalSiteHit
        row("Total Page Views") = totalPageViews
        ' The visited-user column holds the number of entries in VisitedUsers, written as a
        ' string.
        Dim count As Long = VisitedUsers.Count
        row("Number of visited users") = count.ToString()
        ' Column 0 holds the row label, which marks this row as the grand total.
        row(0) = "Total"
        _reportTable.Rows.Add(row)
        row = Nothing
        _reportAdapter.Update(_reportTable)
    End Sub

    ''' <summary>
    ''' Calls the single writer that matches _reportName for the given web; a name with no Case does
    ''' nothing. Any exception from a writer is caught and dropped, so the site loops in
    ''' CollectSiteReportData3 go on to the next site. isSuspended is passed only to the Site
    ''' Permissions and Invited Users writers.
    ''' </summary>
    Private Sub ProcessSiteReport(ByVal spWeb As SPWeb, Optional ByRef isSuspended As Boolean = False)
        Try
            Select Case _reportName

                Case "Site Summary"
                    WriteSiteSummaryInfo(spWeb)

                Case "Site Settings"
                    WriteSiteSettingsToDb(spWeb)

                Case "Site Security"
                    WriteSiteSecurityToDb(spWeb)

                Case "Page Hits"
                    WritePageHitsToDatabase(spWeb)

                Case "Page Hits - Monthly Usage"
                    WriteMonthlyPageHits(spWeb)

                Case "Site Visitors - Monthly Usage"
                    WriteMonthlySiteVisitorsInfo(spWeb)

                Case "Site Hits Summary - Monthly Usage"
                    WriteMonthlySummary(spWeb)

                Case "Site Visitors"
                    WriteSiteVisitorsInfoIntoDB(spWeb)

                Case "Site Hits Summary"
                    WriteSiteHitsSummaryInfoIntoDB(spWeb)

                Case "Site Content Types"
                    WriteSiteContentTypesInfoIntoDB(spWeb)

                Case "Site Columns"
                    WriteSiteColumnsInfoIntoDB(spWeb)
                Case "Site Group Settings"
                    WriteSiteGroupsAndUsers(spWeb)

                ' isSuspended is passed on ByRef, so a value the writer assigns flows back to the
                ' caller's variable.
                Case "Site Permissions"
                    WriteSitePermissionsInfoIntoDB(spWeb, isSuspended)

                Case "Invited Users - Feature Status"
                    WriteSiteInvitedUsers(spWeb, isSuspended)

                Case "Site Permission Levels"
                    WriteSitePermissionLevelsInfoIntoDB(spWeb)

                Case "Content Alerts"
                    WriteSiteAlerts(spWeb)

                Case "List Templates"
                    WriteListTemplatesInfo(spWeb)

                Case "Site Templates"
                    WriteSiteTemplatesInfo(spWeb)

                Case "Web Parts"
                    WriteSiteWebPartsInfoIntoDB(spWeb)

                Case "Web Pages"
                    WriteWebPagesInfo(spWeb)

                Case "Web Parts Utilization"
                    WriteWebPartsUtilization(spWeb)

                Case "Recycle Bin Summary"
                    WriteRecycleBinSummaryToDb(spWeb)

                Case "Site Features"
                    GetSiteFeaturesFromWeb(spWeb)

                Case "Site Activity"
                    WriteSiteActivities(spWeb)

                Case "Regional Settings"
                    WriteSiteRegionalSettingsInfoIntoDB(spWeb)

                Case "Site Usage Summary"
                    WriteSiteUsageInfo(spWeb)

                Case "Site Collection Inventory"
                    WriteSiteCollectionInventory(spWeb)

                Case "Site Inventory"
                    WriteSiteInventory(spWeb)

                Case "Site Workflows"
                    CollectWorkflows(spWeb)

                Case "Effective Permissions of sites"
                    GetSitePermissionsInformation3(spWeb)

            End Select
        Catch ex As Exception
        End Try
    End Sub
End Class
