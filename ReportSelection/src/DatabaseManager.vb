' Keeps task and report settings in XML files inside a settings folder under CommonAppDataPath,
' and copies task schedules through a late-bound COM scheduler component. Most methods build an
' empty DataTable whose columns come from DataTableOperations, add it to a DataSet, load the
' matching XML file with ReadXml when the file exists, change the rows selected by task or report
' name, and write the whole table back with WriteXml. Saving takes the task name from
' ReportManager.LastStatusMessage and the report rows from ReportManager.ReportGrid. Loading
' filters on the module's TaskName field and fills the grid, and LoadTaskDetailsFromDb also makes
' that grid ReportManager.ReportGrid. CopyTaskSettings copies properties, report rows, export rows
' and then the schedule, in that order. Most errors are logged through ErrorLog and returned as
' False or an empty value rather than thrown.
Imports System.IO
Imports System.Windows.Forms
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR.Common
Imports DataTableOperations = Pelvera.PELMEDOR.DataTableOperations

''' <summary>
''' Public fields below are shared with the rest of the program. Within this module only TaskName,
''' ReportLoadedFromFile, SelectedFields, Criteria and ProductName are read or written.
''' </summary>
Public Module DatabaseManager
#Region "Variables Declaration"
    ''' <summary>
    ''' Source name written with each error log entry from this module. DeleteTaskHistoryDatabases
    ''' logs under a different source string.
    ''' </summary>
    Private Const CLS_NAME As String = "DatabaseManager"

    Public ScheduleEnabled As Boolean
    Public ExportsLoaded As Boolean
    Public TaskPropertiesLoaded As Boolean
    ''' <summary>
    ''' Set once per report in LoadTaskDetailsFromDb. It is True when the report has a blank scope
    ''' level and its settings came from CustomReportSettings.xml, and that decides whether the
    ''' stored name goes into sReportName or into sCriteria on the ReportSettings object.
    ''' </summary>
    Public ReportLoadedFromFile As Boolean
    ''' <summary>
    ''' Criteria and SelectedFields are passed ByRef to LoadCustomReportSettings by
    ''' LoadTaskDetailsFromDb. After a load they hold the values of the last custom report that had
    ''' non-null values for them.
    ''' </summary>
    Public Criteria As String
    Public SelectedFields As String
    Public IsDirty As Boolean
    ''' <summary>
    ''' LoadReportNames and LoadTaskDetailsFromDb select rows by this name, while the save methods
    ''' use ReportManager.LastStatusMessage. Loading and saving act on the same task only when both
    ''' hold the same name.
    ''' </summary>
    Public TaskName As String = ""
    ''' <summary>
    ''' Used as the caption of the error box that DeleteTaskSettings shows.
    ''' </summary>
    Public ProductName As String = Product._shortName
    Public IsSaving As Boolean = False
    Public TaskFilters As New List(Of String)
#End Region

    ''' <summary>
    ''' Returns True when CustomReportSettings.xml holds at least one row whose Custom Report Name
    ''' equals the given name. A missing file, a name with no match, or any exception while reading
    ''' or filtering gives False. The columns are defined on the table before the file is read, so
    ''' Select always runs against a table that has the Custom Report Name column.
    ''' </summary>
    Public Function ReportTemplateExists(ByVal CustomReportName As String) As Boolean
        Dim dtCustomReportSettings As DataTable
        Dim dsCustomReport As DataSet
        Dim bCustReportExists As Boolean = False

        dsCustomReport = New DataSet
        dtCustomReportSettings = New DataTable("CustomReportSettings")

        Try
            ' The table has to be in the DataSet before ReadXml so the file's CustomReportSettings
            ' elements load into this table, which already carries the expected columns.
            dsCustomReport.Tables.Add(dtCustomReportSettings)
            DataTableOperations.GetCustomReportFields(dtCustomReportSettings)

            ' Without CustomReportSettings.xml nothing is searched and the result stays False.
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "CustomReportSettings.xml") Then
                dsCustomReport.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "CustomReportSettings.xml")
                dtCustomReportSettings = dsCustomReport.Tables("CustomReportSettings")

                ' Single quotes are doubled for the Select filter. A name such as Site's Report
                ' becomes [Custom Report Name]='Site''s Report', so the quote inside the name does
                ' not end the string literal of the expression.
                Dim drDelcustomReport As DataRow() = dtCustomReportSettings.Select("[Custom Report Name]='" & Replace(CustomReportName, "'", "''") & "'")
                If (Not drDelcustomReport Is Nothing) Then
                    If (drDelcustomReport.Length = 0) Then
                        bCustReportExists = False
                    Else
                        bCustReportExists = True
                    End If
                    drDelcustomReport = Nothing
                End If
            End If
        Catch ex As Exception
            ' A failure while reading or filtering the file counts as not found, after the message
            ' is logged under the method name given here.
            bCustReportExists = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "IsTemplateAlreadyExists()", ex.Message)
        Finally
            If Not dtCustomReportSettings Is Nothing Then
                dtCustomReportSettings = Nothing
            End If
            If Not dsCustomReport Is Nothing Then
                dsCustomReport = Nothing
            End If
        End Try
        Return bCustReportExists
    End Function

    ''' <summary>
    ''' This method is used to create the settings folder, if it does not exist
    ''' </summary>
    Public Sub EnsureSettingsFolder()
        ' With On Error Resume Next, a failure in Directory.CreateDirectory or in the flag save
        ' does not stop the sub and does not reach the caller.
        Dim strMDBPath As String
        On Error Resume Next
        strMDBPath = CommonAppDataPath & "\SharePoint Farm Reporter Settings\"
        If Not Directory.Exists(strMDBPath) Then
            Directory.CreateDirectory(strMDBPath)

            ' A folder created just now means no settings files exist yet. The Show Recent Tasks
            ' flag is written as 1, which creates ApplicationLaunchSettings.xml with one row.
            SaveRecentTaskSummaryFlag(True)
        End If
    End Sub

    ''' <summary>
    ''' Looks up the named custom report in CustomReportSettings.xml and returns its Description,
    ''' writing Report Name, Selected Fields and Criteria into the ByRef arguments. An output is
    ''' assigned only when the file holds a non-null value for it, so otherwise the caller keeps
    ''' what it passed in. When several rows share the name, each later row overwrites the values of
    ''' the earlier ones. A missing file, no match or an exception returns an empty string.
    ''' </summary>
    Public Function LoadCustomReportSettings(ByVal CustomReportName As String, ByRef ReportName As String, ByRef SelectedFields As String, ByRef Criteria As String) As String
        Dim dtCustomReportSettings As DataTable
        Dim dsCustomReport As DataSet
        Dim sDescription As String = ""
        dsCustomReport = New DataSet
        dtCustomReportSettings = New DataTable("CustomReportSettings")
        Dim dtCustomReportPool As DataTable = New DataTable
        Dim drCustomReport As DataRow

        Try
            dsCustomReport.Tables.Add(dtCustomReportSettings)
            DataTableOperations.GetCustomReportFields(dtCustomReportSettings)
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "CustomReportSettings.xml") Then
                dsCustomReport.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "CustomReportSettings.xml")
                dtCustomReportSettings = dsCustomReport.Tables("CustomReportSettings")
                If dtCustomReportSettings IsNot Nothing Then
                    ' The report name is matched with its quotes doubled, as in
                    ' ReportTemplateExists, and the loop runs zero times when nothing matches.
                    Dim drCustomReports As DataRow() = dtCustomReportSettings.Select("[Custom Report Name]='" & Replace(CustomReportName, "'", "''") & "'")
                    For Each drCustomReport In drCustomReports
                        If Not IsDBNull(drCustomReport("Description")) Then
                            sDescription = drCustomReport("Description")
                        End If
                        If Not IsDBNull(drCustomReport("Selected Fields")) Then
                            SelectedFields = drCustomReport("Selected Fields")
                        End If
                        If Not IsDBNull(drCustomReport("Criteria")) Then
                            Criteria = drCustomReport("Criteria")
                        End If
                        If Not IsDBNull(drCustomReport("Report Name")) Then
                            ReportName = drCustomReport("Report Name")
                        End If
                    Next
                    drCustomReports = Nothing
                End If
            End If
        Catch ex As Exception
            ' On an exception only the description is cleared. ByRef outputs assigned before the
            ' failure keep their new values.
            sDescription = ""
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "GetCustomReportSettings()", ex.Message)
        Finally
            If Not dtCustomReportSettings Is Nothing Then
                dtCustomReportSettings = Nothing
            End If
        End Try
        Return sDescription
    End Function

    ''' <summary>
    ''' Writes the task's row in TaskProperties.xml and returns True when a file was written. With
    ''' bIsTaskProfileEdit False a row for a new task is recorded. With it True, bTaskManager and
    ''' bIsTaskNewlyCreated choose between three update cases. The owner is the current Windows
    ''' user, and the task name for updates and new rows comes from ReportManager.LastStatusMessage.
    ''' </summary>
    Public Function SaveTaskProperties(ByRef bIsTaskProfileEdit As Boolean, Optional ByVal FileExists As Integer = 1, Optional ByVal bTaskManager As Boolean = False, Optional ByVal bIsTaskNewlyCreated As Boolean = False) As Boolean
        Dim dsTaskProperties As New DataSet
        Dim dtTaskProperties As New DataTable("TaskProperties")

        Dim drTaskProperties As DataRow
        Dim drNewRow As DataRow
        Dim strViewUser As String
        Dim bUpdated As Boolean = False
        Dim bHasFile As Boolean = False

        Try
            ' Owner text is the domain name and the user name joined by a backslash.
            strViewUser = Environment.UserDomainName & "\" & Environment.UserName

            dsTaskProperties.Tables.Add(dtTaskProperties)
            DataTableOperations.GetTaskPropertiesFields(dtTaskProperties)
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml") Then
                dsTaskProperties.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")
                dtTaskProperties = dsTaskProperties.Tables("TaskProperties")
                ' bHasFile tells the branches below whether they work on rows loaded from disk or
                ' on an empty table with only the schema.
                bHasFile = True
            End If

            If bIsTaskProfileEdit Then
                If (bTaskManager) Then

                    If (bIsTaskNewlyCreated) Then
                        If (bHasFile) Then
                            ' Task manager and new task. An existing but empty file gets a
                            ' placeholder row with an empty Task Name and both dates set to now. A
                            ' file that has rows only gets the Owner User column default changed,
                            ' which applies to rows added later and not to rows already stored.
                            If (dtTaskProperties.Rows.Count < 1) Then
                                drNewRow = dtTaskProperties.NewRow()
                                drNewRow("Owner User") = strViewUser
                                drNewRow("Task Name") = ""
                                drNewRow("Created Date") = Now()
                                drNewRow("Last Modified Date") = Now()
                                dtTaskProperties.Rows.Add(drNewRow)
                            Else
                                ' BeginInit and EndInit bracket the change to the column default,
                                ' and AcceptChanges marks the table unchanged before it is
                                ' written.
                                dtTaskProperties.BeginInit()
                                dtTaskProperties.Columns("Owner User").DefaultValue = strViewUser
                                dtTaskProperties.EndInit()
                                dtTaskProperties.AcceptChanges()
                            End If
                            ' Tables(0) is the TaskProperties table added at the start, so the
                            ' whole table replaces the file.
                            dsTaskProperties.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")
                            bUpdated = True
                        Else

                            ' No file yet. The placeholder row starts a new TaskProperties.xml,
                            ' and its empty Task Name lets the new-task branch below reuse this
                            ' row for the first real task instead of adding a second one.
                            drNewRow = dtTaskProperties.NewRow()
                            drNewRow("Owner User") = strViewUser
                            drNewRow("Task Name") = ""
                            drNewRow("Created Date") = Now()
                            drNewRow("Last Modified Date") = Now()
                            dtTaskProperties.Rows.Add(drNewRow)
                            dsTaskProperties.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")
                            bUpdated = True
                        End If
                    Else
                        ' Task manager editing an existing task. Only the Owner User default is
                        ' changed. Without a file nothing is written and the result stays False.
                        If (bHasFile) Then
                            dtTaskProperties.BeginInit()
                            dtTaskProperties.Columns("Owner User").DefaultValue = strViewUser
                            dtTaskProperties.EndInit()
                            dtTaskProperties.AcceptChanges()
                            dsTaskProperties.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")
                            bUpdated = True
                        End If
                    End If

                Else

                    ' Not from the task manager. Each row whose Task Name equals LastStatusMessage
                    ' gets the current user as owner and a new Last Modified Date. Its Task Name
                    ' and Created Date are read and written back unchanged. Without a file nothing
                    ' is written and False is returned.
                    If (bHasFile) Then

                        Dim drTaskProperty() As DataRow = dtTaskProperties.Select("[Task Name] = '" & Replace(ReportManager.LastStatusMessage, "'", "''") & "'")
                        Dim dtCreatedDate As Date
                        Dim strTaskName As String
                        For Each dr As DataRow In drTaskProperty
                            dtCreatedDate = dr("Created Date")
                            strTaskName = dr("Task Name")
                            dtTaskProperties.BeginInit()

                            dr("Owner User") = strViewUser
                            dr("Task Name") = strTaskName
                            dr("Created Date") = dtCreatedDate
                            dr("Last Modified Date") = Now()
                            dtTaskProperties.EndInit()
                            dtTaskProperties.AcceptChanges()
                        Next

                        dsTaskProperties.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")
                        bUpdated = True
                    End If
                End If
            Else
                ' With a file the reference is taken again from the DataSet. Without one, the
                ' empty table built from the schema above is used.
                If (bHasFile) Then
                    dtTaskProperties = dsTaskProperties.Tables("TaskProperties")
                End If
                drTaskProperties = Nothing
                Dim bAdded As Boolean = False
                ' Picks the row to fill. Two or more rows get a new row. One row with an empty
                ' Task Name, such as the placeholder written by the task manager branch, is
                ' reused. One named row gets a new row, and so does an empty table. For example, a
                ' file holding only the placeholder ends up with one row named after the task, not
                ' two.
                If dtTaskProperties.Rows.Count > 1 Then
                    drTaskProperties = dtTaskProperties.NewRow
                    bAdded = True
                ElseIf dtTaskProperties.Rows.Count = 1 Then

                    If dtTaskProperties.Rows(0).Item("Task Name") = "" Then
                        drTaskProperties = dtTaskProperties.Rows(0)
                    Else
                        drTaskProperties = dtTaskProperties.NewRow
                        bAdded = True
                    End If
                Else
                    drTaskProperties = dtTaskProperties.NewRow
                    bAdded = True
                End If
                dtTaskProperties.BeginInit()

                drTaskProperties("Task Name") = ReportManager.LastStatusMessage
                drTaskProperties("Created Date") = Now()
                drTaskProperties("Last Modified Date") = Now()
                drTaskProperties("Owner User") = strViewUser

                dtTaskProperties.EndInit()
                ' A reused row is already in the table, so only a new row is added. For the reused
                ' row, AcceptChanges commits the edit before the write.
                If bAdded Then dtTaskProperties.Rows.Add(drTaskProperties) Else dtTaskProperties.AcceptChanges()
                dsTaskProperties.Tables("TaskProperties").WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")
                bUpdated = True
            End If

        Catch ex As Exception
            ' Any exception while reading, choosing a row or writing gives False after the message
            ' is logged.
            bUpdated = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "SetTaskPropertiesIntoDB()", ex.Message)
        End Try
        Return bUpdated
    End Function

    ''' <summary>
    ''' Stores the Show Recent Tasks flag as 1 or 0 in the first row of
    ''' ApplicationLaunchSettings.xml. The row and the file are created when the table is empty.
    ''' Errors are logged and not raised.
    ''' </summary>
    Public Sub SaveRecentTaskSummaryFlag(ByVal blnFlag As Boolean)
        Dim oDS As New DataSet
        Dim oDT As New DataTable("ApplicationLaunchSettings")
        Dim intFlag As Integer
        Dim blnUpdate As Boolean = False
        Dim objDatabase As New Pelvera.PELMEDOR.Data

        Try

            If blnFlag Then intFlag = 1 Else intFlag = 0
            oDS.Tables.Add(oDT)
            DataTableOperations.ApplicationLaunchSettingsFields(oDT)
            ' Without the file the table holds only its schema and no rows, so the branch below
            ' creates the first row and writes the file.
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ApplicationLaunchSettings.xml") Then
                oDS.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ApplicationLaunchSettings.xml")
                oDT = oDS.Tables("ApplicationLaunchSettings")
            End If

            If Not oDT Is Nothing Then
                ' Empty table. A new row carries the flag and the file is written once. blnUpdate
                ' stays False so the update step below does not write again.
                If oDT.Rows.Count = 0 Then
                    Dim dr As DataRow
                    dr = oDT.NewRow
                    dr("Show Recent Tasks") = intFlag
                    oDT.Rows.Add(dr)
                    dr = Nothing
                    oDS.Tables("ApplicationLaunchSettings").WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ApplicationLaunchSettings.xml")
                    blnUpdate = False
                Else
                    blnUpdate = True
                End If

                ' Rows already exist. Only row 0 is changed, and any further rows are written back
                ' untouched.
                If blnUpdate Then
                    oDT.Rows(0).Item("Show Recent Tasks") = intFlag
                    oDS.Tables("ApplicationLaunchSettings").WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ApplicationLaunchSettings.xml")
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "SetRecentTaskSummaryFlag()", ex.Message)
        Finally
            oDS = Nothing
            oDT = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads the Show Recent Tasks value from the first row of ApplicationLaunchSettings.xml. No
    ''' file gives 0, the Integer default. A file with no rows gives 1. Otherwise the stored value
    ''' is returned. An exception gives 0, because False converts to 0.
    ''' </summary>
    Public Function GetRecentTaskSummaryFlag2() As Integer
        Dim oDs As New DataSet
        Dim oDt As New DataTable("ApplicationLaunchSettings")
        Dim intFlag As Integer
        Try
            ' The schema is applied only when the file exists. Without the file the method goes
            ' straight to returning 0.
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ApplicationLaunchSettings.xml") Then
                oDs.Tables.Add(oDt)
                DataTableOperations.ApplicationLaunchSettingsFields(oDt)
                oDs.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ApplicationLaunchSettings.xml")
                oDt = oDs.Tables("ApplicationLaunchSettings")

                If Not oDt Is Nothing Then
                    If oDt.Rows.Count > 0 Then
                        Dim drFound As DataRow = oDt.Rows(0)
                        ' The stored value is converted to Integer implicitly.
                        ' SaveRecentTaskSummaryFlag writes 1 or 0 into this column.
                        intFlag = drFound("Show Recent Tasks")
                    Else
                        intFlag = 1
                    End If

                    oDs = Nothing
                    oDt = Nothing
                End If
            End If

        Catch ex As Exception
            intFlag = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "GetRecentTaskSummaryFlag()", ex.Message)
        End Try
        Return intFlag
    End Function

    ''' <summary>
    ''' Rewrites the ReportSettings.xml rows of the task named by ReportManager.LastStatusMessage
    ''' from ReportManager.ReportGrid. With bIsTaskProfileEdit True, the task's existing rows are
    ''' removed and the file saved first. The file is then reloaded, and one row per grid row is
    ''' appended and written. Without the edit flag the old rows stay, and the grid rows are added
    ''' next to them. The result is False only when an exception is caught.
    ''' </summary>
    Public Function SaveTaskReportSettings(ByRef bIsTaskProfileEdit As Boolean) As Boolean
        Dim drExcludeReport As DataGridViewRow
        Dim dtTaskReports As New DataTable("ReportSettings")

        Dim dsTasksReports As DataSet
        Dim bUpdated As Boolean = True
        Try

            If bIsTaskProfileEdit Then

                dsTasksReports = New DataSet
                dsTasksReports.Tables.Add(dtTaskReports)
                DataTableOperations.GetTaskReportSettingsFields(dtTaskReports)
                If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml") Then

                    dsTasksReports.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml")
                    dtTaskReports = dsTasksReports.Tables("ReportSettings")
                    Dim drExcludeReports() As DataRow = dtTaskReports.Select("[Task Name] = '" & Replace(ReportManager.LastStatusMessage, "'", "''") & "'")

                    Dim drDeleteTaskReport As DataRow
                    Dim iCnt As Integer
                    ' Rows are gathered with Select before any removal, so removing them from the
                    ' table does not disturb the loop over the array.
                    For iCnt = 0 To drExcludeReports.Length - 1
                        drDeleteTaskReport = drExcludeReports(iCnt)
                        dtTaskReports.Rows.Remove(drDeleteTaskReport)
                    Next

                    dsTasksReports.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml")

                End If
                ' The table is dropped and read again below, so the append step starts from what
                ' is now on disk.
                dtTaskReports = Nothing
                dsTasksReports = Nothing
                bUpdated = True
            End If

            If bUpdated Then
                Dim drNewTaskReport As DataRow

                dsTasksReports = New DataSet
                dtTaskReports = New DataTable("ReportSettings")
                dsTasksReports.Tables.Add(dtTaskReports)
                DataTableOperations.GetTaskReportSettingsFields(dtTaskReports)
                If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml") Then
                    dsTasksReports.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml")
                    dtTaskReports = dsTasksReports.Tables("ReportSettings")
                End If

                ' With no grid, nothing is appended and this step writes no file.
                If Not ReportManager.ReportGrid Is Nothing Then
                    For Each drExcludeReport In ReportManager.ReportGrid.Rows
                        drNewTaskReport = dtTaskReports.NewRow
                        ' An empty LastStatusMessage leaves Task Name unset on the new row.
                        If ReportManager.LastStatusMessage <> "" Then drNewTaskReport("Task Name") = ReportManager.LastStatusMessage
                        ' Each cell is copied as text only when it is neither an empty string nor
                        ' DBNull. Otherwise the column keeps its default from the schema.
                        If (drExcludeReport.Cells("ReportName").Value <> "" And Not IsDBNull(drExcludeReport.Cells("ReportName").Value)) Then drNewTaskReport("Report Name") = CStr(drExcludeReport.Cells("ReportName").Value)
                        If (drExcludeReport.Cells("URL").Value <> "" And Not IsDBNull(drExcludeReport.Cells("URL").Value)) Then drNewTaskReport("URL") = CStr(drExcludeReport.Cells("URL").Value)
                        If (drExcludeReport.Cells("Scope").Value <> "" And Not IsDBNull(drExcludeReport.Cells("Scope").Value)) Then drNewTaskReport("Scope") = CStr(drExcludeReport.Cells("Scope").Value)
                        If (drExcludeReport.Cells("Criteria").Value <> "" And Not IsDBNull(drExcludeReport.Cells("Criteria").Value)) Then drNewTaskReport("Criteria") = CStr(drExcludeReport.Cells("Criteria").Value)
                        If (drExcludeReport.Cells("GroupBy").Value <> "" And Not IsDBNull(drExcludeReport.Cells("GroupBy").Value)) Then drNewTaskReport("Group By") = CStr(drExcludeReport.Cells("GroupBy").Value)
                        If (drExcludeReport.Cells("CollectDataFor").Value <> "" And Not IsDBNull(drExcludeReport.Cells("CollectDataFor").Value)) Then drNewTaskReport("Collect Data For") = CStr(drExcludeReport.Cells("CollectDataFor").Value)
                        If (drExcludeReport.Cells("StartDate").Value <> "" And Not IsDBNull(drExcludeReport.Cells("StartDate").Value)) Then drNewTaskReport("Start Date") = CStr(drExcludeReport.Cells("StartDate").Value)
                        If (drExcludeReport.Cells("EndDate").Value <> "" And Not IsDBNull(drExcludeReport.Cells("EndDate").Value)) Then drNewTaskReport("End Date") = CStr(drExcludeReport.Cells("EndDate").Value)
                        ' Days also treats a single space as empty. An empty string, a single
                        ' space or DBNull stores 0 instead of leaving the column unset.
                        If (drExcludeReport.Cells("Days").Value <> "" And Not IsDBNull(drExcludeReport.Cells("Days").Value) And drExcludeReport.Cells("Days").Value <> " ") Then
                            drNewTaskReport("Days") = CStr(drExcludeReport.Cells("Days").Value)
                        Else
                            drNewTaskReport("Days") = 0
                        End If
                        ' The grid column Deliver report on no record maps to the IsDeliverReport
                        ' column of the file.
                        If (drExcludeReport.Cells("Deliver report on no record").Value <> "" And Not IsDBNull(drExcludeReport.Cells("Deliver report on no record").Value)) Then drNewTaskReport("IsDeliverReport") = CStr(drExcludeReport.Cells("Deliver report on no record").Value)
                        If (drExcludeReport.Cells("ListTemplate").Value <> "" And Not IsDBNull(drExcludeReport.Cells("ListTemplate").Value)) Then drNewTaskReport("List Template") = CStr(drExcludeReport.Cells("ListTemplate").Value)
                        If (drExcludeReport.Cells("Accounts").Value <> "" And Not IsDBNull(drExcludeReport.Cells("Accounts").Value)) Then drNewTaskReport("Accounts") = CStr(drExcludeReport.Cells("Accounts").Value)
                        If (drExcludeReport.Cells("Name").Value <> "" And Not IsDBNull(drExcludeReport.Cells("Name").Value)) Then drNewTaskReport("Name") = CStr(drExcludeReport.Cells("Name").Value)
                        If (drExcludeReport.Cells("Metadata Settings").Value <> "" And Not IsDBNull(drExcludeReport.Cells("Metadata Settings").Value)) Then drNewTaskReport("Metadata Settings") = CStr(drExcludeReport.Cells("Metadata Settings").Value)

                        dtTaskReports.Rows.Add(drNewTaskReport)
                        If Not drNewTaskReport Is Nothing Then drNewTaskReport = Nothing
                    Next

                    ' The whole table, old rows and appended ones together, replaces the file in
                    ' one write.
                    dsTasksReports.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml")
                    dtTaskReports = Nothing
                    dsTasksReports = Nothing
                End If

            End If

        Catch ex As Exception
            bUpdated = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "SetTasksReportsSettings()", ex.Message)
        End Try
        Return bUpdated
    End Function

#Region "SaveReportYes"
    ''' <summary>
    ''' This function/method is for save the report export settings of the task
    ''' </summary>
    Public Function SaveTaskReportExportSettings(ByRef bIsTaskProfileEdit As Boolean) As Boolean
        Dim drExcludeReport As DataGridViewRow
        Dim bUpdated As Boolean = True
        Dim dsTasksReports As New DataSet
        Dim dtTaskReportsSettings As New DataTable("ReportExportSettings")
        Dim drReport() As DataRow
        Dim drDeleteTaskExport As DataRow
        Dim iCnt As Integer
        Dim IsSaved As Boolean
        Dim drNewTaskReport As DataRow

        Try

            ' Without an existing file the removal step is skipped, and the append step below
            ' starts a new file.
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml") Then
                dsTasksReports.Tables.Add(dtTaskReportsSettings)
                DataTableOperations.GetTaskReportExportSettingsFields(dtTaskReportsSettings)
                dsTasksReports.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")
                dtTaskReportsSettings = dsTasksReports.Tables("ReportExportSettings")
                If (bIsTaskProfileEdit) Then
                    drReport = dtTaskReportsSettings.Select("[Task Name]='" & Replace(ReportManager.LastStatusMessage, "'", "''") & "'")
                    For iCnt = 0 To drReport.Length - 1
                        drDeleteTaskExport = drReport(iCnt)
                        dtTaskReportsSettings.Rows.Remove(drDeleteTaskExport)
                    Next

                    dsTasksReports.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")
                    dtTaskReportsSettings = Nothing
                    dsTasksReports = Nothing
                    bUpdated = True
                End If
            End If
            If bUpdated Then
                dsTasksReports = New DataSet
                dtTaskReportsSettings = New DataTable("ReportExportSettings")
                dsTasksReports.Tables.Add(dtTaskReportsSettings)
                DataTableOperations.GetTaskReportExportSettingsFields(dtTaskReportsSettings)

                If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml") Then
                    dsTasksReports.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")
                    dtTaskReportsSettings = dsTasksReports.Tables("ReportExportSettings")
                End If

                If Not ReportManager.ReportGrid Is Nothing Then

                    For Each drExcludeReport In ReportManager.ReportGrid.Rows
                        ' Only rows shown in the grid are stored. When the task's rows were
                        ' cleared first, hiding a row drops its export settings on this save.
                        If (drExcludeReport.Visible) Then
                            drNewTaskReport = dtTaskReportsSettings.NewRow
                            drNewTaskReport("Task Name") = ReportManager.LastStatusMessage
                            drNewTaskReport("Report Name") = drExcludeReport.Cells("ReportName").Value
                            drNewTaskReport("Delivery Options") = drExcludeReport.Cells("DeliveryOption").Value
                            drNewTaskReport("Export Path") = drExcludeReport.Cells("ExportPath").Value
                            drNewTaskReport("Export Format") = drExcludeReport.Cells("ExportFormat").Value
                            drNewTaskReport("Publish Path") = drExcludeReport.Cells("PublishPath").Value
                            drNewTaskReport("Publish Format") = drExcludeReport.Cells("PublishFormat").Value
                            drNewTaskReport("Publish Option") = drExcludeReport.Cells("PublishOption").Value
                            drNewTaskReport("IsDeliverReport") = drExcludeReport.Cells("Deliver report on no record").Value
                            drNewTaskReport("File Options") = drExcludeReport.Cells("FileSettings").Value
                            drNewTaskReport("File Name Mask") = drExcludeReport.Cells("FileNameMask").Value
                            drNewTaskReport("Header Name Masks") = drExcludeReport.Cells("HeaderNameMasks").Value
                            drNewTaskReport("SMTP Server Name") = drExcludeReport.Cells("SMTPServerName").Value
                            drNewTaskReport("Email Sender Address") = drExcludeReport.Cells("EmailSenderAddress").Value
                            drNewTaskReport("Email Outbound Address") = drExcludeReport.Cells("EmailOutboundAddress").Value
                            drNewTaskReport("Email Subject") = drExcludeReport.Cells("EmailSubject").Value
                            drNewTaskReport("Email Body Text") = drExcludeReport.Cells("EmailBodyText").Value
                            drNewTaskReport("Email Attachment Format") = drExcludeReport.Cells("EmailAttachmentFormat").Value
                            drNewTaskReport("Zip Status") = drExcludeReport.Cells("ZipStatus").Value

                            dtTaskReportsSettings.Rows.Add(drNewTaskReport)
                            ' The file is written after each appended row, so an exception on a
                            ' later row leaves the earlier rows already on disk.
                            dsTasksReports.Tables("ReportExportSettings").WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")
                            IsSaved = True
                            If IsSaved Then Continue For Else bUpdated = False : Exit For
                        End If

                    Next
                End If
            End If

        Catch ex As Exception
            bUpdated = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "SetTasksReportsExportSettings()", ex.Message)
        End Try
        Return bUpdated
    End Function

    ''' <summary>
    ''' function used to load the current task reports to the grid.
    ''' </summary>
    Public Function LoadTaskDetailsFromDb(ByVal grdReportSelection As DataGridView) As Boolean
        Dim notConnect As Boolean = True
        Dim bNotConnected As Boolean
        Dim cdReportList As ComboBox
        Dim r As Integer
        Dim report As New ReportSettings

        Dim sScope As String = Nothing
        Dim sCriteria As String = Nothing
        Dim sURL As String = Nothing
        Dim sName As String = Nothing
        Dim sListTemplate As String = Nothing
        Dim sAccounts As String = Nothing
        Dim sDays As String = Nothing
        Dim sExportPath As String = Nothing
        Dim iExportFormat As String = Nothing
        Dim sGroupBy As String = Nothing
        Dim sCollectData As String = Nothing
        Dim sMetadataSetting As String = Nothing
        Dim sCustomReportName As String = ""
        Dim strSmtpServerName As String = ""
        Dim strEmailAttachmentFormat As String = ""
        Dim strEmailSenderAddress As String = ""
        Dim strEmailOutboundAddress As String = ""
        Dim strEmailSubject As String = ""
        Dim strEmailBodyText As String = ""
        Dim bHasZipStatus As Boolean = False

        ReportManager.ReportGrid = New DataGridView
        ' ReportGrid ends up referring to the caller's grid, so the rows loaded here are the rows
        ' the save methods iterate later.
        ReportManager.ReportGrid = grdReportSelection
        ' A separate ComboBox is used only as a list of distinct report names for the loop below.
        cdReportList = New ComboBox


        Dim dsExportValues As New DataSet
        Dim dsReportValues As New DataSet

        Dim dtExportSetting As New DataTable("ReportExportSettings")
        Dim dtReportSetting As New DataTable("ReportSettings")

        Try

            dsExportValues.Tables.Add(dtExportSetting)
            DataTableOperations.GetTaskReportExportSettingsFields(dtExportSetting)
            ' When ReportExportSettings.xml is missing, LoadReportNames returns False and the grid
            ' gets no rows.
            If LoadReportNames(cdReportList) Then

                For r = 0 To cdReportList.Items.Count - 1
                    Dim reportName As String = Trim(cdReportList.Items(r).ToString())
                    ' Values are reset once per report, not once per data row. Within one report,
                    ' a DBNull field in a later row keeps the value read from an earlier row.
                    sScope = Nothing : sCriteria = Nothing : sURL = Nothing : sName = Nothing : sListTemplate = Nothing : sAccounts = Nothing
                    sDays = Nothing : sExportPath = Nothing : iExportFormat = Nothing : sGroupBy = Nothing : sCollectData = Nothing : sMetadataSetting = Nothing
                    strSmtpServerName = "" : strEmailAttachmentFormat = "" : strEmailSenderAddress = "" : strEmailOutboundAddress = "" : strEmailSubject = "" : strEmailBodyText = "" : bHasZipStatus = False
                    ' A blank scope level marks a custom report. Its stored display name goes into
                    ' sCustomReportName, and its selected fields and criteria go into the module
                    ' fields.
                    If Trim(ReportManager.GetReportScopeLevel(reportName)) = "" Then
                        LoadCustomReportSettings(reportName, sCustomReportName, SelectedFields, Criteria)
                        ReportLoadedFromFile = True
                    Else
                        ReportLoadedFromFile = False
                    End If

                    report = New ReportSettings
                    ' The new report's dgTstructure table gets its columns here, before rows are
                    ' filled by position below.
                    ReportManager.SetReportTableProperties(report.dgTstructure)

                    Try
                        If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml") Then
                            dsReportValues = New DataSet
                            dtReportSetting = New DataTable("ReportSettings")
                            DataTableOperations.GetTaskReportSettingsFields(dtReportSetting)
                            dsReportValues.Tables.Add(dtReportSetting)
                            dsReportValues.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml")
                            dtReportSetting = dsReportValues.Tables("ReportSettings")
                            ' Rows must match both task and report name, each with quotes doubled.
                            ' For task A and report B the filter is [Task Name] = 'A' AND [Report
                            ' Name] = 'B'.
                            Dim drcustomreport As DataRow() = dtReportSetting.Select("[Task Name] = '" & Replace(TaskName, "'", "''") & "' AND [Report Name] = '" & Replace(reportName, "'", "''") & "'")
                            Dim dr As DataRow
                            For Each dr In drcustomreport
                                Dim oDRow As DataRow
                                oDRow = report.dgTstructure.NewRow

                                ''Add report values to the datasource of oDgTstructure.DataGrid
                                If Not (IsDBNull(dr("Scope"))) Then sScope = dr("Scope").ToString
                                If Not (IsDBNull(dr("URL"))) Then sURL = dr("URL").ToString
                                If Not (IsDBNull(dr("List Template"))) Then sListTemplate = dr("List Template").ToString
                                If Not (IsDBNull(dr("Group By"))) Then sGroupBy = dr("Group By").ToString
                                If Not (IsDBNull(dr("Collect Data For"))) Then sCollectData = dr("Collect Data For").ToString
                                Dim sStart As Date = Nothing
                                Dim sEnd As Date = Nothing
                                ' A date that fails to parse is ignored. The variable keeps
                                ' Nothing, which for Date is DateTime.MinValue, and that value
                                ' goes into columns 10 and 11.
                                If Not (IsDBNull(dr("Start Date"))) Then Try : sStart = DateTime.Parse(dr("Start Date").ToString) : Catch ex As Exception : End Try
                                If Not (IsDBNull(dr("End Date"))) Then Try : sEnd = DateTime.Parse(dr("End Date").ToString) : Catch ex As Exception : End Try

                                If Not (IsDBNull(dr("Days"))) Then sDays = dr("Days").ToString
                                If Not (IsDBNull(dr("Criteria"))) Then sCriteria = dr("Criteria").ToString
                                If Not (IsDBNull(dr("Name"))) Then sName = dr("Name").ToString
                                If Not (IsDBNull(dr("Accounts"))) Then sAccounts = dr("Accounts").ToString
                                If Not (IsDBNull(dr("Metadata Settings"))) Then sMetadataSetting = dr("Metadata Settings").ToString


                                ' Values are placed by position, so this order has to agree with
                                ' the column order SetReportTableProperties gives dgTstructure:
                                ' scope, URL, list template, group by, collect data for, days,
                                ' criteria, metadata settings, name, accounts, start date, end
                                ' date.
                                oDRow.Item(0) = sScope
                                oDRow.Item(1) = sURL
                                oDRow.Item(2) = sListTemplate
                                oDRow.Item(3) = sGroupBy
                                oDRow.Item(4) = sCollectData
                                oDRow.Item(5) = sDays
                                oDRow.Item(6) = sCriteria
                                oDRow.Item(7) = sMetadataSetting
                                oDRow.Item(8) = sName
                                oDRow.Item(9) = sAccounts

                                oDRow.Item(10) = sStart
                                oDRow.Item(11) = sEnd

                                report.dgTstructure.Rows.Add(oDRow)
                                dsReportValues = Nothing
                                dtReportSetting = Nothing
                                Continue For
                            Next
                        End If
                    Catch ex As Exception
                        ' A failure in the ReportSettings step is logged with a ReportSettings
                        ' prefix, and the export settings below still load for this report.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "GetTaskDetailsFromDB()", "ReportSettings - " & ex.Message)
                    End Try

                    If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml") = True Then
                        Dim strDeliveryOption As String = Nothing

                        dsExportValues.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")
                        dtExportSetting = dsExportValues.Tables("ReportExportSettings")

                        Dim drTaskExportCol() As DataRow = dtExportSetting.Select("[Task Name] = '" & Replace(TaskName, "'", "''") & "' AND [Report Name] = '" & Replace(reportName, "'", "''") & "'")
                        ' Only the first export row for the task and report is used. If none
                        ' exists, indexing element 0 throws, and the outer handler ends the whole
                        ' load with False.
                        Dim drNew As DataRow = drTaskExportCol(0)

                        ' Export, publish and file values stay Nothing when their columns are
                        ' DBNull.
                        If Not (IsDBNull(drNew("Export Path"))) Then sExportPath = drNew("Export Path").ToString
                        If Not (IsDBNull(drNew("Export Format"))) Then iExportFormat = drNew("Export Format").ToString

                        If Not (IsDBNull(drNew("IsDeliverReport"))) Then strDeliveryOption = drNew("IsDeliverReport").ToString
                        Dim sPublishPath As String = Nothing
                        Dim sPublishFormat As String = Nothing
                        Dim sPublishOption As String = Nothing
                        If Not (IsDBNull(drNew("Publish Path"))) Then sPublishPath = drNew("Publish Path").ToString
                        If Not (IsDBNull(drNew("Publish Format"))) Then sPublishFormat = drNew("Publish Format").ToString
                        If Not (IsDBNull(drNew("Publish Option"))) Then sPublishOption = drNew("Publish Option").ToString

                        Dim sFileOption As String = Nothing
                        Dim sFileNameMask As String = Nothing
                        Dim sHeaderNameMasks As String = Nothing

                        If Not (IsDBNull(drNew("File Options"))) Then sFileOption = drNew("File Options")
                        If Not (IsDBNull(drNew("File Name Mask"))) Then sFileNameMask = drNew("File Name Mask").ToString
                        If Not (IsDBNull(drNew("Header Name Masks"))) Then sHeaderNameMasks = drNew("Header Name Masks").ToString

                        ' For a built-in report the grid shows the report name. For a custom
                        ' report the stored name goes into sCriteria, and the display name from
                        ' CustomReportSettings.xml becomes sReportName.
                        If Not ReportLoadedFromFile Then report.sReportName = reportName Else report.sCriteria = reportName : report.sReportName = sCustomReportName

                        report.sExportPath = sExportPath
                        report.sExportFormat = iExportFormat
                        report.sDeliverReport = strDeliveryOption
                        report.sPublishPath = sPublishPath
                        report.sPublishFormat = sPublishFormat
                        report.sPublishOption = sPublishOption
                        report.sFileSetting = sFileOption
                        report.sFileNameMask = sFileNameMask

                        If Not (IsDBNull(drNew("SMTP Server Name"))) Then strSmtpServerName = drNew("SMTP Server Name").ToString
                        If Not (IsDBNull(drNew("Email Sender Address"))) Then strEmailSenderAddress = drNew("Email Sender Address").ToString
                        If Not (IsDBNull(drNew("Email Outbound Address"))) Then strEmailOutboundAddress = drNew("Email Outbound Address").ToString
                        If Not (IsDBNull(drNew("Email Subject"))) Then strEmailSubject = drNew("Email Subject").ToString
                        If Not (IsDBNull(drNew("Email Body Text"))) Then strEmailBodyText = drNew("Email Body Text").ToString
                        If Not (IsDBNull(drNew("Email Attachment Format"))) Then strEmailAttachmentFormat = drNew("Email Attachment Format").ToString
                        ' Zip Status becomes True only for the text 1. Any other non-null value
                        ' gives False, and DBNull leaves the reset value False.
                        If Not (IsDBNull(drNew("Zip Status"))) Then If drNew("Zip Status").ToString = "1" Then bHasZipStatus = True Else bHasZipStatus = False

                        ' Masks are stored as one text with line breaks. Splitting on carriage
                        ' return and trimming turns A, CR LF, B into {"A", "B"}, because Trim
                        ' removes the line feed left at the start of the second part.
                        If sHeaderNameMasks <> "" Then
                            Dim SplitValue() As String = sHeaderNameMasks.Split(ControlChars.Cr)
                            'for trimming extra newline and space
                            Dim i As Integer
                            For i = 0 To SplitValue.Length - 1
                                SplitValue(i) = SplitValue(i).Trim
                            Next
                            report.sHeaderNameMasks = SplitValue
                        Else
                            ' An empty stored value leaves an empty array rather than Nothing.
                            Array.Resize(report.sHeaderNameMasks, 0) 'make it empty 
                        End If

                        report.sSmtpServerName = strSmtpServerName
                        report.sEmailSenderAddress = strEmailSenderAddress
                        report.sEmailOutboundAddress = strEmailOutboundAddress
                        report.sEmailSubject = strEmailSubject
                        report.sEmailAttachmentFormat = strEmailAttachmentFormat
                        report.sEmailBodyText = strEmailBodyText
                        report.ZipStatus = bHasZipStatus
                        bNotConnected = False

                    End If

                    ' Each report goes to the grid as soon as it is built. The reference is then
                    ' dropped, and a new ReportSettings is made on the next pass.
                    ReportManager.LoadReportDetailsIntoTaskGrid(report, ReportManager.ReportGrid)

                    If Not report Is Nothing Then
                        report = Nothing
                    End If
                Next
            End If

        Catch ex As Exception
            notConnect = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "GetTaskDetailsFromDB()", ex.Message)
        End Try

        Return notConnect
    End Function

    ''' <summary>
    ''' Returns every non-null Task Name in TaskProperties.xml joined with the | character. Without
    ''' the file, with no rows or after an exception, the result is empty or holds only the names
    ''' gathered before the exception.
    ''' </summary>
    Public Function GetTaskNames() As String

        Dim dsTasks As New DataSet
        Dim dtTasks As New DataTable("TaskProperties")

        Dim strTasksName As String = ""

        Try
            If (File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")) Then
                ' The schema is set on dtTasks, but that table is not added to dsTasks. ReadXml
                ' builds the TaskProperties table in the DataSet itself, and dtTasks is then
                ' replaced by that table.
                DataTableOperations.GetTaskPropertiesFields(dtTasks)
                dsTasks.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")
                dtTasks = dsTasks.Tables("TaskProperties")

                If (Not dtTasks Is Nothing) Then
                    If dtTasks.Rows.Count >= 1 Then
                        Dim drOneRow As DataRow
                        For Each drOneRow In dtTasks.Rows
                            If Not IsDBNull(drOneRow("Task Name")) Then
                                strTasksName &= "|" & drOneRow("Task Name")
                            End If
                        Next
                    End If
                    If Not dtTasks Is Nothing Then dtTasks = Nothing
                End If

                ' Each name was prefixed with the separator, so the leading one is cut. For rows A
                ' and B, |A|B becomes A|B.
                If strTasksName.StartsWith("|") Then strTasksName = Mid(strTasksName, 2, Len(strTasksName))

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "GetTasksFromDB()", ex.Message)
        End Try

        Return strTasksName
    End Function

    ''' <summary>
    ''' loads the reports exists for the current task to the combobox.
    ''' </summary>
    Public Function LoadReportNames(ByRef LoadReport As ComboBox) As Boolean

        Dim LoadStatus As Boolean = False
        Dim dsReportExportValues As New DataSet
        Dim dtReportExportSettings As New DataTable("ReportExportSettings")

        Dim strReportName As String
        Dim drTaskExportCollection() As DataRow
        Dim drNew As DataRow

        Try

            dsReportExportValues.Tables.Add(dtReportExportSettings)
            DataTableOperations.GetTaskReportExportSettingsFields(dtReportExportSettings)

            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml") Then

                dsReportExportValues.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")
                dtReportExportSettings = dsReportExportValues.Tables("ReportExportSettings")

                drTaskExportCollection = dtReportExportSettings.Select("[Task Name] = '" & Replace(TaskName, "'", "''") & "'")

                For Each drNew In drTaskExportCollection

                    If Not (IsDBNull(drNew("Report Name"))) Then
                        strReportName = drNew("Report Name").ToString
                        If (Not LoadReport.Items.Contains(strReportName)) Then LoadReport.Items.Add(strReportName)
                    End If

                Next
                LoadStatus = True
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, ("LoadReports()").ToString, ex.Message)

        End Try
        Return LoadStatus

    End Function

    ''' <summary>
    ''' Copies a task under a new name in a fixed order: its TaskProperties row, its ReportSettings
    ''' rows, its ReportExportSettings rows, then its schedule. Only the schedule step sets the
    ''' result. The three file copies handle their own errors, so the sequence continues after a
    ''' failed copy. objTaskSchedule receives the source schedule, and a Nothing value makes the
    ''' schedule step return False without copying.
    ''' </summary>
    Public Function CopyTaskSettings(ByRef strSourceTaskName As String, ByRef strDestinationTaskName As String, ByRef objTaskSchedule As TaskScheduleInfo) As Boolean

        CopyTaskProperties2(strSourceTaskName, strDestinationTaskName)
        CopyTaskReportSettings(strSourceTaskName, strDestinationTaskName)
        CopyTaskExportSettings2(strSourceTaskName, strDestinationTaskName)
        CopyTaskSettings = GetTaskScheduleDetails(strSourceTaskName, strDestinationTaskName, objTaskSchedule)

    End Function

    ''' <summary>
    ''' Appends one TaskProperties row for the destination task. Both dates are set to now and
    ''' Source holds the source task name. Only these columns are set on the new row. Nothing is
    ''' written when the file does not exist, and errors are only logged.
    ''' </summary>
    Public Function CopyTaskProperties2(ByRef strSourceTaskName As String, ByRef strDestinationTaskName As String) As Boolean

        Dim dsTasks As New DataSet
        Dim dtTasks As New DataTable("TaskProperties")
        Try

            dsTasks.Tables.Add(dtTasks)

            DataTableOperations.GetTaskPropertiesFields(dtTasks)
            If (File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")) Then

                dsTasks.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")

                dtTasks = dsTasks.Tables("TaskProperties")

                If Not dtTasks Is Nothing Then
                    Dim drNewTask As DataRow
                    drNewTask = dtTasks.NewRow
                    drNewTask("Task Name") = strDestinationTaskName
                    drNewTask("Created Date") = Now()
                    drNewTask("Last Modified Date") = Now()
                    drNewTask("Source") = strSourceTaskName
                    dtTasks.Rows.Add(drNewTask)
                    dsTasks.Tables("TaskProperties").WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "TaskProperties.xml")
                    If Not drNewTask Is Nothing Then drNewTask = Nothing
                    dtTasks = Nothing
                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "CopyTaskProperties()", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Duplicates each ReportSettings row of the source task under the destination name, copying
    ''' the columns listed below. The file is written once, after all rows are added. On an error
    ''' the message is logged and also shown to the user in a message box.
    ''' </summary>
    Public Function CopyTaskReportSettings(ByRef strSourceTaskName As String, ByRef strDestinationTaskName As String) As Boolean
        Dim dtTaskReports As DataTable
        Dim dsTasksReports As DataSet = New DataSet
        dtTaskReports = New DataTable("ReportSettings")
        Try
            DataTableOperations.GetTaskReportSettingsFields(dtTaskReports)

            If (File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml")) Then
                dsTasksReports.Tables.Add(dtTaskReports)
                dsTasksReports.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml")
                dtTaskReports = dsTasksReports.Tables("ReportSettings")
                If Not dtTaskReports Is Nothing Then
                    ' Source rows are gathered with Select before any row is added. The new
                    ' destination rows are therefore not copied again, even when the source and
                    ' destination names are the same.
                    Dim drSourceExportColl() As DataRow = dtTaskReports.Select("[Task Name] = '" & Replace(strSourceTaskName, "'", "''") & "'")
                    Dim drSourceTask As DataRow
                    Dim drDestinationNewTask As DataRow

                    For Each drSourceTask In drSourceExportColl

                        drDestinationNewTask = dtTaskReports.NewRow
                        drDestinationNewTask("Task Name") = strDestinationTaskName
                        drDestinationNewTask("Report Name") = drSourceTask("Report Name")
                        drDestinationNewTask("Scope") = drSourceTask("Scope")
                        drDestinationNewTask("URL") = drSourceTask("URL")
                        drDestinationNewTask("List Template") = drSourceTask("List Template")
                        drDestinationNewTask("Group By") = drSourceTask("Group By")
                        drDestinationNewTask("Collect Data For") = drSourceTask("Collect Data For")
                        drDestinationNewTask("Days") = drSourceTask("Days")
                        drDestinationNewTask("Criteria") = drSourceTask("Criteria")
                        drDestinationNewTask("IsDeliverReport") = drSourceTask("IsDeliverReport")
                        drDestinationNewTask("Name") = drSourceTask("Name")
                        drDestinationNewTask("Metadata Settings") = drSourceTask("Metadata Settings")
                        drDestinationNewTask("Header Name Masks") = drSourceTask("Header Name Masks")
                        drDestinationNewTask("Accounts") = drSourceTask("Accounts")
                        drDestinationNewTask("Start Date") = drSourceTask("Start Date")
                        drDestinationNewTask("End Date") = drSourceTask("End Date")
                        dtTaskReports.Rows.Add(drDestinationNewTask)
                        drDestinationNewTask = Nothing
                    Next
                    dsTasksReports.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportSettings.xml")
                    dtTaskReports = Nothing
                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "CopyTaskReportsSettings()", ex.Message)
            MessageBox.Show(ex.Message, "Copy Task", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try

    End Function

    ''' <summary>
    ''' Does the same for ReportExportSettings.xml. The delivery, export, publish, file naming,
    ''' e-mail and zip columns of each source row are copied to a new row for the destination task,
    ''' and the file is written once. Errors are only logged.
    ''' </summary>
    Public Function CopyTaskExportSettings2(ByRef strSourceTaskName As String, ByRef strDestinationTaskName As String) As Boolean

        Dim dsTasksReports As DataSet
        Dim dtTaskReports As DataTable
        Try
            dsTasksReports = New DataSet
            dtTaskReports = New DataTable("ReportExportSettings")

            If (File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")) Then
                DataTableOperations.GetTaskReportExportSettingsFields(dtTaskReports)
                dsTasksReports.Tables.Add(dtTaskReports)
                dsTasksReports.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")
                dtTaskReports = dsTasksReports.Tables("ReportExportSettings")

                If Not dtTaskReports Is Nothing Then

                    ' As in CopyTaskReportSettings, the source rows are a snapshot taken before
                    ' new rows are added.
                    Dim drSourceExportColl() As DataRow = dtTaskReports.Select("[Task Name] = '" & Replace(strSourceTaskName, "'", "''") & "'")

                    Dim drSourceTask, drDestinationNewTask As DataRow
                    For Each drSourceTask In drSourceExportColl

                        drDestinationNewTask = dtTaskReports.NewRow
                        drDestinationNewTask("Task Name") = strDestinationTaskName
                        drDestinationNewTask("Report Name") = drSourceTask("Report Name")
                        drDestinationNewTask("Delivery Options") = drSourceTask("Delivery Options")
                        drDestinationNewTask("Export Path") = drSourceTask("Export Path")
                        drDestinationNewTask("Export Format") = drSourceTask("Export Format")
                        drDestinationNewTask("IsDeliverReport") = drSourceTask("IsDeliverReport")
                        drDestinationNewTask("Publish Path") = drSourceTask("Publish Path")
                        drDestinationNewTask("Publish Format") = drSourceTask("Publish Format")
                        drDestinationNewTask("Publish Option") = drSourceTask("Publish Option")
                        drDestinationNewTask("File Options") = drSourceTask("File Options")
                        drDestinationNewTask("File Name Mask") = drSourceTask("File Name Mask")
                        drDestinationNewTask("Header Name Masks") = drSourceTask("Header Name Masks")
                        drDestinationNewTask("SMTP Server Name") = drSourceTask("SMTP Server Name")
                        drDestinationNewTask("Email Sender Address") = drSourceTask("Email Sender Address")
                        drDestinationNewTask("Email Outbound Address") = drSourceTask("Email Outbound Address")
                        drDestinationNewTask("Email Subject") = drSourceTask("Email Subject")
                        drDestinationNewTask("Email Body Text") = drSourceTask("Email Body Text")
                        drDestinationNewTask("Email Attachment Format") = drSourceTask("Email Attachment Format")
                        drDestinationNewTask("Zip Status") = drSourceTask("Zip Status")
                        dtTaskReports.Rows.Add(drDestinationNewTask)
                        If Not drDestinationNewTask Is Nothing Then drDestinationNewTask = Nothing
                    Next
                    dsTasksReports.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "ReportExportSettings.xml")
                    dtTaskReports = Nothing

                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "CopyTaskExportSettings()", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads the source task's schedule from the COM scheduler into objTaskSchedule, then calls
    ''' SetTaskScheduleDetails to create the destination task with it. Returns True once the source
    ''' job is found, even if later steps fail, because On Error Resume Next carries every later
    ''' statement past errors. A Nothing objTaskSchedule returns False before the scheduler is
    ''' created.
    ''' </summary>
    Public Function GetTaskScheduleDetails(ByRef strSourceTaskName As String, ByRef strDestinationTaskName As String, ByRef objTaskSchedule As TaskScheduleInfo) As Boolean
        On Error Resume Next
        Dim objScheduleTask As Object = Nothing
        Dim objTaskManager As Object = Nothing
        Dim objSchedule As Object = Nothing
        Dim strTempTaskEndTime As Object = Nothing
        Dim lngDays As Object = Nothing
        Dim lngWeeks As Object = Nothing
        Dim lngMonths As Object = Nothing
        Dim lngMonthWeeks As Object = Nothing
        Dim lngWeekDays As Object = Nothing
        GetTaskScheduleDetails = False

        If objTaskSchedule Is Nothing Then
            Return False
        End If

        ' Err is cleared so the check below covers only CreateObject and the handle assignment. If
        ' CreateObject fails, the handle assignment on Nothing fails too, and Err stays set.
        Err.Clear()
        objTaskManager = CreateObject("PELMEDORScheduleMgr.JobScheduler")
        ' SetTaskScheduleDetails sets the same handle string on its own scheduler object.
        objTaskManager.ScheduleHandle = "PELMEDORScheduleMgrLIB_1286"

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "GetTaskScheduleDetails() - object creation for scheduler component", Err.Description)
        Else
            Err.Clear()
            ' An error from Job counts as the job not being found. It is logged, and the user is
            ' told the task may have been renamed or deleted.
            objScheduleTask = objTaskManager.Job(strSourceTaskName)

            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "GetTaskScheduleDetails() - " & strSourceTaskName, Err.Description)
                MessageBox.Show("Unable to find the scheduled task '" & strSourceTaskName & "'. It may be renamed or deleted by the user.", "Collecting Task properties")
            ElseIf (Not objScheduleTask Is Nothing) Then
                GetTaskScheduleDetails = True

                ' Only schedule 1 is read, and it is the schedule that SetTaskScheduleDetails
                ' writes back for the new task.
                objSchedule = objScheduleTask.Schedule(1)
                objTaskSchedule.ScheduleType = objSchedule.ScheduleType

                ' Each schedule type keeps its values in different TaskScheduleInfo fields.
                ' SetTaskScheduleDetails reads the same fields back, so the cases here and there
                ' must change together.
                Select Case objSchedule.ScheduleType
                    Case 0
                        objSchedule.GetDaysInterval(objTaskSchedule.Days)
                    Case 1
                        objSchedule.GetWeekInfo(lngDays, lngWeeks)
                        objTaskSchedule.Days = lngDays
                        objTaskSchedule.Week = lngWeeks
                    Case 2
                        objSchedule.GetMonthlyDateInfo(lngDays, lngMonths)
                        objTaskSchedule.Days = lngDays
                        objTaskSchedule.Months = lngMonths
                    Case 3
                        objSchedule.GetMonthlyDOWInfo(lngMonthWeeks, lngWeekDays, lngMonths)
                        objTaskSchedule.Year = lngMonthWeeks
                        objTaskSchedule.YearMonth = lngWeekDays
                        objTaskSchedule.Months = lngMonths
                    Case 4
                        objTaskSchedule.StartDate = objSchedule.StartDate
                    Case 5
                    Case 6
                    Case 7
                        ' Type 7 reads the idle time from the job, not from the schedule, and
                        ' stores its two values in Days and Week.
                        objScheduleTask.GetTaskIdleTime(lngDays, lngMonths)
                        objTaskSchedule.Days = lngDays
                        objTaskSchedule.Week = lngMonths
                End Select

                ' Only types 0 to 4 carry dates, a start time and repeat data. The other types
                ' clear EndStatus and RepeatStatus.
                Select Case objSchedule.ScheduleType
                    Case 0, 1, 2, 3, 4
                        ' Dates become MM/dd/yyyy text, the form SetTaskScheduleDetails passes
                        ' back as StartDate and EndDate.
                        objTaskSchedule.StartDate = Format(objSchedule.StartDate, "MM/dd/yyyy")
                        objTaskSchedule.EndDate = Format(objSchedule.EndDate, "MM/dd/yyyy")
                        objTaskSchedule.StartTime = objSchedule.StartTime
                        objTaskSchedule.EndStatus = (objSchedule.EndDate <> "")
                        ' GetRepeatTask fills RepeatTimes first and RepeatTimesValues second.
                        ' SetRepeatTask takes them in the reverse order, so both calls have to
                        ' change together.
                        objSchedule.GetRepeatTask(objTaskSchedule.RepeatTimes, objTaskSchedule.RepeatTimesValues, strTempTaskEndTime)
                        ' For example, RepeatTimes 10 with RepeatTimesValues 0 reads back as not
                        ' repeating, and SetTaskScheduleDetails then writes zeros.
                        objTaskSchedule.RepeatStatus = ((objTaskSchedule.RepeatTimes <> 0) And (objTaskSchedule.RepeatTimesValues <> 0))
                        ' RepeatUntil is overwritten only when the scheduler returned an end time.
                        If Not strTempTaskEndTime Is Nothing Then
                            objTaskSchedule.RepeatUntil = strTempTaskEndTime
                        End If
                    Case Else
                        objTaskSchedule.EndStatus = False
                        objTaskSchedule.RepeatStatus = False
                End Select

                ' The destination job is written from inside the read, so a source job that is not
                ' found means no destination job is created.
                SetTaskScheduleDetails(strSourceTaskName, strDestinationTaskName, objTaskSchedule)

            End If
        End If

        If Not objSchedule Is Nothing Then objSchedule = Nothing
        If Not objScheduleTask Is Nothing Then objScheduleTask = Nothing
        If Not objTaskManager Is Nothing Then objTaskManager = Nothing

    End Function

    ''' <summary>
    ''' Creates a scheduler job named strTaskName and applies the account, password and schedule
    ''' from objSaveTaskSchedule before saving it. The job runs the task runner executable in this
    ''' application's folder, with the quoted task name as its argument. Failures to create the
    ''' component or to add the job are logged and end the work. A failed save is shown to the user
    ''' with the scheduler's message.
    ''' </summary>
    Public Function SetTaskScheduleDetails(ByRef strDisplayTaskName As String, ByRef strTaskName As String, ByRef objSaveTaskSchedule As TaskScheduleInfo) As Boolean

        On Error Resume Next
        Dim objTaskExecutable As String
        Dim bIsError As Boolean = True
        Dim objScheduleTask As Object
        Dim objSchedule As Object
        Dim strTempDate As String
        Dim lngDays As Long
        Dim lngWeekDayMonths As Long
        Dim objValue1 As Object
        Dim objValue2 As Object
        Dim objValue3 As Object

        ' The task runner is looked up in the application's own folder.
        objTaskExecutable = My.Application.Info.DirectoryPath & "\SharePointFarmReporterTaskRunner.exe"

        Err.Clear()
        Dim objTaskManager As Object = CreateObject("PELMEDORScheduleMgr.JobScheduler")

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "SetTaskScheduleDetails() - object creation for scheduler component", Err.Description)
        Else
            Err.Clear()
            objTaskManager.ScheduleHandle = "PELMEDORScheduleMgrLIB_1286"
            ' An error from AddTask is logged and skips all editing and saving.
            objTaskManager.AddTask(strTaskName)
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog(CLS_NAME, "SetTaskScheduleDetails() - adding scheduled task", Err.Description)

            Else
                objScheduleTask = objTaskManager.EditTask(strTaskName)

                ' Account and password are trimmed of surrounding spaces before they are set on
                ' the job.
                objScheduleTask.account = Trim(objSaveTaskSchedule.Account)
                objScheduleTask.Password = Trim(objSaveTaskSchedule.Password)
                ' The path and the task name are wrapped in double quotes so spaces stay inside
                ' one value. A task named Weekly Sites is passed as "Weekly Sites".
                objScheduleTask.ApplicationName = """" & objTaskExecutable & """"
                objScheduleTask.Parameters = """" & Trim(strTaskName) & """"

                Err.Clear()
                ' Schedule 1 is edited, the same index GetTaskScheduleDetails reads.
                objSchedule = objScheduleTask.EditSchedule(1)

                ' Type 3 passes Year and YearMonth as the month-week and weekday values, matching
                ' how GetTaskScheduleDetails filled them. Type 7 sets the idle time on the job,
                ' not on the schedule.
                Select Case objSaveTaskSchedule.ScheduleType

                    Case 0
                        objSchedule.SetDaysInterval(objSaveTaskSchedule.Days)
                        objValue1 = objSaveTaskSchedule.Days
                    Case 1
                        objSchedule.SetWeekInfo(objSaveTaskSchedule.Days, objSaveTaskSchedule.Week)
                        objValue1 = objSaveTaskSchedule.Days
                        objValue2 = objSaveTaskSchedule.Week
                    Case 2
                        lngDays = objSaveTaskSchedule.Days
                        objValue2 = objSaveTaskSchedule.Months

                        objSchedule.SetMonthlyDateInfo(lngDays, objValue2)
                    Case 3
                        lngDays = objSaveTaskSchedule.Year
                        lngWeekDayMonths = objSaveTaskSchedule.YearMonth
                        objValue3 = objSaveTaskSchedule.Months

                        objSchedule.SetMonthlyDOWInfo(lngDays, lngWeekDayMonths, objValue3)

                    ' Types 4 to 6 only set the schedule type here. Type 4 still gets its start
                    ' date and time in the block below.
                    Case 4
                        objSchedule.ScheduleType = 4

                    Case 5
                        objSchedule.ScheduleType = 5

                    Case 6
                        objSchedule.ScheduleType = 6

                    Case 7
                        objSchedule.ScheduleType = 7
                        lngDays = objSaveTaskSchedule.Days
                        objScheduleTask.SetTaskIdleTime(lngDays, objSaveTaskSchedule.Week)
                    Case Else

                End Select
                Select Case objSaveTaskSchedule.ScheduleType
                    Case 0, 1, 2, 3, 4
                        ' Start date and time are applied for types 0 to 4. The time passes
                        ' through CommonFunctions.GetFormattedTime before it is set.
                        strTempDate = objSaveTaskSchedule.StartDate
                        objSchedule.StartDate = strTempDate
                        strTempDate = objSaveTaskSchedule.StartTime
                        objSchedule.StartTime = Pelvera.PELMEDOR.CommonFunctions.GetFormattedTime(strTempDate)
                        If (objSaveTaskSchedule.EndStatus) Then
                            strTempDate = objSaveTaskSchedule.EndDate
                            objSchedule.EndDate = strTempDate
                        Else
                            ' An empty end date means the job has no end. GetTaskScheduleDetails
                            ' reads it back as EndStatus = (EndDate <> "").
                            objSchedule.EndDate = ""
                        End If
                        If objSaveTaskSchedule.RepeatStatus Then
                            objSchedule.SetRepeatTask(objSaveTaskSchedule.RepeatTimesValues, objSaveTaskSchedule.RepeatTimes, objSaveTaskSchedule.RepeatUntil)
                            objValue1 = objSaveTaskSchedule.RepeatTimesValues
                            objValue2 = objSaveTaskSchedule.RepeatTimes
                            objValue3 = objSaveTaskSchedule.RepeatUntil
                            objSchedule.SetRepeatTask(objValue1, objValue2, objValue3)
                        Else
                            ' Zero repeat values switch repeating off. GetTaskScheduleDetails
                            ' treats a job as repeating only when both repeat values are non-zero.
                            objSchedule.SetRepeatTask(0, 0, 0)
                        End If
                    Case Else
                End Select

                ' Error handling is reset and Err cleared, so only SaveTask's own failure is
                ' tested below.
                On Error Resume Next
                Err.Clear()

                objTaskManager.SaveTask()

                ' A save error is reported as account information that could not be set. The user
                ' sees the scheduler's text, Account on the job object is cleared, and the
                ' function returns early.
                If (Err.Number <> 0) Then
                    Dim strMsg As String = "The task may not run because the account information could not be set." & vbCrLf & _
                    "The specific error is:" & vbCrLf & Err.Description & vbCrLf
                    MessageBox.Show(strMsg, Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    objScheduleTask.Account = ""
                    objTaskManager = Nothing
                    objScheduleTask = Nothing
                    objSchedule = Nothing
                    Exit Function
                End If
            End If

        End If

        objTaskManager = Nothing
        objScheduleTask = Nothing
        objSchedule = Nothing

    End Function

    ''' <summary>
    ''' Removes every row for strTaskName from TaskProperties.xml, ReportSettings.xml and
    ''' ReportExportSettings.xml, rewriting each file that exists. Then it deletes the task's folder
    ''' under TaskHistory with all its contents. Returns True if at least one of the three files
    ''' existed and False if none did. Any error jumps to ErrHandler, which shows the message with
    ''' ProductName as caption and returns False. Files already rewritten stay as they are.
    ''' </summary>
    Public Function DeleteTaskSettings(ByRef strTaskName As String) As Boolean
        On Error GoTo ErrHandler

        Dim dtTaskReports, dtTaskProperties, dtTaskExportSettings, dtTaskHistory As DataTable
        Dim dsTaskReports As DataSet
        Dim bDeleted As Boolean = False
        dsTaskReports = New DataSet
        dtTaskProperties = New DataTable("TaskProperties")
        dtTaskExportSettings = New DataTable("ReportExportSettings")
        dtTaskReports = New DataTable("ReportSettings")
        dtTaskHistory = New DataTable("TaskHistory")
        Dim strTaskHistoryDirectoryPath As String = ""
        Dim strReportExportSettingsPath As String = ""
        Dim strPropertyFilePath As String = ""
        Dim strTaskReportSettingsFile As String = ""

        strPropertyFilePath = Path.Combine(CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskProperties.xml")
        strTaskReportSettingsFile = Path.Combine(CommonAppDataPath, "SharePoint Farm Reporter Settings\ReportSettings.xml")
        strReportExportSettingsPath = Path.Combine(CommonAppDataPath, "SharePoint Farm Reporter Settings\ReportExportSettings.xml")
        ' The history folder is named after the task, for example TaskHistory\Weekly Sites.
        strTaskHistoryDirectoryPath = Path.Combine(CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskHistory\" & strTaskName)

        dsTaskReports = New DataSet

        ' Each file gets a fresh DataSet with its own table added before ReadXml, so the three
        ' files never share tables.
        dsTaskReports.Tables.Add(dtTaskProperties)
        If (File.Exists(strPropertyFilePath)) Then
            DataTableOperations.GetTaskPropertiesFields(dtTaskProperties)
            dsTaskReports.ReadXml(strPropertyFilePath)
            dtTaskProperties = dsTaskReports.Tables("TaskProperties")
            ' Matching rows are gathered first and removed one by one, and then the whole table
            ' overwrites the file.
            Dim drExcludeExportSettings() As DataRow = dtTaskProperties.Select("[Task Name] = '" & Replace(strTaskName, "'", "''") & "'")
            Dim drDeleteRow As DataRow
            Dim iCnt As Integer
            For iCnt = 0 To drExcludeExportSettings.Length - 1
                drDeleteRow = drExcludeExportSettings(iCnt)
                dtTaskProperties.Rows.Remove(drDeleteRow)
            Next
            dsTaskReports.Tables(0).WriteXml(strPropertyFilePath)
            dtTaskProperties = Nothing
            dsTaskReports = Nothing
            bDeleted = True
        End If


        dsTaskReports = New DataSet
        dsTaskReports.Tables.Add(dtTaskReports)
        If (File.Exists(strTaskReportSettingsFile)) Then
            DataTableOperations.GetTaskReportSettingsFields(dtTaskReports)
            dsTaskReports.ReadXml(strTaskReportSettingsFile)
            dtTaskReports = dsTaskReports.Tables("ReportSettings")
            Dim drExcludeExportSettings() As DataRow = dtTaskReports.Select("[Task Name] = '" & Replace(strTaskName, "'", "''") & "'")
            Dim drDeleteRow As DataRow
            Dim iCnt As Integer
            For iCnt = 0 To drExcludeExportSettings.Length - 1
                drDeleteRow = drExcludeExportSettings(iCnt)
                dtTaskReports.Rows.Remove(drDeleteRow)
            Next
            dsTaskReports.Tables(0).WriteXml(strTaskReportSettingsFile)
            dtTaskReports = Nothing
            dsTaskReports = Nothing
            bDeleted = True
        End If

        dsTaskReports = New DataSet
        dsTaskReports.Tables.Add(dtTaskExportSettings)
        If (File.Exists(strReportExportSettingsPath)) Then
            DataTableOperations.GetTaskReportExportSettingsFields(dtTaskExportSettings)
            dsTaskReports.ReadXml(strReportExportSettingsPath)
            dtTaskExportSettings = dsTaskReports.Tables("ReportExportSettings")
            Dim drExcludeExportSettings() As DataRow = dtTaskExportSettings.Select("[Task Name] = '" & Replace(strTaskName, "'", "''") & "'")
            Dim drDeleteRow As DataRow
            Dim iCnt As Integer
            For iCnt = 0 To drExcludeExportSettings.Length - 1
                drDeleteRow = drExcludeExportSettings(iCnt)
                dtTaskExportSettings.Rows.Remove(drDeleteRow)
            Next
            dsTaskReports.Tables(0).WriteXml(strReportExportSettingsPath)
            dtTaskExportSettings = Nothing
            dsTaskReports = Nothing
            bDeleted = True
        End If

        If (Directory.Exists(strTaskHistoryDirectoryPath)) Then
            ' The recursive delete removes the folder together with all files and subfolders below
            ' it.
            Directory.Delete(strTaskHistoryDirectoryPath, True)
        End If

        ' The return comes before the label, so ErrHandler runs only when an error jumped to it.
        Return bDeleted

ErrHandler:
        MsgBox(Err.Description, vbExclamation, ProductName)
        Return False
    End Function

    ''' <summary>
    ''' Visits each direct subfolder of myPath. Where a TaskHistory.xml exists, it reads the
    ''' Database Name from the file's first row. Each folder has its own handler, so a file that
    ''' cannot be read is logged with its path and the walk continues with the next folder.
    ''' </summary>
    Public Sub DeleteTaskHistoryDatabases(ByVal myPath As String)
        Dim strTaskHistoryFilePath As String = ""
        Dim strDatabaseName As String = ""
        Try
            ' An empty or Nothing path is only logged, and no folder is read.
            If Not String.IsNullOrEmpty(myPath) Then

                ' GetDirectories with just a path returns immediate subfolders, so deeper folders
                ' are not visited.
                For Each myFolder As String In Directory.GetDirectories(myPath)
                    strTaskHistoryFilePath = ""
                    Try

                        strTaskHistoryFilePath = Path.Combine(myFolder, "TaskHistory.xml")
                        If File.Exists(strTaskHistoryFilePath) Then
                            Dim dsTasksReports As New DataSet
                            Try

                                Dim dtTaskHistory As New DataTable("TaskHistory")
                                DataTableOperations.GetTasksHistoryFields(dtTaskHistory)
                                dsTasksReports.ReadXml(strTaskHistoryFilePath)
                                dtTaskHistory = dsTasksReports.Tables("TaskHistory")

                                If Not dtTaskHistory Is Nothing Then

                                    Dim drTaskHistory As DataRow = Nothing
                                    strDatabaseName = ""

                                    ' Rows(0) throws for a history file with no rows, and the
                                    ' per-folder handler catches and logs that exception.
                                    drTaskHistory = dtTaskHistory.Rows(0)

                                    ' A DBNull value leaves strDatabaseName empty.
                                    If Not IsDBNull(drTaskHistory("Database Name")) Then strDatabaseName = drTaskHistory("Database Name")
                                    drTaskHistory = Nothing
                                    dtTaskHistory.Dispose()
                                    dtTaskHistory = Nothing
                                End If

                            Finally
                                ' The DataSet is disposed in Finally whether reading succeeded or
                                ' not.
                                If Not dsTasksReports Is Nothing Then
                                    dsTasksReports.Dispose()
                                End If

                            End Try

                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Task Manager", "CheckAndDeletePRDatabases()", "TaskHistoryFilePath: " & strTaskHistoryFilePath, ex.Message)
                    End Try

                Next

            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Task Manager", "CheckAndDeletePRDatabases()", "TaskHistory.xml file is not available.")
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Task Manager", "CheckAndDeletePRDatabases()", ex.Message)
        End Try
    End Sub

#End Region

End Module
