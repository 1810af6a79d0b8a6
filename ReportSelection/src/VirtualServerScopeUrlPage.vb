' Drives a report-wizard page where the user picks the report's scope, either all web applications
' or one connected web application URL, and, for date-based reports, a date range. The constructor
' and the Loading handler restore earlier choices from the shared Common settings. User edits to
' the scope flip IsVirtualServerchanged and DatabaseManager.ScheduleEnabled. When the wizard asks
' IsPageValid, processStatusUpdater raises ProcessStart, whose handler runs ValidatePageData and
' stores the outcome in bcontinue. Validation writes the chosen range back into Common, and
' SavePageState copies the decoded URL into the report node's Key.
Imports System.Web
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Partial Public Class VirtualServerScopeUrlPage
#Region " VARIABLE DECLARATION SECTION "
    ''' <summary>
    ''' Declared WithEvents so the ProcessStart and ProcessCancel handlers below can attach to it
    ''' through Handles clauses.
    ''' </summary>
    Private WithEvents processStatusUpdater As ProcessStatusUpdater = New ProcessStatusUpdater(True)

    ''' <summary>
    ''' The report node passed in by the caller; the page writes its Key (the URL, or empty for all
    ''' web applications) and its Level (1 for all, 2 for connected) straight into this object.
    ''' </summary>
    Dim CurrentReportDetail As TreeNodeData
    ''' <summary>
    ''' Carries the ValidatePageData result from the ProcessStart handler to IsPageValid, which
    ''' returns it.
    ''' </summary>
    Dim bcontinue As Boolean = False

    ''' <summary>
    ''' Filled by ValidatePageData from CommonFunctions.GetReportMaximumDays for the chosen report
    ''' and URL, and used as the limit for both the day count and the custom dates.
    ''' </summary>
    Private ReportMaxdays As Integer
    Private ReportMaxdaysval As Integer
    ''' <summary>
    ''' Set True by a scope option change or by typing in the URL box, and set False after a browsed
    ''' target is selected. When True, ValidatePageData requires the text to pass
    ''' IsWebApplicationUrl.
    ''' </summary>
    Private IsVirtualServerchanged As Boolean
#End Region

    Public Sub New(ByVal ReportDetail As TreeNodeData)
        CurrentReportDetail = ReportDetail
        InitializeComponent()

        ' Earlier selections are restored only when the global report name matches this node's
        ' label; any other report falls back to combo index 4. For example, a stored "Last N Days"
        ' with ReportDays 14 shows that option with 14 in the days box.
        If String.Equals(Common.GReportName, ReportDetail.Label) Then
            If Common.CollectDataFor = "" Then
                DateRangeCombo.SelectedIndex = 4
            ElseIf Common.CollectDataFor = "Last N Days" Then
                DateRangeCombo.Text = "Last N Days"
                DaysTextBox.Text = Common.ReportDays.ToString()
            ElseIf Common.CollectDataFor = "Custom Date" Then
                DateRangeCombo.Text = "Custom Date"

                ' A start or end equal to DateTime.MinValue counts as never set, so the pickers
                ' then default to the last 30 days ending today.
                If (Common.ReportStartDate = DateTime.MinValue) Or (Common.ReportEndDate = DateTime.MinValue) Then 'Solving undefined value error
                    StartDatePicker.Value = Now.Date().AddDays(-30)
                    EndDatePicker.Value = Now.Date()
                Else
                    StartDatePicker.Value = Common.ReportStartDate.Date
                    EndDatePicker.Value = Common.ReportEndDate.Date
                End If
            Else
                DateRangeCombo.Text = Common.CollectDataFor
            End If
        Else
            DateRangeCombo.SelectedIndex = 4
        End If
        ' Load the MRU into combobox
        LoadRecentUrls()
    End Sub

#Region "Private Procedures"
#Region " OPTION SCOPE BUTTON SECTION "
    ''' <summary>
    ''' Shared by both scope options. Choosing all web applications clears the node Key and disables
    ''' the URL controls. Choosing a connected application re-enables them and reloads the recent
    ''' URL list. Either way the scope counts as changed.
    ''' </summary>
    Private Sub optAllWebApplications_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AllWebAppsOption.CheckedChanged, ConnectedWebAppOption.CheckedChanged
        If AllWebAppsOption.Checked Then
            CurrentReportDetail.Key = ""
            UrlLabel.Enabled = False
            VirtualServerCombo.Enabled = False
            BrowseButton.Enabled = False
            ExampleUrlLabel.Enabled = False
            CurrentReportDetail.Level = 1
        Else
            UrlLabel.Enabled = True
            VirtualServerCombo.Enabled = True
            BrowseButton.Enabled = True
            ExampleUrlLabel.Enabled = True
            CurrentReportDetail.Level = 2
            LoadRecentUrls()
        End If
        IsVirtualServerchanged = True
        ' Marking the schedule as enabled stops the Loading handler from overwriting the user's
        ' scope choice with the stored Common values.
        DatabaseManager.ScheduleEnabled = True
    End Sub
    Private Sub cmdBrowseVS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        ' Any error in the dialog round-trip is logged with its number and description, and the
        ' combo is then left as it was.
        On Error GoTo ErrHandler
        Dim browser As ConnectForm = BrowserDialogSessionManager.GetInstance(CurrentReportDetail)
        browser.CallingPage = Me
        browser.ShowDialog()
        If browser.DialogResult = DialogResult.OK Then
            ' The browsed target is appended as a new item and then selected. Assigning
            ' SelectedItem changes the text and raises TextChanged, which sets the changed flag.
            ' The flag is cleared afterwards, so a browsed URL skips the IsWebApplicationUrl
            ' check.
            VirtualServerCombo.Items.Add(browser.SelectedTarget)
        End If
        If browser.DialogResult = DialogResult.OK AndAlso VirtualServerCombo.Items.Count > 0 Then
            VirtualServerCombo.SelectedItem = browser.SelectedTarget
            IsVirtualServerchanged = False
        End If
        Exit Sub
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("VirtualServerScopeURLPage", "cmdBrowseVS_Click()", CStr(Err.Number) & vbTab & Err.Description)
    End Sub
    ''' <summary>
    ''' Runs each time the wizard loads the page. It repeats the constructor's date restore, after
    ''' first resetting the pickers to the last 30 days, then decides whether the date panel and the
    ''' logging warning are shown.
    ''' </summary>
    Private Sub VirtualServerScopeURLPage_Loading(ByVal sender As WizardTypes.ReportPageBase) Handles Me.Loading

        StartDatePicker.Value = DateAdd(DateInterval.Day, -30, Date.Today)
        EndDatePicker.Value = Date.Today
        ValidationErrors.Clear()
        If String.Equals(Common.GReportName, CurrentReportDetail.Label) Then
            If Common.CollectDataFor = "" Then
                DateRangeCombo.SelectedIndex = 4
            ElseIf Common.CollectDataFor = "Last N Days" Then
                DateRangeCombo.Text = "Last N Days"
                DaysTextBox.Text = Common.ReportDays.ToString()
            ElseIf Common.CollectDataFor = "Custom Date" Then
                DateRangeCombo.Text = "Custom Date"

                If (Common.ReportStartDate = DateTime.MinValue) Or (Common.ReportEndDate = DateTime.MinValue) Then 'Solving undefined value error
                    StartDatePicker.Value = Now.Date().AddDays(-30)
                    EndDatePicker.Value = Now.Date()
                Else
                    StartDatePicker.Value = Common.ReportStartDate.Date
                    EndDatePicker.Value = Common.ReportEndDate.Date

                End If
            Else
                DateRangeCombo.Text = Common.CollectDataFor
            End If
        Else
            DateRangeCombo.SelectedIndex = 4
        End If
        'Change the report name
        ReportNameLabel.Text = CurrentReportDetail.Label
        Dim reportName As String
        reportName = ReportNameLabel.Text


        ' Only these exact report names, plus any name containing "Audit", get the date range
        ' panel. ValidatePageData keeps its own copy of this list, so the two must be changed
        ' together.
        Dim dateRangeReports() As String = {"Checked Out Documents (Library only)", "List Hits", "List Visits", "List Workflow Settings", "List Workflow Status", "Page Visits", "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"}
        Dim hasDateRange As Boolean = False
        Dim name As String
        For Each name In dateRangeReports
            If (name = reportName) Then
                hasDateRange = True
            End If

        Next
        If (reportName.Contains("Audit")) Then
            hasDateRange = True
        End If
        If CurrentReportDetail.Label = "Managed Metadata Collection" Then
            AllWebAppsOption.Enabled = False
        End If
        ' Stored URL and scope are applied only while ScheduleEnabled is False. The scope text is
        ' compared in upper case, so "Connected web application" selects the connected option. If
        ' the matching option is disabled, the URL text is blanked instead.
        If DatabaseManager.ScheduleEnabled = False Then
            If UCase(Common.GReportCategory) = "WEBAPPLICATION" Then
                If Common.GReportURL <> "All" Then
                    VirtualServerCombo.Text = Common.GReportURL
                End If
                If Common.GReportScope <> "" Then
                    Select Case UCase(Common.GReportScope)
                        Case "CONNECTED WEB APPLICATION"
                            If ConnectedWebAppOption.Enabled Then
                                ConnectedWebAppOption.Checked = True
                            Else
                                VirtualServerCombo.Text = ""
                            End If
                        Case "ALL WEB APPLICATIONS"
                            If AllWebAppsOption.Enabled Then
                                AllWebAppsOption.Checked = True
                            Else
                                VirtualServerCombo.Text = ""
                            End If
                    End Select
                End If
            End If
        End If
        If hasDateRange = False Then
            DateRangePanel.Visible = False
            ' Without the date panel the scope area moves up to y 33. With it the scope area sits
            ' at y 73, leaving the 40 pixels above for the range controls.
            OverallPanel.Location = New Point(3, 33)
        Else
            DateRangePanel.Visible = True
            OverallPanel.Location = New Point(3, 73)
        End If

        ' For reports based on IIS logs, the ODBC panel is shown when the logging check reports it
        ' is not enabled. If the check throws, the panel is hidden and the message is logged.
        Try
            'Verify ODBC logging is enabled on one of the web front end servers
            If CommonFunctions.isIISLogBasedReport(CurrentReportDetail.Label) Then
                If Not CommonFunctions.checkODBCAndCustomLoggingEnabledOrNot() Then
                    OdbcPanel.Visible = True
                Else
                    OdbcPanel.Visible = False
                End If
            Else
                OdbcPanel.Visible = False

            End If

        Catch ex As Exception
            OdbcPanel.Visible = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("VirtualScopeURLPage", "New()", ex.Message)
        End Try

    End Sub
#End Region

    Private Sub VirtualServerScopeURLPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Keeps the node's Level in step with whichever option the designer or the restore left
        ' checked. If neither is checked, Level keeps its current value.
        If AllWebAppsOption.Checked Then
            CurrentReportDetail.Level = 1
        ElseIf ConnectedWebAppOption.Checked Then
            CurrentReportDetail.Level = 2
        End If

    End Sub
    Private Sub cmbVirtualServer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VirtualServerCombo.TextChanged
        IsVirtualServerchanged = True
        DatabaseManager.ScheduleEnabled = True
    End Sub

    Private Sub VirtualServerScopeURLPage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles ScopePanel.Paint

    End Sub

    ''' <summary>
    ''' The final visibility comes from the second block: both sub-panels are hidden, then only the
    ''' panel for the chosen mode is shown and docked to fill. Any other range text shows neither
    ''' panel.
    ''' </summary>
    Private Sub cmb_N_Days_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateRangeCombo.SelectedIndexChanged
        DaysInputPanel.Visible = If(DateRangeCombo.Text = "Last N Days", True, False)
        DaysLabel.Visible = If(DateRangeCombo.Text = "Last N Days", True, False)
        DaysTextBox.Visible = If(DateRangeCombo.Text = "Last N Days", True, False)
        CustomDatePanel.Visible = If(DateRangeCombo.Text = "Custom Date", True, False)

        DaysPanel.Visible = False
        CustomDatePanel.Visible = False

        If DateRangeCombo.Text = "Last N Days" Then
            DaysPanel.Visible = True
            DaysPanel.Dock = DockStyle.Fill

        ElseIf DateRangeCombo.Text = "Custom Date" Then
            CustomDatePanel.Visible = True
            CustomDatePanel.Dock = DockStyle.Fill
        End If
    End Sub

    ''' <summary>
    ''' Cancel is switched off while validation runs, and the result is kept in bcontinue for
    ''' IsPageValid to return.
    ''' </summary>
    Private Sub processStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles processStatusUpdater.ProcessStart
        processStatusUpdater.CanCancel = False
        bcontinue = ValidatePageData()
    End Sub
#End Region

#Region "Public Overrides Procedures"
    Public Overrides Sub OnPageShown()
        MyBase.OnPageShown()
    End Sub
    ''' <summary>
    ''' Starts the "Validating" process, whose ProcessStart handler fills bcontinue. The URL is
    ''' recorded in the recent list under "WebApp" only when validation passed and the connected
    ''' option is chosen. On an exception it is logged and the last bcontinue value is returned.
    ''' </summary>
    Public Overrides Function IsPageValid() As Boolean
        Try
            processStatusUpdater.CanCancel = True
            processStatusUpdater.StartProcess(Me.FindForm(), "Validating", Nothing)
            If (bcontinue And ConnectedWebAppOption.Checked) Then
                MruMaintainer.AddToMruList(VirtualServerCombo.Text, "WebApp")

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "DoesPageContainValidData()", ex.Message)
        End Try
        Return bcontinue
    End Function
    ''' <summary>
    ''' Returns True only when the URL, the day count or the custom dates, and the scope checks all
    ''' pass. Each failure puts a message on ValidationErrors through BeginInvoke on the updater's
    ''' UI and returns False at once. Cancellation is checked between stages.
    ''' </summary>
    Public Function ValidatePageData() As Boolean
        Dim bCheckInput As Boolean
        Try
            processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.Clear()))
            Status("Validating the details", 0)
            processStatusUpdater.CanCancel = True
            VirtualServerCombo.Text = HttpUtility.UrlDecode(VirtualServerCombo.Text)
            If Not AllWebAppsOption.Checked Then
                If UriTextFormatter.ValidationRules.ValidateUrl(Trim(HttpUtility.UrlDecode(VirtualServerCombo.Text)), False, False, Nothing) = False Then
                    processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(BrowseButton, "Please select or enter a valid URL.")))
                    Return False
                End If
            End If

            ' Stored before any date checks, so a validation that fails later still leaves this
            ' global updated.
            Common.CollectDataFor = DateRangeCombo.Text
            Dim reportName As String
            reportName = ReportNameLabel.Text
            Dim dateRangeReports() As String = {"Checked Out Documents (Library only)", "List Hits", "List Visits", "List Workflow Settings", "List Workflow Status", "Page Visits", "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"}
            Dim hasDateRange As Boolean = False
            Dim name As String
            For Each name In dateRangeReports
                If (name = reportName) Then
                    hasDateRange = True
                End If

            Next

            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Return False
            End If
            ' A blank URL is accepted only for Page Visits at Level 1, which also sets the global
            ' scope to all web applications. Any other blank URL, including one left blank under
            ' the all option, is rejected as invalid.
            If (VirtualServerCombo.Text <> "") Then
                ReportMaxdays = CommonFunctions.GetReportMaximumDays(ReportNameLabel.Text, VirtualServerCombo.Text)

            ElseIf (VirtualServerCombo.Text = "" And CurrentReportDetail.Label = "Page Visits" And CurrentReportDetail.Level = 1) Then
                Common.GReportScope = "All web applications"
                ReportMaxdays = CommonFunctions.GetReportMaximumDays(ReportNameLabel.Text, VirtualServerCombo.Text)

            Else
                processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(BrowseButton, "Please select or enter a valid URL.")))

                Return False
            End If
            If reportName.Contains("Audit") Or hasDateRange Then
                Dim numcheck As Integer
                ' Text that is not a whole number, such as "abc" or "5.5", is rejected only while
                ' "Last N Days" is chosen, and the box is cleared.
                If Int32.TryParse(DaysTextBox.Text, numcheck) = False And DateRangeCombo.Text = "Last N Days" Then
                    processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(DaysLabel, "Enter a valid number in 'days' field")))
                    DaysTextBox.Text = ""
                    Return False
                End If

                If DateRangeCombo.Text = "Last N Days" Then
                    If DaysTextBox.Text <> "" Then
                        If Convert.ToInt32(DaysTextBox.Text) = 0 Then
                            processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(DaysLabel, "Please enter a value greater than 0 ")))
                            DaysTextBox.Text = ""
                            Return False
                        End If
                    Else
                        processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(DaysLabel, "Enter a valid number in 'days' field")))
                        Return False
                    End If
                    ' Negative numbers get the same message as zero, but the box is reset to 30
                    ' and focused rather than cleared.
                    If Convert.ToInt32(DaysTextBox.Text) < 0 Then
                        processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(DaysLabel, "Please enter a value greater than 0 ")))
                        DaysTextBox.Text = "30"
                        DaysTextBox.Focus()
                        Return False
                    End If
                End If
                ReportMaxdaysval = ReportMaxdays
                If (DateRangeCombo.Text) = "Last N Days" Then
                    ' Both fields hold the same value, so this asks whether the days exceed the
                    ' report maximum. For example, 45 days against a maximum of 30 sets the error,
                    ' puts 30 in the box and fails. Of the names tested, only "List Transaction"
                    ' reaches the Else branch and keeps an oversized count.
                    If ((Val(DaysTextBox.Text) > ReportMaxdays) And (Val(DaysTextBox.Text) > ReportMaxdaysval)) Then
                        If (Not (Common.GReportName = "List Activity" Or Common.GReportName = "List Transaction" Or Common.GReportName = "Newly Added Items" Or Common.GReportName = "Last Modified Items" Or Common.GReportName = "Last Deleted Items" Or Common.GReportName = "Site Activity")) Then ' Restricted the change for a list of reports
                            processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(DaysLabel, "Please enter a value less than or equal to " & CStr(ReportMaxdaysval) & ".")))
                            DaysTextBox.Text = ReportMaxdaysval.ToString()
                            Return False
                        ElseIf (Common.GReportName = "Newly Added Items" Or Common.GReportName = "Last Modified Items" Or Common.GReportName = "Last Deleted Items" Or Common.GReportName = "List Activity" Or Common.GReportName = "Site Activity") Then ' Added to throw alert for add new report  
                            processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(DaysLabel, "Please enter a value less than or equal to " & CStr(ReportMaxdaysval) & ".")))
                            DaysTextBox.Text = ReportMaxdaysval.ToString()
                            Return False
                        Else
                            Common.ReportDays = Convert.ToInt16(DaysTextBox.Text)
                        End If

                    Else
                        Common.ReportDays = Convert.ToInt16(DaysTextBox.Text)
                    End If
                    Common.CollectDataFor = DateRangeCombo.Text
                ElseIf DateRangeCombo.Text = "Custom Date" Then
                    Dim startDate As Date = StartDatePicker.Value.Date
                    Dim endDate As Date = EndDatePicker.Value.Date
                    ' The earliest allowed date is today minus ReportMaxdays. With a maximum of
                    ' 30, a start date 31 days back fails. The checks run in order: start too
                    ' early, start in the future, end too early, end in the future, end before
                    ' start. Only the first failure is reported, and all are shown on the end-date
                    ' picker.
                    If startDate < DateAdd(DateInterval.Day, -ReportMaxdays, Date.Today) Then
                        If (Common.GReportName = "Newly Added Items" Or Common.GReportName = "Last Modified Items" Or Common.GReportName = "Last Deleted Items" Or Common.GReportName = "List Activity" Or Common.GReportName = "Site Activity") Then
                            processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(EndDatePicker, "Start date should be greater than " & CStr(DateAdd(DateInterval.Day, -ReportMaxdays, Date.Today)))))
                            Return False
                        Else
                            processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(EndDatePicker, "Start date should be greater than " & CStr(DateAdd(DateInterval.Day, -ReportMaxdays, Date.Today)))))
                            Return False
                        End If
                    ElseIf startDate > Date.Today Then
                        processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(EndDatePicker, "Start date should not exceed today's date.")))
                        Return False
                    ElseIf endDate < DateAdd(DateInterval.Day, -ReportMaxdays, Date.Today) Then
                        processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(EndDatePicker, "End Date should be greater than " & CStr(DateAdd(DateInterval.Day, -ReportMaxdays, Date.Today)))))
                        Return False
                    ElseIf endDate > Date.Today Then
                        processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(EndDatePicker, "End date should not exceed today's date.")))
                        Return False
                    ElseIf endDate < startDate Then
                        processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrors.SetError(EndDatePicker, "End date should be greater than or equal to start date.")))
                        Return False
                    End If
                    Common.CollectDataFor = "Custom Date"
                Else
                    Common.CollectDataFor = DateRangeCombo.Text
                End If

                If (DateRangeCombo.Text = "Custom Date") Then
                    Common.ReportStartDate = StartDatePicker.Value
                    Common.ReportEndDate = EndDatePicker.Value
                    ' The end moves one day forward less one second, so an end picked at midnight
                    ' covers that whole day up to 23:59:59.
                    Common.ReportEndDate = Common.ReportEndDate.AddDays(1).AddSeconds(-1)
                End If

                If (DateRangeCombo.Text = "Custom Date") Then
                    Common.ReportGenericdaterangeOptionSelected = True
                Else
                    Common.ReportGenericdaterangeOptionSelected = False
                End If
                ' "Last N Days" sets both option flags True. "Custom Date" sets only the generic
                ' range flag. Any other choice clears both.
                If (DateRangeCombo.Text = "Last N Days") Then
                    Common.ReportDaysOptionSelected = True
                    Common.ReportGenericdaterangeOptionSelected = True
                Else
                    Common.ReportDaysOptionSelected = False
                End If
                Common.IsReportDaysDateRangeChanged = True
                ' Day-based ranges clear the stored dates, and any other choice resets ReportDays
                ' to 30, so only one form of range stays set.
                If Common.ReportDaysOptionSelected Then
                    Common.ReportStartDate = Nothing
                    Common.ReportEndDate = Nothing
                Else
                    Common.ReportDays = 30
                End If
            Else
                ' Reports without a date range leave every global date setting as it was.
                DateRangePanel.Visible = False
            End If
            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Return False
            End If
            ' An unchanged scope passes. A changed scope passes if the URL box is disabled (all
            ' web applications) or if the text is recognised as a web application URL.
            If Me.IsVirtualServerchanged Then
                If Not VirtualServerCombo.Enabled Then
                    bCheckInput = True
                ElseIf UriTextFormatter.ValidationRules.IsWebApplicationUrl(Trim(VirtualServerCombo.Text), False) Then
                    bCheckInput = True
                Else
                    bCheckInput = False
                End If
            Else
                bCheckInput = True
            End If
            'Page visits changes 
            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Return False
            End If
            If bCheckInput Then
                If (CurrentReportDetail.Label = "Page Visits") Then
                    bCheckInput = True
                Else
                    bCheckInput = True
                End If
                ' Only the Managed Metadata Collection report adds a further check here, requiring
                ' the trimmed URL to pass CommonFunctions.IsValidURL.
                If (CurrentReportDetail.Label = "Managed Metadata Collection") Then
                    If (CommonFunctions.IsValidURL(Trim(VirtualServerCombo.Text), False, True)) Then
                        bCheckInput = True
                    Else
                        bCheckInput = False
                    End If
                End If
            End If


            Return bCheckInput
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("VirtualServerScopeURLPage", "ValidateDoesPageContainValidData()", CStr(Err.Number) & vbTab & Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Only the connected option writes the decoded URL into the node Key. The all option already
    ''' cleared Key when it was chosen.
    ''' </summary>
    Public Overrides Sub SavePageState()
        MyBase.SavePageState()
        If ConnectedWebAppOption.Checked Then
            CurrentReportDetail.Key = HttpUtility.UrlDecode(VirtualServerCombo.Text)
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Returns the instance created with the page. Assignments are ignored, so callers always
    ''' receive that same instance.
    ''' </summary>
    Public Property TaskStatusSource() As TaskRunnerStatusUpdateEventSource
        Get
            Return statusEventSource
        End Get
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)
        End Set
    End Property
    Private statusEventSource As TaskRunnerStatusUpdateEventSource = New TaskRunnerStatusUpdateEventSource()

    ''' <summary>
    ''' A positive percentage shows determinate progress with that value. Zero or a negative value
    ''' switches to marquee style and sends only the message, as the validation start does with
    ''' Status("Validating the details", 0).
    ''' </summary>
    Private Sub Status(ByVal message As String, ByVal PercentageCompleted As Integer)
        Try
            If PercentageCompleted > 0 Then
                processStatusUpdater.MarqueeStyle = False
                processStatusUpdater.OnProcessStatusUpdate(message, PercentageCompleted)
            Else
                processStatusUpdater.MarqueeStyle = True
                'if percentage is zero or less than zero, by default it has to show as marquee
                processStatusUpdater.OnProcessStatusUpdate(message)
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "UpdateProgressStatus()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On a cancel request the status changes to "Canceling..." in marquee style, further cancel
    ''' requests are switched off, and e.Cancel is set False. ValidatePageData notices the request
    ''' at its next IsCancelRequested check.
    ''' </summary>
    Private Sub ProcessIndicatorDialog_ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles processStatusUpdater.ProcessCancel
        Status("Canceling...", 0)
        processStatusUpdater.CanCancel = False
        e.Cancel = False
    End Sub
#Region "VirtualServerScopeUrlPage MruUrls Integration"
    ''' <summary>
    ''' Called from the constructor and each time the connected option is chosen. The items are
    ''' cleared before the load, so repeated calls never duplicate entries. Only entries with scope
    ''' "WebApp" are taken, newest access first and at most 20. Failures are logged and leave the
    ''' combo as it is.
    ''' </summary>
    Public Sub LoadRecentUrls()
        Try
            ' Use Linq to query the CurrentUserMruUrls and return only the Virtual Server
            ' related URLs. Sort the collection in descending order of the accessed date
            ' so that the url accessed recently is shown to the user on the url
            ' scope page.

            Dim recentVirtualServerUrls = From info In MruMaintainer.MruUrls.AllUrls Where info.Scope = "WebApp" Order By info.Accessed Descending Take 20 Select info.Url

            VirtualServerCombo.Items.Clear()

            VirtualServerCombo.Items.AddRange(recentVirtualServerUrls.ToArray())
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("VirtualServerScopeUrlPage", "LoadMostRecentlyUsedUrlsIntoCombobox", ex.Message)
        End Try
    End Sub
#End Region
End Class
