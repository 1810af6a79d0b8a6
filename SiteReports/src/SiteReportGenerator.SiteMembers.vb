' Writes SharePoint site inventory rows into the shared report table, and each row is saved to the
' database through the shared adapter as soon as it is built. WriteSiteCollectionInventory acts
' only on a top-level web: it works out collection-wide figures once, then writes one row per
' group member, or one row with a blank member for a group with no users. WriteSiteInventory turns
' a web's role assignments into one row per permission level and member, then, for report scope 1
' or 2, calls itself on each subweb. Both methods call IsCancellationRequested between stages and
' return early, so rows already saved stay in the database. Exceptions are written to the error
' log instead of being rethrown.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    Private _userSelection As String
    Private _includeHidden As Boolean
    Private UserList As SPList

    ''' <summary>
    ''' Builds the content type count, subweb count and cumulative size once, then copies these
    ''' values onto every row it writes for the collection's groups.
    ''' </summary>
    Private Sub WriteSiteCollectionInventory(ByVal web As SPWeb)
        Dim contentTypeCount As Integer
        Dim subWebCount As Long
        Dim cumulativeSize As Double
        Dim logInfo As String = ""
        Try
            ' A web with a parent is not a site collection root, so the method writes nothing for
            ' it.
            If web.ParentWeb Is Nothing Then
                If IsCancellationRequested() Then
                    Return
                End If
                For Each contentType As SPContentType In web.AvailableContentTypes
                    ' Content types in the "_Hidden" group are left out of the count.
                    If contentType.Group <> "_Hidden" Then
                        contentTypeCount += 1
                    End If
                Next
                ' subWebCount is reduced by one when it is above zero, so a result of 5 from
                ' CountSubWebs is reported as 4.
                CountSubWebs(web, subWebCount)
                If subWebCount > 0L Then
                    subWebCount -= 1L
                End If
                Dim groups As New List(Of SPGroup)
                Dim webSize As Decimal = 0D
                If IsCancellationRequested() Then
                    Return
                End If
                ' The size is the root's CalculateWebSize result plus that of each subweb the
                ' current user can see. If the root's result is zero, the subwebs are not added
                ' and cumulativeSize stays 0.
                webSize = CalculateWebSize(web, False)
                If webSize > 0D Then
                    Dim totalSize As Decimal = webSize
                    Dim subWebs As SPWebCollection = web.GetSubwebsForCurrentUser()
                    For Each subWeb As SPWeb In subWebs
                        webSize = 0D
                        webSize = CalculateWebSize(subWeb, False)
                        totalSize = Decimal.Add(totalSize, webSize)
                        ' Each SPWeb from the enumeration is disposed after its size is read, so
                        ' it does not stay open for the rest of the run.
                        subWeb.Dispose()
                    Next
                    If totalSize > 0D Then
                        ' Decimal.Round defaults to rounding half to even, so 12.345 becomes 12.34
                        ' and 12.355 becomes 12.36.
                        totalSize = Decimal.Round(totalSize, 2)
                    End If
                    cumulativeSize = Convert.ToDouble(totalSize)
                End If
                If IsCancellationRequested() Then
                    Return
                End If
                ' Groups are copied into a local list, and any group already in it is skipped. If
                ' one group fails, the error is logged and the loop goes on to the next group.
                For Each siteGroup As SPGroup In web.SiteGroups
                    Try
                        If Not groups.Contains(siteGroup) Then
                            groups.Add(siteGroup)
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteCollectionInventoryIntoDB()-Group", New Object() {Err.Description & vbTab, logInfo})
                    End Try
                Next
                For Each group As SPGroup In groups
                    If IsCancellationRequested() Then
                        Return
                    End If
                    Dim members As New List(Of String)
                    For Each user As SPUser In group.Users
                        Dim userName As String = user.Name
                        If userName.Contains("i:0#.w|") OrElse userName.Contains("c:0(.s|") OrElse userName.Contains("i:0#.f|") OrElse userName.Contains("c:0!.s|") Then
                            userName = userName.Substring(userName.IndexOf("|") + 1)
                        End If
                        members.Add(userName)
                    Next
                    If members.Count <> 0 Then
                        If IsCancellationRequested() Then
                            Return
                        End If
                        For Each memberName As String In members
                            If IsCancellationRequested() Then
                                Return
                            End If
                            Dim row As DataRow = Nothing
                            ' Adding the row, calling Update and then clearing the table means
                            ' each row is saved on its own, and the table is empty again before
                            ' the next row is built.
                            row = _reportTable.NewRow()
                            row("Site Title") = web.Title
                            row("Site URL") = web.Url
                            row("Created Date") = web.Created
                            row("Modified Date") = web.LastItemModifiedDate
                            row("Description") = web.Description
                            row("Number of sub-webs") = subWebCount
                            row("Cumulative size (MB)") = cumulativeSize.ToString()
                            row("Number of site groups") = web.SiteGroups.Count
                            row("Group Name") = group.LoginName
                            row("Group Members") = memberName
                            row("Number of lists") = web.Lists.Count
                            row("Number of Content types") = contentTypeCount
                            row("UI version") = web.UIVersion
                            _reportTable.Rows.Add(row)
                            _reportAdapter.Update(_reportTable)
                            _reportTable.Rows.Clear()
                        Next
                    Else
                        ' A group with no users still gets a row, with an empty Group Members
                        ' value, so every group appears in the report.
                        If IsCancellationRequested() Then
                            Return
                        End If
                        Dim emptyRow As DataRow = Nothing
                        emptyRow = _reportTable.NewRow()
                        emptyRow("Site Title") = web.Title
                        emptyRow("Site URL") = web.Url
                        emptyRow("Created Date") = web.Created
                        emptyRow("Modified Date") = web.LastItemModifiedDate
                        emptyRow("Description") = web.Description
                        emptyRow("Number of sub-webs") = subWebCount
                        emptyRow("Cumulative size (MB)") = cumulativeSize.ToString()
                        emptyRow("Number of site groups") = web.SiteGroups.Count
                        emptyRow("Group Name") = group.LoginName
                        emptyRow("Group Members") = ""
                        emptyRow("Number of lists") = web.Lists.Count
                        emptyRow("Number of Content types") = contentTypeCount
                        emptyRow("UI version") = web.UIVersion
                        _reportTable.Rows.Add(emptyRow)
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure not caught inside the loops ends the whole inventory for this web after
            ' it is logged, and rows saved before the failure remain.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteCollectionInventoryIntoDB()", New Object() {Err.Description & vbTab, logInfo})
        End Try
    End Sub

    ''' <summary>
    ''' Pivots the web's role assignments so that each distinct permission level lists the members
    ''' bound to it, and writes one row per level and member.
    ''' </summary>
    Private Sub WriteSiteInventory(ByVal web As SPWeb)
        Dim logInfo As String = ""
        Try
            If IsCancellationRequested() Then
                Return
            End If
            ' permissionLevels holds each level name once, in the order it is first found.
            ' assignments maps each member name to all of its bound levels.
            Dim permissionLevels As New List(Of String)
            Dim members As New List(Of String)
            Dim assignments As New Dictionary(Of String, List(Of String))
            For Each assignment As SPRoleAssignment In web.RoleAssignments
                If IsCancellationRequested() Then
                    Return
                End If
                Try
                    Dim bindings As New List(Of String)
                    For Each definition As SPRoleDefinition In assignment.RoleDefinitionBindings
                        If Not permissionLevels.Contains(definition.Name) Then
                            permissionLevels.Add(definition.Name)
                        End If
                        bindings.Add(definition.Name)
                    Next
                    ' Dictionary.Add throws on a repeated member name, which sends this assignment
                    ' to the catch below. Any level names already added to permissionLevels from
                    ' it are kept.
                    assignments.Add(assignment.Member.Name, bindings)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteInventoryIntoDB()", New Object() {"Retrieving Role definition failed", ex.Message, logInfo})
                End Try
            Next
            If IsCancellationRequested() Then
                Return
            End If
            ' Example: if A holds Full Control and Read and B holds Read, Full Control gets the
            ' row for A, and Read gets rows for A and B.
            For Each permissionLevel As String In permissionLevels
                members.Clear()
                For Each pair As KeyValuePair(Of String, List(Of String)) In assignments
                    If pair.Value.Contains(permissionLevel) Then
                        Dim memberName As String = pair.Key
                        ' Names are cut with the same claims-prefix rule used for group members in
                        ' the collection inventory.
                        If memberName.Contains("i:0#.w|") OrElse memberName.Contains("c:0(.s|") OrElse memberName.Contains("i:0#.f|") OrElse memberName.Contains("c:0!.s|") Then
                            memberName = memberName.Substring(memberName.IndexOf("|") + 1)
                        End If
                        members.Add(memberName)
                    End If
                Next
                If IsCancellationRequested() Then
                    Return
                End If
                Dim progressShown As Boolean = False
                For Each member As String In members
                    Try
                        If IsCancellationRequested() Then
                            Return
                        End If
                        Dim row As DataRow = Nothing
                        row = _reportTable.NewRow()
                        row("Site Title") = web.Title
                        row("Site URL") = web.Url
                        row("Created Date") = web.Created
                        row("Modified Date") = web.LastItemModifiedDate
                        row("Description") = web.Description
                        row("Number of columns") = web.AvailableFields.Count
                        ' The subweb count is stored as text here, while the collection inventory
                        ' stores its count as a number.
                        row("Number of sub-webs") = web.Webs.Count.ToString()
                        row("Number of lists") = web.Lists.Count
                        row("Number of groups") = web.SiteGroups.Count
                        row("Number of Content types") = web.ContentTypes.Count
                        ' The type says whether this web has its own role assignments or takes
                        ' them from its parent.
                        If web.HasUniqueRoleAssignments Then
                            row("Permission Type") = "Unique"
                        Else
                            row("Permission Type") = "Inherited"
                        End If
                        row("Permission Level") = permissionLevel
                        row("Groups/Users") = member
                        _reportTable.Rows.Add(row)
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                        ' progressShown is reset for each level, so UpdateStatus runs at most once
                        ' per level, after that level's first saved row.
                        If Not progressShown Then
                            UpdateStatus("Retrieving 'Site Inventory' information of '" & web.Title & "'", 0)
                            progressShown = True
                        End If
                    Catch ex As Exception
                        ' A failed row is logged and skipped, and the loop moves on to the next
                        ' member.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteInventoryIntoDB()- Adding site details to Database", ex.Message & vbTab & logInfo)
                    End Try
                Next
            Next
            ' _reportScope does not change during the call, so each subweb's own
            ' WriteSiteInventory call recurses in the same way, and the whole visible web tree is
            ' reported.
            If _reportScope = 2 Or _reportScope = 1 Then
                If IsCancellationRequested() Then
                    Return
                End If
                Dim subWebs As SPWebCollection = web.GetSubwebsForCurrentUser()
                For Each subWeb As SPWeb In subWebs
                    ' CheckSitePermissions runs on each subweb before that subweb's inventory is
                    ' written.
                    CheckSitePermissions(subWeb)
                    If IsCancellationRequested() Then
                        Return
                    End If
                    WriteSiteInventory(subWeb)
                    ' The subweb is disposed only after its whole subtree has been processed by
                    ' the recursive call.
                    subWeb.Dispose()
                Next
            End If
        Catch ex As Exception
            ' The outer log entry records the web's URL, so a failure can be traced to the web it
            ' happened in.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteInventoryIntoDB()", ex.Message & vbTab & web.Url)
        End Try
    End Sub

End Class
