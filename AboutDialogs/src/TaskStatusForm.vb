' Lists task-history records from the TaskHistory XML files kept under the common application-data
' folder, limited to tasks that started within a chosen number of days, and lets the user remove
' records, open a task's log file or open the activity viewer. ReadTaskHistoryEntriesFromXmlFiles
' merges every matching file into one table. LoadTaskHistoryDetails filters that table by start
' time, drops rows already in the grid, and fills the grid and the button states. Load, Go,
' Refresh and Enter in the days box all funnel into LoadTaskHistoryDetails, which clears the grid
' first. Removal deletes through the data layer before the history file and the grid row go, and
' AppRuntimeHelpers.TaskNameCollection is shared state that several steps overwrite with the
' current task name.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports AppMessages

Imports System.IO

Public Class TaskStatusForm
    ''' <summary>
    ''' Source tag passed to every error-log entry written by this form, except in
    ''' ShowRecentTasksSummary, which logs under its own tag.
    ''' </summary>
    Private className As String = "PRTaskStatus"
    Sub New()


        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Rejects text that is not numeric, such as blank or "abc", and numeric values below zero,
    ''' such as "-3"; zero is accepted and later means "today". The cursor is reset after either
    ''' branch.
    ''' </summary>
    Private Sub cmdGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GoButton.Click
        Me.Cursor = Cursors.WaitCursor
        If IsNumeric(DaysTextBox.Text) = True Then
            If (Trim(DaysTextBox.Text) <> "" And Val(DaysTextBox.Text) >= 0) Then
                LoadTaskHistoryDetails(DaysTextBox.Text)
            Else
                MsgBox("Enter a valid data in 'days' text box.", MsgBoxStyle.Exclamation, AppRuntimeHelpers.WindowTitle)
                ' Selects the whole entry so the user's next keystrokes replace it.
                DaysTextBox.Select(0, Len(DaysTextBox.Text))
                DaysTextBox.Focus()
            End If
        Else
            MsgBox("Enter a valid data in 'days' text box.", MsgBoxStyle.Exclamation, AppRuntimeHelpers.WindowTitle)
            DaysTextBox.Select(0, Len(DaysTextBox.Text))
            DaysTextBox.Focus()
        End If
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Builds one table from every file named TaskHistory, with any extension, found exactly two
    ''' folder levels below the TaskHistory folder. Files at other depths are not read. Any
    ''' exception, including a missing TaskHistory folder, stops the walk, and the rows gathered so
    ''' far are still returned with the schema in place.
    ''' </summary>
    Private Function ReadTaskHistoryEntriesFromXmlFiles() As DataTable
        Dim historyDataSet As New System.Data.DataSet
        Dim dTempTable As New DataTable("TaskHistory")

        Dim dtable As New DataTable("TaskHistory")

        Try

            ' Gives the accumulating table its columns so that Load can match incoming rows
            ' against them.
            DataTableOperations.GetTasksHistoryFields(dTempTable)

            Dim taskHistorySubFolder As String = System.IO.Path.Combine((Common.CommonAppDataPath), "SharePoint Farm Reporter Settings\TaskHistory")

            For Each rootDir In Directory.GetDirectories(taskHistorySubFolder)
                If Directory.Exists(rootDir) = True Then
                    Dim subDirs() As String = Directory.GetDirectories(rootDir)
                    For Each strDir In subDirs
                        Dim files() As String = Directory.GetFiles(strDir)
                        For Each historyFile In files
                            If System.IO.File.Exists(historyFile) = True Then
                                If Path.GetFileNameWithoutExtension(historyFile) = "TaskHistory" Then
                                    historyDataSet = New DataSet
                                    ' A fresh DataSet and table are used for each file, and the
                                    ' table is added with its schema before ReadXml. This lets the
                                    ' file's TaskHistory elements fill the predefined columns
                                    ' instead of inferred ones.
                                    dtable = New DataTable("TaskHistory")
                                    historyDataSet.Tables.Add(dtable)
                                    DataTableOperations.GetTasksHistoryFields(dtable)
                                    historyDataSet.ReadXml(historyFile)
                                    If Not historyDataSet Is Nothing Then
                                        dtable = historyDataSet.Tables("TaskHistory")
                                        If Not dtable Is Nothing Then
                                            Dim myTableReader As DataTableReader = dtable.CreateDataReader
                                            ' Load appends the file's rows, or overwrites rows
                                            ' with the same primary key if the schema sets one.
                                            ' AcceptChanges then marks them unchanged.
                                            dTempTable.Load(myTableReader, LoadOption.OverwriteChanges)
                                            dTempTable.AcceptChanges()
                                            myTableReader.Close()
                                            myTableReader = Nothing
                                            dtable = Nothing
                                        Else
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "ReadTaskHistoryEntriesFromXmlFiles()", "dTempTable is nothing")
                                        End If
                                        historyDataSet = Nothing
                                    Else
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "ReadTaskHistoryEntriesFromXmlFiles()", "ds is nothing")
                                    End If

                                End If
                            End If
                        Next
                        files = Nothing
                    Next
                End If
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "ReadTaskHistoryEntriesFromXmlFiles()-set column size", ex.Message)
        Finally
            If Not historyDataSet Is Nothing Then
                historyDataSet = Nothing
            End If
            If Not dtable Is Nothing Then
                dtable = Nothing
            End If
        End Try
        ' The table may be empty or only partly filled if an exception cut the walk short.
        Return dTempTable
    End Function
    ''' <summary>
    ''' The grid is cleared before the days text is parsed, so a bad entry leaves the grid empty.
    ''' Only history rows whose Start Time is at or after the cutoff become grid rows.
    ''' </summary>
    Private Sub LoadTaskHistoryDetails(ByVal days As String)

        TaskGrid.Rows.Clear()

        Dim historyDataSet As New System.Data.DataSet
        Dim dTempTable As New DataTable("TaskHistory")

        Dim elapsedTime As String = ""
        Dim taskName As String = ""
        Dim startTaskTime As String = ""
        Dim endTaskTime As String = ""
        Dim querystartTaskTime As String = ""
        Dim durationDays As Double
        Try
            ' This is reached from Refresh without the Go checks, so text such as "abc" fails
            ' here, shows the message and exits.
            durationDays = CType(days, Double)
        Catch ex As Exception
            MsgBox("Enter a valid data in 'days' text box.", MsgBoxStyle.Exclamation, AppRuntimeHelpers.WindowTitle)
            Exit Sub
        End Try
        Try
            ' Positive days count back from today's midnight: "7" gives midnight seven days ago.
            ' Zero or negative values, which Refresh does not reject, use today's midnight.
            If (durationDays > 0) Then
                querystartTaskTime = GetStartDateForRecents(durationDays).ToString
            Else
                querystartTaskTime = (Now.Date).ToString
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "LoadTaskHistoryDetails()-get starting date", ex.Message)
            Exit Sub
        End Try
        Try
            Dim tmpDtable As New DataTable("TaskHistory")
            DataTableOperations.GetTasksHistoryFields(tmpDtable)
            ' The table built on the previous line is replaced by the merged table from the XML
            ' files.
            tmpDtable = ReadTaskHistoryEntriesFromXmlFiles()
            If Not tmpDtable Is Nothing Then
                ' Copies the merged rows into this method's own table, which has the same schema,
                ' so the filter below runs on that copy.
                DataTableOperations.GetTasksHistoryFields(dTempTable)
                Dim dataTReader As DataTableReader = tmpDtable.CreateDataReader
                dTempTable.Load(dataTReader, LoadOption.OverwriteChanges)
                dTempTable.AcceptChanges()
                dataTReader.Close()
                dataTReader = Nothing
                tmpDtable = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "LoadTaskHistoryDetails()Copying history entries-" & AppRuntimeHelpers.TaskNameCollection, ex.Message)
        Finally

        End Try
        Try

            If Not dTempTable Is Nothing Then
                ' With no history rows, the grid stays empty and only the button and label updates
                ' below run.
                If dTempTable.Rows.Count >= 1 Then
                    Try
                        Dim strStartTime As String = Common.FormatDateTimeForQuery(querystartTaskTime)
                        Dim dRow As System.Data.DataRow
                        ' The cutoff string is reparsed through the Common helpers and written in
                        ' invariant culture between # signs. That is the date-literal form a
                        ' DataTable filter expression expects, so the comparison does not depend
                        ' on the user's regional format.
                        For Each dRow In dTempTable.Select("[Start Time] >= #" & CDate(Common.FormatDateTime(strStartTime)).ToString(System.Globalization.CultureInfo.InvariantCulture) & "#")
                            ' An End Time equal to MainForm3.EmptyEndTimeValue means no end was
                            ' recorded, so it is shown blank. AndAlso keeps the comparison from
                            ' running on a DBNull value.
                            If Not IsDBNull(dRow("End Time")) AndAlso dRow("End Time") = My.Forms.MainForm3.EmptyEndTimeValue Then
                                endTaskTime = ""
                            ElseIf Not IsDBNull(dRow("End Time")) Then
                                endTaskTime = dRow("End Time").ToString()
                            End If

                            If Not IsDBNull(dRow("Start Time")) Then
                                startTaskTime = dRow("Start Time").ToString()
                            End If

                            If Not IsDBNull(dRow("Task Name")) Then
                                taskName = dRow("Task Name").ToString()
                            End If

                            ' Each row processed overwrites the shared task name, so after the
                            ' loop it holds the last task read.
                            AppRuntimeHelpers.TaskNameCollection = taskName

                            ' Skips a row whose name, start and end text all match a row already
                            ' in the grid. For example, the same history file copied into two
                            ' subfolders gives only one row.
                            If IsAlreadyExistingRecord(taskName, startTaskTime, endTaskTime) = False Then
                                ' Raising RowCount appends an empty row, and the cells are then
                                ' filled by index at RowCount - 1.
                                TaskGrid.RowCount += 1
                                If taskName <> "" Then TaskGrid.Item(0, TaskGrid.RowCount - 1).Value = taskName
                                If startTaskTime <> "" Then TaskGrid.Item(1, TaskGrid.RowCount - 1).Value = startTaskTime
                                If endTaskTime <> "" Then TaskGrid.Item(2, TaskGrid.RowCount - 1).Value = endTaskTime

                                ' The log path goes into the LogFile cell, which View Log and both
                                ' remove handlers read later.
                                If Not IsDBNull(dRow("Log File Path")) Then TaskGrid.Item("LogFile", TaskGrid.RowCount - 1).Value = dRow("Log File Path")

                                Try

                                    ' Elapsed time is computed only when both times exist. Its
                                    ' TimeSpan text reads "01:30:00" for a 10:00 start and an
                                    ' 11:30 end, and gains a day part, such as "1.02:00:00", past
                                    ' 24 hours. A parse failure is logged and the cell is left
                                    ' blank.
                                    If startTaskTime <> "" And endTaskTime <> "" Then
                                        Dim fromEnd As DateTime
                                        Dim fromStartDate As DateTime

                                        fromEnd = Common.FormatDateTime(endTaskTime)
                                        fromStartDate = Common.FormatDateTime(startTaskTime)
                                        elapsedTime = fromEnd.Subtract(fromStartDate).ToString()
                                    Else
                                        elapsedTime = ""
                                    End If

                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "LoadTaskHistoryDetails()", ex.Message)
                                    elapsedTime = ""
                                End Try

                                If elapsedTime <> "" Then TaskGrid.Item(3, TaskGrid.RowCount - 1).Value = elapsedTime

                            ' Statuses other than "Running" are copied as they are. A "Running"
                            ' history row is shown as running only while MainForm3 reports the
                            ' evaluation period expired. Otherwise it is shown and saved through
                            ' UpdateTaskEndTaskTime as "Terminated abnormally.".
                            If Not IsDBNull(dRow("Task Status")) Then
                                If dRow("Task Status") <> "Running" Then
                                    TaskGrid.Item("StatusColumn", TaskGrid.RowCount - 1).Value = dRow("Task Status")
                                Else
                                    If (My.Forms.MainForm3.evaluationPeriodExpired(False) = True) Then
                                        TaskGrid.Item("StatusColumn", TaskGrid.RowCount - 1).Value = dRow("Task Status")
                                    ElseIf (My.Forms.MainForm3.evaluationPeriodExpired(False) = True) Then
                                        TaskGrid.Item("StatusColumn", TaskGrid.RowCount - 1).Value = dRow("Task Status")
                                    Else
                                        TaskGrid.Item("StatusColumn", TaskGrid.RowCount - 1).Value = "Terminated abnormally."
                                        My.Forms.MainForm3.UpdateTaskEndTaskTime("Terminated abnormally.", Common.FormatDateTime(CStr(TaskGrid.Item(1, TaskGrid.RowCount - 1).Value)), CStr(TaskGrid.Item(2, TaskGrid.RowCount - 1).Value))
                                    End If
                                End If
                            Else
                                ' A row with no status is shown as terminated abnormally, but no
                                ' update call is made for it.
                                TaskGrid.Item("StatusColumn", TaskGrid.RowCount - 1).Value = "Terminated abnormally."
                            End If

                            End If

                            ' These are reset so that a following row with DBNull fields does not
                            ' inherit this row's values.
                            taskName = ""
                            startTaskTime = ""
                            endTaskTime = ""

                        Next

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "LoadTaskHistoryDetails()", ex.Message)
                    End Try
                    ' Sorts by task name here. The Load handler then sorts again by start time.
                    TaskGrid.Sort(TaskGrid.Columns(0), System.ComponentModel.ListSortDirection.Descending)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "LoadTaskHistoryDetails()", ex.Message)
        Finally
            dTempTable = Nothing
            historyDataSet = Nothing
        End Try

        ' Selecting the first row gives View Log, Remove and double-click a target without a user
        ' click.
        If TaskGrid.Rows.Count > 0 Then TaskGrid.Rows(0).Selected = True
        Try
            If TaskGrid.RowCount > 0 Then
                ' The first four columns size to their content, and the fifth takes the remaining
                ' width.
                TaskGrid.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                TaskGrid.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                TaskGrid.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                TaskGrid.Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                TaskGrid.Columns(4).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                RemoveButton.Enabled = True
                RemoveAllButton.Enabled = True
                ViewLogButton.Enabled = True
            Else
                RemoveButton.Enabled = False
                RemoveAllButton.Enabled = False
                ViewLogButton.Enabled = False
            End If
            TaskGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            TaskGrid.AllowUserToResizeRows = False
            RecordsLabel.Text = CStr(TaskGrid.Rows.Count) & " record(s)"
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "LoadTaskHistoryDetails()-set column size", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Subtracts the given days from today's midnight; fractional values count, so 1.5 gives noon
    ''' two days back. For zero or less, no Return runs, so the result is the default DateTime. If
    ''' AddDays overflows, the user is told and the value from Common.FormatDateTime("1/1/1111") is
    ''' returned.
    ''' </summary>
    Private Function GetStartDateForRecents(ByVal NoOfDays As Double) As DateTime
        Try
            If NoOfDays > 0 Then
                Return (Now.Date).AddDays(-NoOfDays)
            End If
        Catch ex As Exception
            MsgBox("Enter a valid data in 'days' text box.", MsgBoxStyle.Exclamation, AppRuntimeHelpers.WindowTitle)
            Return Common.FormatDateTime("1/1/1111")
        End Try
    End Function
    ''' <summary>
    ''' Scans every grid row and compares the cells as text. An empty cell converts to Nothing,
    ''' which VB string comparison treats as equal to "", so a blank end cell matches an empty
    ''' endTaskTime.
    ''' </summary>
    Private Function IsAlreadyExistingRecord(ByVal taskName As String, ByVal startTaskTime As String, ByVal endTaskTime As String) As Boolean
        Dim isRecordExists As Boolean = False
        Dim rowNumer As Integer

        Try
            For rowNumer = 0 To TaskGrid.RowCount - 1
                If CStr(TaskGrid.Item(0, rowNumer).Value) = taskName And CStr(TaskGrid.Item(1, rowNumer).Value) = startTaskTime And CStr(TaskGrid.Item(2, rowNumer).Value) = endTaskTime Then
                    isRecordExists = True
                End If
            Next rowNumer
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "IsAlreadyExistingRecord()", ex.Message)
        End Try

        Return isRecordExists
    End Function
    ''' <summary>
    ''' Stores the show-at-launch choice first, so it is kept even if the later steps throw. Then,
    ''' when MainForm2's cancel button is disabled and MainForm3's task tree has nodes, the shared
    ''' task name is reset to the selected tree node. If no node is selected, the exception is
    ''' logged.
    ''' </summary>
    Private Sub PRTaskStatus_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        AppRuntimeHelpers.SetTaskStatusAtLaunch(ShowAtLaunchCheckBox.Checked)
        Try ''TaskNameCollection<-in Global variable
            If My.Forms.MainForm2.cmdCancelTask.Enabled = False Then
                If Not My.Forms.MainForm3.TreeTasks.Nodes.Count < 1 Then
                    If My.Forms.MainForm3.TreeTasks.SelectedNode.Index >= 0 Then
                        AppRuntimeHelpers.TaskNameCollection = My.Forms.MainForm3.TreeTasks.SelectedNode.Text
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "PRTaskStatus_FormClosing()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Opens with a seven-day window, then re-sorts by the start-time column. Those cells hold
    ''' strings, so the descending order is textual.
    ''' </summary>
    Private Sub PRTaskStatus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Cursor = Cursors.WaitCursor

        DaysTextBox.Text = "7"
        LoadTaskHistoryDetails("7")

        TaskGrid.Sort(TaskGrid.Columns(1), System.ComponentModel.ListSortDirection.Descending)

        Me.ActiveControl = TaskGrid

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Blank text is loaded as "0", meaning tasks started today; other text goes through the
    ''' parsing in LoadTaskHistoryDetails.
    ''' </summary>
    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshButton.Click
        Me.Cursor = Cursors.WaitCursor
        If Trim(DaysTextBox.Text) <> "" Then
            LoadTaskHistoryDetails(DaysTextBox.Text)
        Else
            LoadTaskHistoryDetails("0")
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewLogButton.Click
        Try
            If TaskGrid.SelectedRows.Count > 0 Then
                If TaskGrid.SelectedRows(0).Index >= 0 Then
                    ' Uses the selected row, not a clicked cell, to find the log path.
                    ShowLogFile(CStr(TaskGrid.SelectedRows(0).Cells("LogFile").Value))
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "cmdViewLog_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A null or empty path fails the File.Exists check and shows the not-found message.
    ''' Process.Start opens an existing file with the program associated with its type, and a launch
    ''' error is shown to the user.
    ''' </summary>
    Private Sub ShowLogFile(ByVal filePath As String)
        Try
            If System.IO.File.Exists(filePath) = True Then
                Try
                    System.Diagnostics.Process.Start(filePath)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Task Activity View - '" & filePath & "'", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try
            Else
                MessageBox.Show("Unable to find the error log file. It may edited or deleted by the user.", "Task History", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "ShowLogFile()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The history file is deleted and the grid row removed only after the data layer reports the
    ''' record deleted. The buttons are then enabled or disabled to match whether any rows remain.
    ''' </summary>
    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveButton.Click
        Try
            If MessageBox.Show("Are you sure you want to delete the selected record from the database?", AppRuntimeHelpers.WindowTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                If TaskGrid.RowCount > 0 Then
                    If TaskGrid.SelectedRows.Count > 0 Then
                        If RemoveSelectedRecordFromDatabase(TaskGrid.SelectedRows(0)) = True Then
                            My.Forms.MainForm3.DeleteHistoryFile(CStr(TaskGrid.SelectedRows(0).Cells("LogFile").Value))
                            TaskGrid.Rows.Remove(TaskGrid.SelectedRows(0))
                            If TaskGrid.RowCount = 0 Then
                                RemoveButton.Enabled = False
                                RemoveAllButton.Enabled = False
                                ViewLogButton.Enabled = False
                            Else
                                RemoveButton.Enabled = True
                                RemoveAllButton.Enabled = True
                                ViewLogButton.Enabled = True

                            End If
                        End If
                    End If
                    RecordsLabel.Text = CStr(TaskGrid.Rows.Count) & " record(s)"
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "cmdRemove_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the cells by column name, not by the indexes used elsewhere. A blank end time is
    ''' replaced with the value from Common.FormatDateTime("1/1/1111") before the Zap call. Any
    ''' exception yields False, so callers keep the grid row.
    ''' </summary>
    Private Function RemoveSelectedRecordFromDatabase(ByVal dRow As DataGridViewRow) As Boolean
        Dim dataAccess As Pelvera.PELMEDOR.Data
        Dim endTime As String
        Dim IsRecordDeleted As Boolean = False

        Try

            Dim startTime As String = CStr(dRow.Cells("StartTimeColumn").Value)
            endTime = CStr(dRow.Cells("EndTimeColumn").Value)
            Dim taskName As String = CStr(dRow.Cells("TaskNameColumn").Value)
            If endTime = "" Then endTime = CStr(Common.FormatDateTime("1/1/1111"))
            dataAccess = New Pelvera.PELMEDOR.Data
            IsRecordDeleted = dataAccess.Zap(startTime, endTime, taskName, True)
        Catch ex As Exception
            IsRecordDeleted = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "RemoveSelectedRecordFromDatabase()", ex.Message)
        End Try

        Return IsRecordDeleted
    End Function

    ''' <summary>
    ''' For a license type other than "1", the evaluation days left are fetched. When exactly one
    ''' day is left, the dialog opens with show-at-launch checked, whatever blnShow says. Otherwise
    ''' the box is unchecked and the dialog opens only if blnShow is True. FormClosing saves the
    ''' box's state while the dialog is closing.
    ''' </summary>
    Public Sub ShowRecentTasksSummary(ByVal blnShow As Boolean)
        Dim daysLeft As Integer = 0
        Try
            If Common.Product._licenseType <> "1" Then daysLeft = AppRuntimeHelpers.getEvaluationPeriodLeft()
            If daysLeft = 1 Then
                ShowAtLaunchCheckBox.Checked = True
                Me.ShowDialog()
            Else
                ShowAtLaunchCheckBox.Checked = False
                If blnShow = True Then
                    Me.ShowDialog()
                End If
                ShowAtLaunchCheckBox.Checked = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("mainForm", "ShowRecentTasksSummary()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The loop count is fixed when it starts, and each pass works on the first row not yet tried. A
    ''' successful removal shifts the next row up to that index.
    ''' </summary>
    Private Sub cmdRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveAllButton.Click
        Try
            If MessageBox.Show("Are you sure you want to delete all the listed records from database?", AppRuntimeHelpers.WindowTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                If TaskGrid.RowCount > 0 Then

                    Dim rowIndex As Integer = 0
                    For index As Integer = 0 To TaskGrid.Rows.Count - 1
                        If RemoveSelectedRecordFromDatabase(TaskGrid.Rows(rowIndex)) = True Then
                            ' The log path is read before the row is removed, because Rows(rowIndex)
                            ' points to a different row afterwards.
                            My.Forms.MainForm3.DeleteHistoryFile(CStr(TaskGrid.Rows(rowIndex).Cells("LogFile").Value))
                            TaskGrid.Rows.Remove(TaskGrid.Rows(rowIndex))
                        Else
                            ' A row the data layer refused stays, and the index moves past it.
                            ' With three rows where only the middle one fails, pass 1 removes row
                            ' 0, pass 2 fails on the old row 1 at index 0, and pass 3 removes the
                            ' old row 2 at index 1.
                            rowIndex += 1
                        End If
                    Next

                    RecordsLabel.Text = CStr(TaskGrid.Rows.Count) & " record(s)"
                End If
                ' The buttons are disabled only when nothing is left. If any rows survive a failed
                ' removal, the buttons are left as they were.
                If TaskGrid.RowCount = 0 Then
                    RemoveButton.Enabled = False
                    RemoveAllButton.Enabled = False
                    ViewLogButton.Enabled = False
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "cmdRemoveAll_Click()", ex.Message)
        End Try
    End Sub

    Private Sub NDays_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DaysTextBox.KeyDown
        ' Key codes 48 to 57 are the top-row digits and 96 to 105 the keypad digits. All other
        ' keys, including minus and period, are suppressed except Delete, Backspace, the listed
        ' modifier cases and Enter, so the typed value is a whole number.
        If (e.KeyValue >= 48 And e.KeyValue <= 57) Or (e.KeyValue >= 96 And e.KeyValue <= 105) Then
            ' Numbers
        Else
            If e.KeyValue = Keys.Delete Or e.KeyValue = Keys.Back Or _
            e.KeyData = Keys.Control Or e.KeyData = e.Shift Then
                ' Control, Backspace, Delete
            Else
                If e.KeyData = Keys.Enter Then
                    ' Enter runs the same validation and load as the Go button; the handler does
                    ' not read its event arguments.
                    cmdGo_Click(Me, Nothing)
                Else
                    e.SuppressKeyPress = True ' Discard everything else
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Because the grid uses full-row selection, the double-clicked row is the selected one. Rows
    ''' marked "Evaluation period expired." do not open the viewer.
    ''' </summary>
    Private Sub TaskStatusGrid_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles TaskGrid.CellDoubleClick
        If TaskGrid.SelectedRows.Count > 0 Then
            If TaskGrid.SelectedRows(0).Index >= 0 Then
                If CStr(TaskGrid.SelectedRows(0).Cells("StatusColumn").Value) <> "Evaluation period expired." Then
                    ShowActivityViewer()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Passes the selected task's name, start and end time to the viewer. Forward is disabled on
    ''' the first row and backward on the last, and a single-row grid takes the first-row branch.
    ''' The grid is stored in ActivityViewerState.ActiveViewerGrid before the modal form opens, and
    ''' the Using block disposes the form when it closes.
    ''' </summary>
    Private Sub ShowActivityViewer()
        Dim myTaskInfo As New ActivityViewerState(True)
        If TaskGrid.Rows.Count > 0 Then
            If TaskGrid.SelectedRows.Count > 0 Then
                AppRuntimeHelpers.TaskNameCollection = CStr(TaskGrid.SelectedRows.Item(0).Cells(0).Value)
                If TaskGrid.SelectedRows(0).Index = 0 Then
                    myTaskInfo.IsDisableFwrdBtn(True)
                    myTaskInfo.IsDisableBwrdBtn(False)
                ElseIf TaskGrid.SelectedRows(0).Index = TaskGrid.RowCount - 1 Then
                    myTaskInfo.IsDisableFwrdBtn(False)
                    myTaskInfo.IsDisableBwrdBtn(True)
                Else
                    myTaskInfo.IsDisableFwrdBtn(False)
                    myTaskInfo.IsDisableBwrdBtn(False)
                End If
                myTaskInfo.SetStartTime(CStr(TaskGrid.SelectedRows.Item(0).Cells(1).Value))
                myTaskInfo.SetEndTime(CStr(TaskGrid.SelectedRows.Item(0).Cells(2).Value))
                Try
                    Dim frm As New TaskActivityForm(TaskGrid, myTaskInfo, True)
                    ActivityViewerState.ActiveViewerGrid = TaskGrid
                    Using (frm)
                        frm.ShowDialog()
                    End Using
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(className, "ShowActivityViewer() - " & AppRuntimeHelpers.TaskNameCollection, ex.Message)
                End Try
            End If
        End If
    End Sub
End Class
