' Collects SharePoint site data for four reports: content types, site columns, permission levels
' and permissions. Each item becomes a row in the shared _reportTable, which _reportAdapter writes
' to the database. Each Write...IntoDB method walks one web, adds a row per item, sends it with
' Update and clears the table. When _reportScope is 1 or 2, it then recurses into the sub webs the
' current user can see and disposes each child after use. NeedToCancelReportDataCollection2 is
' polled inside every loop so a cancel ends the walk early. The permissions path uses
' GetAccountType to classify users and list domain-group members, and sends every row through
' AddSitePermissionsToDatatable.
Imports Microsoft.SharePoint
Imports System.Xml
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Set only in WriteSiteColumnsInfoIntoDB, as the share of child webs visited out of
    ''' _totalCount, converted to a whole number; for example, 2 of 3 gives 66.67, stored as 67.
    ''' </summary>
    Dim ItemCompletionPercentge As Int32

    ''' <summary>
    ''' Writes one row per field of each non-hidden content type of the web, so a content type with
    ''' three fields yields three rows that repeat its name, group and template. It then repeats the
    ''' same work for the sub webs when the scope asks for it.
    ''' </summary>
    Private Sub WriteSiteContentTypesInfoIntoDB(ByVal ChkWeb As SPWeb)
        ' Any runtime error jumps to exp, which logs it and resumes at the statement after the
        ' failing one, so a bad content type or field does not stop the rest of the walk.
        On Error GoTo exp
        If Not ChkWeb Is Nothing Then
            ' When this check fails, nothing is written for the web and its sub webs are not
            ' visited, because the recursion sits inside this block.
            If CommonFunctions2.IsValidUrl(ChkWeb.Url, _isScheduledTask, False, Nothing) Then
                Dim WebContentTypeColl As SPContentTypeCollection = ChkWeb.ContentTypes
                Dim WebContentTypeURL As String = ""
                Dim WebContentTypeTitle As String = ""

                WebContentTypeURL = ChkWeb.Url
                WebContentTypeTitle = ChkWeb.Title
                For Each WebContentType As SPContentType In WebContentTypeColl

                    'Get the details of content type and store in the database
                    If NeedToCancelReportDataCollection2() Then
                        Exit Sub
                    End If
                    ' The comparison is lower-cased, so "_Hidden" is skipped as well as "_hidden".
                    If WebContentType.Group.ToLower() <> "_hidden" Then
                        Dim ColumnNames As String = ""
                        Dim IsProgressBarUpdated As Boolean = False
                        ' A content type with no fields adds no rows and posts no progress
                        ' message.
                        For Each SPField As SPField In WebContentType.Fields
                            Dim dtr As DataRow
                            ' The column names set below must exist in the schema of _reportTable
                            ' that is current for this report; a missing name raises an error that
                            ' the handler logs and skips.
                            dtr = _reportTable.NewRow

                            dtr("Web URL") = WebContentTypeURL
                            dtr("Web Title") = WebContentTypeTitle
                            dtr("Content Type") = WebContentType.Name
                            dtr("Description") = WebContentType.Description
                            dtr("Group") = WebContentType.Group.ToString()
                            dtr("Document Template") = WebContentType.DocumentTemplate
                            dtr("Document Template URL") = WebContentType.DocumentTemplateUrl
                            dtr("Read Only") = WebContentType.[ReadOnly]
                            dtr("Column References") = SPField.Title
                            dtr("Version") = WebContentType.Version

                            _reportTable.Rows.Add(dtr)
                            ' Each row is sent as soon as it is added, and clearing afterwards
                            ' keeps the table at one pending row instead of letting it grow over
                            ' the whole site.
                            _reportAdapter.Update(_reportTable)
                            If (dtr IsNot Nothing) Then
                                dtr = Nothing
                            End If

                            _reportTable.Rows.Clear()
                            ' The flag is reset for each content type, so the status text changes
                            ' once per content type rather than once per field.
                            If IsProgressBarUpdated = False Then
                                Me.UpdateProgressStatus2("Retrieving " + Me._reportName + " information for '" & IIf(ChkWeb.Title <> "", ChkWeb.Title, ChkWeb.Url) & "'" & vbCrLf & "Content Type: " & WebContentType.Name, 0)
                                IsProgressBarUpdated = True
                            End If

                        Next
                    End If
                Next
                WebContentTypeColl = Nothing
                If _reportScope = 2 Or _reportScope = 1 Then
                    ' Each child is passed to CheckSitePermission2 before the recursive call, and
                    ' is disposed after the call returns.
                    Dim CurrChilds As SPWebCollection = ChkWeb.GetSubwebsForCurrentUser()
                    For Each CurrChild As SPWeb In CurrChilds
                        If NeedToCancelReportDataCollection2() Then
                            ' The child is disposed here because leaving the sub skips the Dispose
                            ' call at the end of the loop body.
                            CurrChild.Dispose()
                            Exit Sub
                        End If
                        Me.CheckSitePermission2(CurrChild)
                        Me.WriteSiteContentTypesInfoIntoDB(CurrChild)
                        CurrChild.Dispose()
                    Next
                    CurrChilds = Nothing
                End If
            End If
        End If
        Exit Sub
' Resume Next continues with the statement after the one that failed, which can be inside a loop,
' so logging happens once for each failing statement.
exp:        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteContentTypesInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & ChkWeb.Url)
        Resume Next
    End Sub


    ''' <summary>
    ''' Get the Site Columns details for a web and store in the database
    ''' </summary>
    Private Sub WriteSiteColumnsInfoIntoDB(ByVal ChkWeb As SPWeb)
        ' Uses structured handling instead of On Error. An exception while reading this web's
        ' fields ends the work for this web, and it is logged once.
        Try
            If Not ChkWeb Is Nothing Then
                If CommonFunctions2.IsValidUrl(ChkWeb.Url, _isScheduledTask, False, Nothing) Then
                    Dim WebFieldscoll As SPFieldCollection = ChkWeb.Fields

                    ' Get the Site Columns details
                    Dim IsProgressBarUpdated As Boolean = False
                    ' Produces one row per site column of the web, with Yes/No text for the
                    ' boolean flags except Required, which is stored as "True"/"False".
                    For Each WebField As SPField In WebFieldscoll
                        If NeedToCancelReportDataCollection2() Then
                            Exit Sub
                        End If

                        Dim dtr As DataRow
                        dtr = Me._reportTable.NewRow

                        dtr("Web URL") = ChkWeb.Url
                        dtr("Web Title") = ChkWeb.Title
                        dtr("Column Name") = WebField.Title
                        dtr("Type Internal Name") = WebField.Type.ToString()
                        dtr("Type Display Name") = WebField.TypeDisplayName
                        dtr("Group") = WebField.Group.ToString()
                        dtr("Description") = WebField.Description
                        dtr("Required") = WebField.Required.ToString()
                        dtr("Enforce Unique Values") = IIf(WebField.EnforceUniqueValues, "Yes", "No")
                        dtr("Default Value") = WebField.DefaultValue
                        dtr("Push Changes To Lists") = IIf(WebField.PushChangesToLists, "Yes", "No")
                        dtr("ReadOnly Field") = IIf(WebField.ReadOnlyField, "Yes", "No")
                        dtr("Used In Web Content Types") = IIf(WebField.UsedInWebContentTypes, "Yes", "No")
                        dtr("Version") = WebField.Version

                        _reportTable.Rows.Add(dtr)
                        _reportAdapter.Update(_reportTable)
                        If (dtr IsNot Nothing) Then
                            dtr = Nothing
                        End If

                        _reportTable.Rows.Clear()
                        ' The status message is posted once per web, from its first column.
                        If IsProgressBarUpdated = False Then
                            Me.UpdateProgressStatus2("Retrieving " + Me._reportName + " information for '" + WebField.Title + "' in '" + ChkWeb.Url + "'", 0)
                            IsProgressBarUpdated = True
                        End If
                    Next
                    WebFieldscoll = Nothing

                    ' Get the Site Columns details of the Web's sub webs
                    If _reportScope = 2 Or _reportScope = 1 Then
                        Dim CurrChilds As SPWebCollection = ChkWeb.GetSubwebsForCurrentUser()
                        For Each CurrChild As SPWeb In CurrChilds
                            ' Each child has its own Try, so a failure in one sub web is logged
                            ' and the loop moves on to the next.
                            Try
                                If NeedToCancelReportDataCollection2() Then
                                    ' Exit Sub inside the Try still runs the Finally block, so the
                                    ' child is disposed on cancel too.
                                    Exit Sub
                                End If
                                Me.CheckSitePermission2(CurrChild)

                                ' The counter rises for every child at every depth before that
                                ' child is walked. For example, with _totalCount 8 and the fourth
                                ' child, 4 / 8 * 100 gives 50.
                                If _totalCount > 0 Then
                                    _processedCount2 += 1
                                    ItemCompletionPercentge = (_processedCount2 / _totalCount) * 100
                                Else
                                    ' When _totalCount is zero, the division is avoided: it would
                                    ' give a non-finite value that cannot be converted to Int32.
                                    ' The counter stays as it is.
                                    _processedCount2 += 0
                                    ItemCompletionPercentge = 0
                                End If

                                Me.WriteSiteColumnsInfoIntoDB(CurrChild)
                            Catch childEx As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteColumnsInfoIntoDB()", childEx.Message)
                            Finally
                                ' The child is disposed after its own recursive walk has finished
                                ' with it.
                                CurrChild.Dispose()
                            End Try
                        Next

                        CurrChilds = Nothing

                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception here also stops the walk of the remaining sub webs, since the child
            ' loop is inside this Try.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteColumnsInfoIntoDB()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Get the Site Permission Levels for a web and store in the database
    ''' </summary>
    Private Sub WriteSitePermissionLevelsInfoIntoDB(ByVal ChkWeb As SPWeb)
        ' Same error flow as the content types method: log, then carry on with the next statement.
        On Error GoTo exp
        If Not ChkWeb Is Nothing Then
            If CommonFunctions2.IsValidUrl(ChkWeb.Url, _isScheduledTask, False, Nothing) Then
                Dim RoleDefinitionsColl As SPRoleDefinitionCollection = ChkWeb.RoleDefinitions
                Dim IsProgressBarUpdated As Boolean = False
                ' One row per permission level defined on the web, whether or not it is inherited
                ' from the parent.
                For Each RoleDefinitions As SPRoleDefinition In RoleDefinitionsColl

                    Dim dtr As DataRow
                    dtr = _reportTable.NewRow

                    dtr("Web URL") = ChkWeb.Url
                    dtr("Web Title") = ChkWeb.Title
                    dtr("Permission Level") = RoleDefinitions.Name
                    dtr("Description") = RoleDefinitions.Description
                    ' BasePermissions is a flags enum, so ToString yields the names of all the set
                    ' permissions separated by commas.
                    dtr("Permissions") = RoleDefinitions.BasePermissions.ToString()

                    _reportTable.Rows.Add(dtr)
                    If (dtr IsNot Nothing) Then
                        dtr = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()

                    If IsProgressBarUpdated = False Then
                        ' Posted once per web, naming the first permission level processed.
                        Me.UpdateProgressStatus2("Retrieving " + Me._reportName + " information of " + RoleDefinitions.Name + " for '" & IIf(ChkWeb.Title <> "", ChkWeb.Title, ChkWeb.Url) & "'", 0)
                        IsProgressBarUpdated = True
                    End If
                Next
                RoleDefinitionsColl = Nothing

                If _reportScope = 2 Or _reportScope = 1 Then
                    Dim CurrChilds As SPWebCollection = ChkWeb.GetSubwebsForCurrentUser()
                    For Each CurrChild As SPWeb In CurrChilds
                        ' The held child is disposed before leaving, because the Dispose at the
                        ' end of the loop body is skipped.
                        If NeedToCancelReportDataCollection2() Then
                            CurrChild.Dispose()
                            Exit Sub
                        End If
                        Me.CheckSitePermission2(CurrChild)
                        Me.WriteSitePermissionLevelsInfoIntoDB(CurrChild)
                        CurrChild.Dispose()
                    Next
                    CurrChilds = Nothing
                End If
            End If
        End If
        Exit Sub
exp:        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionLevelsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & ChkWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Get the Site Permissions details for the web and its sub web based on the depth level and store in the database
    ''' </summary>
    Private Sub WriteSitePermissionsInfoIntoDB(ByVal ChkWeb As SPWeb, Optional ByRef IsSubWebPermissionsExceedlimit As Boolean = False)
        ' Webs with their own role assignments get detailed rows from groups and from direct
        ' users. Webs that inherit get one row naming the web they inherit from. Both kinds then
        ' recurse into sub webs when the scope asks for it. The ByRef flag reports when unsent
        ' rows have built up to 1000.
        Try
            If Not ChkWeb Is Nothing Then
                ' Get the Site Permissions details
                If CommonFunctions2.IsValidUrl(ChkWeb.Url, _isScheduledTask, False, Nothing) Then
                    ' Only webs that break inheritance list their groups and users. The others
                    ' only point at their first unique ancestor.
                    If (ChkWeb.HasUniqueRoleAssignments) Then

                        Dim PermissionLevels As String = ""
                        Dim AccountType As String = ""
                        ' Every row from the group loop below is labelled as a SharePoint group.
                        ' The user loop afterwards replaces this value for each user.
                        AccountType = "SharePoint group"

                        ' Get the Site Permissions details from a SharePoint group 
                        Dim ChkWebGroupColl As SPGroupCollection = ChkWeb.Groups
                        ' Each group has its own Try, so one failing group is logged with its name
                        ' and the next group is processed.
                        For Each ChkWebGroup As SPGroup In ChkWebGroupColl
                            Try
                                ' Exit Sub here ends the whole call, including the user loop and
                                ' the sub web walk.
                                If NeedToCancelReportDataCollection2() Then
                                    Exit Sub
                                End If
                                Dim GroupUsersCol As SPUserCollection = ChkWebGroup.Users
                                ' For a group with users, a row is written for each user, for each
                                ' role assignment whose member matches the group, and for each
                                ' permission level bound there. So 3 users and 2 levels give 6
                                ' rows.
                                If GroupUsersCol IsNot Nothing And GroupUsersCol.Count > 0 Then
                                    For Each TempGroupMember As SPUser In GroupUsersCol

                                        If NeedToCancelReportDataCollection2() Then
                                            Exit Sub
                                        End If
                                        ' The role assignments are read again for every group
                                        ' user, since the match depends only on the group.
                                        Dim WebRoleAssgnColl As SPRoleAssignmentCollection = ChkWeb.RoleAssignments

                                        For Each ChkWebroleAsmt As SPRoleAssignment In WebRoleAssgnColl
                                            If NeedToCancelReportDataCollection2() Then
                                                Exit Sub
                                            End If
                                            ' Group matching compares names exactly,
                                            ' case-sensitively, unlike the lower-cased login
                                            ' comparison used for users.
                                            If ChkWebGroup.Name = ChkWebroleAsmt.Member.ToString() Then
                                                Dim ChkWebGroupRoleColl As SPRoleDefinitionBindingCollection = ChkWebroleAsmt.RoleDefinitionBindings
                                                For Each ChkWebGroupRoledef As SPRoleDefinition In ChkWebGroupRoleColl
                                                    PermissionLevels = ""
                                                    PermissionLevels = ChkWebGroupRoledef.Name

                                                    Me.AddSitePermissionsToDatatable(ChkWeb, TempGroupMember.LoginName, AccountType, PermissionLevels, ChkWebGroup, IsSubWebPermissionsExceedlimit, False, "")
                                                Next
                                            End If
                                        Next
                                    Next

                                Else

                                    ' A group with no users still gets one row per permission
                                    ' level, with an empty Members value.
                                    Dim WebRoleAssgnColl As SPRoleAssignmentCollection = ChkWeb.RoleAssignments
                                    For Each ChkWebroleAsmt As SPRoleAssignment In WebRoleAssgnColl
                                        If NeedToCancelReportDataCollection2() Then
                                            Exit Sub
                                        End If
                                        If ChkWebGroup.Name = ChkWebroleAsmt.Member.ToString() Then
                                            Dim ChkWebGroupRoleColl As SPRoleDefinitionBindingCollection = ChkWebroleAsmt.RoleDefinitionBindings
                                            For Each ChkWebGroupRoledef As SPRoleDefinition In ChkWebGroupRoleColl
                                                PermissionLevels = ""
                                                PermissionLevels = ChkWebGroupRoledef.Name

                                                Me.AddSitePermissionsToDatatable(ChkWeb, "", AccountType, PermissionLevels, ChkWebGroup, IsSubWebPermissionsExceedlimit, False, "")
                                            Next
                                        End If
                                    Next
                                End If


                            Catch mye1 As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", "Groups-" + ChkWebGroup.Name + vbTab + mye1.Message)
                            End Try
                        Next

                        ChkWebGroupColl = Nothing

                        ' Get the Site Permissions details from the web's users
                        Dim ChkWebUsersfollecollection As SPUserCollection = ChkWeb.Users
                        PermissionLevels = ""
                        For Each TempChkWebuser As SPUser In ChkWebUsersfollecollection
                            Try
                                If NeedToCancelReportDataCollection2() Then
                                    Exit Sub
                                End If
                                ' Filled by GetAccountType for domain groups whose members
                                ' could be resolved.
                                Dim Spgroups As New List(Of String)
                                ' A new list is made for each user, so names found for one domain
                                ' group do not carry over to the next entry.
                                AccountType = GetAccountType(TempChkWebuser, Spgroups)
                                ' If GetAccountType added no names, the user or domain group
                                ' gets one row per permission level. Otherwise those rows
                                ' repeat for each returned name, which goes into the "Members"
                                ' column.
                                If Spgroups.Count = 0 Then
                                    Dim WebRoleAssgnColl As SPRoleAssignmentCollection = ChkWeb.RoleAssignments
                                    For Each ChkWebroleAsmt As SPRoleAssignment In WebRoleAssgnColl
                                        If NeedToCancelReportDataCollection2() Then
                                            Exit Sub
                                        End If

                                        ' Login names are compared lower-cased, so case
                                        ' differences between the user and the assignment's member
                                        ' do not stop a match.
                                        If LCase(TempChkWebuser.LoginName) = LCase(ChkWebroleAsmt.Member.ToString()) Then
                                            Dim ChkWebGroupRoleColl As SPRoleDefinitionBindingCollection = ChkWebroleAsmt.RoleDefinitionBindings
                                            For Each ChkWebGroupRoledef As SPRoleDefinition In ChkWebGroupRoleColl
                                                PermissionLevels = ""
                                                PermissionLevels = ChkWebGroupRoledef.Name

                                                ' Passing True marks a direct user row: the name
                                                ' goes into Groups/Users and no SharePoint group is
                                                ' used.
                                                Me.AddSitePermissionsToDatatable(ChkWeb, TempChkWebuser.Name, AccountType, PermissionLevels, Nothing, IsSubWebPermissionsExceedlimit, True, "")
                                            Next
                                        End If
                                    Next

                                Else
                                    ' For a domain group whose members were resolved, the
                                    ' permission rows repeat once per member name. So 4 members
                                    ' and 1 level give 4 rows.
                                    For Each tempSPgroup As Object In Spgroups
                                        If NeedToCancelReportDataCollection2() Then
                                            Exit Sub
                                        End If
                                        Dim WebRoleAssgnColl As SPRoleAssignmentCollection = ChkWeb.RoleAssignments
                                        For Each ChkWebroleAsmt As SPRoleAssignment In WebRoleAssgnColl
                                            If NeedToCancelReportDataCollection2() Then
                                                Exit Sub
                                            End If
                                            If LCase(TempChkWebuser.LoginName) = LCase(ChkWebroleAsmt.Member.ToString()) Then
                                                Dim ChkWebGroupRoleColl As SPRoleDefinitionBindingCollection = ChkWebroleAsmt.RoleDefinitionBindings
                                                For Each ChkWebGroupRoledef As SPRoleDefinition In ChkWebGroupRoleColl
                                                    PermissionLevels = ""
                                                    PermissionLevels = ChkWebGroupRoledef.Name

                                                    ' Each member name goes into the Members column, and
                                                    ' the domain group's own name stays in Groups/Users.
                                                    Me.AddSitePermissionsToDatatable(ChkWeb, TempChkWebuser.Name, AccountType, PermissionLevels, Nothing, IsSubWebPermissionsExceedlimit, True, tempSPgroup.ToString())

                                                Next
                                            End If
                                        Next
                                    Next
                                    Spgroups = Nothing
                                End If
                            Catch myex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", "Users-" + TempChkWebuser.Name + vbTab + myex.Message)
                            End Try
                        Next

                        ChkWebUsersfollecollection = Nothing

                    Else
                        ' The flag is local to this branch, so the status is posted whenever the
                        ' row is sent.
                        Dim IsProgressBarUpdated As Boolean = False
                        Dim dtr As DataRow
                        dtr = _reportTable.NewRow

                        dtr("Web URL") = ChkWeb.Url
                        dtr("Web Title") = ChkWeb.Title
                        dtr("Unique") = "False"
                        ' Records where the inherited permissions come from, with Unique set to
                        ' "False".
                        dtr("Unique Ancestor") = ChkWeb.FirstUniqueAncestorWeb.Url

                        _reportTable.Rows.Add(dtr)
                        If (dtr IsNot Nothing) Then
                            dtr = Nothing
                        End If

                        ' The row is sent only while the connection is open. Otherwise it stays in
                        ' _reportTable and piles up with later rows.
                        If _dbConnection IsNot Nothing AndAlso _dbConnection.State = ConnectionState.Open Then
                            Try
                                _reportAdapter.Update(_reportTable)
                                _reportTable.Rows.Clear()

                                If IsProgressBarUpdated = False Then
                                    UpdateProgressStatus2("Retrieving " + _reportName & " information for '" & IIf(ChkWeb.Title <> "", ChkWeb.Title, ChkWeb.Url) & "'", 0)
                                    IsProgressBarUpdated = True
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AdapterUpdate()", ex.Message)
                            End Try
                        End If

                        ' The table keeps rows only when they could not be sent. Once 1000 are
                        ' pending, the flag is set, the situation is logged and this web's sub
                        ' webs are skipped.
                        If _reportTable.Rows.Count >= 1000 Then
                            IsSubWebPermissionsExceedlimit = True
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", "SQL Connection Lost")
                            Return
                        End If
                    End If

                    ' This runs for webs with unique permissions and for inheriting webs alike, so
                    ' inheriting webs are still walked for sub webs that break inheritance.
                    If _reportScope = 2 Or _reportScope = 1 Then
                        Dim CurrChilds As SPWebCollection = ChkWeb.GetSubwebsForCurrentUser()
                        For Each CurrChild As SPWeb In CurrChilds
                            If NeedToCancelReportDataCollection2() Then
                                CurrChild.Dispose()
                                Exit Sub
                            End If
                            ' A literal is passed for the ByRef flag, so a child setting it does
                            ' not change the value seen by this call or its caller.
                            Me.WriteSitePermissionsInfoIntoDB(CurrChild, False)
                            CurrChild.Dispose()
                        Next

                        CurrChilds = Nothing
                    End If
                End If
            End If
        Catch tryex As Exception
            ' ChkWeb is known to be non-null here unless the exception came from the null test
            ' itself, so its Url can be logged.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", tryex.Message & vbTab & ChkWeb.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Get account type 
    ''' </summary>
    Private Function GetAccountType(ByVal osUser As SPUser, ByRef spGroups As List(Of String)) As String
        ' Returns "User" for ordinary accounts and "AD group" for domain groups. For a domain
        ' group it also adds member names to spGroups when an LDAP path is configured. On an
        ' exception, it returns whatever had been set so far.
        Dim AccountType As String = ""
        Try
            If osUser.IsDomainGroup Then

                AccountType = "AD group"
                Dim LDAPPath As String = ""
                Dim LDAPLoginOption As String = ""
                Dim LDAPUser As String = ""
                Dim LDAPPassword As String = ""
                Dim settingsFilePath As String = ""
                Dim sqlServerName As String = ""
                Dim sqlAuthenticationMode As String = ""
                Dim sqlUserName As String = ""
                Dim sqlPassword As String = ""
                Dim exportPath As String = ""
                Dim exportFormat As String = ""
                Dim daysSinceLastTruncation As Integer = 2
                Dim lastTruncationDate As DateTime = Nothing
                Dim isTruncationDisabled As Boolean = False
                Dim smtpServerName As String = ""
                Dim emailSenderAddress As String = ""
                Dim publishPath As String = ""
                Dim publishFormat As String = ""
                Dim publishOption As String = ""
                ' Only the LDAP path, login option, user and password are read after this call;
                ' the other values are ignored here.
                Common.GetServerSettingsfromXML(settingsFilePath, sqlServerName, sqlAuthenticationMode, sqlUserName, sqlPassword, exportPath, exportFormat, LDAPPath, LDAPLoginOption, LDAPUser, LDAPPassword, daysSinceLastTruncation, lastTruncationDate, isTruncationDisabled, smtpServerName, emailSenderAddress, publishPath, publishFormat, publishOption)

                ' With this option, blank credentials are passed on to the directory lookup.
                If LDAPLoginOption = "Use currently logged on user" Then
                    LDAPUser = ""
                    LDAPPassword = ""
                End If

                ' Without an LDAP path, no member lookup is made and spGroups stays empty. The
                ' caller then writes rows for the domain group itself.
                If LDAPPath = "" Then
                    Return AccountType
                End If
                Dim xmlDoc As XmlDocument = New XmlDocument()
                ' The user's XML carries a Sid attribute on its first element, which is used to
                ' identify the domain group in the lookup.
                xmlDoc.LoadXml(osUser.Xml)

                If xmlDoc Is Nothing Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & "Error in loading xml data")
                Else

                    Dim SID As String = xmlDoc.FirstChild.Attributes("Sid").Value.ToString()
                    If String.IsNullOrEmpty(SID) Then
                        ' For a SharePoint admin
                        SID = osUser.LoginName.Split("|"c)(1)
                    End If
                    ' Members found are appended to the caller's list, and each becomes a separate
                    ' set of rows in WriteSitePermissionsInfoIntoDB.
                    Common.GetADGroupMembers(LDAPPath, LDAPUser, LDAPPassword, osUser.Name, SID, spGroups)
                End If
                xmlDoc = Nothing
                Return AccountType
            Else
                AccountType = "User"
                Return AccountType
            End If
        Catch myex As Exception
            ' The failure is logged with the user's name, and the partial result is still
            ' returned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAccountType()", myex.Message + " - " + osUser.Name)
        End Try
        Return AccountType
    End Function

    ''' <summary>
    ''' Write the permission details into the datatable
    ''' </summary>
    Private Sub AddSitePermissionsToDatatable(ByVal _web As SPWeb, ByVal _loginName As String, ByVal _accountType As String, ByVal _permissionLevel As String,
                                              ByVal _spGroup As SPGroup, ByRef isSubWebPermissionsExceedlimit As Boolean, Optional ByVal UserFound As Boolean = False, Optional ByVal GroupName As String = "")
        ' Builds one permissions row for a web with unique permissions and sends it when the
        ' connection is open. With UserFound it describes a direct user or domain group; without
        ' it, it describes a SharePoint group and one of its members. The caller passes a null
        ' group only when UserFound is True.
        Try
            Dim dtr As DataRow
            Dim IsProgressBarUpdated As Boolean
            dtr = _reportTable.NewRow

            IsProgressBarUpdated = False

            dtr("Web URL") = _web.Url
            dtr("Web Title") = _web.Title
            dtr("Unique") = "True"
            dtr("Unique Ancestor") = ""

            ' For direct users, the member name found for a domain group goes into Members;
            ' otherwise Members is blank.
            If UserFound Then
                dtr("Groups/Users") = _loginName
                dtr("Members") = GroupName
            Else
                ' Group rows take the description and owner from the SharePoint group, and the
                ' group member's login goes into Members.
                dtr("Groups/Users") = _spGroup.Name
                dtr("Description") = _spGroup.Description
                dtr("Group Owner") = _spGroup.Owner.ToString()
                dtr("Members") = _loginName
            End If

            dtr("Account Type") = _accountType
            dtr("Permission Levels") = _permissionLevel
            _reportTable.Rows.Add(dtr)
            If (dtr IsNot Nothing) Then
                dtr = Nothing
            End If
            ' When the connection is not open, the row stays in _reportTable and waits with the
            ' others.
            If _dbConnection IsNot Nothing AndAlso _dbConnection.State = ConnectionState.Open Then
                Try
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    ' The flag is local and starts False on every call, so each row that is sent
                    ' posts a status update.
                    If IsProgressBarUpdated = False Then
                        UpdateProgressStatus2("Retrieving " + _reportName & " information for '" & IIf(_web.Title <> "", _web.Title, _web.Url) & "'", 0)
                        IsProgressBarUpdated = True
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AdapterUpdate()", ex.Message)
                End Try
            End If
            ' Pending rows build up only while sending is not possible. At 1000, the caller's flag
            ' is set and the event is logged.
            If _reportTable.Rows.Count >= 1000 Then
                isSubWebPermissionsExceedlimit = True
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", "SQL Connection Lost")
                Return
            End If
        Catch myex As Exception
            ' Errors are logged with the web URL and not rethrown, so the caller's loops continue
            ' with the next assignment.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddSitePermissionsToDatatable()", myex.Message + vbTab + _web.Url)
        End Try
    End Sub
End Class
