''' <summary>
''' Task wizard page that names the task and, optionally, schedules it to run every day at a given
''' time. The name must be new and must not be a report name. Leaving forward stores the name in
''' ReportManager.LastStatusMessage, where the task saves read it, and the schedule in Schedule.
''' </summary>
Public Class PageValidator
    Inherits WizardTypes.ReportPageBase

    Friend WithEvents TaskNameLabel As New Label
    Friend WithEvents TaskNameBox As New TextBox
    Friend WithEvents ScheduleCheckBox As New CheckBox
    Friend WithEvents StartTimePicker As New DateTimePicker

    ''' <summary>
    ''' Nothing when the task is not to be scheduled, or when a modified task keeps its job as it is.
    ''' </summary>
    Public Schedule As TaskScheduleInfo

    ''' <summary>
    ''' The start time ("HH:mm") of the modified task's scheduled job, or "" when it has none.
    ''' </summary>
    Private _savedStartTime As String = ""

    ''' <summary>
    ''' The task being modified (DatabaseManager.TaskName when the wizard was built), or "": its
    ''' name stays, and is not refused as an existing name.
    ''' </summary>
    Private ReadOnly _modifiedTask As String = DatabaseManager.TaskName

    Public Sub New()
        MyBase.New()
        Name = "PageValidator"
        Title = "Task Name and Schedule"
        Description = "Enter a name for the task and choose when it runs."
        TaskNameBox.Name = "TaskNameBox"
        ScheduleCheckBox.Name = "ScheduleCheckBox"
        StartTimePicker.Name = "StartTimePicker"
        TaskNameLabel.Text = "Task name:"
        TaskNameLabel.SetBounds(12, 20, 100, 20)
        TaskNameBox.SetBounds(120, 18, 300, 20)
        ScheduleCheckBox.Text = "Run the task every day at"
        ScheduleCheckBox.SetBounds(12, 52, 200, 20)
        StartTimePicker.Format = DateTimePickerFormat.Time
        StartTimePicker.ShowUpDown = True
        StartTimePicker.SetBounds(220, 50, 120, 20)
        Controls.AddRange(New Control() {TaskNameLabel, TaskNameBox, ScheduleCheckBox, StartTimePicker})
        If _modifiedTask <> "" Then
            TaskNameBox.Text = _modifiedTask
            TaskNameBox.ReadOnly = True
            ' A scheduled task shows its job ticked, at its start time; for a task with no job the
            ' scheduler raises an error here and the box stays unticked.
            Try
                Dim scheduler As Object = CreateObject("PELMEDORScheduleMgr.JobScheduler")
                scheduler.ScheduleHandle = "PELMEDORScheduleMgrLIB_1286"
                _savedStartTime = Pelvera.PELMEDOR.CommonFunctions.GetFormattedTime(scheduler.Job(_modifiedTask).Schedule(1).StartTime)
                StartTimePicker.Value = Date.Today.Add(TimeSpan.Parse(_savedStartTime))
                ScheduleCheckBox.Checked = True
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Overrides Function ValidatePage() As Boolean
        Dim taskName As String = Trim(TaskNameBox.Text)
        If taskName = "" Then
            MsgBox("Enter a task name.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
            Return False
        End If
        If Pelvera.PELMEDOR.Common.IsNameAsReportName(taskName) Then
            MsgBox("A task cannot have the name of a report.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
            Return False
        End If
        For Each existing As String In Split(DatabaseManager.GetTaskNames(), "|")
            If String.Equals(existing, taskName, StringComparison.OrdinalIgnoreCase) AndAlso taskName <> _modifiedTask Then
                MsgBox("A task named '" & taskName & "' already exists.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
                Return False
            End If
        Next
        Return True
    End Function

    Public Overrides Sub SavePageData()
        ReportManager.LastStatusMessage = Trim(TaskNameBox.Text)
        DatabaseManager.TaskName = ReportManager.LastStatusMessage
        If ScheduleCheckBox.Checked AndAlso Format(StartTimePicker.Value, "HH:mm") <> _savedStartTime Then
            Schedule = New TaskScheduleInfo
            Schedule.ScheduleType = 0
            Schedule.Days = 1
            Schedule.StartDate = Format(Date.Today, "MM/dd/yyyy")
            Schedule.StartTime = Format(StartTimePicker.Value, "HH:mm")
        Else
            Schedule = Nothing
        End If
    End Sub
End Class
