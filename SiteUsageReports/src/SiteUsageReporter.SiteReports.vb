Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration


Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' To get the site invited users information
    ''' </summary>
    ''' <param name="currentSPWeb">Object of scoped web</param>
    ''' <param name="MaxTimeExceeded">MaxTimeExceeded</param>
    ''' <remarks>To get the below information:
    ''' Account Display Name (Name of the invited user or group)
    ''' Account Name (Login name of the invited user or group)
    ''' Account Type (Whether the account is an user or group)
    ''' Permission Level (Permission level of the account)
    ''' Web Title (Title of the web)
    ''' Web URL (Web url of the web)
    ''' </remarks>
    Private Sub WriteSiteInvitedUsers(ByVal currentSPWeb As SPWeb, Optional ByRef MaxTimeExceeded As Boolean = False)
        ' Any runtime error goes to the handler at the end, which logs it and resumes, so this
        ' method never raises to its caller.
        On Error GoTo ErrorHandler
        Dim sAcctItemType As String
        Dim sAcctName As String
        ' A Nothing web writes no rows and does not recurse.
        If Not currentSPWeb Is Nothing Then
            ' A web rejected by IsValidUrl writes nothing, and its subwebs are skipped too,
            ' because the recursion sits inside this If.
            If CommonFunctions2.IsValidUrl(currentSPWeb.Url, _isScheduledTask, False, Nothing) Then
                Dim sPermissionLevel As String = ""
                sAcctName = ""
                sAcctItemType = ""
                sAcctItemType = "SharePoint group"
                'If they are SharePoint groups, then find permission levels from the role definition collection from the role assignment collection and for each group. 
                Dim curSPGroups As SPGroupCollection = currentSPWeb.Groups
                If Not curSPGroups Is Nothing AndAlso curSPGroups.Count > 0 Then
                    For Each curSPGroup As SPGroup In curSPGroups
                        ' Cancelling returns immediately. Rows already flushed for earlier
                        ' groups, users and subwebs stay in the database.
                        If NeedToCancelReportDataCollection2() Then Return
                        Dim curRoleAssignments As SPRoleAssignmentCollection = currentSPWeb.RoleAssignments
                        For Each curRoleAssignment As SPRoleAssignment In curRoleAssignments
                            If NeedToCancelReportDataCollection2() Then Return
                            ' Groups are matched by exact, case-sensitive comparison of the
                            ' group name with the role assignment member text. User matches
                            ' below compare lowercased login names instead.
                            If (curSPGroup.Name = curRoleAssignment.Member.ToString()) Then
                                Dim roleDefBindings As SPRoleDefinitionBindingCollection = curRoleAssignment.RoleDefinitionBindings
                                For Each curRoleDefBinding As SPRoleDefinition In roleDefBindings
                                    sPermissionLevel = ""
                                    sPermissionLevel = curRoleDefBinding.Name
                                    AddInvitedUserRow(currentSPWeb, "", sAcctItemType, sPermissionLevel, curSPGroup, MaxTimeExceeded, "", False)
                                Next
                            End If
                        Next
                        curRoleAssignments = Nothing
                    Next
                End If

                curSPGroups = Nothing

                'For each user, find permission levels from the role definition collection from the role assignment collection.
                Dim curSPUsers As SPUserCollection = currentSPWeb.Users
                sPermissionLevel = ""
                If Not curSPUsers Is Nothing AndAlso curSPUsers.Count > 0 Then
                    For Each curSPUser As SPUser In curSPUsers
                        If NeedToCancelReportDataCollection2() Then Return
                        Dim sLoginNames As New List(Of String)
                        ' GetAccountType returns the account type and may fill sLoginNames.
                        ' An empty list selects the web-level permission path below.
                        sAcctItemType = GetAccountType(curSPUser, sLoginNames)
                        sAcctName = curSPUser.LoginName
                        'Assume that if no members exist in the group, the following actions should be performed
                        'Permission levels should be specified for the user at the web level
                        If sLoginNames.Count = 0 Then
                            Dim curRoleAssignments As SPRoleAssignmentCollection = currentSPWeb.RoleAssignments
                            For Each curRoleAssignment As SPRoleAssignment In curRoleAssignments
                                If NeedToCancelReportDataCollection2() Then Return
                                If (LCase(curSPUser.LoginName) = LCase(curRoleAssignment.Member.ToString())) Then
                                    Dim roleDefBindings As SPRoleDefinitionBindingCollection = curRoleAssignment.RoleDefinitionBindings
                                    For Each curRoleDefBinding As SPRoleDefinition In roleDefBindings
                                        sPermissionLevel = ""
                                        sPermissionLevel = curRoleDefBinding.Name
                                        AddInvitedUserRow(currentSPWeb, curSPUser.Name, sAcctItemType, sPermissionLevel, Nothing, MaxTimeExceeded, sAcctName, True)
                                    Next
                                End If
                            Next
                            curRoleAssignments = Nothing
                        Else
                            'Assume that if members exist in the group, the following actions should be performed.
                            For Each sLogin As Object In sLoginNames
                                If NeedToCancelReportDataCollection2() Then Return
                                'Permission levels should be specified for the user at the group level
                                Dim curRoleAssignments As SPRoleAssignmentCollection = currentSPWeb.RoleAssignments
                                For Each curRoleAssignment As SPRoleAssignment In curRoleAssignments
                                    If NeedToCancelReportDataCollection2() Then Return
                                    If (LCase(curSPUser.LoginName) = LCase(curRoleAssignment.Member.ToString())) Then
                                        Dim roleDefBindings As SPRoleDefinitionBindingCollection = curRoleAssignment.RoleDefinitionBindings
                                        For Each curRoleDefBinding As SPRoleDefinition In roleDefBindings
                                            sPermissionLevel = ""
                                            sPermissionLevel = curRoleDefBinding.Name
                                            AddInvitedUserRow(currentSPWeb, curSPUser.Name, sAcctItemType, sPermissionLevel, Nothing, MaxTimeExceeded, sLogin.ToString(), True)
                                        Next
                                    End If
                                Next
                                curRoleAssignments = Nothing
                            Next
                            sLoginNames = Nothing
                        End If
                    Next

                    curSPUsers = Nothing
                End If

                ' Scope values 1 and 2 descend into subwebs. Any other value reports only the
                ' web passed in.
                If (_reportScope = 2) Or (_reportScope = 1) Then
                    'To get the subwebs information
                    Dim curSPWebCollection As SPWebCollection = currentSPWeb.GetSubwebsForCurrentUser
                    For Each curSPWeb As SPWeb In curSPWebCollection
                        If NeedToCancelReportDataCollection2() Then Return
                        CheckSitePermission2(curSPWeb)
                        ' A zero total would divide by zero, so progress stays at 0 and the
                        ' counter is left unchanged.
                        If _totalCount > 0 Then
                            _processedCount2 = _processedCount2 + 1
                            ' Progress is processed over total as a whole percent. For
                            ' example, 3 of 12 subwebs gives 25.
                            _progressPercent = CInt(_processedCount2 / _totalCount * 100)
                        Else
                            _processedCount2 = _processedCount2 + 0
                            _progressPercent = 0
                        End If
                        'Call for subwebsite
                        WriteSiteInvitedUsers(curSPWeb, False)

                        ' Each subweb taken from the collection is disposed here after its own
                        ' recursion finishes. The web passed in stays owned by the caller.
                        curSPWeb.Dispose()
                    Next
                    curSPWebCollection = Nothing
                End If

            End If
        End If
        Exit Sub
ErrorHandler:
        ' Logs the error number, its text and the web URL. Resume Next then continues at the
        ' statement after the one that failed, so one bad group, user or row does not stop the
        ' rest of the walk.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteInvitedUsersFeatureStatusInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & currentSPWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Add the site invited user row into the datatable and update it into the database
    ''' </summary>
    ''' <param name="SPWeb">Scoped SPWeb</param>
    ''' <param name="curSPListItemName">Display name of the user</param>
    ''' <param name="sPermissionLevel">Account Type</param>
    ''' <param name="sPermissionName">Permission Level</param>
    ''' <param name="curSPGroup">Current Group</param>
    ''' <param name="MaxTimeExceeded">MaxTimeExceeded</param>
    ''' <param name="sAcctName">Login Name</param>
    ''' <param name="bAcctType">Checks whether an account is an SPGroup or User</param>
    Private Sub AddInvitedUserRow(ByVal SPWeb As SPWeb,
                                 ByVal curSPListItemName As String,
                                 ByVal sPermissionLevel As String,
                                 ByVal sPermissionName As String,
                                 ByVal curSPGroup As SPGroup,
                                 ByRef MaxTimeExceeded As Boolean,
                                 Optional ByVal sAcctName As String = "",
                                 Optional ByVal bAcctType As Boolean = False)

        ' A failure building the row is logged with the web URL and swallowed, so the caller
        ' continues with the next permission level.
        Try
            Dim currentDRow As DataRow = _reportTable.NewRow()
            Dim bWebStatusInfo As Boolean = False

            currentDRow("Web URL") = SPWeb.Url
            currentDRow("Web Title") = SPWeb.Title
            'Account Display Name
            If bAcctType = True Then
                currentDRow("Account Display Name") = curSPListItemName
                currentDRow("Account Name") = sAcctName
            Else
                ' With bAcctType False the row describes a group, so curSPGroup must be
                ' non-Nothing. Its name fills both the display name and the account name.
                currentDRow("Account Display Name") = curSPGroup.Name
                currentDRow("Account Name") = curSPGroup.Name
            End If
            'Account Type
            currentDRow("Account Type") = sPermissionLevel

            'Permission Level
            currentDRow("Permission Levels") = sPermissionName

            ' These feature ids are looked up in the site collection and web feature
            ' collections. A non-Nothing result means the feature is activated there.
            Dim ESITEFEATURE_ENTERPRISEWEB As New System.Guid("0806D127-06E6-447a-980E-2E90B03101B8")
            Dim ESITEFEATURE_PREMIUM_WEB As New System.Guid("8581A8A7-CF16-4770-AC54-260265DDB0B2")
            If SPWeb.IsRootWeb = True Then
                Dim curSPSite As SPSite = SPWeb.Site
                    If curSPSite.Features.Count > 0 Then
                        ' The site collection feature is looked up only from the root web.
                        ' Every subweb reports "No" for it in the Else branch below.
                        If curSPSite.Features(ESITEFEATURE_PREMIUM_WEB) IsNot Nothing Then
                            'status info of premium features
                            currentDRow("Enterprise Site Collection Features") = "Yes"
                        Else
                            currentDRow("Enterprise Site Collection Features") = "No"
                        End If
                    Else
                        currentDRow("Enterprise Site Collection Features") = "No"
                    End If
            Else
                currentDRow("Enterprise Site Collection Features") = "No"
            End If

            If SPWeb.Features.Count > 0 Then
                If SPWeb.Features(ESITEFEATURE_ENTERPRISEWEB) IsNot Nothing Then
                    'status info of enterprise web features
                    currentDRow("Enterprise Site Features") = "Yes"
                Else
                    currentDRow("Enterprise Site Features") = "No"
                End If
            Else
                currentDRow("Enterprise Site Features") = "No"
            End If

            ESITEFEATURE_ENTERPRISEWEB = Nothing
            ESITEFEATURE_PREMIUM_WEB = Nothing


            _reportTable.Rows.Add(currentDRow)

            If Not currentDRow Is Nothing Then
                currentDRow = Nothing
            End If

            If Not _dbConnection Is Nothing Then
                If _dbConnection.State = ConnectionState.Open Then
                    Try
                        ' Update sends the added row to the database. Clearing afterwards
                        ' keeps each row from being sent twice and keeps the table at one
                        ' pending row.
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                        ' The flag starts False on every call, so the status line is posted
                        ' for every row written, not once per web.
                        If Not bWebStatusInfo Then
                            ' An empty web title falls back to the URL, so the status line
                            ' never shows empty quotes.
                            UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(SPWeb.Title <> "", SPWeb.Title, SPWeb.Url) & "'", 0)
                            bWebStatusInfo = True
                        End If
                    Catch exSql As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddSiteInvitedUsersFeatureStatusToDatatable()", "AdapterUpdate()", exSql.Message & vbTab & SPWeb.Url)
                    End Try
                End If
            End If
            ' Rows remain in the table only when no Update ran for them, because the
            ' connection was missing or closed or Update threw. Reaching 1000 pending rows
            ' raises MaxTimeExceeded for the caller and logs it as a lost connection.
            If _reportTable.Rows.Count >= 1000 Then
                MaxTimeExceeded = True
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddSiteInvitedUsersFeatureStatusToDatatable()", "SQL Connection Lost")
                Return
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "AddSiteInvitedUsersFeatureStatusToDatatable()", ex.Message & vbTab & SPWeb.Url)
        End Try

    End Sub

    ''' <summary>
    ''' To get the site groups and users information
    ''' </summary>
    ''' <param name="currentSPWeb">Object of scoped web</param>
    ''' <remarks>To get the below information:
    ''' Web URL (Web url of the web)
    ''' Web Title (Title of the web)
    ''' Group Name (Name of the group)
    ''' Inherits Permission (Checks whether the web has unique role assignments)
    ''' View Membership (View membership information of the group)
    ''' Edit Membership (Edit membership information of the group)
    ''' Join/Leave Group (Join/Leave Group information of the group)
    ''' Auto Accept (Auto Accept information of the group)
    ''' Permission Levels (Permission levels of the group)
    ''' </remarks>
    Private Sub WriteSiteGroupsAndUsers(ByVal currentSPWeb As SPWeb)
        ' Errors are logged with the web URL and execution resumes, so this method never
        ' raises to its caller.
        On Error GoTo ErrorHandler
        Dim sPermissionLevel As String
        If Not currentSPWeb Is Nothing Then
            If CommonFunctions2.IsValidUrl(currentSPWeb.Url, _isScheduledTask, False, Nothing) Then
                ' Permission names are collected across all matching role assignments into one
                ' comma-separated string per group.
                Dim sPermissionLevelCollection As String = ""
                sPermissionLevel = ""
                'Assume that we are getting the information of SharePoint Groups from a site
                sPermissionLevel = "SharePoint group"
                'Define a SPGroupCollection to take all the groups from the site
                Dim curSPGroups As SPGroupCollection = currentSPWeb.Groups
                Dim bWebStatusInfo As Boolean = False
                For Each curSPGroup As SPGroup In curSPGroups
                    Dim curRoleDefBinding As SPRoleDefinition
                    Dim currentDRow As DataRow = _reportTable.NewRow()

                    currentDRow("Web URL") = currentSPWeb.Url
                    currentDRow("Web Title") = currentSPWeb.Title
                    currentDRow("Group Name") = curSPGroup.Name
                    ' The column receives HasUniqueRoleAssignments as text, so "True" means
                    ' the web has its own role assignments.
                    currentDRow("Inherits Permission") = currentSPWeb.HasUniqueRoleAssignments.ToString()
                    ' OnlyAllowMembersViewMembership True maps to "Group Members". Otherwise
                    ' everyone can view the membership.
                    currentDRow("View Membership") = IIf(curSPGroup.OnlyAllowMembersViewMembership, "Group Members", "Everyone")
                    ' When members may not edit membership, only the group owner can, and the
                    ' row records "Group Owner".
                    currentDRow("Edit Membership") = IIf(curSPGroup.AllowMembersEditMembership = False, "Group Owner", "Group Members")
                    currentDRow("Join/Leave Group") = curSPGroup.AllowRequestToJoinLeave
                    currentDRow("Auto Accept") = curSPGroup.AutoAcceptRequestToJoinLeave

                    'Define a SPRoleAssigmentCollection to take all the roles from site
                    Dim curRoleAssigments As SPRoleAssignmentCollection = currentSPWeb.RoleAssignments
                    'For each Role assignment in Roleassingment collection
                    For Each curRoleAssignment As SPRoleAssignment In curRoleAssigments
                        'If the role assignment is equal with group name
                        If (curSPGroup.Name = curRoleAssignment.Member.ToString()) Then
                            'Define a SPRolebinding collection to take all rolebindings for the role assignement
                            Dim curRoleBindings As SPRoleDefinitionBindingCollection = curRoleAssignment.RoleDefinitionBindings
                            'For each rolebinding in rolebinding collection
                            For Each curRoleDefBinding In curRoleBindings
                                sPermissionLevelCollection &= curRoleDefBinding.Name & ", "
                            Next
                            'Setting the RoleBinding object value to nothing
                            curRoleBindings = Nothing
                        End If
                    Next
                    curRoleAssigments = Nothing

                    ' This drops the trailing separator. For example, "Full Control, Read, "
                    ' becomes "Full Control, Read". A group with no matching assignment keeps
                    ' an empty string.
                    If sPermissionLevelCollection.EndsWith(", ") Then
                        sPermissionLevelCollection = Mid(sPermissionLevelCollection, 1, Len(sPermissionLevelCollection) - 2)
                    End If
                    currentDRow("Permission Levels") = sPermissionLevelCollection
                    ' Each group is written to the database as its own row immediately, rather
                    ' than batched per web.
                    _reportTable.Rows.Add(currentDRow)
                    If Not currentDRow Is Nothing Then
                        currentDRow = Nothing
                    End If

                    ' A failing Update jumps to the handler, which logs it and resumes at
                    ' Rows.Clear. The row is then dropped, not retried with the next group.
                    _reportAdapter.Update(_reportTable)

                    'To delete exisiting rows
                    _reportTable.Rows.Clear()

                    ' Reset per group so one group's permission levels are not carried into
                    ' the next group's row.
                    sPermissionLevelCollection = ""

                    If Not bWebStatusInfo Then

                        UpdateProgressStatus2("Retrieving " & _reportName & " information of " & curSPGroup.Name & " for '" & IIf(currentSPWeb.Title <> "", currentSPWeb.Title, currentSPWeb.Url) & "'", 0)
                        bWebStatusInfo = True
                    End If
                Next

                curSPGroups = Nothing

                If (_reportScope = 2) Or (_reportScope = 1) Then
                    'To get the subwebs information
                    Dim curSPWebCollection As SPWebCollection = currentSPWeb.GetSubwebsForCurrentUser
                    For Each curSPWeb As SPWeb In curSPWebCollection
                        If NeedToCancelReportDataCollection2() Then Return
                        ' The permission check runs before recursing so each subweb is
                        ' validated before any of its rows are written.
                        CheckSitePermission2(curSPWeb)

                        WriteSiteGroupsAndUsers(curSPWeb)
                        curSPWeb.Dispose()
                    Next
                    curSPWebCollection = Nothing
                End If

            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupsandUsersInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & currentSPWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' To write the selected site alerts information into database
    ''' </summary>
    ''' <param name="SPWeb">Scoped Web</param>
    Private Sub WriteSiteAlerts(ByVal SPWeb As SPWeb)
        ' Errors are logged with the web URL and execution resumes, so this method never
        ' raises to its caller.
        On Error GoTo ErrorHandler
        If Not SPWeb Is Nothing Then
            If CommonFunctions2.IsValidUrl(SPWeb.Url, _isScheduledTask, False, Nothing) Then
                Dim alertFilter As String = ""
                Dim listName As String = ""
                Dim listItemName As String = ""
                Dim alerts As SPAlertCollection = SPWeb.Alerts
                Dim bWebStatusInfo As Boolean

                For Each alert As SPAlert In alerts

                    Dim curRowData As DataRow = _reportTable.NewRow()
                    curRowData("Web URL") = SPWeb.Url
                    curRowData("Web Title") = SPWeb.Title
                    curRowData("Alert Title") = alert.Title
                    curRowData("Alert Type") = alert.EventType.ToString()
                    curRowData("Alert Frequency") = alert.AlertFrequency.ToString()

                    ' Weekly alerts record both day and time, and daily alerts only the time.
                    ' Every other frequency leaves both columns empty.
                    If alert.AlertFrequency = SPAlertFrequency.Weekly Then
                        curRowData("Alert Day") = alert.AlertTime.DayOfWeek.ToString()
                        curRowData("Alert Time") = alert.AlertTime.ToShortTimeString()
                    ElseIf alert.AlertFrequency = SPAlertFrequency.Daily Then
                        curRowData("Alert Time") = alert.AlertTime.ToShortTimeString()
                    End If

                    ' An alert with no user gets an empty Owner rather than failing on
                    ' ToString.
                    If Not IsNothing(alert.User) Then
                        alertFilter = alert.User.ToString()
                    Else
                        alertFilter = ""
                    End If
                    curRowData("Owner") = alertFilter

                    ' Alert types other than List, Item and Custom leave "Set for" empty.
                    If alert.AlertType = SPAlertType.List Then
                        curRowData("Set for") = "SharePoint List or Document Library"
                    ElseIf alert.AlertType = SPAlertType.Item Then
                        curRowData("Set for") = "SharePoint List Item"
                    ElseIf alert.AlertType = SPAlertType.Custom Then
                        curRowData("Set for") = "Custom object"
                    End If

                    If alert.AlertType = SPAlertType.Item Then
                        listItemName = alert.Item.Name
                        curRowData("Item Name") = listItemName
                    Else
                        listItemName = ""
                        curRowData("Item Name") = listItemName
                    End If
                    ' The list URL is server-relative, taken from the list's root folder.
                    curRowData("List URL") = alert.List.RootFolder.ServerRelativeUrl
                    listName = alert.List.Title

                    curRowData("List Name") = listName

                    Dim AlertProperties As SPPropertyBag = alert.Properties

                    Dim filterValue As Integer = -1
                    ' A missing filterindex converts to 0 and reads as "Anything changes".
                    ' Values outside 0 to 3, or not numeric, leave the Alert Filter column empty.
                    filterValue = CInt(AlertProperties("filterindex"))

                    If (filterValue = 0) Then
                        curRowData("Alert Filter") = "Anything changes"
                    ElseIf (filterValue = 1) Then
                        curRowData("Alert Filter") = "Someone else changes a document"
                    ElseIf (filterValue = 2) Then
                        curRowData("Alert Filter") = "Someone else changes a document created by me"
                    ElseIf (filterValue = 3) Then
                        curRowData("Alert Filter") = "Someone else changes a document last modified by me"
                    End If

                    curRowData("Delivery Method(s)") = alert.DeliveryChannels.ToString()
                    curRowData("Email Recipient") = alert.User.Email
                    curRowData("Alert Status") = alert.Status.ToString()
                    _reportTable.Rows.Add(curRowData)
                    If Not curRowData Is Nothing Then
                        curRowData = Nothing
                    End If

                    ' Each alert is sent to the database as soon as its row is built, then the
                    ' table is emptied.
                    _reportAdapter.Update(_reportTable)

                    _reportTable.Rows.Clear()
                    ' Resetting the flag just before the check means the status is posted for
                    ' every alert.
                    bWebStatusInfo = False

                    If Not bWebStatusInfo Then
                        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & alert.Title & "' in '" & SPWeb.Url & "'", 0)
                        bWebStatusInfo = True
                    End If
                Next

                alerts = Nothing

                If (_reportScope = 2) Or (_reportScope = 1) Then
                    Dim curSPWebCollection As SPWebCollection = SPWeb.GetSubwebsForCurrentUser
                    For Each curSPWeb As SPWeb In curSPWebCollection
                        If NeedToCancelReportDataCollection2() Then Return
                        CheckSitePermission2(curSPWeb)

                        WriteSiteAlerts(curSPWeb)
                        curSPWeb.Dispose()
                    Next
                    curSPWebCollection = Nothing
                End If
            End If
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteAlertsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & SPWeb.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' To Get the details of all List templates in a SharePoint objects
    ''' </summary>
    ''' <remarks> To get the below information
    ''' Name (Name of the list template)
    ''' Internal name (Internal name of the list template)
    ''' Base type (Base type of the list template)
    ''' Category type (Category type of the list template)
    ''' Description (Description of the list template)
    ''' Document template (Document template of the list template)
    ''' On quick launch (Checks whether the list with the selected list template is appearing in the quick launch)
    ''' Is customn template (checks whether the list template is custom template)
    ''' </remarks>
    Private Sub GetListTemplatesInformation()
        On Error GoTo ErrorHandler
        UpdateProgressStatus2("Retrieving details for '" & _siteUrl & "'", 0)
        Dim ObjSiteColl As SPSite
        Dim ObjSCollection As SPSiteCollection
        Dim curSPWeb As SPWeb
        'Identify top level web application
        Dim ObjWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(_siteUrl))
        Dim webcol As SPWebCollection
        'identify web application which is available
        If Not ObjWebApp Is Nothing Then
            ' Site collections are visited in the order the web application returns them, and
            ' each web is checked with CheckSitePermission2 before it is read.
            ObjSCollection = ObjWebApp.Sites
            'Go inside every site collection.
            For Each ObjSiteColl In ObjSCollection
                'Get all web for site collection
                webcol = ObjSiteColl.AllWebs
                For Each curSPWeb In webcol
                    If NeedToCancelReportDataCollection2() Then Return
                    CheckSitePermission2(curSPWeb)
                    If Not String.IsNullOrEmpty(_marqueeText) Then TaskRunnerEvents.OnTaskRunnerMarquee(False)
                    ' The status shows the web title, or the URL when the title is empty,
                    ' before that web's templates are written.
                    UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(curSPWeb.Title <> "", curSPWeb.Title, curSPWeb.Url) & "'", 0)
                    ' In scopes 1 and 2 the root web's rows walk the subwebs, so the other webs are not written here.
                    If _reportScope = 3 Or curSPWeb.IsRootWeb Then WriteListTemplatesInfo(curSPWeb)
                    ' Webs from AllWebs and site collections from Sites are opened per item,
                    ' so each one is disposed as soon as it has been written.
                    curSPWeb.Dispose()

                Next
                webcol = Nothing
                ObjSiteColl.Dispose()
            Next
            ObjSCollection = Nothing
            ObjWebApp = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' curSPWeb is still Nothing when the error happens before the first web, so the log
        ' falls back to _siteUrl.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetListTemplatesInformation()", Err.Number & vbTab & Err.Description & vbTab & If(curSPWeb IsNot Nothing, curSPWeb.Url, _siteUrl))
        Resume Next
    End Sub

    ''' <summary>
    ''' To Get the list templates based SharePoint objects
    ''' </summary>
    ''' <remarks>To write the below information
    ''' List Template (Name of the list template)
    ''' Internal Name (Internal name of the list template)
    ''' Description (Description of the list template)
    ''' Document Template (Document template of the list template)
    ''' Type (Type of the list template)
    ''' Base Type (Based type of the list template)
    ''' Category Type (Category type of the list template)
    ''' On Quick Launch (Checks whether The list with the selected list template is appearing in the Quick launch)
    ''' Is custom template (Checks whether the list template is custom template)
    ''' </remarks>
    Private Sub WriteListTemplatesInfo(ByVal currentSPWeb As SPWeb)
        ' Errors are logged with the web URL and execution resumes with the next statement, so
        ' one failing template does not stop the others.
        On Error GoTo ErrorHandler
        ' currentSPWeb must not be Nothing. Nothing is checked here, and the error handler
        ' reads its URL as well.
        Dim curSPListTemplates As SPListTemplateCollection = currentSPWeb.ListTemplates
        Dim bWebStatusInfo As Boolean = False
        Dim CurSPListTemplate As SPListTemplate
        For Each CurSPListTemplate In curSPListTemplates
            Dim curRowData As DataRow = _reportTable.NewRow()

            curRowData("Web URL") = currentSPWeb.Url
            curRowData("Web Title") = currentSPWeb.Title
            curRowData("List Template") = CurSPListTemplate.Name
            curRowData("Internal Name") = CurSPListTemplate.InternalName
            curRowData("Description") = CurSPListTemplate.Description
            curRowData("Document Template") = CurSPListTemplate.DocumentTemplate
            curRowData("Type") = CurSPListTemplate.Type.ToString()
            curRowData("Base Type") = CurSPListTemplate.BaseType.ToString()
            curRowData("Category Type") = CurSPListTemplate.CategoryType.ToString()
            ' OnQuickLaunch and IsCustomTemplate are stored as Boolean values, not as
            ' "Yes"/"No" text.
            curRowData("On Quick Launch") = CurSPListTemplate.OnQuickLaunch
            curRowData("Is Custom Template") = CurSPListTemplate.IsCustomTemplate
            ' One row per list template available to the web, written and cleared immediately
            ' like the other reports.
            _reportTable.Rows.Add(curRowData)

            If Not curRowData Is Nothing Then
                curRowData = Nothing
            End If

            _reportAdapter.Update(_reportTable)
            'To delete the existing rows
            _reportTable.Rows.Clear()
            If Not bWebStatusInfo Then
                UpdateProgressStatus2("Retrieving details for '" & currentSPWeb.Title & "'", 0)
                bWebStatusInfo = True
            End If
        Next
        curSPListTemplates = Nothing
        If (_reportScope = 2) Or (_reportScope = 1) Then
            Dim curSPWebCollection As SPWebCollection = currentSPWeb.GetSubwebsForCurrentUser
            For Each curSPWeb As SPWeb In curSPWebCollection
                If NeedToCancelReportDataCollection2() Then Return
                CheckSitePermission2(curSPWeb)

                WriteListTemplatesInfo(curSPWeb)
                curSPWeb.Dispose()
            Next
            curSPWebCollection = Nothing
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListTemplatesInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & currentSPWeb.Url)
        Resume Next
    End Sub

End Class
