Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR.Common
Imports System.Xml
Imports System.Threading
Imports Pelvera

Imports System.Data.SqlClient
Imports STSLogParser.STSLogParser

Imports Pelvera.Office.Application.Utility
Imports Pelvera.Office.Application.Logging

Imports System.Web

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    Private _reportDateOption As String

    Public Sub GetPermissionChangedAuditDetails2(ByVal objWeb As SPWeb, ByVal objAudit As SPAudit)
        ' Any failing statement is skipped and execution continues, so Err.Number is checked and
        ' logged after each key step instead of the sub stopping.
        On Error Resume Next

        Dim AuditCol As SPAuditEntryCollection = Nothing
        Err.Clear()

        ' In a scheduled task with a day count of zero, the days option is marked as not
        ' selected.
        If _isScheduledTask And _reportDays = 0 Then
            ReportDaysOptionSelected = False
        End If

        'Set the Start time & End time based on the option selected.
        If _reportDateOption = "Today" Then
            ' Today runs from 00:00:00 to 23:59:59 of the current day.
            ReportStartDate = Date.Now.Date
            ReportEndDate = ReportStartDate.AddDays(1).AddSeconds(-1)

        ElseIf _reportDateOption = "Yesterday" Then
            ReportStartDate = Date.Now.Date.AddDays(-1)
            ReportEndDate = ReportStartDate.AddDays(1).AddSeconds(-1)

        ElseIf _reportDateOption = "This Week" Then
            ReportStartDate = Now.Date
            ' The loop steps back at most six days to the culture's first day of the week, so the
            ' start falls on a different weekday under a different culture.
            Dim CurrentStartDayOfWeek As Object = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            Do Until (ReportStartDate.DayOfWeek = CurrentStartDayOfWeek)
                ReportStartDate = ReportStartDate.AddDays(-1)
            Loop
            ' This Week ends at the current moment, not at the end of the week.
            ReportEndDate = Date.Now

        ElseIf _reportDateOption = "Last Week" Then
            ReportStartDate = Now.Date
            ' With weeks starting on Sunday and today a Wednesday, this steps back three days to
            ' Sunday, then seven more. The end is that earlier Sunday plus seven days minus one
            ' second, which is the last Saturday at 23:59:59.
            Dim CurrentStartDayOfWeek As Object = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            Do Until (ReportStartDate.DayOfWeek = CurrentStartDayOfWeek)
                ReportStartDate = ReportStartDate.AddDays(-1)
            Loop
            'Advancing to the start day of the earlier week..
            ReportStartDate = ReportStartDate.AddDays(-7)

            ReportEndDate = ReportStartDate.AddDays(7)

            'Reducing the seconds from the total days.
            ReportEndDate = ReportEndDate.AddSeconds(-1)

        ElseIf _reportDateOption = "Last N Days" Then
            ' The day count is refreshed from the options only outside a scheduled task.
            If Not _isScheduledTask Then
                'If Value in Options dialog for report days is changed, then take new value.
                If IsReportDaysDateRangeChanged Then
                    _reportDays = ReportDays
                End If
            End If
            ' The start keeps the current time of day rather than midnight; with zero days the
            ' range is just the current moment.
            ReportStartDate = Now.AddDays(-(_reportDays))
            ReportEndDate = Now

        ElseIf _reportDateOption = "Custom" Then
            ' If the option matches none of these names, ReportStartDate and ReportEndDate keep
            ' whatever values they had before.
            ReportStartDate = CustomStartDate 'Setting start date to selected custom date
            ReportEndDate = CustomEndDate 'Setting End date to selected custom date
        End If

        ' Both queries below read these copies, so they search the same range.
        Dim StartDate As Date = ReportStartDate
        Dim EndDate As Date = ReportEndDate
        ' A failure while setting dates is logged but the queries still run.
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails() - Set Start Date", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
        End If

        Err.Clear()
        'Create the Query object to restrict the events
        Dim qrAudit As New SPAuditQuery(objWeb.Site)
        ' Without a query object there is nothing to search, so the sub ends here.
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Get Audit Query ", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
            Exit Sub
        End If

        If qrAudit IsNot Nothing Then
            'Add Query for 'Role Bind Inheritance' event 
            qrAudit.AddEventRestriction(SPAuditEventType.SecRoleBindInherit)

            'Add the query for start time and end time.
            qrAudit.SetRangeStart(StartDate)
            qrAudit.SetRangeEnd(EndDate)

            Err.Clear()
            'Get the audit entries for the query.
            AuditCol = objAudit.GetEntries(qrAudit)
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Get Audit Entries 'SecRoleBindInherit' ", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
            ElseIf AuditCol IsNot Nothing Then
                ' _totalCount holds this collection's size only while the writer runs and is
                ' zeroed afterwards.
                _totalCount = AuditCol.Count()
                WritePermissionInheritanceAudit(objWeb, AuditCol)
                AuditCol = Nothing ' assign to nothing
                _totalCount = 0 ' reset the count
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Audit Entries is nothing 'SecRoleBindInherit'", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
            End If
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Audit Query is nothing 'SecRoleBindInherit' ", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
        End If

        '======================== Permission Breaked Inherit ======================================
        Err.Clear()
        ' A new query, so that the first pass's event restriction does not carry over.
        qrAudit = New SPAuditQuery(objWeb.Site)
        If qrAudit IsNot Nothing Then
            'Add Query for 'Role Bind BreakInheritance' event 
            qrAudit.AddEventRestriction(SPAuditEventType.SecRoleBindBreakInherit)

            'Add the query for start time and end time.
            qrAudit.SetRangeStart(StartDate)
            qrAudit.SetRangeEnd(EndDate)

            Err.Clear()

            'Get the audit entries for the query.
            AuditCol = objAudit.GetEntries(qrAudit)

            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Get Audit Entries 'SecRoleBindBreakInherit'", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)

            ElseIf AuditCol IsNot Nothing Then
                _totalCount = AuditCol.Count

                WritePermissionInheritanceAudit(objWeb, AuditCol)

                AuditCol = Nothing ' assign to nothing
                qrAudit = Nothing

            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()- Audit Entries is nothing 'SecRoleBindBreakInherit' ", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
            End If
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPermissionChangedAuditDetails()-Audit Query is nothing 'SecRoleBindBreakInherit'", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
        End If
    End Sub

    ''' <summary>
    '''       Process each audit type to get the audit events and display the results 
    '''       in the list corresponding audit type.
    ''' </summary>
    '''   <remarks></remarks>
    Public Sub RunAuditReport(ByVal objWeb As SPWeb, ByVal objAuditEntries As SPAuditEntryCollection)

        If Not String.IsNullOrEmpty(_marqueeText) Then
            TaskRunnerEvents.OnTaskRunnerMarquee(False)
        End If

        Dim objPermissionCollector As PermissionAuditCollector

        ' _reportName must match one of these strings exactly; any other name writes nothing.
        Select Case _reportName
            Case "Audit Page Visits" : WriteSiteVisitedAuditInfoIntoDB(objWeb, objAuditEntries) 'Audit PageVisitors
            Case "Audit Deleted Sites" ' Audit SiteDeleted
                WriteSiteDeletedSitesAuditInfoIntoDB(objWeb, objAuditEntries)
            Case "Audit Deleted Lists"
                WriteSiteDeletedListsAuditInfoIntoDB(objWeb, objAuditEntries) ' Audit List Deleted
            Case "Audit Search"
                WriteSiteSearchAuditInfoIntoDB(objWeb, objAuditEntries) ' Audit Search    
            ' Both names go to the same writer.
            Case "Audit Group Created", "Audit Group Deleted"
                WriteSiteGroupCreatedAndDeletedAuditInfoIntoDB(objWeb, objAuditEntries) 'Audit Group
            Case "Audit Group Member Changes"
                WriteGroupMemberChanges(objWeb, objAuditEntries) 'Audit Group Details
            Case "Audit Settings Changes"
                WriteSettingsChangedAudit(objWeb, objAuditEntries) 'Audit Settings
            Case "Audit Log Trimming"
                WriteDeletedEntriesAuditInfo(objWeb, objAuditEntries)
            Case "Audit Group Member Added", "Audit Group Member Deleted"
                WriteSiteGroupMemberAddedAndDeletedAuditInfoIntoDB(objWeb, objAuditEntries) 'Audit Group Member
            Case "Audit Permissions Changed"
                WritePermissionChangedAudit(objWeb, objAuditEntries) 'Audit Permission

            Case "Audit Permission Inheritance Changed"
                WritePermissionInheritanceAudit(objWeb, objAuditEntries) 'Audit Permission Inheritance

            Case "Audit Permission Changes"
                ' Data is collected and the report generated only if the temporary table was
                ' created.
                objPermissionCollector = New PermissionAuditCollector(Me, objWeb, objAuditEntries)
                If objPermissionCollector.CreateTempTable() Then
                    objPermissionCollector.CollectData()
                    objPermissionCollector.GenerateReport()
                End If

            Case "Audit Permission Level Changes"
                WritePermissionLevelChanges(objWeb, objAuditEntries) 'Audit Permission Level

        End Select

    End Sub

#Region "Populate Audit Site Settings Changed"
    ''' <summary>
    ''' Populating Audit Settings Changes Details.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteSettingsChangedAudit(ByVal objWeb As SPWeb, ByVal objAuditEntries As SPAuditEntryCollection)

        ' On any error the handler logs it and resumes at the next statement, so one bad entry
        ' does not end the loop.
        On Error GoTo ErrorHandler

        Dim descEntry As SPAuditEntry
        Dim lngCurrentUserID As Integer
        Dim intModifyText As Integer

        Dim tblSiteAuditSettingsChangedDetails As New DataTable
        tblSiteAuditSettingsChangedDetails.Columns.Add("GrouporUserID")
        tblSiteAuditSettingsChangedDetails.Columns.Add("GroporUserName")
        tblSiteAuditSettingsChangedDetails.Columns.Add("Permissions")
        tblSiteAuditSettingsChangedDetails.Columns.Add("OccurredDate")
        tblSiteAuditSettingsChangedDetails.Columns.Add("ScopeID")

        Err.Clear()
        Dim strUserName As String
        Dim usrUsersCol As SPUserCollection = objWeb.SiteUsers

        'Variable to start the time once. - for storing status message in thread status message.
        Dim blnStatusMessage As Boolean = False
        'For logging the status messages into database
        Dim intProcessedRecordCount As Integer = 0

        If objWeb IsNot Nothing Then
            For Each descEntry In objAuditEntries

                If NeedToCancelReportDataCollection2() Then
                    Exit Sub
                End If

                ' This counter is a class field and keeps adding up across calls.
                _processedCount2 = _processedCount2 + 1

                Dim newrow As DataRow

                newrow = _reportTable.NewRow

                newrow.Item("Web URL") = objWeb.Url
                newrow.Item("Web Title") = objWeb.Title
                ' Audit times are stored in UTC; the web's regional time zone turns them into
                ' local time for the report.
                newrow.Item("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(descEntry.Occurred)
                strUserName = CommonFunctions2.GetUserById(usrUsersCol, CStr(descEntry.UserId))
                newrow.Item("Performed By") = strUserName
                newrow.Item("Performed By ID") = descEntry.UserId

                Dim descDoc As New XmlDocument
                ' The wrapping element gives the event data a single root so LoadXml accepts it;
                ' empty event data loads as an empty element. If loading fails, the row is still
                ' written without the settings columns.
                descDoc.LoadXml("<xml>" & descEntry.EventData & "</xml>")

                If descDoc IsNot Nothing Then
                    If descEntry.Event = SPAuditEventType.AuditMaskChange Then ' Audit settings changes

                        ' Clearing audit entries of AuditSettingsChanges under web category
                        SettingIds.Clear()
                        SettingsById.Clear()

                        'To avoid the old and new setting plots for Audit Setting Changes while generating report for Audit Setting Changes and Audit permissions.
                        If SettingsTable IsNot Nothing Then
                            ' The match compares the string form of the local time set above, so
                            ' SettingsTable must store Occurred in that same form. Only the first
                            ' match is used.
                            Dim dtSPNewOldsettings() As DataRow = SettingsTable.Select("Occurred='" & newrow.Item("Occurred") & "'")
                            If dtSPNewOldsettings IsNot Nothing And dtSPNewOldsettings.Length > 0 Then
                                Dim row As DataRow = dtSPNewOldsettings(0)
                                newrow.Item("New Settings") = row("New Settings")
                                newrow.Item("Old Settings") = row("Old Settings")
                            End If
                        End If
                    End If
                End If

                _reportTable.Rows.Add(newrow)
                If newrow IsNot Nothing Then
                    newrow = Nothing
                End If

                ' Each entry is saved at once and then removed from the table, so it never holds
                ' more than one row. Clear removes rows rather than marking them deleted, so the
                ' next Update sends no DELETE.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()

                intProcessedRecordCount += 1

                ' The status message is shown once per call, naming only the first entry's
                ' location.
                If blnStatusMessage = False Then
                    'Displaying Status Messages in thread
                    UpdateProgressStatus2("Retrieving audit details for '" & descEntry.DocLocation & "' in '" & objWeb.Title & "'", 0)
                    blnStatusMessage = True
                End If

            Next

            'Clearing of array which holds the settings
            PendingLocations.Clear()

            lngCurrentUserID = 0
            intModifyText = 0
        End If

        Exit Sub
ErrorHandler:
        ' Error number 20 and a zero error number are not logged; every error still resumes at the
        ' next statement.
        If Err.Number <> 20 Then
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteAuditSettingsChangedInfoIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & objWeb.Url)
            End If
        End If
        Resume Next
    End Sub
#End Region


End Class
