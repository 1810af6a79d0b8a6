' Reads SharePoint audit entries about group creation and deletion and role-binding changes for a
' site, and turns them into report rows that show who changed which permissions and when.
' WritePermissionChangesToDb walks a supplied audit entry collection and builds one row per entry
' from the XML event data. For role-binding entries it works out the principal's permission set
' before and after the change, then writes each row to the database through the class-level table
' and adapter. GetGroupPermissionsInfo queries the web's audit log itself for group-create and
' role-binding-update events and folds them into a caller-supplied DataTable keyed by
' GrouporUserID. The name-lookup helpers return an empty string on failure and log the error, so
' one unresolved ID does not stop the report.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports System.Xml
Imports Pelvera.Office.Application

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region "Class Level Variables"

#End Region

#Region "Audit permissions change details Retrieval (Group permissions change event)"

    ''' <summary>
    ''' This function is used to write the site permissions audit info into DB
    ''' </summary>
    Public Sub WritePermissionChangesToDb(ByVal web As SPWeb, ByVal auditEntryCollection As SPAuditEntryCollection)
        ' An exception anywhere in the loop ends processing of the remaining entries. It is logged
        ' by the handler at the end, and the method returns normally; rows already pushed through
        ' the adapter stay written.
        Try
            Dim otemp As New System.Xml.XmlDocument
            Dim m_auditEntry As SPAuditEntry
            Dim docLocation As String = ""
            Dim EventId As String = ""
            Dim LevelType As String = ""
            Dim flag As Integer
            Dim sEventOccurredDate As String
            Dim otemprootElem As System.Xml.XmlElement
            Dim setName As String
            Dim OldsettingValue As Integer
            Dim OldactUserID As Integer
            ' The Old* variables hold the principal, location, time and acting user of the last
            ' role-binding entry that triggered a PermissionAuditor query. RemoveOldPermissions is
            ' the running list of role IDs for that principal and carries over between entries.
            Dim OldsEventOccurredDate As DateTime = DateTime.MinValue
            Dim OldlistItemId As String = String.Empty
            Dim bset As Boolean = False
            Dim RemoveOldPermissions As New List(Of Integer)

            ' A missing web or collection writes nothing and raises no error.
            If web Is Nothing Then
                Exit Sub
            End If
            If auditEntryCollection Is Nothing Then
                Exit Sub
            End If

            Dim m_data As System.Data.DataRow
            Dim nRoleDefId As Integer
            Dim permissionName As String

            Dim Privilege1 As String
            Dim Privileges As List(Of String)
            Dim oldPrivilege As String
            Dim CPrivileges As List(Of String)
            Dim mynaz As PermissionAuditor

            For Each m_auditEntry In auditEntryCollection
                ' Cancellation is checked once per entry, so rows already sent to the database for
                ' earlier entries remain.
                If IsCancellationRequested() Then
                    Exit Sub
                End If
                Dim eventPrivledged As Boolean = False
                If Not m_auditEntry.EventData Is Nothing Then
                    ' EventData is an XML fragment, so it is wrapped in a single <xml> root before
                    ' parsing. GetXmlValue then finds values by child element name under that
                    ' root. Entries without EventData produce no row at all.
                    otemp.LoadXml(String.Format("<xml>{0}</xml>", m_auditEntry.EventData))
                    otemprootElem = otemp.FirstChild
                    m_data = _reportTable.NewRow

                    docLocation = m_auditEntry.DocLocation
                    ' An empty DocLocation means the change applied to the site itself, so the
                    ' target URL is used alone. Otherwise the relative location is appended
                    ' directly, with no separator added.
                    If docLocation = "" Then
                        m_data("Audit URL") = _targetUrl
                    Else
                        m_data("Audit URL") = Me._targetUrl & m_auditEntry.DocLocation
                    End If

                    ' Audit times are converted from UTC to the web's regional time zone before
                    ' they are stored in the row.
                    m_data("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(m_auditEntry.Occurred)

                    m_data("Performed By") = GetUserName(web, m_auditEntry.UserId)
                    ' Only these five event types get an Event label. A role-binding update whose
                    ' operation is neither "ensure added" nor "ensure removed" leaves Event unset,
                    ' and so does any other event type.
                    Select Case (m_auditEntry.Event)
                        Case SPAuditEventType.SecGroupCreate
                            m_data("Event") = "Create Group"
                        Case SPAuditEventType.SecGroupDelete
                            m_data("Event") = "Delete Group"
                        Case SPAuditEventType.SecRoleBindUpdate
                            LevelType = GetXmlValue(otemprootElem, "operation")
                            If LevelType = "ensure added" Then
                                m_data("Event") = "Add Permission"
                            ElseIf LevelType = "ensure removed" Then
                                m_data("Event") = "Remove Permission"
                            End If
                        Case SPAuditEventType.SecRoleBindInherit
                            m_data("Event") = "Inherit parent permissions"
                        Case SPAuditEventType.SecRoleBindBreakInherit
                            m_data("Event") = "Assign unique permissions"
                    End Select

                    ' Inherit and break-inheritance entries get only URL, time, performer and
                    ' label. Group create and delete entries also record the group ID. Every other
                    ' event type goes through the role-binding branch, which computes old and new
                    ' permissions.
                    If (m_auditEntry.Event <> SPAuditEventType.SecRoleBindInherit) And (m_auditEntry.Event <> SPAuditEventType.SecRoleBindBreakInherit) Then
                        If (m_auditEntry.Event = SPAuditEventType.SecGroupCreate) Or (m_auditEntry.Event = SPAuditEventType.SecGroupDelete) Then

                            If Not otemprootElem Is Nothing Then
                                sEventOccurredDate = GetXmlValue(otemprootElem, "groupid")
                                ' The group columns are filled only when groupid parses as an
                                ' integer. Otherwise they stay empty but the row is still written.
                                bset = Integer.TryParse(sEventOccurredDate, flag)
                                If bset Then
                                    m_data("Groups/Users") = GetPrincipalName(web, flag)
                                    m_data("Group/Users ID") = flag
                                End If
                            End If

                        Else
                            If Not otemprootElem Is Nothing Then
                                setName = GetXmlValue(otemprootElem, "principalid")

                                ' The principal name and ID columns are filled only when
                                ' principalid parses successfully.
                                bset = Integer.TryParse(setName, flag)
                                setName = flag.ToString()
                                If bset Then
                                    m_data("Groups/Users") = GetPrincipalName(web, CInt(setName))
                                    m_data("Group/Users ID") = setName
                                End If
                                ' If principal, location, time and acting user all match the last
                                ' queried entry, the entries are treated as one operation and
                                ' PermissionAuditor is not asked again. RemoveOldPermissions then
                                ' already includes the previous entry's change. Example: the first
                                ' entry finds roles {3} and adds role 5, giving old "3" and new
                                ' "3,5". A second matching entry that adds 7 shows old "3,5" and
                                ' new "3,5,7" (names where resolvable).
                                If setName = OldsettingValue AndAlso m_auditEntry.DocLocation = OldlistItemId AndAlso m_auditEntry.Occurred = OldsEventOccurredDate AndAlso m_auditEntry.UserId = OldactUserID Then
                                    Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionsChangeAuditInfoIntoDB", "Old permission manipulation optimized", setName, OldlistItemId, OldsEventOccurredDate, OldactUserID)
                                Else
                                    ' For a new operation, the key is remembered and
                                    ' PermissionAuditor supplies the role IDs the principal held
                                    ' at the entry's time. The returned list replaces the working
                                    ' set.
                                    OldsettingValue = CInt(setName)
                                    OldlistItemId = m_auditEntry.DocLocation
                                    OldsEventOccurredDate = m_auditEntry.Occurred
                                    OldactUserID = m_auditEntry.UserId
                                    mynaz = New PermissionAuditor(web, CInt(setName))
                                    RemoveOldPermissions = mynaz.GetLastPermissionOn(m_auditEntry.Occurred)
                                End If
                                ' Old Permission is built before this entry's change is applied. A
                                ' HashSet removes repeated role IDs, and each ID is resolved to
                                ' its name, falling back to the numeric ID when lookup returns
                                ' empty. Distinct removes repeated names before they are joined
                                ' with ", ". The column stays empty when there were no prior
                                ' roles.
                                If RemoveOldPermissions.Count > 0 Then
                                    Dim oldRoleIds As HashSet(Of Integer) = New HashSet(Of Integer)(RemoveOldPermissions)
                                    CPrivileges = New List(Of String)

                                    For Each kRoleId As Integer In oldRoleIds
                                        oldPrivilege = GetRoleNames(web, kRoleId.ToString())
                                        If Not oldPrivilege Is Nothing And Not (oldPrivilege = "") Then
                                            CPrivileges.Add(oldPrivilege)
                                        Else
                                            CPrivileges.Add(kRoleId.ToString())
                                        End If
                                    Next
                                    m_data("Old Permission") = String.Join(", ", CPrivileges.Distinct.ToArray)
                                End If


                                ' Convert.ToInt32 throws on a missing or non-numeric roleid. That
                                ' exception is caught by the outer handler, which ends the whole
                                ' loop.
                                nRoleDefId = Convert.ToInt32(GetXmlValue(otemprootElem, "roleid"))

                                permissionName = ""
                                ' The role definition may no longer exist, so the lookup failure
                                ' is caught and the numeric ID is shown instead.
                                Try
                                    permissionName = web.RoleDefinitions.GetById(nRoleDefId).Name
                                Catch ex As Exception
                                    permissionName = nRoleDefId.ToString()
                                End Try
                                m_data("Changes in Permission") = permissionName

                                ' The change is applied to the working set, which later matching
                                ' entries reuse. Add may create a duplicate ID, which the HashSet
                                ' below collapses. List.Remove drops only the first occurrence of
                                ' the ID.
                                If m_data("Event").ToString() = "Add Permission" Then
                                    RemoveOldPermissions.Add(nRoleDefId)
                                ElseIf m_data("Event").ToString() = "Remove Permission" Then
                                    RemoveOldPermissions.Remove(nRoleDefId)
                                End If

                                ' New Permission is built the same way as Old Permission, from the
                                ' set after the change. It stays empty when the change leaves no
                                ' roles.
                                If RemoveOldPermissions.Count > 0 Then
                                    Dim newRoleIds As HashSet(Of Integer) = New HashSet(Of Integer)(RemoveOldPermissions)
                                    Privileges = New List(Of String)

                                    For Each kRoleId As Integer In newRoleIds
                                        Privilege1 = GetRoleNames(web, kRoleId.ToString())
                                        If Not Privilege1 Is Nothing And Not (Privilege1 = "") Then
                                            Privileges.Add(Privilege1)
                                        Else
                                            Privileges.Add(kRoleId.ToString())
                                        End If
                                    Next
                                    m_data("New Permission") = String.Join(", ", Privileges.Distinct.ToArray)
                                End If
                            End If


                        End If
                    End If
                    ' Each row is flushed through the adapter immediately, and the table is then
                    ' cleared. _reportTable therefore holds at most one row at a time, and earlier
                    ' rows survive a later failure.
                    _reportTable.Rows.Add(m_data)
                    If Not m_data Is Nothing Then
                        m_data = Nothing
                    End If

                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    ' eventPrivledged is declared inside the loop and starts as False on each
                    ' pass, so the status message is posted for every entry that has event data.
                    If Not eventPrivledged Then
                        Me.UpdateStatus("Retrieving permission changed audit details in '" & web.Title & "'", 0)
                        eventPrivledged = True
                    End If
                End If
            Next

        Catch ex As Exception
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteAuditPermissionChangesInfoIntoDB()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' This function will return the role name for the given role ID
    ''' </summary>
    Private Function GetRoleNames(ByVal web As SPWeb, ByVal strRoleID As String) As String
        ' Returns the role name for a numeric ID. A non-numeric ID, a lookup exception or a
        ' missing definition all yield an empty string, which callers replace with the numeric ID.
        ' Only the exception case is logged.
        Dim setID As Int32 = 0
        Try
            If Int32.TryParse(strRoleID, setID) Then
                Dim oRole As SPRoleDefinition = web.RoleDefinitions.GetById(setID)
                If Not oRole Is Nothing Then
                    Return oRole.Name
                End If
            End If
        Catch ex As Exception
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "GetRoleNames", "Unable to find out the role definition", setID, ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' This function will return the group name for the given ID
    ''' </summary>
    Private Function GetPrincipalName(ByVal web As SPWeb, ByVal groupID As Integer) As String
        ' The site groups are tried first, so a group with this ID wins over a user with the same
        ' ID. If both lookups throw, only the second error is logged and an empty string is
        ' returned.
        Dim sVar As String = String.Empty
        Try
            sVar = web.SiteGroups.GetByID(groupID).Name
        Catch
            Try
                sVar = web.AllUsers.GetByID(groupID).Name
            Catch ex As Exception
                Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetPrincipalName", groupID, ex.Message)
            End Try
        End Try
        Return sVar
    End Function

    ''' <summary>
    ''' This function will return the user name
    ''' </summary>
    Private Function GetUserName(ByVal web As SPWeb, ByVal userID As Integer) As String
        ' A user that cannot be found gives an empty Performed By value instead of aborting the
        ' entry.
        Dim userNames As String = String.Empty
        Try
            userNames = web.AllUsers.GetByID(userID).Name
        Catch ex As Exception
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetUserName", userID, ex.Message)
        End Try
        Return userNames
    End Function

    ''' <summary>
    ''' This function will return the audit data for group setting manipulation
    ''' </summary>
    Private Function GetXmlValue(ByVal otemprootElem As System.Xml.XmlElement, ByVal nodeSchemaName As String) As String
        ' The XmlElement indexer returns the first child element with that name. A missing element
        ' yields an empty string instead of Nothing, so callers can parse without checking for
        ' Nothing.
        If (Not otemprootElem(nodeSchemaName) Is Nothing) Then
            Return otemprootElem(nodeSchemaName).InnerText
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Retrieve the group permissions info
    ''' </summary>
    Public Function GetGroupPermissionsInfo(ByVal web As SPWeb, ByVal dtReportData As DataTable) As DataTable
        ' With On Error Resume Next, a failing statement is skipped and execution continues. The
        ' Err.Number checks after the setup calls decide whether to jump to errHand, which returns
        ' the table as built so far. Failures inside the loop are skipped silently unless checked.
        On Error Resume Next
        Dim oAuditEntryColl As SPAuditEntryCollection
        Dim iEventType As SPAuditEventType
        Dim oSPAudit As SPAudit = Nothing
        Dim oAuditEntry As SPAuditEntry
        Dim strEventType As String
        Dim otempRootElem As XmlElement
        Dim grporUsrID As String = ""
        Dim grporUsrName As String = ""
        Dim occurredDate As DateTime
        Dim m_newDataRow As DataRow
        Dim m_oDataRow() As DataRow
        Dim m_oData As DataRow
        Dim permis As String
        Dim nHasNoPermission As Integer
        oAuditEntryColl = Nothing
        iEventType = Nothing
        Dim oQuery As SPAuditQuery = Nothing

        If web Is Nothing Then Return dtReportData
        ' Webs rejected by IsValidUrl, which takes the hidden-site setting, are returned with the
        ' table unchanged.
        If Not CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then Return dtReportData


        ' Err is cleared so that an earlier error does not trip the check after reading web.Audit.
        Err.Clear()
        oSPAudit = web.Audit
        If Err.Number <> 0 Then
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetgroupPermissionsInfo() - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            GoTo errHand
        ElseIf oSPAudit Is Nothing Then
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetgroupPermissionsInfo() - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            GoTo errHand
        End If

        ' The query is built on the web's site collection and restricted below to group creation
        ' and role-binding updates. Those are the only two cases the loop handles.
        oQuery = New SPAuditQuery(web.Site)
        If Err.Number <> 0 Then
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetgroupPermissionsInfo() - Get Audit Query ", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            GoTo errHand
        ElseIf oQuery Is Nothing Then
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetgroupPermissionsInfo() - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            GoTo errHand
        End If

        oQuery.AddEventRestriction(SPAuditEventType.SecGroupCreate)
        oQuery.AddEventRestriction(SPAuditEventType.SecRoleBindUpdate)

        If Err.Number <> 0 Then
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetgroupPermissionsInfo() - Assign audit Query filter value", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            GoTo errHand
        End If

        Err.Clear()
        ' Err is cleared again so the check reflects only the GetEntries call.
        oAuditEntryColl = oSPAudit.GetEntries(oQuery)
        If Err.Number <> 0 Then
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetgroupPermissionsInfo() - Get Audit entries", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            GoTo errHand
        End If

        If oAuditEntryColl.Count > 0 Then
            Dim auditXmldoc As New XmlDocument
            Dim strLocation As String = ""
            strEventType = ""
            grporUsrID = ""
            grporUsrName = ""
            Dim strRoleDefsList As New List(Of String)
            Dim isrow As Boolean = False

            ' strRoleDefsList holds the permission names of the row being updated and is emptied
            ' at the start of each entry. isrow records whether an existing row was matched.
            For Each oAuditEntry In oAuditEntryColl
                strRoleDefsList.Clear()
                isrow = False
                If Not oAuditEntry.EventData Is Nothing Then
                    Err.Clear()
                    ' The event data is wrapped in an <xml> root as in WritePermissionChangesToDb.
                    ' A parse error is logged, but the entry is still processed.
                    auditXmldoc.LoadXml("<xml>" & oAuditEntry.EventData & "</xml>")
                    If Err.Number <> 0 Then
                        Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetgroupPermissionsInfo() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If

                    occurredDate = web.RegionalSettings.TimeZone.UTCToLocalTime(oAuditEntry.Occurred)
                    Select Case (oAuditEntry.Event)
                        Case SPAuditEventType.SecGroupCreate
                            strEventType = "SecGroupCreate"
                            grporUsrID = ""
                            grporUsrName = ""
                            ' Group ID and title come from the event data. If a row with that
                            ' GrouporUserID already exists, the entry is skipped through NextLoop,
                            ' so each group appears once and starts with empty Permissions. If an
                            ' element is missing, its assignment fails and is skipped, leaving the
                            ' empty value set just above.
                            grporUsrID = auditXmldoc.ChildNodes(0).Item("groupid").InnerText
                            grporUsrName = auditXmldoc.ChildNodes(0).Item("title").InnerText
                            m_oDataRow = dtReportData.Select("GrouporUserID='" & grporUsrID & "'")
                            If Not m_oDataRow Is Nothing And m_oDataRow.Length > 0 Then
                                GoTo NextLoop
                            End If
                            m_newDataRow = dtReportData.NewRow
                            m_newDataRow("GrouporUserID") = grporUsrID
                            m_newDataRow("GroporUserName") = grporUsrName
                            m_newDataRow("Permissions") = ""
                            m_newDataRow("OccurredDate") = occurredDate.ToString
                            dtReportData.Rows.Add(m_newDataRow)
                            If Not m_newDataRow Is Nothing Then
                                m_newDataRow = Nothing
                            End If

                        Case SPAuditEventType.SecRoleBindUpdate
                            strEventType = "SecRoleBindUpdate"
                            grporUsrID = ""
                            grporUsrName = ""
                            grporUsrID = auditXmldoc.ChildNodes(0).Item("principalid").InnerText
                            grporUsrName = CommonFunctions2.GetGroupOrUserName(web, grporUsrID)
                            Dim roledef1 As String = ""
                            Dim roledef2 As String = ""
                            Dim roleDefinition As SPRoleDefinition
                            ' The role is found by scanning the current role definitions and
                            ' comparing each ID's text with the roleid text. The first match
                            ' supplies the name.
                            Dim roleDefCol As SPRoleDefinitionCollection = web.RoleDefinitions
                            For Each roleDefinition In roleDefCol
                                Dim roleID As Integer = roleDefinition.Id
                                If roleID.ToString() = auditXmldoc.ChildNodes(0).Item("roleid").InnerText Then
                                    roledef2 = roleDefinition.Name.ToString()
                                    roledef1 = roledef2
                                    Exit For
                                End If
                            Next
                            ' When roleid matches no current definition, GetPermissionLevelInfo is
                            ' asked for levels as of the entry's time. Its PermissionLevel column
                            ' gives the name when a matching PermissionLevelID row exists;
                            ' otherwise the raw role ID is used.
                            If roledef2 = "" Then
                                Dim policyRoleID As String = auditXmldoc.ChildNodes(0).Item("roleid").InnerText
                                Dim pDefs As DataTable = GetPermissionLevelInfo(web, policyRoleID, oAuditEntry.Occurred)
                                Dim pDefnRow() As DataRow = pDefs.Select("PermissionLevelID='" & policyRoleID & "'")
                                If Not pDefnRow Is Nothing And pDefnRow.Length > 0 Then
                                    Dim rowDef As DataRow = pDefnRow(0)
                                    roledef1 = CType(rowDef("PermissionLevel"), String)
                                Else
                                    roledef1 = policyRoleID
                                End If
                            End If

                            ' Only site-level entries, with an empty DocLocation, are matched to
                            ' an existing row. The match compares OccurredDate text with this
                            ' entry's converted local time, so a binding recorded at the same
                            ' moment as a group creation joins that group's row. The stored
                            ' Permissions text is split on commas, and empty pieces are skipped:
                            ' an empty field yields one empty piece and so an empty list.
                            strLocation = oAuditEntry.DocLocation
                            If strLocation = "" Then
                                m_oDataRow = dtReportData.Select("OccurredDate='" & occurredDate.ToString & "'")
                                If Not m_oDataRow Is Nothing And m_oDataRow.Length > 0 Then
                                    isrow = True
                                    m_oData = m_oDataRow(0)
                                    permis = CType(m_oData("Permissions"), String)
                                    Dim arPermis() As String = permis.Split(CChar(","))
                                    strRoleDefsList.Clear()
                                    For nHasNoPermission = 0 To arPermis.Length - 1 Step 1
                                        If Not arPermis(nHasNoPermission) = "" Then
                                            strRoleDefsList.Add(arPermis(nHasNoPermission))
                                        End If
                                    Next
                                End If
                            End If

                            ' Entries that matched no row leave the table unchanged.
                            If isrow = True Then
                                ' "ensure added" appends the role name. The list is then written
                                ' into the row whose GrouporUserID is this principal. Example:
                                ' Permissions "Read" plus an added "Contribute" becomes
                                ' "Read,Contribute".
                                If auditXmldoc.ChildNodes(0).Item("operation").InnerText = "ensure added" Then
                                    strRoleDefsList.Add(roledef1)
                                    m_oDataRow = dtReportData.Select("GrouporUserID='" & grporUsrID & "'")
                                    If Not m_oDataRow Is Nothing And m_oDataRow.Length > 0 Then
                                        m_oData = m_oDataRow(0)
                                        permis = ""
                                        ' Names are joined with a trailing comma, and the last
                                        ' character is then removed to drop it.
                                        For Each strName As String In strRoleDefsList
                                            permis = permis & strName & ","
                                        Next
                                        If Not permis Is Nothing Then
                                            permis = permis.Remove(permis.Length - 1)
                                        End If
                                        m_oData("GrouporUserID") = m_oData("GrouporUserID")
                                        m_oData("GroporUserName") = m_oData("GroporUserName")
                                        m_oData("OccurredDate") = m_oData("OccurredDate")
                                        m_oData("Permissions") = permis
                                        dtReportData.Rows.Add(m_oData)
                                    End If

                                Else

                                    ' Any other operation removes the named role from the list. A
                                    ' role value of "-1" clears the whole list instead, so
                                    ' Permissions becomes empty. Example: "Read,Contribute" with
                                    ' "Read" removed becomes "Contribute".
                                    If Not roledef1 = "-1" Then
                                        strRoleDefsList.Remove(roledef1)
                                    Else
                                        strRoleDefsList.Clear()
                                    End If

                                    m_oDataRow = dtReportData.Select("GrouporUserID='" & grporUsrID & "'")
                                    If Not m_oDataRow Is Nothing And m_oDataRow.Length > 0 Then
                                        m_oData = m_oDataRow(0)
                                        permis = ""
                                        For Each strName As String In strRoleDefsList
                                            permis = permis & strName & ","
                                        Next
                                        If Not permis Is Nothing Then
                                            permis = permis.Remove(permis.Length - 1)
                                        End If
                                        m_oData("GrouporUserID") = m_oData("GrouporUserID")
                                        m_oData("GroporUserName") = m_oData("GroporUserName")
                                        m_oData("OccurredDate") = m_oData("OccurredDate")
                                        m_oData("Permissions") = permis
                                        dtReportData.Rows.Add(m_oData)
                                    End If
                                End If


                            End If
                    End Select
                End If
' Target of the duplicate-group skip, so that entry adds no row.
NextLoop:
            Next
            strRoleDefsList = Nothing
        End If
' All early exits land here, and the returned table holds whatever rows were added before the
' failure.
errHand:
        Return dtReportData
    End Function

#End Region

End Class
