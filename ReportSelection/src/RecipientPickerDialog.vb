''' <summary>
''' Edits the e-mail recipients of the current report (ReportManager.CurrentReport.eMailRecipients),
''' one address per line; OK stores them joined by ";".
''' </summary>
Public Class RecipientPickerDialog
    Inherits Form

    Friend WithEvents RecipientsBox As New TextBox
    Friend WithEvents OkButton As New Button
    Friend WithEvents CancelDialogButton As New Button

    Public Sub New()
        Text = "E-mail Recipients"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(360, 240)
        RecipientsBox.Multiline = True
        RecipientsBox.ScrollBars = ScrollBars.Vertical
        RecipientsBox.SetBounds(12, 12, 336, 180)
        ' Stored recipients are split on ";", trimmed, and empty entries are dropped, one per
        ' line. Example: "a@x; ;b@y" shows as two lines, a@x and b@y.
        RecipientsBox.Text = Join(ReportManager.CurrentReport.eMailRecipients.Split(";"c).Select(Function(a) Trim(a)).Where(Function(a) a <> "").ToArray(), vbCrLf)
        ' OK has no DialogResult of its own, so closing with it goes through OkButton_Click, which
        ' stores the recipients first.
        OkButton.Text = "OK"
        OkButton.SetBounds(192, 204, 75, 23)
        CancelDialogButton.Text = "Cancel"
        CancelDialogButton.DialogResult = DialogResult.Cancel
        CancelDialogButton.SetBounds(273, 204, 75, 23)
        Controls.AddRange(New Control() {RecipientsBox, OkButton, CancelDialogButton})
        CancelButton = CancelDialogButton
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkButton.Click
        ' Example: lines " a@x", "" and "b@y " give "a@x;b@y". Cancel never reaches here, so it
        ' leaves CurrentReport unchanged.
        ReportManager.CurrentReport.eMailRecipients = Join(RecipientsBox.Lines.Select(Function(a) Trim(a)).Where(Function(a) a <> "").ToArray(), ";")
        ' Setting DialogResult closes the modal dialog and returns OK to the caller.
        DialogResult = DialogResult.OK
    End Sub
End Class
