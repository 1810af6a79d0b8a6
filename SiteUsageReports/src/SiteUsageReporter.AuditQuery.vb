' Gathers SharePoint audit entries for the report named in _reportName and turns audit-mask
' changes into readable setting names. RunAuditReport picks the webs, either every site
' collection's root web in a web application or the single web at _siteUrl, and passes each one to
' CollectAuditInformation. That method computes a date window from _dateSelection into the shared
' Common.ReportStartDate/ReportEndDate and builds an SPAuditQuery filtered by event types and that
' window. It then hands the entries to a RunAuditReport overload that takes the web. For "Audit
' Settings Changes", BuildAuditSettingsTable also fills SettingsTable, using
' FormatAuditEventNames, CollectEventMaskKeys and IsKnownAuditMask, which share the SettingsById
' dictionary and the SettingIds list. Most failures are absorbed by On Error Resume Next and only
' logged after checks of Err.Number.
Imports System.Xml
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Read by CollectAuditInformation: "Today", "Yesterday", "This Week", "Last Week", "Last N
    ''' Days" or "Custom"; any other value leaves the Common start and end dates as they were.
    ''' </summary>
    Private _dateSelection As String

    Public Sub RunAuditReport()

        UpdateProgressStatus2("Working on '" & _siteUrl & "'", 0)
        Err.Clear()

        ' Scope 1 treats _siteUrl as a web application address and walks all its site collections;
        ' any other value opens _siteUrl as one site.
        If _reportScope = 1 Then

            Dim objSPSiteColl As SPSiteCollection
            Dim objSPWebApp As SPWebApplication
            Dim strLastURL As String = String.Empty
            Dim intRowID As Integer = 0

            ' If no web application contains the URL, the run ends here with nothing logged.
            objSPWebApp = SPWebApplication.Lookup(New System.Uri(_siteUrl))
            If objSPWebApp Is Nothing Then Exit Sub

            objSPSiteColl = objSPWebApp.Sites
            If objSPSiteColl Is Nothing Then Exit Sub

            For Each objSite As SPSite In objSPSiteColl

                Dim oRootWebObj As SPWeb = objSite.RootWeb

                ' "Audit Settings Changes" and "Audit Log Trimming" skip the CheckAuditSettings2
                ' test; every other report needs it to pass, or the site collection is only logged
                ' and skipped.
                Try
                    If _reportName = "Audit Settings Changes" Then
                        CollectAuditInformation(oRootWebObj)
                    ElseIf _reportName = "Audit Log Trimming" Then
                        ' Runs only where audit-log trimming is on for the site collection.
                        If objSite.TrimAuditLog Then CollectAuditInformation(oRootWebObj)
                    ElseIf CommonFunctions2.CheckAuditSettings2(objSite.Url, _reportName) Then
                        ' At this scope, only this branch runs the permission check before
                        ' collecting.
                        CheckSitePermission2(oRootWebObj)
                        CollectAuditInformation(oRootWebObj)
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteAuditDetails() - ", "Audit Settings is not configured for the given URL '" & objSite.Url & "'")
                    End If
                Finally
                    ' The Finally releases the root web even if collection throws, before the
                    ' SPSite itself is disposed below.
                    If Not oRootWebObj Is Nothing Then
                        oRootWebObj.Dispose()
                    End If
                End Try

                strLastURL = String.Empty

                objSite.Dispose()

            Next

            objSPSiteColl = Nothing
            objSPWebApp = Nothing
        Else
            Dim objWeb As SPWeb = Nothing

            ' The SPSite created here has no variable of its own; it is reached through
            ' objWeb.Site for the TrimAuditLog test and for disposal.
            objWeb = (New SPSite(_siteUrl)).OpenWeb

            ' At single-site scope, the permission check runs before every report type, unlike the
            ' per-collection branch above.
            CheckSitePermission2(objWeb)
            If _reportName = "Audit Settings Changes" Then
                CollectAuditInformation(objWeb)
            ElseIf _reportName = "Audit Log Trimming" Then
                If objWeb.Site.TrimAuditLog Then CollectAuditInformation(objWeb)
            ElseIf CommonFunctions2.CheckAuditSettings2(_siteUrl, _reportName) Then
                CollectAuditInformation(objWeb)
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteAuditDetails() - ", "Audit Settings is not configured for the given URL '" & _siteUrl & "'")
            End If
            objWeb.Site.Dispose()
            objWeb.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Builds one audit query for the web and hands its entries on. The date window is written to
    ''' shared Common fields, which other code can read after this call.
    ''' </summary>
    Public Sub CollectAuditInformation(ByVal oWebObj As SPWeb)

        ' Each failing statement is skipped, so later variables can stay Nothing; the Err.Number
        ' checks after key steps are the only place failures surface.
        On Error Resume Next

        Dim objSPAuditEntryCollColl As SPAuditEntryCollection
        Dim objSPAuditEventType As SPAuditEventType
        Dim objSPAudit As SPAudit
        Dim objSPAuditQuery As SPAuditQuery
        Dim objSPAuditEntryCollSettingsChanged As SPAuditEntryCollection
        Dim objSPAuditSettingsChanged As SPAudit = Nothing
        objSPAudit = Nothing
        objSPAuditEntryCollColl = Nothing
        objSPAuditEventType = Nothing
        objSPAuditQuery = Nothing
        objSPAuditEntryCollSettingsChanged = Nothing

        Dim objSPSettingsChangeQuery As SPAuditQuery = Nothing

        UpdateProgressStatus2("Working on '" & _siteUrl & "'", 0)

        Err.Clear()

        ' A scheduled run with zero report days clears the shared ReportDaysOptionSelected flag.
        If _isScheduledTask And _reportDays = 0 Then
            Common.ReportDaysOptionSelected = False
        End If

        'Date filter details

        Select Case _dateSelection
            ' Runs from midnight to one second before the next midnight: at 14:00 the window is
            ' 00:00:00 to 23:59:59 of the same day.
            Case "Today"
                Common.ReportStartDate = DateTime.Now.Date

                Common.ReportEndDate = Common.ReportStartDate.AddDays(1).AddSeconds(-1)

            Case "Yesterday"

                ' The same whole-day window, one day earlier.
                Common.ReportStartDate = DateTime.Now.Date.AddDays(-1)

                Common.ReportEndDate = (Common.ReportStartDate.AddDays(1)).AddSeconds(-1)

            Case "This Week"

                Common.ReportStartDate = Now.Date

                ' The first day of the week follows the current thread's culture. It is held As
                ' Object, so the loop below compares it with DayOfWeek through late binding.
                Dim objFirstDayOfWeek As Object = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek

                ' Steps back one day at a time: in a Sunday-first culture on a Wednesday, three
                ' steps reach Sunday at midnight, and the window runs to the current moment.
                While (Common.ReportStartDate.DayOfWeek <> objFirstDayOfWeek)
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                End While

                Common.ReportEndDate = DateTime.Now

            Case "Last Week"

                Common.ReportStartDate = Now.Date
                Dim objFirstDayOfWeek As Object = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek

                While (Common.ReportStartDate.DayOfWeek <> objFirstDayOfWeek)
                    Common.ReportStartDate = Common.ReportStartDate.AddDays(-1)
                End While

                ' Moves back one more week, then ends one second before the current week began. On
                ' a Thursday in a Monday-first culture, the window is last Monday 00:00:00 to last
                ' Sunday 23:59:59.
                Common.ReportStartDate = Common.ReportStartDate.AddDays(-7)
                Common.ReportEndDate = Common.ReportStartDate.AddDays(7)
                Common.ReportEndDate = Common.ReportEndDate.AddSeconds(-1)

            Case "Last N Days"

                ' Interactive runs take Common.ReportDays only when IsReportDaysDateRangeChanged
                ' is set; scheduled runs keep the stored _reportDays.
                If (Not _isScheduledTask) Then
                    If Common.IsReportDaysDateRangeChanged Then
                        _reportDays = Common.ReportDays

                    End If

                End If

                ' Uses Now, not Now.Date, so the window keeps the time of day: 7 days at Friday
                ' 09:30 starts the previous Friday at 09:30.
                Common.ReportStartDate = (Now.AddDays(-_reportDays))

                Common.ReportEndDate = Now

            Case "Custom"
                Common.ReportStartDate = CustomStartDate
                Common.ReportEndDate = CustomEndDate

        End Select

        ' Copied after the Select, so an unmatched selection queries with whatever dates Common
        ' already held.
        Dim startQuery As DateTime = Common.ReportStartDate
        Dim endQuery As DateTime = Common.ReportEndDate

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Set Start Date " & _reportDays, Err.Number & vbTab & Err.Description & vbTab & _siteUrl)

        End If

        If Not oWebObj Is Nothing Then

            ' Webs that fail the URL check are skipped without a log entry.
            If CommonFunctions2.IsValidUrl(oWebObj.Url, _isScheduledTask, False, Nothing) Then

                Err.Clear()
                objSPAudit = oWebObj.Audit
                ' Two references are taken: one serves the main query, the other the separate
                ' audit-mask query for the settings report.
                objSPAuditSettingsChanged = oWebObj.Audit

                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Get Audit Info", Err.Number & vbTab & Err.Description & vbTab & oWebObj.Url)

                ElseIf objSPAudit Is Nothing Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Audit Info is nothing", Err.Number & vbTab & Err.Description & vbTab & oWebObj.Url)
                Else

                    ' This report builds no query here; the whole web and its audit object go to
                    ' GetPermissionChangedAuditDetails2.
                    If (_reportName = "Audit Permission Inheritance Changed") Then

                        GetPermissionChangedAuditDetails2(oWebObj, objSPAudit)
                        Exit Sub
                    End If

                    ' Both queries are built on the web's site collection. Only the first gets
                    ' event types and the date window.
                    objSPAuditQuery = New SPAuditQuery(oWebObj.Site)
                    objSPSettingsChangeQuery = New SPAuditQuery(oWebObj.Site)

                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Get Audit Query ", Err.Number & vbTab & Err.Description & vbTab & oWebObj.Url)

                    ElseIf objSPAuditQuery Is Nothing Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Audit Query is nothing", Err.Number & vbTab & Err.Description & vbTab & oWebObj.Url)

                    Else

                        Pelvera.PELMEDOR.CommonFunctions.GetAuditAvailableData(oWebObj)

                        'Set Query Filters (audit event type)

                        objSPAuditEventType = CommonFunctions2.GetAuditEventType(_reportName)
                        ' Each AddEventRestriction call adds a further event type, so the report
                        ' names below widen the mapped type with related events.
                        objSPAuditQuery.AddEventRestriction(objSPAuditEventType)
                        If _reportName = "Audit Group Member Changes" Then
                            objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecGroupMemberDel)
                        End If
                        If _reportName = "Audit Permission Level Changes" Then
                            objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleDefCreate)
                            objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleDefDelete)
                            objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleDefBreakInherit)
                        End If
                        If _reportName = "Audit Permission Changes" Then
                            objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecGroupCreate)
                            objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecGroupDelete)
                            objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindInherit)
                            objSPAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindBreakInherit)
                        End If

                        'Set Query Filters (date)

                        objSPAuditQuery.SetRangeStart(startQuery)
                        ' The range uses the locals taken from Common after the date Select above.
                        objSPAuditQuery.SetRangeEnd(endQuery)

                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Assign audit Query filter value", Err.Number & vbTab & Err.Description & vbTab & oWebObj.Url)
                        Else

                            'Get Audit events
                            Err.Clear()
                            objSPAuditEntryCollColl = objSPAudit.GetEntries(objSPAuditQuery)

                            If Err.Number <> 0 Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Get Audit entries", Err.Number & vbTab & Err.Description & vbTab & oWebObj.Url)
                            Else
                                ' The columns are added before BuildAuditSettingsTable fills rows
                                ' by these names.
                                If _reportName = "Audit Settings Changes" Then

                                    SettingsTable.Columns.Add("Occurred")
                                    SettingsTable.Columns.Add("Old Settings")
                                    SettingsTable.Columns.Add("New Settings")

                                    If Not objSPAuditSettingsChanged Is Nothing Then
                                        ' This query sets no date range in this code and restricts
                                        ' only to audit-mask changes.
                                        objSPSettingsChangeQuery.AddEventRestriction(SPAuditEventType.AuditMaskChange)
                                        objSPAuditEntryCollSettingsChanged = objSPAuditSettingsChanged.GetEntries(objSPSettingsChangeQuery)
                                        SettingsTable = BuildAuditSettingsTable(oWebObj, objSPAuditEntryCollSettingsChanged, SettingsTable)
                                        ' For this report, the settings table replaces
                                        ' ReportTable.
                                        ReportTable = SettingsTable
                                    End If

                                End If

                                If Not objSPAuditEntryCollColl Is Nothing Then
                                    ' _totalCount is set from the main query before the overload
                                    ' processes the entries.
                                    _totalCount = objSPAuditEntryCollColl.Count
                                    RunAuditReport(oWebObj, objSPAuditEntryCollColl)
                                Else
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetAuditInformationFromWeb() - Audit entries is nothing", Err.Number & vbTab & Err.Description & vbTab & oWebObj.Url)
                                End If
                            End If
                        End If
                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds one row per audit-mask change, with the time in the web's local time, the new settings
    ''' as names, and the old settings taken from the previous row's new settings.
    ''' </summary>
    Private Function BuildAuditSettingsTable(ByVal oWebObj As SPWeb, ByVal pEntryCollection As SPAuditEntryCollection, ByRef pDataTable As DataTable) As DataTable

        On Error Resume Next

        Err.Clear()

        Dim oEntry As SPAuditEntry
        Dim iIndex As Integer
        Dim strUniqueName As String

        Dim colUsers As SPUserCollection = oWebObj.SiteUsers

        iIndex = 0

        Dim xmlDoc As XmlDocument

        If oWebObj Is Nothing Then Return pDataTable

        For Each oEntry In pEntryCollection

            Dim oDataRow As DataRow = pDataTable.NewRow()
            ' Audit times are UTC and are converted with the web's regional time zone.
            oDataRow("Occurred") = oWebObj.RegionalSettings.TimeZone.UTCToLocalTime(oEntry.Occurred)

            strUniqueName = CommonFunctions2.GetUserById(colUsers, CStr(oEntry.UserId))

            xmlDoc = New XmlDocument()
            ' With no resolver, loading resolves no external DTDs or entities.
            xmlDoc.XmlResolver = Nothing

            ' EventData is wrapped in an <xml> root so a fragment with several top-level elements
            ' still parses; ChildNodes(0) is that wrapper, and NewAuditMask is read from its
            ' child.
            xmlDoc.LoadXml("<xml>" & oEntry.EventData & "</xml>")

            If Not xmlDoc Is Nothing Then
                If oEntry.Event = SPAuditEventType.AuditMaskChange Then
                    Dim iNewAuditMask As Integer
                    iNewAuditMask = Integer.Parse(xmlDoc.ChildNodes(0)("NewAuditMask").InnerText)

                    ' FormatAuditEventNames adds the same eight keys again on every call, so both
                    ' collections are emptied first to avoid duplicate-key failures and leftover
                    ' ids.
                    SettingIds.Clear()
                    SettingsById.Clear()

                    oDataRow("New Settings") = FormatAuditEventNames(iNewAuditMask)

                    ' _newSettingsList keeps each row's New Settings in order so the following row
                    ' can use it as its Old Settings.
                    _newSettingsList.Add(CStr(oDataRow("New Settings")))

                End If
            End If

            ' The first row has no predecessor. With masks 0 then 16, row two's Old Settings is
            ' "No events are audited" in quotes.
            If iIndex = 0 Then
                oDataRow("Old Settings") = ""
            Else
                oDataRow("Old Settings") = _newSettingsList(iIndex - 1)
            End If

            pDataTable.Rows.Add(oDataRow)
            If Not oDataRow Is Nothing Then
                oDataRow = Nothing
            End If

            iIndex += 1

        Next

        ' Emptied so the next call starts its old/new pairing afresh.
        _newSettingsList.Clear()

        Dim iStart As Integer = 0
        Dim iEnd As Integer = 0
        Return pDataTable

    End Function

    ''' <summary>
    ''' Turns an audit mask into quoted setting names joined by ", ". The keys are the combined flag
    ''' values the names cover, and they are added in ascending order.
    ''' </summary>
    Private Function FormatAuditEventNames(ByVal NewAuditMask As Integer) As String

        On Error Resume Next

        Dim retStr As String = ""

        SettingsById.Add(3, "Checking out or checking in item")
        SettingsById.Add(4, "Opening or downloading documents, viewing items in lists, or viewing item properties")
        SettingsById.Add(16, "Editing items")
        SettingsById.Add(160, "Editing content types and columns")
        SettingsById.Add(256, "Editing users and permissions")
        SettingsById.Add(520, "Deleting or restoring items")
        SettingsById.Add(6144, "Moving or copying items to another location in the site")
        SettingsById.Add(8192, "Searching site content")

        Dim tempList As List(Of Integer)

        ' 0 means nothing is audited. 15295 is the sum of all eight keys
        ' (3+4+16+160+256+520+6144+8192), meaning everything is audited.
        If (NewAuditMask = 0) Then

            retStr = String.Format("""{0}""", "No events are audited")

        ElseIf (NewAuditMask = 15295) Then

            retStr = String.Format("""{0}""", "All events are audited")

        ElseIf SettingsById.ContainsKey(NewAuditMask) Then

            retStr = String.Format("""{0}""", SettingsById(NewAuditMask))

        Else

            ' Other masks are decomposed greedily. The last key collected below the mask is the
            ' largest in ascending insertion order; it is taken first and the remainder is
            ' resolved here or in CollectEventMaskKeys.
            tempList = New List(Of Integer)()

            For Each aKeyValuePair As KeyValuePair(Of Integer, String) In SettingsById

                If NewAuditMask > aKeyValuePair.Key Then
                    tempList.Add(aKeyValuePair.Key)

                End If
            Next

            ' Count is used as a Boolean. A mask of 1 or 2 has no smaller key, so the result stays
            ' empty.
            If tempList.Count Then
                SettingIds.Add(tempList.ElementAt(tempList.Count - 1))

                Dim remainingMask As Integer

                ' For 272, the keys below it are 3, 4, 16, 160 and 256. Taking 256 leaves 16,
                ' which is a key, so SettingIds becomes {256, 16}.
                remainingMask = NewAuditMask - tempList.ElementAt(tempList.Count - 1)

                If IsKnownAuditMask(remainingMask) Then
                    SettingIds.Add(remainingMask)
                Else
                    CollectEventMaskKeys(remainingMask, SettingsById, SettingIds)
                End If
            End If

            ' Names come out in dictionary order, not SettingIds order, so 272 yields "Editing
            ' items" before "Editing users and permissions".
            For Each aKeyValuePair As KeyValuePair(Of Integer, String) In SettingsById
                For Each iItem As Integer In SettingIds
                    If iItem = aKeyValuePair.Key Then
                        retStr = String.Format("{0}""{1}"", ", retStr, aKeyValuePair.Value)
                    End If
                Next
            Next

        End If

        ' Removes the trailing ", " left by the loop.
        retStr = retStr.TrimStart(","c)
        retStr = retStr.TrimEnd(" "c)
        retStr = retStr.TrimEnd(","c)

        Return retStr
    End Function

    ''' <summary>
    ''' Recursively adds keys for a remainder to FinalConstant, which is changed in place and also
    ''' returned. For 180, it adds 160 and recurses on 20, then adds 16 and stops at 4, which is a
    ''' key.
    ''' </summary>
    Private Function CollectEventMaskKeys(ByVal inputNumber As Integer, ByVal dicInfoCol As Dictionary(Of Integer, String), ByRef FinalConstant As List(Of Integer)) As List(Of Integer)
        Try
            Dim tempList As List(Of Integer) = New List(Of Integer)()

            For Each aKeyValuePair As KeyValuePair(Of Integer, String) In dicInfoCol
                If inputNumber > aKeyValuePair.Key Then
                    tempList.Add(aKeyValuePair.Key)
                End If
            Next

            ' Walks from the largest key below inputNumber downward and adds at most one key,
            ' skipping any already in FinalConstant.
            For i As Integer = 1 To tempList.Count

                If Not FinalConstant.Contains(tempList.ElementAt(tempList.Count - i)) Then
                    FinalConstant.Add(tempList.ElementAt(tempList.Count - i))
                    Exit For
                End If

            Next
            tempList.Sort()

            ' The balance always subtracts the largest key below inputNumber, even if that key was
            ' already present. With no key below, as for 2, ElementAt throws and the Catch logs
            ' it, ending the recursion.
            Dim iBalance As Integer = inputNumber - tempList.ElementAt(tempList.Count - 1)
            If IsKnownAuditMask(iBalance) Then
                FinalConstant.Add(iBalance)
            Else

                CollectEventMaskKeys(iBalance, dicInfoCol, FinalConstant)

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "ValidateNumber()", Err.Number & vbTab & Err.Description)
        End Try

        Return FinalConstant
    End Function

    ''' <summary>
    ''' True only for an exact key of SettingsById, not for sums of keys.
    ''' </summary>
    Private Function IsKnownAuditMask(ByVal inputNumber As Integer) As Boolean

        If SettingsById.ContainsKey(inputNumber) Then
            Return True
        End If
        Return False
    End Function

End Class
