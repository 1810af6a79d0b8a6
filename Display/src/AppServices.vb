' The program's services under the names that ReportScheduler and TextUpdater call them by.
Namespace Global.App.Bootstrap

    Public Module AppServices
        Public ReadOnly Forms As New AppForms
    End Module

    Public Class AppForms
        ''' <summary>
        ''' The schedule window is the running TaskRunnerForm. It is found among the open forms,
        ''' because the worker thread reads it too and My.Forms keeps a default instance per thread;
        ''' before the window opens, the default instance is the one that becomes the main form.
        ''' </summary>
        Public ReadOnly Property ScheduleForm As Global.Display.TaskRunnerForm
            Get
                For Each openForm As Form In Application.OpenForms
                    If TypeOf openForm Is Global.Display.TaskRunnerForm Then Return CType(openForm, Global.Display.TaskRunnerForm)
                Next
                Return Global.Display.My.MyProject.Forms.TaskRunnerForm
            End Get
        End Property
    End Class

End Namespace
