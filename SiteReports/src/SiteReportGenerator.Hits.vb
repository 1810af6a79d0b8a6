' Builds site hit and visitor report data in SQL Server from SharePoint webs, steered by the
' shared _reportScope, _reportName, _targetUrl and DbConnection. GetSiteVisitorsInformation2 and
' GetSiteHitsSummaryInformation2 pick the webs: scope 1 walks every web of every site collection
' in the web application found from _targetUrl and passes on only root webs, while other scopes
' open the single site at _targetUrl and update the progress counters. ProcessMonthlyPageHitsInfo2
' loads a hits table per web, remembers its name per URL and descends into sub webs for scopes 1
' and 2. PopulateMonthlyHitsTable appends one such table to SiteMonthlyHitsTable, and
' CalculateSiteHitsSummary2 then collapses those rows into grouped sums. Failures are logged and
' not raised, so callers carry on.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Copies the rows of the given hits table into SiteMonthlyHitsTable, adding any missing columns first
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PopulateMonthlyHitsTable(ByVal tableName As String)
        ' Starts as an empty table rather than Nothing, so the Finally block has something to
        ' dispose even when the query fails.
        Dim sourceTable As New DataTable()
        Dim bulkCopy As SqlBulkCopy = Nothing
        Try
            bulkCopy = New SqlBulkCopy(DbConnection)
            ' Reads every row of the caller's table; its columns decide which columns are mapped
            ' and which are added to the destination.
            sourceTable = Pelvera.PELMEDOR.Data.OpenQuery("Select * from " & tableName, DbConnection, "", False)
            bulkCopy.DestinationTableName = "SiteMonthlyHitsTable"
            Dim existingColumns As New Dictionary(Of String, String)()
            ' Reads the destination's column names once, so that only the columns it lacks are
            ' altered in the loop below.
            Dim columnQuery As New SqlCommand("SELECT COLUMN_NAME,DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'SiteMonthlyHitsTable'", DbConnection)
            Using reader As SqlDataReader = columnQuery.ExecuteReader()
                While reader.Read()
                    If reader.GetString(0) IsNot Nothing Then
                        ' The dictionary compares keys case-sensitively, so a source column that
                        ' differs from an existing column only in letter case counts as missing.
                        existingColumns.Add(reader.GetString(0), reader.GetString(1))
                    End If
                End While
            End Using
            ' Adds any source column the destination lacks before the copy. Each source column
            ' is mapped by name, so the source column order need not match the destination.
            For Each column As DataColumn In sourceTable.Columns
                ' A mapping is added for every source column, including ones the destination
                ' already has.
                bulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                If Not existingColumns.ContainsKey(column.ColumnName) Then
                    ' Integer becomes Int, DateTime becomes datetime, and any other .NET type,
                    ' such as Long or Boolean, becomes nvarchar(MAX).
                    Dim sqlType As String = "nvarchar(MAX)"
                    If column.DataType Is GetType(Integer) Then
                        sqlType = "Int"
                    ElseIf column.DataType Is GetType(DateTime) Then
                        sqlType = "datetime"
                    End If
                    ' A failed ALTER is logged and the loop goes on; the copy is still tried, and
                    ' an error it raises is caught by the outer handler.
                    Try
                        Dim alterCommand As New SqlCommand("ALTER TABLE [SiteMonthlyHitsTable] ADD [" & column.ColumnName & "]" & sqlType, DbConnection)
                        alterCommand.ExecuteNonQuery()
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "InsertSubSitesUsageHitsIntoDB()-sqlCopy Adding the Missing column-" & column.ColumnName)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "InsertSubSitesUsageHitsIntoDB()-sqlCopy Adding the Missing column failed-" & ex.Message)
                    End Try
                End If
            Next
            ' An empty source writes nothing, so SiteMonthlyHitsTable keeps its rows, though
            ' missing columns may already have been added.
            If sourceTable IsNot Nothing AndAlso sourceTable.Rows.Count > 0 Then
                ' Tables of 1000 rows or fewer go in a single batch; 2500 rows, for example, go in
                ' batches of 1000, 1000 and 500.
                If sourceTable.Rows.Count > 1000 Then
                    bulkCopy.BatchSize = 1000
                End If
                bulkCopy.WriteToServer(sourceTable)
            End If
        Catch ex As Exception
            ' The error is only logged, so the caller goes on to its next table.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "PopulateAllMonthlyHitsTableEntries()-sqlCopy from: ", ex.Message)
        Finally
            ' Runs whether or not the copy succeeded and releases both the in-memory table and the
            ' bulk copy object.
            If sourceTable IsNot Nothing Then
                sourceTable.Dispose()
                sourceTable = Nothing
            End If
            If bulkCopy IsNot Nothing Then
                bulkCopy.Close()
                bulkCopy = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sums the monthly hits per site and replaces the rows of SiteMonthlyHitsTable with the summary
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CalculateSiteHitsSummary2()
        ' These start as Nothing so that both Finally blocks can test them before disposing.
        Dim builder As SqlCommandBuilder
        Dim adapter As SqlDataAdapter
        Dim schemaTable As DataTable
        schemaTable = Nothing
        adapter = Nothing
        builder = Nothing
        Dim selectQuery As String
        Dim selectColumns As String = ""
        Dim groupByColumns As String = ""
        selectQuery = ""
        Try
            Try
                ' All work depends on the table existing; when it does not, the method returns
                ' without changes.
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(DbConnection, "SiteMonthlyHitsTable", "CalculateListHitsSummary()") Then
                    ' Removing the page-level columns first keeps them from splitting the groups,
                    ' so the rows left after grouping are per site rather than per page.
                    Pelvera.PELMEDOR.Data.ExecuteQuery("ALTER TABLE SiteMonthlyHitsTable DROP COLUMN [Page URL]", DbConnection, "")
                    Pelvera.PELMEDOR.Data.ExecuteQuery("ALTER TABLE SiteMonthlyHitsTable DROP COLUMN [Last Accessed Date]", DbConnection, "")
                    ' The WHERE 1=2 filter returns no rows, so the Fill below loads only the
                    ' column schema.
                    adapter = New SqlDataAdapter("SELECT * FROM SiteMonthlyHitsTable WHERE 1=2", DbConnection)
                    builder = New SqlCommandBuilder(adapter)
                    adapter.InsertCommand = builder.GetInsertCommand()
                    schemaTable = New DataTable()
                    adapter.Fill(schemaTable)
                    Try
                        Dim columnName As String = ""
                        For Each column As DataColumn In schemaTable.Columns
                            columnName = column.ColumnName
                            ' These two names are skipped here as well, so they stay out of the
                            ' summary even if they are still in the schema.
                            If Not (columnName = "Last Accessed Date" Or columnName = "Page URL") Then
                                columnName = "[" & columnName & "]"
                                ' Int32 columns are summed and every other column becomes a group
                                ' key. Schema [Site URL], [Hits] (int), [Month] gives SELECT [Site
                                ' URL],sum([Hits]) as [Hits],[Month] FROM SiteMonthlyHitsTable
                                ' GROUP BY [Site URL],[Month].
                                If column.DataType.ToString() = "System.Int32" Then
                                    selectColumns = selectColumns & "sum(" & columnName & ") as " & columnName & ","
                                Else
                                    selectColumns = selectColumns & columnName & ","
                                    groupByColumns = groupByColumns & columnName & ","
                                End If
                            End If
                            columnName = ""
                        Next
                        ' Each column was appended with a trailing comma, so the last one is
                        ' trimmed before the lists are used.
                        If selectColumns.EndsWith(",") Then
                            selectColumns = selectColumns.Remove(selectColumns.Length - 1)
                        End If
                        If groupByColumns.EndsWith(",") Then
                            groupByColumns = groupByColumns.Remove(groupByColumns.Length - 1)
                        End If
                        groupByColumns = " GROUP BY " & groupByColumns
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "Creating Site Hits Summary columns", ex.Message)
                    Finally
                        ' Releases the schema objects once the column lists are built; they are
                        ' set to Nothing so the outer Finally does not dispose them again.
                        If adapter IsNot Nothing Then
                            adapter.Dispose()
                            adapter = Nothing
                        End If
                        If schemaTable IsNot Nothing Then
                            schemaTable.Dispose()
                            schemaTable = Nothing
                        End If
                    End Try
                    Dim summaryTable As DataTable
                    Dim summaryRead As Boolean = False
                    summaryTable = Nothing
                    selectQuery = " SELECT " & selectColumns & " FROM SiteMonthlyHitsTable" & groupByColumns
                    ' The summary is read into memory before the table is cleared, so the grouped
                    ' rows survive the delete below.
                    summaryTable = Pelvera.PELMEDOR.Data.OpenQuery(selectQuery, DbConnection, "CalculateHitsSummary()", summaryRead)
                    If summaryRead Then
                        ' The old rows are deleted only when summaryRead is True after the query,
                        ' leaving the table to hold the summary alone.
                        Pelvera.PELMEDOR.Data.ExecuteQuery("Delete from SiteMonthlyHitsTable", DbConnection, "")
                    End If
                    If summaryTable IsNot Nothing Then
                        If summaryTable.Rows.Count > 0 Then
                            ' No column mappings are added, so the copy maps by position; the
                            ' summary keeps the table's own column order, and the positions line
                            ' up.
                            Dim bulkCopy As New SqlBulkCopy(DbConnection)
                            If summaryTable.Rows.Count > 1000 Then
                                bulkCopy.BatchSize = 1000
                            End If
                            bulkCopy.DestinationTableName = "SiteMonthlyHitsTable"
                            Dim existingColumns As New Dictionary(Of String, String)()
                            Dim columnQuery As New SqlCommand("SELECT COLUMN_NAME,DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'SiteMonthlyHitsTable'", DbConnection)
                            Using reader As SqlDataReader = columnQuery.ExecuteReader()
                                While reader.Read()
                                    If reader.GetString(0) IsNot Nothing Then
                                        existingColumns.Add(reader.GetString(0), reader.GetString(1))
                                    End If
                                End While
                            End Using
                            ' Adds any summary column the table lacks, with the same type rules as
                            ' in PopulateMonthlyHitsTable.
                            For Each column As DataColumn In summaryTable.Columns
                                If Not existingColumns.ContainsKey(column.ColumnName) Then
                                    Dim sqlType As String = "nvarchar(MAX)"
                                    If column.DataType Is GetType(Integer) Then
                                        sqlType = "Int"
                                    ElseIf column.DataType Is GetType(DateTime) Then
                                        sqlType = "datetime"
                                    End If
                                    Try
                                        Dim alterCommand As New SqlCommand("ALTER TABLE [SiteMonthlyHitsTable] ADD [" & column.ColumnName & "]" & sqlType, DbConnection)
                                        alterCommand.ExecuteNonQuery()
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CalculateSiteHitsSummary()-sqlCopy Adding the Missing column-" & column.ColumnName)
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CalculateSiteHitsSummary()-sqlCopy Adding the Missing column failed-" & ex.Message)
                                    End Try
                                End If
                            Next
                            ' Writes one row per group back into the emptied table.
                            bulkCopy.WriteToServer(summaryTable)
                            bulkCopy.Close()
                            bulkCopy = Nothing
                        End If
                        summaryTable.Dispose()
                        summaryTable = Nothing
                    End If
                End If
            Catch ex As Exception
                ' Logs any failure of the summary step; the outer Finally still releases the
                ' schema objects.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GerSiteHitsSummaryCalculation()-Single Site", ex.Message)
            End Try
        Finally
            ' Covers the case where an exception skipped the inner Finally.
            If adapter IsNot Nothing Then
                adapter.Dispose()
                adapter = Nothing
            End If
            If schemaTable IsNot Nothing Then
                schemaTable.Dispose()
                schemaTable = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads the monthly page hits of the web and, for wider scopes, of its sub webs
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessMonthlyPageHitsInfo2(ByVal web As SPWeb, ByVal isTopLevel As Boolean)
        ' With Resume Next, a failing statement is logged and execution goes on with the next one,
        ' so one bad web does not stop the walk.
        On Error GoTo L0
        Dim hitsMode As Integer
        Dim tableName As String
        Dim collector As CommonFunctions2.SiteHitsCollector
        Dim subWebs As SPWebCollection
        Dim subWeb As SPWeb
        If web IsNot Nothing Then
            If CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then
                ' Webs whose URL ends in exactly /Sites or /sites are skipped, along with their
                ' sub webs.
                If web.Url.EndsWith("/Sites") Or web.Url.EndsWith("/sites") Then
                    Return
                End If
                ' Mode 1 is used only for the "Site Visitors - Monthly Usage" report; every other
                ' report uses mode 0.
                hitsMode = 0
                If _reportName = "Site Visitors - Monthly Usage" Then
                    hitsMode = 1
                End If
                tableName = ""
                collector = New CommonFunctions2.SiteHitsCollector(web.Url, hitsMode, "Old", _reportScope, DbConnection, isTopLevel)
                ' The collector returns the name of the table it loaded; an empty name means
                ' nothing is recorded for this web.
                tableName = collector.LoadHitsTable()
                ' The daily hits table is dropped after each web's load.
                Pelvera.PELMEDOR.DataTableOperations.DropRequestedTable(DbConnection, "SiteDailyHitsTable")
                ' Scope 3 records no table names. Other scopes keep the first name seen for a URL
                ' and ignore later duplicates.
                If _reportScope <> 3 Then
                    If Not String.IsNullOrEmpty(tableName) Then
                        If Not _tableNamesByUrl.ContainsKey(web.Url) Then
                            _tableNamesByUrl.Add(web.Url, tableName)
                        End If
                    End If
                End If
                tableName = ""
                collector = Nothing
                ' Only scopes 1 and 2 descend into sub webs; scope 3 handles just the given web.
                If _reportScope = 2 Or _reportScope = 1 Then
                    subWebs = web.GetSubwebsForCurrentUser()
                    For Each subWeb In subWebs
                        ' On cancellation, the current sub web is disposed and the method returns,
                        ' leaving the remaining sub webs unvisited.
                        If IsTaskCancelled() Then
                            subWeb.Dispose()
                            Return
                        End If
                        CheckSitePermissions(subWeb)
                        ReportProgress("Retrieving " & _reportName & " information for '" & IIf(subWeb.Title.ToString() <> "", subWeb.Title, subWeb.Url) & "'", 0)
                        If Not (web.Url.EndsWith("/Sites") Or web.Url.EndsWith("/sites")) Then
                            ' The recursive call passes False, so only the first call carries the
                            ' caller's top-level flag.
                            ProcessMonthlyPageHitsInfo2(subWeb, False)
                        End If
                        ' Each sub web is disposed only after its whole subtree has been
                        ' processed.
                        subWeb.Dispose()
                    Next
                    subWebs = Nothing
                End If
            End If
        End If
        Exit Sub
L0:
        ' Logs the error number, description and web URL, then resumes after the failing
        ' statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ProcessMonthlyPageHitsInfo()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Retrieves the site visitors information for the selected scope
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetSiteVisitorsInformation2()
        ' Errors are logged by the handler at the end, and execution resumes at the statement
        ' after the one that failed.
        On Error GoTo L0
        ReportProgress("Retrieving details for '" & _targetUrl & "'", 0)
        Dim web As SPWeb = Nothing
        Dim webApplication As SPWebApplication
        Dim allWebs As SPWebCollection
        Dim site As SPSite
        Dim siteCollections As SPSiteCollection
        ' Scope 1 covers the whole web application that owns _targetUrl, visiting each site
        ' collection and each of its webs.
        If _reportScope = 1 Then
            webApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If webApplication IsNot Nothing Then
                siteCollections = webApplication.Sites
                For Each site In siteCollections
                    allWebs = site.AllWebs
                    For Each web In allWebs
                        ' On cancellation, the current web and site collection are disposed before
                        ' returning.
                        If IsTaskCancelled() Then
                            web.Dispose()
                            site.Dispose()
                            Return
                        End If
                        CheckSitePermissions(web)
                        ReportProgress("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
                        ' The root web's rows cover the subwebs, so the other webs are not written here.
                        If web.IsRootWeb Then WriteSiteVisitorsInfoIntoDB2(web)
                        web.Dispose()
                    Next
                    allWebs = Nothing
                    ' Each site collection is disposed once all of its webs have been visited.
                    site.Dispose()
                Next
                siteCollections = Nothing
                webApplication = Nothing
            End If
        Else
            ' Every scope other than 1 opens only the site at _targetUrl and the web that OpenWeb
            ' returns.
            site = New SPSite(_targetUrl)
            web = site.OpenWeb()
            CheckSitePermissions(web)
            ' Scope 3 uses a count of zero, so its progress stays at 0. Otherwise, with 8 webs and
            ' 3 already processed, the count becomes 4 and progress becomes 4 / 8 * 100 = 50.
            If _reportScope = 3 Then
                EntryCount = 0
            Else
                EntryCount = web.Site.AllWebs.Count
            End If
            If EntryCount > 0 Then
                _processedCount = _processedCount + 1
                _progressPercent = CInt(_processedCount / EntryCount * 100)
            Else
                _processedCount = _processedCount + 0
                _progressPercent = 0
            End If
            ' The marquee is switched off only when marquee text has been set.
            If Not String.IsNullOrEmpty(_marqueeText) Then
                MarqueeRunner.OnTaskRunnerMarquee(False)
            End If
            ReportProgress("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", _progressPercent)
            WriteSiteVisitorsInfoIntoDB2(web)
        End If
        If web IsNot Nothing Then
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        ' For scope 1 the site collections were already disposed inside the loop, so only the
        ' other scopes dispose the site here.
        If _reportScope <> 1 AndAlso site IsNot Nothing Then
            site.Dispose()
            site = Nothing
        End If
        Exit Sub
L0:
        ' Logs the web's URL, or _targetUrl when no web was opened yet, then resumes after the
        ' failing statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteVisitorsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(web Is Nothing, _targetUrl, web.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes the site visitors of the web, or of every web of the scope, into the database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteSiteVisitorsInfoIntoDB2(ByVal web As SPWeb)
        Dim urlCount As Integer
        Dim absoluteUrl As String
        Try
            ReportProgress("Working on '" & _targetUrl & "'", 0)
            ' With the IIS-log setting on, the scope chooses the source of the webs; with it off,
            ' the given web is handled by WriteVisitorsFromUsageData.
            If Pelvera.PELMEDOR.Common.IISLogBasedUsageReport Then
                If _reportScope = 1 Then
                    Try
                        ' A separate connection to the application database is used and closed by
                        ' the Using block.
                        Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                            ' Both table names carry the TaskTableName suffix. Counting first
                            ' means the URL list is read only when the hits table has rows.
                            Using countCommand As New SqlCommand("select count([URL]) from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "", connection)
                                urlCount = CInt(countCommand.ExecuteScalar())
                            End Using
                            If urlCount > 0 Then
                                ' Distinct URLs are read with the highest ID first, and the third
                                ' column, AbsoluteUrl, is the address that gets opened.
                                Using urlCommand As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Pelvera.PELMEDOR.Common.TaskTableName & "]  order by ID desc", connection)
                                    Using reader As SqlDataReader = urlCommand.ExecuteReader()
                                        While reader.Read()
                                            absoluteUrl = String.Empty
                                            Try
                                                ' Cancellation ends the read loop, and the Using
                                                ' blocks then close the reader and the connection.
                                                If IsTaskCancelled() Then
                                                    Exit While
                                                End If
                                                absoluteUrl = reader.GetString(2)
                                                ' Each web is opened and disposed for one row only.
                                                ' A failure is logged with its URL, and the loop
                                                ' moves on to the next row.
                                                Using siteCollection As New SPSite(absoluteUrl), siteWeb As SPWeb = siteCollection.OpenWeb()
                                                    SaveSiteVisitors(siteWeb)
                                                End Using
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB", "Processing usage page hits for every web", absoluteUrl, ex.Message)
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If
                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB", "Scope 1", ex.Message)
                    End Try
                ElseIf _reportScope = 2 Then
                    Try
                        ' Reverse reorders the shared list in place, so its order flips on each
                        ' call.
                        Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each webUrl As String In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                ' Cancellation stops the loop; webs already saved stay written.
                                If IsTaskCancelled() Then
                                    Exit For
                                End If
                                Using siteCollection As New SPSite(webUrl), siteWeb As SPWeb = siteCollection.OpenWeb()
                                    SaveSiteVisitors(siteWeb)
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB", "Scope 2 loop", ex.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                ElseIf _reportScope = 3 Then
                    ' Scope 3 saves visitors for the passed web alone.
                    SaveSiteVisitors(web)
                End If
            Else
                WriteVisitorsFromUsageData(web)
            End If
        Catch ex As Exception
            ' Logs any failure not caught in a branch, together with the web's URL.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB()", ex.Message & vbTab & web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Retrieves the site hits summary information for the selected scope
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetSiteHitsSummaryInformation2()
        ' Errors are logged by the handler at the end and execution resumes at the next statement,
        ' the same pattern as in GetSiteVisitorsInformation2.
        On Error GoTo L0
        ReportProgress("Retrieving details for '" & _targetUrl & "'", 0)
        Dim web As SPWeb = Nothing
        Dim webApplication As SPWebApplication
        Dim allWebs As SPWebCollection
        Dim site As SPSite
        Dim siteCollections As SPSiteCollection
        ' Scope 1 walks every site collection of the web application found from _targetUrl.
        If _reportScope = 1 Then
            webApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If webApplication IsNot Nothing Then
                siteCollections = webApplication.Sites
                For Each site In siteCollections
                    allWebs = site.AllWebs
                    For Each web In allWebs
                        ' On cancellation, the current web and site collection are disposed before
                        ' returning.
                        If IsTaskCancelled() Then
                            web.Dispose()
                            site.Dispose()
                            Return
                        End If
                        CheckSitePermissions(web)
                        ReportProgress("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
                        ' The root web's rows cover the subwebs, so the other webs are not written here.
                        If web.IsRootWeb Then WriteSiteHitsSummary(web)
                        web.Dispose()
                    Next
                    ' Each site collection is disposed after its webs and before the next one is
                    ' opened.
                    site.Dispose()
                    allWebs = Nothing
                Next
                siteCollections = Nothing
                webApplication = Nothing
            End If
        Else
            ' Other scopes open only the site at _targetUrl and its web.
            site = New SPSite(_targetUrl)
            web = site.OpenWeb()
            CheckSitePermissions(web)
            ' Progress is worked out as in GetSiteVisitorsInformation2: zero for scope 3,
            ' otherwise the processed count as a percentage of all webs in the site collection.
            If _reportScope = 3 Then
                EntryCount = 0
            Else
                EntryCount = web.Site.AllWebs.Count
            End If
            If EntryCount > 0 Then
                _processedCount = _processedCount + 1
                _progressPercent = CInt(_processedCount / EntryCount * 100)
            Else
                _processedCount = _processedCount + 0
                _progressPercent = 0
            End If
            If Not String.IsNullOrEmpty(_marqueeText) Then
                MarqueeRunner.OnTaskRunnerMarquee(False)
            End If
            ReportProgress("Retrieving " & _reportName & " information for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", _progressPercent)
            ' Writes the hits summary for the opened web alone.
            WriteSiteHitsSummary(web)
        End If
        If web IsNot Nothing Then
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        ' Scope 1 disposed its site collections in the loop, so only the other scopes dispose the
        ' site here.
        If _reportScope <> 1 AndAlso site IsNot Nothing Then
            site.Dispose()
            site = Nothing
        End If
        Exit Sub
L0:
        ' Logs the web's URL, or _targetUrl when no web was opened yet, then resumes after the
        ' failing statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteHitsSummaryInformation()", Err.Number & vbTab & Err.Description & vbTab & If(web Is Nothing, _targetUrl, web.Url))
        Resume Next
    End Sub

End Class
