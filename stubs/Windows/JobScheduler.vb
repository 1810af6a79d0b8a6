' Stands in for the Windows Task Scheduler as the COM class "PELMEDORScheduleMgr.JobScheduler"
' exposes it (CreateObject finds this class by its ProgId). Each task is kept in the file
' <name>.job (key=value lines) in the folder that the environment variable SPFR_SCHEDULER_DIR
' names, by default <common application data>/PELMEDORScheduleMgr/Tasks. Tasks are listed,
' added, changed and deleted there; Run starts a task's command line now. Nothing waits for the
' schedule's clock times.

Namespace PELMEDORScheduleMgr

    <ProgId("PELMEDORScheduleMgr.JobScheduler")>
    Public Class JobScheduler
        Private _editedJob As ScheduledJob

        ''' <summary>The handle the product opens the scheduler with; kept, it selects nothing here.</summary>
        Public Property ScheduleHandle As String = ""

        ''' <summary>The folder that holds the task files.</summary>
        Public Shared ReadOnly Property TaskFolder As String
            Get
                Dim folder As String = Environment.GetEnvironmentVariable("SPFR_SCHEDULER_DIR")
                If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "PELMEDORScheduleMgr", "Tasks")
                Directory.CreateDirectory(folder)
                Return folder
            End Get
        End Property

        ''' <summary>The saved task of that name; throws when there is none.</summary>
        Public Function Job(ByVal taskName As String) As ScheduledJob
            Return ScheduledJob.Load(taskName)
        End Function

        ''' <summary>Starts a new task of that name; SaveTask writes it (over any task of that name).</summary>
        Public Sub AddTask(ByVal taskName As String)
            _editedJob = New ScheduledJob(taskName)
        End Sub

        ''' <summary>The task that SaveTask writes: the one just added, or the saved one of that name.</summary>
        Public Function EditTask(ByVal taskName As String) As ScheduledJob
            If _editedJob Is Nothing OrElse Not String.Equals(_editedJob.Name, taskName, StringComparison.OrdinalIgnoreCase) Then
                _editedJob = ScheduledJob.Load(taskName)
            End If
            Return _editedJob
        End Function

        Public Sub SaveTask()
            If _editedJob Is Nothing Then Throw New InvalidOperationException("No task is being edited.")
            _editedJob.Save()
        End Sub

        Public Sub DeleteTask(ByVal taskName As String)
            File.Delete(ScheduledJob.TaskFilePath(taskName))
        End Sub

        ''' <summary>The names of the saved tasks.</summary>
        Public Function TaskNames() As String()
            Return Directory.GetFiles(TaskFolder, "*.job").Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToArray()
        End Function
    End Class

    ''' <summary>One task: the program and arguments it starts, its account and its schedule.</summary>
    Public Class ScheduledJob
        Private ReadOnly _schedule As New JobSchedule()

        Public Sub New(ByVal taskName As String)
            Name = taskName
        End Sub

        Public ReadOnly Property Name As String
        Public Property ApplicationName As String = ""
        Public Property Parameters As String = ""
        Public Property Account As String = ""
        ''' <summary>Given to the scheduler only; never written to the task file.</summary>
        Public Property Password As String = ""
        ''' <summary>0 least privileges, 1 highest (set through "Schedule.Service").</summary>
        Public Property RunLevel As Integer
        Public Property IdleMinutes As Integer
        Public Property DeadlineMinutes As Integer

        Public Function Schedule(ByVal index As Integer) As JobSchedule
            Return _schedule
        End Function

        Public Function EditSchedule(ByVal index As Integer) As JobSchedule
            Return _schedule
        End Function

        Public Sub GetTaskIdleTime(ByRef idleMinutes As Object, ByRef deadlineMinutes As Object)
            idleMinutes = Me.IdleMinutes
            deadlineMinutes = Me.DeadlineMinutes
        End Sub

        Public Sub SetTaskIdleTime(ByVal idleMinutes As Object, ByVal deadlineMinutes As Object)
            Me.IdleMinutes = CInt(idleMinutes)
            Me.DeadlineMinutes = CInt(deadlineMinutes)
        End Sub

        ''' <summary>
        ''' Starts the task's command line now and returns the process id. Off Windows a .exe is
        ''' started through mono, and backslashes in its path become slashes.
        ''' </summary>
        Public Function Run() As Integer
            Dim program As String = ApplicationName.Trim().Trim(""""c)
            Dim info As New ProcessStartInfo() With {.UseShellExecute = False}
            If Path.DirectorySeparatorChar <> "\"c Then program = program.Replace("\"c, "/"c)
            If Path.DirectorySeparatorChar <> "\"c AndAlso program.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
                info.FileName = "mono"
                info.Arguments = """" & program & """ " & Parameters
            Else
                info.FileName = program
                info.Arguments = Parameters
            End If
            info.WorkingDirectory = Path.GetDirectoryName(Path.GetFullPath(program))
            Return Process.Start(info).Id
        End Function

        Friend Shared Function TaskFilePath(ByVal taskName As String) As String
            Return Path.Combine(JobScheduler.TaskFolder, taskName & ".job")
        End Function

        Friend Shared Function Load(ByVal taskName As String) As ScheduledJob
            Dim filePath As String = TaskFilePath(taskName)
            If Not File.Exists(filePath) Then Throw New COMException("The scheduled task '" & taskName & "' does not exist.", &H80070002)
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In File.ReadAllLines(filePath)
                Dim separator As Integer = line.IndexOf("="c)
                If separator > 0 Then values(line.Substring(0, separator)) = line.Substring(separator + 1)
            Next
            Dim loaded As New ScheduledJob(taskName)
            loaded.ApplicationName = ValueOf(values, "ApplicationName")
            loaded.Parameters = ValueOf(values, "Parameters")
            loaded.Account = ValueOf(values, "Account")
            loaded.RunLevel = CInt(Val(ValueOf(values, "RunLevel")))
            loaded.IdleMinutes = CInt(Val(ValueOf(values, "IdleMinutes")))
            loaded.DeadlineMinutes = CInt(Val(ValueOf(values, "DeadlineMinutes")))
            loaded._schedule.ReadFrom(values)
            Return loaded
        End Function

        Friend Sub Save()
            Dim lines As New List(Of String) From {
                "ApplicationName=" & ApplicationName, "Parameters=" & Parameters, "Account=" & Account,
                "RunLevel=" & RunLevel, "IdleMinutes=" & IdleMinutes, "DeadlineMinutes=" & DeadlineMinutes}
            _schedule.WriteTo(lines)
            File.WriteAllLines(TaskFilePath(Name), lines)
        End Sub

        Friend Shared Function ValueOf(ByVal values As Dictionary(Of String, String), ByVal key As String) As String
            Dim value As String = Nothing
            If values.TryGetValue(key, value) Then Return value
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' The task's trigger. ScheduleType: 0 daily, 1 weekly, 2 monthly on dates, 3 monthly on week
    ''' days, 4 once, 5 at system start, 6 at logon, 7 when idle. Dates are read back as Date, an
    ''' empty end date as "".
    ''' </summary>
    Public Class JobSchedule
        Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Property ScheduleType As Integer
            Get
                Return CInt(Val(Item("ScheduleType")))
            End Get
            Set(ByVal value As Integer)
                Item("ScheduleType") = CStr(value)
            End Set
        End Property

        Public Property StartDate As Object
            Get
                Return DateOrEmpty("StartDate")
            End Get
            Set(ByVal value As Object)
                Item("StartDate") = DateText(value)
            End Set
        End Property

        Public Property EndDate As Object
            Get
                Return DateOrEmpty("EndDate")
            End Get
            Set(ByVal value As Object)
                Item("EndDate") = DateText(value)
            End Set
        End Property

        Public Property StartTime As String
            Get
                Return Item("StartTime")
            End Get
            Set(ByVal value As String)
                Item("StartTime") = value
            End Set
        End Property

        Public Sub GetDaysInterval(ByRef days As Object)
            days = Number("Days")
        End Sub

        Public Sub SetDaysInterval(ByVal days As Object)
            SetValues(0, "Days", days)
        End Sub

        Public Sub GetWeekInfo(ByRef weekDays As Object, ByRef weeksInterval As Object)
            weekDays = Number("WeekDays")
            weeksInterval = Number("Weeks")
        End Sub

        Public Sub SetWeekInfo(ByVal weekDays As Object, ByVal weeksInterval As Object)
            SetValues(1, "WeekDays", weekDays, "Weeks", weeksInterval)
        End Sub

        Public Sub GetMonthlyDateInfo(ByRef monthDays As Object, ByRef months As Object)
            monthDays = Number("MonthDays")
            months = Number("Months")
        End Sub

        Public Sub SetMonthlyDateInfo(ByVal monthDays As Object, ByVal months As Object)
            SetValues(2, "MonthDays", monthDays, "Months", months)
        End Sub

        Public Sub GetMonthlyDOWInfo(ByRef monthWeeks As Object, ByRef weekDays As Object, ByRef months As Object)
            monthWeeks = Number("MonthWeeks")
            weekDays = Number("WeekDays")
            months = Number("Months")
        End Sub

        Public Sub SetMonthlyDOWInfo(ByVal monthWeeks As Object, ByVal weekDays As Object, ByVal months As Object)
            SetValues(3, "MonthWeeks", monthWeeks, "WeekDays", weekDays, "Months", months)
        End Sub

        ''' <summary>Repetition: two values and an end; zeros switch it off. Read back in the order set.</summary>
        Public Sub GetRepeatTask(ByRef first As Object, ByRef second As Object, ByRef repeatUntil As Object)
            first = Number("RepeatFirst")
            second = Number("RepeatSecond")
            repeatUntil = If(Item("RepeatUntil") = "", Nothing, CObj(Item("RepeatUntil")))
        End Sub

        Public Sub SetRepeatTask(ByVal first As Object, ByVal second As Object, ByVal repeatUntil As Object)
            Item("RepeatFirst") = CStr(CLng(first))
            Item("RepeatSecond") = CStr(CLng(second))
            Item("RepeatUntil") = If(repeatUntil Is Nothing OrElse CStr(repeatUntil) = "0", "", CStr(repeatUntil))
        End Sub

        Private Property Item(ByVal key As String) As String
            Get
                Dim value As String = Nothing
                If _values.TryGetValue(key, value) Then Return value
                Return ""
            End Get
            Set(ByVal value As String)
                _values(key) = If(value, "").Replace(vbCr, " ").Replace(vbLf, " ")
            End Set
        End Property

        Private Sub SetValues(ByVal type As Integer, ParamArray keysAndValues() As Object)
            ScheduleType = type
            For index As Integer = 0 To keysAndValues.Length - 1 Step 2
                Item(CStr(keysAndValues(index))) = CStr(CLng(keysAndValues(index + 1)))
            Next
        End Sub

        Private Function Number(ByVal key As String) As Long
            Return CLng(Val(Item(key)))
        End Function

        Private Function DateOrEmpty(ByVal key As String) As Object
            Dim value As Date
            If Date.TryParseExact(Item(key), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, value) Then Return value
            Return ""
        End Function

        ''' <summary>Month/day/year text, a Date or its text in the current culture, as yyyy-MM-dd; "" stays "".</summary>
        Private Shared Function DateText(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse CStr(value).Trim() = "" Then Return ""
            Dim parsed As Date
            If TypeOf value Is Date Then
                parsed = CDate(value)
            ElseIf Not Date.TryParseExact(CStr(value).Trim(), New String() {"MM/dd/yyyy", "M/d/yyyy", "MM-dd-yyyy", "yyyy-MM-dd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then
                parsed = Date.Parse(CStr(value), Globalization.CultureInfo.CurrentCulture)
            End If
            Return parsed.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Sub ReadFrom(ByVal values As Dictionary(Of String, String))
            For Each pair In values.Where(Function(p) p.Key.StartsWith("Schedule.", StringComparison.OrdinalIgnoreCase))
                _values(pair.Key.Substring("Schedule.".Length)) = pair.Value
            Next
        End Sub

        Friend Sub WriteTo(ByVal lines As List(Of String))
            lines.AddRange(_values.Select(Function(p) "Schedule." & p.Key & "=" & p.Value))
        End Sub
    End Class

End Namespace
