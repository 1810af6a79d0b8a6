' Builds the site usage and activity rows of a SharePoint report, one web at a time, and writes
' each row to the database through `_reportAdapter` as soon as it is added. `BuildChangeQuery`
' turns the selected date range into a web-scoped `SPChangeQuery`; both processing methods call it
' first and then page through the change log to find the first and last change. `ProcessSiteUsage`
' also adds last-month user usage data and web metrics. It stores each metric in shared
' dictionaries keyed by web title. A shared earliest-change date and shared report start and end
' dates link these calls to other report code. Errors in the processing methods are logged and
' execution resumes at the next statement, so a row may be saved with some columns unset.
Imports System.Data.SqlClient
Imports System.Threading
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

#Region " Variables "

    ''' <summary>
    ''' Progress value passed to `UpdateProgressStatus2`; it is recomputed only inside the
    ''' `_reportScope = 3` loop, so other calls reuse whatever value an earlier call left.
    ''' </summary>
    Private _progressPercent As Integer
    ''' <summary>
    ''' Chooses the branch in `BuildChangeQuery`. "Custom Date" reads the shared `ReportStartDate`
    ''' and `ReportEndDate`. "Today", "Yesterday", "This Week", "Last Week", "Custom" and "Last N
    ''' Days" compute a new range. Any other value leaves the start at its default, which the
    ''' `web.Created` clamp then raises.
    ''' </summary>
    Private _dateRangeOption As String

#End Region

#Region " Methods "

    ''' <summary>
    ''' Writes one report row per row of last-month user usage data, each repeating the web's
    ''' change-log and size figures. When there is no usage data but a change collection exists, it
    ''' writes a single row for the web instead.
    ''' </summary>
    Private Sub ProcessSiteUsage(ByVal web As SPWeb, ByVal allUsersCollection As Hashtable, ByVal allGroupsCollection As Hashtable, Optional ByVal IsSitePresentReportCategory As Boolean = False)

        Dim subwebCount As Long
        Dim siteSubwebCount As Long
        Dim changeCount As Integer
        Dim changes As SPChangeCollection = Nothing
        Dim pageChanges As SPChangeCollection
        Dim usageRows As DataRowCollection
        Dim usageRow As DataRow
        Dim usageTable As DataTable
        Dim startToken As SPChangeToken
        Dim endToken As SPChangeToken
        Dim firstChange As SPChange
        Dim lastChange As SPChange
        Dim userName As String = ""
        Dim itemName As String = ""
        Dim itemPath As String = ""
        Dim transaction As String = ""
        Dim query As SPChangeQuery = Nothing
        Dim reportRow As DataRow
        Dim totalHits As Integer
        Dim itemTotal As Double
        Dim siteItemTotal As Double
        Dim storageSize As Long
        Dim siteStorageSize As Long
        Dim firstChangeTime As Date

        ' On any failure the handler logs the error and `Resume Next` continues with the following
        ' statement, so a failed step leaves its columns empty rather than stopping the web.
        On Error GoTo ErrorHandler

        SiteTitle = web.Title
        firstChange = Nothing
        lastChange = Nothing
        changeCount = 0
        startToken = Nothing
        endToken = Nothing
        reportRow = Nothing

        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & web.Title & "'", _progressPercent)

        ' The Boolean result is not checked here; when `BuildChangeQuery` returns False early,
        ' `query` stays Nothing.
        BuildChangeQuery(web, ActivityKind.Site, startToken, endToken, query)

        usageRows = Nothing
        usageTable = web.GetUsageData(SPUsageReportType.user, SPUsagePeriodType.lastMonth)
        changes = web.GetChanges(query)

        If usageTable IsNot Nothing AndAlso usageTable.Rows.Count > 0 Then
            usageRows = usageTable.Rows
            ' With scope 3, progress is counted against the number of usage rows, so it advances
            ' once per row below.
            If _reportScope = 3 Then
                _totalCount = usageRows.Count
            End If
            ' First pass: the values in column 1 of every usage row are summed before any row is
            ' written, so every report row for this web gets the same site-wide total. For
            ' example, column 1 values "5", "12" and "" give 17, because empty cells are skipped.
            totalHits = 0

            For Each usageRow In usageRows
                If usageRow IsNot Nothing Then
                    For columnIndex As Integer = 0 To usageTable.Columns.Count - 1
                        If usageRow(columnIndex).ToString() <> "" Then
                            If columnIndex = 1 Then
                                ' A non-numeric value makes `Integer.Parse` fail; the error
                                ' handler logs it and resumes, so that value is left out of the
                                ' total.
                                totalHits += Integer.Parse(usageRow(columnIndex).ToString())
                            End If
                        End If
                    Next
                End If
            Next

            For Each usageRow In usageRows
                If _reportScope = 3 Then
                    If _totalCount > 0 Then
                        _processedCount2 += 1
                        ' Integer division is not used here, so the ratio is scaled and then
                        ' rounded by `CInt`. For example, 3 of 8 gives 37.5, which banker's
                        ' rounding turns into 38.
                        _progressPercent = CInt(_processedCount2 / _totalCount * 100)
                    Else
                        _progressPercent = 0
                    End If
                    ' `IIf` falls back to the URL when the title is empty.
                    UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(web.Title <> "", web.Title, web.Url) & "'", _progressPercent)
                End If

                If usageRow IsNot Nothing Then
                    reportRow = _reportTable.NewRow()
                    reportRow("web URL") = web.Url
                    reportRow("web Title") = web.Title

                    If changes IsNot Nothing Then
                        If changes.Count > 0 Then
                            ' Keeps the shared earliest change-log date at the oldest first-change
                            ' time seen so far. A `Date.MinValue` from `GetFirstChangeTime` is
                            ' ignored. When the stored value is still `MinValue`, the new time is
                            ' taken as it is. Otherwise it replaces the stored value only if it is
                            ' earlier.
                            firstChangeTime = Pelvera.PELMEDOR.CommonFunctions.GetFirstChangeTime(changes)
                            If Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = Date.MinValue And firstChangeTime <> Date.MinValue Then
                                Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime
                            ElseIf Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate <> Date.MinValue And firstChangeTime <> Date.MinValue Then
                                If firstChangeTime < Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate Then
                                    Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime
                                End If
                            End If

                            changeCount += changes.Count
                            firstChange = changes(0)
                            If changes.Count = 1 Then
                                lastChange = firstChange
                            Else
                                ' GetChanges returns changes in batches of at most 1000, the
                                ' default fetch limit. A full batch means more may follow, so
                                ' the query restarts from that batch's last token. The last
                                ' entry of the final non-empty batch supplies the last change,
                                ' while firstChange stays the first entry of the first batch.
                                pageChanges = changes
                                Do
                                    If pageChanges.Count < 1000 Then
                                        If pageChanges.Count > 0 Then
                                            lastChange = pageChanges(pageChanges.Count - 1)
                                        End If
                                        Exit Do
                                    End If
                                    lastChange = pageChanges(pageChanges.Count - 1)
                                    query.ChangeTokenStart = pageChanges.LastChangeToken
                                    pageChanges = Nothing
                                    changeCount = 0
                                    pageChanges = web.GetChanges(query)
                                    changeCount = pageChanges.Count
                                Loop
                            End If

                            ' For a delete change only the date is written. For other change
                            ' types, the details helper fills `transaction` and `userName`. A user
                            ' name found as a key in `allUsersCollection` is replaced by its
                            ' mapped value; otherwise the raw name is written.
                            If firstChange IsNot Nothing Then
                                reportRow("First Activity Date") = firstChange.Time.ToLocalTime()
                                If firstChange.ChangeType <> SPChangeType.Delete Then
                                    CommonFunctions2.GetSPChangeDetails(web, firstChange, Nothing, itemName, itemPath, userName, transaction)
                                    If Not String.IsNullOrEmpty(transaction) Then
                                        reportRow("First Activity - Transaction") = transaction
                                    End If
                                    If Not String.IsNullOrEmpty(userName) Then
                                        If allUsersCollection.ContainsKey(userName) Then
                                            userName = CStr(allUsersCollection(userName))
                                        End If
                                        reportRow("First Activity - User Name") = userName
                                    End If
                                End If
                            End If

                            ' When only one change exists, `lastChange` is the same object as
                            ' `firstChange`, so the variables still hold the first change's
                            ' details and the last-activity columns repeat them. Otherwise the
                            ' variables are cleared first, so values from the first change cannot
                            ' appear as the last change's details when the lookup fills nothing.
                            If lastChange IsNot firstChange Then
                                itemName = ""
                                itemPath = ""
                                userName = ""
                                transaction = ""
                                If lastChange IsNot Nothing Then
                                    CommonFunctions2.GetSPChangeDetails(web, lastChange, Nothing, itemName, itemPath, userName, transaction)
                                End If
                            End If

                            reportRow("Last Activity Date") = lastChange.Time.ToLocalTime()
                            If Not String.IsNullOrEmpty(transaction) Then
                                reportRow("Last Activity - Transaction") = transaction
                            End If
                            If Not String.IsNullOrEmpty(userName) Then
                                If allUsersCollection.ContainsKey(userName) Then
                                    userName = CStr(allUsersCollection(userName))
                                End If
                                reportRow("Last Activity - User Name") = userName
                            End If
                        End If
                    End If

                    ' A positive count is reduced by one before it is reported; for example, 4
                    ' becomes 3, and zero stays zero.
                    CountSubWebs(web, subwebCount)
                    If subwebCount > 0 Then
                        subwebCount -= 1
                    End If
                    reportRow("No. of subwebs") = subwebCount.ToString()
                    ' The shared dictionaries keep only the first value stored for a title. Later
                    ' usage rows of this web, and other webs with the same title, never overwrite
                    ' it.
                    If Not SubwebCounts.ContainsKey(web.Title) Then
                        SubwebCounts.Add(web.Title, subwebCount)
                    End If

                    reportRow("No. of lists") = web.Lists.Count
                    If Not ListCounts.ContainsKey(web.Title) Then
                        ListCounts.Add(web.Title, web.Lists.Count)
                    End If

                    ' Adds up `ItemCount` over all lists of the web. Both counters are reset
                    ' afterwards so the next usage row starts again from zero.
                    itemTotal = 0
                    For Each webList As SPList In web.Lists
                        itemTotal += webList.ItemCount
                    Next
                    reportRow("No. of list items") = itemTotal
                    If Not ListItemCounts.ContainsKey(web.Title) Then
                        ListItemCounts.Add(web.Title, CLng(itemTotal))
                    End If
                    itemTotal = 0
                    subwebCount = 0

                    ' `CLng` rounds a fractional size to a whole number using banker's rounding;
                    ' for example, 2.5 becomes 2 and 3.5 becomes 4.
                    storageSize = CLng(CalculateWebSize(web))
                    reportRow("Storage (GB)") = storageSize.ToString()
                    If Not StorageSizes.ContainsKey(web.Title) Then
                        StorageSizes.Add(web.Title, storageSize)
                    End If

                    reportRow("Created Date") = web.Created
                    reportRow("Modified Date") = web.LastItemModifiedDate

                    ' Copies usage columns 0 and 1, by position, into report columns 12 and 13;
                    ' the loop stops at index 2. The report table's column order must keep those
                    ' two positions. The column 0 value is also recorded once in `VisitedUsers`.
                    For columnIndex As Integer = 0 To usageTable.Columns.Count - 1
                        If columnIndex = 2 Then
                            Exit For
                        End If
                        If columnIndex = 0 Then
                            If Not VisitedUsers.Contains(usageRow(columnIndex).ToString()) Then
                                VisitedUsers.Add(usageRow(columnIndex).ToString())
                            End If
                        End If
                        If usageRow(columnIndex).ToString() <> "" Then
                            reportRow(12 + columnIndex) = usageRow(columnIndex).ToString()
                        Else
                            reportRow(12 + columnIndex) = ""
                        End If
                    Next

                    ' The visited-user count is the number of usage rows, so it is the same on
                    ' every row of this web.
                    reportRow("No. of visited users") = usageTable.Rows.Count
                    If Not VisitedUserCounts.ContainsKey(web.Title) Then
                        VisitedUserCounts.Add(web.Title, usageTable.Rows.Count)
                    End If

                    reportRow("Total Hits") = totalHits
                    If Not TotalHitCounts.ContainsKey(web.Title) Then
                        TotalHitCounts.Add(web.Title, totalHits)
                    End If
                End If

                ' Each row is added and written through the adapter immediately, so rows already
                ' saved stay in the database even if a later row fails.
                _reportTable.Rows.Add(reportRow)
                reportRow = Nothing
                _reportAdapter.Update(_reportTable)
            Next

        ElseIf changes IsNot Nothing Then
            ' There is no usage data, so a single row is built from the change log alone. It
            ' receives more than the URL and title only when the change collection is not empty.
            reportRow = _reportTable.NewRow()
            reportRow("web URL") = web.Url
            reportRow("web Title") = web.Title

            If changes IsNot Nothing Then
                If changes.Count > 0 Then
                    changeCount += changes.Count
                    firstChange = changes(0)
                    If changes.Count = 1 Then
                        lastChange = firstChange
                    Else
                        ' Same paging as the usage branch, but the loop works on `changes`
                        ' directly. `changeCount` holds the current batch size, so it indexes the
                        ' last entry. For example, batches of 1000 and then 250 leave `lastChange`
                        ' at index 249 of the second batch.
                        Do
                            If changes.Count < 1000 Then
                                If changeCount > 0 Then lastChange = changes(changeCount - 1)
                                Exit Do
                            End If
                            lastChange = changes(changeCount - 1)
                            query.ChangeTokenStart = changes.LastChangeToken
                            changes = Nothing
                            changeCount = 0
                            changes = web.GetChanges(query)
                            changeCount = changes.Count
                        Loop
                    End If

                    ' The metrics below match the usage branch and are stored in the same shared
                    ' dictionaries, with first-stored-wins per title.
                    CountSubWebs(web, siteSubwebCount)
                    If siteSubwebCount > 0 Then
                        siteSubwebCount -= 1
                    End If
                    reportRow("No. of subwebs") = siteSubwebCount.ToString()
                    If Not SubwebCounts.ContainsKey(web.Title) Then
                        SubwebCounts.Add(web.Title, siteSubwebCount)
                    End If

                    reportRow("No. of lists") = web.Lists.Count
                    If Not ListCounts.ContainsKey(web.Title) Then
                        ListCounts.Add(web.Title, web.Lists.Count)
                    End If

                    siteItemTotal = 0
                    For Each siteList As SPList In web.Lists
                        siteItemTotal += siteList.ItemCount
                    Next
                    If Not ListItemCounts.ContainsKey(web.Title) Then
                        ListItemCounts.Add(web.Title, CLng(siteItemTotal))
                    End If
                    reportRow("No. of list items") = siteItemTotal
                    siteItemTotal = 0
                    siteSubwebCount = 0

                    siteStorageSize = CLng(CalculateWebSize(web))
                    reportRow("Storage (GB)") = siteStorageSize.ToString()
                    If Not StorageSizes.ContainsKey(web.Title) Then
                        StorageSizes.Add(web.Title, siteStorageSize)
                    End If

                    reportRow("Created Date") = web.Created
                    reportRow("Modified Date") = web.LastItemModifiedDate

                    If firstChange IsNot Nothing Then
                        reportRow("First Activity Date") = firstChange.Time.ToLocalTime()
                        If firstChange.ChangeType <> SPChangeType.Delete Then
                            CommonFunctions2.GetSPChangeDetails(web, firstChange, Nothing, itemName, itemPath, userName, transaction)
                            If Not String.IsNullOrEmpty(transaction) Then
                                reportRow("First Activity - Transaction") = transaction
                            End If
                            If Not String.IsNullOrEmpty(userName) Then
                                If allUsersCollection.ContainsKey(userName) Then
                                    userName = CStr(allUsersCollection(userName))
                                End If
                                reportRow("First Activity - User Name") = userName
                            End If
                        End If
                    End If

                    If lastChange IsNot firstChange Then
                        itemName = ""
                        itemPath = ""
                        userName = ""
                        transaction = ""
                        If lastChange IsNot Nothing Then
                            CommonFunctions2.GetSPChangeDetails(web, lastChange, Nothing, itemName, itemPath, userName, transaction)
                        End If
                    End If

                    reportRow("Last Activity Date") = lastChange.Time.ToLocalTime()
                    If Not String.IsNullOrEmpty(transaction) Then
                        reportRow("Last Activity - Transaction") = transaction
                    End If
                    If Not String.IsNullOrEmpty(userName) Then
                        If allUsersCollection.ContainsKey(userName) Then
                            userName = CStr(allUsersCollection(userName))
                        End If
                        reportRow("Last Activity - User Name") = userName
                    End If

                    ' References are released once the row is filled; the row itself is saved
                    ' below.
                    firstChange = Nothing
                    lastChange = Nothing
                    changes = Nothing
                End If
            End If

            _reportTable.Rows.Add(reportRow)
            reportRow = Nothing
            _reportAdapter.Update(_reportTable)
        End If

        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFirstAndLastActivity()", Err.Number & vbTab & Err.Description, web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row per web holding only the URL, title and first and last change-log activity,
    ''' with no usage data or size metrics.
    ''' </summary>
    Private Sub ProcessSiteActivity(ByVal web As SPWeb, ByVal allUsersCollection As Hashtable, ByVal allGroupsCollection As Hashtable)

        Dim changeCount As Integer
        Dim changes As SPChangeCollection = Nothing
        Dim endToken As SPChangeToken
        Dim firstChange As SPChange
        Dim lastChange As SPChange
        Dim userName As String = ""
        Dim itemName As String = ""
        Dim itemPath As String = ""
        Dim transaction As String = ""
        Dim query As SPChangeQuery = Nothing
        Dim reportRow As DataRow
        Dim startToken As SPChangeToken
        Dim firstChangeTime As Date

        On Error GoTo ErrorHandler

        firstChange = Nothing
        lastChange = Nothing
        changeCount = 0
        startToken = Nothing
        endToken = Nothing
        reportRow = Nothing

        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & web.Title & "'", _progressPercent)

        ' Must run before `GetChanges`, because it creates the query and its start and end tokens.
        BuildChangeQuery(web, ActivityKind.Site, startToken, endToken, query)

        reportRow = _reportTable.NewRow()
        reportRow("web URL") = web.Url
        reportRow("web Title") = web.Title

        changes = web.GetChanges(query)

        If changes IsNot Nothing Then
            If changes.Count > 0 Then
                ' Updates the shared earliest change-log date in the same way as
                ' `ProcessSiteUsage`: it takes the first value seen and afterwards only an earlier
                ' one.
                firstChangeTime = Pelvera.PELMEDOR.CommonFunctions.GetFirstChangeTime(changes)
                If Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = Date.MinValue And firstChangeTime <> Date.MinValue Then
                    Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime
                ElseIf Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate <> Date.MinValue And firstChangeTime <> Date.MinValue Then
                    If firstChangeTime < Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate Then
                        Pelvera.PELMEDOR.Common.ChangeLogReportsDataAvailableSinceDate = firstChangeTime
                    End If
                End If

                changeCount += changes.Count
                firstChange = changes(0)
                If changes.Count = 1 Then
                    lastChange = firstChange
                Else
                    ' Pages through batches of up to 1000 changes, moving the query start to each
                    ' full batch's last token, until a batch shorter than 1000 supplies the last
                    ' change.
                    Do
                        If changes.Count < 1000 Then
                            If changeCount > 0 Then lastChange = changes(changeCount - 1)
                            Exit Do
                        End If
                        lastChange = changes(changeCount - 1)
                        query.ChangeTokenStart = changes.LastChangeToken
                        changes = Nothing
                        changeCount = 0
                        changes = web.GetChanges(query)
                        changeCount = changes.Count
                    Loop
                End If

                If firstChange IsNot Nothing Then
                    reportRow("First Activity Date") = firstChange.Time.ToLocalTime()
                    If firstChange.ChangeType <> SPChangeType.Delete Then
                        CommonFunctions2.GetSPChangeDetails(web, firstChange, Nothing, itemName, itemPath, userName, transaction)
                        If Not String.IsNullOrEmpty(transaction) Then
                            reportRow("First Activity - Transaction") = transaction
                        End If
                        If Not String.IsNullOrEmpty(userName) Then
                            If allUsersCollection.ContainsKey(userName) Then
                                userName = CStr(allUsersCollection(userName))
                            End If
                            reportRow("First Activity - User Name") = userName
                        End If
                    End If
                End If

                ' Clears the detail variables so that the first change's values are not carried
                ' into the last-activity columns when the two changes differ.
                If lastChange IsNot firstChange Then
                    itemName = ""
                    itemPath = ""
                    userName = ""
                    transaction = ""
                    If lastChange IsNot Nothing Then
                        CommonFunctions2.GetSPChangeDetails(web, lastChange, Nothing, itemName, itemPath, userName, transaction)
                    End If
                End If

                reportRow("Last Activity Date") = lastChange.Time.ToLocalTime()
                If Not String.IsNullOrEmpty(transaction) Then
                    reportRow("Last Activity - Transaction") = transaction
                End If
                If Not String.IsNullOrEmpty(userName) Then
                    If allUsersCollection.ContainsKey(userName) Then
                        userName = CStr(allUsersCollection(userName))
                    End If
                    reportRow("Last Activity - User Name") = userName
                End If

                firstChange = Nothing
                lastChange = Nothing
                changes = Nothing
            End If
        End If

        ' After the update, `Rows.Clear` removes the rows from the in-memory table without marking
        ' them deleted. The table therefore holds only this web's row while it is saved, and the
        ' next call starts empty.
        _reportTable.Rows.Add(reportRow)
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()

        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFirstAndLastActivity()", Err.Number & vbTab & Err.Description, web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Converts the selected date range into a start and end time, then into web-scoped change
    ''' tokens and an `SPChangeQuery`. It returns True only when the query was built. It returns
    ''' False when the web has no change-log start date, or when an exception is caught and logged;
    ''' in both cases `query` is not assigned.
    ''' </summary>
    Private Function BuildChangeQuery(ByVal web As SPWeb, ByVal activity As ActivityKind, ByRef startToken As SPChangeToken, ByRef endToken As SPChangeToken, ByRef query As SPChangeQuery) As Boolean

        Dim isQueryBuilt As Boolean
        Dim endDate As Date
        Dim changeLogLimit As Date
        Dim changeLogStartDate As Date
        Dim startDate As Date
        Dim earliestAvailableDate As Date
        Dim availableDays As Integer
        Dim isInitialRun As Boolean
        Dim firstChangeLogDate As Date
        Dim weekStartDay As Object
        Dim lastWeekStartDay As Object

        Try
            isInitialRun = False
            ' This call fills the change-log time limit, the initial-run flag and the change-log
            ' start date through its arguments, and all three are read below. The limit is also
            ' published in a shared setting.
            Pelvera.PELMEDOR.Data.GetLastRunTimeOfChangeLogJob(web.Url, changeLogLimit, isInitialRun, True, changeLogStartDate)
            Pelvera.PELMEDOR.Common.changelogmaximumallowedlimitforsite = changeLogLimit

            availableDays = 0
            ' Computes the whole days since the change log started. For example, a start 10 days
            ' and 3 hours ago with a limit time of 02:30 gives `availableDays` 10, and an earliest
            ' date of midnight 10 days ago plus 02:30.
            availableDays = Now.Subtract(changeLogStartDate).Days
            earliestAvailableDate = Now.Date.AddDays(-availableDays)
            earliestAvailableDate = earliestAvailableDate.Add(changeLogLimit.TimeOfDay)

            ' A `MinValue` here means the web has no change-log start date, so the method returns
            ' before any tokens or query are built.
            firstChangeLogDate = Pelvera.PELMEDOR.CommonFunctions.GetFirstDateOfChangeLog(web)
            If firstChangeLogDate = Date.MinValue Then
                Return False
            End If

            ' Computed ranges are published below as the shared `ReportStartDate` and
            ' `ReportEndDate`. The "Custom Date" branch reads those same values instead of
            ' computing new ones.
            If _dateRangeOption <> "Custom Date" Then
                ' Outside a scheduled task, when the range was changed, the shared day
                ' count replaces this instance's.
                If Not _isScheduledTask AndAlso Pelvera.PELMEDOR.Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Pelvera.PELMEDOR.Common.ReportDays
                End If

                ' On the initial run the range always spans from the web's creation to now,
                ' whatever option is selected.
                If isInitialRun Then
                    startDate = web.Created
                    endDate = Now
                Else
                    If _dateRangeOption = "Today" Then
                        ' "Today" runs from midnight to 23:59:59. If the change log began today,
                        ' the start moves to the log's exact first time.
                        startDate = DateTime.Now.Date
                        endDate = startDate.AddDays(1).AddSeconds(-1)
                        If firstChangeLogDate.Date = startDate Then
                            startDate = firstChangeLogDate
                        End If
                    ElseIf _dateRangeOption = "Yesterday" Then
                        ' "Yesterday" covers the previous calendar day. When the change log began
                        ' after that day, the case is only logged and the range is kept.
                        startDate = DateTime.Now.Date.AddDays(-1)
                        endDate = startDate.AddDays(1).AddSeconds(-1)
                        If firstChangeLogDate.Date > startDate Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                        ElseIf firstChangeLogDate.Date = startDate Then
                            startDate = firstChangeLogDate
                        End If
                    ElseIf _dateRangeOption = "This Week" Then
                        ' Steps back one day at a time to the current culture's first day of the
                        ' week. For example, a Thursday with Sunday as the first day steps back 4
                        ' days. The range then runs to now, or from the log's first date when that
                        ' date falls inside the week.
                        startDate = Now.Date
                        weekStartDay = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                        Do While startDate.DayOfWeek <> weekStartDay
                            startDate = startDate.AddDays(-1)
                        Loop
                        endDate = DateTime.Now
                        If firstChangeLogDate.Date > startDate And firstChangeLogDate.Date > endDate.Date Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                        ElseIf firstChangeLogDate.Date = startDate Then
                            startDate = firstChangeLogDate
                        ElseIf firstChangeLogDate.Date > startDate And firstChangeLogDate.Date <= endDate.Date Then
                            startDate = firstChangeLogDate
                        End If
                    ElseIf _dateRangeOption = "Last Week" Then
                        ' "Last Week" is the full week before the current one. If the current week
                        ' began on day 14, the range runs from day 7 at 00:00:00 to day 13 at
                        ' 23:59:59.
                        startDate = Now.Date
                        lastWeekStartDay = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                        Do While startDate.DayOfWeek <> lastWeekStartDay
                            startDate = startDate.AddDays(-1)
                        Loop
                        startDate = startDate.AddDays(-7)
                        endDate = startDate.AddDays(7)
                        endDate = endDate.AddSeconds(-1)
                        If firstChangeLogDate.Date > startDate And firstChangeLogDate.Date > endDate.Date Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                        ElseIf firstChangeLogDate.Date = startDate Then
                            startDate = firstChangeLogDate
                        ElseIf firstChangeLogDate.Date > startDate And firstChangeLogDate.Date < endDate.Date Then
                            startDate = firstChangeLogDate
                        End If
                    ElseIf _dateRangeOption = "Custom" Then
                        ' "Custom" uses the `CustomStartDate` and `CustomEndDate` values as given.
                        ' The start moves to the change log's first date when that date falls on
                        ' the start day or inside the range.
                        startDate = CustomStartDate
                        endDate = CustomEndDate
                        If firstChangeLogDate.Date > startDate And firstChangeLogDate.Date > endDate.Date Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                        ElseIf firstChangeLogDate.Date = startDate Then
                            startDate = firstChangeLogDate
                        ElseIf firstChangeLogDate.Date > startDate And firstChangeLogDate.Date < endDate.Date Then
                            startDate = firstChangeLogDate
                        End If
                    ElseIf _dateRangeOption = "Last N Days" Then
                        ' When more days are requested than the change log holds, the start is the
                        ' earliest available date; for example, 30 days requested with 12
                        ' available starts 12 days back. Otherwise the start is N days before
                        ' today at the limit's time of day. The start then moves to the log's
                        ' first date when that date's day is the same as or later than the start.
                        If _reportDays > availableDays Then
                            startDate = earliestAvailableDate
                        Else
                            startDate = Now.Date.AddDays(-_reportDays)
                            startDate = startDate.Add(changeLogLimit.TimeOfDay)
                        End If
                        endDate = Now
                        If firstChangeLogDate.Date = startDate Or firstChangeLogDate.Date > startDate Then
                            startDate = firstChangeLogDate
                        End If
                    End If

                    ' A change-token start earlier than the web's creation is raised to the
                    ' creation time.
                    If startDate < web.Created Then
                        startDate = web.Created
                    End If
                End If

                Pelvera.PELMEDOR.Common.ReportStartDate = startDate
                Pelvera.PELMEDOR.Common.ReportEndDate = endDate
            Else
                ' With "Custom Date", the initial run starts at the change-log start date, and the
                ' end comes from the shared end date below.
                If isInitialRun Then
                    startDate = changeLogStartDate
                Else
                    Dim today As Date = Now.Date
                    ' The expression equals the change-log start day. When the stored start is
                    ' that day, it is raised to the earliest available date if it is earlier, or
                    ' otherwise given the limit's time of day. Any other stored start is only
                    ' raised to the earliest available date when it is earlier.
                    If today.AddDays(-Now.Date.Subtract(changeLogStartDate.Date).Days) = Pelvera.PELMEDOR.Common.ReportStartDate Then
                        If Pelvera.PELMEDOR.Common.ReportStartDate < earliestAvailableDate Then
                            startDate = earliestAvailableDate
                        Else
                            startDate = Pelvera.PELMEDOR.Common.ReportStartDate.Add(changeLogLimit.TimeOfDay)
                        End If
                    ElseIf Pelvera.PELMEDOR.Common.ReportStartDate < earliestAvailableDate Then
                        startDate = earliestAvailableDate
                    Else
                        startDate = Pelvera.PELMEDOR.Common.ReportStartDate
                    End If

                    If startDate < web.Created Then
                        startDate = web.Created
                    End If
                End If

                ' The shared end date is extended to 23:59:59 on its day, so the whole end day is
                ' included.
                endDate = Pelvera.PELMEDOR.Common.ReportEndDate
                endDate = New Date(endDate.Year, endDate.Month, endDate.Day, 23, 59, 59, DateTimeKind.Local)
                Pelvera.PELMEDOR.Common.ReportDaysOptionSelected = False
            End If

            ' Both tokens are scoped to this web's ID and mark the start and end times that bound
            ' the change query.
            startToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, web.ID, startDate)
            endToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, web.ID, endDate)

            ' The arguments mean "not all object types, all change types". Only the object types
            ' switched on below are returned; types not set here, such as list items, are
            ' excluded.
            query = New SPChangeQuery(False, True)
            query.Field = True
            query.ContentType = True
            query.File = True
            query.Group = True
            query.Web = True
            query.User = True
            query.ChangeTokenStart = startToken
            query.ChangeTokenEnd = endToken

            isQueryBuilt = True
        Catch ex As Exception
            ' The exception is logged with the web URL, and the method falls through to return
            ' False because `isQueryBuilt` was never set.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetStartAndEndTokens()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        End Try

        Return isQueryBuilt
    End Function

#End Region

End Class
