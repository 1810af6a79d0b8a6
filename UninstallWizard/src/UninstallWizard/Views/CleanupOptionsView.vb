' Shows the uninstall wizard page where the user picks cleanup actions, and copies those choices
' into the shared ApplicationState. Validate requires worker-file cleanup or product uninstall
' before moving on. Save writes all three checkbox states and then calls the base Save. Back, Next
' and Finish availability comes from the Navigator's neighbouring view names.
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Imports AppState

Namespace UninstallWizard.Views
Friend Class CleanupOptionsView
    Inherits FormView
    Implements IWizardViewTransition

    ''' <summary>
    ''' Supplied by the caller and written by Save, so later steps read the choices from it.
    ''' </summary>
    Private _UninstallInformation As ApplicationState

    Friend Sub New(ByVal viewName As String, ByVal uninstallInformation As ApplicationState)
        MyBase.New(viewName)
        _UninstallInformation = uninstallInformation
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public ReadOnly Property SupportsCancel() As Boolean Implements IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsFinish() As Boolean Implements IWizardViewTransition.SupportsFinish
        Get
            ' Finish is offered only on the last view, when there is no next view name.
            Return Navigator.NextViewName = String.Empty
        End Get
    End Property

    Public ReadOnly Property SupportsBack() As Boolean Implements IWizardViewTransition.SupportsBack
        Get
            Return Not (Navigator.PreviousViewName = String.Empty)
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements IWizardViewTransition.SupportsNext
        Get
            Return Not (Navigator.NextViewName = String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Going back skips Validate, so the user can leave with nothing selected.
    ''' </summary>
    Public ReadOnly Property ValidateOnBack() As Boolean Implements IWizardViewTransition.ValidateOnBack
        Get
            Return False
        End Get
    End Property

    Public Overrides Function Validate() As Boolean
        ' Exported-reports cleanup on its own does not pass, since that option depends on the
        ' other two.
        If CleanupWorkerFilesOption.Checked Or UninstallProductOption.Checked Then Return True
        MessageBox.Show("Select atleast one cleanup option to proceed", "SharePoint Farm Reporter Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Return False
    End Function

    Public Overloads Overrides Sub Save()
        Try
            ' Checked is read even when the box is disabled.
            _UninstallInformation.CleanupExportedReports = CleanupExportedReportsOption.Checked
            _UninstallInformation.CleanupWorkerFiles = CleanupWorkerFilesOption.Checked
            _UninstallInformation.UninstallProduct = UninstallProductOption.Checked
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanupOptionsView", "Save", ex.Message)
        Finally
            ' Runs in Finally, so the base Save still happens after a logged failure.
            MyBase.Save()
        End Try
    End Sub


    ''' <summary>
    ''' Exported-reports cleanup can be used only when at least one of the two main options is
    ''' checked.
    ''' </summary>
    Private Sub CleanupOptions_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CleanupWorkerFilesOption.CheckedChanged, UninstallProductOption.CheckedChanged
        If CleanupWorkerFilesOption.Checked Or UninstallProductOption.Checked Then
            CleanupExportedReportsOption.Enabled = True
            CleanupExportedReportsLabel.Enabled = True
        Else
            CleanupExportedReportsOption.Enabled = False
            CleanupExportedReportsLabel.Enabled = False
        End If
        IsDirty = True
    End Sub
End Class
End Namespace
