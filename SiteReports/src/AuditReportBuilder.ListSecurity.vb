' Writes rows for several list-level reports into _reportTable: item summaries, item permissions,
' folder permissions and workflow status with tasks. Each row goes to the database through
' _reportAdapter as soon as it is built. WriteListSecurity, WriteListFoldersSecurity and RunReport
' check _scopeMode: when it is 3 they report only on _list, otherwise they pass every list in _web
' to EnumerateLists2. The writers share _reportTable, _reportAdapter, _reportLabel, _web and
' _list, and _reportTable must already have the column names used here. Each writer calls
' CancelReportGeneration between items or folders, reports progress through ShowStatus, and logs
' errors before resuming at the next statement.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "Declarations"
    ''' <summary>
    ''' When this is not empty, the folder and workflow passes call
    ''' MarqueeRunner.OnTaskRunnerMarquee(False) before they write any rows.
    ''' </summary>
    Private _marqueeText As String

#End Region

#Region "Functions"
    ''' <summary>
    ''' Writes one summary row for each item in myList, holding location, size or attachment count,
    ''' author, editor, dates, published state and content type. Libraries take the item's file URL
    ''' and name, and other lists take a title-based path.
    ''' </summary>
    Private Sub WriteListItemSummary(ByVal web As SPWeb, ByVal myList As SPList)

        ' On any error the handler logs it and resumes at the next statement, so a failing field
        ' only leaves that column empty and the loop carries on with the same row.
        On Error GoTo ErrorHandler

        Dim listItems As SPListItemCollection = myList.Items()

        ' This is declared outside the item loop, so the status line is shown only for the first
        ' item of the list.
        Dim flag As Boolean = False

        For Each listItem As SPListItem In listItems
            ' Cancellation is checked before each item, and rows already flushed stay in the
            ' database.
            If (CancelReportGeneration()) Then
                Exit Sub
            End If

            Dim datarow As DataRow = _reportTable.NewRow()

            datarow("Web URL") = web.Url
            datarow("Web Title") = web.Title
            datarow("Base Template") = myList.BaseTemplate.ToString
            datarow("List Name") = myList.Title
            ' For a library the URL and name come from the item's file. For other lists they come
            ' from the title, and the name depends on whether the item is a file or a folder.
            If (IsLibrary2(myList)) Then
                datarow("Item URL") = listItem.File.Url
                datarow("Item Name") = listItem.Name

                If (listItem.File.Exists) Then
                    ' Bytes become megabytes rounded to three decimals through a string. For
                    ' example, 1572864 bytes gives 1.5, formatted as "1.500" and read back as 1.5.
                    ' Sizes under 0.0005 MB format as ".000" and become 0.
                    datarow("Size (in MB)") = CDbl(Format((listItem.File.TotalLength / (1024 * 1024)), "#.000"))
                End If
            Else
                ' This is a display path of list title, a slash and item title, not an absolute
                ' URL.
                datarow("Item URL") = myList.Title & "/" & listItem.Title

                If (listItem.FileSystemObjectType = SPFileSystemObjectType.File) Then
                    datarow("Item Name") = listItem.Title

                    ' File items start with their attachment count, or 0 when the collection is
                    ' Nothing. Folder items get no value here.
                    If Not (listItem.Attachments Is Nothing) Then
                        datarow("Attachments") = listItem.Attachments.Count
                    Else
                        datarow("Attachments") = 0
                    End If

                ElseIf (listItem.FileSystemObjectType = SPFileSystemObjectType.Folder) Then
                    datarow("Item Name") = listItem.Name
                End If

                ' Attachment names are joined with commas only so the code can tell whether any
                ' were found. The count is then written again when some were.
                Dim attachments As String = ""

                For Each attachment As String In listItem.Attachments
                    If (String.IsNullOrEmpty(attachments)) Then
                        attachments = attachment
                    Else
                        attachments = attachments & "," & attachment
                    End If
                Next

                If (attachments IsNot "") Then
                    datarow("Attachments") = listItem.Attachments.Count
                End If
            End If
            ' The user field's text is cut after the first "#", so "12;#Site Owner" becomes "Site
            ' Owner". If there is no "#", InStr returns 0 and Mid keeps the whole string.
            datarow("Created By") = Mid(listItem("Author").ToString, InStr(listItem("Author").ToString, "#") + 1)
            datarow("Created Date") = listItem("Created")
            datarow("Modified By") = Mid(listItem("Editor").ToString, InStr(listItem("Editor").ToString, "#") + 1)
            datarow("Modified Date") = listItem("Modified")
            datarow("Has Published Version") = IIf(listItem.HasPublishedVersion, "Yes", "No")

            If listItem.ContentType IsNot Nothing Then
                datarow("Content Type") = listItem.ContentType.Name
            End If

            ' Each row is added, sent through the adapter and then cleared, so the table never
            ' holds more than one row and memory does not grow with the list size.
            _reportTable.Rows.Add(datarow)

            datarow = Nothing

            _reportAdapter.Update(_reportTable)

            _reportTable.Rows.Clear()

            If Not flag Then
                ShowStatus("Retrieving " & _reportLabel & " information for '" & _
                IIf(listItem.Name <> "", listItem.Name, listItem.Name) & "' in '" & _
                _web.Title & "'", 0)
                flag = True
            End If

        Next

        listItems = Nothing

        Exit Sub

' The log entry carries a fixed label, the error number, the description and the web URL,
' separated by tabs. Resume Next then returns to the statement after the one that failed.
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemSummaryReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' This is a version of the item summary that reads web and list values once and always takes
    ''' the URL, name and size from the item's file. It has no attachment or folder branch.
    ''' </summary>
    Private Sub WriteListItemSummaryFlat(ByVal web As SPWeb, ByVal myList As SPList)

        On Error GoTo ErrorHandler

        Dim webURL As String = web.Url
        Dim webTitle As String = web.Title
        Dim baseTemplate As String = myList.BaseTemplate.ToString
        Dim listTitle As String = myList.Title
        Dim listItems As SPListItemCollection = myList.Items()

        For Each listItem As SPListItem In listItems
            If (CancelReportGeneration()) Then
                Exit Sub
            End If

            ' Unlike the other writers, this one updates the status line for every item.
            ShowStatus("Retrieving " & _reportLabel & " information for '" & _
            IIf(listItem.Name <> "", listItem.Name, listItem.Name) & "' in '" & _
            _web.Title & "'", 0)

            Dim datarow As DataRow = _reportTable.NewRow()

            datarow("Web URL") = webURL
            datarow("Web Title") = webTitle
            datarow("Base Template") = baseTemplate
            datarow("List Name") = listTitle
            datarow("Item URL") = listItem.File.Url
            datarow("Item Name") = listItem.Name

            If (listItem.File.Exists) Then
                datarow("Size (in MB)") = CDbl(Format((listItem.File.TotalLength / (1024 * 1024)), "#.000"))
            End If

            datarow("Created By") = Mid(listItem("Author").ToString, InStr(listItem("Author").ToString, "#") + 1)
            datarow("Created Date") = listItem("Created")
            datarow("Modified By") = Mid(listItem("Editor").ToString, InStr(listItem("Editor").ToString, "#") + 1)
            datarow("Modified Date") = listItem("Modified")
            datarow("Has Published Version") = IIf(listItem.HasPublishedVersion, "Yes", "No")
            datarow("Content Type") = listItem.ContentType.Name

            _reportTable.Rows.Add(datarow)

            datarow = Nothing

            _reportAdapter.Update(_reportTable)

            _reportTable.Rows.Clear()
        Next

        listItems = Nothing

        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemSummaryReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Entry point for item permissions. With _scopeMode 3 only _list is reported; otherwise
    ''' EnumerateLists2 receives every list of _web.
    ''' </summary>
    Private Sub WriteListSecurity()
        On Error Resume Next

        If (_scopeMode = 3) Then
            WriteListItemsSecurity(_web, _list)
        Else
            Dim lists As SPListCollection = _web.Lists()
            EnumerateLists2(_web, lists, Nothing, Nothing)
            lists = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes one row for each role assignment on each item of myList, naming the user or group and
    ''' its permission levels. An item with no assignments adds no rows.
    ''' </summary>
    Private Sub WriteListItemsSecurity(ByVal web As SPWeb, ByVal myList As SPList)
        Dim itemURL As String
        On Error GoTo ErrorHandler

        Dim listItems As SPListItemCollection = myList.Items()
        For Each listitem As SPListItem In listItems
            If (CancelReportGeneration()) Then
                Exit Sub
            End If

            ' The item's own role assignments are read here. Items that inherit still return the
            ' assignments they inherit.
            Dim m_Roleassignments As SPRoleAssignmentCollection = listitem.RoleAssignments

            itemURL = ""
            Dim webURL As String = ""
            ' Item URLs are the scheme and host followed by the server-relative path.
            If web.IsRootWeb Then
                webURL = New Uri(web.Url).GetLeftPart(UriPartial.Authority)
            Else
                webURL = New Uri(web.Site.RootWeb.Url).GetLeftPart(UriPartial.Authority)
            End If
            Dim flag As Boolean = False
            ' itemURL is reset for each assignment, so the status text always shows the URL built
            ' for the current row.
            For Each roleassignment As SPRoleAssignment In m_Roleassignments
                itemURL = ""
                Dim datarow As DataRow = _reportTable.NewRow()
                datarow("Web URL") = web.Url
                datarow("Web Title") = web.Title
                datarow("Base Template") = myList.BaseTemplate.ToString
                datarow("List Name") = myList.Title
                If (IsLibrary2(myList)) Then
                    ' For library items, the scheme and host are joined to the file's
                    ' server-relative URL to give an absolute item URL.
                    itemURL = webURL & listitem.File.ServerRelativeUrl
                    datarow("Item URL") = itemURL
                    datarow("Item Name") = listitem.Name
                Else
                    ' For other lists, the URL is the list root folder's server-relative path
                    ' followed by a slash and the item title.
                    itemURL = webURL & myList.RootFolder.ServerRelativeUrl & "/" & listitem.Title
                    datarow("Item URL") = itemURL

                    If (listitem.FileSystemObjectType = SPFileSystemObjectType.File) Then
                        datarow("Item Name") = listitem.Title
                    ElseIf (listitem.FileSystemObjectType = SPFileSystemObjectType.Folder) Then
                        datarow("Item Name") = listitem.Name
                    End If
                End If
                datarow("Groups/Users") = roleassignment.Member.Name
                Dim perm As String = ""

                Dim m_roledefinationbindingcollection As SPRoleDefinitionBindingCollection = roleassignment.RoleDefinitionBindings
                For Each roleDefination As SPRoleDefinition In m_roledefinationbindingcollection
                    ' Permission level names are joined with ", " and the trailing separator is
                    ' then cut off, so "Read, Contribute, " becomes "Read, Contribute". With no
                    ' bindings the value stays empty.
                    perm = perm & roleDefination.Name & ", "
                Next
                If perm.EndsWith(", ") Then
                    perm = Mid(perm, 1, Len(perm) - 2)
                End If
                datarow("Permission Levels") = perm
                _reportTable.Rows.Add(datarow)

                datarow = Nothing

                _reportAdapter.Update(_reportTable)

                _reportTable.Rows.Clear()
                ' flag is reset for each item, so the status line changes once per item rather
                ' than once per row.
                If Not flag Then
                    ShowStatus("Retrieving " & _reportLabel & " information for '" & itemURL & "' in '" & web.Title & "'", 0)
                    flag = True
                End If
            Next
            m_Roleassignments = Nothing
        Next
        listItems = Nothing
        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemSecurityReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub
    ''' <summary>
    ''' Entry point for folder permissions. With _scopeMode 3 the recursion starts at the root
    ''' folder of _list; otherwise every list of _web goes to EnumerateLists2.
    ''' </summary>
    Private Sub WriteListFoldersSecurity()
        On Error Resume Next

        If (_scopeMode = 3) Then
            WriteFolderSecurity(_web, _list, _list.RootFolder)
        Else
            Dim lists As SPListCollection = _web.Lists()
            EnumerateLists2(_web, lists, Nothing, Nothing)
            lists = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Writes one row for each role assignment on myFolder, then calls itself for each subfolder,
    ''' so the whole folder tree below the first call is covered depth first.
    ''' </summary>
    Private Sub WriteFolderSecurity(ByVal web As SPWeb, ByVal myList As SPList, ByVal myFolder As SPFolder)
        Dim itemURL As String

        On Error GoTo ErrorHandler

        Dim m_Roleassignments As SPRoleAssignmentCollection = Nothing
        Dim m_roledefinationbindingcollection As SPRoleDefinitionBindingCollection
        Dim perm As String = ""

        ' A folder named "forms", compared in lower case, gets no rows. The subfolder loop below
        ' is outside this block, so its children are still visited.
        If (Not myFolder Is Nothing And myFolder.Name.ToLower() <> "forms") Then

            If Not String.IsNullOrEmpty(_marqueeText) Then
                MarqueeRunner.OnTaskRunnerMarquee(False)
            End If

            ' A folder without a list item, such as a list root folder, leaves the assignments as
            ' Nothing. It produces no rows but is still descended into.
            If (Not myFolder.Item Is Nothing) Then
                m_Roleassignments = myFolder.Item.RoleAssignments
            End If

            Dim webURL As String = ""
            itemURL = ""

            If myFolder.ParentWeb.IsRootWeb Then
                webURL = New Uri(myFolder.ParentWeb.Url).GetLeftPart(UriPartial.Authority)
            Else
                webURL = New Uri(myFolder.ParentWeb.Site.RootWeb.Url).GetLeftPart(UriPartial.Authority)
            End If

            Dim flag As Boolean = False

            If (Not m_Roleassignments Is Nothing) Then
                For Each roleassignment As SPRoleAssignment In m_Roleassignments
                    Dim datarow As DataRow = _reportTable.NewRow()
                    datarow("Web URL") = web.Url
                    datarow("Web Title") = web.Title
                    datarow("Base Template") = myList.BaseTemplate.ToString
                    datarow("List Name") = myList.Title
                    datarow("Folder Name") = myFolder.Name
                    ' The folder URL is the scheme and host of the root web followed by the
                    ' folder's server-relative path.
                    itemURL = webURL & myFolder.ServerRelativeUrl
                    datarow("Folder URL") = itemURL

                    datarow("Groups/Users") = roleassignment.Member.Name
                    perm = ""
                    m_roledefinationbindingcollection = roleassignment.RoleDefinitionBindings
                    If (Not m_roledefinationbindingcollection Is Nothing) Then
                        For Each roleDefination As SPRoleDefinition In m_roledefinationbindingcollection
                            perm = perm & roleDefination.Name & ", "
                        Next
                        m_roledefinationbindingcollection = Nothing
                    End If
                    If perm.EndsWith(", ") Then
                        perm = Mid(perm, 1, Len(perm) - 2)
                    End If
                    datarow("Permission Levels") = perm
                    _reportTable.Rows.Add(datarow)

                    datarow = Nothing

                    _reportAdapter.Update(_reportTable)

                    _reportTable.Rows.Clear()

                    If Not flag Then
                        ShowStatus("Retrieving " & _reportLabel & " information for '" & myFolder.Name & "' in '" & myList.Title & "'", 0)
                        flag = True
                    End If
                Next
                m_Roleassignments = Nothing

            End If
        End If

        ' Cancellation is checked before descending into each subfolder, which stops the rest of
        ' the tree.
        For Each subFolder As SPFolder In myFolder.SubFolders
            If (CancelReportGeneration()) Then
                Exit Sub
            End If
            WriteFolderSecurity(web, myList, subFolder)
        Next

        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListFoldersSecurityReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)

        Resume Next
    End Sub

    ''' <summary>
    ''' Entry point for the workflow report. With _scopeMode 3 only _list is processed; otherwise
    ''' every list of _web goes to EnumerateLists2.
    ''' </summary>
    Private Sub RunReport()
        On Error Resume Next

        ShowStatus("Working on '" & _siteUrl & "'", 0)
        If (_scopeMode = 3) Then
            WriteWorkflowStatuses(_web, _list)
        Else
            ShowStatus("Retrieving details for '" & _web.Title & "'", 0)
            Dim lists As SPListCollection = _web.Lists()
            EnumerateLists2(_web, lists, Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Runs WriteWorkflowStatusRows once for each of eight workflow statuses on myList, passing the
    ''' workflow status columns found on the list.
    ''' </summary>
    Private Sub WriteWorkflowStatuses(ByVal web As SPWeb, ByVal myList As SPList)
        On Error Resume Next
        ' This sets the shared _list to the list given, and the rest of the pass reads _list.
        _list = myList
        If (Not String.IsNullOrEmpty(_marqueeText)) Then
            MarqueeRunner.OnTaskRunnerMarquee(False)
        End If

        Dim m_Hashtable As New Hashtable()
        LoadWorkflowStatusColumns(_list, m_Hashtable)
        ' A list with no workflow status columns gets no rows and no queries.
        If m_Hashtable.Count = 0 Then
            Exit Sub
        End If
        ' Statuses are queried in this fixed order, from Completed through FailedOnStart, so rows
        ' reach the database grouped by status in that order.
        For j As Integer = 0 To 7 Step 1
            Dim workflowStatus As SPWorkflowStatus

            Select Case j
                Case 0
                    workflowStatus = SPWorkflowStatus.Completed
                Case 1
                    workflowStatus = SPWorkflowStatus.InProgress
                Case 2
                    workflowStatus = SPWorkflowStatus.NotStarted
                Case 3
                    workflowStatus = SPWorkflowStatus.FailedOnStartRetrying
                Case 4
                    workflowStatus = SPWorkflowStatus.ErrorOccurredRetrying
                Case 5
                    workflowStatus = SPWorkflowStatus.StoppedByUser
                Case 6
                    workflowStatus = SPWorkflowStatus.ErrorOccurred
                Case 7
                    workflowStatus = SPWorkflowStatus.FailedOnStart
            End Select

            ' The status text is what later fills the Workflow Status column of every row written
            ' in this pass.
            Dim strWorkflowTitle As String = GetWorkflowStatusText(workflowStatus)

            WriteWorkflowStatusRows(web, _list, workflowStatus, m_Hashtable, strWorkflowTitle)

        Next

    End Sub
    ''' <summary>
    ''' Queries myList for items whose workflow status columns match workflowStatus, then writes
    ''' rows for each matching workflow. There is one row per task, or a single row without task
    ''' columns when the workflow has no tasks.
    ''' </summary>
    Private Sub WriteWorkflowStatusRows(ByVal web As SPWeb, ByVal myList As SPList, ByRef workflowStatus As SPWorkflowStatus, ByVal workflowAssociations As Hashtable, Optional ByVal sworkflowFilterString As String = "")

        On Error GoTo ErrorHandler

        Dim folders As SPFolderCollection
        Dim webTitle As String
        Dim webURL As String
        Dim baseTemplate As String
        Dim listTitle As String
        Dim itemURL As String = ""
        Dim webAppURL As String
        Dim bIsAssetLibrary As Boolean
        Dim listItems As SPListItemCollection
        Dim listQuery As New SPQuery()
        Dim strQuery As String
        Dim bAndapplied As Boolean = False

        webURL = ""
        webTitle = ""
        listTitle = ""
        baseTemplate = ""
        webAppURL = ""
        webURL = web.Url
        webTitle = web.Title
        baseTemplate = myList.BaseTemplate.ToString
        listTitle = myList.Title
        If web.IsRootWeb Then
            webAppURL = web.Url
        Else
            webAppURL = web.Site.RootWeb.Url
        End If
        bIsAssetLibrary = IsLibrary2(myList)
        folders = myList.RootFolder.SubFolders
        ' The CAML where clause is built from the status columns and the status, so SharePoint
        ' filters the items before any item is read here.
        strQuery = CommonFunctions2.WorkflowQueryBuilder.BuildCamlWhereClause(workflowAssociations, workflowStatus)
        listQuery.Query = strQuery
        ' RecursiveAll makes the query return items and folders at every depth, not just those at
        ' the list root.
        listQuery.ViewAttributes = "Scope=""RecursiveAll"""
        listItems = myList.GetItems(listQuery)
        Dim itemCount As Integer = listItems.Count
        For Each listitem As SPListItem In listItems
            ' Exit For leaves the item loop after cancellation and still reaches the normal exit
            ' below.
            If (CancelReportGeneration()) Then
                Exit For
            End If
            If listitem.Workflows.Count > 0 Then
                Dim workflows As SPWorkflowCollection = listitem.Workflows
                For Each workflow As SPWorkflow In workflows

                    ' Each workflow on the item is checked on its own, because the query only
                    ' filtered items and an item may run several workflows.
                    If (WorkflowMatchesStatus(workflowStatus, listitem, workflow)) Then
                        Dim flag As Boolean = False
                        Dim tasks As SPWorkflowTaskCollection = workflow.Tasks

                        If (tasks.Count > 0) Then
                            For Each task As SPWorkflowTask In tasks
                                Dim datarow As DataRow = _reportTable.NewRow()

                                datarow("Web URL") = webURL
                                datarow("Web Title") = webTitle
                                datarow("Base Template") = baseTemplate
                                datarow("List Name") = listTitle
                                If bIsAssetLibrary Then

                                    datarow("Item URL") = listitem.Url
                                    datarow("Item Name") = listitem.Name

                                Else
                                    datarow("Item URL") = listitem.Url
                                    If (listitem.FileSystemObjectType = SPFileSystemObjectType.File) Then
                                        datarow("Item Name") = listitem.Title
                                    ElseIf (listitem.FileSystemObjectType = SPFileSystemObjectType.Folder) Then
                                        datarow("Item Name") = listitem.Name

                                    End If
                                End If

                                datarow("Workflow Status") = sworkflowFilterString
                                datarow("Workflow Name") = workflow.ParentAssociation.Name
                                datarow("Initiator") = Mid(workflow.AuthorUser.ToString(), InStr(workflow.AuthorUser.ToString(), "#") + 1)
                                ' Workflow times are turned from UTC into local time using the
                                ' web's regional time zone.
                                datarow("Started On") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                                datarow("Last Run") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
                                ' Task fields are read by position, and each one is written only
                                ' when it is not Nothing, so missing values leave that column
                                ' empty.
                                If Not task(7) Is Nothing Then
                                    datarow("Task Assigned To") = Mid(task(7).ToString(), InStr(task(7).ToString(), "#") + 1)
                                End If
                                If Not task(1) Is Nothing Then
                                    datarow("Task Title") = task(1).ToString()
                                End If
                                If Not task(11) Is Nothing Then
                                    ' The due date goes through its string form and CDate, so
                                    ' parsing follows the current culture. The field value is
                                    ' already local time.
                                    datarow("Due Date") = CDate(task(11).ToString())
                                End If
                                If Not task(5) Is Nothing Then
                                    datarow("Task Status") = task(5).ToString()
                                End If
                                If Not task(15) Is Nothing Then
                                    datarow("Outcome") = task(15).ToString()
                                End If
                                _reportTable.Rows.Add(datarow)
                                datarow = Nothing
                                _reportAdapter.Update(_reportTable)
                                _reportTable.Rows.Clear()
                                If Not flag Then
                                    ShowStatus("Retrieving " & _reportLabel & " information for '" & listitem.Url & "' in '" & _web.Title & "'", 0)
                                    flag = True
                                End If
                            Next
                            tasks = Nothing

                        Else
                            ' A matching workflow with no tasks still gets one row, so it shows in
                            ' the report with empty task columns.
                            Dim datarow As DataRow = _reportTable.NewRow()

                            datarow("Web URL") = webURL
                            datarow("Web Title") = webTitle
                            datarow("Base Template") = baseTemplate
                            datarow("List Name") = listTitle
                            If (IsLibrary2(myList)) Then

                                datarow("Item URL") = listitem.File.Url
                                datarow("Item Name") = listitem.Name

                            Else
                                datarow("Item URL") = listitem.Url
                                If (listitem.FileSystemObjectType = SPFileSystemObjectType.File) Then
                                    datarow("Item Name") = listitem.Title
                                ElseIf (listitem.FileSystemObjectType = SPFileSystemObjectType.Folder) Then
                                    datarow("Item Name") = listitem.Name

                                End If
                            End If

                            datarow("Workflow Status") = sworkflowFilterString
                            datarow("Workflow Name") = workflow.ParentAssociation.Name
                            datarow("Initiator") = Mid(workflow.AuthorUser.ToString(), InStr(workflow.AuthorUser.ToString(), "#") + 1)
                            datarow("Started On") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)

                            datarow("Last Run") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)

                            _reportTable.Rows.Add(datarow)
                            datarow = Nothing
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                            If Not flag Then
                                ShowStatus("Retrieving " & _reportLabel & " information for '" & listitem.Url & "' in '" & _web.Title & "'", 0)
                                flag = True
                            End If
                        End If

                    End If
                Next
            End If
        Next

        listItems = Nothing

        Exit Sub

' The log entry carries a fixed label, the error number, the description and the web URL, and
' resuming lets the remaining tasks, workflows and items go on.
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListWorkflowStatusInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

#End Region

End Class
