' Shows one run of a reporting task: the task name, its start, end and elapsed time, a results
' grid with one row per report, and a settings grid that lists how each report was collected and
' delivered. Load and the Up and Down buttons run the same sequence: set the time boxes, rebuild
' the results grid from the run's TaskHistory.xml, render the settings grid, then enable
' navigation. The order matters because the rebuild reads StartTimeBox and EndTimeBox, and the
' settings pass uses the taskRecords list that the rebuild fills. A second pass adds reports that
' the history file lists but that have no row yet, marks them as terminated and takes their export
' columns from the shared export-settings file. Clicking a cell opens an exported file or a
' remarks dialog, and Export writes the results grid to an HTML page.
Imports AboutDialogs
Imports System.IO
Imports AppMessages
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Namespace Global.AppForms
Partial Public Class TaskActivityForm

#Region "Varibles"

    ''' <summary>
    ''' Label passed to every error-log call in this form except the partial-report handler, which
    ''' passes its own label.
    ''' </summary>
    Const ModuleName As String = "TaskActivityViewer"

    ''' <summary>
    ''' When True, Up and Down copy the task name from the first selected row of sourceGrid after
    ''' moving, so the viewer follows the caller's grid. When False, the name set at load is kept.
    ''' The value is also passed to every ActivityViewerState that Up and Down build.
    ''' </summary>
    Dim followGridSelection As Boolean
    ''' <summary>
    ''' Per-report settings added by FillTaskExportHistoryDetails and GetExportSettings, in
    ''' results-row order, and read by LoadReportSettingsInfoIntoGrid. That method empties the list
    ''' when it finishes, so each navigation step fills it from scratch.
    ''' </summary>
    Dim taskRecords As New List(Of TaskActivityRecord)

    ''' <summary>
    ''' Grid the viewer was opened from. EnableButtons reads its row count and Up and Down read its
    ''' selected row, so it must be set before either runs. With the constructor's default of
    ''' Nothing, those accesses throw, and the surrounding catch blocks log the error.
    ''' </summary>
    Dim sourceGrid As DataGridView
    ''' <summary>
    ''' History position supplied by the caller. Only Load reads it, for the first event's times and
    ''' its first and last flags. Up and Down build their own ActivityViewerState instead of
    ''' changing this one.
    ''' </summary>
    Dim currentState As ActivityViewerState

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Settings of one report within one run. GroupBy, CollectDataFor, StartDate, EndDate,
    ''' DeliverReport and LogFilePath are stored but not shown by LoadReportSettingsInfoIntoGrid.
    ''' LogFilePath is empty for records built in GetExportSettings.
    ''' </summary>
    Public Structure TaskActivityRecord
        Dim ReportName As String
        Dim Url As String
        Dim Scope As String
        Dim ListTemplate As String
        Dim Criteria As String
        Dim GroupBy As String
        Dim Days As Integer
        Dim CollectDataFor As String
        Dim StartDate As DateTime
        Dim EndDate As DateTime
        Dim ExportedPath As String
        Dim ExportedFormat As String
        Dim DeliverReport As String
        Dim PublishedPath As String
        Dim PublishedFormat As String
        Dim PublishedOption As String
        Dim LogFilePath As String
        Dim Name As String
        Dim MetadataSettings As String
        Dim EmailOutboundAddress As String
        Dim EmailAttachmentFormat As String

        ''' <summary>
        ''' The parameter order differs from the field order. After exportedFormatValue come the
        ''' published path, format and option, then the log file path, the email address and
        ''' attachment format, then deliverReport, name and metadata. Both call sites in this form
        ''' follow this parameter order, so match the parameters rather than the field list when
        ''' adding a call.
        ''' </summary>
        Public Sub New(ByVal reportNameValue As String, ByVal urlValue As String, ByVal scopeValue As String, ByVal listTemplateValue As String, ByVal criteriaValue As String, ByVal groupByValue As String, ByVal daysValue As Integer, ByVal collectDataForValue As String, ByVal startDateValue As DateTime, ByVal endDateValue As DateTime, ByVal exportedPathValue As String, ByVal exportedFormatValue As String, ByVal publishedPathValue As String, ByVal publishedFormatValue As String, ByVal publishedOptionValue As String, ByVal logFilePathValue As String, ByVal emailAddressValue As String, ByVal attachmentFormatValue As String, ByVal deliverReportValue As String, ByVal nameValue As String, ByVal metadataValue As String)
            ReportName = reportNameValue
            Url = urlValue
            Scope = scopeValue
            ListTemplate = listTemplateValue
            Criteria = criteriaValue
            GroupBy = groupByValue
            Days = daysValue
            CollectDataFor = collectDataForValue
            StartDate = startDateValue
            EndDate = endDateValue
            ExportedPath = exportedPathValue
            ExportedFormat = exportedFormatValue
            PublishedPath = publishedPathValue
            PublishedFormat = publishedFormatValue
            PublishedOption = publishedOptionValue
            LogFilePath = logFilePathValue
            EmailOutboundAddress = emailAddressValue
            EmailAttachmentFormat = attachmentFormatValue
            DeliverReport = deliverReportValue
            Name = nameValue
            MetadataSettings = metadataValue
        End Sub
    End Structure

#End Region

#Region "Constants"
    Public Const PermissionIssueSuffix As String = " -> Permission issue."
    ''' <summary>
    ''' Shown as the status of reports that the terminated-report pass appends, and of history rows
    ''' with no status when no run is current. It is also the remarks text for rows whose Remarks
    ''' cell is blank.
    ''' </summary>
    Public Const TerminatedAbnormallyStatus As String = "Terminated abnormally."
    ''' <summary>
    ''' Only an exact match counts as complete. Any other recorded status except the terminated text
    ''' is displayed as IncompleteStatus and enables the partial-report button.
    ''' </summary>
    Public Const CompletedStatus As String = "Completed Successfully."
    Public Const IncompleteStatus As String = "Incomplete."
    ''' <summary>
    ''' Replaces a missing or terminated status when MainForm3.CheckRunCurrent returns True for
    ''' either a False or a True argument.
    ''' </summary>
    Public Const RunningStatus As String = "Running"
    Public Const EvaluationExpiredMessage As String = "Evaluation period expired."
#End Region

#Region "Constructor"

    ''' <summary>
    ''' This is the class constructor.
    ''' </summary>
    ''' <remarks>
    ''' This is the class constructor. 
    ''' </remarks>
    Public Sub New(Optional ByVal taskGrid As DataGridView = Nothing, Optional ByVal currentContext As ActivityViewerState = Nothing, Optional ByVal followSelection As Boolean = False)

        '
        ' The InitializeComponent() call is required for Windows Forms designer support.
        '
        InitializeComponent()

        '
        ' Add any constructor code after InitializeComponent() call.
        '

        sourceGrid = taskGrid

        ' Only the Load handler reads this value. Navigation builds a new state object on every
        ' click.
        currentState = currentContext

        ' Decides whether navigation follows sourceGrid's selection, and is passed to each
        ' ActivityViewerState created by Up and Down.
        followGridSelection = followSelection
    End Sub

#End Region

#Region "Form Events"

#Region "Form Load"

    ''' <summary>
    ''' This event will occures while form load.
    ''' </summary>
    Private Sub ExportedFilesList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' All steps share one Try, so a failure at any step still reaches the catch, which
        ' releases the window-update lock taken below.
        Try
            Cursor = Cursors.WaitCursor
            ' The form handle is passed as a 32-bit value. A matching call with 0 follows on both
            ' the normal path and the error path, so the lock is always released.
            GridDisplayFunctions2.LockWindowUpdate(Handle.ToInt32)

            ' The shared task name must be set before the fills below, which build file paths and
            ' filters from it. The task status list names the chosen task in TaskNameCollection.
            TaskNameBox.Text = AppRuntimeHelpers.TaskNameCollection
            AppRuntimeHelpers.TaskName = TaskNameBox.Text

            'update history event time details
            SetTimeInfo(currentState.StartTime, currentState.EndTime)

            'fill start time, end time and other details of selected history event
            FillTaskExportHistoryDetails(currentState.StartTime, currentState.EndTime)

            'load grid for settings used for the  report generation
            LoadReportSettingsInfoIntoGrid()

            'enable the up/down button
            EnableButtons(currentState.IsFirstTaskHistoryEvent, currentState.IsLastTaskHistoryEvent)

            ' Releases the lock before the cursor is restored. When an earlier step throws, both
            ' lines are skipped, so the catch repeats the release.
            Call GridDisplayFunctions2.LockWindowUpdate(0)

            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Call GridDisplayFunctions2.LockWindowUpdate(0)
            ' Only the exception message is logged. The form still opens with whatever the earlier
            ' steps had filled in.
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "ExportedFilesList_Load()", ex.Message)

        End Try

    End Sub

#End Region

#End Region

#Region "Control Events Handlers"

    ''' <summary>
    ''' This event occurs when the form is shown.
    ''' </summary>
    Private Sub TaskActivityForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        ' Clears the selection that the settings grid gets when the form first appears. The
        ' rebuild also calls ClearSelection, but it runs in Load, before the form is shown.
        SettingsGrid.ClearSelection()

    End Sub

    ''' <summary>
    ''' This event will occurs if down button clicked.
    ''' </summary>
    Private Sub DownButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DownButton.Click

        ' Declared as the interface, so MovePrev, the time properties and the first and last flags
        ' are all reached through IReportCollector.
        Dim viewerState As IReportCollector

        Try

            Cursor = Cursors.WaitCursor
            GridDisplayFunctions2.LockWindowUpdate(Handle.ToInt32)

            ' A new state object is built on every click from followGridSelection alone. This form
            ' keeps no position of its own between clicks.
            viewerState = New ActivityViewerState(followGridSelection)
            ' Down moves with MovePrev. The start time, end time and first and last flags used
            ' below are read from this same object after the move.
            viewerState.MovePrev()

            If followGridSelection Then
                ' Needs at least one selected row in sourceGrid. With none, SelectedRows(0) throws
                ' and the rest of the refresh is skipped through the catch.
                TaskNameBox.Text = CStr(sourceGrid.SelectedRows(0).Cells(0).Value)
                ' Set before the rebuild, because the history file path and the row filter are
                ' both built from TaskName.
                AppRuntimeHelpers.TaskName = TaskNameBox.Text
            End If

            'update history event time details
            SetTimeInfo(viewerState.StartTime, viewerState.EndTime)

            'fill start time, end time and other details of selected history event
            FillTaskExportHistoryDetails(viewerState.StartTime, viewerState.EndTime)

            'load grid for settings used for the  report generation
            LoadReportSettingsInfoIntoGrid()

            'enable the up/down button
            EnableButtons(viewerState.IsFirstTaskHistoryEvent, viewerState.IsLastTaskHistoryEvent)

            ' Released on the success path. The catch below releases it as well, so the window is
            ' not left locked after an error.
            Call GridDisplayFunctions2.LockWindowUpdate(0)

            Me.Cursor = Cursors.Default
        Catch exception As Exception
            Call GridDisplayFunctions2.LockWindowUpdate(0)
            ' Logs only the message. The screen keeps whatever the steps before the failure had
            ' already drawn.
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "DownButton_Click()", exception.Message)

        End Try

    End Sub

    ''' <summary>
    ''' This event will occurs if up button clicked.
    ''' </summary>
    Private Sub UPButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpButton.Click

        ' Typed as the interface, as in the Down handler, so MoveNext and the properties read
        ' below go through IReportCollector.
        Dim viewerState As IReportCollector

        Try

            Cursor = Cursors.WaitCursor
            GridDisplayFunctions2.LockWindowUpdate(Handle.ToInt32)

            ' Empties the results rows before moving. FillTaskExportHistoryDetails clears them
            ' again when the start time is not empty, so this clear only makes a difference when
            ' the new event has an empty start time.
            ResultsGrid.Rows.Clear()

            viewerState = New ActivityViewerState(followGridSelection)
            ' Up moves with MoveNext. Its times and flags drive the same refresh sequence that the
            ' Down handler uses.
            viewerState.MoveNext()

            If followGridSelection Then
                ' Same selection rule as the Down handler: column 0 of the first selected row
                ' becomes the task name, and an empty selection ends the refresh in the catch.
                TaskNameBox.Text = CStr(sourceGrid.SelectedRows(0).Cells(0).Value)
                ' Must happen before the rebuild, which reads TaskName for the history folder and
                ' the filter.
                AppRuntimeHelpers.TaskName = TaskNameBox.Text
            End If

            'update history event time details
            SetTimeInfo(viewerState.StartTime, viewerState.EndTime)

            'fill start time, end time and other details of selected history event
            FillTaskExportHistoryDetails(viewerState.StartTime, viewerState.EndTime)

            'load grid for settings used for the  report generation
            LoadReportSettingsInfoIntoGrid()

            'enable the up/down button
            EnableButtons(viewerState.IsFirstTaskHistoryEvent, viewerState.IsLastTaskHistoryEvent)

            ' Lock released on success. The catch repeats this if any step above throws.
            Call GridDisplayFunctions2.LockWindowUpdate(0)

            Me.Cursor = Cursors.Default
        Catch exception As Exception
            Call GridDisplayFunctions2.LockWindowUpdate(0)
            ' The error is logged under this handler's name, and the form stays open.
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "UPButton_Click()", exception.Message)

        End Try

    End Sub

#Region "DataGridView Events"

    ''' <summary>
    ''' This event will occurs if user clicks a cell in the grid.
    ''' </summary>
    Private Sub DataGridView3_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles ResultsGrid.CellClick

        ' Clicks on the header row arrive with RowIndex -1 and are ignored.
        If e.RowIndex <> -1 Then

            ' Columns 4 and 5 are the Exported Path and Published Path link columns, in the order
            ' FillTaskExportHistoryDetails creates them.
            If e.ColumnIndex = 4 Or e.ColumnIndex = 5 Then
                Try
                    ' Cell values are read late-bound. Only a non-empty path is acted on, and any
                    ' error while opening it goes to the catch below.
                    If ResultsGrid(e.ColumnIndex, e.RowIndex).Value.length > 0 Then
                        ' An exported path is checked on disk before it is opened. A published
                        ' path is handed to the shell without any check.
                        If e.ColumnIndex = 4 Then
                            ' Process.Start opens an existing file with the program associated
                            ' with its type.
                            If File.Exists(ResultsGrid(e.ColumnIndex, e.RowIndex).Value) Then
                                If (ResultsGrid(e.ColumnIndex, e.RowIndex).Value.length > 0) Then
                                    Call System.Diagnostics.Process.Start(ResultsGrid(e.ColumnIndex, e.RowIndex).Value.ToString)
                                End If
                            ElseIf Directory.Exists(ResultsGrid(e.ColumnIndex, e.RowIndex).Value) Then
                                MsgBox("Exporting reports may be failed due to insufficient input or Data collection may be canceled by the user.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                            Else
                                ' The last column is "Deliver report on no record". A value of
                                ' "No" selects the message explaining that no file was written
                                ' because that option was off, and any other value gets the
                                ' generic "deleted or renamed" message.
                                Dim deliverWithoutRecords As String = Me.ResultsGrid.Item(Me.ResultsGrid.ColumnCount - 1, e.RowIndex).Value.ToString()
                                If System.String.Equals(deliverWithoutRecords, "No") Then
                                    MsgBox("Unable to find the specified file. File is not available due to 'Deliver report even when there are no records to export' option unchecked in the Power Reports task.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                                Else
                                    MsgBox("Unable to find the specified file. It may be deleted or renamed.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                                End If
                            End If
                        Else
                            ' Column 5 goes to Process.Start with no existence check, so any
                            ' failure shows up through the catch below.
                            Call System.Diagnostics.Process.Start(ResultsGrid(e.ColumnIndex, e.RowIndex).Value.ToString)
                        End If
                    End If
                Catch objException As Exception
                    ' Errors from opening a path are shown to the user in a box, not written to
                    ' the log.
                    MessageBox.Show(objException.Message, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try
            End If

            ' Column 3 is Report Status. A click on a non-empty status opens the remarks for that
            ' row.
            If e.ColumnIndex = 3 Then
                ' A cell with no value compares equal to "" here, so empty status cells open
                ' nothing.
                If ResultsGrid(e.ColumnIndex, e.RowIndex).Value <> "" Then
                    ShowRemarks(e.RowIndex)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the remarks of the report in the given row.
    ''' </summary>
    ''' <param name="rowIndex">Index of the row in the grid.</param>
    Private Sub ShowRemarks(ByVal rowIndex As Integer)

        ' A throwaway dialog is built on every call. The form, the text box and both fonts are
        ' locals that nothing keeps after ShowDialog returns.
        Dim remarksForm As New Form
        Dim RichText As New RichTextBox
        ' Both fonts come from the text box's default font and differ only in style. The bold one
        ' is used for the header line.
        Dim boldFont As New Font(RichText.Font, FontStyle.Bold)
        Dim regularFont As New Font(RichText.Font, FontStyle.Regular)

        Try

            remarksForm.Text = "Remarks"
            remarksForm.StartPosition = FormStartPosition.CenterParent
            RichText.BorderStyle = BorderStyle.Fixed3D
            remarksForm.Controls.Add(RichText)
            RichText.Dock = DockStyle.Fill

            ' Cells are looked up by column name, so the header is correct whatever order the user
            ' has given the columns.
            RichText.Text = "Report Name : " & ResultsGrid.Rows(rowIndex).Cells("Report Name").Value & " ( " & ResultsGrid.Rows(rowIndex).Cells("URL").Value & " )"
            RichText.SelectAll()
            ' SelectAll followed by SelectionFont makes the header text written so far bold.
            RichText.SelectionFont = boldFont

            RichText.AppendText(vbCrLf & " -------------------------------------------------------- ")
            RichText.AppendText(vbCrLf)

            ' Remarks holds the raw status stored by FillTaskExportHistoryDetails. Rows added by
            ' the terminated-report pass never get Remarks set, so they fall through to the
            ' terminated text.
            If Not Trim(ResultsGrid.Rows(rowIndex).Cells("Remarks").Value) = "" Then
                ' These three report names depend on the log-directory setting. When
                ' Common.CheckIISLogUsageSettings returns False, a configuration hint replaces the
                ' stored remarks.
                If ResultsGrid.Rows(rowIndex).Cells("Report Name").Value = "Page Visits" _
                Or ResultsGrid.Rows(rowIndex).Cells("Report Name").Value = "List Visits" _
                Or ResultsGrid.Rows(rowIndex).Cells("Report Name").Value = "Site User Logon" Then
                    If Common.CheckIISLogUsageSettings() = False Then
                        RichText.AppendText("This report [Report Name: " & ResultsGrid.Rows(rowIndex).Cells("Report Name").Value & "] requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet. To configure, Go to Tools->IIS Log Files Directory.")

                    Else
                        RichText.AppendText(ResultsGrid.Rows(rowIndex).Cells("Remarks").Value)
                    End If
                Else
                    RichText.AppendText(ResultsGrid.Rows(rowIndex).Cells("Remarks").Value)
                End If

            Else
                ' A blank Remarks cell is shown as the terminated status text.
                RichText.AppendText(TerminatedAbnormallyStatus)

            End If

            RichText.SelectionFont = regularFont
            RichText.BackColor = Color.WhiteSmoke

            RichText.ReadOnly = True
            ' Modal, so the cell-click handler does not continue until the remarks dialog is
            ' closed.
            remarksForm.ShowDialog()

        Catch exception As Exception
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "ShowRemarks()", exception.Message)
        End Try

    End Sub

#End Region

#Region "Export Event"

    ''' <summary>
    ''' This event will occurs if Export button is clicked.
    ''' </summary>
    Private Sub cmdExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportButton.Click

        ' Starts as Cancel. Only an OK from the folder dialog leads to a file being written.
        Dim [result] As Windows.Forms.DialogResult = Windows.Forms.DialogResult.Cancel
        ' Becomes True when the target file does not exist yet, or when the user agrees to
        ' overwrite it.
        Dim _IsOverwriteSameFileName As Boolean = False
        Dim fbDlg As FolderBrowserDialog = Nothing
        Dim ExcReportName As String
        Dim exportFullPath As String

        Try
            fbDlg = New FolderBrowserDialog()
            Using fbDlg
                fbDlg.Description = "Select the folder to export the details"
                ' SelectedPath is read inside the Using block, before the dialog is disposed at
                ' End Using.
                result = fbDlg.ShowDialog()

                ' The name is built even when the dialog was cancelled. It is only used after the
                ' OK check below.
                ExcReportName = GetExportReportName()
                ' For folder X and task T, the path is X\T[yyyyMMdd hhmmss].htm. Because hh is the
                ' 12-hour hour, an end time of 14:07:09 adds 020709 to the name.
                exportFullPath = fbDlg.SelectedPath + "\" + ExcReportName + ".htm"
            End Using

            If result = Windows.Forms.DialogResult.OK Then
                ' An existing file is replaced only after a Yes. Answering No leaves the flag
                ' False, and nothing is written.
                If System.IO.File.Exists(exportFullPath) Then
                    If MessageBox.Show("The specified file '" + exportFullPath + "' is already exists. Do you want to overwrite the previous file?", "Export file", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        _IsOverwriteSameFileName = True
                    End If
                Else
                    _IsOverwriteSameFileName = True
                End If

                ' AndAlso keeps ExportAsHtml from running when overwriting was declined. The
                ' success box appears only when ExportAsHtml returns True.
                If _IsOverwriteSameFileName AndAlso ExportAsHtml(exportFullPath) Then
                    MsgBox("Exported sucessfully in the following path." & vbCrLf & vbCrLf & exportFullPath, MsgBoxStyle.Information, Common.Product._shortName)
                End If

            End If

        Catch ex As Exception
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "cmdExport_Click()", ex.Message)
        Finally
            ' Runs on every path, including when the dialog threw before the Using block finished.
            If fbDlg IsNot Nothing Then
                fbDlg.Dispose()
                fbDlg = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' This function is genetes the report name for exporting.
    ''' </summary>
    ''' <returns>String</returns>
    Private Function GetExportReportName() As String

        ' Holds the end time when there is one and otherwise the start time, hence the combined
        ' name.
        Dim startEndTime As DateTime
        Dim exportReportName As String = ""

        Try
            ' The end time is preferred. An end box that is empty or only spaces falls back to the
            ' start time.
            If Trim(EndTimeBox.Text) <> "" Then
                startEndTime = Common.FormatDateTime(EndTimeBox.Text)
            Else
                startEndTime = Common.FormatDateTime(StartTimeBox.Text)
            End If

            ' The brackets and the space inside the format string stay in the file name. Example:
            ' task T with an end time of 09:05:03 on a given day gives T[<yyyyMMdd> 090503].
            exportReportName = TaskNameBox.Text & "[" & startEndTime.ToString("yyyyMMdd hhmmss") & "]"

        Catch ex As Exception
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "GetExportReportName()", ex.Message)
        End Try

        ' When parsing fails, the error is logged and the name stays empty, so the export path
        ' becomes the folder followed by \.htm.
        Return exportReportName
    End Function

#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' This function will load and Fill Settings Grid.
    ''' </summary>
    Private Sub LoadReportSettingsInfoIntoGrid()

        ' Rebuilds the settings grid from scratch on every call, as a two-column field and value
        ' list with its headers hidden.
        Try

            SettingsGrid.Rows.Clear()
            SettingsGrid.Columns.Clear()

            SettingsGrid.ColumnHeadersVisible = False
            SettingsGrid.Columns.Add("Field Name", "Field Name")
            SettingsGrid.Columns.Add("Value", "Value")

            ' An empty list, or a first record with an empty ReportName, shows one "No data is
            ' available" row. Only the first record's name is tested.
            If taskRecords.Count > 0 Then
                If taskRecords(0).ReportName = "" Then
                    SettingsGrid.Rows.Add()
                    SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "No data is available"
                Else

                    ' Each record becomes a block: a bold silver header row with the report name,
                    ' then Scope, URL and Criteria, then optional groups only when they have a
                    ' value. Example: a record with an export path, no publish option, email, list
                    ' template, name or metadata, and Days 7 gives 7 rows: name, Scope, URL,
                    ' Criteria, Exported Path, Exported Format and Days.
                    For i As Integer = 0 To taskRecords.Count - 1

                        SettingsGrid.Rows.Add()
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Report Name"
                        ' Each styled cell gets its own new bold Font built from the grid's font.
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Style.Font = New Font(SettingsGrid.Font, FontStyle.Bold)
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Style.BackColor = Color.Silver
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).ReportName
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Style.Font = New Font(SettingsGrid.Font, FontStyle.Bold)
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Style.BackColor = Color.Silver

                        SettingsGrid.Rows.Add()
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Scope"
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).Scope

                        SettingsGrid.Rows.Add()
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "URL"
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).Url

                        SettingsGrid.Rows.Add()
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Criteria"
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).Criteria
                        ' Criteria can be long, so its value cell wraps. The row auto-sizing set
                        ' below lets the row grow to show the wrapped text.
                        SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Style.WrapMode = DataGridViewTriState.True

                        ' The export path and export format appear as a pair, and only when a path
                        ' was recorded.
                        If taskRecords(i).ExportedPath.Length > 0 Then
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Exported Path"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).ExportedPath
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Exported Format"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).ExportedFormat
                        End If

                        ' The publish group depends on PublishedOption, not on the path, and shows
                        ' all three publish fields when the option is set.
                        If taskRecords(i).PublishedOption.Length > 0 Then
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Published Path"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).PublishedPath
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Published Format"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).PublishedFormat
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Published Option"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).PublishedOption
                        End If

                        ' The address and the attachment format appear together, and only when an
                        ' address is set.
                        If taskRecords(i).EmailOutboundAddress.Length > 0 Then
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Email Outbound Address"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).EmailOutboundAddress
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Email Attachment Format"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).EmailAttachmentFormat
                        End If

                        ' List Template, Name and Metadata rows appear only when non-empty. The
                        ' terminated-report pass fills them only for reports of the LIST category.
                        If taskRecords(i).ListTemplate <> "" Then
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "List Template"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).ListTemplate
                        End If

                        If taskRecords(i).Name <> "" Then
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Name"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).Name
                        End If

                        If taskRecords(i).MetadataSettings <> "" Then
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Metadata Settings"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).MetadataSettings
                        End If

                        ' Days 0 is the reset value in both fill paths, so reports without the
                        ' N-days option get no Days row.
                        If taskRecords(i).Days > 0 Then
                            SettingsGrid.Rows.Add()
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "Days"
                            SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(1).Value = taskRecords(i).Days
                        End If

                    Next

                End If

            Else

                SettingsGrid.Rows.Add()
                SettingsGrid.Rows(SettingsGrid.RowCount - 1).Cells(0).Value = "No data is available"

            End If

            ' Layout settings are applied again after every rebuild, because Columns.Clear removed
            ' the column objects that held the previous settings.
            SettingsGrid.ScrollBars = ScrollBars.Both
            SettingsGrid.MultiSelect = False
            ' Field names size to their content, and the value column fills the remaining width.
            SettingsGrid.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            SettingsGrid.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            SettingsGrid.Columns(0).Resizable = Windows.Forms.DataGridViewTriState.True
            SettingsGrid.Columns(1).Resizable = Windows.Forms.DataGridViewTriState.True
            SettingsGrid.AllowUserToResizeColumns = True
            ' Rows grow to fit their cells, which shows wrapped Criteria text in full.
            SettingsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            SettingsGrid.AutoResizeRows()
            SettingsGrid.ClearSelection()

        Catch ex As Exception
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "LoadReportSettingsInfoIntoGrid()", ex.Message)

        End Try
        ' Outside the Try, so the list is emptied even after an error. The next rebuild then
        ' starts from an empty list instead of adding to this one.
        If Not taskRecords Is Nothing Then
            taskRecords.Clear()
        End If
    End Sub

    ''' <summary>
    ''' This function will Set TimeInfo into Text Lables of Form.
    ''' </summary>
    ''' <param name="startTime">Start time of the history event.</param>
    ''' <param name="endTime">End time of the history event.</param>
    Private Sub SetTimeInfo(ByRef startTime As String, ByRef endTime As String)

        ' Both boxes receive the raw strings. The elapsed time is only computed when both strings
        ' are non-empty.
        Dim startTimeAsDateTime As DateTime
        Dim endTimeAsDateTime As DateTime

        Try

            StartTimeBox.Text = startTime
            EndTimeBox.Text = endTime

            ' And evaluates both sides. If either string is empty, the elapsed box is cleared.
            If Not startTime = "" And Not endTime = "" Then

                endTimeAsDateTime = Common.FormatDateTime(endTime)
                startTimeAsDateTime = Common.FormatDateTime(startTime)
                ' TimeSpan.ToString gives hh:mm:ss, with a day count in front when the span
                ' reaches a day. Example: an end of 10:30:15 and a start of 09:15:00 show
                ' 01:15:15, and an end earlier than the start gives a leading minus.
                ElapsedTimeBox.Text = endTimeAsDateTime.Subtract(startTimeAsDateTime).ToString
            Else
                ElapsedTimeBox.Text = ""
            End If
        Catch ex As Exception
            ' A value that cannot be parsed leaves the start and end boxes filled and the elapsed
            ' box unchanged, and the error is logged.
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "SetTimeInfo()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This function will Enable Up/Down Button based on the records in the task grid.
    ''' </summary>
    ''' <param name="isFirst">True if the first history event is shown.</param>
    ''' <param name="isLast">True if the last history event is shown.</param>
    Private Sub EnableButtons(ByRef isFirst As Boolean, ByRef isLast As Boolean)

        ' With one row or none in sourceGrid there is nothing to move to, so both buttons are
        ' disabled.
        If sourceGrid.RowCount > 1 Then
            ' isLast is tested first, so when both flags are True, Down is disabled and Up is
            ' enabled. At the first event Up is disabled, and between the two ends both buttons
            ' are enabled.
            If isLast = True Then
                DownButton.Enabled = False
                UpButton.Enabled = True
            ElseIf isFirst = True Then
                DownButton.Enabled = True
                UpButton.Enabled = False
            Else
                DownButton.Enabled = True
                UpButton.Enabled = True
            End If
        Else
            DownButton.Enabled = False
            UpButton.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' This function will Fill GetTerminatedReportsDetails.
    ''' </summary>
    Private Sub GetTerminatedReportsDetails()

        ' Adds a row for each history entry of this run whose report name and URL are not already
        ' in the results grid, marks it as terminated, and fills its export columns from the
        ' shared export-settings file.
        Dim rptStartDate As DateTime
        Dim rptEndDate As DateTime
        Dim listTemplate, deliver, criteria, groupBy As String
        Dim days As Integer
        Dim dtHistory As DataTable = New DataTable("TaskHistory")
        Dim resultSet As DataSet = New DataSet()

        ' "Last N Days" is the default collection mode, restored after each added row along with
        ' the other defaults.
        Dim collectDataFor As String = "Last N Days"

        Dim repName As String = ""
        Dim url As String = ""
        Dim scope As String = ""
        Dim itemName As String = ""
        Dim metadata As String = ""
        Dim taskHistoryFilePath As String = ""

        listTemplate = ""
        deliver = ""
        criteria = ""
        groupBy = ""
        days = 0
        collectDataFor = "Last N Days"
        rptStartDate = Nothing
        rptEndDate = Nothing

        Try

            ' Processes pending window messages before and after the scan.
            System.Windows.Forms.Application.DoEvents()

            ' The table is added to the set before ReadXml, so the rows in the file load into the
            ' columns defined by GetTasksHistoryFields. The table is then looked up again by name.
            resultSet.Tables.Add(dtHistory)

            DataTableOperations.GetTasksHistoryFields(dtHistory)
            ' The run folder is named from StartTimeBox with the 24-hour hour and dots, so a start
            ' at 14:07:09 gives a folder ending in 14.07.09. This path must match the one built in
            ' FillTaskExportHistoryDetails so that both passes read the same file.
            taskHistoryFilePath = System.IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskHistory\" + AppRuntimeHelpers.TaskName + "\" + Common.FormatDateTime(StartTimeBox.Text).ToString("yyyy-MM-dd HH.mm.ss") + "\TaskHistory.xml")


            ' When the file is missing, the empty schema table stays in place and the loop below
            ' finds no rows.
            If System.IO.File.Exists(taskHistoryFilePath) Then
                resultSet.ReadXml(taskHistoryFilePath)
                dtHistory = resultSet.Tables("TaskHistory")
            End If

            If Not dtHistory Is Nothing Then
                If dtHistory.Rows.Count > 0 Then
                    Dim startTime As String = Common.FormatDateTimeForQuery(StartTimeBox.Text)
                    ' The End Time used in this filter comes from MainForm3.TaskEndTime, not from
                    ' EndTimeBox.
                    Dim endTime As String = Common.FormatDateTimeForQuery(AboutDialogs.My.Forms.MainForm3.TaskEndTime.ToString)
                    ' Quotes in the task name are doubled so the filter literal stays intact. For
                    ' example, Site's Task becomes Site''s Task.
                    For Each dtRow As DataRow In dtHistory.Select("[Task Name] = '" & Replace(AppRuntimeHelpers.TaskName, "'", "''") & "' AND [Start Time]='" & startTime & "' AND [End Time]='#" & endTime & "#'")
                        ' Name and URL are read first, because DoesNotHaveStatus needs both to
                        ' decide whether the row is already shown.
                        If (Not IsDBNull(dtRow("Report Name"))) Then
                            repName = CType(dtRow("Report Name"), String)
                        End If
                        If (Not IsDBNull(dtRow("URL"))) Then
                            url = CType(dtRow("URL"), String)
                        End If

                        ' Entries that already have a row with the same name and URL, from the
                        ' main rebuild or from an earlier entry in this loop, are skipped.
                        If DoesNotHaveStatus(repName, url) Then

                            If (Not IsDBNull(dtRow("Scope"))) Then
                                scope = CType(dtRow("Scope"), String)
                            End If

                            ' List-template, metadata and item-name values are read only when
                            ' ReportManager puts the report in the LIST category. UCase makes the
                            ' comparison ignore case.
                            If UCase(ReportManager.GetReportCategory(repName)) = "LIST" Then
                                If (Not IsDBNull(dtRow("List Template"))) Then
                                    listTemplate = CType(dtRow("List Template"), String)
                                End If
                                If (Not IsDBNull(dtRow("Metadata Settings"))) Then
                                    metadata = CType(dtRow("Metadata Settings"), String)
                                End If
                                If (Not IsDBNull(dtRow("Name"))) Then
                                    itemName = CType(dtRow("Name"), String)
                                End If
                            End If
                            If (Not IsDBNull(dtRow("Criteria"))) Then
                                criteria = CType(dtRow("Criteria"), String)
                            End If


                            If (Not IsDBNull(dtRow("Group By"))) Then
                                groupBy = CType(dtRow("Group By"), String)
                            End If

                            ' Days, the collection mode and the date range are read only for
                            ' reports with the N-days option. Other reports keep 0, "Last N Days"
                            ' and Nothing.
                            If CommonFunctions.DoesReportHaveNDaysOption(repName) = True Then
                                If (Not IsDBNull(dtRow("Days"))) Then
                                    days = CType(dtRow("Days"), Integer)
                                End If

                                If (Not IsDBNull(dtRow("Collect Data For"))) Then
                                    collectDataFor = CType(dtRow("Collect Data For"), String)
                                End If

                                If (Not IsDBNull(dtRow("Start Date"))) Then
                                    rptStartDate = CType(dtRow("Start Date"), DateTime)
                                End If

                                If (Not IsDBNull(dtRow("End Date"))) Then
                                    rptEndDate = CType(dtRow("End Date"), DateTime)
                                End If

                            End If

                            If (Not IsDBNull(dtRow("IsDeliverReport"))) Then
                                deliver = CType(dtRow("IsDeliverReport"), String)
                            End If

                            ' The new row is the last one. GetExportSettings writes its export
                            ' columns by indexing Rows.Count - 1, so the add and the call below
                            ' must stay next to each other.
                            ResultsGrid.Rows.Add()
                            ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("Report Name").Value = repName
                            ' Every report added here is shown as terminated, whatever the history
                            ' entry holds. The Remarks cell is left unset.
                            ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("Report Status").Value = TerminatedAbnormallyStatus
                            ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("URL").Value = url
                            ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("Scope").Value = scope
                            ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("Deliver report on no record").Value = deliver

                            ' Also adds a TaskActivityRecord, but only when the settings file
                            ' exists and contains a row. Otherwise the report has a results row
                            ' and no settings block.
                            GetExportSettings(repName, url, scope, listTemplate, criteria, groupBy, days, collectDataFor, rptStartDate, rptEndDate, itemName, metadata)

                            ' Every per-row value is reset, so the next matching entry starts from
                            ' the defaults.
                            repName = ""
                            url = ""
                            scope = ""
                            listTemplate = ""
                            criteria = ""
                            groupBy = ""
                            days = 0
                            collectDataFor = "Last N Days"
                            deliver = ""
                            itemName = ""
                            metadata = ""
                            rptStartDate = Nothing
                            rptEndDate = Nothing

                        End If
                    Next
                End If
            End If

            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception

            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "GetTerminatedReportsDetails()", ex.Message)
        Finally

            dtHistory = Nothing
            resultSet = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' This function will Geta Export Settings in Report.
    ''' </summary>
    ''' <param name="rName">Report name.</param>
    ''' <param name="rUrl">Report URL.</param>
    Private Sub GetExportSettings(ByVal rName As String, ByVal rUrl As String, ByVal rScope As String, ByVal rListTemplate As String, ByVal rCriteria As String, ByVal rGroupBy As String, ByVal rndays As Integer, ByVal rCollectData As String, ByVal rStartDate As DateTime, ByVal rEndDate As DateTime, ByVal rItemName As String, ByVal rMeta As String)
        ' Reads the first row of the shared ReportExportSettings.xml and writes its paths and
        ' email fields into the last results row. It then stores the report's own settings
        ' together with these values as a new record.
        Dim exportPath As String = ""
        Dim publishPath As String = ""
        Dim exportFormat As String = ""
        Dim publishFormat As String = ""
        Dim publishOption As String = ""
        Dim attachmentFormat As String = ""

        Dim deliverReport As String = ""
        Dim emailAddress As String = ""

        Dim dtSettings As DataTable = New DataTable("ReportExportSettings")
        Dim resultSet As DataSet = New DataSet()

        Try

            ' The table joins the set before ReadXml, so the file's rows load into the schema that
            ' GetTaskReportExportSettingsFields defines.
            resultSet.Tables.Add(dtSettings)

            DataTableOperations.GetTaskReportExportSettingsFields(dtSettings)

            ' Without the file, nothing is written to the grid and no record is added for this
            ' report.
            If File.Exists(Common.CommonAppDataPath + "\SharePoint Farm Reporter Settings\ReportExportSettings.xml") Then

                resultSet.ReadXml(Common.CommonAppDataPath + "\SharePoint Farm Reporter Settings\ReportExportSettings.xml")
                dtSettings = resultSet.Tables("ReportExportSettings")

                If Not dtSettings Is Nothing Then
                    If dtSettings.Rows.Count > 0 Then
                        ' ToString turns a DBNull cell into an empty string, so a missing setting
                        ' becomes "". Only the first settings row is used, and the same values
                        ' apply to every report added in this pass.
                        If Not IsDBNull(dtSettings.Rows(0).Item("Export Path").ToString) Then
                            exportPath = dtSettings.Rows(0).Item("Export Path").ToString
                        End If

                        If Not IsDBNull(dtSettings.Rows(0).Item("Publish Path").ToString) Then
                            publishPath = dtSettings.Rows(0).Item("Publish Path").ToString
                        End If

                        If Not IsDBNull(dtSettings.Rows(0).Item("Export Format").ToString) Then
                            exportFormat = dtSettings.Rows(0).Item("Export Format").ToString
                        End If

                        If Not IsDBNull(dtSettings.Rows(0).Item("Publish Format").ToString) Then
                            publishFormat = dtSettings.Rows(0).Item("Publish Format").ToString
                        End If

                        If Not IsDBNull(dtSettings.Rows(0).Item("Publish Option").ToString) Then
                            publishOption = dtSettings.Rows(0).Item("Publish Option").ToString
                        End If

                        If Not IsDBNull(dtSettings.Rows(0).Item("Email Outbound Address").ToString) Then
                            emailAddress = dtSettings.Rows(0).Item("Email Outbound Address").ToString
                        End If
                        If Not IsDBNull(dtSettings.Rows(0).Item("Email Attachment Format").ToString) Then
                            attachmentFormat = dtSettings.Rows(0).Item("Email Attachment Format").ToString
                        End If

                        If Not IsDBNull(dtSettings.Rows(0).Item("IsDeliverReport").ToString) Then
                            deliverReport = dtSettings.Rows(0).Item("IsDeliverReport").ToString
                        End If


                        ' Rows.Count - 1 points at the row that the terminated-report pass has
                        ' just added. Calling this method without adding a row first would
                        ' overwrite the previous report's columns.
                        ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("Exported Path").Value = exportPath
                        ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("Published Path").Value = publishPath
                        ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("Email Outbound Address").Value = emailAddress
                        ResultsGrid.Rows(ResultsGrid.Rows.Count - 1).Cells("Email Attachment Format").Value = attachmentFormat


                        ' LogFilePath is passed as an empty string. The remaining arguments follow
                        ' the constructor's parameter order, with deliverReport after the email
                        ' fields.
                        taskRecords.Add(New TaskActivityRecord(rName, rUrl, rScope, rListTemplate, rCriteria, rGroupBy, rndays, rCollectData, rStartDate, rEndDate, exportPath, exportFormat, publishPath, publishFormat, publishOption, "", emailAddress, attachmentFormat, deliverReport, rItemName, rMeta))

                    End If
                End If
            End If

            If Not dtSettings Is Nothing Then
                dtSettings = Nothing
            End If

        Catch ex As Exception
            ' The extra context text is appended directly after the exception message.
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "GetExportSettings()", ex.Message & "Retrieving task details.")
        End Try

    End Sub

    ''' <summary>
    ''' This function will check if the report has a status available.
    ''' </summary>
    ''' <param name="RepName">Report name.</param>
    ''' <param name="RepUrl">Report URL.</param>
    Private Function DoesNotHaveStatus(ByVal RepName As Object, ByVal RepUrl As Object) As Boolean
        ' Starts as True, so a report with an empty name or URL always counts as having no row and
        ' gets added.
        Dim hasNoStatus As Boolean = True
        If RepName <> "" And RepUrl <> "" Then
            Try
                Dim i As Integer = 0
                ' Checks every results row. A row matching on both name and URL means the report
                ' is already listed. Stopping early would not change the result.
                For i = 0 To ResultsGrid.Rows.Count - 1
                    If ResultsGrid("Report Name", i).Value = RepName And ResultsGrid("URL", i).Value = RepUrl Then
                        hasNoStatus = False
                    End If
                Next
            Catch ex As Exception
                Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "DoesNotHasStatus()", ex.Message)
            End Try
        End If
        Return hasNoStatus
    End Function

    ''' <summary>
    ''' This function is going to fill the start time, end time and other details of selected history event in the grid.
    ''' </summary>
    Private Sub FillTaskExportHistoryDetails(ByVal startTime As String, ByVal endTime As String)

        ' Rebuilds the results grid for one run. It creates the columns, loads the run's history
        ' file, and adds one row and one TaskActivityRecord for each matching history entry. It
        ' then lets GetTerminatedReportsDetails add the reports that are still missing.
        Dim resultSet As DataSet = New DataSet()
        Dim dtHistory As DataTable = New DataTable("TaskHistory")
        Dim deliver As String = ""
        Dim logFilePath As String = ""
        Dim days As Integer = 0
        Dim exportedPath As String = ""
        Dim exportedFormat As String = ""
        Dim publishedPath As String = ""
        Dim publishedFormat As String = ""
        Dim publishedOption As String = ""
        Dim emailAddress As String = ""
        Dim attachmentFormat As String = ""
        Dim listTemplate As String = ""
        Dim groupBy As String = ""
        Dim criteria As String = ""
        Dim collectDataFor As String = "Last N Days"
        Dim rptStartDate As DateTime = Nothing
        Dim rptEndDate As DateTime = Nothing

        Dim url As String = ""
        Dim scope As String = ""
        Dim itemName As String = ""
        Dim metadata As String = ""

        Dim repName As String = ""
        Dim filePath As String = ""

        Dim exportedPathColumn As New DataGridViewLinkColumn
        Dim publishedPathColumn As New DataGridViewLinkColumn

        Dim reportStatus As String = ""
        Dim reportStatusColumn As New DataGridViewLinkColumn

        ' The partial-report button starts disabled. Any row whose status is neither completed nor
        ' terminated enables it, and the check on the last row below has the final say.
        PartialReportButton.Enabled = False
        Try

            ' An empty start time skips the whole rebuild and leaves the previous rows and columns
            ' in place. The terminated-report pass and the column resize after the Try still run.
            If Not startTime = "" Then

                ' Columns are rebuilt every time, so the link column objects declared above are
                ' the ones used in this grid.
                ResultsGrid.Rows.Clear()
                ResultsGrid.Columns.Clear()

                ' Keep this column order. CellClick relies on its indexes: 3 is Report Status, 4
                ' is Exported Path and 5 is Published Path. ExportAsHtml uses 4 and 5 in the same
                ' way, and CellClick also treats the last column as "Deliver report on no record".
                ' User reordering changes only DisplayIndex, so these indexes stay valid.
                ResultsGrid.Columns.Add("Report Name", "Report Name")
                ' Plain text columns take only a name and a header.
                ResultsGrid.Columns.Add("URL", "URL")
                ResultsGrid.Columns.Add("Scope", "Scope")

                reportStatusColumn.Name = "Report Status"
                reportStatusColumn.HeaderText = "Report Status"
                ' Added before the colours are set: Mono's link column needs its grid for them.
                ResultsGrid.Columns.Add(reportStatusColumn)
                reportStatusColumn.ActiveLinkColor = Color.Blue
                reportStatusColumn.VisitedLinkColor = Color.Maroon
                reportStatusColumn.Resizable = DataGridViewTriState.True

                exportedPathColumn.Name = "Exported Path"
                exportedPathColumn.HeaderText = "Exported Path"
                ' Added before the colours are set: Mono's link column needs its grid for them.
                ResultsGrid.Columns.Add(exportedPathColumn)
                exportedPathColumn.ActiveLinkColor = Color.Blue
                exportedPathColumn.VisitedLinkColor = Color.Maroon
                exportedPathColumn.Resizable = DataGridViewTriState.True

                publishedPathColumn.Name = "Published Path"
                publishedPathColumn.HeaderText = "Published Path"
                ' Added before the colours are set: Mono's link column needs its grid for them.
                ResultsGrid.Columns.Add(publishedPathColumn)
                publishedPathColumn.ActiveLinkColor = Color.Blue
                publishedPathColumn.VisitedLinkColor = Color.Maroon
                publishedPathColumn.Resizable = DataGridViewTriState.True

                ResultsGrid.Columns.Add("Email Outbound Address", "Email Outbound Address")
                ResultsGrid.Columns.Add("Email Attachment Format", "Email Attachment Format")

                ResultsGrid.Columns.Add("Remarks", "Remarks")
                ' Remarks wraps but stays hidden. It is read by the remarks dialog and still
                ' appears in the HTML export.
                ResultsGrid.Columns("Remarks").DefaultCellStyle.WrapMode = DataGridViewTriState.True
                ResultsGrid.Columns("Remarks").Visible = False

                ' Created last on purpose. CellClick finds this column through ColumnCount - 1.
                ResultsGrid.Columns.Add("Deliver report on no record", "Deliver report on no record")

                ResultsGrid.AutoResizeRows()
                ResultsGrid.AllowUserToResizeColumns = True
                ResultsGrid.Update()

                startTime = Common.FormatDateTime(startTime).ToString("yyyyMMddHHmmss")

                If Trim(endTime) = "" Then
                    endTime = Common.FormatDateTime(AboutDialogs.My.Forms.MainForm3.TaskEndTime.ToString).ToString("yyyyMMddHHmmss")
                Else
                    endTime = Common.FormatDateTime(endTime).ToString("yyyyMMddHHmmss")
                End If

                resultSet.Tables.Add(dtHistory)
                DataTableOperations.GetTasksHistoryFields(dtHistory)

                ' Same folder scheme as in GetTerminatedReportsDetails: the task name, then a
                ' folder named from StartTimeBox as yyyy-MM-dd HH.mm.ss.
                filePath = System.IO.Path.Combine(Common.CommonAppDataPath, _
            "SharePoint Farm Reporter Settings\TaskHistory\" + AppRuntimeHelpers.TaskName + "\" _
            + Common.FormatDateTime(StartTimeBox.Text).ToString("yyyy-MM-dd HH.mm.ss") + "\TaskHistory.xml")

                If System.IO.File.Exists(filePath) Then
                    resultSet.ReadXml(filePath)
                    dtHistory = resultSet.Tables("TaskHistory")
                End If

                If Not dtHistory Is Nothing Then
                    If dtHistory.Rows.Count >= 1 Then

                        Dim rowFilter As String = ""
                        ' With an empty end box, the End Time term uses the fixed DateTime built
                        ' below instead of the box. Both branches format times through
                        ' Common.FormatDateTimeForQuery.
                        If Trim(EndTimeBox.Text) = "" Then
                            Dim queryStartTime As String = Common.FormatDateTimeForQuery(StartTimeBox.Text)
                            Dim queryEndTime As String = Common.FormatDateTimeForQuery(New DateTime(1111, 1, 1).ToString)
                            ' Both filters put each time between # marks inside quotes and double
                            ' any quote in the task name.
                            rowFilter = "[Task Name] = '" + Replace(AppRuntimeHelpers.TaskName, "'", "''") + "' AND [Start Time] ='#" + queryStartTime + "#' AND [End Time] = '#" + queryEndTime + "#'"
                        Else
                            Dim queryStartTime As String = Common.FormatDateTimeForQuery(StartTimeBox.Text)
                            Dim queryEndTime As String = Common.FormatDateTimeForQuery(EndTimeBox.Text)
                            rowFilter = "[Task Name] = '" + Replace(AppRuntimeHelpers.TaskName, "'", "''") + "' AND [Start Time] ='#" + queryStartTime + "#' AND [End Time] = '#" + queryEndTime + "#'"
                        End If

                        ' Each matching history entry becomes one results row. Every column is
                        ' checked for DBNull, so missing values keep their reset defaults.
                        For Each dtLRow As DataRow In dtHistory.Select(rowFilter)
                            If Not IsDBNull(dtLRow("Report Name")) Then
                                repName = CType(dtLRow("Report Name"), String)
                            End If

                            If Not IsDBNull(dtLRow("Scope")) Then
                                scope = CType(dtLRow("Scope"), String)
                            End If

                            If Not IsDBNull(dtLRow("URL")) Then
                                url = CType(dtLRow("URL"), String)
                            End If

                            If Not IsDBNull(dtLRow("Exported Path")) Then
                                exportedPath = CType(dtLRow("Exported Path"), String)
                            End If
                            If Not IsDBNull(dtLRow("Exported Format")) Then
                                exportedFormat = CType(dtLRow("Exported Format"), String)
                            End If


                            If Not IsDBNull(dtLRow("Published Path")) Then
                                publishedPath = CType(dtLRow("Published Path"), String)
                            End If
                            If Not IsDBNull(dtLRow("Published Format")) Then
                                publishedFormat = CType(dtLRow("Published Format"), String)
                            End If

                            If Not IsDBNull(dtLRow("Email Outbound Address")) Then
                                emailAddress = CType(dtLRow("Email Outbound Address"), String)
                            End If
                            If Not IsDBNull(dtLRow("Email Attachment Format")) Then
                                attachmentFormat = CType(dtLRow("Email Attachment Format"), String)
                            End If


                            If Not IsDBNull(dtLRow("List Template")) Then
                                listTemplate = CType(dtLRow("List Template"), String)
                            End If

                            If Not IsDBNull(dtLRow("Group By")) Then
                                groupBy = CType(dtLRow("Group By"), String)
                            End If

                            If Not IsDBNull(dtLRow("Days")) Then
                                days = CType(dtLRow("Days"), Integer)
                            End If

                            ' The collection mode and dates are read inside their own Try with an
                            ' empty Catch. If this row has no such columns or a date that cannot
                            ' be converted, the values read before the failure are kept and the
                            ' fill continues.
                            Try
                                If Not IsDBNull(dtLRow("Collect Data For")) Then
                                    collectDataFor = CType(dtLRow("Collect Data For"), String)
                                    ' The dates are only read when Collect Data For has a value.
                                    If Not IsDBNull(dtLRow("Start Date")) Then
                                        rptStartDate = CType(dtLRow("Start Date"), DateTime)
                                    End If

                                    If Not IsDBNull(dtLRow("End Date")) Then
                                        rptEndDate = CType(dtLRow("End Date"), DateTime)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                            If Not IsDBNull(dtLRow("Criteria")) Then
                                criteria = CType(dtLRow("Criteria"), String)
                            End If

                            ' DataRow looks up columns by name without regard to case, so
                            ' "Published option" and "Published Option" reach the same column.
                            If Not IsDBNull(dtLRow("Published option")) Then
                                publishedOption = CType(dtLRow("Published Option"), String)
                            End If

                            If Not IsDBNull(dtLRow("Log File Path")) Then
                                logFilePath = CType(dtLRow("Log File Path"), String)
                            End If
                            If Not IsDBNull(dtLRow("IsDeliverReport")) Then
                                deliver = CType(dtLRow("IsDeliverReport"), String)
                            End If
                            If Not IsDBNull(dtLRow("Name")) Then
                                itemName = CType(dtLRow("Name"), String)
                            End If
                            If Not IsDBNull(dtLRow("Metadata Settings")) Then
                                metadata = CType(dtLRow("Metadata Settings"), String)
                            End If

                            ' A missing status is decided from the live run. It becomes Running
                            ' when CheckRunCurrent returns True for either argument, and
                            ' terminated otherwise.
                            If Not IsDBNull(dtLRow("Report Status")) Then
                                reportStatus = CType(dtLRow("Report Status"), String)
                            Else
                                If (AboutDialogs.My.Forms.MainForm3.CheckRunCurrent(False)) Then
                                    reportStatus = RunningStatus
                                ElseIf (AboutDialogs.My.Forms.MainForm3.CheckRunCurrent(True)) Then
                                    reportStatus = RunningStatus
                                Else
                                    reportStatus = TerminatedAbnormallyStatus
                                End If
                            End If

                            ResultsGrid.Rows.Add()
                            ResultsGrid("Report Name", ResultsGrid.RowCount - 1).Value = repName
                            ResultsGrid("Scope", ResultsGrid.RowCount - 1).Value = scope
                            ResultsGrid("URL", ResultsGrid.RowCount - 1).Value = url

                            ResultsGrid("Exported Path", ResultsGrid.RowCount - 1).Value = exportedPath
                            ResultsGrid("Published Path", ResultsGrid.RowCount - 1).Value = publishedPath
                            ResultsGrid("Email Outbound Address", ResultsGrid.RowCount - 1).Value = emailAddress
                            ResultsGrid("Email Attachment Format", ResultsGrid.RowCount - 1).Value = attachmentFormat

                            ' Status display: Completed is shown as it is. A terminated status
                            ' becomes Running while a run is current and stays terminated
                            ' otherwise. Any other text is shown as Incomplete and enables the
                            ' partial-report button. For example, a missing status during an
                            ' active run becomes Running above and is therefore displayed as
                            ' Incomplete.
                            If reportStatus <> TerminatedAbnormallyStatus Then
                                If reportStatus <> CompletedStatus Then
                                    ResultsGrid("Report Status", ResultsGrid.RowCount - 1).Value = IncompleteStatus
                                    PartialReportButton.Enabled = True
                                Else
                                    ResultsGrid("Report Status", ResultsGrid.RowCount - 1).Value = reportStatus
                                End If
                            ElseIf (AboutDialogs.My.Forms.MainForm3.CheckRunCurrent(False)) Then
                                ResultsGrid("Report Status", ResultsGrid.RowCount - 1).Value = RunningStatus
                            ElseIf (AboutDialogs.My.Forms.MainForm3.CheckRunCurrent(True)) Then
                                ResultsGrid("Report Status", ResultsGrid.RowCount - 1).Value = RunningStatus
                            Else
                                ResultsGrid("Report Status", ResultsGrid.RowCount - 1).Value = reportStatus
                            End If

                            ' Remarks stores the raw status, not the displayed one, so the remarks
                            ' dialog shows what was recorded or decided above.
                            ResultsGrid("Remarks", ResultsGrid.RowCount - 1).Value = reportStatus
                            ResultsGrid("Deliver report on no record", ResultsGrid.RowCount - 1).Value = deliver

                            ' Records are added in row order, and LoadReportSettingsInfoIntoGrid
                            ' shows its blocks in this order.
                            taskRecords.Add(New TaskActivityRecord(repName, url, scope, listTemplate, criteria, groupBy, days, collectDataFor, rptStartDate, rptEndDate, exportedPath, exportedFormat, publishedPath, publishedFormat, publishedOption, logFilePath, emailAddress, attachmentFormat, deliver, itemName, metadata))

                            ' Reset after every row, so values from this entry never carry over
                            ' into the next one.
                            repName = ""
                            scope = ""
                            url = ""
                            exportedPath = ""
                            exportedFormat = ""
                            publishedPath = ""
                            publishedFormat = ""
                            listTemplate = ""
                            criteria = ""
                            days = 0
                            collectDataFor = "Last N Days"
                            rptStartDate = Nothing
                            rptEndDate = Nothing
                            groupBy = ""
                            publishedOption = ""
                            logFilePath = ""
                            reportStatus = ""
                            deliver = ""
                            emailAddress = ""
                            attachmentFormat = ""
                            itemName = ""
                            metadata = ""

                        Next

                    End If
                End If

                ' After the loop, the button depends on the last row's status alone, overriding
                ' what earlier rows set. Rows that are Incomplete and then Completed leave it
                ' disabled, while a last row that is Incomplete or terminated enables it.
                If CStr(ResultsGrid("Report Status", ResultsGrid.RowCount - 1).Value) <> CompletedStatus Then
                    PartialReportButton.Enabled = True
                Else
                    PartialReportButton.Enabled = False
                End If
            End If

        Catch ex As Exception
            ' Any failure in the rebuild is logged, and the method continues with the
            ' terminated-report pass below.
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "LoadTaskActivityInfoIntoGrid()", ex.Message)
        Finally
            If Not dtHistory Is Nothing Then
                dtHistory = Nothing
            End If
        End Try

        ' Runs after the Try even when the rebuild was skipped or failed, so terminated reports
        ' are added to whatever the grid holds. The column resize follows, so widths fit the rows
        ' from both passes.
        GetTerminatedReportsDetails()
        ResultsGrid.AutoResizeColumns()

    End Sub

    ''' <summary>
    ''' Writes the results grid as a standalone HTML page. A header table holds the product name and
    ''' version, the current time, the task name and the start and end boxes, followed by one table
    ''' row per grid row covering every column, hidden ones included. Returns True once the writer
    ''' has been closed; any exception is logged and returns False.
    ''' </summary>
    Friend Function ExportAsHtml(ByVal filePath As String) As Boolean

        ' Counts the rows written so far and picks the alternating Tr0 or Tr1 class.
        Dim i As Long
        Dim cellText As String = ""
        Dim htmlWriter As StreamWriter
        Dim isExported As Boolean

        Try

            isExported = False
            ' CreateText replaces an existing file, which is why the Export handler asks before
            ' overwriting.
            htmlWriter = System.IO.File.CreateText(filePath)
            With htmlWriter
                .WriteLine("<Html>")
                .WriteLine(" <Head>")
                .WriteLine("  <Title>SharePoint Farm Reporter</Title>")
                .WriteLine(" </Head>")
                .WriteLine("  <Style>")
                .WriteLine("  <!--")
                .WriteLine("  HR     {Height:1Px;Width:100%;}")
                .WriteLine("  Table  {Width:100%;Border-Collapse:Collapse;Border:1px Outset}")
                .WriteLine("  TH     {background-color:#d4d0c8;Border:1Px Outset}")
                .WriteLine("  TR     {Text-Align:Left;Vertical-Align:Top;Font-Size:14;Font-Weight:regular}")
                .WriteLine("  TD     {Border-Right:1Px Solid;;Vertical-Align:Top;Font-Size:16;}")
                .WriteLine("  .TableNone {Width:100%;Border:0Px}")
                .WriteLine("  .TableInfo {Width:0%;Border:0Px}")
                .WriteLine("  .TdNone {Border:0Px}")
                .WriteLine("  .Tr0    {BackGround-Color:#FFFFFF}")
                .WriteLine("  .Tr1    {BackGround-Color:#EEEEEE}")
                .WriteLine("  -->")
                .WriteLine("  </Style>")

                .WriteLine(" <Body>")
                .WriteLine("  <Table Class='TableNone'Border='1'>")
                .WriteLine("    <Tr>")

                .WriteLine("    <Td Class='TdNone'>" & "<Font Size='4'>" & "<B>Pelvera's " & Common.Product._fullName & " v" + Common.Product._version + "</B></Font></Td>")
                .WriteLine("    <Td Class='TdNone' Align='Right'>" & Now() & "</Td>")
                .WriteLine("    </Tr>")
                .WriteLine("    <Tr><Td Class='TdNone' Colspan='3'><Hr/></Td></Tr>")

                .WriteLine("    <Tr>")
                .WriteLine("    <Td Class='TdNone' ColSpan='3'>")
                .WriteLine("    <Table Border='1' Class='TableInfo'>")
                .WriteLine("    </Tr>")
                .WriteLine("    <Tr>")
                .WriteLine("    <Td Class='TdNone' VAlign='Top'>" & "<B>Task Name:" & "&nbsp;</B></Td>")
                ' The task name and both times are escaped for < and > before being written into
                ' the header table.
                .WriteLine("    <Td Class='TdNone'>" & AppRuntimeHelpers.TaskName.Replace("<", "&lt;").Replace(">", "&gt;") & "</Td>")
                .WriteLine("    </Tr>")
                .WriteLine("    <Td Class='TdNone' VAlign='Top'>" & "<B>Start Time:" & "&nbsp;</B></Td>")
                .WriteLine("    <Td Class='TdNone'>" & StartTimeBox.Text.Replace("<", "&lt;").Replace(">", "&gt;") & "</Td>")
                .WriteLine("    </Tr>")
                .WriteLine("    <Td Class='TdNone' VAlign='Top'>" & "<B>End Time:" & "&nbsp;</B></Td>")
                .WriteLine("    <Td Class='TdNone'>" & EndTimeBox.Text.Replace("<", "&lt;").Replace(">", "&gt;") & "</Td>")
                .WriteLine("    </Tr>")
                .WriteLine("    </Table>")
                .WriteLine("    </Td>")
                .WriteLine("    </Table>")
                .WriteLine("   <Br>")
                .WriteLine("   <Table>")
                .WriteLine("    <Tr>")

                Dim column As DataGridViewColumn
                For Each column In ResultsGrid.Columns
                    ' One header cell per grid column, in collection order, including the hidden
                    ' Remarks column.
                    .WriteLine("     <Th>" & column.HeaderText & "</Th>")
                Next
                .WriteLine("    </Tr>")

                Dim row As DataGridViewRow
                For Each row In ResultsGrid.Rows
                    ' Mod binds tighter than &, so the class is "Tr" followed by (i + 1) Mod 2.
                    ' The first row, with i = 0, gets Tr1, then Tr0, then Tr1.
                    .WriteLine("    <Tr Class='Tr" & (i + 1) Mod 2 & "'>")
                    For Each column In ResultsGrid.Columns
                        ' Cell text is escaped for < and > and line breaks become <Br/>. A cell
                        ' with no value compares equal to "" in VB, so it is written as &nbsp;
                        ' like an empty one.
                        cellText = Replace(Replace(Replace(row.Cells(column.Name).Value, "<", "&lt;"), ">", "&gt;"), vbNewLine, "<Br/>")
                        If cellText = "" Then cellText = "&nbsp;"
                        ' Columns 4 and 5, the exported and published paths, become links that
                        ' open in a new window. The escaped text serves as both the link target
                        ' and the visible label.
                        If column.Index = 5 Or column.Index = 4 Then
                            .WriteLine("     <Td> <a href=""" & cellText & """ TARGET=""_blank"">" & cellText & " </a></Td>")
                        Else
                            .WriteLine("     <Td>" & cellText & "</Td>")

                        End If
                    Next
                    .WriteLine("    </Tr>")
                    i = i + 1
                Next
                .WriteLine("   </Table>")
                .WriteLine("   <Br/>")
                .WriteLine("   <Br/>" & "<Font style='width:100%;background-color:#ffeee0;text-align:center'>End of report</Font>")
                .WriteLine(" </Body>")
                .WriteLine("</Html>")
                ' The file is closed here, and isExported is set only after Close returns.
                .Close()
                isExported = True
            End With

        Catch ex As Exception
            Call ErrorLog.ActiveErrorLogWriter.WriteToLog(ModuleName, "ExportAsHtml()", ex.Message)
            Return False
        End Try

        Return isExported

    End Function

#End Region

    Private Sub SettingsGrid_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingsGrid.GotFocus
    End Sub

    ''' <summary>
    ''' Shows a hand cursor over the data cells of the two path link columns, the same cells that
    ''' CellClick opens.
    ''' </summary>
    Private Sub taskGrid_CellMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles ResultsGrid.CellMouseMove

        ' Here the indexes are looked up by column name, while CellClick uses the fixed indexes 4
        ' and 5. Both agree with the column order that FillTaskExportHistoryDetails builds.
        If e.ColumnIndex = ResultsGrid.Columns("Exported Path").Index Or e.ColumnIndex = ResultsGrid.Columns("Published Path").Index Then
            If e.RowIndex >= 0 Then
                ' Cursor.Current lasts only until the next mouse message, so nothing needs
                ' resetting when the pointer leaves these cells.
                Cursor.Current = Cursors.Hand
            End If
        End If
    End Sub

    Private Sub taskGrid_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ResultsGrid.KeyDown

    End Sub

    Private Sub btnPartialReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PartialReportButton.Click
        Try
            ' The dialog is created without constructor arguments, so this form passes it nothing
            ' directly. It is shown modally.
            Dim partialReport As New PartialReportForm
            partialReport.ShowDialog()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Task Activity View", "btnPartialReport_Click", ex.Message)
        End Try
    End Sub


End Class
End Namespace
