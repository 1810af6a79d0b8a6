' Turns the permission-related audit entries of one SharePoint web into rows of the report table
' and saves each row to the database before moving on to the next entry. Each entry's event data
' is parsed as XML to find the group or user, role and scope involved. Names come from the web,
' from helper lookups, or from an in-memory permissions table seeded by GetGroupPermissionsInfo. A
' second in-memory table keeps the running list of role names per principal and scope, so add and
' remove events can show old and new permission lists. Entries that repeat the same principal,
' time, location, actor and operation are merged by reading back and replacing rows already
' written, which is why rows are saved one at a time.
Imports System.Xml
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter


    ''' <summary>
    ''' WritePermissionChangeAudit - Writes the site permission changed audit entries into the database.
    ''' </summary>
    ''' <param name="curWeb">SPweb</param>
    ''' <param name="SPSiteAE">SPAuditEntryCollection.</param>
    ''' <remarks></remarks>
    Public Sub WritePermissionChangeAudit(ByVal curWeb As Microsoft.SharePoint.SPWeb, ByVal SPSiteAE As Microsoft.SharePoint.SPAuditEntryCollection)
        ' Everything runs inside one Try. Any exception not handled inside, such as reading
        ' InnerText of an XML element that is absent, stops processing of all remaining entries
        ' and is only logged by the Catch at the end.
        Try
            ' These Audit_ values are declared outside the entry loop and reused for every entry.
            ' The branches below reset the ID and name before reading new ones.
            Dim Audit_UserName As String = ""
            Dim Audit_XMLdoc As New XmlDocument
            Dim Audit_PermissionUserID As String = ""
            Dim Audit_Event As String = ""
            Dim Audit_Permissions As String
            ' DT_Permission is searched by GrouporUserID, and the first match is used. Its columns
            ' are added without types, so they hold strings and the Select filters below compare
            ' quoted text. GetGroupPermissionsInfo receives the prepared table, and its return
            ' value replaces it.
            Dim DT_Permission As New DataTable
            DT_Permission.Columns.Add("GrouporUserID")
            DT_Permission.Columns.Add("GroporUserName")
            DT_Permission.Columns.Add("Permissions")
            DT_Permission.Columns.Add("OccurredDate")
            DT_Permission = GetGroupPermissionsInfo(curWeb, DT_Permission)
            ' DT_FinalPermission keeps, per principal and ScopeID, the comma-separated role names
            ' built up from the role-binding entries seen so far in this run. It starts empty and
            ' gains rows only while SecRoleBindUpdate entries are processed.
            Dim DT_FinalPermission As New DataTable
            DT_FinalPermission.Columns.Add("GrouporUserID")
            DT_FinalPermission.Columns.Add("GroporUserName")
            DT_FinalPermission.Columns.Add("Permissions")
            DT_FinalPermission.Columns.Add("OccurredDate")
            DT_FinalPermission.Columns.Add("ScopeID")
            ' RoleListArray is the working copy of one principal-and-scope role list. It is
            ' cleared at the start of each entry and filled from DT_FinalPermission before an add
            ' or remove is applied.
            Dim RoleListArray As New List(Of String)
            Dim DocLoc As String = ""
            ' Err is cleared before reading SiteUsers so that a nonzero Err.Number afterwards is
            ' logged against this step. OldSiteUsers is read once and used for every entry to
            ' resolve who performed the change.
            Err.Clear()
            Dim OldSiteUsers As Microsoft.SharePoint.SPUserCollection = curWeb.SiteUsers
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & curWeb.Url)
            End If

            ' When either argument is Nothing, no entries are processed and nothing is written.
            If (Not curWeb Is Nothing) AndAlso (Not SPSiteAE Is Nothing) Then

                ' MeetObjId, DocLocation, AuditOccured, MeetItemID and EventData describe the
                ' anchor entry, which is the last entry that started a new merge group in the
                ' final Else branch below. They hold its principal ID, DocLocation, UTC occurrence
                ' time, acting user ID and operation text. AddList records every principal ID
                ' processed, duplicates included.
                Dim MeetObjId As Integer = 0
                Dim permissionCounter As Integer
                Dim DocLocation As String = String.Empty
                Dim EventData As String = String.Empty
                Dim AuditOccured As DateTime = DateTime.MinValue
                Dim MeetItemID As Integer = 0
                Dim AddList As New List(Of Integer)
                For Each SPSiteAuditEntry As SPAuditEntry In SPSiteAE
                    ' Cancellation is checked before each entry. Rows for earlier entries have
                    ' already been saved by then, so stopping leaves a partial report in the
                    ' database.
                    If NeedToCancelReportDataCollection2() Then Exit Sub
                    RoleListArray.Clear()
                    Dim ProcessRecord As Boolean = False
                    ' The processed count rises for every entry, including entries without event
                    ' data, which are skipped below.
                    _processedCount2 = _processedCount2 + 1
                    If Not SPSiteAuditEntry.EventData Is Nothing Then
                        Err.Clear()
                        ' Wrapping the event data in an <xml> element gives it a single root even
                        ' when it holds several sibling elements such as groupid, principalid,
                        ' roleid, scope and operation. ChildNodes.Item(0) below is that wrapper,
                        ' and Item("name") returns its first child element with that name, or
                        ' Nothing.
                        Audit_XMLdoc.LoadXml("<xml>" & SPSiteAuditEntry.EventData & "</xml>")
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & curWeb.Url)
                        End If
                        Dim Temp_Row_Schema As System.Data.DataRow
                        ' A new row built from the report table's schema is filled for this entry.
                        ' Columns that are not set for a given event type keep the row's defaults
                        ' when it is saved.
                        Temp_Row_Schema = _reportTable.NewRow
                        DocLoc = SPSiteAuditEntry.DocLocation
                        If DocLoc = "" Then
                            ' Trim("/") removes slashes at both ends of the site URL. DocLocation
                            ' is server-relative without a leading slash, so it follows the
                            ' server's URL and a slash.
                            Temp_Row_Schema("Audit URL") = _siteUrl.Trim("/")
                        Else
                            Temp_Row_Schema("Audit URL") = New Uri(_siteUrl).GetLeftPart(UriPartial.Authority) & "/" & SPSiteAuditEntry.DocLocation
                        End If
                        ' Audit_Event records which of the five handled event types this is, and
                        ' later code branches on that text. SecRoleBindUpdate gets no Event label
                        ' here because it is labelled Add Permission or Remove Permission further
                        ' down, based on the operation element.
                        Select Case SPSiteAuditEntry.Event
                            Case SPAuditEventType.SecGroupCreate
                                Temp_Row_Schema("Event") = "Create Group"
                                Audit_Event = "SecGroupCreate"
                            Case SPAuditEventType.SecGroupDelete
                                Temp_Row_Schema("Event") = "Delete Group"
                                Audit_Event = "SecGroupDelete"
                            Case SPAuditEventType.SecRoleBindUpdate
                                Audit_Event = "SecRoleBindUpdate"
                            Case SPAuditEventType.SecRoleBindInherit
                                Temp_Row_Schema("Event") = "Inherit parent permissions"
                                Audit_Event = "SecRoleBindInherit"
                            Case SPAuditEventType.SecRoleBindBreakInherit
                                Temp_Row_Schema("Event") = "Assign unique permissions"
                                Audit_Event = "SecRoleBindBreakInherit"
                        End Select
                        If Not Audit_XMLdoc Is Nothing Then
                            If Audit_Event = "SecGroupCreate" Then
                                Audit_PermissionUserID = ""
                                Audit_UserName = ""
                                ' For group creation, the event data supplies both the group ID
                                ' and its title. If either element is absent, reading InnerText
                                ' throws and the outer Catch ends the method.
                                Audit_PermissionUserID = Audit_XMLdoc.ChildNodes.Item(0).Item("groupid").InnerText
                                Audit_UserName = Audit_XMLdoc.ChildNodes.Item(0).Item("title").InnerText
                                Temp_Row_Schema("Groups/Users") = Audit_UserName
                                Temp_Row_Schema("Group/Users ID") = Audit_PermissionUserID
                            ElseIf Audit_Event = "SecGroupDelete" Then
                                Audit_PermissionUserID = ""
                                ' A deleted group's name is not read from the event data. It is
                                ' filled from DT_Permission in the SecGroupDelete branch below,
                                ' when the group is listed there.
                                Audit_PermissionUserID = Audit_XMLdoc.ChildNodes.Item(0).Item("groupid").InnerText
                                Temp_Row_Schema("Group/Users ID") = Audit_PermissionUserID
                            ElseIf Audit_Event = "SecRoleBindUpdate" Then
                                Audit_PermissionUserID = ""
                                Audit_UserName = ""
                                ' The name is resolved in up to three steps: the lookup in
                                ' CommonFunctions2.GetGroupOrUserName, then the first
                                ' DT_Permission row with the same ID, and finally the raw ID
                                ' itself. This way an ID is shown when no name is found.
                                Audit_PermissionUserID = Audit_XMLdoc.ChildNodes.Item(0).Item("principalid").InnerText
                                Audit_UserName = CommonFunctions2.GetGroupOrUserName(curWeb, Audit_PermissionUserID)
                                If Audit_UserName = "" Then
                                    ' DataTable.Select returns an empty array, not Nothing, when
                                    ' no row matches. The first matching row supplies the name.
                                    Dim matchingRows() As DataRow = DT_Permission.Select("GrouporUserID='" & Audit_PermissionUserID & "'")
                                    If Not matchingRows Is Nothing And matchingRows.Length > 0 Then
                                        Dim SearchRows As DataRow = matchingRows(0)
                                        Audit_UserName = SearchRows("GroporUserName")
                                    Else
                                        Audit_UserName = Audit_PermissionUserID
                                    End If
                                End If
                                Temp_Row_Schema("Group/Users ID") = Audit_PermissionUserID
                                Temp_Row_Schema("Groups/Users") = Audit_UserName
                            Else
                                Audit_PermissionUserID = ""
                                Audit_UserName = ""
                            End If
                        End If
                        Err.Clear()
                        ' The entry's Occurred value is UTC and is converted to the web's regional
                        ' time zone. OccuredDate is also the key used to match DT_Permission rows
                        ' by their OccurredDate text and to find saved rows in the database, so it
                        ' has to be turned into text the same way in each place.
                        Dim OccuredDate As DateTime = curWeb.RegionalSettings.TimeZone.UTCToLocalTime(SPSiteAuditEntry.Occurred)
                        Temp_Row_Schema("Occurred") = curWeb.RegionalSettings.TimeZone.UTCToLocalTime(SPSiteAuditEntry.Occurred)
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & curWeb.Url)
                        End If
                        ' LogProgress is declared inside the loop, so it is False for every entry
                        ' and the progress message below is posted once per saved entry.
                        Dim LogProgress As Boolean = False

                        'Begin: SCR 467 - show new permission column for changed permission
                        If Audit_Event = "SecGroupCreate" Then
                            ' When a new group already appears in DT_Permission, its listed
                            ' permissions become the New Permission. Otherwise a row with empty
                            ' permissions and this entry's local time is added. A later site-level
                            ' role binding with the same time text then finds that row in the
                            ' OccurredDate lookup and is tracked.
                            Dim permlvls() As DataRow = DT_Permission.Select("GrouporUserID='" & Audit_PermissionUserID & "'")
                            Dim TempRowSearch As DataRow
                            If Not permlvls Is Nothing And permlvls.Length > 0 Then
                                TempRowSearch = permlvls(0)
                                Temp_Row_Schema("New Permission") = TempRowSearch("Permissions")
                            Else
                                Dim DTRow As DataRow = DT_Permission.NewRow
                                DTRow("GrouporUserID") = Audit_PermissionUserID
                                DTRow("GroporUserName") = Audit_UserName
                                DTRow("Permissions") = ""
                                DTRow("OccurredDate") = OccuredDate.ToString
                                DT_Permission.Rows.Add(DTRow)
                                If Not DTRow Is Nothing Then DTRow = Nothing
                            End If
                        ElseIf Audit_Event = "SecRoleBindUpdate" Then
                            ' ScopeID from the event data identifies the securable object.
                            ' Together with the principal ID it keys the role list in
                            ' DT_FinalPermission, so the same group can have separate lists on
                            ' different objects.
                            Dim ScopeID As String = Audit_XMLdoc.ChildNodes.Item(0).Item("scope").InnerText
                            Dim CheckPermissionType As String = ""
                            Dim CheckUpdatedPermission As String = ""
                            ' The roleid from the event data is matched against the web's current
                            ' role definitions by comparing the numeric Id as text. The first
                            ' match supplies the role name.
                            For Each RoleDef As SPRoleDefinition In curWeb.RoleDefinitions
                                If (RoleDef.Id.ToString = Audit_XMLdoc.ChildNodes.Item(0).Item("roleid").InnerText) Then
                                    CheckUpdatedPermission = RoleDef.Name
                                    Temp_Row_Schema("Changes in Permission") = CheckUpdatedPermission
                                    CheckPermissionType = CheckUpdatedPermission
                                    Exit For
                                End If
                            Next
                            ' When no current role definition has that ID, GetPermissionLevelInfo
                            ' is asked for role details for this ID and time, and the first row
                            ' with a matching PermissionLevelID supplies the name. Failing that,
                            ' the raw role ID is used. CheckPermissionType holds whichever text
                            ' was chosen, and that text is added to or removed from the role list.
                            If (CheckUpdatedPermission = "") Then
                                Dim CheckRole As String = Audit_XMLdoc.ChildNodes.Item(0).Item("roleid").InnerText
                                Dim secroles As DataTable = GetPermissionLevelInfo(curWeb, CheckRole, SPSiteAuditEntry.Occurred)
                                Dim RPermission() As DataRow = secroles.Select("PermissionLevelID='" & CheckRole & "'")
                                If Not RPermission Is Nothing And RPermission.Length > 0 Then
                                    Dim TempRowSearch As DataRow
                                    TempRowSearch = RPermission(0)
                                    Temp_Row_Schema("Changes in Permission") = TempRowSearch("PermissionLevel")
                                    CheckPermissionType = TempRowSearch("PermissionLevel")
                                Else
                                    Temp_Row_Schema("Changes in Permission") = CheckRole
                                    CheckPermissionType = CheckRole
                                End If
                            End If
                            ' An empty DocLocation means the entry is for the web itself. Such
                            ' entries are tracked only if some DT_Permission row has exactly the
                            ' same local time text, which is how a group created and bound in the
                            ' same moment is linked. For example, a group created at 10:05:03 adds
                            ' a DT_Permission row with that time, and a binding logged at 10:05:03
                            ' then matches it.
                            If DocLoc = "" Then
                                Dim OccurredRows() As DataRow = DT_Permission.Select("OccurredDate='" & OccuredDate.ToString & "'")
                                If Not OccurredRows Is Nothing And OccurredRows.Length > 0 Then
                                    ProcessRecord = True
                                    Dim OccurredRow As DataRow = OccurredRows(0)
                                    ' If the principal already has a list for this scope, the
                                    ' stored list becomes Old Permission and is split into
                                    ' RoleListArray, skipping empty items. For example,
                                    ' "Read,Contribute" gives Read and Contribute, while an empty
                                    ' string gives an empty list.
                                    Dim ScopeRows() As DataRow = DT_FinalPermission.Select("GrouporUserID='" & Audit_PermissionUserID & "' and ScopeID='" & ScopeID & "'")
                                    If Not ScopeRows Is Nothing And ScopeRows.Length > 0 Then
                                        RoleListArray.Clear()
                                        Dim ScopeRow As DataRow = ScopeRows(0)
                                        Temp_Row_Schema("Old Permission") = ScopeRow("Permissions")
                                        Dim PermissionString As String = ScopeRow("Permissions")
                                        Dim PermissionArray() As String = PermissionString.Split(","c)
                                        For k As Integer = 0 To PermissionArray.Length - 1
                                            If PermissionArray(k) <> "" Then
                                                RoleListArray.Add(PermissionArray(k))
                                            End If
                                        Next
                                    Else
                                        ' Otherwise a new scope row is started with the ID, name
                                        ' and date of the DT_Permission row matched by time, and
                                        ' with an empty role list. Its Permissions value is filled
                                        ' in by the add or remove step below.
                                        Dim NewScopeRow As DataRow = DT_FinalPermission.NewRow
                                        NewScopeRow("GrouporUserID") = OccurredRow("GrouporUserID")
                                        NewScopeRow("GroporUserName") = OccurredRow("GroporUserName")
                                        NewScopeRow("OccurredDate") = OccurredRow("OccurredDate")
                                        NewScopeRow("ScopeID") = ScopeID
                                        RoleListArray.Clear()
                                        DT_FinalPermission.Rows.Add(NewScopeRow)
                                        If Not NewScopeRow Is Nothing Then NewScopeRow = Nothing
                                    End If
                                Else
                                    ' For entries on a list, item or subsite, tracking requires
                                    ' the principal to already have a row in DT_FinalPermission,
                                    ' for any scope. A principal seen for the first time on such
                                    ' an entry leaves ProcessRecord False and only gets an Event
                                    ' label.
                                    Dim UserRows() As DataRow = DT_FinalPermission.Select("GrouporUserID='" & Audit_PermissionUserID & "'")
                                    If Not UserRows Is Nothing And UserRows.Length > 0 Then
                                        Dim ScopeRows() As DataRow = DT_FinalPermission.Select("GrouporUserID='" & Audit_PermissionUserID & "' and ScopeID='" & ScopeID & "'")
                                        If Not ScopeRows Is Nothing And ScopeRows.Length > 0 Then
                                            ProcessRecord = True
                                            RoleListArray.Clear()
                                            Dim ScopeRow As DataRow = ScopeRows(0)
                                            Temp_Row_Schema("Old Permission") = ScopeRow("Permissions")
                                            Dim PermissionString As String = ScopeRow("Permissions")
                                            Dim PermissionArray() As String = PermissionString.Split(","c)
                                            For k As Integer = 0 To PermissionArray.Length - 1
                                                If PermissionArray(k) <> "" Then
                                                    RoleListArray.Add(PermissionArray(k))
                                                End If
                                            Next
                                        Else
                                            ' The principal is known, but not for this scope. A
                                            ' new scope row with this entry's principal, name and
                                            ' local time is added, and the role list starts empty.
                                            ProcessRecord = True
                                            Dim NewScopeRow As DataRow = DT_FinalPermission.NewRow
                                            NewScopeRow("GrouporUserID") = Audit_PermissionUserID
                                            NewScopeRow("GroporUserName") = Audit_UserName
                                            NewScopeRow("OccurredDate") = OccuredDate
                                            NewScopeRow("ScopeID") = ScopeID
                                            RoleListArray.Clear()
                                            DT_FinalPermission.Rows.Add(NewScopeRow)
                                            If Not NewScopeRow Is Nothing Then NewScopeRow = Nothing
                                        End If
                                    End If
                                End If
                            End If
                            'Track multiple permissions for a single item
                            If ProcessRecord Then
                                ' For an add, the resolved role name is appended and the list is
                                ' rebuilt as comma-separated text, with the trailing comma cut
                                ' off. For example, with Read already stored and Contribute added,
                                ' "Read,Contribute," becomes "Read,Contribute". The result is
                                ' shown as New Permission and stored on both the scope row and the
                                ' principal's first DT_Permission row, so a later group deletion
                                ' reports the updated list.
                                If Audit_XMLdoc.ChildNodes.Item(0).Item("operation").InnerText = "ensure added" Then
                                    Temp_Row_Schema("Event") = "Add Permission"
                                    RoleListArray.Add(CheckPermissionType)
                                    Dim SearchPermAdd() As DataRow = DT_FinalPermission.Select("GrouporUserID='" & Audit_PermissionUserID & "' and ScopeID='" & ScopeID & "'")
                                    If Not SearchPermAdd Is Nothing And SearchPermAdd.Length > 0 Then
                                        Dim TempRowSearch As DataRow
                                        TempRowSearch = SearchPermAdd(0)
                                        Dim TempRoleList As String = ""
                                        For Each RoleName As String In RoleListArray
                                            TempRoleList = TempRoleList & RoleName & ","
                                        Next
                                        If TempRoleList IsNot Nothing Then
                                            TempRoleList = TempRoleList.Remove(TempRoleList.Length - 1)
                                        End If
                                        TempRowSearch("GrouporUserID") = TempRowSearch("GrouporUserID")
                                        TempRowSearch("GroporUserName") = TempRowSearch("GroporUserName")
                                        TempRowSearch("OccurredDate") = TempRowSearch("OccurredDate")
                                        TempRowSearch("ScopeID") = TempRowSearch("ScopeID")
                                        TempRowSearch("Permissions") = TempRoleList
                                        Temp_Row_Schema("New Permission") = TempRoleList
                                        Dim SearchPerm() As DataRow = DT_Permission.Select("GrouporUserID='" & Audit_PermissionUserID & "'")
                                        If Not SearchPerm Is Nothing And SearchPerm.Length > 0 Then
                                            Dim tempSearchPerm As DataRow
                                            tempSearchPerm = SearchPerm(0)
                                            tempSearchPerm("GrouporUserID") = tempSearchPerm("GrouporUserID")
                                            tempSearchPerm("GroporUserName") = tempSearchPerm("GroporUserName")
                                            tempSearchPerm("OccurredDate") = tempSearchPerm("OccurredDate")
                                            tempSearchPerm("Permissions") = TempRoleList
                                        End If
                                    End If
                                Else
                                    ' For a removal, only the first occurrence of the role name is
                                    ' taken out, and nothing changes if it is not in the list. For
                                    ' example, Read and Contribute minus Contribute leaves Read.
                                    ' When the role resolved to the text -1, the whole list is
                                    ' cleared instead.
                                    Temp_Row_Schema("Event") = "Remove Permission"

                                    If CheckPermissionType <> "-1" Then
                                        RoleListArray.Remove(CheckPermissionType) ''removed from array
                                    Else
                                        RoleListArray.Clear()
                                    End If

                                    Dim SearchPermRemove() As DataRow = DT_FinalPermission.Select("GrouporUserID='" & Audit_PermissionUserID & "' and ScopeID='" & ScopeID & "'")
                                    If Not SearchPermRemove Is Nothing And SearchPermRemove.Length > 0 Then
                                        Dim TempRowSearch As DataRow
                                        TempRowSearch = SearchPermRemove(0)

                                        Dim TempRoleList As String = ""
                                        For Each RoleName As String In RoleListArray
                                            TempRoleList = TempRoleList & RoleName & ","
                                        Next
                                        ' Unlike the add case, the list can be empty after a
                                        ' removal, so the trailing comma is cut only when there is
                                        ' text. An empty list yields an empty New Permission and
                                        ' an empty stored list.
                                        If TempRoleList <> "" Then
                                            TempRoleList = TempRoleList.Remove(TempRoleList.Length - 1)
                                        End If
                                        TempRowSearch("GrouporUserID") = TempRowSearch("GrouporUserID")
                                        TempRowSearch("GroporUserName") = TempRowSearch("GroporUserName")
                                        TempRowSearch("OccurredDate") = TempRowSearch("OccurredDate")
                                        TempRowSearch("ScopeID") = TempRowSearch("ScopeID")
                                        TempRowSearch("Permissions") = TempRoleList
                                        Temp_Row_Schema("New Permission") = TempRoleList
                                        Dim SearchPerm() As DataRow = DT_Permission.Select("GrouporUserID='" & Audit_PermissionUserID & "'")
                                        If Not SearchPerm Is Nothing And SearchPerm.Length > 0 Then
                                            Dim tempSearchPerm As DataRow
                                            tempSearchPerm = SearchPerm(0)
                                            tempSearchPerm("GrouporUserID") = tempSearchPerm("GrouporUserID")
                                            tempSearchPerm("GroporUserName") = tempSearchPerm("GroporUserName")
                                            tempSearchPerm("OccurredDate") = tempSearchPerm("OccurredDate")
                                            tempSearchPerm("Permissions") = TempRoleList
                                        End If
                                    End If
                                End If
                            ElseIf Audit_XMLdoc.ChildNodes.Item(0).Item("operation").InnerText = "ensure added" Then
                                Temp_Row_Schema("Event") = "Add Permission"
                            Else
                                Temp_Row_Schema("Event") = "Remove Permission"
                            End If
                        ElseIf Audit_Event = "SecGroupDelete" Then
                            ' Group deletion data carries only the ID, so the name and the last
                            ' known permission list come from DT_Permission. If the group is not
                            ' listed there, both columns stay unset.
                            Dim permlvls() As DataRow = DT_Permission.Select("GrouporUserID='" & Audit_PermissionUserID & "'")
                            Dim TempRowSearch As DataRow
                            If Not permlvls Is Nothing And permlvls.Length > 0 Then
                                TempRowSearch = permlvls(0)
                                Temp_Row_Schema("Groups/Users") = TempRowSearch("GroporUserName")
                                Temp_Row_Schema("Old Permission") = TempRowSearch("Permissions")
                            End If
                        ElseIf Audit_Event = "SecRoleBindBreakInherit" Then
                        End If
                        'Merge the permissions added for the same group or user
                        If Not Audit_XMLdoc.ChildNodes.Item(0).Item("principalid") Is Nothing Then
                            ' permissionCounter takes the principal ID, or the group ID when the
                            ' data has no principalid element. The text is converted implicitly to
                            ' Integer, so a non-numeric value throws and ends the method through
                            ' the outer Catch.
                            permissionCounter = Audit_XMLdoc.ChildNodes.Item(0).Item("principalid").InnerText
                        ElseIf Not Audit_XMLdoc.ChildNodes.Item(0).Item("groupid") Is Nothing Then
                            permissionCounter = Audit_XMLdoc.ChildNodes.Item(0).Item("groupid").InnerText
                        End If
                        Dim xmlnodeRoleId As XmlElement = Audit_XMLdoc.FirstChild.Item("roleid")
                        Dim xmlnode As XmlElement = Audit_XMLdoc.FirstChild.Item("operation")


                        ' The merging below overwrites Old Permission, New Permission and Changes
                        ' in Permission as set above. This first branch applies when the entry
                        ' repeats the anchor's principal, DocLocation, UTC time, acting user and
                        ' operation exactly. The anchor is not moved here, so a run of such
                        ' entries keeps matching the first one.
                        If (permissionCounter = MeetObjId AndAlso SPSiteAuditEntry.DocLocation = DocLocation AndAlso SPSiteAuditEntry.Occurred = AuditOccured AndAlso SPSiteAuditEntry.UserId = MeetItemID AndAlso Not xmlnode Is Nothing AndAlso xmlnode.InnerText = EventData) Then

                            If Not xmlnode Is Nothing Then
                                ' Repeated additions are folded into one row. The New Permission
                                ' of the Add Permission row already saved for this principal and
                                ' time is read, that row is deleted, and this entry's row carries
                                ' the old text plus the new role name. For example, a saved row
                                ' with "Read" followed by an add of Contribute leaves one row with
                                ' "Read,Contribute". A matching removal changes nothing here.
                                If xmlnode.InnerText = "ensure added" Then
                                    Dim roleids As String = ""
                                    Dim Sqlcon As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                                    Using Sqlcon

                                        ' The table name is SiteAuditPermissionsChangesTable
                                        ' followed by Common.TaskTableName. The values are passed
                                        ' as parameters, and the time is sent as local time text.
                                        ' When no row matches, roleids can be Nothing; the delete
                                        ' then searches for an empty string, which its last
                                        ' condition excludes.
                                        Using cmd As New SqlCommand("select [New Permission]  from " & "SiteAuditPermissionsChangesTable" & Common.TaskTableName & " where [Group/Users ID]=@GroupOrUserID and [occurred] =@Occurred and [Event] = 'Add Permission' ", Sqlcon)
                                            cmd.Parameters.AddWithValue("@GroupOrUserID", permissionCounter)
                                            cmd.Parameters.AddWithValue("@Occurred", CStr(OccuredDate))
                                            roleids = cmd.ExecuteScalar
                                        End Using
                                        Using cmd As New SqlCommand("delete from " & "SiteAuditPermissionsChangesTable" & Common.TaskTableName & " where " & _
                                                                    "[Group/Users ID]=@GroupOrUserID and " & _
                                                                    "[occurred] =@Occurred and " & _
                                                                    " [New Permission] = @NewPermission and not [New Permission] = '' ", Sqlcon)
                                            cmd.Parameters.AddWithValue("@GroupOrUserID", permissionCounter)
                                            cmd.Parameters.AddWithValue("@Occurred", CStr(OccuredDate))
                                            cmd.Parameters.AddWithValue("@NewPermission", If(roleids, ""))
                                            cmd.ExecuteNonQuery()

                                        End Using
                                    End Using
                                    Temp_Row_Schema("Old Permission") = ""
                                    Temp_Row_Schema("Changes in Permission") = ""
                                    Dim changedRole As SPRoleDefinition
                                    changedRole = curWeb.RoleDefinitions.GetById(Convert.ToInt32(xmlnodeRoleId.InnerText))
                                    If Not xmlnodeRoleId Is Nothing Then
                                        Temp_Row_Schema("New Permission") = roleids & "," & changedRole.Name
                                    Else
                                        Temp_Row_Schema("New Permission") = roleids
                                    End If
                                End If
                            End If

                        ElseIf AddList.Contains(permissionCounter) AndAlso Not xmlnode Is Nothing AndAlso xmlnode.InnerText = EventData Then
                            Dim GroupItem As Microsoft.SharePoint.SPGroup = Nothing
                            Dim UserItem As Microsoft.SharePoint.SPUser = Nothing
                            Try
                                GroupItem = curWeb.Groups.GetByID(permissionCounter)
                            Catch ex As Exception
                                UserItem = curWeb.Users.GetByID(permissionCounter)
                            End Try
                            Dim GroupOrUserName As String = ""
                            If (Not GroupItem Is Nothing) Then
                                GroupOrUserName = GroupItem.Name
                            Else
                                GroupOrUserName = UserItem.Name
                            End If
                            Dim userstring As String = ""
                            Dim uList_IDString As New List(Of String)
                            'Display multiple values in Old Permission column instead of single value
                            Using cmd As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                                ' Old Permission lists the distinct non-empty New Permission
                                ' values saved for this name at the latest time recorded for it,
                                ' joined with ", ". isnull in the query means GetString never
                                ' meets a database null.
                                Using sqlCmd As New SqlCommand("select distinct isnull([New Permission],'') from " & "SiteAuditPermissionsChangesTable" & Common.TaskTableName & " where [Groups/Users]=@GroupOrUserName and [occurred] = (select max(occurred) from " & "SiteAuditPermissionsChangesTable" & Common.TaskTableName & " where [Groups/Users]=@GroupOrUserName)", cmd)
                                    sqlCmd.Parameters.AddWithValue("@GroupOrUserName", If(GroupOrUserName, ""))
                                    Using sqlrdr As SqlDataReader = sqlCmd.ExecuteReader
                                        While sqlrdr.Read
                                            If Not sqlrdr.GetString(0) Is Nothing AndAlso sqlrdr.GetString(0) <> "" Then
                                                uList_IDString.Add(sqlrdr.GetString(0))
                                            End If
                                        End While
                                    End Using
                                End Using
                            End Using
                            userstring = String.Join(", ", uList_IDString.Distinct.ToArray)
                            Temp_Row_Schema("Old Permission") = userstring
                            Dim changedRole As SPRoleDefinition
                            changedRole = curWeb.RoleDefinitions.GetById(Convert.ToInt32(xmlnodeRoleId.InnerText))
                            Dim operationNode As XmlElement = Audit_XMLdoc.FirstChild.Item("operation")
                            If Not operationNode Is Nothing Then
                                ' For an add, the role name is appended after a comma. For "ensure
                                ' removed", the text made of a comma followed by the role name is
                                ' taken out of the joined list.
                                If operationNode.InnerText = "ensure added" Then
                                    Temp_Row_Schema("New Permission") = userstring & "," & changedRole.Name
                                ElseIf operationNode.InnerText = "ensure removed" Then
                                    Temp_Row_Schema("New Permission") = userstring.Replace("," & changedRole.Name + "", "")
                                End If
                            End If
                            ' Changes in Permission shows the single role named by this entry's
                            ' roleid, found in the web's current role definitions by GetById.
                            Temp_Row_Schema("Changes in Permission") = changedRole.Name
                        Else


                            ' This entry becomes the new anchor that following entries are
                            ' compared with. Old Permission is blank, and New Permission is this
                            ' entry's role name only for an add; removals and entries without a
                            ' roleid get an empty value.
                            Dim operationNode As XmlElement = Audit_XMLdoc.FirstChild.Item("operation")
                            MeetObjId = permissionCounter
                            DocLocation = SPSiteAuditEntry.DocLocation
                            AuditOccured = SPSiteAuditEntry.Occurred
                            MeetItemID = SPSiteAuditEntry.UserId
                            EventData = If(operationNode Is Nothing, "", operationNode.InnerText)
                            Temp_Row_Schema("Old Permission") = ""
                            Temp_Row_Schema("Changes in Permission") = ""
                            Dim changedRole As SPRoleDefinition = Nothing
                            If Not xmlnodeRoleId Is Nothing Then changedRole = curWeb.RoleDefinitions.GetById(Convert.ToInt32(xmlnodeRoleId.InnerText))
                            If Not xmlnodeRoleId Is Nothing AndAlso Not operationNode Is Nothing AndAlso operationNode.InnerText = "ensure added" Then
                                Temp_Row_Schema("New Permission") = changedRole.Name
                            Else
                                Temp_Row_Schema("New Permission") = ""
                            End If
                        End If


                        ' Every processed principal ID is recorded here, whichever branch ran. The
                        ' AddList check above therefore matches any principal seen in an earlier
                        ' entry.
                        AddList.Add(permissionCounter)



                        'End: SCR 467 - show new permission column for changed permission
                        Audit_Permissions = CommonFunctions2.GetUserById(OldSiteUsers, CStr(SPSiteAuditEntry.UserId))

                        Temp_Row_Schema("Performed By") = Audit_Permissions

                        Err.Clear()

                        ' The row is saved right away and the table emptied, so _reportTable holds
                        ' at most this one row when Update runs. Saving per entry is what lets the
                        ' merge branches above read and delete rows written for earlier entries in
                        ' the same run.
                        _reportTable.Rows.Add(Temp_Row_Schema)
                        If Not Temp_Row_Schema Is Nothing Then
                            Temp_Row_Schema = Nothing
                        End If
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                        If LogProgress = False Then
                            UpdateProgressStatus2("Retrieving permission changed audit details in '" & curWeb.Title & "'", 0)
                            LogProgress = True
                        End If
                        ' Err was cleared before the save, so a nonzero Err.Number here is logged
                        ' with the web URL against the save step.
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & curWeb.Url)
                        End If
                    End If
                Next
            End If
            ' The working tables and list are released only after all entries are processed.
            ' Cancellation and exceptions leave the method before this point.
            DT_FinalPermission = Nothing
            DT_Permission = Nothing
            RoleListArray = Nothing
        Catch ex As Exception
            ' Only the exception message is logged. Entries not yet reached are not processed,
            ' while rows already saved remain in the database.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB()", ex.Message)
        End Try

    End Sub


End Class
