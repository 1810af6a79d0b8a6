''' <summary>
''' Lets the user pick other reports of the task, of the same scope level, to receive the settings
''' just made on a wizard page. On OK the chosen reports get them through
''' ReportManager.UpdateApplyToValues, with the page name given here ("ScopeandURL", "CriteriaPage",
''' "DeliveryOptions" or "FileSettings").
''' </summary>
Public Class ApplyToDialog
    Inherits Form

    Friend WithEvents ReportList As New CheckedListBox
    Friend WithEvents OkButton As New Button
    Friend WithEvents CancelDialogButton As New Button
    Private ReadOnly _pageName As String

    Public Sub New(ByVal scopeLevel As String, ByVal pageName As String)
        _pageName = pageName
        Text = "Apply To"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(360, 300)
        ReportList.SetBounds(12, 12, 336, 240)
        ReportList.CheckOnClick = True
        OkButton.Text = "OK"
        OkButton.SetBounds(192, 264, 75, 23)
        CancelDialogButton.Text = "Cancel"
        CancelDialogButton.DialogResult = DialogResult.Cancel
        CancelDialogButton.SetBounds(273, 264, 75, 23)
        Controls.AddRange(New Control() {ReportList, OkButton, CancelDialogButton})
        CancelButton = CancelDialogButton
        If ReportManager.ReportGrid IsNot Nothing Then
            For Each row As DataGridViewRow In ReportManager.ReportGrid.Rows
                Dim name As String = CStr(row.Cells(0).Value)
                If row.Visible AndAlso name <> "" AndAlso name <> ReportManager.CurrentReport.ReportName AndAlso Not ReportList.Items.Contains(name) _
                    AndAlso ReportManager.GetReportScopeLevel(name) = scopeLevel Then
                    ReportList.Items.Add(name)
                End If
            Next
        End If
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkButton.Click
        Dim names(ReportList.CheckedItems.Count - 1) As String
        ReportList.CheckedItems.CopyTo(names, 0)
        If names.Length > 0 Then ReportManager.UpdateApplyToValues(_pageName, names)
        DialogResult = DialogResult.OK
    End Sub
End Class
