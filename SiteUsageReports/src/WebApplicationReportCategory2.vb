' Collects SharePoint web application and farm configuration into a SQL report table, choosing the
' collector by report name. A caller sets the report name first, which fixes the base table name,
' and then calls StartDataCollection. When marquee text is set, StartDataCollection runs
' CollectReportData directly and reports through task runner events; otherwise it starts the
' process status updater. CollectReportData opens the connection, empties the error and report
' tables, binds an empty-schema DataTable and an insert command to the task-suffixed table, and
' dispatches to one collector. Collectors add one row at a time, push it through the adapter and
' clear the table, sharing the progress counters, ShouldCancel and ReportProgress.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports System.Globalization
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging

Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter

    Private _reportKey As String
    Private _tableName As String
    Private ReportName As String
    Private _databaseName As String
    ''' <summary>
    ''' An empty value selects the status updater path in StartDataCollection, ShouldCancel and
    ''' ReportProgress; any other value selects the task runner event path.
    ''' </summary>
    Private _marqueeText As String = ""
    Private LogFileName As String
    Private ReportDays As Integer
    Private _dateRangeOption As String
    Private _startDate As DateTime
    Private _endDate As DateTime
    ''' <summary>
    ''' A value of 1 means every content web application plus central administration. Any other
    ''' value restricts collection to the web application found from the target URL, as
    ''' CollectAlternateAccessMappings shows.
    ''' </summary>
    Private _scopeMode As Integer
    ''' <summary>
    ''' Progress counters. The percent is processed divided by total, so each collector resets both
    ''' before it starts.
    ''' </summary>
    Private _processedCount As Integer
    Private _totalCount As Integer
    Private ContinueProcessing As Boolean = True
    Private _isRunNow As Boolean = False
    ''' <summary>
    ''' Copied from the caller's cancel flag at start. On the marquee path it is the only thing
    ''' ShouldCancel checks.
    ''' </summary>
    Private IsCanceled As Boolean
    ''' <summary>
    ''' After CollectReportData fills it, this holds the target table's columns and no rows.
    ''' Collectors add a row, push it and clear it again.
    ''' </summary>
    Private _reportTable As New DataTable
    ''' <summary>
    ''' CollectReportData gives it a schema-only SELECT and a generated INSERT.
    ''' StartDataCollection's Finally sets it to Nothing when it closes the connection.
    ''' </summary>
    Private _reportAdapter As New SqlDataAdapter
    Private LogReader As Object
    Private LookupDictionary As Object
    Private _hasMissingPaths As Boolean = False
    Private _emptyLogFolders As ArrayList = New ArrayList
    Private _missingLogFolders As ArrayList = New ArrayList
    Private WithEvents StatusUpdater As New ProcessStatusUpdater(True)
    Private _customValue As Object
    Private _statusUpdateSource As New Pelvera.PELMEDOR.TaskRunnerStatusUpdateEventSource

    ''' <summary>
    ''' Only stores the run settings. No connection or SharePoint access happens until
    ''' StartDataCollection.
    ''' </summary>
    Friend Sub New(ByVal databaseName As String, ByVal reportKey As String, ByVal reportScope As Integer, ByVal targetUrl As String, ByVal days As Integer, ByVal dateRangeOption As String, ByVal startDate As DateTime, ByVal endDate As DateTime, Optional ByVal isScheduledTask As Boolean = False, Optional ByVal isRunNow As Boolean = False, Optional ByVal marqueeText As String = "")
        _databaseName = databaseName
        _reportKey = reportKey
        _scopeMode = reportScope
        _targetUrl = targetUrl
        _isScheduledTask = isScheduledTask
        _isRunNow = isRunNow
        _marqueeText = marqueeText
        ReportDays = days
        _dateRangeOption = dateRangeOption
        _startDate = startDate
        _endDate = endDate
    End Sub

    ''' <summary>
    ''' Leaves every field at its default, so the marquee text stays empty and the status updater
    ''' path is used.
    ''' </summary>
    Friend Sub New()
    End Sub

    Private Property CustomValue(ByVal key As String) As Object
        Get
            Return _customValue
        End Get
        Set(ByVal value As Object)
            _customValue = value
        End Set
    End Property

    ''' <summary>
    ''' There are two paths. Without marquee text, the status updater is started with cancel
    ''' enabled, and the method returns after copying the updater's cancel state into
    ''' cancelRequested and IsCanceled. With marquee text, the task runner marquee is switched on
    ''' and CollectReportData runs on this thread.
    ''' </summary>
    Public Sub StartDataCollection(Optional ByRef cancelRequested As Boolean = False, Optional ByVal isPrintOnly As Boolean = False) Implements IPermissionReporter.StartDataCollection
        Try
            If String.IsNullOrEmpty(_marqueeText) Then
                StatusUpdater.CanCancel = True
                StatusUpdater.StartProcess(Nothing, "", Nothing)
                cancelRequested = StatusUpdater.IsCancelRequested
                IsCanceled = cancelRequested
                Return
            End If
            StatusUpdateSource.OnTaskRunnerMarquee(True)
            IsCanceled = cancelRequested
            CollectReportData()
            Return
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so the caller never sees a failure, only the
            ' cancel flag.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "GetDetails()", "DifferentUserContext" + ex.Message)
            Return
        Finally
            ' Runs on every exit path. The connection from CollectReportData is closed here only
            ' if it is still open, so a failed open leaves nothing to close.
            If _databaseConnection IsNot Nothing AndAlso _databaseConnection.State = ConnectionState.Open Then
                _reportAdapter = Nothing
                _databaseConnection.Close()
                _databaseConnection = Nothing
            End If
        End Try
    End Sub

    Public Sub SetReportName(ByVal reportName As String) Implements IPermissionReporter.SetReportName
        Me.ReportName = reportName
        ' This sets the report name and base table name that CollectReportData relies on, so
        ' it must be called before StartDataCollection.
        _tableName = CStr(DataTableOperations.GetTableName(_reportKey, ReportName))
    End Sub

    ''' <summary>
    ''' Plain accessors for the folder lists and the missing-path flag. The getters return the
    ''' stored ArrayList references, so changes a caller makes through them are seen here.
    ''' </summary>
    Public Function GetEmptyLogFolders() As ArrayList
        Return _emptyLogFolders
    End Function

    Public Sub SetEmptyLogFolders(ByVal items As ArrayList)
        _emptyLogFolders = items
    End Sub

    Public Function GetMissingLogFolders() As ArrayList
        Return _missingLogFolders
    End Function

    Public Sub SetMissingLogFolders(ByVal items As ArrayList)
        _missingLogFolders = items
    End Sub

    Public Function GetHasMissingPaths() As Boolean
        Return _hasMissingPaths
    End Function

    Public Sub SetHasMissingPaths(ByVal value As Boolean)
        _hasMissingPaths = value
    End Sub

    ''' <summary>
    ''' Without marquee text, a cancel from either UniversalUpdater or the stored flag counts, and
    ''' the updater's CancelProcess is also called. With marquee text, only the flag captured at
    ''' start counts. Collectors call this between items, so a cancel takes effect at the next item,
    ''' not in the middle of one.
    ''' </summary>
    Private Function ShouldCancel() As Boolean
        Dim cancel As Boolean = False
        Try
            If String.IsNullOrEmpty(_marqueeText) Then
                If UniversalUpdater.IsCancelRequested Or IsCanceled Then
                    cancel = True
                    UniversalUpdater.CancelProcess()
                End If
            Else
                If IsCanceled Then
                    cancel = True
                End If
            End If
        Catch exception As Exception
            ' A failure while checking is logged and treated as no cancel.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory()", "NeedToCancelReportDataCollection()", exception.Message)
        End Try
        Return cancel
    End Function

    ''' <summary>
    ''' ReportProgress
    ''' </summary>
    Private Sub ReportProgress(ByVal statusMessage As String, ByVal percentCompleted As Integer)
        ' A positive percent shows a bar at that value. Zero or less switches the updater to
        ' marquee style with only the message, which is why collectors pass 0 with "preparing" and
        ' "working" messages. On the task runner path the percent is passed through unchanged.
        Try
            If String.IsNullOrEmpty(_marqueeText) Then
                If percentCompleted > 0 Then
                    StatusUpdater.MarqueeStyle = False
                    StatusUpdater.OnProcessStatusUpdate(statusMessage, percentCompleted)
                Else
                    StatusUpdater.MarqueeStyle = True
                    StatusUpdater.OnProcessStatusUpdate(statusMessage)
                End If
            Else
                StatusUpdateSource.OnTaskRunnerStatusUpdate(statusMessage, percentCompleted)
            End If
        Catch exception As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory()", "UpdateProgressStatus()", exception.Message)
        End Try
    End Sub

    ''' <summary>
    ''' CollectReportData
    ''' </summary>
    Private Sub CollectReportData()

        ' Any failing statement is logged by the handler below, and Resume Next continues at the
        ' following statement. A failure in one step does not stop later ones, which is why the
        ' connection state is checked again before the report table is used.
        On Error GoTo ErrorHandler
        ' Shared flags are reset so that state from an earlier run does not carry into this one.
        Pelvera.PELMEDOR.Common.GUserPermissionError = False
        Pelvera.PELMEDOR.Common.IsCancelNeeded = False
        ReportProgress("Preparing to collect information. Please wait.", 0)
        'initializes the dbconnection
        _databaseConnection = Pelvera.PELMEDOR.Data.OpenConnection(_databaseName, _isRunNow, _marqueeText, "CollectWebApplicationReportData()")
        ' For IIS log based reports, missing ODBC or custom logging roles are only logged and
        ' collection still goes on.
        If CommonFunctions.isIISLogBasedReport(ReportName) Then
            If Not CommonFunctions.checkODBCAndCustomLoggingEnabledOrNot() Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CollectSiteReportData()", "ODBC logging and Custom logging roles may not be added to the server. Please ensure both roles are added and working properly.")
            End If
        End If
        ' The per-task error tables are emptied before collecting. The description table is
        ' checked for existence first, while the permission error table is deleted from
        ' unconditionally.
        Pelvera.PELMEDOR.Data.ExecuteQuery("Delete from UserPermErrorTable" + Pelvera.PELMEDOR.Common.TaskTableName, _databaseConnection, "CollectWebApplicationReportData()-Delete UserPermErrorTable records")

        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_databaseConnection, "UserErrorDescriptionTable" + Pelvera.PELMEDOR.Common.TaskTableName, "") Then
            Pelvera.PELMEDOR.Data.ExecuteQuery("Delete from UserErrorDescriptionTable" + Pelvera.PELMEDOR.Common.TaskTableName, _databaseConnection, "CollectListReportData()-Delete UserErrorDescriptionTable records")
        End If

        If (Not _databaseConnection Is Nothing) AndAlso (_databaseConnection.State = ConnectionState.Open) Then
            ' The task suffix is appended to the base name set by SetReportName, so SetReportName
            ' has to run first. Tables of different tasks stay separate.
            _tableName = _tableName + Pelvera.PELMEDOR.Common.TaskTableName
            ' The table is cleared so each run starts with no rows.
            DataTableOperations.ClearRequestedTable(_databaseConnection, _tableName)
            ' The always-false WHERE returns no rows, so Fill below loads only the column schema
            ' into _reportTable. The command builder needs this SELECT to generate the INSERT that
            ' every collector's Update call relies on.
            _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName & " WHERE 1=2", _databaseConnection)
            Dim siteCommandBuilder As New SqlCommandBuilder(_reportAdapter)
            _reportAdapter.InsertCommand = siteCommandBuilder.GetInsertCommand
            _reportAdapter.Fill(_reportTable)

            If Not _reportTable Is Nothing Then
                ' Report names are compared as exact strings. A name that matches no case writes
                ' no rows and raises no error.
                Select Case ReportName
                    Case "Web Application Summary"
                        WriteWebApplicationSummary()
                    Case "Site Collection Summary"
                        CollectWebApplicationSites()
                    Case "Site Collection Administrators"
                        CollectSiteCollectionAdministrators()
                    Case "Site Collection Quotas and Locks"
                        ReportSiteQuotasAndLocks()
                    Case "Self Service Site Management"
                        ReportSelfServiceSites()
                    Case "Web Application Use Confirmation and Deletion"
                        ReportUseConfirmationAndDeletion()
                    Case "Web Application General Settings"
                        ReportGeneralSettings()
                    Case "Web Application E-Mail Settings"
                        ReportEmailSettings()
                    Case "Content Databases"
                        ReportContentDatabases()
                    Case "Data Retrieval Settings"
                        ReportDataRetrievalSettings()
                    Case "Web Part Pages Security"
                        ProcessWebApplications()
                    Case "Web Application User Permissions"
                        ReportUserPermissions()
                    Case "Page Visits"
                        GetPageVisits()
                    Case "Site Collection Workflow Templates"
                        ReportSiteWorkflowTemplates()
                    Case "Web Application Features"
                        CollectWebApplicationsInformation()
                    Case "Site Collection Features"
                        CollectFeatureData()
                    Case "Blocked File Types"
                        CollectWebApplications()
                    Case "Farm Features"
                        CollectFarmFeatures()
                    Case "Authentication Providers"
                        WriteAuthenticationProviders()
                    Case "Alternate Access Mappings"
                        CollectAlternateAccessMappings()
                    Case "Alternate Access Mappings - External Resource"
                        StartReport()
                    Case "Managed Paths"
                        ReportManagedPaths()
                    Case "Managed Metadata Collection"
                        ReportManagedMetadata()
                    Case "Sandboxed Solutions"
                        GetSandboxedSolutionsInformation()
                    Case "Resource Throttling Settings"
                        ReportResourceThrottling()
                    Case "SharePoint Designer Settings - Web Application Level"
                        ReportDesignerSettings()
                    Case "SharePoint Designer Settings - Site Collection Level"
                        ReportSiteCollectionDesignerSettings()
                End Select

            End If
        End If

        ' Keeps the normal path from falling into the handler.
        Exit Sub
ErrorHandler:
        ' Logs the error number and text with the report name and target URL, then resumes at the
        ' next statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog(Pelvera.PELMEDOR.Common.FirstProcessClassName, "CollectWebApplicationReportData()", Err.Number & vbTab & Err.Description & "-" & ReportName & "-" & _targetUrl)
        Resume Next
    End Sub

    ''' <summary>
    ''' This routine used WriteFarmFeaturesToDb
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CollectFarmFeatures()
        ' Farm features count as one unit of work, so the total is 1 and the progress stays in
        ' marquee style.
        _totalCount = 1
        _processedCount = 0
        ReportProgress("Working on '" & _targetUrl & "'", 0)
        WriteFarmFeaturesToDb()
    End Sub

    ''' <summary>
    ''' This routine writes the farm features into the database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteFarmFeaturesToDb()
        Try
            Dim webServiceCollection As SPWebServiceCollection = Nothing
            Try
                ' If the web service collection cannot be built, the error is logged and nothing
                ' is written.
                webServiceCollection = New SPWebServiceCollection(SPFarm.Local)
            Catch exception As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "webServiceCollection Error", exception.Message)
            End Try
            If webServiceCollection IsNot Nothing Then
                Dim locLang As Integer
                ' The SharePoint locale id picks the culture for feature titles and descriptions.
                ' If it cannot be read, no rows are written.
                If CommonFunctions2.GetSharePointLocaleId(locLang) Then
                    Dim currentCultureInfo As New CultureInfo(locLang)
                    For Each webService As SPWebService In webServiceCollection
                        ' A Nothing entry ends the loop.
                        If webService Is Nothing Then
                            Exit For
                        End If
                        Dim featureCollection = webService.Features
                        If IsNothing(featureCollection) = False Then
                            For Each spFeatureTemp As SPFeature In featureCollection
                                If Not spFeatureTemp Is Nothing Then
                                    ' Only farm-scoped feature definitions are reported.
                                    If spFeatureTemp.Definition.Scope = SPFeatureScope.Farm Then
                                        Dim statusShown As Boolean = False
                                        ' A feature with activation dependencies gets one row per
                                        ' dependency, each repeating the feature's fields plus the
                                        ' dependency's display name. For example, two dependencies
                                        ' give two rows. A feature with no dependencies gets a
                                        ' single row without the dependency column.
                                        If spFeatureTemp.Definition.ActivationDependencies.Count > 0 Then
                                            Dim activateDepColl = spFeatureTemp.Definition.ActivationDependencies
                                            If activateDepColl Is Nothing = False Then
                                                For Each actDep As SPFeatureDependency In activateDepColl
                                                    If Not actDep Is Nothing Then
                                                        Dim dr As DataRow = _reportTable.NewRow()
                                                        ' Each field is read in its own Try, so a failing
                                                        ' property becomes an empty string instead of losing
                                                        ' the whole row.
                                                        Try
                                                            dr("Feature Name") = spFeatureTemp.Definition.GetTitle(currentCultureInfo)
                                                        Catch exception As Exception
                                                            dr("Feature Name") = ""
                                                        End Try
                                                        Try
                                                            dr("Feature Folder Name") = spFeatureTemp.Definition.DisplayName
                                                        Catch exception As Exception
                                                            dr("Feature Folder Name") = ""
                                                        End Try
                                                        Try
                                                            dr("Description") = spFeatureTemp.Definition.GetDescription(currentCultureInfo)
                                                        Catch exception As Exception
                                                            dr("Description") = ""
                                                        End Try
                                                        Try
                                                            ' The dependency's FeatureId is looked up in the
                                                            ' farm's feature definitions, reached through the
                                                            ' definition cast to a persisted object. A failed
                                                            ' lookup leaves the column empty.
                                                            Dim actionDependencyFeat As SPFeatureDefinition = CType(spFeatureTemp.Definition, SPPersistedObject).Farm.FeatureDefinitions(actDep.FeatureId)
                                                            dr("Action Dependency Feature") = actionDependencyFeat.DisplayName
                                                        Catch exception As Exception
                                                            dr("Action Dependency Feature") = ""
                                                        End Try
                                                        Try
                                                            dr("Hidden") = spFeatureTemp.Definition.Hidden.ToString
                                                        Catch exception As Exception
                                                            dr("Hidden") = ""
                                                        End Try
                                                        Try
                                                            dr("Version") = spFeatureTemp.Definition.Version.Major & "." & spFeatureTemp.Definition.Version.Minor
                                                        Catch exception As Exception
                                                            dr("Version") = ""
                                                        End Try
                                                        Try
                                                            ' The row is added, inserted at once by Update, and
                                                            ' then cleared. The table never holds more than one
                                                            ' pending row, and a row is never sent twice.
                                                            _reportTable.Rows.Add(dr)
                                                            If IsNothing(dr) = False Then
                                                                dr = Nothing
                                                            End If
                                                            _reportAdapter.Update(_reportTable)
                                                            _reportTable.Rows.Clear()

                                                            ' statusShown is declared per feature, so this
                                                            ' message goes out once per feature rather than once
                                                            ' per dependency row. Percent 0 keeps marquee style.
                                                            If statusShown = False Then
                                                                ReportProgress("Retrieving " & ReportName & " information for All WebApplication", 0)
                                                                statusShown = True
                                                            End If
                                                        Catch ex As Exception
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "Table Upadation", ex.Message)
                                                            ' Clearing after a failure drops the bad row so the
                                                            ' next Update does not retry it.
                                                            _reportTable.Rows.Clear()
                                                        End Try
                                                    End If
                                                Next
                                                activateDepColl = Nothing
                                            End If
                                        Else
                                            ' Same field reads as the dependency branch, minus the
                                            ' dependency column, so this row leaves that column
                                            ' unset.
                                            Dim dr As DataRow = _reportTable.NewRow()
                                            Try
                                                dr("Feature Name") = spFeatureTemp.Definition.GetTitle(currentCultureInfo)
                                            Catch exception As Exception
                                                dr("Feature Name") = ""
                                            End Try
                                            Try
                                                dr("Feature Folder Name") = spFeatureTemp.Definition.DisplayName
                                            Catch exception As Exception
                                                dr("Feature Folder Name") = ""
                                            End Try
                                            Try
                                                dr("Description") = spFeatureTemp.Definition.GetDescription(currentCultureInfo)
                                            Catch exception As Exception
                                                dr("Description") = ""
                                            End Try
                                            Try
                                                dr("Hidden") = spFeatureTemp.Definition.Hidden.ToString
                                            Catch exception As Exception
                                                dr("Hidden") = ""
                                            End Try
                                            Try
                                                dr("Version") = spFeatureTemp.Definition.Version.Major & "." & spFeatureTemp.Definition.Version.Minor
                                            Catch exception As Exception
                                                dr("Version") = ""
                                            End Try
                                            Try
                                                _reportTable.Rows.Add(dr)
                                                If IsNothing(dr) = False Then
                                                    dr = Nothing
                                                End If
                                                ' Same insert-then-clear step as above, keeping at
                                                ' most one pending row.
                                                _reportAdapter.Update(_reportTable)
                                                _reportTable.Rows.Clear()
                                                If statusShown = False Then
                                                    ReportProgress("Retrieving " & ReportName & " information for All WebApplication", 0)
                                                    statusShown = True
                                                End If
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", "Table Updation", ex.Message)
                                                _reportTable.Rows.Clear()
                                            End Try
                                        End If
                                    End If
                                End If
                            Next
                            featureCollection = Nothing
                        End If
                        ' Exit For leaves the loop after the first web service, so features are
                        ' read from that one service only.
                        Exit For
                    Next
                End If
            End If
            webServiceCollection = Nothing
        Catch exception As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "WriteFarmFeaturesInformationIntoDB", exception.Message)
        End Try
    End Sub

    ''' <summary>
    ''' CollectAlternateAccessMappings
    ''' </summary>
    Private Sub CollectAlternateAccessMappings()
        On Error GoTo ErrorHandler
        Dim eachWebApplication As SPWebApplication
        ' Scope 1 walks every content web application and then adds central administration. Any
        ' other scope handles only the web application that owns the target URL.
        If _scopeMode = 1 Then
            ReportProgress("Connecting to SharePoint...", 0)
            Dim allWebApplications = SPWebService.ContentService.WebApplications
            If IsNothing(allWebApplications) = False Then

                ' Central administration is not counted in the total, so progress reaches 100 on
                ' the last content web application.
                _totalCount = allWebApplications.Count
                _processedCount = 0
                Dim percentCompleted As Integer
                For Each eachWebApplication In allWebApplications
                    If IsNothing(eachWebApplication) = False Then
                        ' Checked before each web application. A cancel returns at once, which
                        ' also skips central administration.
                        If ShouldCancel() Then
                            Exit Sub
                        End If
                        _processedCount = _processedCount + 1
                        ' Keeps the division below from ever dividing by zero.
                        If _totalCount = 0 Then
                            _totalCount = 1
                        End If
                        WriteAlternateUrlMappings(eachWebApplication)
                        ' For example, with 3 web applications the steps are 1/3, 2/3 and 3/3 of
                        ' 100, which CInt rounds to 33, 67 and 100.
                        percentCompleted = CInt((_processedCount / _totalCount) * 100)
                        ReportProgress("Retrieving " & ReportName & " information for " & eachWebApplication.Name, percentCompleted)
                        ' On the task runner path the marquee is switched off once real
                        ' percentages are being reported.
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            StatusUpdateSource.OnTaskRunnerMarquee(False)
                        End If
                    End If
                Next
                allWebApplications = Nothing
                eachWebApplication = Nothing

                ' Central administration is handled after the content web applications, with no
                ' cancel check or progress update.
                eachWebApplication = SPAdministrationWebApplication.Local
                If IsNothing(eachWebApplication) = False Then
                    WriteAlternateUrlMappings(eachWebApplication)
                End If
                eachWebApplication = Nothing
            End If
        Else
            eachWebApplication = Nothing
            ' A malformed target URL makes the Uri constructor throw, which sends control to the
            ' handler.
            eachWebApplication = SPWebApplication.Lookup(New System.Uri(_targetUrl))
            If IsNothing(eachWebApplication) = False Then
                ' A single web application counts as one unit. No percent update is sent on this
                ' path.
                _totalCount = 1
                _processedCount = 0
                WriteAlternateUrlMappings(eachWebApplication)
            End If
        End If
        eachWebApplication = Nothing
        Exit Sub
ErrorHandler:
        ' The handler logs the web application's name when one was being processed, then ends this
        ' collector without resuming.
        If Not eachWebApplication Is Nothing Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog(Pelvera.PELMEDOR.Common.FirstProcessClassName, "GetAlternateAccessMappingsInformation()", Err.Number & vbTab & Err.Description & vbTab & eachWebApplication.Name)
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog(Pelvera.PELMEDOR.Common.FirstProcessClassName, "GetAlternateAccessMappingsInformation()", Err.Number & vbTab & Err.Description)
        End If
        Exit Sub
    End Sub

End Class
