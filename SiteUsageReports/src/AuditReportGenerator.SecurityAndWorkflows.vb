' Collects per-item, per-folder and per-workflow details from SharePoint lists and writes them
' into a shared report table, one row at a time. Each Process handler reads the shared _currentWeb
' and _currentList. When _reportScope is 3 it handles only the current list; otherwise it hands
' the web's list collection to EnumerateLists2. The Write methods fill a row from _reportTable,
' add it, call _reportAdapter.Update and clear the table, so these methods keep at most one row in
' the table between updates. Long loops poll ShouldCancelCollection and send status text through
' ReportProgress, and errors are logged through the active error log writer before execution
' resumes at the next statement.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.Office.Application.Logging


Partial Public Class AuditReportGenerator
    Implements IPermissionReporter


#Region "Private Variables"
#End Region

#Region "Functions"

    'The following function writes Library/List Item Summary Information for a list present in a website.
    Private Sub WriteListItemSummary(ByVal oWeb As SPWeb, ByVal oList As SPList)
        ' Writes one report row per item of oList and commits each row before moving on. With On
        ' Error GoTo, a failing statement jumps to errHandling, which logs the error and resumes
        ' at the statement after the one that failed. A bad field therefore skips only that
        ' assignment, not the item or the list.
        On Error GoTo errHandling
        Dim oItem As SPListItem
        Dim DSRow As DataRow
        Dim oItems As SPListItemCollection = oList.Items
        For Each oItem In oItems
            ' Cancellation is polled before each item; rows already committed by earlier
            ' iterations stay in the data source.
            If ShouldCancelCollection() = True Then
                Exit Sub
            End If
            ' The status text uses the item's Title and falls back to its Name when the title is
            ' empty; the web title comes from the shared _currentWeb, not from oWeb.
            ReportProgress("Retrieving " & _reportLabel & " information for '" & IIf(Not oItem.Title = "", oItem.Title, oItem.Name) & "' in '" & _currentWeb.Title & "'", 0)
            DSRow = _reportTable.NewRow()
            DSRow("Web URL") = oWeb.Url
            DSRow("Web Title") = oWeb.Title
            DSRow("Base Template") = oList.BaseTemplate.ToString()
            DSRow("List Name") = oList.Title
            ' Libraries report the file URL, file name and size, while other lists get a built
            ' path and an attachment list instead, so which columns stay unset depends on the kind
            ' of list.
            If IsLibrary2(oList) = True Then
                DSRow("Item URL") = oItem.File.Url
                DSRow("Item Name") = oItem.Name
                If oItem.File.Exists Then
                    ' Bytes are divided by 1048576 (1024 × 1024) to give megabytes, then rounded
                    ' to three decimals through Format and back to Double. For example, 2,621,440
                    ' bytes gives 2.5, formatted as "2.500" and stored as 2.5. If the file does
                    ' not exist, the size column is left unset.
                    DSRow("Size (in MB)") = CDbl(Format(oItem.File.TotalLength / 1048576, "#.000"))
                End If
            Else
                ' For non-library lists the Item URL is not a web address but the list title and
                ' item title joined with a slash, so a list "Tasks" with an item "Review" gives
                ' "Tasks/Review".
                DSRow("Item URL") = oList.Title & "/" & oItem.Title
                ' Only files and folders get an Item Name: files use their Title and folders their
                ' Name, and any other object type leaves the column unset.
                If oItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                    DSRow("Item Name") = oItem.Title
                ElseIf oItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                    DSRow("Item Name") = oItem.Name
                End If
                Dim sAttachments As String = ""
                ' Attachment file names are joined with commas and no spaces, so "a.docx" and
                ' "b.pdf" give "a.docx,b.pdf"; an item without attachments stores an empty string.
                For Each item As String In oItem.Attachments
                    If String.IsNullOrEmpty(sAttachments) Then
                        sAttachments = item
                    Else
                        sAttachments = sAttachments & "," & item
                    End If
                Next
                DSRow("Attachments") = sAttachments
            End If
            ' SharePoint user field values take the form ID;#Display Name, so only the text after
            ' the first '#' is kept. In "7;#Admin" the '#' is at position 3, and Mid from position
            ' 4 gives "Admin". With no '#', InStr returns 0 and Mid from 1 keeps the whole value.
            DSRow("Created By") = Mid(oItem("Author").ToString(), InStr(oItem("Author").ToString(), "#") + 1)
            DSRow("Created Date") = oItem("Created")
            DSRow("Modified By") = Mid(oItem("Editor").ToString(), InStr(oItem("Editor").ToString(), "#") + 1)
            DSRow("Modified Date") = oItem("Modified")
            DSRow("Has Published Version") = IIf(oItem.HasPublishedVersion, "Yes", "No")
            DSRow("Content Type") = oItem.ContentType.Name
            ' The row is added, pushed to the data source by the adapter's Update and then removed
            ' by Clear, so each item is committed on its own and the table does not grow with the
            ' size of the list.
            _reportTable.Rows.Add(DSRow)
            If Not DSRow Is Nothing Then
                DSRow = Nothing
            End If
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
        Next
        oItems = Nothing
        Exit Sub
errHandling:
        ' The log entry holds the error number, description and web URL separated by tabs; Resume
        ' Next then continues at the statement after the one that failed.
        ErrorLog.ActiveErrorLogWriter().WriteToLog("ListReportCategory", "WriteListItemSummaryReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        Resume Next
    End Sub
    'The following method is the handler of the List/Library Item Security Thread
    Private Sub ProcessListSummary()
        ' On Error Resume Next lets any failure fall through to the next statement, so this thread
        ' handler raises no error. When _reportScope is 3, only the item security of the shared
        ' _currentList is written and the method returns; otherwise the web's list collection goes
        ' to EnumerateLists2.
        On Error Resume Next
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then
            WriteListItemSecurity(_currentWeb, _currentList)
            Exit Sub
        End If
        Dim oLists As SPListCollection = _currentWeb.Lists
        EnumerateLists2(_currentWeb, oLists)
        oLists = Nothing
    End Sub
    'The following function writes library/list item breaking inheritance information in a list present in a website.
    Private Sub WriteListItemSecurity(ByVal oWeb As SPWeb, ByVal oList As SPList)
        ' Writes one row per role assignment of each item, so an item with three assignments
        ' yields three rows and an item with none yields no row. Errors are logged and execution
        ' resumes at the next statement.
        On Error GoTo errHandling
        Dim oItem As SPListItem
        Dim oItems As SPListItemCollection = oList.Items
        Dim webApplicationURL As String
        Dim statusShown As Boolean
        Dim listItemURL As String
        Dim spRoleAssignment As SPRoleAssignment
        Dim spRoleAssignments As SPRoleAssignmentCollection
        Dim spRoleDefinition As SPRoleDefinition
        Dim spRoleDefinitionBindings As SPRoleDefinitionBindingCollection
        Dim strPermissionLevel As String
        Dim DSRow As DataRow

        For Each oItem In oItems
            If ShouldCancelCollection() = True Then
                Exit Sub
            End If
            spRoleAssignments = oItem.RoleAssignments
            webApplicationURL = ""
            listItemURL = ""
            ' Scheme, host and port are taken from the web's own URL for a root web and from the
            ' site's root web otherwise. GetLeftPart(UriPartial.Authority) drops the path, so the
            ' server-relative paths appended below give absolute URLs.
            If oWeb.IsRootWeb Then
                webApplicationURL = New Uri(oWeb.Url).GetLeftPart(UriPartial.Authority)
            Else
                webApplicationURL = New Uri(oWeb.Site.RootWeb.Url).GetLeftPart(UriPartial.Authority)
            End If
            ' statusShown limits the progress message to one per item, sent after that item's
            ' first row is committed.
            statusShown = False
            For Each spRoleAssignment In spRoleAssignments
                listItemURL = ""
                DSRow = _reportTable.NewRow()
                DSRow("Web URL") = oWeb.Url
                DSRow("Web Title") = oWeb.Title
                DSRow("Base Template") = oList.BaseTemplate.ToString()
                DSRow("List Name") = oList.Title
                If IsLibrary2(oList) = True Then
                    ' The server-relative path is prefixed with the scheme and host worked out above.
                    listItemURL = webApplicationURL & oItem.File.ServerRelativeUrl
                    DSRow("Item URL") = listItemURL
                    DSRow("Item Name") = oItem.Name
                Else
                    ' For non-library lists the URL is built from the list's root folder path plus
                    ' the item title, not from the item's own path.
                    listItemURL = webApplicationURL & oList.RootFolder.ServerRelativeUrl & "/" & oItem.Title
                    DSRow("Item URL") = listItemURL
                    If oItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                        DSRow("Item Name") = oItem.Title
                    ElseIf oItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                        DSRow("Item Name") = oItem.Name
                    End If
                End If
                DSRow("Groups/Users") = spRoleAssignment.Member.Name
                strPermissionLevel = ""
                spRoleDefinitionBindings = spRoleAssignment.RoleDefinitionBindings
                ' Permission level names are joined with ", " and the trailing separator is then
                ' cut. Bindings Read and Contribute build "Read, Contribute, ", which Mid shortens
                ' by two characters to "Read, Contribute". With no bindings the string stays empty
                ' and is stored as it is.
                For Each spRoleDefinition In spRoleDefinitionBindings
                    strPermissionLevel = strPermissionLevel & spRoleDefinition.Name & ", "
                Next
                spRoleDefinitionBindings = Nothing
                If strPermissionLevel.EndsWith(", ") Then
                    strPermissionLevel = Mid(strPermissionLevel, 1, Len(strPermissionLevel) - 2)
                End If
                DSRow("Permission Levels") = strPermissionLevel
                _reportTable.Rows.Add(DSRow)
                If Not DSRow Is Nothing Then
                    DSRow = Nothing
                End If
                ' Each assignment row is committed and cleared at once, keeping at most one row in
                ' _reportTable.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If statusShown = False Then
                    ReportProgress("Retrieving " & _reportLabel & " information for '" & listItemURL & "' in '" & oWeb.Title & "'", 0)
                    statusShown = True
                End If
            Next
            spRoleAssignments = Nothing
            ' _processedCount counts items: it is incremented once per item after all of that
            ' item's assignments are written, including items that produced no rows.
            _processedCount += 1
        Next
        oItems = Nothing
        Exit Sub
errHandling:
        ErrorLog.ActiveErrorLogWriter().WriteToLog("ListReportCategory", "WriteListItemSecurityReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        Resume Next
    End Sub
    'The following method is the handler of the library/list folder breaking inheritance thread.
    Private Sub ProcessListSecurity()
        ' As in the item handlers, On Error Resume Next swallows errors. When _reportScope is 3
        ' the folder traversal starts at the root folder of _currentList; otherwise the web's
        ' lists go to EnumerateLists2.
        On Error Resume Next
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        'Handles the folder security for a single list/library
        If _reportScope = 3 Then
            WriteListFoldersSecurity(_currentWeb, _currentList, _currentList.RootFolder)
            Exit Sub
        End If
        Dim oLists As SPListCollection = _currentWeb.Lists
        EnumerateLists2(_currentWeb, oLists)
        oLists = Nothing
    End Sub
    'The following function writes folder breaking inheritance information in a list present in a website.
    Private Sub WriteListFoldersSecurity(ByVal oWeb As SPWeb, ByVal oList As SPList, ByVal oFolder As SPFolder)
        ' Writes one row per role assignment of oFolder, then visits its subfolders recursively,
        ' depth-first and parent before children.
        On Error GoTo errHandling
        Dim objSPRoleAssignment As SPRoleAssignment
        Dim oSPRoleAssignments As SPRoleAssignmentCollection = Nothing
        Dim spRoleDefinition As SPRoleDefinition
        Dim spRoleDefinitionBindings As SPRoleDefinitionBindingCollection
        Dim strPermissionLevel As String = ""
        Dim oFolderToTraverse As SPFolder
        Dim listFolderUrl As String
        Dim webApplicationUrl As String
        Dim statusShown As Boolean
        Dim DSRow As DataRow
        ' A folder named "forms" in any casing produces no rows, but the subfolder loop below
        ' still runs for it.
        If Not oFolder Is Nothing And Not oFolder.Name.ToLower = "forms" Then
            ' Role assignments are read through the folder's list item. A folder whose Item is
            ' Nothing keeps oSPRoleAssignments at Nothing and writes no rows, though its
            ' subfolders are still visited.
            If Not oFolder.Item Is Nothing Then
                oSPRoleAssignments = oFolder.Item.RoleAssignments
            End If
            webApplicationUrl = ""
            listFolderUrl = ""
            ' The authority is worked out from the folder's parent web, using the site's root web
            ' when the parent web is not the root.
            If oFolder.ParentWeb.IsRootWeb Then
                webApplicationUrl = New Uri(oFolder.ParentWeb.Url).GetLeftPart(UriPartial.Authority)
            Else
                webApplicationUrl = New Uri(oFolder.ParentWeb.Site.RootWeb.Url).GetLeftPart(UriPartial.Authority)
            End If
            statusShown = False
            If Not oSPRoleAssignments Is Nothing Then
                For Each objSPRoleAssignment In oSPRoleAssignments
                    DSRow = _reportTable.NewRow()
                    DSRow("Web URL") = oWeb.Url
                    DSRow("Web Title") = oWeb.Title
                    DSRow("Base Template") = oList.BaseTemplate.ToString()
                    DSRow("List Name") = oList.Title
                    DSRow("Folder Name") = oFolder.Name
                    ' The folder URL is the scheme and host followed by the folder's server-relative
                    ' path.
                    listFolderUrl = webApplicationUrl & oFolder.ServerRelativeUrl
                    DSRow("Folder URL") = listFolderUrl
                    DSRow("Groups/Users") = objSPRoleAssignment.Member.Name
                    strPermissionLevel = ""
                    spRoleDefinitionBindings = objSPRoleAssignment.RoleDefinitionBindings
                    If Not spRoleDefinitionBindings Is Nothing Then
                        For Each spRoleDefinition In spRoleDefinitionBindings
                            strPermissionLevel = strPermissionLevel & spRoleDefinition.Name & ", "
                        Next
                        spRoleDefinitionBindings = Nothing
                    End If
                    If strPermissionLevel.EndsWith(", ") Then
                        strPermissionLevel = Mid(strPermissionLevel, 1, Len(strPermissionLevel) - 2)
                    End If
                    DSRow("Permission Levels") = strPermissionLevel
                    _reportTable.Rows.Add(DSRow)
                    If Not DSRow Is Nothing Then
                        DSRow = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    ' One progress message is sent per folder, after its first row is committed.
                    If statusShown = False Then
                        ReportProgress("Retrieving " & _reportLabel & " information for '" & oFolder.Name & "' in '" & oList.Title & "'", 0)
                        statusShown = True
                    End If
                Next
                oSPRoleAssignments = Nothing
            End If
        End If
        ' Cancellation is checked before each subfolder. When it is set, this level returns, and
        ' each enclosing level checks again before its next subfolder.
        For Each oFolderToTraverse In oFolder.SubFolders
            If ShouldCancelCollection() = True Then
                Exit Sub
            End If
            WriteListFoldersSecurity(oWeb, oList, oFolderToTraverse)
        Next
        Exit Sub
errHandling:
        ErrorLog.ActiveErrorLogWriter().WriteToLog("ListReportCategory", "WriteListFoldersSecurityReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        Resume Next
    End Sub
    'The following method is the handler of the library/list workflow status thread.
    Private Sub ProcessListWorkflows()
        ' When _reportScope is 3, only the shared _currentList is processed. Otherwise _entryCount
        ' is first set from CountListsByTemplate with _listTemplateFilter, and then
        ' EnumerateLists2 walks the web's lists.
        On Error Resume Next
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then
            ProcessWorkflowStatuses(_currentWeb, _currentList)
            Exit Sub
        End If
        Dim oLists As SPListCollection = _currentWeb.Lists
        'to get the total number of lists
        _entryCount = CountListsByTemplate(_currentWeb, _listTemplateFilter)
        EnumerateLists2(_currentWeb, oLists)
        oLists = Nothing
    End Sub
    'The following function writes library/list workflow status information in a list present in a website.
    Private Sub ProcessWorkflowStatuses(ByVal oWeb As SPWeb, ByVal oList As SPList)
        ' Errors are ignored statement by statement. _currentList is overwritten with oList
        ' because the rest of this method reads the shared field.
        On Error Resume Next
        _currentList = oList
        If Not String.IsNullOrEmpty(_marqueeText) Then
            TaskRunnerEvents.OnTaskRunnerMarquee(False)
        End If
        Dim taskStatusColl As New Hashtable
        GetWorkflowStatusColumns2(_currentList, taskStatusColl)
        ' A list with no workflow status column writes nothing and skips all eight status queries.
        If taskStatusColl.Count = 0 Then
            Exit Sub
        End If
        Dim aTaskStatus As SPWorkflowStatus
        ' Each of the eight statuses is queried separately in a fixed order, Completed first and
        ' FailedOnStart last, so one list's rows come out grouped by status in that order.
        For I As Integer = 0 To 7 Step 1
            Select Case I
                Case 0
                    aTaskStatus = SPWorkflowStatus.Completed
                Case 1
                    aTaskStatus = SPWorkflowStatus.InProgress
                Case 2
                    aTaskStatus = SPWorkflowStatus.NotStarted
                Case 3
                    aTaskStatus = SPWorkflowStatus.FailedOnStartRetrying
                Case 4
                    aTaskStatus = SPWorkflowStatus.ErrorOccurredRetrying
                Case 5
                    aTaskStatus = SPWorkflowStatus.StoppedByUser
                Case 6
                    aTaskStatus = SPWorkflowStatus.ErrorOccurred
                Case 7
                    aTaskStatus = SPWorkflowStatus.FailedOnStart
            End Select
            ' The display text is resolved once per status and passed down, so every row written
            ' in that pass carries the same Workflow Status text.
            Dim wfStatus As String = GetWorkflowStatusText(aTaskStatus)
            WriteWorkflowStatusInfo(oWeb, _currentList, aTaskStatus, taskStatusColl, wfStatus)
        Next
    End Sub
    'The function gets the Workflow status
    Private Function GetWorkflowStatusText(ByVal Status As SPWorkflowStatus) As String
        ' Maps a workflow status to its report text: FailedOnStart is shown as "Failed" and
        ' StoppedByUser as "Canceled". A status not listed here returns the empty string.
        Dim wfstatus As String = ""
        Try
            Select Case Status
                Case SPWorkflowStatus.Completed
                    wfstatus = "Completed"
                Case SPWorkflowStatus.InProgress
                    wfstatus = "In Progress"
                Case SPWorkflowStatus.NotStarted
                    wfstatus = "Not Started"
                Case SPWorkflowStatus.FailedOnStart
                    wfstatus = "Failed"
                Case SPWorkflowStatus.FailedOnStartRetrying
                    wfstatus = "Failed on Start (retrying)"
                Case SPWorkflowStatus.ErrorOccurredRetrying
                    wfstatus = "Error Occurred (retrying)"
                Case SPWorkflowStatus.ErrorOccurred
                    wfstatus = "Error Occurred"
                Case SPWorkflowStatus.StoppedByUser
                    wfstatus = "Canceled"
            End Select
        Catch e As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetWorkFlowStatus()", e.Message)
        End Try
        Return wfstatus
    End Function
    'The following function writes Workflow status information in a list present in a website.
    Private Sub WriteWorkflowStatusInfo(ByVal oWeb As SPWeb, ByVal oList As SPList, ByRef ThisTaskStatus As SPWorkflowStatus, ByVal TaskTable As Hashtable, Optional ByVal workflowStatus As String = "")
        ' Queries oList for items matching the CAML condition for ThisTaskStatus and writes rows
        ' for each matching workflow. A workflow gets one row per task, or a single row without
        ' task columns when it has no tasks. Errors are logged with the web URL and execution
        ' resumes at the next statement.
        On Error GoTo errHandling

        Dim oQuery As New SPQuery
        Dim listIsLibrary As Boolean = False
        Dim spListItem As SPListItem
        Dim oSPFolderColl As SPFolderCollection
        Dim oListItemCollection As SPListItemCollection

        Dim DSRow As DataRow
        Dim CopyDSRow As DataRow
        Dim webUrl As String = ""
        Dim webTitle As String = ""
        Dim listName As String = ""
        Dim baseTemplate As String = ""
        Dim webApplicationURL As String = ""
        Dim authorStr As String = ""
        Dim WorkflowCondition As String = ""
        Dim workflows As SPWorkflowCollection
        Dim workflowTasks As SPWorkflowTaskCollection
        Dim headerPrinted As Boolean

        ' Web and list values are read once and reused for every row this pass writes.
        webUrl = oWeb.Url()
        webTitle = oWeb.Title()
        baseTemplate = oList.BaseTemplate.ToString()
        listName = oList.Title
        If oWeb.IsRootWeb Then
            webApplicationURL = oWeb.Url
        Else
            webApplicationURL = oWeb.Site.RootWeb.Url
        End If
        listIsLibrary = IsLibrary2(oList)
        oSPFolderColl = oList.RootFolder.SubFolders
        ' CamlQueryBuilder builds the condition from the status-column table and the current
        ' status. RecursiveAll makes the query return items and folders at every folder depth, not
        ' only in the root folder.
        WorkflowCondition = CommonFunctions2.CamlQueryBuilder.BuildWorkflowCamlQuery(TaskTable, ThisTaskStatus)
        oQuery.Query = WorkflowCondition
        oQuery.ViewAttributes = "Scope=""RecursiveAll"""
        oListItemCollection = oList.GetItems(oQuery)
        For Each spListItem In oListItemCollection
            ' Cancellation ends the item loop; rows already committed remain.
            If ShouldCancelCollection() = True Then
                Exit For
            End If
            ' Items without workflows are skipped before their workflow collection is touched.
            If spListItem.Workflows.Count > 0 Then
                workflows = spListItem.Workflows
                Dim workflow As SPWorkflow
                For Each workflow In workflows
                    ' headerPrinted is reset for each workflow, so the progress message is sent
                    ' once for each workflow that writes at least one row.
                    headerPrinted = False

                    ' MatchesWorkflowStatus decides which of the item's workflows belong to this
                    ' status pass; workflows that do not match write nothing.
                    If MatchesWorkflowStatus(ThisTaskStatus, spListItem, workflow) Then
                        workflowTasks = workflow.Tasks
                        If workflowTasks.Count > 0 Then
                            Dim wfTask As SPWorkflowTask
                            For Each wfTask In workflowTasks
                                DSRow = _reportTable.NewRow()
                                DSRow("Web URL") = webUrl
                                DSRow("Web Title") = webTitle
                                DSRow("Base Template") = baseTemplate
                                DSRow("List Name") = listName
                                If listIsLibrary Then
                                    DSRow("Item URL") = spListItem.Url
                                    DSRow("Item Name") = spListItem.Name
                                Else
                                    DSRow("Item URL") = spListItem.Url

                                    If spListItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                        DSRow("Item Name") = spListItem.Title
                                    ElseIf spListItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                        DSRow("Item Name") = spListItem.Name
                                    End If
                                End If
                                DSRow("Workflow Status") = workflowStatus
                                DSRow("Workflow Name") = workflow.ParentAssociation.Name
                                ' The initiator keeps only the text after the first '#', as the
                                ' user fields do elsewhere in this file.
                                DSRow("Initiator") = Mid(workflow.AuthorUser.ToString(), InStr(workflow.AuthorUser.ToString(), "#") + 1)
                                ' Workflow creation and modification times are converted from UTC
                                ' to the web's regional time zone before they are stored.
                                DSRow("Started On") = oWeb.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                                DSRow("Last Run") = oWeb.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)

                                ' Task values are read by field position. Each column is set only
                                ' when its value is not Nothing, so a missing task value leaves
                                ' the column empty instead of failing. The assignee keeps only the
                                ' text after the first '#'.
                                If Not (wfTask(7) Is Nothing) Then DSRow("Task Assigned To") = Mid(wfTask(7).ToString(), InStr(wfTask(7).ToString(), "#") + 1)
                                If Not (wfTask(1) Is Nothing) Then DSRow("Task Title") = wfTask(1).ToString()
                                ' CDate parses the text with the current culture. The field value
                                ' is already local time.
                                If Not (wfTask(11) Is Nothing) Then DSRow("Due Date") = CDate(wfTask(11).ToString())
                                If Not (wfTask(5) Is Nothing) Then DSRow("Task Status") = wfTask(5).ToString()
                                If Not (wfTask(15) Is Nothing) Then DSRow("Outcome") = wfTask(15).ToString()

                                _reportTable.Rows.Add(DSRow)
                                If Not DSRow Is Nothing Then
                                    DSRow = Nothing
                                End If

                                ' Each task row is committed and cleared before the next one is
                                ' built.
                                _reportAdapter.Update(_reportTable)
                                _reportTable.Rows.Clear()
                                If headerPrinted = False Then
                                    ReportProgress("Retrieving " & _reportLabel & " information for '" & spListItem.Url() & "' in '" & _currentWeb.Title & "'", 0)
                                    headerPrinted = True
                                End If
                            Next
                            workflowTasks = Nothing
                        Else
                            ' A matching workflow with no tasks still gets one row with the item
                            ' and workflow columns and all task columns left unset. Here the
                            ' library item URL is taken from the item's file rather than from
                            ' spListItem.Url.
                            CopyDSRow = _reportTable.NewRow()
                            CopyDSRow("Web URL") = webUrl
                            CopyDSRow("Web Title") = webTitle
                            CopyDSRow("Base Template") = baseTemplate
                            CopyDSRow("List Name") = listName
                            If IsLibrary2(oList) = True Then
                                CopyDSRow("Item URL") = spListItem.File.Url
                                CopyDSRow("Item Name") = spListItem.Name
                            Else
                                CopyDSRow("Item URL") = spListItem.Url

                                If spListItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                    CopyDSRow("Item Name") = spListItem.Title
                                ElseIf spListItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                    CopyDSRow("Item Name") = spListItem.Name
                                End If
                            End If
                            CopyDSRow("Workflow Status") = workflowStatus
                            CopyDSRow("Workflow Name") = workflow.ParentAssociation.Name
                            CopyDSRow("Initiator") = Mid(workflow.AuthorUser.ToString(), InStr(workflow.AuthorUser.ToString(), "#") + 1)
                            CopyDSRow("Started On") = oWeb.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                            CopyDSRow("Last Run") = oWeb.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
                            _reportTable.Rows.Add(CopyDSRow)
                            If Not CopyDSRow Is Nothing Then
                                CopyDSRow = Nothing
                            End If
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                            If headerPrinted = False Then
                                ReportProgress("Retrieving " & _reportLabel & " information for '" & spListItem.Url() & "' in '" & _currentWeb.Title & "'", 0)
                                headerPrinted = True
                            End If
                        End If
                    End If
                Next
                workflows = Nothing
            End If
        Next
        oListItemCollection = Nothing
        Exit Sub
errHandling:
        ErrorLog.ActiveErrorLogWriter().WriteToLog("ListReportCategory", "WriteListWorkflowStatusInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        Resume Next
    End Sub
    'The function is used to get the Workflow Status columns of a list in a site.
    Private Sub GetWorkflowStatusColumns2(ByVal spList As SPList, ByRef taskCollection As Hashtable)
        ' Fills taskCollection with the workflow status columns of spList, keyed by display title
        ' with the internal name as the value; fields of other types are ignored.
        On Error GoTo errHandling
        Dim oSPField As SPField
        For Each oSPField In spList.Fields
            If Not oSPField Is Nothing Then
                If oSPField.Type = SPFieldType.WorkflowStatus Then
                    ' Hashtable.Add throws on a duplicate title. The handler logs it and Resume
                    ' Next moves on, so the first column with a given title is kept and later ones
                    ' are dropped.
                    taskCollection.Add(oSPField.Title, oSPField.InternalName)
                End If
            End If
        Next
        Exit Sub
errHandling:
        ErrorLog.ActiveErrorLogWriter().WriteToLog("ListReportCategory", "GetWorkflowStatusColumns()", Err.Description)
        Resume Next
    End Sub

#End Region

End Class
