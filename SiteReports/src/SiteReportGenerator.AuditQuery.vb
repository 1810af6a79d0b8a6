' Builds the SharePoint change-log range and the audit queries behind a site report, then runs the
' audit part over one site or over every site collection in a web application. BuildChangeQuery
' turns the selected range text, the change log's first date, a last-run time fetched for the site
' collection and the site's creation date into start and end times. It stores them in
' Common.ReportStartDate and Common.ReportEndDate and returns change tokens and an SPChangeQuery
' through its ByRef parameters. ProcessAuditSites picks the webs from _reportScope and the report
' name and calls LoadAuditEntries on each. LoadAuditEntries recomputes the range into the same
' Common dates, queries audit entries for the report's event types and passes them to
' DispatchAuditReport.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator

    ''' <summary>
    ''' Range names compared against here: "Today", "Yesterday", "This Week", "Last Week", "Custom"
    ''' and "Last N Days"; BuildChangeQuery also treats "Custom Date" as its own case. Any other
    ''' text matches no branch, so the start and end stay at their defaults or keep their previous
    ''' Common values.
    ''' </summary>
    Private _dateRangeText As String
    ''' <summary>
    ''' Used unchanged as the report's start and end when the range text is "Custom", both for
    ''' change tokens and for audit queries.
    ''' </summary>
    Private CustomStartDate As Date
    Private CustomEndDate As Date
    ''' <summary>
    ''' For "Audit Settings Changes", LoadAuditEntries adds three columns to this table, then
    ''' replaces it with the table BuildAuditSettingsTable returns and shares that result as
    ''' UsageTable.
    ''' </summary>
    Private AuditTable As DataTable


#Region "BuildChangeQuery"

    ''' <summary>
    ''' Private method to set ReportStartDate and ReportEndDate based on selected DateRange and DateLimit (Optional).
    ''' </summary>
    ''' <returns>Boolean value indicates whether a change log corrresponds to the given DateRange and DateLimit exists.</returns>
    ''' <remarks></remarks>
    Private Function BuildChangeQuery(ByVal selectedSiteCollectionItem As SPWeb, ByVal validationTable As ReportFilter, ByRef service As SPChangeToken, ByRef serviceEnd As SPChangeToken, ByRef serviceQuery As SPChangeQuery) As Boolean

        Try

            ' firstDateTime is the first date the change log holds; currentTime and endTime become
            ' the start and end of the change tokens.
            Dim firstDateTime As Date
            Dim currentTime As Date
            Dim endTime As Date

            If Common.IsReportDaysDateRangeChanged Then

            End If

            'Get the maximum allowed time limit for change log from Site Collection
            Dim maximumlimitexceedflagforsite As Boolean
            ' The flag and both dates go to GetLastRunTimeOfChangeLogJob and are read afterwards.
            ' The "forsite" value supplies a time of day and is published to Common; the
            ' "fromsite" value supplies the number of days the change log covers.
            Dim maximumallowedtimelimitforsite As Date
            Dim changeLogStartDate As Date
            Dim maximumallowedtimelimitfromsite As DateTime
            Dim changeLogNoOfDays As Integer
            maximumlimitexceedflagforsite = False
            Pelvera.PELMEDOR.Data.GetLastRunTimeOfChangeLogJob(selectedSiteCollectionItem.Url, maximumallowedtimelimitforsite, maximumlimitexceedflagforsite, True, maximumallowedtimelimitfromsite)
            Common.changelogmaximumallowedlimitforsite = maximumallowedtimelimitforsite
            changeLogNoOfDays = 0
            ' Counts whole days only. With now at 10:00 and the fromsite value at 15:00 five
            ' calendar days back, the span is 4 days 19 hours, so changeLogNoOfDays is 4, and
            ' changeLogStartDate is midnight four days ago plus the forsite time of day.
            changeLogNoOfDays = DateAndTime.Now.Subtract(maximumallowedtimelimitfromsite).Days
            changeLogStartDate = DateAndTime.Now.Date().AddDays(-changeLogNoOfDays)
            changeLogStartDate = changeLogStartDate.Add(maximumallowedtimelimitforsite.TimeOfDay)
            firstDateTime = CommonFunctions.GetFirstDateOfChangeLog(selectedSiteCollectionItem)
            ' A Date compared with Nothing means DateTime.MinValue. That path, like an exception,
            ' returns False.
            If firstDateTime = Nothing Then
                Return False
            End If

            ' Every range except "Custom Date" is worked out from the current clock here. "Custom
            ' Date" takes the else branch, which starts from the Common.ReportStartDate and
            ' Common.ReportEndDate already set.
            If _dateRangeText <> "Custom Date" Then

                ' DaysBack is replaced by Common.ReportDays only when hidden items are excluded
                ' and the shared range has been flagged as changed.
                If _includeHidden = False Then
                    If Common.IsReportDaysDateRangeChanged Then
                        Me.DaysBack = Common.ReportDays
                    End If
                End If

                '--------------- Determine the start Date and End date based on date range selection and time limit ------------------------------------------
                If maximumlimitexceedflagforsite Then
                    'If maximum allowed time limit is exceeded then the start date is set to the site's created date.

                    currentTime = selectedSiteCollectionItem.Created
                    endTime = DateAndTime.Now()

                ElseIf _dateRangeText = "Today" Then

                    ' The range runs from midnight to 23:59:59 today. If the change log began
                    ' today, the start moves to the log's first moment.
                    currentTime = DateTime.Now.Date
                    endTime = currentTime.AddDays(1).AddSeconds(-1)
                    If (firstDateTime.Date = currentTime) Then
                        currentTime = firstDateTime
                    End If


                ElseIf _dateRangeText = "Yesterday" Then

                    ' If the change log began after yesterday, only a log line is written and the
                    ' range stays the same. If it began yesterday, the start moves to its first
                    ' entry.
                    currentTime = DateTime.Now.Date.AddDays(-1)
                    endTime = currentTime.AddDays(1).AddSeconds(-1)
                    If firstDateTime.Date > currentTime Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf firstDateTime.Date = currentTime Then
                        currentTime = firstDateTime
                    End If

                ElseIf _dateRangeText = "This Week" Then

                    ' The loop steps back to the culture's first day of the week and stops within
                    ' six steps, since DayOfWeek runs through all seven values. Example: Wednesday
                    ' with Sunday first gives three steps back to Sunday.
                    currentTime = DateAndTime.Now.Date
                    Dim startDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                    While currentTime.DayOfWeek <> startDayOfWeek
                        currentTime = currentTime.AddDays(-1)
                    End While
                    endTime = DateTime.Now
                    ' The log line is written only when the change log starts after today. If it
                    ' starts within this week, up to and including today, its first time becomes
                    ' the start.
                    If firstDateTime.Date > currentTime And firstDateTime.Date > endTime.Date Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf firstDateTime.Date = currentTime Then
                        currentTime = firstDateTime
                    ElseIf (firstDateTime.Date > currentTime) And (firstDateTime.Date <= endTime.Date) Then
                        currentTime = firstDateTime
                    End If


                ElseIf _dateRangeText = "Last Week" Then

                    ' Example: Thursday with Monday first steps back three days to this Monday,
                    ' then seven more to last Monday. The end is the next Monday minus one second,
                    ' so Sunday at 23:59:59.
                    currentTime = DateAndTime.Now.Date
                    Dim startDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                    While currentTime.DayOfWeek <> startDayOfWeek
                        currentTime = currentTime.AddDays(-1)
                    End While
                    currentTime = currentTime.AddDays(-7)
                    endTime = currentTime.AddDays(7)
                    endTime = endTime.AddSeconds(-1)
                    ' Same checks as "This Week", except that a first date equal to the end date
                    ' does not move the start, because the test uses "<" and not "<=".
                    If firstDateTime.Date > currentTime And firstDateTime.Date > endTime.Date Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf firstDateTime.Date = currentTime Then
                        currentTime = firstDateTime
                    ElseIf (firstDateTime.Date > currentTime) And (firstDateTime.Date < endTime.Date) Then
                        currentTime = firstDateTime
                    End If

                ElseIf _dateRangeText = "Custom" Then

                    ' Custom dates are used as given, and the change log's first time may move the
                    ' start as in the week ranges.
                    currentTime = CustomStartDate
                    endTime = CustomEndDate
                    If firstDateTime.Date > currentTime And firstDateTime.Date > endTime.Date Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetStartAndEndTokens()", "Job not started at given date")
                    ElseIf firstDateTime.Date = currentTime Then
                        currentTime = firstDateTime
                    ElseIf (firstDateTime.Date > currentTime) And (firstDateTime.Date < endTime.Date) Then
                        currentTime = firstDateTime
                    End If

                ElseIf _dateRangeText = "Last N Days" Then

                    ' The range is clamped to what the change log covers. With DaysBack 10 and
                    ' changeLogNoOfDays 4, the start is changeLogStartDate. With DaysBack 2, it is
                    ' midnight two days ago plus the forsite time of day.
                    If Me.DaysBack > changeLogNoOfDays Then
                        currentTime = changeLogStartDate
                    Else
                        currentTime = DateAndTime.Now.Date.AddDays(-Me.DaysBack)
                        currentTime = currentTime.Add(maximumallowedtimelimitforsite.TimeOfDay)
                    End If
                    endTime = DateAndTime.Now()
                    ' Compares the log's first calendar day with a start that may carry a time of
                    ' day. When that day is at or after the start, the log's first time becomes
                    ' the start.
                    If firstDateTime.Date = currentTime Or firstDateTime.Date > currentTime Then
                        currentTime = firstDateTime
                    End If

                End If

                ' Applies to every branch above: the start never falls before the site's creation
                ' time.
                If currentTime < selectedSiteCollectionItem.Created Then
                    currentTime = selectedSiteCollectionItem.Created
                End If

                ' Published through Common so that other code reads the same range.
                Common.ReportStartDate = currentTime
                Common.ReportEndDate = endTime
            Else
                ' In this branch the flag makes the start the fromsite last-run value itself, with
                ' no clamp to the creation date.
                If maximumlimitexceedflagforsite Then
                    currentTime = maximumallowedtimelimitfromsite
                Else
                    Dim existingDatevalue As Date
                    Dim currentDatevalue As Date = DateTime.Now.Date
                    Dim currentrangestartdayint As Integer = 0
                    existingDatevalue = DateTime.Now.Date
                    ' currentrangestartdayint is 0 and both dates are today, so the left side is
                    ' midnight of the fromsite date. Example: a fromsite date three days back
                    ' gives today minus 3. When the stored start equals that midnight, the forsite
                    ' time of day is added, unless the start is before changeLogStartDate.
                    If currentDatevalue.AddDays(currentrangestartdayint - existingDatevalue.Subtract(maximumallowedtimelimitfromsite.Date).Days) = Common.ReportStartDate Then
                        If Common.ReportStartDate < changeLogStartDate Then
                            currentTime = changeLogStartDate
                        Else
                            currentTime = Common.ReportStartDate.Add(maximumallowedtimelimitforsite.TimeOfDay)
                        End If

                    ElseIf Common.ReportStartDate < changeLogStartDate Then
                        currentTime = changeLogStartDate
                    Else
                        currentTime = Common.ReportStartDate
                    End If
                    If currentTime < selectedSiteCollectionItem.Created Then
                        currentTime = selectedSiteCollectionItem.Created
                    End If
                End If
                endTime = Common.ReportEndDate
                ' The end keeps only its calendar day and is set to 23:59:59 local time, so the
                ' whole last day is included.
                endTime = New DateTime(endTime.Year, endTime.Month, endTime.Day, 23, 59, 59, DateTimeKind.Local)
                Common.ReportDaysOptionSelected = False
            End If

            ' Both tokens use Web scope and the web's ID and mark the time window on the change
            ' log.
            service = New SPChangeToken(SPChangeCollection.CollectionScope.Web, selectedSiteCollectionItem.ID, currentTime) 'Start Time
            serviceEnd = New SPChangeToken(SPChangeCollection.CollectionScope.Web, selectedSiteCollectionItem.ID, endTime) 'End Time
            ' The arguments turn off all object types and turn on all change types. The next lines
            ' then turn on only fields, content types, files, groups, webs and users.
            serviceQuery = New SPChangeQuery(False, True)
            serviceQuery.Field = True
            serviceQuery.ContentType = True
            serviceQuery.File = True
            serviceQuery.Group = True
            serviceQuery.Web = True
            serviceQuery.User = True
            ' The query reads only changes between the two tokens built above.
            serviceQuery.ChangeTokenStart = service
            serviceQuery.ChangeTokenEnd = serviceEnd
        Catch ex As Exception
            ' An exception is logged and False is returned. The ByRef tokens and query keep
            ' whatever was assigned before the failure, which may be Nothing.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetStartAndEndTokens()", Err.Number & vbTab & Err.Description & vbTab & selectedSiteCollectionItem.Url)
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "ProcessAuditSites"

    ''' <summary>
    ''' Runs the audit report for _targetUrl. Scope 1 covers every site collection in the web
    ''' application that contains the URL. Any other scope covers the single site the URL opens.
    ''' </summary>
    Public Sub ProcessAuditSites()

        ' Any error is logged with the target URL, and Resume Next continues at the statement
        ' after the one that failed. A failing site therefore does not end the loop.
        On Error GoTo errorhandler
        Dim webs As SPWebCollection
        If Me._reportScope = 1 Then
            Dim strErrorMessage As String = ""
            Dim counter As Integer = 0
            ' The web application is resolved from the target URL, and each of its site
            ' collections is read through its root web.
            Dim webAppsnew As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If webAppsnew IsNot Nothing Then
                Dim sites As SPSiteCollection = webAppsnew.Sites
                If sites IsNot Nothing Then
                    For Each site As SPSite In sites
                        ' The Using block disposes the root web after each site's report. The site
                        ' object itself is disposed after the block.
                        Using web As SPWeb = site.RootWeb
                            ' "Audit Settings Changes" runs without checking the audit settings.
                            ' "Audit Log Trimming" needs TrimAuditLog on the site. Every other
                            ' report needs CheckAuditSettings2 to pass and calls
                            ' CheckSitePermissions before loading entries.
                            If Me._reportName = "Audit Settings Changes" Then
                                LoadAuditEntries(web)
                            ElseIf Me._reportName = "Audit Log Trimming" Then
                                If site.TrimAuditLog = True Then
                                    LoadAuditEntries(web)
                                Else
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteAuditDetails() - ", "Audit Log Trimming is not configured for the given URL '" & site.Url & "'")
                                End If
                            Else
                                If CommonFunctions2.CheckAuditSettings2(site.Url, Me._reportName) = True Then
                                    CheckSitePermissions(web)
                                    LoadAuditEntries(web)
                                Else
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteAuditDetails() - ", "Audit Settings is not configured for the given URL '" & site.Url & "'")
                                End If
                            End If
                        End Using
                        strErrorMessage = ""
                        webs = Nothing


                        site.Dispose()

                    Next
                    sites = Nothing

                End If
                webAppsnew = Nothing
            End If
        Else
            Dim web As SPWeb = Nothing
            ' The single-site branch opens the site and web itself and disposes both at the end.
            ' Here CheckSitePermissions runs for every report name, not only for the checked
            ' reports.
            Dim auditSite As SPSite = New SPSite(_targetUrl)
            web = auditSite.OpenWeb()

            CheckSitePermissions(web)

            If Me._reportName = "Audit Settings Changes" Then
                LoadAuditEntries(web)
            ElseIf Me._reportName = "Audit Log Trimming" Then
                ' Same report-name rules as the multi-site loop, except that the permission check
                ' has already run above.
                If web.Site.TrimAuditLog = True Then
                    LoadAuditEntries(web)
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteAuditDetails() - ", "Audit Log Trimming is not configured for the given URL '" & _targetUrl & "'")
                End If
            Else
                If CommonFunctions2.CheckAuditSettings2(_targetUrl, Me._reportName) = True Then
                    LoadAuditEntries(web)
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteAuditDetails() - ", "Audit Settings is not configured for the given URL '" & _targetUrl & "'")
                End If
            End If

            If web IsNot Nothing Then
                web.Dispose()
            End If
            If auditSite IsNot Nothing Then
                auditSite.Dispose()
            End If
        End If
        Exit Sub
errorhandler:
        ' Err.Description is joined straight to the URL in the message, with no separator between
        ' them.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteAuditDetails() - ", Err.Description & _targetUrl)
        Resume Next


    End Sub

#End Region

#Region "LoadAuditEntries"
    ''' <summary>
    ''' This Method is used to Get the Audit Details and add rows to the Data table
    ''' </summary>
    ''' <param name="web">selected web</param>
    ''' <remarks></remarks>
    Public Sub LoadAuditEntries(ByVal web As SPWeb)

        ' Every failing statement is skipped. Err.Number is checked after each stage to log the
        ' failure and skip the later stages. Err.Clear before a stage makes each check see only
        ' that stage's errors.
        On Error Resume Next
        Dim spauditentryobj As SPAuditEntryCollection = Nothing
        Dim spauditeventtypeobj As SPAuditEventType = Nothing
        Dim audit As SPAudit = Nothing
        Dim auditQuery As SPAuditQuery = Nothing
        Dim deleteauditQuery As SPAuditQuery = Nothing
        Dim dataAuditEntryCollection As SPAuditEntryCollection = Nothing
        Dim deleteaudit As SPAudit = Nothing
        Err.Clear()


        ' When hidden items are included and no day count is set, the days option is cleared for
        ' the shared report state.
        If Me._includeHidden And Me.DaysBack = 0 Then
            Common.ReportDaysOptionSelected = False
        End If

        '------------------Set ReportStartDate and ReportEndDate--------------
        If _dateRangeText = "Today" Then
            ' The range is recomputed here, separately from BuildChangeQuery, and it overwrites
            ' the Common dates with no clamp to change-log or creation dates. "Custom Date"
            ' matches no branch and keeps the Common values already set.
            Common.ReportStartDate = DateTime.Now.Date
            Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
        ElseIf _dateRangeText = "Yesterday" Then
            Common.ReportStartDate = DateTime.Now.Date.AddDays(-1)
            Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)
        ElseIf _dateRangeText = "This Week" Then
            ' Starts at the culture's first day of the week and ends now, as in BuildChangeQuery.
            Common.ReportStartDate = DateAndTime.Now.Date
            Dim startDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            While Common.ReportStartDate.DayOfWeek <> startDayOfWeek
                Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
            End While
            Common.ReportEndDate = DateTime.Now
        ElseIf _dateRangeText = "Last Week" Then
            Common.ReportStartDate = DateAndTime.Now.Date
            ' go back to the first day of the current week
            Dim startDayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            While Common.ReportStartDate.DayOfWeek <> startDayOfWeek
                Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
            End While
            Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
            Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
            Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)
        ElseIf _dateRangeText = "Last N Days" Then
            ' DaysBack follows the shared ReportDays only when hidden items are excluded and the
            ' range has been flagged as changed.
            If Me._includeHidden = False Then
                If Common.IsReportDaysDateRangeChanged Then
                    Me.DaysBack = Common.ReportDays
                End If
            End If
            ' Keeps the current time of day. DaysBack 7 at 14:30 gives a start at 14:30 seven days
            ' ago.
            Common.ReportStartDate = DateAndTime.Now.AddDays(-Me.DaysBack)
            Common.ReportEndDate = DateAndTime.Now
        ElseIf _dateRangeText = "Custom" Then
            Common.ReportStartDate = Me.CustomStartDate
            Common.ReportEndDate = Me.CustomEndDate
        End If

        ' The filter is captured once from Common and used for the main query's range below.
        Dim fromDateTimeFilter As DateTime = Common.ReportStartDate
        Dim toDateTimeFilter As DateTime = Common.ReportEndDate
        ' A failure while setting the dates is logged, but the audit query still runs with
        ' whatever values Common holds.
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Set Start Date " & Me.DaysBack, Err.Number & vbTab & Err.Description & vbTab & _targetUrl)
        End If
        '--------------------------------------------------------------------------------------------------------------------------------------------

        If web IsNot Nothing Then
            If CommonFunctions2.IsValidUrl(web.Url, Me._includeHidden, False, Nothing) Then
                Err.Clear()
                ' Both variables read the web's audit object. The second one serves only the
                ' settings-change query.
                audit = web.Audit
                deleteaudit = web.Audit
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                Else
                    If audit IsNot Nothing Then
                        ' Both queries are scoped to the web's site collection, not only to this
                        ' web.
                        auditQuery = New SPAuditQuery(web.Site)
                        deleteauditQuery = New SPAuditQuery(web.Site)
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Get Audit Query ", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        Else
                            If auditQuery IsNot Nothing Then
                                CommonFunctions.GetAuditAvailableData(web)

                                ' The main event type comes from the report name. The three
                                ' reports below each add further event types to the same query.
                                spauditeventtypeobj = CommonFunctions2.AuditEventTypeFromName(Me._reportName)

                                auditQuery.AddEventRestriction(spauditeventtypeobj)
                                If Me._reportName = "Audit Group Member Changes" Then
                                    auditQuery.AddEventRestriction(SPAuditEventType.SecGroupMemberDel)
                                End If
                                If Me._reportName = "Audit Permission Level Changes" Then
                                    auditQuery.AddEventRestriction(SPAuditEventType.SecRoleDefCreate)
                                    auditQuery.AddEventRestriction(SPAuditEventType.SecRoleDefDelete)
                                    auditQuery.AddEventRestriction(SPAuditEventType.SecRoleDefBreakInherit)
                                End If
                                If Me._reportName = "Audit Permission Changes" Then
                                    auditQuery.AddEventRestriction(SPAuditEventType.SecGroupCreate)
                                    auditQuery.AddEventRestriction(SPAuditEventType.SecGroupDelete)
                                    auditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindInherit)
                                    auditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindBreakInherit)
                                End If

                                ' Limits the main query to the report range computed above.
                                auditQuery.SetRangeStart(fromDateTimeFilter)
                                auditQuery.SetRangeEnd(toDateTimeFilter)
                                If Err.Number <> 0 Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Assign audit Query filter value", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                                Else
                                    Err.Clear()
                                    spauditentryobj = audit.GetEntries(auditQuery)
                                    ' The settings report runs a second query limited to
                                    ' AuditMaskChange events. It sets no date range, so it is not
                                    ' limited to the report dates. Its rows go into the table that
                                    ' becomes UsageTable.
                                    If Me._reportName = "Audit Settings Changes" Then
                                        AuditTable.Columns.Add("Occurred")
                                        AuditTable.Columns.Add("Old Settings")
                                        AuditTable.Columns.Add("New Settings")

                                        If deleteaudit IsNot Nothing Then

                                            deleteauditQuery.AddEventRestriction(SPAuditEventType.AuditMaskChange)
                                            dataAuditEntryCollection = deleteaudit.GetEntries(deleteauditQuery)
                                            AuditTable = BuildAuditSettingsTable(web, dataAuditEntryCollection, AuditTable)
                                            UsageTable = AuditTable
                                        End If
                                    End If
                                    ' Because Err was cleared before GetEntries, this check covers
                                    ' both audit queries and the settings table steps.
                                    If Err.Number <> 0 Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Get Audit entries", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                                    Else
                                        If spauditentryobj IsNot Nothing Then
                                            ' EntryCount counts only the entries from the main
                                            ' query, and those entries are what
                                            ' DispatchAuditReport receives.
                                            Me.EntryCount = spauditentryobj.Count
                                            DispatchAuditReport(web, spauditentryobj)
                                        Else
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Audit entries is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                                        End If
                                    End If

                                End If
                            Else
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                            End If
                        End If
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                    End If
                End If
            End If
        End If

    End Sub
#End Region

End Class
