''' <summary>
''' Shows the given string on the schedule form's status label; DoNothing's body is empty.
''' </summary>
Public Class TextUpdater

    Public Shared Sub SetText(ByVal e As String)
        App.Bootstrap.AppServices.Forms.ScheduleForm.StatusLabel.Text = e
    End Sub

    Public Shared Sub DoNothing(ByVal e As Integer)
    End Sub

End Class
