Imports Pelvera.PELMEDOR

''' <summary>
''' The task manager window (Power Reports): the saved tasks in a tree on the left and the actions
''' pane beside it. The task status and activity forms read the run state of the tasks from it.
''' </summary>
Public Class MainForm3
    Inherits Form

    Public ReadOnly NavigationPanel As New Panel
    Public ReadOnly ActionsPane As New Panel
    Public ReadOnly TreeTasks As New TreeView

    ''' <summary>The End Time that TaskHistory.xml holds for a run that has not ended.</summary>
    Public ReadOnly EmptyEndTimeValue As String = ""

    ''' <summary>End time of the run the activity viewer shows.</summary>
    Public TaskEndTime As DateTime

    Public Sub New()
        Text = "Task Manager"
        Name = "PRTaskManager"
        ClientSize = New Size(720, 480)
        TreeTasks.Dock = DockStyle.Fill
        NavigationPanel.Dock = DockStyle.Fill
        NavigationPanel.Controls.Add(TreeTasks)
        ActionsPane.Dock = DockStyle.Right
        ActionsPane.Width = 180
        Controls.Add(NavigationPanel)
        Controls.Add(ActionsPane)
        LoadTasks()
    End Sub

    ''' <summary>Lists the tasks saved in the settings folder (one folder of schedule settings a task).</summary>
    Public Sub LoadTasks()
        TreeTasks.Nodes.Clear()
        Dim taskFolder As String = System.IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskHistory")
        If System.IO.Directory.Exists(taskFolder) Then
            For Each folder As String In System.IO.Directory.GetDirectories(taskFolder)
                TreeTasks.Nodes.Add(System.IO.Path.GetFileName(folder))
            Next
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
