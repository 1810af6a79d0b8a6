' Joins SiteReports' report writers to this class. The writers that only SiteReports holds (Effective Permissions
' of lists and list items, List Item Metadata) are compiled from SiteReports/src (see
' SiteUsageReports.vbproj); this file holds the fields they use and SiteReports' names for this class's
' members, plus the per-list step of the effective-permissions reports, which SiteReports has only inside
' its own EnumerateLists2.
Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

    Private _permissionTargets As String
    Private _siteCollectionUrl As String
    Private _siteUserInfoList As SPList

    ' SiteReports' names for members of this class, read by the writers compiled from SiteReports.
    Private Property _web As SPWeb
        Get
            Return _currentWeb
        End Get
        Set(ByVal value As SPWeb)
            _currentWeb = value
        End Set
    End Property

    Private Property _list As SPList
        Get
            Return _currentList
        End Get
        Set(ByVal value As SPList)
            _currentList = value
        End Set
    End Property

    ' The view or content type of the List Item Metadata report (the factory's viewName).
    Private Property _contentTypeName As String
        Get
            Return _viewName
        End Get
        Set(ByVal value As String)
            _viewName = value
        End Set
    End Property

    ' The metadata format of the List Item Metadata report, "View" or a content type (the
    ' factory's metadataFormat).
    Private ReadOnly Property ReportName As String
        Get
            Return _metadataFormat
        End Get
    End Property

    Private Function IsCancellationRequested() As Boolean
        Return ShouldCancelCollection()
    End Function

    Private Sub UpdateStatus(ByVal message As String, ByVal percent As Integer)
        ReportProgress(message, percent)
    End Sub

    Private Function IsCancelled() As Boolean
        Return ShouldCancelCollection()
    End Function

    Private Enum ReportingLogEventId
        ItemLog
    End Enum

    ' SiteReports' status line for the item being read.
    Private Sub ReportingLog(ByVal message As String, ByVal eventId As ReportingLogEventId)
        ReportProgress(message, 0)
    End Sub

    Private Function IsRootWeb(ByVal web As SPWeb) As Boolean
        Return web.IsRootWeb
    End Function

    Private Function ReturnWeb(ByVal web As SPWeb) As SPWeb
        Return web
    End Function

    ' SiteReports' name for the list template filter.
    Private Property _listTemplateNames As String
        Get
            Return _listTemplateFilter
        End Get
        Set(ByVal value As String)
            _listTemplateFilter = value
        End Set
    End Property

    ' SiteReports' name for the report scope (3: the named users or groups).
    Private ReadOnly Property _scopeMode As Integer
        Get
            Return _reportScope
        End Get
    End Property

    Private Enum FeedbackType
        Say
    End Enum

    Private Sub RecordFeedback(ByVal message As String, ByVal kind As FeedbackType)
        ReportProgress(message, 0)
    End Sub

    Private Function IfPressedCancel() As Boolean
        Return ShouldCancelCollection()
    End Function

    ' SiteReports' name for the process updater; only its Shared members are read.
    Private _cancelMonitor As Pelvera.PELMEDOR.UniversalUpdater

    ' SiteReports' per-list step takes the root web and user information list as well; this copy's
    ' reads _siteUserInfoList itself.
    Private Sub EnumerateLists2(ByVal web As SPWeb, ByVal lists As SPListCollection, ByVal rootWeb As SPWeb, ByVal userInfoList As SPList)
        EnumerateLists2(web, lists)
    End Sub

    ' SiteReports' name for the flag handed to IsValidUrl.
    Private Property _daysRangeLocked As Boolean
        Get
            Return _isScheduledTask
        End Get
        Set(ByVal value As Boolean)
            _isScheduledTask = value
        End Set
    End Property

    Private Function ThreadKill_CurrentThread() As Boolean
        Return ShouldCancelCollection()
    End Function

    Private Sub WriteToInfoBox_CurrentThread(ByVal message As String, ByVal percent As Integer)
        ReportProgress(message, percent)
    End Sub

    ' True when the List Item Metadata report has no list or no view/content type to read.
    Private Function CheckNullOrEmptyListview() As Boolean
        Return _list Is Nothing OrElse String.IsNullOrEmpty(_contentTypeName)
    End Function

    ''' <summary>
    ''' The per-list step of the effective-permissions reports, from SiteReports' EnumerateLists2: every
    ''' user of the site collection, or the users and groups named in _permissionTargets.
    ''' </summary>
    Private Sub WriteListEffectivePermissions(ByVal oWeb As SPWeb, ByVal oList As SPList)
        If String.Equals(_permissionTargets, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
            WriteListUserPermissions(oList, oWeb, _siteUserInfoList)
        ElseIf _permissionTargets.Contains(";") Then
            Dim arrUsers() As String = Split(_permissionTargets, ";")
            For intUsers = 0 To UBound(arrUsers)
                If _reportLabel = "Effective Permissions of lists" Then
                    WriteListPermissions(oWeb, oList, arrUsers(intUsers), "")
                ElseIf _reportLabel = "Effective Permissions of list items" Then
                    WriteItemEffectivePermissionsInfoIntoDB2(oWeb, oList, arrUsers(intUsers), "")
                End If
            Next
        Else
            If _reportLabel = "Effective Permissions of lists" Then
                WriteListPermissions(oWeb, oList, _permissionTargets, "")
            ElseIf _reportLabel = "Effective Permissions of list items" Then
                WriteItemEffectivePermissionsInfoIntoDB2(oWeb, oList, _permissionTargets, "")
            End If
        End If
    End Sub
End Class
