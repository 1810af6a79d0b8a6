' Joins SiteReports' report writers to this class. The writers that only SiteReports holds (Effective Permissions
' of sites, Site Workflows, Audit Log Trimming, Recycle Bin Summary by item) are compiled from
' SiteReports/src (see SiteUsageReports.vbproj); this file holds the field they use and SiteReports' names for this class's
' members.
Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    Private UserList As SPList

    ' SiteReports' names for members of this class, read by the writers compiled from SiteReports.
    Private Property _includeHidden As Boolean
        Get
            Return _isScheduledTask
        End Get
        Set(ByVal value As Boolean)
            _isScheduledTask = value
        End Set
    End Property

    Private Function SPCheckAbort() As Boolean
        Return NeedToCancelReportDataCollection2()
    End Function

    Private Sub CheckSitePermissions(ByVal web As SPWeb)
        CheckSitePermission2(web)
    End Sub

    Private Function IsCancelProcessing() As Boolean
        Return NeedToCancelReportDataCollection2()
    End Function

    Private Sub NodeProgressUpdates(ByVal message As String, ByVal percent As Integer)
        UpdateProgressStatus2(message, percent)
    End Sub

    ' SiteReports' name for the process updater; only its Shared members are read.
    Private CancelMonitor As Pelvera.PELMEDOR.UniversalUpdater

    Private Function IsCancellationRequested() As Boolean
        Return NeedToCancelReportDataCollection2()
    End Function

    Private Sub UpdateStatus(ByVal message As String, ByVal percent As Integer)
        UpdateProgressStatus2(message, percent)
    End Sub

    Private Function CheckCancelPress() As Boolean
        Return NeedToCancelReportDataCollection2()
    End Function

    Private ReadOnly Property MarqueeRunner As Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource
        Get
            Return TaskRunnerEvents
        End Get
    End Property
End Class
