' Stands in for the Windows Task Scheduler 2.0 COM class "Schedule.Service" (CreateObject finds
' TaskService by its ProgId). It works on the same task files as PELMEDORScheduleMgr.JobScheduler:
' the root folder "\" holds every task; a registered definition keeps the run level and account.

Namespace PELMEDORScheduleMgr

    <ProgId("Schedule.Service")>
    Public Class TaskService
        Public ReadOnly Property Connected As Boolean

        ''' <summary>Connects to this machine's scheduler; other servers can't be reached here.</summary>
        Public Sub Connect(Optional ByVal serverName As Object = Nothing, Optional ByVal user As Object = Nothing, Optional ByVal domain As Object = Nothing, Optional ByVal password As Object = Nothing)
            If serverName IsNot Nothing AndAlso CStr(serverName) <> "" AndAlso Not String.Equals(CStr(serverName), Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                Throw New COMException("The task scheduler of '" & CStr(serverName) & "' can't be reached.", &H800706BA)
            End If
            _Connected = True
        End Sub

        Public Function GetFolder(ByVal folderPath As String) As TaskFolder
            If Not Connected Then Throw New COMException("Connect to the task scheduler first.", &H80070005)
            If folderPath <> "\" Then Throw New COMException("The folder '" & folderPath & "' does not exist.", &H80070002)
            Return New TaskFolder()
        End Function
    End Class

    Public Class TaskFolder
        Public ReadOnly Property Path As String = "\"

        Public Function GetTask(ByVal taskName As String) As RegisteredTask
            Return New RegisteredTask(New JobScheduler().Job(taskName))
        End Function

        Public Function GetTasks(ByVal flags As Integer) As RegisteredTask()
            Dim scheduler As New JobScheduler()
            Return scheduler.TaskNames().Select(Function(n) New RegisteredTask(scheduler.Job(n))).ToArray()
        End Function

        Public Sub DeleteTask(ByVal taskName As String, ByVal flags As Integer)
            Call New JobScheduler().DeleteTask(taskName)
        End Sub

        ''' <summary>
        ''' Saves the definition under taskName (flags 4, create or update, is the only use). A
        ''' user id, when given, becomes the task's account; the password is not kept.
        ''' </summary>
        Public Function RegisterTaskDefinition(ByVal taskName As String, ByVal definition As TaskDefinition, ByVal flags As Integer, ByVal userId As Object, ByVal password As Object, ByVal logonType As Integer, Optional ByVal sddl As Object = Nothing) As RegisteredTask
            Dim scheduler As New JobScheduler()
            Dim job As ScheduledJob
            Try
                job = scheduler.EditTask(taskName)
            Catch ex As COMException
                scheduler.AddTask(taskName)
                job = scheduler.EditTask(taskName)
            End Try
            job.ApplicationName = definition.Source.ApplicationName
            job.Parameters = definition.Source.Parameters
            job.RunLevel = definition.Principal.RunLevel
            If userId IsNot Nothing AndAlso CStr(userId) <> "" Then job.Account = CStr(userId)
            scheduler.SaveTask()
            Return New RegisteredTask(scheduler.Job(taskName))
        End Function
    End Class

    Public Class RegisteredTask
        Friend Sub New(ByVal job As ScheduledJob)
            Definition = New TaskDefinition(job)
        End Sub

        Public ReadOnly Property Definition As TaskDefinition

        Public ReadOnly Property Name As String
            Get
                Return Definition.Source.Name
            End Get
        End Property

        ''' <summary>Starts the task's command line now.</summary>
        Public Sub Run(Optional ByVal parameters As Object = Nothing)
            Definition.Source.Run()
        End Sub
    End Class

    Public Class TaskDefinition
        Friend ReadOnly Source As ScheduledJob

        Friend Sub New(ByVal job As ScheduledJob)
            Source = job
            Principal = New TaskPrincipal() With {.RunLevel = job.RunLevel, .UserId = job.Account}
        End Sub

        Public ReadOnly Property Principal As TaskPrincipal
    End Class

    Public Class TaskPrincipal
        ''' <summary>0 least privileges, 1 highest.</summary>
        Public Property RunLevel As Integer
        Public Property UserId As String = ""
    End Class

End Namespace
