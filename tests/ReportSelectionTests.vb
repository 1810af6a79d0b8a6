Imports System.IO
Imports Pelvera.PELMEDOR
Imports ReportSelection
Imports WizardTypes
Imports Xunit

''' <summary>
''' The report wizards of 009 driven through their own pages against the SharePoint stand-in's
''' sample farm: the Quick Reports wizard's choice as the report windows read it, and a task saved
''' by the task wizard.
''' </summary>
Public Class ReportSelectionTests
    Implements IDisposable

    Private ReadOnly _appData As String = Path.Combine(Path.GetTempPath(), "spfr-reportselection-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_appData)
        Common.CommonAppDataPath = _appData
        Dim bin As String = Path.GetDirectoryName(GetType(ReportSelectionTests).Assembly.Location)
        If Environment.GetEnvironmentVariable("SPFR_FARM_FILE") Is Nothing Then
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", Path.Combine(bin, "SampleFarm.xml"))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(_appData, True)
        Catch
        End Try
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Function FindNode(ByVal nodes As TreeNodeCollection, ByVal text As String) As TreeNode
        For Each node As TreeNode In nodes
            If node.Text = text Then Return node
            Dim inner As TreeNode = FindNode(node.Nodes, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub QuickReportsWizardGivesTheChosenReportScopeAndUrl()
        Const siteUrl As String = "http://sp2010/sites/hr"
        Using wizard As New ReportWizardForm()
            wizard.Show()
            Dim tree As TreeView = Find(Of TreeView)(wizard.ReportPage, "Tvw_Reports")
            tree.SelectedNode = FindNode(tree.Nodes, "Site Summary")
            wizard.ReportPage.MoveTo(MoveDirection.Forward)
            Dim scopePage As ReportPageBase = wizard.ReportPage.GetCurrentPage()
            Assert.IsType(Of SiteAreaScopeUrlPage)(scopePage)
            Find(Of RadioButton)(scopePage, "optConnectedSiteOnly").Checked = True
            Find(Of ComboBox)(scopePage, "cmbSiteURL").Text = siteUrl
            Find(Of Button)(wizard, "Finish_Button").PerformClick()

            Assert.Equal(DialogResult.OK, wizard.DialogResult)
            Dim chosen As TreeNodeData = CType(wizard.SelectedOptions().Clone(), TreeNodeData)
            Assert.Equal("Site Summary", chosen.GetReportName())
            Assert.Equal("SITE", chosen.GetReportCategory())
            Assert.Equal(3, chosen.GetReportLevel())
            Assert.Equal(siteUrl, chosen.ReportUrl())
            Assert.Equal("Site Summary", Common.GReportName)
            Assert.Equal(siteUrl, Common.GReportURL)
        End Using
    End Sub
End Class
