Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Imports WizardTypes

Public Class ListScopeUrlPage
    ''' <summary>
    ''' List whose root folder name matched the URL's last segment in GetMetadataViewOrContentType
    ''' or IsViewOrContentTypeNameValid; it stays set between calls, so a later URL with no match
    ''' still uses the earlier list.
    ''' </summary>
    Dim metadataList As SPList = Nothing
    Dim usersLoaded As Boolean = False
    ''' <summary>
    ''' Raises ProcessStart and ProcessCancel, handled in the Threading region; calling StartProcess
    ''' on it is how both validation and metadata loading begin.
    ''' </summary>
    Private WithEvents processStatusUpdater As ProcessStatusUpdater = New ProcessStatusUpdater(True)
    ''' <summary>
    ''' Result of the most recent ValidatePageInputs run through ProcessStart;
    ''' DoesPageContainValidData5 returns it without resetting it, and a ProcessStart that takes the
    ''' metadata branch leaves it unchanged.
    ''' </summary>
    Dim _IsPageContainValidData As Boolean = False
    ''' <summary>
    ''' When True and the report is "List Item Metadata", the next ProcessStart loads view or
    ''' content type names instead of validating; the handler clears it after loading.
    ''' </summary>
    Dim isMetadataRequested As Boolean = False
    Dim RMVAR As System.Windows.Forms.ListViewItem = New ListViewItem
    ''' <summary>
    ''' Backing field returned by TaskRunnerEvents; that property's setter ignores assignments, so
    ''' this instance is the one always returned.
    ''' </summary>
    Private _SchedulerStatusUpdateEventSource As TaskRunnerStatusUpdateEventSource = New TaskRunnerStatusUpdateEventSource()
    ''' <summary>
    ''' Report tree node this page edits: Label selects the report-specific behaviour, Level holds
    ''' the scope (1 site and sub-sites, 2 connected site, 3 single list), and Key, Description,
    ''' Source, Category and Target carry the saved choices.
    ''' </summary>
    Dim nodeData As TreeNodeData
    ''' <summary>
    ''' True after the scope or URL selection changes, so ValidatePageInputs checks that the URL
    ''' exists for the current level; a URL picked through the browse dialog clears it and that
    ''' check is skipped.
    ''' </summary>
    Dim isUrlChanged As Boolean
    ''' <summary>
    ''' Upper bound for N, in days, weeks or months according to the chosen range, filled by
    ''' ValidatePageInputs for date-based reports; Custom Date also uses it as a count of days back
    ''' from today.
    ''' </summary>
    Dim MaxReportDays As Integer
    ''' <summary>
    ''' Copied from MaxReportDays before the range check, so comparing against both values is the
    ''' same as comparing against one.
    ''' </summary>
    Dim MaxReportLimit As Integer

    Public Sub New(ByVal ScopeURL As TreeNodeData)
        MyBase.New()
        ' textBlocksUpdationHandler runs on every BeforeDisplay and repeats the date-range restore
        ' below after rebuilding the combo's items, so the date-range values set here are replaced
        ' on the first display.
        AddHandler BeforeDisplay, AddressOf textBlocksUpdationHandler

        ' nodeData is assigned before InitializeComponent because the designer's Checked =
        ' True assignments raise CheckedChanged handlers that read and write it.
        nodeData = ScopeURL
        ' Target is captured before InitializeComponent and put back after it, because
        ' AllUsersRadioButton_CheckedChanged and SelectedUsers_CheckedChanged both assign Target
        ' whenever they fire.
        Dim savedTarget As String = ScopeURL.Target
        InitializeComponent()
        nodeData.Target = savedTarget
        ' Only the two permission reports keep a user list in Target.
        If nodeData.Label = "Effective Permissions of lists" Or nodeData.Label = "Effective Permissions of list items" Then
            ' An all-users or blank Target needs nothing restored, so the radio buttons stay as
            ' the designer set them.
            If nodeData.Target = "All users/groups in the site collection" Or nodeData.Target = "" Then
            Else
                ' Split savedTarget rather than Target. Checking this button unchecks AllUsersRadioButton,
                ' and that handler rewrites Target again. Entries use the ';' format that
                ' SavePageSettings writes, so "a;b" gives two list items.
                SelectedUsersRadioButton.Checked = True

                ' The user controls are enabled directly as well, since
                ' SelectedUsers_CheckedChanged leaves RemoveUserButton disabled while UsersListBox
                ' is still empty at this point.
                LoadUsersButton.Enabled = True
                RemoveUserButton.Enabled = True
                UsersListBox.Enabled = True
                Dim UsersString As String = savedTarget
                Dim values() As String
                Dim i As Integer
                ' An empty segment, as from a trailing ';' in "a;", is added as a blank item.
                values = UsersString.Split(";"c)
                Dim UserTokens As String
                For i = 0 To values.Length - 1
                    UserTokens = values(i)
                    UsersListBox.Items.Add(UserTokens)
                Next
                usersLoaded = True
            End If
        ElseIf nodeData.Label = "List Visits" Or nodeData.Label = "List Activity" Or nodeData.Label = "List Columns" Or nodeData.Label = "List Hits" Or nodeData.Label = "List Hits - Monthly Usage" Or nodeData.Label = "List Item Summary" Or nodeData.Label = "List Summary" Or nodeData.Label = "List Views" Or nodeData.Label = "List General Settings" Then
            ' List-level reports keep their chosen list type in Description, which
            ' SavePageSettings writes from ListTypeComboBox.
            ListTypeComboBox.Text = nodeData.Description
        ElseIf nodeData.Label = "List Workflow Settings" Or nodeData.Label = "List Workflow Status" Or nodeData.Label = "List Inventory" Or nodeData.Label = "List Item Inventory" Or nodeData.Label = "List Permissions" Or nodeData.Label = "List Item Security" Or nodeData.Label = "List Permissions" Then
            ListTypeComboBox.Text = nodeData.Description
        ElseIf nodeData.Label = "Audit Checked-In Items" Or nodeData.Label = "Audit Checked-Out Items" Or nodeData.Label = "Audit Copied Items" Or nodeData.Label = "Audit Custom Events" Or nodeData.Label = "Audit Item Actions" Or nodeData.Label = "Audit Profile Changed" Or nodeData.Label = "Audit Renamed Items" Or nodeData.Label = "Version History" Then
            ListTypeComboBox.Text = nodeData.Description
        ElseIf nodeData.Label = "Audit Restored Items" Or nodeData.Label = "Audit Visited Items" Or nodeData.Label = "Checked Out Documents (Library only)" Or nodeData.Label = "Last Deleted Items" Or nodeData.Label = "Last Modified Items" Or nodeData.Label = "Newly Added Items" Or nodeData.Label = "File Types" Or nodeData.Label = "List Folders Security" Then
            ListTypeComboBox.Text = nodeData.Description
        End If
        ' The metadata report keeps its format ("View" or "ContentType") in Source and the view or
        ' content type name in Category, the pair SavePageSettings writes.
        If nodeData.Label = "List Item Metadata" Then
            MetadataFormatComboBox.Text = nodeData.Source
            MetadataNameComboBox.Text = nodeData.Category
        End If
        ' The shared Common date settings are restored only when Common.GReportName equals this
        ' node's label; N-based ranges also restore the count, and any other saved value, such as
        ' "Today", is assigned as the combo's text.
        If String.Equals(Common.GReportName, ScopeURL.Label) Then
            If Common.CollectDataFor = "" Then
                ' Index 4 refers to the items the combo holds at this point, before
                ' textBlocksUpdationHandler rebuilds them.
                DateRangeComboBox.SelectedIndex = 4
            ElseIf Common.CollectDataFor = "Last N Days" Then
                DateRangeComboBox.Text = "Last N Days"
                NumberOfDaysTextBox.Text = Common.ReportDays.ToString()
            ElseIf Common.CollectDataFor = "Last N Weeks" Then
                DateRangeComboBox.Text = "Last N Weeks"
                NumberOfDaysTextBox.Text = Common.ReportDays.ToString()
            ElseIf Common.CollectDataFor = "Last N Months" Then
                DateRangeComboBox.Text = "Last N Months"
                NumberOfDaysTextBox.Text = Common.ReportDays.ToString()
            ElseIf Common.CollectDataFor = "Custom Date" Then
                DateRangeComboBox.Text = "Custom Date"
                ' A Date compared with Nothing is compared with Date.MinValue, so an unset start
                ' or end date gives the default range of the last 30 days ending today.
                If (Common.ReportStartDate = Nothing Or Common.ReportEndDate = Nothing) Then
                    StartDatePicker.Value = DateAndTime.Now.Date.AddDays(-30)
                    EndDatePicker.Value = DateAndTime.Now.Date
                Else
                    StartDatePicker.Value = Common.ReportStartDate.Date
                    EndDatePicker.Value = Common.ReportEndDate.Date
                End If
            Else : DateRangeComboBox.Text = Common.CollectDataFor
            End If
        Else : DateRangeComboBox.SelectedIndex = 4
        End If

        ' Fills the URL combo with recent URLs for the scope the radio buttons show after
        ' InitializeComponent.
        LoadMostRecentUrls()
    End Sub

    Public Overrides Sub OnPageShown()
        MyBase.OnPageShown()
    End Sub

    ''' <summary>
    ''' Starts the cancellable "Validating" process, whose ProcessStart handler runs
    ''' ValidatePageInputs and stores the result; the flag is read after StartProcess returns, and a
    ''' valid URL is added to the recent-URL list under "List" or "Site", the scope strings
    ''' LoadMostRecentUrls filters on.
    ''' </summary>
    Public Overrides Function DoesPageContainValidData5() As Boolean
        Try
            processStatusUpdater.CanCancel = True
            processStatusUpdater.StartProcess(Me.FindForm, "Validating", Nothing)
            If _IsPageContainValidData = True Then
                MruMaintainer.AddToMruList(ListUrlComboBox.Text, IIf(ConnectedListOnlyRadioButton.Checked, "List", "Site"))
            End If
        Catch ex As Exception
            ' After an exception the value returned is whatever the last ProcessStart run stored.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "DoesPageContainValidData()", ex.Message)
        End Try
        Return _IsPageContainValidData
    End Function

    ''' <summary>
    ''' Runs the checks in stages: list type, URL form, date range for date-based reports, URL
    ''' existence by scope level when the URL changed, report-specific requirements, and finally
    ''' list existence for single-list scope. Each failure shows an error or message and returns
    ''' False; Exit Function also returns False, the Boolean default. Passing date checks write the
    ''' range into the shared Common settings.
    ''' </summary>
    Public Function ValidatePageInputs() As Boolean
        Dim connectionHelp As String
        Dim LibExists As Boolean
        Try
            ' ErrorProvider changes are queued onto the UpdaterUI control's thread with
            ' BeginInvoke rather than made directly.
            Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.Clear()))
            UpdateProgressMessage("Validating the details", 0)
            processStatusUpdater.CanCancel = True
            ' The URL is decoded in place, so "Shared%20Documents" becomes "Shared Documents" and
            ' every later read of the combo sees the decoded text.
            ListUrlComboBox.Text = System.Web.HttpUtility.UrlDecode(ListUrlComboBox.Text)
            ' Help text shown only when the library check for the Checked Out Documents reports
            ' fails.
            connectionHelp = "Please ensure the following:" & vbNewLine & vbNewLine & "- Valid library URL" & vbNewLine & "- Basic rights (View Pages, Browse Directories) are enabled for the corresponding web application" & vbNewLine & "- Currently logged on user account has basic rights (View Pages, Browse Directories) in the respective site" & vbNewLine & "- Currently logged on user account must be an Application Pool user account or must be a member of" & vbNewLine & "  Administrators group in SharePoint Server and Database Server"
            ' A blank list type is rejected only while the combo is enabled.
            If ListTypeComboBox.Enabled = True And ListTypeComboBox.Text = "" Then
                Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(ListTypeComboBox, "Please choose a List type.")))
                Return False
            End If
            ' Single-list scope requires the list to exist; the site scopes only require a valid
            ' site URL.
            If ConnectedListOnlyRadioButton.Checked = True Then
                If (Not UriTextFormatter.ValidationRules.DoesSharePointListExist(Trim(System.Web.HttpUtility.UrlDecode(ListUrlComboBox.Text)), False, False)) Then
                    Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(BrowseListButton, "Please select or enter a valid URL.")))
                    Return False
                End If
            Else
                If (Not UriTextFormatter.ValidationRules.ValidateSPurl(Trim(System.Web.HttpUtility.UrlDecode(ListUrlComboBox.Text)), False, False, Nothing)) Then
                    Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(BrowseListButton, "Please select or enter a valid URL.")))
                    Return False
                End If
            End If
            ' A cancel requested during the URL checks ends the process and returns False; the
            ' same check follows the date, existence and report stages.
            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Exit Function
            End If
            ' On a non-blank URL the chosen range text is recorded in Common before the date
            ' checks refine it.
            If Trim(ListUrlComboBox.Text) = "" Then
                Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(BrowseListButton, "Please select or enter a valid URL.")))
                Return False
            Else
                Common.CollectDataFor = DateRangeComboBox.Text
            End If

            Dim LocalReportName As String = ListReportNameLabel.Text
            ' Reports that need a date range are these ten names plus any name containing "Audit";
            ' textBlocksUpdationHandler uses the same set to decide whether DateRangePanel is
            ' shown.
            Dim N_DaysreqReports() As String = {"Checked Out Documents (Library only)", "List Hits - Monthly Usage", "List Hits", "List Visits", "Page Visits", "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"}
            Dim N_Daysreq As Boolean = False
            Dim result As String
            For Each result In N_DaysreqReports
                If result = LocalReportName Then
                    N_Daysreq = True
                End If
            Next
            If LocalReportName.Contains("Audit") Or N_Daysreq = True Then
                ' Non-numeric text with an N-based range is cleared and rejected. Example: "abc"
                ' with "Last N Days" fails here, while "abc" with "Today" passes because the count
                ' is not used.
                If Not (Integer.TryParse(NumberOfDaysTextBox.Text, Nothing)) And (DateRangeComboBox.Text = "Last N Days" Or DateRangeComboBox.Text = "Last N Weeks" Or DateRangeComboBox.Text = "Last N Months") Then
                    Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(DaysLabel, "Enter a valid number in 'days' field")))
                    NumberOfDaysTextBox.Text = ""
                    Exit Function
                ElseIf DateRangeComboBox.Text = "Last N Days" Or DateRangeComboBox.Text = "Last N Weeks" Or DateRangeComboBox.Text = "Last N Months" Then
                    If Not (NumberOfDaysTextBox.Text = "") Then
                        ' Zero is rejected and cleared; a negative count passes this test and is
                        ' caught just below, where the box is reset to 30.
                        If Convert.ToInt32(NumberOfDaysTextBox.Text) = 0 Then
                            Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(DaysLabel, "Please enter a value greater than 0 ")))
                            NumberOfDaysTextBox.Text = ""
                            Exit Function
                        End If
                    Else
                        Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(DaysLabel, "Enter a valid number in 'days' field")))
                        Exit Function
                    End If
                    If Convert.ToInt32(NumberOfDaysTextBox.Text) < 0 Then
                        Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(DaysLabel, "Please enter a value greater than 0 ")))
                        NumberOfDaysTextBox.Text = "30"
                        NumberOfDaysTextBox.Focus()
                        Exit Function
                    End If
                End If
                ' The maximum depends on the unit: weeks for Last N Weeks, months for Last N
                ' Months, and days for every other range including Custom Date. An empty URL only
                ' shows a message, and MaxReportDays keeps its earlier value.
                If Not ListUrlComboBox.Text = "" Then
                    If Not (DateRangeComboBox.Text = "Last N Weeks" Or DateRangeComboBox.Text = "Last N Months") Then
                        MaxReportDays = CommonFunctions.GetReportMaximumDays(ListReportNameLabel.Text, ListUrlComboBox.Text)
                    ElseIf DateRangeComboBox.Text = "Last N Weeks" Then
                        MaxReportDays = CommonFunctions.GetReportMaximumWeeks(ListReportNameLabel.Text, ListUrlComboBox.Text)
                    ElseIf DateRangeComboBox.Text = "Last N Months" Then
                        MaxReportDays = CommonFunctions.GetReportMaximumMonths(ListReportNameLabel.Text, ListUrlComboBox.Text)
                    End If
                Else
                    MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
                MaxReportLimit = MaxReportDays
                If DateRangeComboBox.Text = "Last N Days" Or DateRangeComboBox.Text = "Last N Weeks" Or DateRangeComboBox.Text = "Last N Months" Then
                    ' Example: with a maximum of 90 and 120 entered, the error is shown and the
                    ' box is set to 90; 90 itself passes.
                    If Val(NumberOfDaysTextBox.Text) > MaxReportDays And Val(NumberOfDaysTextBox.Text) > MaxReportLimit Then
                        ' Both branches reject values above the maximum for every report except
                        ' "List Transaction", the only name that reaches the Else and keeps its
                        ' count.
                        If Not (Common.GReportName = "List Activity" Or Common.GReportName = "List Transaction" Or Common.GReportName = "Newly Added Items" Or Common.GReportName = "Last Modified Items" Or Common.GReportName = "Last Deleted Items" Or Common.GReportName = "Site Activity") Then
                            Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(DaysLabel, "Please enter a value less than or equal to " & MaxReportLimit & ".")))
                            NumberOfDaysTextBox.Text = MaxReportLimit.ToString
                            Exit Function

                        ElseIf Common.GReportName = "Newly Added Items" Or Common.GReportName = "Last Modified Items" Or Common.GReportName = "Last Deleted Items" Or Common.GReportName = "List Activity" Or Common.GReportName = "Site Activity" Then
                            Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(DaysLabel, "Please enter a value less than or equal to " & MaxReportLimit & ".")))
                            NumberOfDaysTextBox.Text = MaxReportLimit.ToString
                            Exit Function
                        Else
                            Common.ReportDays = Convert.ToInt16(NumberOfDaysTextBox.Text)
                        End If
                    Else
                        ' Convert.ToInt16 throws OverflowException above 32767; the outer Catch
                        ' logs it and the function returns False.
                        Common.ReportDays = Convert.ToInt16(NumberOfDaysTextBox.Text)
                    End If
                    Common.CollectDataFor = DateRangeComboBox.Text
                ElseIf DateRangeComboBox.Text = "Custom Date" Then
                    ' Custom dates must lie no more than MaxReportDays days before today and not
                    ' after today, with the end not before the start. Example: with a maximum of
                    ' 30, a start 31 days ago fails the first test, and a start of today with an
                    ' end of yesterday fails the last.
                    Dim startdate As Date = StartDatePicker.Value.Date
                    Dim enddate As Date = EndDatePicker.Value.Date
                    If startdate < DateAdd(DateInterval.Day, -MaxReportDays, Date.Today) Then
                        If Common.GReportName = "Newly Added Items" Or Common.GReportName = "Last Modified Items" Or Common.GReportName = "Last Deleted Items" Or Common.GReportName = "List Activity" Or Common.GReportName = "Site Activity" Then
                            Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(EndDatePicker, "Start date should be greater than " & DateAdd(DateInterval.Day, -MaxReportDays, Date.Today))))
                            Exit Function
                        Else
                            Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(EndDatePicker, "Start date should be greater than " & DateAdd(DateInterval.Day, -MaxReportDays, Date.Today))))
                            Exit Function
                        End If
                    ElseIf startdate > Date.Today Then
                        Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(EndDatePicker, "Start date should not exceed today's date.")))
                        Exit Function
                    ElseIf enddate < DateAdd(DateInterval.Day, -MaxReportDays, Date.Today) Then
                        Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(EndDatePicker, "End Date should be greater than " & DateAdd(DateInterval.Day, -MaxReportDays, Date.Today))))
                        Exit Function
                    ElseIf enddate > Date.Today Then
                        Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(EndDatePicker, "End date should not exceed today's date.")))
                        Exit Function
                    ElseIf enddate < startdate Then
                        Me.processStatusUpdater.UpdaterUI.BeginInvoke(New VoidHandler(Sub() ValidationErrorProvider.SetError(EndDatePicker, "End date should be greater than or equal to start date.")))
                        Exit Function
                    Else : Common.CollectDataFor = "Custom Date"
                    End If
                Else : Common.CollectDataFor = DateRangeComboBox.Text
                End If

                If DateRangeComboBox.Text = "Custom Date" Then
                    ' The end becomes the last second of the end day: a picker value at 00:00:00
                    ' becomes 23:59:59 of that day, so the range covers the whole day.
                    Common.ReportStartDate = StartDatePicker.Value
                    Common.ReportEndDate = EndDatePicker.Value
                    Common.ReportEndDate = Common.ReportEndDate.AddDays(1).AddSeconds(-1)
                End If
                If DateRangeComboBox.Text = "Custom Date" Then
                    Common.ReportGenericdaterangeOptionSelected = True
                Else
                    Common.ReportGenericdaterangeOptionSelected = False
                End If
                ' N-based ranges set both flags True; Custom Date sets only the generic-range
                ' flag, and fixed ranges such as "Today" leave both False.
                If DateRangeComboBox.Text = "Last N Days" Or DateRangeComboBox.Text = "Last N Weeks" Or DateRangeComboBox.Text = "Last N Months" Then
                    Common.ReportDaysOptionSelected = True
                    Common.ReportGenericdaterangeOptionSelected = True
                Else : Common.ReportDaysOptionSelected = False
                End If
                Common.IsReportDaysDateRangeChanged = True

                ' N-based ranges clear the stored dates; every other range resets ReportDays to
                ' 30.
                If Common.ReportDaysOptionSelected = True Then
                    Common.ReportStartDate = Nothing
                    Common.ReportEndDate = Nothing
                Else : Common.ReportDays = 30
                End If
            Else : DateRangePanel.Visible = False
            End If

            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Exit Function
            End If
            ' Existence is checked only when the scope or URL changed since a browse-dialog pick;
            ' otherwise the URL is taken as existing.
            If isUrlChanged = True Then
                Select Case nodeData.Level
                    Case 3
                        Dim LibraryURL As String
                        ' A trailing '/' is removed, so ".../Shared Documents/" is checked as
                        ' ".../Shared Documents".
                        LibraryURL = IIf(Trim(ListUrlComboBox.Text).EndsWith("/"), Mid(Trim(ListUrlComboBox.Text), 1, Trim(ListUrlComboBox.Text).Length - 1), Trim(ListUrlComboBox.Text))
                        Select Case nodeData.Label
                            ' Only the library reports show a message with connectionHelp and log
                            ' the failure; the other cases fail without a message here.
                            Case "Checked Out Documents (Library only)", "Checked Out Documents"
                                If UriTextFormatter.ValidationRules.DoesLibraryExist(LibraryURL) Then
                                    LibExists = True
                                Else
                                    MessageBox.Show(processStatusUpdater.UpdaterUI, "Unable to connect to '" & Trim(LibraryURL) & "'. " & connectionHelp, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "DoesPageContainValidData()", "Unable to connect to '" & Trim(LibraryURL) & "'. Invalid library URL.")
                                    LibExists = False
                                End If

                            Case "List Visits"
                                If UriTextFormatter.ValidationRules.DoesSharePointListExist(LibraryURL, False, True) Then
                                    LibExists = True
                                Else
                                    LibExists = False
                                End If
                            Case "List Item Metadata"
                                If UriTextFormatter.ValidationRules.DoesSharePointListExist(LibraryURL, False, True) Then
                                    LibExists = True
                                Else
                                    LibExists = False
                                End If

                            Case Else
                                If UriTextFormatter.ValidationRules.DoesSharePointListExist(LibraryURL, False, True) Then
                                    LibExists = True
                                Else
                                    LibExists = False
                                End If
                        End Select
                    ' Scope levels 1 and 2 need only a valid site URL.
                    Case Else
                        If UriTextFormatter.ValidationRules.ValidateSPurl(Trim(System.Web.HttpUtility.UrlDecode(ListUrlComboBox.Text)), False, True, Nothing) = True Then
                            LibExists = True
                        Else
                            LibExists = False
                        End If
                End Select
            Else : LibExists = True
            End If
            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Exit Function
            End If

            ' Report-specific requirements are applied only when the existence check passed.
            If LibExists = True Then
                Select Case nodeData.Label
                    Case "Audit Visited Items", "Audit Updated Items", "Audit Copied Items", "Audit Renamed Items",
                    "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed",
                    "Audit Group Member Changes", "Audit Created Items", "Audit Item Actions"
                        ' Audit reports need audit settings configured on the URL for this report
                        ' label.
                        If UriTextFormatter.ValidationRules.DoesListHasSharePointAuditSettings(ListUrlComboBox.Text, nodeData.Label) Then
                            LibExists = True
                        Else
                            MessageBox.Show(processStatusUpdater.UpdaterUI, "Audit settings is not configured for the given URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            LibExists = False
                        End If
                    Case "List Item Metadata"
                        ' A name is required only while MetadataPanel is enabled, which happens in
                        ' single-list scope for the metadata report; SelectedIndex 0 means a view
                        ' and 1 a content type.
                        If MetadataPanel.Enabled = True Then
                            If MetadataFormatComboBox.SelectedIndex = 1 Then
                                If MetadataNameComboBox.Text = "" Then
                                    LibExists = False
                                    MessageBox.Show(processStatusUpdater.UpdaterUI, "Please specify content type name.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Else : LibExists = True
                                End If
                            End If
                            If MetadataFormatComboBox.SelectedIndex = 0 Then
                                If MetadataNameComboBox.Text = "" Then
                                    LibExists = False
                                    MessageBox.Show(processStatusUpdater.UpdaterUI, "Please specify view name.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Else : LibExists = True
                                End If
                            End If
                        End If

                    Case "Effective Permissions of lists", "Effective Permissions of list items"
                        ' Single-list scope (level 3) needs the list to exist and the site scopes
                        ' need a valid site URL. Example: at level 2 with a valid site URL the
                        ' list flag is 0 and the web flag is 1, so the Or gives 1 and the check
                        ' passes.
                        Dim ifEffectivepermisionList As Integer = If(nodeData.Level = 3 AndAlso UriTextFormatter.ValidationRules.DoesSharePointListExist(ListUrlComboBox.Text, False, True) = True, 1, 0)
                        Dim ifEffectivepermisionWeb As Integer = If(nodeData.Level = 3 OrElse UriTextFormatter.ValidationRules.ValidateSPurl(ListUrlComboBox.Text, False, False, Nothing) = False, 0, 1)
                        If (ifEffectivepermisionList Or ifEffectivepermisionWeb) <> 0 Then
                            LibExists = True
                            ' Choosing specific users also requires at least one entry in
                            ' UsersListBox.
                            If SelectedUsersRadioButton.Checked = True Then
                                If UsersListBox.Items.Count = 0 Then
                                    MessageBox.Show(processStatusUpdater.UpdaterUI, "Please load and select users/groups.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    LibExists = False
                                End If
                            End If
                        Else : LibExists = False
                        End If
                    Case Else
                        LibExists = True
                End Select
            End If
            If processStatusUpdater.IsCancelRequested Then
                processStatusUpdater.CancelProcess()
                Exit Function
            End If
            ' Final existence check for single-list scope, run even when every earlier stage
            ' passed.
            If LibExists = True AndAlso ConnectedListOnlyRadioButton.Checked = True Then
                LibExists = UriTextFormatter.ValidationRules.DoesSharePointListExist(Me.ListUrlComboBox.Text, False, True)
            End If

            Return LibExists
        Catch ex As Exception
            ' The Catch logs and falls through to End Function, which returns False.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "ValidateDoesPageContainValidData()", Err.Number & vbTab & Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Writes the page's choices into nodeData in the formats the constructor reads back: the
    ''' decoded URL in Key, the list type in Description, the metadata format and name in Source and
    ''' Category, and the user selection in Target.
    ''' </summary>
    Public Overrides Sub SavePageSettings()
        MyBase.SavePageSettings()
        nodeData.Key = System.Web.HttpUtility.UrlDecode(ListUrlComboBox.Text)
        nodeData.Description = ListTypeComboBox.Text
        ' Index 0 saves a view, with "Default" for a blank name; index 1 saves a content type;
        ' with no selection (-1) Source and Category are left as they were.
        If MetadataFormatComboBox.SelectedIndex = 0 Then
            If MetadataNameComboBox.Text = "" Then
                nodeData.Category = "Default"
                nodeData.Source = "View"
            Else
                nodeData.Category = MetadataNameComboBox.Text
                nodeData.Source = "View"
            End If
        ElseIf MetadataFormatComboBox.SelectedIndex = 1 Then
            nodeData.Category = MetadataNameComboBox.Text
            nodeData.Source = "ContentType"
        End If
        ' Users are saved only when UserSelectionPanel is visible, which textBlocksUpdationHandler
        ' arranges for the two permission reports.
        If UserSelectionPanel.Visible = True Then
            Dim uservalues As String = ""
            If AllUsersRadioButton.Checked = True Then
                ' Target is filled only if blank; AllUsersRadioButton_CheckedChanged sets the
                ' all-users text whenever that button changes.
                If nodeData.Target = "" Then
                    nodeData.Target = "All users/groups in the site collection"
                End If
            End If
            If SelectedUsersRadioButton.Checked = True Then
                If UsersListBox.Items.Count = 0 Then
                Else
                    ' Each login is appended after a ';' and the leading ';' is then trimmed: "a"
                    ' then "b" give ";a", ";a;b" and finally "a;b", the form the constructor
                    ' splits. An empty list leaves Target unchanged.
                    For Each user As String In UsersListBox.Items
                        uservalues = String.Format("{0};{1}", uservalues, user)
                    Next
                    If uservalues = "" Then
                    Else
                        uservalues = uservalues.TrimStart(";"c)
                    End If
                    nodeData.Target = uservalues
                End If
            End If


        End If

    End Sub
#Region "Checked changed scripts"

    ''' <summary>
    ''' Runs when any scope button changes, checked or unchecked, and maps the checked one to
    ''' nodeData.Level: 1 for sub-sites, 2 for the connected site, 3 for a single list. Single-list
    ''' scope disables the list-type panel and enables the metadata panel only for the metadata
    ''' report.
    ''' </summary>
    Private Sub OptConnectedListOnly_CheckedChanged(sender As Object, e As EventArgs) Handles AllListsSubSitesRadioButton.CheckedChanged, AllListsConnectedSiteRadioButton.CheckedChanged, ConnectedListOnlyRadioButton.CheckedChanged
        If AllListsSubSitesRadioButton.Checked = True Then
            nodeData.Level = 1
            ListUrlExampleLabel.Text = "e.g. http://Server Name/Site Name"
            ListTypePanel.Enabled = True
            MetadataPanel.Enabled = False

        ElseIf AllListsConnectedSiteRadioButton.Checked = True Then
            nodeData.Level = 2
            ListUrlExampleLabel.Text = "e.g. http://Server Name/Site Name"
            ListTypePanel.Enabled = True
            MetadataPanel.Enabled = False

        ElseIf ConnectedListOnlyRadioButton.Checked = True Then
            nodeData.Level = 3
            ListUrlExampleLabel.Text = "e.g. http://Server Name/Site Name/List Name"
            ListTypePanel.Enabled = False
            If Common.GReportName = "List Item Metadata" Then
                MetadataPanel.Enabled = True
            Else : MetadataPanel.Enabled = False
            End If
        End If
        ' Any scope change forces the URL existence check on the next validation.
        isUrlChanged = True
        ' textBlocksUpdationHandler skips its reset of list type, metadata and scope controls
        ' while ScheduleEnabled is True, so this scope choice survives later displays.
        DatabaseManager.ScheduleEnabled = True
        ' Recent URLs are stored per scope ("List" or "Site"), so the combo is refilled for the
        ' new one.
        LoadMostRecentUrls()
    End Sub


    ''' <summary>
    ''' Fills ListTypeComboBox with the site's list template names, headed by "All", but only when
    ''' the combo already has text and the full page validation passes. Through On Error GoTo and
    ''' Resume Next, a failing statement is logged and execution continues at the next statement.
    ''' </summary>
    Private Sub cmdListTypes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles GetListTypesButton.Click
        On Error GoTo err
        Dim listSite As SPSite = Nothing
        Dim wb As SPWeb = Nothing
        Me.Cursor = Cursors.WaitCursor
        If ListTypeComboBox.Text <> "" Then
            ' This runs the whole validation process, including its URL checks and the recent-URL
            ' update.
            If Me.DoesPageContainValidData5 Then
                If Me.ListTypeComboBox.Items.Count > 0 Then
                    ListTypeComboBox.Items.Clear()
                End If
                Dim webUrl As String = System.Web.HttpUtility.UrlDecode(ListUrlComboBox.Text)
                Dim clListTemplate As SPListTemplate
                Dim clListTemplateCollection As SPListTemplateCollection
                listSite = New SPSite(webUrl)
                wb = listSite.OpenWeb()
                clListTemplateCollection = wb.ListTemplates
                Me.ListTypeComboBox.Items.Add("All")
                For Each clListTemplate In clListTemplateCollection
                    ' Library-only reports offer only document and picture library templates; the
                    ' others offer every template except the list template, site template and Web
                    ' Part catalogs.
                    If Me.ListReportNameLabel.Text.EndsWith("(Library only)") Then
                        If clListTemplate.Type = SPListTemplateType.DocumentLibrary Or clListTemplate.Type = SPListTemplateType.PictureLibrary Then
                            Me.ListTypeComboBox.Items.Add(clListTemplate.Name)
                        End If
                    Else
                        If Not clListTemplate.Type = SPListTemplateType.ListTemplateCatalog And Not clListTemplate.Type = SPListTemplateType.WebTemplateCatalog And Not clListTemplate.Type = SPListTemplateType.WebPartCatalog Then
                            Me.ListTypeComboBox.Items.Add(clListTemplate.Name)
                        End If
                    End If
                Next
                ' Index 0 is the "All" entry added before the loop.
                Me.ListTypeComboBox.SelectedIndex = 0
                If Not wb Is Nothing Then
                    wb.Close()
                    wb.Dispose()
                    wb = Nothing
                End If
            End If
        End If
        Me.Cursor = Cursors.Default
        ' wb is set to Nothing after its first disposal, so this check disposes it only when that
        ' block was skipped; listSite is disposed only here.
        If Not wb Is Nothing Then
            wb.Dispose()
            wb = Nothing
        End If
        If Not listSite Is Nothing Then
            listSite.Dispose()
            listSite = Nothing
        End If
        Exit Sub
err:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "cmdListTypes_Click()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub
#End Region
    ''' <summary>
    ''' Shows the browse dialog kept by BrowserDialogSessionManager for this node; on OK the chosen
    ''' target is added to the combo and made its text. isUrlChanged is cleared, so
    ''' ValidatePageInputs skips the existence check by level for this pick, while the URL-form
    ''' checks still run.
    ''' </summary>
    Private Sub cmdBrowseList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseListButton.Click
        Dim popupBrowseListURL As ConnectForm = BrowserDialogSessionManager.GetInstance(nodeData)
        popupBrowseListURL.CallingPage = Me
        popupBrowseListURL.ShowDialog()
        If popupBrowseListURL.DialogResult = DialogResult.OK Then
            ListUrlComboBox.Items.Add(popupBrowseListURL.SelectedTarget)
            If ListUrlComboBox.Items.Count > 0 Then
                ' Text is cleared first so that setting SelectedText inserts the target as the
                ' whole text instead of replacing only a selected part.
                ListUrlComboBox.Text = ""
                ListUrlComboBox.SelectedText = popupBrowseListURL.SelectedTarget
            End If
            isUrlChanged = False
        End If
    End Sub
    ''' <summary>
    ''' Runs on every BeforeDisplay: clears errors, rebuilds the date-range choices, restores the
    ''' saved range, shows the date panel only for date-based reports, and while
    ''' DatabaseManager.ScheduleEnabled is False resets the list-type, metadata and scope controls
    ''' from the report label and the shared Common URL and scope.
    ''' </summary>
    Private Sub textBlocksUpdationHandler(ByVal obj As ReportPageBase)
        ValidationErrorProvider.Clear()
        ' Custom dates default to the last 30 days ending today; a restored Custom Date range
        ' below overrides them.
        StartDatePicker.Value = DateAdd(DateInterval.Day, -30, Date.Today)
        EndDatePicker.Value = Date.Today
        ' The monthly usage report gets week and month choices, with SelectedIndex 3 being "Last N
        ' Days"; other reports get six choices, which do not include "Last N Weeks" or "Last N
        ' Months".
        If Common.GSelectedReportNode.Text = "List Hits - Monthly Usage" Then
            DateRangeComboBox.Items.Clear()
            DateRangeComboBox.Items.Add("This Week")
            DateRangeComboBox.Items.Add("Last Week")
            DateRangeComboBox.Items.Add("Last N Weeks")
            DateRangeComboBox.Items.Add("Last N Days")
            DateRangeComboBox.Items.Add("This Month")
            DateRangeComboBox.Items.Add("Last Month")
            DateRangeComboBox.Items.Add("Last N Months")
            DateRangeComboBox.Items.Add("Custom Date")
            DateRangeComboBox.SelectedIndex = 3
        Else
            DateRangeComboBox.Items.Clear()
            DateRangeComboBox.Items.Add("Today")
            DateRangeComboBox.Items.Add("Yesterday")
            DateRangeComboBox.Items.Add("This Week")
            DateRangeComboBox.Items.Add("Last Week")
            DateRangeComboBox.Items.Add("Last N Days")
            DateRangeComboBox.Items.Add("Custom Date")
        End If
        ' Same restore as in the constructor, except that a blank saved value and a different
        ' report both give "Last N Days".
        If String.Equals(Common.GReportName, nodeData.Label) Then
            If Common.CollectDataFor = "" Then
                DateRangeComboBox.Text = "Last N Days"
            ElseIf Common.CollectDataFor = "Last N Days" Then
                DateRangeComboBox.Text = "Last N Days"
                NumberOfDaysTextBox.Text = Common.ReportDays.ToString()
            ElseIf Common.CollectDataFor = "Last N Months" Then
                DateRangeComboBox.Text = "Last N Months"
                NumberOfDaysTextBox.Text = Common.ReportDays.ToString()
            ElseIf Common.CollectDataFor = "Last N Weeks" Then
                DateRangeComboBox.Text = "Last N Weeks"
                NumberOfDaysTextBox.Text = Common.ReportDays.ToString()
            ElseIf Common.CollectDataFor = "Custom Date" Then
                DateRangeComboBox.Text = "Custom Date"
                If (Common.ReportStartDate = Nothing Or Common.ReportEndDate = Nothing) Then
                    StartDatePicker.Value = DateAndTime.Now.Date.AddDays(-30)
                    EndDatePicker.Value = DateAndTime.Now.Date
                Else
                    StartDatePicker.Value = Common.ReportStartDate.Date
                    EndDatePicker.Value = Common.ReportEndDate.Date
                End If
            Else : DateRangeComboBox.Text = Common.CollectDataFor
            End If
        Else : DateRangeComboBox.Text = "Last N Days"
        End If

        Dim IsdatedaterangenecResports As Boolean
        ListReportNameLabel.Text = nodeData.Label
        Dim locReportName As String = ListReportNameLabel.Text
        ' The same ten names as N_DaysreqReports in ValidatePageInputs, plus any name containing
        ' "Audit", so the date panel is shown for the same reports whose date range is validated.
        Dim Generic_reports() As String = {"Checked Out Documents (Library only)", "List Hits", "List Hits - Monthly Usage", "List Visits", "Page Visits", "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"}
        IsdatedaterangenecResports = False
        Dim result As String
        For Each result In Generic_reports

            If result = locReportName Then
                IsdatedaterangenecResports = True
            End If
        Next
        If locReportName.Contains("Audit") Then
            IsdatedaterangenecResports = True
        End If

        ' The reset runs only while ScheduleEnabled is False; OptConnectedListOnly_CheckedChanged
        ' and cmbListURL_SelectedIndexChanged set it True.
        If DatabaseManager.ScheduleEnabled = False Then
            If nodeData.Description = "All" Or nodeData.Description = "" Or nodeData.Description Is Nothing Then
                ' A blank or "All" list type selects the first item.
                ListTypeComboBox.SelectedIndex = 0
            End If
            ' The format text restored from nodeData.Source picks the index: "ContentType" gives
            ' 1, anything else 0.
            If MetadataFormatComboBox.Text = "View" Then
                MetadataFormatComboBox.SelectedIndex = 0
            ElseIf MetadataFormatComboBox.Text = "ContentType" Then
                MetadataFormatComboBox.SelectedIndex = 1
            Else
                MetadataFormatComboBox.SelectedIndex = 0
            End If
            If MetadataNameComboBox.Text = "" Then
                MetadataNameComboBox.Text = "Default"
            End If
            ' Per report: the metadata report allows only single-list scope and shows its panel,
            ' the permission reports show the user panel, and every report starts in single-list
            ' scope.
            Select Case nodeData.Label
                Case "List Visits"
                    AllListsSubSitesRadioButton.Enabled = True

                    AllListsConnectedSiteRadioButton.Enabled = True

                    ConnectedListOnlyRadioButton.Checked = True
                    ConnectedListOnlyRadioButton.Enabled = True
                    MetadataPanel.Visible = False
                    UserSelectionPanel.Visible = False
                Case "List Item Metadata"
                    AllListsSubSitesRadioButton.Enabled = False
                    AllListsConnectedSiteRadioButton.Enabled = False
                    ConnectedListOnlyRadioButton.Checked = True
                    ConnectedListOnlyRadioButton.Enabled = True
                    ListTypePanel.Enabled = False
                    MetadataPanel.Enabled = True
                    MetadataPanel.Visible = True
                    UserSelectionPanel.Visible = False
                Case "Effective Permissions of lists", "Effective Permissions of list items"
                    AllListsSubSitesRadioButton.Enabled = True
                    AllListsConnectedSiteRadioButton.Enabled = True
                    ConnectedListOnlyRadioButton.Checked = True
                    ConnectedListOnlyRadioButton.Enabled = True
                    ListTypePanel.Enabled = False
                    MetadataPanel.Enabled = False
                    MetadataPanel.Visible = False
                    UserSelectionPanel.Visible = True
                    UserSelectionPanel.TabIndex = 7
                Case Else
                    AllListsSubSitesRadioButton.Checked = False
                    AllListsSubSitesRadioButton.Enabled = True
                    AllListsConnectedSiteRadioButton.Checked = False
                    AllListsConnectedSiteRadioButton.Enabled = True
                    ConnectedListOnlyRadioButton.Checked = True
                    ConnectedListOnlyRadioButton.Enabled = True
                    UserSelectionPanel.Visible = False
                    MetadataPanel.Visible = False
            End Select
            ' Level is set directly because checking a button that is already checked raises no
            ' CheckedChanged, so the scope handler may not have run.
            nodeData.Level = 3
            ' For list-category reports the shared Common URL and scope, compared without case,
            ' preset the page; a scope whose button is disabled clears the URL instead, as happens
            ' for both site scopes in the metadata report.
            If UCase(Common.GReportCategory) = "LIST" Then
                If Common.GReportURL <> "All" Then
                    ListUrlComboBox.Text = Common.GReportURL
                End If
                If Common.GReportScope <> "" Then
                    Select Case UCase(Common.GReportScope)
                        Case "CONNECTED LIST ONLY"
                            If ConnectedListOnlyRadioButton.Enabled = True Then
                                ConnectedListOnlyRadioButton.Checked = True
                            Else
                                ListUrlComboBox.Text = ""
                            End If
                        Case "ALL LISTS IN THE CONNECTED SITE"
                            If AllListsConnectedSiteRadioButton.Enabled = True Then
                                AllListsConnectedSiteRadioButton.Checked = True
                            Else
                                ListUrlComboBox.Text = ""
                            End If

                        Case "ALL LISTS IN THE CONNECTED SITE AND ITS SUB-SITES"
                            If AllListsSubSitesRadioButton.Enabled = True Then
                                AllListsSubSitesRadioButton.Checked = True
                            Else
                                ListUrlComboBox.Text = ""
                            End If
                    End Select
                End If

            End If
        End If
        ' Date-based reports show DateRangePanel and move OverallPanel down to y=72; the others
        ' hide it and place OverallPanel at y=38.
        If Not IsdatedaterangenecResports = True Then
            DateRangePanel.Visible = False
            OverallPanel.Location = New Point(1, 38)
        Else
            DateRangePanel.Visible = True
            OverallPanel.Location = New Point(1, 72)
        End If
        Try
            ' The ODBC notice appears only for reports where isIISLogBasedReport is True and the
            ' logging check returns False; any exception hides it and is logged.
            If CommonFunctions.isIISLogBasedReport(nodeData.Label) Then
                If CommonFunctions.checkODBCAndCustomLoggingEnabledOrNot() = False Then
                    OdbcPanel.Visible = True
                Else
                    OdbcPanel.Visible = False
                End If
            Else
                OdbcPanel.Visible = False
            End If
        Catch ex As Exception
            OdbcPanel.Visible = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "New()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Marks the URL as changed in the same way as a scope change, so the next validation checks
    ''' that it exists.
    ''' </summary>
    Private Sub cmbListURL_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        isUrlChanged = True
        DatabaseManager.ScheduleEnabled = True
    End Sub

    ''' <summary>
    ''' Both formats enable the name combo and clear its items, keeping the typed name. When a URL
    ''' is present, isMetadataRequested is set and, with str empty, StartProcess is called so that
    ''' ProcessStart runs GetMetadataViewOrContentType for the metadata report.
    ''' </summary>
    Private Sub metalevelcmbbx_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MetadataFormatComboBox.SelectedIndexChanged
        If MetadataFormatComboBox.SelectedIndex = 0 Then
            ViewNameLabel.Enabled = True
            ReloadMetadataButton.Visible = True
            MetadataNameComboBox.Enabled = True
            MetadataNameComboBox.Items.Clear()
            If MetadataNameComboBox.Text = "" Then
                MetadataNameComboBox.Text = ""
            End If
        ElseIf MetadataFormatComboBox.SelectedIndex = 1 Then
            ReloadMetadataButton.Visible = True
            ViewNameLabel.Enabled = True
            MetadataNameComboBox.Enabled = True
            MetadataNameComboBox.Items.Clear()
            If MetadataNameComboBox.Text = "" Then
                MetadataNameComboBox.Text = ""
            End If
        End If
        If ListUrlComboBox.Text <> "" Then
            Try
                isMetadataRequested = True
                Dim str As String = ""
                If String.IsNullOrEmpty(str) Then
                    processStatusUpdater.CanCancel = True
                    processStatusUpdater.StartProcess(Nothing, "Validating", Nothing)
                Else
                    TaskRunnerEvents.OnTaskRunnerMarquee(True)
                    GetMetadataViewOrContentType()
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "GetMetadataViewOrContenetTypeButton_Click()", ex.Message)
            End Try
        End If
    End Sub

#Region "User selection Panel"
    ''' <summary>
    ''' Same reload as a format change but without the URL check: ProcessStart runs
    ''' GetMetadataViewOrContentType for the metadata report, and for any other label runs
    ''' ValidatePageInputs and leaves isMetadataRequested set.
    ''' </summary>
    Private Sub GetMetadataViewOrContenetTypeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReloadMetadataButton.Click
        isMetadataRequested = True
        Try
            Dim str As String = ""
            If String.IsNullOrEmpty(str) Then
                processStatusUpdater.CanCancel = True
                processStatusUpdater.StartProcess(Nothing, "Validating", Nothing)
            Else
                TaskRunnerEvents.OnTaskRunnerMarquee(True)
                GetMetadataViewOrContentType()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "GetMetadataViewOrContenetTypeButton_Click()", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Finds the list whose root folder name matches the last URL segment, ignoring case. For
    ''' example, ".../Shared Documents" matches "Shared Documents". If nothing matches, metadataList keeps
    ''' its previous list.
    ''' </summary>
    Private Sub GetMetadataViewOrContentType()
        ' Declared outside the Try so that Finally can dispose it.
        Dim metadataSite As SPSite = Nothing
        Try
            ' Names are cleared first, so a failed load leaves the combo empty.
            MetadataNameComboBox.Items.Clear()
            MetadataNameComboBox.Text = ""
            UpdateProgressMessage("Loading...", 0)

            ' Loading needs a non-blank list type and URL, checked by
            ' DoesPageContainValidDataMetadataPanel, which shows its own messages.
            If ListTypeComboBox.Text <> "" Then
                If DoesPageContainValidDataMetadataPanel() = True Then

                    Dim webUrl As String
                    webUrl = String.Empty
                    webUrl = System.Web.HttpUtility.UrlDecode(ListUrlComboBox.Text)
                    metadataSite = New SPSite(webUrl)
                    web = metadataSite.OpenWeb()

                    Dim folderName As String
                    folderName = String.Empty
                    folderName = Mid(webUrl, InStrRev(webUrl, "/") + 1)


                    Dim lists As SPListCollection
                    lists = web.Lists
                    lists.IncludeRootFolder = True

                    Dim list As SPList

                    For Each list In lists
                        If String.Compare(list.RootFolder.Name, folderName, True) = 0 Then
                            ' Setting lists to Nothing does not stop the loop, which holds its own
                            ' enumerator; with several matches the last one wins.
                            lists = Nothing
                            metadataList = list
                        End If
                    Next

                    If UriTextFormatter.ValidationRules.DoesSharePointListExist(webUrl, False, True) Then
                        folderName = webUrl.Substring(webUrl.LastIndexOf("/") + 1)
                        Select Case MetadataFormatComboBox.SelectedIndex
                            Case 0
                                Dim aView As SPView
                                Dim aViews As SPViewCollection
                                ' A Nothing metadataList throws here and the Catch logs it.
                                aViews = metadataList.Views
                                For Each aView In aViews
                                    If Not aView.Title = "" Then
                                        MetadataNameComboBox.Items.Add(aView.Title)
                                    End If
                                    ' Every titled view is offered, and the default view's title
                                    ' becomes the text.
                                    If aView.DefaultView = True Then
                                        MetadataNameComboBox.Text = aView.Title
                                    End If
                                Next

                            Case 1
                                Dim aContentType As SPContentType
                                Dim aContentTypes As SPContentTypeCollection
                                aContentTypes = metadataList.ContentTypes
                                For Each aContentType In aContentTypes
                                    MetadataNameComboBox.Items.Add(aContentType.Name)
                                Next
                                ' The first content type becomes the text; a list with none throws
                                ' ArgumentOutOfRangeException, which the Catch logs.
                                MetadataNameComboBox.Text = MetadataNameComboBox.Items(0)
                        End Select
                    Else
                        MsgBox("Please enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "GetMetadataViewOrContentType()", ex.Message)
        Finally
            ' The shared web field is closed, disposed and cleared whatever happened, and the site
            ' is disposed as well.
            If Not web Is Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
            If Not metadataSite Is Nothing Then
                metadataSite.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the name combo's text equals a view title or a content type name of the
    ''' list matched by the URL's last segment. There is no Try, so errors opening the site, or a
    ''' Nothing metadataList, reach the caller.
    ''' </summary>
    Private Function IsViewOrContentTypeNameValid() As Boolean
        Dim webUrl As String = String.Empty
        webUrl = System.Web.HttpUtility.UrlDecode(ListUrlComboBox.Text)
        web = New SPSite(webUrl).OpenWeb()

        Dim folderName As String
        folderName = String.Empty
        folderName = Mid(webUrl, InStrRev(webUrl, "/") + 1)

        Dim lists As SPListCollection
        lists = web.Lists
        lists.IncludeRootFolder = True

        Dim list As SPList
        Dim aView As SPView
        Dim aContentType As SPContentType

        For Each list In lists
            If String.Compare(list.RootFolder.Name, folderName, True) = 0 Then
                lists = Nothing
                If Not web Is Nothing Then
                    web.Close()
                    web.Dispose()
                    web = Nothing
                End If
                metadataList = list
            End If
        Next

        Dim isFound As Boolean
        isFound = False
        ' Views and content types are both searched, whichever format is selected.
        For Each aView In metadataList.Views
            If aView.Title = MetadataNameComboBox.Text Then
                isFound = True
            End If
        Next
        For Each aContentType In metadataList.ContentTypes
            If aContentType.Name = MetadataNameComboBox.Text Then
                isFound = True
            End If
        Next
        Return isFound
    End Function

    ''' <summary>
    ''' Shows one message for a list type left blank while enabled and another for a blank URL,
    ''' returning False if either appears. Errors are logged and execution resumes at the next
    ''' statement.
    ''' </summary>
    Private Function DoesPageContainValidDataMetadataPanel() As Boolean
        On Error GoTo error1
        Dim returnvalue As Boolean = True
        Dim connectionHelp As String = "Please ensure the following:" & vbNewLine & vbNewLine & "- Valid library URL" & vbNewLine & "- Basic rights (View Pages, Browse Directories) are enabled for the corresponding web application" & vbNewLine & "- Currently logged on user account has basic rights (View Pages, Browse Directories) in the respective site" & vbNewLine & "- Currently logged on user account must be an Application Pool user account or must be a member of" & vbNewLine & "  Administrators group in SharePoint Server and Database Server"
        If ListTypeComboBox.Enabled = True And ListTypeComboBox.Text = "" Then
            Dim message As String = "Please choose a List type."
            MsgBox(message, MsgBoxStyle.Exclamation, Common.Product._shortName)
            returnvalue = False
        End If
        If Trim(ListUrlComboBox.Text) = "" Then
            Dim message As String = "Please select or enter a valid URL."
            MsgBox(message, MsgBoxStyle.Exclamation, Common.Product._shortName)
            returnvalue = False
        End If
        Return returnvalue
error1:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "validateForViewSettings()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' SPWeb shared by GetMetadataViewOrContentType and IsViewOrContentTypeNameValid; each assigns
    ''' it and disposes it.
    ''' </summary>
    Private web As SPWeb
    ''' <summary>
    ''' Returns the title of the last default view in metadataList, or "" if there is none. metadataList must already
    ''' be set.
    ''' </summary>
    Private Function GetDafaultView() As String
        Dim retVal As String = ""
        Dim Thisview As SPView
        For Each Thisview In metadataList.Views
            If Thisview.DefaultView = True Then
                retVal = Thisview.Title
            End If
        Next
        Return retVal
    End Function


    ''' <summary>
    ''' Enables user loading and the list, and also runs when the button is unchecked. Items are
    ''' joined into Target with no separator, e.g. "a" and "b" give "ab"; SavePageSettings rewrites
    ''' Target in the ';' form when it runs with this button checked and a non-empty list.
    ''' </summary>
    Private Sub SelectedUsers_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectedUsersRadioButton.CheckedChanged
        LoadUsersButton.Enabled = True
        UsersListBox.Enabled = True
        SelectionBackgroundPicture.Visible = False
        Dim UsersString As String = ""
        If UsersListBox.Items.Count > 0 Then
            For Each user As Object In UsersListBox.Items
                UsersString &= user.ToString()
            Next
            nodeData.Target = UsersString
            RemoveUserButton.Enabled = True

        End If

    End Sub


    ''' <summary>
    ''' Disables user editing and sets Target to the all-users text on every change, including when
    ''' this button is being unchecked.
    ''' </summary>
    Private Sub AllUsersRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AllUsersRadioButton.CheckedChanged
        LoadUsersButton.Enabled = False

        RemoveUserButton.Enabled = False
        SelectionBackgroundPicture.Visible = True
        nodeData.Target = "All users/groups in the site collection"

    End Sub


    ''' <summary>
    ''' Builds an empty table of seven string columns, passes it with the URL and scope level to
    ''' UserCollectionForm, and adds the logins it returns. The scope test uses the same level rule
    ''' as the permission check in ValidatePageInputs; when it fails nothing happens and no message
    ''' is shown.
    ''' </summary>
    Private Sub LoadUsersButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadUsersButton.Click
        On Error GoTo error1
        Dim dt As New DataTable
        If ListUrlComboBox.Text <> "" Then
            Dim Isscopelist As Integer = If(nodeData.Level = 3 AndAlso UriTextFormatter.ValidationRules.DoesSharePointListExist(ListUrlComboBox.Text, False, True) = True, 1, 0)
            Dim IsscopeWeb As Integer = If(nodeData.Level = 3 OrElse UriTextFormatter.ValidationRules.ValidateSPurl(ListUrlComboBox.Text, False, True, Nothing) = False, 0, 1)
            If (Isscopelist Or IsscopeWeb) <> 0 Then
                Dim dcolumn As DataColumn

                Dim cols(1) As DataColumn

                dcolumn = New DataColumn
                dcolumn.ColumnName = "Display Name"
                dcolumn.DataType = System.Type.GetType("System.String")
                dt.Columns.Add(dcolumn)

                dcolumn = New DataColumn
                dcolumn.ColumnName = "Login Name"

                dcolumn.DataType = System.Type.GetType("System.String")
                dt.Columns.Add(dcolumn)

                cols(0) = dcolumn

                dcolumn = New DataColumn
                dcolumn.ColumnName = "Account Type"
                dcolumn.DataType = System.Type.GetType("System.String")
                dt.Columns.Add(dcolumn)

                dcolumn = New DataColumn
                dcolumn.ColumnName = "First Name"
                dcolumn.DataType = System.Type.GetType("System.String")
                dt.Columns.Add(dcolumn)

                dcolumn = New DataColumn
                dcolumn.ColumnName = "Last Name"
                dcolumn.DataType = System.Type.GetType("System.String")
                dt.Columns.Add(dcolumn)

                dcolumn = New DataColumn
                dcolumn.ColumnName = "Department"
                dcolumn.DataType = System.Type.GetType("System.String")
                dt.Columns.Add(dcolumn)

                dcolumn = New DataColumn
                dcolumn.ColumnName = "Office"
                dcolumn.DataType = System.Type.GetType("System.String")
                dt.Columns.Add(dcolumn)


                ' cols(0) holds the "Login Name" column, so logins key the table.
                dt.PrimaryKey = cols

                Dim frm As New UserCollectionForm(ListUrlComboBox.Text, nodeData.Level, dt)
                frm.UsersDataGridView.Columns(0).Visible = False
                If frm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    Dim val As Integer
                    ' SelectedLogins is split on ';', skipping blanks and logins already listed.
                    ' Example: "a;b;;a" with "a" already listed adds only "b".
                    Dim arr() As String = Split(frm.SelectedLogins, ";")
                    For val = 0 To UBound(arr)
                        If (UsersListBox.Items.Contains(arr(val)) = False) Then
                            If (arr(val) <> "") Then
                                UsersListBox.Items.Add(arr(val))
                            End If
                        End If
                    Next
                End If
                frm.Dispose()
                If UsersListBox.Items.Count <> 0 Then
                    RemoveUserButton.Enabled = True
                Else : RemoveUserButton.Enabled = False
                End If
            End If
        Else : MessageBox.Show("Please select or enter a valid URL.", "SharePoint Farm Reporter", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        dt = Nothing
        Exit Sub
' Any error is logged and execution resumes at the next statement.
error1:
        ErrorLog.ActiveErrorLogWriter.WriteToLog( _
          "processStatusUpdater_ProcessStart", "processStatusUpdater_ProcessStart()", _
          Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Selected items are copied first because removing from Items while enumerating SelectedItems
    ''' would change the collection being enumerated. With nothing selected a message is shown, and
    ''' an empty list disables the button.
    ''' </summary>
    Private Sub RemoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveUserButton.Click
        Dim removeList As New List(Of String)
        If UsersListBox.SelectedItems.Count > 0 Then
            Dim item As String
            For Each item In UsersListBox.SelectedItems
                removeList.Add(item)
            Next
            For Each str As String In removeList
                UsersListBox.Items.Remove(str)
            Next
        Else : MessageBox.Show("Please select atleast one user/group from the list.", "SharePoint Farm Reporter", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        If UsersListBox.Items.Count = 0 Then
            RemoveUserButton.Enabled = False
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Shows the count box and its unit label for the three N-based ranges and the date pickers for
    ''' Custom Date, each panel filling its area; fixed ranges such as "Today" hide both panels.
    ''' </summary>
    Private Sub cmb_N_Days_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateRangeComboBox.SelectedIndexChanged
        DaysPanel.Visible = DateRangeComboBox.Text = "Last N Days" Or DateRangeComboBox.Text = "Last N Months" Or DateRangeComboBox.Text = "Last N Weeks"
        DaysLabel.Visible = DateRangeComboBox.Text = "Last N Days" Or DateRangeComboBox.Text = "Last N Months" Or DateRangeComboBox.Text = "Last N Weeks"
        NumberOfDaysTextBox.Visible = DateRangeComboBox.Text = "Last N Days" Or DateRangeComboBox.Text = "Last N Months" Or DateRangeComboBox.Text = "Last N Weeks"
        CustomDatePanel.Visible = DateRangeComboBox.Text = "Custom Date"

        ' Both panels are hidden before one is shown, so at most one is visible after this
        ' handler.
        DateForPanel.Visible = False
        CustomDatePanel.Visible = False
        If DateRangeComboBox.Text = "Last N Weeks" Then
            DaysLabel.Text = "weeks"
        ElseIf DateRangeComboBox.Text = "Last N Months" Then
            DaysLabel.Text = "months"
        ElseIf DateRangeComboBox.Text = "Last N Days" Then
            DaysLabel.Text = "days"
        End If
        If DateRangeComboBox.Text = "Last N Days" Or DateRangeComboBox.Text = "Last N Months" Or DateRangeComboBox.Text = "Last N Weeks" Then
            DateForPanel.Visible = True
            DateForPanel.Dock = DockStyle.Fill
        ElseIf DateRangeComboBox.Text = "Custom Date" Then
            CustomDatePanel.Visible = True

            CustomDatePanel.Dock = DockStyle.Fill
        End If
    End Sub

    Private Sub pnlOdbc_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)

    End Sub

    Private Sub NoOpHandler(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Private Sub LibraryPanel_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles LibraryPanel.Paint

    End Sub

#Region "Threading"
    ''' <summary>
    ''' Runs the work started by StartProcess. Metadata loading is chosen only for the metadata
    ''' report with a pending request, and the request flag is then cleared; otherwise
    ''' ValidatePageInputs runs and its result is kept for DoesPageContainValidData5.
    ''' </summary>
    Private Sub processStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles processStatusUpdater.ProcessStart
        If nodeData.Label = "List Item Metadata" AndAlso isMetadataRequested Then
            ' Cancellation is turned off as the work starts; ValidatePageInputs turns it back on
            ' and checks for it between stages.
            processStatusUpdater.CanCancel = False
            GetMetadataViewOrContentType()
            isMetadataRequested = False
        Else
            processStatusUpdater.CanCancel = False
            _IsPageContainValidData = Me.ValidatePageInputs()
        End If
    End Sub

    ''' <summary>
    ''' Exposes the task-runner event source; the setter discards its value.
    ''' </summary>
    Public Property TaskRunnerEvents() As TaskRunnerStatusUpdateEventSource
        Get
            Return _SchedulerStatusUpdateEventSource
        End Get
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)
            'Empty implementation
        End Set
    End Property


    ''' <summary>
    ''' A positive percent shows a determinate bar; zero or less switches to marquee style with the
    ''' message only. Each call in this class passes 0.
    ''' </summary>
    Private Sub UpdateProgressMessage(message As String, percent As Integer)
        Try
            If percent > 0 Then
                processStatusUpdater.MarqueeStyle = False
                processStatusUpdater.OnProcessStatusUpdate(message, percent)
            Else
                processStatusUpdater.MarqueeStyle = True
                processStatusUpdater.OnProcessStatusUpdate(message)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "UpdateProgressStatus()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows "Canceling..." and turns off further cancel requests.
    ''' </summary>
    Private Sub processStatusUpdater_ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles processStatusUpdater.ProcessCancel
        UpdateProgressMessage("Canceling...", 0)
        processStatusUpdater.CanCancel = False
        e.Cancel = False
    End Sub
#End Region

    ''' <summary>
    ''' Fills the URL combo with up to 20 recent URLs for the current scope, newest first: "List"
    ''' when single-list scope is checked, otherwise "Site", matching what DoesPageContainValidData5
    ''' stores. The previous items are replaced, and errors are logged.
    ''' </summary>
    Public Sub LoadMostRecentUrls()
        Try
            Dim scope As String = CStr(IIf(ConnectedListOnlyRadioButton.Checked, "List", "Site"))

            Dim recentUrls As IEnumerable(Of String)
            recentUrls = From info In MruMaintainer.MruUrls.AllUrls
                   Where info.Scope = scope
                   Order By info.Accessed Descending
                   Take 20
                   Select info.Url

            ListUrlComboBox.Items.Clear()
            ListUrlComboBox.Items.AddRange(recentUrls.ToArray())
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeUrlPage", "LoadMostRecentlyUsedUrlsIntoCombobox", ex.Message)
        End Try
    End Sub

End Class
