' Collects SharePoint site data into report rows for several report types: site collection
' inventory, per-site permission inventory, usage, available web templates and site summaries.
' Each writer fills one row of the shared _reportTable, pushes it with _reportAdapter.Update, then
' clears the table, so the table never holds more than one pending row.
' NeedToCancelReportDataCollection2 is polled between steps, and a true result ends the writer
' early. WriteSiteInventory and WriteSiteSummaryInfo call themselves on each subweb the current
' user can reach when _reportScope is 1 or 2. CountSubWebs supplies recursive web counts to both
' the collection inventory and the summary writers.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Writes rows only when o is a root web (no parent). It writes one row per member of each site
    ''' group, or one row with empty members for a group with no users. The per-collection figures
    ''' (sub-web count, cumulative size, content type count) are computed once and repeated on every
    ''' row.
    ''' </summary>
    Private Sub WriteSiteCollectionInventory(ByVal o As SPWeb)
        Dim contentTypeCount As Integer
        Dim subWebCount As Long
        Dim totalSize As Double
        Dim content As String = ""

        Try
            If o.ParentWeb Is Nothing Then
                If NeedToCancelReportDataCollection2() Then Exit Sub

                'Counts the content types of the web that are not hidden.
                For Each contentType As SPContentType In o.AvailableContentTypes
                    ' The comparison is case-sensitive, so only types whose group is exactly
                    ' "_Hidden" are left out of the count.
                    If contentType.Group <> "_Hidden" Then contentTypeCount = contentTypeCount + 1
                Next
                If NeedToCancelReportDataCollection2() Then Exit Sub

                ' CountSubWebs counts o itself as well, so one is taken off. For example, a root
                ' with two children, one of which has a child, gives 4, which becomes 3.
                CountSubWebs(o, subWebCount)
                If subWebCount > 0 Then subWebCount -= 1

                Dim msGroupsList As New List(Of SPGroup)

                ' The cumulative size starts from the root's own size and adds each subweb
                ' returned by GetSubwebsForCurrentUser. If the root size is zero or less, nothing
                ' is summed and totalSize stays 0.
                Dim size As Decimal = GetWebSizeFromContentDatabases(o, False)
                If size > 0 Then
                    Dim cumulative As Decimal = size
                    Dim subWebs As SPWebCollection = o.GetSubwebsForCurrentUser()
                    If NeedToCancelReportDataCollection2() Then Exit Sub
                    For Each subWeb As SPWeb In subWebs
                        Try
                            size = GetWebSizeFromContentDatabases(subWeb, False)
                            cumulative = cumulative + size
                        Finally
                            ' Each subweb from the collection is disposed in Finally, so it is
                            ' released even when the size lookup throws.
                            subWeb.Dispose()
                        End Try
                    Next
                    ' Rounds to two decimals before conversion. For example, 10.123 plus 2.5 gives
                    ' 12.623, which is reported as 12.62.
                    If cumulative > 0 Then cumulative = Math.Round(cumulative, 2)
                    totalSize = System.Convert.ToDouble(cumulative)
                End If

                For Each spGroup As SPGroup In o.SiteGroups
                    Try
                        ' Contains keeps the list free of repeated group entries. A failure for
                        ' one group is logged and the loop moves on to the next group.
                        If Not msGroupsList.Contains(spGroup) Then msGroupsList.Add(spGroup)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                        "WriteSiteCollectionInventoryIntoDB()-Group", Err.Description & vbTab, content)
                    End Try
                Next
                If NeedToCancelReportDataCollection2() Then Exit Sub

                For Each spg As SPGroup In msGroupsList
                    Dim memberNames As New List(Of String)
                    For Each user As SPUser In spg.Users

                        Dim userName As String = user.Name

                        'Removes the claims prefix from the login name.
                        If userName.Contains("i:0#.w|") Then

                            ' Keeps only the text after the first pipe. For example, "i:0#.w|abc"
                            ' becomes "abc". Names without one of the four listed prefixes are
                            ' kept unchanged.
                            userName = userName.Substring(userName.IndexOf("|") + 1)

                        ElseIf userName.Contains("c:0(.s|") Then

                            userName = userName.Substring(userName.IndexOf("|") + 1)

                        ElseIf userName.Contains("i:0#.f|") Then

                            userName = userName.Substring(userName.IndexOf("|") + 1)

                        ElseIf userName.Contains("c:0!.s|") Then

                            userName = userName.Substring(userName.IndexOf("|") + 1)

                        End If

                        memberNames.Add(userName)
                    Next

                    ' Declared inside the group loop, so the progress message is shown once for
                    ' each group rather than once per site.
                    Dim isProgressShown As Boolean = False

                    If memberNames.Count <> 0 Then
                        If NeedToCancelReportDataCollection2() Then Exit Sub

                        For Each u As String In memberNames
                            Dim newCustomRowSum As DataRow = Nothing


                            newCustomRowSum = _reportTable.NewRow()

                            newCustomRowSum("Site Title") = o.Title


                            newCustomRowSum("Site URL") = o.Url
                            newCustomRowSum("Created Date") = o.Created
                            newCustomRowSum("Modified Date") = o.LastItemModifiedDate
                            newCustomRowSum("Description") = o.Description
                            newCustomRowSum("Number of sub-webs") = subWebCount
                            newCustomRowSum("Cumulative size (MB)") = totalSize.ToString()
                            newCustomRowSum("Number of site groups") = o.SiteGroups.Count
                            newCustomRowSum("Group Name") = spg.Name
                            newCustomRowSum("Group Members") = u
                            newCustomRowSum("Number of lists") = o.Lists.Count
                            newCustomRowSum("Number of Content types") = contentTypeCount
                            newCustomRowSum("UI version") = o.UIVersion
                            _reportTable.Rows.Add(newCustomRowSum)
                            ' The row is saved immediately and then cleared from the table, so the
                            ' next Update only sends the next new row.
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()

                            If Not isProgressShown Then
                                'Report Message
                                UpdateProgressStatus2("Retrieving details for '" & o.Title & "'", 0)
                                isProgressShown = True
                            End If
                        Next

                    Else

                        ' Groups with no users still get a row, with an empty "Group Members"
                        ' value, so every group appears in the report.
                        If NeedToCancelReportDataCollection2() Then Exit Sub

                        Dim newCustomRowSums As DataRow = Nothing
                        newCustomRowSums = _reportTable.NewRow()

                        newCustomRowSums("Site Title") = o.Title


                        newCustomRowSums("Site URL") = o.Url
                        newCustomRowSums("Created Date") = o.Created
                        newCustomRowSums("Modified Date") = o.LastItemModifiedDate
                        newCustomRowSums("Description") = o.Description
                        newCustomRowSums("Number of sub-webs") = subWebCount
                        newCustomRowSums("Cumulative size (MB)") = totalSize.ToString()
                        newCustomRowSums("Number of site groups") = o.SiteGroups.Count
                        newCustomRowSums("Group Name") = spg.Name
                        newCustomRowSums("Group Members") = ""
                        newCustomRowSums("Number of lists") = o.Lists.Count
                        newCustomRowSums("Number of Content types") = contentTypeCount
                        newCustomRowSums("UI version") = o.UIVersion
                        _reportTable.Rows.Add(newCustomRowSums)
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()

                        If Not isProgressShown Then
                            'Report Message
                            UpdateProgressStatus2("Retrieving details for '" & o.Title & "'", 0)
                            If NeedToCancelReportDataCollection2() Then Exit Sub
                            isProgressShown = True
                        End If
                    End If

                Next
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "WriteSiteCollectionInventoryIntoDB()", Err.Description & vbTab, content)
        End Try

    End Sub
    ''' <summary>
    ''' Writes one row for each pair of permission level and member found in o's role assignments.
    ''' When _reportScope is 1 or 2, it then repeats the process on each accessible subweb.
    ''' </summary>
    Private Sub WriteSiteInventory(ByVal o As SPWeb)
        Dim number As String = ""

        Try
            If NeedToCancelReportDataCollection2() Then Exit Sub

            ' roleType holds the distinct role definition names in the order they are first seen,
            ' and that order sets the order of the output rows. msroleMembersList maps each member
            ' name to the role names bound to it.
            Dim roleType As New List(Of String)
            Dim msUsersList As New List(Of String)
            Dim msroleMembersList As New Dictionary(Of String, List(Of String))

            'Collect roles and iterate roleAssignment
            Dim roleassign As SPRoleAssignment

            'Collect Members and iterate role collection
            For Each roleassign In o.RoleAssignments
                ' Errors are handled per assignment, so one unreadable assignment is logged and
                ' skipped without stopping the rest.
                Try

                    If NeedToCancelReportDataCollection2() Then Exit Sub
                    Dim role As SPRoleDefinition
                    Dim group As New List(Of String)

                    For Each role In roleassign.RoleDefinitionBindings


                        If NeedToCancelReportDataCollection2() Then Exit Sub
                        If Not roleType.Contains(role.Name) Then roleType.Add(role.Name)
                        group.Add(role.Name)

                    Next
                    ' Dictionary.Add throws if a member name already exists as a key. The catch
                    ' below then logs the error, and only the first assignment for that name is
                    ' kept.
                    msroleMembersList.Add(roleassign.Member.Name, group)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                                      "WriteSiteInventoryIntoDB()", "Retrieving Role definition failed", ex.Message, number)
                End Try


            Next
            'Loop roleAssignment for each member
            Dim isProgressShown As Boolean = False

            For Each strPermissionlevel As String In roleType
                If NeedToCancelReportDataCollection2() Then Exit Sub

                ' The list is rebuilt for each permission level, so it only holds the members that
                ' have the current level.
                msUsersList.Clear()
                For Each kvp As KeyValuePair(Of String, List(Of String)) In msroleMembersList
                    If Not kvp.Value.Contains(strPermissionlevel) Then Continue For

                    Dim strTemp As String = kvp.Key

                    'Display only the login name instead of the membership provider name
                    If strTemp.Contains("i:0#.w|") Or strTemp.Contains("c:0(.s|") Or strTemp.Contains("i:0#.f|") Or strTemp.Contains("c:0!.s|") Then
                        ' Removes everything up to and including the first pipe from a
                        ' claims-encoded member name, the same way the collection inventory does.
                        strTemp = strTemp.Substring(strTemp.IndexOf("|") + 1)
                    End If
                    msUsersList.Add(strTemp)
                Next

                For Each strGroupOrUsers As String In msUsersList

                    If NeedToCancelReportDataCollection2() Then Exit Sub

                    Try

                        Dim newCustomRowCust As DataRow = Nothing


                        newCustomRowCust = _reportTable.NewRow()

                        newCustomRowCust("Site Title") = o.Title


                        newCustomRowCust("Site URL") = o.Url
                        newCustomRowCust("Created Date") = o.Created
                        newCustomRowCust("Modified Date") = o.LastItemModifiedDate
                        newCustomRowCust("Description") = o.Description
                        newCustomRowCust("Number of columns") = o.AvailableFields.Count
                        ' Uses o.Webs.Count, which counts only direct child webs, unlike the
                        ' recursive CountSubWebs count in the other writers.
                        newCustomRowCust("Number of sub-webs") = o.Webs.Count.ToString()
                        newCustomRowCust("Number of lists") = o.Lists.Count
                        newCustomRowCust("Number of groups") = o.SiteGroups.Count

                        newCustomRowCust("Number of Content types") = o.ContentTypes.Count

                        ' Reports whether this web has its own role assignments or takes them from
                        ' its parent.
                        If o.HasUniqueRoleAssignments Then
                            newCustomRowCust("Permission Type") = "Unique"
                        Else
                            newCustomRowCust("Permission Type") = "Inherited"
                        End If
                        newCustomRowCust("Permission Level") = strPermissionlevel
                        newCustomRowCust("Groups/Users") = strGroupOrUsers
                        _reportTable.Rows.Add(newCustomRowCust)
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()


                        If Not isProgressShown Then

                            'Report Message
                            UpdateProgressStatus2("Retrieving 'Site Inventory' information of '" & o.Title & "'", 0)
                            isProgressShown = True
                        End If
                        If NeedToCancelReportDataCollection2() Then Exit Sub
                    Catch e As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteInventoryIntoDB()- Adding site details to Database", e.Message & vbTab & number)
                    End Try
                Next
            Next
            'SubSite Processing

            If _reportScope = 2 Or _reportScope = 1 Then
                If NeedToCancelReportDataCollection2() Then Exit Sub

                For Each subw As SPWeb In o.GetSubwebsForCurrentUser()
                    ' Each subweb is passed to CheckSitePermission2 before it is read. It is
                    ' disposed both on cancellation and after its recursive pass.
                    CheckSitePermission2(subw)

                    If NeedToCancelReportDataCollection2() Then
                        subw.Dispose()
                        Exit Sub
                    End If
                    WriteSiteInventory(subw)
                    subw.Dispose()

                Next
            End If
        Catch e As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteInventoryIntoDB()", e.Message & vbTab & o.Url)
        End Try


    End Sub
    ''' <summary>
    ''' Chooses the usage source. When the IIS-log flag is set, _reportScope decides which webs are
    ''' handed to WriteSiteUsageFromIisLog. Otherwise it falls back to WriteSiteUsageFromUsageData
    ''' for o.
    ''' </summary>
    Private Sub WriteSiteUsageInfo(ByVal o As SPWeb)
        Try
            If Pelvera.PELMEDOR.Common.IISLogBasedUsageReport Then
                If _reportScope = 1 Then
                    Try
                        Using connection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                            Dim hitCount As Integer
                            ' The table name is built from TaskTableName with each "]" doubled, so
                            ' the name stays inside the bracket-quoted identifier.
                            Using countCommand As New SqlCommand("select count([URL]) from [UsageSiteHitsTable" & Replace(Pelvera.PELMEDOR.Common.TaskTableName, "]", "]]") & "]", connection)
                                hitCount = CInt(countCommand.ExecuteScalar())
                            End Using
                            ' URLs are only read when the hits table has at least one row. With
                            ' zero hits, no web is processed for scope 1.
                            If hitCount > 0 Then
                                Using urlCommand As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Replace(Pelvera.PELMEDOR.Common.TaskTableName, "]", "]]") & "]  order by ID desc", connection)
                                    Using reader As SqlDataReader = urlCommand.ExecuteReader()
                                        While reader.Read()
                                            Dim absoluteUrl As String = String.Empty
                                            Try
                                                ' Exiting here leaves through the enclosing Using
                                                ' blocks, so the reader, commands and connection are
                                                ' still disposed.
                                                If NeedToCancelReportDataCollection2() Then Exit Sub
                                                ' Column index 2 is AbsoluteUrl in the select list
                                                ' above. Each URL opens its own SPSite and web, and
                                                ' a failure for one URL is logged before the loop
                                                ' continues with the next row.
                                                absoluteUrl = reader.GetString(2)
                                                Using site As New SPSite(absoluteUrl)
                                                    Using web As SPWeb = site.OpenWeb()
                                                        WriteSiteUsageFromIisLog(web)
                                                    End Using
                                                End Using
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB", "Processing usage page hits for every web", absoluteUrl, ex.Message)
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If
                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB", "Scope 1", ex.Message)
                    End Try
                ElseIf _reportScope = 2 Then
                    Try
                        ' Reverse changes the shared list in place, so each call through this
                        ' branch flips its order again before iterating.
                        Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each url As String In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                If NeedToCancelReportDataCollection2() Then Exit Sub
                                Using site As New SPSite(url)
                                    Using web As SPWeb = site.OpenWeb()
                                        WriteSiteUsageFromIisLog(web)
                                    End Using
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB", "Scope 2 loop", url, ex.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                ElseIf _reportScope = 3 Then
                    WriteSiteUsageFromIisLog(o)
                End If
            Else
                WriteSiteUsageFromUsageData(o)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB()", ex.Message, o.Url)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one row for each visible web template available to o, for language 1033. The first
    ''' row written triggers a single progress message.
    ''' </summary>
    Private Sub WriteSiteTemplatesInfo(ByVal o As SPWeb)
        ' Any failing statement is logged at L0, and Resume Next continues with the statement
        ' after it, so one bad template does not stop the loop.
        On Error GoTo L0
        Dim added As Boolean

        Dim siteTemplatesList As SPWebTemplateCollection = o.GetAvailableWebTemplates(1033)
        Dim webTemplate As SPWebTemplate

        added = False

        For Each webTemplate In siteTemplatesList
            Dim customRow As DataRow = _reportTable.NewRow()

            If Not webTemplate.IsHidden Then
                customRow("Web URL") = o.Url
                customRow("Web Title") = o.Title
                customRow("Description") = webTemplate.Description
                ' Templates with an empty display category are reported under "Custom".
                customRow("Category") = IIf(webTemplate.DisplayCategory <> "", webTemplate.DisplayCategory, "Custom")
                customRow("Template Title") = webTemplate.Title
                customRow("ID") = webTemplate.ID
                customRow("Template Name") = webTemplate.Name
                _reportTable.Rows.Add(customRow)
                If Not customRow Is Nothing Then
                    customRow = Nothing
                End If

                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If Not added Then
                    'Report Message
                    UpdateProgressStatus2("Retrieving details for '" & o.Title & "'", 0)
                    added = True
                End If
            End If
        Next

        siteTemplatesList = Nothing
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteTemplatesInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & o.Url)
        Resume Next
    End Sub
    ''' <summary>
    ''' Writes one summary row for o when it is not Nothing and its URL passes IsValidUrl. When
    ''' _reportScope is 1 or 2, it recurses into each accessible subweb.
    ''' </summary>
    Private Sub WriteSiteSummaryInfo(ByVal o As SPWeb)
        Dim subWebCount As Long
        Dim size As Double
        ' Errors are logged at L0 and execution resumes at the next statement, so a failing
        ' property only leaves its column unset.
        On Error GoTo L0

        If Not o Is Nothing Then
            If CommonFunctions2.IsValidUrl(o.Url, _isScheduledTask, False, Nothing) Then
                Dim fld As SPFieldCollection = o.Fields
                Dim document As Integer = 0
                For Each spF As SPField In fld
                    ' Counts columns outside the "_hidden" group, compared without case, that also
                    ' pass IsProperField2. The count goes into "Number of Site Columns".
                    If spF.Group.ToLower() <> "_hidden" Then
                        If CommonFunctions2.IsProperField2(spF) Then
                            document = document + 1
                        End If
                    End If
                Next
                fld = Nothing

                CountSubWebs(o, subWebCount)
                Dim added As Boolean = False
                ' Removes o itself from the recursive count, as in WriteSiteCollectionInventory.
                If subWebCount > 0 Then subWebCount -= 1

                Dim customRow As DataRow = Nothing

                customRow = _reportTable.NewRow()
                customRow("Web URL") = o.Url
                customRow("Web Title") = o.Title
                customRow("Author") = o.Author.LoginName
                customRow("Created Date") = o.Created
                customRow("Last Item Modified Date") = o.LastItemModifiedDate
                If Not String.IsNullOrEmpty(o.Url) Then


                    Dim total As Decimal = 0
                    ' The False call fills "Web Size (in MB)" and the True call fills "Cumulative
                    ' Size (in MB)". Both are rounded to two decimals when positive.
                    total = GetWebSizeFromContentDatabases(o, False)

                    If total > 0 Then
                        Dim factor As Decimal

                        factor = total
                        If factor > 0D Then factor = Math.Round(factor, 2)
                        size = System.Convert.ToDouble(factor)
                    End If
                    customRow("Web Size (in MB)") = size
                    total = 0
                    total = GetWebSizeFromContentDatabases(o, True)

                    If total > 0 Then
                        Dim factor As Decimal

                        factor = total
                        If factor > 0D Then factor = Math.Round(factor, 2)
                        ' size is shared by both columns. If the second total is not positive, the
                        ' cumulative column gets the value left from the web-size step, which is 0
                        ' if that was not positive either.
                        size = System.Convert.ToDouble(factor)
                    End If
                    customRow("Cumulative Size (in MB)") = size

                    total = 0

                End If

                customRow("Number of sub-webs") = subWebCount
                customRow("Number of Users") = o.Users.Count
                customRow("Number of Groups") = o.Groups.Count
                customRow("Number of Lists") = o.Lists.Count
                customRow("Number of Alerts") = o.Alerts.Count
                customRow("Number of Content Types") = CountContentTypes(o)
                customRow("Number of Site Columns") = document

                _reportTable.Rows.Add(customRow)
                _reportAdapter.Update(_reportTable)
                If Not customRow Is Nothing Then
                    customRow = Nothing
                End If
                _reportTable.Rows.Clear()

                ' added is a local that starts False, so the progress message is shown once for
                ' every web processed, including each recursive call. An empty title falls back to
                ' the URL.
                If Not added Then
                    'Report Message
                    UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(o.Title <> "", o.Title, o.Url) & "'", 0)

                    added = True
                End If
                Dim subWebs As SPWebCollection

                If _reportScope = 2 Or _reportScope = 1 Then
                    subWebs = o.GetSubwebsForCurrentUser()
                    For Each subw As SPWeb In subWebs

                        CheckSitePermission2(subw)

                        If NeedToCancelReportDataCollection2() Then
                            subw.Dispose()
                            Exit Sub
                        End If
                        If Not String.IsNullOrEmpty(_marqueeText) Then
                            ' Signals the marquee before each subweb is processed, but only when
                            ' marquee text is set.
                            TaskRunnerEvents.OnTaskRunnerMarquee(False)
                        End If
                        WriteSiteSummaryInfo(subw)
                        subw.Dispose()

                    Next

                    subWebs = Nothing
                End If
            End If
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSummaryInfoIntoDB()", Err.Description & vbTab & o.Url)
        Resume Next
    End Sub
    ''' <summary>
    ''' Adds one to count for o, then recurses into every subweb the current user can access. The
    ''' final count therefore includes o, and callers subtract one. Each subweb is disposed after
    ''' its subtree has been counted.
    ''' </summary>
    Public Sub CountSubWebs(ByVal o As SPWeb, ByRef count As Long)
        ' An error is logged and ends only this call. The parent call continues with its remaining
        ' subwebs, and count keeps everything added so far.
        On Error GoTo L0
        count = count + 1
        Dim subw As SPWeb
        For Each subw In o.GetSubwebsForCurrentUser()
            CountSubWebs(subw, count)
            subw.Dispose()
        Next
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSubWebsCount()", Err.Number & vbTab & Err.Description & vbTab & o.Url)
    End Sub
End Class
