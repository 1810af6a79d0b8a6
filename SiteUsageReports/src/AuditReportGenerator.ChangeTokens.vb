' Reads the SharePoint change log of a list or web to record, per list, the time and details of
' the first and last change inside a reporting window, and drives a per-web report run.
' TryGetStartAndEndTokens turns the date-range option, the change-log job's run times and the
' earliest logged change into a start/end SPChangeToken pair and an SPChangeQuery. It also stores
' the chosen window in WindowStart, LastRunTime and Common. GetFirstAndLastActivity2 calls it,
' pages through the changes, and writes one row per list through _reportTable and _reportAdapter.
' GenerateReport2 either runs the IIS-log path for scope 3 or passes the current web's lists on.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Threading
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter


    ''' <summary>
    ''' Adds one report row for objList. The web and list identity columns are always filled; the
    ''' first and last activity columns are filled only when a window could be built and it holds
    ''' changes. htUserNames maps login names returned by GetSPChangeDetails to the value written in
    ''' the report, and names missing from it are written as they are. Any exception is logged, and
    ''' if it happens before Rows.Add the list gets no row.
    ''' </summary>
    Private Sub GetFirstAndLastActivity2(ByVal objList As SPList, ByVal htUserNames As Hashtable, ByVal htReport As Hashtable)
        Dim objActivities As SPChangeCollection = Nothing
        Dim objQuery As SPChangeQuery = Nothing
        Dim objDataTable As New DataTable
        Dim strActivityType As String = String.Empty
        Dim strTransactionName As String = String.Empty
        Dim strItemName As String = String.Empty
        Dim strItemUrl As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim intChangesCount As Integer


        Try
            Dim objFirstActivity As SPChange = Nothing
            Dim objLastActivity As SPChange = Nothing

            intChangesCount = 0
            Dim objStartToken As SPChangeToken = Nothing
            Dim objEndToken As SPChangeToken = Nothing
            Dim objRow As DataRow = Nothing
            Dim blnTitleSet As Boolean = False
            Dim dtFirstActivity As DateTime

            intChangesCount = 0

            ' Builds the query for this list's scope. On False (no change-log date, or an error
            ' inside the call) the row below is still written, with only the web and list columns
            ' set.
            Dim blnHasTokens As Boolean = TryGetStartAndEndTokens(objList.ParentWeb, ReportScope.List, objStartToken, objEndToken, objQuery, objList)
            'Getting FirstActivity
            objRow = _reportTable.NewRow()
            ' The identity columns are set before the token check, so every list gets a row even
            ' when it shows no activity.
            objRow("web URL") = objList.ParentWeb.Url
            objRow("web Title") = objList.ParentWeb.Title
            objRow("list URL") = objList.RootFolder.ServerRelativeUrl
            objRow("list name") = objList.Title
            If blnHasTokens Then
                ' Fetches the first batch. SPChangeQuery returns at most FetchLimit changes per
                ' call, so a full batch means later changes may still be waiting.
                objActivities = objList.GetChanges(objQuery)
                If Not objActivities Is Nothing And objActivities.Count > 0 Then
                    ' The earliest change time seen across all lists is kept in
                    ' Common.ChangeLogReportsDataAvailableSinceDate. MinValue there means it isn't
                    ' set yet, and a MinValue result from GetFirstChangeTime never replaces a
                    ' stored date.
                    dtFirstActivity = CommonFunctions.GetFirstChangeTime(objActivities)
                    If Common.ChangeLogReportsDataAvailableSinceDate = DateTime.MinValue And dtFirstActivity <> DateTime.MinValue Then
                        Common.ChangeLogReportsDataAvailableSinceDate = dtFirstActivity
                    ElseIf (Common.ChangeLogReportsDataAvailableSinceDate <> DateTime.MinValue And dtFirstActivity <> DateTime.MinValue) AndAlso dtFirstActivity < Common.ChangeLogReportsDataAvailableSinceDate Then
                        Common.ChangeLogReportsDataAvailableSinceDate = dtFirstActivity
                    End If
                    ' intChangesCount starts at 0, so this equals the first batch's size. Inside
                    ' the paging loop it is overwritten with each later batch's size and is not
                    ' summed.
                    intChangesCount = intChangesCount + objActivities.Count
                    ' The first activity is the first entry of the first batch.
                    objFirstActivity = objActivities(0)
                    If (objActivities.Count = 1) Then
                        objLastActivity = objFirstActivity
                    Else
                        ' Paging re-queries with all object and change types up to the end token,
                        ' moving ChangeTokenStart to each batch's LastChangeToken. A batch of fewer
                        ' than FetchLimit takes its last entry and stops. Otherwise the loop ends on
                        ' an empty batch, and objLastActivity keeps the last change of the last
                        ' non-empty batch.
                        objQuery = New SPChangeQuery(True, True)
                        objQuery.ChangeTokenStart = objActivities.LastChangeToken
                        objQuery.ChangeTokenEnd = objEndToken
                        Do
                            ' On the first pass intChangesCount still holds the first batch's
                            ' size, so the Else branch takes the last entry of that batch. Trace
                            ' with FetchLimit at 1000: a first batch of 1000 fetches a second
                            ' batch of 250, and the next pass sees 250 < 1000, takes index 249 and
                            ' stops.
                            If objActivities.Count >= objQuery.FetchLimit Then
                                objLastActivity = objActivities(objActivities.Count - 1)
                                objActivities = objList.GetChanges(objQuery)
                                intChangesCount = objActivities.Count
                                ' The next start token comes from this batch. After an empty batch
                                ' the loop condition ends the loop before that token is used.
                                objQuery.ChangeTokenStart = objActivities.LastChangeToken
                                If intChangesCount > 0 Then
                                    objLastActivity = objActivities(intChangesCount - 1)
                                End If
                            Else
                                objLastActivity = objActivities(intChangesCount - 1)
                                Exit Do
                            End If
                        Loop While intChangesCount > 0
                    End If
                    'Getting First and Last Activity details
                    If Not objFirstActivity Is Nothing Then
                        ' The change time is converted to local time for the report.
                        objRow("First Activity Date") = objFirstActivity.Time.ToLocalTime
                        ' For a Delete change only the date is written. GetSPChangeDetails is
                        ' skipped, so the strings stay empty and the detail columns are left
                        ' unset.
                        If objFirstActivity.ChangeType <> SPChangeType.Delete Then
                            ' GetSPChangeDetails fills the four ByRef strings. Each one is copied
                            ' to its column only when it is non-empty, so a missing detail leaves
                            ' that cell at its default.
                            CommonFunctions2.GetSPChangeDetails(objList.ParentWeb, objFirstActivity, objList, strItemName, strItemUrl, strUserName, strTransactionName)
                            If Not String.IsNullOrEmpty(strTransactionName) Then
                                objRow("First Activity - Transaction") = strTransactionName
                            End If
                            If Not String.IsNullOrEmpty(strItemName) Then
                                objRow("First Activity - Item Name") = strItemName
                            End If
                            If Not String.IsNullOrEmpty(strItemUrl) Then
                                objRow("First Activity - Item Url") = strItemUrl
                            End If
                            If Not String.IsNullOrEmpty(strUserName) Then
                                ' A login name found in htUserNames is replaced by the mapped
                                ' value before it is written.
                                If htUserNames.ContainsKey(strUserName) Then
                                    strUserName = CStr(htUserNames(strUserName))
                                End If
                                objRow("First Activity - User Name") = strUserName
                            End If
                        End If
                    End If
                    ' When the only change is the first one, the strings are not cleared, so the Last
                    ' Activity columns repeat the First Activity details.
                    If Not objLastActivity Is objFirstActivity Then
                        ' The strings are cleared so that a Delete last activity, or one with
                        ' missing details, doesn't take over the first activity's values.
                        strItemName = String.Empty
                        strItemUrl = String.Empty
                        strUserName = String.Empty
                        strTransactionName = String.Empty

                        If (Not objLastActivity Is Nothing) AndAlso objLastActivity.ChangeType <> SPChangeType.Delete Then
                            CommonFunctions2.GetSPChangeDetails(objList.ParentWeb, objLastActivity, objList, strItemName, strItemUrl, strUserName, strTransactionName)
                        End If
                    End If
                    ' The Last Activity Date is written even when the last activity's detail
                    ' columns stay empty.
                    objRow("Last Activity Date") = objLastActivity.Time.ToLocalTime
                    If Not String.IsNullOrEmpty(strTransactionName) Then
                        objRow("Last Activity - Transaction") = strTransactionName
                    End If
                    If Not String.IsNullOrEmpty(strItemName) Then
                        objRow("Last Activity - Item Name") = strItemName
                    End If
                    If Not String.IsNullOrEmpty(strItemUrl) Then
                        objRow("Last Activity - Item Url") = strItemUrl
                    End If
                    If Not String.IsNullOrEmpty(strUserName) Then
                        If htUserNames.ContainsKey(strUserName) Then
                            strUserName = CStr(htUserNames(strUserName))
                        End If
                        objRow("Last Activity - User Name") = strUserName
                    End If
                    ' The references are dropped before the next list is processed.
                    objFirstActivity = Nothing
                    objLastActivity = Nothing
                    objActivities = Nothing
                End If
            End If
            ' Each list's row is written through the adapter at once and the table is then
            ' emptied, so rows don't pile up across lists in _reportTable.
            _reportTable.Rows.Add(objRow)
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            objRow = Nothing
            'common task
            If Not blnTitleSet Then
                ' Scope 3 reports on _currentList and shows its title. Other scopes show the
                ' parent web's title.
                If _reportScope = 3 Then
                    ReportProgress("Retrieving " + _reportLabel + " information" + " for '" + _currentList.Title + "'", 0)
                Else
                    ReportProgress("Retrieving " + _reportLabel + " information" + " for '" + objList.ParentWeb.Title + "'", 0)
                End If

                blnTitleSet = True
            End If

        Catch ex As Exception
            ' In Visual Basic the Err object carries the caught exception's number and
            ' description. The exception is logged and not rethrown, so the caller goes on with
            ' the next list.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetFirstAndLastActivity()", Err.Number & vbTab & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same tokens and query, but without checking when the change log begins and
    ''' without writing the window back to Common. Here windowStartDate is one day after the job started.
    ''' </summary>
    Private Sub GetStartAndEndTokens2(ByVal objWeb As SPWeb, ByVal eScope As ReportScope, ByRef objStartToken As SPChangeToken, ByRef objEndToken As SPChangeToken, ByRef objQuery As SPChangeQuery, Optional ByVal objList As SPList = Nothing)
        ' With On Error GoTo e and Resume Next, a failing statement is logged and execution goes
        ' on with the statement after it. The ByRef tokens and query may then be unset or only
        ' partly built.
        On Error GoTo e
        Dim windowStartDate As Date
        Dim StartDate As Date
        Dim EndDate As Date
        Dim DaysBetween As Integer
        Dim dtLastRunTime As Date
        Dim ChangeLogJobStartedAt As Date
        Dim blnReportDaysDateRangeChanged = Common.IsReportDaysDateRangeChanged

        Dim blnFirstRun As Boolean
        ' Fills dtLastRunTime, blnFirstRun and ChangeLogJobStartedAt for this web's URL.
        Data.GetLastRunTimeOfChangeLogJob(objWeb.Url, dtLastRunTime, blnFirstRun, True, ChangeLogJobStartedAt)
        DaysBetween = 0
        ' Counts whole days since the job started; partial days are dropped.
        DaysBetween = DateTime.Now.Subtract(ChangeLogJobStartedAt).Days
        windowStartDate = ChangeLogJobStartedAt.AddDays(1) 'added one
        WindowStart = windowStartDate
        ' With the Report Days option, a first run covers the time from the web's creation.
        ' Otherwise the window starts N days back, or at windowStartDate when N is larger than the
        ' number of days the job has run, and it ends now.
        If Common.ReportDaysOptionSelected Then
            If _isScheduledTask = False Then
                If Common.IsReportDaysDateRangeChanged Then
                    _reportDays = Common.ReportDays
                End If
            End If
            If blnFirstRun Then
                StartDate = objWeb.Created
            ElseIf _reportDays > DaysBetween Then
                StartDate = windowStartDate
            Else
                ' For example, _reportDays = 5 with a last run at 02:30 gives today minus 5 days
                ' at 02:30.
                StartDate = Date.Now.Date.AddDays(-_reportDays)
                StartDate = StartDate.Add(dtLastRunTime.TimeOfDay)
            End If
            EndDate = Date.Now
        Else
            If blnFirstRun Then
                StartDate = ChangeLogJobStartedAt
            Else
                ' When the chosen start falls on windowStartDate's day, the start takes the last
                ' run's time of day unless ReportStartDate is earlier than windowStartDate. In
                ' that case windowStartDate is used.
                If windowStartDate.Date = Common.ReportStartDate Then
                    If Common.ReportStartDate < windowStartDate Then
                        StartDate = windowStartDate
                    Else
                        StartDate = Common.ReportStartDate.Add(dtLastRunTime.TimeOfDay)
                    End If
                Else
                    If Common.ReportStartDate < windowStartDate Then
                        StartDate = windowStartDate
                    Else
                        StartDate = Common.ReportStartDate
                    End If
                End If
            End If
            EndDate = Common.ReportEndDate
            ' The end is moved to 23:59:59 local time on its day, so the whole last day is
            ' included.
            EndDate = New DateTime(EndDate.Year, EndDate.Month, EndDate.Day, 23, 59, 59, DateTimeKind.Local)
        End If
        ' Scope 3 always builds list tokens for _currentList, whatever eScope is.
        If _reportScope = 3 Then
            objStartToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, _currentList.ID, StartDate)
            objStartToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, _currentList.ID, StartDate)
            objEndToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, _currentList.ID, EndDate)
        ElseIf eScope = ReportScope.List Then
            objStartToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, objList.ID, StartDate)
            objEndToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, objList.ID, EndDate)
        Else
            objStartToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, objWeb.ID, StartDate)
            objEndToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, objWeb.ID, EndDate)
        End If
        ' For list scope the query starts with no object types and all change types, then turns on
        ' the object types listed. Other scopes ask only for item changes of one change type.
        If eScope = ReportScope.List Then
            objQuery = New SPChangeQuery(False, True)
            objQuery.List = True
            objQuery.Item = True
            objQuery.Field = True
            objQuery.ContentType = True
            objQuery.Alert = True
            objQuery.File = True
            objQuery.Folder = True
            objQuery.Group = True
            objQuery.User = True
            objQuery.View = True
            objQuery.ChangeTokenStart = objStartToken
            objQuery.ChangeTokenEnd = objEndToken
        Else
            objQuery = New SPChangeQuery(False, False)
            objQuery.ChangeTokenStart = objStartToken
            objQuery.ChangeTokenEnd = objEndToken
            objQuery.Item = True
            ' eScope picks that one change type: None gives adds, Update gives updates, Delete
            ' gives deletes.
            If eScope = ReportScope.None Then
                objQuery.Add = True
            ElseIf eScope = ReportScope.Update Then
                objQuery.Update = True
            ElseIf eScope = ReportScope.Delete Then
                objQuery.Delete = True
            End If
        End If

        Exit Sub
e:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Computes the report window and returns the tokens and query through its ByRef arguments. It
    ''' returns False, leaving them unset, when the change log has no first date. Along the way it
    ''' sets LastRunTime and WindowStart. For preset options it also stores the final window in
    ''' Common.ReportStartDate and Common.ReportEndDate, and for "Custom Date" it clears
    ''' Common.ReportDaysOptionSelected.
    ''' </summary>
    Private Function TryGetStartAndEndTokens(ByVal objWeb As SPWeb, ByVal eScope As ReportScope, ByRef objStartToken As SPChangeToken, ByRef objEndToken As SPChangeToken, ByRef objQuery As SPChangeQuery, Optional ByVal objList As SPList = Nothing) As Boolean
        Dim blnFirstRun As Boolean
        Dim windowStartDate As Date
        Dim StartDate As Date
        Dim EndDate As Date
        Dim DaysBetween As Integer
        Dim dtLastRunTime As Date
        Dim ChangeLogJobStartedAt As Date
        Dim ChangeLogReportsAvailableSinceDate As Date
        Try
            Dim blnReportDaysDateRangeChanged = Common.IsReportDaysDateRangeChanged
            blnFirstRun = False
            ' Fills dtLastRunTime, blnFirstRun and ChangeLogJobStartedAt for the web's URL.
            Data.GetLastRunTimeOfChangeLogJob(objWeb.Url, dtLastRunTime, blnFirstRun, True, ChangeLogJobStartedAt)
            LastRunTime = dtLastRunTime
            DaysBetween = 0
            ' Days truncates partial days, so a job started 10 days 20 hours ago gives 10. windowStartDate is
            ' then that calendar day at the last run's time of day, e.g. today minus 10 days at
            ' 02:30.
            DaysBetween = Now.Subtract(ChangeLogJobStartedAt).Days
            windowStartDate = Now.Date.AddDays(-DaysBetween)
            windowStartDate = windowStartDate.Add(dtLastRunTime.TimeOfDay)
            WindowStart = windowStartDate
            ' The "List Activity" report asks for the first change-log date of the list, and other
            ' reports ask for that of the web. MinValue means there is no change-log data, and the
            ' function stops with False.
            If Common.GReportName = "List Activity" Then
                ChangeLogReportsAvailableSinceDate = CommonFunctions.GetFirstDateOfChangeLog(objList)
            Else
                ChangeLogReportsAvailableSinceDate = CommonFunctions.GetFirstDateOfChangeLog(objWeb)
            End If
            If ChangeLogReportsAvailableSinceDate = DateTime.MinValue Then
                TryGetStartAndEndTokens = False
                Exit Function
            End If
            ' Every option except "Custom Date" is handled as a preset here. "Custom Date" takes
            ' its dates from Common in the Else branch, while "Custom" below uses _customStartDate
            ' and _customEndDate.
            If _dateRangeOption <> "Custom Date" Then
                If _isScheduledTask = False Then
                    If Common.IsReportDaysDateRangeChanged Then
                        _reportDays = Common.ReportDays
                    End If
                End If
                ' On a first run the window runs from the web's creation up to now, whatever
                ' option is chosen.
                If blnFirstRun Then
                    StartDate = objWeb.Created
                    EndDate = Now
                ElseIf _dateRangeOption = "Today" Then
                    ' "Today" runs from midnight to 23:59:59. If the change log begins today, the
                    ' window starts at its first entry instead.
                    StartDate = DateTime.Now.Date
                    EndDate = StartDate.AddDays(1).AddSeconds(-1)
                    If ChangeLogReportsAvailableSinceDate.Date = StartDate Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    End If
                ElseIf _dateRangeOption = "Yesterday" Then
                    ' "Yesterday" covers the whole previous day. A change log that begins after
                    ' that day is only written to the error log, and the window is kept.
                    StartDate = DateTime.Now.Date.AddDays(-1)
                    EndDate = StartDate.AddDays(1).AddSeconds(-1)
                    If ChangeLogReportsAvailableSinceDate.Date > StartDate Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf ChangeLogReportsAvailableSinceDate.Date = StartDate Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    End If
                ElseIf _dateRangeOption = "This Week" Then
                    ' Walks back to the current culture's first day of the week. For example, with
                    ' Monday first, a Thursday start goes back three days.
                    StartDate = Now.Date
                    Dim objFirstDayOfWeek As Object = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                    While StartDate.DayOfWeek <> objFirstDayOfWeek
                        StartDate = StartDate.AddDays(-1)
                    End While
                    EndDate = DateTime.Now
                    ' A change log that begins after today is only written to the error log. If it
                    ' begins on or after the week's first day and no later than today, the window
                    ' starts at its first entry.
                    If ChangeLogReportsAvailableSinceDate.Date > StartDate And ChangeLogReportsAvailableSinceDate.Date > EndDate.Date Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf ChangeLogReportsAvailableSinceDate.Date = StartDate Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    ElseIf ChangeLogReportsAvailableSinceDate.Date > StartDate And ChangeLogReportsAvailableSinceDate.Date <= EndDate.Date Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    End If
                ElseIf _dateRangeOption = "Last Week" Then
                    StartDate = Now.Date
                    Dim objWeekStartDay As Object = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                    While StartDate.DayOfWeek <> objWeekStartDay
                        StartDate = StartDate.AddDays(-1)
                    End While
                    ' "Last Week" covers the seven days before this week's first day. With Monday
                    ' first and today Wednesday the 10th, the window runs from Monday the 1st at
                    ' 00:00 to Sunday the 7th at 23:59:59.
                    StartDate = StartDate.AddDays(-7)
                    EndDate = StartDate.AddDays(7)
                    EndDate = EndDate.AddSeconds(-1)
                    If ChangeLogReportsAvailableSinceDate.Date > StartDate And ChangeLogReportsAvailableSinceDate.Date > EndDate.Date Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf ChangeLogReportsAvailableSinceDate.Date = StartDate Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    ElseIf ChangeLogReportsAvailableSinceDate.Date > StartDate And ChangeLogReportsAvailableSinceDate.Date < EndDate.Date Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    End If
                ElseIf _dateRangeOption = "Custom" Then
                    StartDate = _customStartDate
                    EndDate = _customEndDate
                    ' A custom range is moved up to the first log entry the same way as "Last
                    ' Week", compared against _customEndDate's day.
                    If ChangeLogReportsAvailableSinceDate.Date > StartDate And ChangeLogReportsAvailableSinceDate.Date > EndDate.Date Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf ChangeLogReportsAvailableSinceDate.Date = StartDate Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    ElseIf ChangeLogReportsAvailableSinceDate.Date > StartDate And ChangeLogReportsAvailableSinceDate.Date < EndDate.Date Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    End If
                ElseIf _dateRangeOption = "Last N Days" Then
                    ' When N is more than the days the job has run, the window starts at windowStartDate.
                    ' Otherwise it starts N days back at the last run's time of day, e.g. N=7 with
                    ' a last run at 02:30 gives today minus 7 days at 02:30.
                    If _reportDays > DaysBetween Then
                        StartDate = windowStartDate
                    Else
                        StartDate = Now.Date.AddDays(-_reportDays)
                        StartDate = StartDate.Add(dtLastRunTime.TimeOfDay)
                    End If
                    EndDate = Now
                    ' When the change log begins on or after the computed start, the window starts
                    ' at the log's first entry.
                    If ChangeLogReportsAvailableSinceDate.Date = StartDate Or ChangeLogReportsAvailableSinceDate.Date > StartDate Then
                        StartDate = ChangeLogReportsAvailableSinceDate
                    End If
                End If
                ' No preset window starts before the web was created. The final window is then
                ' stored in Common.
                If StartDate < objWeb.Created Then StartDate = objWeb.Created
                Common.ReportStartDate = StartDate
                Common.ReportEndDate = EndDate
            Else
                If blnFirstRun Then
                    ' A first run under "Custom Date" starts at the moment the change-log job
                    ' started.
                    StartDate = ChangeLogJobStartedAt
                Else
                    ' The left side is the date the job started. If the chosen start is that day,
                    ' the window starts at the last run's time of day, but never before windowStartDate.
                    If Now.Date.AddDays(-Now.Date.Subtract(ChangeLogJobStartedAt.Date).Days) = Common.ReportStartDate Then
                        If Common.ReportStartDate < windowStartDate Then
                            StartDate = windowStartDate
                        Else
                            StartDate = Common.ReportStartDate.Add(dtLastRunTime.TimeOfDay)
                        End If
                    Else
                        If Common.ReportStartDate < windowStartDate Then
                            StartDate = windowStartDate
                        Else
                            StartDate = Common.ReportStartDate
                        End If
                    End If
                End If
                EndDate = Common.ReportEndDate
                ' The end is moved to 23:59:59 local time, so the last chosen day is fully
                ' covered.
                EndDate = New DateTime(EndDate.Year, EndDate.Month, EndDate.Day, 23, 59, 59, DateTimeKind.Local)
                ' Clears the Report Days flag in Common after a "Custom Date" window.
                Common.ReportDaysOptionSelected = False
            End If
            ' Scope 3 always builds list tokens for _currentList. Otherwise eScope chooses list
            ' tokens for objList or web tokens for objWeb.
            If _reportScope = 3 Then
                objStartToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, _currentList.ID, StartDate)
                objStartToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, _currentList.ID, StartDate)
                objEndToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, _currentList.ID, EndDate)
            ElseIf eScope = ReportScope.List Then
                objStartToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, objList.ID, StartDate)
                objEndToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, objList.ID, EndDate)
            Else
                objStartToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, objWeb.ID, StartDate)
                objEndToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, objWeb.ID, EndDate)
            End If
            ' The query is built the same way as in GetStartAndEndTokens2: every listed object
            ' type for list scope, or item changes of one change type for the other scopes.
            If eScope = ReportScope.List Then
                objQuery = New SPChangeQuery(False, True)
                objQuery.List = True
                objQuery.Item = True
                objQuery.Field = True
                objQuery.ContentType = True
                objQuery.Alert = True
                objQuery.File = True
                objQuery.Folder = True
                objQuery.Group = True
                objQuery.User = True
                objQuery.View = True
                objQuery.ChangeTokenStart = objStartToken
                objQuery.ChangeTokenEnd = objEndToken
            Else
                objQuery = New SPChangeQuery(False, False)
                objQuery.ChangeTokenStart = objStartToken
                objQuery.ChangeTokenEnd = objEndToken
                objQuery.Item = True
                If eScope = ReportScope.None Then
                    objQuery.Add = True
                ElseIf eScope = ReportScope.Update Then
                    objQuery.Update = True
                ElseIf eScope = ReportScope.Delete Then
                    objQuery.Delete = True
                End If
            End If
            ' This is reached only when every step succeeded; any exception makes the function
            ' return False after writing an error log entry.
            TryGetStartAndEndTokens = True
        Catch ex As Exception
            ' The exception is logged with the web's URL, and the function returns its default
            ' False.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", ex.Message & vbTab & objWeb.Url)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when objList's BaseTemplate equals the Type of a web list template whose Name
    ''' appears in _listTemplateFilter. The filter is either one name or names separated by '|'. It
    ''' returns False when nothing matches, and also after logging an error.
    ''' </summary>
    Private Function CheckListTemplate2(ByVal objWeb As SPWeb, ByVal objList As SPList) As Boolean
        Dim blnFound As Boolean = False
        Dim objListTemplate As SPListTemplate
        Dim colListTypes As SPListTemplateCollection
        Dim listTemplateType As String = ""
        Dim arrLst() As String
        Dim i As Integer
        Try
            colListTypes = objWeb.ListTemplates
            ' A filter without '|' is treated as a single template name.
            If _listTemplateFilter.Contains("|") Then
                arrLst = _listTemplateFilter.Split("|"c)
            Else
                ReDim arrLst(1)
                arrLst(0) = _listTemplateFilter
            End If
            ' Each template in the web is checked against every filter name. Only a name match
            ' leads on to the type check, and the first full match returns at once.
            For Each objListTemplate In colListTypes
                For i = 0 To arrLst.Length - 1
                    If objListTemplate.Name = arrLst(i) Then
                        ' listTemplateType is a String here, so the comparison below converts it back to a
                        ' number.
                        listTemplateType = objListTemplate.Type
                        If CInt(objList.BaseTemplate) = listTemplateType Then
                            blnFound = True
                            CheckListTemplate2 = blnFound
                            Exit Function
                        End If
                    End If
                Next
            Next
            colListTypes = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CheckListTemplate()", ex.Message & vbTab & objWeb.Url)
        End Try

        Return blnFound
    End Function
    ''' <summary>
    ''' Runs one report pass for the current site. Scope 3 reports on a single list and does its
    ''' work only when the IIS log settings file exists. In that case it collects the list's last
    ''' deleted items and then updates visit counts. Other scopes hand every list of _currentWeb to
    ''' EnumerateLists2 and then update visit counts. On Error Resume Next lets later steps run even
    ''' when an earlier one fails.
    ''' </summary>
    Public Sub GenerateReport2()

        On Error Resume Next
        ReportProgress("Working on '" + _siteUrl + "'", 0)
        ' The counters are reset at the start of each pass; scope 3 counts a single entry.
        _entryCount = 0
        _processedCount = 0
        If _reportScope = 3 Then
            _entryCount = 1
            Dim strIISLogFilesConfigFilePath As String = IO.Path.Combine(IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings"), "IISLogFilesDirectory.xml")
            If File.Exists(strIISLogFilesConfigFilePath) Then  'If the xml file is available then only we will make IIS logs available
                ' The three caches exist only around GetListLastDeletedItems and are released
                ' before UpdateVisitCounts runs.
                _itemNameByUrl = New Hashtable
                _itemNameById = New Hashtable
                _itemUrlCache = New Hashtable
                GetListLastDeletedItems()
                'Destroying the variables after fetching data from them
                _itemNameByUrl = Nothing
                _itemNameById = Nothing
                _itemUrlCache = Nothing
                UpdateVisitCounts()
            End If
            Exit Sub
        Else
            If _entryCount > 0 Then
                _processedCount = _processedCount + 1
            Else
                _entryCount = 1
            End If
            Dim objLists As SPListCollection = _currentWeb.Lists
            ' EnumerateLists2 receives both the web and its list collection.
            EnumerateLists2(_currentWeb, objLists)
            UpdateVisitCounts()
            objLists = Nothing
        End If
    End Sub


End Class
