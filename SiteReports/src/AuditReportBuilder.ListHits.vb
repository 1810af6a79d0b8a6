' Gathers hit counts for SharePoint lists and writes one summary row per list into _reportTable,
' which _reportAdapter then saves to the database. There are two sources.
' WriteListHitsFromUsageData reads the web's last-month usage data and filters it by the report
' date range chosen through Ecey5. WriteListHitsFromIisLog reads the UsageListHitsTable rows that
' WriteListHitsInitialIntoDb copies out of UsageHitsTable, so that method should run first; if the
' table is missing, the failed query is logged and the list gets a zero row. CollectHitsDetails
' and CollectSubWebs fill the shared Common.ListOfUrlToCalculateData with web URLs, and the
' usage-data path rewrites the shared Common.ReportStartDate and Common.ReportEndDate for every
' matching row.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Threading
Imports System.Web
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "Fields"

    ''' <summary>
    ''' Compared against "Last N Days", "Today", "Yesterday", "This Week", "Last Week" and "Custom"
    ''' to pick the date range; any other value leaves the Common report dates as they already were.
    ''' </summary>
    Private Ecey5 As String

#End Region

#Region "Additional Application Code"

    ''' <summary>
    ''' To write the Hits info of list into DB, based on Usage Data
    ''' </summary>
    Private Sub WriteListHitsFromUsageData(ByVal WebInScope As SPWeb, ByVal ListInScope As SPList)

        ' Any failure is logged with the web URL and is not rethrown, so the caller moves on to
        ' the next list and this list gets no row.
        Try
            Me.UpdateStatus("Retrieving " & Me._reportLabel & " information for '" & ListInScope.Title & "' in '" & WebInScope.Title & "'", 0)
            Dim ListURL As String = ""
            Dim IsDetailsWriten As Boolean = False
            Dim LastDate As New Date
            Dim LastDateHits As Long
            Dim TotalHits As Long
            Dim Last31DaysHits As Long
            Dim UsageDataTable As New DataTable("SiteUsage")
            ' Columns are read by position below: 1 and 0 form the URL, 2 and 3 are summed, 4 is
            ' the access date text and 5 is the hit count on that date.
            UsageDataTable = WebInScope.GetUsageData(SPUsageReportType.url, SPUsagePeriodType.lastMonth)

            If Not (UsageDataTable Is Nothing) Then
                Dim rows() As DataRow
                rows = UsageDataTable.Select(Nothing, Nothing, DataViewRowState.CurrentRows)

                Dim culture As New CultureInfo(WebInScope.Locale.LCID, False)
                Dim AccessDate As DateTime = DateTime.UtcNow
                Dim row As DataRow

                For Each row In rows
                    AccessDate = DateTime.UtcNow
                    ' Folder and page are joined and lowercased so the test for a page under the
                    ' list root folder (not under a longer folder name) ignores case.
                    ListURL = row.Item(1).ToString() & "/" & row.Item(0).ToString()
                    ListURL = ListURL.ToLower
                    If ListURL.StartsWith(ListInScope.RootFolder.Url.ToLower & "/") Then
                        Dim DateTimeCheck As Boolean = False
                        ' On a failed parse TryParse sets AccessDate to DateTime.MinValue, so the
                        ' row falls before any range whose start is later than that.
                        If Not DateTime.TryParse(CType(row.Item(4), String), culture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, AccessDate) Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsInfoIntoDB()", "Unable to parse usage datetime string (assume universal) to datetime object", row.Item(4))
                        End If
                        ' A locked range with zero days clears the shared days option; the range
                        ' used below still comes from Ecey5.
                        If _daysRangeLocked And _reportDays = 0 Then
                            Common.ReportDaysOptionSelected = False
                        End If
                        If Ecey5 = "Last N Days" Then
                            If _daysRangeLocked = False Then
                                ' When the range is not locked, the day count is refreshed from
                                ' Common only if Common reports that it changed; otherwise the
                                ' earlier _reportDays stays.
                                If Common.IsReportDaysDateRangeChanged Then
                                    _reportDays = Common.ReportDays
                                End If
                            End If
                            ' The range is rebuilt for every matching row in UTC. For example,
                            ' _reportDays = 7 on 10 March UTC gives a start of 3 March 00:00 and
                            ' an end of now.
                            Common.ReportStartDate = DateTime.UtcNow.Date.AddDays(-_reportDays)
                            Common.ReportEndDate = DateTime.UtcNow

                            ' Both ends are inclusive: only a date strictly before the start or
                            ' after the end fails.
                            DateTimeCheck = If((DateTime.Compare(AccessDate, Common.ReportStartDate) < 0) OrElse ((DateTime.Compare(AccessDate, Common.ReportEndDate) > 0)), False, True)
                        Else
                            ' These ranges use local DateTime.Now, not UTC, and each whole-day
                            ' range ends one second before the next midnight, at 23:59:59.
                            If (Ecey5 = "Today") Then
                                Common.ReportStartDate = DateTime.Now.Date
                                Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
                            ElseIf (Ecey5 = "Yesterday") Then
                                Common.ReportStartDate = DateTime.Now.Date.AddDays(-1)
                                Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
                            ElseIf (Ecey5 = "This Week") Then
                                Common.ReportStartDate = Now.Date
                                Dim dayFirstDayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                ' Steps back one day at a time until the current culture's first
                                ' weekday is reached. For example, on a Thursday with Monday as
                                ' the first day, this steps back three days to Monday.
                                While (Common.ReportStartDate.DayOfWeek <> dayFirstDayOfWeek)
                                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                                End While
                                Common.ReportEndDate = DateTime.Now
                            ElseIf (Ecey5 = "Last Week") Then
                                Common.ReportStartDate = Now.Date
                                Dim dayFirstDayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                While (Common.ReportStartDate.DayOfWeek <> dayFirstDayOfWeek)
                                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                                End While

                                ' Last Week moves seven days back from this week's start and ends
                                ' one second before this week's start. For example, if this week
                                ' starts on Monday the 14th, the range runs from the 7th 00:00 to
                                ' the 13th 23:59:59.
                                Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                                Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                                Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)
                            ElseIf (Ecey5 = "Custom") Then
                                Common.ReportStartDate = _customStartDate
                                Common.ReportEndDate = _customEndDate

                            End If

                            DateTimeCheck = If((DateTime.Compare(AccessDate, Common.ReportStartDate) < 0) OrElse ((DateTime.Compare(AccessDate, Common.ReportEndDate) > 0)), False, True)
                        End If

                        ' Once any row falls within the range, the flag stays True for the rest of
                        ' the list, and the list's summary row is written.
                        If DateTimeCheck = True Then
                            IsDetailsWriten = DateTimeCheck
                        End If

                        ' Totals take in every row under the list folder, whether or not its date
                        ' passed the range check. The range check decides only whether a row is
                        ' written.
                        For col As Integer = 0 To UsageDataTable.Columns.Count - 1
                            If col = 2 Then
                                TotalHits += row.Item(col)
                            ElseIf col = 3 Then
                                Last31DaysHits += row.Item(3)
                            ElseIf col = 4 Then
                                ' Keeps the latest access date and sums the hits of rows that
                                ' share it. For example, rows dated 1 March (2 hits), 5 March (4)
                                ' and 5 March (1) give LastDate 5 March and LastDateHits 5.
                                If LastDate < AccessDate Then
                                    LastDate = AccessDate
                                    LastDateHits = CLng(row.Item(col + 1))
                                ElseIf LastDate = AccessDate Then
                                    LastDate = AccessDate
                                    LastDateHits += row.Item(5)
                                End If

                            End If
                        Next
                    End If
                Next

                ' One summary row is written per list, and only when at least one of its usage
                ' rows fell within the range.
                If IsDetailsWriten Then
                    Dim dRow As DataRow = _reportTable.NewRow()
                    dRow("Web URL") = WebInScope.Url
                    dRow("Web Title") = WebInScope.Title
                    dRow("List Name") = ListInScope.Title
                    dRow("Total Hits") = TotalHits
                    dRow("Last 31 day hits") = Last31DaysHits
                    dRow("Last Accessed Date") = LastDate
                    dRow("Last Accessed Date Hits") = LastDateHits


                    _reportTable.Rows.Add(dRow)

                    'Update DB
                    If Not dRow Is Nothing Then
                        dRow = Nothing
                    End If
                    ' Update saves the added row. Clearing the table afterwards stops the next
                    ' list's Update from seeing this row again.
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                End If
            End If
            If Not UsageDataTable Is Nothing Then
                UsageDataTable = Nothing
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsInfoIntoDBBasedOnUsageData()", ex.Message & vbTab & WebInScope.Url)
        End Try
    End Sub

    ''' <summary>
    ''' To write the list hits Info into the DB based on IIS Log
    ''' </summary>
    Private Sub WriteListHitsFromIisLog(ByVal WebInScope As SPWeb, ByVal ListInScope As SPList)

        ' Failures are logged and not rethrown. WebInScope is disposed only when the method gets
        ' through without an exception, so callers must not use it afterwards.
        Try
            Me.UpdateStatus("Retrieving " & Me._reportLabel & " information for '" & ListInScope.Title & "' in '" & WebInScope.Title & "'", 0)

            Dim ListURL As String = ""
            Dim IsDetailsWriten As Boolean = False
            Dim LastDate As Date = Date.MinValue
            Dim LastDateHits As Long
            Dim TotalHits As Long
            Dim Last31DaysHits As Long
            Dim da1 As SqlDataAdapter

            Dim UsageDataTable As New DataTable("SiteUsage")
            Try
                ' A failed open or query is only logged, so UsageDataTable stays empty and the
                ' list is still reported with zero hits below.
                Using con As SqlConnection = Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    Dim WebInScopeURL As String = WebInScope.ServerRelativeUrl
                    Dim ListInScopeURL As String = ListInScope.RootFolder.ServerRelativeUrl
                    ' The list folder itself and every row under it match, but not a longer
                    ' list path that merely starts with it (Tasks and TasksArchive).
                    Using cmd1 As SqlCommand = New SqlCommand("Select * from UsageListHitsTable" & Common.TaskTableName & " where (URL = @ListUrl or URL " &
                                                              "like @ListUrl + '/%')", con)
                        ' A missing root folder URL becomes an empty string, which makes the
                        ' pattern '/%' match every row.
                        cmd1.Parameters.Add("@ListUrl", SqlDbType.VarChar, -1).Value = If(ListInScopeURL, String.Empty)
                        da1 = New SqlDataAdapter(cmd1)
                        Dim cmdBuilder1 As SqlCommandBuilder = New SqlCommandBuilder(da1)
                        da1.Fill(UsageDataTable)

                    End Using
                End Using
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListHitsInfoIntoDBBasedOnIISLog()", "IISBased", ex.Message & vbTab & WebInScope.Url)
            End Try

            ' UsageDataTable is created above and never set to Nothing before this point, so every
            ' list reaches here, even with no rows.
            If Not (UsageDataTable Is Nothing) Then
                Dim rows() As DataRow
                rows = UsageDataTable.Select(Nothing, Nothing, DataViewRowState.CurrentRows)

                Dim culture As New CultureInfo(WebInScope.Locale.LCID, False)
                Dim AccessDate As DateTime = DateTime.UtcNow

                Dim ListReqPath As String
                For Each row As DataRow In rows
                    ListReqPath = CType(row.Item(0), String)

                    ' Positions follow the non-monthly schema created in
                    ' WriteListHitsInitialIntoDb: 2 TotalHits, 3 RecentDate, 4 RecentDayHits and 5
                    ' Last31DayHits.
                    TotalHits += row.Item(2)
                    Last31DaysHits += row.Item(5)

                    ' Rows dated 5 March (3 hits), 7 March (2) and 7 March (4) leave LastDate at 7
                    ' March with LastDateHits 6. LastDate starts at Date.MinValue, so the first
                    ' row always sets it.
                    If row.Item(3) > LastDate Then
                        LastDate = row.Item(3)
                        LastDateHits = row.Item(4)
                    ElseIf row.Item(3) = LastDate Then
                        LastDateHits += row.Item(4)
                    End If

                    IsDetailsWriten = True

                Next

                Dim dRow As DataRow = _reportTable.NewRow()
                If IsDetailsWriten Then

                    dRow("Web URL") = WebInScope.Url
                    dRow("Web Title") = WebInScope.Title
                    dRow("List URL") = ListInScope.RootFolder.ServerRelativeUrl
                    dRow("List Name") = ListInScope.Title
                    dRow("Total Hits") = TotalHits
                    dRow("Last 31 day hits") = Last31DaysHits
                    dRow("Last Accessed Date") = LastDate
                    dRow("Last Accessed Date Hits") = LastDateHits

                Else
                    ' A list with no hit rows still gets a row, with Total Hits and Last Accessed
                    ' Date Hits set to 0 and the date and 31-day columns set to null.
                    dRow("Web URL") = WebInScope.Url
                    dRow("Web Title") = WebInScope.Title
                    dRow("List URL") = ListInScope.RootFolder.ServerRelativeUrl
                    dRow("List Name") = ListInScope.Title
                    dRow("Total Hits") = 0
                    dRow("Last 31 day hits") = DBNull.Value
                    dRow("Last Accessed Date") = DBNull.Value
                    dRow("Last Accessed Date Hits") = 0
                End If
                _reportTable.Rows.Add(dRow)
                If Not dRow Is Nothing Then
                    dRow = Nothing
                End If
                ' Save this list's row, then empty the in-memory table so the next list starts
                ' with no rows.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()

            End If
            If Not UsageDataTable Is Nothing Then
                UsageDataTable = Nothing
            End If
            WebInScope.Dispose()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsInfoIntoDBBasedOnIISLog()", ex.Message & vbTab & WebInScope.Url)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds Common.ListOfUrlToCalculateData for a scope mode. Modes 2 and 3 add only this web's
    ''' URL, mode 1 adds it together with every subweb under it, and any other mode leaves the list
    ''' empty.
    ''' </summary>
    Public Sub CollectHitsDetails(ByVal WebInScope As SPWeb)
        Try
            Common.ListOfUrlToCalculateData.Clear()
            ' Each case has its own handler, so a failure is logged with its scope number; the
            ' outer handler catches anything else.
            Select Case _scopeMode
                Case 3
                    Try
                        Common.ListOfUrlToCalculateData.Add(WebInScope.Url)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message & vbTab & "Scope 3")
                    End Try
                Case 2
                    Try
                        Common.ListOfUrlToCalculateData.Add(WebInScope.Url)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message & vbTab & "Scope 2")
                    End Try

                Case 1
                    Try
                        Common.ListOfUrlToCalculateData.Add(WebInScope.Url)
                        ' The parent URL is added before the walk, so the list is in depth-first
                        ' pre-order, with each web ahead of its subwebs.
                        CollectSubWebs(WebInScope)

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message, "Scope 1")
                    End Try

            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectHitsDetailsBasedOnScope()", ex.Message, WebInScope.Url)
        End Try
    End Sub

    Private Sub CollectSubWebs(ByVal WebInScope As SPWeb)
        Dim WebUrl As String = String.Empty
        Dim SubWebsInSite As SPWebCollection

        Try
            WebUrl = WebInScope.Url
            ' Only subwebs the current user can access are returned, so webs hidden from that user
            ' are left out.
            SubWebsInSite = WebInScope.GetSubwebsForCurrentUser()

            For Each oSubWeb As SPWeb In SubWebsInSite
                ' When IsCancellationRequested returns True the walk stops, and URLs gathered so far stay in the
                ' list.
                If Me.IsCancellationRequested() Then
                    Exit For
                End If
                Try
                    ' A subweb whose walk fails is logged after its URL may already have been
                    ' added, and the loop carries on with the next sibling.
                    Common.ListOfUrlToCalculateData.Add(oSubWeb.Url)
                    Me.CollectSubWebs(oSubWeb)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSubWebsInToList()", "Enumerating each subwebs", ex.Message)
                Finally
                    ' Each subweb is disposed only after its whole subtree has been walked,
                    ' because the recursive call still reads it.
                    If Not oSubWeb Is Nothing Then
                        oSubWeb.Dispose()
                        oSubWeb = Nothing
                    End If
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSubWebsInToList()", ex.Message, WebUrl)
        End Try
    End Sub

    ''' <summary>
    ''' To move the hits of the selected lists from the usage hits table into the list hits table
    ''' </summary>
    Private Sub WriteListHitsInitialIntoDb(ByVal WebInScope As SPWeb, ByVal SelectedUrls As List(Of String))
        ' Failures while creating the table or reading the URL list are logged with the web URL
        ' and stop the whole move; a failure on a single URL is handled inside the loop.
        Try
            Using con As SqlConnection = Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                ' The table is created only if missing. The monthly-usage report gets four
                ' columns; other reports get the seven-column layout that WriteListHitsFromIisLog
                ' reads by position.
                If Not Data.DoesTableExistsInDatabase(con, "UsageListHitsTable" & Common.TaskTableName, "") Then
                    If Common.GReportName = "List Hits - Monthly Usage" Then
                        Using cmdCreate As SqlCommand = New SqlCommand("Create Table UsageListHitsTable" & Common.TaskTableName & " ( [URL] varchar(max),[UserName] varchar(max),[RecentDate] datetime,[RecentDayHits] integer)", con)
                            cmdCreate.ExecuteNonQuery()
                        End Using
                    Else
                        Using cmdCreate As SqlCommand = New SqlCommand("Create Table UsageListHitsTable" & Common.TaskTableName & " ( [URL] varchar(max),[UserName] varchar(max),[TotalHits] integer,[RecentDate] datetime,[RecentDayHits] integer,[Last31DayHits] integer, [GetMethodCount] integer)", con)
                            cmdCreate.ExecuteNonQuery()
                        End Using
                    End If
                End If
                ' A second connection holds the open reader, while the inserts and deletes run on
                ' con, which would otherwise be busy with the reader.
                Using conList As SqlConnection = Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    Using cmdList As SqlCommand = New SqlCommand("select DISTINCT AbsoluteUrl, ID from [ListOfURL" & Common.TaskTableName & "]  order by ID desc", conList)
                        ' Only a list holding exactly one entry, "All", selects every URL; any
                        ' other list is matched against each AbsoluteUrl exactly.
                        Dim IsAllSelected As Boolean = If(SelectedUrls.Count <> 1 OrElse SelectedUrls(0) <> "All", False, True)
                        Using reader As SqlDataReader = cmdList.ExecuteReader()
                            Dim AbsoluteUrl As String = String.Empty
                            Dim UrlPath As String = String.Empty
                            ' URLs are handled in descending ID order. Because matching rows are
                            ' deleted after each URL, a usage row is copied at most once, for the
                            ' first URL that matches it.
                            While reader.Read()
                                Try
                                    AbsoluteUrl = reader.GetString(0)
                                    Dim ListUri As New Uri(AbsoluteUrl)
                                    ' The decoded path is matched, with "/" after it so that a
                                    ' sibling web with a longer name is not. For example,
                                    ' "/My%20Team" becomes "/My Team", which leaves "/My Team2".
                                    UrlPath = ListUri.AbsolutePath
                                    ' UrlDecode also turns a "+" into a space.
                                    UrlPath = HttpUtility.UrlDecode(UrlPath)
                                    If IsAllSelected OrElse SelectedUrls.Contains(AbsoluteUrl) Then
                                        ' The insert copies columns by position, so UsageHitsTable
                                        ' must have the same column order as the table created
                                        ' above.
                                        Using cmdInsert As SqlCommand = New SqlCommand("Insert into UsageListHitsTable" & Common.TaskTableName & " select * from UsageHitsTable" & Common.TaskTableName & " where [URL] like @UrlPath + '/%'", con)
                                            cmdInsert.Parameters.Add("@UrlPath", SqlDbType.VarChar, -1).Value = UrlPath.TrimEnd("/"c)
                                            cmdInsert.ExecuteNonQuery()
                                        End Using
                                    End If
                                    ' The delete runs whether or not the URL was selected, so rows
                                    ' for unselected lists are removed from UsageHitsTable and
                                    ' never copied.
                                    Using cmdDelete As SqlCommand = New SqlCommand("delete from UsageHitsTable" & Common.TaskTableName & " where [URL] like @UrlPath + '/%'", con)
                                        cmdDelete.Parameters.Add("@UrlPath", SqlDbType.VarChar, -1).Value = UrlPath.TrimEnd("/"c)
                                        cmdDelete.ExecuteNonQuery()
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListHitsInitialIntoDB()", "Filtering unwanted entries", IsAllSelected, AbsoluteUrl, UrlPath, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListHitsInitialIntoDB()", ex.Message & vbTab & WebInScope.Url)
        End Try
    End Sub

#End Region

End Class
