' Collects SharePoint permission, workflow and item data into the shared _reportTable DataTable
' and pushes it to the database through _reportAdapter. ProcessSite and GetWebListItemSummary are
' the entry points: when _reportScope is 3 they work on _currentList in _currentWeb, and otherwise
' they hand every list of _currentWeb to EnumerateLists2. Each writer fills one DataRow per
' reported entry, adds it, calls _reportAdapter.Update, and usually clears the table so it holds
' only the batch just written. ReportProgress is called once per list or item with a status line.
' Failures go through On Error handlers that log and Resume Next, so one bad field is logged and
' the row and loop carry on.
Imports Microsoft.SharePoint
Imports System.Xml
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
#Region " Private Variables "
#End Region
#Region "List Permissions "
    ''' <summary>
    ''' Writes one row per permission level per member for a list's role assignments. A site group
    ''' expands into one row per user in the group, and any other member gives a single row.
    ''' limitReached is set to True when 1000 unflushed rows pile up, so the caller can stop
    ''' enumerating.
    ''' </summary>
    Private Sub WriteListRoleAssignments(ByVal oWeb As SPWeb, ByVal oList As SPList, Optional ByRef limitReached As Boolean = False)

        ' Every error jumps to ErrorHandl, which resumes at the line after the one that failed. A
        ' lookup or column assignment that throws leaves that value unset, and the loop continues.
        On Error GoTo ErrorHandl
        Dim strrole As String = ""
        Dim bindcollentry As SPRoleDefinition
        Dim bindcoll As SPRoleDefinitionBindingCollection
        Dim objSPGroup As SPGroup
        Dim rowGroupUsers As DataRow
        Dim oDesGroupsColleusers As SPUserCollection
        Dim oDesGroupsuserInfo As SPUser
        Dim statusShown As Boolean

        '-- web url
        Dim webURL As String = ""

        '-- web title
        Dim webTitle As String = ""

        '-- list base template
        Dim webBaseTemplate As String = ""

        '-- list title
        Dim listTitle As String = ""

        ' The detailed user lookup below runs only while this is False. It starts False and is
        ' passed to LoadUserDetails as its sixth argument, which is the only place in this method
        ' it can change. Once it becomes True, later user members of this list get no name,
        ' designation or e-mail details.
        Dim isLastEncounteredRoleAssignmentOwner As Boolean = False

        ' The web and list values are read once and reused for every row, rather than being
        ' queried again for each member.
        webURL = oWeb.Url
        webTitle = oWeb.Title
        webBaseTemplate = oList.BaseTemplate.ToString()
        listTitle = oList.Title

        '-- get role assignments for this list
        Dim roleAssignments As SPRoleAssignmentCollection
        roleAssignments = oList.RoleAssignments
        ' Each assignment pairs one member, either a group or a user, with its permission-level
        ' bindings.
        For Each roleAssignmentEntry As SPRoleAssignment In roleAssignments
            strrole = ""
            bindcoll = roleAssignmentEntry.RoleDefinitionBindings
            ' Rows are produced inside this loop, so a member bound to two permission levels is
            ' reported twice, once per level.
            For Each bindcollentry In bindcoll
                ' A failed group lookup raises an error and the handler resumes at the next line,
                ' so objSPGroup keeps its previous value. It is Nothing here only because it
                ' starts that way and is reset after each group. This is how members that are not
                ' site groups reach the user branch below.
                objSPGroup = oList.ParentWeb.Groups(roleAssignmentEntry.Member.Name)

                ' Resetting this for each binding lets progress be reported again for each
                ' permission level, not only once per list.
                statusShown = False
                '-- Updating sharePoint group data into DB
                If Not objSPGroup Is Nothing Then
                    ' Every user in the group becomes its own row. All of them repeat the group's
                    ' name, owner and description alongside the current permission level.
                    oDesGroupsColleusers = objSPGroup.Users

                    For Each oDesGroupsuserInfo In oDesGroupsColleusers
                        If Not (oDesGroupsuserInfo Is Nothing) Then
                            rowGroupUsers = _reportTable.NewRow()
                            rowGroupUsers.Item("Web URL") = webURL
                            rowGroupUsers.Item("Web Title") = webTitle
                            rowGroupUsers.Item("Base Template") = webBaseTemplate
                            rowGroupUsers.Item("List Name") = listTitle
                            rowGroupUsers.Item("Groups/Users") = roleAssignmentEntry.Member.Name
                            rowGroupUsers.Item("Group Owner") = objSPGroup.Owner()
                            rowGroupUsers.Item("Description") = objSPGroup.Description()
                            rowGroupUsers.Item("Group Members") = oDesGroupsuserInfo
                            rowGroupUsers.Item("Account Type") = "SharePoint group"

                            strrole = bindcollentry.Name
                            rowGroupUsers.Item("Permission Levels") = strrole
                            _reportTable.Rows.Add(rowGroupUsers)

                            If Not rowGroupUsers Is Nothing Then
                                rowGroupUsers = Nothing
                            End If

                            ' When the connection is open, each row is written and the table is
                            ' cleared right away, so the row count stays at zero. When the
                            ' connection is missing or closed, rows build up in _reportTable
                            ' instead.
                            If Not (_connection Is Nothing) Then
                                If _connection.State = ConnectionState.Open Then
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                End If
                                ' In this branch, progress is reported only when a connection
                                ' object exists. The user branch below reports it unconditionally.
                                If statusShown = False Then
                                    ReportProgress("Retrieving " & _reportLabel & " information for '" & oList.Title & "' in '" & oWeb.Title & "'", 0)
                                    statusShown = True
                                End If
                            End If
                            '-- set limit reached flag if we have reached the limit
                            If _reportTable.Rows.Count >= 1000 Then
                                limitReached = True
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListRoleAssignmentsReportInfoIntoDB()", "SQL Connection Lost")
                                Exit Sub
                            End If
                        End If
                    Next
                    oDesGroupsColleusers = Nothing
                    ' The reset keeps the next member from reusing this group when its own group
                    ' lookup fails.
                    objSPGroup = Nothing
                Else
                    ' A member that is not a site group gets a single row, with account details
                    ' filled in only when a matching site user is found.
                    rowGroupUsers = _reportTable.NewRow()
                    rowGroupUsers.Item("Web URL") = webURL
                    rowGroupUsers.Item("Web Title") = webTitle
                    rowGroupUsers.Item("Base Template") = webBaseTemplate
                    rowGroupUsers.Item("List Name") = listTitle

                    '-- set user group member name
                    rowGroupUsers.Item("Groups/Users") = roleAssignmentEntry.Member.Name

                    Dim userNameForAlerts As String = roleAssignmentEntry.Member.Name

                    Dim strUserName As String = ""
                    Dim strFullName As String = ""
                    Dim strDesignation As String = ""
                    Dim strWorkEmail As String = ""
                    ' "User" is the default; it is replaced by "AD group" only if the matching
                    ' site user is a domain group.
                    rowGroupUsers.Item("Account Type") = "User"
                    If isLastEncounteredRoleAssignmentOwner = False Then
                        Dim ouser As SPUserCollection
                        ouser = oList.ParentWeb.Users
                        Dim objUser As SPUser
                        ' Site users are matched by a case-insensitive compare of display names,
                        ' and the first match wins. With no match, the detail strings stay empty
                        ' and are still written to the row.
                        For Each objUser In ouser
                            If objUser.Name.ToLower = roleAssignmentEntry.Member.Name.ToLower Then
                                If objUser.IsDomainGroup Then
                                    rowGroupUsers.Item("Account Type") = "AD group"
                                End If

                                ' The "System Account" member skips LoadUserDetails, so its detail
                                ' columns are written as empty strings.
                                If roleAssignmentEntry.Member.Name.ToString <> "System Account" Then
                                    LoadUserDetails(objUser, strUserName, strFullName, strDesignation, strWorkEmail, isLastEncounteredRoleAssignmentOwner, "")
                                End If

                                Exit For
                            End If
                        Next
                        ouser = Nothing


                        rowGroupUsers.Item("Display Name") = strUserName
                        rowGroupUsers.Item("Full Name") = strFullName
                        rowGroupUsers.Item("Designation") = strDesignation
                        rowGroupUsers.Item("Company Name") = strWorkEmail

                    End If


                    ' The permission level comes from the current binding, so each binding of the
                    ' same user adds another row that differs only in this column.
                    strrole = bindcollentry.Name
                    rowGroupUsers.Item("Permission Levels") = strrole
                    _reportTable.Rows.Add(rowGroupUsers)

                    If Not rowGroupUsers Is Nothing Then
                        rowGroupUsers = Nothing
                    End If

                    ' This uses the same flush rule as the group branch: write and clear only when
                    ' the connection is open.
                    If Not (_connection Is Nothing) Then
                        If _connection.State = ConnectionState.Open Then
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                        End If
                    End If
                    If statusShown = False Then
                        ReportProgress("Retrieving " & _reportLabel & " information for '" & oList.Title & "' in '" & oWeb.Title & "'", 0)
                        statusShown = True
                    End If
                    ' This is the same 1000-row cap as in the group branch, and it sets
                    ' limitReached for the caller.
                    If _reportTable.Rows.Count >= 1000 Then
                        limitReached = True
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListRoleAssignmentsReportInfoIntoDB()", "SQL Connection Lost")
                        Exit Sub
                    End If
                End If

                ' strrole is cleared after every binding, so no permission name carries over to
                ' the next row.
                strrole = ""
            Next
            bindcoll = Nothing
        Next
        roleAssignments = Nothing
        Exit Sub
ErrorHandl:
        ' Error number 5 is resumed without logging. Every other error is logged with the web URL
        ' before execution resumes.
        If Err.Number <> 5 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListRoleAssignmentsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds and writes a single permission row for a member given by the caller. With isUser, the
    ''' member name and groupMembers text go into the user columns. Otherwise the group's name,
    ''' description and owner are used, and memberName goes into "Members". Unlike the list method,
    ''' it does not clear _reportTable after Update, so added rows stay in the table.
    ''' </summary>
    Private Sub AddSitePermissionsToTable(ByVal oWeb As SPWeb, ByVal oList As SPList, ByVal memberName As String, ByVal accountType As String, ByVal permissionLevels As String, ByVal oGroup As SPGroup, Optional ByVal isUser As Boolean = False, Optional ByVal groupMembers As String = "")
        ' With the handler resuming at the next line, an error setting one column is logged and
        ' the row is still added and written. This also covers a group parameter of Nothing when
        ' isUser is False.
        On Error GoTo ErrorHandler
        Dim rowGroupUsers As DataRow = _reportTable.NewRow()
        rowGroupUsers.Item("Web URL") = oWeb.Url
        rowGroupUsers.Item("Web Title") = oWeb.Title
        rowGroupUsers.Item("Base Template") = oList.BaseTemplate.ToString()
        rowGroupUsers.Item("List Name") = oList.Title
        If isUser Then
            rowGroupUsers.Item("Groups/Users") = memberName
            rowGroupUsers.Item("Group Members") = groupMembers
        Else
            rowGroupUsers.Item("Groups/Users") = oGroup.Name
            rowGroupUsers.Item("Description") = oGroup.Description
            rowGroupUsers.Item("Group Owner") = oGroup.Owner.ToString()
            rowGroupUsers.Item("Members") = memberName
        End If
        rowGroupUsers.Item("Account Type") = accountType
        rowGroupUsers.Item("Permission Levels") = permissionLevels
        _reportTable.Rows.Add(rowGroupUsers)

        If Not rowGroupUsers Is Nothing Then
            rowGroupUsers = Nothing
        End If

        _reportAdapter.Update(_reportTable)
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddSitePermissionsToDatatable()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Classifies a site principal as "AD group" or "User". For domain groups it also fills
    ''' GrpMembers through GetADGroupMembers. If an exception occurs after the domain-group check,
    ''' the return value keeps whatever was assigned before it, usually "AD group", and the error is
    ''' logged.
    ''' </summary>
    Private Function GetAccountType2(ByVal oUser As SPUser, ByRef GrpMembers As List(Of String)) As String
        GetAccountType2 = ""
        Try
            If oUser.IsDomainGroup = True Then
                GetAccountType2 = "AD group"

                Dim directoryServerName As String = ""
                Dim directoryServerConnectOption As String = ""
                Dim directoryServerUserName As String = ""
                Dim directoryServerPassword As String = ""
                Dim sqlServerName As String = ""
                Dim sqlAuthenticationMode As String = ""
                Dim sqlUserName As String = ""
                Dim sqlPassword As String = ""
                Dim exportPath As String = ""
                Dim exportFormat As String = ""
                ' Directory and SQL settings are read from the server settings XML. Only the
                ' directory server name, connect option, user name and password are used
                ' afterward.
                GetServerSettingsfromXML("", sqlServerName, sqlAuthenticationMode, sqlUserName, sqlPassword, exportPath, exportFormat, directoryServerName, directoryServerConnectOption, directoryServerUserName, directoryServerPassword, 2, DateTime.MinValue, False, "", "", "", "", "")
                ' For this connect option the credentials are blanked, so GetADGroupMembers
                ' receives empty strings instead of the stored user name and password.
                If directoryServerConnectOption = "Use currently logged on user" Then
                    directoryServerUserName = ""
                    directoryServerPassword = ""
                End If

                ' Without a configured directory server, the function still returns "AD group" but
                ' leaves GrpMembers untouched.
                If directoryServerName = "" Then Exit Function
                Dim xmlDoc As XmlDocument
                xmlDoc = New XmlDocument
                xmlDoc.LoadXml(oUser.Xml)
                Dim SiD As String
                If xmlDoc Is Nothing Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListPermissionsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & "Error in loading xml data")
                    Exit Function
                Else
                    ' The SID is read from the "Sid" attribute of the principal's XML first
                    ' element. If that attribute is absent, the access throws and the Catch block
                    ' logs the error.
                    SiD = xmlDoc.FirstChild.Attributes("Sid").Value.ToString()
                End If
                If String.IsNullOrEmpty(SiD) = True Then
                    ' When the SID is empty, the part of the login name after the first '|' is
                    ' used instead. For example, "a|b" gives "b". A login name without '|' throws
                    ' here, and the error is caught and logged.
                    SiD = oUser.LoginName.Split("|"c)(1)
                End If
                GetADGroupMembers(directoryServerName, directoryServerUserName, directoryServerPassword, oUser.Name, SiD, GrpMembers)
                xmlDoc = Nothing
                Exit Function
            Else
                GetAccountType2 = "User"
            End If

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAccountType()", ex.Message & " - " & oUser.Name)

        End Try
    End Function
#End Region
#Region " Get SPWeb List Workflow Settings "
    ''' <summary>
    ''' Entry point for the workflow-settings report. It runs against the single current list when
    ''' _reportScope is 3, and otherwise against every list of the current web. On Error Resume Next
    ''' lets a failure in counting or enumerating continue silently, without logging.
    ''' </summary>
    Private Sub ProcessSite()
        On Error Resume Next
        _entryCount = 0
        _processedCount = 0
        ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then

            WriteWorkflowSettings(_currentWeb, _currentList)
        Else
            'Not a specific SharePoint List (entire SharePoint site)

            Dim lists As SPListCollection = _currentWeb.Lists


            ' _entryCount is set to the number of lists matching _listTemplateFilter before
            ' enumeration begins, so progress has a known total.
            _entryCount = CInt(CountListsByTemplate(_currentWeb, _listTemplateFilter))

            EnumerateLists2(_currentWeb, lists)
            lists = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes one row per workflow association on the list, with its template, name, dates, task
    ''' and history lists, and start options. Each row is sent to the database and cleared from the
    ''' table immediately.
    ''' </summary>
    Private Sub WriteWorkflowSettings(ByVal oWeb As SPWeb, ByVal oList As SPList)
        On Error GoTo ErrorHandler
        Dim statusShown As Boolean
        Dim users As String = ""

        Dim objSPWorkflowAssociation As Microsoft.SharePoint.Workflow.SPWorkflowAssociation

        Dim objSPWorkflowAssociationCollection As Microsoft.SharePoint.Workflow.SPWorkflowAssociationCollection = oList.WorkflowAssociations

        ' statusShown is set once before the loop, so the progress message appears once per list,
        ' on the first association. A list with no associations produces no rows and no message.
        statusShown = False
        Dim rowGroupUsers As DataRow
        For Each objSPWorkflowAssociation In objSPWorkflowAssociationCollection
            '-- append the workflow settings information to the data table

            rowGroupUsers = _reportTable.NewRow()
            rowGroupUsers.Item("Web URL") = oWeb.Url
            rowGroupUsers.Item("Web Title") = oWeb.Title
            rowGroupUsers.Item("Base Template") = oList.BaseTemplate.ToString()
            rowGroupUsers.Item("List Name") = oList.Title

            rowGroupUsers.Item("Workflow Template") = objSPWorkflowAssociation.BaseTemplate.Name.ToString()
            rowGroupUsers.Item("Workflow Name") = objSPWorkflowAssociation.Name.ToString()
            rowGroupUsers.Item("Description") = objSPWorkflowAssociation.Description.ToString()

            rowGroupUsers.Item("Created Date") = objSPWorkflowAssociation.Created
            rowGroupUsers.Item("Modified Date") = objSPWorkflowAssociation.Modified

            rowGroupUsers.Item("Task List") = objSPWorkflowAssociation.TaskListTitle.ToString()
            rowGroupUsers.Item("History List") = objSPWorkflowAssociation.HistoryListTitle.ToString()
            rowGroupUsers.Item("Allow Manual Start") = objSPWorkflowAssociation.AllowManual

            rowGroupUsers.Item("Auto Start Workflow On Item Creation") = objSPWorkflowAssociation.AutoStartCreate.ToString()
            rowGroupUsers.Item("Auto Start Workflow On Item Change") = objSPWorkflowAssociation.AutoStartChange.ToString()

            rowGroupUsers.Item("Permissions") = objSPWorkflowAssociation.PermissionsManual.ToString()
            _reportTable.Rows.Add(rowGroupUsers)

            If Not rowGroupUsers Is Nothing Then
                rowGroupUsers = Nothing
            End If

            ' Updating and then clearing after each row keeps _reportTable to at most one pending
            ' row.
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            If statusShown = False Then
                ReportProgress("Retrieving " & _reportLabel & " information for '" & oList.Title & "' in '" & oWeb.Title & "'", 0)
                statusShown = True
            End If

        Next
        objSPWorkflowAssociationCollection = Nothing
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListWorkflowSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        ' After logging, execution resumes at the next statement. A failing property read leaves
        ' that column empty, and the row is still added and written.
        Resume Next
    End Sub
#End Region

#Region " Get Each SPWeb List Items Summary Report "
    ''' <summary>
    ''' Entry point for the item-summary report. In single-list scope, a list for which IsLibrary2
    ''' returns True goes to WriteItems, and any other list goes to WriteItemsWithAttachments. In
    ''' site scope, all lists go to EnumerateLists2.
    ''' </summary>
    Private Sub GetWebListItemSummary()
        On Error Resume Next
        ' Unlike ProcessSite, _entryCount is fixed at 1 here rather than counted from the lists.
        _entryCount = 1
        _processedCount = 0

        ReportProgress("Working on '" & _siteUrl & "'", 0)
        If _reportScope = 3 Then
            Dim bResult As Boolean
            bResult = False
            bResult = IsLibrary2(_currentList)
            If bResult = True Then
                WriteItems(_currentWeb, _currentList)
            Else
                WriteItemsWithAttachments(_currentWeb, _currentList)
            End If
        Else
            Dim listCollection As SPListCollection
            listCollection = _currentWeb.Lists
            EnumerateLists2(_currentWeb, listCollection)
            listCollection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes one row per attachment of each list item, or a single row with zero attachments when
    ''' an item has none. Every row is written and cleared right away. Cancellation is checked
    ''' before each item, and rows already written stay in the database.
    ''' </summary>
    Private Sub WriteItemsWithAttachments(ByVal oWeb As SPWeb, ByVal oList As SPList)
        Dim attachmentCount As Integer
        On Error GoTo ErrorHandler

        Dim webUrl As String = oWeb.Url
        Dim webTitle As String = oWeb.Title
        Dim webBaseTemplate As String = oList.BaseTemplate.ToString()
        Dim listTitle As String = oList.Title
        Dim bIsLibrary As Boolean = False

        Dim itemCollection As SPListItemCollection = oList.Items
        bIsLibrary = IsLibrary2(oList)

        Dim objSPlistitem As SPListItem
        Dim attachmentNames As ArrayList
        Dim statusShown As Boolean
        Dim rowGroupUsers As DataRow
        Dim attachmentFile As SPFile
        For Each objSPlistitem In itemCollection
            If ShouldCancelCollection() Then
                Return
            End If

            ' A fresh name list is built for each item. The "Nil" placeholder guarantees that the
            ' inner loop runs at least once, so an item without attachments still gets a row.
            attachmentNames = New ArrayList()
            If objSPlistitem.Attachments.Count > 0 Then
                ' attachmentCount is kept across items and set only when attachments exist.
                ' Placeholder rows therefore write an explicit 0 rather than reading this value.
                attachmentCount = objSPlistitem.Attachments.Count
                For Each attachmentName As String In objSPlistitem.Attachments
                    attachmentNames.Add(attachmentName)
                Next
            End If
            If attachmentNames.Count = 0 Then
                attachmentNames.Add("Nil")
            End If

            statusShown = False
            For Each attachment As String In attachmentNames
                rowGroupUsers = _reportTable.NewRow()
                rowGroupUsers.Item("Web URL") = webUrl
                rowGroupUsers.Item("Web Title") = webTitle
                rowGroupUsers.Item("Base Template") = webBaseTemplate
                rowGroupUsers.Item("List Name") = listTitle

                ' The item URL is built from the list title and the item title, not taken from a
                ' server path.
                rowGroupUsers.Item("Item URL") = oList.Title & "/" & objSPlistitem.Title

                ' Files use Title and folders use Name. Any other object type leaves "Item Name"
                ' empty.
                If objSPlistitem.FileSystemObjectType = SPFileSystemObjectType.File Then
                    rowGroupUsers.Item("Item Name") = objSPlistitem.Title
                ElseIf objSPlistitem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                    rowGroupUsers.Item("Item Name") = objSPlistitem.Name
                End If

                If attachment <> "Nil" Then
                    rowGroupUsers.Item("Attachments") = attachment
                    rowGroupUsers.Item("Number of Attachments") = attachmentCount
                    ' Each attachment's size is read by fetching its file through the attachments
                    ' URL prefix plus the file name. If that fetch fails, the handler resumes with
                    ' the size left empty.
                    attachmentFile = oWeb.GetFile(objSPlistitem.Attachments.UrlPrefix & attachment)
                    ' Bytes are converted to megabytes and rounded to three decimals through a
                    ' formatted string. For example, 1572864 / 1048576 = 1.5, which formats as
                    ' "1.500" and converts back to 1.5.
                    rowGroupUsers.Item("Size (in MB)") = CDbl(Format(attachmentFile.TotalLength / (1024 * 1024), "#.000"))
                    attachmentFile = Nothing
                Else
                    rowGroupUsers.Item("Number of Attachments") = 0
                End If

                '-- Created By
                rowGroupUsers.Item("Created By") = Mid(objSPlistitem("Author").ToString(), InStr(objSPlistitem("Author").ToString(), "#") + 1)

                '-- Created
                rowGroupUsers.Item("Created Date") = objSPlistitem("Created")

                '-- Modified By
                rowGroupUsers.Item("Modified By") = Mid(objSPlistitem("Editor").ToString(), InStr(objSPlistitem("Editor").ToString(), "#") + 1)

                '-- Modified
                rowGroupUsers.Item("Modified Date") = objSPlistitem("Modified")

                ' IIf evaluates both of its branches, but here both are constants, so the Boolean
                ' maps directly to "Yes" or "No".
                rowGroupUsers.Item("Has Published Version") = IIf(objSPlistitem.HasPublishedVersion, "Yes", "No")

                rowGroupUsers.Item("Content Type") = objSPlistitem.ContentType.Name
                _reportTable.Rows.Add(rowGroupUsers)

                If Not rowGroupUsers Is Nothing Then
                    rowGroupUsers = Nothing
                End If

                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                ' statusShown is reset for each item, so this report sends one progress message
                ' per item, using its Title, or its Name when the Title is empty.
                If statusShown = False Then
                    ReportProgress("Retrieving " & _reportLabel & " information for '" & IIf(objSPlistitem.Title <> "", objSPlistitem.Title, objSPlistitem.Name) & "' in '" & _currentWeb.Title & "'", 0)
                    statusShown = True
                End If
            Next
            attachmentNames.Clear()
            attachmentNames = Nothing
        Next
        itemCollection = Nothing
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemSummaryReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row per item of a library, using the item's file for the URL and size. As in the
    ''' attachment writer, each row is written and cleared immediately, and cancellation is checked
    ''' before every item.
    ''' </summary>
    Private Sub WriteItems(ByVal oWeb As SPWeb, ByVal oList As SPList)
        On Error GoTo ErrorHandler

        Dim webUrl As String = oWeb.Url
        Dim webTitle As String = oWeb.Title
        Dim webBaseTemplate As String = oList.BaseTemplate.ToString()
        Dim listTitle As String = oList.Title

        Dim itemCollection As SPListItemCollection = oList.Items
        Dim objSPlistitem As SPListItem
        Dim rowGroupUsers As DataRow
        Dim statusShown As Boolean


        ' statusShown is set before the loop, so this writer reports progress once per list,
        ' naming the first item, rather than once per item.
        statusShown = False
        For Each objSPlistitem In itemCollection
            If ShouldCancelCollection() Then
                Return
            End If

            rowGroupUsers = _reportTable.NewRow()
            rowGroupUsers.Item("Web URL") = webUrl
            rowGroupUsers.Item("Web Title") = webTitle
            rowGroupUsers.Item("Base Template") = webBaseTemplate
            rowGroupUsers.Item("List Name") = listTitle

            ' An item with no file makes this line throw. The handler logs the error and resumes,
            ' so the row is still added without a URL.
            rowGroupUsers.Item("Item URL") = objSPlistitem.File.Url

            rowGroupUsers.Item("Item Name") = objSPlistitem.Name


            ' Size is recorded only for files that exist, using the same bytes-to-megabytes
            ' formatting as the attachment report.
            If objSPlistitem.File.Exists Then
                rowGroupUsers.Item("Size (in MB)") = CDbl(Format(objSPlistitem.File.TotalLength / (1024 * 1024), "#.000"))
            End If

            '-- Created By
            rowGroupUsers.Item("Created By") = Mid(objSPlistitem("Author").ToString(), InStr(objSPlistitem("Author").ToString(), "#") + 1)

            '-- Created
            rowGroupUsers.Item("Created Date") = objSPlistitem("Created")

            '-- Modified By
            rowGroupUsers.Item("Modified By") = Mid(objSPlistitem("Editor").ToString(), InStr(objSPlistitem("Editor").ToString(), "#") + 1)

            '-- Modified
            rowGroupUsers.Item("Modified Date") = objSPlistitem("Modified")

            rowGroupUsers.Item("Has Published Version") = IIf(objSPlistitem.HasPublishedVersion, "Yes", "No")

            rowGroupUsers.Item("Content Type") = objSPlistitem.ContentType.Name
            _reportTable.Rows.Add(rowGroupUsers)

            If Not rowGroupUsers Is Nothing Then
                rowGroupUsers = Nothing
            End If

            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()
            If statusShown = False Then
                ReportProgress("Retrieving " & _reportLabel & " information for '" & IIf(objSPlistitem.Title <> "", objSPlistitem.Title, objSPlistitem.Name) & "' in '" & _currentWeb.Title & "'", 0)
                statusShown = True
            End If

        Next
        itemCollection = Nothing
        Exit Sub
ErrorHandler:
        ' The error is logged under the same method name as the attachment writer, so log entries
        ' from the two item writers cannot be told apart by that field.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListItemSummaryReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        Resume Next
    End Sub
#End Region
End Class
