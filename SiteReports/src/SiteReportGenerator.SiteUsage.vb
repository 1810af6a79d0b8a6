' Writes SharePoint site usage into a report table. The figures come either from a web's own usage
' data or from page-hit and site-hit rows imported into SQL work tables. Each row written in this
' file is built with _reportTable.NewRow, added, pushed to the database with
' _reportAdapter.Update, and then cleared, so the shared table holds at most one pending row at a
' time. Per-URL figures are also cached in shared dictionaries keyed by web URL. Each add to them
' is guarded, so only the first value for a URL is kept. When _reportScope is 1 or 2, the
' usage-data methods walk into the sub-webs visible to the current user, while the work-table
' methods cover sub-webs through a URL prefix match and then delete the rows they read.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports System.Globalization
Partial Public Class SiteReportGenerator
    Implements IPermissionReporter
#Region "Private Variables"
    ''' <summary>
    ''' Passed as the progress argument of LogInfo in the scope 3 logging of the two page-hit
    ''' writers below.
    ''' </summary>
    Private iCounter As Integer
#End Region
#Region "Methods"
    ''' <summary>
    ''' Writes one report row per user in the web's last-month user usage data, or one zero-hit row
    ''' when that data is empty. Every row repeats the same web-level figures. Any exception is
    ''' logged with the web URL and ends the method, including the sub-web walk.
    ''' </summary>
    Private Sub SaveSiteUsage(ByVal swebRepo As SPWeb)
        Try
            Dim iCntr As Integer = 0
            If (swebRepo IsNot Nothing) Then
                If CommonFunctions2.IsValidUrl(swebRepo.Url, _includeHidden, False, Nothing) Then
                    Dim objSitesHitDetails As New TableRowMatcher
                    Dim drSitesHitDetails As DataRowCollection = Nothing
                    Dim dtUsageLists As New DataTable
                    Dim dacommand As SqlDataAdapter = New SqlDataAdapter
                    ' The user report for the last month replaces the empty table created above.
                    ' Each of its rows is one user, with the user in column 0 and that user's hits
                    ' in column 1.
                    dtUsageLists = swebRepo.GetUsageData(SPUsageReportType.user, SPUsagePeriodType.lastMonth)
                    If dtUsageLists IsNot Nothing AndAlso dtUsageLists.Rows.Count > 0 Then
                        Dim objUserWise As New TableRowMatcher.ColumnCursor
                        ' Ties the column cursor to the same matcher whose Row property is the
                        ' loop variable of both loops below.
                        objUserWise.ParentMatcher = objSitesHitDetails
                        ' The abort check comes before any row is written. Leaving here also skips
                        ' the sub-web walk at the end.
                        If UsageReportThreadAbort() Then
                            Exit Sub
                        Else
                            drSitesHitDetails = dtUsageLists.Rows
                        End If
                        ' The first pass sums column 1 of every row into UserwiseHitcount. For
                        ' example, user rows with 5 and 7 hits give 12, and a blank cell adds
                        ' nothing. A non-numeric cell makes Int32.Parse throw before any row is
                        ' written, and the outer Catch logs it.
                        Dim willcount, UserwiseHitcount As Integer
                        UserwiseHitcount = 0
                        willcount = 0
                        'Code for Getting Userwise Hit Count
                        For Each objSitesHitDetails.Row In drSitesHitDetails
                            If objSitesHitDetails.Row IsNot Nothing Then
                                For col As Integer = 0 To dtUsageLists.Columns.Count - 1
                                    If objSitesHitDetails.Row(col).ToString <> "" Then
                                        If col = 1 Then
                                            UserwiseHitcount = UserwiseHitcount + (Int32.Parse(objSitesHitDetails.Row(col).ToString))
                                        End If
                                    End If
                                Next
                            End If
                        Next

                        ' The second pass writes one report row per user. The list, storage and
                        ' sub-web figures are worked out again for each user row, even though they
                        ' are the same for the whole web.
                        For Each objSitesHitDetails.Row In drSitesHitDetails
                            Dim dr As DataRow = Nothing
                            iCntr = iCntr + 1
                            ' Logs once per user row, using the URL when the title is empty.
                            LogInfo("Retrieving " & _reportName & " information from '" & IIf(Not swebRepo.Title.ToString = "", swebRepo.Title, swebRepo.Url) & "'", 0)
                            If objSitesHitDetails.Row IsNot Nothing Then
                                dr = _reportTable.NewRow
                                dr("web URL") = swebRepo.Url
                                dr("web Title") = swebRepo.Title
                                Dim subwebsCount As Long
                                ' Whatever CountSubWebs leaves in subwebsCount is lowered by one
                                ' when it is positive: 4 becomes 3, and 0 stays 0.
                                CountSubWebs(swebRepo, subwebsCount)
                                If subwebsCount > 0 Then subwebsCount = subwebsCount - 1
                                dr("Number of sub-webs") = subwebsCount
                                ' The ContainsKey guards matter because this block runs once per
                                ' user row. Without them, the second row would call Add with an
                                ' existing key and throw.
                                If Not _subWebCounts.ContainsKey(swebRepo.Url) Then _subWebCounts.Add(swebRepo.Url, subwebsCount)  '' added the dictionary for Total sub web for perfomance tunning
                                dr("Number of lists") = swebRepo.Lists.Count
                                If Not ListCounts.ContainsKey(swebRepo.Url) Then ListCounts.Add(swebRepo.Url, swebRepo.Lists.Count)
                                ' Sums ItemCount over every list of the web. For example, lists
                                ' holding 10 and 25 items give 35.
                                Dim ListItemCount As Double = 0
                                For Each list As SPList In swebRepo.Lists
                                    ListItemCount += list.ItemCount
                                Next
                                dr("Number of list items") = ListItemCount
                                If Not ListItemCounts.ContainsKey(swebRepo.Url) Then ListItemCounts.Add(swebRepo.Url, ListItemCount)
                                ' Site Storage Size Calculate
                                ListItemCount = 0
                                subwebsCount = 0
                                Dim objspsites As SPSite = Nothing
                                objspsites = New SPSite(swebRepo.Url)
                                Dim storageInMBs As Double
                                Dim dTotalStorageCal As Decimal = 0
                                ' A positive size is rounded to two places with Decimal.Round,
                                ' which rounds half to even: 12.3456 becomes 12.35 and 12.345
                                ' becomes 12.34. A size of zero or less leaves storageInMBs at 0.
                                dTotalStorageCal = CalculateWebSize(swebRepo, False)
                                If dTotalStorageCal > 0 Then
                                    Dim dSiteStorageSiteMBCal As Decimal = dTotalStorageCal
                                    If (dSiteStorageSiteMBCal > 0) Then
                                        dSiteStorageSiteMBCal = Decimal.Round(dSiteStorageSiteMBCal, 2)
                                    End If
                                    storageInMBs = dSiteStorageSiteMBCal
                                End If

                                ' The SPSite opened from the web URL is disposed right after Usage
                                ' is read, before the row is saved.
                                Dim spu As SPSite.UsageInfo = objspsites.Usage
                                objspsites.Dispose()
                                dr("Storage (MB)") = storageInMBs
                                dTotalStorageCal = 0
                                If Not StorageMbByUrl.ContainsKey(swebRepo.Url) Then StorageMbByUrl.Add(swebRepo.Url, storageInMBs)

                                ' .Date drops the time of day, so only the calendar day is stored.
                                dr("Created Date") = swebRepo.Created.Date
                                dr("Modified Date") = swebRepo.LastItemModifiedDate.Date

                                Dim columnValue As String = ""
                                ' Only columns 0 and 1 are copied; the loop stops at column 2.
                                ' Each value goes to the report column at its index plus 9, so
                                ' column 0 lands at 9 and column 1 at 10.
                                For objUserWise.ColumnIndex = 0 To dtUsageLists.Columns.Count - 1
                                    'The Value for the Id column is getting From Data.So to avoid duplicate values capturing for the id column it is handled with a special condition as below.
                                    If objUserWise.ColumnIndex = 2 Then
                                        Exit For
                                    End If
                                    If objUserWise.ColumnIndex = 0 Then
                                        ' The user in column 0 is added to VisitedUsers only when
                                        ' MatchesValue finds no existing entry, so a user seen on
                                        ' an earlier web is not added twice.
                                        If Not VisitedUsers.Exists(AddressOf objUserWise.MatchesValue) Then
                                            VisitedUsers.Add(objSitesHitDetails.Row(objUserWise.ColumnIndex).ToString)
                                        End If
                                    End If
                                    If objSitesHitDetails.Row(objUserWise.ColumnIndex).ToString <> "" Then
                                        dr(objUserWise.ColumnIndex + 9) = objSitesHitDetails.Row(objUserWise.ColumnIndex).ToString
                                    Else
                                        dr(objUserWise.ColumnIndex + 9) = ""
                                    End If
                                Next
                                ' Every user row of this web gets the same totals. For example,
                                ' with 3 user rows and 12 summed hits, each of the 3 report rows
                                ' shows 3 visitors and 12 total hits.
                                dr("Number of visited users") = dtUsageLists.Rows.Count
                                If Not VisitorCounts.ContainsKey(swebRepo.Url) Then VisitorCounts.Add(swebRepo.Url, dtUsageLists.Rows.Count)
                                dr("Total Hits") = UserwiseHitcount
                                If Not TotalHitsByUrl.ContainsKey(swebRepo.Url) Then TotalHitsByUrl.Add(swebRepo.Url, UserwiseHitcount)
                            End If
                            _reportTable.Rows.Add(dr)
                            dr = Nothing
                            ' Update must run before Clear. Clearing first would drop the new row
                            ' before it is saved. Clearing afterwards stops the next Update from
                            ' handling rows that were already written.
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                        Next
                    Else
                        ' Sites with no views
                        If dtUsageLists Is Nothing OrElse dtUsageLists.Rows.Count = 0 Then
                            ' With no usage rows, the web still gets one row carrying its
                            ' structure and storage figures, with zero visitors and hits and an
                            ' empty user.
                            Dim dr As DataRow = Nothing
                            dr = _reportTable.NewRow
                            dr("web URL") = swebRepo.Url
                            dr("web Title") = swebRepo.Title
                            Dim subwebsCount As Long
                            ' Same sub-web adjustment as above: a positive count is lowered by
                            ' one.
                            CountSubWebs(swebRepo, subwebsCount)
                            If subwebsCount > 0 Then subwebsCount = subwebsCount - 1
                            dr("Number of sub-webs") = subwebsCount
                            If Not _subWebCounts.ContainsKey(swebRepo.Url) Then _subWebCounts.Add(swebRepo.Url, subwebsCount)  '' added the dictionary for Total sub web for perfomance tunning
                            dr("Number of lists") = swebRepo.Lists.Count
                            If Not ListCounts.ContainsKey(swebRepo.Url) Then ListCounts.Add(swebRepo.Url, swebRepo.Lists.Count)
                            Dim ListItemCount As Double = 0
                            For Each list As SPList In swebRepo.Lists
                                ListItemCount += list.ItemCount
                            Next
                            dr("Number of list items") = ListItemCount
                            If Not ListItemCounts.ContainsKey(swebRepo.Url) Then ListItemCounts.Add(swebRepo.Url, ListItemCount)
                            ' Site Storage Size Calculate
                            ListItemCount = 0
                            subwebsCount = 0
                            Dim objspsites As SPSite = Nothing
                            objspsites = New SPSite(swebRepo.Url)
                            Dim storageInMBs As Double
                            Dim dTotalStorageCal As Decimal = 0
                            dTotalStorageCal = CalculateWebSize(swebRepo, False)
                            If dTotalStorageCal > 0 Then
                                Dim dSiteStorageSiteMBCal As Decimal = dTotalStorageCal
                                If (dSiteStorageSiteMBCal > 0) Then
                                    dSiteStorageSiteMBCal = Decimal.Round(dSiteStorageSiteMBCal, 2)
                                End If
                                storageInMBs = dSiteStorageSiteMBCal
                            End If

                            Dim spu As SPSite.UsageInfo = objspsites.Usage
                            objspsites.Dispose()
                            dr("Storage (MB)") = storageInMBs
                            dTotalStorageCal = 0
                            If Not StorageMbByUrl.ContainsKey(swebRepo.Url) Then StorageMbByUrl.Add(swebRepo.Url, storageInMBs)

                            dr("Created Date") = swebRepo.Created.Date
                            dr("Modified Date") = swebRepo.LastItemModifiedDate.Date
                            ' The zero and empty values keep the user columns filled for webs
                            ' without hits.
                            dr("Number of visited users") = 0
                            dr("Total Hits") = 0
                            dr("User") = ""
                            dr("User Hits") = 0
                            Dim tmpStr = ""
                            _reportTable.Rows.Add(dr)
                            dr = Nothing
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                        End If
                    End If
                    If (drSitesHitDetails IsNot Nothing) Then
                        drSitesHitDetails = Nothing
                    End If

                    If (dtUsageLists IsNot Nothing) Then
                        dtUsageLists = Nothing
                    End If
                    ' At scope 1 or 2, each sub-web the current user can reach is checked for
                    ' permissions and reported by SaveUsageReport. The abort flag is tested before
                    ' each sub-web.
                    If (_reportScope = 2 Or _reportScope = 1) Then
                        Dim spc As SPWebCollection = swebRepo.GetSubwebsForCurrentUser
                        For Each web As SPWeb In spc
                            Try
                                If UsageReportThreadAbort() Then
                                    Exit Sub
                                Else
                                    CheckSitePermissions(web)
                                    LogInfo("Retrieving " & _reportName & " information for '" & IIf(Not web.Title.ToString = "", web.Title, web.Url) & "'", 0)
                                    SaveUsageReport(web)
                                End If
                            Finally
                                ' The Finally disposes each sub-web even when the abort check
                                ' leaves through Exit Sub.
                                web.Dispose()
                            End Try
                        Next
                        spc = Nothing
                    End If
                End If
            End If
            System.GC.Collect()
        Catch ex As Exception
            ' Logs the message together with the web URL, and the method returns normally.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnUsageData()", _
                                                         ex.Message + vbTab + swebRepo.Url)
        End Try
    End Sub
    ''' <summary>
    ''' Reads imported page-hit rows whose URL is this web's server-relative URL or lies below it, and writes
    ''' them to the report in batches of up to 100. It then deletes those imported rows.
    ''' </summary>
    Private Sub SavePageHitsFromIisLog(ByVal swebRepo As SPWeb)
        Try
            ' conn serves the DISTINCT URL reader and the final delete. The aggregate query for
            ' each URL runs on connV3, because a connection with an open SqlDataReader cannot run
            ' another command at the same time.
            Using conn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                LogInfo("Retrieving details for '" & swebRepo.Title & "'", 0)
                If (swebRepo IsNot Nothing) Then
                    If CommonFunctions2.IsValidUrl(swebRepo.Url, _includeHidden, False, Nothing) Then
                        Dim dtIISHitDetails As New DataTable("SiteUsage")
                        Dim flushed As Boolean = False
                        Try

                            ' Trailing slashes are removed, so '/sites/hr/' becomes '/sites/hr'.
                            ' The root web's '/' becomes an empty string, and then the LIKE '/%'
                            ' test matches every imported URL that starts with a slash.
                            Dim strWebRepoUrl As String = swebRepo.ServerRelativeUrl.TrimEnd("/"c)
                            'To get usage Count 
                            Using connV3 As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                                ' url = @url or LIKE @url + '/%' takes in this web's pages and
                                ' pages of its sub-webs, but not a sibling whose path only starts
                                ' with the same text, such as '/sites/hr2' for '/sites/hr'. A % or
                                ' _ in the URL acts as a wildcard.
                                Using vCmtdV3 As SqlCommand = New SqlCommand("Select DISTINCT URL from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @url or url like @url + '/%') ", conn)
                                    vCmtdV3.Parameters.AddWithValue("@url", strWebRepoUrl)
                                    Try
                                        Using vReadV3 As SqlDataReader = vCmtdV3.ExecuteReader
                                            While vReadV3.Read
                                                Dim strUrl As String = vReadV3.GetString(0)
                                                ' Builds one row per page. TotalHits is summed over
                                                ' all rows of the URL, and RecentDate is their
                                                ' latest date. RecentDayHits and Last31DayHits are
                                                ' summed only over rows dated on that latest day.
                                                ' The result columns URL, TotalHits, RecentDate,
                                                ' RecentDayHits and Last31DayHits are read by
                                                ' position 0 to 4 in
                                                ' WritePageHitsDetailsIntoDbFromWorkTable.
                                                Dim strCmtd As String = " select a.URL,a.TotalHits,a.recentdate," _
                                                & "b.RecentDayHits,b.Last31DayHits from(select URL,sum(TotalHits) as TotalHits, MAX(RecentDate) as RecentDate from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "  " _
                                                & " where url = @url group by URL)a" _
                                                & " left outer join(select a.url,SUM(a.[RecentDayHits]) as RecentDayHits,sum(a.[Last31DayHits])as Last31DayHits" _
                                                & " from  UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " a" _
                                                & " , (select MAX(RecentDate) as RecentDate" _
                                                & " from UsagePageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where url = @url ) b" _
                                                & " where a.url = @url " _
                                                & " and a.RecentDate=b.RecentDate group by a.url)b on a.URL=b.url"
                                                Using cmdV3 As New SqlCommand(strCmtd, connV3)
                                                    cmdV3.Parameters.AddWithValue("@url", strUrl)
                                                    Dim daa As New SqlDataAdapter(cmdV3)
                                                    Dim command2 As New System.Data.SqlClient.SqlCommandBuilder(daa)
                                                    ' Fill appends to the rows already in the table, so
                                                    ' one row per URL builds up until the table is
                                                    ' flushed.
                                                    daa.Fill(dtIISHitDetails)
                                                End Using
                                                ' Flushes in batches of 100. For example, 230 URLs
                                                ' give two writes of 100 here and one write of 30
                                                ' after the loop. With exactly 200 URLs, nothing is
                                                ' left over and flushed is True, so no placeholder
                                                ' row is written.
                                                If dtIISHitDetails.Rows.Count >= 100 Then
                                                    WritePageHitsDetailsIntoDbFromWorkTable(swebRepo, dtIISHitDetails)
                                                    flushed = True
                                                    dtIISHitDetails.Rows.Clear()
                                                End If
                                            End While
                                        End Using
                                    Catch vEx As Exception
                                        ' Rethrowing sends control to the outer Catch, which skips
                                        ' the delete and logs again with the web URL.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDBasedOnIISLog()", "Reader", vEx.Message)
                                        Throw
                                    End Try
                                End Using
                            End Using
                            ' The imported rows for this prefix are deleted once read, so a later
                            ' run does not count them again. Reader errors are rethrown above, so
                            ' this delete is skipped after a failed read.
                            Using insCmtd As New SqlCommand("Delete from UsagePageHitsTable" + Pelvera.PELMEDOR.Common.TaskTableName + " where (url = @url or url like @url + '/%')  ", conn)
                                insCmtd.Parameters.AddWithValue("@url", strWebRepoUrl)
                                insCmtd.ExecuteNonQuery()
                            End Using
                        Catch vEx As Exception
                            ' After logging, control goes on to the final write below, so rows
                            ' filled before the failure are still saved.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDBasedOnIISLog()", "IISBased", vEx.Message & vbTab & swebRepo.Url)

                        End Try
                        ' Writes the rows left after the last 100-row batch. An empty table
                        ' produces the placeholder row when no batch was written. This call runs even when the Try above
                        ' failed.
                        If dtIISHitDetails.Rows.Count > 0 OrElse Not flushed Then WritePageHitsDetailsIntoDbFromWorkTable(swebRepo, dtIISHitDetails)
                        dtIISHitDetails.Rows.Clear()

                    End If
                End If
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDBasedOnIISLog()", ex.Message & vbTab & swebRepo.Url)
        End Try
    End Sub
    ''' <summary>
    ''' Writes each row of a batch as its own report row, or one placeholder row with a null file
    ''' URL and zero hits when the batch is empty. An exception stops the rest of the batch and is
    ''' logged here, so the caller's loop goes on.
    ''' </summary>
    Private Sub WritePageHitsDetailsIntoDbFromWorkTable(ByVal swebRepo As SPWeb, ByVal dtIISHitDetails As DataTable)
        Try
            If dtIISHitDetails IsNot Nothing Then
                ' Select with CurrentRows returns every row that is not deleted, as an array.
                Dim drIISHitDetails As DataRow() = dtIISHitDetails.Select(Nothing, Nothing, Data.DataViewRowState.CurrentRows)
                ' At scope 3, EntryCount is set to the size of this batch, so each later call
                ' overwrites it.
                If _reportScope = 3 Then
                    EntryCount = drIISHitDetails.Length
                End If
                If drIISHitDetails.Count > 0 Then
                    For Each iRow As DataRow In drIISHitDetails
                        Dim dr As DataRow = _reportTable.NewRow
                        dr("Web Title") = swebRepo.Title
                        dr("Web URl") = swebRepo.Url
                        If _reportScope = 3 Then
                            LogInfo("Retrieving " & _reportName & " information for '" & IIf(Not swebRepo.Title.ToString = "", swebRepo.Title, swebRepo.Url) & "'", iCounter)
                        End If
                        ' Positions follow the aggregate query: 0 is the URL, 1 the total hits, 2
                        ' the latest date, 3 the hits on that date and 4 the 31-day hits.
                        ' Positions 3 and 4 are null when the joined aggregate finds no row.
                        dr("File Url") = iRow.Item(0)
                        dr("Total Hits") = iRow.Item(1)
                        dr("Last 31 day hits") = iRow.Item(4)
                        dr("Recent Day") = iRow.Item(2)
                        dr("Recent Day Hits") = iRow.Item(3)
                        _reportTable.Rows.Add(dr)
                        If dr IsNot Nothing Then
                            dr = Nothing
                        End If
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                    Next
                Else
                    ' The placeholder keeps the web in the report when nothing was imported for
                    ' it.
                    Dim dr As DataRow = _reportTable.NewRow
                    dr("Web Title") = swebRepo.Title
                    dr("Web URl") = swebRepo.Url
                    dr("File Url") = DBNull.Value
                    dr("Total Hits") = 0
                    dr("Last 31 day hits") = 0
                    dr("Recent Day") = DBNull.Value
                    dr("Recent Day Hits") = 0
                    _reportTable.Rows.Add(dr)
                    If dr IsNot Nothing Then
                        dr = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                End If
                If drIISHitDetails IsNot Nothing Then
                    drIISHitDetails = Nothing
                End If
                If dtIISHitDetails IsNot Nothing Then
                    dtIISHitDetails = Nothing
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsDetailsIntoDbFromWorkTable()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one report row per page from the web's last-month URL usage data. At scope 1 or 2, it
    ''' then hands each sub-web the current user can reach to WritePageHitsInfo.
    ''' </summary>
    Private Sub SavePageHitsFromUsageData(ByVal swebRepo As SPWeb)
        Try
            If (swebRepo IsNot Nothing) Then
                If CommonFunctions2.IsValidUrl(swebRepo.Url, _includeHidden, False, Nothing) Then
                    Dim dtUsagePagesInfo As New DataTable("SiteUsage")
                    ' The URL usage report replaces the empty table created above. Its columns are
                    ' read by position in the loop below.
                    dtUsagePagesInfo = swebRepo.GetUsageData(SPUsageReportType.url, SPUsagePeriodType.lastMonth)
                    If dtUsagePagesInfo IsNot Nothing Then
                        Dim drUsagePagesInfo As DataRow() = dtUsagePagesInfo.Select(Nothing, Nothing, Data.DataViewRowState.CurrentRows)
                        ' At scope 3, EntryCount holds the number of page rows of this web.
                        If _reportScope = 3 Then
                            EntryCount = drUsagePagesInfo.Length
                        End If
                        For Each iRow As DataRow In drUsagePagesInfo
                            Dim dr As DataRow = _reportTable.NewRow
                            dr("Web Title") = swebRepo.Title
                            dr("Web URl") = swebRepo.Url
                            If _reportScope = 3 Then
                                LogInfo("Retrieving " & _reportName & " information for '" & IIf(Not swebRepo.Title.ToString = "", swebRepo.Title, swebRepo.Url) & "'", iCounter)
                            End If
                            ' Columns are mapped by position. Column 0 builds the file URL, 2
                            ' gives total hits, 3 gives 31-day hits, 4 gives the recent date and 5
                            ' gives the recent-day hits. Columns 1 and any past 5 have no branch
                            ' of their own, and report columns whose source column is absent stay
                            ' unset.
                            For i As Integer = 0 To dtUsagePagesInfo.Columns.Count - 1
                                If i = 0 Then
                                    ' Joins column 1, a slash and column 0. For example, values
                                    ' 'a' in column 0 and 'b' in column 1 give 'b/a'.
                                    dr("File Url") = iRow.Item(1).ToString + "/" + iRow.Item(0).ToString
                                ElseIf i = 2 Then
                                    dr("Total Hits") = iRow.Item(i)
                                ElseIf i = 3 Then
                                    dr("Last 31 day hits") = iRow.Item(i)
                                ElseIf i = 4 Then
                                    Dim dt As New DateTime
                                    dt = DateTime.UtcNow
                                    Dim dateCulture As New System.Globalization.CultureInfo(swebRepo.Locale.LCID, False)
                                    ' Parses with the culture of the web's locale and keeps the
                                    ' result in UTC. If parsing fails, TryParse sets dt to
                                    ' DateTime.MinValue, replacing the UtcNow value assigned
                                    ' above, and that value is stored after the failure is logged.
                                    If Not DateTime.TryParse(iRow.Item(i), dateCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, dt) Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDB()", "Unable to parse usage datetime string (assume universal) to datetime object", iRow.Item(i))
                                    End If
                                    dr("Recent Day") = dt
                                ElseIf i = 5 Then
                                    dr("Recent Day Hits") = iRow.Item(i)
                                End If
                            Next
                            _reportTable.Rows.Add(dr)
                            If dr IsNot Nothing Then
                                dr = Nothing
                            End If
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                        Next
                        If drUsagePagesInfo IsNot Nothing Then
                            drUsagePagesInfo = Nothing
                        End If
                        If dtUsagePagesInfo IsNot Nothing Then
                            dtUsagePagesInfo = Nothing
                        End If
                    End If
                    ' The abort flag is checked before each sub-web. Each sub-web is checked for
                    ' permissions before its pages are written.
                    If _reportScope = 2 Or _reportScope = 1 Then
                        Dim spc As SPWebCollection = swebRepo.GetSubwebsForCurrentUser
                        For Each web As SPWeb In spc
                            If UsageReportThreadAbort() Then
                                Exit Sub
                            Else
                                CheckSitePermissions(web)
                                LogInfo("Retrieving " & _reportName & " information for '" & IIf(Not web.Title.ToString = "", web.Title, web.Url) & "'", 0)
                                WritePageHitsInfo(web)
                            End If
                            web.Dispose()
                        Next
                        spc = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            ' Logs the message with the web URL. Rows written before the failure stay saved.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WritePageHitsInfoIntoDBasedOnUasgeData()", ex.Message + vbTab + swebRepo.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Writes per-user totals for this web and its sub-webs from the imported site-hit rows, then
    ''' deletes the imported rows in both hit tables for the same URL prefix. Ends by disposing the
    ''' web passed in.
    ''' </summary>
    Private Sub SaveSiteVisitors(ByVal swebRepo As SPWeb)
        Try
            LogInfo("Retrieving details for '" & swebRepo.Title & "'", 0)
            If (swebRepo IsNot Nothing) Then
                If CommonFunctions2.IsValidUrl(swebRepo.Url, _includeHidden, False, Nothing) Then
                    Dim dtIISHitDetails As New DataTable
                    Dim flushed As Boolean = False
                    Try
                        ' The query and both deletes share one connection inside one Try. If the
                        ' query fails, neither delete runs, and the empty table is still passed on
                        ' below.
                        Using conn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                            Dim strWebRepoUrl As String = swebRepo.ServerRelativeUrl.TrimEnd("/"c)
                            ' Groups by user over the web's URL and every URL below it. ttotal and
                            ' rdayhits are summed, and the latest rdate is kept. For example, rows
                            ' for one user with 4 and 6 hits on two sub-webs give one row with 10
                            ' hits.
                            Using vCmd As New SqlCommand("Select [UserName] as [User], sum([ttotal]) as [Total Hits], max([rdate]) as [Most Recent Day], sum([rdayhits]) as [Most Recent Day Hits] from UsageSiteHitsTable" + Pelvera.PELMEDOR.Common.TaskTableName + " where (URL = @url or URL like @url + '/%') group by [UserName] ", conn)
                                vCmd.Parameters.AddWithValue("@url", strWebRepoUrl)
                                Dim da As New SqlDataAdapter(vCmd)
                                Dim command1 As New System.Data.SqlClient.SqlCommandBuilder(da)
                                da.Fill(dtIISHitDetails)
                            End Using
                            ' Fill runs only once, so every row is already loaded. With 100 or
                            ' more rows they are written here, and the call after the Try is skipped for
                            ' the empty table.
                            If dtIISHitDetails.Rows.Count >= 100 Then
                                WriteVisitorDetails(swebRepo, dtIISHitDetails)
                                flushed = True
                                dtIISHitDetails.Rows.Clear()
                            End If
                            ' Both imported tables are cleared for the same prefix, so a later run
                            ' does not count these hits again.
                            Using insCmtd As New SqlCommand("Delete from UsageHitsTable" + Pelvera.PELMEDOR.Common.TaskTableName + " where (url = @url or url like @url + '/%')  ", conn)
                                insCmtd.Parameters.AddWithValue("@url", strWebRepoUrl)
                                insCmtd.ExecuteNonQuery()
                            End Using
                            Using insCmtd As New SqlCommand("Delete from UsageSiteHitsTable" + Pelvera.PELMEDOR.Common.TaskTableName + " where (url = @url or url like @url + '/%')  ", conn)
                                insCmtd.Parameters.AddWithValue("@url", strWebRepoUrl)
                                insCmtd.ExecuteNonQuery()
                            End Using
                        End Using
                    Catch vEx As Exception
                        ' After logging, control goes on to the write below, which then receives
                        ' whatever was filled.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", "IISBased", vEx.Message + vbTab + swebRepo.Url)
                    End Try
                    ' An empty, unflushed table still reaches WriteVisitorDetails. A table cleared
                    ' after a 100-row write is skipped.
                    If dtIISHitDetails.Rows.Count > 0 OrElse Not flushed Then WriteVisitorDetails(swebRepo, dtIISHitDetails)
                    dtIISHitDetails.Rows.Clear()
                End If
            End If
            ' The caller must not use swebRepo after this returns. An exception earlier in this
            ' Try skips the Dispose.
            swebRepo.Dispose()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnIISLog()", ex.Message + vbTab + swebRepo.Url)
        End Try
    End Sub

#End Region
End Class
