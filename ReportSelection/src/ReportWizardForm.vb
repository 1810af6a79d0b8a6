' Runs a report wizard in which one hosted ReportSelectionPage3 does the paging, while this form
' drives it with Back and Next and mirrors its events into the banner and buttons. On Finish it
' decides whether the chosen node may be reported on. If so, it sets DialogResult to OK and copies
' the node's tooltip, label, key and a level-based scope text into Common globals. LoadSettings
' switches to a modify mode that the Shown handler turns into a single OK step.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application

Public Class ReportWizardForm

    Public WithEvents ReportPage As ReportSelectionPage3

    Public Sub UpdateTitle(Optional ByVal IsBringConfigToFocus As Boolean = False)
        Me.Text = "SharePoint Farm Reporter Quick Reports Wizard - " & Environment.MachineName.ToString
    End Sub

    Private Sub QuickReportsWizard_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Only a Cancel result asks for confirmation, and answering No keeps the wizard open;
        ' Abort, set by Cancel in modify mode, closes without asking.
        If Me.DialogResult = Windows.Forms.DialogResult.Cancel Then
            If MsgBox("Do you want to cancel from Quick Reports wizard?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, Common.Product._shortName) = MsgBoxResult.Yes Then
                e.Cancel = False
            Else
                e.Cancel = True
            End If
        End If

    End Sub

    Private Sub QuickReportsWizard_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler

        ' The page receives the node Selection holds when the form loads, so LoadSettings must
        ' replace Selection before this runs for the page to get that node.
        ReportPage = New ReportSelectionPage3(CurrentSelection)

        ReportPage.Parent = WizardContainerPanel
        ReportPage.wizardManager_Load()
        Exit Sub

ErrorHandler:
        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("QuickReportsWizard", "QuickReportsWizard_Load()", Err.Number & vbTab & Err.Description)
    End Sub

    Private Sub Next_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextButton.Click
        CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)

        If Not ReportPage Is Nothing Then
            ReportPage.MoveTo(WizardTypes.MoveDirection.Forward)
            Me.Focus()
            FinishButton.Focus()
        End If

    End Sub

    Private Sub Back_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Back_Button.Click
        ReportPage.MoveTo(WizardTypes.MoveDirection.Backward)
        Me.Focus()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' In modify mode Finish reads "O&K", which becomes "OK" once the ampersand is removed;
        ' Abort plus an explicit Close then skips the FormClosing prompt, which reacts only to
        ' Cancel.
        If (FinishButton.Text.Replace("&", "") <> "OK") Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Abort
            Me.Close()
        End If

    End Sub

    Private Sub Finish_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FinishButton.Click
        On Error GoTo ErrorHandler

        ' canLoadReportScope starts true and is cleared only by the permission check, so for site
        ' and list nodes the page's IsReportRequestAllowed check below still applies.
        Dim canLoadReportScope As Boolean = True
        Dim reportScope As Boolean = False
        Dim canLoadReporting As Boolean = False
        Dim result As String

        Common.filterString = Nothing

        ' For web application nodes, the listed site collection reports need a permission check
        ' only at level 1, an empty label needs none, and any other label always needs one.
        If CurrentSelection.Tooltip.ToLower() = "webapplication" Then
            Select Case CurrentSelection.Label

                Case "Site Collection Features", "Site Collection Summary", "Site Collection Administrators", "Site Collection Quotas and Locks", "Page Visits", "Site Collection Workflow Templates", "Blocked File Types", "SharePoint Designer Settings - Site Collection Level", "Alternate Access Mappings", "Authentication Providers", "Sandboxed Solutions", "Managed Metadata Collection"
                    If (CurrentSelection.Level = 1) Then
                        reportScope = True
                    End If
                    canLoadReportScope = True
                    canLoadReporting = True

                Case ""
                Case Else
                    reportScope = True

            End Select
        End If

        ' A non-empty message blocks the report; an empty one allows it but clears
        ' canLoadReportScope, so the page check below then runs only if the current page is named
        ' ReportSelectionPage.
        If (reportScope = True) Then
            result = Common.CheckUserPermissionInSharePoint()
            If result <> "" Then
                MsgBox(result, MsgBoxStyle.Exclamation, Common.Product._shortName)
                canLoadReportScope = False
                canLoadReporting = False
            Else
                canLoadReportScope = False
                canLoadReporting = True
            End If
        End If

        If CurrentSelection.Tooltip.ToLower() = "site" Or CurrentSelection.Tooltip.ToLower() = "list" Then
            canLoadReporting = True
        End If

        ' For example, Label "Page Visits" at level 1 with a non-empty permission message ends
        ' with both flags true, so it still proceeds if the page allows the request.
        If (CurrentSelection.Tooltip.ToLower() = "webapplication" AndAlso CurrentSelection.Label = "Page Visits" AndAlso CurrentSelection.Level = 1) Then
            canLoadReporting = True
            canLoadReportScope = True
        End If

        If (canLoadReportScope = True) Or ((Me.ReportPage.GetCurrentPage.Name) = "ReportSelectionPage") Then
            If (ReportPage.GetCurrentPage.IsReportRequestAllowed = True And canLoadReporting = True) Then
                canLoadReporting = True
            Else
                canLoadReporting = False
            End If
        End If

        If canLoadReporting = True Then

            Me.DialogResult = Windows.Forms.DialogResult.OK
            ReportPage.GetCurrentPage.GetFinalNode()

            Common.GReportCategory = CurrentSelection.Tooltip
            Common.GReportName = CurrentSelection.Label
            Common.GReportURL = CurrentSelection.Key

            ' Levels outside 1 to 3 leave GReportScope at its earlier value.
            If CurrentSelection.Level = 1 Then
                Common.GReportScope = "All lists in the connected site and its sub-sites"
            ElseIf CurrentSelection.Level = 2 Then
                Common.GReportScope = "All lists in the connected site"
            ElseIf CurrentSelection.Level = 3 Then
                Common.GReportScope = "Connected list only"
            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

        Exit Sub

ErrorHandler:
        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("QuickReportsWizard", "Finish_Button_Click()", Err.Number & vbTab & Err.Description)
    End Sub

    Private Sub WizardManager_Button_Update(ByVal BackEnabled As Boolean, ByVal NextEnabled As Boolean, ByVal Page As WizardTypes.ReportPageBase) Handles ReportPage.Button_Update
        ' Back and Next take the inverse of the event's flags while Finish takes NextEnabled
        ' unchanged, so Next and Finish always end up in opposite states.
        Back_Button.Enabled = Not BackEnabled

        NextButton.Enabled = Not NextEnabled
        FinishButton.Enabled = NextEnabled
    End Sub

    Private Sub _WizardManager_Screen_Update(ByVal OldPage As WizardTypes.ReportPageBase, ByVal NewPage As WizardTypes.ReportPageBase) Handles ReportPage.Screen_Update
        If Not NewPage Is Nothing Then
            BannerTitleLabel.Text = NewPage.GetTitle()
            BannerDescriptionLabel.Text = NewPage.GetDescription()
        End If
    End Sub

    Private Sub _WizardManager_NavigationButton_Update(ByVal BackEnabled As Boolean, ByVal NextEnabled As Boolean, ByVal Page As WizardTypes.ReportPageBase) Handles ReportPage.NavigationButton_Update
        ' Same Next and Finish mapping as Button_Update, with Back left untouched.
        NextButton.Enabled = Not NextEnabled
        FinishButton.Enabled = NextEnabled
    End Sub
    Public Selection As New TreeNodeData
    Public ReadOnly Property CurrentSelection() As TreeNodeData
        Get
            Return Selection
        End Get
    End Property


    Private _modifyReport As Boolean = False
    Public Sub LoadSettings(ByVal p_ReportName As TreeNodeData)
        _modifyReport = True
        Selection = p_ReportName
    End Sub

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Modify mode jumps one step forward and hides Back and Next, leaving OK as the only way
        ' on.
        If _modifyReport = True Then
            ReportPage.MoveTo(WizardTypes.MoveDirection.Forward)
            Me.Focus()
            Back_Button.Visible = False
            NextButton.Visible = False

            FinishButton.Text = "O&K"
            Me.Text = "Modify Report"
            BannerDescriptionLabel.Text = "You can change scope / URL / duration of the report here. Click OK to re-generate the report now."
            BannerTitleLabel.Text = "Modify report parameters"

            FinishButton.Focus()
        End If
    End Sub
End Class
