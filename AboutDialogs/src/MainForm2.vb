' Serves as the MDI main window of the reporting application. At startup it checks
' ServerSettings.xml and the application database, then opens the Quick Reports wizard. A chosen
' report gets its working tables created and is shown in a web application, site or list report
' form held in one of three fields, which the toolbar and menu handlers then act on. The current
' report moves between handlers through shared values such as Common.GReportName and
' GridDisplayFunctions2._currentQuery. _prevReport and _createdWORTableName record which tables to
' drop when the report changes or the window closes, and startup and shutdown work run inside
' _processStatusUpdater's ProcessStart handler, chosen by the name passed to StartProcess.
#Region " Namespaces "

Imports System.Data.SqlClient
Imports System.IO
Imports AppMessages
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Imports Pelvera.ReportServices

#End Region

Partial Public Class MainForm2

#Region "Variables"

    ''' <summary>
    ''' Web Application report form created with the main form
    ''' </summary>
    Private _defaultWebAppForm As New WebApplicationReportForm

    ''' <summary>
    ''' Form object of Web Application report
    ''' </summary>
    Private _webAppForm As New WebApplicationReportForm

    ''' <summary>
    ''' Form object of Site report
    ''' </summary>
    ''' <remarks></remarks>
    Private _siteForm As New SiteReportForm

    ''' <summary>
    ''' Form object of list
    ''' </summary>
    ''' <remarks></remarks>
    Private _listForm As New ListReportForm

    ''' <summary>
    ''' Filter applied through the Quick Filter dialog
    ''' </summary>
    Public CurrentFilter As String

    ''' <summary>
    ''' Number of records of the current report
    ''' </summary>
    Private _recordCount As Integer

    ''' <summary>
    ''' Indicates whether the database files are truncated when the application closes
    ''' </summary>
    Private _autoTruncationEnabled As Boolean = True

    ''' <summary>
    ''' Options selected in the Quick Reports wizard
    ''' </summary>
    Private _wizardSelectedReports As New TreeNodeData

    Public StatusMessage As String

    ''' <summary>
    ''' Indicates whether a report was opened from the wizard
    ''' </summary>
    Public HasOpenReport As Boolean

    Public IsLoadingData As Boolean

    ''' <summary>
    ''' Error message shown when ServerSettings.xml file is not found 
    ''' </summary>
    Public SettingsMissingMessage As String = "SQL Server Settings File '" & Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml' does not exist." & vbCrLf & "Go To Tools menu and click SharePoint Farm Reporter Settings (SQL Server Settings) to enter settings."

    ''' <summary>
    ''' Holds process status updater to show status for the processes that doesn't support cancelling
    ''' </summary>
    Private WithEvents _processStatusUpdater As New ProcessStatusUpdater(False)

    ''' <summary>
    ''' Indicates whether to launch wizard on form load
    ''' </summary>
    Private _launchWizard As Boolean = False

    ''' <summary>
    ''' Second status updater, built with True where _processStatusUpdater is built with False. Its
    ''' ProcessStart event runs FindTextInGrid, and the search loops poll its IsCancelRequested, so
    ''' a long search can be stopped between rows.
    ''' </summary>
    Private WithEvents psu As New ProcessStatusUpdater(True)

    ''' <summary>
    ''' User entered search text
    ''' </summary>
    Private userEnteredFindText As String = ""

    ''' <summary>
    ''' Name of the previously selected quick report
    ''' </summary>
    Private _prevReport As String = ""

    ''' <summary>
    ''' Name of the working table built for the report that is open now. It is copied from
    ''' _selectedWORTableName after the wizard has created the table. The next different report
    ''' drops it, and DoMainformClosingFunctions drops it on exit. It stays empty until a report is
    ''' loaded, and while it is empty the closing code skips every table drop.
    ''' </summary>
    Private _createdWORTableName As String = ""

    ''' <summary>
    ''' Table name that DataTableOperations.GetTableName returns for the report just chosen.
    ''' CreateRequestedDatabaseTable uses it, and it then becomes _createdWORTableName.
    ''' </summary>
    Private _selectedWORTableName As String = ""

#End Region

    ''' <summary>
    ''' InitializeComponent has to run first, because the Load and Shown handlers use the designer
    ''' controls it creates.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' ServerCertificateValidationCallback is a static ServicePointManager setting. From here
        ' on, every HTTPS request made through ServicePointManager in the process has its server
        ' certificate judged by CommonFunctions.SSLValidationResultCallback, not only requests
        ' made by this form.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf CommonFunctions.SSLValidationResultCallback)
    End Sub

#Region "Form Events"

    ''' <summary>
    ''' Sets up the window before it is shown: error alerts start checked, the error and
    ''' filter-status buttons start hidden, and the title carries product name, version and an
    ''' evaluation tag. Everything sits in one Try, so an exception at any step skips the remaining
    ''' steps but the form still opens.
    ''' </summary>
    Private Sub MainForm_Load( _
        ByVal Sender As Object, _
        ByVal e As EventArgs _
        ) Handles MyBase.Load
        Try

            Me.ErrorAlertMenuItem.Checked = True
            Me.ErrorButton.Visible = False
            Me.FilterStatusButton.Visible = False
            ' Image index 20 must exist in ImageList1. An out-of-range index throws, and through
            ' the Catch the title, the initialization and the cleanup below are all skipped.
            Me.PowerReportsButton.Image = Me.ImageList1.Images.Item(20)

            Me.Text = Common.Product._fullName & " v" & Common.Product._version
            ' License types 1 and 3 get the evaluation tag. MainForm_Shown tests the same field
            ' against the strings "0", "1" and "3", which relies on Visual Basic's implicit
            ' conversion between the two forms.
            If Common.Product._licenseType = 1 Or Common.Product._licenseType = 3 Then
                Me.Text &= " (Evaluation Version)"
            End If

            ' Runs before the temporary-data cleanup in the same Try, so if initialization throws,
            ' the cleanup on the next line does not run.
            Call AppRuntimeHelpers.InitializeApplication()

            ' Startup passes True as the fourth argument. MainForm_FormClosed passes False with
            ' otherwise identical arguments, so startup and shutdown cleanup differ only in that
            ' option.
            Call AppRuntimeHelpers.ClearTemporaryData(True, 0, True, True)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "MainForm_Load()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs once the window is visible. For license types 0, 1 and 3, or an expired evaluation, it
    ''' first shows the About dialog. It then starts the "Starting Events" process, whose
    ''' ProcessStart handler calls Formdatafunctions. That method sets _launchWizard when the
    ''' settings and the database check out, and the flag is tested here after StartProcess returns,
    ''' so the wizard opens only if the handler set it by then.
    ''' </summary>
    Private Sub MainForm_Shown( _
        ByVal Sender As Object, _
        ByVal e As EventArgs _
        ) Handles MyBase.Shown

        If Common.Product._licenseType = "0" Or _
            Common.Product._licenseType = "1" Or _
            Common.Product._licenseType = "3" Or _
            Common.Product._isEvalPeriodExpired Then
            Common.ShowAboutDialog(Me, Me.AboutImage.Image, True)
            ' After the About dialog the form is closed when the evaluation has expired, the
            ' license type is "0", or the license has no display name. An evaluation license that
            ' is still valid and has a display name continues.
            If Common.Product._isEvalPeriodExpired _
                Or Common.Product._licenseType = "0" _
                Or Common.Product._licenseDisplayName = "" Then
                ' Close raises FormClosing, so the truncation question is still asked and a Cancel
                ' answer keeps the form open. FormClosed skips its shutdown work only when the
                ' evaluation period has expired.
                Me.Close()
                Me.Dispose()
            End If
        End If

        ' The process name picks the branch in processStatusUpdater_ProcessStart. It must read
        ' exactly "Starting Events", or no startup check runs.
        Me._processStatusUpdater.StartProcess(Me, "Starting Events", Nothing)

        'Launching Quick Reports wizard
        If _launchWizard Then
            ValidateQuickReportLaunch()
            ' Cleared after use, so the flag triggers only one automatic launch. The Quick Reports
            ' button and menu item call ValidateQuickReportLaunch directly.
            _launchWizard = False
        End If

    End Sub

    ''' <summary>
    ''' Startup check run from the "Starting Events" process. It reads ServerSettings.xml twice. The
    ''' first read only checks that an authentication mode is stored, and shows ServerSettingsForm
    ''' when the file or the mode is missing. The second read decides whether the connection is
    ''' usable. With a usable connection it makes sure the application database and common tables
    ''' exist, shows the recent task summary and sets _launchWizard. An exception before that point
    ''' is logged, and the flag stays unset.
    ''' </summary>
    Private Sub Formdatafunctions()
        Dim savedAuthenticationMode As String
        Dim connectioncheck As Boolean = False
        Dim validconnection As Boolean
        validconnection = False
        savedAuthenticationMode = ""

        Try

            'Checking for ServerSettings.xml file 
            If System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") = True Then

                ' These locals only receive the ByRef outputs of GetServerSettingsfromXML. This
                ' first read uses savedAuthenticationMode alone.
                Dim databaseType As String = ""
                Dim servername As String = ""
                Dim username As String = ""
                Dim rowlimit As String = ""
                Dim SchemaName As String = ""
                Dim ExportFilePath As String = ""
                Dim BrowseFilePath As String = ""
                Dim IntervalT1 As String = ""
                Dim docname As String = ""
                Dim ExportTemplatePath As String = ""
                Dim IntervalTUnitofTimes1 As Integer = 2
                Dim lastruntime As DateTime = Nothing
                Dim TaskDisabled1 As Boolean = False
                Dim ExportName As String = ""
                Dim QuickReportDefaultSchema As String = ""
                Dim Clmns As String = ""
                Dim Clmns_width As String = ""
                Dim ckbx As String = ""

                'Collect SQL server login data from XML file
                Common.GetServerSettingsfromXML(databaseType, servername, savedAuthenticationMode, username, rowlimit, SchemaName, ExportFilePath, BrowseFilePath, IntervalT1, docname, ExportTemplatePath, IntervalTUnitofTimes1, lastruntime, TaskDisabled1, ExportName, QuickReportDefaultSchema, Clmns, Clmns_width, ckbx)

                ' An empty mode means the file exists but holds no SQL settings. connectioncheck
                ' then stays False after the settings form closes, so the second read and the
                ' database check are skipped for this start even if the user has just saved
                ' settings.
                If savedAuthenticationMode = "" Then
                    ' My.Forms returns the default instance of ServerSettingsForm, and that same
                    ' instance is reused each time it is shown this way.
                    My.Forms.ServerSettingsForm.ShowDialog()
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "MainForm_Shown()", "SQL settings not set in XML file ServerSettings.xml")
                Else
                    connectioncheck = True
                End If
            Else
                ' A missing file ends the same way as an empty mode: the settings form is shown
                ' and the startup database check is skipped.
                My.Forms.ServerSettingsForm.ShowDialog()
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "MainForm_Shown()", "XML file (ServerSettings.xml) that contains SQL Server login settings not found.")
            End If

            If connectioncheck Then
                ' Status text for the non-cancellable updater while the second, fuller settings
                ' read runs.
                _processStatusUpdater.OnProcessStatusUpdate("Checking application settings...")

                Dim databaseType As String = ""
                Dim serverName As String = ""
                Dim authenticationMode As String = ""
                Dim profile As String = ""
                Dim rowlimit As String = ""
                Dim SchemaN As String = ""
                Dim ExportFilePath As String = ""
                Dim BrowseFilePath As String = ""
                Dim IntervalT1 As String = ""
                Dim docname As String = ""
                Dim ExportTemplatePath As String = ""
                Dim IntervalTime1 As Integer = 2
                Dim LastRunTime As DateTime = Nothing
                Dim TaskDisabled1 As Boolean = False
                Dim ExportName As String = ""
                Dim QuickReportDefaultSchema As String = ""
                Dim Clmns As String = ""
                Dim Clmnswdth As String = ""
                Dim ckbx As String = ""

                ' Read again into separate variables: the server name, the authentication mode
                ' and the stored profile name. A connection
                ' counts as valid only with a server name and either Windows Authentication,
                ' or SQL Authentication with an existing stored profile. Any other mode string
                ' stays invalid.
                Common.GetServerSettingsfromXML(databaseType, serverName, authenticationMode, profile, rowlimit, SchemaN, ExportFilePath, BrowseFilePath, IntervalT1, docname, ExportTemplatePath, IntervalTime1, LastRunTime, TaskDisabled1, ExportName, QuickReportDefaultSchema, Clmns, Clmnswdth, ckbx)

                'If SQL server is not available then validconnection = False
                If String.IsNullOrEmpty(serverName) Then
                    validconnection = False
                ElseIf authenticationMode = "SQL Authentication" Then
                    ' For SQL Authentication the fourth setting is a stored profile name, not a
                    ' login. Only its existence is checked here; the export and e-mail handlers
                    ' fetch the actual credential later through
                    ' ProfileManagerClass.GetNetworkCredential.
                    If ProfileManagerClass.IsProfileExists(profile) Then
                        validconnection = True
                    End If
                ElseIf authenticationMode = "Windows Authentication" Then
                    validconnection = True
                End If
            Else
                connectioncheck = False
                validconnection = False
            End If

            'Checking for database and common tables
            If validconnection Then
                _processStatusUpdater.OnProcessStatusUpdate("Checking application database...")
                Dim dataoperations As New DataTableOperations

                ' Creates the application database and its shared tables if they are missing.
                ' ValidateQuickReportLaunch makes the same call before every wizard run, so both
                ' paths leave the database ready before tables are created.
                dataoperations.CheckAndCreateDatabaseAndCommonTables(Common.AppDatabaseName, False, "")

                dataoperations = Nothing

                ' Shows the recent task summary with False. The Task Status menu passes True, so
                ' this argument separates the automatic startup display from a user request.
                Call ShowRecentTaskStatus()

                _processStatusUpdater.OnProcessStatusUpdate("Launching Quick Reports wizard...")
                ' Only sets a flag. MainForm_Shown opens the wizard once StartProcess has
                ' returned.
                _launchWizard = True

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "MainForm_Shown()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the shutdown work through the "Closing Events" process, whose handler calls
    ''' DoMainformClosingFunctions. With an expired evaluation, neither the temporary-data cleanup
    ''' nor the database work is done. The user's truncation choice was already stored in
    ''' _autoTruncationEnabled during FormClosing.
    ''' </summary>
    Private Sub MainForm_FormClosed( _
        ByVal Sender As Object, _
        ByVal e As FormClosedEventArgs _
        ) Handles MyBase.FormClosed

        If Not Common.Product._isEvalPeriodExpired Then

            Call AppRuntimeHelpers.ClearTemporaryData(True, 0, True, False)
            Me._processStatusUpdater.StartProcess(Me, "Closing Events", Nothing)

            ' The updater is released only after StartProcess returns. The closing work runs
            ' inside its ProcessStart handler and posts status messages through it, so it must
            ' still be set during that call.
            If _processStatusUpdater IsNot Nothing Then _processStatusUpdater = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Function clears the filter table and database related files (transaction log file 
    ''' and data file) based on the truncation settings
    ''' </summary>
    Function DoMainformClosingFunctions() As Boolean
        ' Returns True whenever the outer Try finishes, even when the settings file or database is
        ' missing and nothing was done. Only an exception in the outer block yields False. Errors
        ' while shrinking are caught by their own inner Try, so they neither change the result nor
        ' undo the filter-table clearing done just before.
        Dim returnstatus As Boolean = False
        Dim _sqlConnection As SqlConnection = Nothing

        Try
            'Shrink MRU tables
            Call MruMaintainer.Shrink()

            ' Without the settings file no database connection is attempted, so only the MRU
            ' shrink above runs.
            If System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then

                If Pelvera.PELMEDOR.Data.DoesDatabaseExists(Common.AppDatabaseName, False, "") Then

                    ' The last argument is the caller label passed to the data helper. Finally
                    ' closes and disposes this connection on every path.
                    _sqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "MyAppication_Shutdown")

                    If _sqlConnection IsNot Nothing AndAlso _sqlConnection.State = ConnectionState.Open Then

                        'Drops the created table when application is closed
                        If Not String.IsNullOrEmpty(_createdWORTableName) Then

                            ' Drops the report's own table first, then its pre-calculated tables.
                            ' The pre-calculated drops are attempted only when a report table was
                            ' created during this session.
                            DataTableOperations.DropRequestedTable(_sqlConnection, _createdWORTableName)

                            'Drops all the pre-calculated tables while closing the application
                            Dim quickreportsname As String
                            ' Uses the wizard selection when there is one. LoadQuickReportsWizard
                            ' sets _wizardSelectedReports to Nothing when the wizard is cancelled,
                            ' and in that case the global report name decides which tables go.
                            If _wizardSelectedReports IsNot Nothing Then
                                quickreportsname = _wizardSelectedReports.GetReportName()
                            Else
                                quickreportsname = Common.GReportName
                            End If
                            ' Each report family owns a set of pre-calculated tables, most of them
                            ' suffixed with Common.TaskTableName. For example, closing after "Page
                            ' Hits" drops UsageHitsTable and ListOfURL, each with that suffix.
                            ' SiteDailyHitsTable is the only name used without the suffix.
                            If quickreportsname = "Site Hits Summary" Then
                                DataTableOperations.DropRequestedTable(_sqlConnection, "SiteUsageTempTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)

                            ElseIf quickreportsname = "Web Parts Utilization" Then

                                DataTableOperations.DropRequestedTable(_sqlConnection, "WebPagesTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "WebPartsTable" & Common.TaskTableName)

                            ElseIf quickreportsname = "Page Hits - Monthly Usage" Or quickreportsname = "Site Hits Summary - Monthly Usage" Or quickreportsname = "Site Visitors - Monthly Usage" Or quickreportsname = "List Hits - Monthly Usage" Then

                                DataTableOperations.DropRequestedTable(_sqlConnection, "SiteDailyHitsTable")
                                DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                            ElseIf quickreportsname = "Site Visitors - Monthly Usage" Then
                                DataTableOperations.DropRequestedTable(_sqlConnection, "SiteDailyHitsTable")
                            ElseIf quickreportsname = "Site Hits Summary - Monthly Usage" Then
                                DataTableOperations.DropRequestedTable(_sqlConnection, "SiteDailyHitsTable")
                            ElseIf quickreportsname = "Site Usage Summary" Or quickreportsname = "Site Visitors" Then
                                DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                            ElseIf quickreportsname = "Page Hits" Then
                                DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                            ElseIf quickreportsname = "List Hits" Then
                                DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                                DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                            End If

                        End If
                        ' Clears the filter table on every shutdown that reaches an open
                        ' connection, whether or not a report was opened and whether or not
                        ' truncation follows.
                        Call DataTableOperations.ClearFilterTable(_sqlConnection)

                        Try

                            ' The date 1/1/1111 marks a last run that is not recorded. If the
                            ' settings leave LastRunTime at that value, truncation counts as due.
                            ' ApplicationDatabaseTruncationMenu_Click writes this same date
                            ' whenever the truncation settings are saved.
                            Dim IsTruncationDisabled As Boolean = False
                            ' Defaults to two days and is replaced by the stored interval. After a
                            ' truncation the same value is written back unchanged.
                            Dim truncationIntervalDays As Integer = 2
                            Dim LastRunTime As DateTime = New Date(1111, 1, 1)
                            Dim databaseType As String = ""
                            Dim serverName As String = ""
                            Dim authenticationMode As String = ""
                            Dim profileName As String = ""
                            Dim rowLimit As String = ""
                            Dim schemaName As String = ""
                            Dim exportFilePath As String = ""
                            Dim browseFilePath As String = ""
                            Dim intervalText As String = ""
                            Dim documentName As String = ""
                            Dim exportTemplatePath As String = ""
                            Dim exportName As String = ""
                            Dim defaultSchema As String = ""
                            Dim columns As String = ""
                            Dim columnWidths As String = ""
                            Dim checkBoxes As String = ""

                            'Read the truncation settings
                            Common.GetServerSettingsfromXML(databaseType, serverName, authenticationMode, profileName, rowLimit, schemaName, exportFilePath, browseFilePath, intervalText, documentName, exportTemplatePath, truncationIntervalDays, LastRunTime, IsTruncationDisabled, exportName, defaultSchema, columns, columnWidths, checkBoxes)

                            If Not IsTruncationDisabled Then

                                Dim truncationDue As Boolean = False

                                If LastRunTime <> New Date(1111, 1, 1) Then
                                    ' Compares whole calendar days, ignoring the time of day. A
                                    ' last run on day 10 with an interval of 2 is due on day 12
                                    ' (12 - 10 = 2, and 2 >= 2) but not on day 11.
                                    If Today.Date.Subtract(LastRunTime.Date).Days >= truncationIntervalDays Then
                                        truncationDue = True
                                    End If
                                Else
                                    truncationDue = True
                                End If

                                'if the user declined truncation while closing
                                If Not _autoTruncationEnabled Then
                                    ' ConfirmDatabaseTruncation set this flag. Answering No
                                    ' suppresses truncation even when it is due. Answering Yes
                                    ' still truncates only when the interval has passed or no last
                                    ' run is recorded.
                                    truncationDue = False
                                End If

                                If truncationDue Then

                                    _processStatusUpdater.OnProcessStatusUpdate("Please wait while the application truncates its database files...")

                                    '=================================================
                                    'Truncate and Rebuild Transaction Log file
                                    '=================================================

                                    Dim TruncateAlterLogQuery As String

                                    ' This query changes the recovery model and shrinks the transaction log file
                                    TruncateAlterLogQuery = "ALTER DATABASE [" & Common.AppDatabaseName & "] SET RECOVERY SIMPLE DBCC SHRINKFILE ( [" & _
                                        Common.AppDatabaseName & "_log]) ALTER DATABASE [" & _
                                        Common.AppDatabaseName & "] SET RECOVERY FULL "
                                    ' One batch switches the database to the SIMPLE recovery
                                    ' model, shrinks the logical log file named after the database
                                    ' with a "_log" suffix, and then switches back to FULL. All
                                    ' three run on the connection opened above.
                                    Pelvera.PELMEDOR.Data.ExecuteQuery(TruncateAlterLogQuery, _sqlConnection, "MyApplication_Shutdown()-Truncate and Shrink log file")

                                    '=================================================
                                    'Truncate Data  file
                                    '=================================================
                                    Dim TruncateDataFileQuery As String

                                    'First parameter is the file id (1 represents the data file)
                                    'Truncateonly parameter truncates the database
                                    TruncateDataFileQuery = "DBCC SHRINKFILE(1, TRUNCATEONLY) DBCC SHRINKFILE(1) "

                                    ' File id 1 is the primary data file. TRUNCATEONLY first
                                    ' releases free space at the end of the file, and the plain
                                    ' SHRINKFILE then moves pages to shrink it further. After
                                    ' both, the current time is saved as the last run, so the
                                    ' interval counts again from today.
                                    Pelvera.PELMEDOR.Data.ExecuteQuery(TruncateDataFileQuery, _sqlConnection, "MyApplication_Shutdown() - Truncate and Shrink data file")

                                    'Last truncation time is updated to XML file
                                    Common.WriteServerSettingsintoXML("", Nothing, 4, "", "", "", "", "", "", "", "", "", "", truncationIntervalDays, Now, False, "", "", "", "", "")

                                End If

                            End If

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Mainform", "DoMainformClosingFunctions()", ex.Message, Common.AppDatabaseName, "Shrinking database files")
                        End Try

                    End If
                End If

            End If

            returnstatus = True

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Mainform", "DoMainformClosingFunctions()", ex.Message, Common.AppDatabaseName)
        Finally
            ' Runs on every path. When the settings file or the database was missing, the
            ' connection is still Nothing and nothing is closed.
            If _sqlConnection IsNot Nothing Then
                'Closing database connection
                If _sqlConnection.State = ConnectionState.Open Then _sqlConnection.Close()
                _sqlConnection.Dispose()
                _sqlConnection = Nothing
            End If
        End Try

        Return returnstatus

    End Function

    ''' <summary>
    ''' Reads the physical path and size of the database's log file from sys.database_files over the
    ''' supplied open connection, and returns both through the ByRef parameters. Only the first Log
    ''' row is used. With no open connection both outputs keep their incoming values, and any error,
    ''' such as an empty result, is logged together with the query.
    ''' </summary>
    Private Sub DoGetFileSizeForTransactionFile(ByRef sqlConnection As SqlConnection, ByRef logFileName As String, ByRef logFileSize As Long)
        Dim query As String = "select physical_name,size from sys.database_files where type_desc='Log'"
        Dim _dtTemp As New DataTable
        Try

            If sqlConnection IsNot Nothing AndAlso sqlConnection.State = ConnectionState.Open Then
                _dtTemp = Pelvera.PELMEDOR.Data.OpenQuery(query, sqlConnection, "GetCurrentSizeOfSQLTransactionFile()", False)
                logFileName = CStr(_dtTemp.Rows(0)(0))
                ' sys.database_files reports size in 8 KB pages, so the multiplication below gives
                ' kilobytes: 1280 pages become 10240 KB.
                logFileSize = CLng(_dtTemp.Rows(0)(1))
                'Size is in 8-KB pages
                logFileSize = logFileSize * 8
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Mainform_MyApplication_Shutdown", "GetCurrentSizeOfSQLTransactionFile()", ex.Message, "query:" & query)
        Finally
            If _dtTemp IsNot Nothing Then
                _dtTemp.Dispose()
                _dtTemp = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A Cancel answer sets e.Cancel, so the window and the application stay open and FormClosed,
    ''' with its shutdown work, is not raised.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dim canClose As Boolean = True
        canClose = ConfirmDatabaseTruncation()
        If Not canClose Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Asks the user whether the database files are to be truncated while closing
    ''' </summary>
    Private Function ConfirmDatabaseTruncation() As Boolean
        ' Turns the Yes/No/Cancel answer into two results. The return value says whether closing
        ' may go on, and _autoTruncationEnabled says whether DoMainformClosingFunctions may
        ' truncate. Yes closes and allows truncation when due. No closes without truncating.
        ' Cancel keeps the form open, and dismissing the box also counts as Cancel because the box
        ' offers a Cancel button. The final Return False covers any other result.
        Dim result As DialogResult
        Dim message As String = "SharePoint Farm Reporter truncates the database related files based on the truncation settings configured (Tools -> Application Database Truncation Settings)." & vbCrLf & vbCrLf & "Do you want to truncate now?"
        result = MessageBox.Show(Me, message, Common.Product._shortName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If result = System.Windows.Forms.DialogResult.No Then
            _autoTruncationEnabled = False
            Return True
        End If
        If result = System.Windows.Forms.DialogResult.Cancel Then
            _autoTruncationEnabled = False
            Return False
        End If
        If result = System.Windows.Forms.DialogResult.Yes Then
            _autoTruncationEnabled = True
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Toolbar and Menu Click Events"

    ''' <summary>
    ''' Dispatches on the name given to StartProcess: "Closing Events" runs the shutdown database
    ''' work and "Starting Events" runs the startup checks. Any other name only toggles the marquee.
    ''' </summary>
    Private Sub processStatusUpdater_ProcessStart( _
    ByVal sender As Object, _
    ByVal e As ProcessStartEventArgs _
    ) Handles _processStatusUpdater.ProcessStart

        ' Neither task reports a percentage, so a marquee bar is shown while it runs.
        _processStatusUpdater.MarqueeStyle = True

        If e.ProcessName = "Closing Events" Then

            _processStatusUpdater.OnProcessStatusUpdate("Please wait while application being shut down...")

            Call DoMainformClosingFunctions()

        ElseIf e.ProcessName = "Starting Events" Then

            Call Formdatafunctions()

        End If

        ' Both called methods catch their own exceptions, so this reset is reached after either of
        ' them.
        _processStatusUpdater.MarqueeStyle = False

    End Sub

    ''' <summary>
    ''' Runs the wizard first and clears the custom-view flag only afterwards, whether or not a
    ''' report was chosen.
    ''' </summary>
    Private Sub QuickReportsButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles QuickReportsButton.Click

        ValidateQuickReportLaunch()
        Common.GIsCustomView = False

    End Sub

    ''' <summary>
    ''' For the list-based reports "Last Deleted Items", "List Hits" and "List Hits - Monthly
    ''' Usage", it shows the list form's error panel and opens the report analyzer. Every other
    ''' report opens the error report dialog with a wait cursor.
    ''' </summary>
    Private Sub ErrorButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles ErrorButton.Click

        If Common.GReportName = "Last Deleted Items" Or Common.GReportName = "List Hits" Or Common.GReportName = "List Hits - Monthly Usage" Then

            ' Shows the list form's error strip at 20 pixels high and sets its top panel to 80
            ' pixels before the analyzer opens.
            _listForm.ErrorPanel.Visible = True
            _listForm.ErrorPanel.Height = 20
            _listForm.TopPanel.Height = 80

            Dim searchlist As New ReportAnalyzerDialog
            'Shows the report analyzer
            searchlist.ShowDialog()
        Else

            Me.Cursor = Cursors.WaitCursor
            Dim _errorReport As New ErrorReportForm()
            'Shows the error report

            If Not (_errorReport Is Nothing) Then
                _errorReport.ShowDialog()

                'Cancel button is clicked, so the dialog is disposed
                If _errorReport.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
                    _errorReport.Close()
                    _errorReport.Dispose()
                    _errorReport = Nothing
                End If
            End If

            Me.Cursor = Cursors.Default
        End If

    End Sub

    ''' <summary>
    ''' Shared by the Refresh button and the Refresh menu item. The Enabled check keeps the menu
    ''' item from refreshing while the button is disabled. The report is reloaded through the field
    ''' that matches Common.GReportCategory, and each category is accepted in upper case and in
    ''' title case. A warning is shown instead when the settings file is missing.
    ''' </summary>
    Private Sub RefreshButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles RefreshButton.Click, RefreshMenuItem.Click

        On Error GoTo L0
        If RefreshButton.Enabled Then

            If Not System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                MessageBox.Show(SettingsMissingMessage, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)

            ElseIf ActiveMdiChild IsNot Nothing Then

                Select Case Common.GReportCategory

                    Case "WEBAPPLICATION", "Web Application"

                        'Call the function which shows web app report
                        _webAppForm.LoadReportData()

                    Case "SITE", "Site"

                        Call _siteForm.LoadReportData()

                        ' For "Recycle Bin Summary" with no shared filter value, the ID and e-mail
                        ' columns are hidden and the grid fills its width. FilterButton_Click
                        ' hides the same column list after filtering, so the two lists go
                        ' together.
                        If String.Equals(Common.GReportName, "Recycle Bin Summary") Then

                            If SiteReportForm._sharedFilterValue = "" Then

                                If Not _siteForm.SiteGrid.Columns.Count = 0 Then

                                    If Not _siteForm.SiteGrid.Columns("ID") Is Nothing Then
                                        _siteForm.SiteGrid.Columns("ID").Visible = False
                                    End If
                                    If Not _siteForm.SiteGrid.Columns("Deleted By ID") Is Nothing Then
                                        _siteForm.SiteGrid.Columns("Deleted By ID").Visible = False
                                    End If
                                    If Not _siteForm.SiteGrid.Columns("Deleted By Email") Is Nothing Then
                                        _siteForm.SiteGrid.Columns("Deleted By Email").Visible = False
                                    End If
                                    If Not _siteForm.SiteGrid.Columns("Created By ID") Is Nothing Then
                                        _siteForm.SiteGrid.Columns("Created By ID").Visible = False
                                    End If
                                    If Not _siteForm.SiteGrid.Columns("Created By Email") Is Nothing Then
                                        _siteForm.SiteGrid.Columns("Created By Email").Visible = False
                                    End If
                                    _siteForm.SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                                    _siteForm.SiteGrid.AllowUserToResizeColumns = True
                                End If
                            End If
                            ' A single row whose first cell reads "No records found" is the
                            ' empty-report row, and it is stretched across the grid.
                            If _siteForm.SiteGrid.Rows.Count = 1 Then
                                If _siteForm.SiteGrid.Rows(0).Cells(0).Value = "No records found" Then
                                    _siteForm.SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                                End If
                            End If
                        End If

                        If String.Equals(Common.GReportName, "Site Usage Summary") Then

                            ' "User" and "User Hits" are hidden only while
                            ' SiteReportForm._incrementState is empty.
                            If SiteReportForm._incrementState = "" Then

                                If Not _siteForm.SiteGrid.Columns("User") Is Nothing Then
                                    If _siteForm.SiteGrid.Columns("User").Visible Then
                                        _siteForm.SiteGrid.Columns("User").Visible = False
                                    End If
                                End If
                                If Not _siteForm.SiteGrid.Columns("User Hits") Is Nothing Then
                                    If _siteForm.SiteGrid.Columns("User Hits").Visible Then
                                        _siteForm.SiteGrid.Columns("User Hits").Visible = False
                                    End If
                                End If

                            End If
                        End If

                    Case "LIST", "List"
                        _listForm.LoadReportData()
                        'Changelog based reports
                        If CommonFunctions.IsChangeLogBasedReport(Common.GReportName) Then
                            ' For change-log based list reports, the date the list form reports
                            ' data from is copied into a shared value after each reload.
                            Common.ChangeLogReportsDataAvailableSinceDate = _listForm.DataAvailableFrom
                        End If
                End Select

            End If

        End If
        Exit Sub
' Any runtime error in the handler jumps here and is logged. Resume Next then continues with the
' statement after the one that failed, so one failing step does not abort the rest of the refresh.
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "RefreshButton_Click()", Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Shows the find dialog filled with the last search text and keeps the trimmed text for next
    ''' time. On OK with an active child, it starts the cancellable psu process, whose ProcessStart
    ''' handler runs FindTextInGrid. Any other result clears the remembered text. On OK with no
    ''' active child nothing is searched, but the text is still kept.
    ''' </summary>
    Private Sub FindButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles FindButton.Click, FindMenuItem.Click

        On Error GoTo L0
        If FindButton.Enabled Then
            Dim _findDialog As New FindDialog(userEnteredFindText)
            'Shows the find dialog
            _findDialog.ShowDialog()
            ' Read before the result is checked, so an OK keeps the text and any other result then
            ' clears it.
            userEnteredFindText = Trim(_findDialog.FindTextBox.Text)
            If _findDialog.DialogResult = System.Windows.Forms.DialogResult.OK Then
                If ActiveMdiChild IsNot Nothing Then
                    ' The process name is empty because psu's ProcessStart handler does not look
                    ' at it; it always runs the grid search.
                    psu.StartProcess(Me, "", Nothing)
                End If
            Else
                userEnteredFindText = ""
            End If
            _findDialog.Close()
            _findDialog.Dispose()
            _findDialog = Nothing
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "FindButton_Click()", Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Highlights the cells of the active report grid that match the find text
    ''' </summary>
    Private Sub FindTextInGrid()
        ' Counts matching cells, not rows. The wildcard forms work as follows: "*text*" matches
        ' cells containing the text, "text*" matches cells starting with it, "*text" matches cells
        ' ending with it, and plain text must equal the whole cell. Every comparison ignores case,
        ' and each match is highlighted light yellow.
        Dim occurrences As Integer
        On Error GoTo L1
        ' A placeholder grid with no rows is replaced by the active report's grid. For any other
        ' child name the placeholder stays, and the search reports zero occurrences.
        Dim grid As New DataGridView
        Dim findText As String = userEnteredFindText
        ' The child is recognised by its form Name (WebApplicationForm, SiteForm or ListForm), so
        ' those names must stay as listed for the search to reach the right grid.
        If ActiveMdiChild.Name = "WebApplicationForm" Then
            grid = _webAppForm.ServerGrid
        ElseIf ActiveMdiChild.Name = "SiteForm" Then
            grid = _siteForm.SiteGrid
        ElseIf ActiveMdiChild.Name = "ListForm" Then
            grid = _listForm.ListGrid
        End If
        findText = Trim(findText)

        'Clear the previous highlighting
        For rowIndex As Integer = 0 To grid.RowCount - 1
            ' Every cell is reset to white first, so highlights from an earlier search never mix
            ' with this one. Any other background colour set on a cell is overwritten as well.
            For colIndex As Integer = 0 To grid.ColumnCount - 1
                grid(colIndex, rowIndex).Style.BackColor = Color.White
            Next
        Next

        ' Used for the progress percentage: after 3 of 12 rows the update reports CInt(3 / 12 *
        ' 100) = 25.
        Dim totalRows As Integer = grid.RowCount
        Dim processedRows As Integer = 0

        If findText.StartsWith("*") And findText.EndsWith("*") Then
            ' Strips one asterisk from each end: "*ab*" has length 4, and Mid(text, 2, 2) gives
            ' "ab".
            findText = Mid(findText, 2, Len(findText) - 2)
            For rowIndex As Integer = 0 To grid.RowCount - 1
                ' Cancellation is checked once per row, before that row is searched. A cancelled
                ' search stops between rows and still reports the count found so far.
                If psu.IsCancelRequested Then
                    psu.CancelProcess()
                    Exit For
                End If
                processedRows += 1
                For colIndex As Integer = 0 To grid.ColumnCount - 1
                    If Not IsDBNull(grid(colIndex, rowIndex).Value) Then
                        ' LCase turns the cell value into a string, so numbers and dates are
                        ' matched in their default text form.
                        If LCase(grid(colIndex, rowIndex).Value).Contains(LCase(findText)) = True Then
                            ' This shared flag is only ever set to True in this method, never
                            ' cleared.
                            GridDisplayFunctions2._matchFound = True
                            occurrences += 1
                            grid(colIndex, rowIndex).Style.BackColor = Color.LightYellow
                        End If
                    End If
                Next
                psu.OnProcessStatusUpdate("Finding '" & findText & "'", CInt(processedRows / totalRows * 100))
            Next
        ElseIf findText.EndsWith("*") Then
            ' Only the trailing asterisk is removed: "ab*" becomes "ab".
            findText = Mid(findText, 1, Len(findText) - 1)
            For rowIndex As Integer = 0 To grid.RowCount - 1
                If psu.IsCancelRequested Then
                    psu.CancelProcess()
                    Exit For
                End If
                processedRows += 1
                psu.OnProcessStatusUpdate("Finding '" & findText & "'")
                For colIndex As Integer = 0 To grid.ColumnCount - 1
                    If Not IsDBNull(grid(colIndex, rowIndex).Value) Then
                        If LCase(grid(colIndex, rowIndex).Value).StartsWith(LCase(findText)) Then
                            GridDisplayFunctions2._matchFound = True
                            occurrences += 1
                            grid(colIndex, rowIndex).Style.BackColor = Color.LightYellow
                        End If
                    End If
                Next
                psu.OnProcessStatusUpdate("Finding '" & findText & "'", CInt(processedRows / totalRows * 100))
            Next
        ElseIf findText.StartsWith("*") Then
            ' Mid from position 2 with the full length returns the rest of the string and drops
            ' only the leading asterisk: "*ab" becomes "ab".
            findText = Mid(findText, 2, Len(findText))
            For rowIndex As Integer = 0 To grid.RowCount - 1
                If psu.IsCancelRequested Then
                    psu.CancelProcess()
                    Exit For
                End If
                processedRows += 1
                For colIndex As Integer = 0 To grid.ColumnCount - 1
                    If Not IsDBNull(grid(colIndex, rowIndex).Value) Then
                        If LCase(grid(colIndex, rowIndex).Value).EndsWith(LCase(findText)) Then
                            GridDisplayFunctions2._matchFound = True
                            occurrences += 1
                            grid(colIndex, rowIndex).Style.BackColor = Color.LightYellow
                        End If
                    End If
                Next
                psu.OnProcessStatusUpdate("Finding '" & findText & "'", CInt(processedRows / totalRows * 100))
            Next
        Else
            For rowIndex As Integer = 0 To grid.RowCount - 1
                If psu.IsCancelRequested Then
                    psu.CancelProcess()
                    Exit For
                End If
                processedRows += 1
                For colIndex As Integer = 0 To grid.ColumnCount - 1
                    If Not IsDBNull(grid(colIndex, rowIndex).Value) Then
                        ' No wildcard, so the whole cell text must equal the search text, ignoring
                        ' case.
                        If LCase(grid(colIndex, rowIndex).Value) = LCase(findText) Then
                            GridDisplayFunctions2._matchFound = True
                            occurrences += 1
                            grid(colIndex, rowIndex).Style.BackColor = Color.LightYellow
                        End If
                    End If
                Next
                psu.OnProcessStatusUpdate("Finding '" & findText & "'", CInt(processedRows / totalRows * 100))
            Next
        End If
        ' The message names the search text with its asterisks already removed.
        MsgBox(CStr(occurrences) & " occurrences of '" & findText & "' found.", MsgBoxStyle.Information)
        Exit Sub
' Errors are logged with their number and description, and Resume Next continues at the statement
' after the one that failed.
L1:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("GridDisplayFunctions", "FindTextinGrid()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Running the search inside psu's ProcessStart event sends its progress updates and cancel
    ''' checks through that updater.
    ''' </summary>
    Private Sub psu_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles psu.ProcessStart
        FindTextInGrid()
    End Sub

    ''' <summary>
    ''' Shared by the filter button, the filter menu item and the filter status button. An OK result
    ''' rebinds the active grid with CurrentFilter. A Yes result means the filter was cleared, and
    ''' the full report query is rebuilt and bound. Either way, the row-count label is refreshed
    ''' from GridDisplayFunctions2._displayedRowCount once the grid is bound.
    ''' </summary>
    Private Sub FilterButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles FilterButton.Click, FilterMenuItem.Click, FilterStatusButton.Click

        On Error GoTo L0
        If FilterButton.Enabled Then
            Dim filterwindow As QuickFilterForm
            Dim lastRow As DataGridViewRow
            If Not System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                MessageBox.Show(SettingsMissingMessage, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Me.Cursor = Cursors.WaitCursor
                filterwindow = New QuickFilterForm
                ' Reset before the dialog opens, so an earlier filter is never reapplied. On OK
                ' the grid is bound with whatever this public field holds when the dialog returns.
                CurrentFilter = "" 'reset

                filterwindow.ShowDialog()

                If filterwindow.DialogResult = System.Windows.Forms.DialogResult.OK Then

                    If ActiveMdiChild IsNot Nothing Then
                        If ActiveMdiChild.Name = "WebApplicationForm" Then

                            _webAppForm.BindGrid(CurrentFilter)

                        ElseIf ActiveMdiChild.Name = "SiteForm" Then

                            ' The second argument is True here and False in the cleared-filter
                            ' branch below.
                            _siteForm.BindGrid(CurrentFilter, True)
                            If String.Equals(Common.GReportName, "Recycle Bin Summary") Then

                                If SiteReportForm._sharedFilterValue = "" Then

                                    If Not _siteForm.SiteGrid.Columns.Count = 0 Then

                                        If Not _siteForm.SiteGrid.Columns("ID") Is Nothing Then
                                            _siteForm.SiteGrid.Columns("ID").Visible = False
                                        End If
                                        If Not _siteForm.SiteGrid.Columns("Deleted By ID") Is Nothing Then
                                            _siteForm.SiteGrid.Columns("Deleted By ID").Visible = False
                                        End If
                                        If Not _siteForm.SiteGrid.Columns("Deleted By Email") Is Nothing Then
                                            _siteForm.SiteGrid.Columns("Deleted By Email").Visible = False
                                        End If
                                        If Not _siteForm.SiteGrid.Columns("Created By ID") Is Nothing Then
                                            _siteForm.SiteGrid.Columns("Created By ID").Visible = False
                                        End If
                                        If Not _siteForm.SiteGrid.Columns("Created By Email") Is Nothing Then
                                            _siteForm.SiteGrid.Columns("Created By Email").Visible = False
                                        End If

                                        _siteForm.SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                                        _siteForm.SiteGrid.AllowUserToResizeColumns = True
                                    End If
                                End If
                                If _siteForm.SiteGrid.Rows.Count = 1 Then
                                    If _siteForm.SiteGrid.Rows(0).Cells(0).Value = "No records found" Then
                                        _siteForm.SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                                    End If
                                End If
                            End If

                            If String.Equals(Common.GReportName, "Site Usage Summary") Then

                                If SiteReportForm._incrementState = "" Then

                                    ' Unlike the refresh path, this hides "User" and "User Hits"
                                    ' only when the grid has columns, and it also sets fill mode
                                    ' and resizable columns.
                                    If Not _siteForm.SiteGrid.Columns.Count = 0 Then

                                        If Not _siteForm.SiteGrid.Columns("User") Is Nothing Then
                                            _siteForm.SiteGrid.Columns("User").Visible = False
                                        End If
                                        If Not _siteForm.SiteGrid.Columns("User Hits") Is Nothing Then
                                            _siteForm.SiteGrid.Columns("User Hits").Visible = False
                                        End If
                                        _siteForm.SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                                        _siteForm.SiteGrid.AllowUserToResizeColumns = True

                                    End If
                                End If

                                If _siteForm.SiteGrid.Rows.Count = 1 Then
                                    If _siteForm.SiteGrid.Rows(0).Cells(0).Value = "No records found" Then
                                        _siteForm.SiteGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                                    End If
                                End If

                                If _siteForm.SiteGrid.Rows.Count > 0 Then

                                    lastRow = _siteForm.SiteGrid.Rows(_siteForm.SiteGrid.Rows.Count - 1)

                                    If lastRow.Cells("Web URL").Value = "Total" Then
                                    End If
                                End If

                            End If

                        ElseIf ActiveMdiChild.Name = "ListForm" Then

                            _listForm.FillGrid(CurrentFilter)
                        End If
                        ' Read after binding, so the label shows the row count of the filtered
                        ' grid.
                        LblQuickReportsRowCount.Text = "Number of rows: " & CStr(GridDisplayFunctions2._displayedRowCount)
                    End If

                    'Quick filter was cleared, so load the report with its full query
                ElseIf filterwindow.DialogResult = System.Windows.Forms.DialogResult.Yes Then

                    If ActiveMdiChild IsNot Nothing Then

                        If ActiveMdiChild.Name = "WebApplicationForm" Then

                            ' The rebuilt full query is stored in CurrentFilter, so later reads of
                            ' the field see that query rather than an empty string.
                            CurrentFilter = _webAppForm.BuildQuery()

                            _webAppForm.BindGrid(CurrentFilter)

                        ElseIf ActiveMdiChild.Name = "SiteForm" Then

                            CurrentFilter = _siteForm.BuildQuery(True)
                            _siteForm.BindGrid(CurrentFilter, False)
                        ElseIf ActiveMdiChild.Name = "ListForm" Then

                            CurrentFilter = _listForm.BuildQuery(False, True)
                            _listForm.FillGrid(CurrentFilter)

                        End If
                        LblQuickReportsRowCount.Text = "Number of rows: " & CStr(GridDisplayFunctions2._displayedRowCount)
                    End If
                End If

                Me.Cursor = Cursors.Default

            End If
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "FilterButton_Click()", Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Opens the publish dialog only when the settings file exists. After an OK or Cancel result
    ''' the dialog is closed and disposed.
    ''' </summary>
    Private Sub PublishButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles PublishButton.Click, PublishMenuItem.Click

        Dim publishForm As PublishReportForm
        Try
            If PublishButton.Enabled Then

                If Not System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                    MessageBox.Show(SettingsMissingMessage, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    publishForm = New PublishReportForm()
                    publishForm.ShowDialog()
                    If publishForm.DialogResult = System.Windows.Forms.DialogResult.Cancel Or publishForm.DialogResult = System.Windows.Forms.DialogResult.OK Then
                        publishForm.Close()
                        publishForm.Dispose()
                        publishForm = Nothing
                    End If
                End If

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "PublishButton_Click()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Exports the current report in three stages. It counts the rows of
    ''' GridDisplayFunctions2._currentQuery on the report database, reads the server,
    ''' authentication, export path and format from ServerSettings.xml, and passes the query,
    ''' connection details and a parameter dictionary to the report export service. Each stage has
    ''' its own error handling. A failed count leaves _recordCount at its last value and the export
    ''' still runs.
    ''' </summary>
    Private Sub ExportButton_Click( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs _
    ) Handles ExportButton.Click, ExportMenuItem.Click

        Try
            'Connecting with the Report database which is stored in XML
            Dim newds As New DataSet
            Dim UserName As String = ""
            Dim ServerName As String = ""
            Dim Authentication As String = ""
            Dim filename As String = ""
            Dim SqlUserName As String = ""
            Dim Password As String = ""
            Dim Authmode As mGlob.AuthenticationMode
            Dim serverParameters As New DataTable("ServerParameters")

            ' Declaring the table and its columns first gives ReadXml a ServerParameters table to
            ' fill.
            serverParameters.Columns.Add("Server Name")
            serverParameters.Columns.Add("Authentication Mode")
            serverParameters.Columns.Add("Username")
            serverParameters.Columns.Add("Export Path")
            serverParameters.Columns.Add("Export Format")

            Dim exportpath As String = ""
            Dim exportformat As String = ""
            Dim contextualmessagevarun As String = ""

            'Query for calculating record count of a report
            Dim _sqlConnection As SqlConnection = Nothing
            Dim command As SqlCommand = Nothing
            Try
                ' The count uses a connection to Common.Application._reportDatabasePath. The
                ' exporter later connects on its own, by server name and Common.AppDatabaseName.
                _sqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "ExportButton_Click")

                Dim Fullquery As String = ""

                Dim tablename As Object
                tablename = DataTableOperations.GetTableName(Common.GReportCategory, Common.GReportName)
                ' The command starts with an empty text and receives the count query below.
                command = New SqlCommand(Fullquery, _sqlConnection)

                ' Refreshes Common.IISLogBasedUsageReport, which decides whether the "[Last 31 day
                ' hits]" column is taken out of the query.
                Call CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)

                If (Common.GReportName = "List Hits" Or Common.GReportName = "Page Hits" Or Common.GReportName = "Site Visitors" Or Common.GReportName = "Site Hits Summary") And (Common.IISLogBasedUsageReport) Then
                    ' The column is cut from the shared query text itself, so the change remains
                    ' in GridDisplayFunctions2._currentQuery after the export. The removed text
                    ' must match "[Last 31 day hits]," exactly, trailing comma included.
                    GridDisplayFunctions2._currentQuery = GridDisplayFunctions2._currentQuery.Replace("[Last 31 day hits],", "")
                End If

                ' Wraps the report query as a derived table and counts its rows: "SELECT a FROM t"
                ' becomes "SELECT COUNT(*) as uniquecount FROM (SELECT a FROM t ) as Reccount".
                ' SQL Server rejects ORDER BY without TOP inside a derived table, and the monthly
                ' ORDER BY is appended only after this count.
                Fullquery = "SELECT COUNT(*) as uniquecount FROM (" & GridDisplayFunctions2._currentQuery & " ) as Reccount"

                command.CommandText = Fullquery
                _recordCount = CInt(command.ExecuteScalar())
                If _recordCount = 0 Then
                    ' With no rows, a report-specific explanation is fetched and passed on to the
                    ' exporter.
                    contextualmessagevarun = ReportAnalyzer.GetContextualMessageForNoRecords(Common.GReportName)
                End If
                ' Evaluation versions report at most 10 records in the export parameters, so a
                ' count of 250 is shown as 10.
                If Common.Product._isEvaluationVersion And _recordCount > 10 Then
                    _recordCount = 10
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Exportbutton_click()", "Calculate Record count- " & ex.Message)
            Finally
                If command IsNot Nothing Then
                    command.Dispose()
                    command = Nothing
                End If
                If _sqlConnection IsNot Nothing Then
                    If _sqlConnection.State = ConnectionState.Open Then _sqlConnection.Close()
                    _sqlConnection.Dispose()
                    _sqlConnection = Nothing
                End If
            End Try

            newds.Tables.Add(serverParameters)
            filename = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml"

            'Load the XML to dataset and table
            If System.IO.File.Exists(filename) Then
                ' If the file is missing, the declared table stays empty, the row check below
                ' fails, and the export runs with every connection and export setting empty.
                newds.ReadXml(filename)
                serverParameters = newds.Tables("ServerParameters")
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "XML file " & filename & " is not available and Database connection cannot be established.")
            End If

            If (Not serverParameters Is Nothing) AndAlso serverParameters.Rows.Count > 0 Then
                ServerName = CStr(serverParameters.Rows(0)("Server Name"))
                Authentication = CStr(serverParameters.Rows(0)("Authentication Mode"))
                UserName = CStr(serverParameters.Rows(0)("Username"))
                Try
                    exportpath = CStr(serverParameters.Rows(0)("Export Path"))
                    ' Any stored format other than the xlsx and csv labels, including an empty
                    ' one, exports as HTML. A missing Export Path or Export Format column throws
                    ' into the Catch below and leaves exportformat empty.
                    If serverParameters.Rows(0)("Export Format") = "Microsoft Excel (*.xlsx)" Then
                        exportformat = "XLSX"
                    ElseIf serverParameters.Rows(0)("Export Format") = "CSV (Comma Delimited) (*.csv)" Then
                        exportformat = "CSV"
                    Else
                        exportformat = "HTML"
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Export()", "Retrieve default path and Format-" & ex.Message)
                End Try

                ' An empty export path falls back to the common application data folder.
                If exportpath = "" Then
                    exportpath = Common.CommonAppDataPath
                End If

                ' Windows Authentication leaves Authmode at its default value and the SQL user and
                ' password empty. For SQL Authentication the Username setting is a stored profile
                ' name, and that profile's credential supplies the login and password.
                If Authentication = "SQL Authentication" Then
                    Authmode = mGlob.AuthenticationMode.SqlServerAuthentication
                    If ProfileManagerClass.IsProfileExists(UserName) Then
                        Dim Creden As System.Net.NetworkCredential

                        Creden = ProfileManagerClass.GetNetworkCredential(UserName)

                        SqlUserName = Creden.UserName
                        Password = Creden.Password
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "Stored profile for the username '" & UserName & "' not available.")
                    End If
                End If
            End If

            Try
                Dim Params As Dictionary(Of String, String) = Nothing
                Dim reportExporter As Pelvera.ReportServices.Main = Nothing
                Dim Results As Object = Nothing

                Params = New Dictionary(Of String, String)()

                With Params
                    ' The dictionary describes the report to the exporter: its group, name, scope
                    ' and URL, a duration only for reports that have an N-days option, and the
                    ' record count, possibly capped.
                    .Add("Report Category", GridDisplayFunctions2.GetReportGroup(Common.GReportName))
                    .Add("Report Name", Common.GReportName)
                    .Add("Scope", Common.GReportScope)
                    .Add("URL", Common.GReportURL)
                    ' The duration text is built from Common.ReportDays: "Last N Weeks" with
                    ' ReportDays 4 gives "Last 4 Weeks". Any other CollectDataFor value is passed
                    ' through as it is.
                    If CommonFunctions.DoesReportHaveNDaysOption(Common.GReportName) Then
                        If Common.CollectDataFor = "Last N Days" Then
                            .Add("Duration", "Last " & Common.ReportDays.ToString & " Days")
                        ElseIf Common.CollectDataFor = "Last N Weeks" Then
                            .Add("Duration", "Last " & Common.ReportDays.ToString & " Weeks")
                        ElseIf Common.CollectDataFor = "Last N Months" Then
                            .Add("Duration", "Last " & Common.ReportDays.ToString & " Months")
                        ElseIf Common.CollectDataFor = "Custom Date" Then
                            ' Custom dates use each date's default ToString form, joined with " To
                            ' ".
                            .Add("Duration", Common.ReportStartDate.ToString & " To " & Common.ReportEndDate.ToString)
                        Else
                            .Add("Duration", Common.CollectDataFor)
                        End If
                    End If
                    .Add("Number of Records", _recordCount.ToString)
                End With
                If (Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Or Common.GReportName = "List Hits - Monthly Usage") Then
                    ' Monthly usage reports are exported sorted by Web URL. The clause is appended
                    ' to the shared query here and removed again in Finally, so _currentQuery
                    ' returns to its earlier text even if the export fails.
                    GridDisplayFunctions2._currentQuery &= " order by [Web URL]"
                End If
                ' Passes the export folder, the error log path, the evaluation flag with its
                ' record limit and the chosen format. Results goes in here and is later handed to
                ' EndCustomExportprocess.
                reportExporter = New Pelvera.ReportServices.Main("Pelvera's " & Common.Product._fullName, Common.Product._shortName, Common.Product._version, exportpath, _
                 Common.CommonAppDataPath & "\log\sharepointfarmreportererrorlog.txt", Common.Product._isEvaluationVersion, Common.GReportName, DateTime.Now.ToString, Results, Params, Common.Product._evalExportRecordCount, exportformat, False)

                ' The exporter runs the query itself against Common.AppDatabaseName on ServerName,
                ' using the authentication read above.
                reportExporter.ExportReportsInteractivewithSQL(Results, GridDisplayFunctions2._currentQuery, Common.AppDatabaseName, ServerName, Authmode, SqlUserName, Password, contextualmessagevarun)

                'The procedure sends generated report info to notify
                reportExporter.EndCustomExportprocess(Results)

                Results = Nothing
                reportExporter = Nothing

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ExportButton_Click()- Report service", ex.Message)
            Finally
                If (Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Or Common.GReportName = "List Hits - Monthly Usage") Then
                    ' Replace removes every occurrence of the exact clause, so this text must
                    ' match what was appended above, leading space included.
                    GridDisplayFunctions2._currentQuery = GridDisplayFunctions2._currentQuery.Replace(" order by [Web URL]", "")
                End If
            End Try

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ExportButton_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the export flow but sends the report by mail. It opens the report database, reads
    ''' the sender and recipients from the settings file, resolves the SQL credentials, counts rows,
    ''' appends the monthly ORDER BY and passes everything to Common.SendEmailUsingMailer. Only a
    ''' Success status shows a message here. The wait cursor covers the whole call and is restored
    ''' after Finally.
    ''' </summary>
    Private Sub EmailButton_Click( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs _
    ) Handles EmailButton.Click, EmailMenuItem.Click

        ' This new connection is replaced by the one OpenConnection returns. Finally closes
        ' whichever connection is held at that point.
        Dim _sqlConnection As New SqlConnection
        Dim _dt As DataTable = Nothing

        Dim mailFrom As String = ""
        Dim mailTo As String = ""
        Dim _exportDirectoryPath As String = Path.Combine(Common.CommonAppDataPath, "Export")
        Dim _directoryForLog As String = Path.Combine(Common.CommonAppDataPath, "log\sharepointfarmreportererrorlog.txt")
        ' Starts as ReportDuplicated. If the mailer is never reached, the status is never Success,
        ' so no message is shown.
        Dim _status As Common.EmailStatus = Common.EmailStatus.ReportDuplicated

        Me.Cursor = Cursors.WaitCursor

        Try

            _sqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "ExportButton_Click")

            If _sqlConnection IsNot Nothing AndAlso _sqlConnection.State = ConnectionState.Open Then

                'Load e-mail settings
                Dim databaseType As String = ""
                Dim serverName As String = ""
                Dim authenticationMode As String = ""
                Dim profileName As String = ""
                Dim rowLimit As String = ""
                Dim schemaName As String = ""
                Dim exportFilePath As String = ""
                Dim browseFilePath As String = ""
                Dim intervalText As String = ""
                Dim documentName As String = ""
                Dim exportTemplatePath As String = ""
                Dim truncationInterval As Integer = 2
                Dim lastRunTime As DateTime = #12:00:00 PM#
                Dim truncationDisabled As Boolean = False
                Dim columns As String = ""
                Dim columnWidths As String = ""
                Dim checkBoxes As String = ""

                ' The two positions that the other settings readers call exportName and
                ' defaultSchema are received here as mailFrom and mailTo, so the e-mail addresses
                ' come from those positions of the settings file.
                Common.GetServerSettingsfromXML(databaseType, serverName, authenticationMode, profileName, rowLimit, schemaName, exportFilePath, browseFilePath, intervalText, documentName, exportTemplatePath, truncationInterval, lastRunTime, truncationDisabled, mailFrom, mailTo, columns, columnWidths, checkBoxes)

                ' The report group is passed to the mailer as the report's old-format name.
                Dim dbOldFormatReportName As String = GridDisplayFunctions2.GetReportGroup(Common.GReportName)

                'Load the datatable with selected server credentials to report connection
                Dim Newds As New DataSet
                Dim sqlProfileName As String = ""
                Dim Authentication As String = ""
                Dim filename As String = ""
                Dim sqlServerName As String = ""
                Dim _authenticationUserLogin As String = ""
                Dim _authenticationPassword As String = ""
                Dim contextualMessage As String = ""
                Dim Authmode As mGlob.AuthenticationMode
                Dim serverParameters As New DataTable("ServerParameters")

                serverParameters.Columns.Add("Server Name")
                serverParameters.Columns.Add("Authentication Mode")
                serverParameters.Columns.Add("Username")

                Newds.Tables.Add(serverParameters)
                filename = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml"

                'Load the XML to dataset and table
                If System.IO.File.Exists(filename) Then
                    Newds.ReadXml(filename)
                    serverParameters = Newds.Tables("ServerParameters")
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "XML file " & filename & " is not available and Database connection cannot be established.")
                End If

                If (Not serverParameters Is Nothing) AndAlso serverParameters.Rows.Count > 0 Then
                    sqlServerName = CStr(serverParameters.Rows(0)("Server Name"))
                    Authentication = CStr(serverParameters.Rows(0)("Authentication Mode"))
                    sqlProfileName = CStr(serverParameters.Rows(0)("Username"))

                    If Authentication = "SQL Authentication" Then
                        Authmode = mGlob.AuthenticationMode.SqlServerAuthentication
                        If ProfileManagerClass.IsProfileExists(sqlProfileName) Then

                            Dim Netcredential As System.Net.NetworkCredential
                            Netcredential = ProfileManagerClass.GetNetworkCredential(sqlProfileName)

                            _authenticationUserLogin = Netcredential.UserName
                            _authenticationPassword = Netcredential.Password

                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "Stored profile for the username '" & sqlProfileName & "' not available.")
                        End If
                    End If
                End If

                'Retrieve number of rows and appropriate filter from report DB
                Try

                    Dim Fullquery As String = ""

                    Dim tablename As Object
                    tablename = DataTableOperations.GetTableName(Common.GReportCategory, Common.GReportName)
                    Dim command As New SqlCommand(Fullquery, _sqlConnection)

                    Call CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)

                    If (Common.GReportName = "List Hits" Or Common.GReportName = "Page Hits" Or Common.GReportName = "Site Visitors" Or Common.GReportName = "Site Hits Summary") And (Common.IISLogBasedUsageReport) Then
                        GridDisplayFunctions2._currentQuery = GridDisplayFunctions2._currentQuery.Replace("[Last 31 day hits],", "")
                    End If

                    Fullquery = "SELECT COUNT(*) as uniquecount FROM (" & GridDisplayFunctions2._currentQuery & " ) as Reccount"
                    ' Common.filterString is appended after the closing alias, so it must be valid
                    ' there. For example " WHERE x=1" gives "SELECT COUNT(*) ... ) as Reccount
                    ' WHERE x=1".
                    If Common.filterString IsNot Nothing Then
                        Fullquery = Fullquery & Common.filterString
                    End If
                    command.CommandText = Fullquery
                    _recordCount = CInt(command.ExecuteScalar())
                    If _recordCount = 0 Then
                        contextualMessage = ReportAnalyzer.GetContextualMessageForNoRecords(Common.GReportName)
                    End If
                    If Common.Product._isEvaluationVersion And _recordCount > 10 Then
                        _recordCount = 10
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Exportbutton_click()", "Calculate Record count- " & ex.Message)
                End Try

                'Monthly usage reports are sorted by URL
                If (Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Or Common.GReportName = "List Hits - Monthly Usage") Then
                    GridDisplayFunctions2._currentQuery &= " order by [Web URL]"
                End If

                ' Passes the row count, query and credentials gathered above along with the report
                ' description and date range. Start and end dates go in as .Date, so their times
                ' are dropped.
                _status = Common.SendEmailUsingMailer(False, _directoryForLog, Common.Product._isEvaluationVersion, Common.Product._evalExportRecordCount, Environment.MachineName, Common.GReportCategory, dbOldFormatReportName, Common.GReportName, Common.GReportName, Common.GReportScope, Common.GReportURL, "", "", Common.GReportName, Common.ReportDays, Common.CollectDataFor, Common.ReportStartDate.Date, Common.ReportEndDate.Date, mailFrom, mailTo, "", "", "", "", _exportDirectoryPath, False, _recordCount, GridDisplayFunctions2._currentQuery, Authmode, Common.AppDatabaseName, sqlServerName, _authenticationUserLogin, _authenticationPassword, contextualMessage, Common.GReportName, Common.GReportMetadataFormat, Common.GReportViewName, Common.GReportUserName)
                Select Case _status

                    Case Common.EmailStatus.Success
                        MessageBox.Show("Report e-mailed successfully.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Case Common.EmailStatus.AttachmentExist

                    Case Common.EmailStatus.ReportDuplicated

                    Case Common.EmailStatus.AttachmentSizeExceed

                    Case Common.EmailStatus.MaximumRecipientExceed

                End Select

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ExportButton_Click()", ex.Message)
        Finally
            ' The monthly ORDER BY is removed on every exit, errors included, so the next count
            ' query can still wrap _currentQuery as a derived table.
            If (Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Or Common.GReportName = "List Hits - Monthly Usage") Then
                GridDisplayFunctions2._currentQuery = GridDisplayFunctions2._currentQuery.Replace(" order by [Web URL]", "")
            End If
            If _dt IsNot Nothing Then
                _dt = Nothing
            End If
            If _sqlConnection IsNot Nothing Then
                _sqlConnection.Close()
                _sqlConnection = Nothing
            End If

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Opens the custom view dialog. On OK it rebuilds the active report's query and binds it:
    ''' SiteReportForm.BuildQuery gets False and BindGrid gets True, and ListReportForm.BuildQuery
    ''' gets False twice, which differs from the cleared-filter path of FilterButton_Click.
    ''' </summary>
    Private Sub CustomizeButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles CustomizeButton.Click, CustomViewMenuItem.Click, CustomViewStatusButton.Click

        On Error GoTo L0
        If CustomizeButton.Enabled Then
            Dim cd As CustomViewForm
            Dim reportQuery As String
            If Not System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                MessageBox.Show(SettingsMissingMessage, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else

                Me.Cursor = Cursors.WaitCursor

                'Displaying the column setup form
                cd = New CustomViewForm()
                cd.ShowDialog()

                'Cursor back to normal
                Me.Cursor = Cursors.Default

                If cd.DialogResult = System.Windows.Forms.DialogResult.OK Then

                    'Refresh the view after customization
                    If ActiveMdiChild IsNot Nothing Then
                        If ActiveMdiChild.Name = "WebApplicationForm" Then

                            reportQuery = _webAppForm.BuildQuery()
                            _webAppForm.BindGrid(reportQuery)

                        ElseIf ActiveMdiChild.Name = "SiteForm" Then

                            reportQuery = _siteForm.BuildQuery(False)
                            _siteForm.BindGrid(reportQuery, True)

                        ElseIf ActiveMdiChild.Name = "ListForm" Then

                            reportQuery = _listForm.BuildQuery(False, False)
                            _listForm.FillGrid(reportQuery)

                        End If
                    End If

                End If

            End If

        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CustomizeButton_Click()", Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Sets Common.IsCustomReportButtonClicked before anything else. It shows SettingsDialog when
    ''' the settings file is missing or holds no authentication mode, then opens the progress form
    ''' only if the file exists by that point. A file that exists but still has no mode after the
    ''' dialog does not stop the progress form.
    ''' </summary>
    Private Sub CustomReportsButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
        ) Handles CustomReportsButton.Click, CustomReportsToolStripMenuItem.Click

        Dim customReports As ProgressForm
        Dim showSettings As Boolean = False
        Try
            customReports = New ProgressForm()
            Common.IsCustomReportButtonClicked = True
            If Not System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CustomReportsButton_Click()", "XML file ServerSettings.xml is not available")
                showSettings = True
            Else
                Dim authenticationMode As String = ""
                Dim databaseType As String = ""
                Dim serverName As String = ""
                Dim profileName As String = ""
                Dim rowLimit As String = ""
                Dim schemaName As String = ""
                Dim exportFilePath As String = ""
                Dim browseFilePath As String = ""
                Dim intervalText As String = ""
                Dim documentName As String = ""
                Dim exportTemplatePath As String = ""
                Dim truncationInterval As Integer = 2
                Dim lastRunTime As DateTime = DateTime.MinValue
                Dim truncationDisabled As Boolean = False
                Dim exportName As String = ""
                Dim defaultSchema As String = ""
                Dim columns As String = ""
                Dim columnWidths As String = ""
                Dim checkBoxes As String = ""
                Common.GetServerSettingsfromXML(databaseType, serverName, authenticationMode, profileName, rowLimit, schemaName, exportFilePath, browseFilePath, intervalText, documentName, exportTemplatePath, truncationInterval, lastRunTime, truncationDisabled, exportName, defaultSchema, columns, columnWidths, checkBoxes)
                If authenticationMode = "" Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CustomReportsButton_Click()", "SQL settings not set in XML file ServerSettings.xml")
                    showSettings = True
                End If
            End If
            If showSettings Then
                Dim settings As New SettingsDialog("")
                settings.ShowDialog()
            End If
            ' The file is checked again because the settings dialog above may have just created
            ' it.
            If System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                customReports.ShowDialog()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CustomReportsButton_Click()", ex.Message)
        Finally
            If customReports IsNot Nothing Then
                customReports = Nothing
            End If
        End Try
    End Sub

    Private Sub QuickReportsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles QuickReportsMenuItem.Click
        ValidateQuickReportLaunch()
    End Sub

    ''' <summary>
    ''' The Task Manager menu item and the toolbar button both open MainForm3, or bring it forward
    ''' if it is already visible.
    ''' </summary>
    Private Sub TaskManagerMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TaskManagerMenuItem.Click, TaskManagerToolButton.Click
        ValidatePowerReportsLaunch()
    End Sub

    Private Sub PELMEDORSettingsMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PELMEDORSettingsMenu.Click
        Dim settings As New SettingsDialog("")
        settings.ShowDialog()
    End Sub

    Private Sub ShowTaskStatusMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowTaskStatusMenu.Click
        'Open task status form
        Dim taskStatusForm As New TaskStatusForm()
        taskStatusForm.ShowRecentTasksSummary(True)
        ' The form is disposed as soon as ShowRecentTasksSummary returns, so that call must finish
        ' its display before returning.
        taskStatusForm.Dispose()
        taskStatusForm = Nothing
    End Sub

    ''' <summary>
    ''' Flips the check mark on each click. MainForm_Load sets it checked at startup.
    ''' </summary>
    Private Sub ErrorAlertMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ErrorAlertMenuItem.Click
        If ErrorAlertMenuItem.Checked Then
            ErrorAlertMenuItem.Checked = False
        Else
            ErrorAlertMenuItem.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Acts only when MainForm3 is visible and its actions pane hidden. It docks the navigation
    ''' panel to the left, shows the pane and disables both menu entries so the pane cannot be shown
    ''' twice.
    ''' </summary>
    Private Sub ShowActionsPaneToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowActionsPaneToolStripMenuItem.Click, ShowActionsPaneMenuItem.Click
        Try
            If My.Forms.MainForm3.Visible AndAlso Not My.Forms.MainForm3.ActionsPane.Visible Then
                My.Forms.MainForm3.NavigationPanel.Dock = DockStyle.Left
                My.Forms.MainForm3.ActionsPane.Visible = True
                ShowActionsPaneMenuItem.Enabled = False
                ShowActionsPaneToolStripMenuItem.Enabled = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("mainForm", "ShowActionsPaneToolStripMenuItem_Click()", ex.Message)
        End Try
    End Sub

    Private Sub ExitMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitMenuItem.Click
        ' Closing the main window ends the application: FormClosing asks about truncation (Cancel
        ' keeps the application running) and FormClosed runs the closing functions. Mono's
        ' Application.Exit raises no FormClosed, so the window is closed instead.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Passes False, where the startup license check passes True.
    ''' </summary>
    Private Sub AboutMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AboutMenuItem.Click
        Common.ShowAboutDialog(Me, Me.AboutImage.Image, False)
    End Sub

    Private Sub ContentsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContentsMenuItem.Click
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\sharepointfarmreporter.chm") Then
            Help.ShowHelp(Me, My.Application.Info.DirectoryPath & "\sharepointfarmreporter.chm")
        Else
            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, AppRuntimeHelpers.ApplicationTitle)
        End If
    End Sub

    Private Sub PELMEDORErrorLogFileMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PELMEDORErrorLogFileMenuItem.Click
        Dim logFilePath As String = ""
        logFilePath = Common.CommonAppDataPath & "\Log\SharePointFarmReporterErrorLog.txt"
        If System.IO.File.Exists(logFilePath) Then
            ' Process.Start on a .txt path opens the file with the program associated with that
            ' file type.
            Process.Start(logFilePath)
        Else
            MsgBox("Unable to find the SharePoint Farm Reporter error log file.", MsgBoxStyle.Exclamation, AppRuntimeHelpers.ApplicationTitle)
        End If
    End Sub

    ''' <summary>
    ''' Loads the stored interval and disabled flag into DatabaseTruncationDialog, using 2 and False
    ''' when the settings file is missing. On OK it writes them back with the last run time reset to
    ''' 1/1/1111. DoMainformClosingFunctions then treats truncation as due at the next close, unless
    ''' the user answers No or truncation is disabled.
    ''' </summary>
    Private Sub ApplicationDatabaseTruncationMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ApplicationDatabaseTruncationMenu.Click
        Dim truncationInterval As Integer
        Dim isTruncationDisabled As Boolean
        Dim truncationDialog As New DatabaseTruncationDialog
        truncationInterval = 2
        isTruncationDisabled = False
        Try
            If System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                Dim databaseType As String = ""
                Dim serverName As String = ""
                Dim authenticationMode As String = ""
                Dim profileName As String = ""
                Dim rowLimit As String = ""
                Dim schemaName As String = ""
                Dim exportFilePath As String = ""
                Dim browseFilePath As String = ""
                Dim intervalText As String = ""
                Dim documentName As String = ""
                Dim exportTemplatePath As String = ""
                ' The 1/1/1111 date is built with Common.FormatDateTime here, while
                ' DoMainformClosingFunctions compares against New Date(1111, 1, 1). Both must
                ' yield the same date for the check there to match.
                Dim lastRunTime As DateTime = Common.FormatDateTime("1/1/1111")
                Dim exportName As String = ""
                Dim defaultSchema As String = ""
                Dim columns As String = ""
                Dim columnWidths As String = ""
                Dim checkBoxes As String = ""
                Common.GetServerSettingsfromXML(databaseType, serverName, authenticationMode, profileName, rowLimit, schemaName, exportFilePath, browseFilePath, intervalText, documentName, exportTemplatePath, truncationInterval, lastRunTime, isTruncationDisabled, exportName, defaultSchema, columns, columnWidths, checkBoxes)
                ' DaysSinceLastTruncation carries the configured interval, not a count of elapsed
                ' days.
                truncationDialog.DaysSinceLastTruncation = truncationInterval
                truncationDialog.IsTruncationDisabled = isTruncationDisabled
            End If
            If truncationDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                truncationInterval = truncationDialog.DaysSinceLastTruncation
                isTruncationDisabled = truncationDialog.IsTruncationDisabled
                Common.WriteServerSettingsintoXML("", GridDisplayFunctions2.StatusUpdater, 4, "", "", "", "", "", "", "", "", "", "", truncationInterval, Common.FormatDateTime("1/1/1111"), isTruncationDisabled, "", "", "", "", "")
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainFrom", "DatabaseTruncationMenu_Click", ex.Message)
        Finally
            truncationDialog.Dispose()
            truncationDialog = Nothing
        End Try
    End Sub

#End Region

#Region " Launch Quick Reports "

    ''' <summary>
    ''' Clears the current report selection when no child is open, or when the only child is the
    ''' task manager (name PRTASKMANAGER, compared trimmed and in upper case). With valid server
    ''' settings it then makes sure the database and common tables exist and runs the wizard.
    ''' Otherwise ValidateSQLServerSettings has already shown the settings dialog, and no wizard
    ''' opens.
    ''' </summary>
    Private Sub ValidateQuickReportLaunch()
        Try
            If MdiChildren.Length = 1 Then
                If ActiveMdiChild IsNot Nothing Then
                    If UCase(Trim(ActiveMdiChild.Name)) = "PRTASKMANAGER" Then
                        Common.GReportName = ""
                        Common.GReportScope = ""
                        Common.GReportURL = ""
                        Common.GSelectedReportNode = Nothing
                    End If
                End If
            ElseIf MdiChildren.Length = 0 Then
                Common.GReportName = ""
                Common.GReportScope = ""
                Common.GReportURL = ""
                Common.GSelectedReportNode = Nothing
            End If
            If ValidateSQLServerSettings() Then
                Dim dataoperations As New DataTableOperations
                dataoperations.CheckAndCreateDatabaseAndCommonTables(Common.AppDatabaseName, False, "")
                dataoperations = Nothing
                LoadQuickReportsWizard()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ValidateQuickReportLaunch()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The first time, it makes MainForm3 an MDI child of this form and shows it after settings
    ''' validation; later calls bring it forward. The row-count label is cleared in both cases.
    ''' MdiParent and WindowState are set even when validation fails and the form stays hidden.
    ''' </summary>
    Private Sub ValidatePowerReportsLaunch()
        Try
            LblQuickReportsRowCount.Text = ""
            If Not My.Forms.MainForm3.Visible Then
                My.Forms.MainForm3.MdiParent = Me
                My.Forms.MainForm3.WindowState = FormWindowState.Normal
                If ValidateSQLServerSettings() Then
                    My.Forms.MainForm3.Show()
                End If
            Else
                My.Forms.MainForm3.Activate()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ValidatePowerReportsLaunch()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True at once when the settings file exists with Windows Authentication, or with SQL
    ''' Authentication and an existing stored profile. Otherwise it shows SettingsDialog once and
    ''' reads the file again, and this second check also requires a server name, which the first
    ''' does not. Exceptions are logged and give False.
    ''' </summary>
    Private Function ValidateSQLServerSettings() As Boolean
        Try
            Dim serverName As String = ""
            Dim authenticationMode As String = ""
            Dim profileName As String = ""
            Dim showSettings As Boolean = False
            Dim databaseType As String = ""
            Dim rowLimit As String = ""
            Dim schemaName As String = ""
            Dim exportFilePath As String = ""
            Dim browseFilePath As String = ""
            Dim intervalText As String = ""
            Dim documentName As String = ""
            Dim exportTemplatePath As String = ""
            Dim truncationInterval As Integer = 2
            Dim lastRunTime As DateTime = DateTime.MinValue
            Dim truncationDisabled As Boolean = False
            Dim exportName As String = ""
            Dim defaultSchema As String = ""
            Dim columns As String = ""
            Dim columnWidths As String = ""
            Dim checkBoxes As String = ""
            Common.GetServerSettingsfromXML(databaseType, serverName, authenticationMode, profileName, rowLimit, schemaName, exportFilePath, browseFilePath, intervalText, documentName, exportTemplatePath, truncationInterval, lastRunTime, truncationDisabled, exportName, defaultSchema, columns, columnWidths, checkBoxes)
            If System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                If authenticationMode = "" Then
                    showSettings = True
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ValidateSQLServerSettings()", "SQL settings not set in XML file ServerSettings.xml")
                End If
            Else
                showSettings = True
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ValidateSQLServerSettings()", "XML file ServerSettings.xml is not available")
            End If
            If Not showSettings Then
                If authenticationMode = "Windows Authentication" OrElse (authenticationMode = "SQL Authentication" AndAlso ProfileManagerClass.IsProfileExists(profileName)) Then
                    Return True
                End If
                ' Reached when a mode is stored but not accepted: an unknown mode string, or SQL
                ' Authentication whose profile is missing. Both cases log this same message.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ValidateSQLServerSettings()", "Windows stored profile not found for username " & profileName)
            End If
            Dim settings As New SettingsDialog("")
            settings.ShowDialog()
            If System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                ' Outputs are cleared before the file is read again, so values from the first read
                ' cannot leak into the second check.
                serverName = ""
                authenticationMode = ""
                profileName = ""
                databaseType = ""
                rowLimit = ""
                schemaName = ""
                exportFilePath = ""
                browseFilePath = ""
                intervalText = ""
                documentName = ""
                exportTemplatePath = ""
                truncationInterval = 2
                lastRunTime = DateTime.MinValue
                truncationDisabled = False
                exportName = ""
                defaultSchema = ""
                columns = ""
                columnWidths = ""
                checkBoxes = ""
                Common.GetServerSettingsfromXML(databaseType, serverName, authenticationMode, profileName, rowLimit, schemaName, exportFilePath, browseFilePath, intervalText, documentName, exportTemplatePath, truncationInterval, lastRunTime, truncationDisabled, exportName, defaultSchema, columns, columnWidths, checkBoxes)
                If Not String.IsNullOrEmpty(serverName) Then
                    If authenticationMode = "Windows Authentication" OrElse (authenticationMode = "SQL Authentication" AndAlso ProfileManagerClass.IsProfileExists(profileName)) Then
                        Return True
                    End If
                    Return False
                End If
                Return False
            End If
            Return False
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ValidateSQLServerSettings()", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs the wizard modally. When a report is chosen, it prepares the report's working tables
    ''' and opens the matching report form as an MDI child. A report that differs from the previous
    ''' one has the old report's table and pre-calculated tables dropped and a new table created,
    ''' while choosing the same report reuses the existing tables. Cancel leaves
    ''' _wizardSelectedReports as Nothing, and if no child is open the report controls are then
    ''' disabled.
    ''' </summary>
    Private Sub LoadQuickReportsWizard()
        On Error GoTo L0
        Dim _sqlConnection As SqlConnection
        Dim createReportTable As Boolean = False

        'Loading Quick Reports UI
        Using quickReports As New ReportWizardForm

            'set _wizardSelectedReports nothing so that the list box will not preselect with previous selections
            _wizardSelectedReports = Nothing

            'Return the selected values and actions for quick report
            If quickReports.ShowDialog() <> System.Windows.Forms.DialogResult.Cancel Then

                'Clone _wizardSelectedReports with the user selected values 
                _wizardSelectedReports = CType(quickReports.SelectedOptions().Clone(), TreeNodeData)

            End If
        End Using

        'if user selected a report
        If _wizardSelectedReports IsNot Nothing Then

            ' One connection serves the drop and create calls below. It is closed before the
            ' report form opens.
            _sqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "LoadQuickReportsWizard()")

            'Get the table name from the newly selected option and compare with the previously selected option, if different then drop the previously selected tables first
            _selectedWORTableName = CStr(DataTableOperations.GetTableName(_wizardSelectedReports.GetReportCategory(), _wizardSelectedReports.GetReportName()))

            ' The first report of the session, or a report different from the previous one,
            ' gets its table created. Choosing the same report again reuses the existing
            ' tables. createReportTable is True exactly when the table has to be created.
            If Not String.IsNullOrEmpty(_prevReport) Then
                ' Report names are compared, not table names, so a report reopened under the same
                ' name with another URL or view keeps its existing tables.
                If Not (_prevReport = _wizardSelectedReports.GetReportName()) Then

                    'Drops the created table of the previous report
                    DataTableOperations.DropRequestedTable(_sqlConnection, _createdWORTableName)

                    'Drops the pre-calculated tables when selected report in Quick Reports wizard is changed.
                    If _prevReport = "Site Hits Summary" Then

                        ' Each pre-calculated table is dropped only if it exists. The shutdown
                        ' path in DoMainformClosingFunctions drops without this check.
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "SiteUsageTempTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "SiteUsageTempTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If
                    ElseIf _prevReport = "Web Parts Utilization" Then

                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "WebPagesTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "WebPagesTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "WebPartsTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "WebPartsTable" & Common.TaskTableName)
                        End If

                    ElseIf _prevReport = "Site Usage Summary" Or _prevReport = "Site Visitors" Then

                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If
                    ElseIf _prevReport = "Page Hits" Then
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If
                    ElseIf _prevReport = "List Hits" Then

                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If

                    ElseIf _prevReport = "Page Hits - Monthly Usage" Or _prevReport = "Site Hits Summary - Monthly Usage" Or _prevReport = "Site Visitors - Monthly Usage" Or _prevReport = "List Hits - Monthly Usage" Then

                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If

                    End If

                    createReportTable = True
                End If
            Else
                createReportTable = True
            End If

            'Creating the pre-calculated table of the selected report
            If createReportTable Then
                ' The table is created from the selection's name, category, table name, URL, view
                ' name and metadata format.
                DataTableOperations.CreateRequestedDatabaseTable(_sqlConnection, _wizardSelectedReports.GetReportName(), _wizardSelectedReports.GetReportCategory(), _selectedWORTableName, _wizardSelectedReports.ReportUrl, _wizardSelectedReports.ViewName, _wizardSelectedReports.MetadataFormat)
            End If

            If _sqlConnection IsNot Nothing Then
                If _sqlConnection.State = ConnectionState.Open Then
                    _sqlConnection.Close()
                    _sqlConnection = Nothing
                End If
            End If

            ' Recorded after creation, so the next change of report, or the shutdown, drops
            ' exactly the table made here.
            _prevReport = _wizardSelectedReports.GetReportName()
            _createdWORTableName = _selectedWORTableName

            ' DoEvents lets pending window messages, such as repainting after the wizard closed,
            ' run before the active child is closed and the new form shown.
            System.Windows.Forms.Application.DoEvents()
            ' Categories are accepted in upper case and title case, as in RefreshButton_Click. In
            ' each branch the active child is closed first unless it is the task manager.
            If _wizardSelectedReports.GetReportCategory() = "WEBAPPLICATION" Or _wizardSelectedReports.GetReportCategory() = "Web Application" Then

                If ActiveMdiChild IsNot Nothing Then
                    If UCase(Trim(ActiveMdiChild.Name)) <> "PRTASKMANAGER" Then
                        ActiveMdiChild.Close()
                    End If
                End If

                ' Each report gets a new form instance in this field, so the toolbar handlers act
                ' on the form just opened.
                _webAppForm = New WebApplicationReportForm()
                _webAppForm.ReportSettings = _wizardSelectedReports
                'Setting the MdiParent to MainForm
                _webAppForm.MdiParent = Me
                'Showing webApplication Form
                _webAppForm.Show()
            ElseIf _wizardSelectedReports.GetReportCategory() = "SITE" Or _wizardSelectedReports.GetReportCategory() = "Site" Then

                If ActiveMdiChild IsNot Nothing Then
                    If UCase(Trim(ActiveMdiChild.Name)) <> "PRTASKMANAGER" Then
                        ActiveMdiChild.Close()
                    End If
                End If

                'Creating Site Object
                _siteForm = New SiteReportForm()

                'Obtaining the step return object
                _siteForm.Settings = _wizardSelectedReports

                'Setting the MdiParent to us
                _siteForm.MdiParent = Me

                'showing the site form
                _siteForm.Show()

            ElseIf _wizardSelectedReports.GetReportCategory() = "LIST" Or _wizardSelectedReports.GetReportCategory() = "List" Then

                If ActiveMdiChild IsNot Nothing Then
                    If UCase(Trim(ActiveMdiChild.Name)) <> "PRTASKMANAGER" Then
                        ActiveMdiChild.Close()
                    End If
                End If

                'Creating List Object
                _listForm = New ListReportForm()
                'Obtaining the step return object
                _listForm.Definition = _wizardSelectedReports

                'Setting the MdiParent to us
                _listForm.MdiParent = Me

                'showing the list form
                _listForm.Show()
            End If

            ' The report controls are enabled and HasOpenReport is set whenever a report was
            ' chosen, even if its category matched none of the three branches.
            GridDisplayFunctions2.SetControlsEnabled(True)
            HasOpenReport = True
        Else
            ' After a cancelled wizard, the controls keep their state while any child, such as an
            ' earlier report, is still active.
            If ActiveMdiChild Is Nothing Then
                GridDisplayFunctions2.SetControlsEnabled(False)
                HasOpenReport = False
            End If
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "LoadQuickReportsWizard()", Err.Description)
        Resume Next

    End Sub

#End Region

#Region " Task Status "

    ''' <summary>
    ''' Same call as the Task Status menu but with False, and the form is disposed right after it
    ''' returns.
    ''' </summary>
    Private Sub ShowRecentTaskStatus()

        'Open task status form
        Dim taskStatusForm As New TaskStatusForm()
        taskStatusForm.ShowRecentTasksSummary(False)
        taskStatusForm.Dispose()
        taskStatusForm = Nothing

    End Sub

#End Region

#Region "GUI related events"

    Private Sub ApplicationDatabaseTableMaintenanceMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ApplicationDatabaseTableMaintenanceMenu.Click
        Try
            Dim _database_maintainence_form As New DatabaseTablesForm
            _database_maintainence_form.ShowDialog()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainFrom", "ApplicationDatabaseTableMaintenanceMenu_Click", ex.Message)
        End Try
    End Sub

#End Region

#Region "Reload Quick Reports Wizard"

    ''' <summary>
    ''' Reopens a report for a caller that passes its own form and a new selection. It repeats the
    ''' table handling of LoadQuickReportsWizard: the previous report's tables are dropped when the
    ''' name changed and the new table is created. It then opens the matching report form. If either
    ''' argument is Nothing nothing is reloaded, and the controls are disabled when no child is
    ''' active.
    ''' </summary>
    Public Sub ReloadQuickReportsWizard(ByVal frm As Form, ByVal QuickReportWizSelOptions As TreeNodeData)
        On Error GoTo L0
        If frm IsNot Nothing AndAlso QuickReportWizSelOptions IsNot Nothing Then
            Dim _sqlConnection As SqlConnection
            Dim createReportTable As Boolean = False
            'Store the newly selected options to class level variable
            _wizardSelectedReports = CType(QuickReportWizSelOptions.Clone, TreeNodeData)
            _sqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "ReloadQuickReportsWizard()")

            'Get the table name from the newly selected option and compare with the previously selected option
            _selectedWORTableName = CStr(DataTableOperations.GetTableName(_wizardSelectedReports.GetReportCategory(), _wizardSelectedReports.GetReportName()))

            If Not String.IsNullOrEmpty(_prevReport) Then

                If Not (_prevReport = _wizardSelectedReports.GetReportName()) Then
                    'Drops the created table of the previous report
                    DataTableOperations.DropRequestedTable(_sqlConnection, _createdWORTableName)

                    'Drops the pre-calculated tables when selected report in Quick Reports wizard is changed.
                    If _prevReport = "Site Hits Summary" Then

                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "SiteUsageTempTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "SiteUsageTempTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If
                    ElseIf _prevReport = "Web Parts Utilization" Then

                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "WebPagesTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "WebPagesTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "WebPartsTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "WebPartsTable" & Common.TaskTableName)
                        End If

                    ElseIf _prevReport = "Site Usage Summary" Or _prevReport = "Site Visitors" Then

                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsersTotalHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If
                    ElseIf _prevReport = "Page Hits" Then
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If
                    ElseIf _prevReport = "List Hits" Then

                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If
                    ElseIf _prevReport = "Page Hits - Monthly Usage" Or _prevReport = "Site Hits Summary - Monthly Usage" Or _prevReport = "Site Visitors - Monthly Usage" Or _prevReport = "List Hits - Monthly Usage" Then
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "UsageHitsTable" & Common.TaskTableName, "MainForm-ReloadQuickReportsWizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "UsageHitsTable" & Common.TaskTableName)
                        End If
                        If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(_sqlConnection, "ListOfURL" & Common.TaskTableName, "MainForm-LoadQuickReportswizard") Then
                            DataTableOperations.DropRequestedTable(_sqlConnection, "ListOfURL" & Common.TaskTableName)
                        End If

                    End If

                    createReportTable = True
                End If
            Else
                createReportTable = True
            End If

            If createReportTable Then
                DataTableOperations.CreateRequestedDatabaseTable(_sqlConnection, _wizardSelectedReports.GetReportName(), _wizardSelectedReports.GetReportCategory(), _selectedWORTableName, _wizardSelectedReports.ReportUrl, _wizardSelectedReports.ViewName, _wizardSelectedReports.MetadataFormat)
            End If

            If _sqlConnection IsNot Nothing Then
                If _sqlConnection.State = ConnectionState.Open Then
                    _sqlConnection.Close()
                    _sqlConnection = Nothing
                End If
            End If

            _prevReport = _wizardSelectedReports.GetReportName()
            _createdWORTableName = _selectedWORTableName

            System.Windows.Forms.Application.DoEvents()
            ' A reference comparison: the requesting form is closed only if it is the active
            ' child, and here the task manager is not excluded.
            If ActiveMdiChild Is frm Then ActiveMdiChild.Close()
            If _wizardSelectedReports.GetReportCategory() = "WEBAPPLICATION" Or _wizardSelectedReports.GetReportCategory() = "Web Application" Then
                _webAppForm = New WebApplicationReportForm()
                _webAppForm.ReportSettings = _wizardSelectedReports
                'Setting the MdiParent to MainForm
                _webAppForm.MdiParent = Me
                'Showing webApplication Form
                _webAppForm.Show()
            ElseIf _wizardSelectedReports.GetReportCategory() = "SITE" Or _wizardSelectedReports.GetReportCategory() = "Site" Then

                'Creating Site Object
                _siteForm = New SiteReportForm()

                'Obtaining the step return object
                _siteForm.Settings = _wizardSelectedReports

                'Setting the MdiParent to us
                _siteForm.MdiParent = Me

                'showing the site form
                _siteForm.Show()

            ElseIf _wizardSelectedReports.GetReportCategory() = "LIST" Or _wizardSelectedReports.GetReportCategory() = "List" Then

                'Creating List Object
                _listForm = New ListReportForm()
                'Obtaining the step return object
                _listForm.Definition = _wizardSelectedReports

                'Setting the MdiParent to us
                _listForm.MdiParent = Me

                'showing the list form
                _listForm.Show()
            End If

            GridDisplayFunctions2.SetControlsEnabled(True)
            HasOpenReport = True
        Else
            If ActiveMdiChild Is Nothing Then
                GridDisplayFunctions2.SetControlsEnabled(False)
                HasOpenReport = False
            End If
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "ReloadQuickReportsWizard()", Err.Description)
        Resume Next

    End Sub

#End Region

#Region " Arrange MDI Children "

    ''' <summary>
    ''' Cascade, TileVertical and TileHorizontal are the standard Windows Forms MDI layouts, applied
    ''' to this form's open children.
    ''' </summary>
    Private Sub CascadeToolStripMenuItem_Click( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs _
    )
        LayoutMdi(MdiLayout.Cascade)
    End Sub

    Private Sub TileVerticalToolStripMenuItem_Click( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs _
    )
        LayoutMdi(MdiLayout.TileVertical)
    End Sub

    Private Sub TileHorizontalToolStripMenuItem_Click( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs _
    )
        LayoutMdi(MdiLayout.TileHorizontal)
    End Sub

#End Region

End Class
