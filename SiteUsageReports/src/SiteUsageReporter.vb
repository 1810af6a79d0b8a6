' Collects usage and audit report data for one SharePoint site into a per-task SQL table. The
' constructor only stores options, SetReportName resolves the base table name, and
' StartDataCollection picks the mode from the marquee text. An empty marquee text means dialog
' mode, driven by the ProcessStatus updater; any other text means task-runner mode, which runs
' CollectSiteReportData2 directly. CollectSiteReportData2 opens the connection, clears per-task
' error tables, prepares an insert-only adapter over the report table, dispatches to audit or
' usage collection, and then releases everything. Progress and cancel checks branch on the same
' marquee-text test.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Stores arguments only and does no I/O. SetReportName must still be called before collection,
    ''' because _reportName and _tableName are set only there. startDate and endDate are kept as
    ''' CustomStartDate and CustomEndDate.
    ''' </summary>
    Friend Sub New(ByVal databaseName As String, ByVal reportKey As String, ByVal reportScope As Integer, ByVal siteUrl As String, ByVal reportDays As Integer, ByVal dateRangeOption As String, ByVal startDate As DateTime, ByVal endDate As DateTime, Optional ByVal isScheduledTask As Boolean = False, Optional ByVal isRunNow As Boolean = False, Optional ByVal marqueeText As String = "", Optional ByVal userSelection As String = "")
        MyBase.New()

        _userSelection = userSelection
        _databaseName = databaseName
        _reportKey = reportKey
        _reportScope = reportScope
        _siteUrl = siteUrl
        _reportDays = reportDays
        ' The date-range option (Last N Days, Custom, ...) is read under these names by the pieces
        ' of this class.
        _dateSelection = dateRangeOption : _dateRangeOption = dateRangeOption : _reportDateOption = dateRangeOption
        CustomStartDate = startDate
        CustomEndDate = endDate
        _isScheduledTask = isScheduledTask
        _isRunNow = isRunNow
        _marqueeText = marqueeText

    End Sub


#Region "Private Variables"
    ''' <summary>
    ''' Written only in task-runner mode, from the caller's flag as it stands when
    ''' StartDataCollection runs. Later changes to the caller's variable are not seen here.
    ''' </summary>
    Private _isCanceled As Boolean
    Private _processedCount2 As Integer
    Private _totalCount As Integer
    Private _batchIndex As Integer
    Private _reportScope As Integer
    Private _reportName As String
    Private _reportKey As String
    Private _tableName As String
    Private _siteUrl As String
    Private _hasNoHits As Boolean = False
    Private SettingsTable As New DataTable
    Private _knownColumns As List(Of String) = New List(Of String)
    Private _databaseName As String
    Private _isRunNow As Boolean = False
    Private _marqueeText As String = ""
    ''' <summary>
    ''' Opened at the start of CollectSiteReportData2, then closed, disposed and set to Nothing at
    ''' its end.
    ''' </summary>
    Private _dbConnection As SqlConnection = Nothing
    ''' <summary>
    ''' _reportTable and _reportAdapter are created once with the instance. After one run of
    ''' CollectSiteReportData2 they are disposed and set to Nothing, and nothing here recreates
    ''' them.
    ''' </summary>
    Private _reportTable As New DataTable
    Private _reportAdapter As New SqlDataAdapter
    Private _reportDays As Integer
    Private _categoryName As String
    Private CustomStartDate As DateTime
    Private CustomEndDate As DateTime
    Private _isScheduledTask As Boolean
    Private SubwebCounts As New Dictionary(Of String, Long)
    Private TotalHitCounts As New Dictionary(Of String, Long)
    Private StorageSizes As New Dictionary(Of String, Double)
    Private VisitedUserCounts As New Dictionary(Of String, Long)
    Private ListCounts As New Dictionary(Of String, Long)
    Private ListItemCounts As New Dictionary(Of String, Long)
    Private PageViewCounts As New Dictionary(Of String, Long)
    Private VisitedUsers As List(Of String) = New List(Of String)(3)
    ''' <summary>
    ''' Defaults to CollectHitsByScope but can be reassigned by callers because it is public.
    ''' </summary>
    Public CollectCallback As CollectReportDelegate = AddressOf CollectHitsByScope
    Public CollectResult As IAsyncResult
    Private SiteTitle As String = String.Empty
    Private WithEvents ProcessStatus As ProcessStatusUpdater = New ProcessStatusUpdater(True)
    Private _hasMissingPaths As Boolean = False
    Private _emptyLogFolders As New ArrayList
    Private _missingLogFolders As New ArrayList
    Private _logParser As Object
    Private _scriptingDictionary As Object
    Private _cancelRequested As Boolean = False
    Private SettingsById As New Dictionary(Of Integer, String)
    Private SettingIds As New List(Of Integer)
    Private PendingLocations As List(Of String) = New List(Of String)
    Private _newSettingsList As List(Of String) = New List(Of String)
    Private _userSelection As String = ""
    Private _statusUpdateSource As TaskRunnerStatusUpdateEventSource = New TaskRunnerStatusUpdateEventSource
    Private _currentLocation As String
    Private _elapsedSeconds As Double
    Private _resultsByUrl As Hashtable = New Hashtable
    Private _currentLogFile As String = ""
    Private _recordCount As Integer = 0
    Private _processedCount As Integer = 0
    Private _errorCount As Integer = 0
    Private _warningCount As Integer = 0
    Private _skippedCount As Integer = 0
    Private _attributes As Hashtable = New Hashtable
#End Region

#Region "Public Function"

    ''' <summary>
    ''' In dialog mode, cancelling is enabled and the updater process is started, and then the
    ''' updater's cancel state is written back through the ByRef argument. In task-runner mode, the
    ''' marquee is switched on, the caller's flag is copied into _isCanceled, and collection runs
    ''' synchronously.
    ''' </summary>
    Public Sub StartDataCollection(Optional ByRef cancelRequested As Boolean = False, Optional ByVal isPrintOnly As Boolean = False) Implements IPermissionReporter.StartDataCollection
        If String.IsNullOrEmpty(_marqueeText) Then
            ProcessStatus.CanCancel = True
            ProcessStatus.StartProcess(Nothing, "", Nothing)
            cancelRequested = ProcessStatus.IsCancelRequested
        Else
            TaskRunnerEvents.OnTaskRunnerMarquee(True)
            _isCanceled = cancelRequested
            CollectSiteReportData2()
        End If
    End Sub

    ''' <summary>
    ''' CollectSiteReportData2 later appends Common.TaskTableName to _tableName. For example, a
    ''' resolved name "SiteHits" with suffix "T1" becomes "SiteHitsT1", and GetTableName returns the
    ''' suffixed name after a run.
    ''' </summary>
    Public Sub SetReportName(ByVal reportName As String) Implements IPermissionReporter.SetReportName
        _reportName = reportName
        _tableName = CStr(DataTableOperations.GetTableName(_reportKey, _reportName))
    End Sub

    Public Function GetMissingLogFolders() As ArrayList
        Return _missingLogFolders
    End Function

    ''' <summary>
    ''' Replaces the list reference rather than copying its items.
    ''' </summary>
    Public Sub SetMissingLogFolders(ByVal value As ArrayList)
        _missingLogFolders = value
    End Sub

    Public Function GetTableName() As String
        Return _tableName
    End Function

    ''' <summary>
    ''' Assignments are discarded because the setter is empty. The getter always returns the source
    ''' created with the instance.
    ''' </summary>
    Public Property TaskRunnerEvents As TaskRunnerStatusUpdateEventSource
        Get
            Return _statusUpdateSource
        End Get
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)
        End Set
    End Property

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' In dialog mode a cancel from the shared updater or the local flag both count, and the
    ''' updater's process is cancelled too. In task-runner mode only the flag captured in
    ''' StartDataCollection counts.
    ''' </summary>
    Private Function NeedToCancelReportDataCollection2() As Boolean
        Dim bNeedToCancel As Boolean = False
        Try
            If String.IsNullOrEmpty(_marqueeText) Then
                If UniversalUpdater.IsCancelRequested Or _isCanceled Then
                    bNeedToCancel = True
                    UniversalUpdater.CancelProcess()
                End If
            ElseIf _isCanceled Then
                bNeedToCancel = True
            End If
        Catch ex As Exception
            ' On an exception the value decided so far is returned. For example, it is True if
            ' CancelProcess threw after a cancel was detected.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "NeedToCancelReportDataCollection()", ex.Message)
        End Try
        Return bNeedToCancel
    End Function

    ''' <summary>
    ''' In dialog mode, a percent above zero gives a determinate bar, while zero or a negative value
    ''' switches to marquee style and drops the number. For example, ("Preparing...", 0) shows a
    ''' marquee. In task-runner mode, both values are forwarded unchanged.
    ''' </summary>
    Private Sub UpdateProgressStatus2(ByVal message As String, ByVal percent As Integer)
        Try
            If String.IsNullOrEmpty(_marqueeText) Then
                If percent > 0 Then
                    ProcessStatus.MarqueeStyle = False
                    ProcessStatus.OnProcessStatusUpdate(message, percent)
                Else
                    ProcessStatus.MarqueeStyle = True
                    ProcessStatus.OnProcessStatusUpdate(message)
                End If
            Else
                TaskRunnerEvents.OnTaskRunnerStatusUpdate(message, percent)
            End If
            ' Runs on every call. In dialog mode it sets the shared task name to an empty string.
            Common._ProgressTaskName = _marqueeText
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "UpdateProgressStatus()", ex.Message)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' The error handler logs the failing statement and resumes at the next one. As a result, every
    ''' later step is still attempted after a failure, including the cleanup at the end, even when
    ''' the connection did not open.
    ''' </summary>
    Private Sub CollectSiteReportData2()
        On Error GoTo ErrorHandler
        ' Resets the shared per-run flags so that state from an earlier run does not carry over.
        Common.GUserPermissionError = False
        Common.IsCancelNeeded = False
        UpdateProgressStatus2("Preparing to collect information. Please wait.", 0)
        _dbConnection = Pelvera.PELMEDOR.Data.OpenConnection(_databaseName, _isRunNow, _marqueeText, "")
        ' A missing ODBC or custom logging setup for IIS-log reports is only logged, and
        ' collection goes on.
        If CommonFunctions.isIISLogBasedReport(_reportName) Then
            Dim res As Boolean = CommonFunctions.checkODBCAndCustomLoggingEnabledOrNot()
            If res = False Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSiteReportData()", "ODBC logging and Custom logging roles may not be added to the server. Please ensure both roles are added and working properly.")
            End If
        End If
        ' Clears the per-task permission error rows before collecting. The description table is
        ' cleared only if it exists, so a missing table raises no error here.
        Pelvera.PELMEDOR.Data.ExecuteQuery("Delete from UserPermErrorTable" & Common.TaskTableName, _dbConnection, "CollectSiteReportData()-Delete UserPermErrorTable records")
        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_dbConnection, "UserErrorDescriptionTable" & Common.TaskTableName, "") Then
            Pelvera.PELMEDOR.Data.ExecuteQuery("Delete from UserErrorDescriptionTable" & Common.TaskTableName, _dbConnection, "CollectListReportData()-Delete UserErrorDescriptionTable records")
        End If
        If _reportName = "Site Usage Summary" Then
            DataTableOperations.ClearFilterTable(_dbConnection)
        End If
        ' Opens the site and its root web and disposes both at once; neither is used later here. A
        ' bad URL fails at this point and is logged with the URL through the error handler.
        Dim objSPSite As SPSite = New SPSite(_siteUrl)
        Dim objSPWeb As SPWeb = objSPSite.OpenWeb()
        If (objSPWeb IsNot Nothing) Then
            objSPWeb.Close()
            objSPWeb.Dispose()
            objSPWeb = Nothing
        End If
        If (objSPSite IsNot Nothing) Then
            objSPSite.Dispose()
            objSPSite = Nothing
        End If
        ' All table work needs an open connection. Otherwise the method goes straight to cleanup.
        If Not _dbConnection Is Nothing Then
            If _dbConnection.State = ConnectionState.Open Then
                If _reportName = "Page Hits - Monthly Usage" Or _reportName = "Site Visitors - Monthly Usage" Or _reportName = "Site Hits Summary - Monthly Usage" Then
                    ' _tableName holds the base name resolved by SetReportName, which must run before
                    ' collection; the task table suffix is appended here.
                    _tableName = _tableName & Common.TaskTableName
                    DataTableOperations.ClearRequestedTable(_dbConnection, _tableName)
                    ' WHERE 1=2 matches no rows, so Fill loads only the column schema into
                    ' _reportTable. The command builder derives the insert command from that
                    ' select, which lets rows added to _reportTable be written back through the
                    ' adapter.
                    _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName & " WHERE 1=2", _dbConnection)
                    Dim commandBuilder As New SqlCommandBuilder(_reportAdapter)
                    _reportAdapter.InsertCommand = commandBuilder.GetInsertCommand()
                    _reportAdapter.Fill(_reportTable)
                    If Not _reportTable Is Nothing Then
                        ' A table with zero columns means the schema did not load, so collection
                        ' is skipped.
                        If _reportTable.Columns.Count > 0 Then
                            CollectSiteReportData3()
                        End If
                    End If
                    ' These commands run on a separate connection to the application database. For
                    ' the site hits and visitors monthly reports, PageHitsMonthlyUsage is dropped
                    ' and UsageHitsTable is cleared. If the drop fails because the table does not
                    ' exist, the failure is logged and the delete still runs.
                    If _reportName = "Site Hits Summary - Monthly Usage" Or _reportName = "Site Visitors - Monthly Usage" Then
                        Using sqlConFile = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                            Using sqlCommandFileDrop As New SqlCommand("Drop table PageHitsMonthlyUsage" & Common.TaskTableName, sqlConFile)
                                sqlCommandFileDrop.ExecuteNonQuery()
                            End Using
                            Using sqlCommandFileDelete1 As New SqlCommand("Delete From UsageHitsTable" & Common.TaskTableName, sqlConFile)
                                sqlCommandFileDelete1.ExecuteNonQuery()
                            End Using
                        End Using
                    End If
                    ' Page Hits monthly clears only UsageHitsTable and leaves PageHitsMonthlyUsage
                    ' in place.
                    If _reportName = "Page Hits - Monthly Usage" Then
                        Using sqlConFile = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                            Using sqlCommandFileDelete1 As New SqlCommand("Delete From UsageHitsTable" & Common.TaskTableName, sqlConFile)
                                sqlCommandFileDelete1.ExecuteNonQuery()
                            End Using
                        End Using
                    End If
                Else
                    _tableName = _tableName & Common.TaskTableName
                    DataTableOperations.ClearRequestedTable(_dbConnection, _tableName)
                    _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName & " WHERE 1=2", _dbConnection)
                    Dim commandBuilder As SqlCommandBuilder = New SqlCommandBuilder(_reportAdapter)
                    _reportAdapter.InsertCommand = commandBuilder.GetInsertCommand()
                    _reportAdapter.Fill(_reportTable)
                    If Not _reportTable Is Nothing Then
                        If _reportTable.Columns.Count > 0 Then
                            ' Names listed in the audit case go to RunAuditReport. All other names
                            ' run usage collection, and "Site Hits Summary" additionally transfers
                            ' its data to the summary table.
                            Select Case _reportName
                                Case "Audit Settings Changes", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists",
                                     "Audit Search", "Audit Group Member Changes", "Audit Group Created", "Audit Group Deleted",
                                     "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Changes",
                                     "Audit Permission Inheritance Changed", "Audit Permission Level Changes", "Audit Log Trimming"
                                    RunAuditReport()
                                Case Else
                                    CollectSiteReportData3()
                                    If _reportName = "Site Hits Summary" Then
                                        TransferDataToSiteHitsSummaryTable()
                                    End If
                            End Select
                        End If
                    End If

                    ' The command builder is disposed only in this branch. The monthly branch
                    ' leaves its builder to be collected.
                    If Not commandBuilder Is Nothing Then
                        commandBuilder.Dispose()
                        commandBuilder = Nothing
                    End If
                End If
            End If
        End If

        ' Cleanup is reached on success and, through Resume Next, after any earlier failure.
        If Not _reportTable Is Nothing Then
            _reportTable.Dispose()
            _reportTable = Nothing
        End If
        If Not _reportAdapter Is Nothing Then
            _reportAdapter.Dispose()
            _reportAdapter = Nothing
        End If

        If Not _dbConnection Is Nothing Then
            _dbConnection.Close()
            _dbConnection.Dispose()
            _dbConnection = Nothing
        End If

        Exit Sub

ErrorHandler:
        ' Logs the error number, description and site URL separated by tabs, and then continues
        ' with the statement after the one that failed.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSiteReportData()", Err.Number & vbTab & Err.Description & vbTab & _siteUrl)
        Resume Next
    End Sub

End Class
