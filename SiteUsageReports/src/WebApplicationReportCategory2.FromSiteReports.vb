' Joins SiteReports' report writers to this class. The writers that only SiteReports holds (Managed Metadata
' Collection, Sandboxed Solutions, Resource Throttling Settings and the two SharePoint Designer
' Settings reports) are compiled from SiteReports/src (see SiteUsageReports.vbproj); this file
' holds the field they use and SiteReports' names for this class's members.
Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter

    Private _rowCounts As New List(Of Integer)

    ' SiteReports' names for members of this class, read by the writers compiled from SiteReports.
    Private Property _siteUrl As String
        Get
            Return _targetUrl
        End Get
        Set(ByVal value As String)
            _targetUrl = value
        End Set
    End Property

    Private ReadOnly Property _reportScope As Integer
        Get
            Return _scopeMode
        End Get
    End Property

    Private WriteOnly Property ProgressTotal As Integer
        Set(ByVal value As Integer)
            _totalCount = value
        End Set
    End Property

    Private WriteOnly Property _processedSiteCount As Integer
        Set(ByVal value As Integer)
            _processedCount = value
        End Set
    End Property

    Private Function IsCancelled() As Boolean
        Return ShouldCancel()
    End Function

    Private Sub UpdateStatus(ByVal message As String, ByVal percent As Integer)
        ReportProgress(message, percent)
    End Sub

    Private Function IsCancellationRequested() As Boolean
        Return ShouldCancel()
    End Function

    Private ReadOnly Property _reportName As String
        Get
            Return ReportName
        End Get
    End Property

    Private Function WriteCancel() As Boolean
        Return ShouldCancel()
    End Function

    ' The SharePoint Designer Settings reports, which SiteReports names ReportContentDatabases2 (web
    ' application level) and ReportSiteCollectionAdmins (site collection level).
    Private Sub ReportDesignerSettings()
        ReportContentDatabases2()
    End Sub

    Private Sub ReportSiteCollectionDesignerSettings()
        ReportSiteCollectionAdmins()
    End Sub
End Class
