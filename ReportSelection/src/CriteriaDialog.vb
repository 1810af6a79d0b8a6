''' <summary>
''' Lets the user tick the other URLs of the report (column 1 of ReportManager.SnapshotGrid) that the
''' criteria just defined also apply to. TNodes holds the ticked tree.
''' </summary>
Public Class CriteriaDialog
    Inherits Form

    Public TNodes As New TreeView
    Friend WithEvents OkButton As New Button
    Friend WithEvents CancelDialogButton As New Button

    Public Sub New(ByVal title As String, ByVal currentUrl As String)
        Text = "Apply " & title & " To"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(360, 300)
        TNodes.SetBounds(12, 12, 336, 240)
        TNodes.CheckBoxes = True
        OkButton.Text = "OK"
        OkButton.DialogResult = DialogResult.OK
        OkButton.SetBounds(192, 264, 75, 23)
        CancelDialogButton.Text = "Cancel"
        CancelDialogButton.DialogResult = DialogResult.Cancel
        CancelDialogButton.SetBounds(273, 264, 75, 23)
        Controls.AddRange(New Control() {TNodes, OkButton, CancelDialogButton})
        AcceptButton = OkButton
        CancelButton = CancelDialogButton
        If ReportManager.SnapshotGrid IsNot Nothing Then
            For i As Integer = 0 To ReportManager.SnapshotGrid.RowCount - 1
                Dim url As String = CStr(ReportManager.SnapshotGrid(1, i).Value)
                If url <> "" AndAlso url <> currentUrl AndAlso TNodes.Nodes.Find(url, False).Length = 0 Then
                    TNodes.Nodes.Add(url, url)
                End If
            Next
        End If
    End Sub
End Class
