' Builds audit report rows that describe the workflows and workflow tasks on list items, walking a
' list folder by folder, and drives the List Hits report from gathering usage data through writing
' it per scope. Each workflow row is built in the shared _reportTable, written at once through
' _reportAdapter, and then cleared. List Hits work either starts two delegates in the background
' while page usage is read from IIS logs on this thread, or collects the in-scope webs directly
' from usage data. Both paths then write from Common.ListOfUrlToCalculateData according to
' _scopeMode. CanGeneratedReportBeStopped is polled between units of work so a stop request can
' end the work early.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    ''' <summary>
    ''' Delegate that GetListHitsInformation2 starts in the background on the root web of _siteUrl
    ''' when the report is IIS-log based; it is not assigned here, so it must be set before that
    ''' path runs.
    ''' </summary>
    Public CalculateWebCallback As ListHitsDelegate
    ''' <summary>
    ''' Handle from CalculateWebCallback.BeginInvoke, kept so the same call can be passed to
    ''' EndInvoke once the web application usage pass is done.
    ''' </summary>
    Public CalculateAsyncResult As IAsyncResult
    ''' <summary>
    ''' Passed to WebApplicationReport.GetWebApplicationPageUsageInformation2 together with
    ''' StatusUpdater for status reporting during the IIS log pass.
    ''' </summary>
    Private StatusUpdateSource As TaskRunnerStatusUpdateEventSource

    'This function will traverse the subfolder if any in the list and calculates the Field information from workflow lists
    Private Sub CollectFolderWorkflowStatus(ByVal subFolders As SPFolderCollection, ByVal spQuery As SPQuery, ByVal Web As SPWeb, ByVal list As SPList, ByRef Status As SPWorkflowStatus, ByVal workflowAccociationDisplayName As Hashtable, Optional ByVal statusString As String = "")
        ' Any failing statement below is logged with the web URL and execution resumes at the
        ' following statement, so a row can still be added with some of its columns left unset.
        On Error GoTo GetSubFolderCollectionERROR
        Dim workflows As SPWorkflowCollection
        Dim workflow As SPWorkflow
        Dim ParenItem As SPListItem
        Dim webUrl As String = ""
        Dim webTitle As String = ""
        Dim rootWebUrl As String = ""
        Dim isLibrary As Boolean = False
        Dim taskCollection As Microsoft.SharePoint.Workflow.SPWorkflowTaskCollection
        Dim task As Microsoft.SharePoint.Workflow.SPWorkflowTask
        Dim folder As SPFolder, subFolderCollection As SPFolderCollection
        Dim itemCollection As SPListItemCollection
        Dim totalItems As Integer
        Dim itemStatus As String = ""

        ' Depth first: every item directly in a folder is reported before the method recurses into
        ' that folder's subfolders.
        For Each folder In subFolders

            Dim nrRow As DataRow
            Dim nrTaskRow As DataRow

            webUrl = Web.Url
            webTitle = Web.Title

            Dim webTemplate As String = list.BaseTemplate.ToString
            Dim ListTitle As String = list.Title
            'Getting the Web URL to populate the Site URL in the task listitem
            If Web.IsRootWeb Then
                rootWebUrl = Web.Url
            Else
                rootWebUrl = Web.Site.RootWeb.Url
            End If

            isLibrary = IsLibrary2(list)
            subFolderCollection = list.RootFolder.SubFolders
            itemStatus = CommonFunctions2.WorkflowQueryBuilder.BuildCamlWhereClause(workflowAccociationDisplayName, Status)
            ' The same SPQuery is reused at every level, so its Folder is reassigned before each
            ' GetItems call to limit the results to the current folder.
            spQuery.Folder = folder
            itemCollection = list.GetItems(spQuery)
            totalItems = itemCollection.Count
            For Each ParenItem In itemCollection
                ' A stop request ends only the item loop for this folder.
                If CanGeneratedReportBeStopped() = True Then
                    Exit For
                End If
                RunEachStep("Retrieving " & _reportLabel & " information for '" & ParenItem.Url & "' in '" & _web.Title & "'", 0)
                If ParenItem.Workflows.Count > 0 Then
                    workflows = ParenItem.Workflows
                    For Each workflow In workflows
                        ' Only workflows that WorkflowMatchesStatus accepts for the requested
                        ' Status produce rows; the others on the item are skipped.
                        If WorkflowMatchesStatus(Status, ParenItem, workflow) Then

                            taskCollection = workflow.Tasks

                            ' A workflow with tasks gives one row per task; a workflow without
                            ' tasks still gives one row holding only the workflow columns.
                            If taskCollection.Count > 0 Then
                                For Each task In taskCollection
                                    nrRow = _reportTable.NewRow
                                    nrRow("Web URL") = webUrl
                                    nrRow("Web Title") = webTitle
                                    nrRow("Base Template") = webTemplate
                                    nrRow("List Name") = ListTitle
                                    If isLibrary Then
                                        nrRow("Item URL") = ParenItem.Url
                                        nrRow("Item Name") = ParenItem.Name
                                    Else
                                        nrRow("Item URL") = ParenItem.Url
                                        If ParenItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                            nrRow("Item Name") = ParenItem.Title
                                        ElseIf ParenItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                            nrRow("Item Name") = ParenItem.Name
                                        End If
                                    End If
                                    nrRow("Workflow Status") = statusString
                                    nrRow("Workflow Name") = workflow.ParentAssociation.Name
                                    nrRow("Initiator") = Mid(workflow.AuthorUser.ToString, InStr(workflow.AuthorUser.ToString, "#") + 1)
                                    ' Created and Modified are converted from UTC to the web's
                                    ' regional time zone before being stored.
                                    nrRow("Started On") = Web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                                    nrRow("Last Run") = Web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
                                    ' Task values are read from the item's field collection by
                                    ' position, and each column is filled only when the value is
                                    ' not Nothing, leaving the column unset otherwise.
                                    If (CType(task, Microsoft.SharePoint.SPListItem)(7)) IsNot Nothing Then
                                        nrRow("Task Assigned To") = Mid(((CType(task, Microsoft.SharePoint.SPListItem)(7))).ToString, InStr(((CType(task, Microsoft.SharePoint.SPListItem)(7))).ToString, "#") + 1)
                                    End If
                                    If (CType(task, Microsoft.SharePoint.SPListItem)(1)) IsNot Nothing Then
                                        nrRow("Task Title") = (CType(task, Microsoft.SharePoint.SPListItem)(1)).ToString
                                    End If
                                    If (CType(task, Microsoft.SharePoint.SPListItem)(11)) IsNot Nothing Then
                                        ' The stored value goes through its string form; it is
                                        ' already the web's local time.
                                        nrRow("Due Date") = CDate(((CType(task, Microsoft.SharePoint.SPListItem)(11))).ToString)
                                    End If
                                    If (CType(task, Microsoft.SharePoint.SPListItem)(5)) IsNot Nothing Then
                                        nrRow("Task Status") = (CType(task, Microsoft.SharePoint.SPListItem)(5)).ToString
                                    End If
                                    If (CType(task, Microsoft.SharePoint.SPListItem)(15)) IsNot Nothing Then
                                        nrRow("Outcome") = (CType(task, Microsoft.SharePoint.SPListItem)(15)).ToString
                                    End If
                                    ' Each row is written to the database as soon as it is built,
                                    ' and the table is then cleared, so _reportTable never holds
                                    ' more than one row between writes.
                                    _reportTable.Rows.Add(nrRow)
                                    If nrRow IsNot Nothing Then
                                        nrRow = Nothing
                                    End If
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                Next
                            Else
                                ' Row for a matching workflow that has no tasks; the task columns
                                ' stay empty.
                                nrTaskRow = _reportTable.NewRow
                                nrTaskRow("Web URL") = webUrl
                                nrTaskRow("Web Title") = webTitle
                                nrTaskRow("Base Template") = webTemplate
                                nrTaskRow("List Name") = ListTitle
                                ' Here a library item's URL comes from its file, while the
                                ' per-task branch above uses ParenItem.Url for both lists and
                                ' libraries.
                                If IsLibrary2(list) Then
                                    nrTaskRow("Item URL") = ParenItem.File.Url
                                    nrTaskRow("Item Name") = ParenItem.Name
                                Else
                                    nrTaskRow("Item URL") = ParenItem.Url
                                    ' A list item that is neither a file nor a folder gets no Item
                                    ' Name.
                                    If ParenItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                        nrTaskRow("Item Name") = ParenItem.Title
                                    ElseIf ParenItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                        nrTaskRow("Item Name") = ParenItem.Name
                                    End If
                                End If
                                nrTaskRow("Workflow Status") = statusString
                                nrTaskRow("Workflow Name") = workflow.ParentAssociation.Name
                                nrTaskRow("Initiator") = Mid(workflow.AuthorUser.ToString, InStr(workflow.AuthorUser.ToString, "#") + 1)
                                nrTaskRow("Started On") = Web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                                nrTaskRow("Last Run") = Web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
                                _reportTable.Rows.Add(nrTaskRow)
                                If nrTaskRow IsNot Nothing Then
                                    nrTaskRow = Nothing
                                End If
                                _reportAdapter.Update(_reportTable)
                                _reportTable.Rows.Clear()
                            End If
                        End If
                    Next
                End If
            Next
            itemCollection = Nothing
            ' Recurses with the same query, filter hashtable and status label, so every nested
            ' level writes rows in the same form.
            If folder.SubFolders.Count > 0 Then
                CollectFolderWorkflowStatus(folder.SubFolders, spQuery, Web, list, Status, workflowAccociationDisplayName, statusString)
            End If
        Next
        subFolders = Nothing
        Exit Sub
' Because of Resume Next, a failure inside a folder or item is logged and the walk carries on with
' the next statement.
GetSubFolderCollectionERROR:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetFolderCollectionWorkflowStatus()", Err.Number & vbTab & Err.Description & vbTab & Web.Url)
        Resume Next
    End Sub

    'Calculates the WorkFlow Status Name
    Private Function GetWorkflowStatusText(ByVal status As SPWorkflowStatus) As String
        Dim WorkFlowStatus As String = ""
        Try
            ' FailedOnStart is shown as "Failed" and StoppedByUser as "Canceled"; any status not
            ' listed returns the empty string.
            Select Case status
                Case SPWorkflowStatus.Completed
                    WorkFlowStatus = "Completed"
                Case SPWorkflowStatus.InProgress
                    WorkFlowStatus = "In Progress"
                Case SPWorkflowStatus.NotStarted
                    WorkFlowStatus = "Not Started"
                Case SPWorkflowStatus.FailedOnStart
                    WorkFlowStatus = "Failed"
                Case SPWorkflowStatus.FailedOnStartRetrying
                    WorkFlowStatus = "Failed on Start (retrying)"
                Case SPWorkflowStatus.ErrorOccurredRetrying
                    WorkFlowStatus = "Error Occurred (retrying)"
                Case SPWorkflowStatus.ErrorOccurred
                    WorkFlowStatus = "Error Occurred"
                Case SPWorkflowStatus.StoppedByUser
                    WorkFlowStatus = "Canceled"
            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetWorkFlowStatus()", ex.Message)
        End Try
        Return WorkFlowStatus

    End Function

    'GetWorkflowStatus columns in list
    Private Sub LoadWorkflowStatusColumns(ByVal list As SPList, ByRef hashTable As Hashtable)
        ' Collects every field of type WorkflowStatus as internal name to display title in the
        ' caller's hashtable, which must already exist.
        On Error GoTo GETWORFLOWSTATUSHashTableERROR
        Dim field As SPField
        For Each field In list.Fields
            If Not field Is Nothing Then
                If field.Type = SPFieldType.WorkflowStatus Then
                    ' Hashtable.Add raises on a key that is already present; the error handler
                    ' logs it and Resume Next continues with the next field.
                    hashTable.Add(field.InternalName, field.Title)
                End If
            End If
        Next
        Exit Sub
GETWORFLOWSTATUSHashTableERROR:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetWorkflowStatusColumns()", Err.Description)
        Resume Next
    End Sub

    'Initializing the Function for calculating the List Hits 
    Private Sub GetListHitsInformation2()
        Try
            RunEachStep("Working on '" & _siteUrl & "'", 0)
            ' Loads the usage settings into Common.IISLogBasedUsageReport and
            ' Common.SystemActivityForUsageReport, which decide the path taken below.
            CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)
            ' Looks up the web application hosting _siteUrl, which both the background URL pass
            ' and the IIS log pass take as input.
            Dim TaskApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))
            'If CanStop has been selected, Should come of of this loop
            If CanGeneratedReportBeStopped() = True Then
                Exit Sub
            End If

            Dim rootWebObj As SPWeb = Nothing
            Dim rootSiteObj As SPSite = Nothing
            ' When the IIS log directories are not configured, the condition is only logged;
            ' rootWebObj stays Nothing, and because the flag is still True, neither branch after
            ' the second stop check runs.
            If Common.IISLogBasedUsageReport = True Then
                If Common.CheckIISLogUsageSettings() Then
                    'For the loop to read the IIS log files for the List Hits usage report
                    Common.GReportName = "List Hits"
                    Common.GReportURL = _siteUrl
                    ' Both BeginInvoke calls start work on other threads, so the URL population
                    ' and CalculateWebCallback run while GetWebApplicationPageUsageInformation2
                    ' reads page usage on this thread.
                    Common.populateWebUrlsResult = Common.populateWebUrlsInvoker.BeginInvoke(TaskApplication, Nothing, Nothing)
                    rootSiteObj = New SPSite(_siteUrl)
                    rootWebObj = rootSiteObj.OpenWeb
                    ' The SPSite and SPWeb opened here must stay open until EndInvoke returns,
                    ' which is why they are disposed only after both background calls are joined.
                    CalculateAsyncResult = CalculateWebCallback.BeginInvoke(rootWebObj, Nothing, Nothing)
                    Dim webAppReport As WebApplicationReport = New WebApplicationReport()
                    webAppReport.GetWebApplicationPageUsageInformation2(TaskApplication, StatusUpdater, StatusUpdateSource)
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListHitsInformation()", "This report Report Name: " & Common.GReportName & " requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet.")
                End If
            End If

            If CanGeneratedReportBeStopped() = True Then
                Exit Sub
            End If
            If rootWebObj IsNot Nothing Then
                ' EndInvoke blocks until each background call has finished and raises any
                ' exception it threw, which the outer Catch then logs, skipping the rest of the
                ' report.
                CalculateWebCallback.EndInvoke(CalculateAsyncResult)
                Common.populateWebUrlsInvoker.EndInvoke(Common.populateWebUrlsResult)
                rootWebObj.Dispose()
                rootSiteObj.Dispose()
            ElseIf Not Common.IISLogBasedUsageReport Then
                ' Usage data starts no background call, so the webs in scope are listed here.
                CollectHitsDetails(_web)
            End If
            ' Records the initial list hits state for the URLs gathered above before the per-scope
            ' passes run.
            WriteListHitsInitialIntoDb(_web, Common.ListOfUrlToCalculateData)
            ' Scope 1 handles the selected web, scope 2 every gathered URL and scope 3 the
            ' selected list; any other value writes nothing and goes straight to the table drop.
            If _scopeMode = 1 Then
                'To calculate the List Hits reprot for the selected web only
                Try
                    'Reversing the Array to calculate the latest calculated value in case of rerun report
                    Common.ListOfUrlToCalculateData.Reverse()
                    For Each url As String In Common.ListOfUrlToCalculateData
                        If CanGeneratedReportBeStopped() = True Then
                            Exit For
                        End If
                        ' EnumerateLists2 walks the subwebs itself in scope 1, so it starts only
                        ' from the selected web; a subweb's URL would count it again.
                        If url <> _web.Url Then Continue For
                        Try
                            ' The SPWeb is disposed before the SPSite it came from, and each URL
                            ' gets its own Try, so one failing URL is logged without ending the
                            ' loop.
                            Using listHitsSite As SPSite = New SPSite(url), listHitsWeb As SPWeb = listHitsSite.OpenWeb
                                Dim lstcollection As SPListCollection
                                lstcollection = listHitsWeb.Lists
                                'Retrieving the List Hits information
                                EnumerateLists2(listHitsWeb, lstcollection, Nothing, Nothing)
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1 loop", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 1", ex.Message)
                End Try
            ElseIf _scopeMode = 2 Then
                Try
                    Common.ListOfUrlToCalculateData.Reverse()
                    ' Unlike scope 1, every gathered URL is opened and its lists are enumerated.
                    For Each url As String In Common.ListOfUrlToCalculateData
                        If CanGeneratedReportBeStopped() = True Then
                            Exit For
                        End If
                        Try
                            Using listHitsSite As SPSite = New SPSite(url), listHitsWeb As SPWeb = listHitsSite.OpenWeb
                                Dim lstcollection As SPListCollection
                                lstcollection = listHitsWeb.Lists
                                'Retrieving the List Hits information
                                EnumerateLists2(listHitsWeb, lstcollection, Nothing, Nothing)
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 2 loop", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListHitsInformation", "Scope 2", ex.Message)
                End Try
            ElseIf _scopeMode = 3 Then
                ' Scope 3 skips the URL list and writes only the selected list of the selected
                ' web.
                WriteListHitsToDatabase(_web, _list)
            End If

            'Dropping the table 'UsageListHitsTable'
            Using TaskConnection As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                ' The table name is bracket quoted with any "]" doubled, so a TaskTableName of
                ' "a]b" gives [UsageListHitsTablea]]b]; the drop is skipped when an exception
                ' reaches the outer Catch first.
                Using Cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("Drop table [UsageListHitsTable" & Replace(Common.TaskTableName, "]", "]]") & "]", TaskConnection)
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListHitsInformation()", ex.Message, _web.Url)
        End Try

    End Sub


    'Function for writing the List Hits information into the database
    Private Sub WriteListHitsToDatabase(ByVal SelectedWeb As SPWeb, ByVal sList As SPList)
        Try
            ' The usage source chosen in GetUsageReportSettings decides which writer runs, and a
            ' failure in either is logged with the web URL rather than raised.
            If Common.IISLogBasedUsageReport = True Then
                WriteListHitsFromIisLog(SelectedWeb, sList)
            Else
                WriteListHitsFromUsageData(SelectedWeb, sList)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListHitsInfoIntoDB()", ex.Message & vbTab & SelectedWeb.Url)
        End Try
    End Sub

End Class
