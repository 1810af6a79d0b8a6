' Writers moved out of SiteReportGenerator.EffectivePermissions.vb (Effective Permissions of sites).
' SiteUsageReports builds them into its SiteUsageReporter; SiteReports' copy of the class is not built.
Partial Public Class SiteUsageReporter

    ''' <summary>
    ''' Reports effective permissions for each item of webList, using the item's Name field as the
    ''' user string and its DisplayName as the label. It then expands each domain group among the
    ''' web's site users into its directory members and reports each member. A failure on one item,
    ''' group or member is logged and the loop moves on.
    ''' </summary>
    Private Sub ProcessSiteUsers(ByVal webList As SPList, ByVal web As SPWeb)
        Try
            ' Declared as Object, so the loop over it below is late-bound.
            Dim domainGroupLogins As Object = Nothing
            Dim ItemColl As SPListItemCollection = webList.Items
            Dim listFields As SPFieldCollection = webList.Fields
            ' The "Name" field Id is resolved once. If this lookup fails, the outer handler logs
            ' it and no item or group is processed.
            Dim lookupField As Guid = listFields.GetFieldByInternalName("Name").Id
            Dim listLibItem As SPListItem
            If ItemColl IsNot Nothing Then
                For Each listLibItem In ItemColl
                    Try
                        ' An empty Name value makes ToString throw. That item is logged and
                        ' skipped.
                        WriteEffectivePermissions(web, (listLibItem(lookupField)).ToString(), listLibItem.DisplayName)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "ItemEnum", ex.Message)
                    End Try
                Next
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "ItemColl nothing")
            End If
            Try
                ' The query is deferred: web.SiteUsers is read when the loop below enumerates
                ' it, outside this Try. If building the query fails, domainGroupLogins stays
                ' Nothing and the loop below throws into the outer handler.
                domainGroupLogins = (From Usr As SPUser In web.SiteUsers Where Usr.IsDomainGroup = True Select Usr.LoginName)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "User Query", ex.Message)
            End Try

            ' Each value is the login name of a site user that is a domain group.
            For Each objitem As String In domainGroupLogins
                Try
                    Dim directoryServerName As String = ""
                    Dim directoryServerConnectOption As String = "" 'Do not remove/modify.It is used in the method call
                    Dim directoryServerUserName As String = "" 'Do not remove/modify.It is used in the method call
                    Dim directoryServerPassword As String = "" 'Do not remove/modify.It is used in the method call
                    Dim settingsFilePath As String = ""
                    Dim sqlServerName As String = "" 'Do not remove/modify.It is used in the method call
                    Dim sqlAuthenticationMode As String = "" 'Do not remove/modify.It is used in the method call
                    Dim sqlUserName As String = "" 'Do not remove/modify.It is used in the method call
                    Dim sqlPassword As String = ""
                    Dim exportPath As String = ""
                    Dim exportFormat As String = ""
                    Dim daysSinceDatabaseLastTruncation As Integer = 2
                    Dim lastTruncationDate As DateTime = Nothing
                    Dim isTruncationDisabled As Boolean = False
                    Dim smtpServerName As String = ""
                    Dim emailSenderAddress As String = ""
                    Dim publishPath As String = ""
                    Dim publishFormat As String = ""
                    Dim publishOption As String = ""
                    ' Settings are read again for every group through ByRef arguments. Of the
                    ' returned values, only the directory server name, connect option, user name
                    ' and password are used below.
                    Common.GetServerSettingsfromXML(settingsFilePath, sqlServerName, sqlAuthenticationMode, sqlUserName, sqlPassword, exportPath, exportFormat, directoryServerName, directoryServerConnectOption, directoryServerUserName, directoryServerPassword, daysSinceDatabaseLastTruncation, lastTruncationDate, isTruncationDisabled, smtpServerName, emailSenderAddress, publishPath, publishFormat, publishOption)
                    ' With this option the directory calls below get an empty user name and
                    ' password.
                    If directoryServerConnectOption = "Use currently logged on user" Then
                        directoryServerUserName = ""
                        directoryServerPassword = ""
                    End If
                    ' Both cancellation checks leave the whole Sub, so the remaining groups are
                    ' skipped.
                    If IsCancelProcessing() Then Return

                    ' With no directory server configured, nothing is written for this group, not
                    ' even the group itself.
                    If directoryServerName <> "" Then
                        Dim DomainInfo As New XmlDocument
                        If CancelMonitor.IsCancelRequested Then
                            CancelMonitor.CancelProcess()
                            Exit Sub
                        End If
                        ' The list is new for each group and is seeded with the group's own login.
                        ' The group is therefore reported even when the directory lookup fails or
                        ' finds no members. The Contains test is always false on the fresh list.
                        Dim CollectionMembers As New List(Of String)
                        Try
                            If Not CollectionMembers.Contains(objitem) Then
                                CollectionMembers.Add(objitem)
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "Add to MemColl", ex.Message)
                        End Try
                        Try
                            If Common.IsDirectoryServiceNamingContextValid(directoryServerName, directoryServerUserName, directoryServerPassword, "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser") Then
                                ' The traversal receives the seeded list. Every entry in the list
                                ' afterwards is reported by the loop below.
                                Common.GetADGroupMembersTraversal(directoryServerName, directoryServerUserName, directoryServerPassword, objitem, "", CollectionMembers, False, Nothing, False)
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "call GetADMember", ex.Message)
                        End Try
                        For Each Objmember As String In CollectionMembers
                            Try
                                ' No display name is passed, so WriteEffectivePermissions labels
                                ' the row with the login itself.
                                WriteEffectivePermissions(web, Objmember)
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "Enume MemColl", ex.Message)
                            End Try
                        Next
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "DirectoryServer Nothing")
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "User Enum", ex.Message)
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", ex.Message, web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Writes permission rows for one user string on one web and, when _reportScope is 1 or 2, on
    ''' every subweb below it. It first looks for site groups whose name appears in the user string.
    ''' If such a group has role bindings on this web, one row per binding is written through
    ''' AddPermissionRow and the per-user lookup is skipped. Otherwise the method asks SharePoint
    ''' for the user's effective permissions. It writes one row per role definition binding of each
    ''' role assignment, or a single row without a level when an assignment has none.
    ''' </summary>
    Private Sub WriteEffectivePermissions(ByVal web As SPWeb, ByVal user As String, Optional ByVal Displayname As String = "")
        Dim userName As String = user
        Dim RoleDefinitionBindingCollection As SPRoleDefinitionBindingCollection
        Dim SPUserValid As Boolean, flgSPGroup As Boolean
        Dim _permInfo As SPPermissionInfo = Nothing
        Dim AccountType As String = ""
        Dim _permCount As Integer
        Dim matchingGroups As IEnumerable = Nothing
        Try
            Try
                ' Substring match, not equality: a group named "Owners" also matches the user
                ' "Team Owners". Runs of non-ASCII characters in the group name become one
                ' space before the test. A name made only of such characters reduces to an
                ' empty string and matches no user.
                matchingGroups = From sitegrp As SPGroup In web.Groups Let grpName As String = System.Text.RegularExpressions.Regex.Replace(sitegrp.Name, "[^\x00-\x7F]+", " ").Trim() Where grpName <> "" AndAlso userName.Contains(grpName) = True Select sitegrp
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", "get chkGroup", ex.Message, web.Url)
            End Try
            ' Stays True unless a group binding was written. True lets the per-user lookup below
            ' run.
            flgSPGroup = True
            If Not matchingGroups Is Nothing Then
                For Each sitegroup As SPGroup In matchingGroups
                    Try
                        Dim siteGrpPerm As SPRoleAssignmentCollection = web.RoleAssignments
                        If siteGrpPerm IsNot Nothing Then
                            ' If the group has no assignment on this web, the failure is logged
                            ' and the group is skipped.
                            Dim Permissions As SPRoleAssignment = siteGrpPerm.GetAssignmentByPrincipal(sitegroup)
                            Try
                                ' Rows are written only when the assignment's member text equals
                                ' the group name.
                                If sitegroup.Name.ToString = Permissions.Member.ToString Then
                                    RoleDefinitionBindingCollection = Permissions.RoleDefinitionBindings
                                    For Each Role As SPRoleDefinition In RoleDefinitionBindingCollection
                                        Try
                                            Dim roleType As String = ""
                                            roleType = Role.Name.ToString
                                            flgSPGroup = False
                                            ' flgSPGroup is not passed, so AddPermissionRow fills
                                            ' the User/Group, Description and inheritance columns.
                                            ' Because InheritedFrom equals the group name (checked
                                            ' above), the row says "Given directly". A group with
                                            ' Contribute and Read bindings gives two such rows.
                                            AddPermissionRow(web, Role.Description(), "SharePoint Group", roleType, sitegroup, Permissions.Member.ToString)
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum roleDefinitionBindingCollection", ex.Message)
                                        End Try
                                    Next
                                    RoleDefinitionBindingCollection = Nothing
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum roleAssignmentCollection", ex.Message)
                            End Try
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum chkgroup", ex.Message)
                    End Try
                Next
            End If
            SPUserValid = False
            If flgSPGroup = True Then
                Try
                    ' With an empty userName, _permInfo stays Nothing and _permCount stays 0, so
                    ' no rows are written. If the lookup throws, SPUserValid is False and this web
                    ' gets no user rows, but its subwebs are still visited.
                    If userName <> "" Then _permInfo = web.GetUserEffectivePermissionInfo(userName)
                    If _permInfo IsNot Nothing Then
                        _permCount = _permInfo.RoleAssignments.Count
                    End If
                    SPUserValid = True
                Catch ex As Exception
                    SPUserValid = False
                End Try
                If SPUserValid = True Then
                    ' A user with no role assignments on this web yields no rows here.
                    If _permCount <> 0 Then
                        Dim _SPChildUser As SPUserCollection = web.SiteUsers
                        Dim CheckMember As List(Of String) = New List(Of String)
                        ' One pass per role assignment. Each pass writes one row per binding, or
                        ' one row if there are none.
                        For FR As Integer = 0 To (_permCount - 1)
                            Dim _RoleAssignment As SPRoleAssignment
                            Dim lookupField As Guid
                            _RoleAssignment = _permInfo.RoleAssignments.Item(FR)
                            Dim RoleDefinitionBindings As SPRoleDefinitionBindingCollection = _RoleAssignment.RoleDefinitionBindings
                            Dim fieldCounta As Integer = RoleDefinitionBindings.Count
                            Try
                                ' AccountType comes from site users whose login, with non-ASCII
                                ' runs turned into a space, appears in userName. The last match
                                ' wins. With no match the value from the previous assignment, or
                                ' "" at first, is kept.
                                Dim matchingSiteUsers = (From user1 As SPUser In web.SiteUsers Where userName.Contains(System.Text.RegularExpressions.Regex.Replace(user1.LoginName, "[^\x00-\x7F]+", " ").Trim()) = True Select user1)
                                For Each otheruser As SPUser In matchingSiteUsers
                                    If (otheruser.IsDomainGroup = True) Then
                                        AccountType = "DomainGroup"
                                    Else
                                        AccountType = "User"
                                    End If
                                Next
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()-No such user found in Collection method-", ex.Message & vbTab & Err.Description & vbTab & web.Url)
                            End Try
                            ' UserList's Title field is matched with the same substring test, and
                            ' the Name of the first matching item becomes userChk. With no match,
                            ' userChk stays empty.
                            Dim listFields As SPFieldCollection = UserList.Fields
                            Dim fieldId As Guid = listFields.GetFieldByInternalName("Name").Id
                            Dim userListItems As SPListItemCollection = UserList.Items
                            lookupField = listFields.GetFieldByInternalName("Title").Id
                            ' This query is evaluated by the loop below, outside the Try. An
                            ' exception there reaches the outermost handler and ends processing of
                            ' this web and its subwebs.
                            Dim matchingUserItems = (From userListItem As SPListItem In userListItems Where userName.Contains(System.Text.RegularExpressions.Regex.Replace(userListItem(lookupField).ToString(), "[^\x00-\x7F]+", " ").Trim()) = True Select userListItem)
                            Dim userChk As String = ""
                            For Each _checkusr As SPListItem In matchingUserItems
                                userChk = (_checkusr(fieldId)).ToString
                                Exit For
                            Next
                            If fieldCounta > 0 Then
                                For ff As Integer = 0 To (fieldCounta - 1)
                                    Try
                                        Dim dr_Child As DataRow = Nothing
                                        dr_Child = Me._reportTable.NewRow()
                                        dr_Child("Web URL") = web.Url
                                        dr_Child("Web Title") = web.Title
                                        ' Displayname falls back to userName. The changed value is
                                        ' also what the subweb recursion below receives.
                                        If String.IsNullOrEmpty(Displayname) AndAlso userName <> "" Then
                                            Displayname = userName
                                        End If
                                        dr_Child("User/Group") = Displayname
                                        Dim inheditedPermission As String = ""
                                        dr_Child("Permission inherited from") = IIf(String.Equals(userName, userChk, StringComparison.InvariantCultureIgnoreCase) = True, "Given directly", _RoleAssignment.Member.Name)
                                        dr_Child("Description") = RoleDefinitionBindings(ff).Description
                                        dr_Child("Permission Levels") = RoleDefinitionBindings(ff).Name
                                        dr_Child("Account Type") = AccountType
                                        Me._reportTable.Rows.Add(dr_Child)
                                        If Not dr_Child Is Nothing Then
                                            dr_Child = Nothing
                                        End If
                                        ' Each row is saved as soon as it is added and the
                                        ' table is then cleared, so _reportTable holds at most
                                        ' one row. If Update throws, the handler clears the row
                                        ' so it is not sent again with later rows.
                                        _reportAdapter.Update(_reportTable)
                                        _reportTable.Rows.Clear()
                                    Catch ex As Exception
                                        _reportTable.Rows.Clear()
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", "Insert definitionCount>0", ex.Message)
                                    End Try
                                Next
                            Else
                                ' An assignment with no bindings still gets one row, with
                                ' Description and Permission Levels left unset.
                                Try
                                    Dim dr_Child As DataRow = Nothing
                                    dr_Child = Me._reportTable.NewRow()
                                    dr_Child("Web URL") = web.Url
                                    dr_Child("Web Title") = web.Title
                                    If String.IsNullOrEmpty(Displayname) AndAlso userName <> "" Then
                                        Displayname = userName
                                    End If
                                    dr_Child("User/Group") = Displayname
                                    dr_Child("Permission inherited from") = IIf(String.Equals(userName, userChk, StringComparison.InvariantCultureIgnoreCase) = True, "Given directly", _RoleAssignment.Member.Name)
                                    dr_Child("Account Type") = AccountType
                                    Me._reportTable.Rows.Add(dr_Child)
                                    If Not dr_Child Is Nothing Then
                                        dr_Child = Nothing
                                    End If
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                Catch ex As Exception
                                    _reportTable.Rows.Clear()
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", "Insert definitionCount=0", ex.Message)
                                End Try
                            End If

                            Dim PermissionsoWEB As String = ""
                            ' Progress is reported once per role assignment, with the value 100.
                            NodeProgressUpdates("Retrieving " & _reportName & " information of " & _RoleAssignment.Member.Name & " from '" & IIf(web.Title.ToString <> "", web.Title, web.Url) & "' for the user '" & userName & "'", 100)
                        Next
                        CheckMember = Nothing
                    End If
                ElseIf SPUserValid = False Then

                End If
            End If
            ' Scope 1 or 2 recurses into the subwebs the current user can see. Each recursive call
            ' checks the same scope, so every level below is visited.
            If _reportScope = 2 Or _reportScope = 1 Then
                Try
                    Dim webcol As SPWebCollection
                    webcol = web.GetSubwebsForCurrentUser
                    For Each objsubweb As SPWeb In webcol
                        Try
                            ' Return leaves only this level of the recursion. The Finally still
                            ' disposes the subweb, and the caller checks cancellation again before
                            ' its next subweb.
                            If IsCancelProcessing() Then Return
                            NodeProgressUpdates("Retrieving " & _reportName & " information from '" & IIf(objsubweb.Title.ToString <> "", objsubweb.Title, objsubweb.Url) & "'", 0)
                            ' The group match and user lookup are repeated on the subweb, because
                            ' group assignments and effective permissions differ per web.
                            WriteEffectivePermissions(objsubweb, userName, Displayname)
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", "Enumchildweb-R2|3", ex.Message)
                        Finally
                            objsubweb.Dispose()
                        End Try
                    Next
                    webcol = Nothing
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", "R2|3", ex.Message)
                End Try
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", CStr(Err.Number) & vbTab & ex.Message & vbTab & web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Adds and saves one row for a role binding. When flgSPGroup is True, the User/Group,
    ''' Description and inheritance columns are left unset. InheritedFrom equal to the group name,
    ''' ignoring case, is shown as "Given directly".
    ''' </summary>
    Private Sub AddPermissionRow(ByVal web As SPWeb, ByVal Description As String, ByVal accountType As String, ByVal PermissionLevels As String, ByVal grp As SPGroup, ByVal InheritedFrom As String, Optional ByVal flgSPGroup As Boolean = False, Optional ByVal UserName As String = "")
        'it is usefull to handle exception for invalid users and domain groups
        On Error GoTo ErrorOrigin
        Dim dr As DataRow = Me._reportTable.NewRow
        dr.Item("Web URL") = web.Url
        dr.Item("Web Title") = web.Title
        If flgSPGroup = False Then
            dr.Item("User/Group") = grp.Name
            dr.Item("Description") = Description
            dr.Item("Permission inherited from") = IIf(String.Equals(grp.Name, InheritedFrom, StringComparison.InvariantCultureIgnoreCase) = True, "Given directly", InheritedFrom)
        End If
        dr.Item("Account Type") = accountType
        dr.Item("Permission levels") = PermissionLevels
        Me._reportTable.Rows.Add(dr)
        If Not dr Is Nothing Then
            dr = Nothing
        End If
        ' Saving and then clearing keeps at most this one row in the table.
        _reportAdapter.Update(Me._reportTable)
        Me._reportTable.Rows.Clear()
        ' Return keeps the normal path from falling into the error label.
        Return
ErrorOrigin:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddSiteEffectivePermissionsToDatatable()", CStr(Err.Number) & vbTab & Err.Description & vbTab & web.Url)
        ' Execution continues after the statement that failed, so later statements still run after
        ' a logged error.
        Resume Next
    End Sub
End Class
