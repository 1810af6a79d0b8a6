' Turns SharePoint audit entries into report rows. One method records creation, modification,
' deletion and inheritance breaks of permission levels, and the other records users added to or
' removed from groups. Both walk the audit entry collection they are given and stop early when
' NeedToCancelReportDataCollection2 returns True. Each entry counts in _processedCount2, and each
' new row of _reportTable goes to the database through _reportAdapter right after it is added.
' When the permission level writer has no earlier entry for a level, GetPermissionLevelInfo
' rebuilds that level's state from audit history before the entry's time.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

#Region "Global Variables"
#End Region

#Region "Permission Level Change"
    ''' <summary>
    ''' Writes one report row for each audit entry that has event data, filling Event, Permission
    ''' Level ID, Permission Level, Old and New Base Permissions, Audit Location, Occurred and
    ''' Performed By. _reportTable must already hold these columns, and _reportAdapter must be set
    ''' up to save it. Old base permissions come from earlier entries in the same collection, so the
    ''' cache treats collection order as time order.
    ''' </summary>
    Public Sub WritePermissionLevelChanges(ByVal objWeb As SPWeb, ByVal objAuditEntryColl As SPAuditEntryCollection)
        ' Under On Error Resume Next a failing statement is skipped and execution goes on at the
        ' next one. Each Err.Clear before a risky call, with the Err.Number test after it, is the
        ' only way a failure gets noticed and logged.
        On Error Resume Next

        Dim objAuditEntry As SPAuditEntry
        Dim dtOldBasePermission As DataTable
        Dim rowReportTable As DataRow
        Dim strLoginName As String

        Dim xmlRole As New System.Xml.XmlDocument ' New Xml Document
        Dim strRoleID As String = ""
        Dim strRoleName As String
        Dim objSPAllUsers As SPUserCollection
        Dim spSPBasePermissions As SPRoleDefinition

        Dim rowPermTable As DataRow
        Dim rowPerTableCopy As DataRow
        Dim rowsPermPermissionLevel() As DataRow
        Dim dtPermOldBasePermissionInfo As DataTable
        Dim rowPermOldBasePermissionInfo As DataRow
        Dim rowsPermOldBasePermissionInfo() As DataRow

        ' Per-call cache keyed by permission level ID. It holds the mask from the latest create or
        ' modify entry seen so far, which becomes the old value for the next entry of the same
        ' level. It is rebuilt on every call, so nothing carries over between webs.
        dtOldBasePermission = New DataTable
        dtOldBasePermission.Columns.Add("PermissionLevelID")
        dtOldBasePermission.Columns.Add("OldBasePermissions")
        dtOldBasePermission.Columns.Add("PermissionLevel")


        Err.Clear()
        ' The site users are fetched once per call and reused to turn each entry's user ID into a
        ' login name.
        objSPAllUsers = objWeb.SiteUsers()

        If Err.Number <> 0 Then

            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionLevelChangesAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

        End If

        If Not objWeb Is Nothing Then

            For Each objAuditEntry In objAuditEntryColl

                ' Cancellation is checked before each entry. Rows added before the exit stay in
                ' the database, because each one was saved as soon as it was added.
                If NeedToCancelReportDataCollection2() = True Then


                    Exit Sub

                End If

                ' The count goes up before the event data check, so entries without event data
                ' still count as processed even though they produce no row.
                _processedCount2 = _processedCount2 + 1

                If Not objAuditEntry.EventData Is Nothing Then
                    Err.Clear()
                    ' Wrapping the event data in one xml element gives the document a single root.
                    ' ChildNodes(0) below is that root, and Item looks up its child elements by
                    ' name.
                    xmlRole.LoadXml("<xml>" & objAuditEntry.EventData & "</xml>")
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", " WriteSitePermissionLevelChangesAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If
                    rowReportTable = _reportTable.NewRow()

                    rowReportTable("Web URL") = objWeb.Url
                    rowReportTable("Web Title") = objWeb.Title

                    ' Event types other than these four role definition events leave the Event
                    ' column unset.
                    Select Case objAuditEntry.Event
                        Case SPAuditEventType.SecRoleDefCreate
                            rowReportTable("Event") = "Create"
                        Case SPAuditEventType.SecRoleDefDelete
                            rowReportTable("Event") = "Delete"
                        Case SPAuditEventType.SecRoleDefModify
                            rowReportTable("Event") = "Modify"
                        Case SPAuditEventType.SecRoleDefBreakInherit
                            rowReportTable("Event") = "Inheritance Broken"

                    End Select

                    'Get Permission ID.


                    If Not xmlRole Is Nothing Then

                        ' If the id element is missing, this statement fails and is skipped, so
                        ' strRoleID keeps the value from the previous entry.
                        strRoleID = xmlRole.ChildNodes(0).Item("id").InnerText()
                        rowReportTable("Permission Level ID") = strRoleID
                    End If

                    If objWeb.Url.EndsWith("/") = True Then
                        objWeb.Url.TrimEnd(New Char() {"/"c})
                    End If

                    ' An empty document location is reported as the root "/"; any other location
                    ' is copied as it stands.
                    If objAuditEntry.DocLocation = "" Then
                        rowReportTable("Audit Location") = "/"
                    ElseIf Not _siteUrl.EndsWith("/") Then
                        rowReportTable("Audit Location") = objAuditEntry.DocLocation
                    Else
                        rowReportTable("Audit Location") = objAuditEntry.DocLocation
                    End If

                    Err.Clear()
                    ' Audit entry times are in UTC. Converting them through the web's regional
                    ' time zone makes Occurred match the times shown on that web.
                    rowReportTable("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEntry.Occurred)
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", " WriteSitePermissionLevelChangesAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                    End If

                    ' Get Login Name.
                    strLoginName = CommonFunctions2.GetUserById(objSPAllUsers, objAuditEntry.UserId())
                    rowReportTable("Performed By") = strLoginName

                    ' Looks up the cached state of this level before the entry is applied, so a
                    ' match reflects only entries earlier in the collection.
                    rowsPermPermissionLevel = dtOldBasePermission.Select("PermissionLevelID='" & strRoleID & "'")
                    Dim statusShown As Boolean = False
                    ' Create and modify entries carry the level's name and mask, so they set the
                    ' new values and refresh the cache. A break of inheritance gets blank level
                    ' columns. A delete takes its name and old mask from the cache or from
                    ' history.
                    If objAuditEntry.Event.ToString <> "SecRoleDefDelete" AndAlso objAuditEntry.Event.ToString <> "SecRoleDefBreakInherit" Then

                        strRoleName = xmlRole.ChildNodes(0).Item("name").InnerText
                        spSPBasePermissions = New SPRoleDefinition
                        ' CType turns the numeric perm text into the SPBasePermissions flags enum.
                        ' Its ToString lists the names of the set flags, so the report shows
                        ' readable rights rather than a number.
                        spSPBasePermissions.BasePermissions = CType(xmlRole.ChildNodes(0).Item("perm").InnerText, SPBasePermissions)
                        rowReportTable("Permission Level") = strRoleName
                        rowReportTable("New Base Permissions") = spSPBasePermissions.BasePermissions.ToString

                        ' Example: an earlier create of level 5 in this collection cached mask A.
                        ' A later modify of level 5 then reports Old = A and New = its own mask,
                        ' and stores its own mask as the level's latest state.
                        If Not (rowsPermPermissionLevel Is Nothing) And rowsPermPermissionLevel.Length > 0 Then

                            rowPermTable = rowsPermPermissionLevel(0)
                            rowReportTable("Old Base Permissions") = rowPermTable("OldBasePermissions")
                            rowPermTable("PermissionLevelID") = strRoleID
                            rowPermTable("OldBasePermissions") = spSPBasePermissions.BasePermissions.ToString()
                            rowPermTable("PermissionLevel") = strRoleName
                            dtOldBasePermission.Rows.Add(rowPermTable)
                        Else

                            ' First time this level appears in the collection. Caching the new
                            ' mask lets later entries for the same level find it.
                            rowPerTableCopy = dtOldBasePermission.NewRow()

                            rowPerTableCopy("PermissionLevelID") = strRoleID
                            rowPerTableCopy("OldBasePermissions") = spSPBasePermissions.BasePermissions.ToString()
                            rowPerTableCopy("PermissionLevel") = strRoleName

                            dtOldBasePermission.Rows.Add(rowPerTableCopy)
                            If Not rowPerTableCopy Is Nothing Then
                                rowPerTableCopy = Nothing
                            End If
                            ' Only a modify needs an old value from history. A create has no
                            ' earlier state, so its Old Base Permissions stays empty.
                            If objAuditEntry.Event.ToString = "SecRoleDefModify" Then
                                ' The entry's own Occurred time bounds the history search.
                                ' Example: a create at 09:00 with mask A, a modify at 09:30 with
                                ' mask B, and this modify at 10:00 together give Old = B.
                                dtPermOldBasePermissionInfo = GetPermissionLevelInfo(objWeb, strRoleID, objAuditEntry.Occurred)
                                rowsPermOldBasePermissionInfo = dtPermOldBasePermissionInfo.Select("PermissionLevelID='" & strRoleID & "'")
                                If Not (rowsPermOldBasePermissionInfo Is Nothing) And rowsPermOldBasePermissionInfo.Length > 0 Then

                                    rowPermOldBasePermissionInfo = rowsPermOldBasePermissionInfo(0)
                                    rowReportTable("Old Base Permissions") = rowPermOldBasePermissionInfo("OldBasePermissions")

                                End If
                            End If


                        End If
                        If Not spSPBasePermissions Is Nothing Then

                            spSPBasePermissions = Nothing
                        End If
                    ElseIf objAuditEntry.Event.ToString = "SecRoleDefBreakInherit" Then
                        ' Breaking inheritance concerns the web rather than one level, so every
                        ' level column is blanked.
                        rowReportTable("Permission Level ID") = ""

                        rowReportTable("Permission Level") = ""

                        rowReportTable("Old Base Permissions") = ""

                        rowReportTable("New Base Permissions") = ""
                    Else
                        ' A delete reports the level's last known name and mask as its old state.
                        ' These come first from this collection's cache, then from audit history
                        ' up to the delete time. If neither source has them, both columns stay
                        ' unset.
                        If Not (rowsPermPermissionLevel Is Nothing) And rowsPermPermissionLevel.Length > 0 Then
                            Dim rowsPermPermissionLevelRow As DataRow
                            rowsPermPermissionLevelRow = rowsPermPermissionLevel(0)
                            rowReportTable("Old Base Permissions") = rowsPermPermissionLevelRow("OldBasePermissions")
                            rowReportTable("Permission Level") = rowsPermPermissionLevelRow("PermissionLevel")
                        Else
                            dtPermOldBasePermissionInfo = GetPermissionLevelInfo(objWeb, strRoleID, objAuditEntry.Occurred)
                            rowsPermOldBasePermissionInfo = dtPermOldBasePermissionInfo.Select("PermissionLevelID='" & strRoleID & "'")
                            If Not (rowsPermOldBasePermissionInfo Is Nothing) And rowsPermOldBasePermissionInfo.Length > 0 Then
                                rowPermOldBasePermissionInfo = rowsPermOldBasePermissionInfo(0)
                                rowReportTable("Old Base Permissions") = rowPermOldBasePermissionInfo("OldBasePermissions")
                                rowReportTable("Permission Level") = rowPermOldBasePermissionInfo("PermissionLevel")

                            End If

                        End If
                    End If
                    Err.Clear()
                    ' Err is cleared before the add, so the check after the progress update
                    ' catches a failure from the add, the database update or the status call.
                    _reportTable.Rows.Add(rowReportTable)
                    If Not rowReportTable Is Nothing Then
                        rowReportTable = Nothing
                    End If

                    ' Update saves the rows added since the last update, so calling it for every
                    ' entry costs one database round trip per audit entry. A row that fails to
                    ' save is only logged.
                    _reportAdapter.Update(_reportTable) ' Update Changes to database

                    If statusShown = False Then
                        UpdateProgressStatus2("Retrieving audit details for permission levels in " & "'" & objWeb.Title & "'", 0)
                        statusShown = True
                    End If
                    If Err.Number <> 0 Then

                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", " WriteSitePermissionLevelChangesAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                    End If

                End If

            Next

        End If
        dtOldBasePermission = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the state of one permission level from create and modify audit entries of the
    ''' whole site collection, before datEndDate. The table holds at most one row per ID, and a
    ''' matching entry overwrites the row from an earlier one. The result ends with the data of
    ''' the last matching entry in collection order. The table is returned empty when nothing
    ''' matches or a step fails, so callers get zero rows from their Select.
    ''' </summary>
    Public Function GetPermissionLevelInfo(ByVal objWeb As SPWeb, ByVal strPermissionLevelID As String, ByVal datEndDate As DateTime) As DataTable
        On Error Resume Next

        Dim objAuditEntry As SPAuditEntry
        Dim objAuditEntryColl As SPAuditEntryCollection = Nothing
        Dim objAuditEventType As SPAuditEventType = Nothing
        Dim objAudit As SPAudit = Nothing
        Dim objSPAuditQuery As SPAuditQuery = Nothing
        ' Uses the same three columns as the cache in WritePermissionLevelChanges, so callers can
        ' Select on PermissionLevelID in the same way.
        Dim dtPermOldBasePermission As New DataTable
        Dim strRoleID As String
        dtPermOldBasePermission.Columns.Add("PermissionLevelID")
        dtPermOldBasePermission.Columns.Add("OldBasePermissions")
        dtPermOldBasePermission.Columns.Add("PermissionLevel")
        Dim rowsPermPermissionLevel() As DataRow

        Dim xmlRole As System.Xml.XmlDocument

        Dim spSPBasePermissions As SPRoleDefinition
        Dim strRoleName As String
        Dim rowPermTable As DataRow
        Dim rowPerTableCopy As DataRow
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & _siteUrl)
        End If
        If Not objWeb Is Nothing Then
            ' The audit is read only when CommonFunctions2.IsValidUrl accepts the web's URL;
            ' otherwise the table comes back with no rows.
            If CommonFunctions2.IsValidUrl(objWeb.Url, _isScheduledTask, False, Nothing) = True Then

                Err.Clear()
                objAudit = objWeb.Audit


                If Err.Number <> 0 Then

                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                ElseIf Not objAudit Is Nothing Then

                    objSPAuditQuery = New SPAuditQuery(objWeb.Site()) ' Create Audit Query For site

                    If Err.Number <> 0 Then

                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Get Audit Query ", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    ElseIf Not objSPAuditQuery Is Nothing Then

                        ' Only create and modify events carry a level's name and mask, so deletes
                        ' and inheritance breaks are left out of the query.
                        objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleDefModify)
                        objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleDefCreate)
                        ' SetRangeEnd bounds the query. The Occurred check in the loop also drops
                        ' entries at exactly datEndDate, so the entry being reported is never
                        ' taken as its own old state.
                        objSPAuditQuery.SetRangeEnd(datEndDate) ' audit collection for events up to the end date

                        If Err.Number <> 0 Then

                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Assign audit Query filter value", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                        Else

                            Err.Clear()
                            objAuditEntryColl = objAudit.GetEntries(objSPAuditQuery) ' Get Audit Entries

                            If Err.Number <> 0 Then

                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Get Audit entries", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                            ElseIf objAuditEntryColl.Count > 0 Then
                                ' One XmlDocument is reused for every entry, and LoadXml replaces
                                ' its content each time.
                                xmlRole = New System.Xml.XmlDocument
                                strRoleID = ""
                                For Each objAuditEntry In objAuditEntryColl
                                    If Not objAuditEntry.EventData Is Nothing Then
                                        Err.Clear()

                                        xmlRole.LoadXml("<xml>" & objAuditEntry.EventData & "</xml>")

                                        If Err.Number <> 0 Then

                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                                        End If

                                        ' Get Permission ID.
                                        strRoleID = xmlRole.ChildNodes(0).Item("id").InnerText()
                                        ' Entries for other permission levels, and entries at
                                        ' or after the given time, are skipped. Only the
                                        ' requested ID is cached.
                                        If strRoleID = strPermissionLevelID AndAlso objAuditEntry.Occurred < datEndDate Then


                                            rowsPermPermissionLevel = dtPermOldBasePermission.Select("PermissionLevelID='" & strRoleID & "'")
                                            If objAuditEntry.Event.ToString <> "SecRoleDefDelete" Then

                                                strRoleName = xmlRole.ChildNodes(0).Item("name").InnerText
                                                spSPBasePermissions = New SPRoleDefinition
                                                ' Uses the same flags-enum conversion as the caller,
                                                ' so the stored text has the same format as the
                                                ' caller's New Base Permissions column.
                                                spSPBasePermissions.BasePermissions = CType(xmlRole.ChildNodes(0).Item("perm").InnerText, SPBasePermissions)
                                                If Not (rowsPermPermissionLevel Is Nothing) And rowsPermPermissionLevel.Length > 0 Then

                                                    rowPermTable = rowsPermPermissionLevel(0)
                                                    rowPermTable("PermissionLevelID") = strRoleID
                                                    rowPermTable("OldBasePermissions") = spSPBasePermissions.BasePermissions.ToString()
                                                    rowPermTable("PermissionLevel") = strRoleName
                                                    dtPermOldBasePermission.Rows.Add(rowPermTable)
                                                Else

                                                    rowPerTableCopy = dtPermOldBasePermission.NewRow()

                                                    rowPerTableCopy("PermissionLevelID") = strRoleID
                                                    rowPerTableCopy("OldBasePermissions") = spSPBasePermissions.BasePermissions.ToString()
                                                    rowPerTableCopy("PermissionLevel") = strRoleName

                                                    dtPermOldBasePermission.Rows.Add(rowPerTableCopy)

                                                    If Not rowPerTableCopy Is Nothing Then

                                                        rowPerTableCopy = Nothing
                                                    End If

                                                End If
                                                If Not spSPBasePermissions Is Nothing Then

                                                    spSPBasePermissions = Nothing
                                                End If
                                            End If

                                        End If

                                    End If
                                Next

                                ' Both this return and the final one hand back the same table.
                                ' This branch is taken only when a row for the requested ID
                                ' exists.
                                rowsPermPermissionLevel = dtPermOldBasePermission.Select("PermissionLevelID='" & strPermissionLevelID & "'")
                                If Not (rowsPermPermissionLevel Is Nothing) And rowsPermPermissionLevel.Length > 0 Then

                                    Return dtPermOldBasePermission
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Reached when Audit returned Nothing without raising an error.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                End If

            End If
        End If

        ' Reached when the web is Nothing, the URL check fails, a step errs or no entry matches.
        ' The columns are still defined, so the caller's Select runs and finds no rows.
        Return dtPermOldBasePermission
    End Function
#End Region

#Region "Group Member Change"
    ''' <summary>
    ''' Writes one row for each group membership audit entry that has event data, filling Action
    ''' Performed, User Name, Group Name, Occurred and Performed By. _reportTable must hold these
    ''' columns. No history lookup is needed, because each entry's data identifies its user and
    ''' group.
    ''' </summary>
    Public Sub WriteGroupMemberChanges(ByVal objWeb As SPWeb, ByVal objAuditEntryColl As SPAuditEntryCollection)
        On Error Resume Next

        Dim objAuditEntry As SPAuditEntry
        Dim rowReportTable As DataRow
        Dim strUser As String = ""
        Dim strGroup As String
        Dim objGroups As SPGroupCollection
        Dim statusShown As Boolean
        Dim xmlMember As New System.Xml.XmlDocument
        Dim objSPAllUsers As SPUserCollection
        Err.Clear()
        ' The site users are fetched once per call and used to resolve both the member on a delete
        ' and the actor of every entry.
        objSPAllUsers = objWeb.SiteUsers()
        If Err.Number <> 0 Then

            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberChangesAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

        End If
        Err.Clear()
        ' The site groups are fetched once per call and used to resolve each entry's group ID to a
        ' name.
        objGroups = objWeb.SiteGroups()
        If Err.Number <> 0 Then

            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberChangesAuditInfoIntoDB() - Get Group Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

        End If
        ' statusShown is set once before the loop, so the progress message appears at most once
        ' per call.
        statusShown = False
        If Not objWeb Is Nothing Then

            For Each objAuditEntry In objAuditEntryColl


                If NeedToCancelReportDataCollection2() = True Then


                    Exit Sub

                End If

                ' The count goes up before the event data check, so entries without event data
                ' still count as processed.
                _processedCount2 = _processedCount2 + 1

                If Not objAuditEntry.EventData Is Nothing Then
                    Err.Clear()
                    ' Same single-root wrapping as for permission levels; ChildNodes(0) below is
                    ' the added root element.
                    xmlMember.LoadXml("<xml>" & objAuditEntry.EventData & "</xml>")
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberchangesAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If
                    rowReportTable = _reportTable.NewRow()

                    rowReportTable("Web URL") = objWeb.Url
                    rowReportTable("Web Title") = objWeb.Title

                    Select Case objAuditEntry.Event

                        Case SPAuditEventType.SecGroupMemberAdd

                            rowReportTable("Action Performed") = "Group Member Added"

                        Case SPAuditEventType.SecGroupMemberDel

                            rowReportTable("Action Performed") = "Group Member Deleted"

                    End Select

                    strUser = ""
                    strGroup = ""
                    If Not xmlMember Is Nothing Then

                        ' An add entry names the member directly in a username element. A delete
                        ' entry gives only a user ID in a user element, which has to be resolved
                        ' against the site users.
                        If objAuditEntry.Event = SPAuditEventType.SecGroupMemberAdd Then

                            strUser = xmlMember.ChildNodes(0).Item("username").InnerText

                        ElseIf objAuditEntry.Event = SPAuditEventType.SecGroupMemberDel Then
                            strUser = CommonFunctions2.GetUserById(objSPAllUsers, xmlMember.ChildNodes(0).Item("user").InnerText)
                        End If

                        ' strUser stays empty when the event is neither add nor delete, or
                        ' when its element is missing.
                        rowReportTable("User Name") = strUser


                        ' For both event types, the groupid element is resolved to a group name
                        ' against the site groups.
                        strGroup = CommonFunctions2.GetGroupById(objGroups, xmlMember.ChildNodes(0).Item("groupid").InnerText)
                        rowReportTable("Group Name") = strGroup
                    End If

                    Err.Clear()
                    ' Converts the UTC audit time to the web's regional time zone, as for
                    ' permission levels.
                    rowReportTable("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEntry.Occurred)
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberChangesAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If
                    ' Get Login Name.
                    strUser = CommonFunctions2.GetUserById(objSPAllUsers, objAuditEntry.UserId)
                    ' strUser is reused here for the actor. User Name was already stored, so
                    ' overwriting the variable leaves that column unchanged.
                    rowReportTable("Performed By") = strUser

                    Err.Clear()
                    _reportTable.Rows.Add(rowReportTable)
                    If Not rowReportTable Is Nothing Then
                        rowReportTable = Nothing
                    End If
                    ' Each row is saved as soon as it is added, so a later cancellation keeps the
                    ' rows already written.
                    _reportAdapter.Update(_reportTable) ' Update Changes to database

                    ' A failure in this status call is caught by the Err check below, together
                    ' with failures from the add and the update.
                    If statusShown = False Then
                        UpdateProgressStatus2("Retrieving audit details for group members in " & "'" & objWeb.Title & "'", 0)
                        statusShown = True
                    End If
                    If Err.Number <> 0 Then

                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteGroupMemberChangesAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)

                    End If
                End If
            Next

        End If
    End Sub
#End Region
End Class
