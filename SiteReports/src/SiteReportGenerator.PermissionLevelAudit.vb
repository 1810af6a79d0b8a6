' Writes SharePoint audit entries for one web into the report table, one row per entry. It covers
' permission-inheritance events and permission-level (role definition) create, modify, delete and
' break-inheritance events. Each entry's EventData fragment is wrapped in a root element and
' parsed as XML to read its url, id, name and perm values. Rows are added to _reportTable and
' saved through _reportAdapter one at a time, so both must already be set up with the named
' columns. For permission-level changes, a per-call lookup table tracks the last base permissions
' seen for each level ID; when none has been seen, GetPermissionLevelInfo searches the site's
' audit log up to the entry's time.
Imports Microsoft.SharePoint
Imports System.Xml
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

#Region " Private Variables "

#End Region

#Region "Audit"

    ''' <summary>
    ''' Retriving permission inheritance changed info
    ''' </summary>
    ''' <param name="web">SPWeb type argument</param>
    ''' <param name="auditCollection">SPAuditEntrycollection type argument</param>
    Public Sub WriteInheritanceChangedAuditInfo(ByVal web As SPWeb, ByVal auditCollection As SPAuditEntryCollection)

        ' With On Error Resume Next a failing statement is skipped and execution carries on, while
        ' Err keeps the last error. That is why Err.Clear runs before each step whose outcome is
        ' checked and logged. A skipped assignment leaves its target unchanged, so a row can be
        ' written with some columns left empty.
        On Error Resume Next

        Dim auditEntry As SPAuditEntry

        Dim xmlAuditEntry As XmlDocument = New XmlDocument()

        Dim row As DataRow

        Dim performedBy As String

        Dim spUsers As SPUserCollection

        Err.Clear()
        ' The site's user collection is read once and reused for every entry, so each audit UserId
        ' can be turned into a name through CommonFunctions2.GetUserByID2.
        spUsers = web.SiteUsers

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionInheritanceChangedAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        End If

        If web IsNot Nothing Then

            If Not String.IsNullOrEmpty(_marqueeText) Then
                ' Make progress bar in continues progress
                MarqueeRunner.OnTaskRunnerMarquee(False)
            End If

            ' No event-type check is made here, so each entry that has EventData becomes a row.
            For Each auditEntry In auditCollection

                ' Cancellation is checked before each entry; rows already saved through the
                ' adapter stay written when the method exits early.
                If IsCancellationPending() Then
                    Exit Sub
                End If

                RefreshStatusLabel("Retrieving permission inheritance changed audit details in '" & web.Title & "'", 0)

                If auditEntry.EventData IsNot Nothing Then

                    Err.Clear()
                    ' EventData holds sibling elements with no single root, so it is wrapped in an
                    ' xml element. ChildNodes(0) is then that wrapper, and indexing it by name
                    ' returns its first child element of that name, such as url or id.
                    xmlAuditEntry.LoadXml("<xml>" & auditEntry.EventData & "</xml>")

                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionInheritanceChangedAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If

                    row = _reportTable.NewRow()

                    row("Web URL") = web.Url
                    row("Web Title") = web.Title
                    row("Event Name") = auditEntry.Event.ToString() 'Event Name

                    If xmlAuditEntry IsNot Nothing Then
                        ' When the url element is missing, the indexer returns Nothing and reading
                        ' InnerText fails, so the statement is skipped and the URL column stays
                        ' empty.
                        row("URL") = xmlAuditEntry.ChildNodes(0)("url").InnerText
                    End If

                    Err.Clear()
                    ' Occurred is held in UTC; converting it through the web's regional time zone
                    ' makes the report show the site's local time.
                    row("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionInheritanceChangedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If

                    performedBy = CommonFunctions2.GetUserByID2(spUsers, CStr(auditEntry.UserId))
                    row("Performed By") = performedBy

                    Err.Clear()

                    ' Each row is added, saved through the adapter and then cleared from the
                    ' table. The table therefore never holds more than one pending row, and a
                    ' failed save affects only this entry.
                    _reportTable.Rows.Add(row)

                    If row IsNot Nothing Then
                        row = Nothing
                    End If

                    _reportAdapter.Update(_reportTable)

                    _reportTable.Rows.Clear()

                    ' Err here reflects only the add, save and clear steps, because it was cleared
                    ' just before them; the user lookup above runs before that Err.Clear.
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionInheritanceChangedAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If

                End If


            Next

        End If

    End Sub

    ''' <summary>
    ''' Retriving permission level changes info
    ''' </summary>
    ''' <param name="web">SPWeb type argument</param>
    ''' <param name="auditCollection">SPAuditEntrycollection type argument</param>
    Public Sub WritePermissionLevelAuditInfo(ByVal web As SPWeb, ByVal auditCollection As SPAuditEntryCollection)

        On Error Resume Next

        Dim auditEntry As SPAuditEntry
        Dim permissionLevelId As String
        Dim percentage As Boolean
        Dim permissionLevel As String


        Dim xmlAuditEntry As XmlDocument = New XmlDocument()

        permissionLevelId = ""

        Dim roleDefinition As SPRoleDefinition

        ' tempAuditID maps a permission level ID to the base permissions and name stored by the
        ' latest earlier entry in this call's collection order. A later entry for the same ID
        ' shows that stored value as its old permissions; e.g. Create with perm A, then Modify
        ' with perm B, gives the Modify row Old = A and New = B.
        Dim tempAuditID As DataTable = New DataTable()

        Dim dr As DataRow()

        tempAuditID.Columns.Add("PermissionLevelID")
        tempAuditID.Columns.Add("OldBasePermissions")
        tempAuditID.Columns.Add("PermissionLevel")

        Dim row As DataRow

        Dim performedBy As String

        Dim spUsers As SPUserCollection

        Err.Clear()
        spUsers = web.SiteUsers

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionLevelChangesAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        End If

        ' percentage makes the status label refresh only once per call, after the first row is
        ' saved, instead of once per entry as in the inheritance method.
        percentage = False

        If web IsNot Nothing Then

            For Each auditEntry In auditCollection

                If IsCancellationPending() Then
                    Exit Sub
                End If

                If auditEntry.EventData IsNot Nothing Then

                    Err.Clear()
                    xmlAuditEntry.LoadXml("<xml>" & auditEntry.EventData & "</xml>")

                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", " WriteSitePermissionLevelChangesAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If

                    row = _reportTable.NewRow()

                    row("Web URL") = web.Url
                    row("Web Title") = web.Title

                    ' Events other than these four leave the Event column unset.
                    Select Case auditEntry.Event
                        Case SPAuditEventType.SecRoleDefCreate
                            row("Event") = "Create"
                        Case SPAuditEventType.SecRoleDefDelete
                            row("Event") = "Delete"
                        Case SPAuditEventType.SecRoleDefModify
                            row("Event") = "Modify"
                        Case SPAuditEventType.SecRoleDefBreakInherit
                            row("Event") = "Inheritance Broken"
                    End Select

                    If xmlAuditEntry IsNot Nothing Then
                        ' permissionLevelId is declared outside the loop. If the id element cannot
                        ' be read, this assignment is skipped and the value from the previous
                        ' entry carries over into the lookup below.
                        permissionLevelId = xmlAuditEntry.ChildNodes(0)("id").InnerText
                        row("Permission Level ID") = permissionLevelId
                    End If

                    ' For an entry without a DocLocation, Audit Location is the web URL without a
                    ' trailing slash, e.g. a Url ending in /sites/a/ is stored ending in /sites/a.
                    Dim webUrl As String = web.Url
                    If webUrl.EndsWith("/") Then
                        webUrl = webUrl.TrimEnd("/"c)
                    End If

                    ' A DocLocation is appended to _targetUrl with exactly one slash between them:
                    ' a target T and a location sites/a give T/sites/a, whether or not T already
                    ' ends in a slash.
                    If auditEntry.DocLocation = "" Then
                        row("Audit Location") = webUrl
                    Else
                        If Not _targetUrl.EndsWith("/") Then
                            row("Audit Location") = _targetUrl & "/" & auditEntry.DocLocation
                        Else
                            row("Audit Location") = _targetUrl & auditEntry.DocLocation
                        End If

                    End If

                    Err.Clear()
                    row("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)

                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", " WriteSitePermissionLevelChangesAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If

                    performedBy = CommonFunctions2.GetUserByID2(spUsers, CStr(auditEntry.UserId))
                    row("Performed By") = performedBy

                    ' The lookup runs before tempAuditID is changed for this entry, so dr holds
                    ' only what earlier entries stored for the same ID.
                    dr = tempAuditID.Select("PermissionLevelID='" & permissionLevelId & "'")

                    ' Create and Modify entries carry name and perm elements and are handled in
                    ' this branch. Break-inheritance rows get blank level columns. Delete and any
                    ' other event fall to the last branch, which takes its values from earlier
                    ' entries or the audit log.
                    If auditEntry.Event.ToString <> "SecRoleDefDelete" AndAlso auditEntry.Event.ToString <> "SecRoleDefBreakInherit" Then

                        permissionLevel = xmlAuditEntry.ChildNodes(0)("name").InnerText
                        roleDefinition = New SPRoleDefinition()

                        ' perm holds the numeric permission mask; converting it to
                        ' SPBasePermissions lets ToString print the flag names instead of the
                        ' number.
                        roleDefinition.BasePermissions = CType(xmlAuditEntry.ChildNodes(0)("perm").InnerText, SPBasePermissions)

                        row("Permission Level") = permissionLevel

                        'Old Base Permission value is fetched set for Permission Modify and Create AuditEntries.
                        row("New Base Permissions") = roleDefinition.BasePermissions.ToString()


                        ' If an earlier entry in this call stored the same ID, its permissions
                        ' become this row's old value. The stored row is then overwritten in place
                        ' with the new permissions and name, ready for the next entry for that
                        ' level.
                        If Not dr Is Nothing And dr.Length > 0 Then

                            Dim dr1 As DataRow = dr(0)
                            row("Old Base Permissions") = dr1("OldBasePermissions")

                            dr1("PermissionLevelID") = permissionLevelId
                            dr1("OldBasePermissions") = roleDefinition.BasePermissions.ToString()

                            dr1("PermissionLevel") = permissionLevel

                            tempAuditID.Rows.Add(dr1)

                        Else

                            Dim dr1 As DataRow = tempAuditID.NewRow()
                            dr1("PermissionLevelID") = permissionLevelId
                            dr1("OldBasePermissions") = roleDefinition.BasePermissions.ToString()
                            dr1("PermissionLevel") = permissionLevel
                            tempAuditID.Rows.Add(dr1)

                            If dr1 IsNot Nothing Then
                                dr1 = Nothing
                            End If

                            ' Only a Modify with no earlier entry in this call consults the audit
                            ' log; a Create has no previous permissions, so its Old column stays
                            ' empty.
                            If auditEntry.Event.ToString = "SecRoleDefModify" Then
                                Dim dt As DataTable
                                ' The entry's own Occurred time is the end of the search range, so
                                ' only Create and Modify entries logged up to that moment are
                                ' considered.
                                dt = GetPermissionLevelInfo(web, permissionLevelId, auditEntry.Occurred)

                                dr = dt.Select("PermissionLevelID='" & permissionLevelId & "'")

                                If Not dr Is Nothing And dr.Length > 0 Then
                                    Dim drOldLevelInfo As DataRow
                                    drOldLevelInfo = dr(0)
                                    row("Old Base Permissions") = drOldLevelInfo("OldBasePermissions")
                                End If
                            End If

                        End If

                        roleDefinition = Nothing

                    ElseIf auditEntry.Event.ToString = "SecRoleDefBreakInherit" Then
                        row("Permission Level ID") = ""
                        row("Permission Level") = ""
                        row("Old Base Permissions") = ""
                        row("New Base Permissions") = ""
                    Else

                        ' The level name and old permissions for this event are not read from its
                        ' own XML. They come from an earlier entry in this call or, failing that,
                        ' from the audit log up to the event's time.
                        If Not dr Is Nothing And dr.Length > 0 Then

                            Dim dr1 As DataRow = dr(0)
                            row("Old Base Permissions") = dr1("OldBasePermissions")
                            row("Permission Level") = dr1("PermissionLevel")

                        Else
                            Dim dt1 As DataTable
                            dt1 = GetPermissionLevelInfo(web, permissionLevelId, auditEntry.Occurred)

                            dr = dt1.Select("PermissionLevelID='" & permissionLevelId & "'")

                            If Not dr Is Nothing And dr.Length > 0 Then
                                Dim dr1 As DataRow
                                dr1 = dr(0)
                                row("Old Base Permissions") = dr1("OldBasePermissions")
                                row("Permission Level") = dr1("PermissionLevel")
                            End If
                        End If
                    End If

                    Err.Clear()

                    ' This is the same one-row add, save and clear cycle as in the inheritance
                    ' method, so tempAuditID, not _reportTable, carries state from one entry to
                    ' the next.
                    _reportTable.Rows.Add(row)

                    If row IsNot Nothing Then
                        row = Nothing
                    End If

                    _reportAdapter.Update(_reportTable)

                    _reportTable.Rows.Clear()

                    If percentage = False Then
                        RefreshStatusLabel("Retrieving audit details for permission levels in '" & web.Title & "'", 0)
                        percentage = True
                    End If

                    ' Err here covers the add, save and clear and the status refresh, since the
                    ' last Err.Clear; errors raised in the lookup branches above were wiped by
                    ' that clear.
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", " WriteSitePermissionLevelChangesAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                    End If

                End If

            Next

        End If
        tempAuditID = Nothing
    End Sub

    Public Function GetPermissionLevelInfo(ByVal web As SPWeb, ByVal permissionLevelID As String, ByVal pEndDate As DateTime) As DataTable

        ' Rebuilds the latest base permissions and name for one permission level ID by replaying
        ' Create and Modify audit entries up to pEndDate. The returned table has the same three
        ' columns as the caller's lookup table. It holds a row for the ID only when a matching
        ' entry was found, so callers Select on the ID and check the length.
        On Error Resume Next

        Dim audit As SPAudit = Nothing
        Dim entries As SPAuditEntryCollection = Nothing
        Dim event_ As SPAuditEventType = Nothing
        Dim query As SPAuditQuery = Nothing
        Dim tempAuditID As New DataTable()
        Dim dr As DataRow()

        tempAuditID.Columns.Add("PermissionLevelID")
        tempAuditID.Columns.Add("OldBasePermissions")
        tempAuditID.Columns.Add("PermissionLevel")

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Set Start Date " & DaysBack, Err.Number & vbTab & Err.Description & vbTab & _targetUrl)
        End If

        If Not web Is Nothing Then

            ' IsValidUrl decides whether the web is processed at all, with _includeHidden passed
            ' through; when it returns False, the empty table is returned.
            If CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then

                Err.Clear()
                audit = web.Audit

                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                ElseIf audit IsNot Nothing Then

                    'create "SPAuditQuery" class object.
                    ' This object is used for query your searched permissionlevel audit entries.
                    query = New SPAuditQuery(web.Site)
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Get Audit Query ", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                    ElseIf query IsNot Nothing Then

                        ' This AuditObject class collects audit entries from server and map to AuditQuery Class Object.
                        'Audit entries will be filtered by "AuditQuery" Object.
                        query.AddEventRestriction((SPAuditEventType.SecRoleDefModify))
                        ' The two event restrictions combine, so entries of either type are
                        ' returned.
                        query.AddEventRestriction((SPAuditEventType.SecRoleDefCreate))

                        ' the restriction bases time
                        query.SetRangeEnd(pEndDate)
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Assign audit Query filter value", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        Else

                            Err.Clear()
                            entries = audit.GetEntries(query)
                            ' using audit object is collect user audit entries after applied to query filter
                            ' and perform action
                            If Err.Number <> 0 Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Get Audit entries", Err.Number & vbTab & Err.Description & vbTab & web.Url)

                            ElseIf entries.Count > 0 Then

                                ' here loop retrieved audit  entries with user searched id
                                ' audit collection are return "easy to work xmldocument class object"
                                Dim xmlaudit As XmlDocument = New XmlDocument()
                                Dim entryPermissionLevelId As String = ""
                                Dim ele As SPAuditEntry
                                For Each ele In entries

                                    If ele.EventData IsNot Nothing Then
                                        Err.Clear()
                                        xmlaudit.LoadXml("<xml>" & ele.EventData & "</xml>")
                                        If Err.Number <> 0 Then
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                                        End If
                                        entryPermissionLevelId = xmlaudit.ChildNodes(0)("id").InnerText

                                        ' Entries for other levels are ignored. For matching ones,
                                        ' each later entry overwrites the stored permissions and
                                        ' name, so after the loop the row holds the last matching
                                        ' entry in the order returned.
                                        If entryPermissionLevelId = permissionLevelID Then
                                            Dim permissionLevel As String

                                            dr = tempAuditID.Select("PermissionLevelID='" & entryPermissionLevelId & "'")

                                            If ele.Event.ToString <> "SecRoleDefDelete" Then

                                                permissionLevel = xmlaudit.ChildNodes(0)("name").InnerText
                                                Dim roleDefinition As SPRoleDefinition = New SPRoleDefinition()

                                                roleDefinition.BasePermissions = CType(xmlaudit.ChildNodes(0)("perm").InnerText, SPBasePermissions)

                                                If Not dr Is Nothing And dr.Length > 0 Then

                                                    Dim dr1 As DataRow = dr(0)
                                                    dr1("PermissionLevelID") = entryPermissionLevelId
                                                    dr1("OldBasePermissions") = roleDefinition.BasePermissions.ToString()
                                                    dr1("PermissionLevel") = permissionLevel
                                                    tempAuditID.Rows.Add(dr1)

                                                Else

                                                    Dim dr1 As DataRow = tempAuditID.NewRow()
                                                    dr1("PermissionLevelID") = entryPermissionLevelId
                                                    dr1("OldBasePermissions") = roleDefinition.BasePermissions.ToString()
                                                    dr1("PermissionLevel") = permissionLevel
                                                    tempAuditID.Rows.Add(dr1)

                                                    If dr1 IsNot Nothing Then
                                                        dr1 = Nothing
                                                    End If

                                                End If

                                                roleDefinition = Nothing

                                            End If

                                        End If

                                    End If

                                Next

                                ' Both Return statements hand back the same table. This check only
                                ' decides whether to return early, so an empty table still reaches
                                ' the caller through the final Return.
                                dr = tempAuditID.Select("PermissionLevelID='" & permissionLevelID & "'")

                                If Not dr Is Nothing And dr.Length > 0 Then
                                    Return tempAuditID
                                End If

                            End If

                        End If

                    End If

                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetpermissionlevelInfo() - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                End If

            End If

        End If

        ' This Return is reached when a step failed, the URL was rejected, no entries came back or
        ' none matched the ID; in those cases the table has its columns but no rows.
        Return tempAuditID

    End Function

#End Region

End Class
