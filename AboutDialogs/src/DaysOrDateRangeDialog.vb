' Lets the user choose the period a report covers and writes that choice into the shared Common
' settings. The choice is a number of days back from today, a custom start and end date, or
' another preset from the range combo box. On load the dialog restores the previously stored
' choice. It also works out the report's maximum allowed look-back from the SharePoint site's
' creation date. The OK handler checks the input against that maximum before it sets
' Common.CollectDataFor, the day count or dates, and the option flags. The combo box handler keeps
' the visible panels and the form height in step with the current choice.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR

Public Class DaysOrDateRangeDialog


    ''' <summary>
    ''' Maximum number of days back a report may cover, as last computed by GetReportMaximumDays; it
    ''' starts at 0 and keeps its previous value when the report name matches no case or the lookup
    ''' throws.
    ''' </summary>
    Dim IReportmaxdays As Integer
    Dim SReportName As String = ""
    Dim SReportCollectDataFor As String = ""
    Dim ChangeOldvalue As Boolean = False
    ''' <summary>
    ''' Snapshot of the maximum from the first computation during load, so the Last N Days check in
    ''' cmdOK_Click also accepts values up to the limit as it stood when the dialog opened.
    ''' </summary>
    Dim firstLoadMaxDays As Integer
    ''' <summary>
    ''' Day count placed in the days box whenever Last N Days is restored on load or picked in the
    ''' combo box.
    ''' </summary>
    Dim IChangeLogRetentionDays As Integer

    ''' <summary>
    ''' Keeps the report name, which selects the maximum-days rule in GetReportMaximumDays, and the
    ''' retention day count used as the default days value.
    ''' </summary>
    Public Sub New(ByVal ReportName As String, ByVal reportMaxDays As Integer, ByVal _reportcollectdatafor As String, ByVal iLogRetention As Integer)
        ' This call is required by the designer.
        InitializeComponent()
        SReportName = ReportName
        SReportCollectDataFor = _reportcollectdatafor
        IChangeLogRetentionDays = iLogRetention
    End Sub

    Property StartDate() As DateTime
        Get
            Return StartDatePicker.Value
        End Get
        Set(ByVal value As DateTime)

        End Set
    End Property

    Property EndDate() As DateTime
        Get
            Return EndDatePicker.Value
        End Get
        Set(ByVal value As DateTime)

        End Set
    End Property

    ''' <summary>
    ''' Convert.ToInt16 throws FormatException for empty or non-numeric text and OverflowException
    ''' outside -32768 to 32767.
    ''' </summary>
    Property Days() As Integer
        Get
            Return System.Convert.ToInt16(DaysTextBox.Text)
        End Get
        Set(ByVal value As Integer)
            DaysTextBox.Text = value.ToString
        End Set
    End Property

    Private Sub ReportDaysorDateRangeDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ReportDaysorDateRangeDialog_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Defaults cover the 30 days ending today; the Custom Date branch below replaces them with
        ' the stored range.
        StartDatePicker.Value = DateAdd(DateInterval.Day, -30, Date.Today())

        EndDatePicker.Value = Date.Today()
        GetReportMaximumDays()
        firstLoadMaxDays = IReportmaxdays
        ' Panel visibility is first set from whatever text the combo box has before the stored
        ' choice is applied.
        If DateRangeComboBox.Text = "Last N Days" Then
            DaysPanel.Visible = True
        Else
            DaysPanel.Visible = False
        End If
        If DateRangeComboBox.Text = "Custom Date" Then
            DateRangePanel.Visible = True
        Else
            DateRangePanel.Visible = False
        End If
        ' Restores the last confirmed choice from Common; any value other than the two special
        ' ones is a preset written straight into the combo box text.
        If (Common.CollectDataFor = "Last N Days") Then
            DateRangeComboBox.Text = "Last N Days"
            DaysPanel.Visible = True
            ' The days box is refilled with the retention day count, not with the previously
            ' stored Common.ReportDays.
            DaysTextBox.Text = (IChangeLogRetentionDays).ToString
        ElseIf ((Common.CollectDataFor <> "Last N Days") And (Common.CollectDataFor <> "Custom Date")) Then
            DateRangeComboBox.Text = Common.CollectDataFor
        ElseIf Common.CollectDataFor = "Custom Date" Then
            StartDatePicker.Value = Common.ReportStartDate
            EndDatePicker.Value = Common.ReportEndDate
            DateRangeComboBox.Text = "Custom Date"
        End If
        ' Recomputed after the stored choice is applied. firstLoadMaxDays keeps the first
        ' result.
        GetReportMaximumDays()
        If DaysTextBox.CanFocus Then
            DaysTextBox.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Sets IReportmaxdays to the whole days between today and the creation date of the web at
    ''' Common.GReportURL, except for the Page Visits case below; names matching no case leave the
    ''' field unchanged.
    ''' </summary>
    Private Sub GetReportMaximumDays()

        Try

            Select Case SReportName
                Case "Site User Logon", "Checked Out Documents (Library only)", "List Hits", "List Visits"
                    Dim creationDate As DateTime
                    creationDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    ' Both sides are cut to dates, so a web created 10 days ago, at any time of
                    ' day, gives exactly 10.
                    IReportmaxdays = (DateTime.Now.Date - creationDate.Date).Days
                Case "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", "Audit Item Actions", "Audit Custom Events"
                    Dim creationDate As DateTime
                    creationDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    IReportmaxdays = (DateTime.Now.Date - creationDate.Date).Days
                Case "Site Hits Summary", "Site Visitors", "Site Usage Summary", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                    Dim creationDate As DateTime
                    creationDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    IReportmaxdays = (DateTime.Now.Date - creationDate.Date).Days
                Case "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes", "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed"
                    Dim creationDate As DateTime
                    creationDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    IReportmaxdays = (DateTime.Now.Date - creationDate.Date).Days
                Case "Page Visits"
                    ' Only Page Visits looks at the scope; at All web applications scope the date
                    ' comes from central administration instead of the report URL.
                    If Common.GReportScope = "All web applications" Then
                        Dim sAuthenticationType As String = ""
                        sAuthenticationType = Common.CheckUserPermissionInSharePoint()
                        If (sAuthenticationType = "") Then
                            Dim creationDate As DateTime
                            ' Opens the default-zone URL of the local central administration web
                            ' application; the Using blocks dispose the SPWeb and SPSite once its
                            ' creation date has been read.
                            Using osSite As New SPSite(SPAdministrationWebApplication.Local.GetResponseUri(SPUrlZone.[Default]).ToString())
                                Using osWeb As SPWeb = osSite.OpenWeb()
                                    creationDate = osWeb.Created()
                                End Using
                            End Using
                            IReportmaxdays = (DateTime.Now.Date - creationDate.Date).Days
                        Else
                            ' Any non-empty result from the permission check skips the central
                            ' administration lookup and uses a fixed limit of 1000 days.
                            IReportmaxdays = 1000

                        End If
                    Else
                        Dim creationDate As DateTime
                        creationDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                        IReportmaxdays = (DateTime.Now.Date - creationDate.Date).Days
                    End If
                Case "Last Deleted Items", "Newly Added Items", "Last Modified Items", "List Activity", "Site Activity"
                    Dim creationDate As DateTime
                    creationDate = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                    IReportmaxdays = (DateTime.Now.Date - creationDate.Date).Days
            End Select

        Catch ex As Exception
            ' Failures are logged and swallowed, so callers go on with whatever value
            ' IReportmaxdays already held.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportdaysAndDateRangeDlg", "GetReportMaximumDays()", ex.Message)
        End Try
    End Sub

#Region "Controls"

    ''' <summary>
    ''' Closes without setting DialogResult, so a modally shown dialog reports Cancel to its caller.
    ''' </summary>
    Private Sub CloseDailogBox(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' An unset ReportStartDate, which cmdOK_Click stores for Last N Days, is matched against
        ' the minimum date value and means the days option is in use.
        If Common.ReportStartDate = DateTime.MinValue Then
            Common.ReportDaysOptionSelected = True

        Else
            Common.IsReportDaysDateRangeChanged = True
            Common.ReportDaysOptionSelected = False
        End If
        Me.Close()
    End Sub

    Private Sub label2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Keeps both panels in step with the selection; only one of them can be visible at a time.
    ''' </summary>
    Private Sub cmbGenericDateRange_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateRangeComboBox.SelectedIndexChanged
        If DateRangeComboBox.Text = "Last N Days" Then
            DaysPanel.Visible = True
        Else
            DaysPanel.Visible = False
        End If
        If DateRangeComboBox.Text = "Custom Date" Then
            DateRangePanel.Visible = True
        Else
            DateRangePanel.Visible = False
        End If
        If DateRangeComboBox.Text = "Last N Days" Then
            ' Picking Last N Days overwrites anything typed in the days box with the retention day
            ' count.
            DaysTextBox.Text = CStr(IChangeLogRetentionDays)
        End If

        If (DateRangeComboBox.Text = "Custom Date") Then
            ' The taller layout leaves room for the date pickers; every other choice shrinks the
            ' form and moves the buttons up beside the days panel.
            Me.Height = 178
            ButtonPanel.Location = New System.Drawing.Point(0, 114)
        Else
            Me.Height = 115
            ButtonPanel.Location = New System.Drawing.Point(0, 53)
        End If


    End Sub

    ''' <summary>
    ''' Checks the choice in a fixed order and stops at the first message shown, leaving the dialog
    ''' open; only a full pass stores the choice in Common, sets DialogResult to OK and closes.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Dim iDay As Integer
        Dim reportStartDate As DateTime
        Dim repordEnDdate As DateTime


        Try

            ' And evaluates both operands, so TryParse always runs; text such as "abc" in Last N
            ' Days mode is cleared and the click ends here.
            If Not Int32.TryParse(DaysTextBox.Text, iDay) And DateRangeComboBox.Text = "Last N Days" Then

                MessageBox.Show("Enter a valid number in 'days' field", Pelvera.PELMEDOR.Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Information)
                DaysTextBox.Text = ""
                Exit Sub
            End If

            If DateRangeComboBox.Text = "Last N Days" Then

                If DaysTextBox.Text <> "" Then
                    If (System.Convert.ToInt32(DaysTextBox.Text) = 0) Then
                        MessageBox.Show("Please enter a value greater than 0 ", Pelvera.PELMEDOR.Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Information)
                        DaysTextBox.Text = ""
                    End If
                Else
                    MessageBox.Show("Enter a valid number in 'days' field", Pelvera.PELMEDOR.Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' A negative value is reset to 30 without exiting, so 30 then goes through the
                ' maximum check and, if it passes, is saved.
                If System.Convert.ToInt32(DaysTextBox.Text) < 0 Then
                    MessageBox.Show("Please enter a value greater than 0 ", Pelvera.PELMEDOR.Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Information)
                    DaysTextBox.Text = "30"
                    DaysTextBox.Focus()
                End If
            End If

            If DateRangeComboBox.Text = "Last N Days" Then
                ' Recomputed on each click, because the limit grows by one as each day passes
                ' while the dialog is open.
                GetReportMaximumDays()
                ' A value is refused only when it exceeds both limits; with 45 at load and 46 now,
                ' 46 is accepted, while 50 is refused and replaced by 45.
                If (Val(Me.DaysTextBox.Text) > IReportmaxdays And Val(Me.DaysTextBox.Text) > firstLoadMaxDays) Then
                    ' List Transaction skips the refusal here and matches no message below, so it
                    ' reaches the ReportDays assignment even when over the limit.
                    If Not (SReportName = "List Activity" Or SReportName = "List Transaction" Or SReportName = "Newly Added Items" Or SReportName = "Last Modified Items" Or SReportName = "Last Deleted Items" Or SReportName = "Site Activity") Then

                        MessageBox.Show("Please enter a value less than or equal to " & firstLoadMaxDays & ".", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        DaysTextBox.Text = firstLoadMaxDays.ToString
                        Exit Sub
                    Else
                        If (SReportName = "Newly Added Items" Or SReportName = "Last Modified Items" Or SReportName = "Last Deleted Items" Or SReportName = "List Activity" Or SReportName = "Site Activity") Then

                            MessageBox.Show("As per the Change Log configuration, " & SReportName & " report can be generated for " & firstLoadMaxDays & " days only. Refer Change Log Reports help section for more information.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                            DaysTextBox.Text = firstLoadMaxDays.ToString
                            Exit Sub

                        End If

                        ' Convert.ToInt16 overflows above 32767; the Catch then logs the error and
                        ' the dialog stays open.
                        Common.ReportDays = System.Convert.ToInt16(DaysTextBox.Text)
                    End If
                Else
                    Common.ReportDays = System.Convert.ToInt16(DaysTextBox.Text)

                End If


                Common.CollectDataFor = DateRangeComboBox.Text
            Else
                If DateRangeComboBox.Text = "Custom Date" Then
                    Dim startDate As DateTime
                    Dim endDate As DateTime

                    startDate = StartDatePicker.Value.Date
                    endDate = EndDatePicker.Value.Date

                    ' Uses the limit from the last computation, not a fresh one; with a limit of
                    ' 45, a start 46 days ago is refused and one exactly 45 days ago is accepted.
                    If startDate < DateAdd(DateInterval.Day, (-IReportmaxdays), Date.Today()) Then
                        If (SReportName = "Newly Added Items" Or SReportName = "Last Modified Items" Or SReportName = "Last Deleted Items" Or SReportName = "List Activity" Or SReportName = "Site Activity") Then

                            MessageBox.Show("As per the change log configuration, " & SReportName & " report can be generated from " & Now.AddDays(-IReportmaxdays).Date & " only. Refer change log reports help section for more information.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit Sub
                        Else
                            MessageBox.Show("Start date should be greater than " & DateAdd(DateInterval.Day, (-IReportmaxdays), Date.Today()), Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                            Exit Sub
                        End If
                    End If

                    ' Together with the check above, the start must lie between today minus the
                    ' limit and today, inclusive.
                    If startDate > Date.Today() Then
                        MessageBox.Show("Start date should not exceed today's date.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub

                    End If

                    If endDate < DateAdd(DateInterval.Day, (-IReportmaxdays), Date.Today()) Then
                        MessageBox.Show("End Date should be greater than " & DateAdd(DateInterval.Day, (-IReportmaxdays), Date.Today()), Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub

                    End If

                    If endDate > Date.Today() Then
                        MessageBox.Show("End date should not exceed today's date.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub

                    End If

                    ' Runs last, after both dates are known to be inside the allowed window, so
                    ' equal start and end dates give a one-day range.
                    If endDate < startDate Then
                        MessageBox.Show("End date should be greater than or equal to start date.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                    Common.CollectDataFor = "Custom Date"
                Else
                    ' Other presets need no validation and are stored by their combo box text.
                    Common.CollectDataFor = DateRangeComboBox.Text
                End If
            End If

            ' Last N Days sets both flags to True; Custom Date sets only the generic flag; every
            ' other preset clears both.
            If DateRangeComboBox.Text = "Custom Date" Then
                Common.ReportGenericdaterangeOptionSelected = True
            Else
                Common.ReportGenericdaterangeOptionSelected = False
            End If

            If DateRangeComboBox.Text = "Last N Days" Then
                Common.ReportDaysOptionSelected = True
                Common.ReportGenericdaterangeOptionSelected = True
            Else
                Common.ReportDaysOptionSelected = False
            End If
            Common.IsReportDaysDateRangeChanged = True
            ' Days mode clears the stored dates to Nothing, which for DateTime is
            ' DateTime.MinValue, the value CloseDailogBox tests for; any other mode resets
            ' ReportDays to 30.
            If Common.ReportDaysOptionSelected Then
                Common.ReportStartDate = Nothing
                Common.ReportEndDate = Nothing

            Else
                Common.ReportDays = 30

            End If
            ' OK is set before Close so that a modal caller can tell a confirmed choice from a
            ' cancelled one.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception
            ' Any exception in the checks or conversions is logged, and the dialog stays open with
            ' no result set.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportdaysAndDateRangeDlg", "cmdOK_Click()", ex.Message)
        End Try

    End Sub


#End Region

End Class
