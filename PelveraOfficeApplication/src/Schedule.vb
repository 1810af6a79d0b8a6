Namespace Schedule

    ''' <summary>
    ''' The schedule of one task: the job that the product's scheduler component (the COM class
    ''' named by AssociateProductScheduleHandle) keeps under ScheduleTaskName and that starts
    ''' ScheduleTaskRunnerAbsolutePath with ScheduleParameter. LoadScheduleSettings reads the job,
    ''' SaveScheduleSettings writes it. The settings themselves are kept with XmlSerializationManager
    ''' (the password is not written there).
    ''' </summary>
    Public Class ScheduleTaskSettings
        Private Shared s_SchedulerProgId As String = ""
        Private Shared s_ScheduleHandle As String = ""

        ''' <summary>The task runner program that every job starts.</summary>
        Public Shared Property ScheduleTaskRunnerAbsolutePath As String = ""

        ''' <summary>When True, a job may be saved without a parameter.</summary>
        Public Shared Property SuppressTaskParameterCheck As Boolean

        ''' <summary>Names the scheduler component (ProgId) and the handle it is opened with.</summary>
        Public Shared Sub AssociateProductScheduleHandle(ByVal schedulerProgId As String, ByVal scheduleHandle As String)
            s_SchedulerProgId = schedulerProgId
            s_ScheduleHandle = scheduleHandle
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(ByVal taskName As String, ByVal productId As Integer)
            ScheduleTaskName = taskName
            Me.ProductId = productId
        End Sub

        Public Property ScheduleTaskName As String = ""
        Public Property ProductId As Integer
        Public Property ScheduleTaskDescription As String = ""
        Public Property EnableSchedule As Boolean
        ''' <summary>When True the job's parameter is the quoted task name, else ScheduleParameter.</summary>
        Public Property EnableDefaultScheduleParameter As Boolean = True
        Public Property ScheduleParameter As String = ""
        ''' <summary>The account the job runs under.</summary>
        Public Property Account As String = ""
        ''' <summary>Scheduler schedule type: 0 daily, 1 weekly, 2 monthly, 3 monthly by week day, 4 once.</summary>
        Public Property ScheduleType As Integer
        Public Property DaysInterval As Integer = 1
        Public Property StartDate As String = DateTime.Today.ToString("MM/dd/yyyy")
        Public Property StartTime As String = "00:00"
        ''' <summary>Empty when the job has no end.</summary>
        Public Property EndDate As String = ""

        <XmlIgnore()> Public Property Password As String = ""
        ''' <summary>Only a changed password is given to the scheduler when saving.</summary>
        <XmlIgnore()> Public Property HasPasswordChanged As Boolean

        Public ReadOnly Property TaskParameter As String
            Get
                If EnableDefaultScheduleParameter Then Return """" & ScheduleTaskName & """"
                Return ScheduleParameter
            End Get
        End Property

        ''' <summary>Reads the job's account and schedule from the scheduler; False when it has no such job.</summary>
        Public Function LoadScheduleSettings() As Boolean
            Dim scheduler As Object = OpenScheduler()
            Dim job As Object
            Try
                job = scheduler.Job(ScheduleTaskName)
            Catch ex As Exception
                Return False
            End Try
            If job Is Nothing Then Return False
            Account = CStr(job.Account)
            Dim jobSchedule As Object = job.Schedule(1)
            If jobSchedule IsNot Nothing Then
                ScheduleType = CInt(jobSchedule.ScheduleType)
                StartDate = CStr(jobSchedule.StartDate)
                StartTime = CStr(jobSchedule.StartTime)
                EndDate = CStr(jobSchedule.EndDate)
                If ScheduleType = 0 Then
                    Dim days As Object = Nothing
                    jobSchedule.GetDaysInterval(days)
                    If days IsNot Nothing Then DaysInterval = CInt(days)
                End If
            End If
            Return True
        End Function

        ''' <summary>Writes the job: runner, parameter, account, schedule. Nothing is written while EnableSchedule is False.</summary>
        Public Sub SaveScheduleSettings()
            If Not EnableSchedule Then Exit Sub
            If Not SuppressTaskParameterCheck AndAlso String.IsNullOrEmpty(TaskParameter) Then
                Throw New InvalidOperationException("The task '" & ScheduleTaskName & "' has no parameter for the task runner.")
            End If
            Dim scheduler As Object = OpenScheduler()
            Dim job As Object = Nothing
            Dim isNew As Boolean = False
            Try
                job = scheduler.EditTask(ScheduleTaskName)
            Catch ex As Exception
                job = Nothing
            End Try
            If job Is Nothing Then
                scheduler.AddTask(ScheduleTaskName)
                job = scheduler.EditTask(ScheduleTaskName)
                isNew = True
            End If
            job.Account = Trim(Account)
            If isNew OrElse HasPasswordChanged Then job.Password = Password
            job.ApplicationName = """" & ScheduleTaskRunnerAbsolutePath & """"
            job.Parameters = TaskParameter
            Dim jobSchedule As Object = job.EditSchedule(1)
            If ScheduleType = 0 Then
                jobSchedule.SetDaysInterval(DaysInterval)
            Else
                jobSchedule.ScheduleType = ScheduleType
            End If
            jobSchedule.StartDate = StartDate
            jobSchedule.StartTime = StartTime
            jobSchedule.EndDate = EndDate
            scheduler.SaveTask()
            HasPasswordChanged = False
        End Sub

        Private Shared Function OpenScheduler() As Object
            If String.IsNullOrEmpty(s_SchedulerProgId) Then Throw New InvalidOperationException("No scheduler component: call AssociateProductScheduleHandle first.")
            Dim scheduler As Object = CreateObject(s_SchedulerProgId)
            scheduler.ScheduleHandle = s_ScheduleHandle
            Return scheduler
        End Function
    End Class

End Namespace
