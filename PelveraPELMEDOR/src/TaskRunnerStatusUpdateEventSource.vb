''' <summary>
''' This class acts as the EventSource in the UI Tier; 
''' UI classes that listen to the task runner events require an instance of this class.
''' </summary>
Public Class TaskRunnerStatusUpdateEventSource

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so the task runner can report progress
    ''' before any screen listens.
    ''' </summary>
    Public Event TaskRunnerStatusUpdate As TaskRunnerStatusUpdateEventHandler
    ''' <summary>
    ''' The cancel and marquee events pass a plain Boolean instead of an EventArgs object.
    ''' </summary>
    Public Event TaskRunnerCancel As TaskRunnerCancelEventHandler
    Public Event TaskRunnerMarquee As TaskRunnerMarqueeEventHandler

    ''' <summary>
    ''' Use this overload to report overall progress only. Report name, status text and step
    ''' percentage stay empty on the event args.
    ''' </summary>
    Public Sub OnTaskRunnerStatusUpdate(ByVal overAllpercentageCompleted As Integer)

        RaiseEvent TaskRunnerStatusUpdate(Me, New TaskRunnerStatusUpdateEventArgs(overAllpercentageCompleted))

    End Sub

    ''' <summary>
    ''' The overloads are chosen by the type of the second argument: an Integer gives status with a
    ''' percentage, and a String gives report name with status.
    ''' </summary>
    Public Sub OnTaskRunnerStatusUpdate(ByVal status As String, ByVal percentageCompleted As Integer)

        RaiseEvent TaskRunnerStatusUpdate(Me, New TaskRunnerStatusUpdateEventArgs(status, percentageCompleted))

    End Sub

    Public Sub OnTaskRunnerStatusUpdate(ByVal reportName As String, ByVal status As String)

        RaiseEvent TaskRunnerStatusUpdate(Me, New TaskRunnerStatusUpdateEventArgs(reportName, status))

    End Sub

    ''' <summary>
    ''' Method to raise the cancel status of the task runner.
    ''' </summary>
    ''' <param name="canAllowCancel">The status of cancellation.</param>
    Public Sub OnTaskRunnerCancel(ByVal canAllowCancel As Boolean)

        RaiseEvent TaskRunnerCancel(Me, canAllowCancel)

    End Sub

    ''' <summary>
    ''' Method to set the style of the marquee progress bar.
    ''' </summary>
    ''' <param name="marquee">if set to <c>true</c> turns the ProgressBarStyle to Marquee; otherwise continuous.</param>
    Public Sub OnTaskRunnerMarquee(ByVal marquee As Boolean)

        RaiseEvent TaskRunnerMarquee(Me, marquee)

    End Sub
End Class
