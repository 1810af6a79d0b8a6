' Offers the user a way to open the error report dialog, and can switch off further alerts. If the
' option box is ticked, both viewing the report and closing this form uncheck the mnuShowAlert
' menu item on MainForm2. Either path leaves DialogResult as Cancel.
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.Office.Application.Logging.ErrorLog

Public Class ErrorMessageForm

    Private Sub cmdView_Click( _
        ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) _
        Handles ViewButton.Click

        ' Any runtime error is logged and execution resumes at the next statement, so a failing
        ' step still lets the later cleanup and DialogResult lines run.
        On Error GoTo PROC_ERR

        If OptionCheckBox.Checked Then
            My.Forms.MainForm2.mnuShowAlert.Checked = False
        End If

        'Show the errorReport Window
        Dim objErrRep As New ErrorReportForm
        If Not objErrRep Is Nothing Then
            objErrRep.ShowDialog()
        End If
        objErrRep.Close()
        objErrRep.Dispose()
        objErrRep = Nothing
        ' When this form is shown with ShowDialog, setting DialogResult closes it, which also
        ' raises FormClosing below.
        Me.DialogResult = DialogResult.Cancel

PROC_EXIT:
        Exit Sub
PROC_ERR:
        ActiveErrorLogWriter.WriteToLog("ErrorMessage", "cmdView_Click()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub

    Private Sub ErrorMessage_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If OptionCheckBox.Checked Then
            My.Forms.MainForm2.mnuShowAlert.Checked = False
        End If
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
