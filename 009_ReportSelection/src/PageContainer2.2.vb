Partial Public Class PageContainer2
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' True when the wizard starts from a report already chosen, so the report selection page is
    ''' left out.
    ''' </summary>
    Private IsOther As Boolean
    Private oPStileClass As ReportSelectionPage
    Private KRSelection As HeaderPanel
    Private S7DefinePRTaskPage As FooterPanel
    Private SummaryPage As NavigationPanel
End Class

''' <summary>
''' The custom-report wizard's pages after the report selection. Nothing in the project defines what
''' they show; each is an empty page with its title.
''' </summary>
Public Class HeaderPanel
    Inherits WizardTypes.ReportPageBase
    Public Sub New(ByVal isOther As Boolean)
        Title = "Select Fields"
    End Sub
End Class

Public Class FooterPanel
    Inherits WizardTypes.ReportPageBase
    Public Sub New(ByVal isOther As Boolean)
        Title = "Define Criteria"
    End Sub
End Class

Public Class NavigationPanel
    Inherits WizardTypes.ReportPageBase
    Public Sub New(ByVal isOther As Boolean)
        Title = "Summary"
    End Sub
End Class
