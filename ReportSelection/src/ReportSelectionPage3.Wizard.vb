''' <summary>
''' The Quick Reports wizard's page flow, driven by ReportWizardForm: this report selection page
''' first, then the scope and URL page of the chosen report's category (web application, site or
''' list), built for the chosen report on the way forward. Both pages edit the same TreeNodeData.
''' </summary>
Partial Public Class ReportSelectionPage3

    ' Back and Next follow the form's reading: True disables Back, and True disables Next and
    ' enables Finish.
    Public Event Button_Update(ByVal BackEnabled As Boolean, ByVal NextEnabled As Boolean, ByVal Page As WizardTypes.ReportPageBase)
    Public Event Screen_Update(ByVal OldPage As WizardTypes.ReportPageBase, ByVal NewPage As WizardTypes.ReportPageBase)
    Public Event NavigationButton_Update(ByVal BackEnabled As Boolean, ByVal NextEnabled As Boolean, ByVal Page As WizardTypes.ReportPageBase)

    Private _currentPage As WizardTypes.ReportPageBase = Me
    Private _scopePage As WizardTypes.ReportPageBase

    Public Sub wizardManager_Load()
        Dock = DockStyle.Fill
        EnterPage()
        RaiseEvent Screen_Update(Nothing, Me)
        RaiseEvent Button_Update(True, False, Me)
    End Sub

    Public Function GetCurrentPage() As WizardTypes.ReportPageBase
        Return _currentPage
    End Function

    Public Sub MoveTo(ByVal direction As WizardTypes.MoveDirection)
        If direction = WizardTypes.MoveDirection.Forward AndAlso _currentPage Is Me Then
            If Not LeavePage(WizardTypes.MoveDirection.Forward) Then Exit Sub
            If _scopePage Is Nothing Then
                Select Case UCase(m_reportWiz.Tooltip)
                    Case "WEBAPPLICATION"
                        _scopePage = New VirtualServerScopeUrlPage(m_reportWiz)
                    Case "SITE"
                        _scopePage = New SiteAreaScopeUrlPage(m_reportWiz)
                    Case "LIST"
                        _scopePage = New ListScopeUrlPage(m_reportWiz)
                End Select
                If _scopePage Is Nothing Then
                    EnterPage()
                    Exit Sub
                End If
                _scopePage.Dock = DockStyle.Fill
                _scopePage.Parent = Parent
                ' The page is built after the report was chosen (AfterSelect clears the flag), and
                ' the designer's Checked settings raised its CheckedChanged, which marks the page
                ' as edited. A new page is not, so it takes the report's scope defaults and the
                ' open report's URL and scope (BeforeDisplay).
                DatabaseManager.ScheduleEnabled = False
            End If
            _currentPage = _scopePage
            _scopePage.EnterPage()
            RaiseEvent Screen_Update(Me, _scopePage)
            RaiseEvent Button_Update(False, True, _scopePage)
        ElseIf direction = WizardTypes.MoveDirection.Backward AndAlso _currentPage IsNot Me Then
            Dim oldPage As WizardTypes.ReportPageBase = _currentPage
            oldPage.LeavePage(WizardTypes.MoveDirection.Backward)
            _currentPage = Me
            EnterPage()
            RaiseEvent Screen_Update(oldPage, Me)
            RaiseEvent Button_Update(True, False, Me)
        End If
    End Sub

    ''' <summary>
    ''' Records the chosen report's category (WEBAPPLICATION, SITE or LIST) in the selection and
    ''' drops the scope page built for an earlier choice.
    ''' </summary>
    Private Sub ApplyReportCategory()
        m_reportWiz.Tooltip = Pelvera.PELMEDOR.DataTableOperations.GetReportCategoryKey(CategoryResolver.GetCategory(m_reportWiz.Label))
        If _scopePage IsNot Nothing Then
            _scopePage.Dispose()
            _scopePage = Nothing
        End If
    End Sub
End Class
