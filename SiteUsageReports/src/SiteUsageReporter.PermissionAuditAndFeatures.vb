' Collects SharePoint audit entries about permission changes, permission inheritance and
' permission levels, along with site feature and regional settings details, and saves each item as
' a row through the shared _reportTable and _reportAdapter. The audit writers take a web and its
' audit entry collection. For each entry they parse its EventData XML, resolve user names through
' CommonFunctions2, convert the time to the web's local time and send the row to the database at
' once. The feature and regional-settings methods handle one web and, when _reportScope is 1 or 2,
' call themselves for each subweb, clearing the table after every saved row. All methods share the
' progress counters and _reportName, report status through UpdateProgressStatus2 and stop early
' when NeedToCancelReportDataCollection2 returns True. Most failures are logged through ErrorLog
' and skipped rather than raised.
Imports System.Data.SqlClient


Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Administration
Imports System.Web

Imports Microsoft.SharePoint

Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter


#Region "Global Declarations"

#End Region

#Region "Write into DB"

#Region "Audit"
    ''Writes the permission changed audit entries of the web into DB
    Public Sub WritePermissionChangedAudit(ByVal objWeb As SPWeb, ByVal collAuditEntry As SPAuditEntryCollection)
        ' With Resume Next, a failing statement is skipped and Err keeps its number. Err.Number is
        ' only checked right after an Err.Clear, so errors at other points go unreported until the
        ' next clear.
        On Error Resume Next
        Dim objAuditEntry As SPAuditEntry
        Dim xmlDocument As New Xml.XmlDocument
        Dim principalName As String = ""
        Dim performedBy As String
        Dim xmlElement As Xml.XmlElement
        Dim principalId As String
        Dim colObjInfo As SPUserCollection


        Err.Clear()
        ' The site user collection is read once here and reused for every entry's Performed By
        ' lookup.
        colObjInfo = objWeb.SiteUsers
        If Err.Number Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        End If
        If Not objWeb Is Nothing Then
            For Each objAuditEntry In collAuditEntry
                If NeedToCancelReportDataCollection2() Then Exit Sub
                ' The counter is shared across calls, so the percentage covers the whole run, not
                ' just this web. For example, 3 processed of _totalCount 12 gives CInt(3 / 12 *
                ' 100) = 25.
                _processedCount2 = _processedCount2 + 1
                UpdateProgressStatus2("Retrieving permission changed audit details in '" & objWeb.Title & "'", CInt(_processedCount2 / _totalCount * 100))
                If Not objAuditEntry.EventData Is Nothing Then
                    Err.Clear()
                    ' EventData can hold several sibling elements. Wrapping it in one <xml> root
                    ' lets it load as a well-formed document whose first child is that wrapper.
                    xmlDocument.LoadXml("<xml>" & objAuditEntry.EventData & "</xml>")
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If

                    ''Adding new row
                    Dim drRow As DataRow
                    ' NewRow gives the row the report table's columns, so every name assigned
                    ' below must exist in _reportTable or the assignment fails.
                    drRow = _reportTable.NewRow()
                    drRow("Web URL") = objWeb.Url
                    drRow("Web Title") = objWeb.Title
                    drRow("URL") = objAuditEntry.DocLocation

                    ''Get group or user name of the principal
                    principalName = ""
                    If Not xmlDocument Is Nothing Then
                        xmlElement = Nothing
                        ' The XmlNode string indexer returns the first child element with that
                        ' name, or Nothing when there is none, which the next check handles.
                        xmlElement = xmlDocument.ChildNodes(0)("principalid")
                        If Not xmlElement Is Nothing Then
                            principalId = xmlElement.InnerText
                            ' The principal id from the event data is resolved against the web to
                            ' a group or user name; that name goes into the Groups/Users column.
                            principalName = CommonFunctions2.GetGroupOrUserName(objWeb, principalId)
                            xmlElement.InnerText = principalId
                        End If
                    End If
                    drRow("Groups/Users") = principalName

                    Err.Clear()
                    ' Audit times are UTC; they are shifted into the web's own regional time zone
                    ' before being stored.
                    drRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEntry.Occurred)
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If

                    ' UserId is the account that carried out the change, looked up in the site
                    ' users fetched at the start.
                    principalId = CStr(objAuditEntry.UserId)
                    performedBy = CommonFunctions2.GetUserById(colObjInfo, principalId)
                    drRow("Performed By") = performedBy
                    Err.Clear()
                    ' Update is called for every row, so each entry is written on its own and a
                    ' failure affects only that entry. A successful Update accepts the changes, so
                    ' earlier rows stay in the table as unchanged and are not sent again.
                    _reportTable.Rows.Add(drRow)
                    If Not drRow Is Nothing Then drRow = Nothing
                    _reportAdapter.Update(_reportTable)
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionChangedAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                        ' Rolls back the pending added row so it is not resent with the next
                        ' entry's Update.
                        _reportTable.RejectChanges()
                    End If
                End If
            Next
        End If
    End Sub

    ''Writes the permission inheritance changed audit entries of the web into DB
    Public Sub WritePermissionInheritanceAudit(ByVal objWeb As SPWeb, ByVal collAuditEntry As SPAuditEntryCollection)
        ' Same Resume Next pattern as the permission-changed writer: only errors right after an
        ' Err.Clear are logged.
        On Error Resume Next
        Dim objAuditEntry As SPAuditEntry
        Dim xmlDocument As New Xml.XmlDocument
        Dim performedBy As String
        Dim colObjInfo As SPUserCollection


        Err.Clear()
        colObjInfo = objWeb.SiteUsers
        If Err.Number Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionInheritanceChangedAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        End If

        If Not objWeb Is Nothing Then
            ' When marquee text is set, the marquee is switched off before per-entry percentage
            ' progress starts.
            If Not String.IsNullOrEmpty(_marqueeText) Then TaskRunnerEvents.OnTaskRunnerMarquee(False)
            For Each objAuditEntry In collAuditEntry
                If NeedToCancelReportDataCollection2() Then Exit Sub
                _processedCount2 = _processedCount2 + 1
                UpdateProgressStatus2("Retrieving permission inheritance changed audit details in '" & objWeb.Title & "'", CInt(_processedCount2 / _totalCount * 100))
                If Not objAuditEntry.EventData Is Nothing Then
                    Err.Clear()
                    xmlDocument.LoadXml("<xml>" & objAuditEntry.EventData & "</xml>")
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionInheritanceChangedAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If

                    ''Adding new row
                    Dim drRow As DataRow
                    drRow = _reportTable.NewRow()
                    drRow("Web URL") = objWeb.Url
                    drRow("Web Title") = objWeb.Title
                    ' The audit event type's enum name goes into the Event Name column, so rows
                    ' from different inheritance events can be told apart.
                    drRow("Event Name") = objAuditEntry.Event.ToString()

                    If Not xmlDocument Is Nothing Then
                        ' For inheritance events the URL comes from the event data's url element
                        ' rather than the entry's DocLocation.
                        drRow("URL") = xmlDocument.ChildNodes(0)("url").InnerText
                    End If

                    Err.Clear()
                    drRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEntry.Occurred)
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionInheritanceChangedAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If

                    ' The performing user's numeric id is converted to a string for lookup in the
                    ' site users collection read at the start.
                    Dim principalId As String = CStr(objAuditEntry.UserId)
                    performedBy = CommonFunctions2.GetUserById(colObjInfo, principalId)
                    drRow("Performed By") = performedBy

                    Err.Clear()
                    _reportTable.Rows.Add(drRow)
                    If Not drRow Is Nothing Then drRow = Nothing
                    ' Each row is sent on its own; on failure the pending row is rolled back below
                    ' so later Updates do not retry it.
                    _reportAdapter.Update(_reportTable)
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionInheritanceChangedAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                        _reportTable.RejectChanges()
                    End If
                End If
            Next
        End If
    End Sub

    ''Writes the permission level audit entries of the web into DB
    Public Sub WritePermissionLevelAudit(ByVal objWeb As SPWeb, ByVal collAuditEntry As SPAuditEntryCollection)
        ' Same Resume Next pattern as the other audit writers. The permission-level lookup below
        ' also runs under it, so a failure there leaves Base Permissions empty and the row is
        ' still saved.
        On Error Resume Next
        Dim objAuditEntry As SPAuditEntry
        Dim drRow As DataRow
        Dim xmlDocument As New Xml.XmlDocument
        Dim performedBy As String
        Dim objRoleDefinition As SPRoleDefinition
        Dim roleDefName As String
        Dim colObjInfo As SPUserCollection


        Err.Clear()
        colObjInfo = objWeb.SiteUsers
        If Err.Number Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionLevelAuditInfoIntoDB() - Get User Name", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        End If

        If Not objWeb Is Nothing Then
            For Each objAuditEntry In collAuditEntry
                If NeedToCancelReportDataCollection2() Then Exit Sub
                _processedCount2 = _processedCount2 + 1
                ' The progress percentage uses the same shared counter and _totalCount as the
                ' other audit writers.
                UpdateProgressStatus2("Retrieving audit details for permission levels in '" & objWeb.Title & "'", CInt(_processedCount2 / _totalCount * 100))
                If Not objAuditEntry.EventData Is Nothing Then
                    Err.Clear()
                    xmlDocument.LoadXml("<xml>" & objAuditEntry.EventData & "</xml>")
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionLevelAuditInfoIntoDB() - Load XML Document", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If

                    ''Adding new row
                    drRow = _reportTable.NewRow()
                    drRow("Web URL") = objWeb.Url
                    drRow("Web Title") = objWeb.Title
                    drRow("URL") = objAuditEntry.DocLocation

                    If Not xmlDocument Is Nothing Then
                        ' _reportName selects the column. The deleted report stores the permission
                        ' level's id from the event data, and every other report stores its name.
                        If _reportName = "Audit Permission Level Deleted" Then
                            drRow("Permission Level ID") = xmlDocument.ChildNodes(0)("id").InnerText
                        Else
                            drRow("Permission Level") = xmlDocument.ChildNodes(0)("name").InnerText
                        End If
                    End If

                    Err.Clear()
                    drRow("Occurred") = objWeb.RegionalSettings.TimeZone.UTCToLocalTime(objAuditEntry.Occurred)
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionLevelAuditInfoIntoDB() - Get Time", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                    End If

                    Dim principalId As String = CStr(objAuditEntry.UserId)
                    performedBy = CommonFunctions2.GetUserById(colObjInfo, principalId)
                    drRow("Performed By") = performedBy

                    ' Only the modified report fills Base Permissions. The role definition is
                    ' found by the id in the event data, and the perm value is parsed as an
                    ' unsigned 64-bit number.
                    If _reportName = "Audit Permission Level Modified" Then
                        objRoleDefinition = objWeb.RoleDefinitions.GetById(CInt(xmlDocument.ChildNodes(0)("id").InnerText))
                        ' The parsed number is cast to the SPBasePermissions flags enum and set on
                        ' the role definition. ToString on a flags enum lists the set flag names
                        ' joined by commas, and that text is what gets stored.
                        objRoleDefinition.BasePermissions = CType(CULng(xmlDocument.ChildNodes(0)("perm").InnerText), SPBasePermissions)
                        roleDefName = objRoleDefinition.BasePermissions.ToString()
                        drRow("Base Permissions") = roleDefName
                    End If

                    Err.Clear()
                    _reportTable.Rows.Add(drRow)
                    If Not drRow Is Nothing Then drRow = Nothing
                    ' Row-by-row Update as in the other audit writers; a failed row is rolled back
                    ' so it is not resent.
                    _reportAdapter.Update(_reportTable)
                    If Err.Number Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSitePermissionLevelAuditInfoIntoDB() - Update Recordset", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
                        _reportTable.RejectChanges()
                    End If
                End If

            Next
        End If
    End Sub

#End Region

#Region "Locale, TimeFormat, Regional settings, User range outs permission,site features, 2003 theme" 

    ''' <summary>Write Site Feature Information</summary>
    ''' <param name="objSPFeatures" type="Microsoft.SharePoint.SPFeatureCollection">
    '''     <para>
    ''' Feature collection </para>
    ''' </param>
    ''' <param name="strWebUrl"> webUrl </param>
    ''' <param name="strWebTitle"> webTitle </param>
    ''' <remarks>strWebUrl and strWebTitle are written with each feature row</remarks>
    Private Sub WriteSiteFeatureInfoIntoDB(ByVal objSPFeatures As Microsoft.SharePoint.SPFeatureCollection, ByRef strWebUrl As String, ByRef strWebTitle As String)
        ' GetSharePointLocaleId fills iLocaleId and returns True on success. Feature titles and
        ' descriptions are then read in that culture, and nothing is written when it fails.
        Dim iLocaleId As Integer
        If CommonFunctions2.GetSharePointLocaleId(iLocaleId) = True Then
            Dim cultureForLocale As New System.Globalization.CultureInfo(iLocaleId)
            Try
                Dim feature As Microsoft.SharePoint.SPFeature
                ' Nested Try blocks keep one failing feature or dependency from stopping the rest;
                ' each level logs its own failure and moves on.
                For Each feature In objSPFeatures
                    Try
                        Dim featureDefinition As Microsoft.SharePoint.Administration.SPFeatureDefinition
                        featureDefinition = feature.Definition

                        Try
                            ' Declared inside the feature loop, so it is False again for each
                            ' feature. The status message is therefore shown once per feature that
                            ' writes a row.
                            Dim beforeDeployment As Boolean = False
                            ' A feature with activation dependencies produces one row per
                            ' dependency, repeating the feature columns. A feature without them
                            ' produces a single row from the Else branch.
                            If feature.Definition.ActivationDependencies.Count > 0 Then
                                Dim actionDependencies As Microsoft.SharePoint.SPFeatureDependencyCollection
                                actionDependencies = featureDefinition.ActivationDependencies
                                ' At this point the innermost loop is the feature loop, so
                                ' Continue For skips to the next feature without writing a row.
                                If actionDependencies Is Nothing Then Continue For

                                For Each actionDependency As Microsoft.SharePoint.SPFeatureDependency In actionDependencies
                                    Try
                                        Dim drNewRow As DataRow
                                        drNewRow = _reportTable.NewRow()
                                        drNewRow("Web URL") = strWebUrl
                                        drNewRow("Web Title") = strWebTitle
                                        drNewRow("Feature Name") = feature.Definition.GetTitle(cultureForLocale)
                                        drNewRow("Feature Folder Name") = feature.Definition.DisplayName
                                        drNewRow("Description") = feature.Definition.GetDescription(cultureForLocale)
                                        Try
                                            ' The dependency is named through the farm's feature
                                            ' definitions by FeatureId. A lookup failure is logged
                                            ' and the column left unset, but the row is still
                                            ' saved.
                                            drNewRow("Action Dependency Feature") = feature.Definition.Farm.FeatureDefinitions.Item(actionDependency.FeatureId).DisplayName
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- get actionDependency name from farm", ex.Message)
                                        End Try
                                        drNewRow("Hidden") = feature.Definition.Hidden.ToString()
                                        drNewRow("Version") = feature.Version.Major & "." & feature.Version.Minor
                                        _reportTable.Rows.Add(drNewRow)
                                        If Not drNewRow Is Nothing Then drNewRow = Nothing
                                        _reportAdapter.Update(_reportTable)
                                        ' Clearing after each Update keeps at most one row in the
                                        ' table. Every saved row is sent and then discarded, so
                                        ' the table does not grow over a large farm.
                                        _reportTable.Rows.Clear()
                                        If beforeDeployment = False Then
                                            ' IIf falls back to the URL when the title is empty; a
                                            ' web titled "" at a given URL is reported by that
                                            ' URL.
                                            UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(Not strWebTitle = "", strWebTitle, strWebUrl) & "'", 0)
                                            beforeDeployment = True
                                        End If
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- add feature details into DB (dependency)", ex.Message)
                                    End Try
                                Next
                                actionDependencies = Nothing
                            Else
                                Try
                                    Dim drNewRow As DataRow
                                    drNewRow = _reportTable.NewRow()
                                    drNewRow("Web URL") = strWebUrl
                                    drNewRow("Web Title") = strWebTitle
                                    drNewRow("Feature Name") = feature.Definition.GetTitle(cultureForLocale)
                                    drNewRow("Feature Folder Name") = feature.Definition.DisplayName
                                    drNewRow("Description") = feature.Definition.GetDescription(cultureForLocale)
                                    drNewRow("Hidden") = feature.Definition.Hidden.ToString()
                                    drNewRow("Version") = feature.Version.Major & "." & feature.Version.Minor
                                    _reportTable.Rows.Add(drNewRow)
                                    If Not drNewRow Is Nothing Then drNewRow = Nothing
                                    _reportAdapter.Update(_reportTable)
                                    ' Cleared after each single-row Update, as in the dependency
                                    ' branch.
                                    _reportTable.Rows.Clear()
                                    If beforeDeployment = False Then
                                        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & IIf(Not strWebTitle = "", strWebTitle, strWebUrl) & "'", 0)
                                        beforeDeployment = True
                                    End If

                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- add feature details into DB", ex.Message)
                                End Try
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- get actionDependencies", ex.Message)
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()- get featureDefinition", ex.Message)
                    End Try
                Next

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()", ex.Message)
            End Try
        Else
            ' Without a locale id no feature rows are written for this web. The subweb walk in the
            ' caller still continues.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteFeatureInfoIntoDB()", "Unable to gel SharePoint locale id")
        End If

    End Sub
    ''' <summary>Gets Site Features from web and writes Site Features</summary>
    ''' <param name="objWeb" type="Microsoft.SharePoint.SPWeb">
    '''     <para>
    '''         The web object from which site feature collection needs to be retrieved 
    '''     </para>
    ''' </param>
    ''' <remarks></remarks>
    Private Sub GetSiteFeaturesFromWeb(ByVal objWeb As Microsoft.SharePoint.SPWeb)
        If objWeb Is Nothing = False Then
            ' The status line names _siteUrl, the report's site, not the web currently being
            ' processed.
            UpdateProgressStatus2("Working on '" & _siteUrl & "'", 0)
            Dim objSPFeatures As Microsoft.SharePoint.SPFeatureCollection
            Dim strWebUrl As String = ""
            Dim strWebTitle As String = ""
            ''get web title and web url in case of error
            Try
                strWebUrl = objWeb.Url
                strWebTitle = objWeb.Title
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesFromWeb()", ex.Message)
            End Try

            Try

                objSPFeatures = objWeb.Features
                ' The strings are passed ByRef but WriteSiteFeatureInfoIntoDB only reads them for
                ' each row.
                WriteSiteFeatureInfoIntoDB(objSPFeatures, strWebUrl, strWebTitle)

                objSPFeatures = Nothing
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesFromWeb()", ex.Message & vbTab & objWeb.Url)
            End Try
            ' For scope values 1 and 2 the method recurses into every subweb the current user can
            ' access. Any other value processes only the given web.
            If _reportScope = 2 Or _reportScope = 1 Then

                Try
                    Dim objSubWebs As Microsoft.SharePoint.SPWebCollection
                    objSubWebs = objWeb.GetSubwebsForCurrentUser
                    If Not objSubWebs Is Nothing Then

                        Try
                            For Each xyz As SPWeb In objSubWebs
                                Try
                                    ' The permission check runs on each subweb before its features
                                    ' are read.
                                    CheckSitePermission2(xyz)
                                    ' Exit Sub ends only this level of the recursion. Each parent
                                    ' checks the cancel flag again before its next subweb, so
                                    ' cancellation unwinds the whole walk.
                                    If NeedToCancelReportDataCollection2() Then Exit Sub
                                    GetSiteFeaturesFromWeb(xyz)
                                Finally
                                    ' Finally disposes each subweb even when the cancellation exit
                                    ' or an exception leaves the loop.
                                    xyz.Dispose()
                                End Try
                            Next

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesFromWeb()-get each child web in web collection", ex.Message & vbTab & objWeb.Url)
                        End Try

                        objSubWebs = Nothing
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteFeaturesFromWeb()-get child webs: " & objWeb.Url, ex.Message)
                End Try
            End If
        End If
    End Sub
    ''' <summary>Write Site Regional Settings Information</summary>
    ''' <param name="objWeb" type="Microsoft.SharePoint.SPWeb">
    '''     <para>
    ''' The web object from which site regional setting collection needs to be retrieved</para>
    ''' </param>
    ''' <remarks></remarks>
    Private Sub WriteSiteRegionalSettingsInfoIntoDB(ByVal objWeb As Microsoft.SharePoint.SPWeb)
        ' The handler at ErrorCheck logs the error and resumes at the next statement, so this
        ' works like Resume Next with logging at every failure point.
        On Error GoTo ErrorCheck

        Dim drNewRow As DataRow
        Dim blnDisplayText As Boolean
        Dim defaultRegionalSettings As RegionalSettingsFormatter
        Dim subWebs As Microsoft.SharePoint.SPWebCollection
        Dim subWeb As SPWeb
        If Not objWeb Is Nothing Then
            ' Only a web whose URL passes IsValidUrl gets a regional settings row. Its subwebs are
            ' still walked below either way.
            If CommonFunctions2.IsValidUrl(objWeb.Url, _isScheduledTask, False, Nothing) = True Then

                ' RegionalSettingsFormatter turns the web's regional settings into the display
                ' text stored in each column below.
                defaultRegionalSettings = New RegionalSettingsFormatter(objWeb)
                ' Reset on every call, so the status message appears once for each web that gets a
                ' row.
                blnDisplayText = False
                If defaultRegionalSettings Is Nothing = False Then

                    drNewRow = _reportTable.NewRow()
                    drNewRow("Web URL") = objWeb.Url
                    drNewRow("Web Title") = objWeb.Title
                    drNewRow("Locale") = defaultRegionalSettings.LocaleName
                    drNewRow("Time Zone") = defaultRegionalSettings.TimeZoneName
                    drNewRow("Calendar") = defaultRegionalSettings.CalendarName
                    drNewRow("Alternate Calendar") = defaultRegionalSettings.AlternateCalendarName
                    drNewRow("Work Days") = defaultRegionalSettings.WorkDaysText
                    drNewRow("First Day of Week") = defaultRegionalSettings.FirstDayOfWeekName
                    drNewRow("First Week of Year") = defaultRegionalSettings.FirstWeekOfYearName
                    drNewRow("Start Time") = defaultRegionalSettings.WorkDayStartText
                    drNewRow("End Time") = defaultRegionalSettings.WorkDayEndText
                    drNewRow("Time Format") = defaultRegionalSettings.ClockFormat

                    _reportTable.Rows.Add(drNewRow)
                    ' Single-row Update followed by a clear, as in the feature writer, so the
                    ' table never holds more than one row.
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    If blnDisplayText = False Then
                        UpdateProgressStatus2("Retrieving " & _reportName & " information for '" & objWeb.Url & "'", 0)
                        blnDisplayText = True
                    End If
                    If drNewRow Is Nothing = False Then
                        drNewRow = Nothing
                    End If
                    defaultRegionalSettings = Nothing

                End If
            End If
            ' Scope values 1 and 2 walk subwebs recursively, the same as the feature report.
            If _reportScope = 2 Or _reportScope = 1 Then
                subWebs = objWeb.GetSubwebsForCurrentUser
                For Each subWeb In subWebs
                    ' On cancellation the current subweb is disposed before leaving, since the
                    ' dispose at the end of the loop body would be skipped.
                    If NeedToCancelReportDataCollection2() = True Then
                        subWeb.Dispose()
                        Exit Sub
                    End If
                    CheckSitePermission2(subWeb)
                    ' Each recursive call handles its own errors through its own ErrorCheck
                    ' handler, so a failure in one subweb does not end this loop.
                    WriteSiteRegionalSettingsInfoIntoDB(subWeb)
                    subWeb.Dispose()
                Next
                subWebs = Nothing
            End If
        End If
        ' Keeps normal completion from falling through into the error handler.
        Exit Sub
ErrorCheck:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteRegionalSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
        ' Resume Next continues after the failing statement, so a bad column or a failed Update is
        ' logged and the walk goes on.
        Resume Next
    End Sub

#End Region

#End Region

End Class
