' Collects list-level report data from SharePoint into a SQL table whose name carries a task
' suffix. The constructor resolves the target web from a URL, and for scope 3 also the single
' list. SetReportName then fixes the report label and table name. StartDataCollection either
' starts a status window or, when marquee text is given, runs CollectListReportData2 at once. That
' method clears the error tables, checks permissions, loads the target table's empty schema
' through an adapter, hands off to a collector chosen by the report label, and then disposes the
' table, adapter and connection; progress and cancellation follow the same marquee-text choice.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Holds a copy of the caller's cancel flag, taken once in StartDataCollection;
    ''' ShouldCancelCollection ORs it with the global cancel state.
    ''' </summary>
    Private _cancelRequested As Boolean
    Private _processedCount As Integer
    Private _entryCount As Integer
    ''' <summary>
    ''' The value 3 means the URL names a single list, which the constructor resolves into
    ''' _currentWeb and _currentList; any other value treats the URL as a whole web.
    ''' </summary>
    Private _reportScope As Integer
    Private _reportDays As Integer
    Private _dateRangeOption As String
    Private _customStartDate As DateTime
    Private _customEndDate As DateTime
    Private _totalBytes As Long
    Private _siteUrl As String
    Private _listTemplateFilter As String
    ''' <summary>
    ''' Combined with _reportLabel in SetReportName to derive _tableName.
    ''' </summary>
    Private _reportKey As String
    ''' <summary>
    ''' Set by SetReportName, then extended in place with the task suffix during collection.
    ''' </summary>
    Private _tableName As String
    Private _reportLabel As String
    ''' <summary>
    ''' In scope 3 this is the last URL segment, passed to GetListByInternalName as the list's name.
    ''' </summary>
    Private _folderPath As String
    Private _databaseName As String
    ''' <summary>
    ''' An empty value selects the status-window mode for progress and cancellation; any other value
    ''' selects task-runner events and synchronous collection.
    ''' </summary>
    Private _marqueeText As String
    Private _rootFolderUrl As String
    Private _isRunNow As Boolean = False
    Public LastRunTime As DateTime = DateTime.MinValue
    Private _viewName As String
    Private _metadataFormat As String
    ''' <summary>
    ''' Delegate bound to CollectHitsForScope; PendingResult below can hold an asynchronous call's
    ''' handle.
    ''' </summary>
    Public WebProcessor As ReportCallback = New ReportCallback(AddressOf CollectHitsForScope)
    Public PendingResult As IAsyncResult
    ''' <summary>
    ''' Cleared after the monthly hits report so no column names carry over.
    ''' </summary>
    Private ColumnNames As List(Of String) = New List(Of String)
    Private _currentWeb As SPWeb
    Private _currentList As SPList
    ''' <summary>
    ''' The connection, _reportTable and _reportAdapter are owned by this object and are disposed
    ''' and set to Nothing at the end of CollectListReportData2, on success or error.
    ''' </summary>
    Private _connection As System.Data.SqlClient.SqlConnection = Nothing
    Private _reportTable As DataTable = New DataTable
    Private _reportAdapter As SqlDataAdapter = New SqlDataAdapter
    Private _logReader As Object
    Private _pendingMessage As String
    Private _fieldMap As Object
    Private _hasResults As Boolean = False
    Private _isScheduledTask As Boolean
    Private _hasMissingPaths As Boolean = False
    Private _emptyLogFolders As ArrayList = New ArrayList()
    Private _missingLogFolders As ArrayList = New ArrayList()
    Public WindowStart As DateTime
    ''' <summary>
    ''' Drives the status window in the empty-marquee mode; declared WithEvents so its events can be
    ''' handled in this class.
    ''' </summary>
    Private WithEvents StatusUpdater As Pelvera.Office.Application.UI.ProcessStatusUpdater = New Pelvera.Office.Application.UI.ProcessStatusUpdater(True)
    ''' <summary>
    ''' Raises marquee and status events to a task runner in the marquee-text mode.
    ''' </summary>
    Private StatusUpdateSource As New Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource
    Private SourceTables As Hashtable = New Hashtable()
    Private _totalListCount As Integer = 0
    Private _percentDone As Integer = 0
    Private _listsDone As Integer = 0
    Private _changeCount As Integer = 0
    Private _changesVisited As Integer = 0
    Private _itemNameByUrl As Hashtable = New Hashtable()
    Private _itemNameById As Hashtable = New Hashtable()
    Private _itemUrlCache As Hashtable = New Hashtable()
    Private _roleCache As Hashtable = New Hashtable()
    Private _matchingListCount As Double

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Friend Sub New(ByVal databaseName As String, ByVal reportKey As String, ByVal reportScope As Integer, ByVal siteUrl As String, ByVal listTemplateFilter As String, ByVal reportDays As Integer, ByVal dateRangeOption As String, ByVal customStartDate As DateTime, ByVal customEndDate As DateTime, Optional ByVal isScheduledTask As Boolean = False, Optional ByVal isRunNow As Boolean = False, Optional ByVal marqueeText As String = "", Optional ByVal viewName As String = "", Optional ByVal metadataFormat As String = "", Optional ByVal permissionTargets As String = "")
        Me._databaseName = databaseName
        Me._reportKey = reportKey
        Me._reportScope = reportScope
        Me._siteUrl = siteUrl
        Me._reportDays = reportDays
        Me._dateRangeOption = dateRangeOption
        Me._customStartDate = customStartDate
        Me._customEndDate = customEndDate
        Me._listTemplateFilter = listTemplateFilter
        Me._isScheduledTask = isScheduledTask
        Me._isRunNow = isRunNow
        Me._marqueeText = marqueeText
        Me._viewName = viewName
        Me._metadataFormat = metadataFormat
        Me._permissionTargets = permissionTargets

        ' The handler logs the error and resumes at the next statement. A failed step therefore
        ' does not stop construction, and _currentWeb or _currentList can stay Nothing.
        On Error GoTo ErrorHandler
        ' Example: a URL ending "site/Lists/Tasks/" loses its trailing slash, the web URL becomes
        ' "site/Lists", and _folderPath becomes "Tasks".
        If Me._reportScope = 3 Then
            Dim surl As String
            ' The trailing slash must go first, or InStrRev would find it and the list name would
            ' come out empty.
            If Me._siteUrl.EndsWith("/") Then
                Me._siteUrl = Mid(Me._siteUrl, 1, Len(Me._siteUrl) - 1)
            End If
            surl = Mid(Me._siteUrl, 1, InStrRev(Me._siteUrl, "/") - 1)
            If (LCase(Me._siteUrl & "/")).EndsWith("/lists/") Then
                surl = Mid(Me._siteUrl, 1, InStrRev(Me._siteUrl, "/") - 1)
            End If
            _folderPath = Mid(Me._siteUrl, InStrRev(Me._siteUrl, "/") + 1)

            ' Opens the web for the parent URL. A Nothing result leaves the list unresolved, and
            ' later scope-3 steps depend on _currentList.
            _currentWeb = New SPSite(surl).OpenWeb
            If Not _currentWeb Is Nothing Then
                ' Root folders are loaded with the lists so that RootFolder.Url can be read right
                ' after the lookup.
                _currentWeb.Lists.IncludeRootFolder = True
                _currentList = GetListByInternalName(_currentWeb, _folderPath)
                If Not _currentList Is Nothing Then
                    _rootFolderUrl = _currentList.RootFolder.Url
                End If
            End If
        Else
            ' Outside scope 3 the URL itself is the web, and no list is resolved.
            _currentWeb = New SPSite(Me._siteUrl).OpenWeb
        End If
        Exit Sub
ErrorHandler:
        ' The log line names the opened web's URL when one exists, otherwise the URL as given.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "New()", Err.Number & vbTab & Err.Description & vbTab & If(_currentWeb Is Nothing, Me._siteUrl, _currentWeb.Url))
        Resume Next
    End Sub


    ''' <summary>
    ''' Must be called before StartDataCollection, since collection chooses its work from _reportLabel and
    ''' writes into _tableName.
    ''' </summary>
    Public Sub SetReportName(ByVal reportName As String) Implements IPermissionReporter.SetReportName
        _reportLabel = reportName
        _tableName = DataTableOperations.GetTableName(_reportKey, _reportLabel)
    End Sub


    ''' <summary>
    ''' With no marquee text the status window is started and its cancel state is copied back
    ''' through cancelRequested. Collection is not called directly on that path. With marquee text the
    ''' caller's cancel flag is stored and collection runs synchronously on this thread.
    ''' </summary>
    Public Sub StartDataCollection(Optional ByRef cancelRequested As Boolean = False, Optional ByVal isPrintOnly As Boolean = False) Implements IPermissionReporter.StartDataCollection
        ' An empty marquee text means this run reports to the status window rather than to a task
        ' runner.
        If String.IsNullOrEmpty(_marqueeText) Then
            StatusUpdater.StartProcess(Nothing, "", Nothing)
            ' This is read right after StartProcess returns, so the caller gets the window's
            ' cancel state at that moment.
            cancelRequested = StatusUpdater.IsCancelRequested
        Else
            ' Switches the task runner into marquee mode before collection begins.
            TaskRunnerEvents.OnTaskRunnerMarquee(True)
            ' The Boolean is copied by value. A change the caller makes to its variable after this
            ' point is not seen by ShouldCancelCollection.
            Me._cancelRequested = cancelRequested
            CollectListReportData2()
        End If
    End Sub

    ''' <summary>
    ''' The get and set pairs below expose the missing-path flag and folder lists. The getters
    ''' return the same ArrayList instances, so changes a caller makes are visible here.
    ''' </summary>
    Public Function GetHasMissingPaths() As Boolean
        Return _hasMissingPaths
    End Function

    Public Sub SetHasMissingPaths(ByVal value As Boolean)
        _hasMissingPaths = value
    End Sub

    Public Function GetMissingLogFolders() As ArrayList
        Return _missingLogFolders
    End Function

    Public Sub SetMissingLogFolders(ByVal value As ArrayList)
        _missingLogFolders = value
    End Sub

    Public Function GetEmptyLogFolders() As ArrayList
        Return _emptyLogFolders
    End Function

    Public Sub SetEmptyLogFolders(ByVal value As ArrayList)
        _emptyLogFolders = value
    End Sub

    Public Property TaskRunnerEvents() As Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource
        Get
            Return StatusUpdateSource
        End Get
        Set(ByVal value As Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource)

        End Set
    End Property

    ''' <summary>
    ''' Returns True when collection should stop. Callers check it between units of work. An
    ''' exception during the check is logged and yields False, so collection goes on.
    ''' </summary>
    Private Function ShouldCancelCollection() As Boolean
        Dim NeedToCancelReportDataCollection As Boolean = False
        Try
            If String.IsNullOrEmpty(_marqueeText) Then
                ' Or is used rather than OrElse, so both flags are always read. A positive result
                ' also cancels UniversalUpdater's process.
                If UniversalUpdater.IsCancelRequested Or Me._cancelRequested Then
                    NeedToCancelReportDataCollection = True
                    UniversalUpdater.CancelProcess()
                End If
            Else
                ' In task-runner mode only the shared Common flag and the stored copy matter, and
                ' no cancel call is made.
                If (Common.IsDataCollectionCanceled) Or Me._cancelRequested Then
                    NeedToCancelReportDataCollection = True
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "NeedToCancelReportDataCollection()", ex.Message)
        End Try
        Return NeedToCancelReportDataCollection
    End Function

    ''' <summary>
    ''' A maximum of zero or less switches the window to marquee style with no progress bar. A
    ''' positive maximum shows determinate progress. Task-runner mode passes both values straight
    ''' through.
    ''' </summary>
    Private Sub ReportProgress(ByVal message As String, ByVal maximum As Integer)
        If String.IsNullOrEmpty(_marqueeText) Then
            If maximum > 0 Then
                StatusUpdater.MarqueeStyle = False
                StatusUpdater.OnProcessStatusUpdate(message, maximum)
            Else
                StatusUpdater.MarqueeStyle = True
                StatusUpdater.OnProcessStatusUpdate(message)
            End If
        Else
            Me.TaskRunnerEvents.OnTaskRunnerStatusUpdate(message, maximum)
        End If
        ' Runs in both modes, so in window mode the shared task name is set to an empty string.
        Common._ProgressTaskName = _marqueeText
    End Sub


    ''' <summary>
    ''' Errors anywhere in this method, including those coming up from the collector it calls, jump
    ''' to ErrorHandler. The handler logs the error and releases the same resources as the normal
    ''' path, so no later step runs.
    ''' </summary>
    Private Sub CollectListReportData2()
        On Error GoTo ErrorHandler
        ' These shared flags are reset so that a previous run's permission error or cancel state
        ' does not affect this one.
        Common.GUserPermissionError = False
        Common.IsCancelNeeded = False
        _connection = Pelvera.PELMEDOR.Data.OpenConnection(_databaseName, _isRunNow, _marqueeText, "")
        If CommonFunctions.isIISLogBasedReport(_reportLabel) Then
            ' A failed logging check is only logged as a warning; collection still continues for
            ' IIS-log-based reports.
            If CommonFunctions.checkODBCAndCustomLoggingEnabledOrNot() = False Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSiteReportData()", "ODBC logging and Custom logging roles may not be added to the server. Please ensure both roles are added and working properly.")
            End If
        End If

        ' Rows in this run's permission-error table are deleted before the permission check fills
        ' it again.
        Dim strDeleteQuery As String = "Delete from UserPermErrorTable" + Common.TaskTableName
        Pelvera.PELMEDOR.Data.ExecuteQuery(strDeleteQuery, _connection, "CollectListReportData()-Delete UserPermErrorTable records")

        Dim isUSerErrorDescription As Boolean = False
        ' The description table may not exist for every task, so it is cleared only when present.
        isUSerErrorDescription = Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_connection, "UserErrorDescriptionTable" + Common.TaskTableName, "")
        If isUSerErrorDescription = True Then
            strDeleteQuery = "Delete from UserErrorDescriptionTable" + Common.TaskTableName
            Pelvera.PELMEDOR.Data.ExecuteQuery(strDeleteQuery, _connection, "CollectListReportData()-Delete UserErrorDescriptionTable records")
        End If
        ' In scope 3 the permission check runs against the web that owns the resolved list. This
        ' needs _currentList to be set by the constructor.
        If Me._reportScope = 3 Then
            CheckListPermission2(_currentList.Lists.Web)
        Else
            CheckListPermission2(_currentWeb)
        End If

        ' Nothing becomes 0 for the Integer parameter, so in window mode this message shows in
        ' marquee style.
        ReportProgress("Preparing to collect information. Please wait.", Nothing)

        ' If the connection is not open, no report table is prepared and control goes straight to
        ' cleanup.
        If _connection IsNot Nothing AndAlso _connection.State = ConnectionState.Open Then

            Select Case _reportLabel
                Case "List Hits - Monthly Usage"
                    ' The task suffix is appended to the stored name rather than to a copy, so
                    ' this must run once per SetReportName call. A second pass would append the
                    ' suffix twice.
                    _tableName = _tableName + Common.TaskTableName
                    DataTableOperations.ClearRequestedTable(_connection, _tableName)
                    ' The condition 1=2 returns no rows, so Fill loads only the columns.
                    ' _reportTable then has the target table's schema, and the collector adds rows
                    ' to it.
                    _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName & " WHERE 1=2", _connection)
                    ' A SqlCommandBuilder attached to an adapter supplies insert, update and
                    ' delete commands when Update runs, even though none is assigned here.
                    Dim customCB As SqlCommandBuilder = New SqlCommandBuilder(_reportAdapter)
                    _reportAdapter.Fill(_reportTable)
                    If Not _reportTable Is Nothing Then
                        GenerateMonthlyListHitsReport(_currentWeb, Nothing)
                    End If
                    ' Column names gathered for the monthly report are dropped after it finishes.
                    ColumnNames.Clear()

                Case Else
                    ' Example: a derived name "ListHits" with a task suffix "_7" becomes
                    ' "ListHits_7"; the same rule about appending only once applies here.
                    _tableName = _tableName + Common.TaskTableName
                    DataTableOperations.ClearRequestedTable(_connection, _tableName)
                    _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName & " WHERE 1=2", _connection)
                    Dim customCB As SqlCommandBuilder = New SqlCommandBuilder(_reportAdapter)
                    ' The insert command is generated explicitly, from the schema of the SELECT
                    ' above.
                    _reportAdapter.InsertCommand = customCB.GetInsertCommand()
                    _reportAdapter.Fill(_reportTable)
                    If Not _reportTable Is Nothing Then
                        ' Labels are matched exactly. A label not listed here runs no collector,
                        ' but the table has still been cleared above.
                        Select Case _reportLabel
                            Case "List Inventory"
                                CollectListInventory()
                            Case "List Item Metadata"
                                GenerateListItemMetadata()
                            Case "List Item Inventory"
                                ProcessWeb()
                            Case "List Summary"
                                ProcessLists()
                            Case "List General Settings"
                                ExportLists()
                            Case "List Views"
                                RetrieveListViewsReportInfo()
                            Case "List Columns"
                                ExportColumns()
                            Case "File Types"
                                ExportFileTypes()
                            Case "List Permissions"
                                ExportListPermissions()
                            Case "Effective Permissions of lists", "Effective Permissions of list items"
                                ' The site collection URL is stored before the permission walk,
                                ' which covers the web and, in scope 3, the resolved list.
                                _siteCollectionUrl = _currentWeb.Site.Url
                                ProcessWebPermissions(_currentWeb, _currentList, _permissionTargets)
                            Case "List Workflow Settings"
                                ProcessSite()
                            ' All workflow-status variants go to the same method, and no argument
                            ' here tells them apart.
                            Case "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled"
                                ProcessListWorkflows()
                            Case "List Item Summary"
                                GetWebListItemSummary()
                            Case "List Item Security"
                                ProcessListSummary()
                            Case "List Folders Security"
                                ProcessListSecurity()
                            Case "List Hits"
                                GenerateListHitsReport()
                            Case "Checked Out Documents", "Checked Out Documents (Library only)"
                                ReportListCheckedOut()
                            Case "Version History"
                                GenerateReport3()
                            Case "List Visits"
                                GenerateReport2()
                            Case "Audit Custom Events"
                                CollectAuditReport()
                            Case "Audit Visited Items", "Audit Item Actions", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed"
                                GenerateReport()
                            Case "Newly Added Items"
                                ' The four change-based reports differ only in the ReportScope
                                ' value passed.
                                RunReport(ReportScope.None)
                            Case "Last Modified Items"
                                RunReport(ReportScope.Modified)
                            Case "Last Deleted Items"
                                RunReport(ReportScope.Deleted)
                            Case "List Activity"
                                RunReport(ReportScope.Activity)
                            Case "List Transaction"
                                ' Transactions reuse the Activity scope but go through the
                                ' change-log filler instead of RunReport.
                                FillChangeLogItems(ReportScope.Activity)
                        End Select
                    End If
            End Select
        End If

        ' Because cleanup sets the table, adapter and connection to Nothing, collection can run
        ' only once per instance; a second run fails on the Nothing adapter and goes to
        ' ErrorHandler.
        If Not _reportTable Is Nothing Then
            _reportTable.Dispose()
            _reportTable = Nothing
        End If
        If Not _reportAdapter Is Nothing Then
            _reportAdapter.Dispose()
            _reportAdapter = Nothing
        End If
        If Not _connection Is Nothing Then
            _connection.Close()
            _connection.Dispose()
            _connection = Nothing
        End If
        Exit Sub

ErrorHandler:
        ' The log line includes the web URL when the web was opened, otherwise the configured site
        ' URL.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CollectListReportData()", Err.Number & vbTab & Err.Description & vbTab & If(_currentWeb Is Nothing, _siteUrl, _currentWeb.Url))
        If Not _reportTable Is Nothing Then
            _reportTable.Dispose()
            _reportTable = Nothing
        End If
        If Not _reportAdapter Is Nothing Then
            _reportAdapter.Dispose()
            _reportAdapter = Nothing
        End If
        If Not _connection Is Nothing Then
            _connection.Close()
            _connection.Dispose()
            _connection = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Fetches the List Inventory information including the sub site lists
    ''' </summary>
    Private Sub CollectListInventory()
        Try
            ' A single list is saved only if no cancel was requested. Otherwise every list in the
            ' current web is enumerated, and EnumerateLists2 is responsible for its own cancel
            ' checks.
            If Me._reportScope = 3 Then
                If ShouldCancelCollection() = True Then Exit Sub
                SaveListInventory(_currentWeb, _currentList)
            Else
                Dim listsCollection As SPListCollection
                listsCollection = _currentWeb.Lists
                EnumerateLists2(_currentWeb, listsCollection)
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so CollectListReportData2 goes on to its normal
            ' cleanup.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListInventoryInformation()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the list template name of the given integer id of a list
    ''' </summary>
    ''' <returns>Returns the list template name</returns>
    Private Function GetListTemplateName(ByVal iTypeNumber As Integer) As String
        ' Any id not listed below, such as 99 or -5, returns this empty string rather than raising
        ' an error.
        Dim strListTemplateName As String = ""
        Try
            ' Ids map to fixed display names; -1 and 0 get names of their own rather than the
            ' empty default.
            Select Case iTypeNumber
                Case -1
                    strListTemplateName = "InvalidType"
                Case 0
                    strListTemplateName = "NoListTemplate"
                Case 100
                    strListTemplateName = "GenericList"
                Case 101
                    strListTemplateName = "DocumentLibrary"
                Case 102
                    strListTemplateName = "Survey"
                Case 103
                    strListTemplateName = "Links"
                Case 104
                    strListTemplateName = "Announcements"
                Case 105
                    strListTemplateName = "Contacts"
                Case 106
                    strListTemplateName = "Events"
                Case 107
                    strListTemplateName = "Tasks"
                Case 108
                    strListTemplateName = "DiscussionBoard"
                Case 109
                    strListTemplateName = "PictureLibrary"
                Case 110
                    strListTemplateName = "DataSources"
                Case 111
                    strListTemplateName = "WebTemplateCatalog"
                Case 112
                    strListTemplateName = "UserInformation"
                Case 113
                    strListTemplateName = "WebPartCatalog"
                Case 114
                    strListTemplateName = "ListTemplateCatalog"
                Case 115
                    strListTemplateName = "XMLForm"
                Case 116
                    strListTemplateName = "MasterPageCatalog"
                Case 117
                    strListTemplateName = "NoCodeWorkflows"
                Case 118
                    strListTemplateName = "WorkflowProcess"
                Case 119
                    strListTemplateName = "WebPageLibrary"
                Case 120
                    strListTemplateName = "CustomGrid"
                Case 121
                    strListTemplateName = "SolutionCatalog"
                Case 122
                    strListTemplateName = "NoCodePublic"
                Case 123
                    strListTemplateName = "ThemeCatalog"
                Case 124
                    strListTemplateName = "DesignCatalog"
                Case 125
                    strListTemplateName = "AppDataCatalog"
                Case 130
                    strListTemplateName = "DataConnectionLibrary"
                Case 140
                    strListTemplateName = "WorkflowHistory"
                Case 150
                    strListTemplateName = "GanttTasks"
                Case 151
                    strListTemplateName = "Product Help"
                Case 160
                    strListTemplateName = "AccessRequest"
                Case 171
                    strListTemplateName = "TasksWithTimelineAndHierarchy"
                Case 175
                    strListTemplateName = "MaintenanceLogs"
                Case 200
                    strListTemplateName = "Meetings"
                Case 201
                    strListTemplateName = "Agenda"
                Case 202
                    strListTemplateName = "MeetingUser"
                Case 204
                    strListTemplateName = "Decision"
                Case 207
                    strListTemplateName = "MeetingObjective"
                Case 210
                    strListTemplateName = "TextBox"
                Case 211
                    strListTemplateName = "ThingsToBring"
                Case 212
                    strListTemplateName = "HomePageLibrary"
                Case 300
                    strListTemplateName = "Sites"
                Case 301
                    strListTemplateName = "Posts"
                Case 302
                    strListTemplateName = "Comments"
                Case 303
                    strListTemplateName = "Categories"
                Case 398
                    strListTemplateName = "Access Services Application Log"
                Case 399
                    strListTemplateName = "Access Services System Objects"
                Case 402
                    strListTemplateName = "Facility"
                Case 403
                    strListTemplateName = "Whereabouts"
                Case 404
                    strListTemplateName = "CallTrack"
                Case 405
                    strListTemplateName = "Circulation"
                Case 420
                    strListTemplateName = "Timecard"
                Case 421
                    strListTemplateName = "Holidays"
                Case 432
                    strListTemplateName = "Sample KPIs"
                Case 433
                    strListTemplateName = "Reports Library"
                Case 434
                    strListTemplateName = "Reference Library"
                Case 480
                    strListTemplateName = "Dashboard"
                Case 499
                    strListTemplateName = "IMEDic"
                Case 600
                    strListTemplateName = "ExternalList"
                Case 700
                    strListTemplateName = "MySiteDocumentLibrary"
                Case 850
                    strListTemplateName = "Pages"
                Case 851
                    strListTemplateName = "Asset Libary"
                Case 1100
                    strListTemplateName = "IssueTracking"
                Case 1200
                    strListTemplateName = "AdminTasks"
                Case 1220
                    strListTemplateName = "HealthRules"
                Case 1221
                    strListTemplateName = "HealthReports"
                Case 1300
                    strListTemplateName = "Translation Management Library"
                Case 1301
                    strListTemplateName = "Languages & Translations"
                Case 2100
                    strListTemplateName = "PowerPoint Slide Library"
                Case 10102
                    strListTemplateName = "Converted Forms"
            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "getListTemplateName()", Err.Number & vbTab & Err.Description & vbTab & _currentWeb.Url)
        End Try
        ' Callers must handle an empty result for template ids that are not in the table.
        Return strListTemplateName
    End Function

End Class
