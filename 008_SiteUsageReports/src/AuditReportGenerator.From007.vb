' Report writers brought across from 007 (AuditReportBuilder.2.vb and .3.vb), the other copy of
' this class, for the reports of the tree that this copy lacks: Effective Permissions of lists
' and Effective Permissions of list items.
Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

    Private _permissionTargets As String
    Private _siteCollectionUrl As String
    Private _siteUserInfoList As SPList

    ' 007's names for members of this class, read by the writers brought across from 007.
    Private Property _web As SPWeb
        Get
            Return _currentWeb
        End Get
        Set(ByVal value As SPWeb)
            _currentWeb = value
        End Set
    End Property

    Private Property _list As SPList
        Get
            Return _currentList
        End Get
        Set(ByVal value As SPList)
            _currentList = value
        End Set
    End Property

    ' The view or content type of the List Item Metadata report (the factory's viewName).
    Private Property _contentTypeName As String
        Get
            Return _extraOption
        End Get
        Set(ByVal value As String)
            _extraOption = value
        End Set
    End Property

    ' The metadata format of the List Item Metadata report, "View" or a content type (the
    ' factory's listName).
    Private ReadOnly Property ReportName As String
        Get
            Return _extraFilter
        End Get
    End Property

    Private Function S10BD() As Boolean
        Return ShouldCancelCollection()
    End Function

    Private Sub RtuK2(ByVal message As String, ByVal percent As Integer)
        ReportProgress(message, percent)
    End Sub

    Private Function IsCancelled() As Boolean
        Return ShouldCancelCollection()
    End Function

    Private Enum ReportingLogEventId
        ItemLog
    End Enum

    ' 007's status line for the item being read.
    Private Sub ReportingLog(ByVal message As String, ByVal eventId As ReportingLogEventId)
        ReportProgress(message, 0)
    End Sub

    Private Function IsRootWeb(ByVal web As SPWeb) As Boolean
        Return web.IsRootWeb
    End Function

    Private Function ReturnWeb(ByVal web As SPWeb) As SPWeb
        Return web
    End Function

    ' True when the List Item Metadata report has no list or no view/content type to read.
    Private Function CheckNullOrEmptyListview() As Boolean
        Return _list Is Nothing OrElse String.IsNullOrEmpty(_contentTypeName)
    End Function

    ''' <summary>
    ''' Performs all the processes involved in exporting SharePoint permissions
    ''' </summary>
    ''' <param name="webClass">web object for which we are processing</param>
    ''' <param name="listClass">list object from which we are processing</param>
    ''' <param name="user">End user or group whose permissions are read</param>
    ''' <remarks></remarks>
    Private Sub ProcessWebPermissions(ByVal webClass As SPWeb, ByVal listClass As SPList, ByVal user As String)
        ' Any failing statement here is skipped and execution carries on with the next one. A
        ' failed root-web lookup therefore leaves _siteUserInfoList holding whatever it had
        ' before.
        On Error Resume Next
        'Setting initial value that represents the ListCollection specified user
        _listTemplateFilter = "All"
        ' Mode 3 reports on named users or groups. Any other value enumerates every list of
        ' webClass.
        If _reportScope = 3 Then
            ' The sentinel label is compared ignoring case. It selects every entry of the site
            ' user information list plus the members of directory groups, instead of the names
            ' in _permissionTargets.
            If String.Equals(user, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
                Dim webCollection As SPWebCollection = New SPSite(_siteCollectionUrl).AllWebs
                Dim webobj As SPWeb
                For Each webobj In webCollection
                    ' Only the root web carries the site collection's user information list,
                    ' so the write runs once per site collection.
                    If webobj.IsRootWeb Then
                        _siteUserInfoList = webobj.SiteUserInfoList
                        WriteListUserPermissions(listClass, webClass, _siteUserInfoList)
                    End If
                Next
            Else
                ' This opens the site from _siteUrl, while the all-users branch uses
                ' _siteCollectionUrl. Both look only for the root web's user information list.
                Dim RootSPsite As New SPSite(_siteUrl)
                'To read user name for all users
                For Each webobj As SPWeb In RootSPsite.AllWebs
                    ' The writers read _siteUserInfoList to resolve login names, so it has to
                    ' be set before any of them run.
                    If webobj.IsRootWeb Then
                        _siteUserInfoList = webobj.SiteUserInfoList
                        Exit For
                    End If
                Next
                ' Targets are separated by semicolons. Split keeps empty entries, so "a;;b"
                ' yields three targets and the empty one is passed on as a name.
                If _permissionTargets.Contains(";") Then
                    Dim Arr() As String
                    Arr = Split(_permissionTargets, ";")
                    For intI As Integer = 0 To UBound(Arr)
                        ' The label must equal one of the two exact strings. Any other label
                        ' writes nothing for these targets.
                        If _reportLabel = "Effective Permissions of lists" Then
                            'Write permissions on the list
                            WriteListPermissions(webClass, listClass, Arr(intI), "")
                        ElseIf _reportLabel = "Effective Permissions of list items" Then
                            'Write permissions on the items
                            WriteItemEffectivePermissionsInfoIntoDB2(webClass, listClass, Arr(intI), "")
                        End If
                    Next
                Else
                    If _reportLabel = "Effective Permissions of lists" Then
                        'Write permissions on the list
                        WriteListPermissions(webClass, listClass, _permissionTargets, "")
                    ElseIf _reportLabel = "Effective Permissions of list items" Then
                        'Write permissions on the items
                        WriteItemEffectivePermissionsInfoIntoDB2(webClass, listClass, _permissionTargets, "")
                    End If
                End If
            End If
        Else
            ReportProgress("Retrieving details from '" & webClass.Title & "'", 0)
            ' The datasource is the list collection, irrespective of lists or libraries,
            ' because a library is also a List.
            Dim splistColl As SPListCollection
            splistColl = webClass.Lists

            Dim splistRoot As SPWeb = Nothing
            Dim Allroots As SPWebCollection = New SPSite(_siteUrl).AllWebs
            Dim SPWebobj As SPWeb
            For Each SPWebobj In Allroots
                If Not SPWebobj Is Nothing Then
                    If SPWebobj.IsRootWeb Then
                        splistRoot = SPWebobj
                        _siteUserInfoList = SPWebobj.SiteUserInfoList
                        'Write the permissions information of the lists of the current web
                        EnumerateLists2(webClass, splistColl)
                    End If
                End If
            Next
            splistColl = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes the permissions of every user of the site user information list
    ''' and of the members of AD groups added to the site
    ''' </summary>
    ''' <param name="listClass">list object from which we are processing</param>
    ''' <param name="webClass">web object for which we are processing</param>
    ''' <param name="userInfoList">user information list of the site collection</param>
    ''' <remarks></remarks>
    Private Sub WriteListUserPermissions(ByVal listClass As SPList, ByVal webClass As SPWeb, ByVal userInfoList As SPList)
        Dim titleFieldId As Guid
        Dim spFieldColl As SPFieldCollection
        Dim splistItemColl As SPListItemCollection
        Dim objDomainGroups As Object
        Dim objItem As SPListItem
        Dim strSamAccountName As String
        Dim strADServerName As String
        Dim strADServerPassword As String
        Dim strADServerUserName As String
        Dim strGroupLogin As String
        Dim ADMemberCollection As List(Of String)
        Dim xmlDoc As System.Xml.XmlDocument
        Dim strUserName As String
        Dim strSetting1 As String
        Dim strSetting2 As String
        Dim strSetting3 As String
        Dim strSetting4 As String
        Dim strSetting5 As String
        Dim strSetting6 As String
        Dim intSettingValue As Integer
        Dim dtSettingDate As Date
        Dim bSettingFlag As Boolean
        Dim strSetting7 As String
        Dim strSetting8 As String
        Dim strSetting9 As String
        Dim strSetting10 As String
        Dim strSetting11 As String
        Dim dtMembers As DataTable
        Try
            If Not userInfoList Is Nothing Then
                splistItemColl = userInfoList.Items
                spFieldColl = userInfoList.Fields
                ' The value in the "Name" field is passed as the identity whose permissions
                ' are read. The item's DisplayName is what goes into the report.
                titleFieldId = spFieldColl.GetFieldByInternalName("Name").Id

                For Each objItem In splistItemColl
                    ' Cancel is checked once per user. Exiting here also skips all directory
                    ' groups.
                    If ShouldCancelCollection() Then Exit Sub

                    ' Each user-information entry is handled for the list or for its items
                    ' according to the report label.
                    If _reportLabel = "Effective Permissions of lists" Then
                        ReportProgress("Retrieving " + _reportLabel + " information from '" & _
                            IIf(Not (webClass.Title.ToString() = ""), webClass.Title, webClass.Url) & "' for the user '" & _
                            objItem(titleFieldId).ToString() & "' in the list '" & _
                            listClass.Title & "'", 0)
                        WriteListPermissions(webClass, listClass, objItem(titleFieldId).ToString(), objItem.DisplayName)
                    ElseIf _reportLabel = "Effective Permissions of list items" Then
                        ReportProgress("Retrieving " + _reportLabel + " information from '" & _
                            IIf(Not (webClass.Title.ToString() = ""), webClass.Title, webClass.Url) & "' for the user '" & _
                            objItem(titleFieldId).ToString() & "' in the list '" & _
                            listClass.Title & "'", 0)
                        WriteItemEffectivePermissionsInfoIntoDB2(webClass, listClass, objItem(titleFieldId).ToString(), objItem.DisplayName)
                    End If
                Next
                splistItemColl = Nothing

                'AD groups added to the site
                objDomainGroups = (From usr As SPUser In webClass.SiteUsers
                                   Where usr.IsDomainGroup
                                   Select usr.LoginName)

                For Each strGroupLogin In objDomainGroups
                    ' All settings are reset for every group, so each read starts from the
                    ' same defaults (integer 2, minimum date, False, empty strings).
                    strADServerName = ""
                    strSamAccountName = ""
                    strADServerUserName = ""
                    strADServerPassword = ""
                    Dim strSettingsKey As String = ""
                    strSetting1 = ""
                    strSetting2 = ""
                    strSetting3 = ""
                    strSetting4 = ""
                    strSetting5 = ""
                    strSetting6 = ""
                    intSettingValue = 2
                    dtSettingDate = DateTime.MinValue
                    bSettingFlag = False
                    strSetting7 = ""
                    strSetting8 = ""
                    strSetting9 = ""
                    strSetting10 = ""
                    strSetting11 = ""

                    Pelvera.PELMEDOR.Common.GetServerSettingsfromXML(strSettingsKey, strSetting1, strSetting2, strSetting3, strSetting4, strSetting5, strSetting6, strADServerName, strSamAccountName, strADServerUserName, strADServerPassword, intSettingValue, dtSettingDate, bSettingFlag, strSetting7, strSetting8, strSetting9, strSetting10, strSetting11)

                    ' With this sentinel, the directory is queried as the running account, so
                    ' the stored credentials are cleared.
                    If (strSamAccountName = "Use currently logged on user") Then
                        strADServerUserName = ""
                        strADServerPassword = ""
                    End If

                    'Checks for pressing cancel button.
                    If ShouldCancelCollection() Then Exit Sub

                    ' Without a configured server name, directory groups produce no rows at
                    ' all.
                    If Not (strADServerName = "") Then
                        xmlDoc = New System.Xml.XmlDocument()
                        ' This second cancel check also calls CancelProcess before leaving.
                        If Pelvera.PELMEDOR.UniversalUpdater.IsCancelRequested Then
                            Pelvera.PELMEDOR.UniversalUpdater.CancelProcess()
                            Exit Sub
                        End If

                        ' A fresh list is used for each group and is seeded with the group
                        ' login itself. If the naming context is not valid, only the group
                        ' login is reported.
                        ADMemberCollection = New List(Of String)
                        If ADMemberCollection.Contains(strGroupLogin) = False Then
                            ADMemberCollection.Add(strGroupLogin)
                        End If

                        'Building directory service naming context based
                        'on the NetBIOSName provided by user instead of type of the domain
                        If Pelvera.PELMEDOR.Common.IsDirectoryServiceNamingContextValid(strADServerName, strADServerUserName, strADServerPassword, "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser") Then
                            'function to traverse and get the memberlist inside the AD group
                            dtMembers = Nothing
                            Pelvera.PELMEDOR.Common.GetADGroupMembersTraversal(strADServerName, strADServerUserName, strADServerPassword, strGroupLogin, "", ADMemberCollection, False, dtMembers, False)
                        End If

                        For Each strUserName In ADMemberCollection
                            ReportProgress("Retrieving " + _reportLabel + " information from '" & _
                                IIf(Not (webClass.Title.ToString() = ""), webClass.Title, webClass.Url) & "' for the user '" & strUserName & "'", 0)

                            If _reportLabel = "Effective Permissions of lists" Then
                                ' An empty display name makes the writer report the login name
                                ' instead.
                                WriteListPermissions(webClass, listClass, strUserName, "")
                            ElseIf _reportLabel = "Effective Permissions of list items" Then
                                WriteItemEffectivePermissionsInfoIntoDB2(webClass, listClass, strUserName, "")
                            End If
                        Next
                    End If
                Next
                objDomainGroups = Nothing
            End If
        Catch ex As Exception
            'Write Error message into error log file in case of error happened
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser()", ex.Message)
        End Try
    End Sub

#Region "Roles Functions"


    ''' <summary>
    ''' Retrives the item level permissions of a user or SharePoint group
    ''' </summary>
    ''' <param name="webClass">web object for which we are processing</param>
    ''' <param name="listClass">list object from which we are processing</param>
    ''' <param name="strUserOrGRoupName">user or group whose permissions are read</param>
    ''' <param name="strdisplayname">name written into the report</param>
    ''' <remarks></remarks>
    Private Sub WriteItemEffectivePermissionsInfoIntoDB2(ByVal webClass As SPWeb, ByVal listClass As SPList, ByVal strUserOrGRoupName As String, Optional ByVal strdisplayname As String = "")
        Dim strUserType As String
        Dim objGroups As Object
        Dim IsUser As Boolean
        Dim IsAdUser As Boolean
        Dim itemeffectivepermission As SPPermissionInfo
        Dim SPQuerys As SPQuery
        Dim AssignmentCollection As SPRoleAssignmentCollection
        Dim ColBindings As SPRoleDefinitionBindingCollection
        Dim objSharePointGroup As SPGroup
        Dim objRoleAssignment As SPRoleAssignment
        Dim objRoleDefinition As SPRoleDefinition
        Dim NoOfItems As Integer
        Dim roleassiegnmentoftheitem As List(Of String)
        Dim SPUsrColl As SPUserCollection
        Dim titleFieldId As Guid
        Dim NoOfColbindingsitem As Integer
        Dim spFieldColl As SPFieldCollection
        Dim splistItemColl As SPListItemCollection
        Dim objUserItems As Object
        Dim strusername As String
        Dim itempermissioninherited As String
        Dim itemBindings As SPRoleDefinitionBindingCollection
        Dim objItems As Object
        Dim objUser As SPUser
        Dim intJ As Integer
        Dim objNewRow As DataRow
        Dim inheritedfrom As String
        Dim objBlankRow As DataRow
        Try
            itemeffectivepermission = Nothing
            strUserType = ""

            'SharePoint groups matching the given name
            objGroups = (From grp As SPGroup In webClass.Groups
                         Where grp.LoginName = strUserOrGRoupName
                         Select grp)

            ' IsUser stays True unless some item has an explicit binding for a matching group.
            ' A group with no such binding therefore falls through to the effective-permission
            ' path below.
            IsUser = True
            ' The report shows the login name when no display name was supplied.
            If String.IsNullOrEmpty(strdisplayname) AndAlso (Not strUserOrGRoupName = "") Then
                strdisplayname = strUserOrGRoupName
            End If

            '--------------------------------------------------------------------
            'To get the total item count in a SharePoint list
            SPQuerys = New SPQuery

            ' This is the property that allows a query to extend its scope, hence the file column is returned
            SPQuerys.ViewAttributes = "Scope=""RecursiveAll"""
            SPQuerys.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            SPQuerys.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"

            If ShouldCancelCollection() Then Exit Sub

            For Each objSharePointGroup In objGroups
                If (listClass.GetItems(SPQuerys).Count > 0) Then
                    For Each listItem As SPListItem In listClass.GetItems(SPQuerys)

                        AssignmentCollection = listItem.RoleAssignments
                        'Check whether the item has its own permission or inherits from list or web
                        If AssignmentCollection.Count = Nothing Then
                            Continue For
                        End If
                        For Each objRoleAssignment In AssignmentCollection
                            ' The group is matched against the assignment member by name text,
                            ' not by id.
                            If (objSharePointGroup.Name.ToString = objRoleAssignment.Member.ToString) Then
                                ColBindings = objRoleAssignment.RoleDefinitionBindings
                                For Each objRoleDefinition In ColBindings
                                    Dim rolesAssigned As String = ""
                                    rolesAssigned = objRoleDefinition.Name.ToString()
                                    IsUser = False
                                    ' One row is written per permission level bound to the
                                    ' group on the item.
                                    AddPermissionRow(webClass, listClass, objRoleDefinition.Description, "SharePoint Group",
                                        rolesAssigned, objSharePointGroup, objRoleAssignment.Member.ToString(),
                                        False, CStr(False), True, listItem)
                                Next
                                ColBindings = Nothing
                            End If
                        Next
                        AssignmentCollection = Nothing
                    Next
                End If
            Next

            IsAdUser = False

            'Exit if the current name is a SharePoint group
            If IsUser Then

                ' This runs the query again and reads effective permissions item by item. An
                ' exception from GetUserEffectivePermissionInfo goes to the outer Catch, which
                ' also skips the folder pass.
                For Each listItem As SPListItem In listClass.GetItems(SPQuerys)

                    'Retrieve the effective permissions of the user on the item
                    itemeffectivepermission = listItem.GetUserEffectivePermissionInfo(strUserOrGRoupName)

                    ReportProgress("Retrieving " + _reportLabel + " information from '" &
                                       IIf(Not (webClass.Title.ToString() = ""), webClass.Title, webClass.Url) & "' for the user '" & _
                                       strUserOrGRoupName & "' in the list '" & _
                                       listClass.Title & "' for the item '" & _
                                       listItem.Name & "'", 0)

                    ' IsAdUser only records whether reading the assignment count succeeded.
                    Try
                        If Not itemeffectivepermission Is Nothing Then
                            NoOfItems = itemeffectivepermission.RoleAssignments.Count
                        End If
                        IsAdUser = True
                    Catch ex As Exception
                        IsAdUser = False
                    End Try

                    If (IsAdUser = True) Then

                        ' An item with zero effective assignments produces no row.
                        If Not NoOfItems = 0 Then
                            SPUsrColl = webClass.SiteUsers

                            roleassiegnmentoftheitem = New List(Of String)

                            For intI As Integer = 0 To NoOfItems - 1
                                Dim objEffectiveAssignment As SPRoleAssignment
                                Dim userNameFieldId As Guid
                                objEffectiveAssignment = itemeffectivepermission.RoleAssignments(intI)

                                itemBindings = objEffectiveAssignment.RoleDefinitionBindings
                                NoOfColbindingsitem = itemBindings.Count
                                itempermissioninherited = String.Empty

                                Try
                                    ' The account type comes from the site user with the same
                                    ' login. If none matches, strUserType keeps the value from
                                    ' the previous assignment, which is empty at first.
                                    objItems = (From usr As SPUser In webClass.SiteUsers
                                                Where usr.LoginName = objEffectiveAssignment.Member.LoginName
                                                Select usr)

                                    For Each objUser In objItems
                                        If (objUser.IsDomainGroup) Then
                                            strUserType = "AD Group"
                                        Else
                                            strUserType = "User"
                                        End If
                                    Next
                                Catch ex As Exception

                                End Try

                                'Builds column values to add to the DataTable
                                spFieldColl = _siteUserInfoList.Fields
                                ' "Name" holds the login and "Title" the display name. The
                                ' user information entry is found by its Title equalling the
                                ' member name, and the first match wins.
                                titleFieldId = spFieldColl.GetFieldByInternalName("Name").Id
                                splistItemColl = _siteUserInfoList.Items
                                userNameFieldId = spFieldColl.GetFieldByInternalName("Title").Id
                                objUserItems = (From objAdduser As SPListItem In splistItemColl
                                                Where CStr(objAdduser(userNameFieldId)) = objEffectiveAssignment.Member.Name
                                                Select objAdduser)

                                strusername = ""
                                For Each item As SPListItem In objUserItems
                                    strusername = item(titleFieldId).ToString
                                    Exit For
                                Next

                                ' Each bound level produces its own row. An assignment with no
                                ' bindings still produces one row, with the level and
                                ' description left empty.
                                If NoOfColbindingsitem > 0 Then

                                    For intJ = 0 To NoOfColbindingsitem - 1

                                        objNewRow = Nothing
                                        objNewRow = _reportTable.NewRow()

                                        objNewRow("Web URL") = webClass.Url
                                        objNewRow("Web Title") = webClass.Title
                                        objNewRow("List Name") = listClass.Title
                                        objNewRow("Item URL") = listItem.Url
                                        objNewRow("Item Type") = listItem.ContentType.Name
                                        objNewRow("Item Name") = listItem.Name
                                        objNewRow("User/Group") = strdisplayname
                                        inheritedfrom = ""

                                        ' The permission is marked "Given directly" when the
                                        ' resolved login equals the queried name, ignoring
                                        ' case. Otherwise the row names the member that
                                        ' carries the permission, such as a group. Example:
                                        ' querying "DOM\ann" while the member is "Readers"
                                        ' writes "Readers".
                                        objNewRow("Permission inherited from") = IIf(String.Equals(strUserOrGRoupName, strusername, StringComparison.InvariantCultureIgnoreCase), "Given directly", objEffectiveAssignment.Member.Name)
                                        objNewRow("Description") = itemBindings(intJ).Description
                                        objNewRow("Permission Levels") = itemBindings(intJ).Name
                                        objNewRow("Account Type") = strUserType
                                        _reportTable.Rows.Add(objNewRow)
                                        If (Not objNewRow Is Nothing) Then
                                            objNewRow = Nothing
                                        End If
                                        ' Every row is sent to the database at once and then
                                        ' cleared, so the table never holds more than one row.
                                        ' Three levels on one item means three separate Update
                                        ' calls. Clearing after Update only removes rows from
                                        ' the local table; nothing is deleted in the database.
                                        _reportAdapter.Update(_reportTable)
                                        _reportTable.Rows.Clear()

                                    Next
                                Else
                                    objBlankRow = Nothing
                                    objBlankRow = _reportTable.NewRow()
                                    objBlankRow("Web URL") = webClass.Url
                                    objBlankRow("Web Title") = webClass.Title
                                    objBlankRow("List Title") = listClass.Title
                                    objBlankRow("Item URL") = listItem.Url
                                    objBlankRow("Item Type") = listItem.ContentType.Name
                                    objBlankRow("Item Name") = listItem.Name
                                    objBlankRow("User/Group") = strdisplayname
                                    objBlankRow("Permission inherited from") = IIf(String.Equals(strUserOrGRoupName, strusername, StringComparison.InvariantCultureIgnoreCase), "Given directly", objEffectiveAssignment.Member.Name)

                                    objBlankRow("Account Type") = strUserType
                                    _reportTable.Rows.Add(objBlankRow)
                                    If (Not objBlankRow Is Nothing) Then
                                        objBlankRow = Nothing
                                    End If
                                    ' The blank-level row is stored and cleared the same way.
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                End If

                            Next
                            roleassiegnmentoftheitem = Nothing
                        End If

                    End If

                Next
            End If

            'Write permissions of folders
            WriteFolderPermissions(listClass.RootFolder.SubFolders, SPQuerys, strUserOrGRoupName, listClass, webClass)

        Catch ex As Exception
            'Write Error message into error log file in case of error happened
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteItemEffectivePermissionsInfoIntoDB()", Err.Number & vbTab & ex.Message & vbTab & strUserOrGRoupName & vbTab & webClass.Url)
        End Try
    End Sub


#End Region



    ''' <summary>
    ''' Writes one row per permission level for every item in the folders, then recurses into
    ''' subfolders. Bindings of a web group named userOrGroup on the item are written as group rows.
    ''' When there are none, the account's effective permissions on the item are written instead.
    ''' Returns as soon as the cancellation check signals.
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
            query.Folder = folder
            ' RecursiveAll returns the items of this folder and of every folder beneath it,
            ' ordered by file name.
            query.ViewAttributes = "Scope=""RecursiveAll"""
            query.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            query.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            items = list.GetItems(query)
            For Each item In items
                'check if the current thread is to be cancelled from processing 
                If S10BD() Then
                    Exit Sub
                End If
                groupQuery = From grp As SPGroup In web.Groups Where grp.Name = userOrGroup Select grp
                ' Stays True while no binding of a same-named web group has been found on the
                ' item. Only then are the account's effective permissions read instead. If
                ' userOrGroup is not a group name in this web, the group loop does nothing and the
                ' fallback always runs.
                breakInheritance = True
                For Each siteGroup As SPGroup In groupQuery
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
                    Try
                        ' Failures are swallowed here, and the Nothing check below keeps a missing
                        ' result from producing rows.
                        permInfo = item.GetUserEffectivePermissionInfo(userOrGroup)
                    Catch ex As System.Exception
                    End Try
                    ' Falls back to the web URL when the web has no title.
                    RtuK2("Retrieving " & _reportLabel & " information from '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "' for the user '" & userOrGroup & "' in the list '" & list.Title & "' for the item '" & item.Name & "'", 0) 'Additional logging.
                    Try
                        If Not permInfo Is Nothing Then
                            assignmentCount = permInfo.RoleAssignments.Count
                        End If
                        ' Reading the count can throw. When it does, no rows are written for this
                        ' item and processing moves on.
                        permInfoRead = True
                    Catch ex As System.Exception
                        permInfoRead = False
                    End Try

                    If permInfoRead Then
                        If assignmentCount <> 0 Then
                            siteUsers = web.SiteUsers
                            userNames = New List(Of String)
                            Dim startIndex As Integer = 0
                            For assignmentIndex = startIndex To assignmentCount - 1
                                Dim roleAssignment As SPRoleAssignment = permInfo.RoleAssignments.Item(assignmentIndex)
                                assignmentBindings = roleAssignment.RoleDefinitionBindings
                                bindingCount = assignmentBindings.Count
                                'Getting Account Type
                                Try
                                    ' The account type comes from the site user whose login
                                    ' matches the member: "AD Group" for a domain group, "User"
                                    ' otherwise. When no site user matches, the value is left as
                                    ' it was.
                                    userQuery = From siteUser As SPUser In web.SiteUsers Where siteUser.LoginName = roleAssignment.Member.LoginName Select siteUser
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
                                ' The user information list is scanned item by item for every role
                                ' assignment, so cost grows with the number of assignments times
                                ' the number of users. Only the first item whose Title equals the
                                ' member's display name is used, and its Name field becomes the
                                ' login compared below.
                                itemQuery = From infoItem As SPListItem In infoItems Where CStr(infoItem(titleFieldId)) = roleAssignment.Member.Name Select infoItem
                                actualLogin = ""
                                For Each matchedItem As SPListItem In itemQuery
                                    actualLogin = matchedItem(nameFieldId).ToString()
                                    Exit For
                                Next
                                ' One row is written per permission level. A member with no levels
                                ' still gets a single row with Description and Permission Levels
                                ' left empty, so the member stays visible in the report.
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
                                        ' The member is credited as the source unless the
                                        ' requested account equals the looked-up login, ignoring
                                        ' case. For example, a level reached through the group
                                        ' "Site Members" is recorded as "Site Members", while one
                                        ' held by the account's own login is recorded as "Given
                                        ' directly". If no info item matched, actualLogin stays
                                        ' empty and the member name is used.
                                        permissionRow("Permission inherited from") = IIf(String.Equals(userOrGroup, actualLogin, StringComparison.InvariantCultureIgnoreCase), "Given directly", roleAssignment.Member.Name)
                                        permissionRow("Description") = assignmentBindings.Item(bindingIndex).Description
                                        permissionRow("Permission Levels") = assignmentBindings.Item(bindingIndex).Name
                                        permissionRow("Account Type") = accountType
                                        _reportTable.Rows.Add(permissionRow)
                                        If Not permissionRow Is Nothing Then
                                            permissionRow = Nothing
                                        End If
                                        ' Each row is saved as soon as it is added, and then the
                                        ' table is cleared so it never holds more than one row.
                                        ' Update must run before Clear or the row is lost. Clear
                                        ' drops rows without marking them deleted, so the next
                                        ' Update sends no DELETE for rows already written.
                                        _reportAdapter.Update(_reportTable)
                                        _reportTable.Rows.Clear()
                                    Next
                                Else
                                    emptyRow = Nothing
                                    emptyRow = _reportTable.NewRow
                                    emptyRow("Web URL") = web.Url
                                    emptyRow("Web Title") = web.Title
                                    emptyRow("List Title") = list.Title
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
            ' The same SPQuery is passed down, and each pass sets its Folder before the query
            ' runs.
            If folder.SubFolders.Count > 0 Then
                WriteFolderPermissions(folder.SubFolders, query, userOrGroup, list, web)
            End If
        Next
    End Sub


    ''' <summary>
    ''' List-level counterpart of the folder walk. It applies the same group-first rule, with the
    ''' effective-permissions fallback, to the list's own role assignments. displayName, when given,
    ''' replaces userOrGroup in the User/Group column of rows that carry a permission level. Any
    ''' error is logged and ends the call.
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
            ' Nothing is written when the web is missing or its URL fails the validity check.
            If Not web Is Nothing AndAlso CommonFunctions2.IsValidUrl(web.Url, _checkWebFlag, False, Nothing) Then
                permInfo = Nothing
                accountType = ""
                groupQuery = From grp As SPGroup In web.Groups Where grp.Name = userOrGroup Select grp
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
                If String.IsNullOrEmpty(displayName) = True Then
                    If userOrGroup <> "" Then
                        displayName = userOrGroup
                    End If
                End If

                permInfoRead = False

                If breakInheritance = True Then
                    Try
                        ' An empty account name skips the lookup. permInfo stays Nothing, the
                        ' count stays zero and no rows are written.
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
                            For assignmentIndex = startIndex To assignmentCount - 1
                                Dim roleAssignment As SPRoleAssignment = permInfo.RoleAssignments.Item(assignmentIndex)
                                assignmentBindings = roleAssignment.RoleDefinitionBindings
                                bindingCount = assignmentBindings.Count
                                'Get Account Type
                                accountType = String.Empty
                                Try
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
                                        _reportAdapter.Update(_reportTable)
                                        _reportTable.Rows.Clear()
                                    Next
                                Else
                                    emptyRow = Nothing
                                    emptyRow = _reportTable.NewRow
                                    emptyRow("Web URL") = web.Url
                                    emptyRow("Web Title") = web.Title
                                    emptyRow("List Title") = list.Title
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
    ''' Writes and saves a single row for a group binding. With isUserRow True the User/Group,
    ''' Description and inherited-from columns are left empty. With isItemRow True, item must not be
    ''' Nothing. Both callers pass memberName only when it equals the group name, so their rows
    ''' always read "Given directly".
    ''' </summary>
    Private Sub AddPermissionRow(ByVal web As SPWeb, ByVal list As SPList, ByVal description As String, ByVal accountType As String, ByVal permissionLevel As String, ByVal siteGroup As SPGroup, ByVal memberName As String, Optional ByVal isUserRow As Boolean = False, Optional ByVal extraInfo As String = "", Optional ByVal isItemRow As Boolean = False, Optional ByVal item As SPListItem = Nothing)
        ' The handler ends with Resume Next, so a failing step is logged and skipped and execution
        ' continues with the following statement. The row is still added and saved with the failed
        ' column left empty.
        On Error GoTo myError
        Dim permissionRow As DataRow
        permissionRow = _reportTable.NewRow
        permissionRow("Web URL") = web.Url
        permissionRow("Web Title") = web.Title
        permissionRow("List Name") = list.Title
        If isUserRow <> True Then
            permissionRow("User/Group") = siteGroup.Name
            permissionRow("Description") = description
            permissionRow("Permission inherited from") = IIf(String.Equals(siteGroup.Name, memberName), "Given directly", memberName)
        End If
        If isItemRow = True Then
            permissionRow("Item URL") = item.Url
            permissionRow("Item Name") = item.Name
            permissionRow("Item Type") = item.ContentType.Name

        End If

        permissionRow("Account Type") = accountType
        permissionRow("Permission levels") = permissionLevel
        _reportTable.Rows.Add(permissionRow)
        If Not permissionRow Is Nothing Then
            permissionRow = Nothing
        End If
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()
        Exit Sub
myError:
        'Logging
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "AddListPermissionsToDatatable()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub
    ''' <summary>
    ''' The per-list step of the effective-permissions reports, from 007's EnumerateLists2: every
    ''' user of the site collection, or the users and groups named in _permissionTargets.
    ''' </summary>
    Private Sub WriteListEffectivePermissions(ByVal oWeb As SPWeb, ByVal oList As SPList)
        If String.Equals(_permissionTargets, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
            WriteListUserPermissions(oList, oWeb, _siteUserInfoList)
        ElseIf _permissionTargets.Contains(";") Then
            Dim arrUsers() As String = Split(_permissionTargets, ";")
            For intUsers = 0 To UBound(arrUsers)
                If _reportLabel = "Effective Permissions of lists" Then
                    WriteListPermissions(oWeb, oList, arrUsers(intUsers), "")
                ElseIf _reportLabel = "Effective Permissions of list items" Then
                    WriteItemEffectivePermissionsInfoIntoDB2(oWeb, oList, arrUsers(intUsers), "")
                End If
            Next
        Else
            If _reportLabel = "Effective Permissions of lists" Then
                WriteListPermissions(oWeb, oList, _permissionTargets, "")
            ElseIf _reportLabel = "Effective Permissions of list items" Then
                WriteItemEffectivePermissionsInfoIntoDB2(oWeb, oList, _permissionTargets, "")
            End If
        End If
    End Sub

#Region "List Item Metadata"
    ''' <summary>
    ''' Every failing statement is skipped without logging. _reportScope 3 writes metadata for a
    ''' single list, by view or by content type. Any other value enumerates all lists of _web. _web
    ''' is disposed at the end, so it must not be used after this call.
    ''' </summary>
    Private Sub GenerateListItemMetadata()
        On Error Resume Next
        Dim objSiteReportData As Object
        Dim objSiteCollection As SPWebCollection = New SPSite(_siteUrl).AllWebs()
        objSiteReportData = CType(objSiteCollection, IEnumerable(Of SPWeb)).Where(New Func(Of SPWeb, Boolean)(AddressOf IsRootWeb)).Select(New Func(Of SPWeb, SPWeb)(AddressOf ReturnWeb))

        If Not objSiteReportData Is Nothing Then
            Dim objSPSite As SPWeb
            ' _currentWeb is left as the last web the filter returns. When none match, it keeps
            ' its previous value.
            For Each objSPSite In objSiteReportData
                _currentWeb = objSPSite
            Next
        End If
        If _reportScope = 3 Then
            If CheckNullOrEmptyListview() Then
                Exit Sub
            End If
            Dim dtColumns As New System.Collections.Generic.List(Of String)(3)
            Dim listMetadataType As String = ""
            Dim objViewFields As SPViewFieldCollection = Nothing
            For Each objView As SPView In _list.Views
                ' The view title is matched case-insensitively, and the last match wins.
                ' _contentTypeName is replaced with the view's own title so the later lookup by
                ' title finds it.
                If String.Equals(objView.Title, _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                    objViewFields = objView.ViewFields
                    _contentTypeName = objView.Title
                End If
            Next
            ' The view report needs a matching view and ReportName "View". The content type report
            ' runs only when no view matched and ReportName is not "View". A matching view with
            ' any other ReportName writes nothing.
            If Not objViewFields Is Nothing And String.Equals(ReportName, "View") Then
                WriteListViewMetadata(_web, _list, objViewFields)
            ElseIf objViewFields Is Nothing And Not String.Equals(ReportName, "View") Then
                Dim objFields As SPFieldCollection = Nothing
                Dim objContentTypes As SPContentTypeCollection
                objContentTypes = _list.ContentTypes
                For Each objContentType As SPContentType In objContentTypes
                    ' The content type name is matched case-insensitively, and the last match
                    ' supplies the fields.
                    If String.Equals(objContentType.Name, _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                        _contentTypeName = objContentType.Name
                        objFields = objContentType.Fields
                    End If
                Next
                Dim lstFieldsTitle As New List(Of String)
                For Each objField As SPField In objFields
                    ' Hidden fields are left out, and internal names are used instead of display
                    ' names.
                    If Not objField.Hidden Then
                        lstFieldsTitle.Add(objField.InternalName)
                    End If
                Next
                ' _UIVersionString is appended once so every report carries the item version. For
                ' example, Title and Created become Title, Created, _UIVersionString.
                If Not lstFieldsTitle.Contains("_UIVersionString") Then
                    lstFieldsTitle.Add("_UIVersionString")
                End If
                WriteContentTypeMetadata(_web, _list, lstFieldsTitle)
            End If
        Else
            Dim objWebCollection As SPListCollection = _web.Lists
            EnumerateLists2(_web, objWebCollection)

            objWebCollection = Nothing
        End If
        ' _web is disposed here in every scope mode, because On Error Resume Next lets execution
        ' reach this point even after failures.
        If Not _web Is Nothing Then
            _web.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Builds the column list and a query from the view named by _contentTypeName, then hands both
    ''' to FillReportRows. A failing statement is logged and skipped.
    ''' </summary>
    Private Sub WriteListViewMetadata(ByVal objWeb As SPWeb, ByVal objList As SPList, Optional ByVal objViewFields As SPViewFieldCollection = Nothing)
        On Error GoTo ErrLine
        If CheckNullOrEmptyListview() Then
            Exit Sub
        End If
        Dim strViewColumn As String
        strViewColumn = _contentTypeName
        Dim strColumnName As String
        Dim ViewFields As New List(Of String)()
        Dim lstFields As New List(Of String)()
        strColumnName = ""
        Dim intStartValue As Integer = 0
        Dim i As Integer
        Dim objView As SPView
        Dim objQuery As SPQuery
        Dim strViewFields As String
        Dim strViewScope As String
        ' ViewFields keeps the view's column order. strColumnName joins the same names with a
        ' trailing pipe, for example "Title|Modified|".
        For i = intStartValue To objViewFields.Count - 1
            strColumnName = strColumnName & objViewFields(i) & "|"
            ViewFields.Add(objViewFields(i))
        Next
        ' The version column is added only if the view lacks it, so it never appears twice.
        If Not ViewFields.Contains("_UIVersionString") Then
            ViewFields.Add("_UIVersionString")
        End If
        ' This looks the view up by title, which relies on _contentTypeName carrying the exact
        ' title set in GenerateReport2.
        objView = _list.Views(_contentTypeName)
        strViewFields = "<View><Query>"
        strViewScope = ""
        ' The view's inner query is wrapped into a full view element. For example,
        ' "<OrderBy>…</OrderBy>" becomes "<View><Query><OrderBy>…</OrderBy></Query></View>".
        Dim Xmlquery As String = strViewFields & objView.Query & "</Query></View>"
        strViewScope = objView.Scope.ToString
        objQuery = New Microsoft.SharePoint.SPQuery()
        objQuery.Query = Xmlquery
        ' The view's scope name, such as "Recursive", is passed as the view attributes so items
        ' are read with the view's scope.
        objQuery.ViewAttributes = strViewScope
        objQuery.ViewXml = Xmlquery
        FillReportRows(objList, objView, ViewFields, lstFields, objQuery)
        Exit Sub
ErrLine:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListMetadataInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row per item of the chosen content type found by a recursive query over spList.
    ''' It then writes that item's version history and passes the root folder's subfolders on for
    ''' export.
    ''' </summary>
    Private Sub WriteContentTypeMetadata(ByVal spWeb As SPWeb, ByVal spList As SPList, ByVal oFieldList As List(Of String))
        ' Errors do not stop the loop. intCellResult selects which errors go unlogged, and
        ' execution resumes at the statement after the failing one.
        On Error GoTo ErrHandler
        Dim intCell, intCellResult As Integer
        Dim oSPQuery As SPQuery = New SPQuery()
        Dim spSubFolders As SPFolderCollection = spList.RootFolder.SubFolders
        Dim baseType = spList.BaseType
        ' Recursive scope returns items inside folders as well as at the list root.
        oSPQuery.ViewAttributes = "Scope=""Recursive"""
        oSPQuery.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
        oSPQuery.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
        Dim checkinComments As String = ""
        Dim spListItems As SPListItemCollection = spList.GetItems(oSPQuery)
        If Not spListItems Is Nothing Then
            Dim spListItem As Microsoft.SharePoint.SPListItem = Nothing
            Dim backgroundThreadCreatedInfo = False
            For Each spLstItem As SPListItem In spListItems
                If (ShouldCancelCollection()) Then
                    Exit For
                End If
                Dim oDataRow As DataRow = _reportTable.NewRow
                Dim iCount As Integer = 6
                ' Items of any other content type get no row.
                If String.Equals(spLstItem.GetFormattedValue("ContentType"), _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                    'Folder or item
                    checkinComments = ""
                    oDataRow("Web URL") = _web.Url
                    oDataRow("Web Title") = _web.Title
                    oDataRow("List URL") = _list.RootFolder.ServerRelativeUrl
                    oDataRow("List Name") = _list.Title
                    oDataRow("Item URL") = spLstItem.Url
                    oDataRow("Item Name") = spLstItem.Name
                    For Each strFieldName As String In oFieldList
                        Dim strFieldId As String = GetFieldDisplayName(strFieldName, spList)
                        Dim spFieldType As SPFieldType = spLstItem.Fields(strFieldId).Type
                        Dim spField As SPField = spLstItem.Fields(strFieldId)
                        ' Date time should consider from data and time zone aspects of farm and user (sep-18-2013)
                        intCellResult = 0
                        checkinComments = ""
                        ' The count of related items equals the number of "}" characters.
                        ' Splitting "{a},{b}" on "}" gives three pieces, so the result is "2
                        ' related items". A count of 0 or 1 uses the singular form, for example "0
                        ' related item".
                        If strFieldName = "RelatedItems" AndAlso spFieldType = SPFieldType.Invalid Then
                            Dim hashKeyTitle As Object = spLstItem(strFieldName)
                            If hashKeyTitle.Contains("[") AndAlso hashKeyTitle.Contains("]") Then
                                hashKeyTitle = hashKeyTitle.TrimStart("[, ")
                                hashKeyTitle = hashKeyTitle.TrimEnd("], ")
                            End If
                            Dim resutl As Integer = 0
                            Dim temArr As String() = Nothing
                            checkinComments = hashKeyTitle.ToString()
                            If Not String.IsNullOrEmpty(checkinComments) Then
                                If checkinComments.Contains("}") Then
                                    temArr = checkinComments.Split(New Char() {"}"c})
                                    If temArr.Count <= 0 Then
                                        resutl = 0
                                    Else
                                        resutl = temArr.Count - 1
                                    End If
                                End If
                            Else
                                resutl = 0
                            End If
                            checkinComments = IIf(resutl <= 1, resutl.ToString & " related item", resutl.ToString & " related items")
                        Else
                            checkinComments = spLstItem(strFieldName).ToString()
                        End If
                        intCellResult = 1
                        If checkinComments <> "" Then
                            checkinComments = FormatFieldValue(strFieldName, checkinComments, spFieldType, spField, spLstItem)
                            'add on 21-02-2015 for manage value from name
                            checkinComments = FormatColumnValue(strFieldName, checkinComments, spLstItem)
                            If spFieldType = SPFieldType.DateTime Then
                                ' Text that does not parse as a date is written as formatted,
                                ' without the DateOnly trimming.
                                If IsDate(checkinComments) Then
                                    Dim objDateTime As DateTime = DateTime.Parse(checkinComments)
                                    checkinComments = objDateTime.ToString()
                                    Dim xmlDoc1 As XmlDocument = New XmlDocument()
                                    xmlDoc1.LoadXml(spLstItem.Fields(strFieldId).SchemaXml)
                                    Dim xmlDoc As XmlDocument = New XmlDocument()
                                    xmlDoc.LoadXml(xmlDoc1.InnerXml)
                                    intCellResult = 2
                                    If xmlDoc("Field").Attributes("Format").InnerText <> "" Then
                                        Dim strxmlfield As String
                                        strxmlfield = xmlDoc("Field").Attributes("Format").InnerText
                                        'date like 3/1/2014 4:16:00 PM
                                        Select Case strxmlfield
                                            Case "DateOnly"
                                                If (checkinComments.Contains(" ")) Then
                                                    checkinComments = checkinComments.Substring(0, checkinComments.IndexOf(" "))
                                                End If
                                            Case Else
                                                checkinComments = checkinComments
                                        End Select
                                        strxmlfield = ""
                                    End If
                                End If
                                intCell = 3
                            End If
                        End If
                        ' For folders, empty child-count fields are filled from the folder object
                        ' itself.
                        If checkinComments = "" And strFieldName = "ItemChildCount" And _contentTypeName = "Folder" Then
                            checkinComments = spLstItem.Folder.ItemCount
                        ElseIf checkinComments = "" And strFieldName = "FolderChildCount" And _contentTypeName = "Folder" Then
                            checkinComments = spLstItem.Folder.SubFolders.Count
                        End If
                        oDataRow(iCount) = checkinComments
                        checkinComments = ""
                        iCount = iCount + 1
                    Next
                    _reportTable.Rows.Add(oDataRow)
                    If Not oDataRow Is Nothing Then
                        oDataRow = Nothing
                    End If
                    ' The row is saved immediately, before the versions are written, so it
                    ' precedes its version rows in the table.
                    _reportAdapter.Update(_reportTable)
                    ' The progress message is shown once per list, not once per item.
                    If backgroundThreadCreatedInfo = False Then
                        ReportProgress("Retrieving Content Type information for '" & spList.Title & "' in '" & spLstItem.Name & "'", 0)
                        backgroundThreadCreatedInfo = True
                    End If
                    _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName, _connection)
                    _reportAdapter.SelectCommand.Connection = _connection
                    Dim itemVersionCollection As SPListItemVersionCollection = spLstItem.Versions
                    If Not itemVersionCollection Is Nothing Then
                        ' Version history is written only when the item has at least one version.
                        If itemVersionCollection.Count <> 0 Then
                            GetVersionHistoryDetails2(itemVersionCollection, spLstItem, oFieldList, spList)
                        End If
                    End If
                End If
            Next
            If spSubFolders.Folder.SubFolders.Count > 0 Then
                ExportFolderItems(spSubFolders.Folder.SubFolders, oSPQuery, spList, oFieldList)
            End If
        End If
        Exit Sub
ErrHandler:
        ' Error 91 at stages 0 and 2 and error 13 (type mismatch) at stage 1 are not logged. In
        ' each case the field keeps whatever value it had reached.
        If intCellResult = 0 Then
            If Err.Number = 91 Then
                checkinComments = checkinComments
            End If
        ElseIf intCellResult = 1 Then
            If Err.Number = 13 Then
                checkinComments = checkinComments
            End If
        ElseIf intCellResult = 2 Then
            If Err.Number = 91 Then
                checkinComments = checkinComments
            End If
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListContentTypeMetadataInformationIntoDB()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        End If
        Resume Next
    End Sub
#End Region

End Class
