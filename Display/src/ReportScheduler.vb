' Runs a report task's exports without user interaction, keeping task state in public module
' fields that the caller fills first, such as TaskName, Settings, ScheduledReports and
' RunDateFolderName. For each report index, ExportScheduledReport maps the report to a level and
' table, builds SQL through BuildExportQuery and the criteria parsers, counts rows, reads SQL
' credentials from ServerSettings.xml and hands the query to ScheduleExporter. It may then write a
' second file to publish, upload it, and mail the result. Finally it appends one
' ExportedReportDetail. ExportStatusMessage is shared by these steps and collects their messages.
' Licence checks, zip packaging and naming helpers sit beside this path.
Imports System.Globalization
Imports System.IO
Imports System.IO.Packaging
Imports System.Threading
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.ReportServices
Imports Pelvera.ReportServices.mGlob
Imports App.Bootstrap

''' <summary>
''' Module members are shared, so every export in a process reads and writes the same fields. An
''' earlier report's credentials, counters and status text stay visible to later reports unless
''' something resets them.
''' </summary>
Module ReportScheduler

#Region "Declarations"

    ''' <summary>
    ''' Filled by InitializeErrorLog. The rest of the module writes through
    ''' ErrorLog.ActiveErrorLogWriter rather than through this field.
    ''' </summary>
    Public ErrorLogWriter As IErrorLogWriter
    Public LastRunStart As DateTime
    Public LastRunEnd As DateTime
    Public IsSharePointAvailable As Boolean

    'Name and version constants
    Public Const ProductName As String = "SharePoint Farm Reporter"
    Public Const ProductLongName As String = "SharePoint Farm Reporter"
    Public Const ProductVersion As String = "4.4.1"

    ''' <summary>
    ''' Both flags are set by CheckEvaluation. An accepted status clears IsLicenseInvalid and takes
    ''' IsLicensed from the registration check. Any other status marks the licence invalid and
    ''' unregistered. The mailer is given Not IsLicenseInvalid.
    ''' </summary>
    Public IsLicenseInvalid As Boolean
    Public IsLicensed As Boolean
    Public IsExportRunning As Boolean
    Public TaskAccountName As String
    Public CurrentUserName As String
    Public IsPrintOnly As Boolean
    Public ExportProgress As Integer
    ''' <summary>
    ''' Status text for the current report. PublishReport and ExportScheduledReport append messages
    ''' after a vbCrLf when text is already present. An empty value at the end of an export becomes
    ''' the completed or incomplete message before it is copied into the history entry.
    ''' </summary>
    Public ExportStatusMessage As String

    ''' <summary>
    ''' A run-now export is written under &lt;OutputFolder&gt;\&lt;TaskName&gt;\&lt;TaskName&gt;
    ''' plus this suffix\&lt;RunDateFolderName&gt;. A scheduled run uses
    ''' &lt;OutputFolder&gt;\&lt;TaskName&gt;\&lt;RunDateFolderName&gt;, so the two kinds of run do
    ''' not share a folder.
    ''' </summary>
    Public Const RunNowSuffix As String = "-SPFR-RUNNOW"
    Public Const CompletedSuccessfullyMessage As String = "Completed Successfully."
    Public Const RunningStatus As String = "Running"
    ''' <summary>
    ''' The messages that begin with " -&gt; " are fragments appended to ExportStatusMessage, each
    ''' on its own line when the status already holds text.
    ''' </summary>
    Public Const CanceledByUserMessage As String = " -> Canceled by the user."
    Public Const InvalidInputMessage As String = " -> Invalid input."
    Public Const ReferActivityLogMessage As String = " -> Refer activity log."
    Public Const EvaluationExpiredMessage As String = "Evaluation period expired."
    Public Const TerminatedAbnormallyMessage As String = " -> Terminated abnormally."
    ''' <summary>
    ''' ExportScheduledReport removes this message, together with the two line breaks in front of
    ''' it, once an export has run, because the export folder has been created by then.
    ''' </summary>
    Public Const UnableToCreateFileMessage As String = " -> Unable to create file on export path. Ensure the path existence.Verify the edit permission on the export path."
    Public Const UnableToPublishMessage As String = " -> Unable to publish the report in the specified url. Refer the log file."
    Public Const NoDataAvailableMessage As String = " -> No data available. If criteria defined then kindly Verify the criteria."
    Public Const PermissionIssueMessage As String = " -> Permission issue."
    Public Const IncompleteMessage As String = "Incomplete."

    ''' <summary>
    ''' When True, the report comes from AdHocReportName and the column list from CustomFieldsText
    ''' (the metadata reports excepted), instead of from the scheduled entry and the stored field
    ''' list.
    ''' </summary>
    Public IsAdHocExport As Boolean
    Public AdHocReportName As String
    Public CustomReportCriteria As String
    Public CustomFieldsText As String
    Public TaskStatus As String
    ''' <summary>
    ''' Set by CreateZipPackage for each top-level item and read by AddFolderToZip. AddFolderToZip
    ''' cuts this prefix and the following separator from every file path to get the entry name
    ''' inside the package.
    ''' </summary>
    Private ZipBasePath As String
    Public TaskName As String
    Public ConnectionName As String
    Public DatabaseName As String
    Public ReportRunDate As String
    Public PublishedFileName As String
    Public ScheduleTaskName As String
    Public ScheduleDescription As String
    ''' <summary>
    ''' Picks the run-now folder layout and is passed to OpenConnection along with the task name.
    ''' </summary>
    Public IsRunNow As Boolean

    ''' <summary>
    ''' Used as the source text of most log entries the module writes.
    ''' </summary>
    Private Const TaskScheduleName As String = "SharePoint Farm Reporter Schedule"  'Constant Variable holding the schedule name

    Public SharePointVersion As String = ""
    ''' <summary>
    ''' Parallel lists kept in step by GetReportExportName. ReportNameCounts(i) holds how many names
    ''' have been built for ReportNameHistory(i) since the lists were created.
    ''' </summary>
    Public ReportNameHistory As List(Of String) = New List(Of String)
    Public ReportNameCounts As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Initial text only. CheckEvaluation replaces it with the day count and record limit that the
    ''' licence component reports.
    ''' </summary>
    Public EvaluationMessage As String = "This is a 30-day evaluation copy of SharePoint Farm Reporter. It exports and prints only the first 100 records."
    Public IsEvaluationMode As Boolean = False
    Public ProductEdition As String = "x64 edition"
    ''' <summary>
    ''' Replaced by CheckEvaluation with the licence component's record limit and passed to the
    ''' mailer. The record count shown in report titles is capped separately, at 10.
    ''' </summary>
    Public EvaluationRecordLimit As Integer = 100
    Public DeniedDirectories As ArrayList = New ArrayList          'Collects the access denied directories
    Public MissingDirectories As ArrayList = New ArrayList         'Collects the directories that are not available
    ''' <summary>
    ''' Filled by ExportScheduledReport from ServerSettings.xml and the stored profile, then passed
    ''' to ScheduleExporter and the mailer. Windows authentication leaves them unchanged, so values
    ''' from an earlier report of the same run persist.
    ''' </summary>
    Public SqlUserName As String = ""
    Public SqlPassword As String = ""
    Public SqlAuthenticationMode As AuthenticationMode = AuthenticationMode.Windows   'Holds the Sql server authentication mode
    Public SqlServerName As String = ""
    ''' <summary>
    ''' One entry per report of the task, addressed by reportIndex in every export helper.
    ''' ShowCompletedState clears it at the end of a run.
    ''' </summary>
    Public ScheduledReports As List(Of ScheduledReportInfo) = New List(Of ScheduledReportInfo)
    ''' <summary>
    ''' Grows by one entry for each export that reaches DumpExportedReportDetails.
    ''' </summary>
    Public ExportedReports As List(Of ExportedReportDetail) = New List(Of ExportedReportDetail)
    Public ExportedCount As Integer = 0
    ''' <summary>
    ''' ExportSettings is a structure held in a module field. Assignments such as the OutputFolder
    ''' fallback in ExportScheduledReport change this stored copy, so every later report in the run
    ''' sees the new value.
    ''' </summary>
    Public Settings As New ExportSettings
    ''' <summary>
    ''' Last folder segment of export and history paths. It must be set before ExportScheduledReport
    ''' or TaskHistoryFilePath runs, otherwise those paths end in an empty segment.
    ''' </summary>
    Public RunDateFolderName As String = ""
    Public NoDateValue As DateTime = Common.FormatDateTime("#1/1/1111#")
    Public ExecutionTimer As Stopwatch = New Stopwatch
    ''' <summary>
    ''' Command-line results filled by ParseCommandLineOptions: the account and password given with
    ''' /u: and /p:, whether a valid /u: was seen, the prompt flag and the task name.
    ''' </summary>
    Public CurrentUserAccount As String = ""
    Public CommandLinePassword As String = ""
    Public HasUserOption As Boolean = False
    Public IsPromptEnabled As Boolean = False
    Public TaskNameArgument As String = ""

#End Region

    ''' <summary>
    ''' True means the copy may run; False means it is expired or invalid. See CheckEvaluation.
    ''' </summary>
    Public Function CheckLicense() As Boolean
        ' Calling this has side effects: CheckEvaluation rewrites the licence flags,
        ' IsEvaluationMode, EvaluationMessage and EvaluationRecordLimit.
        Return CheckEvaluation()
    End Function

    ''' <summary>
    ''' True when the run only prints: an evaluation copy exports and prints only the first
    ''' EvaluationRecordLimit records. CheckLicense sets IsEvaluationMode.
    ''' </summary>
    Public Function CheckPrintOnly() As Boolean
        ' Reads the flag that CheckEvaluation sets. Before CheckLicense runs, it holds its initial
        ' False.
        Return IsEvaluationMode
    End Function

    ''' <summary>
    ''' True when the evaluation time is over, as CheckLicense read it from the licence component.
    ''' </summary>
    Public Function RetrieveEvaluationTime() As Boolean
        ' For statuses 0 and 1 this equals the expired flag CheckEvaluation computed. For any
        ' other status, IsEvaluationMode is left as it was, so the result depends on an earlier
        ' call.
        Return IsEvaluationMode AndAlso Not IsLicensed
    End Function

    ''' <summary>
    ''' The form refreshes its status and receives the button states in the opposite order from
    ''' ShowCompletedState. Its input controls stay disabled until the run ends.
    ''' </summary>
    Public Sub ShowRunningState()
        AppServices.Forms.ScheduleForm.UpdateStatusDisplay()
        AppServices.Forms.ScheduleForm.SetButtonStates(True, False)
        AppServices.Forms.ScheduleForm.SetControlsEnabled(False)
    End Sub

    Public Sub ShowCompletedState()
        AppServices.Forms.ScheduleForm.UpdateStatusDisplay()
        AppServices.Forms.ScheduleForm.SetButtonStates(False, True)
        AppServices.Forms.ScheduleForm.SetControlsEnabled(True)
        ' Clearing the list ends the run's report set. ExportScheduledReport indexes into this
        ' list, so it must be reloaded before another export.
        If ScheduledReports.Count > 0 Then
            ScheduledReports.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the copy is usable and False when the evaluation has expired or the
    ''' licence is invalid. Statuses 0 and 1 are accepted and set IsEvaluationMode even for a
    ''' registered copy, and any other status marks the licence invalid. An exception is logged
    ''' and returns False, leaving the flags as they were.
    ''' </summary>
    Private Function CheckEvaluation() As Boolean
        Dim licenseStatus As Integer
        Dim license As LicenseComponents.LicenseManager
        Dim isExpired As Boolean
        Try
            ' The licence component is given the product name, code, version and a licence folder
            ' under the common application data folder before validation. The same version text
            ' appears in ProductVersion.
            license = New LicenseComponents.LicenseManager()
            If Not IsNothing(license) Then
                license.SetProductName("Admin Report Kit for SharePoint 2010")
                license.SetProductCode("PELMEDOR")
                license.SetVersion("4.4.1")
                license.SetLicenseFolder(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\SharePoint Farm Reporter"))
                ' Worked cases. Status 0 or 1 on a registered copy gives IsLicensed True,
                ' isExpired False and a True result, yet IsEvaluationMode is still set True.
                ' Status 0 or 1 on an unregistered copy returns False. Any other status, such as
                ' 2, marks the licence invalid and returns False.
                licenseStatus = CInt(license.ValidateLicense("PELMEDOR2010", "4.4.1", 1))
                Select Case licenseStatus
                    Case 0, 1
                        IsLicenseInvalid = False
                        IsLicensed = license.IsRegistered()
                        isExpired = Not IsLicensed
                        IsEvaluationMode = True
                    Case Else
                        IsLicenseInvalid = True
                        IsLicensed = False
                        isExpired = True
                End Select
                ' The message and the limit are rebuilt for every status, including an invalid
                ' licence, from the values the component reports.
                EvaluationMessage = "This is a " & CStr(CInt(license.GetEvaluationDays())) & " evaluation copy of SharePoint Farm Reporter. It exports and prints only the first " & license.GetRecordLimit() & " records."
                EvaluationRecordLimit = Convert.ToInt32(license.GetRecordLimit())
                license = Nothing
            End If
            Return Not isExpired
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "CheckEvaluation()", ex.Message & "-License Component")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the current process runs as someone other than the task's stored owner. The
    ''' result is True (different) when TaskProperties.xml is missing, has no row for TaskName,
    ''' holds a null owner or cannot be read. In those cases isDifferent keeps its initial True or
    ''' ownerUser stays empty.
    ''' </summary>
    Public Function IsDifferentUserContextRun() As Boolean
        Dim taskProperties As DataSet
        Dim propertiesTable As DataTable
        Dim ownerUser As String
        Dim isDifferent As Boolean = True
        taskProperties = New DataSet
        propertiesTable = New DataTable("TaskProperties")
        ownerUser = ""
        Try
            ' Builds the expected columns on propertiesTable. When the XML file exists, its own
            ' TaskProperties table replaces this one.
            DataTableOperations.GetTaskPropertiesFields(propertiesTable)
            Dim currentUser As String
            If File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\TaskProperties.xml") Then
                taskProperties.ReadXml(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\TaskProperties.xml")
                propertiesTable = taskProperties.Tables("TaskProperties")
                If Not propertiesTable Is Nothing Then
                    ' Quotes in TaskName are doubled for the DataTable.Select filter, so a task
                    ' named it's is matched with [Task Name]='it''s'. Only the first matching row
                    ' is read.
                    Dim taskRows() As DataRow = propertiesTable.Select("[Task Name]='" & Replace(TaskName, "'", "''") & "'")
                    If taskRows.Length > 0 AndAlso Not IsDBNull(taskRows(0)("Owner User")) Then
                        ownerUser = taskRows(0)("Owner User").ToString()
                    End If
                    propertiesTable = Nothing
                End If
            End If
            currentUser = Environment.UserDomainName & "\" & Environment.UserName
            If UCase(Trim(ownerUser)) = UCase(Trim(currentUser)) Then
                isDifferent = False
            Else
                isDifferent = True
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "IsDifferentUserContextRun()", ex.Message & "Retrieving task details.")
        End Try
        Return isDifferent
    End Function

    ''' <summary>
    ''' Only shows the preparing text. It returns False only when that update throws, and the
    ''' failure is logged.
    ''' </summary>
    Public Function PrepareRun() As Boolean
        Dim result As Boolean = True
        Try
            'Prepare working directory
            TextUpdater.SetText("Preparing...")
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "Prepare()", ex.Message)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reading the property creates the folder
    ''' TaskHistory\&lt;TaskName&gt;\&lt;RunDateFolderName&gt; under the settings folder if it is
    ''' missing, so TaskName and RunDateFolderName must be set first. The result is TaskHistory.xml
    ''' inside that folder.
    ''' </summary>
    Public ReadOnly Property TaskHistoryFilePath() As String
        Get
            If Not Directory.Exists(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskHistory\" & TaskName & "\" & RunDateFolderName)) Then
                Directory.CreateDirectory(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskHistory\" & TaskName & "\" & RunDateFolderName))
            End If
            Return Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskHistory\" & TaskName & "\" & RunDateFolderName & "\TaskHistory.xml")
        End Get
    End Property

    Public Function FileExistsAt(ByRef filePath As String) As Boolean
        If File.Exists(filePath) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Create an Error Log writer
    ''' </summary>
    ''' <param name="errorLogPath">Path of the error log file</param>
    ''' <returns>True</returns>
    Public Function InitializeErrorLog(ByVal errorLogPath As String) As Boolean
        Dim logHeaderList As ArrayList
        Try
            logHeaderList = New ArrayList
            ' Configures a text-file writer in ErrorLogWriter: the product identity, signalling
            ' with a gateway name, two header entries built below, and finally the log path.
            ErrorLogWriter = ErrorLog.CreateErrorLogWriter(LogFileType.Txt)
            ErrorLogWriter.ProductName = "SharePointFarmReporter"
            ErrorLogWriter.ProductLongName = ProductLongName
            ErrorLogWriter.ProductVersion = ProductVersion
            ErrorLogWriter.GatewaySignalName = "SharePoint Farm Reporter Product Log Gateway"
            ErrorLogWriter.EnableSignaling = True
            ' The result is set to True before the headers are built. The success path and the
            ' catch path both return True, so callers cannot tell a failed setup from the result.
            InitializeErrorLog = True
            logHeaderList.Add(New LogHeader("Version of SharePoint service", Common.GetSharePointVersion()))
            ' If neither known setup type matches, ProductEdition keeps its earlier value, which
            ' starts as the x64 text.
            If Common.ProductVersionType = Common.SetupVersionType.x64 Then
                ProductEdition = "x64 edition"
            ElseIf Common.ProductVersionType = Common.SetupVersionType.x86 Then
                ProductEdition = "x86 edition"
            End If
            logHeaderList.Add(New LogHeader("Product Edition", ProductEdition))
            ErrorLogWriter.LogHeaders = logHeaderList
            ErrorLogWriter.ErrorLogPath = errorLogPath
            Exit Function
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "CreateErrorLogFile()", ex.Message & "- Log file creation")
        End Try
        Return True
    End Function

#Region "ReportGeneration"

    ''' <summary>
    ''' Export the scheduled report in the specified format without showing user interface
    ''' </summary>
    ''' <param name="reportIndex">Index of the report in the scheduled report list</param>
    ''' <param name="isInputValid">False when the task input is invalid</param>
    ''' <param name="isCanceled">True when the user canceled the task</param>
    ''' <returns>True when the export operation completes successfully else False</returns>
    Public Function ExportScheduledReport(ByVal reportIndex As Integer, ByVal isInputValid As Boolean, ByVal isCanceled As Boolean) As Boolean
        Dim connection As SqlConnection = Nothing
        Dim result As Boolean = True
        Try
            Dim reportData As DataTable = Nothing
            Dim exportedFileName As String = ""
            Dim publishName As String = ""
            Dim tableName As String = ""
            Dim reportLevel As String = ""
            Dim exportDirPath As String = ""
            Dim exportQuery As String = ""
            Dim exportFormat As String = ""
            Dim publishedUrl As String = ""
            Dim publishFormat As String = ""
            Dim reportName As String = ""
            Dim reportUrl As String = ""
            Dim recordCount As Integer = 0
            Dim attachmentFormat As String = ""
            Dim noRecordsMessage As String = ""
            Dim useDefaultExportFolder As Boolean = False
            Dim isMonthlyUsageReport As Boolean
            Dim isEffectivePermissionsReport As Boolean
            Dim isListItemMetadataReport As Boolean

            ' A failing lookup leaves the format empty. The format is read again after the export
            ' step, because that step may replace it with the publish format when no output folder
            ' is set.
            Try
                exportFormat = GetExportFormat()
            Catch ex As Exception
            End Try

            ' With invalid input no database work happens. The Else branch sets Incomplete when
            ' the status is empty and logs a connection message, and the history entry is still
            ' written with the invalid-input message appended.
            If isInputValid Then
                If Not IsAdHocExport Then
                    ' The level is "Web Application", "Site", "List" or empty. Scheduled runs look
                    ' it up by Settings.ReportName rather than by the entry's ReportName, which
                    ' most later steps read. An empty level skips the whole export and leaves the
                    ' status as it was.
                    reportLevel = GetReportLevel(Settings.ReportName)
                Else
                    reportLevel = Trim(GetReportLevel(AdHocReportName))
                End If
                If Not Trim(reportLevel) = "" Then
                    If Not IsAdHocExport Then
                        tableName = CStr(DataTableOperations.GetTableName(reportLevel, Settings.ReportName))
                    Else
                        tableName = CStr(DataTableOperations.GetTableName(reportLevel, AdHocReportName))
                    End If

                    'Create Connection
                    connection = Pelvera.PELMEDOR.Data.OpenConnection(DatabaseName, IsRunNow, TaskName, "Schedule-ExportReport()")
                    If Not connection Is Nothing Then
                        If connection.State = ConnectionState.Open Then
                            isMonthlyUsageReport = False
                            If Not IsAdHocExport Then
                                Dim monthlyHitsQuery As String = ""
                                ' The suffix from Common.TaskTableName is appended to the base
                                ' table name before the query is built. The ad hoc monthly branch
                                ' below does not append it.
                                tableName += Common.TaskTableName
                                ' BuildExportQuery can pass back a monthly-hits UPDATE through the
                                ' ByRef argument. That UPDATE runs only when its text is not empty
                                ' and SiteMonthlyHitsTable exists in the database.
                                exportQuery = BuildExportQuery(tableName, reportIndex, monthlyHitsQuery)
                                If CommonFunctions.IsEnhancedSTSUsageReport(Settings.ReportName) Then
                                    isMonthlyUsageReport = True
                                    'Using this Query SiteMonthlyHitsTable table updated.
                                    If (Not String.IsNullOrEmpty(monthlyHitsQuery)) AndAlso Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, "SiteMonthlyHitsTable", "ExportReport()") Then
                                        Pelvera.PELMEDOR.Data.OpenQuery(monthlyHitsQuery, connection, "Schedule-STSTotalHitsCalculationQuery", result)
                                    End If
                                End If
                            ElseIf CommonFunctions.IsEnhancedSTSUsageReport(AdHocReportName) Then
                                isMonthlyUsageReport = True
                                Dim monthlyHitsQuery As String = ""
                                If Not SiteUsageReports.CommonFunctions2.MonthColumnNames Is Nothing AndAlso SiteUsageReports.CommonFunctions2.MonthColumnNames.Count > 0 Then
                                    exportQuery = GetExportQueryForSTSCustomReportFields(tableName, reportIndex, monthlyHitsQuery)
                                    If Not String.IsNullOrEmpty(exportQuery) Then
                                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, "SiteMonthlyHitsTable", "ExportReport()") Then
                                            'Update temp monthly table
                                            Pelvera.PELMEDOR.Data.OpenQuery(monthlyHitsQuery, connection, "Schedule-ExportReport()", False)
                                        Else
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Schedule:", "ExportReport()", "Unable to generate STS monthly reprots due to the permissions issue. URL : " & ScheduledReports(reportIndex).ReportUrl)
                                        End If
                                    Else
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Schedule:", "ExportReport()", "Unable to generate STS monthly reprots due to the permissions issue. URL : " & ScheduledReports(reportIndex).ReportUrl)
                                    End If
                                Else
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Schedule:", "ExportReport()", "Unable to generate STS monthly reprots due to the permissions issue. URL : " & ScheduledReports(reportIndex).ReportUrl)
                                End If
                            Else
                                ' Other ad hoc reports use the same suffixed table with the custom
                                ' column list.
                                tableName += Common.TaskTableName
                                exportQuery = BuildExportQuery(tableName, reportIndex)
                            End If

                            If ScheduledReports(reportIndex).ReportName = "Site Usage Summary" Or AdHocReportName = "Site Usage Summary" Then
                                Dim whereCondition As String = String.Empty
                                whereCondition = Trim(ScheduledReports(reportIndex).Criteria)
                                Dim totalUsers As New List(Of String)
                                Dim usersTable As New DataTable
                                Dim uniqueUsersQuery As String = ""

                                If whereCondition.Length > 1 Then
                                    If Not IsAdHocExport Then
                                        whereCondition = ProcessCriteriaString(whereCondition, ScheduledReports(reportIndex).ReportName)
                                    Else
                                        whereCondition = ProcessCriteriaString(whereCondition, AdHocReportName)
                                    End If
                                    Dim fieldDataType As String
                                    fieldDataType = DataTableOperations.GetFieldDataType(Common.GReportCategory, tableName, whereCondition, "")
                                    If fieldDataType = "System.DateTime" Then
                                        uniqueUsersQuery = "Select [User] from " & tableName & " where " & whereCondition
                                    Else
                                        uniqueUsersQuery = "Select [User] from " & tableName & " where " & whereCondition
                                    End If
                                Else
                                    uniqueUsersQuery = "Select [User] from " & tableName
                                End If
                            End If

                            'Count the records
                            Try
                                Dim countQuery As String = ""
                                Dim reportTableName As Object = DataTableOperations.GetTableName(Common.GReportCategory, Common.GReportName)
                                ' The command is created before its text is known. CommandText is
                                ' set once the count query has been chosen.
                                Dim countCommand As New SqlCommand(countQuery, connection)
                                Dim criteriaValue As Object = Trim(ScheduledReports(reportIndex).Criteria)

                                ' The scheduled entry's name is checked first, and AdHocReportName
                                ' only when the entry's name is Nothing. The four monthly usage
                                ' queries end in " order by [Web URL]", which SQL Server rejects
                                ' inside a derived table without TOP, so it is removed before
                                ' wrapping. For example, "SELECT ... order by [Web URL]" becomes
                                ' "SELECT COUNT(*) as uniquecount FROM (SELECT ... ) as Reccount".
                                If Not ScheduledReports(reportIndex).ReportName Is Nothing Then
                                    If ScheduledReports(reportIndex).ReportName = "Page Hits - Monthly Usage" Or ScheduledReports(reportIndex).ReportName = "Site Hits Summary - Monthly Usage" Or ScheduledReports(reportIndex).ReportName = "Site Visitors - Monthly Usage" Or ScheduledReports(reportIndex).ReportName = "List Hits - Monthly Usage" Then
                                        Dim queryWithoutOrder As String = exportQuery
                                        queryWithoutOrder = queryWithoutOrder.Replace(" order by [Web URL]", "")
                                        countQuery = "SELECT COUNT(*) as uniquecount FROM (" & queryWithoutOrder & " ) as Reccount"
                                    Else
                                        countQuery = "SELECT COUNT(*) as uniquecount FROM (" & exportQuery & " ) as Reccount"
                                    End If
                                ElseIf Not AdHocReportName Is Nothing Then
                                    If AdHocReportName = "Page Hits - Monthly Usage" Or AdHocReportName = "Site Hits Summary - Monthly Usage" Or AdHocReportName = "Site Visitors - Monthly Usage" Or AdHocReportName = "List Hits - Monthly Usage" Then
                                        Dim queryWithoutOrder As String = exportQuery
                                        queryWithoutOrder = queryWithoutOrder.Replace(" order by [Web URL]", "")
                                        countQuery = "SELECT COUNT(*) as uniquecount FROM (" & queryWithoutOrder & " ) as Reccount"
                                    Else
                                        countQuery = "SELECT COUNT(*) as uniquecount FROM (" & exportQuery & " ) as Reccount"
                                    End If
                                End If
                                countCommand.CommandText = countQuery
                                recordCount = CInt(countCommand.ExecuteScalar())
                                ' With no rows, ReportAnalyzer supplies a report-specific message
                                ' that later goes to the exporter and the mailer as
                                ' noRecordsMessage. The choice of name tests AdHocReportName for
                                ' Nothing rather than testing IsAdHocExport.
                                If recordCount = 0 Then
                                    If AdHocReportName Is Nothing Then
                                        noRecordsMessage = ReportAnalyzer.GetContextualMessageForNoRecords(ScheduledReports(reportIndex).ReportName)
                                    Else
                                        noRecordsMessage = ReportAnalyzer.GetContextualMessageForNoRecords(AdHocReportName)
                                    End If
                                End If
                                ' In evaluation mode the count is capped at 10. The headers, the
                                ' mailer and the deliver-when-empty tests see this capped value,
                                ' which is separate from EvaluationRecordLimit.
                                If IsEvaluationMode And recordCount > 10 Then
                                    recordCount = 10
                                End If
                            Catch ex As Exception
                                ' A failed count leaves recordCount at 0, so the report is
                                ' produced only when the entry's DeliverWhenEmpty is "Yes".
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("Schedule", "Export", "Calculate Record count- " & ex.Message)
                            End Try

                            Dim serverSettings As New DataSet
                            Dim userProfileName As String = ""
                            Dim authenticationModeText As String = ""
                            Dim settingsFile As String = ""
                            ' An empty ServerParameters table with the three expected columns is
                            ' used when ServerSettings.xml is missing, so the row check below
                            ' finds zero rows instead of failing. When the file exists, the table
                            ' read from it replaces this one. A file without that table leaves
                            ' Nothing, which the same check handles.
                            Dim serverTable As New DataTable("ServerParameters")
                            serverTable.Columns.Add("Server Name")
                            serverTable.Columns.Add("Authentication Mode")
                            serverTable.Columns.Add("Username")
                            serverSettings.Tables.Add(serverTable)

                            settingsFile = String.Concat(Common.CommonAppDataPath, "\SharePoint Farm Reporter Settings\ServerSettings.xml")
                            If File.Exists(settingsFile) Then
                                serverSettings.ReadXml(settingsFile)
                                serverTable = serverSettings.Tables("ServerParameters")
                            Else
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "XML file " & settingsFile & " is not available and Database connection cannot be established.")
                            End If

                            If Not serverTable Is Nothing AndAlso serverTable.Rows.Count > 0 Then
                                ' Only the first row is read. Only the exact text "SQL
                                ' Authentication" switches to SQL authentication. Any other text
                                ' keeps SqlAuthenticationMode as it was, which is Windows unless
                                ' an earlier report changed it.
                                SqlServerName = CStr(serverTable.Rows(0)("Server Name"))
                                authenticationModeText = CStr(serverTable.Rows(0)("Authentication Mode"))
                                userProfileName = CStr(serverTable.Rows(0)("Username"))

                                If authenticationModeText = "SQL Authentication" Then
                                    SqlAuthenticationMode = AuthenticationMode.SqlServerAuthentication
                                    ' The credentials come from the stored profile named by the
                                    ' Username column. A missing profile is logged, and the
                                    ' credentials from any earlier report stay in use.
                                    If ProfileManagerClass.IsProfileExists(userProfileName) Then
                                        Dim credential As System.Net.NetworkCredential
                                        credential = CType(ProfileManagerClass.GetNetworkCredential(userProfileName), System.Net.NetworkCredential)
                                        SqlUserName = credential.UserName
                                        SqlPassword = credential.Password
                                    Else
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "Stored profile for the username '" & userProfileName & "' not available.")
                                    End If
                                End If
                            End If

                            ' exportDirPath first becomes <OutputFolder>\<TaskName>; the per-run
                            ' folder is chosen later. A scope URL of "Not applicable" is shown as
                            ' "All" in the report titles and the mail.
                            If Not TaskName Is Nothing Then
                                exportDirPath = Settings.OutputFolder & "\" & TaskName
                                reportUrl = ScheduledReports(reportIndex).ReportUrl
                                If reportUrl = "Not applicable" Then
                                    reportUrl = "All"
                                End If
                                ' Creating the task folder here means it exists even when nothing
                                ' is exported later.
                                If Not Directory.Exists(exportDirPath) Then
                                    Directory.CreateDirectory(exportDirPath)
                                End If
                            End If

                            Dim reportCriteria As String = ""
                            Dim listTemplate As String = ""
                            Dim dateRangeText As String = ""
                            Dim dataAvailableSince As String = ""

                            ' Blank criteria appear as "Not applicable" in the report titles. The
                            ' real criteria string still drives the query.
                            If Not Trim(ScheduledReports(reportIndex).Criteria) = "" Then
                                reportCriteria = ScheduledReports(reportIndex).Criteria
                            Else
                                reportCriteria = "Not applicable"
                            End If

                            ' The template is shown only for list-level reports whose template is
                            ' not "Not Applicable" (compared with a capital A). Other reports show
                            ' "Not applicable".
                            If reportLevel = "List" And Not ScheduledReports(reportIndex).ListTemplate = "Not Applicable" Then
                                listTemplate = ScheduledReports(reportIndex).ListTemplate
                            Else
                                listTemplate = "Not applicable"
                            End If

                            Dim currentReportName As String = ""
                            If Not IsAdHocExport Then
                                currentReportName = ScheduledReports(reportIndex).ReportName
                            Else
                                currentReportName = AdHocReportName
                            End If

                            ' Only reports with an N-days option get range text. DateRangeDays is
                            ' the count for days, weeks and months alike: "Last N Weeks" with 3
                            ' gives "Last 3 Weeks", and a count of 0 gives "Not applicable".
                            If CommonFunctions.DoesReportHaveNDaysOption(currentReportName) Then
                                If ScheduledReports(reportIndex).DateRangeType = "Last N Days" Then
                                    If ScheduledReports(reportIndex).DateRangeDays > 0 Then
                                        dateRangeText = "Last " & CStr(ScheduledReports(reportIndex).DateRangeDays) & " days"
                                    Else
                                        dateRangeText = "Not applicable"
                                    End If
                                    If CommonFunctions.IsChangeLogBasedReport(currentReportName) Then
                                        dataAvailableSince = Common.ChangeLogReportsDataAvailableSinceDate.ToString()
                                    End If
                                ElseIf ScheduledReports(reportIndex).DateRangeType = "Last N Weeks" Then
                                    If ScheduledReports(reportIndex).DateRangeDays > 0 Then
                                        dateRangeText = "Last " & CStr(ScheduledReports(reportIndex).DateRangeDays) & " Weeks"
                                    Else
                                        dateRangeText = "Not applicable"
                                    End If
                                ElseIf ScheduledReports(reportIndex).DateRangeType = "Last N Months" Then
                                    If ScheduledReports(reportIndex).DateRangeDays > 0 Then
                                        dateRangeText = "Last " & CStr(ScheduledReports(reportIndex).DateRangeDays) & " Months"
                                    Else
                                        dateRangeText = "Not applicable"
                                    End If
                                ElseIf ScheduledReports(reportIndex).DateRangeType = "Custom" Then
                                    Try
                                        ' Custom ranges print both dates with Date.ToString in the
                                        ' current culture. A failure leaves the text empty.
                                        dateRangeText = ScheduledReports(reportIndex).DateRangeStart.ToString() & " to " & ScheduledReports(reportIndex).DateRangeEnd.ToString()
                                    Catch ex As Exception
                                    End Try
                                Else
                                    ' Any other range type, such as "Today", is shown as its own
                                    ' text.
                                    dateRangeText = ScheduledReports(reportIndex).DateRangeType
                                End If
                            Else
                                dateRangeText = "Not applicable"
                                dataAvailableSince = "Not applicable"
                            End If

                            If Not IsAdHocExport Then
                                If ScheduledReports(reportIndex).ReportName = "List Item Metadata" Then
                                    isListItemMetadataReport = True
                                End If
                                If ScheduledReports(reportIndex).ReportName = "Effective Permissions of sites" Or ScheduledReports(reportIndex).ReportName = "Effective Permissions of lists" Or ScheduledReports(reportIndex).ReportName = "Effective Permissions of list items" Then
                                    isEffectivePermissionsReport = True
                                End If
                            Else
                                If AdHocReportName = "List Item Metadata" Then
                                    isListItemMetadataReport = True
                                End If
                                If AdHocReportName = "Effective Permissions of sites" Or AdHocReportName = "Effective Permissions of lists" Or AdHocReportName = "Effective Permissions of list items" Then
                                    isEffectivePermissionsReport = True
                                End If
                            End If

                            ' The group fills the "Report Category" title. It is empty for names
                            ' that GetReportGroup does not know.
                            Dim reportGroup As String = ""
                            If Not IsAdHocExport Then
                                reportGroup = GetReportGroup(Settings.ReportName)
                            Else
                                reportGroup = GetReportGroup(AdHocReportName)
                            End If

                            ' Delivery rule, used again for publish and mail: at least one record,
                            ' or zero records with DeliverWhenEmpty exactly "Yes". String.Equals
                            ' is case-sensitive, so "yes" does not count.
                            If recordCount > 0 Or (recordCount = 0 And String.Equals(ScheduledReports(reportIndex).DeliverWhenEmpty, "Yes")) Then
                                Try
                                    Dim exporter As ScheduleExporter = Nothing
                                    Dim exportJob As Object = Nothing
                                    ' The file-name parts come back as one string separated by
                                    ' "@#@". GetReportName reads part 0 as the site name, part 1
                                    ' as the parent site and part 2 as the web application or list
                                    ' name.
                                    Dim reportFileName As String = DataTableOperations.GetReportFileName(reportLevel, ScheduledReports(reportIndex).ReportScope, ScheduledReports(reportIndex).ReportUrl)
                                    ' Building the export name also advances the per-name counters
                                    ' in ReportNameHistory and ReportNameCounts.
                                    exportedFileName = GetReportExportName(reportIndex, reportLevel, reportFileName)
                                    Dim reportTitles As Dictionary(Of String, String) = Nothing
                                    reportTitles = New Dictionary(Of String, String)
                                    reportName = ScheduledReports(reportIndex).ReportName

                                    'Add the specified values to the report title dictionary against the relevant keys
                                    Dim headerParts() As String = Settings.HeaderNameMasks.Split(">"c)
                                    Dim headers As List(Of String)
                                    headers = New List(Of String)
                                    For Each header As String In headerParts
                                        headers.Add(header.Trim())
                                    Next

                                    ' A non-empty template adds the "List Template" token, so that
                                    ' title is included whether or not the mask names it.
                                    If listTemplate <> "" Then
                                        headers.Add("List Template")
                                    End If
                                    If headers.Contains("Report Category: <Report Category") Then
                                        reportTitles.Add("Report Category", reportGroup)
                                    End If
                                    If headers.Contains("Report Name: <Report Name") Then
                                        reportTitles.Add("Report Name", reportName)
                                    End If
                                    If headers.Contains("Scope: <Scope") Then
                                        reportTitles.Add("Scope", ScheduledReports(reportIndex).ReportScope)
                                    End If
                                    If headers.Contains("URL: <URL") Then
                                        reportTitles.Add("URL", reportUrl)
                                    End If
                                    If headers.Contains("List Template") Then
                                        reportTitles.Add("List Template", listTemplate)
                                    End If
                                    If headers.Contains("Criteria: <Criteria") Then
                                        reportTitles.Add("Criteria", reportCriteria)
                                    End If
                                    If headers.Contains("Date range: <Date range") Then
                                        reportTitles.Add("Date range", dateRangeText)
                                    End If
                                    If headers.Contains("Number of records: <Number of records") Then
                                        reportTitles.Add("Number of records", recordCount.ToString())
                                    End If

                                    'Preparing export file path
                                    If Not IsRunNow Then
                                        exportDirPath = Settings.OutputFolder & "\" & TaskName & "\" & RunDateFolderName
                                        If Not Directory.Exists(exportDirPath) Then
                                            Directory.CreateDirectory(exportDirPath)
                                        End If
                                    Else
                                        If Not Directory.Exists(Settings.OutputFolder & "\" & TaskName & "\" & TaskName & RunNowSuffix) Then
                                            Directory.CreateDirectory(Settings.OutputFolder & "\" & TaskName & "\" & TaskName & RunNowSuffix)
                                        End If
                                        exportDirPath = Settings.OutputFolder & "\" & TaskName & "\" & TaskName & RunNowSuffix & "\" & RunDateFolderName
                                        If Not Directory.Exists(exportDirPath) Then
                                            Directory.CreateDirectory(exportDirPath)
                                        End If
                                    End If
                                    ' With no output folder, the folders are prepared under
                                    ' CommonAppDataPath\Export in the run-now layout for both
                                    ' kinds of run, and exportFormat takes the publish format.
                                    ' useDefaultExportFolder is still False here, so the inner
                                    ' block always runs. No file is written in this case, because
                                    ' the exporter below runs only when an output folder is set.
                                    If Settings.OutputFolder = "" Then
                                        If Not useDefaultExportFolder Then
                                            If Not Directory.Exists(Common.CommonAppDataPath) Then
                                                Directory.CreateDirectory(Common.CommonAppDataPath)
                                            End If
                                            If Not Directory.Exists(Common.CommonAppDataPath & "\Export") Then
                                                Directory.CreateDirectory(Common.CommonAppDataPath & "\Export")
                                            End If
                                            If Not Directory.Exists(Common.CommonAppDataPath & "\Export\" & TaskName) Then
                                                Directory.CreateDirectory(Common.CommonAppDataPath & "\Export\" & TaskName)
                                            End If
                                            If Not Directory.Exists(Common.CommonAppDataPath & "\Export\" & TaskName & "\" & TaskName & RunNowSuffix) Then
                                                Directory.CreateDirectory(Common.CommonAppDataPath & "\Export\" & TaskName & "\" & TaskName & RunNowSuffix)
                                            End If
                                            exportDirPath = Common.CommonAppDataPath & "\Export\" & TaskName & "\" & TaskName & RunNowSuffix & "\" & RunDateFolderName
                                            If Not Directory.Exists(exportDirPath) Then
                                                Directory.CreateDirectory(exportDirPath)
                                            End If
                                        End If
                                        exportFormat = GetPublishFormat()
                                    End If

                                    ' The exporter gets the product identity, the target folder,
                                    ' the log file path, the evaluation flag, the file name, a
                                    ' timestamp, the format and the titles. The same exportJob
                                    ' variable then goes to ScheduleReportExportSQL and
                                    ' EndCustomExportprocess.
                                    If Settings.OutputFolder <> "" Then
                                        Try
                                            'Passing the task variables to the export process component
                                            exporter = New ScheduleExporter("Pelvera's SharePoint Farm Reporter", ProductLongName, ProductVersion, exportDirPath, Common.CommonAppDataPath & "\log\sharepointfarmreportererrorlog.txt", IsEvaluationMode, exportedFileName, DateTime.Now.ToString(), exportFormat, exportJob, reportTitles, 10)
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in exporting report:", "ExportReport()" & vbTab & "objReportExporter" & ScheduledReports(reportIndex).ReportName & vbTab & ex.Message)
                                        End Try
                                        Try
                                            ' The exporter receives the export query,
                                            ' Common.AppDatabaseName, the server and the
                                            ' credentials loaded above. Only a failure in this
                                            ' call marks the result False.
                                            exporter.ScheduleReportExportSQL(exportJob, exportQuery, Common.AppDatabaseName, SqlServerName, SqlAuthenticationMode, SqlUserName, SqlPassword, noRecordsMessage)
                                        Catch ex As Exception
                                            result = False
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in exporting report:", "ExportReport()" & vbTab & "objReportExporter.ScheduleReportExportSQL" & ScheduledReports(reportIndex).ReportName & vbTab & ex.Message)
                                        End Try
                                        ' EndCustomExportprocess is called after both a successful
                                        ' and a failed export, so the job is ended either way.
                                        exporter.EndCustomExportprocess(exportJob)

                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Exported Report Name : " & reportName & " , URL : " & ScheduledReports(reportIndex).ReportUrl, "")
                                    End If
                                Catch ex As Exception
                                    result = False
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in exporting report:", "ExportReport()" & ScheduledReports(reportIndex).ReportName & vbTab & ex.Message)
                                End Try
                            Else
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("Schedule", "ExportReport()", "No Records found and the Deliver when No record found option is selected")
                            End If

                            ' After the export, an empty OutputFolder is replaced in the shared
                            ' Settings by CommonAppDataPath\Export, so later reports in the run
                            ' use it. A folder that fails the write probe sets
                            ' useDefaultExportFolder, which the publish step reads.
                            If Settings.OutputFolder = "" Then
                                Settings.OutputFolder = Common.CommonAppDataPath & "\Export"
                            ElseIf Not CanWriteToFolder(Settings.OutputFolder) Then
                                useDefaultExportFolder = True
                            End If

                            If Not Directory.Exists(Settings.OutputFolder) Then
                                Directory.CreateDirectory(Settings.OutputFolder)
                            End If
                            If Not Directory.Exists(Settings.OutputFolder & "\" & TaskName) Then
                                Directory.CreateDirectory(Settings.OutputFolder & "\" & TaskName)
                            End If

                            ' Read again because the no-folder branch above may have replaced the
                            ' format with the publish format.
                            exportFormat = GetExportFormat()

                            ' Publishing needs both a URL and a format. The status label on the
                            ' schedule form is updated directly.
                            If Not (Settings.PublishUrl = "") And Not (Settings.PublishFormat = "") Then
                                AppServices.Forms.ScheduleForm.StatusLabel.Text = " Publishing Data."
                                ' When the configured folder is not writable, the publish files go
                                ' under CommonAppDataPath\Export in the run-now layout instead.
                                If useDefaultExportFolder Then
                                    If Not Directory.Exists(Common.CommonAppDataPath) Then
                                        Directory.CreateDirectory(Common.CommonAppDataPath)
                                    End If
                                    If Not Directory.Exists(Common.CommonAppDataPath & "\Export") Then
                                        Directory.CreateDirectory(Common.CommonAppDataPath & "\Export")
                                    End If
                                    If Not Directory.Exists(Common.CommonAppDataPath & "\Export\" & TaskName) Then
                                        Directory.CreateDirectory(Common.CommonAppDataPath & "\Export\" & TaskName)
                                    End If
                                    If Not Directory.Exists(Common.CommonAppDataPath & "\Export\" & TaskName & "\" & TaskName & RunNowSuffix) Then
                                        Directory.CreateDirectory(Common.CommonAppDataPath & "\Export\" & TaskName & "\" & TaskName & RunNowSuffix)
                                    End If
                                    exportDirPath = Common.CommonAppDataPath & "\Export\" & TaskName & "\" & TaskName & RunNowSuffix & "\" & RunDateFolderName
                                    If Not Directory.Exists(exportDirPath) Then
                                        Directory.CreateDirectory(exportDirPath)
                                    End If
                                End If

                                publishFormat = GetPublishFormat()

                                ' When the formats differ, a second exporter writes the publish
                                ' copy into the same folder under the same file name, but in the
                                ' publish format. When the formats match, the file already
                                ' exported is uploaded as it is. Export failures here are only
                                ' logged and do not change result.
                                If exportFormat <> publishFormat Then
                                    If recordCount > 0 Or (recordCount = 0 And String.Equals(ScheduledReports(reportIndex).DeliverWhenEmpty, "Yes")) Then
                                        Dim publishExporter As ScheduleExporter = Nothing
                                        Dim publishJob As Object = Nothing
                                        Dim publishTitles As Dictionary(Of String, String) = Nothing
                                        publishTitles = New Dictionary(Of String, String)
                                        Try
                                            Dim publishHeaderParts() As String = Settings.HeaderNameMasks.Split(">"c)
                                            Dim publishHeaders As List(Of String)
                                            publishHeaders = New List(Of String)
                                            For Each header As String In publishHeaderParts
                                                publishHeaders.Add(header.Trim())
                                            Next

                                            If listTemplate <> "" Then
                                                publishHeaders.Add("List Template")
                                            End If
                                            If publishHeaders.Contains("Report Category: <Report Category") Then
                                                publishTitles.Add("Report Category", reportGroup)
                                            End If
                                            If publishHeaders.Contains("Report Name: <Report Name") Then
                                                publishTitles.Add("Report Name", reportName)
                                            End If
                                            If publishHeaders.Contains("Scope: <Scope") Then
                                                publishTitles.Add("Scope", ScheduledReports(reportIndex).ReportScope)
                                            End If
                                            If publishHeaders.Contains("URL: <URL") Then
                                                publishTitles.Add("URL", reportUrl)
                                            End If
                                            If publishHeaders.Contains("List Template") Then
                                                publishTitles.Add("List Template", listTemplate)
                                            End If
                                            If publishHeaders.Contains("Criteria: <Criteria") Then
                                                publishTitles.Add("Criteria", reportCriteria)
                                            End If
                                            If publishHeaders.Contains("Date range: <Date range") Then
                                                publishTitles.Add("Date range", dateRangeText)
                                            End If
                                            If publishHeaders.Contains("Number of records: <Number of records") Then
                                                publishTitles.Add("Number of records", recordCount.ToString())
                                            End If

                                            publishExporter = New ScheduleExporter("Pelvera's SharePoint Farm Reporter", ProductLongName, ProductVersion, exportDirPath, Common.CommonAppDataPath & "\log\sharepointfarmreportererrorlog.txt", IsEvaluationMode, exportedFileName, DateTime.Now.ToString(), publishFormat, publishJob, publishTitles, 10)
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in Publish report:", "ExportReport()-objReportExporter" & ScheduledReports(reportIndex).ReportName & vbTab & ex.Message)
                                        End Try
                                        Try
                                            publishExporter.ScheduleReportExportSQL(publishJob, exportQuery, Common.AppDatabaseName, SqlServerName, SqlAuthenticationMode, SqlUserName, SqlPassword, noRecordsMessage)
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in Publish report:", "ExportReport()" & ScheduledReports(reportIndex).ReportName & vbTab & ex.Message)
                                        End Try
                                        If Not publishExporter Is Nothing Then
                                            publishExporter.EndCustomExportprocess(publishJob)
                                        End If
                                    End If
                                End If

                                ' The upload name starts from the export file name and passes
                                ' through CheckOrReplaceSPSpecialCharacters before the path
                                ' folder\name.format is built.
                                publishName = exportedFileName
                                CommonFunctions.CheckOrReplaceSPSpecialCharacters(publishName, True)

                                If recordCount > 0 Or (recordCount = 0 And String.Equals(ScheduledReports(reportIndex).DeliverWhenEmpty, "Yes")) Then
                                    ' PublishReport appends UnableToPublishMessage to the status
                                    ' when the upload fails. Its return value is not used here.
                                    PublishReport(exportDirPath & "\" & publishName & "." & publishFormat, Settings.PublishUrl, publishFormat, Settings.PublishOption, publishName)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Published Report Name : " & publishName & " , URL : " & ScheduledReports(reportIndex).ReportUrl, "")
                                End If

                                ' The publish-format file at the upload path is deleted after the
                                ' upload. Directory.Delete without the recursive flag fails on a
                                ' folder that still holds files, such as the exported file, and
                                ' that failure is ignored.
                                If exportFormat <> publishFormat Then
                                    File.Delete(exportDirPath & "\" & publishName & "." & publishFormat)
                                    Try
                                        Directory.Delete(exportDirPath)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If

                        ' Mail errors are logged here and change neither result nor the status
                        ' text.
                        Try
                            'Sends the email when task configured for "Email the result" feature.
                            If Settings.EmailRecipients <> "" Then
                                If recordCount > 0 Or (recordCount = 0 And String.Equals(ScheduledReports(reportIndex).DeliverWhenEmpty, "Yes")) Then
                                    AppServices.Forms.ScheduleForm.StatusLabel.Text = " E-mailing Data."
                                    Dim criteriaText As String = ""
                                    Dim emailListTemplate As String = ""
                                    Dim emailReportName As String = ""

                                    criteriaText = Trim(ScheduledReports(reportIndex).Criteria)
                                    If reportLevel = "List" And Not ScheduledReports(reportIndex).ListTemplate = "Not Applicable" Then
                                        emailListTemplate = ScheduledReports(reportIndex).ListTemplate
                                    End If

                                    If Not IsAdHocExport Then
                                        emailReportName = ScheduledReports(reportIndex).ReportName
                                    Else
                                        emailReportName = AdHocReportName
                                    End If

                                    ' Same folder fallback as for the export. Folder creation
                                    ' failures are ignored, so the mail step continues.
                                    If Settings.OutputFolder = "" Then
                                        Settings.OutputFolder = Common.CommonAppDataPath & "\Export"
                                    ElseIf Not CanWriteToFolder(Settings.OutputFolder) Then
                                        useDefaultExportFolder = True
                                    End If
                                    Try
                                        If Not Directory.Exists(Settings.OutputFolder) Then
                                            Directory.CreateDirectory(Settings.OutputFolder)
                                        End If
                                        If Not Directory.Exists(Settings.OutputFolder & "\" & TaskName) Then
                                            Directory.CreateDirectory(Settings.OutputFolder & "\" & TaskName)
                                        End If
                                    Catch ex As Exception
                                    End Try

                                    'Preparing the attachment file path
                                    If Not IsRunNow Then
                                        exportDirPath = Settings.OutputFolder & "\" & TaskName & "\" & RunDateFolderName
                                        If Not Directory.Exists(exportDirPath) Then
                                            Directory.CreateDirectory(exportDirPath)
                                        End If
                                    Else
                                        If Not Directory.Exists(Settings.OutputFolder & "\" & TaskName & "\" & TaskName & RunNowSuffix) Then
                                            Directory.CreateDirectory(Settings.OutputFolder & "\" & TaskName & "\" & TaskName & RunNowSuffix)
                                        End If
                                        exportDirPath = Settings.OutputFolder & "\" & TaskName & "\" & TaskName & RunNowSuffix & "\" & RunDateFolderName
                                        If Not Directory.Exists(exportDirPath) Then
                                            Directory.CreateDirectory(exportDirPath)
                                        End If
                                    End If
                                    attachmentFormat = GetAttachmentFormat()
                                    ' GetReportExportName is called again here, which advances the
                                    ' per-name counter a second time. attachmentName is later
                                    ' replaced by the export file name.
                                    Dim emailFileName As String = DataTableOperations.GetReportFileName(reportLevel, ScheduledReports(reportIndex).ReportScope, ScheduledReports(reportIndex).ReportUrl)
                                    Dim attachmentName As String = GetReportExportName(reportIndex, reportLevel, emailFileName)
                                    Dim mailStatus As Common.EmailStatus = Common.EmailStatus.NegativeRetryCount
                                    Dim attachmentReportName As String = ""

                                    attachmentReportName = exportedFileName

                                    ' For List Item Metadata at list level, the report name rather
                                    ' than the file name is passed as the attachment report name.
                                    If reportLevel = "List" Then
                                        If ScheduledReports(reportIndex).ReportName = "List Item Metadata" Then
                                            attachmentReportName = ScheduledReports(reportIndex).ReportName
                                        End If
                                        If AdHocReportName = "List Item Metadata" Then
                                            attachmentReportName = AdHocReportName
                                        End If
                                    End If

                                    Dim emailReportGroup As String = ""
                                    If Not IsAdHocExport Then
                                        emailReportGroup = GetReportGroup(Settings.ReportName)
                                    Else
                                        emailReportGroup = GetReportGroup(AdHocReportName)
                                    End If

                                    attachmentName = exportedFileName
                                    ' The SMTP server and sender come from the server settings; the task holds the
                                    ' recipients, subject and body.
                                    Dim smtpServerName As String = ""
                                    Dim senderAddress As String = ""
                                    Common.GetEmailSettings(smtpServerName, senderAddress)
                                    ' The mailer receives the report description, the export query
                                    ' with the SQL credentials, the attachment format and folder,
                                    ' the zip flag and the mail settings. Not IsLicenseInvalid and
                                    ' EvaluationRecordLimit carry the licence state.
                                    mailStatus = Common.PRSendEmailUsingMailer(True, Path.Combine(ErrorLog.ActiveErrorLogWriter.ErrorLogPath, ErrorLog.ActiveErrorLogWriter.ErrorLogFile), Not IsLicenseInvalid, EvaluationRecordLimit, Environment.MachineName, reportLevel, emailReportGroup, Settings.ReportName, attachmentName, ScheduledReports(reportIndex).ReportScope, reportUrl, criteriaText, emailListTemplate, emailReportName, ScheduledReports(reportIndex).DateRangeDays, ScheduledReports(reportIndex).DateRangeType, ScheduledReports(reportIndex).DateRangeStart, ScheduledReports(reportIndex).DateRangeEnd, smtpServerName, senderAddress, Settings.EmailRecipients, Settings.EmailSubject, Settings.EmailBody, attachmentFormat, exportDirPath, Settings.IsZipNeeded, Settings.HeaderNameMasks, recordCount, exportQuery, SqlAuthenticationMode, Common.AppDatabaseName, SqlServerName, SqlUserName, SqlPassword, noRecordsMessage, attachmentReportName, ScheduledReports(reportIndex).MetadataFormat, ScheduledReports(reportIndex).ViewName, ScheduledReports(reportIndex).Accounts)
                                    ' Only Success is logged. The other statuses have no action,
                                    ' so a failed mail leaves no trace in the status text.
                                    Select Case mailStatus
                                        Case Common.EmailStatus.Success
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("E-mailed Report Name : " & ScheduledReports(reportIndex).ReportName & " , URL : " & ScheduledReports(reportIndex).ReportUrl, "")
                                        Case Common.EmailStatus.MapiFailure
                                        Case Common.EmailStatus.NegativeRetryCount
                                        Case Common.EmailStatus.InvalidFileName
                                        Case Common.EmailStatus.FileNotExists
                                    End Select

                                    'Directory cleanup
                                    Try
                                        If Directory.Exists(exportDirPath) Then
                                            For Each folderPath As String In Directory.GetDirectories(exportDirPath)
                                                Directory.Delete(folderPath, True)
                                            Next
                                        End If
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Schedule", "Export()", "Email folder deletion" & ex.Message)
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ExportReport()", "Unable to Email the Report-" & ex.Message)
                        End Try

                        If Not reportData Is Nothing Then
                            If reportData.Rows.Count = 0 Then
                                If Not (Trim(ScheduledReports(reportIndex).Criteria) = "") And Not (Settings.ExportFormat = "xlsx") Then
                                    If ExportStatusMessage = "" Then
                                        ExportStatusMessage = NoDataAvailableMessage
                                    Else
                                        ExportStatusMessage &= vbCrLf & NoDataAvailableMessage
                                    End If
                                End If
                                ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ExportReport()", "dtable row is 0-." & ExportStatusMessage)
                            Else
                                reportName = ScheduledReports(reportIndex).ReportName
                                If reportName = "Site User Logon" Or reportName = "List Visits" Or reportName = "Page Visits" Or reportName = "Last Deleted Items (Library only)" Then
                                    If MissingDirectories.Count > 0 Then
                                        Dim missingList() As Object = MissingDirectories.ToArray()
                                        For Each directoryName As String In missingList
                                            ExportStatusMessage = directoryName & "," & ExportStatusMessage
                                        Next
                                        ExportStatusMessage = "Following directories not available: " & vbCrLf & ExportStatusMessage
                                    End If

                                    If DeniedDirectories.Count > 0 Then
                                        Dim deniedText As String = ""
                                        Dim deniedList() As Object = DeniedDirectories.ToArray()
                                        For Each directoryName As String In deniedList
                                            deniedText = directoryName & "," & deniedText
                                        Next
                                        ExportStatusMessage = ExportStatusMessage & vbCrLf & "Access denied for following directories: " & vbCrLf & deniedText
                                    End If
                                End If
                            End If
                        ElseIf result Then
                            ' The export ran, so the task runner's export path message is untrue (the
                            ' folder was created above); other messages stay, and an empty status becomes completed below.
                            ExportStatusMessage = Replace(ExportStatusMessage, vbCrLf & vbCrLf & UnableToCreateFileMessage, "")
                        End If

                        ' An export that set no message is recorded as "Completed Successfully."
                        ' when result is True and as "Incomplete." otherwise.
                        If ExportStatusMessage = "" Then
                            ExportStatusMessage = If(result, CompletedSuccessfullyMessage, IncompleteMessage)
                        End If
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ExportReport()", "Unable to retrieve data from database.")
                    End If
                End If
            Else
                ' Reached when isInputValid is False. The status becomes "Incomplete." only when
                ' nothing was set before.
                If ExportStatusMessage = "" Then
                    ExportStatusMessage = IncompleteMessage
                End If
                ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ExportReport()", "Unable to connect the database.")
            End If

            If Not reportData Is Nothing Then
                reportData = Nothing
            End If
            ' For the history entry, exportDirPath becomes the full path of the exported file,
            ' and that file's existence marks an empty or Incomplete status as completed, keeping
            ' any message an earlier step set, such as a publish failure. An empty path
            ' means the export step was never reached, so the configured folder and format are
            ' recorded instead.
            If exportDirPath = "" Then
                exportDirPath = Settings.OutputFolder
                exportFormat = Settings.ExportFormat
            ElseIf exportFormat <> "xlsx" Then
                ' Example: folder D:\Out\Weekly\R1, file name Site-Site Summary and format CSV
                ' give D:\Out\Weekly\R1\Site-Site Summary.CSV. The existence of that file then
                ' decides the status upgrade below.
                exportDirPath = exportDirPath & "\" & exportedFileName & "." & exportFormat
            End If
            ' File.Exists is False for a folder path, so when exportDirPath fell back to the
            ' configured folder the status is not upgraded.
            If File.Exists(exportDirPath) AndAlso (ExportStatusMessage = "" OrElse ExportStatusMessage = IncompleteMessage) Then
                ExportStatusMessage = CompletedSuccessfullyMessage
            End If
            ' An empty publish format, as when the publish step did not run, records the
            ' configured URL and format as given. Otherwise the entry gets <PublishUrl>/<publish
            ' name>.<format>.
            If publishFormat = "" Then
                publishedUrl = Settings.PublishUrl
                publishFormat = Settings.PublishFormat
            Else
                publishedUrl = Trim(Settings.PublishUrl) & "/" & publishName & "." & publishFormat
            End If
            ' Invalid input appends its message and records the configured folder and URL instead
            ' of file paths.
            If Not isInputValid Then
                If ExportStatusMessage = "" Then
                    ExportStatusMessage = InvalidInputMessage
                Else
                    ExportStatusMessage &= vbCrLf & InvalidInputMessage
                End If
                exportDirPath = Settings.OutputFolder
                publishedUrl = Settings.PublishUrl
            End If
            ' A canceled run still produces a history entry, and the cancel message goes after any
            ' other message.
            If isCanceled Then
                If ExportStatusMessage = "" Then
                    ExportStatusMessage = CanceledByUserMessage
                Else
                    ExportStatusMessage &= vbCrLf & CanceledByUserMessage
                End If
            End If
            If ExportStatusMessage <> "" AndAlso ExportStatusMessage.StartsWith(vbCrLf) Then
                ExportStatusMessage = Trim(ExportStatusMessage)
            End If
            ' One history entry per call, built from the task settings, the entry's scope and
            ' range fields, and the final status.
            DumpExportedReportDetails(Settings.ReportName, exportDirPath, exportFormat, Settings.IsDeliverReport, publishedUrl, publishFormat, Settings.PublishOption, ErrorLog.ActiveErrorLogWriter.ErrorLogFile, ScheduledReports(reportIndex).ReportUrl, ScheduledReports(reportIndex).ReportScope, ScheduledReports(reportIndex).Criteria, ScheduledReports(reportIndex).ListTemplate, ScheduledReports(reportIndex).GroupByField, ScheduledReports(reportIndex).DateRangeDays, ScheduledReports(reportIndex).DateRangeType, ScheduledReports(reportIndex).DateRangeStart, ScheduledReports(reportIndex).DateRangeEnd, ExportStatusMessage, Settings.EmailRecipients, Settings.AttachmentFormat)
        Catch ex As Exception
            ' An unexpected error skips the history entry, and result keeps the value it had when
            ' the error occurred.
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ExportReport()", ex.Message & "-" & Settings.ReportName)
        Finally
            ' The connection is closed on every path, including after an exception.
            If Not connection Is Nothing Then
                connection.Close()
                connection = Nothing
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Opens a late-bound ADODB connection through the SQL OLE DB provider and returns True only
    ''' after open succeeds. The connection argument is cleared first. After a failed open it may
    ''' hold an unopened connection object, and the error details are not reported.
    ''' </summary>
    Public Function OpenAdodbConnection(ByRef connection As Object, ByVal databaseName As String) As Boolean
        Dim result As Boolean
        Dim errorNumber As Integer
        Dim errorDescription As String
        Dim serverName As String
        result = False
        connection = Nothing
        Try
            connection = CreateObject("ADODB.Connection")
            serverName = "dbserver.example"
            connection.ConnectionString = "Provider=sqloledb;Data Source=" & serverName & ";Initial Catalog=" & databaseName & ";User ID=reportuser;Password=<password>"
            connection.open()
            result = True
        Catch ex As Exception
            errorNumber = Err.Number
            errorDescription = Err.Description
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reuses the caller's recordset when one is passed and creates one otherwise. The cursor
    ''' location is applied only to a newly created object.
    ''' </summary>
    Public Function OpenRecordset(ByRef connection As Object, ByRef recordset As Object, ByVal sql As String, ByVal cursorLocation As CursorLocationType) As Boolean
        Dim result As Boolean = False
        Try
            If recordset Is Nothing Then
                recordset = CreateObject("ADODB.Recordset")
                recordset.CursorLocation = cursorLocation
            End If
            ' ADO's state value 1 means open. Closing first lets the same recordset be opened
            ' again with new SQL.
            If recordset.state = 1 Then '1 = adStateOpen
                recordset.Close()
            End If

            Err.Clear()
            ' The recordset is opened with a keyset cursor and optimistic locking. Any failure
            ' returns False without a log entry.
            recordset.open(sql, connection, RecordsetCursorType.Keyset, RecordsetLockType.Optimistic)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' itemPaths is a list separated by ";" that names files or folders; paths that are neither are
    ''' skipped. Any existing package at zipFilePath is deleted first, so the result holds only
    ''' these items. System.IO.Packaging writes an OPC package, so the zip also contains the
    ''' package's content-type part.
    ''' </summary>
    Public Function CreateZipPackage(ByVal itemPaths As String, ByVal zipFilePath As String) As Boolean
        Dim separator As Char = ";"c
        Dim itemInfo As FileInfo
        Dim zipPackage As Package
        Dim result As Boolean
        Try
            result = False
            If Not String.IsNullOrEmpty(zipFilePath) Then
                Try
                    If File.Exists(zipFilePath) Then
                        File.Delete(zipFilePath)
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ZipFilesAndFolders()", "File delete-" & ex.Message)
                End Try
            End If
            zipPackage = Package.Open(zipFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)

            ' Folder example: item C:\A\B holding C:\A\B\x.csv and C:\A\B\sub\y.csv gives the
            ' entries x.csv and sub\y.csv, without the folder name. File example: item C:\A\z.csv
            ' gives the entry z.csv, because the base is its parent folder.
            For Each itemPath As String In itemPaths.Split(separator)
                If Directory.Exists(itemPath) Then
                    ZipBasePath = itemPath
                    AddFolderToZip(itemPath, zipPackage)
                ElseIf File.Exists(itemPath) Then
                    itemInfo = New FileInfo(itemPath)
                    ZipBasePath = itemInfo.Directory.FullName
                    AddFolderToZip(itemPath, zipPackage)
                End If
            Next
            ' result is set before Flush and Close, but an exception from either call goes to the
            ' catch and returns False. A null or empty zipFilePath makes Package.Open throw, which
            ' also returns False.
            result = True
            zipPackage.Flush()
            zipPackage.Close()
        Catch ex As Exception
            result = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ZipFilesAndFolders()", ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Walks a folder recursively and adds each file with its path relative to ZipBasePath. Each
    ''' call has its own Try, so an error stops only that folder's remaining work and its parent
    ''' continues. Example: ZipBasePath C:\A\B and file C:\A\B\sub\y.csv give the relative path
    ''' sub\y.csv, because the base length plus one separator character is cut off.
    ''' </summary>
    Private Sub AddFolderToZip(ByVal itemPath As String, ByVal zipPackage As Package)
        Dim relativePath As String = ""
        Try
            If Directory.Exists(itemPath) Then
                If Directory.GetFiles(itemPath).Length > 0 Then
                    For Each filePath As String In Directory.GetFiles(itemPath)
                        'Zipped file path creator
                        relativePath = filePath.Substring(ZipBasePath.Length + 1, filePath.Length - ZipBasePath.Length - 1)
                        AddFileToZip(relativePath, filePath, zipPackage)
                    Next
                End If
                If Directory.GetDirectories(itemPath).Length > 0 Then
                    For Each subFolder As String In Directory.GetDirectories(itemPath)
                        AddFolderToZip(subFolder, zipPackage)
                    Next
                End If
            ElseIf File.Exists(itemPath) Then
                relativePath = itemPath.Substring(ZipBasePath.Length + 1, itemPath.Length - ZipBasePath.Length - 1)
                AddFileToZip(relativePath, itemPath, zipPackage)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "AddFilesAndFolder()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one file as a package part. Spaces in the entry name become underscores, so "Site
    ''' Summary.csv" becomes "Site_Summary.csv". An existing part with the same URI is deleted, so
    ''' re-adding a file replaces it. The file is read whole into memory.
    ''' </summary>
    Private Sub AddFileToZip(ByVal relativePath As String, ByVal filePath As String, ByVal zipPackage As Package)
        Dim contentType As String
        Dim partName As String = ""
        contentType = ""
        Try
            Dim bytes() As Byte
            'Replace the spaces in the file path
            If relativePath.Contains(" ") Then
                partName = relativePath.Replace(" ", "_")
            Else
                partName = relativePath
            End If

            Dim part As PackagePart
            ' PackUriHelper.CreatePartUri turns the relative entry name into a part URI rooted at
            ' the package. That same URI is used both for the existence check and for the new
            ' part.
            Dim partUri As Uri = PackUriHelper.CreatePartUri(New Uri(partName, UriKind.Relative))
            If zipPackage.PartExists(partUri) Then zipPackage.DeletePart(partUri)
            contentType = "application/zip"
            ' The extension is lower-cased and matched exactly. Anything not listed, including
            ' .csv, .xlsx, .htm and .jpg, gets application/octet-stream. The initial
            ' application/zip value is replaced in every case.
            Dim extension As String = Path.GetExtension(filePath).ToLower()
            If extension = ".xml" Then
                contentType = "text/xml"
            ElseIf extension = ".txt" Then
                contentType = "text/plain"
            ElseIf extension = ".rtf" Then
                contentType = "application/rtf"
            ElseIf extension = ".gif" Then
                contentType = "image/gif"
            ElseIf extension = ".jpeg" Then
                contentType = "image/jpeg"
            ElseIf extension = ".tiff" Then
                contentType = "image/tiff"
            ElseIf extension = ".pdf" Then
                contentType = "application/pdf"
            ElseIf extension = ".doc" Then
                contentType = "application/msword"
            ElseIf extension = ".docx" Then
                contentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            ElseIf extension = ".ppt" Then
                contentType = "application/vnd.ms-powerpoint"
            ElseIf extension = ".xls" Then
                contentType = "application/vnd.ms-excel"
            Else
                contentType = "application/octet-stream"
            End If
            ' Parts use normal compression, and the file's bytes are written to the part stream in
            ' one call.
            part = zipPackage.CreatePart(partUri, contentType, CompressionOption.Normal)
            bytes = File.ReadAllBytes(filePath)
            part.GetStream().Write(bytes, 0, bytes.Length)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "AddFileToZip()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the printer name on a new PrintDialog's settings and reads PrinterSettings.IsValid,
    ''' which is True only when the name matches an installed printer. Errors are logged and return
    ''' False.
    ''' </summary>
    Private Function IsAvailablePrinter(ByVal printerName As String) As Boolean
        Dim printerDialog As PrintDialog
        Dim isAvailable As Boolean = False
        printerDialog = New PrintDialog()
        Try
            printerDialog.PrinterSettings.PrinterName = printerName
            isAvailable = printerDialog.PrinterSettings.IsValid
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "IsAvailablePrinter()", ex.Message & "-" & printerName)
        End Try
        Return isAvailable
    End Function

    ''' <summary>
    ''' A blank publish option clears the URL, and a blank export format clears the folder.
    ''' Errors are only logged, so a failed entry is silently missing from ExportedReports.
    ''' </summary>
    Private Sub DumpExportedReportDetails(ByVal reportName As String, ByVal outputFolder As String, ByVal exportFormat As String, ByVal isDeliverReport As String, ByVal publishedUrl As String, ByVal publishFormat As String, ByVal publishOption As String, ByVal errorLogFile As String, ByVal reportUrl As String, ByVal reportScope As String, ByVal criteria As String, ByVal listTemplate As String, ByVal groupByField As String, ByVal dateRangeDays As Integer, ByVal dateRangeType As String, ByVal startDate As Date, ByVal endDate As Date, ByVal statusMessage As String, ByVal recipients As String, ByVal attachmentFormat As String)
        Try
            If Trim(publishOption) = "" Then
                publishedUrl = ""
            End If
            ' The test reads Settings.ExportFormat, not the exportFormat argument, so a blank
            ' configured format clears the folder even when a format was passed.
            If Settings.ExportFormat = "" Then
                outputFolder = ""
            End If

            ExportedReports.Add(New ExportedReportDetail(reportName, reportUrl, reportScope, listTemplate, criteria, groupByField, dateRangeDays, dateRangeType, startDate, endDate, outputFolder, exportFormat, isDeliverReport, publishedUrl, publishFormat, publishOption, errorLogFile, statusMessage, recipients, attachmentFormat))
            ' The schedule form is asked to save the report status after each entry is added.
            AppServices.Forms.ScheduleForm.SaveReportStatus()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "DumpExportedReportDetails()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Getting Export Format from task property
    ''' </summary>
    ''' <returns>Returns Export format Value from task property</returns>
    Private Function GetExportFormat() As String
        Dim formatExtension As String = ""
        ' Only these three display texts map to a format. Anything else, including an empty
        ' setting, gives "". Example: "Microsoft Excel (*.xlsx)" gives "XLSX".
        Select Case Settings.ExportFormat
            Case "CSV (Comma Delimited) (*.csv)"
                formatExtension = "CSV"
            Case "Microsoft Excel (*.xlsx)"
                formatExtension = "XLSX"
            Case "Web Page (*.htm, *.html)"
                formatExtension = "HTML"
        End Select
        Return formatExtension
    End Function

    ''' <summary>
    ''' Getting Publish Format from task property
    ''' </summary>
    ''' <returns>Returns Publish format Value from task property</returns>
    Private Function GetPublishFormat() As String
        Dim formatExtension As String = ""
        ' Same mapping over the publish setting. ExportScheduledReport compares the result with
        ' the export format to decide whether a second export is needed.
        Select Case Settings.PublishFormat
            Case "CSV (Comma Delimited) (*.csv)"
                formatExtension = "CSV"
            Case "Microsoft Excel (*.xlsx)"
                formatExtension = "XLSX"
            Case "Web Page (*.htm, *.html)"
                formatExtension = "HTML"
        End Select
        Return formatExtension
    End Function

    ''' <summary>
    ''' Get Export Attachment Format from the task properties
    ''' </summary>
    ''' <returns>Return Export Attachment Format</returns>
    ''' <remarks>Used for Email the report feature</remarks>
    Private Function GetAttachmentFormat() As String
        Dim formatExtension As String = ""
        ' Same mapping over the attachment setting. An empty result is logged with the report name
        ' and still returned.
        Select Case Settings.AttachmentFormat
            Case "CSV (Comma Delimited) (*.csv)"
                formatExtension = "CSV"
            Case "Microsoft Excel (*.xlsx)"
                formatExtension = "XLSX"
            Case "Web Page (*.htm, *.html)"
                formatExtension = "HTML"
        End Select

        If formatExtension = "" Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetAttachmentFormat()", " Attachment format is empty." & vbTab & Settings.ReportName)
        End If
        Return formatExtension
    End Function

    ''' <summary>
    ''' Frames the SQL condition from the criteria
    ''' </summary>
    ''' <param name="criteria">Criteria lines of the report</param>
    ''' <param name="reportName">Selected report</param>
    ''' <returns>SQL condition formed for the criteria</returns>
    Private Function ProcessCriteriaString(ByVal criteria As String, ByVal reportName As String) As String
        Dim dataType As String = ""
        Dim conditions() As String
        Dim index As Integer
        Dim condition As String = ""
        Dim delimiter As String = ""
        Dim dbFieldName As String = ""
        Dim openingBrackets As String = ""
        Dim operatorText As String = ""
        Dim searchValue As String = ""
        Dim trailingText As String = ""
        Dim tableName As String = ""
        Dim dateCriteria As String = ""
        Dim reportLevel As String
        Dim bracketPos As Integer
        Dim remainder As String
        Try
            ' Criteria lines are separated by vbCrLf and processed in order, each one appending to
            ' condition. A line that GetPartsOfCondition cannot parse is appended unchanged after
            ' a space.
            conditions = Split(criteria, vbCrLf)
            condition = ""
            For index = 0 To UBound(conditions)
                If GetPartsOfCondition(reportName, conditions(index), delimiter, openingBrackets, dbFieldName, operatorText, searchValue, trailingText, dateCriteria) Then
                    'Getting SQL operators correspond to UI operators provided in Report Criterions Dialog
                    Select Case LCase(operatorText)
                        Case "starts with"
                            searchValue = searchValue & "%"
                            operatorText = "Like"
                        Case "does not start with"
                            searchValue = searchValue & "%"
                            operatorText = "Not Like"
                        Case "ends with"
                            searchValue = "%" & searchValue
                            operatorText = "Like"
                        Case "does not end with"
                            searchValue = "%" & searchValue
                            operatorText = "Not Like"
                        Case "contains"
                            operatorText = "Like"
                            searchValue = "%" & searchValue & "%"
                        Case "does not contain"
                            operatorText = "Not Like"
                            searchValue = Replace(Replace(searchValue, "*", "%"), "?", "_")
                            searchValue = "%" & searchValue & "%"
                    End Select
                    ' The level and table are looked up again for every line. Enhanced monthly
                    ' usage reports take field types from CommonFunctions instead of from the
                    ' table.
                    reportLevel = GetReportLevel(reportName)
                    tableName = CStr(DataTableOperations.GetTableName(reportLevel, reportName))
                    If CommonFunctions.IsEnhancedSTSUsageReport(reportName) Then
                        dataType = CommonFunctions.GetDataTypeOfSTSReportField(dbFieldName)
                    Else
                        dataType = DataTableOperations.GetFieldDataType(reportLevel, tableName, dbFieldName, reportName)
                    End If
                    ' A field whose type cannot be found adds nothing, so that line is dropped
                    ' from the condition. A type outside the cases below is dropped too.
                    If Not String.IsNullOrEmpty(dataType) Then
                        Select Case dataType
                            Case "System.String"
                                ' Strings are quoted by StringFormat.Quotes, and any trailing
                                ' text, such as a closing bracket, follows directly.
                                condition = condition & " " & delimiter & " " & openingBrackets & " [" & dbFieldName & "] " & operatorText & Pelvera.Office.Application.Text.StringFormat.Quotes(searchValue) & trailingText
                            Case "System.Int32", "System.Double"
                                ' Numbers are inserted unquoted, so the value must already be
                                ' numeric text.
                                condition = condition & " " & delimiter & " " & openingBrackets & " [" & dbFieldName & "] " & operatorText & " " & searchValue & " " & trailingText
                            Case "System.DateTime"
                                ' Dates are quoted and followed by dateCriteria, which adds the
                                ' upper bound for relative-day lines. "[Created Date] =
                                ' [Yesterday]" becomes roughly "[Created Date] >= '<yesterday
                                ' 00:00:00>' And [Created Date] <= '<yesterday 23:59:59>'".
                                condition = condition & " " & delimiter & " " & openingBrackets & " [" & dbFieldName & "] " & operatorText & " '" & searchValue & "' " & dateCriteria & trailingText
                            Case "System.Object"
                                ' For fields typed as Object, List Visits' Visited Date followed
                                ' by " On" is treated as a date. Everything else is quoted as
                                ' text.
                                bracketPos = InStr(conditions(index), "]")
                                remainder = Mid(conditions(index), bracketPos + 1)
                                If reportName = "List Visits" And dbFieldName = "Visited Date" And remainder.StartsWith(" On") Then
                                    condition = condition & " " & delimiter & " " & openingBrackets & " [" & dbFieldName & "] " & operatorText & " '" & searchValue & "' " & dateCriteria & trailingText
                                Else
                                    condition = condition & " " & delimiter & " " & openingBrackets & " [" & dbFieldName & "] " & operatorText & Pelvera.Office.Application.Text.StringFormat.Quotes(searchValue) & trailingText
                                End If
                        End Select
                    End If
                Else
                    condition = condition & " " & conditions(index)
                End If
            Next
        Catch ex As Exception
            ' Any error discards the whole condition, so callers add no WHERE clause and the
            ' report runs unfiltered.
            condition = ""
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ProcessCriteriaString()- Unable to build the export query.", ex.Message)
        End Try
        ' The final condition is logged on every call.
        ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "ProcessCriteriaString()- export query.", condition)
        Return condition
    End Function

    ''' <summary>
    ''' Get the Field Datatype for the Field name
    ''' </summary>
    ''' <param name="fieldName">The Field name without Brackets</param>
    ''' <returns>The Field DataType</returns>
    ''' <remarks>Used in Report Criteria and Export Criteria processor</remarks>
    Public Function GetFieldDataType(ByVal reportCategory As String, ByVal tableName As String, ByVal fieldName As String) As String
        Dim dataTypes As New Hashtable
        Dim dataType As String = ""
        Try
            ' Each call logs its three inputs.
            ErrorLog.ActiveErrorLogWriter.WriteToLog(reportCategory, tableName, fieldName)

            ' Only these three categories, in either spelling, fill the table. Any other category
            ' leaves the lookups below without their keys; the resulting exception is logged and
            ' "" is returned.
            Select Case reportCategory
                Case "Web Application", "WEBAPPLICATION"
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("reportCategory", reportCategory)
                    dataTypes.Add("Int32", "[Version]|[Port Number]|[Number of Content Databases]|[Number of sub-webs]|[Number of Users]|[Number of Groups]|[Number of Alerts]|[Send Notifications After (in days)]|[Number of Notifications Before Deletion]|[Recycle Bin Retention Period (in days)], [Second Stage Recycle Bin Quota (in percentage)],[Maximum Alerts],[Security Validation Timeout (in mins)],[Log Retention Period (in days)],[Recycle Bin Retention Period (in days)],[Second Stage Recycle Bin Quota (in percentage)],[Current Number of Sites],[Site Level Warning],[Maximum Number of Sites],[Data Source Time-out (in secs)],[Associations],[In Progress]")
                    dataTypes.Add("DateTime", "[Created Date],[Last Item Modified Date],[Last Content Modified Date],[Last Security Modified Date],[Visited Date]")
                    dataTypes.Add("Float", "[Current Storage Used (in MB)],[Storage Warning Level (in MB)],[Maximum Upload Size (in MB)],[Disk Size Required For Backup (in MB)],[Limit Response Size (in KB)],")
                Case "Site", "SITE"
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("reportCategory", reportCategory)
                    dataTypes.Add("Int32", "[Number of sub-webs],[Number of Users],[Number of Groups],[Number of Lists],[Number of Alerts],[Number of Content Types],[Number of Site Columns],[Total Hits],[Last 31 day hits],[Recent Day Hits],[Number of Items]")
                    dataTypes.Add("DateTime", "[Created Date],[Last Item Modified Date],[Recent Day],[Alert Time],[Created On],[Last Modified],[Last Item Deleted Date],[Occurred]")
                    dataTypes.Add("Float", "[Web Size (in MB)],[Size (in KB)],[Page Size (in KB)],[Total Size (in KB)],[Total Size (in MB)]")
                Case "List", "LIST"
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("reportCategory", reportCategory)
                    dataTypes.Add("Int32", "[Number of Folders],[Number of Items],[Number of Users],[Number of Columns],[Major Version Limit],[Major With Minor Version Limit],[Count],[Number of Versions],[Total Hits],[Last 31 day hits],[Last Accessed Date Hits],[Total Visit Count],[Item ID],[Visit Count]")
                    dataTypes.Add("DateTime", "[Created Date],[Last Modified Date],[Last Item Deleted Date],[Modified Date],[Deleted Date],[Checked Out Date],[Occurred],[Started On],[Last Run],[Due Date],[Last Accessed Date]")
                    dataTypes.Add("Float", "[List Size (in MB)],[Size (in MB)],[Latest Version],[Version ID]")
            End Select
            ' The field is wrapped in brackets and searched as a substring of each list, so only
            ' whole names match. "Size (in KB)" becomes "[Size (in KB)]", which is found in the
            ' Site float list, whereas a list holding only "[Page Size (in KB)]" would not match
            ' it. Int32 is checked first, then DateTime, then Float, and no match gives
            ' System.String. Separators between names do not matter.
            fieldName = "[" & fieldName & "]"

            If dataTypes("Int32").ToString().Contains(fieldName) Then
                dataType = "System.Int32"
            ElseIf dataTypes("DateTime").ToString().Contains(fieldName) Then
                dataType = "System.DateTime"
            ElseIf dataTypes("Float").ToString().Contains(fieldName) Then
                dataType = "System.Double"
            Else
                dataType = "System.String"
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetFieldDataType()", ex.Message)
        Finally
            dataTypes = Nothing
        End Try

        Return dataType
    End Function

    ''' <summary>
    ''' Getting Export Query
    ''' </summary>
    ''' <param name="tableName">Current report table name</param>
    ''' <returns>Returns export query</returns>
    Private Function BuildExportQuery(ByVal tableName As String, ByVal reportIndex As Integer, Optional ByRef monthlyHitsQuery As String = "") As String
        Dim criteria As String = ""
        Dim dateRangeDays As Integer
        Dim fieldList As String
        Dim query As String = ""
        dateRangeDays = 0
        Dim columns As String = ""
        fieldList = ""
        Dim fieldNames() As String = Nothing
        Dim groupBy As String
        Dim currentReport As String = ""
        Dim columnIndex As Integer
        Dim rangeEnd As Date
        Dim rangeStart As Date
        Dim firstDayOfWeek As Object
        Try
            ' Scheduled reports take the name and criteria from the entry. Ad hoc reports take the
            ' name from AdHocReportName but still read criteria from the entry at reportIndex.
            If Not IsAdHocExport Then
                currentReport = Trim(ScheduledReports(reportIndex).ReportName)
                criteria = Trim(ScheduledReports(reportIndex).Criteria)
            End If
            ' Scheduled monthly usage reports take their column list from the database table, with
            ' month columns in calendar order. monthlyHitsQuery is passed as that function's
            ' optional tableColumns argument.
            If Not IsAdHocExport AndAlso CommonFunctions.IsEnhancedSTSUsageReport(currentReport) Then
                query = GetSTSReportDataQueryWithMonths(currentReport, monthlyHitsQuery)
                groupBy = ScheduledReports(reportIndex).GroupByField
            Else
                If Not IsAdHocExport Then
                    currentReport = Trim(ScheduledReports(reportIndex).ReportName)
                    criteria = Trim(ScheduledReports(reportIndex).Criteria)
                    ' Field lists are "|"-separated column names. Ad hoc reports other than the
                    ' two metadata reports use the custom field lines, with line breaks turned
                    ' into "|".
                    fieldList = DataTableOperations.GetFields(GetReportLevel(currentReport), currentReport, False, ScheduledReports(reportIndex).ReportUrl, ScheduledReports(reportIndex).ViewName, ScheduledReports(reportIndex).MetadataFormat)
                Else
                    currentReport = Trim(AdHocReportName)
                    criteria = Trim(ScheduledReports(reportIndex).Criteria)
                    If currentReport = "Managed Metadata Collection" Or currentReport = "List Item Metadata" Then
                        fieldList = DataTableOperations.GetFields(GetReportLevel(currentReport), currentReport, False, ScheduledReports(reportIndex).ReportUrl, ScheduledReports(reportIndex).ViewName, ScheduledReports(reportIndex).MetadataFormat)
                    Else
                        fieldList = CustomFieldsText.Replace(vbCrLf, "|")
                    End If
                End If
                groupBy = ScheduledReports(reportIndex).GroupByField

                If fieldList.Length > 0 Then
                    fieldNames = Split(fieldList, "|")
                    For columnIndex = 0 To UBound(fieldNames)
                        ' The group-by column moves to the front: fields A|B|C with GroupByField B
                        ' give "[B],[A],[C]," before the trailing comma is cut.
                        If fieldNames(columnIndex) = groupBy Then
                            columns = "[" & fieldNames(columnIndex) & "]," & columns
                        Else
                            ' For the four log-based visit and deletion reports, the front-end
                            ' server column is dropped from its place and put first below, even
                            ' ahead of the group-by column. These tests read the entry name in ad
                            ' hoc runs too.
                            If (ScheduledReports(reportIndex).ReportName = "Site User Logon" Or ScheduledReports(reportIndex).ReportName = "List Visits" Or ScheduledReports(reportIndex).ReportName = "Page Visits") _
                                Or (ScheduledReports(reportIndex).ReportName = "Last Deleted Items (Library only)") Then
                                'Front End Web Server column is added to the export query separately
                                If fieldNames(columnIndex) <> "Front-end Web Server" Then
                                    columns = columns & "[" & fieldNames(columnIndex) & "],"
                                End If
                            Else
                                columns = columns & "[" & fieldNames(columnIndex) & "],"
                            End If
                        End If
                    Next
                    If ScheduledReports(reportIndex).ReportName = "Site User Logon" Or ScheduledReports(reportIndex).ReportName = "List Visits" Or ScheduledReports(reportIndex).ReportName = "Page Visits" Or ScheduledReports(reportIndex).ReportName = "Last Deleted Items (Library only)" Then
                        columns = "[Front-end Web Server]," & columns
                    End If
                End If

                If columns.EndsWith(",") Then
                    columns = Mid(columns, 1, columns.Length - 1)
                End If

                ' When Common.IISLogBasedUsageReport is set, [Last 31 day hits] is removed from
                ' these four reports. The test reads Common.GReportName, not the entry name.
                If Common.GReportName = "Site Hits Summary" And Common.IISLogBasedUsageReport Then
                    columns = columns.Replace("[Last 31 day hits],", "")
                ElseIf Common.GReportName = "Site Visitors" And Common.IISLogBasedUsageReport Then
                    columns = columns.Replace("[Last 31 day hits],", "")
                ElseIf Common.GReportName = "Page Hits" And Common.IISLogBasedUsageReport Then
                    columns = columns.Replace("[Last 31 day hits],", "")
                ElseIf Common.GReportName = "List Hits" And Common.IISLogBasedUsageReport Then
                    columns = columns.Replace("[Last 31 day hits],", "")
                End If

                ' DISTINCT removes duplicate rows across the selected columns.
                query = "SELECT DISTINCT " & columns & " FROM " & Trim(tableName)
            End If

            ' An empty query, for example after a failed lookup, skips every clause below and is
            ' returned empty.
            If Not String.IsNullOrEmpty(query) Then
                If criteria.Length > 0 Then
                    If Not IsAdHocExport Then
                        criteria = ProcessCriteriaString(criteria, ScheduledReports(reportIndex).ReportName)
                        If CommonFunctions.IsEnhancedSTSUsageReport(ScheduledReports(reportIndex).ReportName) Then
                            ' The replacement turns every "User" in the processed criteria into
                            ' "UserName", including occurrences inside values.
                            If ScheduledReports(reportIndex).ReportName = "Site Visitors - Monthly Usage" AndAlso criteria.Contains("User") Then
                                criteria = criteria.Replace("User", "UserName")
                            End If
                        End If
                    Else
                        criteria = ProcessCriteriaString(criteria, AdHocReportName)
                    End If

                    If criteria.Length > 0 Then
                        ' AND is used when the query text already contains WHERE anywhere,
                        ' ignoring case. Otherwise WHERE starts the clause, giving "... WHERE  (
                        ' condition ) ".
                        query = query & IIf(InStr(UCase(query), "WHERE") > 0, " AND ", " WHERE ") & " ( " & criteria & " ) "
                        ' Monthly usage queries are re-ended so the total row is excluded and the
                        ' ordering stays last: "... ( condition )  and not [Web URL] = 'Total'
                        ' order by [Web URL]". Without criteria the total row stays in.
                        If CommonFunctions.IsEnhancedSTSUsageReport(currentReport) Then
                            query = query.Replace("order by [Web URL]", "")
                            query = query & " and not [Web URL] = 'Total' " & " order by [Web URL]"
                        End If
                    End If
                End If

                'Add date range in 'Checked Out Date' for 'Checked Out Documents (Library only)' report
                If ScheduledReports(reportIndex).ReportName = "Checked Out Documents (Library only)" Then
                    ' Range rules for checked-out documents. Today and Yesterday each cover one
                    ' whole day. This Week runs from the culture's first weekday to now. Last N
                    ' Days starts N days before today's midnight. Custom ends at 23:59:59 of the
                    ' end date. An unknown type leaves both bounds at Date's default value.
                    If ScheduledReports(reportIndex).DateRangeType = "Today" Then
                        rangeStart = DateTime.Now.Date
                        rangeEnd = rangeStart.AddDays(1).AddSeconds(-1)
                    ElseIf ScheduledReports(reportIndex).DateRangeType = "Yesterday" Then
                        rangeStart = DateTime.Now.Date.AddDays(-1)
                        rangeEnd = rangeStart.AddDays(1).AddSeconds(-1)
                    ElseIf ScheduledReports(reportIndex).DateRangeType = "This Week" Then
                        rangeStart = Now.Date
                        firstDayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                        Do While rangeStart.DayOfWeek <> firstDayOfWeek
                            rangeStart = rangeStart.AddDays(-1) ' step back 1
                        Loop
                        rangeEnd = DateTime.Now
                    ElseIf ScheduledReports(reportIndex).DateRangeType = "Last Week" Then
                        rangeStart = Now.Date
                        firstDayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                        Do While rangeStart.DayOfWeek <> firstDayOfWeek
                            rangeStart = rangeStart.AddDays(-1) ' step back 1
                        Loop
                        ' Last Week example, with Sunday as first weekday and today a Wednesday:
                        ' the loop steps back to Sunday, and the start moves seven more days back
                        ' to the previous Sunday at midnight. The end is the following Saturday at
                        ' 23:59:59.
                        rangeStart = rangeStart.AddDays(-7)
                        rangeEnd = rangeStart.AddDays(7)
                        rangeEnd = rangeEnd.AddSeconds(-1)
                    ElseIf ScheduledReports(reportIndex).DateRangeType = "Last N Days" Then
                        rangeStart = DateTime.Now.Date.AddDays(-ScheduledReports(reportIndex).DateRangeDays)
                        rangeEnd = DateTime.Now
                    ElseIf ScheduledReports(reportIndex).DateRangeType = "Custom" Then
                        rangeStart = ScheduledReports(reportIndex).DateRangeStart
                        rangeEnd = ScheduledReports(reportIndex).DateRangeEnd.Date
                        rangeEnd = rangeEnd.AddDays(1).AddSeconds(-1)
                    End If

                    ' The processed criteria decide between AND and WHERE. The "s" format writes
                    ' yyyy-MM-ddTHH:mm:ss, which SQL Server reads the same way in any culture.
                    If criteria.Length > 0 Then
                        query = query & " AND  ([Checked Out Date] >= '" & rangeStart.ToString("s") & "' AND [Checked Out Date] <= '" & rangeEnd.ToString("s") & "')"
                    Else
                        query = query & " where [Checked Out Date] >= '" & rangeStart.ToString("s") & "' AND [Checked Out Date] <= '" & rangeEnd.ToString("s") & "'"
                    End If
                End If

                ' Activity reports keep rows whose first or last activity falls between
                ' Common.ReportStartDate and ReportEndDate. With criteria the pair is bracketed.
                ' Without criteria, SQL evaluates AND before OR, which gives the same two
                ' alternatives.
                If ScheduledReports(reportIndex).ReportName = "List Activity" Or AdHocReportName = "List Activity" Then
                    If criteria.Length > 0 Then
                        query = query & " AND  ([First Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [First Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "' or  [Last Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' and  [Last Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "')"
                    Else
                        query = query & " where [First Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [First Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "' or  [Last Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' and  [Last Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "'"
                    End If
                End If

                If ScheduledReports(reportIndex).ReportName = "Site Activity" Or AdHocReportName = "Site Activity" Then
                    If criteria.Length > 0 Then
                        query = query & " AND  ([First Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [First Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "' or  [Last Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' and  [Last Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "')"
                    Else
                        query = query & " where [First Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' AND [First Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "' or  [Last Activity Date] >= '" & Common.ReportStartDate.ToString("s") & "' and  [Last Activity Date] <= '" & Common.ReportEndDate.ToString("s") & "'"
                    End If
                End If

                ' A group-by field that appears in the column list makes the query group by every
                ' selected column, and this clause is added after all WHERE parts. Monthly usage
                ' queries have no column list here, so they never get a GROUP BY.
                If groupBy.Length > 0 AndAlso InStr(columns, groupBy) > 0 Then
                    If columns <> "" Then
                        groupBy = " GROUP BY " & columns
                    End If
                    query &= groupBy
                End If
            End If
            dateRangeDays = ScheduledReports(reportIndex).DateRangeDays
        Catch ex As Exception
            ' On error the query built so far is returned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "BuildExportQuery()- Unable to build the export query.", ex.Message)
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Getting Export query of STS custom fields
    ''' </summary>
    ''' <param name="tableName">Current STS report Temp table name</param>
    ''' <returns>return export query</returns>
    Private Function GetExportQueryForSTSCustomReportFields(ByVal tableName As String, ByVal reportIndex As Integer, ByRef monthlyHitsQuery As String, Optional ByRef tableColumns As String = "") As String
        ' Ad hoc variant for the monthly usage reports. It returns the SELECT over the chosen
        ' fields. Through monthlyHitsQuery it also passes back an UPDATE that recomputes
        ' [Total Hits] on SiteMonthlyHitsTable as the sum of the chosen month columns.
        ' SiteUsageReports.CommonFunctions2.MonthColumnNames must already be loaded.
        Dim query As String = ""
        Dim criteria As String
        Dim fields() As String
        Dim fieldList As String
        Dim currentReport As String
        Dim selectFields As String
        Dim columnDefinitions As String
        Dim monthColumnDefinitions As String
        Dim totalHitsExpression As String
        Dim fieldIndex As Integer
        Dim fieldName As String
        Dim monthLabel As String
        Dim monthNumber As Integer
        Try
            totalHitsExpression = ""
            selectFields = ""
            currentReport = ""
            criteria = ""
            currentReport = Trim(AdHocReportName)
            criteria = Trim(ScheduledReports(reportIndex).Criteria)
            fieldList = CustomFieldsText.Replace(vbCrLf, "|")

            'STS columns used to create the temp table (SiteMonthlyHitsTable) and to generate records.
            fields = fieldList.Split("|"c)
            columnDefinitions = ""
            monthColumnDefinitions = ""
            For fieldIndex = 0 To fields.Length - 1
                Try
                    fieldName = fields(fieldIndex)
                    ' Fields named Month<N> map to MonthColumnNames(N - 1), so Month3 reads the
                    ' third name. A Month field containing "Current Month" becomes Month1. A field
                    ' whose number does not parse or is out of range throws, is logged, and is
                    ' left out. Month labels go into the select list, the [Total Hits] sum and the
                    ' month definitions. Other fields go into the select list and the plain
                    ' definitions.
                    If fieldName.StartsWith("Month") Then
                        If fieldName.Contains("Current Month") Then
                            fieldName = "Month1"
                        End If
                        monthLabel = ""
                        monthNumber = CInt(fieldName.Substring(5))
                        monthLabel = CStr(SiteUsageReports.CommonFunctions2.MonthColumnNames(monthNumber - 1))

                        'don't get hit records from Jan-2010
                        If monthLabel.Contains("Jan-2010") Then
                            Continue For
                        End If

                        selectFields = selectFields & "[" & monthLabel & "],"
                        totalHitsExpression = totalHitsExpression & "[" & monthLabel & "]+"
                        monthColumnDefinitions = monthColumnDefinitions & "[" & monthLabel & "] nVarchar(250),"
                    Else
                        selectFields = selectFields & "[" & fieldName & "],"
                        columnDefinitions = columnDefinitions & "[" & fieldName & "] nVarchar(250),"
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "BuildExportQuery(), Building STSCustomFields, ", ex.Message)
                End Try
            Next
            ' Plain columns come before month columns, each declared nVarchar(250). The caller in
            ' ExportScheduledReport does not ask for this list.
            tableColumns = columnDefinitions & monthColumnDefinitions
            If tableColumns.EndsWith(",") Then
                tableColumns = tableColumns.Remove(tableColumns.Length - 1)
            End If

            If totalHitsExpression.EndsWith("+") Then
                totalHitsExpression = totalHitsExpression.Remove(totalHitsExpression.Length - 1)
            End If

            ' Example with two month labels L1 and L2: the UPDATE becomes " Update
            ' SiteMonthlyHitsTable Set [Total Hits]= ([L1]+[L2]) ".
            totalHitsExpression = " Update SiteMonthlyHitsTable Set [Total Hits]= (" & totalHitsExpression & ") "

            monthlyHitsQuery = totalHitsExpression

            If selectFields.EndsWith(",") Then
                selectFields = selectFields.Remove(selectFields.Length - 1)
            End If

            ' Unlike BuildExportQuery, this select has no DISTINCT, and its caller does not append
            ' Common.TaskTableName to the table name.
            query = " SELECT " & selectFields & " FROM " & Trim(tableName)

            If criteria.Length > 0 Then
                criteria = ProcessCriteriaString(criteria, AdHocReportName)
                If criteria.Length > 0 Then
                    query = query & IIf(InStr(UCase(query), "WHERE") > 0, " AND ", " WHERE ") & " ( " & criteria & " )"
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetExportQueryForSTSCustomReportFields()- Unable to build the export query.", ex.Message)
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Getting STS Report data query with the month columns in calendar order
    ''' </summary>
    ''' <param name="reportName">Current STS report name</param>
    ''' <returns>return export query</returns>
    Private Function GetSTSReportDataQueryWithMonths(ByVal reportName As String, Optional ByRef tableColumns As String = "") As String
        Dim columnYear As Integer
        Dim query As String = ""
        Dim tableFields As List(Of String)
        Dim columnYears As List(Of Integer)
        Dim monthNames As List(Of String)
        Dim monthColumns As String
        Dim columnQuery As String
        Dim tablePrefix As String
        Dim isNumber As Boolean
        Try
            tablePrefix = String.Empty
            monthNames = New List(Of String)
            monthNames.Add("January ")
            monthNames.Add("February ")
            monthNames.Add("March ")
            monthNames.Add("April ")
            monthNames.Add("May ")
            monthNames.Add("June ")
            monthNames.Add("July ")
            monthNames.Add("August ")
            monthNames.Add("September ")
            monthNames.Add("October ")
            monthNames.Add("November ")
            monthNames.Add("December ")
            ' Only the four monthly usage names set a table prefix. Any other name leaves the
            ' prefix empty, so the lookup uses Common.TaskTableName alone.
            Select Case reportName
                Case "Page Hits - Monthly Usage"
                    tablePrefix = "PageHitsMonthlyUsage"
                Case "Site Hits Summary - Monthly Usage"
                    tablePrefix = "SiteHitsSummaryMonthlyUsage"
                Case "Site Visitors - Monthly Usage"
                    tablePrefix = "SiteVisitorsMonthlyUsage"
                Case "List Hits - Monthly Usage"
                    tablePrefix = "ListHitsMonthlyUsage"
            End Select
            query = " SELECT "
            tableFields = New List(Of String)
            columnYears = New List(Of Integer)

            ' Lists the column names of the prefixed task table from the SQL Server catalog views.
            columnQuery = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
            columnQuery &= "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
            columnQuery &= "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
            columnQuery = columnQuery & "WHERE c.object_id = OBJECT_ID('" & tablePrefix & "" & Common.TaskTableName & "')"

            ' Uses its own connection to Common.AppDatabaseName, which the Using blocks close.
            Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                Using command As SqlCommand = New SqlCommand(columnQuery, connection)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read()
                            ' Total Hits is left out here so it can be appended as the last
                            ' column.
                            If Not reader.GetString(0) = "Total Hits" Then
                                tableFields.Add(reader.GetString(0))
                            End If
                        End While
                    End Using
                End Using
            End Using

            For Each fieldName As String In tableFields
                isNumber = False
                ' The last four characters of each column name are tried as a year, so a column
                ' named "<Month> <year>" contributes that year. Columns whose ending is not a
                ' number add no year.
                Dim yearText As String = fieldName.Remove(0, fieldName.Length - 4)
                isNumber = Short.TryParse(yearText, columnYear)
                If isNumber AndAlso Not columnYears.Contains(columnYear) Then
                    columnYears.Add(columnYear)
                End If
            Next

            monthColumns = String.Empty
            ' Years ascend, and months run January to December within each year. Matched month
            ' columns are removed from tableFields, so the final select lists the other columns
            ' first, then the months in calendar order, then [Total Hits], ordered by [Web URL].
            ' Only names of the form month, one space, year match.
            columnYears.Sort()
            For Each yearValue As Integer In columnYears
                For Each monthName As String In monthNames
                    If tableFields.Contains(monthName & yearValue.ToString()) Then
                        monthColumns = monthColumns & "[" & monthName & yearValue.ToString() & "],"
                        tableFields.Remove(monthName & yearValue.ToString())
                    End If
                Next
            Next

            For Each remainingField As String In tableFields
                query = query & "[" & remainingField & "],"
            Next
            query &= monthColumns

            query = query & " [Total Hits] From " & tablePrefix & "" & Common.TaskTableName & ""
            query &= " order by [Web URL]"
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Schedule", "GetSTSReportDataQueryWithMonths()", ex.Message)
        End Try

        Return query
    End Function

    ''' <summary>
    ''' Parse a condition line into its parts
    ''' </summary>
    ''' <returns>True if the condition is parsed</returns>
    Private Function GetPartsOfCondition(ByVal reportName As String, ByVal condition As String, ByRef delimiter As String, ByRef openingBrackets As String, ByRef dbFieldName As String, ByRef operatorText As String, ByRef searchValue As String, ByRef trailingText As String, ByRef dateCriteria As String) As Boolean
        ' Any runtime error jumps to the handler, which logs and returns False;
        ' ProcessCriteriaString then keeps the raw line. Examples are a line without "]" or
        ' without a closing quote or "#".
        On Error GoTo ErrHand

        Dim firstPos As Integer
        Dim secondPos As Integer = 0
        Dim partsParsed As Integer = 0

        ' Mid from position 5 drops "AND" and the space after it before the rest of the line is
        ' parsed.
        If condition.StartsWith("AND") Then
            delimiter = "AND"
            condition = Mid(condition, 5)
        ElseIf condition.StartsWith("OR") Then
            delimiter = "OR"
            condition = Mid(condition, 5)
        Else
            delimiter = String.Empty
        End If
        partsParsed += 1

        ' A leading "(" opens a group. Every character before the first "[" is kept in
        ' openingBrackets and written back in front of the column, so "((" stays "((".
        If condition.StartsWith("(") Then
            firstPos = InStr(condition, "[")
            openingBrackets = Mid(condition, 1, firstPos - 1)
            condition = Mid(condition, firstPos)
        Else
            openingBrackets = String.Empty
        End If
        partsParsed += 1

        'Processing Field Name
        secondPos = InStr(condition, "]")
        dbFieldName = Mid(condition, 2, secondPos - 2)
        condition = Mid(condition, secondPos + 1)
        partsParsed += 1

        secondPos = 0
        ' The first quote after the field marks the end of the operator text.
        secondPos = InStr(condition, "'")

        'Processing Operator
        Dim dateText As String
        Dim rangeEnd As Date
        Dim rangeStart As Date
        Dim bracketPos As Integer
        Dim firstDayOfWeek As Object
        Dim daysInMonth As Integer
        Dim today As Date
        Dim endOfDay As TimeSpan
        Dim dayEnd As Date

        ' An operator of " =" followed by a bracketed token stands for a relative or literal
        ' day. Every branch gives operator ">=" with the range start in the sortable "s"
        ' format, and dateCriteria adds the "<=" upper bound. The function returns early, so
        ' trailingText is never touched for these lines.
        If condition.StartsWith(" =") Then
            bracketPos = InStr(condition, "[")
            dateText = Mid(condition, bracketPos)
            today = DateTime.Today
            rangeEnd = today.Date
            dateText = dateText.Trim()

            If dateText = "[Today]" Then
                rangeStart = rangeEnd.AddDays(0)
                rangeEnd = DateTime.Now
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            ElseIf dateText = "[Yesterday]" Then
                rangeStart = rangeEnd.AddDays(-1)
                endOfDay = New TimeSpan(23, 59, 59)
                rangeEnd = rangeStart.Add(endOfDay)
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            ElseIf dateText = "[This Week]" Then
                today = Now
                rangeStart = today.Date
                firstDayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                Do While rangeStart.DayOfWeek <> firstDayOfWeek
                    rangeStart = rangeStart.AddDays(-1) ' step back 1
                Loop
                rangeEnd = DateTime.Now
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            ElseIf dateText = "[Last Week]" Then
                today = Now
                rangeStart = today.Date
                firstDayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                Do While rangeStart.DayOfWeek <> firstDayOfWeek
                    rangeStart = rangeStart.AddDays(-1) ' step back 1
                Loop
                rangeStart = rangeStart.AddDays(-7)
                rangeEnd = rangeStart.AddDays(7)
                rangeEnd = rangeEnd.AddSeconds(-1)
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            ElseIf dateText = "[Last 7 days]" Then
                rangeStart = rangeEnd.AddDays(-6)
                rangeEnd = DateTime.Now
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            ElseIf dateText = "[Last 14 days]" Then
                rangeStart = rangeEnd.AddDays(-13)
                rangeEnd = DateTime.Now
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            ElseIf dateText = "[This Month]" Then
                rangeStart = rangeEnd.AddDays(-(rangeEnd.Day - 1))
                rangeEnd = DateTime.Now
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            ElseIf dateText = "[Last 30 days]" Then
                rangeStart = rangeEnd.AddDays(-30)
                rangeEnd = DateTime.Now
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            ElseIf dateText = "[Last Month]" Then
                ' Last Month example: on the 10th, stepping back 10 days reaches the last day of
                ' the previous month. If that month has 28 days, the start is 27 days earlier, on
                ' its first day, and the end becomes that last day at 23:59:59.
                rangeEnd = rangeEnd.AddDays(-rangeEnd.Day)
                daysInMonth = DateTime.DaysInMonth(rangeEnd.Year, rangeEnd.Month)
                rangeStart = rangeEnd.AddDays(-(daysInMonth - 1))
                rangeEnd = rangeEnd.AddDays(1).AddSeconds(-1)
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            Else
                ' Any other bracketed text is parsed with DateTime.Parse in the current culture
                ' and covers that whole day. Unparseable text raises an error, and the line falls
                ' back to raw text.
                dateText = dateText.Replace("[", "")
                dateText = dateText.Replace("]", "")
                today = DateTime.Parse(dateText)
                rangeStart = CDate(today.ToString("s"))
                today = rangeStart.AddDays(1)
                dayEnd = today.AddSeconds(-1)
                rangeEnd = CDate(dayEnd.ToString("s"))
                operatorText = ">="
                searchValue = rangeStart.ToString("s")
            End If
            ' List Visits' Visited Date compares short date strings, which follow the current
            ' culture, instead of using the "s" format.
            If reportName = "List Visits" And dbFieldName = "Visited Date" Then
                searchValue = rangeStart.ToShortDateString()
                dateCriteria = " And [" & dbFieldName & "] <= '" & rangeEnd.ToShortDateString() & "'"
            Else
                dateCriteria = " And [" & dbFieldName & "] <= '" & rangeEnd.ToString("s") & "'"
            End If
            Return True
        End If

        ' Without a quote, a "#" marks a date literal, and the operator ends there.
        If secondPos = 0 Then         ' If secondPos is Zero then look for "#" char, which means search value is datetime
            secondPos = InStr(condition, "#")
        End If
        operatorText = Trim(Mid(condition, 1, secondPos - 1))
        condition = Mid(condition, secondPos + 1)
        partsParsed += 1

        secondPos = 0
        ' The search value ends at the last quote, or at the first "#" when no quote remains.
        secondPos = InStrRev(condition, "'")  'Processing Search Criteria
        If secondPos = 0 Then         ' If secondPos is Zero again then look for "#" char, which means search value is datetime
            secondPos = InStr(condition, "#")
        End If
        ' The value runs up to the last quote, so quotes inside the value survive. Anything
        ' after that quote, such as a closing ")", becomes trailingText.
        searchValue = Mid(condition, 1, secondPos - 1)
        partsParsed += 1
        ' trailingText is only assigned when text follows the closing quote. Otherwise it
        ' keeps whatever value the caller passed in.
        If condition.Length > secondPos Then
            trailingText = Trim(Mid(condition, secondPos + 1))
        End If
        partsParsed += 1

        ' Display texts for special values are replaced by the fixed values the code pairs with
        ' them, so a numeric or date comparison can run. Only these four fields are mapped.
        Select Case dbFieldName
            Case "Last Compilation", "Last Rule Update"
                If searchValue = "Not applicable" Then
                    searchValue = CStr(DateTime.MinValue.AddSeconds(1))
                ElseIf searchValue = "Not compiled" Then
                    searchValue = CStr(DateTime.MinValue)
                End If
            Case "% Space Used in Site Quota"
                If searchValue = "NA" Then ' put unusual value
                    searchValue = CStr(-1)
                End If
            Case "Maximum Alerts"
                If searchValue = "Unlimited" Then
                    searchValue = CStr(2000000001)
                End If
            Case "Security Validation Time-out (mins)"
                If searchValue = "Never expires" Then
                    searchValue = CStr(50001)
                End If
        End Select
        Return True

ErrHand:
        ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetPartsOfCondition()", CStr(Err.Number) & vbTab & Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' Getting the export name of the report
    ''' </summary>
    ''' <returns>Export report name</returns>
    Private Function GetReportExportName(ByVal reportIndex As Integer, ByVal reportLevel As String, ByVal fileNameParts As String) As String
        Dim reportCount As Integer
        Dim index As Integer
        Try
            ' Index 0 always starts a new entry with count 1, even when the name was seen before.
            ' Later indexes increment every entry with this name and keep the last one's count.
            ' Because the name tested is Settings.ReportName, calls at indexes 0, 1 and 2 of one
            ' task give counts 1, 2 and 3.
            If reportIndex = 0 Then
                ReportNameHistory.Add(Settings.ReportName)
                ReportNameCounts.Add(1)
                reportCount = 1
            ElseIf ReportNameHistory.Contains(Settings.ReportName) Then
                For index = 0 To ReportNameHistory.Count - 1
                    If ReportNameHistory(index) = Settings.ReportName Then
                        ReportNameCounts(index) = ReportNameCounts(index) + 1
                        reportCount = ReportNameCounts(index)
                    End If
                Next
            Else
                ReportNameHistory.Add(Settings.ReportName)
                ReportNameCounts.Add(1)
                reportCount = 1
            End If
        Catch ex As Exception
            ' A failure leaves reportCount at 0, and a name is still built.
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetReportExportName()", "Error in report name preparation")
        End Try
        Return GetReportName(reportCount, reportLevel, fileNameParts)
    End Function

    ''' <summary>
    ''' "Single File" gives "&lt;level&gt;-&lt;report name&gt;", such as "Site-Site Summary".
    ''' Otherwise the name is assembled from the space-separated tokens in FileNameMask. Any
    ''' error returns the name built so far, which may be empty.
    ''' </summary>
    Private Function GetReportName(ByVal reportCount As Integer, ByVal reportLevel As String, ByVal fileNameParts As String) As String
        Dim fullReportName As String = ""
        Try
            ' The stamp uses the pattern yyyyMMdd-HHmmss, which gives 15 characters of local date
            ' and time.
            Dim dateAndTimeStamp As String = DateTime.Now.ToString("yyyyMMdd-HHmmss")

            If Settings.FileMode = "Single File" Then
                fullReportName = reportLevel & "-" & Settings.ReportName
            Else
                Dim lastIndex As Integer
                Dim fieldValues(30) As String
                lastIndex = 0

                ' The mask is split on single spaces, and empty pieces from repeated spaces are
                ' skipped. Values are stored by each piece's position in the split array, so 31
                ' positions fit. A non-empty piece beyond that throws, and the catch returns the
                ' still-empty name.
                Dim nameParts() As String = Settings.FileNameMask.Split(" "c)
                Dim compactIndex As Integer = -1
                Dim partIndex As Integer
                Dim valueIndex As Integer
                For partIndex = 0 To nameParts.Length - 1
                    If Not nameParts(partIndex) = "" Then
                        compactIndex = compactIndex + 1
                        nameParts(compactIndex) = nameParts(partIndex)
                        lastIndex = partIndex

                        ' Text that is not one of these tokens gives no value, so literal words in
                        ' the mask do not reach the name. A fileNameParts string with fewer than
                        ' three parts throws on the parts it lacks.
                        Select Case nameParts(partIndex)
                            Case "<ReportName>"
                                fieldValues(partIndex) = Settings.ReportName
                            Case "<WebApplicationName>"
                                Dim valueParts() As String = fileNameParts.Split(New String() {"@#@"}, StringSplitOptions.None)
                                If valueParts(2) = "NoWebApplicationName" Then
                                    fieldValues(partIndex) = ""
                                Else
                                    fieldValues(partIndex) = valueParts(2)
                                End If
                            Case "<SiteName>"
                                Dim valueParts() As String = fileNameParts.Split(New String() {"@#@"}, StringSplitOptions.None)
                                fieldValues(partIndex) = valueParts(0)
                            Case "<ListName>"
                                Dim valueParts() As String = fileNameParts.Split(New String() {"@#@"}, StringSplitOptions.None)
                                If valueParts(2) = "NoListName" Then
                                    fieldValues(partIndex) = ""
                                Else
                                    fieldValues(partIndex) = valueParts(2)
                                End If
                            Case "<ParentSiteName>"
                                Dim valueParts() As String = fileNameParts.Split(New String() {"@#@"}, StringSplitOptions.None)
                                If valueParts(1) = "NoParentSite" Then
                                    fieldValues(partIndex) = ""
                                Else
                                    fieldValues(partIndex) = valueParts(1)
                                End If
                            Case "<DateandTimeStamp>"
                                fieldValues(partIndex) = dateAndTimeStamp
                        End Select
                    End If
                Next

                ' Values are joined with one space after each non-empty value except the last,
                ' then trimmed. Example: mask "<SiteName> <ParentSiteName> <ListName>" with parts
                ' "Intranet@#@NoParentSite@#@NoListName" gives "Intranet ", and after Trim,
                ' "Intranet".
                For valueIndex = 0 To lastIndex
                    If valueIndex = lastIndex Or fieldValues(valueIndex) = "" Then
                        fullReportName = fullReportName & fieldValues(valueIndex)
                    Else
                        fullReportName = fullReportName & fieldValues(valueIndex) & " "
                    End If
                Next
                fullReportName = Trim(fullReportName)

                ' An all-empty result falls back to the report name.
                If fullReportName = "" Then
                    fullReportName = Settings.ReportName
                End If
            End If
            ' Both naming modes pass through the file-system character check before the name is
            ' returned.
            CommonFunctions.CheckOrReplaceFSSpecialCharacters(fullReportName, True)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetReportName()", "Error in report name preparation")
        End Try

        Return fullReportName
    End Function

    ''' <summary>
    ''' Uploads only when a URL is given. A failed upload appends UnableToPublishMessage to
    ''' ExportStatusMessage, so the outcome reaches the history entry through the status text.
    ''' </summary>
    Public Function PublishReport(ByVal exportedFilePath As String, ByVal publishUrl As String, ByVal publishFormat As String, ByVal publishOption As String, ByVal publishFileName As String) As Boolean
        Dim result As Boolean
        If publishUrl.Length > 0 Then
            Dim isUploaded As Boolean = DataTableOperations.UploadFiletoLibrary(exportedFilePath, publishUrl, publishFormat, publishOption, publishFileName)
            If Not isUploaded Then
                If ExportStatusMessage = "" Then
                    ExportStatusMessage = UnableToPublishMessage
                Else
                    ExportStatusMessage = ExportStatusMessage & vbCrLf & UnableToPublishMessage
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Get the account under which the scheduled task runs
    ''' </summary>
    Private Sub GetTaskUserContext(ByVal scheduleTitle As String)
        ' With Resume Next, every failing statement is skipped. The Err checks after object
        ' creation, job lookup and the account read decide what is logged.
        On Error Resume Next
        Dim accountName As String
        Dim scheduledJob As Object = Nothing
        Dim schedule As Object = Nothing
        Dim scheduler As Object = Nothing
        Err.Clear()

        scheduler = CreateObject("PELMEDORScheduleMgr.JobScheduler")
        scheduler.ScheduleHandle = "PELMEDORScheduleMgrLIB_1286"
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetTaskUserContext() - object creation for scheduler component", Err.Description)
        Else
            Err.Clear()
            ' Looks up the job by the schedule title and reads its first schedule. A missing
            ' schedule is logged and leaves TaskAccountName unchanged.
            scheduledJob = scheduler.Job(scheduleTitle)
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetTaskUserContext()", Err.Description)
            Else
                schedule = scheduledJob.Schedule(1)
                If Not schedule Is Nothing Then
                    Err.Clear()
                    ' A failed account read is logged. TaskAccountName is still assigned from
                    ' accountName, which then holds Nothing.
                    accountName = scheduledJob.account
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetTaskUserContext()", Err.Description & " - Unable to get the account information for the task '" & TaskName & "'. ")
                    End If
                    TaskAccountName = accountName
                    Err.Clear()
                    If Not schedule Is Nothing Then schedule = Nothing
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "GetTaskUserContext()", "Unable to retrieve the schedule data")
                End If
            End If
        End If

        If Not scheduledJob Is Nothing Then
            scheduledJob = Nothing
        End If

        If Not scheduler Is Nothing Then
            scheduler = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Return Report level based on the selected report
    ''' </summary>
    ''' <param name="reportName">Report name</param>
    ''' <returns>Report level description</returns>
    Public Function GetReportLevel(ByVal reportName As String) As String
        Dim result As String = ""
        ' Names match exactly and case-sensitively. A name in none of the lists returns "", which
        ' ExportScheduledReport treats as nothing to export. Some names appear twice in the Site
        ' list, and Select Case uses the first match.
        Select Case reportName
            Case "Content Databases", "Data Retrieval Settings", "Page Visits", "Self Service Site Management", "Site Collection Administrators",
                 "Site Collection Features", "Site Collection Quotas and Locks", "Site Collection Summary", "Site Collection Workflow Templates", "Web Application E-Mail Settings",
                 "Web Application Features", "Web Application General Settings", "Web Application Summary", "Web Application Use Confirmation and Deletion",
                 "Web Part Pages Security", "Web Application User Permissions", "Blocked File Types", "Resource Throttling Settings", "SharePoint Designer Settings - Web Application Level",
                 "SharePoint Designer Settings - Site Collection Level", "Alternate Access Mappings", "Authentication Providers", "Alternate Access Mappings - External Resource",
                 "Farm Features", "Sandboxed Solutions", "Managed Metadata Collection", "Managed Paths"
                result = "Web Application"
            Case "Content Alerts", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Page Visits", "List Templates", "Site Templates",
                 "Page Hits", "Site Columns", "Recycle Bin Summary", "Site Content Types", "Site Features", "Site Hits Summary", "Site Group Settings", "Site Permission Levels",
                 "Site Summary", "Site Settings", "Site Security", "Site Visitors", "Site Permissions", "Web Parts", "Web Pages", "Web Parts Utilization",
                 "Site User Logon", "Regional Settings", "Site Workflows", "Invited Users - Feature Status", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage",
                 "Site Hits Summary - Monthly Usage", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes", "Audit Log Trimming", "Site Activity",
                 "Site Usage Summary", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Inheritance Changed",
                 "Audit Permission Level Added", "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage",
                 "Site Hits Summary - Monthly Usage", "Effective Permissions of sites", "Site Collection Inventory", "Site Inventory"
                result = "Site"
            Case "Last Deleted Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Copied Items", "Audit Renamed Items", "Audit Deleted Items", "Audit Restored Items",
                 "Audit Profile Changed", "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Checked Out Documents (Library only)", "File Types",
                 "Last Modified Items", "List Folders Security", "List General Settings", "List Columns", "List Hits", "List Visits", "List Item Summary", "List Item Security",
                 "List Views", "List Permissions", "List Summary", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress",
                 "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "Newly Added Items", "Added Items",
                 "Modified Items", "Deleted Items", "Version History", "List Activity",
                 "List Item Metadata", "Audit Item Actions", "Audit Custom Events", "List Hits - Monthly Usage", "Effective Permissions of lists", "Effective Permissions of list items",
                 "List Inventory", "List Item Inventory"
                result = "List"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Return Report group based on the selected report
    ''' </summary>
    ''' <param name="reportName">Report name</param>
    ''' <returns>Report group description</returns>
    Public Function GetReportGroup(ByVal reportName As String) As String
        Dim result As String = ""
        ' An empty name, or any name outside the lists, gives "". The group fills the "Report
        ' Category" title and is passed to the mailer.
        If Not reportName = "" Then
            Select Case reportName
                Case "Site Collection Workflow Templates", "Web Application General Settings", "Web Application E-Mail Settings", "Data Retrieval Settings", "Alternate Access Mappings",
                     "Alternate Access Mappings - External Resource", "Site Settings", "Site Workflows", "Site Content Types", "Site Columns", "List Templates", "Site Templates", "Web Parts",
                     "List General Settings", "Managed Paths"
                    Return "Configuration Reports"

                Case "Site Collection Administrators", "Authentication Providers", "Site Permission Levels", "Site Permissions", "Site Group Settings", "Site Security", "List Permissions",
                     "List Folders Security", "List Item Security", "Effective Permissions of sites", "Effective Permissions of lists", "Effective Permissions of list items"
                    Return "Security Reports"

                Case "Audit Item Actions", "Web Part Pages Security", "Newly Added Items", "Last Deleted Items", "Last Modified Items", "Checked Out Documents (Library only)", "Web Application User Permissions",
                     "Web Application Features", "Site Collection Features", "Farm Features", "Sandboxed Solutions", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists",
                     "Audit Search", "Audit Group Member Changes", "Audit Permission Changes", "Audit Permission Level Changes", "Site Features", "Audit Visited Items", "Audit Copied Items", "Audit Renamed Items",
                     "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Restored Items", "Audit Profile Changed", "Audit Settings Changes", "Audit Custom Events", "Audit Log Trimming",
                     "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted",
                     "Audit Permission Level Modified", "Audit Permissions Changed"
                    Return "Audit and Compliance Reports"

                Case "Web Application Summary", "Content Alerts", "Page Visits", "Site Collection Summary", "Content Databases", "Site Summary", "Page Hits", "Site Visitors", "Site Activity",
                     "Site Usage Summary", "Site Hits Summary", "Web Pages", "Web Parts Utilization", "Recycle Bin Summary", "Invited Users - Feature Status", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage",
                     "Site Hits Summary - Monthly Usage", "List Summary", "List Columns", "List Views", "File Types", "List Workflow Settings", "List Workflow Status",
                     "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed",
                     "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "List Hits", "List Visits", "List Item Summary", "Version History",
                     "List Activity", "List Hits - Monthly Usage", "Managed Metadata Collection", "List Item Metadata"
                    Return "Usage Reports"

                Case "Self Service Site Management", "Site Collection Quotas and Locks", "Blocked File Types", "Web Application Use Confirmation and Deletion", "Resource Throttling Settings", "SharePoint Designer Settings - Web Application Level", "SharePoint Designer Settings - Site Collection Level",
                     "Regional Settings"
                    Return "Policy Reports"

                Case "Site Collection Inventory", "Site Inventory", "List Inventory", "List Item Inventory"
                    Return "Inventory Reports"

                Case Else
                    Return result
            End Select
        End If
        Return result
    End Function

    ''' <summary>
    ''' Check the Specified Publish location is a valid SharePoint Library URL or not.
    ''' </summary>
    ''' <param name="publishUrl">Publish library URL</param>
    ''' <returns>True is Valid SharePoint Library; False is not Valid SharePoint Library</returns>
    ''' <remarks>SharePoint library URL should start with "http://" or "https://"</remarks>
    Public Function IsValidLibraryToPublish(ByVal publishUrl As String) As Object
        Dim result As Boolean = True
        Try
            If Trim(publishUrl) = "" Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "IsValidLibraryToPublish()", "Publish path should not be empty.")
                Return False
            End If
            If Not LCase(Trim(publishUrl)).StartsWith("http://") And Not LCase(Trim(publishUrl)).StartsWith("https://") Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "IsValidLibraryToPublish()", "Invalid URI. The format of the URL could not be determined.")
                Return False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "IsValidLibraryToPublish()", ex.Message)
            Return False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Will check whether the given directory has write access or not.
    ''' </summary>
    ''' <param name="directoryPath">Schedule export folder path</param>
    ''' <returns>True - Have Write access; False - no Write access</returns>
    Public Function CanWriteToFolder(ByVal directoryPath As String) As Boolean
        Dim writer As StreamWriter = Nothing
        Dim isWritable As Boolean = False
        Try
            ' A missing folder returns False without a log entry. The probe creates or overwrites
            ' TestFile.txt in the folder and deletes it after a successful open. The delete sits
            ' outside the Try, so a failure there reaches the caller.
            If Directory.Exists(directoryPath) Then
                writer = New StreamWriter(directoryPath & "\TestFile.txt")
                isWritable = True
            End If
        Catch ex As Exception
            isWritable = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(TaskScheduleName, "VerifyWritePermissionOnFolder()", "Access to the '" & directoryPath & "' is denied-" & ex.Message)
        Finally
            If Not writer Is Nothing Then
                writer.Flush()
                writer.Close()
                writer = Nothing
            End If
        End Try
        If isWritable Then  'Cleanup code
            File.Delete(directoryPath & "\TestFile.txt")
        End If
        Return isWritable
    End Function

    ''' <summary>
    ''' Reads the command line parameters and set the task variables appropriately.
    ''' </summary>
    Private Function ParseCommandLineOptions() As Boolean
        CurrentUserAccount = Environment.UserDomainName & "\" & Environment.UserName
        CommandLinePassword = String.Empty
        Dim isTaskNameFound As Boolean = False
        ' GetCommandLineArgs includes the program path, so lengths 2 to 5 mean one to four real
        ' arguments. Any other count is an argument error.
        If Environment.GetCommandLineArgs().Length = 2 Or Environment.GetCommandLineArgs().Length = 3 Or Environment.GetCommandLineArgs().Length = 4 Or Environment.GetCommandLineArgs().Length = 5 Then
            Dim isAppName As Boolean = True
            For Each argument As String In Environment.GetCommandLineArgs()
                argument = argument.Trim()
                If isAppName Then   ' This is to ignore the application name being passed as the first command line argument.
                    isAppName = False
                Else
                    If argument.StartsWith("/u:", True, CultureInfo.InvariantCulture) Then
                        CurrentUserAccount = IIf(argument.Length > 3, argument.Trim().Substring(3), "")
                        If CurrentUserAccount.IndexOf("\") = -1 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "ParseCommandLineOptions", "Invalid Domain User Name [usage: <domain\username>]", argument)
                        Else
                            HasUserOption = True
                        End If
                    ElseIf argument.StartsWith("/p:", True, CultureInfo.InvariantCulture) Then
                        CommandLinePassword = IIf(argument.Length > 3, argument.Trim().Substring(3), "")
                    ElseIf String.Compare(argument, "/noprompt", True, CultureInfo.InvariantCulture) = 0 Then
                        IsPromptEnabled = False
                    ElseIf Not isTaskNameFound AndAlso Not argument.StartsWith("/", True, CultureInfo.InvariantCulture) Then
                        TaskNameArgument = argument
                        isTaskNameFound = True
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "ParseCommandLineOptions", "Invalid parameter value given", argument)
                    End If
                End If
            Next

            ' The result is True only when a non-empty task name was found.
            If isTaskNameFound AndAlso TaskNameArgument <> String.Empty Then
                Return True
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "ParseCommandLineOptions", "Task name is not given, Argument Error")
            Return False
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "ParseCommandLineOptions", "Argument Error.")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the tail of a condition that starts at the closing "]" of a field, so the caller
    ''' supplies "[" and the field name. Single quotes are doubled: ("Starts With", "it's") gives "]
    ''' LIKE 'it''s%'". Type names are matched case-sensitively. "Contains" is matched anywhere in
    ''' the type text, and an unknown type gives "".
    ''' </summary>
    Public Function BuildLikeCondition(ByVal conditionType As String, ByVal value As String) As String
        Dim fieldCondition As String = ""
        Dim escapedValue As String = Replace(value, "'", "''")

        If conditionType.Contains("Contains") Then
            fieldCondition = "] LIKE '%" & escapedValue & "%'"
        ElseIf conditionType = "Starts With" Then
            fieldCondition = "] LIKE '" & escapedValue & "%'"
        ElseIf conditionType = "Ends With" Then
            fieldCondition = "] LIKE '%" & escapedValue & "'"
        ElseIf conditionType = "Does Not Start With" Then
            fieldCondition = "] NOT LIKE '" & escapedValue & "%'"
        ElseIf conditionType = "Does Not End With" Then
            fieldCondition = "] NOT LIKE '%" & escapedValue & "'"
        ElseIf conditionType = "Does Not Contain" Then
            fieldCondition = "] NOT LIKE '%" & escapedValue & "%'"
        ElseIf conditionType = "Is Null" Or conditionType = "Is Not Null" Then
            fieldCondition = "] " & conditionType
        End If
        Return fieldCondition
    End Function

#End Region

#Region "Structure Variable"

    ''' <summary>
    ''' One report of a task. DeliverWhenEmpty is compared with "Yes", DateRangeDays is the count
    ''' for day, week and month ranges, and Criteria holds vbCrLf-separated condition lines.
    ''' ReportStatus is not set by the constructor.
    ''' </summary>
    Public Structure ScheduledReportInfo
        Public ReportName As String
        Public ReportUrl As String
        Public ReportScope As String
        Public ReportStatus As String
        Public DeliverWhenEmpty As String
        Public ViewName As String
        Public MetadataFormat As String
        Public ListTemplate As String
        Public Criteria As String
        Public GroupByField As String
        Public DateRangeDays As Integer
        Public DateRangeType As String
        Public DateRangeStart As Date
        Public DateRangeEnd As Date
        Public Accounts As String

        Public Sub New(ByVal reportName As String, ByVal reportUrl As String, ByVal reportScope As String, ByVal listTemplate As String, ByVal criteria As String, ByVal groupByField As String, ByVal deliverWhenEmpty As String, ByVal dateRangeDays As Integer, ByVal viewName As String, ByVal metadataFormat As String, ByVal accounts As String, ByVal dateRangeType As String, ByVal dateRangeStart As Date, ByVal dateRangeEnd As Date)
            Me.ReportName = reportName
            Me.ReportUrl = reportUrl
            Me.ReportScope = reportScope
            Me.ListTemplate = listTemplate
            Me.Criteria = criteria
            Me.GroupByField = groupByField
            Me.DeliverWhenEmpty = deliverWhenEmpty
            Me.DateRangeDays = dateRangeDays
            Me.DateRangeType = dateRangeType
            Me.DateRangeStart = dateRangeStart
            Me.DateRangeEnd = dateRangeEnd
            Me.Accounts = accounts
            Me.ViewName = viewName
            Me.MetadataFormat = metadataFormat
        End Sub
    End Structure

    ''' <summary>
    ''' Task-wide options. The format fields hold display texts such as "Microsoft Excel (*.xlsx)"
    ''' that the Get...Format functions map. File naming follows FileMode "Single File" or,
    ''' otherwise, a FileNameMask of space-separated tokens. HeaderNameMasks lists the titles
    ''' separated by "&gt;".
    ''' </summary>
    Public Structure ExportSettings
        Public ReportName As String
        Public ReportSubtitle As String
        Public OutputFolder As String
        Public ExportFormat As String
        Public PublishUrl As String
        Public PublishFormat As String
        Public PublishOption As String
        Public FileMode As String
        Public IsDeliverReport As String
        Public FileNameMask As String
        Public HeaderNameMasks As String
        Public EmailSubject As String
        Public EmailBody As String
        Public EmailRecipients As String
        Public EmailCc As String
        Public EmailReplyTo As String
        Public EmailBcc As String
        Public AttachmentFormat As String
        Public IsZipNeeded As Boolean

        Public Sub New(ByVal reportName As String, ByVal reportSubtitle As String, ByVal outputFolder As String, ByVal exportFormat As String, ByVal isDeliverReport As String, ByVal publishUrl As String, ByVal publishFormat As String, ByVal publishOption As String, ByVal fileMode As String, ByVal fileNameMask As String, ByVal headerNameMasks As String, ByVal emailSubject As String, ByVal emailBody As String, ByVal emailRecipients As String, ByVal emailCc As String, ByVal emailReplyTo As String, ByVal emailBcc As String, ByVal attachmentFormat As String, ByVal isZipNeeded As Boolean)
            Me.ReportName = reportName
            Me.ReportSubtitle = reportSubtitle
            Me.OutputFolder = outputFolder
            Me.ExportFormat = exportFormat
            Me.PublishUrl = publishUrl
            Me.PublishFormat = publishFormat
            Me.PublishOption = publishOption
            Me.FileMode = fileMode
            Me.FileNameMask = fileNameMask
            Me.HeaderNameMasks = headerNameMasks
            Me.IsDeliverReport = isDeliverReport
            Me.EmailSubject = emailSubject
            Me.EmailBody = emailBody
            Me.EmailRecipients = emailRecipients
            Me.EmailCc = emailCc
            Me.EmailBcc = emailBcc
            Me.AttachmentFormat = attachmentFormat
            Me.IsZipNeeded = isZipNeeded
        End Sub
    End Structure

    ''' <summary>
    ''' One history row per export, built by DumpExportedReportDetails. ExportedPath holds the file
    ''' path, or the configured folder when no file path was built.
    ''' </summary>
    Public Structure ExportedReportDetail
        Public ReportName As String
        Public ReportUrl As String
        Public ReportScope As String
        Public ListTemplate As String
        Public Criteria As String
        Public GroupByField As String
        Public DateRangeDays As Integer
        Public DateRangeType As String
        Public StartDate As DateTime
        Public EndDate As DateTime
        Public ExportedPath As String
        Public ExportedFormat As String
        Public PublishedPath As String
        Public IsDeliverReport As String
        Public PublishedFormat As String
        Public PublishedOption As String
        Public LogFilePath As String
        Public StatusMessage As String
        Public EmailRecipients As String
        Public AttachmentFormat As String

        Public Sub New(ByVal reportName As String, ByVal reportUrl As String, ByVal reportScope As String, ByVal listTemplate As String, ByVal criteria As String, ByVal groupByField As String, ByVal dateRangeDays As Integer, ByVal dateRangeType As String, ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal exportedPath As String, ByVal exportedFormat As String, ByVal isDeliverReport As String, ByVal publishedPath As String, ByVal publishedFormat As String, ByVal publishedOption As String, ByVal logFilePath As String, ByVal statusMessage As String, ByVal emailRecipients As String, ByVal attachmentFormat As String)
            Me.ReportName = reportName
            Me.ReportUrl = reportUrl
            Me.ReportScope = reportScope
            Me.ListTemplate = listTemplate
            Me.Criteria = criteria
            Me.GroupByField = groupByField
            Me.DateRangeDays = dateRangeDays
            Me.DateRangeType = dateRangeType
            Me.StartDate = startDate
            Me.EndDate = endDate
            Me.ExportedPath = exportedPath
            Me.ExportedFormat = exportedFormat
            Me.PublishedPath = publishedPath
            Me.PublishedFormat = publishedFormat
            Me.PublishedOption = publishedOption
            Me.LogFilePath = logFilePath
            Me.StatusMessage = statusMessage
            Me.IsDeliverReport = isDeliverReport
            Me.EmailRecipients = emailRecipients
            Me.AttachmentFormat = attachmentFormat
        End Sub
    End Structure

    ''' <summary>
    ''' These values mirror ADO's numeric constants for lock types, cursor types and cursor
    ''' locations, so they can be passed straight to late-bound ADODB objects, as OpenRecordset
    ''' does.
    ''' </summary>
    Public Enum RecordsetLockType As Integer
        [ReadOnly] = 1
        Pessimistic = 2
        Optimistic = 3
        BatchOptimistic = 4
    End Enum

    Public Enum RecordsetCursorType As Integer
        ForwardOnly = 0
        Keyset = 1
        Dynamic = 2
        [Static] = 3
    End Enum

    Public Enum ToggleState As Integer
        Off = 0
        [On] = 1
    End Enum

    Public Enum CursorLocationType As Integer
        UseServer = 2
        UseClient = 3
    End Enum

#End Region

End Module
