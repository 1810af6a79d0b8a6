' Turns site and page hit counts for a SharePoint usage report into database rows, drawing on two
' sources: SharePoint's own usage data for the last month (SPWeb.GetUsageData) and IIS-log work
' tables whose names end in Common.TaskTableName. The page-level methods map each source's columns
' onto rows of the shared _reportTable and insert them one at a time through _reportAdapter. The
' site-summary methods insert into SiteUsageTempTable through an adapter on _dbConnection. The
' IIS-based methods match a site and everything below it by server-relative URL prefix, read the
' aggregates first and then delete the matched work rows. The four entry methods log errors
' instead of throwing and dispose the SPWeb they receive at the end of their normal path.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Progress value passed to UpdateProgressStatus2; in this file it is only ever assigned zero,
    ''' before each subsite in WritePageHitsFromUsageData.
    ''' </summary>
    Private _progressCount As Integer

    ''' <summary>
    ''' Reads per-page totals for a site and its subsites from the IIS work table, one aggregate
    ''' query per distinct URL. It hands them to WritePageHitsDetailsIntoDbFromWorkTable in batches
    ''' of 100 and then deletes the work rows it consumed.
    ''' </summary>
    Private Sub WritePageHitsFromIisLog(ByVal iisWeb As Microsoft.SharePoint.SPWeb)
        Dim Table As DataTable
        Dim Row As DataRow

        Dim selCommand As String
        Dim cmd As SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim readerValue As String
        Dim selcmd As SqlClient.SqlCommand

        Dim adap As SqlClient.SqlDataAdapter
        Dim commandBuilder As SqlClient.SqlCommandBuilder

        Try

            ' The flag starts False, so the progress message is always shown exactly once per
            ' call, before any connection is opened.
            Dim displayReturnString As Boolean
            displayReturnString = False

            If displayReturnString = False Then
                UpdateProgressStatus2("Retrieving details for '" & iisWeb.Title & "'", 0)
                displayReturnString = True
            End If


            ' conn carries the distinct-URL reader and the later delete; the per-URL aggregate
            ' runs on a separate connection because the reader keeps conn busy while it is open.
            Using conn As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                If (iisWeb Is Nothing = False) AndAlso CommonFunctions2.IsValidUrl(iisWeb.Url, _isScheduledTask, False, Nothing) Then

                    ' Work table that accumulates aggregate rows across URLs until a batch is
                    ' flushed; flushed records whether any batch has gone out yet.
                    Table = New DataTable("SiteUsage")
                    Dim flushed As Boolean = False

                    Try
                        Dim webRelUrl As String
                        webRelUrl = iisWeb.ServerRelativeUrl

                        ' Not in a Using block; it is disposed in the Finally further down,
                        ' whether or not the reader loop throws.
                        Dim selConnection As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")

                        Try
                            selCommand = "Select DISTINCT URL from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @webRel or url like @webUrl escape '\') "


                            cmd = New SqlClient.SqlCommand(selCommand, conn)
                            ' This is a prefix match: the server-relative URL itself, or followed by /%,
                            ' covers this site's pages and those of every subsite below it.
                            cmd.Parameters.AddWithValue("@webRel", webRelUrl)
                            cmd.Parameters.AddWithValue("@webUrl", UrlsBelow(webRelUrl))

                            Try
                                reader = cmd.ExecuteReader()
                                Try
                                    While reader.Read()

                                        readerValue = reader.GetString(0)


                                        ' Per URL: a sums TotalHits and takes the latest
                                        ' RecentDate; b sums RecentDayHits and Last31DayHits only
                                        ' over rows dated at that latest date. Example: rows (5
                                        ' hits, D1, 2, 5) and (3 hits, D2, 1, 3) with D2 later
                                        ' give TotalHits 8, RecentDate D2, RecentDayHits 1,
                                        ' Last31DayHits 3.
                                        selCommand = " select a.URL,a.TotalHits,a.recentdate,b.RecentDayHits,b.Last31DayHits" & _
                                                       " from(select URL,sum(TotalHits) as TotalHits, MAX(RecentDate) as RecentDate from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "   where url = @url group by URL)a left outer join" & _
                                                       "(select a.url,SUM(a.[RecentDayHits]) as RecentDayHits,sum(a.[Last31DayHits])as Last31DayHits from  UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " a ," & _
                                                       " (select MAX(RecentDate) as RecentDate from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where url = @url ) b where a.url = @url  and" & _
                                                       " a.RecentDate=b.RecentDate group by a.url)b on a.URL=b.url"


                                        ' A fresh command is built for each URL and disposed in
                                        ' the Finally below, so nothing carries over between
                                        ' iterations.
                                        selcmd = New SqlClient.SqlCommand(selCommand, selConnection)
                                        selcmd.Parameters.AddWithValue("@url", readerValue)

                                        Try
                                            adap = New SqlClient.SqlDataAdapter(selcmd)
                                            commandBuilder = New SqlClient.SqlCommandBuilder(adap)
                                            ' Fill appends to Table without clearing it, so each
                                            ' URL normally adds one grouped row.
                                            adap.Fill(Table)
                                        Finally
                                            If selcmd Is Nothing Then
                                            Else
                                                selcmd.Dispose()
                                            End If
                                        End Try
                                        ' Flushes at 100 rows to bound memory. Example: 150 URLs
                                        ' are written as one batch of 100 and then a final batch
                                        ' of 50 after the loop.
                                        If Table.Rows.Count >= 100 Then
                                            WritePageHitsDetailsIntoDbFromWorkTable(iisWeb, Table)
                                            Table.Rows.Clear()
                                            flushed = True
                                        End If

                                    End While
                                Finally
                                    If reader Is Nothing Then
                                    Else
                                        reader.Dispose()
                                    End If
                                End Try

                            Catch ex As Exception
                                Dim objErrorWriter As IErrorLogWriter
                                objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
                                ' After logging, the exception is rethrown so that the catch
                                ' further down logs it again with the site URL. This also skips
                                ' the delete, leaving the work rows in place.
                                objErrorWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDBasedOnIISLog()", "Reader", ex.Message)
                                Throw

                            Finally

                                If cmd Is Nothing Then
                                Else
                                    cmd.Dispose()
                                End If
                            End Try
                        Finally
                            If selConnection Is Nothing Then
                            Else
                                selConnection.Dispose()
                            End If
                        End Try
                        ' Runs only after every URL has been read, so the work rows for this
                        ' prefix are removed once their aggregates are already in Table or in the
                        ' report.
                        Dim deleteCmd As SqlClient.SqlCommand
                        Dim deleteCommand As String
                        deleteCommand = "Delete from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @webRel or url like @webUrl escape '\')  "

                        deleteCmd = New SqlClient.SqlCommand(deleteCommand, conn)
                        deleteCmd.Parameters.AddWithValue("@webRel", webRelUrl)
                        deleteCmd.Parameters.AddWithValue("@webUrl", UrlsBelow(webRelUrl))
                        Try
                            deleteCmd.ExecuteNonQuery()
                        Finally
                            If deleteCmd Is Nothing Then
                            Else
                                deleteCmd.Dispose()
                            End If
                        End Try

                    Catch ex As Exception
                        Dim objErrorWriter As IErrorLogWriter
                        objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
                        objErrorWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDBasedOnIISLog()", "IISBased", ex.Message & vbTab & iisWeb.Url)
                    End Try
                    ' Writes any remainder. When nothing was ever flushed and Table is empty (no
                    ' matching URLs), the call still happens, so the site gets a placeholder row.
                    ' After a flush that left Table empty, the call is skipped so no placeholder
                    ' follows real rows.
                    If Table.Rows.Count > 0 OrElse Not flushed Then
                        WritePageHitsDetailsIntoDbFromWorkTable(iisWeb, Table)
                    End If
                    Table.Rows.Clear()
                End If
            End Using

            ' Disposed only on the normal path; the catch below logs without disposing.
            iisWeb.Dispose()

        Catch ex As Exception
            Dim objErrorWriter As IErrorLogWriter
            objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
            objErrorWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDBasedOnIISLog()", ex.Message & vbTab & iisWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each current row of an IIS aggregate batch into _reportTable and inserts it. An empty
    ''' batch produces one zero-hit row for the site.
    ''' </summary>
    Private Sub WritePageHitsDetailsIntoDbFromWorkTable(ByVal web As SPWeb, ByVal table As DataTable)
        Try

            If Not table Is Nothing Then
                Dim rows As DataRow() = table.Select(Nothing, Nothing, DataViewRowState.CurrentRows)

                ' With batching, each call overwrites _totalCount with the size of the current
                ' batch only.
                If Me._reportScope = 3 Then
                    Me._totalCount = rows.Length
                End If


                If rows.Count > 0 Then
                    For Each Row As DataRow In rows
                        Dim record As DataRow = _reportTable.NewRow

                        record("Web Title") = web.Title
                        record("Web URl") = web.Url

                        If Me._reportScope = 3 Then
                            UpdateProgressStatus2("Retrieving " & Me._reportName & " information for '" & IIf(web.Title <> "", web.Title, web.Url) & "'", Me._progressCount)
                        End If

                        ' Positions follow the column order of the aggregate query in
                        ' WritePageHitsFromIisLog: URL, TotalHits, recentdate, RecentDayHits,
                        ' Last31DayHits. Indexes 3 and 4 are therefore swapped relative to the
                        ' report column order used here.
                        record("File Url") = Row(0)

                        record("Total Hits") = Row(1)
                        record("Last 31 day hits") = Row(4)

                        record("Recent Day") = Row(2)
                        record("Recent Day Hits") = Row(3)

                        _reportTable.Rows.Add(record)
                        If (record IsNot Nothing) Then
                            record = Nothing
                        End If
                        ' One Update per row. The Finally clears _reportTable even when Update
                        ' throws, so a failed row is not resent. The exception still ends the loop
                        ' through the catch below, and rows not yet processed are lost.
                        Try
                            _reportAdapter.Update(_reportTable)
                        Finally
                            _reportTable.Rows.Clear()
                        End Try
                    Next
                Else
                    ' Placeholder for a site with no page hits: a null file URL and zero counts,
                    ' so the site still shows up in the report.
                    Dim record As DataRow = _reportTable.NewRow
                    record("Web Title") = web.Title
                    record("Web URl") = web.Url
                    record("File Url") = DBNull.Value

                    record("Total Hits") = 0
                    record("Last 31 day hits") = 0


                    record("Recent Day") = DBNull.Value
                    record("Recent Day Hits") = 0

                    _reportTable.Rows.Add(record)
                    If (record IsNot Nothing) Then
                        record = Nothing
                    End If
                    Try
                        _reportAdapter.Update(_reportTable)
                    Finally
                        _reportTable.Rows.Clear()
                    End Try
                End If

                If (rows IsNot Nothing) Then
                    rows = Nothing
                End If
                If (table IsNot Nothing) Then
                    table = Nothing
                End If
            End If
        Catch ex As Exception
            Dim objErrorWriter As IErrorLogWriter
            objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
            objErrorWriter.WriteToLog("SiteReportCategory", "WritePageHitsDetailsIntoDbFromWorkTable()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one report row per page from SharePoint's last-month URL usage data. For report
    ''' scopes 1 and 2 it then walks the subsites visible to the current user.
    ''' </summary>
    Private Sub WritePageHitsFromUsageData(ByVal web As SPWeb)
        Try


            If (web Is Nothing = False) AndAlso CommonFunctions2.IsValidUrl(web.Url, _isScheduledTask, False, Nothing) Then

                Dim Table As DataTable
                Dim Column As DataColumn
                Dim Row As DataRow

                Table = New DataTable("SiteUsage")
                ' The table returned by GetUsageData replaces the one created just above. A
                ' Nothing result skips the row loop but, unlike the site-summary version, still
                ' continues to the subsite pass.
                Table = web.GetUsageData(SPUsageReportType.url, SPUsagePeriodType.lastMonth)
                If (Not Table Is Nothing) Then
                    Dim rows As DataRow() = Table.Select(Nothing, Nothing, DataViewRowState.CurrentRows)

                    For Each GridRow As DataRow In rows

                        Dim record As DataRow = _reportTable.NewRow
                        record("Web Title") = web.Title
                        record("Web URl") = web.Url
                        If Me._reportScope = 3 Then
                            UpdateProgressStatus2("Retrieving " & Me._reportName & " information for '" & IIf(web.Title <> "", web.Title, web.Url) & "'", 0)
                        End If

                        ' Only column indexes 0, 2, 3, 4 and 5 are mapped; column 1 is used only
                        ' to build the file URL. A source with fewer columns leaves the remaining
                        ' fields unset.
                        For colIdx As Integer = 0 To Table.Columns.Count - 1
                            If colIdx = 0 Then
                                ' File URL is column 1, a slash, then column 0. Example: values
                                ' "Pages" and "default.aspx" give "Pages/default.aspx".
                                record("File Url") = GridRow(1).ToString() & "/" & GridRow(0).ToString()
                            ElseIf colIdx = 2 Then
                                record("Total Hits") = GridRow(colIdx)
                            ElseIf colIdx = 3 Then
                                record("Last 31 day hits") = GridRow(colIdx)
                            ElseIf colIdx = 4 Then
                                Dim recentDay As DateTime = DateTime.UtcNow
                                Dim objLocale As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(web.Locale.LCID, False)
                                ' The date string is parsed with the web's locale. A string
                                ' without an offset is taken as UTC and the result is kept in UTC.
                                ' On failure TryParse sets recentDay to DateTime.MinValue, which
                                ' is what gets stored, and the raw text is logged.
                                If Not DateTime.TryParse(GridRow(colIdx), objLocale, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, recentDay) Then

                                    Dim objErrorWriter As IErrorLogWriter
                                    objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
                                    objErrorWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB()", "Unable to parse usage datetime string (assume universal) to datetime object", GridRow(colIdx))
                                End If
                                record("Recent Day") = recentDay
                            ElseIf colIdx = 5 Then
                                record("Recent Day Hits") = GridRow(colIdx)
                            End If


                        Next
                        _reportTable.Rows.Add(record)
                        If (record IsNot Nothing) Then
                            record = Nothing
                        End If
                        ' There is no Finally here, so if Update throws, the row stays in
                        ' _reportTable. The catch then ends the whole call, skipping later rows
                        ' and the subsite pass.
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()

                    Next
                    If (rows IsNot Nothing) Then
                        rows = Nothing
                    End If
                    If (Table IsNot Nothing) Then
                        Table = Nothing
                    End If
                End If

                ' Scopes 1 and 2 descend into subsites; any other value stops at this web.
                If Me._reportScope = 2 Or Me._reportScope = 1 Then

                    Dim subWebs As SPWebCollection = web.GetSubwebsForCurrentUser
                    For Each webData As SPWeb In subWebs
                        ' Cancellation is checked before each subsite; both the subsite and this
                        ' web are disposed before returning early.
                        If NeedToCancelReportDataCollection2() Then
                            webData.Dispose()
                            web.Dispose()
                            Exit Sub
                        End If
                        CheckSitePermission2(webData)
                        Me._progressCount = 0
                        UpdateProgressStatus2("Retrieving " & Me._reportName & " information for '" & IIf(webData.Title <> "", webData.Title, webData.Url) & "'", _progressCount)
                        ' Each subsite is passed to WritePageHitsToDatabase, then disposed here
                        ' once that call returns.
                        WritePageHitsToDatabase(webData)
                        webData.Dispose()
                    Next
                    subWebs = Nothing
                End If


            End If
            web.Dispose()
        Catch ex As Exception

            Dim objErrorWriter As IErrorLogWriter
            objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
            objErrorWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDBBasedOnUsageData()", ex.Message & vbTab & web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Writes site-level totals from SharePoint's last-month per-user usage data into
    ''' SiteUsageTempTable, then repeats for subsites when the scope is 1 or 2.
    ''' </summary>
    Private Sub WriteSiteHitsSummaryFromUsageData(ByVal web As SPWeb)
        Try


            If (web Is Nothing = False) AndAlso CommonFunctions2.IsValidUrl(web.Url, _isScheduledTask, False, Nothing) Then

                Dim Column As DataColumn
                Dim Row As DataRow

                Dim Table As DataTable
                Table = New DataTable
                Table = web.GetUsageData(SPUsageReportType.user, SPUsagePeriodType.lastMonth)
                ' A Nothing usage table ends the call here, so no subsites are visited for this
                ' web.
                If Table Is Nothing Then
                    web.Dispose()
                    Exit Sub
                End If

                Dim rowCollection As DataRowCollection = Table.Rows

                Dim destinationAdapter As SqlDataAdapter
                ' WHERE 1=2 returns no rows. Fill only gives writeTab the table's columns, and the
                ' command builder uses the same query to generate the INSERT.
                destinationAdapter = New SqlDataAdapter("SELECT * FROM  SiteUsageTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & " WHERE 1=2", _dbConnection)

                Dim destinationCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(destinationAdapter)

                destinationAdapter.InsertCommand = destinationCommandBuilder.GetInsertCommand

                Dim writeTab As DataTable
                writeTab = New DataTable

                destinationAdapter.Fill(writeTab)

                If Not writeTab Is Nothing Then
                    For Each Row In rowCollection
                        Dim record As DataRow = writeTab.NewRow
                        If Me._reportScope = 3 Then
                            UpdateProgressStatus2("Retrieving " & Me._reportName & " information for '" & IIf(web.Title <> "", web.Title, web.Url) & "'", 0)
                        End If

                        record("Web URL") = web.Url
                        record("Web Title") = web.Title
                        ' Columns 1 to 4 of the usage table hold total hits, 31-day hits, recent
                        ' date and recent-day hits; column 0 is not stored.
                        record("Total Hits") = Row(1)
                        record("Last 31 day hits") = Row(2)
                        Dim recentDay As DateTime = DateTime.UtcNow
                        Dim objLocale As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(web.Locale.LCID, False)
                        ' Same parsing rule as the page-level method: on failure the stored date
                        ' is DateTime.MinValue and the raw value is logged.
                        If Not DateTime.TryParse(Row(3), objLocale, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, recentDay) Then

                            Dim objErrorWriter As IErrorLogWriter
                            objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
                            objErrorWriter.WriteToLog("SiteReportCategory", "WritesiteHitsSummaryInfoIntoDB()", "Unable to parse usage datetime string (assume universal) to datetime object", Row(3))
                        End If

                        record("Recent Day") = recentDay
                        record("Recent Day Hits") = Row(4)
                        writeTab.Rows.Add(record)
                        If (record IsNot Nothing) Then
                            record = Nothing
                        End If
                        ' Update sends only rows in the Added state and accepts them afterwards.
                        ' Example: on the third row writeTab holds three rows but only the newest
                        ' is inserted.
                        destinationAdapter.Update(writeTab)
                    Next
                    writeTab.Dispose()
                    writeTab = Nothing
                End If

                If (destinationAdapter IsNot Nothing) Then
                    destinationAdapter.Dispose()
                    destinationAdapter = Nothing
                End If
                If (rowCollection IsNot Nothing) Then
                    rowCollection = Nothing
                End If
                If (Table IsNot Nothing) Then
                    Table = Nothing
                End If

                If Me._reportScope = 2 Or Me._reportScope = 1 Then
                    Dim subWebs As SPWebCollection = web.GetSubwebsForCurrentUser
                    For Each iisWeb As SPWeb In subWebs
                        If NeedToCancelReportDataCollection2() Then
                            iisWeb.Dispose()
                            web.Dispose()
                            Exit Sub
                        End If
                        CheckSitePermission2(iisWeb)
                        UpdateProgressStatus2("Retrieving " & Me._reportName & " information for '" & IIf(iisWeb.Title <> "", iisWeb.Title, iisWeb.Url) & "'", 0)
                        ' Each subsite goes through WriteSiteHitsSummaryInfoIntoDB and is
                        ' disposed right after.
                        WriteSiteHitsSummaryInfoIntoDB(iisWeb)
                        iisWeb.Dispose()
                    Next
                    subWebs = Nothing
                End If

            End If
            web.Dispose()
            GC.Collect()
        Catch ex As Exception
            Dim objErrorWriter As IErrorLogWriter
            objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
            objErrorWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDBBasedOnUsageData()", ex.Message & vbTab & web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one summary row for a site and everything below it from the IIS site-hits work table,
    ''' then clears both IIS work tables for that URL prefix.
    ''' </summary>
    Private Sub WriteSiteHitsSummaryFromIisLog(ByVal iisWeb As SPWeb)
        Dim Table As DataTable
        Dim summaryTable As DataTable
        Dim Row As DataRow

        Dim cmd As SqlClient.SqlCommand

        Dim adap As SqlClient.SqlDataAdapter
        Dim commandBuilder As SqlClient.SqlCommandBuilder

        Dim selCommand As String
        Try

            If (iisWeb Is Nothing = False) AndAlso CommonFunctions2.IsValidUrl(iisWeb.Url, _isScheduledTask, False, Nothing) Then


                ' Created before the try so it exists, empty, if the query fails.
                summaryTable = New DataTable


                Dim webRelUrl As String

                Try

                    Using SqlConnection1 As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")

                        webRelUrl = iisWeb.ServerRelativeUrl

                        ' A single aggregate row with no GROUP BY: total of ttotal, latest rdate,
                        ' and the sum of rdayhits over rows dated at that latest date. Example:
                        ' rows (10, D1, 4) and (6, D2, 2) with D2 later give 16, D2 and 2. With no
                        ' matching rows, every column comes back NULL.
                        selCommand = "Select  sum([ttotal]) as [Total Hits], max([rdate]) as [Most Recent Day], (select sum([rdayhits]) FROM [UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "] where rdate = (select MAX(rdate )from [UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "] where (URL = @webRel or URL like @webUrl escape '\')  ) and (URL = @webRel or URL like @webUrl escape '\'))as [Most Recent Day Hits]  from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (URL = @webRel or URL like @webUrl escape '\') "

                        cmd = New SqlClient.SqlCommand(selCommand, SqlConnection1)
                        cmd.Parameters.AddWithValue("@webRel", webRelUrl)
                        cmd.Parameters.AddWithValue("@webUrl", UrlsBelow(webRelUrl))

                        Try
                            adap = New SqlClient.SqlDataAdapter(cmd)
                            commandBuilder = New SqlClient.SqlCommandBuilder(adap)

                            ' The command builder is created but no update is made through this
                            ' adapter; only Fill is used.
                            adap.Fill(summaryTable)
                        Finally
                            If cmd Is Nothing Then
                            Else
                                cmd.Dispose()
                            End If
                        End Try
                        Dim deleteCommand As String

                        Dim deleteCmd As SqlClient.SqlCommand

                        ' Both work tables are cleared for the prefix only after the aggregate
                        ' has been read into summaryTable. They share one connection, and a failure
                        ' in this delete skips the next one and is logged below.
                        deleteCommand = "Delete from UsageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @webRel or url like @webUrl escape '\')  "
                        deleteCmd = New SqlClient.SqlCommand(deleteCommand, SqlConnection1)
                        deleteCmd.Parameters.AddWithValue("@webRel", webRelUrl)
                        deleteCmd.Parameters.AddWithValue("@webUrl", UrlsBelow(webRelUrl))
                        Try
                            deleteCmd.ExecuteNonQuery()
                        Finally
                            If deleteCmd Is Nothing Then
                            Else
                                deleteCmd.Dispose()
                            End If
                        End Try

                        deleteCommand = "Delete from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @webRel or url like @webUrl escape '\')  "

                        deleteCmd = New SqlClient.SqlCommand(deleteCommand, SqlConnection1)
                        deleteCmd.Parameters.AddWithValue("@webRel", webRelUrl)
                        deleteCmd.Parameters.AddWithValue("@webUrl", UrlsBelow(webRelUrl))
                        Try
                            deleteCmd.ExecuteNonQuery()
                        Finally
                            If deleteCmd Is Nothing Then
                            Else
                                deleteCmd.Dispose()
                            End If
                        End Try
                    End Using
                Catch ex As Exception
                    Dim objErrorWriter As IErrorLogWriter
                    objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
                    objErrorWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog()", "IISBased", ex.Message & vbTab & iisWeb.Url)
                End Try
                ' When the query failed, summaryTable is still empty, so no record is written for
                ' this site.
                If (summaryTable Is Nothing) Then
                    Exit Sub
                End If

                Dim rowCollection As DataRowCollection = summaryTable.Rows

                Dim destinationAdapter As SqlDataAdapter
                ' Same empty-schema pattern as in the usage-data summary: the query returns only
                ' columns, and the builder generates the insert into SiteUsageTempTable on
                ' _dbConnection.
                destinationAdapter = New SqlDataAdapter("SELECT * FROM  SiteUsageTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & " WHERE 1=2", _dbConnection)

                Dim destinationCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(destinationAdapter)

                destinationAdapter.InsertCommand = destinationCommandBuilder.GetInsertCommand

                Dim writeTab As DataTable
                writeTab = New DataTable

                destinationAdapter.Fill(writeTab)
                Dim isProgressShown As Boolean = False
                If Not writeTab Is Nothing Then

                    For Each Row In rowCollection
                        Dim record As DataRow = writeTab.NewRow
                        record("Web URL") = iisWeb.Url
                        record("Web Title") = iisWeb.Title
                        ' A NULL total means no rows matched the prefix, so zero counts are
                        ' written instead.
                        If Not Row(0) Is System.DBNull.Value Then

                            record("Total Hits") = Row(0)
                            ' The IIS site summary has no 31-day figure, so that column is always
                            ' null on this path.
                            record("Last 31 day hits") = DBNull.Value
                            record("Recent Day") = Row(1)
                            record("Recent Day Hits") = Row(2)

                            ' _hasNoHits is a class field. Since the aggregate yields one row, it
                            ' ends up describing this site alone.
                            _hasNoHits = False

                        Else
                            record("Total Hits") = 0
                            record("Last 31 day hits") = DBNull.Value
                            record("Recent Day") = DBNull.Value
                            record("Recent Day Hits") = 0

                            _hasNoHits = True
                        End If

                        writeTab.Rows.Add(record)
                        If (record IsNot Nothing) Then
                            record = Nothing
                        End If
                        destinationAdapter.Update(writeTab)
                        ' Progress is reported after the first insert and at most once per call.
                        If isProgressShown = False Then
                            UpdateProgressStatus2("Retrieving " & Me._reportName & " information for '" & IIf(iisWeb.Title <> "", iisWeb.Title, iisWeb.Url) & "'", 0)
                            isProgressShown = True
                        End If
                    Next
                    writeTab.Dispose()
                    writeTab = Nothing
                End If

                If (destinationAdapter IsNot Nothing) Then
                    destinationAdapter.Dispose()
                    destinationAdapter = Nothing
                End If
                If (rowCollection IsNot Nothing) Then
                    rowCollection = Nothing
                End If
                If (summaryTable IsNot Nothing) Then
                    summaryTable = Nothing
                End If
            End If
            ' As in the other methods, the web is disposed only on the normal path, followed by a
            ' forced garbage collection.
            iisWeb.Dispose()
            GC.Collect()
        Catch ex As Exception
            Dim objErrorWriter As IErrorLogWriter
            objErrorWriter = Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter
            objErrorWriter.WriteToLog("SiteReportCategory", "WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog()", ex.Message & vbTab & iisWeb.Url)
        End Try
    End Sub

End Class
