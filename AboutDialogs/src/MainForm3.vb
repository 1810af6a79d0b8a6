''' <summary>
''' The task manager window (Power Reports): the saved tasks (TaskProperties.xml) in a tree on the
''' left and the actions pane beside it. New Task runs the task wizard (PageContainer), Schedule
''' edits the task's job in the scheduler (ScheduleTaskManager), Run Now asks for the account
''' (RunAsForm) and starts the task runner. The task status and activity forms read the run state of
''' the tasks from it.
''' </summary>
Public Class MainForm3
    Inherits Form

    Public ReadOnly NavigationPanel As New Panel
    Public ReadOnly ActionsPane As New Panel
    Public ReadOnly TreeTasks As New TreeView

    ''' <summary>The End Time that TaskHistory.xml holds for a run that has not ended (the task runner's 1/1/1111).</summary>
    Public ReadOnly EmptyEndTimeValue As DateTime = Common.FormatDateTime("1/1/1111")

    ''' <summary>End time of the run the activity viewer shows.</summary>
    Public TaskEndTime As DateTime

    ''' <summary>The task runner that Run Now started last.</summary>
    Public RunNowProcess As Process

    ''' <summary>The columns of the task's report grid that the task wizard's pages fill, the report name first.</summary>
    Private Shared ReadOnly TaskGridColumns As String() = {"ReportName", "Scope", "URL", "ListTemplate", "GroupBy", "CollectDataFor", "Days", "Criteria",
        "Metadata Settings", "Name", "Accounts", "StartDate", "EndDate", "DeliveryOption", "ExportPath", "ExportFormat", "Deliver report on no record",
        "PublishPath", "PublishFormat", "PublishOption", "FileSettings", "FileNameMask", "HeaderNameMasks", "SMTPServerName", "EmailSenderAddress",
        "EmailOutboundAddress", "EmailSubject", "EmailBodyText", "EmailAttachmentFormat", "ZipStatus"}

    Public Sub New()
        Text = "Task Manager"
        Name = "PRTaskManager"
        ClientSize = New Size(720, 480)
        TreeTasks.Dock = DockStyle.Fill
        TreeTasks.HideSelection = False
        NavigationPanel.Dock = DockStyle.Fill
        NavigationPanel.Controls.Add(TreeTasks)
        ActionsPane.Dock = DockStyle.Right
        ActionsPane.Width = 180
        Dim top As Integer = 8
        For Each action As KeyValuePair(Of String, EventHandler) In New KeyValuePair(Of String, EventHandler)() {
                New KeyValuePair(Of String, EventHandler)("New Task...", AddressOf NewTask_Click),
                New KeyValuePair(Of String, EventHandler)("Modify Task...", AddressOf ModifyTask_Click),
                New KeyValuePair(Of String, EventHandler)("Schedule Task...", AddressOf ScheduleTask_Click),
                New KeyValuePair(Of String, EventHandler)("Delete Task", AddressOf DeleteTask_Click),
                New KeyValuePair(Of String, EventHandler)("Run Now...", AddressOf RunNow_Click),
                New KeyValuePair(Of String, EventHandler)("Show Task Status", AddressOf TaskStatus_Click),
                New KeyValuePair(Of String, EventHandler)("Refresh", AddressOf Refresh_Click),
                New KeyValuePair(Of String, EventHandler)("Hide Actions Pane", AddressOf HidePane_Click)}
            Dim actionButton As New Button With {.Text = action.Key, .Name = action.Key.Replace(".", "").Replace(" ", "") & "Button"}
            actionButton.SetBounds(10, top, 160, 26)
            AddHandler actionButton.Click, action.Value
            ActionsPane.Controls.Add(actionButton)
            top += 32
        Next
        Controls.Add(NavigationPanel)
        Controls.Add(ActionsPane)
        ' The main window's Show Actions Pane docks the tree to the left of the pane again.
        AddHandler NavigationPanel.DockChanged, Sub() If NavigationPanel.Dock = DockStyle.Left Then NavigationPanel.Width = ClientSize.Width - ActionsPane.Width
        LoadTasks()
    End Sub

    ''' <summary>Lists the tasks that the task wizard saved (TaskProperties.xml), keeping the selection.</summary>
    Public Sub LoadTasks()
        Dim selected As String = SelectedTask()
        TreeTasks.Nodes.Clear()
        For Each taskName As String In Split(DatabaseManager.GetTaskNames(), "|")
            If taskName <> "" Then
                Dim node As TreeNode = TreeTasks.Nodes.Add(taskName)
                If taskName = selected Then TreeTasks.SelectedNode = node
            End If
        Next
        If TreeTasks.SelectedNode Is Nothing AndAlso TreeTasks.Nodes.Count > 0 Then TreeTasks.SelectedNode = TreeTasks.Nodes(0)
    End Sub

    ''' <summary>The task chosen in the tree, or "".</summary>
    Public Function SelectedTask() As String
        If TreeTasks.SelectedNode Is Nothing Then Return ""
        Return TreeTasks.SelectedNode.Text
    End Function

    Private Function TaskChosen() As Boolean
        If SelectedTask() <> "" Then Return True
        MessageBox.Show("Select a task.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    ''' <summary>A new task through the task wizard; the tree lists it once the wizard saved it.</summary>
    Private Sub NewTask_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If evaluationPeriodExpired(True) Then Exit Sub
            Using wizardForm As ProgressForm = NewTaskWizard()
                wizardForm.ShowDialog(Me)
            End Using
            LoadTasks()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskManager", "NewTask_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>The task wizard over an empty report grid of the task, in a window with Back, Next and Close.</summary>
    Public Function NewTaskWizard() As ProgressForm
        DatabaseManager.TaskName = ""
        Return New ProgressForm("New Task", New PageContainer(NewTaskGrid(), False, False))
    End Function

    ''' <summary>An empty report grid of a task, with the columns the task wizard's pages fill.</summary>
    Public Shared Function NewTaskGrid() As DataGridView
        Dim taskGrid As New DataGridView With {.AllowUserToAddRows = False}
        For Each column As String In TaskGridColumns
            taskGrid.Columns.Add(column, column)
        Next
        Return taskGrid
    End Function

    Private Sub ModifyTask_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not TaskChosen() OrElse evaluationPeriodExpired(True) Then Exit Sub
        Try
            Using wizardForm As ProgressForm = ModifyTaskWizard(SelectedTask())
                wizardForm.ShowDialog(Me)
            End Using
            LoadTasks()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskManager", "ModifyTask_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The task wizard over the task's saved reports (DatabaseManager.LoadTaskDetailsFromDb): a
    ''' report chosen again opens with its saved settings, and the task is saved in their place.
    ''' </summary>
    Public Function ModifyTaskWizard(ByVal taskName As String) As ProgressForm
        DatabaseManager.TaskName = taskName
        ReportManager.LastStatusMessage = taskName
        Dim taskGrid As DataGridView = NewTaskGrid()
        DatabaseManager.LoadTaskDetailsFromDb(taskGrid)
        Return New ProgressForm("Modify Task - " & taskName, New PageContainer(taskGrid, False, False))
    End Function

    ''' <summary>Edits the chosen task's schedule (created when it has none) and saves its job in the scheduler.</summary>
    Private Sub ScheduleTask_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not TaskChosen() OrElse evaluationPeriodExpired(True) Then Exit Sub
        ScheduleTaskManager.RecreateWindowsTask(SelectedTask(), True)
    End Sub

    Private Sub DeleteTask_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not TaskChosen() Then Exit Sub
        If MessageBox.Show("Are you sure you want to delete the task '" & SelectedTask() & "'?", Common.Product._shortName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            DeleteTask(SelectedTask())
        End If
    End Sub

    ''' <summary>
    ''' Removes the task: its settings and history (DatabaseManager.DeleteTaskSettings), its job in
    ''' the scheduler, its schedule settings and its Run Now settings.
    ''' </summary>
    Public Sub DeleteTask(ByVal taskName As String)
        Try
            DatabaseManager.DeleteTaskSettings(taskName)
            Try
                Dim scheduler As Object = CreateObject("PELMEDORScheduleMgr.JobScheduler")
                If Array.IndexOf(scheduler.TaskNames(), taskName) >= 0 Then scheduler.DeleteTask(taskName)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskManager", "DeleteTask()-scheduler", ex.Message, "Task Name: " & taskName)
            End Try
            Dim settingsFolder As String = System.IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings")
            Dim scheduleDetails As String = System.IO.Path.Combine(settingsFolder, "Scheduled Tasks Details\" & taskName)
            If System.IO.Directory.Exists(scheduleDetails) Then System.IO.Directory.Delete(scheduleDetails, True)
            Dim runNowSettings As String = System.IO.Path.Combine(settingsFolder, "SharePoint Farm Reporter-" & taskName & "-RUNNOW.xml")
            If System.IO.File.Exists(runNowSettings) Then System.IO.File.Delete(runNowSettings)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskManager", "DeleteTask()", ex.Message, "Task Name: " & taskName)
        End Try
        LoadTasks()
    End Sub

    Private Sub RunNow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not TaskChosen() OrElse evaluationPeriodExpired(True) Then Exit Sub
        If CheckRunCurrent(True) Then
            MessageBox.Show("A task is running. Wait until it ends.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        RunNow(SelectedTask())
    End Sub

    ''' <summary>
    ''' Run Now: RunAsForm takes the account and writes the task's -RUNNOW.xml; on OK the task
    ''' runner starts with the task's arguments ("task" "1").
    ''' </summary>
    Public Function RunNow(ByVal taskName As String) As Boolean
        Try
            AppMessages.AppRuntimeHelpers.TaskNameCollection = taskName
            Using runAs As New RunAsForm("")
                If runAs.ShowDialog(Me) <> DialogResult.OK Then Return False
            End Using
            Dim runner As New ProcessStartInfo(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "SharePointFarmReporterTaskRunner.exe"), """" & taskName & """ ""1""")
            runner.UseShellExecute = False
            runner.WorkingDirectory = My.Application.Info.DirectoryPath
            RunNowProcess = Process.Start(runner)
            Return True
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskManager", "RunNow()", ex.Message, "Task Name: " & taskName)
            MessageBox.Show(ex.Message, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try
    End Function

    Private Sub TaskStatus_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using taskStatus As New TaskStatusForm()
            taskStatus.ShowRecentTasksSummary(True)
        End Using
    End Sub

    Private Sub Refresh_Click(ByVal sender As Object, ByVal e As EventArgs)
        LoadTasks()
    End Sub

    ''' <summary>Hides the actions pane; the main window's Show Actions Pane brings it back.</summary>
    Private Sub HidePane_Click(ByVal sender As Object, ByVal e As EventArgs)
        ActionsPane.Visible = False
        NavigationPanel.Dock = DockStyle.Fill
        Dim main As MainForm2 = TryCast(MdiParent, MainForm2)
        If main IsNot Nothing Then
            main.ShowActionsPaneMenuItem.Enabled = True
            main.ShowActionsPaneToolStripMenuItem.Enabled = True
        End If
    End Sub

    ''' <summary>True while the task runner is running (runNow: a Run Now run).</summary>
    Public Function CheckRunCurrent(ByVal runNow As Boolean) As Boolean
        Return Process.GetProcessesByName("SharePointFarmReporterTaskRunner").Length > 0
    End Function

    Public Function evaluationPeriodExpired(ByVal showMessage As Boolean) As Boolean
        If Common.Product._isEvalPeriodExpired AndAlso showMessage Then
            MessageBox.Show("The evaluation period of " & Common.Product._fullName & " has expired.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        Return Common.Product._isEvalPeriodExpired
    End Function

    ''' <summary>Records the end of a run that is no longer running.</summary>
    Public Sub UpdateTaskEndTaskTime(ByVal status As String, ByVal startTime As Object, ByVal endTime As String)
        Dim ended As DateTime
        If DateTime.TryParse(endTime, ended) Then TaskEndTime = ended
    End Sub

    ''' <summary>Deletes the log file of a removed history entry.</summary>
    Public Sub DeleteHistoryFile(ByVal logFile As String)
        If Not String.IsNullOrEmpty(logFile) AndAlso System.IO.File.Exists(logFile) Then System.IO.File.Delete(logFile)
    End Sub

End Class
