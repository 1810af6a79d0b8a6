' Turns SharePoint usage data, per-site hit tables in the application database, and SharePoint
' permission audit entries into rows of the shared report table (_reportTable, saved through
' _reportAdapter). Every writer adds one row, has the adapter write it to SQL Server, and then
' clears the table, so at most one unsaved row is held at a time. The visitor path can walk
' sub-sites depending on _reportScope, and it disposes the web it receives. The audit collector
' runs in three steps: CreateTempTable, then CollectData, then GenerateReport. CollectData groups
' consecutive related audit entries into rows of a per-task temporary table. GenerateReport reads
' that table back and expands each row into report rows.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Writes the site visitors information based on the usage data of the site
    ''' </summary>
    ''' <param name="web">Web object for which the report is generated</param>
    ''' <remarks></remarks>
    Private Sub WriteVisitorsFromUsageData(ByVal web As SPWeb)
        Dim rowIndex As Integer
        Dim usageRows As DataRowCollection
        Dim usageRow As DataRow
        Dim usageTable As DataTable
        Dim columnIndex As Integer
        Dim reportRow As DataRow
        Dim lastAccessed As DateTime
        Dim culture As CultureInfo
        Dim subWeb As SPWeb
        Dim subWebs As SPWebCollection
        Try
            rowIndex = 0
            ' Everything depends on this URL check. A web that fails it writes nothing and skips
            ' its sub-sites, but it is still disposed at the end of the method.
            If web IsNot Nothing AndAlso CommonFunctions2.IsValidUrl(web.Url, _isScheduledTask, False, Nothing) Then
                usageRows = Nothing
                usageTable = New DataTable()

                'Get the user usage data of last month
                usageTable = web.GetUsageData(SPUsageReportType.user, SPUsagePeriodType.lastMonth)
                ' A missing or empty usage table only skips the row loop. Sub-sites are still
                ' walked below.
                If usageTable IsNot Nothing AndAlso usageTable.Rows.Count > 0 Then
                    usageRows = usageTable.Rows
                    ' Only scope 3 resets the progress total, to this site's usage row count. For
                    ' the other scopes _totalCount is left unchanged here.
                    If _reportScope = 3 Then
                        _totalCount = usageRows.Count
                    End If
                    For Each usageRow In usageRows
                        rowIndex += 1
                        ' The per-row status message always reports 0 percent. Real percentages
                        ' are only posted in the sub-site loop.
                        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(web.Title <> "", web.Title, web.Url) & "'", 0)
                        If usageRow IsNot Nothing Then
                            Try
                                ' The report row starts with the web title and URL. Usage column i
                                ' then goes to report column 2 + i, so usage column 3 lands in
                                ' report column 5.
                                reportRow = _reportTable.NewRow()
                                reportRow("Web Title") = web.Title
                                reportRow("Web URL") = web.Url
                                For columnIndex = 0 To usageTable.Columns.Count - 1
                                    If usageRow(columnIndex).ToString() <> "" Then
                                        ' Usage column 3 is the only one converted to a date.
                                        ' Every other column is stored as text.
                                        If columnIndex = 3 Then
                                            lastAccessed = DateTime.UtcNow
                                            ' The text is parsed with the site's locale, built
                                            ' from its LCID with user overrides off. Day and month
                                            ' order therefore follow the site's regional setting,
                                            ' not the server account's.
                                            culture = New CultureInfo(web.Locale.LCID, False)
                                            ' AssumeUniversal reads text without a zone as UTC,
                                            ' and AdjustToUniversal keeps the result in UTC. On a
                                            ' failed parse, TryParse sets lastAccessed to
                                            ' DateTime.MinValue, and that value is what gets
                                            ' stored.
                                            If Not DateTime.TryParse(CStr(usageRow(columnIndex)), culture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, lastAccessed) Then
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB()", "Unable to parse usage datetime string (assume universal) to datetime object", usageRow(4))
                                            End If
                                            reportRow(2 + columnIndex) = lastAccessed
                                        Else
                                            reportRow(2 + columnIndex) = usageRow(columnIndex).ToString()
                                        End If
                                    Else
                                        ' An empty cell is stored as an empty string in every
                                        ' column, including column 3, so no date is written for
                                        ' it.
                                        reportRow(2 + columnIndex) = ""
                                    End If
                                Next
                                ' The add, save and clear steps keep _reportTable holding only
                                ' this row when Update runs. Clearing after the save stops the
                                ' same row from being sent again on the next iteration.
                                _reportTable.Rows.Add(reportRow)
                                If reportRow IsNot Nothing Then
                                    reportRow = Nothing
                                End If

                                'Update it to SQL server
                                _reportAdapter.Update(_reportTable)
                                _reportTable.Rows.Clear()
                            Catch ex As Exception
                                ' The catch is per row, so one failing row is logged and the loop
                                ' moves on to the next usage row.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDB()", ex.Message & vbTab & web.Url)
                            End Try
                        End If
                    Next
                End If
                If usageRows IsNot Nothing Then
                    usageRows = Nothing
                End If
                If usageTable IsNot Nothing Then
                    usageTable = Nothing
                End If

                'Process the sub sites
                If _reportScope = 2 Or _reportScope = 1 Then
                    ' GetSubwebsForCurrentUser returns only the sub-sites the current user can
                    ' access.
                    subWebs = web.GetSubwebsForCurrentUser()
                    For Each subWeb In subWebs
                        ' On cancellation, both the current sub-site and the parent web are
                        ' disposed before returning, because the normal dispose at the end of the
                        ' method is skipped.
                        If NeedToCancelReportDataCollection2() Then
                            subWeb.Dispose()
                            web.Dispose()
                            Return
                        End If
                        CheckSitePermission2(subWeb)
                        ' Percent is processed sub-sites over the total. For example, 3 of 12
                        ' gives 25. CInt rounds half to even, so 1 of 8 (12.5) gives 12.
                        If _totalCount > 0 Then
                            _processedCount2 += 1
                            _progressPercent = CInt(_processedCount2 / _totalCount * 100)
                        Else
                            _processedCount2 += 0
                            _progressPercent = 0
                        End If
                        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(subWeb.Title <> "", subWeb.Title, subWeb.Url) & "'", _progressPercent)
                        ' Each sub-site is handed on after its permission check and progress
                        ' update. This loop disposes a sub-site itself only on cancellation.
                        WriteSiteVisitorsInfoIntoDB(subWeb)
                    Next
                End If
            End If
            ' The web is disposed here, so callers must not use it after this call.
            web.Dispose()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnUsageData()", ex.Message & vbTab & web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the site usage information based on the imported IIS log data
    ''' </summary>
    ''' <param name="web">Web object for which the report is generated</param>
    ''' <remarks></remarks>
    Private Sub WriteUsageFromIisLog(ByVal web As SPWeb)
        Dim adapter As SqlDataAdapter
        Dim workTable As DataTable
        Dim serverRelativeUrl As String
        Dim commandBuilder As SqlCommandBuilder
        ' Makes sure the work table is written exactly once: early when the query returns many
        ' rows, otherwise after the connection is closed.
        Dim detailsWritten As Boolean = False
        Try
            If web IsNot Nothing AndAlso CommonFunctions2.IsValidUrl(web.Url, _isScheduledTask, False, Nothing) Then
                workTable = New DataTable()
                Try
                    Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                        ' A null ServerRelativeUrl becomes empty, and trailing slashes are
                        ' removed. So "/sites/a/" becomes "/sites/a", and the root "/" becomes "".
                        serverRelativeUrl = If(web.ServerRelativeUrl, String.Empty).TrimEnd("/"c)

                        'Read the hits of the site
                        Using selectCommand As SqlCommand = New SqlCommand("Select [UserName] as [User], sum([ttotal]) as [Total Hits], max([rdate]) as [Most Recent Day], sum([rdayhits]) as [Most Recent Day Hits] from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (URL = @Url or URL like @UrlBelow escape '\') group by [UserName] ", connection)
                            ' The site's own path and the paths below it are read, not a
                            ' sibling's path that only starts with the same text.
                            selectCommand.Parameters.AddWithValue("@Url", serverRelativeUrl)
                            selectCommand.Parameters.AddWithValue("@UrlBelow", UrlsBelow(serverRelativeUrl))
                            adapter = New SqlDataAdapter(selectCommand)
                            commandBuilder = New SqlCommandBuilder(adapter)
                            ' Fill produces one row per user name with total hits, the latest day,
                            ' and the sum of day hits, in that column order.
                            adapter.Fill(workTable)
                        End Using
                        ' With 100 or more users, the details are written while the connection is
                        ' still open and before the hits are deleted. Smaller results are written
                        ' after the Using block ends.
                        If workTable.Rows.Count >= 100 Then
                            WriteWorkTableDetails(web, workTable)
                            workTable.Rows.Clear()
                            detailsWritten = True
                        End If

                        'Remove the processed hits
                        Using deleteHitsCommand As SqlCommand = New SqlCommand("Delete from UsageHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @Url or url like @UrlBelow escape '\')  ", connection)
                            deleteHitsCommand.Parameters.AddWithValue("@Url", serverRelativeUrl)
                            deleteHitsCommand.Parameters.AddWithValue("@UrlBelow", UrlsBelow(serverRelativeUrl))
                            ' The hits for the site and the paths below it are deleted only after
                            ' the select has read their sums, so the same hits are not counted
                            ' again on a later run.
                            deleteHitsCommand.ExecuteNonQuery()
                        End Using
                        Using deleteSiteHitsCommand As SqlCommand = New SqlCommand("Delete from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & " where (url = @Url or url like @UrlBelow escape '\')  ", connection)
                            deleteSiteHitsCommand.Parameters.AddWithValue("@Url", serverRelativeUrl)
                            deleteSiteHitsCommand.Parameters.AddWithValue("@UrlBelow", UrlsBelow(serverRelativeUrl))
                            deleteSiteHitsCommand.ExecuteNonQuery()
                        End Using
                    End Using
                Catch ex As Exception
                    ' On any database error, the web is disposed and the method returns. Rows read
                    ' but not yet written are dropped, unless the early write has already
                    ' happened.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", "IISBased", ex.Message & vbTab & web.Url)
                    web.Dispose()
                    Return
                End Try
                ' Also covers an empty result. WriteWorkTableDetails turns zero rows into a single
                ' empty-usage row for the site.
                If Not detailsWritten Then
                    WriteWorkTableDetails(web, workTable)
                    workTable.Rows.Clear()
                End If
            End If
            web.Dispose()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnIISLog()", ex.Message & vbTab & web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the rows of the work table into the report table
    ''' </summary>
    ''' <param name="web">Web object for which the report is generated</param>
    ''' <param name="workTable">Work table with the usage details</param>
    ''' <remarks></remarks>
    Private Sub WriteWorkTableDetails(ByVal web As SPWeb, ByVal workTable As DataTable)
        Dim workRows As DataRowCollection
        Dim workRow As DataRow
        ' The status message is posted only once per call, after the first row is saved, not once
        ' per row.
        Dim statusUpdated As Boolean
        Dim reportRow As DataRow
        Dim emptyRow As DataRow
        Try
            workRows = Nothing
            If workTable IsNot Nothing Then
                statusUpdated = False
                If workTable.Rows.Count > 0 Then
                    workRows = workTable.Rows
                    If workRows.Count > 0 Then
                        For Each workRow In workRows
                            If workRow IsNot Nothing Then
                                Try
                                    ' Work columns user, total hits, most recent day, and day hits
                                    ' go to report columns 2, 3, 5 and 6. Column 4 is set to null
                                    ' because the hits query has no value for it.
                                    reportRow = _reportTable.NewRow()
                                    reportRow("Web Title") = web.Title
                                    ' "Web URl" still finds the "Web URL" column, because
                                    ' DataTable column lookup by name falls back to a
                                    ' case-insensitive match.
                                    reportRow("Web URl") = web.Url
                                    reportRow(2) = workRow(0).ToString()
                                    reportRow(3) = workRow(1).ToString()
                                    reportRow(4) = DBNull.Value
                                    reportRow(5) = workRow(2).ToString()
                                    reportRow(6) = workRow(3).ToString()
                                    _reportTable.Rows.Add(reportRow)
                                    If reportRow IsNot Nothing Then
                                        reportRow = Nothing
                                    End If

                                    'Update it to SQL server
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                    If Not statusUpdated Then
                                        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(web.Title <> "", web.Title, web.Url) & "'", 0)
                                        statusUpdated = True
                                    End If
                                Catch ex As Exception
                                    ' The catch is per row, so one failing row is logged and the
                                    ' remaining work rows are still written.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsInfoIntoDBBasedOnIISLog()", ex.Message & vbTab & web.Url)
                                End Try
                            End If
                        Next
                    End If
                Else
                    'No usage for this site
                    emptyRow = _reportTable.NewRow()
                    ' A site with no hits still gets one report row: user and dates null, hit
                    ' counts 0. It therefore appears in the report with zero usage.
                    emptyRow("Web Title") = web.Title
                    emptyRow("Web URl") = web.Url
                    emptyRow(2) = DBNull.Value
                    emptyRow(3) = 0
                    emptyRow(4) = DBNull.Value
                    emptyRow(5) = DBNull.Value
                    emptyRow(6) = 0
                    _reportTable.Rows.Add(emptyRow)
                    If emptyRow IsNot Nothing Then
                        emptyRow = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    If Not statusUpdated Then
                        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(web.Title <> "", web.Title, web.Url) & "'", 0)
                        statusUpdated = True
                    End If
                End If
            End If
            If workRows IsNot Nothing Then
                workRows = Nothing
            End If
            If workTable IsNot Nothing Then
                workTable = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteVisitorsDetailsIntoDBFromWorkTable()", ex.Message)
        End Try
    End Sub


    Partial Private Class PermissionAuditCollector

#Region " Private members "

        ''' <summary>
        ''' The owning reporter supplies the cancel check, the site URL, and the shared report table
        ''' and adapter.
        ''' </summary>
        Private _auditor As SiteUsageReporter
        ''' <summary>
        ''' Used for the site's regional time zone when audit times are converted for the report.
        ''' </summary>
        Private _web As SPWeb

        ''' <summary>
        ''' Collection of audit entries
        ''' </summary>
        ''' <remarks></remarks>
        Private _auditEntries As SPAuditEntryCollection
        Private _tableName As String


        ''' <summary>
        ''' Stores the audit entry url
        ''' </summary>
        ''' <remarks></remarks>
        Private _currentUrl As String = String.Empty
        ''' <summary>
        ''' Stores the principal ID of the group/user
        ''' </summary>
        ''' <remarks></remarks>
        Private _principalId As Integer = (0)
        ''' <summary>
        ''' Stores the user id who did the changes
        ''' </summary>
        ''' <remarks></remarks>
        Private _userId As Integer = (0)
        ''' <summary>
        ''' Stores the audit entry event time
        ''' </summary>
        ''' <remarks></remarks>
        Private _occurredAt As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Stores the audit entry role
        ''' </summary>
        ''' <remarks></remarks>
        Private _ensureAddedRoles As List(Of String) = New List(Of String)
        ''' <summary>
        ''' _pendingRoles holds every role id of the group being built, while _ensureAddedRoles
        ''' holds only those whose operation was "ensure added". Only the second list forms the
        ''' Roles value written for the group.
        ''' </summary>
        Private _pendingRoles As List(Of String) = New List(Of String)

        ''' <summary>
        ''' Stores the audit entry event
        ''' </summary>
        ''' <remarks></remarks>
        Private _currentEvent As String = String.Empty
        ''' <summary>
        ''' Role id and operation text read from the current entry's event data. They are empty for
        ''' inherit and break-inherit events.
        ''' </summary>
        Private _currentRoleId As String = String.Empty
        Private _currentOperation As String = String.Empty

        ''' <summary>
        ''' Stores the principal ID of the group/user
        ''' </summary>
        ''' <remarks></remarks>
        Private _previousPrincipalId As Integer = (0)
        ''' <summary>
        ''' Stores the audit entry url
        ''' </summary>
        ''' <remarks></remarks>
        Private _previousUrl As String = String.Empty
        ''' <summary>
        ''' Stores the audit entry event
        ''' </summary>
        ''' <remarks></remarks>
        Private _previousEvent As String = String.Empty

        ''' <summary>
        ''' Stores the user id who did the changes
        ''' </summary>
        ''' <remarks></remarks>
        Private _eventCode As Integer = (0)
        ''' <summary>
        ''' Stores the audit entry event time
        ''' </summary>
        ''' <remarks></remarks>
        Private _occurredAt2 As DateTime = DateTime.MinValue

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="reporter">Reference to the report category object</param>
        ''' <param name="web">Web object for which the reports are generated</param>
        ''' <param name="auditEntries">Collection of audit entries</param>
        ''' <remarks></remarks>
        Friend Sub New(ByVal reporter As SiteUsageReporter, ByVal web As SPWeb, ByVal auditEntries As SPAuditEntryCollection)
            _auditor = reporter
            _web = web
            _auditEntries = auditEntries
            ' The table name carries the task suffix, so each task works on its own temporary
            ' table.
            _tableName = "PermissionChangesTempTable" + Pelvera.PELMEDOR.Common.TaskTableName
        End Sub

#End Region

#Region " Private methods "

        ''' <summary>
        ''' Prepares for processing.
        ''' </summary>
        ''' <param name="connection">SQL connection object</param>
        ''' <returns>
        '''     True - preparation successful.
        '''     False - some error.
        ''' </returns>
        ''' <remarks>
        ''' 1. Temporary table for this site is dropped (if exist)
        ''' </remarks>
        Private Function DropTempTable(ByVal connection As SqlConnection) As Boolean
            ' Returns False on failure, which makes CreateTempTable skip creating the table.
            Dim result As Boolean = True
            Try
                'Drop temporary table (if exist)
                DataTableOperations.DropRequestedTable(connection, _tableName)
            Catch ex As Exception
                result = False
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "Prepare", ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Must run before CollectData and GenerateReport, which use this table. Dropping it first
        ''' discards rows left over from an earlier run.
        ''' </summary>
        Friend Function CreateTempTable() As Boolean
            Dim result As Boolean = True
            Try
                Using SqlConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                    'Drop and create temporary table
                    If (DropTempTable(SqlConnection) = True) Then
                        ' Column order matters. GenerateReport and CreateReportRow read by
                        ' position: 0 URL, 1 PrincipalID, 2 EventName, 3 Occurred, 4 Roles, 5
                        ' OldRoles, 6 UserID.
                        Using SqlCommand As SqlCommand = New SqlCommand("create table [" + _tableName + "](URL varchar(2000), PrincipalID integer, EventName varchar(2000), Occurred datetime, Roles varchar(2000), OldRoles varchar(2000), UserID integer)", SqlConnection)
                            SqlCommand.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            Catch ex As Exception
                result = False
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "Prepare", ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Walks the audit entries in order and merges consecutive entries that match on principal,
        ''' user, URL and event into one temp-table row. A group is written when the next entry
        ''' differs from it, and once more after the loop.
        ''' </summary>
        Friend Sub CollectData()
            Try
                Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                    Dim auditEntry As SPAuditEntry
                    For Each auditEntry In _auditEntries
                        Try
                            ' Clears the current-entry fields first, so nothing from the previous
                            ' entry is left behind when LoadAuditEntry returns early.
                            ResetCurrentEntry()
                            ' Cancellation only leaves the loop. The pending group is then dropped
                            ' by the second cancel check below.
                            If _auditor.NeedToCancelReportDataCollection2() = True Then
                                Exit For
                            End If
                            ' Entries without event data are skipped entirely and do not become
                            ' the previous entry.
                            If (auditEntry.EventData Is Nothing) = False Then
                                If Me.LoadAuditEntry(auditEntry) Then
                                    ' The check runs before this entry's role is added. Example:
                                    ' entries for role ids 5 and 7 ("ensure added") and 9 (another
                                    ' operation), all for the same principal, user, URL and event,
                                    ' form one group. When a different principal follows, the
                                    ' group is written with Roles "5,7" and cleared.
                                    If _pendingRoles.Count > 0 AndAlso Not IsSameAsPrevious() Then
                                        Dim oldRoles As String
                                        Dim roles As String = IIf(_ensureAddedRoles.Count > 0, String.Join(",", _ensureAddedRoles.ToArray()), String.Empty)

                                        ' The old-roles value comes from the shared connection
                                        ' just before the group is inserted.
                                        oldRoles = GetLastRoles(connection)

                                        'Record audit entry
                                        InsertRolesIntoDb(connection, roles, oldRoles)

                                        'Clear roles
                                        ClearPendingRoles()
                                    End If

                                    'Keep this audit entry values for future reference
                                    AddPendingRole()
                                    ' Saved after the role is added, so the next entry is compared
                                    ' against this one.
                                    SavePreviousEntry()
                                End If
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "CollectData", ex.Message)
                        End Try
                    Next

                    ' Writes the last group, which no following entry flushed.
                    If (_pendingRoles.Count > 0) Then
                        'Record it to temporary table
                        Dim lastOldRoles As String
                        Dim lastRoles As String = IIf(_ensureAddedRoles.Count > 0, String.Join(",", _ensureAddedRoles.ToArray()), String.Empty)
                        lastOldRoles = GetLastRoles(connection)
                        ' Checked after GetLastRoles, so a cancellation at this point leaves the
                        ' final group unwritten.
                        If _auditor.NeedToCancelReportDataCollection2() = True Then
                            Exit Sub
                        End If
                        InsertRolesIntoDb(connection, lastRoles, lastOldRoles)

                        'Clear roles
                        ClearPendingRoles()
                    End If
                End Using
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "CollectData", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Reads back every temp-table row. An "Update Permission" row becomes one report row per
        ''' role id in the two lists computed from its new and old roles. Any other event becomes a
        ''' single row listing both sets of role names.
        ''' </summary>
        Friend Sub GenerateReport()
            Try
                Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                    Using SqlCommand As SqlCommand = New SqlCommand(String.Format("SELECT * FROM {0}", _tableName), connection)
                        Dim SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                        ' Rows go into the reporter's shared table and adapter, the same ones the
                        ' visitor writers use.
                        Dim reportTable As DataTable = _auditor._reportTable
                        Dim reportAdapter As SqlDataAdapter = _auditor._reportAdapter
                        While SqlDataReader.Read()
                            Try
                                ' Cancellation leaves the whole method. The Using blocks close the
                                ' command and the connection.
                                If _auditor.NeedToCancelReportDataCollection2() = True Then
                                    Exit Sub
                                End If
                                ' Columns 4 and 5 hold the Roles and OldRoles lists written by
                                ' CollectData.
                                Dim newRoles As List(Of String) = SqlDataReaderExtensions.GetStringList(SqlDataReader, 4)
                                Dim oldRoles As List(Of String) = SqlDataReaderExtensions.GetStringList(SqlDataReader, 5)

                                'Is this a update permission entry?
                                If (SqlDataReader.GetString(2) = "Update Permission") Then

                                    'Get new list of roles
                                    Dim addedRoleIds As List(Of String) = Me.GetRemovedRoles(newRoles, oldRoles)
                                    Dim removedRoleIds As List(Of String) = Me.GetAddedRoles(newRoles, oldRoles)

                                    'Old roles
                                    Dim oldPermission As String = Me.GetRoleNamesFromIds(oldRoles)

                                    Dim roleId As String
                                    Dim reportRow As DataRow
                                    ' oldRoles is changed in place as the rows are built. Example:
                                    ' old roles [1] and list [2, 3] give rows 1 to 1,2 and then
                                    ' 1,2 to 1,2,3, where the numbers stand for role names.
                                    For Each roleId In addedRoleIds
                                        reportRow = Me.CreateReportRow(SqlDataReader, reportTable)

                                        'Changes in permission(added roles)
                                        oldRoles.Add(roleId)
                                        Dim newPermission As String = Me.GetRoleNamesFromIds(oldRoles)

                                        reportRow("Event") = "Add Permission"
                                        reportRow("New Permission") = newPermission
                                        reportRow("Old Permission") = oldPermission
                                        reportRow("Changes in Permission") = Me.GetRoleNameFromId(roleId)

                                        'Switch
                                        oldPermission = newPermission

                                        reportTable.Rows.Add(reportRow)
                                    Next

                                    Dim remainingPermission As String
                                    ' This loop starts from the state left by the first loop, so
                                    ' its first old permission already includes every role added
                                    ' above.
                                    For Each roleId In removedRoleIds
                                        reportRow = Me.CreateReportRow(SqlDataReader, reportTable)

                                        'Changes in permission(removed roles)
                                        oldRoles.Remove(roleId)
                                        remainingPermission = Me.GetRoleNamesFromIds(oldRoles)

                                        reportRow("Event") = "Remove Permission"
                                        reportRow("New Permission") = remainingPermission
                                        reportRow("Old Permission") = oldPermission
                                        reportRow("Changes in Permission") = Me.GetRoleNameFromId(roleId)

                                        'Switch
                                        oldPermission = remainingPermission

                                        reportTable.Rows.Add(reportRow)
                                    Next

                                Else
                                    ' Events other than "Update Permission" keep the event name
                                    ' from the temp table and leave "Changes in Permission" unset.
                                    Dim reportRow As DataRow


                                    'Changes in permission
                                    reportRow = Me.CreateReportRow(SqlDataReader, reportTable)
                                    reportRow("New Permission") = Me.GetRoleNamesFromIds(newRoles)
                                    reportRow("Old Permission") = Me.GetRoleNamesFromIds(oldRoles)

                                    reportTable.Rows.Add(reportRow)
                                End If

                                'Update it to SQL server
                                reportAdapter.Update(reportTable)
                                'Clear table
                                reportTable.Rows.Clear()
                            Catch ex As Exception
                                ' The catch is per row, so a bad temp-table row is logged and
                                ' reading continues with the next one.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "GenerateReport", "Traversing temporary tables", ex.Message)
                            End Try

                        End While
                    End Using
                End Using
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "GenerateReport", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Constructor a new row and fill up with audit entry details
        ''' </summary>
        ''' <param name="reader">Data reader object</param>
        ''' <param name="table">Table to which new row is created</param>
        ''' <returns>Data row object</returns>
        ''' <remarks></remarks>
        Private Function CreateReportRow(ByVal reader As SqlDataReader, ByVal table As DataTable) As DataRow

            'Create a new row
            Dim row As DataRow = table.NewRow()

            'Fill in with URL
            row("Audit URL") = reader.GetString(0)

            'Fill in with principal
            row("Groups/Users") = Me.GetPrincipalName(reader.GetInt32(1))
            ' Principal id 0, which inherit and break-inherit events keep, leaves the id column
            ' null, while the name column still gets GetPrincipalName's result for 0.
            Dim principalId As Integer = reader.GetInt32(1)
            If principalId <> 0 Then
                row("Group/Users ID") = principalId
            End If

            'Fill in event
            row("Event") = reader.GetString(2)

            'Fill in date time
            row("Occurred") = _web.RegionalSettings.TimeZone.UTCToLocalTime(reader.GetDateTime(3))

            'Fill in UserID
            row("Performed By") = Me.GetUserName(reader.GetInt32(6))

            ' The row is returned without being added to the table, so callers can fill the
            ' event-specific columns first. Occurred was read from column 3 as UTC and converted
            ' to the site's regional time zone.
            Return row
        End Function

        ''' <summary>
        ''' Loads audit entry
        ''' </summary>
        ''' <param name="auditEntry">Audit entry to load</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function LoadAuditEntry(ByVal auditEntry As SPAuditEntry) As Boolean
            ' Stays False unless the entry yields a usable principal id, and for permission events
            ' an operation as well. Inherit and break-inherit entries return True early instead.
            Dim loaded As Boolean = False
            Try

                'Read url 
                _currentUrl = auditEntry.DocLocation
                ' An empty DocLocation means the site itself. Otherwise DocLocation is
                ' server-relative without a leading slash, so it follows the server's URL and
                ' a slash.
                If _currentUrl = "" Then
                    _currentUrl = _auditor._siteUrl.Trim("/"c)
                Else
                    _currentUrl = New Uri(_auditor._siteUrl).GetLeftPart(UriPartial.Authority) + "/" + auditEntry.DocLocation
                End If

                'Read event time and user id
                _occurredAt = auditEntry.Occurred
                _userId = auditEntry.UserId


                'Read xml data.
                Dim document As XmlDocument = New XmlDocument()
                ' Wrapping EventData in one root lets fragments with several top-level elements
                ' parse. Malformed text makes LoadXml throw, and the catch then returns False.
                document.LoadXml(String.Format("<xml>{0}</xml>", auditEntry.EventData))

                'Get first child element
                Dim firstChild As XmlElement = CType(document.FirstChild, XmlElement)
                ' Returning Nothing from a Boolean function gives False, so a cancelled entry
                ' counts as not loaded.
                If (_auditor.NeedToCancelReportDataCollection2() = True) Then
                    Return Nothing
                End If
                ' document.FirstChild is the added <xml> wrapper itself, so the GetXmlValue calls
                ' below look up direct child elements of the event data by name.
                Select Case auditEntry.Event
                    Case SPAuditEventType.SecGroupCreate

                        'Read event
                        _currentEvent = "Create Group"
                    Case SPAuditEventType.SecGroupDelete

                        'Read event
                        _currentEvent = "Delete Group"
                    Case SPAuditEventType.SecRoleBindUpdate

                        'Read event
                        _currentEvent = "Update Permission"
                    Case SPAuditEventType.SecRoleBindInherit

                        'Read event
                        _currentEvent = "Inherit parent permissions"

                        'Read child site URL
                        _currentUrl += GetXmlValue(firstChild, "url")

                        'Set as true
                        Return True
                    Case SPAuditEventType.SecRoleBindBreakInherit

                        'Read event
                        _currentEvent = "Assign unique permissions"

                        'Read child site URL
                        _currentUrl += GetXmlValue(firstChild, "url")

                        'Set as true
                        Return True
                End Select

                'Got the first child element?
                If firstChild Is Nothing = False Then
                    ' Group create and delete events take the principal from "groupid". All other
                    ' permission events use "principalid" and also need an "operation".
                    If auditEntry.Event = SPAuditEventType.SecGroupCreate Or auditEntry.Event = SPAuditEventType.SecGroupDelete Then

                        'Group Id
                        Dim groupId As String = GetXmlValue(firstChild, "groupid")

                        'Get group ID
                        loaded = int32.TryParse(groupId, _principalId)
                    Else

                        'Principal ID
                        Dim principalId As String = GetXmlValue(firstChild, "principalid")

                        ' An entry whose principal id parses but has no operation is logged and
                        ' not loaded, so it does not join a group.
                        If int32.TryParse(principalId, _principalId) = True Then
                            'Get operation
                            _currentOperation = GetXmlValue(firstChild, "operation")
                            If String.IsNullOrEmpty(_currentOperation) = True Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "LoadAuditEntry", "Unable to find out the operation performed", principalId, _currentUrl)
                            Else
                                'Role ID
                                _currentRoleId = GetXmlValue(firstChild, "roleid")

                                'Set as true
                                loaded = True
                            End If
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "LoadAuditEntry", "Unable to get the principal ID from xml document")
                        End If
                    End If
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "LoadAuditEntry", "First child is not available")
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "LoadAuditEntry", ex.Message)
            End Try
            Return loaded
        End Function

        Private Function GetXmlValue(ByVal xmlElement As XmlElement, ByVal elementId As String) As String
            ' Item returns the first child element with that name. Without one, the result is an
            ' empty string rather than Nothing.
            If xmlElement.Item(elementId) Is Nothing = False Then
                Return xmlElement.Item(elementId).InnerText
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Only the current-entry fields are reset. The previous-entry values and the pending role
        ''' lists carry across entries.
        ''' </summary>
        Private Sub ResetCurrentEntry()
            _principalId = 0
            _currentUrl = String.Empty
            _currentEvent = String.Empty
            _currentRoleId = String.Empty
            _currentOperation = String.Empty
            _userId = 0
            _occurredAt = DateTime.MinValue
        End Sub

        Private Sub SavePreviousEntry()
            _previousPrincipalId = _principalId
            _previousUrl = _currentUrl
            _previousEvent = _currentEvent
            ' _eventCode holds the previous entry's user id, which IsSameAsPrevious compares
            ' against _userId.
            _eventCode = _userId
            _occurredAt2 = _occurredAt
        End Sub

        Private Sub AddPendingRole()
            ' Every loaded entry's role id, even an empty one, goes into the pending list. Only
            ' "ensure added" operations also reach the list used for the Roles value.
            _pendingRoles.Add(_currentRoleId)
            If _currentOperation = "ensure added" Then
                _ensureAddedRoles.Add(_currentRoleId)
            End If
        End Sub

        Private Sub ClearPendingRoles()
            ' Both lists are cleared together, so the Roles value always matches the group just
            ' written.
            _pendingRoles.Clear()
            _ensureAddedRoles.Clear()
        End Sub

        Private Function IsSameAsPrevious()
            ' A repeated role id starts a new group even when principal, user, URL and event all
            ' match. For example, two "ensure added" entries for role 5 in a row produce two
            ' temp-table rows.
            Return ((Me._principalId = Me._previousPrincipalId) AndAlso (Me._userId = Me._eventCode) AndAlso (Me._currentUrl = Me._previousUrl) AndAlso (Me._currentEvent = Me._previousEvent) AndAlso Not Me._pendingRoles.Contains(Me._currentRoleId))
        End Function

#End Region

    End Class

End Class
