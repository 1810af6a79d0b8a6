' Assembles a sequence of report-setup pages whose makeup depends on whether a web application
' report is being set up. The constructor stores its flags, starts a new ReportSettings on the
' shared ReportManager and records the grid there. It then calls InitializePages, which creates
' each page and adds it through AddPage. The pages work on that shared report and grid, so they
' see the state reset here.
Imports Pelvera.Office.Application.Logging

Public Class PageContainer

    Private WithEvents controller As ReportSelectionPage2

    Private selectionPage As ReportSelectionPage2
    ''' <summary>
    ''' Shared across all instances and reassigned only when a scope page is created, so otherwise
    ''' it keeps whatever an earlier instance set.
    ''' </summary>
    Friend Shared scopePage As ScopeAndUrlPage
    Private criteriaPage As CriteriaPage
    Private deliveryPage As DeliveryOptionsPage
    Private pageValidator As PageValidator
    Private statusPage As ReportStatusPage

    Private isWebApplication As Boolean
    Private dataGrid As DataGridView

    ''' <summary>
    ''' Set from the constructor's isWizard argument and passed on only to the criteria page.
    ''' </summary>
    Private isReadOnly As Boolean

    ''' <summary>
    ''' The three fields are set before InitializePages runs, because InitializePages reads them to choose
    ''' and configure the pages.
    ''' </summary>
    Sub New(ByRef gridView As DataGridView, ByVal isSharePoint As Boolean, ByVal isWizard As Boolean)
        isWebApplication = isSharePoint
        dataGrid = gridView
        isReadOnly = isWizard
        ' The pages edit this report and the task's grid.
        ReportManager.CurrentReport = New ReportSettings
        ReportManager.ReportGrid = gridView
        InitializePages()
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub


    Public Sub InitializePages()
        Try

            ' Pages are added in a fixed order: selection, scope, criteria, delivery, validation,
            ' status. Only the first two are optional.
            If Not isWebApplication Then
                selectionPage = New ReportSelectionPage2(dataGrid, isWebApplication)
                AddPage(selectionPage)
            End If

            Dim showScopePage As Boolean

            If isWebApplication Then
                ' Any one matching key hides the scope page. For example, with key "Managed Paths"
                ' in web mode, only the criteria, delivery, validation and status pages are added.
                If (ReportManager.CurrentReport.key = "Web Application Summary") Or (ReportManager.CurrentReport.key = "Web Application Use Confirmation and Deletion") Or (ReportManager.CurrentReport.key = "Self Service Site Management") Or (ReportManager.CurrentReport.key = "Web Application General Settings") Or (ReportManager.CurrentReport.key = "Web Application E-Mail Settings") Or (ReportManager.CurrentReport.key = "Content Databases") Or (ReportManager.CurrentReport.key = "Data Retrieval Settings") Or (ReportManager.CurrentReport.key = "Web Part Pages Security") Or (ReportManager.CurrentReport.key = "Web Application User Permissions") Or (ReportManager.CurrentReport.key = "Managed Metadata Collection") Or (ReportManager.CurrentReport.key = "Managed Paths") Then
                    showScopePage = False
                Else
                    showScopePage = True
                End If
            Else
                showScopePage = True
            End If

            ' Always true outside web mode, whatever the key.
            If showScopePage Then
                scopePage = New ScopeAndUrlPage()
                AddPage(scopePage)
            End If


            criteriaPage = New CriteriaPage(isWebApplication, isReadOnly)
            AddPage(criteriaPage)

            deliveryPage = New DeliveryOptionsPage(isWebApplication)
            AddPage(deliveryPage)

            pageValidator = New PageValidator()
            AddPage(pageValidator)

            statusPage = New ReportStatusPage(False)
            AddPage(statusPage)
        Catch ex As Exception
            ' If any step throws, the remaining pages are not added. The message is logged and
            ' the exception is passed on to the caller.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageContainer", "Initialize()", ex.Message)
            Throw
        End Try

    End Sub

End Class
