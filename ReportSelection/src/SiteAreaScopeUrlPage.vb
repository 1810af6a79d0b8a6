' Collects and checks the settings for a SharePoint report: a site URL, a scope (one site, a site
' and its sub-sites, or a whole web application), an optional list of users/groups and an optional
' date range. The constructor and OnBeforeDisplay restore earlier choices from the shared report
' settings (CollectDataFor, ReportDays, ReportStartDate, ReportEndDate) and from nodeData.
' ValidatePage starts processUpdater, and its ProcessStart handler runs ValidateSiteScope and
' stores the result in isPageValid. ValidatePage then returns that flag and records the URL in the
' recently used list. SavePageData writes the decoded URL into nodeData.Key and the user selection
' into nodeData.Target, while the scope radio buttons keep nodeData.Level at 1, 2 or 3, which
' later steers URL validation and user loading.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Web
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Public Class SiteAreaScopeUrlPage
    Inherits WizardTypes.ReportPageBase
#Region " Private Members "

    ''' <summary>
    ''' Shared by every instance of the page. ValidateSiteScope clears it on each run, then adds the
    ''' URL of each site collection whose admin check fails for an audit report.
    ''' </summary>
    Shared sitesFailingAdminCheck As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Shared by every instance and cleared together with sitesFailingAdminCheck on each validation
    ''' run.
    ''' </summary>
    Shared usersnotexists As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' True when the constructor filled UsersList from a saved Target. OnBeforeDisplay resets it to
    ''' False the first time it sees it set, and UserOption_CheckedChanged keeps the overlay hidden
    ''' while it is True.
    ''' </summary>
    Dim usersPreloaded As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so that the ProcessStart and ProcessCancel handlers in the background
    ''' region receive this updater's events.
    ''' </summary>
    Private WithEvents processUpdater As New ProcessStatusUpdater(True)
    ''' <summary>
    ''' Holds the result of the last ValidateSiteScope run started through processUpdater.
    ''' ValidatePage returns it, so it must be set by the time StartProcess returns.
    ''' </summary>
    Private isPageValid As Boolean = False
    ''' <summary>
    ''' The unit depends on the range type: days for Last N Days and Custom Date, weeks for Last N
    ''' Weeks, months for Last N Months.
    ''' </summary>
    Dim reportMaxDays As Integer 'Get maximum days for all the reports.
    Dim allowedMaxDays As Integer
    Dim listItem As New ListViewItem
    Private taskStatusSource As New TaskRunnerStatusUpdateEventSource
    ''' <summary>
    ''' The tree node being configured. Label selects the report-specific rules, Level holds the
    ''' scope, Key receives the URL and Target holds the user/group selection.
    ''' </summary>
    Private nodeData As TreeNodeData
    ''' <summary>
    ''' Set to True when the URL is typed or the scope changes, and set to False after a pick from
    ''' the browse dialog. When True, a Level 1 URL must also pass the site collection check.
    ''' </summary>
    Private urlTextChanged As Boolean

#End Region
    Public Sub New(ByVal parent As TreeNodeData)
        nodeData = parent
        ' Event handlers such as UserOption_CheckedChanged overwrite nodeData.Target. The incoming
        ' value is kept here and written back after InitializeComponent, which may raise those
        ' handlers.
        Dim scope As String = parent.Target
        InitializeComponent()
        nodeData.Target = scope
        ' Users are preloaded only for the Effective Permissions report, and only when Target
        ' holds a real list rather than the all-users text or an empty string.
        If nodeData.Label = "Effective Permissions of sites" AndAlso Not (nodeData.Target = "All users/groups in the site collection" Or nodeData.Target = "") Then
            SelectedUsersOption.Checked = True
            GetUsersButton.Enabled = True
            RemoveButton.Enabled = True
            UsersList.Enabled = True

            Dim allUsers As String = scope
            ' Splits on ";", the reverse of the join in SavePageData. For example, a Target of
            ' "a;b" adds two entries.
            For Each user As String In allUsers.Split(";"c)
                UsersList.Items.Add(user)
            Next
            ' Tells OnBeforeDisplay and UserOption_CheckedChanged that the list came from saved
            ' data, not from the Get Users dialog.
            usersPreloaded = True
        End If
        ' Saved date settings are restored only when this page belongs to the report currently
        ' selected (GReportName). Any other report gets the default selection.
        If (String.Equals(GReportName, nodeData.Label)) Then
            If CollectDataFor = "" Then

                ' Selects the fifth item of whatever list the designer supplied. OnBeforeDisplay
                ' later rebuilds the items and sets the selection again.
                DateRangeSelector.SelectedIndex = 4
            ElseIf CollectDataFor = "Last N Days" Then

                DateRangeSelector.Text = "Last N Days"
                ' DaysTextBox holds the count for days, weeks and months alike. The unit comes
                ' from the selector, not the box.
                DaysTextBox.Text = ReportDays.ToString()

            ElseIf CollectDataFor = "Last N Weeks" Then

                DateRangeSelector.Text = "Last N Weeks"
                DaysTextBox.Text = ReportDays.ToString()

            ElseIf CollectDataFor = "Last N Months" Then

                DateRangeSelector.Text = "Last N Months"
                DaysTextBox.Text = ReportDays.ToString()

            ElseIf CollectDataFor = "Custom Date" Then

                DateRangeSelector.Text = "Custom Date"
                ' A saved date equal to MinValue means no custom range was kept, because
                ' ValidateSiteScope clears both dates for N-range modes. The pickers then fall
                ' back to the 30 days ending today.
                If (ReportStartDate = DateTime.MinValue) Or (ReportEndDate = DateTime.MinValue) Then
                    StartDatePicker.Value = Now.Date.AddDays(-30)
                    EndDatePicker.Value = Now.Date
                Else
                    StartDatePicker.Value = ReportStartDate.Date
                    EndDatePicker.Value = ReportEndDate.Date
                End If
            Else
                ' Other saved choices, such as "Today" or "This Week", are put back as text with
                ' no extra fields to restore.
                DateRangeSelector.Text = CollectDataFor
            End If

        Else
            DateRangeSelector.SelectedIndex = 4
        End If

        ' Fills the URL combo with recent URLs for the scope implied by AllSitesOption at this
        ' point.
        LoadRecentUrls()

    End Sub

#Region "Overriden Abstract Functions"
    Public Overrides Sub OnPageShown()
        MyBase.OnPageShown()
    End Sub

    ''' <summary>
    ''' Validation runs through processUpdater, not directly. StartProcess raises ProcessStart,
    ''' whose handler runs ValidateSiteScope and stores the result in isPageValid, which this method
    ''' returns.
    ''' </summary>
    Public Overrides Function ValidatePage() As Boolean
        Try
            processUpdater.CanCancel = True
            processUpdater.StartProcess(FindForm(), "Validating", Nothing)
            If Me.isPageValid Then
                ' The scope label is "WebApp" when all sites in the web application are chosen,
                ' otherwise "Site". LoadRecentUrls filters on the same two labels, so they must
                ' stay in step.
                MruMaintainer.AddToMruList(SiteUrlBox.Text, CStr(IIf(AllSitesOption.Checked = False, "Site", "WebApp")))
            End If
        Catch ex As Exception
            ' On an exception the error is logged and the method still returns the current
            ' isPageValid value.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteAreaScopeURLPage", "DoesPageContainValidData()", Err.Number & vbTab & Err.Description)
        End Try

        Return Me.isPageValid
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns False at the first failure: URL present and
    ''' reachable, user selection, date range, scope-level URL checks, then report-specific checks.
    ''' Error-provider changes and message boxes go through processUpdater.UpdaterUI, with the
    ''' changes posted by BeginInvoke.
    ''' </summary>
    Public Function ValidateSiteScope() As Boolean

        Try
            ' Clears errors left by an earlier run so only this run's messages show.
            processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.Clear()))

            UpdateProgressStatus("Validating the details")
            processUpdater.CanCancel = True
            SiteUrlBox.Text = HttpUtility.UrlDecode(SiteUrlBox.Text)
            ' Whitespace-only input counts as empty, so later code can assume a non-blank URL.
            If Trim(SiteUrlBox.Text) = "" Then
                processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(BrowseSiteButton, "Please select or enter a valid URL.")))
                Return False
            End If

            If Not UriTextFormatter.ValidationRules.CheckSiteAvailability(Trim(HttpUtility.UrlDecode(SiteUrlBox.Text)), False, False, Nothing) Then
                processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(BrowseSiteButton, "Please select or enter a valid URL.")))
                Return False
            End If

            If String.Equals(nodeData.Label, "Effective Permissions of sites") Then
                ' Choosing "selected users" requires at least one entry in UsersList.
                If (SelectedUsersOption.Checked And UsersList.Items.Count = 0) Then
                    MessageBox.Show(processUpdater.UpdaterUI, "Please load and select users/groups.", Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                ElseIf ((AllUsersOption.Checked)) AndAlso nodeData.Target = "" Then
                    nodeData.Target = "All users/groups in the site collection"
                End If

            End If

            ' Stored before any date check, so the chosen range type persists even when a later
            ' check fails.
            CollectDataFor = DateRangeSelector.Text

            ' Cancel checks come between the longer steps. Return Nothing in a Boolean function
            ' gives False, so a cancelled run counts as invalid.
            If processUpdater.IsCancelRequested Then
                processUpdater.CancelProcess()
                Return Nothing
            End If

            Dim reportName As String = ReportNameLabel.Text
            ' Reports that show a date range. The same names appear in OnBeforeDisplay, and both
            ' lists must stay the same so that what is shown matches what is validated.
            Dim dateRangeReports() As String = {"Checked Out Documents (Library only)", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", "Page Hits - Monthly Usage", "Page Hits", "Site Hits Summary", "Site Usage Summary", "Site Visitors", "List Hits", "List Visits", "List Workflow Settings", "List Workflow Status", "Page Visits", "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"}
            Dim NewNumdays As Integer
            Dim hasDateRange As Boolean = False
            For Each listedReport As String In dateRangeReports
                If listedReport = reportName Then
                    hasDateRange = True
                End If
            Next

            ' These four usage reports have a date range only when the report is based on IIS
            ' logs.
            If (reportName = "Site Usage Summary" Or reportName = "Page Hits" Or reportName = "Site Visitors" Or reportName = "Site Hits Summary") And IISLogBasedUsageReport = False Then
                hasDateRange = False
            End If

            ' Audit reports are always date-checked, even though their names are not in the list.
            If (reportName.Contains("Audit") Or hasDateRange) Then
                ' A non-numeric count in an N-range mode is rejected and the box cleared. For
                ' example, "abc" fails TryParse, and so does an empty box.
                If (Not Integer.TryParse(DaysTextBox.Text, NewNumdays) And (DateRangeSelector.Text = "Last N Days" Or DateRangeSelector.Text = "Last N Weeks" Or DateRangeSelector.Text = "Last N Months")) Then
                    processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(DaysLabel, "Enter a valid number in 'days' field")))
                    DaysTextBox.Text = ""
                    Return False
                ElseIf (DateRangeSelector.Text = "Last N Days" Or DateRangeSelector.Text = "Last N Weeks" Or DateRangeSelector.Text = "Last N Months") Then
                    If (DaysTextBox.Text <> "") Then
                        ' TryParse has already succeeded on this branch, so Convert.ToInt32 can
                        ' read the same text.
                        If Convert.ToInt32(DaysTextBox.Text) = 0 Then
                            processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(DaysLabel, "Please enter a value greater than 0 ")))
                            DaysTextBox.Text = ""
                            Return False
                        End If

                    Else
                        processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(DaysLabel, "Enter a valid number in 'days' field")))
                        Return False
                    End If


                    ' A negative count is rejected and the box reset to 30, with focus moved there
                    ' for correction.
                    If Convert.ToInt32(DaysTextBox.Text) < 0 Then
                        processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(DaysLabel, "Please enter a value greater than 0 ")))
                        DaysTextBox.Text = "30"
                        DaysTextBox.Focus()
                        Return False
                    End If

                End If

                If SiteUrlBox.Text <> "" Then

                    ' The limit is fetched in the unit of the selected mode: weeks or months for
                    ' those modes, and days for everything else, including Custom Date.
                    If Not (DateRangeSelector.Text = "Last N Weeks" Or DateRangeSelector.Text = "Last N Months") Then
                        reportMaxDays = CommonFunctions.GetReportMaximumDays(ReportNameLabel.Text, SiteUrlBox.Text)
                    ElseIf (DateRangeSelector.Text = "Last N Weeks") Then
                        reportMaxDays = CommonFunctions.GetReportMaximumWeeks(ReportNameLabel.Text, SiteUrlBox.Text)
                    ElseIf (DateRangeSelector.Text = "Last N Months") Then
                        reportMaxDays = CommonFunctions.GetReportMaximumMonths(ReportNameLabel.Text, SiteUrlBox.Text)
                    End If

                Else
                    processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(BrowseSiteButton, "Please select or enter a valid URL.")))
                End If

                allowedMaxDays = reportMaxDays
                If (DateRangeSelector.Text = "Last N Days" Or DateRangeSelector.Text = "Last N Weeks" Or DateRangeSelector.Text = "Last N Months") Then
                    ' Both names hold the same limit at this point. For example, with a limit of
                    ' 90 and an entry of 120, most reports show an error and the box is reset to
                    ' 90.
                    If Val(DaysTextBox.Text) > (reportMaxDays) And Val(DaysTextBox.Text) > allowedMaxDays Then
                        ' Of the names excluded here, only "List Transaction" is missing from the
                        ' next branch. So only that report reaches the Else and keeps a count
                        ' above the limit.
                        If (GReportName <> "List Activity") And (GReportName <> "List Transaction") And (GReportName <> "Newly Added Items") And (GReportName <> "Last Modified Items") And (GReportName <> "Last Deleted Items") And (GReportName <> "Site Activity") Then
                            processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(DaysLabel, "Please enter a value less than or equal to " & CStr(allowedMaxDays) & ".")))
                            DaysTextBox.Text = allowedMaxDays.ToString()
                            Return False
                        ElseIf (GReportName = "Newly Added Items") Or (GReportName = "Last Modified Items") Or (GReportName = "Last Deleted Items") Or (GReportName = "List Activity") Or (GReportName = "Site Activity") Then
                            processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(DaysLabel, "Please enter a value less than or equal to " & CStr(allowedMaxDays) & ".")))
                            DaysTextBox.Text = allowedMaxDays.ToString()
                            Return False
                        Else
                            ' Convert.ToInt16 throws for counts above 32767. The outer Catch then
                            ' logs the error and the method returns False.
                            ReportDays = Convert.ToInt16(DaysTextBox.Text)
                        End If
                    Else
                        ReportDays = Convert.ToInt16(DaysTextBox.Text)
                    End If
                    CollectDataFor = DateRangeSelector.Text
                ElseIf DateRangeSelector.Text = "Custom Date" Then
                    ' Only the date parts are compared, so the time held by a picker has no effect
                    ' on these checks.
                    Dim ReportStartDateonly As Date = StartDatePicker.Value.Date
                    Dim ReportEndDateonly As Date = EndDatePicker.Value.Date
                    ' Dates are checked in order: start too old, start in the future, end too old,
                    ' end in the future, end before start. With a limit of 60, a start date more
                    ' than 60 days before today is rejected, and a start exactly 60 days back
                    ' passes.
                    If ReportStartDateonly < DateAdd(DateInterval.Day, -reportMaxDays, Date.Today) Then
                        If (GReportName = "Newly Added Items") Or (GReportName = "Last Modified Items") Or (GReportName = "Last Deleted Items") Or (GReportName = "List Activity") Or (GReportName = "Site Activity") Then
                            processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(EndDatePicker, "Start date should be greater than " & CStr(DateAdd(DateInterval.Day, -reportMaxDays, Date.Today)))))
                            Return False
                        Else
                            processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(EndDatePicker, "Start date should be greater than " & CStr(DateAdd(DateInterval.Day, -reportMaxDays, Date.Today)))))
                            Return False
                        End If

                    ElseIf ReportStartDateonly > Date.Today Then
                        processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(EndDatePicker, "Start date should not exceed today's date.")))
                        Return False
                    ElseIf ReportEndDateonly < DateAdd(DateInterval.Day, -reportMaxDays, Date.Today) Then 'This has to be done to check for the custom Report Range 
                        processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(EndDatePicker, "End Date should be greater than " & CStr(DateAdd(DateInterval.Day, -reportMaxDays, Date.Today)))))
                        Return False
                    ElseIf (ReportEndDateonly > Date.Today) Then
                        processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(EndDatePicker, "End date should not exceed today's date.")))
                        Return False
                    ElseIf (ReportEndDateonly < ReportStartDateonly) Then
                        processUpdater.UpdaterUI.BeginInvoke(New UiAction(Sub() ValidationErrors.SetError(EndDatePicker, "End date should be greater than or equal to start date.")))
                        Return False
                    Else
                        CollectDataFor = "Custom Date"
                    End If


                Else
                    CollectDataFor = DateRangeSelector.Text
                End If

                If DateRangeSelector.Text = "Custom Date" Then
                    ' The end is widened to the last second of its day. An end picked at midnight
                    ' becomes 23:59:59 of that day, so items from the whole final day are
                    ' included.
                    ReportStartDate = StartDatePicker.Value
                    ReportEndDate = EndDatePicker.Value
                    ReportEndDate = ReportEndDate.AddDays(1).AddSeconds(-1)
                End If

                ' Resulting flags: Custom Date sets generic to True and days to False. N-range
                ' modes set both to True. Fixed ranges such as "Today" set both to False.
                If DateRangeSelector.Text = "Custom Date" Then
                    ReportGenericdaterangeOptionSelected = True
                Else
                    ReportGenericdaterangeOptionSelected = False
                End If


                If (DateRangeSelector.Text = "Last N Days" Or DateRangeSelector.Text = "Last N Weeks" Or DateRangeSelector.Text = "Last N Months") Then
                    ReportDaysOptionSelected = True
                    ReportGenericdaterangeOptionSelected = True
                Else
                    ReportDaysOptionSelected = False
                End If

                IsReportDaysDateRangeChanged = True

                ' N-range modes clear the stored dates, and Nothing becomes Date.MinValue, which
                ' the constructor reads as no saved range. Other modes reset ReportDays to 30.
                If ReportDaysOptionSelected Then
                    ReportStartDate = Nothing
                    ReportEndDate = Nothing
                Else
                    ReportDays = 30
                End If

            Else
                ' Reports with no date range skip the date checks and have their date panel
                ' hidden.
                DateRangePanel.Visible = False
            End If

            If processUpdater.IsCancelRequested Then
                processUpdater.CancelProcess()
                Return Nothing
            End If

            Dim valid As Boolean
            ' Edited URL: Level 1 must be a site collection and then reachable; Levels 2 and 3
            ' only need to be reachable; any other level leaves valid False. Browsed URL: only
            ' Level 1 is checked again, and other levels pass.
            If Me.urlTextChanged Then
                Select Case nodeData.Level
                    Case 1 ' Site Collection And Sub Sites is selected -- List Provider is List
                        If UriTextFormatter.ValidationRules.IsValidSiteCollection(Trim(SiteUrlBox.Text), False) Then

                            valid = True
                        Else
                            valid = False
                        End If

                    Case 2, 3 ' True whether  This site and it's sub-sites, or just this Site is selected -- List Provider is List
                        valid = True

                End Select

                If valid Then
                    If UriTextFormatter.ValidationRules.CheckSiteAvailability(Trim(SiteUrlBox.Text), False, True, Nothing) Then
                        valid = True
                    Else
                        valid = False
                    End If
                End If


            Else

                If nodeData.Level = 1 Then
                    If UriTextFormatter.ValidationRules.CheckSiteAvailability(Trim(SiteUrlBox.Text), False, True, Nothing) Then
                        valid = True
                    Else
                        valid = False
                    End If

                Else
                    valid = True

                End If
            End If

            If processUpdater.IsCancelRequested Then
                processUpdater.CancelProcess()
                Return Nothing
            End If


            ' The shared failure lists are emptied before the report-specific checks refill them.
            sitesFailingAdminCheck.Clear()
            usersnotexists.Clear()
            If valid Then
                ' Reports not named below keep the result of the scope checks unchanged.
                Select Case nodeData.Label
                    Case "Effective Permissions of sites"
                        If UriTextFormatter.ValidationRules.SitePermissions(Trim(SiteUrlBox.Text)) Then
                            valid = True
                        Else

                            valid = False
                        End If

                    Case "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes"

                        If UriTextFormatter.ValidationRules.IsValidURL(Trim(SiteUrlBox.Text)) Then
                            If AllSitesOption.Checked = True Then
                                Dim listname As String = ""

                                Dim webappsite As SPWebApplication = Nothing
                                ' New Uri throws on a malformed URL. The outer Catch then logs it
                                ' and the method returns False.
                                webappsite = SPWebApplication.Lookup(New Uri(SiteUrlBox.Text))
                                If Not webappsite Is Nothing Then
                                    Dim sitescollection As SPSiteCollection = webappsite.Sites
                                    If Not sitescollection Is Nothing Then
                                        For Each tempSites As SPSite In sitescollection
                                            ' Site collections that fail the admin check are
                                            ' collected in sitesFailingAdminCheck, but
                                            ' validation still passes.
                                            If UriTextFormatter.ValidationRules.CheckForSiteCollectionAdmin(tempSites.Url, nodeData.Label) Then
                                                valid = True
                                            Else
                                                sitesFailingAdminCheck.Add(tempSites.Url)
                                                valid = True

                                            End If
                                            ' Each SPSite from the enumeration is disposed by this
                                            ' loop, following the usual SharePoint rule that
                                            ' callers dispose SPSite objects they obtain.
                                            tempSites.Dispose()
                                        Next
                                    End If
                                End If
                            Else
                                ' With a single site scope, only the entered URL is checked for
                                ' admin rights.
                                If UriTextFormatter.ValidationRules.CheckForSiteCollectionAdmin(SiteUrlBox.Text, nodeData.Label) Then
                                    valid = True
                                Else
                                    sitesFailingAdminCheck.Add(SiteUrlBox.Text)
                                    valid = True
                                End If
                            End If
                        Else
                            valid = False
                        End If

                    Case "Site Templates", "Audit Settings Changes"
                        If UriTextFormatter.ValidationRules.IsValidURL(Trim(SiteUrlBox.Text)) Then
                            valid = True
                        Else
                            valid = False
                        End If
                    Case "Audit Log Trimming"

                        If UriTextFormatter.ValidationRules.IsValidURL(Trim(SiteUrlBox.Text)) Then
                            If AllSitesOption.Checked = True Then
                                Dim listname As String = ""
                                Dim webSPWA As SPWebApplication = Nothing

                                webSPWA = SPWebApplication.Lookup(New Uri(SiteUrlBox.Text))
                                If Not webSPWA Is Nothing Then
                                    Dim sitescollection As SPSiteCollection = webSPWA.Sites
                                    If Not sitescollection Is Nothing Then
                                        For Each tempSites As SPSite In sitescollection

                                        Next
                                    End If
                                End If
                            Else
                                Dim webWS As SPWeb = Nothing
                                ' Opening the site and its root web checks that they can be
                                ' reached. Any exception goes to the Catch, and the method returns
                                ' False.
                                Using siteWS As New SPSite(SiteUrlBox.Text)
                                    webWS = siteWS.OpenWeb()
                                    webWS.Dispose()
                                End Using

                            End If
                        Else
                            valid = False
                        End If
                End Select
            End If

            Return valid
        Catch ex As Exception
            ' After logging, control falls off the end of the function, which returns the Boolean
            ' default of False.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteAreaScopeURLPage", "ValidateDoesPageContainValidData()", Err.Number & vbTab & Err.Description)
        End Try

    End Function


    ''' <summary>
    ''' Key always receives the decoded URL. Target changes only while the user panel is visible.
    ''' </summary>
    Public Overrides Sub SavePageData()
        MyBase.SavePageData()
        nodeData.Key = HttpUtility.UrlDecode(SiteUrlBox.Text)
        Dim userlogins As String = ""

        If UserPanel.Visible = True Then
            If AllUsersOption.Checked = True AndAlso nodeData.Target = "" Then
                nodeData.Target = "All users/groups in the site collection"
            End If
            If SelectedUsersOption.Checked = True AndAlso UsersList.Items.Count <> 0 Then
                For Each user As String In UsersList.Items
                    ' Joins the entries with ";". For example, "a" and "b" give ";a" and then
                    ' ";a;b", and the leading separator is trimmed to "a;b", the form the
                    ' constructor splits.
                    userlogins = String.Format("{0};{1}", userlogins, user)

                Next
                If userlogins <> "" Then
                    userlogins = userlogins.TrimStart(";"c)
                End If
                nodeData.Target = userlogins
            End If
        End If

    End Sub

#End Region

#Region "Eventhandlers"



    ''' <summary>
    ''' Maps the chosen option to nodeData.Level: 1 for all sites in the web application, 2 for a
    ''' site and its sub-sites, 3 for one site. It also updates the example URL shown to the user.
    ''' </summary>
    Private Sub ScopeOption_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectedSiteOnlyOption.CheckedChanged, ConnectedAndSubSitesOption.CheckedChanged, AllSitesOption.CheckedChanged
        If AllSitesOption.Checked = True Then
            nodeData.Level = 1
            ExampleLabel.Text = "e.g. http://Server Name"
        ElseIf ConnectedAndSubSitesOption.Checked = True Then
            nodeData.Level = 2
            ExampleLabel.Text = "e.g. http://Server Name/Site Name"
        ElseIf ConnectedSiteOnlyOption.Checked = True Then
            nodeData.Level = 3
            ExampleLabel.Text = "e.g. http://Server Name/Site Name"
        End If

        ValidationErrors.Clear()
        ' Marks the URL for the stricter Level 1 check in ValidateSiteScope. Setting
        ' ScheduleEnabled to True makes OnBeforeDisplay skip its report defaults, so the user's
        ' scope choice is kept.
        urlTextChanged = True
        DatabaseManager.ScheduleEnabled = True
        ' The scope label may have changed, so the recent URL list is reloaded for the new scope.
        LoadRecentUrls()

    End Sub
    Private Sub BrowseSiteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseSiteButton.Click
        ValidationErrors.Clear()
        On Error GoTo L0
        ' The dialog comes from BrowserDialogSessionManager for this node, and CallingPage gives
        ' it a link back to this page.
        Dim Siteform As ConnectForm = BrowserDialogSessionManager.GetInstance(nodeData)
        Siteform.CallingPage = Me
        Siteform.ShowDialog()
        If Siteform.DialogResult = DialogResult.OK Then
            SiteUrlBox.Items.Add(Siteform.SelectedTarget)
            If SiteUrlBox.Items.Count > 0 Then
                ' Clearing the text and then setting SelectedText places the chosen URL in the
                ' editable part of the combo.
                SiteUrlBox.Text = ""
                SiteUrlBox.SelectedText = Siteform.SelectedTarget
                ' Must come after the text is set, because setting it raises
                ' SiteUrlBox_TextChanged, which sets the flag back to True.
                urlTextChanged = False
            End If
        End If
        ' Exit Sub keeps the normal path from running into the error handler.
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteAreaScopeURLPage", "cmdBrowseSite_Click()", Err.Number & vbTab & Err.Description)

    End Sub
    ''' <summary>
    ''' Runs each time before the page is shown. It rebuilds the date choices, restores saved
    ''' values, applies report-specific scope defaults and lays out the panels.
    ''' </summary>
    Private Sub OnBeforeDisplay(ByVal sender As WizardTypes.ReportPageBase) Handles Me.BeforeDisplay
        ValidationErrors.Clear()

        ' Default custom range of the last 30 days. It is replaced below when a saved custom range
        ' exists.
        StartDatePicker.Value = DateAdd(DateInterval.Day, -30, Date.Today)
        EndDatePicker.Value = Date.Today

        ' The three monthly usage reports get week and month choices. Index 3 in this list is
        ' "Last N Days", which also matches the default text below.
        If GSelectedReportNode.Text = "Page Hits - Monthly Usage" Or GSelectedReportNode.Text = "Site Visitors - Monthly Usage" Or GSelectedReportNode.Text = "Site Hits Summary - Monthly Usage" Then
            DateRangeSelector.Items.Clear()
            DateRangeSelector.Items.Add("This Week")
            DateRangeSelector.Items.Add("Last Week")
            DateRangeSelector.Items.Add("Last N Weeks")
            DateRangeSelector.Items.Add("Last N Days")
            DateRangeSelector.Items.Add("This Month")
            DateRangeSelector.Items.Add("Last Month")
            DateRangeSelector.Items.Add("Last N Months")
            DateRangeSelector.Items.Add("Custom Date")
            DateRangeSelector.SelectedIndex = 3
        Else
            DateRangeSelector.Items.Clear()
            DateRangeSelector.Items.Add("Today")
            DateRangeSelector.Items.Add("Yesterday")
            DateRangeSelector.Items.Add("This Week")
            DateRangeSelector.Items.Add("Last Week")
            DateRangeSelector.Items.Add("Last N Days")
            DateRangeSelector.Items.Add("Custom Date")
        End If
        ' Same restore logic as the constructor, but the default is "Last N Days" instead of an
        ' index.
        If (String.Equals(GReportName, nodeData.Label)) Then
            If CollectDataFor = "" Then

                DateRangeSelector.Text = "Last N Days"
            ElseIf CollectDataFor = "Last N Days" Then

                DateRangeSelector.Text = "Last N Days"
                DaysTextBox.Text = ReportDays.ToString()

            ElseIf CollectDataFor = "Last N Months" Then

                DateRangeSelector.Text = "Last N Months"
                DaysTextBox.Text = ReportDays.ToString()

            ElseIf CollectDataFor = "Last N Weeks" Then

                DateRangeSelector.Text = "Last N Weeks"
                DaysTextBox.Text = ReportDays.ToString()

            ElseIf CollectDataFor = "Custom Date" Then

                DateRangeSelector.Text = "Custom Date"
                If (ReportStartDate = DateTime.MinValue) Or (ReportEndDate = DateTime.MinValue) Then

                    StartDatePicker.Value = Now.Date.AddDays(-30)
                    EndDatePicker.Value = Now.Date

                Else
                    StartDatePicker.Value = ReportStartDate.Date
                    EndDatePicker.Value = ReportEndDate.Date
                End If
            Else
                DateRangeSelector.Text = CollectDataFor
            End If


        Else
            DateRangeSelector.Text = "Last N Days"
        End If

        ReportNameLabel.Text = nodeData.Label
        Dim reportName As String = ReportNameLabel.Text
        Dim dateRangeReports() As String = {"Checked Out Documents (Library only)", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", "Page Hits - Monthly Usage", "Page Hits", "Site Usage Summary", "Site Hits Summary", "Site Visitors", "List Hits", "List Visits", "List Workflow Settings", "List Workflow Status", "Page Visits", "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"}
        Dim hasDateRange As Boolean = False
        For Each listedReport As String In dateRangeReports
            If listedReport = reportName Then
                hasDateRange = True
            End If
        Next

        If (reportName = "Site Hits Summary" Or reportName = "Site Usage Summary" Or reportName = "Page Hits" Or reportName = "Site Visitors") And IISLogBasedUsageReport = False Then
            hasDateRange = False
        End If

        ' Audit reports always show the date range, matching the rule used in ValidateSiteScope.
        If ((reportName.Contains("Audit"))) Then
            hasDateRange = True
        End If
        ' Report defaults apply only while ScheduleEnabled is False. Setting Checked here raises
        ' ScopeOption_CheckedChanged, which also sets Level and ScheduleEnabled, and the explicit
        ' Level assignments that follow settle the final value.
        If Not (DatabaseManager.ScheduleEnabled) Then

            Select Case nodeData.Label
                Case "List Templates"
                    AllSitesOption.Checked = True
                    ConnectedAndSubSitesOption.Enabled = False
                    ConnectedSiteOnlyOption.Enabled = False
                    AllSitesOption.Enabled = True
                    nodeData.Level = 1
                    UserPanel.Visible = False
                Case "Site Templates"
                    AllSitesOption.Checked = True
                    AllSitesOption.Enabled = True
                    ConnectedAndSubSitesOption.Enabled = False
                    ConnectedSiteOnlyOption.Enabled = True
                    nodeData.Level = 1
                    UserPanel.Visible = False
                ' Audit reports and Site Collection Inventory default to all sites, with the
                ' sub-sites option disabled.
                Case "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes", "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed", "Site Collection Inventory"
                    AllSitesOption.Checked = True
                    AllSitesOption.Enabled = True
                    ConnectedAndSubSitesOption.Enabled = False
                    ConnectedSiteOnlyOption.Enabled = True
                    nodeData.Level = 1
                    UserPanel.Visible = False
                Case "Effective Permissions of sites"
                    AllSitesOption.Enabled = True
                    ConnectedAndSubSitesOption.Enabled = True
                    ConnectedSiteOnlyOption.Enabled = True
                    ConnectedSiteOnlyOption.Checked = True
                    nodeData.Level = 3
                    UserPanel.Visible = True
                    ' Get Users stays disabled until "selected users" is chosen, unless users were
                    ' preloaded. In that case the preload flag is used up here.
                    If usersPreloaded = False Then
                        GetUsersButton.Enabled = False
                    Else
                        UsersOverlayPicture.Visible = False
                        usersPreloaded = False
                    End If
                    ' Target is cleared here and rebuilt from UsersList or the all-users option by
                    ' SavePageData.
                    nodeData.Target = ""
                Case Else
                    AllSitesOption.Checked = False
                    AllSitesOption.Enabled = True
                    ConnectedAndSubSitesOption.Enabled = True
                    ConnectedSiteOnlyOption.Enabled = True
                    ConnectedSiteOnlyOption.Checked = True
                    nodeData.Level = 3
                    UserPanel.Visible = False
            End Select


            ' For the SITE category, the URL is prefilled unless it is "All", and the saved scope
            ' is applied if that option is enabled. For example, "Connected site and its
            ' sub-sites" on List Templates finds that option disabled and blanks the URL.
            If UCase(GReportCategory) = "SITE" Then
                If GReportURL <> "All" Then
                    SiteUrlBox.Text = GReportURL
                End If
                If GReportScope <> "" Then

                    Select Case UCase(GReportScope)
                        Case "CONNECTED SITE ONLY"
                            If ConnectedSiteOnlyOption.Enabled = True Then
                                ConnectedSiteOnlyOption.Checked = True
                            Else
                                SiteUrlBox.Text = ""
                            End If
                        Case "CONNECTED SITE AND ITS SUB-SITES"
                            If ConnectedAndSubSitesOption.Enabled = True Then
                                ConnectedAndSubSitesOption.Checked = True
                            Else
                                SiteUrlBox.Text = ""
                            End If
                        Case "ALL SITES IN WEB APPLICATION"
                            If AllSitesOption.Enabled = True Then
                                AllSitesOption.Checked = True
                            Else
                                SiteUrlBox.Text = ""
                            End If
                    End Select
                End If
            End If
        End If
        ' The options panel sits at y 40 when the date panel is hidden and at y 79 when it is
        ' shown.
        If hasDateRange = False Then

            DateRangePanel.Visible = False
            OverallPanel.Location = New System.Drawing.Point(3, 40)
        Else

            DateRangePanel.Visible = True
            OverallPanel.Location = New System.Drawing.Point(3, 79)
        End If


        Try

            ' The ODBC panel appears only for IIS-log-based reports when the logging check returns
            ' False. Any exception hides it.
            If CommonFunctions.isIISLogBasedReport(nodeData.Label) Then

                If CommonFunctions.checkODBCAndCustomLoggingEnabledOrNot() = False Then

                    OdbcPanel.Visible = True
                Else

                    OdbcPanel.Visible = False
                End If
            Else
                OdbcPanel.Visible = False
            End If
        Catch exception_var As Exception

            OdbcPanel.Visible = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteScopeURLPage", "New()", exception_var.Message)
        End Try
    End Sub
    Private Sub SiteUrlBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SiteUrlBox.TextChanged
        ' Programmatic changes also raise this event, including the GReportURL prefill and the
        ' browse dialog. The browse handler resets the flag afterwards.
        urlTextChanged = True
        DatabaseManager.ScheduleEnabled = True
    End Sub

    Private Sub GetUsersButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetUsersButton.Click
        On Error GoTo L0
        Dim userdatatable As New DataTable()


        ' An empty URL shows a message, and a URL failing IsValidURL does nothing, so the dialog
        ' opens only for a usable URL.
        If SiteUrlBox.Text <> "" Then
            If CommonFunctions.IsValidURL(SiteUrlBox.Text, False, True) Then
                Dim colName As DataColumn
                Dim primaryCols(1) As DataColumn
                colName = New DataColumn
                colName.ColumnName = "Display Name"
                ' Builds seven string columns, giving UserCollectionForm an empty table of that
                ' shape.
                colName.DataType = Type.GetType("System.String")
                userdatatable.Columns.Add(colName)

                colName = New DataColumn
                colName.ColumnName = "Login Name"
                colName.DataType = Type.GetType("System.String")
                userdatatable.Columns.Add(colName)
                primaryCols(0) = colName

                colName = New DataColumn
                colName.ColumnName = "Account Type"
                colName.DataType = Type.GetType("System.String")
                userdatatable.Columns.Add(colName)
                colName = New DataColumn
                colName.ColumnName = "First Name"
                colName.DataType = Type.GetType("System.String")
                userdatatable.Columns.Add(colName)
                colName = New DataColumn
                colName.ColumnName = "Last Name"
                colName.DataType = Type.GetType("System.String")
                userdatatable.Columns.Add(colName)
                colName = New DataColumn
                colName.ColumnName = "Department"
                colName.DataType = Type.GetType("System.String")
                userdatatable.Columns.Add(colName)
                colName = New DataColumn
                colName.ColumnName = "Office"
                colName.DataType = Type.GetType("System.String")
                userdatatable.Columns.Add(colName)
                userdatatable.PrimaryKey = primaryCols

                ' The dialog receives the URL, the scope level and the table, and its first grid
                ' column is hidden.
                Dim userForm As New UserCollectionForm(SiteUrlBox.Text, nodeData.Level, userdatatable)
                userForm.UsersDataGridView.Columns(0).Visible = False

                If (userForm.ShowDialog() = DialogResult.OK) Then
                    ' SelectedLogins is split on ";", skipping empty entries and logins already
                    ' listed. For example, "a;;b" with "a" present adds only "b".
                    Dim items() As String = Split(userForm.SelectedLogins, ";")
                    For i As Integer = 0 To UBound(items)
                        If UsersList.Items.Contains(items(i)) = False AndAlso items(i) <> "" Then
                            UsersList.Items.Add(items(i))
                        End If
                    Next

                End If
                userForm.Dispose()

                UsersList.Visible = True
                UsersList.Enabled = True
                ' Remove is enabled only while the list has entries.
                If UsersList.Items.Count <> 0 Then
                    RemoveButton.Enabled = True
                Else
                    RemoveButton.Enabled = False
                End If
            End If
        Else
            MessageBox.Show("Please select or enter a valid URL.", "SharePoint Farm Reporter", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        userdatatable = Nothing
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("GetUsersButton", "GetUsersButton_Click()", Err.Description)
        ' Resume Next continues at the statement after the failing one, so the rest of the handler
        ' still runs after logging.
        Resume Next

    End Sub

    ''' <summary>
    ''' Enables Get Users and hides the overlay. When the list already has entries, it sets Target
    ''' from them and enables Remove.
    ''' </summary>
    Private Sub SelectedUsersOption_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectedUsersOption.CheckedChanged
        RemoveButton.Enabled = False
        GetUsersButton.Enabled = True
        UsersOverlayPicture.Visible = False
        Dim allUsers As String = ""
        Dim _user As Object
        If UsersList.Items.Count > 0 Then

            For Each _user In Me.UsersList.Items
                allUsers &= _user.ToString()

            Next
            nodeData.Target = allUsers
            RemoveButton.Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' Also handles selection changes in the URL combo. Target is always reset to the all-users
    ''' text, so a user list must be written again later, as SavePageData does.
    ''' </summary>
    Private Sub UserOption_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AllUsersOption.CheckedChanged, SiteUrlBox.SelectedIndexChanged
        If (usersPreloaded) Then
            UsersOverlayPicture.Visible = False
        ElseIf AllUsersOption.Checked Then

            UsersOverlayPicture.Visible = True
            GetUsersButton.Enabled = False
        ElseIf SelectedUsersOption.Checked Then

            UsersOverlayPicture.Visible = False
            GetUsersButton.Enabled = True

        End If
        nodeData.Target = "All users/groups in the site collection"
    End Sub

    Private Sub RemoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveButton.Click
        ' Selected items are copied first, because removing from UsersList while enumerating
        ' SelectedItems would change that collection during the loop.
        Dim userlistforremove As List(Of String) = New List(Of String)
        Dim li As String
        If UsersList.SelectedItems.Count > 0 Then
            For Each _user As Object In Me.UsersList.SelectedItems
                li = CStr(_user)
                userlistforremove.Add(li)
            Next
            For Each _user As String In userlistforremove
                UsersList.Items.Remove(_user)
            Next
        Else
            MessageBox.Show("Please select atleast one user/group from the list.", "SharePoint Farm Reporter", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        If (UsersList.Items.Count = 0) Then
            RemoveButton.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' The day-count controls show only for N-range modes. Both range panels are hidden, then the
    ''' one for the current mode is shown docked to fill. The unit word becomes days, weeks or
    ''' months.
    ''' </summary>
    Private Sub DateRangeSelector_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateRangeSelector.SelectedIndexChanged
        If DateRangeSelector.Text = "Last N Days" Or DateRangeSelector.Text = "Last N Months" Or DateRangeSelector.Text = "Last N Weeks" Then
            DaysInputPanel.Visible = True
        Else
            DaysInputPanel.Visible = False
        End If

        If DateRangeSelector.Text = "Last N Days" Or DateRangeSelector.Text = "Last N Months" Or DateRangeSelector.Text = "Last N Weeks" Then
            DaysLabel.Visible = True
        Else
            DaysLabel.Visible = False
        End If
        If DateRangeSelector.Text = "Last N Days" Or DateRangeSelector.Text = "Last N Months" Or DateRangeSelector.Text = "Last N Weeks" Then
            DaysTextBox.Visible = True
        Else
            DaysTextBox.Visible = False

        End If


        If DateRangeSelector.Text = "Custom Date" Then
            CustomDatePanel.Visible = True
        Else
            CustomDatePanel.Visible = False
        End If


        DaysPanel.Visible = False
        CustomDatePanel.Visible = False
        If DateRangeSelector.Text = "Last N Weeks" Then
            DaysLabel.Text = "weeks"
        ElseIf DateRangeSelector.Text = "Last N Months" Then
            DaysLabel.Text = "months"
        ElseIf DateRangeSelector.Text = "Last N Days" Then
            DaysLabel.Text = "days"
        End If

        If DateRangeSelector.Text = "Last N Days" Or DateRangeSelector.Text = "Last N Months" Or DateRangeSelector.Text = "Last N Weeks" Then
            DaysPanel.Visible = True
            DaysPanel.Dock = DockStyle.Fill
        ElseIf DateRangeSelector.Text = "Custom Date" Then
            CustomDatePanel.Visible = True
            CustomDatePanel.Dock = DockStyle.Fill

        End If


    End Sub

#End Region

#Region "Backgound thread loading groups"

    ''' <summary>
    ''' Cancel is turned off while ValidateSiteScope runs, and its result is stored for ValidatePage
    ''' to return.
    ''' </summary>
    Private Sub processUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles processUpdater.ProcessStart
        processUpdater.CanCancel = False
        Me.isPageValid = ValidateSiteScope()
    End Sub
    Public Property StatusUpdateSource() As TaskRunnerStatusUpdateEventSource
        Get
            ' Reads return this page's own taskStatusSource instance.
            Return Me.taskStatusSource
        End Get
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)
        End Set
    End Property

    Private Sub UpdateProgressStatus(ByVal statusMessage As String, Optional ByVal progress As Integer = 0)

        Try
            ' A positive progress value shows a determinate bar. Zero or less shows a marquee, so
            ' the default call with no progress always uses the marquee.
            If progress > 0 Then
                processUpdater.MarqueeStyle = False
                processUpdater.OnProcessStatusUpdate(statusMessage, progress)

            Else
                processUpdater.MarqueeStyle = True
                processUpdater.OnProcessStatusUpdate(statusMessage)
            End If


        Catch exception As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "UpdateProgressStatus()", exception.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a cancelling message, disables further cancel requests and sets e.Cancel to False.
    ''' </summary>
    Private Sub processUpdater_ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles processUpdater.ProcessCancel
        UpdateProgressStatus("Canceling...")
        processUpdater.CanCancel = False
        e.Cancel = False
    End Sub

#End Region

    Public Sub LoadRecentUrls()
        Try
            ' Uses the same "Site"/"WebApp" labels that ValidatePage stores with each URL.
            Dim urlScope As String = CStr(IIf(AllSitesOption.Checked = False, "Site", "WebApp"))
            ' Takes at most 20 URLs for the current scope, most recently accessed first.
            Dim recentUrls = From info In MruMaintainer.MruUrls.AllUrls Where info.Scope = urlScope Order By info.Accessed Descending Take 20

            ' The old items are cleared first. If the query throws, the combo may be left empty
            ' and the error is logged.
            SiteUrlBox.Items.Clear()
            SiteUrlBox.Items.AddRange(recentUrls.Select(Function(info As RecentUrl) info.Url).ToArray)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteAreaScopeURLPage", "LoadMostRecentlyUsedUrlsIntoCombobox", ex.Message)

        End Try
    End Sub
End Class
