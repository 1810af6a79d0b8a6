' Holds the nested helpers of SiteUsageReporter: a permission-audit collector that reads and
' writes role history rows in a SQL table, a formatter that turns a web's regional settings into
' display text, and a tracker that rebuilds a principal's added roles from the site audit log.
' GetLastRoles reads the newest stored role ids for a URL and principal and falls back to
' UserAuditTracker when the table has no row. GetAddedRoles and GetRemovedRoles diff two id lists,
' the name lookups map ids to role definitions, and InsertRolesIntoDb writes a row. The
' collector's methods share fields set elsewhere in the class: _tableName, _previousUrl,
' _previousPrincipalId, _previousEvent, _occurredAt2, _eventCode, _web and _auditor. Failures are
' logged, not thrown, so callers get empty strings, empty lists or False.
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging
Imports System.Xml

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

#Region "Delegate declaration"
    ''' <summary>
    ''' Callback shape for per-web report collection: each invocation receives one SPWeb.
    ''' </summary>
    Public Delegate Sub CollectReportDelegate(ByVal web As SPWeb)
#End Region

    Public Enum ActivityKind As Integer
        Unknown = 0
        Primary = 1
        Secondary = 2
        Tertiary = 3
        Site = 4
        ParentWeb = 5
    End Enum

#Region "Private classes"
    Partial Private Class PermissionAuditCollector

        ''' <summary>
        ''' Writes one history row built from the shared "previous" fields plus the given role names
        ''' and ids, returning True only when ExecuteNonQuery completes without throwing.
        ''' </summary>
        Private Function InsertRolesIntoDb(ByVal cnn As SqlClient.SqlConnection, ByVal roleNames As String, ByVal roleIDs As String) As Boolean
            Dim rolesInserted As Boolean = False

            Try
                ' The insert has no column list, so the table's columns must be in exactly this
                ' order: url, principal id, event, occurred, role names, role ids, event code.
                ' Only the table name is formatted into the text; every value goes through a
                ' parameter.
                Dim insertCommand As String = String.Format("insert into {0} values (@url,@principalId,@event,@occurred,@roleNames,@roleIds,@eventCode)", _tableName)

                Using sqlCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(insertCommand, cnn)
                    ' Null strings are sent as empty strings, because AddWithValue with Nothing
                    ' would leave the parameter without a usable value.
                    sqlCommand.Parameters.AddWithValue("@url", If(_previousUrl, String.Empty))
                    sqlCommand.Parameters.AddWithValue("@principalId", _previousPrincipalId)
                    sqlCommand.Parameters.AddWithValue("@event", If(_previousEvent, String.Empty))
                    sqlCommand.Parameters.AddWithValue("@occurred", _occurredAt2)
                    sqlCommand.Parameters.AddWithValue("@roleNames", If(roleNames, String.Empty))
                    sqlCommand.Parameters.AddWithValue("@roleIds", If(roleIDs, String.Empty))
                    sqlCommand.Parameters.AddWithValue("@eventCode", _eventCode)
                    sqlCommand.ExecuteNonQuery()
                    rolesInserted = True
                End Using
            Catch ex As Exception
                ' Any failure (connection, schema mismatch, constraint) is logged and leaves
                ' rolesInserted False.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "InsertRolesIntoDB", ex.Message)
            End Try

            Return rolesInserted
        End Function

        ''' <summary>
        ''' Returns the comma-separated role ids last stored for the current URL and principal, or
        ''' ids rebuilt from the audit log when no row exists. Errors are logged and whatever
        ''' roleIDs held at that point is returned.
        ''' </summary>
        Private Function GetLastRoles(ByVal cnn As SqlClient.SqlConnection) As String
            Dim roleIDs As String = String.Empty

            Try

                ' "Top 1 ... order by Occurred desc" picks the newest row for this URL and
                ' principal pair, so older history rows are ignored.
                Dim cmdStr As String = String.Format("Select Top 1 [Roles] from {0} where [URL] = @url and [PrincipalID] = @principalId order by Occurred desc", _tableName)

                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(cmdStr, cnn)
                    cmd.Parameters.AddWithValue("@url", If(_previousUrl, String.Empty))
                    cmd.Parameters.AddWithValue("@principalId", _previousPrincipalId)
                    roleIDs = cmd.ExecuteScalar()
                End Using

                Dim roleList As New List(Of String)

                ' The cancellation check comes after the database read but before the more
                ' expensive audit-log scan, and yields an empty string.
                If _auditor.NeedToCancelReportDataCollection2() Then
                    Return ""
                End If

                ' ExecuteScalar gives Nothing when no row matched. In that case the roles are
                ' reconstructed from role-binding audit entries recorded before _occurredAt2.
                If roleIDs Is Nothing Then

                    Dim auditTracker As New UserAuditTracker(_web, _previousPrincipalId)
                    roleList = auditTracker.GetRolesAddedSince(_occurredAt2)
                    ' Joined with a bare "," to match the stored Roles format. GetRoleNamesFromIds
                    ' later joins names with ", ".
                    roleIDs = String.Join(",", roleList.ToArray())
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "GetLastRoles", ex.Message)
            End Try

            Return roleIDs
        End Function

        ''' <summary>
        ''' Resolves a principal id to a display name by trying site groups first, then all users.
        ''' Only the second failure is logged, and an empty string is returned when neither lookup
        ''' succeeds.
        ''' </summary>
        Private Function GetPrincipalName(ByVal principalId As Integer) As String
            Dim principalName As String = String.Empty

            Try
                ' GetByID throws when the id is not a group, which is what sends control into the
                ' user lookup.
                principalName = _web.SiteGroups.GetByID(principalId).Name
            Catch ex As Exception
                Try
                    principalName = _web.AllUsers.GetByID(principalId).Name
                Catch nex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "GetPrincipalName", principalId, nex.Message)
                End Try
            End Try
            Return principalName
        End Function

        ''' <summary>
        ''' User-only variant of GetPrincipalName: no group lookup, and an empty string plus a log
        ''' entry when the id is not a user.
        ''' </summary>
        Private Function GetUserName(ByVal principalId As Integer) As String
            Dim userName As String = String.Empty

            Try
                userName = _web.AllUsers.GetByID(principalId).Name
            Catch ex As Exception

                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "GetUserName", principalId, ex.Message)

            End Try
            Return userName
        End Function

        ''' <summary>
        ''' Ids present in lastRoles but absent from currentRoles, in lastRoles order; duplicates in
        ''' lastRoles are kept. Example: last {"5","7"}, current {"7","9"} gives {"5"}.
        ''' </summary>
        Private Function GetRemovedRoles(ByVal lastRoles As List(Of String), ByVal currentRoles As List(Of String)) As List(Of String)
            Dim removedRoles As New List(Of String)

            For Each role As String In lastRoles
                If Not currentRoles.Contains(role) Then
                    removedRoles.Add(role)
                End If
            Next
            Return removedRoles
        End Function

        ''' <summary>
        ''' Mirror of GetRemovedRoles: ids in currentRoles missing from lastRoles. With last
        ''' {"5","7"} and current {"7","9"} the result is {"9"}.
        ''' </summary>
        Private Function GetAddedRoles(ByVal lastRoles As List(Of String), ByVal currentRoles As List(Of String)) As List(Of String)
            Dim addedRoles As New List(Of String)
            For Each currRole As String In currentRoles
                If Not lastRoles.Contains(currRole) Then
                    addedRoles.Add(currRole)
                End If
            Next
            Return addedRoles
        End Function

        ''' <summary>
        ''' Maps each numeric id to its role definition name on _web and joins the names with ", ".
        ''' For example, {"5","abc","7"} gives "NameOf5, NameOf7". Non-numeric entries are skipped
        ''' silently, and ids whose lookup throws are logged and skipped. An empty result gives
        ''' String.Empty.
        ''' </summary>
        Private Function GetRoleNamesFromIds(ByVal permLevels As List(Of String)) As String
            Dim roleNames As New List(Of String)
            Dim roleDefs As SPRoleDefinitionCollection = _web.RoleDefinitions

            Dim tempInt As Integer
            For Each perm As String In permLevels
                ' Reset so the log entry for a failed lookup never reports the previous
                ' iteration's id.
                tempInt = 0
                Try

                    If Integer.TryParse(perm, tempInt) Then
                        Dim roleDef As SPRoleDefinition = roleDefs.GetById(tempInt)
                        If Not roleDef Is Nothing Then roleNames.Add(roleDef.Name)
                    End If

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "GetRoleNames", "Unable to find out the role definition", tempInt, ex.Message)
                End Try
            Next

            If (roleNames.Count > 0) Then
                Return String.Join(", ", roleNames.ToArray())
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Single-id form of GetRoleNamesFromIds. A non-numeric id, an unknown definition or a
        ''' lookup error all yield String.Empty.
        ''' </summary>
        Private Function GetRoleNameFromId(ByVal roleID As String) As String
            Dim tempInt As Integer = 0
            Try
                If Integer.TryParse(roleID, tempInt) Then
                    Dim roleDef As SPRoleDefinition = _web.RoleDefinitions.GetById(tempInt)
                    If Not roleDef Is Nothing Then Return roleDef.Name
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SPAuditPermissionChangesHandler", "GetRoleNames", "Unable to find out the role definition", tempInt, ex.Message)
            End Try

            Return String.Empty
        End Function

    End Class

    ''' <summary>
    ''' Turns a web's SPRegionalSettings into human-readable strings for the report. Built with a
    ''' Nothing web, _regionalSettings stays Nothing; properties that read it directly then throw,
    ''' while those that read it inside a Try return their defaults.
    ''' </summary>
    Private Class RegionalSettingsFormatter
        Private _regionalSettings As SPRegionalSettings = Nothing

        Public Sub New(ByVal web As SPWeb)
            If Not web Is Nothing Then
                _regionalSettings = web.RegionalSettings
            End If
        End Sub

        Public ReadOnly Property LocaleName() As String
            Get
                Return GetLocaleName(_regionalSettings.LocaleId)
            End Get
        End Property

        Public ReadOnly Property CalendarName() As String
            Get
                Return GetCalendarName(_regionalSettings.CalendarType)
            End Get
        End Property

        Public ReadOnly Property AlternateCalendarName() As String
            Get
                Return GetCalendarName(_regionalSettings.AlternateCalendarType)
            End Get
        End Property

        Public ReadOnly Property WorkDaysText() As String
            Get
                Return GetWorkDaysText(_regionalSettings.WorkDays)
            End Get
        End Property

        Public ReadOnly Property TimeZoneName() As String
            Get
                Return _regionalSettings.TimeZone.Description
            End Get
        End Property

        Public ReadOnly Property ClockFormat() As String
            Get
                ' IIf returns Object, which the String property converts implicitly.
                Return IIf(_regionalSettings.Time24, "24 hour", "12 hour")
            End Get
        End Property

        Public ReadOnly Property FirstDayOfWeekName() As String
            Get
                Return GetFirstDayOfWeekName()
            End Get
        End Property

        Public ReadOnly Property FirstWeekOfYearName() As String
            Get
                Return GetFirstWeekOfYearName()
            End Get
        End Property

        ''' <summary>
        ''' Declared without a type, so the property is Object; callers receive the String produced
        ''' by FormatHour.
        ''' </summary>
        Public ReadOnly Property WorkDayStartText()
            Get
                Return FormatHour(_regionalSettings.WorkDayStartHour)
            End Get
        End Property

        Public ReadOnly Property WorkDayEndText()
            Get
                Return FormatHour(_regionalSettings.WorkDayEndHour)
            End Get
        End Property

        ''' <summary>
        ''' Maps the numeric calendar type to a name. Case 2, 4, 13, 14 and 15 and any value not
        ''' listed deliberately leave the text empty.
        ''' </summary>
        Private Function GetCalendarName(ByVal calType As Short) As String
            Dim calendarText As String = ""
            Try
                Select Case calType
                    Case 0
                        calendarText = "None"
                    Case 1
                        calendarText = "Gregorian"
                    Case 2, 4, 13, 14, 15
                    Case 3
                        calendarText = "Japanese Emperor Era"
                    Case 5
                        calendarText = "Korean Tangun Era"
                    Case 6
                        calendarText = "Hijri"
                    Case 7
                        calendarText = "Buddhist"
                    Case 8
                        calendarText = "Hebrew Lunar"
                    Case 9
                        calendarText = "Gregorian Middle East French Calendar"
                    Case 10
                        calendarText = "Gregorian Arabic Calendar"
                    Case 11
                        calendarText = "Gregorian Transliterated English Calendar"
                    Case 12
                        calendarText = "Gregorian Transliterated French Calendar"
                    Case 16
                        calendarText = "Saka Era"
                End Select
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetCalenderType", ex.Message)
            End Try

            Return calendarText
        End Function

        ''' <summary>
        ''' Three bitmask values get fixed phrases, matching the bit layout decoded in
        ''' GetWeeklyWorkDays: 127 (all seven bits), 63 (bits 0 to 5) and 62 (bits 1 to 5). Any
        ''' other mask is listed day by day.
        ''' </summary>
        Private Function GetWorkDaysText(ByVal workDays As Short) As String
            Dim workDayString As String = ""
            Try

                If workDays = 127 Then
                    workDayString = "All days"
                ElseIf workDays = 63 Then
                    workDayString = "Monday to Saturday"
                ElseIf (workDays = 62) Then
                    workDayString = "Monday to Friday"
                Else
                    workDayString = GetWeeklyWorkDays(workDays)
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetWorkDays()", ex.Message)
            End Try

            Return workDayString
        End Function

        ''' <summary>
        ''' Decodes a 7-bit work-day mask where bit 6 is Sunday and bit 0 is Saturday. Returns an
        ''' Object holding the comma-separated day names in Sun to Sat order. Bits above 6 are
        ''' ignored, and a mask of 0 gives an empty string.
        ''' </summary>
        Private Function GetWeeklyWorkDays(ByVal wd As Short)
            Dim weekly As String = ""

            Try
                Dim binary As String = ""

                ' Appends remainders, so the string holds bits least-significant first: binary(0)
                ' is bit 0. For example, 65 becomes "1000001".
                While wd > 0
                    If (Not String.IsNullOrEmpty(binary)) Then
                        binary &= wd Mod 2
                    Else
                        binary = wd Mod 2
                    End If

                    wd = wd \ 2
                End While

                Dim zeros As Short = 7

                ' Padding goes on the right, which is the high-bit end, so indexes 0 to 6 always
                ' exist even for small masks such as 1 ("1" becomes "1000000").
                If (binary.Length < 7) Then
                    zeros = 7 - binary.Length
                    While (zeros > 0)
                        binary += "0"
                        zeros -= 1
                    End While
                End If

                Dim eachDay As Char()

                eachDay = binary.ToCharArray()

                weekly = ""

                ' Index 6 (value 64) is Sunday and index 0 (value 1) is Saturday. Mask 65
                ' therefore yields "Sun, Sat", and 62 would yield "Mon, Tue, Wed, Thu, Fri".
                If (eachDay(6) = "1") Then
                    weekly += "Sun"
                End If
                If (eachDay(5) = "1") Then
                    weekly = IIf(String.IsNullOrEmpty(weekly), "Mon", weekly & ", Mon")
                End If
                If (eachDay(4) = "1") Then
                    weekly = IIf(String.IsNullOrEmpty(weekly), "Tue", weekly & ", Tue")
                End If
                If (eachDay(3) = "1") Then
                    weekly = IIf(String.IsNullOrEmpty(weekly), "Wed", weekly & ", Wed")
                End If
                If (eachDay(2) = "1") Then
                    weekly = IIf(String.IsNullOrEmpty(weekly), "Thu", weekly & ", Thu")
                End If
                If (eachDay(1) = "1") Then
                    weekly = IIf(String.IsNullOrEmpty(weekly), "Fri", weekly & ", Fri")
                End If
                If (eachDay(0) = "1") Then
                    weekly = IIf(String.IsNullOrEmpty(weekly), "Sat", weekly & ", Sat")
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetWeeklyWorkDays()", ex.Message)
            End Try

            Return weekly
        End Function

        ''' <summary>
        ''' Day numbers run 0 for Sunday to 6 for Saturday. Out-of-range values, or a failed read,
        ''' return an empty string.
        ''' </summary>
        Private Function GetFirstDayOfWeekName() As String
            Dim firstdayofweek As String = ""
            Try
                Select Case _regionalSettings.FirstDayOfWeek
                    Case 0
                        firstdayofweek = "Sunday"
                    Case 1
                        firstdayofweek = "Monday"
                    Case 2
                        firstdayofweek = "Tuesday"
                    Case 3
                        firstdayofweek = "Wednesday"
                    Case 4
                        firstdayofweek = "Thursday"
                    Case 5
                        firstdayofweek = "Friday"
                    Case 6
                        firstdayofweek = "Saturday"
                End Select
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetFirstDayOfWeek", ex.Message)
            End Try

            Return firstdayofweek
        End Function

        ''' <summary>
        ''' Values 0 to 2 map to the three first-week rules. Anything else returns an empty string.
        ''' </summary>
        Private Function GetFirstWeekOfYearName() As String
            Dim firstweekofyear As String = ""
            Try
                Select Case _regionalSettings.FirstWeekOfYear
                    Case 0
                        firstweekofyear = "Starts on Jan 1"
                    Case 1
                        firstweekofyear = "First full week"
                    Case 2
                        firstweekofyear = "First 4-day week"
                End Select
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetFirstWeekOfYear()", ex.Message)
            End Try

            Return firstweekofyear
        End Function

        ''' <summary>
        ''' Converts minutes after midnight to a whole-hour 12-hour label, dropping the minutes. For
        ''' example, 0 to 59 gives "12 AM", 540 gives "9 AM", 720 to 779 gives "12 PM", and 1020
        ''' gives "17 - 12", that is "5 PM".
        ''' </summary>
        Private Function FormatHour(ByVal timeInMins As Short) As String
            Dim timeInHrs As String = "12 AM"
            Try
                If timeInMins \ 60 = 0 Then
                    timeInHrs = "12 AM"
                ElseIf timeInMins \ 60 = 12 Then
                    timeInHrs = "12 PM"
                ElseIf timeInMins > 720 Then
                    timeInHrs = timeInMins \ 60
                    timeInHrs = (CDbl(timeInHrs) - 12) & " PM"
                Else
                    timeInHrs = timeInMins \ 60
                    timeInHrs = timeInHrs & " AM"
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WorkHour()", ex.Message)
            End Try
            Return timeInHrs
        End Function

        ''' <summary>
        ''' The default text doubles as the result when the id is 1033 and when no installed locale
        ''' matches. Otherwise every locale is scanned and the last matching LCID supplies the
        ''' display name.
        ''' </summary>
        Private Function GetLocaleName(ByVal locale As UInteger) As String
            Dim localeText As String = "English (United States)"
            Try
                If locale = 1033 Then
                    localeText = "English (United States)"
                Else

                    For Each siteLocale As SPLocale In _regionalSettings.Locales
                        If locale = siteLocale.LCID Then
                            localeText = siteLocale.DisplayName
                        End If
                    Next
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetLocale()", ex.Message)
            End Try
            Return localeText
        End Function
    End Class

#End Region

End Class

#Region "Friend classes"
''' <summary>
''' Rebuilds the set of role ids most recently granted to one principal by reading role-binding
''' update entries from the site collection audit log.
''' </summary>
Friend Class UserAuditTracker
    Private _userId As Integer
    Private _currentWeb As SPWeb
    ''' <summary>
    ''' No code here assigns _siteAuditGroup or _siteAuditUser, so they stay Nothing.
    ''' </summary>
    Private _siteAuditGroup As SPGroup = Nothing
    Private _siteAuditUser As SPUser = Nothing

    Public Sub New(ByVal web As SPWeb, ByVal userId As Integer)
        _currentWeb = web
        _userId = userId
    End Sub
    ' Properties
    Private ReadOnly Property IsUserPrincipal() As Boolean
        Get
            Dim result As Boolean = True
            Try
                Dim userPrincipal As SPUser = _currentWeb.Users.GetByID(_userId)
                result = (Not userPrincipal Is Nothing AndAlso (Not userPrincipal.IsDomainGroup))
            Catch ex As Exception
                result = False
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "IsUserPrincipal", _currentWeb.Url, _userId, ex.Message)
            End Try
            Return result
        End Get
    End Property
    ' Methods
    Public Function CreateAuditQuery(ByVal toUtc As DateTime) As SPAuditQuery
        ' Reads only role-binding updates, ending one second before toUtc. Entries are not narrowed
        ' to a user (RestrictToUser keeps the entries that user performed, not the changes made to
        ' the principal); GetRolesAddedSince filters them by principalid. On error the query may be
        ' Nothing or only partly set up.
        Dim query As SPAuditQuery = Nothing
        Try
            query = New SPAuditQuery(_currentWeb.Site)
            If Not query Is Nothing Then
                query.AddEventRestriction(SPAuditEventType.SecRoleBindUpdate)
                query.SetRangeEnd(toUtc.AddSeconds(-1))
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "CreateAuditQuery", _currentWeb.Url, toUtc, _userId, ex.Message)
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Despite the name, toUtc is the upper bound: only entries ending one second before it are
    ''' read. Walks the returned entries from the last index backwards, keeps those whose
    ''' principalid equals _userId, and collects the roleid of each "ensure added" operation.
    ''' Collection stops at the first matching entry whose Occurred differs from the first match, so
    ''' only one timestamp's batch of grants is returned.
    ''' </summary>
    Public Function GetRolesAddedSince(ByVal toUtc As DateTime) As List(Of String)
        Dim permList As New List(Of String)()
        Try
            Dim query As SPAuditQuery = CreateAuditQuery(toUtc)

            Dim audit As SPAudit = _currentWeb.Audit
            Dim entries As SPAuditEntryCollection = audit.GetEntries(query)

            Dim currDateTime As DateTime = DateTime.MinValue

            If entries.Count > 0 Then
                For i As Integer = entries.Count - 1 To 0 Step -1
                    Dim entry As SPAuditEntry = entries(i)
                    Dim auditDom As New XmlDocument()
                    ' EventData is an XML fragment without a single root, so it is wrapped in an
                    ' EventData element before parsing. FirstChild is then that wrapper, and its
                    ' indexer looks up the named child elements.
                    auditDom.LoadXml(String.Format("<EventData>{0}</EventData>", entry.EventData))

                    Dim principalIdElem As XmlElement = auditDom.FirstChild("principalid")

                    ' CInt throws on non-numeric text. That exception lands in the outer Catch,
                    ' which returns the ids gathered so far.
                    If Not principalIdElem Is Nothing AndAlso CInt(principalIdElem.InnerText) = _userId Then

                        ' The first match seeds currDateTime. A later match with a different
                        ' timestamp ends the scan and returns the batch collected so far.
                        If currDateTime <> entry.Occurred AndAlso currDateTime <> DateTime.MinValue Then
                            Return permList
                        End If

                        currDateTime = entry.Occurred

                        Dim roleIdElem As XmlElement = auditDom.FirstChild("roleid")

                        If Not roleIdElem Is Nothing Then

                            Dim roleId As Integer = CInt(roleIdElem.InnerText)

                            ' The query will return all modified permissions. We are interested in removing the 'ensure removed' permissions and identifying the ones that are added.
                            Dim operationElem As XmlElement = auditDom.FirstChild("operation")
                            ' Entries whose operation element is absent throw here and also end
                            ' the scan through the outer Catch, returning the partial list.
                            If operationElem.InnerText = "ensure added" Then
                                permList.Add(CStr(roleId))
                            End If
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "GetLastPermissionOn", _currentWeb.Url, toUtc, _userId, ex.Message)
        End Try
        Return permList
    End Function
End Class
#End Region
