' Walks a site's permission-related audit entries and writes one report row per entry, recording
' the event, the affected group or user, the role involved, who performed it, and old and new
' permission lists. Each entry's event data is wrapped in a root element and parsed as XML. Its
' groupid, principalid, scope, roleid and operation children drive the row. Two local tables carry
' state across entries: one seeded by GetGroupPermissionsInfo with known principal permissions,
' and one tracking comma-joined permission names per principal and scope. A role ID list loaded
' from PermissionAuditor history, then adjusted by each add or remove, finally supplies the Old
' and New Permission columns.
Imports Microsoft.SharePoint
Imports System.Xml
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region "Write Site Permission Change into DB"

    ''' <summary>
    ''' Entries are handled in the order the collection yields them, because each row's old
    ''' permissions are built from the entries before it; the loop ends early whenever
    ''' CheckKeepGoing returns True, leaving rows already saved in place.
    ''' </summary>
    Public Sub WritePermissionChangeAudit(ByVal oWeb As SPWeb, ByVal collAudits As SPAuditEntryCollection)
        ' Every failing statement continues at the next one, so a missing XML child or failed
        ' lookup leaves variables at their earlier values instead of aborting; Err is cleared
        ' before the steps whose failures get logged.
        On Error Resume Next
        Dim oItem As SPAuditEntry
        Dim ostrEvent As String
        Dim ostrGroupName As String = ""
        Dim ostrSecXml As New XmlDocument
        Dim ostrGroupID As String = ""
        ' ostrEvent is only assigned for the five handled event types and is not reset inside the
        ' loop, so an entry of any other type keeps the value from the entry before it.
        ostrEvent = ""
        ' Rows here are keyed by GrouporUserID plus ScopeID and hold the comma-joined permission
        ' names tracked so far for that principal on that securable scope.
        Dim oOldDT As DataTable 'Collects the old permission of a group
        Dim ostrScope As String 'To trace the object code
        ' Names split out of a tracking row's Permissions, changed by the current add or remove,
        ' then joined back into that row.
        Dim arrOldPermission As List(Of String) 'To hold the old permission locally
        Dim dtGrpPer() As DataRow
        Dim boolperm, boolGroup As Boolean
        Dim strAuditTime As Date
        Dim arPermissiondt As List(Of Integer)
        Dim arrOldPermissionid As List(Of Integer)
        Dim dtoldGrppermissions As DataTable
        Dim strDocName As String
        Dim ostrUserLogin As String
        Dim oUserColl As SPUserCollection
        arPermissiondt = New List(Of Integer)
        arrOldPermissionid = New List(Of Integer)
        ' The four columns are declared before GetGroupPermissionsInfo fills the table; later
        ' lookups filter it by GrouporUserID and by OccurredDate.
        dtoldGrppermissions = New DataTable
        dtoldGrppermissions.Columns.Add("GrouporUserID")
        dtoldGrppermissions.Columns.Add("GroporUserName")
        dtoldGrppermissions.Columns.Add("Permissions")
        dtoldGrppermissions.Columns.Add("OccurredDate")
        dtoldGrppermissions = GetGroupPermissionsInfo(oWeb, dtoldGrppermissions)
        oOldDT = New DataTable
        oOldDT.Columns.Add("GrouporUserID")
        oOldDT.Columns.Add("GroporUserName")
        oOldDT.Columns.Add("Permissions")
        oOldDT.Columns.Add("OccurredDate")
        oOldDT.Columns.Add("ScopeID")
        arrOldPermission = New List(Of String)
        strDocName = ""
        Err.Clear()
        ' Site users are read once and reused at the end of every entry to turn the acting user ID
        ' into a login for Performed By.
        oUserColl = oWeb.SiteUsers
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
        End If

        If Not oWeb Is Nothing Then
            If Not collAudits Is Nothing Then
                Dim oRow As DataRow
                Dim intUserID As Integer
                Dim intCurrentEvent As Integer
                Dim arrPreviousOldPermissions As List(Of Integer) = Nothing
                Dim intPreviousUserID As Integer = 0
                Dim intLastOccurredUserID As Integer = 0
                Dim dtPrevAuditTime As Date = DateTime.MinValue
                Dim LastDocLocation As String = String.Empty
                For Each oItem In collAudits
                    If CheckKeepGoing() = True Then
                        Exit Sub
                    End If
                    ' Per-entry flags and the parsed old-permission list start fresh for each
                    ' audit entry.
                    arrOldPermission.Clear()
                    boolperm = False
                    boolGroup = False
                    ' Entries without event data produce no report row at all.
                    If oItem.EventData IsNot Nothing Then
                        Err.Clear()
                        ' Wrapping in an extra root lets event data with several top-level
                        ' elements parse; ChildNodes(0) below is this wrapper, and Item(name)
                        ' finds its child elements by name.
                        ostrSecXml.LoadXml("<xml>" & oItem.EventData & "</xml>")
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
                        End If
                        ' The new row takes its columns from _reportTable, so every column name
                        ' written below must exist in that table.
                        oRow = _reportTable.NewRow()
                        strDocName = oItem.DocLocation
                        ' With no document location the row points at the web itself; otherwise
                        ' DocLocation is appended directly to _targetUrl with no separator
                        ' inserted here.
                        If strDocName = "" Then
                            oRow("Audit URL") = oWeb.Url
                        Else
                            oRow("Audit URL") = _targetUrl & oItem.DocLocation
                        End If
                        ' SecRoleBindUpdate sets no Event text here; it becomes Add Permission or
                        ' Remove Permission later, based on the operation element.
                        Select Case oItem.Event

                            Case SPAuditEventType.SecGroupCreate
                                oRow("Event") = "Create Group"
                                ostrEvent = "SecGroupCreate"

                            Case SPAuditEventType.SecGroupDelete
                                oRow("Event") = "Delete Group"
                                ostrEvent = "SecGroupDelete"

                            Case SPAuditEventType.SecRoleBindUpdate
                                ostrEvent = "SecRoleBindUpdate"

                            Case SPAuditEventType.SecRoleBindInherit
                                oRow("Event") = "Inherit parent permissions"
                                ostrEvent = "SecRoleBindInherit"

                            Case SPAuditEventType.SecRoleBindBreakInheritance
                                oRow("Event") = "Assign unique permissions"
                                ostrEvent = "SecRoleBindBreakInherit"

                        End Select
                        ' Group create and delete identify the principal through groupid, while
                        ' role binding updates use principalid; other events blank both values.
                        If Not ostrSecXml Is Nothing Then
                            If ostrEvent = "SecGroupCreate" Then
                                ostrGroupID = ""
                                ostrGroupName = ""
                                ostrGroupID = ostrSecXml.ChildNodes(0).Item("groupid").InnerText
                                ostrGroupName = ostrSecXml.ChildNodes(0).Item("title").InnerText
                                oRow("Groups/Users") = ostrGroupName
                                oRow("Group/Users ID") = ostrGroupID
                            ElseIf ostrEvent = "SecGroupDelete" Then
                                ostrGroupID = ""
                                ostrGroupID = ostrSecXml.ChildNodes(0).Item("groupid").InnerText
                                oRow("Group/Users ID") = ostrGroupID
                            ElseIf ostrEvent = "SecRoleBindUpdate" Then
                                ostrGroupID = ""
                                ostrGroupName = ""
                                ostrGroupID = ostrSecXml.ChildNodes(0).Item("principalid").InnerText
                                ' The name falls back in three steps: the live site lookup, then a
                                ' seeded row for that ID, then the raw ID, so an unknown principal
                                ' 15 shows as "15".
                                ostrGroupName = CommonFunctions2.GetGroupOrUserName(oWeb, ostrGroupID)
                                If ostrGroupName = "" Then
                                    dtGrpPer = dtoldGrppermissions.Select("GrouporUserID='" & ostrGroupID & "'")
                                    If Not dtGrpPer Is Nothing And dtGrpPer.Length > 0 Then
                                        Dim oGrpRow As DataRow
                                        oGrpRow = dtGrpPer(0)
                                        ostrGroupName = oGrpRow.Item("GroporUserName")
                                    Else
                                        ostrGroupName = ostrGroupID
                                    End If
                                End If
                                oRow("Group/Users ID") = ostrGroupID
                                oRow("Groups/Users") = ostrGroupName
                            Else
                                ostrGroupID = ""
                                ostrGroupName = ""
                            End If
                        End If
                        Err.Clear()
                        ' The UTC event time is converted into the web's regional time zone; its
                        ' string form is later matched against OccurredDate text, so both must use
                        ' the same format.
                        strAuditTime = oWeb.RegionalSettings.TimeZone.UTCToLocalTime(oItem.Occurred)
                        oRow("Occurred") = oWeb.RegionalSettings.TimeZone.UTCToLocalTime(oItem.Occurred)
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
                        End If

                        ' A newly created group takes its current permissions from the seeded
                        ' table when present; otherwise an empty-permission row is added so later
                        ' entries can find the group.
                        If ostrEvent = "SecGroupCreate" Then
                            dtGrpPer = dtoldGrppermissions.Select("GrouporUserID='" & ostrGroupID & "'")
                            If Not dtGrpPer Is Nothing And dtGrpPer.Length > 0 Then
                                Dim oGrpPerRow As DataRow
                                oGrpPerRow = dtGrpPer(0)
                                oRow("New Permission") = oGrpPerRow.Item("Permissions")
                            Else
                                Dim oNewGrpRow As DataRow
                                oNewGrpRow = dtoldGrppermissions.NewRow
                                oNewGrpRow("GrouporUserID") = ostrGroupID
                                oNewGrpRow("GroporUserName") = ostrGroupName
                                oNewGrpRow("Permissions") = ""
                                oNewGrpRow("OccurredDate") = strAuditTime.ToString
                                dtoldGrppermissions.Rows.Add(oNewGrpRow)
                                If Not oNewGrpRow Is Nothing Then oNewGrpRow = Nothing
                            End If
                        ElseIf ostrEvent = "SecRoleBindUpdate" Then
                            ' The scope element identifies the securable object whose role binding
                            ' changed and, together with the principal ID, keys the tracking
                            ' table.
                            ostrScope = ostrSecXml.ChildNodes(0).Item("scope").InnerText
                            Dim ostrRoleName, ostrRoleID As String
                            ostrRoleName = ""
                            ostrRoleID = ""
                            Dim oRoleDef As SPRoleDefinition
                            Dim oRoleDefCol As SPRoleDefinitionCollection

                            oRoleDefCol = oWeb.RoleDefinitions
                            ' Role definitions are matched by comparing the string form of each Id
                            ' with the roleid text; the first match names the role.
                            For Each oRoleDef In oRoleDefCol
                                If oRoleDef.Id.ToString = ostrSecXml.ChildNodes(0).Item("roleid").InnerText Then
                                    ostrRoleID = oRoleDef.Name.ToString
                                    oRow("Changes in Permission") = ostrRoleID
                                    ostrRoleName = ostrRoleID
                                    Exit For
                                End If

                            Next

                            ' When no current definition matches, GetPermissionLevelInfo is asked
                            ' for the level as of the event time, and failing that the raw role ID
                            ' is shown.
                            If ostrRoleID = "" Then
                                Dim ostrRoleDefinitionID As String = ostrSecXml.ChildNodes(0).Item("roleid").InnerText
                                Dim dtper As DataTable
                                dtper = GetPermissionLevelInfo(oWeb, ostrRoleDefinitionID, oItem.Occurred)
                                Dim dr() As DataRow
                                dr = dtper.Select("PermissionLevelID='" & ostrRoleDefinitionID & "'")
                                If Not dr Is Nothing And dr.Length > 0 Then
                                    Dim DR1 = dr(0)
                                    oRow("Changes in Permission") = DR1.Item("PermissionLevel")
                                    ostrRoleName = DR1.Item("PermissionLevel")
                                Else
                                    oRow("Changes in Permission") = ostrRoleDefinitionID
                                    ostrRoleName = ostrRoleDefinitionID
                                End If
                            End If

                            ' Local tracking in oOldDT runs only for web-level entries; entries
                            ' with a document location leave boolperm False and only get an Event
                            ' label from the operation.
                            If strDocName = "" Then
                                Dim orowArr() As DataRow
                                ' Looks for seeded rows whose OccurredDate text equals this
                                ' entry's local time, which decides whether a tracking row may be
                                ' created from them.
                                orowArr = dtoldGrppermissions.Select("OccurredDate='" & strAuditTime.ToString & "'") 'where change date and old permission date match

                                If Not orowArr Is Nothing And orowArr.Length > 0 Then 'exists in table

                                    boolperm = True
                                    Dim drOrignal As DataRow = orowArr(0)
                                    Dim drArr() As DataRow
                                    ' An existing tracking row for this principal and scope
                                    ' supplies the current Old Permission and the list the
                                    ' operation will change.
                                    drArr = oOldDT.Select("GrouporUserID='" & ostrGroupID & "' and ScopeID='" & ostrScope & "'")
                                    If Not drArr Is Nothing And drArr.Length > 0 Then 'exists changed object in current table 'exists for changed user and role collection
                                        'read old permission for the changed user and role collection
                                        arrOldPermission.Clear()
                                        Dim dr = drArr(0)
                                        oRow("Old Permission") = dr.Item("Permissions")
                                        Dim str As String = dr.Item("Permissions")
                                        For Each oldper As String In str.Split(",")
                                            If oldper <> "" Then
                                                arrOldPermission.Add(oldper)
                                            End If
                                        Next
                                    Else ' if there is not changed user and role permission
                                        ' Without a tracking row, one is added with no
                                        ' permissions, copying principal and date from the first
                                        ' seeded row that matched the time.
                                        Dim newID As String = ""
                                        Dim dZ As DataRow
                                        dZ = oOldDT.NewRow
                                        dZ("GrouporUserID") = drOrignal("GrouporUserID")
                                        dZ("GroporUserName") = drOrignal("GroporUserName")
                                        dZ("OccurredDate") = drOrignal("OccurredDate")
                                        dZ("ScopeID") = ostrScope
                                        arrOldPermission.Clear()
                                        'add user and acl object for old permission comparision
                                        oOldDT.Rows.Add(dZ)
                                        If Not dZ Is Nothing Then dZ = Nothing
                                    End If
                                Else
                                    ' When no seeded row matches the time, tracking continues only
                                    ' if oOldDT already has some row for this principal; otherwise
                                    ' boolperm stays False.
                                    Dim orowArrUser() As DataRow
                                    orowArrUser = oOldDT.Select("GrouporUserID='" & ostrGroupID & "'")
                                    If Not orowArrUser Is Nothing And orowArrUser.Length > 0 Then
                                        'just try to get user and role collection for user last changed date like current item date 
                                        Dim orowArr1() As DataRow
                                        orowArr1 = oOldDT.Select("GrouporUserID='" & ostrGroupID & "' and ScopeID='" & ostrScope & "'")
                                        If Not orowArr1 Is Nothing And orowArr1.Length > 0 Then
                                            boolperm = True
                                            'read old permission for the changed user and role collection
                                            Dim dr As DataRow
                                            arrOldPermission.Clear()
                                            dr = orowArr1(0)
                                            oRow("Old Permission") = dr.Item("Permissions")
                                            Dim str As String = dr.Item("Permissions")
                                            For Each oldper As String In str.Split(",")
                                                If oldper <> "" Then
                                                    arrOldPermission.Add(oldper)
                                                End If
                                            Next
                                        Else
                                            ' The principal is tracked on another scope already,
                                            ' so a fresh empty row is started for this scope.
                                            boolperm = True 'mark as new group/user id added
                                            Dim ostrold As String = ""
                                            Dim dZ As DataRow
                                            dZ = oOldDT.NewRow
                                            dZ("GrouporUserID") = ostrGroupID
                                            dZ("GroporUserName") = ostrGroupName
                                            dZ("OccurredDate") = strAuditTime
                                            dZ("ScopeID") = ostrScope
                                            arrOldPermission.Clear()
                                            oOldDT.Rows.Add(dZ)
                                            If Not dZ Is Nothing Then dZ = Nothing
                                        End If
                                    End If
                                End If
                            End If
                            ' A tracking row exists for this principal and scope, so the operation
                            ' is applied to the name list and written back.
                            If boolperm = True Then
                                ' Only the exact operation text "ensure added" counts as an
                                ' addition; any other value is treated as a removal.
                                If ostrSecXml.ChildNodes(0).Item("operation").InnerText = "ensure added" Then
                                    oRow("Event") = "Add Permission"
                                    arrOldPermission.Add(ostrRoleName)
                                    Dim rowZ() As DataRow
                                    rowZ = oOldDT.Select("GrouporUserID='" & ostrGroupID & "' and ScopeID='" & ostrScope & "'")
                                    If Not rowZ Is Nothing And rowZ.Length > 0 Then
                                        Dim orow1 As DataRow
                                        orow1 = rowZ(0)
                                        ' Names are joined with commas and the trailing comma is
                                        ' cut, e.g. Read and Contribute become "Read,Contribute".
                                        Dim s As String = ""
                                        For Each roleName As String In arrOldPermission
                                            s = s + roleName + ","
                                        Next
                                        If Not s Is Nothing Then s = s.Remove(s.Length - 1)

                                        orow1.Item("GrouporUserID") = orow1.Item("GrouporUserID")
                                        orow1.Item("GroporUserName") = orow1.Item("GroporUserName")
                                        orow1.Item("OccurredDate") = orow1.Item("OccurredDate")
                                        orow1.Item("ScopeID") = orow1.Item("ScopeID")
                                        ' Storing the joined list back means the next entry for
                                        ' the same principal and scope reads it as its Old
                                        ' Permission.
                                        orow1.Item("Permissions") = s
                                        oRow("New Permission") = s
                                        oOldDT.Rows.Add(orow1)

                                        Dim rowXArray() As DataRow
                                        ' The same list is copied to the seeded table so a later
                                        ' group delete reports it as that group's old permission.
                                        rowXArray = dtoldGrppermissions.Select("GrouporUserID='" & ostrGroupID & "'")
                                        If Not rowXArray Is Nothing And rowXArray.Length > 0 Then
                                            Dim rowX As DataRow
                                            rowX = rowXArray(0)
                                            rowX.Item("GrouporUserID") = rowX.Item("GrouporUserID")
                                            rowX.Item("GroporUserName") = rowX.Item("GroporUserName")
                                            rowX.Item("OccurredDate") = rowX.Item("OccurredDate")
                                            rowX.Item("Permissions") = s
                                            dtoldGrppermissions.Rows.Add(rowX)
                                        End If

                                    End If

                                Else

                                    oRow("Event") = "Remove Permission"
                                    ' A role name of "-1" clears every tracked permission; any
                                    ' other name is removed once, e.g. "Read,Design" minus Design
                                    ' leaves "Read".
                                    If ostrRoleName <> "-1" Then
                                        arrOldPermission.Remove(ostrRoleName)
                                    Else
                                        arrOldPermission.Clear()
                                    End If


                                    Dim rowZ() As DataRow
                                    rowZ = oOldDT.Select("GrouporUserID='" & ostrGroupID & "' and ScopeID='" & ostrScope & "'")
                                    If Not rowZ Is Nothing And rowZ.Length > 0 Then
                                        Dim orow1 As DataRow
                                        orow1 = rowZ(0)
                                        ' When the list is empty, s stays empty, Remove receives
                                        ' -1 and raises, and the next statement runs with s still
                                        ' empty.
                                        Dim s As String = ""
                                        For Each roleName As String In arrOldPermission
                                            s = s + roleName + ","
                                        Next
                                        If Not s Is Nothing Then s = s.Remove(s.Length - 1)

                                        orow1.Item("GrouporUserID") = orow1.Item("GrouporUserID")
                                        orow1.Item("GroporUserName") = orow1.Item("GroporUserName")
                                        orow1.Item("OccurredDate") = orow1.Item("OccurredDate")
                                        orow1.Item("ScopeID") = orow1.Item("ScopeID")
                                        orow1.Item("Permissions") = s
                                        oRow("New Permission") = s
                                        oOldDT.Rows.Add(orow1)

                                        Dim rowXArray() As DataRow
                                        rowXArray = dtoldGrppermissions.Select("GrouporUserID='" & ostrGroupID & "'")
                                        If Not rowXArray Is Nothing And rowXArray.Length > 0 Then
                                            Dim rowX As DataRow
                                            rowX = rowXArray(0)
                                            rowX.Item("GrouporUserID") = rowX.Item("GrouporUserID")
                                            rowX.Item("GroporUserName") = rowX.Item("GroporUserName")
                                            rowX.Item("OccurredDate") = rowX.Item("OccurredDate")
                                            rowX.Item("Permissions") = s
                                            dtoldGrppermissions.Rows.Add(rowX)
                                        End If

                                    End If
                                End If
                            Else 'If old entry not exists for the current changes
                                ' Without a tracking row only the Event label is set; the
                                ' permission columns come from the history list further down.
                                If ostrSecXml.ChildNodes(0).Item("operation").InnerText = "ensure added" Then
                                    oRow("Event") = "Add Permission"
                                Else
                                    oRow("Event") = "Remove Permission"
                                End If
                            End If


                        ElseIf ostrEvent = "SecGroupDelete" Then
                            ' A deleted group can't be looked up on the site anymore, so its name
                            ' and last known permissions come from the seeded table.
                            Dim rowXArray() As DataRow
                            rowXArray = dtoldGrppermissions.Select("GrouporUserID='" & ostrGroupID & "'")
                            If Not rowXArray Is Nothing And rowXArray.Length > 0 Then
                                Dim rowX As DataRow
                                rowX = rowXArray(0)
                                oRow("Groups/Users") = rowX.Item("GroporUserName")
                                oRow("Old Permission") = rowX.Item("Permissions")
                            End If
                        End If

                        ' get current section variable values
                        intUserID = ostrSecXml.ChildNodes(0).Item("principalid").InnerText
                        ' The history list is keyed on principal, document location, event time
                        ' and acting user; a missing principalid resets it so the next entry
                        ' refetches.
                        If ostrSecXml.ChildNodes(0).Item("principalid") Is Nothing Then
                            ' No principal in this entry, so no history applies and the next entry
                            ' reads its own instead of reusing the cached list.
                            arrPreviousOldPermissions = New List(Of Integer)
                            dtPrevAuditTime = DateTime.MinValue
                        ' Execute the below code only if Current userid is different from the previous UserID (i.e for eliminating redundant code execution)
                        ' OR DocLocation is different
                        ' OR Occured time is Different
                        ElseIf intUserID = intPreviousUserID AndAlso oItem.DocLocation = LastDocLocation AndAlso oItem.Occurred = dtPrevAuditTime AndAlso oItem.UserId = intLastOccurredUserID Then
                            ' All four keys match the previous entry, so the list carried from it,
                            ' already adjusted by that entry's add or remove, is reused without
                            ' reading history again.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsChangeAuditInfoIntoDB", "Old permission manipulation optimized", intUserID, LastDocLocation, dtPrevAuditTime, intLastOccurredUserID)
                        Else
                            ' Remembering the keys of this fetch lets the next entry with
                            ' identical values skip the history query.
                            intPreviousUserID = intUserID
                            LastDocLocation = oItem.DocLocation
                            dtPrevAuditTime = oItem.Occurred
                            intLastOccurredUserID = oItem.UserId
                            ' The principal's role IDs as of the event time come from audit
                            ' history; Distinct keeps each ID once.
                            Dim oPrevAuditInfo As New PermissionAuditor(oWeb, intUserID)
                            'retrieves old permission from audit history
                            arrPreviousOldPermissions = oPrevAuditInfo.GetLastPermissionOn(oItem.Occurred)
                            arrPreviousOldPermissions = arrPreviousOldPermissions.Distinct().ToList()
                        End If

                        ' Each ID becomes its role name; when GetById yields nothing or fails,
                        ' permissionName stays Nothing and the number itself is shown, e.g. IDs 5
                        ' and 99 with only 5 named Edit give "Edit, 99".
                        If arrPreviousOldPermissions.Count > 0 Then
                            Dim prevPermission As New List(Of String)
                            For Each intpermissionId In arrPreviousOldPermissions
                                Dim permissionName As SPRoleDefinition = Nothing
                                permissionName = oWeb.RoleDefinitions.GetById(intpermissionId)
                                If Not (permissionName Is Nothing) Then
                                    prevPermission.Add(permissionName.Name)
                                Else
                                    prevPermission.Add(intpermissionId.ToString())
                                End If
                            Next
                            ' This replaces any Old Permission set earlier from the tracking
                            ' tables.
                            oRow("Old Permission") = String.Join(", ", prevPermission.Distinct().ToArray())
                        End If

                        ' The current role ID is applied to the history list, e.g. [5, 7] with Add
                        ' Permission on 9 becomes [5, 7, 9], and Remove Permission on 7 then gives
                        ' [5, 9].
                        intCurrentEvent = ostrSecXml.FirstChild.Item("roleid").InnerText
                        If oRow("Event") = "Add Permission" Then
                            arrPreviousOldPermissions.Add(intCurrentEvent)
                        ElseIf oRow("Event") = "Remove Permission" Then
                            ' A role ID of -1 on removal clears the whole list, matching the "-1"
                            ' rule used for the name list above.
                            If intCurrentEvent = -1 Then
                                arrPreviousOldPermissions.Clear()
                            Else
                                arrPreviousOldPermissions.Remove(intCurrentEvent)
                            End If
                        End If
                        ' Repeats are dropped again before the list is rendered and carried to the
                        ' next entry.
                        arrPreviousOldPermissions = arrPreviousOldPermissions.Distinct().ToList()
                        If arrPreviousOldPermissions.Count > 0 Then
                            Dim prevPermission As New List(Of String)
                            For Each intpermissionId In arrPreviousOldPermissions
                                Dim permissionName As SPRoleDefinition = Nothing
                                permissionName = oWeb.RoleDefinitions.GetById(intpermissionId)
                                If Not (permissionName Is Nothing) Then
                                    prevPermission.Add(permissionName.Name)
                                Else
                                    prevPermission.Add(intpermissionId.ToString())
                                End If
                            Next
                            ' New Permission from history replaces the value written from the
                            ' tracking table, but only when the list is not empty.
                            oRow("New Permission") = String.Join(", ", prevPermission.Distinct().ToArray())
                        End If
                        ' The acting user's ID is turned into a login through the site users read
                        ' before the loop.
                        ostrUserLogin = CommonFunctions2.GetUserByID2(oUserColl, CStr(oItem.UserId))
                        oRow("Performed By") = ostrUserLogin
                        Err.Clear()
                        ' Each row is saved through the adapter right after being added, and the
                        ' table is cleared, so _reportTable holds at most one row at any moment.
                        _reportTable.Rows.Add(oRow)
                        If Not oRow Is Nothing Then oRow = Nothing
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                        ' boolGroup is reset to False for every entry, so this progress message is
                        ' sent once per saved row.
                        If Not boolGroup Then
                            ProgressUpdate("Retrieving permission changed audit details in '" & oWeb.Title & "'", 0)
                            boolGroup = True
                        End If

                        ' Err was cleared just before the save, so this logs any failure from
                        ' adding, saving, clearing or the progress update.
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & oWeb.Url)
                        End If
                    End If
                Next
            End If
        End If
        ' The local tables and list are released after the loop; an early exit through
        ' CheckKeepGoing skips these lines.
        oOldDT = Nothing
        dtoldGrppermissions = Nothing
        arrOldPermission = Nothing
    End Sub

#End Region

End Class
