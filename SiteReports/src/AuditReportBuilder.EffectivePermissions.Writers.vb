' Writers moved out of AuditReportBuilder.EffectivePermissions.vb (Effective Permissions of lists and list items).
' SiteUsageReports builds them into its AuditReportGenerator; SiteReports' copy of the class is not built.
Partial Public Class AuditReportGenerator

    ''' <summary>
    ''' Performs all the processes involved in exporting SharePoint permissions
    ''' </summary>
    ''' <param name="webClass">web object for which we are processing</param>
    ''' <param name="listClass">list object from which we are processing</param>
    ''' <param name="user">End user or group whose permissions are read</param>
    ''' <remarks></remarks>
    Private Sub ProcessWebPermissions(ByVal webClass As SPWeb, ByVal listClass As SPList, ByVal user As String)
        ' A failing statement here ends the processing of this web and is written to the
        ' error log.
        Try
        'Setting initial value that represents the ListCollection specified user
        _listTemplateNames = "All"
        ' _scopeMode 3 reports the named target or targets against the given list. Every other
        ' mode walks all lists of webClass through EnumerateLists2.
        If _scopeMode = 3 Then
            ' This choice reports every entry of the root web's site user information list instead
            ' of named targets.
            If String.Equals(user, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
                ' The Using block disposes the site collection. Each SPWeb from AllWebs is opened
                ' separately, so each one is disposed after its IsRootWeb check.
                Using allUsersSite As New SPSite(_siteCollectionUrl)
                Dim webCollection As SPWebCollection = allUsersSite.AllWebs
                Dim webobj As SPWeb
                For Each webobj In webCollection
                    If webobj.IsRootWeb Then
                        _siteUserInfoList = webobj.SiteUserInfoList
                        ' Only the root web reaches this call, so the list is processed once for
                        ' the whole user information list.
                        WriteListUserPermissions(listClass, webClass, _siteUserInfoList)
                    End If
                    webobj.Dispose()
                Next
                End Using
            Else
                ' This path opens _siteUrl rather than _siteCollectionUrl. It needs the root web
                ' only for its SiteUserInfoList.
                Using RootSPsite As New SPSite(_siteUrl)
                Dim rootWebobj As SPWeb = Nothing
                'To read user name for all users
                For Each webobj As SPWeb In RootSPsite.AllWebs
                    If webobj.IsRootWeb Then
                        _siteUserInfoList = webobj.SiteUserInfoList
                        rootWebobj = webobj
                        ' Leaving the loop here skips the Dispose below it, so the root web stays
                        ' open while _siteUserInfoList is read by the writers. It is disposed
                        ' after them.
                        Exit For
                    End If
                    webobj.Dispose()
                Next
                ' _permissionTargets holds one or more names separated by semicolons. For example,
                ' "a;b" splits into two names, each reported in turn with an empty display name,
                ' so the writer shows the name itself.
                If _permissionTargets.Contains(";") Then
                    Dim targets() As String
                    targets = Split(_permissionTargets, ";")
                    For intI As Integer = 0 To UBound(targets)
                        ' _reportLabel picks between list-level and item-level output. Any other
                        ' label writes nothing for the target.
                        If _reportLabel = "Effective Permissions of lists" Then
                            'Write permissions on the list
                            WriteListPermissions(webClass, listClass, targets(intI), "")
                        ElseIf _reportLabel = "Effective Permissions of list items" Then
                            'Write permissions on the items
                            WriteItemEffectivePermissionsInfoIntoDB2(webClass, listClass, targets(intI), "")
                        End If
                    Next
                Else
                    ' A single target without a semicolon follows the same label rule as each
                    ' entry of a split list.
                    If _reportLabel = "Effective Permissions of lists" Then
                        'Write permissions on the list
                        WriteListPermissions(webClass, listClass, _permissionTargets, "")
                    ElseIf _reportLabel = "Effective Permissions of list items" Then
                        'Write permissions on the items
                        WriteItemEffectivePermissionsInfoIntoDB2(webClass, listClass, _permissionTargets, "")
                    End If
                End If
                ' This disposes the root web kept open by the Exit For above. The Using block then
                ' disposes the site.
                If Not rootWebobj Is Nothing Then rootWebobj.Dispose()
                End Using
            End If
        Else
            ' This path handles every scope mode except 3. It covers every list of the web,
            ' whether a list or a library.
            RecordFeedback("Retrieving details from '" & webClass.Title & "'", FeedbackType.Say)
            ' The datasource is the list collection, irrespective of lists or libraries,
            ' because a library is also a List.
            Dim splistColl As SPListCollection
            splistColl = webClass.Lists

            Dim splistRoot As SPWeb = Nothing
            ' The site is opened only to find its root web, whose user information list
            ' EnumerateLists2 needs.
            Using rootSite As New SPSite(_siteUrl)
            Dim Allroots As SPWebCollection = rootSite.AllWebs
            Dim SPWebobj As SPWeb
            For Each SPWebobj In Allroots
                If Not SPWebobj Is Nothing Then
                    ' Only the root web is passed to EnumerateLists2. After that call returns, the
                    ' same object is disposed by the line below, along with every other web.
                    If SPWebobj.IsRootWeb Then
                        splistRoot = SPWebobj
                        _siteUserInfoList = SPWebobj.SiteUserInfoList
                        'Write the permissions information of the lists of the current web
                        EnumerateLists2(webClass, splistColl, splistRoot, _siteUserInfoList)
                    End If
                    SPWebobj.Dispose()
                End If
            Next
            End Using
            ' The collection is dropped once every list of the web has been processed.
            splistColl = Nothing
        End If
        Catch ex As Exception
            'Write Error message into error log file in case of error happened
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "ProcessWebPermissions()", ex.Message)
        End Try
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
        ' The variables declared below receive the server settings for each AD group. Only the AD
        ' server values among them are read afterwards.
        Dim titleFieldId As Guid
        Dim spFieldColl As SPFieldCollection
        Dim splistItemColl As SPListItemCollection
        Dim objDomainGroups As Object
        Dim objItem As SPListItem
        Dim strADServerConnectOption As String
        Dim strADServerName As String
        Dim strADServerPassword As String
        Dim strADServerUserName As String
        Dim strGroupLogin As String
        Dim ADMemberCollection As List(Of String)
        Dim xmlDoc As System.Xml.XmlDocument
        Dim strUserName As String
        Dim sqlServerName As String
        Dim sqlAuthenticationMode As String
        Dim sqlUserName As String
        Dim sqlPassword As String
        Dim exportPath As String
        Dim exportFormat As String
        Dim daysSinceDatabaseLastTruncation As Integer
        Dim lastTruncationDate As Date
        Dim isTruncationDisabled As Boolean
        Dim smtpServerName As String
        Dim emailSenderAddress As String
        Dim publishPath As String
        Dim publishFormat As String
        Dim publishOption As String
        Dim dtMembers As DataTable
        Try
            ' A missing user information list makes the method return without writing anything.
            If Not userInfoList Is Nothing Then
                splistItemColl = userInfoList.Items
                spFieldColl = userInfoList.Fields
                ' The value of the field with internal name Name is what is passed on as the user
                ' or group name. The item's DisplayName is what is written into the report.
                titleFieldId = spFieldColl.GetFieldByInternalName("Name").Id

                For Each objItem In splistItemColl
                    ' The cancel check runs before each user. Exiting here also skips the AD group
                    ' pass below.
                    If IfPressedCancel() Then Exit Sub

                    ' Each entry goes to the list-level or item-level writer according to
                    ' _reportLabel. Other labels only loop.
                    If _reportLabel = "Effective Permissions of lists" Then
                        RecordFeedback("Retrieving " + _reportLabel + " information from '" & _
                            IIf(Not (webClass.Title.ToString() = ""), webClass.Title, webClass.Url) & "' for the user '" & _
                            objItem(titleFieldId).ToString() & "' in the list '" & _
                            listClass.Title & "'", FeedbackType.Say)
                        WriteListPermissions(webClass, listClass, objItem(titleFieldId).ToString(), objItem.DisplayName)
                    ElseIf _reportLabel = "Effective Permissions of list items" Then
                        RecordFeedback("Retrieving " + _reportLabel + " information from '" & _
                            IIf(Not (webClass.Title.ToString() = ""), webClass.Title, webClass.Url) & "' for the user '" & _
                            objItem(titleFieldId).ToString() & "' in the list '" & _
                            listClass.Title & "'", FeedbackType.Say)
                        WriteItemEffectivePermissionsInfoIntoDB2(webClass, listClass, objItem(titleFieldId).ToString(), objItem.DisplayName)
                    End If
                Next
                splistItemColl = Nothing

                'AD groups added to the site
                objDomainGroups = (From usr As SPUser In webClass.SiteUsers
                                   Where usr.IsDomainGroup
                                   Select usr.LoginName)

                ' Every AD group login reloads the server settings and is expanded on its own.
                For Each strGroupLogin In objDomainGroups
                    strADServerName = ""
                    strADServerConnectOption = ""
                    strADServerUserName = ""
                    strADServerPassword = ""
                    Dim settingsFilePath As String = ""
                    sqlServerName = ""
                    sqlAuthenticationMode = ""
                    sqlUserName = ""
                    sqlPassword = ""
                    exportPath = ""
                    exportFormat = ""
                    ' These values are reset before every settings read, so nothing from the
                    ' previous group's read is reused.
                    daysSinceDatabaseLastTruncation = 2
                    lastTruncationDate = DateTime.MinValue
                    isTruncationDisabled = False
                    smtpServerName = ""
                    emailSenderAddress = ""
                    publishPath = ""
                    publishFormat = ""
                    publishOption = ""

                    ' Of what this call fills in, only the AD server name, connect option, user
                    ' name and password are used further down.
                    Pelvera.PELMEDOR.Common.GetServerSettingsfromXML(settingsFilePath, sqlServerName, sqlAuthenticationMode, sqlUserName, sqlPassword, exportPath, exportFormat, strADServerName, strADServerConnectOption, strADServerUserName, strADServerPassword, daysSinceDatabaseLastTruncation, lastTruncationDate, isTruncationDisabled, smtpServerName, emailSenderAddress, publishPath, publishFormat, publishOption)

                    ' With this option the stored credentials are blanked, so none are passed to
                    ' the directory calls.
                    If (strADServerConnectOption = "Use currently logged on user") Then
                        strADServerUserName = ""
                        strADServerPassword = ""
                    End If

                    'Checks for pressing cancel button.
                    If IfPressedCancel() Then Exit Sub

                    ' With no AD server name configured, the group is neither expanded nor
                    ' reported.
                    If Not (strADServerName = "") Then
                        xmlDoc = New System.Xml.XmlDocument()
                        ' This is a second cancel check, through _cancelMonitor. CancelProcess is
                        ' called before leaving the method.
                        If _cancelMonitor.IsCancelRequested Then
                            _cancelMonitor.CancelProcess()
                            Exit Sub
                        End If

                        ' Each group gets a fresh member list that starts with the group's own
                        ' login. The group is therefore reported even when the naming context
                        ' check fails or the traversal adds nothing.
                        ADMemberCollection = New List(Of String)
                        If ADMemberCollection.Contains(strGroupLogin) = False Then
                            ADMemberCollection.Add(strGroupLogin)
                        End If

                        'Building directory service naming context based
                        'on the NetBIOSName provided by user instead of type of the domain
                        If Pelvera.PELMEDOR.Common.IsDirectoryServiceNamingContextValid(strADServerName, strADServerUserName, strADServerPassword, "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser") Then
                            'function to traverse and get the memberlist inside the AD group
                            dtMembers = Nothing
                            ' The member list is handed to the traversal, so any names it gathers
                            ' are processed by the loop below together with the group login.
                            Pelvera.PELMEDOR.Common.GetADGroupMembersTraversal(strADServerName, strADServerUserName, strADServerPassword, strGroupLogin, "", ADMemberCollection, False, dtMembers, False)
                        End If

                        ' Each group or member name is reported with an empty display name, so the
                        ' item writer falls back to the name itself.
                        For Each strUserName In ADMemberCollection
                            RecordFeedback("Retrieving " + _reportLabel + " information from '" & _
                                IIf(Not (webClass.Title.ToString() = ""), webClass.Title, webClass.Url) & "' for the user '" & strUserName & "'", FeedbackType.Say)

                            If _reportLabel = "Effective Permissions of lists" Then
                                WriteListPermissions(webClass, listClass, strUserName, "")
                            ElseIf _reportLabel = "Effective Permissions of list items" Then
                                WriteItemEffectivePermissionsInfoIntoDB2(webClass, listClass, strUserName, "")
                            End If
                        Next
                    End If
                Next
                ' This releases the deferred query once every domain group has been processed.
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
        ' These declarations serve the two passes below: one for SharePoint groups matching the
        ' name, one for the name as a user.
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

            ' IsUser stays True unless at least one item binding for a matching SharePoint group
            ' is written. Only then is the user pass skipped.
            IsUser = True
            ' When no display name is given, the user or group name is written as the User/Group
            ' value.
            If String.IsNullOrEmpty(strdisplayname) AndAlso (Not strUserOrGRoupName = "") Then
                strdisplayname = strUserOrGRoupName
            End If

            '--------------------------------------------------------------------
            'To get the total item count in a SharePoint list
            SPQuerys = New SPQuery

            ' This is the property that allows a query to extend its scope, hence the file column is returned
            SPQuerys.ViewAttributes = "Scope=""RecursiveAll"""
            ' RecursiveAll returns both folders and items from every subfolder, sorted by
            ' FileLeafRef.
            SPQuerys.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            SPQuerys.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"

            ' A cancel here ends the method before any rows are written or folders are processed.
            If IfPressedCancel() Then Exit Sub

            ' The deferred query picks the groups of webClass whose LoginName equals the given
            ' name. Usually there is none or one.
            For Each objSharePointGroup In objGroups
                ' GetItems is called once for the count and again for the loop, so the query runs
                ' twice for each matching group.
                If (listClass.GetItems(SPQuerys).Count > 0) Then
                    For Each listItem As SPListItem In listClass.GetItems(SPQuerys)

                        AssignmentCollection = listItem.RoleAssignments
                        'Check whether the item has its own permission or inherits from list or web
                        If AssignmentCollection.Count = Nothing Then
                            Continue For
                        End If
                        For Each objRoleAssignment In AssignmentCollection
                            ' A group matches an assignment when its Name equals the text of the
                            ' assignment's member.
                            If (objSharePointGroup.Name.ToString = objRoleAssignment.Member.ToString) Then
                                ColBindings = objRoleAssignment.RoleDefinitionBindings
                                For Each objRoleDefinition In ColBindings
                                    Dim rolesAssigned As String = ""
                                    rolesAssigned = objRoleDefinition.Name.ToString()
                                    IsUser = False
                                    ' AddPermissionRow is called once for each permission level
                                    ' bound to the group on this item.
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

                For Each listItem As SPListItem In listClass.GetItems(SPQuerys)

                    'Retrieve the effective permissions of the user on the item
                    itemeffectivepermission = listItem.GetUserEffectivePermissionInfo(strUserOrGRoupName)

                    RecordFeedback("Retrieving " + _reportLabel + " information from '" &
                                       IIf(Not (webClass.Title.ToString() = ""), webClass.Title, webClass.Url) & "' for the user '" & _
                                       strUserOrGRoupName & "' in the list '" & _
                                       listClass.Title & "' for the item '" & _
                                       listItem.Name & "'", FeedbackType.Say)

                    ' If reading the role assignment count fails, IsAdUser becomes False and the
                    ' item writes no rows.
                    Try
                        If Not itemeffectivepermission Is Nothing Then
                            NoOfItems = itemeffectivepermission.RoleAssignments.Count
                        End If
                        IsAdUser = True
                    Catch ex As Exception
                        IsAdUser = False
                    End Try

                    If (IsAdUser = True) Then

                        If Not NoOfItems = 0 Then
                            SPUsrColl = webClass.SiteUsers

                            roleassiegnmentoftheitem = New List(Of String)

                            ' There is one pass per role assignment in the effective permission
                            ' info. The member may be the user or a group through which the user
                            ' holds rights.
                            For intI As Integer = 0 To NoOfItems - 1
                                Dim objEffectiveAssignment As SPRoleAssignment
                                Dim userNameFieldId As Guid
                                objEffectiveAssignment = itemeffectivepermission.RoleAssignments(intI)

                                itemBindings = objEffectiveAssignment.RoleDefinitionBindings
                                NoOfColbindingsitem = itemBindings.Count
                                itempermissioninherited = String.Empty

                                Try
                                    ' The account type comes from the site user whose login equals
                                    ' the member's login. If none matches, strUserType keeps the
                                    ' value set for an earlier assignment, or "" at first.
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
                                ' The Name field supplies the value compared with the requested
                                ' name. The Title field is matched against the member's Name to
                                ' find the user information item.
                                titleFieldId = spFieldColl.GetFieldByInternalName("Name").Id
                                splistItemColl = _siteUserInfoList.Items
                                userNameFieldId = spFieldColl.GetFieldByInternalName("Title").Id
                                ' The deferred query finds user information items whose Title
                                ' equals the assignment member's Name. Only the first match is
                                ' read below.
                                objUserItems = (From objAdduser As SPListItem In splistItemColl
                                                Where CStr(objAdduser(userNameFieldId)) = objEffectiveAssignment.Member.Name
                                                Select objAdduser)

                                ' strusername stays "" when no item matches, for example when the
                                ' member is a group. In that case the member's name is shown as
                                ' the source of the permission.
                                strusername = ""
                                For Each item As SPListItem In objUserItems
                                    strusername = item(titleFieldId).ToString
                                    Exit For
                                Next

                                ' Each permission level gets its own row. An assignment with no
                                ' bindings still gets one row, with Description and Permission
                                ' Levels left unset.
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

                                        ' When the requested name equals the Name value found for
                                        ' the member, ignoring case, the row reads "Given
                                        ' directly". Otherwise the member's name, such as a group
                                        ' that contains the user, is written.
                                        objNewRow("Permission inherited from") = IIf(String.Equals(strUserOrGRoupName, strusername, StringComparison.InvariantCultureIgnoreCase), "Given directly", objEffectiveAssignment.Member.Name)
                                        objNewRow("Description") = itemBindings(intJ).Description
                                        objNewRow("Permission Levels") = itemBindings(intJ).Name
                                        objNewRow("Account Type") = strUserType
                                        _reportTable.Rows.Add(objNewRow)
                                        If (Not objNewRow Is Nothing) Then
                                            objNewRow = Nothing
                                        End If
                                        ' Each row is written as soon as it is built. Clearing the
                                        ' table afterwards only removes it from memory, so the
                                        ' next Update sends just the new row and the cleared row
                                        ' is not sent as a deletion.
                                        _reportAdapter.Update(_reportTable)
                                        _reportTable.Rows.Clear()

                                    Next
                                Else
                                    ' This row leaves Description and Permission Levels unset
                                    ' because the assignment has no permission levels.
                                    objBlankRow = Nothing
                                    objBlankRow = _reportTable.NewRow()
                                    objBlankRow("Web URL") = webClass.Url
                                    objBlankRow("Web Title") = webClass.Title
                                    objBlankRow("List Name") = listClass.Title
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
                                    ' The blank row is flushed and cleared just like the rows in
                                    ' the binding loop.
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                End If

                            Next
                            ' The list is discarded after all effective assignments of the item
                            ' are written.
                            roleassiegnmentoftheitem = Nothing
                        End If

                    End If

                Next
            End If

            'Write permissions of folders
            WriteFolderPermissions(listClass.RootFolder.SubFolders, SPQuerys, strUserOrGRoupName, listClass, webClass)

        Catch ex As Exception
            ' Clearing on failure drops any row added but not yet written, so a later Update does
            ' not send it.
            _reportTable.Rows.Clear()
            'Write Error message into error log file in case of error happened
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteItemEffectivePermissionsInfoIntoDB()", Err.Number & vbTab & ex.Message & vbTab & strUserOrGRoupName & vbTab & webClass.Url)
        End Try
    End Sub


#End Region
End Class
