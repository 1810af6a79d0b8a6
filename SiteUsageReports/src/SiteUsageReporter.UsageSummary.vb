' Builds one site-usage report row per visiting user for a SharePoint web and saves each row
' through the shared report adapter as soon as it is built. One routine reads per-user hit rows
' for the web's URL path from an application database table and then deletes them. The other reads
' last month's per-user data from SharePoint's own usage data and can walk into sub-webs. Both
' routines first sum the per-user hits, then repeat the same web figures (sub-webs, lists, items,
' storage, dates) on every user row, and write a single placeholder row with zero hits when no
' user data exists. Each records per-web figures into shared dictionaries keyed by web URL,
' keeping the first value stored for a URL, and each disposes the web it was given.
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

#Region "Variables"

#Region "dictionary variables"

#End Region

#End Region

#Region "Over All Function"

#Region "Function To Write Site Usage Info Into DB Based On IIS Log"
    ''' <summary>
    ''' Function provides functionality to collect site usage information based on IIS Log and insert into database 
    ''' </summary>
    Private Sub WriteSiteUsageFromIisLog(ByVal objWeb As SPWeb)
        ' The method owns objWeb: after the null check, every exit path disposes it, including
        ' cancellation and both failure handlers, so callers must not use the web afterwards.
        Try
            Dim iSubwebCount As Long = Nothing
            Dim dStroageUsed As Double = Nothing
            Dim row As DataRow = Nothing
            Dim retVal As UInteger = Nothing
            Dim url As String = String.Empty
            Dim totalUserHits As Integer = Nothing
            Dim totalHits As Integer = Nothing
            Dim datatableEnum As IEnumerator = Nothing
            Dim userCounter As Integer = 0
            Dim pageNoteRemoveCheckPoint As Boolean = False
            If objWeb Is Nothing Then
                Return
            End If
            ' A web whose URL fails the validity check produces no row at all; it is only
            ' disposed.
            If (CommonFunctions2.IsValidUrl(objWeb.Url, _isScheduledTask, False, Nothing)) Then

                Dim dataRow As DataRow
                Dim datatableStore As DataRowCollection = Nothing
                Dim objTable As New DataTable()
                Dim strSiteRelativeUrl As String = Nothing
                Try
                    ' The select and both deletes run in turn on one connection, and any exception
                    ' among them lands in the catch below, so nothing is reported for this web in
                    ' that run.
                    Using objConnection As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                        ' Trailing slashes are dropped, so '/sites/hr/' is matched as '/sites/hr'
                        ' both for the exact URL and for the pattern of URLs below it.
                        strSiteRelativeUrl = objWeb.ServerRelativeUrl.TrimEnd("/"c)
                        ' Rows are matched by path, so a site's figures include rows logged under
                        ' its server-relative URL and the URLs below it. The column order
                        ' matters: later code reads index 1 as Total Hits and index 4 as Total
                        ' Page Views.
                        Using objSqlCommand As New System.Data.SqlClient.SqlCommand("Select [UserName] as [User], [ttotal] as [Total Hits], [rdate] as [Most Recent Day], [rdayhits] as [Most Recent Day Hits], [GetMethodCount] as [Total Page Views] from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (URL = @SiteUrl or URL like @SiteUrlBelow escape '\') ", objConnection)
                            objSqlCommand.Parameters.AddWithValue("@SiteUrl", strSiteRelativeUrl)
                            ' UrlsBelow turns the site path into the LIKE pattern for descendant
                            ' URLs; the escape '\' clause makes a backslash in that pattern mark
                            ' the next character as literal, so wildcard characters inside a path
                            ' can be matched as text.
                            objSqlCommand.Parameters.AddWithValue("@SiteUrlBelow", UrlsBelow(strSiteRelativeUrl))
                            Using SqlDataAdapter As New SqlClient.SqlDataAdapter(objSqlCommand)
                                SqlDataAdapter.Fill(objTable)
                            End Using
                        End Using

                        ' The delete runs only after the select has filled objTable, so the rows
                        ' just read are consumed and not counted again on a later run. The same
                        ' path match applies, so deleting for a parent site also removes rows
                        ' stored under its sub-site URLs.
                        Using objSqlCommandd As New System.Data.SqlClient.SqlCommand("Delete from UsageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @SiteUrl or url like @SiteUrlBelow escape '\')  ", objConnection)
                            ' This delete targets UsageHitsTable, a different table from the one
                            ' just read, with the same path match.
                            objSqlCommandd.Parameters.AddWithValue("@SiteUrl", strSiteRelativeUrl)
                            objSqlCommandd.Parameters.AddWithValue("@SiteUrlBelow", UrlsBelow(strSiteRelativeUrl))
                            objSqlCommandd.ExecuteNonQuery()
                        End Using

                        ' The table that was read is cleared last, with the same two parameters.
                        Using objSqlCommandd As New System.Data.SqlClient.SqlCommand("Delete from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @SiteUrl or url like @SiteUrlBelow escape '\')  ", objConnection)
                            objSqlCommandd.Parameters.AddWithValue("@SiteUrl", strSiteRelativeUrl)
                            objSqlCommandd.Parameters.AddWithValue("@SiteUrlBelow", UrlsBelow(strSiteRelativeUrl))
                            objSqlCommandd.ExecuteNonQuery()
                        End Using
                    End Using
                Catch ex As Exception
                    ' A failed read or delete is logged, and no row is written for this web.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", "IISBased", ex.Message & Chr(9) & objWeb.Url)
                    ' The web is disposed here because this return skips the common dispose at the
                    ' end.
                    objWeb.Dispose()
                    Return
                End Try

                Dim isProgressShown As Boolean = False

                ' From here one report row is written per user row; the branch further down
                ' handles the empty case.
                If (Not objTable Is Nothing AndAlso objTable.Rows.Count > 0) Then
                    Dim columnCount As Integer
                    ' Cancellation is checked once per web, before any row is written, so a cancel
                    ' request during the row loop takes effect only at the next web.
                    If NeedToCancelReportDataCollection2() Then
                        objWeb.Dispose()
                        Return
                    End If
                    datatableStore = objTable.Rows

                    ' First pass: totals across all users, needed before any row is built because
                    ' every row carries them; empty cells count as zero. Example: rows (alice, 5,
                    ' …, 7) and (bob, 3, …, 2) give totalUserHits 8 and totalHits 9.
                    For Each dataRow In datatableStore
                        If (Not dataRow Is Nothing) Then
                            For columnCount = 0 To objTable.Columns.Count - 1 Step 1
                                If (dataRow(columnCount).ToString <> "") Then
                                    If (columnCount = 1) Then
                                        ' Integer.Parse throws on non-numeric text, and the
                                        ' running Integer sum throws OverflowException past
                                        ' Integer.MaxValue; either ends the method in the outer
                                        ' catch, with nothing written for this web.
                                        totalUserHits = totalUserHits + Integer.Parse(dataRow(columnCount).ToString)
                                    End If

                                    If (columnCount = 4) Then
                                        totalHits = totalHits + Integer.Parse(dataRow(columnCount).ToString)
                                    End If
                                End If
                            Next
                        End If
                    Next

                    ' Second pass: one report row per user; each is saved and cleared before the
                    ' next, so an exception on one user loses only that user's row.
                    For Each dataRow In datatableStore
                        row = Nothing
                        userCounter = userCounter + 1
                        Try
                            If (Not dataRow Is Nothing) Then
                                row = _reportTable.NewRow
                                row("web URL") = objWeb.Url
                                row("web Title") = objWeb.Title

                                ' CountSubWebs fills iSubwebCount; a positive result is reduced by
                                ' one before it is stored, so 4 becomes 3 and 0 stays 0.
                                CountSubWebs(objWeb, iSubwebCount)
                                If iSubwebCount > 0 Then
                                    iSubwebCount = iSubwebCount - 1
                                End If
                                row("Number of sub-webs") = iSubwebCount
                                ' These dictionaries keep the first value per web URL, so for a
                                ' web with several users only the first row's figures are
                                ' recorded; the ContainsKey guard also keeps Add from throwing on
                                ' the repeats.
                                If Not SubwebCounts.ContainsKey(objWeb.Url) Then
                                    SubwebCounts.Add(objWeb.Url, iSubwebCount)
                                End If

                                row("Number of lists") = objWeb.Lists.Count
                                If Not ListCounts.ContainsKey(objWeb.Url) Then
                                    ListCounts.Add(objWeb.Url, CLng(objWeb.Lists.Count))
                                End If


                                ' Item counts of all lists in objWeb.Lists are added up, and the
                                ' total is recomputed for each user row.
                                Dim numberOFListItems As Double = 0.0000
                                Dim list As SPList
                                For Each list In objWeb.Lists
                                    numberOFListItems = numberOFListItems + list.ItemCount
                                Next
                                row("Number of list items") = numberOFListItems
                                If Not ListItemCounts.ContainsKey(objWeb.Url) Then
                                    ListItemCounts.Add(objWeb.Url, CLng(numberOFListItems))
                                End If


                                numberOFListItems = 0.0000
                                ' iSubwebCount is cleared so the next row's CountSubWebs call does
                                ' not start from this row's value.
                                iSubwebCount = 0
                                Dim objSite As SPSite = Nothing
                                objSite = New SPSite(objWeb.Url)
                                Dim usage As SPSite.UsageInfo
                                Dim listCount = 0
                                Dim Storagedecimal As Decimal = Nothing
                                ' When the returned size is not positive, dStroageUsed keeps the
                                ' value it already had: zero on the first row, the previous row's
                                ' size afterwards.
                                Storagedecimal = GetWebSizeFromContentDatabases(objWeb, False)
                                If Storagedecimal > 0 Then
                                    If (Storagedecimal > 0) Then
                                        ' Decimal.Round to two places uses banker's rounding by
                                        ' default: 12.3456 becomes 12.35, while 12.345 becomes
                                        ' 12.34.
                                        Storagedecimal = Decimal.Round(Storagedecimal, 2)
                                    End If
                                    dStroageUsed = Convert.ToDouble(Storagedecimal)
                                End If

                                ' The SPSite opened above is only used to read Usage and is
                                ' disposed straight away.
                                usage = objSite.Usage
                                objSite.Dispose()
                                row("Storage (MB)") = dStroageUsed
                                Storagedecimal = 0.0000


                                ' Every user row carries the same web-wide page-view total from
                                ' the first pass, not the user's own count; in the example both
                                ' rows get 9.
                                row("Total Page Views") = totalHits
                                If Not PageViewCounts.ContainsKey(objWeb.Url) Then
                                    PageViewCounts.Add(objWeb.Url, totalHits)
                                End If

                                If Not StorageSizes.ContainsKey(objWeb.Url) Then
                                    StorageSizes.Add(objWeb.Url, dStroageUsed)
                                End If

                                ' Only the calendar date is kept here; the time part is dropped.
                                row("Created Date") = objWeb.Created.Date
                                row("Modified Date") = objWeb.LastItemModifiedDate.Date
                                Dim userString As String = ""
                                ' Only the first two selected columns, User and Total Hits, are
                                ' copied because the loop stops at index 2; they go to report
                                ' positions 9 and 10, so the report table must keep its per-user
                                ' fields there. Empty values are stored as empty strings.
                                For columnCount = 0 To objTable.Columns.Count - 1 Step 1
                                    If (columnCount = 2) Then
                                        Exit For
                                    End If
                                    If columnCount = 0 Then
                                        ' VisitedUsers collects distinct user names across all
                                        ' webs processed; String.Equals compares ordinally and
                                        ' case-sensitively, so 'USER1' and 'user1' are kept as two
                                        ' entries.
                                        If Not VisitedUsers.Exists(Function(u) u.Equals(dataRow(columnCount).ToString)) Then
                                            VisitedUsers.Add(dataRow(columnCount).ToString)
                                        End If
                                    End If
                                    If (Not (dataRow(columnCount).ToString = "")) Then
                                        row(9 + columnCount) = dataRow(columnCount).ToString

                                    Else
                                        row(9 + columnCount) = ""
                                    End If

                                Next
                                ' The visited-user count is the number of rows read, one per user,
                                ' so the two-row example gives 2 on both rows.
                                row("Number of visited users") = objTable.Rows.Count
                                If Not VisitedUserCounts.ContainsKey(objWeb.Url) Then
                                    VisitedUserCounts.Add(objWeb.Url, objTable.Rows.Count)
                                End If

                                ' The web-wide hit total goes on every row, so the example's rows
                                ' both carry 8 here while their per-user columns hold 5 and 3.
                                row("Total Hits") = totalUserHits
                                If Not TotalHitCounts.ContainsKey(objWeb.Url) Then
                                    TotalHitCounts.Add(objWeb.Url, totalUserHits)
                                End If
                            End If


                        Catch ex As Exception
                            ' A failure while building a row is logged with the web URL, and the
                            ' partly built row is not saved.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", "Data", ex.Message & Chr(9) & objWeb.Url)
                            row = Nothing
                        End Try

                        ' Update sends the newly added row to the database, then Clear empties the
                        ' in-memory table so the next Update inserts only the next row.
                        If row IsNot Nothing Then _reportTable.Rows.Add(row)
                        row = Nothing
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                        ' Progress is reported once per web, after its first row has been saved.
                        If Not isProgressShown Then
                            Call UpdateProgressStatus2("Retrieving " & _reportName & " information from '" & IIf(Not objWeb.Title = "", objWeb.Title, objWeb.Url) & "'", 0)
                            isProgressShown = True
                        End If


                    Next
                End If
                ' Placeholder path: when no usage rows matched, a single row with the same web
                ' figures and zero hits is written, so the web still appears in the report.
                If (objTable Is Nothing OrElse objTable.Rows.Count = 0) Then
                    Dim noUsageRow As DataRow = Nothing
                    noUsageRow = Nothing
                    noUsageRow = _reportTable.NewRow
                    noUsageRow("web URL") = objWeb.Url
                    noUsageRow("web Title") = objWeb.Title

                    CountSubWebs(objWeb, iSubwebCount)
                    If iSubwebCount > 0 Then
                        iSubwebCount = iSubwebCount - 1
                    End If
                    noUsageRow("Number of sub-webs") = iSubwebCount
                    If Not SubwebCounts.ContainsKey(objWeb.Url) Then
                        SubwebCounts.Add(objWeb.Url, iSubwebCount)
                    End If

                    noUsageRow("Number of lists") = objWeb.Lists.Count
                    If Not ListCounts.ContainsKey(objWeb.Url) Then
                        ListCounts.Add(objWeb.Url, CLng(objWeb.Lists.Count))
                    End If


                    Dim numberOFListItems As Double = 0.0000
                    Dim list As SPList
                    For Each list In objWeb.Lists
                        numberOFListItems = numberOFListItems + list.ItemCount
                    Next
                    noUsageRow("Number of list items") = numberOFListItems
                    If Not ListItemCounts.ContainsKey(objWeb.Url) Then
                        ListItemCounts.Add(objWeb.Url, CLng(numberOFListItems))
                    End If


                    numberOFListItems = 0.0000
                    iSubwebCount = 0
                    Dim objSite As SPSite = Nothing
                    objSite = New SPSite(objWeb.Url)
                    Dim usage As SPSite.UsageInfo
                    Dim listCount = 0
                    Dim Storagedecimal As Decimal = Nothing
                    Storagedecimal = GetWebSizeFromContentDatabases(objWeb, False)
                    If Storagedecimal > 0 Then
                        If (Storagedecimal > 0) Then
                            Storagedecimal = Decimal.Round(Storagedecimal, 2)
                        End If
                        dStroageUsed = Convert.ToDouble(Storagedecimal)
                    End If

                    usage = objSite.Usage
                    objSite.Dispose()
                    noUsageRow("Storage (MB)") = dStroageUsed
                    Storagedecimal = 0.0000


                    ' totalHits is still zero here because the summing pass did not run.
                    noUsageRow("Total Page Views") = totalHits

                    ' No page-view, visited-user or total-hit dictionary entry is made for a web
                    ' without usage; only structural figures and storage are recorded.
                    If Not StorageSizes.ContainsKey(objWeb.Url) Then
                        StorageSizes.Add(objWeb.Url, dStroageUsed)
                    End If

                    noUsageRow("Created Date") = objWeb.Created.Date
                    noUsageRow("Modified Date") = objWeb.LastItemModifiedDate.Date
                    Dim columnCount As Integer
                    ' Usage columns are set to zero or empty text explicitly instead of being left
                    ' null.
                    noUsageRow("Number of visited users") = 0
                    noUsageRow("Total Hits") = 0
                    noUsageRow("User") = ""
                    noUsageRow("User Hits") = 0
                    Dim userString As String = ""


                    _reportTable.Rows.Add(noUsageRow)
                    noUsageRow = Nothing
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()

                    If Not isProgressShown Then
                        Call UpdateProgressStatus2("Retrieving " & _reportName & " information from '" & IIf(Not objWeb.Title = "", objWeb.Title, objWeb.Url) & "'", 0)
                        isProgressShown = True
                    End If
                End If


                datatableStore = Nothing
                objTable = Nothing
            End If
            objWeb.Dispose()
            ' A full collection is forced each time this method finishes, including for webs that
            ' failed the URL check.
            GC.Collect()

        Catch exp As Exception
            ' Exceptions outside the inner handlers, such as a parse or overflow in the summing
            ' pass or any failure in the placeholder path, are logged with the web URL and end
            ' processing of this web.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", exp.Message & Chr(9) & objWeb.Url)
            objWeb.Dispose()
        End Try
    End Sub
#End Region

#Region "Function To Write To Site Usage Info Into DB Based On Usage log In Site Collection Level "
    ''' <summary>
    ''' Function provides functionality to Collect site Usage Information based On Usage log In Site collection level 
    ''' </summary>
    Private Sub WriteSiteUsageFromUsageData(ByVal objWeb As SPWeb)
        ' Same ownership rule as the IIS-based routine: objWeb is disposed on every exit after the
        ' null check, and a sub-web is disposed here only when cancellation interrupts the sub-web
        ' loop.
        Try
            Dim iSubwebCount As Long = Nothing
            Dim dStroageUsed As Double = Nothing
            Dim row As DataRow = Nothing
            Dim retVal As UInteger = Nothing
            Dim url As String = String.Empty
            Dim totalUserHits As Integer = Nothing
            Dim totalHits As Integer = Nothing
            Dim datatableEnum As IEnumerator = Nothing
            Dim userCounter As Integer = 0
            Dim pageNoteRemoveCheckPoint As Boolean = False


            If objWeb Is Nothing Then
                Return
            End If


            If (CommonFunctions2.IsValidUrl(objWeb.Url, _isScheduledTask, False, Nothing)) Then
                Dim dataRow As DataRow

                Dim datatableStore As DataRowCollection = Nothing
                Dim objTable As New DataTable()
                ' Usage comes from SharePoint's per-user report for the last month, not from the
                ' application database, so nothing is deleted and the same data can be reported
                ' again on a later run.
                objTable = objWeb.GetUsageData(SPUsageReportType.user, SPUsagePeriodType.lastMonth)

                If (Not objTable Is Nothing AndAlso objTable.Rows.Count > 0) Then
                    Dim columnCount As Integer
                    If NeedToCancelReportDataCollection2() Then
                        objWeb.Dispose()
                        Return
                    End If

                    datatableStore = objTable.Rows
                    ' When _reportScope is 3, _totalCount is replaced by this web's user-row
                    ' count.
                    If Me._reportScope = 3 Then
                        Me._totalCount = datatableStore.Count
                    End If

                    ' Only column 1 is summed here; no page-view total is built, so rows from this
                    ' routine leave Total Page Views unset.
                    For Each dataRow In datatableStore

                        If (Not dataRow Is Nothing) Then
                            For columnCount = 0 To objTable.Columns.Count - 1 Step 1
                                If (Not dataRow(columnCount).ToString = "") Then
                                    If (columnCount = 1) Then
                                        totalUserHits = totalUserHits + Integer.Parse(dataRow(columnCount).ToString)
                                    End If
                                End If
                            Next
                        End If

                    Next

                    For Each dataRow In datatableStore
                        row = Nothing
                        userCounter = userCounter + 1
                        ' Unlike the IIS routine, progress is updated once for every user row.
                        Call UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(Not objWeb.Title = "", objWeb.Title, objWeb.Url) & "'", 0)

                        ' Rows are built without a per-row handler, so any exception here ends the
                        ' method through the outer catch, after earlier rows have already been
                        ' saved.
                        If (Not dataRow Is Nothing) Then
                            row = _reportTable.NewRow
                            row("web URL") = objWeb.Url
                            row("web Title") = objWeb.Title

                            CountSubWebs(objWeb, iSubwebCount)

                            If iSubwebCount > 0 Then
                                iSubwebCount = iSubwebCount - 1
                            End If
                            row("Number of sub-webs") = iSubwebCount
                            If Not SubwebCounts.ContainsKey(objWeb.Url) Then
                                SubwebCounts.Add(objWeb.Url, iSubwebCount)
                            End If

                            row("Number of lists") = objWeb.Lists.Count
                            If Not ListCounts.ContainsKey(objWeb.Url) Then
                                ListCounts.Add(objWeb.Url, CLng(objWeb.Lists.Count))
                            End If

                            Dim numberOFListItems As Double = 0.0000
                            Dim list As SPList
                            For Each list In objWeb.Lists
                                numberOFListItems = numberOFListItems + list.ItemCount
                            Next
                            row("Number of list items") = numberOFListItems
                            If Not ListItemCounts.ContainsKey(objWeb.Url) Then
                                ListItemCounts.Add(objWeb.Url, CLng(numberOFListItems))
                            End If


                            numberOFListItems = 0.0000
                            iSubwebCount = 0
                            Dim objSite As SPSite = Nothing
                            objSite = New SPSite(objWeb.Url)
                            Dim usage As SPSite.UsageInfo
                            Dim listCount = 0
                            Dim storagedecimal As Decimal = Nothing
                            storagedecimal = GetWebSizeFromContentDatabases(objWeb, False)
                            If storagedecimal > 0 Then
                                If (storagedecimal > 0) Then
                                    storagedecimal = Decimal.Round(storagedecimal, 2)
                                End If
                                dStroageUsed = Convert.ToDouble(storagedecimal)
                            End If
                            usage = objSite.Usage
                            objSite.Dispose()
                            row("Storage (MB)") = dStroageUsed
                            storagedecimal = 0.0000


                            If Not StorageSizes.ContainsKey(objWeb.Url) Then
                                StorageSizes.Add(objWeb.Url, dStroageUsed)
                            End If

                            ' Full timestamps are stored here, while the IIS routine keeps only
                            ' the date part.
                            row("Created Date") = objWeb.Created
                            row("Modified Date") = objWeb.LastItemModifiedDate

                            Dim userString As String = ""
                            ' Same copying rule as the IIS routine: the first two columns of the
                            ' usage table go to report positions 9 and 10, and VisitedUsers gains
                            ' each new name.
                            For columnCount = 0 To objTable.Columns.Count - 1 Step 1
                                If (columnCount = 2) Then
                                    Exit For
                                End If

                                If columnCount = 0 Then
                                    If Not VisitedUsers.Exists(Function(u) u.Equals(dataRow(columnCount).ToString)) Then
                                        VisitedUsers.Add(dataRow(columnCount).ToString)
                                    End If
                                End If

                                If (Not (dataRow(columnCount).ToString = "")) Then
                                    row(9 + columnCount) = dataRow(columnCount).ToString

                                Else

                                    row(9 + columnCount) = ""
                                End If

                            Next
                            row("Number of visited users") = objTable.Rows.Count

                            If Not VisitedUserCounts.ContainsKey(objWeb.Url) Then
                                VisitedUserCounts.Add(objWeb.Url, objTable.Rows.Count)
                            End If

                            row("Total Hits") = totalUserHits
                            If Not TotalHitCounts.ContainsKey(objWeb.Url) Then
                                TotalHitCounts.Add(objWeb.Url, totalUserHits)

                            End If
                        End If
                        ' Each row is saved and the in-memory table emptied before the next row,
                        ' as in the IIS routine.
                        _reportTable.Rows.Add(row)
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                        row = Nothing
                    Next
                End If
                ' The placeholder row is written when GetUsageData returns Nothing or a table
                ' with no rows.
                If (objTable Is Nothing OrElse objTable.Rows.Count = 0) Then

                    ' As with the user rows, this placeholder leaves Total Page Views unset.
                    row = Nothing
                    row = _reportTable.NewRow
                    row("web URL") = objWeb.Url
                    row("web Title") = objWeb.Title

                    CountSubWebs(objWeb, iSubwebCount)
                    If iSubwebCount > 0 Then
                        iSubwebCount = iSubwebCount - 1
                    End If
                    row("Number of sub-webs") = iSubwebCount
                    If Not SubwebCounts.ContainsKey(objWeb.Url) Then
                        SubwebCounts.Add(objWeb.Url, iSubwebCount)
                    End If

                    row("Number of lists") = objWeb.Lists.Count
                    If Not ListCounts.ContainsKey(objWeb.Url) Then
                        ListCounts.Add(objWeb.Url, CLng(objWeb.Lists.Count))
                    End If


                    Dim numberOFListItems As Double = 0.0000
                    Dim list As SPList
                    For Each list In objWeb.Lists
                        numberOFListItems = numberOFListItems + list.ItemCount
                    Next
                    row("Number of list items") = numberOFListItems
                    If Not ListItemCounts.ContainsKey(objWeb.Url) Then
                        ListItemCounts.Add(objWeb.Url, CLng(numberOFListItems))
                    End If


                    numberOFListItems = 0.0000
                    iSubwebCount = 0
                    Dim objSite As SPSite = Nothing
                    objSite = New SPSite(objWeb.Url)
                    Dim usage As SPSite.UsageInfo
                    Dim listCount = 0
                    Dim Storagedecimal As Decimal = Nothing
                    Storagedecimal = GetWebSizeFromContentDatabases(objWeb, False)
                    If Storagedecimal > 0 Then
                        If (Storagedecimal > 0) Then
                            Storagedecimal = Decimal.Round(Storagedecimal, 2)
                        End If
                        dStroageUsed = Convert.ToDouble(Storagedecimal)
                    End If

                    usage = objSite.Usage
                    objSite.Dispose()
                    row("Storage (MB)") = dStroageUsed
                    Storagedecimal = 0.0000


                    If Not StorageSizes.ContainsKey(objWeb.Url) Then
                        StorageSizes.Add(objWeb.Url, dStroageUsed)
                    End If

                    row("Created Date") = objWeb.Created
                    row("Modified Date") = objWeb.LastItemModifiedDate
                    row("Number of visited users") = 0
                    row("Total Hits") = 0
                    row("User") = ""
                    row("User Hits") = 0
                    Dim userString As String = ""

                    _reportTable.Rows.Add(row)
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    row = Nothing

                End If
                If (Not datatableStore Is Nothing) Then

                    datatableStore = Nothing
                End If
                If (Not objTable Is Nothing) Then


                    objTable = Nothing
                End If
                ' For _reportScope values 1 and 2 the walk continues into child webs, only for
                ' webs that passed the URL check and only after this web's own rows are saved.
                If (Me._reportScope = 2 Or Me._reportScope = 1) Then
                    ' GetSubwebsForCurrentUser returns only the child webs the running account can
                    ' access, so others are not visited.
                    Dim objSubWebs = objWeb.GetSubwebsForCurrentUser
                    Dim subWeb As SPWeb
                    For Each subWeb In objSubWebs
                        ' Cancellation is checked before each child web; on cancel both the
                        ' pending child and the parent are disposed before returning.
                        If (NeedToCancelReportDataCollection2()) Then
                            subWeb.Dispose()
                            objWeb.Dispose()
                            Return
                        End If

                        ' Each child is checked with CheckSitePermission2 first and then handed to
                        ' WriteSiteUsageInfo.
                        CheckSitePermission2(subWeb)
                        Call UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(Not subWeb.Title = "", subWeb.Title, subWeb.Url) & "'", 0)
                        WriteSiteUsageInfo(subWeb)
                    Next
                End If

            End If
            objWeb.Dispose()
            GC.Collect()
        Catch exp As Exception
            ' Any exception in this routine, including one raised while walking sub-webs, is
            ' logged with the web URL and ends processing of this web.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnUsageData()", exp.Message & Chr(9) & objWeb.Url)
            objWeb.Dispose()
        End Try
    End Sub
#End Region

#End Region
End Class
