' Builds rows for two SharePoint permission reports and writes them to the database through the
' shared `_reportTable` and `_reportAdapter`. The permission flow goes from
' `GetSitePermissionsInformation2` to `ProcessWebPermissions`, which uses `GetAccountType3` and
' writes each row through `AddInvitedUsersFeatureStatusRow`. The groups-and-users flow goes from
' `GetSiteGroupsAndUsers` to `WriteSiteGroupsAndUsers`. `_reportScope` picks the walk: 1 covers
' every site collection of the web application found from `_targetUrl`, 1 or 2 also recurses into
' subwebs, and any other value handles only the web opened at `_targetUrl`. Every method uses `On
' Error GoTo` with `Resume Next`, so a failing statement is logged and execution carries on with
' the next statement.
Imports System.Xml
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region "(To Get Site Permissions Information) Methods"

#Region "Get Account Type"
    ''' <summary>
    ''' Returns "AD group" for a domain group and "User" for any other principal. For a domain group
    ''' it also fills `adgrps` through `Common.GetADGroupMembers`, but only when an AD server is
    ''' configured. If `IsDomainGroup` itself throws, the result is the empty string; a later
    ''' failure still returns "AD group", with `adgrps` left as it was.
    ''' </summary>
    Private Function GetAccountType3(ByVal AccUser As SPUser, ByRef adgrps As List(Of String)) As String
        Dim StrAccType As String = ""
        Try
            If AccUser.IsDomainGroup = True Then
                StrAccType = "AD group"
                Dim ADServerName As String = ""
                Dim ADLogonMode As String = ""
                Dim ADUserID As String = ""
                Dim ADPassword As String = ""
                Dim ServerName As String = ""
                Dim UserDomain As String = ""
                Dim UserID As String = ""
                Dim UserPassword As String = ""
                Dim PageSize As String = ""
                Dim Port As String = ""
                Dim AccountSuffix As String = ""
                ' These locals exist only to receive the stored server settings. After the call,
                ' only the AD server name, logon mode, user ID and password are read.
                Dim SearchRoot As Integer = 2
                Dim ActivationDate As DateTime = Nothing
                Dim ToggleActivation As Boolean = Nothing
                Dim SPUrl As String = ""
                Dim SMTPServer As String = ""
                Dim AlertFromAddress As String = ""
                Dim ADFilter As String = ""
                Dim UserBasedSearch As String = ""
                Common.GetServerSettingsfromXML(ServerName, UserDomain, UserID, UserPassword, PageSize, Port, AccountSuffix, _
                   ADServerName, ADLogonMode, ADUserID, ADPassword, SearchRoot, ActivationDate, ToggleActivation, SPUrl, _
                   SMTPServer, AlertFromAddress, ADFilter, UserBasedSearch)

                ' In this logon mode the stored credentials are blanked, so `GetADGroupMembers`
                ' receives an empty user ID and password.
                If ADLogonMode = "Use currently logged on user" Then
                    ADUserID = ""
                    ADPassword = ""
                End If

                ' With no AD server name, no expansion happens and the caller's list stays empty,
                ' which sends `ProcessWebPermissions` down its direct-match path.
                If ADServerName <> "" Then
                    Dim Doc As New XmlDocument()
                    ' With no resolver set, external references in the principal's XML are not
                    ' fetched while it is parsed.
                    Doc.XmlResolver = Nothing
                    Doc.LoadXml(AccUser.Xml)
                    If Doc Is Nothing Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                            "GetAccountType()", CStr(Err.Number) & vbTab & Err.Description & vbTab & "Error in loading xml data")
                    Else
                        ' The SID comes from the "Sid" attribute of the first node of the
                        ' principal's XML.
                        Dim Sid As String = Doc.FirstChild.Attributes.Item("Sid").Value.ToString()
                        If String.IsNullOrEmpty(Sid) = True Then
                            ' Fallback SID is the second "|"-separated part of the login name; for
                            ' example "x|y" gives "y". A login name with no "|" throws here, which
                            ' is caught below and logged, and the method still returns "AD group".
                            Sid = AccUser.LoginName.Split("|"c)(1)
                        End If

                        Common.GetADGroupMembers(ADServerName, ADUserID, ADPassword, AccUser.Name, Sid, adgrps)
                    End If
                    Doc = Nothing
                End If
            Else
                StrAccType = "User"
            End If
        Catch ex As Exception
            ' The log entry carries the principal's display name so the failing account can be
            ' found.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAccountType()", ex.Message + " - " + AccUser.Name)
        End Try
        Return StrAccType
    End Function
#End Region

#Region "Write Site Permissions Info into DB"

#Region "AddSitePermissionsToDatatable"
    ''' <summary>
    ''' Builds one row marked Unique "True" with an empty ancestor. With `AdAccnt` set, `GrpUser`
    ''' and `AccName` fill the account columns; otherwise `Grp` must be non-null, because its name,
    ''' description and owner are read and `GrpUser` goes to Members. Rows go to the database only
    ''' while `DbConnection` is open. Otherwise they build up in `_reportTable`, and once 1000 or
    ''' more are held, `ConOpenLstSiteCnt` is set for the caller and a lost-connection message is
    ''' logged.
    ''' </summary>
    Private Sub AddSitePermissionsRow(ByVal SiteWeb As SPWeb, ByVal GrpUser As String, ByVal accounttype As String, ByVal perlevel As String, ByVal Grp As SPGroup, ByRef ConOpenLstSiteCnt As Boolean, Optional ByVal AdAccnt As Boolean = False, Optional ByVal AccName As String = "")

        ' With `Resume Next` in the handler, a failing column assignment is logged and skipped, so
        ' the row is still added with that column unset.
        On Error GoTo Err_Handler

        Dim consitrows As DataRow = _reportTable.NewRow()
        consitrows("Web URL") = SiteWeb.Url
        consitrows("Web Title") = SiteWeb.Title
        consitrows("Unique") = "True"
        consitrows("Unique Ancestor") = ""
        If AdAccnt = True Then
            consitrows("Groups/Users") = GrpUser
            consitrows("Members") = AccName
        Else
            consitrows("Groups/Users") = Grp.Name
            consitrows("Description") = Grp.Description
            consitrows("Group Owner") = Grp.Owner.ToString()
            consitrows("Members") = GrpUser
        End If
        consitrows("Account Type") = accounttype
        consitrows("Permission Levels") = perlevel
        _reportTable.Rows.Add(consitrows)
        If Not consitrows Is Nothing Then
            consitrows = Nothing
        End If

        ' Each flush sends the held rows through `_reportAdapter.Update`, then clears them, so the
        ' table holds at most the rows added since the last successful flush.
        If Not DbConnection Is Nothing Then
            If (DbConnection.State = ConnectionState.Open) Then
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
            End If
        End If

        ' The count is checked after the flush attempt, so it can only reach 1000 when rows were
        ' not cleared, that is, while the connection is not open.
        If (_reportTable.Rows.Count >= 1000) Then
            ConOpenLstSiteCnt = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", "SQL Connection Lost")
        End If
        Exit Sub
Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "AddSitePermissionsToDatatable()", CStr(Err.Number) & vbTab & Err.Description & vbTab & SiteWeb.Url)
        Resume Next
    End Sub
#End Region

#Region "Get Site Permissions Information"
    ''' <summary>
    ''' Entry point for the permissions report. At scope 1 it visits every web of every site
    ''' collection in the web application at `_targetUrl`, but writes rows only from each root web,
    ''' because `ProcessWebPermissions` then recurses into the subwebs. At any other scope it opens
    ''' the web for `_targetUrl` and processes that web.
    ''' </summary>
    Private Sub GetSitePermissionsInformation2()

        On Error GoTo Err_Handler

        AddLogInfoWithoutNotifyProcess("Retrieving details for '" + _targetUrl + "'", 0)

        Dim SiteWeb As SPWeb = Nothing

        ' `SPWebApplication.Lookup` resolves the web application that serves `_targetUrl`.
        If _reportScope = 1 Then
            Dim WebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not WebApp Is Nothing Then
                Dim CollOfSites As SPSiteCollection = WebApp.Sites
                Dim SiteEnum As IEnumerator = CollOfSites.GetEnumerator
                While (SiteEnum.MoveNext)
                    Dim Site As SPSite = SiteEnum.Current
                    Dim SubWebColl As SPWebCollection = Site.AllWebs
                    If (Not SubWebColl Is Nothing) Then
                        Dim SubwebEnum As IEnumerator = SubWebColl.GetEnumerator
                        While (SubwebEnum.MoveNext)
                            SiteWeb = SubwebEnum.Current

                            ' On cancel, the current web, both enumerators and the site are
                            ' released before leaving, because the normal cleanup after the loops
                            ' is skipped.
                            If CheckCancelStatus() Then
                                SiteWeb.Dispose()
                                If TypeOf SubwebEnum Is IDisposable Then
                                    TryCast(SubwebEnum, IDisposable).Dispose()
                                End If
                                Site.Dispose()
                                If TypeOf SiteEnum Is IDisposable Then
                                    TryCast(SiteEnum, IDisposable).Dispose()
                                End If
                                Exit Sub
                            End If

                            ' `CheckSitePermissions` runs for every web in `AllWebs`, including
                            ' non-root webs that are not processed here.
                            CheckSitePermissions(SiteWeb)

                            AddLogInfoWithoutNotifyProcess("Retrieving " + _reportName + " information for '" + CStr(IIf(Not (SiteWeb.Title.ToString() = ""), SiteWeb.Title, SiteWeb.Url)) + "'", 0)
                            ' The root web's rows walk the subwebs, so the other webs are not written here.
                            If SiteWeb.IsRootWeb Then ProcessWebPermissions(SiteWeb)

                            ' Each web from `AllWebs` is disposed as soon as it has been handled,
                            ' so only one is open at a time per site.
                            SiteWeb.Dispose()
                        End While
                        If TypeOf SubwebEnum Is IDisposable Then
                            TryCast(SubwebEnum, IDisposable).Dispose()
                        End If
                        SubWebColl = Nothing
                    End If
                    Site.Dispose()
                End While
                If TypeOf SiteEnum Is IDisposable Then
                    TryCast(SiteEnum, IDisposable).Dispose()
                End If
                CollOfSites = Nothing
            End If
        Else
            ' `OpenWeb` with no arguments returns the web that the site URL points to, which can
            ' be a subweb rather than the root.
            Dim TargetSite As New SPSite(_targetUrl)
            SiteWeb = TargetSite.OpenWeb()

            CheckSitePermissions(SiteWeb)

            AddLogInfoWithoutNotifyProcess("Retrieving " + _reportName + " information for '" + CStr(IIf(Not (SiteWeb.Title.ToString() = ""), SiteWeb.Title, SiteWeb.Url)) + "'", 0)
            ProcessWebPermissions(SiteWeb)

            SiteWeb.Dispose()
            TargetSite.Dispose()
        End If

        ' After either branch, `SiteWeb` still refers to the last web handled; this block closes
        ' it and clears the reference.
        If Not SiteWeb Is Nothing Then
            SiteWeb.Close()
            SiteWeb.Dispose()
            SiteWeb = Nothing
        End If
        Exit Sub
Err_Handler:
        ' When no web was opened yet, the target URL is logged in its place.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "GetSitePermissionsInformation()", CStr(Err.Number) & vbTab & Err.Description & vbTab & If(SiteWeb Is Nothing, _targetUrl, SiteWeb.Url))
        Resume Next
    End Sub
#End Region

#Region "Write Site Permissions Info into DB"
    ''' <summary>
    ''' Writes permission rows for one web, then, at scope 1 or 2, for each subweb recursively.
    ''' Group rows come first: one row for each role definition bound to a role assignment whose
    ''' member text equals the group's name. User rows follow, with their account type from
    ''' `GetAccountType3`. A web rejected by `CommonFunctions2.IsValidUrl` (which is given
    ''' `_includeHidden`) yields no rows, and its subwebs are not visited.
    ''' </summary>
    Private Sub ProcessWebPermissions(ByVal SiteWeb As SPWeb)
        On Error GoTo Err_Handler

        If Not SiteWeb Is Nothing Then
            If CommonFunctions2.IsValidUrl(SiteWeb.Url, _includeHidden, False, Nothing) Then

                Dim perlev As String = ""
                Dim supername As String = ""
                Dim accounttype As String = ""
                ' Every row in the group pass is typed "SharePoint group"; the user pass
                ' overwrites this per user.
                accounttype = "SharePoint group"
                Dim GropDtls As SPGroupCollection = SiteWeb.Groups
                If Not GropDtls Is Nothing Then
                    If GropDtls.Count > 0 Then
                        Dim grpEnum As IEnumerator = GropDtls.GetEnumerator
                        While (grpEnum.MoveNext)
                            Dim Grp As SPGroup = grpEnum.Current

                            If CheckCancelStatus() = True Then
                                Exit Sub
                            End If
                            ' The full role-assignment list is scanned once per group, so the work
                            ' grows with groups times assignments.
                            Dim roleassign As SPRoleAssignmentCollection = SiteWeb.RoleAssignments
                            Dim roleenmA As IEnumerator = roleassign.GetEnumerator()
                            While roleenmA.MoveNext()
                                Dim userRA As SPRoleAssignment = CType(roleenmA.Current, SPRoleAssignment)

                                If CheckCancelStatus() = True Then
                                    Exit Sub
                                End If
                                ' Groups and assignments are matched by comparing `Grp.Name` with
                                ' the text of `Member.ToString()`, case-sensitively.
                                If (Grp.Name.ToString() = userRA.Member.ToString()) Then
                                    Dim rolebindings As SPRoleDefinitionBindingCollection = userRA.RoleDefinitionBindings
                                    Dim enm As IEnumerator = rolebindings.GetEnumerator()
                                    While enm.MoveNext()
                                        Dim roleDefinition As SPRoleDefinition = CType(enm.Current, SPRoleDefinition)
                                        perlev = ""
                                        perlev = roleDefinition.Name.ToString()
                                        ' One row per role definition, with `AdAccnt` False: a
                                        ' group bound to two levels gives two rows, each showing
                                        ' the group name as both display name and account name.
                                        AddInvitedUsersFeatureStatusRow(SiteWeb, "", accounttype, perlev, Grp, "", False)
                                    End While
                                    If TypeOf enm Is IDisposable Then
                                        TryCast(enm, IDisposable).Dispose()
                                    End If
                                    rolebindings = Nothing
                                End If
                            End While
                            If TypeOf roleenmA Is IDisposable Then
                                TryCast(roleenmA, IDisposable).Dispose()
                            End If
                            roleassign = Nothing
                        End While
                        If TypeOf grpEnum Is IDisposable Then
                            TryCast(grpEnum, IDisposable).Dispose()
                        End If
                    End If
                End If

                GropDtls = Nothing


                Dim UsrDetail As SPUserCollection = SiteWeb.Users
                perlev = ""
                If Not UsrDetail Is Nothing Then
                    If (UsrDetail.Count > 0) Then
                        Dim usrEnum As IEnumerator = UsrDetail.GetEnumerator()
                        While (usrEnum.MoveNext())
                            Dim SPUsr As SPUser = usrEnum.Current()
                            If CheckCancelStatus() = True Then
                                Exit Sub
                            End If

                            ' A fresh list per user, so AD group entries from one user never carry
                            ' over to the next.
                            Dim adGroups As New List(Of String)
                            accounttype = GetAccountType3(SPUsr, adGroups)


                            supername = SPUsr.LoginName
                            ' The list is empty for ordinary users, when no AD server is
                            ' configured, or when expansion found nothing; the user's bindings are
                            ' then written once, with the login name as Account Name.
                            If adGroups.Count = 0 Then
                                Dim roleassign2 As SPRoleAssignmentCollection = SiteWeb.RoleAssignments
                                Dim roleenm As IEnumerator = roleassign2.GetEnumerator()
                                While roleenm.MoveNext()

                                    Dim userRA2 As SPRoleAssignment = CType(roleenm.Current, SPRoleAssignment)

                                    If CheckCancelStatus() = True Then
                                        Exit Sub
                                    End If

                                    ' User matching lower-cases both sides, unlike the group pass,
                                    ' so login names differing only in case still match.
                                    If (LCase(SPUsr.LoginName.ToString()) = LCase(userRA2.Member.ToString())) Then
                                        Dim rolebindings As SPRoleDefinitionBindingCollection = userRA2.RoleDefinitionBindings
                                        Dim enumr As IEnumerator = rolebindings.GetEnumerator()
                                        While enumr.MoveNext()

                                            Dim roleDefinition1 As SPRoleDefinition = CType(enumr.Current, SPRoleDefinition)
                                            perlev = ""
                                            perlev = roleDefinition1.Name
                                            AddInvitedUsersFeatureStatusRow(SiteWeb, SPUsr.Name, accounttype, perlev, Nothing, supername, True)
                                        End While
                                        If TypeOf enumr Is IDisposable Then
                                            TryCast(enumr, IDisposable).Dispose()
                                        End If
                                        rolebindings = Nothing
                                    End If
                                End While
                                If TypeOf roleenm Is IDisposable Then
                                    TryCast(roleenm, IDisposable).Dispose()
                                End If
                                roleassign2 = Nothing
                            Else
                                ' The role-assignment match below still uses the user's own login
                                ' name, so each entry repeats the same bindings, with the entry's
                                ' text as Account Name. For example, 3 entries and 2 bound levels
                                ' give 6 rows.
                                For Each grp As Object In adGroups
                                    If CheckCancelStatus() Then
                                        Exit Sub
                                    End If
                                    Dim roleassign2 As SPRoleAssignmentCollection = SiteWeb.RoleAssignments
                                    Dim roleenm As IEnumerator = roleassign2.GetEnumerator()
                                    While roleenm.MoveNext()
                                        Dim userRA2 As SPRoleAssignment = CType(roleenm.Current, SPRoleAssignment)
                                        If CheckCancelStatus() Then
                                            Exit Sub
                                        End If
                                        If LCase(SPUsr.LoginName.ToString()) = LCase(userRA2.Member.ToString()) Then
                                            Dim rolebindings As SPRoleDefinitionBindingCollection = userRA2.RoleDefinitionBindings
                                            Dim enumr As IEnumerator = rolebindings.GetEnumerator()
                                            While enumr.MoveNext()
                                                Dim roleDefinition1 As SPRoleDefinition = CType(enumr.Current, SPRoleDefinition)
                                                perlev = ""
                                                perlev = roleDefinition1.Name
                                                AddInvitedUsersFeatureStatusRow(SiteWeb, SPUsr.Name, accounttype, perlev, Nothing, grp.ToString(), True)
                                            End While
                                            If TypeOf enumr Is IDisposable Then
                                                TryCast(enumr, IDisposable).Dispose()
                                            End If
                                            rolebindings = Nothing
                                        End If
                                    End While
                                    If TypeOf roleenm Is IDisposable Then
                                        TryCast(roleenm, IDisposable).Dispose()
                                    End If

                                    roleassign2 = Nothing
                                Next
                                adGroups = Nothing
                            End If
                        End While
                        If TypeOf usrEnum Is IDisposable Then
                            TryCast(usrEnum, IDisposable).Dispose()
                        End If
                        UsrDetail = Nothing
                    End If
                End If

                ' Scope 1 or 2 recurses. `GetSubwebsForCurrentUser` returns only the subwebs the
                ' running account can access, and each is checked, processed and disposed in turn.
                If _reportScope = 2 Or _reportScope = 1 Then
                    Dim subwebs1 As SPWebCollection = SiteWeb.GetSubwebsForCurrentUser()

                    Dim subEnum As IEnumerator = subwebs1.GetEnumerator()
                    While (subEnum.MoveNext())
                        Dim web As SPWeb = subEnum.Current

                        If CheckCancelStatus() = True Then
                            Exit Sub
                        End If

                        CheckSitePermissions(web)

                        ProcessWebPermissions(web)
                        web.Dispose()
                    End While
                    If TypeOf subEnum Is IDisposable Then
                        TryCast(subEnum, IDisposable).Dispose()
                    End If
                    subwebs1 = Nothing
                End If

            End If
        End If
        Exit Sub
Err_Handler:

        ' The handler reads `SiteWeb.Url` for the log text; with `Resume Next` processing then
        ' continues after the statement that failed.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "WriteSiteInvitedUsersFeatureStatusInfoIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & SiteWeb.Url)
        Resume Next
    End Sub
#End Region

#End Region

#End Region

#Region "(To Get Site Users&Groups Information) Methods"

#Region "Write Site Users&Groups Info into DB"

#Region "Add Site Users&Groups To Datatable"
    ''' <summary>
    ''' Builds one permission row and writes it at once. With `AdAccnt` set, `UserDisplayName` and
    ''' `AccName` fill the account columns; otherwise `Grp` supplies both from its name. The row
    ''' also records Yes or No for the two features identified by the GUIDs below.
    ''' `_reportAdapter.Update` is called without checking connection state, and the table is
    ''' cleared after each row.
    ''' </summary>
    Private Sub AddInvitedUsersFeatureStatusRow(ByVal SiteWeb As SPWeb, ByVal UserDisplayName As String, ByVal accounttype As String, ByVal perlevel As String, ByVal Grp As SPGroup, Optional ByVal AccName As String = "", Optional ByVal AdAccnt As Boolean = False)

        On Error GoTo Err_Handler

        Dim consitrows As DataRow = _reportTable.NewRow()
        Dim UpdateStatus As Boolean = False

        consitrows("Web URL") = SiteWeb.Url
        consitrows("Web Title") = SiteWeb.Title

        If AdAccnt = True Then
            consitrows("Account Display Name") = UserDisplayName
            consitrows("Account Name") = AccName
        Else
            consitrows("Account Display Name") = Grp.Name
            consitrows("Account Name") = Grp.Name
        End If
        consitrows("Account Type") = accounttype
        consitrows("Permission Levels") = perlevel
        Dim PublishingGuid__ As Guid = New Guid("0806D127-06E6-447a-980E-2E90B03101B8")
        Dim enterpriseSiteCollSettings__ As Guid = New Guid("8581A8A7-CF16-4770-AC54-260265DDB0B2")
        ' The site-collection feature is only looked up from a root web; rows for every other web
        ' get "No" in that column.
        If (SiteWeb.IsRootWeb) Then
            Dim site As SPSite = SiteWeb.Site
                ' A site collection with no activated features is answered "No" without an index
                ' lookup.
                If (site.Features.Count > 0) Then
                    If (Not site.Features(enterpriseSiteCollSettings__) Is Nothing) Then
                        consitrows("Enterprise Site Collection Features") = "Yes"
                    Else
                        consitrows("Enterprise Site Collection Features") = "No"
                    End If
                Else
                    consitrows("Enterprise Site Collection Features") = "No"
                End If
        Else
            consitrows("Enterprise Site Collection Features") = "No"
        End If
        ' The web-level feature is checked for every web, root or not, in the same Yes or No way.
        If (SiteWeb.Features.Count > 0) Then
            If (Not SiteWeb.Features(PublishingGuid__) Is Nothing) Then
                consitrows("Enterprise Site Features") = "Yes"
            Else
                consitrows("Enterprise Site Features") = "No"
            End If
        Else
            consitrows("Enterprise Site Features") = "No"
        End If

        PublishingGuid__ = Nothing : enterpriseSiteCollSettings__ = Nothing

        _reportTable.Rows.Add(consitrows)

        If Not consitrows Is Nothing Then
            consitrows = Nothing
        End If

        ' Each row is flushed on its own, so a failure here loses at most this row; it is logged
        ' and the rows are still cleared on resume.
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()

        ' `UpdateStatus` is a local that starts False, so this progress message is logged on every
        ' call.
        If UpdateStatus = False Then
            AddLogInfoWithoutNotifyProcess("Retrieving " + _reportName + " information for '" + CStr(IIf(Not (SiteWeb.Title.ToString() = ""), SiteWeb.Title, SiteWeb.Url)) + "'", 0)
            UpdateStatus = True
        End If
        Exit Sub
Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "AddSiteInvitedUsersFeatureStatusToDatatable()", CStr(Err.Number) & vbTab & Err.Description & vbTab & SiteWeb.Url)
        Resume Next
    End Sub
#End Region


#Region "Get Site Users&Groups Information"
    ''' <summary>
    ''' Entry point for the groups-and-users report, with the same traversal as
    ''' `GetSitePermissionsInformation2`. At scope 1 it visits every web of every site collection
    ''' but writes only from root webs, whose call recurses into subwebs. At other scopes it writes
    ''' from the web opened at `_targetUrl`.
    ''' </summary>
    Private Sub GetSiteGroupsAndUsers()
        On Error GoTo Err_Handler
        AddLogInfoWithoutNotifyProcess("Retrieving details for '" + _targetUrl + "'", 0)

        Dim SiteWeb As SPWeb = Nothing
        If _reportScope = 1 Then

            Dim WebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_targetUrl))
            If Not WebApp Is Nothing Then
                Dim CollOfSites As SPSiteCollection = WebApp.Sites
                Dim SiteEnum As IEnumerator = CollOfSites.GetEnumerator()
                While (SiteEnum.MoveNext())
                    Dim Site As SPSite = SiteEnum.Current
                    Dim SubWebColl As SPWebCollection = Site.AllWebs
                    Dim SubwebEnum As IEnumerator = SubWebColl.GetEnumerator
                    While (SubwebEnum.MoveNext)
                        SiteWeb = SubwebEnum.Current
                        ' On cancel, the open web, enumerators and site are released before
                        ' returning.
                        If CheckCancelStatus() Then
                            SiteWeb.Dispose()
                            If TypeOf SubwebEnum Is IDisposable Then
                                TryCast(SubwebEnum, IDisposable).Dispose()
                            End If
                            Site.Dispose()
                            If TypeOf SiteEnum Is IDisposable Then
                                TryCast(SiteEnum, IDisposable).Dispose()
                            End If
                            Exit Sub
                        End If

                        CheckSitePermissions(SiteWeb)

                        AddLogInfoWithoutNotifyProcess("Retrieving " + _reportName + " information for '" + CStr(IIf(Not (SiteWeb.Title.ToString() = ""), SiteWeb.Title, SiteWeb.Url)) + "'", 0)
                        ' The root web's rows walk the subwebs, so the other webs are not written here.
                        If SiteWeb.IsRootWeb Then WriteSiteGroupsAndUsers(SiteWeb)

                        SiteWeb.Dispose()
                    End While
                    If TypeOf SubwebEnum Is IDisposable Then
                        TryCast(SubwebEnum, IDisposable).Dispose()
                    End If
                    ' The site is disposed after all of its webs have been handled and their
                    ' enumerator released.
                    Site.Dispose()
                    SubWebColl = Nothing
                End While
                If TypeOf SiteEnum Is IDisposable Then
                    TryCast(SiteEnum, IDisposable).Dispose()
                End If
                CollOfSites = Nothing
                WebApp = Nothing
            End If
        Else
            Dim TargetSite As New SPSite(_targetUrl)
            SiteWeb = TargetSite.OpenWeb()
            CheckSitePermissions(SiteWeb)
            ' At scope 3 the per-web progress message is not logged for the single target web.
            If _reportScope <> 3 Then
                AddLogInfoWithoutNotifyProcess("Retrieving " + _reportName + " information for '" + CStr(IIf(Not (SiteWeb.Title.ToString() = ""), SiteWeb.Title, SiteWeb.Url)) + "'", 0)
            End If

            WriteSiteGroupsAndUsers(SiteWeb)
            ' The site is disposed here, while its web is still referenced by `SiteWeb` and is
            ' closed by the block after.
            TargetSite.Dispose()
        End If


        If Not SiteWeb Is Nothing Then
            SiteWeb.Close()
            SiteWeb.Dispose()
            SiteWeb = Nothing
        End If
        Exit Sub
Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "GetSiteGroupsandUsersInformation()", CStr(Err.Number) & vbTab & Err.Description & vbTab & If(SiteWeb Is Nothing, _targetUrl, SiteWeb.Url))
        Resume Next
    End Sub
#End Region

#Region "Write Site Users&Groups Info into DB"
    ''' <summary>
    ''' Writes one row per SharePoint group of the web and flushes each row to the database straight
    ''' away. The row holds the group's membership settings and its permission levels joined into
    ''' one text. At scope 1 or 2 it then recurses into the subwebs the running account can see. A
    ''' web rejected by `CommonFunctions2.IsValidUrl` produces no rows and no recursion.
    ''' </summary>
    Private Sub WriteSiteGroupsAndUsers(ByVal SiteWeb As SPWeb)
        On Error GoTo Err_Handler

        If Not SiteWeb Is Nothing Then
            If CommonFunctions2.IsValidUrl(SiteWeb.Url, _includeHidden, False, Nothing) Then

                Dim perlev As String = ""
                Dim accounttype As String = ""
                accounttype = "SharePoint group"
                Dim GropDtls As SPGroupCollection = SiteWeb.Groups
                Dim UpdateStatus As Boolean = False

                ' A web with no groups simply produces no rows from this loop.
                Dim en As IEnumerator = GropDtls.GetEnumerator()
                While (en.MoveNext())
                    Dim Grp As SPGroup = en.Current
                    Dim consitrows As DataRow = _reportTable.NewRow()
                    consitrows("Web URL") = SiteWeb.Url
                    consitrows("Web Title") = SiteWeb.Title
                    consitrows("Group Name") = Grp.Name
                    ' The column holds the web's `HasUniqueRoleAssignments` value as text, "True"
                    ' or "False".
                    consitrows("Inherits Permission") = SiteWeb.HasUniqueRoleAssignments.ToString()
                    ' Membership visible only to members is shown as "Group Members"; otherwise
                    ' "Everyone".
                    consitrows("View Membership") = IIf(Grp.OnlyAllowMembersViewMembership, "Group Members", "Everyone")
                    ' Groups whose members cannot edit membership show "Group Owner"; otherwise
                    ' "Group Members".
                    consitrows("Edit Membership") = IIf(Not Grp.AllowMembersEditMembership, "Group Owner", "Group Members")
                    consitrows("Join/Leave Group") = Grp.AllowRequestToJoinLeave
                    consitrows("Auto Accept") = Grp.AutoAcceptRequestToJoinLeave

                    Dim roleassign As SPRoleAssignmentCollection = SiteWeb.RoleAssignments
                    Dim roleenmA As IEnumerator = roleassign.GetEnumerator()
                    While roleenmA.MoveNext()
                        Dim userRA As SPRoleAssignment = CType(roleenmA.Current, SPRoleAssignment)
                        ' Matched the same way as in `ProcessWebPermissions`, by exact text of the
                        ' role assignment's member.
                        If (Grp.Name.ToString() = userRA.Member.ToString()) Then
                            Dim rolebindings As SPRoleDefinitionBindingCollection = userRA.RoleDefinitionBindings
                            Dim enm As IEnumerator = rolebindings.GetEnumerator()
                            While enm.MoveNext()
                                Dim roleDefinition As SPRoleDefinition = CType(enm.Current, SPRoleDefinition)
                                ' Every bound level is appended with a trailing separator, so
                                ' levels from several matching assignments all end up in one text.
                                perlev = perlev & roleDefinition.Name.ToString() & ", "
                            End While
                            If TypeOf enm Is IDisposable Then
                                TryCast(enm, IDisposable).Dispose()
                            End If
                        End If
                    End While
                    If TypeOf roleenmA Is IDisposable Then
                        TryCast(roleenmA, IDisposable).Dispose()
                    End If
                    roleassign = Nothing

                    ' The last separator is trimmed: "Read, Contribute, " is 18 characters, and
                    ' taking the first 16 gives "Read, Contribute". A group with no bindings keeps
                    ' an empty string.
                    If (perlev.EndsWith(", ")) Then
                        perlev = Mid(perlev, 1, Len(perlev) - 2)
                    End If

                    consitrows("Permission Levels") = perlev
                    _reportTable.Rows.Add(consitrows)

                    If Not consitrows Is Nothing Then
                        consitrows = Nothing
                    End If

                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    ' Cleared so the next group's levels do not include this group's.
                    perlev = ""
                    ' `UpdateStatus` is set once per web, so only the first group's name appears
                    ' in the progress log for each web.
                    If UpdateStatus = False Then
                        AddLogInfoWithoutNotifyProcess("Retrieving " + _reportName + " information of " + Grp.Name + " for '" + CStr(IIf(Not (SiteWeb.Title.ToString() = ""), SiteWeb.Title, SiteWeb.Url)) + "'", 0)

                        UpdateStatus = True
                    End If
                End While
                If TypeOf en Is IDisposable Then
                    TryCast(en, IDisposable).Dispose()
                End If
                GropDtls = Nothing

                ' Cancel is checked only between subwebs here, not inside the group loop.
                If _reportScope = 2 Or _reportScope = 1 Then
                    Dim subwebs1 As SPWebCollection = SiteWeb.GetSubwebsForCurrentUser()

                    Dim subEnum As IEnumerator = subwebs1.GetEnumerator()
                    While (subEnum.MoveNext())
                        Dim web As SPWeb = subEnum.Current
                        If CheckCancelStatus() = True Then
                            Exit Sub
                        End If
                        CheckSitePermissions(web)
                        WriteSiteGroupsAndUsers(web)

                        web.Dispose()
                    End While
                    If TypeOf subEnum Is IDisposable Then
                        TryCast(subEnum, IDisposable).Dispose()
                    End If
                    subwebs1 = Nothing
                End If
            End If
        End If
        Exit Sub
Err_Handler:
        ' The log entry names the web's URL; processing then resumes after the failed statement.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "WriteSiteGroupsandUsersInfoIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & SiteWeb.Url)
        Resume Next
    End Sub
#End Region

#End Region
#End Region

End Class
