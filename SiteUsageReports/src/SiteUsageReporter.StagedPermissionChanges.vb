' Turns a SharePoint site's permission-related audit entries into report data in two independent
' ways. WriteAuditPermissionChangesToDb stages each entry in a SQL table named from the task table
' name, merging consecutive entries that share principal, URL, time, acting user and event into
' one row, and recording the principal's latest earlier roles as the old roles. It then reads
' every staged row, resolves the stored IDs to group, user and role-definition names through the
' site, and saves report rows one at a time through the class's report table and adapter.
' GetGroupPermissionsInfo works only in memory: it queries the site's audit log for group
' creations and role binding updates, adds a row per newly created group to the caller's table,
' and adds or removes role names in that row for matching site-level bindings.
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
  Implements IPermissionReporter

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Stages the permission change audit entries of a site in a temporary table
  ''' and writes them to the report table.
  ''' </summary>
  ''' <param name="spWebParam">The SharePoint site</param>
  ''' -----------------------------------------------------------------------------
  Public Sub WriteAuditPermissionChangesToDb(ByVal spWebParam As SPWeb, ByVal spAuditEntryCollPermissionChange As SPAuditEntryCollection)
    ' These are declared outside the loop, but each pass assigns all of them before use, so only
    ' the *Old variables below carry values from one entry to the next.
    Dim intPrincipalID As Integer
    Dim intUserID As Integer
    Dim strDocURL As String = ""
    Dim dtOccured As DateTime = DateTime.MinValue
    Dim strRoles As String = ""
    Try
      Dim xdPermissionChangeXMLDoc As New Xml.XmlDocument
      ' With no resolver, external resources referenced by the event data are not fetched while
      ' loading.
      xdPermissionChangeXMLDoc.XmlResolver = Nothing
      Dim drNewPermissionChangeRow As DataRow = Me._reportTable.NewRow()
      Dim sqlPermissionChangeCommand As SqlCommand
      ' This connection only ensures the staging table exists; each later step opens and closes
      ' its own connection.
      Using sqlPermissionChangeConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
        ' The table is neither cleared nor dropped in this method, so rows staged by earlier calls
        ' under the same task table name remain and feed both the OldRoles lookup and the final
        ' report pass.
        If Not Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(sqlPermissionChangeConnection, "PermissionChangesTempTable" & Pelvera.PELMEDOR.Common.TaskTableName, "") Then
          ' Column order matters: the insert below uses positional values and the report loop
          ' reads columns by index 0 to 6.
          sqlPermissionChangeCommand = New SqlCommand("create table [PermissionChangesTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & "](URL varchar(2000),PrincipalID integer,EventName varchar(2000),Occurred datetime,Roles varchar(2000),OldRoles varchar(2000),UserID integer)", sqlPermissionChangeConnection)
          Try
            sqlPermissionChangeCommand.ExecuteNonQuery()
          Finally
            If Not sqlPermissionChangeCommand Is Nothing Then
              sqlPermissionChangeCommand.Dispose()
            End If
          End Try
        End If
      End Using
      ' With no entries, only the staging table is ensured and no report rows are written, not
      ' even for rows already staged.
      If Not spAuditEntryCollPermissionChange Is Nothing Then
        ' Integer = Nothing gives 0; together with empty strings and DateTime.MinValue, the first
        ' entry is treated as new unless its values are all these defaults.
        Dim intPrincipalIDOld As Integer = Nothing
        Dim strDocURLOld As String = String.Empty
        Dim intUserIDOld As Integer = Nothing
        Dim dtOccuredOld As DateTime = DateTime.MinValue
        Dim strEventOld As String = String.Empty
        ' Entries without EventData are skipped entirely and leave the *Old values unchanged, so
        ' they don't break a run of mergeable entries.
        For Each spEntry As SPAuditEntry In spAuditEntryCollPermissionChange
          If Not spEntry.EventData Is Nothing Then
            strDocURL = spEntry.DocLocation
            ' Entries with no document location are attributed to the site URL, which keeps the
            ' URL key non-empty for merging and lookups.
            If strDocURL = "" Then
              strDocURL = _siteUrl
            End If
            ' EventData holds sibling elements without a single root; wrapping them gives LoadXml
            ' one root, which ChildNodes(0) and FirstChild return. Malformed data throws and ends
            ' the method through the outer Catch.
            xdPermissionChangeXMLDoc.LoadXml("<xml>" & spEntry.EventData & "</xml>")
            ' principalid is preferred and groupid is the fallback; an entry with neither stages
            ' principal 0, which later leaves the group/user name empty. A non-numeric value
            ' throws and ends the method.
            If xdPermissionChangeXMLDoc.ChildNodes(0)("principalid") Is Nothing = False Then
              intPrincipalID = Convert.ToInt32(xdPermissionChangeXMLDoc.ChildNodes(0)("principalid").InnerText)
            ElseIf xdPermissionChangeXMLDoc.ChildNodes(0)("groupid") Is Nothing = False Then
              intPrincipalID = Convert.ToInt32(xdPermissionChangeXMLDoc.ChildNodes(0)("groupid").InnerText)
            Else
              intPrincipalID = 0
            End If
            dtOccured = spEntry.Occurred
            intUserID = spEntry.UserId
            Dim strEvent As String = ""
            ' Event types not listed here are still staged, with an empty event name.
            Select Case spEntry.Event
              Case SPAuditEventType.SecGroupCreate
                strEvent = "Create Group"
              Case SPAuditEventType.SecGroupDelete
                strEvent = "Delete Group"
              Case SPAuditEventType.SecRoleBindUpdate
                ' Operation text other than the two known values is kept verbatim; an entry
                ' without an operation element keeps the empty name.
                If xdPermissionChangeXMLDoc.FirstChild("operation") Is Nothing = False Then
                  strEvent = xdPermissionChangeXMLDoc.FirstChild("operation").InnerText
                  If strEvent = "ensure added" Then
                    strEvent = "Add Permission"
                  ElseIf strEvent = "ensure removed" Then
                    strEvent = "Remove Permission"
                  End If
                End If
              Case SPAuditEventType.SecRoleBindInherit
                strEvent = "Inherit parent permissions"
              Case SPAuditEventType.SecRoleBindBreakInherit
                strEvent = "Assign unique permissions"
            End Select
            ' Each entry carries at most one role ID; several IDs in one row only come from the
            ' merge below.
            If xdPermissionChangeXMLDoc.FirstChild("roleid") Is Nothing = False Then
              strRoles = xdPermissionChangeXMLDoc.FirstChild("roleid").InnerText
            Else
              strRoles = ""
            End If
            ' Only consecutive entries are merged. Example: two binding updates for principal 12
            ' on the same URL, same second, same user and event, with roleids 5 and 7: the first
            ' is inserted with Roles "5" and the second updates that row to "5, 7". A matching
            ' entry that is not adjacent gets its own row.
            If intPrincipalIDOld = intPrincipalID AndAlso strDocURLOld = strDocURL AndAlso dtOccuredOld = dtOccured AndAlso intUserIDOld = intUserID AndAlso strEventOld = strEvent Then
              Using sqlPermissionChangeConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
                Dim strPrevRoles As String = ""
                ' Reads Roles from the newest staged row for this URL and principal, which for a
                ' merge is normally the row inserted for the previous entry.
                Dim sqlPermissionCommand As New SqlCommand("Select Top 1 [Roles] from [PermissionChangesTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & "] where [URL] = @URL and [PrincipalID] = @PrincipalID  order by Occurred desc", sqlPermissionChangeConnection)
                sqlPermissionCommand.Parameters.AddWithValue("@URL", If(strDocURL, ""))
                sqlPermissionCommand.Parameters.AddWithValue("@PrincipalID", intPrincipalID)
                Try
                  strPrevRoles = CStr(sqlPermissionCommand.ExecuteScalar())
                Finally
                  sqlPermissionCommand.Dispose()
                End Try
                ' The separator includes a space, so after the report loop splits on commas, later
                ' IDs keep a leading space, as in "5" and " 7".
                strPrevRoles = strPrevRoles & ", " & strRoles
                Dim sqlPermissionChangeUpdateCommand As SqlCommand
                ' The update is keyed on all five merge fields, with Occurred passed in the same
                ' string form as the insert so it matches the stored value.
                sqlPermissionChangeUpdateCommand = New SqlCommand("Update [PermissionChangesTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & "] set Roles = @Roles where [URL] = @URL and [PrincipalID] = @PrincipalID and [Occurred]=@Occurred and [UserID] = @UserID and [EventName] = @EventName  ", sqlPermissionChangeConnection)
                sqlPermissionChangeUpdateCommand.Parameters.AddWithValue("@Roles", strPrevRoles)
                sqlPermissionChangeUpdateCommand.Parameters.AddWithValue("@URL", If(strDocURL, ""))
                sqlPermissionChangeUpdateCommand.Parameters.AddWithValue("@PrincipalID", intPrincipalID)
                ' The "s" format gives a culture-independent value to whole seconds, so SQL Server
                ' reads it the same way regardless of the thread culture.
                sqlPermissionChangeUpdateCommand.Parameters.AddWithValue("@Occurred", dtOccured.ToString("s", System.Globalization.CultureInfo.InvariantCulture))
                sqlPermissionChangeUpdateCommand.Parameters.AddWithValue("@UserID", intUserID)
                sqlPermissionChangeUpdateCommand.Parameters.AddWithValue("@EventName", strEvent)
                Try
                  sqlPermissionChangeUpdateCommand.ExecuteNonQuery()
                Finally
                  If Not sqlPermissionChangeUpdateCommand Is Nothing Then
                    sqlPermissionChangeUpdateCommand.Dispose()
                  End If
                End Try
              End Using
              ' Merged entries skip the insert and leave the *Old values as they were, so a third
              ' matching entry also merges into the same row.
              Continue For
            End If
            ' The *Old values change only when a new row is inserted; spEntry.Occurred and UserId
            ' are the same values already held in dtOccured and intUserID.
            intPrincipalIDOld = intPrincipalID
            strDocURLOld = strDocURL
            dtOccuredOld = spEntry.Occurred
            intUserIDOld = spEntry.UserId
            strEventOld = strEvent
            Using sqlPermissionChangeConnection As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
              Dim strOldRole As String = ""
              ' This runs before the insert, so it finds the principal's last staged roles at this
              ' URL from earlier entries or earlier calls, which become OldRoles.
              Dim sqlPermissionCommand As New SqlCommand("Select Top 1 [Roles] from [PermissionChangesTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & "] where [URL] = @URL and [PrincipalID] = @PrincipalID  order by Occurred desc", sqlPermissionChangeConnection)
              sqlPermissionCommand.Parameters.AddWithValue("@URL", If(strDocURL, ""))
              sqlPermissionCommand.Parameters.AddWithValue("@PrincipalID", intPrincipalID)
              Try
                strOldRole = CStr(sqlPermissionCommand.ExecuteScalar())
              Finally
                sqlPermissionCommand.Dispose()
              End Try
              ' With no earlier row, ExecuteScalar returns null and CStr gives Nothing; it is
              ' normalised so OldRoles stores an empty string.
              If strOldRole Is Nothing Then
                strOldRole = ""
              End If
              ' Positional values must follow the create-table column order: URL, PrincipalID,
              ' EventName, Occurred, Roles, OldRoles, UserID.
              Dim sqlPermissionChangeFirstInsertCommand As New SqlCommand("insert into [PermissionChangesTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & "] values (@URL,@PrincipalID,@EventName,@Occurred,@Roles,@OldRoles,@UserID)", sqlPermissionChangeConnection)
              sqlPermissionChangeFirstInsertCommand.Parameters.AddWithValue("@URL", If(strDocURL, ""))
              sqlPermissionChangeFirstInsertCommand.Parameters.AddWithValue("@PrincipalID", intPrincipalID)
              sqlPermissionChangeFirstInsertCommand.Parameters.AddWithValue("@EventName", strEvent)
              sqlPermissionChangeFirstInsertCommand.Parameters.AddWithValue("@Occurred", dtOccured.ToString("s", System.Globalization.CultureInfo.InvariantCulture))
              sqlPermissionChangeFirstInsertCommand.Parameters.AddWithValue("@Roles", strRoles)
              sqlPermissionChangeFirstInsertCommand.Parameters.AddWithValue("@OldRoles", strOldRole)
              sqlPermissionChangeFirstInsertCommand.Parameters.AddWithValue("@UserID", intUserID)
              Try
                sqlPermissionChangeFirstInsertCommand.ExecuteNonQuery()
              Finally
                If Not sqlPermissionChangeFirstInsertCommand Is Nothing Then
                  sqlPermissionChangeFirstInsertCommand.Dispose()
                End If
              End Try
            End Using
          End If

        Next
        ' Every staged row is read, including rows from earlier calls, and each becomes one report
        ' row.
        Dim dtDistinctURLPermissionChanges As New DataTable
        Using sqlconTemp As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")
          Using sqlcmdTemp As New SqlCommand("Select * from [PermissionChangesTempTable" & Pelvera.PELMEDOR.Common.TaskTableName & "]", sqlconTemp)
            Dim sqlda As New SqlDataAdapter(sqlcmdTemp)
            sqlda.Fill(dtDistinctURLPermissionChanges)
          End Using
        End Using
        If dtDistinctURLPermissionChanges.Rows.Count > 0 Then
          For Each dtPermissionChangesInfo As DataRow In dtDistinctURLPermissionChanges.Rows()
            ' Indexes follow the create-table order: 0 URL, 1 PrincipalID, 2 EventName, 3
            ' Occurred, 4 Roles, 5 OldRoles, 6 UserID.
            drNewPermissionChangeRow("Audit URL") = dtPermissionChangesInfo(0)
            drNewPermissionChangeRow("Occurred") = dtPermissionChangesInfo(3)
            Dim spGroupNew As SPGroup = Nothing
            Dim spUser As SPUser = Nothing
            ' The staged ID may belong to a group or a user, so a group lookup is tried first.
            Dim strGroupUserID As String = CStr(dtPermissionChangesInfo(1))
            Try
              ' GetByID throws when no group has this ID; the Catch then falls back to a user
              ' lookup. A failing user lookup is not caught here and ends the method through the
              ' outer Catch.
              spGroupNew = spWebParam.Groups.GetByID(Convert.ToInt32(strGroupUserID))
            Catch ex As Exception
              ' For ID 0 neither lookup happens, so the name column is set to an empty string.
              If strGroupUserID <> "0" Then spUser = spWebParam.Users.GetByID(CInt(strGroupUserID))
            End Try
            If Not spGroupNew Is Nothing Then
              drNewPermissionChangeRow("Groups/Users") = spGroupNew.Name
            Else
              drNewPermissionChangeRow("Groups/Users") = If(spUser Is Nothing, "", spUser.Name)
            End If
            drNewPermissionChangeRow("Group/Users ID") = Convert.ToInt32(strGroupUserID)
            drNewPermissionChangeRow("Event") = dtPermissionChangesInfo(2)
            ' Example: OldRoles "5, 7" splits into "5" and " 7", each resolved to its role
            ' definition name and joined with commas, say "Read,Edit". An empty value splits into
            ' one empty piece that is skipped, giving "". An ID with no role definition throws and
            ' ends the method.
            Dim strOldPermissionDetails As String = CStr(dtPermissionChangesInfo(5))
            Dim strOldpermissionArray() As String = strOldPermissionDetails.Split(","c)
            Dim spRoleDefinition As SPRoleDefinition = Nothing
            Dim strOldPermission As String = ""
            If strOldpermissionArray.Count > 0 Then
              For Each strOldPermissionID As String In strOldpermissionArray
                If strOldPermissionID <> "" Then
                  spRoleDefinition = spWebParam.RoleDefinitions.GetById(CInt(strOldPermissionID))
                  If strOldPermission = "" Then
                    strOldPermission = spRoleDefinition.Name
                  Else
                    strOldPermission = strOldPermission & "," & spRoleDefinition.Name
                  End If
                End If
              Next
            End If
            drNewPermissionChangeRow("Old Permission") = strOldPermission
            ' Same conversion as above, applied to the staged Roles of this row.
            Dim strPermissionDetails As String = CStr(dtPermissionChangesInfo(4))
            Dim strPermissionArray() As String = strPermissionDetails.Split(","c)
            spRoleDefinition = Nothing
            Dim strPermission As String = ""
            If strPermissionArray.Count > 0 Then
              For Each strPermissionID As String In strPermissionArray
                If strPermissionID <> "" Then
                  spRoleDefinition = spWebParam.RoleDefinitions.GetById(CInt(strPermissionID))
                  If strPermission = "" Then
                    strPermission = spRoleDefinition.Name
                  Else
                    strPermission = strPermission & "," & spRoleDefinition.Name
                  End If
                End If
              Next
            End If
            drNewPermissionChangeRow("New Permission") = strPermission
            Dim strUserId As String = CStr(dtPermissionChangesInfo(6))
            ' The acting user is resolved among the site collection's users by the audit entry's user id.
            drNewPermissionChangeRow("Performed By") = spWebParam.SiteUsers.GetByID(Convert.ToInt32(strUserId)).Name
            ' The one row object is reused: all seven columns are set on each pass, then it is
            ' added, saved through the adapter and cleared, so the report table never holds more
            ' than one row and each row is saved before the next is built.
            Me._reportTable.Rows.Add(drNewPermissionChangeRow)
            Me._reportAdapter.Update(Me._reportTable)
            Me._reportTable.Rows.Clear()
          Next
        End If
      End If
    Catch ex As Exception
      ' Only the message is logged; report rows already saved and the staged rows stay in the
      ' database.
      ErrorLog.ActiveErrorLogWriter.WriteToLog( _
             "SiteReportCategory", _
             "WriteSiteAuditPermissionChangesInfoIntoDB()", _
             ex.Message)
    End Try
  End Sub

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Collects the group creation and permission binding changes of a site
  ''' from its audit log.
  ''' </summary>
  ''' <param name="spWebParam">The SharePoint site</param>
  ''' -----------------------------------------------------------------------------
  Public Function GetGroupPermissionsInfo(ByVal spWebParam As SPWeb, _
    ByVal dtPermissionChanges As DataTable) As DataTable
    ' A failing statement is skipped and execution continues, so each key step clears Err
    ' beforehand and checks Err.Number afterwards instead of relying on exceptions.
    On Error Resume Next
    Dim spAuditEntryCollPermissionChanges As SPAuditEntryCollection = Nothing
    Dim spAudit As SPAudit = Nothing
    Dim spAuditQuery As SPAuditQuery = Nothing
    Dim strDocURL As String = ""
    If Not spWebParam Is Nothing Then
      ' For a null web or a URL that fails validation, the caller's table comes back unchanged.
      If CommonFunctions2.IsValidUrl(spWebParam.Url, _isScheduledTask, False, Nothing) Then
        Err.Clear()
        spAudit = spWebParam.Audit
        If Err.Number <> 0 Then
          ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
           "GetgroupPermissionsInfo() - Get Audit Info", _
           CStr(Err.Number) & vbTab & Err.Description & vbTab & spWebParam.Url)
        ElseIf Not spAudit Is Nothing Then
          ' The query is scoped to the web's site collection and run through the web's Audit
          ' object.
          spAuditQuery = New SPAuditQuery(spWebParam.Site)
          If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "GetgroupPermissionsInfo() - Get Audit Query ", _
            CStr(Err.Number) & vbTab & Err.Description & vbTab & spWebParam.Url)
          ElseIf Not spAuditQuery Is Nothing Then
            ' Only group creations and role binding updates are collected here; group deletes and
            ' inheritance changes are not.
            spAuditQuery.AddEventRestriction(SPAuditEventType.SecGroupCreate)
            spAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindUpdate)
            If Err.Number <> 0 Then
              ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
              "GetgroupPermissionsInfo() - Assign audit Query filter value", _
               CStr(Err.Number) & vbTab & Err.Description & vbTab & spWebParam.Url)
            Else
              Err.Clear()
              ' With no matching entries, the caller's table is returned unchanged.
              spAuditEntryCollPermissionChanges = spAudit.GetEntries(spAuditQuery)
              If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                "GetgroupPermissionsInfo() - Get Audit entries", _
                CStr(Err.Number) & vbTab & Err.Description & vbTab & spWebParam.Url)
              ElseIf spAuditEntryCollPermissionChanges.Count > 0 Then
                Dim xdPermissionChangeXMLDoc As New Xml.XmlDocument
                xdPermissionChangeXMLDoc.XmlResolver = Nothing
                Dim strOperationType As String = ""
                Dim strPrincipalID As String = ""
                Dim strTitle As String = ""
                Dim liListofAuditEntryPermissionChanges As New List(Of String)
                Dim bIsDateMatches As Boolean = False
                For Each spAuditEntryPermissionChange As SPAuditEntry In spAuditEntryCollPermissionChanges

                  ' The list is reset for each entry and only filled from a row matched by date
                  ' and principal.
                  liListofAuditEntryPermissionChanges.Clear()
                  bIsDateMatches = False
                  If Not spAuditEntryPermissionChange.EventData Is Nothing Then
                    Err.Clear()
                    ' A load error is logged and processing of this entry continues.
                    xdPermissionChangeXMLDoc.LoadXml("<xml>" & spAuditEntryPermissionChange.EventData & "</xml>")
                    If Err.Number <> 0 Then
                      ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                       "GetgroupPermissionsInfo() - Load XML Document", _
                       CStr(Err.Number) & vbTab & Err.Description & vbTab & spWebParam.Url)
                    End If
                    ' Converted to the web's regional time zone so its string form can be compared
                    ' with OccurredDate values stored the same way.
                    Dim dtOccuredPermissionsChanges As DateTime = spWebParam.RegionalSettings.TimeZone.UTCToLocalTime(spAuditEntryPermissionChange.Occurred)
                    Select Case spAuditEntryPermissionChange.Event
                      Case SPAuditEventType.SecGroupCreate
                        strOperationType = "SecGroupCreate"
                        strPrincipalID = ""
                        strTitle = ""
                        strPrincipalID = xdPermissionChangeXMLDoc.ChildNodes(0)("groupid").InnerText
                        strTitle = xdPermissionChangeXMLDoc.ChildNodes(0)("title").InnerText
                        ' One row per group ID: later creation entries for an ID already in the
                        ' table are skipped.
                        Dim drPermissionChangeExists() As DataRow = dtPermissionChanges.Select("GrouporUserID='" & strPrincipalID & "'")
                        If Not drPermissionChangeExists Is Nothing And drPermissionChangeExists.Length > 0 Then
                          Continue For
                        End If
                        Dim drPermissionDetailsNew As DataRow = dtPermissionChanges.NewRow
                        drPermissionDetailsNew("GrouporUserID") = strPrincipalID
                        drPermissionDetailsNew("GroporUserName") = strTitle
                        drPermissionDetailsNew("Permissions") = ""
                        ' Stored as local time through the current culture's ToString; the date
                        ' match for bindings depends on formatting the time identically.
                        drPermissionDetailsNew("OccurredDate") = dtOccuredPermissionsChanges.ToString
                        dtPermissionChanges.Rows.Add(drPermissionDetailsNew)
                        If Not drPermissionDetailsNew Is Nothing Then
                          drPermissionDetailsNew = Nothing
                        End If
                      Case SPAuditEventType.SecRoleBindUpdate
                        strOperationType = "SecRoleBindUpdate"
                        strPrincipalID = ""
                        strTitle = ""

                        ' Groups and users share this ID space, so a binding for a group finds the
                        ' row its creation entry added under groupid.
                        strPrincipalID = xdPermissionChangeXMLDoc.ChildNodes(0)("principalid").InnerText
                        strTitle = CommonFunctions2.GetGroupOrUserName(spWebParam, strPrincipalID)
                        Dim strFinalRole As String = ""
                        Dim strRoleTemp As String = ""
                        Dim spRoleDefinitions As SPRoleDefinitionCollection = spWebParam.RoleDefinitions
                        ' Picks the first role definition whose Id, as text, equals the entry's
                        ' roleid.
                        For Each spRoleDefinition As SPRoleDefinition In spRoleDefinitions
                          If spRoleDefinition.Id.ToString = xdPermissionChangeXMLDoc.ChildNodes(0)("roleid").InnerText Then
                            strRoleTemp = spRoleDefinition.Name
                            strFinalRole = strRoleTemp
                            Exit For
                          End If
                        Next
                        ' For a role ID not among the current definitions, the name comes from
                        ' GetPermissionLevelInfo at the entry's UTC time, or else the raw ID
                        ' string is used, which is how "-1" can reach the check below.
                        If strRoleTemp = "" Then
                          Dim strRoleIDTemp As String = xdPermissionChangeXMLDoc.ChildNodes(0)("roleid").InnerText
                          Dim dtDatatableWSSPermissions As DataTable = GetPermissionLevelInfo(spWebParam, strRoleIDTemp, spAuditEntryPermissionChange.Occurred)
                          Dim rowSecurityGroupRoles() As DataRow = dtDatatableWSSPermissions.Select("PermissionLevelID='" & strRoleIDTemp & "'")
                          If Not rowSecurityGroupRoles Is Nothing And rowSecurityGroupRoles.Length > 0 Then
                            Dim dtRow As DataRow = rowSecurityGroupRoles(0)
                            strFinalRole = CStr(dtRow.Item("PermissionLevel"))
                          Else
                            strFinalRole = strRoleIDTemp
                          End If
                        End If
                        ' Only bindings without a document location can match a row; list and item
                        ' bindings leave the table unchanged.
                        strDocURL = spAuditEntryPermissionChange.DocLocation
                        If strDocURL = "" Then
                          ' A match needs both the same principal and the same formatted local
                          ' time: a binding logged in the same second as the group's creation
                          ' matches, and one logged a second later is ignored.
                          Dim drPermissionChangeExists() As DataRow = dtPermissionChanges.Select("OccurredDate='" & dtOccuredPermissionsChanges.ToString & "' AND GrouporUserID='" & strPrincipalID & "'")
                          If Not drPermissionChangeExists Is Nothing And drPermissionChangeExists.Length > 0 Then
                            bIsDateMatches = True
                            Dim drPermissionChange As DataRow = drPermissionChangeExists(0)
                            Dim strPermissionChange As String = CStr(drPermissionChange.Item("Permissions"))
                            Dim strPermissions() As String = strPermissionChange.Split(","c)
                            liListofAuditEntryPermissionChanges.Clear()
                            Dim intLoopCounter As Integer
                            For intLoopCounter = 0 To strPermissions.Length - 1
                              If strPermissions(intLoopCounter) <> "" Then
                                liListofAuditEntryPermissionChanges.Add(strPermissions(intLoopCounter))
                              End If
                            Next
                          End If
                        End If
                        ' On a match, the list holds the matched row's permission names and the
                        ' change rebuilds that row's Permissions string.
                        If bIsDateMatches Then
                          ' Any operation other than "ensure added" is handled as a removal.
                          If xdPermissionChangeXMLDoc.ChildNodes(0)("operation").InnerText = "ensure added" Then
                            ' Names are appended without a duplicate check; adding "Edit" to
                            ' "Read" gives "Read,Edit".
                            liListofAuditEntryPermissionChanges.Add(strFinalRole)
                            ' The result goes to the first row for this principal, which is
                            ' the row matched by date and principal above.
                            Dim drPermissionChangeExists() As DataRow = dtPermissionChanges.Select("GrouporUserID='" & strPrincipalID & "'")
                            If Not drPermissionChangeExists Is Nothing And drPermissionChangeExists.Length > 0 Then
                              Dim drPermissionChange As DataRow = drPermissionChangeExists(0)
                              Dim strPermissionsList As String = ""
                              Dim strItem As String
                              For Each strItem In liListofAuditEntryPermissionChanges
                                strPermissionsList = strPermissionsList & strItem & ","
                              Next
                              If strPermissionsList Is Nothing = False Then
                                ' Strips the trailing comma, e.g. "Read,Edit," becomes
                                ' "Read,Edit". For an empty list Remove(-1) raises an error that
                                ' On Error Resume Next passes over, leaving "".
                                strPermissionsList = strPermissionsList.Remove(strPermissionsList.Length - 1)
                              End If
                              drPermissionChange.Item("GrouporUserID") = drPermissionChange.Item("GrouporUserID")
                              drPermissionChange.Item("GroporUserName") = drPermissionChange.Item("GroporUserName")
                              drPermissionChange.Item("OccurredDate") = drPermissionChange.Item("OccurredDate")
                              drPermissionChange.Item("Permissions") = strPermissionsList
                              dtPermissionChanges.Rows.Add(drPermissionChange)
                            End If
                          Else
                            ' A role resolved to "-1" empties the whole list; any other name is
                            ' removed by List.Remove, which drops only its first occurrence and
                            ' does nothing if the name is absent.
                            If strFinalRole = "-1" Then
                              liListofAuditEntryPermissionChanges.Clear()
                            Else
                              ' Example: "Read,Edit" with "Read" removed is rewritten as "Edit".
                              liListofAuditEntryPermissionChanges.Remove(strFinalRole)
                            End If
                            Dim drPermissionChangeExists() As DataRow = dtPermissionChanges.Select("GrouporUserID='" & strPrincipalID & "'")
                            If Not drPermissionChangeExists Is Nothing And drPermissionChangeExists.Length > 0 Then
                              Dim drPermissionChange As DataRow = drPermissionChangeExists(0)
                              Dim strPermissionsList As String = ""
                              Dim strItem As String
                              For Each strItem In liListofAuditEntryPermissionChanges
                                strPermissionsList = strPermissionsList & strItem & ","
                              Next
                              If strPermissionsList Is Nothing = False Then
                                strPermissionsList = strPermissionsList.Remove(strPermissionsList.Length - 1)
                              End If
                              drPermissionChange.Item("GrouporUserID") = drPermissionChange.Item("GrouporUserID")
                              drPermissionChange.Item("GroporUserName") = drPermissionChange.Item("GroporUserName")
                              drPermissionChange.Item("OccurredDate") = drPermissionChange.Item("OccurredDate")
                              drPermissionChange.Item("Permissions") = strPermissionsList
                              dtPermissionChanges.Rows.Add(drPermissionChange)
                            End If
                          End If
                        End If
                    End Select
                  End If
                Next
                liListofAuditEntryPermissionChanges = Nothing
              End If
            End If
          Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
            "GetgroupPermissionsInfo() - Audit Query is nothing", _
            CStr(Err.Number) & vbTab & Err.Description & vbTab & spWebParam.Url)
          End If
        Else
          ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
          "GetgroupPermissionsInfo() - Audit Info is nothing", _
          CStr(Err.Number) & vbTab & Err.Description & vbTab & spWebParam.Url)
        End If
      End If
    End If
    ' The caller's table is modified in place and returned; it is unchanged when any stage before
    ' the entry loop failed.
    Return dtPermissionChanges
  End Function
End Class
