''' <summary>
''' Last page of the task wizard. On entry it puts the report just set up into the task's grid in
''' place of any rows it had there, saves the task (TaskProperties.xml, ReportSettings.xml and
''' ReportExportSettings.xml) and, when the name page asked for one, registers its schedule, then
''' shows the outcome.
''' </summary>
Public Class ReportStatusPage
    Inherits WizardTypes.ReportPageBase

    Friend WithEvents StatusLabel As New Label
    Private ReadOnly _isEdit As Boolean

    ''' <summary>
    ''' True when an existing task is saved again, so its old rows are replaced.
    ''' </summary>
    Public Sub New(ByVal isEdit As Boolean)
        MyBase.New()
        _isEdit = isEdit
        Name = "ReportStatusPage"
        Title = "Task Status"
        StatusLabel.SetBounds(12, 20, 500, 60)
        Controls.Add(StatusLabel)
    End Sub

    Public Property Saved As Boolean

    Private Sub ReportStatusPage_BeforeEnter(ByVal sender As WizardTypes.ReportPageBase) Handles Me.BeforeEnter
        Dim report As ReportSettings = ReportManager.CurrentReport
        Dim name As String = If(DatabaseManager.ReportLoadedFromFile, report.CustomReportName, report.ReportName)
        For i As Integer = ReportManager.ReportGrid.RowCount - 1 To 0 Step -1
            If CStr(ReportManager.ReportGrid.Rows(i).Cells(0).Value) = name Then ReportManager.ReportGrid.Rows.RemoveAt(i)
        Next
        ReportManager.LoadReportDetailsIntoTaskGrid(report, ReportManager.ReportGrid)
        ' A task saved under a name that already stands (the one being modified) replaces its rows.
        ReportManager.TaskWriteSucceeded = _isEdit OrElse Split(DatabaseManager.GetTaskNames(), "|").Contains(ReportManager.LastStatusMessage)
        Saved = ReportManager.WriteTaskDetailsToDatabase(1)
        If Saved Then
            Dim nameAndSchedule As PageValidator = Nothing
            If Parent IsNot Nothing Then nameAndSchedule = Parent.Controls.OfType(Of PageValidator)().FirstOrDefault()
            If nameAndSchedule IsNot Nothing AndAlso nameAndSchedule.Schedule IsNot Nothing Then
                DatabaseManager.SetTaskScheduleDetails(ReportManager.LastStatusMessage, ReportManager.LastStatusMessage, nameAndSchedule.Schedule)
            End If
            StatusLabel.Text = "The task '" & ReportManager.LastStatusMessage & "' is saved."
        Else
            StatusLabel.Text = "The task '" & ReportManager.LastStatusMessage & "' could not be saved."
        End If
    End Sub
End Class
