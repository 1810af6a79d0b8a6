' Runs one scheduled reporting task in a status window. Load checks that a run is allowed, Shown
' starts a single worker thread, and the worker loads the task's reports, collects data for each
' through a category collector, exports it, records the outcome in TaskHistory.xml and then asks
' the application to exit. Progress, report names and cancel requests reach the form through
' events on eventSource, which CollectData repoints to each collector in turn. Run state lives in
' shared ReportScheduler members and in the IsDataCollectionCanceled flag; the Cancel button and
' the cancel event set that flag, and CollectData reads it before each report. History rows of one
' run are matched by task name, start time and end time, and rows still in progress carry
' NoDateValue as their end time.
Imports System.Threading
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Security
Imports System.ComponentModel
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.PELMEDOR.Data
Imports Pelvera.PELMEDOR.DataTableOperations

Public Class TaskRunnerForm

#Region " Variables / Constants / Declarations / Classes / Structures "

    ''' <summary>
    ''' Declared WithEvents, so every assignment moves this form's status, marquee and cancel
    ''' handlers onto the new object. That applies whether the assignment comes through
    ''' TaskRunnerEventSource, from PrepareReportCollection creating a source, or from CollectData
    ''' taking over a collector's source.
    ''' </summary>
    Private WithEvents eventSource As TaskRunnerStatusUpdateEventSource
    Private Const MODULE_NAME As String = "TaskRunner"
    ''' <summary>
    ''' Created with False when the field is initialised. Its ProcessStart event is handled near the
    ''' end of the class, where a process named CheckSharePoint runs the SharePoint version check
    ''' again.
    ''' </summary>
    Public WithEvents ProcessStatusUpdater As Pelvera.Office.Application.UI.ProcessStatusUpdater = New Pelvera.Office.Application.UI.ProcessStatusUpdater(False)
    'ErrorLogPath Variable for ErrorLog directory Creation'
    Dim ErrorLogPath As String = ""
    Dim TaskDelivery As Object = Nothing
    ''' <summary>
    ''' Shared between methods: CollectData sets it per report from the export result, and
    ''' SaveTaskHistory reuses it when building statuses.
    ''' </summary>
    Dim continueExport As Boolean = False
    ''' <summary>
    ''' Written by the status update handler and read by CollectData for the task details update.
    ''' </summary>
    Dim lastReportName As String = ""
    ''' <summary>
    ''' The worker thread runs RunScheduledTask. A Thread object can be started only once, so
    ''' this form runs exactly one task; a second Start raises ThreadStateException.
    ''' </summary>
    Dim thDataCollection As New Thread(AddressOf RunScheduledTask)
    ''' <summary>
    ''' Bound to TaskRunnerCancelEventButtonMarquee and only ever passed to Invoke. This way the
    ''' Enabled state of the Cancel button is changed on the thread that owns the form, even when
    ''' the request is raised from the worker.
    ''' </summary>
    Dim CancelCallBackFunction As New EnableDelegate(AddressOf TaskRunnerCancelEventButtonMarquee)
    Dim cancelReceived As Boolean = False
    ''' <summary>
    ''' Called directly from the Finally block of RunScheduledTask, not through Invoke, so
    ''' ExitApplication runs on the worker thread rather than on the form's thread.
    ''' </summary>
    Dim ExitCallBack As New ExitDelegate(AddressOf ExitApplication)
    Private Delegate Sub ExitDelegate()
    ''' <summary>
    ''' Used with ReportProgressBar.Invoke in the marquee handler, so the bar's style can be
    ''' switched whichever thread raises the event.
    ''' </summary>
    Private Delegate Sub ProgressStyleDelegate(ByVal style As ProgressBarStyle)
    Private Delegate Sub EnableDelegate(ByVal bEnabled As Boolean)

#End Region

#Region " Constructors "

    Public Sub New()

        Call InitializeComponent()

        ' ServicePointManager is process-wide. This callback therefore decides certificate
        ' acceptance for every later HTTPS request the process makes through that API, not only
        ' for requests made by this form.
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf Pelvera.PELMEDOR.CommonFunctions.SSLValidationResultCallback)

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Because eventSource is WithEvents, setting it wires this form's handlers to the given
    ''' source. If it is never set, PrepareReportCollection and CollectData create one.
    ''' </summary>
    Public WriteOnly Property TaskRunnerEventSource As TaskRunnerStatusUpdateEventSource
        Set(value As TaskRunnerStatusUpdateEventSource)
            eventSource = value
        End Set
    End Property

#End Region

#Region " Events "

    Private Sub TaskRunner_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Refresh()
            ' IsExportRunning decides whether this window does any work. When it is False the form
            ' closes and disposes itself at once, and OnShown returns before any worker is created
            ' or started.
            If ReportScheduler.IsExportRunning Then
                StartTimeLabel.Text = "Start Time : " & DateAndTime.Now.ToLongDateString & " " & DateAndTime.Now.ToLongTimeString
                Me.Text = "SharePoint Farm Reporter - Task Status of '" & ReportScheduler.TaskName & "'"
                ' PrepareRun is called before the worker exists, so what it sets up is in place
                ' when RunScheduledTask starts.
                ReportScheduler.PrepareRun()
                ' The report bar runs as a marquee until a collector reports a percentage or
                ' changes its style through the marquee event. The overall bar stays in block
                ' style and moves forward once per finished report.
                ReportProgressBar.Style = ProgressBarStyle.Marquee
                ReportProgressBar.MarqueeAnimationSpeed = 60
                OverallProgressBar.Style = ProgressBarStyle.Blocks
            Else
                Close()
                Dispose()
            End If
        Catch ex As Exception
            ' A failure while preparing is only logged. The form stays open, and OnShown still
            ' checks IsExportRunning before it starts the worker.
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "TaskRunner_Load()", ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)

        Try

            ' Load closes the form when no run is allowed (an expired licence, for one); Mono
            ' still raises Shown then, and no worker may start.
            If Not ReportScheduler.IsExportRunning Then Return

            ' Start the data collection thread once the form is shown.
            thDataCollection.Name = "PELMEDORTaskRunnerProcess"
            ' The thread name identifies the worker in debuggers and thread listings. AboveNormal
            ' priority gives collection precedence over normal-priority threads of the machine
            ' when the scheduler picks what to run.
            thDataCollection.Priority = ThreadPriority.AboveNormal
            thDataCollection.Start()
            ' The execution stopwatch starts right after the worker, and ElapsedTimer_Tick reads
            ' it for the elapsed-time label. Both exit paths stop it before the application exits.
            ReportScheduler.ExecutionTimer.Start()

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "OnShown", ex.Message)

        Finally
            ' The base call is in Finally so that the Shown event reaches its subscribers even
            ' when starting the worker threw.
            MyBase.OnShown(e)

        End Try

    End Sub

    ''' <summary>
    ''' Reached from the Cancel button, the window's close box and Application.Exit. While the
    ''' worker runs, it is suspended during the confirmation prompt so that it makes no progress
    ''' while the user decides. Every path out of the prompt resumes it again.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        'Handle Exiting The Form During Data Collection Process

        'If the background thread is running then confirm whether or not
        'to quit the application

        If Not thDataCollection.IsAlive OrElse Thread.CurrentThread Is thDataCollection Then
            ' No worker running means nothing to protect, so the close goes ahead without a
            ' prompt. The same holds when the worker itself ends the application through
            ' ExitApplication: it must not suspend itself.
            Return

        Else
            'pause the ongoing process
            thDataCollection.Suspend()
        End If

        Dim bConfirmClose As Boolean = False

        ' MessageBox.Show returns a DialogResult. The cast to MsgBoxResult keeps the comparison
        ' below valid because both enumerations give Yes the same underlying value.
        Dim question As MsgBoxResult = CType(MessageBox.Show("This action will terminate the data collection process." & vbCrLf & vbCrLf & "Are you sure you want to proceed?", "SharePoint Farm Reporter Task Runner", MessageBoxButtons.YesNo, MessageBoxIcon.Question), MsgBoxResult)
        If question = MsgBoxResult.Yes Then
            bConfirmClose = True
        End If

        ' AndAlso means CanCancel runs only after a Yes answer. CanCancel sets
        ' IsDataCollectionCanceled and raises the cancel event, then returns False in every case,
        ' so a confirmed close also reaches the Else branch. The close is held back, the worker
        ' resumes, and CollectData stops at its next per-report check, after which the worker ends
        ' the application itself. A No answer reaches the same Else branch without setting the
        ' flag.
        If bConfirmClose AndAlso CanCancel() Then

            'Reset the Status of the flag 
            IsDataCollectionCanceled = False

            'Resuming the thread back which was suspended before. Because if we didn't resume and said 
            'abort the suspend may cause problem
            thDataCollection.Resume()

            'Abort the thread
            thDataCollection.Abort()
            thDataCollection.Join()
            'Set close bit to true
            e.Cancel = False

            'Disabling the Cancel Button
            Invoke(CancelCallBackFunction, New Object() {False})
            Invoke(New EventHandler(AddressOf taskRunner_Closed))
        Else
            ' Keeping the form open lets the worker finish its current report, write the history
            ' rows and call ExitApplication, instead of being stopped part way through a report.
            e.Cancel = True

            thDataCollection.Resume()
        End If
    End Sub

    ''' <summary>
    ''' Body of the worker thread, and the order of its steps matters. The log folder is set up
    ''' before anything is logged for the run, and the version check decides whether any report is
    ''' attempted at all. Collection must come before FillCanceledReportsDetails, so that only
    ''' reports left without an export entry are marked canceled. SaveTaskHistory must run before
    ''' the shared lists are cleared, because it reads ExportedReports.
    ''' </summary>
    Private Sub RunScheduledTask()
        Try
            Refresh()

            ' An empty task name skips all the work; the Finally block below still asks the
            ' application to exit.
            If ReportScheduler.TaskName <> "" Then

                'Create the error log folder of the task
                CheckAndCreateErrorLogDirectory()

                'Clear data collected from memory
                ReportScheduler.ExportedReports.Clear()

                ' Both branches run the same version check. A print-only run differs only in
                ' making the Cancel button visible.
                ReportScheduler.IsPrintOnly = ReportScheduler.CheckPrintOnly()
                If Not ReportScheduler.IsPrintOnly Then
                    CheckSharpointVersion()
                Else
                    CancelButton.Visible = True
                    CheckSharpointVersion()
                End If

                ' IsSharePointAvailable is set by CheckSharpointVersion just above. It is True only when
                ' a non-empty version string came back.
                If ReportScheduler.IsSharePointAvailable Then

                    'Retrieve the report details of the task
                    PrepareReportCollection()

                    'CollectData() will initiate the process of collecting data for the reports selected for the task.
                    CollectData()

                    'Fill the Cancelled Reports Data
                    FillCanceledReportsDetails(False, False)

                    'Add Task History Details in the TaskHistory.xml file
                    SaveTaskHistory(False)

                    'Clear the memory by setting variable value to null
                    If ReportScheduler.ScheduledReports IsNot Nothing Then ReportScheduler.ScheduledReports = Nothing
                    ' ExportedReports and the two name lists are dropped only after
                    ' SaveTaskHistory, which reads ExportedReports, has written its rows.
                    If ReportScheduler.ExportedReports IsNot Nothing Then ReportScheduler.ExportedReports = Nothing
                    If ReportScheduler.ReportNameCounts IsNot Nothing Then ReportScheduler.ReportNameCounts = Nothing
                    If ReportScheduler.ReportNameHistory IsNot Nothing Then ReportScheduler.ReportNameHistory = Nothing

                    'Writes the Record into the Error Log File.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Scheduled task '" & ReportScheduler.TaskName & "' completed.", "", "")

                Else
                    ' Trace of this branch: ExportedReports was emptied above, so SaveTaskHistory
                    ' takes its no-report path. There it finds TaskStatus empty, sets it to
                    ' Terminated with errors. and appends one summary row that carries the run's
                    ' log file path.
                    SaveTaskHistory(False)
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "PELMEDORSchedule_Shown()", "Unable to get the SharePoint version. Ensure currently logged on user account is an Application Pool user account or a member of Administrators group in SharePoint Server and Database Server.")
                End If
            End If

        Catch ex As Exception
            ' An exception that escapes one of the steps above stops the rest of the run,
            ' including the history write, and is logged here.
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "PELMEDORSchedule_Shown()", ex.Message)

        Finally
            ' Because this sits in Finally, the application is asked to exit after every run,
            ' whether the run finished, was canceled or threw.
            ExitCallBack.Invoke()

        End Try
    End Sub

    ''' <summary>
    ''' Does the same shutdown as ExitApplication, but with the EventHandler shape, so OnClosing can
    ''' pass it to Invoke and run it on the form's thread.
    ''' </summary>
    Private Sub taskRunner_Closed(sender As Object, e As EventArgs)

        ReportScheduler.ExecutionTimer.Stop()
        Windows.Forms.Application.[Exit]()

    End Sub

    Private Sub ExitApplication()

        ' The stopwatch is stopped before Application.Exit. From then on ElapsedTimer_Tick leaves
        ' the label alone, so it keeps the run's final duration.
        ReportScheduler.ExecutionTimer.Stop()
        Windows.Forms.Application.[Exit]()
    End Sub

    ''' <summary>
    ''' Writes this run's outcome to TaskHistory.xml. With Repair False it first removes the run's
    ''' in-progress rows, then adds one finished row per exported report with LastRunEnd as end
    ''' time, or one summary row when nothing was exported. It then stamps the task status on the
    ''' rows through UpdateTaskStatus. With Repair True it writes one Running row per exported
    ''' report with NoDateValue as end time, the shape DeleteInitiallyAddedRecords removes later,
    ''' and skips the status update.
    ''' </summary>
    Public Sub SaveTaskHistory(Optional ByVal Repair As Boolean = False)

        Dim dtsTaskHistory As New DataSet
        Dim dttTaskHistory As New DataTable("TaskHistory")
        Dim drwTaskHistory As DataRow
        Dim drwUpdatedTaskHistory As DataRow
        Dim EndTime As DateTime

        Try
            ' Runs before the file is read below, so the in-progress rows it deletes from the file
            ' are not read back in and written out again.
            DeleteInitiallyAddedRecords()
            ' TaskStatus is cleared so that the report loop or the empty branch sets it afresh for
            ' this run.
            ReportScheduler.TaskStatus = ""
            'Environment.UserDomainName holds the current domain name
            'Environment.UserName holds the current user name.
            Dim strRunAsUser As String = Environment.UserDomainName & "\" & Environment.UserName
            ' LastRunEnd is set once and written into every finished row, and UpdateTaskStatus
            ' later matches on it. All finished rows of one run therefore share one end time.
            ReportScheduler.LastRunEnd = Pelvera.PELMEDOR.Common.FormatDateTime(CStr(DateTime.Now))

            dtsTaskHistory.Tables.Add(dttTaskHistory)
            ' The table is named and given its columns before ReadXml. Rows from an existing file
            ' load into it, and a first run with no file still has the columns written below.
            GetTasksHistoryFields(dttTaskHistory)

            'The File is Read only if it exist
            If File.Exists(ReportScheduler.TaskHistoryFilePath) Then

                'Read TaskHistory.xml to a new dataset
                dtsTaskHistory.ReadXml(ReportScheduler.TaskHistoryFilePath)

                'This data is read from the xml to the new dataset
                dttTaskHistory = dtsTaskHistory.Tables("TaskHistory")
            End If

            If dttTaskHistory IsNot Nothing Then
                If Not Repair Then
                    ' Each exported report becomes one finished row.
                    If ReportScheduler.ExportedReports.Count > 0 Then
                        ' One row per entry in ExportedReports. This includes the entries that
                        ' FillCanceledReportsDetails appended for reports that never ran, so every
                        ' scheduled report ends up with a row.
                        For ReportCount As Integer = 0 To ReportScheduler.ExportedReports.Count - 1
                            drwTaskHistory = dttTaskHistory.NewRow()
                            drwTaskHistory("Task Name") = ReportScheduler.TaskName
                            drwTaskHistory("Report Name") = ReportScheduler.ExportedReports(ReportCount).ReportName
                            ' Every row of the run gets the same LastRunStart. Together with the
                            ' task name it is the key that UpdateTaskStatus and both delete
                            ' methods match on.
                            drwTaskHistory("Start Time") = ReportScheduler.LastRunStart
                            drwTaskHistory("Exported Path") = ReportScheduler.ExportedReports(ReportCount).ExportedPath
                            drwTaskHistory("Exported Format") = ReportScheduler.ExportedReports(ReportCount).ExportedFormat
                            drwTaskHistory("IsDeliverReport") = ReportScheduler.ExportedReports(ReportCount).IsDeliverReport
                            drwTaskHistory("End Time") = ReportScheduler.LastRunEnd
                            drwTaskHistory("Published Path") = ReportScheduler.ExportedReports(ReportCount).PublishedPath
                            drwTaskHistory("Published Format") = ReportScheduler.ExportedReports(ReportCount).PublishedFormat
                            drwTaskHistory("Published Option") = ReportScheduler.ExportedReports(ReportCount).PublishedOption
                            drwTaskHistory("Email Outbound Address") = ReportScheduler.ExportedReports(ReportCount).EmailRecipients
                            drwTaskHistory("Email Attachment Format") = ReportScheduler.ExportedReports(ReportCount).AttachmentFormat
                            drwTaskHistory("Log File Path") = ReportScheduler.ExportedReports(ReportCount).LogFilePath
                            drwTaskHistory("URL") = ReportScheduler.ExportedReports(ReportCount).ReportUrl
                            drwTaskHistory("Scope") = ReportScheduler.ExportedReports(ReportCount).ReportScope
                            drwTaskHistory("List Template") = ReportScheduler.ExportedReports(ReportCount).ListTemplate
                            drwTaskHistory("Criteria") = ReportScheduler.ExportedReports(ReportCount).Criteria
                            drwTaskHistory("Group By") = ReportScheduler.ExportedReports(ReportCount).GroupByField
                            drwTaskHistory("Days") = ReportScheduler.ExportedReports(ReportCount).DateRangeDays
                            drwTaskHistory("Run As User") = strRunAsUser
                            drwTaskHistory("Database Name") = ReportScheduler.DatabaseName
                            ' A non-empty StatusMessage is the report's status text and goes into
                            ' Report Status. Any text but "Completed Successfully." is a failure or
                            ' cancel and marks the task "Incomplete.", except for evaluation expiry,
                            ' which is recorded as such.
                            If ReportScheduler.ExportedReports(ReportCount).StatusMessage <> "" Then
                                drwTaskHistory("Report Status") = ReportScheduler.ExportedReports(ReportCount).StatusMessage
                                ' TaskStatus is overwritten by each later report that did not
                                ' succeed, so the last such report decides. For example, a run
                                ' whose reports end expired and then failed gets Incomplete.,
                                ' while failed and then expired gets Evaluation period expired.
                                If ReportScheduler.ExportedReports(ReportCount).StatusMessage = "Evaluation period expired." Then
                                    ReportScheduler.TaskStatus = "Evaluation period expired."
                                ElseIf ReportScheduler.ExportedReports(ReportCount).StatusMessage <> ReportScheduler.CompletedSuccessfullyMessage Then
                                    ReportScheduler.TaskStatus = "Incomplete."

                                End If
                            Else

                                continueExport = True
                                'If continueExport is true then successful
                                If continueExport Then
                                    drwTaskHistory("Report Status") = "Completed Successfully."
                                Else
                                    drwTaskHistory("Report Status") = "Incomplete."
                                End If
                            End If
                            dttTaskHistory.Rows.Add(drwTaskHistory)

                            If Not drwTaskHistory Is Nothing Then drwTaskHistory = Nothing
                        Next
                        'Write the Dataset to the TaskHistory.xml file.
                        dtsTaskHistory.Tables(0).WriteXml(ReportScheduler.TaskHistoryFilePath)
                        ' EndTime takes LastRunEnd so that UpdateTaskStatus finds the rows just
                        ' written by task name, start time and this end time.
                        EndTime = ReportScheduler.LastRunEnd
                    Else
                        ' No report was exported, so a single summary row is written. It has no
                        ' report name, and its Log File Path points at the run's error log file.
                        drwUpdatedTaskHistory = dttTaskHistory.NewRow()
                        drwUpdatedTaskHistory("Task Name") = ReportScheduler.TaskName
                        drwUpdatedTaskHistory("Start Time") = ReportScheduler.LastRunStart
                        drwUpdatedTaskHistory("End Time") = ReportScheduler.LastRunEnd
                        drwUpdatedTaskHistory("Log File Path") = ReportScheduler.ErrorLogWriter.ErrorLogFile
                        drwUpdatedTaskHistory("Database Name") = ReportScheduler.DatabaseName
                        ' An empty TaskStatus here means no earlier step marked the run. The
                        ' summary row is recorded as Terminated with errors., and TaskStatus keeps
                        ' that text, so the final status pass below does not replace it with
                        ' Completed Successfully.
                        If ReportScheduler.TaskStatus = "" Then
                            ReportScheduler.TaskStatus = "Terminated with errors."
                            drwUpdatedTaskHistory("Task Status") = ReportScheduler.TaskStatus
                            'Calling UpdateTaskStatus with EndTime parameter
                            UpdateTaskStatus(EndTime)

                        End If
                        dttTaskHistory.Rows.Add(drwUpdatedTaskHistory)

                        If Not drwUpdatedTaskHistory Is Nothing Then drwUpdatedTaskHistory = Nothing
                        'Write the Dataset to the TaskHistory.xml file.
                        dtsTaskHistory.Tables(0).WriteXml(ReportScheduler.TaskHistoryFilePath)

                    End If
                Else
                    ' Repair path: every exported report gets a row whose End Time is NoDateValue.
                    ' A later non-repair save or DeleteInitiallyAddedRecord can then find the row
                    ' and replace it.
                    For ReportCount As Integer = 0 To ReportScheduler.ExportedReports.Count - 1
                        drwUpdatedTaskHistory = dttTaskHistory.NewRow()
                        ' Task Status Running marks the row as in progress until the finishing
                        ' save removes it and adds the finished row.
                        drwUpdatedTaskHistory("Task Status") = "Running"
                        drwUpdatedTaskHistory("Task Name") = ReportScheduler.TaskName
                        drwUpdatedTaskHistory("Report Name") = ReportScheduler.ExportedReports(ReportCount).ReportName
                        drwUpdatedTaskHistory("Start Time") = ReportScheduler.LastRunStart
                        drwUpdatedTaskHistory("Exported Path") = ReportScheduler.ExportedReports(ReportCount).ExportedPath
                        drwUpdatedTaskHistory("Exported Format") = ReportScheduler.ExportedReports(ReportCount).ExportedFormat
                        drwUpdatedTaskHistory("IsDeliverReport") = ReportScheduler.ExportedReports(ReportCount).IsDeliverReport
                        drwUpdatedTaskHistory("End Time") = ReportScheduler.NoDateValue
                        drwUpdatedTaskHistory("Published Path") = ReportScheduler.ExportedReports(ReportCount).PublishedPath
                        drwUpdatedTaskHistory("Published Format") = ReportScheduler.ExportedReports(ReportCount).PublishedFormat
                        drwUpdatedTaskHistory("Email Outbound Address") = ReportScheduler.ExportedReports(ReportCount).EmailRecipients
                        drwUpdatedTaskHistory("Email Attachment Format") = ReportScheduler.ExportedReports(ReportCount).AttachmentFormat
                        drwUpdatedTaskHistory("Published Option") = ReportScheduler.ExportedReports(ReportCount).PublishedOption
                        drwUpdatedTaskHistory("Log File Path") = ReportScheduler.ExportedReports(ReportCount).LogFilePath
                        drwUpdatedTaskHistory("URL") = ReportScheduler.ExportedReports(ReportCount).ReportUrl
                        drwUpdatedTaskHistory("Scope") = ReportScheduler.ExportedReports(ReportCount).ReportScope
                        drwUpdatedTaskHistory("List Template") = ReportScheduler.ExportedReports(ReportCount).ListTemplate
                        drwUpdatedTaskHistory("Criteria") = ReportScheduler.ExportedReports(ReportCount).Criteria
                        drwUpdatedTaskHistory("Group By") = ReportScheduler.ExportedReports(ReportCount).GroupByField
                        drwUpdatedTaskHistory("Days") = ReportScheduler.ExportedReports(ReportCount).DateRangeDays
                        drwUpdatedTaskHistory("Database Name") = ReportScheduler.DatabaseName
                        drwUpdatedTaskHistory("Collect Data For") = ReportScheduler.ExportedReports(ReportCount).DateRangeType
                        drwUpdatedTaskHistory("Start Date") = ReportScheduler.ExportedReports(ReportCount).StartDate
                        drwUpdatedTaskHistory("End Date") = ReportScheduler.ExportedReports(ReportCount).EndDate
                        dttTaskHistory.Rows.Add(drwUpdatedTaskHistory)
                        If Not drwUpdatedTaskHistory Is Nothing Then drwUpdatedTaskHistory = Nothing
                    Next

                    dtsTaskHistory.Tables(0).WriteXml(ReportScheduler.TaskHistoryFilePath)
                    EndTime = ReportScheduler.NoDateValue
                End If

            End If
            dtsTaskHistory = Nothing
            If dttTaskHistory IsNot Nothing Then dttTaskHistory = Nothing
            ' Only a non-repair save decides the final task status. If no report changed
            ' TaskStatus, the run is recorded as Completed Successfully. UpdateTaskStatus then
            ' writes the status into every row of this run whose end time equals EndTime.
            If Not Repair Then
                continueExport = True

                If ReportScheduler.TaskStatus = "" Then
                    If continueExport Then
                        ReportScheduler.TaskStatus = "Completed Successfully."

                    Else
                        ReportScheduler.TaskStatus = "Incomplete."
                    End If

                End If

                'Calling UpdateTaskStatus with EndTime parameter
                UpdateTaskStatus(EndTime)
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "UpdateDatabaseWithTaskHistoryDetails()", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the history row of the most recently exported report with a fresh one. The new row
    ''' carries the report's status and Task Status Running. Only the last entry of ExportedReports
    ''' is touched. An empty or missing list, or a last entry with an empty report name, removes and
    ''' adds nothing.
    ''' </summary>
    Public Sub SaveReportStatus()

        Dim dtsTaskHistory As New DataSet
        Dim dttTaskHistory As New DataTable("TaskHistory")
        Dim drwUpdatedTaskHistory As DataRow
        Dim RepCount As Integer

        Try

            ' The old row is removed first, in its own read and write of the file. The file is
            ' then read again below without it, so the report does not appear twice.
            If ReportScheduler.ExportedReports IsNot Nothing AndAlso ReportScheduler.ExportedReports.Count > 0 Then
                RepCount = ReportScheduler.ExportedReports.Count - 1
                If ReportScheduler.ExportedReports(RepCount).ReportName <> "" Then
                    DeleteInitiallyAddedRecord(ReportScheduler.ExportedReports(RepCount).ReportName, ReportScheduler.ExportedReports(RepCount).ReportUrl)
                End If
            End If

            dtsTaskHistory.Tables.Add(dttTaskHistory)
            GetTasksHistoryFields(dttTaskHistory)

            If File.Exists(ReportScheduler.TaskHistoryFilePath) Then
                dtsTaskHistory.ReadXml(ReportScheduler.TaskHistoryFilePath)
                dttTaskHistory = dtsTaskHistory.Tables("TaskHistory")
            End If

            'Updating Report Status for the last Report
            If dttTaskHistory IsNot Nothing AndAlso (ReportScheduler.ExportedReports IsNot Nothing AndAlso ReportScheduler.ExportedReports.Count > 0) Then
                RepCount = ReportScheduler.ExportedReports.Count - 1

                If ReportScheduler.ExportedReports(RepCount).ReportName <> "" Then

                    drwUpdatedTaskHistory = dttTaskHistory.NewRow()
                    drwUpdatedTaskHistory("Task Name") = ReportScheduler.TaskName
                    drwUpdatedTaskHistory("Report Name") = ReportScheduler.ExportedReports(RepCount).ReportName
                    drwUpdatedTaskHistory("Start Time") = ReportScheduler.LastRunStart
                    drwUpdatedTaskHistory("Exported Path") = ReportScheduler.ExportedReports(RepCount).ExportedPath
                    drwUpdatedTaskHistory("Exported Format") = ReportScheduler.ExportedReports(RepCount).ExportedFormat

                    ' End Time stays NoDateValue, so the final SaveTaskHistory finds this row
                    ' through DeleteInitiallyAddedRecords and puts the finished row in its place.
                    drwUpdatedTaskHistory("End Time") = ReportScheduler.NoDateValue
                    drwUpdatedTaskHistory("Published Path") = ReportScheduler.ExportedReports(RepCount).PublishedPath
                    drwUpdatedTaskHistory("Published Format") = ReportScheduler.ExportedReports(RepCount).PublishedFormat
                    drwUpdatedTaskHistory("Published Option") = ReportScheduler.ExportedReports(RepCount).PublishedOption
                    drwUpdatedTaskHistory("Log File Path") = ReportScheduler.ExportedReports(RepCount).LogFilePath
                    drwUpdatedTaskHistory("URL") = ReportScheduler.ExportedReports(RepCount).ReportUrl
                    drwUpdatedTaskHistory("Scope") = ReportScheduler.ExportedReports(RepCount).ReportScope
                    drwUpdatedTaskHistory("List Template") = ReportScheduler.ExportedReports(RepCount).ListTemplate
                    drwUpdatedTaskHistory("Criteria") = ReportScheduler.ExportedReports(RepCount).Criteria
                    drwUpdatedTaskHistory("Group By") = ReportScheduler.ExportedReports(RepCount).GroupByField
                    drwUpdatedTaskHistory("Days") = ReportScheduler.ExportedReports(RepCount).DateRangeDays
                    drwUpdatedTaskHistory("Collect Data For") = ReportScheduler.ExportedReports(RepCount).DateRangeType
                    drwUpdatedTaskHistory("Start Date") = ReportScheduler.ExportedReports(RepCount).StartDate
                    drwUpdatedTaskHistory("End Date") = ReportScheduler.ExportedReports(RepCount).EndDate

                    ' An empty StatusMessage counts as success for the report. Any other message
                    ' is copied as the report's status.
                    If ReportScheduler.ExportedReports(RepCount).StatusMessage <> "" Then
                        drwUpdatedTaskHistory("Report Status") = ReportScheduler.ExportedReports(RepCount).StatusMessage
                    Else
                        drwUpdatedTaskHistory("Report Status") = "Completed Successfully."
                    End If

                    drwUpdatedTaskHistory("Task Status") = "Running"
                    dttTaskHistory.Rows.Add(drwUpdatedTaskHistory)

                    If Not drwUpdatedTaskHistory Is Nothing Then drwUpdatedTaskHistory = Nothing
                    dtsTaskHistory.Tables("TaskHistory").WriteXml(ReportScheduler.TaskHistoryFilePath)
                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "UpdateDatabaseWithReportStatus()", ex.Message)

        Finally
            dtsTaskHistory = Nothing
            dttTaskHistory = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sets Task Status to TaskStatus on every row whose Task Name, Start Time and End Time
    ''' equal this run's name, start and the given EndTime. Rows written with another end time, such
    ''' as in-progress rows with NoDateValue, are matched only when that value is passed. Nothing
    ''' happens when the file does not exist.
    ''' </summary>
    Public Sub UpdateTaskStatus(ByVal EndTime As DateTime)
        'Updates the status for the corresponding task name / start time / end time
        Dim dtsTaskHistory As New DataSet
        Dim dttTaskHistory As New DataTable("TaskHistory")
        Dim drwTaskHistory As DataRow

        Try

            dtsTaskHistory.Tables.Add(dttTaskHistory)

            'If the file 'TaskHistory.xml' exists then update the status for the above conditions
            If File.Exists(ReportScheduler.TaskHistoryFilePath) Then
                GetTasksHistoryFields(dttTaskHistory)
                dtsTaskHistory.ReadXml(ReportScheduler.TaskHistoryFilePath)
                dttTaskHistory = dtsTaskHistory.Tables("TaskHistory")

                'Status Checking
                Try
                    ' CurRow counts rows in the same order For Each visits them, so Rows(CurRow)
                    ' is the row just compared. For example, a match on the third row writes Task
                    ' Status into Rows(2).
                    Dim CurRow As Integer = 0
                    For Each drwTaskHistory In dttTaskHistory.Rows

                        ' Rows of other runs, or with another end time, are left unchanged. The
                        ' inner Try means an exception during the scan stops it, but the rows
                        ' already updated are still written back to the file below.
                        If drwTaskHistory("Task Name") = ReportScheduler.TaskName AndAlso drwTaskHistory("Start Time") = ReportScheduler.LastRunStart AndAlso drwTaskHistory("End Time") = EndTime Then
                            dttTaskHistory.Rows(CurRow)("Task Status") = ReportScheduler.TaskStatus
                        End If

                        CurRow = CurRow + 1

                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "UpdateTaskStatus()", "Status Checking--" & ex.Message)
                End Try

                'Update to the TaskHistory.xml file
                dtsTaskHistory.Tables(0).WriteXml(ReportScheduler.TaskHistoryFilePath)

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "UpdateTaskStatus()", ex.Message)

        Finally
            dtsTaskHistory = Nothing
            dttTaskHistory = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Removes this run's in-progress row for one report, matched on task name, start time, report
    ''' name and URL, with End Time equal to NoDateValue. reportName is the report name and
    ''' URLParameter its URL. Finished rows of the run carry a real end time and are kept.
    ''' </summary>
    Private Sub DeleteInitiallyAddedRecord(ByVal reportName As String, ByVal URLParameter As String)
        Dim dtsTaskHistory As New DataSet
        Dim dttTaskHistory As New DataTable("TaskHistory")

        Try

            dtsTaskHistory.Tables.Add(dttTaskHistory)

            If File.Exists(ReportScheduler.TaskHistoryFilePath) Then

                GetTasksHistoryFields(dttTaskHistory)
                dtsTaskHistory.ReadXml(ReportScheduler.TaskHistoryFilePath)
                dttTaskHistory = dtsTaskHistory.Tables("TaskHistory")
                'Status Checking
                Dim startTimeText As String = FormatDateTimeForQuery(ReportScheduler.LastRunStart.ToString("yyyy-MM-dd HH.mm.ss"))
                ' Both times are turned into text with the same pattern and then passed through
                ' FormatDateTimeForQuery. LastRunStart and NoDateValue therefore appear in the
                ' filter in one consistent form.
                Dim endTimeText As String = FormatDateTimeForQuery(ReportScheduler.NoDateValue.ToString("yyyy-MM-dd HH.mm.ss"))
                ' Single quotes in the task name, report name and URL are doubled, which is the
                ' escape DataTable.Select expects inside a quoted literal. A report name such as
                ' Team's Sites therefore still forms a valid filter.
                Dim drwCommandTaskHistory As DataRow() = dttTaskHistory.Select("[Task Name]='" & Replace(ReportScheduler.TaskName, "'", "''") & "' AND [Start Time]='" & startTimeText & "' AND [End Time]='#" & endTimeText & "#' AND [Report Name]='" & Replace(reportName, "'", "''") & "' AND [URL]='" & Replace(URLParameter, "'", "''") & "'")
                Dim drcTaskHistory As DataRow

                ' Select gathers all matches before any row is removed, so removing rows inside
                ' this loop does not disturb the iteration.
                For Each drcTaskHistory In drwCommandTaskHistory
                    dttTaskHistory.Rows.Remove(drcTaskHistory)
                Next

                'Update to the TaskHistory.xml file
                dtsTaskHistory.Tables("TaskHistory").WriteXml(ReportScheduler.TaskHistoryFilePath)

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "DeleteInitiallyAddedRecord(StringParameter,URLParameter)", ex.Message)

        Finally
            dtsTaskHistory = Nothing
            dttTaskHistory = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Removes every in-progress row of this run, matched on task name, start time and the
    ''' NoDateValue end time alone, whatever report the row belongs to. Finished rows carry
    ''' LastRunEnd and are kept. When the file is missing there is nothing to do.
    ''' </summary>
    Private Sub DeleteInitiallyAddedRecords()
        Dim dtsTaskHistory As New DataSet
        Dim dttTaskHistory As New DataTable("TaskHistory")

        Try

            dtsTaskHistory.Tables.Add(dttTaskHistory)

            If File.Exists(ReportScheduler.TaskHistoryFilePath) Then

                GetTasksHistoryFields(dttTaskHistory)
                dtsTaskHistory.ReadXml(ReportScheduler.TaskHistoryFilePath)
                dttTaskHistory = dtsTaskHistory.Tables("TaskHistory")
                'Status Checking
                Dim startTimeText As String = FormatDateTimeForQuery(ReportScheduler.LastRunStart.ToString("yyyy-MM-dd HH.mm.ss"))
                Dim endTimeText As String = FormatDateTimeForQuery(ReportScheduler.NoDateValue.ToString("yyyy-MM-dd HH.mm.ss"))
                Dim drwCommandTaskHistory As DataRow() = dttTaskHistory.Select("[Task Name]='" & Replace(ReportScheduler.TaskName, "'", "''") & "' AND [Start Time]='" & startTimeText & "' AND [End Time]='#" & endTimeText & "#'")
                Dim drcTaskHistory As DataRow

                For Each drcTaskHistory In drwCommandTaskHistory
                    dttTaskHistory.Rows.Remove(drcTaskHistory)
                Next

                'Update to the TaskHistory.xml file
                dtsTaskHistory.Tables("TaskHistory").WriteXml(ReportScheduler.TaskHistoryFilePath)

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "DeleteInitiallyAddedRecords()", ex.Message)

        Finally
            dtsTaskHistory = Nothing
            dttTaskHistory = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Loads this task's reports into ScheduledReports. An event source is created when none was
    ''' supplied through TaskRunnerEventSource, because the status update below and CollectData
    ''' raise events on it.
    ''' </summary>
    Public Sub PrepareReportCollection()

        Call Refresh()

        If eventSource Is Nothing Then
            eventSource = New TaskRunnerStatusUpdateEventSource()
        End If

        eventSource.OnTaskRunnerStatusUpdate("Collecting report details from database...", 0)

        'Retrieves the report details based on the task name.
        GetTaskReportsDetails()
    End Sub

#End Region

#Region " Functions / Subs "

    ''' <summary>
    ''' Points the shared error log at a per-run folder under PowerReports. Writability is checked
    ''' on the task folder when it exists, otherwise on PowerReports itself. When that check fails,
    ''' or PowerReports cannot be created, the log keeps its current path, and the server settings
    ''' are copied into that path instead.
    ''' </summary>
    Private Sub CheckAndCreateErrorLogDirectory()
        Dim strErrorLogPath As String = ""
        Try

            'Validation before create folder
            If ReportScheduler.TaskName <> "" Then

                ' Example: for task Weekly with run folder F, a scheduled run uses
                ' PowerReports\Weekly\F, and a run-now uses
                ' PowerReports\Weekly\Weekly-SPFR-RUNNOW\F.
                If ReportScheduler.IsRunNow = False Then
                    strErrorLogPath = CommonAppDataPath & "\PowerReports\" & ReportScheduler.TaskName & "\" & ReportScheduler.RunDateFolderName
                Else
                    strErrorLogPath = CommonAppDataPath & "\PowerReports\" & ReportScheduler.TaskName & "\" & ReportScheduler.TaskName & "-SPFR-RUNNOW\" & ReportScheduler.RunDateFolderName
                End If

                If CheckAndCreatePowerReportsFolder() Then
                    'Checking if the folder exists or can be created
                    If Directory.Exists(CommonAppDataPath & "\PowerReports\" & ReportScheduler.TaskName) Then
                        If ReportScheduler.CanWriteToFolder(CommonAppDataPath & "\PowerReports\" & ReportScheduler.TaskName) Then
                            ErrorLog.ActiveErrorLogWriter.ErrorLogPath = strErrorLogPath
                        Else
                            strErrorLogPath = ErrorLog.ActiveErrorLogWriter.ErrorLogPath
                        End If
                    Else

                        If ReportScheduler.CanWriteToFolder(CommonAppDataPath & "\PowerReports") Then
                            ErrorLog.ActiveErrorLogWriter.ErrorLogPath = strErrorLogPath
                        Else
                            strErrorLogPath = ErrorLog.ActiveErrorLogWriter.ErrorLogPath
                        End If
                    End If
                Else
                    strErrorLogPath = ErrorLog.ActiveErrorLogWriter.ErrorLogPath
                End If

                'Sets the ErrorLogPath 
                ErrorLogPath = strErrorLogPath & "\" & System.IO.Path.GetFileName(ErrorLog.ActiveErrorLogWriter.ErrorLogFile)

                'Write to Error Log File
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Scheduled task '" & ReportScheduler.TaskName & "' started.", "", "")
                ' The run's server settings are copied into the same folder as its log, so the log
                ' folder records the settings the run used.
                WriteServerSettingsToFile(strErrorLogPath, ReportScheduler.TaskName)

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CreatePowerReportsFolder()", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' A run-now copies the task's own RUNNOW settings file, while a scheduled run copies the
    ''' shared ServerSettings.xml. Either one becomes ServerSettings.xml in strErrorLogPath.
    ''' File.Copy without the overwrite argument throws when the target already exists, so a second
    ''' copy into the same folder is logged and the first copy stays. A missing source copies
    ''' nothing.
    ''' </summary>
    Public Sub WriteServerSettingsToFile(ByVal strErrorLogPath As String, ByVal strloaded_TaskName As String)
        Try
            If ReportScheduler.IsRunNow = True Then
                If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\SharePoint Farm Reporter-" & strloaded_TaskName & "-RUNNOW" & ".xml") Then
                    File.Copy(CommonAppDataPath & "\SharePoint Farm Reporter Settings\SharePoint Farm Reporter-" & strloaded_TaskName & "-RUNNOW" & ".xml", strErrorLogPath & "\ServerSettings.xml")
                End If

            Else
                If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                    File.Copy(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml", strErrorLogPath & "\ServerSettings.xml")
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "WriteSQLServerSettingsInXMLFile()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds an ExportedReports entry for each scheduled report that has no exported entry with the
    ''' same name and URL. For example, with scheduled A, B and C and only A exported, B and C are
    ''' added. Entries added here are appended while the loop runs, and the inner bound is read
    ''' afresh each time. Two scheduled reports with the same name and URL therefore both count as
    ''' found once either of them has an entry.
    ''' </summary>
    Public Sub FillCanceledReportsDetails(Optional ByVal evalPeriodExpired As Boolean = False, Optional ByVal NotstartedeFired As Boolean = False)
        Dim iReportsCount As Integer
        Dim bFound As Boolean = False
        Dim iTaskCount As Integer

        Try

            For iTaskCount = 0 To ReportScheduler.ScheduledReports.Count - 1
                For iReportsCount = 0 To ReportScheduler.ExportedReports.Count - 1
                    If ReportScheduler.ExportedReports(iReportsCount).ReportName = ReportScheduler.ScheduledReports(iTaskCount).ReportName And ReportScheduler.ExportedReports(iReportsCount).ReportUrl = ReportScheduler.ScheduledReports(iTaskCount).ReportUrl Then
                        bFound = True
                        Exit For
                    Else
                        bFound = False
                    End If
                Next
                If bFound = False Then
                    ' Called as RunScheduledTask calls it, with both flags False, each such report
                    ' is recorded with the status Canceled by the user, and TaskStatus takes the
                    ' same text.
                    AddingTaskDetailsToGridTaskHistoryList(iTaskCount, evalPeriodExpired, NotstartedeFired)
                End If

            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "FillCanceledReportsDetails()", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' GetTaskReportPropertiesTo is called first because the entry takes its export, publish and
    ''' e-mail values from ReportScheduler.Settings, which must hold this report's settings.
    ''' Evaluation expiry wins over NotstartedFired. TaskStatus is set for expiry and cancel but
    ''' left alone for "Running".
    ''' </summary>
    Private Sub AddingTaskDetailsToGridTaskHistoryList(ByVal taskCount As Integer, ByVal evalPeriodExpired As Boolean, ByVal NotstartedFired As Boolean)
        Try

            Call GetTaskReportPropertiesTo(ReportScheduler.ScheduledReports(taskCount).ReportName, taskCount)
            If evalPeriodExpired = True Then
                ' The three branches differ only in the status text near the end of the argument
                ' list and in whether TaskStatus is set. The export, publish and e-mail values all
                ' come from Settings as loaded just above.
                ReportScheduler.ExportedReports.Add(New ReportScheduler.ExportedReportDetail(ReportScheduler.ScheduledReports(taskCount).ReportName, ReportScheduler.ScheduledReports(taskCount).ReportUrl, _
                                          ReportScheduler.ScheduledReports(taskCount).ReportScope, ReportScheduler.ScheduledReports(taskCount).ListTemplate, _
                                               ReportScheduler.ScheduledReports(taskCount).Criteria, ReportScheduler.ScheduledReports(taskCount).GroupByField, _
                                               ReportScheduler.ScheduledReports(taskCount).DateRangeDays, ReportScheduler.ScheduledReports(taskCount).DateRangeType, _
                                               ReportScheduler.ScheduledReports(taskCount).DateRangeStart, ReportScheduler.ScheduledReports(taskCount).DateRangeEnd, _
                                               ReportScheduler.Settings.OutputFolder, ReportScheduler.Settings.ExportFormat, ReportScheduler.ScheduledReports(taskCount).DeliverWhenEmpty, _
                                               ReportScheduler.Settings.PublishUrl, ReportScheduler.Settings.PublishFormat, ReportScheduler.Settings.PublishOption, _
                                               ErrorLog.ActiveErrorLogWriter.ErrorLogFile, _
                                                "Evaluation period expired.", ReportScheduler.Settings.EmailRecipients, ReportScheduler.Settings.AttachmentFormat))
                ReportScheduler.TaskStatus = "Evaluation period expired."
            Else
                If NotstartedFired = True Then
                    ReportScheduler.ExportedReports.Add(New ReportScheduler.ExportedReportDetail(ReportScheduler.ScheduledReports(taskCount).ReportName, ReportScheduler.ScheduledReports(taskCount).ReportUrl, _
                                             ReportScheduler.ScheduledReports(taskCount).ReportScope, ReportScheduler.ScheduledReports(taskCount).ListTemplate, _
                                                  ReportScheduler.ScheduledReports(taskCount).Criteria, ReportScheduler.ScheduledReports(taskCount).GroupByField, _
                                                  ReportScheduler.ScheduledReports(taskCount).DateRangeDays, ReportScheduler.ScheduledReports(taskCount).DateRangeType, _
                                                  ReportScheduler.ScheduledReports(taskCount).DateRangeStart, ReportScheduler.ScheduledReports(taskCount).DateRangeEnd, _
                                                  ReportScheduler.Settings.OutputFolder, ReportScheduler.Settings.ExportFormat, ReportScheduler.ScheduledReports(taskCount).DeliverWhenEmpty, _
                                                  ReportScheduler.Settings.PublishUrl, ReportScheduler.Settings.PublishFormat, ReportScheduler.Settings.PublishOption, _
                                                  ErrorLog.ActiveErrorLogWriter.ErrorLogFile, _
                                                   "Running", ReportScheduler.Settings.EmailRecipients, ReportScheduler.Settings.AttachmentFormat))
                Else
                    ReportScheduler.ExportedReports.Add(New ReportScheduler.ExportedReportDetail(ReportScheduler.ScheduledReports(taskCount).ReportName, ReportScheduler.ScheduledReports(taskCount).ReportUrl, _
                                            ReportScheduler.ScheduledReports(taskCount).ReportScope, ReportScheduler.ScheduledReports(taskCount).ListTemplate, _
                                                 ReportScheduler.ScheduledReports(taskCount).Criteria, ReportScheduler.ScheduledReports(taskCount).GroupByField, _
                                                 ReportScheduler.ScheduledReports(taskCount).DateRangeDays, ReportScheduler.ScheduledReports(taskCount).DateRangeType, _
                                                 ReportScheduler.ScheduledReports(taskCount).DateRangeStart, ReportScheduler.ScheduledReports(taskCount).DateRangeEnd, _
                                                 ReportScheduler.Settings.OutputFolder, ReportScheduler.Settings.ExportFormat, ReportScheduler.ScheduledReports(taskCount).DeliverWhenEmpty, _
                                                 ReportScheduler.Settings.PublishUrl, ReportScheduler.Settings.PublishFormat, ReportScheduler.Settings.PublishOption, _
                                                 ErrorLog.ActiveErrorLogWriter.ErrorLogFile, _
                                                  " -> Canceled by the user.", ReportScheduler.Settings.EmailRecipients, ReportScheduler.Settings.AttachmentFormat))
                    ReportScheduler.TaskStatus = " -> Canceled by the user."
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "RetrieveTaskDetailsFromDB()", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Reads ReportSettings.xml and adds one ScheduledReportInfo per row whose Task Name equals the
    ''' current task, in file order. A missing file adds nothing, which CollectData later logs as
    ''' "Reports Count is 0". ScheduledReports must already exist, since entries are added to it.
    ''' </summary>
    Public Sub GetTaskReportsDetails()
        Dim collectData As String
        Dim currentEndDate As DateTime
        Dim currentStartDate As DateTime
        Dim criteria As String
        Dim days As Integer
        Dim dtsTaskReportSettings As New DataSet
        Dim dttTaskReportSettings As New DataTable("ReportSettings")
        Dim groupBy As String
        Dim isDeliverReport As String = ""
        Dim listTemplate As String
        Dim metadataSettings As String
        Dim reportName As String
        Dim reportScope As String
        Dim reportUrl As String
        Dim accounts As String
        Dim viewName As String = ""
        metadataSettings = ""
        reportName = ""
        reportUrl = ""
        reportScope = ""
        listTemplate = ""
        criteria = ""
        groupBy = ""
        days = 0
        collectData = ""
        accounts = ""
        Dim drwTaskReportSettings As DataRow
        Try

            'Retrieve the report settings from 'ReportSettings.xml' based on the TaskName
            dtsTaskReportSettings.Tables.Add(dttTaskReportSettings)
            Call Windows.Forms.Application.DoEvents()

            'The File is Read only if it exist
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ReportSettings.xml") Then

                GetTaskReportSettingsFields(dttTaskReportSettings)

                dtsTaskReportSettings.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ReportSettings.xml")
                dttTaskReportSettings = dtsTaskReportSettings.Tables("ReportSettings")

                ' The filter doubles any quotes in the task name. Rows come back in the table's
                ' row order, which becomes the order of ScheduledReports and so the order in which
                ' CollectData runs the reports.
                For Each drwTaskReportSettings In dttTaskReportSettings.Select("[Task Name] = '" & Replace(ReportScheduler.TaskName, "'", "''") & "'")
                    ' Each column is read only when it is not null. Otherwise the value reset
                    ' after the previous row is used: an empty string, or 0 for Days.
                    If Not IsDBNull(drwTaskReportSettings("Report Name")) Then reportName = drwTaskReportSettings("Report Name")
                    If Not IsDBNull(drwTaskReportSettings("URL")) Then reportUrl = drwTaskReportSettings("URL")
                    If Not IsDBNull(drwTaskReportSettings("Scope")) Then reportScope = drwTaskReportSettings("Scope")
                    If Not IsDBNull(drwTaskReportSettings("List Template")) Then listTemplate = drwTaskReportSettings("List Template")
                    If Not IsDBNull(drwTaskReportSettings("Criteria")) Then criteria = drwTaskReportSettings("Criteria")
                    If Not IsDBNull(drwTaskReportSettings("IsDeliverReport")) Then isDeliverReport = drwTaskReportSettings("IsDeliverReport")
                    If Not IsDBNull(drwTaskReportSettings("Name")) Then viewName = drwTaskReportSettings("Name")
                    If Not IsDBNull(drwTaskReportSettings("Metadata Settings")) Then metadataSettings = drwTaskReportSettings("Metadata Settings")
                    If Not IsDBNull(drwTaskReportSettings("Group By")) Then groupBy = drwTaskReportSettings("Group By")
                    If Not IsDBNull(drwTaskReportSettings("Days")) Then days = drwTaskReportSettings("Days")
                    If Not IsDBNull(drwTaskReportSettings("Collect Data For")) Then collectData = drwTaskReportSettings("Collect Data For")
                    ' Each date read has its own Try, so a value that cannot become a DateTime is
                    ' skipped instead of ending the read of the whole file.
                    Try
                        If Not IsDBNull(drwTaskReportSettings("Start Date")) Then currentStartDate = drwTaskReportSettings("Start Date")
                    Catch ex As Exception

                    End Try

                    Try
                        If Not IsDBNull(drwTaskReportSettings("End Date")) Then currentEndDate = drwTaskReportSettings("End Date")
                    Catch ex As Exception

                    End Try

                    If Not IsDBNull(drwTaskReportSettings("Accounts")) Then accounts = drwTaskReportSettings("Accounts")
                    ReportScheduler.ScheduledReports.Add(New ReportScheduler.ScheduledReportInfo(reportName, reportUrl, reportScope, listTemplate, _
                                               criteria, groupBy, isDeliverReport, days, viewName, metadataSettings, _
                                               accounts, collectData, currentStartDate, currentEndDate))

                    ' Reset after each add, so a null column in the next row does not pick up this
                    ' row's value.
                    reportName = ""
                    reportUrl = ""
                    reportScope = ""
                    listTemplate = ""
                    criteria = ""
                    groupBy = ""
                    days = 0
                    isDeliverReport = ""
                    viewName = ""
                    metadataSettings = ""
                    accounts = ""
                    collectData = ""
                Next
            End If
            Call Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "GetTaskReportsDetails()", ex.Message)

        End Try
        If dttTaskReportSettings IsNot Nothing Then dttTaskReportSettings = Nothing

    End Sub

    ''' <summary>
    ''' Fills ReportScheduler.Settings with the delivery settings of one report of the task from
    ''' ReportExportSettings.xml, the file the task wizard writes. A report that stands more than once
    ''' in the task takes its rows in order. Without a row every setting is empty, so the report has
    ''' no delivery option.
    ''' </summary>
    Private Sub GetTaskReportPropertiesTo(ByVal reportName As String, ByVal reportIndex As Integer)
        Dim dtsExportSettings As New DataSet
        Dim dttExportSettings As New DataTable("ReportExportSettings")
        Dim exportRow As DataRow = Nothing
        Try
            dtsExportSettings.Tables.Add(dttExportSettings)
            GetTaskReportExportSettingsFields(dttExportSettings)
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ReportExportSettings.xml") Then
                dtsExportSettings.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ReportExportSettings.xml")
                Dim reportRows() As DataRow = dtsExportSettings.Tables("ReportExportSettings").Select("[Task Name] = '" & Replace(ReportScheduler.TaskName, "'", "''") & "' AND [Report Name] = '" & Replace(reportName, "'", "''") & "'")
                ' occurrence counts how many earlier positions in ScheduledReports hold the same
                ' report name. For example, with reports A, B, A and reportIndex 2, occurrence is
                ' 1, so the second A row is used. With only one A row, Math.Min(1, 0) selects row
                ' 0 and both A entries share it.
                Dim occurrence As Integer = 0
                For iReport As Integer = 0 To reportIndex - 1
                    If ReportScheduler.ScheduledReports(iReport).ReportName = reportName Then occurrence += 1
                Next
                If reportRows.Length > 0 Then exportRow = reportRows(Math.Min(occurrence, reportRows.Length - 1))
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "GetTaskReportPropertiesTo()", ex.Message)
        End Try

        ' A missing file, no matching row or a null column gives an empty string. Zip Status turns
        ' compression on only for the exact text 1.
        Dim value = Function(column As String) If(exportRow Is Nothing OrElse IsDBNull(exportRow(column)), "", exportRow(column).ToString())
        ReportScheduler.Settings = New ReportScheduler.ExportSettings(reportName, "", value("Export Path"), value("Export Format"), value("IsDeliverReport"), value("Publish Path"), value("Publish Format"), value("Publish Option"), value("File Options"), value("File Name Mask"), value("Header Name Masks"), value("Email Subject"), value("Email Body Text"), value("Email Outbound Address"), "", "", "", value("Email Attachment Format"), value("Zip Status") = "1")
    End Sub

    ''' <summary>
    ''' Any non-empty version string lets the run go on. An empty string or an exception sets
    ''' IsSharePointAvailable to False, which RunScheduledTask treats as lack of access and logs.
    ''' SharePointVersion keeps the version text.
    ''' </summary>
    Private Sub CheckSharpointVersion()
        Try
            ' A Nothing return makes Length throw, and the Catch then treats it like an empty
            ' string, as not available.
            ReportScheduler.SharePointVersion = Pelvera.PELMEDOR.CommonFunctions.GetSharePointVersionNumber()

            If ReportScheduler.SharePointVersion.Length > 0 Then

                ReportScheduler.IsSharePointAvailable = True
            Else
                ReportScheduler.IsSharePointAvailable = False
            End If

        Catch ex As Exception

            ReportScheduler.IsSharePointAvailable = False

        End Try
    End Sub

    ''' <summary>
    ''' Appends the rows of this task's permission error table to ExportStatusMessage for the
    ''' current report. The table name is UserPermErrorTable followed by TaskTableName. Nothing is
    ''' added when the connection does not open or the table has no rows. Otherwise the message
    ''' gains the Permission issue marker, then an Application, URL and Resolution block for each
    ''' row, separated by blank lines.
    ''' </summary>
    Private Sub WritePermissionErrors()
        Dim WebApp As String
        Dim dttTaskHistoryError As DataTable
        Dim sqlConn As SqlConnection = Nothing
        dttTaskHistoryError = Nothing
        WebApp = ""
        Dim resolution As String
        Dim webUrl As String = ""
        resolution = ""
        Dim errorRow As DataRow
        Try

            sqlConn = OpenConnection(ReportScheduler.DatabaseName, ReportScheduler.IsRunNow, ReportScheduler.TaskName, "")
            If (Not sqlConn Is Nothing) AndAlso sqlConn.State = ConnectionState.Open Then

                ' TaskTableName is joined into the SQL text rather than passed as a parameter,
                ' because SQL Server does not accept a table name as a query parameter.
                Dim SQLString As String = "Select * from UserPermErrorTable" & TaskTableName
                dttTaskHistoryError = OpenQuery(SQLString, sqlConn, "", False)

                If Not dttTaskHistoryError Is Nothing AndAlso dttTaskHistoryError.Rows.Count > 0 Then
                    ' An empty message starts with the marker. A message that already holds text,
                    ' such as a delivery failure set earlier for this report, gets the marker
                    ' after a blank line.
                    If ReportScheduler.ExportStatusMessage = "" Then
                        ReportScheduler.ExportStatusMessage = " -> Permission issue."
                    Else
                        ReportScheduler.ExportStatusMessage += vbCrLf & vbCrLf & " -> Permission issue."

                    End If

                    For Each errorRow In dttTaskHistoryError.Rows
                        If Not IsDBNull(errorRow("Web Application")) Then WebApp = errorRow("Web Application")
                        If Not IsDBNull(errorRow("Web URL")) Then webUrl = errorRow("Web URL")
                        If Not IsDBNull(errorRow("Resolution")) Then resolution = errorRow("Resolution")

                        ReportScheduler.ExportStatusMessage = ReportScheduler.ExportStatusMessage & vbCrLf & vbCrLf & "  Application : " & WebApp & vbCrLf & vbCrLf & "  URL : '" & webUrl & "'" & vbCrLf & vbCrLf & "  Resolution : " & resolution
                    Next
                End If

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "WritePermissionErrors()", ex.Message)

        Finally
            If Not dttTaskHistoryError Is Nothing Then dttTaskHistoryError = Nothing
            ' The connection is closed only when it ended up open; a failed open leaves nothing to
            ' close.
            If (Not sqlConn Is Nothing) AndAlso sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps a report category and its scope text to the numeric scope passed to the report factory
    ''' and stored in TaskDetailsTable. Site and List give 1, 2 or 3, from broadest to narrowest
    ''' scope, and 0 for unknown text. Any other category gives 0. The ByRef parameters are only
    ''' read, never changed.
    ''' </summary>
    Public Function GetScopeCode(ByRef reportCategory As String, ByRef listSiteSelected As String) As Integer
        Dim fidScope As Integer = 0
        Select Case reportCategory
            Case "Web Application"
                ' IIf returns Object, hence the CInt. For example, All web applications gives 1,
                ' and any other scope text gives 0.
                fidScope = CInt(IIf(listSiteSelected = "All web applications", 1, 0))
            Case "Site"
                Select Case listSiteSelected
                    Case "All sites in web application"
                        fidScope = 1
                    Case "Connected site and its sub-sites"
                        fidScope = 2
                    Case "Connected site only"
                        fidScope = 3
                    Case Else
                        fidScope = 0
                End Select

            Case "List"
                Select Case listSiteSelected
                    Case "All lists in the connected site and its sub-sites"
                        fidScope = 1
                    Case "All lists in the connected site"
                        fidScope = 2
                    Case "Connected list only"
                        fidScope = 3
                    Case Else
                        fidScope = 0
                End Select
        End Select
        Return fidScope
    End Function

    ''' <summary>
    ''' Runs each scheduled report in order. For each one it checks a delivery target, creates the
    ''' work table, collects data through the collector for its category, exports the report and
    ''' updates progress. Cancellation is checked once at the start of each report. A canceled run
    ''' clears the current report's table and stops, and the reports not reached are recorded later
    ''' by FillCanceledReportsDetails.
    ''' </summary>
    Public Sub CollectData()
        Dim iReportDetailCount As Integer
        Dim completedReportsCount As Long
        Dim scopeCode As Integer
        MyBase.Refresh()
        Dim allReportSuccess As Boolean
        allReportSuccess = False
        Dim objTableOperations As DataTableOperations
        Dim boolListExist As Boolean
        Dim isDeliveryPathSuccess As Boolean = False
        Dim TaskReportCategoryName As String = ""
        boolListExist = False
        Call Windows.Forms.Application.DoEvents()
        objTableOperations = New DataTableOperations()
        Dim totalReportsCount As Long
        Try
            ' The database and common tables are ensured once before the loop and again at the
            ' start of each report. Failures are only logged, and the run continues.
            objTableOperations.CheckAndCreateDatabaseAndCommonTables(ReportScheduler.DatabaseName, ReportScheduler.IsRunNow, ReportScheduler.TaskName)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()", ex.Message)
        Finally
            objTableOperations = Nothing
        End Try

        If Not ReportScheduler.ScheduledReports Is Nothing Then
            ' Past this check Count is at least 1, so the percentage division further down never
            ' divides by zero.
            If ReportScheduler.ScheduledReports.Count > 0 Then

                ' Available reports count
                totalReportsCount = ReportScheduler.ScheduledReports.Count
                Dim loopTableOperations As DataTableOperations

                For iReportDetailCount = 0 To ReportScheduler.ScheduledReports.Count - 1

                    ' continueExport starts False for each report and is then set from
                    ' ExportScheduledReport. It alone decides whether the report's work table is
                    ' cleared after the export.
                    continueExport = False
                    loopTableOperations = New DataTableOperations()
                    Try
                        loopTableOperations.CheckAndCreateDatabaseAndCommonTables(ReportScheduler.DatabaseName, ReportScheduler.IsRunNow, ReportScheduler.TaskName)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()-loop", ex.Message)
                    Finally
                        objTableOperations = Nothing
                    End Try

                    ' Cleared for each report, so delivery and permission messages from one report
                    ' do not carry into the next report's export.
                    ReportScheduler.ExportStatusMessage = ""

                    ' The flag is read once per report, here. A cancel that arrives during a
                    ' report takes effect at the next pass, after the current report has been
                    ' exported.
                    If Not IsDataCollectionCanceled Then

                        If eventSource Is Nothing Then
                            eventSource = New TaskRunnerStatusUpdateEventSource()
                        End If

                        ' The Report Name prefix in this text is what the status handler stores in
                        ' lastReportName. The prefix is removed again before the task details
                        ' update below.
                        eventSource.OnTaskRunnerStatusUpdate("Report Name : " & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName, "Retrieving details from database..")

                        Call GetTaskReportPropertiesTo(ReportScheduler.ScheduledReports(iReportDetailCount).ReportName, iReportDetailCount)

                        ' A report needs at least one delivery target. Targets are tried in order:
                        ' output folder, then publish URL, then e-mail. A later one is checked
                        ' only when the earlier ones have not succeeded. For example, an
                        ' unwritable folder with a valid library passes on the library, but the
                        ' folder's failure text stays in ExportStatusMessage.
                        If ReportScheduler.Settings.OutputFolder <> "" Or ReportScheduler.Settings.PublishUrl <> "" Or ReportScheduler.Settings.EmailRecipients <> "" Then
                            If ReportScheduler.Settings.OutputFolder <> "" Then

                                If ReportScheduler.CanWriteToFolder(ReportScheduler.Settings.OutputFolder) Then
                                    isDeliveryPathSuccess = True
                                Else
                                    ReportScheduler.ExportStatusMessage += vbCrLf & vbCrLf & ReportScheduler.UnableToCreateFileMessage
                                    isDeliveryPathSuccess = False
                                End If
                            End If

                            If Not isDeliveryPathSuccess AndAlso ReportScheduler.Settings.PublishUrl <> "" Then
                                If CBool(ReportScheduler.IsValidLibraryToPublish(ReportScheduler.Settings.PublishUrl)) Then
                                    isDeliveryPathSuccess = True
                                Else
                                    ReportScheduler.ExportStatusMessage += vbCrLf & vbCrLf & " -> Unable to publish the report in the specified url. Refer the log file."
                                    isDeliveryPathSuccess = False
                                End If
                            End If

                            'If the e-mail address is not empty then assign success flag to true and collect the data
                            If Not isDeliveryPathSuccess AndAlso ReportScheduler.Settings.EmailRecipients <> "" Then
                                isDeliveryPathSuccess = True
                            End If

                            If isDeliveryPathSuccess Then
                                eventSource.OnTaskRunnerStatusUpdate("Collecting data..", 0)
                                ' An empty level means the name is not a built-in report. It is
                                ' then treated as an ad-hoc report whose saved settings name a
                                ' base report, and that base report's level becomes the category
                                ' used below.
                                TaskReportCategoryName = Trim(ReportScheduler.GetReportLevel(ReportScheduler.ScheduledReports(iReportDetailCount).ReportName))

                                If TaskReportCategoryName = "" Then
                                    ReportScheduler.IsAdHocExport = True
                                    ReportSelection.DatabaseManager.LoadCustomReportSettings(ReportScheduler.ScheduledReports(iReportDetailCount).ReportName, ReportScheduler.AdHocReportName, ReportScheduler.CustomFieldsText, ReportScheduler.CustomReportCriteria)
                                    TaskReportCategoryName = ReportScheduler.GetReportLevel(ReportScheduler.AdHocReportName)
                                    ' The work table is created under the base report's name for
                                    ' ad-hoc reports and under the scheduled name otherwise. The
                                    ' cancel path and the clearing after export use the same
                                    ' choice of name.
                                    Call CreateRequestedDatabaseTable(ReportScheduler.DatabaseName, ReportScheduler.AdHocReportName, TaskReportCategoryName, ReportScheduler.IsRunNow, ReportScheduler.TaskName, TaskTableName, ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, ReportScheduler.ScheduledReports(iReportDetailCount).ViewName, ReportScheduler.ScheduledReports(iReportDetailCount).MetadataFormat)
                                Else
                                    ReportScheduler.IsAdHocExport = False
                                    Call CreateRequestedDatabaseTable(ReportScheduler.DatabaseName, ReportScheduler.ScheduledReports(iReportDetailCount).ReportName, TaskReportCategoryName, ReportScheduler.IsRunNow, ReportScheduler.TaskName, TaskTableName, ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, ReportScheduler.ScheduledReports(iReportDetailCount).ViewName, ReportScheduler.ScheduledReports(iReportDetailCount).MetadataFormat)

                                End If

                                ' Each category follows the same steps: build the collector
                                ' through the factory, copy the date range into the shared values,
                                ' point eventSource at the collector and set the report name. It
                                ' then runs collection unless an IIS log check fails, and finally
                                ' takes over the collector's lists of missing and denied log
                                ' folders.
                                Select Case TaskReportCategoryName
                                    Case "Web Application"
                                        Dim objWebApp As SiteUsageReports.WebApplicationReportCategory2 = Nothing
                                        scopeCode = GetScopeCode("Web Application", ReportScheduler.ScheduledReports(iReportDetailCount).ReportScope)
                                        Try

                                            ' The factory receives the date range as text through
                                            ' CStr, along with the category code WEBAPPLICATION.
                                            ' CType throws if another type comes back, and the
                                            ' Catch logs that as a failure for this report.
                                            objWebApp = CType(SiteUsageReports.ReportFactory.CreateReportCategory(ReportScheduler.DatabaseName, "WEBAPPLICATION", scopeCode, ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, "", ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeDays, ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeType, CStr(ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeStart), CStr(ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeEnd), True, ReportScheduler.IsRunNow, ReportScheduler.TaskName, "Default", "", ""), SiteUsageReports.WebApplicationReportCategory2)
                                            CollectDataFor = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeType
                                            ReportDays = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeDays
                                            ReportStartDate = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeStart
                                            ReportEndDate = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeEnd
                                            Windows.Forms.Application.DoEvents()

                                        Catch ex As Exception
                                            allReportSuccess = False
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- Web Application, Reporting.ReportManager.GetReportCategoryInstance" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)
                                        End Try

                                        If Not objWebApp Is Nothing Then

                                            Try
                                                ' Because eventSource is WithEvents, this assignment
                                                ' moves the form's handlers onto the collector's
                                                ' source. Its progress, marquee and cancel events
                                                ' then update this window, and a later CanCancel
                                                ' raises cancel on it.
                                                eventSource = objWebApp.StatusUpdateSource
                                                If Not ReportScheduler.IsAdHocExport Then
                                                    objWebApp.SetReportName(ReportScheduler.ScheduledReports(iReportDetailCount).ReportName)
                                                Else
                                                    objWebApp.SetReportName(ReportScheduler.AdHocReportName)

                                                End If
                                                Call Windows.Forms.Application.DoEvents()

                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData() - Web Application, SetTabName" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)
                                            End Try

                                            Try

                                                Dim boolMetric As Boolean = True

                                                ' Page Visits reads IIS logs, so it runs only when
                                                ' the IIS log directories are configured. Otherwise
                                                ' the report is marked failed and logged, and the
                                                ' export further down still runs with
                                                ' allReportSuccess False.
                                                If ReportScheduler.ScheduledReports(iReportDetailCount).ReportName = "Page Visits" Then

                                                    If Not CheckIISLogUsageSettings() Then
                                                        boolMetric = False
                                                        allReportSuccess = False
                                                        ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()", "This Report [Report name: " & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "] requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet. To configure, Go to Tools menu and click SharePoint Farm Reporter Settings (IIS Log Files Directory).")
                                                    End If
                                                End If

                                                If boolMetric Then
                                                    objWebApp.StartDataCollection(IsDataCollectionCanceled, ReportScheduler.IsPrintOnly)

                                                    ' When the collector reports missing paths, both
                                                    ' shared folder lists are replaced by the
                                                    ' collector's lists, so the export sees only this
                                                    ' report's folders.
                                                    If objWebApp.GetHasMissingPaths() Then
                                                        If ReportScheduler.DeniedDirectories.Count > 0 Then
                                                            ReportScheduler.DeniedDirectories.Clear()
                                                        End If

                                                        If ReportScheduler.MissingDirectories.Count > 0 Then
                                                            ReportScheduler.MissingDirectories.Clear()
                                                        End If

                                                        ReportScheduler.DeniedDirectories = objWebApp.GetEmptyLogFolders()
                                                        ReportScheduler.MissingDirectories = objWebApp.GetMissingLogFolders()

                                                    End If

                                                    allReportSuccess = True
                                                    Call Windows.Forms.Application.DoEvents()

                                                End If

                                            Catch ex As Exception
                                                allReportSuccess = False
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- Web Application, GetDetails" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)
                                            End Try
                                        Else
                                            allReportSuccess = False
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, "Unable to collect data. Please verify the input.")
                                        End If

                                        If Not objWebApp Is Nothing Then
                                            objWebApp = Nothing
                                        End If

                                    Case "Site"

                                        Dim objSiteCollection As SiteUsageReports.SiteUsageReporter = Nothing
                                        ' An invalid site URL marks the report failed without
                                        ' logging anything here. The export below still runs with
                                        ' allReportSuccess False.
                                        If SiteUsageReports.CommonFunctions2.IsValidWeb2(ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl) Then
                                            scopeCode = GetScopeCode("Site", ReportScheduler.ScheduledReports(iReportDetailCount).ReportScope)
                                            Try

                                                'Object Creation for the corresponding report category
                                                objSiteCollection = CType(SiteUsageReports.ReportFactory.CreateReportCategory(ReportScheduler.DatabaseName, "SITE", scopeCode, ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, "", ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeDays, ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeType, CStr(ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeStart), CStr(ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeEnd), True, ReportScheduler.IsRunNow, ReportScheduler.TaskName, "", "", ReportScheduler.ScheduledReports(iReportDetailCount).Accounts), SiteUsageReports.SiteUsageReporter)
                                                CollectDataFor = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeType
                                                ReportDays = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeDays
                                                ReportStartDate = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeStart
                                                ReportEndDate = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeEnd
                                                Windows.Forms.Application.DoEvents()
                                            Catch ex As Exception
                                                allReportSuccess = False
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- Site, Reporting.ReportManager.GetReportCategoryInstance" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)
                                            End Try

                                            If Not objSiteCollection Is Nothing Then

                                                Try

                                                    ' Site and List collectors expose their source as
                                                    ' TaskRunnerEvents rather than StatusUpdateSource.
                                                    ' The handlers move over in the same way as for Web
                                                    ' Application.
                                                    eventSource = objSiteCollection.TaskRunnerEvents
                                                    If Not ReportScheduler.IsAdHocExport Then
                                                        objSiteCollection.SetReportName(ReportScheduler.ScheduledReports(iReportDetailCount).ReportName)
                                                    Else
                                                        objSiteCollection.SetReportName(ReportScheduler.AdHocReportName)

                                                    End If

                                                    Call Windows.Forms.Application.DoEvents()

                                                Catch ex As Exception
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- Site, SetTabName" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)
                                                End Try

                                                Try

                                                    Dim boolMetric As Boolean = True

                                                    ' Site User Logon is the Site report that needs the
                                                    ' IIS log directories to be configured.
                                                    If ReportScheduler.ScheduledReports(iReportDetailCount).ReportName = "Site User Logon" Then
                                                        If Not CheckIISLogUsageSettings() Then
                                                            boolMetric = False
                                                            allReportSuccess = False
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()", "This Report [Report name: " & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "] requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet. To configure, Go to Tools menu and click SharePoint Farm Reporter Settings (IIS Log Files Directory).")
                                                        End If
                                                    End If

                                                    If boolMetric Then
                                                        objSiteCollection.StartDataCollection(IsDataCollectionCanceled, ReportScheduler.IsPrintOnly)

                                                        If objSiteCollection.GetHasMissingPaths() Then
                                                            If ReportScheduler.DeniedDirectories.Count > 0 Then
                                                                ReportScheduler.DeniedDirectories.Clear()
                                                            End If

                                                            If ReportScheduler.MissingDirectories.Count > 0 Then
                                                                ReportScheduler.MissingDirectories.Clear()
                                                            End If

                                                            ReportScheduler.DeniedDirectories = objSiteCollection.GetEmptyLogFolders()
                                                            ReportScheduler.MissingDirectories = objSiteCollection.GetMissingLogFolders()

                                                        End If

                                                        allReportSuccess = True
                                                        Call Windows.Forms.Application.DoEvents()

                                                    End If

                                                Catch ex As Exception
                                                    allReportSuccess = False
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- Site, GetDetails" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)
                                                End Try
                                            Else
                                                allReportSuccess = False
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, "Unable to collect data. Please verify the input.")
                                            End If

                                            If Not objSiteCollection Is Nothing Then
                                                objSiteCollection = Nothing
                                            End If
                                        Else
                                            allReportSuccess = False
                                        End If

                                    Case "List"

                                        scopeCode = GetScopeCode("List", ReportScheduler.ScheduledReports(iReportDetailCount).ReportScope)
                                        ' Scopes 1 and 2 cover a site and its lists, so the URL is
                                        ' validated as a site. Scope 3, a single list, and the
                                        ' unknown scope 0 validate it as a list.
                                        If (scopeCode = 1 Or scopeCode = 2) Then
                                            boolListExist = SiteUsageReports.CommonFunctions2.IsValidWeb2(ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl)
                                        Else
                                            boolListExist = SiteUsageReports.CommonFunctions2.IsValidList2(ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, True, True)
                                        End If

                                        If boolListExist Then

                                            Dim objList As SiteUsageReports.AuditReportGenerator = Nothing
                                            Try

                                                objList = CType(SiteUsageReports.ReportFactory.CreateReportCategory(ReportScheduler.DatabaseName, "LIST", scopeCode, ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, ReportScheduler.ScheduledReports(iReportDetailCount).ListTemplate, ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeDays, ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeType, CStr(ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeStart), CStr(ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeEnd), True, ReportScheduler.IsRunNow, ReportScheduler.TaskName, ReportScheduler.ScheduledReports(iReportDetailCount).ViewName, ReportScheduler.ScheduledReports(iReportDetailCount).MetadataFormat, ReportScheduler.ScheduledReports(iReportDetailCount).Accounts), SiteUsageReports.AuditReportGenerator)
                                                CollectDataFor = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeType
                                                ReportDays = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeDays
                                                ReportStartDate = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeStart
                                                ReportEndDate = ReportScheduler.ScheduledReports(iReportDetailCount).DateRangeEnd
                                                Windows.Forms.Application.DoEvents()

                                            Catch ex As Exception
                                                allReportSuccess = False
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- List, Reporting.ReportManager.GetReportCategoryInstance" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)
                                            End Try

                                            If Not objList Is Nothing Then

                                                Try
                                                    eventSource = objList.TaskRunnerEvents
                                                    If Not ReportScheduler.IsAdHocExport Then
                                                        objList.SetReportName(ReportScheduler.ScheduledReports(iReportDetailCount).ReportName)
                                                    Else
                                                        objList.SetReportName(ReportScheduler.AdHocReportName)

                                                    End If

                                                    Call Windows.Forms.Application.DoEvents()
                                                Catch ex As Exception
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- List, SetTabName" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)
                                                End Try

                                                Try

                                                    Dim boolMetric As Boolean = True

                                                    ' List Visits is the List report that needs the IIS
                                                    ' log directories to be configured.
                                                    If ReportScheduler.ScheduledReports(iReportDetailCount).ReportName = "List Visits" Then

                                                        If Not CheckIISLogUsageSettings() Then
                                                            boolMetric = False
                                                            allReportSuccess = False
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()", "This Report [Report name: " & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "] requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet. To configure, Go to Tools menu and click SharePoint Farm Reporter Settings (IIS Log Files Directory).")
                                                        End If
                                                    End If

                                                    If boolMetric Then
                                                        objList.StartDataCollection(IsDataCollectionCanceled, ReportScheduler.IsPrintOnly)

                                                        If objList.GetHasMissingPaths() Then
                                                            If ReportScheduler.DeniedDirectories.Count > 0 Then
                                                                ReportScheduler.DeniedDirectories.Clear()
                                                            End If

                                                            If ReportScheduler.MissingDirectories.Count > 0 Then
                                                                ReportScheduler.MissingDirectories.Clear()
                                                            End If

                                                            ReportScheduler.DeniedDirectories = objList.GetEmptyLogFolders()
                                                            ReportScheduler.MissingDirectories = objList.GetMissingLogFolders()

                                                        End If

                                                        allReportSuccess = True
                                                        Call Windows.Forms.Application.DoEvents()

                                                    End If
                                                Catch ex As Exception
                                                    allReportSuccess = False

                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- List, GetDetails" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, ex.Message)
                                                End Try

                                            Else
                                                allReportSuccess = False
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.ScheduledReports(iReportDetailCount).ReportUrl, "Unable to collect data. Please verify the input.")
                                            End If

                                            If Not objList Is Nothing Then
                                                objList = Nothing
                                            End If
                                        Else
                                            allReportSuccess = False

                                        End If
                                End Select

                                TaskDelivery = Nothing
                            End If

                        Else
                            'Writes the Record into the Error Log File
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()- Export" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, "Unable to find any delivery option.")

                        End If

                        ' Permission errors are gathered only after a collection that reached its
                        ' end, so their text is part of ExportStatusMessage when the report is
                        ' exported.
                        If allReportSuccess Then
                            'Write permission errors if any
                            WritePermissionErrors()
                        End If

                        'Update the task details of the current report in the database
                        Try
                            ' lastReportName holds the last non-empty report name from a status event,
                            ' which CollectData sent as "Report Name : <name>". The prefix is
                            ' stripped, so "Report Name : Page Visits" becomes "Page Visits". The
                            ' result is used as ReportName and to find the table name.
                            lastReportName = lastReportName.Replace("Report Name : ", "")
                            Dim sConn As New SqlConnection
                            sConn = OpenConnection(ReportScheduler.DatabaseName, ReportScheduler.IsRunNow, ReportScheduler.TaskName, "")
                            ' The row updated is the report's entry in TaskDetailsTable. It is
                            ' found by TaskTableName and by the table name derived from the
                            ' category and the report name. Values are passed as parameters, and
                            ' the integer scopeCode is converted to text for its VarChar
                            ' parameter.
                            Dim sQuery As String = "UPDATE TaskDetailsTable " & _
                                                   " SET TaskName=@pTaskName,ReportCategory=@pReportCategory,ReportName=@pReportName,Scope=@pScope WHERE TableName=@pTableName" & _
                                                   " AND TaskTableName=@pTaskTableName"

                            Using sqlCmd As New SqlCommand(sQuery, sConn)
                                With sqlCmd.Parameters
                                    .Add("@pTaskName", SqlDbType.VarChar).Value = ReportScheduler.TaskName
                                    .Add("@pTableName", SqlDbType.VarChar).Value = GetTableName(TaskReportCategoryName, lastReportName)
                                    .Add("@pTaskTableName", SqlDbType.VarChar).Value = TaskTableName
                                    .Add("@pReportCategory", SqlDbType.VarChar).Value = TaskReportCategoryName
                                    .Add("@pReportName", SqlDbType.VarChar).Value = lastReportName
                                    .Add("@pScope", SqlDbType.VarChar).Value = scopeCode
                                End With
                                sqlCmd.ExecuteNonQuery()
                            End Using

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "Insert values to task details table1", ex.Message)
                        End Try

                        ' ExportScheduledReport receives whether collection succeeded and the
                        ' cancel flag, and returns whether the export succeeded. That result
                        ' drives the table clearing below and is shared with SaveTaskHistory
                        ' through continueExport.
                        continueExport = ReportScheduler.ExportScheduledReport(iReportDetailCount, allReportSuccess, IsDataCollectionCanceled)

                        completedReportsCount += 1

                        Try
                            ' Overall progress counts finished reports. With 3 reports, CInt gives
                            ' 33 after the first (33.33), 67 after the second (66.67) and 100
                            ' after the third.
                            TaskOverAllPercentageCompleted = CInt(completedReportsCount * 100 / totalReportsCount)
                            eventSource.OnTaskRunnerStatusUpdate(TaskOverAllPercentageCompleted)

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, ex.Message)

                        End Try
                    Else
                        ' Cancel path: the work table under this report's name is cleared and the
                        ' loop ends, so no later report runs. The ad-hoc check chooses the table
                        ' name the same way as after an export.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()", "Data collection has been canceled")
                        If ReportScheduler.IsAdHocExport Then
                            clearTaskTable(ReportScheduler.DatabaseName, ReportScheduler.AdHocReportName, TaskReportCategoryName, ReportScheduler.IsRunNow, ReportScheduler.TaskName, TaskTableName)
                            Exit For
                        End If
                        clearTaskTable(ReportScheduler.DatabaseName, ReportScheduler.ScheduledReports(iReportDetailCount).ReportName, TaskReportCategoryName, ReportScheduler.IsRunNow, ReportScheduler.TaskName, TaskTableName)
                        Exit For
                    End If

                    Call Windows.Forms.Application.DoEvents()
                    ReportScheduler.ExportStatusMessage = ""

                    ' A successful export clears the work table. After an unsuccessful export the
                    ' table stays in the database, and only a log line records it.
                    If continueExport Then
                        If ReportScheduler.IsAdHocExport Then
                            clearTaskTable(ReportScheduler.DatabaseName, ReportScheduler.AdHocReportName, TaskReportCategoryName, ReportScheduler.IsRunNow, ReportScheduler.TaskName, TaskTableName)
                        Else
                            clearTaskTable(ReportScheduler.DatabaseName, ReportScheduler.ScheduledReports(iReportDetailCount).ReportName, TaskReportCategoryName, ReportScheduler.IsRunNow, ReportScheduler.TaskName, TaskTableName)
                        End If

                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()" & vbTab & ReportScheduler.ScheduledReports(iReportDetailCount).ReportName & "-" & ReportScheduler.TaskName, "UnSuccessful export, Table not deleted in the database.")
                    End If
                Next
            Else
                ' Reached when GetTaskReportsDetails added no reports for the task, for example
                ' because ReportSettings.xml was missing.
                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CollectData()" & vbTab & ReportScheduler.TaskName, "Reports Count is 0")

            End If
        End If
    End Sub

    Private Function CheckAndCreatePowerReportsFolder() As Boolean
        Dim bIsPowerReportsFolderCreated As Boolean = False
        Dim strDirectoryPath As String

        Try

            'This is for checking whether the folder 'PowerReports' exists or not and if not create the folder
            strDirectoryPath = CommonAppDataPath & "\PowerReports"
            ' Directory.CreateDirectory returns without error when the folder already exists.
            ' False is therefore returned only when the folder could not be created or reached.
            Directory.CreateDirectory(strDirectoryPath)
            bIsPowerReportsFolderCreated = True
        Catch ex As Exception
            bIsPowerReportsFolderCreated = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CheckAndCreatePowerReportsFolder()", ex.Message)

        End Try
        Return bIsPowerReportsFolderCreated
    End Function

    Private Sub ProcessStatusUpdater_ProcessStart(sender As Object, e As ProcessStartEventArgs) Handles ProcessStatusUpdater.ProcessStart

        Try
            ' Only the CheckSharePoint process is handled. The check updates IsSharePointAvailable
            ' for whatever reads it next.
            Select Case e.ProcessName
                Case "CheckSharePoint"
                    CheckSharpointVersion()
            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "ProcessStatusUpdater_ProcessStart()", ex.Message)
        End Try
    End Sub

    'Handle the Cancel during GUI Process
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        ' Close goes through OnClosing, which asks for confirmation while the worker is alive.
        Close()
    End Sub

    ''' <summary>
    ''' Requests cancellation. The shared flag is set first, so CollectData stops before its next
    ''' report even when raising the event fails. The cancel event is then raised with False, which
    ''' this form's handler turns into a disabled Cancel button. With no eventSource yet, the raise
    ''' throws and is logged, but the flag stays set. The result is False in every case.
    ''' </summary>
    Private Function CanCancel() As Boolean
        Try
            IsDataCollectionCanceled = True
            eventSource.OnTaskRunnerCancel(False)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CanCancel()", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Target of CancelCallBackFunction; it runs on the form's thread because it is only reached
    ''' through Invoke.
    ''' </summary>
    Private Sub TaskRunnerCancelEventButtonMarquee(ByVal bEnabled As Boolean)
        CancelButton.Enabled = bEnabled
    End Sub

    ''' <summary>
    ''' Target of the ProgressStyleDelegate in the marquee handler; it runs on the progress bar's
    ''' thread.
    ''' </summary>
    Private Sub TaskRunnerMarquee(ByVal style As ProgressBarStyle)
        ReportProgressBar.Style = style
    End Sub

    ''' <summary>
    ''' Sets the same flag as CanCancel, so a cancel raised through eventSource from elsewhere also
    ''' stops CollectData before its next report. The Cancel button state is changed through
    ''' Invoke, on the thread that owns the form.
    ''' </summary>
    Private Sub eventSource_TaskRunnerCancel(sender As Object, bEnabled As Boolean) Handles eventSource.TaskRunnerCancel
        Try
            ' Sets the same flag CanCancel sets, so a cancel raised by a collector through its
            ' source also stops CollectData before its next report.
            IsDataCollectionCanceled = True
            cancelReceived = True
            StatusLabel.Text = "Task canceled by the user. Finishing process... Please wait..."
            Invoke(CancelCallBackFunction, New Object() {bEnabled})
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "eventSource_TaskRunnerCancel()", ex.Message)
        End Try
    End Sub

    Private Sub eventSource_TaskRunnerMarquee(sender As Object, bMarquee As Boolean) Handles eventSource.TaskRunnerMarquee
        ' True shows the marquee for work of unknown length, and False shows block style for
        ' percentage progress. The style change is marshalled to the bar's thread through Invoke.
        If bMarquee Then
            ReportProgressBar.Invoke(New ProgressStyleDelegate(AddressOf TaskRunnerMarquee), New Object() {ProgressBarStyle.Marquee})
        Else
            ReportProgressBar.Invoke(New ProgressStyleDelegate(AddressOf TaskRunnerMarquee), New Object() {ProgressBarStyle.Blocks})
        End If
    End Sub

    Private Sub eventSource_TaskRunnerStatusUpdate(sender As Object, e As TaskRunnerStatusUpdateEventArgs) Handles eventSource.TaskRunnerStatusUpdate
        Try
            ' Empty fields leave the labels unchanged, so an event that carries only a percentage
            ' does not blank the report name or the status text.
            If Not String.IsNullOrEmpty(e.ReportName) Then
                ReportNameLabel.Text = e.ReportName
                lastReportName = e.ReportName
            End If
            If Not String.IsNullOrEmpty(e.SourceText) Then
                StatusLabel.Text = e.SourceText
            End If
            Try
                ' The inner Try discards a percentage outside the bar's range, which would make
                ' the Value setter throw. The overall bar below is then still updated.
                ReportProgressBar.Value = e.PercentageCompleted
            Catch ex As Exception
            End Try
            ' CollectData sets this after each report to a value from 0 to 100.
            OverallProgressBar.Value = TaskOverAllPercentageCompleted
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "TaskRunnerStatusUpdate()", "Percentage Completed: " & CStr(e.PercentageCompleted), ex.Message)
        End Try
    End Sub

    Private Sub ElapsedTimer_Tick(sender As Object, e As EventArgs) Handles ElapsedTimer.Tick
        Dim elapsed As TimeSpan
        Try
            If ReportScheduler.ExecutionTimer.IsRunning Then
                elapsed = ReportScheduler.ExecutionTimer.Elapsed
                ' Shows days.hours:minutes:seconds, each at least two digits. For example, 1 day,
                ' 2 hours, 3 minutes and 4 seconds shows as 01.02:03:04. Once the stopwatch stops,
                ' the label is no longer updated and keeps the final time.
                TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds)
            End If
        Catch ex As Exception
            TimeLabel.Text = String.Empty
        End Try
    End Sub

    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
    End Sub

    ''' <summary>
    ''' Shows the licence state that ReportScheduler.CheckLicense read in the status line.
    ''' </summary>
    Public Sub UpdateStatusDisplay()
        If ReportScheduler.IsEvaluationMode Then
            StatusLabel.Text = ReportScheduler.EvaluationMessage
        End If
    End Sub

    ''' <summary>
    ''' A stopped run offers no Cancel; a run that may go on does.
    ''' </summary>
    Public Sub SetButtonStates(ByVal isStopped As Boolean, ByVal canCancel As Boolean)
        ' Example: isStopped False with canCancel True enables the button; each of the other three
        ' pairs disables it.
        CancelButton.Enabled = canCancel AndAlso Not isStopped
    End Sub

    Public Sub SetControlsEnabled(ByVal enabled As Boolean)
        ' Disabling the group also disables every control inside it, since Windows Forms child
        ' controls follow their container's Enabled state.
        StatusGroup.Enabled = enabled
    End Sub

#End Region

End Class
