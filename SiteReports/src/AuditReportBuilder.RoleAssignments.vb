' Builds permission report rows for one SharePoint list at a time. Each role assignment becomes
' one row per permission level and, for a SharePoint group, one row per group member. Rows are
' added to the shared _reportTable and written out through _reportAdapter.
' WriteListRoleAssignments writes only while _connection is open and otherwise lets rows pile up
' to a cap, while WriteRoleAssignments and AddSitePermissions write after every row.
' LoadAdUserDetails adds directory details for directly assigned accounts, and GetAccountType2
' classifies a user and collects AD group members, both after reading server settings through
' Common.
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

    Private _contentTypeName As String
    Private ReportName As String
    ''' <summary>
    ''' WriteListRoleAssignments checks this before each write. If it is Nothing or not open, new
    ''' rows stay in _reportTable instead of being written and cleared.
    ''' </summary>
    Private _connection As System.Data.SqlClient.SqlConnection
    Private _currentWeb As SPWeb
#Region "List Permissions Report"

    ''' <summary>
    ''' This function writes List permissions information into temp table
    ''' </summary>
    ''' <param name="objWeb">
    ''' This parameter is to pass the corresponding web.
    ''' </param>
    ''' <param name="objList">
    ''' This parameter is to pass the corresponding list.
    ''' </param>
    Private Sub WriteListRoleAssignments(ByVal objWeb As SPWeb, ByVal objList As SPList, Optional ByRef blnWarn As Boolean = False)
        ' Any runtime error jumps to ErrLine, gets logged, and resumes at the statement after the
        ' one that failed. A bad field or member therefore leaves that value unset without
        ' stopping the rest of the list.
        On Error GoTo ErrLine
        Dim strWebUrl As String = ""
        Dim strWebTitle As String = ""
        Dim strBaseTemplate As String = ""
        Dim strListName As String = ""
        Dim objRoleAssignment As SPRoleAssignment
        Dim objRoleAssignmentCollection As SPRoleAssignmentCollection
        Dim objRoleDefinitionCollection As SPRoleDefinitionBindingCollection
        Dim objGroup As SPGroup
        Dim strPermissionLevel As String = ""
        Dim objRoleDefinition As SPRoleDefinition
        Dim objUserCollection As SPUserCollection
        Dim objUser As SPUser
        Dim dtrRows As System.Data.DataRow
        Dim isPermLogged As Boolean
        Dim isRoleAdmin As Boolean = False

        strWebUrl = ""
        strWebTitle = ""
        strBaseTemplate = ""
        strListName = ""
        strWebUrl = objWeb.Url
        strWebTitle = objWeb.Title
        strBaseTemplate = objList.BaseTemplate.ToString()
        strListName = objList.Title
        objRoleAssignmentCollection = objList.RoleAssignments
        For Each objRoleAssignment In objRoleAssignmentCollection
            strPermissionLevel = ""
            objRoleDefinitionCollection = objRoleAssignment.RoleDefinitionBindings
            ' Rows multiply across both loops. A group with 3 users bound to 2 permission levels
            ' yields 3 × 2 = 6 rows, each carrying one level name.
            For Each objRoleDefinition In objRoleDefinitionCollection
                ' If this lookup raises an error, the handler resumes at the next line and
                ' objGroup keeps its old value. It starts as Nothing and is cleared again after
                ' each group pass, so an unresolved member goes to the user branch below.
                objGroup = objList.ParentWeb.Groups(objRoleAssignment.Member.Name)
                ' The flag is reset for every role definition, so the progress message below is
                ' sent at most once per binding that produces a row, not once per list.
                isPermLogged = False
                If Not (objGroup Is Nothing) Then
                    objUserCollection = objGroup.Users
                    For Each objUser In objUserCollection
                        If Not (objUser Is Nothing) Then
                            dtrRows = _reportTable.NewRow()
                            dtrRows("Web URL") = strWebUrl
                            dtrRows("Web Title") = strWebTitle
                            dtrRows("Base Template") = strBaseTemplate
                            dtrRows("List Name") = strListName
                            dtrRows("Groups/Users") = objRoleAssignment.Member.Name
                            dtrRows("Group Owner") = objGroup.Owner
                            dtrRows("Description") = objGroup.Description
                            dtrRows("Group Members") = objUser.Name
                            dtrRows("Account Type") = "SharePoint group"
                            strPermissionLevel = objRoleDefinition.Name
                            dtrRows("Permission Levels") = strPermissionLevel
                            _reportTable.Rows.Add(dtrRows)
                            If Not dtrRows Is Nothing Then
                                dtrRows = Nothing
                            End If
                            If isPermLogged = False Then
                                RetrieveListInfo("Retrieving " & _reportLabel & " information for " & "'" & objList.Title & "'" & " in " & "'" & objWeb.Title & "'", 0)
                                isPermLogged = True
                            End If
                            ' With an open connection, each row is written through the adapter and
                            ' the table is then cleared, so it never holds more than one row. With
                            ' no open connection, rows accumulate.
                            If _connection IsNot Nothing Then
                                If _connection.State = ConnectionState.Open Then
                                    _reportAdapter.Update(_reportTable)
                                    _reportTable.Rows.Clear()
                                End If
                            End If
                            ' Rows only reach this count when they are not being written. For
                            ' example, with the connection closed, adding the 1000th row sets
                            ' blnWarn for the caller, logs an entry and exits the whole method,
                            ' skipping any remaining members and assignments of this list.
                            If _reportTable.Rows.Count >= 1000 Then
                                blnWarn = True
                                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListRoleAssignmentsReportInfoIntoDB()-Group", "SQL Connection Lost")
                                Exit Sub
                            End If
                        End If
                    Next
                    objUserCollection = Nothing
                    ' Clearing objGroup here lets a later failed group lookup fall into the user
                    ' branch instead of reusing this group.
                    objGroup = Nothing
                Else
                    ' This branch handles an assignment whose member name does not resolve to a
                    ' group of the parent web, such as a user or AD group assigned directly. It
                    ' writes a single row per permission level with no group owner or members.
                    dtrRows = _reportTable.NewRow()
                    dtrRows("Web URL") = strWebUrl
                    dtrRows("Web Title") = strWebTitle
                    dtrRows("Base Template") = strBaseTemplate
                    dtrRows("List Name") = strListName
                    dtrRows("Groups/Users") = objRoleAssignment.Member.Name
                    Dim strUser As String
                    strUser = objRoleAssignment.Member.Name
                    Dim strDisplayName As String = ""
                    Dim strFullName As String = ""
                    Dim strDesignation As String = ""
                    Dim strCompany As String = ""
                    dtrRows("Account Type") = "User"
                    ' isRoleAdmin is passed by reference into LoadAdUserDetails. Once any lookup
                    ' sets it True, every later direct assignment in this call skips the web user
                    ' scan and leaves the name, designation and company columns unset.
                    If isRoleAdmin = False Then
                        Dim objWebUsers As SPUserCollection = objList.ParentWeb.Users
                        Dim omain As SPUser
                        For Each omain In objWebUsers
                            ' The match is a case-insensitive comparison of display names, and
                            ' only the first matching web user is used because of the Exit For
                            ' below.
                            If omain.Name.ToString.ToLower = objRoleAssignment.Member.Name.ToString.ToLower Then
                                If omain.IsDomainGroup = True Then
                                    dtrRows("Account Type") = "AD group"
                                Else
                                    dtrRows("Account Type") = "User"
                                End If
                                ' The built-in system account gets no directory lookup, so its
                                ' detail columns are written as empty strings.
                                If Not objRoleAssignment.Member.Name.ToString = "System Account" Then
                                    LoadAdUserDetails(omain, strDisplayName, strFullName, strDesignation, strCompany, isRoleAdmin)
                                End If
                                Exit For
                            End If
                        Next
                        ' If no web user matched, or the lookup found nothing, these columns
                        ' receive the empty strings declared above.
                        dtrRows("Display Name") = strDisplayName
                        dtrRows("Full Name") = strFullName
                        dtrRows("Designation") = strDesignation
                        dtrRows("Company Name") = strCompany
                    End If
                    strPermissionLevel = objRoleDefinition.Name
                    dtrRows("Permission Levels") = strPermissionLevel
                    _reportTable.Rows.Add(dtrRows)
                    If Not dtrRows Is Nothing Then
                        dtrRows = Nothing
                    End If
                    If _connection IsNot Nothing Then
                        If _connection.State = ConnectionState.Open Then
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                        End If
                    End If
                    If isPermLogged = False Then
                        RetrieveListInfo("Retrieving " & _reportLabel & " information for " & "'" & objList.Title & "'" & " in " & "'" & objWeb.Title & "'", 0)
                        isPermLogged = True
                    End If
                    If _reportTable.Rows.Count >= 1000 Then
                        blnWarn = True
                        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListRoleAssignmentsReportInfoIntoDB()", "SQL Connection Lost")
                        Exit Sub
                    End If
                End If
                strPermissionLevel = ""
            Next
            objRoleDefinitionCollection = Nothing
        Next
        objRoleAssignmentCollection = Nothing
        Exit Sub
ErrLine:
        ' Errors numbered 5 are resumed without a log entry. Every other error is logged with the
        ' web URL before resuming.
        If Err.Number <> 5 Then
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListRoleAssignmentsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills the four ByRef detail strings and isRoleAdmin for one SharePoint user from the
    ''' directory, using the user's SID. The outputs are left as the caller passed them if no domain
    ''' is configured, if the SID is empty, or if any step throws. In that last case the exception
    ''' message and user name are logged.
    ''' </summary>
    Private Sub LoadAdUserDetails(ByVal objSPUser As SPUser, ByRef strDisplayName As String, ByRef strFullName As String, ByRef strDesignation As String, ByRef strCompany As String, ByRef isRoleAdmin As Boolean)
        Dim strdomainname As String
        Dim strusername As String
        Dim strAdminusername As String
        Dim strAdminpassword As String
        Dim strSID As String
        Dim doc As System.Xml.XmlDocument

        Try
            strdomainname = ""
            strusername = ""
            strAdminusername = ""
            strAdminpassword = ""
            Dim strPasswordPass As String = ""
            Dim strUserNamePass As String = ""
            Dim strLdapString As String = ""
            Dim strFromEmailAddress As String = ""
            Dim strAccessKey As String = ""
            Dim strExpirationDate As String = ""
            Dim strEmailNotification As String = ""
            Dim intPort As Integer = 2
            Dim dtmExpirationDate As Date = Date.MinValue
            Dim isLDAPAuthentication As Boolean = False
            Dim strAdminLDAPString As String = ""
            Dim strDisplayNameAttribute As String = ""
            Dim strFullNameAttribute As String = ""
            Dim strDesignationAttribute As String = ""
            Dim strCompanyAttribute As String = ""
            ' Only the domain name, user name and admin credentials returned by the settings call
            ' are used here. The other outputs are read so that the shared signature can be
            ' satisfied.
            Call Common.GetServerSettingsfromXML(strPasswordPass, strUserNamePass, strLdapString, strFromEmailAddress, strAccessKey, strExpirationDate, strEmailNotification, strdomainname, strusername, strAdminusername, strAdminpassword, intPort, dtmExpirationDate, isLDAPAuthentication, strAdminLDAPString, strDisplayNameAttribute, strFullNameAttribute, strDesignationAttribute, strCompanyAttribute)
            ' When the configured user name is this literal option, the admin credentials are
            ' blanked before they are passed on.
            If strusername = "Use currently logged on user" Then
                strAdminusername = ""
                strAdminpassword = ""
            End If
            If strdomainname <> "" Then
                doc = New System.Xml.XmlDocument
                doc.LoadXml(objSPUser.Xml)
                If doc Is Nothing Then
                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetADUserDetails()", Err.Number & vbTab & Err.Description & vbTab & "Error in loading xml data")
                    Exit Sub
                End If
                ' The SID is read from the Sid attribute of the first node of the user's XML. A
                ' missing node or attribute throws and ends in the Catch block.
                strSID = doc.FirstChild.Attributes("Sid").Value.ToString
                If strSID <> "" Then
                    Common.GetADUserProperties(strdomainname, strAdminusername, strAdminpassword,
                                        objSPUser.Name, strSID, strDisplayName, strFullName, strDesignation,
                                        strCompany, isRoleAdmin, False,
                                        "", "", "", "", False, "")
                End If
                doc = Nothing
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetADUserDetails()", ex.Message & " - " & objSPUser.Name)
        End Try
    End Sub

#End Region
#Region "Site Permissions Info Report"

    ''' <summary>
    ''' Writes one row for a site-level permission entry and pushes it straight through the adapter,
    ''' then clears the table. When isGroup is True, the row records strGroupsUsers with strUserName
    ''' as the group member. Otherwise it takes the name, description and owner from objGroup and
    ''' puts strGroupsUsers in the Members column. A failing field is logged and skipped by Resume
    ''' Next, so the row is still added without that field.
    ''' </summary>
    Private Sub AddSitePermissions(ByVal objWeb As SPWeb, ByVal objList As SPList,
                                                 ByVal strGroupsUsers As String,
                                                 ByVal strAccountType As String, ByVal strPermission As String,
                                                 ByVal objGroup As SPGroup, Optional ByVal isGroup As Boolean = False, Optional ByVal strUserName As String = "")
        On Error GoTo ErrLine
        Dim dtrRows As System.Data.DataRow = _reportTable.NewRow()
        dtrRows("Web URL") = objWeb.Url
        dtrRows("Web Title") = objWeb.Title
        dtrRows("Base Template") = objList.BaseTemplate.ToString()
        dtrRows("List Name") = objList.Title
        If isGroup = True Then
            dtrRows("Groups/Users") = strGroupsUsers
            dtrRows("Group Members") = strUserName
        Else
            dtrRows("Groups/Users") = objGroup.Name
            dtrRows("Description") = objGroup.Description
            dtrRows("Group Owner") = objGroup.Owner.ToString()
            dtrRows("Members") = strGroupsUsers
        End If
        dtrRows("Account Type") = strAccountType
        dtrRows("Permission Levels") = strPermission
        _reportTable.Rows.Add(dtrRows)
        If Not dtrRows Is Nothing Then
            dtrRows = Nothing
        End If
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()
        Exit Sub
ErrLine:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddSitePermissionsToDatatable()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns "AD group" or "User" according to IsDomainGroup. For an AD group, when a domain is
    ''' configured, it also passes lstActualMembers to Common.GetADGroupMembers. If IsDomainGroup
    ''' itself throws, the result stays an empty string; a later failure still returns "AD group".
    ''' </summary>
    Private Function GetAccountType2(ByVal objUser As SPUser, ByRef lstActualMembers As List(Of String)) As String
        Dim isADGroup As String = ""
        Try
            If (objUser.IsDomainGroup) Then
                isADGroup = "AD group"
                Dim strdomainname As String
                Dim strusername As String
                Dim strAdminusername As String
                Dim strAdminpassword As String
                Dim strsid As String
                strdomainname = ""
                strusername = ""
                strAdminusername = ""
                strAdminpassword = ""
                Dim strPasswordPass As String = ""
                Dim strUserNamePass As String = ""
                Dim strLdapString As String = ""
                Dim strFromEmailAddress As String = ""
                Dim strAccessKey As String = ""
                Dim strExpirationDate As String = ""
                Dim strEmailNotification As String = ""
                Dim intPort As Integer = 2
                Dim dtmExpirationDate As Date = Date.MinValue
                Dim isLDAPAuthentication As Boolean = False
                Dim strAdminLDAPString As String = ""
                Dim strDisplayNameAttribute As String = ""
                Dim strFullNameAttribute As String = ""
                Dim strDesignationAttribute As String = ""
                Dim strCompanyAttribute As String = ""
                Call Common.GetServerSettingsfromXML(strPasswordPass, strUserNamePass, strLdapString, strFromEmailAddress, strAccessKey, strExpirationDate, strEmailNotification, strdomainname, strusername, strAdminusername, strAdminpassword, intPort, dtmExpirationDate, isLDAPAuthentication, strAdminLDAPString, strDisplayNameAttribute, strFullNameAttribute, strDesignationAttribute, strCompanyAttribute)
                ' As in LoadAdUserDetails, this setting blanks the admin credentials before the
                ' directory call.
                If strusername = "Use currently logged on user" Then
                    strAdminusername = ""
                    strAdminpassword = ""
                End If
                If strdomainname <> "" Then
                    Dim doc As New System.Xml.XmlDocument
                    doc.LoadXml(objUser.Xml)
                    If doc Is Nothing Then
                        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListPermissionsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & "Error in loading xml data")
                    Else
                        strsid = doc.FirstChild.Attributes("Sid").Value.ToString
                        If String.IsNullOrEmpty(strsid) Then
                            ' When the XML has an empty Sid, the text after the first '|' in the
                            ' login name is used instead. For example, "a|b" gives "b". A login
                            ' name with no '|' makes index 1 out of range; the exception is caught
                            ' and logged, and no members are gathered.
                            strsid = objUser.LoginName.Split("|"c)(1)
                        End If
                        Common.GetADGroupMembers(strdomainname, strAdminusername, strAdminpassword, objUser.Name, strsid, lstActualMembers)
                    End If
                    doc = Nothing
                End If
            Else
                isADGroup = "User"
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAccountType()", ex.Message & " - " & objUser.Name)
        End Try
        Return isADGroup
    End Function


#End Region
    ''' <summary>
    ''' A simpler variant of WriteListRoleAssignments. It sends one progress message per list before
    ''' the loop, writes every row through the adapter immediately whatever the connection state,
    ''' and has no row cap. It does no directory lookup, so direct assignments always get the
    ''' account type "User".
    ''' </summary>
    Private Sub WriteRoleAssignments(ByVal objWeb As SPWeb, ByVal objList As SPList)
        On Error GoTo ErrLine
        Dim strWebUrl As String = ""
        Dim strWebTitle As String = ""
        Dim strBaseTemplate As String = ""
        Dim strListName As String = ""
        Dim objRoleAssignment As SPRoleAssignment
        Dim objRoleAssignmentCollection As SPRoleAssignmentCollection
        Dim objRoleDefinitionCollection As SPRoleDefinitionBindingCollection
        Dim objGroup As SPGroup
        Dim strPermissionLevel As String = ""
        Dim objRoleDefinition As SPRoleDefinition
        Dim objUserCollection As SPUserCollection
        Dim objUser As SPUser
        Dim dtrRows As System.Data.DataRow
        strWebUrl = ""
        strWebTitle = ""
        strBaseTemplate = ""
        strListName = ""
        strWebUrl = objWeb.Url
        strWebTitle = objWeb.Title
        strBaseTemplate = objList.BaseTemplate.ToString()
        strListName = objList.Title
        objRoleAssignmentCollection = objList.RoleAssignments
        RetrieveListInfo("Retrieving " & _reportLabel & " information for " & "'" & objList.Title & "'" & " in " & "'" & objWeb.Title & "'", 0)
        For Each objRoleAssignment In objRoleAssignmentCollection
            strPermissionLevel = ""
            objRoleDefinitionCollection = objRoleAssignment.RoleDefinitionBindings
            For Each objRoleDefinition In objRoleDefinitionCollection
                ' As in WriteListRoleAssignments, a lookup that raises an error resumes with
                ' objGroup still Nothing, because it is cleared after each group pass, and so the
                ' member is written as a user row.
                objGroup = objList.ParentWeb.Groups(objRoleAssignment.Member.Name)
                If Not (objGroup Is Nothing) Then
                    objUserCollection = objGroup.Users
                    For Each objUser In objUserCollection
                        dtrRows = _reportTable.NewRow()
                        dtrRows("Web URL") = strWebUrl
                        dtrRows("Web Title") = strWebTitle
                        dtrRows("Base Template") = strBaseTemplate
                        dtrRows("List Name") = strListName
                        dtrRows("Groups/Users") = objRoleAssignment.Member.Name
                        dtrRows("Group Owner") = objGroup.Owner
                        dtrRows("Description") = objGroup.Description
                        dtrRows("Group Members") = objUser.Name
                        dtrRows("Account Type") = "SharePoint group"
                        strPermissionLevel = objRoleDefinition.Name
                        dtrRows("Permission Levels") = strPermissionLevel
                        _reportTable.Rows.Add(dtrRows)
                        If Not dtrRows Is Nothing Then
                            dtrRows = Nothing
                        End If
                        ' The table is written and cleared after each row, so it holds at most one
                        ' pending row between writes.
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                    Next
                    objUserCollection = Nothing
                    objGroup = Nothing
                Else
                    dtrRows = _reportTable.NewRow()
                    dtrRows("Web URL") = strWebUrl
                    dtrRows("Web Title") = strWebTitle
                    dtrRows("Base Template") = strBaseTemplate
                    dtrRows("List Name") = strListName
                    dtrRows("Groups/Users") = objRoleAssignment.Member.Name
                    dtrRows("Account Type") = "User"
                    strPermissionLevel = objRoleDefinition.Name
                    dtrRows("Permission Levels") = strPermissionLevel
                    _reportTable.Rows.Add(dtrRows)
                    If Not dtrRows Is Nothing Then
                        dtrRows = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                End If
                strPermissionLevel = ""
            Next
            objRoleDefinitionCollection = Nothing
        Next
        objRoleAssignmentCollection = Nothing
        Exit Sub
ErrLine:
        ' Every error is logged with the web URL. Execution then resumes at the next statement, so
        ' one failing row does not end the list.
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListRoleAssignmentsReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        Resume Next
    End Sub
End Class
