''' <summary>
''' The task manager and database maintenance of the main window (AboutDialogs): MainForm3 with the
''' scheduler stand-in (SPFR_SCHEDULER_DIR), Run Now through RunAsForm, the task status window over
''' TaskHistory.xml, the truncation done when the main window closes, and the table maintenance
''' window (ReportSelection DatabaseTablesForm) against the SQL Server stand-in. Dialogs are answered as a user
''' would, while the click that opens them runs.
''' </summary>
Public Class TaskManagerTests
    ''' <summary>
    ''' This root is separate from the one SettingsTests uses, so the two classes' settings files
    ''' and job folders do not mix.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-taskmanager-tests")
    Private Shared ReadOnly SqlUser As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_USER"), "spfr")
    Private Shared ReadOnly SqlPassword As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "spfr")
    Private ReadOnly bin As String = Path.GetDirectoryName(New Uri(GetType(TaskManagerTests).Assembly.CodeBase).LocalPath)
    Private ReadOnly settings As String
    ''' <summary>
    ''' The first eight hex digits of a new GUID, for example "Task3f9a0c1e", give each test its own
    ''' task name. The constructor never clears the settings folder, so this keeps task rows, job
    ''' files, history folders and database tables from earlier tests apart. The name contains only
    ''' letters and digits, so it is later put unescaped into filter strings and bracketed table
    ''' names.
    ''' </summary>
    Private ReadOnly taskName As String = "Task" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New()
        Common.CommonApplicationPath = Path.Combine(Root, "Pelvera", "SharePoint Farm Reporter")
        Common.CommonAppDataPath = Path.Combine(Root, "SharePoint Farm Reporter")
        settings = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings")
        Directory.CreateDirectory(Common.CommonApplicationPath)
        Directory.CreateDirectory(settings)
        ' Job files are then expected under Root\jobs, named after the task with ".job" appended.
        Environment.SetEnvironmentVariable("SPFR_SCHEDULER_DIR", Path.Combine(Root, "jobs"))
        ' TaskTableName is shared state that persists between tests, so it is cleared before each
        ' one.
        Common.TaskTableName = ""
        Common.InitializeApplicationInfo()
    End Sub

    ''' <summary>Saves a task as the task wizard's last page does (TaskProperties.xml).</summary>
    Private Sub SaveTask()
        ' The task name is passed in through ReportManager.LastStatusMessage before the save. The
        ' next test step finds it in the task tree under that name.
        ReportManager.LastStatusMessage = taskName
        Assert.True(DatabaseManager.SaveTaskProperties(False))
    End Sub

    <Fact>
    Public Sub TaskIsListedScheduledAndDeleted()
        SaveTask()
        Using manager As New MainForm3()
            ' The manager fills TreeTasks when it is constructed, so a task saved beforehand must
            ' already be listed.
            Assert.Contains(taskName, manager.TreeTasks.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            ScheduleTaskManager.CreateScheduleTask(taskName)
            ScheduleTaskManager.RecreateWindowsTask(taskName, False, True, "")
            Dim job As String = Path.Combine(Root, "jobs", taskName & ".job")
            Assert.Contains("SharePointFarmReporterTaskRunner.exe", File.ReadAllText(job))
            ' The scheduled job's command ends with the quoted task name and "0". The Run Now test
            ' below expects "1" in that position for a launch started by hand.
            Assert.Contains("""" & taskName & """ ""0""", File.ReadAllText(job))

            ' Deleting a task has to remove it in three places: the job file, the tree node and
            ' the names that DatabaseManager.GetTaskNames returns.
            manager.DeleteTask(taskName)
            Assert.False(File.Exists(job))
            Assert.DoesNotContain(taskName, manager.TreeTasks.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.DoesNotContain(taskName, DatabaseManager.GetTaskNames())
        End Using
    End Sub

    <Fact>
    Public Sub ShowActionsPaneBringsBackTheHiddenPane()
        ' The task manager window the main window's menu reaches (My.Forms.MainForm3).
        Dim myProject As Type = GetType(MainForm3).Assembly.GetType("AboutDialogs.My.MyProject")
        Dim forms As Object = myProject.GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Using manager As MainForm3 = CType(forms.GetType().GetProperty("MainForm3", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(forms), MainForm3)
            manager.Show()
            CType(manager.ActionsPane.Controls("HideActionsPaneButton"), Button).PerformClick()
            Assert.False(manager.ActionsPane.Visible)
            Using main As New MainForm2()
                ' The handler runs against a MainForm2 that is disposed right afterwards. Its
                ' effect is only checked on the default MainForm3 instance.
                main.GetType().GetMethod("ShowActionsPaneToolStripMenuItem_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(main, New Object() {main, EventArgs.Empty})
            End Using
            Assert.True(manager.ActionsPane.Visible)
            Assert.Equal(DockStyle.Left, manager.NavigationPanel.Dock)
        End Using
    End Sub

    <Fact>
    Public Sub ModifyOpensTheTaskReportWithItsSettingsAndSavesThemInPlace()
        Dim exports As String = Directory.CreateDirectory(Path.Combine(Root, "exports-" & taskName)).FullName
        Const library As String = "http://localhost/Shared Documents"
        ' A custom report on Site Summary, as the custom report wizard saves it; the tree lists it
        ' as "<name> (Usage Reports)".
        Dim customReport As String = "Custom" & taskName
        Dim customReports As New DataSet()
        DataTableOperations.GetCustomReportFields(customReports.Tables.Add("CustomReportSettings"))
        ' An existing CustomReportSettings.xml is read first so that custom reports saved by other
        ' tests are kept when the file is written back.
        If File.Exists(Path.Combine(settings, "CustomReportSettings.xml")) Then customReports.ReadXml(Path.Combine(settings, "CustomReportSettings.xml"))
        ' The five values fill the columns positionally, in the order that GetCustomReportFields
        ' created them.
        customReports.Tables(0).Rows.Add(customReport, "", "Site Summary", "Web URL", "")
        customReports.WriteXml(Path.Combine(settings, "CustomReportSettings.xml"))
        ' A scheduled task with that report, as the task wizard's last page saves it.
        Dim saved As DataGridView = MainForm3.NewTaskGrid()
        saved.Rows.Add()
        For Each cell As String() In {({"ReportName", customReport}), ({"Scope", "Connected site only"}), ({"URL", "http://localhost/hr"}), ({"Days", "0"}),
                                      ({"DeliveryOption", "Export,Publish"}), ({"ExportPath", exports}), ({"ExportFormat", "CSV (Comma Delimited) (*.csv)"}),
                                      ({"PublishPath", library}), ({"PublishFormat", "Microsoft Excel (*.xlsx)"}), ({"PublishOption", "Overwrite"})}
            saved.Rows(0).Cells(cell(0)).Value = cell(1)
        Next
        ReportManager.ReportGrid = saved
        ReportManager.LastStatusMessage = taskName
        ' ReportGrid, LastStatusMessage and TaskWriteSucceeded are shared, so all three are set
        ' before WriteTaskDetailsToDatabase reads them.
        ReportManager.TaskWriteSucceeded = False
        Assert.True(ReportManager.WriteTaskDetailsToDatabase(1))
        ' The schedule starts at 06:30. The wizard's name page later shows that time, and the job
        ' file is read right after this call to keep as a reference.
        DatabaseManager.SetTaskScheduleDetails(taskName, taskName, New TaskScheduleInfo With {.Days = 1, .StartDate = "01/05/2026", .StartTime = "06:30"})
        Dim job As String = Path.Combine(Root, "jobs", taskName & ".job")
        Dim savedJob As String = File.ReadAllText(job)

        Using manager As New MainForm3()
            Using modify As ProgressForm = manager.ModifyTaskWizard(taskName)
                modify.Show()
                Dim wizard As WizardTypes.ContainerBase = modify.Wizard
                Dim tree As TreeView = Find(Of TreeView)(wizard.CurrentPage, "tvwReports")
                ' The custom report is listed under its name with " (Usage Reports)" appended.
                ' Selecting it is what lets the wizard move forward.
                tree.SelectedNode = FindNode(tree.Nodes, customReport & " (Usage Reports)")
                Assert.True(wizard.MoveTo(WizardTypes.MoveDirection.Forward))
                ' The scope page shows the task's saved URL.
                Dim urls As DataGridView = Find(Of DataGridView)(wizard.CurrentPage, "ScopeandURLGrid")
                ' The second column of the scope grid holds the URL.
                Assert.Contains("http://localhost/hr", urls.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(1).Value)))
                Assert.True(wizard.MoveTo(WizardTypes.MoveDirection.Forward))
                ' Two steps forward pass over a page that is not inspected and reach the delivery
                ' page.
                Assert.True(wizard.MoveTo(WizardTypes.MoveDirection.Forward))
                Assert.Equal(exports, Find(Of TextBox)(wizard.CurrentPage, "txtExportPath").Text)
                Assert.Equal(library, Find(Of TextBox)(wizard.CurrentPage, "txtPublishURL").Text)
                Assert.True(Find(Of RadioButton)(wizard.CurrentPage, "optOverwrite").Checked)
                ' Changing the export type here is what makes the saved Export Format read
                ' "Microsoft Excel (*.xlsx)" below, where "CSV (Comma Delimited) (*.csv)" was
                ' saved before.
                Find(Of ComboBox)(wizard.CurrentPage, "cmbExportFileType").SelectedIndex = 1
                Assert.True(wizard.MoveTo(WizardTypes.MoveDirection.Forward))
                Assert.Equal(taskName, Find(Of TextBox)(wizard.CurrentPage, "TaskNameBox").Text)
                ' The name page shows the task's schedule; left as it is, the job stays as it was.
                Assert.True(Find(Of CheckBox)(wizard.CurrentPage, "ScheduleCheckBox").Checked)
                Assert.Equal("06:30", Format(Find(Of DateTimePicker)(wizard.CurrentPage, "StartTimePicker").Value, "HH:mm"))
                Assert.True(wizard.MoveTo(WizardTypes.MoveDirection.Forward))
                ' Moving past the name page reaches the status page, which reports whether the
                ' task was saved.
                Assert.True(CType(wizard.CurrentPage, ReportStatusPage).Saved)
            End Using
        End Using
        ' TaskName is shared and is cleared once the wizard is done with it.
        DatabaseManager.TaskName = ""
        ' The schedule on the name page was left unchanged, so the job file must be identical,
        ' byte for byte, to the copy read before the wizard opened.
        Assert.Equal(savedJob, File.ReadAllText(job))
        ' The task keeps one row in each file, with the changed format.
        Dim exportSettings As New DataSet()
        exportSettings.ReadXml(Path.Combine(settings, "ReportExportSettings.xml"))
        Dim rows As DataRow() = exportSettings.Tables(0).Select("[Task Name] = '" & taskName & "'")
        ' Assert.Single returns the only match and fails on zero or several matches. This proves
        ' that modifying replaced the task's export row instead of adding a second one.
        Assert.Equal("Microsoft Excel (*.xlsx)", Assert.Single(rows)("Export Format"))
        Assert.Equal(library, rows(0)("Publish Path"))
        Dim reportSettings As New DataSet()
        reportSettings.ReadXml(Path.Combine(settings, "ReportSettings.xml"))
        Assert.Equal("http://localhost/hr", Assert.Single(reportSettings.Tables(0).Select("[Task Name] = '" & taskName & "'"))("URL"))
        ' GetTaskNames returns one string joined with "|". The two-argument Assert.Single checks
        ' that exactly one entry equals the task name.
        Assert.Single(Split(DatabaseManager.GetTaskNames(), "|"), taskName)
    End Sub

    <Fact>
    Public Sub RunNowWritesTheRunNowSettingsAndStartsTheRunner()
        ' Writes ServerSettings.xml for SQL authentication and starts the SqlServerStandIn process
        ' if nothing is listening on its port yet.
        SqlServerStandIn.Use(Root)
        SaveTask()
        Using manager As New MainForm3()
            ' The callback fills the run-as form that RunNow opens while the RunNow call below is
            ' still running.
            WhenShown(Of RunAsForm)(Sub(runAs)
                                        Find(Of TextBox)(runAs, "txtSPUserName").Text = "CONTOSO\reports"
                                        Find(Of TextBox)(runAs, "txtSPPassword").Text = "secret"
                                        Find(Of RadioButton)(runAs, "optSQLAuthentication").Checked = True
                                        Find(Of TextBox)(runAs, "txtSQLServerName").Text = SqlServerStandIn.ServerName
                                        Find(Of TextBox)(runAs, "txtSQLUserName").Text = SqlUser
                                        Find(Of TextBox)(runAs, "txtSQLPassword").Text = SqlPassword
                                        Find(Of Button)(runAs, "cmdOK").PerformClick()
                                    End Sub)
            Assert.True(manager.RunNow(taskName))
            Try
                Dim runNow As String = File.ReadAllText(Path.Combine(settings, "SharePoint Farm Reporter-" & taskName & "-RUNNOW.xml"))
                Assert.Contains(SqlServerStandIn.ServerName, runNow)
                Assert.Contains("SQL Authentication", runNow)
                ' The runner receives the quoted task name followed by "1", where the scheduled
                ' job's command has "0".
                Assert.Contains("""" & taskName & """ ""1""", manager.RunNowProcess.StartInfo.Arguments)
                Assert.EndsWith("SharePointFarmReporterTaskRunner.exe", manager.RunNowProcess.StartInfo.FileName)
            Finally
                ' The runner started by Run Now is killed in the Finally block, so it does not
                ' outlive the test even when an assertion fails.
                If Not manager.RunNowProcess.HasExited Then manager.RunNowProcess.Kill()
            End Try
        End Using
        ' The account is not this user's: its profile is made by the profile manager, and the
        ' stored SQL password of this user stays.
        Assert.Equal(SqlPassword, CType(ProfileManagerClass.GetNetworkCredential(SqlUser), Net.NetworkCredential).Password)
    End Sub

    <Fact>
    Public Sub TaskStatusListsTheHistoryAndRemovesARun()
        ' Formatting to whole seconds and parsing back drops the milliseconds. For example,
        ' 10:15:42.731 becomes 10:15:42, so the value written to XML and the folder name agree to
        ' the second.
        Dim started As Date = Date.Parse(Date.Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss"))
        ' The run folder uses dots in the time, as in "2026-01-05 10.15.42", because a colon is
        ' not allowed in a Windows path.
        Dim runFolder As String = Path.Combine(settings, "TaskHistory", taskName, started.ToString("yyyy-MM-dd HH.mm.ss"))
        Directory.CreateDirectory(runFolder)
        Dim history As New DataTable("TaskHistory")
        Call New DataSet().Tables.Add(history)
        DataTableOperations.GetTasksHistoryFields(history)
        Dim row As DataRow = history.NewRow()
        ' Start and end are two minutes apart, which the status grid has to show as "00:02:00" in
        ' the elapsed time column.
        row("Task Name") = taskName : row("Start Time") = started : row("End Time") = started.AddMinutes(2)
        row("Report Name") = "Site Summary" : row("Task Status") = "Incomplete." : row("Report Status") = "Completed Successfully."
        history.Rows.Add(row)
        ' A second report of the run that could not be published.
        Dim failed As DataRow = history.NewRow()
        ' ItemArray copies the values as they are at this point, before the mail columns below are
        ' set. The second row therefore has no address or attachment format.
        failed.ItemArray = row.ItemArray
        failed("Report Name") = "List Summary" : failed("Report Status") = " -> Unable to publish the report in the specified url. Refer the log file."
        history.Rows.Add(failed)
        ' Only the first report was mailed.
        row("Email Outbound Address") = "alice@example.com" : row("Email Attachment Format") = "CSV"
        history.WriteXml(Path.Combine(runFolder, "TaskHistory.xml"))

        Using status As New TaskStatusForm()
            status.Show()
            Dim grid As DataGridView = Find(Of DataGridView)(status, "TaskStatusGrid")
            Dim listed As DataGridViewRow = grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("TaskNameColumn").Value) = taskName)
            ' The grid's status column shows the run's Task Status, not the status of either
            ' report.
            Assert.Equal("Incomplete.", listed.Cells("StatusColumn").Value)
            Assert.Equal("00:02:00", listed.Cells("ElapsedTimeColumn").Value)

            grid.ClearSelection()
            listed.Selected = True
            ' A double-click opens the run's activity: its task, and its reports with their status.
            Dim shownTask As String = Nothing, shownReport As String = Nothing, shownMail As String = Nothing
            WhenShown(Of AppForms.TaskActivityForm)(Sub(activity)
                                               Try
                                                   shownTask = Find(Of TextBox)(activity, "txtTaskName").Text
                                                   shownReport = String.Join(",", Find(Of DataGridView)(activity, "Grid").Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Report Name").Value) & ": " & CStr(r.Cells("Report Status").Value)))
                                                   shownMail = String.Join(",", Find(Of DataGridView)(activity, "Grid").Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Email Outbound Address").Value) & " " & CStr(r.Cells("Email Attachment Format").Value)))
                                               Finally
                                                   activity.Close()
                                               End Try
                                           End Sub)
            ' The double-click handler is called directly with column 0 and the listed row's
            ' index, as if that cell had been double-clicked.
            status.GetType().GetMethod("TaskStatusGrid_CellDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(status, New Object() {grid, New DataGridViewCellEventArgs(0, listed.Index)})
            RaiseAnswerError()
            Assert.Equal(taskName, shownTask)
            ' The failed report's stored text is expected to appear as "Incomplete." in the
            ' activity grid, while the successful one keeps its own status.
            Assert.Equal("Site Summary: Completed Successfully.,List Summary: Incomplete.", shownReport)
            ' The first row gives its address and format. The second row's two empty values give a
            ' single space, so the join ends in ", ".
            Assert.Equal("alice@example.com CSV, ", shownMail)

            ' The Yes answer is armed before the click, because Remove does not return while its
            ' confirmation is open.
            AnswerMessageBox(DialogResult.Yes)
            CType(Find(Of ToolStrip)(status, "taskStatusToolStrip").Items("cmdRemove"), ToolStripButton).PerformClick()
            Assert.DoesNotContain(grid.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells("TaskNameColumn").Value) = taskName)
            ' Removing a run deletes its folder under TaskHistory as well as its grid row.
            Assert.False(Directory.Exists(runFolder))
        End Using
    End Sub

    <Fact>
    Public Sub TaskStatusListsRunsAfterOneWithoutEndTime()
        Dim started As Date = Date.Parse(Date.Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss"))
        Dim runFolder As String = Path.Combine(settings, "TaskHistory", taskName, started.ToString("yyyy-MM-dd HH.mm.ss"))
        Directory.CreateDirectory(runFolder)
        Dim history As New DataTable("TaskHistory")
        Call New DataSet().Tables.Add(history)
        DataTableOperations.GetTasksHistoryFields(history)
        ' A run that stopped before its end and status were written, then a finished run.
        history.Rows.Add(history.NewRow())
        history.Rows(0)("Task Name") = taskName : history.Rows(0)("Start Time") = started
        history.Rows.Add(history.NewRow())
        history.Rows(1)("Task Name") = taskName : history.Rows(1)("Start Time") = started.AddMinutes(5) : history.Rows(1)("End Time") = started.AddMinutes(7)
        history.Rows(1)("Task Status") = "Completed Successfully."
        history.WriteXml(Path.Combine(runFolder, "TaskHistory.xml"))

        Using status As New TaskStatusForm()
            status.Show()
            Dim listed As String() = Find(Of DataGridView)(status, "TaskStatusGrid").Rows.Cast(Of DataGridViewRow).Where(Function(r) CStr(r.Cells("TaskNameColumn").Value) = taskName).Select(Function(r) CStr(r.Cells("StatusColumn").Value)).ToArray()
            ' Both runs of the task are listed, including the one with no end time.
            Assert.Equal(2, listed.Length)
            Assert.Contains("Completed Successfully.", listed)
        End Using
    End Sub

    <Fact>
    Public Sub TablesAreListedExportedAndDeleted()
        SqlServerStandIn.Use(Root)
        Dim table As String = "Report" & taskName
        ' CreateTable makes the table with a single "Web URL" row, which is the value the exported
        ' CSV must contain.
        CreateTable(table)
        Using tables As New DatabaseTablesForm()
            tables.Show()
            Dim grid As DataGridView = Find(Of DataGridView)(tables, "TablesGridview")
            Dim listed As DataGridViewRow = grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("Name").Value) = table)
            listed.Cells("Checkbox").Value = True

            Dim exports As String = Path.Combine(Root, "exports-" & taskName)
            Directory.CreateDirectory(exports)
            ' Only tables whose Checkbox cell is set are exported, each to a file named after the
            ' table with ".CSV" appended.
            tables.ExportCheckedTables(exports)
            Assert.Contains("http://localhost/hr", File.ReadAllText(Path.Combine(exports, table & ".CSV")))

            ' Deleting the checked tables removes the row from the grid, and the database check
            ' below confirms that the table itself was dropped.
            tables.DeleteCheckedTables()
            Assert.DoesNotContain(grid.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells("Name").Value) = table)
        End Using
        Using connection = Data.OpenConnection(Common.AppDatabaseName, False, "", "TaskManagerTests")
            Assert.False(Data.DoesTableExistsInDatabase(connection, table, "TaskManagerTests"))
        End Using
    End Sub

    <Fact>
    Public Sub ExitTruncatesAndRecordsTheDate()
        SqlServerStandIn.Use(Root)
        Dim table As String = "WizardReport" & taskName
        CreateTable(table)
        ' The settings start with a two-day interval and a last truncation three days ago. The
        ' dialog below then changes only the interval.
        Assert.True(Common.WriteServerSettingsintoXML("", Nothing, 4, "", "", "", "", daysSinceDatabaseLastTruncation:=2, LastTruncationDate:=Date.Today.AddDays(-3)))
        ' No Using block here, because Exit disposes the window itself, which is asserted later.
        Dim main As New MainForm2()
        ' Tools > Application Database Truncation Settings: truncate every 3 days.
        WhenShown(Of DatabaseTruncationDialog)(Sub(dialog)
                                                    Find(Of NumericUpDown)(dialog, "truncationDaysUpDown").Value = 3
                                                    Find(Of Button)(dialog, "cmdOK").PerformClick()
                                                End Sub)
        main.GetType().GetMethod("ApplicationDatabaseTruncationMenu_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(main, New Object() {main, EventArgs.Empty})
        RaiseAnswerError()
        ' The sentinel year 1111 can never equal either expected date, so each assertion proves
        ' that the value was actually read from the settings file.
        Dim days As Integer = 0, lastTruncation As Date = #1/1/1111#
        Common.GetServerSettingsfromXML("", "", "", "", "", "", "", "", "", "", "", days, lastTruncation, False, "", "", "", "", "")
        Assert.Equal(3, days)
        ' The dialog changed the interval to 3 but kept the recorded last truncation date.
        Assert.Equal(Date.Today.AddDays(-3), lastTruncation.Date)

        ' File > Exit: the window asks whether to truncate now (Yes) and runs its closing functions.
        main.GetType().GetField("_createdWORTableName", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(main, table)
        ' Reading Handle creates the form's window handle if it does not exist yet. The assertion
        ' makes this happen before Exit runs.
        Assert.NotEqual(IntPtr.Zero, main.Handle)
        AnswerMessageBox(DialogResult.Yes)
        main.GetType().GetMethod("ExitMenuItem_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(main, New Object() {main, EventArgs.Empty})
        Assert.True(main.IsDisposed)
        lastTruncation = #1/1/1111#
        Common.GetServerSettingsfromXML("", "", "", "", "", "", "", "", "", "", "", days, lastTruncation, False, "", "", "", "", "")
        ' Truncating on exit records today as the new last truncation date.
        Assert.Equal(Date.Today, lastTruncation.Date)
        Using connection = Data.OpenConnection(Common.AppDatabaseName, False, "", "TaskManagerTests")
            Assert.False(Data.DoesTableExistsInDatabase(connection, table, "TaskManagerTests"))
        End Using
    End Sub

    <Fact>
    Public Sub CustomReportIsDefinedAndSaved()
        Dim name As String = "Custom" & taskName
        Using customReports As New ProgressForm()
            customReports.Show()
            Dim wizard As WizardTypes.ContainerBase = customReports.Wizard
            Dim tree As TreeView = Find(Of TreeView)(wizard.CurrentPage, "tvwReports")
            ' The report node lies two levels below the top-level nodes. First throws if no node
            ' there is named "Site Summary".
            tree.SelectedNode = tree.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Text = "Site Summary")
            Assert.True(wizard.MoveTo(WizardTypes.MoveDirection.Forward))

            Dim fields As CheckedListBox = Find(Of CheckedListBox)(wizard.CurrentPage, "FieldList")
            Assert.Contains("Web URL", fields.Items.Cast(Of String))
            For i As Integer = 0 To fields.Items.Count - 1
                ' Leaves exactly "Web URL" and "Web Title" checked and unchecks every other field.
                fields.SetItemChecked(i, CStr(fields.Items(i)) = "Web URL" OrElse CStr(fields.Items(i)) = "Web Title")
            Next
            Assert.True(wizard.MoveTo(WizardTypes.MoveDirection.Forward))

            Find(Of TextBox)(wizard.CurrentPage, "CustomReportNameBox").Text = name
            Find(Of TextBox)(wizard.CurrentPage, "CriteriaBox").Text = "[Web URL] LIKE '%hr%'"
            Assert.True(wizard.MoveTo(WizardTypes.MoveDirection.Forward))
            Assert.True(CType(wizard.CurrentPage, NavigationPanel).Saved)
        End Using
        Dim reportName As String = "", selectedFields As String = "", criteria As String = ""
        DatabaseManager.LoadCustomReportSettings(name, reportName, selectedFields, criteria)
        Assert.Equal("Site Summary", reportName)
        ' The selected fields are saved joined by CRLF, in the order they appear in the field
        ' list.
        Assert.Equal("Web URL" & vbCrLf & "Web Title", selectedFields)
        Assert.Equal("[Web URL] LIKE '%hr%'", criteria)
        ' Saving a custom report also creates its report template, which ReportTemplateExists
        ' confirms.
        Assert.True(DatabaseManager.ReportTemplateExists(name))
    End Sub

    <Fact>
    Public Sub LoadedReportsKeepTheirOwnEmptySettings()
        ' Two reports of one task: the second has no URL, export or publish path.
        Dim saved As DataGridView = MainForm3.NewTaskGrid()
        ' Only the first row gets a URL, export path and publish path. The second row has just a
        ' report name.
        saved.Rows.Add() : saved.Rows.Add()
        For Each cell As String() In {({"ReportName", "Site Summary"}), ({"URL", "http://localhost/hr"}), ({"ExportPath", Root}), ({"PublishPath", "http://localhost/Shared Documents"})}
            saved.Rows(0).Cells(cell(0)).Value = cell(1)
        Next
        saved.Rows(1).Cells("ReportName").Value = "Site Settings"
        ReportManager.ReportGrid = saved
        ReportManager.LastStatusMessage = taskName
        ReportManager.TaskWriteSucceeded = False
        Assert.True(ReportManager.WriteTaskDetailsToDatabase(1))
        ' LoadTaskDetailsFromDb loads the task named by the shared TaskName, which is cleared
        ' again right after the load.
        DatabaseManager.TaskName = taskName
        Dim loaded As DataGridView = MainForm3.NewTaskGrid()
        DatabaseManager.LoadTaskDetailsFromDb(loaded)
        DatabaseManager.TaskName = ""
        Dim second As DataGridViewRow = loaded.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("ReportName").Value) = "Site Settings")
        For Each column As String In {"URL", "ExportPath", "PublishPath"}
            ' CStr of Nothing gives Nothing, which If turns into "". Either an empty or a missing
            ' value passes, but the first report's URL or paths do not.
            Assert.Equal("", If(CStr(second.Cells(column).Value), ""))
        Next
    End Sub

    ' ---- helpers ----

    Private Shared Sub CreateTable(ByVal table As String)
        ' Makes sure the application database and its common tables exist before a table is
        ' created in it.
        Call New DataTableOperations().CheckAndCreateDatabaseAndCommonTables(Common.AppDatabaseName)
        Using connection = Data.OpenConnection(Common.AppDatabaseName, False, "", "TaskManagerTests")
            ' The name is bracketed unescaped. This works because the test-built names contain
            ' only letters and digits.
            Data.ExecuteQuery("CREATE TABLE [" & table & "] ([Web URL] nvarchar(200))", connection, "TaskManagerTests")
            Data.ExecuteQuery("INSERT INTO [" & table & "] ([Web URL]) VALUES ('http://localhost/hr')", connection, "TaskManagerTests")
        End Using
    End Sub
End Class
