' Reads SharePoint audit entries for a web and writes report rows into a shared data table.
' GetPermissionChangedAuditDetails2 first turns the selected report period into a start and end
' date stored on Common. It then runs two audit queries over that range, one for
' SecRoleBindInherit events and one for SecRoleBindBreakInherit events, and passes each result to
' WriteInheritanceChangedAuditInfo. DispatchAuditReport picks a writer method from the report
' name. The writers share _reportTable and _reportAdapter, check for cancellation before each
' entry, and log failures instead of raising them, because they run under On Error Resume Next.
Imports System.Data.SqlClient
Imports System.Threading
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging


Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Chooses the date-range branch in GetPermissionChangedAuditDetails2. Any value other than the
    ''' six strings matched there leaves Common.ReportStartDate and Common.ReportEndDate unchanged.
    ''' </summary>
    Private _reportPeriod As String

    ''' <summary>
    ''' Under On Error Resume Next a failing statement is skipped and execution goes on. Each step
    ''' is therefore followed by an Err.Number check and a log line. Err.Clear before a step keeps
    ''' an earlier error from being logged against a later one.
    ''' </summary>
    Public Sub GetPermissionChangedAuditDetails2(ByVal web As SPWeb, ByVal audit As SPAudit)
        On Error Resume Next
        Dim auditEntries As SPAuditEntryCollection = Nothing

        Err.Clear()
        ' When _includeHidden is True and DaysBack is 0, the days option flag on Common is cleared
        ' before the range is worked out.
        If (_includeHidden = True And DaysBack = 0) Then
            Common.ReportDaysOptionSelected = False
        End If
        ' Today runs from midnight to one second before the next midnight: start 00:00:00, end
        ' start plus one day minus one second, so 23:59:59.
        If _reportPeriod = "Today" Then
            Common.ReportStartDate = System.DateTime.Now.Date
            Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
        ElseIf _reportPeriod = "Yesterday" Then
            Common.ReportStartDate = Date.Now.Date.AddDays(-1)
            Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
        ElseIf _reportPeriod = "This Week" Then
            ' The loop steps back one day at a time until the weekday matches the current
            ' culture's first day of the week, so it runs at most six times. For example, with
            ' Sunday as the first day, a Wednesday run steps back three days. The end is the
            ' current moment, not the end of the week.
            Common.ReportStartDate = Now.Date
            Dim firstDayOfWeek As Object = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            While Common.ReportStartDate.DayOfWeek <> firstDayOfWeek
                Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
            End While
            Common.ReportEndDate = DateTime.Now
        ElseIf _reportPeriod = "Last Week" Then
            Common.ReportStartDate = Now.Date
            Dim weekStartDay As Object = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            While Common.ReportStartDate.DayOfWeek <> weekStartDay
                Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
            End While
            ' Moving back seven days from this week's start, and ending seven days later minus one
            ' second, covers exactly the previous full week. If this week began on a Sunday at
            ' midnight, the range runs from the Sunday before at 00:00:00 to the Saturday just
            ' passed at 23:59:59.
            Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
            Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
            Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)
        ElseIf _reportPeriod = "Last N Days" Then
            ' DaysBack is replaced by Common.ReportDays only when _includeHidden is False and the
            ' range was flagged as changed. Otherwise the current DaysBack is kept.
            If _includeHidden = False Then
                If Common.IsReportDaysDateRangeChanged Then
                    DaysBack = Common.ReportDays
                End If
            End If
            ' Now.AddDays keeps the time of day. With DaysBack 7 at 14:30, the range starts at
            ' 14:30 seven days earlier. With DaysBack 0 the range has almost no width.
            Common.ReportStartDate = Now.AddDays(-DaysBack)
            Common.ReportEndDate = Now
        ElseIf _reportPeriod = "Custom" Then
            Common.ReportStartDate = CustomStartDate
            Common.ReportEndDate = CustomEndDate
        End If
        ' Both audit queries below read these local copies, so they cover the same range.
        Dim startDate As DateTime = Common.ReportStartDate
        Dim endDate As DateTime = Common.ReportEndDate

        ' Logs any error raised while computing the dates. The queries still run with whatever
        ' dates Common holds.
        If Err.Number <> 0 Then
            With ErrorLog.ActiveErrorLogWriter
                .WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails() - Set Start Date", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            End With
        End If

        Err.Clear()
        ' The query is scoped to the web's site collection. Entries come from the audit object
        ' passed by the caller.
        Dim auditQuery As SPAuditQuery = New SPAuditQuery(web.Site)
        If Err.Number <> 0 Then
            With ErrorLog.ActiveErrorLogWriter
                .WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Get Audit Query ", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            End With
        Else
            If Not auditQuery Is Nothing Then
                ' Only SecRoleBindInherit events between startDate and endDate are requested in
                ' this first pass.
                auditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindInherit)
                auditQuery.SetRangeStart(startDate)
                auditQuery.SetRangeEnd(endDate)
                Err.Clear()
                auditEntries = audit.GetEntries(auditQuery)
                If Err.Number <> 0 Then
                    With ErrorLog.ActiveErrorLogWriter
                        .WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Get Audit Entries 'SecRoleBindInherit' ", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End With
                Else
                    If Not auditEntries Is Nothing Then
                        ' EntryCount holds the batch size while WriteInheritanceChangedAuditInfo
                        ' runs and is reset to 0 afterward.
                        EntryCount = auditEntries.Count
                        WriteInheritanceChangedAuditInfo(web, auditEntries)
                        auditEntries = Nothing
                        EntryCount = 0
                    Else
                        With ErrorLog.ActiveErrorLogWriter
                            .WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Audit Entries is nothing 'SecRoleBindInherit'", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End With
                    End If
                End If
            Else
                With ErrorLog.ActiveErrorLogWriter
                    .WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Audit Query is nothing 'SecRoleBindInherit' ", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End With
            End If
            ' The second pass runs whether or not the first pass succeeded. It builds a new
            ' query object and sets the range again.
            Err.Clear()
            ' This pass sits inside the Else of the first constructor check, so it is skipped when
            ' building the first query raised an error.
            auditQuery = New SPAuditQuery(web.Site)
            If Not auditQuery Is Nothing Then
                ' Both passes feed the same writer, so the output holds the inheritance entries
                ' first and the break-inheritance entries after them.
                auditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindBreakInherit)
                auditQuery.SetRangeStart(startDate)
                auditQuery.SetRangeEnd(endDate)
                Err.Clear()
                auditEntries = audit.GetEntries(auditQuery)
                If Err.Number <> 0 Then
                    With ErrorLog.ActiveErrorLogWriter
                        .WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Get Audit Entries 'SecRoleBindBreakInherit'", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End With
                Else
                    If Not auditEntries Is Nothing Then
                        ' Unlike the first pass, EntryCount keeps this batch's size after the
                        ' writer returns.
                        EntryCount = auditEntries.Count
                        WriteInheritanceChangedAuditInfo(web, auditEntries)
                        auditEntries = Nothing
                        auditQuery = Nothing
                    Else
                        With ErrorLog.ActiveErrorLogWriter
                            .WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Audit Entries is nothing 'SecRoleBindBreakInherit' ", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End With
                    End If
                End If
            Else
                With ErrorLog.ActiveErrorLogWriter
                    .WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()-Audit Query is nothing 'SecRoleBindBreakInherit'", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Routes a batch of audit entries to the writer that matches _reportName. A name with no
    ''' matching case writes nothing. The marquee call runs first, and only when _marqueeText is not
    ''' empty.
    ''' </summary>
    Public Sub DispatchAuditReport(ByVal web As SPWeb, ByVal entries As SPAuditEntryCollection)
        If Not String.IsNullOrEmpty(_marqueeText) Then
            MarqueeRunner.OnTaskRunnerMarquee(False)
        End If
        Select Case _reportName
            Case "Audit Page Visits"
                WriteSiteVisitedAudit(web, entries)
            Case "Audit Deleted Sites"
                WriteSiteDeletedSitesAudit(web, entries)
            Case "Audit Deleted Lists"
                WriteSiteDeletedListsAudit(web, entries)
            Case "Audit Search"
                WriteSiteSearchAudit(web, entries)
            Case "Audit Group Member Changes"
                WriteSiteGroupMemberChangesAuditInfo(web, entries)
            Case "Audit Permission Level Changes"
                WritePermissionLevelAuditInfo(web, entries)
            Case "Audit Permission Changes"
                ' Permission changes go to WritePermissionChangesToDb here, not to the inheritance
                ' writer used by GetPermissionChangedAuditDetails2.
                WritePermissionChangesToDb(web, entries)
            Case "Audit Settings Changes"
                WriteSiteAuditSettingsChangedInfo(web, entries)
            Case "Audit Log Trimming"
                WriteDeletedEntriesAuditInfo(web, entries)
        End Select
    End Sub
    ''' <summary>
    ''' Writes one row per entry, with no filter on item type. Each row is added, sent to the
    ''' database through _reportAdapter.Update, and then the table is cleared. The table therefore
    ''' holds at most one row at a time, and a cancel in mid-loop keeps the rows already written.
    ''' </summary>
    Public Sub WriteSiteVisitedAudit(ByVal web As SPWeb, ByVal entries As SPAuditEntryCollection)
        On Error Resume Next
        Err.Clear()
        Dim entry As SPAuditEntry
        Dim userName As String
        ' SiteUsers is fetched once and reused to turn each entry's UserId into a name. If web is
        ' Nothing this fails, and the null check below skips the loop.
        Dim siteUsers As SPUserCollection = web.SiteUsers

        If Err.Number <> 0 Then
            With ErrorLog.ActiveErrorLogWriter
                .WriteToLog("SiteReportCategory", "WriteSiteVisitedAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            End With
        End If

        If Not web Is Nothing Then
            Dim statusShown As Boolean = False
            For Each entry In entries
                If IsCancelRequested() = True Then
                    Exit Sub
                End If
                Dim row As DataRow = _reportTable.NewRow()
                row.Item("Web URL") = web.Url
                row.Item("Web Title") = web.Title
                row.Item("Page URL") = entry.DocLocation

                Err.Clear()
                ' Converts the UTC Occurred value to the web's regional time zone. If that fails,
                ' the cell stays unset and the row is still written.
                row.Item("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(entry.Occurred)
                If Err.Number <> 0 Then
                    With ErrorLog.ActiveErrorLogWriter
                        .WriteToLog("SiteReportCategory", "WriteSiteVisitedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End With
                End If

                userName = CommonFunctions2.GetUserByID2(siteUsers, entry.UserId)
                row.Item("Performed By") = userName

                ' Err is cleared here so the single check after the progress message covers Add,
                ' Update, Clear and the message together.
                Err.Clear()
                _reportTable.Rows.Add(row)
                If Not row Is Nothing Then
                    row = Nothing
                End If
                ' Update runs per row, so every entry costs one database round trip.
                _reportAdapter.Update(_reportTable)
                ' Clearing after each Update removes rows from the in-memory table only, after
                ' they are written, which keeps the table from growing.
                _reportTable.Rows.Clear()

                ' Only the first entry of the call produces a progress message, naming that
                ' entry's page.
                If statusShown = False Then
                    UpdateProgressStatus("Retrieving audit details for '" & entry.DocLocation & "' in '" & web.Title & "'", 0)
                    statusShown = True
                End If

                If Err.Number <> 0 Then
                    With ErrorLog.ActiveErrorLogWriter
                        .WriteToLog("SiteReportCategory", "WriteSiteVisitedAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End With
                End If

            Next
        End If
    End Sub
    Public Sub WriteSiteDeletedSitesAudit(ByVal web As SPWeb, ByVal entries As SPAuditEntryCollection)
        On Error Resume Next
        Err.Clear()
        Dim entry As SPAuditEntry
        Dim userName As String

        Dim siteUsers As SPUserCollection = web.SiteUsers

        If Err.Number <> 0 Then
            With ErrorLog.ActiveErrorLogWriter
                .WriteToLog("SiteReportCategory", "WriteSiteDeletedSitesAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            End With
        End If

        If Not web Is Nothing Then
            Dim statusShown As Boolean = False
            For Each entry In entries
                If IsCancelRequested() = True Then
                    Exit Sub
                End If
                ' Only Site and Web item types become rows. Other entries are skipped with no row
                ' and no progress message.
                If entry.ItemType = SPAuditItemType.Site Or entry.ItemType = SPAuditItemType.Web Then
                    Dim row As DataRow = _reportTable.NewRow()
                    row.Item("Web URL") = web.Url
                    row.Item("Web Title") = web.Title
                    ' DocLocation of the deleted site or web goes into the Deleted Site column.
                    ' The rest of the row follows the same pattern as the page-visit writer.
                    row.Item("Deleted Site") = entry.DocLocation
                    Err.Clear()
                    row.Item("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(entry.Occurred)

                    If Err.Number <> 0 Then
                        With ErrorLog.ActiveErrorLogWriter
                            .WriteToLog("SiteReportCategory", "WriteSiteDeletedSitesAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End With
                    End If

                    userName = CommonFunctions2.GetUserByID2(siteUsers, entry.UserId)
                    row.Item("Performed By") = userName
                    Err.Clear()
                    _reportTable.Rows.Add(row)
                    If Not row Is Nothing Then
                        row = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()

                    If statusShown = False Then
                        UpdateProgressStatus("Retrieving audit details for '" & entry.DocLocation & "' in '" & web.Title & "'", 0)
                        statusShown = True
                    End If

                    If Err.Number <> 0 Then
                        With ErrorLog.ActiveErrorLogWriter
                            .WriteToLog("SiteReportCategory", "WriteSiteDeletedSitesAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End With
                    End If
                End If
            Next
        End If
    End Sub
    Public Sub WriteSiteDeletedListsAudit(ByVal web As SPWeb, ByVal entries As SPAuditEntryCollection)

        On Error Resume Next
        Err.Clear()
        Dim entry As SPAuditEntry
        Dim userName As String

        Dim siteUsers As SPUserCollection = web.SiteUsers

        If Err.Number <> 0 Then
            With ErrorLog.ActiveErrorLogWriter
                .WriteToLog("SiteReportCategory", "WriteSiteDeletedListsAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            End With
        End If

        If Not web Is Nothing Then
            Dim statusShown As Boolean = False
            For Each entry In entries
                If IsCancelRequested() = True Then
                    Exit Sub
                End If
                ' Only List item types are written. The list's DocLocation goes into the Deleted
                ' List column.
                If entry.ItemType = SPAuditItemType.List Then
                    Dim row As DataRow = _reportTable.NewRow()
                    row.Item("Web URL") = web.Url
                    row.Item("Web Title") = web.Title
                    row.Item("Deleted List") = entry.DocLocation
                    Err.Clear()
                    row.Item("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(entry.Occurred)
                    If Err.Number <> 0 Then
                        With ErrorLog.ActiveErrorLogWriter
                            .WriteToLog("SiteReportCategory", "WriteSiteDeletedListsAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End With
                    End If
                    userName = CommonFunctions2.GetUserByID2(siteUsers, entry.UserId)
                    row.Item("Performed By") = userName
                    Err.Clear()
                    _reportTable.Rows.Add(row)
                    If Not row Is Nothing Then
                        row = Nothing
                    End If
                    ' Same per-row add, update and clear as the other writers, so the table never
                    ' holds more than one row.
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    If statusShown = False Then
                        UpdateProgressStatus("Retrieving audit details for '" & entry.DocLocation & "' in '" & web.Title & "'", 0)
                        statusShown = True
                    End If
                    If Err.Number <> 0 Then
                        With ErrorLog.ActiveErrorLogWriter
                            .WriteToLog("SiteReportCategory", "WriteSiteDeletedListsAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End With
                    End If

                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds a row from each entry's EventData by splitting it on semicolons. The first part is
    ''' read as the query and the second as the scope. Entries with no EventData are skipped
    ''' entirely.
    ''' </summary>
    Public Sub WriteSiteSearchAudit(ByVal web As SPWeb, ByVal entries As SPAuditEntryCollection)

        On Error Resume Next
        Dim entry As SPAuditEntry
        Dim statusShown As Boolean
        Dim eventParts() As String = Nothing
        Dim query As String = ""
        Dim searchScope As String = ""

        Err.Clear()
        Dim userName As String
        Dim siteUsers As SPUserCollection = web.SiteUsers

        If Err.Number <> 0 Then
            With ErrorLog.ActiveErrorLogWriter
                .WriteToLog("SiteReportCategory", "WriteSiteSearchAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            End With
        End If
        statusShown = False

        If Not web Is Nothing Then
            For Each entry In entries
                If IsCancelRequested() = True Then
                    Exit Sub
                End If
                If Not entry.EventData Is Nothing Then
                    ' For example, EventData of query="budget";constraint='All Sites' gives query
                    ' budget and scope All Sites. Replace strips every occurrence of the prefix
                    ' and quote characters, not only leading ones.
                    eventParts = Split(entry.EventData, ";")

                    If Not eventParts Is Nothing Then
                        query = eventParts(0).Replace("query=", "")
                        query = query.Replace("""", "")
                        ' With no semicolon in EventData, indexing part 1 raises an error that
                        ' Resume Next skips. The scope then stays empty and the query is still
                        ' written.
                        searchScope = eventParts(1).Replace("constraint=", "")
                        searchScope = searchScope.Replace("'", "")
                    End If
                    Dim row As DataRow = _reportTable.NewRow()
                    row.Item("Web URL") = web.Url
                    row.Item("Web Title") = web.Title
                    row.Item("Query") = query
                    row.Item("Search Scope") = searchScope
                    Err.Clear()
                    ' The time is converted to the web's regional time zone, as in the other
                    ' writers. A conversion error leaves Occurred unset but still adds the row.
                    row.Item("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(entry.Occurred)
                    If Err.Number <> 0 Then
                        With ErrorLog.ActiveErrorLogWriter
                            .WriteToLog("SiteReportCategory", "WriteSiteSearchAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End With
                    End If

                    userName = CommonFunctions2.GetUserByID2(siteUsers, entry.UserId)
                    row.Item("Performed By") = userName
                    Err.Clear()
                    _reportTable.Rows.Add(row)
                    If Not row Is Nothing Then
                        row = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    If statusShown = False Then
                        ' The progress message names only the web, not the query, and is shown
                        ' once per call.
                        UpdateProgressStatus("Retrieving search audit details in '" & web.Title & "'", 0)
                        statusShown = True
                    End If

                    If Err.Number <> 0 Then
                        With ErrorLog.ActiveErrorLogWriter
                            .WriteToLog("SiteReportCategory", "WriteSiteSearchAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        End With
                    End If
                    ' Resetting after each entry keeps a partly failed parse from reusing the
                    ' previous entry's query or scope.
                    eventParts = Nothing
                    query = ""
                    searchScope = ""
                End If
            Next
        End If
    End Sub

End Class
