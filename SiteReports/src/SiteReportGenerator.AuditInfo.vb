' Turns SharePoint audit entries for one site into report rows for three cases: group membership
' changes, permission assignment changes and audit-setting changes. Each writer walks an
' SPAuditEntryCollection and wraps each entry's EventData in an <xml> root so XmlDocument can read
' it. It then resolves user, group and role ids to names, converts the UTC time to the site's
' regional time zone, and saves the row at once through the shared _reportTable and
' _reportAdapter. Audit-setting changes are described by decoding the audit mask into event
' labels, with _auditMaskNames and _selectedMaskFlags as scratch state that callers clear before
' each decode. Errors are mostly caught through On Error and written to the error log, and
' processing then continues.
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Label for each audit-mask flag value, keyed by the flag. DescribeAuditMask refills it on
    ''' every call, so callers clear it first so that each decode starts from the same eight
    ''' entries.
    ''' </summary>
    Private _auditMaskNames As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Flag keys picked out of the mask currently being decoded. DescribeAuditMask and
    ''' CollectAuditMaskFlags both append to this one list, and only the callers reset it before a
    ''' decode.
    ''' </summary>
    Private _selectedMaskFlags As List(Of Integer)
    ''' <summary>
    ''' Only cleared here, at the end of WriteSiteAuditSettingsChangedInfo.
    ''' </summary>
    Private _pendingSettings As List(Of String)
    ''' <summary>
    ''' New Settings strings in entry order for the current BuildAuditSettingsTable call, used to
    ''' fill each row's Old Settings from the previous entry; cleared at the end of that call.
    ''' </summary>
    Private _newSettingsList As List(Of String)

#Region "WriteSiteAuditInfoIntoDB Function"
    ''' <summary>
    ''' Writes one report row per group member add or delete audit entry. Under On Error Resume Next
    ''' a failing statement is skipped; Err is cleared before each risky step and checked after it,
    ''' so only that step's error is logged with the web URL.
    ''' </summary>
    Public Sub WriteSiteGroupMemberChangesAuditInfo(ByVal web As SPWeb, ByVal auditEntries As SPAuditEntryCollection)

        Const logCategory As String = "SiteReportCategory"
        Dim auditEntry As SPAuditEntry
        Dim groupName As String
        Dim siteGroups As SPGroupCollection
        Dim statusShown As Boolean
        Dim userName As String = ""
        Dim siteUsers As SPUserCollection
        Dim eventXml As New XmlDocument()

        On Error Resume Next

        statusShown = False
        Err.Clear()
        ' Site users and groups are fetched once and reused to turn ids from every entry into
        ' names.
        siteUsers = web.SiteUsers
        If Err.Number <> 0 Then ErrorLog.ActiveErrorLogWriter.WriteToLog(logCategory, _
            "WriteSiteGroupMemberChangesAuditInfoIntoDB() - Get User Name", _
            Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Err.Clear()
        siteGroups = web.SiteGroups
        If Err.Number <> 0 Then ErrorLog.ActiveErrorLogWriter.WriteToLog(logCategory, _
            "WriteSiteGroupMemberChangesAuditInfoIntoDB() - Get Group Name", _
             Err.Number & vbTab & Err.Description & vbTab & web.Url)

        Dim reportRow As DataRow
        If web IsNot Nothing Then

            For Each auditEntry In auditEntries

                ' Cancellation returns at once; rows written by earlier iterations stay saved.
                If IsCancellationRequested() Then Return

                ' Entries without EventData produce no row.
                If auditEntry.EventData IsNot Nothing Then

                    Err.Clear()
                    ' EventData is an XML fragment that may hold several sibling elements, so it
                    ' is wrapped in one <xml> root; ChildNodes(0) below is that root, and its
                    ' named children are the fields. The same document object is reused across
                    ' entries.
                    eventXml.LoadXml("<xml>" & auditEntry.EventData & "</xml>")
                    If Err.Number <> 0 Then ErrorLog.ActiveErrorLogWriter.WriteToLog(logCategory, _
                        "WriteSiteGroupMemberchangesAuditInfoIntoDB() - Load XML Document", _
                         Err.Number & vbTab & Err.Description & vbTab & web.Url)

                    reportRow = _reportTable.NewRow
                    reportRow.Item("Web URL") = web.Url
                    reportRow.Item("Web Title") = web.Title
                    ' Only the add and delete event types set Action Performed; any other type
                    ' leaves it empty.
                    Select Case auditEntry.Event
                        Case SPAuditEventType.SecGroupMemberAdd
                            reportRow.Item("Action Performed") = "Group Member Added"
                        Case SPAuditEventType.SecGroupMemberDel
                            reportRow.Item("Action Performed") = "Group Member Deleted"
                    End Select
                    userName = ""
                    groupName = ""
                    If eventXml IsNot Nothing Then
                        ' An add event carries the user name directly, while a delete carries only
                        ' a user id, which GetUserByID2 resolves against siteUsers.
                        If auditEntry.Event = SPAuditEventType.SecGroupMemberAdd Then
                            userName = eventXml.ChildNodes(0)("username").InnerText
                        ElseIf auditEntry.Event = SPAuditEventType.SecGroupMemberDel Then
                            userName = CommonFunctions2.GetUserByID2(siteUsers, eventXml.ChildNodes(0)("user").InnerText)
                        End If
                        reportRow.Item("User Name") = userName
                        ' groupid is resolved to a name the same way, against the web's site
                        ' groups.
                        groupName = CommonFunctions2.GetGroupByID2(siteGroups, eventXml.ChildNodes(0)("groupid").InnerText)
                        reportRow.Item("Group Name") = groupName
                    End If

                    Err.Clear()

                    ' Audit times come in UTC; the web's regional time zone turns them into
                    ' site-local time for the report.
                    reportRow.Item("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                    If Err.Number <> 0 Then ErrorLog.ActiveErrorLogWriter.WriteToLog(logCategory, _
                        "WriteSiteGroupMemberChangesAuditInfoIntoDB() - Get Time", _
                        Err.Number & vbTab & Err.Description & vbTab & web.Url)

                    ' Performed By comes from the entry's own UserId, not from the event data.
                    userName = CommonFunctions2.GetUserByID2(siteUsers, auditEntry.UserId)
                    reportRow.Item("Performed By") = userName
                    Err.Clear()

                    _reportTable.Rows.Add(reportRow)
                    reportRow = Nothing
                    ' Update persists the single new row, and clearing afterwards keeps the next
                    ' entry's Update from seeing it again, so _reportTable holds at most one row
                    ' between entries.
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()

                    ' The status message is sent only for the first row written in each call.
                    If statusShown = False Then
                        UpdateStatus("Retrieving audit details for group members in '" & web.Title & "'", 0)
                        statusShown = True
                    End If

                    ' This check covers Add, Update, Clear and the status call, since Err was last
                    ' cleared before them.
                    If Err.Number <> 0 Then ErrorLog.ActiveErrorLogWriter.WriteToLog(logCategory, _
                      "WriteSiteGroupMemberChangesAuditInfoIntoDB() - Update Recordset", _
                       Err.Number & vbTab & Err.Description & vbTab & web.Url)

                End If
            Next

        End If

    End Sub
#End Region

#Region "WriteSitePermssionChangedAuditInfoIntoDB "

    ''' <summary>
    ''' Writes one report row per permission-change audit entry, naming the principal, the
    ''' permission level and whether the assignment was added or removed. Error handling and the
    ''' one-row-at-a-time save follow WriteSiteGroupMemberChangesAuditInfo.
    ''' </summary>
    Public Sub WriteSitePermissionChangedAuditInfo(ByVal web As SPWeb, ByVal auditEntries As SPAuditEntryCollection)
        Dim auditEntry As SPAuditEntry
        Dim principalName As String = ""
        Dim roleName As String = ""
        Dim siteUsers As SPUserCollection
        Dim roleDefinitions As SPRoleDefinitionCollection
        Dim roleDefinition As SPRoleDefinition
        Dim roleId As String
        Dim reportRow As DataRow
        Dim matchedRows As DataRow()
        Dim permissionLevels As DataTable
        Dim permissionRow As DataRow
        Dim performedBy As String
        Dim eventXml As New XmlDocument
        On Error Resume Next
        Err.Clear()
        siteUsers = web.SiteUsers
        If Err.Number <> 0 Then ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
               "WriteSitePermissionChangedAuditInfoIntoDB() - Get User Name", _
               Err.Number & vbTab & Err.Description & vbTab & web.Url)

        If Not web Is Nothing Then

            ' A Nothing collection yields no rows.
            If Not auditEntries Is Nothing Then

                For Each auditEntry In auditEntries

                    If IsCancellationRequested() Then Return
                    ' Unlike the other writers, this one refreshes the status on every entry.
                    UpdateStatus("Retrieving permission changed audit details in '" & web.Title & "'", 0)

                    If auditEntry.EventData IsNot Nothing Then

                        Err.Clear()
                        eventXml.LoadXml("<xml>" & auditEntry.EventData & "</xml>")
                        If Err.Number <> 0 Then _
                          ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                          "WriteSitePermissionChangedAuditInfoIntoDB() - Load XML Document", _
                          Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        reportRow = _reportTable.NewRow
                        reportRow.Item("Web URL") = web.Url
                        reportRow.Item("Web Title") = web.Title
                        reportRow.Item("URL") = auditEntry.DocLocation.ToString

                        principalName = ""
                        If eventXml IsNot Nothing Then
                            ' principalid may name either a group or a user, so GetGroupOrUserName
                            ' resolves it against the web.
                            principalName = CommonFunctions2.GetGroupOrUserName(web, eventXml.ChildNodes(0)("principalid").InnerText)
                        End If

                        reportRow.Item("Groups/Users") = principalName
                        Err.Clear()


                        reportRow.Item("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                        If Err.Number <> 0 Then ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                            "WriteSitePermissionChangedAuditInfoIntoDB() - Get Time", _
                            Err.Number & vbTab & Err.Description & vbTab & web.Url)

                        roleName = ""
                        roleDefinitions = web.RoleDefinitions
                        ' roleid is compared as text against the Id of each current role
                        ' definition of the web; the first match supplies the level name.
                        For Each roleDefinition In roleDefinitions
                            Dim roleDefinitionId As Integer = roleDefinition.Id
                            If roleDefinitionId.ToString = eventXml.ChildNodes(0)("roleid").InnerText Then
                                roleName = roleDefinition.Name.ToString
                                reportRow.Item("Changes in Permission") = roleName
                                Exit For
                            End If
                        Next
                        ' When no current definition matched, GetPermissionLevelInfo is asked for
                        ' level data for this web, id and event time. Its PermissionLevel value is
                        ' used when a row has the same PermissionLevelID; otherwise the raw id is
                        ' shown.
                        If roleName = "" Then
                            roleId = eventXml.ChildNodes(0)("roleid").InnerText
                            permissionLevels = GetPermissionLevelInfo(web, roleId, auditEntry.Occurred)
                            matchedRows = permissionLevels.Select("PermissionLevelID='" & roleId & "'")
                            If Not matchedRows Is Nothing And matchedRows.Length > 0 Then
                                permissionRow = matchedRows(0)
                                reportRow.Item("Changes in Permission") = permissionRow.Item("PermissionLevel")
                            Else
                                reportRow.Item("Changes in Permission") = roleId
                            End If
                        End If
                        ' No before or after values are derived here; both columns are written
                        ' empty.
                        reportRow.Item("After Permission Changed") = ""
                        reportRow.Item("Before Permission Changed") = ""
                        ' Only the exact operation text "ensure added" counts as Added; any other
                        ' text is reported as Removed.
                        If eventXml.ChildNodes(0)("operation").InnerText = "ensure added" Then
                            reportRow.Item("Operation") = "Added"
                        Else
                            reportRow.Item("Operation") = "Removed"
                        End If
                        performedBy = CommonFunctions2.GetUserByID2(siteUsers, auditEntry.UserId)
                        reportRow.Item("Performed By") = performedBy
                        Err.Clear()

                        _reportTable.Rows.Add(reportRow)
                        reportRow = Nothing

                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()

                        If Err.Number <> 0 Then ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                            "WriteSitePermissionChangedAuditInfoIntoDB() - Update Recordset", _
                                Err.Number & vbTab & Err.Description & vbTab & web.Url)

                    End If
                Next
            End If
        End If
    End Sub
#End Region

#Region "WriteSiteAuditSettingsChangedInfoIntoDB Function"
    'Site Audit settings Report
    Public Sub WriteSiteAuditSettingsChangedInfo(ByVal web As SPWeb, ByVal auditEntries As SPAuditEntryCollection)
        ' Writes one row per audit entry with web, local time and performer. For audit-mask
        ' changes it also copies New Settings and Old Settings from the AuditTable row with the
        ' same Occurred value; these are the columns BuildAuditSettingsTable fills.
        Dim auditEntry As SPAuditEntry
        Dim permissionTable As New DataTable

        permissionTable.Columns.Add("GrouporUserID")
        permissionTable.Columns.Add("GroporUserName")
        permissionTable.Columns.Add("Permissions")
        permissionTable.Columns.Add("OccurredDate")
        permissionTable.Columns.Add("ScopeID")

        ' Errors jump to ErrorHandler, which logs them and resumes after the failing statement, so
        ' one bad entry does not stop the loop.
        On Error GoTo ErrorHandler
        Err.Clear()

        Dim performedBy As String

        Dim rowCount As Integer

        Dim siteUsers As SPUserCollection = web.SiteUsers
        rowCount = 0
        Dim statusShown As Boolean = False
        If Not web Is Nothing Then

            For Each auditEntry In auditEntries

                If IsCancellationRequested() Then Return

                Dim reportRow As DataRow = Nothing

                reportRow = _reportTable.NewRow
                reportRow("Web URL") = web.Url
                reportRow("Web Title") = web.Title
                reportRow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                performedBy = CommonFunctions2.GetUserByID2(siteUsers, auditEntry.UserId)
                reportRow("Performed By") = performedBy
                ' The raw user id is stored beside the resolved name.
                reportRow("Performed By ID") = auditEntry.UserId

                Dim eventXml As XmlDocument = New XmlDocument
                ' No Err check follows; a load failure goes through ErrorHandler, and processing
                ' continues with the next statement.
                eventXml.LoadXml("<xml>" & auditEntry.EventData & "</xml>")

                If eventXml IsNot Nothing Then

                    If auditEntry.Event = SPAuditEventType.AuditMaskChange Then
                        ' Resets the decoder's shared state before the settings lookup.
                        _selectedMaskFlags.Clear()
                        _auditMaskNames.Clear()

                        If Not AuditTable Is Nothing Then

                            ' The match uses the local-time value turned into filter text, so it
                            ' finds only a settings row whose Occurred renders to the same string;
                            ' the first match is used.
                            Dim matchedRows() As DataRow = AuditTable.Select("Occurred='" & reportRow("Occurred") & "'")

                            If Not matchedRows Is Nothing And matchedRows.Length > 0 Then
                                Dim settingsRow As DataRow = matchedRows(0)
                                reportRow.Item("New Settings") = settingsRow.Item("New Settings")
                                reportRow.Item("Old Settings") = settingsRow.Item("Old Settings")
                            End If

                        End If
                    End If

                End If


                _reportTable.Rows.Add(reportRow)
                reportRow = Nothing
                ' Same save pattern as the other writers: add, update, then empty the table.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()

                rowCount = rowCount + 1
                ' Status is shown once per call, naming the first entry's location.
                If statusShown = False Then

                    UpdateStatus("Retrieving audit details for '" & auditEntry.DocLocation.ToString & "' in '" & web.Title & "'", 0)
                    statusShown = True

                End If
            Next

            ' Cleared once all of the web's entries are done.
            _pendingSettings.Clear()

        End If
        Exit Sub

ErrorHandler:

        ' Errors numbered 20 and 0 are passed over silently; every other error is logged with the
        ' web URL.
        If Err.Number = 20 Then

        ElseIf Err.Number = 0 Then
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", _
                "WriteSiteAuditSettingsChangedInfoIntoDB()", _
                Err.Number & vbTab & Err.Description & vbTab & web.Url)
        End If

        ' Continues with the statement right after the one that raised the error.
        Resume Next
    End Sub
#End Region

#Region "BuildAuditSettingsOutputDataTable Function"
    ''' <summary>
    ''' Adds one row per audit entry to settingsTable, which is also the return value. Each row
    ''' holds the local Occurred time, the decoded new mask as New Settings and the previous entry's
    ''' New Settings as Old Settings. Example: mask changes to 16 then 256 give rows (New "Editing
    ''' items", Old "") and (New "Editing users and permissions", Old "Editing items").
    ''' </summary>
    Private Function BuildAuditSettingsTable(ByVal web As SPWeb, ByVal auditEntries As SPAuditEntryCollection, ByRef settingsTable As DataTable) As DataTable
        Dim auditEntry As SPAuditEntry
        On Error Resume Next
        Err.Clear()

        Dim siteUsers As SPUserCollection = web.SiteUsers
        Dim rowCount As Integer = 0
        If Not web Is Nothing Then

            For Each auditEntry In auditEntries

                Dim settingsRow As DataRow = Nothing
                settingsRow = settingsTable.NewRow
                settingsRow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                Dim performedBy As String = CommonFunctions2.GetUserByID2(siteUsers, auditEntry.UserId)

                Dim eventXml As XmlDocument = New XmlDocument
                eventXml.LoadXml("<xml>" & auditEntry.EventData & "</xml>")

                If eventXml IsNot Nothing Then
                    If auditEntry.Event = SPAuditEventType.AuditMaskChange Then

                        ' NewAuditMask is parsed from the event data as an integer; the decoder
                        ' state is reset right after, so DescribeAuditMask starts from empty
                        ' tables.
                        Dim newAuditMask As Integer = Integer.Parse(eventXml.ChildNodes(0)("NewAuditMask").InnerText)
                        _selectedMaskFlags.Clear()
                        _auditMaskNames.Clear()

                        settingsRow("New Settings") = DescribeAuditMask(newAuditMask)
                        ' Appending here lets the next entry read this value as its Old Settings.
                        _newSettingsList.Add(CStr(settingsRow("New Settings")))

                    End If
                End If
                ' The first entry has no predecessor, so its Old Settings is empty. Later rows
                ' read position rowCount - 1, which pairs them correctly only while each earlier
                ' entry appended to the list.
                If rowCount = 0 Then
                    settingsRow("Old Settings") = ""
                Else
                    settingsRow("Old Settings") = _newSettingsList.ElementAt(rowCount - 1)
                End If

                settingsTable.Rows.Add(settingsRow)
                settingsRow = Nothing
                rowCount = rowCount + 1

            Next

            'Clearing the settings list for the next call
            _newSettingsList.Clear()

        End If
        Return settingsTable
    End Function
#End Region

#Region "ConstructAuditEventSettingsString Function"
    ''' <summary>
    ''' Turns an audit mask into a comma-separated list of quoted event labels. Callers must clear
    ''' _auditMaskNames and _selectedMaskFlags first, because both are filled here.
    ''' </summary>
    Private Function DescribeAuditMask(ByVal auditMask As Integer) As String
        On Error Resume Next
        DescribeAuditMask = ""

        ' Eight labelled flag values are added in ascending order; the decoding below relies on
        ' enumerating them in that order.
        _auditMaskNames.Add(3, "Checking out or checking in item")
        _auditMaskNames.Add(4, "Opening or downloading documents, viewing items in lists, or viewing item properties")
        _auditMaskNames.Add(16, "Editing items")
        _auditMaskNames.Add(160, "Editing content types and columns")
        _auditMaskNames.Add(256, "Editing users and permissions")
        _auditMaskNames.Add(520, "Deleting or restoring items")
        _auditMaskNames.Add(6144, "Moving or copying items to another location in the site")
        _auditMaskNames.Add(8192, "Searching site content")

        Dim remainder As Integer

        ' 0 and 15295 get fixed texts, and 15295 is the sum of all eight keys. A mask equal to one
        ' key gets just that label.
        If auditMask = 0 Then
            DescribeAuditMask = String.Format("""{0}""", "No events are audited")
        ElseIf auditMask = 15295 Then
            DescribeAuditMask = String.Format("""{0}""", "All events are audited")
        ElseIf _auditMaskNames.ContainsKey(auditMask) Then
            DescribeAuditMask = String.Format("""{0}""", _auditMaskNames(auditMask))
        Else
            ' For any other mask, every key strictly below the mask is collected. The last one,
            ' which is the largest below it, becomes a component, and the rest is decoded either
            ' as one more key or recursively by CollectAuditMaskFlags.
            Dim lowerFlags As List(Of Integer) = New List(Of Integer)
            Dim maskEnumerator As Dictionary(Of Integer, String).Enumerator

            maskEnumerator = _auditMaskNames.GetEnumerator()

            While maskEnumerator.MoveNext
                Dim maskPair As KeyValuePair(Of Integer, String) = maskEnumerator.Current
                If auditMask > maskPair.Key Then

                    lowerFlags.Add(maskPair.Key)

                End If

            End While

            maskEnumerator.Dispose()
            ' A mask below every key, such as 2, selects nothing, and the result is empty.
            If lowerFlags.Count <> 0 Then

                ' Example: 272 collects 3, 4, 16, 160 and 256; 256 is selected, and the remainder
                ' 16 is itself a key, so the selected flags are 256 and 16.
                _selectedMaskFlags.Add(lowerFlags.ElementAt(lowerFlags.Count - 1))
                remainder = auditMask - lowerFlags.ElementAt(lowerFlags.Count - 1)
                If IsSingleAuditFlag(remainder) Then
                    _selectedMaskFlags.Add(remainder)
                Else
                    CollectAuditMaskFlags(remainder, _auditMaskNames, _selectedMaskFlags)
                End If
            End If

            ' Labels are emitted in dictionary order, not selection order, each followed by a
            ' comma and a space. So 272 yields "Editing items", "Editing users and permissions".
            Dim namePair As KeyValuePair(Of Integer, String)
            ' keys refers to the same list object as _selectedMaskFlags, not a copy.
            Dim keys As List(Of Integer) = _selectedMaskFlags
            Dim flag As Integer
            Dim nameEnumerator As Dictionary(Of Integer, String).Enumerator
            nameEnumerator = _auditMaskNames.GetEnumerator()
            While nameEnumerator.MoveNext
                namePair = nameEnumerator.Current
                Dim keyEnumerator As List(Of Integer).Enumerator
                keyEnumerator = keys.GetEnumerator
                While keyEnumerator.MoveNext
                    flag = keyEnumerator.Current
                    If flag = namePair.Key Then
                        DescribeAuditMask = String.Format("{0}""{1}"", ", DescribeAuditMask, namePair.Value)
                    End If
                End While
                keyEnumerator.Dispose()
            End While
            nameEnumerator.Dispose()
        End If


        ' The trims strip the trailing comma and space left after the last label.
        DescribeAuditMask = DescribeAuditMask.TrimStart(","c)
        DescribeAuditMask = DescribeAuditMask.TrimEnd(" "c)
        DescribeAuditMask = DescribeAuditMask.TrimEnd(","c)


    End Function
#End Region

    ''' <summary>
    ''' Adds one more key of mask to selectedFlags and decodes the remainder, recursing until the
    ''' remainder is a single key. Example: 23 in DescribeAuditMask selects 16 and leaves 7; here
    ''' the keys 3 and 4 lie below 7, 4 is added, and the remainder 3 is a key and is added too.
    ''' </summary>
    Private Function CollectAuditMaskFlags(ByVal mask As Integer, ByVal maskNames As Dictionary(Of Integer, String), ByRef selectedFlags As List(Of Integer)) As List(Of Integer)
        Try

            Dim lowerFlags As List(Of Integer) = New List(Of Integer)

            For Each maskPair As KeyValuePair(Of Integer, String) In maskNames

                If mask > maskPair.Key Then

                    lowerFlags.Add(maskPair.Key)

                End If

            Next

            ' Walks the lower keys from the largest down and adds the first one not already
            ' selected.
            For index As Integer = 1 To lowerFlags.Count
                If (Not selectedFlags.Contains((lowerFlags.ElementAt(lowerFlags.Count - index)))) Then
                    selectedFlags.Add(lowerFlags.ElementAt(lowerFlags.Count - index))
                    Exit For
                End If

            Next
            ' After sorting, the largest lower key is subtracted from the mask to get the
            ' remainder.
            lowerFlags.Sort()
            Dim remainder As Integer
            remainder = mask - lowerFlags.ElementAt(lowerFlags.Count - 1)
            If IsSingleAuditFlag(remainder) Then
                selectedFlags.Add(remainder)
            Else
                CollectAuditMaskFlags(remainder, maskNames, selectedFlags)
            End If
        Catch ex As Exception
            ' When no key lies below the mask, ElementAt throws; the error is logged, and the
            ' flags selected so far are returned, so part of the mask may go unnamed.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ValidateNumber()", Err.Number & vbTab & Err.Description)
        End Try

        Return selectedFlags
    End Function
    ''' <summary>
    ''' True only when mask is exactly one of the keys currently in _auditMaskNames, so it depends
    ''' on DescribeAuditMask having filled the table.
    ''' </summary>
    Private Function IsSingleAuditFlag(ByVal mask As Integer) As Boolean
        Dim isFlag As Boolean
        If _auditMaskNames.ContainsKey(mask) Then
            isFlag = True
        End If
        Return isFlag
    End Function

End Class
