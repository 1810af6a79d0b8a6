' Writers moved out of AuditReportBuilder.ListPermissions.vb (Effective Permissions of lists and list items).
' SiteUsageReports builds them into its AuditReportGenerator; SiteReports' copy of the class is not built.
Partial Public Class AuditReportGenerator

    ''' <summary>
    ''' Writes item-level permission rows for userOrGroup, folder by folder and depth first. For
    ''' each item, it first writes a row for each role that a same-named SharePoint group holds on
    ''' that item. If none is written, it writes rows from the effective permission info of
    ''' userOrGroup on the item. Subfolders are handled after a folder's items by recursion, all
    ''' sharing the one query object.
    ''' </summary>
    Private Sub WriteFolderPermissions(ByVal folders As SPFolderCollection, ByVal query As SPQuery, ByVal userOrGroup As String, ByVal list As SPList, ByVal web As SPWeb)
        Dim permInfo As SPPermissionInfo = Nothing
        Dim accountType As String
        Dim permInfoRead As Boolean
        Dim items As SPListItemCollection
        Dim assignmentCount As Integer
        Dim groupQuery As Object
        Dim breakInheritance As Boolean
        Dim item As SPListItem
        Dim roleName As String
        Dim roleAssignments As SPRoleAssignmentCollection
        Dim bindings As SPRoleDefinitionBindingCollection
        Dim userNames As List(Of String)
        Dim siteUsers As SPUserCollection
        Dim nameFieldId As Guid
        Dim bindingCount As Integer
        Dim fields As SPFieldCollection
        Dim infoItems As SPListItemCollection
        Dim itemQuery As Object
        Dim actualLogin As String
        Dim assignmentBindings As SPRoleDefinitionBindingCollection
        Dim assignmentIndex As Integer
        Dim userQuery As Object
        Dim bindingIndex As Integer
        Dim permissionRow As DataRow
        Dim emptyRow As DataRow
        For Each folder As SPFolder In folders
            accountType = ""
            ' The shared query is re-pointed at each folder before GetItems. Recursive calls
            ' change query.Folder too, but the next pass resets it.
            query.Folder = folder
            ' Default returns the items and folders directly in this folder only,
            ' ordered by file name.
            query.ViewAttributes = "Scope=""Default"""
            query.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            query.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            ' Items are fetched before any recursion, so a subfolder's pass cannot change this
            ' collection.
            items = list.GetItems(query)
            For Each item In items
                'check if the current thread is to be cancelled from processing 
                If IsCancellationRequested() Then
                    ' Exit Sub leaves only this level of recursion; each enclosing level stops at
                    ' its own next item check.
                    Exit Sub
                End If
                ' Group names are compared with =, so the match is exact and case-sensitive; the
                ' query is evaluated when the loop below enumerates it.
                groupQuery = From grp As SPGroup In web.Groups Where grp.Name = userOrGroup Select grp
                ' This stays True until a group row is written, and then it selects the
                ' effective-permission fallback below.
                breakInheritance = True
                For Each siteGroup As SPGroup In groupQuery
                    ' This runs the folder query again, and only its count is used.
                    If list.GetItems(query).Count > 0 Then
                        roleAssignments = item.RoleAssignments
                        If roleAssignments.Count <> 0 Then
                            For Each assignment As SPRoleAssignment In roleAssignments
                                'Checking whether the role assignment belongs to the current group
                                If siteGroup.Name.ToString() = assignment.Member.ToString() Then
                                    bindings = assignment.RoleDefinitionBindings
                                    For Each roleDef As SPRoleDefinition In bindings
                                        roleName = ""
                                        'Getting the role assigned to the group
                                        roleName = roleDef.Name.ToString()
                                        breakInheritance = False
                                        'Adding group permissions to datatable
                                        AddPermissionRow(web, list, roleDef.Description, "SharePoint Group", roleName, siteGroup, assignment.Member.ToString(), False, False, True, item)
                                    Next
                                    bindings = Nothing
                                End If
                            Next
                            roleAssignments = Nothing
                        End If
                    End If
                Next
                groupQuery = Nothing

                'If no group permissions were found, get the effective permissions of the user on the current item.
                '**********************************************************
                If breakInheritance Then
                    permInfo = Nothing
                    ' The count is reset per item so a previous item's assignments are not reused
                    ' when the lookup fails.
                    assignmentCount = 0
                    Try
                        ' A failing lookup leaves permInfo Nothing, which leads to no rows for
                        ' this item.
                        permInfo = item.GetUserEffectivePermissionInfo(userOrGroup)
                    Catch ex As System.Exception
                    End Try
                    ' The status shows the web URL when the web title is empty.
                    UpdateStatus("Retrieving " & _reportLabel & " information from '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "' for the user '" & userOrGroup & "' in the list '" & list.Title & "' for the item '" & item.Name & "'", 0) 'Additional logging.
                    Try
                        If Not permInfo Is Nothing Then
                            assignmentCount = permInfo.RoleAssignments.Count
                        End If
                        ' permInfoRead is False only when reading the count throws; a Nothing
                        ' permInfo still counts as read, but with zero assignments.
                        permInfoRead = True
                    Catch ex As System.Exception
                        permInfoRead = False
                    End Try

                    If permInfoRead Then
                        If assignmentCount <> 0 Then
                            siteUsers = web.SiteUsers
                            userNames = New List(Of String)
                            Dim startIndex As Integer = 0
                            ' Each role assignment in the effective info gives one row per
                            ' binding, or one row without Description and Permission Levels when
                            ' it has no bindings.
                            For assignmentIndex = startIndex To assignmentCount - 1
                                Dim roleAssignment As SPRoleAssignment = permInfo.RoleAssignments.Item(assignmentIndex)
                                assignmentBindings = roleAssignment.RoleDefinitionBindings
                                bindingCount = assignmentBindings.Count
                                'Getting Account Type
                                accountType = String.Empty
                                Try
                                    ' The account type comes from the site user whose login
                                    ' matches the member: "AD Group" for a domain group, "User"
                                    ' otherwise. When no site user matches, the value is left
                                    ' empty.
                                    userQuery = From siteUser As SPUser In web.SiteUsers Where siteUser.LoginName = roleAssignment.Member.LoginName Select siteUser
                                    ' If several site users share the login, the last one decides
                                    ' the account type.
                                    For Each matchedUser As SPUser In userQuery
                                        If matchedUser.IsDomainGroup Then
                                            accountType = "AD Group"
                                        Else
                                            accountType = "User"
                                        End If
                                    Next
                                Catch ex As System.Exception
                                End Try
                                fields = _siteUserInfoList.Fields
                                nameFieldId = fields.GetFieldByInternalName("Name").Id
                                infoItems = _siteUserInfoList.Items
                                Dim titleFieldId As Guid = fields.GetFieldByInternalName("Title").Id
                                itemQuery = From infoItem As SPListItem In infoItems Where CStr(infoItem(titleFieldId)) = roleAssignment.Member.Name Select infoItem
                                actualLogin = ""
                                For Each matchedItem As SPListItem In itemQuery
                                    actualLogin = matchedItem(nameFieldId).ToString()
                                    Exit For
                                Next
                                If bindingCount > 0 Then
                                    Dim bindingStart As Integer = 0
                                    For bindingIndex = bindingStart To bindingCount - 1
                                        permissionRow = Nothing
                                        permissionRow = _reportTable.NewRow
                                        permissionRow("Web URL") = web.Url
                                        permissionRow("Web Title") = web.Title
                                        permissionRow("List Name") = list.Title
                                        permissionRow("Item URL") = item.Url
                                        permissionRow("Item Type") = item.ContentType.Name
                                        permissionRow("Item Name") = item.Name
                                        permissionRow("User/Group") = userOrGroup
                                        permissionRow("Permission inherited from") = IIf(String.Equals(userOrGroup, actualLogin, StringComparison.InvariantCultureIgnoreCase), "Given directly", roleAssignment.Member.Name)
                                        permissionRow("Description") = assignmentBindings.Item(bindingIndex).Description
                                        permissionRow("Permission Levels") = assignmentBindings.Item(bindingIndex).Name
                                        permissionRow("Account Type") = accountType
                                        _reportTable.Rows.Add(permissionRow)
                                        If Not permissionRow Is Nothing Then
                                            permissionRow = Nothing
                                        End If
                                        ' Each row is sent to the database as soon as it is added
                                        ' and the table is then cleared, so _reportTable never
                                        ' holds more than one row between calls.
                                        _reportAdapter.Update(_reportTable)
                                        _reportTable.Rows.Clear()
                                    Next
                                Else
                                    emptyRow = Nothing
                                    emptyRow = _reportTable.NewRow
                                    emptyRow("Web URL") = web.Url
                                    emptyRow("Web Title") = web.Title
                                    emptyRow("List Name") = list.Title
                                    emptyRow("Item URL") = item.Url
                                    emptyRow("Item Type") = item.ContentType.Name
                                    emptyRow("Item Name") = item.Name
                                    emptyRow("User/Group") = userOrGroup
                                    emptyRow("Permission inherited from") = IIf(String.Equals(userOrGroup, actualLogin, StringComparison.InvariantCultureIgnoreCase), "Given directly", roleAssignment.Member.Name)
                                    emptyRow("Account Type") = accountType
                                    _reportTable.Rows.Add(emptyRow)
                                    If Not emptyRow Is Nothing Then
                                        emptyRow = Nothing
                                    End If
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                End If
                            Next
                            userNames = Nothing
                        End If
                    End If
                End If
                '**********************************************************
            Next
            ' Subfolders are walked only after all items of this folder have been written.
            If folder.SubFolders.Count > 0 Then
                WriteFolderPermissions(folder.SubFolders, query, userOrGroup, list, web)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes list-level permission rows for userOrGroup. It first writes the roles a same-named
    ''' SharePoint group holds on the list. If none is written, it falls back to the effective
    ''' permission info of userOrGroup on the list. Nothing is written unless web is set and
    ''' CommonFunctions2.IsValidUrl returns True for its URL. Any exception is logged with the web
    ''' URL and ends the method, so later rows are not written.
    ''' </summary>
    Private Sub WriteListPermissions(ByVal web As SPWeb, ByVal list As SPList, ByVal userOrGroup As String, Optional ByVal displayName As String = "")
        Dim accountType As String
        Dim groupQuery As Object
        Dim breakInheritance As Boolean
        Dim permInfoRead As Boolean
        Dim permInfo As SPPermissionInfo
        Dim roleName As String
        Dim roleAssignments As SPRoleAssignmentCollection
        Dim bindings As SPRoleDefinitionBindingCollection
        Dim assignmentCount As Integer
        Dim userNames As List(Of String)
        Dim siteUsers As SPUserCollection
        Dim nameFieldId As Guid
        Dim bindingCount As Integer
        Dim fields As SPFieldCollection
        Dim infoItems As SPListItemCollection
        Dim itemQuery As Object
        Dim actualLogin As String
        Dim assignmentBindings As SPRoleDefinitionBindingCollection
        Dim assignmentIndex As Integer
        Dim userQuery As Object
        Dim bindingIndex As Integer
        Dim permissionRow As DataRow
        Dim inheritedFrom As String
        Dim emptyRow As DataRow
        Try
            If Not web Is Nothing AndAlso CommonFunctions2.IsValidUrl(web.Url, _daysRangeLocked, False, Nothing) Then
                permInfo = Nothing
                accountType = ""
                ' Group names are matched exactly and case-sensitively; the query runs when the
                ' loop enumerates it.
                groupQuery = From grp As SPGroup In web.Groups Where grp.Name = userOrGroup Select grp
                ' True means no group row has been written yet.
                breakInheritance = True
                For Each siteGroup As SPGroup In groupQuery
                    roleAssignments = list.RoleAssignments
                    'SPGroups assigned to List
                    If roleAssignments.Count <> 0 Then
                        For Each assignment As SPRoleAssignment In roleAssignments
                            'Checking whether the role assignment belongs to the current group
                            If siteGroup.Name.ToString() = assignment.Member.ToString() Then
                                bindings = assignment.RoleDefinitionBindings
                                For Each roleDef As SPRoleDefinition In bindings
                                    roleName = ""
                                    'Getting the role assigned to the group
                                    roleName = roleDef.Name.ToString()
                                    breakInheritance = False
                                    'Adding group permissions to datatable
                                    AddPermissionRow(web, list, roleDef.Description, "SharePoint Group", roleName, siteGroup, assignment.Member.ToString(), False, "", False, Nothing)
                                Next
                                bindings = Nothing
                            End If
                        Next
                    End If
                Next
                groupQuery = Nothing
                ' An empty displayName falls back to userOrGroup, so the binding rows below always
                ' show a name when userOrGroup is set.
                If String.IsNullOrEmpty(displayName) = True Then
                    If userOrGroup <> "" Then
                        displayName = userOrGroup
                    End If
                End If

                permInfoRead = False

                If breakInheritance = True Then
                    Try
                        ' With an empty userOrGroup, permInfo stays Nothing and assignmentCount
                        ' stays 0, so the fallback writes nothing.
                        If userOrGroup <> ("") Then
                            permInfo = list.GetUserEffectivePermissionInfo(userOrGroup)
                        End If
                        If Not permInfo Is Nothing Then
                            assignmentCount = permInfo.RoleAssignments.Count
                        End If
                        permInfoRead = True
                    Catch exPermInfo As Exception
                        permInfoRead = False
                    End Try
                    If permInfoRead = True Then
                        If assignmentCount <> 0 Then
                            siteUsers = web.SiteUsers
                            userNames = New List(Of String)
                            Dim startIndex As Integer = 0
                            ' One row per binding of each role assignment, or one row with no
                            ' description or level when the assignment has no bindings.
                            For assignmentIndex = startIndex To assignmentCount - 1
                                Dim roleAssignment As SPRoleAssignment = permInfo.RoleAssignments.Item(assignmentIndex)
                                assignmentBindings = roleAssignment.RoleDefinitionBindings
                                bindingCount = assignmentBindings.Count
                                'Get Account Type
                                accountType = String.Empty
                                Try
                                    ' Account type is "AD Group" for a domain group and "User"
                                    ' otherwise; it stays empty when no site user matches or the
                                    ' lookup throws.
                                    userQuery = From siteUser As SPUser In web.SiteUsers Where siteUser.LoginName = roleAssignment.Member.LoginName Select siteUser
                                    For Each matchedUser As SPUser In userQuery
                                        If matchedUser.IsDomainGroup Then
                                            accountType = "AD Group"
                                        Else
                                            accountType = "User"
                                        End If
                                    Next
                                Catch exAccount As Exception
                                End Try

                                ' The first info-list item whose Title equals the member name
                                ' gives the login used for "Permission inherited from".
                                fields = _siteUserInfoList.Fields
                                nameFieldId = fields.GetFieldByInternalName("Name").Id
                                infoItems = _siteUserInfoList.Items
                                Dim titleFieldId As Guid = fields.GetFieldByInternalName("Title").Id
                                itemQuery = From infoItem As SPListItem In infoItems Where CStr(infoItem(titleFieldId)) = roleAssignment.Member.Name Select infoItem
                                actualLogin = ""
                                For Each matchedItem As SPListItem In itemQuery
                                    actualLogin = matchedItem(nameFieldId).ToString()
                                    Exit For
                                Next

                                If bindingCount > 0 Then
                                    Dim bindingStart As Integer = 0
                                    For bindingIndex = bindingStart To bindingCount - 1
                                        permissionRow = Nothing
                                        permissionRow = _reportTable.NewRow
                                        permissionRow("Web URL") = web.Url
                                        permissionRow("Web Title") = web.Title
                                        permissionRow("List Name") = list.Title
                                        ' Binding rows show displayName, while the no-binding row
                                        ' below shows userOrGroup.
                                        permissionRow("User/Group") = displayName
                                        inheritedFrom = ""
                                        permissionRow("Permission inherited from") = IIf(String.Equals(userOrGroup, actualLogin, StringComparison.InvariantCultureIgnoreCase), "Given directly", roleAssignment.Member.Name)
                                        permissionRow("Description") = assignmentBindings.Item(bindingIndex).Description
                                        permissionRow("Permission Levels") = assignmentBindings.Item(bindingIndex).Name
                                        permissionRow("Account Type") = accountType
                                        _reportTable.Rows.Add(permissionRow)
                                        If Not permissionRow Is Nothing Then
                                            permissionRow = Nothing
                                        End If
                                        ' The row is saved straight away and the table emptied, as
                                        ' in the folder writer.
                                        _reportAdapter.Update(_reportTable)
                                        _reportTable.Rows.Clear()
                                    Next
                                Else
                                    emptyRow = Nothing
                                    emptyRow = _reportTable.NewRow
                                    emptyRow("Web URL") = web.Url
                                    emptyRow("Web Title") = web.Title
                                    emptyRow("List Name") = list.Title
                                    emptyRow("User/Group") = userOrGroup
                                    emptyRow("Permission inherited from") = IIf(String.Equals(userOrGroup, actualLogin, StringComparison.InvariantCultureIgnoreCase), "Given directly", roleAssignment.Member.Name)
                                    emptyRow("Account Type") = accountType
                                    _reportTable.Rows.Add(emptyRow)
                                    If Not emptyRow Is Nothing Then
                                        emptyRow = Nothing
                                    End If
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                End If
                            Next
                            userNames = Nothing
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            'Logging
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListEffectivePermissionsInfoIntoDB()", Err.Number & vbTab & ex.Message & vbTab & web.Url)
        End Try

    End Sub
    ''' <summary>
    ''' Adds and saves one row for a group permission. Web and list columns are always set. Group,
    ''' description and inherited-from columns are set only when isUserRow is False. Item columns
    ''' are set only when isItemRow is True, and then item must be set. On an error the entry is
    ''' logged and execution resumes after the failing statement, so a row can still be saved with
    ''' that column left empty.
    ''' </summary>
    Private Sub AddPermissionRow(ByVal web As SPWeb, ByVal list As SPList, ByVal description As String, ByVal accountType As String, ByVal permissionLevel As String, ByVal siteGroup As SPGroup, ByVal memberName As String, Optional ByVal isUserRow As Boolean = False, Optional ByVal extraInfo As String = "", Optional ByVal isItemRow As Boolean = False, Optional ByVal item As SPListItem = Nothing)
        On Error GoTo myError
        Dim permissionRow As DataRow
        permissionRow = _reportTable.NewRow
        permissionRow("Web URL") = web.Url
        permissionRow("Web Title") = web.Title
        permissionRow("List Name") = list.Title
        If isUserRow <> True Then
            permissionRow("User/Group") = siteGroup.Name
            permissionRow("Description") = description
            ' The comparison is case-sensitive: a memberName equal to the group name gives "Given
            ' directly"; any other value is shown as it is.
            permissionRow("Permission inherited from") = IIf(String.Equals(siteGroup.Name, memberName), "Given directly", memberName)
        End If
        If isItemRow = True Then
            permissionRow("Item URL") = item.Url
            permissionRow("Item Name") = item.Name
            permissionRow("Item Type") = item.ContentType.Name

        End If

        permissionRow("Account Type") = accountType
        ' DataTable column lookup falls back to ignoring case, so this fills the "Permission
        ' Levels" column the other writers use.
        permissionRow("Permission levels") = permissionLevel
        _reportTable.Rows.Add(permissionRow)
        If Not permissionRow Is Nothing Then
            permissionRow = Nothing
        End If
        ' The row is sent through _reportAdapter at once and the table cleared, leaving it empty
        ' for the next caller.
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()
        Exit Sub
myError:
        'Logging
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "AddListPermissionsToDatatable()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub
End Class
