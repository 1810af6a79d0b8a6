' Builds three SharePoint reports (permission levels, site columns and site permissions) by
' walking webs and writing their details as rows through _reportAdapter. Each Export method picks
' the starting point from _reportScope. Scope 1 enumerates every site collection of the web
' application found from _targetUrl and hands only root webs to the matching Write method. Any
' other scope opens the single web at _targetUrl. The Write methods recurse into subwebs
' themselves when the scope is 1 or 2, so scope 1 still reaches non-root webs. IsJobStopped is
' polled between webs so a running export can be ended early.
Imports System.Data.SqlClient

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Progress value passed to WriteToDetailsLogFile. It is set only in the single-web branch of
    ''' ExportSitePermissions and is read when logging site columns, so it keeps whatever value was
    ''' last computed, or 0 if none was.
    ''' </summary>
    Private _progressPercent As Integer
    ''' <summary>
    ''' When this connection is Nothing or not open, WriteSitePermissions leaves
    ''' inherited-permission rows in _reportTable instead of flushing them to the database.
    ''' </summary>
    Private DbConnection As SqlConnection

#Region "/* Wss Wss Site Permission Level Report Generation*/"

    ''' <summary>
    ''' Entry point for the permission level report. For scope 1 it resolves the web application
    ''' from _targetUrl and visits every web of every site collection, but writes only root webs,
    ''' because WriteSitePermissionLevels walks subwebs itself for scopes 1 and 2. Any other scope
    ''' opens the web at _targetUrl directly. CheckSitePermissions runs on each web before it is
    ''' read.
    ''' </summary>
    Private Sub ExportSitePermissionLevels()
        ' With On Error GoTo L0 and Resume Next in the handler, a failing statement is logged and
        ' execution continues at the statement after it, so one bad web or site collection does
        ' not end the export.
        On Error GoTo L0
        WriteToDetailsLogFile("Retrieving details for '" & _targetUrl & "'", 0)

        Dim webApplication As Microsoft.SharePoint.Administration.SPWebApplication
        Dim currentWeb As Microsoft.SharePoint.SPWeb = Nothing
        Dim currentWebCollection As Microsoft.SharePoint.SPWebCollection
        Dim currentSite As Microsoft.SharePoint.SPSite
        Dim siteCollection As Microsoft.SharePoint.Administration.SPSiteCollection
        Dim site As System.Collections.IEnumerator
        Dim webSite As System.Collections.IEnumerator
        Dim targetSite As Microsoft.SharePoint.SPSite = Nothing
        If _reportScope = 1 Then

            webApplication = SPWebApplication.Lookup(New Uri(_targetUrl))

            If Not webApplication Is Nothing Then
                siteCollection = webApplication.Sites
                site = siteCollection.GetEnumerator()

                While site.MoveNext()
                    currentSite = DirectCast(site.Current, Microsoft.SharePoint.SPSite)
                    currentWebCollection = currentSite.AllWebs
                    webSite = currentWebCollection.GetEnumerator()
                    While webSite.MoveNext()
                        currentWeb = DirectCast(webSite.Current, Microsoft.SharePoint.SPWeb)
                        ' Exit While leaves only the inner web loop. The outer loop still disposes
                        ' this site collection and moves to the next one, where the check fires
                        ' again on its first web.
                        If IsJobStopped() Then
                            Exit While
                        End If
                        Me.CheckSitePermissions(currentWeb)
                        ' IIf evaluates both arguments and logs the URL when the title is empty.
                        WriteToDetailsLogFile("Retrieving " & _reportName & " information for '" & IIf(currentWeb.Title.ToString() <> "", currentWeb.Title, currentWeb.Url) & "'", 0)
                        ' Non-root webs from AllWebs are logged and disposed here but not written;
                        ' their rows come from the recursion inside WriteSitePermissionLevels.
                        If currentWeb.IsRootWeb Then WriteSitePermissionLevels(currentWeb)
                        currentWeb.Dispose()
                    End While
                    If TypeOf webSite Is System.IDisposable Then
                        TryCast(webSite, System.IDisposable).Dispose()
                    End If
                    currentWebCollection = Nothing
                    ' Each web is disposed right after it is processed, and the site collection is
                    ' disposed only after all of its webs.
                    currentSite.Dispose()
                End While
                If TypeOf site Is System.IDisposable Then
                    TryCast(site, System.IDisposable).Dispose()
                End If
                siteCollection = Nothing
                webApplication = Nothing
            End If
        Else
            ' Scopes other than 1 read only the web at _targetUrl. targetSite is kept so it can be
            ' disposed at the end; it stays Nothing for scope 1.
            targetSite = New Microsoft.SharePoint.SPSite(_targetUrl)
            currentWeb = targetSite.OpenWeb()
            Me.CheckSitePermissions(currentWeb)
            WriteToDetailsLogFile("Retrieving " & _reportName & " information for '" & IIf(currentWeb.Title.ToString() <> "", currentWeb.Title, currentWeb.Url) & "'", 0)
            WriteSitePermissionLevels(currentWeb)
        End If
        ' The cleanup runs for both branches. For scope 1, currentWeb holds the last web
        ' enumerated.
        If Not currentWeb Is Nothing Then
            currentWeb.Close()
            currentWeb.Dispose()
            currentWeb = Nothing
        End If
        If Not targetSite Is Nothing Then targetSite.Dispose()
        Exit Sub
L0:
        ' The log entry names the web being read when one is open, and otherwise the target URL.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSitePermissionLevelsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(currentWeb Is Nothing, _targetUrl, currentWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row per role definition of the web, then, for scope 1 or 2, recurses into each
    ''' subweb from GetSubwebsForCurrentUser. A web rejected by CommonFunctions2.IsValidUrl with the
    ''' _includeHidden setting is skipped together with its whole subtree, because the recursion
    ''' sits inside that check.
    ''' </summary>
    Private Sub WriteSitePermissionLevels(ByVal web As SPWeb)
        On Error GoTo L0
        Dim column As SPRoleDefinition
        Dim firstRecord As Boolean
        Dim drow As DataRow
        Dim currWeb As SPWeb
        Dim currWebs As SPWebCollection
        Dim roleDefinitions As SPRoleDefinitionCollection
        Dim col As IEnumerator
        Dim web1 As IEnumerator

        If Not (web Is Nothing) Then
            If CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then
                roleDefinitions = web.RoleDefinitions
                firstRecord = False

                col = roleDefinitions.GetEnumerator
                Do While col.MoveNext
                    column = DirectCast(col.Current, SPRoleDefinition)
                    drow = _reportTable.NewRow
                    drow.Item("Web URL") = web.Url
                    drow.Item("Web Title") = web.Title
                    drow.Item("Permission Level") = column.Name
                    drow.Item("Description") = column.Description
                    ' BasePermissions is a flags enumeration, so ToString stores the names of the
                    ' granted flags as text.
                    drow.Item("Permissions") = column.BasePermissions.ToString()

                    _reportTable.Rows.Add(drow)

                    If Not (drow Is Nothing) Then
                        drow = Nothing
                    End If
                    ' Each row is pushed with Update and the table is cleared right after, so
                    ' _reportTable never holds more than the current row and memory does not grow
                    ' with the number of webs.
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    ' firstRecord limits the details log to one line per web, naming only the
                    ' first permission level written.
                    If firstRecord = False Then
                        WriteToDetailsLogFile("Retrieving " & _reportName & " information of " & column.Name & " for '" & IIf(web.Title.ToString() <> "", web.Title, web.Url) & "'", 0)
                        firstRecord = True
                    End If

                Loop
                If TypeOf col Is System.IDisposable Then
                    TryCast(col, System.IDisposable).Dispose()
                End If
                roleDefinitions = Nothing

                If ((_reportScope = 2) Or (_reportScope = 1)) Then
                    currWebs = web.GetSubwebsForCurrentUser

                    web1 = currWebs.GetEnumerator
                    Do While (web1.MoveNext)
                        currWeb = DirectCast(web1.Current, SPWeb)
                        ' A stop request returns from this level at once; the parent level checks
                        ' again before its next subweb, so the whole walk unwinds.
                        If IsJobStopped() Then
                            Exit Sub
                        End If
                        ' Each subweb passes through CheckSitePermissions before it is written, as
                        ' the top web does in the Export methods, and is disposed after its
                        ' subtree is done.
                        Me.CheckSitePermissions(currWeb)
                        Me.WriteSitePermissionLevels(currWeb)
                        currWeb.Dispose()
                    Loop
                    If TypeOf web1 Is System.IDisposable Then
                        TryCast(web1, System.IDisposable).Dispose()
                    End If
                    currWebs = Nothing
                End If
            End If
        End If
        Exit Sub
L0:
        ' Resume Next continues with the statement after the failure, so an error on one role
        ' definition skips only that statement and not the rest of the web.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionLevelsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

#End Region

#Region "/* Wss Site Columns Report Generation*/"

    ''' <summary>
    ''' Same traversal as ExportSitePermissionLevels, feeding WriteSiteColumnsInfo. In the
    ''' single-web branch, scope 3 suppresses the per-web details log line.
    ''' </summary>
    Private Sub ExportSiteColumns()
        On Error GoTo L0
        WriteToDetailsLogFile("Retrieving details for '" & _targetUrl & "'", 0)

        Dim webApplication As Microsoft.SharePoint.Administration.SPWebApplication
        Dim currentWeb As Microsoft.SharePoint.SPWeb = Nothing
        Dim currentWebCollection As Microsoft.SharePoint.SPWebCollection
        Dim currentSite As Microsoft.SharePoint.SPSite
        Dim siteCollection As Microsoft.SharePoint.Administration.SPSiteCollection
        Dim site As System.Collections.IEnumerator
        Dim webSite As System.Collections.IEnumerator
        Dim targetSite As Microsoft.SharePoint.SPSite = Nothing
        If _reportScope = 1 Then

            webApplication = SPWebApplication.Lookup(New Uri(_targetUrl))

            If Not webApplication Is Nothing Then
                siteCollection = webApplication.Sites
                site = siteCollection.GetEnumerator()

                While site.MoveNext()
                    currentSite = DirectCast(site.Current, Microsoft.SharePoint.SPSite)
                    currentWebCollection = currentSite.AllWebs
                    webSite = currentWebCollection.GetEnumerator()
                    While webSite.MoveNext()
                        currentWeb = DirectCast(webSite.Current, Microsoft.SharePoint.SPWeb)
                        If IsJobStopped() Then
                            Exit While
                        End If
                        Me.CheckSitePermissions(currentWeb)
                        WriteToDetailsLogFile("Retrieving " & _reportName & " information for '" & IIf(currentWeb.Title.ToString() <> "", currentWeb.Title, currentWeb.Url) & "'", 0)
                        ' As in the permission level export, only root webs are written here, and
                        ' WriteSiteColumnsInfo reaches the other webs through its recursion.
                        If currentWeb.IsRootWeb Then WriteSiteColumnsInfo(currentWeb)
                        currentWeb.Dispose()
                    End While
                    If TypeOf webSite Is System.IDisposable Then
                        TryCast(webSite, System.IDisposable).Dispose()
                    End If
                    currentWebCollection = Nothing
                    currentSite.Dispose()
                End While
                If TypeOf site Is System.IDisposable Then
                    TryCast(site, System.IDisposable).Dispose()
                End If
                siteCollection = Nothing
                webApplication = Nothing
            End If
        Else
            targetSite = New Microsoft.SharePoint.SPSite(_targetUrl)
            currentWeb = targetSite.OpenWeb()
            Me.CheckSitePermissions(currentWeb)
            If _reportScope <> 3 Then
                WriteToDetailsLogFile("Retrieving " & _reportName & " information for '" & IIf(currentWeb.Title.ToString() <> "", currentWeb.Title, currentWeb.Url) & "'", 0)
            End If
            WriteSiteColumnsInfo(currentWeb)
        End If
        If Not currentWeb Is Nothing Then
            currentWeb.Close()
            currentWeb.Dispose()
            currentWeb = Nothing
        End If
        If Not targetSite Is Nothing Then targetSite.Dispose()
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteColumnsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(currentWeb Is Nothing, _targetUrl, currentWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one row per field in web.Fields, then, for scope 1 or 2, recurses into subwebs.
    ''' Errors are caught with Try/Catch rather than Resume Next. An exception therefore abandons
    ''' the rest of this web's fields and its subwebs, while a parent level, which has its own Try,
    ''' carries on with its next subweb.
    ''' </summary>
    Private Sub WriteSiteColumnsInfo(ByVal web As SPWeb)
        Dim column As SPField
        Dim firstRecord As Boolean
        Dim drow As DataRow
        Dim currWeb As SPWeb
        Dim currWebs As SPWebCollection
        Dim fieldCollection As SPFieldCollection
        Dim ex As Exception
        Try
            If Not (web Is Nothing) Then

                If CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then

                    fieldCollection = web.Fields
                    firstRecord = False

                    For Each column In fieldCollection
                        ' The stop check runs for each field, not just each web, so a large field
                        ' collection can be interrupted midway.
                        If IsJobStopped() Then
                            Exit Sub
                        End If
                        drow = _reportTable.NewRow
                        drow.Item("Web URL") = web.Url
                        drow.Item("Web Title") = web.Title
                        drow.Item("Column Name") = column.Title
                        drow.Item("Type Internal Name") = column.Type.ToString()
                        drow.Item("Type Display Name") = column.TypeDisplayName.ToString()
                        drow.Item("Group") = column.Group.ToString()
                        drow.Item("Description") = column.Description
                        ' Boolean properties are stored as Yes/No text; only True gives Yes.
                        drow.Item("Required") = IIf(column.Required = True, "Yes", "No")
                        drow.Item("Enforce Unique Values") = IIf(column.EnforceUniqueValues = True, "Yes", "No")
                        drow.Item("Default Value") = column.DefaultValue
                        drow.Item("Push Changes To Lists") = IIf(column.PushChangesToLists = True, "Yes", "No")
                        drow.Item("ReadOnly Field") = IIf(column.ReadOnlyField = True, "Yes", "No")
                        drow.Item("Used In Web Content Types") = IIf(column.UsedInWebContentTypes = True, "Yes", "No")
                        drow.Item("Version") = column.Version

                        _reportTable.Rows.Add(drow)

                        ' The row is flushed at once and the table cleared, keeping _reportTable
                        ' to a single row as in the permission level report.
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()

                        If Not (drow Is Nothing) Then
                            drow = Nothing
                        End If
                        If firstRecord = False Then
                            ' _progressPercent is not updated anywhere in the column export, so
                            ' this logs its last value from ExportSitePermissions, or 0.
                            WriteToDetailsLogFile("Retrieving " & _reportName & " information for '" & column.Title & "' in '" & web.Url & "'", _progressPercent)
                            firstRecord = True
                        End If
                    Next
                    fieldCollection = Nothing

                    If ((_reportScope = 2) Or (_reportScope = 1)) Then
                        currWebs = web.GetSubwebsForCurrentUser

                        For Each currWeb In currWebs
                            If IsJobStopped() Then
                                Exit Sub
                            End If
                            Me.CheckSitePermissions(currWeb)
                            Me.WriteSiteColumnsInfo(currWeb)
                            currWeb.Dispose()
                        Next
                        currWebs = Nothing
                    End If
                End If
            End If
        Catch ex
            ' Only the exception message is logged, without the web URL.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteColumnsInfoIntoDB()", ex.Message)
        End Try
    End Sub

#End Region

#Region "/* Wss Site Permissions Report Generation*/"

    ''' <summary>
    ''' Same traversal as the other Export methods, feeding WriteSitePermissions, with two
    ''' differences. In scope 1, a stop request disposes the open web and site collection and
    ''' returns at once. The single-web branch computes a progress percentage before writing.
    ''' </summary>
    Private Sub ExportSitePermissions()
        On Error GoTo L0
        WriteToDetailsLogFile("Retrieving details for '" & _targetUrl & "'", 0)

        Dim webApplication As Microsoft.SharePoint.Administration.SPWebApplication
        Dim currentWeb As Microsoft.SharePoint.SPWeb = Nothing
        Dim currentWebCollection As Microsoft.SharePoint.SPWebCollection
        Dim currentSite As Microsoft.SharePoint.SPSite
        Dim siteCollection As Microsoft.SharePoint.Administration.SPSiteCollection
        Dim site As System.Collections.IEnumerator
        Dim webSite As System.Collections.IEnumerator
        Dim targetSite As Microsoft.SharePoint.SPSite = Nothing

        If _reportScope = 1 Then

            webApplication = SPWebApplication.Lookup(New Uri(_targetUrl))

            If Not webApplication Is Nothing Then
                siteCollection = webApplication.Sites
                site = siteCollection.GetEnumerator()

                While site.MoveNext()
                    currentSite = DirectCast(site.Current, Microsoft.SharePoint.SPSite)
                    currentWebCollection = currentSite.AllWebs
                    webSite = currentWebCollection.GetEnumerator()
                    While webSite.MoveNext()
                        currentWeb = DirectCast(webSite.Current, Microsoft.SharePoint.SPWeb)
                        If IsJobStopped() Then
                            currentWeb.Dispose()
                            currentSite.Dispose()
                            Exit Sub
                        End If
                        Me.CheckSitePermissions(currentWeb)
                        WriteToDetailsLogFile("Retrieving " & _reportName & " information for '" & IIf(currentWeb.Title.ToString() <> "", currentWeb.Title, currentWeb.Url) & "'", 0)
                        If currentWeb.IsRootWeb Then WriteSitePermissions(currentWeb)
                        currentWeb.Dispose()
                    End While
                    If TypeOf webSite Is System.IDisposable Then
                        TryCast(webSite, System.IDisposable).Dispose()
                    End If
                    currentWebCollection = Nothing
                    currentSite.Dispose()
                End While
                If TypeOf site Is System.IDisposable Then
                    TryCast(site, System.IDisposable).Dispose()
                End If
                siteCollection = Nothing
                webApplication = Nothing
            End If
        Else
            targetSite = New Microsoft.SharePoint.SPSite(_targetUrl)
            currentWeb = targetSite.OpenWeb()
            Me.CheckSitePermissions(currentWeb)

            If _reportScope = 1 Then
                EntryCount = 1
            Else
                ' EntryCount is the number of webs in the whole site collection that contains the
                ' target web.
                EntryCount = currentWeb.Site.AllWebs.Count
            End If

            ' Example: with 4 webs and _processedCount starting at 0, the count becomes 1 and
            ' _progressPercent = CInt(1 / 4 * 100) = 25. A zero count leaves the progress at 0 and
            ' avoids dividing by zero.
            If EntryCount > 0 Then
                _processedCount = _processedCount + 1
                _progressPercent = CInt((_processedCount / EntryCount) * 100)
            Else
                _processedCount = _processedCount + 0
                _progressPercent = 0
            End If

            ' OnTaskRunnerMarquee(False) is called only when a marquee text is set, before the
            ' computed progress is logged.
            If Not String.IsNullOrEmpty(_marqueeText) Then
                MarqueeRunner.OnTaskRunnerMarquee(False)
            End If

            WriteToDetailsLogFile("Retrieving " & _reportName & " information for '" & IIf(currentWeb.Title.ToString() <> "", currentWeb.Title, currentWeb.Url) & "'", _progressPercent)

            WriteSitePermissions(currentWeb)
        End If
        If Not currentWeb Is Nothing Then
            currentWeb.Close()
            currentWeb.Dispose()
            currentWeb = Nothing
        End If
        If Not targetSite Is Nothing Then targetSite.Dispose()
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSitePermissionsInformation()", Err.Number & vbTab & Err.Description & vbTab & If(currentWeb Is Nothing, _targetUrl, currentWeb.Url))
        Resume Next
    End Sub

    ''' <summary>
    ''' For a web with its own role assignments, this method emits rows through
    ''' AddSitePermissionsRow in two passes: one per SharePoint group of the web, then one per user
    ''' of the web. For a web that inherits, it writes a single row naming the ancestor it inherits
    ''' from. For scope 1 or 2 it then recurses into subwebs. bCheckAccountCount is passed ByRef to
    ''' every AddSitePermissionsRow call and is set True here when 1000 or more rows are waiting in
    ''' _reportTable.
    ''' </summary>
    Private Sub WriteSitePermissions(ByVal objSPWebObj As SPWeb, Optional ByRef bCheckAccountCount As Boolean = False)
        On Error GoTo L0
        Dim strTmpUserGroup As String
        Dim userGroup As SPGroup
        Dim spGroupColl As SPGroupCollection
        Dim strTmp As String
        Dim roleAssignment As SPRoleAssignment
        Dim spRoleAssignmentColl As SPRoleAssignmentCollection
        Dim rd As SPRoleDefinition
        Dim spRoleDefBindingColl As SPRoleDefinitionBindingCollection
        Dim siteUser As SPUser
        Dim spUserColl As SPUserCollection
        Dim lstFindAllUniqueGroups As List(Of String)
        Dim strGrp As Object
        Dim bFirstUnqRec As Boolean
        Dim newRow As DataRow
        Dim currentWeb As SPWeb
        Dim currentWebCollection As SPWebCollection
        Dim UserGroupEnumerator As IEnumerator
        Dim RoleAssignEnumerator As IEnumerator
        Dim RoleDefBindEnumerator As IEnumerator
        Dim RoleDefBbndEnumerator As IEnumerator
        Dim UserEnum As IEnumerator
        Dim groupEnumerator As List(Of String).Enumerator
        Dim WebSiteEnumerator As IEnumerator

        If Not (objSPWebObj Is Nothing) Then
            If CommonFunctions2.IsValidUrl(objSPWebObj.Url, _includeHidden, False, Nothing) Then
                ' HasUniqueRoleAssignments is True when the web has its own permissions rather
                ' than inheriting them from its parent.
                If objSPWebObj.HasUniqueRoleAssignments Then
                    strTmp = ""

                    strTmpUserGroup = ""
                    ' Every row of the group pass carries this fixed account type label.
                    strTmpUserGroup = "SharePoint group"
                    spGroupColl = objSPWebObj.Groups

                    UserGroupEnumerator = spGroupColl.GetEnumerator
                    Do While UserGroupEnumerator.MoveNext
                        userGroup = DirectCast(UserGroupEnumerator.Current, SPGroup)

                        spUserColl = userGroup.Users
                        ' A group with members gives one row per member for each role bound to the
                        ' group. A group without members still gives its role rows, with an empty
                        ' user name.
                        If (spUserColl Is Nothing) = False And spUserColl.Count > 0 Then
                            RoleAssignEnumerator = spUserColl.GetEnumerator
                            Do While RoleAssignEnumerator.MoveNext
                                siteUser = DirectCast(RoleAssignEnumerator.Current, SPUser)

                                ' The web's full RoleAssignments collection is enumerated again
                                ' for every member, so the work grows as members times
                                ' assignments.
                                spRoleAssignmentColl = objSPWebObj.RoleAssignments
                                RoleDefBindEnumerator = spRoleAssignmentColl.GetEnumerator
                                Do While RoleDefBindEnumerator.MoveNext
                                    roleAssignment = DirectCast(RoleDefBindEnumerator.Current, SPRoleAssignment)

                                    ' A match requires an exact, case-sensitive comparison of the
                                    ' group name with the string form of the assignment's member.
                                    If userGroup.Name.ToString = roleAssignment.Member.ToString Then
                                        spRoleDefBindingColl = roleAssignment.RoleDefinitionBindings
                                        RoleDefBbndEnumerator = spRoleDefBindingColl.GetEnumerator
                                        Do While RoleDefBbndEnumerator.MoveNext
                                            rd = DirectCast(RoleDefBbndEnumerator.Current, SPRoleDefinition)
                                            strTmp = ""
                                            strTmp = rd.Name.ToString

                                            ' Example: a group of 3 users bound to Read and
                                            ' Contribute gives 3 × 2 = 6 rows, each naming one
                                            ' user, the group and one role.
                                            AddSitePermissionsRow(objSPWebObj, siteUser.Name, strTmpUserGroup, strTmp, userGroup, bCheckAccountCount, False, "")
                                        Loop
                                        If TypeOf RoleDefBbndEnumerator Is System.IDisposable Then
                                            TryCast(RoleDefBbndEnumerator, System.IDisposable).Dispose()
                                        End If
                                    End If
                                Loop
                                If TypeOf RoleDefBindEnumerator Is System.IDisposable Then
                                    TryCast(RoleDefBindEnumerator, System.IDisposable).Dispose()
                                End If
                                spRoleAssignmentColl = Nothing
                            Loop
                            If TypeOf RoleAssignEnumerator Is System.IDisposable Then
                                TryCast(RoleAssignEnumerator, System.IDisposable).Dispose()
                            End If
                            spUserColl = Nothing
                        Else
                            spRoleAssignmentColl = objSPWebObj.RoleAssignments
                            RoleDefBindEnumerator = spRoleAssignmentColl.GetEnumerator
                            Do While RoleDefBindEnumerator.MoveNext
                                roleAssignment = DirectCast(RoleDefBindEnumerator.Current, SPRoleAssignment)

                                If userGroup.Name.ToString = roleAssignment.Member.ToString Then
                                    spRoleDefBindingColl = roleAssignment.RoleDefinitionBindings
                                    RoleDefBbndEnumerator = spRoleDefBindingColl.GetEnumerator
                                    Do While RoleDefBbndEnumerator.MoveNext
                                        rd = DirectCast(RoleDefBbndEnumerator.Current, SPRoleDefinition)
                                        strTmp = ""
                                        strTmp = rd.Name.ToString

                                        AddSitePermissionsRow(objSPWebObj, "", strTmpUserGroup, strTmp, userGroup, bCheckAccountCount, False, "")
                                    Loop
                                    If TypeOf RoleDefBbndEnumerator Is System.IDisposable Then
                                        TryCast(RoleDefBbndEnumerator, System.IDisposable).Dispose()
                                    End If
                                    spRoleDefBindingColl = Nothing
                                End If
                            Loop
                            If TypeOf RoleDefBindEnumerator Is System.IDisposable Then
                                TryCast(RoleDefBindEnumerator, System.IDisposable).Dispose()
                            End If
                            spRoleAssignmentColl = Nothing
                        End If
                        spUserColl = Nothing
                    Loop
                    If TypeOf UserGroupEnumerator Is System.IDisposable Then
                        TryCast(UserGroupEnumerator, System.IDisposable).Dispose()
                    End If
                    spGroupColl = Nothing
                    ' The second pass covers every user of the web. GetAccountType3 returns the
                    ' account type label and fills lstFindAllUniqueGroups with group names.
                    spUserColl = objSPWebObj.Users
                    strTmp = ""

                    UserEnum = spUserColl.GetEnumerator
                    Do While UserEnum.MoveNext
                        siteUser = DirectCast(UserEnum.Current, SPUser)

                        lstFindAllUniqueGroups = New List(Of String)
                        strTmpUserGroup = GetAccountType3(siteUser, lstFindAllUniqueGroups)
                        ' With no group names returned, one row is written per role of each
                        ' assignment whose member matches the user's login name. The match is
                        ' case-insensitive through LCase, and the group argument is empty.
                        If lstFindAllUniqueGroups.Count = 0 Then
                            spRoleAssignmentColl = objSPWebObj.RoleAssignments
                            RoleAssignEnumerator = spRoleAssignmentColl.GetEnumerator
                            Do While RoleAssignEnumerator.MoveNext
                                roleAssignment = DirectCast(RoleAssignEnumerator.Current, SPRoleAssignment)
                                If LCase(siteUser.LoginName.ToString()) = LCase(roleAssignment.Member.ToString) Then
                                    spRoleDefBindingColl = roleAssignment.RoleDefinitionBindings

                                    RoleDefBindEnumerator = spRoleDefBindingColl.GetEnumerator
                                    Do While RoleDefBindEnumerator.MoveNext
                                        rd = DirectCast(RoleDefBindEnumerator.Current, SPRoleDefinition)
                                        strTmp = ""
                                        strTmp = rd.Name

                                        AddSitePermissionsRow(objSPWebObj, siteUser.Name, strTmpUserGroup, strTmp, Nothing, bCheckAccountCount, True, "")
                                    Loop
                                    If TypeOf RoleDefBindEnumerator Is System.IDisposable Then
                                        TryCast(RoleDefBindEnumerator, System.IDisposable).Dispose()
                                    End If
                                    spRoleDefBindingColl = Nothing
                                End If
                            Loop
                            If TypeOf RoleAssignEnumerator Is System.IDisposable Then
                                TryCast(RoleAssignEnumerator, System.IDisposable).Dispose()
                            End If
                            spRoleAssignmentColl = Nothing
                        Else
                            ' With group names returned, the same login-name matching runs once
                            ' per group name, and that name is passed as the last argument. The
                            ' match does not depend on the group, so a user with 2 listed groups
                            ' and one direct assignment holding 2 roles gives 2 × 2 = 4 rows.
                            groupEnumerator = lstFindAllUniqueGroups.GetEnumerator
                            Do While groupEnumerator.MoveNext

                                strGrp = groupEnumerator.Current

                                spRoleAssignmentColl = objSPWebObj.RoleAssignments
                                RoleAssignEnumerator = spRoleAssignmentColl.GetEnumerator
                                Do While RoleAssignEnumerator.MoveNext
                                    roleAssignment = DirectCast(RoleAssignEnumerator.Current, SPRoleAssignment)

                                    If LCase(siteUser.LoginName.ToString()) = LCase(roleAssignment.Member.ToString) Then
                                        spRoleDefBindingColl = roleAssignment.RoleDefinitionBindings
                                        RoleDefBindEnumerator = spRoleDefBindingColl.GetEnumerator
                                        Do While RoleDefBindEnumerator.MoveNext
                                            rd = DirectCast(RoleDefBindEnumerator.Current, SPRoleDefinition)
                                            strTmp = ""
                                            strTmp = rd.Name

                                            AddSitePermissionsRow(objSPWebObj, siteUser.Name, strTmpUserGroup, strTmp, Nothing, bCheckAccountCount, True, strGrp.ToString)
                                        Loop
                                        If TypeOf RoleDefBindEnumerator Is System.IDisposable Then
                                            TryCast(RoleDefBindEnumerator, System.IDisposable).Dispose()
                                        End If
                                        spRoleDefBindingColl = Nothing
                                    End If
                                Loop
                                If TypeOf RoleAssignEnumerator Is System.IDisposable Then
                                    TryCast(RoleAssignEnumerator, System.IDisposable).Dispose()
                                End If
                                spRoleAssignmentColl = Nothing
                            Loop
                            groupEnumerator.Dispose()
                            lstFindAllUniqueGroups = Nothing
                        End If
                    Loop
                    If TypeOf UserEnum Is System.IDisposable Then
                        TryCast(UserEnum, System.IDisposable).Dispose()
                    End If
                    spUserColl = Nothing
                Else
                    ' For inherited permissions a single row is written, with Unique set to the
                    ' text False and Unique Ancestor taken from FirstUniqueAncestorWeb, the web
                    ' whose assignments this one uses.
                    newRow = _reportTable.NewRow
                    newRow.Item("Web URL") = objSPWebObj.Url
                    newRow.Item("Web Title") = objSPWebObj.Title

                    newRow.Item("Unique") = "False"
                    newRow.Item("Unique Ancestor") = objSPWebObj.FirstUniqueAncestorWeb.Url

                    _reportTable.Rows.Add(newRow)

                    bFirstUnqRec = False

                    If Not (newRow Is Nothing) Then
                        newRow = Nothing
                    End If
                    ' The row is flushed and the table cleared only while DbConnection exists and
                    ' is open. Otherwise the row stays in _reportTable, and later inherited webs
                    ' add to it.
                    If Not DbConnection Is Nothing Then
                        If DbConnection.State = ConnectionState.Open Then
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                            ' bFirstUnqRec is reset just above, so each flushed inherited web logs
                            ' one details line.
                            If bFirstUnqRec = False Then
                                WriteToDetailsLogFile("Retrieving " & _reportName & " information for '" & IIf(objSPWebObj.Title.ToString() <> "", objSPWebObj.Title, objSPWebObj.Url) & "'", 0)
                                bFirstUnqRec = True
                            End If
                        End If
                    End If
                    ' When 1000 or more rows are pending, the flag is raised for the caller, the
                    ' lost-connection message is logged, and the method returns before visiting
                    ' any subwebs.
                    If _reportTable.Rows.Count >= 1000 Then
                        bCheckAccountCount = True
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", "SQL Connection Lost")
                        Exit Sub
                    End If
                End If

                ' Recursion runs for both unique and inherited webs. Each subweb passes through
                ' CheckSitePermissions first and is disposed after its subtree is done.
                If ((_reportScope = 2) Or (_reportScope = 1)) Then
                    currentWebCollection = objSPWebObj.GetSubwebsForCurrentUser
                    WebSiteEnumerator = currentWebCollection.GetEnumerator
                    Do While WebSiteEnumerator.MoveNext
                        currentWeb = DirectCast(WebSiteEnumerator.Current, SPWeb)
                        If IsJobStopped() Then
                            Exit Sub
                        End If
                        Me.CheckSitePermissions(currentWeb)

                        WriteSitePermissions(currentWeb)
                        currentWeb.Dispose()
                    Loop

                    If TypeOf WebSiteEnumerator Is System.IDisposable Then
                        TryCast(WebSiteEnumerator, System.IDisposable).Dispose()
                    End If
                    currentWebCollection = Nothing
                End If

            End If
        End If
        Exit Sub
L0:
        ' Resume Next continues after the failing statement, so an error on one group, user or
        ' role skips that statement and the passes go on.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objSPWebObj.Url)
        Resume Next
    End Sub

#End Region

End Class
